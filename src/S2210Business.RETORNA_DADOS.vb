Partial Public Class S2210Business

    ''' <summary>
    ''' Works in one of two modes. With no receipt list, each payroll accident is compared against
    ''' the eSocial history: unmatched ones are built as new, and matched ones are built again only
    ''' when idTipoRetorno is 2 or the record is flagged excluido. With a receipt list, only the
    ''' accidents behind those receipts are rebuilt. Any exception is passed on to the caller,
    ''' S2210.Gera, which shows it, so a failure is not mistaken for having nothing to send.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2210Mapping)


        ' Both loads, every per-row query and each SingleOrDefault run inside this Try. Any
        ' failure ends the whole call, and the partly filled list is dropped instead of being
        ' returned.
        Try
            ' Every branch appends to this one list in the order it visits rows: payroll order on
            ' the payroll path, receipt order on the receipt path. Nothing is removed or reordered
            ' later, so an empty payroll list returns it empty, and so does a history that matches
            ' and skips every row.
            Dim MappingList2210 As New List(Of S2210Mapping)
            ' Both lists are loaded once per call, before the branch on the receipt list. The
            ' receipt branch reads only ListDataBase.
            Dim ListESocial = New S2210Business().ListESocial()
            ' Every field of a built record comes from a ListDataBase row or from shared settings.
            ' ListESocial only decides whether a row is built, through its match count,
            ' idTipoRetorno and excluido.
            Dim ListDataBase = New S2210Business().ListFolha()
            ' A Nothing receipt list selects the payroll-driven path. Any list, even an empty one,
            ' selects the receipt path, and an empty list returns an empty result.
            If IsNothing(listaNumeroRecibo) Then
                ' With no eSocial history at all, every payroll accident is treated as new and
                ' none is skipped.
                If ListESocial.Count = 0 Then
                    ' Here each payroll row yields exactly one record, so the result has as many
                    ' entries as ListDataBase. With an empty history, the matching loop below
                    ' would also reach its no-match branch for every row, so both paths give the
                    ' same list.
                    For Each Mapping2210DB In ListDataBase

                        ' This field mapping is repeated in the new, resend and receipt branches.
                        ' A rule changed in one copy must be changed in the other three, or the
                        ' records they produce will differ for the same accident.
                        Dim Mapping2210 As New S2210Mapping
                        ' IDTrabalhador, IDAcidente and dtAcid are the three fields the matching
                        ' loop compares against ListESocial. Together they identify the accident
                        ' from one call to the next.
                        Mapping2210.IDTrabalhador = Mapping2210DB.IDTrabalhador
                        Mapping2210.IDAcidente = Mapping2210DB.IDAcidente
                        Mapping2210.nome = Mapping2210DB.nome
                        ' All four copies of the mapping set INCLUSAO. No branch builds a record
                        ' with a different operation, even when it resends or rebuilds an
                        ' accident.
                        Mapping2210.IDOperacao = OperacaoEvento.INCLUSAO
                        ' Usuario and Maquina come from the current session and machine, not from
                        ' the payroll row. A rebuilt record carries whoever runs this call.
                        Mapping2210.versaoEsocial = [Shared].VersaoEsocial
                        Mapping2210.Usuario = [Shared].UsuarioBanco
                        Mapping2210.Maquina = Environment.MachineName
                        ' indRetif 1 with nrRecibo cleared is set the same way in all four copies.
                        ' No built record, rebuilt ones included, carries an earlier receipt
                        ' number.
                        Mapping2210.indRetif = 1
                        Mapping2210.nrRecibo = Nothing
                        Mapping2210.tpAmb = [Shared].TipoAmbiente
                        ' procEmi and tpInsc are fixed at 1 instead of being read from payroll.
                        ' tpInsc is tested again further down, before the ideLocalAcid pair is
                        ' copied.
                        Mapping2210.procEmi = 1
                        Mapping2210.verProc = [Shared].VersaoAplicativoEsocial
                        Mapping2210.tpInsc = 1
                        ' nrInsc holds the first eight characters of the employer CNPJ. For
                        ' "12345678000195" it is "12345678"; a shorter value is taken whole.
                        Mapping2210.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        Mapping2210.cpf = Mapping2210DB.cpf
                        ' matricula must be stored before the next test, because that test reads
                        ' it from Mapping2210 and not from the payroll row.
                        Mapping2210.matricula = Mapping2210DB.matricula
                        ' Only one of matricula or codCateg is sent. codCateg is cleared whenever
                        ' a matricula exists and is copied only when matricula is null or empty.
                        If Not String.IsNullOrEmpty(Mapping2210.matricula) Then
                            Mapping2210.codCateg = Nothing
                        Else
                            Mapping2210.codCateg = Mapping2210DB.codCateg
                        End If
                        Mapping2210.dtAcid = Mapping2210DB.dtAcid
                        ' tpAcid is stored first because the hrAcid chain opens by testing
                        ' Mapping2210.tpAcid. The later tests read Mapping2210DB directly, and
                        ' both hold the same value at this point.
                        Mapping2210.tpAcid = Mapping2210DB.tpAcid
                        ' hrAcid is kept when tpAcid is 1, when tpCat is 2 or 3 whatever tpAcid
                        ' is, or when tpAcid is 3 and the accident is on or after 2022-06-01.
                        ' Example: tpAcid 3 with tpCat 1 dated 2022-05-31 sends no hrAcid, while
                        ' the same accident dated 2022-06-01 keeps it.
                        If Mapping2210.tpAcid = 1 Then
                            Mapping2210.hrAcid = Mapping2210DB.hrAcid
                        ElseIf Mapping2210DB.tpCat = 2 Or Mapping2210DB.tpCat = 3 Then
                            Mapping2210.hrAcid = Mapping2210DB.hrAcid
                        ElseIf Mapping2210DB.tpAcid = 3 And Mapping2210DB.dtAcid >= CDate("2022-06-01") Then
                            Mapping2210.hrAcid = Mapping2210DB.hrAcid
                        Else
                            Mapping2210.hrAcid = Nothing
                        End If

                        ' Unlike hrAcid, tpCat plays no part here and the tpAcid 3 cutoff is
                        ' later, 2022-07-20. Example: tpAcid 3 on 2022-06-15 keeps hrAcid but
                        ' clears hrsTrabAntesAcid.
                        If Mapping2210DB.tpAcid = 1 Then
                            Mapping2210.hrsTrabAntesAcid = Mapping2210DB.hrsTrabAntesAcid
                        ElseIf Mapping2210DB.tpAcid = 3 And Mapping2210DB.dtAcid >= CDate("2022-07-20") Then
                            Mapping2210.hrsTrabAntesAcid = Mapping2210DB.hrsTrabAntesAcid
                        Else
                            Mapping2210.hrsTrabAntesAcid = Nothing
                        End If

                        ' tpCat is stored here, after the hrAcid test that needed it. It is the
                        ' value the nrRecCatOrig test at the end of this copy reads.
                        Mapping2210.tpCat = Mapping2210DB.tpCat
                        ' indCatObito is stored before the next test because that test reads
                        ' Mapping2210.indCatObito.
                        Mapping2210.indCatObito = Mapping2210DB.indCatObito
                        ' Only the exact value "S" keeps dtObito. Any other value, including
                        ' Nothing, clears it even if payroll holds a dtObito.
                        If Mapping2210.indCatObito = "S" Then
                            Mapping2210.dtObito = Mapping2210DB.dtObito
                        Else
                            Mapping2210.dtObito = Nothing
                        End If

                        Mapping2210.indComunPolicia = Mapping2210DB.indComunPolicia
                        Mapping2210.codSitGeradora = Mapping2210DB.codSitGeradora
                        Mapping2210.iniciatCAT = Mapping2210DB.iniciatCAT
                        ' The fields from indComunPolicia to obsCAT are copied unchanged, so
                        ' blanks or Nothing in payroll reach the record as they stand.
                        Mapping2210.obsCAT = Mapping2210DB.obsCAT

                        ' ultDiaTrab and houveAfast are both cleared for accidents before
                        ' 2023-01-16, even when payroll holds values. The comparison is inclusive,
                        ' so an accident on that day keeps them.
                        If (Mapping2210DB.dtAcid >= CDate("2023-01-16")) Then
                            Mapping2210.ultDiaTrab = Mapping2210DB.ultDiaTrab
                        Else
                            Mapping2210.ultDiaTrab = Nothing
                        End If
                        ' This repeats the date test just above, so ultDiaTrab and houveAfast are
                        ' always kept or cleared together. Changing one cutoff without the other
                        ' would split them.
                        If (Mapping2210DB.dtAcid >= CDate("2023-01-16")) Then
                            Mapping2210.houveAfast = Mapping2210DB.houveAfast
                        Else
                            Mapping2210.houveAfast = Nothing
                        End If


                        ' tpLocal is stored before the address blocks because each of them tests
                        ' Mapping2210.tpLocal, not the payroll row.
                        Mapping2210.tpLocal = Mapping2210DB.tpLocal
                        Mapping2210.dscLocal = Mapping2210DB.dscLocal
                        Mapping2210.tpLograd = Mapping2210DB.tpLograd
                        Mapping2210.dscLograd = Mapping2210DB.dscLograd
                        ' A null or empty number is sent as "S/N", so nrLograd is never blank.
                        If String.IsNullOrEmpty(Mapping2210DB.nrLograd) Then
                            Mapping2210.nrLograd = "S/N"
                        Else
                            Mapping2210.nrLograd = Mapping2210DB.nrLograd
                        End If

                        ' complemento and bairro are copied whatever tpLocal is, unlike cep,
                        ' codMunic, uf, pais and codPostal, which are handled next.
                        Mapping2210.complemento = Mapping2210DB.complemento
                        Mapping2210.bairro = Mapping2210DB.bairro
                        ' The 1, 3, 5 branch and the Else do the same thing, so only tpLocal 2
                        ' clears cep. Together with the blocks below, tpLocal 2 keeps pais and
                        ' clears cep, codMunic, uf and codPostal. Every other tpLocal clears pais
                        ' and copies the rest.
                        If (Mapping2210.tpLocal = 1 Or Mapping2210.tpLocal = 3 Or Mapping2210.tpLocal = 5) Then
                            Mapping2210.cep = Mapping2210DB.cep
                        ElseIf Mapping2210.tpLocal = 2 Then
                            Mapping2210.cep = Nothing
                        Else
                            Mapping2210.cep = Mapping2210DB.cep
                        End If

                        ' Example: tpLocal 2 with a codMunic in payroll sends codMunic as Nothing.
                        ' tpLocal 4 falls to the Else and copies it.
                        If Mapping2210.tpLocal = 2 Then
                            Mapping2210.codMunic = Nothing
                        Else
                            Mapping2210.codMunic = Mapping2210DB.codMunic
                        End If

                        If Mapping2210.tpLocal = 2 Then
                            Mapping2210.uf = Nothing
                        Else
                            Mapping2210.uf = Mapping2210DB.uf
                        End If

                        ' pais is the one location field that tpLocal 2 keeps. Example: tpLocal 1
                        ' with a pais in payroll still sends pais as Nothing.
                        If Mapping2210.tpLocal = 2 Then
                            Mapping2210.pais = Mapping2210DB.pais
                        Else
                            Mapping2210.pais = Nothing
                        End If

                        If Mapping2210.tpLocal = 2 Then
                            Mapping2210.codPostal = Nothing
                        Else
                            Mapping2210.codPostal = Mapping2210DB.codPostal
                        End If

                        ' tpInsc and nrInsc were set just above, so this holds whenever the
                        ' employer CNPJ is non-empty. When it does not hold, the ideLocalAcid
                        ' fields keep the new object's defaults.
                        If Mapping2210.tpInsc = 1 AndAlso Not String.IsNullOrEmpty(Mapping2210.nrInsc) Then
                            ' The copied pair comes from the payroll row. The test, however, reads
                            ' only the employer values set earlier in this copy, not anything on
                            ' the payroll row.
                            Mapping2210.tpInsc_ideLocalAcid = Mapping2210DB.tpInsc_ideLocalAcid
                            Mapping2210.nrInsc_ideLocalAcid = Mapping2210DB.nrInsc_ideLocalAcid
                        End If

                        ' From codParteAting to ufOC, each field is copied straight across with no
                        ' test. Whatever payroll holds, Nothing included, goes into the record.
                        Mapping2210.codParteAting = Mapping2210DB.codParteAting
                        Mapping2210.lateralidade = Mapping2210DB.lateralidade
                        Mapping2210.codAgntCausador = Mapping2210DB.codAgntCausador
                        Mapping2210.dtAtendimento = Mapping2210DB.dtAtendimento
                        Mapping2210.hrAtendimento = Mapping2210DB.hrAtendimento
                        Mapping2210.indInternacao = Mapping2210DB.indInternacao
                        Mapping2210.durTrat = Mapping2210DB.durTrat
                        Mapping2210.indAfast = Mapping2210DB.indAfast
                        Mapping2210.dscLesao = Mapping2210DB.dscLesao
                        Mapping2210.dscCompLesao = Mapping2210DB.dscCompLesao
                        Mapping2210.diagProvavel = Mapping2210DB.diagProvavel
                        Mapping2210.codCID = Mapping2210DB.codCID
                        Mapping2210.observacao = Mapping2210DB.observacao
                        Mapping2210.nmEmit = Mapping2210DB.nmEmit
                        Mapping2210.ideOC = Mapping2210DB.ideOC
                        Mapping2210.nrOC = Mapping2210DB.nrOC
                        Mapping2210.ufOC = Mapping2210DB.ufOC

                        ' For any other tpCat, nrRecCatOrig is not assigned and stays at the new
                        ' object's default.
                        If ((Mapping2210.tpCat = 2 Or Mapping2210.tpCat = 3)) Then
                            Mapping2210.nrRecCatOrig = Mapping2210DB.nrRecCatOrig
                        End If

                        ' The record is added only after every field is set, and nothing later in
                        ' this method touches it.
                        MappingList2210.Add(Mapping2210)
                    Next
                Else

                    ' Each payroll accident ends in one of three outcomes: built as new, built
                    ' again after a flagged return, or skipped.
                    For Each Mapping2210DB In ListDataBase

                        ' An accident is matched on worker, accident id and accident date
                        ' together. If dtAcid changes in payroll, the row no longer matches and is
                        ' built as new.
                        Dim QtdeListaESoc = (From r In ListESocial
                            Where
                            ' The query is deferred and runs when Count is called, making one full
                            ' pass over ListESocial for each payroll row. And evaluates all three
                            ' comparisons for every history record, so no record is dropped early.
                            r.IDTrabalhador = Mapping2210DB.IDTrabalhador And
                            r.IDAcidente = Mapping2210DB.IDAcidente And
                            r.dtAcid = Mapping2210DB.dtAcid
                            ).Count()


                        ' No match in the history, so a fresh record is built for first sending.
                        If QtdeListaESoc = 0 Then

                            ' This copy matches the one in the empty-history branch field for
                            ' field. An accident missing from a non-empty history therefore comes
                            ' out the same as one built with no history at all.
                            Dim Mapping2210 As New S2210Mapping
                            Mapping2210.IDTrabalhador = Mapping2210DB.IDTrabalhador
                            Mapping2210.IDAcidente = Mapping2210DB.IDAcidente
                            Mapping2210.nome = Mapping2210DB.nome
                            Mapping2210.IDOperacao = OperacaoEvento.INCLUSAO
                            Mapping2210.versaoEsocial = [Shared].VersaoEsocial
                            Mapping2210.Usuario = [Shared].UsuarioBanco
                            Mapping2210.Maquina = Environment.MachineName
                            Mapping2210.indRetif = 1
                            Mapping2210.nrRecibo = Nothing
                            Mapping2210.tpAmb = [Shared].TipoAmbiente
                            Mapping2210.procEmi = 1
                            Mapping2210.verProc = [Shared].VersaoAplicativoEsocial
                            Mapping2210.tpInsc = 1
                            ' Mid counts from 1, so start 1 with length 8 keeps the leading eight
                            ' characters, the same as the first copy.
                            Mapping2210.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                            Mapping2210.cpf = Mapping2210DB.cpf
                            Mapping2210.matricula = Mapping2210DB.matricula
                            ' Example: matricula "000123" clears codCateg even when payroll holds
                            ' one. A matricula of "" or Nothing copies codCateg from payroll.
                            If Not String.IsNullOrEmpty(Mapping2210.matricula) Then
                                Mapping2210.codCateg = Nothing
                            Else
                                Mapping2210.codCateg = Mapping2210DB.codCateg
                            End If
                            Mapping2210.dtAcid = Mapping2210DB.dtAcid
                            Mapping2210.tpAcid = Mapping2210DB.tpAcid
                            If Mapping2210.tpAcid = 1 Then
                                Mapping2210.hrAcid = Mapping2210DB.hrAcid
                            ElseIf Mapping2210DB.tpCat = 2 Or Mapping2210DB.tpCat = 3 Then
                                Mapping2210.hrAcid = Mapping2210DB.hrAcid
                            ElseIf Mapping2210DB.tpAcid = 3 And Mapping2210DB.dtAcid >= CDate("2022-06-01") Then
                                Mapping2210.hrAcid = Mapping2210DB.hrAcid
                            Else
                                Mapping2210.hrAcid = Nothing
                            End If

                            If Mapping2210DB.tpAcid = 1 Then
                                Mapping2210.hrsTrabAntesAcid = Mapping2210DB.hrsTrabAntesAcid
                            ElseIf Mapping2210DB.tpAcid = 3 And Mapping2210DB.dtAcid >= CDate("2022-07-20") Then
                                Mapping2210.hrsTrabAntesAcid = Mapping2210DB.hrsTrabAntesAcid
                            Else
                                Mapping2210.hrsTrabAntesAcid = Nothing
                            End If

                            Mapping2210.tpCat = Mapping2210DB.tpCat
                            Mapping2210.indCatObito = Mapping2210DB.indCatObito

                            ' Example: indCatObito "N" with a dtObito in payroll sends dtObito as
                            ' Nothing.
                            If Mapping2210.indCatObito = "S" Then
                                Mapping2210.dtObito = Mapping2210DB.dtObito
                            Else
                                Mapping2210.dtObito = Nothing
                            End If
                            Mapping2210.indComunPolicia = Mapping2210DB.indComunPolicia
                            Mapping2210.codSitGeradora = Mapping2210DB.codSitGeradora
                            Mapping2210.iniciatCAT = Mapping2210DB.iniciatCAT
                            Mapping2210.obsCAT = Mapping2210DB.obsCAT

                            ' Example: dtAcid 2023-01-15 clears both ultDiaTrab and houveAfast,
                            ' while 2023-01-16 keeps both.
                            If (Mapping2210DB.dtAcid >= CDate("2023-01-16")) Then
                                Mapping2210.ultDiaTrab = Mapping2210DB.ultDiaTrab
                            Else
                                Mapping2210.ultDiaTrab = Nothing
                            End If
                            If (Mapping2210DB.dtAcid >= CDate("2023-01-16")) Then
                                Mapping2210.houveAfast = Mapping2210DB.houveAfast
                            Else
                                Mapping2210.houveAfast = Nothing
                            End If

                            Mapping2210.tpLocal = Mapping2210DB.tpLocal

                            Mapping2210.dscLocal = Mapping2210DB.dscLocal
                            Mapping2210.tpLograd = Mapping2210DB.tpLograd
                            Mapping2210.dscLograd = Mapping2210DB.dscLograd
                            ' Example: nrLograd "" becomes "S/N", while "120" is sent as "120".
                            If String.IsNullOrEmpty(Mapping2210DB.nrLograd) Then
                                Mapping2210.nrLograd = "S/N"
                            Else
                                Mapping2210.nrLograd = Mapping2210DB.nrLograd
                            End If

                            Mapping2210.complemento = Mapping2210DB.complemento
                            Mapping2210.bairro = Mapping2210DB.bairro
                            ' With tpLocal 2, this chain and the four blocks after it leave cep,
                            ' codMunic, uf and codPostal as Nothing and copy only pais. tpLocal 1
                            ' copies all four and clears pais.
                            If (Mapping2210.tpLocal = 1 Or Mapping2210.tpLocal = 3 Or Mapping2210.tpLocal = 5) Then
                                Mapping2210.cep = Mapping2210DB.cep
                            ElseIf Mapping2210.tpLocal = 2 Then
                                Mapping2210.cep = Nothing
                            Else
                                Mapping2210.cep = Mapping2210DB.cep
                            End If

                            If Mapping2210.tpLocal = 2 Then
                                Mapping2210.codMunic = Nothing
                            Else
                                Mapping2210.codMunic = Mapping2210DB.codMunic
                            End If

                            If Mapping2210.tpLocal = 2 Then
                                Mapping2210.uf = Nothing
                            Else
                                Mapping2210.uf = Mapping2210DB.uf
                            End If

                            If Mapping2210.tpLocal = 2 Then
                                Mapping2210.pais = Mapping2210DB.pais
                            Else
                                Mapping2210.pais = Nothing
                            End If

                            If Mapping2210.tpLocal = 2 Then
                                Mapping2210.codPostal = Nothing
                            Else
                                Mapping2210.codPostal = Mapping2210DB.codPostal
                            End If

                            ' nrInsc was derived from [Shared].CNPJEmpregador a few lines up.
                            ' Whether the ideLocalAcid pair is copied therefore depends on the
                            ' employer setting, not on this payroll row.
                            If Mapping2210.tpInsc = 1 AndAlso Not String.IsNullOrEmpty(Mapping2210.nrInsc) Then
                                Mapping2210.tpInsc_ideLocalAcid = Mapping2210DB.tpInsc_ideLocalAcid
                                Mapping2210.nrInsc_ideLocalAcid = Mapping2210DB.nrInsc_ideLocalAcid
                            End If

                            Mapping2210.codParteAting = Mapping2210DB.codParteAting
                            Mapping2210.lateralidade = Mapping2210DB.lateralidade
                            Mapping2210.codAgntCausador = Mapping2210DB.codAgntCausador
                            Mapping2210.dtAtendimento = Mapping2210DB.dtAtendimento
                            Mapping2210.hrAtendimento = Mapping2210DB.hrAtendimento
                            Mapping2210.indInternacao = Mapping2210DB.indInternacao
                            Mapping2210.durTrat = Mapping2210DB.durTrat
                            Mapping2210.indAfast = Mapping2210DB.indAfast
                            Mapping2210.dscLesao = Mapping2210DB.dscLesao
                            Mapping2210.dscCompLesao = Mapping2210DB.dscCompLesao
                            Mapping2210.diagProvavel = Mapping2210DB.diagProvavel
                            Mapping2210.codCID = Mapping2210DB.codCID
                            Mapping2210.observacao = Mapping2210DB.observacao
                            Mapping2210.nmEmit = Mapping2210DB.nmEmit
                            Mapping2210.ideOC = Mapping2210DB.ideOC
                            Mapping2210.nrOC = Mapping2210DB.nrOC
                            Mapping2210.ufOC = Mapping2210DB.ufOC

                            ' Example: tpCat 1 leaves nrRecCatOrig unassigned even when payroll
                            ' holds one, while tpCat 2 or 3 copies it.
                            If ((Mapping2210.tpCat = 2 Or Mapping2210.tpCat = 3)) Then
                                Mapping2210.nrRecCatOrig = Mapping2210DB.nrRecCatOrig
                            End If

                            ' Within this loop, only this branch and the resend branch below add
                            ' records. A matched row that is not resent adds nothing.
                            MappingList2210.Add(Mapping2210)
                        Else
                            ' Reaching here means the count above was at least one, so
                            ' RetornoESocial is never Nothing. Two or more eSocial records sharing
                            ' worker, accident and accident date make SingleOrDefault throw, and
                            ' the outer Catch then passes the error on to the caller.
                            Dim RetornoESocial = (From r In ListESocial
                                Where
                                    ' This runs the same three-field filter as the count above, so
                                    ' each matched payroll row scans ListESocial twice.
                                    r.IDTrabalhador = Mapping2210DB.IDTrabalhador And
                                    r.IDAcidente = Mapping2210DB.IDAcidente And
                                    r.dtAcid = Mapping2210DB.dtAcid).SingleOrDefault()

                            ' Only a match with idTipoRetorno 2 or flagged excluido is rebuilt.
                            ' Any other matched accident is left out, so it is not sent a second
                            ' time.
                            If RetornoESocial.idTipoRetorno = TipoRetorno.REJEITADOS Or RetornoESocial.excluido = True Then

                                ' The resent record is built fresh from the payroll row. Nothing
                                ' is read from RetornoESocial, so current payroll values go out,
                                ' not values held in the history record.
                                Dim Mapping2210 As New S2210Mapping
                                Mapping2210.IDTrabalhador = Mapping2210DB.IDTrabalhador
                                Mapping2210.IDAcidente = Mapping2210DB.IDAcidente
                                Mapping2210.nome = Mapping2210DB.nome
                                Mapping2210.IDOperacao = OperacaoEvento.INCLUSAO
                                Mapping2210.versaoEsocial = [Shared].VersaoEsocial
                                Mapping2210.Usuario = [Shared].UsuarioBanco
                                Mapping2210.Maquina = Environment.MachineName
                                ' The resent record gets the same header values as a first
                                ' sending. Only the match outcome above decided that it goes out
                                ' again.
                                Mapping2210.indRetif = 1
                                Mapping2210.nrRecibo = Nothing
                                Mapping2210.tpAmb = [Shared].TipoAmbiente
                                Mapping2210.procEmi = 1
                                Mapping2210.verProc = [Shared].VersaoAplicativoEsocial
                                Mapping2210.tpInsc = 1
                                Mapping2210.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                Mapping2210.cpf = Mapping2210DB.cpf
                                Mapping2210.matricula = Mapping2210DB.matricula
                                If Not String.IsNullOrEmpty(Mapping2210.matricula) Then
                                    Mapping2210.codCateg = Nothing
                                Else
                                    Mapping2210.codCateg = Mapping2210DB.codCateg
                                End If
                                Mapping2210.dtAcid = Mapping2210DB.dtAcid
                                Mapping2210.tpAcid = Mapping2210DB.tpAcid
                                ' Example: a resent accident with tpAcid 1 keeps hrAcid whatever
                                ' its tpCat or date, because the first test wins.
                                If Mapping2210.tpAcid = 1 Then
                                    Mapping2210.hrAcid = Mapping2210DB.hrAcid
                                ElseIf Mapping2210DB.tpCat = 2 Or Mapping2210DB.tpCat = 3 Then
                                    Mapping2210.hrAcid = Mapping2210DB.hrAcid
                                ElseIf Mapping2210DB.tpAcid = 3 And Mapping2210DB.dtAcid >= CDate("2022-06-01") Then
                                    Mapping2210.hrAcid = Mapping2210DB.hrAcid
                                Else
                                    Mapping2210.hrAcid = Nothing
                                End If

                                ' Example: a resent tpAcid 3 accident dated 2022-07-21 keeps
                                ' hrsTrabAntesAcid, while a tpAcid 2 accident clears it.
                                If Mapping2210DB.tpAcid = 1 Then
                                    Mapping2210.hrsTrabAntesAcid = Mapping2210DB.hrsTrabAntesAcid
                                ElseIf Mapping2210DB.tpAcid = 3 And Mapping2210DB.dtAcid >= CDate("2022-07-20") Then
                                    Mapping2210.hrsTrabAntesAcid = Mapping2210DB.hrsTrabAntesAcid
                                Else
                                    Mapping2210.hrsTrabAntesAcid = Nothing
                                End If

                                Mapping2210.tpCat = Mapping2210DB.tpCat
                                Mapping2210.indCatObito = Mapping2210DB.indCatObito

                                If Mapping2210.indCatObito = "S" Then
                                    Mapping2210.dtObito = Mapping2210DB.dtObito
                                Else
                                    Mapping2210.dtObito = Nothing
                                End If

                                Mapping2210.indComunPolicia = Mapping2210DB.indComunPolicia
                                Mapping2210.codSitGeradora = Mapping2210DB.codSitGeradora
                                Mapping2210.iniciatCAT = Mapping2210DB.iniciatCAT
                                Mapping2210.obsCAT = Mapping2210DB.obsCAT

                                ' Example: a resent accident dated 2022-12-31 goes out with
                                ' ultDiaTrab and houveAfast as Nothing, even if payroll now holds
                                ' both.
                                If (Mapping2210DB.dtAcid >= CDate("2023-01-16")) Then
                                    Mapping2210.ultDiaTrab = Mapping2210DB.ultDiaTrab
                                Else
                                    Mapping2210.ultDiaTrab = Nothing
                                End If
                                If (Mapping2210DB.dtAcid >= CDate("2023-01-16")) Then
                                    Mapping2210.houveAfast = Mapping2210DB.houveAfast
                                Else
                                    Mapping2210.houveAfast = Nothing
                                End If


                                Mapping2210.tpLocal = Mapping2210DB.tpLocal
                                Mapping2210.dscLocal = Mapping2210DB.dscLocal
                                Mapping2210.tpLograd = Mapping2210DB.tpLograd
                                Mapping2210.dscLograd = Mapping2210DB.dscLograd
                                ' Example: a resent accident with nrLograd Nothing becomes "S/N",
                                ' the same as an empty string.
                                If String.IsNullOrEmpty(Mapping2210DB.nrLograd) Then
                                    Mapping2210.nrLograd = "S/N"
                                Else
                                    Mapping2210.nrLograd = Mapping2210DB.nrLograd
                                End If

                                Mapping2210.complemento = Mapping2210DB.complemento
                                Mapping2210.bairro = Mapping2210DB.bairro
                                If (Mapping2210.tpLocal = 1 Or Mapping2210.tpLocal = 3 Or Mapping2210.tpLocal = 5) Then
                                    Mapping2210.cep = Mapping2210DB.cep
                                ElseIf Mapping2210.tpLocal = 2 Then
                                    Mapping2210.cep = Nothing
                                Else
                                    Mapping2210.cep = Mapping2210DB.cep
                                End If

                                ' Example: a resent accident with tpLocal 2 sends codMunic and uf
                                ' as Nothing, even when payroll holds them.
                                If Mapping2210.tpLocal = 2 Then
                                    Mapping2210.codMunic = Nothing
                                Else
                                    Mapping2210.codMunic = Mapping2210DB.codMunic
                                End If

                                If Mapping2210.tpLocal = 2 Then
                                    Mapping2210.uf = Nothing
                                Else
                                    Mapping2210.uf = Mapping2210DB.uf
                                End If

                                If Mapping2210.tpLocal = 2 Then
                                    Mapping2210.pais = Mapping2210DB.pais
                                Else
                                    Mapping2210.pais = Nothing
                                End If

                                If Mapping2210.tpLocal = 2 Then
                                    Mapping2210.codPostal = Nothing
                                Else
                                    Mapping2210.codPostal = Mapping2210DB.codPostal
                                End If

                                If Mapping2210.tpInsc = 1 AndAlso Not String.IsNullOrEmpty(Mapping2210.nrInsc) Then
                                    Mapping2210.tpInsc_ideLocalAcid = Mapping2210DB.tpInsc_ideLocalAcid
                                    Mapping2210.nrInsc_ideLocalAcid = Mapping2210DB.nrInsc_ideLocalAcid
                                End If

                                Mapping2210.codParteAting = Mapping2210DB.codParteAting
                                Mapping2210.lateralidade = Mapping2210DB.lateralidade
                                Mapping2210.codAgntCausador = Mapping2210DB.codAgntCausador
                                Mapping2210.dtAtendimento = Mapping2210DB.dtAtendimento
                                Mapping2210.hrAtendimento = Mapping2210DB.hrAtendimento
                                Mapping2210.indInternacao = Mapping2210DB.indInternacao
                                Mapping2210.durTrat = Mapping2210DB.durTrat
                                Mapping2210.indAfast = Mapping2210DB.indAfast
                                Mapping2210.dscLesao = Mapping2210DB.dscLesao
                                Mapping2210.dscCompLesao = Mapping2210DB.dscCompLesao
                                Mapping2210.diagProvavel = Mapping2210DB.diagProvavel
                                Mapping2210.codCID = Mapping2210DB.codCID
                                Mapping2210.observacao = Mapping2210DB.observacao
                                Mapping2210.nmEmit = Mapping2210DB.nmEmit
                                Mapping2210.ideOC = Mapping2210DB.ideOC
                                Mapping2210.nrOC = Mapping2210DB.nrOC
                                Mapping2210.ufOC = Mapping2210DB.ufOC

                                ' Example: a resent accident with tpCat 3 copies nrRecCatOrig from
                                ' payroll. With tpCat 1 the field keeps the new object's default.
                                If ((Mapping2210.tpCat = 2 Or Mapping2210.tpCat = 3)) Then
                                    Mapping2210.nrRecCatOrig = Mapping2210DB.nrRecCatOrig
                                End If

                                ' A matched accident whose idTipoRetorno is not 2 and whose
                                ' excluido is not True passes this If without adding a record.
                                MappingList2210.Add(Mapping2210)
                            End If
                        End If
                    Next
                End If
            Else
                ' In this mode ListESocial is loaded but never consulted. A chosen receipt is
                ' rebuilt whatever its recorded return state.
                For Each r In listaNumeroRecibo
                    ' Each receipt runs its own lookup through a fresh S2210Business, and the
                    ' returned object supplies the worker and accident ids used below. If it is
                    ' Nothing, reading its fields inside the query throws once a payroll row is
                    ' tested, and the outer Catch passes that on.
                    Dim idesocial2210 = New S2210Business().GetIdesocial(r.IdESocial)
                    ' The Where clause calls GetdtacidByIdAcidente, through a new S2210Business,
                    ' for every payroll row it tests. More than one matching payroll row makes
                    ' SingleOrDefault throw, and the outer Catch then passes the error on.
                    Dim Mapping2210DB = (From ma As S2210Mapping In ListDataBase
                        Where ma.IDTrabalhador = idesocial2210.IDTrabalhador And
                             ma.IDAcidente = idesocial2210.IDAcidente And
                             ma.dtAcid = New S2210Business().GetdtacidByIdAcidente(idesocial2210.IDAcidente)
                        ).SingleOrDefault()

                    ' A receipt with no matching payroll row adds nothing to the result, and the
                    ' loop moves on to the next receipt.
                    If Not IsNothing(Mapping2210DB) Then

                        ' Only the payroll row feeds the record, and the receipt serves just to
                        ' find it, so nrRecibo is still cleared below. Two receipts that resolve
                        ' to the same payroll row each add their own copy, because nothing checks
                        ' for repeats.
                        Dim Mapping2210 As New S2210Mapping
                        Mapping2210.IDTrabalhador = Mapping2210DB.IDTrabalhador
                        Mapping2210.IDAcidente = Mapping2210DB.IDAcidente
                        Mapping2210.nome = Mapping2210DB.nome
                        Mapping2210.IDOperacao = OperacaoEvento.INCLUSAO
                        Mapping2210.versaoEsocial = [Shared].VersaoEsocial
                        Mapping2210.Usuario = [Shared].UsuarioBanco
                        Mapping2210.Maquina = Environment.MachineName
                        Mapping2210.indRetif = 1
                        Mapping2210.nrRecibo = Nothing
                        Mapping2210.tpAmb = [Shared].TipoAmbiente
                        Mapping2210.procEmi = 1
                        Mapping2210.verProc = [Shared].VersaoAplicativoEsocial
                        Mapping2210.tpInsc = 1
                        ' This is the same employer prefix as in the other copies, so the
                        ' ideLocalAcid test later in this copy behaves as it does on the payroll
                        ' path.
                        Mapping2210.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        Mapping2210.cpf = Mapping2210DB.cpf
                        Mapping2210.matricula = Mapping2210DB.matricula
                        If Not String.IsNullOrEmpty(Mapping2210.matricula) Then
                            Mapping2210.codCateg = Nothing
                        Else
                            Mapping2210.codCateg = Mapping2210DB.codCateg
                        End If
                        Mapping2210.dtAcid = Mapping2210DB.dtAcid
                        Mapping2210.tpAcid = Mapping2210DB.tpAcid
                        ' Example: a receipt for a tpAcid 2 accident with tpCat 1 sends no hrAcid,
                        ' however the earlier sending was built.
                        If Mapping2210.tpAcid = 1 Then
                            Mapping2210.hrAcid = Mapping2210DB.hrAcid
                        ElseIf Mapping2210DB.tpCat = 2 Or Mapping2210DB.tpCat = 3 Then
                            Mapping2210.hrAcid = Mapping2210DB.hrAcid
                        ElseIf Mapping2210DB.tpAcid = 3 And Mapping2210DB.dtAcid >= CDate("2022-06-01") Then
                            Mapping2210.hrAcid = Mapping2210DB.hrAcid
                        Else
                            Mapping2210.hrAcid = Nothing
                        End If

                        If Mapping2210DB.tpAcid = 1 Then
                            Mapping2210.hrsTrabAntesAcid = Mapping2210DB.hrsTrabAntesAcid
                        ElseIf Mapping2210DB.tpAcid = 3 And Mapping2210DB.dtAcid >= CDate("2022-07-20") Then
                            Mapping2210.hrsTrabAntesAcid = Mapping2210DB.hrsTrabAntesAcid
                        Else
                            Mapping2210.hrsTrabAntesAcid = Nothing
                        End If

                        Mapping2210.tpCat = Mapping2210DB.tpCat
                        Mapping2210.indCatObito = Mapping2210DB.indCatObito
                        ' Example: indCatObito "S" with dtObito Nothing in payroll sends dtObito
                        ' as Nothing, since the value is copied as it stands.
                        If Mapping2210.indCatObito = "S" Then
                            Mapping2210.dtObito = Mapping2210DB.dtObito
                        Else
                            Mapping2210.dtObito = Nothing
                        End If

                        Mapping2210.indComunPolicia = Mapping2210DB.indComunPolicia
                        Mapping2210.codSitGeradora = Mapping2210DB.codSitGeradora
                        Mapping2210.iniciatCAT = Mapping2210DB.iniciatCAT
                        Mapping2210.obsCAT = Mapping2210DB.obsCAT

                        ' Example: a receipt for an accident dated 2023-02-01 sends ultDiaTrab and
                        ' houveAfast exactly as payroll holds them.
                        If (Mapping2210DB.dtAcid >= CDate("2023-01-16")) Then
                            Mapping2210.ultDiaTrab = Mapping2210DB.ultDiaTrab
                        Else
                            Mapping2210.ultDiaTrab = Nothing
                        End If
                        If (Mapping2210DB.dtAcid >= CDate("2023-01-16")) Then
                            Mapping2210.houveAfast = Mapping2210DB.houveAfast
                        Else
                            Mapping2210.houveAfast = Nothing
                        End If

                        Mapping2210.tpLocal = Mapping2210DB.tpLocal
                        Mapping2210.dscLocal = Mapping2210DB.dscLocal
                        Mapping2210.tpLograd = Mapping2210DB.tpLograd
                        Mapping2210.dscLograd = Mapping2210DB.dscLograd
                        If String.IsNullOrEmpty(Mapping2210DB.nrLograd) Then
                            Mapping2210.nrLograd = "S/N"
                        Else
                            Mapping2210.nrLograd = Mapping2210DB.nrLograd
                        End If

                        Mapping2210.complemento = Mapping2210DB.complemento
                        Mapping2210.bairro = Mapping2210DB.bairro
                        ' Example: tpLocal 3 copies cep through the first branch and tpLocal 4
                        ' copies it through the Else, so both send the payroll cep.
                        If (Mapping2210.tpLocal = 1 Or Mapping2210.tpLocal = 3 Or Mapping2210.tpLocal = 5) Then
                            Mapping2210.cep = Mapping2210DB.cep
                        ElseIf Mapping2210.tpLocal = 2 Then
                            Mapping2210.cep = Nothing
                        Else
                            Mapping2210.cep = Mapping2210DB.cep
                        End If

                        ' Example: a receipt for a tpLocal 2 accident clears codMunic, while
                        ' tpLocal 5 copies it.
                        If Mapping2210.tpLocal = 2 Then
                            Mapping2210.codMunic = Nothing
                        Else
                            Mapping2210.codMunic = Mapping2210DB.codMunic
                        End If

                        If Mapping2210.tpLocal = 2 Then
                            Mapping2210.uf = Nothing
                        Else
                            Mapping2210.uf = Mapping2210DB.uf
                        End If

                        If Mapping2210.tpLocal = 2 Then
                            Mapping2210.pais = Mapping2210DB.pais
                        Else
                            Mapping2210.pais = Nothing
                        End If

                        If Mapping2210.tpLocal = 2 Then
                            Mapping2210.codPostal = Nothing
                        Else
                            Mapping2210.codPostal = Mapping2210DB.codPostal
                        End If

                        If Mapping2210.tpInsc = 1 AndAlso Not String.IsNullOrEmpty(Mapping2210.nrInsc) Then
                            Mapping2210.tpInsc_ideLocalAcid = Mapping2210DB.tpInsc_ideLocalAcid
                            Mapping2210.nrInsc_ideLocalAcid = Mapping2210DB.nrInsc_ideLocalAcid
                        End If

                        Mapping2210.codParteAting = Mapping2210DB.codParteAting
                        Mapping2210.lateralidade = Mapping2210DB.lateralidade
                        Mapping2210.codAgntCausador = Mapping2210DB.codAgntCausador
                        Mapping2210.dtAtendimento = Mapping2210DB.dtAtendimento
                        Mapping2210.hrAtendimento = Mapping2210DB.hrAtendimento
                        Mapping2210.indInternacao = Mapping2210DB.indInternacao
                        Mapping2210.durTrat = Mapping2210DB.durTrat
                        Mapping2210.indAfast = Mapping2210DB.indAfast
                        Mapping2210.dscLesao = Mapping2210DB.dscLesao
                        Mapping2210.dscCompLesao = Mapping2210DB.dscCompLesao
                        Mapping2210.diagProvavel = Mapping2210DB.diagProvavel
                        Mapping2210.codCID = Mapping2210DB.codCID
                        Mapping2210.observacao = Mapping2210DB.observacao
                        Mapping2210.nmEmit = Mapping2210DB.nmEmit
                        Mapping2210.ideOC = Mapping2210DB.ideOC
                        Mapping2210.nrOC = Mapping2210DB.nrOC
                        Mapping2210.ufOC = Mapping2210DB.ufOC

                        ' Example: a receipt for a tpCat 2 accident copies nrRecCatOrig, while
                        ' tpCat 1 leaves the new object's default.
                        If ((Mapping2210.tpCat = 2 Or Mapping2210.tpCat = 3)) Then
                            Mapping2210.nrRecCatOrig = Mapping2210DB.nrRecCatOrig
                        End If

                        ' Records are added in receipt order, at most one per receipt. A receipt
                        ' with no matching payroll row goes to the message below instead.
                        MappingList2210.Add(Mapping2210)

                    Else
                        ' MsgBox is modal, so processing stops until the user closes the box, once
                        ' for each unmatched receipt.
                        MsgBox("IDTrabalhador " & r.Descricao + " não encontrado para o Mês especificado verifique se categoria do esocial, atividade, não gera esocial e a natureza da adimissão são parametrizados corretamente com o evento a ser retificado")
                    End If

                Next
            End If

            ' This line is reached only when nothing threw. The list holds zero or more records
            ' and is never Nothing.
            Return MappingList2210
        Catch ex As Exception
            ' The exception is passed on to the caller, S2210.Gera, which shows it and returns
            ' Nothing.
            Throw
        End Try

    End Function

End Class
