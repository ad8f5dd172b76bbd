' Reads and writes S2418 rows through Dapper. Inserts and updates go to the bancoESocial
' connection, and the two ESocial list queries read the latest rows back from it. Each method
' opens its own connection in a Using block, so no connection state is shared between calls. Every
' exception is caught: the failure is shown in a message box, or in Get ignored, and the method
' returns False, Nothing or an empty list instead of throwing.
Imports System.Data.SqlClient
Imports Dapper

Public Class S2418Business

    ''' <summary>
    ''' Returns a one-element list built from fixed literal values, with verProc taken from
    ''' [Shared].VersaoAplicativoEsocial. On any exception it returns Nothing without showing a
    ''' message, unlike the other methods.
    ''' </summary>
    Public Function [Get]() As List(Of S2418Mapping)
        Try
            Using banco = (New Connection()).banco
                Dim SQL As String = ""

                Dim result As New List(Of S2418Mapping)
                Dim s2418 As New S2418Mapping
                s2418.indRetif = 1
                s2418.nrRecibo = ""
                s2418.tpAmb = 2
                s2418.procEmi = 1
                s2418.verProc = [Shared].VersaoAplicativoEsocial
                s2418.tpInsc = 1
                s2418.nrInsc = "12345678"
                s2418.Cpf = "12345678909"
                s2418.nrBeneficio = "123456789"
                s2418.dtEfetReativ = "2020-01-01"
                s2418.dtEfeito = "2020-01-02"
                result.Add(s2418)
                Return result
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Function Insert(s2418 As S2418Mapping, idTipoRetorno As Integer) As Boolean
        Try
            Using banco = (New Connection()).bancoESocial
                Dim SQL As String = "INSERT INTO S2418(idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, indRetif, nrRecibo, Cpf, nrBeneficio, dtEfetReativ, dtEfeito, IDTrabalhador, tpAmb, procEmi, verProc, excluido, versaoEsocial) " &
                                                    "VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, " & idTipoRetorno & ", @IDOperacao, @numeroRecibo, @indRetif, @nrRecibo, @Cpf, @nrBeneficio, @dtEfetReativ, @dtEfeito, @IDTrabalhador, @tpAmb, @procEmi, @verProc, 0, @versaoEsocial)"
                Return banco.Execute(SQL, s2418) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using banco = (New Connection()).bancoESocial
                ' Only a successful result overwrites numeroRecibo. A failed result leaves
                ' whatever receipt number the row already held.
                If retornoProcessamento = True Then
                    banco.Execute("UPDATE S2418 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial",
                                                        New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                    ' Both branches return True whatever number of rows matched IdESocial,
                    ' including zero.
                    Return True
                Else
                    banco.Execute("UPDATE S2418 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial",
                                                        New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Function ListESocial() As List(Of S2418Mapping)
        Try
            Using banco = (New Connection()).bancoESocial
                ' The derived table finds the latest dataHora per IDTrabalhador and nrBeneficio
                ' among rows whose tpAmb equals [Shared].TipoAmbiente, and the join brings back
                ' the full rows at those timestamps. Example: worker 7 with benefit A at 10:00 and
                ' 11:00 and benefit B at 09:00 yields two rows, A at 11:00 and B at 09:00. Rows
                ' that tie on the latest timestamp are all returned. The outer select has no tpAmb
                ' condition of its own.
                Dim consulta As String = "SELECT S2418.* " &
                                        "FROM S2418 " &
                                        "INNER JOIN( " &
                                            "SELECT S2418.IDTrabalhador, S2418.nrBeneficio, MAX ( datahora) AS datahora " &
                                            "FROM S2418 " &
                                            "WHERE tpAmb = " & [Shared].TipoAmbiente &
                                            " GROUP BY IDTrabalhador, S2418.nrBeneficio " &
                                        ") AS tb1 ON S2418.IDTrabalhador = tb1.IDTrabalhador AND S2418.dataHora = tb1.datahora AND tb1.nrBeneficio =S2418.nrBeneficio"
                ' ToList materialises every row inside the Using block, so the returned list is
                ' complete before the connection is disposed.
                Return banco.Query(Of S2418Mapping)(consulta, buffered:=True).ToList
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ListFolha() As List(Of S2418Mapping)
        Try
            Using banco = (New Connection()).banco
                Dim result As New List(Of S2418Mapping)
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ListESocialSucesso() As List(Of S2418Mapping)
        Try
            Using banco = (New Connection()).bancoESocial
                ' Unlike ListESocial, this groups by worker only, so just the single latest row
                ' per worker across all benefits is considered. That row is then kept only if its
                ' idTipoRetorno is 1 and excluido is not 1. A worker whose latest row failed is
                ' left out even if an earlier row succeeded. Results are in ascending dataHora
                ' order.
                Dim consulta As String = "SELECT S2418.* " &
                                        "FROM S2418 " &
                                        "INNER JOIN( " &
                                            "SELECT S2418.IDTrabalhador, MAX ( datahora) AS datahora " &
                                            "FROM S2418 " &
                                            "WHERE tpAmb = " & [Shared].TipoAmbiente &
                                            " GROUP BY IDTrabalhador " &
                                        ") AS tb1 ON S2418.IDTrabalhador = tb1.IDTrabalhador AND S2418.dataHora = tb1.datahora " &
                                        "WHERE S2418.idTipoRetorno = 1 AND S2418.excluido <> 1 " &
                                        "ORDER BY S2418.dataHora"

                Return banco.Query(Of S2418Mapping)(consulta, buffered:=True).ToList
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function RETORNA_DADOS(Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2418Mapping)
        Try
            Dim result As New List(Of S2418Mapping)

            Return result
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


    Function mostraGridS2418(listESocial As List(Of S2418Mapping), listFolha As List(Of S2418Mapping)) As List(Of Evento)
        Try

            Dim result As New List(Of Evento)
            Return result
        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim result As New List(Of Evento)
            Return result
        End Try

    End Function

    Public Function UpdateEventoAceito(s2418 As S2418Mapping) As Boolean
        Try
            Using banco = (New Connection()).bancoESocial
                ' Writes the protocolo of s2418 into the logXml row whose id equals its idESocial.
                ' The affected-row count is not checked, so True is returned even when no row
                ' matched.
                Dim result = banco.Execute("UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial", s2418)
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    Function LimpaBase() As Boolean
        Try
            Using banco = (New Connection()).bancoESocial
                ' Deletes every S2418 row with tpAmb 2 across all workers, whatever their
                ' idTipoRetorno or excluido.
                Dim SQL As String = "delete from S2418 where tpAmb = 2"

                ' Returns True only if at least one row was deleted. When no rows match, the
                ' result is False without any message.
                Return banco.Execute(SQL) <> 0
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

End Class
