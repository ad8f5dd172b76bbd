' Turns a returned S5001 XML message into an S5001Mapping object tree and stores it.
' DeserializeXML calls GetElement twice to cut the document down to the evento element and then to
' the eSocial element inside it. It loads that fragment into a DataSet and walks the inferred
' tables from the top level down through nested child lists, linking child rows to their parents
' by the generated key columns. Every child object receives the event id read from evtBasesTrab,
' so that value is set before any nested table is walked. The finished mapping goes to Insert
' before being returned, and any failure along the way is shown in a message box and yields
' Nothing.
Imports Dapper
Imports System.Xml.Linq

Partial Public Class S5001Business


    ''' <summary>
    ''' Maps one returned S5001 XML into an S5001Mapping with its nested lists and saves it through
    ''' Insert. The function returns the mapping, or Nothing when an exception occurs. Any exception, including
    ''' one from Insert, is shown with MsgBox and not rethrown.
    ''' </summary>
    Public Function DeserializeXML(Xml As String) As S5001Mapping


        ' Everything below, including Insert, runs inside this block. On any exception the Catch
        ' shows the message and the function ends without reaching a Return, so the caller
        ' receives Nothing.
        Try

            ' GetElement returns the first element named evento in document order, whatever its
            ' namespace. If there is none it returns Nothing, the ToString call below throws, and
            ' control ends in the Catch.
            Dim xmlDoc As XDocument = XDocument.Parse(Xml)
            Dim eveElement As XElement = GetElement(xmlDoc, "evento")
            ' Serialising and reparsing makes evento the root of a new document, so the following
            ' search for eSocial only looks inside this event.
            Dim eveXml As String = eveElement.ToString()

            Dim xmlMap As XDocument = XDocument.Parse(eveXml)
            Dim headerElement As XElement = GetElement(xmlMap, "eSocial")
            Dim headerXml As String = headerElement.ToString()

            ' A third document rooted at eSocial means the DataSet below sees only that subtree.
            Dim doc As XDocument = XDocument.Parse(headerXml)

            ' ReadXml infers one table per repeating or complex element, named by its local name.
            ' It adds integer key columns named after the parent table to parent and child tables,
            ' and the loops below compare those columns to rebuild the nesting.
            Dim ds As New DataSet
            ds.ReadXml(doc.CreateReader())

            Dim _Mapping As New S5001Mapping

            ' These two values say who and where the import ran; they come from this instance and
            ' the process environment, not from the XML.
            _Mapping.Usuario = UsuarioBanco
            _Mapping.Maquina = Environment.MachineName

            ' The event id comes from the id attribute of evtBasesTrab; with several rows only the
            ' last one would remain. evtBasesTrab, ideEvento and ideTrabalhador are read without a
            ' Nothing check, so each must be present or the loop throws into the Catch.
            Dim dtProd As DataTable = ds.Tables("evtBasesTrab")

            For Each dr As DataRow In dtProd.Rows
                Dim id As String = dr("id").ToString
                _Mapping.IdESocial = id
            Next
            ' ideEvento supplies the receipt number, calculation indicator and period; as above,
            ' only the last row's values survive the loop.
            Dim dtIdEvento As DataTable = ds.Tables("ideEvento")
            For Each dr As DataRow In dtIdEvento.Rows
                _Mapping.numeroRecibo = dr("nrRecArqBase").ToString
                _Mapping.indApuracao = dr("indApuracao").ToString
                Dim perApur As String = dr("perApur").ToString
                _Mapping.perApur = perApur
            Next

            ' The worker CPF is taken from ideTrabalhador the same way, last row winning.
            Dim dtideTrab As DataTable = ds.Tables("ideTrabalhador")
            For Each dr As DataRow In dtideTrab.Rows
                Dim cpfTrab As String = dr("cpfTrab").ToString
                _Mapping.Cpf = cpfTrab
            Next
            Dim listaIdeEstabLot As New List(Of S5001IdeEstabLot)

            ' Each ideEstabLot row becomes one S5001IdeEstabLot; when the table is absent the list
            ' simply stays empty and is still assigned below.
            Dim dtIdeEstabLot As DataTable = ds.Tables("ideEstabLot")
            If Not IsNothing(dtIdeEstabLot) Then
                For Each dr As DataRow In dtIdeEstabLot.Rows
                    Dim ideEstabLot As New S5001IdeEstabLot
                    ideEstabLot.IDEsocial = _Mapping.IdESocial
                    ' A DBNull cell converts to an empty string, so this pattern turns absent or
                    ' empty values into Nothing, while present values are assigned as Object and
                    ' converted implicitly to the property type. The column itself must exist in
                    ' the inferred schema, or indexing it by name throws.
                    If Not String.IsNullOrEmpty(dr("tpInsc").ToString) Then
                        ideEstabLot.tpInsc = dr("tpInsc")
                    Else
                        ideEstabLot.tpInsc = Nothing
                    End If
                    If Not String.IsNullOrEmpty(dr("nrInsc").ToString) Then
                        ideEstabLot.nrInsc = dr("nrInsc")
                    Else
                        ideEstabLot.nrInsc = Nothing
                    End If
                    If Not String.IsNullOrEmpty(dr("codLotacao").ToString) Then
                        ideEstabLot.codLotacao = dr("codLotacao")
                    Else
                        ideEstabLot.codLotacao = Nothing
                    End If
                    Dim listaInfoCategIncid As New List(Of S5001InfoCategIncid)
                    ' infoCategIncid holds the rows for all establishments, so the whole table is
                    ' scanned for each parent and filtered by key. Every nested table below is
                    ' handled the same way, so the work grows with the product of the table sizes.
                    Dim dtInfoCategIncid As DataTable = ds.Tables("infoCategIncid")
                    If Not IsNothing(dtInfoCategIncid) Then
                        For Each drIci As DataRow In dtInfoCategIncid.Rows
                            ' Example: with ideEstabLot rows keyed 0 and 1, an infoCategIncid row
                            ' whose ideEstabLot_id is 1 is attached only to the second
                            ' establishment.
                            If drIci("ideEstabLot_id").ToString <> dr("ideEstabLot_id").ToString Then Continue For
                            Dim infoCategIncid As New S5001InfoCategIncid
                            infoCategIncid.IDEsocial = _Mapping.IdESocial
                            ' An inferred column exists only if at least one element in the
                            ' document carried it, so optional fields such as matricula are
                            ' checked with Columns.Contains. When the column is missing, the
                            ' property keeps its default.
                            If drIci.Table.Columns.Contains("matricula") Then
                                If Not String.IsNullOrEmpty(drIci("matricula").ToString) Then
                                    infoCategIncid.matricula = drIci("matricula").ToString
                                Else
                                    infoCategIncid.matricula = Nothing
                                End If
                            End If
                            If Not String.IsNullOrEmpty(drIci("codCateg").ToString) Then
                                infoCategIncid.codCateg = drIci("codCateg")
                            Else
                                infoCategIncid.codCateg = Nothing
                            End If
                            If drIci.Table.Columns.Contains("indSimples") Then
                                If Not String.IsNullOrEmpty(drIci("indSimples").ToString) Then
                                    infoCategIncid.indSimples = drIci("indSimples")
                                Else
                                    infoCategIncid.indSimples = Nothing
                                End If
                            End If
                            Dim listaInfoBaseCS As New List(Of S5001InfoBaseCS)
                            Dim dtInfoBaseCS As DataTable = ds.Tables("infoBaseCS")
                            If Not IsNothing(dtInfoBaseCS) Then
                                For Each drInfoBaseCS As DataRow In dtInfoBaseCS.Rows
                                    ' infoBaseCS rows belong to the category whose
                                    ' infoCategIncid_id matches. Their matricula is copied from
                                    ' the already-read category value, not from a column of their
                                    ' own.
                                    If drInfoBaseCS("infoCategIncid_id").ToString = drIci("infoCategIncid_id").ToString Then
                                        Dim infoBaseCS As New S5001InfoBaseCS
                                        infoBaseCS.IDEsocial = _Mapping.IdESocial.ToString
                                        If drIci.Table.Columns.Contains("matricula") Then
                                            If Not String.IsNullOrEmpty(infoCategIncid.matricula) Then
                                                infoBaseCS.matricula = infoCategIncid.matricula.ToString
                                            Else
                                                infoBaseCS.matricula = Nothing
                                            End If
                                        End If
                                        If Not String.IsNullOrEmpty(drInfoBaseCS("ind13").ToString) Then
                                            infoBaseCS.ind13 = drInfoBaseCS("ind13")
                                        Else
                                            infoBaseCS.ind13 = Nothing
                                        End If
                                        If Not String.IsNullOrEmpty(drInfoBaseCS("tpValor").ToString) Then
                                            infoBaseCS.tpValor = drInfoBaseCS("tpValor")
                                        Else
                                            infoBaseCS.tpValor = Nothing
                                        End If
                                        If Not String.IsNullOrEmpty(drInfoBaseCS("valor").ToString) Then
                                            ' A monetary value goes through
                                            ' ConvertStringToDecimalDataObject only when its text
                                            ' is non-empty; an empty value stays Nothing.
                                            infoBaseCS.valor = ConvertStringToDecimalDataObject(drInfoBaseCS("valor"))
                                        Else
                                            infoBaseCS.valor = Nothing
                                        End If
                                        listaInfoBaseCS.Add(infoBaseCS)
                                    End If
                                Next
                            End If
                            infoCategIncid.listaInfoBaseCS = listaInfoBaseCS
                            Dim listaCalcTerc As New List(Of S5001CalcTerc)
                            Dim dtCalcTerc As DataTable = ds.Tables("calcTerc")
                            If Not IsNothing(dtCalcTerc) Then
                                For Each drCalcTerc As DataRow In dtCalcTerc.Rows
                                    ' calcTerc rows are filtered by the same category key as
                                    ' infoBaseCS.
                                    If drCalcTerc("infoCategIncid_id").ToString <> drIci("infoCategIncid_id").ToString Then Continue For
                                    Dim calcTerc As New S5001CalcTerc
                                    calcTerc.IDEsocial = _Mapping.IdESocial
                                    If Not String.IsNullOrEmpty(drCalcTerc("tpCR").ToString) Then
                                        calcTerc.tpCR = drCalcTerc("tpCR")
                                    Else
                                        calcTerc.tpCR = Nothing
                                    End If
                                    If Not String.IsNullOrEmpty(drCalcTerc("vrCsSegTerc").ToString) Then
                                        calcTerc.vrCsSegTerc = ConvertStringToDecimalDataObject(drCalcTerc("vrCsSegTerc"))
                                    Else
                                        calcTerc.vrCsSegTerc = Nothing
                                    End If
                                    If Not String.IsNullOrEmpty(drCalcTerc("vrDescTerc").ToString) Then
                                        calcTerc.vrDescTerc = ConvertStringToDecimalDataObject(drCalcTerc("vrDescTerc"))
                                    Else
                                        calcTerc.vrDescTerc = Nothing
                                    End If
                                    listaCalcTerc.Add(calcTerc)

                                Next
                            End If
                            infoCategIncid.listaCalcTerc = listaCalcTerc
                            Dim listaInfoPerRef As New List(Of S5001InfoPerRef)
                            ' infoPerRef rows are also children of the category, and each one then
                            ' owns its own ideADC and detInfoPerRef lists, matched by
                            ' infoPerRef_id.
                            Dim dtinfoPerRef As DataTable = ds.Tables("infoPerRef")
                            If Not IsNothing(dtinfoPerRef) Then
                                For Each drInfoPerRef As DataRow In dtinfoPerRef.Rows
                                    If drInfoPerRef("infoCategIncid_id").ToString = drIci("infoCategIncid_id").ToString Then
                                        Dim infoPerRef As New S5001InfoPerRef
                                        infoPerRef.IDEsocial = _Mapping.IdESocial
                                        If Not String.IsNullOrEmpty(drInfoPerRef("perRef").ToString) Then
                                            infoPerRef.perRef = drInfoPerRef("perRef").ToString
                                        Else
                                            infoPerRef.perRef = Nothing
                                        End If

                                        ' Here matricula is reread from the category row rather
                                        ' than copied from infoCategIncid; both routes give the
                                        ' same value or Nothing.
                                        If drIci.Table.Columns.Contains("matricula") Then
                                            If Not String.IsNullOrEmpty(drIci("matricula").ToString) Then
                                                infoPerRef.matricula = drIci("matricula").ToString
                                            Else
                                                infoPerRef.matricula = Nothing
                                            End If
                                        End If

                                        Dim listaIdeADC As New List(Of S5001IdeADC)
                                        Dim dtIdeADC As DataTable = ds.Tables("ideADC")
                                        If Not IsNothing(dtIdeADC) Then
                                            For Each drIdeADC As DataRow In dtIdeADC.Rows
                                                ' Only ideADC rows under the current infoPerRef are
                                                ' kept.
                                                If drIdeADC("infoPerRef_id").ToString <> drInfoPerRef("infoPerRef_id").ToString Then Continue For
                                                Dim ideADC As New S5001IdeADC
                                                ideADC.IDEsocial = _Mapping.IdESocial
                                                ' dtAcConv and remunSuc are optional columns. CDate
                                                ' converts the text to a date, and a value it cannot
                                                ' convert throws, ending the whole import in the
                                                ' Catch.
                                                If drIdeADC.Table.Columns.Contains("dtAcConv") Then
                                                    If Not String.IsNullOrEmpty(drIdeADC("dtAcConv").ToString) Then
                                                        ideADC.dtAcConv = CDate(drIdeADC("dtAcConv"))
                                                    Else
                                                        ideADC.dtAcConv = Nothing
                                                    End If
                                                End If
                                                If Not String.IsNullOrEmpty(drIdeADC("tpAcConv").ToString) Then
                                                    ideADC.tpAcConv = drIdeADC("tpAcConv").ToString
                                                Else
                                                    ideADC.tpAcConv = Nothing
                                                End If
                                                If Not String.IsNullOrEmpty(drIdeADC("dsc").ToString) Then
                                                    ideADC.dsc = drIdeADC("dsc").ToString
                                                Else
                                                    ideADC.dsc = Nothing
                                                End If
                                                If drIdeADC.Table.Columns.Contains("remunSuc") Then
                                                    If Not String.IsNullOrEmpty(drIdeADC("remunSuc").ToString) Then
                                                        ideADC.remunSuc = drIdeADC("remunSuc")
                                                    Else
                                                        ideADC.remunSuc = Nothing
                                                    End If
                                                End If

                                                listaIdeADC.Add(ideADC)

                                            Next
                                        End If
                                        infoPerRef.listaIdeADC = listaIdeADC
                                        Dim listaDetInfoPerRef As New List(Of S5001DetInfoPerRef)
                                        ' detInfoPerRef is read without a Nothing check. It must
                                        ' therefore exist whenever any infoPerRef row is matched,
                                        ' or this loop throws into the Catch.
                                        Dim dtDetInfoPerRef As DataTable = ds.Tables("detInfoPerRef")
                                        For Each drDetInfoPerRef As DataRow In dtDetInfoPerRef.Rows
                                            If drDetInfoPerRef("infoPerRef_id").ToString = drInfoPerRef("infoPerRef_id").ToString Then
                                                Dim detInfoPerRef As New S5001DetInfoPerRef
                                                detInfoPerRef.IDEsocial = _Mapping.IdESocial
                                                ' matricula is copied from the category without a
                                                ' Columns.Contains check; when that column was
                                                ' absent, the category still holds its default
                                                ' value.
                                                detInfoPerRef.matricula = infoCategIncid.matricula
                                                If Not String.IsNullOrEmpty(drDetInfoPerRef("ind13").ToString) Then
                                                    detInfoPerRef.ind13 = drDetInfoPerRef("ind13")
                                                Else
                                                    detInfoPerRef.ind13 = Nothing
                                                End If
                                                If Not String.IsNullOrEmpty(drDetInfoPerRef("tpVrPerRef").ToString) Then
                                                    detInfoPerRef.tpVrPerRef = drDetInfoPerRef("tpVrPerRef")
                                                Else
                                                    detInfoPerRef.tpVrPerRef = Nothing
                                                End If
                                                If Not String.IsNullOrEmpty(drDetInfoPerRef("vrPerRef").ToString) Then
                                                    detInfoPerRef.vrPerRef = ConvertStringToDecimalDataObject(drDetInfoPerRef("vrPerRef"))
                                                Else
                                                    detInfoPerRef.vrPerRef = Nothing
                                                End If

                                                listaDetInfoPerRef.Add(detInfoPerRef)
                                            End If
                                        Next
                                        infoPerRef.listaDetInfoPerRef = listaDetInfoPerRef

                                        listaInfoPerRef.Add(infoPerRef)
                                    End If
                                Next
                            End If
                            infoCategIncid.listaInfoPerRef = listaInfoPerRef

                            listaInfoCategIncid.Add(infoCategIncid)
                        Next
                    End If
                    ideEstabLot.listaInfoCategIncid = listaInfoCategIncid
                    listaIdeEstabLot.Add(ideEstabLot)
                Next
            End If
            ' infoCpCalc rows are not filtered by any key: every row in the table goes into one
            ' top-level list.
            _Mapping.listaIdeEstabLot = listaIdeEstabLot
            Dim listaInfoCpCalc As New List(Of S5001InfoCpCalc)
            Dim dtInfoCpCalc As DataTable = ds.Tables("infoCpCalc")
            If Not IsNothing(dtInfoCpCalc) Then
                For Each dr As DataRow In dtInfoCpCalc.Rows
                    Dim infoCp As New S5001InfoCpCalc
                    infoCp.IDEsocial = _Mapping.IdESocial
                    If Not String.IsNullOrEmpty(dr("tpCR").ToString) Then
                        infoCp.tpCR = dr("tpCR").ToString
                    Else
                        infoCp.tpCR = Nothing
                    End If
                    If Not String.IsNullOrEmpty(dr("vrCpSeg").ToString) Then
                        ' Here the converter is called in extension form on the cell's string
                        ' text, after the same empty check as the other decimal fields.
                        infoCp.vrCpSeg = dr("vrCpSeg").ToString.ConvertStringToDecimalDataObject
                    Else
                        infoCp.vrCpSeg = Nothing
                    End If
                    If Not String.IsNullOrEmpty(dr("vrDescSeg").ToString) Then
                        infoCp.vrDescSeg = dr("vrDescSeg").ToString.ConvertStringToDecimalDataObject
                    Else
                        infoCp.vrDescSeg = Nothing
                    End If
                    listaInfoCpCalc.Add(infoCp)
                Next
            End If
            _Mapping.listaInfoCpCalc = listaInfoCpCalc
            ' Insert runs before the mapping is returned. If it throws, the Catch handles the
            ' error and the caller gets Nothing even though the object tree was fully built.
            Insert(_Mapping)
            Return _Mapping
        Catch ex As Exception
            ' The full exception text, stack trace included, is shown to the user and not
            ' rethrown, so a caller only sees a Nothing result.
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Searches the whole document depth-first in document order and returns the first element
    ''' whose local name equals elementName exactly, comparing case but ignoring namespace, or
    ''' Nothing when none matches. Example: for a root retorno containing evento, asking for evento
    ''' returns that inner element even if it has a namespace.
    ''' </summary>
    Public Function GetElement(doc As XDocument, elementName As String) As XElement
        ' DescendantNodes also yields text, comment and processing-instruction nodes, so each node
        ' is cast and anything that is not an element is skipped.
        For Each node As XNode In doc.DescendantNodes
            Dim e As XElement = TryCast(node, XElement)

            If Not e Is Nothing _
           AndAlso e.Name.LocalName.Equals(elementName) Then
                Return e
            End If
        Next
        ' Reached only when no element matches; the callers above call ToString on the result
        ' without checking it.
        Return Nothing
    End Function


End Class
