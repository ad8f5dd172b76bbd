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
                ' the Catch passes on to the caller.
                Dim MatriculaAnterior As String = eReinf.Query(Of String)(deparaMatriculaAnterior, New With {.IDTrabalhador = IDTrabalhador}).SingleOrDefault
                Return MatriculaAnterior
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Throw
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
            ' A failed query is passed on to the caller rather than returned as 0, so it is not
            ' mistaken for a worker with no mappings.
            Throw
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
                    ' A missing row yields Date's default value (Date.MinValue), not Nothing; the
                    ' Catch passes errors on to the caller.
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
            Throw
        End Try
    End Function
End Class
