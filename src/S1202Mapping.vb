''' <summary>
''' Plain data classes with no behaviour, nested through list properties: S1202Mapping holds
''' S1202DmDev entries in listaDmDev, each of which holds S1202InfoPerApurIdeEstab entries, then
''' S1202InfoPerApurRenumPerApur entries, then S1202InfoPerApurItensRemun items. No child keeps a
''' reference to its parent, so repeated fields such as idEsocial, cpf and ideDmDev are what tie a
''' row to the level above. Nullable properties let an unset value stay distinct from zero or False.
''' </summary>
Public Class S1202Mapping
    Public Property indRetif As Nullable(Of Integer)
    Public Property nrRecibo As String
    Public Property indApuracao As Nullable(Of Integer)
    Public Property perApur As String

    Public Property tpAmb As Nullable(Of Integer)
    Public Property procEmi As Nullable(Of Integer)
    Public Property verProc As String

    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String


    Public Property cpf As String
    Public Property nome As String
    Public Property nmTrab As String
    Public Property dtNascto As Nullable(Of Date)

    Public Property cnpjOrgaoAnt As String
    Public Property matricAnt As String
    Public Property dtExercicio As Nullable(Of Date)

    Public Property observacao As String

    ''' <summary>
    ''' Not initialised here, so it is Nothing until a caller assigns a list; code that walks the
    ''' tree must check for that before adding or iterating.
    ''' </summary>
    Public Property listaDmDev As List(Of S1202DmDev)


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


End Class

Public Class S1202DmDev
    Public Property idEsocial As String
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property cpf As String
    ''' <summary>
    ''' Together with idEsocial and cpf, this is copied into the nested levels below, so a flattened
    ''' row can be grouped back under the right entry.
    ''' </summary>
    Public Property ideDmDev As String
    Public Property codCateg As Nullable(Of Integer)
    Public Property listaInfoPerApur As List(Of S1202InfoPerApurIdeEstab)
    Public Property remunOrgSuc As String

    ''' <summary>
    ''' A second list beside listaInfoPerApur; neither list depends on the other, and either may be
    ''' Nothing.
    ''' </summary>
    Public Property listaInfoPerAnt_IdePeriodo As List(Of S1202InfoPerAntIdePeriodo)
    Public Property dtPgto As Nullable(Of Date)

End Class

Public Class S1202InfoPerApurIdeEstab

    Public Property idEsocial As String
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property CategoriaEsocial As Nullable(Of Integer)
    Public Property listaInfoPerApurRemunPerApur As List(Of S1202InfoPerApurRenumPerApur)

End Class

Public Class S1202InfoPerApurRenumPerApur

    Public Property idEsocial As String
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property matricula As String
    Public Property codCateg As Nullable(Of Integer)


    Public Property listaInfoPerApurItensRemun As List(Of S1202InfoPerApurItensRemun)

End Class

Public Class S1202InfoPerApurItensRemun
    Public Property idEsocial As String
    Public Property IDTrabalhador As Nullable(Of Integer)
    ''' <summary>
    ''' Typed String, while the establishment level's CategoriaEsocial is Nullable(Of Integer), so
    ''' copying the value down needs a conversion.
    ''' </summary>
    Public Property categoriaEsocial As String
    Public Property ideDmDev As String
    Public Property codRubr As String
    Public Property ideTabRubr As String
    ''' <summary>
    ''' Nothing here means the quantity is absent, which is different from a quantity of 0.
    ''' </summary>
    Public Property qtdRubr As Nullable(Of Decimal)
    Public Property fatorRubr As Nullable(Of Decimal)
    Public Property vrRubr As Nullable(Of Decimal)
    Public Property indApurIR As Nullable(Of Integer)

    Public Property categoria As Nullable(Of Integer)
    Public Property CodIncFGTS As String
    Public Property natRubr As String
    ''' <summary>
    ''' Holds a single object, not a list, and is Nothing unless assigned.
    ''' </summary>
    Public Property descFolha As S1202InfoPerApurItensRemunDescFolha

End Class
