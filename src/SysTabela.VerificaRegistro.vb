' Makes sure the nomeEventosEsocial table lists event S5012, inserting its row only when the count
' is zero, so a second call finds the row and inserts nothing.
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class SysTabela

    Public Function VerificaRegistro() As Integer
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                Dim strSql As String
                strSql = "SELECT COUNT(*) FROM nomeEventosEsocial where Evento = 'S5012'"
                Dim linhasAfetadas As Integer = db.Query(Of Integer)(strSql).SingleOrDefault()
                If (linhasAfetadas = 0) Then
                    strSql = "INSERT INTO [dbo].[nomeEventosEsocial] ([Codigo], [Evento], [Descricao], [Tipo], [Grupo]) VALUES ('S-5012', 'S5012', 'Imposto de Renda Retido na Fonte por Trabalhador', '1', '2')"
                    db.Execute(strSql)
                End If
                ' 0 is returned whether or not a row was inserted; only an error returns -1.
                Return 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

End Class
