' Builds two eSocial events from fixed values, signs each with an XML digital signature and wraps
' the signed event in a SOAP batch envelope. A button click runs a generator that writes
' teste.xml, and SignXmlFile turns it into eventoSigned.xml. Envelopar then writes
' loteEventosTeste.xml with an empty evento element and places the signed event inside it. The
' steps share only fixed file names in the working directory, plus the certificate and transmitter
' number that the Load handler stores in [Shared]. Load must therefore run before either button,
' and each generator must finish before Envelopar reads its output.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.Text


Public Class TesteForm
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Envelopar runs only when generation and signing succeeded, so a stale eventoSigned.xml
        ' from an earlier run is not wrapped after a failure.
        If Me.Gera() Then
            ' This Id must match the Id attribute written by Gera, because Envelopar finds the
            ' empty evento element through it.
            Me.Envelopar("ID1112223330000002017110816044500001")
            Me.EnviarXml()
        End If
    End Sub

    ''' <summary>
    ''' Returns True once the event is written and signed, and False after showing a message if any
    ''' step throws.
    ''' </summary>
    Function Gera() As Boolean

        Try
            ' Passing Nothing as the encoding makes the writer use UTF-8; the Using block closes
            ' the file before SignXmlFile reopens it.
            Using wtr As New XmlTextWriter("teste.xml", Nothing)

                wtr.Formatting = Formatting.Indented
                wtr.WriteStartDocument()
                wtr.WriteStartElement("eSocial")
                ' The default namespace ends with the schema version that RetornaVersaoXSD returns
                ' for this event name and [Shared].VersaoEsocial.
                wtr.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD("evtInfoEmpregador", [Shared].VersaoEsocial))
                wtr.WriteStartElement("evtInfoEmpregador")
                wtr.WriteAttributeString("Id", "ID1112223330000002017110816044500001")

                wtr.WriteStartElement("ideEvento")
                ' Numeric arguments are converted to their string form before being written as
                ' element text.
                wtr.WriteElementString("tpAmb", 2)
                wtr.WriteElementString("procEmi", 1)
                wtr.WriteElementString("verProc", 1)
                wtr.WriteEndElement()

                wtr.WriteStartElement("ideEmpregador")
                wtr.WriteElementString("tpInsc", 1)
                wtr.WriteElementString("nrInsc", "11222333")
                wtr.WriteEndElement()

                wtr.WriteStartElement("infoEmpregador")
                wtr.WriteStartElement("inclusao")
                wtr.WriteStartElement("idePeriodo")
                wtr.WriteElementString("iniValid", "2017-08")
                wtr.WriteEndElement()

                wtr.WriteStartElement("infoCadastro")
                wtr.WriteElementString("nmRazao", "ENTIDADE MODELO DE SAUDE")
                wtr.WriteElementString("classTrib", "99")
                wtr.WriteElementString("natJurid", "3999")
                wtr.WriteElementString("indCoop", 0)
                wtr.WriteElementString("indConstr", 0)
                wtr.WriteElementString("indDesFolha", 0)
                wtr.WriteElementString("indOptRegEletron", 0)
                wtr.WriteElementString("indEntEd", "N")
                wtr.WriteElementString("indEtt", "N")

                wtr.WriteStartElement("contato")
                wtr.WriteElementString("nmCtt", "FULANO DE TAL")
                wtr.WriteElementString("cpfCtt", "12345678909")
                wtr.WriteElementString("foneFixo", "1100000000")
                wtr.WriteElementString("foneCel", "11900000000")
                wtr.WriteElementString("email", "contato@cliente.example")
                wtr.WriteEndElement()

                wtr.WriteStartElement("softwareHouse")
                wtr.WriteElementString("cnpjSoftHouse", "99888777000100")
                wtr.WriteElementString("nmRazao", "DESENVOLVEDORA MODELO")
                wtr.WriteElementString("nmCont", "Beltrano Exemplo")
                wtr.WriteElementString("telefone", "1100000001")
                wtr.WriteElementString("email", "suporte@desenvolvedora.example")
                wtr.WriteEndElement()

                wtr.WriteStartElement("infoComplementares")
                wtr.WriteStartElement("situacaoPJ")
                wtr.WriteElementString("indSitPJ", 0)
                wtr.WriteEndElement()
                wtr.WriteEndElement()

                ' These five closes end, in order, infoCadastro, inclusao, infoEmpregador,
                ' evtInfoEmpregador and the eSocial root.
                wtr.WriteEndElement()

                wtr.WriteEndElement()

                wtr.WriteEndElement()
                wtr.WriteEndElement()
                wtr.WriteEndElement()
                wtr.WriteEndDocument()
            End Using

            ' Signing reads teste.xml and overwrites eventoSigned.xml, the file Envelopar later
            ' embeds.
            Me.SignXmlFile("teste.xml", "eventoSigned.xml", [Shared].Certificado)
            Gera = True

        Catch ex As Exception
            Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1000!", "Favor informar a Exemplo Software antes de efetuar o envio", MsgBoxStyle.OkCancel)
            Gera = False

        End Try


    End Function
    ''' <summary>
    ''' Returns False if the envelope cannot be written, no element carries the given Id, or
    ''' eventoSigned.xml cannot be read or parsed.
    ''' </summary>
    Function Envelopar(ByVal id As String) As Boolean

        Try
            Dim xDoc As XDocument
            Dim xRoot As XElement
            Dim xSub As XElement
            Using wrt As New XmlTextWriter("loteEventosTeste.xml", Nothing)
                wrt.Formatting = Formatting.Indented
                wrt.WriteStartDocument()
                ' The nesting runs SOAP Envelope, Body, EnviarLoteEventos, loteEventos, batch
                ' eSocial, then envioLoteEventos, which holds the employer, the transmitter and
                ' the events.
                wrt.WriteStartElement("soap:Envelope")
                wrt.WriteAttributeString("xmlns:soap", "http://schemas.xmlsoap.org/soap/envelope/")
                wrt.WriteStartElement("soap:Body")
                wrt.WriteStartElement("EnviarLoteEventos")
                wrt.WriteAttributeString("xmlns", "http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/v1_1_0")
                wrt.WriteStartElement("loteEventos")
                wrt.WriteStartElement("eSocial")
                wrt.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/lote/eventos/envio/v1_1_1")
                wrt.WriteStartElement("envioLoteEventos")
                wrt.WriteAttributeString("grupo", 1)
                wrt.WriteStartElement("ideEmpregador")
                wrt.WriteElementString("tpInsc", 1)
                ' Only the first eight digits of the employer number are sent; for
                ' "11222333000181" this gives "11222333".
                wrt.WriteElementString("nrInsc", [Shared].CNPJEmpregador.Substring(0, 8))
                wrt.WriteEndElement()
                wrt.WriteStartElement("ideTransmissor")
                wrt.WriteElementString("tpInsc", 1)
                ' CNPJTransmissor is set in TesteForm_Load from the certificate text, so Load must
                ' have run for this value to be present.
                wrt.WriteElementString("nrInsc", [Shared].CNPJTransmissor)
                wrt.WriteEndElement()
                wrt.WriteStartElement("eventos")
                ' The evento element is left empty here and identified by its Id, so the signed
                ' event can be attached to it after the file is reloaded.
                wrt.WriteStartElement("evento")
                wrt.WriteAttributeString("Id", id)
                ' The eight closes that follow end evento, eventos, envioLoteEventos, eSocial,
                ' loteEventos, EnviarLoteEventos, Body and Envelope.
                wrt.WriteEndElement()
                wrt.WriteEndElement()
                wrt.WriteEndElement()
                wrt.WriteEndElement()
                wrt.WriteEndElement()
                wrt.WriteEndElement()
                wrt.WriteEndElement()
                wrt.WriteEndElement()
                wrt.WriteEndDocument()
            End Using

            xDoc = XDocument.Load("loteEventosTeste.xml")

            ' First() throws when no element has a matching Id; the Catch block turns that into a
            ' False result.
            xRoot = (From xitem In xDoc.Descendants Where CStr(xitem.Attribute("Id")) = id).First()

            ' The signed event is parsed as a whole element, keeping its own eSocial namespace and
            ' the Signature appended inside it.
            xSub = XElement.Parse(File.ReadAllText("eventoSigned.xml"))
            xRoot.Add(xSub)

            ' Formatting is disabled so that no indentation whitespace is inserted inside the
            ' signed event, which would change its canonical form and break the digest.
            xDoc.Save("loteEventosTeste.xml", SaveOptions.DisableFormatting)
            Envelopar = True
        Catch ex As Exception
            Envelopar = False
        End Try

    End Function


    Sub EnviarXml()


    End Sub

    Private Sub TesteForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim pNegOer As New InitiationBusiness
        pNegOer.CriaCampoID()
        ' These values go to members not declared in this class.
        Empresa = 47
        Firma = 1
        Ano = 2017
        Mes = 8

        ' The certificate text comes from the VB application settings store, with an empty string
        ' when the setting is absent.
        [Shared].Certificado = GetSetting("Folha", "Padrao", "certificado", "")
        CNPJEmpregador = "11222333000181"

        ' InStr returns a one-based position, or 0 when the text contains no colon.
        Dim PosDoisPontos As Integer = InStr([Shared].Certificado, ":")

        If 0 = PosDoisPontos Then
            Utils.MsgBox10("Certificado inválido!", "Favor selecionar um certificado do tipo A3 ou A1", MsgBoxStyle.OkCancel)
        Else
            ' Because InStr is one-based and Substring is zero-based, this start index falls just
            ' after the colon: a colon at position 5 gives Substring(5, 14), the fourteen
            ' characters that follow it.
            CNPJTransmissor = [Shared].Certificado.Substring(PosDoisPontos, 14)
        End If
    End Sub

    ''' <summary>
    ''' Signs the whole of FileName with the certificate looked up from the Certificado text and
    ''' writes the result to SignedFileName.
    ''' </summary>
    Public Shared Sub SignXmlFile(ByVal FileName As String, _
                               ByVal SignedFileName As String, ByVal Certificado As String)

        Dim oUtils As New Utils

        Dim cert As X509Certificate2 = oUtils.GetCertificateBySubject(Certificado)

        ' Create a new, signed XML document
        Dim xmlDocument As New XmlDocument()
        Using reader As New XmlTextReader(FileName)
            xmlDocument.Load(reader)
        End Using


        Dim signedXml As New SignedXml(xmlDocument)

        ' The private key comes from the certificate, so the lookup must return a certificate that
        ' holds one.
        signedXml.SigningKey = cert.GetRSAPrivateKey
        signedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

        ' Add object to be signed
        Dim reference As New Reference()
        ' An empty Uri makes the reference cover the entire document.
        reference.Uri = ""

        ' The enveloped transform leaves the Signature element out of the digest, so appending it
        ' afterwards does not invalidate the signature; C14N then fixes the byte form being
        ' hashed.
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        reference.AddTransform(New XmlDsigC14NTransform())
        reference.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"

        ' Add keyInfo
        Dim keyInfo As New KeyInfo()
        ' The certificate itself goes into KeyInfo, so a verifier can check the signature without
        ' obtaining it separately.
        Dim keyInfoData As New KeyInfoX509Data(cert)
        keyInfo.AddClause(keyInfoData)
        signedXml.KeyInfo = keyInfo

        ' Add Reference
        signedXml.AddReference(reference)

        ' Compute signature
        signedXml.ComputeSignature()


        ' Get signature
        Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()

        ' Add signature to XML document
        xmlDocument.DocumentElement.AppendChild(xmlDocument.ImportNode(xmlDigitalSignature, True))

        ' The signed file starts directly with the root element, so its text can be embedded as an
        ' element by Envelopar.
        If TypeOf xmlDocument.FirstChild Is XmlDeclaration Then
            ' remove first line <?xml version="1.0" encoding="utf-8" ?>
            xmlDocument.RemoveChild(xmlDocument.FirstChild)
        End If

        ' UTF8Encoding(False) writes UTF-8 without a byte-order mark, and the writer adds no
        ' indentation that could change the signed content.
        Dim xmlWriter As New XmlTextWriter(SignedFileName, New System.Text.UTF8Encoding(False))
        xmlDocument.WriteTo(xmlWriter)
        xmlWriter.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.GeraS1005()
        Me.Envelopar("ID1112223330000002017110910082300001")
        Me.EnviarXml()
    End Sub


    ''' <summary>
    ''' Follows the same write, sign and return pattern as Gera, but for the establishment event.
    ''' </summary>
    Function GeraS1005() As Boolean
        Try
            Using wtr As New XmlTextWriter("teste.xml", Nothing)

                wtr.Formatting = Formatting.Indented
                wtr.WriteStartDocument()
                wtr.WriteStartElement("eSocial")
                wtr.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD("evtTabEstab", [Shared].VersaoEsocial))
                wtr.WriteStartElement("evtTabEstab")
                ' This Id matches the one passed to Envelopar in Button2_Click.
                wtr.WriteAttributeString("Id", "ID1112223330000002017110910082300001")


                wtr.WriteStartElement("ideEvento")
                wtr.WriteElementString("tpAmb", 2)
                wtr.WriteElementString("procEmi", 1)
                wtr.WriteElementString("verProc", 1)
                wtr.WriteEndElement()

                wtr.WriteStartElement("ideEmpregador")
                wtr.WriteElementString("tpInsc", 1)
                wtr.WriteElementString("nrInsc", "11222333")
                wtr.WriteEndElement()

                wtr.WriteStartElement("infoEstab")

                wtr.WriteStartElement("inclusao")

                wtr.WriteStartElement("ideEstab")

                wtr.WriteElementString("tpInsc", 1)
                wtr.WriteElementString("nrInsc", "11222333000181")
                ' In this event, iniValid sits inside ideEstab, not in a separate idePeriodo
                ' group.
                wtr.WriteElementString("iniValid", "2017-08")
                wtr.WriteEndElement()

                wtr.WriteStartElement("dadosEstab")
                wtr.WriteElementString("cnaePrep", "8610101")
                wtr.WriteStartElement("aliqGilrat")
                wtr.WriteElementString("aliqRat", 2)
                wtr.WriteElementString("fap", "1.00")
                wtr.WriteElementString("aliqRatAjust", "2.00")
                wtr.WriteEndElement()

                wtr.WriteStartElement("infoTrab")
                wtr.WriteElementString("regPt", "1")
                wtr.WriteStartElement("infoApr")
                wtr.WriteElementString("contApr", 2)
                wtr.WriteElementString("contEntEd", "N")
                wtr.WriteEndElement()
                wtr.WriteStartElement("infoPCD")
                wtr.WriteElementString("contPCD", 9)
                wtr.WriteEndElement()
                wtr.WriteEndElement()

                ' The closes from here end dadosEstab, inclusao, infoEstab, evtTabEstab and the
                ' eSocial root.
                wtr.WriteEndElement()

                wtr.WriteEndElement()
                wtr.WriteEndElement()

                wtr.WriteEndElement()
                wtr.WriteEndElement()
            End Using

            ' This overwrites the same eventoSigned.xml that Gera uses, so only the most recently
            ' generated event is available to Envelopar.
            Me.SignXmlFile("teste.xml", "eventoSigned.xml", [Shared].Certificado)
            GeraS1005 = True

        Catch ex As Exception
            Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1005!", "Favor informar a Exemplo Software antes de efetuar o envio", MsgBoxStyle.OkCancel)
            GeraS1005 = False

        End Try

    End Function
End Class
