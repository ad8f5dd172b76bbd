' Loads S1000 employer-information records as lists of S1000Mapping for the reference month held
' in Shared. ListESocialv2_5 reads rows already stored in the eSocial database. ListFolhav2_5
' assembles the same columns from payroll tables and left-joins the latest stored S1000 row for
' the same CNPJ and month. Both read Shared.Ano and Shared.Mes, so those must be set before either
' is called. Both query through Dapper and, on any exception, show a message box and return
' Nothing, which callers must tell apart from an empty list.
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Dapper
Imports BraleLio.Model.Domain

Partial Public Class S1000Business

    ''' <summary>
    ''' Returns the latest stored S1000 row for each CNPJ whose iniValid equals the Shared reference
    ''' month, newest dataHora first.
    ''' </summary>
    Public Function ListESocialv2_5() As List(Of S1000Mapping)
        Try
            ' The Using block disposes the connection on both the return and the exception path.
            Using connection As SqlConnection = New Connection().bancoESocial

                ' Builds the "year-month" key that iniValid is compared with; a Mes of "3" becomes
                ' "03", while a two-digit month is left unchanged.
                Dim dataRef As String = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0"c)
                ' The inner query groups by cnpj and iniValid within the current environment
                ' (tpAmb) and takes MAX(dataHora). Joining back on all three columns keeps only
                ' the newest row per key, so superseded submissions are dropped; two rows with the
                ' same newest dataHora would both come back.
                Dim sql As String = "SELECT " & _
                                    "S.CNPJ, " & _
                                    "S.iniValid, " & _
                                    "s.classTrib, " & _
                                    "s.natJurid, " & _
                                    "s.indCoop, " & _
                                    "s.indConstr, " & _
                                    "s.indDesFolha, " & _
                                    "s.indOptRegEletron, " & _
                                    "s.indEntEd, " & _
                                    "s.indEtt, " & _
                                    "s.nrRegEtt, " & _
                                    "s.nmCtt, " & _
                                    "s.cpfCtt, " & _
                                    "s.email, " & _
                                    "s.foneFixo, " & _
                                    "s.foneCel, " & _
                                    "s.nrSiafi, " & _
                                    "s.ideEFR, " & _
                                    "s.cnpjEFR, " & _
                                    "s.nmEnte, " & _
                                    "s.uf, " & _
                                    "s.codMunic, " & _
                                    "s.indRPPS, " & _
                                    "s.subteto, " & _
                                    "s.vrSubteto, " & _
                                    "s.indSitPJ, " & _
                                    "S.protocolo, " & _
                                    "S.retornoProcessamento, " & _
                                    "S.idTipoRetorno, " & _
                                    "S.IdESocial, " & _
                                    "S.dataHora, " & _
                                    "S.numeroRecibo, " & _
                                    "s.idOperacao " & _
                                    "FROM " & _
                                    "S1000 S " & _
                                    "INNER JOIN( " & _
                                    "SELECT cnpj, " & _
                                    "iniValid, " & _
                                    "MAX (dataHora) AS dataHora " & _
                                    "FROM S1000 WHERE tpAmb = @tpAmb " & _
                                    "GROUP BY " & _
                                    "cnpj, " & _
                                    "iniValid " & _
                                    ") AS TB ON TB.cnpj = S.CNPJ " & _
                                    "AND TB.iniValid = S.iniValid " & _
                                    "AND TB.dataHora = S.dataHora " & _
                                    "WHERE s.iniValid = @dataRef ORDER BY S.dataHora DESC"

                ' Property names must match the @tpAmb and @dataRef markers, because Dapper binds
                ' anonymous-object members by name.
                Dim parameters = New With {
                    .tpAmb = [Shared].TipoAmbiente,
                    .dataRef = dataRef
                }

                ' The fourth argument sets buffered to True, so every row is read before the
                ' connection is disposed. Columns map to S1000Mapping properties by name. No match
                ' gives an empty list, not Nothing.
                Dim result As List(Of S1000Mapping) = connection.Query(Of S1000Mapping)(sql, parameters, , True).ToList()

                Return result

            End Using
        Catch ex As Exception
            ' The message is fixed and the exception detail is discarded.
            MsgBox("Erro ao carregar eventos pendentes!", MsgBoxStyle.Critical)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds S1000 data for the current Empresa, Firma, Ano and Mes from the payroll database,
    ''' padding classTrib to two digits before returning.
    ''' </summary>
    Public Function ListFolhav2_5() As List(Of S1000Mapping)
        Try
            Using connection As SqlConnection = New Connection().banco
                Dim dataRef As String = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0"c)
                ' cnpj is the first AFPAI02.CGC for the company, firm, year and month.
                ' indOptRegEletron is 0 only when ControlePonto equals that exact text, otherwise
                ' 1. Phone fields join area code and number with Concat. The S1000 tables sit in
                ' the database named by Shared.BancoDeDadoESocial. Unlike the eSocial query, this
                ' subquery has no tpAmb filter. The LEFT JOIN keeps every InformacaoEmpregador row
                ' that has a contact; iniValid is null when no S1000 row exists for that CNPJ and
                ' month. The InformacaoEmpregador rows themselves are not filtered by emp or fir.
                Dim sql As String = "SELECT " &
                                    "(" &
                                    "SELECT " &
                                    "TOP 1 AFPAI02.CGC " &
                                    "FROM AFPAI02 " &
                                    "WHERE AFPAI02.CODEMP = @emp " &
                                    "AND AFPAI02.CODFIRMA = @fir " &
                                    "AND AFPAI02.ANO = @ano " &
                                    "AND afpai02.MES = @mes" &
                                    ") AS cnpj," &
                                    "Result.iniValid," &
                                    "InformacaoEmpregador.ClassificacaoTributaria AS classTrib," &
                                    "InformacaoEmpregador.NaturezaJuridica as natJurid," &
                                    "InformacaoEmpregador.Cooperativa AS indCoop," &
                                    "InformacaoEmpregador.Construtora AS indConstr," &
                                    "InformacaoEmpregador.Desoneracao AS indDesFolha," &
                                    "(" &
                                    "SELECT " &
                                    "CASE " &
                                    "WHEN AFPAI02.ControlePonto = '01 - Estabelecimento não adotou sistema de controle de ponto porque em nenhum mês do ano-base possuía mais de 10 trabalhadores celetistas ativos.' THEN " &
                                    "0 " &
                                    "ELSE " &
                                    "1 " &
                                    "END AS ControlePonto " &
                                    "FROM AFPAI02 " &
                                    "WHERE AFPAI02.CODEMP = @emp " &
                                    "AND AFPAI02.CODFIRMA = @fir " &
                                    "AND AFPAI02.ANO = @ano " &
                                    "AND AFPAI02.MES = @mes " &
                                    ") AS indOptRegEletron," &
                                    "InformacaoEmpregador.IndEntEd," &
                                    "InformacaoEmpregador.IndEtt," &
                                    "InformacaoEmpregador.NrRegEtt," &
                                    "ResponsavelInformacoesEletronica.NomeResponsavel as nmCtt," &
                                    "ResponsavelInformacoesEletronica.CPF as cpfCtt," &
                                    "ResponsavelInformacoesEletronica.Email as email," &
                                    "Concat(ResponsavelInformacoesEletronica.DDD,ResponsavelInformacoesEletronica.Telefone) as foneFixo," &
                                    "Concat(ResponsavelInformacoesEletronica.DDDCelular,ResponsavelInformacoesEletronica.Celular) as foneCel," &
                                    "InformacaoEmpregador.SIAFI as nrSiafi," &
                                    "InformacaoEmpregador.ideEFR," &
                                    "InformacaoEmpregador.CNPJEFR," &
                                    "InformacaoEmpregador.NomeEnte as nmEnte," &
                                    "InformacaoEmpregador.UF as uf," &
                                    "InformacaoEmpregador.CodigoMunicipio as codMunic," &
                                    "InformacaoEmpregador.RPPS as indRPPS," &
                                    "InformacaoEmpregador.Subteto as subteto," &
                                    "InformacaoEmpregador.ValorSubteto as vrSubteto " &
                                    "FROM InformacaoEmpregador " &
                                    "INNER JOIN ResponsavelInformacoesEletronica ON " &
                                    "InformacaoEmpregador.Contato = ResponsavelInformacoesEletronica.Codigo " &
                                    "LEFT JOIN (" &
                                    "SELECT " &
                                    "S.CNPJ," &
                                    "S.iniValid," &
                                    "S.dataHora " &
                                    "FROM " & [Shared].BancoDeDadoESocial + ".dbo.S1000 S " &
                                    "INNER JOIN (" &
                                    "SELECT " &
                                    "cnpj," &
                                    "iniValid," &
                                    "MAX (dataHora) AS dataHora " &
                                    "FROM " & [Shared].BancoDeDadoESocial + ".dbo.S1000 " &
                                    "GROUP BY " &
                                    "cnpj," &
                                    "iniValid " &
                                    ") AS TB ON TB.cnpj = S.CNPJ " &
                                    "AND TB.iniValid = S.iniValid " &
                                    "AND TB.dataHora = S.dataHora " &
                                    "AND s.inivalid = @dataRef" &
                                    ") AS Result ON(" &
                                        "SELECT " &
                                        "TOP 1 AFPAI02.CGC " &
                                        "FROM AFPAI02 " &
                                        "WHERE AFPAI02.CODEMP = @emp " &
                                        "AND AFPAI02.CODFIRMA = @fir " &
                                        "AND AFPAI02.ANO = @ano " &
                                        "AND afpai02.MES = @mes" &
                                    ") = Result.cnpj"

                ' emp, fir, ano and mes feed all three AFPAI02 subqueries. dataRef restricts the
                ' joined S1000 rows to the reference month.
                Dim parameters = New With {
                    .emp = [Shared].Empresa,
                    .fir = [Shared].Firma,
                    .ano = [Shared].Ano,
                    .mes = [Shared].Mes,
                    .dataRef = dataRef
                }

                ' The call is buffered as in ListESocialv2_5, so the list is complete before the
                ' loop below edits it.
                Dim result As List(Of S1000Mapping) = connection.Query(Of S1000Mapping)(sql, parameters, , True).ToList()

                ' Edits the mapped objects in place, so the returned list carries the padded
                ' values.
                For Each mapping As S1000Mapping In result
                    ' A null classTrib converts to 0, and the concatenation then yields "0".
                    ' Non-numeric text throws, which sends the whole call to the Catch and returns
                    ' Nothing.
                    Dim value As Integer = Convert.ToInt32(mapping.classTrib)
                    ' Only values 0 through 9 are padded: "5" becomes "05", while "10" stays as it
                    ' is.
                    If value < 10 Then
                        mapping.classTrib = "0" + mapping.classTrib
                    End If
                Next

                Return result
            End Using
        Catch ex As Exception
            ' Unlike the other method, this shows the full exception text, including its stack
            ' trace.
            MsgBox(ex.ToString)
            ' Returns Nothing after the message, so no partial list reaches the caller even if the
            ' error occurred during padding.
            Return Nothing
        End Try
    End Function

End Class
