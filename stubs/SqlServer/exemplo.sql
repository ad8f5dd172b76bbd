-- Sample payroll company for the start and the tests (stands in for what the payroll program keeps):
-- company 17, firm 1, period 2026-05, a valid CNPJ, restricted-production environment (Ambiente 1),
-- eSocial version S-1.3. Safe to run again.
DELETE FROM InformacaoEmpregador;
INSERT INTO InformacaoEmpregador (Ambiente, versaoEsocial, CNPJEmpregador, ClassificacaoTributaria, NaturezaJuridica, Cooperativa, Construtora, Desoneracao, Contato, parcelaUnica13, gera13Ano, gera13AnoAdiantamento, geraApenas13Salario) VALUES (1, N'Versão S-1.3', '12345678000195', '99', '2062', '0', '0', '0', '1', 0, 0, 0, 0);
DELETE FROM ResponsavelInformacoesEletronica;
INSERT INTO ResponsavelInformacoesEletronica (Codigo, NomeResponsavel, CPF, DDD, Telefone, Email) VALUES (1, 'RESPONSAVEL TESTE', '12345678909', '11', '30000000', 'responsavel@example.com');
DELETE FROM AFPAI02 WHERE CODEMP = 17 AND CODFIRMA = 1 AND ANO = 2026 AND MES = 5;
INSERT INTO AFPAI02 (CODEMP, CODFIRMA, ANO, MES, NOMFIRMA, CGC, codEstabelecimento, ATECONPR, FAP, ALIQSAT, CIDADE, uf, LotacaoTributaria, CodFpas) VALUES (17, 1, 2026, 5, 'EMPRESA TESTE LTDA', '12345678000195', '1', '6201501', 1.0000, 2.0000, 'SAO PAULO', 'SP', '01', 515);
DELETE FROM AFPAI03 WHERE CODEMP = 17 AND CODFIRMA = 1 AND ANO = 2026 AND MES = 5;
INSERT INTO AFPAI03 (CODEMP, CODFIRMA, ANO, MES, CODVENDES, DESRES, Natureza, TetoConstitucional) VALUES (17, 1, 2026, 5, 100, 'SALARIO', 0, 0);
DELETE FROM ItemESocial WHERE CodEmp = 17 AND CodFirma = 1 AND Ano = 2026 AND Mes = 5;
INSERT INTO ItemESocial (ID, CodEmp, CodFirma, Ano, Mes, IDTipoCalculo, CodVendes, CodRubr, NatRubr, CodIncCP, CodIncFGTS, CodIncIRRF, codIncPisPasep) VALUES (1, 17, 1, 2026, 5, 10, 100, 'R100', 1000, 11, '11', 11, 0);
DELETE FROM BRAZAO;
INSERT INTO BRAZAO (BRAZAO) VALUES (NULL);
