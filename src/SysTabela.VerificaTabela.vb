Imports BraleLio.BwClass.Extensoes
Imports BraleLio.BwClass.MySQL
Imports BraleLio.Funcoes
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class SysTabela

    ''' <summary>
    ''' For each table the program uses, this creates the table through CriarTabela when ContaTabela
    ''' reports 0, or else checks its columns through VerificaCriarColuna, and then runs
    ''' VerificaRegistro. It runs twice on the first start and again at each version change, so any
    ''' step added here has to leave a database that is already current unchanged, as the key drop
    ''' further down does.
    ''' </summary>
    Function VerificaTabela()

        ' One Try covers every table. The first exception stops the checks of all tables after it,
        ' so the order of the blocks decides which tables still get updated when one of them
        ' fails.
        Try
            ' nomeTabela is set at the top of each block and read by ContaTabela, CriarTabela and
            ' every column call in that block. A block that forgets to set it works on the
            ' previous block's table.
            Dim nomeTabela As String = ""
            ' Only a count of 0 leads to creation. Any other count is treated as an existing
            ' table.
            Dim qtd As Integer = 0
            ' resp takes each column call's result and is overwritten by the next call. The one
            ' result that drives a follow-up step, ideDmDev in S1207InfoPerApurItensRemun, is kept
            ' in its own variable.
            Dim resp As Integer = 0
            '^^^^^^^^^^^^^^^^^^iNICIO^^^^^^^^^^^^^^^^^^
            'LOG XML
            nomeTabela = "LogXml"
            ' Columns are checked only in the Else branch. A table created in this run gets only
            ' the columns CriarTabela defines. A column listed in an Else branch but missing from
            ' that definition appears at the next run, once the table exists, which is why the first
            ' start runs this check twice.
            qtd = ContaTabela(nomeTabela)
            ' ContaTabela and CriarTabela receive only the table name. The definition of a missing
            ' LogXml therefore comes entirely from CriarTabela, and none of the ten column calls
            ' below runs on that path. On a database that already has LogXml, the branch runs the
            ' ten checks in the order listed, each against the same nomeTabela.
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' Thirty-six characters fit a GUID in text form: 32 hex digits and 4 hyphens.
                resp = VerificaCriarColuna("id", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' The xml type makes SQL Server reject text that is not well-formed XML when it is
                ' stored.
                resp = VerificaCriarColuna("xml_envio", "xml", "(max)", 0, True, False, False, nomeTabela)
                ' xml_retorno repeats the definition of xml_envio. The size is passed as text. For
                ' these two xml columns it is '(max)' with its own parentheses, while the event
                ' tables further down pass 'max' without them for mensagemProcessamento, so
                ' VerificaCriarColuna receives both spellings.
                resp = VerificaCriarColuna("xml_retorno", "xml", "(max)", 0, True, False, False, nomeTabela)
                ' evento is varchar rather than nvarchar. It and id are the only LogXml columns
                ' that pass False as the fifth argument; the other eight pass True. An event code
                ' in the form used elsewhere in this module, such as S2200, takes five of its
                ' twenty characters.
                resp = VerificaCriarColuna("evento", "varchar", "20", 0, False, False, False, nomeTabela)
                ' datetime takes no length, so its size is an empty string. Across this method the
                ' fourth argument stays 0 for every type except decimal, where it carries the
                ' number of digits after the point.
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                ' usuario and maquina are nvarchar of 255 here. The same two columns are checked
                ' at the same size on S1000 and on every table with the longer S2190 header, so a
                ' value that fits one of those tables fits the others.
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' IDTipoAmbiente and idTipoRetorno store plain integers. TiposAmbientes and
                ' tiposRetorno are checked further down, but no step in this method ties these
                ' columns to those tables. Nothing here makes a stored number match one of their
                ' rows.
                resp = VerificaCriarColuna("IDTipoAmbiente", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("idTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                ' protocolo closes the LogXml list. Its 50 characters match the protocolo size
                ' checked on every S1000-style and S2190-style table below, so a value stored on
                ' an event row also fits here.
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
            End If

            'Verificação de tabelas fixas

            'Operacao tabela
            nomeTabela = "Operacao"
            ' The five tables from Operacao to nomeEventosEsocial get only their ID column
            ' checked. Any other column they have reaches an existing database only through
            ' CriarTabela's definition, which runs only when the table is missing.
            qtd = ContaTabela(nomeTabela)
            ' Operacao opens the fixed tables. Their IDs are text of up to 40 characters, so SQL
            ' Server orders and compares them as strings. A numeric ID stored here sorts as text,
            ' with '10' before '9'.
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("ID", "varchar", "40", 0, False, False, False, nomeTabela)
            End If

            'tipo ambiente
            nomeTabela = "TiposAmbientes"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("ID", "varchar", "40", 0, False, False, False, nomeTabela)
            End If

            'tipos de retorno
            nomeTabela = "tiposRetorno"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("ID", "varchar", "40", 0, False, False, False, nomeTabela)
            End If

            'tiposArquivosEsocial
            nomeTabela = "tiposArquivosEsocial"
            qtd = ContaTabela(nomeTabela)
            ' ContaTabela runs again with the new name before anything else in the block. The
            ' count left from the previous table is overwritten before it can decide anything for
            ' tiposArquivosEsocial.
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else

                resp = VerificaCriarColuna("ID", "varchar", "40", 0, False, False, False, nomeTabela)
            End If

            'nomeEventosEsocial
            nomeTabela = "nomeEventosEsocial"
            ' VerificaRegistro later inserts into nomeEventosEsocial. That insert names Codigo,
            ' Evento, Descricao, Tipo and Grupo, and none of them is checked here. On an existing
            ' database those columns must already be present from the definition CriarTabela gave
            ' the table, or the insert fails inside VerificaRegistro's own handler.
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("ID", "varchar", "40", 0, False, False, False, nomeTabela)
            End If


            '--------------------tabelas treinamento-----------------------
            nomeTabela = "ValoresParametros"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' ValoresParametros has one int key, passed with False as the fifth argument. Its
                ' bit flags and date columns all pass True.
                resp = VerificaCriarColuna("ID", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("possuiLiquido", "bit", "", 0, True, False, False, nomeTabela)
                ' dataimportacao uses date, as does dataAlteracao, so only the calendar day is
                ' kept. A value with a time of day loses that part when stored, unlike a datetime
                ' column such as dataHora.
                resp = VerificaCriarColuna("dataimportacao", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("possuiAlteracaoData", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataAlteracao", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("possuiAlteracaoData", "bit", "", 0, True, False, False, nomeTabela)
                ' geraPeriodoAquisitivoInicial and geraPeriodoAquisitivoFinal are bit columns, so
                ' each holds 0, 1 or NULL. SQL Server turns any nonzero number written to a bit
                ' column into 1.
                resp = VerificaCriarColuna("geraPeriodoAquisitivoInicial", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("geraPeriodoAquisitivoFinal", "bit", "", 0, True, False, False, nomeTabela)
            End If

            'LimpezaBaseEsocial
            nomeTabela = "LimpezaBaseEsocial"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("ID", "int", "", 0, False, False, False, nomeTabela)
            End If

            'erros descricoes
            nomeTabela = "RelatoriosErrosDescricoes"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' The seed script gives every ID here as text, such as N'1'. With ID checked as
                ' int, SQL Server converts each string to its number on insert, so N'166' is
                ' stored as 166. An ID string that is not a number would make its INSERT fail.
                resp = VerificaCriarColuna("ID", "int", "", 0, False, False, False, nomeTabela)
                ' ComparaDadosRelatoriosErrosDescricoes runs only when the table already existed.
                ' In the run that creates the table it is skipped until the next run.
                ComparaDadosRelatoriosErrosDescricoes()
            End If

            'tabela de sincronizações e-social
            nomeTabela = "SincronizacoesEsocialDados"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' SincronizacoesEsocialDados passes False as the fifth argument for its first
                ' eleven columns, ID through DataHora. Only Cnpj and mac, at the end of the block,
                ' pass True.
                resp = VerificaCriarColuna("ID", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("Empresa", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("Firma", "int", "", 0, False, False, False, nomeTabela)
                ' Forty characters leave room beyond the 36 of a hyphenated GUID, for example the
                ' 38 of a GUID wrapped in braces.
                resp = VerificaCriarColuna("CodigoGuid", "nvarchar", "40", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("Usuario", "nvarchar", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("Maquina", "nvarchar", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("VersaoEsocial", "nvarchar", "", 0, False, False, False, nomeTabela)
                ' tpAmb here is an int, like the tpAmb columns of the event tables. An environment
                ' code on a sync row therefore compares with the one on an event row without any
                ' conversion.
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IpLocal", "nvarchar", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IpInternet", "nvarchar", "", 0, False, False, False, nomeTabela)
                ' DataHora is datetime with False as the fifth argument. The dataHora columns of
                ' LogXml and the event tables pass True.
                resp = VerificaCriarColuna("DataHora", "datetime", "", 0, False, False, False, nomeTabela)
                ' Fourteen characters hold a CNPJ as digits only. The punctuated form takes 18, so
                ' values must be stored without dots, slash and dash. The same applies to the
                ' other CNPJ and nrInsc columns sized 14 in this method.
                resp = VerificaCriarColuna("Cnpj", "nvarchar", "14", 0, True, False, False, nomeTabela)
                ' mac closes the block. Its 255 characters leave ample room for a hardware address
                ' in any common text form.
                resp = VerificaCriarColuna("mac", "nvarchar", "255", 0, True, False, False, nomeTabela)
            End If

            'DeparaMatricula
            nomeTabela = "DeparaMatriculas"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' All three checked columns of DeparaMatriculas pass False as the fifth argument,
                ' the same flag used for the ID columns of most tables in this method.
                resp = VerificaCriarColuna("ID", "int", "", 0, False, False, False, nomeTabela)
                ' IDMatriculaAnterior is text up to 255 characters while IDMatriculaBW is int, so
                ' a previous registration number with letters or leading zeros is kept exactly as
                ' written.
                resp = VerificaCriarColuna("IDMatriculaAnterior", "nvarchar", "255", 0, False, False, False, nomeTabela)
                ' IDMatriculaBW is int, so it takes whole numbers up to 2,147,483,647. When the
                ' two columns are compared, SQL Server converts the text side to int, and that
                ' conversion fails for any IDMatriculaAnterior value that is not a number.
                resp = VerificaCriarColuna("IDMatriculaBW", "int", "", 0, False, False, False, nomeTabela)
            End If

            ' S-1000
            nomeTabela = "S1000"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' In S1000 and the other header tables down to S1070, IDesocial is the only column
                ' passed with True as the sixth argument. Child tables such as S1010ideProcessoCP
                ' pass False there.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                ' The columns from protocolo to versaoEsocial repeat in S1005, S1010, S1020 and
                ' S1070. A change made to one of them here does not reach the others.
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                ' mensagemProcessamento is nvarchar(max), which holds text up to about 2 GB. A
                ' processing message of any practical length is stored whole, with no truncation.
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("alterado", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                ' dataHora uses datetime, which keeps the time of day in steps of roughly three
                ' milliseconds. The date columns in later tables keep only the day.
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("idTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                ' numeroRecibo allows 255 characters. The S2190-style tables also carry nrRecibo,
                ' limited to 23, so a receipt number longer than 23 characters fits only
                ' numeroRecibo.
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                ' Seven characters are the length of a year and month written as four digits, a
                ' dash and two digits. The same holds for fimValid.
                resp = VerificaCriarColuna("iniValid", "nvarchar", "7", 0, False, False, False, nomeTabela)
                ' fimValid passes True as the fifth argument and iniValid passes False. Every
                ' S1000-style table keeps the same split.
                resp = VerificaCriarColuna("fimValid", "nvarchar", "7", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                ' verProc is sized 20 in S1000, S1005, S1010, S1020 and S1070. The S2190-style
                ' tables and S3000 check it at 255.
                resp = VerificaCriarColuna("verProc", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("CNPJ", "nvarchar", "14", 0, True, False, False, nomeTabela)
                ' classTrib is two characters of text, not a number, so a code with a leading zero
                ' keeps it. An int column would drop that zero.
                resp = VerificaCriarColuna("classTrib", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indCoop", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indConstr", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indDesFolha", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indOptRegEletron", "int", "", 0, True, False, False, nomeTabela)
                ' cnpjEFR uses the same 14-character text as CNPJ just above, so either value can
                ' be copied to the other without change.
                resp = VerificaCriarColuna("cnpjEFR", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("natJurid", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indEntEd", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indEtt", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRegEtt", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmCtt", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' cpfCtt allows 255 characters, far more than the 11 of the Cpf columns on the
                ' event tables. A CPF with its punctuation fits here but not there.
                resp = VerificaCriarColuna("cpfCtt", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("email", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("foneFixo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("foneCel", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrSiafi", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("ideEFR", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmEnte", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("uf", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' In S1000, uf is text of 255, while the address columns of the S2200 family keep
                ' uf at 2. codMunic is int, so a municipality code stored here loses any leading
                ' zero and compares as a number.
                resp = VerificaCriarColuna("codMunic", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indRPPS", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("subteto", "int", "", 0, True, False, False, nomeTabela)
                ' A size of 14 with 2 in the fourth argument gives decimal(14,2): fourteen digits
                ' in all, two after the point. The largest value is 999999999999.99, and
                ' 1000000000000 overflows. The S2399 block spells the same pair as decimal(14,2)
                ' when it calls AlterarTabelaNulo for vrAlim.
                resp = VerificaCriarColuna("vrSubteto", "decimal", "14", 2, True, False, False, nomeTabela)
                ' indSitPJ is the last S1000 column checked. A column that CriarTabela adds after
                ' it needs its own call here to reach a database where S1000 already exists.
                resp = VerificaCriarColuna("indSitPJ", "int", "", 0, True, False, False, nomeTabela)
            End If

            ' S-1005
            nomeTabela = "S1005"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S1005 repeats the S1000 header, IDesocial through CNPJ, with identical
                ' arguments. It then adds its own columns from cnaePrep on.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("alterado", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("idTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("iniValid", "nvarchar", "7", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("fimValid", "nvarchar", "7", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("CNPJ", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cnaePrep", "int", "", 0, True, False, False, nomeTabela)
                ' aliqRat is int, so it stores whole numbers only. fap and aliqRatAjust, just
                ' below, are the S1005 columns that keep fractional digits.
                resp = VerificaCriarColuna("aliqRat", "int", "", 0, True, False, False, nomeTabela)
                ' decimal(18,4) keeps fourteen digits before the point and four after. A factor
                ' such as 1.2345 is stored exactly, and a fifth decimal place is rounded away on
                ' insert.
                resp = VerificaCriarColuna("fap", "decimal", "18", 4, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("aliqRatAjust", "decimal", "18", 4, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpProc", "int", "", 0, True, False, False, nomeTabela)
                ' nrProc allows 21 characters, one more than nrProcJudApr and nrProcJudPCD below.
                ' A 21-character process number fits here but not in those two columns.
                resp = VerificaCriarColuna("nrProc", "nvarchar", "21", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codSusp", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpCaepf", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indSubstPatrObra", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("regPt", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("contApr", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcJudApr", "nvarchar", "20", 0, True, False, False, nomeTabela)
                ' contEntEd holds a single character. Any indicator longer than one character is
                ' rejected on insert.
                resp = VerificaCriarColuna("contEntEd", "nvarchar", "1", 0, True, False, False, nomeTabela)
                ' nrInsc in S1005 is sized 15, one more than the 14 of the nrInsc columns on the
                ' event tables. A 15-character value stored here would not fit those columns.
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "15", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("contPCD", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcJudPCD", "nvarchar", "20", 0, True, False, False, nomeTabela)
                ' nomeFirma is the last S1005 column checked. Like every column here, it is added
                ' to an existing S1005 only if this call names it.
                resp = VerificaCriarColuna("nomeFirma", "nvarchar", "255", 0, True, False, False, nomeTabela)
            End If

            ' S-1010
            nomeTabela = "S1010"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S1010 takes the same header as S1000 but stops at versaoEsocial, without CNPJ.
                ' S1020 and S1070 do the same.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("alterado", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("idTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("iniValid", "nvarchar", "7", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("fimValid", "nvarchar", "7", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' codRubr passes False as the fifth argument, like IDesocial and iniValid. Every
                ' other S1010 column passes True.
                resp = VerificaCriarColuna("codRubr", "nvarchar", "30", 0, False, False, False, nomeTabela)
                ' ideTabRubr is text of at most eight characters. A longer table identifier is
                ' rejected on insert.
                resp = VerificaCriarColuna("ideTabRubr", "nvarchar", "8", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscRubr", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("natRubr", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpRubr", "int", "", 0, True, False, False, nomeTabela)
                ' codIncCP, codIncIRRF, codIncFGTS and codIncSIND are two-character text, so codes
                ' keep any leading zero. The same holds for codIncCPRP and codIncPisPasep further
                ' down.
                resp = VerificaCriarColuna("codIncCP", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codIncIRRF", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codIncFGTS", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codIncSIND", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpProcCP", "int", "", 0, True, False, False, nomeTabela)
                ' nrProcCP, nrProcIRRF, nrProcFGTS and nrProcSIND are all text of 21 characters,
                ' the same size as nrProc in the three S1010ideProcesso tables. A process number
                ' moves between them without truncation.
                resp = VerificaCriarColuna("nrProcCP", "nvarchar", "21", 0, True, False, False, nomeTabela)
                ' extDecisaoCP and codSuspCP are int, so both store numbers. The codSusp columns
                ' of the S1010ideProcesso tables below store text.
                resp = VerificaCriarColuna("extDecisaoCP", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codSuspCP", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcIRRF", "nvarchar", "21", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codSuspIRRF", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcFGTS", "nvarchar", "21", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcSIND", "nvarchar", "21", 0, True, False, False, nomeTabela)
                ' tetoRemun is two-character text, like the codInc columns around it.
                resp = VerificaCriarColuna("tetoRemun", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codIncCPRP", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codIncPisPasep", "nvarchar", "2", 0, True, False, False, nomeTabela)
            End If


            'S1010ideProcessoCP
            nomeTabela = "S1010ideProcessoCP"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' The three S1010ideProcesso tables carry IDesocial with the same nvarchar 36 as
                ' S1010, but without the True sixth argument used on S1010 itself.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' S1010ideProcessoCP keeps tpProc and extDecisao as int and nrProc as text of 21.
                ' These match tpProcCP, extDecisaoCP and nrProcCP on S1010.
                resp = VerificaCriarColuna("tpProc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProc", "nvarchar", "21", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("extDecisao", "int", "", 0, True, False, False, nomeTabela)
                ' codSusp here is text of up to 14 characters, while S1010 itself checks codSuspCP
                ' as int. A suspension code copied from S1010 arrives here as its text form.
                resp = VerificaCriarColuna("codSusp", "nvarchar", "14", 0, True, False, False, nomeTabela)

            End If

            'S1010ideProcessoFGTS
            nomeTabela = "S1010ideProcessoFGTS"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' S1010ideProcessoFGTS gets only IDesocial and nrProc checked. Any other column it
                ' has comes from CriarTabela alone.
                resp = VerificaCriarColuna("nrProc", "nvarchar", "21", 0, True, False, False, nomeTabela)
            End If

            'S1010ideProcessoIRRF
            nomeTabela = "S1010ideProcessoIRRF"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProc", "nvarchar", "21", 0, True, False, False, nomeTabela)
                ' codSusp in S1010ideProcessoIRRF allows 21 characters, while the same column in
                ' S1010ideProcessoCP allows 14.
                resp = VerificaCriarColuna("codSusp", "nvarchar", "21", 0, True, False, False, nomeTabela)
            End If


            ' S-1020
            nomeTabela = "S1020"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S1020 carries the same header arguments as S1010, from IDesocial through
                ' versaoEsocial. Its own columns begin at codLotacao.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("alterado", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("idTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("iniValid", "nvarchar", "7", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("fimValid", "nvarchar", "7", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' codLotacao passes False as the fifth argument, like IDesocial and iniValid, and
                ' its 30 characters match codLotacao in S2299InfoPerApurIdeEstabLot.
                resp = VerificaCriarColuna("codLotacao", "nvarchar", "30", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpLotacao", "nvarchar", "2", 0, True, False, False, nomeTabela)
                ' fpas is int, so the value is stored as a number and any leading zero is not
                ' kept.
                resp = VerificaCriarColuna("fpas", "int", "", 0, True, False, False, nomeTabela)
                ' codTercs, codTercsSusp and codTerc are four-character text, so a four-digit code
                ' with leading zeros keeps them. An int column would drop them.
                resp = VerificaCriarColuna("codTercs", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codTercsSusp", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codTerc", "nvarchar", "4", 0, True, False, False, nomeTabela)
                ' nrProcJud is limited to 20 characters in S1020, as it is in S2200, S2298 and
                ' S2299.
                resp = VerificaCriarColuna("nrProcJud", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codSusp", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInscContrat", "int", "", 0, True, False, False, nomeTabela)
                ' nrInscContrat and neInscProp each pair with an int type column, tpInscContrat
                ' and tpInscProp, and take text of 14 characters.
                resp = VerificaCriarColuna("nrInscContrat", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInscProp", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("neInscProp", "nvarchar", "14", 0, True, False, False, nomeTabela)
            End If

            ' S-1070
            nomeTabela = "S1070"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S1070 repeats the S1020 header. Its own part begins with tpProc and nrProc.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("alterado", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("idTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("iniValid", "nvarchar", "7", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("fimValid", "nvarchar", "7", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' tpProc and nrProc pass False as the fifth argument here. In S1005 and the
                ' S1010ideProcesso tables, columns of the same names pass True.
                resp = VerificaCriarColuna("tpProc", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProc", "nvarchar", "21", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("indAutoria", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indMatProc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' ufVara holds two characters and sits with the int columns codMunic and idVara,
                ' so only the state is stored as text.
                resp = VerificaCriarColuna("ufVara", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codMunic", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("idVara", "int", "", 0, True, False, False, nomeTabela)
            End If

            ' S-1070
            nomeTabela = "S1070InfoSusp"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S1070InfoSusp checks IDesocial, tpProc, nrProc and codSusp with False as the
                ' fifth argument, the same as S1070 for tpProc and nrProc.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpProc", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProc", "nvarchar", "21", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("codSusp", "nvarchar", "14", 0, False, False, False, nomeTabela)
                ' indSusp is the only S1070InfoSusp column that passes True as the fifth argument.
                resp = VerificaCriarColuna("indSusp", "nvarchar", "2", 0, True, False, False, nomeTabela)
                ' dtDecisao is date and passes False as the fifth argument, unlike the date
                ' columns of the event tables, which pass True.
                resp = VerificaCriarColuna("dtDecisao", "date", "", 0, False, False, False, nomeTabela)
                ' indDeposito is a single character and passes False, like every other
                ' S1070InfoSusp column except indSusp.
                resp = VerificaCriarColuna("indDeposito", "nvarchar", "1", 0, False, False, False, nomeTabela)
            End If

            ' S-1200
            nomeTabela = "S1200"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' Of the S1200 family, only the header gets tpAmb checked. The tables from
                ' S1200Dmdev to S1200RemunPerApur check only IDesocial, plus dtPgto on S1200Dmdev,
                ' so their other columns come from CriarTabela alone.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "20", 0, True, False, False, nomeTabela)
            End If

            'S1200Dmdev
            nomeTabela = "S1200Dmdev"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' dtPgto is the one column beyond IDesocial that the DmDev tables of S1200, S1202
                ' and S1207 get checked.
                resp = VerificaCriarColuna("dtPgto", "date", "", 0, True, False, False, nomeTabela)
            End If

            'S1200IdePeriodo
            nomeTabela = "S1200IdePeriodo"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200InfoInterm
            nomeTabela = "S1200InfoInterm"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200InfoPerAntIdeAdc
            nomeTabela = "S1200InfoPerAntIdeAdc"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200InfoPerAntIdeEstabLot
            nomeTabela = "S1200InfoPerAntIdeEstabLot"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200InfoperAntItensRemun
            nomeTabela = "S1200InfoperAntItensRemun"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200InfoPerApurIdeEstabLot
            nomeTabela = "S1200InfoPerApurIdeEstabLot"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200InfoPerApurItensRemun
            nomeTabela = "S1200InfoPerApurItensRemun"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200ProcJudTrab
            nomeTabela = "S1200ProcJudTrab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200RemunOutrEmpr
            nomeTabela = "S1200RemunOutrEmpr"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200RemunPerAnt
            nomeTabela = "S1200RemunPerAnt"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1200RemunPerApur
            nomeTabela = "S1200RemunPerApur"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-1202
            nomeTabela = "S1202"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' The S1202, S1207, S1210, S1260 and S1280 families follow the S1200 pattern. Only
                ' IDesocial is checked, so any other column added later must also get its own call
                ' here to reach databases where the table already exists.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1202DmDev
            nomeTabela = "S1202DmDev"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtPgto", "date", "", 0, True, False, False, nomeTabela)
            End If

            'S1202evtRmnRPPS
            nomeTabela = "S1202evtRmnRPPS"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1202InfoPerAntIdeEstab
            nomeTabela = "S1202InfoPerAntIdeEstab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1202InfoPerAntIdePeriodo
            nomeTabela = "S1202InfoPerAntIdePeriodo"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1202InfoPerAntItensRenum
            nomeTabela = "S1202InfoPerAntItensRenum"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1202InfoPerAntRemunPerAnt
            nomeTabela = "S1202InfoPerAntRemunPerAnt"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1202InfoPerApurItensRemun
            nomeTabela = "S1202InfoPerApurItensRemun"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1202InfoPerApurRenumPerApur
            nomeTabela = "S1202InfoPerApurRenumPerApur"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1202InfoPerIdeEstab
            nomeTabela = "S1202InfoPerIdeEstab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-1207
            nomeTabela = "S1207"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1207DmDev
            nomeTabela = "S1207DmDev"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtPgto", "date", "", 0, True, False, False, nomeTabela)
            End If

            'S1207InfoPerAntIdeEstab
            nomeTabela = "S1207InfoPerAntIdeEstab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1207InfoPerAntIdePeriodo
            nomeTabela = "S1207InfoPerAntIdePeriodo"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1207InfoPerAntItensRemun
            nomeTabela = "S1207InfoPerAntItensRemun"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1207InfoPerApurIdeEstab
            nomeTabela = "S1207InfoPerApurIdeEstab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1207InfoPerApurItensRemun
            nomeTabela = "S1207InfoPerApurItensRemun"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)

                ' IDTrabalhador is checked before ideDmDev, so it is added even when the ideDmDev
                ' step below changes the table.
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)

                ' This result is kept apart from resp because it decides the next step.
                ' AlterarTabelaNulo runs only when the call returns 1.
                Dim respAlterarNulo As Integer = VerificaCriarColuna("ideDmDev", "int", "", 0, True, False, False, nomeTabela)
                If respAlterarNulo = 1 Then
                    ' When the check above reports 1, the column is altered with nvarchar(255) as
                    ' its type, not the int named in that check.
                    AlterarTabelaNulo(nomeTabela, "ideDmDev", "nvarchar(255)")
                End If


            End If

            'S1210
            nomeTabela = "S1210"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1210InfoPgto
            nomeTabela = "S1210InfoPgto"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1210InfoIRCR
            nomeTabela = "S1210InfoIRCR"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1210DedDepen
            nomeTabela = "S1210DedDepen"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1210penAlim
            nomeTabela = "S1210penAlim"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1210PlanSaude
            nomeTabela = "S1210PlanSaude"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1260
            nomeTabela = "S1260"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1260IdeAdquir
            nomeTabela = "S1260IdeAdquir"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1260InfoProcJud
            nomeTabela = "S1260InfoProcJud"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1260Nfs
            nomeTabela = "S1260Nfs"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1260TpComerc
            nomeTabela = "S1260TpComerc"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1270
            nomeTabela = "S1270"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1280
            nomeTabela = "S1280"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1280InfoSubstPatrOpPort
            nomeTabela = "S1280InfoSubstPatrOpPort"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1298
            nomeTabela = "S1298"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S1299
            nomeTabela = "S1299"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' evtPgtos is the only column besides IDesocial checked on S1299.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' evtPgtos holds one character. Any longer value is rejected on insert.
                resp = VerificaCriarColuna("evtPgtos", "nvarchar", "1", 0, True, False, False, nomeTabela)
            End If

            ' S-2190
            nomeTabela = "S2190"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' From S2190 to S2420, each event table repeats a longer shared block, from
                ' IDesocial through nmTrab, that adds indRetif, nrRecibo, procEmi, tpInsc, nrInsc,
                ' Cpf, IDTrabalhador and excluido to the S1000-style columns. Each copy has to be
                ' kept in step by hand.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                ' indRetif is int, so it holds the retification indicator as a number. The receipt
                ' it may refer to is kept in the text column nrRecibo just below.
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                ' nrRecibo is limited to 23 characters, while numeroRecibo on the same table
                ' allows 255. Code that fills one from the other must respect the 23-character
                ' limit.
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                ' procEmi and tpInsc are int, while verProc and nrInsc beside them are text. Each
                ' pair of a type code and a value mixes a number with a string.
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' Eleven characters hold a CPF as digits only. The punctuated form takes 14, so
                ' values must be stored without dots and dash. The same applies to the other CPF
                ' columns sized 11.
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtNascto", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtAdm", "date", "", 0, True, False, False, nomeTabela)
                ' Matricula allows 30 characters. The matricula columns of S2200, S2230, S2231,
                ' S2298, S2299, S2300, S2306, S2399 and S2410 use the same size.
                resp = VerificaCriarColuna("Matricula", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codCateg", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("natAtividade", "int", "", 0, True, False, False, nomeTabela)
                ' Six characters fit the digits of a CBO occupation code. The same applies to the
                ' other CBOCargo and CBOFuncao columns sized 6.
                resp = VerificaCriarColuna("CBOCargo", "nvarchar", "6", 0, True, False, False, nomeTabela)
                ' vrSalFx is decimal(14,2). A salary of 3500.5 is stored as 3500.50, and the whole
                ' part can take at most twelve digits.
                resp = VerificaCriarColuna("vrSalFx", "decimal", "14", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("undSalFixo", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpContr", "int", "", 0, True, False, False, nomeTabela)
                ' dtTerm is date in S2190. S2200 checks dtTerm as datetime, so the two tables keep
                ' the same value with and without a time part.
                resp = VerificaCriarColuna("dtTerm", "date", "", 0, True, False, False, nomeTabela)
            End If

            ' S-2200
            nomeTabela = "S2200"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2200 repeats the S2190 header with the same arguments, IDesocial through
                ' nmTrab. Its own columns start at sexo.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)

                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' sexo holds one character. The seed hint rows for S2200 and S2400 tag it simply
                ' as sexo, IDs 3 and 121.
                resp = VerificaCriarColuna("sexo", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("racaCor", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("estCiv", "int", "", 0, True, False, False, nomeTabela)
                ' grauInstr is two-character text, so a code with a leading zero keeps it.
                resp = VerificaCriarColuna("grauInstr", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmSoc", "nvarchar", "70", 0, True, False, False, nomeTabela)
                ' The _Trab suffix keeps the worker's birth date apart from same-named columns
                ' elsewhere. The S2200 hint rows use the bare tag dtNascto twice: ID 8 points to
                ' the worker screen and ID 38 to the dependents screen.
                resp = VerificaCriarColuna("dtNascto_Trab", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("paisNascto_Trab", "nvarchar", "3", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("paisNac_Trab", "nvarchar", "3", 0, True, False, False, nomeTabela)
                ' _brasil marks the home-address group, and the same base names return later with
                ' _LocalTempDom. The S2200 hint rows list dscLograd, nrLograd, complemento and
                ' bairro twice each, IDs 12 to 15 and 20 to 23, with the same text for each pair.
                resp = VerificaCriarColuna("tpLograd_brasil", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscLograd_brasil", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrLograd_brasil", "nvarchar", "10", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("complemento_brasil", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("bairro_brasil", "nvarchar", "90", 0, True, False, False, nomeTabela)
                ' Eight characters hold a CEP as digits only. The form with a dash takes 9.
                resp = VerificaCriarColuna("cep_brasil", "nvarchar", "8", 0, True, False, False, nomeTabela)
                ' codMunic_brasil is int and uf_brasil is two-character text, so the city is
                ' stored as a number and the state as letters.
                resp = VerificaCriarColuna("codMunic_brasil", "int", "", 0, True, False, False, nomeTabela)
                ' Two characters fit a state abbreviation. The same applies to the other uf
                ' columns sized 2.
                resp = VerificaCriarColuna("uf_brasil", "nvarchar", "2", 0, True, False, False, nomeTabela)
                ' defFisica and the six columns after it, through infoCota, each hold one
                ' character. In the seed script, defFisica has its own hint at ID 28, while the
                ' other six, IDs 29 to 34, share the same TIPO DE DEFICIÊNCIA hint.
                resp = VerificaCriarColuna("defFisica", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("defVisual", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("defAuditiva", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("defMental", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("defIntelectual", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("reabReadap", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("infoCota", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' fonePrinc allows 13 characters. A number with spaces or punctuation beyond that
                ' length is rejected on insert.
                resp = VerificaCriarColuna("fonePrinc", "nvarchar", "13", 0, True, False, False, nomeTabela)
                ' emailPrinc is limited to 60 characters in S2200 and S2205. S2300 checks the same
                ' column at 255.
                resp = VerificaCriarColuna("emailPrinc", "nvarchar", "60", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricula", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegTrab", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegPrev", "int", "", 0, True, False, False, nomeTabela)
                ' cadIni holds one character. The seed hint rows 49 and 144 map the tag cadIni to
                ' the same DATA DE ADMISSÃO field that dtAdm uses at ID 50.
                resp = VerificaCriarColuna("cadIni", "nvarchar", "1", 0, True, False, False, nomeTabela)
                ' dtAdm is datetime here and date in S2190, so the admission date keeps a time
                ' part only in this table.
                resp = VerificaCriarColuna("dtAdm", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAdmissao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indAdmissao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcTrab", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegJor", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("natAtividade", "int", "", 0, True, False, False, nomeTabela)
                ' dtBase is int despite its dt prefix, so it stores a number rather than a date.
                ' S2206 checks it the same way.
                resp = VerificaCriarColuna("dtBase", "int", "", 0, True, False, False, nomeTabela)
                ' cnpjSindCategProf allows 14 characters here. S2206 checks the same column at
                ' 255.
                resp = VerificaCriarColuna("cnpjSindCategProf", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtOpcFGTS", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("hipLeg", "int", "", 0, True, False, False, nomeTabela)
                ' justContr allows 999 characters, as do dscSalVar and dscJorn further down, the
                ' widest fixed sizes in S2200.
                resp = VerificaCriarColuna("justContr", "nvarchar", "999", 0, True, False, False, nomeTabela)
                ' tpInsc_ideEstabVinc and nrInsc_ideEstabVinc pair an int type code with 14
                ' characters of text. The _aprend, _localTrabGeral and _sucessaoVinc pairs follow
                ' the same pattern.
                resp = VerificaCriarColuna("tpInsc_ideEstabVinc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc_ideEstabVinc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc_aprend", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc_aprend", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpProv", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtExercicio", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpPlanRP", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indTetoRGPS", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indAbonoPerm", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtIniAbono", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmCargo", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("CBOCargo", "nvarchar", "6", 0, True, False, False, nomeTabela)
                ' dtIngrCargo is datetime. Like the other datetime columns of S2200, it keeps a
                ' time part that the date columns of S2190 do not.
                resp = VerificaCriarColuna("dtIngrCargo", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmFuncao", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("CBOFuncao", "nvarchar", "6", 0, True, False, False, nomeTabela)
                ' acumCargo holds one character. Its seed hint row, ID 77, has NULL text.
                resp = VerificaCriarColuna("acumCargo", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codCateg", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("vrSalFx", "decimal", "14", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("undSalFixo", "int", "", 0, True, False, False, nomeTabela)
                ' dscSalVar allows 999 characters in S2200, S2300 and S2306. S2206 checks it at
                ' 255.
                resp = VerificaCriarColuna("dscSalVar", "nvarchar", "999", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpContr", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtTerm", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("clauAssec", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("objDet", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc_localTrabGeral", "int", "", 0, True, False, False, nomeTabela)
                ' nrInsc_localTrabGeral allows 80 characters, wider than the 14 of the other
                ' nrInsc columns, while its partner tpInsc_localTrabGeral stays int.
                resp = VerificaCriarColuna("nrInsc_localTrabGeral", "nvarchar", "80", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("descComp", "nvarchar", "80", 0, True, False, False, nomeTabela)
                ' The _LocalTempDom group repeats the _brasil sizes: 4, 100, 10, 30, 90 and 8
                ' characters, codMunic as int and uf at 2. A temporary address copied from a home
                ' address fits field by field.
                resp = VerificaCriarColuna("tpLograd_LocalTempDom", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscLograd_LocalTempDom", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrLograd_LocalTempDom", "nvarchar", "10", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("complemento_LocalTempDom", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("bairro_LocalTempDom", "nvarchar", "90", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cep_LocalTempDom", "nvarchar", "8", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codMunic_LocalTempDom", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("uf_LocalTempDom", "nvarchar", "2", 0, True, False, False, nomeTabela)
                ' qtdHrsSem is decimal(4,2), so its largest value is 99.99. A weekly load of 44
                ' hours is stored as 44.00, and 100 overflows.
                resp = VerificaCriarColuna("qtdHrsSem", "decimal", "4", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpJornada", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tmpParc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("horNoturno", "nvarchar", "1", 0, True, False, False, nomeTabela)
                ' dscJorn allows 999 characters here. S2206 keeps the same column at 255.
                resp = VerificaCriarColuna("dscJorn", "nvarchar", "999", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcJud", "nvarchar", "20", 0, True, False, False, nomeTabela)
                ' The _sucessaoVinc columns hold the previous employer's type, registration, old
                ' matricula, transfer date and note. Their hint rows in the seed script, such as
                ' matricAnt and dtTransf at IDs 99 and 100, have NULL text.
                resp = VerificaCriarColuna("tpInsc_sucessaoVinc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc_sucessaoVinc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricAnt_sucessaoVinc", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtTransf_sucessaoVinc", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao_sucessaoVinc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' _TransfDom marks a second group that reuses the base names matricAnt and
                ' dtTransf. The seed script lists those tags again at IDs 103 and 104, with NULL
                ' text.
                resp = VerificaCriarColuna("cpfSubstituido_TransfDom", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricAnt_TransfDom", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtTransf_TransfDom", "datetime", "", 0, True, False, False, nomeTabela)
                ' The _mudancaCPF group keeps the previous CPF, matricula, change date and note.
                ' cpfAnt at 11 characters matches the other CPF columns.
                resp = VerificaCriarColuna("cpfAnt_mudancaCPF", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricAnt_mudancaCPF", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtAltCPF_mudancaCPF", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao_mudancaCPF", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' The _afastamento suffix sets these two columns apart from dtIniAfast and
                ' codMotAfast in S2230, which have no suffix.
                resp = VerificaCriarColuna("dtIniAfast_afastamento", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codMotAfast_afastamento", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtDeslig", "datetime", "", 0, True, False, False, nomeTabela)

                ' dtIniCessao is the last S2200 column checked. Its seed hint row, ID 112, has
                ' NULL text, and S2231 checks a column of the same name as date.
                resp = VerificaCriarColuna("dtIniCessao", "datetime", "", 0, True, False, False, nomeTabela)
            End If

            'Criar/verificar dependentes
            nomeTabela = "S2200Dependentes"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' In S2200Dependentes and S2205Dependentes, IDesocial, IDTrabalhador and
                ' IDDependente pass False as the fifth argument and the remaining columns pass
                ' True.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' In S2200Dependentes, IDTrabalhador and IDDependente are int and, like IDesocial,
                ' pass False as the fifth argument.
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDDependente", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpDep", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmDep", "nvarchar", "70", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtNascto", "date", "", 0, True, False, False, nomeTabela)
                ' cpfDep holds 11 characters. The seed script gives it a hint for S2200 at ID 39,
                ' NULL for S2400 at ID 137, and a hint for S1210 at ID 166.
                resp = VerificaCriarColuna("cpfDep", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("sexoDep", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("depIRRF", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("depSF", "nvarchar", "1", 0, True, False, False, nomeTabela)
                ' incTrab holds one character. Its seed hint, ID 43, sends the user to the
                ' DEFICIENTE field of the dependents screen.
                resp = VerificaCriarColuna("incTrab", "nvarchar", "1", 0, True, False, False, nomeTabela)
            End If

            'S2200IdeTrabSubstituido
            nomeTabela = "S2200IdeTrabSubstituido"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, False, False, False, nomeTabela)
                ' cpfTrabSubst holds 11 characters. Its seed hint row, ID 63, asks for the CPF on
                ' the worker screen.
                resp = VerificaCriarColuna("cpfTrabSubst", "nvarchar", "11", 0, True, False, False, nomeTabela)

            End If

            'S2200Observacoes
            nomeTabela = "S2200Observacoes"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' S2200Observacoes checks only IDesocial and an observacao of 255 characters, the
                ' same size as observacao in S2200.
                resp = VerificaCriarColuna("observacao", "nvarchar", "255", 0, True, False, False, nomeTabela)

            End If

            'S2200TreiCap
            nomeTabela = "S2200TreiCap"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' codTreiCap is int in S2200TreiCap. S2206TreiCap checks the same column as
                ' nvarchar of 255.
                resp = VerificaCriarColuna("codTreiCap", "int", "", 0, True, False, False, nomeTabela)
            End If

            ' S-2205
            nomeTabela = "S2205"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2205 repeats the S2190 header through nmTrab. Its own columns start at
                ' dtAlteracao.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' dtAlteracao is date in S2205, S2306 and S2405, and datetime in S2206.
                resp = VerificaCriarColuna("dtAlteracao", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("sexo", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("racaCor", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("estCiv", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("grauInstr", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmSoc", "nvarchar", "70", 0, True, False, False, nomeTabela)
                ' paisNac has no suffix here, while S2200 stores the same data in paisNac_Trab.
                ' Code reading both tables must use each name as written.
                resp = VerificaCriarColuna("paisNac", "nvarchar", "3", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpLograd_brasil", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscLograd_brasil", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrLograd_brasil", "nvarchar", "10", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("complemento_brasil", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("bairro_brasil", "nvarchar", "90", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cep_brasil", "nvarchar", "8", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codMunic_brasil", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("uf_brasil", "nvarchar", "2", 0, True, False, False, nomeTabela)
                ' tmpResid and condIng are int and are checked in S2205, not in S2200. The S2200
                ' hint rows for these tags, IDs 26 and 27, have NULL text.
                resp = VerificaCriarColuna("tmpResid", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("condIng", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("defFisica", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("defVisual", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("defAuditiva", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("defMental", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("defIntelectual", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("reabReadap", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("infoCota", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("fonePrinc", "nvarchar", "13", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("emailPrinc", "nvarchar", "60", 0, True, False, False, nomeTabela)

            End If

            'S2205Dependentes
            nomeTabela = "S2205Dependentes"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2205Dependentes uses the same names, types and flags as S2200Dependentes,
                ' except that its seventh-from-last column is spelled depSf.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDDependente", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpDep", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmDep", "nvarchar", "70", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtNascto", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cpfDep", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("sexoDep", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("depIRRF", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("depSf", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("incTrab", "nvarchar", "1", 0, True, False, False, nomeTabela)
            End If

            ' S-2206
            nomeTabela = "S2206"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2206 repeats the S2190 header through nmTrab. Its own columns start at
                ' dtAlteracao, which is datetime here.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtAlteracao", "datetime", "", 0, True, False, False, nomeTabela)
                ' dtEf is datetime, so it keeps a time part, as dtAlteracao just above does.
                resp = VerificaCriarColuna("dtEf", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscAlt", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegPrev", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegTrab", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("natAtividade", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtBase", "int", "", 0, True, False, False, nomeTabela)
                ' Several S2206 columns that S2200 sizes tightly are checked here at 255. For
                ' example, cnpjSindCategProf is 14 there, CBOCargo 6 and cep_LocalTempDom 8. Code
                ' that moves values from S2206 into S2200 has to respect the smaller size.
                resp = VerificaCriarColuna("cnpjSindCategProf", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("justProrr", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc_aprend", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc_aprend", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpPlanRp", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indTetoRGPS", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indAbonoPerm", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmCargo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("CBOCargo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmFuncao", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("CBOFuncao", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("acumCargo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codCateg", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("vrSalFx", "decimal", "14", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("undSalFixo", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscSalVar", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpContr", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtTerm", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("objDet", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("hipLeg", "int", "", 0, True, False, False, nomeTabela)
                ' tpInsc_localTrabGeral is nvarchar of 255 here and int in S2200, so the same code
                ' is text in one table and a number in the other.
                resp = VerificaCriarColuna("tpInsc_localTrabGeral", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc_localTrabGeral", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' descComp_localTabGeral is the column name here, while S2200 checks descComp
                ' without a suffix. Each table's name must be used as written.
                resp = VerificaCriarColuna("descComp_localTabGeral", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpLograd_LocalTempDom", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscLograd_LocalTempDom", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrLograd_LocalTempDom", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("complemento_LocalTempDom", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("bairro_LocalTempDom", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cep_LocalTempDom", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' codMunic_LocalTempDom is text of 255 in S2206 and int in S2200.
                resp = VerificaCriarColuna("codMunic_LocalTempDom", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("uf_LocalTempDom", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("qtdHrsSem", "decimal", "4", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpJornada", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tmpParc", "int", "", 0, True, False, False, nomeTabela)
                ' dscTpJorn is checked only on S2206 among the tables in this method.
                resp = VerificaCriarColuna("dscTpJorn", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("horNoturno", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscJorn", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcJud", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' cnpjSindTrab is the last S2206 column and allows 255 characters.
                resp = VerificaCriarColuna("cnpjSindTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
            End If

            'S2206Observacoes
            nomeTabela = "S2206Observacoes"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao", "nvarchar", "255", 0, True, False, False, nomeTabela)
            End If

            'S2206TreiCap
            nomeTabela = "S2206TreiCap"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' codTreiCap is text of 255 here and int in S2200TreiCap.
                resp = VerificaCriarColuna("codTreiCap", "nvarchar", "255", 0, True, False, False, nomeTabela)
            End If

            ' S-2210
            nomeTabela = "S2210"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2210, S2220, S2220Exame and the S2240 tables check IDesocial as varchar 40,
                ' unlike the nvarchar 36 of the other event tables. A 36-character GUID string
                ' fits both.
                resp = VerificaCriarColuna("IDesocial", "varchar", "40", 0, False, False, False, nomeTabela)
                ' dscLesao is int in S2210, so it stores a numeric code rather than free text.
                resp = VerificaCriarColuna("dscLesao", "int", "", 0, True, False, False, nomeTabela)
            End If

            ' S-2220
            nomeTabela = "S2220"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2220 checks only IDesocial, as varchar of 40. Its other columns reach an
                ' existing database only through CriarTabela.
                resp = VerificaCriarColuna("IDesocial", "varchar", "40", 0, False, False, False, nomeTabela)
            End If

            ' S-2220
            nomeTabela = "S2220Exame"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "varchar", "40", 0, False, False, False, nomeTabela)
            End If


            ' S-2230
            nomeTabela = "S2230"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2230 repeats the S2190 header through nmTrab. Its own columns start at
                ' IDAfastamento.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' IDAfastamento is int and passes True as the fifth argument, like the other ID
                ' columns after the header.
                resp = VerificaCriarColuna("IDAfastamento", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricula", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codCateg", "int", "", 0, True, False, False, nomeTabela)
                ' dtIniAfast and dtTermAfast are date, so they keep the day only, while S2200's
                ' dtIniAfast_afastamento is datetime.
                resp = VerificaCriarColuna("dtIniAfast", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codMotAfast", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("infoMesmoMtv", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAcidTransito", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtInicio", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtFim", "date", "", 0, True, False, False, nomeTabela)
                ' cnpjCess, cnpjSind and cnpjMandElet are 14 characters each, each paired with an
                ' int indicator such as infOnus or infOnusRemun.
                resp = VerificaCriarColuna("cnpjCess", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("infOnus", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cnpjSind", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("infOnusRemun", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cnpjMandElet", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indRemunCargo", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("origRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpProc", "int", "", 0, True, False, False, nomeTabela)
                ' The check runs as the If condition itself, so its result is not kept in resp.
                ' Only a result of 1 triggers AlterarTabelaNulo, with nvarchar(21): the same type
                ' and size as the check, joined into one string with parentheses.
                If VerificaCriarColuna("nrProc", "nvarchar", "21", 0, True, False, False, nomeTabela) = 1 Then AlterarTabelaNulo(nomeTabela, "nrProc", "nvarchar(21)")
                resp = VerificaCriarColuna("dtTermAfast", "date", "", 0, True, False, False, nomeTabela)
                ' IDFerias is int and the last S2230 column checked.
                resp = VerificaCriarColuna("IDFerias", "int", "", 0, True, False, False, nomeTabela)
            End If


            ' S-2231
            nomeTabela = "S2231"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2231 repeats the S2190 header through nmTrab. Its own columns start at
                ' IDLotacao.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' IDLotacao and IDSituacao are int, with True as the fifth argument.
                resp = VerificaCriarColuna("IDLotacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDSituacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricula", "nvarchar", "30", 0, True, False, False, nomeTabela)
                ' dtIniCessao and dtTermCessao are date here, while S2200's dtIniCessao is
                ' datetime.
                resp = VerificaCriarColuna("dtIniCessao", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cnpjCess", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("respRemun", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtTermCessao", "date", "", 0, True, False, False, nomeTabela)
            End If

            ' S-2240
            nomeTabela = "S2240"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "varchar", "40", 0, False, False, False, nomeTabela)
            End If
            'S2240AcNoc
            nomeTabela = "S2240AcNoc"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "varchar", "40", 0, False, False, False, nomeTabela)
            End If

            'S2240EpcEpi
            nomeTabela = "S2240EpcEpi"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "varchar", "40", 0, False, False, False, nomeTabela)
            End If

            'S2240RespReg
            nomeTabela = "S2240RespReg"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "varchar", "40", 0, False, False, False, nomeTabela)
            End If

            ' S-2298
            nomeTabela = "S2298"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2298 repeats the S2190 header through nmTrab. Its own columns start at
                ' matricula.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricula", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpReint", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcJud", "nvarchar", "20", 0, True, False, False, nomeTabela)
                ' nrLeiAnistia is text of 13 characters. nrProcJud, just above, allows 20.
                resp = VerificaCriarColuna("nrLeiAnistia", "nvarchar", "13", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtEfetRetorno", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtEfeito", "date", "", 0, True, False, False, nomeTabela)
            End If

            ' S-2299
            nomeTabela = "S2299"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2299 repeats the S2190 header through nmTrab. Its own columns start at
                ' matricula.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricula", "nvarchar", "30", 0, True, False, False, nomeTabela)
                ' mtvDeslig is two-character text, so a reason code with a leading zero keeps it.
                resp = VerificaCriarColuna("mtvDeslig", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtDeslig", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtAvPrv", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indPagtoAPI", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtProjFimAPI", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("pensAlim", "int", "", 0, True, False, False, nomeTabela)
                ' percAliment is decimal(5,2), with a largest value of 999.99. A percentage such
                ' as 100 is stored as 100.00, and a third decimal place is rounded away.
                resp = VerificaCriarColuna("percAliment", "decimal", "5", 2, True, False, False, nomeTabela)
                ' vrAlim is decimal(14,2) here, checked without the AlterarTabelaNulo follow-up
                ' that S2399 applies to its own vrAlim.
                resp = VerificaCriarColuna("vrAlim", "decimal", "14", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcTrab", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc_vinc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc_vinc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                ' cpfSubstituto and novoCPF are 11 characters, the same size as the Cpf column of
                ' the header.
                resp = VerificaCriarColuna("cpfSubstituto", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtNascto", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("novoCPF", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcJud", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtFimQuar", "date", "", 0, True, False, False, nomeTabela)
            End If

            'S2299DmDev
            nomeTabela = "S2299DmDev"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2299DmDev checks IDesocial plus ideDmDev at 30 characters, IDTrabalhador and
                ' dtPgto.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("ideDmDev", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtPgto", "date", "", 0, True, False, False, nomeTabela)
            End If

            'S2299InfoPerApurDetVerbas
            nomeTabela = "S2299InfoPerApurDetVerbas"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2299InfoPerApurDetVerbas passes False as the fifth argument only for IDesocial.
                ' Every other column here passes True.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                ' ideDmDev is kept at 30 characters here, as in S2299DmDev and
                ' S2299InfoPerApurIdeEstabLot, so values copied between these tables fit.
                resp = VerificaCriarColuna("ideDmDev", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codRubr", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("ideTabRubr", "nvarchar", "8", 0, True, False, False, nomeTabela)
                ' qtdRubr is decimal(12,2), with a largest value of 9999999999.99. S2399DetVerbas
                ' checks its qtdRubr as decimal(14,2).
                resp = VerificaCriarColuna("qtdRubr", "decimal", "12", 2, True, False, False, nomeTabela)
                ' fatorRubr is decimal(5,2), so a factor of 1.5 is stored as 1.50 and 1000
                ' overflows.
                resp = VerificaCriarColuna("fatorRubr", "decimal", "5", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("vrRubr", "decimal", "14", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indApurIR", "int", "", 0, True, False, False, nomeTabela)

            End If

            'S2299InfoPerApurIdeEstabLot
            nomeTabela = "S2299InfoPerApurIdeEstabLot"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' The column checks of this table run before the key lookup below, in the same
                ' Else branch, so both steps are skipped on the run that creates the table.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("ideDmDev", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                ' codLotacao is text of 30 characters, the same size S1020 uses.
                resp = VerificaCriarColuna("codLotacao", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("grauExp", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indSimples", "int", "", 0, True, False, False, nomeTabela)

                ' The primary key of S2299InfoPerApurIdeEstabLot is dropped here, and only for a
                ' table that already existed. This has its own Try so that a failure shows a
                ' message and the checks of the remaining tables still run.
                Try
                    ' Using closes the connection when the block ends, including when one of the
                    ' queries throws.
                    Using csc As SqlConnection = New Connection().bancoESocial


                        ' The key is counted first because the drop needs exactly one key to act
                        ' on. Once the key is gone the count is 0 and nothing else runs, so this
                        ' step can repeat on every run without effect.
                        Dim sql As String = "SELECT count(*) FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS WHERE TABLE_NAME = 'S2299InfoPerApurIdeEstabLot' AND CONSTRAINT_TYPE = 'PRIMARY KEY';"

                        ' SQL Server allows at most one primary key per table, so for a single
                        ' table of this name the count is 0 or 1.
                        Dim resultadoPk As Integer

                        ' count(*) always returns one row, so SingleOrDefault yields the count
                        ' itself. A result of 0 means no primary key is listed for a table of that
                        ' name.
                        resultadoPk = csc.Query(Of Integer)(sql).SingleOrDefault

                        ' The drop runs only when exactly one key is found.
                        If resultadoPk = 1 Then

                            ' The code does not assume the key's name. It reads the name from
                            ' INFORMATION_SCHEMA, so the drop works whatever name the key carries
                            ' in a given database.
                            Dim sqlNomeConstraint As String = "SELECT CONSTRAINT_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS WHERE TABLE_NAME = 'S2299InfoPerApurIdeEstabLot' AND CONSTRAINT_TYPE = 'PRIMARY KEY';"

                            ' This query runs only after the count returned 1, so it yields
                            ' exactly one name and never falls back to Nothing.
                            Dim nomeConstraint As String = csc.Query(Of String)(sqlNomeConstraint).SingleOrDefault

                            ' Square brackets let a name that holds spaces or a reserved word
                            ' still parse. The table is addressed in the dbo schema.
                            Dim sqlDeletaConstraint As String = "ALTER TABLE [dbo].[S2299InfoPerApurIdeEstabLot] DROP CONSTRAINT [" + nomeConstraint + "]"

                            ' ADO.NET reports -1 rows affected for a DDL statement, so this number
                            ' says nothing about success. A failed drop throws into the Catch
                            ' below instead.
                            csc.Execute(sqlDeletaConstraint)

                        End If

                    End Using

                Catch ex As Exception
                    ' Unlike the outer handler, this one lets the method go on to
                    ' S2299RemunOutrEmpr after showing the message.
                    MsgBox(ex.ToString)

                End Try


            End If

            'S2299RemunOutrEmpr
            nomeTabela = "S2299RemunOutrEmpr"
            ' S2299RemunOutrEmpr is reached even when the key drop above failed, because that step
            ' has its own Catch.
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codCateg", "int", "", 0, True, False, False, nomeTabela)
                ' vlrRemunOE is decimal(14,2), the same as the other money columns in the S2299
                ' tables.
                resp = VerificaCriarColuna("vlrRemunOE", "decimal", "14", 2, True, False, False, nomeTabela)
            End If

            ' S-2300
            nomeTabela = "S2300"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2300 repeats the S2190 header through nmTrab with the usual flags. The flags
                ' change from sexo on.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' In S2300, the columns from sexo to dtTerm pass False and True as the fifth and
                ' sixth arguments. The shared header columns above and those from IDAutonomo
                ' onward pass True and False.
                resp = VerificaCriarColuna("sexo", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("racaCor", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("estCiv", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("grauInstr", "nvarchar", "2", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nmSoc", "nvarchar", "70", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dtNascto", "date", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("paisNascto", "nvarchar", "3", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("paisNac", "nvarchar", "3", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("tpLograd_brasil", "nvarchar", "4", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dscLograd_brasil", "nvarchar", "100", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nrLograd_brasil", "nvarchar", "10", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("complemento_brasil", "nvarchar", "30", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("bairro_brasil", "nvarchar", "90", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("cep_brasil", "nvarchar", "8", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("codMunic_brasil", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("uf_brasil", "nvarchar", "2", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("tmpResid", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("condIng", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("defFisica", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("defVisual", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("defAuditiva", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("defMental", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("defIntelectual", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("reabReadap", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("observacao", "nvarchar", "255", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("fonePrinc", "nvarchar", "13", 0, False, True, False, nomeTabela)
                ' emailPrinc allows 255 characters in S2300, against 60 in S2200 and S2205.
                resp = VerificaCriarColuna("emailPrinc", "nvarchar", "255", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("cadIni", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("matricula", "nvarchar", "30", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("codCateg", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dtInicio", "date", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nrProcTrab", "nvarchar", "20", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("natAtividade", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nmCargo", "nvarchar", "100", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("CBOCargo", "nvarchar", "6", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nmFuncao", "nvarchar", "100", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("CBOFuncao", "nvarchar", "6", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("vrSalFx", "decimal", "14", 2, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("undSalFixo", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dscSalVar", "nvarchar", "999", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dtOpcFGTS", "date", "", 0, False, True, False, nomeTabela)
                ' The _infoDirigenteSindical, _infoTrabCedido and _infoMandElet suffixes each mark
                ' a group of columns that would otherwise share base names such as tpRegTrab and
                ' tpRegPrev.
                resp = VerificaCriarColuna("categOrig_infoDirigenteSindical", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc_infoDirigenteSindical", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc_infoDirigenteSindical", "nvarchar", "14", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dtAdmOrig_infoDirigenteSindical", "date", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("matricOrig_infoDirigenteSindical", "nvarchar", "30", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegTrab_infoDirigenteSindical", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegPrev_infoDirigenteSindical", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("categOrig_infoTrabCedido", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("cnpjCednt_infoTrabCedido", "nvarchar", "14", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("matricCed_infoTrabCedido", "nvarchar", "30", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dtAdmCed_infoTrabCedido", "date", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegTrab_infoTrabCedido", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegPrev_infoTrabCedido", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRemunCargo_infoMandElet", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegTrab_infoMandElet", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegPrev_infoMandElet", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("natEstagio", "nvarchar", "1", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nivEstagio", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("areaAtuacao", "nvarchar", "100", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nrApol", "nvarchar", "30", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dtPrevTerm", "date", "", 0, False, True, False, nomeTabela)
                ' The _instEnsino columns repeat the address sizes of the _brasil group, such as
                ' dscLograd at 100, bairro at 90, cep at 8 and uf at 2, plus the institution's
                ' CNPJ and name.
                resp = VerificaCriarColuna("cnpjInstEnsino_instEnsino", "nvarchar", "14", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nmRazao_instEnsino", "nvarchar", "100", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dscLograd_instEnsino", "nvarchar", "100", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("nrLograd_instEnsino", "nvarchar", "10", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("bairro_instEnsino", "nvarchar", "90", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("cep_instEnsino", "nvarchar", "8", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("codMunic_instEnsino", "int", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("uf_instEnsino", "nvarchar", "2", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("cnpjAgntInteg_ageIntegracao", "nvarchar", "14", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("cpfSupervisor", "nvarchar", "11", 0, False, True, False, nomeTabela)
                ' cpfAnt, matricAnt and dtAltCPF carry no suffix here, while observacao_mudancaCPF
                ' does. S2200 puts the suffix on all four.
                resp = VerificaCriarColuna("cpfAnt", "nvarchar", "11", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("matricAnt", "nvarchar", "30", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dtAltCPF", "date", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("observacao_mudancaCPF", "nvarchar", "255", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dtIniAfast", "date", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("codMotAfast", "nvarchar", "2", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("dtTerm", "date", "", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("IDAutonomo", "int", "", 0, True, False, False, nomeTabela)
                ' localTrabGeral_tpInsc and localTrabGeral_nrInsc put the group name first. S2200
                ' uses tpInsc_localTrabGeral and nrInsc_localTrabGeral.
                resp = VerificaCriarColuna("localTrabGeral_tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("localTrabGeral_nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
            End If

            'S2300Dependentes
            nomeTabela = "S2300Dependentes"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2300Dependentes passes False as the fifth argument for every column, unlike
                ' S2200Dependentes and S2205Dependentes.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDDependente", "int", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpDep", "nvarchar", "2", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmDep", "nvarchar", "70", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtNascto", "date", "", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("cpfDep", "nvarchar", "11", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("sexoDep", "nvarchar", "1", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("depIRRF", "nvarchar", "1", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("depSF", "nvarchar", "1", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("incTrab", "nvarchar", "1", 0, False, False, False, nomeTabela)
            End If

            ' S-2306
            nomeTabela = "S2306"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2306 repeats the S2190 header through nmTrab. Its own columns start at
                ' matricula.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricula", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codCateg", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtAlteracao", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("natAtividade", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmCargo", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("CBOCargo", "nvarchar", "6", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmFuncao", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("CBOFuncao", "nvarchar", "6", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("vrSalFx", "decimal", "14", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("undSalFixo", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscSalVar", "nvarchar", "999", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegPrev_infoDirigenteSindical", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpRegPrev_infoTrabCedido", "int", "", 0, True, False, False, nomeTabela)
                ' indRemunCargo_infoMandElet is int here and a one-character nvarchar in S2300.
                resp = VerificaCriarColuna("indRemunCargo_infoMandElet", "int", "", 0, True, False, False, nomeTabela)

                ' natEstagio through cpfSupervisor repeat the S2300 types and sizes, but pass True
                ' and False as the fifth and sixth arguments instead of False and True.
                resp = VerificaCriarColuna("natEstagio", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nivEstagio", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("areaAtuacao", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrApol", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtPrevTerm", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cnpjInstEnsino_instEnsino", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmRazao_instEnsino", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscLograd_instEnsino", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrLograd_instEnsino", "nvarchar", "10", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("bairro_instEnsino", "nvarchar", "90", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cep_instEnsino", "nvarchar", "8", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codMunic_instEnsino", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("uf_instEnsino", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cnpjAgntInteg_ageIntegracao", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cpfSupervisor", "nvarchar", "11", 0, True, False, False, nomeTabela)
            End If

            ' S-2399
            nomeTabela = "S2399"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2399 repeats the S2190 header through nmTrab. Its own columns start at
                ' matricula.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricula", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codCateg", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtTerm", "date", "", 0, True, False, False, nomeTabela)
                ' mtvDesligTSV is two-character text, like mtvDeslig in S2299.
                resp = VerificaCriarColuna("mtvDesligTSV", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("pensAlim", "int", "", 0, True, False, False, nomeTabela)
                ' As with nrProc in S2230, the check is the If condition. On a result of 1, the
                ' column is altered to decimal(5,2), the same precision and scale the check names.
                If VerificaCriarColuna("percAliment", "decimal", "5", 2, True, False, False, nomeTabela) = 1 Then AlterarTabelaNulo(nomeTabela, "percAliment", "decimal(5,2)")
                ' vrAlim follows the same pattern, with decimal(14,2) built from the size 14 and
                ' the scale 2.
                If VerificaCriarColuna("vrAlim", "decimal", "14", 2, True, False, False, nomeTabela) = 1 Then AlterarTabelaNulo(nomeTabela, "vrAlim", "decimal(14,2)")
                resp = VerificaCriarColuna("nrProcTrab", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("novoCPF", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indMV", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtFimQuar", "date", "", 0, True, False, False, nomeTabela)
            End If

            'S2399DetVerbas
            nomeTabela = "S2399DetVerbas"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' In S2399DetVerbas, codRubr and ideTabRubr are text of 36 characters, and qtdRubr
                ' is decimal(14,2).
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("codRubr", "nvarchar", "36", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("ideTabRubr", "nvarchar", "36", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("qtdRubr", "decimal", "14", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("fatorRubr", "decimal", "5", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("vrRubr", "decimal", "14", 2, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indApurIR", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("ideDmDev", "nvarchar", "30", 0, True, False, False, nomeTabela)
            End If

            'S2399DmDev
            nomeTabela = "S2399DmDev"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' ideDmDev in S2399DmDev allows 50 characters.
                resp = VerificaCriarColuna("ideDmDev", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtPgto", "date", "", 0, True, False, False, nomeTabela)
            End If

            ' S-2400
            nomeTabela = "S2400"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2400 repeats the S2190 header through nmTrab. Its own columns start at
                ' nmBenefic.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' nmBenefic allows 70 characters in S2400 and S2405. Its seed hint row, ID 118,
                ' has NULL text.
                resp = VerificaCriarColuna("nmBenefic", "nvarchar", "70", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtNascto", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtInicio", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("sexo", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("racaCor", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("estCiv", "int", "", 0, True, False, False, nomeTabela)
                ' incFisMen is one character, and dtIncFisMen is date.
                resp = VerificaCriarColuna("incFisMen", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtIncFisMen", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpLograd_brasil", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscLograd_brasil", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrLograd_brasil", "nvarchar", "10", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("complemento_brasil", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("bairro_brasil", "nvarchar", "90", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cep_brasil", "nvarchar", "8", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codMunic_brasil", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("uf_brasil", "nvarchar", "2", 0, True, False, False, nomeTabela)
            End If

            'S2400Dependentes
            nomeTabela = "S2400Dependentes"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else

                ' S2400Dependentes checks IDTrabalhador and IDDependente after the dependent's own
                ' data, and both pass True as the fifth argument.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpDep", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmDep", "nvarchar", "70", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtNascto", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cpfDep", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("sexoDep", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("depIRRF", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("incFisMen", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDDependente", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)

                ' AlterarTabelaNulo runs on every check of an existing S2400Dependentes, not
                ' only when IDTrabalhador was just added. Its result is compared with True and the
                ' Boolean is stored in an Integer, which Visual Basic turns into -1 for True and 0
                ' for False.
                resp = (AlterarTabelaNulo(nomeTabela, "IDTrabalhador", "int") = True)


            End If

            ' S-2405
            nomeTabela = "S2405"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)

                resp = VerificaCriarColuna("dtAlteracao", "date", "", 0, True, False, False, nomeTabela)
                ' nmBenefic in S2405 is 70 characters, as in S2400, while S2410 and S2420 use
                ' nmBeneficiario at 255.
                resp = VerificaCriarColuna("nmBenefic", "nvarchar", "70", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("sexo", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("racaCor", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("estCiv", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("incFisMen", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpLograd_brasil", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscLograd_brasil", "nvarchar", "100", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrLograd_brasil", "nvarchar", "10", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("complemento_brasil", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("bairro_brasil", "nvarchar", "90", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cep_brasil", "nvarchar", "8", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("codMunic_brasil", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("uf_brasil", "nvarchar", "2", 0, True, False, False, nomeTabela)
            End If

            'S2405Dependentes
            nomeTabela = "S2405Dependentes"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else

                ' S2405Dependentes checks the same columns as S2400Dependentes with the same
                ' arguments, but has no AlterarTabelaNulo step.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpDep", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmDep", "nvarchar", "70", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtNascto", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cpfDep", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("sexoDep", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("depIRRF", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("incFisMen", "nvarchar", "1", 0, True, False, False, nomeTabela)

                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDDependente", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
            End If

            'S-2410
            nomeTabela = "S2410"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2410 repeats the S2190 header through nmTrab. Its own columns start at
                ' nmBeneficiario.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                ' nmBeneficiario allows 255 characters, wider than nmBenefic in S2400.
                resp = VerificaCriarColuna("nmBeneficiario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("matricula", "nvarchar", "30", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cnpjOrigem", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cadIni", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indSitBenef", "int", "", 0, True, False, False, nomeTabela)
                ' nrBeneficio allows 20 characters in S2410, S2416, S2418 and S2420.
                resp = VerificaCriarColuna("nrBeneficio", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtIniBeneficio", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtPublic", "date", "", 0, True, False, False, nomeTabela)
                ' tpBeneficio is four-character text, so a code with leading zeros keeps them.
                resp = VerificaCriarColuna("tpBeneficio", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpPlanRP", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dsc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indDecJud", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpPenMorte", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cpfInst", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtInst", "date", "", 0, True, False, False, nomeTabela)
                ' The _sucessaoBenef and _mudancaCPF suffixes separate two groups that both hold a
                ' previous benefit number, a date and an observation.
                resp = VerificaCriarColuna("cnpjOrgaoAnt_sucessaoBenef", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrBeneficioAnt_sucessaoBenef", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtTransf_sucessaoBenef", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao_sucessaoBenef", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("cpfAnt_mudancaCPF", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrBeneficioAnt_mudancaCPF", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtAltCPF_mudancaCPF", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("observacao_mudancaCPF", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtTermBeneficio", "date", "", 0, True, False, False, nomeTabela)
                ' mtvTermino is two-character text. Its seed hint row for S2410, ID 165, points to
                ' the MOTIVO CESSAÇÃO field.
                resp = VerificaCriarColuna("mtvTermino", "nvarchar", "2", 0, True, False, False, nomeTabela)
            End If


            ' S-2416
            nomeTabela = "S2416"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2416 repeats the S2190 header through nmTrab. Its own columns start at
                ' nrBeneficio.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrBeneficio", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtAltBeneficio", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpBeneficio", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpPlanRP", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dsc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indSuspensao", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpPenMorte", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mtvSuspensao", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscSuspensao", "nvarchar", "255", 0, True, False, False, nomeTabela)
            End If

            ' S-2418
            nomeTabela = "S2418"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2418 checks the same column list with the same arguments as S2416.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrBeneficio", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtAltBeneficio", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpBeneficio", "nvarchar", "4", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpPlanRP", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dsc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indSuspensao", "nvarchar", "1", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpPenMorte", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mtvSuspensao", "nvarchar", "2", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dscSuspensao", "nvarchar", "255", 0, True, False, False, nomeTabela)
            End If

            ' S-2420
            nomeTabela = "S2420"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S2420 repeats the S2190 header through nmTrab. Its own columns start at
                ' nrBeneficio.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                resp = VerificaCriarColuna("indRetif", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecibo", "nvarchar", "23", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmTrab", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrBeneficio", "nvarchar", "20", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dtTermBeneficio", "date", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mtvTermino", "nvarchar", "2", 0, True, False, False, nomeTabela)
                ' cnpjOrgaoSuc allows 14 characters, and novoCPF just below allows 11, matching
                ' the other CNPJ and CPF columns.
                resp = VerificaCriarColuna("cnpjOrgaoSuc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("novoCPF", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nmBeneficiario", "nvarchar", "255", 0, True, False, False, nomeTabela)
            End If

            'S3000
            nomeTabela = "S3000"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S3000 uses a shorter header than the other event tables: it has no indRetif,
                ' nrRecibo or nmTrab, and its IDTrabalhador is checked last.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, True, False, nomeTabela)
                ' S3000 keeps tpAmb through versaoEsocial with the same types and sizes as the
                ' S2190 header.
                resp = VerificaCriarColuna("tpAmb", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("procEmi", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("verProc", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("tpInsc", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrInsc", "nvarchar", "14", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("protocolo", "nvarchar", "50", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("retornoProcessamento", "bit", "0", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("mensagemProcessamento", "nvarchar", "max", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("dataHora", "datetime", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("usuario", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("maquina", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTipoRetorno", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDOperacao", "int", "", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("numeroRecibo", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("Cpf", "nvarchar", "11", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("versaoEsocial", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("excluido", "bit", "", 0, True, False, False, nomeTabela)
                ' tpEvento and nrRecEvt are text of 255. indApuracao is int.
                resp = VerificaCriarColuna("tpEvento", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nrRecEvt", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("indApuracao", "int", "", 0, True, False, False, nomeTabela)
                ' IDEsocialEvento allows 255 characters, wider than the 36 of IDesocial.
                resp = VerificaCriarColuna("IDEsocialEvento", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("perApur", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("nome", "nvarchar", "255", 0, True, False, False, nomeTabela)
                resp = VerificaCriarColuna("IDTrabalhador", "int", "", 0, True, False, False, nomeTabela)
            End If


            ' S-5001
            nomeTabela = "S5001"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' Every table of the S5001, S5002, S5003, S5011 and S5013 families checks only
                ' IDesocial. The one exception is S5002TotApurMen, which also checks its CRMen,
                ' vlrCRMen, vlrCRMenSusp and ideDmDev columns.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001CalcTerc"
            ' S5001CalcTerc follows the single-check pattern of the S5001 family.
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001DetInfoPerRef"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001IdeADC"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001IdeEstabLot"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001InfoBaseCS"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001InfoCategIncid"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001InfoComplCont"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001InfoCpCalc"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001InfoInterm"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001InfoPerRef"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5001
            nomeTabela = "S5001ProcJudTrab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If


            ' S5002
            nomeTabela = "S5002"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S5002 is the header of its family and checks IDesocial only.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5002
            nomeTabela = "S5002DmDev"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5002
            nomeTabela = "S5002InfoIR"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5002
            nomeTabela = "S5002TotApurMen"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
                ' CRMen, vlrCRMen, vlrCRMenSusp and ideDmDev pass False as the fifth argument, the
                ' same as IDesocial.
                resp = VerificaCriarColuna("CRMen", "nvarchar", "255", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("vlrCRMen", "decimal", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("vlrCRMenSusp", "decimal", "36", 0, False, False, False, nomeTabela)
                resp = VerificaCriarColuna("ideDmDev", "nvarchar", "255", 0, False, False, False, nomeTabela)
            End If

            ' S-5002
            nomeTabela = "S5002InfoIRComplem"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5002
            nomeTabela = "S5002IdeDep"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5002
            nomeTabela = "S5002InfoIRCR"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' S-5002
            nomeTabela = "S5002DedDepen"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003
            nomeTabela = "S5003"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S5003 is the header of its family and checks IDesocial only.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003BasePerAntE
            nomeTabela = "S5003BasePerAntE"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003BasePerApur
            nomeTabela = "S5003BasePerApur"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003DetRubrSusp
            nomeTabela = "S5003DetRubrSusp"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003DetRubrSuspBasePerAntE
            nomeTabela = "S5003DetRubrSuspBasePerAntE"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003IdeEstab
            nomeTabela = "S5003IdeEstab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003IdeLotacao
            nomeTabela = "S5003IdeLotacao"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003IdeProcessoFGTS
            nomeTabela = "S5003IdeProcessoFGTS"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003IdeProcessoFGTSBasePerAntE
            nomeTabela = "S5003IdeProcessoFGTSBasePerAntE"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003InfoBasePerAntE
            nomeTabela = "S5003InfoBasePerAntE"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5003InfoTrabFGTS
            nomeTabela = "S5003InfoTrabFGTS"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5011
            nomeTabela = "S5011"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S5011 is the header of its family and checks IDesocial only.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5011BasesComerc
            nomeTabela = "S5011BasesComerc"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5011BasesRemun
            nomeTabela = "S5011BasesRemun"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5011IdeEstab
            nomeTabela = "S5011IdeEstab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5011IdeLotacao
            nomeTabela = "S5011IdeLotacao"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5011InfoCRContrib
            nomeTabela = "S5011InfoCRContrib"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5011InfoCREstab
            nomeTabela = "S5011InfoCREstab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5012
            nomeTabela = "S5012"
            qtd = ContaTabela(nomeTabela)
            ' S5012 and its two child tables have empty Else branches. An existing table is left
            ' as it is, and only a database that lacks the table gets CriarTabela's definition.
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
            End If

            'S5012InfoCRDia
            nomeTabela = "S5012InfoCRDia"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
            End If

            'S5012InfoCRMen
            nomeTabela = "S5012InfoCRMen"
            ' VerificaRegistro, called after the last table, adds the S5012 row to
            ' nomeEventosEsocial. That row is the event code these three S5012 tables are named
            ' after.
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
            End If

            'S5013
            nomeTabela = "S5013"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S5013 is the header of its family and checks IDesocial only.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5013BasePerApur
            nomeTabela = "S5013BasePerApur"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5013IdeEstab
            nomeTabela = "S5013IdeEstab"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            'S5013IdeLotacao
            nomeTabela = "S5013IdeLotacao"
            qtd = ContaTabela(nomeTabela)
            If qtd = 0 Then
                'criar
                CriarTabela(nomeTabela)
            Else
                ' S5013IdeLotacao is the last table checked before VerificaRegistro runs.
                resp = VerificaCriarColuna("IDesocial", "nvarchar", "36", 0, False, False, False, nomeTabela)
            End If

            ' VerificaRegistro runs only after every table block has finished without an
            ' exception. An exception in any block jumps to the Catch and skips it.
            Call VerificaRegistro()
            ' Call discards VerificaRegistro's result. That method shows its own message and
            ' returns -1 on failure, so True is returned here even when its insert failed.
            Return True

        Catch ex As Exception
            ' ex.ToString puts the exception type, message and stack trace in front of the user.
            MsgBox(ex.ToString)
            ' The function declares no return type, so it returns Object: Nothing here, True
            ' when it runs to the end.
            Return Nothing

        End Try

    End Function

End Class
