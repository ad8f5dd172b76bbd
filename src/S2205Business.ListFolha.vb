' Builds one worker record per qualifying payroll row for the period in the class's Ano and Mes,
' with personal, address, disability, dependent and contact data taken from the AFPAI tables.
' Seven queries run on one connection, each bound to the same @Ano/@Mes parameters. The first
' query picks which workers appear and in what order. The other six are loaded whole into memory
' and matched to each worker by IDTrabalhador, and dependents are gathered into a nested list per
' worker. Any exception is shown in a message box and an empty list is returned.
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class S2205Business
    Public Function ListFolha() As List(Of S2205Mapping)
        Try
            ' The connection is disposed when the Using block ends, including on the early Return
            ' inside it and when an exception leaves for the Catch.
            Using banco As SqlConnection = New Connection().banco
                Dim lista As New List(Of S2205Mapping)
                ' Dapper binds the anonymous object's properties by name to @Ano and @Mes, so
                ' every query below filters on the same period.
                Dim parametros = New With {.Ano = Ano, .Mes = Mes}

                ' Driving query: only rows whose ATIVID is not 1, whose CategoriaEsocial is in the
                ' listed set, whose NaoGerarEsocial is 0 and whose TIPMOVTO is in the listed set.
                ' The CASEs recode stored values: COR 2, 4, 8, 6, 0 become racaCor 1 to 5 in that
                ' order, and ESTCIVIL S, C, I, D, V become estCiv 1 to 5. Any other value yields
                ' NULL. For example, COR 8 gives racaCor 3.
                Dim sSQL As String = "SELECT AFPAI09.ID AS IDTrabalhador, afpai09.CPF AS Cpf, AFPAI09.NOME AS nmTrab, AFPAI09.SEXO AS sexo, CASE WHEN AFPAI09.COR = 2 THEN 1 WHEN AFPAI09.COR = 4 THEN 2 WHEN AFPAI09.COR = 8 THEN 3 WHEN AFPAI09.COR = 6 THEN 4 WHEN AFPAI09.COR = 0 THEN 5 END AS racaCor, CASE WHEN AFPAI09.ESTCIVIL = 'S' THEN 1 WHEN AFPAI09.ESTCIVIL = 'C' THEN 2 WHEN AFPAI09.ESTCIVIL = 'I' THEN 3 WHEN AFPAI09.ESTCIVIL = 'D' THEN 4 WHEN AFPAI09.ESTCIVIL = 'V' THEN 5 END AS estCiv, AFPAI09.INSTRAIS AS grauInstr, CASE WHEN AFPAI07.TIPOADM = 1 THEN 'S' ELSE 'N' END AS iniPriEmpr, AFPAI09.NomeSocial AS nmSoc " &
                                     "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                     "WHERE (AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes And afpai07.ATIVID <> 1) " &
                                     " And (afpai07.CategoriaEsocial in (101,102,103,104,105,301,302,303,306,307,308,309)) and AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN(1,2,8,13,20,22) " &
                                     "ORDER BY AFPAI09.ID"

                ' This list alone decides which workers are returned; rows from the later queries
                ' with no match here are ignored.
                Dim sqlAfpai07 As List(Of S2205Mapping) = banco.Query(Of S2205Mapping)(sSQL, parametros).ToList

                ' Both branches of each CASE yield 105, so every matched row carries 105 for
                ' paisNascto and paisNac whatever the stored country code is.
                sSQL = "SELECT AFPAI09.ID as IDTrabalhador, AFPAI09.DTNASC AS dtNascto_Trab, CASE WHEN AFPAI09.CodigoPais = '' THEN 105 ELSE 105 END AS paisNascto, CASE WHEN AFPAI09.NACRAIS = '' THEN 105 ELSE 105 END AS paisNac " &
                                     "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                     "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                Dim sqlAfpai09 As List(Of S2205Mapping) = banco.Query(Of S2205Mapping)(sSQL, parametros).ToList

                ' An empty TipoLogradouro becomes NULL and a Numero of '0' becomes 'S/N'. The CEP
                ' is cast to text with EXT_CEP appended, and the IBGE city code is cast to int.
                sSQL = "SELECT AFPAI09.ID AS IDTrabalhador, CASE WHEN AFPAI09.TipoLogradouro = '' THEN NULL ELSE AFPAI09.TipoLogradouro END AS tpLograd_brasil, AFPAI09.ENDERECO AS dscLograd_brasil, CASE WHEN AFPAI09.Numero = '0' THEN 'S/N' ELSE AFPAI09.Numero END AS nrLograd_brasil, AFPAI09.Complemento AS complemento_brasil, AFPAI09.BAIRRO AS bairro_brasil, cast(AFPAI09.CEP as nvarchar(255)) + AFPAI09.EXT_CEP  AS cep_brasil, cast(AFPAI09.CodigoCidadeIBGE as int) AS codMunic_brasil, AFPAI09.UF AS uf_brasil " &
                                     "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                     "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                Dim sqlAfpai09_end As List(Of S2205Mapping) = banco.Query(Of S2205Mapping)(sSQL, parametros).ToList

                ' DEFICIENTE '1' gives defFisica 'S' and anything else 'N'. TIPODEFICIENCIA '3',
                ' '2', '4' and '6' set visual, hearing, mental and reabReadap respectively.
                ' defIntelectual is always 'N'. CotaDeficiencia is compared as text, so any value
                ' sorting above '0' gives infoCota 'S'.
                sSQL = "SELECT AFPAI09.ID AS IDTrabalhador, CASE WHEN AFPAI09.DEFICIENTE = '1' THEN 'S' WHEN AFPAI09.DEFICIENTE = '2' THEN 'N' ELSE 'N' END AS defFisica, CASE WHEN AFPAI09.TIPODEFICIENCIA = '3' THEN 'S' ELSE 'N' END AS defVisual, CASE WHEN AFPAI09.TIPODEFICIENCIA = '2' THEN 'S' ELSE 'N' END AS defAuditiva, CASE WHEN AFPAI09.TIPODEFICIENCIA = '4' THEN 'S' ELSE 'N' END AS defMental, 'N' AS defIntelectual, CASE WHEN AFPAI09.TIPODEFICIENCIA = '6' THEN 'S' ELSE 'N' END AS reabReadap, CASE WHEN AFPAI09.CotaDeficiencia = '0' THEN 'N' WHEN AFPAI09.CotaDeficiencia > '0' THEN 'S' ELSE 'N' END as infoCota, AFPAI09.ObsDeficiencia AS observacao " &
                                     "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                     "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                Dim sqlAfpai09_Necessidades As List(Of S2205Mapping) = banco.Query(Of S2205Mapping)(sSQL, parametros).ToList

                ' Dependents come from AFPAI08 for the same period through an INNER JOIN, so
                ' workers with no dependent rows contribute nothing here. A one-character
                ' TipoDependente is left-padded with '0', so 3 becomes '03' while 12 stays '12'.
                ' DEPENIR and DEPENSF values 'P' or 'S' both map to 'S'.
                sSQL = "SELECT AFPAI09.ID as IDTrabalhador, AFPAI08.CODIGO as IDDependente, CASE WHEN lEN(AFPAI08.TipoDependente) = 1 THEN CONVERT ( VARCHAR,  '0' + CONVERT ( VARCHAR, AFPAI08.TipoDependente ) )  WHEN LEN(AFPAI08.TipoDependente) > 1 THEN CONVERT(VARCHAR,AFPAI08.TipoDependente) END AS tpDep, AFPAI08.NomDep AS nmDep, AFPAI08.DTNASC AS dtNascto, CASE WHEN AFPAI08.CPF = '' THEN NULL ELSE AFPAI08.CPF END AS cpfDep, AFPAI08.SEXO as sexoDep, CASE WHEN AFPAI08.DEPENIR = 'P' OR AFPAI08.DEPENIR = 'S' THEN 'S' WHEN AFPAI08.DEPENIR = 'N' THEN 'N' END AS depIRRF, CASE WHEN AFPAI08.DEPENSF = 'P' or AFPAI08.DEPENSF = 'S' THEN 'S' WHEN AFPAI08.DEPENSF = 'N' THEN 'N' END AS depSF, AFPAI08.DEPDEFFIS AS incTrab " &
                                     "FROM AFPAI09 INNER JOIN AFPAI08 ON AFPAI09.CODEMP = AFPAI08.CODEMP AND AFPAI09.CODFIRMA = AFPAI08.CODFIRMA AND AFPAI09.CHAPA = AFPAI08.CHAPA " &
                                     "WHERE AFPAI08.ANO = @Ano AND AFPAI08.MES = @Mes and afpai09.ID is not null"

                Dim SqlDependente As List(Of S2205Dependente) = banco.Query(Of S2205Dependente)(sSQL, parametros).ToList

                ' When DDD and TELEFONE combine to '0', the phone is NULL. Otherwise both are cast
                ' to text and concatenated, so DDD 11 with phone 12345678 gives '1112345678'.
                sSQL = "SELECT AFPAI09.ID AS IDTrabalhador, CASE WHEN cast( AFPAI09.DDD AS nvarchar( 2) ) + AFPAI09.TELEFONE = '0' THEN NULL ELSE cast (AFPAI09.DDD AS nvarchar) + cast(AFPAI09.TELEFONE as nvarchar) END AS fonePrinc, AFPAI09.email AS emailPrinc " &
                                     "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                     "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                Dim SqlContato As List(Of S2205Mapping) = banco.Query(Of S2205Mapping)(sSQL, parametros).ToList


                ' The matricula is the CHAPA as text plus '-' and CodigoEstabelecimento, so CHAPA
                ' 123 with code 45 gives '123-45'. cadIni is 'N' when admission falls on or after
                ' DataObrigatoriedadeFase1, formatted as yyyy-MM-dd, and 'S' otherwise. The regime
                ' comes from AFPAI06, matched on company, firm, period and function code.
                sSQL = "SELECT AFPAI09.ID AS IDTrabalhador, cast(AFPAI07.CHAPA as nvarchar(255)) + '-" & CodigoEstabelecimento & "'  AS matricula, AFpai06.Regime  AS tpRegTrab, AFPAI07.TIPOPREV AS tpRegPrev, CASE WHEN AFPAI07.DTAADMISSAO >= '" & DataObrigatoriedadeFase1.ToString("yyyy-MM-dd") & "' THEN 'N' ELSE 'S' END AS cadIni " &
                    " FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA" &
                    " LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                ' These rows are read into S2200Mapping, not S2205Mapping, and only tpRegTrab and
                ' tpRegPrev are taken from them below.
                Dim sqlAfpai07_FaixaIrrf As List(Of S2200Mapping) = banco.Query(Of S2200Mapping)(sSQL, parametros).ToList

                ' Each loop pass rebuilds one worker by copying the driving row and then looking
                ' up its matches in the in-memory lists by IDTrabalhador.
                For Each item In sqlAfpai07

                    Dim lista_item_Trabalhador As New S2205Mapping

                    lista_item_Trabalhador.IDTrabalhador = item.IDTrabalhador
                    lista_item_Trabalhador.Cpf = item.Cpf
                    lista_item_Trabalhador.nmTrab = item.nmTrab
                    lista_item_Trabalhador.sexo = item.sexo
                    lista_item_Trabalhador.racaCor = item.racaCor
                    lista_item_Trabalhador.estCiv = item.estCiv
                    lista_item_Trabalhador.grauInstr = item.grauInstr
                    lista_item_Trabalhador.nmSoc = item.nmSoc
                    ' DefaultIfEmpty supplies a fresh empty object when nothing matches, so the
                    ' field gets that object's default instead of raising an error.
                    ' SingleOrDefault throws when two or more rows share the ID, and the Catch
                    ' then returns an empty list.
                    lista_item_Trabalhador.paisNac = (From n In sqlAfpai09 Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.paisNac
                    ' A worker with no AFPAI06 match still gets a row here, because of the LEFT
                    ' JOIN, with null regime values.
                    lista_item_Trabalhador.tpRegtrab = (From n In sqlAfpai07_FaixaIrrf Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2200Mapping()).SingleOrDefault.tpRegTrab
                    lista_item_Trabalhador.tpRegPrev = (From n In sqlAfpai07_FaixaIrrf Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2200Mapping()).SingleOrDefault.tpRegPrev
                    ' The address lookup is repeated once per field, each time scanning the whole
                    ' address list again.
                    lista_item_Trabalhador.tpLograd_brasil = (From n In sqlAfpai09_end Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.tpLograd_brasil
                    lista_item_Trabalhador.dscLograd_brasil = (From n In sqlAfpai09_end Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.dscLograd_brasil
                    lista_item_Trabalhador.nrLograd_brasil = (From n In sqlAfpai09_end Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.nrLograd_brasil
                    lista_item_Trabalhador.complemento_brasil = (From n In sqlAfpai09_end Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.complemento_brasil
                    lista_item_Trabalhador.bairro_brasil = (From n In sqlAfpai09_end Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.bairro_brasil
                    lista_item_Trabalhador.cep_brasil = (From n In sqlAfpai09_end Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.cep_brasil
                    lista_item_Trabalhador.codMunic_brasil = (From n In sqlAfpai09_end Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.codMunic_brasil
                    lista_item_Trabalhador.uf_brasil = (From n In sqlAfpai09_end Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.uf_brasil

                    ' Without a matching disability row, these fields keep the defaults of a new
                    ' S2205Mapping.
                    If (From n In sqlAfpai09_Necessidades Where n.IDTrabalhador = item.IDTrabalhador Select n).Count > 0 Then
                        lista_item_Trabalhador.defFisica = (From n In sqlAfpai09_Necessidades Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.defFisica
                        lista_item_Trabalhador.defVisual = (From n In sqlAfpai09_Necessidades Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.defVisual
                        lista_item_Trabalhador.defAuditiva = (From n In sqlAfpai09_Necessidades Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.defAuditiva
                        lista_item_Trabalhador.defMental = (From n In sqlAfpai09_Necessidades Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.defMental
                        lista_item_Trabalhador.defIntelectual = (From n In sqlAfpai09_Necessidades Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.defIntelectual
                        lista_item_Trabalhador.reabReadap = (From n In sqlAfpai09_Necessidades Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.reabReadap
                        lista_item_Trabalhador.infoCota = (From n In sqlAfpai09_Necessidades Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.infoCota
                        lista_item_Trabalhador.observacao = (From n In sqlAfpai09_Necessidades Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.observacao
                    End If


                    ' Every dependent row is scanned for every worker, so the work grows with
                    ' workers times dependents.
                    Dim listaDependente As New List(Of S2205Dependente)
                    For Each dep In SqlDependente
                        Dim lista_Dependente = New S2205Dependente
                        If dep.IDTrabalhador = item.IDTrabalhador Then
                            ' The IDEsocial on each dependent is copied from the worker's driving
                            ' row.
                            lista_Dependente.IDEsocial = item.idESocial
                            lista_Dependente.IDTrabalhador = dep.IDTrabalhador
                            lista_Dependente.IDDependente = dep.IDDependente
                            lista_Dependente.tpDep = dep.tpDep
                            lista_Dependente.nmDep = dep.nmDep
                            lista_Dependente.dtNascto = dep.dtNascto
                            lista_Dependente.depIRRF = dep.depIRRF
                            lista_Dependente.sexoDep = dep.sexoDep
                            lista_Dependente.cpfDep = dep.cpfDep
                            lista_Dependente.depIRRF = dep.depIRRF
                            lista_Dependente.depSf = dep.depSf
                            lista_Dependente.incTrab = dep.incTrab
                            listaDependente.Add(lista_Dependente)
                        End If
                    Next

                    ' A worker with no dependents gets an empty list, not Nothing.
                    lista_item_Trabalhador.listaDependente = listaDependente

                    ' Phone and email are set only when a contact row exists; otherwise they stay
                    ' at their defaults.
                    If (From n In SqlContato Where n.IDTrabalhador = item.IDTrabalhador Select n).Count > 0 Then
                        lista_item_Trabalhador.fonePrinc = (From n In SqlContato Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.fonePrinc
                        lista_item_Trabalhador.emailPrinc = (From n In SqlContato Where n.IDTrabalhador = item.IDTrabalhador Select n).DefaultIfEmpty(New S2205Mapping()).SingleOrDefault.emailPrinc
                    End If

                    ' Because rows are added in the loop's order, the output follows the driving
                    ' query's ORDER BY AFPAI09.ID.
                    lista.Add(lista_item_Trabalhador)
                Next
                Return lista
            End Using
        Catch alerta As System.Exception
            ' The full exception text, stack trace included, is shown to the user in a message
            ' box.
            MsgBox(alerta.ToString)
            ' An empty list is returned on failure, so a caller cannot tell an error apart from a
            ' period with no qualifying workers.
            Dim lista As New List(Of S2205Mapping)
            Return lista
        End Try
    End Function
End Class
