' Turns the XML text held in a LogXml entry into an S5001Mapping with nested child lists by
' loading it into a DataSet and walking the tables that schema inference builds. FiltraDados first
' fills header fields from the log and the Evento, calling BuscaCPF and BuscaNomeTrabalhador for
' database lookups. It then reads the single-valued groups and builds the child lists. Nested
' groups are tied to their parent through the integer "<parent>_id" columns that DataSet inference
' adds, so each level keeps only the child rows whose id matches its parent's. All three methods
' catch every exception, show it in a message box and return Nothing, so callers must expect
' Nothing.
Imports System.Data.SqlClient
Imports System.Xml
Imports Dapper
Imports System.Text.RegularExpressions

Partial Public Class S5001Business

    ''' <summary>
    ''' Returns a filled S5001Mapping, or Nothing when any of these throws: parsing, a lookup, a
    ''' required table or column that is missing, or a value conversion. A partly built object is
    ''' discarded in that case. Fields whose element may be absent are guarded, so an empty or
    ''' DBNull value becomes Nothing instead of failing its conversion.
    ''' </summary>
    Public Function FiltraDados(log As LogXml, evento As Evento) As S5001Mapping
        Try


            ' ReadXml is given no schema and infers one: each complex or repeating element becomes
            ' a table named after the element, and its simple children become string columns.
            ' Nested elements get a shared "<parent>_id" column in both tables, and every filter
            ' below relies on it. Malformed XML throws here and ends in the Catch.
            Dim xDoc As XDocument = XDocument.Parse(log.xml_retorno)
            Dim xmlDoc As New XmlDocument
            Dim ds As New DataSet
            ds.ReadXml(xDoc.CreateReader)
            Dim S5001 As New S5001Mapping

            ' IdESocial starts as log.id and is replaced further down by the id read from
            ' evtBasesTrab, but only when that table has a row.
            S5001.IdESocial = log.id
            S5001.versaoEsocial = VersaoEsocial
            S5001.Usuario = log.usuario
            S5001.Maquina = log.maquina
            S5001.dataHora = log.dataHora
            S5001.Protocolo = log.protocolo
            S5001.IDEsocialEvento = evento.Id
            S5001.excluido = False
            S5001.idTipoRetorno = log.IDTipoRetorno
            S5001.IDEvento = evento.Nome
            S5001.IDOperacao = OperacaoEvento.INCLUSAO   'evento de envio
            ' BuscaCPF uses the event name as a table name, so the CPF is read from the table for
            ' this event type, keyed by the event's Id.
            S5001.Cpf = BuscaCPF(S5001.IDEvento, S5001.IDEsocialEvento)
            ' The name is looked up with the CPF found in the database. The cpfTrab value from the
            ' XML replaces Cpf further down, and nome is looked up again with it.
            S5001.nome = BuscaNomeTrabalhador(S5001.Cpf)

            S5001.tpAmb = TipoAmbiente
            S5001.verProc = VersaoAplicativoEsocial

            ' evtBasesTrab, ideEvento, ideEmpregador and ideTrabalhador are used without a Nothing
            ' check, so an XML lacking any of these elements throws and the method returns
            ' Nothing. When a table has several rows the last row wins, and when it has none the
            ' earlier value stays.
            Dim Tabela As DataTable = ds.Tables("evtBasesTrab")
            For Each dr As DataRow In Tabela.Rows
                ' Every child object built below copies S5001.IdESocial after this point, so all
                ' the lists carry this XML id rather than log.id.
                S5001.IdESocial = dr("id").ToString

            Next

            Dim DenTable As DataTable = ds.Tables("ideEvento")
            For Each dr As DataRow In DenTable.Rows
                ' The same nrRecArqBase text fills both receipt fields. indApuracao has no
                ' empty-value guard, so a missing value makes CInt throw.
                S5001.nrRecArqBase = dr("nrRecArqBase").ToString
                S5001.numeroRecibo = dr("nrRecArqBase").ToString
                S5001.indApuracao = CInt(dr("indApuracao"))
                S5001.perApur = dr("perApur").ToString
            Next
            Dim idEmpre As DataTable = ds.Tables("ideEmpregador")
            For Each dr As DataRow In idEmpre.Rows

                ' CInt parses the text, so "1" gives 1. An empty or non-numeric value throws and
                ' ends in the Catch.
                S5001.tpInsc = CInt(dr("tpInsc").ToString)
                S5001.nrInsc = dr("nrInsc").ToString

            Next
            Dim TagTrab As DataTable = ds.Tables("ideTrabalhador")
            For Each dr As DataRow In TagTrab.Rows
                S5001.Cpf = dr("cpfTrab").ToString
            Next
            ' When ideTrabalhador has no row, Cpf still holds the value from BuscaCPF, and this
            ' call repeats the earlier lookup with the same CPF.
            S5001.nome = BuscaNomeTrabalhador(S5001.Cpf)
            Dim Tag As DataTable = ds.Tables("sucessaoVinc")

            ' sucessaoVinc is optional, so when the table is missing the successor fields keep
            ' their defaults. In a present row, an absent child element reads as DBNull, and its
            ' ToString is an empty string. That is why each field is tested with IsNullOrEmpty
            ' before it is converted.
            If Not IsNothing(Tag) Then

                For Each dr As DataRow In Tag.Rows
                    If Not String.IsNullOrEmpty(dr("tpInsc").ToString) Then
                        S5001.tpInsc_sucessaoVinc = CInt(dr("tpInsc").ToString)
                    Else
                        S5001.tpInsc_sucessaoVinc = Nothing
                    End If
                    If Not String.IsNullOrEmpty(dr("nrInsc").ToString) Then
                        S5001.nrInsc_sucessaoVinc = dr("nrInsc").ToString
                    Else
                        S5001.nrInsc_sucessaoVinc = Nothing
                    End If

                    ' The Columns.Contains test is needed for elements that may be missing from
                    ' the whole document. Inference creates no column for such an element, and
                    ' indexing a missing column throws instead of returning DBNull. When the
                    ' column is absent, matricAnt keeps whatever value it already had.
                    If dr.Table.Columns.Contains("matricAnt") Then
                        If Not String.IsNullOrEmpty(dr("matricAnt").ToString) Then
                            S5001.matricAnt = CStr(dr("matricAnt")).StringOrNothing
                        Else
                            S5001.matricAnt = Nothing
                        End If
                    End If

                    If Not String.IsNullOrEmpty(dr("dtAdm").ToString) Then
                        ' CDate parses the date text. Text it cannot read throws and ends in the
                        ' Catch.
                        S5001.dtAdm = CDate(dr("dtAdm").ToString)
                    Else
                        S5001.dtAdm = Nothing
                    End If
                Next
            End If
            ' infoInterm, infoComplCont and procJudTrab rows are not filtered by any parent id, so
            ' every row of each of these tables goes into one flat list on the root object. An
            ' absent table gives an empty list, not Nothing.
            Dim infoInterm As New List(Of S5001InfoInterm)
            Dim TagInterm As DataTable = ds.Tables("infoInterm")
            If Not IsNothing(TagInterm) Then

                For Each dr As DataRow In TagInterm.Rows
                    Dim iInterm As New S5001InfoInterm
                    iInterm.IDEsocial = S5001.IdESocial
                    iInterm.IDTrabalhador = S5001.IDTrabalhador

                    If Not String.IsNullOrEmpty(dr("dia").ToString) Then
                        ' The IsNullOrEmpty test above keeps DBNull away from CInt, which would
                        ' throw on it.
                        iInterm.dia = CInt(dr("dia"))
                    Else
                        iInterm.dia = Nothing
                    End If


                    infoInterm.Add(iInterm)
                Next
            End If
            S5001.listainfoInterm = infoInterm
            Dim infoComplCont As New List(Of S5001InfoComplCont)
            Dim TagICompl As DataTable = ds.Tables("infoComplCont")
            If Not IsNothing(TagICompl) Then

                For Each dr As DataRow In TagICompl.Rows
                    Dim iCompl As New S5001InfoComplCont
                    iCompl.IDEsocial = S5001.IdESocial
                    iCompl.IDTrabalhador = S5001.IDTrabalhador

                    If Not String.IsNullOrEmpty(dr("codCBO").ToString) Then
                        iCompl.codCBO = dr("codCBO").ToString
                    Else
                        iCompl.codCBO = Nothing
                    End If

                    ' natAtividade and qtdDiasTrab are optional columns. When a column is absent,
                    ' the field is left untouched rather than set to Nothing.
                    If dr.Table.Columns.Contains("natAtividade") Then
                        If Not String.IsNullOrEmpty(dr("natAtividade").ToString) Then
                            iCompl.natAtividade = CInt(dr("natAtividade").ToString)
                        Else
                            iCompl.natAtividade = Nothing
                        End If
                    End If

                    If dr.Table.Columns.Contains("qtdDiasTrab") Then
                        If Not String.IsNullOrEmpty(dr("qtdDiasTrab").ToString) Then
                            iCompl.qtdDiasTrab = CInt(dr("qtdDiasTrab").ToString)
                        Else
                            iCompl.qtdDiasTrab = Nothing
                        End If
                    End If


                    infoComplCont.Add(iCompl)
                Next
            End If
            S5001.listaInfoComplCont = infoComplCont
            Dim procJudTrab As New List(Of S5001ProcJudTrab)
            Dim TagjudTrab As DataTable = ds.Tables("procJudTrab")
            If Not IsNothing(TagjudTrab) Then

                For Each dr As DataRow In TagjudTrab.Rows
                    Dim proc As New S5001ProcJudTrab
                    proc.IDEsocial = S5001.IdESocial
                    proc.IDTrabalhador = S5001.IDTrabalhador

                    ' Process number and suspension code are kept as text, with no conversion.
                    If Not String.IsNullOrEmpty(dr("nrProcJud").ToString) Then
                        proc.nrProcJud = dr("nrProcJud").ToString
                    Else
                        proc.nrProcJud = Nothing
                    End If

                    If Not String.IsNullOrEmpty(dr("codSusp").ToString) Then
                        proc.codSusp = dr("codSusp").ToString
                    Else
                        proc.codSusp = Nothing
                    End If

                    procJudTrab.Add(proc)
                Next
            End If

            S5001.listaProcJudTrab = procJudTrab

            ' Each infoCpCalc row becomes one entry. Money values go through
            ' ConvertStringToDecimalDataObject only when their text is non-empty; otherwise the
            ' field is set to Nothing.
            Dim infoCpCalc As New List(Of S5001InfoCpCalc)
            Dim TaginfoCpCalc As DataTable = ds.Tables("infoCpCalc")
            If Not IsNothing(TaginfoCpCalc) Then

                For Each dr As DataRow In TaginfoCpCalc.Rows
                    Dim csd As New S5001InfoCpCalc
                    csd.IDEsocial = S5001.IdESocial

                    If Not String.IsNullOrEmpty(dr("tpCR").ToString) Then
                        csd.tpCR = CInt(dr("tpCR").ToString)
                    Else
                        csd.tpCR = Nothing
                    End If
                    If Not String.IsNullOrEmpty(dr("vrCpSeg").ToString) Then
                        csd.vrCpSeg = CStr(dr("vrCpSeg").ToString).ConvertStringToDecimalDataObject
                    Else
                        csd.vrCpSeg = Nothing
                    End If
                    If Not String.IsNullOrEmpty(dr("vrDescSeg").ToString) Then
                        csd.vrDescSeg = CStr(dr("vrDescSeg").ToString).ConvertStringToDecimalDataObject
                    Else
                        csd.vrDescSeg = Nothing
                    End If

                    infoCpCalc.Add(csd)
                Next
            End If

            S5001.listaInfoCpCalc = infoCpCalc

            ' ideEstabLot is the top of the nested part. Under each establishment sit categories
            ' (infoCategIncid). Under each category sit bases (infoBaseCS), third-party values
            ' (calcTerc) and reference periods (infoPerRef), and under each period sit ideADC and
            ' detInfoPerRef rows. Each level rescans the whole child table, so the work grows with
            ' the product of the table sizes.
            Dim ideEstabLot As New List(Of S5001IdeEstabLot)
            Dim TageLotação As DataTable = ds.Tables("ideEstabLot")
            If Not IsNothing(TageLotação) Then
                For Each dr As DataRow In TageLotação.Rows
                    Dim s5001Lotacao As New S5001IdeEstabLot
                    s5001Lotacao.IDEsocial = S5001.IdESocial
                    ' tpInsc and nrInsc here come from the establishment row, separate from the
                    ' employer values read from ideEmpregador above.
                    If Not String.IsNullOrEmpty(dr("tpInsc").ToString) Then
                        s5001Lotacao.tpInsc = CInt(dr("tpInsc"))
                    Else
                        s5001Lotacao.tpInsc = Nothing
                    End If

                    If Not String.IsNullOrEmpty(dr("nrInsc").ToString) Then
                        s5001Lotacao.nrInsc = CStr(dr("nrInsc"))
                    Else
                        s5001Lotacao.nrInsc = Nothing
                    End If


                    If Not String.IsNullOrEmpty(dr("codLotacao").ToString) Then
                        s5001Lotacao.codLotacao = CStr(dr("codLotacao"))
                    Else
                        s5001Lotacao.codLotacao = Nothing
                    End If

                    '     lista de incidências
                    Dim infoCategIncid As New List(Of S5001InfoCategIncid)

                    ' This table is read again for every establishment and its rows are
                    ' matched on the generated "ideEstabLot_id" column, so each establishment
                    ' gets only its own category rows.
                    Dim TagCatIncid As DataTable = ds.Tables("infoCategIncid")
                    If Not IsNothing(TagCatIncid) Then

                        For Each dr1 As DataRow In TagCatIncid.Rows
                            If dr1("ideEstabLot_id").ToString <> dr("ideEstabLot_id").ToString Then Continue For
                            Dim Cat As New S5001InfoCategIncid
                            Cat.IDEsocial = S5001.IdESocial

                            ' matricula is read once per category and then reused. infoBaseCS and
                            ' detInfoPerRef take it from Cat, while infoPerRef reads it again from
                            ' the category row.
                            If dr1.Table.Columns.Contains("matricula") Then
                                If Not String.IsNullOrEmpty(dr1("matricula").ToString) Then
                                    Cat.matricula = dr1("matricula").ToString
                                Else
                                    Cat.matricula = Nothing
                                End If
                            End If

                            If Not String.IsNullOrEmpty(dr1("codCateg").ToString) Then
                                ' codCateg has no column check, so the inferred infoCategIncid
                                ' table must contain that column, or indexing it throws.
                                Cat.codCateg = CInt(dr1("codCateg"))
                            Else
                                Cat.codCateg = Nothing
                            End If

                            If dr1.Table.Columns.Contains("indSimples") Then
                                If Not String.IsNullOrEmpty(dr1("indSimples").ToString) Then
                                    Cat.indSimples = CInt(dr1("indSimples"))
                                Else
                                    Cat.indSimples = Nothing
                                End If
                            End If

                            Dim infoBaseCS As New List(Of S5001InfoBaseCS)

                            Dim TagBaseCS As DataTable = ds.Tables("infoBaseCS")
                            If Not IsNothing(TagBaseCS) Then

                                For Each dr2 As DataRow In TagBaseCS.Rows

                                    ' Base rows belong to a category through the inferred
                                    ' infoCategIncid_id column, compared as text. A category whose
                                    ' infoCategIncid_id is 2 takes only the infoBaseCS rows whose
                                    ' infoCategIncid_id is also 2.
                                    If dr2("infoCategIncid_id").ToString = dr1("infoCategIncid_id").ToString Then
                                        Dim BaseCS As New S5001InfoBaseCS
                                        BaseCS.IDEsocial = S5001.IdESocial.ToString

                                        ' The test checks the category table's columns but copies
                                        ' Cat.matricula. When that column is missing,
                                        ' BaseCS.matricula is left unset.
                                        If dr1.Table.Columns.Contains("matricula") Then
                                            If Not String.IsNullOrEmpty(Cat.matricula) Then
                                                BaseCS.matricula = Cat.matricula.ToString
                                            Else
                                                BaseCS.matricula = Nothing
                                            End If
                                        End If

                                        If Not String.IsNullOrEmpty(dr2("ind13").ToString) Then
                                            BaseCS.ind13 = CInt(dr2("ind13"))
                                        Else
                                            BaseCS.ind13 = Nothing
                                        End If

                                        If Not String.IsNullOrEmpty(dr2("tpValor").ToString) Then
                                            BaseCS.tpValor = CInt(dr2("tpValor"))
                                        Else
                                            BaseCS.tpValor = Nothing
                                        End If

                                        If Not String.IsNullOrEmpty(dr2("valor").ToString) Then
                                            ' valor is converted only when its text is non-empty,
                                            ' so an absent value never reaches the decimal
                                            ' conversion.
                                            BaseCS.valor = CStr(dr2("valor")).ConvertStringToDecimalDataObject()
                                        Else
                                            BaseCS.valor = Nothing
                                        End If


                                        infoBaseCS.Add(BaseCS)
                                    End If

                                Next

                            End If

                            ' When no base row matches, the category still gets an empty list,
                            ' never Nothing.
                            Cat.listaInfoBaseCS = infoBaseCS

                            Dim CalcTerc As New List(Of S5001CalcTerc)

                            Dim TagCalcTerc As DataTable = ds.Tables("calcTerc")
                            If Not IsNothing(TagCalcTerc) Then

                                ' Third-party rows are matched on "infoCategIncid_id" here, so
                                ' each category receives only its own calcTerc rows.
                                For Each dr2 As DataRow In TagCalcTerc.Rows
                                    If dr2("infoCategIncid_id").ToString <> dr1("infoCategIncid_id").ToString Then Continue For
                                    Dim CalcT As New S5001CalcTerc
                                    CalcT.IDEsocial = S5001.IdESocial

                                    ' tpCR, vrCsSegTerc and vrDescTerc have no column checks, so
                                    ' any calcTerc table present must have all three columns.
                                    If Not String.IsNullOrEmpty(dr2("tpCR").ToString) Then
                                        CalcT.tpCR = CInt(dr2("tpCR"))
                                    Else
                                        CalcT.tpCR = Nothing
                                    End If
                                    If Not String.IsNullOrEmpty(dr2("vrCsSegTerc").ToString) Then
                                        CalcT.vrCsSegTerc = CStr(dr2("vrCsSegTerc")).ConvertStringToDecimalDataObject
                                    Else
                                        CalcT.vrCsSegTerc = Nothing
                                    End If
                                    If Not String.IsNullOrEmpty(dr2("vrDescTerc").ToString) Then
                                        CalcT.vrDescTerc = CStr(dr2("vrDescTerc")).ConvertStringToDecimalDataObject
                                    Else
                                        CalcT.vrDescTerc = Nothing
                                    End If

                                    CalcTerc.Add(CalcT)

                                Next

                            End If

                            Cat.listaCalcTerc = CalcTerc

                            Dim infoPerRef As New List(Of S5001InfoPerRef)
                            Dim TagInfoPerRef As DataTable = ds.Tables("infoPerRef")

                            If Not IsNothing(TagInfoPerRef) Then

                                For Each dr2 As DataRow In TagInfoPerRef.Rows

                                    If dr2("infoCategIncid_id").ToString = dr1("infoCategIncid_id").ToString Then
                                        Dim PerRef As New S5001InfoPerRef
                                        PerRef.IDEsocial = S5001.IdESocial

                                        ' perRef is kept as the text from the XML, with no date
                                        ' conversion.
                                        If Not String.IsNullOrEmpty(dr2("perRef").ToString) Then
                                            PerRef.perRef = dr2("perRef").ToString
                                        Else
                                            PerRef.perRef = Nothing
                                        End If

                                        If dr1.Table.Columns.Contains("matricula") Then
                                            If Not String.IsNullOrEmpty(dr1("matricula").ToString) Then
                                                PerRef.matricula = dr1("matricula").ToString
                                            Else
                                                PerRef.matricula = Nothing
                                            End If
                                        End If

                                        Dim ListaAdc As New List(Of S5001IdeADC)
                                        Dim TagIdeADC As DataTable = ds.Tables("ideADC")
                                        If Not IsNothing(TagIdeADC) Then

                                            ' ideADC rows are matched on "infoPerRef_id", so each
                                            ' reference period receives only its own agreement rows.
                                            For Each dr3 As DataRow In TagIdeADC.Rows
                                                If dr3("infoPerRef_id").ToString <> dr2("infoPerRef_id").ToString Then Continue For
                                                Dim Adc As New S5001IdeADC
                                                Adc.IDEsocial = S5001.IdESocial

                                                ' dtAcConv is optional. CDate is applied to the cell
                                                ' value directly; the empty test before it keeps
                                                ' DBNull out.
                                                If dr3.Table.Columns.Contains("dtAcConv") Then
                                                    If Not String.IsNullOrEmpty(dr3("dtAcConv").ToString) Then
                                                        Adc.dtAcConv = CDate(dr3("dtAcConv"))
                                                    Else
                                                        Adc.dtAcConv = Nothing
                                                    End If
                                                End If

                                                If Not String.IsNullOrEmpty(dr3("tpAcConv").ToString) Then
                                                    Adc.tpAcConv = dr3("tpAcConv").ToString
                                                Else
                                                    Adc.tpAcConv = Nothing
                                                End If
                                                If Not String.IsNullOrEmpty(dr3("dsc").ToString) Then
                                                    Adc.dsc = dr3("dsc").ToString
                                                Else
                                                    Adc.dsc = Nothing
                                                End If
                                                ' remunSuc is optional and kept as text. When its
                                                ' column is absent, the field keeps its default.
                                                If dr3.Table.Columns.Contains("remunSuc") Then
                                                    If Not String.IsNullOrEmpty(dr3("remunSuc").ToString) Then
                                                        Adc.remunSuc = CStr(dr3("remunSuc"))
                                                    Else
                                                        Adc.remunSuc = Nothing
                                                    End If
                                                End If

                                                ListaAdc.Add(Adc)
                                            Next

                                        End If

                                        ' The ideADC list is attached even when it is empty, so
                                        ' listaIdeADC is never Nothing for a built period.
                                        PerRef.listaIdeADC = ListaAdc

                                        Dim listaDetInfoPerRef As New List(Of S5001DetInfoPerRef)
                                        Dim TagDetInfoPerRef As DataTable = ds.Tables("detInfoPerRef")


                                        ' This loop requires the detInfoPerRef table. If an
                                        ' infoPerRef exists but the document has no detInfoPerRef
                                        ' element, the table is Nothing, the loop throws, and the
                                        ' method returns Nothing.
                                        For Each dr3 As DataRow In TagDetInfoPerRef.Rows

                                            ' Detail rows match the period on infoPerRef_id, so a
                                            ' period with infoPerRef_id 0 collects only the detail
                                            ' rows whose infoPerRef_id is 0.
                                            If dr3("infoPerRef_id").ToString = dr2("infoPerRef_id").ToString Then
                                                Dim detPerRef As New S5001DetInfoPerRef
                                                detPerRef.IDEsocial = S5001.IdESocial
                                                ' The detail takes matricula from Cat without a
                                                ' column check, so it is whatever the category got,
                                                ' possibly its default.
                                                detPerRef.matricula = Cat.matricula
                                                If Not String.IsNullOrEmpty(dr3("ind13").ToString) Then
                                                    detPerRef.ind13 = CInt(dr3("ind13"))
                                                Else
                                                    detPerRef.ind13 = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(dr3("tpVrPerRef").ToString) Then
                                                    detPerRef.tpVrPerRef = CInt(dr3("tpVrPerRef"))
                                                Else
                                                    detPerRef.tpVrPerRef = Nothing
                                                End If

                                                If Not String.IsNullOrEmpty(dr3("vrPerRef").ToString) Then
                                                    ' vrPerRef goes through the same guarded decimal
                                                    ' conversion as the other money fields.
                                                    detPerRef.vrPerRef = CStr(dr3("vrPerRef")).ConvertStringToDecimalDataObject
                                                Else
                                                    detPerRef.vrPerRef = Nothing
                                                End If

                                                listaDetInfoPerRef.Add(detPerRef)

                                            End If

                                        Next

                                        PerRef.listaDetInfoPerRef = listaDetInfoPerRef
                                        ' A period is added only after both of its child lists
                                        ' have been attached.
                                        infoPerRef.Add(PerRef)
                                    End If

                                Next

                            End If

                            Cat.listaInfoPerRef = infoPerRef

                            ' Each category is added only after its base, third-party and period
                            ' lists have been attached.
                            infoCategIncid.Add(Cat)
                        Next

                    End If


                    ' An establishment whose id matches no category row still gets an empty
                    ' category list.
                    s5001Lotacao.listaInfoCategIncid = infoCategIncid

                    ideEstabLot.Add(s5001Lotacao)
                Next
            End If
            ' The establishment list is assigned last, so the returned object holds the whole tree
            ' or, on any failure, the method returns Nothing instead.
            S5001.listaIdeEstabLot = ideEstabLot


            'carrega o evento
            Return S5001
        Catch ex As Exception
            ' The full exception text is shown in a modal message box, which blocks until the user
            ' dismisses it. Nothing is then returned, so the caller cannot tell which step failed.
            Dim s As String = ex.ToString
            MsgBox(s)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the cpf of the row whose idesocial equals IDEsocial, read from the table named by
    ''' Evento. A table name cannot be a SQL parameter, so it is concatenated into the query. The
    ''' regex first limits it to letters, digits, underscore and dot: "T2200" passes, while "T-2200"
    ''' or an empty name returns Nothing without querying. IDEsocial is passed as a Dapper
    ''' parameter.
    ''' </summary>
    Public Function BuscaCPF(Evento As String, IDEsocial As String) As String
        Try

            If String.IsNullOrEmpty(Evento) OrElse Not Regex.IsMatch(Evento, "^[A-Za-z0-9_.]+$") Then
                Return Nothing
            End If

            ' The Using block disposes the connection when the query finishes or throws. This
            ' lookup uses the bancoESocial connection, whereas the name lookup uses banco.
            Using cn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "Select cpf from " & Evento & " where idesocial = @idEsocial"

                ' SingleOrDefault gives Nothing for zero rows and throws for more than one; the
                ' Catch turns that throw into a message box and Nothing.
                Dim cpf As String = cn.Query(Of String)(sql, New With {.idEsocial = IDEsocial}).SingleOrDefault


                Return cpf
            End Using
        Catch ex As Exception
            Dim s As String = ex.ToString
            MsgBox(s)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the worker's name by CPF, first in afpai09 and then in afpai09A. FirstOrDefault
    ''' takes the first row when several match. A Nothing cpf is sent as a NULL parameter, and cpf =
    ''' NULL matches no row in SQL, so the result is then Nothing.
    ''' </summary>
    Public Function BuscaNomeTrabalhador(cpf As String) As String

        Try
            Using cn As SqlConnection = New Connection().banco


                Dim sql As String = "select nome from afpai09 where cpf = @cpf"

                Dim nome As String = cn.Query(Of String)(sql, New With {.cpf = cpf}).FirstOrDefault
                ' The second table is tried both when no row was found and when nome is empty, so
                ' an empty name in afpai09 does not hide a non-empty one in afpai09A. If both
                ' tables fail, the result is Nothing or an empty string.
                If String.IsNullOrEmpty(nome) Then
                    sql = "select nome from afpai09A where cpf = @cpf"

                    nome = cn.Query(Of String)(sql, New With {.cpf = cpf}).FirstOrDefault
                End If

                Return nome
            End Using
        Catch ex As Exception
            Dim s As String = ex.ToString
            MsgBox(s)
            Return Nothing
        End Try
    End Function

End Class
