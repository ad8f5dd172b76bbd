' Stand-in for the eSocial web services WsEnviarLoteEventos and WsConsultarLoteEventos: one HTTP listener on
' 127.0.0.1 answering both SOAP 1.1 operations (told apart by the operation element in the Body).
' EnviarLoteEventos checks the batch (events present, each event's Id and XML signature) and keeps it in a folder
' under a protocol number it generates; ConsultarLoteEventos processes the kept batch of a protocol and answers,
' per event, a processing result and a receipt number computed from the event.
' Usage: eSocialStandIn [port, default 8089] [folder for the batches, default <temp>/esocial-stand-in]
Module Program

    ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    ReadOnly NsEnvio As XNamespace = "http://www.esocial.gov.br/schema/lote/eventos/envio/retornoEnvio/v1_1_0"
    ReadOnly NsProcessamento As XNamespace = "http://www.esocial.gov.br/schema/lote/eventos/envio/retornoProcessamento/v1_3_0"
    ReadOnly NsEvento As XNamespace = "http://www.esocial.gov.br/schema/evt/retornoEvento/v1_2_1"
    Const Versao As String = "1.0.0"
    Dim pasta As String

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
            ' One reply per connection, with its length: Mono's WCF client was seen to wait past its timeout for a reply on a reused connection.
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
            protocolo = "1." & tpAmb & "." & Now.ToString("yyyyMM") & "." & (Directory.GetFiles(pasta, "*.xml").Length + 1).ToString("D19")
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
        Dim lote = XElement.Load(arquivo)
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
        Dim hash = System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(raiz.ToString(SaveOptions.DisableFormatting)))
        Dim ok = erros.Count = 0
        Return E(ns, "eSocial", E(ns, "retornoEvento", Copia(evt, "ideEmpregador", ns),
                 E(ns, "recepcao", E(ns, "tpAmb", tpAmb), E(ns, "dhRecepcao", lote.@dhRecepcao), E(ns, "versaoAppRecepcao", Versao), E(ns, "protocoloEnvioLote", lote.@protocolo)),
                 E(ns, "processamento", E(ns, "cdResposta", If(ok, "201", "401")), E(ns, "descResposta", If(ok, "Sucesso.", "Evento rejeitado.")),
                   E(ns, "versaoAppProcessamento", Versao), E(ns, "dhProcessamento", dh),
                   If(ok, Nothing, E(ns, "ocorrencias", erros.Select(Function(m) E(ns, "ocorrencia", E(ns, "tipo", "1"), E(ns, "codigo", "401"), E(ns, "descricao", m)))))),
                 If(ok, E(ns, "recibo", E(ns, "nrRecibo", "1." & tpAmb & "." & (BitConverter.ToUInt64(hash, 0) Mod 10000000000000000000UL).ToString("D19")),
                          E(ns, "hash", Convert.ToBase64String(hash))), Nothing)))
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
