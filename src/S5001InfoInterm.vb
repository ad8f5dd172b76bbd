''' <summary>
''' Links a worker and an identifier to one nullable dia value.
''' </summary>
Public Class S5001InfoInterm
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property IDEsocial As String

    Public Property dia As Nullable(Of Integer)

End Class
