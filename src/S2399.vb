' Builds one S2399 termination event (a worker without an employment link) as XML for each record
' that S2399Business loads. Each record passes through the same working file: evento.xml is
' written, then signed into eventoSigned.xml, then handed to Utils.Envelopar. Every record reuses
' those two fixed names in Shared.CaminhoPastaXml, so each record must be fully written, closed
' and signed before the next one starts. Gera adds finished events to the caller's eventoList and
' removes its own additions on failure. ArquivoEmUso reports whether a file is held open by
' another handle.
Imports System.IO
Imports System.Security.Cryptography.Xml
Imports System.Xml

Public Class S2399

    ''' <summary>
    ''' Opens the file and closes it again at once, only as a probe. An IOException is mapped to its
    ''' Win32 error code. Only a sharing or lock violation counts as in use, so a missing file gives
    ''' False. Exceptions that are not IOException, such as UnauthorizedAccessException, propagate
    ''' to the caller.
    ''' </summary>
    Function ArquivoEmUso(ByVal arquivo As String) As Boolean

        Const ERROR_SHARING_VIOLATION = 32
        Const ERROR_LOCK_VIOLATION = 33

        Try

            Using File.Open(arquivo, FileMode.Open)

            End Using

        Catch exIO As IOException
            ' The mask (1 << 16) - 1 = 65535 keeps the low 16 bits of the HRESULT. A sharing
            ' violation surfaces as 0x80070020, which masks to 0x20 = 32.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(exIO) And ((1 << 16) - 1)
            Return errorCode = ERROR_SHARING_VIOLATION OrElse errorCode = ERROR_LOCK_VIOLATION
        End Try

        ' Reached when the open succeeded, meaning no other handle blocks the file.
        Return False
    End Function

    ''' <summary>
    ''' For each record from RETORNA_DADOS, writes evento.xml, signs it into eventoSigned.xml and
    ''' envelopes it. Only enveloped records reach eventoList and the returned list, so both grow in
    ''' step. Returns Nothing if signing fails or anything throws. Both remove the events
    ''' this call added to eventoList.
    ''' </summary>
    Function Gera(ByVal eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2399Mapping)

        ' Snapshots the list size before anything is added, so both failure paths can trim back to
        ' exactly this count. A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim resultList As List(Of S2399Mapping) = New List(Of S2399Mapping)

            ' The loaded records drive the whole loop. If RETORNA_DADOS returns Nothing, For Each
            ' throws and the Catch returns Nothing.
            Dim retorno As List(Of S2399Mapping) = New S2399Business().RETORNA_DADOS(listaNumeroRecibo)

            Dim evento As Evento = New Evento
            ' Numbers only freshly generated Ids and restarts at 0 on each call. Records that
            ' reuse an existing Id do not advance it.
            Dim contId As Integer = 0

            For Each item As S2399Mapping In retorno
                ' A new Evento per record keeps each entry added to eventoList independent of
                ' later iterations.
                evento = New Evento
                evento.Nome = "S2399"

                ' Set per record, so records in one call can carry different seconds.
                item.dataHora = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Término"

                evento.Grupo = New Utils().GetGrupo(evento.Nome)

                ' The same namespace string is written as xmlns on the root element below. Both
                ' use the version from RetornaVersaoXSD and must stay in step.
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVTermino/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)

                ' Pads the month to two digits, so Mes "3" becomes "03" after the year and a
                ' hyphen.
                evento.IniValid = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, CChar("0"))
                evento.FimValid = ""

                Dim retornoEmUso As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' The constructor creates or overwrites evento.xml immediately. With no encoding
                ' given, the writer uses UTF-8.
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)

                    Dim isRetificacao As Boolean = False

                    ' A record whose IdESocial is "0" or Nothing has never been sent and gets a
                    ' new Id. Any other value means the event already exists.
                    If (item.IdESocial = "0" OrElse IsNothing(item.IdESocial)) Then
                        ' The Id is GetID of the employer CNPJ with 8, followed by the counter
                        ' padded to five digits. The first new record ends in "00000", the second
                        ' in "00001".
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & contId.ToString.PadLeft(5, CChar("0"))

                        'aumenta o contador de Ids a serem gerados
                        contId = contId + 1
                    Else
                        'se já tiver o ID do evento que foi enviado ao eSocial

                        Dim res As DialogResult = Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" + [Shared].Mes + "?", "Evento S2399 já enviado", MsgBoxStyle.YesNo)

                        ' Yes resends the record under its existing Id. The modal dialog blocks
                        ' the loop until the user answers, once per already-sent record.
                        If res = Windows.Forms.DialogResult.Yes Then
                            evento.Id = item.IdESocial
                            isRetificacao = True
                        Else
                            ' No skips the record: it reaches neither eventoList nor the returned
                            ' list, and contId is unchanged.
                            Continue For
                        End If
                    End If

                    ' Writes the chosen Id back to the record, so the returned item carries the Id
                    ' used in the XML.
                    item.IdESocial = evento.Id

                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()

                    writer.WriteStartElement("eSocial")
                    ' Declares the default namespace on the root, so every child element written
                    ' afterwards belongs to that schema.
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTSVTermino/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    'XML
                    writer.WriteStartElement("evtTSVTermino")
                    writer.WriteAttributeString("Id", item.IdESocial)

                    'inicio ideEvento
                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString())
                    If (Not String.IsNullOrEmpty(item.nrRecibo)) Then
                        writer.WriteElementString("nrRecibo", item.nrRecibo)
                    End If

                    ' Optional elements throughout are emitted only when IntegerToString,
                    ' DecimalToString or DateToString yields a non-empty string.
                    If (Not String.IsNullOrEmpty(item.indGuia.IntegerToString())) Then
                        writer.WriteElementString("indGuia", item.indGuia.IntegerToString())
                    End If

                    writer.WriteElementString("tpAmb", CStr([Shared].TipoAmbiente.Value))
                    ' The Integer 1 is converted implicitly to the string "1".
                    writer.WriteElementString("procEmi", 1)
                    writer.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                    writer.WriteEndElement()
                    'fim ideEvento

                    'inicio ideEmpregador
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString())
                    ' Only the first eight characters of the CNPJ are written. A 14-digit CNPJ
                    ' contributes its 8-digit root.
                    writer.WriteElementString("nrInsc", Mid([Shared].CNPJEmpregador, 1, 8))
                    writer.WriteEndElement()
                    'fim ideEmpregador

                    'inicio ideTrabSemVinculo
                    writer.WriteStartElement("ideTrabSemVinculo")
                    writer.WriteElementString("cpfTrab", item.Cpf)
                    If (Not String.IsNullOrEmpty(item.matricula)) Then writer.WriteElementString("matricula", item.matricula)
                    If (Not String.IsNullOrEmpty(item.codCateg.IntegerToString())) Then writer.WriteElementString("codCateg", item.codCateg.IntegerToString())
                    writer.WriteEndElement()
                    'fim ideTrabSemVinculo

                    'inicio infoTSVTermino
                    writer.WriteStartElement("infoTSVTermino")
                    writer.WriteElementString("dtTerm", item.dtTerm.DateToString())
                    ' mtvDesligTSV is written for category 721 or whenever a new CPF is present.
                    ' Or evaluates both sides, which is harmless here.
                    If ((item.codCateg = 721 Or Not String.IsNullOrEmpty(item.novoCPF)) = True) Then
                        writer.WriteElementString("mtvDesligTSV", item.mtvDesligTSV)
                    End If
                    ' pensAlim appears only for categories 201, 202 and 721.
                    If ((item.codCateg = 201 Or item.codCateg = 202 Or item.codCateg = 721) = True) Then
                        writer.WriteElementString("pensAlim", item.pensAlim.IntegerToString())
                    End If
                    ' pensAlim selects the alimony fields. A value of 1 writes only percAliment, 2
                    ' writes only vrAlim, and 3 writes both.
                    If ((item.pensAlim = 1 Or item.pensAlim = 3) = True) Then
                        writer.WriteElementString("percAliment", item.percAliment.DecimalToString())
                    End If
                    If ((item.pensAlim = 2 Or item.pensAlim = 3) = True) Then writer.WriteElementString("vrAlim", item.vrAlim.DecimalToString())
                    If (Not String.IsNullOrEmpty(item.nrProcTrab)) Then writer.WriteElementString("nrProcTrab", item.nrProcTrab)

                    'inicio mudancaCPF
                    If (Not String.IsNullOrEmpty(item.novoCPF)) Then
                        writer.WriteStartElement("mudancaCPF")
                        writer.WriteElementString("novoCPF", item.novoCPF)
                        writer.WriteEndElement()
                    End If
                    'fim mudancaCPF

                    'inicio verbasResc
                    If (Not IsNothing(item.listaDmDev)) Then
                        ' The whole verbasResc block, including procJudTrab and infoMV, is written
                        ' only when listaDmDev is not Nothing.
                        writer.WriteStartElement("verbasResc")
                        'inicio dmDev
                        For Each itemListaDmDev As S2399DmDev In item.listaDmDev
                            writer.WriteStartElement("dmDev")
                            ' listaIdeEstabLot is iterated with no Nothing check. It must be
                            ' non-Nothing, or the exception ends in the Catch and the call returns
                            ' Nothing.
                            writer.WriteElementString("ideDmDev", itemListaDmDev.ideDmDev)
                            'inicio ideEstabLot
                            For Each itemListaIdeEstabLot As S2399IdeEsatbLot In itemListaDmDev.listaIdeEstabLot
                                writer.WriteStartElement("ideEstabLot")
                                writer.WriteElementString("tpInsc", itemListaIdeEstabLot.tpInsc.IntegerToString())
                                writer.WriteElementString("nrInsc", itemListaIdeEstabLot.nrInsc)
                                ' listaDetVerbas is likewise iterated unguarded and must be
                                ' non-Nothing, though it may be empty.
                                writer.WriteElementString("codLotacao", itemListaIdeEstabLot.codLotacao)
                                'inicio detVerbas
                                For Each itemListaDetVerbas As S2399DetVerbas In itemListaIdeEstabLot.listaDetVerbas
                                    writer.WriteStartElement("detVerbas")
                                    writer.WriteElementString("codRubr", itemListaDetVerbas.codRubr)
                                    writer.WriteElementString("ideTabRubr", itemListaDetVerbas.ideTabRubr)
                                    ' qtdRubr, fatorRubr and indApurIR are optional. vrRubr is
                                    ' always written.
                                    If (Not String.IsNullOrEmpty(itemListaDetVerbas.qtdRubr.DecimalToString())) Then writer.WriteElementString("qtdRubr", itemListaDetVerbas.qtdRubr.DecimalToString())
                                    If (Not String.IsNullOrEmpty(itemListaDetVerbas.fatorRubr.DecimalToString())) Then writer.WriteElementString("fatorRubr", itemListaDetVerbas.fatorRubr.DecimalToString())
                                    writer.WriteElementString("vrRubr", itemListaDetVerbas.vrRubr.DecimalToString())
                                    If (Not String.IsNullOrEmpty(itemListaDetVerbas.indApurIR.IntegerToString())) Then writer.WriteElementString("indApurIR", itemListaDetVerbas.indApurIR.IntegerToString())
                                    writer.WriteEndElement()
                                    'fim detVerbas
                                Next
                                'inicio infoSimples
                                If (Not String.IsNullOrEmpty(itemListaIdeEstabLot.indSimples.IntegerToString())) Then
                                    ' infoSimples closes before ideEstabLot ends, so it follows
                                    ' that establishment's detVerbas entries.
                                    writer.WriteStartElement("infoSimples")
                                    writer.WriteElementString("indSimples", itemListaIdeEstabLot.indSimples.IntegerToString())
                                    writer.WriteEndElement()
                                End If
                                'fim infoSimples
                                writer.WriteEndElement()
                                'fim ideEstabLot
                            Next
                            writer.WriteEndElement()
                            'fim dmDev
                        Next

                        'inicio procJudTrab
                        If (Not IsNothing(item.listaProcJudTrab)) Then
                            ' The procJudTrab entries sit directly under verbasResc, after all
                            ' dmDev elements.
                            For Each itemProc As S2399ProcJudTrab In item.listaProcJudTrab
                                writer.WriteStartElement("procJudTrab")
                                writer.WriteElementString("tpTrib", itemProc.tpTrib.IntegerToString())
                                writer.WriteElementString("nrProcJud", itemProc.nrProcJud)
                                ' codSusp is formatted with ToString rather than IntegerToString,
                                ' so its empty check follows ToString's result.
                                If (Not String.IsNullOrEmpty(itemProc.codSusp.ToString())) Then writer.WriteElementString("codSusp", itemProc.codSusp.ToString())
                                writer.WriteEndElement()
                            Next
                        End If
                        'fim procJudTrab

                        'inicio infoMV
                        If (Not String.IsNullOrEmpty(item.indMV.IntegerToString())) Then
                            ' When indMV is present, listaRemunOutrEmpr is iterated unguarded and
                            ' must be non-Nothing.
                            writer.WriteStartElement("infoMV")
                            writer.WriteElementString("indMV", item.indMV.IntegerToString())
                            'inicio remunOutrEmpr
                            For Each itemOutrEmpr As S2399RemunoutEmpr In item.listaRemunOutrEmpr
                                writer.WriteStartElement("remunOutrEmpr")
                                writer.WriteElementString("tpInsc", itemOutrEmpr.tpInsc.IntegerToString())
                                writer.WriteElementString("nrInsc", itemOutrEmpr.nrInsc)
                                writer.WriteElementString("codCateg", itemOutrEmpr.codCateg.IntegerToString())
                                writer.WriteElementString("vlrRemunOE", itemOutrEmpr.vlrRemunOE.DecimalToString())
                                writer.WriteEndElement()
                            Next
                            'fim remunOutrEmpr
                            writer.WriteEndElement()
                        End If
                        'fim infoMV

                        writer.WriteEndElement()
                    End If
                    'fim verbasResc

                    'inicio quarentena
                    If (Not String.IsNullOrEmpty(item.dtFimQuar.DateToString())) Then
                        ' quarentena lies inside infoTSVTermino but outside verbasResc, so it is
                        ' written even when listaDmDev is Nothing.
                        writer.WriteStartElement("quarentena")
                        writer.WriteElementString("dtFimQuar", item.dtFimQuar.DateToString())
                        writer.WriteEndElement()
                    End If
                    'fim quarentena

                    writer.WriteEndElement()
                    'fim infoTSVTermino

                    writer.WriteEndElement()
                    ' These two calls close evtTSVTermino and then the eSocial root, in the
                    ' reverse order of opening.
                    writer.WriteEndElement()

                    ' Closing flushes and releases evento.xml before SignXmlFile2 reads it.
                    ' Signing inside the Using block could see an incomplete file.
                    writer.Close()
                    writer.Dispose()
                End Using

                ' Signs the just-written file with the configured certificate into
                ' eventoSigned.xml. That file is overwritten for every record.
                Dim resultAssinatura As Boolean = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                If Not resultAssinatura Then
                    ' Trims only this call's additions. For example, with qtdInicial 3 and Count
                    ' 5, indices 3 and 4 are removed. Records collected in resultList so far are
                    ' discarded.
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                retornoEmUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' Envelopar receives the Evento, not a file path. A False result silently drops
                ' the record from both lists without stopping the loop.
                Dim isEnveloped = New Utils().Envelopar(evento)
                If isEnveloped = True Then

                    retornoEmUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                    ' eventoList must not be Nothing here; the Nothing checks elsewhere only guard
                    ' the rollback. Adding both entries together keeps eventoList's new tail and
                    ' resultList the same length and order.
                    eventoList.Add(evento)
                    resultList.Add(item)

                End If

            Next

            ' May be empty when no records were loaded or every record was skipped or not
            ' enveloped.
            Return resultList
        Catch ex As Exception
            ' Trims back to the size saved at entry, the same way as after a signing failure.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            ' Shows the full exception text, including the stack trace, in a message box before
            ' returning Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function
End Class
