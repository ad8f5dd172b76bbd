Imports Dapper

''' <summary>
''' Data access for the S5011 event tables. FiltraDados turns a return XML into an S5011Mapping
''' tree, Insert stores that tree in one transaction, and UpdateEventoProcessado records the
''' processing result. The remaining methods read the stored rows back for the grid, for payroll
''' comparison and for reports. Each database method gets its own connection from a new Connection
''' object: bancoESocial for the event tables, banco for payroll figures and bancoBW for category
''' descriptions. Every method except Get shows a caught exception with MsgBox and returns a
''' fallback such as Nothing, False, 0 or an empty list instead of rethrowing.
''' </summary>
Public Class S5011Business
    ''' <summary>
    ''' Returns a list with one S5011Mapping built from literal values, with child lists nested as
    ''' Insert and FiltraDados use them. It holds two establishments, each with two lotações, two
    ''' commercial bases and four establishment revenue codes, plus four contributor revenue codes
    ''' on the header. No query is run. An exception returns Nothing without a message, unlike the
    ''' other methods of the class.
    ''' </summary>
    Public Function [Get]() As List(Of S5011Mapping)
        Try
            ' The Using block disposes the connection when the block ends, also when the Return
            ' inside it leaves the block.
            Using banco As SqlClient.SqlConnection = New Connection().banco
                Dim sql = ""

                ' Result list; it receives the single header only after all child lists below have
                ' been built and attached.
                Dim listaS5011 As New List(Of S5011Mapping)

                ' The header carries the period, the contributor registration and the header
                ' totals; its two child lists are attached after the loops that build them.
                Dim s5011 As New S5011Mapping
                s5011.indApuracao = 1
                s5011.perApur = "2018-01"
                s5011.tpInsc = 1
                s5011.nrInsc = "12345678"
                s5011.indExistInfo = 122
                s5011.nrRecArqBase = "1.2.0000000000027270789"
                s5011.indExistInfo = 1
                s5011.vrDescCP = "15,36"
                s5011.vrCpSeg = "45,34"
                s5011.classTrib = "01"
                s5011.indCoop = 0
                s5011.indConstr = 1
                s5011.indSubstPatr = 1
                s5011.percRedContrib = "50,55"
                s5011.fatorMes = "65,32"
                s5011.fator13 = "12,25"

                ' Establishments are collected here and attached to the header only after the
                ' outer loop has finished.
                Dim listaIdeEstab As New List(Of S5011IdeEstab)

                ' 0 To 1 includes both bounds, so this loop runs twice and adds two establishments
                ' with identical values. The inner loops use the same inclusive bounds: 0 To 1
                ' gives two items and 0 To 3 gives four.
                For i As Integer = 0 To 1
                    Dim ideEstab As New S5011IdeEstab
                    ideEstab.tpInsc = "1"
                    ideEstab.nrInsc = "33637685000130"
                    ideEstab.cnaePrep = 1234567
                    ideEstab.aliqRat = 1
                    ideEstab.fap = "1,5"
                    ideEstab.aliqRatAjust = "3,22"
                    ideEstab.indSubstPatrObra = 1

                    Dim listaIdeLotacao As New List(Of S5011IdeLotacao)

                    ' Two lotações for each establishment, four across the whole tree.
                    For j As Integer = 0 To 1
                        Dim ideLotacao As New S5011IdeLotacao
                        ideLotacao.codLotacao = "aaaaaaaa"
                        ideLotacao.fpas = 123
                        ideLotacao.codTercs = 5074
                        ideLotacao.codTercsSusp = "1558"

                        Dim listaInfoTercSusp As New List(Of S5011InfoTercSusp)

                        ' 0 To 3 gives four suspended third-party entries for each lotação,
                        ' sixteen in the whole tree.
                        For k As Integer = 0 To 3
                            Dim infoTercSusp As New S5011InfoTercSusp
                            infoTercSusp.codTerc = "1234"
                            listaInfoTercSusp.Add(infoTercSusp)
                        Next

                        ' The list is attached before the remaining lotação fields are set. The
                        ' lotação object is held by reference, so the order of these assignments
                        ' does not change the result.
                        ideLotacao.listaInfoTercSusp = listaInfoTercSusp

                        ideLotacao.tpInscContrat = 1
                        ideLotacao.nrInscContrat = "16080413000163"
                        ideLotacao.tpInscProp = 1
                        ideLotacao.nrInscProp = "79870616000173"
                        ideLotacao.cnoObra = "012345678912"
                        ideLotacao.cnpjOpPortuarioDadosOpPort = "35211265000113"
                        ideLotacao.aliqRat = 1
                        ideLotacao.fap = "1,36"
                        ideLotacao.aliqRatAjust = "3,51"

                        Dim listaBasesRemun As New List(Of S5011BasesRemun)

                        ' Two remuneration bases for each lotação, eight in the whole tree.
                        For l As Integer = 0 To 1
                            Dim basesRemun As New S5011BasesRemun
                            basesRemun.indIncid = 1
                            basesRemun.codCateg = 123
                            basesRemun.vrBcCp00 = "12,36"
                            basesRemun.vrBcCp15 = "48,15"
                            basesRemun.vrBcCp20 = "58,14"
                            basesRemun.vrBcCp25 = "54.96"
                            basesRemun.vrSuspBcCp00 = "87.32"
                            basesRemun.vrSuspBcCp15 = "123.12"
                            basesRemun.vrSuspBcCp20 = "458.12"
                            basesRemun.vrSuspBcCp25 = "12.23"
                            basesRemun.vrBcCp00VA = "478.12"
                            basesRemun.vrBcCp15VA = "123.21"
                            basesRemun.vrBcCp20VA = "122.32"
                            basesRemun.vrBcCp25VA = "48.12"
                            basesRemun.vrSuspBcCp00VA = "123.32"
                            basesRemun.vrSuspBcCp15VA = "95.41"
                            basesRemun.vrSuspBcCp20VA = "87.36"
                            basesRemun.vrSuspBcCp25VA = "78.12"
                            basesRemun.vrDescSest = "12.32"
                            basesRemun.vrCalcSest = "0.12"
                            basesRemun.vrDescSenat = "332.12"
                            basesRemun.vrSalFam = "98.123"
                            basesRemun.vrCalcSenat = "22.36"
                            basesRemun.vrSalMat = "152.123"
                            listaBasesRemun.Add(basesRemun)
                        Next

                        ' The lotação totals are separate literals set after the bases are built;
                        ' they are not computed from the bases above.
                        ideLotacao.vrBcCp00 = "111.11"
                        ideLotacao.vrBcCp15 = "5.47"
                        ideLotacao.vrBcCp20 = "98.15"
                        ideLotacao.vrBcCp25 = "15.48"
                        ideLotacao.vrBcCp13 = "47.12"
                        ideLotacao.vrDescCP = "87.12"
                        ideLotacao.cnpjOpPortuarioInfoSubstPatrOpPort = "59399688000177"
                        ' The bases list is attached last, and the finished lotação is then added
                        ' to its establishment's list.
                        ideLotacao.listaBasesRemun = listaBasesRemun

                        listaIdeLotacao.Add(ideLotacao)
                    Next

                    ideEstab.listaIdeLotacao = listaIdeLotacao

                    Dim listaBasesComerc As New List(Of S5011BasesComerc)

                    ' Two commercial bases for each establishment.
                    For m As Integer = 0 To 1
                        Dim basesComerc As New S5011BasesComerc
                        basesComerc.indComerc = 2
                        basesComerc.vrBcComPR = "12.32"
                        basesComerc.vrCPSusp = "32.95"
                        basesComerc.vrRatSusp = "57.22"
                        basesComerc.vrSenarSusp = "84,21"
                        listaBasesComerc.Add(basesComerc)
                    Next

                    ideEstab.listaBasesComerc = listaBasesComerc

                    Dim listaInfoCREstab As New List(Of S5011InfoCREstab)

                    ' Four establishment revenue codes for each establishment, eight in total, all
                    ' with the same code and values.
                    For n As Integer = 0 To 3
                        Dim infoCREstab As New S5011InfoCREstab
                        infoCREstab.tpCR = "123654"
                        infoCREstab.vrCR = "559,12"
                        infoCREstab.vrSuspCR = "12.32"
                        listaInfoCREstab.Add(infoCREstab)
                    Next

                    ideEstab.listaInfoCREstab = listaInfoCREstab

                    listaIdeEstab.Add(ideEstab)
                Next

                ' The header receives both establishments only after the outer loop completes.
                s5011.listaIdeEstab = listaIdeEstab

                Dim listaInfoCRContrib As New List(Of S5011InfoCRContrib)

                ' Four contributor revenue codes hang directly on the header, outside the
                ' establishment loop.
                For p As Integer = 0 To 3
                    Dim infoCRContrib As New S5011InfoCRContrib
                    infoCRContrib.tpCR = "124887"
                    infoCRContrib.vrCR = "123.36"
                    infoCRContrib.vrCRSusp = "32.36"
                    listaInfoCRContrib.Add(infoCRContrib)
                Next

                s5011.listaInfoCRContrib = listaInfoCRContrib

                listaS5011.Add(s5011)

                ' Without an exception, the returned list holds exactly one record.
                Return listaS5011
            End Using
        Catch ex As Exception
            ' A failure here returns Nothing without showing anything to the user.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the header and then its children in nested order. Establishments come first, each
    ''' with its lotações and their remuneration bases, then its commercial bases and its revenue
    ''' codes. The contributor revenue codes come last. A list that is Nothing is skipped. The
    ''' statements run one by one in one enclosing transaction, so after an exception the rows
    ''' already written are rolled back and the message is shown.
    ''' </summary>
    Public Function Insert(s5011 As S5011Mapping) As Boolean
        Try
            Using esocial As SqlClient.SqlConnection = New Connection().bancoESocial
                ' BeginTransaction throws on a closed SqlConnection, so the connection must be
                ' open first. The State check avoids calling Open on a connection that Connection
                ' already returned open.
                If esocial.State = ConnectionState.Closed Then esocial.Open()
                ' Every Execute below passes tran, because SqlClient rejects a command on this
                ' connection that is not enlisted while the local transaction is pending. The
                ' transaction is disposed at End Using, and that rolls back any work that was not
                ' committed.
                Using tran = esocial.BeginTransaction()
                ' The 31 column names and the 31 @parameters must keep the same order and count.
                ' Each @parameter is read from the S5011Mapping property of the same name, so a
                ' new column needs an entry in both lists and a matching property.
                Dim sqlESocial =
                    "INSERT INTO S5011 ( " &
                    "IdESocial, " &
                    "Protocolo, " &
                    "retornoProcessamento, " &
                    "mensagemProcessamento, " &
                    "idTipoRetorno, " &
                    "numeroRecibo, " &
                    "IDOperacao, " &
                    "dataHora, " &
                    "Usuario, " &
                    "Maquina, " &
                    "excluido, " &
                    "versaoEsocial, " &
                    "IDEsocialEvento, " &
                    "tpAmb, " &
                    "IdEvento, " &
                    "indApuracao, " &
                    "perApur, " &
                    "tpInsc, " &
                    "nrInsc, " &
                    "nrRecArqBase, " &
                    "indExistInfo, " &
                    "vrDescCP, " &
                    "vrCpSeg, " &
                    "classTrib, " &
                    "indCoop, " &
                    "indConstr, " &
                    "indSubstPatr, " &
                    "percRedContrib, " &
                    "fatorMes, " &
                    "fator13, " &
                    "verProc) " &
                    "VALUES ( " &
                    "@IdESocial, " &
                    "@Protocolo, " &
                    "@retornoProcessamento, " &
                    "@mensagemProcessamento, " &
                    "@idTipoRetorno, " &
                    "@numeroRecibo, " &
                    "@IDOperacao, " &
                    "@dataHora, " &
                    "@Usuario, " &
                    "@Maquina, " &
                    "@excluido, " &
                    "@versaoEsocial, " &
                    "@IDEsocialEvento, " &
                    "@tpAmb, " &
                    "@IdEvento, " &
                    "@indApuracao, " &
                    "@perApur, " &
                    "@tpInsc, " &
                    "@nrInsc, " &
                    "@nrRecArqBase, " &
                    "@indExistInfo, " &
                    "@vrDescCP, " &
                    "@vrCpSeg, " &
                    "@classTrib, " &
                    "@indCoop, " &
                    "@indConstr, " &
                    "@indSubstPatr, " &
                    "@percRedContrib, " &
                    "@fatorMes, " &
                    "@fator13, " &
                    "@verProc);"
                ' The parent row goes first. Every child insert below carries its IDEsocial from
                ' its own object, which FiltraDados filled with the header's IdESocial. Dapper
                ' fills each @name from the property of the same name on the object passed as
                ' param, and Execute returns the number of affected rows.
                esocial.Execute(sql:=sqlESocial, param:=s5011, transaction:=tran)

                ' A header with no establishments still commits. The header row and any
                ' contributor codes are written, and True is returned.
                If Not IsNothing(s5011.listaIdeEstab) Then
                    For Each itemIdeEstab In s5011.listaIdeEstab
                        ' The statement text is the same on each pass; only the parameter object
                        ' changes. Its @IDEsocial comes from the establishment object, not from
                        ' the header.
                        Dim sqlS5011IdeEstab =
                            "INSERT INTO S5011IdeEstab ( " &
                            "IDEsocial, " &
                            "tpInsc, " &
                            "nrInsc, " &
                            "cnaePrep, " &
                            "aliqRat, " &
                            "fap, " &
                            "aliqRatAjust, " &
                            "indSubstPatrObra) " &
                            "VALUES ( " &
                            "@IDEsocial, " &
                            "@tpInsc, " &
                            "@nrInsc, " &
                            "@cnaePrep, " &
                            "@aliqRat, " &
                            "@fap, " &
                            "@aliqRatAjust, " &
                            "@indSubstPatrObra );"
                        ' Properties of itemIdeEstab that no @name refers to, such as its child
                        ' lists, are not used by this statement. The nested loops below write
                        ' them.
                        esocial.Execute(sql:=sqlS5011IdeEstab, param:=itemIdeEstab, transaction:=tran)

                        If Not IsNothing(itemIdeEstab.listaIdeLotacao) Then
                            For Each itemIdeLotacao In itemIdeEstab.listaIdeLotacao
                                ' Twenty-two columns, each bound by name from S5011IdeLotacao.
                                ' Besides the lotação codes, the row holds the lotação totals
                                ' vrBcCp00 through vrDescCP and both port-operator CNPJ fields.
                                Dim sqlS5011IdeLotacao =
                                    "INSERT INTO S5011IdeLotacao( " &
                                    "IDEsocial, " &
                                    "nrInsc, " &
                                    "codLotacao, " &
                                    "fpas, " &
                                    "codTercs, " &
                                    "codTercsSusp, " &
                                    "tpInscContrat, " &
                                    "nrInscContrat, " &
                                    "tpInscProp, " &
                                    "nrInscProp, " &
                                    "cnoObra, " &
                                    "cnpjOpPortuarioDadosOpPort, " &
                                    "aliqRat, " &
                                    "fap, " &
                                    "aliqRatAjust, " &
                                    "vrBcCp00, " &
                                    "vrBcCp15, " &
                                    "vrBcCp20, " &
                                    "vrBcCp25, " &
                                    "vrBcCp13, " &
                                    "vrDescCP, " &
                                    "cnpjOpPortuarioInfoSubstPatrOpPort) " &
                                    "VALUES ( " &
                                    "@IDEsocial, " &
                                    "@nrInsc, " &
                                    "@codLotacao, " &
                                    "@fpas, " &
                                    "@codTercs, " &
                                    "@codTercsSusp, " &
                                    "@tpInscContrat, " &
                                    "@nrInscContrat, " &
                                    "@tpInscProp, " &
                                    "@nrInscProp, " &
                                    "@cnoObra, " &
                                    "@cnpjOpPortuarioDadosOpPort, " &
                                    "@aliqRat, " &
                                    "@fap, " &
                                    "@aliqRatAjust, " &
                                    "@vrBcCp00, " &
                                    "@vrBcCp15, " &
                                    "@vrBcCp20, " &
                                    "@vrBcCp25, " &
                                    "@vrBcCp13, " &
                                    "@vrDescCP, " &
                                    "@cnpjOpPortuarioInfoSubstPatrOpPort);"
                                esocial.Execute(sql:=sqlS5011IdeLotacao, param:=itemIdeLotacao, transaction:=tran)

                                ' Remuneration bases are written right after their own lotação and
                                ' before the next lotação of the same establishment, so rows of
                                ' one lotação are inserted together.
                                If Not IsNothing(itemIdeLotacao.listaBasesRemun) Then
                                    For Each itemBasesRemun In itemIdeLotacao.listaBasesRemun
                                        ' Twenty-eight columns, bound by name from
                                        ' S5011BasesRemun; the column list and VALUES list must
                                        ' stay aligned.
                                        Dim sqlBasesRemun =
                                        "INSERT INTO S5011BasesRemun( " &
                                        "IDEsocial, " &
                                        "nrInsc, " &
                                        "indIncid, " &
                                        "codCateg, " &
                                        "vrBcCp00, " &
                                        "vrBcCp15, " &
                                        "vrBcCp20, " &
                                        "vrBcCp25, " &
                                        "vrBcCp13, " &
                                        "vrDescCP, " &
                                        "vrSuspBcCp00, " &
                                        "vrSuspBcCp15, " &
                                        "vrSuspBcCp20, " &
                                        "vrSuspBcCp25, " &
                                        "vrBcCp00VA, " &
                                        "vrBcCp15VA, " &
                                        "vrBcCp20VA, " &
                                        "vrBcCp25VA, " &
                                        "vrSuspBcCp00VA, " &
                                        "vrSuspBcCp15VA, " &
                                        "vrSuspBcCp20VA, " &
                                        "vrSuspBcCp25VA, " &
                                        "vrDescSest, " &
                                        "vrCalcSest, " &
                                        "vrDescSenat, " &
                                        "vrCalcSenat, " &
                                        "vrSalFam, " &
                                        "vrSalMat) " &
                                        "VALUES ( " &
                                        "@IDEsocial, " &
                                        "@nrInsc, " &
                                        "@indIncid, " &
                                        "@codCateg, " &
                                        "@vrBcCp00, " &
                                        "@vrBcCp15, " &
                                        "@vrBcCp20, " &
                                        "@vrBcCp25, " &
                                        "@vrBcCp13, " &
                                        "@vrDescCP, " &
                                        "@vrSuspBcCp00, " &
                                        "@vrSuspBcCp15, " &
                                        "@vrSuspBcCp20, " &
                                        "@vrSuspBcCp25, " &
                                        "@vrBcCp00VA, " &
                                        "@vrBcCp15VA, " &
                                        "@vrBcCp20VA, " &
                                        "@vrBcCp25VA, " &
                                        "@vrSuspBcCp00VA, " &
                                        "@vrSuspBcCp15VA, " &
                                        "@vrSuspBcCp20VA, " &
                                        "@vrSuspBcCp25VA, " &
                                        "@vrDescSest, " &
                                        "@vrCalcSest, " &
                                        "@vrDescSenat, " &
                                        "@vrCalcSenat, " &
                                        "@vrSalFam, " &
                                        "@vrSalMat);"
                                        esocial.Execute(sql:=sqlBasesRemun, param:=itemBasesRemun, transaction:=tran)
                                    Next
                                End If
                            Next
                        End If

                        ' Commercial bases are written after all lotações of the establishment,
                        ' still inside the establishment loop, and each repeats the
                        ' establishment's nrInsc.
                        If Not IsNothing(itemIdeEstab.listaBasesComerc) Then
                            For Each itemBasesComerc In itemIdeEstab.listaBasesComerc
                                Dim sqlBasesComerc =
                                    "INSERT INTO S5011BasesComerc( " &
                                    "IDEsocial, " &
                                    "nrInsc, " &
                                    "indComerc, " &
                                    "vrBcComPR, " &
                                    "vrCPSusp, " &
                                    "vrRatSusp, " &
                                    "vrSenarSusp) " &
                                    "VALUES ( " &
                                    "@IDEsocial, " &
                                    "@nrInsc, " &
                                    "@indComerc, " &
                                    "@vrBcComPR, " &
                                    "@vrCPSusp, " &
                                    "@vrRatSusp, " &
                                    "@vrSenarSusp);"
                                esocial.Execute(sql:=sqlBasesComerc, param:=itemBasesComerc, transaction:=tran)
                            Next
                        End If

                        ' Establishment revenue codes are the last rows written for an
                        ' establishment before the loop moves on to the next one.
                        If Not IsNothing(itemIdeEstab.listaInfoCREstab) Then
                            For Each itemInfoCREstab In itemIdeEstab.listaInfoCREstab
                                Dim sqlInfoCREstab =
                                    "INSERT INTO S5011InfoCREstab( " &
                                    "IDEsocial, " &
                                    "nrInsc, " &
                                    "tpCR, " &
                                    "vrCR, " &
                                    "vrSuspCR) " &
                                    "VALUES ( " &
                                    "@IDEsocial, " &
                                    "@nrInsc, " &
                                    "@tpCR, " &
                                    "@vrCR, " &
                                    "@vrSuspCR);"
                                esocial.Execute(sql:=sqlInfoCREstab, param:=itemInfoCREstab, transaction:=tran)
                            Next
                        End If
                    Next
                End If

                ' Contributor revenue codes are written after all establishments. They link to the
                ' event through IDEsocial alone, since this table has no nrInsc column.
                If Not IsNothing(s5011.listaInfoCRContrib) Then
                    For Each itemInfoCRContrib In s5011.listaInfoCRContrib
                        Dim sqlInfoCRContrib =
                            "INSERT INTO S5011InfoCRContrib( " &
                            "IDEsocial, " &
                            "tpCR, " &
                            "vrCR, " &
                            "vrCRSusp) " &
                            "VALUES ( " &
                            "@IDEsocial, " &
                            "@tpCR, " &
                            "@vrCR, " &
                            "@vrCRSusp );"
                        esocial.Execute(sql:=sqlInfoCRContrib, param:=itemInfoCRContrib, transaction:=tran)
                    Next
                End If
                ' Commit runs only after every insert above has succeeded. If any Execute throws,
                ' control skips it and goes to the Catch, and disposing the uncommitted
                ' transaction undoes the rows already written.
                tran.Commit()
                ' True is returned only after Commit; any exception before that point yields
                ' False.
                Return True
                End Using
            End Using
        Catch ex As Exception
            ' The Catch sits outside both Using blocks, so the transaction is already rolled back
            ' and the connection disposed before the message appears. ex.ToString includes the
            ' exception type, message and stack trace.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The receipt number is overwritten only when retornoProcessamento is True; otherwise the
    ''' stored numeroRecibo stays. All rows with this IdESocial are updated. Both branches return
    ''' True however many rows the UPDATE touched; only an exception gives False.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            ' The connection is not opened here, because Dapper's Execute opens a closed
            ' connection for the call and closes it again afterwards.
            Using esocial As SqlClient.SqlConnection = New Connection().bancoESocial
                If retornoProcessamento = True Then
                    ' The anonymous object takes its property names from the variables, so each
                    ' one fills the @parameter of the same name. The affected-row count that
                    ' Execute returns is not checked, so an IdESocial that matches no row still
                    ' leads to True.
                    esocial.Execute("UPDATE S5011 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial",
                                New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    Return True
                Else
                    ' This is the same statement with numeroRecibo left out of both SET and the
                    ' parameter object. A call with retornoProcessamento False therefore keeps
                    ' whatever receipt the row already has.
                    esocial.Execute("UPDATE S5011 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial",
                                    New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            ' Unlike the other methods of the class, this message uses the Critical icon.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the headers of the configured environment across all periods, without rows flagged
    ''' excluido. Select * fills S5011Mapping by matching column names to property names, and this
    ''' query does not load the child lists.
    ''' </summary>
    Public Function ListESocial() As List(Of S5011Mapping)
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial
                ' excluido <> 1 also leaves out rows where excluido is NULL, because a comparison
                ' with NULL is never true in SQL.
                Dim SQL As String = "Select * from S5011 where excluido <> 1 and tpAmb = @tpAmb"
                ' buffered:=True makes Dapper read all rows before returning, so the list stays
                ' usable after End Using closes the connection. tpAmb is passed as a parameter, so
                ' a different [Shared].TipoAmbiente shows a different set of records.
                Return banco.Query(Of S5011Mapping)(SQL, New With {.tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a new empty list once the banco connection has been obtained; no query runs. It
    ''' returns Nothing only when creating the connection throws.
    ''' </summary>
    Public Function ListFolha() As List(Of S5011Mapping)
        Try
            Using Banco As SqlClient.SqlConnection = New Connection().banco

                Dim Lista As New List(Of S5011Mapping)
                Return Lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one grid entry for each stored event whose idTipoRetorno is 1, 2 or 3; any other
    ''' value adds nothing. ListESocial returns Nothing after an error. For that input the loop
    ''' throws, and an empty list comes back.
    ''' </summary>
    Public Function mostraGridS5011(listESocial As List(Of S5011Mapping)) As List(Of Evento)
        Try
            Dim eventoList As New List(Of Evento)
            For Each listaS5011 In listESocial
                ' The three branches differ only in SituacaoEnvio and idTipoRetorno: 1 is "Enviado
                ' com Sucesso", 2 "Rejeitado", 3 "Aguardando Envio".
                If listaS5011.idTipoRetorno = TipoRetorno.SUCESSO Then
                    Dim e As New Evento
                    ' Nome must be set first, because GetGrupo and eventoXml both read e.Nome and
                    ' the schema line depends on eventoXml.
                    e.Nome = "S5011"
                    e.Descricao = "Informações das Contribuições Sociais Consolidadas por Contribuinte"
                    ' IniValid, XmlRetorno and NumeroRecibo are filled with empty text, so the
                    ' grid shows no receipt even when the stored record has a numeroRecibo.
                    e.IniValid = ""
                    ' GetGrupo is called on a new Utils instance for each entry, while eventoXml
                    ' and RetornaVersaoXSD are called on the type itself.
                    e.Grupo = New Utils().GetGrupo(e.Nome)
                    ' The schema URL ends with the XSD version chosen for the configured
                    ' [Shared].VersaoEsocial, not the versaoEsocial stored with the record.
                    e.Schema = "http://www.esocial.gov.br/schema/evt/evtCS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(e.Nome), [Shared].VersaoEsocial)
                    e.XSD = Utils.eventoXml(e.Nome)
                    e.Protocolo = listaS5011.Protocolo
                    e.XmlRetorno = ""
                    ' IDOperacao is set to INCLUSAO whatever IDOperacao is stored with the record.
                    e.IDOperacao = OperacaoEvento.INCLUSAO
                    e.SituacaoEnvio = "Enviado com Sucesso"
                    e.idTipoRetorno = TipoRetorno.SUCESSO
                    e.NumeroRecibo = ""
                    ' Uses VB string concatenation with +. Example: perApur "2018-01" and nrInsc
                    ' "12345678" give "Periodo: 2018-01 - CNPJ: 12345678".
                    e.Observacao = "Periodo: " + listaS5011.perApur + " - CNPJ: " + listaS5011.nrInsc
                    ' Id carries the record's IdESocial, the same key that UpdateEventoProcessado
                    ' and ContarEvento take.
                    e.Id = listaS5011.IdESocial
                    eventoList.Add(e)
                End If

                ' This is a separate If rather than ElseIf. A record has a single idTipoRetorno,
                ' so at most one of the three blocks adds an entry for it.
                If listaS5011.idTipoRetorno = TipoRetorno.REJEITADOS Then
                    Dim e As New Evento
                    e.Nome = "S5011"
                    e.Descricao = "Informações das Contribuições Sociais Consolidadas por Contribuinte"
                    e.IniValid = ""
                    e.Grupo = New Utils().GetGrupo(e.Nome)
                    e.Schema = "http://www.esocial.gov.br/schema/evt/evtCS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(e.Nome), [Shared].VersaoEsocial)
                    e.XSD = Utils.eventoXml(e.Nome)
                    e.Protocolo = listaS5011.Protocolo
                    e.XmlRetorno = ""
                    e.IDOperacao = OperacaoEvento.INCLUSAO
                    ' Only SituacaoEnvio and idTipoRetorno differ from the block above; a change
                    ' to the shared fields has to be repeated in all three blocks.
                    e.SituacaoEnvio = "Rejeitado"
                    e.idTipoRetorno = TipoRetorno.REJEITADOS
                    e.NumeroRecibo = ""
                    e.Observacao = "Periodo: " + listaS5011.perApur + " - CNPJ: " + listaS5011.nrInsc
                    e.Id = listaS5011.IdESocial
                    eventoList.Add(e)
                End If

                ' The status text reads "Aguardando Envio", while the enum member is
                ' AGUARDANDO_PROCESSAMENTO.
                If listaS5011.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                    Dim e As New Evento
                    e.Nome = "S5011"
                    e.Descricao = "Informações das Contribuições Sociais Consolidadas por Contribuinte"
                    e.IniValid = ""
                    e.Grupo = New Utils().GetGrupo(e.Nome)
                    e.Schema = "http://www.esocial.gov.br/schema/evt/evtCS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(e.Nome), [Shared].VersaoEsocial)
                    e.XSD = Utils.eventoXml(e.Nome)
                    e.Protocolo = listaS5011.Protocolo
                    e.XmlRetorno = ""
                    e.IDOperacao = OperacaoEvento.INCLUSAO
                    e.SituacaoEnvio = "Aguardando Envio"
                    e.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                    e.NumeroRecibo = ""
                    e.Observacao = "Periodo: " + listaS5011.perApur + " - CNPJ: " + listaS5011.nrInsc
                    e.Id = listaS5011.IdESocial
                    eventoList.Add(e)
                End If
            Next
            ' Entries keep the order of listESocial, filtered to the three handled statuses.
            ' Example: records with idTipoRetorno 1, 4 and 2 give two entries, "Enviado com
            ' Sucesso" and then "Rejeitado".
            Return eventoList
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Entries built before the exception are discarded. An empty list comes back, so the
            ' caller can bind it without testing for Nothing.
            Dim Lista As New List(Of Evento)
            Return Lista
        End Try
    End Function

    ''' <summary>
    ''' Turns the return XML in log.xml_retorno into an S5011Mapping with its child lists, ready for
    ''' Insert. Malformed XML, or a required element that is missing, shows the error and returns
    ''' Nothing.
    ''' </summary>
    Public Function FiltraDados(log As LogXml, evento As Evento) As S5011Mapping
        Try
            ' log.xml_retorno must hold the whole reply as text, because Parse throws on Nothing
            ' as well as on malformed XML.
            Dim xmlLinq As XDocument = XDocument.Parse(log.xml_retorno)
            Dim xmlDoc As New Xml.XmlDocument
            ' The DataSet starts with no schema, so ReadXml infers every table and relation from
            ' this one document alone.
            Dim ds As New DataSet()
            ' ReadXml infers the tables from the returned XML. Each element with child elements or
            ' attributes becomes a table named after the element, and its plain text children
            ' become columns. A table or column exists only if that element appears somewhere in
            ' this document.
            ds.ReadXml(xmlLinq.CreateReader)

            ' The mapping object is built fresh on each call and is returned only if every step
            ' below completes.
            Dim s5011 As New S5011Mapping
            s5011.IdESocial = log.id
            s5011.versaoEsocial = [Shared].VersaoEsocial
            s5011.Usuario = log.usuario
            s5011.Maquina = log.maquina
            ' dataHora, Usuario and Maquina record the log entry, not values taken from the reply.
            s5011.dataHora = log.dataHora
            s5011.Protocolo = log.protocolo
            ' IDEsocialEvento links the record to the Evento passed in, and IdEvento stores that
            ' event's Nome.
            s5011.IDEsocialEvento = evento.Id
            ' excluido False keeps the record visible to ListESocial, ListESocialSucesso and the
            ' two reports, which leave out rows flagged as deleted.
            s5011.excluido = False
            ' idTipoRetorno decides which status mostraGridS5011 shows and whether
            ' ListESocialSucesso returns the record, which needs the value 1.
            s5011.idTipoRetorno = log.IDTipoRetorno
            s5011.IdEvento = evento.Nome
            s5011.IDOperacao = OperacaoEvento.INCLUSAO
            ' tpAmb comes from the current setting, and the list and report queries select records
            ' by this same value.
            s5011.tpAmb = [Shared].TipoAmbiente
            ' These header fields come from the log, the event and the current settings, never
            ' from the XML. Only IdESocial is later replaced from the document.
            s5011.verProc = [Shared].VersaoAplicativoEsocial

            ' The id attribute of evtCS replaces log.id as IdESocial here. This must run before
            ' the child objects are built, because each of them copies s5011.IdESocial as its
            ' IDEsocial link.
            Dim evtCS = ds.Tables("evtCS")
            ' ds.Tables returns Nothing for an absent element. evtCS, ideEvento, ideEmpregador,
            ' infoCS and infoContrib are read without a check, so the reply must contain them;
            ' otherwise the loop throws and FiltraDados returns Nothing.
            For Each tabela As DataRow In evtCS.Rows
                ' Each row overwrites the value, so with several evtCS elements the last id is
                ' kept. The single-value groups below follow the same last-row rule.
                s5011.IdESocial = tabela("id").ToString
            Next

            Dim ideEvento = ds.Tables("ideEvento")
            For Each tabela As DataRow In ideEvento.Rows
                ' perApur keeps the reply's text. ListESocialSucesso and the reports later match
                ' it against a "yyyy-MM" period or against the bare year.
                s5011.indApuracao = tabela("indApuracao").ToString
                s5011.perApur = tabela("perApur").ToString
            Next

            Dim ideEmpregador = ds.Tables("ideEmpregador")
            For Each tabela As DataRow In ideEmpregador.Rows
                ' The employer's tpInsc and nrInsc are required here. The header nrInsc is the
                ' value mostraGridS5011 shows after "CNPJ:".
                s5011.tpInsc = tabela("tpInsc").ToString
                s5011.nrInsc = tabela("nrInsc").ToString
            Next

            Dim infoCS = ds.Tables("infoCS")
            For Each tabela As DataRow In infoCS.Rows
                s5011.nrRecArqBase = tabela("nrRecArqBase").ToString
                s5011.indExistInfo = tabela("indExistInfo").ToString
                ' The receipt stored with the event is nrRecArqBase from infoCS, the same value
                ' kept in nrRecArqBase.
                s5011.numeroRecibo = tabela("nrRecArqBase").ToString
            Next

            Dim infoCPSeg = ds.Tables("infoCPSeg")
            ' infoCPSeg is optional in the reply. When it is absent, vrDescCP and vrCpSeg keep
            ' their defaults; the same holds for the other groups checked with IsNothing below.
            If Not IsNothing(infoCPSeg) Then
                For Each tabela As DataRow In infoCPSeg.Rows
                    ' The two amounts pass through ConvertStringToDecimalDataObject, while
                    ' classTrib and the other codes are copied straight from ToString.
                    s5011.vrDescCP = tabela("vrDescCP").ToString.ConvertStringToDecimalDataObject()
                    s5011.vrCpSeg = tabela("vrCpSeg").ToString.ConvertStringToDecimalDataObject()
                Next
            End If

            Dim infoContrib = ds.Tables("infoContrib")
            For Each tabela As DataRow In infoContrib.Rows
                ' classTrib is read without a Columns check, so infoContrib must contain it or the
                ' parse returns Nothing.
                s5011.classTrib = tabela("classTrib").ToString
            Next

            'Pessoa Juridica
            Dim infoPJ = ds.Tables("infoPJ")
            If Not IsNothing(infoPJ) Then
                For Each tabela As DataRow In infoPJ.Rows
                    ' The indCoop column exists only when at least one infoPJ element carries it.
                    ' The Contains check keeps an absent optional field from throwing, and the
                    ' property then keeps its default.
                    If tabela.Table.Columns.Contains("indCoop") Then
                        ' A cell is DBNull when this element lacks the field although the column
                        ' exists. ToString gives "" for it, and the property is then set to
                        ' Nothing rather than left at its default; the same empty-to-Nothing rule
                        ' repeats for the fields below.
                        If Not String.IsNullOrEmpty(tabela("indCoop").ToString()) Then
                            s5011.indCoop = tabela("indCoop").ToString()
                        Else
                            s5011.indCoop = Nothing
                        End If
                    End If
                    ' indConstr is read without a Columns check, so it must be present in the
                    ' infoPJ data. Otherwise the lookup throws and the whole parse returns
                    ' Nothing.
                    If Not String.IsNullOrEmpty(tabela("indConstr").ToString()) Then
                        s5011.indConstr = tabela("indConstr").ToString()
                    Else
                        s5011.indConstr = Nothing
                    End If
                    If tabela.Table.Columns.Contains("indSubstPatr") Then
                        If Not String.IsNullOrEmpty(tabela("indSubstPatr").ToString()) Then
                            s5011.indSubstPatr = tabela("indSubstPatr").ToString()
                        Else
                            s5011.indSubstPatr = Nothing
                        End If
                    End If
                    If tabela.Table.Columns.Contains("percRedContrib") Then
                        If Not String.IsNullOrEmpty(tabela("percRedContrib").ToString()) Then
                            ' percRedContrib is the only infoPJ field converted with
                            ' ConvertStringToDecimalDataObject; indCoop, indConstr and
                            ' indSubstPatr are copied as text.
                            s5011.percRedContrib = tabela("percRedContrib").ToString().ConvertStringToDecimalDataObject()
                        Else
                            s5011.percRedContrib = Nothing
                        End If
                    End If
                Next
            End If

            Dim infoAtConc = ds.Tables("infoAtConc")
            If Not IsNothing(infoAtConc) Then
                For Each tabela As DataRow In infoAtConc.Rows
                    ' fatorMes and fator13 are likewise read without a Columns check whenever
                    ' infoAtConc exists, so both must be present with it.
                    If Not String.IsNullOrEmpty(tabela("fatorMes").ToString()) Then
                        s5011.fatorMes = tabela("fatorMes").ToString().ConvertStringToDecimalDataObject()
                    Else
                        s5011.fatorMes = Nothing
                    End If
                    If Not String.IsNullOrEmpty(tabela("fator13").ToString()) Then
                        s5011.fator13 = tabela("fator13").ToString().ConvertStringToDecimalDataObject()
                    Else
                        s5011.fator13 = Nothing
                    End If
                Next
            End If

            ' The list is created even when the reply has no ideEstab table, so the header ends
            ' with an empty list rather than Nothing.
            Dim listaIdeEstab As New List(Of S5011IdeEstab)
            Dim ideEstab = ds.Tables("ideEstab")
            If Not IsNothing(ideEstab) Then
                ' ReadXml links nested elements through generated integer <parent>_Id columns. For
                ' each establishment row, each child table below is scanned in full, and only the
                ' rows whose ideEstab_id equals this row's are kept. Example: with establishments
                ' keyed 0 and 1, an infoEstab row holding ideEstab_id 1 fills the second
                ' establishment.
                For Each tabela As DataRow In ideEstab.Rows
                    Dim novoIdeEstab As New S5011IdeEstab
                    novoIdeEstab.IDEsocial = s5011.IdESocial

                    ' tpInsc and nrInsc are read without a Columns check, so a reply with ideEstab
                    ' elements must carry both.
                    If Not String.IsNullOrEmpty(tabela("tpInsc").ToString()) Then
                        novoIdeEstab.tpInsc = tabela("tpInsc").ToString()
                    Else
                        novoIdeEstab.tpInsc = Nothing
                    End If
                    If Not String.IsNullOrEmpty(tabela("nrInsc").ToString()) Then
                        novoIdeEstab.nrInsc = tabela("nrInsc").ToString()
                    Else
                        novoIdeEstab.nrInsc = Nothing
                    End If

                    ' infoEstab is nested in ideEstab, so its rows carry ideEstab_id. If several
                    ' rows matched, the fields would be overwritten and the last match would win.
                    Dim infoEstab = ds.Tables("infoEstab")
                    If Not IsNothing(infoEstab) Then
                        For Each tabelaInfoEstab As DataRow In infoEstab.Rows
                            ' The keys are compared as text; a mismatch skips the row without
                            ' touching the establishment.
                            If tabelaInfoEstab("ideEstab_id").ToString() <> tabela("ideEstab_id").ToString() Then Continue For
                            ' cnaePrep, aliqRat, fap and aliqRatAjust have no Columns check, so
                            ' infoEstab must contain each of them. fap and aliqRatAjust are
                            ' converted as amounts, while cnaePrep and aliqRat are copied as text.
                            If Not String.IsNullOrEmpty(tabelaInfoEstab("cnaePrep").ToString()) Then
                                novoIdeEstab.cnaePrep = tabelaInfoEstab("cnaePrep").ToString()
                            Else
                                novoIdeEstab.cnaePrep = Nothing
                            End If

                            If Not String.IsNullOrEmpty(tabelaInfoEstab("aliqRat").ToString()) Then
                                novoIdeEstab.aliqRat = tabelaInfoEstab("aliqRat").ToString()
                            Else
                                novoIdeEstab.aliqRat = Nothing
                            End If

                            If Not String.IsNullOrEmpty(tabelaInfoEstab("fap").ToString()) Then
                                novoIdeEstab.fap = tabelaInfoEstab("fap").ToString().ConvertStringToDecimalDataObject()
                            Else
                                novoIdeEstab.fap = Nothing
                            End If

                            If Not String.IsNullOrEmpty(tabelaInfoEstab("aliqRatAjust").ToString()) Then
                                novoIdeEstab.aliqRatAjust = tabelaInfoEstab("aliqRatAjust").ToString().ConvertStringToDecimalDataObject()
                            Else
                                novoIdeEstab.aliqRatAjust = Nothing
                            End If
                        Next
                    End If

                    Dim infoComplObra = ds.Tables("infoComplObra")
                    If Not IsNothing(infoComplObra) Then
                        For Each tabelaInfoComplObra As DataRow In infoComplObra.Rows
                            ' infoComplObra is nested one level deeper, inside infoEstab, so its
                            ' rows carry infoEstab_id rather than ideEstab_id. GetParentRow
                            ' through the first parent relation reaches the enclosing infoEstab
                            ' row, whose ideEstab_id is then compared. This relies on that
                            ' relation being the table's first.
                            If tabelaInfoComplObra.GetParentRow(infoComplObra.ParentRelations(0))("ideEstab_id").ToString() <> tabela("ideEstab_id").ToString() Then Continue For
                            If Not String.IsNullOrEmpty(tabelaInfoComplObra("indSubstPatrObra").ToString()) Then
                                novoIdeEstab.indSubstPatrObra = tabelaInfoComplObra("indSubstPatrObra").ToString()
                            Else
                                novoIdeEstab.indSubstPatrObra = Nothing
                            End If
                        Next
                    End If

                    'Informação das lotações tributáveis
                    Dim listaIdeLotacao As New List(Of S5011IdeLotacao)
                    ' Lotações are nested in ideEstab and filtered the same way. Their own
                    ' ideLotacao_id then keys the groups nested inside them.
                    Dim ideLotacao = ds.Tables("ideLotacao")
                    If Not IsNothing(ideLotacao) Then
                        For Each tabelaideLotacao As DataRow In ideLotacao.Rows
                            If tabelaideLotacao("ideEstab_id").ToString() <> tabela("ideEstab_id").ToString() Then Continue For
                            Dim novoIdeLotacao As New S5011IdeLotacao
                            novoIdeLotacao.IDEsocial = s5011.IdESocial
                            ' Child rows carry the establishment's nrInsc next to IDEsocial. In
                            ' the tables written by Insert, those two values are the only link
                            ' from S5011IdeLotacao, S5011BasesRemun, S5011BasesComerc and
                            ' S5011InfoCREstab back to an establishment.
                            novoIdeLotacao.nrInsc = novoIdeEstab.nrInsc

                            ' codLotacao, fpas and codTercs are read without a Columns check and
                            ' must be present whenever ideLotacao exists.
                            If Not String.IsNullOrEmpty(tabelaideLotacao("codLotacao").ToString()) Then
                                novoIdeLotacao.codLotacao = tabelaideLotacao("codLotacao").ToString()
                            Else
                                novoIdeLotacao.codLotacao = Nothing
                            End If

                            If Not String.IsNullOrEmpty(tabelaideLotacao("fpas").ToString()) Then
                                novoIdeLotacao.fpas = tabelaideLotacao("fpas").ToString()
                            Else
                                novoIdeLotacao.fpas = Nothing
                            End If

                            If Not String.IsNullOrEmpty(tabelaideLotacao("codTercs").ToString()) Then
                                novoIdeLotacao.codTercs = tabelaideLotacao("codTercs").ToString()
                            Else
                                novoIdeLotacao.codTercs = Nothing
                            End If

                            ' codTercsSusp is optional. When no ideLotacao element has it, the
                            ' column is missing and the property keeps its default.
                            If tabelaideLotacao.Table.Columns.Contains("codTercsSusp") Then
                                If Not String.IsNullOrEmpty(tabelaideLotacao("codTercsSusp").ToString()) Then
                                    novoIdeLotacao.codTercsSusp = tabelaideLotacao("codTercsSusp").ToString()
                                Else
                                    novoIdeLotacao.codTercsSusp = Nothing
                                End If
                            End If

                            'Terceiro Suspenso
                            Dim listaInfoTercSusp As New List(Of S5011InfoTercSusp)
                            ' infoTercSusp rows sit inside ideLotacao, so they are matched on
                            ' ideLotacao_id, one level below the establishment match.
                            Dim infoTercSusp = ds.Tables("infoTercSusp")
                            If Not IsNothing(infoTercSusp) Then
                                For Each tabelaInfoTercSusp As DataRow In infoTercSusp.Rows
                                    If tabelaInfoTercSusp("ideLotacao_id").ToString() <> tabelaideLotacao("ideLotacao_id").ToString() Then Continue For
                                    Dim novoInfoTercSusp As New S5011InfoTercSusp
                                    novoInfoTercSusp.IDEsocial = s5011.IdESocial

                                    If Not String.IsNullOrEmpty(tabelaInfoTercSusp("codTerc").ToString()) Then
                                        novoInfoTercSusp.codTerc = tabelaInfoTercSusp("codTerc").ToString()
                                    Else
                                        novoInfoTercSusp.codTerc = Nothing
                                    End If

                                    listaInfoTercSusp.Add(novoInfoTercSusp)
                                Next
                            End If
                            ' An empty list is assigned when nothing matched, so the property is
                            ' not left as Nothing.
                            novoIdeLotacao.listaInfoTercSusp = listaInfoTercSusp

                            ' infoEmprParcial is optional and nested in ideLotacao. When present,
                            ' its fields fill tpInscContrat through cnoObra on the lotação itself
                            ' rather than on a child object.
                            Dim infoEmprParcial = ds.Tables("infoEmprParcial")
                            If Not IsNothing(infoEmprParcial) Then
                                For Each tabelaInfoEmprParcial As DataRow In infoEmprParcial.Rows
                                    If tabelaInfoEmprParcial("ideLotacao_id").ToString() <> tabelaideLotacao("ideLotacao_id").ToString() Then Continue For
                                    ' The five infoEmprParcial fields have no Columns check and
                                    ' must all appear whenever infoEmprParcial exists.
                                    If Not String.IsNullOrEmpty(tabelaInfoEmprParcial("tpInscContrat").ToString()) Then
                                        novoIdeLotacao.tpInscContrat = tabelaInfoEmprParcial("tpInscContrat").ToString()
                                    Else
                                        novoIdeLotacao.tpInscContrat = Nothing
                                    End If

                                    If Not String.IsNullOrEmpty(tabelaInfoEmprParcial("nrInscContrat").ToString()) Then
                                        novoIdeLotacao.nrInscContrat = tabelaInfoEmprParcial("nrInscContrat").ToString()
                                    Else
                                        novoIdeLotacao.nrInscContrat = Nothing
                                    End If

                                    If Not String.IsNullOrEmpty(tabelaInfoEmprParcial("tpInscProp").ToString()) Then
                                        novoIdeLotacao.tpInscProp = tabelaInfoEmprParcial("tpInscProp").ToString()
                                    Else
                                        novoIdeLotacao.tpInscProp = Nothing
                                    End If

                                    If Not String.IsNullOrEmpty(tabelaInfoEmprParcial("nrInscProp").ToString()) Then
                                        novoIdeLotacao.nrInscProp = tabelaInfoEmprParcial("nrInscProp").ToString()
                                    Else
                                        novoIdeLotacao.nrInscProp = Nothing
                                    End If

                                    If Not String.IsNullOrEmpty(tabelaInfoEmprParcial("cnoObra").ToString()) Then
                                        novoIdeLotacao.cnoObra = tabelaInfoEmprParcial("cnoObra").ToString()
                                    Else
                                        novoIdeLotacao.cnoObra = Nothing
                                    End If
                                Next
                            End If

                            ' dadosOpPort is optional. Its aliqRat, fap and aliqRatAjust go into
                            ' the lotação's own fields of those names.
                            Dim dadosOpPort = ds.Tables("dadosOpPort")
                            If Not IsNothing(dadosOpPort) Then
                                For Each tabelaDadosOpPort As DataRow In dadosOpPort.Rows
                                    If tabelaDadosOpPort("ideLotacao_id").ToString() <> tabelaideLotacao("ideLotacao_id").ToString() Then Continue For
                                    If Not String.IsNullOrEmpty(tabelaDadosOpPort("opPort").ToString()) Then
                                        ' The XML element is opPort while the property and column
                                        ' are cnpjOpPortuarioDadosOpPort. Renaming either side
                                        ' breaks this mapping.
                                        novoIdeLotacao.cnpjOpPortuarioDadosOpPort = tabelaDadosOpPort("opPort").ToString()
                                    Else
                                        novoIdeLotacao.cnpjOpPortuarioDadosOpPort = Nothing
                                    End If

                                    ' aliqRat, fap and aliqRatAjust have no Columns check;
                                    ' together with opPort they must all exist whenever
                                    ' dadosOpPort does.
                                    If Not String.IsNullOrEmpty(tabelaDadosOpPort("aliqRat").ToString()) Then
                                        novoIdeLotacao.aliqRat = tabelaDadosOpPort("aliqRat").ToString()
                                    Else
                                        novoIdeLotacao.aliqRat = Nothing
                                    End If

                                    If Not String.IsNullOrEmpty(tabelaDadosOpPort("fap").ToString()) Then
                                        novoIdeLotacao.fap = tabelaDadosOpPort("fap").ToString().ConvertStringToDecimalDataObject()
                                    Else
                                        novoIdeLotacao.fap = Nothing
                                    End If

                                    If Not String.IsNullOrEmpty(tabelaDadosOpPort("aliqRatAjust").ToString()) Then
                                        novoIdeLotacao.aliqRatAjust = tabelaDadosOpPort("aliqRatAjust").ToString().ConvertStringToDecimalDataObject()
                                    Else
                                        novoIdeLotacao.aliqRatAjust = Nothing
                                    End If
                                Next
                            End If

                            'Informações da base de calculo remuneração
                            Dim listaBasesRemun As New List(Of S5011BasesRemun)
                            ' Remuneration bases are matched on ideLotacao_id. Each match becomes
                            ' one S5011BasesRemun, whose amounts come from the basesCp rows nested
                            ' inside it.
                            Dim basesRemun = ds.Tables("basesRemun")
                            If Not IsNothing(basesRemun) Then
                                For Each tabelaBasesRemun As DataRow In basesRemun.Rows
                                    If tabelaBasesRemun("ideLotacao_id").ToString() <> tabelaideLotacao("ideLotacao_id").ToString() Then Continue For
                                    Dim novoBasesRemun As New S5011BasesRemun
                                    novoBasesRemun.IDEsocial = s5011.IdESocial
                                    ' indIncid and codCateg are required columns of basesRemun.
                                    ' codCateg later drives the payroll lookups in ValoresEsocial
                                    ' and the category description in GeraRelatorioValores2.
                                    If Not String.IsNullOrEmpty(tabelaBasesRemun("indIncid").ToString()) Then
                                        novoBasesRemun.indIncid = tabelaBasesRemun("indIncid").ToString()
                                    Else
                                        novoBasesRemun.indIncid = Nothing
                                    End If

                                    If Not String.IsNullOrEmpty(tabelaBasesRemun("codCateg").ToString()) Then
                                        novoBasesRemun.codCateg = tabelaBasesRemun("codCateg").ToString()
                                    Else
                                        novoBasesRemun.codCateg = Nothing
                                    End If

                                    ' The table lookup runs again for each base and returns the
                                    ' same basesCp table each time.
                                    Dim basesCp = ds.Tables("basesCp")
                                    If Not IsNothing(basesCp) Then
                                        For Each tabelaBasesCp As DataRow In basesCp.Rows
                                            ' basesCp elements sit inside basesRemun, so
                                            ' DataSet.ReadXml links them through a generated
                                            ' basesRemun_id column. Matching on it attaches each
                                            ' basesCp row to its own basesRemun row. Only the
                                            ' matching row fills the fields below, including
                                            ' nrInsc.
                                            If (tabelaBasesRemun("basesRemun_id").ToString() = tabelaBasesCp("basesRemun_id").ToString()) Then
                                                novoBasesRemun.nrInsc = novoIdeEstab.nrInsc

                                                ' The four bases and four suspended bases are read
                                                ' without a Columns check. A reply containing
                                                ' basesCp must therefore carry each of them in at
                                                ' least one basesCp element.
                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrBcCp00").ToString()) Then
                                                    novoBasesRemun.vrBcCp00 = tabelaBasesCp("vrBcCp00").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrBcCp00 = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrBcCp15").ToString()) Then
                                                    novoBasesRemun.vrBcCp15 = tabelaBasesCp("vrBcCp15").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrBcCp15 = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrBcCp20").ToString()) Then
                                                    novoBasesRemun.vrBcCp20 = tabelaBasesCp("vrBcCp20").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrBcCp20 = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrBcCp25").ToString()) Then
                                                    novoBasesRemun.vrBcCp25 = tabelaBasesCp("vrBcCp25").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrBcCp25 = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrSuspBcCp00").ToString()) Then
                                                    novoBasesRemun.vrSuspBcCp00 = tabelaBasesCp("vrSuspBcCp00").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrSuspBcCp00 = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrSuspBcCp15").ToString()) Then
                                                    novoBasesRemun.vrSuspBcCp15 = tabelaBasesCp("vrSuspBcCp15").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrSuspBcCp15 = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrSuspBcCp20").ToString()) Then
                                                    novoBasesRemun.vrSuspBcCp20 = tabelaBasesCp("vrSuspBcCp20").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrSuspBcCp20 = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrSuspBcCp25").ToString()) Then
                                                    novoBasesRemun.vrSuspBcCp25 = tabelaBasesCp("vrSuspBcCp25").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrSuspBcCp25 = Nothing
                                                End If

                                                ' The VA columns exist only when some basesCp
                                                ' element in the reply contains them. Without the
                                                ' check, a reply lacking them would throw here.
                                                If tabelaBasesCp.Table.Columns.Contains("vrBcCp00VA") Then
                                                    If Not String.IsNullOrEmpty(tabelaBasesCp("vrBcCp00VA").ToString()) Then
                                                        novoBasesRemun.vrBcCp00VA = tabelaBasesCp("vrBcCp00VA").ToString().ConvertStringToDecimalDataObject()
                                                    Else
                                                        novoBasesRemun.vrBcCp00VA = Nothing
                                                    End If
                                                End If

                                                If tabelaBasesCp.Table.Columns.Contains("vrBcCp15VA") Then
                                                    If Not String.IsNullOrEmpty(tabelaBasesCp("vrBcCp15VA").ToString()) Then
                                                        novoBasesRemun.vrBcCp15VA = tabelaBasesCp("vrBcCp15VA").ToString().ConvertStringToDecimalDataObject()
                                                    Else
                                                        novoBasesRemun.vrBcCp15VA = Nothing
                                                    End If
                                                End If

                                                If tabelaBasesCp.Table.Columns.Contains("vrBcCp20VA") Then
                                                    If Not String.IsNullOrEmpty(tabelaBasesCp("vrBcCp20VA").ToString()) Then
                                                        novoBasesRemun.vrBcCp20VA = tabelaBasesCp("vrBcCp20VA").ToString().ConvertStringToDecimalDataObject()
                                                    Else
                                                        novoBasesRemun.vrBcCp20VA = Nothing
                                                    End If
                                                End If

                                                If tabelaBasesCp.Table.Columns.Contains("vrBcCp25VA") Then
                                                    If Not String.IsNullOrEmpty(tabelaBasesCp("vrBcCp25VA").ToString()) Then
                                                        novoBasesRemun.vrBcCp25VA = tabelaBasesCp("vrBcCp25VA").ToString().ConvertStringToDecimalDataObject()
                                                    Else
                                                        novoBasesRemun.vrBcCp25VA = Nothing
                                                    End If
                                                End If

                                                If tabelaBasesCp.Table.Columns.Contains("vrSuspBcCp00VA") Then
                                                    If Not String.IsNullOrEmpty(tabelaBasesCp("vrSuspBcCp00VA").ToString()) Then
                                                        novoBasesRemun.vrSuspBcCp00VA = tabelaBasesCp("vrSuspBcCp00VA").ToString().ConvertStringToDecimalDataObject()
                                                    Else
                                                        novoBasesRemun.vrSuspBcCp00VA = Nothing
                                                    End If
                                                End If

                                                If tabelaBasesCp.Table.Columns.Contains("vrSuspBcCp15VA") Then
                                                    If Not String.IsNullOrEmpty(tabelaBasesCp("vrSuspBcCp15VA").ToString()) Then
                                                        novoBasesRemun.vrSuspBcCp15VA = tabelaBasesCp("vrSuspBcCp15VA").ToString().ConvertStringToDecimalDataObject()
                                                    Else
                                                        novoBasesRemun.vrSuspBcCp15VA = Nothing
                                                    End If
                                                End If

                                                If tabelaBasesCp.Table.Columns.Contains("vrSuspBcCp20VA") Then
                                                    If Not String.IsNullOrEmpty(tabelaBasesCp("vrSuspBcCp20VA").ToString()) Then
                                                        novoBasesRemun.vrSuspBcCp20VA = tabelaBasesCp("vrSuspBcCp20VA").ToString().ConvertStringToDecimalDataObject()
                                                    Else
                                                        novoBasesRemun.vrSuspBcCp20VA = Nothing
                                                    End If
                                                End If

                                                If tabelaBasesCp.Table.Columns.Contains("vrSuspBcCp25VA") Then
                                                    If Not String.IsNullOrEmpty(tabelaBasesCp("vrSuspBcCp25VA").ToString()) Then
                                                        novoBasesRemun.vrSuspBcCp25VA = tabelaBasesCp("vrSuspBcCp25VA").ToString().ConvertStringToDecimalDataObject()
                                                    Else
                                                        novoBasesRemun.vrSuspBcCp25VA = Nothing
                                                    End If
                                                End If

                                                ' vrDescSest, vrCalcSest, vrDescSenat, vrCalcSenat,
                                                ' vrSalFam and vrSalMat likewise have no Columns
                                                ' check and must exist as columns whenever basesCp
                                                ' does.
                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrDescSest").ToString()) Then
                                                    novoBasesRemun.vrDescSest = tabelaBasesCp("vrDescSest").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrDescSest = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrCalcSest").ToString()) Then
                                                    novoBasesRemun.vrCalcSest = tabelaBasesCp("vrCalcSest").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrCalcSest = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrDescSenat").ToString()) Then
                                                    novoBasesRemun.vrDescSenat = tabelaBasesCp("vrDescSenat").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrDescSenat = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrCalcSenat").ToString()) Then
                                                    novoBasesRemun.vrCalcSenat = tabelaBasesCp("vrCalcSenat").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrCalcSenat = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrSalFam").ToString()) Then
                                                    novoBasesRemun.vrSalFam = tabelaBasesCp("vrSalFam").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrSalFam = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(tabelaBasesCp("vrSalMat").ToString()) Then
                                                    novoBasesRemun.vrSalMat = tabelaBasesCp("vrSalMat").ToString().ConvertStringToDecimalDataObject()
                                                Else
                                                    novoBasesRemun.vrSalMat = Nothing
                                                End If
                                            End If
                                        Next
                                    End If

                                    ' The base is added whether or not a basesCp row matched.
                                    ' Without a match, only IDEsocial, indIncid and codCateg are
                                    ' filled.
                                    listaBasesRemun.Add(novoBasesRemun)
                                Next
                            End If
                            novoIdeLotacao.listaBasesRemun = listaBasesRemun

                            listaIdeLotacao.Add(novoIdeLotacao)
                        Next
                    End If
                    ' The lotação list is attached after the loop, even when it is empty.
                    novoIdeEstab.listaIdeLotacao = listaIdeLotacao

                    Dim listaBasesComerc As New List(Of S5011BasesComerc)
                    ' basesComerc is nested in ideEstab and is matched on ideEstab_id like the
                    ' lotações.
                    Dim basesComerc = ds.Tables("basesComerc")
                    If Not IsNothing(basesComerc) Then
                        For Each tabelaBasesComerc As DataRow In basesComerc.Rows
                            If tabelaBasesComerc("ideEstab_id").ToString() <> tabela("ideEstab_id").ToString() Then Continue For
                            Dim novoBasesComerc As New S5011BasesComerc

                            ' Both link values come from objects built in this call: IDEsocial
                            ' from the header and nrInsc from the establishment under
                            ' construction.
                            novoBasesComerc.IDEsocial = s5011.IdESocial
                            novoBasesComerc.nrInsc = novoIdeEstab.nrInsc

                            ' indComerc and vrBcComPR have no Columns check and must be present
                            ' whenever basesComerc exists.
                            If Not String.IsNullOrEmpty(tabelaBasesComerc("indComerc").ToString()) Then
                                novoBasesComerc.indComerc = tabelaBasesComerc("indComerc").ToString()
                            Else
                                novoBasesComerc.indComerc = Nothing
                            End If

                            If Not String.IsNullOrEmpty(tabelaBasesComerc("vrBcComPR").ToString()) Then
                                novoBasesComerc.vrBcComPR = tabelaBasesComerc("vrBcComPR").ToString().ConvertStringToDecimalDataObject()
                            Else
                                novoBasesComerc.vrBcComPR = Nothing
                            End If

                            ' vrCPSusp, vrRatSusp and vrSenarSusp are optional. When no
                            ' basesComerc element has one, that column is missing and the property
                            ' keeps its default.
                            If tabelaBasesComerc.Table.Columns.Contains("vrCPSusp") Then
                                If Not String.IsNullOrEmpty(tabelaBasesComerc("vrCPSusp").ToString()) Then
                                    novoBasesComerc.vrCPSusp = tabelaBasesComerc("vrCPSusp").ToString().ConvertStringToDecimalDataObject()
                                Else
                                    novoBasesComerc.vrCPSusp = Nothing
                                End If
                            End If

                            If tabelaBasesComerc.Table.Columns.Contains("vrRatSusp") Then
                                If Not String.IsNullOrEmpty(tabelaBasesComerc("vrRatSusp").ToString()) Then
                                    novoBasesComerc.vrRatSusp = tabelaBasesComerc("vrRatSusp").ToString().ConvertStringToDecimalDataObject()
                                Else
                                    novoBasesComerc.vrRatSusp = Nothing
                                End If
                            End If

                            If tabelaBasesComerc.Table.Columns.Contains("vrSenarSusp") Then
                                If Not String.IsNullOrEmpty(tabelaBasesComerc("vrSenarSusp").ToString()) Then
                                    novoBasesComerc.vrSenarSusp = tabelaBasesComerc("vrSenarSusp").ToString().ConvertStringToDecimalDataObject()
                                Else
                                    novoBasesComerc.vrSenarSusp = Nothing
                                End If
                            End If

                            listaBasesComerc.Add(novoBasesComerc)
                        Next
                    End If
                    novoIdeEstab.listaBasesComerc = listaBasesComerc

                    Dim listaInfoCREstab As New List(Of S5011InfoCREstab)
                    ' Establishment revenue codes are matched to this establishment the same way
                    ' and carry its nrInsc.
                    Dim infoCREstab = ds.Tables("infoCREstab")
                    If Not IsNothing(infoCREstab) Then
                        For Each tabelaInfoCREstab As DataRow In infoCREstab.Rows
                            If tabelaInfoCREstab("ideEstab_id").ToString() <> tabela("ideEstab_id").ToString() Then Continue For
                            Dim novoInfoCREstab As New S5011InfoCREstab

                            novoInfoCREstab.IDEsocial = s5011.IdESocial
                            novoInfoCREstab.nrInsc = novoIdeEstab.nrInsc

                            ' tpCR and vrCR are required once infoCREstab exists. tpCR is copied
                            ' without the decimal conversion applied to the amounts.
                            If Not String.IsNullOrEmpty(tabelaInfoCREstab("tpCR").ToString()) Then
                                novoInfoCREstab.tpCR = tabelaInfoCREstab("tpCR").ToString()
                            Else
                                novoInfoCREstab.tpCR = Nothing
                            End If

                            If Not String.IsNullOrEmpty(tabelaInfoCREstab("vrCR").ToString()) Then
                                novoInfoCREstab.vrCR = tabelaInfoCREstab("vrCR").ToString().ConvertStringToDecimalDataObject()
                            Else
                                novoInfoCREstab.vrCR = Nothing
                            End If

                            ' vrSuspCR is optional in the same way.
                            If tabelaInfoCREstab.Table.Columns.Contains("vrSuspCR") Then
                                If Not String.IsNullOrEmpty(tabelaInfoCREstab("vrSuspCR").ToString()) Then
                                    novoInfoCREstab.vrSuspCR = tabelaInfoCREstab("vrSuspCR").ToString().ConvertStringToDecimalDataObject()
                                Else
                                    novoInfoCREstab.vrSuspCR = Nothing
                                End If
                            End If

                            listaInfoCREstab.Add(novoInfoCREstab)
                        Next
                    End If
                    novoIdeEstab.listaInfoCREstab = listaInfoCREstab

                    ' The establishment is added only after all three of its child lists are
                    ' attached.
                    listaIdeEstab.Add(novoIdeEstab)
                Next
            End If
            s5011.listaIdeEstab = listaIdeEstab

            Dim listaInfoCRContrib As New List(Of S5011InfoCRContrib)
            ' infoCRContrib is not filtered by a parent key, so each row of the table becomes a
            ' contributor revenue code of this one event.
            Dim infoCRContrib = ds.Tables("infoCRContrib")
            If Not IsNothing(infoCRContrib) Then
                For Each tabela As DataRow In infoCRContrib.Rows
                    Dim novoInfoCRContrib As New S5011InfoCRContrib

                    ' Contributor codes get only IDEsocial, since they have no establishment to
                    ' take nrInsc from.
                    novoInfoCRContrib.IDEsocial = s5011.IdESocial

                    If Not String.IsNullOrEmpty(tabela("tpCR").ToString()) Then
                        ' tpCR is copied as text, without the decimal conversion applied to vrCR.
                        ' GeraRelatorioValores later looks its description up by exact code, where
                        ' "056107" and "56107" differ.
                        novoInfoCRContrib.tpCR = tabela("tpCR").ToString()
                    Else
                        novoInfoCRContrib.tpCR = Nothing
                    End If

                    If Not String.IsNullOrEmpty(tabela("vrCR").ToString()) Then
                        novoInfoCRContrib.vrCR = tabela("vrCR").ToString().ConvertStringToDecimalDataObject()
                    Else
                        novoInfoCRContrib.vrCR = Nothing
                    End If

                    ' vrCRSusp is optional in the same way.
                    If tabela.Table.Columns.Contains("vrCRSusp") Then
                        If Not String.IsNullOrEmpty(tabela("vrCRSusp").ToString()) Then
                            novoInfoCRContrib.vrCRSusp = tabela("vrCRSusp").ToString().ConvertStringToDecimalDataObject()
                        Else
                            novoInfoCRContrib.vrCRSusp = Nothing
                        End If
                    End If

                    listaInfoCRContrib.Add(novoInfoCRContrib)
                Next
            End If
            s5011.listaInfoCRContrib = listaInfoCRContrib

            ' The returned tree has IDEsocial set on each child object, which is the link Insert
            ' writes into every child table.
            Return s5011
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' After any failure the partly built object is discarded and Nothing is returned.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' count(*) always yields exactly one row. On error this also returns 0, the same as when no
    ''' record exists.
    ''' </summary>
    Public Function ContarEvento(idEsocial As String) As Integer
        Try
            Using esocial As SqlClient.SqlConnection = New Connection().bancoESocial
                ' The anonymous object's property idEsocial fills @idEsocial. A result above 1
                ' means several header rows share this IdESocial.
                Dim sql = "Select count(*) from S5011 where idEsocial = @idEsocial"
                Dim quantidade = esocial.Query(Of Integer)(sql, New With {idEsocial}).SingleOrDefault()
                Return quantidade
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Lists the successful (idTipoRetorno 1), non-deleted events of the selected period and
    ''' environment.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S5011Mapping)
        Try
            Using esocial As SqlClient.SqlConnection = New Connection().bancoESocial
                ' Mes is padded to two digits to match the stored perApur. Example: Ano 2018 and
                ' Mes "3" give "2018-03".
                Dim perApur = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")

                ' @perApur is bound from the local variable of that name, for example "2018-03".
                ' The filter idTipoRetorno = 1 is written into the SQL rather than passed as a
                ' parameter.
                Dim SQL As String = "SELECT s.* FROM S5011 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = @tpAmb ORDER BY S.dataHora"
                ' ToList yields a List, so the December records can be appended with AddRange.
                Dim lista = esocial.Query(Of S5011Mapping)(SQL, New With {perApur, .tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList

                ' In December the annual records are appended after the monthly ones; their
                ' perApur holds only the year, for example "2018". Each query is ordered by
                ' dataHora on its own, so the combined list is not ordered as a whole.
                If [Shared].Mes = 12 Then
                    ' Uses the same filters as the monthly query, except that perApur is compared
                    ' with the year alone.
                    Dim sqlDecimo = "SELECT s.* FROM S5011 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @ano and s.tpAmb = @tpAmb ORDER BY S.dataHora"
                    Dim listadecimo = esocial.Query(Of S5011Mapping)(sqlDecimo, New With {.ano = [Shared].Ano, .tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList

                    lista.AddRange(listadecimo)
                End If

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per joined BasesRemun row. Each pairs the eSocial base and salário-família
    ''' with the payroll's own figures for the same category and indApuracao.
    ''' </summary>
    Public Function ValoresEsocial(idEsocial As String) As List(Of S5011MontaGrid)
        Try
            Using esocial As SqlClient.SqlConnection = New Connection().bancoESocial
                ' lista receives a new S5011MontaGrid for each row the query returns.
                Dim lista As New List(Of S5011MontaGrid)
                ' ISNULL turns each missing base into 0.00 before adding, so one absent field does
                ' not make the whole sum NULL. Example: vrBcCp00 1000.00, vrBcCp15 NULL, vrBcCp20
                ' 200.00, vrBcCp25 NULL and vrSalMat 50.00 give 1250.00.
                Dim sql As String = "SELECT S5011.IdESocial, S5011.indApuracao, s5011.perApur, S5011IdeEstab.nrInsc, S5011BasesRemun.indIncid, S5011BasesRemun.codCateg, ISNULL( S5011BasesRemun.vrBcCp00, 0.00) + ISNULL( S5011BasesRemun.vrBcCp15, 0.00 ) + ISNULL( S5011BasesRemun.vrBcCp20, 0.00 ) + ISNULL( S5011BasesRemun.vrBcCp25, 0.00 ) + ISNULL( S5011BasesRemun.vrSalMat, 0.00 ) AS valorEsocialBaseCalculo,  ISNULL( S5011BasesRemun.vrSalFam, 0.00 ) as valorESocialSalarioFamilia FROM S5011 LEFT JOIN S5011IdeEstab ON S5011.IdESocial = S5011IdeEstab.IDEsocial LEFT JOIN S5011BasesRemun ON S5011.IdESocial = S5011BasesRemun.IDEsocial AND S5011IdeEstab.nrInsc = S5011BasesRemun.nrInsc WHERE S5011.idEsocial = @idEsocial"
                ' The LEFT JOINs return one row per establishment and base pair that share
                ' IDEsocial and nrInsc. Example: two establishments with two bases each give four
                ' rows. An event with no establishment still gives one row, whose base is 0.00
                ' through the ISNULLs.
                Dim all = esocial.Query(Of S5011MontaGrid)(sql, New With {idEsocial}, buffered:=True).ToList
                ' The loop copies the query fields into a new object and adds the two payroll
                ' values, which the eSocial query cannot supply.
                For Each item In all
                    Dim montaGrid As New S5011MontaGrid

                    montaGrid.idEsocial = item.idEsocial
                    montaGrid.indApuracao = item.indApuracao
                    montaGrid.perApur = item.perApur
                    montaGrid.nrInsc = item.nrInsc
                    montaGrid.indIncid = item.indIncid
                    montaGrid.codCateg = item.codCateg
                    montaGrid.valorEsocialBaseCalculo = item.valorEsocialBaseCalculo
                    ' The payroll figures are looked up for the period in [Shared].Ano and
                    ' [Shared].Mes, not for item.perApur. They match only while the selected
                    ' period is the event's period. Each row opens two more connections.
                    montaGrid.valorFolhaBaseCalculo = BuscaValorFolhaBaseCalculo(item.codCateg, item.indApuracao)
                    montaGrid.valorESocialSalarioFamilia = item.valorESocialSalarioFamilia
                    ' BuscaValorFolhaSalarioFamilia returns Decimal?, so valorFolhaSalarioFamilia
                    ' can be Nothing, while valorFolhaBaseCalculo falls back to 0.
                    montaGrid.valorFolhaSalarioFamilia = BuscaValorFolhaSalarioFamilia(item.codCateg, item.indApuracao)

                    lista.Add(montaGrid)
                Next

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when indApuracao is neither 1 nor 2, since the function then ends without a
    ''' Return. It also returns 0 on error, where Return Nothing yields 0 for Decimal. A zero
    ''' therefore does not tell an empty period from a failure.
    ''' </summary>
    Public Function BuscaValorFolhaBaseCalculo(codCateg As Integer, indApuracao As Integer) As Decimal
        Try
            ' Payroll figures come from the banco connection, not bancoESocial. Company, firm,
            ' year and month all come from [Shared].
            Using banco As SqlClient.SqlConnection = New Connection().banco
                If indApuracao = 1 Then
                    ' Category 701 is handled apart: its base comes from CalculoAutonomo instead
                    ' of the employee and Valores tables.
                    If codCateg <> 701 Then
                        ' Base = SUM(BASEPREV) + SUM(BASEPREV13) over the category's Valores rows
                        ' with TIPOPREV 1. Example: 3000.00 + 500.00 = 3500.00. In SQL a NULL in
                        ' either SUM makes the total NULL. The TIPOPREV condition in WHERE drops
                        ' employees with no matching Valores row despite the LEFT JOIN.
                        Dim sql = "SELECT CAST(SUM(Valores.BASEPREV) as DECIMAL(18,2)) + CAST( SUM( Valores.BASEPREV13 ) AS DECIMAL ( 18, 2 ) )  FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN VALORES ON AFPAI07.CODEMP = VALORES.CODEMP AND AFPAI07.CODFIRMA = VALORES.CODFIRMA AND AFPAI07.CHAPA = VALORES.CHAPA AND AFPAI07.ANO = VALORES.ANO AND AFPAI07.MES = VALORES.MES WHERE AFPAI07.CODEMP = @empresa and AFPAI07.CODFIRMA = @firma and AFPAI07.ANO = @ano and AFPAI07.mes = @mes and AFPAI07.CategoriaEsocial = @codCateg and Valores.TIPOPREV = 1"
                        ' The aggregate query yields one row, and Dapper converts its single
                        ' column to Decimal before SingleOrDefault takes it.
                        Dim baseCalculo = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, codCateg}).SingleOrDefault()
                        Return baseCalculo
                    ElseIf codCateg = 701 Then
                        ' This query does not filter on codCateg. Company, firm, period and the
                        ' fixed CodVendes condition alone select the rows.
                        Dim sqlAutonomo = "SELECT Cast(SUM(Valor) as decimal(18,2)) FROM CalculoAutonomo WHERE CodEmp = @empresa AND Codfirma = @firma AND Ano = @ano AND Mes = @mes and CodVendes = 2000"
                        Dim baseCalculoAutonomo = banco.Query(Of Decimal)(sqlAutonomo, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes}).SingleOrDefault()
                        Return baseCalculoAutonomo
                    End If
                End If
                If indApuracao = 2 Then
                    ' The annual figure reads BASEPREV from VALORES_13 only, with no second term.
                    Dim sqlDecimo = "SELECT CAST(SUM(VALORES_13.BASEPREV) as DECIMAL(18,2)) FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN VALORES_13 ON AFPAI07.CODEMP = VALORES_13.CODEMP AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA AND AFPAI07.CHAPA = VALORES_13.CHAPA AND AFPAI07.ANO = VALORES_13.ANO AND AFPAI07.MES = VALORES_13.MES WHERE AFPAI07.CODEMP = @empresa and AFPAI07.CODFIRMA = @firma and AFPAI07.ANO = @ano and AFPAI07.mes = @mes and AFPAI07.CategoriaEsocial = @codCateg and VALORES_13.TIPOPREV = 1"
                    ' Uses the same joins and filters as the monthly query, with VALORES_13 in
                    ' place of VALORES.
                    Dim baseCalculoDecimo = banco.Query(Of Decimal)(sqlDecimo, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, codCateg}).SingleOrDefault()
                    Return baseCalculoDecimo
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the list is empty. If ValoresEsocial returns Nothing, the loop throws and
    ''' this returns Nothing.
    ''' </summary>
    Public Function ComparaFolhaEsocial(idEsocial As String) As String
        Try
            Dim idESocialReturn = ""
            Dim lista As New List(Of S5011MontaGrid)
            ' ValoresEsocial filters on this one idEsocial, so every row it returns carries the
            ' same event.
            lista = ValoresEsocial(idEsocial)
            For Each item In lista
                ' The value is cleared at the start of each pass, so only a row that triggers Exit
                ' For leaves an id in it.
                idESocialReturn = ""
                ' Only the bases are compared; the salário-família pair is not. Example: rows
                ' 1250.00 against 1250.00, then 300.00 against 280.00, stop at the second row and
                ' return its idEsocial.
                If item.valorEsocialBaseCalculo <> item.valorFolhaBaseCalculo Then
                    idESocialReturn = item.idEsocial
                    ' Exit For keeps the first mismatch, and later rows are not examined.
                    Exit For
                End If
            Next

            ' The result is "" when every row matched; otherwise it is the IdESocial stored for
            ' this event.
            Return idESocialReturn
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' False means either that no such row existed or that an exception occurred, and the caller
    ''' cannot tell which.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using esocial As SqlClient.SqlConnection = New Connection().bancoESocial
                ' Deletes only S5011 header rows with tpAmb 2; this statement does not touch the
                ' child tables. Returns True when at least one row was deleted.
                Dim sql = "delete from S5011 where tpAmb = 2"
                ' Execute with no parameters returns the affected row count, and <> 0 turns that
                ' count into the Boolean result.
                Dim retorno = esocial.Execute(sql:=sql) <> 0
                Return retorno
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This returns Decimal?, unlike BuscaValorFolhaBaseCalculo. ISNULL gives 0.00 when nothing
    ''' matches, while an indApuracao other than 1 or 2, or an error, gives Nothing.
    ''' </summary>
    Public Function BuscaValorFolhaSalarioFamilia(codCateg As Integer, indApuracao As Integer) As Decimal?
        Try
            Using banco As SqlClient.SqlConnection = New Connection().banco
                If indApuracao = 1 Then
                    ' Uses the same joins and filters as the monthly query in
                    ' BuscaValorFolhaBaseCalculo but sums vrSalFam. ISNULL wraps the sum, so a
                    ' period with no match yields 0.00. There is no separate branch for category
                    ' 701 here.
                    Dim sql = "SELECT ISNULL(CAST(SUM(Valores.vrSalFam) as DECIMAL(18,2)),0.00) as valor FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN VALORES ON AFPAI07.CODEMP = VALORES.CODEMP AND AFPAI07.CODFIRMA = VALORES.CODFIRMA AND AFPAI07.CHAPA = VALORES.CHAPA AND AFPAI07.ANO = VALORES.ANO AND AFPAI07.MES = VALORES.MES WHERE AFPAI07.CODEMP = @empresa and AFPAI07.CODFIRMA = @firma and AFPAI07.ANO = @ano and AFPAI07.mes = @mes and AFPAI07.CategoriaEsocial = @codCateg and Valores.TIPOPREV = 1"
                    ' Dapper reads a Decimal, and returning it widens the value to Decimal?.
                    Dim baseCalculo = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, codCateg}).SingleOrDefault()
                    Return baseCalculo
                End If
                If indApuracao = 2 Then
                    ' Annual branch: the same sum taken over VALORES_13.
                    Dim sql = "SELECT ISNULL(CAST(SUM(VALORES_13.vrSalFam) as DECIMAL(18,2)),0.00) FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN VALORES_13 ON AFPAI07.CODEMP = VALORES_13.CODEMP AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA AND AFPAI07.CHAPA = VALORES_13.CHAPA AND AFPAI07.ANO = VALORES_13.ANO AND AFPAI07.MES = VALORES_13.MES WHERE AFPAI07.CODEMP = @empresa and AFPAI07.CODFIRMA = @firma and AFPAI07.ANO = @ano and AFPAI07.mes = @mes and AFPAI07.CategoriaEsocial = @codCateg and VALORES_13.TIPOPREV = 1"
                    Dim baseCalculo = banco.Query(Of Decimal)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, codCateg}).SingleOrDefault()
                    Return baseCalculo
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the contributor revenue codes and values of the selected period and environment, each
    ''' with its description.
    ''' </summary>
    Public Function GeraRelatorioValores() As List(Of S5011ValoresRelatorio)
        Try
            Using esocial As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim listaFinal As New List(Of S5011ValoresRelatorio)

                ' CInt converts the Mes text to a number. Text that is not numeric throws, and the
                ' method returns Nothing.
                If CInt([Shared].Mes) <> 12 Then
                    ' Example: Ano 2018 and Mes "3" give perApur "2018-03".
                    Dim perApur = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                    ' Through the LEFT JOIN, a header with no S5011InfoCRContrib rows still
                    ' returns one row, with tpCr and vrCr empty.
                    Dim sql As String = "SELECT S5011.idEsocial, S5011.perApur, S5011InfoCRContrib.tpCr, S5011InfoCRContrib.vrCR FROM s5011 LEFT JOIN S5011InfoCRContrib on s5011.idEsocial = S5011InfoCRContrib.IDEsocial WHERE S5011.tpAmb = @tpAmb AND S5011.excluido = 0 AND S5011.perApur = @perApur"
                    ' This query uses excluido = 0, while ListESocial uses excluido <> 1; for the
                    ' values 0 and 1 both select the same rows, and both drop NULL. Each header
                    ' yields one row per contributor revenue code.
                    Dim listaS5011ValoresRelatorio = esocial.Query(Of S5011ValoresRelatorio)(sql, New With {.tpAmb = [Shared].TipoAmbiente, perApur}, buffered:=True).ToList
                    listaFinal.AddRange(listaS5011ValoresRelatorio)
                Else
                    ' In December perApur is "yyyy-12", and @ano adds the year-only records.
                    ' Example: Ano 2018 selects both "2018-12" and "2018".
                    Dim perApur = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                    ' In December the report also takes the annual records whose perApur is just
                    ' the year.
                    Dim sql As String = "SELECT S5011.idEsocial, S5011.perApur, S5011InfoCRContrib.tpCr, S5011InfoCRContrib.vrCR FROM s5011 LEFT JOIN S5011InfoCRContrib on s5011.idEsocial = S5011InfoCRContrib.IDEsocial WHERE S5011.tpAmb = @tpAmb AND S5011.excluido = 0 AND (S5011.perApur = @perApur or s5011.perApur = @ano)"
                    Dim listaS5011ValoresRelatorio = esocial.Query(Of S5011ValoresRelatorio)(sql, New With {.tpAmb = [Shared].TipoAmbiente, perApur, .ano = [Shared].Ano}, buffered:=True).ToList
                    listaFinal.AddRange(listaS5011ValoresRelatorio)
                End If

                Dim lista As New List(Of S5011ValoresRelatorio)

                ' The loop copies period, code and value into a new report row and adds the
                ' description. idEsocial is read by the query but not carried over.
                For Each item In listaFinal
                    Dim loc As New S5011ValoresRelatorio

                    loc.perApur = item.perApur
                    loc.tpCr = item.tpCr
                    ' For an empty tpCr, DescricaoCodigoReceita returns Nothing rather than "".
                    loc.descricao = DescricaoCodigoReceita(item.tpCr)
                    loc.vrCr = item.vrCr
                    lista.Add(loc)
                Next

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the remuneration bases per category for the selected period and environment, with each
    ''' category's description.
    ''' </summary>
    Public Function GeraRelatorioValores2() As List(Of S5011ValoresRelatorio2)
        Try
            Using esocial As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim listaFinal As New List(Of S5011ValoresRelatorio2)

                ' Same period rule as GeraRelatorioValores, with the December test written the
                ' other way round.
                If CInt([Shared].Mes) = 12 Then
                    Dim perApur = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                    ' The LEFT JOIN pairs each header with its remuneration bases by IDEsocial
                    ' alone, so a header with none gives one row with NULL bases. vrBcCp00 through
                    ' vrSalMat come back as stored, one report row per base, not summed.
                    Dim sql As String = "SELECT s5011.idEsocial, S5011.perApur, S5011BasesRemun.codCateg, S5011BasesRemun.vrBcCp00, S5011BasesRemun.vrBcCp15, S5011BasesRemun.vrBcCp20, S5011BasesRemun.vrBcCp25, S5011BasesRemun.vrSalFam, S5011BasesRemun.vrSalMat FROM s5011 LEFT JOIN S5011BasesRemun ON s5011.idEsocial = S5011BasesRemun.IDEsocial WHERE S5011.tpAmb = @tpAmb AND S5011.excluido = 0 AND (S5011.perApur = @perApur or s5011.perApur = @ano)"
                    Dim listaS5011ValoresRelatorio = esocial.Query(Of S5011ValoresRelatorio2)(sql, New With {.tpAmb = [Shared].TipoAmbiente, perApur, .ano = [Shared].Ano}, buffered:=True).ToList
                    listaFinal.AddRange(listaS5011ValoresRelatorio)
                Else
                    Dim perApur = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                    ' Monthly variant, which filters on perApur alone.
                    Dim sql As String = "SELECT s5011.idEsocial, S5011.perApur, S5011BasesRemun.codCateg, S5011BasesRemun.vrBcCp00, S5011BasesRemun.vrBcCp15, S5011BasesRemun.vrBcCp20, S5011BasesRemun.vrBcCp25, S5011BasesRemun.vrSalFam, S5011BasesRemun.vrSalMat FROM s5011 LEFT JOIN S5011BasesRemun ON s5011.idEsocial = S5011BasesRemun.IDEsocial WHERE S5011.tpAmb = @tpAmb AND S5011.excluido = 0 AND S5011.perApur = @perApur"
                    Dim listaS5011ValoresRelatorio = esocial.Query(Of S5011ValoresRelatorio2)(sql, New With {.tpAmb = [Shared].TipoAmbiente, perApur}, buffered:=True).ToList
                    listaFinal.AddRange(listaS5011ValoresRelatorio)
                End If

                Dim lista As New List(Of S5011ValoresRelatorio2)

                ' Copies each row and adds the category description; idEsocial is not carried
                ' over.
                For Each item In listaFinal
                    Dim loc As New S5011ValoresRelatorio2

                    loc.perApur = item.perApur
                    loc.codCateg = item.codCateg
                    ' Each row runs one more query on its own connection.
                    loc.codCategDescricao = BuscaDescricaoCategoriaEsocial(item.codCateg)
                    loc.vrBcCp00 = item.vrBcCp00
                    loc.vrBcCp15 = item.vrBcCp15
                    loc.vrBcCp20 = item.vrBcCp20
                    loc.vrBcCp25 = item.vrBcCp25
                    loc.vrSalFam = item.vrSalFam
                    loc.vrSalMat = item.vrSalMat
                    lista.Add(loc)
                Next

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads from the bancoBW connection, not the eSocial database. SingleOrDefault gives Nothing
    ''' when no row has this code and throws when several do, which lands in the catch.
    ''' </summary>
    Public Function BuscaDescricaoCategoriaEsocial(categoriaEsocial As Integer) As String
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoBW
                ' codigo is matched against the category number passed in, such as a codCateg
                ' taken from S5011BasesRemun.
                Dim sql = "Select descricao from tabela1 where codigo = @codigo"
                ' Query(Of String) maps the single descricao column of the result.
                Dim descricao = banco.Query(Of String)(sql, New With {.codigo = categoriaEsocial}).SingleOrDefault()
                Return descricao
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a revenue code to its fixed description. Codes are compared as exact six-character
    ''' strings, so leading zeros matter and "56107" matches nothing. An unknown code gives "".
    ''' Nothing or "" gives Nothing, since the If block is skipped and the function ends without a
    ''' Return. Descriptions come back as written, spaces included.
    ''' </summary>
    Public Function DescricaoCodigoReceita(codigoReceita As String) As String
        Try
            ' The If chain covers 80 distinct codes and is tried in order. The first equal code
            ' returns, and since no code repeats, the order does not change the result.
            If Not String.IsNullOrEmpty(codigoReceita) Then
                ' The descriptions contain dashes and accented letters exactly as written, and
                ' callers receive them unchanged.
                If codigoReceita = "056107" Then Return "IRRF – RD TRB ASSAL PAÍS/AUS NO EXT A SERV PAÍS"
                If codigoReceita = "056108" Then Return "IRRF – EMPREGADO DOMÉSTICO"
                If codigoReceita = "056109" Then Return "IRRF – EMPREGADO DOMÉSTICO – 13 SAL RESCISÃO"
                If codigoReceita = "056110" Then Return "IRRF – EMPREGADO DOMÉSTICO – 13 SALÁRIO"
                If codigoReceita = "056111" Then Return "IRRF – EMP/TRAB RUR CONTRATADO POR SEG ESPECIAL"
                If codigoReceita = "056112" Then Return "IRRF – EMP/TRAB RUR CONTRAT POR SEG ESP – 13 SAL"
                If codigoReceita = "056113" Then Return "IRRF – EMP/TRAB RUR CONTRAT P/ SEG ESP 13 SAL RESC"
                If codigoReceita = "108201" Then Return "CP SEGURADOS – EMPREGADOS/AVULSO"
                If codigoReceita = "108202" Then Return "CP SEGURADOS – TRABALHADOR RURAL CURTO PRAZO"
                If codigoReceita = "108203" Then Return "CP SEGURADOS – EMPREGADO DOMÉSTICO"
                If codigoReceita = "108204" Then Return "CP SEGURADOS – TRAB RURAL CURTO PRAZO P SEG ESP"
                If codigoReceita = "108205" Then Return "CP SEGURADOS – EMPREGADO CONTRATADO POR SEG ESP"
                If codigoReceita = "108221" Then Return "CP SEGURADOS – EMPREGADOS/AVULSOS – 13 SALÁRIO"
                If codigoReceita = "108222" Then Return "CP SEGURADOS – TRAB RURAL CURTO PRAZO – 13 SAL"
                If codigoReceita = "108223" Then Return "CP SEGURADOS – EMPREGADO DOMÉSTICO – 13 SALÁRIO"
                If codigoReceita = "108224" Then Return "CP SEGURADOS – TRB RU CURTO PRZ P SEG ESP-13SAL"
                If codigoReceita = "108225" Then Return "CP SEGURADOS – EMP CONTRATADO POR SEG ESP-13SAL"
                If codigoReceita = "108231" Then Return "CP SEGURADOS – EMPREGADOS – AFERIÇÃO"
                If codigoReceita = "109901" Then Return "CP SEGURADOS – CONTRIBUINTES INDIVIDUAIS – 11%"
                If codigoReceita = "109902" Then Return "CP SEGURADOS – CONTRIBUINTES INDIVIDUAIS – 20%"
                ' Where a 13th-salary variant is listed, its code differs from the monthly one in
                ' the fifth digit, as 113801 and 113821. Its description starts with "13° Sal".
                If codigoReceita = "113801" Then Return "Empresa (s/Empreg/Avulsos)- 20%"
                If codigoReceita = "113821" Then Return "13° Sal - Empresa (s/Empreg/Avulsos)- 20%"
                If codigoReceita = "113802" Then Return "Empresa (s/Empreg/Avulsos) Alíquota Adicional – 2,5%"
                If codigoReceita = "113822" Then Return "13° Sal - Empresa (s/Empreg/Avulsos) Alíquota Adicional – 2,5%"
                If codigoReceita = "113803" Then Return "Empresa – Simples Concomitante (s/Empreg/Avulsos) – 20%"
                If codigoReceita = "113823" Then Return "13° Sal - Empresa – Simples Concomitante (s/Empreg/Avulsos) – 20%"
                If codigoReceita = "113804" Then Return "Empresa (s/Contrib. Indiv.) – 20% "
                If codigoReceita = "113805" Then Return "Empresa (s/Contrib. Indiv.) Alíquota Adicional – 2,5%"
                If codigoReceita = "113806" Then Return "Empresa – Simples Concomitante (s/Contrib. Indiv.) – 20%"
                If codigoReceita = "113807" Then Return "MEI (s/Empreg) – 3%"
                If codigoReceita = "113827" Then Return "13° Sal - MEI (s/Empreg) – 3%"
                If codigoReceita = "113808" Then Return "Empregador Doméstico (s/Empregado) – 12%"
                If codigoReceita = "113828" Then Return "13° Sal - Empregador Doméstico (s/Empregado) – 12%"
                If codigoReceita = "114101" Then Return "Adicional Ag Noc 15/20/25 anos – 12%/9%/6%"
                If codigoReceita = "114121" Then Return "13° Sal - Adicional Ag Noc 15/20/25 anos – 12%/9%/6%"
                If codigoReceita = "114102" Then Return "Adicional Ag Noc 15/20/25 anos – Simples Concomitante – 12%/9%/6%"
                If codigoReceita = "114122" Then Return "13° Sal - Adicional Ag Noc 15/20/25 anos – Simples Concomitante – 12%/9%/6%"
                If codigoReceita = "164601" Then Return "GILRAT Ajustado – x%"
                If codigoReceita = "164621" Then Return "13° Sal - GILRAT Ajustado – x%"
                If codigoReceita = "164602" Then Return "GILRAT Ajustado Simples Concomitante – x%"
                If codigoReceita = "164622" Then Return "13° Sal - GILRAT Ajustado Simples Concomitante – x%"
                If codigoReceita = "164609" Then Return "GILRAT Empregador Doméstico – 0,8%"
                If codigoReceita = "164629" Then Return "13° Sal - GILRAT Empregador Doméstico – 0,8%"
                If codigoReceita = "117001" Then Return "Salário-Educação – 2,5%"
                If codigoReceita = "117021" Then Return "13° Sal - Salário-Educação – 2,5%"
                If codigoReceita = "117601" Then Return "INCRA – 0,2%"
                If codigoReceita = "117621" Then Return "13° Sal - INCRA – 0,2%"
                If codigoReceita = "117602" Then Return "INCRA (Adic. FPAS 531/795/825) – 2,7%"
                If codigoReceita = "117622" Then Return "13° Sal - INCRA (Adic. FPAS 531/795/825) – 2,7%"
                If codigoReceita = "118101" Then Return "SENAI – 1,0%"
                If codigoReceita = "118121" Then Return "13° Sal - SENAI – 1,0%"
                If codigoReceita = "118401" Then Return "SESI – 1,5%"
                If codigoReceita = "118421" Then Return "13° Sal - SESI – 1,5%"
                If codigoReceita = "119101" Then Return "SENAC – 1,0%"
                If codigoReceita = "119121" Then Return "13° Sal - SENAC – 1,0%"
                If codigoReceita = "119601" Then Return "SESC – 1,5%"
                If codigoReceita = "119621" Then Return "13° Sal - SESC – 1,5%"
                If codigoReceita = "120001" Then Return "SEBRAE – 0,6%"
                If codigoReceita = "120021" Then Return "13° Sal - SEBRAE – 0,6%"
                If codigoReceita = "120002" Then Return "SEBRAE (FPAS 566/574/647) – 0,3%"
                If codigoReceita = "120022" Then Return "13° Sal - SEBRAE (FPAS 566/574/647) – 0,3%"
                If codigoReceita = "120501" Then Return "FDEPM – 2,5%"
                If codigoReceita = "120521" Then Return "13° Sal - FDEPM – 2,5%"
                If codigoReceita = "120901" Then Return "Fundo Aeroviário – 2,5%"
                If codigoReceita = "120921" Then Return "13° Sal - Fundo Aeroviário – 2,5%"
                If codigoReceita = "121303" Then Return "SENAR PJ/Agroind.(s/FPG FPAS 787/795) – 2,5% "
                If codigoReceita = "121323" Then Return "13° Sal - SENAR PJ/Agroind.(s/FPG FPAS 787/795) – 2,5%"
                If codigoReceita = "121801" Then Return "SEST (a cargo empresa – FPAS 612) – 1,5%"
                If codigoReceita = "121821" Then Return "13° Sal - SEST (a cargo empresa – FPAS 612) – 1,5%"
                If codigoReceita = "122101" Then Return "SENAT (a cargo empresa – FPAS 612) – 1,0%"
                If codigoReceita = "122121" Then Return "13° Sal - SENAT (a cargo empresa – FPAS 612) – 1,0%"
                If codigoReceita = "122501" Then Return "SESCOOP – 2,5% "
                If codigoReceita = "122521" Then Return "13° Sal - SESCOOP – 2,5% "
                If codigoReceita = "165401" Then Return "Comercialização Produção Rural Prod Rural PF – 1,2%"
                If codigoReceita = "164701" Then Return "GILRAT - Segurado Especial – 0,1%"
                If codigoReceita = "165301" Then Return "GILRAT - Produtor Rural PF – 0,1%"
                If codigoReceita = "121301" Then Return "SENAR – Comercialização da Produção Rural – Segurado Especial – 0,2%"
                If codigoReceita = "121305" Then Return "SENAR – Comercialização da Produção Rural – Produtor Rural Pessoa Física – 0,2%"
                If codigoReceita = "109921" Then Return " CP descontada do contribuinte individual, alíquota de 11% - 13º salário"
                If codigoReceita = "113824" Then Return " CP PATRONAL - CONTRIBUINTES INDIVIDUAIS 13 SAL"
                ' Reached for a non-empty code that equals none of the 80 entries. Example:
                ' "108206" falls through to here.
                Return ""
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
