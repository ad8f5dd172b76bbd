' Stores the protocol of an accepted S2200 event on its logXML row and reports whether the update
' ran.
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class S2200Business

    Public Function UpdateEventoAceito(s2200 As S2200Mapping) As Boolean

        Try

            Using BD_SQL As SqlConnection = (New Connection).bancoESocial
                ' Dapper fills @protocolo and @idESocial from the same-named properties of s2200.
                Dim count As Integer = BD_SQL.Execute("UPDATE logXML SET protocolo = @protocolo WHERE  id = @idESocial", s2200,
                                                      Nothing, Nothing, Nothing)
                ' True follows any run that doesn't throw, even when no row matched.
                Return True
            End Using

        Catch ex As Exception

            ' Every exception is shown to the user and reported as False.
            MsgBox(ex.ToString)
            Return False

        End Try


    End Function

End Class
