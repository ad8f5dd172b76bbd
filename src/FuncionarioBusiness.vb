' Fetches one employee's name, CPF, phone, cell phone and email by chapa, limited to the company
' and firm held in [Shared]; returns the first match, or Nothing when none matches or anything
' throws.
Imports BWMDF
Imports Dapper
Imports BWMDF.ValidacaoCampos
Imports System.Linq

Public Class FuncionarioBusiness
    Public Function [Get](ByVal codigo As String) As Funcionario
        Dim funcionario As Funcionario

        Try
            Using cn = New Connection().banco
                ' Area code and number are cast and concatenated, so ddd 11 with telefone 32345678
                ' yields "1132345678".
                funcionario = cn.Query(Of Funcionario)("select a9.nome, a9.cpf, cast(a9.ddd as varchar(2)) + cast(a9.telefone as varchar(10)) as telefone, cast(a9.celddd as varchar(2)) + cast(a9.celfone as varchar(10)) as celular, a9.email " & _
                                   "from afpai09 a9 where a9.codemp = @empresa and a9.codfirma = @firma and a9.chapa = @chapa", New With {
                                   .empresa = [Shared].Empresa,
                                   .firma = [Shared].Firma,
                                   .chapa = codigo
                               }).FirstOrDefault()
            End Using
        Catch ex As Exception
            funcionario = Nothing
        End Try

        Return funcionario
    End Function
End Class
