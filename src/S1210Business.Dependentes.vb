' Reads payroll and eSocial tables and turns the rows into values for S1210 records: a revenue
' code, dependant deductions, alimony amounts and health plan amounts. Every reader except
' BuscaCodigoReceitaLiquidoDependete filters on [Shared].Ano and [Shared].Mes, so those must be
' set before any of them runs. ListarDependente loads the dependant deductions for the period.
' BuscaDependentes takes a list of that same type, keeps one entry per dependant of a given worker
' CPF and stamps each with a tpRend chosen from the month's calculation type. On failure the
' revenue code method returns an empty string, the alimony and health plan readers return Nothing,
' and the rest rethrow to the caller.
Imports System.Data.SqlClient
Imports BraleLio.mygeneration
Imports System.ServiceModel
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Xml.Linq
Imports BraleLio.ContribuicaoSindical
Imports System.Xml.XPath
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates

Partial Public Class S1210Business

#Region "Metodos"

#Region "Get"

    ''' <summary>
    ''' codigo picks the branch. Cases 2, 3 and 5 return fixed codes without touching the database.
    ''' Cases 1 and 4 look up the worker category for the event and demonstrative id, then map it to
    ''' one of two codes. For example, codigo 4 with category 721 returns "058806", and category 103
    ''' returns "056107". A null codigo matches no numbered case and reaches Case Else.
    ''' </summary>
    Public Function BuscaCodigoReceitaLiquidoDependete(codigo As Integer?, idEsocial As String, ideDmDev As String) As String
        Try
            ' The Using block closes the connection on every exit, including the Return statements
            ' inside the Select.
            Using cn = New Connection().bancoESocial


                ' Starts at 0, which matches no category in either list, so a missing row falls
                ' through to the empty result.
                Dim categTrabalhador As Integer
                Select Case codigo
                    Case 1 'regime geral
                        Dim sql = "SELECT DISTINCT codCateg from S1200Dmdev where idEsocial = @idEsocial and ideDmDev = @ideDmDev"
                        ' The DISTINCT lets several rows with the same category count as one. Two
                        ' different categories for the same event and demonstrative id make
                        ' SingleOrDefault throw, and the catch turns that into an empty string.
                        categTrabalhador = cn.Query(Of Integer)(sql, New With {idEsocial, ideDmDev}).SingleOrDefault
                        ' A category in neither list leaves the Select without a Return, so the
                        ' function returns an empty string after the Select. A missing row reads
                        ' as 0 and ends the same way.
                        If categTrabalhador = 201 Or categTrabalhador = 202 Or categTrabalhador = 304 Or
                            categTrabalhador = 305 Or categTrabalhador = 308 Or categTrabalhador = 401 Or
                            categTrabalhador = 410 Or categTrabalhador = 721 Or categTrabalhador = 722 Or
                            categTrabalhador = 723 Or categTrabalhador = 734 Or categTrabalhador = 738 Or
                            categTrabalhador = 761 Or categTrabalhador = 771 Or categTrabalhador = 901 Or categTrabalhador = 902 Then
                            Return "058806"
                        ElseIf categTrabalhador = 101 Or categTrabalhador = 102 Or categTrabalhador = 103 Or
                            categTrabalhador = 104 Or categTrabalhador = 105 Or categTrabalhador = 106 Or
                            categTrabalhador = 107 Or categTrabalhador = 108 Or categTrabalhador = 111 Or
                            categTrabalhador = 301 Or categTrabalhador = 302 Or categTrabalhador = 303 Or
                            categTrabalhador = 306 Or categTrabalhador = 307 Or categTrabalhador = 309 Or
                            categTrabalhador = 310 Or categTrabalhador = 312 Or categTrabalhador = 701 Then
                            Return "056107"
                        End If
                    Case 2 'regime Mensalista
                        Return "056107"
                    Case 3 'regime Avulso
                        Return "058806"
                    Case 4 'Contratado
                        ' Reads from S1202DmDev instead of S1200Dmdev, but the category lists
                        ' below match those of case 1. A change to either mapping has to be made
                        ' in both places.
                        Dim sql = "SELECT distinct codCateg FROM S1202DmDev where idEsocial = @idEsocial and ideDmDev = @ideDmDev"
                        categTrabalhador = cn.Query(Of Integer)(sql, New With {idEsocial, ideDmDev}).SingleOrDefault
                        If categTrabalhador = 201 Or categTrabalhador = 202 Or
                        categTrabalhador = 304 Or categTrabalhador = 305 Or
                        categTrabalhador = 308 Or categTrabalhador = 401 Or
                        categTrabalhador = 410 Or categTrabalhador = 721 Or
                        categTrabalhador = 722 Or categTrabalhador = 723 Or
                        categTrabalhador = 734 Or categTrabalhador = 738 Or
                        categTrabalhador = 761 Or categTrabalhador = 771 Or
                        categTrabalhador = 901 Or categTrabalhador = 902 Then
                            Return "058806"
                        ElseIf categTrabalhador = 101 Or categTrabalhador = 102 Or
                        categTrabalhador = 103 Or categTrabalhador = 104 Or
                        categTrabalhador = 105 Or categTrabalhador = 106 Or
                        categTrabalhador = 107 Or categTrabalhador = 108 Or
                        categTrabalhador = 111 Or categTrabalhador = 301 Or
                        categTrabalhador = 302 Or categTrabalhador = 303 Or
                        categTrabalhador = 306 Or categTrabalhador = 307 Or
                        categTrabalhador = 309 Or categTrabalhador = 310 Or
                        categTrabalhador = 312 Or categTrabalhador = 701 Then
                            Return "056107"
                        End If
                    Case 5
                        Return "353301"
                    Case Else
                        Return ""
                End Select
            End Using
        Catch ex As Exception
            ' Any failure, whether a duplicate category or a connection error, gives the same
            ' empty string as an unmatched category, so callers cannot tell the two apart.
            Return ""
        End Try
        ' Reached only when case 1 or case 4 finds a category in neither list.
        Return ""

    End Function

    ''' <summary>
    ''' Returns one deduction entry per distinct dependant CPF of the worker given by cpf. An empty
    ''' listaDependente, or no rows for that CPF, gives an empty list. A missing or ambiguous
    ''' movement for the month throws instead.
    ''' </summary>
    Public Function BuscaDependentes(listaDependente As List(Of S1210Dependente), cpf As String, listaMovimento As List(Of BuscaMovimento), ideDmDev As String) As List(Of S1210DedDepen)
        Try
            Dim listaReturn As New List(Of S1210DedDepen)

            ' Only the text before the first hyphen is used as the month key. If ideDmDev has no
            ' hyphen, the whole string is used.
            Dim mes = ideDmDev.Split("-").ToList
            Dim ideDmDevMes = mes(0).ToString()

            ' Any of these makes this line throw: no entry for the month, two entries, or a null
            ' idTipoCalculo. Each case lands in the catch and is passed on to the caller, never
            ' a partial list.
            Dim idTipoCalculo As Integer = listaMovimento.Where(Function(l) l.Mes = ideDmDevMes).SingleOrDefault.idTipoCalculo.Value

            ' Grouping by cpfDep and taking First keeps only the first row per dependant. If
            ' ListarDependente returns the same dependant twice, for example once per IdMovimento,
            ' only the first row's VlrDeducao reaches the output.
            For Each dependete As S1210Dependente In listaDependente.Where(Function(x) x.Cpf = cpf).GroupBy(Function(x) x.cpfDep).Select(Function(g) g.First()).ToList
                Dim dedDep As New S1210DedDepen
                dedDep.cpfDep = dependete.cpfDep
                dedDep.vlrDedDep = dependete.VlrDeducao

                ' idTipoCalculo is read once before the loop, so every dependant of the worker
                ' gets the same tpRend. Values 20, 21 and 22 give 12, 40 gives 13, and anything
                ' else, such as 10 or 30, gives 11.
                If idTipoCalculo = 20 Or idTipoCalculo = 21 Or idTipoCalculo = 22 Then
                    dedDep.tpRend = 12
                ElseIf idTipoCalculo = 40 Then
                    dedDep.tpRend = 13
                Else
                    dedDep.tpRend = 11
                End If

                listaReturn.Add(dedDep)
            Next

            Return listaReturn

        Catch ex As Exception
            ' A bare Throw passes the original exception on with its stack trace.
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads every dependant with an IR deduction for [Shared].Ano and [Shared].Mes. cpf is the
    ''' worker's CPF from AFPAI09 and cpfDep is the dependant's CPF from AFPAI08, both matched on
    ''' CODEMP, CODFIRMA and CHAPA. Because the WHERE tests BasesItemIR.QtdDependente, rows with no
    ''' BasesItemIR match are dropped despite the LEFT JOIN.
    ''' </summary>
    Public Function ListarDependente() As List(Of S1210Dependente)
        Try
            Using cn = New Connection().banco

                Dim sql As String
                sql = "SELECT DISTINCT AFPAI09.cpf, AFPAI08.cpf as cpfDep, cast(BasesItemIRDependente.VlrDeducao as DECIMAL(18,2)) as VlrDeducao, BasesItemIR.IdMovimento " &
                "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA INNER JOIN AFPAI08 ON AFPAI07.CODEMP = AFPAI08.CODEMP AND AFPAI07.CODFIRMA = AFPAI08.CODFIRMA AND AFPAI07.CHAPA = AFPAI08.CHAPA " &
                "AND AFPAI07.ANO = AFPAI08.ANO AND AFPAI07.mes = AFPAI08.mes LEFT JOIN BasesItemIR ON BasesItemIR.CodEmp = AFPAI07.CODEMP AND BasesItemIR.Codfirma = AFPAI07.Codfirma AND BasesItemIR.Chapa = AFPAI07.Chapa AND BasesItemIR.ANO = AFPAI07.ANO " &
                "AND BasesItemIR.mes = AFPAI07.mes INNER JOIN BasesItemIRDependente On BasesItemIR.ID = BasesItemIRDependente.IdBasesItemIR AND BasesItemIRDependente.IdApai08 = AFPAI08.ID " &
                "WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes AND BasesItemIR.QtdDependente > 0"

                ' The DISTINCT includes IdMovimento, so one dependant can appear once per
                ' movement. BuscaDependentes later collapses these to one entry.
                Return cn.Query(Of S1210Dependente)(sql, New With {.ano = [Shared].Ano, .mes = [Shared].Mes}).ToList
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the single DEDIRDEP value from AFPAI01 for the shared year and month. It takes no
    ''' inputs and does not depend on the dependant lists.
    ''' </summary>
    Public Function BuscaValorDescontoDependentes() As Decimal
        Try
            Using cn = New Connection().banco
                Dim sql As String
                sql = "SELECT DEDIRDEP as valor FROM AFPAI01 WHERE ano = @ano and mes = @mes"

                ' No row gives 0. More than one row for the year and month throws, and the catch
                ' passes the failure on to the caller.
                Return cn.Query(Of Decimal)(sql, New With {.ano = [Shared].Ano, .mes = [Shared].Mes}).SingleOrDefault
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs three queries of the same shape that differ only in the value table and the calculation
    ''' type group: AFPAI12 with 10, 11, 12 and 40, AFPAI16 with 20, 21 and 22, and AFPAI20 with 30
    ''' and 31. Each movement row has one IDTipoCalculo, so it can match only one of the three
    ''' queries. The results are concatenated in that order.
    ''' </summary>
    Public Function BuscarValoresReferentesPensaoAlimenticia() As List(Of S1210PensaoAlimenticiaValores)
        Try
            Using cn = New Connection().banco
                Dim lista As New List(Of S1210PensaoAlimenticiaValores)

                Dim sql As String
                ' One parameter object serves all three queries, so they always cover the same
                ' year and month.
                Dim parametros = New With {.ano = [Shared].Ano, .mes = [Shared].Mes}

                ' The INNER JOIN to Movimento on AFPAI12 columns and the CodigoDependente filter
                ' drop rows the LEFT JOINs would keep. Movimento must match both AFPAI12.Movto and
                ' AFWAI07.Movto, so the value and the dependant link come from the same movement.
                ' Entries equal in worker, dependant, calculation type and value are all kept.
                sql = "SELECT AFPAI09.CPF AS cpfFuncionario, AFPAI08.cpf AS cpfDependente, Movimento.idTipocalculo, CAST(AFPAI12.VALVENDES as DECIMAL(18,2)) as valor " &
                "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI08 ON AFPAI07.CODEMP = AFPAI08.CODEMP " &
                "AND AFPAI07.CODFIRMA = AFPAI08.CODFIRMA AND AFPAI07.ANO = AFPAI08.ANO AND AFPAI07.MES = AFPAI08.MES AND AFPAI07.CHAPA = AFPAI08.CHAPA INNER JOIN AFWAI07 ON AFPAI07.CODEMP = AFWAI07.CODEMP " &
                "AND AFPAI07.CODFIRMA = AFWAI07.CODFIRMA AND AFPAI07.ANO = AFWAI07.ANO AND AFPAI07.MES = AFWAI07.MES AND AFPAI07.CHAPA = AFWAI07.CHAPA AND AFPAI08.CODIGO = AFWAI07.CodigoDependente LEFT JOIN AFPAI12 " &
                "ON AFWAI07.CODEMP = AFPAI12.CODEMP AND AFWAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFWAI07.ANO = AFPAI12.ANO AND AFWAI07.MES = AFPAI12.MES AND AFWAI07.CHAPA = AFPAI12.CHAPA AND AFWAI07.CODVENDES = AFPAI12.CODVENDES " &
                "INNER JOIN Movimento ON Movimento.CodEmp = AFPAI12.CODEMP AND Movimento.CodFirma = AFPAI12.CodFirma AND Movimento.Ano = AFPAI12.ANO AND Movimento.Mes = AFPAI12.MES AND Movimento.Movto = AFPAI12.Movto AND AFWAI07.Movto = Movimento.Movto AND Movimento.IDTipoCalculo IN(10,11,12,40) " &
                "WHERE AFPAI07.ANO = @ano AND AFPAI07.MES = @mes AND ISNULL( AFWAI07.CodigoDependente, '') <> ''"
                ' ToList runs the query right away, so its rows are already in lista before the
                ' SQL text is replaced.
                Dim aux1 = cn.Query(Of S1210PensaoAlimenticiaValores)(sql, parametros).ToList
                lista.AddRange(aux1)

                ' Same joins and filters as the first query, but values come from AFPAI16 and only
                ' types 20, 21 and 22 are kept.
                sql = "SELECT AFPAI09.CPF AS cpfFuncionario, AFPAI08.cpf AS cpfDependente, Movimento.idTipocalculo, CAST(AFPAI16.VALVENDES as DECIMAL(18,2)) as valor " &
                "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI08 ON AFPAI07.CODEMP = AFPAI08.CODEMP " &
                "AND AFPAI07.CODFIRMA = AFPAI08.CODFIRMA AND AFPAI07.ANO = AFPAI08.ANO AND AFPAI07.MES = AFPAI08.MES AND AFPAI07.CHAPA = AFPAI08.CHAPA INNER JOIN AFWAI07 ON AFPAI07.CODEMP = AFWAI07.CODEMP " &
                "AND AFPAI07.CODFIRMA = AFWAI07.CODFIRMA AND AFPAI07.ANO = AFWAI07.ANO AND AFPAI07.MES = AFWAI07.MES AND AFPAI07.CHAPA = AFWAI07.CHAPA AND AFPAI08.CODIGO = AFWAI07.CodigoDependente LEFT JOIN AFPAI16 " &
                "ON AFWAI07.CODEMP = AFPAI16.CODEMP AND AFWAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFWAI07.ANO = AFPAI16.ANO AND AFWAI07.MES = AFPAI16.MES AND AFWAI07.CHAPA = AFPAI16.CHAPA AND AFWAI07.CODVENDES = AFPAI16.CODVENDES " &
                "INNER JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CodFirma AND Movimento.Ano = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.Movto = AFPAI16.Movto AND AFWAI07.Movto = Movimento.Movto AND Movimento.IDTipoCalculo IN(20,21,22) " &
                "WHERE AFPAI07.ANO = @ano AND AFPAI07.MES = @mes AND ISNULL( AFWAI07.CodigoDependente, '') <> ''"
                Dim aux2 = cn.Query(Of S1210PensaoAlimenticiaValores)(sql, parametros).ToList
                lista.AddRange(aux2)

                ' Same joins and filters again, with values from AFPAI20 and types 30 and 31.
                sql = "SELECT AFPAI09.CPF AS cpfFuncionario, AFPAI08.cpf AS cpfDependente, Movimento.idTipocalculo, CAST(AFPAI20.VALVENDES as DECIMAL(18,2)) as valor " &
                "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI08 ON AFPAI07.CODEMP = AFPAI08.CODEMP " &
                "AND AFPAI07.CODFIRMA = AFPAI08.CODFIRMA AND AFPAI07.ANO = AFPAI08.ANO AND AFPAI07.MES = AFPAI08.MES AND AFPAI07.CHAPA = AFPAI08.CHAPA INNER JOIN AFWAI07 ON AFPAI07.CODEMP = AFWAI07.CODEMP " &
                "AND AFPAI07.CODFIRMA = AFWAI07.CODFIRMA AND AFPAI07.ANO = AFWAI07.ANO AND AFPAI07.MES = AFWAI07.MES AND AFPAI07.CHAPA = AFWAI07.CHAPA AND AFPAI08.CODIGO = AFWAI07.CodigoDependente LEFT JOIN AFPAI20 " &
                "ON AFWAI07.CODEMP = AFPAI20.CODEMP AND AFWAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFWAI07.ANO = AFPAI20.ANO AND AFWAI07.MES = AFPAI20.MES AND AFWAI07.CHAPA = AFPAI20.CHAPA AND AFWAI07.CODVENDES = AFPAI20.CODVENDES " &
                "INNER JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CodFirma AND Movimento.Ano = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.Movto = AFPAI20.Movto AND AFWAI07.Movto = Movimento.Movto AND Movimento.IDTipoCalculo IN(30,31) " &
                "WHERE AFPAI07.ANO = @ano AND AFPAI07.MES = @mes AND ISNULL( AFWAI07.CodigoDependente, '') <> ''"

                Dim aux3 = cn.Query(Of S1210PensaoAlimenticiaValores)(sql, parametros).ToList
                lista.AddRange(aux3)

                Return lista

            End Using
        Catch ex As Exception
            ' A failure in any of the three queries discards the rows already gathered. Callers
            ' get Nothing, not an empty list, and must check for it.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pairs each worker CPF with the health plan operators set up for the worker's company and
    ''' firm in TbDirfPlanoSaude. A value joins only when its CODVENDES equals the operator's Item
    ''' and its movement's calculation type belongs to the group tied to that value table.
    ''' </summary>
    Public Function BuscaValorRefenteAPlanoDeSaude() As List(Of S1210PlanoSaude)
        Try
            Using cn = New Connection().banco
                Dim sql As String
                ' At most one of the three ISNULL terms is non-zero per row, because the
                ' IdTipoCalculo groups are disjoint. For 120.50 in AFPAI12 and nothing in AFPAI16
                ' or AFPAI20, vlrSaudeTit is 120.50. The WHERE drops rows with no positive value.
                ' Equal amounts from different movements for the same CPF and operator stay
                ' separate rows.
                sql =
                "SELECT AFPAI09.CPF, TbDirfPlanoSaude.CNPJ AS cnpjOper, TbDirfPlanoSaude.RegistroANS as regANS, " &
                "CAST(ISNULL(AFPAI12.VALVENDES, 0) + ISNULL(AFPAI16.VALVENDES, 0) + ISNULL(AFPAI20.VALVENDES, 0) as DECIMAL(14,2)) AS vlrSaudeTit " &
                "FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA " &
                "LEFT JOIN Movimento ON AFPAI07.CodEmp = Movimento.CodEmp AND AFPAI07.CODFIRMA = Movimento.CODFIRMA AND AFPAI07.ANO = Movimento.ANO AND AFPAI07.MES = Movimento.Mes " &
                "LEFT JOIN TbDirfPlanoSaude ON AFPAI07.CODEMP = TbDirfPlanoSaude.CodEmp AND AFPAI07.CODFIRMA = TbDirfPlanoSaude.CODFIRMA " &
                "LEFT JOIN AFPAI12 ON Movimento.CodEmp = AFPAI12.CODEMP AND Movimento.CodFirma = AFPAI12.CodFirma AND Movimento.Ano = AFPAI12.Ano AND Movimento.Mes = AFPAI12.mes AND AFPAI07.CHAPA = AFPAI12.CHAPA " &
                "AND Movimento.Movto = AFPAI12.Movto AND Movimento.IDTipoCalculo IN(10, 11, 12, 40) AND TbDirfPlanoSaude.Item = AFPAI12.CODVENDES " &
                "LEFT JOIN AFPAI16 ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CodFirma AND Movimento.Ano = AFPAI16.Ano AND Movimento.Mes = AFPAI16.mes AND AFPAI07.CHAPA = AFPAI16.CHAPA " &
                "AND Movimento.Movto = AFPAI16.Movto AND Movimento.IDTipoCalculo IN (20, 21, 22) AND TbDirfPlanoSaude.Item = AFPAI16.CODVENDES " &
                "LEFT JOIN AFPAI20 ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CodFirma AND Movimento.Ano = AFPAI20.Ano AND Movimento.Mes = AFPAI20.mes AND AFPAI07.CHAPA = AFPAI20.CHAPA " &
                "AND Movimento.Movto = AFPAI20.Movto AND Movimento.IDTipoCalculo IN (30, 31) AND TbDirfPlanoSaude.Item = AFPAI20.CODVENDES " &
                "WHERE AFPAI07.ANO = @ano AND AFPAI07.MES = @mes AND ( AFPAI12.VALVENDES > 0 OR AFPAI16.VALVENDES > 0 OR AFPAI20.VALVENDES > 0)"

                ' Only rows whose year and month in AFPAI07 equal [Shared].Ano and [Shared].Mes
                ' are returned.
                Return cn.Query(Of S1210PlanoSaude)(sql, New With {.ano = [Shared].Ano, .mes = [Shared].Mes}).ToList
            End Using
        Catch ex As Exception
            ' Any failure, including a bad connection, returns Nothing rather than an empty list,
            ' so callers must test for Nothing.
            Return Nothing
        End Try
    End Function
#End Region

#End Region
End Class
