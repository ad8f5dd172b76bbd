''' <summary>
''' Plain report row with no behavior: identifier, period text, optional category code with its
''' description, and six nullable decimal amounts that stay Nothing when unset.
''' </summary>
Public Class S5011ValoresRelatorio2
    Public Property idEsocial As String
    Public Property perApur As String
    Public Property codCateg As Integer?
    Public Property codCategDescricao As String
    Public Property vrBcCp00 As Decimal?
    Public Property vrBcCp15 As Decimal?
    Public Property vrBcCp20 As Decimal?
    Public Property vrBcCp25 As Decimal?
    Public Property vrSalFam As Decimal?
    Public Property vrSalMat As Decimal?
End Class
