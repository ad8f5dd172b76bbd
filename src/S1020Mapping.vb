''' <summary>
''' Tax allocation table event (evtTabLotacao) fields with their submission and processing
''' status. TpLotacao is text, so a code keeps its leading zero ("01").
''' </summary>
Public Class S1020Mapping
    Public Property CodLotacao As String
    Public Property IniValid As String
    Public Property FimValid As String
    Public Property TpLotacao As String
    ''' <summary>
    ''' These carry the allocation's own inscription; the _dadosLotacao suffix keeps them apart from
    ''' the tpInsc and nrInsc pair further down.
    ''' </summary>
    Public Property tpInsc_dadosLotacao As Nullable(Of Integer)
    Public Property nrInsc_dadosLotacao As String
    ''' <summary>
    ''' Fpas is numeric, while CodTercs and CodTercsSusp stay text.
    ''' </summary>
    Public Property Fpas As Nullable(Of Integer)
    Public Property CodTercs As String
    Public Property CodTercsSusp As String
    ''' <summary>
    ''' The contractor and owner inscriptions each pair a Nullable type with a text number, and
    ''' either half can be set without the other.
    ''' </summary>
    Public Property TpInscContrat As Nullable(Of Integer)
    Public Property NrInscContrat As String
    Public Property TpInscProp As Nullable(Of Integer)
    Public Property NrInscProp As String

    Public Property tpAmb As Nullable(Of Integer)
    Public Property procEmi As Nullable(Of Integer)
    Public Property verProc As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String

    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' A plain Boolean that starts False; the status fields from IdESocial down to Maquina match
    ''' the S1005 and S1010 mappings field for field.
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
