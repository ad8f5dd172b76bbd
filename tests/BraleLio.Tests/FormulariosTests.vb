''' <summary>The program's other windows, each opened as its caller opens it, on data in the stand-ins.</summary>
Public Class FormulariosTests

    ''' <summary>
    ''' Runs a batch of SQL statements on the eSocial database through a connection opened and
    ''' disposed per call; only the S-5001 conference test uses it, to reset and seed the S5001
    ''' tables.
    ''' </summary>
    Private Shared Sub Executar(sql As String)
        Using banco = New Connection().bancoESocial
            banco.Execute(sql)
        End Using
    End Sub

    ''' <summary>
    ''' Choosing a certificate must write back its serial, and its subject must be able to sign an
    ''' XML file.
    ''' </summary>
    <Fact>
    Public Sub CertificadoEscolhidoEOQueAAssinaturaUsa()
        NovoPrincipal()
        ' The saved subject and serial are read before the serial is cleared, so the assertions
        ' below can compare against the values from before the test.
        Dim sujeito = Interaction.GetSetting("Folha", "Padrao", "certificado")
        Dim serial = Interaction.GetSetting("Folha", "Padrao", "Serial")
        ' The serial is blanked both in the stored setting and in [Shared], so the equality check
        ' after the click passes only if selecting writes the serial again.
        Interaction.SaveSetting("Folha", "Padrao", "Serial", "")
        [Shared].Serial = ""
        Using form As New CertificadoForm()
            form.Show()
            Dim grade = CType(Campo(Campo(form, "certificadoGridControl"), "Grid"), DataGridView)
            Dim lista = CType(CType(Campo(form, "certificadoGridControl"), DevExpress.XtraGrid.GridControl).DataSource, List(Of Certificado))
            ' FindIndex gives -1 when no certificate's Nome equals the saved subject, and Rows(-1)
            ' throws, so the test needs that certificate to be in the list.
            grade.CurrentCell = grade.Rows(lista.FindIndex(Function(c) c.Nome = sujeito)).Cells(0)

            ClicarBotao(form, "selecionarSimpleButton")
        End Using

        Assert.Equal(serial, Interaction.GetSetting("Folha", "Padrao", "Serial"))
        Assert.Equal(sujeito, Interaction.GetSetting("Folha", "Padrao", "certificado"))
        ' Signs evento.xml from the XML folder into eventoSigned.xml under the chosen subject; the
        ' True result shows the choice can be used for signing.
        Assert.True(New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", sujeito))
    End Sub

    ''' <summary>
    ''' A pair of registrations typed into the conversion form and saved must reappear in its grid.
    ''' </summary>
    <Fact>
    Public Sub ConversaoDeMatriculaSalvaELidaDeNovo()
        NovoPrincipal()
        Using form = Abrir(New ConversaoMatriculaForm())
            CType(Campo(form, "matriculaAnteriorTextBox"), TextBox).Text = "ANT-77"
            ' The BW registration is typed as text "4321" but checked below as the number 4321, so
            ' saving converts it.
            CType(Campo(form, "matriculaBWTextBox"), TextBox).Text = "4321"

            ClicarBotao(form, "salvarBarButtonItem")

            ' The grid's data source is read only after the save, so the pair appearing there
            ' shows it was stored and loaded again.
            Dim linhas = CType(CType(Campo(form, "deparaGridControl"), DevExpress.XtraGrid.GridControl).DataSource, List(Of DeparaMatricula))
            Assert.Contains(linhas, Function(d) d.idMatriculaAnterior = "ANT-77" AndAlso d.idMatriculaBW = 4321)
        End Using
    End Sub

    ''' <summary>
    ''' The S-5001 conference form sets the payroll base beside eSocial's, first for a registered
    ''' worker, then for a contractor paid by two firms.
    ''' </summary>
    <Fact>
    Public Sub ConferenciaS5001PoeFolhaAoLadoDoEsocial()
        NovoPrincipal()
        ' All four S-5001 tables are emptied so the form can only find event X1.
        Executar("DELETE FROM S5001; DELETE FROM S5001IdeEstabLot; DELETE FROM S5001InfoCategIncid; DELETE FROM S5001InfoBaseCS")
        ' Event X1 covers period 2026-05, with one establishment, one category row for
        ' registration '10-1', and one base of 1500.00.
        Executar("INSERT INTO S5001 (idESocial, IDEvento, cpf, perApur, tpAmb, excluido) VALUES ('X1', 'EV1', '12345678901', '2026-05', 2, 0)")
        Executar("INSERT INTO S5001IdeEstabLot (IDEsocial, nrInsc, codLotacao) VALUES ('X1', '12345678000195', 'LOT1')")
        Executar("INSERT INTO S5001InfoCategIncid (IDEsocial, matricula, codCateg, indSimples) VALUES ('X1', '10-1', 101, 0)")
        Executar("INSERT INTO S5001InfoBaseCS (IDEsocial, ind13, tpValor, valor) VALUES ('X1', 0, 11, 1500.00)")
        Using folha = New Connection().banco
            ' The payroll rows of company 17, firm 1, May 2026 are replaced by a single row for
            ' chapa 10 with BASEPREV 1400.00, which the assertions expect paired with registration
            ' '10-1'.
            folha.Execute("DELETE FROM VALORES WHERE CODEMP = 17 AND CODFIRMA = 1 AND ANO = 2026 AND MES = 5")
            folha.Execute("INSERT INTO VALORES (CODEMP, CODFIRMA, ANO, MES, CHAPA, rescisao, BASEPREV, vrSalMat) VALUES (17, 1, 2026, 5, 10, 'não', 1400.00, 0)")
        End Using

        ' idEsocial is set in the initializer, before Abrir, so it is in place when the form
        ' loads.
        Using form As New S5001Form With {.idEsocial = "X1"}
            Abrir(form)
            ' Exactly one comparison row: 1500 comes from S5001InfoBaseCS and 1400 from the
            ' payroll's BASEPREV.
            Dim linha = Assert.Single(CType(CType(Campo(form, "pesquisaReciboGridControl"), DevExpress.XtraGrid.GridControl).DataSource, List(Of S5001MontaGrid)))
            Assert.Equal(1500D, linha.ValorEsocial.Value)
            Assert.Equal(1400D, linha.ValorFolha.Value)
        End Using

        ' A contractor (no matricula) paid by firm 1 and by firm 2 of the company: the payroll side is firm 1's.
        Executar("INSERT INTO S5001 (idESocial, IDEvento, cpf, perApur, tpAmb, excluido) VALUES ('X2', 'EV2', '98765432100', '2026-05', 2, 0)")
        Executar("INSERT INTO S5001IdeEstabLot (IDEsocial, nrInsc, codLotacao) VALUES ('X2', '12345678000195', 'LOT1')")
        Executar("INSERT INTO S5001InfoCategIncid (IDEsocial, codCateg, indSimples) VALUES ('X2', 701, 0)")
        Executar("INSERT INTO S5001InfoBaseCS (IDEsocial, ind13, tpValor, valor) VALUES ('X2', 0, 11, 1000.00)")
        Using folha = New Connection().banco
            ' Chapa 98 has the same cpf in firms 1 and 2, paid 1000.00 and 700.00; the expected
            ' 1000 is firm 1's amount, not the 1700 total.
            folha.Execute("INSERT INTO AFPAI07A (CODEMP, CODFIRMA, ANO, MES, CHAPA) VALUES (17, 1, 2026, 5, 98), (17, 2, 2026, 5, 98);
                INSERT INTO AFPAI09A (CODEMP, CODFIRMA, CHAPA, cpf) VALUES (17, 1, 98, '98765432100'), (17, 2, 98, '98765432100');
                INSERT INTO CalculoAutonomo (CodEmp, Codfirma, ano, mes, CodAut, CodVendes, valor) VALUES (17, 1, 2026, 5, 98, 2000, 1000.00), (17, 2, 2026, 5, 98, 2000, 700.00)")
        End Using
        ' The Finally removes the chapa 98 rows even when an assertion fails, since this test does
        ' not clear those tables before inserting.
        Try
            Using form As New S5001Form With {.idEsocial = "X2"}
                Respondendo(DialogResult.OK, Sub() Abrir(form))
                Dim linha = Assert.Single(CType(CType(Campo(form, "pesquisaReciboGridControl"), DevExpress.XtraGrid.GridControl).DataSource, List(Of S5001MontaGrid)))
                Assert.Equal(1000D, linha.ValorFolha.Value)
            End Using
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM AFPAI07A WHERE CHAPA = 98; DELETE FROM AFPAI09A WHERE CHAPA = 98; DELETE FROM CalculoAutonomo WHERE CodAut = 98")
            End Using
        End Try
    End Sub

    ''' <summary>The S-5001 conference report over a vacation calculation (type 99) lists the 13th base of the month's payroll.</summary>
    <Fact>
    Public Sub RelatorioConferenciaS5001LeOCalculoDeFerias()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' Movimento 99 has type 99 for company 17, firm 1, 2026-05; chapa 77's only VALORES
            ' row has BASEPREV 0 and BASEPREV13 850.00, so the report's single row must come from
            ' the 13th base.
            folha.Execute("INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo) VALUES (99, 17, 1, 2026, 5, 99, 99);
                INSERT INTO TipoCalculo (ID, Descricao) VALUES (99, 'FERIAS');
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (77, 17, 1, 77, 'FERIAS', '39053344705');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, TIPOPREV) VALUES (17, 1, 2026, 5, 77, 1);
                INSERT INTO VALORES (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, TIPOPREV, rescisao, BASEPREV, BASEPREV13) VALUES (17, 1, 2026, 5, 99, 77, 1, 'Não', 0, 850.00)")
        End Using
        Try
            Dim relatorio As List(Of S5001RelatorioConferencia) = Nothing
            ' The report is built from the list of calculation types, here only 99.
            Respondendo(DialogResult.OK, Sub() relatorio = New S5001Business().ListaRelatorioConferencia(New List(Of Integer) From {99}))

            Dim linha = Assert.Single(relatorio)
            ' The report gives the chapa as the matricula text "77", beside the worker's cpf.
            Assert.Equal({"77", "39053344705"}, {linha.matricula, linha.cpf})
            Assert.Equal(1, linha.tipo)
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM Movimento WHERE ID = 99; DELETE FROM TipoCalculo WHERE ID = 99; DELETE FROM AFPAI09 WHERE CHAPA = 77; DELETE FROM AFPAI07 WHERE CHAPA = 77; DELETE FROM VALORES WHERE CHAPA = 77")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' The S-5001 conference report of company 20 over a termination calculation (type 30): the terminated worker's row
    ''' carries the payroll base, not the employee base, and a deduction net of his table-08 amount.
    ''' </summary>
    <Fact>
    Public Sub RelatorioConferenciaS5001DaRescisaoNaEmpresa20()
        NovoPrincipal()
        ' The current company is saved so the Finally can restore it, keeping later tests off
        ' company 20.
        Dim empresa = [Shared].Empresa
        Using folha = New Connection().banco
            folha.Execute("INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo) VALUES (98, 20, 1, 2026, 5, 30, 30);
                INSERT INTO TipoCalculo (ID, Descricao) VALUES (30, 'RESCISAO');
                INSERT INTO CATEGORIA (CODIGO) VALUES (98);
                INSERT INTO AFPAI35 (CODEMP, CODFIRMA, ANO, MES, SECAO) VALUES (20, 1, 2026, 5, 'S98');
                INSERT INTO AFPAI02 (CODEMP, CODFIRMA, ANO, MES) VALUES (20, 1, 2026, 5);
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (78, 20, 1, 78, 'RESCISAO', '39053344705');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, TIPOPREV, CATEGORIA, SECAO, CategoriaEsocial) VALUES (20, 1, 2026, 5, 78, 1, 98, 'S98', 101);
                INSERT INTO AFPAI12 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, codTab, VALVENDES) VALUES (20, 1, 2026, 5, 30, 78, 800, 8, 50.00);
                INSERT INTO VALORES (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, TIPOPREV, rescisao, BASEPREV, BASEPREVFUNC, DEDUCAO) VALUES (20, 1, 2026, 5, 30, 78, 1, 'Sim', 3000.00, 2500.00, 200.00)")
        End Using
        Try
            ' The company switches to "20" inside the Try, so the Finally restores it even if the
            ' report throws.
            [Shared].Empresa = "20"
            Dim relatorio As List(Of S5001RelatorioConferencia) = Nothing
            Respondendo(DialogResult.OK, Sub() relatorio = New S5001Business().ListaRelatorioConferencia(New List(Of Integer) From {30}))

            ' Single with a predicate picks the tipo 0 row and allows rows of other types, unlike
            ' Assert.Single.
            Dim linha = relatorio.Single(Function(l) l.tipo = 0)
            ' The base 3000 is BASEPREV, not BASEPREVFUNC 2500; the deduction 150 is DEDUCAO 200
            ' less the 50.00 of chapa 78's AFPAI12 row with codTab 8.
            Assert.Equal({3000D, 150D}, {linha.baseCalculoFolha.Value, linha.deducaoFolha.Value})
        Finally
            [Shared].Empresa = empresa
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM Movimento WHERE ID = 98; DELETE FROM TipoCalculo WHERE ID = 30; DELETE FROM CATEGORIA WHERE CODIGO = 98; DELETE FROM AFPAI35 WHERE CODEMP = 20; DELETE FROM AFPAI02 WHERE CODEMP = 20;
                    DELETE FROM AFPAI09 WHERE CHAPA = 78; DELETE FROM AFPAI07 WHERE CHAPA = 78; DELETE FROM AFPAI12 WHERE CHAPA = 78; DELETE FROM VALORES WHERE CHAPA = 78")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' The S-5001 conference report over a monthly calculation (type 10), for a worker of regime 1 (CLT in his S-2200)
    ''' with two tpValor 11 bases and two tpValor 96 deductions that cancel out: his eSocial base is the tpValor 4 sum and
    ''' his eSocial deduction 0.
    ''' </summary>
    <Fact>
    Public Sub RelatorioConferenciaS5001PeloRegimeDoTrabalhador()
        NovoPrincipal()
        Using folha = New Connection().banco
            folha.Execute("INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo) VALUES (97, 17, 1, 2026, 5, 10, 10);
                INSERT INTO TipoCalculo (ID, Descricao) VALUES (10, 'MENSAL');
                INSERT INTO CATEGORIA (CODIGO) VALUES (97);
                INSERT INTO AFPAI35 (CODEMP, CODFIRMA, ANO, MES, SECAO) VALUES (17, 1, 2026, 5, 'S97');
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (79, 17, 1, 79, 'REGIME', '39053344705');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, TIPOPREV, CATEGORIA, SECAO, CategoriaEsocial) VALUES (17, 1, 2026, 5, 79, 1, 97, 'S97', 101);
                INSERT INTO VALORES (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, TIPOPREV, rescisao, BASEPREV, BASEPREVFUNC, DEDUCAO) VALUES (17, 1, 2026, 5, 10, 79, 1, 'Não', 1500.00, 1500.00, 100.00)")
        End Using
        ' TipoAmbiente comes from [Shared], so the S-2200 and S-5001 rows fall in the environment
        ' the report reads; the two tpValor 96 rows, 50.00 and -50.00, sum to the expected
        ' deduction 0.
        Consulta(Of Integer)("INSERT INTO S2200 (IdESocial, Cpf, matricula, tpRegTrab, excluido, tpAmb) VALUES ('IDS2200R', '39053344705', '79-1', 1, 0, @TipoAmbiente);
            INSERT INTO S5001 (idESocial, Cpf, perApur, excluido, tpAmb) VALUES ('IDS5001R', '39053344705', '2026-05', 0, @TipoAmbiente);
            INSERT INTO S5001IdeEstabLot (IDEsocial, tpInsc, nrInsc, codLotacao) VALUES ('IDS5001R', 1, '12345678000195', 'L1');
            INSERT INTO S5001InfoCategIncid (IDEsocial, matricula, codCateg) VALUES ('IDS5001R', '79-1', 101);
            INSERT INTO S5001InfoBaseCS (IDEsocial, ind13, tpValor, valor, matricula) VALUES ('IDS5001R', 0, 11, 1000.00, '79-1'), ('IDS5001R', 0, 11, 500.00, '79-1'), ('IDS5001R', 0, 4, 1500.00, '79-1'),
                ('IDS5001R', 0, 96, 50.00, '79-1'), ('IDS5001R', 0, 96, -50.00, '79-1')", New With {[Shared].TipoAmbiente})
        Try
            Dim relatorio As List(Of S5001RelatorioConferencia) = Nothing
            Respondendo(DialogResult.OK, Sub() relatorio = New S5001Business().ListaRelatorioConferencia(New List(Of Integer) From {10}))

            Dim linha = Assert.Single(relatorio)
            Assert.Equal({1500D, 0D}, {linha.baseCalculoEsocial.Value, linha.deducaoEsocial.Value})
        Finally
            ' eSocial rows are removed by their fixed ids and payroll rows by chapa 79 or section
            ' S97, on success or failure alike.
            Consulta(Of Integer)("DELETE FROM S2200 WHERE IdESocial = 'IDS2200R'; DELETE FROM S5001 WHERE idESocial = 'IDS5001R'; DELETE FROM S5001IdeEstabLot WHERE IDEsocial = 'IDS5001R';
                DELETE FROM S5001InfoCategIncid WHERE IDEsocial = 'IDS5001R'; DELETE FROM S5001InfoBaseCS WHERE IDEsocial = 'IDS5001R'")
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM Movimento WHERE ID = 97; DELETE FROM TipoCalculo WHERE ID = 10; DELETE FROM CATEGORIA WHERE CODIGO = 97; DELETE FROM AFPAI35 WHERE SECAO = 'S97';
                    DELETE FROM AFPAI09 WHERE CHAPA = 79; DELETE FROM AFPAI07 WHERE CHAPA = 79; DELETE FROM VALORES WHERE CHAPA = 79")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' The Valores window loads the stored group and saves the group and import date, refusing an
    ''' invalid change date.
    ''' </summary>
    <Fact>
    Public Sub TelaDeValoresCarregaESalvaOsParametros()
        NovoPrincipal()
        Dim importacao = New Date(2026, 3, 15)
        Using form = Abrir(New ValroesForm())
            ' The form must open showing group 4 from the stored parameters, so the test expects
            ' that value at the start.
            Assert.Equal("4", CType(Campo(form, "grupoTextBox"), TextBox).Text)
            CType(Campo(form, "grupoTextBox"), TextBox).Text = "3"
            CType(Campo(form, "dataImportacaoTextBox"), TextBox).Text = "15/03/2026"
            ' A change date that is no date is refused with a message, and nothing is saved.
            CType(Campo(form, "dataAlteracaoCheckBox"), CheckBox).Checked = True
            ' 31/02/2026 is not a real date, since February has no 31st, so this save must be
            ' refused.
            CType(Campo(form, "dataAlteracaoTextBox"), TextBox).Text = "31/02/2026"
            Respondendo(DialogResult.OK, Sub() ClicarBotao(form, "salvarBarButtonItem"))
            ' The stored group is still 4 even though the text box now holds "3", which shows the
            ' refused save wrote nothing.
            Assert.Equal(4, New Business.ValorParametroBusiness().Item().grupo)
            ' Unchecking the change date lets the second save pass validation.
            CType(Campo(form, "dataAlteracaoCheckBox"), CheckBox).Checked = False

            Respondendo(DialogResult.OK, Sub() ClicarBotao(form, "salvarBarButtonItem"))
        End Using

        Dim salvo = New Business.ValorParametroBusiness().Item()
        Assert.Equal(3, salvo.grupo)
        ' The text "15/03/2026" is read day first, so CDate of the stored value must equal 15
        ' March 2026.
        Assert.Equal(importacao, CDate(salvo.dataImportacao))
    End Sub

    ''' <summary>
    ''' The change date chosen in its own window is stored in the parameters and also kept in
    ''' memory.
    ''' </summary>
    <Fact>
    Public Sub DataDeAlteracaoSalvaNosParametros()
        NovoPrincipal()
        Using form = Abrir(New AlteracaoInformacaoForm())
            CType(Campo(form, "possuiAlteracaoDataCheckBox"), CheckBox).Checked = True
            CType(Campo(form, "dataAlteracaoDateTimePicker"), DateTimePicker).Value = New Date(2026, 3, 15)

            Respondendo(DialogResult.OK, Sub() ClicarBotao(form, "salvarBarButtonItem"))
        End Using

        Dim salvo = New Business.ValorParametroBusiness().Item()
        Assert.True(salvo.possuiAlteracaoData)
        Assert.Equal(New Date(2026, 3, 15), salvo.dataAlteracao.Value)
        ' Saving also updates [Shared].DataAlteracao, so code reading the in-memory value sees the
        ' new date without reloading the parameters.
        Assert.Equal(New Date(2026, 3, 15), [Shared].DataAlteracao.Value)
    End Sub

End Class
