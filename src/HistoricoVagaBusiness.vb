' Reads the vacancy history for the firm held in Shared, across all years and months, through the
' inherited banco connection, returning Nothing on any error without a message.
Imports Dapper

Public Class HistoricoVagaBusiness
    Inherits Connection

    Public Function List() As List(Of HistoricoVaga)
        Try
            ' The CASE folds every tipoAlteracao above 3 into 3, so 5 becomes Situacao 3 while 2
            ' stays 2; a NULL stays NULL.
            Dim lista As List(Of HistoricoVaga) = banco.Query(Of HistoricoVaga)("select codFun as Cargo, NumeroAto, Data, " &
                                                                                "case when tipoAlteracao > 3 then 3 else tipoAlteracao END as Situacao " &
                                                                                "from HistoricoVaga " &
                                                                                "where codemp = @empresa " &
                                                                                "and codfirma = @firma",
             New With {
                .empresa = [Shared].Empresa,
                .firma = [Shared].Firma
            }).ToList
            Return lista
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
