' Assembles S1260 event data for a caller and writes the processing outcome back into the S1260
' table. Get returns an in-memory object graph of one event, built from fixed values, with nested
' commercialization, acquirer, invoice and judicial-process lists. UpdateEventoProcessado runs a
' parameterized Dapper UPDATE keyed by IdESocial on the bancoESocial connection. Each method opens
' its own connection inside a Using block, so calls share no connection state.
Imports Dapper

Public Class S1260Business
    Public Function [Get]() As List(Of S1260Mapping)
        Try
            Using banco = New Connection().banco
                Dim listaS1260 As New List(Of S1260Mapping)
                ' Only one event object is built, so the returned list has exactly one element
                ' whenever no exception occurs.
                Dim objS1260 As New S1260Mapping
                objS1260.indRetif = 1
                objS1260.nrRecibo = "1.2.0000000000027270734"
                objS1260.perApur = "2020-01"
                objS1260.indGuia = 1
                objS1260.procEmi = 2
                objS1260.verProc = "1.0"
                objS1260.tpInsc = 2
                objS1260.nrInsc = "67152909032"
                objS1260.nrInscEstabRural = "29477649000180"

                Dim listaComerc As New List(Of S1260TpComerc)
                ' Each loop runs 0 To 2 inclusive, giving three entries per level: 3
                ' commercialization entries × 3 acquirers × 3 invoices = 27 invoice objects, plus
                ' 3 judicial-process entries per commercialization entry, 9 in all.
                For k As Integer = 0 To 2

                    Dim objTpComerc As New S1260TpComerc
                    objTpComerc.indComerc = 2
                    ' Amounts are kept as strings with a comma as the decimal separator, such as
                    ' "15,36", so no numeric parsing or culture conversion happens here.
                    objTpComerc.vrTotCom = "15,36"
                    Dim listaIdeAdquir As New List(Of S1260IdeAdquir)

                    For j As Integer = 0 To 2
                        Dim objIdeAdquir As New S1260IdeAdquir
                        objIdeAdquir.tpInsc = 1
                        objIdeAdquir.nrInsc = "29397176000100"
                        objIdeAdquir.vrComerc = "15,32"
                        ' A new invoice list is created for each acquirer, so no two acquirers
                        ' share the same list instance.
                        Dim listaNfs As New List(Of S1260Nfs)
                        For i As Integer = 0 To 2

                            Dim nfs As New S1260Nfs
                            nfs.serie = "aaaaa"
                            nfs.nrDocto = "sfasdf"
                            nfs.dtEmisNF = "2020-01-16"
                            nfs.vlrBruto = "15,21"
                            nfs.vrCPDescPR = "14,12"
                            nfs.vrRatDescPR = "45,14"
                            nfs.vrSenarDesc = "451,12"

                            listaNfs.Add(nfs)
                        Next
                        objIdeAdquir.listaNfs = listaNfs
                        listaIdeAdquir.Add(objIdeAdquir)
                    Next

                    objTpComerc.listaIdeAdquir = listaIdeAdquir

                    Dim listaInfoProcJud As New List(Of S1260InfoProcJud)
                    For u As Integer = 0 To 2
                        Dim objInfoProcJud As New S1260InfoProcJud
                        objInfoProcJud.tpProc = 1
                        objInfoProcJud.nrProc = "12331123324434123534"
                        objInfoProcJud.codSusp = 2
                        objInfoProcJud.vrCPSusp = "12,36"
                        objInfoProcJud.vrRatSusp = "21,14"
                        objInfoProcJud.vrSenarSusp = "36,21"

                        listaInfoProcJud.Add(objInfoProcJud)
                    Next
                    objTpComerc.listaInfoProcJud = listaInfoProcJud

                    listaComerc.Add(objTpComerc)

                Next

                objS1260.listaTpComerc = listaComerc


                listaS1260.Add(objS1260)

                Dim sql = "
                    
                "

                Return listaS1260
            End Using
        Catch ex As Exception
            ' Any failure while opening the connection or building the graph returns Nothing, so
            ' callers must test for Nothing before iterating.
            Return Nothing
        End Try
    End Function

    Public Function VerificaEvento(s1260 As S1260Mapping)

    End Function

    Public Function Update(s1260 As S1260Mapping)

    End Function

    Public Function Insert(s1260 As S1260Mapping)

    End Function

    Public Function MaxID()

    End Function

    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using banco = New Connection().bancoESocial
                ' Only a successful outcome writes numeroRecibo; on failure the receipt number
                ' already stored in the row is left as it was.
                If retornoProcessamento Then
                    Dim sql = "UPDATE S1260 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"

                    banco.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})

                    ' True is returned once Execute completes, whatever number of rows matched
                    ' IdESocial, including zero.
                    Return True
                Else
                    Dim sql = "UPDATE S1260 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"

                    banco.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})

                    Return True
                End If
            End Using
        Catch ex As Exception
            ' Errors are shown to the user in a modal message box and turned into False rather
            ' than rethrown.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


End Class
