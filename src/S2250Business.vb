' Builds S2250Mapping records and reads S2230Mapping rows through the Connection class. Get fills
' exactly one S2250Mapping from literal values. ListESocial queries the bancoESocial connection
' with Dapper, and ListFolha returns an empty list. Every method opens a connection inside Using,
' so it is released however the method exits. Failures return Nothing, and the List methods also
' show the exception in a message box.
Imports System.Data.SqlClient
Imports Dapper

Public Class S2250Business
    Public Function [Get]() As List(Of S2250Mapping)
        Try
            ' The connection is opened but not used to read anything, yet opening it can still
            ' throw and trigger the Catch.
            Using TrnsctnScp = (New Connection).banco
                Dim Geral As New List(Of S2250Mapping)
                Dim list As New S2250Mapping
                list.indRetif = 1
                list.nrRecibo = ""
                list.tpAmb = 2
                list.procEmi = 1
                list.verProc = [Shared].VersaoAplicativoEsocial
                list.tpInsc = 1
                list.nrInsc = "11222333"
                list.cpfTrab = "12345678909"
                list.nisTrab = "1234567894"
                list.matricula = "1234567"

                list.TipoDeAviso = 1
                ' Both dates are plain strings in year-month-day form, and the code does not check
                ' their order.
                list.dtAvPrv = "2018-01-01"
                list.dtPrevDeslig = "2019-01-01"
                list.tpAvPrevio = 1
                list.observacao_detAvPrevio = "Teste"
                ' The returned list always holds this single record.
                Geral.Add(list)

                Return Geral

            End Using
        Catch ex As Exception
            ' Errors are swallowed silently here, unlike ListESocial and ListFolha, which display
            ' them.
            Return Nothing
        End Try
    End Function

    Public Function VerificaEvento(ByVal s2250 As S2250Mapping)

    End Function

    Public Function Update(ByVal s2250 As S2250Mapping)

    End Function

    Public Function Insert(ByVal s2250 As S2250Mapping)

    End Function

    Public Function MaxID()

    End Function

    Public Function ListESocial() As List(Of S2230Mapping)
        Try
            Using TrnsctnScp As SqlConnection = New Connection().bancoESocial
                Dim strQuery As String = ""
                ' The query result is materialized with ToList while the SqlConnection is still
                ' open inside Using.
                Dim result As List(Of S2230Mapping) = TrnsctnScp.Query(Of S2230Mapping)(strQuery).ToList

                Return result

            End Using
        Catch ex As Exception
            ' The message box shows ex.ToString, including the stack trace, before Nothing is
            ' returned.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ListFolha() As List(Of S2230Mapping)
        Try
            Using TrnsctnScp = (New Connection).banco
                ' A fresh empty list is returned whenever the connection is created without error.
                Dim result As New List(Of S2230Mapping)

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
