' Plain data classes with auto-implemented properties and no logic, so the code that fills and
' reads them decides what each value means. Nullable Integer, Decimal, Date and Boolean properties
' can hold Nothing when a value is absent rather than forcing a zero, false or default date.
' Records of different classes share an identifier property, which is a String everywhere except
' in S5001NomeEvento.
Imports BraleLio.S5001Leitura

Public Class S5001InfoComplCont
    ''' <summary>
    ''' Nullable, so a missing value stays Nothing instead of becoming 0.
    ''' </summary>
    Public Property IDTrabalhador As Integer?
    Public Property IDEsocial As String
    Public Property codCBO As String
    Public Property natAtividade As Integer?
    Public Property qtdDiasTrab As Integer?

End Class

Public Class S5001InfoPerRef
    Public Property IDEsocial As String
    Public Property matricula As String
    Public Property perRef As String
    ''' <summary>
    ''' Both lists start as Nothing because nothing initializes them, so a caller must assign a List
    ''' before calling Add.
    ''' </summary>
    Public Property listaIdeADC As List(Of S5001IdeADC)
    Public Property listaDetInfoPerRef As List(Of S5001DetInfoPerRef)
End Class

Public Class S5001IdeADC
    Public Property IDEsocial As String
    ''' <summary>
    ''' Nothing means no date was set, which is distinct from Date.MinValue.
    ''' </summary>
    Public Property dtAcConv As Date?
    Public Property tpAcConv As String
    Public Property dsc As String
    Public Property remunSuc As String
End Class

Public Class S5001DetInfoPerRef
    Public Property IDEsocial As String
    Public Property matricula As String
    Public Property ind13 As Integer?
    Public Property tpVrPerRef As Integer?
    Public Property vrPerRef As Decimal?
End Class

Public Class S5001NomeEvento
    ''' <summary>
    ''' This identifier is Integer? while the other classes use String, so matching records across
    ''' classes needs a conversion.
    ''' </summary>
    Public Property IDEsocial As Integer?
    Public Property descricao As String
End Class

Public Class S5001MontaGrid
    Public Property idEsocial As String
    Public Property cpf As String
    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property matricula As String
    Public Property codCateg As Integer?
    Public Property indSimples As Integer?
    Public Property indSimplesDescricao As String
    Public Property ind13 As Integer?
    Public Property ind13Descricao As String
    Public Property tpValor As Integer?
    Public Property tpValorDescricao As String
    Public Property ValorEsocial As Decimal?
    Public Property ValorFolha As Decimal?

End Class

''' <summary>
''' Each of the three flags is a nullable Boolean and can be True, False or Nothing.
''' </summary>
Public Class S5001ControleExclusao
    Public Property idEsocial As String
    Public Property idEvento As String
    Public Property idEsocialEvento As String
    Public Property S5001Excluido As Boolean?
    Public Property S1200Excluido As Boolean?
    Public Property S3000Excluido As Boolean?
End Class

''' <summary>
''' Carries the same fields as S5001MontaGrid, plus IDEvento, perApur and tpRegTrab.
''' </summary>
Public Class S5001RelatorioEsocial
    Public Property idEsocial As String
    Public Property IDEvento As String
    Public Property perApur As String
    Public Property cpf As String
    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property matricula As String
    Public Property codCateg As Integer?
    Public Property indSimples As Integer?
    Public Property indSimplesDescricao As String
    Public Property ind13 As Integer?
    Public Property ind13Descricao As String
    Public Property tpValor As Integer?
    Public Property tpValorDescricao As String
    Public Property ValorEsocial As Decimal?
    Public Property ValorFolha As Decimal?
    Public Property tpRegTrab As Integer?
End Class
