' Builds S2245Mapping records and reads S2230Mapping rows through the Connection class. Get fills
' one S2245Mapping from literal values and attaches two S2245ideProfResp entries. ListESocial
' queries the bancoESocial connection with Dapper. ListFolha hands back an empty list. Each method
' opens its own connection in a Using block, so the connection is disposed on return or on error.
' Errors come back as Nothing, and the two List methods also show the exception text in a message
' box.
Imports System.Data.SqlClient
Imports Dapper

Public Class S2245Business
    Public Function [Get]() As List(Of S2245Mapping)
        Try
            ' The connection is opened but never queried here, and Using still disposes it when
            ' Return leaves the block early.
            Using TrnsctnScp = (New Connection).banco
                Dim Geral As New List(Of S2245Mapping)
                Dim list As New S2245Mapping
                list.indRetif = 1
                list.nrRecibo = ""
                list.tpAmb = 2
                list.procEmi = 1
                ' verProc is taken from [Shared].VersaoAplicativoEsocial, so every record built
                ' here carries the same version value.
                list.verProc = [Shared].VersaoAplicativoEsocial
                list.tpInsc = 1
                list.nrInsc = "11222333"
                list.cpfTrab = "12345678909"
                list.nisTrab = "1234567894"
                list.matricula = "1234567"
                list.codCateg = 101

                list.codTreiCap = "3203"
                list.obsTreiCap = "Teste teste teste"
                ' Stored as text in day-month-year order, and nothing here parses or validates it.
                list.dtTreiCap = "28-11-2018"
                list.durTreiCap = 2
                list.modTreiCap = 1
                list.tpTreiCap = 1

                Dim listaProf As New List(Of S2245ideProfResp)
                ' 0 To 1 is inclusive, so this loop adds two identical S2245ideProfResp entries.
                For i = 0 To 1
                    Dim ind As New S2245ideProfResp
                    ind.cpfProf = "12345678909"
                    ind.nmProf = "Teste"
                    ind.tpProf = 1
                    ind.formProf = "Acadêmica"
                    ind.codCBO = "123456"
                    ind.nacProf = 1
                    listaProf.Add(ind)
                Next
                list.listaIdeProfResp = listaProf

                Geral.Add(list)

                Return Geral

            End Using
        Catch ex As Exception
            ' Any exception, including one from opening the connection, yields Nothing with no
            ' message, so callers must check for Nothing before reading the list.
            Return Nothing
        End Try
    End Function

    Public Function VerificaEvento(ByVal s2245 As S2245Mapping)

    End Function

    Public Function Update(ByVal s2245 As S2245Mapping)

    End Function

    Public Function Insert(ByVal s2245 As S2245Mapping)

    End Function

    Public Function MaxID()

    End Function

    Public Function ListESocial() As List(Of S2230Mapping)
        Try
            Using TrnsctnScp As SqlConnection = New Connection().bancoESocial
                Dim strQuery As String = ""
                ' Dapper maps result columns to S2230Mapping properties by name, and ToList reads
                ' every row before Using closes the connection.
                Dim result As List(Of S2230Mapping) = TrnsctnScp.Query(Of S2230Mapping)(strQuery).ToList

                Return result

            End Using
        Catch ex As Exception
            ' The full exception text is shown to the user, then Nothing is returned instead of an
            ' empty list.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ListFolha() As List(Of S2230Mapping)
        Try
            Using TrnsctnScp = (New Connection).banco

                ' Callers get an empty list, and Nothing only when creating the connection throws.
                Dim result As New List(Of S2230Mapping)

                Return result

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
