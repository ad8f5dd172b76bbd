' Supplies S2221 event records and stores the outcome of their processing in the S2221 table. Get
' returns a one-item list whose fields are all set in code, while UpdateEventoProcessado writes
' the processing result to the row whose IdESocial matches, passing values as named Dapper
' parameters.
Imports System.Data.SqlClient
Imports Dapper

Public Class S2221Business

    Public Function [Get]() As List(Of S2221Mapping)

        Try

            Using banco = New Connection().banco
                Dim list = New List(Of S2221Mapping)
                Dim obj = New S2221Mapping()
                obj.indRetif = 1
                obj.indRecusa = "1"
                obj.nrRecibo = ""
                obj.tpAmb = 2
                obj.procEmi = 1
                obj.verProc = [Shared].VersaoAplicativoEsocial
                obj.tpInsc = 1
                obj.nrInsc = "11222333"
                obj.cpfTrab = "12345678909"
                obj.nisTrab = "1234567894"
                obj.matricula = "951"
                obj.codCateg = 101
                obj.dtExame = "2018-01-01"
                obj.indRecusa = "S"
                list.Add(obj)
                Return list
            End Using
        Catch ex As Exception
            ' Any exception inside the block is swallowed and Nothing is returned, so callers must
            ' check for Nothing before using the list.
            Return Nothing
        End Try
    End Function

    Public Function VerificaEvento(s2221 As S2221Mapping)
        Return Nothing
    End Function

    Public Function Update(s2221 As S2221Mapping)
        Return Nothing
    End Function

    Public Function Insert(s2221 As S2221Mapping)
        Return Nothing
    End Function

    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean

        Try
            Using bancoESocial As SqlConnection = New Connection().bancoESocial
                ' Only a successful result writes numeroRecibo; a failed one leaves the stored
                ' receipt number as it was.
                If retornoProcessamento = True Then
                    bancoESocial.Execute("UPDATE S2221 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial",
                                    New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    ' True only means the statement ran without error, even when no row has the
                    ' given IdESocial.
                    Return True
                 Else
                    bancoESocial.Execute("UPDATE S2221 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial",
                                    New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            ' Errors are shown in a critical message box and then reported to the caller as False.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
