' Supplies S1280 data to the rest of the program and records how an S1280 event was processed.
' [Get] builds a one-item list of S1280Mapping from literal values, including three
' S1280InfoSubstPatrOpPort children, and returns Nothing if anything throws.
' UpdateEventoProcessado mirrors the S1270 version against the S1280 table on the bancoESocial
' connection. It writes numeroRecibo only when retornoProcessamento is True.
Imports Dapper
Imports System.Data.SqlClient
Imports System.ServiceModel.Description

Public Class S1280Business

    Public Function [Get]() As List(Of S1280Mapping)

        Try

            Using dbConnect = (New Connection).banco
                Dim Sql As String = ""
                Dim lista As New List(Of S1280Mapping)
                Dim item1280 As New S1280Mapping
                item1280.indRetif = 1
                item1280.nrRecibo = "1.2.0000000000027270789"
                item1280.indApuracao = 1
                item1280.perApur = "2018-01"
                item1280.tpAmb = 1
                item1280.procEmi = 1
                item1280.verProc = "1.0"
                item1280.tpInsc = 1
                item1280.nrInsc = "11222333000181"
                item1280.indSubstPatr = 1
                ' The D suffix types these literals as Decimal, which avoids binary rounding of
                ' values such as 15.11.
                item1280.percRedContrib = 15.11D
                Dim listaInfoSubstPatrOpPort As New List(Of S1280InfoSubstPatrOpPort)
                ' The bounds are inclusive, so 0 To 2 adds three entries, each with the same
                ' codLotacao.
                For i = 0 To 2
                    Dim item As New S1280InfoSubstPatrOpPort
                    item.codLotacao = "teste"
                    listaInfoSubstPatrOpPort.Add(item)
                Next
                ' The child list is attached after all three entries have been added.
                item1280.listaInfoSubstPatrOpPort = listaInfoSubstPatrOpPort
                item1280.fatorMes = 11.21D
                item1280.fator13 = 70.69D
                lista.Add(item1280)
                Return lista

            End Using

        Catch ex As Exception

            ' Any exception, including one raised while obtaining the banco connection, yields
            ' Nothing rather than an empty list.
            Return Nothing

        End Try

    End Function

    Public Function VerificaEvento(s1280 As S1280Mapping)


    End Function

    Public Function Update(s1280 As S1280Mapping)


    End Function

    Public Function Insert(s1280 As S1280Mapping)


    End Function

    Public Function MaxID()


    End Function

    Public Function UpdateEventoProcessado(ByVal idTipoRetorno As Integer, ByVal retornoProcessamento As Boolean, ByVal IdESocial As String, ByVal mensagemProcessamento As String, ByVal numeroRecibo As String) As Boolean

        Try

            Using dbConnect = (New Connection).bancoESocial
                Dim qry As String = ""

                ' On success the receipt number is stored as well. The failure branch leaves the
                ' existing numeroRecibo untouched and records only the flag, the message and the
                ' return type.
                If retornoProcessamento = True Then
                    qry = "UPDATE S1280 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"

                    dbConnect.Execute(qry, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                Else
                    qry = "UPDATE S1280 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"

                    dbConnect.Execute(qry, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                End If


                Return True
            End Using

        Catch ex As Exception
            ' The full exception text, stack trace included, is shown to the user before False
            ' tells the caller that the update failed.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

End Class
