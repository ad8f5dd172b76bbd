''' <summary>The data rules the jobs rest on, through the program's own data code.</summary>
Public Class DadosTests

    ''' <summary>
    ''' Each test begins with NovoPrincipal: the first call in the run drops the eSocial database
    ''' named in the settings and runs a first start that recreates it, and every call loads a new
    ''' PrincipalForm and fills [Shared].Grupo. The tests do not use the form it returns, only the
    ''' shared state it leaves.
    ''' </summary>
    <Fact>
    Public Sub VersoesXsdSemOBancoCentralDevolvemNothing()
        NovoPrincipal()
        ' The server address is kept so the Finally block can put it back even when the assertion
        ' fails; without that, every later test in the run would keep the changed address.
        Dim servidor = [Shared].WebIp
        ' Moves the shared web address to another host, so the next Get cannot reach the central
        ' database.
        [Shared].WebIp = "127.0.0.2"
        Try
            ' Get must give Nothing here, not an exception and not an empty list, when its server
            ' cannot be reached.
            Assert.Null(New XSDVersaoBusiness().Get())
        Finally
            ' Putting the address back before the last assertion makes the second Get go to the
            ' real server again.
            [Shared].WebIp = servidor
        End Try
        ' With the address restored, the same call returns versions that include the evtTabLotacao
        ' schema. This shows the Nothing above came from the changed address and not from an empty
        ' version table.
        Assert.Contains(New XSDVersaoBusiness().Get(), Function(x) x.Schema = "evtTabLotacao" AndAlso x.Versao = "v_S_01_03_00")
    End Sub

    ''' <summary>
    ''' The first start's synchronization, from behind its support password: the same GUID goes to the central
    ''' MySQL database and to the eSocial database, and both read it back as the latest.
    ''' </summary>
    <Fact>
    Public Sub SincronizacaoGravaOMesmoGuidNosDoisBancos()
        ' This test needs the first start's state, since the synchronization rows it writes sit
        ' beside the ones that start would check.
        NovoPrincipal()
        ' A new GUID for each run, so it cannot match an earlier row, and the Finally block can
        ' delete exactly this run's rows in both databases.
        Dim sincronizacao = Guid.NewGuid()
        ' The one start time goes to both writes, so the two databases get the same record apart
        ' from the store.
        Dim inicio = Date.Now
        Try
            ' The eSocial SQL Server row is written first and the MySQL row second. Both get the
            ' same GUID, start time, local IP, CNPJ and MAC.
            Utils.GravaSincronizacaoBancoEsocialSQLSERVER(sincronizacao, inicio, Nothing, Utils.GetLocalIPAddress(), [Shared].cnpjGravalog, [Shared].mac)
            Utils.GravaSincronizacaoBancoEsocialMysql(sincronizacao, inicio, Nothing, Utils.GetLocalIPAddress(), [Shared].cnpjGravalog, [Shared].mac)
            ' With a row in each store, EnviarPrimeiraVezMysql and EnviarPrimeiraVezSqlServer must
            ' each return 1.
            Assert.Equal(1, Utils.EnviarPrimeiraVezMysql())
            Assert.Equal(1, Utils.EnviarPrimeiraVezSqlServer())
            ' Each store must give this run's GUID as its latest. A GUID left by an earlier run
            ' would make this fail, which is why the cleanup below removes it.
            Assert.Equal(sincronizacao.ToString(), Utils.RetornaGuidMysql())
            Assert.Equal(sincronizacao.ToString(), Utils.RetornaGuidSqlServer())
        Finally
            ' Not left behind: a later start still meets the first synchronization's password.
            Dim apagar = "DELETE FROM sincronizacoesesocialdados WHERE CodigoGuid = @guid"
            ' The MySQL row is removed through its own connection, because Consulta opens only the
            ' eSocial SQL Server database.
            Using mysql = New Connection().bancoMysql
                mysql.Execute(apagar, New With {.guid = sincronizacao.ToString()})
            End Using
            ' Consulta is used here only to run the DELETE on the eSocial database. Dapper's Query
            ' gets no result set from it, so the list it returns is empty and is dropped.
            Consulta(Of Integer)(apagar, New With {.guid = sincronizacao.ToString()})
        End Try
    End Sub

    ''' <summary>An admission read back from its event and receipt keeps the text of its observations.</summary>
    <Fact>
    Public Sub AdmissaoLidaDoXmlGuardaAsObservacoes()
        ' Deserializing goes through the program's data code, which needs the shared connection
        ' settings that NovoPrincipal fills.
        NovoPrincipal()
        ' The same Id is the evtAdmissao attribute and the key the cleanup deletes by, so the two
        ' must stay equal.
        Const id = "ID1123456780001952026051700000000002"
        ' The download element joins the event and its receipt in one document. The one
        ' observation sits under vinculo/infoContrato/observacoes, and that is the value the
        ' assertion reads back.
        Dim xml = "<download><evento><eSocial xmlns=""http://www.esocial.gov.br/schema/evt/evtAdmissao/v_S_01_03_00""><evtAdmissao Id=""" & id & """>" &
            "<ideEvento><indRetif>1</indRetif><tpAmb>2</tpAmb><procEmi>1</procEmi><verProc>1.0</verProc></ideEvento>" &
            "<ideEmpregador><tpInsc>1</tpInsc><nrInsc>12345678</nrInsc></ideEmpregador>" &
            "<trabalhador><cpfTrab>11144477735</cpfTrab><nmTrab>ANA</nmTrab><sexo>F</sexo><racaCor>1</racaCor><grauInstr>07</grauInstr>" &
            "<nascimento><dtNascto>1990-01-01</dtNascto><paisNascto>105</paisNascto><paisNac>105</paisNac></nascimento>" &
            "<endereco><brasil><tpLograd>R</tpLograd><dscLograd>RUA A</dscLograd><nrLograd>1</nrLograd><cep>01001000</cep><codMunic>3550308</codMunic><uf>SP</uf></brasil></endereco></trabalhador>" &
            "<vinculo><matricula>7-1</matricula><tpRegTrab>2</tpRegTrab><tpRegPrev>2</tpRegPrev><cadIni>N</cadIni>" &
            "<infoRegimeTrab><infoEstatutario><tpProv>1</tpProv><dtExercicio>2026-05-01</dtExercicio></infoEstatutario></infoRegimeTrab>" &
            "<infoContrato><codCateg>301</codCateg><observacoes><observacao>CEDIDA PELA PREFEITURA</observacao></observacoes></infoContrato></vinculo>" &
            "</evtAdmissao></eSocial></evento><recibo><eSocial><retornoEvento><recepcao><dhRecepcao>2026-05-02T10:00:00</dhRecepcao><protocoloEnvioLote>1.2.3</protocoloEnvioLote></recepcao>" &
            "<recibo><nrRecibo>1.2.0000000000000000009</nrRecibo></recibo></retornoEvento></eSocial></recibo></download>"
        Try
            Dim admissao As S2200Mapping = Nothing
            ' Respondendo starts a WinForms timer that ticks every 300 ms. Such a timer ticks only
            ' while a dialog's modal loop pumps messages, and each tick sets OK on every open
            ' modal form. A box the deserializer opens is closed as if OK were pressed, so the
            ' test does not hang.
            Respondendo(DialogResult.OK, Sub() admissao = New S2200Business().DeserializeXML(xml))

            ' Assert.Single fails unless there is exactly one observation, and it returns that one
            ' so its text can be compared.
            Assert.Equal("CEDIDA PELA PREFEITURA", Assert.Single(admissao.listaObservacoes).observacao)
        Finally
            ' Deserializing stores rows keyed by the event Id in S2200 and logXML. Deleting both
            ' keeps a rerun from meeting the earlier admission.
            Consulta(Of Integer)("DELETE FROM S2200 WHERE IdESocial = @id; DELETE FROM logXML WHERE id = @id", New With {id})
        End Try
    End Sub

    ''' <summary>
    ''' Two workers dismissed in the month, both paid rubric R300 in the termination calculation (type 30) and each
    ''' repaying a payroll loan of his own (rubric R900): S-2299 lists each with his own amount and loan contract.
    ''' </summary>
    <Fact>
    Public Sub DesligamentoListaARubricaDeCadaTrabalhador()
        ' The payroll fixture below is written straight into the payroll database
        ' (Connection().banco), which is a different store from the eSocial one that Consulta
        ' opens.
        NovoPrincipal()
        Using folha = New Connection().banco
            ' The tables are emptied first, so the two dismissed workers, chapas 31 and 32, are
            ' the only ones in the period. Code 300 maps to R300 and is paid 1500.00 to worker 31
            ' and 900.00 to worker 32. Code 900 maps to R900. AFPAI03 marks it as a payroll loan
            ' with a bank, AFWAI07 gives each worker his contract (C31, C32), and AFPAI20 gives
            ' the amounts 100.00 and 50.00.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09; DELETE FROM AFPAI06; DELETE FROM AFPAI20; DELETE FROM Movimento WHERE ID = 30;
                INSERT INTO AFPAI06 (CODEMP, CODFIRMA, ANO, MES, CODFUN, Regime) VALUES (17, 1, 2026, 5, 5, 1);
                INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo, Pagamento) VALUES (30, 17, 1, 2026, 5, 30, 30, '2026-05-25');
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (30, 17, 1, 2026, 5, 30, 300, 'R300', 1000, 11, '11', 11, 0);
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (31, 17, 1, 31, 'PRIMEIRO', '11144477735'), (32, 17, 1, 32, 'SEGUNDO', '52998224725');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, DTDEMISSAO, CategoriaEsocial, CATEGORIA, TIPMOVTO, NaoGerarEsocial, CGFUNCAO, TIPOPREV) VALUES (17, 1, 2026, 5, 31, 1, '2026-05-20', 101, 1, 1, 0, 5, 1), (17, 1, 2026, 5, 32, 1, '2026-05-20', 101, 1, 1, 0, 5, 1);
                INSERT INTO AFPAI20 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, HVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 30, 31, 300, 30, 1500.00), (17, 1, 2026, 5, 30, 32, 300, 30, 900.00);
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (90, 17, 1, 2026, 5, 30, 900, 'R900', 9253, 0, '00', 9, 0);
                INSERT INTO AFPAI03 (CODEMP, CODFIRMA, ANO, MES, CODVENDES, DESRES, natRubr, eConsignadoBanco) VALUES (17, 1, 2026, 5, 900, 'CONSIGNADO', 9253, '001');
                INSERT INTO AFWAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, CODVENDES, ContratoConsignado) VALUES (17, 1, 2026, 5, 31, 900, 'C31'), (17, 1, 2026, 5, 32, 900, 'C32');
                INSERT INTO AFPAI20 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, HVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 30, 31, 900, 1, 100.00), (17, 1, 2026, 5, 30, 32, 900, 1, 50.00)")
        End Using
        Try
            Dim desligados As List(Of S2299Mapping) = Nothing
            ' ListFolha builds the S-2299 events from the payroll rows inserted above. Any dialog
            ' it opens is answered with OK.
            Respondendo(DialogResult.OK, Sub() desligados = New S2299Business().ListFolha())

            ' For each worker the two Assert.Single calls demand one demonstrative and one
            ' establishment. The items become strings such as R900=100.00 C31, sorted by rubric so
            ' R300 comes first. The invariant culture keeps the decimal point whatever the
            ' machine's culture. An item without descFolha gets no contract suffix.
            Dim verbas = desligados.Select(Function(d) Assert.Single(Assert.Single(d.listaDmDev).listaInfoPerApur_IdeEstabLot).listaDetVerbas.OrderBy(Function(v) v.codRubr).
                Select(Function(v) v.codRubr & "=" & v.vrRubr.Value.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & If(v.descFolha Is Nothing, "", " " & v.descFolha.nrDoc)))
            ' verbas(0) is worker 31 and verbas(1) is worker 32, so the test relies on ListFolha
            ' returning them in that order. Each worker carries only his own amounts and contract,
            ' not the other's.
            Assert.Equal({"R300=1500.00", "R900=100.00 C31"}, verbas(0))
            Assert.Equal({"R300=900.00", "R900=50.00 C32"}, verbas(1))
        Finally
            Using folha = New Connection().banco
                ' The cleanup empties every table the fixture touched, deleting only the fixture's
                ' rows where a table holds other data (Movimento 30, ItemESocial 30 and 90,
                ' AFPAI03 code 900).
                folha.Execute("DELETE FROM AFPAI06; DELETE FROM Movimento WHERE ID = 30; DELETE FROM ItemESocial WHERE ID IN (30, 90); DELETE FROM AFPAI03 WHERE CODVENDES = 900; DELETE FROM AFWAI07; DELETE FROM AFPAI20; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>A trainee whose internship was renewed (two internship records) is listed once for S-2300, with his FGTS option date, and once for S-2306.</summary>
    <Fact>
    Public Sub EstagiarioComEstagioRenovadoEntraNoS2300()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' One worker, chapa 41, of category 901, has two identical TrabalhadorEstagio rows. A
            ' join over those rows could list him twice.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (41, 17, 1, 41, 'ESTAGIARIO', '39053344705');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, CategoriaEsocial, TIPMOVTO, NaoGerarEsocial, TIPOPREV, DTFGTS) VALUES (17, 1, 2026, 5, 41, 2, 901, 1, 0, 1, '2026-05-04');
                INSERT INTO TrabalhadorEstagio (CODEMP, CODFIRMA, CHAPA, NaturezaEst, nivelEst, CNPJEns, CPFSup) VALUES (17, 1, 41, 'O', 1, '12345678000195', '11144477735'), (17, 1, 41, 'O', 1, '12345678000195', '11144477735')")
        End Using
        Try
            Dim trabalhadores As List(Of S2300Mapping) = Nothing
            ' ListFolha reads the payroll fixture for S-2300. OK answers any dialog it raises.
            Respondendo(DialogResult.OK, Sub() trabalhadores = New S2300Business().ListFolha())

            ' Assert.Single fails if the two internship rows produce two S-2300 entries.
            Assert.Equal("39053344705", Assert.Single(trabalhadores).Cpf)
            ' dtOpcFGTS must come from the DTFGTS column inserted above.
            Assert.Equal(New Date(2026, 5, 4), trabalhadores(0).dtOpcFGTS.Value)
            Dim alteracoes As List(Of S2306Mapping) = Nothing
            ' S-2306 reads the same two internship rows. It too must give one entry, and
            ' natEstagio must come from NaturezaEst.
            Respondendo(DialogResult.OK, Sub() alteracoes = New S2306Business().ListFolha())
            Assert.Equal("O", Assert.Single(alteracoes).natEstagio)
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM TrabalhadorEstagio; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' A worker paid rubric R200 twice in one 13th-salary statement (type 20): the year's S-1200 keeps him, with the
    ''' rubric once, at the first amount.
    ''' </summary>
    <Fact>
    Public Sub DecimoTerceiroComRubricaRepetidaNaoEsvaziaOAno()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' Movement 20, of calculation type 20, pays code 200 (mapped to R200) twice to chapa
            ' 51 in AFPAI16: 600.00 first, then 400.00.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (51, 17, 1, 51, 'DECIMO', '11144477735');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, CategoriaEsocial, CATEGORIA, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 51, 2, 101, 1, 1, 0, 1);
                INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo, Pagamento) VALUES (20, 17, 1, 2026, 5, 20, 20, '2026-05-29');
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (20, 17, 1, 2026, 5, 20, 200, 'R200', 5001, 12, '12', 12, 0);
                INSERT INTO AFPAI16 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, HVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 20, 51, 200, 1, 600.00), (17, 1, 2026, 5, 20, 51, 200, 1, 400.00)")
        End Using
        Try
            Dim ano As List(Of S1200Mapping) = Nothing
            ' The annual type-20 search runs over the AFPAI16 rows. Dialogs are answered with OK.
            Respondendo(DialogResult.OK, Sub() ano = New S1200Business().BuscaCalculoAnualTipoCalculo20())

            ' The four Assert.Single calls require one worker, one demonstrative, one
            ' establishment and one remuneration group. A repeated rubric that emptied the year
            ' would fail here first.
            Dim remuneracao = Assert.Single(Assert.Single(Assert.Single(Assert.Single(ano).listaDmDev).listaInfoPerApurIdeEstabLot).listaRemunPerApur)
            ' vrRubr is text in this mapping, written with a comma. One item at 600,00 means the
            ' rubric is kept once, at the first amount: it is neither the 1000,00 sum nor the
            ' second 400,00.
            Assert.Equal("600,00", Assert.Single(remuneracao.listaInfoPerApurItensRemun).vrRubr)
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM AFPAI16; DELETE FROM Movimento WHERE ID = 20; DELETE FROM ItemESocial WHERE ID = 20; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' A servant under a special regime paid rubric R210 (nature 6039) twice in one 13th-salary statement (type 21):
    ''' the year's S-1202 keeps the rubric once, at the first amount.
    ''' </summary>
    <Fact>
    Public Sub DecimoTerceiroDoServidorComRubricaRepetidaNaoEsvaziaOAno()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' The same fixture shape as the type-20 test, for category 301 with TIPOPREV 2 under
            ' movement 21 of type 21. Code 210 is paid 700.00 and then 300.00.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (52, 17, 1, 52, 'SERVIDOR', '52998224725');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, CategoriaEsocial, CATEGORIA, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 52, 2, 301, 1, 1, 0, 2);
                INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo, Pagamento) VALUES (21, 17, 1, 2026, 5, 21, 21, '2026-05-29');
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (21, 17, 1, 2026, 5, 21, 210, 'R210', 6039, 12, '12', 12, 0);
                INSERT INTO AFPAI16 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, HVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 21, 52, 210, 1, 700.00), (17, 1, 2026, 5, 21, 52, 210, 1, 300.00)")
        End Using
        Try
            Dim ano As List(Of S1202Mapping) = Nothing
            ' The annual type-21 search builds S-1202 from AFPAI16.
            Respondendo(DialogResult.OK, Sub() ano = New S1202Business().BuscaCalculoAnualTipoCalculo21())

            ' S-1202's mapping has different list names from S-1200's (listaInfoPerApur, then
            ' listaInfoPerApurRemunPerApur). Each level must still hold exactly one entry.
            Dim remuneracao = Assert.Single(Assert.Single(Assert.Single(Assert.Single(ano).listaDmDev).listaInfoPerApur).listaInfoPerApurRemunPerApur)
            ' Here vrRubr is a nullable decimal, so it is compared as 700D: the first amount, not
            ' 1000 and not 300.
            Assert.Equal(700D, Assert.Single(remuneracao.listaInfoPerApurItensRemun).vrRubr.Value)
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM AFPAI16; DELETE FROM Movimento WHERE ID = 21; DELETE FROM ItemESocial WHERE ID = 21; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Two pension beneficiaries paid rubric R100 in the month: the first, of category 20, leaves it out as when he alone
    ''' is paid it (its FGTS incidence is not 00); the second keeps it, with his income-tax deduction (1015) and no
    ''' gross item to net it against.
    ''' </summary>
    <Fact>
    Public Sub BeneficiosDoMesNaoDependemDeOutroBeneficiario()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' Both beneficiaries have TIPMOVTO 6 and a benefit row. Chapa 61 has CATEGORIA 20 and
            ' chapa 62 has CATEGORIA 1. Movement 11 (type 10) pays code 100 to both, 2000.00 and
            ' 1800.00, and BasesItemIR gives chapa 62 alone a Desconto65 of 150.00 for that
            ' movement. ItemESocial maps only code 1015, and its FGTS incidence is 00.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09; DELETE FROM AFPAI12;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (61, 17, 1, 61, 'PRIMEIRO', '11144477735'), (62, 17, 1, 62, 'SEGUNDO', '52998224725');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, CategoriaEsocial, CATEGORIA, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 61, 2, 101, 20, 6, 0, 2), (17, 1, 2026, 5, 62, 2, 101, 1, 6, 0, 2);
                INSERT INTO TrabalhadorBeneficioPrevidenciario (CODEMP, CODFIRMA, CHAPA, TipoBeneficio, NumeroBeneficio) VALUES (17, 1, 61, '0101', 'B61'), (17, 1, 62, '0101', 'B62');
                INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo, Pagamento) VALUES (11, 17, 1, 2026, 5, 11, 10, '2026-05-29');
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (15, 17, 1, 2026, 5, 10, 1015, 'R1015', 9201, 0, '00', 0, 0);
                INSERT INTO AFPAI12 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, HVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 11, 61, 100, 1, 2000.00), (17, 1, 2026, 5, 11, 62, 100, 1, 1800.00);
                INSERT INTO BasesItemIR (CODEMP, CODFIRMA, ANO, MES, CHAPA, IdMovimento, Desconto65) VALUES (17, 1, 2026, 5, 62, 11, 150.00)")
        End Using
        Try
            Dim beneficios As List(Of S1207Mapping) = Nothing
            ' BuscaCalculoMensal builds the month's S-1207 for every beneficiary at once. That is
            ' why the test checks that one does not change the other.
            Respondendo(DialogResult.OK, Sub() beneficios = New S1207Business().BuscaCalculoMensal())

            ' Items are gathered per CPF as code=amount. A Nothing item list is read as an empty
            ' one, so the empty check below passes whether the list is missing or empty.
            Dim itens = Function(cpf As String) beneficios.Where(Function(b) b.Cpf = cpf).SelectMany(Function(b) b.listaDmDev).SelectMany(Function(d) d.listaInfoPerApur_IdeEstab).
                SelectMany(Function(e) If(e.listaInfoPerApur_ItensRemun, New List(Of S1207InfoPerApur_ItensRemun))).Select(Function(i) i.ideTabRubr & "=" & i.vrRubr.Value.ToString("0.00", Globalization.CultureInfo.InvariantCulture))
            ' The category-20 beneficiary must have no item at all: code 100 is left out for him.
            Assert.Empty(itens("11144477735"))
            ' The other beneficiary keeps code 100 at 1800.00 and gets code 1015 at 150.00, the
            ' Desconto65 amount. The strings are sorted, so 100= comes before 1015=.
            Assert.Equal({"100=1800.00", "1015=150.00"}, itens("52998224725").OrderBy(Function(i) i))
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM BasesItemIR; DELETE FROM AFPAI12; DELETE FROM ItemESocial WHERE ID = 15; DELETE FROM Movimento WHERE ID = 11; DELETE FROM TrabalhadorBeneficioPrevidenciario; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' A pension beneficiary's 13th salary (type 21) with an income-tax deduction (1016) and no gross item to net it
    ''' against: the year's S-1207 keeps both items.
    ''' </summary>
    <Fact>
    Public Sub DecimoTerceiroDoBeneficiarioSemDescontoBrutoMantemOsItens()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' One beneficiary, chapa 63, is paid code 210 at 1200.00 under movement 21 of type 21.
            ' BasesItemIR gives 100.00 for that movement, and ItemESocial maps 210 and 1016.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09; DELETE FROM AFPAI16;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (63, 17, 1, 63, 'PENSIONISTA', '39053344705');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, CategoriaEsocial, CATEGORIA, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 63, 2, 101, 1, 6, 0, 2);
                INSERT INTO TrabalhadorBeneficioPrevidenciario (CODEMP, CODFIRMA, CHAPA, TipoBeneficio, NumeroBeneficio) VALUES (17, 1, 63, '0101', 'B63');
                INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo, Pagamento) VALUES (21, 17, 1, 2026, 5, 21, 21, '2026-05-29');
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (21, 17, 1, 2026, 5, 21, 210, 'R210', 5001, 12, '12', 12, 0), (16, 17, 1, 2026, 5, 21, 1016, 'R1016', 9201, 0, '00', 0, 0);
                INSERT INTO AFPAI16 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, HVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 21, 63, 210, 1, 1200.00);
                INSERT INTO BasesItemIR (CODEMP, CODFIRMA, ANO, MES, CHAPA, IdMovimento, Desconto65) VALUES (17, 1, 2026, 5, 63, 21, 100.00)")
        End Using
        Try
            Dim beneficios As List(Of S1207Mapping) = Nothing
            ' BuscaCalculoAnual builds the year's S-1207 from AFPAI16 and BasesItemIR.
            Respondendo(DialogResult.OK, Sub() beneficios = New S1207Business().BuscaCalculoAnual())

            ' There must be one beneficiary, one demonstrative and one establishment.
            Dim estabelecimento = Assert.Single(Assert.Single(Assert.Single(beneficios).listaDmDev).listaInfoPerApur_IdeEstab)
            ' Both items must be present: 1016 at the 100.00 from BasesItemIR and 210 at 1200.00.
            ' After sorting, 1016= comes before 210=.
            Assert.Equal({"1016=100.00", "210=1200.00"}, estabelecimento.listaInfoPerApur_ItensRemun.Select(Function(i) i.ideTabRubr & "=" & i.vrRubr.Value.ToString("0.00", Globalization.CultureInfo.InvariantCulture)).OrderBy(Function(i) i))
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM BasesItemIR; DELETE FROM AFPAI16; DELETE FROM ItemESocial WHERE ID IN (16, 21); DELETE FROM Movimento WHERE ID = 21; DELETE FROM TrabalhadorBeneficioPrevidenciario; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' A beneficiary whose latest alteration (S-2405), newer than his S-2400, was rejected, and whose name has since
    ''' changed in the payroll: one new alteration is built for him.
    ''' </summary>
    <Fact>
    Public Sub AlteracaoRejeitadaDoBeneficiarioGeraUmaSo()
        ' The eSocial tables are filled through Consulta, which opens the eSocial database. The
        ' payroll side is filled through Connection().banco below.
        NovoPrincipal()
        ' The S2400 row is accepted (IDTipoRetorno 1). The S2405 row for the same CPF is newer and
        ' has IDTipoRetorno 2, and both carry the old name. The anonymous object New With
        ' {[Shared].TipoAmbiente} creates a property named TipoAmbiente, which fills
        ' @TipoAmbiente, so both rows carry the program's current environment.
        Consulta(Of Integer)("DELETE FROM S2400; DELETE FROM S2405;
            INSERT INTO S2400 (idESocial, Cpf, nmBenefic, dataHora, IDTipoRetorno, excluido, tpAmb) VALUES ('ID2400', '39053344705', 'ANTIGO', '2026-05-02 10:00:00', 1, 0, @TipoAmbiente);
            INSERT INTO S2405 (idesocial, Cpf, nmBenefic, dataHora, IDTipoRetorno, excluido, tpAmb) VALUES ('ID2405', '39053344705', 'ANTIGO', '2026-05-03 10:00:00', 2, 0, @TipoAmbiente)", New With {[Shared].TipoAmbiente})
        Using folha = New Connection().banco
            ' The payroll now has the new name for the same CPF, with TIPMOVTO 6.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (71, 17, 1, 71, 'NOVO', '39053344705');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 71, 0, 6, 0, 2)")
        End Using
        Try
            Dim alteracoes As List(Of S2405Mapping) = Nothing
            ' RETORNA_DADOS compares the payroll with the S-2400 and S-2405 rows and returns the
            ' alterations to build.
            Respondendo(DialogResult.OK, Sub() alteracoes = New S2405Business().RETORNA_DADOS())

            ' Exactly one alteration must be built, and it must carry the payroll's name.
            Assert.Equal("NOVO", Assert.Single(alteracoes).nmBenefic)
        Finally
            ' Both databases are cleaned, each through its own connection.
            Consulta(Of Integer)("DELETE FROM S2400; DELETE FROM S2405")
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>An S-2420 whose successor organ is a company (a 14-digit CNPJ) is stored, as the table the first start made allows.</summary>
    <Fact>
    Public Sub S2420GuardaCnpjDoOrgaoSucessor()
        NovoPrincipal()
        ' The table is emptied first, so the Single at the end can only see the row this test
        ' inserts. Clearing at the start also removes a row left by an earlier run, since the test
        ' has no Finally block.
        Consulta(Of Integer)("DELETE FROM S2420")
        ' cnpjOrgaoSuc has 14 digits and novoCPF has 11. The column must take the longer value.
        Dim evento As New S2420Mapping With {.IdESocial = "ID1123456780001952026051700000000001", .Cpf = "11144477735", .cnpjOrgaoSuc = "11222333000144", .novoCPF = "52998224725"}

        Dim gravou As Boolean
        ' Insert reports success as a Boolean. It runs inside Respondendo, so a box it raises is
        ' answered with OK.
        Respondendo(DialogResult.OK, Sub() gravou = New S2420Business().Insert(evento, 4))

        ' The row must be both reported as stored and read back below.
        Assert.True(gravou)
        ' Each row read back becomes a two-element array. Single requires one row, and both
        ' columns must read back exactly as given.
        Assert.Equal({"11222333000144", "52998224725"}, Consulta(Of S2420Mapping)("SELECT cnpjOrgaoSuc, novoCPF FROM S2420").Select(Function(s) {s.cnpjOrgaoSuc, s.novoCPF}).Single())
    End Sub

    ''' <summary>
    ''' An S-5003 in which the first worker has no FGTS base and the second has one: the base is stored and read back
    ''' under the second.
    ''' </summary>
    <Fact>
    Public Sub BaseDoFgtsFicaComSeuTrabalhador()
        ' The XML below is fed straight to the S-5003 filter, so no receipt or download wrapper is
        ' needed.
        NovoPrincipal()
        Const id = "ID1123456780001952026051700000000053"
        ' The lambda builds one infoTrabFGTS block per matricula. An empty base argument gives a
        ' worker with no infoBaseFGTS.
        Dim trabalhador = Function(matricula As String, base As String) "<infoTrabFGTS><matricula>" & matricula & "</matricula><codCateg>101</codCateg>" & base & "</infoTrabFGTS>"
        ' One lotação holds two workers. 1-1 has no base, and 2-1 has remFGTS 1000.00 and dpsFGTS
        ' 80.00.
        Dim xml = "<eSocial xmlns=""http://www.esocial.gov.br/schema/evt/evtBasesFGTS/v_S_01_03_00""><evtBasesFGTS Id=""" & id & """>" &
            "<ideEvento><nrRecArqBase>1.2.3</nrRecArqBase><indApuracao>1</indApuracao><perApur>2026-05</perApur></ideEvento><ideEmpregador><tpInsc>1</tpInsc><nrInsc>12345678</nrInsc></ideEmpregador>" &
            "<ideTrabalhador><cpfTrab>11144477735</cpfTrab></ideTrabalhador><infoFGTS><ideEstab><tpInsc>1</tpInsc><nrInsc>12345678000195</nrInsc><ideLotacao><codLotacao>LOT1</codLotacao><tpLotacao>01</tpLotacao>" &
            trabalhador("1-1", "") & trabalhador("2-1", "<infoBaseFGTS><basePerApur><tpValor>11</tpValor><indIncid>1</indIncid><remFGTS>1000.00</remFGTS><dpsFGTS>80.00</dpsFGTS></basePerApur></infoBaseFGTS>") &
            "</ideLotacao></ideEstab></infoFGTS></evtBasesFGTS></eSocial>"
        Try
            Dim linhas As List(Of S5003MontaGrid) = Nothing
            ' The whole store-and-read sequence runs inside Respondendo, so any dialog from
            ' filtering, storing or reading is answered with OK.
            Respondendo(DialogResult.OK, Sub()
                                             Dim negocio = New S5003Business()
                                             ' FiltraDados builds the S-5003 data from a LogXml
                                             ' with this Id, the XML and return type 1. Insert
                                             ' stores it, and ValoresEsocial below reads it back
                                             ' by the same Id.
                                             negocio.Insert(negocio.FiltraDados(New LogXml With {.id = id, .xml_retorno = xml, .IDTipoRetorno = 1}, New Evento With {.Id = "EV5003", .Nome = "S1200"}))
                                             linhas = negocio.ValoresEsocial(id)
                                         End Sub)

            ' The worker with no base reads back as 0.00, a value and not Nothing, since .Value is
            ' taken. The 1000.00 stays with 2-1. Sorting the strings puts 1-1 first.
            Assert.Equal({"1-1=0.00", "2-1=1000.00"}, linhas.Select(Function(l) l.matricula & "=" & l.remFGTS.Value.ToString("0.00", Globalization.CultureInfo.InvariantCulture)).OrderBy(Function(l) l))
        Finally
            ' S-5003 is stored across five tables, and each one is cleaned by the event Id.
            Consulta(Of Integer)("DELETE FROM S5003 WHERE idESocial = @id; DELETE FROM S5003IdeEstab WHERE idESocial = @id; DELETE FROM S5003IdeLotacao WHERE idESocial = @id;
                DELETE FROM S5003InfoTrabFGTS WHERE idesocial = @id; DELETE FROM S5003BasePerApur WHERE idesocial = @id", New With {id})
        End Try
    End Sub

    ''' <summary>
    ''' Two beneficiaries each paid two codes twice in one payment, the first of category 20 (with code 1790), the second
    ''' of another category (with code 65): each payment keeps every code once.
    ''' </summary>
    <Fact>
    Public Sub CodigosRepetidosDoBeneficioFicamUmaVezCada()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' Each beneficiary is paid two codes twice, with different amounts: chapa 64 (category
            ' 20) gets 1790 at 10.00 and 11.00 and 100 at 2000.00 and 2001.00. Chapa 65 gets 65 at
            ' 20.00 and 21.00 and 100 at 1800.00 and 1801.00. ItemESocial maps 1790 and 65.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09; DELETE FROM AFPAI12;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (64, 17, 1, 64, 'PRIMEIRO', '11144477735'), (65, 17, 1, 65, 'SEGUNDO', '52998224725');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, CategoriaEsocial, CATEGORIA, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 64, 2, 101, 20, 6, 0, 2), (17, 1, 2026, 5, 65, 2, 101, 1, 6, 0, 2);
                INSERT INTO TrabalhadorBeneficioPrevidenciario (CODEMP, CODFIRMA, CHAPA, TipoBeneficio, NumeroBeneficio) VALUES (17, 1, 64, '0101', 'B64'), (17, 1, 65, '0101', 'B65');
                INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo, Pagamento) VALUES (11, 17, 1, 2026, 5, 11, 10, '2026-05-29');
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (17, 17, 1, 2026, 5, 10, 1790, '1790', 1000, 11, '11', 11, 0), (65, 17, 1, 2026, 5, 10, 65, 'R65', 1000, 11, '11', 11, 0);
                INSERT INTO AFPAI12 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, HVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 11, 64, 1790, 1, 10.00), (17, 1, 2026, 5, 11, 64, 1790, 1, 11.00),
                    (17, 1, 2026, 5, 11, 64, 100, 1, 2000.00), (17, 1, 2026, 5, 11, 64, 100, 1, 2001.00), (17, 1, 2026, 5, 11, 65, 65, 1, 20.00), (17, 1, 2026, 5, 11, 65, 65, 1, 21.00),
                    (17, 1, 2026, 5, 11, 65, 100, 1, 1800.00), (17, 1, 2026, 5, 11, 65, 100, 1, 1801.00)")
        End Using
        Try
            Dim beneficios As List(Of S1207Mapping) = Nothing
            ' The same monthly S-1207 search as above, now with repeated codes within one
            ' movement.
            Respondendo(DialogResult.OK, Sub() beneficios = New S1207Business().BuscaCalculoMensal())

            ' Unlike the earlier item lambda, this one has no guard for a Nothing item list, so
            ' such a list would make the test throw instead of fail an assertion.
            Dim codigos = Function(cpf As String) beneficios.Where(Function(b) b.Cpf = cpf).SelectMany(Function(b) b.listaDmDev).SelectMany(Function(d) d.listaInfoPerApur_IdeEstab).
                SelectMany(Function(e) e.listaInfoPerApur_ItensRemun).Select(Function(i) i.ideTabRubr).OrderBy(Function(i) i)
            ' Each code appears once for the category-20 beneficiary. Sorted as text, 100 comes
            ' before 1790.
            Assert.Equal({"100", "1790"}, codigos("11144477735"))
            ' Each code appears once for the other beneficiary, 100 before 65 as text.
            Assert.Equal({"100", "65"}, codigos("52998224725"))
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM AFPAI12; DELETE FROM ItemESocial WHERE ID IN (17, 65); DELETE FROM Movimento WHERE ID = 11; DELETE FROM TrabalhadorBeneficioPrevidenciario; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' A pension beneficiary with two 13th-salary statements (type 21), the first with his advance (1016) and two
    ''' absence items (table code 04): the year's S-1207 lists the advance in the first statement alone.
    ''' </summary>
    <Fact>
    Public Sub AdiantamentoDoDecimoTerceiroFicaNoSeuDemonstrativo()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' Movements 21 and 22 are both of type 21, so the beneficiary has two 13th-salary
            ' statements. The first pays 210 at 1200.00 and the absence codes 401 and 402 (CODTAB
            ' 04) at 10.00 and 20.00. The second pays 210 at 500.00. BasesItemIR gives 100.00 only
            ' for movement 21.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09; DELETE FROM AFPAI16;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (66, 17, 1, 66, 'PENSIONISTA', '39053344705');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, CategoriaEsocial, CATEGORIA, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 66, 2, 101, 1, 6, 0, 2);
                INSERT INTO TrabalhadorBeneficioPrevidenciario (CODEMP, CODFIRMA, CHAPA, TipoBeneficio, NumeroBeneficio) VALUES (17, 1, 66, '0101', 'B66');
                INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo, Pagamento) VALUES (21, 17, 1, 2026, 5, 21, 21, '2026-05-29'), (22, 17, 1, 2026, 5, 22, 21, '2026-05-30');
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (21, 17, 1, 2026, 5, 21, 210, 'R210', 5001, 12, '12', 12, 0),
                    (16, 17, 1, 2026, 5, 21, 1016, 'R1016', 9201, 0, '00', 0, 0), (41, 17, 1, 2026, 5, 21, 401, 'R401', 1000, 12, '12', 12, 0), (42, 17, 1, 2026, 5, 21, 402, 'R402', 1000, 12, '12', 12, 0);
                INSERT INTO AFPAI03 (CODEMP, CODFIRMA, ANO, MES, CODVENDES, CODTAB, DESRES) VALUES (17, 1, 2026, 5, 401, '04', 'FALTA'), (17, 1, 2026, 5, 402, '04', 'FALTA');
                INSERT INTO AFPAI16 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, HVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 21, 66, 210, 1, 1200.00), (17, 1, 2026, 5, 21, 66, 401, 1, 10.00),
                    (17, 1, 2026, 5, 21, 66, 402, 1, 20.00), (17, 1, 2026, 5, 22, 66, 210, 1, 500.00);
                INSERT INTO BasesItemIR (CODEMP, CODFIRMA, ANO, MES, CHAPA, IdMovimento, Desconto65) VALUES (17, 1, 2026, 5, 66, 21, 100.00)")
        End Using
        Try
            Dim beneficios As List(Of S1207Mapping) = Nothing
            ' The year's S-1207 must split the items between the two demonstratives.
            Respondendo(DialogResult.OK, Sub() beneficios = New S1207Business().BuscaCalculoAnual())

            ' Demonstratives are ordered by ideDmDev. Each one is reduced to its sorted items,
            ' joined with spaces.
            Dim demonstrativos = Assert.Single(beneficios).listaDmDev.OrderBy(Function(d) d.ideDmDev).Select(Function(d) String.Join(" ", Assert.Single(d.listaInfoPerApur_IdeEstab).listaInfoPerApur_ItensRemun.
                Select(Function(i) i.ideTabRubr & "=" & i.vrRubr.Value.ToString("0.00", Globalization.CultureInfo.InvariantCulture)).OrderBy(Function(i) i)))
            ' The advance 1016=100.00 appears with the first statement's three items and is absent
            ' from the second, which keeps only 210=500.00.
            Assert.Equal({"1016=100.00 210=1200.00 401=10.00 402=20.00", "210=500.00"}, demonstrativos)
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM BasesItemIR; DELETE FROM AFPAI16; DELETE FROM AFPAI03 WHERE CODVENDES IN (401, 402); DELETE FROM ItemESocial WHERE ID IN (16, 21, 41, 42); DELETE FROM Movimento WHERE ID IN (21, 22); DELETE FROM TrabalhadorBeneficioPrevidenciario; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' A beneficiary whose accepted alteration (S-2405), newer than his S-2400, renamed his dependant as the payroll now
    ''' has her, a dependant with a disability (the beneficiary has none): no alteration is built.
    ''' </summary>
    <Fact>
    Public Sub AlteracaoAceitaEABaseDosDependentes()
        NovoPrincipal()
        ' The template takes the table prefix as {0} and the dependant's name as {1}. For example,
        ' String.Format with S2400 and FILHO inserts into S2400Dependentes with idEsocial IDS2400,
        ' which is the Id of the S2400 row below.
        Dim dependente = "INSERT INTO {0}Dependentes (idEsocial, tpDep, nmDep, dtNascto, cpfDep, sexoDep, depIRRF, incFisMen, IDDependente, cpf) VALUES ('ID{0}', '03', '{1}', '2010-01-01', '52998224725', 'F', 'S', 'S', 1, '39053344705');"
        ' The S2400 row and the newer S2405 row are both accepted, with incFisMen N for the
        ' beneficiary. The S-2400 dependant is named FILHO and the S-2405 dependant is named
        ' FILHA.
        Consulta(Of Integer)("DELETE FROM S2400; DELETE FROM S2405; DELETE FROM S2400Dependentes; DELETE FROM S2405Dependentes;
            INSERT INTO S2400 (idESocial, Cpf, nmBenefic, incFisMen, dataHora, IDTipoRetorno, excluido, tpAmb) VALUES ('IDS2400', '39053344705', 'MAE', 'N', '2026-05-02 10:00:00', 1, 0, @TipoAmbiente);
            INSERT INTO S2405 (idesocial, Cpf, nmBenefic, incFisMen, dataHora, IDTipoRetorno, excluido, tpAmb) VALUES ('IDS2405', '39053344705', 'MAE', 'N', '2026-05-03 10:00:00', 1, 0, @TipoAmbiente);" &
            String.Format(dependente, "S2400", "FILHO") & String.Format(dependente, "S2405", "FILHA"), New With {[Shared].TipoAmbiente})
        Using folha = New Connection().banco
            ' The payroll's one dependant matches the S-2405 data: FILHA, with the same CPF, birth
            ' date and sex, a disability (DEPDEFFIS S) and an IRRF dependant.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09; DELETE FROM AFPAI08;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (72, 17, 1, 72, 'MAE', '39053344705');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 72, 0, 6, 0, 2);
                INSERT INTO AFPAI08 (CODEMP, CODFIRMA, ANO, MES, CHAPA, CODIGO, NomDep, CPF, DTNASC, SEXO, TipoDependente, DEPDEFFIS, DEPENIR) VALUES (17, 1, 2026, 5, 72, 1, 'FILHA', '52998224725', '2010-01-01', 'F', 3, 'S', 'S')")
        End Using
        Try
            Dim alteracoes As List(Of S2405Mapping) = Nothing
            ' RETORNA_DADOS must compare the payroll with the latest accepted alteration, not with
            ' the older S-2400.
            Respondendo(DialogResult.OK, Sub() alteracoes = New S2405Business().RETORNA_DADOS())

            ' The payroll matches the accepted alteration, so nothing may be built.
            Assert.Empty(alteracoes)
        Finally
            Consulta(Of Integer)("DELETE FROM S2400; DELETE FROM S2405; DELETE FROM S2400Dependentes; DELETE FROM S2405Dependentes")
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM AFPAI08; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Rubric R100 under a CP suspension process and an IRRF suspension process, each process with its own suspension:
    ''' S-1010 lists each process with its own suspension code.
    ''' </summary>
    <Fact>
    Public Sub RubricaLevaASuspensaoDeCadaProcesso()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' No delete runs before these inserts. Processes 5 and 6 are tied to the rubric with
            ' IDAFPAI03 100, process 5 with INCIDENCIA 2 and process 6 with INCIDENCIA 1, and they
            ' carry suspension codes 1 and 2.
            folha.Execute("INSERT INTO ItemProcesso (ID, CODEMP, CODFIRMA, IDPROCESSO, IDAFPAI03, INCIDENCIA, EXTDECISAO) VALUES (7, 17, 1, 5, 100, 2, '1'), (8, 17, 1, 6, 100, 1, '1');
                INSERT INTO PROCESSO (ID, codemp, codfirma, TipoProcesso, NumeroProcesso) VALUES (5, 17, 1, 1, '00000000000000000005'), (6, 17, 1, 1, '00000000000000000006');
                INSERT INTO PROCESSOSUSPENSAO (IDProcesso, codemp, codfirma, CodigoSuspensao) VALUES (5, 17, 1, '1'), (6, 17, 1, '2')")
        End Using
        Try
            Dim rubricas As List(Of S1010Mapping) = Nothing
            ' ListFolha builds S-1010 from the payroll rubrics and their processes.
            Respondendo(DialogResult.OK, Sub() rubricas = New S1010Business().ListFolha())

            ' Single fails if R100 is missing or appears more than once.
            Dim rubrica = rubricas.Single(Function(r) r.CodRubr = "R100")
            ' The CP list must hold only code 1, from process 5 (incidence 2). The IRRF list must
            ' hold only code 2, from process 6 (incidence 1). A join that mixed the suspensions
            ' would put both codes in both lists.
            Assert.Equal({"1"}, rubrica.listaideProcessoCP.Select(Function(p) p.codSusp))
            Assert.Equal({"2"}, rubrica.listaideProcessoIRRF.Select(Function(p) p.codSusp))
        Finally
            Using folha = New Connection().banco
                ' All three process tables are emptied whole, not only the rows inserted above.
                folha.Execute("DELETE FROM ItemProcesso; DELETE FROM PROCESSO; DELETE FROM PROCESSOSUSPENSAO")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' A union leader whose union has a 14-digit CNPJ and an elected official (category 304) paid for the office: S-2300
    ''' gives the union registration type 1 (CNPJ) and the official his office's data.
    ''' </summary>
    <Fact>
    Public Sub DirigenteSindicalEMandatoEletivoNoS2300()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' Chapa 43 (category 401) belongs to union 9, whose CNPJ has 14 digits. Chapa 44
            ' (category 304, TIPOPREV 2) has a LOTACAOAGP row with indRemunCargo 1.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (43, 17, 1, 43, 'DIRIGENTE', '39053344705'), (44, 17, 1, 44, 'VEREADOR', '52998224725');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, CategoriaEsocial, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 43, 2, 401, 1, 0, 1), (17, 1, 2026, 5, 44, 2, 304, 1, 0, 2);
                INSERT INTO CadSindicato (Codigo, CNPJ) VALUES (9, '12345678000195');
                INSERT INTO TrabalhadorSindicato (CODEMP, CODFIRMA, CHAPA, IDCADSINDICATO, DATAFILIACAO) VALUES (17, 1, 43, 9, '2020-01-01');
                INSERT INTO LOTACAOAGP (id, CODEMP, CODFIRMA, CHAPA, TPREGISTRO, indRemunCargo) VALUES (44, 17, 1, 44, 1, 1)")
        End Using
        Try
            Dim trabalhadores As List(Of S2300Mapping) = Nothing
            ' ListFolha builds S-2300 for both workers in one call.
            Respondendo(DialogResult.OK, Sub() trabalhadores = New S2300Business().ListFolha())

            ' The union's 14-digit CNPJ must give registration type 1.
            Assert.Equal(1, trabalhadores.Single(Function(t) t.Cpf = "39053344705").tpInsc_infoDirigenteSindical)
            Dim vereador = trabalhadores.Single(Function(t) t.Cpf = "52998224725")
            ' indRemunCargo 1 must become S, and tpRegPrev must come from TIPOPREV 2. CStr makes
            ' both values strings, so they fit in one array.
            Assert.Equal({"S", "2"}, {vereador.indRemunCargo_infoMandElet, CStr(vereador.tpRegPrev_infoMandElet)})
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM LOTACAOAGP WHERE id = 44; DELETE FROM TrabalhadorSindicato; DELETE FROM CadSindicato WHERE Codigo = 9; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' A beneficiary whose first benefit number was deleted and replaced, paid in a 13th-salary calculation (type 20):
    ''' the month's S-1207 pays him under the current number, with his item.
    ''' </summary>
    <Fact>
    Public Sub PagamentoDoBeneficioIgnoraONumeroExcluido()
        NovoPrincipal()
        Using folha = New Connection().banco
            ' The beneficiary has two benefit rows. B63A is marked DELETADO 1 and B63B has
            ' DELETADO NULL. Movement 12 is of type 20 and pays code 100 at 1000.00.
            folha.Execute("DELETE FROM AFPAI07; DELETE FROM AFPAI09; DELETE FROM AFPAI16;
                INSERT INTO AFPAI09 (ID, CODEMP, CODFIRMA, CHAPA, NOME, cpf) VALUES (63, 17, 1, 63, 'APOSENTADO', '11144477735');
                INSERT INTO AFPAI07 (CODEMP, CODFIRMA, ANO, MES, CHAPA, ATIVID, CategoriaEsocial, CATEGORIA, TIPMOVTO, NaoGerarEsocial, TIPOPREV) VALUES (17, 1, 2026, 5, 63, 2, 101, 1, 6, 0, 2);
                INSERT INTO TrabalhadorBeneficioPrevidenciario (CODEMP, CODFIRMA, CHAPA, TipoBeneficio, NumeroBeneficio, DELETADO) VALUES (17, 1, 63, '0101', 'B63A', 1), (17, 1, 63, '0101', 'B63B', NULL);
                INSERT INTO Movimento (ID, CodEmp, CodFirma, ANO, Mes, MOVTO, IDTipoCalculo, Pagamento) VALUES (12, 17, 1, 2026, 5, 12, 20, '2026-05-29');
                INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (16, 17, 1, 2026, 5, 20, 100, 'R100', 1000, 11, '11', 11, 0);
                INSERT INTO AFPAI16 (CODEMP, CODFIRMA, ANO, MES, MOVTO, CHAPA, CODVENDES, HVENDES, VALVENDES) VALUES (17, 1, 2026, 5, 12, 63, 100, 1, 1000.00)")
        End Using
        Try
            Dim beneficios As List(Of S1207Mapping) = Nothing
            ' BuscaCalculoMensal is the search tested here, with the payment in a type-20
            ' movement.
            Respondendo(DialogResult.OK, Sub() beneficios = New S1207Business().BuscaCalculoMensal())

            ' One beneficiary with one payment: the deleted number must not produce a second one.
            Dim pagamento = Assert.Single(Assert.Single(beneficios).listaDmDev)
            ' The payment must carry the number that is not deleted.
            Assert.Equal("B63B", pagamento.nrBeneficio)
            ' The item must survive under the current number, not only the number itself.
            Assert.Equal("100", Assert.Single(Assert.Single(pagamento.listaInfoPerApur_IdeEstab).listaInfoPerApur_ItensRemun).ideTabRubr)
        Finally
            Using folha = New Connection().banco
                folha.Execute("DELETE FROM AFPAI16; DELETE FROM ItemESocial WHERE ID = 16; DELETE FROM Movimento WHERE ID = 12; DELETE FROM TrabalhadorBeneficioPrevidenciario; DELETE FROM AFPAI07; DELETE FROM AFPAI09")
            End Using
        End Try
    End Sub

    ''' <summary>An income-tax totalizer (S-5002) imported from its file is stored as accepted, with its user and machine.</summary>
    <Fact>
    Public Sub TotalizadorDoIrImportadoFicaAceito()
        NovoPrincipal()
        Const id = "ID1123456780001952026053100000000005"
        ' Only the event is given, with no receipt wrapper. The import receives the event type,
        ' S5002, as a separate argument.
        Dim xml = "<eSocial xmlns=""http://www.esocial.gov.br/schema/evt/evtIrrfBenef/v_S_01_03_00""><evtIrrfBenef Id=""" & id & """>" &
            "<ideEvento><nrRecArqBase>1.2.0000000000000000005</nrRecArqBase><perApur>2026-05</perApur></ideEvento>" &
            "<ideEmpregador><tpInsc>1</tpInsc><nrInsc>12345678</nrInsc></ideEmpregador>" &
            "<ideTrabalhador><cpfBenef>11144477735</cpfBenef></ideTrabalhador></evtIrrfBenef></eSocial>"
        Try
            ' The Call keyword is needed here: VB does not accept a statement that starts with
            ' New, even when the line only calls a method on the new object.
            Respondendo(DialogResult.OK, Sub() Call New ImportaXmlBusiness().DeserializeXML(xml, "S5002"))

            ' The anonymous object yields the names id and MachineName, which fill @id and
            ' @MachineName. Exactly one row must be accepted, with the CPF, this machine's name
            ' and a user.
            Assert.Equal(1, Consulta(Of Integer)("SELECT COUNT(*) FROM S5002 WHERE idESocial = @id AND idTipoRetorno = 1 AND Cpf = '11144477735' AND Maquina = @MachineName AND Usuario IS NOT NULL",
                New With {id, Environment.MachineName}).Single())
        Finally
            ' Removing the imported row lets a rerun count it once again.
            Consulta(Of Integer)("DELETE FROM S5002 WHERE idESocial = @id", New With {id})
        End Try
    End Sub

    ''' <summary>
    ''' Rubric R100 receipted twice for one start date, the second send with an IRRF suspension process: the period's
    ''' S-1010 does not offer it again, and its accepted sends carry the process.
    ''' </summary>
    <Fact>
    Public Sub RubricaRecebidaDuasVezesNaoVoltaComoInclusao()
        NovoPrincipal()
        ' R100 has two accepted sends with the same iniValid and different receipts, the second
        ' one later. Only the second one, IDR100B, has an IRRF process with suspension code 2.
        Consulta(Of Integer)("DELETE FROM S1010; DELETE FROM S1010ideProcessoIRRF;
            INSERT INTO S1010 (IdESocial, codRubr, ideTabRubr, dscRubr, iniValid, numeroRecibo, idTipoRetorno, dataHora, tpAmb) VALUES
                ('IDR100A', 'R100', '100', 'SALARIO', '2026-01', '1.1.1', 1, '2026-01-10 10:00:00', @TipoAmbiente), ('IDR100B', 'R100', '100', 'SALARIO', '2026-01', '1.1.2', 1, '2026-02-10 10:00:00', @TipoAmbiente);
            INSERT INTO S1010ideProcessoIRRF (IDEsocial, nrProc, codSusp) VALUES ('IDR100B', '00000000000000000006', '2')", New With {[Shared].TipoAmbiente})
        Try
            Dim rubricas As List(Of S1010Mapping) = Nothing
            ' RETORNA_DADOS must see R100 as already receipted and must not offer it as a new
            ' inclusion.
            Respondendo(DialogResult.OK, Sub() rubricas = New S1010Business().RETORNA_DADOS())
            Assert.DoesNotContain(rubricas, Function(r) r.CodRubr = "R100")

            ' ListESocialSucesso lists the accepted sends.
            Respondendo(DialogResult.OK, Sub() rubricas = New S1010Business().ListESocialSucesso())
            ' The second send must carry exactly its one IRRF process with code 2. Single also
            ' fails if IDR100B is listed twice.
            Assert.Equal("2", Assert.Single(rubricas.Single(Function(r) r.IdESocial = "IDR100B").listaideProcessoIRRF).codSusp)
        Finally
            ' S1010 and its process table are emptied whole.
            Consulta(Of Integer)("DELETE FROM S1010; DELETE FROM S1010ideProcessoIRRF")
        End Try
    End Sub

End Class
