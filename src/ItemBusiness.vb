Imports Dapper

''' <summary>
''' Reads pay items from the AFPAI03 table through Dapper and runs its query on banco, which comes
''' from the inherited Connection class.
''' </summary>
Public Class ItemBusiness
    Inherits Connection

    ''' <summary>
    ''' Lists the pay items for the period in Shared as S1010Mapping rows. The aliases must match
    ''' the mapping's property names.
    ''' </summary>
    Public Function List() As List(Of S1010Mapping)
        ' The four filters are read from [Shared] at call time, so Empresa, Firma, Ano and Mes
        ' must be set first; when no row matches, Query gives an empty list, not Nothing.
        Try
            ' Columns without an alias, such as NatRubr and CodIncCP, map by their own names, and
            ' Dapper ignores case when matching property names, so codIncFGTS still binds. ISNULL
            ' turns a missing IdESocial into 0.
            Dim lista As List(Of S1010Mapping) = banco.Query(Of S1010Mapping)("SELECT " &
                                                                          "CODVENDES AS CodRubr, " &
                                                                          "CODTAB AS IdeTabRubr, " &
                                                                          "DESRES AS DscRubr, " &
                                                                          "NatRubr, " &
                                                                          "NATUREZA AS TpRubr, " &
                                                                          "CodIncCP, " &
                                                                          "CodIncIRRF, " &
                                                                          "codIncFGTS, " &
                                                                          "codIncSIND, " &
                                                                          "Observacao, " &
                                                                          "ISNULL(IdESocial, 0) AS IdESocial " &
                                                                          "from AFPAI03 WHERE codemp = @Empresa AND codfirma = @Firma AND ano = @Ano AND mes = @Mes",
               New With {
                .Empresa = [Shared].Empresa,
                .Firma = [Shared].Firma,
                .Ano = [Shared].Ano,
                .Mes = [Shared].Mes
            }).ToList
            ' ToList reads all rows here, so the query finishes inside the Try and any error
            ' reaches the Catch.
            Return lista
        Catch ex As Exception
            ' Failures return Nothing silently rather than an empty list.
            Return Nothing
        End Try
    End Function

End Class
