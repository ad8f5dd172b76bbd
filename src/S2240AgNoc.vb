''' <summary>
''' A harmful agent of the worker's risk, stored in S2240ACNoc. listaEpcEpi is Nothing until
''' assigned.
''' </summary>
Public Class S2240AgNoc
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property IDRisco As Nullable(Of Integer)
    Public Property IDAgNoc As Nullable(Of Integer)
    Public Property codAgNoc As String
    ''' <summary>
    ''' RETORNA_DADOS copies this description only for the codes it lists, so other agents keep it
    ''' unset.
    ''' </summary>
    Public Property dscAgNoc As String
    ''' <summary>
    ''' Never copied for 09.01.001. RETORNA_DADOS fills intConc, unMed and tecMedicao only when this
    ''' is 1.
    ''' </summary>
    Public Property tpAval As Integer?
    Public Property intConc As Decimal?
    ''' <summary>
    ''' Filled only when tpAval is 1 and the code is 01.18.001 or 02.01.014.
    ''' </summary>
    Public Property limTol As Decimal?
    Public Property unMed As Integer?
    Public Property tecMedicao As String
    Public Property utilizEPC As Integer?
    Public Property eficEpc As String
    Public Property utilizEPI As Integer?
    Public Property eficEpi As String
    Public Property listaEpcEpi As List(Of S2240EpcEpi)
    ''' <summary>
    ''' This and the five fields below are copied only when utilizEPI is 2.
    ''' </summary>
    Public Property medProtecao As String
    Public Property condFuncto As String
    Public Property usoInint As String
    Public Property przValid As String
    Public Property periodicTroca As String
    Public Property higienizacao As String
End Class
