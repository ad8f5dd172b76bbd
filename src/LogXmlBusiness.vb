' Reads one stored eSocial XML log row from LogXml by event type and IdESocial through Dapper, and
' shows any error in a message box.
Imports Dapper
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Public Class LogXmlBusiness

    Public Function BuscaXmlRetorno(ByVal idESocial As String, ByVal tpEvento As String) As LogXml
        Try
            Using banco = New Connection().bancoESocial
                Dim strSql As String = "SELECT * FROM LogXml WHERE evento = @tpEvento And IdESocial = @idESocial"
                ' The result is Nothing when no row matches. Several matching rows make
                ' SingleOrDefault throw, and the method then returns Nothing.
                Dim xmlRestorno = banco.Query(Of LogXml)(strSql, New With {.idESocial = idESocial, .tpEvento = tpEvento}).SingleOrDefault()
                Return xmlRestorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

End Class
