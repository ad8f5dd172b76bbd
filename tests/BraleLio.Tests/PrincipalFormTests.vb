Public Class PrincipalFormTests

    Private Shared Function Linhas(Of T)(form As PrincipalForm, grade As String) As List(Of T)
        Return CType(CType(Campo(form, grade), DevExpress.XtraGrid.GridControl).DataSource, List(Of T))
    End Function

    ''' <summary>
    ''' The main window with S1020 chosen on an empty S1020 table, and the transmitter's CNPJ taken from the
    ''' certificate, as Transmitir takes it.
    ''' </summary>
    Private Shared Function PrincipalComS1020() As PrincipalForm
        Dim form = NovoPrincipal()
        Consulta(Of Integer)("DELETE FROM S1020")
        Clicar(form, "s1020Element")
        [Shared].CNPJTransmissor = [Shared].Certificado.Substring(InStr([Shared].Certificado, ":"), 14)
        Return form
    End Function

    <Fact>
    Public Sub ClicarEventoCarregaSuasGrades()
        Dim form = NovoPrincipal()
        Consulta(Of Integer)("DELETE FROM S1005")

        Clicar(form, "s1005Element")

        Dim pendente = Assert.Single(Linhas(Of SituacaoGrid)(form, "situacaoGridControl"))
        Assert.Equal("S1005", pendente.Evento)
        Assert.Equal("Aguardando Envio", pendente.Status)
        Assert.Equal("Inclusão", pendente.Operacao)
        Assert.StartsWith("12345678000195", pendente.Descricao)
        Assert.Empty(Linhas(Of EnviadosGrid)(form, "enviadosGridControl"))
    End Sub

    <Fact>
    Public Sub EventoDeOutroGrupoComecaNovaSelecao()
        Dim form = NovoPrincipal()
        Dim selecao = CType(Campo(form, "tipoEventoList"), List(Of String))

        Clicar(form, "s1005Element")
        Clicar(form, "s1000Element")
        Assert.Equal({"s1000", "s1005"}, selecao)
        Assert.Equal("1", Campo(form, "novoGrupo"))

        Clicar(form, "s2200Element")
        Assert.Equal({"s2200"}, selecao)
        Assert.Equal("2", Campo(form, "novoGrupo"))

        Clicar(form, "periodicosGroupAccordion")
        Assert.Empty(selecao)
        Assert.Equal("3", Campo(form, "novoGrupo"))
        Assert.Null(CType(Campo(form, "situacaoGridControl"), DevExpress.XtraGrid.GridControl).DataSource)
    End Sub

    ''' <summary>
    ''' Transmitir after its synchronization guard: generate, sign, validate, send, then the query of the
    ''' batch brings each event's receipt back.
    ''' </summary>
    <Fact>
    Public Sub EventoTransmitidoRecebeReciboDoLote()
        Dim form = PrincipalComS1020()

        Respondendo(DialogResult.Yes, Sub()
                                          form.MONTA_XML()
                                          form.VALIDA_XSD()
                                          form.TRANSMISSAO()
                                      End Sub, form)

        Dim enviado = Assert.Single(Consulta(Of S1020Mapping)("SELECT IdESocial, idTipoRetorno, numeroRecibo, protocolo FROM S1020"))
        Assert.Equal(1, enviado.idTipoRetorno)
        Assert.Matches("^1\.2\.\d{19}$", enviado.numeroRecibo)
        Dim linha = Assert.Single(Linhas(Of EnviadosGrid)(form, "enviadosGridControl"))
        Assert.Equal(enviado.numeroRecibo, linha.numeroRecibo)
        Assert.Equal(enviado.Protocolo, linha.Protocolo)
        Using mysql = New Connection().bancoMysql
            Assert.Equal(1, mysql.ExecuteScalar(Of Integer)("SELECT COUNT(*) FROM historicosnumerosprotocolos WHERE Protocolo = @protocolo", New With {enviado.Protocolo}))
        End Using
        Assert.Contains("retornoEvento", Consulta(Of String)("SELECT CAST(xml_retorno AS nvarchar(max)) FROM logXML WHERE id = @id", New With {.id = enviado.IdESocial}).Single())

        ' The XML button of the sent row shows what was sent and what came back.
        Dim grade = CType(Campo(Campo(form, "enviadosGridControl"), "Grid"), DataGridView)
        grade.CurrentCell = grade.Rows(0).Cells(1)
        Dim textos As New List(Of String)
        Respondendo(DialogResult.OK, Sub() Chamar(Campo(form, "repositorioEnviados"), "RaiseButtonClick"), form,
                    Sub(janela) textos.AddRange({CType(Campo(janela, "WebBrowser1"), Control).Text, CType(Campo(janela, "WebBrowser2"), Control).Text}))
        Assert.Contains("evtTabLotacao", textos(0))
        Assert.Contains(enviado.numeroRecibo, textos(1))
    End Sub

    ''' <summary>A batch still being processed, or rejected events, keep their own return type.</summary>
    <Fact>
    Public Sub EventoRejeitadoGuardaAMensagemSemRecibo()
        Dim form = PrincipalComS1020()
        Respondendo(DialogResult.Yes, Sub()
                                          form.MONTA_XML()
                                          form.VALIDA_XSD()
                                          ' The receiver rejects events whose employer differs from the batch's.
                                          Dim caminho = [Shared].CaminhoPastaXml & "\loteEventos.xml"
                                          Dim lote = XDocument.Load(caminho, LoadOptions.PreserveWhitespace)
                                          lote.Descendants().First(Function(x) x.Name.LocalName = "ideEmpregador").Elements().Last().Value = "99999999"
                                          lote.Save(caminho, SaveOptions.DisableFormatting)
                                          form.TRANSMISSAO()
                                      End Sub, form)

        Dim rejeitado = Assert.Single(Consulta(Of S1020Mapping)("SELECT idTipoRetorno, numeroRecibo, mensagemProcessamento FROM S1020"))
        Assert.Equal(2, rejeitado.idTipoRetorno)
        Assert.True(String.IsNullOrEmpty(rejeitado.numeroRecibo))
        Assert.StartsWith("401", rejeitado.mensagemProcessamento)
        Assert.Equal("Rejeitado", Assert.Single(Linhas(Of SituacaoGrid)(form, "situacaoGridControl")).Status)
    End Sub

    ''' <summary>A batch the service does not answer for keeps its events waiting, with no receipt.</summary>
    <Fact>
    Public Sub LoteSemRetornoContinuaAguardando()
        Dim form = NovoPrincipal()
        Consulta(Of Integer)("DELETE FROM S1020")
        Clicar(form, "s1020Element")
        Dim registro As New S1020Mapping With {.IdESocial = "ID1123456780000002026121400000000001", .CodLotacao = "1", .IniValid = "2026-05", .TpLotacao = "01",
            .Fpas = 515, .CodTercs = "0000", .dataHora = Now, .IDOperacao = 1, .Protocolo = "1.2.202612.0000000000000999999"}
        Assert.True(New S1020Business().Insert(registro, 3))

        form.ProcessoPendentes()

        Dim aguardando = Assert.Single(Consulta(Of S1020Mapping)("SELECT idTipoRetorno, numeroRecibo FROM S1020"))
        Assert.Equal(3, aguardando.idTipoRetorno)
        Assert.True(String.IsNullOrEmpty(aguardando.numeroRecibo))
        Assert.Equal("Aguardando Processamento", Assert.Single(Linhas(Of SituacaoGrid)(form, "situacaoGridControl")).Status)
    End Sub

    <Fact>
    Public Sub ImprimirMostraOsErrosDaUltimaValidacao()
        Dim form = PrincipalComS1020()
        Respondendo(DialogResult.No, Sub()
                                         form.MONTA_XML()
                                         Dim lote = IO.File.ReadAllText([Shared].CaminhoPastaXml & "\loteEventos.xml")
                                         IO.File.WriteAllText([Shared].CaminhoPastaXml & "\loteEventos.xml", lote.Replace("<ideEvento>", "<ideEventoErrado>").Replace("</ideEvento>", "</ideEventoErrado>"))
                                         form.VALIDA_XSD()
                                     End Sub, form)
        Assert.Contains("ideEventoErrado", CType(Campo(form, "erroTextBox"), RichTextBox).Text)

        ClicarBotao(form, "imprimirButton")

        Dim relatorio = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Text = "Relação de Inconsistências")
        Dim grades = relatorio.Controls(0).Controls.OfType(Of DataGridView)().ToList()
        ' The firm and the error list of that validation (RelacaoErroBusiness describes errors of S2200, S2400, S2410
        ' and S1210 only, so the list of an S1020 has no row).
        Assert.Equal(2, grades.Count)
        Assert.Equal("EMPRESA TESTE LTDA", grades(0).Rows(0).Cells("Nome").Value)
        relatorio.Close()
    End Sub

    ''' <summary>The S-1000 generator signs the employer's event into the batch (its layouts go up to S-1.2).</summary>
    <Fact>
    Public Sub S1000AssinadoEntraNoLote()
        Dim form = NovoPrincipal()
        Consulta(Of Integer)("DELETE FROM S1000")
        Dim versao = [Shared].VersaoEsocial
        [Shared].VersaoEsocial = "Versão S-1.2"
        Try
            Clicar(form, "s1000Element")
            Respondendo(DialogResult.OK, Sub() form.MONTA_XML(), form)
        Finally
            [Shared].VersaoEsocial = versao
        End Try

        Dim lote As New Xml.XmlDocument With {.PreserveWhitespace = True}
        lote.Load([Shared].CaminhoPastaXml & "\loteEventos.xml")
        Dim evento = CType(Assert.Single(lote.GetElementsByTagName("evtInfoEmpregador").Cast(Of Xml.XmlElement)()).ParentNode, Xml.XmlElement)
        Assert.Equal("99", evento.GetElementsByTagName("classTrib")(0).InnerText)
        Dim documento As New Xml.XmlDocument()
        documento.LoadXml(evento.OuterXml)
        Dim assinatura As New System.Security.Cryptography.Xml.SignedXml(documento)
        assinatura.LoadXml(CType(documento.GetElementsByTagName("Signature")(0), Xml.XmlElement))
        Assert.True(assinatura.CheckSignature())
    End Sub

    <Fact>
    Public Sub GradeDePendentesDeixaForaOsAceitos()
        Dim form As New PrincipalForm()
        Dim lista = {New Evento With {.Nome = "S1010", .idTipoRetorno = 1, .IDOperacao = 1},
                     New Evento With {.Nome = "S1010", .idTipoRetorno = 3, .IDOperacao = 4, .Id = "ID1", .Protocolo = "1.2.3", .Observacao = "R01"}}.ToList()

        Dim linha = Assert.Single(form.MONTA_SITUACAO_GRID(lista))

        Assert.Equal("Exclusão", linha.Operacao)
        Assert.Equal("Aguardando Processamento", linha.Status)
        Assert.Equal("ID1", linha.IDSocial)
        Assert.Equal("R01", linha.Descricao)
    End Sub

    ''' <summary>On the new eSocial database the first start made, S1010 lists the payroll's rubrics.</summary>
    <Fact>
    Public Sub S1010ListaAsRubricasDaFolhaNumBancoNovo()
        Dim form = NovoPrincipal()

        Respondendo(DialogResult.OK, Sub() Clicar(form, "s1010Element"))

        Dim pendente = Assert.Single(Linhas(Of SituacaoGrid)(form, "situacaoGridControl"))
        Assert.Equal("R100 - SALARIO", pendente.Descricao)
    End Sub

End Class
