' Finds the first XML element with a given local name, and looks up database identifiers for a
' worker record and for dependents. Each query method opens its own connection, runs one Dapper
' query and reduces the result to a single Integer. The worker and dependent lookups filter by the
' class's Empresa and Firma, and the dependent lookup also filters by Ano and Mes, so these must
' be set before calling. Errors are shown in a message box instead of being thrown.
Imports BraleLio.Shared

Imports System.Linq.DynamicQuery
Imports System.Data.SqlClient
Imports Dapper
Partial Public Class S2200Business


    ''' <summary>
    ''' Compares local names only, so an element in a namespace still matches. The first match in
    ''' document order wins, and Nothing means no element matched.
    ''' </summary>
    Public Function GetElement(doc As XDocument, elementName As String) As XElement
        For Each e As XNode In doc.DescendantNodes
            If TypeOf e Is XElement Then
                Dim element As XElement = e
                If element.Name.LocalName.Equals(elementName) Then Return element
            End If
        Next
        Return Nothing
    End Function

    Public Function VerificaRegitroS2200(idEsocial As String) As Integer
        Try
            Using dbEsocial = New Connection().bancoESocial
                Dim Sql As String = "select count(*) from s2200 where idEsocial = @idEsocial"
                ' count(*) always yields one row; -1 comes back after an error, once the
                ' message is shown.
                Dim retorno = dbEsocial.Query(Of Integer)(Sql, New With {idEsocial}).SingleOrDefault()
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

    Public Function BuscaIDTrabalhadorFolha(matricula As Integer) As Integer
        Try
            Using db = New Connection().banco
                Dim strSql = "Select ID as IDTrabalhador from afpai09 where CodEmp = " & Empresa & " AND Codfirma = " & Firma & " and chapa =" & matricula

                ' SingleOrDefault gives 0 when no row matches. More than one row throws, and after
                ' the message this Function falls through to Integer's default of 0.
                Dim c As Integer = db.Query(Of Integer)(strSql).SingleOrDefault()
                Return c

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    Public Function BuscarIDTrabalhador2(cpf As String) As Integer
        Try
            Using db = New Connection().banco
                Dim strSql = "Select ID as IDTrabalhador from afpai09 where CodEmp = " & Empresa & " AND Codfirma = " & Firma & " and cpf = @cpf"

                Dim c As Integer = db.Query(Of Integer)(strSql, New With {cpf}).SingleOrDefault()
                Return c

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    Public Function BuscaIDDependete(cpf As String, chapa As String) As Integer

        Try
            Using db = New Connection().banco
                Dim strSql = "SELECT CODIGO FROM AFPAI08 WHERE CODEMP = " & Empresa & " and CODFIRMA = " & Firma & " and ano = " & Ano & " and mes = " & Mes &
                             " and CHAPA = @chapa and cpf = @cpf"

                ' FirstOrDefault takes the first CODIGO when several rows match and gives 0 when
                ' none do.
                Dim c As Integer = db.Query(Of Integer)(strSql, New With {chapa, cpf}).FirstOrDefault()

                Return c

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0

        End Try
    End Function
End Class
