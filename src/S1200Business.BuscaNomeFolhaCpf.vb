' Looks up a person's name by CPF with Dapper, using a disposable connection from
' Connection().banco. One function reads table AFPAI09 and the other reads AFPAI09A. Any exception
' is shown in a message box and returns an empty string.
Imports BraleLio.S1200
Imports BraleLio.S5001
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1200Business


#Region "Funções Auxiliares"

#Region "Buscar Informações no Banco"
    Public Function BuscaNomeFolhaCpf(cpf As String) As String


        Try

            Using db = New Connection().banco

                Dim query As String = "SELECT DISTINCT nome FROM AFPAI09 WHERE cpf = @cpf"

                ' FirstOrDefault gives Nothing when no row matches the CPF, so a missing name and
                ' a failed query return different values.
                Dim nome = db.Query(Of String)(query, New With {.cpf = cpf}).FirstOrDefault

                Return nome

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)

            ' Failure returns "" while no match returns Nothing.
            Return ""
        End Try

    End Function


    Public Function BuscaNomeFolhaCpfAutonomo(cpf As String) As String


        Try

            Using db = New Connection().banco

                ' Same lookup as BuscaNomeFolhaCpf, only against AFPAI09A.
                Dim query As String = "SELECT DISTINCT nome FROM AFPAI09A WHERE cpf = @cpf"

                Dim nome = db.Query(Of String)(query, New With {.cpf = cpf}).FirstOrDefault

                Return nome

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)

            Return ""
        End Try

    End Function

#End Region


#End Region


End Class
