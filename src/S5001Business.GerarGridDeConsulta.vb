' Reads S5001 records from the eSocial database and turns them into rows for a consultation grid
' that sets eSocial values beside payroll values. ListESocialSucesso loads the newest records for
' the period built from [Shared].Ano and [Shared].Mes, and ContarEvento counts the rows for one
' idEsocial. GerarGridDeConsulta takes the value rows from ValoresEsocial and fills in
' descriptions and the payroll value through other methods of the class. Each method opens its own
' connection and, on any exception, shows a message box and returns Nothing or 0.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S5001Business

#Region "CONSULTAR"
    '    idESocial
    'nrRecibo
    'cpf
    'indApuracao
    'perApur
    'nrInsc
    'codLotacao
    'matricula
    'codCateg
    'Valor esocial

    '13º
    'indSimples
    'indSimples = 0 não
    'indSimples = 1 sim

    'Valor folha
    ' tpValor	dessc	indSimples	ind13
    '11	Salário Base	    1	    não	    0
    '12	Adiantamento 13 	    1	    sim	    1
    '13	13º salario integral    1	    sim	    2
    '21	CONTRIBUIÇÃO à PREVIDÊNCIA SOCIAL 	2	    não	    0
    '31	Base de Cálculo do FGTS 	3	    não	    0
    '32	FGTS 	3	    não	    0
    Public Function ListESocialSucesso() As List(Of S5001Mapping)
        Try
            Using dbSocial = (New Connection()).bancoESocial
                ' Builds perApur as year, dash, two-digit month; for example a Mes of "3" is
                ' padded to "03", giving "<Ano>-03".
                Dim mesAtual = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")

                ' The subquery keeps the largest dataHora per indApuracao, perApur, cpf and
                ' IDEvento within the tpAmb environment, and the join keeps only the S5001 rows
                ' carrying that dataHora, so only the newest version of each event per group is
                ' returned.
                Dim comandoSQL = "SELECT S.* " &
                 "FROM S5001 S " &
                 "INNER JOIN( " &
                 "SELECT f.IDEvento, f.indApuracao, f.perApur, f.cpf, max( f.dataHora) AS dataHora " &
                 "FROM S5001 f WHERE f.tpAmb = @tpAmb" &
                 " GROUP BY f.indApuracao, f.perApur, f.cpf, f.IDEvento" &
                 " ) AS tb ON S.indApuracao = tb.indApuracao AND s.perApur = tb.perApur AND s.cpf = tb.cpf AND s.dataHora = tb.dataHora and s.IDEvento = tb.IDEvento where s.perApur = @perApur order by s.datahora"

                Dim s5001 = dbSocial.Query(Of S5001Mapping)(comandoSQL, New With {.tpAmb = [Shared].TipoAmbiente, .perApur = mesAtual}).ToList()

                ' In month 12, annual records are also loaded; their perApur is the year alone, so
                ' they would not match the monthly "Ano-Mes" filter.
                If [Shared].Mes = 12 Then
                    ' Unlike the monthly query, this grouping leaves out IDEvento, so only one
                    ' newest row per indApuracao, perApur and cpf is kept.
                    Dim comandoSQLAnual = "SELECT S.* " &
                    "FROM S5001 S " &
                    "INNER JOIN( " &
                    "SELECT f.indApuracao, f.perApur, f.cpf, max( f.dataHora) AS dataHora " &
                    "FROM S5001 f WHERE f.tpAmb = @tpAmb" &
                    " GROUP BY f.indApuracao, f.perApur, f.cpf" &
                    " ) AS tb ON S.indApuracao = tb.indApuracao AND s.perApur = tb.perApur AND s.cpf = tb.cpf AND s.dataHora = tb.dataHora where s.perApur = @perApur order by s.datahora"

                    Dim s5001Anual = dbSocial.Query(Of S5001Mapping)(comandoSQLAnual, New With {.tpAmb = [Shared].TipoAmbiente, .perApur = [Shared].Ano}).ToList()

                    ' Annual rows are appended after the monthly ones, so the combined list is
                    ' ordered by dataHora only within each part.
                    s5001.AddRange(s5001Anual)
                End If

                Return s5001
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Callers get Nothing rather than an empty list on failure and must check for it.
            Return Nothing
        End Try
    End Function

    Public Function ContarEvento(idEsocial As String) As Integer
        Dim total As Integer
        Try
            Using dbSocial = (New Connection()).bancoESocial

                Dim comandoSQL = "Select count(*) from S5001 where idEsocial = @idEsocial"

                ' count(*) yields a single row; SingleOrDefault would give 0 if no row came back.
                Dim qtdRegistros = (dbSocial.Query(Of Integer)(comandoSQL, New With {.idEsocial = idEsocial})).SingleOrDefault
                total = qtdRegistros

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' A failure also returns 0, the same result as an id with no rows.
            Return 0
        End Try
        Return total
    End Function

    'idESocial
    'cpf
    'nrInsc
    'codLotacao
    'matricula
    'codCateg
    '13º - indSimplesDescricao
    'indSimples
    'indSimples = 0 não
    'indSimples = 1 sim
    '13º - ind13Descricao
    '13
    'tpValor
    'tpValorDescricao
    'Valor esocial
    'Valor folha

    ' tpValor	dessc	indSimples	ind13
    '11	Salário Base	    1	    não	    0
    '12	Adiantamento 13 	    1	    sim	    1
    '13	13º salario integral    1	    sim	    2
    '21	CONTRIBUIÇÃO à PREVIDÊNCIA SOCIAL 	2	    não	    0
    '31	Base de Cálculo do FGTS 	3	    não	    0
    '32	FGTS 	3	    não	    0
    Public Function GerarGridDeConsulta(idEsocial As String) As List(Of S5001MontaGrid)
        Try
            Dim montagrid As New List(Of S5001MontaGrid)

            Dim valores = ValoresEsocial(idEsocial)

            ' One grid row is produced for each row returned by ValoresEsocial, so an id with
            ' several value rows appears several times.
            For Each item In valores
                Dim itemGrid As New S5001MontaGrid
                itemGrid.idEsocial = item.idEsocial
                itemGrid.cpf = item.cpf
                itemGrid.nrInsc = item.nrInsc
                itemGrid.codLotacao = item.codLotacao
                itemGrid.matricula = item.matricula
                itemGrid.codCateg = item.codCateg
                itemGrid.indSimples = item.indSimples
                itemGrid.indSimplesDescricao = indSimplesDescricao(item.indSimples)
                itemGrid.ind13 = item.ind13
                itemGrid.ind13Descricao = ind13Descricao(item.ind13)
                itemGrid.tpValor = item.tpValor
                itemGrid.tpValorDescricao = tpValorDescricao(item.tpValor)
                itemGrid.ValorEsocial = item.ValorEsocial

                Dim TipoEvento = BuscaIDEsocialReferenciaEvento(item.idEsocial)
                Dim indExistem13 As String = ""

                ' Only events of type S2299 are passed to ValoresFolha with "sim" for the
                ' 13th-salary flag; every other type gets "não".
                If TipoEvento = "S2299" Then
                    indExistem13 = "sim"
                Else
                    indExistem13 = "não"
                End If

                'calcular Valor folha
                itemGrid.ValorFolha = ValoresFolha(item.cpf, item.matricula, item.ind13, item.tpValor, indExistem13)



                montagrid.Add(itemGrid)
            Next

            Return montagrid
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ValoresEsocial(idEsocial As String) As List(Of S5001MontaGrid)
        Try
            Using dbSocial = (New Connection()).bancoESocial


                ' The three child tables are each joined on idESocial alone, so their rows
                ' multiply: 2 establishment rows, 3 category rows and 4 base rows give 24 result
                ' rows. The tpValor <> 19 filter also drops rows with no S5001InfoBaseCS match,
                ' because a NULL tpValor fails the comparison.
                Dim comandoSQL = "SELECT
	S5001.idESocial,
    S5001.cpf,
	S5001IdeEstabLot.nrInsc,
	S5001IdeEstabLot.codLotacao,
	S5001InfoCategIncid.matricula,
	S5001InfoCategIncid.codCateg,
    S5001InfoCategIncid.indSimples,	
    S5001InfoBaseCS.ind13,
    S5001InfoBaseCS.tpValor,
	S5001InfoBaseCS.valor as ValorEsocial
FROM
	S5001
	LEFT JOIN S5001IdeEstabLot ON S5001.idESocial = S5001IdeEstabLot.IDEsocial
	LEFT JOIN S5001InfoCategIncid ON S5001.idESocial = S5001InfoCategIncid.IDEsocial
	LEFT JOIN S5001InfoBaseCS ON S5001.idESocial = S5001InfoBaseCS.IDEsocial 	
    where S5001.idEsocial = @idEsocial and S5001InfoBaseCS.tpValor <> 19"

                ' Dapper maps result columns to S5001MontaGrid properties by name, which is why
                ' the valor column is aliased ValorEsocial.
                Dim valores = dbSocial.Query(Of S5001MontaGrid)(comandoSQL, New With {.idEsocial = idEsocial}).ToList

                Return valores
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

#End Region

End Class
