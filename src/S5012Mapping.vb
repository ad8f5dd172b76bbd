''' <summary>
''' Data-only classes with no logic: S5012Mapping carries one record's header, processing-result and
''' audit fields plus two child lists of S5012InfoCRMen and S5012InfoCRDia items, while
''' S5012ValoresRelatorio is a flat report row.
''' </summary>
Public Class S5012Mapping
    Public Property IdEvento As String
    Public Property indApuracao As Integer?
    Public Property perApur As String
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property nrRecArqBase As String
    ''' <summary>
    ''' Non-nullable unlike the other Integer fields, so it reads 0 rather than Nothing when never
    ''' set.
    ''' </summary>
    Public Property indExistInfo As Integer
    ''' <summary>
    ''' Neither list is created here; both stay Nothing until a caller assigns them, so check before
    ''' iterating.
    ''' </summary>
    Public Property listaInfoCRMen As List(Of S5012InfoCRMen)
    Public Property listaInfoCRDia As List(Of S5012InfoCRDia)

    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Integer?
    Public Property numeroRecibo As String

    Public Property IDOperacao As Integer?
    Public Property dataHora As DateTime?
    Public Property Usuario As String
    Public Property Maquina As String

    Public Property excluido As Boolean?
    Public Property versaoEsocial As String
    Public Property IDEsocialEvento As String
    Public Property tpAmb As Integer?

End Class

Public Class S5012InfoCRMen

    ''' <summary>
    ''' A public field rather than a property, unlike every other member in these classes.
    ''' </summary>
    Public idEsocial As String
    Public Property CRMen As String
    Public Property vrCRMen As Decimal?
    Public Property vrCRMenSusp As Decimal?

    Public Sub New()
    End Sub
End Class

Public Class S5012InfoCRDia
    Public Property IdESocial As String
    Public Property perApurDia As Decimal?
    Public Property CRDia As String
    Public Property vrCRDia As Decimal?
    Public Property vrCRDiaSusp As Decimal?
End Class

Public Class S5012ValoresRelatorio
    Public Property idEsocial As String
    Public Property perApur As String
    Public Property CRMen As String
    Public Property CRMenDescricao As String
    Public Property vrCRMen As Decimal?
    Public Property vrCRMenSusp As Decimal?
End Class
