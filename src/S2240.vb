Imports System.Xml

''' <summary>
''' Builds one exposure-to-risk event for each record returned by RETORNA_DADOS. Every record is
''' written to the same evento.xml, then signed and wrapped, before the loop moves to the next
''' record.
''' </summary>
Public Class S2240

    ''' <summary>
    ''' Returns True only when opening the file fails because another handle holds it. The file is
    ''' opened with no sharing and closed at once.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            'verifica se o arquivo está em uso
            Using System.IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ex As IO.IOException
            ' The low 16 bits of the HRESULT carry the Win32 error code. Example: a sharing
            ' violation surfaces as 0x80070020, and masking with 0xFFFF leaves 0x20, which is 32.
            Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(ex) And ((1 << 16) - 1)
            ' 32 is a sharing violation and 33 a lock violation. Any other IOException, such as a
            ' missing file (code 2), yields False. Only IOException is caught, so denied access
            ' raises UnauthorizedAccessException to the caller.
            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the records that were signed and wrapped, in source order, and appends their events
    ''' to eventoList. Returns Nothing when signing fails or any exception occurs; both remove the
    ''' events this call added to eventoList.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2240Mapping)
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim dadosLista As New List(Of S2240Mapping)
            Dim dados = New S2240Business().RETORNA_DADOS(listaNumeroRecibo)

            Dim evento As New Evento
            ' New Ids take their sequence from this counter. It starts at zero on every call and
            ' advances only when a record needs a new Id.
            Dim contador = 0
            For Each item In dados
                evento = New Evento
                evento.Nome = "S2240"
                ' The timestamp is read from the local clock per record, so records in one run can
                ' carry different times.
                item.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Condições Ambientais do Trabalho - Fatores de Risco"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                ' This namespace is built the same way as the xmlns attribute on the root element
                ' below. If one changes, the other must change with it, or the document will not
                ' match its declared schema.
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtExpRisco/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                Dim result = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Every record reuses the same file name, and the constructor truncates it. Each
                ' record must therefore be signed and wrapped before the next iteration overwrites
                ' it. A Nothing encoding writes UTF-8.
                Using tw = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    ' In Visual Basic, comparing Nothing to "0" gives False rather than throwing,
                    ' so the order of the two tests does not matter.
                    If (item.IdESocial = "0") OrElse IsNothing(item.IdESocial) Then
                        ' The Id is the GetID result followed by a five-digit counter. Example:
                        ' counter 7 gives the suffix "00007". PadLeft never truncates, so a
                        ' counter of 100000 or more adds a sixth digit.
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & contador.ToString().PadLeft(5, "0")
                        contador = contador + 1
                    Else
                        evento.Id = item.IdESocial
                    End If
                    ' The record takes the event's Id, so the Id attribute written below and the
                    ' returned record carry the same value.
                    item.IdESocial = evento.Id

                    tw.Formatting = Formatting.Indented
                    tw.WriteStartDocument()
                    tw.WriteStartElement("eSocial")
                    tw.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtExpRisco/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                    tw.WriteStartElement("evtExpRisco")
                    tw.WriteAttributeString("Id", item.IdESocial)
                    tw.WriteStartElement("ideEvento")
                    tw.WriteElementString("indRetif", ExtendedMethods.IntegerToString(item.indRetif))
                    ' Optional elements are left out entirely when empty rather than written as
                    ' empty tags.
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        tw.WriteElementString("nrRecibo", item.nrRecibo)
                    End If
                    tw.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    tw.WriteElementString("procEmi", ExtendedMethods.IntegerToString(item.procEmi))
                    tw.WriteElementString("verProc", item.verProc)
                    tw.WriteEndElement()
                    tw.WriteStartElement("ideEmpregador")
                    tw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(item.tpInsc))
                    tw.WriteElementString("nrInsc", item.nrInsc)
                    tw.WriteEndElement()
                    tw.WriteStartElement("ideVinculo")
                    tw.WriteElementString("cpfTrab", item.cpf)
                    If Not String.IsNullOrEmpty(item.matricula) Then
                        tw.WriteElementString("matricula", item.matricula)
                    End If
                    'Caso o empregado possua mais de um vínculo, informar a matrícula ou o código de categoria correspondente à folha de pagamento 
                    'em que o trabalhador sob condições especiais está alocado.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.codCateg)) Then
                        tw.WriteElementString("codCateg", ExtendedMethods.IntegerToString(item.codCateg))
                    End If
                    tw.WriteEndElement()
                    tw.WriteStartElement("infoExpRisco")
                    tw.WriteElementString("dtIniCondicao", ExtendedMethods.DateToString(item.dtIniCondicao))

                    'INFO AMBIENTE
                    tw.WriteStartElement("infoAmb")
                    tw.WriteElementString("localAmb", ExtendedMethods.IntegerToString(item.localAmb))
                    tw.WriteElementString("dscSetor", item.dscSetor)
                    tw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(item.infoAmb_tpInsc))
                    tw.WriteElementString("nrInsc", item.infoAmb_nrInsc)
                    tw.WriteEndElement()
                    tw.WriteStartElement("infoAtiv")
                    tw.WriteElementString("dscAtivDes", item.dscAtivDes)
                    tw.WriteEndElement()

                    'AGENTES NOCIVOS
                    For Each agNoc In item.listaAgNoc
                        ' One agNoc block is written per exposure agent, and an empty list writes
                        ' none. Iterating a Nothing list throws, and the outer handler turns that
                        ' into a Nothing result.
                        tw.WriteStartElement("agNoc")
                        'Preencher com o agente nocivo frente ao qual o trabalhador que sujeita a condições especiais, de acordo com o meio de exposição.
                        tw.WriteElementString("codAgNoc", agNoc.codAgNoc)
                        'Preencher com a descrição do risco. Caso o agente de risco possua código no enquadramento contido no Anexo do Regulamento da Previdência Social - RPS (INSALUBRIDADE, 2009), 
                        '"Grupo Quatro - Agentes Físicos, Químicos e Biológicos", utilizar esta descrição. Para os demais casos utilizar como base outras fontes com descrições reconhecidas pelo 
                        'empregador, tais como: Ministério do Trabalho - Norma Regulamentadora - NR09, Anexo II (TLV), entre outros.
                        If Not String.IsNullOrEmpty(agNoc.dscAgNoc) Then
                            tw.WriteElementString("dscAgNoc", agNoc.dscAgNoc)
                        End If
                        'A norma regulamentadora que trata do determinado agente ou o critério adotado pelo empregador. 
                        'Não é necessário informar a NR quando houver código no enquadramento a informação aqui deve ser Qualitativa ou Pericial.
                        tw.WriteElementString("tpAval", ExtendedMethods.IntegerToString(agNoc.tpAval))

                        'Intensidade, concentração ou dose (de acordo com o meio de exposição) de da exposição do trabalhador ao agente nocivo.
                        'Deve-se informar o resultado da medição propriamente dita, para fins de comparação com a medida de controle ou com o limite de tolerância do respectivo 
                        'agente. Exemplo: 88.25 dB. Informa-se somente o valor. Para o tipo de avaliação “Competência para Aposentadoria Especial – Exposição” sempre informar o valor da 
                        'medição dos agentes nocivos tipo 01 – físicos – com o Código 02.01.001 – Ruído Contínuo ou intermitente.
                        If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(agNoc.intConc)) Then
                            tw.WriteElementString("intConc", ExtendedMethods.DecimalToString(agNoc.intConc))
                        End If
                        'Preencher com o valor da medida de controle ou com limite de tolerância do respectivo agente. Exemplo valor de limite de tolerância para ruído – 85 dB ou conforme 
                        'estabelecido na NR 15 – Anexo n.º 1: níveis de ruído (dB(A)) e tempos máximos permissíveis de exposição diários.
                        'Informa-se somente o valor. Para o tipo de avaliação “Competência para Aposentadoria Especial – Exposição” sempre informar o valor especificado para o mesmo agente 
                        '(código 02.01.001).
                        If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(agNoc.limTol)) Then
                            tw.WriteElementString("limTol", ExtendedMethods.DecimalToString(agNoc.limTol))
                        End If
                        'Utilizar a Tabela 23 - Calculando a Dose para unidade de medida de dose e Tabela 24 - Unidade de medida para concentações ou intensidades.
                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(agNoc.unMed)) Then
                            tw.WriteElementString("unMed", ExtendedMethods.IntegerToString(agNoc.unMed))
                        End If
                        'Técnica utilizada para a medição do fator de risco.
                        If Not String.IsNullOrEmpty(agNoc.tecMedicao) Then
                            tw.WriteElementString("tecMedicao", agNoc.tecMedicao)
                        End If

                        'Informação sobre a utilização ou não de EPI e/ou EPC ou de medidas de controle, com descrição de sua eficácia.
                        tw.WriteStartElement("epcEpi")
                        'Indicar se há utilização de EPC eficaz que atue na redução ou eliminação da exposição nociva ao agente.
                        tw.WriteElementString("utilizEPC", ExtendedMethods.IntegerToString(agNoc.utilizEPC))
                        'Descrever a eficácia da utilização do EPC, incluindo a menção às Normas Técnicas que fundamentam a conclusão e a indicação e atividades onde o EPC é ou deve ser 
                        'utilizado. Exemplo LEI n.º 7413/85: pintura de motores de ônibus, limpeza de silos e serviço de exaustão.
                        If Not String.IsNullOrEmpty(agNoc.eficEpc) Then
                            tw.WriteElementString("eficEpc", agNoc.eficEpc)
                        End If
                        'Indicar se é fornecido ao trabalhador o EPI adequado ao risco e em perfeito estado de uso e conservação para afastar ou reduzir a nocividade ao meio bilógico (fisico, 
                        'quimico, biológico) ao limite de tolerância estabelecido em Norma.
                        tw.WriteElementString("utilizEPI", ExtendedMethods.IntegerToString(agNoc.utilizEPI))
                        'Declaração sobre a eficácia do EPI informada de acordo com avaliação técnica de Higiene e Segurança do Trabalho ou de Engenharia com base no art. 68 da LEI 8.213/91.
                        If Not String.IsNullOrEmpty(agNoc.eficEpi) Then
                            tw.WriteElementString("eficEpi", ExtendedMethods.StringOrNothing(agNoc.eficEpi))
                        End If
                        ' listaEpcEpi may be Nothing; in that case epcEpi gets no epi children.
                        If Not (IsNothing(agNoc.listaEpcEpi)) Then
                            For Each epcEpi In agNoc.listaEpcEpi
                                'Informar o C.A - Certificado de Aprovação do EPI.
                                tw.WriteStartElement("epi")
                                ' An epi element is still written when both docAval and dscEPI are
                                ' empty, leaving it with no children.
                                If Not String.IsNullOrEmpty(epcEpi.docAval) Then
                                    tw.WriteElementString("docAval", ExtendedMethods.StringOrNothing(epcEpi.docAval))
                                End If
                                'Informar o nome constante do certificado de homologação para o EPI.
                                If Not String.IsNullOrEmpty(epcEpi.dscEPI) Then
                                    tw.WriteElementString("dscEPI", ExtendedMethods.StringOrNothing(epcEpi.dscEPI))
                                End If
                                tw.WriteEndElement()
                            Next
                        End If

                        'Informações complementares sobre a medida de proteção coletiva.
                        If Not String.IsNullOrEmpty(agNoc.medProtecao) Or Not String.IsNullOrEmpty(agNoc.condFuncto) Or Not String.IsNullOrEmpty(agNoc.usoInint) Or Not String.IsNullOrEmpty(agNoc.przValid) Or Not String.IsNullOrEmpty(agNoc.periodicTroca) Or Not String.IsNullOrEmpty(agNoc.higienizacao) Then
                            ' The group appears when at least one of the six fields has text. All
                            ' six are then written, and the empty ones become empty elements.
                            tw.WriteStartElement("epiCompl")
                            'Preencher com a medida de proteção coletiva.
                            tw.WriteElementString("medProtecao", agNoc.medProtecao)
                            'Preencher com as condições de funcionamento. Exemplo: Rede de exaustão com vazão de 2.000 m3/h sob geração positiva e com sistema de alarme ligado.
                            tw.WriteElementString("condFuncto", agNoc.condFuncto)
                            'Preencher com as recomendações de uso diário. Exemplo: Verificar se os níveis de concentração do produto utilizado estão adequados antes da utilização.
                            tw.WriteElementString("usoInint", agNoc.usoInint)
                            'Preencher com as recomendações quanto a validade e condições de armazenamento.
                            tw.WriteElementString("przValid", agNoc.przValid)
                            'Preencher com a periodicidade de troca definida pelo fabricante do EPI.
                            tw.WriteElementString("periodicTroca", agNoc.periodicTroca)
                            'Preencher com a periodicidade da higienização.
                            tw.WriteElementString("higienizacao", agNoc.higienizacao)
                            tw.WriteEndElement() 'Fecha EpiCompl
                        End If
                        ' epiCompl and the epi entries are nested inside epcEpi, so epcEpi must
                        ' close before agNoc.
                        tw.WriteEndElement() 'Fecha epcEpi
                        tw.WriteEndElement() 'Fecha NOC
                    Next

                    'RESPONSAVEIS REGISTROS AMBIENTAIS
                    For Each respReg In item.listaRespReg
                        ' One respReg is written per responsible person. cpfResp, ideOC, nrOC and
                        ' ufOC are always written; dscOC only when it has text.
                        tw.WriteStartElement("respReg")
                        tw.WriteElementString("cpfResp", respReg.cpfResp)
                        tw.WriteElementString("ideOC", ExtendedMethods.IntegerToString(respReg.ideOC))
                        If Not String.IsNullOrEmpty(respReg.dscOC) Then
                            tw.WriteElementString("dscOC", respReg.dscOC)
                        End If
                        tw.WriteElementString("nrOC", respReg.nrOC)
                        tw.WriteElementString("ufOC", respReg.ufOC)
                        tw.WriteEndElement()
                    Next

                    'OBSERVAÇÕES
                    If Not String.IsNullOrEmpty(item.obsCompl) Then
                        ' obs appears only when obsCompl has text, and always after every respReg
                        ' entry.
                        tw.WriteStartElement("obs")
                        tw.WriteElementString("obsCompl", item.obsCompl)
                        tw.WriteEndElement()
                    End If

                    tw.WriteEndElement() 'fecha INFOEXPRISCO
                    tw.WriteEndElement() 'fecha EVTEXPRISCO
                    tw.WriteEndElement() 'fecha eSocial
                    tw.Close()
                    tw.Dispose()
                End Using

                ' The Using block has closed the writer, so evento.xml is complete on disk when it
                ' is read for signing. The signed copy goes to eventoSigned.xml, which the next
                ' record also overwrites.
                Dim assinouEvento = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                ' A signing failure stops the whole run and discards the records collected so far
                ' and their events.
                If Not assinouEvento Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Records whose wrapping fails are skipped silently. Neither the event nor the
                ' record is returned, and the loop continues.
                Dim ok = New Utils().Envelopar(evento)
                If ok Then
                    ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    dadosLista.Add(item)
                End If
            Next

            Return dadosLista
        Catch ex As Exception
            ' The full exception text is shown to the user before Nothing is returned.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString())
            Return Nothing
        End Try

    End Function
End Class
