' Turns an eSocial return XML into an S2300Mapping and stores it once per event id. The input must
' hold an "evento" element and a "recibo" element, each wrapping an "eSocial" element.
' DeserializeXML uses GetElement to cut out each of those subtrees and loads them into two
' DataSets whose tables are named after XML elements. It fills the mapping from the receipt first
' (reception time, protocol, receipt number, success or rejection) and then from the event
' (identification, employer, worker, start data). When an event id was found and
' VerificaRegitroS2300 reports no stored row, it calls Insert and then Utils.InsertLog; any
' exception shows a message box and yields Nothing.
Imports System.Data.OleDb
Imports BraleLio.ExtendedMethods
Imports System.Xml
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S2300Business
    ''' <summary>
    ''' Returns the filled mapping, or Nothing when any step throws or when no evtTSVInicio id is
    ''' found. In that second case Exit Try jumps past the Return, so the function ends with its
    ''' default value and nothing is inserted.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S2300Mapping
        Try
            ' Trabalha com o arquivo XML
            Dim doc As XDocument = XDocument.Parse(xml)

            'Pega todos os elementos do XML
            Dim elementoPai = GetElement(doc, "evento")
            ' A missing "evento" leaves elementoPai as Nothing, so ToString throws here and the
            ' Catch returns Nothing. Re-parsing the element's text makes it the root of a new
            ' document, so the next search and the DataSet see only this subtree.
            Dim outerXml = elementoPai.ToString

            Dim doc1 As XDocument = XDocument.Parse(outerXml)
            ' Searching doc1 rather than doc guarantees the eSocial found is the one under evento
            ' and not the one under recibo.
            Dim elemento = GetElement(doc1, "eSocial")
            Dim outerXml1 = elemento.ToString

            Dim doc2 As XDocument = XDocument.Parse(outerXml1)
            Dim ds As DataSet = New DataSet()
            ' ReadXml infers a schema: elements that have children or attributes become tables
            ' named by their local name, and leaf elements become columns. Optional groups that
            ' are absent therefore produce no table at all (ds.Tables returns Nothing), and absent
            ' optional leaves produce no column, which is what the Columns.Contains checks below
            ' guard.
            ds.ReadXml(doc2.CreateReader)
            '-----------------------------------------------------------------------------------------------------------

            Dim elementoPai1 = GetElement(doc, "recibo")
            Dim outerXml3 = elementoPai1.ToString

            Dim doc3 As XDocument = XDocument.Parse(outerXml3)
            Dim elemento1 = GetElement(doc3, "eSocial")
            Dim outerXml4 = elemento1.ToString

            Dim doc4 As XDocument = XDocument.Parse(outerXml4)
            Dim ds2 As DataSet = New DataSet()
            ds2.ReadXml(doc4.CreateReader)

            Dim _mapping As New S2300Mapping

            ' Records which database user and machine processed the file, independent of the XML
            ' content.
            _mapping.usuario = [Shared].UsuarioBanco
            _mapping.maquina = Environment.MachineName

            ' The recepcao table is read without a Nothing check, so a receipt lacking it ends in
            ' the Catch. With several rows, the last one wins, as in every loop in this method.
            Dim tb_recepcao = ds2.Tables("recepcao")
            For Each rowPai As DataRow In tb_recepcao.Rows
                ' The round trip through a formatted string drops fractional seconds: a reception
                ' time of 10:20:30.123 becomes the text "10:20:30", which CDate parses back using
                ' the current culture.
                Dim dataHora = CDate(rowPai("dhRecepcao")).ToString("yyyy-MM-dd HH:mm:ss")
                _mapping.dataHora = CDate(dataHora)
            Next

            tb_recepcao = ds2.Tables("recepcao")
            For Each rowPai As DataRow In tb_recepcao.Rows
                Dim Protocolo = rowPai("protocoloEnvioLote").ToString
                _mapping.Protocolo = Protocolo
            Next

            ' This "recibo" table comes from a recibo element nested inside the receipt's eSocial
            ' subtree. It is optional, so a receipt without one leaves numeroRecibo empty.
            tb_recepcao = ds2.Tables("recibo")
            If Not IsNothing(tb_recepcao) Then
                For Each rowPai As DataRow In tb_recepcao.Rows
                    Dim numeroRecibo = rowPai("nrRecibo").ToString
                    _mapping.numeroRecibo = numeroRecibo
                Next
            End If

            ' The outcome depends only on whether a receipt number was read. A success also keeps
            ' the receipt's eSocial XML text as the processing message; a rejection leaves that
            ' message unset.
            If Not String.IsNullOrEmpty(_mapping.numeroRecibo) Then
                _mapping.IDTipoRetorno = TipoRetorno.SUCESSO
                _mapping.mensagemProcessamento = outerXml4
            Else
                _mapping.IDTipoRetorno = TipoRetorno.REJEITADOS
            End If

            _mapping.excluido = False
            _mapping.IDOperacao = OperacaoEvento.INCLUSAO
            _mapping.retornoProcessamento = True
            _mapping.versaoEsocial = [Shared].VersaoEsocial

            ' The event element's "id" attribute becomes a column of the evtTSVInicio table. If
            ' this table is absent, IdESocial stays empty and the method stops before reading any
            ' event data.
            Dim tableStart = ds.Tables("evtTSVInicio")
            If Not IsNothing(tableStart) Then
                For Each row As DataRow In tableStart.Rows
                    _mapping.IdESocial = row("id").ToString
                Next
            End If

            '-----------------------------------------------------------------------------------------------------------

            If String.IsNullOrEmpty(_mapping.IdESocial) Then Exit Try

            ' Reached only with a non-empty IdESocial. ideEvento, ideEmpregador, trabalhador,
            ' nascimento, brasil and infoTSVInicio are read without a Nothing check, so an event
            ' missing any of them ends in the Catch.
            Dim tb_Trabalhador = ds.Tables("ideEvento")
            For Each row As DataRow In tb_Trabalhador.Rows
                _mapping.indRetif = row("indRetif").ToString

                ' An optional column; when it is absent, the property keeps whatever value it had.
                If row.Table.Columns.Contains("nrRecibo") Then _mapping.nrRecibo = row("nrRecibo").ToString

                _mapping.tpAmb = row("tpAmb").ToString
                _mapping.procEmi = row("procEmi").ToString
                _mapping.verProc = row("verProc").ToString
            Next

            tb_Trabalhador = ds.Tables("ideEmpregador")
            For Each row As DataRow In tb_Trabalhador.Rows
                _mapping.tpInsc = row("tpInsc").ToString
                _mapping.nrInsc = row("nrInsc").ToString
            Next

            '-----------------------------------------------------------------------------------------------------------

            tb_Trabalhador = ds.Tables("trabalhador")
            ' The nested tables below are looked up in the whole DataSet and are not filtered by
            ' the parent row. With more than one worker row, every nested loop would run again and
            ' the last row of each table would win.
            For Each row As DataRow In tb_Trabalhador.Rows
                _mapping.Cpf = row("cpfTrab").ToString
                _mapping.nmTrab = row("nmTrab").ToString
                _mapping.sexo = row("sexo").ToString
                ' Convert.ToInt32 throws on empty or non-numeric text, for example "", which sends
                ' the whole call to the Catch.
                _mapping.racaCor = Convert.ToInt32(row("racaCor").ToString)
                If row.Table.Columns.Contains("estCiv") Then _mapping.estCiv = row("estCiv").ToString

                _mapping.grauInstr = row("grauInstr").ToString
                If row.Table.Columns.Contains("nmSoc") Then _mapping.nmSoc = row("nmSoc").ToString

                ' Each table's columns exist only if the XML carried that element. Reading a
                ' required column such as paisNac that is missing throws an ArgumentException.
                Dim NascimentoTable = ds.Tables("nascimento")
                For Each rowNascimento As DataRow In NascimentoTable.Rows
                    _mapping.dtNascto = rowNascimento("dtNascto").ToString
                    _mapping.paisNascto = rowNascimento("paisNascto").ToString
                    _mapping.paisNac = rowNascimento("paisNac").ToString
                Next

                Dim EnderecoBrasilTable = ds.Tables("brasil")
                For Each rowEndBS As DataRow In EnderecoBrasilTable.Rows
                    If rowEndBS.Table.Columns.Contains("tpLograd") Then _mapping.tpLograd_brasil = rowEndBS("tpLograd").ToString

                    _mapping.dscLograd_brasil = rowEndBS("dscLograd").ToString
                    _mapping.nrLograd_brasil = rowEndBS("nrLograd").ToString
                    If rowEndBS.Table.Columns.Contains("complemento") Then _mapping.complemento_brasil = rowEndBS("complemento").ToString

                    If rowEndBS.Table.Columns.Contains("bairro") Then _mapping.bairro_brasil = rowEndBS("bairro").ToString

                    _mapping.cep_brasil = rowEndBS("cep").ToString
                    _mapping.codMunic_brasil = rowEndBS("codMunic").ToString
                    _mapping.uf_brasil = rowEndBS("uf").ToString
                Next

                ' An optional group: Nothing means the worker declared no disabilities, and every
                ' def* property is left unset.
                Dim deficienciaTable = ds.Tables("infoDeficiencia")
                If Not IsNothing(deficienciaTable) Then
                    For Each rowdeficiencia As DataRow In deficienciaTable.Rows
                        _mapping.defFisica = rowdeficiencia("defFisica").ToString
                        _mapping.defVisual = rowdeficiencia("defVisual").ToString
                        _mapping.defAuditiva = rowdeficiencia("defAuditiva").ToString
                        _mapping.defMental = rowdeficiencia("defMental").ToString
                        _mapping.defIntelectual = rowdeficiencia("defIntelectual").ToString
                        _mapping.reabReadap = rowdeficiencia("reabReadap").ToString
                        If rowdeficiencia.Table.Columns.Contains("observacao") Then _mapping.observacao = rowdeficiencia("observacao").ToString
                    Next
                End If


                Dim dependentes As New List(Of S2300Dependente)

                Dim DependenteTable = ds.Tables("dependente")
                If Not IsNothing(DependenteTable) Then
                    For Each rowDependente As DataRow In DependenteTable.Rows
                        ' Each dependente row yields one S2300Dependente tagged with the event id,
                        ' so the dependents can be linked to the worker's event.
                        Dim _mappingDep As New S2300Dependente
                        _mappingDep.IDEsocial = _mapping.IdESocial
                        _mappingDep.tpDep = rowDependente("tpDep").ToString
                        _mappingDep.nmDep = rowDependente("nmDep").ToString
                        _mappingDep.dtNascto = rowDependente("dtNascto").ToString()
                        ' Only cpfDep is optional. The other dependent columns are required, and
                        ' one missing in any row throws.
                        If rowDependente.Table.Columns.Contains("cpfDep") Then _mappingDep.cpfDep = rowDependente("cpfDep").ToString
                        _mappingDep.depIRRF = rowDependente("depIRRF").ToString
                        _mappingDep.depSf = rowDependente("depSF").ToString
                        _mappingDep.incTrab = rowDependente("incTrab").ToString

                        dependentes.Add(_mappingDep)

                    Next
                End If

                Dim ContatoTable = ds.Tables("contato")

                If Not IsNothing(ContatoTable) Then
                    For Each rowContato As DataRow In ContatoTable.Rows
                        ' Each contact field is optional on its own, so one can be set while the
                        ' other stays empty.
                        If rowContato.Table.Columns.Contains("fonePrinc") Then _mapping.fonePrinc = rowContato("fonePrinc").ToString
                        If rowContato.Table.Columns.Contains("emailPrinc") Then _mapping.emailPrinc = rowContato("emailPrinc").ToString
                    Next
                End If
            Next

            ' Also read from the whole DataSet, so more than one row here would overwrite every
            ' field, including the nested groups below.
            Dim tb_infoTSVInicio = ds.Tables("infoTSVInicio")
            For Each row As DataRow In tb_infoTSVInicio.Rows
                _mapping.cadIni = row("cadIni").ToString
                ' matricula is optional; when absent the property keeps its previous value.
                If row.Table.Columns.Contains("matricula") Then
                    _mapping.matricula = row("matricula").ToString

                    Dim matriculaList As List(Of String) = _mapping.matricula.Split("-"c).ToList()
                End If
                _mapping.codCateg = row("codCateg").ToString
                _mapping.dtInicio = row("dtInicio").ToString
                If row.Table.Columns.Contains("nrProcTrab") Then _mapping.nrProcTrab = row("nrProcTrab").ToString
                If row.Table.Columns.Contains("natAtividade") Then _mapping.natAtividade = row("natAtividade").ToString

                Dim cargoFuncaoTable = ds.Tables("cargoFuncao")
                If Not IsNothing(cargoFuncaoTable) Then
                    For Each rowcargoFuncao As DataRow In cargoFuncaoTable.Rows
                        If rowcargoFuncao.Table.Columns.Contains("nmCargo") Then _mapping.nmCargo = rowcargoFuncao("nmCargo").ToString
                        If rowcargoFuncao.Table.Columns.Contains("CBOCargo") Then _mapping.CBOCargo = rowcargoFuncao("CBOCargo").ToString
                        If rowcargoFuncao.Table.Columns.Contains("nmFuncao") Then _mapping.nmFuncao = rowcargoFuncao("nmFuncao").ToString
                        If rowcargoFuncao.Table.Columns.Contains("CBOFuncao") Then _mapping.CBOFuncao = rowcargoFuncao("CBOFuncao").ToString
                    Next
                End If

                Dim remuneracaoTable = ds.Tables("remuneracao")
                If Not IsNothing(remuneracaoTable) Then
                    For Each rowRemuneracao As DataRow In remuneracaoTable.Rows
                        ' The salary text is handed to ConvertStringToDecimalDataObject rather
                        ' than parsed here.
                        _mapping.vrSalFx = ConvertStringToDecimalDataObject(rowRemuneracao("vrSalFx").ToString)
                        _mapping.undSalFixo = rowRemuneracao("undSalFixo").ToString
                        If rowRemuneracao.Table.Columns.Contains("dscSalVar") Then _mapping.dscSalVar = rowRemuneracao("dscSalVar").ToString
                    Next
                End If

                Dim fgtsTable = ds.Tables("fgts")
                If Not IsNothing(fgtsTable) Then
                    For Each rowFgts As DataRow In fgtsTable.Rows
                        _mapping.dtOpcFGTS = rowFgts("dtOpcFGTS").ToString
                    Next
                End If

                ' In the optional groups below, some columns are read directly and others only
                ' after a Columns.Contains check. A group that is present but lacks a directly
                ' read column, such as categOrig, throws.
                Dim infoDirigenteSindicalTable = ds.Tables("infoDirigenteSindical")
                If Not IsNothing(infoDirigenteSindicalTable) Then
                    For Each rowinfoDirigenteSindical As DataRow In infoDirigenteSindicalTable.Rows
                        _mapping.categOrig_infoDirigenteSindical = rowinfoDirigenteSindical("categOrig").ToString
                        If rowinfoDirigenteSindical.Table.Columns.Contains("tpInsc") Then _mapping.tpInsc_infoDirigenteSindical = rowinfoDirigenteSindical("tpInsc").ToString
                        If rowinfoDirigenteSindical.Table.Columns.Contains("nrInsc") Then _mapping.nrInsc_infoDirigenteSindical = rowinfoDirigenteSindical("nrInsc").ToString
                        If rowinfoDirigenteSindical.Table.Columns.Contains("dtAdmOrig") Then _mapping.dtAdmOrig_infoDirigenteSindical = rowinfoDirigenteSindical("dtAdmOrig").ToString
                        If rowinfoDirigenteSindical.Table.Columns.Contains("matricOrig") Then _mapping.matricOrig_infoDirigenteSindical = rowinfoDirigenteSindical("matricOrig").ToString
                        If rowinfoDirigenteSindical.Table.Columns.Contains("tpRegTrab") Then _mapping.tpRegTrab_infoDirigenteSindical = rowinfoDirigenteSindical("tpRegTrab").ToString
                        _mapping.tpRegPrev_infoDirigenteSindical = rowinfoDirigenteSindical("tpRegPrev").ToString
                    Next
                End If

                Dim infoTrabCedidoTable = ds.Tables("infoTrabCedido")
                If Not IsNothing(infoTrabCedidoTable) Then
                    For Each rowinfoTrabCedido As DataRow In infoTrabCedidoTable.Rows
                        _mapping.categOrig_infoTrabCedido = rowinfoTrabCedido("categOrig").ToString
                        _mapping.cnpjCednt_infoTrabCedido = rowinfoTrabCedido("cnpjCednt").ToString
                        _mapping.matricCed_infoTrabCedido = rowinfoTrabCedido("matricCed").ToString
                        _mapping.dtAdmCed_infoTrabCedido = rowinfoTrabCedido("dtAdmCed").ToString
                        _mapping.tpRegTrab_infoTrabCedido = rowinfoTrabCedido("tpRegTrab").ToString
                        _mapping.tpRegPrev_infoTrabCedido = rowinfoTrabCedido("tpRegPrev").ToString
                    Next
                End If

                Dim infoMandEletTable = ds.Tables("infoMandElet")
                If Not IsNothing(infoMandEletTable) Then
                    For Each rowMandElet As DataRow In infoMandEletTable.Rows
                        _mapping.categOrig_infoMandElet = rowMandElet("categOrig").ToString
                        _mapping.cnpjOrig_infoMandElet = rowMandElet("cnpjOrig").ToString
                        _mapping.matricOrig_infoMandElet = rowMandElet("matricOrig").ToString
                        _mapping.dtExercOrig_infoMandElet = rowMandElet("dtExercOrig").ToString
                        If rowMandElet.Table.Columns.Contains("indRemunCargo") Then _mapping.indRemunCargo_infoMandElet = rowMandElet("indRemunCargo").ToString

                        _mapping.tpRegTrab_infoMandElet = rowMandElet("tpRegTrab").ToString
                        _mapping.tpRegPrev_infoMandElet = rowMandElet("tpRegPrev").ToString
                    Next
                End If

                ' Internship data comes from infoEstagiario together with its instEnsino,
                ' ageIntegracao and supervisorEstagio groups. Each group is checked for Nothing
                ' separately, so any of them may be absent.
                Dim infoEstagiario = ds.Tables("infoEstagiario")
                If Not IsNothing(infoEstagiario) Then
                    For Each rowinfoEstagiario As DataRow In infoEstagiario.Rows
                        _mapping.natEstagio = rowinfoEstagiario("natEstagio").ToString
                        If rowinfoEstagiario.Table.Columns.Contains("nivEstagio") Then _mapping.nivEstagio = rowinfoEstagiario("nivEstagio").ToString
                        If rowinfoEstagiario.Table.Columns.Contains("areaAtuacao") Then _mapping.areaAtuacao = rowinfoEstagiario("areaAtuacao").ToString
                        If rowinfoEstagiario.Table.Columns.Contains("nrApol") Then _mapping.nrApol = rowinfoEstagiario("nrApol").ToString
                        _mapping.dtPrevTerm = rowinfoEstagiario("dtPrevTerm").ToString
                    Next
                End If

                Dim instEnsinoTable = ds.Tables("instEnsino")
                If Not IsNothing(instEnsinoTable) Then
                    For Each rowinstEnsino As DataRow In instEnsinoTable.Rows
                        ' Every column of instEnsino is optional, so a present but partial
                        ' institution fills only the fields it carries.
                        If rowinstEnsino.Table.Columns.Contains("cnpjInstEnsino") Then _mapping.cnpjInstEnsino_instEnsino = rowinstEnsino("cnpjInstEnsino").ToString

                        If rowinstEnsino.Table.Columns.Contains("nmRazao") Then _mapping.nmRazao_instEnsino = rowinstEnsino("nmRazao").ToString
                        If rowinstEnsino.Table.Columns.Contains("dscLograd") Then _mapping.dscLograd_instEnsino = rowinstEnsino("dscLograd").ToString
                        If rowinstEnsino.Table.Columns.Contains("nrLograd") Then _mapping.nrLograd_instEnsino = rowinstEnsino("nrLograd").ToString
                        If rowinstEnsino.Table.Columns.Contains("bairro") Then _mapping.bairro_instEnsino = rowinstEnsino("bairro").ToString
                        If rowinstEnsino.Table.Columns.Contains("cep") Then _mapping.cep_instEnsino = rowinstEnsino("cep").ToString
                        If rowinstEnsino.Table.Columns.Contains("codMunic") Then _mapping.codMunic_instEnsino = rowinstEnsino("codMunic").ToString
                        If rowinstEnsino.Table.Columns.Contains("uf") Then _mapping.uf_instEnsino = rowinstEnsino("uf").ToString
                    Next
                End If

                Dim ageIntegracaoTable = ds.Tables("ageIntegracao")
                If Not IsNothing(ageIntegracaoTable) Then
                    For Each rowageIntegracao As DataRow In ageIntegracaoTable.Rows
                        _mapping.cnpjAgntInteg_ageIntegracao = rowageIntegracao("cnpjAgntInteg").ToString
                    Next
                End If

                Dim supervisorEstagioTable = ds.Tables("supervisorEstagio")
                If Not IsNothing(supervisorEstagioTable) Then
                    For Each rowsupervisorEstagio As DataRow In supervisorEstagioTable.Rows
                        _mapping.cpfSupervisor = rowsupervisorEstagio("cpfSupervisor").ToString
                    Next
                End If
            Next

            ' VerificaRegitroS2300 returns -1 when its query fails, so a failed check leads to
            ' no insert here.
            If Not IsNothing(_mapping) Then
                ' A count above zero means this event id is already stored, so processing the same
                ' return file again inserts nothing.
                Dim S2300 = VerificaRegitroS2300(_mapping.IdESocial)

                If S2300 = 0 Then
                    ' IDTipoRetorno was set above to SUCESSO or REJEITADOS, so Value always holds
                    ' one of those two.
                    If Insert(_mapping, _mapping.IDTipoRetorno.Value) Then
                        ' The log gets the event subtree (outerXml) and the receipt's eSocial
                        ' subtree (outerXml4), plus the reception time and protocol read from the
                        ' receipt. It is written only when Insert returns True.
                        Utils.InsertLog(_mapping.IdESocial.ToString, "S2300", outerXml, outerXml4, _mapping.dataHora, _mapping.Protocolo)
                    End If
                End If
            End If

            ' The mapping is returned whether or not a row was inserted, so callers cannot tell a
            ' new event from a duplicate by this result.
            Return _mapping
        Catch ex As Exception
            ' Every failure, such as a missing required table or column or a bad number, ends
            ' here. The full exception text is shown and Nothing is returned, so callers must
            ' handle Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first element in document order whose local name matches exactly, ignoring
    ''' namespaces and case-sensitive; it returns Nothing when none match. For example, in a
    ''' document with both evento/eSocial and recibo/eSocial, searching the whole document for
    ''' "eSocial" finds the evento one. That is why DeserializeXML first isolates each parent
    ''' element.
    ''' </summary>
    Public Function GetElement(doc As XDocument, elementName As String) As XElement
        ' Look at all descendent nodes recursively.
        For Each node In doc.DescendantNodes()
            ' Find the node if it's an element with the correct name.
            If TypeOf node Is XElement Then
                Dim element = CType(node, XElement)
                ' Comparing LocalName rather than the full Name lets the search match elements in
                ' any namespace without the caller supplying one.
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next

        ' Callers that call ToString on the result throw here-after when the name is absent.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns how many s2300 rows carry this event id. 0 means not stored yet, and -1 is
    ''' returned after any database error.
    ''' </summary>
    Public Function VerificaRegitroS2300(idEsocial As String) As Integer
        Dim count As Integer = 0

        Try
            ' The Using block disposes the connection on both the normal Return and an exception.
            Using cn = New Connection().bancoESocial
                ' The value is sent as a parameter, with Dapper matching the anonymous property
                ' idEsocial to @idEsocial, so the id is never concatenated into the SQL text.
                Dim Query As String = "select count(*) from s2300 where idEsocial = @idEsocial"
                ' count(*) always returns exactly one row, so SingleOrDefault yields that count,
                ' which is 0 when no row matches.
                Dim Query_model = cn.Query(Of Integer)(Query, New With {.idEsocial = idEsocial}).SingleOrDefault

                count = Query_model
                Return count
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' -1 cannot be a real count, so callers comparing with 0 treat a failed check as "not
            ' new".
            Return -1
        End Try
    End Function

End Class
