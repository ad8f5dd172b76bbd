' Adds the IdESocial column to AFPAI02 and AFPAI03 and deletes single logXML entries.
Imports System.Data.SqlClient
Imports Dapper

Public Class InitiationBusiness
    Inherits Connection

    Public Sub CriaCampoID()
        ' Errors are ignored, so an already existing column does not stop the second ALTER from
        ' running.
        On Error Resume Next
        banco.Execute("Alter table AFPAI03 add IdESocial int")
        banco.Execute("Alter table AFPAI02 add IdESocial int")
        Exit Sub
    End Sub

    Public Function RemoveLOG(ByVal item As Evento) As Integer
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                Dim strSql As String
                strSql = "DELETE FROM logXML WHERE id = @id"
                Dim rowsAffected As Integer = db.Execute(strSql, New With {.id = item.Id})
                ' Returns the number of deleted rows; 0 means either no matching id or a failure.
                Return rowsAffected
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Class
