''' <summary>
''' Identifies an entry by tpInsc and nrInsc and carries ideEstab_id and infoFgts_id as strings. It
''' also nests a list of S5003IdeLotacao records, which is Nothing until assigned.
''' </summary>
Public Class S5003IdeEstab

    Public Property IdESocial As String

    Public Property tpInsc As Integer?

    Public Property nrInsc As String

    Public Property ideEstab_id As String

    Public Property infoFgts_id As String

    Public Property listaIdeLotacao As List(Of S5003IdeLotacao)

End Class
