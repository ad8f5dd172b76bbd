''' <summary>
''' Holds one contribution entry; unset numeric fields stay Nothing.
''' </summary>
Public Class S1300ContribSind
    Public Property ID As String
    Public Property cnpjSindic As String
    Public Property tpContribSind As Integer?
    Public Property vlrContribSind As Decimal?
End Class
