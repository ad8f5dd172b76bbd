' Plain data containers made only of auto-implemented properties, with no logic of their own.
' S5011Mapping is the root record, and its listaIdeEstab holds S5011IdeEstab records. Each of
' those holds S5011IdeLotacao records in listaIdeLotacao, so the values form a three-level tree
' that callers fill and walk. Numeric fields are Nullable, so a value never set stays Nothing
' instead of reading as zero. None of these classes creates its list properties, so each list
' stays Nothing until a caller assigns one.
Imports System.ServiceModel
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Windows.Forms
Imports System.Web
Imports System.Security.Cryptography.Pkcs
Imports System.Collections.Generic
Imports Ionic.Zip

''' <summary>
''' Besides the event values, the root carries the control fields grouped under the comment below,
''' such as Protocolo, numeroRecibo and retornoProcessamento. Nothing in this class links the two
''' groups.
''' </summary>
Public Class S5011Mapping

    Public Property IdEvento As String
    Public Property indApuracao As System.Nullable(Of Integer)
    Public Property perApur As String
    Public Property verProc As String
    Public Property tpInsc As System.Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property nrRecArqBase As String
    Public Property indExistInfo As Nullable(Of Integer)
    Public Property vrDescCP As Nullable(Of Decimal)
    Public Property vrCpSeg As Nullable(Of Decimal)
    Public Property classTrib As String
    Public Property indCoop As Nullable(Of Integer)
    Public Property indConstr As Nullable(Of Integer)
    Public Property indSubstPatr As Nullable(Of Integer)
    Public Property percRedContrib As Nullable(Of Decimal)
    Public Property fatorMes As Nullable(Of Decimal)
    Public Property fator13 As Nullable(Of Decimal)
    ''' <summary>
    ''' Both lists start as Nothing, so a caller must assign a List before calling Add, or a
    ''' NullReferenceException follows.
    ''' </summary>
    Public Property listaIdeEstab As List(Of S5011IdeEstab)
    Public Property listaInfoCRContrib As List(Of S5011InfoCRContrib)

    'Campos de controle e validaçao do E-Social
    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Unlike most fields here, this is a plain Boolean rather than Nullable, so it defaults to
    ''' False and cannot show that no result has been recorded yet.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Nullable(Of Integer)
    Public Property numeroRecibo As String
    Public Property IDOperacao As Nullable(Of Integer)
    Public Property dataHora As Nullable(Of Date)
    Public Property Usuario As String
    Public Property Maquina As String
    Public Property excluido As Nullable(Of Boolean)
    Public Property versaoEsocial As String
    Public Property IDEsocialEvento As String
    Public Property tpAmb As Nullable(Of Integer)

End Class

'RegistroS5011IdeEstab
Public Class S5011IdeEstab
    Public Property IDEsocial As String

    Public Property tpInsc As System.Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property cnaePrep As Nullable(Of Integer)
    ''' <summary>
    ''' aliqRat holds only whole numbers, while fap and aliqRatAjust keep decimals.
    ''' </summary>
    Public Property aliqRat As Nullable(Of Integer)
    Public Property fap As Nullable(Of Decimal)
    Public Property aliqRatAjust As Nullable(Of Decimal)
    Public Property indSubstPatrObra As Nullable(Of Integer)

    Public Property listaIdeLotacao As List(Of S5011IdeLotacao)
    Public Property listaBasesComerc As List(Of S5011BasesComerc)
    Public Property listaInfoCREstab As List(Of S5011InfoCREstab)
End Class

'RegistroS5011IdeLotacao
Public Class S5011IdeLotacao
    Public Property IDEsocial As String

    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property fpas As Nullable(Of Integer)
    Public Property codTercs As String
    Public Property codTercsSusp As String

    ''' <summary>
    ''' listaInfoTercSusp and listaBasesRemun follow the same rule as the other lists and are
    ''' Nothing until assigned.
    ''' </summary>
    Public Property listaInfoTercSusp As List(Of S5011InfoTercSusp)

    Public Property tpInscContrat As Nullable(Of Integer)
    Public Property nrInscContrat As String
    Public Property tpInscProp As Nullable(Of Integer)
    Public Property nrInscProp As String
    Public Property cnoObra As String
    ''' <summary>
    ''' Two separate properties hold a cnpjOpPortuario value: this one, suffixed DadosOpPort, and
    ''' one suffixed InfoSubstPatrOpPort at the end of the class. Setting one does not set the
    ''' other.
    ''' </summary>
    Public Property cnpjOpPortuarioDadosOpPort As String
    Public Property aliqRat As Nullable(Of Integer)
    Public Property fap As Nullable(Of Decimal)
    Public Property aliqRatAjust As Nullable(Of Decimal)

    Public Property listaBasesRemun As List(Of S5011BasesRemun)

    ''' <summary>
    ''' The five vrBcCp fields differ only by numeric suffix and are independent Nullable Decimals.
    ''' None of them is derived from another or from listaBasesRemun.
    ''' </summary>
    Public Property vrBcCp00 As Nullable(Of Decimal)
    Public Property vrBcCp15 As Nullable(Of Decimal)
    Public Property vrBcCp20 As Nullable(Of Decimal)
    Public Property vrBcCp25 As Nullable(Of Decimal)
    Public Property vrBcCp13 As Nullable(Of Decimal)
    Public Property vrDescCP As Nullable(Of Decimal)
    Public Property cnpjOpPortuarioInfoSubstPatrOpPort As String
End Class
