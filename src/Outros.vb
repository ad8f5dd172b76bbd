''' <summary>
''' Carries the data for one event transmission as plain properties with no logic: identifiers, an
''' integer operation code, validity start and end as strings, the sent XML, the returned XML, the
''' protocol, the status and a query-return XML.
''' </summary>
Public Class TransmissaoEvento
    Public Property Id As Integer
    Public Property Evento As String
    Public Property IdEvento As String
    Public Property Operacao As Integer
    Public Property IniValid As String
    Public Property FimValid As String
    Public Property Xml As String
    Public Property XmlRetorno As String
    Public Property Protocolo As String
    Public Property Status As String
    Public Property XmlRetornoConsulta As String
End Class

Public Class Funcionario
    Public Property Nome As String
    Public Property CPF As String
    Public Property Telefone As String
    Public Property Celular As String
    Public Property Email As String
End Class

Public Class EnumHelper
    Public Enum Operacao
        ''' <summary>
        ''' Each member has an explicit value starting at 0, so stored integers keep their meaning
        ''' if members are reordered.
        ''' </summary>
        inclusao = 0
        alteracao = 1
        novaValidade = 2
        exclusao = 3
    End Enum
    Public Enum Grupo
        NaoIdentificado = 0
        IniciaisETabelas = 1
        NaoPeriodicos = 2
        Periodicos = 3
    End Enum
End Class
