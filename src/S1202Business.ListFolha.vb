' Builds the list of S1202Mapping rows for the period, choosing which lookups to run from
' ParcelaUnica13, the two closing-type flags, geraApenas13Salario and Mes, and appending their
' results in call order.
Partial Public Class S1202Business

    Public Function ListFolha() As List(Of S1202Mapping)
        Try
            Dim work As New List(Of S1202Mapping)

            If ParcelaUnica13 = False Then
                ' The type-21 flag wins over type-20; either returns only that lookup's rows and
                ' skips the monthly and annual lookups.
                If geraTipoCalculoFechamento21 = True Then
                    Dim result = BuscaCalculoAnualTipoCalculo21()
                    work.AddRange(result)
                    Return work

                ElseIf geraTipoCalculoFechamento20 = True Then
                    Dim result = BuscaCalculoAnualTipoCalculo20()
                    work.AddRange(result)
                    Return work

                ElseIf geraApenas13Salario = False Then
                    ' Monthly rows come first; annual rows are added only when Mes is 12.
                    Dim resultMensal = BuscaCalculoMensal()
                    work.AddRange(resultMensal)
                    If Mes = 12 Then
                        Dim resultAnual = BuscaCalculoAnual()
                        work.AddRange(resultAnual)
                    End If
                ElseIf Mes = 12 Then
                    ' When geraApenas13Salario is True and Mes is not 12, the list stays empty.
                    Dim resultAnual = BuscaCalculoAnual()
                    work.AddRange(resultAnual)
                End If

            Else

                ' Closing-type flags are ignored here, and month 12 uses
                ' BuscaCalculoAnualParcelaUnica.
                If geraApenas13Salario = False Then
                    Dim resultMensal = BuscaCalculoMensal()
                    work.AddRange(resultMensal)
                    If Mes = 12 Then
                        Dim resultAnual = BuscaCalculoAnualParcelaUnica()
                        work.AddRange(resultAnual)
                    End If
                Else
                    If Mes = 12 Then
                        Dim resultAnual = BuscaCalculoAnualParcelaUnica()
                        work.AddRange(resultAnual)
                    End If
                End If

            End If

            Return work

        Catch ex As Exception
            ' Callers can get Nothing instead of a list.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

End Class
