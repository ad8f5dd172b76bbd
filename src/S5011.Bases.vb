' Declares data holders made only of auto-implemented properties, with no logic of their own.
' Every class carries an IDEsocial string, the one field they all share. Amounts and codes are
' Nullable, so a missing value stays Nothing rather than reading as zero, and callers must check
' HasValue or call GetValueOrDefault before doing arithmetic.
Imports System.ServiceModel
Imports BraleLio.dcT2000
Imports BraleLio.dcT3000
Imports BraleLio.dcR9000
Imports BraleLio.wsejs
Imports Stimulsoft.Report
Imports Ionic.Zip
Imports BraleLio.dcS1200
Imports System.Math
Imports BraleLio.ClassAcoesBanco

Public Class S5011InfoTercSusp
    Property IDEsocial As String
    Property codTerc As String
End Class
''' <summary>
''' The vrBcCp and vrSuspBcCp amounts for the suffixes 00, 15, 20 and 25 each have a twin ending in
''' VA, while vrBcCp13 has no suspended or VA twin.
''' </summary>
Public Class S5011BasesRemun
    Property IDEsocial As String
    Property nrInsc As String
    Property indIncid As Nullable(Of Integer)
    Property codCateg As Nullable(Of Integer)
    ''' <summary>
    ''' Adding Nullable decimals in Visual Basic gives Nothing when either side is Nothing, so
    ''' vrBcCp00 of Nothing plus vrBcCp15 of 100 yields Nothing, not 100.
    ''' </summary>
    Property vrBcCp00 As Nullable(Of Decimal)
    Property vrBcCp15 As Nullable(Of Decimal)
    Property vrBcCp20 As Nullable(Of Decimal)
    Property vrBcCp25 As Nullable(Of Decimal)
    Property vrBcCp13 As Nullable(Of Decimal)
    Property vrDescCP As Nullable(Of Decimal)
    Property vrSuspBcCp00 As Nullable(Of Decimal)
    Property vrSuspBcCp15 As Nullable(Of Decimal)
    Property vrSuspBcCp20 As Nullable(Of Decimal)
    Property vrSuspBcCp25 As Nullable(Of Decimal)
    Property vrBcCp00VA As Nullable(Of Decimal)
    Property vrBcCp15VA As Nullable(Of Decimal)
    Property vrBcCp20VA As Nullable(Of Decimal)
    Property vrBcCp25VA As Nullable(Of Decimal)
    Property vrSuspBcCp00VA As Nullable(Of Decimal)
    Property vrSuspBcCp15VA As Nullable(Of Decimal)
    Property vrSuspBcCp20VA As Nullable(Of Decimal)
    Property vrSuspBcCp25VA As Nullable(Of Decimal)
    Property vrDescSest As Nullable(Of Decimal)
    Property vrCalcSest As Nullable(Of Decimal)
    Property vrDescSenat As Nullable(Of Decimal)
    Property vrCalcSenat As Nullable(Of Decimal)
    Property vrSalFam As Nullable(Of Decimal)
    Property vrSalMat As Nullable(Of Decimal)
End Class
Public Class S5011BasesComerc
    Property IDEsocial As String
    Property nrInsc As String
    Property indComerc As Nullable(Of Integer)
    Property vrBcComPR As Nullable(Of Decimal)
    Property vrCPSusp As Nullable(Of Decimal)
    Property vrRatSusp As Nullable(Of Decimal)
    Property vrSenarSusp As Nullable(Of Decimal)
End Class
''' <summary>
''' The suspended amount here is named vrSuspCR, while S5011InfoCRContrib names it vrCRSusp, so
''' copying between the two by property name will not pair them.
''' </summary>
Public Class S5011InfoCREstab
    Property IDEsocial As String
    Property nrInsc As String
    Property tpCR As Nullable(Of Integer)
    Property vrCR As Nullable(Of Decimal)
    Property vrSuspCR As Nullable(Of Decimal)
End Class
Public Class S5011InfoCRContrib
    Property IDEsocial As String
    Property tpCR As Nullable(Of Integer)
    Property vrCR As Nullable(Of Decimal)
    Property vrCRSusp As Nullable(Of Decimal)
End Class
''' <summary>
''' Each amount appears twice, once with Esocial and once with Folha in its name, for the same
''' nrInsc, indIncid and codCateg row.
''' </summary>
Public Class S5011MontaGrid
    Property idEsocial As String
    Property indApuracao As Nullable(Of Integer)
    Property perApur As String
    Property nrInsc As String
    Property indIncid As Nullable(Of Integer)
    Property codCateg As Nullable(Of Integer)
    Property valorEsocialBaseCalculo As Nullable(Of Decimal)
    Property valorFolhaBaseCalculo As Nullable(Of Decimal)
    Property valorESocialSalarioFamilia As Nullable(Of Decimal)
    Property valorFolhaSalarioFamilia As Nullable(Of Decimal)
End Class
''' <summary>
''' tpCr is a String here, unlike the Nullable Integer tpCR in the two InfoCR classes, so filling it
''' from them needs a conversion that also decides what Nothing becomes.
''' </summary>
Public Class S5011ValoresRelatorio
    Property idEsocial As String
    Property perApur As String
    Property descricao As String
    Property tpCr As String
    Property vrCr As Nullable(Of Decimal)
End Class
