Imports System.Xml

Public Class Envelope

    ''' <summary>
    ''' Writes the batch header to loteEventos.xml, then passes each event to Utils.Envelopar.
    ''' Returns True only when every step finishes without an exception. Any failure is shown in a
    ''' message box and returns False.
    ''' </summary>
    Public Function Gera(grupo As Integer, eventoList As List(Of Evento)) As Boolean
        Try
            'Cria o arquivo xml
            Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml + "\loteEventos.xml", Nothing)

                'Inicia o arquivo xml
                writer.Formatting = Formatting.Indented

                'Começa o documento (Pode ser com ou sem DTD)
                writer.WriteStartDocument()

                'Escreve o elemento raiz (Envelope soap)
                writer.WriteStartElement("soap:Envelope")
                writer.WriteAttributeString("xmlns:soap", "http://schemas.xmlsoap.org/soap/envelope/")

                'Escreve o elemento Body soap
                writer.WriteStartElement("soap:Body")
                'Inicia o elemento EnviarLoteEventos
                writer.WriteStartElement("EnviarLoteEventos")
                ' An unprefixed xmlns puts this element and its unprefixed children in the service
                ' namespace.
                writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/v1_1_1")

                'Inicia o elemento loteEventos
                writer.WriteStartElement("loteEventos")

                'Inicia o elemento eSocial
                writer.WriteStartElement("eSocial")
                ' Redeclares the default namespace, so eSocial and everything below it belong to
                ' the schema namespace, not the service one.
                writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/lote/eventos/envio/v1_1_1")

                'Inicia o elemento envioLoteEventos
                writer.WriteStartElement("envioLoteEventos")
                writer.WriteAttributeString("grupo", grupo)

                'Inicia o elemento ideEmpregador
                writer.WriteStartElement("ideEmpregador")
                writer.WriteElementString("tpInsc", 1)
                ' Only the first eight characters of the employer CNPJ are sent. A shorter value
                ' throws here, and Gera returns False.
                writer.WriteElementString("nrInsc", [Shared].CNPJEmpregador.Substring(0, 8))
                writer.WriteEndElement()
                '----------------------------------------

                'Inicia o elemento ideTransmissor
                writer.WriteStartElement("ideTransmissor")
                writer.WriteElementString("tpInsc", 1)
                ' The transmitter CNPJ is sent whole, unlike the employer's.
                writer.WriteElementString("nrInsc", [Shared].CNPJTransmissor)
                writer.WriteEndElement()
                '----------------------------------------

                'Encerra o elemento envioLoteEventos
                writer.WriteEndElement()
                '----------------------------------------

                'Encerra o elemento eSocial
                writer.WriteEndElement()
                '----------------------------------------

                'Encerra o elemento loteEventos
                writer.WriteEndElement()
                '----------------------------------------

                'Encerra o elemento EnviarLoteEventos
                writer.WriteEndElement()
                '----------------------------------------

                'Encerra o elemento Body soap
                writer.WriteEndElement()
                '----------------------------------------

                'Encerra o elemento Envelope soap
                writer.WriteEndElement()
                '----------------------------------------

                'Encerra o documento
                writer.WriteEndDocument()
                '----------------------------------------

            End Using

            'Envelopar cada evento, ou seja, adicionar a tag evento para cada um
            For Each evento As Evento In eventoList
                ' This runs after the Using block, so the header file is already flushed and
                ' closed when the events are processed.
                Dim util As Utils = New Utils()
                Call util.Envelopar(evento)
            Next

            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function


End Class
