' Stores and reads S1000 employer records, writing to and reading from the eSocial database and
' reading employer setup from the main database through Dapper. Insert writes a new row whose
' column set depends on the shared VersaoEsocial value. UpdateEventoAceito and
' UpdateEventoProcessado later fill in the protocol and the processing result of that row. The
' list queries pick, for each CNPJ and iniValid pair, the row with the newest dataHora. Every
' method opens its own connection in a Using block, shows any exception in a message box and
' returns False, Nothing or an empty string instead of rethrowing.
Imports BraleLio.Interface
Imports BraleLio.Mapping
Imports DevExpress.XtraEditors
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class S1000Business

    ''' <summary>
    ''' Returns True once the INSERT for the matching version branch has run. IDTipoRetorno,
    ''' TipoAmbiente and VersaoEsocial are concatenated into the SQL text. Every other value is
    ''' bound as a parameter.
    ''' </summary>
    Public Function Insert(s1000 As S1000Mapping, IDTipoRetorno As Integer) As Boolean
        Try

            Using cn = (New Connection).bancoESocial
                ' DynamicParameters built from the mapping exposes its public properties as
                ' parameters. Every @name in the SQL below must therefore match a mapping property
                ' or one of the three values added next.
                Dim parametros As New DynamicParameters(s1000)
                ' The three added parameters fill the usuario, maquina and verProc columns. They
                ' are not taken from the mapping.
                parametros.Add("usuarioBanco", UsuarioBanco)
                parametros.Add("nomeMaquina", Environment.MachineName)
                parametros.Add("versaoAplicativo", VersaoAplicativoEsocial)

                ' S-1.0, S-1.1, S-1.2 and S-1.3 write the same 18 columns. Only 2.5 also writes
                ' processing results, validity end and the contact and public-entity fields.
                If VersaoEsocial = "Versão S-1.0" Then
                    ' These branches take dataHora from the mapping's own value. The 2.5 branch
                    ' stamps the local clock instead.
                    Dim sql As String = "INSERT INTO S1000 " &
                                         "( idESocial, CNPJ, iniValid, classTrib, indCoop, indConstr, indDesFolha, indOptRegEletron, dataHora, usuario, maquina, idTipoRetorno, idOperacao, cnpjEFR, verProc, tpAmb, versaoEsocial, protocolo)" &
                                         " VALUES ( @idESocial, @CNPJ, @iniValid, @classTrib, @indCoop, @indConstr, @indDesFolha, @indOptRegEletron, @dataHora, @usuarioBanco, @nomeMaquina, " & IDTipoRetorno & ", @idOperacao, @cnpjEFR, @versaoAplicativo, " & TipoAmbiente & ",'" & VersaoEsocial & "', @protocolo);"

                    cn.Execute(sql, parametros)
                    Return True
                ElseIf VersaoEsocial = "Versão 2.5" Then
                    ' The 2.5 layout also writes numeroRecibo, fimValid, the processing result and
                    ' the contact and public-entity fields. Its dataHora is the current local time
                    ' formatted as text at insert time, so any dataHora set on the mapping is
                    ' ignored here.
                    Dim sql As String = "INSERT INTO S1000( " &
                                        "idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, idTipoRetorno, numeroRecibo, IDOperacao, " &
                                        "CNPJ, iniValid, fimValid, classTrib, indCoop, " &
                                        "indConstr, indDesFolha, indOptRegEletron, " &
                                        "cnpjEFR, tpAmb, verProc, versaoEsocial, " &
                                        "natJurid, indEntEd, indEtt, nrRegEtt, nmCtt, " &
                                        "cpfCtt, email, foneFixo, foneCel, nrSiafi, ideEFR, " &
                                        "nmEnte, uf, codMunic, indRPPS, subteto, " &
                                        "vrSubteto, indSitPJ" &
                                        ") VALUES ( " &
                                        "@idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, '" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "', @usuarioBanco, @nomeMaquina, " & IDTipoRetorno & ", @numeroRecibo, @IDOperacao, " &
                                        "@CNPJ, @iniValid, @fimValid, @classTrib, @indCoop, " &
                                        "@indConstr, @indDesFolha, @indOptRegEletron, " &
                                        "@cnpjEFR, " & TipoAmbiente & ", @versaoAplicativo, '" & VersaoEsocial & "', " &
                                        "@natJurid, @indEntEd, @indEtt, @nrRegEtt, @nmCtt, " &
                                        "@cpfCtt, @email, @foneFixo, @foneCel, @nrSiafi, @ideEFR, " &
                                        "@nmEnte, @uf, @codMunic, @indRPPS, @subteto, " &
                                        "@vrSubteto, @indSitPJ);"

                    ' Execute returns the affected row count. Here it is kept in a variable that
                    ' nothing reads.
                    Dim tes = cn.Execute(sql, parametros)
                    Return True
                ElseIf VersaoEsocial = "Versão S-1.1" Then
                    Dim sql As String = "INSERT INTO S1000 " &
                                         "( idESocial, CNPJ, iniValid, classTrib, indCoop, indConstr, indDesFolha, indOptRegEletron, dataHora, usuario, maquina, idTipoRetorno, idOperacao, cnpjEFR, verProc, tpAmb, versaoEsocial, protocolo)" &
                                         " VALUES ( @idESocial, @CNPJ, @iniValid, @classTrib, @indCoop, @indConstr, @indDesFolha, @indOptRegEletron, @dataHora, @usuarioBanco, @nomeMaquina, " & IDTipoRetorno & ", @idOperacao, @cnpjEFR, @versaoAplicativo, " & TipoAmbiente & ",'" & VersaoEsocial & "', @protocolo);"

                    Dim tes = cn.Execute(sql, parametros)
                    Return True
                ElseIf VersaoEsocial = "Versão S-1.2" Or VersaoEsocial = "Versão S-1.3" Then
                    Dim sql As String = "INSERT INTO S1000 " &
                                         "( idESocial, CNPJ, iniValid, classTrib, indCoop, indConstr, indDesFolha, indOptRegEletron, dataHora, usuario, maquina, idTipoRetorno, idOperacao, cnpjEFR, verProc, tpAmb, versaoEsocial, protocolo)" &
                                         " VALUES ( @idESocial, @CNPJ, @iniValid, @classTrib, @indCoop, @indConstr, @indDesFolha, @indOptRegEletron, @dataHora, @usuarioBanco, @nomeMaquina, " & IDTipoRetorno & ", @idOperacao, @cnpjEFR, @versaoAplicativo, " & TipoAmbiente & ",'" & VersaoEsocial & "', @protocolo);"

                    Dim tes = cn.Execute(sql, parametros)
                    Return True
                End If
            End Using
        Catch ex As Exception
            ' Any failure, including a failure to open the connection, shows the full exception
            ' text and reports False to the caller.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try


        ' Reached only when VersaoEsocial matches none of the branches. Nothing converts to False
        ' for a Boolean return, so the caller sees the same result as a failed insert.
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the mapping's protocolo onto the logXml row whose id equals the mapping's IdESocial.
    ''' If no row matches, the table is left unchanged and the method still returns True.
    ''' </summary>
    Public Function UpdateEventoAceito(s1000 As S1000Mapping) As Boolean
        Try
            Using cn = (New Connection).bancoESocial
                Dim sql = "UPDATE logXml set protocolo = @protocolo where id = @Idesocial"

                Dim retorno = cn.Execute(sql, s1000)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the processing outcome on every S1000 row with the given IdESocial. The two
    ''' statements differ only in numeroRecibo.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, idEsocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using cn = (New Connection).bancoESocial
                If retornoProcessamento = True Then
                    ' The receipt number is written only when processing succeeded. A failed
                    ' result therefore leaves any earlier numeroRecibo on the row untouched.
                    Dim retorno = cn.Execute("UPDATE S1000 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, .IdESocial = idEsocial})
                Else
                    Dim retorno = cn.Execute("UPDATE S1000 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, .IdESocial = idEsocial})
                End If
                Return True
            End Using
        Catch ex As Exception
            ' The message shown is a fixed text without the exception details, unlike the other
            ' methods here.
            MsgBox("Erro ao atualizar evento S1060 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object: either a list of CNPJ and iniValid pairs
    ''' or Nothing. Nothing is returned when any item's IdESocial has no S1000 row or when a
    ''' matching latest row has IDOperacao 4. Example: with two items, if the first matches one
    ''' latest row with IDOperacao 1 and the second matches one with IDOperacao 4, the whole call
    ''' returns Nothing.
    ''' </summary>
    Public Function GetExcluirESocial(listaIDesocial As List(Of EnviadosGrid))
        Try
            Using cn = (New Connection).bancoESocial
                ' Builds the current competence as year, dash and two-digit month. For example,
                ' Mes "7" becomes "07".
                Dim competenciaAtual As String = Ano & "-" & Mes.PadLeft(2, "0")
                Dim s1000Final As New List(Of S1000Mapping)

                For Each itemLE In listaIDesocial
                    Dim TO_DELETE As S1000Mapping
                    ' The subquery finds the newest dataHora per CNPJ and iniValid for the current
                    ' competence and environment. The outer filter then keeps a pair only if that
                    ' newest row has idTipoRetorno 1, so a pair whose latest row has another value
                    ' is dropped rather than falling back to an older row. The query runs again
                    ' for each item with the same arguments.
                    Dim listS1000 = cn.Query(Of S1000Mapping)("SELECT result.cnpj, result.iniValid, result.dataHora, s.IDOperacao, s.idTipoRetorno, s.idEsocial FROM S1000 s INNER JOIN ( SELECT cnpj, iniValid, MAX (dataHora) AS dataHora FROM S1000 WHERE iniValid = @competencia and tpAmb = " & TipoAmbiente & " GROUP BY CNPJ, iniValid ) AS result ON s.CNPJ = result.cnpj AND s.iniValid = result.iniValid AND s.dataHora = result.dataHora WHERE s.idTipoRetorno = 1", New With {.competencia = competenciaAtual}).ToList

                    ' SingleOrDefault throws if more than one row shares the IdESocial. That
                    ' exception goes to the Catch below, and the method returns Nothing.
                    TO_DELETE = cn.Query(Of S1000Mapping)("Select cnpj, iniValid from S1000 where IDESocial = @idESocial", New With {.idESocial = itemLE.IdESocial}).SingleOrDefault()

                    If IsNothing(TO_DELETE) Then
                        Return Nothing
                    Else

                        ' Keeps only the latest rows belonging to the same CNPJ and iniValid as
                        ' the item. If none remain, the item adds nothing to the result.
                        listS1000 = listS1000.Where(Function(item) item.CNPJ = TO_DELETE.CNPJ And item.IniValid = TO_DELETE.IniValid).ToList

                        For itm = 0 To listS1000.Count - 1
                            Dim IDOperacao As Boolean? = listS1000(itm).IDOperacao = 4

                            ' The CNPJ and iniValid tests repeat the filter above, so the row's
                            ' IDOperacao alone decides between aborting and adding an entry.
                            If listS1000(itm).CNPJ = TO_DELETE.CNPJ And listS1000(itm).IniValid = TO_DELETE.IniValid And IDOperacao Then
                                Return Nothing
                            Else
                                ' One entry is added per matching latest row. Rows that tie on
                                ' dataHora can therefore add the same pair more than once.
                                s1000Final.Add(New S1000Mapping() With {.CNPJ = TO_DELETE.CNPJ, .IniValid = TO_DELETE.IniValid})
                            End If
                        Next
                    End If
                Next

                Return (s1000Final)
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the newest S1000 row per CNPJ and iniValid in the current environment for one
    ''' competence, ordered newest first.
    ''' </summary>
    Public Function ListESocialVs1_0() As List(Of S1000Mapping)
        Try
            Using cn = (New Connection).bancoESocial
                Dim listS1000 As New List(Of S1000Mapping)

                Dim needleAno As String
                ' During the initial load a fixed competence replaces the current year and month.
                ' Otherwise Mes is padded to two digits.
                If EnviarCargaInicialEsocial = True Then needleAno = "2018-01" Else : needleAno = Ano & "-" & Mes.PadLeft(2, "0")

                ' MAX(dataHora) is grouped per CNPJ and iniValid within the current tpAmb, and the
                ' join keeps only rows carrying that maximum. Two rows with the same newest
                ' dataHora are both returned.
                Dim listAlteracao = cn.Query(Of S1000Mapping)("SELECT S.CNPJ, S.iniValid, S.classTrib, s.indCoop, s.indConstr, s.indDesFolha, s.indOptRegEletron, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao, s.cnpjEFR " & _
                                                             " FROM S1000 S " & _
                                                             "INNER JOIN ( " & _
                                                             "SELECT cnpj, iniValid, MAX (dataHora) AS dataHora " & _
                                                             "FROM S1000 " & _
                                                             "where tpAmb = " & TipoAmbiente & " " & _
                                                             "GROUP BY cnpj, iniValid " & _
                                                             ") AS TB ON TB.cnpj = S.CNPJ AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora " & _
                                                             "where s.iniValid = @iniValid  " & _
                                                             "ORDER BY S.dataHora DESC", New With {.iniValid = needleAno}).ToList

                listS1000 = listAlteracao

                Return listS1000
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query and the same competence rule as ListESocialVs1_0, so both return
    ''' identical results for the same shared values.
    ''' </summary>
    Public Function ListESocialVs1_2() As List(Of S1000Mapping)
        Try
            Using cn = (New Connection).bancoESocial
                Dim listS1000 As New List(Of S1000Mapping)

                Dim needleAno As String
                If EnviarCargaInicialEsocial = True Then needleAno = "2018-01" Else : needleAno = Ano & "-" & Mes.PadLeft(2, "0")

                Dim listAlteracao = cn.Query(Of S1000Mapping)("SELECT S.CNPJ, S.iniValid, S.classTrib, s.indCoop, s.indConstr, s.indDesFolha, s.indOptRegEletron, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao, s.cnpjEFR " & _
                                                             " FROM S1000 S " & _
                                                             "INNER JOIN ( " & _
                                                             "SELECT cnpj, iniValid, MAX (dataHora) AS dataHora " & _
                                                             "FROM S1000 " & _
                                                             "where tpAmb = " & TipoAmbiente & " " & _
                                                             "GROUP BY cnpj, iniValid " & _
                                                             ") AS TB ON TB.cnpj = S.CNPJ AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora " & _
                                                             "where s.iniValid = @iniValid  " & _
                                                             "ORDER BY S.dataHora DESC", New With {.iniValid = needleAno}).ToList

                listS1000 = listAlteracao

                Return listS1000
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one candidate S1000 record per employer from the main database. The employer's setup
    ''' is joined with iniValid from the newest eSocial S1000 row for the competence, and
    ''' BancoDeDadoESocial names that eSocial database in the query.
    ''' </summary>
    Public Function ListFolhaVs1_0() As List(Of S1000Mapping)
        Try
            Using cn = (New Connection).banco
                Dim needleAno As String
                ' The initial load uses a fixed competence of its own here. Other runs use the
                ' current year and two-digit month.
                If EnviarCargaInicialEsocial = True Then needleAno = "2017-01" Else : needleAno = Ano & "-" & Mes.PadLeft(2, "0")

                ' The cnpj column carries the CNPJ of the InformacaoEmpregador row being read.
                ' iniValid comes from the LEFT JOIN and is NULL when
                ' no S1000 record exists for @iniValid. Unlike the ListESocial queries, the
                ' MAX(dataHora) subquery here covers every tpAmb. Only employers whose Contato has
                ' a row in ResponsavelInformacoesEletronica are returned.
                Dim ogQuery As String = "SELECT " &
                "InformacaoEmpregador.cnpjEmpregador" & " as cnpj, " &
                "result.iniValid AS iniValid, " &
                "InformacaoEmpregador.ClassificacaoTributaria AS classTrib, " &
                "InformacaoEmpregador.Cooperativa AS indCoop, " &
                "InformacaoEmpregador.Construtora AS indConstr, " &
                "InformacaoEmpregador.Desoneracao AS indDesFolha," &
                "( " &
                "SELECT " &
                "CASE " &
                "WHEN AFPAI02.ControlePonto = '01 - Estabelecimento não adotou sistema de controle de ponto  porque em nenhum mês do ano-base possuía mais de 10 trabalhadores celetistas ativos.' THEN 0 ELSE 1 " &
                "END AS ControlePonto " &
                "FROM AFPAI02 WHERE AFPAI02.CODEMP = @emp AND AFPAI02.CODFIRMA = @fir AND AFPAI02.ANO = @ano AND AFPAI02.MES = @mes) AS indOptRegEletron, " &
                "InformacaoEmpregador.CNPJEFR " &
                "FROM InformacaoEmpregador " &
                "INNER JOIN ResponsavelInformacoesEletronica ON InformacaoEmpregador.Contato = ResponsavelInformacoesEletronica.Codigo " &
                "LEFT JOIN ( SELECT S.CNPJ, S.iniValid, S.classTrib, s.indCoop, s.indConstr, s.indDesFolha, s.indOptRegEletron, s.cnpjEFR, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, " &
                "s.idOperacao, s.tpAmb FROM " & BancoDeDadoESocial & ".dbo.S1000 S " &
                "INNER JOIN ( " &
                "SELECT cnpj, iniValid, MAX (dataHora) AS dataHora " &
                "FROM " & BancoDeDadoESocial & ".dbo.S1000 " &
                "GROUP BY cnpj, iniValid " &
                ") AS TB ON TB.cnpj = S.CNPJ AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora AND s.inivalid = @iniValid " &
                ") AS Result on Result.cnpj = InformacaoEmpregador.CNPJEmpregador"

                ' The emp, fir, ano and mes parameters come from the shared Empresa, Firma, Ano
                ' and Mes values and select the AFPAI02 row that yields indOptRegEletron. That
                ' value is 0 when ControlePonto equals the fixed text in the CASE and 1 otherwise.
                ' It is NULL when no AFPAI02 row exists. If more than one row matches, the
                ' subquery fails and the method returns Nothing.
                Dim retorno = cn.Query(Of S1000Mapping)(ogQuery, New With {.emp = Empresa, .fir = Firma, .ano = Ano, .mes = Mes, .iniValid = needleAno}).ToList
                For Each item In retorno
                    ' Pads single-digit tax classifications to two characters. For example, "1"
                    ' becomes "01" and "10" stays "10". A classTrib that is not numeric makes
                    ' Convert.ToInt32 throw, which ends the call with Nothing.
                    Dim i As Integer = Convert.ToInt32(item.classTrib)
                    If i < 10 Then item.classTrib = "0" & item.classTrib
                Next
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same query, competence rule and classTrib padding as ListFolhaVs1_0.
    ''' </summary>
    Public Function ListFolhaVs1_2() As List(Of S1000Mapping)
        Try
            Using cn = (New Connection).banco
                Dim needleAno As String
                If EnviarCargaInicialEsocial = True Then needleAno = "2017-01" Else : needleAno = Ano & "-" & Mes.PadLeft(2, "0")

                Dim ogQuery As String = "SELECT " &
                "InformacaoEmpregador.cnpjEmpregador" & " as cnpj, " &
                "result.iniValid AS iniValid, " &
                "InformacaoEmpregador.ClassificacaoTributaria AS classTrib, " &
                "InformacaoEmpregador.Cooperativa AS indCoop, " &
                "InformacaoEmpregador.Construtora AS indConstr, " &
                "InformacaoEmpregador.Desoneracao AS indDesFolha," &
                "( " &
                "SELECT " &
                "CASE " &
                "WHEN AFPAI02.ControlePonto = '01 - Estabelecimento não adotou sistema de controle de ponto  porque em nenhum mês do ano-base possuía mais de 10 trabalhadores celetistas ativos.' THEN 0 ELSE 1 " &
                "END AS ControlePonto " &
                "FROM AFPAI02 WHERE AFPAI02.CODEMP = @emp AND AFPAI02.CODFIRMA = @fir AND AFPAI02.ANO = @ano AND AFPAI02.MES = @mes) AS indOptRegEletron, " &
                "InformacaoEmpregador.CNPJEFR " &
                "FROM InformacaoEmpregador " &
                "INNER JOIN ResponsavelInformacoesEletronica ON InformacaoEmpregador.Contato = ResponsavelInformacoesEletronica.Codigo " &
                "LEFT JOIN ( SELECT S.CNPJ, S.iniValid, S.classTrib, s.indCoop, s.indConstr, s.indDesFolha, s.indOptRegEletron, s.cnpjEFR, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, " &
                "s.idOperacao, s.tpAmb FROM " & BancoDeDadoESocial & ".dbo.S1000 S " &
                "INNER JOIN ( " &
                "SELECT cnpj, iniValid, MAX (dataHora) AS dataHora " &
                "FROM " & BancoDeDadoESocial & ".dbo.S1000 " &
                "GROUP BY cnpj, iniValid " &
                ") AS TB ON TB.cnpj = S.CNPJ AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora AND s.inivalid = @iniValid " &
                ") AS Result on Result.cnpj = InformacaoEmpregador.CNPJEmpregador"

                ' Parameters and the AFPAI02 lookup match ListFolhaVs1_0. An employer without a
                ' matching S1000 row is still returned, with iniValid left empty.
                Dim retorno = cn.Query(Of S1000Mapping)(ogQuery, New With {.emp = Empresa, .fir = Firma, .ano = Ano, .mes = Mes, .iniValid = needleAno}).ToList
                For Each item In retorno
                    Dim i As Integer = Convert.ToInt32(item.classTrib)
                    If i < 10 Then item.classTrib = "0" & item.classTrib
                Next
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the operation of the row identified exactly by CNPJ, competence and timestamp. The
    ''' dataHora must equal the stored value to the precision the database keeps.
    ''' </summary>
    Public Function RetornaIDOperacao(cnpj As String, iniValid As String, DataHora As Date) As String
        Try
            Using cn = (New Connection).bancoESocial
                Dim sql As String

                sql = "SELECT IDOperacao FROM S1000 WHERE cnpj = @cnpj AND iniValid = @iniValid AND dataHora = @dataHora"
                ' SingleOrDefault yields Nothing when no row matches. When several rows match it
                ' throws, and the Catch then returns an empty string, so callers can receive
                ' either Nothing or an empty string for a missing value.
                Return cn.Query(Of String)(sql, New With {cnpj, iniValid, .dataHora = DataHora}).SingleOrDefault
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return ""
        End Try
    End Function

End Class
