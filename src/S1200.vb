' Builds one eSocial remuneration event per data row returned by S1200Business.RETORNA_DADOS,
' writing each row to evento.xml, signing it into eventoSigned.xml and passing the Evento to
' Utils.Envelopar. Every row reuses the same two files in the Shared.CaminhoPastaXml folder, so a
' row must be fully written, closed, signed and enveloped before the next row overwrites
' evento.xml. Events that Envelopar accepts are appended to the caller's eventoList, and their
' mapping rows are returned. Any exception or signing failure removes the events this call
' appended and returns Nothing. A progress bar and status label on PrincipalForm are updated as
' rows are processed.
Imports BraleLio.Utils
Imports System.Xml
Imports System.IO
Imports BraleLio.ExtendedMethods
Imports Dapper
Imports MySql.Data.MySqlClient

''' <summary>
''' Holds no fields. Gera works only through its parameters, the values read from Shared and the
''' files in the XML folder.
''' </summary>
Public Class S1200
    ''' <summary>
    ''' Returns True only when opening the file fails with an IOException whose low error code is 32
    ''' or 33. A missing file raises FileNotFoundException, whose HRESULT has 2 in its low 16 bits,
    ''' so the result is False. Exceptions that are not IOException, such as
    ''' UnauthorizedAccessException, are not caught and reach the caller.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try ' Tenta abrir o arquivo com acesso exclusivo (não permitindo compartilhamento)
            ' File.Open with only a FileMode asks for read/write access and shares nothing, so any
            ' other open handle on the file makes this call fail. The stream is closed at once
            ' because only the attempt matters.
            Using stream = System.IO.File.Open(arquivo, System.IO.FileMode.Open)
            End Using
        Catch ioEx As IOException
            ' The mask (1 << 16) - 1 is 65535, which keeps the low 16 bits of the HRESULT. For
            ' example, 0x80070020 And 0xFFFF gives 0x20, which is 32.
            Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(ioEx) And ((1 << 16) - 1)
            Return errorCode = 32 OrElse errorCode = 33 ' HRESULT: sharing violation || lock violation --// workaround as described by MS-help
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Appends one Evento to eventoList for each row that is signed and enveloped, and returns the
    ''' matching mapping rows in the same order. The return value is Nothing when signing fails or
    ''' any exception occurs. In both cases eventoList is cut back to its starting length. When the
    ''' dataset has no rows, the result is an empty list rather than Nothing.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento), Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S1200Mapping)

        ' Records the caller's list size so a rollback removes only what this call added. For
        ' example, if the list holds 3 events and this call adds 2 before failing, RemoveRange(3,
        ' 2) restores the original 3.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim listaMapS1200 As New List(Of S1200Mapping)
            ' Each returned row drives one loop pass, and the row count is also the progress bar
            ' maximum.
            Dim listaDataset As List(Of S1200Mapping) = New S1200Business().RETORNA_DADOS(listaNumeroRecibo)

            'Gerar xml

            Dim eventoUnico As New Evento
            ' Counter for the numeric suffix of the event Id. It restarts at 0 on every call to
            ' Gera and advances for every row, including rows that Envelopar later rejects.
            Dim idCont As Integer = 0

            ' The bar starts at 0 and is raised by one at the end of each row, so it reaches
            ' listaDataset.Count only if no row ends the run early.
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = listaDataset.Count
            PrincipalForm.statusLabel.Text = "Status: Gerando Arquivo Xml ...."
            For Each itemS1200Mapping As S1200Mapping In listaDataset
                eventoUnico = New Evento
                eventoUnico.Nome = "S1200"
                eventoUnico.Descricao = "Remuneração de trabalhador vinculado ao Regime Geral de Previd. Social"

                ' Round-trips the current time through a formatted string, which drops the
                ' fractional seconds. For example, 14:03:07.482 is stored as 14:03:07.
                itemS1200Mapping.dataHora = CDate(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                eventoUnico.Grupo = CStr(New Utils().GetGrupo(eventoUnico.Nome))
                eventoUnico.Schema = "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoUnico.Nome), [Shared].VersaoEsocial)
                eventoUnico.XSD = Utils.eventoXml(eventoUnico.Nome)
                ' The validity start is built from the Shared year and month. Mes is padded to two
                ' characters, so "3" becomes "03", while a value that is already two characters is
                ' left unchanged.
                eventoUnico.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                eventoUnico.FimValid = ""

                Dim ArquivoBloqueado As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\" & "evento.xml")

                ' Passing Nothing as the encoding makes XmlTextWriter write UTF-8 without an
                ' encoding attribute in the declaration. The file is created or truncated here,
                ' which replaces the previous row's content.
                Using xmlw As New XmlTextWriter([Shared].CaminhoPastaXml & "\" & "evento.xml", Nothing)
                Dim ocorrencias As Boolean = False

                ' The Id is the GetID result followed by the counter padded to five digits, so
                ' idCont 7 gives "00007". PadLeft never truncates, so a counter of 100000 adds six
                ' digits instead of five.
                eventoUnico.Id = Utils.GetID([Shared].CNPJEmpregador, 8) + idCont.ToString.PadLeft(5, "0")
                ' The mapping row carries the same Id, so returned rows can be matched to their
                ' events.
                itemS1200Mapping.IdESocial = eventoUnico.Id
                idCont += 1

                'Inicio do preenchimento do xml
                xmlw.Formatting = Formatting.Indented
                ' Writes the XML declaration, which must come before the root element.
                xmlw.WriteStartDocument()


                xmlw.WriteStartElement("eSocial")
                ' The xmlns value is built the same way as eventoUnico.Schema, so the document
                ' namespace and the event's schema stay identical.
                xmlw.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoUnico.Nome), [Shared].VersaoEsocial))

                xmlw.WriteStartElement("evtRemun")
                xmlw.WriteAttributeString("Id", itemS1200Mapping.IdESocial)

                xmlw.WriteStartElement("ideEvento")
                ' Throughout this method, an empty string from IntegerToString, DecimalToString or
                ' DateToString is treated as an absent value and decides whether an optional
                ' element is written.
                xmlw.WriteElementString("indRetif", ExtendedMethods.IntegerToString(itemS1200Mapping.indRetif))

                ' nrRecibo is written only when it is present.
                If Not String.IsNullOrEmpty(itemS1200Mapping.nrRecibo) Then
                    xmlw.WriteElementString("nrRecibo", itemS1200Mapping.nrRecibo)
                End If

                xmlw.WriteElementString("indApuracao", ExtendedMethods.IntegerToString(itemS1200Mapping.indApuracao))
                xmlw.WriteElementString("perApur", itemS1200Mapping.perApur)

                ' The presence test goes through IntegerToString, but the value written is CStr of
                ' indGuia.Value.
                If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200Mapping.indGuia)) Then
                    xmlw.WriteElementString("indGuia", CStr(itemS1200Mapping.indGuia.Value))
                End If

                ' tpAmb comes from the Shared settings rather than from the row. If TipoAmbiente
                ' has no value, .Value throws, and the catch block rolls back the whole run.
                xmlw.WriteElementString("tpAmb", CStr([Shared].TipoAmbiente.Value))
                xmlw.WriteElementString("procEmi", ExtendedMethods.IntegerToString(itemS1200Mapping.procEmi))
                xmlw.WriteElementString("verProc", itemS1200Mapping.verProc)
                xmlw.WriteEndElement()

                xmlw.WriteStartElement("ideEmpregador")
                xmlw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(itemS1200Mapping.tpInsc))
                xmlw.WriteElementString("nrInsc", itemS1200Mapping.nrInsc)
                xmlw.WriteEndElement()

                xmlw.WriteStartElement("ideTrabalhador")
                ' cpfTrab is always written, even when it is empty.
                xmlw.WriteElementString("cpfTrab", itemS1200Mapping.cpf)
                '#####Grupo (minimo 0 e maximo 1)
                ' infoMV is written only with its required indMV.
                If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200Mapping.indMV)) Then
                    '##infoMV

                    xmlw.WriteStartElement("infoMV")
                    ' indMV is written before any remunOutrEmpr children. A Nothing list writes
                    ' only indMV inside infoMV.
                    xmlw.WriteElementString("indMV", CStr(itemS1200Mapping.indMV.Value))
                    '#remunOutrEmpr
                    If Not IsNothing(itemS1200Mapping.listaRemunOutrEmpr) Then
                    ' Writes one remunOutrEmpr element per list entry, each with all four fields,
                    ' whether or not those fields are empty.
                    For Each itemRemunOutrEmpr As S1200RemunOutrEmpr In itemS1200Mapping.listaRemunOutrEmpr
                        xmlw.WriteStartElement("remunOutrEmpr")
                            xmlw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(itemRemunOutrEmpr.tpInsc))
                            xmlw.WriteElementString("nrInsc", itemRemunOutrEmpr.nrInsc)
                            xmlw.WriteElementString("codCateg", ExtendedMethods.IntegerToString(itemRemunOutrEmpr.codCateg))
                            xmlw.WriteElementString("vlrRemunOE", ExtendedMethods.DecimalToString(itemRemunOutrEmpr.vlrRemunOE))
                        xmlw.WriteEndElement() 'remunOutrEmpr
                    Next
                    End If

                    xmlw.WriteEndElement() 'infoMV
                End If

                '#####Grupo (minimo 0 e maximo 1)
                If (Not String.IsNullOrEmpty(itemS1200Mapping.nmTrab) Or
                   Not String.IsNullOrEmpty(ExtendedMethods.DateToString(itemS1200Mapping.dtNascto)) Or
                   Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200Mapping.tpInsc_sucessaoVinc)) Or
                   Not String.IsNullOrEmpty(itemS1200Mapping.nrInsc_sucessaoVinc) Or
                   Not String.IsNullOrEmpty(itemS1200Mapping.matricAnt) Or
                   Not String.IsNullOrEmpty(ExtendedMethods.DateToString(itemS1200Mapping.dtAdm)) Or
                   Not String.IsNullOrEmpty(itemS1200Mapping.observacao)) Then

                    ' Entered when any of the seven listed fields is present. Inside, nmTrab and
                    ' dtNascto are written unconditionally, so a row with only succession data
                    ' gets them as empty elements.
                    xmlw.WriteStartElement("infoComplem")

                        xmlw.WriteElementString("nmTrab", itemS1200Mapping.nmTrab)
                        xmlw.WriteElementString("dtNascto", ExtendedMethods.DateToString(itemS1200Mapping.dtNascto))

                        '###SucessaoVinc
                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200Mapping.tpInsc_sucessaoVinc)) Or
                           Not String.IsNullOrEmpty(itemS1200Mapping.nrInsc_sucessaoVinc) Or
                           Not String.IsNullOrEmpty(itemS1200Mapping.matricAnt) Or
                           Not String.IsNullOrEmpty(ExtendedMethods.DateToString(itemS1200Mapping.dtAdm)) Or
                           Not String.IsNullOrEmpty(itemS1200Mapping.observacao) Then

                            xmlw.WriteStartElement("sucessaoVinc")
                            ' Once sucessaoVinc is opened, tpInsc, nrInsc and dtAdm are always
                            ' written, while matricAnt and observacao are written only when
                            ' present.
                            xmlw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(itemS1200Mapping.tpInsc_sucessaoVinc))
                            xmlw.WriteElementString("nrInsc", itemS1200Mapping.nrInsc_sucessaoVinc)
                            If Not String.IsNullOrEmpty(itemS1200Mapping.matricAnt) Then xmlw.WriteElementString("matricAnt", itemS1200Mapping.matricAnt)
                            xmlw.WriteElementString("dtAdm", ExtendedMethods.DateToString(itemS1200Mapping.dtAdm))
                            If Not String.IsNullOrEmpty(itemS1200Mapping.observacao) Then xmlw.WriteElementString("observacao", itemS1200Mapping.observacao)
                            xmlw.WriteEndElement() 'sucessaoVinc
                        End If

                    xmlw.WriteEndElement() 'infoComplem

                End If
                '####################Grupo 0 a 999
                If Not IsNothing(itemS1200Mapping.listaProcJudTrab) Then
                    ' A Nothing list writes no procJudTrab elements. Otherwise, one element is
                    ' written per entry, with all three children.
                    For Each itemProcJudTrab As S1200ProcJudTrab In itemS1200Mapping.listaProcJudTrab

                        xmlw.WriteStartElement("procJudTrab ")
                        xmlw.WriteElementString("tpTrib", ExtendedMethods.IntegerToString(itemProcJudTrab.tpTrib))
                        xmlw.WriteElementString("nrProcJud", itemProcJudTrab.nrProcJud)
                            xmlw.WriteElementString("codSusp", ExtendedMethods.IntegerToString(itemProcJudTrab.codSusp))
                       xmlw.WriteEndElement() 'procJudTrab

                    Next
                End If
                ' Each list entry yields its own infoInterm element containing only dia. No
                ' grouping or de-duplication is done here.
                If Not IsNothing(itemS1200Mapping.listaInfoInterm) Then
                    '###infoInterm (min 0 e max 12 porém nao podera haver mais de um para o mesmo mes)
                    For Each itemInfoInterm As S1200InfoInterm In itemS1200Mapping.listaInfoInterm
                        xmlw.WriteStartElement("infoInterm")
                        xmlw.WriteElementString("dia", ExtendedMethods.IntegerToString(itemInfoInterm.dia))
                        xmlw.WriteEndElement() 'infoInterm
                    Next
                End If

                ' Closes ideTrabalhador, so every dmDev element that follows is a sibling of it
                ' inside evtRemun.
                xmlw.WriteEndElement() 'ideTrabalhador

                '________________________________________________________
                'Ideador de demonstrativos
                For Each itemS1200Dmdev As S1200Dmdev In itemS1200Mapping.listaDmDev
                    xmlw.WriteStartElement("dmDev")
                        xmlw.WriteElementString("ideDmDev", itemS1200Dmdev.ideDmDev)
                        xmlw.WriteElementString("codCateg", ExtendedMethods.IntegerToString(itemS1200Dmdev.codCateg))
                    '#####infoPerApur (0 para 1)
                    If Not IsNothing(itemS1200Dmdev.listaInfoPerApurIdeEstabLot) AndAlso itemS1200Dmdev.listaInfoPerApurIdeEstabLot.Count > 0 Then
                        xmlw.WriteStartElement("infoPerApur")

                        For Each itemInfoPerApurIdeEstabLot As S1200InfoPerApurIdeEstabLot In itemS1200Dmdev.listaInfoPerApurIdeEstabLot
                            xmlw.WriteStartElement("ideEstabLot")
                            xmlw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(itemInfoPerApurIdeEstabLot.tpInsc))
                            xmlw.WriteElementString("nrInsc", itemInfoPerApurIdeEstabLot.nrInsc)
                            xmlw.WriteElementString("codLotacao", itemInfoPerApurIdeEstabLot.codLotacao)
                            ' qtdDiasAv is optional and comes after codLotacao.
                            If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemInfoPerApurIdeEstabLot.qtdDiasAv)) Then
                                xmlw.WriteElementString("qtdDiasAv", ExtendedMethods.IntegerToString(itemInfoPerApurIdeEstabLot.qtdDiasAv))
                            End If

                            ' listaRemunPerApur and, below, listaInfoPerApurItensRemun are
                            ' iterated without Nothing checks, so both must be instances on every
                            ' row that reaches them.
                            For Each itemS1200RemunPerApur As S1200RemunPerApur In itemInfoPerApurIdeEstabLot.listaRemunPerApur
                                xmlw.WriteStartElement("remunPerApur")
                                If Not String.IsNullOrEmpty(itemS1200RemunPerApur.matricula) Then
                                    xmlw.WriteElementString("matricula", itemS1200RemunPerApur.matricula)
                                End If
                                If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200RemunPerApur.indSimples)) Then
                                    xmlw.WriteElementString("indSimples", ExtendedMethods.IntegerToString(itemS1200RemunPerApur.indSimples))
                                End If
                                For Each itemS1200InfoPerApurItensRemun As S1200InfoPerApurItensRemun In itemS1200RemunPerApur.listaInfoPerApurItensRemun
                                    ' Child order is codRubr, ideTabRubr, then the optional
                                    ' qtdRubr and fatorRubr, then vrRubr, which is always written,
                                    ' then the optional indApurIR.
                                    xmlw.WriteStartElement("itensRemun")
                                    xmlw.WriteElementString("codRubr", itemS1200InfoPerApurItensRemun.codRubr)
                                    xmlw.WriteElementString("ideTabRubr", itemS1200InfoPerApurItensRemun.ideTabRubr)
                                    If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(itemS1200InfoPerApurItensRemun.qtdRubr)) Then
                                        xmlw.WriteElementString("qtdRubr", ExtendedMethods.DecimalToString(itemS1200InfoPerApurItensRemun.qtdRubr))
                                    End If
                                    If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(itemS1200InfoPerApurItensRemun.fatorRubr)) Then
                                        xmlw.WriteElementString("fatorRubr", ExtendedMethods.DecimalToString(itemS1200InfoPerApurItensRemun.fatorRubr))
                                    End If

                                    xmlw.WriteElementString("vrRubr", ExtendedMethods.DecimalToString(itemS1200InfoPerApurItensRemun.vrRubr))
                                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200InfoPerApurItensRemun.indApurIR)) Then
                                        xmlw.WriteElementString("indApurIR", ExtendedMethods.IntegerToString(itemS1200InfoPerApurItensRemun.indApurIR))
                                    End If

                                    'Campos filhos
                                    If Not IsNothing(itemS1200InfoPerApurItensRemun.descFolha) Then
                                        ' descFolha is written only when the object exists and
                                        ' natRubr equals the string "9253". Any other natRubr
                                        ' skips it without notice, even when descFolha has data.
                                        If itemS1200InfoPerApurItensRemun.natRubr = "9253" Then
                                            xmlw.WriteStartElement("descFolha")
                                            xmlw.WriteElementString("tpDesc", ExtendedMethods.IntegerToString(itemS1200InfoPerApurItensRemun.descFolha.tpDesc))
                                            xmlw.WriteElementString("instFinanc", ExtendedMethods.StringOrNothing(itemS1200InfoPerApurItensRemun.descFolha.instFinanc))

                                            xmlw.WriteElementString("nrDoc", ExtendedMethods.StringOrNothing(itemS1200InfoPerApurItensRemun.descFolha.nrDoc))
                                            ' observacao is checked on its raw value before
                                            ' StringOrNothing is applied, so an empty string
                                            ' writes no element.
                                            If Not String.IsNullOrEmpty(itemS1200InfoPerApurItensRemun.descFolha.observacao) Then xmlw.WriteElementString("observacao", ExtendedMethods.StringOrNothing(itemS1200InfoPerApurItensRemun.descFolha.observacao))
                                            xmlw.WriteEndElement()  'descFolha
                                        End If
                                    End If
                                    xmlw.WriteEndElement() 'itensRemun
                                Next

                                ' infoAgNocivo is written after all itensRemun of this
                                ' remunPerApur, and only when grauExp is present.
                                If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200RemunPerApur.grauExp)) Then
                                        xmlw.WriteStartElement("infoAgNocivo")
                                        xmlw.WriteElementString("grauExp", ExtendedMethods.IntegerToString(itemS1200RemunPerApur.grauExp))
                                        xmlw.WriteEndElement() 'InfoAgNocivo
                                End If
                                xmlw.WriteEndElement() 'remunPerApur
                            Next
                            xmlw.WriteEndElement() 'ideEstabLot
                        Next
                        xmlw.WriteEndElement() 'infoPerApur
                    End If
                    '_______________________________________________________________
                    '####infoPerAnt (0 para 1)
                    If Not IsNothing(itemS1200Dmdev.listaInfoPerAntIdeAdc) Then
                        xmlw.WriteStartElement("infoPerAnt")
                        For Each itemInfoPerAntIdeAdc As S1200InfoPerAntIdeAdc In itemS1200Dmdev.listaInfoPerAntIdeAdc
                            xmlw.WriteStartElement("ideADC")
                            ' dtAcConv is optional, while tpAcConv, dsc and remunSuc are always
                            ' written.
                            If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(itemInfoPerAntIdeAdc.dtAcConv)) Then
                                xmlw.WriteElementString("dtAcConv", ExtendedMethods.DateToString(itemInfoPerAntIdeAdc.dtAcConv))
                            End If
                            xmlw.WriteElementString("tpAcConv", itemInfoPerAntIdeAdc.tpAcConv)
                            xmlw.WriteElementString("dsc", itemInfoPerAntIdeAdc.dsc)
                            xmlw.WriteElementString("remunSuc", itemInfoPerAntIdeAdc.remunSuc)
                            '###idePeriodo 
                            For Each itemS1200IdePeriodo As S1200IdePeriodo In itemInfoPerAntIdeAdc.listaIdePeriodo
                                xmlw.WriteStartElement("idePeriodo")
                                xmlw.WriteElementString("perRef", itemS1200IdePeriodo.perRef)
                                '##ideEstabLot
                                For Each itemS1200InfoPerAntIdeEstabLot As S1200InfoPerAntIdeEstabLot In itemS1200IdePeriodo.listaInfoPerAntIdeEstabLot
                                    xmlw.WriteStartElement("ideEstabLot")

                                    ' tpInsc.Value here, and indSimples.Value below, throw when
                                    ' the Nullable is empty. Unlike in infoPerApur, these fields
                                    ' have no presence test.
                                    xmlw.WriteElementString("tpInsc", CStr(itemS1200InfoPerAntIdeEstabLot.tpInsc.Value))
                                    xmlw.WriteElementString("nrInsc", itemS1200InfoPerAntIdeEstabLot.nrInsc)
                                    xmlw.WriteElementString("codLotacao", itemS1200InfoPerAntIdeEstabLot.codLotacao)

                                    '###remunPerAnt
                                    For Each itemS1200RemunPerAnt As S1200RemunPerAnt In itemS1200InfoPerAntIdeEstabLot.listaRemunPerAnt
                                        'Ideador remunPerAnt
                                        xmlw.WriteStartElement("remunPerAnt")
                                        ' matricula is written even when empty here, whereas
                                        ' infoPerApur skips an empty matricula.
                                        xmlw.WriteElementString("matricula", itemS1200RemunPerAnt.matricula)
                                        xmlw.WriteElementString("indSimples", CStr(itemS1200RemunPerAnt.indSimples.Value))
                                        '##itensRemun
                                        For Each itemS1200InfoperAntItensRemun As S1200InfoperAntItensRemun In itemS1200RemunPerAnt.listaitensRemun
                                            xmlw.WriteStartElement("itensRemun")
                                            xmlw.WriteElementString("codRubr", itemS1200InfoperAntItensRemun.codRubr)
                                            xmlw.WriteElementString("ideTabRubr", itemS1200InfoperAntItensRemun.ideTabRubr)
                                            ' In infoPerAnt, as in infoPerApur, qtdRubr, fatorRubr
                                            ' and indApurIR are skipped when empty.
                                            If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(itemS1200InfoperAntItensRemun.qtdRubr)) Then
                                                xmlw.WriteElementString("qtdRubr", ExtendedMethods.DecimalToString(itemS1200InfoperAntItensRemun.qtdRubr))
                                            End If
                                            If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(itemS1200InfoperAntItensRemun.fatorRubr)) Then
                                                xmlw.WriteElementString("fatorRubr", ExtendedMethods.DecimalToString(itemS1200InfoperAntItensRemun.fatorRubr))
                                            End If
                                            xmlw.WriteElementString("vrRubr", ExtendedMethods.DecimalToString(itemS1200InfoperAntItensRemun.vrRubr))
                                            If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200InfoperAntItensRemun.indApurIR)) Then
                                                xmlw.WriteElementString("indApurIR", ExtendedMethods.IntegerToString(itemS1200InfoperAntItensRemun.indApurIR))
                                            End If
                                            xmlw.WriteEndElement() 'itensRemun
                                        Next
                                        ' As in infoPerApur, infoAgNocivo follows the itensRemun
                                        ' elements and depends only on grauExp.
                                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200RemunPerAnt.grauExp)) Then
                                            xmlw.WriteStartElement("infoAgNocivo")
                                            xmlw.WriteElementString("grauExp", ExtendedMethods.IntegerToString(itemS1200RemunPerAnt.grauExp))
                                            xmlw.WriteEndElement() 'InfoAgNocivo
                                        End If
                                        xmlw.WriteEndElement() 'remunPerAnt
                                    Next
                                    '___________________________________________________________
                                    xmlw.WriteEndElement() 'ideEstabLot
                                Next
                                xmlw.WriteEndElement() 'idePeriodo
                            Next
                            xmlw.WriteEndElement() 'ideADC
                        Next
                        xmlw.WriteEndElement() 'infoPerAnt
                    End If

                    'infoComplCont
                    If (Not String.IsNullOrEmpty(itemS1200Dmdev.codCBO) Or
                    Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200Dmdev.natAtividade)) Or
                    Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200Dmdev.qtdDiasTrab))) Then

                        ' Entered when any of the three fields is present. codCBO is always
                        ' written inside, so it appears as an empty element when only natAtividade
                        ' or qtdDiasTrab is set.
                        xmlw.WriteStartElement("infoComplCont")
                        xmlw.WriteElementString("codCBO", itemS1200Dmdev.codCBO)
                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200Dmdev.natAtividade)) Then
                            xmlw.WriteElementString("natAtividade", ExtendedMethods.IntegerToString(itemS1200Dmdev.natAtividade))
                        End If
                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(itemS1200Dmdev.qtdDiasTrab)) Then
                            xmlw.WriteElementString("qtdDiasTrab", ExtendedMethods.IntegerToString(itemS1200Dmdev.qtdDiasTrab))
                        End If
                        xmlw.WriteEndElement() 'infoComplCont
                    End If

                    '___________________________________________________________
                    xmlw.WriteEndElement() 'dmDev
                Next

                ' Closes evtRemun and then the eSocial root. Every element opened above must
                ' already be closed for these two calls to close the right elements.
                xmlw.WriteEndElement() 'evt
                xmlw.WriteEndElement() 'eSocial

                ' The file must be flushed and closed before SignXmlFile2 reads it below.
                xmlw.Close()
                xmlw.Dispose()
                End Using

                ' A signing failure ends the whole run with Nothing. Events already added to
                ' eventoList by earlier rows are removed, and the mapping list built so far is
                ' lost.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\" & "evento.xml", [Shared].CaminhoPastaXml & "\" & "eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ' The signature step has read evento.xml and written eventoSigned.xml, and the
                ' lock state is checked again here.
                ArquivoBloqueado = ArquivoEmUso([Shared].CaminhoPastaXml & "\" & "evento.xml")

                ' Only an accepted envelope records the row. A rejected row is skipped without
                ' error and still uses up an idCont value. For example, if the second row of three
                ' is rejected, the returned rows carry suffixes 00000 and 00002.
                If (New Utils().Envelopar(eventoUnico)) Then
                    ArquivoBloqueado = ArquivoEmUso([Shared].CaminhoPastaXml & "\" & "evento.xml")
                    ' eventoList must be an instance once any row gets this far. The Nothing
                    ' checks at the start and in the rollbacks do not cover this Add.
                    eventoList.Add(eventoUnico)
                    listaMapS1200.Add(itemS1200Mapping)
                End If

                ' Lets the form process pending messages so the progress bar and status label
                ' repaint between rows.
                System.Windows.Forms.Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next

            ' Holds only the rows whose event was signed and enveloped, in processing order.
            Return listaMapS1200

        Catch ex As Exception
            ' The rollback runs for any exception, including Nothing lists, empty Nullables and
            ' file errors, and uses the same rule as the signing failure.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            ' The full exception text, including the stack trace, is shown in a message box before
            ' the method returns Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

End Class
