''' <summary>
''' Holds nested values: this object owns a list of S1260TpComerc, each owning lists of
''' S1260IdeAdquir and S1260InfoProcJud, and each S1260IdeAdquir owns a list of S1260Nfs.
''' </summary>
Public Class S1260Mapping
    Property Id As String
    ''' <summary>
    ''' Nullable types let an unset value stay Nothing instead of reading as zero.
    ''' </summary>
    Property indRetif As Integer?
    Property nrRecibo As String
    Property perApur As String
    Property indGuia As Integer?
    Property tpAmb As Integer?
    Property procEmi As Integer?
    Property verProc As String
    Property tpInsc As Integer?
    Property nrInsc As String
    Property nrInscEstabRural As String

    ''' <summary>
    ''' Lists start as Nothing, so a caller must assign one before adding items.
    ''' </summary>
    Property listaTpComerc As List(Of S1260TpComerc)

    Property IdESocial As String
    Property Protocolo As String
    Property retornoProcessamento As Boolean
    Property mensagemProcessamento As String
    Property SituacaoEnvio As String

End Class

Public Class S1260TpComerc
    Property ID As String
    Property indComerc As Integer?
    Property vrTotCom As Decimal?

    Property listaIdeAdquir As List(Of S1260IdeAdquir)
    Property listaInfoProcJud As List(Of S1260InfoProcJud)
End Class

Public Class S1260IdeAdquir
    Property ID As String
    Property tpInsc As Integer?
    Property nrInsc As String
    Property vrComerc As Decimal?

    Property listaNfs As List(Of S1260Nfs)
End Class
