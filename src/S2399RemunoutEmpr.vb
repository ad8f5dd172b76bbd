''' <summary>
''' Property bag; its numeric fields are nullable, so each may stay unset.
''' </summary>
Public Class S2399RemunoutEmpr

    Public Property ID As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property codCateg As Integer?
    Public Property vlrRemunOE As Decimal?

End Class
