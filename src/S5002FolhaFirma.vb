''' <summary>
''' Holds a flat set of auto-implemented properties with no behavior of its own. The class does no
''' validation, calculation or conversion, so each value is exactly what a caller assigned. Members
''' typed with ? and the String and Byte() members start as Nothing, while plain Integer, Decimal
''' and Boolean members start at 0 or False.
''' </summary>
Public Class S5002FolhaFirma
    ''' <summary>
    ''' Brazao stays Nothing until assigned, and an empty array is a separate state, so readers must
    ''' check for both.
    ''' </summary>
    Public Property Brazao As Byte()
    Public Property CODEMP As Integer
    ''' <summary>
    ''' This has no access modifier, but a property in a VB class defaults to Public, so it is as
    ''' visible as its neighbors.
    ''' </summary>
    Property CODFIRMA As Integer
    Public Property Codigo As Integer
    Public Property Nome As String
    Public Property MovimentoDescricao As String
    Public Property NomeEmpresa As String
    Public Property CNPJ As String
    ''' <summary>
    ''' As an Integer?, Nothing here stays distinct from 0, and callers must use HasValue or
    ''' GetValueOrDefault before doing arithmetic.
    ''' </summary>
    Public Property Arredondamento As Integer?
    Public Property TipoIdentificacao As String
    Public Property CodigoRE As Integer?
    Public Property InscricaoESTADUAL As String
    Public Property CodigoEmpresaCEI As String
    Public Property CodigoEmpresaSAT As String
    Public Property QuantidadeProprietario As String
    Public Property EMail As String
    Public Property TpLogradouro As String
    Public Property Endereco As String
    Public Property Numero As String
    Public Property Bairro As String
    Public Property CodigoCidadeIBGE As String
    Public Property Complemento As String
    Public Property Cidade As String
    Public Property ESTADO As String
    Public Property CEP As String
    Public Property DDD As String
    Public Property TELEFONE As String
    Public Property ControlePonto As String
    ''' <summary>
    ''' ANO_TMP01 to ANO_TMP15 share the suffixes 01 to 15 with the PCT_TMP set below. Nothing in
    ''' the class links equal suffixes, so any pairing is kept only by the code that fills and reads
    ''' them.
    ''' </summary>
    Public Property ANO_TMP01 As Integer?
    Public Property ANO_TMP02 As Integer?
    Public Property ANO_TMP03 As Integer?
    Public Property ANO_TMP04 As Integer?
    Public Property ANO_TMP05 As Integer?
    Public Property ANO_TMP06 As Integer?
    Public Property ANO_TMP07 As Integer?
    Public Property ANO_TMP08 As Integer?
    Public Property ANO_TMP09 As Integer?
    Public Property ANO_TMP10 As Integer?
    Public Property ANO_TMP11 As Integer?
    Public Property ANO_TMP12 As Integer?
    Public Property ANO_TMP13 As Integer?
    Public Property ANO_TMP14 As Integer?
    Public Property ANO_TMP15 As Integer?
    ''' <summary>
    ''' These are Integer?, so only whole numbers fit. A fractional value would be truncated or
    ''' rejected by whatever converts into them.
    ''' </summary>
    Public Property PCT_TMP01 As Integer?
    Public Property PCT_TMP02 As Integer?
    Public Property PCT_TMP03 As Integer?
    Public Property PCT_TMP04 As Integer?
    Public Property PCT_TMP05 As Integer?
    Public Property PCT_TMP06 As Integer?
    Public Property PCT_TMP07 As Integer?
    Public Property PCT_TMP08 As Integer?
    Public Property PCT_TMP09 As Integer?
    Public Property PCT_TMP10 As Integer?
    Public Property PCT_TMP11 As Integer?
    Public Property PCT_TMP12 As Integer?
    Public Property PCT_TMP13 As Integer?
    Public Property PCT_TMP14 As Integer?
    Public Property PCT_TMP15 As Integer?
    Public Property Hollerith As String
    Public Property AnoLicencaPremio As String
    Public Property DiaLicencaPremio As String
    Public Property FaltaPermitida As String
    Public Property LancamentoAutomatico As String
    ''' <summary>
    ''' This Boolean? has three states: True, False and Nothing. Nothing is unset and must not be
    ''' read as False.
    ''' </summary>
    Public Property PeriodoMomentoExcedeFalta As Boolean?
    ''' <summary>
    ''' Stays Nothing until assigned, so reading .Value on an unset instance throws.
    ''' </summary>
    Public Property DataInicioContagem As Date?
    Public Property EmpenhoBruto As String
    Public Property EmpenhoLiquido As String
    Public Property SMARPorcentagem As String
    Public Property Mensal As String
    Public Property Rescisao As String
    Public Property DecimoTerceiro As String
    Public Property CNPJSindical As String
    Public Property FeriasAutomatica As String
    Public Property LancamentoPeriodoPrescrito As String
    Public Property FaltaFinalSemana As String
    Public Property FaltaMesCorrente As String
    Public Property ContApr As Integer?
    Public Property NrProcJudApr As String
    Public Property ContEntEd As String
    Public Property NrInscEntEd As String
    Public Property ContPCD As Integer?
    Public Property NrProcJudPCD As String
    Public Property TipoPrevidencia As String
    Public Property INSSPorcentagemPatronal As String
    Public Property INSSIsencaoPatronal As String
    Public Property INSSGeraSalarioFamiliaSEFIP As String
    Public Property INSSDeduzSalarioFamilia As String
    Public Property INSSPatronalAdiantamento As String
    Public Property AliquotaRAT As Integer?
    ''' <summary>
    ''' FAP and RATAjustado are Decimal? while AliquotaRAT is Integer?. The class derives neither
    ''' from the others, so a caller that changes one must update the rest itself.
    ''' </summary>
    Public Property FAP As Decimal?
    Public Property RATAjustado As Decimal?
    Public Property GerarObrigacoesPatronais As String
    Public Property RPPSPorcentagemPatronal As String
    Public Property RPPSTaxaAdministrativa As String
    Public Property RPPSDeficitAtuarial As String
    Public Property RPPSDeduzSalarioFamilia As String
    Public Property RPPSInsencaoPatronal As String
    Public Property RPPSRecolherFGTS As String
    Public Property RPPSSalarioFamilia As Integer?
    Public Property RPPSCalculaMaternidade As String
    Public Property RPPSPatronalAdiantamento As String
    Public Property RPPSBaseApenasIncidente As String
    Public Property ProrrogacaoMaternidade As String
    Public Property PatAdi13RPPS As String
    ''' <summary>
    ''' Unlike the nullable neighbors, these are plain Integer, so an unset value reads as 0 and
    ''' cannot be told apart from an explicit zero.
    ''' </summary>
    Public Property ObrigacaoPatronal As Integer
    Public Property Adiantamento13 As Integer
    Public Property MesFechamento13 As Integer?
    Public Property QuinquenioPercentual As Decimal?
    Public Property QuinquenioPosterior As Decimal?
    Public Property FaixaPosterior As Integer?
    Public Property LotacaoTributaria As Integer?
    Public Property DescricaoLotacaoTributaria As String
    Public Property CodigoFPAS As String
    Public Property DescricaoFPAS As String
    Public Property CodigoTerceiro As Integer?
    Public Property DescricaoFPASTerceiro As String
    Public Property PorcentagemFPAS As String
    Public Property CodigoCNAE As String
    ''' <summary>
    ''' Ano and Mes default to 0 and have no range check, so values such as 0 or 13 are stored as
    ''' given.
    ''' </summary>
    Public Property Ano As Integer
    Public Property Mes As Integer
    ''' <summary>
    ''' Defaults to False for every new instance.
    ''' </summary>
    Public Property Selecionado As Boolean
    Public Property ApenasIRRF13ad As Boolean
    Public Property IdadeSalarioFamilia As Integer?
    Public Property TIPO_PREV As String
    Public Property TamanhoFonte As Integer?
    ''' <summary>
    ''' Every Decimal from here through ALIQTAB_04 is non-nullable and reads as 0 when never set.
    ''' </summary>
    Public Property TETOIR As Decimal
    ''' <summary>
    ''' The FX, ALIQ and DED triples run 01 to 05. Groups 01 to 03 come here and groups 04 to 05
    ''' follow DEDIRDEP and MINIR, and declaration order has no effect on how they are read.
    ''' </summary>
    Public Property FXIRRF_01 As Decimal
    Public Property ALIQIRRF_01 As Decimal
    Public Property DEDIRRF_01 As Decimal
    Public Property FXIRRF_02 As Decimal
    Public Property ALIQIRRF_02 As Decimal
    Public Property DEDIRRF_02 As Decimal
    Public Property FXIRRF_03 As Decimal
    Public Property ALIQIRRF_03 As Decimal
    Public Property DEDIRRF_03 As Decimal
    Public Property DEDIRDEP As Decimal
    Public Property MINIR As Decimal
    Public Property FXIRRF_04 As Decimal
    Public Property ALIQIRRF_04 As Decimal
    Public Property DEDIRRF_04 As Decimal
    Public Property FXIRRF_05 As Decimal
    Public Property ALIQIRRF_05 As Decimal
    Public Property DEDIRRF_05 As Decimal
    ''' <summary>
    ''' MINIMO_IR and MINIR are separate properties, and nothing keeps their values equal.
    ''' </summary>
    Public Property MINIMO_IR As Decimal
    Public Property SMTAB_03 As Decimal
    Public Property SMTAB_04 As Decimal
    Public Property ALIQTAB_03 As Decimal
    Public Property ALIQTAB_04 As Decimal
    ''' <summary>
    ''' Plain Integer, so 0 is both the default and a storable value.
    ''' </summary>
    Public Property CodEstabelecimento As Integer
    Public Property DEDUCAO_FMSS As String
    Public Property Item As Integer
End Class
