' Builds eSocial S5011 (consolidated social contributions, evtCS) and S5012 (consolidated IRRF,
' evtIrrf) event files from mapping records loaded by S5011Business and S5012Business. Each Gera
' call handles its records in order. For each one it fills an Evento descriptor, gives the record
' a new or reused Id, writes the XML to evento.xml in the XML folder and signs that file into
' eventoSigned.xml with the shared certificate. It then passes the Evento to Utils.Envelopar and
' appends it to the caller's eventoList, and the returned list holds the matching mappings. Both
' classes read the period, version, employer and certificate settings from [Shared], and every
' record reuses the same evento.xml path.
Imports System.Xml.Serialization
Imports System.Web.Services.Protocols
Imports System.ServiceModel
Imports System.IO
Imports System.Xml
Imports System.Data.OleDb
Imports System.Runtime.InteropServices


''' <summary>
''' Writes one evtCS document per mapping record; its ArquivoEmUso is the same code as the one in
''' S5012.
''' </summary>
Public Class S5011

    ''' <summary>
    ''' Probes the file by opening it with FileMode.Open, which requests read/write access with no
    ''' sharing, and closing it at once. Only IOException is caught, so other exception types, such
    ''' as an access denial, propagate to the caller.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using f As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ioEx As IOException
            ' Keeps only the low 16 bits of the exception's HRESULT; for example &H80070021 And
            ' &HFFFF gives &H21, which makes the function return True.
            Dim errorCode As Integer = Marshal.GetHRForException(ioEx) And &HFFFF
            ' Only these two codes count as "in use". A missing file also raises an IOException,
            ' but its code differs, so it yields False just like a file that opened normally.
            Return errorCode = &H20 OrElse errorCode = &H21
        End Try
        ' Reached only when the open succeeded, so the file exists and no other handle blocked it.
        Return False
    End Function

    ''' <summary>
    ''' Records whose envelope fails are skipped, and the loop goes on. A signing failure or any
    ''' exception returns Nothing and removes the events this call added to eventoList.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento)) As List(Of S5011Mapping)

        ' Snapshot of the caller's list size used by both rollback paths. For example, with 3
        ' events already in eventoList, a failure after two records were added runs RemoveRange(3,
        ' 2) and leaves the original 3. A Nothing list counts as 0, and the rollback checks skip
        ' it.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            ' Gets only the mappings whose Evento was enveloped, in loading order, so it runs
            ' parallel to the Evento objects this call adds to eventoList.
            Dim result As New List(Of S5011Mapping)()
            '
            Dim listaS5011 As List(Of S5011Mapping) = New S5011Business().Get()

            ' Placeholder; each loop pass replaces it with a fresh Evento, so eventoList never
            ' receives the same instance twice.
            Dim evento As New Evento()

            ' Counter for new Ids. It starts at 0 on every call and grows only when a record needs
            ' a new Id, so the first new Id of each call ends in 00000.
            Dim i As Integer

            ' Records are handled strictly one at a time because every pass writes and signs the
            ' same evento.xml path.
            For Each v As S5011Mapping In listaS5011

                evento = New Evento
                evento.Nome = "S5011"
                evento.Descricao = "Informações das contribuições sociais consolidadas por contribuinte"
                ' The group comes from Utils.GetGrupo keyed by the event name set just above, so
                ' the name must be assigned first.
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                ' The namespace is the evtCS base URI plus the version text that RetornaVersaoXSD
                ' picks for this event's XSD and the configured eSocial version. The root xmlns
                ' attribute written below is built the same way, so the two must change together.
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' The validity start is year-month with the month padded to two digits; Mes "3"
                ' gives Ano & "-03".
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""
                '
                Dim existeArquivoEmUso As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                '
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)

                    Dim isRetificacao As Boolean = False
                    '
                    If v.IdESocial = "0" OrElse IsNothing(v.IdESocial) Then
                        ' A stored Id of "0" or Nothing means the record has none yet. The new one
                        ' is GetID of the employer CNPJ with 8, followed by the counter padded to
                        ' 5 digits; i = 12 gives the suffix 00012.
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & i.ToString.PadLeft(5, "0")
                        i = i + 1
                    Else
                        ' A record that already has an Id asks the user first; Yes reuses that
                        ' stored Id for the new document.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2206 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            evento.Id = v.IdESocial
                            isRetificacao = True
                        Else
                            ' No skips the record: it gets no signed file, no Evento and no result
                            ' entry, and the counter is not advanced. The XmlTextWriter has
                            ' already been created for evento.xml, and leaving the Using block
                            ' disposes it.
                            Continue For
                        End If
                    End If
                    '
                    v.IdESocial = evento.Id
                    '
                    writer.Formatting = Formatting.Indented
                    ' Nesting is eSocial > evtCS > ideEvento, ideEmpregador, infoCS. Every
                    ' WriteStartElement is paired with a WriteEndElement further down. By now
                    ' v.IdESocial holds the chosen Id, so the Id attribute and the returned
                    ' mapping both carry it.
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtCS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtCS")
                    writer.WriteAttributeString("Id", v.IdESocial)
                    '
                    writer.WriteStartElement("ideEvento")
                    ' The optional groups below test whether IntegerToString or DecimalToString
                    ' gives empty text. Mandatory elements such as these are written even when
                    ' their text is empty.
                    writer.WriteElementString("indApuracao", v.indApuracao.IntegerToString)
                    writer.WriteElementString("perApur", v.perApur)
                    writer.WriteEndElement()
                    '
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", v.tpInsc.IntegerToString)
                    writer.WriteElementString("nrInsc", v.nrInsc)
                    writer.WriteEndElement()
                    '
                    writer.WriteStartElement("infoCS")
                    '
                    writer.WriteElementString("nrRecArqBase", v.nrRecArqBase)
                    ' indExistInfo is written unconditionally; only the groups after it depend on
                    ' emptiness checks.
                    writer.WriteElementString("indExistInfo", v.indExistInfo.IntegerToString)
                    '
                    If Not String.IsNullOrEmpty(v.vrDescCP.DecimalToString) Or Not String.IsNullOrEmpty(v.vrCpSeg.DecimalToString) Then

                        ' infoCPSeg appears when at least one of its two values has text. Both
                        ' children are then written, one of them possibly as an empty element.
                        writer.WriteStartElement("infoCPSeg")

                        writer.WriteElementString("vrDescCP", v.vrDescCP.DecimalToString)
                        writer.WriteElementString("vrCpSeg", v.vrCpSeg.DecimalToString)

                        writer.WriteEndElement()

                    End If
                    '
                    writer.WriteStartElement("infoContrib")
                    '
                    writer.WriteElementString("classTrib", v.classTrib)

                    '
                    If Not String.IsNullOrEmpty(v.indCoop.IntegerToString) Or Not String.IsNullOrEmpty(v.indConstr.IntegerToString) Or Not String.IsNullOrEmpty(v.percRedContrib.DecimalToString) Or Not String.IsNullOrEmpty(v.fatorMes.DecimalToString) Or Not String.IsNullOrEmpty(v.fator13.DecimalToString) Then
                        '
                        If Not String.IsNullOrEmpty(v.indCoop.IntegerToString) Or Not String.IsNullOrEmpty(v.indConstr.IntegerToString) Or Not String.IsNullOrEmpty(v.percRedContrib.DecimalToString) Then
                            ' infoPJ is opened under the same three-field test that later closes
                            ' it, so start and end stay paired. indCoop and indConstr are always
                            ' written inside it, while indSubstPatr and percRedContrib are added
                            ' only when they have text.
                            writer.WriteStartElement("infoPJ")
                            writer.WriteElementString("indCoop", v.indCoop.IntegerToString)
                            writer.WriteElementString("indConstr", v.indConstr.IntegerToString)
                            If Not String.IsNullOrEmpty(v.indSubstPatr.IntegerToString) Then writer.WriteElementString("indSubstPatr", v.indSubstPatr.IntegerToString)
                            If Not String.IsNullOrEmpty(v.percRedContrib.DecimalToString) Then writer.WriteElementString("percRedContrib", v.percRedContrib.DecimalToString)
                        End If

                        ' infoPJ's closing call comes after this block. So infoAtConc lands inside
                        ' infoPJ when infoPJ was opened, and directly under infoContrib otherwise.
                        ' Both factors are written once either one has text.
                        If Not String.IsNullOrEmpty(v.fatorMes.DecimalToString) Or Not String.IsNullOrEmpty(v.fator13.DecimalToString) Then
                            writer.WriteStartElement("infoAtConc")
                            writer.WriteElementString("fatorMes", v.fatorMes.DecimalToString)
                            writer.WriteElementString("fator13", v.fator13.DecimalToString)
                            writer.WriteEndElement()
                        End If

                        ' Same condition as the one that opened infoPJ; changing either test on
                        ' its own leaves the XML unbalanced.
                        If Not String.IsNullOrEmpty(v.indCoop.IntegerToString) Or Not String.IsNullOrEmpty(v.indConstr.IntegerToString) Or Not String.IsNullOrEmpty(v.percRedContrib.DecimalToString) Then writer.WriteEndElement()
                    End If
                    '
                    writer.WriteEndElement()
                    '
                    If Not IsNothing(v.listaIdeEstab) Then
                        '
                        For Each vIdeEstab As S5011IdeEstab In v.listaIdeEstab
                            '
                            writer.WriteStartElement("ideEstab")
                            '
                            writer.WriteElementString("tpInsc", vIdeEstab.tpInsc.IntegerToString)
                            ' Inside each ideEstab the order is infoEstab, then ideLotacao
                            ' entries, basesComerc entries and infoCREstab entries. A Nothing list
                            ' just omits its part.
                            writer.WriteElementString("nrInsc", vIdeEstab.nrInsc)
                            '
                            If Not String.IsNullOrEmpty(vIdeEstab.cnaePrep.IntegerToString) Or Not String.IsNullOrEmpty(vIdeEstab.aliqRat.IntegerToString) Or Not String.IsNullOrEmpty(vIdeEstab.fap.DecimalToString) Or Not String.IsNullOrEmpty(vIdeEstab.aliqRatAjust.DecimalToString) Or Not String.IsNullOrEmpty(vIdeEstab.indSubstPatrObra.IntegerToString) Then
                                '
                                writer.WriteStartElement("infoEstab")
                                '
                                writer.WriteElementString("cnaePrep", vIdeEstab.cnaePrep.IntegerToString)
                                ' infoEstab writes all four of these values whenever any of its
                                ' five fields has text. It adds infoComplObra only for a non-empty
                                ' indSubstPatrObra.
                                writer.WriteElementString("aliqRat", vIdeEstab.aliqRat.IntegerToString)
                                writer.WriteElementString("fap", vIdeEstab.fap.DecimalToString)
                                writer.WriteElementString("aliqRatAjust", vIdeEstab.aliqRatAjust.DecimalToString)
                                '
                                If Not String.IsNullOrEmpty(vIdeEstab.indSubstPatrObra.IntegerToString) Then
                                    writer.WriteStartElement("infoComplObra")
                                    writer.WriteElementString("indSubstPatrObra", vIdeEstab.indSubstPatrObra.IntegerToString)
                                    writer.WriteEndElement()
                                End If

                                writer.WriteEndElement()
                            End If
                            '
                            If Not IsNothing(vIdeEstab.listaIdeLotacao) Then

                                ' Each ideLotacao holds codLotacao, fpas and codTercs. The
                                ' optional parts follow in a fixed order: codTercsSusp,
                                ' infoTercSusp entries, infoEmprParcial, dadosOpPort, basesRemun
                                ' entries, basesAvNPort and infoSubstPatrOpPort.
                                For Each ideLotacao As S5011IdeLotacao In vIdeEstab.listaIdeLotacao

                                    writer.WriteStartElement("ideLotacao")
                                    writer.WriteElementString("codLotacao", ideLotacao.codLotacao)
                                    writer.WriteElementString("fpas", ideLotacao.fpas.IntegerToString)
                                    writer.WriteElementString("codTercs", ideLotacao.codTercs)
                                    '
                                    If Not String.IsNullOrEmpty(ideLotacao.codTercsSusp) Then writer.WriteElementString("codTercsSusp", ideLotacao.codTercsSusp)
                                    '
                                    If Not IsNothing(ideLotacao.listaInfoTercSusp) Then
                                        ' One infoTercSusp element per item, each holding a single
                                        ' codTerc.
                                        For Each infoTercSusp As S5011InfoTercSusp In ideLotacao.listaInfoTercSusp
                                            writer.WriteStartElement("infoTercSusp")
                                            writer.WriteElementString("codTerc", infoTercSusp.codTerc)
                                            writer.WriteEndElement()
                                        Next
                                    End If
                                    '
                                    If Not String.IsNullOrEmpty(ideLotacao.tpInscContrat.IntegerToString) Or Not String.IsNullOrEmpty(ideLotacao.nrInscContrat) Or Not String.IsNullOrEmpty(ideLotacao.tpInscProp.IntegerToString) Or Not String.IsNullOrEmpty(ideLotacao.nrInscProp) Or Not String.IsNullOrEmpty(ideLotacao.cnoObra) Then

                                        ' Written when any of its five fields has text; all five
                                        ' are then written, empty ones included.
                                        writer.WriteStartElement("infoEmprParcial")
                                        writer.WriteElementString("tpInscContrat", ideLotacao.tpInscContrat.IntegerToString)
                                        writer.WriteElementString("nrInscContrat", ideLotacao.nrInscContrat)
                                        writer.WriteElementString("tpInscProp", ideLotacao.tpInscProp.IntegerToString)
                                        writer.WriteElementString("nrInscProp", ideLotacao.nrInscProp)
                                        writer.WriteElementString("cnoObra", ideLotacao.cnoObra)
                                        writer.WriteEndElement()

                                    End If
                                    '
                                    If Not String.IsNullOrEmpty(ideLotacao.cnpjOpPortuarioDadosOpPort) Or Not String.IsNullOrEmpty(ideLotacao.aliqRat.IntegerToString) Or Not String.IsNullOrEmpty(ideLotacao.fap.DecimalToString) Or Not String.IsNullOrEmpty(ideLotacao.aliqRatAjust.DecimalToString) Then

                                        ' This cnpjOpPortuario comes from
                                        ' cnpjOpPortuarioDadosOpPort, a different field from the
                                        ' one written under infoSubstPatrOpPort below. All four
                                        ' children are written once any of them has text.
                                        writer.WriteStartElement("dadosOpPort")
                                        writer.WriteElementString("cnpjOpPortuario", ideLotacao.cnpjOpPortuarioDadosOpPort)
                                        writer.WriteElementString("aliqRat", ideLotacao.aliqRat.IntegerToString)
                                        writer.WriteElementString("fap", ideLotacao.fap.DecimalToString)
                                        writer.WriteElementString("aliqRatAjust", ideLotacao.aliqRatAjust.DecimalToString)
                                        writer.WriteEndElement()

                                    End If
                                    '
                                    If Not IsNothing(ideLotacao.listaBasesRemun) Then
                                        For Each vBasesRemun As S5011BasesRemun In ideLotacao.listaBasesRemun
                                            writer.WriteStartElement("basesRemun")
                                            writer.WriteElementString("indIncid", vBasesRemun.indIncid.IntegerToString)
                                            writer.WriteElementString("codCateg", vBasesRemun.codCateg.IntegerToString)
                                            ' basesCp opens here and is closed by the first of the
                                            ' two closing calls at the end of this loop body; the
                                            ' second closes basesRemun. The eight base and
                                            ' suspended-base values are always written.
                                            writer.WriteStartElement("basesCp")
                                            writer.WriteElementString("vrBcCp00", vBasesRemun.vrBcCp00.DecimalToString)
                                            writer.WriteElementString("vrBcCp15", vBasesRemun.vrBcCp15.DecimalToString)
                                            writer.WriteElementString("vrBcCp20", vBasesRemun.vrBcCp20.DecimalToString)
                                            writer.WriteElementString("vrBcCp25", vBasesRemun.vrBcCp25.DecimalToString)
                                            writer.WriteElementString("vrSuspBcCp00", vBasesRemun.vrSuspBcCp00.DecimalToString)
                                            writer.WriteElementString("vrSuspBcCp15", vBasesRemun.vrSuspBcCp15.DecimalToString)
                                            writer.WriteElementString("vrSuspBcCp20", vBasesRemun.vrSuspBcCp20.DecimalToString)
                                            writer.WriteElementString("vrSuspBcCp25", vBasesRemun.vrSuspBcCp25.DecimalToString)
                                            '
                                            If Not String.IsNullOrEmpty(vBasesRemun.vrBcCp00VA.DecimalToString) Then writer.WriteElementString("vrBcCp00VA", vBasesRemun.vrBcCp00VA.DecimalToString)
                                            ' The VA values, both base and suspended, are added
                                            ' one by one, each only when its own text is
                                            ' non-empty.
                                            If Not String.IsNullOrEmpty(vBasesRemun.vrBcCp15VA.DecimalToString) Then writer.WriteElementString("vrBcCp15VA", vBasesRemun.vrBcCp15VA.DecimalToString)
                                            If Not String.IsNullOrEmpty(vBasesRemun.vrBcCp20VA.DecimalToString) Then writer.WriteElementString("vrBcCp20VA", vBasesRemun.vrBcCp20VA.DecimalToString)
                                            If Not String.IsNullOrEmpty(vBasesRemun.vrBcCp25VA.DecimalToString) Then writer.WriteElementString("vrBcCp25VA", vBasesRemun.vrBcCp25VA.DecimalToString)
                                            '
                                            If Not String.IsNullOrEmpty(vBasesRemun.vrSuspBcCp00VA.DecimalToString) Then writer.WriteElementString("vrSuspBcCp00VA", vBasesRemun.vrSuspBcCp00VA.DecimalToString)
                                            If Not String.IsNullOrEmpty(vBasesRemun.vrSuspBcCp15VA.DecimalToString) Then writer.WriteElementString("vrSuspBcCp15VA", vBasesRemun.vrSuspBcCp15VA.DecimalToString)
                                            If Not String.IsNullOrEmpty(vBasesRemun.vrSuspBcCp20VA.DecimalToString) Then writer.WriteElementString("vrSuspBcCp20VA", vBasesRemun.vrSuspBcCp20VA.DecimalToString)
                                            If Not String.IsNullOrEmpty(vBasesRemun.vrSuspBcCp25VA.DecimalToString) Then writer.WriteElementString("vrSuspBcCp25VA", vBasesRemun.vrSuspBcCp25VA.DecimalToString)

                                            ' These six values come before basesCp is closed, so
                                            ' they are written inside basesCp rather than directly
                                            ' under basesRemun.
                                            writer.WriteElementString("vrDescSest", vBasesRemun.vrDescSest.DecimalToString)
                                            writer.WriteElementString("vrCalcSest", vBasesRemun.vrCalcSest.DecimalToString)
                                            writer.WriteElementString("vrDescSenat", vBasesRemun.vrDescSenat.DecimalToString)
                                            writer.WriteElementString("vrCalcSenat", vBasesRemun.vrCalcSenat.DecimalToString)
                                            writer.WriteElementString("vrSalFam", vBasesRemun.vrSalFam.DecimalToString)
                                            writer.WriteElementString("vrSalMat", vBasesRemun.vrSalMat.DecimalToString)
                                            writer.WriteEndElement()
                                            writer.WriteEndElement()

                                        Next
                                    End If
                                    '
                                    If Not String.IsNullOrEmpty(ideLotacao.vrBcCp00.DecimalToString) Or Not String.IsNullOrEmpty(ideLotacao.vrBcCp15.DecimalToString) Or Not String.IsNullOrEmpty(ideLotacao.vrBcCp20.DecimalToString) Or Not String.IsNullOrEmpty(ideLotacao.vrBcCp25.DecimalToString) Or Not String.IsNullOrEmpty(ideLotacao.vrBcCp13.DecimalToString) Or Not String.IsNullOrEmpty(ideLotacao.vrDescCP.DecimalToString) Then

                                        ' basesAvNPort appears when any of its six values has
                                        ' text, and then all six are written.
                                        writer.WriteStartElement("basesAvNPort")
                                        writer.WriteElementString("vrBcCp00", ideLotacao.vrBcCp00.DecimalToString)
                                        writer.WriteElementString("vrBcCp15", ideLotacao.vrBcCp15.DecimalToString)
                                        writer.WriteElementString("vrBcCp20", ideLotacao.vrBcCp20.DecimalToString)
                                        writer.WriteElementString("vrBcCp25", ideLotacao.vrBcCp25.DecimalToString)
                                        writer.WriteElementString("vrBcCp13", ideLotacao.vrBcCp13.DecimalToString)
                                        writer.WriteElementString("vrDescCP", ideLotacao.vrDescCP.DecimalToString)
                                        writer.WriteEndElement()

                                    End If
                                    '
                                    If Not String.IsNullOrEmpty(ideLotacao.cnpjOpPortuarioInfoSubstPatrOpPort) Then

                                        ' Written only for a non-empty
                                        ' cnpjOpPortuarioInfoSubstPatrOpPort.
                                        writer.WriteStartElement("infoSubstPatrOpPort")
                                        writer.WriteElementString("cnpjOpPortuario", ideLotacao.cnpjOpPortuarioInfoSubstPatrOpPort)
                                        writer.WriteEndElement()
                                    End If

                                    ' Closes ideLotacao.
                                    writer.WriteEndElement()

                                Next

                            End If
                            '
                            If Not IsNothing(vIdeEstab.listaBasesComerc) Then

                                For Each vBasesComerc As S5011BasesComerc In vIdeEstab.listaBasesComerc

                                    ' indComerc and vrBcComPR are always written; the three
                                    ' suspended values follow only when they have text.
                                    writer.WriteStartElement("basesComerc")
                                    writer.WriteElementString("indComerc", vBasesComerc.indComerc.IntegerToString)
                                    writer.WriteElementString("vrBcComPR", vBasesComerc.vrBcComPR.DecimalToString)
                                    If Not String.IsNullOrEmpty(vBasesComerc.vrCPSusp.DecimalToString) Then writer.WriteElementString("vrCPSusp", vBasesComerc.vrCPSusp.DecimalToString)
                                    If Not String.IsNullOrEmpty(vBasesComerc.vrRatSusp.DecimalToString) Then writer.WriteElementString("vrRatSusp", vBasesComerc.vrRatSusp.DecimalToString)
                                    If Not String.IsNullOrEmpty(vBasesComerc.vrSenarSusp.DecimalToString) Then writer.WriteElementString("vrSenarSusp", vBasesComerc.vrSenarSusp.DecimalToString)
                                    writer.WriteEndElement()

                                Next

                            End If
                            '
                            If Not IsNothing(vIdeEstab.listaInfoCREstab) Then

                                For Each vInfoCREstab As S5011InfoCREstab In vIdeEstab.listaInfoCREstab

                                    ' tpCR and vrCR are always written; vrSuspCR only when it is
                                    ' non-empty.
                                    writer.WriteStartElement("infoCREstab")
                                    writer.WriteElementString("tpCR", vInfoCREstab.tpCR.IntegerToString)
                                    writer.WriteElementString("vrCR", vInfoCREstab.vrCR.DecimalToString)
                                    If Not String.IsNullOrEmpty(vInfoCREstab.vrSuspCR.DecimalToString) Then writer.WriteElementString("vrSuspCR", vInfoCREstab.vrSuspCR.DecimalToString)
                                    writer.WriteEndElement()

                                Next

                            End If

                            ' Closes ideEstab.
                            writer.WriteEndElement()

                        Next

                    End If
                    '
                    If Not IsNothing(v.listaInfoCRContrib) Then

                        ' Contributor-level infoCRContrib entries come after all ideEstab
                        ' elements, still inside infoCS.
                        For Each vInfoCRContrib As S5011InfoCRContrib In v.listaInfoCRContrib

                            writer.WriteStartElement("infoCRContrib")
                            writer.WriteElementString("tpCR", vInfoCRContrib.tpCR.IntegerToString)
                            writer.WriteElementString("vrCR", vInfoCRContrib.vrCR.DecimalToString)
                            If Not String.IsNullOrEmpty(vInfoCRContrib.vrCRSusp.DecimalToString) Then writer.WriteElementString("vrCRSusp", vInfoCRContrib.vrCRSusp.DecimalToString)
                            writer.WriteEndElement()

                        Next

                    End If

                    ' Closes infoCS; the next two calls close evtCS and eSocial.
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    ' The document must be complete and the file closed before the signing step
                    ' below reads it.
                    writer.Close()
                    writer.Dispose()

                End Using

                ' Signing runs once per record, right after the file is closed, because the next
                ' record rewrites evento.xml. The output goes to eventoSigned.xml, which each
                ' record also overwrites.
                If Not New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                '
                existeArquivoEmUso = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                '
                If New Utils().Envelopar(evento) Then
                    '
                    existeArquivoEmUso = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                    ' Only an enveloped Evento is added, together with its mapping, which keeps
                    ' both lists parallel. When Envelopar returns False, v.IdESocial has already
                    ' been changed and the counter may have moved on.
                    eventoList.Add(evento)
                    result.Add(v)

                End If

            Next

            ' Empty when no mappings were loaded or none was enveloped; Nothing comes only from
            ' the two failure paths.
            Return result

        Catch ex As Exception
            '
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            ' Shows the full exception text, stack trace included, before the rollback result is
            ' returned.
            MsgBox(ex.ToString)
            Return Nothing
            '
        End Try

    End Function

End Class

''' <summary>
''' Follows the same per-record flow as S5011 but writes the smaller evtIrrf document.
''' </summary>
Public Class S5012

#Region "Gera"

    ''' <summary>
    ''' Same probe as S5011.ArquivoEmUso: open with no sharing, and True only when an IOException
    ''' carries one of the two codes below.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using f As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ioEx As IOException
            Dim errorCode As Integer = Marshal.GetHRForException(ioEx) And &HFFFF
            Return errorCode = &H20 OrElse errorCode = &H21
        End Try
        Return False
    End Function

    ''' <summary>
    ''' An exception here shows an error message, removes the events this call added to eventoList
    ''' and returns Nothing.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento)) As List(Of S5012Mapping)

        ' Same rollback snapshot as in S5011: on any failure path the events added by this call
        ' are removed and earlier ones stay.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim result As New List(Of S5012Mapping)()
            '
            Dim listaS5012 As List(Of S5012Mapping) = New S5012Business().Get()

            Dim evento As New Evento()

            ' Here the new-Id counter starts from S5012Business.MaxID() instead of 0. If it
            ' returns 41, the first new Id ends in 00041 and the next in 00042.
            Dim idESocial As Integer = New S5012Business().MaxID()

            For Each v As S5012Mapping In listaS5012
                '
                evento = New Evento
                evento.Nome = "S5012"
                evento.Descricao = "Informações do IRRF consolidadas por contribuinte"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                ' The evtIrrf namespace is built the same way as the xmlns attribute written
                ' below, so the two must change together.
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrf/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""
                '
                Dim existeArquivoEmUso As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                '
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)

                    Dim isRetificacao As Boolean = False
                    '
                    If v.IdESocial = "0" OrElse IsNothing(v.IdESocial) Then
                        ' Same Id shape as in S5011: GetID of the employer CNPJ with 8, plus the
                        ' counter padded to 5 digits.
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & idESocial.ToString.PadLeft(5, "0")
                        idESocial = idESocial + 1
                    Else
                        ' Yes reuses the stored Id; No skips the record entirely and leaves the
                        ' counter unchanged.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S5012 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            evento.Id = v.IdESocial
                            isRetificacao = True
                        Else
                            Continue For
                        End If
                    End If
                    '
                    v.IdESocial = evento.Id
                    '
                    writer.Formatting = Formatting.Indented
                    ' Nesting is eSocial > evtIrrf > ideEvento, ideEmpregador, infoIRRF, and each
                    ' element opened here is closed further down in reverse order.
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtIrrf/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtIrrf")
                    ' v.IdESocial was just set to evento.Id, so the document's Id and the Evento's
                    ' Id match.
                    writer.WriteAttributeString("Id", v.IdESocial)
                    '
                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("perApur", v.perApur)
                    writer.WriteEndElement()
                    '
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", v.tpInsc)
                    writer.WriteElementString("nrInsc", v.nrInsc)
                    writer.WriteEndElement()
                    '
                    writer.WriteStartElement("infoIRRF")
                    '
                    writer.WriteElementString("nrRecArqBase", v.nrRecArqBase)
                    writer.WriteElementString("indExistInfo", v.indExistInfo.ToString)
                    '
                    writer.WriteEndElement()
                    ' After infoIRRF is closed, these two calls close evtIrrf and then eSocial.
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    ' The file must be closed before signing reads it, because each record
                    ' overwrites the same evento.xml.
                    writer.Close()
                    writer.Dispose()

                End Using

                ' As in S5011, a signing failure ends the whole call with Nothing and removes the
                ' events this call already added to eventoList.
                If Not New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                '
                existeArquivoEmUso = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                '
                If New Utils().Envelopar(evento) Then
                    '
                    existeArquivoEmUso = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                    ' Only an enveloped Evento is added, together with its mapping, which keeps
                    ' eventoList and result parallel for this call.
                    eventoList.Add(evento)
                    result.Add(v)

                End If

            Next

            ' Empty when no mappings were loaded, when every record was skipped or when none was
            ' enveloped.
            Return result

        Catch ex As Exception
            '
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            ' Shows a fixed error text along with ex.Message through MsgBox10, whereas S5011 shows
            ' the full exception text.
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S5012!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
            '
        End Try

    End Function

#End Region

End Class
