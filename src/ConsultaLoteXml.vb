' Writes a small XML request to consultaLote.xml in the folder held by [Shared].CaminhoPastaXml.
' The given protocol number goes in a consultaLoteEventos element under an eSocial root in the
' namespace below.
Imports System.Text
Imports System.Xml
Public Class ConsultaLoteXml

    Public Shared Sub GerarArquivoXmlConsulta(protocoloEnvio As String)

        Try

            Dim xmlWriterSettings = New XmlWriterSettings With {
                .Encoding = Encoding.UTF8
            }

            ' Each call creates or overwrites the file, and a Nothing encoding makes XmlTextWriter
            ' write UTF-8 with no encoding declaration.
            Using writer = New XmlTextWriter([Shared].CaminhoPastaXml & "\consultaLote.xml", Nothing)
                writer.Formatting = Formatting.Indented

                'Escrita do cabeçalho do arquivo xml
                writer.WriteStartDocument()

                writer.WriteStartElement("eSocial")
                writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/lote/eventos/envio/consulta/retornoProcessamento/v1_0_0")


                writer.WriteStartElement("consultaLoteEventos")


                writer.WriteElementString("protocoloEnvio", protocoloEnvio)

                writer.WriteEndElement()
                writer.WriteEndElement()

                writer.WriteEndDocument()

            End Using

        Catch ex As Exception

            ' Rethrowing with no argument keeps the original stack trace for the caller.
            Throw

        End Try

    End Sub

End Class
