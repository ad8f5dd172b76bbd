' Reads the job positions (AFPAI06 rows) for the company, firm, year and month currently held in
' Shared, using the banco connection inherited from Connection, and maps each column onto a Cargo
' by name.
Imports Dapper

Public Class CargoBusiness
    Inherits Connection

    Public Function List() As List(Of Cargo)
        Try
            Dim lista As List(Of Cargo) = banco.Query(Of Cargo)("select codfun, descricao, CBO, acumCargo, contagemEsp, dedicExcl " &
                                                                "from AFPAI06 " &
                                                                "where codemp = @empresa " &
                                                                "and codfirma = @firma " &
                                                                "and ano = @ano " &
                                                                "and mes = @mes",
             New With {
                       .empresa = [Shared].Empresa,
                       .firma = [Shared].Firma,
                       .ano = [Shared].Ano,
                       .mes = [Shared].Mes
            }).ToList

            Return lista
        Catch ex As Exception
            ' Any query failure yields Nothing with no message, so callers must check for Nothing
            ' before using the list.
            Return Nothing
        End Try
    End Function


End Class
