' Maintains the deparaMatriculas table pairing idMatriculaAnterior with idMatriculaBW in the
' eSocial database, with list, insert, update, delete and single-row lookup. Each method opens and
' disposes its own connection, and every failure is shown in a message box and turned into a
' fallback value instead of an exception.
Imports Dapper
Imports System.Data.SqlClient

Public Class DeparaMatriculaBusiness

    Public Function List() As List(Of DeparaMatricula)
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                Dim strSql As String
                strSql = "select * from deparaMatriculas"
                Dim lista As List(Of DeparaMatricula) = db.Query(Of DeparaMatricula)(strSql).ToList
                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On error the caller gets an empty list, not Nothing, so a failed load looks the same
            ' as an empty table.
            Return New List(Of DeparaMatricula)
        End Try
    End Function

    Public Function Insert(ByVal depara As DeparaMatricula) As Boolean
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                Dim strSql As String
                strSql = "Insert into deparaMatriculas (idMatriculaAnterior,idMatriculaBW) values (@idMatriculaAnterior, @idMatriculaBW)"
                Dim rowsAffected As Boolean = db.Execute(strSql, New With {.idMatriculaAnterior = depara.idMatriculaAnterior, .idMatriculaBW = depara.idMatriculaBW}) <> 0
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    Public Function Update(ByVal depara As DeparaMatricula) As Boolean
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                Dim strSql As String
                ' Rows are matched by id, and both mapped values are overwritten from depara even
                ' if only one changed.
                strSql = "update deparaMatriculas set idMatriculaAnterior = @idMatriculaAnterior, idMatriculaBW = @idMatriculaBW where id = @id"
                Dim rowsAffected As Boolean = db.Execute(strSql, New With {.idMatriculaAnterior = depara.idMatriculaAnterior, .idMatriculaBW = depara.idMatriculaBW, .id = depara.id}) <> 0
                ' Returns True whenever Execute does not throw, including when no row has this id.
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    Public Function Delete(ByVal id As Integer) As Boolean
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                Dim strSql As String
                strSql = "delete from deparaMatriculas where id = @id"
                Dim rowsAffected As Boolean = db.Execute(strSql, New With {.id = id}) <> 0
                ' As in Update, an id with no matching row still returns True.
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    Public Function detalhes(ByVal id As Integer) As DeparaMatricula
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                Dim strSql As String
                strSql = "select * from deparaMatriculas where id = @id"
                ' SingleOrDefault gives Nothing when no row has this id and throws when several
                ' do, which the catch turns into an empty DeparaMatricula.
                Dim item As DeparaMatricula = db.Query(Of DeparaMatricula)(strSql, New With {.id = id}).SingleOrDefault()
                Return item
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' A caller can therefore tell "not found" (Nothing) from a failure (a new, empty
            ' object).
            Return (New DeparaMatricula)
        End Try
    End Function

End Class
