' Stores S5012 withholding records and their monthly and daily code rows in the database reached
' through bancoESocial, and reads them back as grid rows and report lines. FiltraDados parses a
' logged return XML into an S5012Mapping with its child lists. Insert then writes that mapping and
' its children in one transaction, and UpdateEventoProcessado later records the processing outcome
' by IdESocial. The list methods filter stored rows by the shared environment, and some also by
' the shared year and month. mostraGridS5012 turns such a list into Evento rows, and ListRelatorio
' builds report lines described through BuscaDescricaoCodigoReceitaIRRF.
Imports System.Data.SqlClient
Imports System.Xml
Imports Dapper

''' <summary>
''' No instance state: every method builds its own Connection. Most methods catch every exception,
''' show it in a message box and return a sentinel (Nothing, False, 0 or an empty list), so callers
''' must test the result rather than expect an exception.
''' </summary>
Public Class S5012Business

    Public Function [Get]() As List(Of S5012Mapping)
        Try
            Using conn = (New Connection()).banco
                Dim lista = New List(Of S5012Mapping)()
                Dim obj = New S5012Mapping()
                obj.perApur = "2018-01"
                obj.tpInsc = 1
                obj.nrInsc = "123456789"
                obj.nrRecArqBase = "adsfasdfasdfasdf"
                obj.indExistInfo = 1
                Dim sql As String = ""
                Return lista
            End Using


        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    Public Function VerificaEvento(s5012 As S5012Mapping)


    End Function

    Public Function Update(s5012 As S5012Mapping)

    End Function


    Public Function Insert(s5012 As S5012Mapping) As Boolean
        Try
            Using conn = (New Connection().bancoESocial)
                If conn.State = ConnectionState.Closed Then conn.Open()
                Using tran = conn.BeginTransaction()
                Dim stringSQL = "INSERT INTO [dbo].[S5012]( [IdESocial], [Protocolo], [retornoProcessamento], [mensagemProcessamento], [idTipoRetorno], [numeroRecibo], [IDOperacao], [dataHora], [Usuario], [Maquina], [excluido], [versaoEsocial], [IDEsocialEvento], [tpAmb], [IdEvento], [indApuracao], [perApur], [tpInsc], [nrInsc], [nrRecArqBase], [indExistInfo], [verProc]) VALUES ( @IdESocial, @Protocolo, @retornoProcessamento, @mensagemProcessamento, @idTipoRetorno, @numeroRecibo, @IDOperacao, @dataHora, @Usuario, @Maquina, @excluido, @versaoEsocial, @IDEsocialEvento, @tpAmb, @IdEvento, @indApuracao, @perApur, @tpInsc, @nrInsc, @nrRecArqBase, @indExistInfo, @verProc )"
                ' tran must be passed because SqlClient rejects a command on a connection with an
                ' open transaction unless it is enlisted in it.
                conn.Execute(stringSQL, s5012, tran)

                'Criar as listas 
                If Not IsNothing(s5012.listaInfoCRDia) Then

                    ' A list that is Nothing is skipped, and an empty list inserts nothing. Each
                    ' item is passed whole, so its idEsocial must already match the header, as
                    ' FiltraDados arranges.
                    For Each obj In s5012.listaInfoCRDia
                        Dim stringSQL2 = "INSERT INTO [dbo].[S5012InfoCRDia]( [idEsocial], [perApurDia], [CRDia], [vrCRDia], [vrCRDiaSusp]) VALUES ( @idEsocial, @perApurDia, @CRDia, @vrCRDia, @vrCRDiaSusp )"
                        Dim verificacao2 = conn.Execute(stringSQL2, obj, tran) <> 0
                    Next
                End If

                If Not IsNothing(s5012.listaInfoCRMen) Then

                    ' The anonymous object limits the parameters to the four columns of this
                    ' insert.
                    For Each obj In s5012.listaInfoCRMen
                        Dim stringSQL2 = "INSERT INTO [dbo].[S5012InfoCRMen]( [idEsocial], [CRMen], [vrCRMen], [vrCRMenSusp]) VALUES ( @idEsocial, @CRMen, @vrCRMen, @vrCRMenSusp )"
                        Dim verificacao2 = conn.Execute(stringSQL2, New With {obj.idEsocial, obj.CRMen, obj.vrCRMen, obj.vrCRMenSusp}, tran) <> 0
                    Next
                End If


                ' Reached only when every insert succeeded. If an exception leaves first,
                ' disposing the uncommitted transaction rolls back the header and any child rows
                ' already written.
                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    Public Function [MaxID]()

    End Function

    ''' <summary>
    ''' Records the outcome on the row keyed by IdESocial. The count in a is not consulted, so True
    ''' is returned even if no row has that IdESocial.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using conn = (New Connection()).bancoESocial
                Dim a As Integer
                ' Only a True outcome writes numeroRecibo. On False, the receipt number already
                ' stored is left as it was.
                If retornoProcessamento Then
                    a = conn.Execute("UPDATE S5012 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    Return True
                Else
                    a = conn.Execute("UPDATE S5012 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Non-deleted records of the current environment, in database order, or Nothing on error.
    ''' excluido &lt;&gt; 1 also drops rows whose excluido is NULL, since that comparison is unknown
    ''' in SQL.
    ''' </summary>
    Function ListESocial() As List(Of S5012Mapping)
        Try
            Using conn = (New Connection()).bancoESocial
                Dim sql As String = "Select * from S5012 where excluido <> 1 and tpAmb = @tpAmb"
                Dim lista = conn.Query(Of S5012Mapping)(sql, New With {.tpAmb = [Shared].TipoAmbiente}).ToList()
                Return lista
            End Using


        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ListFolha() As List(Of S5012Mapping)
        Try
            Using conn = (New Connection()).banco
                Dim lista As New List(Of S5012Mapping)
                Return lista
            End Using


        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts stored rows with this idEsocial. The 0 returned on error looks the same as a real
    ''' count of zero.
    ''' </summary>
    Public Function ContarEvento(idEsocial As String) As Int32
        Try
            Using conn = (New Connection()).bancoESocial
                Dim sql As String = "Select count(*) from S5012 where idEsocial = @idEsocial"
                Dim total = conn.Query(Of Int32)(sql, New With {idEsocial}).SingleOrDefault
                Return total
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' ReadXml turns each element with attributes or child elements into a DataTable named after
    ''' it, with attributes and text-only children as columns, and the code copies fields out by
    ''' table and column name. Header fields come first from log, evento and the Shared settings.
    ''' log.id is provisional and is replaced by the id attribute of evtIrrf.
    ''' </summary>
    Public Function FiltraDados(log As LogXml, evento As Evento) As S5012Mapping
        Try
            Dim xml As XDocument = XDocument.Parse(log.xml_retorno)
            Dim doc As XmlDocument = New XmlDocument
            Dim ds = New DataSet
            ds.ReadXml(xml.CreateReader)

            Dim itemMapping As New S5012Mapping
            itemMapping.IdESocial = log.id
            itemMapping.versaoEsocial = [Shared].VersaoEsocial
            itemMapping.Usuario = log.usuario
            itemMapping.Maquina = log.maquina
            itemMapping.dataHora = log.dataHora
            itemMapping.Protocolo = log.protocolo
            itemMapping.IDEsocialEvento = evento.Id
            itemMapping.excluido = 0
            itemMapping.idTipoRetorno = log.IDTipoRetorno
            itemMapping.IdEvento = evento.Nome
            itemMapping.IDOperacao = OperacaoEvento.INCLUSAO
            itemMapping.tpAmb = [Shared].TipoAmbiente
            itemMapping.verProc = [Shared].VersaoAplicativoEsocial

            ' evtIrrf, ideEvento, ideEmpregador and infoIRRF are required. If one is absent,
            ' ds.Tables returns Nothing, reading Rows throws and the method returns Nothing. Where
            ' a table has several rows, the last row's values win.
            Dim tabela = ds.Tables("evtIrrf")

            For Each row As DataRow In tabela.Rows
                itemMapping.IdESocial = row("id").ToString
            Next


            Dim tabelaideEvento = ds.Tables("ideEvento")

            For Each row As DataRow In tabelaideEvento.Rows
                itemMapping.perApur = row("perApur").ToString
            Next

            Dim tabelaideEmpregador = ds.Tables("ideEmpregador")

            For Each row As DataRow In tabelaideEmpregador.Rows
                itemMapping.tpInsc = row("tpInsc").ToString
                itemMapping.nrInsc = row("nrInsc").ToString
            Next

            Dim tabelaInfoIRRF = ds.Tables("infoIRRF")

            For Each row As DataRow In tabelaInfoIRRF.Rows
                ' nrRecArqBase is also copied to numeroRecibo, so the mapping carries it as the
                ' receipt number before any UpdateEventoProcessado call.
                itemMapping.nrRecArqBase = row("nrRecArqBase").ToString
                itemMapping.indExistInfo = row("indExistInfo").ToString
                itemMapping.numeroRecibo = row("nrRecArqBase").ToString
                itemMapping.indExistInfo = row("indExistInfo").ToString
            Next

            ' infoCRMen and infoCRDia are optional. When one is absent, its list property stays
            ' unset and Insert skips that child table.
            Dim listaInfoCRMen As New List(Of S5012InfoCRMen)
            Dim tabelaInfoCRMen = ds.Tables("infoCRMen")
            If Not IsNothing(tabelaInfoCRMen) Then
                For Each row As DataRow In tabelaInfoCRMen.Rows
                    Dim item As New S5012InfoCRMen()

                    ' The id is read after the evtIrrf id has been applied, so each child shares
                    ' the header key that Insert writes and ListRelatorio joins on.
                    item.idEsocial = itemMapping.IdESocial.Trim.ToString
                    item.CRMen = row("CRMen").ToString
                    item.vrCRMen = ConvertStringToDecimalDataObject(row("vrCRMen").ToString)

                    ' The column exists only if some row in the return had the element. A row that
                    ' lacks it while the column exists gives DBNull, and ToString turns that into
                    ' "", which is read as no value.
                    If row.Table.Columns.Contains("vrCRMenSusp") Then
                        item.vrCRMenSusp = ConvertStringToDecimalDataObject(row("vrCRMenSusp").ToString)
                    End If


                    listaInfoCRMen.Add(item)
                Next

                itemMapping.listaInfoCRMen = listaInfoCRMen

            End If

            Dim listaInfoCRDia As New List(Of S5012InfoCRDia)
            Dim tabelaInfoCRDia = ds.Tables("infoCRDia")
            If Not IsNothing(tabelaInfoCRDia) Then
                For Each rowInfoCRDIA As DataRow In tabelaInfoCRDia.Rows
                    Dim itemLista As New S5012InfoCRDia()
                    itemLista.IdESocial = itemMapping.IdESocial
                    ' CDec drops leading zeros, so a cell of "05" is stored as "5". An empty or
                    ' non-numeric cell throws, and that discards the whole mapping.
                    itemLista.perApurDia = CDec(rowInfoCRDIA("perApurDia")).ToString
                    itemLista.CRDia = rowInfoCRDIA("CRDia").ToString
                    itemLista.vrCRDia = ConvertStringToDecimalDataObject(rowInfoCRDIA("vrCRDia").ToString)

                    If rowInfoCRDIA.Table.Columns.Contains("vrCRDiaSusp") Then
                        itemLista.vrCRDiaSusp = ConvertStringToDecimalDataObject(rowInfoCRDIA("vrCRDiaSusp").ToString)
                    End If


                    listaInfoCRDia.Add(itemLista)
                Next
                itemMapping.listaInfoCRDia = listaInfoCRDia

            End If
            Return itemMapping
        Catch ex As Exception
            MsgBox(ex.ToString)

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Only records whose idTipoRetorno is SUCESSO, REJEITADOS or AGUARDANDO_PROCESSAMENTO produce
    ''' a row, and any other value is dropped. The three branches differ only in SituacaoEnvio and
    ''' idTipoRetorno, so a change to one usually belongs in all three. A Nothing list throws inside
    ''' the loop and yields an empty list.
    ''' </summary>
    Function mostraGridS5012(listESocial As List(Of S5012Mapping)) As List(Of Evento)
        Try
            Dim listaFinal As List(Of Evento) = New List(Of Evento)

            For Each item In listESocial

                If item.idTipoRetorno = TipoRetorno.SUCESSO Then
                    Dim evento = New Evento()
                    evento.Nome = "S5012"
                    evento.Descricao = "Imposto de Renda Retido na Fonte Consolidado por Contribuinte"
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrf/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = item.Protocolo
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Enviado com Sucesso"
                    evento.idTipoRetorno = TipoRetorno.SUCESSO
                    evento.NumeroRecibo = ""
                    ' Example: perApur "2018-01" and nrInsc "123456789" give "Periodo: 2018-01 -
                    ' CNPJ: 123456789".
                    evento.Observacao = "Periodo: " & item.perApur & " - CNPJ: " & item.nrInsc
                    ' Id carries IdESocial, the key that UpdateEventoProcessado and ContarEvento
                    ' use.
                    evento.Id = item.IdESocial
                    listaFinal.Add(evento)

                End If

                If item.idTipoRetorno = TipoRetorno.REJEITADOS Then
                    Dim evento = New Evento()
                    evento.Nome = "S5012"
                    evento.Descricao = "Imposto de Renda Retido na Fonte Consolidado por Contribuinte"
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrf/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = item.Protocolo
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Rejeitado"
                    evento.idTipoRetorno = TipoRetorno.REJEITADOS
                    evento.NumeroRecibo = ""
                    evento.Observacao = "Periodo: " & item.perApur & " - CNPJ: " & item.nrInsc
                    evento.Id = item.IdESocial
                    listaFinal.Add(evento)
                End If

                If item.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                    Dim evento = New Evento()
                    evento.Nome = "S5012"
                    evento.Descricao = "Imposto de Renda Retido na Fonte Consolidado por Contribuinte"
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrf/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = item.Protocolo
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                    evento.NumeroRecibo = ""
                    evento.Observacao = "Periodo: " & item.perApur & " - CNPJ: " & item.nrInsc
                    evento.Id = item.IdESocial
                    listaFinal.Add(evento)
                End If

            Next

            Return listaFinal
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return New List(Of Evento)
        End Try

    End Function

    ''' <summary>
    ''' Successful (idTipoRetorno = 1), non-deleted records of the current environment for the
    ''' shared period, oldest dataHora first. Returns Nothing on error.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S5012Mapping)
        Try
            Using conn = (New Connection()).bancoESocial
                ' The month is padded to two digits: Ano 2018 and Mes "3" give "2018-03".
                Dim perApurString As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                Dim sql As String = "SELECT s.* FROM S5012 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = @tpAmb ORDER BY S.dataHora"
                Dim lista = conn.Query(Of S5012Mapping)(sql, New With {.perApur = perApurString, .tpAmb = [Shared].TipoAmbiente}).ToList()
                ' In December a second query also fetches records whose perApur is the bare year,
                ' such as "2018". Those are appended after the monthly ones, so dataHora order
                ' holds only within each group.
                If [Shared].Mes = 12 Then
                    Dim sql2 As String = "SELECT s.* FROM S5012 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = @tpAmb ORDER BY S.dataHora"
                    Dim lista2 = conn.Query(Of S5012Mapping)(sql2, New With {.perApur = [Shared].Ano, .tpAmb = [Shared].TipoAmbiente}).ToList()
                    lista.AddRange(lista2)
                End If

                Return lista
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' First finds the S5012 record whose IDEsocialEvento points at the latest non-deleted S1299
    ''' row of the shared period and environment. It then lists that record's monthly code and value
    ''' rows as report lines.
    ''' </summary>
    Function ListRelatorio() As List(Of S5012ValoresRelatorio)
        Try
            Using conn = (New Connection()).bancoESocial
                Dim lista = New List(Of S5012ValoresRelatorio)()
                Dim perApurString As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                ' The inner MAX picks the newest dataHora among non-deleted S1299 rows of the
                ' period and environment. Because the outer WHERE tests S1299 columns, only S5012
                ' rows with a matching S1299 row remain after the LEFT JOIN.
                Dim sqlIdESocial As String = "SELECT DISTINCT S5012.IdESocial " &
                        "FROM S5012 " &
                        "LEFT JOIN S1299 ON S5012.IDEsocialEvento = S1299.idESocial " &
                        "WHERE S1299.perApur = @perApur AND S1299.tpAmb = @tpAmb AND S1299.excluido = 0 AND S1299.dataHora = ( " &
                            "SELECT MAX (dataHora) FROM s1299 " &
                            "WHERE S1299.perApur = @perApur " &
                            "AND excluido = 0 " &
                            "AND S1299.tpAmb = @tpAmb)"

                ' No match gives Nothing, so the next query finds nothing and the result is an
                ' empty list. Two or more distinct ids make SingleOrDefault throw, and the catch
                ' also returns an empty list.
                Dim idESocial = conn.Query(Of String)(sqlIdESocial, New With {.perApur = perApurString, .tpAmb = [Shared].TipoAmbiente}).SingleOrDefault
                ' The LEFT JOIN keeps a header without monthly rows as one line whose CRMen and
                ' values are NULL.
                Dim stringSql As String = "SELECT S5012.IdESocial, S5012.perApur, S5012InfoCRMen.CRMen, S5012InfoCRMen.vrCRMen, S5012InfoCRMen.vrCRMenSusp " &
                        "FROM S5012 " &
                        "LEFT JOIN S5012InfoCRMen ON S5012.IdESocial = S5012InfoCRMen.idEsocial " &
                        "WHERE s5012.idEsocial = @idEsocial"
                Dim listaTemp = conn.Query(Of S5012ValoresRelatorio)(stringSql, New With {.idEsocial = idESocial}).ToList()

                For Each item In listaTemp

                    Dim itemLista As New S5012ValoresRelatorio
                    itemLista.idEsocial = item.idEsocial
                    itemLista.perApur = perApurString
                    itemLista.CRMen = item.CRMen
                    ' Codes not in the table get an empty description.
                    itemLista.CRMenDescricao = BuscaDescricaoCodigoReceitaIRRF(itemLista.CRMen)
                    itemLista.vrCRMen = item.vrCRMen
                    itemLista.vrCRMenSusp = item.vrCRMenSusp

                    lista.Add(itemLista)

                Next

                Return lista
            End Using


        Catch ex As Exception
            MsgBox(ex.ToString)
            Return New List(Of S5012ValoresRelatorio)
        End Try
    End Function

    ''' <summary>
    ''' Matches the code against the listed values. Any other code, and any exception, yields an
    ''' empty string rather than Nothing.
    ''' </summary>
    Public Function BuscaDescricaoCodigoReceitaIRRF(codigoReceita As Object) As String
        Try
            Select Case codigoReceita
                Case "056107"
                    Return "IRRF mensal, 13° salário e férias sobre trabalho assalariado no país ou ausente no exterior a serviço do país, exceto se contratado por empregador doméstico ou por segurado especial sujeito a recolhimento unificado"

                Case "056108"
                    Return "IRRF mensal e férias - Empregado doméstico"

                Case "056109"
                    Return "IRRF 13° salário na rescisão de contrato de trabalho - Empregado doméstico"

                Case "056110"
                    Return "IRRF - Empregado doméstico 13º salário"

                Case "056111"
                    Return "IRRF - Empregado/Trabalhador rural - Segurado especial"

                Case "056112"
                    Return "IRRF - Empregado/Trabalhador rural - Segurado especial 13° salário"

                Case "056113"
                    Return "IRRF - Empregado/Trabalhador rural - Segurado especial 13° salário rescisório"

                Case "058806"
                    Return "IRRF sobre rendimento do trabalho sem vínculo empregatício"

                Case "061001"
                    Return "IRRF sobre rendimentos relativos a prestação de serviços de transporte rodoviário internacional de carga, pagos a transportador autônomo PF residente no Paraguai"

                Case "353301"
                    Return "Proventos de aposentadoria, reserva, reforma ou pensão pagos por previdência pública"

                Case "356201"
                    Return "IRRF sobre participação dos trabalhadores em lucros ou resultados - PLR"

                Case "188901"
                    Return "Rendimentos Recebidos Acumuladamente - RRA"

            End Select

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
