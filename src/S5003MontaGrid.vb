''' <summary>
''' One FGTS base of an S-5003 beside the payroll amounts. S5003Form makes its grid columns from
''' these properties in this order and captions them by position, so keep the order.
''' </summary>
Public Class S5003MontaGrid
    Public Property idEsocial As String
    Public Property perApur As String
    Public Property indApuracao As Integer?
    Public Property cpf As String
    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property tpLotacao As String
    Public Property matricula As String
    Public Property codCateg As Integer?
    Public Property tpRegTrab As Integer?
    Public Property tpRegTrabDescricao As String
    Public Property tpValor As Integer?
    Public Property tpValorDescricao As String
    Public Property indIncid As Integer?
    Public Property indIncidDescricao As String
    Public Property remFGTS As Decimal?
    Public Property dpsFGTS As Decimal?
    Public Property remFGTSFolha As Decimal?
    Public Property dpsFGTSFolha As Decimal?
End Class
