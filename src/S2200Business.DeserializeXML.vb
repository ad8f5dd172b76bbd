' Turns a combined XML message into an S2200Mapping and stores it once. The message holds an
' "evento" part and a "recibo" part, and each wraps an eSocial document. Both eSocial documents
' are loaded into DataSets through schema inference, so each nested element becomes a table named
' after the element. The receipt DataSet supplies the reception time, protocol, receipt number and
' success or rejection status. The event DataSet fills the worker, address, contract, dependent
' and transfer fields. Finally the mapping is inserted and logged only when no record exists yet
' for its event id.
Imports System.Web.UI.WebControls
Imports DevExpress.XtraEditors.LookUpEdit
Imports Dapper
Imports System.Xml.Linq

Partial Public Class S2200Business


    ''' <summary>
    ''' Control passes through one long Try block in a fixed order: receipt data, then fixed flags,
    ''' then event id, then event sections, then persistence. The event id must be read before the
    ''' sections because an empty id ends the method early, so nothing is inserted.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S2200Mapping

        ' Any failure is caught below and turns into a Nothing return. This includes a required
        ' table missing from the DataSet (Tables returns Nothing and the For Each over .Rows
        ' throws) and a required column missing from a row (the DataRow indexer throws).
        Try

            Dim doc As XDocument = XDocument.Parse(xml)

            Dim elementEvento As XElement = GetElement(doc, "evento")
            ' The found element is serialised and parsed again so that the next GetElement search
            ' for "eSocial" runs inside the evento part only, and not in the receipt's eSocial
            ' document.
            Dim xmlstr As String = elementEvento.ToString()

            ' xmlstr is kept until the end because the log call receives this evento XML text.
            Dim xDocEvento As XDocument = XDocument.Parse(xmlstr)

            Dim element As XElement = GetElement(xDocEvento, "eSocial")
            Dim xmlstrFile2 As String = element.ToString()

            'let's start by converting the xml string(that contains all the changes on your data) to a XDocument 
            Dim xDocEsocial As XDocument = XDocument.Parse(xmlstrFile2)

            'Create a new Dataset
            Dim dsResultante As DataSet = New System.Data.DataSet()
            'filling it with the schema 
            dsResultante.ReadXml(xDocEsocial.CreateReader())

            'agora vamos fazer os procedimentods para o recibo 


            Dim elementRecibo As XElement = GetElement(doc, "recibo")
            ' The receipt search starts from the original document, not from the evento part,
            ' because "recibo" is a sibling part of the message.
            Dim xmlstrRecibo As String = elementRecibo.ToString()

            Dim xDocRecibo As XDocument = XDocument.Parse(xmlstrRecibo)

            Dim elementReciboEsocial As XElement = GetElement(xDocRecibo, "eSocial")
            ' xmlstrFile2Recibo is reused later as the processing message on success and as the
            ' receipt text passed to the log.
            Dim xmlstrFile2Recibo As String = elementReciboEsocial.ToString()

            'let's start by converting the xml string(that contains all the changes on your data) to a XDocument 
            Dim xdocumentRecibo As XDocument = XDocument.Parse(xmlstrFile2Recibo)

            'Create a new Dataset

            Dim dsResultanteRecibo As DataSet = New System.Data.DataSet()
            'filling it with the schema 
            dsResultanteRecibo.ReadXml(xdocumentRecibo.CreateReader())


            ' A single mapping object collects every value. Each loop below assigns scalar fields
            ' row by row, so when a table has several rows the last row's values win.
            Dim S2200Mapping As S2200Mapping = New S2200Mapping

            ' The user and machine are stamped before parsing, so they are present on every
            ' mapping that reaches the insert.
            S2200Mapping.Usuario = [Shared].UsuarioBanco
            S2200Mapping.Maquina = Environment.MachineName


            ' "recepcao" is required: if the receipt has no such element, the table is Nothing and
            ' the loop below throws into the Catch.
            Dim tabelaRecepcao As DataTable = dsResultanteRecibo.Tables("recepcao")

            'dhRecepcao
            For Each dr As DataRow In tabelaRecepcao.Rows
                ' The reception timestamp is normalised to a sortable text form. For example, a
                ' parsed value of 5 March 2021 14:20:00 becomes "2021-03-05 14:20:00".
                Dim dhRecepcao As String = CDate(dr("dhRecepcao")).ToString("yyyy-MM-dd HH:mm:ss")
                S2200Mapping.dataHora = dhRecepcao
            Next

            ' The same recepcao table is read again under a second name. The protocol column
            ' exists only if at least one recepcao element carried it, which is why
            ' Columns.Contains is checked first.
            Dim recepcao As DataTable = dsResultanteRecibo.Tables("recepcao")

            For Each row As DataRow In recepcao.Rows
                'proximo passo que nesse caso é a chave do eSocial que deve ser gravada no banco de dados
                If row.Table.Columns.Contains("protocoloEnvioLote") Then
                    ' Contains tests the table schema, not the row. A row lacking the element
                    ' holds DBNull, whose ToString gives an empty string.
                    Dim tmpProtocolo As String = row("protocoloEnvioLote").ToString()
                    S2200Mapping.Protocolo = tmpProtocolo
                End If
            Next

            ' The "recibo" table is optional and is null-checked, so a receipt without it leaves
            ' numeroRecibo unset.
            Dim tabelaRecibo As DataTable = dsResultanteRecibo.Tables("recibo")

            If Not IsNothing(tabelaRecibo) Then
                For Each dr As DataRow In tabelaRecibo.Rows
                    Dim nrRecibo As String = dr("nrRecibo").ToString()
                    S2200Mapping.numeroRecibo = nrRecibo
                Next
            End If

            'agora sim podemos setar a variavel e fazer o restante dos dados

            If Not String.IsNullOrEmpty(S2200Mapping.numeroRecibo) Then
                ' A non-empty receipt number is the only test for success. The receipt's eSocial
                ' XML text is then kept as the processing message; a rejected result leaves that
                ' message unset.
                S2200Mapping.idTipoRetorno = TipoRetorno.SUCESSO
                S2200Mapping.mensagemProcessamento = xmlstrFile2Recibo
            Else
                ' Rejection is recorded, but processing continues, so rejected events are still
                ' mapped and may be inserted with the REJEITADOS return type.
                S2200Mapping.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            ' These flags take the same values for every event handled here: not deleted, an
            ' inclusion operation, and a processing return present.
            S2200Mapping.excluido = False

            S2200Mapping.IDOperacao = OperacaoEvento.INCLUSAO

            S2200Mapping.retornoProcessamento = True 'tem retorno

            S2200Mapping.versaoEsocial = [Shared].VersaoEsocial

            ' The event id comes from the evtAdmissao table. If that table is missing, the id
            ' stays empty and the early exit below applies.
            Dim evtAdmissao As DataTable = dsResultante.Tables("evtAdmissao")

            If Not IsNothing(evtAdmissao) Then
                For Each dr As DataRow In evtAdmissao.Rows
                    Dim id As String = dr("id").ToString()
                    S2200Mapping.IdESocial = id
                Next
            End If


            ' Exit Function returns the implicit function value, which is never assigned here, so
            ' the caller receives Nothing. No insert or log happens in that case.
            If String.IsNullOrEmpty(S2200Mapping.IdESocial) Then
                Exit Function
            End If

            ' ideEvento, ideEmpregador, trabalhador, nascimento and brasil are read without a null
            ' check, so any of them missing throws into the Catch.
            Dim ideEvento As DataTable = dsResultante.Tables("ideEvento")

            For Each row As DataRow In ideEvento.Rows
                S2200Mapping.indRetif = row("indRetif").ToString()
                ' nrRecibo inside ideEvento is optional, and is separate from numeroRecibo, which
                ' comes from the receipt.
                If row.Table.Columns.Contains("nrRecibo") Then
                    S2200Mapping.nrRecibo = row("nrRecibo").ToString
                End If
                S2200Mapping.tpAmb = row("tpAmb").ToString()
                S2200Mapping.procEmi = row("procEmi").ToString()
                S2200Mapping.verProc = row("verProc").ToString()
            Next

            Dim ideEmpregador As DataTable = dsResultante.Tables("ideEmpregador")

            For Each row As DataRow In ideEmpregador.Rows
                S2200Mapping.tpInsc = row("tpInsc").ToString()
                S2200Mapping.nrInsc = row("nrInsc").ToString()
            Next

            Dim trabalhador As DataTable = dsResultante.Tables("trabalhador")

            ' Fields read without a Contains check (cpfTrab, nmTrab, sexo, racaCor, grauInstr)
            ' must exist as columns, or the indexer throws. estCiv and nmSoc are optional.
            For Each row As DataRow In trabalhador.Rows
                S2200Mapping.Cpf = row("cpfTrab").ToString()
                S2200Mapping.nmTrab = row("nmTrab").ToString()
                S2200Mapping.sexo = row("sexo").ToString()
                S2200Mapping.racaCor = row("racaCor").ToString()

                If row.Table.Columns.Contains("estCiv") Then
                    S2200Mapping.estCiv = row("estCiv").ToString()
                End If

                S2200Mapping.grauInstr = row("grauInstr").ToString()

                If row.Table.Columns.Contains("nmSoc") Then
                    S2200Mapping.nmSoc = row("nmSoc").ToString()
                End If

            Next


            Dim nascimento As DataTable = dsResultante.Tables("nascimento")

            For Each row As DataRow In nascimento.Rows
                ' Birth date and countries are copied as raw text, with no date conversion, unlike
                ' the reception and admission dates.
                S2200Mapping.dtNascto_Trab = row("dtNascto").ToString()
                S2200Mapping.paisNascto_Trab = row("paisNascto").ToString()
                S2200Mapping.paisNac_Trab = row("paisNac").ToString()
            Next

            ' The table name is "brasil", and so are the _brasil suffixes of the address fields.
            ' The localTempDom address below fills separate _LocalTempDom fields from columns with
            ' the same names.
            Dim brasil As DataTable = dsResultante.Tables("brasil")

            For Each row As DataRow In brasil.Rows
                S2200Mapping.tpLograd_brasil = row("tpLograd").ToString()
                S2200Mapping.dscLograd_brasil = row("dscLograd").ToString()
                S2200Mapping.nrLograd_brasil = row("nrLograd").ToString()
                If row.Table.Columns.Contains("complemento") Then
                    S2200Mapping.complemento_brasil = row("complemento").ToString()
                End If

                If row.Table.Columns.Contains("bairro") Then
                    S2200Mapping.bairro_brasil = row("bairro").ToString()
                End If

                S2200Mapping.cep_brasil = row("cep").ToString()
                S2200Mapping.codMunic_brasil = row("codMunic").ToString()
                S2200Mapping.uf_brasil = row("uf").ToString()
            Next

            ' Every deficiency flag except infoCota and observacao is required once the
            ' infoDeficiencia table exists.
            Dim infoDeficiencia As DataTable = dsResultante.Tables("infoDeficiencia")

            If Not IsNothing(infoDeficiencia) Then
                For Each row As DataRow In infoDeficiencia.Rows
                    S2200Mapping.defFisica = row("defFisica").ToString()
                    S2200Mapping.defVisual = row("defVisual").ToString()
                    S2200Mapping.defAuditiva = row("defAuditiva").ToString()
                    S2200Mapping.defMental = row("defMental").ToString()
                    S2200Mapping.defIntelectual = row("defIntelectual").ToString()
                    S2200Mapping.reabReadap = row("reabReadap").ToString()

                    If (row.Table.Columns.Contains("infoCota")) Then
                        S2200Mapping.infoCota = row("infoCota").ToString()
                    End If

                    If (row.Table.Columns.Contains("observacao")) Then
                        S2200Mapping.observacao = row("observacao").ToString()
                    End If

                Next
            End If

            ' Both contact columns are optional, so a contato element carrying only an email
            ' leaves fonePrinc unset.
            Dim contato As DataTable = dsResultante.Tables("contato")

            If Not IsNothing(contato) Then
                For Each row As DataRow In contato.Rows

                    If (row.Table.Columns.Contains("fonePrinc")) Then
                        S2200Mapping.fonePrinc = row("fonePrinc").ToString()
                    End If

                    If (row.Table.Columns.Contains("emailPrinc")) Then
                        S2200Mapping.emailPrinc = row("emailPrinc").ToString()
                    End If

                Next
            End If

            ' vinculo is required. Everything from dependents to training is read inside this
            ' loop, and each pass reads whole tables from the DataSet rather than rows tied to the
            ' current vinculo row.
            Dim vinculo As DataTable = dsResultante.Tables("vinculo")

            For Each rowVinculo As DataRow In vinculo.Rows
                ' matricula is taken as the raw text of the column.
                S2200Mapping.matricula = rowVinculo("matricula").ToString()

                Dim matricList As List(Of String) = S2200Mapping.matricula.Split("-").ToList

                S2200Mapping.matricula = S2200Mapping.matricula.ToString
                S2200Mapping.tpRegTrab = rowVinculo("tpRegTrab").ToString()
                S2200Mapping.tpRegPrev = rowVinculo("tpRegPrev").ToString()
                S2200Mapping.cadIni = rowVinculo("cadIni").ToString()


                ' Schema inference creates one "dependente" table for all dependente elements, so
                ' every dependent in the event becomes one list item here.
                Dim dependente As DataTable = dsResultante.Tables("dependente")


                ' The list and counter are rebuilt on each vinculo pass, so listaDependente ends
                ' up holding the list from the last pass.
                Dim dependenteList As List(Of S2200Dependente) = New List(Of S2200Dependente)()
                Dim x As Integer = 0


                If Not IsNothing(dependente) Then
                    For Each row2 As DataRow In dependente.Rows

                        Dim S2200Dependente As S2200Dependente = New S2200Dependente()

                        S2200Dependente.tpDep = row2("tpDep").ToString()
                        S2200Dependente.nmDep = row2("nmDep").ToString()
                        ' The dependent's birth date is parsed and reformatted with the current
                        ' culture's default format, unlike dtAdm, which uses the fixed
                        ' "yyyy-MM-dd" pattern.
                        S2200Dependente.dtNascto = CDate(row2("dtNascto")).ToString()
                        If row2.Table.Columns.Contains("cpfDep") Then
                            S2200Dependente.cpfDep = row2("cpfDep").ToString()

                        End If
                        If row2.Table.Columns.Contains("sexoDep") Then
                            S2200Dependente.sexoDep = row2("sexoDep").ToString
                        End If
                        S2200Dependente.depIRRF = row2("depIRRF").ToString()
                        S2200Dependente.depSF = row2("depSF").ToString()
                        S2200Dependente.incTrab = row2("incTrab").ToString()
                        S2200Dependente.IDTrabalhador = S2200Mapping.IDTrabalhador
                        ' After these two assignments IDTrabalhador always ends as 0 for each
                        ' dependent.
                        S2200Dependente.IDTrabalhador = 0

                        ' The counter is incremented before it is assigned, so ids start at 1:
                        ' three dependent rows get IDDependente 1, 2 and 3 in document order.
                        x = x + 1
                        S2200Dependente.IDDependente = x

                        dependenteList.Add(S2200Dependente)

                    Next

                End If

                ' The list is assigned even when it is empty, so listaDependente is never Nothing
                ' after a vinculo row.
                S2200Mapping.listaDependente = dependenteList


                ' tpRegTrab picks which branch runs: 1 reads the infoCeletista table and 2 reads
                ' infoEstatutario. Any other value skips both, and those fields stay unset.
                If S2200Mapping.tpRegTrab = 1 Then

                    Dim infoCeletista As DataTable = dsResultante.Tables("infoCeletista")

                    For Each row As DataRow In infoCeletista.Rows
                        ' The admission date is parsed and rewritten as "yyyy-MM-dd". For example,
                        ' an XML value of 2021-03-05 stays 2021-03-05 in that form.
                        S2200Mapping.dtAdm = CDate(row("dtAdm")).ToString("yyyy-MM-dd")
                        S2200Mapping.tpAdmissao = row("tpAdmissao").ToString()
                        S2200Mapping.indAdmissao = row("indAdmissao").ToString()
                        If row.Table.Columns.Contains("nrProcJud") Then
                            S2200Mapping.nrProcJud = row("nrProcJud").ToString()
                        End If
                        S2200Mapping.tpRegJor = row("tpRegJor").ToString()
                        S2200Mapping.natAtividade = row("natAtividade").ToString()

                        If (row.Table.Columns.Contains("dtBase")) Then
                            ' dtBase is converted to an integer and back to text, which drops
                            ' leading zeros: "05" becomes "5".
                            S2200Mapping.dtBase = CInt(row("dtBase")).ToString()
                        End If

                        S2200Mapping.cnpjSindCategProf = row("cnpjSindCategProf").ToString()

                        ' The FGTS table is optional. When several rows exist, the last dtOpcFGTS
                        ' read is kept.
                        Dim fgts As DataTable = dsResultante.Tables("FGTS")

                        If Not IsNothing(fgts) Then
                            For Each rowDtOp As DataRow In fgts.Rows

                                Dim dtopcfgts = rowDtOp("dtOpcFGTS").ToString()
                                S2200Mapping.dtOpcFGTS = dtopcfgts

                            Next
                        End If


                        ' The temporary-worker block is read once for each infoCeletista row.
                        Dim trabTemporario As DataTable = dsResultante.Tables("trabTemporario")

                        If Not IsNothing(trabTemporario) Then
                            For Each rowtrabTemporario As DataRow In trabTemporario.Rows
                                S2200Mapping.hipLeg = rowtrabTemporario("hipLeg").ToString()
                                S2200Mapping.justContr = rowtrabTemporario("justContr").ToString()

                                Dim ideEstabVinc As DataTable = dsResultante.Tables("ideEstabVinc")

                                ' ideEstabVinc is read without a null check, so a trabTemporario
                                ' without it throws into the Catch.
                                For Each rowideEstabVinc As DataRow In ideEstabVinc.Rows
                                    S2200Mapping.tpInsc_ideEstabVinc = rowideEstabVinc("tpInsc").ToString()
                                    S2200Mapping.nrInsc_ideEstabVinc = rowideEstabVinc("nrInsc").ToString()
                                Next

                            Next
                        End If

                        Dim ideTrabSubstituido As DataTable = dsResultante.Tables("ideTrabSubstituido")
                        ' The substitute-worker list is rebuilt for each infoCeletista row. Only
                        ' cpfTrabSubst is copied per entry.
                        Dim ideTrabSubstituidoList As List(Of S2200IdeTrabSubstituido) = New List(Of S2200IdeTrabSubstituido)()

                        If Not IsNothing(ideTrabSubstituido) Then

                            For Each rowTrabSubstituido As DataRow In ideTrabSubstituido.Rows

                                Dim S2200IdeTrabSubstituido As S2200IdeTrabSubstituido = New S2200IdeTrabSubstituido

                                S2200IdeTrabSubstituido.cpfTrabSubst = rowTrabSubstituido("cpfTrabSubst").ToString()

                                ideTrabSubstituidoList.Add(S2200IdeTrabSubstituido)
                            Next

                        End If

                        S2200Mapping.listaIdeTrabSubstituido = ideTrabSubstituidoList


                        Dim aprend As DataTable = dsResultante.Tables("aprend")

                        ' The apprentice registration reads tpInsc and nrInsc from the aprend
                        ' table into separate _aprend fields, so they do not overwrite the
                        ' employer's tpInsc and nrInsc.
                        If Not IsNothing(aprend) Then

                            For Each rowAprend As DataRow In aprend.Rows

                                S2200Mapping.tpInsc_aprend = rowAprend("tpInsc").ToString()

                                S2200Mapping.nrInsc_aprend = rowAprend("nrInsc").ToString()

                            Next

                        End If


                    Next


                End If

                ' Statutory branch: tpProv and dtExercicio are required, and the plan, ceiling and
                ' allowance fields are optional.
                If S2200Mapping.tpRegTrab = 2 Then


                    Dim infoEstatutario As DataTable = dsResultante.Tables("infoEstatutario")

                    For Each row As DataRow In infoEstatutario.Rows

                        S2200Mapping.tpProv = row("tpProv").ToString()
                        ' dtExercicio and dtIniAbono are copied as raw text, without the date
                        ' parsing used for dtAdm.
                        S2200Mapping.dtExercicio = row("dtExercicio").ToString()

                        If row.Table.Columns.Contains("tpPlanRP") Then
                            S2200Mapping.tpPlanRP = row("tpPlanRP").ToString()
                        End If

                        If row.Table.Columns.Contains("indTetoRGPS") Then
                            S2200Mapping.indTetoRGPS = row("indTetoRGPS").ToString()
                        End If
                        If row.Table.Columns.Contains("indAbonoPerm") Then
                            S2200Mapping.indAbonoPerm = row("indAbonoPerm").ToString()
                        End If
                        If row.Table.Columns.Contains("dtIniAbono") Then
                            S2200Mapping.dtIniAbono = row("dtIniAbono").ToString()
                        End If
                    Next

                End If

                'Tudo relacionado ao contrato de trabalho
                Dim infoContrato As DataTable = dsResultante.Tables("infoContrato")

                ' infoContrato is required, and of its columns only codCateg must always be
                ' present.
                For Each row As DataRow In infoContrato.Rows

                    If row.Table.Columns.Contains("nmCargo") Then
                        S2200Mapping.nmCargo = row("nmCargo").ToString()
                    End If

                    If row.Table.Columns.Contains("CBOCargo") Then
                        S2200Mapping.CBOCargo = row("CBOCargo").ToString()
                    End If

                    If row.Table.Columns.Contains("dtIngrCargo") Then
                        S2200Mapping.dtIngrCargo = row("dtIngrCargo").ToString()
                    End If

                    If row.Table.Columns.Contains("nmFuncao") Then
                        S2200Mapping.nmFuncao = row("nmFuncao").ToString()
                    End If

                    If row.Table.Columns.Contains("CBOFuncao") Then
                        S2200Mapping.CBOFuncao = row("CBOFuncao").ToString()
                    End If

                    If row.Table.Columns.Contains("acumCargo") Then
                        S2200Mapping.acumCargo = row("acumCargo").ToString()
                    End If

                    S2200Mapping.codCateg = row("codCateg").ToString()

                Next

                Dim remuneracao As DataTable = dsResultante.Tables("remuneracao")


                If Not IsNothing(remuneracao) Then
                    For Each row As DataRow In remuneracao.Rows

                        ' The fixed salary goes through ConvertStringToDecimalDataObject, while
                        ' undSalFixo is required whenever a remuneracao row exists.
                        S2200Mapping.vrSalFx = ExtendedMethods.ConvertStringToDecimalDataObject(row("vrSalFx").ToString())
                        S2200Mapping.undSalFixo = row("undSalFixo").ToString()
                        If row.Table.Columns.Contains("dscSalVar") Then
                            S2200Mapping.dscSalVar = row("dscSalVar").ToString()
                        End If

                    Next
                End If


                ' Contract duration: tpContr is required for each duracao row, and the end date,
                ' clause and object fields are optional.
                Dim duracao As DataTable = dsResultante.Tables("duracao")

                If Not IsNothing(duracao) Then
                    For Each row As DataRow In duracao.Rows
                        S2200Mapping.tpContr = row("tpContr").ToString()

                        If row.Table.Columns.Contains("dtTerm") Then
                            S2200Mapping.dtTerm = row("dtTerm").ToString()
                        End If

                        If row.Table.Columns.Contains("clauAssec") Then
                            S2200Mapping.clauAssec = row("clauAssec").ToString()
                        End If

                        If row.Table.Columns.Contains("objDet") Then
                            S2200Mapping.objDet = row("objDet").ToString()
                        End If

                    Next
                End If

                ' The workplace registration goes into _localTrabGeral fields so that it stays
                ' apart from the employer's tpInsc and nrInsc read earlier.
                Dim localTrabGeral As DataTable = dsResultante.Tables("localTrabGeral")

                If Not IsNothing(localTrabGeral) Then

                    For Each row As DataRow In localTrabGeral.Rows

                        S2200Mapping.tpInsc_localTrabGeral = row("tpInsc").ToString()
                        S2200Mapping.nrInsc_localTrabGeral = row("nrInsc").ToString()
                        If row.Table.Columns.Contains("descComp") Then
                            S2200Mapping.descComp = row("descComp").ToString()
                        End If

                    Next
                End If

                ' Here tpLograd is optional, whereas in the brasil address it is required.
                ' dscLograd, nrLograd, cep, codMunic and uf are required in both.
                Dim localTempDom As DataTable = dsResultante.Tables("localTempDom")


                If Not IsNothing(localTempDom) Then

                    For Each row As DataRow In localTempDom.Rows
                        If row.Table.Columns.Contains("tpLograd") Then
                            S2200Mapping.tpLograd_LocalTempDom = row("tpLograd").ToString()
                        End If

                        S2200Mapping.dscLograd_LocalTempDom = row("dscLograd").ToString()
                        S2200Mapping.nrLograd_LocalTempDom = row("nrLograd").ToString()

                        If row.Table.Columns.Contains("complemento") Then
                            S2200Mapping.complemento_LocalTempDom = row("complemento").ToString()
                        End If

                        If row.Table.Columns.Contains("bairro") Then
                            S2200Mapping.bairro_LocalTempDom = row("bairro").ToString()
                        End If

                        S2200Mapping.cep_LocalTempDom = row("cep").ToString()
                        S2200Mapping.codMunic_LocalTempDom = row("codMunic").ToString()
                        S2200Mapping.uf_LocalTempDom = row("uf").ToString()

                    Next

                End If

                Dim horContratual As DataTable = dsResultante.Tables("horContratual")

                If Not IsNothing(horContratual) Then

                    For Each row As DataRow In horContratual.Rows

                        If row.Table.Columns.Contains("qtdHrsSem") Then
                            ' The converted value is unwrapped with .Value and rounded by
                            ' Convert.ToInt32, which rounds halves to the even neighbour: 44.5
                            ' becomes 44 and 37.5 becomes 38.
                            Dim qtdHrsSem As Decimal = ExtendedMethods.ConvertStringToDecimalDataObject(row("qtdHrsSem").ToString()).Value
                            S2200Mapping.qtdHrsSem = Convert.ToInt32(qtdHrsSem)
                        End If

                        S2200Mapping.tpJornada = row("tpJornada").ToString()
                        ' tpJornada, tmpParc and dscJorn are required whenever a horContratual row
                        ' exists.
                        S2200Mapping.tmpParc = row("tmpParc").ToString()

                        If row.Table.Columns.Contains("horNoturno") Then
                            S2200Mapping.horNoturno = row("horNoturno").ToString()
                        End If


                        S2200Mapping.dscJorn = row("dscJorn").ToString()

                    Next
                End If


                Dim alvaraJudicial As DataTable = dsResultante.Tables("alvaraJudicial")

                If Not IsNothing(alvaraJudicial) Then

                    For Each row As DataRow In alvaraJudicial.Rows
                        ' A judicial permit's nrProcJud overwrites any nrProcJud taken from
                        ' infoCeletista, because it is read later in the same vinculo pass.
                        S2200Mapping.nrProcJud = row("nrProcJud").ToString()
                    Next
                End If

                Dim observacoes As DataTable = dsResultante.Tables("observacoes")

                ' The observations and training lists are built like the dependent list: one entry
                ' per table row, rebuilt on each vinculo pass, and assigned even when empty.
                Dim observacoesList As List(Of S2200Observacoes) = New List(Of S2200Observacoes)()

                If Not IsNothing(observacoes) Then

                    For Each row As DataRow In observacoes.Rows
                        Dim S2200Observacoes As S2200Observacoes = New S2200Observacoes()
                        ' Schema inference names this table after the "observacoes" element, so
                        ' its observacao column is separate from the observacao columns of
                        ' infoDeficiencia, sucessaoVinc and mudancaCPF.
                        S2200Observacoes.observacao = row("observacao").ToString()
                        observacoesList.Add(S2200Observacoes)

                    Next
                End If
                S2200Mapping.listaObservacoes = observacoesList

                Dim treiCap As DataTable = dsResultante.Tables("treiCap")

                Dim treiCapList As List(Of S2200TreiCap) = New List(Of S2200TreiCap)()

                If Not IsNothing(treiCap) Then

                    For Each row As DataRow In treiCap.Rows
                        Dim S2200TreiCap As S2200TreiCap = New S2200TreiCap()
                        S2200TreiCap.codTreiCap = row("codTreiCap").ToString()

                        treiCapList.Add(S2200TreiCap)

                    Next

                End If
                ' After this assignment each vinculo pass has set all three lists: dependents,
                ' observations and training.
                S2200Mapping.listaTreiCap = treiCapList


            Next


            ' The remaining sections (succession, domestic transfer, CPF change, leave,
            ' termination, assignment) are read once after the vinculo loop, and each one is
            ' skipped when its table is absent.
            Dim sucessaoVinc As DataTable = dsResultante.Tables("sucessaoVinc")
            If Not IsNothing(sucessaoVinc) Then

                For Each row As DataRow In sucessaoVinc.Rows
                    S2200Mapping.tpInsc_sucessaoVinc = row("tpInsc").ToString()
                    S2200Mapping.nrInsc_sucessaoVinc = row("nrInsc").ToString()
                    If row.Table.Columns.Contains("matricAnt") Then
                        S2200Mapping.matricAnt_sucessaoVinc = row("matricAnt").ToString()
                    End If

                    ' dtTransf is required here, while matricAnt and observacao are optional.
                    S2200Mapping.dtTransf_sucessaoVinc = row("dtTransf").ToString()

                    If row.Table.Columns.Contains("observacao") Then
                        S2200Mapping.observacao_sucessaoVinc = row("observacao").ToString()
                    End If

                Next

            End If

            Dim transfDom As DataTable = dsResultante.Tables("transfDom")
            If Not IsNothing(transfDom) Then

                For Each row As DataRow In transfDom.Rows
                    ' The domestic transfer keeps its own _TransfDom copies of the previous CPF,
                    ' registration and transfer date.
                    S2200Mapping.cpfSubstituido_TransfDom = row("cpfSubstituido").ToString()
                    If row.Table.Columns.Contains("matricAnt") Then
                        S2200Mapping.matricAnt_TransfDom = row("matricAnt").ToString()
                    End If

                    S2200Mapping.dtTransf_TransfDom = row("dtTransf").ToString()

                Next

            End If

            Dim mudancaCPF As DataTable = dsResultante.Tables("mudancaCPF")
            If Not IsNothing(mudancaCPF) Then

                For Each row As DataRow In mudancaCPF.Rows
                    S2200Mapping.cpfAnt_mudancaCPF = row("cpfAnt").ToString()
                    ' In a CPF change, matricAnt is required, unlike in sucessaoVinc and
                    ' transfDom, where it is optional.
                    S2200Mapping.matricAnt_mudancaCPF = row("matricAnt").ToString()

                    S2200Mapping.dtAltCPF_mudancaCPF = row("dtAltCPF").ToString()

                    If row.Table.Columns.Contains("observacao") Then
                        S2200Mapping.observacao_mudancaCPF = row("observacao").ToString()
                    End If

                Next

            End If

            'afastamento 
            Dim afastamento As DataTable = dsResultante.Tables("afastamento")
            If Not IsNothing(afastamento) Then

                For Each row As DataRow In afastamento.Rows

                    ' Only the start date and reason code of a leave are copied. With several
                    ' rows, the last one wins.
                    S2200Mapping.dtIniAfast_afastamento = row("dtIniAfast").ToString()
                    S2200Mapping.codMotAfast_afastamento = row("codMotAfast").ToString()

                Next

            End If

            'desligamento
            Dim desligamento As DataTable = dsResultante.Tables("desligamento")
            If Not IsNothing(desligamento) Then

                For Each row As DataRow In desligamento.Rows

                    ' The termination date is copied as raw text.
                    S2200Mapping.dtDeslig = row("dtDeslig").ToString()

                Next

            End If

            'cessao

            Dim cessao As DataTable = dsResultante.Tables("cessao")
            If Not IsNothing(cessao) Then

                For Each row As DataRow In cessao.Rows

                    ' The assignment start date is copied as raw text, with the last row winning.
                    S2200Mapping.dtIniCessao = row("dtIniCessao").ToString()

                Next

            End If

            If Not IsNothing(S2200Mapping) Then
                ' The event id is checked against stored records. Only a result of 0 leads to the
                ' insert, so running the same message again does not insert it a second time.
                Dim resultado As Integer = VerificaRegitroS2200(S2200Mapping.IdESocial)

                If resultado = 0 Then
                    ' The mapping's own idTipoRetorno is passed along, so rejected events are
                    ' stored with their rejection type. The log is written only when Insert
                    ' returns True.
                    If Insert(S2200Mapping, S2200Mapping.idTipoRetorno) Then
                        ' The log receives the event id, the event type "S2200", the evento XML,
                        ' the receipt eSocial XML, the normalised reception time and the protocol.
                        Utils.InsertLog(S2200Mapping.IdESocial.ToString(), "S2200", xmlstr, xmlstrFile2Recibo, S2200Mapping.dataHora, S2200Mapping.Protocolo)
                    End If
                End If


            End If

            ' The mapping is returned whether or not it was inserted, so a caller cannot tell a
            ' new insert from an existing record by this value alone.
            Return S2200Mapping
        Catch ex As Exception
            ' The full exception text, including the stack trace, is shown in a message box before
            ' Nothing is returned.
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

End Class
