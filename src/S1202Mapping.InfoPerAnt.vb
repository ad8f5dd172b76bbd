''' <summary>
''' Plain data holders with auto-properties only and no logic, forming a tree: a period holds
''' establishments, each establishment holds remuneration entries, and each entry holds items.
''' S1202InfoPerApurItensRemunDescFolha is not linked into that tree by any type here. Nullable
''' numeric properties let an unset value stay Nothing rather than reading as zero.
''' </summary>
Public Class S1202InfoPerApurItensRemunDescFolha
    Public Property idEsocial As String
    Public Property tpDesc As Integer?
    Public Property instFinanc As String
    Public Property nrDoc As String
    Public Property observacao As String
End Class
Public Class S1202InfoPerAntIdePeriodo
    Public Property ID As String
    Public Property perRef As String
    ''' <summary>
    ''' No list is created when the object is built, so this and the child lists stay Nothing until
    ''' assigned; code walking the tree must check for Nothing at each level.
    ''' </summary>
    Public Property listaInfoPerAnt_IdeEstab As List(Of S1202InfoPerAntIdeEstab)
End Class

Public Class S1202InfoPerAntIdeEstab
    Public Property ID As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property listaInfoPerAntRenumPerAnt As List(Of S1202InfoPerAntRemunPerAnt)
End Class
Public Class S1202InfoPerAntRemunPerAnt
    Public Property ID As String
    Public Property matricula As String
    Public Property listaInfoPerAntItensRemun As List(Of S1202InfoPerAntItensRenum)
End Class
Public Class S1202InfoPerAntItensRenum
    Public Property ID As String
    Public Property codRubr As String
    Public Property ideTabRubr As String
    ''' <summary>
    ''' With Decimal?, a missing quantity, factor or value is Nothing and stays distinct from an
    ''' explicit 0.
    ''' </summary>
    Public Property qtdRubr As Decimal?
    Public Property fatorRubr As Decimal?
    Public Property vrRubr As Decimal?
    Public Property indApurIR As Integer?
End Class
