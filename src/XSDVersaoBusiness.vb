Public Class XSDVersaoBusiness

    ''' <summary>
    ''' Reads the XSD version list (one row per event schema and version token) from the maker's
    ''' MySQL database. Returns Nothing on any failure; the caller reports it and exits.
    ''' </summary>
    Public Function [Get]() As List(Of XSDVersao)
        Try
            Using Cnn As MySql.Data.MySqlClient.MySqlConnection = New Connection().bancoMysql
                Return Cnn.Query(Of XSDVersao)("SELECT ID, `Schema`, Versao FROM xsdversao").ToList
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
