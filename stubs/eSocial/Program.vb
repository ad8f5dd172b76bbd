' Stand-in for the eSocial web services WsEnviarLoteEventos and WsConsultarLoteEventos: one HTTP listener on
' 127.0.0.1 answering both SOAP 1.1 operations (told apart by the operation element in the Body).
' EnviarLoteEventos checks the batch (events present, each event's Id and XML signature) and keeps it in a folder
' under a protocol number it generates; ConsultarLoteEventos processes the kept batch of a protocol and answers,
' per event, a processing result and a receipt number computed from the event, and for the periodic events that
' have them the totalizers (tot) computed from what was sent (see Totalizadores).
' Usage: eSocialStandIn [port, default 8089] [folder for the batches, default <temp>/esocial-stand-in]
Module Program

    ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    ReadOnly NsEnvio As XNamespace = "http://www.esocial.gov.br/schema/lote/eventos/envio/retornoEnvio/v1_1_0"
    ReadOnly NsProcessamento As XNamespace = "http://www.esocial.gov.br/schema/lote/eventos/envio/retornoProcessamento/v1_3_0"
    ReadOnly NsEvento As XNamespace = "http://www.esocial.gov.br/schema/evt/retornoEvento/v1_2_1"
    Const Versao As String = "1.0.0"
    Dim pasta As String
    ' The batches kept so far, read again at each query: the S-1010, S-1020 … and periodic events the totalizers use.
    Dim lotes As List(Of XElement)

    Sub Main(args As String())
        Dim porta = If(args.Length > 0, args(0), "8089")
        pasta = If(args.Length > 1, args(1), Path.Combine(Path.GetTempPath(), "esocial-stand-in"))
        Directory.CreateDirectory(pasta)
        Dim servidor As New System.Net.HttpListener()
        servidor.Prefixes.Add("http://127.0.0.1:" & porta & "/")
        servidor.Start()
        Console.WriteLine("eSocial stand-in on http://127.0.0.1:" & porta & "/, batches in " & pasta)
        Do
            Dim ctx = servidor.GetContext()
            Dim codigo = 200
            Dim resposta As XElement
            Try
                Dim corpo As String
                Using leitor As New StreamReader(ctx.Request.InputStream, System.Text.Encoding.UTF8)
                    corpo = leitor.ReadToEnd()
                End Using
                Dim operacao = XDocument.Parse(corpo).Root.Element(Soap + "Body").Elements().First()
                ' The operation wraps one parameter element (loteEventos / consulta) that holds the XML sent.
                Dim parametro = operacao.Elements().FirstOrDefault()?.Elements().FirstOrDefault()
                Dim retorno As XElement
                Select Case operacao.Name.LocalName
                    Case "EnviarLoteEventos" : retorno = Receber(parametro)
                    Case "ConsultarLoteEventos" : retorno = Consultar(parametro)
                    Case Else : Throw New InvalidOperationException("Operação desconhecida: " & operacao.Name.LocalName)
                End Select
                Console.WriteLine(Now.ToString("s") & " " & operacao.Name.LocalName & ": " & String.Join(" ", retorno.Descendants().Where(Function(e) e.Name.LocalName = "cdResposta" OrElse e.Name.LocalName = "protocoloEnvio").Select(Function(e) e.Value)))
                Dim ns = operacao.Name.Namespace
                resposta = E(ns, operacao.Name.LocalName & "Response", E(ns, operacao.Name.LocalName & "Result", retorno))
            Catch ex As Exception
                codigo = 500
                resposta = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", ex.Message))
                Console.WriteLine(Now.ToString("s") & " fault: " & ex.Message)
            End Try
            Dim envelope = New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName), New XElement(Soap + "Body", resposta))
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
            ctx.Response.StatusCode = codigo
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ' One reply per connection, with its length.
            ctx.Response.KeepAlive = False
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ''' <summary>EnviarLoteEventos: checks the batch and, when it passes, keeps it under a new protocol.</summary>
    Function Receber(entrada As XElement) As XElement
        Dim envio = entrada?.DescendantsAndSelf().FirstOrDefault(Function(x) x.Name.LocalName = "envioLoteEventos")
        Dim eventos = If(Filho(envio, "eventos")?.Elements().Where(Function(x) x.Name.LocalName = "evento").ToList(), New List(Of XElement))
        Dim cd = "201", desc = "Lote Recebido com Sucesso.", protocolo As String = Nothing, dh = Now.ToString("yyyy-MM-ddTHH:mm:ss.ff")
        If eventos.Count = 0 Then
            cd = "405" : desc = "Lote Nulo ou Vazio."
        ElseIf eventos.Count > 50 Then
            cd = "401" : desc = "Lote Incorreto - o lote tem " & eventos.Count & " eventos, o máximo é 50."
        Else
            For Each evento In eventos
                Dim problema = ProblemaDoEvento(evento)
                If problema IsNot Nothing Then
                    cd = "401" : desc = "Lote Incorreto - evento " & evento.@Id & ": " & problema
                    Exit For
                End If
            Next
        End If
        If cd = "201" Then
            Dim tpAmb = If(Valor(eventos(0).Elements().First().Elements().First(), "ideEvento", "tpAmb"), "2")
            ' The clock's ticks: a number no earlier batch had, also where the folder was emptied and the protocols already
            ' kept (the MySQL history) stayed.
            protocolo = "1." & tpAmb & "." & Now.ToString("yyyyMM") & "." & Date.UtcNow.Ticks.ToString("D19")
            Dim lote = New XElement("lote", New XAttribute("protocolo", protocolo), New XAttribute("dhRecepcao", dh), envio)
            lote.Save(Path.Combine(pasta, protocolo & ".xml"), SaveOptions.DisableFormatting)
        End If
        Dim ns = NsEnvio
        Return E(ns, "eSocial", E(ns, "retornoEnvioLoteEventos", Copia(envio, "ideEmpregador", ns), Copia(envio, "ideTransmissor", ns),
                 E(ns, "status", E(ns, "cdResposta", cd), E(ns, "descResposta", desc)),
                 If(protocolo Is Nothing, Nothing, E(ns, "dadosRecepcaoLote", E(ns, "dhRecepcao", dh),
                    E(ns, "versaoAplicativoRecepcao", Versao), E(ns, "protocoloEnvio", protocolo)))))
    End Function

    ''' <summary>Nothing when the evento holds one signed event whose Id is the evento's Id and whose signature checks.</summary>
    Function ProblemaDoEvento(evento As XElement) As String
        Dim raiz = evento.Elements().FirstOrDefault()
        Dim evt = raiz?.Elements().FirstOrDefault()
        If String.IsNullOrEmpty(evento.@Id) OrElse evt Is Nothing OrElse evt.@Id <> evento.@Id Then Return "o evento não tem o Id do grupo evento."
        Dim doc As New XmlDocument()
        doc.LoadXml(raiz.ToString(SaveOptions.DisableFormatting))
        Dim assinaturas = doc.DocumentElement.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")
        If assinaturas.Count <> 1 Then Return "evento sem assinatura digital."
        Dim assinado As New System.Security.Cryptography.Xml.SignedXml(doc)
        assinado.LoadXml(CType(assinaturas(0), XmlElement))
        If Not assinado.CheckSignature() Then Return "assinatura digital inválida."
        Return Nothing
    End Function

    ''' <summary>ConsultarLoteEventos: processes the batch kept under the protocol asked for.</summary>
    Function Consultar(consulta As XElement) As XElement
        Dim ns = NsProcessamento
        Dim protocolo = consulta?.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "protocoloEnvio")?.Value
        Dim arquivo = Path.Combine(pasta, protocolo & ".xml")
        If String.IsNullOrEmpty(protocolo) OrElse protocolo.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse Not File.Exists(arquivo) Then
            Return E(ns, "eSocial", E(ns, "retornoProcessamentoLoteEventos",
                     E(ns, "status", E(ns, "cdResposta", "501"), E(ns, "descResposta", "Solicitação de Consulta Incorreta - protocolo '" & protocolo & "' desconhecido."))))
        End If
        lotes = Directory.GetFiles(pasta, "*.xml").OrderBy(Function(f) f).Select(Function(f) XElement.Load(f)).ToList()
        Dim lote = lotes.Single(Function(l) l.@protocolo = protocolo)
        Dim envio = lote.Elements().First()
        Dim dh = Now.ToString("yyyy-MM-ddTHH:mm:ss.ff")
        Dim retornos = Filho(envio, "eventos").Elements().Select(Function(evento) E(ns, "evento", New XAttribute("Id", evento.@Id),
                           E(ns, "retornoEvento", Processar(evento.Elements().First(), envio, lote, dh))))
        Return E(ns, "eSocial", E(ns, "retornoProcessamentoLoteEventos", Copia(envio, "ideEmpregador", ns), Copia(envio, "ideTransmissor", ns),
                 E(ns, "status", E(ns, "cdResposta", "201"), E(ns, "descResposta", "Lote processado com sucesso.")),
                 E(ns, "dadosRecepcaoLote", E(ns, "dhRecepcao", lote.@dhRecepcao), E(ns, "versaoAplicativoRecepcao", Versao), E(ns, "protocoloEnvio", protocolo)),
                 E(ns, "dadosProcessamentoLote", E(ns, "versaoAplicativoProcessamentoLote", Versao)),
                 E(ns, "retornoEventos", retornos)))
    End Function

    ''' <summary>One event's result: 201 with a receipt derived from the event's SHA-256, or 401 with the occurrences.</summary>
    Function Processar(raiz As XElement, envio As XElement, lote As XElement, dh As String) As XElement
        Dim ns = NsEvento
        Dim evt = raiz.Elements().First()
        Dim tpAmb = Valor(evt, "ideEvento", "tpAmb")
        Dim erros As New List(Of String)
        If Not System.Text.RegularExpressions.Regex.IsMatch(evt.@Id, "^ID[12][0-9]{33}$") Then erros.Add("Id do evento fora do formato ID, tpInsc, nrInsc (14), data e hora (14), sequencial (5).")
        If Valor(evt, "ideEmpregador", "nrInsc") <> Valor(envio, "ideEmpregador", "nrInsc") Then erros.Add("O empregador do evento não é o empregador do lote.")
        If tpAmb <> "1" AndAlso tpAmb <> "2" Then erros.Add("Tipo de ambiente inválido: '" & tpAmb & "'.")
        Dim hash = Sha256(raiz)
        Dim ok = erros.Count = 0
        Return E(ns, "eSocial", E(ns, "retornoEvento", Copia(evt, "ideEmpregador", ns),
                 E(ns, "recepcao", E(ns, "tpAmb", tpAmb), E(ns, "dhRecepcao", lote.@dhRecepcao), E(ns, "versaoAppRecepcao", Versao), E(ns, "protocoloEnvioLote", lote.@protocolo)),
                 E(ns, "processamento", E(ns, "cdResposta", If(ok, "201", "401")), E(ns, "descResposta", If(ok, "Sucesso.", "Evento rejeitado.")),
                   E(ns, "versaoAppProcessamento", Versao), E(ns, "dhProcessamento", dh),
                   If(ok, Nothing, E(ns, "ocorrencias", erros.Select(Function(m) E(ns, "ocorrencia", E(ns, "tipo", "1"), E(ns, "codigo", "401"), E(ns, "descricao", m)))))),
                 If(ok, E(ns, "recibo", E(ns, "nrRecibo", Recibo(evt)), E(ns, "hash", Convert.ToBase64String(hash))), Nothing),
                 If(ok, Totalizadores(evt), Nothing)))
    End Function

    Function Sha256(raiz As XElement) As Byte()
        Return System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(raiz.ToString(SaveOptions.DisableFormatting)))
    End Function

    Function Recibo(evt As XElement) As String
        Return "1." & Valor(evt, "ideEvento", "tpAmb") & "." & (BitConverter.ToUInt64(Sha256(evt.Parent), 0) Mod 10000000000000000000UL).ToString("D19")
    End Function

    ' ---- Totalizers. Each sent rubric counts by the incidence codes the latest S-1010 sent gives it (codIncCP,
    ' codIncFGTS, codIncIRRF); S-1299 sums the period's S-5001, S-5002 and S-5003 (of the latest S-1200/S-2299/S-2399
    ' and S-1210 of each worker).

    ' codIncCP of S-1010 -> ind13 and tpValor of the S-5001 base.
    ReadOnly BaseCP As New Dictionary(Of String, String()) From {{"11", {"0", "11"}}, {"12", {"1", "11"}}, {"21", {"0", "32"}}, {"22", {"1", "32"}}, {"31", {"0", "21"}}, {"32", {"1", "21"}}, {"51", {"0", "31"}}}
    ' codIncFGTS of S-1010 -> tpValor of the S-5003 base.
    ReadOnly BaseFGTS As New Dictionary(Of String, String) From {{"11", "11"}, {"12", "12"}, {"21", "13"}}
    ' The S-5011 basesCp fields and the S-5001 tpValor each one sums.
    ReadOnly BasesCp As New Dictionary(Of String, String) From {{"vrBcCp00", "11"}, {"vrBcCp15", "12"}, {"vrBcCp20", "13"}, {"vrBcCp25", "14"}, {"vrSuspBcCp00", "15"},
        {"vrSuspBcCp15", "16"}, {"vrSuspBcCp20", "17"}, {"vrSuspBcCp25", "18"}, {"vrDescSest", "22"}, {"vrCalcSest", ""}, {"vrDescSenat", "23"}, {"vrCalcSenat", ""}, {"vrSalFam", "31"}, {"vrSalMat", "32"}}

    ''' <summary>The tot elements of an accepted event's result.</summary>
    Function Totalizadores(evt As XElement) As IEnumerable(Of XElement)
        Select Case evt.Name.LocalName
            Case "evtRemun", "evtDeslig", "evtTSVTermino"
                Return {Tot("S5001", "evtBasesTrab", evt, S5001(evt)), Tot("S5003", "evtBasesFGTS", evt, S5003(evt))}
            Case "evtPgtos"
                Return {Tot("S5002", "evtIrrfBenef", evt, S5002(evt))}
            Case "evtFechaEvPer"
                Dim remun = Ultimos({"evtRemun", "evtDeslig", "evtTSVTermino"}, evt, "cpfTrab")
                Dim bases = remun.SelectMany(Function(r) S5001(r)).SelectMany(Function(t) t.Descendants("infoBaseCS")).ToList()
                Dim fgts = remun.SelectMany(Function(r) S5003(r)).SelectMany(Function(t) t.Descendants("basePerApur")).ToList()
                Dim irrf = Ultimos({"evtPgtos"}, evt, "cpfBenef").SelectMany(Function(p) S5002(p)).SelectMany(Function(t) t.Descendants("totApurMen")).ToList()
                Dim info = {El("nrRecArqBase", Recibo(evt)), El("indExistInfo", If(bases.Any() OrElse fgts.Any(), "1", "3"))}
                Dim cs = bases.GroupBy(Function(b) V(b.Parent.Parent, "nrInsc")).Select(Function(g) El("ideEstab", El("tpInsc", V(g.First().Parent.Parent, "tpInsc")), El("nrInsc", g.Key),
                    g.GroupBy(Function(b) V(b.Parent.Parent, "codLotacao")).Select(Function(l) El("ideLotacao", El("codLotacao", l.Key), El("fpas", Lotacao(l.Key, "fpas")), El("codTercs", Lotacao(l.Key, "codTercs")),
                        l.GroupBy(Function(b) V(b.Parent, "codCateg")).Select(Function(c) El("basesRemun", El("indIncid", "1"), El("codCateg", c.Key),
                            El("basesCp", BasesCp.Select(Function(f) El(f.Key, Soma(c.Where(Function(b) V(b, "tpValor") = f.Value).Select(Function(b) V(b, "valor"))))))))))))
                Dim estabFgts = fgts.GroupBy(Function(b) V(b.Parent.Parent.Parent.Parent, "nrInsc")).Select(Function(g) El("ideEstab", El("tpInsc", V(g.First().Parent.Parent.Parent.Parent, "tpInsc")), El("nrInsc", g.Key),
                    g.GroupBy(Function(b) V(b.Parent.Parent.Parent, "codLotacao")).Select(Function(l) El("ideLotacao", El("codLotacao", l.Key), El("tpLotacao", Lotacao(l.Key, "tpLotacao")),
                        l.GroupBy(Function(b) V(b, "tpValor")).Select(Function(t) El("basePerApur", El("tpValor", t.Key), El("indIncid", "1"), El("baseFGTS", Soma(t.Select(Function(b) V(b, "remFGTS")))), El("vrFGTS", Soma(t.Select(Function(b) V(b, "dpsFGTS"))))))))))
                Dim total = Function(tipos As IEnumerable(Of String)) bases.Where(Function(b) tipos.Contains(V(b, "tpValor"))).Sum(Function(b) Decimal.Parse(V(b, "valor"), Globalization.CultureInfo.InvariantCulture))
                ' The contributions due: the workers' own (108201, their CP discounts) and the employer's 20% of the bases (113801).
                Dim contrib = {CRContrib("108201", total({"21"})), CRContrib("113801", total({"vrBcCp00", "vrBcCp15", "vrBcCp20", "vrBcCp25"}.Select(Function(f) BasesCp(f))) * 0.2D)}
                Return {Tot("S5011", "evtCS", evt, {El("infoCS", info, El("infoContrib", El("classTrib", Desce(Enviados("evtInfoEmpregador").LastOrDefault(), "classTrib"))), cs, contrib)}),
                        Tot("S5012", "evtIrrf", evt, {El("infoIRRF", info, irrf.GroupBy(Function(t) V(t, "CRMen")).Select(Function(g) El("infoCRMen", El("CRMen", g.Key), El("vrCRMen", Soma(g.Select(Function(t) V(t, "vlrCRMen")))))))}),
                        Tot("S5013", "evtFGTS", evt, {El("infoFGTS", info, estabFgts)})}
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' A tot element: the totalizer event, with ideEvento and ideEmpregador. Its Id is the employer's part of the event's
    ''' Id, then the batch's number (14 digits, where an event's Id has its date and time) and the event's place in the
    ''' batch with the type's last digit (5 digits): no event and no other totalizer has it.
    ''' </summary>
    Function Tot(tipo As String, nome As String, evt As XElement, conteudo As IEnumerable(Of XElement)) As XElement
        Dim ns As XNamespace = "http://www.esocial.gov.br/schema/evt/" & nome & "/" & evt.Name.NamespaceName.Split("/"c).Last()
        Dim periodico = nome = "evtBasesTrab" OrElse nome = "evtBasesFGTS" OrElse nome = "evtIrrfBenef"
        Dim protocolo = evt.Ancestors("lote").First().@protocolo
        Dim lugar = evt.Parent.Parent.ElementsBeforeSelf().Count() + 1
        Dim totalizador = El(nome, New XAttribute("Id", evt.@Id.Substring(0, 17) & protocolo.Substring(protocolo.Length - 14) & (lugar * 10 + CInt(tipo.Substring(4))).ToString("D5")),
            El("ideEvento", If(periodico, El("nrRecArqBase", Recibo(evt)), Nothing), If(nome = "evtIrrf" OrElse nome = "evtIrrfBenef", Nothing, El("indApuracao", If(Valor(evt, "ideEvento", "indApuracao"), "1"))), El("perApur", Periodo(evt))),
            El("ideEmpregador", El("tpInsc", Valor(evt, "ideEmpregador", "tpInsc")), El("nrInsc", Valor(evt, "ideEmpregador", "nrInsc"))), conteudo)
        For Each elemento In totalizador.DescendantsAndSelf()
            elemento.Name = ns + elemento.Name.LocalName
        Next
        Return E(NsEvento, "tot", New XAttribute("tipo", tipo), E(ns, "eSocial", totalizador))
    End Function

    ''' <summary>S-5001 of a remuneration or termination: its bases by establishment/lotação, worker and incidence.</summary>
    Function S5001(evt As XElement) As XElement()
        Dim linhas = Rubricas(evt).Where(Function(r) BaseCP.ContainsKey(Incidencia(r, "codIncCP")))
        Return {El("ideTrabalhador", El("cpfTrab", Desce(evt, "cpfTrab"))),
                El("infoCp", linhas.GroupBy(Function(r) Acima(r, "tpInsc") & " " & Acima(r, "nrInsc") & " " & Acima(r, "codLotacao")).Select(Function(g) El("ideEstabLot", El("tpInsc", Acima(g.First(), "tpInsc")), El("nrInsc", Acima(g.First(), "nrInsc")), El("codLotacao", Acima(g.First(), "codLotacao")),
                    g.GroupBy(Function(r) Acima(r, "matricula") & " " & Acima(r, "codCateg")).Select(Function(c) El("infoCategIncid", El("matricula", Acima(c.First(), "matricula")), El("codCateg", Acima(c.First(), "codCateg")),
                        c.GroupBy(Function(r) String.Join(" ", BaseCP(Incidencia(r, "codIncCP")))).Select(Function(b) El("infoBaseCS", El("ind13", b.Key.Split(" "c)(0)), El("tpValor", b.Key.Split(" "c)(1)), El("valor", Soma(b.Select(Function(r) V(r, "vrRubr")))))))))))}
    End Function

    ''' <summary>S-5003 of a remuneration or termination: its FGTS bases by establishment, lotação, worker and incidence.</summary>
    Function S5003(evt As XElement) As XElement()
        Dim linhas = Rubricas(evt).Where(Function(r) BaseFGTS.ContainsKey(Incidencia(r, "codIncFGTS")))
        Return {El("ideTrabalhador", El("cpfTrab", Desce(evt, "cpfTrab"))),
                El("infoFGTS", linhas.GroupBy(Function(r) Acima(r, "tpInsc") & " " & Acima(r, "nrInsc")).Select(Function(g) El("ideEstab", El("tpInsc", Acima(g.First(), "tpInsc")), El("nrInsc", Acima(g.First(), "nrInsc")),
                    g.GroupBy(Function(r) Acima(r, "codLotacao")).Select(Function(l) El("ideLotacao", El("codLotacao", l.Key), El("tpLotacao", Lotacao(l.Key, "tpLotacao")),
                        l.GroupBy(Function(r) Acima(r, "matricula") & " " & Acima(r, "codCateg")).Select(Function(c) El("infoTrabFGTS", El("matricula", Acima(c.First(), "matricula")), El("codCateg", Acima(c.First(), "codCateg")),
                            El("infoBaseFGTS", c.GroupBy(Function(r) BaseFGTS(Incidencia(r, "codIncFGTS"))).Select(Function(b) BasePerApur(b.Key, Soma(b.Select(Function(r) V(r, "vrRubr"))), c.First()))))))))))}
    End Function

    ''' <summary>An infoCRContrib of S-5011: the contribution due under a revenue code, or Nothing when it is 0.</summary>
    Function CRContrib(tpCR As String, valor As Decimal) As XElement
        Return If(valor = 0, Nothing, El("infoCRContrib", El("tpCR", tpCR), El("vrCR", Math.Round(valor, 2).ToString("0.00", Globalization.CultureInfo.InvariantCulture))))
    End Function

    ''' <summary>An FGTS base of S-5003 with its deposit: 8% of the base, 2% for an apprentice (category 103).</summary>
    Function BasePerApur(tpValor As String, remFGTS As String, item As XElement) As XElement
        Dim aliquota = If(Acima(item, "codCateg") = "103", 0.02D, 0.08D)
        Dim deposito = Math.Round(Decimal.Parse(remFGTS, Globalization.CultureInfo.InvariantCulture) * aliquota, 2)
        Return El("basePerApur", El("tpValor", tpValor), El("indIncid", "1"), El("remFGTS", remFGTS), El("dpsFGTS", deposito.ToString("0.00", Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>S-5002 of a payment: the beneficiary with, per payment, the IRRF incidences of the demonstrative it pays (in the latest S-1200 of the worker and period).</summary>
    Function S5002(evt As XElement) As XElement()
        Dim cpf = Desce(evt, "cpfBenef")
        Return {El("ideTrabalhador", El("cpfBenef", cpf), evt.Descendants().Where(Function(p) p.Name.LocalName = "infoPgto").Select(Function(p)
                    Dim linhas = Ultimos({"evtRemun", "evtDeslig", "evtTSVTermino"}, evt, "cpfTrab", V(p, "perRef")).Where(Function(r) Desce(r, "cpfTrab") = cpf).SelectMany(Function(r) Rubricas(r)).
                        Where(Function(r) Acima(r, "ideDmDev") = V(p, "ideDmDev") AndAlso Not Incidencia(r, "codIncIRRF").StartsWith("0")).ToList()
                    Dim retido = linhas.Where(Function(r) Incidencia(r, "codIncIRRF") = "31").Select(Function(r) V(r, "vrRubr"))
                    Return El("dmDev", El("perRef", V(p, "perRef")), El("ideDmDev", V(p, "ideDmDev")), El("tpPgto", V(p, "tpPgto")), El("dtPgto", V(p, "dtPgto")), El("codCateg", If(linhas.Count = 0, Nothing, Acima(linhas(0), "codCateg"))),
                             linhas.GroupBy(Function(r) Incidencia(r, "codIncIRRF")).Select(Function(g) El("infoIR", El("tpInfoIR", g.Key), El("valor", Soma(g.Select(Function(r) V(r, "vrRubr")))))),
                             If(retido.Any(), El("totApurMen", El("CRMen", "056107"), El("vlrCRMen", Soma(retido))), Nothing))
                End Function))}
    End Function

    ''' <summary>The rubrics of the event's period (items with codRubr and vrRubr, infoPerAnt left out).</summary>
    Function Rubricas(evt As XElement) As IEnumerable(Of XElement)
        Return evt.Descendants().Where(Function(r) Filho(r, "codRubr") IsNot Nothing AndAlso Filho(r, "vrRubr") IsNot Nothing AndAlso Not r.Ancestors().Any(Function(a) a.Name.LocalName = "infoPerAnt"))
    End Function

    ''' <summary>An incidence code of a rubric item, from the latest S-1010 sent for its codRubr and ideTabRubr ("" when none).</summary>
    Function Incidencia(item As XElement, campo As String) As String
        Dim ide = Enviados("ideRubrica").LastOrDefault(Function(r) V(r, "codRubr") = V(item, "codRubr") AndAlso V(r, "ideTabRubr") = V(item, "ideTabRubr") AndAlso Filho(r.Parent, "dadosRubrica") IsNot Nothing)
        Return If(Valor(ide?.Parent, "dadosRubrica", campo), "")
    End Function

    ''' <summary>A field of the lotação in the latest S-1020 sent for it.</summary>
    Function Lotacao(codLotacao As String, campo As String) As String
        Return Desce(Enviados("ideLotacao").LastOrDefault(Function(l) V(l, "codLotacao") = codLotacao AndAlso Filho(l.Parent, "dadosLotacao") IsNot Nothing)?.Parent, campo)
    End Function

    ''' <summary>The latest event of each worker among those of these kinds of the employer and period sent.</summary>
    Function Ultimos(nomes As String(), evt As XElement, cpf As String, Optional perApur As String = Nothing) As List(Of XElement)
        Return nomes.SelectMany(Function(n) Enviados(n)).Where(Function(r) Valor(r, "ideEmpregador", "nrInsc") = Valor(evt, "ideEmpregador", "nrInsc") AndAlso Periodo(r) = If(perApur, Periodo(evt))).
            GroupBy(Function(r) Desce(r, cpf)).Select(Function(g) g.Last()).ToList()
    End Function

    Function Enviados(nome As String) As IEnumerable(Of XElement)
        Return lotes.SelectMany(Function(l) l.Descendants().Where(Function(x) x.Name.LocalName = nome))
    End Function

    ''' <summary>perApur of the event, or the month of a termination.</summary>
    Function Periodo(evt As XElement) As String
        Return If(Valor(evt, "ideEvento", "perApur"), If(Desce(evt, "dtDeslig"), Desce(evt, "dtTerm"))?.Substring(0, 7))
    End Function

    ''' <summary>A field of the nearest group holding it, from the item up, or else the first in the event.</summary>
    Function Acima(item As XElement, campo As String) As String
        Return If(item.AncestorsAndSelf().Select(Function(a) V(a, campo)).FirstOrDefault(Function(c) c IsNot Nothing), Desce(item.AncestorsAndSelf().First(Function(a) a.Name.LocalName.StartsWith("evt")), campo))
    End Function

    Function Desce(pai As XElement, campo As String) As String
        Return pai?.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = campo)?.Value
    End Function

    Function V(pai As XElement, campo As String) As String
        Return Filho(pai, campo)?.Value
    End Function

    Function Soma(valores As IEnumerable(Of String)) As String
        Return valores.Sum(Function(x) Decimal.Parse(x, Globalization.CultureInfo.InvariantCulture)).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

    Function El(nome As String, ParamArray conteudo() As Object) As XElement
        Return E(XNamespace.None, nome, conteudo)
    End Function

    Function E(ns As XNamespace, nome As String, ParamArray conteudo() As Object) As XElement
        Return New XElement(ns + nome, conteudo)
    End Function

    ''' <summary>First child element with this local name, whatever its namespace (Nothing when absent).</summary>
    Function Filho(pai As XElement, nome As String) As XElement
        Return pai?.Elements().FirstOrDefault(Function(x) x.Name.LocalName = nome)
    End Function

    Function Valor(pai As XElement, grupo As String, campo As String) As String
        Return Filho(Filho(pai, grupo), campo)?.Value
    End Function

    ''' <summary>Copies a group of simple fields (ideEmpregador, ideTransmissor) into the reply's namespace.</summary>
    Function Copia(pai As XElement, grupo As String, ns As XNamespace) As XElement
        Return E(ns, grupo, Filho(pai, grupo)?.Elements().Select(Function(c) E(ns, c.Name.LocalName, c.Value)))
    End Function

End Module
