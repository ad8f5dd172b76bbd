' Builds the list of accident records for the period given by Ano and Mes, one S2210Mapping per
' worker-and-accident row. ListFolha runs nine SELECTs on one SQL Server connection, each joining
' afpai07 to afpai09 and cat for that year and month, and loads every result into memory as
' S2210Mapping lists. It then walks the rows of the first query and fills each output item with
' fields from the matching row of every other list, matched on IDTrabalhador and IDAcidente. Any
' exception is shown in a message box and the call returns an empty list.
Imports MySql.Data.MySqlClient
Imports Dapper

Partial Public Class S2210Business

    ''' <summary>
    ''' Returns one mapping per row of the first query, so a row that appears only in the other
    ''' queries is never returned. Ano, Mes and CodigoEstabelecimento are read when the call runs,
    ''' so they must already hold the wanted period and establishment code.
    ''' </summary>
    Public Function ListFolha() As List(Of S2210Mapping)

        Try

            ' The Using block disposes the connection both on the Return below and when an
            ' exception jumps to the Catch.
            Using con As SqlClient.SqlConnection = New Connection().banco

                Dim retorno As New List(Of S2210Mapping)

                ' The Ano and Mes properties of this anonymous object bind to the @Ano and @Mes
                ' placeholders that all nine queries share.
                Dim parametros = New With {.Ano = Ano, .Mes = Mes}

                ' Only this query adds TIPOPREV = 1, and it decides which rows are output.
                ' CodigoEstabelecimento is joined into the SQL text instead of being bound as a
                ' parameter: with chapa 123 and a value of 7, matricula becomes '123-7'. The INNER
                ' JOIN to cat keeps only workers who have an accident, with one row for each
                ' matching cat record.
                Dim selectParte1 = "SELECT afpai09.id as IDTrabalhador, afpai09.nome as nome, afpai09.cpf, Cast(afpai07.chapa as nvarchar(255)) + '-" & CodigoEstabelecimento & "' as matricula, afpai07.CategoriaEsocial as codCateg, cat.codigo as IDAcidente " +
                                    "FROM afpai07 " +
                                    "LEFT JOIN afpai09 on afpai07.CODEMP = afpai09.CODEMP and afpai07.CODFIRMA = afpai09.CODFIRMA and afpai07.CHAPA = afpai09.CHAPA " +
                                    "INNER JOIN cat on afpai07.CODEMP = CAT.CODEMP and afpai07.CODFIRMA = CAT.CODFIRMA and afpai07.chapa = CAT.Acidentado " +
                                    "WHERE afpai07.ANO = @Ano and afpai07.MES = @Mes and afpai07.NaoGerarEsocial = 0 and AFPAI07.TIPOPREV = 1"

                ' The codes are shifted into the output ranges. TipoAcidente and TipoCAT values 0,
                ' 1 and 2 become 1, 2 and 3, and any other value gives NULL. Morte, Registro and
                ' afastamento give 'S' for 1 and 'N' for 0. obsCAT is not selected, so the copy of
                ' it below carries whatever a new S2210Mapping holds.
                Dim selectParte2 = "SELECT afpai09.id AS IDTrabalhador, cat.codigo AS IDAcidente, cat.DataAcidente AS dtAcid, " +
                                    "CASE WHEN cat.TipoAcidente = 0 THEN 1 WHEN cat.TipoAcidente = 1 THEN 2 WHEN cat.TipoAcidente = 2 THEN 3 ELSE NULL END AS tpAcid, " +
                                    "cat.HoraAcidente AS hrAcid, " +
                                    "cat.apos AS hrsTrabAntesAcid, " +
                                    "CASE WHEN cat.TipoCAT = 0 THEN 1 WHEN cat.TipoCAT = 1 THEN 2 WHEN cat.TipoCAT = 2 THEN 3 ELSE NULL END AS tpCat, " +
                                    "CASE WHEN cat.Morte = 1 THEN 'S' WHEN cat.morte = 0 THEN 'N' ELSE NULL END AS indCatObito, " +
                                    "cat.Dtobito AS dtObito, " +
                                    "CASE WHEN cat.Registro = 1 THEN 'S' WHEN cat.registro = 0 THEN 'N' ELSE NULL END AS indComunPolicia, " +
                                    "cat.CodSitGeradora AS codSitGeradora, " +
                                    "cat.iniciatCAT AS iniciatCAT, " +
                                    "CAT.ultimoDia as ultDiaTrab, " +
                                    "case WHEN CAT.afastamento = 0 THEN 'N' WHEN CAT.afastamento = 1 THEN 'S' ELSE NULL end as houveAfast " +
                                    "FROM afpai07 " +
                                    "LEFT JOIN afpai09 ON afpai07.CODEMP = afpai09.CODEMP AND afpai07.CODFIRMA = afpai09.CODFIRMA AND afpai07.CHAPA = afpai09.CHAPA " +
                                    "INNER JOIN cat ON afpai07.CODEMP = CAT.CODEMP AND afpai07.CODFIRMA = CAT.CODFIRMA AND afpai07.chapa = CAT.Acidentado " +
                                    "WHERE afpai07.ANO = @Ano AND afpai07.MES = @Mes AND afpai07.NaoGerarEsocial = 0"

                ' The INNER JOIN to CidadeIBGE drops any accident whose codMunic has no match
                ' there, including a NULL codMunic. tpLograd is always the literal 'R'.
                ' complemento, bairro, pais and codPostal are not selected, so their copies below
                ' carry the S2210Mapping defaults.
                Dim selectParte3 = "SELECT afpai09.id AS IDTrabalhador, cat.codigo AS IDAcidente, cat.TpLocaleSocial AS tpLocal, CAT.EspecificacaoLocalAcidente AS dscLocal, cat.DescLogradouro AS dscLograd, cat.codPostal AS cep, cat.codMunic AS codMunic, CidadeIBGE.Estado as uf, cat.NFLograd as nrLograd, 'R' as tpLograd " +
                                    "FROM afpai07 " +
                                    "LEFT JOIN afpai09 ON afpai07.CODEMP = afpai09.CODEMP AND afpai07.CODFIRMA = afpai09.CODFIRMA AND afpai07.CHAPA = afpai09.CHAPA " +
                                    "INNER JOIN cat ON afpai07.CODEMP = CAT.CODEMP AND afpai07.CODFIRMA = CAT.CODFIRMA AND afpai07.chapa = CAT.Acidentado " +
                                    "INNER JOIN FolhaAuxiliar.dbo.CidadeIBGE on cat.codMunic = CidadeIBGE.codigoIbgeCidade " +
                                    "WHERE afpai07.ANO = @Ano AND afpai07.MES = @Mes AND afpai07.NaoGerarEsocial = 0"

                ' tpInsc_ideLocalAcid is 1 only when the CNPJ text is exactly 14 characters long.
                ' Any other length, or a NULL CNPJ, gives NULL, while nrInsc_ideLocalAcid still
                ' carries the raw CNPJ.
                Dim selectParte4 = "SELECT afpai09.id AS IDTrabalhador, cat.codigo AS IDAcidente, CASE WHEN LEN(CAT.CNPJ) = 14 THEN 1 ELSE NULL END as tpInsc_ideLocalAcid, CAT.CNPJ as nrInsc_ideLocalAcid " +
                                    "FROM afpai07 " +
                                    "LEFT JOIN afpai09 ON afpai07.CODEMP = afpai09.CODEMP AND afpai07.CODFIRMA = afpai09.CODFIRMA AND afpai07.CHAPA = afpai09.CHAPA " +
                                    "INNER JOIN cat ON afpai07.CODEMP = CAT.CODEMP AND afpai07.CODFIRMA = CAT.CODFIRMA AND afpai07.chapa = CAT.Acidentado " +
                                    "WHERE afpai07.ANO = @Ano AND afpai07.MES = @Mes AND afpai07.NaoGerarEsocial = 0"

                ' This query can return several body parts for one accident. Only the first row
                ' for that accident is used. Rows with a non-null Deletado are left
                ' out.
                Dim selectParte5a = "SELECT afpai09.id as IDTrabalhador, cat.codigo as IDAcidente, " +
                                    "CATPartesCorpo.CodParteAtingida as codParteAting, CATPartesCorpo.Lateralidade as lateralidade " +
                                    "FROM afpai07 " +
                                    "LEFT JOIN afpai09 on afpai07.CODEMP = afpai09.CODEMP and afpai07.CODFIRMA = afpai09.CODFIRMA and afpai07.CHAPA = afpai09.CHAPA " +
                                    "INNER JOIN cat on afpai07.CODEMP = CAT.CODEMP and afpai07.CODFIRMA = CAT.CODFIRMA and afpai07.chapa = CAT.Acidentado " +
                                    "INNER JOIN CATPartesCorpo on cat.codigo = CATPartesCorpo.CodigoCAT " +
                                    "WHERE afpai07.ANO = @Ano and afpai07.MES = @Mes and afpai07.NaoGerarEsocial = 0  and CATPartesCorpo.Deletado IS NULL"

                ' This query can return several causing agents for one accident. Only the first
                ' row for that accident is used.
                Dim selectParte5b = "SELECT afpai09.id as IDTrabalhador, cat.codigo as IDAcidente, CATAgentesCausadores.CodAgenteCausador as codAgntCausador " +
                                    "FROM afpai07 " +
                                    "LEFT JOIN afpai09 on afpai07.CODEMP = afpai09.CODEMP and afpai07.CODFIRMA = afpai09.CODFIRMA and afpai07.CHAPA = afpai09.CHAPA " +
                                    "INNER JOIN cat on afpai07.CODEMP = CAT.CODEMP and afpai07.CODFIRMA = CAT.CODFIRMA and afpai07.chapa = CAT.Acidentado " +
                                    "INNER JOIN CATAgentesCausadores on cat.codigo = CATAgentesCausadores.CodigoCAT " +
                                    "WHERE afpai07.ANO = @Ano and afpai07.MES = @Mes and afpai07.NaoGerarEsocial = 0"

                ' Internacao and Afastar give 'S' for 1, 'N' for 0 and NULL for anything else.
                ' dscCompLesao is not selected, so its copy below keeps the S2210Mapping default.
                Dim selectParte5c = "SELECT afpai09.id AS IDTrabalhador, cat.codigo AS IDAcidente, CAT_ATESTADO.DataAtendimento AS dtAtendimento, CAT_ATESTADO.HoraAtendimento AS hrAtendimento, CASE WHEN CAT_ATESTADO.Internacao = 1 THEN 'S' WHEN CAT_ATESTADO.Internacao = 0 THEN 'N' ELSE NULL END AS indInternacao, CAT_ATESTADO.DuracaoTratamento AS durTrat, CASE WHEN CAT_ATESTADO.Afastar = 1 THEN 'S' WHEN CAT_ATESTADO.Afastar = 0 THEN 'N' ELSE NULL END AS indAfast, CAT_ATESTADO.Lesao as dscLesao, CAT_ATESTADO.Diagnostico AS diagProvavel, CAT_ATESTADO.Cid AS codCID, CAT_ATESTADO.Obs AS observacao " +
                                    "FROM afpai07 " +
                                    "LEFT JOIN afpai09 ON afpai07.CODEMP = afpai09.CODEMP AND afpai07.CODFIRMA = afpai09.CODFIRMA AND afpai07.CHAPA = afpai09.CHAPA " +
                                    "INNER JOIN cat ON afpai07.CODEMP = CAT.CODEMP AND afpai07.CODFIRMA = CAT.CODFIRMA AND afpai07.chapa = CAT.Acidentado " +
                                    "INNER JOIN CAT_ATESTADO ON cat.codigo = CAT_ATESTADO.CodigoCAT " +
                                    "LEFT JOIN FolhaAuxiliar.dbo.Tabela17 ON Cast(CAT_ATESTADO.Lesao as nvarchar(255)) = cast(Tabela17.codigo as nvarchar(255)) " +
                                    "WHERE afpai07.ANO = @Ano AND afpai07.MES = @Mes AND afpai07.NaoGerarEsocial = 0"

                ' The emitter details come from the professional linked through
                ' CAT_ATESTADO.CodigoMedico. An atestado without a matching professional gives no
                ' row here, and the four emitter fields then fall back to the blank values.
                Dim selectParte5d = "SELECT afpai09.id AS IDTrabalhador, cat.codigo AS IDAcidente, ProfissionalSaude.NOME as nmEmit, ProfissionalSaude.ORGAOCLASSE as ideOC, ProfissionalSaude.NUMEROINSCRICAO as nrOC, ProfissionalSaude.UF as ufOC " +
                                    "FROM afpai07 " +
                                    "LEFT JOIN afpai09 ON afpai07.CODEMP = afpai09.CODEMP AND afpai07.CODFIRMA = afpai09.CODFIRMA AND afpai07.CHAPA = afpai09.CHAPA " +
                                    "INNER JOIN cat ON afpai07.CODEMP = CAT.CODEMP AND afpai07.CODFIRMA = CAT.CODFIRMA AND afpai07.chapa = CAT.Acidentado " +
                                    "INNER JOIN CAT_ATESTADO on cat.codigo = CAT_ATESTADO.CodigoCAT " +
                                    "INNER JOIN ProfissionalSaude on ProfissionalSaude.ID = CAT_ATESTADO.CodigoMedico " +
                                    "WHERE afpai07.ANO = @Ano AND afpai07.MES = @Mes AND afpai07.NaoGerarEsocial = 0"

                ' This query selects only the two keys and leaves out the TIPOPREV filter. It is
                ' used below to test whether the worker has any accident in the period.
                Dim selectParte10 = "SELECT afpai09.id AS IDTrabalhador, cat.codigo AS IDAcidente " +
                                    "FROM afpai07 " +
                                    "LEFT JOIN afpai09 ON afpai07.CODEMP = afpai09.CODEMP AND afpai07.CODFIRMA = afpai09.CODFIRMA AND afpai07.CHAPA = afpai09.CHAPA " +
                                    "INNER JOIN cat ON afpai07.CODEMP = CAT.CODEMP AND afpai07.CODFIRMA = CAT.CODFIRMA AND afpai07.chapa = CAT.Acidentado " +
                                    "WHERE afpai07.ANO = @Ano AND afpai07.MES = @Mes AND afpai07.NaoGerarEsocial = 0"

                ' Each result is materialised with ToList before matching starts, so the nine
                ' queries run one after another on the same connection and all of their rows stay
                ' in memory during the loop.
                Dim ListFolhas As List(Of S2210Mapping) = con.Query(Of S2210Mapping)(selectParte1, parametros).ToList
                Dim ListCAT As List(Of S2210Mapping) = con.Query(Of S2210Mapping)(selectParte2, parametros).ToList
                Dim ListLocal As List(Of S2210Mapping) = con.Query(Of S2210Mapping)(selectParte3, parametros).ToList
                Dim ListLocalCNPJ As List(Of S2210Mapping) = con.Query(Of S2210Mapping)(selectParte4, parametros).ToList
                Dim ListPartesCorpo As List(Of S2210Mapping) = con.Query(Of S2210Mapping)(selectParte5a, parametros).ToList
                Dim ListAgentescausadores As List(Of S2210Mapping) = con.Query(Of S2210Mapping)(selectParte5b, parametros).ToList
                Dim ListAtestado As List(Of S2210Mapping) = con.Query(Of S2210Mapping)(selectParte5c, parametros).ToList
                Dim ListMedico As List(Of S2210Mapping) = con.Query(Of S2210Mapping)(selectParte5d, parametros).ToList
                Dim ListAno As List(Of S2210Mapping) = con.Query(Of S2210Mapping)(selectParte10, parametros).ToList


                ' Each pass handles one worker-and-accident row of the first query, so the output
                ' keeps that query's order and row count.
                For Each lista In ListFolhas

                    ' A fresh mapping is filled instead of reusing lista, so only the fields
                    ' assigned below reach the result.
                    Dim mapping As New S2210Mapping
                    mapping.IDTrabalhador = lista.IDTrabalhador
                    mapping.IDAcidente = lista.IDAcidente
                    mapping.nome = lista.nome
                    mapping.cpf = lista.cpf
                    mapping.matricula = lista.matricula
                    mapping.codCateg = lista.codCateg

                    ' Each field repeats the same two-key filter over its list. When nothing
                    ' matches, DefaultIfEmpty supplies a blank S2210Mapping, so SingleOrDefault
                    ' never returns Nothing and the property read always succeeds; the field
                    ' simply gets the blank value. If two rows match, SingleOrDefault throws, and
                    ' the whole call ends in the Catch with an empty list. Any change to the
                    ' matching keys has to be made on every line.
                    mapping.dtAcid = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.dtAcid
                    mapping.tpAcid = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.tpAcid
                    ' RemoveDoisPontos runs even when no row matched, and in that case it receives
                    ' the blank mapping's hrAcid and hrsTrabAntesAcid.
                    mapping.hrAcid = RemoveDoisPontos(ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.hrAcid)
                    mapping.hrsTrabAntesAcid = RemoveDoisPontos(ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.hrsTrabAntesAcid)
                    mapping.tpCat = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.tpCat
                    mapping.indCatObito = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.indCatObito
                    mapping.dtObito = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.dtObito
                    mapping.indComunPolicia = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.indComunPolicia
                    mapping.codSitGeradora = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.codSitGeradora
                    mapping.iniciatCAT = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.iniciatCAT
                    mapping.obsCAT = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.obsCAT
                    mapping.ultDiaTrab = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.ultDiaTrab
                    mapping.houveAfast = ListCAT.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.houveAfast

                    ' The location fields use the same single-row rule on the third query. An
                    ' accident missing from that query, such as one whose municipality had no
                    ' CidadeIBGE match, gets blank values for all of these fields.
                    mapping.tpLocal = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.tpLocal
                    mapping.dscLocal = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.dscLocal
                    mapping.tpLograd = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.tpLograd
                    mapping.dscLograd = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.dscLograd
                    mapping.nrLograd = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.nrLograd
                    mapping.complemento = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.complemento
                    mapping.bairro = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.bairro
                    mapping.cep = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.cep
                    mapping.codMunic = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.codMunic
                    mapping.uf = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.uf
                    mapping.pais = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.pais
                    mapping.codPostal = ListLocal.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.codPostal

                    mapping.tpInsc_ideLocalAcid = ListLocalCNPJ.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.tpInsc_ideLocalAcid
                    mapping.nrInsc_ideLocalAcid = ListLocalCNPJ.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.nrInsc_ideLocalAcid

                    ' FirstOrDefault accepts the many rows per accident that these two queries can
                    ' return. Neither query has an ORDER BY, so which row comes first depends on
                    ' the order the database returns them. codParteAting and lateralidade are
                    ' looked up separately, but they use the same list with the same filter, so
                    ' both come from the same row.
                    mapping.codParteAting = ListPartesCorpo.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).FirstOrDefault.codParteAting
                    mapping.lateralidade = ListPartesCorpo.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).FirstOrDefault.lateralidade

                    mapping.codAgntCausador = ListAgentescausadores.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).FirstOrDefault.codAgntCausador

                    ' The atestado and emitter lookups use SingleOrDefault. An accident with two
                    ' CAT_ATESTADO rows therefore throws here and empties the whole result.
                    mapping.dtAtendimento = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.dtAtendimento
                    ' The hour is kept in a local so that RemoveDoisPontos is called only on a
                    ' non-empty value. When the hour is null or empty, mapping.hrAtendimento is
                    ' never assigned and keeps its default.
                    Dim hrAtendimento As String = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.hrAtendimento
                    If Not String.IsNullOrEmpty(hrAtendimento) Then
                        mapping.hrAtendimento = RemoveDoisPontos(hrAtendimento)
                    End If
                    mapping.indInternacao = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.indInternacao
                    mapping.durTrat = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.durTrat
                    mapping.indAfast = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.indAfast
                    mapping.dscLesao = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.dscLesao
                    mapping.dscCompLesao = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.dscCompLesao
                    mapping.diagProvavel = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.diagProvavel
                    mapping.codCID = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.codCID
                    mapping.observacao = ListAtestado.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.observacao
                    mapping.nmEmit = ListMedico.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.nmEmit
                    mapping.ideOC = ListMedico.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.ideOC
                    mapping.nrOC = ListMedico.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.nrOC
                    mapping.ufOC = ListMedico.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.ufOC

                    ' qtd counts the rows for the worker alone, across all of their accidents, and
                    ' only decides whether the assignment below runs. With no row for the worker,
                    ' nrRecCatOrig is never assigned and keeps the new mapping's value.
                    Dim qtd As Integer = ListAno.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador)).Count
                    If qtd > 0 Then
                        ' This match uses IDTrabalhador and IDAcidente, so a worker with two
                        ' accidents in the month gets the row of each accident.
                        mapping.nrRecCatOrig = ListAno.Where(Function(x) (x.IDTrabalhador = lista.IDTrabalhador) And (x.IDAcidente = lista.IDAcidente)).DefaultIfEmpty(New S2210Mapping).SingleOrDefault.nrRecCatOrig
                    End If

                    ' The mapping is added even when every lookup fell back to the blank row, so
                    ' every row of the first query appears in the result.
                    retorno.Add(mapping)
                Next

                Return retorno
            End Using

        Catch ex As Exception
            ' Any failure, whether from the connection, the SQL or a duplicate match, is shown in
            ' a modal MsgBox. The empty list returned next looks the same to the caller as a
            ' period with no accidents.
            MsgBox(ex.ToString)
            Dim model As New List(Of S2210Mapping)
            Return model
        End Try

    End Function

End Class
