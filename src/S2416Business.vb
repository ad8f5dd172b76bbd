' Loads beneficiary benefit data from the payroll connection (Connection().banco) and stored S2416
' rows from the bancoESocial connection. It compares the two for each (IDTrabalhador, nrBeneficio)
' pair and turns differences into S2416Mapping records to generate or into Evento rows for a grid.
' RETORNA_DADOS is the main path: it calls ListESocial, ListFolha and S2410Business.ListESocial,
' and it generates nothing until the S2410 list holds a record with idTipoRetorno SUCESSO.
' mostraGridS2416 runs the same comparison over lists the caller passes in, while Insert,
' UpdateEventoProcessado and UpdateEventoAceito write results back. The class has no fields, but
' its methods read shared values such as Ano, Mes, tipoAmbiente, versaoEsocial and CNPJEmpregador,
' and these must be set before the readers run.
Imports System.Data.SqlClient
Imports Dapper

''' <summary>
''' Every method gets its connection from a new Connection instance and disposes it through Using
''' when the method exits, whether it returns or throws. Because nothing is kept between calls,
''' instances are interchangeable, which is why RETORNA_DADOS can create a new S2416Business for
''' each list it reads.
''' </summary>
Public Class S2416Business
    ''' <summary>
    ''' Returns a one-element list filled with literal values, except verProc, which comes from the
    ''' shared versaoAplicativoEsocial. The record is marked as an original event (indRetif 1) and
    ''' has an empty nrRecibo.
    ''' </summary>
    Public Function [Get]() As List(Of S2416Mapping)
        Try
            Using banco As SqlConnection = New Connection().banco
                Dim sql As String = ""

                Dim folha As New List(Of S2416Mapping)

                folha.Add(New S2416Mapping() With {
                                .indRetif = 1,
                                .nrRecibo = "",
                                .tpAmb = 2,
                                .procEmi = 1,
                                .verProc = versaoAplicativoEsocial,
                                .tpInsc = 1,
                                .nrInsc = "11222333",
                                .Cpf = "12345678909",
                                .nrBeneficio = "123456789",
                                .dtAltBeneficio = "2020-05-01",
                                .tpBeneficio = "0101",
                                .tpPlanRP = 1,
                                .dsc = "ola dessc",
                                .indSuspensao = "S",
                                .tpPenMorte = 1,
                                .mtvSuspensao = "99",
                                .dscSuspensao = "teste de dscSuspensao"
                            })

                Return folha
            End Using
        Catch ex As Exception
            ' Unlike the other readers here, this one shows no message; the caller just receives
            ' Nothing.
            Return Nothing
        End Try
    End Function

    Public Function Insert(s2416 As S2416Mapping, IDTipoRetono As Integer) As Boolean
        Try
            Using bancoESocial As SqlConnection = New Connection().bancoESocial
                ' The column list and the VALUES list are matched by position, so adding, removing
                ' or moving a column needs the same change in both. A name in VALUES that s2416
                ' has no property for makes Dapper throw, which ends in the Catch below. Because
                ' IDTipoRetono is an Integer, the concatenation can only insert digits; for
                ' example, a value of 3 puts the literal 3 in the IDTipoRetorno slot.
                Dim sql As String =
                "INSERT " &
                "INTO S2416( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, Cpf, nrBeneficio, dtAltBeneficio, tpBeneficio, tpPlanRP, dsc, indSuspensao, tpPenMorte, mtvSuspensao, dscSuspensao, tpAmb, verProc, versaoEsocial, excluido, IDTrabalhador, nrRecibo, nmBeneficiario, nmTrab, tpInsc, nrInsc, indRetif, procEmi) " &
                "VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, " & IDTipoRetono & ", @IDOperacao, @numeroRecibo, @Cpf, @nrBeneficio, @dtAltBeneficio, @tpBeneficio, @tpPlanRP, @dsc, @indSuspensao, @tpPenMorte, @mtvSuspensao, @dscSuspensao, @tpAmb, @verProc, @versaoEsocial, 0, @IDTrabalhador, @nrRecibo, @nmBeneficiario, @nmTrab, @tpInsc, @nrInsc, @indRetif, @procEmi)"
                ' Execute returns the number of affected rows, so a successful single-row insert
                ' gives 1 and therefore True; a count of 0 means nothing was written.
                Dim resposta As Boolean = bancoESocial.Execute(sql, s2416) <> 0
                Return resposta
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the outcome of processing on the S2416 row identified by IdESocial. Both branches
    ''' set retornoProcessamento, mensagemProcessamento and idTipoRetorno. Only the True branch also
    ''' overwrites numeroRecibo, so a failed processing leaves any receipt already stored in place.
    ''' The affected count in retorno is not checked, so True comes back whenever Execute finishes,
    ''' even if no row matched IdESocial. False comes back only after an exception, which is shown
    ''' as a critical message box.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using bancoESocial As SqlConnection = New Connection().bancoESocial
                Dim sql As String
                Dim retorno As Integer

                If retornoProcessamento = True Then
                    ' Each @name is filled from the member of the anonymous object below with the
                    ' same name, so the names must stay in step with the SQL or Dapper throws.
                    sql = "UPDATE S2416 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"

                    retorno = bancoESocial.Execute(sql, New With {
                                                        .retornoProcessamento = retornoProcessamento,
                                                        .mensagemProcessamento = mensagemProcessamento,
                                                        .idTipoRetorno = idTipoRetorno,
                                                        .numeroRecibo = numeroRecibo,
                                                        .IdESocial = IdESocial
                                                  })
                    Return True
                Else
                    ' This branch stores retornoProcessamento as False. The anonymous object
                    ' leaves out numeroRecibo because this statement does not use it.
                    sql = "UPDATE S2416 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"

                    retorno = bancoESocial.Execute(sql, New With {
                                                        .retornoProcessamento = retornoProcessamento,
                                                        .mensagemProcessamento = mensagemProcessamento,
                                                        .idTipoRetorno = idTipoRetorno,
                                                        .IdESocial = IdESocial
                                                  })
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns, for each (IDTrabalhador, nrBeneficio) pair, the S2416 row with the latest dataHora
    ''' in the current tipoAmbiente. The subquery finds MAX(datahora) per pair and the join keeps
    ''' the rows with that time. For example, with rows at 10:00 and 11:00 for worker 7 and benefit
    ''' A, only the 11:00 row is returned. If two rows of one pair share the latest dataHora, both
    ''' come back, and SingleOrDefault then throws in RETORNA_DADOS and mostraGridS2416. On error it
    ''' shows a message box and returns Nothing.
    ''' </summary>
    Public Function ListESocial() As List(Of S2416Mapping)
        Try
            Using banco As SqlConnection = New Connection().bancoESocial

                ' tipoAmbiente is concatenated into the text rather than passed as a parameter,
                ' and only the subquery filters on it. The outer S2416 rows are matched by worker,
                ' benefit and time alone, so a row from another tpAmb with exactly the same three
                ' values would also be returned.
                Dim sql As String = "SELECT S2416.* FROM S2416 " &
                                        "INNER JOIN( " &
                                        "SELECT S2416.IDTrabalhador, S2416.nrBeneficio, MAX( datahora) AS datahora " &
                                        "FROM S2416 WHERE tpAmb = " & tipoAmbiente & " " &
                                        "GROUP BY IDTrabalhador, S2416.nrBeneficio) AS tb1 ON S2416.IDTrabalhador = tb1.IDTrabalhador AND S2416.dataHora = tb1.datahora and tb1.nrBeneficio = S2416.nrBeneficio"

                ' Dapper maps result columns to S2416Mapping properties by name; a column with no
                ' matching property is ignored.
                Dim folha As List(Of S2416Mapping) = banco.Query(Of S2416Mapping)(sql).ToList

                Return folha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the payroll side of the comparison for the month given by the shared Ano and Mes.
    ''' Three queries over AFPAI09 and TrabalhadorBeneficioPrevidenciario run with the same
    ''' parameters. The first decides which benefits appear; the second supplies tpBeneficio,
    ''' tpPlanRP and indSuspensao, and the third supplies tpPenMorte. The results are merged in
    ''' memory by (IDTrabalhador, nrBeneficio). If any query or conversion fails, it shows a message
    ''' box and returns Nothing.
    ''' </summary>
    Public Function ListFolha() As List(Of S2416Mapping)
        Try
            Using banco As SqlConnection = New Connection().banco
                Dim folha As New List(Of S2416Mapping)
                Dim afpai09Mapping As List(Of S2416Mapping)
                Dim afpai09Auxiliar As List(Of S2416Mapping)
                Dim beneficioAuxiliar As List(Of S2416Mapping)

                ' Each row is one non-deleted benefit of a worker who has an AFPAI07 movement in
                ' the month with TIPMOVTO in the listed set, NaoGerarEsocial = 0 and ATIVID = 0.
                ' Because the WHERE tests AFPAI07 columns, a worker with no matching AFPAI07 row
                ' is dropped, so the LEFT JOIN behaves like an inner join. If a worker has several
                ' qualifying AFPAI07 rows, the benefit row repeats, and the loop below copies each
                ' repeat into the result.
                Dim sql09 As String = _
                    "SELECT " & _
                    "AFPAI09.ID AS IDTrabalhador, " & _
                    "TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, " &
                    "AFPAI09.CPF as cpf, " & _
                    "AFPAI09.NOME AS nmBeneficiario, " & _
                    "cast(AFPAI09.CHAPA as nvarchar(255)) + '-" & CodigoEstabelecimento & "' AS matricula " & _
                    "FROM AFPAI09 " & _
                    "LEFT JOIN AFPAI07 ON " & _
                        "AFPAI09.CODEMP = AFPAI07.CODEMP AND " & _
                        "AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND " & _
                        "AFPAI09.CHAPA = AFPAI07.chapa " & _
                    "INNER JOIN TrabalhadorBeneficioPrevidenciario ON " & _
                        "AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND " & _
                        "AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND " & _
                        "TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA " & _
                    "WHERE " & _
                        "AFPAI07.ano = @Ano AND " & _
                        "AFPAI07.mes = @Mes  and " & _
                        "TrabalhadorBeneficioPrevidenciario.DELETADO is null AND " & _
                        "AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) " &
                        " and AFPAI07.NaoGerarEsocial = 0 and afpai07.ATIVID = 0"

                ' Ano and Mes go through CInt before binding, so a non-numeric value throws here
                ' and the method returns Nothing. The same anonymous object supplies @Ano and @Mes
                ' to all three queries.
                Dim parametros = New With {.Ano = CInt(Ano), .Mes = CInt(Mes)}

                ' afpai09Mapping fixes which benefits are in the result and in what order; the
                ' other two lists only fill fields for pairs already present here.
                afpai09Mapping = banco.Query(Of S2416Mapping)(sql09, parametros).ToList

                ' This query has neither the TIPMOVTO filter nor the NaoGerarEsocial test, so it
                ' can return pairs that are missing from the first list; those rows are never
                ' looked up. The INNER JOIN on TrabalhadorAdmissao drops any benefit whose worker
                ' has no admission row, which leaves tpBeneficio and tpPlanRP at the S2416Mapping
                ' defaults for that benefit. indSuspensao is the literal 'N' for every row. dsc is
                ' not selected, so it stays at whatever S2416Mapping starts with.
                Dim sqlBeneficioAuxiliar As String =
                    "SELECT " &
                    "AFPAI09.ID AS IDTrabalhador, " &
                    "TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, " &
                    "TrabalhadorBeneficioPrevidenciario.TipoBeneficio AS tpBeneficio, " &
                    "TrabalhadorAdmissao.tpPlanRP, " &
                    "'N' AS indSuspensao " &
                    "FROM AFPAI09 " &
                    "LEFT JOIN AFPAI07 ON " &
                        "AFPAI09.CODEMP = AFPAI07.CODEMP AND " &
                        "AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND " &
                        "AFPAI09.CHAPA = AFPAI07.chapa " &
                    "INNER JOIN TrabalhadorBeneficioPrevidenciario ON " &
                        "AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND " &
                        "AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND " &
                        "TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA " &
                    "INNER JOIN TrabalhadorAdmissao on " &
                        "afpai09.CODEMP = TrabalhadorAdmissao.CODEMP and " &
                        "TrabalhadorAdmissao.CODFIRMA = afpai09.CODFIRMA and " &
                        "TrabalhadorAdmissao.CHAPA = afpai09.CHAPA " &
                    "WHERE " &
                    "AFPAI07.ano = @Ano AND " &
                    "AFPAI07.mes = @Mes AND " &
                    "TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL and " &
                    "afpai07.ATIVID = 0"
                beneficioAuxiliar = banco.Query(Of S2416Mapping)(sqlBeneficioAuxiliar, parametros).ToList

                ' Supplies only tpPenMorte. It has neither the ATIVID nor the TIPMOVTO test, so
                ' any movement of the worker in the month, together with a non-deleted benefit, is
                ' enough to return the pair.
                Dim sqlPensaoMorte As String =
                    "SELECT " &
                    "AFPAI09.ID AS IDTrabalhador, " &
                    "TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, " &
                    "TrabalhadorBeneficioPrevidenciario.TipoPensaoMorte as tpPenMorte " &
                    "FROM AFPAI09 " &
                    "LEFT JOIN AFPAI07 ON " &
                        "AFPAI09.CODEMP = AFPAI07.CODEMP AND " &
                        "AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND " &
                        "AFPAI09.CHAPA = AFPAI07.chapa " &
                    "INNER JOIN TrabalhadorBeneficioPrevidenciario ON " &
                        "AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND " &
                        "AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND " &
                        "TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA " &
                    "WHERE " &
                    "AFPAI07.ano = @Ano AND " &
                    "AFPAI07.mes = @Mes AND " &
                    "TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL"
                afpai09Auxiliar = banco.Query(Of S2416Mapping)(sqlPensaoMorte, parametros).ToList()

                ' Each main row becomes a new S2416Mapping, and fields not copied here, such as
                ' mtvSuspensao and dscSuspensao, keep the type's defaults. Every field lookup
                ' scans an auxiliary list again, so each payroll row costs five linear scans: four
                ' over beneficioAuxiliar and one over afpai09Auxiliar.
                For Each beneficiario As S2416Mapping In afpai09Mapping
                    Dim x As New S2416Mapping

                    x.IDTrabalhador = beneficiario.IDTrabalhador
                    x.nmBeneficiario = beneficiario.nmBeneficiario
                    x.Cpf = beneficiario.Cpf
                    x.nrBeneficio = beneficiario.nrBeneficio
                    ' DefaultIfEmpty supplies a blank S2416Mapping when the auxiliary list has no
                    ' row for the pair, so the field takes that object's default instead of
                    ' failing on Nothing. FirstOrDefault takes the first row when the pair appears
                    ' twice, for example with two TrabalhadorAdmissao rows or two AFPAI07 rows for
                    ' the month.
                    x.tpBeneficio = beneficioAuxiliar.Where(Function(y) y.IDTrabalhador = beneficiario.IDTrabalhador And y.nrBeneficio = beneficiario.nrBeneficio).DefaultIfEmpty(New S2416Mapping()).FirstOrDefault.tpBeneficio
                    x.tpPlanRP = beneficioAuxiliar.Where(Function(y) y.IDTrabalhador = beneficiario.IDTrabalhador And y.nrBeneficio = beneficiario.nrBeneficio).DefaultIfEmpty(New S2416Mapping()).FirstOrDefault.tpPlanRP
                    x.dsc = beneficioAuxiliar.Where(Function(y) y.IDTrabalhador = beneficiario.IDTrabalhador And y.nrBeneficio = beneficiario.nrBeneficio).DefaultIfEmpty(New S2416Mapping()).FirstOrDefault.dsc
                    x.indSuspensao = beneficioAuxiliar.Where(Function(y) y.IDTrabalhador = beneficiario.IDTrabalhador And y.nrBeneficio = beneficiario.nrBeneficio).DefaultIfEmpty(New S2416Mapping()).FirstOrDefault.indSuspensao
                    ' tpPenMorte comes from the third query, and a pair missing there gets the
                    ' default through the same DefaultIfEmpty pattern.
                    x.tpPenMorte = afpai09Auxiliar.Where(Function(y) y.IDTrabalhador = beneficiario.IDTrabalhador And y.nrBeneficio = beneficiario.nrBeneficio).DefaultIfEmpty(New S2416Mapping()).FirstOrDefault.tpPenMorte

                    folha.Add(x)
                Next

                ' The list is empty, not Nothing, when the first query finds no benefit for the
                ' month.
                Return folha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Produces the S2416Mapping records to generate. Without listaNumeroRecibo, it builds original
    ''' events (indRetif 1) in two cases: benefits whose payroll data differs from the last accepted
    ''' record, and every pair whose latest S2416 row was rejected. With a list, it builds
    ''' rectifications (indRetif 2) for the sent events the list names. The data comes from three
    ''' new reads, and errors are rethrown rather than turned into Nothing.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2416Mapping)
        Try
            Dim RETORNO As New List(Of S2416Mapping)
            ' The three reads run one after another on separate connections. listESocialPrimario
            ' comes from S2410Business and holds S2410Mapping rows, which are compared field by
            ' field with payroll rows below.
            Dim listESocial As List(Of S2416Mapping) = New S2416Business().ListESocial()
            Dim listFolha As List(Of S2416Mapping) = New S2416Business().ListFolha()
            Dim listESocialPrimario As List(Of S2410Mapping) = New S2410Business().ListESocial()
            Dim dataReferencia As String = ""
            ' dataReferencia is kept as a string. With possuiAlteracaoData set, it is
            ' DataAlteracao formatted as a zero-padded yyyy-MM-dd. Otherwise it is the first day
            ' of the payroll month built from Ano and Mes as they stand, so a Mes of 7 gives a
            ' middle part of 7, not 07. The string is later parsed by Convert.ToDateTime whenever
            ' a record is built.
            If possuiAlteracaoData Then
                dataReferencia = DataAlteracao.Value.ToString("yyyy-MM-dd")
            Else
                dataReferencia = Ano & "-" & Mes & "-01"
            End If

            If IsNothing(listaNumeroRecibo) Then
                ' Nothing is generated until at least one listESocialPrimario record has
                ' idTipoRetorno 1. If any of the three lists came back Nothing, this .Count or the
                ' loops below throw and the error is passed on to the caller.
                If listESocialPrimario.Count = 0 OrElse listESocialPrimario.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO).Count < 1 Then
                    Return RETORNO
                End If

                ' First pass, one decision per payroll benefit. If there is no S2416 history at
                ' all, or none for this pair, the benefit is compared with its S2410 record;
                ' otherwise it is compared with its own latest S2416 row. A record is added only
                ' when that reference row has idTipoRetorno SUCESSO, is not excluido, and differs
                ' in at least one compared field.
                For Each benef In listFolha
                    ' An empty listESocial means no S2416 row exists yet in the current
                    ' tipoAmbiente, so every benefit falls back to its S2410 record.
                    If listESocial.Count = 0 Then
                        ' SingleOrDefault throws if listESocialPrimario holds more than one record
                        ' for the pair, and the error is passed on to the caller.
                        Dim y = listESocialPrimario.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                        If Not IsNothing(y) Then
                            ' auxiliar requires the S2410 record to be accepted and not deleted;
                            ' otherwise the benefit produces nothing in this pass.
                            Dim auxiliar = y.idTipoRetorno = TipoRetorno.SUCESSO And Not y.excluido
                            If auxiliar Then
                                Dim alt As Integer = 0
                                ' Only tpPlanRP, Cpf, nrBeneficio, tpBeneficio, dsc and tpPenMorte
                                ' are compared, so indSuspensao, mtvSuspensao, dscSuspensao and
                                ' nmBeneficiario can change without producing a record. For
                                ' example, payroll tpBeneficio 0101 against a stored 0102 sets alt
                                ' to 1 and adds one record, while identical values in all six
                                ' fields add nothing. nrBeneficio is part of the lookup key, so it
                                ' always matches here.
                                If benef.tpPlanRP <> y.tpPlanRP Or
                                    benef.Cpf <> y.Cpf Or
                                    benef.nrBeneficio <> y.nrBeneficio Or
                                    benef.tpBeneficio <> y.tpBeneficio Or
                                    benef.dsc <> y.dsc Or
                                    benef.tpPenMorte <> y.tpPenMorte Then
                                    alt = 1
                                End If
                                If alt = 1 Then
                                    ' The new record takes its benefit data from the payroll row.
                                    ' nrRecibo is Nothing and indRetif is 1, which marks an
                                    ' original event rather than a rectification. nrInsc is the
                                    ' first eight characters of CNPJEmpregador, or fewer if the
                                    ' value is shorter.
                                    Dim alteracao As New S2416Mapping
                                    alteracao.IDOperacao = OperacaoEvento.INCLUSAO
                                    alteracao.indRetif = 1
                                    alteracao.nrRecibo = Nothing
                                    alteracao.tpAmb = tipoAmbiente
                                    alteracao.procEmi = 1
                                    alteracao.verProc = versaoAplicativoEsocial
                                    alteracao.versaoEsocial = versaoEsocial
                                    alteracao.Usuario = usuarioBanco
                                    alteracao.Maquina = Environment.MachineName
                                    alteracao.tpInsc = 1
                                    alteracao.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                    alteracao.Cpf = benef.Cpf
                                    ' The later assignment of the string dataReferencia overwrites
                                    ' this value. Convert.ToDateTime still runs first, though, so
                                    ' an unparsable dataReferencia throws here and the error is
                                    ' passed on.
                                    alteracao.dtAltBeneficio = Convert.ToDateTime(dataReferencia)
                                    alteracao.IDTrabalhador = benef.IDTrabalhador
                                    alteracao.nmBeneficiario = benef.nmBeneficiario
                                    alteracao.Cpf = benef.Cpf
                                    alteracao.nrBeneficio = benef.nrBeneficio
                                    alteracao.dtAltBeneficio = dataReferencia
                                    alteracao.tpBeneficio = benef.tpBeneficio
                                    alteracao.tpPlanRP = benef.tpPlanRP
                                    alteracao.dsc = benef.dsc
                                    alteracao.indSuspensao = benef.indSuspensao
                                    alteracao.tpPenMorte = benef.tpPenMorte
                                    alteracao.mtvSuspensao = benef.mtvSuspensao
                                    alteracao.dscSuspensao = benef.dscSuspensao
                                    RETORNO.Add(alteracao)
                                End If
                            End If
                        End If
                    Else
                        ' Matches on the (IDTrabalhador, nrBeneficio) pair, so this branch is taken
                        ' when the benefit has no S2416 row of its own, even if another benefit of
                        ' the same worker has one. Otherwise the Else compares against the pair's row.
                        If listESocial.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).Count = 0 Then
                            ' Same test as the empty-history branch, against the pair's S2410
                            ' record; SingleOrDefault throws if that list holds two records for
                            ' the pair.
                            Dim xy = listESocialPrimario.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                            If Not IsNothing(xy) Then
                                Dim auxiliar = xy.idTipoRetorno = TipoRetorno.SUCESSO And Not xy.excluido
                                If auxiliar Then
                                    Dim alt As Integer = 0
                                    If benef.tpPlanRP <> xy.tpPlanRP Or
                                        benef.Cpf <> xy.Cpf Or
                                        benef.nrBeneficio <> xy.nrBeneficio Or
                                        benef.tpBeneficio <> xy.tpBeneficio Or
                                        benef.dsc <> xy.dsc Or
                                        benef.tpPenMorte <> xy.tpPenMorte Then
                                        alt = 1
                                    End If
                                    If alt = 1 Then
                                        Dim alteracao As New S2416Mapping
                                        alteracao.IDOperacao = OperacaoEvento.INCLUSAO
                                        alteracao.indRetif = 1
                                        alteracao.nrRecibo = Nothing
                                        alteracao.tpAmb = tipoAmbiente
                                        alteracao.procEmi = 1
                                        alteracao.verProc = versaoAplicativoEsocial
                                        alteracao.versaoEsocial = versaoEsocial
                                        alteracao.Usuario = usuarioBanco
                                        alteracao.Maquina = Environment.MachineName
                                        alteracao.tpInsc = 1
                                        alteracao.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                        alteracao.Cpf = benef.Cpf
                                        alteracao.dtAltBeneficio = Convert.ToDateTime(dataReferencia)
                                        alteracao.IDTrabalhador = benef.IDTrabalhador
                                        alteracao.nmBeneficiario = benef.nmBeneficiario
                                        alteracao.Cpf = benef.Cpf
                                        alteracao.nrBeneficio = benef.nrBeneficio
                                        alteracao.dtAltBeneficio = dataReferencia
                                        alteracao.tpBeneficio = benef.tpBeneficio
                                        alteracao.tpPlanRP = benef.tpPlanRP
                                        alteracao.dsc = benef.dsc
                                        alteracao.indSuspensao = benef.indSuspensao
                                        alteracao.tpPenMorte = benef.tpPenMorte
                                        alteracao.mtvSuspensao = benef.mtvSuspensao
                                        alteracao.dscSuspensao = benef.dscSuspensao
                                        RETORNO.Add(alteracao)
                                    End If
                                End If
                            End If
                        Else
                            ' The pair has S2416 history, so its latest row is the reference
                            ' instead of the S2410 record. If that row is SUCESSO and not
                            ' excluido, a difference in the six fields adds a record.
                            Dim y = listESocial.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                            If Not IsNothing(y) Then
                                Dim auxiliar = y.idTipoRetorno = TipoRetorno.SUCESSO And Not y.excluido
                                If auxiliar Then
                                    Dim alt As Integer = 0
                                    If benef.tpPlanRP <> y.tpPlanRP Or
                                        benef.Cpf <> y.Cpf Or
                                        benef.nrBeneficio <> y.nrBeneficio Or
                                        benef.tpBeneficio <> y.tpBeneficio Or
                                        benef.dsc <> y.dsc Or
                                        benef.tpPenMorte <> y.tpPenMorte Then
                                        alt = 1
                                    End If
                                    If alt = 1 Then
                                        Dim alteracao As New S2416Mapping
                                        alteracao.IDOperacao = OperacaoEvento.INCLUSAO
                                        alteracao.indRetif = 1
                                        alteracao.nrRecibo = Nothing
                                        alteracao.tpAmb = tipoAmbiente
                                        alteracao.procEmi = 1
                                        alteracao.verProc = versaoAplicativoEsocial
                                        alteracao.versaoEsocial = versaoEsocial
                                        alteracao.Usuario = usuarioBanco
                                        alteracao.Maquina = Environment.MachineName
                                        alteracao.tpInsc = 1
                                        alteracao.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                        alteracao.Cpf = benef.Cpf
                                        alteracao.dtAltBeneficio = Convert.ToDateTime(dataReferencia)
                                        alteracao.IDTrabalhador = benef.IDTrabalhador
                                        alteracao.nmBeneficiario = benef.nmBeneficiario
                                        alteracao.Cpf = benef.Cpf
                                        alteracao.nrBeneficio = benef.nrBeneficio
                                        alteracao.dtAltBeneficio = dataReferencia
                                        alteracao.tpBeneficio = benef.tpBeneficio
                                        alteracao.tpPlanRP = benef.tpPlanRP
                                        alteracao.dsc = benef.dsc
                                        alteracao.indSuspensao = benef.indSuspensao
                                        alteracao.tpPenMorte = benef.tpPenMorte
                                        alteracao.mtvSuspensao = benef.mtvSuspensao
                                        alteracao.dscSuspensao = benef.dscSuspensao
                                        RETORNO.Add(alteracao)
                                    End If
                                Else
                                    Dim auxiliar2 = y.idTipoRetorno = TipoRetorno.SUCESSO And Not y.excluido
                                    If auxiliar2 Then
                                        Dim z = listESocialPrimario.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                                        If Not IsNothing(z) Then
                                            Dim y2 = z.idTipoRetorno = TipoRetorno.SUCESSO And Not z.excluido
                                            If y2 Then
                                                Dim alt2 As Integer = 0
                                                If benef.tpPlanRP <> y.tpPlanRP Or
                                                    benef.Cpf <> y.Cpf Or
                                                    benef.nrBeneficio <> y.nrBeneficio Or
                                                    benef.tpBeneficio <> y.tpBeneficio Or
                                                    benef.dsc <> y.dsc Or
                                                    benef.tpPenMorte <> y.tpPenMorte Then
                                                    alt2 = 1
                                                End If
                                                If alt2 = 1 Then
                                                    Dim alteracao As New S2416Mapping
                                                    alteracao.IDOperacao = OperacaoEvento.INCLUSAO
                                                    alteracao.indRetif = 1
                                                    alteracao.nrRecibo = Nothing
                                                    alteracao.tpAmb = tipoAmbiente
                                                    alteracao.procEmi = 1
                                                    alteracao.verProc = versaoAplicativoEsocial
                                                    alteracao.versaoEsocial = versaoEsocial
                                                    alteracao.Usuario = usuarioBanco
                                                    alteracao.Maquina = Environment.MachineName
                                                    alteracao.tpInsc = 1
                                                    alteracao.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                                    alteracao.Cpf = benef.Cpf
                                                    alteracao.dtAltBeneficio = Convert.ToDateTime(dataReferencia)
                                                    alteracao.IDTrabalhador = benef.IDTrabalhador
                                                    alteracao.nmBeneficiario = benef.nmBeneficiario
                                                    alteracao.Cpf = benef.Cpf
                                                    alteracao.nrBeneficio = benef.nrBeneficio
                                                    alteracao.dtAltBeneficio = dataReferencia
                                                    alteracao.tpBeneficio = benef.tpBeneficio
                                                    alteracao.tpPlanRP = benef.tpPlanRP
                                                    alteracao.dsc = benef.dsc
                                                    alteracao.indSuspensao = benef.indSuspensao
                                                    alteracao.tpPenMorte = benef.tpPenMorte
                                                    alteracao.mtvSuspensao = benef.mtvSuspensao
                                                    alteracao.dscSuspensao = benef.dscSuspensao
                                                    RETORNO.Add(alteracao)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' Second pass: every pair whose latest S2416 row is REJEITADOS gets a new original
                ' event with current payroll data, whether or not anything changed. The first pass
                ' adds nothing for such a pair because its latest row is not SUCESSO, so no
                ' payroll row is added by both passes. When listESocial is empty, this loop adds
                ' nothing.
                For Each benef In listFolha
                    ' SingleOrDefault throws if ListESocial returned two rows for the pair, and
                    ' the error is passed on to the caller.
                    Dim esoc = listESocial.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                    If Not IsNothing(esoc) Then
                        If esoc.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            Dim alteracao As New S2416Mapping
                            alteracao.IDOperacao = OperacaoEvento.INCLUSAO
                            alteracao.indRetif = 1
                            alteracao.nrRecibo = Nothing
                            alteracao.tpAmb = tipoAmbiente
                            alteracao.procEmi = 1
                            alteracao.verProc = versaoAplicativoEsocial
                            alteracao.versaoEsocial = versaoEsocial
                            alteracao.Usuario = usuarioBanco
                            alteracao.Maquina = Environment.MachineName
                            alteracao.tpInsc = 1
                            alteracao.nrInsc = Mid(CNPJEmpregador, 1, 8)
                            alteracao.Cpf = benef.Cpf
                            alteracao.dtAltBeneficio = Convert.ToDateTime(dataReferencia)
                            alteracao.IDTrabalhador = benef.IDTrabalhador
                            alteracao.nmBeneficiario = benef.nmBeneficiario
                            alteracao.Cpf = benef.Cpf
                            alteracao.nrBeneficio = benef.nrBeneficio
                            alteracao.dtAltBeneficio = dataReferencia
                            alteracao.tpBeneficio = benef.tpBeneficio
                            alteracao.tpPlanRP = benef.tpPlanRP
                            alteracao.dsc = benef.dsc
                            alteracao.indSuspensao = benef.indSuspensao
                            alteracao.tpPenMorte = benef.tpPenMorte
                            alteracao.mtvSuspensao = benef.mtvSuspensao
                            alteracao.dscSuspensao = benef.dscSuspensao
                            RETORNO.Add(alteracao)
                        End If
                    End If
                Next
            Else
                ' Rectification mode. Each IdESocial must be the latest row of its (IDTrabalhador,
                ' nrBeneficio) pair in the current tpAmb, because listESocial holds only those
                ' rows. Any other IdESocial leaves EnviadosEsocial Nothing, the next line throws,
                ' and the error is passed on to the caller.
                For Each benef In listaNumeroRecibo
                    Dim EnviadosEsocial As S2416Mapping = listESocial.Where(Function(x) x.IdESocial = benef.IdESocial).SingleOrDefault
                    ' Payroll is matched by IDTrabalhador and nrBeneficio. A pair repeated in
                    ' listFolha makes SingleOrDefault throw, and a pair absent from this month's
                    ' payroll is skipped without a message.
                    Dim EnviadosFolha As S2416Mapping = listFolha.Where(Function(x) x.IDTrabalhador = EnviadosEsocial.IDTrabalhador And x.nrBeneficio = EnviadosEsocial.nrBeneficio).SingleOrDefault

                    If Not IsNothing(EnviadosFolha) Then
                        ' The rectification points at the event being corrected through nrRecibo,
                        ' which is taken from the stored numeroRecibo, together with indRetif 2.
                        ' All benefit fields come from the current payroll row, not from what was
                        ' sent before.
                        Dim retificacao As New S2416Mapping
                        retificacao.IDOperacao = OperacaoEvento.INCLUSAO
                        retificacao.indRetif = 2
                        retificacao.nrRecibo = EnviadosEsocial.numeroRecibo
                        retificacao.tpAmb = tipoAmbiente
                        retificacao.procEmi = 1
                        retificacao.verProc = versaoAplicativoEsocial
                        retificacao.versaoEsocial = versaoEsocial
                        retificacao.Usuario = usuarioBanco
                        retificacao.Maquina = Environment.MachineName
                        retificacao.tpInsc = 1
                        retificacao.nrInsc = Mid(CNPJEmpregador, 1, 8)
                        retificacao.Cpf = EnviadosFolha.Cpf
                        retificacao.dtAltBeneficio = Convert.ToDateTime(dataReferencia)
                        retificacao.IDTrabalhador = EnviadosFolha.IDTrabalhador
                        retificacao.nmBeneficiario = EnviadosFolha.nmBeneficiario
                        retificacao.Cpf = EnviadosFolha.Cpf
                        retificacao.nrBeneficio = EnviadosFolha.nrBeneficio
                        retificacao.dtAltBeneficio = dataReferencia
                        retificacao.tpBeneficio = EnviadosFolha.tpBeneficio
                        retificacao.tpPlanRP = EnviadosFolha.tpPlanRP
                        retificacao.dsc = EnviadosFolha.dsc
                        retificacao.indSuspensao = EnviadosFolha.indSuspensao
                        retificacao.tpPenMorte = EnviadosFolha.tpPenMorte
                        retificacao.mtvSuspensao = EnviadosFolha.mtvSuspensao
                        retificacao.dscSuspensao = EnviadosFolha.dscSuspensao
                        RETORNO.Add(retificacao)
                    End If
                Next
            End If


            ' RETORNO is empty, not Nothing, when nothing qualifies, including when the S2410
            ' check returns early in generation mode.
            Return RETORNO
        Catch ex As exception
            ' The caller, S2416.Gera, shows the error and returns Nothing.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest S2416 row per worker, not per benefit, and keeps it only when
    ''' idTipoRetorno is 1 and excluido is not 1, ordered by dataHora. The filter applies after the
    ''' latest row is chosen, so a worker whose newest row is not accepted is left out even if an
    ''' older row was accepted. A worker with two benefits yields only the row or rows at the newest
    ''' dataHora. On error it shows a message box and returns Nothing.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S2416Mapping)
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                ' A row whose excluido is NULL is also dropped, since NULL <> 1 is not true in
                ' SQL. As in ListESocial, tipoAmbiente is concatenated into the subquery text and
                ' filters only there.
                Dim sql As String = "SELECT S2416.* FROM S2416 " &
                                    "INNER JOIN( " &
                                    "SELECT S2416.IDTrabalhador, MAX ( datahora) AS datahora FROM S2416 " &
                                    "WHERE tpAmb = " & tipoAmbiente & " " &
                                    "GROUP BY IDTrabalhador ) AS tb1 ON S2416.IDTrabalhador = tb1.IDTrabalhador AND S2416.dataHora = tb1.datahora WHERE S2416.idTipoRetorno = 1 AND S2416.excluido <> 1 " &
                                    "ORDER BY S2416.dataHora"

                Dim folha As List(Of S2416Mapping) = banco.Query(Of S2416Mapping)(sql).ToList
                Return folha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid view of S2416 events from lists the caller has already loaded, without
    ''' touching a database. It follows the decision tree of the generation mode of RETORNA_DADOS:
    ''' changed benefits appear as pending rows with NAO_GERADO. A second pass lists pairs whose
    ''' latest S2416 row is REJEITADOS or AGUARDANDO_PROCESSAMENTO, with their stored protocol,
    ''' message, receipt and IdESocial. Declared without a return type, it returns Object holding a
    ''' List(Of Evento).
    ''' </summary>
    Public Function mostraGridS2416(listESocial As List(Of S2416Mapping), listFolha As List(Of S2416Mapping), listESocialPrimario As List(Of S2410Mapping))
        Try
            Dim eventos As New List(Of Evento)
            Dim dataReferencia As String = Ano & "-" & Mes & "-01"
            ' Same check as in RETORNA_DADOS: with no S2410 record of idTipoRetorno SUCESSO, the
            ' grid is empty. A Nothing list throws here and ends in the Catch.
            If listESocialPrimario.Count = 0 OrElse listESocialPrimario.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO).Count < 1 Then
                Return eventos
            End If

            For Each benef In listFolha
                ' With no S2416 history at all, every payroll benefit is compared with its S2410
                ' record on the same six fields as RETORNA_DADOS.
                If listESocial.Count = 0 Then
                    Dim y = listESocialPrimario.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                    If Not IsNothing(y) Then
                        Dim auxiliar = y.idTipoRetorno = TipoRetorno.SUCESSO And Not y.excluido
                        If auxiliar Then
                            Dim alt As Integer = 0
                            If benef.tpPlanRP <> y.tpPlanRP Or
                            benef.Cpf <> y.Cpf Or
                            benef.nrBeneficio <> y.nrBeneficio Or
                            benef.tpBeneficio <> y.tpBeneficio Or
                            benef.dsc <> y.dsc Or
                            benef.tpPenMorte <> y.tpPenMorte Then
                                alt = 1
                            End If
                            If alt = 1 Then
                                ' A pending row has no protocol, receipt or Id, since nothing is
                                ' stored for it yet. Observacao joins the worker id, CPF, name and
                                ' benefit number with " - " for display.
                                Dim value As New Evento
                                value.Nome = "S2416"
                                value.Descricao = "Cadastro de Benefício - Entes Públicos - Alteração"
                                value.IniValid = ""
                                value.Grupo = New Utils().GetGrupo(value.Nome)
                                ' Grupo, Schema and XSD are all derived from the event name
                                ' through Utils. Schema appends to a fixed namespace prefix the
                                ' version that RetornaVersaoXSD returns for this XSD and
                                ' versaoEsocial.
                                value.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(value.Nome), versaoEsocial)
                                value.XSD = Utils.eventoXml(value.Nome)
                                value.Protocolo = ""
                                value.XmlRetorno = ""
                                value.IDOperacao = OperacaoEvento.INCLUSAO
                                value.SituacaoEnvio = "Aguardando Envio"
                                value.idTipoRetorno = TipoRetorno.NAO_GERADO
                                value.NumeroRecibo = ""
                                value.Observacao = benef.IDTrabalhador & " - " & benef.Cpf & " - " & benef.nmBeneficiario & " - " & benef.nrBeneficio
                                value.Id = ""
                                eventos.Add(value)
                            End If
                        End If
                    End If
                Else
                    ' Same split as in RETORNA_DADOS: a pair with no S2416 row of its own is
                    ' compared with its S2410 record, even when other pairs have history.
                    If listESocial.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).Count = 0 Then
                        Dim y = listESocialPrimario.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                        If Not IsNothing(y) Then
                            Dim auxiliar = y.idTipoRetorno = TipoRetorno.SUCESSO And Not y.excluido
                            If auxiliar Then
                                Dim alt As Integer = 0
                                If benef.tpPlanRP <> y.tpPlanRP Or
                            benef.Cpf <> y.Cpf Or
                            benef.nrBeneficio <> y.nrBeneficio Or
                            benef.tpBeneficio <> y.tpBeneficio Or
                            benef.dsc <> y.dsc Or
                            benef.tpPenMorte <> y.tpPenMorte Then
                                    alt = 1
                                End If
                                If alt = 1 Then
                                    Dim value As New Evento
                                    value.Nome = "S2416"
                                    value.Descricao = "Cadastro de Beneficiário - Entes Públicos - Alteração"
                                    value.IniValid = ""
                                    value.Grupo = New Utils().GetGrupo(value.Nome)
                                    value.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(value.Nome), versaoEsocial)
                                    value.XSD = Utils.eventoXml(value.Nome)
                                    value.Protocolo = ""
                                    value.XmlRetorno = ""
                                    value.IDOperacao = OperacaoEvento.INCLUSAO
                                    value.SituacaoEnvio = "Aguardando Envio"
                                    value.idTipoRetorno = TipoRetorno.NAO_GERADO
                                    value.NumeroRecibo = ""
                                    value.Observacao = benef.IDTrabalhador & " - " & benef.Cpf & " - " & benef.nmBeneficiario & " - " & benef.nrBeneficio
                                    value.Id = ""
                                    eventos.Add(value)
                                End If
                            End If
                        End If
                    Else
                        ' SingleOrDefault throws if ListESocial returned two rows for the pair,
                        ' and the Catch then replaces the whole grid with an empty list.
                        Dim y = listESocial.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                        If Not IsNothing(y) Then
                            Dim auxiliar = y.idTipoRetorno = TipoRetorno.SUCESSO And Not y.excluido
                            If auxiliar Then
                                Dim alt As Integer = 0
                                If benef.tpPlanRP <> y.tpPlanRP Or
                            benef.Cpf <> y.Cpf Or
                            benef.nrBeneficio <> y.nrBeneficio Or
                            benef.tpBeneficio <> y.tpBeneficio Or
                            benef.dsc <> y.dsc Or
                            benef.tpPenMorte <> y.tpPenMorte Then
                                    alt = 1
                                End If
                                If alt = 1 Then
                                    Dim value As New Evento
                                    value.Nome = "S2416"
                                    value.Descricao = "Cadastro de Beneficiário - Entes Públicos - Alteração"
                                    value.IniValid = ""
                                    value.Grupo = New Utils().GetGrupo(value.Nome)
                                    value.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(value.Nome), versaoEsocial)
                                    value.XSD = Utils.eventoXml(value.Nome)
                                    value.Protocolo = ""
                                    value.XmlRetorno = ""
                                    ' When the pair's own latest S2416 row is the reference, the
                                    ' grid row is labelled ALTERACAO with its own status text,
                                    ' while the record RETORNA_DADOS builds for the same case
                                    ' carries INCLUSAO.
                                    value.IDOperacao = OperacaoEvento.ALTERACAO
                                    value.SituacaoEnvio = "Alterarção"
                                    value.idTipoRetorno = TipoRetorno.NAO_GERADO
                                    value.NumeroRecibo = ""
                                    value.Observacao = benef.IDTrabalhador & " - " & benef.Cpf & " - " & benef.nmBeneficiario & " - " & benef.nrBeneficio
                                    value.Id = ""
                                    eventos.Add(value)
                                End If
                            Else
                                Dim auxiliar2 = y.idTipoRetorno = TipoRetorno.SUCESSO And Not y.excluido
                                If auxiliar2 Then
                                    Dim z = listESocialPrimario.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                                    If Not IsNothing(z) Then
                                        Dim y2 = z.idTipoRetorno = TipoRetorno.SUCESSO And Not z.excluido
                                        If y2 Then
                                            Dim alt2 As Integer = 0
                                            If benef.tpPlanRP <> z.tpPlanRP Or
                                benef.Cpf <> z.Cpf Or
                                benef.nrBeneficio <> z.nrBeneficio Or
                                benef.tpBeneficio <> z.tpBeneficio Or
                                benef.dsc <> z.dsc Or
                                benef.tpPenMorte <> z.tpPenMorte Then
                                                alt2 = 1
                                            End If
                                            If alt2 = 1 Then
                                                Dim value As New Evento
                                                value.Nome = "S2416"
                                                value.Descricao = "Cadastro de Beneficiário - Entes Públicos - Alteração"
                                                value.IniValid = ""
                                                value.Grupo = New Utils().GetGrupo(value.Nome)
                                                value.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(value.Nome), versaoEsocial)
                                                value.XSD = Utils.eventoXml(value.Nome)
                                                value.Protocolo = ""
                                                value.XmlRetorno = ""
                                                value.IDOperacao = OperacaoEvento.ALTERACAO
                                                value.SituacaoEnvio = "Alterarção"
                                                value.idTipoRetorno = TipoRetorno.NAO_GERADO
                                                value.NumeroRecibo = ""
                                                value.Observacao = benef.IDTrabalhador & " - " & benef.Cpf & " - " & benef.nmBeneficiario & " - " & benef.nrBeneficio
                                                value.Id = ""
                                                eventos.Add(value)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Second pass: pairs whose latest S2416 row is rejected or still awaiting processing
            ' are listed from that stored row, with Id set to its IdESocial. A latest row with any
            ' other idTipoRetorno, such as SUCESSO, adds nothing here.
            For Each benef In listFolha
                ' As above, a pair with two latest rows makes SingleOrDefault throw and empties
                ' the grid through the Catch.
                Dim esoc = listESocial.Where(Function(x) x.IDTrabalhador = benef.IDTrabalhador And x.nrBeneficio = benef.nrBeneficio).SingleOrDefault
                If Not IsNothing(esoc) Then
                    If esoc.idTipoRetorno = TipoRetorno.REJEITADOS Then
                        Dim value As New Evento
                        value.Nome = "S2416"
                        value.Descricao = "Cadastro de Beneficiário - Entes Públicos - Alteração"
                        value.IniValid = ""
                        value.Grupo = New Utils().GetGrupo(value.Nome)
                        value.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(value.Nome), versaoEsocial)
                        value.XSD = Utils.eventoXml(value.Nome)
                        value.Protocolo = esoc.Protocolo
                        value.XmlRetorno = esoc.mensagemProcessamento
                        ' IDOperacao is copied from the stored row rather than set, so the grid
                        ' shows the operation recorded with that row.
                        value.IDOperacao = esoc.IDOperacao
                        value.SituacaoEnvio = "Rejeitado"
                        value.idTipoRetorno = TipoRetorno.REJEITADOS
                        value.NumeroRecibo = esoc.numeroRecibo
                        value.Observacao = benef.IDTrabalhador & " - " & benef.Cpf & " - " & benef.nmBeneficiario & " - " & benef.nrBeneficio
                        value.Id = esoc.IdESocial
                        eventos.Add(value)
                    ElseIf esoc.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim value As New Evento
                        value.Nome = "S2416"
                        value.Descricao = "Cadastro de Beneficiário - Entes Públicos - Alteração"
                        value.IniValid = ""
                        value.Grupo = New Utils().GetGrupo(value.Nome)
                        value.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(value.Nome), versaoEsocial)
                        value.XSD = Utils.eventoXml(value.Nome)
                        value.Protocolo = esoc.Protocolo
                        value.XmlRetorno = esoc.mensagemProcessamento
                        value.IDOperacao = esoc.IDOperacao
                        value.SituacaoEnvio = "Aguardando Processamento"
                        value.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        value.NumeroRecibo = esoc.numeroRecibo
                        value.Observacao = benef.IDTrabalhador & " - " & benef.Cpf & " - " & benef.nmBeneficiario & " - " & benef.nrBeneficio
                        value.Id = esoc.IdESocial
                        eventos.Add(value)
                    End If
                End If
            Next

            Return eventos
        Catch ex As exception
            MsgBox(ex.ToString)
            Dim retorno As New List(Of Evento)
            Return retorno
        End Try
    End Function

    ''' <summary>
    ''' Writes s2416.protocolo into the logXml row whose id equals s2416.idESocial; the S2416 table
    ''' itself is not changed. True is returned whenever Execute finishes, even if no row matched.
    ''' False comes back only after an exception and its message box.
    ''' </summary>
    Public Function UpdateEventoAceito(s2416 As S2416Mapping) As Boolean
        Try
            Using bancoESocial As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial"

                Dim retorno As Integer = bancoESocial.Execute(sql, s2416)

                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every S2416 row with tpAmb 2. This fixed value is used instead of tipoAmbiente, so
    ''' the shared setting does not change which rows are removed. Returns True when at least one
    ''' row was deleted, and False both when none matched and on error, so False alone does not tell
    ''' the two cases apart.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using bancoESocial As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "delete from S2416 where tpAmb = 2"
                Dim retorno As Boolean = bancoESocial.Execute(sql) <> 0
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

End Class
