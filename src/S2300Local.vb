''' <summary>
''' Plain property containers with no logic: one holds a dependant's personal details and three N/S
''' flags, the other a worker's matricula with job and function names and their CBO codes.
''' </summary>
Public Class S2300Dependente

    Public Property IDEsocial As String
    ''' <summary>
    ''' Both owner IDs are nullable and nothing here requires exactly one of IDTrabalhador or
    ''' IDAutonomo to be set.
    ''' </summary>
    Public Property IDTrabalhador As Integer?
    Public Property IDAutonomo As Integer?
    Public Property IDDependente As Integer?

    Public Property tpDep As String
    Public Property nmDep As String
    Public Property dtNascto As Date?
    Public Property cpfDep As String
    Public Property sexoDep As String 'M F I

    Public Property depIRRF As String 'N S
    Public Property depSf As String 'N S
    Public Property incTrab As String 'N S

End Class

Public Class S2300InfoContatoAux

    Public Property IDTrabalhador As Integer?
    Public Property IDAutonomo As Integer?


    ''' <summary>
    ''' Nullable, so a missing matricula stays Nothing rather than zero.
    ''' </summary>
    Public Property matricula As Integer?
    Public Property nmCargo As String
    Public Property CBOCargo As String
    Public Property nmFuncao As String
    Public Property CBOFuncao As String

End Class
