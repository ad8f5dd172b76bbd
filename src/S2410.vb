' Generates, signs and envelopes one benefit-start XML event for each record that
' S2410Business.RETORNA_DADOS returns. It returns the records whose Evento was accepted and
' appends those events to the caller's list. Each record is written to evento.xml in
' CaminhoPastaXml, then Utils.SignXmlFile2 signs it into eventoSigned.xml, then it goes to
' Utils.Envelopar. The order matters because the next record overwrites both files. Every record
' gets a newly generated Id and the user is never prompted. Optional XML groups are written only
' when at least one of their source fields has text.
Imports System.IO
Imports System.Xml
Imports DevExpress.XtraEditors

Public Class S2410
    ''' <summary>
    ''' Probes for an exclusive open. Opening with only a FileMode requests read/write access with
    ''' no sharing, so a handle held elsewhere makes the open fail.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using key As IO.FileStream = File.Open(arquivo, FileMode.Open)

            End Using

        Catch e As IOException
            ' Masking with 65535 keeps the low 16 bits of the HRESULT. 0x80070021 yields 33 and
            ' returns True, and any other IOException code returns False.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(e) And ((1 << 16) - 1)
            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Events go into eventoList as they are accepted. A signing failure or a caught exception
    ''' returns Nothing and removes from eventoList what this call already added.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento), Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2410Mapping)
        ' This is the index where this call's additions begin. With 5 events already present and 3
        ' added before a failure, RemoveRange(5, 3) removes exactly those 3.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim S2410List As New List(Of S2410Mapping)

            Dim listaS2410 As New S2410Business
            Dim FilesList As List(Of S2410Mapping)
            FilesList = listaS2410.RETORNA_DADOS(listaNumeroRecibo)
            PrincipalForm.BarraCarregamento.EditValue = 0
            ' Maximum equals the record count, and each iteration that finishes adds 1 at the end
            ' of the loop.
            PrincipalForm.BarraCarregamento.Properties.Maximum = FilesList.Count
            Dim evento As New Evento

            Dim sequencial As Integer = 0
            For Each file As S2410Mapping In FilesList
                evento = New Evento
                evento.Nome = "S2410"
                file.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Cadastro de Benefício - Entes Públicos - Início"
                evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' With a Mes of "7", PadLeft gives "07", so IniValid is the year, a hyphen and 07.
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""

                Dim sA = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                Using sw As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    ' The Id is the GetID prefix plus a five-digit counter that starts at 0 on
                    ' each call (00000, 00001 and so on). It replaces any IdESocial the record
                    ' already had.
                    evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & sequencial.ToString().PadLeft(5, "0")
                    sequencial = sequencial + 1

                    file.IdESocial = evento.Id

                    sw.Formatting = Formatting.Indented
                    sw.WriteStartDocument()
                    sw.WriteStartElement("eSocial")
                    sw.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    sw.WriteStartElement("evtCdBenIn")
                    sw.WriteAttributeString("Id", file.IdESocial)

                    sw.WriteStartElement("ideEvento")
                    sw.WriteElementString("indRetif", ExtendedMethods.IntegerToString(file.indRetif))
                    If Not String.IsNullOrEmpty(file.nrRecibo) Then sw.WriteElementString("nrRecibo", file.nrRecibo)
                    sw.WriteElementString("tpAmb", CType([Shared].TipoAmbiente, String))
                    sw.WriteElementString("procEmi", ExtendedMethods.IntegerToString(file.procEmi))
                    sw.WriteElementString("verProc", file.verProc)
                    sw.WriteEndElement()

                    sw.WriteStartElement("ideEmpregador")
                    sw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(file.tpInsc))
                    ' Takes the first eight characters of the shared employer CNPJ.
                    sw.WriteElementString("nrInsc", Mid([Shared].CNPJEmpregador, 1, 8))
                    sw.WriteEndElement()

                    sw.WriteStartElement("beneficiario")
                    sw.WriteElementString("cpfBenef", file.Cpf)
                    If Not String.IsNullOrEmpty(file.matricula) Then sw.WriteElementString("matricula", file.matricula)
                    If Not String.IsNullOrEmpty(file.cnpjOrigem) Then sw.WriteElementString("cnpjOrigem", file.cnpjOrigem)
                    sw.WriteEndElement()

                    sw.WriteStartElement("infoBenInicio")
                    sw.WriteElementString("cadIni", file.cadIni)
                    ' indSitBenef and dtPublic are left out whenever their converted text is
                    ' empty.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(file.indSitBenef)) Then sw.WriteElementString("indSitBenef", ExtendedMethods.IntegerToString(file.indSitBenef))
                    sw.WriteElementString("nrBeneficio", file.nrBeneficio)
                    sw.WriteElementString("dtIniBeneficio", ExtendedMethods.DateToString(file.dtIniBeneficio))
                    If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(file.dtPublic)) Then sw.WriteElementString("dtPublic", ExtendedMethods.DateToString(file.dtPublic))

                    sw.WriteStartElement("dadosBeneficio")
                    sw.WriteElementString("tpBeneficio", file.tpBeneficio)
                    sw.WriteElementString("tpPlanRP", ExtendedMethods.IntegerToString(file.tpPlanRP))
                    If Not String.IsNullOrEmpty(file.dsc) Then sw.WriteElementString("dsc", file.dsc)
                    If Not String.IsNullOrEmpty(file.indDecJud) Then sw.WriteElementString("indDecJud", file.indDecJud)

                    ' Or evaluates every operand. infoPenMorte opens when tpPenMorte, cpfInst or
                    ' dtInst has text, and once it is open, tpPenMorte is written even if empty.
                    If Not String.IsNullOrEmpty(file.tpPenMorte) Or Not String.IsNullOrEmpty(file.cpfInst) Or Not String.IsNullOrEmpty(ExtendedMethods.DateToString(file.dtInst)) Then
                        sw.WriteStartElement("infoPenMorte")
                        sw.WriteElementString("tpPenMorte", file.tpPenMorte)
                        ' instPenMorte needs cpfInst or dtInst. Both elements are then written, so
                        ' the one without text still produces an element.
                        If Not String.IsNullOrEmpty(file.cpfInst) Or Not String.IsNullOrEmpty(ExtendedMethods.DateToString(file.dtInst)) Then
                            sw.WriteStartElement("instPenMorte")
                            sw.WriteElementString("cpfInst", file.cpfInst)
                            sw.WriteElementString("dtInst", ExtendedMethods.DateToString(file.dtInst))
                            sw.WriteEndElement()
                        End If
                        sw.WriteEndElement()
                    End If

                    ' Closes only dadosBeneficio. sucessaoBenef, mudancaCPF and infoBenTermino
                    ' below stay inside infoBenInicio.
                    sw.WriteEndElement()

                    ' The group is written if any one of the four succession fields has text. An
                    ' observacao alone would still produce cnpjOrgaoAnt, nrBeneficioAnt and
                    ' dtTransf, possibly empty.
                    If Not String.IsNullOrEmpty(file.cnpjOrgaoAnt_sucessaoBenef) Or Not String.IsNullOrEmpty(file.nrBeneficioAnt_sucessaoBenef) Or Not String.IsNullOrEmpty(ExtendedMethods.DateToString(file.dtTransf_sucessaoBenef)) Or Not String.IsNullOrEmpty(file.observacao_sucessaoBenef) Then

                        sw.WriteStartElement("sucessaoBenef")
                        sw.WriteElementString("cnpjOrgaoAnt", file.cnpjOrgaoAnt_sucessaoBenef)
                        sw.WriteElementString("nrBeneficioAnt", file.nrBeneficioAnt_sucessaoBenef)
                        sw.WriteElementString("dtTransf", ExtendedMethods.DateToString(file.dtTransf_sucessaoBenef))

                        If Not String.IsNullOrEmpty(file.observacao_sucessaoBenef) Then sw.WriteElementString("observacao", file.observacao_sucessaoBenef)

                        sw.WriteEndElement()
                    End If

                    ' Follows the same rule as sucessaoBenef: any of the four fields with text
                    ' opens mudancaCPF, and only observacao is optional inside it.
                    If Not String.IsNullOrEmpty(file.cpfAnt_mudancaCPF) Or Not String.IsNullOrEmpty(file.nrBeneficioAnt_mudancaCPF) Or Not String.IsNullOrEmpty(ExtendedMethods.DateToString(file.dtAltCPF_mudancaCPF)) Or Not String.IsNullOrEmpty(file.observacao_mudancaCPF) Then

                        sw.WriteStartElement("mudancaCPF")
                        sw.WriteElementString("cpfAnt", file.cpfAnt_mudancaCPF)
                        sw.WriteElementString("nrBeneficioAnt", file.nrBeneficioAnt_mudancaCPF)
                        sw.WriteElementString("dtAltCPF", ExtendedMethods.DateToString(file.dtAltCPF_mudancaCPF))
                        If Not String.IsNullOrEmpty(file.observacao_mudancaCPF) Then sw.WriteElementString("observacao", file.observacao_mudancaCPF)
                        sw.WriteEndElement()

                    End If

                    ' infoBenTermino opens when either the end date or the reason has text, and
                    ' then both are written.
                    If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(file.dtTermBeneficio)) Or Not String.IsNullOrEmpty(file.mtvTermino) Then

                        sw.WriteStartElement("infoBenTermino")
                        sw.WriteElementString("dtTermBeneficio", ExtendedMethods.DateToString(file.dtTermBeneficio))
                        sw.WriteElementString("mtvTermino", file.mtvTermino)
                        sw.WriteEndElement()

                    End If

                    ' Closes infoBenInicio, evtCdBenIn and eSocial, in that order.
                    sw.WriteEndElement()
                    sw.WriteEndElement()
                    sw.WriteEndElement()
                    sw.Close()
                    sw.Dispose()

                End Using

                ' The writer is closed by now, so the signer reads a complete evento.xml.
                Dim signed = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)

                If signed = False Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                sA = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' A False result from Envelopar skips the record without returning or rolling
                ' back. Only True adds both the Evento and the record.
                If New Utils().Envelopar(evento) Then
                    sA = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    ' eventoList must not be Nothing to reach this Add. A Nothing list throws
                    ' here, and the Catch returns Nothing.
                    eventoList.Add(evento)
                    S2410List.Add(file)
                End If

                ' Processes pending window messages so the progress bar repaints between records.
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next
            Return S2410List

        Catch ex As Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
