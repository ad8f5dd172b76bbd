' Records who cleared the eSocial base, from which machine and under which eSocial and application
' versions, as one row in LimpezaBaseEsocial.
Imports System.Data.SqlClient
Imports Dapper

Public Class LimparBaseEsocialBusiness

    Public Function Insert() As Boolean
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                ' dataHora is the local clock time sent as a yyyy-MM-dd HH:mm:ss string rather
                ' than a DateTime, and the result is True only when at least one row was inserted.
                Dim rowsAffected As Boolean = db.Execute("INSERT INTO [LimpezaBaseEsocial] ([dataHora], [Usuario], [Maquina], [VersaoEsocial], [verProc])" &
                                                         " VALUES (@dataHora, @usuario, @maquina, @versaoEsocial, @verProc) ;",
                                                         New With {
                                                            .dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                                                            .usuario = [Shared].UsuarioBanco,
                                                            .maquina = Environment.MachineName,
                                                            .versaoEsocial = [Shared].VersaoEsocial,
                                                            .verProc = [Shared].VersaoAplicativoEsocial
                                                         }) <> 0
                Return rowsAffected
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Failures show the exception and return False, and no row is recorded.
            Return False
        End Try
    End Function

End Class
