''' <summary>
''' Holds a certificate's name and serial as two plain, unvalidated strings.
''' </summary>
Public Class Certificado
    Public Property Nome As String
    Public Property Serial As String
End Class
