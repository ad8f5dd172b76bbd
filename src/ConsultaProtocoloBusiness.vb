' Lists eSocial event names for a picker and queries a submitted batch's status by protocol
' number, saving the reply to disk. The query runs in a fixed order: take the certificate named in
' Shared, build the request, load consultaLote.xml from the shared XML folder, send it through the
' late-bound client, then pass the reply text to GravaArquivo.
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports Dapper
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq

Public Class ConsultaProtocoloBusiness

    Public Sub New()
    End Sub

    Public Function ListarEventos() As List(Of ConsultaProtocoloComboBox)
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                Dim strSql As String
                ' Display names look like "S5012 - " followed by the description; Dapper maps both
                ' columns to ConsultaProtocoloComboBox by name.
                strSql = "SELECT evento, evento + ' - ' + Descricao as nome FROM nomeEventosEsocial"
                Dim lista As List(Of ConsultaProtocoloComboBox) = db.Query(Of ConsultaProtocoloComboBox)(strSql).ToList
                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ConsutaProtocolo(ByVal Evento As String, ByVal numeroProtocolo As String)
        Try
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial
                Dim multiLoteRetorno As String = ""
                Dim certificado As System.Security.Cryptography.X509Certificates.X509Certificate2
                certificado = (New Utils).GetCertificateBySubject([Shared].Certificado)
                ' Runs before the load below, so the request sent is whatever consultaLote.xml
                ' holds once this returns.
                ConsultaLoteXml.GerarArquivoXmlConsulta(numeroProtocolo)
                Dim multiLote As Object
                multiLote = (New Utils).ConsultarLoteEventos(certificado, Nothing)
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load([Shared].CaminhoPastaXml & "\consultaLote.xml")
                Dim x As XElement
                Dim root As XmlElement = xmlDoc.DocumentElement
                Dim uri As String = xmlDoc.BaseURI
                x = XElement.Load(uri)
                ' multiLote is an Object, so this call binds at run time; a reply that is not an
                ' XElement fails the cast and reaches the catch.
                multiLoteRetorno = CType(multiLote.ConsultarLoteEventos(x), System.Xml.Linq.XElement).ToString
                GravaArquivo(multiLoteRetorno, numeroProtocolo)
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Sub GravaArquivo(ByVal conteudo As String, ByVal numeroProtocolo As String)
        ' For protocol 123 the file is the XML folder plus "\123.xml", so each new reply for a
        ' protocol replaces the previous one.
        Dim path As String = [Shared].CaminhoPastaXml & "\" & numeroProtocolo & ".xml"
        Try
            If System.IO.File.Exists(path) = True Then
                System.IO.File.Delete(path)
            End If
            ' Create or overwrite the file.
            Using fs As FileStream = File.Create(path)
                Dim info As Byte() = New UTF8Encoding(True).GetBytes(conteudo)
                ' Add some information to the file.
                fs.Write(info, 0, info.Length)
            End Using
        Catch ex As Exception
            ' Write errors are shown to the user; the caller is not told.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
