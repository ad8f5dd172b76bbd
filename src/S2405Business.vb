Imports Dapper
Imports System.Data.SqlClient

''' <summary>
''' Builds and stores the S2405 beneficiary-change event. Payroll data (folha) is compared per CPF
''' with the latest stored S2405 record and with the S2400 record. A beneficiary gets an event only
''' when one of the compared fields or the dependant list differs.
''' </summary>
Public Class S2405Business
    ''' <summary>
    ''' Returns a one-item list built from literal values, with six dependants whose names end in 00
    ''' to 05. On any exception it returns Nothing.
    ''' </summary>
    Public Function [Get]() As List(Of S2405Mapping)
        ' Every value here is a literal. indRetif 1 and procEmi 1 match what RETORNA_DADOS sets
        ' for an original event, but tpAmb is fixed at 2 instead of following TipoAmbiente, and
        ' the CPF, address and dependants never vary between calls.
        Try
            Using conn = New Connection().banco
                Dim Tabela = ""

                Dim list As List(Of S2405Mapping) = New List(Of S2405Mapping)()

                Dim s2405 As S2405Mapping = New S2405Mapping()
                s2405.indRetif = 1
                s2405.nrRecibo = ""
                s2405.tpAmb = 2
                s2405.procEmi = 1
                ' verProc is the only value read from shared state, so the record carries the same
                ' application version that RETORNA_DADOS writes into real records.
                s2405.verProc = VersaoAplicativoEsocial
                s2405.tpInsc = 1
                s2405.nrInsc = "12345678"
                s2405.Cpf = "12345678909"
                ' dtAlteracao is given directly in yyyy-MM-dd form, the same layout RETORNA_DADOS
                ' builds its data string in before converting it.
                s2405.dtAlteracao = "2020-01-01"
                s2405.nmBenefic = "nome teste"
                s2405.sexo = "M"
                s2405.racaCor = 6
                s2405.estCiv = 2
                s2405.incFisMen = "S"
                s2405.tpLograd_brasil = "AD"
                s2405.dscLograd_brasil = "teste de dscLograd"
                s2405.nrLograd_brasil = "S/N"
                s2405.complemento_brasil = "Teste de complemento"
                s2405.bairro_brasil = "Centro"
                s2405.cep_brasil = "15265000"
                s2405.codMunic_brasil = 3557154
                s2405.uf_brasil = "SP"

                Dim listaDependente As List(Of S2405Dependente) = New List(Of S2405Dependente)
                ' All six dependants share one cpfDep, birth date and sex. Each has depIRRF "S",
                ' which is also the only depIRRF value ListFolha can return, because its dependant
                ' query keeps just DEPENIR 'S' or 'P'.
                For i As Integer = 0 To 5
                    Dim dependente As S2405Dependente = New S2405Dependente()
                    dependente.tpDep = "01"
                    dependente.nmDep = "nome do dependente 0" & i
                    dependente.dtNascto = "2000-12-25"
                    dependente.cpfDep = "98765432100"
                    dependente.sexoDep = "M"
                    dependente.depIRRF = "S"
                    dependente.incFisMen = "S"
                    listaDependente.Add(dependente)
                Next

                ' These dependants leave IDDependente, IDTrabalhador, Cpf and IDEsocial at their
                ' defaults. Insert fills only IDEsocial, from the parent record, before writing
                ' them.
                s2405.listaDependentes = listaDependente

                list.Add(s2405)

                Return list
            End Using
        Catch ex As Exception
            ' Failure yields Nothing, not an empty list. Unlike the other methods, no message box
            ' is shown, so the caller sees nothing but the missing result.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes one S2405 row and then one S2405Dependentes row per dependant. IDTipoRetoro is placed
    ''' in the statement as a number, and excluido always starts at 0.
    ''' </summary>
    Public Function Insert(ByVal s2405 As S2405Mapping, ByVal IDTipoRetoro As Integer) As Boolean
        ' Parent and dependant rows are written in one transaction. A caller sees either the event
        ' with all its dependants stored, or, on any exception, nothing stored and False.
        Try

            ' Payroll reads go through New Connection().banco, while this and every other read or
            ' write of stored events goes through bancoESocial.
            Using con As SqlConnection = New Connection().bancoESocial
                ' BeginTransaction needs an open connection. Dapper opens a closed connection on
                ' its own for a single Execute, but not for a transaction, so the state check has
                ' to come first.
                If con.State = ConnectionState.Closed Then con.Open()
                Using tran = con.BeginTransaction()
                Dim sql As String

                ' Only IDTipoRetoro and the 0 for excluido are written into the text. For example,
                ' IDTipoRetoro 3 gives "..., @maquina, 3, @IDOperacao, ...". Every @name is filled
                ' from the property of that name on s2405, so IdESocial, dataHora and the other
                ' identifiers must already be set by the caller.
                sql = "INSERT INTO S2405" &
                              "( idesocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, Cpf, dtAlteracao, nmBenefic, sexo, racaCor, estCiv, incFisMen, tpLograd_brasil, dscLograd_brasil, nrLograd_brasil, complemento_brasil, bairro_brasil, cep_brasil, codMunic_brasil, uf_brasil, tpAmb, verProc, versaoEsocial, excluido, IDTrabalhador, nrRecibo, tpInsc, nrInsc, indRetif, procEmi)" &
                              " VALUES (" &
                              " @idesocial, @protocolo, @retornoProcessamento, @mensagemProcessamento,@dataHora, @usuario, @maquina, " & IDTipoRetoro & ", @IDOperacao, @numeroRecibo, @Cpf, @dtAlteracao, @nmBenefic, @sexo, @racaCor, @estCiv, @incFisMen, @tpLograd_brasil, @dscLograd_brasil, @nrLograd_brasil, @complemento_brasil, @bairro_brasil, @cep_brasil, @codMunic_brasil, @uf_brasil, @tpAmb, @verProc, @versaoEsocial, 0, @IDTrabalhador, @nrRecibo, @tpInsc, @nrInsc, @indRetif, @procEmi" &
                              ")"

                ' Execute returns the affected row count. Converted to Boolean, 1 becomes True and
                ' 0 becomes False. Only this parent insert decides the return value.
                Dim retorno As Boolean = con.Execute(sql, s2405, tran)

                ' listaDependentes must not be Nothing. Each dependant insert runs in the same
                ' transaction, so if one throws, the parent row and earlier dependants
                ' are rolled back and False is returned.
                For Each dependente As S2405Dependente In s2405.listaDependentes
                    ' Dependants are linked to the parent only through idEsocial. ListESocial and
                    ' BuscaUltimoRegistro load them back by that key.
                    dependente.IDEsocial = s2405.IdESocial

                    ' The cpf and IDTrabalhador columns come from the dependant object itself. For
                    ' dependants built by ListFolha, cpf is the beneficiary's CPF and
                    ' IDTrabalhador is the AFPAI09 ID of the worker row they were read with.
                    Dim sqlDependente = "INSERT INTO S2405Dependentes" &
                              " (idEsocial, tpDep, nmDep, dtNascto, cpfDep, sexoDep, depIRRF, incFisMen, IDTrabalhador, IDDependente, cpf)" &
                              " VALUES ( @idEsocial, @tpDep, @nmDep, @dtNascto, @cpfDep, @sexoDep, @depIRRF, @incFisMen, @IDTrabalhador, @IDDependente, @cpf)"

                    ' The row count of each dependant insert is ignored. Only an exception changes
                    ' the outcome, and it sends control to the catch before Commit runs.
                    con.Execute(sqlDependente, dependente, tran)
                Next

                ' Commit comes only after the loop ends. If Commit is never reached, disposing the
                ' transaction at the end of the Using block discards the uncommitted inserts.
                tran.Commit()
                Return retorno
                End Using
            End Using

        Catch ex As Exception
            ' The full exception text goes to a modal message box, so the call does not return
            ' False until the user closes it.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores a processing result by IdESocial. Returns True whenever no exception occurs, even if
    ''' no row matches.
    ''' </summary>
    Public Function UpdateEventoProcessado(ByVal idTipoRetorno As Integer, ByVal retornoProcessamento As Boolean, ByVal IdESocial As String, ByVal mensagemProcessamento As String, ByVal numeroRecibo As String) As Boolean
        ' Both branches run one UPDATE keyed on IdESocial. They differ only in whether
        ' numeroRecibo is in the SET list.
        Try
            ' The connection is never opened here. Dapper opens and closes it around each Execute.
            Using con As SqlConnection = New Connection().bancoESocial

                ' numeroRecibo is written only when retornoProcessamento is True. On a failed
                ' result, any receipt already stored is left untouched.
                If retornoProcessamento Then
                    Dim sql As String = "UPDATE S2405" &
                    " SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo" &
                     " WHERE IdESocial = @IdESocial"

                    ' The anonymous type takes its member names from the method's parameters, and
                    ' Dapper turns those names into the @ parameters. Renaming a parameter
                    ' therefore also renames the value the SQL must refer to.
                    Dim retorno = con.Execute(sql, New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    ' The affected-row count in retorno is not checked, so an IdESocial that
                    ' matches no row still ends in True.
                    Return True
                Else
                    Dim sql As String = "UPDATE S2405" &
                   " SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno" &
                    " WHERE IdESocial = @IdESocial"

                    ' Here retornoProcessamento is always False, so the row is marked as failed
                    ' with the new message and return type, and the receipt column is not part of
                    ' the statement.
                    Dim retorno = con.Execute(sql, New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True
                End If
            End Using


        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns, per CPF, the row with the latest dataHora in the current environment that is not
    ''' excluded, each with its dependants. Rows with excluido NULL are also filtered out, because
    ''' NULL &lt;&gt; 1 is not true.
    ''' </summary>
    Public Function ListESocial() As List(Of S2405Mapping)
        ' The result is the baseline that mostraGridS2405 and RETORNA_DADOS compare payroll
        ' against, one record per CPF with its dependants attached.
        Try

            Using conn = New Connection().bancoESocial

                ' TipoAmbiente is joined into the text as its value. The inner query finds, per
                ' cpf, the latest datahora among rows of that environment that are not excluded.
                ' The outer join then takes every S2405 row with that cpf and dataHora, without
                ' repeating the environment or excluido conditions.
                Dim SQL = "SELECT S2405.* FROM S2405 INNER JOIN ( SELECT S2405.cpf, MAX ( datahora) AS datahora FROM S2405 WHERE tpAmb = " & TipoAmbiente & " AND excluido <> 1 GROUP BY cpf ) AS tb1 ON S2405.cpf = tb1.cpf AND S2405.dataHora = tb1.datahora"
                ' ToList reads every row before the loop starts, so the same connection is free to
                ' run the dependant queries below.
                Dim list As List(Of S2405Mapping) = conn.Query(Of S2405Mapping)(sql:=SQL).ToList

                For Each item As S2405Mapping In list
                    ' Dependants are loaded with one query per returned record.
                    SQL = "SELECT * FROM S2405Dependentes WHERE idESocial = @IdESocial"
                    ' Dependants are matched only by idESocial. For N beneficiaries this makes N
                    ' extra round trips on the same connection.
                    Dim listD As List(Of S2405Dependente) = conn.Query(Of S2405Dependente)(sql:=SQL, param:=New With {item.IdESocial}).ToList
                    item.listaDependentes = listD
                Next

                ' With no stored rows the result is an empty list, and every CPF then counts as
                ' having no S2405 record.
                Return list
            End Using


        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds one record per distinct payroll CPF of the month, with beneficiary data, address and
    ''' income-tax dependants, from four queries joined in memory by CPF. Any query or conversion
    ''' error returns Nothing.
    ''' </summary>
    Public Function ListFolha() As List(Of S2405Mapping)
        ' Four independent queries read the month's payroll. The CPF list sets which beneficiaries
        ' exist, and the other three lists are searched by CPF to fill each one.
        Try
            ' This reads the payroll database through banco, not bancoESocial.
            Using conn = New Connection().banco

                Dim list As List(Of S2405Mapping) = New List(Of S2405Mapping)

                ' Ano and Mes are converted with CInt. A non-numeric value throws here, and the
                ' method returns Nothing.
                Dim parametros = New With {.Ano = CInt(Ano), .Mes = CInt(Mes)}

                ' This list alone decides which CPFs are returned. Only this query drops CPFs
                ' marked PensaoJudicial = 'S', so rows for those CPFs in the later lists are never
                ' read. The WHERE conditions on AFPAI07 also drop AFPAI09 rows with no AFPAI07
                ' match, so this left join keeps only matched rows.
                Dim SQL As String = "SELECT DISTINCT AFPAI09.cpf FROM AFPAI09 " &
                    "LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa " &
                    "WHERE AFPAI07.ano = @Ano AND AFPAI07.mes = @Mes " &
                    "AND AFPAI07.TIPMOVTO IN(6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.NaoGerarEsocial = 0 " &
                    "AND afpai07.ATIVID = 0 AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S')"

                ' Only Cpf is filled on these records. The DISTINCT on cpf alone means each CPF
                ' appears once, so the loop below builds exactly one record per CPF.
                Dim listCPF As List(Of S2405Mapping) = conn.Query(Of S2405Mapping)(sql:=SQL, param:=parametros).ToList


                ' matricula is CHAPA, then "-", then CodigoEstabelecimento, for example CHAPA 1234
                ' gives "1234-" followed by the code. dtInicio is the admission date, raised to
                ' DataObrigatoriedadeFase2 for anyone admitted on or before it. Ordering by cpf
                ' and then ID makes the lookups below take the lowest-ID row for each CPF.
                SQL = "SELECT distinct AFPAI09.ID AS IDTrabalhador, cast(AFPAI09.CHAPA as nvarchar(255)) + '-" & CodigoEstabelecimento & "' AS matricula, afpai09.CPF AS cpf, AFPAI09.NOME AS nmBenefic, AFPAI09.DTNASC AS dtNascto, " &
                    "case WHEN AFPAI07.DTAADMISSAO <= '" & DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' THEN '" & DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' ELSE AFPAI07.DTAADMISSAO END as dtInicio, " &
                    "AFPAI09.SEXO AS sexo, " &
                    "CASE WHEN AFPAI09.COR = 2 THEN 1 WHEN AFPAI09.COR = 4 THEN 2 WHEN AFPAI09.COR = 8 THEN 3 WHEN AFPAI09.COR = 6 THEN 4 WHEN AFPAI09.COR = 0 THEN 5 END AS racaCor, " &
                    "CASE WHEN AFPAI09.ESTCIVIL = 'S' THEN 1 WHEN AFPAI09.ESTCIVIL = 'C' THEN 2 WHEN AFPAI09.ESTCIVIL = 'I' THEN 3 WHEN AFPAI09.ESTCIVIL = 'D' THEN 4 WHEN AFPAI09.ESTCIVIL = 'V' THEN 5 END AS estCiv, " &
                    "'N' AS incFisMen " &
                    "FROM AFPAI09 " &
                    "LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa " &
                    "WHERE AFPAI07.ano = @Ano AND AFPAI07.mes = @Mes AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24)  and AFPAI07.NaoGerarEsocial = 0 and afpai07.ATIVID = 0 order by afpai09.cpf asc, AFPAI09.ID"

                ' COR or ESTCIVIL values outside those listed in the CASE expressions give NULL
                ' for racaCor or estCiv. DISTINCT covers all selected columns, so one worker with
                ' two movement rows that differ in admission date yields two rows for the same
                ' CPF, and only the first by ID is read below.
                Dim list0 As List(Of S2405Mapping) = conn.Query(Of S2405Mapping)(sql:=SQL, param:=parametros).ToList


                ' Address rows come from AFPAI07 left-joined to AFPAI09, so AFPAI09 columns may be
                ' NULL, and a NULL cpf matches no CPF below. TipoLogradouro '' becomes NULL and
                ' Numero '0' becomes 'S/N'. CEP and EXT_CEP are concatenated, for example '15265'
                ' and '000' give '15265000'. If either part is NULL, cep_brasil is NULL.
                SQL = "SELECT distinct  AFPAI09.ID, AFPAI09.cpf, " &
                             "CASE WHEN AFPAI09.TipoLogradouro = '' THEN NULL ELSE AFPAI09.TipoLogradouro END AS tpLograd_brasil, " &
                             "AFPAI09.ENDERECO AS dscLograd_brasil, " &
                             "CASE WHEN AFPAI09.Numero = '0' THEN 'S/N' ELSE AFPAI09.Numero END AS nrLograd_brasil, " &
                             "AFPAI09.Complemento AS complemento_brasil, " &
                             "AFPAI09.BAIRRO AS bairro_brasil, " &
                             "cast(AFPAI09.CEP as nvarchar(255)) + cast(AFPAI09.EXT_CEP as nvarchar(3)) AS cep_brasil, " &
                             "cast(AFPAI09.CodigoCidadeIBGE as int) AS codMunic_brasil, AFPAI09.UF AS uf_brasil " &
                      "FROM AFPAI07 " &
                      "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                      "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24)  and AFPAI07.NaoGerarEsocial = 0 order by afpai09.ID"

                ' Unlike the query for list0, this one has no ATIVID = 0 condition and is ordered
                ' by AFPAI09.ID only, so for a CPF with several workers the address row with the
                ' lowest ID is taken. A CodigoCidadeIBGE that cannot be cast to int makes this
                ' query fail, and the method returns Nothing.
                Dim list1 As List(Of S2405Mapping) = conn.Query(Of S2405Mapping)(sql:=SQL, param:=parametros).ToList

                ' tpDep is padded to two characters: 3 becomes "03" and 10 stays "10". Dependants
                ' are tied to the month through both AFPAI08.ANO/MES and the AFPAI07 join.
                SQL = "SELECT distinct  AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf, AFPAI08.CODIGO AS IDDependente, " &
                        "CASE WHEN lEN(AFPAI08.TipoDependente) = 1 THEN CONVERT( NVARCHAR, '0' + CONVERT ( NVARCHAR, AFPAI08.TipoDependente) ) WHEN LEN(AFPAI08.TipoDependente) > 1 THEN CONVERT ( NVARCHAR, AFPAI08.TipoDependente ) END AS tpDep, " &
                        "AFPAI08.NomDep AS nmDep, " &
                        "AFPAI08.DTNASC AS dtNascto, " &
                        "AFPAI08.CPF AS cpfDep, " &
                        "AFPAI08.SEXO AS sexoDep, " &
                        "CASE WHEN AFPAI08.DEPENIR = 'P' OR AFPAI08.DEPENIR = 'S' THEN 'S' WHEN AFPAI08.DEPENIR = 'N' THEN 'N' END AS depIRRF, " &
                        "AFPAI08.DEPDEFFIS AS incFisMen " &
                    "FROM AFPAI09 " &
                    "INNER JOIN AFPAI08 ON AFPAI09.CODEMP = AFPAI08.CODEMP AND AFPAI09.CODFIRMA = AFPAI08.CODFIRMA AND AFPAI09.CHAPA = AFPAI08.CHAPA " &
                    "LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA AND AFPAI08.ANO = AFPAI07.ANO AND AFPAI08.MES = AFPAI07.MES " &
                    "WHERE AFPAI08.ANO = @Ano AND AFPAI08.MES = @Mes AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.NaoGerarEsocial = 0  AND (AFPAI08.DEPENIR = 'S' OR  AFPAI08.DEPENIR = 'P') " &
                    "ORDER BY afpai09.ID"

                ' Every returned dependant gets depIRRF 'S', because the WHERE keeps only DEPENIR
                ' 'S' or 'P'. The AFPAI07 conditions in the WHERE also drop dependants with no
                ' matching movement row, so the left join acts as an inner one here.
                Dim list2 As List(Of S2405Dependente) = conn.Query(Of S2405Dependente)(sql:=SQL, param:=parametros).ToList

                ' Iteration follows listCPF, so a CPF that appears only in list0, list1 or list2
                ' is never turned into a record.
                For Each item As S2405Mapping In listCPF
                    Dim dados As S2405Mapping = New S2405Mapping()
                    dados.Cpf = item.Cpf
                    ' Each field runs its own LINQ scan over list0. With 200 CPFs and 200 rows,
                    ' that is 40,000 comparisons for every field copied. matricula, dtNascto and
                    ' dtInicio from list0 are not copied into dados.
                    dados.IDTrabalhador = (From x In list0 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.IDTrabalhador

                    ' DefaultIfEmpty supplies a blank record, so a CPF with no row in list0 or
                    ' list1 gets the type's default values instead of throwing. FirstOrDefault
                    ' therefore never returns Nothing here.
                    dados.nmBenefic = (From x In list0 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.nmBenefic

                    dados.sexo = (From x In list0 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.sexo

                    dados.racaCor = (From x In list0 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.racaCor

                    dados.estCiv = (From x In list0 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.estCiv

                    dados.incFisMen = (From x In list0 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.incFisMen


                    ' From here the address fields come from list1, the first row by AFPAI09.ID
                    ' for this CPF, or from a blank record when the CPF has none.
                    dados.tpLograd_brasil = (From x In list1 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.tpLograd_brasil

                    dados.dscLograd_brasil = (From x In list1 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.dscLograd_brasil

                    dados.nrLograd_brasil = (From x In list1 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.nrLograd_brasil

                    dados.complemento_brasil = (From x In list1 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.complemento_brasil

                    dados.bairro_brasil = (From x In list1 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.bairro_brasil

                    dados.cep_brasil = (From x In list1 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.cep_brasil

                    dados.codMunic_brasil = (From x In list1 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.codMunic_brasil

                    dados.uf_brasil = (From x In list1 Where x.Cpf = item.Cpf Select x).DefaultIfEmpty(New S2405Mapping()).FirstOrDefault.uf_brasil
                    ' Each beneficiary gets its own new list, empty when it has no dependants. The
                    ' Count checks in mostraGridS2405 and RETORNA_DADOS and the loop in Insert
                    ' rely on it never being Nothing.
                    Dim listaDependente As List(Of S2405Dependente) = New List(Of S2405Dependente)

                    ' Each dependant is copied into a new object, so later changes such as Insert
                    ' setting IDEsocial do not alter list2.
                    For Each item1 As S2405Dependente In (From x In list2 Where x.Cpf = item.Cpf Select x).ToList
                        Dim dependente As S2405Dependente = New S2405Dependente()
                        If item1.Cpf = item.Cpf Then
                            dependente.IDDependente = item1.IDDependente
                            dependente.IDTrabalhador = item1.IDTrabalhador
                            dependente.Cpf = item1.Cpf
                            dependente.tpDep = item1.tpDep
                            dependente.nmDep = item1.nmDep
                            dependente.dtNascto = item1.dtNascto
                            dependente.cpfDep = item1.cpfDep
                            dependente.sexoDep = item1.sexoDep
                            dependente.depIRRF = item1.depIRRF
                            dependente.incFisMen = item1.incFisMen
                            listaDependente.Add(dependente)
                        End If
                    Next

                    ' The list built here is the one RETORNA_DADOS later attaches directly to the
                    ' outgoing record.
                    dados.listaDependentes = listaDependente

                    list.Add(dados)
                Next

                ' The records carry only payroll data and IDTrabalhador. Event fields such as
                ' tpAmb, indRetif, nrInsc and dtAlteracao are filled by RETORNA_DADOS.
                Return list

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the grid rows. The first pass adds one "Aguardando Envio" row per CPF whose payroll
    ''' data differs from the stored baseline. The second pass adds rows for stored records that are
    ''' rejected or still processing. The decision tree here repeats the first branch of
    ''' RETORNA_DADOS and must be kept in step with it, or the grid will list beneficiaries that
    ''' generation skips, or the reverse.
    ''' </summary>
    Public Function mostraGridS2405(ByVal listESocial As List(Of S2405Mapping), ByVal listFolha As List(Of S2405Mapping), ByVal listESocialPrimario As List(Of S2400Mapping)) As List(Of Evento)
        ' Only the grid rows are built here, and nothing is written. The first loop decides
        ' whether a change is pending, and the second reports stored states.
        Try


            ' Rows are added in payroll order, all pending rows of the first loop before any state
            ' row of the second.
            Dim listEvento As List(Of Evento) = New List(Of Evento)
            Dim data = Ano & "-" & Mes & "-01"

            ' listFolha comes from ListFolha. If that returned Nothing, this loop throws and the
            ' catch returns an empty grid.
            For Each folha As S2405Mapping In listFolha

                ' SingleOrDefault throws when a CPF appears twice in either list. The catch below
                ' then turns the whole grid into an empty list, not just this beneficiary.
                ' ListESocial returns two rows for one CPF when both share the same latest
                ' dataHora.
                Dim sePrimario = (From x In listESocialPrimario Where x.Cpf = folha.Cpf Select x).SingleOrDefault
                ' seSE is the latest stored S2405 for this CPF in the current environment that is
                ' not excluded, or Nothing if none exists.
                Dim seSE = (From x In listESocial Where x.Cpf = folha.Cpf Select x).SingleOrDefault

                ' The flag only ever moves from 0 to 1. Later checks cannot clear it, so one
                ' differing field or dependant is enough to add the row.
                Dim alteraExclui As Integer = 0

                ' A CPF with no S2400 record never reaches either branch, so no change event is
                ' proposed for it.
                If IsNothing(seSE) And Not IsNothing(sePrimario) Then

                    ' With no S2405 sent yet, the baseline is the S2400 record, and only if its
                    ' IDTipoRetorno is 1 and it is not excluded. Any other S2400 state proposes
                    ' nothing.
                    If sePrimario.IDTipoRetorno = TipoRetorno.SUCESSO And sePrimario.excluido = False Then

                        ' VB string comparison treats Nothing and "" as equal. A NULL column on
                        ' one side and an empty string on the other therefore do not count as a
                        ' change, for example tpLograd_brasil, which ListFolha turns from '' into
                        ' NULL.
                        If sePrimario.racaCor <> folha.racaCor Or sePrimario.Cpf <> folha.Cpf Or sePrimario.nmBenefic <> folha.nmBenefic Or sePrimario.sexo <> folha.sexo Or sePrimario.estCiv <> folha.estCiv Or sePrimario.incFisMen <> folha.incFisMen Or sePrimario.tpLograd_brasil <> folha.tpLograd_brasil Or sePrimario.dscLograd_brasil <> folha.dscLograd_brasil Or sePrimario.nrLograd_brasil <> folha.nrLograd_brasil Or sePrimario.complemento_brasil <> folha.complemento_brasil Or sePrimario.bairro_brasil <> folha.bairro_brasil Or sePrimario.cep_brasil <> folha.cep_brasil Or sePrimario.codMunic_brasil <> folha.codMunic_brasil Or sePrimario.uf_brasil <> folha.uf_brasil Then
                            ' racaCor, estCiv and codMunic_brasil are compared as numbers, the
                            ' remaining fields as strings. sePrimario.Cpf always equals folha.Cpf
                            ' here because the record was chosen by that CPF.
                            alteraExclui = 1
                        End If

                        ' A different number of dependants is a change on its own. For example,
                        ' two on payroll against one stored sets the flag before any field is
                        ' compared.
                        If folha.listaDependentes.Count <> sePrimario.listaDependentes.Count Then
                            alteraExclui = 1
                        End If

                        ' With zero payroll dependants the pair loop is skipped. For example, none
                        ' on payroll against two in the S2400 record is caught only by the count
                        ' check above.
                        If folha.listaDependentes.Count > 0 Then
                            For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                ' Dependants from ListFolha carry the beneficiary's CPF, not their
                                ' own, which is why they are matched against the beneficiary CPF
                                ' here.
                                If dependenteFolha.Cpf = sePrimario.Cpf Then

                                    ' When counts match, dependants are paired by IDDependente,
                                    ' which ListFolha fills from AFPAI08.CODIGO. Fields are
                                    ' compared only within a matched pair.
                                    If folha.listaDependentes.Count = sePrimario.listaDependentes.Count Then
                                        ' When counts match, each payroll dependant is compared
                                        ' with every stored dependant, and only a pair with equal
                                        ' IDDependente is checked field by field. A payroll
                                        ' dependant whose IDDependente matches none of the stored
                                        ' ones sets no flag by itself.
                                        For Each dependentePrim As S2400Dependente In sePrimario.listaDependentes
                                            If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                    alteraExclui = 1
                                                End If
                                            End If
                                        Next
                                    Else
                                        ' This branch runs only when the counts differ, which the
                                        ' count check above has already flagged.
                                        alteraExclui = 1
                                    End If

                                End If
                            Next
                        End If



                    End If

                ElseIf Not IsNothing(seSE) And Not IsNothing(sePrimario) Then

                    ' Only when the latest S2405 is newer than the S2400 record is it used as the
                    ' baseline. If the S2400 record is newer or equal, this branch proposes
                    ' nothing for the CPF.
                    If seSE.DataHora > sePrimario.DataHora Then
                        If seSE.Cpf = sePrimario.Cpf Then
                            ' An accepted, not-excluded latest S2405 becomes the baseline. The
                            ' checks are the same as for the S2400 record, but the dependants are
                            ' compared with the S2405Dependente rows that ListESocial loaded for
                            ' it.
                            If seSE.IDTipoRetorno = TipoRetorno.SUCESSO And seSE.excluido = False Then
                                If seSE.racaCor <> folha.racaCor Or seSE.Cpf <> folha.Cpf Or seSE.nmBenefic <> folha.nmBenefic Or seSE.sexo <> folha.sexo Or seSE.estCiv <> folha.estCiv Or seSE.incFisMen <> folha.incFisMen Or seSE.tpLograd_brasil <> folha.tpLograd_brasil Or seSE.dscLograd_brasil <> folha.dscLograd_brasil Or seSE.nrLograd_brasil <> folha.nrLograd_brasil Or seSE.complemento_brasil <> folha.complemento_brasil Or seSE.bairro_brasil <> folha.bairro_brasil Or seSE.cep_brasil <> folha.cep_brasil Or seSE.codMunic_brasil <> folha.codMunic_brasil Or seSE.uf_brasil <> folha.uf_brasil Then
                                    alteraExclui = 1
                                End If

                                If folha.listaDependentes.Count <> seSE.listaDependentes.Count Then
                                    alteraExclui = 1
                                End If

                                If folha.listaDependentes.Count > 0 Then
                                    For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                        If dependenteFolha.Cpf = seSE.Cpf Then

                                            If folha.listaDependentes.Count = seSE.listaDependentes.Count Then
                                                For Each dependentePrim As S2405Dependente In seSE.listaDependentes
                                                    If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                        If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                            alteraExclui = 1
                                                        End If
                                                    End If
                                                Next

                                            Else
                                                alteraExclui = 1

                                            End If

                                        End If
                                    Next
                                End If


                            ElseIf seSE.IDTipoRetorno = TipoRetorno.REJEITADOS Then
                                ' A rejected latest record (IDTipoRetorno 2) is still compared
                                ' field by field against the current payroll data.
                                If seSE.racaCor <> folha.racaCor Or seSE.Cpf <> folha.Cpf Or seSE.nmBenefic <> folha.nmBenefic Or seSE.sexo <> folha.sexo Or seSE.estCiv <> folha.estCiv Or seSE.incFisMen <> folha.incFisMen Or seSE.tpLograd_brasil <> folha.tpLograd_brasil Or seSE.dscLograd_brasil <> folha.dscLograd_brasil Or seSE.nrLograd_brasil <> folha.nrLograd_brasil Or seSE.complemento_brasil <> folha.complemento_brasil Or seSE.bairro_brasil <> folha.bairro_brasil Or seSE.cep_brasil <> folha.cep_brasil Or seSE.codMunic_brasil <> folha.codMunic_brasil Or seSE.uf_brasil <> folha.uf_brasil Then
                                    alteraExclui = 1
                                End If

                                ' The count is taken from the rejected record's own dependants. So
                                ' two payroll dependants against one stored with that record set
                                ' the flag here.
                                If folha.listaDependentes.Count <> seSE.listaDependentes.Count Then
                                    alteraExclui = 1
                                End If

                                If folha.listaDependentes.Count > 0 Then
                                    For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                        If dependenteFolha.Cpf = seSE.Cpf Then

                                            If folha.listaDependentes.Count = seSE.listaDependentes.Count Then
                                                For Each dependentePrim As S2400Dependente In sePrimario.listaDependentes
                                                    If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                        If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                            alteraExclui = 1
                                                        End If
                                                    End If
                                                Next

                                            Else
                                                alteraExclui = 1

                                            End If

                                        End If
                                    Next
                                End If
                            Else
                                ' The remaining states are tested only for accepted and excluded.
                                ' A latest record that is still processing, or has any other
                                ' return type, proposes nothing in this loop and appears only in
                                ' the second loop.
                                If seSE.IDTipoRetorno = TipoRetorno.SUCESSO And seSE.excluido = True Then
                                    ' A new business object is created for this lookup, and
                                    ' BuscaUltimoRegistro opens its own connection, so each CPF
                                    ' reaching this point costs one more query pair.
                                    Dim se0 = New S2405Business().BuscaUltimoRegistro(seSE.Cpf)

                                    ' BuscaUltimoRegistro never returns Nothing, because its catch
                                    ' returns an empty record. Reading se0.Cpf is therefore
                                    ' possible even though VB And evaluates every operand. An
                                    ' empty record's Nothing Cpf does not equal a non-empty
                                    ' payroll CPF, so control moves on to the ElseIf.
                                    If Not IsNothing(se0) And Not IsNothing(sePrimario.DataHora) And se0.Cpf = folha.Cpf Then

                                        ' A found record is used only when it is newer than the
                                        ' S2400 record. If it is equal or older, nothing is
                                        ' proposed, and the ElseIf is not tried because the outer
                                        ' test has already succeeded.
                                        If se0.DataHora > sePrimario.DataHora Then
                                            If se0.racaCor <> folha.racaCor Or se0.Cpf <> folha.Cpf Or se0.nmBenefic <> folha.nmBenefic Or se0.sexo <> folha.sexo Or se0.estCiv <> folha.estCiv Or se0.incFisMen <> folha.incFisMen Or se0.tpLograd_brasil <> folha.tpLograd_brasil Or se0.dscLograd_brasil <> folha.dscLograd_brasil Or se0.nrLograd_brasil <> folha.nrLograd_brasil Or se0.complemento_brasil <> folha.complemento_brasil Or se0.bairro_brasil <> folha.bairro_brasil Or se0.cep_brasil <> folha.cep_brasil Or se0.codMunic_brasil <> folha.codMunic_brasil Or se0.uf_brasil <> folha.uf_brasil Then
                                                alteraExclui = 1
                                            End If

                                            If folha.listaDependentes.Count <> se0.listaDependentes.Count Then
                                                alteraExclui = 1
                                            End If

                                            If folha.listaDependentes.Count > 0 Then
                                                For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                                    If dependenteFolha.Cpf = se0.Cpf Then

                                                        If folha.listaDependentes.Count = se0.listaDependentes.Count Then
                                                            For Each dependentePrim As S2405Dependente In se0.listaDependentes
                                                                If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                                    If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                                        alteraExclui = 1
                                                                    End If
                                                                End If
                                                            Next

                                                        Else
                                                            alteraExclui = 1

                                                        End If

                                                    End If
                                                Next
                                            End If
                                        End If
                                    ElseIf Not IsNothing(sePrimario) And IsNothing(se0.Cpf) Then
                                        If sePrimario.IDTipoRetorno = TipoRetorno.SUCESSO And sePrimario.excluido = False Then

                                            If sePrimario.racaCor <> folha.racaCor Or sePrimario.Cpf <> folha.Cpf Or sePrimario.nmBenefic <> folha.nmBenefic Or sePrimario.sexo <> folha.sexo Or sePrimario.estCiv <> folha.estCiv Or sePrimario.incFisMen <> folha.incFisMen Or sePrimario.tpLograd_brasil <> folha.tpLograd_brasil Or sePrimario.dscLograd_brasil <> folha.dscLograd_brasil Or sePrimario.nrLograd_brasil <> folha.nrLograd_brasil Or sePrimario.complemento_brasil <> folha.complemento_brasil Or sePrimario.bairro_brasil <> folha.bairro_brasil Or sePrimario.cep_brasil <> folha.cep_brasil Or sePrimario.codMunic_brasil <> folha.codMunic_brasil Or sePrimario.uf_brasil <> folha.uf_brasil Then
                                                alteraExclui = 1
                                            End If


                                            ' Unlike the other baselines, there is no separate
                                            ' count comparison here. A count difference is flagged
                                            ' only inside this loop, which runs only when payroll
                                            ' has at least one dependant.
                                            If folha.listaDependentes.Count > 0 Then
                                                For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                                    If dependenteFolha.Cpf = sePrimario.Cpf Then

                                                        If folha.listaDependentes.Count = sePrimario.listaDependentes.Count Then
                                                            For Each dependentePrim As S2400Dependente In sePrimario.listaDependentes
                                                                If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                                    If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                                        alteraExclui = 1
                                                                    End If
                                                                End If
                                                            Next
                                                        Else
                                                            alteraExclui = 1
                                                        End If

                                                    End If
                                                Next
                                            End If


                                        End If
                                    End If


                                End If
                            End If

                        End If
                    End If

                End If

                ' The new pending row has no Id, protocol or receipt because nothing has been
                ' stored for it yet. idTipoRetorno 4 is what the grid pairs with "Aguardando
                ' Envio".
                If alteraExclui = 1 Then
                    ' The pending row is built entirely from constants and payroll data, one per
                    ' flagged CPF.
                    Dim evento As Evento = New Evento()
                    evento.Nome = "S2405"
                    evento.Descricao = "Cadastro de Beneficiário - Entes Públicos - Alteração"
                    evento.IniValid = ""
                    ' The group comes from Utils.GetGrupo for the name "S2405", so every S2405 row
                    ' in the grid shares one group.
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    ' The schema namespace ends with the version that Utils.RetornaVersaoXSD
                    ' derives from the event's XSD name and VersaoEsocial. It must match the
                    ' version the XML is built with.
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefAlt/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                    ' The XSD name is the same value that was passed to Utils.RetornaVersaoXSD for
                    ' the schema above.
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = ""
                    evento.XmlRetorno = ""
                    ' Every pending row is an inclusion. The grid does not distinguish a first
                    ' change from a later one.
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = ""
                    ' The observation shows the CPF and name joined by " - ", for example
                    ' "12345678909 - nome teste".
                    evento.Observacao = folha.Cpf & " - " & folha.nmBenefic
                    ' An empty Id marks the row as not yet tied to any stored S2405 record.
                    evento.Id = ""
                    listEvento.Add(evento)
                End If

            Next


            ' The second pass reports the state of the latest stored record, whether or not the
            ' payroll data changed. It only covers CPFs still on this month's payroll.
            For Each folha As S2405Mapping In listFolha
                ' The same SingleOrDefault rule applies as in the first loop, so a duplicated CPF
                ' in listESocial also empties the grid from here.
                Dim seSE = (From x In listESocial Where x.Cpf = folha.Cpf Select x).SingleOrDefault

                If Not IsNothing(seSE) Then

                    ' These rows are added whether or not the first loop added a pending row. A
                    ' rejected CPF whose payroll data also changed therefore shows twice, once as
                    ' "Aguardando Envio" and once as "Rejeitado".
                    If seSE.IDTipoRetorno = TipoRetorno.REJEITADOS Then
                        Dim evento As Evento = New Evento()
                        evento.Nome = "S2405"
                        evento.Descricao = "Cadastro de Beneficiário - Entes Públicos - Alteração"
                        evento.IniValid = ""
                        evento.Grupo = New Utils().GetGrupo(evento.Nome)
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefAlt/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        ' Protocol, message, operation, receipt and IdESocial are copied from the
                        ' stored row so that the grid row refers back to that row.
                        evento.Protocolo = seSE.Protocolo
                        evento.XmlRetorno = seSE.mensagemProcessamento
                        evento.IDOperacao = seSE.IDOperacao
                        evento.SituacaoEnvio = "Rejeitado"
                        ' idTipoRetorno 2 is shown as "Rejeitado" and 3 as "Aguardando
                        ' Processamento". Any other value adds no row in this pass.
                        evento.idTipoRetorno = TipoRetorno.REJEITADOS
                        evento.NumeroRecibo = seSE.numeroRecibo
                        evento.Observacao = folha.Cpf & " - " & folha.nmBenefic
                        ' The Id here is the stored IdESocial, unlike the empty Id of pending
                        ' rows, so actions on this row can find the stored record.
                        evento.Id = seSE.IdESocial
                        listEvento.Add(evento)
                    Else
                        If seSE.IDTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim evento As Evento = New Evento()
                            evento.Nome = "S2405"
                            evento.Descricao = "Cadastro de Beneficiário - Entes Públicos - Alteração"
                            evento.IniValid = ""
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefAlt/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = seSE.Protocolo
                            evento.XmlRetorno = seSE.mensagemProcessamento
                            evento.IDOperacao = seSE.IDOperacao
                            evento.SituacaoEnvio = "Aguardando Processamento"
                            evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            evento.NumeroRecibo = seSE.numeroRecibo
                            evento.Observacao = folha.Cpf & " - " & folha.nmBenefic
                            evento.Id = seSE.IdESocial
                            listEvento.Add(evento)
                        End If
                    End If

                End If

            Next

            ' The list may be empty when no CPF is flagged and none is rejected or still
            ' processing.
            Return listEvento
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On error the grid gets an empty list rather than Nothing.
            Return New List(Of Evento)()
        End Try
    End Function

    ''' <summary>
    ''' Produces the records to send. Without listaNumeroRecibo it builds original events (indRetif
    ''' 1) for the same cases the grid marks as pending, plus one for every CPF whose latest record
    ''' is rejected. With listaNumeroRecibo it builds rectifications (indRetif 2) of the chosen
    ''' stored records from current payroll data.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2405Mapping)
        ' The result feeds generation and storage. Each S2405Mapping returned is a complete event
        ' with payroll values, environment, versions and the user and machine that built it.
        Try
            ' Records are appended in payroll order. With listaNumeroRecibo Nothing, rejected-only
            ' CPFs follow all changed ones.
            Dim listMapping As List(Of S2405Mapping) = New List(Of S2405Mapping)
            ' If any of these three loaders fails, it returns Nothing. The LINQ queries and loops
            ' below then throw, and this method returns Nothing as well.
            Dim listESocial = New S2405Business().ListESocial
            Dim listFolha = New S2405Business().ListFolha
            Dim listESocialPrimario = New S2400Business().ListESocial
            ' data holds the change date as text and is converted once for each record built.
            Dim data As String = ""
            ' dtAlteracao is the user's chosen date when possuiAlteracaoData is set. Otherwise it
            ' is the first day of the payroll month, built as Ano-Mes-01 and parsed by
            ' Convert.ToDateTime below.
            If possuiAlteracaoData = True Then
                data = DataAlteracao.Value.ToString("yyyy-MM-dd")
            Else
                ' For example, Ano "2021" and Mes "03" give "2021-03-01".
                data = Ano & "-" & Mes & "-01"
            End If

            ' Nothing selects the original-event path. Any list, even an empty one, selects the
            ' rectification path, and an empty list returns an empty result.
            If IsNothing(listaNumeroRecibo) Then
                ' This loop repeats the first loop of mostraGridS2405. The difference is that each
                ' flagged case builds a record at once instead of a grid row.
                For Each folha As S2405Mapping In listFolha

                    Dim sePrimario = (From x In listESocialPrimario Where x.Cpf = folha.Cpf Select x).SingleOrDefault
                    Dim seSE = (From x In listESocial Where x.Cpf = folha.Cpf Select x).SingleOrDefault

                    Dim alteraExclui As Integer = 0

                    ' A CPF with no S2400 record, or whose S2400 record is not accepted or is
                    ' excluded, gets no record from this branch.
                    If IsNothing(seSE) And Not IsNothing(sePrimario) Then

                        If sePrimario.IDTipoRetorno = TipoRetorno.SUCESSO And sePrimario.excluido = False Then

                            If sePrimario.racaCor <> folha.racaCor Or sePrimario.Cpf <> folha.Cpf Or sePrimario.nmBenefic <> folha.nmBenefic Or sePrimario.sexo <> folha.sexo Or sePrimario.estCiv <> folha.estCiv Or sePrimario.incFisMen <> folha.incFisMen Or sePrimario.tpLograd_brasil <> folha.tpLograd_brasil Or sePrimario.dscLograd_brasil <> folha.dscLograd_brasil Or sePrimario.nrLograd_brasil <> folha.nrLograd_brasil Or sePrimario.complemento_brasil <> folha.complemento_brasil Or sePrimario.bairro_brasil <> folha.bairro_brasil Or sePrimario.cep_brasil <> folha.cep_brasil Or sePrimario.codMunic_brasil <> folha.codMunic_brasil Or sePrimario.uf_brasil <> folha.uf_brasil Then
                                alteraExclui = 1
                            End If

                            If folha.listaDependentes.Count <> sePrimario.listaDependentes.Count Then
                                alteraExclui = 1
                            End If

                            If folha.listaDependentes.Count > 0 Then
                                For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                    If dependenteFolha.Cpf = sePrimario.Cpf Then

                                        If folha.listaDependentes.Count = sePrimario.listaDependentes.Count Then
                                            For Each dependentePrim As S2400Dependente In sePrimario.listaDependentes
                                                If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                    If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                        alteraExclui = 1
                                                    End If
                                                End If
                                            Next

                                        Else
                                            alteraExclui = 1

                                        End If

                                    End If
                                Next
                            End If

                            ' Records are built only for a flagged CPF. An unchanged CPF whose
                            ' latest state is rejected is handled by the loop after this one.
                            If alteraExclui = 1 Then


                                Dim s2405 = New S2405Mapping
                                ' nrRecibo stays Nothing because an original event (indRetif 1)
                                ' carries no receipt. Only the rectification branch fills it.
                                s2405.IDOperacao = OperacaoEvento.INCLUSAO
                                s2405.indRetif = 1
                                s2405.nrRecibo = Nothing
                                ' tpAmb follows the current TipoAmbiente. ListESocial reads only
                                ' rows of that environment, so stored rows are compared only
                                ' within one environment.
                                s2405.tpAmb = TipoAmbiente
                                ' In the eSocial layout, procEmi 1 marks an event emitted by the
                                ' employer's own application.
                                s2405.procEmi = 1
                                s2405.verProc = VersaoAplicativoEsocial
                                ' versaoEsocial, usuario and maquina are not payroll values.
                                ' Insert stores them in their columns together with the event.
                                s2405.versaoEsocial = VersaoEsocial
                                s2405.usuario = UsuarioBanco
                                s2405.maquina = Environment.MachineName
                                s2405.tpInsc = 1
                                ' tpInsc 1 is the CNPJ inscription type, and nrInsc takes its
                                ' first 8 characters. For a 14-digit CNPJ that is the 8-digit
                                ' root.
                                s2405.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                s2405.Cpf = folha.Cpf
                                ' Convert.ToDateTime parses data with the current culture's rules.
                                ' A string it cannot parse throws, and the whole method returns
                                ' Nothing.
                                s2405.dtAlteracao = Convert.ToDateTime(data)
                                ' IDTrabalhador is the lowest AFPAI09 ID found for this CPF in the
                                ' movement query, or the type's default if there was none.
                                s2405.IDTrabalhador = folha.IDTrabalhador
                                s2405.nmBenefic = folha.nmBenefic
                                s2405.sexo = folha.sexo
                                s2405.racaCor = folha.racaCor
                                s2405.estCiv = folha.estCiv
                                s2405.incFisMen = folha.incFisMen
                                s2405.tpLograd_brasil = folha.tpLograd_brasil
                                s2405.dscLograd_brasil = folha.dscLograd_brasil
                                s2405.nrLograd_brasil = folha.nrLograd_brasil
                                s2405.complemento_brasil = folha.complemento_brasil
                                s2405.bairro_brasil = folha.bairro_brasil
                                s2405.cep_brasil = folha.cep_brasil
                                s2405.codMunic_brasil = folha.codMunic_brasil
                                s2405.uf_brasil = folha.uf_brasil
                                ' The dependant list is shared with the payroll record, not
                                ' copied. Insert later writes IDEsocial into these same objects.
                                s2405.listaDependentes = folha.listaDependentes

                                listMapping.Add(s2405)
                            End If

                        End If

                    ElseIf Not IsNothing(seSE) And Not IsNothing(sePrimario) Then

                        ' Equal timestamps count as not newer, so that CPF gets no record from
                        ' this branch.
                        If seSE.DataHora > sePrimario.DataHora Then
                            If seSE.Cpf = sePrimario.Cpf Then
                                ' Here the baseline is the latest accepted S2405. Its stored
                                ' dependants are compared by IDDependente in the same way as in
                                ' the grid.
                                If seSE.IDTipoRetorno = TipoRetorno.SUCESSO And seSE.excluido = False Then
                                    If seSE.racaCor <> folha.racaCor Or seSE.Cpf <> folha.Cpf Or seSE.nmBenefic <> folha.nmBenefic Or seSE.sexo <> folha.sexo Or seSE.estCiv <> folha.estCiv Or seSE.incFisMen <> folha.incFisMen Or seSE.tpLograd_brasil <> folha.tpLograd_brasil Or seSE.dscLograd_brasil <> folha.dscLograd_brasil Or seSE.nrLograd_brasil <> folha.nrLograd_brasil Or seSE.complemento_brasil <> folha.complemento_brasil Or seSE.bairro_brasil <> folha.bairro_brasil Or seSE.cep_brasil <> folha.cep_brasil Or seSE.codMunic_brasil <> folha.codMunic_brasil Or seSE.uf_brasil <> folha.uf_brasil Then
                                        alteraExclui = 1
                                    End If

                                    If folha.listaDependentes.Count <> seSE.listaDependentes.Count Then
                                        alteraExclui = 1
                                    End If

                                    If folha.listaDependentes.Count > 0 Then
                                        For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                            If dependenteFolha.Cpf = seSE.Cpf Then

                                                If folha.listaDependentes.Count = seSE.listaDependentes.Count Then
                                                    For Each dependentePrim As S2405Dependente In seSE.listaDependentes
                                                        If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                            If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                                alteraExclui = 1
                                                            End If
                                                        End If
                                                    Next

                                                Else
                                                    alteraExclui = 1

                                                End If

                                            End If
                                        Next
                                    End If

                                    ' The record built here is identical in layout to the
                                    ' S2400-baseline case. Only the baseline used to decide on it
                                    ' differs.
                                    If alteraExclui = 1 Then

                                        Dim s2405 = New S2405Mapping
                                        s2405.IDOperacao = OperacaoEvento.INCLUSAO
                                        s2405.indRetif = 1
                                        s2405.nrRecibo = Nothing
                                        s2405.tpAmb = TipoAmbiente
                                        s2405.procEmi = 1
                                        s2405.verProc = VersaoAplicativoEsocial
                                        s2405.versaoEsocial = VersaoEsocial
                                        s2405.usuario = UsuarioBanco
                                        s2405.maquina = Environment.MachineName
                                        s2405.tpInsc = 1
                                        s2405.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                        s2405.Cpf = folha.Cpf
                                        s2405.dtAlteracao = Convert.ToDateTime(data)
                                        s2405.IDTrabalhador = folha.IDTrabalhador
                                        s2405.nmBenefic = folha.nmBenefic
                                        s2405.sexo = folha.sexo
                                        s2405.racaCor = folha.racaCor
                                        s2405.estCiv = folha.estCiv
                                        s2405.incFisMen = folha.incFisMen
                                        s2405.tpLograd_brasil = folha.tpLograd_brasil
                                        s2405.dscLograd_brasil = folha.dscLograd_brasil
                                        s2405.nrLograd_brasil = folha.nrLograd_brasil
                                        s2405.complemento_brasil = folha.complemento_brasil
                                        s2405.bairro_brasil = folha.bairro_brasil
                                        s2405.cep_brasil = folha.cep_brasil
                                        s2405.codMunic_brasil = folha.codMunic_brasil
                                        s2405.uf_brasil = folha.uf_brasil
                                        s2405.listaDependentes = folha.listaDependentes

                                        listMapping.Add(s2405)
                                    End If

                                ElseIf seSE.IDTipoRetorno = TipoRetorno.REJEITADOS Then
                                    If seSE.racaCor <> folha.racaCor Or seSE.Cpf <> folha.Cpf Or seSE.nmBenefic <> folha.nmBenefic Or seSE.sexo <> folha.sexo Or seSE.estCiv <> folha.estCiv Or seSE.incFisMen <> folha.incFisMen Or seSE.tpLograd_brasil <> folha.tpLograd_brasil Or seSE.dscLograd_brasil <> folha.dscLograd_brasil Or seSE.nrLograd_brasil <> folha.nrLograd_brasil Or seSE.complemento_brasil <> folha.complemento_brasil Or seSE.bairro_brasil <> folha.bairro_brasil Or seSE.cep_brasil <> folha.cep_brasil Or seSE.codMunic_brasil <> folha.codMunic_brasil Or seSE.uf_brasil <> folha.uf_brasil Then
                                        alteraExclui = 1
                                    End If

                                    If folha.listaDependentes.Count <> seSE.listaDependentes.Count Then
                                        alteraExclui = 1
                                    End If

                                    If folha.listaDependentes.Count > 0 Then
                                        For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                            If dependenteFolha.Cpf = seSE.Cpf Then

                                                If folha.listaDependentes.Count = seSE.listaDependentes.Count Then
                                                    For Each dependentePrim As S2400Dependente In sePrimario.listaDependentes
                                                        If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                            If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                                alteraExclui = 1
                                                            End If
                                                        End If
                                                    Next

                                                Else
                                                    alteraExclui = 1

                                                End If

                                            End If
                                        Next
                                    End If

                                    ' When no difference is found, this CPF still gets a record
                                    ' from the loop that follows, because its latest record is
                                    ' rejected.
                                    If alteraExclui = 1 Then

                                        Dim s2405 = New S2405Mapping
                                        s2405.IDOperacao = OperacaoEvento.INCLUSAO
                                        s2405.indRetif = 1
                                        s2405.nrRecibo = Nothing
                                        s2405.tpAmb = TipoAmbiente
                                        s2405.procEmi = 1
                                        s2405.verProc = VersaoAplicativoEsocial
                                        s2405.versaoEsocial = VersaoEsocial
                                        s2405.usuario = UsuarioBanco
                                        s2405.maquina = Environment.MachineName
                                        s2405.tpInsc = 1
                                        s2405.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                        s2405.Cpf = folha.Cpf
                                        s2405.dtAlteracao = Convert.ToDateTime(data)
                                        s2405.IDTrabalhador = folha.IDTrabalhador
                                        s2405.nmBenefic = folha.nmBenefic
                                        s2405.sexo = folha.sexo
                                        s2405.racaCor = folha.racaCor
                                        s2405.estCiv = folha.estCiv
                                        s2405.incFisMen = folha.incFisMen
                                        s2405.tpLograd_brasil = folha.tpLograd_brasil
                                        s2405.dscLograd_brasil = folha.dscLograd_brasil
                                        s2405.nrLograd_brasil = folha.nrLograd_brasil
                                        s2405.complemento_brasil = folha.complemento_brasil
                                        s2405.bairro_brasil = folha.bairro_brasil
                                        s2405.cep_brasil = folha.cep_brasil
                                        s2405.codMunic_brasil = folha.codMunic_brasil
                                        s2405.uf_brasil = folha.uf_brasil
                                        s2405.listaDependentes = folha.listaDependentes

                                        listMapping.Add(s2405)
                                    End If
                                Else
                                    ' This tests only for accepted and excluded. A latest record
                                    ' that is still processing produces no record from this path.
                                    If seSE.IDTipoRetorno = TipoRetorno.SUCESSO And seSE.excluido = True Then
                                        ' Each call opens a separate connection and runs two
                                        ' queries for this CPF.
                                        Dim se0 = New S2405Business().BuscaUltimoRegistro(seSE.Cpf)

                                        ' se0 is never Nothing, so the first test always passes.
                                        ' Whether the found record or the S2400 fallback is used
                                        ' depends on se0.Cpf.
                                        If Not IsNothing(se0) And Not IsNothing(sePrimario.DataHora) And se0.Cpf = folha.Cpf Then

                                            If se0.DataHora > sePrimario.DataHora Then
                                                If se0.racaCor <> folha.racaCor Or se0.Cpf <> folha.Cpf Or se0.nmBenefic <> folha.nmBenefic Or se0.sexo <> folha.sexo Or se0.estCiv <> folha.estCiv Or se0.incFisMen <> folha.incFisMen Or se0.tpLograd_brasil <> folha.tpLograd_brasil Or se0.dscLograd_brasil <> folha.dscLograd_brasil Or se0.nrLograd_brasil <> folha.nrLograd_brasil Or se0.complemento_brasil <> folha.complemento_brasil Or se0.bairro_brasil <> folha.bairro_brasil Or se0.cep_brasil <> folha.cep_brasil Or se0.codMunic_brasil <> folha.codMunic_brasil Or se0.uf_brasil <> folha.uf_brasil Then
                                                    alteraExclui = 1
                                                End If

                                                If folha.listaDependentes.Count <> se0.listaDependentes.Count Then
                                                    alteraExclui = 1
                                                End If

                                                If folha.listaDependentes.Count > 0 Then
                                                    For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                                        If dependenteFolha.Cpf = se0.Cpf Then

                                                            If folha.listaDependentes.Count = se0.listaDependentes.Count Then
                                                                For Each dependentePrim As S2405Dependente In se0.listaDependentes
                                                                    If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                                        If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                                            alteraExclui = 1
                                                                        End If
                                                                    End If
                                                                Next

                                                            Else
                                                                alteraExclui = 1

                                                            End If

                                                        End If
                                                    Next
                                                End If

                                                ' This record is built in the same way as in the
                                                ' other branches, from current payroll values with
                                                ' indRetif 1.
                                                If alteraExclui = 1 Then

                                                    Dim s2405 = New S2405Mapping
                                                    s2405.IDOperacao = OperacaoEvento.INCLUSAO
                                                    s2405.indRetif = 1
                                                    s2405.nrRecibo = Nothing
                                                    s2405.tpAmb = TipoAmbiente
                                                    s2405.procEmi = 1
                                                    s2405.verProc = VersaoAplicativoEsocial
                                                    s2405.versaoEsocial = VersaoEsocial
                                                    s2405.usuario = UsuarioBanco
                                                    s2405.maquina = Environment.MachineName
                                                    s2405.tpInsc = 1
                                                    s2405.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                                    s2405.Cpf = folha.Cpf
                                                    s2405.dtAlteracao = Convert.ToDateTime(data)
                                                    s2405.IDTrabalhador = folha.IDTrabalhador
                                                    s2405.nmBenefic = folha.nmBenefic
                                                    s2405.sexo = folha.sexo
                                                    s2405.racaCor = folha.racaCor
                                                    s2405.estCiv = folha.estCiv
                                                    s2405.incFisMen = folha.incFisMen
                                                    s2405.tpLograd_brasil = folha.tpLograd_brasil
                                                    s2405.dscLograd_brasil = folha.dscLograd_brasil
                                                    s2405.nrLograd_brasil = folha.nrLograd_brasil
                                                    s2405.complemento_brasil = folha.complemento_brasil
                                                    s2405.bairro_brasil = folha.bairro_brasil
                                                    s2405.cep_brasil = folha.cep_brasil
                                                    s2405.codMunic_brasil = folha.codMunic_brasil
                                                    s2405.uf_brasil = folha.uf_brasil
                                                    s2405.listaDependentes = folha.listaDependentes

                                                    listMapping.Add(s2405)
                                                End If
                                            End If
                                        ElseIf Not IsNothing(sePrimario) And IsNothing(se0.Cpf) Then
                                            If sePrimario.IDTipoRetorno = TipoRetorno.SUCESSO And sePrimario.excluido = False Then

                                                If sePrimario.racaCor <> folha.racaCor Or sePrimario.Cpf <> folha.Cpf Or sePrimario.nmBenefic <> folha.nmBenefic Or sePrimario.sexo <> folha.sexo Or sePrimario.estCiv <> folha.estCiv Or sePrimario.incFisMen <> folha.incFisMen Or sePrimario.tpLograd_brasil <> folha.tpLograd_brasil Or sePrimario.dscLograd_brasil <> folha.dscLograd_brasil Or sePrimario.nrLograd_brasil <> folha.nrLograd_brasil Or sePrimario.complemento_brasil <> folha.complemento_brasil Or sePrimario.bairro_brasil <> folha.bairro_brasil Or sePrimario.cep_brasil <> folha.cep_brasil Or sePrimario.codMunic_brasil <> folha.codMunic_brasil Or sePrimario.uf_brasil <> folha.uf_brasil Then
                                                    alteraExclui = 1
                                                End If


                                                If folha.listaDependentes.Count > 0 Then
                                                    For Each dependenteFolha As S2405Dependente In folha.listaDependentes
                                                        If dependenteFolha.Cpf = sePrimario.Cpf Then

                                                            If folha.listaDependentes.Count = sePrimario.listaDependentes.Count Then
                                                                For Each dependentePrim As S2400Dependente In sePrimario.listaDependentes
                                                                    If dependenteFolha.IDDependente = dependentePrim.IDDependente Then
                                                                        If dependenteFolha.dtNascto <> dependentePrim.dtNascto Or dependenteFolha.tpDep <> dependentePrim.tpDep Or dependenteFolha.nmDep <> dependentePrim.nmDep Or dependenteFolha.cpfDep <> dependentePrim.cpfDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.sexoDep <> dependentePrim.sexoDep Or dependenteFolha.depIRRF <> dependentePrim.depIRRF Or dependenteFolha.incFisMen <> dependentePrim.incFisMen Then
                                                                            alteraExclui = 1
                                                                        End If
                                                                    End If
                                                                Next
                                                            Else
                                                                alteraExclui = 1
                                                            End If

                                                        End If
                                                    Next
                                                End If

                                                ' A record from this fallback, like the others, does
                                                ' not record which baseline flagged it.
                                                If alteraExclui = 1 Then

                                                    Dim s2405 = New S2405Mapping
                                                    s2405.IDOperacao = OperacaoEvento.INCLUSAO
                                                    s2405.indRetif = 1
                                                    s2405.nrRecibo = Nothing
                                                    s2405.tpAmb = TipoAmbiente
                                                    s2405.procEmi = 1
                                                    s2405.verProc = VersaoAplicativoEsocial
                                                    s2405.versaoEsocial = VersaoEsocial
                                                    s2405.usuario = UsuarioBanco
                                                    s2405.maquina = Environment.MachineName
                                                    s2405.tpInsc = 1
                                                    s2405.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                                    s2405.Cpf = folha.Cpf
                                                    s2405.dtAlteracao = Convert.ToDateTime(data)
                                                    s2405.IDTrabalhador = folha.IDTrabalhador
                                                    s2405.nmBenefic = folha.nmBenefic
                                                    s2405.sexo = folha.sexo
                                                    s2405.racaCor = folha.racaCor
                                                    s2405.estCiv = folha.estCiv
                                                    s2405.incFisMen = folha.incFisMen
                                                    s2405.tpLograd_brasil = folha.tpLograd_brasil
                                                    s2405.dscLograd_brasil = folha.dscLograd_brasil
                                                    s2405.nrLograd_brasil = folha.nrLograd_brasil
                                                    s2405.complemento_brasil = folha.complemento_brasil
                                                    s2405.bairro_brasil = folha.bairro_brasil
                                                    s2405.cep_brasil = folha.cep_brasil
                                                    s2405.codMunic_brasil = folha.codMunic_brasil
                                                    s2405.uf_brasil = folha.uf_brasil
                                                    s2405.listaDependentes = folha.listaDependentes

                                                    listMapping.Add(s2405)
                                                End If

                                            End If
                                        End If


                                    End If
                                End If

                            End If
                        End If

                    End If


                Next

                ' Every CPF whose latest stored record is rejected gets a fresh original event
                ' here, even when the payroll data is unchanged, unless the loop above already
                ' added one.
                For Each folha As S2405Mapping In listFolha
                    ' listESocial is checked again here for CPFs whose latest record is rejected.
                    Dim seSE = (From x In listESocial Where x.Cpf = folha.Cpf Select x).SingleOrDefault


                    If Not IsNothing(seSE) Then
                        ' AndAlso evaluates the Any scan only for rejected CPFs. The scan compares
                        ' Cpf over everything built so far, so each CPF appears at most once in
                        ' the result.
                        If seSE.IDTipoRetorno = TipoRetorno.REJEITADOS AndAlso Not listMapping.Any(Function(m) m.Cpf = folha.Cpf) Then

                            Dim s2405 = New S2405Mapping
                            s2405.IDOperacao = OperacaoEvento.INCLUSAO
                            s2405.indRetif = 1
                            s2405.nrRecibo = Nothing
                            s2405.tpAmb = TipoAmbiente
                            s2405.procEmi = 1
                            s2405.verProc = VersaoAplicativoEsocial
                            s2405.versaoEsocial = VersaoEsocial
                            s2405.usuario = UsuarioBanco
                            s2405.maquina = Environment.MachineName
                            s2405.tpInsc = 1
                            s2405.nrInsc = Mid(CNPJEmpregador, 1, 8)
                            s2405.Cpf = folha.Cpf
                            s2405.dtAlteracao = Convert.ToDateTime(data)
                            s2405.IDTrabalhador = folha.IDTrabalhador
                            s2405.nmBenefic = folha.nmBenefic
                            s2405.sexo = folha.sexo
                            s2405.racaCor = folha.racaCor
                            s2405.estCiv = folha.estCiv
                            s2405.incFisMen = folha.incFisMen
                            s2405.tpLograd_brasil = folha.tpLograd_brasil
                            s2405.dscLograd_brasil = folha.dscLograd_brasil
                            s2405.nrLograd_brasil = folha.nrLograd_brasil
                            s2405.complemento_brasil = folha.complemento_brasil
                            s2405.bairro_brasil = folha.bairro_brasil
                            s2405.cep_brasil = folha.cep_brasil
                            s2405.codMunic_brasil = folha.codMunic_brasil
                            s2405.uf_brasil = folha.uf_brasil
                            s2405.listaDependentes = folha.listaDependentes

                            ' The record repeats the current payroll data, whether or not it
                            ' changed since the rejected attempt.
                            listMapping.Add(s2405)

                        End If
                    End If


                Next
            Else

                For Each item As EnviadosGrid In listaNumeroRecibo
                    ' Each chosen IdESocial must be among ListESocial's rows: the latest,
                    ' current-environment, not-excluded record per CPF. Otherwise seSE is Nothing
                    ' and reading seSE.Cpf below throws, which makes the whole method return
                    ' Nothing. With an empty payroll list that lambda never runs, and the id is
                    ' simply skipped.
                    Dim seSE = (From x In listESocial Where x.IdESocial = item.IdESocial Select x).SingleOrDefault
                    ' listFolha holds one record per distinct CPF, so SingleOrDefault here finds
                    ' one match or none.
                    Dim seFolha = (From x In listFolha Where x.Cpf = seSE.Cpf).SingleOrDefault

                    ' A chosen record whose CPF is no longer on this month's payroll produces no
                    ' rectification.
                    If Not IsNothing(seFolha) Then 'Se tem o mesmo cpf na Folha, gera alteração
                        Dim s2405 = New S2405Mapping
                        s2405.IDOperacao = OperacaoEvento.INCLUSAO
                        ' indRetif 2 with the stored numeroRecibo makes this a rectification of
                        ' the event that receipt identifies, carrying the current payroll values.
                        s2405.indRetif = 2
                        ' nrRecibo is copied from the stored record's numeroRecibo, so the
                        ' rectification refers to that record's receipt and not to any later one.
                        s2405.nrRecibo = seSE.numeroRecibo
                        s2405.tpAmb = TipoAmbiente
                        s2405.procEmi = 1
                        s2405.verProc = VersaoAplicativoEsocial
                        s2405.versaoEsocial = VersaoEsocial
                        s2405.usuario = UsuarioBanco
                        s2405.maquina = Environment.MachineName
                        s2405.tpInsc = 1
                        s2405.nrInsc = Mid(CNPJEmpregador, 1, 8)
                        ' Every value after the receipt comes from the current payroll record and
                        ' not from the stored one, so stored values are replaced by this month's
                        ' data.
                        s2405.Cpf = seFolha.Cpf
                        s2405.dtAlteracao = Convert.ToDateTime(data)
                        s2405.IDTrabalhador = seFolha.IDTrabalhador
                        s2405.nmBenefic = seFolha.nmBenefic
                        s2405.sexo = seFolha.sexo
                        s2405.racaCor = seFolha.racaCor
                        s2405.estCiv = seFolha.estCiv
                        s2405.incFisMen = seFolha.incFisMen
                        s2405.tpLograd_brasil = seFolha.tpLograd_brasil
                        s2405.dscLograd_brasil = seFolha.dscLograd_brasil
                        s2405.nrLograd_brasil = seFolha.nrLograd_brasil
                        s2405.complemento_brasil = seFolha.complemento_brasil
                        s2405.bairro_brasil = seFolha.bairro_brasil
                        s2405.cep_brasil = seFolha.cep_brasil
                        s2405.codMunic_brasil = seFolha.codMunic_brasil
                        s2405.uf_brasil = seFolha.uf_brasil
                        ' The dependants are those on the current payroll. Dependants stored with
                        ' the rectified record are not read.
                        s2405.listaDependentes = seFolha.listaDependentes

                        listMapping.Add(s2405)
                    End If
                Next
            End If

            ' In the rectification path there is at most one record per chosen IdESocial, in the
            ' order the grid list supplied them.
            Return listMapping
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the protocol into logXml for the row whose id equals the record's IdESocial. Returns
    ''' True even when no row matches.
    ''' </summary>
    Public Function UpdateEventoAceito(ByVal s2405 As S2405Mapping) As Boolean
        Try
            Using con As SqlConnection = New Connection().bancoESocial
                ' The update targets logXml, not S2405. protocolo and idESocial are bound from the
                ' Protocolo and IdESocial properties of the record passed in.
                Dim update As String =
                      "UPDATE logXml" &
                      " SET protocolo = @protocolo" &
                         " WHERE  id = @idESocial"

                ' The affected-row count is discarded, as in UpdateEventoProcessado.
                Dim retorno = con.Execute(update, s2405)
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same latest-per-CPF selection as ListESocial, restricted to IDTipoRetorno 1 and ordered
    ''' oldest first. Dependants are not loaded, so listaDependentes keeps its default.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S2405Mapping)
        Try

            Using conn = New Connection().bancoESocial

                ' The outer WHERE repeats the inner conditions. So if a rejected or excluded row
                ' shares a CPF's latest successful dataHora, only the accepted, not-excluded row
                ' is returned.
                Dim SQL = "SELECT S2405.* FROM S2405 INNER JOIN( SELECT S2405.cpf, MAX ( datahora) AS datahora FROM S2405 WHERE tpAmb = " & TipoAmbiente & " AND S2405.idTipoRetorno = 1 AND S2405.excluido <> 1 GROUP BY cpf ) AS tb1 ON S2405.cpf = tb1.cpf AND S2405.dataHora = tb1.datahora WHERE S2405.idTipoRetorno = 1 AND S2405.excluido <> 1 ORDER BY S2405.dataHora"
                Dim list As List(Of S2405Mapping) = conn.Query(Of S2405Mapping)(sql:=SQL).ToList

                ' An empty table or environment gives an empty list, not Nothing.
                Return list
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every S2405 row with tpAmb 2, the eSocial restricted-production environment,
    ''' whatever TipoAmbiente is. Rows in S2405Dependentes are not touched by this statement.
    ''' Returns True only if at least one row was deleted.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            ' The delete runs on its own connection, without a transaction, and takes no
            ' parameters.
            Using conn = New Connection().bancoESocial

                Dim Sql = "delete from S2405 where tpAmb = 2"

                ' Dapper returns the deleted-row count, and the Boolean conversion turns 0 into
                ' False and any other count into True.
                Dim retorno As Boolean = conn.Execute(Sql)
                Return retorno
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest record for the CPF with IDTipoRetorno 1 and not excluded, with its
    ''' dependants.
    ''' </summary>
    Public Function BuscaUltimoRegistro(ByVal cpf As Integer) As S2405Mapping
        Try
            Using conn As SqlConnection = New Connection().bancoESocial
                ' cpf is joined into the text as a number, for example 123 gives "tb1.cpf = 123".
                ' The CPF filter sits in the join condition, and the outer query does not repeat
                ' the idTipoRetorno or excluido conditions.
                Dim SQL0 = "SELECT S2405.* FROM S2405 INNER JOIN( SELECT S2405.cpf, MAX (datahora) AS datahora FROM S2405 WHERE tpAmb = " & TipoAmbiente & " AND idTipoRetorno = 1 AND excluido <> 1 GROUP BY cpf) AS tb1 ON S2405.cpf = tb1.cpf AND S2405.dataHora = tb1.datahora and tb1.cpf = " & cpf & " ORDER BY S2405.dataHora"

                ' If no row matches, s2405 is Nothing and reading IdESocial below throws. Two rows
                ' sharing the latest dataHora also throw here. In both cases the catch returns an
                ' empty record whose Cpf is Nothing, which is what callers test with
                ' IsNothing(se0.Cpf).
                Dim s2405 As S2405Mapping = conn.Query(Of S2405Mapping)(sql:=SQL0).SingleOrDefault


                Dim SQL1 = "select * from S2405Dependentes where idEsocial = @IdESocial"
                ' Dependants are loaded only by the found record's IdESocial, in the same way
                ' ListESocial loads them.
                Dim listD As List(Of S2405Dependente) = conn.Query(Of S2405Dependente)(sql:=SQL1, param:=New With {s2405.IdESocial}).ToList
                s2405.listaDependentes = listD

                Return s2405
            End Using
        Catch ex As Exception
            ' The empty record keeps every property at its default. The fallback branches in
            ' mostraGridS2405 and RETORNA_DADOS read only its Cpf.
            Dim mapp = New S2405Mapping
            Return mapp
        End Try

    End Function
End Class
