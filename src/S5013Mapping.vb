''' <summary>
''' Plain data classes with no behaviour that nest into a tree. The root S5013Mapping carries header
''' fields and processing and audit fields, plus a list of S5013IdeEstab. Each S5013IdeEstab holds
''' S5013IdeLotacao entries. Each S5013IdeLotacao holds S5013BasePerApur values directly and
''' S5013InfoBasePerAntE groups, each group holding S5013BasePerAntE values. S5013MontaGrid is a
''' flat row outside the tree. No list property is initialized, so each is Nothing until a caller
''' assigns a list.
''' </summary>
Public Class S5013Mapping
    Public Property IdEvento As String
    ''' <summary>
    ''' Nullable, so an unset value stays distinct from 0, unlike the plain Integer tpInsc and
    ''' indExistInfo, which default to 0.
    ''' </summary>
    Public Property indApuracao As Nullable(Of Integer)
    Public Property perApur As String
    Public Property verProc As String
    Public Property tpInsc As Integer
    Public Property nrInsc As String
    Public Property nrRecArqBase As String
    Public Property indExistInfo As Integer
    Public Property listaIdeEstab As List(Of S5013IdeEstab)
    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Nullable(Of Integer)
    Public Property numeroRecibo As String
    Public Property IDOperacao As Nullable(Of Integer)
    Public Property dataHora As Nullable(Of Date)
    Public Property Usuario As String
    Public Property Maquina As String
    Public Property excluido As Nullable(Of Boolean)
    Public Property versaoEsocial As String
    Public Property IDEsocialEvento As String
    Public Property tpAmb As Nullable(Of Integer)
End Class
Public Class S5013IdeEstab
    Public Property IDEsocial As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property listaIdeLotacao As List(Of S5013IdeLotacao)
End Class

Public Class S5013IdeLotacao
    Public Property IDEsocial As String
    Public Property codLotacao As String
    Public Property tpLotacao As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property listaBasePerApur As List(Of S5013BasePerApur)
    ''' <summary>
    ''' Kept apart from listaBasePerApur: these entries are grouped per perRef, while those hang
    ''' directly off the lotação.
    ''' </summary>
    Public Property listaInfoBasePerAntE As List(Of S5013InfoBasePerAntE)
End Class

Public Class S5013BasePerApur
    Public Property IDEsocial As String
    Public Property tpValor As Nullable(Of Integer)
    Public Property indIncid As Nullable(Of Integer)
    Public Property baseFGTS As Nullable(Of Decimal)
    Public Property vrFGTS As Nullable(Of Decimal)
End Class

Public Class S5013InfoBasePerAntE
    Public Property ID As String
    Public Property perRef As String
    ''' <summary>
    ''' Assign a new list here before adding items, since Add on the default Nothing throws
    ''' NullReferenceException.
    ''' </summary>
    Public Property listaBasePerAntE As List(Of S5013BasePerAntE)
End Class

Public Class S5013BasePerAntE
    Public Property ID As String
    Public Property tpValorE As Nullable(Of Integer)
    Public Property indIncidE As Nullable(Of Integer)
    Public Property baseFGTSE As Nullable(Of Decimal)
    Public Property vrFGTSE As Nullable(Of Decimal)
End Class

''' <summary>
''' Flattens one lotação and value pair per row, each code sitting beside a Descricao text field.
''' </summary>
Public Class S5013MontaGrid
    Public Property idEsocial As String
    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property tpLotacao As String
    Public Property tpLotacaoDescricao As String
    Public Property tpValor As Nullable(Of Integer)
    Public Property tpValorDescricao As String
    Public Property indIncid As Nullable(Of Integer)
    Public Property indIncidDescricao As String
    Public Property baseFGTS As Nullable(Of Decimal)
    Public Property vrFGTS As Nullable(Of Decimal)
    ''' <summary>
    ''' A second base and value pair held beside baseFGTS and vrFGTS in the same row.
    ''' </summary>
    Public Property baseFgtsFolha As Nullable(Of Decimal)
    Public Property vrFGTSFolha As Nullable(Of Decimal)
End Class
