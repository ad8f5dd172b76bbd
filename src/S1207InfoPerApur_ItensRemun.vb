''' <summary>
''' A flat row that repeats codRubr, ideTabRubr and the nullable numeric fields of
''' S1207InfoPerAnt_ItensRemun. It adds keys such as cpf, IDTrabalhador and ideDmDev, plus code
''' strings like CodIncFGTS and CodIncIRRF, so each row stands without a parent list. IDTipoCalculo
''' is a plain Integer, so it defaults to 0 rather than Nothing.
''' </summary>
Public Class S1207InfoPerApur_ItensRemun
    Public Property idEsocial As String

    Public Property IDTrabalhador As Nullable(Of Integer)

    Public Property cpf As String

    Public Property ideDmDev As String

    Public Property nrBeneficio As String

    Public Property codRubr As String

    Public Property ideTabRubr As String

    Public Property qtdRubr As Nullable(Of Decimal)

    Public Property fatorRubr As Nullable(Of Decimal)

    Public Property vrRubr As Nullable(Of Decimal)

    Public Property indApurIR As Nullable(Of Integer)

    Public Property categoria As Nullable(Of Integer)

    Public Property CodIncFGTS As String

    Public Property INCFGTS As String

    Public Property codigoTabela As String

    Public Property IDTipoCalculo As Integer

    Public Property CodIncIRRF As String
End Class
