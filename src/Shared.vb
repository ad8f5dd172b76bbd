' Gathers shared plumbing, and none of its types call each other: Connection builds its SQL Server
' and MySQL connections from [Shared] settings, a certificate extension hands a PIN to the key's
' crypto provider through three native calls, and the rest are plain data holders for parameters,
' schema versions, XSD validation results and system versions.
Imports BWMDF, System.Threading.Tasks, System.IO, System.Collections.Generic, System.Xml, System.Text, System.Data.SqlClient, System.ServiceModel
Imports System.Threading
Imports DevExpress.XtraEditors
Imports System.Reflection
Imports System.CodeDom.Compiler
Imports System.CodeDom
Public Class Connection

    Public bancoMysql As New MySql.Data.MySqlClient.MySqlConnection("Server=" & [Shared].WebIp & ";Port=3309;Database=esocial;Uid=root;Pwd=<senha>;")
    ''' <summary>
    ''' Connection strings are built when Connection is created, so later changes to [Shared] reach
    ''' only new instances; callers such as FuncionarioBusiness dispose the connection with Using.
    ''' </summary>
    Public banco As New SqlConnection("Server=" & [Shared].IP & ";Database=" & [Shared].BancoDeDados & ";User Id=" & [Shared].UsuarioBanco & ";Password=" & [Shared].SenhaBanco & ";")
    Public bancoESocial As New SqlConnection("Server=" & [Shared].IP & ";Database=" & [Shared].BancoDeDadoESocial & ";User Id=" & [Shared].UsuarioBanco & ";Password=" & [Shared].SenhaBanco & "; Connect Timeout=99999;")
    ''' <summary>
    ''' Unlike banco and bancoESocial, the database name here is fixed rather than read from
    ''' [Shared].
    ''' </summary>
    Public bancoBW As New SqlConnection("Server=" & [Shared].IP & ";Database=FolhaAuxiliar;User Id=" & [Shared].UsuarioBanco & ";Password=" & [Shared].SenhaBanco & ";")


End Class


Friend Module X509Certificate2Extension
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetPinForPrivateKey(ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate2, ByVal pin As String)

        If certificate Is Nothing Then
            Throw New ArgumentNullException("certificate")
        End If

        ' DirectCast throws InvalidCastException when the private key is not an
        ' RSACryptoServiceProvider, and the container and provider names below come from this key.
        Dim privateKey As System.Security.Cryptography.RSACryptoServiceProvider = DirectCast(certificate.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)
        ' Filled by CryptAcquireContext and reused by the two later calls, so the three calls must
        ' stay in this order.
        Dim handle As IntPtr = IntPtr.Zero

        ' The PIN is sent as ASCII bytes; a Nothing pin makes GetBytes throw before any native
        ' call.
        Dim pinData As Byte() = System.Text.Encoding.ASCII.GetBytes(pin)

        'Libera as API do windows que trabalham com criptogragia
        SafeNativeMethods.Execute(Function() SafeNativeMethods.CryptAcquireContext(handle, privateKey.CspKeyContainerInfo.KeyContainerName, privateKey.CspKeyContainerInfo.ProviderName, privateKey.CspKeyContainerInfo.ProviderType, SafeNativeMethods.CryptContextFlags.Silent))
        'carrega o pin para liberar a utilização do certificado
        SafeNativeMethods.Execute(Function() SafeNativeMethods.CryptSetProvParam(handle, SafeNativeMethods.CryptParameter.KeyExchangePin, pinData, 0))
        'Associa o certificado ao CSP para que ele possa ser utilizado posteriormente
        SafeNativeMethods.Execute(Function() SafeNativeMethods.CertSetCertificateContextProperty(certificate.Handle, SafeNativeMethods.CertificateProperty.CryptoProviderHandle, 0, handle))

    End Sub
End Module


Public Class ValorParametro
    Public Property ID As Integer
    Public Property dataObrigatoriedade1 As Date
    Public Property dataObrigatoriedade2 As Date
    Public Property dataObrigatoriedade3 As Date
    Public Property dataObrigatoriedade4 As Date
    Public Property grupo As Integer
    Public Property possuiLiquido As Boolean?
    Public Property dataImportacao As Date?
    Public Property possuiAlteracaoData As Boolean
    Public Property dataAlteracao As Date?
    Public Property geraPeriodoAquisitivoInicial As Boolean
    Public Property geraPeriodoAquisitivoFinal As Boolean
End Class

#Region "XSD Versão"
Public Class XSDVersao
    Public Property ID As Integer
    Public Property Schema As String
    Public Property Versao As String
End Class
#End Region

#Region "Validação XSD"
Public Class ValidacaoXsd
    Public Property msgValidaXml As String
    ''' <summary>
    ''' Not initialized here, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property tagErros As List(Of String)
End Class
#End Region

#Region "Versao Sistema"
Public Class VersaoSistema

    Public Property ID As Integer?
    Public Property versao As String
    Public Property dataHora As Date?

End Class
#End Region
