''' <summary>
''' Carries the same key fields as S1200RemunPerApur, so flat rows can be grouped under a parent by
''' them.
''' </summary>
Public Class S1200InfoPerApurItensRemun

    Public Property IDEsocial As String
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property cpf As String
    Public Property nrInsc As String
    Public Property ideDmDev As String
    Public Property codRubr As String

    Public Property ideTabRubr As String
    Public Property qtdRubr As Nullable(Of Decimal)
    Public Property fatorRubr As Nullable(Of Decimal)
    Public Property vrRubr As Nullable(Of Decimal)
    Public Property indApurIR As Nullable(Of Integer)
    ''' <summary>
    ''' Stays Nothing unless assigned, so check it before reading its fields.
    ''' </summary>
    Public Property descFolha As S1200InfoPerApurItensRemunDescFolha
    Public Property categoria As Nullable(Of Integer)
    Public Property CodIncFGTS As String
    Public Property categoriaEsocial As String
    ''' <summary>
    ''' Compared between rows to find a repeated rubric; no query fills it, so it stays Nothing.
    ''' </summary>
    Public Property ideEstabLot As String
    Public Property natRubr As String

End Class
