Partial Public Class SysTabela

    ''' <summary>
    ''' Returns the T-SQL that seeds [dbo].[RelatoriosErrosDescricoes] as one string. Each row pairs
    ''' an event code and field tag with the hint shown for that field. Nothing here opens a
    ''' connection or runs the script, so the caller decides where and when it is executed.
    ''' </summary>
    Public Function InsereDadosRelatoriosErrosDescricoes() As String
        ' stg holds one literal spanning many lines, so the line breaks and blank lines inside the
        ' quotes become part of the script, and each statement ends with a semicolon. Every value,
        ' including ID and the two flags, is an N-prefixed string, and SQL Server converts it to
        ' the column type on insert. For ID, which VerificaTabela checks as int, N'1' becomes 1.
        ' The pair of evento and tagErro is not unique: S2200 has tpInsc at IDs 61, 64, 86, 97 and
        ' 113, with three different hints among them. Every row whose hint is NULL carries N'0' in
        ' the last column.
        Dim stg As String

        ' Rows 1 to 165 use positional VALUES with no column list, so they rely on the table's
        ' declared column order. Row 166 is the only one that names its columns (ID, evento,
        ' tagErro, descricaoTagErro, Deletado, ativo), and the other rows supply their six values
        ' in that same order. Adding, dropping or reordering a column breaks every positional row
        ' at once; new rows with an explicit column list are not affected.
        stg = "INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'1', N'S2200', N'cpfTrab', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo CPF.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'2', N'S2200', N'nmTrab', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo NOME.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'3', N'S2200', N'sexo', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo SEXO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'4', N'S2200', N'racaCor', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo RAÇA/COR.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'5', N'S2200', N'estCiv', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo ESTADO CIVIL.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'6', N'S2200', N'grauInstr', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo GRAU DE INSTRUÇÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'7', N'S2200', N'nmSoc', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo NOME SOCIAL(TRAVESTI OU TRANSEXUAL).', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'8', N'S2200', N'dtNascto', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo DT NASCIMENTO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'9', N'S2200', N'paisNascto', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo PAÍS DE NASCIMENTO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'10', N'S2200', N'paisNac', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo NACIONALIDADE.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'11', N'S2200', N'tpLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo TIPO DE LOGRADOURO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'12', N'S2200', N'dscLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo ENDEREÇO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'13', N'S2200', N'nrLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo NÚMERO ou escreva S/N.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'14', N'S2200', N'complemento', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo COMPLEMENTO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'15', N'S2200', N'bairro', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo BAIRRO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'16', N'S2200', N'cep', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo CEP.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'17', N'S2200', N'codMunic', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo CIDADE.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'18', N'S2200', N'uf', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo ESTADO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'19', N'S2200', N'paisResid', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'20', N'S2200', N'dscLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo ENDEREÇO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'21', N'S2200', N'nrLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo NÚMERO ou escreva S/N.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'22', N'S2200', N'complemento', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo COMPLEMENTO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'23', N'S2200', N'bairro', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo BAIRRO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'24', N'S2200', N'nmCid', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'25', N'S2200', N'codPostal', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'26', N'S2200', N'tmpResid', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'27', N'S2200', N'condIng', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'28', N'S2200', N'defFisica', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo PORTADOR DE DEFICIÊNCIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'29', N'S2200', N'defVisual', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo TIPO DE DEFICIÊNCIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'30', N'S2200', N'defAuditiva', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo TIPO DE DEFICIÊNCIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'31', N'S2200', N'defMental', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo TIPO DE DEFICIÊNCIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'32', N'S2200', N'defIntelectual', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo TIPO DE DEFICIÊNCIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'33', N'S2200', N'reabReadap', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo TIPO DE DEFICIÊNCIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'34', N'S2200', N'infoCota', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo TIPO DE DEFICIÊNCIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'35', N'S2200', N'observacao', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo OBSERVAÇÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'36', N'S2200', N'tpDep', N'Cadastro de Dependentes: preencha o campo TIPO DE DEPENDENTE.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'37', N'S2200', N'nmDep', N'Cadastro de Dependentes: preencha o campo NOME.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'38', N'S2200', N'dtNascto', N'Cadastro de Dependentes: preencha o campo DATA NASCIMENTO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'39', N'S2200', N'cpfDep', N'Cadastro de Dependentes: preencha o campo CPF.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'40', N'S2200', N'sexoDep', N'Cadastro de Dependentes: preencha o campo SEXO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'41', N'S2200', N'depIRRF', N'Cadastro de Dependentes: preencha o campo IMPOSTO DE RENDA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'42', N'S2200', N'depSF', N'Cadastro de Dependentes: preencha o campo SALÁRIO-FAMÍLIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'43', N'S2200', N'incTrab', N'Cadastro de Dependentes: preencha o campo DEFICIENTE.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'44', N'S2200', N'fonePrinc', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo TELEFONE RESIDENCIAL.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'45', N'S2200', N'emailPrinc', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo E-MAIL.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'46', N'S2200', N'matricula', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo MATRÍCULA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'47', N'S2200', N'tpRegTrab', N'Cadastro de Cargos e Funções > aba TCE-SP: preencha o campo TIPO DE CARGO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'48', N'S2200', N'tpRegPrev', N'Cadastro de Trabalhadores > aba Dados Contratuais: preencha o campo REGIME PREVIDENCIÁRIO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'49', N'S2200', N'cadIni', N'Cadastro de Trabalhadores: preencha o campo DATA DE ADMISSÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'50', N'S2200', N'dtAdm', N'Cadastro de Trabalhadores: preencha o campo DATA DE ADMISSÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'51', N'S2200', N'tpAdmissao', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Celetista: preencha o campo TIPO DE ADMISSÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'52', N'S2200', N'indAdmissao', N'Cadastro de Trabalhadores > botão Dados Cadastrais: preencha o campo INDICATIVO DE ADMISSÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'53', N'S2200', N'nrProcTrab', N'Cadastro de Trabalhadores > botão Dados Cadastrais: preencha o campo PROCESSO JUDICIAL.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'54', N'S2200', N'tpRegJor', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Celetista: preencha o campo REGIME DE JORNADA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'55', N'S2200', N'natAtividade', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Celetista: preencha o campo NATUREZA DA ATIVIDADE.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'56', N'S2200', N'dtBase', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'57', N'S2200', N'cnpjSindCategProf', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Filiação Sindical do Trabalhador: preencha o campo SINDICATO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'58', N'S2200', N'dtOpcFGTS', N'Cadastro de Trabalhadores > aba Integrações > SEFIP: preencha o campo DATA OPÇÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'59', N'S2200', N'hipLeg', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Duração do Contrato > aba Trabalho Temporário: preencha o campo HIPÓTESE LEGAL.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'60', N'S2200', N'justContr', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Duração do Contrato: preencha o campo DESCRIÇÃO DO FATO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'61', N'S2200', N'tpInsc', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Trabalhador > aba Duração do Contrato > aba Trabalho Temporário > botão Trabalhador Substituído: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'62', N'S2200', N'nrInsc', N'Cadastro da Entidade: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'63', N'S2200', N'cpfTrabSubst', N'Cadastro de Trabalhadores: preencha o campo CPF.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'64', N'S2200', N'tpInsc', N'Cadastro de Firma: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'65', N'S2200', N'nrInsc', N'Cadastro da Entidade: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'66', N'S2200', N'tpProv', N'Lotação/Histórico de Lotação: preencha o campo EXERCÍCIO ATIVIDADE.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'67', N'S2200', N'dtExercicio', N'Lotação/Histórico de Lotação: preencha o campo DT. EXERCÍCIO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'68', N'S2200', N'tpPlanRP', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Estatutário: preencha o campo SEGREGAÇÃO DA MASSA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'69', N'S2200', N'indTetoRGPS', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'70', N'S2200', N'indAbonoPerm', N'Cadastro de Trabalhadores > aba Dados Contratuais: preencha o campo CONTRIBUI PREVIDÊNCIA IGUAL 04.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'71', N'S2200', N'dtIniAbono', N'Cadastro de Trabalhadores > aba Dados Contratuais: preencha o campo DT. INÍCIO ABONO DE PERMANÊNCIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'72', N'S2200', N'nmCargo', N'Cadastro de Cargos e Funções: preencha o campo DESCRIÇÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'73', N'S2200', N'CBOCargo', N'Cadastro de Cargos e Funções > aba Geral: preencha o campo CBO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'74', N'S2200', N'dtIngrCargo', N'Lotação/Histórico de Lotação: preencha o campo DT LOTAÇÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'75', N'S2200', N'nmFuncao', N'Cadastro de Cargos e Funções: preencha o campo DESCRIÇÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'76', N'S2200', N'CBOFuncao', N'Cadastro de Cargos e Funções > aba Geral: preencha o campo CBO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'77', N'S2200', N'acumCargo', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'78', N'S2200', N'codCateg', N'Cadastro de Trabalhadores > aba Integrações > aba eSocial: preencha o campo CATEGORIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'79', N'S2200', N'vrSalFx', N'Cadastro de Cargos e Funções > aba Geral: preencha o campo FAIXA SALARIAL.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'80', N'S2200', N'undSalFixo', N'Cadastro de Trabalhadores > aba Dados Contratuais: preencha o campo UNIDADE PAGAMENTO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'81', N'S2200', N'dscSalVar', N'Cadastro de Trabalhadores > aba Dados Contratuais: preencha o campo UNIDADE PAGAMENTO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'82', N'S2200', N'tpContr', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Duração do Contrato: preencha o campo TIPO DE CONTRATO (TRCT).', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'83', N'S2200', N'dtTerm', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Trabalhador > aba Duração do Contrato > aba Prazo Determinado: preencha o campo DATA DO TÉRMINO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'84', N'S2200', N'clauAssec', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Trabalhador > aba Duração do Contrato: preencha o campo CLÁUSULA ASSECURATÓRIA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'85', N'S2200', N'objDet', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Duração do Contrato: preencha o campo DESCRIÇÃO DO FATO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'86', N'S2200', N'tpInsc', N'Cadastro da Entidade: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'87', N'S2200', N'nrInsc', N'Cadastro da Entidade: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'88', N'S2200', N'descComp', N'Jornada de Trabalho: preencha o campo DESCRIÇÃO DO TIPO DE JORNADA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'89', N'S2200', N'qtdHrsSem', N'Cadastro de Trabalhadores > aba Dados Contratuais: preencha o campo CARGA HORÁRIA SEMANAL.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'90', N'S2200', N'tpJornada', N'Jornada de Trabalho: preencha o TIPO DE JORNADA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'91', N'S2200', N'tmpParc', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Duração do Contrato: aba Trabalho Parcial: preencha o campo TIPO DE TEMPO PARCIAL.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'92', N'S2200', N'horNoturno', N'Jornada de Trabalho: preencha o campo JORNADA SEMANAL POSSUI HORÁRIO NOTURNO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'93', N'S2200', N'dscJorn', N'Jornada de Trabalho: preencha o campo DESCRIÇÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'94', N'S2200', N'nrProcJud', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'95', N'S2200', N'observacao', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'96', N'S2200', N'codTreiCap', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'97', N'S2200', N'tpInsc', N'Cadastro da Entidade: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'98', N'S2200', N'nrInsc', N'Cadastro da Entidade: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'99', N'S2200', N'matricAnt', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'100', N'S2200', N'dtTransf', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'101', N'S2200', N'observacao', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'102', N'S2200', N'cpfSubstituido', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'103', N'S2200', N'matricAnt', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'104', N'S2200', N'dtTransf', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'105', N'S2200', N'cpfAnt', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'106', N'S2200', N'matricAnt', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'107', N'S2200', N'dtAltCPF', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'108', N'S2200', N'observacao', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo OBSERVAÇÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'109', N'S2200', N'dtIniAfast', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'110', N'S2200', N'codMotAfast', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'111', N'S2200', N'dtDeslig', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'112', N'S2200', N'dtIniCessao', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'113', N'S2200', N'tpInsc', N'Cadastro da Entidade: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'114', N'S2200', N'nrInsc', N'Cadastro da Entidade: preencha o campo CNPJ.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'115', N'S2400', N'nrLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo NÚMERO ou escreva S/N.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'116', N'S2400', N'dscLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo ENDEREÇO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'117', N'S2400', N'cpfBenef', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'118', N'S2400', N'nmBenefic', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'119', N'S2400', N'dtNascto', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo DT NASCIMENTO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'120', N'S2400', N'dtInicio', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'121', N'S2400', N'sexo', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo SEXO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'122', N'S2400', N'racaCor', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo RAÇA/COR.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'123', N'S2400', N'estCiv', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'124', N'S2400', N'incFisMen', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'125', N'S2400', N'dtIncFisMen', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'126', N'S2400', N'tpLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo TIPO DE LOGRADOURO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'127', N'S2400', N'dscLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo ENDEREÇO.', N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'128', N'S2400', N'nrLograd', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo NÚMERO ou escreva S/N.', N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'129', N'S2400', N'complemento', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'130', N'S2400', N'bairro', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'131', N'S2400', N'cep', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo CEP.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'132', N'S2400', N'codMunic', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'133', N'S2400', N'uf', N'Cadastro de Trabalhadores > aba Dados Pessoais: preencha o campo ESTADO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'134', N'S2400', N'tpDep', N'Cadastro de Dependentes: preencha o campo TIPO DE DEPENDENTE.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'135', N'S2400', N'nmDep', N'Cadastro de Dependentes: preencha o campo NOME.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'136', N'S2400', N'dtNascto', N'Cadastro de Dependentes: preencha o campo DATA NASCIMENTO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'137', N'S2400', N'cpfDep', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'138', N'S2400', N'sexoDep', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'139', N'S2400', N'depIRRF', N'Cadastro de Dependentes: preencha o campo IMPOSTO DE RENDA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'140', N'S2400', N'incFisMen', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'141', N'S2410', N'cpfBenef', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'142', N'S2410', N'matricula', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Benefício Previdenciário: preencha o campo MATRÍCULA DE ORIGEM.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'143', N'S2410', N'cnpjOrigem', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Benefício Previdenciário: preencha o campo CNPJ DE ORIGEM.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'144', N'S2410', N'cadIni', N'Cadastro de Trabalhadores: preencha o campo DATA DE ADMISSÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'145', N'S2410', N'indSitBenef', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'146', N'S2410', N'nrBeneficio', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Benefício Previdenciário: preencha o campo Nº DO BENEFÍCIO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'147', N'S2410', N'dtIniBeneficio', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'148', N'S2410', N'dtPublic', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'149', N'S2410', N'tpBeneficio', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Benefício Previdenciário: preencha o campo TIPO DE BENEFÍCIO PREVIDENCIÁRIO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'150', N'S2410', N'tpPlanRP', N'Cadastro de Trabalhadores > botão Dados Cadastrais > aba Estatutário: preencha o campo SEGREGAÇÃO DA MASSA.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'151', N'S2410', N'dsc', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'152', N'S2410', N'indDecJud', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'153', N'S2410', N'tpPenMorte', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Benefício Previdenciário: preencha o campo TIPO DE PENSÃO POR MORTE.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'154', N'S2410', N'cpfInst', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Benefício Previdenciário: preencha o campo CPF DO INSTITUIDOR.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'155', N'S2410', N'dtInst', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'156', N'S2410', N'cnpjOrgaoAnt', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'157', N'S2410', N'nrBeneficioAnt', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'158', N'S2410', N'dtTransf', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'159', N'S2410', N'observacao', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'160', N'S2410', N'cpfAnt', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'161', N'S2410', N'nrBeneficioAnt', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'162', N'S2410', N'dtAltCPF', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'163', N'S2410', N'observacao', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'164', N'S2410', N'dtTermBeneficio', NULL, N'0', N'0');

INSERT INTO [dbo].[RelatoriosErrosDescricoes]  VALUES (N'165', N'S2410', N'mtvTermino', N'Cadastro de Trabalhadores > botão Dados Cadastrais > Admissão - Benefício Previdenciário: preencha o campo MOTIVO CESSAÇÃO.', N'0', N'1');

INSERT INTO [dbo].[RelatoriosErrosDescricoes] ([ID], [evento], [tagErro], [descricaoTagErro], [Deletado], [ativo]) VALUES (N'166', N'S1210', N'cpfDep', N'Cadastro de Dependentes > Cpf em Branco', N'0', N'1');
"

        ' The returned text is the complete script. The function takes no inputs and reads no
        ' state, so every call yields the same string.
        Return stg

    End Function


End Class
