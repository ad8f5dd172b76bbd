''' <summary>
''' Flat record in which tpInfoIR, codCateg and CRMen each have a separate description or name
''' property. These are independent properties, so nothing keeps them consistent with their codes.
''' The dates and amounts are nullable, so any of them may be Nothing.
''' </summary>
Public Class S5002RelatorioConferencia
    Public Property idEsocial As String
    Public Property cpf As String
    Public Property nome As String
    Public Property perRef As String
    Public Property ideDmDev As String
    Public Property tpPgto As Integer?
    Public Property NomeEvento As String
    Public Property dtPgto As Date?
    Public Property codCateg As Integer?
    Public Property nomeCategoriaEsocial As String
    Public Property tpInfoIR As Integer? ''S5002 IRRF Remuneração 
    Public Property tpInfoIRDescricao As String
    Public Property valor As Decimal?
    Public Property CRMen As String
    Public Property CRMenDescricao As String
    Public Property vlrCRMen As Decimal?
    Public Property vlrCRMenSusp As Decimal?

End Class
