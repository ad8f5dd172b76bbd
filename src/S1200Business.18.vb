Imports System.Web.UI.WebControls
Imports BraleLio.S1200Mapping
Imports BraleLio.S1210Mapping
Imports BraleLio.S1220Mapping
Imports BraleLio.S1270Mapping
Imports BraleLio.S2299Mapping
Imports BraleLio.S2300Mapping
Imports DevExpress.XtraEditors.ImageGlyphAligner
Imports Dapper
Imports System.Windows.Forms
Partial Public Class S1200Business

    Public Function RetornaMatriculaAnteriorGeradaEsocial(IDTrabalhador As Integer) As String
        Try
            Using eReinf As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim deparaMatriculaAnterior As String = "Select idMatriculaAnterior from deparaMatriculas where idMatriculaBW = @IDTrabalhador"
                ' No row gives Nothing; more than one mapping row for the worker throws, which
                ' lands in the Catch and also returns Nothing.
                Dim MatriculaAnterior As String = eReinf.Query(Of String)(deparaMatriculaAnterior, New With {.IDTrabalhador = IDTrabalhador}).SingleOrDefault
                Return MatriculaAnterior
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ContarMatriculaAnterior(IDTrabalhador As Integer) As Integer
        Try
            Using eReinf As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim deparaMatriculasAnterior As String = "Select count(*) from deparaMatriculas where idMatriculaBW = @IDTrabalhador"
                Dim Matriculas As Integer = eReinf.Query(Of Integer)(deparaMatriculasAnterior, New With {.IDTrabalhador = IDTrabalhador}).SingleOrDefault
                Return Matriculas
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' In an Integer function Nothing is 0, so a failed query looks the same as a worker
            ' with no mappings.
            Return Nothing
        End Try
    End Function

    Public Function BuscaMovimento(IDMovimento As String) As Date
        Try

            Using Eve As SqlClient.SqlConnection = New Connection().banco
                Dim pagamnto As New List(Of String)
                ' Only the text before the first "|" is used as the id; an empty IDMovimento still
                ' yields one empty element.
                pagamnto = IDMovimento.Split("|"c).ToList
                Dim sSQLbusc As String
                If pagamnto.Count > 1 Then
                    sSQLbusc = "SELECT Pagamento FROM Movimento where id = @id"
                    ' A missing row yields Date's default value (Date.MinValue), not Nothing, the
                    ' same value the Catch returns.
                    Dim Pagamento As Date? = Eve.Query(Of Date)(sSQLbusc, New With {.id = pagamnto(0).ToString()}).SingleOrDefault
                    Return Pagamento
                Else
                    Dim sSQLbusc2 As String
                    sSQLbusc2 = "SELECT Pagamento FROM Movimento where id = @id"
                    Dim Pagamento As Date? = Eve.Query(Of Date)(sSQLbusc2, New With {.id = pagamnto(0).ToString()}).SingleOrDefault
                    Return Pagamento
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
End Class
