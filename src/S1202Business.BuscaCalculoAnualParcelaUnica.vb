' Builds a list of per-CPF S1202Mapping records for the year held in Ano. One query finds the
' distinct CPFs, and four more load payment demonstrations, establishments, remuneration groups
' and remuneration items. Nested loops then join those flat rows in memory into a tree keyed by
' cpf, ideDmDev and IDTrabalhador. All five queries share the filter on year,
' Movimento.IDTipoCalculo 20 to 22, TIPOPREV 2, NaoGerarEsocial 0 and the TIPMOVTO list, and they
' bind the same parameter object. Names and payment dates come from BuscaNomeFolha and
' BuscaMovimento. Any exception shows a message box and makes the method return Nothing.
Imports BraleLio.ExtendedMethods
Imports Dapper
Imports System.Data.SqlClient
Imports System.Xml.Serialization

Partial Public Class S1202Business
    ''' <summary>
    ''' Returns one S1202Mapping per distinct CPF. Each one holds its demonstrations, each
    ''' demonstration holds at most one establishment, and each establishment holds the remuneration
    ''' groups and their deduplicated items. Callers must handle a Nothing result, because every
    ''' failure is caught below and turned into Nothing.
    ''' </summary>
    Public Function BuscaCalculoAnualParcelaUnica() As List(Of S1202Mapping)
        ' The Using sits inside the Try, so a failure to open the connection also ends in the
        ' message box and the Nothing result.
        Try
            ' The connection is disposed when the Using block ends, whether the method returns
            ' from inside it or throws.
            Using banco As SqlClient.SqlConnection = (New Connection).banco

                Dim RetornoS1202 As New List(Of S1202Mapping)

                ' Dapper maps the Ano property of this anonymous object to @Ano in every query
                ' below, so the same instance is reused for all five calls.
                Dim parametros As Object = New With {.Ano = Ano}

                ' This query joins ItemESocial and Movimento on the row's own month. The detail
                ' queries below fix Mes = 12 and require ItemESocial.IDTipoCalculo = 21. A CPF can
                ' therefore be listed here yet have no detail rows. Because the Movimento join
                ' also compares against ItemESocial.IDTipoCalculo, a row with no ItemESocial match
                ' gives a NULL Movimento.IDTipoCalculo, and the IN filter drops it.
                Dim queryS1202 As String = "SELECT DISTINCT afpai09.CPF AS cpf " _
                & "FROM AFPAI07 " _
                & "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                & "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " _
                & "LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes " _
                & "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " _
                & "WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN ( 20, 21, 22) ) AND AFPAI07.TIPOPREV = 2 AND AFpai07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN(1,2,8,13,20,22,11)"

                ' 1 Trabalhador
                ' informações de pagamento...
                Dim ListaCpfs As List(Of S1202Mapping) = banco.Query(Of S1202Mapping)(queryS1202, parametros).ToList()

                ' Only cpf, ideDmDev and codCateg from this result are used below. codCateg comes
                ' from CategoriaEsocial, which is a different column from the AFPAI07.CATEGORIA
                ' read by the items query.
                Dim queryDmDev As String = "SELECT DISTINCT afpai09.CPF AS cpf, AFPAI09.ID AS IDTrabalhador, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg " _
                & "FROM AFPAI07 " _
                & "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                & "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " _
                & "LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 " _
                & "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO " _
                & "LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA " _
                & "WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN(1,2,8,13,20,22,11) AND AFPAI07.TIPOPREV = 2"

                ' tpInsc becomes 1 only when the CGC is exactly 14 characters; for example, an
                ' 11-character value yields NULL. AFPAI02 is joined per company, firm, year and
                ' month, so one demonstration can return several establishment rows. The loop
                ' below keeps only the first of them.
                Dim QueryIdeEstab As String =
                "SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, afpai09.CHAPA, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, AFPAI02.LotacaoTributaria AS codLotacao " _
                & "FROM AFPAI07 " _
                & "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                & "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " _
                & "LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 " _
                & "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO " _
                & "LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI02.codfirma = AFPAI07.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES " _
                & "WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN(1,2,8,13,20,22,11) AND AFPAI07.TIPOPREV = 2 "

                ' dados de movimento e estabelecimentos
                Dim queryRenum As String =
                    "SELECT DISTINCT  AFPAI09.cpf AS cpf, AFPAI09.ID AS IDTrabalhador, Movimento.ID AS ideDmDev, CAST( AFPAI09.CHAPA AS nvarchar (255)) + '-" & CodigoEstabelecimento & "' AS matricula " _
                     & "FROM AFPAI07 " _
                & "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                & "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " _
                & "LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 " _
                & "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO " _
                & "WHERE AFPAI07.ANO = @Ano AND ( Movimento.IDTipoCalculo IN (20, 21, 22) ) AND AFPAI07.TIPOPREV = 2 AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN(1,2,8,13,20,22,11) ORDER BY AFPAI09.ID"

                ' qtdRubr and fatorRubr both read AFPAI16.HVENDES, and indApurIR is the constant
                ' 0. In the detail queries the WHERE test on Movimento.IDTipoCalculo removes rows
                ' without a Movimento match, while a missing ItemESocial match still leaves the
                ' row in place with NULL codRubr, CodIncFGTS and natRubr.
                Dim queryItensRemun As String =
"SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr " _
                   & "FROM AFPAI07 " _
                   & "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                   & "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " _
                   & "LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 " _
                   & "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO " _
                   & "LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA " _
                   & "WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN(1,2,8,13,20,22,11) AND AFPAI07.TIPOPREV = 2 "

                ' informações de itens salario e pagtos
                Dim RetornoQueryDmDev As List(Of S1202DmDev) = banco.Query(Of S1202DmDev)(queryDmDev, parametros).ToList()
                ' All detail sets are loaded before any looping. Matching then happens in memory,
                ' so the query count stays fixed at five however many CPFs there are.
                Dim RetornoQueryIdeEstab As List(Of S1202InfoPerApurIdeEstab) = banco.Query(Of S1202InfoPerApurIdeEstab)(QueryIdeEstab, parametros).ToList()
                ' The matricula column is CHAPA followed by a hyphen and CodigoEstabelecimento;
                ' for example, chapa 123 becomes "123-" plus that code. The rows arrive ordered by
                ' AFPAI09.ID, which sets the order of the remuneration groups built below.
                Dim RetornoQueryRendum As List(Of S1202InfoPerApurRenumPerApur) = banco.Query(Of S1202InfoPerApurRenumPerApur)(queryRenum, parametros).ToList()
                Dim RetornoQueryItensRemun As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)(queryItensRemun, parametros).ToList()

                ' ListaCpfs is DISTINCT on CPF, so each CPF produces exactly one S1202Mapping,
                ' even when the CPF has several chapas.
                For Each registro As S1202Mapping In ListaCpfs
                    Dim adicionar As New S1202Mapping
                    adicionar.cpf = registro.cpf

                    adicionar.nome = BuscaNomeFolha(registro.cpf)

                    ' indApuracao is fixed at 2 and perApur holds only the year, never a month, so
                    ' every record produced here covers the whole of Ano.
                    adicionar.indApuracao = 2
                    adicionar.perApur = Ano

                    Dim listaDev As New List(Of S1202DmDev)

                    ' Info Per Apur Dev  e Totais por Trabalhador
                    For Each DevPerApur As S1202DmDev In RetornoQueryDmDev
                        ' This counts the demonstrations already added for the same cpf and
                        ' ideDmDev. Repeated DmDev rows, which differ only in chapa or
                        ' IDTrabalhador, therefore produce one demonstration.
                        Dim contagemTrabalhador = listaDev.Where(Function(e) e.cpf = DevPerApur.cpf And e.ideDmDev = DevPerApur.ideDmDev).Count()
                        If DevPerApur.cpf = registro.cpf And contagemTrabalhador = 0 Then
                            Dim addDev As New S1202DmDev
                            addDev.cpf = registro.cpf
                            addDev.ideDmDev = DevPerApur.ideDmDev
                            addDev.codCateg = DevPerApur.codCateg
                            ' The payment date is looked up once per demonstration by its
                            ' Movimento ID.
                            addDev.dtPgto = BuscaMovimento(DevPerApur.ideDmDev)

                            Dim ListaInfoIdnEstab As New List(Of S1202InfoPerApurIdeEstab)

                            'InfoPerApurIdeEstab
                            For Each Estab As S1202InfoPerApurIdeEstab In RetornoQueryIdeEstab
                                ' ListaInfoIdnEstab is new for each demonstration, and every entry
                                ' in it carries that demonstration's cpf and ideDmDev. After the
                                ' first match is added, Duplicados is 1 for every later row, so at
                                ' most one establishment is kept. Which one is kept depends on row
                                ' order, and QueryIdeEstab has no ORDER BY.
                                Dim Duplicados = ListaInfoIdnEstab.Where(Function(e) e.cpf = Estab.cpf And e.ideDmDev = Estab.ideDmDev).Count()

                                ' The codLotacao returned by the query is not copied into
                                ' addEstab.
                                If Estab.cpf = registro.cpf And DevPerApur.ideDmDev = Estab.ideDmDev And Duplicados = 0 Then
                                    Dim addEstab As New S1202InfoPerApurIdeEstab
                                    addEstab.cpf = registro.cpf
                                    addEstab.ideDmDev = DevPerApur.ideDmDev
                                    addEstab.tpInsc = Estab.tpInsc
                                    addEstab.nrInsc = Estab.nrInsc

                                    Dim ListaRemun As New List(Of S1202InfoPerApurRenumPerApur)

                                    ' infoPerApurReminPerApur
                                    For Each Renum As S1202InfoPerApurRenumPerApur In RetornoQueryRendum
                                        ' There is no duplicate check here. Each Renum row for
                                        ' this cpf and demonstration becomes its own group; for
                                        ' example, two IDTrabalhador values under one CPF give two
                                        ' groups.
                                        If Renum.cpf = registro.cpf And Renum.ideDmDev = DevPerApur.ideDmDev Then
                                            Dim addRemun As New S1202InfoPerApurRenumPerApur
                                            addRemun.IDTrabalhador = Renum.IDTrabalhador
                                            addRemun.ideDmDev = Renum.ideDmDev
                                            addRemun.matricula = Renum.matricula

                                            Dim listaItensRemun As New List(Of S1202InfoPerApurItensRemun)
                                            ' S-1202 - itensRemun 1-N

                                            For Each Itens As S1202InfoPerApurItensRemun In RetornoQueryItensRemun
                                                ' Items are matched by IDTrabalhador rather than
                                                ' cpf, so each group receives only the rows of its
                                                ' own worker record.
                                                If Itens.IDTrabalhador = Renum.IDTrabalhador And Itens.ideDmDev = Renum.ideDmDev Then

                                                    ' 30/09/2021
                                                    Dim contagem = RetornoQueryItensRemun.Where(Function(e) e.IDTrabalhador = Itens.IDTrabalhador And e.ideDmDev = Itens.ideDmDev).Count()

                                                    If contagem = 1 Then ' verifica codigos duplicados 

                                                        If Itens.categoria = 20 Or Itens.categoria = 12 Or Itens.categoria = 19 Or Itens.categoria = 2 Then 'Empregador Pessoa Física ou Segurado Especial
                                                            ' For the four listed categories, the single row is
                                                            ' emitted only when CodIncFGTS is the string "00".
                                                            ' For example, category 12 with "11" produces no
                                                            ' item.
                                                            If Itens.CodIncFGTS = "00" Then

                                                                Dim AddItens As New S1202InfoPerApurItensRemun
                                                                AddItens.IDTrabalhador = Itens.IDTrabalhador
                                                                AddItens.ideDmDev = Itens.ideDmDev
                                                                AddItens.codRubr = Itens.codRubr
                                                                AddItens.ideTabRubr = Itens.ideTabRubr

                                                                ' All three amounts pass through FormatDecimalPlaces
                                                                ' with 2, which gives every emitted item the same
                                                                ' precision on both paths.
                                                                AddItens.qtdRubr = FormatDecimalPlaces(Itens.qtdRubr, 2)
                                                                AddItens.fatorRubr = FormatDecimalPlaces(Itens.fatorRubr, 2)
                                                                AddItens.vrRubr = FormatDecimalPlaces(Itens.vrRubr, 2)

                                                                AddItens.indApurIR = Itens.indApurIR

                                                                ' Only natRubr "9253" gets a descFolha block, with
                                                                ' tpDesc 1 and empty institution, document and
                                                                ' observation fields. All other items leave
                                                                ' descFolha unset.
                                                                If Itens.natRubr = "9253" Then

                                                                    AddItens.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    AddItens.descFolha.tpDesc = 1
                                                                    AddItens.descFolha.instFinanc = ""
                                                                    AddItens.descFolha.nrDoc = ""
                                                                    AddItens.descFolha.observacao = ""

                                                                End If

                                                                listaItensRemun.Add(AddItens)
                                                            End If

                                                        Else

                                                            ' Within this Else the category is none of the four,
                                                            ' so this test always holds and the single row is
                                                            ' emitted whatever its CodIncFGTS.
                                                            If Itens.categoria <> 20 And Itens.categoria <> 12 And Itens.categoria <> 19 And Itens.categoria <> 2 Then
                                                                Dim AddItens As New S1202InfoPerApurItensRemun
                                                                AddItens.IDTrabalhador = Itens.IDTrabalhador
                                                                AddItens.ideDmDev = Itens.ideDmDev
                                                                AddItens.codRubr = Itens.codRubr
                                                                AddItens.ideTabRubr = Itens.ideTabRubr

                                                                AddItens.qtdRubr = FormatDecimalPlaces(Itens.qtdRubr, 2)
                                                                AddItens.fatorRubr = FormatDecimalPlaces(Itens.fatorRubr, 2)
                                                                AddItens.vrRubr = FormatDecimalPlaces(Itens.vrRubr, 2)

                                                                AddItens.indApurIR = Itens.indApurIR

                                                                If Itens.natRubr = "9253" Then

                                                                    AddItens.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    AddItens.descFolha.tpDesc = 1
                                                                    AddItens.descFolha.instFinanc = ""
                                                                    AddItens.descFolha.nrDoc = ""
                                                                    AddItens.descFolha.observacao = ""

                                                                End If

                                                                listaItensRemun.Add(AddItens)
                                                            End If
                                                        End If

                                                    ElseIf contagem > 1 Then ' se tiver item sobrepondo

                                                        ' ListaItensSobrepostos uses the same filter, in the
                                                        ' same order, as the loop over
                                                        ' RetornoQueryItensRemun. It is rebuilt for every
                                                        ' row of the group.
                                                        Dim ListaItensSobrepostos As List(Of S1202InfoPerApurItensRemun) = RetornoQueryItensRemun.Where(Function(e) e.IDTrabalhador = Itens.IDTrabalhador And e.ideDmDev = Itens.ideDmDev).ToList()
                                                        ' SingleOrDefault throws if the group's rows carry
                                                        ' more than one distinct categoria. That exception
                                                        ' reaches the Catch, so the whole method returns
                                                        ' Nothing.
                                                        Dim GrupoDeIndice = (From x In ListaItensSobrepostos Select cat = x.categoria).Distinct().SingleOrDefault()

                                                        Dim Categoria As Integer = GrupoDeIndice

                                                        ' Both arms of this If build the item identically.
                                                        ' For a multi-row group, the category therefore
                                                        ' matters only through the single-category
                                                        ' requirement above.
                                                        If Categoria = 20 Or Categoria = 12 Or Categoria = 19 Or Categoria = 2 Then
                                                            ' informar o proprio, pois é unica parcela
                                                            Dim ItemSobreposto = ListaItensSobrepostos.Where(Function(e) e.codRubr = Itens.codRubr).FirstOrDefault()

                                                            ' jaInformado checks what has already been added for
                                                            ' this item code, so each code is emitted once, from
                                                            ' its first row. Unlike the
                                                            ' single-item branch, this path does not test
                                                            ' CodIncFGTS for categories 20, 12, 19 and 2.
                                                            Dim jaInformado As Integer = listaItensRemun.Where(Function(e) e.codRubr = Itens.codRubr).Count()

                                                            ' listaItensRemun is new for each remuneration
                                                            ' group, so the same code can appear again under
                                                            ' another group of the same CPF.
                                                            If jaInformado = 0 Then
                                                                Dim AddItens As New S1202InfoPerApurItensRemun
                                                                AddItens.IDTrabalhador = ItemSobreposto.IDTrabalhador
                                                                AddItens.ideDmDev = ItemSobreposto.ideDmDev
                                                                AddItens.codRubr = ItemSobreposto.codRubr
                                                                AddItens.ideTabRubr = ItemSobreposto.ideTabRubr

                                                                AddItens.qtdRubr = FormatDecimalPlaces(ItemSobreposto.qtdRubr, 2)
                                                                AddItens.fatorRubr = FormatDecimalPlaces(ItemSobreposto.fatorRubr, 2)
                                                                AddItens.vrRubr = FormatDecimalPlaces(ItemSobreposto.vrRubr, 2)

                                                                AddItens.indApurIR = ItemSobreposto.indApurIR

                                                                ' This reads natRubr from Itens, which here is the
                                                                ' same row as ItemSobreposto, as traced above.
                                                                If Itens.natRubr = "9253" Then

                                                                    AddItens.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    AddItens.descFolha.tpDesc = 1
                                                                    AddItens.descFolha.instFinanc = ""
                                                                    AddItens.descFolha.nrDoc = ""
                                                                    AddItens.descFolha.observacao = ""

                                                                End If

                                                                listaItensRemun.Add(AddItens)
                                                            End If
                                                        Else

                                                            ' The same first-row-per-code rule applies to
                                                            ' categories outside the four; only the row with the
                                                            ' first occurrence of each codRubr is emitted.
                                                            Dim ItemSobreposto = ListaItensSobrepostos.Where(Function(e) e.codRubr = Itens.codRubr).FirstOrDefault()

                                                            ' Counting against listaItensRemun rather than the
                                                            ' query result is what lets the first occurrence
                                                            ' through and blocks every later one.
                                                            Dim jaInformado As Integer = listaItensRemun.Where(Function(e) e.codRubr = Itens.codRubr).Count()

                                                            If jaInformado = 0 Then
                                                                Dim AddItens As New S1202InfoPerApurItensRemun
                                                                AddItens.IDTrabalhador = ItemSobreposto.IDTrabalhador
                                                                AddItens.ideDmDev = ItemSobreposto.ideDmDev
                                                                AddItens.codRubr = ItemSobreposto.codRubr
                                                                AddItens.ideTabRubr = ItemSobreposto.ideTabRubr

                                                                AddItens.qtdRubr = FormatDecimalPlaces(ItemSobreposto.qtdRubr, 2)
                                                                AddItens.fatorRubr = FormatDecimalPlaces(ItemSobreposto.fatorRubr, 2)
                                                                AddItens.vrRubr = FormatDecimalPlaces(ItemSobreposto.vrRubr, 2)

                                                                AddItens.indApurIR = ItemSobreposto.indApurIR

                                                                If Itens.natRubr = "9253" Then

                                                                    AddItens.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    AddItens.descFolha.tpDesc = 1
                                                                    AddItens.descFolha.instFinanc = ""
                                                                    AddItens.descFolha.nrDoc = ""
                                                                    AddItens.descFolha.observacao = ""

                                                                End If

                                                                ' The item takes its values from the first row of
                                                                ' its code, so the amounts of later rows with the
                                                                ' same code are dropped, not summed.
                                                                listaItensRemun.Add(AddItens)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next

                                            ' S-1202 - itensRemun 1-N
                                            addRemun.listaInfoPerApurItensRemun = listaItensRemun

                                            ' A group is added even when none of its rows
                                            ' qualified, leaving it with an empty item list.
                                            ListaRemun.Add(addRemun)
                                        End If
                                    Next

                                    ' An establishment likewise keeps an empty group list when no
                                    ' Renum row matched its demonstration.
                                    addEstab.listaInfoPerApurRemunPerApur = ListaRemun
                                    ListaInfoIdnEstab.Add(addEstab)
                                End If
                            Next
                            ' A demonstration is added even with no establishment, because nothing
                            ' checks ListaInfoIdnEstab for emptiness.
                            addDev.listaInfoPerApur = ListaInfoIdnEstab

                            listaDev.Add(addDev)
                        End If

                        ' This runs on every DmDev iteration and assigns the same list reference,
                        ' so later additions are still visible. If RetornoQueryDmDev is empty,
                        ' listaDmDev is never assigned for any CPF.
                        adicionar.listaDmDev = listaDev
                    Next

                    ' Every CPF is added even when it has no demonstrations, which can happen
                    ' because the CPF query uses different month and calculation-type joins.
                    RetornoS1202.Add(adicionar)
                Next

                ' Returning inside the Using disposes the connection before the caller receives
                ' the list.
                Return RetornoS1202

            End Using
        Catch ex As Exception
            ' The full exception text is shown to the user, and nothing is rethrown or logged
            ' here. The caller sees only the Nothing result.
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

End Class
