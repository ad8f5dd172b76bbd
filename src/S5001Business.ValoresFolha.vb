' Returns one payroll amount for a worker in the company, firm, year and month held in [Shared],
' picking the table and column from ind13, tpValor and rescisao. A non-empty matricula reads
' Valores or Valores_13 by chapa. An empty one finds the worker by cpf through AFPAI09A and reads
' CalculoAutonomo. Each query runs through Dapper on a connection from Connection and is reduced
' with SingleOrDefault, so a missing row gives 0; unhandled code combinations and caught errors
' also give 0.
Imports System.Data.SqlClient
Imports Dapper


Partial Public Class S5001Business        


    ''' <summary>
    ''' [Shared].Empresa, Firma, Ano and Mes must already hold the wanted period, since every query
    ''' binds them. A result of 0 can mean a stored zero, no matching row, a code combination no
    ''' branch handles, or an error caught below, and callers cannot tell these apart.
    ''' </summary>
    Public Function ValoresFolha(cpf As String, matricula As String, ind13 As Integer?, tpValor As Integer?, rescisao As String) As Decimal
        Dim valores As Decimal
        Try
            ' The connection is disposed when any Return inside leaves the block, and also when an
            ' exception leaves it on its way to the Catch below.
            Using banco As SqlConnection = New Connection().banco
                If Not String.IsNullOrEmpty(matricula) Then
                    ' Only the text before the first hyphen is used as chapa: "1234-5" gives
                    ' "1234", and a matricula with no hyphen is used whole.
                    Dim vetor() As String = matricula.Split("-"c)
                    Dim chapa As String = vetor(0)
                    ' ind13 is nullable, so when it is Nothing neither this test nor either ElseIf
                    ' evaluates to True. No branch runs and control reaches the final Return 0.
                    If ind13 = 0 Then
                        Select Case tpValor
                            ' Every code from 11 to 19 returns the same figure: BASEPREV minus
                            ' vrSalMat, each NULL counted as 0.00. For example, BASEPREV 3000.00
                            ' and vrSalMat 500.00 give 2500.00, and a NULL BASEPREV with vrSalMat
                            ' 500.00 gives -500.00.
                            Case 11, 12, 13, 14, 15, 16, 17, 18, 19
                                Dim sql = "SELECT  ISNULL( cast( Valores.BASEPREV AS DECIMAL ( 18, 2 ) ), 0.00 ) - ISNULL(cast(Valores.vrSalMat as decimal(18,2)),0.00) FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao"
                                ' SingleOrDefault returns 0 when no row matches the six filters.
                                ' It throws when more than one row matches, and the Catch turns
                                ' that into 0 as well.
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa, .rescisao = rescisao}).SingleOrDefault()
                                Return valores
                            Case 21
                                Dim sql = "SELECT ISNULL(cast(Valores.valor_func as decimal(18,2)),0.00) AS valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa, .rescisao = rescisao}).SingleOrDefault()
                                Return valores
                            Case 31
                                Dim sql = "SELECT ISNULL(cast(Valores.vrSalFam as decimal(18,2)),0.00) AS valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa, .rescisao = rescisao}).SingleOrDefault()
                                Return valores
                            Case 32
                                Dim sql = "SELECT ISNULL(cast(Valores.vrSalMat as decimal(18,2)),0.00) AS valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa, .rescisao = rescisao}).SingleOrDefault()
                                Return valores
                            ' Any other tpValor returns 0 without querying, and so does a tpValor
                            ' of Nothing, because its comparison with each Case is never True.
                            Case Else
                                Return 0
                        End Select

                    ElseIf ind13 = 1 And rescisao = "não" Then

                        ' This branch reads Valores_13, and none of its queries filters on
                        ' rescisao. The value "não" only selects the branch and is not passed to
                        ' the database.
                        Select Case tpValor
                            Case 11, 12, 13, 14, 15, 16, 17, 18, 19
                                ' Same subtraction and NULL handling as the Valores query for
                                ' codes 11 to 19, but taken from the Valores_13 columns.
                                Dim sql = "SELECT  ISNULL( cast(Valores_13.BASEPREV AS DECIMAL ( 18, 2 ) ), 0.00 ) - ISNULL(cast(Valores_13.vrSalMat as decimal(18,2)),0.00) FROM Valores_13 where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa}).SingleOrDefault()
                                Return valores
                            Case 21
                                Dim sql = "SELECT ISNULL(cast(Valores_13.valor_func as decimal(18,2)),0.00) AS valorFolha FROM Valores_13 where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa}).SingleOrDefault()
                                Return valores
                            Case 31
                                Dim sql = "SELECT ISNULL(cast(Valores_13.vrSalFam as decimal(18,2)),0.00) AS valorFolha FROM Valores_13 where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa}).SingleOrDefault()
                                Return valores
                            Case 32
                                Dim sql = "SELECT ISNULL(cast(Valores_13.vrSalMat as decimal(18,2)),0.00) AS valorFolha FROM Valores_13 where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa}).SingleOrDefault()
                                Return valores
                            Case Else
                                Return 0
                        End Select
                    ElseIf ind13 = 1 And rescisao = "sim" Then

                        ' With rescisao "sim" the data comes from Valores again, restricted to
                        ' rows whose rescisao column equals "sim". Codes 11 to 19 use BASEPREV13
                        ' and code 21 uses valor_func13, while codes 31 and 32 read the same
                        ' vrSalFam and vrSalMat columns as the ind13 = 0 branch.
                        Select Case tpValor
                            Case 11, 12, 13, 14, 15, 16, 17, 18, 19
                                Dim sql = "SELECT  ISNULL( cast( Valores.BASEPREV13 AS DECIMAL ( 18, 2 ) ), 0.00 ) - ISNULL(cast(Valores.vrSalMat as decimal(18,2)),0.00) FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa, .rescisao = rescisao}).SingleOrDefault()
                                Return valores
                            Case 21
                                Dim sql = "SELECT ISNULL(cast(Valores.valor_func13 as decimal(18,2)),0.00) AS valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa, .rescisao = rescisao}).SingleOrDefault()
                                Return valores
                            Case 31
                                Dim sql = "SELECT ISNULL(cast(Valores.vrSalFam as decimal(18,2)),0.00) AS valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa, .rescisao = rescisao}).SingleOrDefault()
                                Return valores
                            Case 32
                                Dim sql = "SELECT ISNULL(cast(Valores.vrSalMat as decimal(18,2)),0.00) AS valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao"
                                valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = chapa, .rescisao = rescisao}).SingleOrDefault()
                                Return valores
                            Case Else
                                Return 0
                        End Select
                    End If
                Else
                    ' When matricula is empty or Nothing, the worker is matched on cpf instead of
                    ' chapa, and ind13 and rescisao are ignored. Only tpValor 11 and 21 are
                    ' handled, selecting CalculoAutonomo rows with codvendes 2000 and 2001
                    ' respectively.
                    Select Case tpValor
                        Case 11
                            ' The WHERE conditions on CalculoAutonomo and AFPAI09A drop rows where
                            ' either join finds nothing, so these LEFT JOINs act as inner joins.
                            ' The query filters by the current company and firm, so only that
                            ' firm's rows for the month are read.
                            Dim sql = "SELECT Cast(CalculoAutonomo.valor as decimal(18,2)) FROM AFPAI07A LEFT JOIN AFPAI09A ON AFPAI09A.CODEMP = AFPAI07A.CODEMP and AFPAI09A.CODFIRMA = AFPAI07A.CODFIRMA and AFPAI09A.CHAPA = AFPAI07A.CHAPA LEFT JOIN CalculoAutonomo on CalculoAutonomo.CodEmp = AFPAI07A.CODEMP and CalculoAutonomo.Codfirma = AFPAI07A.CODFIRMA and CalculoAutonomo.Ano = AFPAI07A.ano and CalculoAutonomo.mes = AFPAI07A.mes and CalculoAutonomo.CodAut = AFPAI07A.CHAPA WHERE CalculoAutonomo.CodEmp = @empresa and CalculoAutonomo.Codfirma = @firma and CalculoAutonomo.ano = @ano and CalculoAutonomo.mes = @mes and CalculoAutonomo.codvendes = 2000 and AFPAI09A.cpf = @cpf "
                            ' No joined row for the cpf and month gives 0. More than one makes
                            ' SingleOrDefault throw, which also ends in the Catch's 0.
                            valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .cpf = cpf}).SingleOrDefault()
                            Return valores
                        Case 21
                            ' Identical to the code 11 query except that it filters on codvendes
                            ' 2001.
                            Dim sql = "SELECT Cast(CalculoAutonomo.valor as decimal(18,2)) FROM AFPAI07A LEFT JOIN AFPAI09A ON AFPAI09A.CODEMP = AFPAI07A.CODEMP and AFPAI09A.CODFIRMA = AFPAI07A.CODFIRMA and AFPAI09A.CHAPA = AFPAI07A.CHAPA LEFT JOIN CalculoAutonomo on CalculoAutonomo.CodEmp = AFPAI07A.CODEMP and CalculoAutonomo.Codfirma = AFPAI07A.CODFIRMA and CalculoAutonomo.Ano = AFPAI07A.ano and CalculoAutonomo.mes = AFPAI07A.mes and CalculoAutonomo.CodAut = AFPAI07A.CHAPA WHERE CalculoAutonomo.CodEmp = @empresa and CalculoAutonomo.Codfirma = @firma and CalculoAutonomo.ano = @ano and CalculoAutonomo.mes = @mes and CalculoAutonomo.codvendes = 2001 and AFPAI09A.cpf = @cpf "
                            valores = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .cpf = cpf}).SingleOrDefault()
                            Return valores
                        Case Else
                            Return 0
                    End Select
                End If
            End Using
        Catch ex As Exception
            ' The full exception text is shown in a modal message box, which blocks until the user
            ' dismisses it. The method then returns 0, the same value as a real zero amount.
            MsgBox(ex.ToString())
            Return 0
        End Try

        ' Reached only with a non-empty matricula whose ind13 and rescisao fit no branch. Examples
        ' are ind13 = 2, ind13 of Nothing, or ind13 = 1 with a rescisao other than "não" or "sim".
        Return 0
    End Function

End Class
