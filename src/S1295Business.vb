' Provides S1295 data as a single S1295Mapping built from literal values for the period, the
' inscription and the responsible contact, and returns Nothing if any exception occurs while
' building it.
Imports Dapper
Imports System.Data.SqlClient
Imports System.ServiceModel.Description

Public Class S1295Business

    Public Function [Get]() As List(Of S1295Mapping)

        Try

            Using dbConnect = (New Connection).banco
                Dim lista As New List(Of S1295Mapping)
                Dim item As New S1295Mapping
                item.indApuracao = 1
                item.perApur = "2018-01"
                item.tpAmb = 1
                item.procEmi = 1
                item.verProc = "123456789"
                item.tpInsc = 1
                item.nrInsc = "44555666000172"
                item.nmResp = "nome teste"
                item.cpfResp = "12345678909"
                item.telefone = "0123456789"
                item.email = "teste@teste.com"

                lista.Add(item)

                Dim Sql As String = ""

                ' query refers to the same list just filled, so the caller receives that one-item
                ' list.
                Dim query = lista

                Return query

            End Using

        Catch ex As Exception

            ' Callers must check for Nothing, since failures are swallowed rather than rethrown.
            Return Nothing

        End Try

    End Function

    Public Function VerificaEvento(s1295 As S1295Mapping)


    End Function

    Public Function Update(s1295 As S1295Mapping)


    End Function

    Public Function Insert(s1295 As S1295Mapping)


    End Function

    Public Function MaxID()


    End Function

End Class
