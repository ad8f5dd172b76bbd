' Builds the payment-report records for the period given by [Shared].Ano and [Shared].Mes, one
' S1210Mapping per employee CPF that has a payment in that month. ListFiltro loads every input
' list once. These are the employees, the records from the S1200, S2299, S2399, S1202 and S1207
' business classes, the movements, the dependants, and the alimony and health-plan rows. It then
' filters each list by CPF inside a single loop over the employees. For each employee it first
' gathers payment entries with tpPgto 1 to 5, and only when there are some does it build the
' income-tax complement: entries per tpCR with dependants, alimony deductions and health-plan
' values. TipoRendPensao holds the idTipoCalculo to tpRend mapping that groups alimony sums.
Imports BraleLio.[Shared]
Imports System.Web.Services
Imports ConnectionFactory = BraleLio.MySQLDB
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient
Imports Dapper
Partial Public Class S1210Business
    ''' <summary>
    ''' Returns the mappings in employee CPF order. Each mapping has its payment list and, when that
    ''' list is not empty, its IR complement. Any exception during the build shows a message box and
    ''' returns an empty list, so a partial result is never returned.
    ''' </summary>
    Public Function ListFiltro() As List(Of S1210Mapping)
        ' Receives only mappings that end with at least one payment entry.
        Dim lista As New List(Of S1210Mapping)


        Try
            ' Payments dated on or before this date are skipped in the S1200, S2299, S1202 and
            ' S1207 branches; the S2399 branch does not compare against it.
            Dim dtImportacao As Date = DateImportacaoOutroSisitema()

            ' Period key in "year-month" form with a two-digit month: Mes "7" becomes "07", so
            ' perApur is Ano & "-07". Every mapping and the S2299/S2399 payments use it as is.
            Dim perApur As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")


            ' Sorting by CPF fixes the order of the returned list. Each data load below runs on
            ' its own new S1210Business instance, not on this one.
            Dim funcionariosTodos = (New S1210Business().BuscaRegistrosFolha).OrderBy(Function(z) z.Cpf).ToList

            ' All five source lists are loaded once before the loop and then filtered in memory by
            ' CPF for each employee, so the cost of the queries does not grow with the number of
            ' employees.
            Dim listaS1200 As List(Of S1200Mapping) = New S1200Business().ListESocialSucessoPerRef
            Dim listaS2299 = New S2299Business().ListESocialSucesso
            Dim listaS2399 = New S2399Business().ListESocialSucesso

            Dim listaS1202 = New S1202Business().ListESocialSucessoPerRef
            Dim listaS1207 = New S1207Business().ListESocialSucessoPerRef


            ' Passed to every BuscaDtPgto call, and used again in the IR section to find the
            ' idTipoCalculo of a payment by its ideDmDev.
            Dim movimentoComPrd = New S1210Business().BuscaListaMovimento

            ' Holds all dependants; the IR section keeps only those whose cpf matches the current
            ' employee.
            Dim dependentes = New S1210Business().ListarDependente()

            ' Alimony rows (tbAux) and health-plan rows (pSaude) for all employees; both are
            ' checked for Nothing and for being empty before use.
            Dim tbAux = New S1210Business().BuscarValoresReferentesPensaoAlimenticia
            Dim pSaude = New S1210Business().BuscaValorRefenteAPlanoDeSaude()

            ' Each employee's mapping is built and added independently; nothing carries from one
            ' employee to the next except the shared input lists.
            For Each itens In funcionariosTodos
                '//*****  Abaixo  *****//
                'Busca todos os funcionarios que possuem alguma movimentação na data estipulada
                '//*****  ------  *****//
                Dim registroS1200 = (From z In listaS1200 Where z.Cpf = itens.Cpf).ToList
                ' Like the S1200 lookup, each source list is reduced to this employee's rows; an
                ' empty list means the branch below adds nothing.
                Dim registroS2299 = (From z In listaS2299 Where z.Cpf = itens.Cpf).ToList
                Dim registroS2399 = (From z In listaS2399 Where z.Cpf = itens.Cpf).ToList

                Dim registroS1202 = (From z In listaS1202 Where z.Cpf = itens.Cpf).ToList
                Dim registroS1207 = (From z In listaS1207 Where z.Cpf = itens.Cpf).ToList

                ' An employee with no row in any of the five sources is skipped entirely, though
                ' its CPF is still printed at the end of the loop.
                If (registroS1200.Count > 0) Or (registroS2299.Count > 0) Or (registroS2399.Count > 0) Or (registroS1202.Count > 0) Or (registroS1207.Count > 0) Then
                    ''//*****  ------  *****//
                    ''//*****  Acima  *****//

                    Dim map As New S1210Mapping
                    map.Cpf = itens.Cpf
                    map.nome = itens.nome

                    ' Every mapping gets the current period, whatever periods its payments refer
                    ' to.
                    map.perApur = perApur

                    ' One list is shared by all five branches, so entries are appended in the
                    ' order S1200, S2299, S2399, S1202, S1207. Each duplicate check includes
                    ' tpPgto, so it only matches entries from the same kind of branch.
                    Dim infoPgto As New List(Of S1210InfoPgto)

                    '//*****  Abaixo  *****//
                    'Alimenta os dados para gerar o XML (Aba Remuneraçao) de S1210
                    '//*****  ------  *****//

                    If Not IsNothing(registroS1200) Then
                        ' Only an employee with S1200 rows gets this branch; each row can yield
                        ' several payment entries.
                        If registroS1200.Count > 0 Then
                            For Each linha In registroS1200
                                ' The count decides how many indexed entries w to read from this
                                ' event; with a count of 0 the inner loop does not run.
                                Dim registros = ContarRegistros(linha.IdESocial, "S1200")

                                For w = 0 To registros - 1
                                    Dim iP As New S1210InfoPgto
                                    iP.cpf = itens.Cpf
                                    ' w picks the w-th payment date of the event; the same w is
                                    ' later passed to BuscaIdeDmDev so that date and ideDmDev come
                                    ' from the same entry.
                                    iP.dtPgto = BuscaDtPgto(linha.IdESocial, "S1200", movimentoComPrd, w)

                                    ' Continue For here moves to the next w, not to the next S1200
                                    ' row.
                                    If IsNothing(iP.dtPgto) Or (iP.dtPgto <= dtImportacao) Then
                                        Continue For
                                    End If

                                    ' Keeps only payments whose date falls in the year and month
                                    ' of Ano/Mes; earlier or later months are dropped.
                                    If CDate(iP.dtPgto).Year <> CInt([Shared].Ano) Or CDate(iP.dtPgto).Month <> CInt([Shared].Mes) Then
                                        Continue For
                                    End If

                                    iP.tpPgto = 1
                                    ' perRef comes from the S1200 row's own period, unlike the
                                    ' termination branches, which use the current perApur.
                                    iP.perRef = linha.perApur

                                    iP.ideDmDev = BuscaIdeDmDev(linha.IdESocial, "S1200", w)
                                    ' Entries whose ideDmDev contains "FGTS" produce no payment;
                                    ' this filter exists only in the S1200 branch.
                                    If iP.ideDmDev.Contains("FGTS") Then
                                        Continue For
                                    End If

                                    ' The net value is looked up by event and ideDmDev, so it
                                    ' depends on the ideDmDev chosen by w.
                                    iP.vrLiq = BuscaVrLiq(linha.IdESocial, iP.ideDmDev, "S1200")

                                    ' Duplicate key: CPF, month of payment, ideDmDev, vrLiq and
                                    ' tpPgto. For example, two values of w that return the same
                                    ' ideDmDev and the same vrLiq yield one entry.
                                    Dim qtd = infoPgto.Where(Function(z) z.cpf = iP.cpf And CDate(z.dtPgto).Year = CInt([Shared].Ano) And CDate(z.dtPgto).Month = CInt([Shared].Mes) And z.ideDmDev = iP.ideDmDev And z.vrLiq = iP.vrLiq And z.tpPgto = iP.tpPgto).Count
                                    ' Negative net values are dropped; a zero vrLiq is still
                                    ' added.
                                    If qtd = 0 And iP.vrLiq >= 0 Then
                                        If CDate(iP.dtPgto).Year = CInt([Shared].Ano) And CDate(iP.dtPgto).Month = CInt([Shared].Mes) Then
                                            ' Kept so the IR section can look up the revenue code
                                            ' of the event that produced this payment.
                                            iP.idEsocialEventoEnviado = linha.IdESocial
                                            infoPgto.Add(iP)
                                        End If

                                    End If
                                Next
                            Next
                            ' Re-assigning the same shared list is harmless; it ensures map holds
                            ' the list whenever this branch had rows.
                            map.listaInfoPgto = infoPgto
                        End If
                    End If
                    '//*****  ------  *****//
                    '//*****  Acima  *****//

                    '//*****  Abaixo  *****//
                    'Alimenta os dados para gerar o XML (Aba Verbas Rescisorias) de S1210
                    '//*****  ------  *****//
                    If Not IsNothing(registroS2299) Then
                        If registroS2299.Count > 0 Then
                            For Each linha In registroS2299
                                ' Builds the termination month in the perApur format. A
                                ' termination in month 3 of the year of Ano gives Ano & "-03",
                                ' which then matches a period with Mes "3".
                                Dim verbas = CDate(linha.dtDeslig).Year & "-" & CDate(linha.dtDeslig).Month.ToString.PadLeft(2, "0")

                                ' Only terminations dated in the current period produce a payment.
                                If verbas = perApur Then
                                    ' One payment at most per termination row, and only when the
                                    ' counter finds at least one severance item; no index is
                                    ' passed, so BuscaDtPgto and BuscaIdeDmDev return a single
                                    ' value.
                                    Dim registros = ContarVerbasRecisorias(linha.IdESocial, "S2299")
                                    If registros > 0 Then
                                        Dim iP As New S1210InfoPgto
                                        iP.cpf = itens.Cpf
                                        iP.dtPgto = BuscaDtPgto(linha.IdESocial, "S2299", movimentoComPrd)

                                        ' Continue For here moves to the next termination row,
                                        ' since there is no inner loop.
                                        If IsNothing(iP.dtPgto) Or (iP.dtPgto <= dtImportacao) Then
                                            Continue For
                                        End If


                                        ' tpPgto 2 marks termination payments; perRef is the
                                        ' current period.
                                        iP.tpPgto = 2
                                        iP.perRef = perApur
                                        iP.ideDmDev = BuscaIdeDmDev(linha.IdESocial, "S2299")
                                        iP.vrLiq = BuscaVrLiq(linha.IdESocial, iP.ideDmDev, "S2299")

                                        ' Same duplicate key as the S1200 branch, including vrLiq.
                                        Dim qtd = infoPgto.Where(Function(z) z.cpf = iP.cpf And CDate(z.dtPgto).Year = CInt([Shared].Ano) And CDate(z.dtPgto).Month = CInt([Shared].Mes) And z.ideDmDev = iP.ideDmDev And z.vrLiq = iP.vrLiq And z.tpPgto = iP.tpPgto).Count
                                        If qtd = 0 Then
                                            ' Re-checks the payment month; a payment date outside
                                            ' Ano/Mes is dropped even when the termination date is
                                            ' in the period.
                                            If CDate(iP.dtPgto).Year = CInt([Shared].Ano) And CDate(iP.dtPgto).Month = CInt([Shared].Mes) Then
                                                iP.idEsocialEventoEnviado = linha.IdESocial
                                                infoPgto.Add(iP)
                                            End If

                                        End If

                                    End If
                                End If
                            Next
                            map.listaInfoPgto = infoPgto
                        End If
                    End If
                    '//*****  ------  *****//
                    '//*****  Acima  *****//

                    If Not IsNothing(registroS2399) Then
                        ' The S2399 branch has no termination-date check and no dtImportacao
                        ' check; only the payment month decides.
                        If registroS2399.Count > 0 Then
                            For Each linha In registroS2399
                                Dim registros = ContarVerbasRecisorias(linha.IdESocial, "S2399")
                                If registros > 0 Then
                                    Dim iP As New S1210InfoPgto
                                    iP.cpf = itens.Cpf
                                    ' As in the S2299 branch, one date per row, with no index.
                                    iP.dtPgto = BuscaDtPgto(linha.IdESocial, "S2399", movimentoComPrd)

                                    Dim perApurDt As Date = CDate(perApur.ToString & "-01")
                                    ' Uses the Year and Month functions on dtPgto to keep only
                                    ' payments in Ano/Mes; the Else branch skips to the next row.
                                    If Year(iP.dtPgto) = CInt([Shared].Ano) And Month(iP.dtPgto) = CInt([Shared].Mes) Then
                                        ' tpPgto 3; in the IR section this value adds no tpCR
                                        ' entry.
                                        iP.tpPgto = 3
                                        iP.perRef = perApur
                                        iP.ideDmDev = BuscaIdeDmDev(linha.IdESocial, "S2399")
                                        iP.vrLiq = BuscaVrLiq(linha.IdESocial, iP.ideDmDev, "S2399")

                                        ' Same duplicate key as the S1200 and S2299 branches.
                                        Dim qtd = infoPgto.Where(Function(z) z.cpf = iP.cpf And CDate(z.dtPgto).Year = CInt([Shared].Ano) And CDate(z.dtPgto).Month = CInt([Shared].Mes) And z.ideDmDev = iP.ideDmDev And z.vrLiq = iP.vrLiq And z.tpPgto = iP.tpPgto).Count
                                        If qtd = 0 Then
                                            If CDate(iP.dtPgto).Year = CInt([Shared].Ano) And CDate(iP.dtPgto).Month = CInt([Shared].Mes) Then
                                                iP.idEsocialEventoEnviado = linha.IdESocial
                                                infoPgto.Add(iP)
                                            End If

                                        End If
                                    Else
                                        ' Moves to the next S2399 row when the payment month is
                                        ' outside the period.
                                        Continue For
                                    End If
                                End If
                            Next
                            map.listaInfoPgto = infoPgto
                        End If
                    End If


                    If Not IsNothing(registroS1202) Then
                        If registroS1202.Count > 0 Then
                            For Each linha In registroS1202
                                ' Same indexed reading as the S1200 branch, but without the FGTS
                                ' filter and without the non-negative vrLiq rule.
                                Dim registros = ContarRegistros(linha.IdESocial, "S1202")
                                For w = 0 To registros - 1
                                    Dim iP As New S1210InfoPgto
                                    iP.cpf = itens.Cpf
                                    iP.dtPgto = BuscaDtPgto(linha.IdESocial, "S1202", movimentoComPrd, w)

                                    ' Dates on or before the import date are skipped here as well;
                                    ' Continue For moves to the next w.
                                    If IsNothing(iP.dtPgto) Or (iP.dtPgto <= dtImportacao) Then
                                        Continue For
                                    End If

                                    If CDate(iP.dtPgto).Year <> CInt([Shared].Ano) Or CDate(iP.dtPgto).Month <> CInt([Shared].Mes) Then
                                        Continue For
                                    End If

                                    ' tpPgto 4; the IR section treats it through Case Else,
                                    ' together with tpPgto 1.
                                    iP.tpPgto = 4
                                    iP.perRef = linha.perApur

                                    iP.ideDmDev = BuscaIdeDmDev(linha.IdESocial, "S1202", w)
                                    iP.vrLiq = BuscaVrLiq(linha.IdESocial, iP.ideDmDev, "S1202")

                                    ' This key leaves out vrLiq: two entries with the same
                                    ' ideDmDev in the same month but different net values keep
                                    ' only the first.
                                    Dim qtd = infoPgto.Where(Function(z) z.cpf = iP.cpf And CDate(z.dtPgto).Year = CInt([Shared].Ano) And CDate(z.dtPgto).Month = CInt([Shared].Mes) And z.ideDmDev = iP.ideDmDev And z.tpPgto = iP.tpPgto).Count
                                    If qtd = 0 Then
                                        If CDate(iP.dtPgto).Year = CInt([Shared].Ano) And CDate(iP.dtPgto).Month = CInt([Shared].Mes) Then
                                            iP.idEsocialEventoEnviado = linha.IdESocial
                                            infoPgto.Add(iP)
                                        End If

                                    End If
                                Next
                            Next
                            map.listaInfoPgto = infoPgto
                        End If
                    End If
                    If Not IsNothing(registroS1207) Then
                        If registroS1207.Count > 0 Then
                            For Each linha In registroS1207
                                ' S1207 rows are read by index like S1200 and S1202.
                                Dim registros = ContarRegistros(linha.IdESocial, "S1207")
                                For w = 0 To registros - 1
                                    Dim iP As New S1210InfoPgto
                                    iP.cpf = itens.Cpf
                                    ' w selects the w-th date, as in BuscaIdeDmDev below.
                                    iP.dtPgto = BuscaDtPgto(linha.IdESocial, "S1207", movimentoComPrd, w)

                                    Dim perApurDt As Date = CDate(perApur.ToString & "-01")
                                    ' Only the dtImportacao check happens before the lookups. The
                                    ' month filter runs just before adding, so ideDmDev and vrLiq
                                    ' are fetched even for dates outside the period.
                                    If IsNothing(iP.dtPgto) Or (iP.dtPgto <= dtImportacao) Then
                                        Continue For
                                    End If


                                    ' tpPgto 5 marks these payments; the IR section handles them
                                    ' in Case 5.
                                    iP.tpPgto = 5
                                    iP.perRef = linha.perApur

                                    iP.ideDmDev = BuscaIdeDmDev(linha.IdESocial, "S1207", w)
                                    iP.vrLiq = BuscaVrLiq(linha.IdESocial, iP.ideDmDev, "S1207")

                                    ' Like S1202, the key leaves out vrLiq.
                                    Dim qtd = infoPgto.Where(Function(z) z.cpf = iP.cpf And CDate(z.dtPgto).Year = CInt([Shared].Ano) And CDate(z.dtPgto).Month = CInt([Shared].Mes) And z.ideDmDev = iP.ideDmDev And z.tpPgto = iP.tpPgto).Count
                                    If qtd = 0 Then
                                        ' An entry whose date is outside Ano/Mes is dropped here,
                                        ' since no earlier month check exists in this branch.
                                        If CDate(iP.dtPgto).Year = CInt([Shared].Ano) And CDate(iP.dtPgto).Month = CInt([Shared].Mes) Then
                                            iP.idEsocialEventoEnviado = linha.IdESocial
                                            infoPgto.Add(iP)
                                        End If
                                    End If

                                Next
                            Next
                            map.listaInfoPgto = infoPgto
                        End If
                    End If

                    ' The employee passed the any-record check, so at least one branch assigned
                    ' the list. It can still be empty when every payment was filtered out, and
                    ' then no IR data is built.
                    If Not IsNothing(map.listaInfoPgto) Then
                        If map.listaInfoPgto.Count > 0 Then


                            '//*****  Abaixo  *****//
                            'Alimenta os dados de informação de IR de S1210
                            '//*****  ------  *****//

                            Dim infoIR As New S1210InfoIRComplem
                            ' The empty starting list is replaced at the end of the payment loop
                            ' by infoIRCR.
                            infoIR.infoIRCR = New List(Of S1210InfoIRCR)
                            ' Holds one entry per distinct tpCR for this employee.
                            Dim infoIRCR As New List(Of S1210InfoIRCR)
                            ' One dependant list for the whole employee. Every infoIRCR entry gets
                            ' this same list object, so each entry's dedDepen ends up with all
                            ' dependants collected across the payments.
                            Dim infoDedDep As New List(Of S1210DedDepen)

                            For Each inPgtblnfoPgto In map.listaInfoPgto
                                ' Split at "-" so that the cut value can match the ideDmDev stored
                                ' in the movements.
                                Dim arrideDmDevI = inPgtblnfoPgto.ideDmDev.Split("-"c).ToList()
                                Dim ideDmDev = arrideDmDevI(0).ToString

                                ' The payment's ideDmDev is cut at the first "-" before the
                                ' lookup, so "123-2" looks up "123". The first movimentoComPrd row
                                ' with that prefix is used; with none, idTistoPgto is 0.
                                Dim movPgto = (From z In movimentoComPrd Where z.ideDmDev = ideDmDev).FirstOrDefault
                                ' The idTipoCalculo found here sets the tpRend of each dependant
                                ' deduction; 0 when no movement matched.
                                Dim idTistoPgto As Integer = If(movPgto Is Nothing, 0, movPgto.idTipoCalculo)

                                ' tpPgto 5 (S1207), 2 (S2299) and Case Else (1 and 4) run the same
                                ' steps; 3 (S2399) adds nothing.
                                Select Case inPgtblnfoPgto.tpPgto


                                    Case 5

                                        '//PREVIDÊNCIA COMPLEMENTAR
                                        Dim distinctIn1210 As New S1210InfoIRCR
                                        ' The revenue code is looked up with the full ideDmDev,
                                        ' not the part cut at "-".
                                        distinctIn1210.tpCR = BuscaCodigoReceitaLiquidoDependete(inPgtblnfoPgto.tpPgto, inPgtblnfoPgto.idEsocialEventoEnviado, inPgtblnfoPgto.ideDmDev)

                                        ' Entries are only added when this count is 0, so it is
                                        ' always 0 or 1 and tpCR stays unique per employee.
                                        Dim data As Integer = (From z In infoIRCR Where z.tpCR = distinctIn1210.tpCR).Count
                                        If data = 0 Then
                                            ' Only this employee's dependants feed the deductions.
                                            Dim distinctDeps = (From z In dependentes Where z.cpf = itens.Cpf).ToList()

                                            For Each itmDepen In distinctDeps
                                                Dim infoDedDepen As New S1210DedDepen
                                                infoDedDepen.cpfDep = itmDepen.cpfDep
                                                ' For example, idTistoPgto 21 gives tpRend 12, 40
                                                ' gives 13, and any other value, including 0 for no
                                                ' movement, gives 11.
                                                If idTistoPgto = 20 Or idTistoPgto = 21 Or idTistoPgto = 22 Then
                                                    infoDedDepen.tpRend = 12
                                                ElseIf idTistoPgto = 40 Then
                                                    infoDedDepen.tpRend = 13
                                                Else
                                                    infoDedDepen.tpRend = 11
                                                End If

                                                infoDedDepen.vlrDedDep = itmDepen.VlrDeducao

                                                ' Dependants are de-duplicated by cpfDep over the
                                                ' whole shared list, so the first tpRend set for a
                                                ' dependant is kept for all later payments.
                                                Dim dataDepen = infoDedDep.Where(Function(z) z.cpfDep = infoDedDepen.cpfDep).Count

                                                If dataDepen > 0 Then

                                                Else
                                                    infoDedDep.Add(infoDedDepen)
                                                End If
                                            Next
                                            ' Attaches the shared dependant list, not a copy.
                                            distinctIn1210.dedDepen = infoDedDep
                                            infoIRCR.Add(distinctIn1210)
                                        ElseIf data = 1 Then
                                            Dim distinctDeps = (From z In dependentes Where z.cpf = itens.Cpf).ToList()

                                            For Each itmDepen In distinctDeps
                                                Dim infoDedDepen As New S1210DedDepen
                                                infoDedDepen.cpfDep = itmDepen.cpfDep
                                                If idTistoPgto = 20 Or idTistoPgto = 21 Or idTistoPgto = 22 Then
                                                    infoDedDepen.tpRend = 12
                                                ElseIf idTistoPgto = 40 Then
                                                    infoDedDepen.tpRend = 13
                                                Else
                                                    infoDedDepen.tpRend = 11
                                                End If

                                                infoDedDepen.vlrDedDep = itmDepen.VlrDeducao

                                                Dim dataDepen = infoDedDep.Where(Function(z) z.cpfDep = infoDedDepen.cpfDep).Count

                                                If dataDepen > 0 Then

                                                Else
                                                    infoDedDep.Add(infoDedDepen)
                                                End If
                                            Next
                                        End If

                                    ' S2399 payments keep their payment entry but contribute no
                                    ' tpCR or dependant data.
                                    Case 3

                                        '//ALIMENTOS
                                        'Espera-se receber novo documento da Receita
                                    Case 2

                                        '//IR SOBRE RESCISÃO
                                        'Tanto para a folha de pagamento quanto para a de
                                        'rescisão, 13º ou retroativo no mesmo mês, utilizar o
                                        'valor total apurado até a data do preenchimento do
                                        'evento.
                                        Dim distinctIn1210 As New S1210InfoIRCR
                                        ' Same lookup as in Case 5, with the full ideDmDev and the
                                        ' event that produced the payment.
                                        distinctIn1210.tpCR = BuscaCodigoReceitaLiquidoDependete(inPgtblnfoPgto.tpPgto, inPgtblnfoPgto.idEsocialEventoEnviado, inPgtblnfoPgto.ideDmDev)

                                        Dim data As Integer = (From z In infoIRCR Where z.tpCR = distinctIn1210.tpCR).Count

                                        ' As in Case 5, a new tpCR creates an entry with the
                                        ' shared dependant list.
                                        If data = 0 Then
                                            '//IR SOBRE RESCISÃO
                                            'Tanto para a folha de pagamento quanto para a de
                                            'rescisão, 13º ou retroativo no mesmo mês, utilizar o
                                            'valor total apurado até a data do preenchimento do
                                            'evento.
                                            Dim distinctDeps = (From z In dependentes Where z.cpf = itens.Cpf).ToList()

                                            For Each itmDepen In distinctDeps
                                                Dim infoDedDepen As New S1210DedDepen
                                                infoDedDepen.cpfDep = itmDepen.cpfDep
                                                If idTistoPgto = 20 Or idTistoPgto = 21 Or idTistoPgto = 22 Then
                                                    infoDedDepen.tpRend = 12
                                                ElseIf idTistoPgto = 40 Then
                                                    infoDedDepen.tpRend = 13
                                                Else
                                                    infoDedDepen.tpRend = 11
                                                End If

                                                infoDedDepen.vlrDedDep = itmDepen.VlrDeducao

                                                Dim dataDepen = infoDedDep.Where(Function(z) z.cpfDep = infoDedDepen.cpfDep).Count

                                                If dataDepen > 0 Then

                                                Else
                                                    infoDedDep.Add(infoDedDepen)
                                                End If
                                            Next
                                            distinctIn1210.dedDepen = infoDedDep
                                            infoIRCR.Add(distinctIn1210)
                                        ElseIf data = 1 Then
                                            Dim distinctDeps = (From z In dependentes Where z.cpf = itens.Cpf).ToList()

                                            For Each itmDepen In distinctDeps
                                                Dim infoDedDepen As New S1210DedDepen
                                                infoDedDepen.cpfDep = itmDepen.cpfDep
                                                If idTistoPgto = 20 Or idTistoPgto = 21 Or idTistoPgto = 22 Then
                                                    infoDedDepen.tpRend = 12
                                                ElseIf idTistoPgto = 40 Then
                                                    infoDedDepen.tpRend = 13
                                                Else
                                                    infoDedDepen.tpRend = 11
                                                End If

                                                infoDedDepen.vlrDedDep = itmDepen.VlrDeducao

                                                Dim dataDepen = infoDedDep.Where(Function(z) z.cpfDep = infoDedDepen.cpfDep).Count

                                                If dataDepen > 0 Then

                                                Else
                                                    infoDedDep.Add(infoDedDepen)
                                                End If
                                            Next
                                        End If
                                    Case Else

                                        'FOLHA DE PAGAMENTO
                                        '//Tanto para a folha de pagamento quanto para a de
                                        'rescisão, 13º ou retroativo no mesmo mês, no momento do
                                        'preenchimento dos recibos relativos aos pagamentos, ou no
                                        'caso de Salário-família, utilizar a informação dos valores
                                        'IRRF retidos nos demonstrativos de pagamento de cada
                                        'Trabalhador que utilizem retenção na fonte. No caso da
                                        'remuneração advir de fontes externas, não há necessidade
                                        'de apuração do valor de IRRF.
                                        Dim distinctIn1210 As New S1210InfoIRCR
                                        ' Case Else covers tpPgto 1 and 4 with the same lookup.
                                        distinctIn1210.tpCR = BuscaCodigoReceitaLiquidoDependete(inPgtblnfoPgto.tpPgto, inPgtblnfoPgto.idEsocialEventoEnviado, inPgtblnfoPgto.ideDmDev)
                                        Dim data As Integer = (From z In infoIRCR Where z.tpCR = distinctIn1210.tpCR).Count

                                        If data = 0 Then
                                            Dim distinctDeps = (From z In dependentes Where z.cpf = itens.Cpf).ToList()

                                            For Each itmDepen In distinctDeps
                                                Dim infoDedDepen As New S1210DedDepen
                                                infoDedDepen.cpfDep = itmDepen.cpfDep
                                                If idTistoPgto = 20 Or idTistoPgto = 21 Or idTistoPgto = 22 Then
                                                    infoDedDepen.tpRend = 12
                                                ElseIf idTistoPgto = 40 Then
                                                    infoDedDepen.tpRend = 13
                                                Else
                                                    infoDedDepen.tpRend = 11
                                                End If

                                                infoDedDepen.vlrDedDep = itmDepen.VlrDeducao

                                                Dim dataDepen = infoDedDep.Where(Function(z) z.cpfDep = infoDedDepen.cpfDep).Count

                                                If dataDepen > 0 Then

                                                Else
                                                    infoDedDep.Add(infoDedDepen)
                                                End If
                                            Next
                                            distinctIn1210.dedDepen = infoDedDep
                                            infoIRCR.Add(distinctIn1210)
                                        ElseIf data = 1 Then
                                            Dim distinctDeps = (From z In dependentes Where z.cpf = itens.Cpf).ToList()

                                            For Each itmDepen In distinctDeps
                                                Dim infoDedDepen As New S1210DedDepen
                                                infoDedDepen.cpfDep = itmDepen.cpfDep
                                                If idTistoPgto = 20 Or idTistoPgto = 21 Or idTistoPgto = 22 Then
                                                    infoDedDepen.tpRend = 12
                                                ElseIf idTistoPgto = 40 Then
                                                    infoDedDepen.tpRend = 13
                                                Else
                                                    infoDedDepen.tpRend = 11
                                                End If

                                                infoDedDepen.vlrDedDep = itmDepen.VlrDeducao

                                                Dim dataDepen = infoDedDep.Where(Function(z) z.cpfDep = infoDedDepen.cpfDep).Count

                                                If dataDepen > 0 Then

                                                Else
                                                    infoDedDep.Add(infoDedDepen)
                                                End If
                                            Next

                                        End If
                                End Select
                            Next
                            ' Replaces the empty starting list with the collected entries.
                            infoIR.infoIRCR = infoIRCR
                            '//*****  ------  *****//
                            '//*****  Acima  *****//

                            ''//*****  Abaixo  *****//
                            ''Alimenta os dados para gerar o XML (Aba Pensão Alimenticia) de S1210
                            ''//*****  ------  *****//
                            Dim lista_s1210InfoIRComplempenAlim As New List(Of S1210InfoIRComplempenAlim)

                            ' penAlim is set only when tbAux has rows. If none belong to this
                            ' employee it is an empty list, while a Nothing or empty tbAux leaves
                            ' penAlim unset.
                            If Not IsNothing(tbAux) Then
                                If tbAux.Count > 0 Then
                                    Dim countDepend = (From z In tbAux Where z.cpf = itens.Cpf).Count
                                    If countDepend > 0 Then


                                        ' Each alimony row of the employee is considered, but rows
                                        ' of a dependant and tpRend already added are skipped.
                                        For Each tbItens In (From z In tbAux Where z.cpf = itens.Cpf).ToList()
                                            Dim tpPagamento As Integer
                                            ' Same grouping as TipoRendPensao for 10–12, 20–22 and
                                            ' 40; the tpRend written below also falls back to 11
                                            ' for any other code.
                                            If tbItens.idTipoCalculo = 10 Or tbItens.idTipoCalculo = 11 Or tbItens.idTipoCalculo = 12 Then
                                                tpPagamento = 11
                                            ElseIf tbItens.idTipoCalculo = 40 Then
                                                tpPagamento = 13
                                            ElseIf tbItens.idTipoCalculo = 20 Or tbItens.idTipoCalculo = 21 Or tbItens.idTipoCalculo = 22 Then
                                                tpPagamento = 12
                                            End If



                                            ' At most one entry per dependant and tpPagamento;
                                            ' later rows of the same group were already covered by
                                            ' the first row's sum.
                                            Dim countMaior = (From z In lista_s1210InfoIRComplempenAlim Where z.cpfDep.Equals(tbItens.cpfDependente) And z.tpRend = tpPagamento).Count

                                            If countMaior >= 1 Then
                                                Continue For
                                            End If

                                            ' validaMais counts every alimony row for this
                                            ' employee and dependant, whatever the idTipoCalculo.
                                            ' With one row, its own value is used. With more, the
                                            ' rows with the same tpRend are summed.
                                            Dim validaMais = (From z In tbAux Where z.cpf = itens.Cpf And z.cpfDependente = tbItens.cpfDependente).Count

                                            ' Example with three rows for one dependant:
                                            ' idTipoCalculo 11 valor 100, 20 valor 50, 12 valor
                                            ' 30. validaMais is 3. The first row gives tpRend 11
                                            ' with 100 + 30 = 130, the second gives tpRend 12 with
                                            ' 50, and the third is skipped because a tpRend 11
                                            ' entry exists.
                                            If validaMais = 1 Then
                                                '//*****  Abaixo  *****//
                                                'TIPO RENDIMENTOS de S1210
                                                '//*****  ------  *****//
                                                Dim illpa As New S1210InfoIRComplempenAlim
                                                ' With a single row for this dependant, its value is
                                                ' used directly.
                                                illpa.cpfDep = tbItens.cpfDependente
                                                illpa.vlrDedPenAlim = tbItens.valor
                                                If tbItens.idTipoCalculo = 10 Or tbItens.idTipoCalculo = 11 Or tbItens.idTipoCalculo = 12 Then
                                                    illpa.tpRend = 11
                                                ElseIf tbItens.idTipoCalculo = 40 Then
                                                    illpa.tpRend = 13
                                                ElseIf tbItens.idTipoCalculo = 20 Or tbItens.idTipoCalculo = 21 Or tbItens.idTipoCalculo = 22 Then
                                                    illpa.tpRend = 12
                                                Else
                                                    illpa.tpRend = 11
                                                End If
                                                '//*****  ------  *****//
                                                '//*****  Abaixo  *****//
                                                lista_s1210InfoIRComplempenAlim.Add(illpa)
                                            ElseIf validaMais > 1 Then
                                                '//*****  Abaixo  *****//
                                                'CALCULA O VALOR ALIMENTO
                                                '//*****  ------  *****//
                                                Dim lista_s1210InfoIRComplempenAlimVLR = (From z In tbAux Where z.cpf = itens.Cpf And z.cpfDependente = tbItens.cpfDependente And TipoRendPensao(z.idTipoCalculo) = TipoRendPensao(tbItens.idTipoCalculo)).Sum(Function(dados) dados.valor)

                                                ' The sum covers the rows for this dependant whose
                                                ' idTipoCalculo gives the same tpRend.
                                                Dim vlrAlimento As Decimal = lista_s1210InfoIRComplempenAlimVLR
                                                '//*****  ------  *****//
                                                '//*****  Abaixo  *****//
                                                Dim illpa As New S1210InfoIRComplempenAlim
                                                ' With several rows, the value is the sum over the
                                                ' rows whose idTipoCalculo maps through
                                                ' TipoRendPensao to the same tpRend as this row.
                                                illpa.cpfDep = tbItens.cpfDependente
                                                illpa.vlrDedPenAlim = vlrAlimento
                                                If tbItens.idTipoCalculo = 10 Or tbItens.idTipoCalculo = 11 Or tbItens.idTipoCalculo = 12 Then
                                                    illpa.tpRend = 11
                                                ElseIf tbItens.idTipoCalculo = 40 Then
                                                    illpa.tpRend = 13
                                                ElseIf tbItens.idTipoCalculo = 20 Or tbItens.idTipoCalculo = 21 Or tbItens.idTipoCalculo = 22 Then
                                                    illpa.tpRend = 12
                                                Else
                                                    illpa.tpRend = 11
                                                End If
                                                '//*****  ------  *****//
                                                '//*****  Abaixo  *****//
                                                lista_s1210InfoIRComplempenAlim.Add(illpa)
                                            End If

                                        Next
                                    End If
                                    ' Assigned after the loop, so the list holds every alimony
                                    ' entry for the employee.
                                    infoIR.penAlim = lista_s1210InfoIRComplempenAlim
                                End If
                            End If
                            '//*****  ------  *****//
                            '//*****  Acima  *****//


                            '//*****  Abaixo  *****//
                            'Alimenta os dados para gerar o XML (Aba Planos de saúde) de S1210
                            '//*****  ------  *****//

                            Dim lista_planoSaude_s1210 As New List(Of S1210InfoIRComplemPlanSaude)
                            ' Health-plan values are added only when pSaude has rows for this
                            ' employee; otherwise planSaude is left unset.
                            If Not IsNothing(pSaude) Then
                                If pSaude.Count > 0 Then
                                    Dim countPs = (From z In pSaude Where z.cpf = itens.Cpf).Count
                                    If countPs > 0 Then
                                        For Each item In (From z In pSaude Where z.cpf = itens.Cpf).ToList()

                                            ' Counts the rows for this employee and the same
                                            ' dependente value; this decides between using the row
                                            ' as is and summing by operator.
                                            Dim qtd = pSaude.Where(Function(x) x.cpf = item.cpf And x.dependente = item.dependente).Count
                                            ' A single row for the dependente is added with its
                                            ' own value, without checking for an existing entry
                                            ' for the same operator.
                                            If qtd = 1 Then

                                                Dim distinctIn1210_psaude As New S1210InfoIRComplemPlanSaude
                                                distinctIn1210_psaude.cnpjOper = item.cnpjOper
                                                distinctIn1210_psaude.regANS = item.regANS
                                                distinctIn1210_psaude.vlrSaudeTit = item.vlrSaudeTit
                                                lista_planoSaude_s1210.Add(distinctIn1210_psaude)

                                            ElseIf qtd > 1 Then

                                                ' An operator is identified by cnpjOper plus regANS;
                                                ' if any entry for it is already in the list, the
                                                ' row adds nothing.
                                                Dim qtd2 = (From x In lista_planoSaude_s1210 Where x.cnpjOper = item.cnpjOper And x.regANS = item.regANS).Count

                                                If qtd2 >= 1 Then
                                                    'JA EXISTE
                                                Else

                                                    Dim distinctIn1210_psaude As New S1210InfoIRComplemPlanSaude
                                                    distinctIn1210_psaude.cnpjOper = item.cnpjOper
                                                    distinctIn1210_psaude.regANS = item.regANS

                                                    ' The sum covers every row of this employee with
                                                    ' that operator, whatever the dependente. Rows of
                                                    ' 200 and 100 for one operator give one entry of
                                                    ' 300.
                                                    Dim vlr As Decimal = (From x In pSaude Where x.cpf = item.cpf And x.cnpjOper = item.cnpjOper And x.regANS = item.regANS).Sum(Function(dados) dados.vlrSaudeTit)
                                                    distinctIn1210_psaude.vlrSaudeTit = vlr
                                                    lista_planoSaude_s1210.Add(distinctIn1210_psaude)
                                                    '//*****  ------  *****//
                                                    '//*****  Acima  *****//
                                                End If
                                            End If
                                        Next

                                        '//*****  Abaixo  *****//
                                        'Adiciona os valores de plano de saúde
                                        '//*****  ------  *****//
                                        infoIR.planSaude = lista_planoSaude_s1210
                                        '//*****  ------  *****//
                                        '//*****  Acima  *****//
                                    End If
                                End If
                            End If
                            ' Attached only when the payment list is not empty; otherwise
                            ' infoIRComplem is left unset.
                            map.infoIRComplem = infoIR

                        End If
                    End If

                    ' An employee whose payments were all filtered out is not returned, even if it
                    ' had source records.
                    If map.listaInfoPgto.Count > 0 Then
                        lista.Add(map)
                    End If

                End If
                ' Printed for every employee in the loop, including those skipped.
                Console.WriteLine(itens.Cpf)
            Next

            Return lista

        Catch ex As Exception
            ' Any failure while building any employee ends the whole run: the message box shows
            ' the error and the mappings built so far are discarded.
            MsgBox(ex.Message.ToString)

            Dim lista1 As New List(Of S1210Mapping)
            Return lista1
        End Try

    End Function

    ''' <summary>
    ''' Maps idTipoCalculo to tpRend: 40 gives 13, 20 to 22 give 12, any other value gives 11. Used
    ''' only to group alimony rows before summing.
    ''' </summary>
    Private Function TipoRendPensao(idTipoCalculo As Integer) As Integer
        If idTipoCalculo = 40 Then
            Return 13
        ElseIf idTipoCalculo = 20 Or idTipoCalculo = 21 Or idTipoCalculo = 22 Then
            Return 12
        End If
        Return 11
    End Function

End Class
