''' <summary>
''' Holds data only, with no logic; each nullable Date, Decimal and Integer property stays Nothing
''' until assigned, which is distinct from zero.
''' </summary>
Public Class S1260Nfs
    Public Property ID As String
    Public Property serie As String
    Public Property nrDocto As String
    Public Property dtEmisNF As Date?
    Public Property vlrBruto As Decimal?
    Public Property vrCPDescPR As Decimal?
    Public Property vrRatDescPR As Decimal?
    Public Property vrSenarDesc As Decimal?
End Class
''' <summary>
''' Same pattern for a separate record, whose ID is unrelated to the one above.
''' </summary>
Public Class S1260InfoProcJud
    Public Property ID As String
    Public Property tpProc As Integer?
    Public Property nrProc As String
    Public Property codSusp As Integer?
    Public Property vrCPSusp As Decimal?
    Public Property vrRatSusp As Decimal?
    Public Property vrSenarSusp As Decimal?
End Class
