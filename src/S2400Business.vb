Imports BraleLio.EnviadosGrid
Imports System.Math
Imports System.Xml.Serialization
Imports System.Xml

''' <summary>
''' Builds the beneficiary-registration event (evtCdBenefIn). It reads the payroll database through
''' Connection().banco and keeps sent events and receipts in Connection().bancoESocial. History rows
''' are keyed by idESocial and grouped per CPF, with the latest dataHora as the current state.
''' </summary>
Public Class S2400Business


    ''' <summary>
    ''' Returns one fixed beneficiary with fixed field values.
    ''' </summary>
    Function [Get]() As List(Of S2400Mapping)
        Try
            Using banco = New Connection().banco


                Dim sql As String = ""

                Dim lista = New List(Of S2400Mapping)

                ' The single item has indRetif 1 and an empty nrRecibo, the same shape
                ' RETORNA_DADOS gives an initial event. It also carries a fixed address and a
                ' generated dependant list.
                Dim item As New S2400Mapping
                item.indRetif = 1
                item.nrRecibo = ""
                item.tpAmb = 2
                item.procEmi = 1
                item.verProc = VersaoAplicativoEsocial
                item.tpInsc = 1
                item.nrInsc = "08187168"
                item.Cpf = "48582034091"
                item.nmBenefic = "nome teste"
                item.dtNascto = "1999-01-10"
                item.dtInicio = "2018-01-05"
                item.sexo = "F"
                item.racaCor = "6"
                item.incFisMen = "N"

                item.tpLograd_brasil = "R"
                item.dscLograd_brasil = "Rua"
                item.nrLograd_brasil = "S/N"

                item.cep_brasil = "15125000"
                item.codMunic_brasil = 3214511
                item.uf_brasil = "SP"
                item.dtIncFisMen = "2020-01-06"


                Dim listaD As New List(Of S2400Dependente)
                ' 0 To 5 is inclusive, so six dependants are added.
                For i = 0 To 5
                    ' Each pass creates a new S2400Dependente, so the entries are distinct
                    ' objects. They differ only in the index appended to nmDep, from "Teste 01 0"
                    ' up to "Teste 01 5".
                    Dim d As New S2400Dependente

                    d.tpDep = "01"
                    d.nmDep = "Teste 01 " & i
                    d.dtNascto = "2020-01-05"
                    d.cpfDep = "44793561004"
                    d.sexoDep = "M"
                    d.depIRRF = "S"
                    d.incFisMen = "S"

                    listaD.Add(d)
                Next



                item.listaDependentes = listaD
                lista.Add(item)


                Return lista
            End Using


        Catch ex As Exception
            ' Unlike the other methods, this catch shows no MsgBox. The caller only receives
            ' Nothing and must check for it before iterating.
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Stores the event header in S2400, then one S2400Dependentes row per dependant.
    ''' s2400.listaDependentes must not be Nothing.
    ''' </summary>
    Function Insert(s2400 As S2400Mapping, IDTipoRetorno As Integer) As Boolean

        Try

            ' Any exception inside this block lands in the catch below, including one raised while
            ' opening the connection or starting the transaction, so callers only ever see True or
            ' False.
            Using banco = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, so a closed one is opened first and
                ' one that is already open is left as it is.
                If banco.State = ConnectionState.Closed Then banco.Open()
                ' Commit is the only path that keeps the writes. An exception skips it, and
                ' disposing the uncommitted transaction on the way out of this Using block undoes
                ' the rows already written.
                Using tran = banco.BeginTransaction()


                Dim sql As String


                ' Each @name is filled from the member of s2400 with the same name. IDTipoRetorno
                ' is joined into the text as a number, and excluido is the literal 0, so every
                ' stored row starts as not excluded. mostraGridS2400 and RETORNA_DADOS later read
                ' excluido to decide whether a CPF is pending again.
                sql = "INSERT INTO S2400( " &
                                        "idESocial, " &
                                        "protocolo, " &
                                        "retornoProcessamento, " &
                                        "mensagemProcessamento, " &
                                        "dataHora, " &
                                        "usuario, " &
                                        "maquina, " &
                                        "IDTipoRetorno, " &
                                            "IDOperacao, " &
                                            "numeroRecibo, " &
                                            "Cpf, " &
                                            "nmBenefic, " &
                                            "dtNascto, " &
                                            "dtInicio, " &
                                            "sexo, " &
                                            "racaCor, " &
                                            "estCiv, " &
                                            "incFisMen, " &
                                            "dtIncFisMen, " &
                                            "tpLograd_brasil, " &
                                            "dscLograd_brasil, " &
                                            "nrLograd_brasil, " &
                                            "complemento_brasil, " &
                                            "bairro_brasil, " &
                                            "cep_brasil, " &
                                            "codMunic_brasil, " &
                                            "uf_brasil, " &
                                            "IDTrabalhador, " &
                                        "tpAmb, " &
                                        "excluido, " &
                                        "versaoEsocial, " &
                                        "verProc, " &
                                        "nrRecibo, " &
                                        "tpInsc, " &
                                        "nrInsc, " &
                                        "indRetif, " &
                                        "procEmi" &
                                        ") VALUES ( " &
                                        "@idESocial, " &
                                        "@protocolo, " &
                                        "@retornoProcessamento, " &
                                        "@mensagemProcessamento, " &
                                        "@dataHora, " &
                                        "@usuario, " &
                                        "@maquina, " &
                                        IDTipoRetorno & ", " &
                                        "@IDOperacao, " &
                                        "@numeroRecibo, " &
                                        "@Cpf, " &
                                        "@nmBenefic, " &
                                        "@dtNascto, " &
                                        "@dtInicio, " &
                                        "@sexo, " &
                                        "@racaCor, " &
                                        "@estCiv, " &
                                        "@incFisMen, " &
                                        "@dtIncFisMen, " &
                                        "@tpLograd_brasil, " &
                                        "@dscLograd_brasil, " &
                                        "@nrLograd_brasil, " &
                                        "@complemento_brasil, " &
                                        "@bairro_brasil, " &
                                        "@cep_brasil, " &
                                        "@codMunic_brasil, " &
                                        "@uf_brasil, " &
                                        "@IDTrabalhador, " &
                                        "@tpAmb, " &
                                        "0, " &
                                        "@versaoEsocial, " &
                                        "@verProc, " &
                                        "@nrRecibo, " &
                                        "@tpInsc, " &
                                        "@nrInsc, " &
                                        "@indRetif, " &
                                        "@procEmi " &
                                        ")"


                ' The header and the dependants are separate statements in one transaction. If a
                ' dependant insert fails, the header row is rolled back and the method returns
                ' False.
                Dim ret = banco.Execute(sql, s2400, tran) <> 0

                ' If listaDependentes is Nothing, this loop throws. The catch then returns False
                ' and the header insert is undone with the transaction. An empty list stores only
                ' the header and still commits.
                For Each d In s2400.listaDependentes
                    ' Stamps each dependant with the header's idESocial, the only link ListESocial
                    ' uses to read them back.
                    d.IDEsocial = s2400.IdESocial

                    Dim sqlD As String


                    ' IDTrabalhador and IDDependente arrive already set on each dependant, either
                    ' from ListFolha's dependant query or from the Busca lookups in
                    ' DeserializeXML. This statement stores them as they are.
                    sqlD = "INSERT INTO S2400Dependentes (idEsocial, tpDep, nmDep, dtNascto, cpfDep, sexoDep, depIRRF, incFisMen, IDTrabalhador, IDDependente, cpf) VALUES ( @idEsocial, @tpDep, @nmDep, @dtNascto, @cpfDep, @sexoDep, @depIRRF, @incFisMen, @IDTrabalhador, @IDDependente, @cpf)"

                    ' The result of each dependant insert is not checked. Only an exception stops
                    ' the loop, and that aborts the whole insert, header included.
                    banco.Execute(sqlD, d, tran)
                Next


                ' Commit comes after the last dependant, so the header and all its dependants
                ' become visible together or not at all.
                tran.Commit()
                ' Reflects only the header insert; the dependant counts do not change the result.
                Return ret
                End Using
            End Using


        Catch ex As Exception
            ' The full exception text is shown to the user. DeserializeXML reads the False result
            ' as "not stored" and then skips writing the log entry.
            MsgBox(ex.ToString)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Records the outcome of processing on the stored event identified by IdESocial.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        ' Both branches return True once Execute completes, whether or not a row matched. Only an
        ' exception, for example a failed connection, produces False.
        Try
            Dim sql As String

            Using banco = New Connection().bancoESocial

                Dim ret As Integer

                ' The receipt number is written only on success. A failed return keeps whatever
                ' numeroRecibo the row already had.
                If retornoProcessamento = True Then

                    ' Rows are matched by IdESocial, the key Insert stored. Every row with that
                    ' IdESocial is updated, whatever its tpAmb.
                    sql = "UPDATE S2400 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"

                    ' Returns True whether or not a row matched IdESocial.
                    ret = banco.Execute(sql, New With {Key .retornoProcessamento = retornoProcessamento, Key .mensagemProcessamento = mensagemProcessamento, Key .idTipoRetorno = idTipoRetorno, Key .numeroRecibo = numeroRecibo, Key .IdESocial = IdESocial})
                    Return True

                Else
                    ' This update leaves out numeroRecibo. retornoProcessamento, the message and
                    ' the return type still change, so the grid shows the new status the next time
                    ' it loads.
                    sql = "UPDATE S2400 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"

                    ret = banco.Execute(sql, New With {Key .retornoProcessamento = retornoProcessamento, Key .mensagemProcessamento = mensagemProcessamento, Key .idTipoRetorno = idTipoRetorno, Key .IdESocial = IdESocial})
                    Return True

                End If

            End Using

        Catch ex As Exception


            ' This catch uses the Critical style, unlike the plain MsgBox in the other methods. It
            ' returns False without retrying.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)

            Return False
        End Try

    End Function
    Function ListESocial() As List(Of S2400Mapping)
        ' On failure this method returns Nothing. mostraGridS2400 and RETORNA_DADOS then fail when
        ' they read Count and fall into their own catch blocks.
        Try

            Using banco = New Connection().bancoESocial

                Dim sql As String
                ' Keeps, for each CPF, only the row with the latest dataHora in the current
                ' TipoAmbiente. mostraGridS2400 and RETORNA_DADOS use SingleOrDefault per CPF,
                ' which throws if two rows of one CPF share that same dataHora.
                sql = "SELECT S2400.* FROM S2400 INNER JOIN( SELECT S2400.cpf, MAX ( datahora) AS datahora FROM S2400 " &
                                    "WHERE tpAmb = " & TipoAmbiente &
                                    " GROUP BY cpf ) AS tb1 " &
                                    "ON S2400.cpf = tb1.cpf AND S2400.dataHora = tb1.datahora"

                ' For example, if one CPF has rows at 10:00 and 11:30, only the 11:30 row is kept,
                ' with its own idEsocial and status. Rows of the other tpAmb play no part in the
                ' MAX.
                Dim listaESocial = banco.Query(Of S2400Mapping)(sql).ToList

                ' The dependant query below has no tpAmb filter. The idEsocial link already ties
                ' each dependant to the header row kept here.
                For Each beneficiario In listaESocial

                    Dim sql2 As String
                    sql2 = "SELECT S2400Dependentes.* " &
                        "FROM S2400Dependentes where idEsocial = @idEsocial"


                    ' Runs one dependant query per history row. Dependants are linked only by
                    ' idEsocial, the value Insert stamps on each of them.
                    Dim listaDependentes = banco.Query(Of S2400Dependente)(sql2, New With {Key .idEsocial = beneficiario.IdESocial}).ToList

                    ' Each history item gets its own list read from S2400Dependentes. The list is
                    ' empty when the header was stored without dependants.
                    beneficiario.listaDependentes = listaDependentes

                Next

                Return listaESocial

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one item per beneficiary CPF in the current Ano/Mes payroll, with data, address and
    ''' dependants from separate queries joined in memory by CPF.
    ''' </summary>
    Function ListFolha() As List(Of S2400Mapping)
        ' All five queries read the payroll for the global Ano and Mes, and their results are
        ' combined in memory afterwards. A failure in any one of them shows the error and returns
        ' Nothing, so callers get no partial list.
        Try
            Using banco = New Connection().banco
                Dim listaFolha As New List(Of S2400Mapping)

                ' The WHERE clause tests AFPAI07 columns, so AFPAI09 rows with no matching AFPAI07
                ' row for the month drop out. The LEFT JOIN therefore acts as an inner join here
                ' and in the next two queries.
                Dim sql0 As String

                ' DISTINCT CPF drives the loop below, so a beneficiary with several contracts in
                ' the month still yields one event. All queries here share the same month and
                ' ATIVID/NaoGerarEsocial/PensaoJudicial filters so that they describe the same
                ' population.
                sql0 = "SELECT DISTINCT " &
                        "afpai09.CPF AS cpf " &
                        "FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa " &
                        "WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                        " AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.NaoGerarEsocial = 0 AND afpai07.ATIVID = 0" &
                        " AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' ) "

                ' Only Cpf is filled on these S2400Mapping objects. They serve as the key list
                ' that drives the final loop.
                Dim listaFolhaCPF = banco.Query(Of S2400Mapping)(sql0, New With {Key .ano = Ano, Key .mes = Mes}).ToList

                ' racaCor maps COR 2, 4, 8, 6 and 0 to 1 through 5 in that order. estCiv maps S,
                ' C, I, D and V to 1 through 5. Any other code yields NULL. incFisMen is always
                ' 'N', and dtIncFisMen is not selected, so it keeps its default value.
                Dim sql As String

                ' DISTINCT covers every column, so one CPF whose rows differ still yields several
                ' rows. Ordering by CPF does not choose among them; the loop takes whichever comes
                ' first.
                sql = "SELECT distinct " &
                    "afpai09.CPF AS cpf, " &
                    "AFPAI09.ID AS IDTrabalhador, " &
                    "AFPAI09.NOME AS nmBenefic, " &
                    "AFPAI09.DTNASC AS dtNascto, " &
                    "AFPAI09.SEXO AS sexo, " &
                    "CASE " &
                    "WHEN AFPAI09.COR = 2 THEN 1 " &
                    "WHEN AFPAI09.COR = 4 THEN 2 " &
                    "WHEN AFPAI09.COR = 8 THEN 3 " &
                    "WHEN AFPAI09.COR = 6 THEN 4 " &
                    "WHEN AFPAI09.COR = 0 THEN 5 END AS racaCor, " &
                    "CASE " &
                    "WHEN AFPAI09.ESTCIVIL = 'S' THEN 1 " &
                    "WHEN AFPAI09.ESTCIVIL = 'C' THEN 2 " &
                    "WHEN AFPAI09.ESTCIVIL = 'I' THEN 3 " &
                    "WHEN AFPAI09.ESTCIVIL = 'D' THEN 4 " &
                    "WHEN AFPAI09.ESTCIVIL = 'V' THEN 5 END AS estCiv, " &
                    "'N' AS incFisMen " &
                    "FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa " &
                    "WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) " &
                    " and AFPAI07.NaoGerarEsocial = 0 and afpai07.ATIVID = 0" &
                    " AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' ) " &
                    " order by afpai09.cpf"

                ' For example, a CPF with COR 8 and ESTCIVIL 'V' comes back with racaCor 3 and
                ' estCiv 5. A COR of 1 would give a NULL racaCor.
                Dim listaFolhaS2400 = banco.Query(Of S2400Mapping)(sql, New With {Key .ano = Ano, Key .mes = Mes}).ToList


                ' The cut-off date is written into the SQL text as yyyy-MM-dd and serves both as
                ' the comparison value and as the replacement value.
                Dim sql2 As String

                ' Admission dates on or before DataObrigatoriedadeFase2 are raised to that date,
                ' and later ones are kept. Ordering by admission makes the loop take each CPF's
                ' earliest contract.
                sql2 = "SELECT " &
                    "afpai09.CPF AS cpf, " &
                    "case WHEN AFPAI07.DTAADMISSAO <= '" & DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' THEN '" & DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' ELSE AFPAI07.DTAADMISSAO END as dtInicio " &
                    "FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa " &
                    "WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24)" &
                    " AND AFPAI07.NaoGerarEsocial = 0 AND afpai07.ATIVID = 0 " &
                    " AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' ) " &
                    " ORDER BY AFPAI07.DTAADMISSAO"

                ' Datas has one row per contract, so a CPF can appear several times. For example,
                ' with a cut-off of 2019-01-01, admissions on 2015-03-02 and 2019-06-10 come back
                ' as 2019-01-01 and 2019-06-10, and the loop takes the first of them.
                Dim Datas = banco.Query(Of S2400Mapping)(sql2, New With {Key .ano = Ano, Key .mes = Mes}).ToList

                ' Numero '0' becomes 'S/N', and an empty TipoLogradouro becomes NULL. CEP and
                ' EXT_CEP are joined as text, so CEP 12345 with EXT_CEP 678 gives "12345678".
                Dim sql3 As String

                ' This query has no TIPMOVTO filter. Rows for CPFs outside sql0 are harmless,
                ' because only CPFs from sql0 are looked up.
                sql3 = "SELECT " &
                    "afpai09.CPF AS cpf, " &
                    "CASE WHEN AFPAI09.TipoLogradouro = '' THEN NULL ELSE AFPAI09.TipoLogradouro END AS tpLograd_brasil, " &
                    "AFPAI09.ENDERECO AS dscLograd_brasil, " &
                    "CASE WHEN AFPAI09.Numero = '0' THEN 'S/N' ELSE AFPAI09.Numero END AS nrLograd_brasil, " &
                    "AFPAI09.Complemento AS complemento_brasil, " &
                    "AFPAI09.BAIRRO AS bairro_brasil, " &
                    "cast(AFPAI09.CEP as nvarchar(255)) + cast(AFPAI09.EXT_CEP as nvarchar(3)) AS cep_brasil, " &
                    "cast(AFPAI09.CodigoCidadeIBGE as int)AS codMunic_brasil, " &
                    "AFPAI09.UF AS uf_brasil " &
                    "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                    "WHERE AFPAI07.ANO = @ano AND AFPAI07.MES = @mes and  afpai07.ATIVID = 0 and AFPAI07.NaoGerarEsocial = 0 " &
                    "AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' ) "

                ' Here AFPAI07 is the left table. A month row with no AFPAI09 match yields a NULL
                ' cpf, which none of the lookups below will ever match.
                Dim enderecos = banco.Query(Of S2400Mapping)(sql3, New With {Key .ano = Ano, Key .mes = Mes}).ToList

                Dim sqlD As String

                ' Dependants allow any ATIVID other than 1, wider than ATIVID = 0 in the
                ' beneficiary queries. The INNER JOIN on ANO/MES keeps only dependants recorded
                ' for the same month.
                sqlD = "SELECT " &
                        "afpai09.CPF AS cpf, " &
                        "AFPAI09.ID AS IDTrabalhador, " &
                        "AFPAI08.CODIGO AS IDDependente, " &
                        "CASE " &
                        "WHEN lEN( AFPAI08.TipoDependente) = 1 THEN CONVERT( NVARCHAR, '0' + CONVERT ( NVARCHAR, AFPAI08.TipoDependente ) ) " &
                        "WHEN LEN( AFPAI08.TipoDependente ) > 1 THEN CONVERT ( NVARCHAR, AFPAI08.TipoDependente ) END AS tpDep, " &
                        "AFPAI08.NomDep AS nmDep, " &
                        "AFPAI08.DTNASC AS dtNascto, " &
                        "CASE WHEN AFPAI08.CPF = '' THEN NULL ELSE AFPAI08.CPF END AS cpfDep, " &
                        "AFPAI08.SEXO AS sexoDep, " &
                        "CASE " &
                        "WHEN AFPAI08.DEPENIR = 'P' OR AFPAI08.DEPENIR = 'S' THEN 'S' " &
                        "WHEN AFPAI08.DEPENIR = 'N' THEN 'N' END AS depIRRF, " &
                        "AFPAI08.DEPDEFFIS AS incFisMen " &
                        "FROM AFPAI09 INNER JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP and AFPAI07.CODFIRMA = AFPAI09.CODFIRMA and AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "INNER JOIN AFPAI08 ON AFPAI07.CODEMP = AFPAI08.CODEMP and AFPAI07.CODFIRMA = AFPAI08.CODFIRMA and AFPAI07.CHAPA = AFPAI08.CHAPA and AFPAI07.ANO = AFPAI08.ANO and AFPAI07.MES = AFPAI08.MES " &
                        "WHERE AFPAI08.ANO = @ano AND AFPAI08.MES = @mes AND AFPAI07.NaoGerarEsocial = 0 	AND AFPAI07.ATIVID <> 1 " &
                        "AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' ) "

                ' tpDep is zero-padded when TipoDependente has one character, so 3 becomes "03".
                ' Longer values are kept as text, and an empty one gives NULL. DEPENIR 'P' and 'S'
                ' both become 'S', 'N' stays 'N', and any other value gives NULL.
                Dim dependentes = banco.Query(Of S2400Dependente)(sqlD, New With {Key .ano = Ano, Key .mes = Mes}).ToList

                ' The loop builds one output item per CPF from sql0. Every field lookup rescans a
                ' whole list, so the work grows with the number of CPFs times the rows returned. A
                ' CPF missing from a later list keeps that list's fields at their defaults.
                For Each beneficiario In listaFolhaCPF
                    Dim itemCPF = New S2400Mapping

                    ' The CPF is copied untrimmed. RETORNA_DADOS trims it when it builds the event
                    ' to send.
                    itemCPF.Cpf = beneficiario.Cpf
                    ' DefaultIfEmpty(New S2400Mapping) makes a missing match return blank fields
                    ' instead of throwing. Every field repeats the same lookup.
                    itemCPF.IDTrabalhador = (From benef In listaFolhaS2400 Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.IDTrabalhador
                    ' These lookups run in the same way over the same list, so name, birth date,
                    ' sex and the coded fields all come from one row. The IDTrabalhador of that
                    ' row becomes the holder ID stored with the event and its dependants.
                    itemCPF.nmBenefic = (From benef In listaFolhaS2400 Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.nmBenefic
                    itemCPF.dtNascto = (From benef In listaFolhaS2400 Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.dtNascto
                    ' With TipoAmbiente 2 the start date is also held to a minimum of 2020-05-01.
                    ' For example, 2019-03-10 becomes 2020-05-01 and 2021-02-01 is kept. The
                    ' string literal is converted to a Date for the comparison.
                    If TipoAmbiente = 2 Then
                        ' sql2 has already raised dtInicio to DataObrigatoriedadeFase2, so this
                        ' branch adds a second lower limit on top of that one.
                        Dim dataInicio As DateTime = (From benef In Datas Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.dtInicio
                        If dataInicio > "2020-05-01" Then
                            itemCPF.dtInicio = dataInicio
                        Else
                            itemCPF.dtInicio = "2020-05-01"
                        End If
                    Else
                        itemCPF.dtInicio = (From benef In Datas Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.dtInicio
                    End If

                    itemCPF.sexo = (From benef In listaFolhaS2400 Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.sexo
                    itemCPF.racaCor = (From benef In listaFolhaS2400 Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.racaCor
                    itemCPF.estCiv = (From benef In listaFolhaS2400 Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.estCiv

                    itemCPF.incFisMen = (From benef In listaFolhaS2400 Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.incFisMen
                    itemCPF.dtIncFisMen = (From benef In listaFolhaS2400 Where benef.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.dtIncFisMen

                    ' enderecos holds one row per contract in the month and its query has no ORDER
                    ' BY. When a CPF has several addresses, the first row returned for that CPF
                    ' supplies all of these fields.
                    itemCPF.tpLograd_brasil = (From end1 In enderecos Where end1.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.tpLograd_brasil
                    itemCPF.dscLograd_brasil = (From end1 In enderecos Where end1.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.dscLograd_brasil
                    itemCPF.nrLograd_brasil = (From end1 In enderecos Where end1.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.nrLograd_brasil
                    itemCPF.complemento_brasil = (From end1 In enderecos Where end1.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.complemento_brasil
                    itemCPF.bairro_brasil = (From end1 In enderecos Where end1.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.bairro_brasil
                    itemCPF.cep_brasil = (From end1 In enderecos Where end1.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.cep_brasil
                    itemCPF.codMunic_brasil = (From end1 In enderecos Where end1.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.codMunic_brasil
                    itemCPF.uf_brasil = (From end1 In enderecos Where end1.Cpf = beneficiario.Cpf).DefaultIfEmpty(New S2400Mapping).FirstOrDefault.uf_brasil

                    Dim _listaDependentes = New List(Of S2400Dependente)

                    ' Dependants are matched by the holder's CPF and copied into new objects, so
                    ' each beneficiary owns its own list.
                    For Each dependente In dependentes
                        Dim dep = New S2400Dependente

                        ' Dependants are matched by the holder CPF that the query selected as
                        ' afpai09.CPF, not by IDTrabalhador. A CPF with several contracts in the
                        ' month therefore collects the dependants listed under each of them.
                        If dependente.cpf = beneficiario.Cpf Then
                            dep.cpf = dependente.cpf
                            dep.IDDependente = dependente.IDDependente
                            dep.IDTrabalhador = dependente.IDTrabalhador
                            dep.tpDep = dependente.tpDep
                            dep.nmDep = dependente.nmDep
                            dep.dtNascto = dependente.dtNascto
                            dep.cpfDep = dependente.cpfDep
                            dep.sexoDep = dependente.sexoDep
                            dep.depIRRF = dependente.depIRRF
                            dep.incFisMen = dependente.incFisMen
                            _listaDependentes.Add(dep)
                        End If

                    Next
                    itemCPF.listaDependentes = _listaDependentes

                    listaFolha.Add(itemCPF)


                Next
                ' sql0 has no ORDER BY, so the order of listaFolha, and of the grid rows built
                ' from it, is whatever order the database returns.
                Return listaFolha
            End Using


        Catch ex As Exception

            MsgBox(ex.ToString)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid rows: payroll CPFs not yet sent, or to be sent again, appear as awaiting
    ''' submission; sent ones show their latest status.
    ''' </summary>
    Public Function mostraGridS2400(listESocial As List(Of S2400Mapping), listFolha As List(Of S2400Mapping)) As List(Of Evento)

        ' Every row built here shares Nome "S2400" and the same Descricao, Grupo, Schema and XSD.
        ' The branches differ in the status text, in idTipoRetorno, and in whether Protocolo,
        ' NumeroRecibo and Id come from the history record.
        Try

            Dim lista As New List(Of Evento)

            ' With no history at all, every payroll CPF is shown as awaiting submission.
            If listESocial.Count = 0 Then

                ' Rows for unsent CPFs have an empty Id, Protocolo and NumeroRecibo, and
                ' IDOperacao is INCLUSAO.
                For Each item In listFolha
                    Dim _itemAExibir = New Evento
                    _itemAExibir.Nome = "S2400"
                    _itemAExibir.Descricao = "Cadastro de Beneficiário - Entes Públicos - Início"
                    _itemAExibir.IniValid = ""
                    _itemAExibir.Grupo = New Utils().GetGrupo(_itemAExibir.Nome)
                    ' Schema is the event namespace followed by the XSD version that
                    ' Utils.RetornaVersaoXSD derives from the event's XSD name and VersaoEsocial.
                    _itemAExibir.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(_itemAExibir.Nome), VersaoEsocial)
                    _itemAExibir.XSD = Utils.eventoXml(_itemAExibir.Nome)
                    _itemAExibir.Protocolo = ""
                    _itemAExibir.XmlRetorno = ""
                    _itemAExibir.IDOperacao = OperacaoEvento.INCLUSAO
                    _itemAExibir.SituacaoEnvio = "Aguardando Envio"
                    _itemAExibir.idTipoRetorno = ESocialTipoRetorno.AguardandoEnvio
                    _itemAExibir.NumeroRecibo = ""
                    _itemAExibir.Observacao = "CPF: " & item.Cpf & " - Nome: " & item.nmBenefic
                    _itemAExibir.Id = ""
                    lista.Add(_itemAExibir)
                Next

            Else

                ' Each payroll CPF gives at most one row in this pass. A CPF whose latest status
                ' is none of the three handled below gives no row at all.
                For Each item In listFolha
                    Dim _cpf = item.Cpf
                    ' The comparison is an exact string match. A history CPF that differs from the
                    ' payroll CPF in spacing counts as unsent.
                    Dim _cont = (From c In listESocial Where c.Cpf = _cpf).Count

                    If _cont = 0 Then
                        Dim _itemAExibir = New Evento
                        _itemAExibir.Nome = "S2400"
                        _itemAExibir.Descricao = "Cadastro de Beneficiário - Entes Públicos - Início"
                        _itemAExibir.IniValid = ""
                        _itemAExibir.Grupo = New Utils().GetGrupo(_itemAExibir.Nome)
                        _itemAExibir.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(_itemAExibir.Nome), VersaoEsocial)
                        _itemAExibir.XSD = Utils.eventoXml(_itemAExibir.Nome)
                        _itemAExibir.Protocolo = ""
                        _itemAExibir.XmlRetorno = ""
                        _itemAExibir.IDOperacao = OperacaoEvento.INCLUSAO
                        _itemAExibir.SituacaoEnvio = "Aguardando Envio"
                        _itemAExibir.idTipoRetorno = ESocialTipoRetorno.AguardandoEnvio
                        _itemAExibir.NumeroRecibo = ""
                        _itemAExibir.Observacao = "CPF: " & item.Cpf & " - Nome: " & item.nmBenefic
                        _itemAExibir.Id = ""
                        lista.Add(_itemAExibir)

                    Else

                        ' Relies on ListESocial returning at most one row per CPF.
                        Dim itemESocial = (From c In listESocial Where c.Cpf = _cpf).SingleOrDefault


                        ' Re-reads IDOperacao for the exact cpf and dataHora, one query per CPF
                        ' already sent.
                        itemESocial.IDOperacao = New S2400Business().RetornaIDOperacao(itemESocial.Cpf, itemESocial.DataHora)

                        ' Here the status is compared with ESocialTipoRetorno members, while the
                        ' filter further down uses TipoRetorno members. Both are read from the
                        ' same IDTipoRetorno field.
                        Dim envioLoteProcessado = itemESocial.IDTipoRetorno = ESocialTipoRetorno.EnvioProcessado
                        Dim excluido = itemESocial.excluido

                        Dim envioLoteProcessadoExcluido = envioLoteProcessado AndAlso excluido

                        ' In the grid, a CPF becomes pending again only when its latest record is
                        ' both processed and excluded. This is a narrower test than the one
                        ' RETORNA_DADOS uses to build the batch.
                        If envioLoteProcessadoExcluido Then

                            ' torna o item passivel de envio novamente
                            Dim _itemAExibir = New Evento
                            _itemAExibir.Nome = "S2400"
                            _itemAExibir.Descricao = "Cadastro de Beneficiário - Entes Públicos - Início"
                            _itemAExibir.IniValid = ""
                            _itemAExibir.Grupo = New Utils().GetGrupo(_itemAExibir.Nome)
                            _itemAExibir.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(_itemAExibir.Nome), VersaoEsocial)
                            _itemAExibir.XSD = Utils.eventoXml(_itemAExibir.Nome)
                            _itemAExibir.Protocolo = ""
                            _itemAExibir.XmlRetorno = ""
                            _itemAExibir.IDOperacao = OperacaoEvento.INCLUSAO
                            _itemAExibir.SituacaoEnvio = "Aguardando Envio"
                            _itemAExibir.idTipoRetorno = ESocialTipoRetorno.AguardandoEnvio
                            _itemAExibir.NumeroRecibo = ""
                            _itemAExibir.Observacao = "CPF: " & item.Cpf & " - Nome: " & item.nmBenefic
                            _itemAExibir.Id = ""
                            lista.Add(_itemAExibir)

                        Else

                            ' A latest status other than processed, rejected or awaiting
                            ' processing shows no row for this CPF.
                            If itemESocial.IDTipoRetorno = ESocialTipoRetorno.EnvioProcessado Then
                                ' Processed rows show the stored protocol, the stored message as
                                ' XmlRetorno, and the receipt. Id holds the IdESocial, the key
                                ' RETORNA_DADOS uses to find records to correct.
                                Dim _itemAExibir = New Evento
                                _itemAExibir.Nome = "S2400"
                                _itemAExibir.Descricao = "Cadastro de Beneficiário - Entes Públicos - Início"
                                _itemAExibir.Grupo = New Utils().GetGrupo(_itemAExibir.Nome)
                                _itemAExibir.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(_itemAExibir.Nome), VersaoEsocial)
                                _itemAExibir.XSD = Utils.eventoXml(_itemAExibir.Nome)
                                _itemAExibir.Protocolo = itemESocial.Protocolo
                                _itemAExibir.XmlRetorno = itemESocial.mensagemProcessamento
                                _itemAExibir.IDOperacao = itemESocial.IDOperacao
                                _itemAExibir.SituacaoEnvio = "Concluído"
                                _itemAExibir.idTipoRetorno = ESocialTipoRetorno.EnvioProcessado
                                _itemAExibir.NumeroRecibo = itemESocial.numeroRecibo
                                _itemAExibir.Observacao = "CPF: " & item.Cpf & " - Nome: " & item.nmBenefic
                                _itemAExibir.Id = itemESocial.IdESocial
                                lista.Add(_itemAExibir)
                            ElseIf itemESocial.IDTipoRetorno = ESocialTipoRetorno.EnvioRejeitado Then
                                Dim _itemAExibir = New Evento
                                _itemAExibir.Nome = "S2400"
                                _itemAExibir.Descricao = "Cadastro de Beneficiário - Entes Públicos - Início"
                                _itemAExibir.Grupo = New Utils().GetGrupo(_itemAExibir.Nome)
                                _itemAExibir.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(_itemAExibir.Nome), VersaoEsocial)
                                _itemAExibir.XSD = Utils.eventoXml(_itemAExibir.Nome)
                                _itemAExibir.Protocolo = itemESocial.Protocolo
                                _itemAExibir.XmlRetorno = itemESocial.mensagemProcessamento
                                _itemAExibir.IDOperacao = itemESocial.IDOperacao
                                _itemAExibir.SituacaoEnvio = "Rejeitado"
                                _itemAExibir.idTipoRetorno = ESocialTipoRetorno.EnvioRejeitado
                                _itemAExibir.NumeroRecibo = itemESocial.numeroRecibo
                                _itemAExibir.Observacao = "CPF: " & item.Cpf & " - Nome: " & item.nmBenefic
                                _itemAExibir.Id = itemESocial.IdESocial
                                lista.Add(_itemAExibir)
                            ElseIf itemESocial.IDTipoRetorno = ESocialTipoRetorno.AguardandoProcessamento Then
                                Dim _itemAExibir = New Evento
                                _itemAExibir.Nome = "S2400"
                                _itemAExibir.Descricao = "Cadastro de Beneficiário - Entes Públicos - Início"
                                _itemAExibir.Grupo = New Utils().GetGrupo(_itemAExibir.Nome)
                                _itemAExibir.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(_itemAExibir.Nome), VersaoEsocial)
                                _itemAExibir.XSD = Utils.eventoXml(_itemAExibir.Nome)
                                _itemAExibir.Protocolo = itemESocial.Protocolo
                                _itemAExibir.XmlRetorno = itemESocial.mensagemProcessamento
                                _itemAExibir.IDOperacao = itemESocial.IDOperacao
                                _itemAExibir.SituacaoEnvio = "Aguardando Processamento"
                                _itemAExibir.idTipoRetorno = ESocialTipoRetorno.AguardandoProcessamento
                                _itemAExibir.NumeroRecibo = itemESocial.numeroRecibo
                                _itemAExibir.Observacao = "CPF: " & item.Cpf & " - Nome: " & item.nmBenefic
                                _itemAExibir.Id = itemESocial.IdESocial
                                lista.Add(_itemAExibir)
                            End If
                        End If


                    End If

                Next
            End If


            ' Reassigning the ByVal parameter changes only the local reference; the caller's list
            ' is unchanged. Only return types 1 and 3 take part in the second pass.
            listESocial = (From item In listESocial Where item.IDTipoRetorno = TipoRetorno.SUCESSO OrElse item.IDTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList

            ' This second pass only adds history entries whose CPF is absent from the payroll. It
            ' therefore never duplicates a row from the first pass, which handled payroll CPFs
            ' only.
            For Each itemES In listESocial
                Dim _cpf = itemES.Cpf
                Dim _cont = (From c In listFolha Where c.Cpf = _cpf).Count
                ' A history entry whose CPF has left the current payroll is listed only while it
                ' awaits processing. Processed entries for such CPFs drop out of the grid.
                If _cont = 0 Then
                    If itemES.IDTipoRetorno = ESocialTipoRetorno.AguardandoProcessamento Then
                        Dim _itemAExibir = New Evento
                        _itemAExibir.Nome = "S2400"
                        _itemAExibir.Descricao = "Cadastro de Beneficiário - Entes Públicos - Início"
                        _itemAExibir.Grupo = New Utils().GetGrupo(_itemAExibir.Nome)
                        _itemAExibir.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(_itemAExibir.Nome), VersaoEsocial)
                        _itemAExibir.XSD = Utils.eventoXml(_itemAExibir.Nome)
                        _itemAExibir.Protocolo = itemES.Protocolo
                        _itemAExibir.XmlRetorno = itemES.mensagemProcessamento
                        _itemAExibir.IDOperacao = itemES.IDOperacao
                        _itemAExibir.SituacaoEnvio = "Aguardando Processamento"
                        _itemAExibir.idTipoRetorno = ESocialTipoRetorno.AguardandoProcessamento
                        _itemAExibir.NumeroRecibo = itemES.numeroRecibo
                        ' There is no payroll item for this CPF, so the name shown comes from the
                        ' stored nmBenefic.
                        _itemAExibir.Observacao = "CPF: " & itemES.Cpf & " - Nome: " & itemES.nmBenefic
                        _itemAExibir.Id = itemES.IdESocial
                        lista.Add(_itemAExibir)
                    End If
                End If
            Next

            ' Rows built from the payroll come first, in listFolha order. History entries for CPFs
            ' outside the payroll follow, in ListESocial order.
            Return lista

        Catch ex As Exception

            MsgBox(ex.ToString)

            ' Returns an empty list rather than Nothing, so the grid binds to nothing. A failed
            ' ListESocial (Nothing) also ends up here.
            Return New List(Of Evento)
        End Try

    End Function

    ''' <summary>
    ''' IDOperacao of the record sent for this CPF at this exact dataHora.
    ''' </summary>
    Public Function RetornaIDOperacao(cpf As String, DataHora As DateTime) As Integer

        Try

            Using banco = New Connection().bancoESocial

                Dim sql As String

                ' The match uses only cpf and dataHora, with no tpAmb filter. If two rows share
                ' both, SingleOrDefault throws, and the catch shows the error and returns 0.
                sql = "SELECT IDOperacao FROM S2400 WHERE cpf = @cpf AND dataHora = @dataHora"

                ' SingleOrDefault on Integer returns 0 when no row matches.
                Dim lista = banco.Query(Of Integer)(sql, New With {Key .cpf = cpf, Key .dataHora = DataHora}).SingleOrDefault

                Return lista
            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)

            ' Nothing converted to Integer is 0, the same value as "not found".
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Without listaNumeroRecibo, builds initial events (indRetif 1, no receipt). With it, builds
    ''' corrections for the listed IdESocial values.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2400Mapping)
        ' Any exception, including one caused by ListESocial or ListFolha returning Nothing, shows
        ' the error and makes the whole method return Nothing, so no partial batch is handed back.
        Try

            Dim enviar As New List(Of S2400Mapping)


            ' Both lists are loaded fresh on every call, through new instances. The batch reflects
            ' the database at this moment and the global Ano, Mes and TipoAmbiente.
            Dim listESocial = New S2400Business().ListESocial
            Dim listFolha = New S2400Business().ListFolha

            If IsNothing(listaNumeroRecibo) Then
                ' With no history at all, every payroll CPF is prepared for sending.
                If listESocial.Count = 0 Then
                    ' All items in one batch share the same header values: indRetif, tpAmb,
                    ' procEmi, verProc, versaoEsocial, usuario, maquina, tpInsc and nrInsc. The
                    ' rest is copied from the payroll item.
                    For Each f In listFolha
                        Dim item = New S2400Mapping
                        item.IDOperacao = OperacaoEvento.INCLUSAO
                        item.indRetif = 1
                        ' nrRecibo is Nothing rather than an empty string, so an initial event
                        ' carries no receipt.
                        item.nrRecibo = Nothing
                        ' tpAmb is the current TipoAmbiente, the same value ListESocial filters
                        ' by. Rows stored from this batch are therefore found on the next read.
                        item.tpAmb = TipoAmbiente
                        item.procEmi = 1
                        item.verProc = VersaoAplicativoEsocial
                        item.versaoEsocial = VersaoEsocial
                        item.usuario = UsuarioBanco
                        item.maquina = Environment.MachineName

                        item.tpInsc = 1
                        ' Keeps the first eight characters of the employer CNPJ, e.g.
                        ' "12345678000199" gives "12345678".
                        item.nrInsc = Mid(CNPJEmpregador, 1, 8)

                        item.IDTrabalhador = f.IDTrabalhador
                        ' Text fields pass through StringOrNothing before Trim. Dates, codes and
                        ' codMunic are copied unchanged. IDTrabalhador keeps the payroll ID that
                        ' Insert later stores with the dependants.
                        item.Cpf = StringOrNothing(f.Cpf).Trim
                        item.nmBenefic = StringOrNothing(f.nmBenefic).Trim
                        item.dtNascto = f.dtNascto
                        item.dtInicio = f.dtInicio
                        item.sexo = StringOrNothing(f.sexo).Trim
                        item.racaCor = f.racaCor
                        item.estCiv = f.estCiv
                        item.incFisMen = f.incFisMen
                        item.tpLograd_brasil = StringOrNothing(f.tpLograd_brasil).Trim
                        item.dscLograd_brasil = StringOrNothing(f.dscLograd_brasil).Trim
                        item.nrLograd_brasil = StringOrNothing(f.nrLograd_brasil).Trim
                        item.complemento_brasil = StringOrNothing(f.complemento_brasil).Trim
                        item.bairro_brasil = StringOrNothing(f.bairro_brasil).Trim
                        item.cep_brasil = StringOrNothing(f.cep_brasil).Trim
                        item.codMunic_brasil = f.codMunic_brasil
                        item.uf_brasil = StringOrNothing(f.uf_brasil).Trim

                        ' The dependant list is assigned by reference and is shared with the
                        ' payroll item.
                        item.listaDependentes = f.listaDependentes

                        enviar.Add(item)
                    Next
                Else
                    ' The branches below build identical items. They differ only in the condition
                    ' that lets a CPF into the batch.
                    For Each item In listFolha
                        Dim _cpf = item.Cpf


                        ' This is an exact match against the latest history CPF, so _cont is 0 or
                        ' 1 whenever ListESocial kept one row per CPF.
                        Dim _cont = (From c In listESocial Where c.Cpf = _cpf).Count
                        If _cont = 0 Then
                            Dim itemInserir = New S2400Mapping
                            itemInserir.IDOperacao = OperacaoEvento.INCLUSAO
                            itemInserir.indRetif = 1
                            itemInserir.nrRecibo = Nothing
                            itemInserir.tpAmb = TipoAmbiente
                            itemInserir.procEmi = 1
                            itemInserir.verProc = VersaoAplicativoEsocial
                            itemInserir.versaoEsocial = VersaoEsocial
                            itemInserir.usuario = UsuarioBanco
                            itemInserir.maquina = Environment.MachineName

                            itemInserir.tpInsc = 1
                            itemInserir.nrInsc = Mid(CNPJEmpregador, 1, 8)

                            itemInserir.IDTrabalhador = item.IDTrabalhador
                            itemInserir.Cpf = StringOrNothing(item.Cpf).Trim
                            itemInserir.nmBenefic = StringOrNothing(item.nmBenefic).Trim
                            itemInserir.dtNascto = item.dtNascto
                            itemInserir.dtInicio = item.dtInicio
                            itemInserir.sexo = StringOrNothing(item.sexo).Trim
                            itemInserir.racaCor = item.racaCor
                            itemInserir.estCiv = item.estCiv
                            itemInserir.incFisMen = item.incFisMen
                            itemInserir.tpLograd_brasil = StringOrNothing(item.tpLograd_brasil).Trim
                            itemInserir.dscLograd_brasil = StringOrNothing(item.dscLograd_brasil).Trim
                            itemInserir.nrLograd_brasil = StringOrNothing(item.nrLograd_brasil).Trim
                            itemInserir.complemento_brasil = StringOrNothing(item.complemento_brasil).Trim
                            itemInserir.bairro_brasil = StringOrNothing(item.bairro_brasil).Trim
                            itemInserir.cep_brasil = StringOrNothing(item.cep_brasil).Trim
                            itemInserir.codMunic_brasil = item.codMunic_brasil
                            itemInserir.uf_brasil = StringOrNothing(item.uf_brasil).Trim

                            itemInserir.listaDependentes = item.listaDependentes
                            enviar.Add(itemInserir)


                        Else

                            ' The count above was at least 1, so this is not Nothing. It throws if
                            ' ListESocial returned two rows for the CPF, and the whole call then
                            ' returns Nothing.
                            Dim itemESocial = (From c In listESocial Where c.Cpf = _cpf).SingleOrDefault
                            Dim envioLoteProcessado = itemESocial.IDTipoRetorno = ESocialTipoRetorno.EnvioRejeitado
                            Dim excluido = itemESocial.excluido

                            ' A CPF already in the history is sent again as a new event only when
                            ' its latest record was rejected or excluded. Processed records and
                            ' those still awaiting processing are skipped.
                            Dim envioLoteProcessadoExcluido = envioLoteProcessado OrElse excluido

                            If envioLoteProcessadoExcluido Then
                                Dim itemInserir = New S2400Mapping
                                itemInserir.IDOperacao = OperacaoEvento.INCLUSAO
                                itemInserir.indRetif = 1
                                itemInserir.nrRecibo = Nothing
                                itemInserir.tpAmb = TipoAmbiente
                                itemInserir.procEmi = 1
                                itemInserir.verProc = VersaoAplicativoEsocial
                                itemInserir.versaoEsocial = VersaoEsocial
                                itemInserir.usuario = UsuarioBanco
                                itemInserir.maquina = Environment.MachineName

                                itemInserir.tpInsc = 1
                                itemInserir.nrInsc = Mid(CNPJEmpregador, 1, 8)

                                itemInserir.IDTrabalhador = item.IDTrabalhador
                                itemInserir.Cpf = StringOrNothing(item.Cpf).Trim
                                itemInserir.nmBenefic = StringOrNothing(item.nmBenefic).Trim
                                itemInserir.dtNascto = item.dtNascto
                                itemInserir.dtInicio = item.dtInicio
                                itemInserir.sexo = StringOrNothing(item.sexo).Trim
                                itemInserir.racaCor = item.racaCor
                                itemInserir.estCiv = item.estCiv
                                itemInserir.incFisMen = item.incFisMen
                                itemInserir.tpLograd_brasil = StringOrNothing(item.tpLograd_brasil).Trim
                                itemInserir.dscLograd_brasil = StringOrNothing(item.dscLograd_brasil).Trim
                                itemInserir.nrLograd_brasil = StringOrNothing(item.nrLograd_brasil).Trim
                                itemInserir.complemento_brasil = StringOrNothing(item.complemento_brasil).Trim
                                itemInserir.bairro_brasil = StringOrNothing(item.bairro_brasil).Trim
                                itemInserir.cep_brasil = StringOrNothing(item.cep_brasil).Trim
                                itemInserir.codMunic_brasil = item.codMunic_brasil
                                itemInserir.uf_brasil = StringOrNothing(item.uf_brasil).Trim

                                itemInserir.listaDependentes = item.listaDependentes
                                enviar.Add(itemInserir)

                            End If


                        End If
                    Next
                End If
            Else
                ' Corrections are built in the order of listaNumeroRecibo, and each entry yields
                ' at most one event.
                For Each linha In listaNumeroRecibo

                    ' Each IdESocial passed in must be the latest record of its CPF. Otherwise
                    ' itemESocial is Nothing, the next line throws, and the whole call returns
                    ' Nothing.
                    Dim itemESocial = (From item In listESocial Where item.IdESocial = linha.IdESocial).SingleOrDefault

                    ' ListFolha builds one item per CPF, so SingleOrDefault finds at most one. A
                    ' CPF absent from this month's payroll gives Nothing.
                    Dim itemFolha = (From f In listFolha Where f.Cpf = itemESocial.Cpf).SingleOrDefault

                    ' A record whose CPF is no longer in the current payroll produces no
                    ' corrective event.
                    If Not IsNothing(itemFolha) Then
                        Dim newItem = New S2400Mapping
                        ' IDOperacao stays INCLUSAO for corrections as well. Only indRetif and
                        ' nrRecibo mark the event as a correction.
                        newItem.IDOperacao = OperacaoEvento.INCLUSAO
                        ' A corrective event: indRetif 2 carries the receipt of the record being
                        ' corrected, while the content comes from the current payroll.
                        newItem.indRetif = 2
                        ' The receipt is whatever UpdateEventoProcessado or DeserializeXML stored
                        ' for that record. For example, a record with numeroRecibo R yields an
                        ' event with indRetif 2 and nrRecibo R.
                        newItem.nrRecibo = itemESocial.numeroRecibo
                        newItem.tpAmb = TipoAmbiente
                        newItem.procEmi = 1
                        newItem.verProc = VersaoAplicativoEsocial
                        newItem.versaoEsocial = VersaoEsocial
                        newItem.usuario = UsuarioBanco
                        newItem.maquina = Environment.MachineName

                        newItem.tpInsc = 1
                        newItem.nrInsc = Mid(CNPJEmpregador, 1, 8)

                        newItem.IDTrabalhador = itemFolha.IDTrabalhador
                        newItem.Cpf = StringOrNothing(itemFolha.Cpf).Trim
                        newItem.nmBenefic = StringOrNothing(itemFolha.nmBenefic).Trim
                        newItem.dtNascto = itemFolha.dtNascto
                        newItem.dtInicio = itemFolha.dtInicio
                        newItem.sexo = StringOrNothing(itemFolha.sexo).Trim
                        newItem.racaCor = itemFolha.racaCor
                        newItem.estCiv = itemFolha.estCiv
                        newItem.incFisMen = itemFolha.incFisMen
                        newItem.tpLograd_brasil = StringOrNothing(itemFolha.tpLograd_brasil).Trim
                        newItem.dscLograd_brasil = StringOrNothing(itemFolha.dscLograd_brasil).Trim
                        newItem.nrLograd_brasil = StringOrNothing(itemFolha.nrLograd_brasil).Trim
                        newItem.complemento_brasil = StringOrNothing(itemFolha.complemento_brasil).Trim
                        newItem.bairro_brasil = StringOrNothing(itemFolha.bairro_brasil).Trim
                        newItem.cep_brasil = StringOrNothing(itemFolha.cep_brasil).Trim
                        newItem.codMunic_brasil = itemFolha.codMunic_brasil
                        newItem.uf_brasil = StringOrNothing(itemFolha.uf_brasil).Trim

                        ' The dependants also come from the current payroll, and the list is
                        ' shared by reference with the ListFolha item.
                        newItem.listaDependentes = itemFolha.listaDependentes

                        enviar.Add(newItem)

                    End If

                Next
            End If

            ' Nothing in this method writes to the database. The items are only built and returned
            ' to the caller.
            Return enviar

        Catch ex As Exception

            MsgBox(ex.ToString)

            Return Nothing
        End Try
    End Function


    Function UpdateEventoAceito(s2400 As S2400Mapping) As Boolean
        ' The method returns True whenever Execute completes, even if no logXml row has that id.
        ' Only an exception gives False.
        Try
            Dim sql As String

            Using banco = New Connection().bancoESocial

                ' Writes the protocol to logXml, not to S2400, matching logXml.id against
                ' IdESocial.
                sql = "UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial"

                ' @protocolo and @idESocial are read from the Protocolo and IdESocial members of
                ' s2400.
                Dim ret = banco.Execute(sql, s2400)


                Return True
            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)

            Return False
        End Try
    End Function

    Function ListESocialSucesso() As List(Of S2400Mapping)
        Try
            ' The return-type and excluido filters apply after the latest row has been chosen. A
            ' CPF whose latest row is not type 1 is left out entirely, so rows of type 1 at 09:00
            ' and type 2 at 10:00 give nothing for that CPF. excluido <> 1 also drops rows where
            ' excluido is NULL.
            Using banco = New Connection().bancoESocial

                Dim sql As String

                ' Latest record per CPF, restricted to return type 1 and not excluded, oldest
                ' first.
                sql = "SELECT S2400.* FROM S2400 INNER JOIN( SELECT S2400.cpf, MAX ( datahora) AS datahora FROM S2400 " &
                    "WHERE tpAmb = " & TipoAmbiente &
                    " GROUP BY cpf ) AS tb1 ON S2400.cpf = tb1.cpf AND S2400.dataHora = tb1.datahora " &
                    "WHERE S2400.idTipoRetorno = 1 AND S2400.excluido <> 1 " &
                    "ORDER BY S2400.dataHora"

                ' The list is returned without dependants, unlike the list from ListESocial.
                Dim listaESocial = banco.Query(Of S2400Mapping)(sql).ToList
                Return listaESocial
            End Using


        Catch ex As Exception

            MsgBox(ex.ToString)

            Return Nothing
        End Try

    End Function

    Function LimpaBase() As Boolean
        Try
            Using banco = New Connection().bancoESocial


                Dim sql As String

                ' Always clears rows with tpAmb 2, whatever the current TipoAmbiente. True only if
                ' at least one row was deleted.
                sql = "delete from S2400 where tpAmb = 2"

                Dim ret = banco.Execute(sql) <> 0

                ' The result is False both when the delete fails and when there were no rows to
                ' delete.
                Return ret
            End Using


        Catch ex As Exception

            MsgBox(ex.ToString)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads a stored send/return document and rebuilds the event from it. The record is inserted
    ''' only when its IdESocial is not stored yet, so importing the same document twice adds
    ''' nothing.
    ''' </summary>
    Function DeserializeXML(xml As String) As S2400Mapping
        ' Malformed XML, a missing evento, eSocial, recibo or recepcao element, or any other
        ' exception ends in the catch, which shows the error and returns Nothing.
        Try
            Dim docXml = XDocument.Parse(xml)

            ' Takes the first element named "evento" at any depth, whatever its namespace.
            Dim element = GetElement(docXml, "evento")

            ' contentXmlString keeps the full XML of the event element. This text is what the log
            ' stores as the sent event.
            Dim contentXmlString = element.ToString
            ' Parsing the element's text gives a standalone document, so the next GetElement
            ' searches only inside this event.
            Dim sanitarString = XDocument.Parse(contentXmlString)

            ' The eSocial element inside the event is parsed again on its own, so ReadXml receives
            ' a document whose root is eSocial.
            Dim eSocial = GetElement(sanitarString, "eSocial")
            Dim eSocialContentString = eSocial.ToString
            Dim eSocialSanitar = XDocument.Parse(eSocialContentString)

            Dim WS_Retorno_Contet = New DataSet()
            ' DataSet.ReadXml infers one table per repeated or nested element. The lookups below
            ' are therefore by element name.
            WS_Retorno_Contet.ReadXml(eSocialSanitar.CreateReader)

            ' With no "recibo" element this is Nothing, the next line throws, and the method
            ' returns Nothing.
            Dim elementRecibo = GetElement(docXml, "recibo")

            ' The receipt goes through the same three steps: find recibo in the whole document,
            ' parse it again on its own, then take the eSocial element inside it.
            Dim contentXmlStringRECIBO = elementRecibo.ToString
            Dim sanitarStringRECIBO = XDocument.Parse(contentXmlStringRECIBO)

            Dim eSocialRECIBO = GetElement(sanitarStringRECIBO, "eSocial")
            Dim eSocialContentStringRECIBO = eSocialRECIBO.ToString
            Dim eSocialSanitarRECIBO = XDocument.Parse(eSocialContentStringRECIBO)

            Dim ws_RetornoRECIBO = New DataSet()
            ws_RetornoRECIBO.ReadXml(eSocialSanitarRECIBO.CreateReader)

            Dim item As New S2400Mapping
            item.usuario = UsuarioBanco
            item.maquina = Environment.MachineName

            ' The recepcao table supplies the reception time and the batch protocol.
            ' DataSet.Tables returns Nothing for an unknown name, so a document without recepcao
            ' throws at the loop.
            Dim tb_Recibo_Recepcao = ws_RetornoRECIBO.Tables("recepcao")

            ' Each loop over a one-row table keeps the last row's value.
            For Each row As DataRow In tb_Recibo_Recepcao.Rows
                ' Normalised to "yyyy-MM-dd HH:mm:ss" before being stored as DataHora.
                Dim recepcao = CDate(row("dhRecepcao")).ToString("yyyy-MM-dd HH:mm:ss")
                item.DataHora = recepcao
            Next

            Dim tb_Recibo_Recepcao2 = ws_RetornoRECIBO.Tables("recepcao")

            For Each row As DataRow In tb_Recibo_Recepcao2.Rows
                Dim protocolo = row("protocoloEnvioLote").ToString
                item.Protocolo = protocolo
            Next

            ' The receipt table may be absent, and this is checked. numeroRecibo then stays unset,
            ' and the item is treated as rejected below.
            Dim tb_Recibo_Recibo = ws_RetornoRECIBO.Tables("recibo")
            If Not IsNothing(tb_Recibo_Recibo) Then
                For Each row As DataRow In tb_Recibo_Recibo.Rows
                    Dim numeroRecibo = row("nrRecibo").ToString
                    item.numeroRecibo = numeroRecibo
                Next
            End If

            ' A receipt number marks the event as processed (1) and stores the receipt XML.
            ' Without one the type is 2 and no message is kept.
            If Not String.IsNullOrEmpty(item.numeroRecibo) Then
                item.IDTipoRetorno = TipoRetorno.SUCESSO
                item.mensagemProcessamento = eSocialContentStringRECIBO
            Else
                item.IDTipoRetorno = TipoRetorno.REJEITADOS
            End If

            ' These values are set for every imported item: not excluded, an inclusion, and
            ' retornoProcessamento True even when the type is REJEITADOS.
            item.excluido = False
            item.IDOperacao = OperacaoEvento.INCLUSAO
            item.retornoProcessamento = True
            item.versaoEsocial = VersaoEsocial

            Dim tb_evtPJ = WS_Retorno_Contet.Tables("evtCdBenefIn")
            If Not IsNothing(tb_evtPJ) Then
                For Each row As DataRow In tb_evtPJ.Rows
                    item.IdESocial = row("id").ToString
                Next
            End If

            ' Without an event id nothing is inserted or logged.
            If String.IsNullOrEmpty(item.IdESocial) Then
                ' The method returns here, before the payroll lookups and the insert, so an event
                ' without an id is neither stored nor logged.
                Return Nothing
            End If


            ' ideEvento and ideEmpregador are not checked for Nothing. If either is absent, the
            ' method returns Nothing.
            Dim tb_ideEvento = WS_Retorno_Contet.Tables("ideEvento")
            For Each row As DataRow In tb_ideEvento.Rows
                item.indRetif = row("indRetif").ToString
                ' Optional elements are read only when ReadXml created the column, since indexing
                ' a missing column throws.
                If row.Table.Columns.Contains("nrRecibo") Then
                    item.nrRecibo = row("nrRecibo").ToString
                End If
                item.tpAmb = row("tpAmb").ToString
                item.procEmi = row("procEmi").ToString
                item.verProc = row("verProc").ToString
            Next

            Dim tb_ideEmpregador = WS_Retorno_Contet.Tables("ideEmpregador")
            For Each row As DataRow In tb_ideEmpregador.Rows
                item.tpInsc = row("tpInsc").ToString
                item.nrInsc = row("nrInsc").ToString
            Next

            ' Without a beneficiario table, Cpf, the name and the dates stay unset and the payroll
            ' lookup is skipped, so IDTrabalhador keeps its default.
            Dim tb_beneficiario = WS_Retorno_Contet.Tables("beneficiario")
            If Not IsNothing(tb_beneficiario) Then
                For Each row As DataRow In tb_beneficiario.Rows
                    ' Cpf and nmBenefic are trimmed because BuscaIDTrabalhador compares them
                    ' exactly with the payroll values.
                    item.Cpf = row("cpfBenef").ToString.Trim
                    item.nmBenefic = row("nmBenefic").ToString.Trim
                    item.dtNascto = row("dtNascto").ToString
                    ' Looks up the payroll ID using the current Ano/Mes, so a beneficiary absent
                    ' from that month gets 0.
                    item.IDTrabalhador = BuscaIDTrabalhador(item.Cpf, item.nmBenefic, item.dtNascto)
                    item.dtInicio = row("dtInicio").ToString

                    ' sexo, estCiv and dtIncFisMen are optional and are read only when present.
                    ' dtInicio, racaCor and incFisMen are read directly and throw if they are
                    ' missing.
                    If row.Table.Columns.Contains("sexo") Then
                        item.sexo = row("sexo").ToString
                    End If

                    item.racaCor = row("racaCor").ToString

                    If row.Table.Columns.Contains("estCiv") Then
                        item.estCiv = row("estCiv").ToString
                    End If

                    item.incFisMen = row("incFisMen").ToString

                    If row.Table.Columns.Contains("dtIncFisMen") Then
                        item.dtIncFisMen = row("dtIncFisMen").ToString
                    End If
                Next
            End If


            ' tpLograd, complemento and bairro are optional. The other address fields are required
            ' whenever a brasil element exists.
            Dim tb_Brasil = WS_Retorno_Contet.Tables("brasil")
            If Not IsNothing(tb_Brasil) Then
                For Each row As DataRow In tb_Brasil.Rows

                    If row.Table.Columns.Contains("tpLograd") Then
                        item.tpLograd_brasil = row("tpLograd").ToString
                    End If
                    item.dscLograd_brasil = row("dscLograd").ToString
                    item.nrLograd_brasil = row("nrLograd").ToString

                    If row.Table.Columns.Contains("complemento") Then
                        item.complemento_brasil = row("complemento").ToString
                    End If

                    If row.Table.Columns.Contains("bairro") Then
                        item.bairro_brasil = row("bairro").ToString
                    End If

                    item.cep_brasil = row("cep").ToString
                    item.codMunic_brasil = row("codMunic").ToString
                    item.uf_brasil = row("uf").ToString

                Next
            End If

            ' The list is assigned even when it is empty, so Insert receives a listaDependentes
            ' that is not Nothing from this path.
            Dim listaDepThread As New List(Of S2400Dependente)


            Dim tb_dependentes = WS_Retorno_Contet.Tables("dependente")
            If Not IsNothing(tb_dependentes) Then

                ' Each dependant is stamped with the event's IdESocial and the holder's
                ' IDTrabalhador before its code is looked up. Insert then links it to this header.
                For Each row As DataRow In tb_dependentes.Rows

                    Dim depTemp = New S2400Dependente
                    depTemp.IDEsocial = item.IdESocial

                    depTemp.IDTrabalhador = item.IDTrabalhador
                    depTemp.tpDep = row("tpDep").ToString
                    depTemp.nmDep = row("nmDep").ToString
                    depTemp.dtNascto = row("dtNascto").ToString
                    ' Depends on IDTrabalhador found above. If that is 0, no dependant can match.
                    depTemp.IDDependente = BuscaIDDependente(item.IDTrabalhador, depTemp.nmDep, depTemp.dtNascto)

                    If row.Table.Columns.Contains("cpf") Then
                        depTemp.cpf = row("cpf").ToString
                    End If

                    If row.Table.Columns.Contains("sexoDep") Then
                        depTemp.sexoDep = row("sexoDep").ToString
                    End If

                    ' depIRRF and incFisMen are read without a column check and throw if the
                    ' document lacks them. cpf and sexoDep are optional.
                    depTemp.depIRRF = row("depIRRF").ToString


                    depTemp.incFisMen = row("incFisMen").ToString

                    listaDepThread.Add(depTemp)
                Next
            End If

            item.listaDependentes = listaDepThread

            If Not IsNothing(item) Then

                ' A failed check returns -1, which is not read here as "not stored yet".
                Dim cont = VerificaRegitroS2400(item.IdESocial)

                ' A count of 1 or more means this IdESocial was imported before. In that case
                ' nothing is written and only the item is returned.
                If cont = 0 Then

                    ' Insert receives the return type chosen from the receipt above, so an
                    ' imported rejection is stored with the rejected type. The log is written only
                    ' after a successful insert.
                    If Insert(item, item.IDTipoRetorno) Then

                        ' The log keeps the raw event and receipt XML keyed by IdESocial.
                        Utils.InsertLog(item.IdESocial.ToString, "S2400", contentXmlString, eSocialContentStringRECIBO, item.DataHora, item.Protocolo)
                    End If
                End If



            End If

            ' The item is returned whether it was newly stored or was already present.
            Return item

        Catch ex As Exception

            MsgBox(ex.ToString)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the payroll ID by exact CPF, name and birth date within the current Ano/Mes.
    ''' </summary>
    Public Function BuscaIDTrabalhador(cpf As String, nome As String, dataNascimento As DateTime) As Integer
        ' Each call loads the whole month's beneficiary list and filters it in memory.
        ' DeserializeXML calls this once per imported document.
        Try

            Using banco = New Connection().banco

                Dim sql As String

                ' The month and the filters are the same as in ListFolha's beneficiary query, so a
                ' CPF left out there cannot be found here either.
                sql = "SELECT DISTINCT " &
                    "afpai09.CPF AS cpf, " &
                    "AFPAI09.NOME AS nmBenefic, " &
                    "AFPAI09.DTNASC AS dtNascto, " &
                    "AFPAI09.ID as IDTrabalhador " &
                    "FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa " &
                    "WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND AFPAI07.TIPMOVTO IN(6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.NaoGerarEsocial = 0 AND afpai07.ATIVID = 0 " &
                    "AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S') " &
                    "ORDER BY afpai09.cpf"

                Dim listaFolha = banco.Query(Of S2400Mapping)(sql, New With {Key .ano = Ano, Key .mes = Mes}).ToList

                Dim result As Integer

                ' With no match, FirstOrDefault is Nothing and reading IDTrabalhador throws. The
                ' catch then shows the error and returns 0.
                result = (From item In listaFolha Where item.Cpf = cpf And item.nmBenefic = nome And item.dtNascto = dataNascimento).FirstOrDefault.IDTrabalhador

                Return result

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds the dependant code by holder ID, exact name and birth date within the current Ano/Mes.
    ''' A missing match ends in the catch and returns 0.
    ''' </summary>
    Public Function BuscaIDDependente(IDTrabalhador As Integer, nomeDependente As String, dataNascimento As DateTime) As Integer
        ' DeserializeXML calls this once per dependant, and each call runs the full month query
        ' again.
        Try


            Using banco = New Connection().banco

                Dim sql As String

                ' This is the same query as ListFolha's dependant list, so the IDDependente found
                ' here is the one ListFolha would attach to the same dependant.
                sql = "SELECT " &
                        "afpai09.CPF AS cpf, " &
                        "AFPAI09.ID AS IDTrabalhador, " &
                        "AFPAI08.CODIGO AS IDDependente, " &
                        "CASE " &
                        "WHEN lEN( AFPAI08.TipoDependente) = 1 THEN CONVERT( NVARCHAR, '0' + CONVERT ( NVARCHAR, AFPAI08.TipoDependente ) ) " &
                        "WHEN LEN( AFPAI08.TipoDependente ) > 1 THEN CONVERT ( NVARCHAR, AFPAI08.TipoDependente ) END AS tpDep, " &
                        "AFPAI08.NomDep AS nmDep, " &
                        "AFPAI08.DTNASC AS dtNascto, " &
                        "CASE WHEN AFPAI08.CPF = '' THEN NULL ELSE AFPAI08.CPF END AS cpfDep, " &
                        "AFPAI08.SEXO AS sexoDep, " &
                        "CASE " &
                        "WHEN AFPAI08.DEPENIR = 'P' OR AFPAI08.DEPENIR = 'S' THEN 'S' " &
                        "WHEN AFPAI08.DEPENIR = 'N' THEN 'N' END AS depIRRF, " &
                        "AFPAI08.DEPDEFFIS AS incFisMen " &
                        "FROM AFPAI09 INNER JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP and AFPAI07.CODFIRMA = AFPAI09.CODFIRMA and AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "INNER JOIN AFPAI08 ON AFPAI07.CODEMP = AFPAI08.CODEMP and AFPAI07.CODFIRMA = AFPAI08.CODFIRMA and AFPAI07.CHAPA = AFPAI08.CHAPA and AFPAI07.ANO = AFPAI08.ANO and AFPAI07.MES = AFPAI08.MES " &
                        "WHERE AFPAI08.ANO = @ano AND AFPAI08.MES = @mes AND AFPAI07.NaoGerarEsocial = 0 	AND AFPAI07.ATIVID <> 1 " &
                        "AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' ) "

                Dim listaDependentes = banco.Query(Of S2400Dependente)(sql, New With {Key .ano = Ano, Key .mes = Mes}).ToList


                Dim result As Integer

                ' FirstOrDefault takes the first matching row. If one holder has two dependants
                ' with the same name and birth date, the first row's code is returned.
                result = (From dep In listaDependentes Where dep.IDTrabalhador = IDTrabalhador And dep.nmDep = nomeDependente And dep.dtNascto = dataNascimento).FirstOrDefault.IDDependente

                Return result

            End Using
        Catch ex As Exception

            MsgBox(ex.ToString)

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Count of stored S2400 rows with this idEsocial; 0 means not yet stored.
    ''' </summary>
    Public Function VerificaRegitroS2400(idEsocial As String) As Integer
        Try
            Using banco = New Connection().bancoESocial


                ' The count covers both tpAmb values, so an IdESocial already stored in either
                ' environment counts as present.
                Dim sql As String = "select count(*) from s2400 where idEsocial = @idEsocial"

                Dim lista = banco.Query(Of Integer)(sql, New With {Key .idEsocial = idEsocial}).SingleOrDefault

                Return lista
            End Using


        Catch ex As Exception

            MsgBox(ex.ToString)

            ' -1 keeps a failed check apart from a real 0, because DeserializeXML inserts only
            ' when the count is 0.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Depth-first, in document order. Compares only the local name, so any namespace matches, and
    ''' returns Nothing when absent.
    ''' </summary>
    Public Function GetElement(doc As XDocument, elementName As String) As XElement
        ' DescendantNodes also yields text and comment nodes, so the type test comes before the
        ' cast.
        For Each node In doc.DescendantNodes
            If TypeOf node Is XElement Then
                Dim element = CType(node, XElement)
                ' String.Equals here is ordinal and case-sensitive, so "Evento" would not match
                ' "evento".
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function


End Class
