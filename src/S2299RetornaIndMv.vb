''' <summary>
''' Carries one worker's record as plain properties; every numeric one is nullable, so absent values
''' stay Nothing.
''' </summary>
Public Class S2299RetornaIndMv
    Public Property IDTrabalhador As Integer?
    Public Property cpf As String
    Public Property Chapa As Integer?
    Public Property valorBaseInss As Decimal?
    Public Property valorinss As Decimal?
    Public Property indMv As Integer?
End Class
