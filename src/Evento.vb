' Plain data classes with no behaviour of their own, only auto-properties, and no shared state or
' required call order. They nest into trees through their list and object properties: an
' S2299IdeAdc holds periods, each period holds establishment records, and each of those holds
' verba lines. S2299InfoPerApur_DetOper holds plan records in the same way.
Imports BraleLio.Evento
Imports System.Data.SqlClient

#Region "S-2299"
Public Class S2299InfoPerAnt_IdeEstabLot
    Public Property IDTrabalhador As Integer?
    Public Property ideDmDev As String
    ''' <summary>
    ''' tpInsc is a non-nullable Integer, so it reads as 0 when never set, whereas the Integer?
    ''' fields stay Nothing and can be told apart from a real zero.
    ''' </summary>
    Public Property tpInsc As Integer
    Public Property nrInsc As String
    Public Property codLotacao As String
    ''' <summary>
    ''' Auto-properties of list type start as Nothing, so a caller must assign a list before adding
    ''' items or iterating.
    ''' </summary>
    Public Property listaInfoPerAnt_DetVerbas As List(Of S2299InfoPerAnt_DetVerbas)
    Public Property grauExp As Integer?
    Public Property indSimples As Integer?

End Class

Public Class S2299InfoPerAnt_DetVerbas
    Public Property IDTrabalhador As Integer?
    Public Property codRubr As String
    Public Property ideTabRubr As String
    Public Property qtdRubr As Decimal?
    Public Property fatorRubr As Decimal?
    Public Property vrRubr As Decimal?
    Public Property indApurIR As Integer?
End Class

Public Class S2299InfoPerApur_DetVerbas
    Public Property cpf As String
    Public Property IDTrabalhador As Integer?
    Public Property ideDmDev As String
    Public Property codRubr As String
    Public Property ideTabRubr As String
    Public Property qtdRubr As Decimal?
    Public Property fatorRubr As Decimal?
    Public Property vrRubr As Decimal?
    Public Property indApurIR As Integer?
    Public Property categoria As Integer?
    Public Property CodIncFGTS As String
    Public Property natRubr As String
    ''' <summary>
    ''' This holds one nested object rather than a list, and it stays Nothing when no such detail
    ''' was assigned.
    ''' </summary>
    Public Property descFolha As S2299InfoPerApur_DetVerbasDescFolha
End Class


Public Class S2299InfoPerApur_DetVerbasDescFolha
    Public Property IdESocial As String
    Public Property IDTrabalhador As Integer?
    Public Property ideTabRubr As String
    Public Property natRubr As String
    Public Property tpDesc As Integer?
    Public Property instFinanc As String
    Public Property nrDoc As String
    Public Property observacao As String
End Class

Public Class S2299InfoPerApur_DetOper
    Public Property ID As String
    Public Property cnpjOper As String
    Public Property regANS As String
    Public Property vrPgTit As Decimal?
    ''' <summary>
    ''' This starts as Nothing, like the other lists, until a List(Of S2299DetPlano) is assigned.
    ''' </summary>
    Public Property listaDetPlano As List(Of S2299DetPlano)
End Class

Public Class S2299DetPlano
    Public Property ID As String
    Public Property tpDep As String
    Public Property cpfDep As String
    Public Property nmDep As String
    Public Property dtNascto As Date?
    Public Property vlrPgDep As Decimal?
End Class

#End Region

Public Class S2299IdeAdc
    Public Property ID As String
    Public Property dtAcConv As Date?
    Public Property tpAcConv As String
    Public Property dsc As String
    ''' <summary>
    ''' This is the top of the nesting chain through IdePeriodo, then S2299InfoPerAnt_IdeEstabLot,
    ''' then S2299InfoPerAnt_DetVerbas.
    ''' </summary>
    Public Property listaIdePeriodo As List(Of S2299IdePeriodo)
End Class

Public Class S2299IdePeriodo
    Public Property ID As String
    Public Property perRef As String
    Public Property listaInfoPerAnt_IdeEstabLot As List(Of S2299InfoPerAnt_IdeEstabLot)
End Class

Public Class S2299ProcJudTrab
    Public Property ID As String
    ''' <summary>
    ''' tpTrib is non-nullable, so 0 stands in for an unset value, unlike the nullable codSusp.
    ''' </summary>
    Public Property tpTrib As Integer
    Public Property nrProcJud As String
    Public Property codSusp As Integer?
End Class

Public Class S2299RemunOutrEmpr
    Public Property IDTrabalhador As Integer?
    ''' <summary>
    ''' Unlike tpInsc in S2299InfoPerAnt_IdeEstabLot, this tpInsc is nullable and stays Nothing when
    ''' unset.
    ''' </summary>
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property codCateg As Integer?
    Public Property vlrRemunOE As Decimal?
End Class

Public Class S2299ConsigFGTS
    Public Property ID As String
    Public Property insConsig As String
    Public Property nrContr As String
End Class
