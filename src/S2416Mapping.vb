''' <summary>
''' Holds one record as a flat set of public auto-properties with no methods, validation or
''' invariants, so callers may set or read any member in any order. The Integer? and Date? members,
''' and excluido's Boolean?, start as Nothing, which lets an unset value differ from zero or False.
''' retornoProcessamento is a plain Boolean that starts False and cannot be left unset, and every
''' String starts as Nothing.
''' </summary>
Public Class S2416Mapping

    Public Property IDTrabalhador As Integer?

    Public Property indRetif As Integer?

    Public Property nrRecibo As String

    Public Property tpAmb As Integer?

    Public Property procEmi As Integer?

    Public Property verProc As String

    Public Property tpInsc As Integer?

    Public Property nrInsc As String

    Public Property nmBeneficiario As String

    Public Property Cpf As String

    Public Property nrBeneficio As String

    Public Property dtAltBeneficio As Date?

    Public Property tpBeneficio As String

    Public Property tpPlanRP As Integer?

    Public Property dsc As String

    Public Property indSuspensao As String

    Public Property tpPenMorte As Integer?

    Public Property mtvSuspensao As String

    Public Property dscSuspensao As String

    Public Property IdESocial As String

    Public Property Protocolo As String

    Public Property retornoProcessamento As Boolean

    Public Property mensagemProcessamento As String

    Public Property SituacaoEnvio As String

    Public Property idTipoRetorno As Integer?

    Public Property numeroRecibo As String

    Public Property IDOperacao As Integer?

    Public Property dataHora As Date?

    Public Property Usuario As String

    Public Property Maquina As String

    Public Property excluido As Boolean?

    Public Property versaoEsocial As String

End Class
