Public Class PrincipalFormTests

    Private Shared Function Linhas(Of T)(form As Form, grade As String) As List(Of T)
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

    ''' <summary>
    ''' Transmitir after its synchronization guard: the transmitter's CNPJ taken from the certificate, then generate,
    ''' sign, validate and send, every question answered Yes.
    ''' </summary>
    Private Shared Sub Transmitir(form As PrincipalForm)
        [Shared].CNPJTransmissor = [Shared].Certificado.Substring(InStr([Shared].Certificado, ":"), 14)
        Respondendo(DialogResult.Yes, Sub()
                                          form.MONTA_XML()
                                          form.VALIDA_XSD()
                                          form.TRANSMISSAO()
                                      End Sub, form)
    End Sub

    ''' <summary>
    ''' The payroll of 2026-05 with one Movimento (paid on 2026-05-29) and these workers (chapa, cpf; valor of rubric 100 and
    ''' BASEFGTS, base for BASEPREV, fgts), category 101, none of it sent yet (S-1010, S-1200, S-1210, S-1299 and S-5011 emptied).
    ''' </summary>
    Private Shared Sub Folha(trabalhadores As IEnumerable(Of Object))
        Consulta(Of Integer)("DELETE FROM S1010; DELETE FROM S1200; DELETE FROM S1210; DELETE FROM S1299; DELETE FROM S5011; DELETE FROM S5011InfoCRContrib")
        Using banco = New Connection().banco
            For Each tabela In {"AFPAI07", "AFPAI09", "AFPAI12", "Movimento", "VALORES"}
                banco.Execute("DELETE FROM " & tabela)
            Next
            banco.Execute("INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo, Pagamento, Encerrado) VALUES (1, 17, 1, 2026, 5, 1, 10, '2026-05-29', 'S')")
            For Each t In trabalhadores
                banco.Execute("INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (@chapa, 17, 1, @chapa, 'TRABALHADOR', @cpf);
                    INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, TIPOPREV, NaoGerarEsocial, TIPMOVTO, CategoriaEsocial) VALUES (17, 1, 2026, 5, @chapa, 1, 0, 1, 101);
                    INSERT INTO AFPAI12 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 1, @chapa, 100, @valor);
                    INSERT INTO VALORES (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, TIPOPREV, rescisao, BASEPREV, BASEFGTS, FGTS) VALUES (17, 1, 2026, 5, 1, @chapa, 1, 'não', @base, @valor, @fgts)", t)
            Next
        End Using
    End Sub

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

        Transmitir(form)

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
        Dim visualizador As Form = Nothing
        Respondendo(DialogResult.OK, Sub() Chamar(Campo(form, "repositorioEnviados"), "RaiseButtonClick"), form,
                    Sub(janela)
                        visualizador = janela
                        textos.AddRange({CType(Campo(janela, "WebBrowser1"), Control).Text, CType(Campo(janela, "WebBrowser2"), Control).Text})
                        ' The right pane scrolled down with its text selected, as a click on its scroll bar leaves it, in a
                        ' window made smaller so that the reply runs past the pane; the window then closes.
                        Dim direita = CType(Campo(janela, "WebBrowser2"), TextBoxBase)
                        janela.Height = 300
                        direita.Focus()
                        direita.SelectionStart = direita.TextLength * 2 \ 3
                        direita.ScrollToCaret()
                        direita.SelectAll()
                    End Sub)
        Assert.False(visualizador.Visible)
        Assert.Contains("evtTabLotacao", textos(0))
        Assert.Contains(enviado.numeroRecibo, textos(1))
    End Sub

    ''' <summary>
    ''' Exclusão of a sent table event, from the steps its handler runs after the daily code: the exclusion
    ''' is stored as the latest row of its key, so the batch query gives it its receipt and Enviados shows it.
    ''' </summary>
    <Fact>
    Public Sub ExclusaoDeEventoEnviadoRecebeRecibo()
        Dim form = NovoPrincipal()
        Consulta(Of Integer)("DELETE FROM S1010")
        Clicar(form, "s1010Element")
        Transmitir(form)
        Dim linha = Assert.Single(Linhas(Of EnviadosGrid)(form, "enviadosGridControl"))
        linha.Selecione = True

        Respondendo(DialogResult.Yes, Sub()
                                          Dim eventos = CType(Campo(form, "eventoList"), List(Of Evento))
                                          Dim excluidos As New List(Of Evento)
                                          eventos.Clear()
                                          Assert.True(New Envelope().Gera(1, eventos))
                                          form.GetType().GetField("s1010List", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(form, New S1010().Exclusao(excluidos, {linha}.ToList()))
                                          eventos.AddRange(excluidos)
                                          form.VALIDA_XSD()
                                          form.TRANSMISSAO()
                                      End Sub, form)

        Dim exclusao = Assert.Single(Consulta(Of S1010Mapping)("SELECT idTipoRetorno, numeroRecibo FROM S1010 WHERE IDOperacao = 4"))
        Assert.Equal(1, exclusao.idTipoRetorno)
        Assert.Matches("^1\.2\.\d{19}$", exclusao.numeroRecibo)
        Assert.Contains(Linhas(Of EnviadosGrid)(form, "enviadosGridControl"), Function(l) l.Operacao = "Exclusão" AndAlso l.numeroRecibo = exclusao.numeroRecibo)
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

    ''' <summary>The main window with S1000 and S1005 chosen and sent in one batch, under the company's own version (S-1.3).</summary>
    Private Shared Function PrincipalComS1000ES1005Enviados() As PrincipalForm
        Dim form = NovoPrincipal()
        Consulta(Of Integer)("DELETE FROM S1000; DELETE FROM S1005")
        Clicar(form, "s1000Element")
        Assert.Equal("S1000", Assert.Single(Linhas(Of SituacaoGrid)(form, "situacaoGridControl")).Evento)
        Clicar(form, "s1005Element")
        Transmitir(form)
        Return form
    End Function

    ''' <summary>
    ''' The employer's and the establishment's events are sent and accepted; the batch result of each type is
    ''' read when it is chosen and Transmitir is pressed.
    ''' </summary>
    <Fact>
    Public Sub S1000ES1005SaoEnviadosNaVersaoDaEmpresa()
        Dim form = PrincipalComS1000ES1005Enviados()
        Clicar(form, "s1000Element")
        Respondendo(DialogResult.Yes, Sub() form.TRANSMISSAO(), form)

        For Each tabela In {"S1000", "S1005"}
            Dim enviado = Assert.Single(Consulta(Of S1000Mapping)("SELECT idTipoRetorno, numeroRecibo FROM " & tabela))
            Assert.Equal(1, enviado.idTipoRetorno)
            Assert.Matches("^1\.2\.\d{19}$", enviado.numeroRecibo)
        Next
        Assert.Equal("S1000", Assert.Single(Linhas(Of EnviadosGrid)(form, "enviadosGridControl")).Evento)

        ' One indicator changed in the payroll: the accepted employer gets a change, and no exclusion beside it.
        Using banco = New Connection().banco
            banco.Execute("UPDATE InformacaoEmpregador SET Desoneracao = '1'")
            Try
                Assert.Equal({2}, New S1000Business().RETORNA_DADOSvs1_2().Select(Function(e) CInt(e.IDOperacao)))
            Finally
                banco.Execute("UPDATE InformacaoEmpregador SET Desoneracao = '0'")
            End Try
        End Using
    End Sub

    ''' <summary>On the "Estrutura XML / Mensagem" tab, each event name shows that type's events of the last batch, unsigned, and a type it lacks shows nothing.</summary>
    <Fact>
    Public Sub NomeDoEventoMostraSeuXmlDoLote()
        Dim form = PrincipalComS1000ES1005Enviados()
        CType(Campo(form, "principalXtraTabControl"), DevExpress.XtraTab.XtraTabControl).SelectedTabPageIndex = 2
        Chamar(form, "XtraTabControl1_SelectedPageChanged", Nothing, Nothing)
        Dim rotulos = CType(Campo(form, "eventoLabels"), DevExpress.XtraEditors.LabelControl())
        Dim texto = CType(Campo(form, "xmlTextBox"), RichTextBox)

        Chamar(form, "evento1Label_Click", rotulos(0), EventArgs.Empty)
        Assert.Contains("evtInfoEmpregador", texto.Text)
        Assert.DoesNotContain("evtTabEstab", texto.Text)
        Assert.Contains("<Signature />", texto.Text)
        Chamar(form, "evento1Label_Click", rotulos(1), EventArgs.Empty)
        Assert.Contains("evtTabEstab", texto.Text)
        Assert.DoesNotContain("evtInfoEmpregador", texto.Text)
        ' A type the batch does not hold shows nothing.
        rotulos(1).Text = "S1010"
        Chamar(form, "evento1Label_Click", rotulos(1), EventArgs.Empty)
        Assert.Equal("", texto.Text)
    End Sub

    ''' <summary>
    ''' S-3000 after an accepted S-2230: choosing s3000, the S-2230 type and its receipt, Transmitir sends the exclusion,
    ''' which is accepted and marks the S-2230 excluded.
    ''' </summary>
    <Fact>
    Public Sub S3000ExcluiEventoAceito()
        Dim form = NovoPrincipal()
        Consulta(Of Integer)("DELETE FROM S2230; DELETE FROM S3000")
        Assert.True(New S2230Business().Insert(New S2230Mapping With {.idESocial = "ID1123456780000002026050100000000001", .numeroRecibo = "1.2.0000000000000000001",
            .cpf = "12345678909", .nmTrab = "FULANO", .IDTrabalhador = 1, .IDAfastamento = 1, .dataHora = Now, .tpAmb = [Shared].TipoAmbiente}, 1))

        Respondendo(DialogResult.OK, Sub() Clicar(form, "s3000Element"), form,
                    Sub(janela)
                        For Each tipo In janela.Controls.OfType(Of ComboBox)()
                            tipo.SelectedIndex = tipo.FindStringExact("S-2230 - Afastamento Temporário")
                        Next
                        If TypeOf janela Is pesquisaReciboForm Then Chamar(Campo(Campo(janela, "pesquisaGridControl"), "Grid"), "OnDoubleClick", EventArgs.Empty)
                    End Sub)
        Transmitir(form)

        Dim exclusao = Assert.Single(Consulta(Of S3000Mapping)("SELECT tpEvento, nrRecEvt, idTipoRetorno FROM S3000"))
        Assert.Equal({"S-2230", "1.2.0000000000000000001"}, {exclusao.tpEvento, exclusao.nrRecEvt})
        Assert.Equal(1, exclusao.idTipoRetorno)
        Assert.True(Consulta(Of Boolean)("SELECT excluido FROM S2230").Single())
    End Sub

    ''' <summary>
    ''' Two workers paid by one rubric (a monthly contribution and FGTS base in S-1010) and with a CP discount (rubric 500,
    ''' codIncCP 31); the second's payroll base and FGTS differ from what was sent. Transmitting S-1010, S-1200, then S-1299
    ''' brings back their S-5001 and S-5003, each with a log row of its own; Mostrar Diferenças keeps the second, the S-5013
    ''' Conferencia puts both FGTS values side by side, and the S-5011 conference report lists the contributions due.
    ''' </summary>
    <Fact>
    Public Sub TotalizadoresVoltamEMostrarDiferencasFicaComODiferente()
        Dim form = NovoPrincipal()
        Folha({New With {.chapa = 1, .cpf = "11144477735", .valor = 3456.78D, .base = 3456.78D, .fgts = 276.54D}, New With {.chapa = 2, .cpf = "52998224725", .valor = 1234.56D, .base = 2500D, .fgts = 100D}})
        Using banco = New Connection().banco
            banco.Execute("INSERT INTO AFPAI03 (CODEMP, CODFIRMA, ANO, MES, CODVENDES, DESRES, Natureza, TetoConstitucional) VALUES (17, 1, 2026, 5, 500, 'INSS', 1, 0);
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (4, 17, 1, 2026, 5, 10, 500, 'R500', 9201, 31, '00', 41, 0);
                INSERT INTO AFPAI12 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 1, 1, 500, 380.25), (17, 1, 2026, 5, 1, 2, 500, 98.76);
                UPDATE VALORES SET VALOR_FUNC = (SELECT VALVENDES FROM AFPAI12 WHERE AFPAI12.CHAPA = VALORES.CHAPA AND CODVENDES = 500)")
        End Using
        Try
            For Each elemento In {"s1010Element", "s1200Element", "s1299Element"}
                Clicar(form, elemento)
                Transmitir(form)
            Next
            For Each tipo In {"S5001", "S5003"}
                Clicar(form, tipo.ToLower() & "Element")
                Dim totalizadores = Linhas(Of EnviadosGrid)(form, "enviadosGridControl")
                Assert.Equal(2, totalizadores.Count)
                Assert.All(totalizadores, Sub(t) Assert.Equal(tipo, Consulta(Of String)("SELECT evento FROM logXML WHERE id = @IdESocial", t).Single()))
                CType(Campo(form, "mostarDiferencasCheckBox"), CheckBox).Checked = True

                Dim diferente = Assert.Single(Linhas(Of EnviadosGrid)(form, "enviadosGridControl"))
                Assert.Equal("52998224725", Consulta(Of String)("SELECT cpf FROM " & tipo & " WHERE idESocial = @IdESocial", diferente).Single())
                CType(Campo(form, "mostarDiferencasCheckBox"), CheckBox).Checked = False
            Next

            Clicar(form, "s5013Element")
            Using conferencia = Abrir(New S5013Form With {.idEsocial = Linhas(Of EnviadosGrid)(form, "enviadosGridControl").Last().IdESocial})
                Dim fgts = Assert.Single(Linhas(Of S5013MontaGrid)(conferencia, "pesquisaReciboGridControl"))
                ' eSocial's side sums every worker of the employer and period the stand-in has been sent, these two at least.
                Assert.InRange(fgts.vrFGTS.Value, 375.3D, Decimal.MaxValue)
                Assert.Equal(376.54D, fgts.vrFGTSFolha.Value)
            End Using

            ' The contributions due by revenue code: the CP discounts, and 20% of the bases; these two workers' at least.
            Using relatorio = Abrir(New RelatoriosConferenciaForm())
                CType(Campo(relatorio, "relatorioComboBox"), ComboBox).SelectedValue = "S5011"
                ClicarBotao(relatorio, "gerarBarButtonItem")
                Dim devidas = Linhas(Of S5011ValoresRelatorio)(relatorio, "relatorioGridControl").OrderBy(Function(l) l.tpCr).ToList()
                Assert.Equal({"108201 CP SEGURADOS – EMPREGADOS/AVULSO", "113801 Empresa (s/Empreg/Avulsos)- 20%"}, devidas.Select(Function(l) l.tpCr & " " & l.descricao))
                Assert.InRange(devidas(0).vrCr.Value, 479.01D, Decimal.MaxValue)
                Assert.InRange(devidas(1).vrCr.Value, 938.27D, Decimal.MaxValue)
            End Using
        Finally
            Using banco = New Connection().banco
                banco.Execute("DELETE FROM AFPAI03 WHERE CODVENDES = 500; DELETE FROM ItemESocial WHERE CodVendes = 500")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Two workers with income tax withheld (rubric 600, codIncIRRF 31), the first also paying alimony to his dependant (rubric
    ''' 700, codIncIRRF 51), their S-1200 accepted and the import date set in Valores: S-1210 lists and sends their payments, the
    ''' first with the alimony deduction, S-5002 comes back with the payroll's IRRF beside it in its Conferencia, and S-1299
    ''' brings back an S-5012 with the month's IRRF.
    ''' </summary>
    <Fact>
    Public Sub S1210PagamentosVoltamComIrrfNoS5002ENoS5012()
        Dim form = NovoPrincipal()
        Folha({New With {.chapa = 1, .cpf = "11144477735", .valor = 3456.78D, .base = 3456.78D, .fgts = 276.54D}, New With {.chapa = 2, .cpf = "52998224725", .valor = 1234.56D, .base = 1234.56D, .fgts = 98.76D}})
        Using banco = New Connection().banco
            banco.Execute("INSERT INTO AFPAI03 (CODEMP, CODFIRMA, ANO, MES, CODVENDES, DESRES, Natureza, TetoConstitucional) VALUES (17, 1, 2026, 5, 600, 'IRRF', 1, 0), (17, 1, 2026, 5, 700, 'PENSAO', 1, 0);
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (2, 17, 1, 2026, 5, 10, 600, 'R600', 9201, 0, '00', 31, 0), (3, 17, 1, 2026, 5, 10, 700, 'R700', 9213, 0, '00', 51, 0);
                INSERT INTO AFPAI12 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 1, 1, 600, 123.45), (17, 1, 2026, 5, 1, 2, 600, 45.67), (17, 1, 2026, 5, 1, 1, 700, 800.00);
                INSERT INTO AFPAI08 (CODEMP, CODFIRMA, ANO, MES, CHAPA, CODIGO, NomDep, CPF) VALUES (17, 1, 2026, 5, 1, 1, 'LUCAS', '12345678909');
                INSERT INTO AFWAI07 (CODEMP, CODFIRMA, ANO, MES, Movto, CHAPA, CODVENDES, CodigoDependente) VALUES (17, 1, 2026, 5, 1, 1, 700, '1')")
        End Using
        Try
            For Each elemento In {"s1010Element", "s1200Element"}
                Clicar(form, elemento)
                Transmitir(form)
            Next
            Using valores = Abrir(New ValroesForm())
                CType(Campo(valores, "dataImportacaoTextBox"), TextBox).Text = "01/05/2026"
                Respondendo(DialogResult.OK, Sub() ClicarBotao(valores, "salvarBarButtonItem"))
            End Using
            ' A self-employed row with no registration of its own does not empty the month.
            Using banco = New Connection().banco
                banco.Execute("INSERT INTO AFPAI07A (CODEMP, CODFIRMA, ANO, MES, CHAPA) VALUES (17, 1, 2026, 5, 99)")
            End Using
            Respondendo(DialogResult.OK, Sub() Clicar(form, "s1210Element"))
            Assert.Equal(2, Linhas(Of SituacaoGrid)(form, "situacaoGridControl").Count)
            Transmitir(form)
            Assert.Equal(2, Consulta(Of Integer)("SELECT COUNT(*) FROM S1210 WHERE IDTipoRetorno = 1 AND numeroRecibo IS NOT NULL").Single())
            Dim enviado = XElement.Parse(Consulta(Of String)("SELECT CAST(xml_envio AS nvarchar(max)) FROM logXML WHERE id = (SELECT idESocial FROM S1210 WHERE Cpf = '11144477735')").Single())
            Dim pensao = Assert.Single(enviado.Descendants().Where(Function(x) x.Name.LocalName = "penAlim"))
            Assert.Equal({"11", "12345678909", "800.00"}, pensao.Elements().Select(Function(x) x.Value))

            Clicar(form, "s5002Element")
            Dim s5002 = Linhas(Of EnviadosGrid)(form, "enviadosGridControl")
            Assert.Equal(2, s5002.Count)
            Using conferencia = Abrir(New S5002Form With {.idEsocial = s5002.First(Function(t) Consulta(Of String)("SELECT cpf FROM S5002 WHERE idESocial = @IdESocial", t).Single() = "11144477735").IdESocial})
                Dim esocial = Linhas(Of S5002MontaEsocialGrid)(conferencia, "pesquisaReciboEsocialGridControl")
                Dim folha = Assert.Single(Linhas(Of S5002MontaFolhaGrid)(conferencia, "valorFolhaGridControl"))
                Assert.Equal({123.45D, 123.45D}, {esocial.Single(Function(l) l.IDTipo = 31).valor.Value, folha.valor.Value})
            End Using

            Clicar(form, "s1299Element")
            Transmitir(form)
            Dim irrf = Assert.Single(Consulta(Of S5012InfoCRMen)("SELECT CRMen, vrCRMen FROM S5012InfoCRMen WHERE idEsocial = (SELECT idEsocial FROM S5012 WHERE perApur = '2026-05')"))
            Assert.Equal("056107", irrf.CRMen)
            Assert.InRange(irrf.vrCRMen.Value, 169.12D, Decimal.MaxValue)
        Finally
            Using banco = New Connection().banco
                banco.Execute("DELETE FROM AFPAI03 WHERE CODVENDES IN (600, 700); DELETE FROM ItemESocial WHERE CodVendes IN (600, 700); DELETE FROM AFPAI08; DELETE FROM AFWAI07; DELETE FROM AFPAI07A")
            End Using
        End Try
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
        Consulta(Of Integer)("DELETE FROM S1010")

        Respondendo(DialogResult.OK, Sub() Clicar(form, "s1010Element"))

        Dim pendente = Assert.Single(Linhas(Of SituacaoGrid)(form, "situacaoGridControl"))
        Assert.Equal("R100 - SALARIO", pendente.Descricao)
    End Sub

    ''' <summary>
    ''' A rubric sent and accepted with two CP suspension processes, which the payroll now gives one: the grid
    ''' compares the pair it has and shows the sent rubric.
    ''' </summary>
    <Fact>
    Public Sub RubricaComMenosProcessosQueOEnviadoFicaNaGrade()
        NovoPrincipal()
        Consulta(Of Integer)("DELETE FROM S1010; INSERT INTO S1010 (idESocial, codRubr, ideTabRubr, iniValid, dscRubr, dataHora, IDOperacao, idTipoRetorno, tpAmb) VALUES ('ID1', 'R100', '100', '2026-05', 'SALARIO', '2026-05-02 10:00:00', 1, 1, 2)")
        Dim processo = Function(numero As String) New S1010ideProcessoCP With {.IDEsocial = "ID1", .codRubr = "R100", .tpProc = 1, .nrProc = numero, .extDecisao = 1, .codSusp = "1"}
        Dim rubrica = Function(processos As IEnumerable(Of S1010ideProcessoCP)) New S1010Mapping With {.IdESocial = "ID1", .CodRubr = "R100", .IdeTabRubr = "100", .IniValid = "2026-05", .dscRubr = "SALARIO",
            .dataHora = New Date(2026, 5, 2, 10, 0, 0), .idTipoRetorno = 1, .listaideProcessoCP = processos.ToList(), .listaideProcessoIRRF = New List(Of S1010ideProcessoIRRF), .listaideProcessoFGTS = New List(Of S1010ideProcessoFGTS)}

        Dim grade As List(Of Evento) = Nothing
        Respondendo(DialogResult.OK, Sub() grade = New S1010Business().mostraGridS1010({rubrica({processo("1"), processo("2")})}.ToList(), {rubrica({processo("1")})}.ToList()))

        Dim linha = Assert.Single(grade)
        Assert.Equal({"ID1", "Concluído"}, {linha.Id, linha.SituacaoEnvio})
    End Sub

End Class
