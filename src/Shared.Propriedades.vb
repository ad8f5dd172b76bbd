''' <summary>
''' Holds process-wide settings and session values as Shared members with no logic, so all code
''' reads and writes one copy. None are initialized here, so each starts at its type default until
''' assigned. The brackets are needed because Shared is a Visual Basic keyword.
''' </summary>
Public Class [Shared]

    ''' <summary>
    ''' Starts as Nothing, so it must be assigned before any member access or iteration.
    ''' </summary>
    Public Shared Property VersaoXSD As List(Of XSDVersao)
    Public Shared Property Empresa As String
    Public Shared Property Firma As String
    Public Shared Property Ano As String
    Public Shared Property Mes As String
    Public Shared Property Certificado As String
    Public Shared Property Serial As String
    Public Shared Property CNPJEmpregador As String
    Public Shared Property CNPJTransmissor As String
    ''' <summary>
    ''' Nullable, like TipoAmbiente and verificaMovimento, so an unassigned value stays Nothing
    ''' rather than reading as zero.
    ''' </summary>
    Public Shared Property CodigoEstabelecimento As Integer?
    Public Shared Property Usuario As String
    Public Shared Property UsuarioBanco As String
    Public Shared Property IP As String
    Public Shared Property SenhaBanco As String
    Public Shared Property BancoDeDados As String
    Public Shared Property BancoDeDadoESocial As String
    Public Shared Property TipoAmbiente As Integer?
    Public Shared Property VersaoAplicativoEsocial As String
    Public Shared Property IDVersaoSistema As Integer
    Public Shared Property VersaoEsocial As String
    Public Shared Property CaminhoPastaXml As String
    Public Shared Property CaminhoPastaXsd As String
    Public Shared Property CaminhoPastaRelatorios As String
    Public Shared Property LimparBaseEsocial As Boolean
    Public Shared Property EnviarCargaInicialEsocial As Boolean
    Public Shared Property WebIp As String

    ''' <summary>
    ''' These fields hold Date.MinValue until set, so a comparison made before assignment sees the
    ''' earliest possible date.
    ''' </summary>
    Public Shared DataObrigatoriedadeFase1 As Date
    Public Shared DataObrigatoriedadeFase2 As Date
    Public Shared DataObrigatoriedadeFase3 As Date
    Public Shared DataObrigatoriedadeFase4 As Date

    Public Shared possuiAlteracaoData As Boolean
    ''' <summary>
    ''' HasValue separates "never set" from any real date.
    ''' </summary>
    Public Shared DataAlteracao As Date?
    Public Shared Grupo As Integer
    Public Shared ParcelaUnica13 As Boolean?

    Public Shared Property wkLabel1 As String
    Public Shared Property wkLabel2 As String
    Public Shared Property verificaMovimento As Integer?
    Public Shared Property cnpjGravalog As String
    Public Shared Property mac As String

    ''' <summary>
    ''' These flags read False until assigned.
    ''' </summary>
    Public Shared Property geraApenas13Salario As Boolean
    Public Shared Property geraTipoCalculoFechamento21 As Boolean
    Public Shared Property geraTipoCalculoFechamento20 As Boolean

End Class
