' Loads S1270Mapping rows for the period held in [Shared] and writes back the outcome of
' processing an S1270 event. [Get] reads through the banco connection, while
' UpdateEventoProcessado writes through the separate bancoESocial connection and matches rows by
' IdESocial. Both methods catch every exception. [Get] then returns Nothing, and
' UpdateEventoProcessado shows a message box and returns False, so callers must test for these
' results.
Imports Dapper
Imports System.Data.SqlClient
Imports System.ServiceModel.Description

Public Class S1270Business

    Public Function [Get]() As List(Of S1270Mapping)

        Try

            Using dbConnect = (New Connection).banco
                Dim Sql As String = ""

                ' Dapper binds the anonymous object's members to the @empresa, @firma, @ano and
                ' @mes parameters. It maps each result column onto the S1270Mapping property of
                ' the same name.
                Dim query = dbConnect.Query(Of S1270Mapping)(Sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes}).ToList

                Return query

            End Using

        Catch ex As Exception

            ' Any exception, including one raised while obtaining the connection, yields Nothing
            ' rather than an empty list.
            Return Nothing

        End Try

    End Function

    Public Function VerificaEvento(s1270 As S1270Mapping)


    End Function

    Public Function Update(s1270 As S1270Mapping)


    End Function

    Public Function Insert(s1270 As S1270Mapping)


    End Function

    Public Function UpdateEventoProcessado(ByVal idTipoRetorno As Integer, ByVal retornoProcessamento As Boolean, ByVal IdESocial As String, ByVal mensagemProcessamento As String, ByVal numeroRecibo As String) As Boolean

        Try

            Using dbConnect = (New Connection).bancoESocial
                Dim qry As String = ""

                ' Only a successful result overwrites numeroRecibo; on failure the row keeps
                ' whatever receipt number it already had.
                If retornoProcessamento = True Then
                    qry = "UPDATE S1270 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"

                    dbConnect.Execute(qry, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                Else
                    qry = "UPDATE S1270 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"

                    dbConnect.Execute(qry, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                End If


                Return True
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

End Class
