''' <summary>
''' Holds one record as auto-implemented properties with no methods or validation, so nothing keeps
''' paired fields such as CPF and CPFDependente, or TipoDependente and TipoDependenteDescricao,
''' consistent, and Idade is stored rather than computed from DataNascimento. Chapa,
''' CodigoDependente, TipoDependente and VINCRAIS are Integers that read 0 when unset, while the
''' dates, Idade and Item are Nullable and stay empty until assigned; all other fields are Strings.
''' </summary>
Public Class S5002Dependente

    Public Property Chapa As Integer

    Public Property NomeResponsavel As String

    Public Property Digito As String

    Public Property Codigo As String

    Public Property CodigoDependente As Integer

    Public Property Nome As String

    Public Property DataNascimento As Nullable(Of Date)

    Public Property Idade As Nullable(Of Integer)

    Public Property DataNascimentoDependente As Nullable(Of Date)

    Public Property Sexo As String

    Public Property ImpostoRenda As String

    Public Property SalarioFamilia As String

    Public Property Trabalha As String

    Public Property Estudante As String

    Public Property Deficiente As String

    Public Property PlanoSaude As String

    Public Property CPF As String

    Public Property CPFDependente As String

    Public Property Item As Nullable(Of Integer)

    Public Property ItemDescricao As String

    Public Property DataValidade As Nullable(Of Date)

    Public Property TipoDependente As Integer

    Public Property TipoDependenteDescricao As String

    Public Property Valor As String

    Public Property VINCRAIS As Integer

    Public Property Funcao As String

    Public Property FuncaoDependente As String

    Public Property Titular As String

    Public Property TitularDep As String

    Public Property TELEFONE As String

    Public Property Dependente As String

End Class
