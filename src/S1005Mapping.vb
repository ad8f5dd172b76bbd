''' <summary>
''' Establishment table event (evtTabEstab) fields with their submission and processing status.
''' Nullable members stay Nothing until set.
''' </summary>
Public Class S1005Mapping
    ''' <summary>
    ''' CNPJ and cnpjResp are text, so leading zeros survive and no numeric range is enforced.
    ''' </summary>
    Public Property CNPJ As String
    Public Property nomeFirma As String
    Public Property IniValid As String
    ''' <summary>
    ''' IniValid and FimValid are plain strings, so nothing here parses, checks or orders them as
    ''' dates.
    ''' </summary>
    Public Property FimValid As String
    Public Property CnaePrep As Nullable(Of Integer)
    Public Property AliqRat As Nullable(Of Integer)
    ''' <summary>
    ''' Fap is Decimal rather than Double, so a fractional factor keeps its exact decimal digits.
    ''' </summary>
    Public Property Fap As Nullable(Of Decimal)
    Public Property tpCaepf As Nullable(Of Integer)
    Public Property cnpjResp As String

    Public Property tpAmb As Nullable(Of Integer)
    Public Property procEmi As Nullable(Of Integer)
    Public Property verProc As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String

    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' A plain Boolean that starts False, so a record never processed reads the same as one
    ''' explicitly set to False.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
    Public Property idTipoRetorno As Nullable(Of Integer)
    Public Property numeroRecibo As String
    Public Property IDOperacao As Nullable(Of Integer)
    Public Property dataHora As Nullable(Of Date)
    Public Property Usuario As String
    Public Property Maquina As String
End Class
