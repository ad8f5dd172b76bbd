Namespace Business

    ''' <summary>
    ''' Reads and saves the ValoresParametros row of the current environment (tpAmb = TipoAmbiente).
    ''' </summary>
    Public Class ValorParametroBusiness

        ''' <summary>
        ''' Returns Nothing when the row is missing or the query fails.
        ''' </summary>
        Public Function Item() As ValorParametro
            Try
                Using db As SqlClient.SqlConnection = New Connection().bancoESocial
                    Return db.Query(Of ValorParametro)("SELECT * FROM ValoresParametros WHERE tpAmb = @tpAmb", New With {.tpAmb = [Shared].TipoAmbiente}).SingleOrDefault()
                End Using
            Catch ex As Exception
                MsgBox(ex.ToString)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Updates the row of the current environment; valor.ID is not written because ID is the
        ''' key of the seeded row. False when no row was updated or the update failed.
        ''' </summary>
        Public Function Salvar(valor As ValorParametro) As Boolean
            Try
                Using db As SqlClient.SqlConnection = New Connection().bancoESocial
                    Dim sql As String = "UPDATE ValoresParametros SET dataObrigatoriedade1 = @dataObrigatoriedade1, dataObrigatoriedade2 = @dataObrigatoriedade2, " &
                        "dataObrigatoriedade3 = @dataObrigatoriedade3, dataObrigatoriedade4 = @dataObrigatoriedade4, grupo = @grupo, possuiLiquido = @possuiLiquido, " &
                        "dataImportacao = @dataImportacao, possuiAlteracaoData = @possuiAlteracaoData, dataAlteracao = @dataAlteracao, " &
                        "geraPeriodoAquisitivoInicial = @geraPeriodoAquisitivoInicial, geraPeriodoAquisitivoFinal = @geraPeriodoAquisitivoFinal WHERE tpAmb = @tpAmb"
                    Dim parametros As New DynamicParameters(valor)
                    parametros.Add("tpAmb", [Shared].TipoAmbiente)
                    Return db.Execute(sql, parametros) > 0
                End Using
            Catch ex As Exception
                MsgBox(ex.ToString)
                Return False
            End Try
        End Function

    End Class

End Namespace
