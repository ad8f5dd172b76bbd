''' <summary>
''' Shares matricula, indSimples and grauExp with S1200RemunPerAnt but also carries IDTrabalhador,
''' cpf and ideDmDev. Its S1200InfoPerApurItensRemun rows repeat those identifying fields, and each
''' row can hold a descFolha.
''' </summary>
Public Class S1200RemunPerApur
    Public Property IDEsocial As String
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property cpf As String

    Public Property ideDmDev As String
    Public Property codCateg As String
    Public Property categoria As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property matricula As String
    Public Property indSimples As Nullable(Of Integer)
    Public Property listaInfoPerApurItensRemun As List(Of S1200InfoPerApurItensRemun)
    Public Property grauExp As Nullable(Of Integer)
End Class
