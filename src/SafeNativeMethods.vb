''' <summary>
''' The Windows CryptoAPI calls SetPinForPrivateKey (Shared.vb) makes to give the certificate's CSP
''' its PIN. They exist only on Windows and are reached only when a PIN is set.
''' </summary>
Friend NotInheritable Class SafeNativeMethods

    Friend Enum CryptContextFlags As Integer
        Silent = &H40
    End Enum

    Friend Enum CryptParameter As Integer
        KeyExchangePin = 32
    End Enum

    Friend Enum CertificateProperty As Integer
        CryptoProviderHandle = 1
    End Enum

    ''' <summary>
    ''' Runs one call and throws the Win32 error it left when it returns False.
    ''' </summary>
    Friend Shared Sub Execute(ByVal chamada As Func(Of Boolean))
        If Not chamada() Then Throw New System.ComponentModel.Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error())
    End Sub

    Friend Declare Unicode Function CryptAcquireContext Lib "advapi32.dll" Alias "CryptAcquireContextW" (ByRef hProv As IntPtr, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As CryptContextFlags) As Boolean

    Friend Declare Function CryptSetProvParam Lib "advapi32.dll" (ByVal hProv As IntPtr, ByVal dwParam As CryptParameter, ByVal pbData As Byte(), ByVal dwFlags As Integer) As Boolean

    Friend Declare Function CertSetCertificateContextProperty Lib "crypt32.dll" (ByVal pCertContext As IntPtr, ByVal dwPropId As CertificateProperty, ByVal dwFlags As Integer, ByVal pvData As IntPtr) As Boolean

End Class
