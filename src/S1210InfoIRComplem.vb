''' <summary>
''' Bundles the infoIRCR, penAlim and planSaude lists under one idEsocial. Each list is Nothing
''' until it is assigned.
''' </summary>
Public Class S1210InfoIRComplem
    Public Property idEsocial As String

    Public Property infoIRCR As List(Of S1210InfoIRCR)
    Public Property penAlim As List(Of S1210InfoIRComplempenAlim)
    Public Property planSaude As List(Of S1210InfoIRComplemPlanSaude)
End Class
