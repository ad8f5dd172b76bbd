''' <summary>
''' Plain data holder made only of auto-properties, with no behaviour of its own; the Integer?
''' fields stay Nothing until assigned, so an unset value is kept apart from 0.
''' </summary>
Public Class S1295Mapping
    Public Property Id As String

#Region "Dados do evento "
    Public Property indApuracao As Integer?
    Public Property perApur As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
#End Region

#Region "Empregador"
    Public Property tpInsc As Integer?
    Public Property nrInsc As String

#End Region

    Public Property nmResp As String
    Public Property cpfResp As String
    Public Property telefone As String
    Public Property email As String
    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Unlike the nullable numeric fields, this Boolean cannot be Nothing and reads False until
    ''' something sets it.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
End Class
