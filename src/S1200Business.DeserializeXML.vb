' Turns an eSocial S-1200 remuneration submission and its receipt, both carried in one XML string,
' into an S1200Mapping and stores it once per event id. DeserializeXML cuts out the eSocial
' element under evento and the one under recibo, and loads each into its own DataSet through
' ReadXml. It reads the receipt status first and the event data after, using PertenceALinha to
' keep child rows with the right parent among the flat per-element tables. GetElement does every
' element lookup, and VerificaRegitroS1200 decides whether the insert and log run.
' BuscaIDTrabalhador and BuscaNomeFolha look up a payroll record by the part of a registration
' number before its first hyphen.
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1200Business
    ''' <summary>
    ''' Expects a document holding an evento element and a recibo element, each with an eSocial
    ''' element inside. Any exception shows its text in a message box and returns Nothing, whether
    ''' it comes from a missing element, a missing table or a missing required column. An event
    ''' without an id also returns Nothing, but silently and without saving.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S1200Mapping
        Try
            'trabalhar o xml dos eventos
            Dim esend = XDocument.Parse(xml)
            ' GetElement matches by local name only and takes the first match in document order,
            ' so namespaces are ignored. If no evento exists it returns Nothing and the ToString
            ' call throws into the Catch.
            Dim evento = GetElement(esend, "evento")
            Dim evtstr = evento.ToString
            Dim doc = XDocument.Parse(evtstr)
            Dim neween = GetElement(doc, "eSocial")
            Dim neweenst = neween.ToString
            ' Re-parsing the element text gives eSocial its own document, so ReadXml below treats
            ' it as the root and builds tables only from the event, not from the surrounding
            ' envelope.
            Dim xdoc2 = XDocument.Parse(neweenst)
            Dim DataS1200 = New DataSet()
            ' ReadXml infers the schema. An element with child elements becomes a table named
            ' after it, nested elements are linked by parent relations, and plain text children
            ' become columns.
            DataS1200.ReadXml(xdoc2.CreateReader())

            'trabalhar o xml de retorno
            Dim recib = GetElement(esend, "recibo")
            Dim reciboS = recib.ToString
            Dim recibodoc = XDocument.Parse(reciboS)
            ' The receipt's eSocial element is searched only inside recibo, so the event's eSocial
            ' cannot be picked up here.
            Dim enveen = GetElement(recibodoc, "eSocial")
            Dim eenvstr = enveen.ToString
            Dim eenvxdoc = XDocument.Parse(eenvstr)
            Dim DataRet As New DataSet
            DataRet.ReadXml(eenvxdoc.CreateReader())

            'salvar no banco de dados
            Dim S1210 = New S1200Mapping

            S1210.Usuario = [Shared].UsuarioBanco
            S1210.Maquina = System.Environment.MachineName


            ' A missing recepcao table makes Tables() return Nothing and the loop throw,
            ' so the whole call returns Nothing. When there are several rows, the last one wins.
            For Each row As DataRow In DataRet.Tables("recepcao").Rows
                Dim txt As String = row("dhRecepcao").ToString()
                ' Text that CDate cannot convert throws and ends the whole call in the Catch.
                S1210.dataHora = CDate(txt)
            Next

            For Each row As DataRow In DataRet.Tables("recepcao").Rows
                Dim txt As String = row("protocoloEnvioLote").ToString()
                S1210.Protocolo = txt
            Next

            ' The recibo table is optional. A return without it leaves numeroRecibo empty, which
            ' selects REJEITADOS below.
            If Not IsNothing(DataRet.Tables("recibo")) Then
                For Each row As DataRow In DataRet.Tables("recibo").Rows
                    Dim txt As String = row("nrRecibo").ToString()
                    S1210.numeroRecibo = txt
                Next
            End If

            ' Only the presence of a receipt number decides the outcome. On success the whole
            ' return eSocial XML is kept as the processing message, while a rejection leaves
            ' mensagemProcessamento unset here.
            If Not String.IsNullOrEmpty(S1210.numeroRecibo) Then
                S1210.idTipoRetorno = TipoRetorno.SUCESSO
                S1210.mensagemProcessamento = eenvstr
            Else
                S1210.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            ' These three values are set the same way for every import, whatever the outcome.
            S1210.excluido = False
            S1210.IDOperacao = OperacaoEvento.INCLUSAO
            S1210.retornoProcessamento = True

            'pegar o id do evento
            Dim evtExcl As DataTable = DataS1200.Tables("evtRemun")
            ' The id comes from the evtRemun element. With several rows the last id is kept.
            If Not IsNothing(evtExcl) Then
                For Each row As DataRow In evtExcl.Rows
                    Dim txt As String = row("id").ToString()
                    S1210.IdESocial = txt 'campo chave do evento
                Next
            End If

            'pegar os dados do ID Evento
            If String.IsNullOrEmpty(S1210.IdESocial) Then
                ' Exit Function leaves the function's return value at its default, so the caller
                ' gets Nothing and nothing is saved.
                Exit Function
            End If

            ' ideEvento, ideEmpregador and ideTrabalhador are not checked for Nothing, so a
            ' missing one throws at Rows and the Catch returns Nothing.
            Dim indEvento As DataTable = DataS1200.Tables("ideEvento")
            For Each row As DataRow In indEvento.Rows
                S1210.indRetif = row("indRetif").ToString()
                S1210.indApuracao = row("indApuracao").ToString()
                S1210.perApur = row("perApur").ToString()
                S1210.tpAmb = row("tpAmb").ToString()
                S1210.procEmi = row("procEmi").ToString()
                S1210.verProc = row("verProc").ToString()
            Next

            'pegar os dados da empresa
            Dim ideEmpregador As DataTable = DataS1200.Tables("ideEmpregador")
            For Each row As DataRow In ideEmpregador.Rows
                S1210.tpInsc = row("tpInsc").ToString()
                S1210.nrInsc = row("nrInsc").ToString()
            Next

            'pegar os dados do trabalhador
            Dim ideTrab As DataTable = DataS1200.Tables("ideTrabalhador")
            For Each row As DataRow In ideTrab.Rows
                S1210.cpf = row("cpfTrab").ToString()
                ' The name found by CPF is only a fallback, because an infoComplem block further
                ' down overwrites nome with nmTrab.
                S1210.nome = BuscaNomeFolhaCpf(S1210.cpf)
            Next

            'pegar os dados complementares do cadastro
            Dim infoMV As DataTable = DataS1200.Tables("infoMV")
            If Not IsNothing(infoMV) Then
                For Each row As DataRow In infoMV.Rows
                    S1210.indMV = row("indMV").ToString()
                    ' A fresh list is built for each infoMV row from every remunOutrEmpr row in
                    ' the document, without a nesting check, and the last infoMV row's list is the
                    ' one kept.
                    Dim remunOutrEmpr As New List(Of S1200RemunOutrEmpr)
                    Dim dataremunOutrEmpr As DataTable = DataS1200.Tables("remunOutrEmpr")
                    If Not IsNothing(dataremunOutrEmpr) Then
                        For Each rowRemunOutr As DataRow In dataremunOutrEmpr.Rows
                            Dim s = New S1200RemunOutrEmpr()
                            ' Each child record copies IdESocial, and here cpf, from the parent
                            ' mapping so that it can be tied back to the event.
                            s.IDEsocial = S1210.IdESocial

                            s.tpInsc = rowRemunOutr("tpInsc").ToString()
                            s.cpf = S1210.cpf
                            s.nrInsc = rowRemunOutr("nrInsc").ToString()
                            s.codCateg = rowRemunOutr("codCateg").ToString()
                            s.vlrRemunOE = ConvertStringToDecimalDataObject(rowRemunOutr("vlrRemunOE").ToString())

                            remunOutrEmpr.Add(s)
                        Next
                    End If
                    S1210.listaRemunOutrEmpr = remunOutrEmpr
                Next
            End If

            Dim infoComplem As DataTable = DataS1200.Tables("infoComplem")
            If Not IsNothing(infoComplem) Then
                For Each row As DataRow In infoComplem.Rows
                    S1210.nome = row("nmTrab").ToString()
                    S1210.nmTrab = row("nmTrab").ToString()
                    S1210.dtNascto = row("dtNascto").ToString()
                Next
            End If

            ' One S1200Dmdev is added per dmDev row, in table order.
            Dim lista As New List(Of S1200Dmdev)
            Dim dataidePeriodo As DataTable = DataS1200.Tables("dmDev")
            If Not IsNothing(dataidePeriodo) Then
                For Each rowPeriodo As DataRow In dataidePeriodo.Rows
                    Dim p = New S1200Dmdev()
                    p.IdEsocial = S1210.IdESocial
                    p.ideDmDev = rowPeriodo("ideDmDev").ToString()
                    p.codCateg = rowPeriodo("codCateg").ToString()

                    ' The infoComplCont row nested under this dmDev gives its codCBO.
                    Dim dataInfoComplCont As DataTable = DataS1200.Tables("infoComplCont")
                    If Not IsNothing(dataInfoComplCont) Then
                        For Each rowinfoComplCont As DataRow In dataInfoComplCont.Rows
                            ' With several matching infoComplCont rows the last codCBO wins. If
                            ' the column is absent, p.codCBO keeps its default.
                            If Not PertenceALinha(rowinfoComplCont, rowPeriodo) Then
                                Continue For
                            End If
                            If rowinfoComplCont.Table.Columns.Contains("codCBO") Then
                                p.codCBO = rowinfoComplCont("codCBO").ToString()
                            End If
                        Next
                    End If

                    p.listaInfoPerApurIdeEstabLot = New List(Of S1200InfoPerApurIdeEstabLot)
                    Dim dataIdeEstabLot As DataTable = DataS1200.Tables("ideEstabLot")
                    If Not IsNothing(dataIdeEstabLot) Then
                        ' ReadXml flattens the XML into one table per element name. These loops
                        ' skip rows that are not nested under the current dmDev or lot.
                        For Each rowinfoPerApurIdeEstabLot As DataRow In dataIdeEstabLot.Rows
                            If Not PertenceALinha(rowinfoPerApurIdeEstabLot, rowPeriodo) Then
                                Continue For
                            End If
                            Dim ideEstabLot = New S1200InfoPerApurIdeEstabLot()
                            ideEstabLot.IDEsocial = S1210.IdESocial
                            ideEstabLot.tpInsc = rowinfoPerApurIdeEstabLot("tpInsc").ToString()
                            ideEstabLot.nrInsc = rowinfoPerApurIdeEstabLot("nrInsc").ToString()
                            ideEstabLot.codLotacao = rowinfoPerApurIdeEstabLot("codLotacao").ToString()
                            ideEstabLot.listaRemunPerApur = New List(Of S1200RemunPerApur)

                            Dim dataremunPerApur As DataTable = DataS1200.Tables("remunPerApur")
                            If Not IsNothing(dataremunPerApur) Then
                                For Each rowremunPerApur As DataRow In dataremunPerApur.Rows
                                    ' Here the ancestor is the current ideEstabLot row, not the
                                    ' dmDev, so remuneration rows of other lots under the same
                                    ' dmDev are skipped.
                                    If Not PertenceALinha(rowremunPerApur, rowinfoPerApurIdeEstabLot) Then
                                        Continue For
                                    End If
                                    If Not IsNothing(ideEstabLot.ideDmDev) Then
                                        If ideEstabLot.ideDmDev.Count > 0 Then
                                            Continue For
                                        End If
                                    End If

                                    Dim remunGravada As New S1200RemunPerApur
                                    remunGravada.IDEsocial = S1210.IdESocial
                                    ' matricula is optional and is read only when ReadXml created
                                    ' that column.
                                    If rowremunPerApur.Table.Columns.Contains("matricula") Then
                                        remunGravada.matricula = rowremunPerApur("matricula").ToString()
                                    End If

                                    Dim remunIsenta As New List(Of S1200InfoPerApurItensRemun)
                                    ' Only the itensRemun rows nested under this remunPerApur go
                                    ' into its item list.
                                    Dim dataitensRemun As DataTable = DataS1200.Tables("itensRemun")
                                    If Not IsNothing(dataitensRemun) Then
                                        For Each rowitensRemun As DataRow In dataitensRemun.Rows
                                            If Not PertenceALinha(rowitensRemun, rowremunPerApur) Then
                                                Continue For
                                            End If
                                            Dim itens = New S1200InfoPerApurItensRemun()
                                            itens.IDEsocial = S1210.IdESocial

                                            ' codRubr, ideTabRubr and vrRubr are read without a
                                            ' column check, so an itensRemun table lacking one of
                                            ' them throws. qtdRubr, fatorRubr and indApurIR are
                                            ' optional.
                                            itens.codRubr = rowitensRemun("codRubr").ToString()
                                            itens.ideTabRubr = rowitensRemun("ideTabRubr").ToString()
                                            If rowitensRemun.Table.Columns.Contains("qtdRubr") Then
                                                itens.qtdRubr = ConvertStringToDecimalDataObject(rowitensRemun("qtdRubr").ToString())
                                            End If
                                            If rowitensRemun.Table.Columns.Contains("fatorRubr") Then
                                                itens.fatorRubr = ConvertStringToDecimalDataObject(rowitensRemun("fatorRubr").ToString())
                                            End If
                                            itens.vrRubr = ConvertStringToDecimalDataObject(rowitensRemun("vrRubr").ToString())
                                            If rowitensRemun.Table.Columns.Contains("indApurIR") Then
                                                itens.indApurIR = rowitensRemun("indApurIR").ToString()
                                            End If

                                            remunIsenta.Add(itens)
                                        Next
                                    End If

                                    ' The grauExp nested under this remunPerApur is used. It is
                                    ' assigned only when non-empty, so otherwise remunGravada
                                    ' keeps its default.
                                    Dim grauExposicao As String = ""
                                    Dim dataInfoAgNocivo As DataTable = DataS1200.Tables("infoAgNocivo")
                                    If Not IsNothing(dataInfoAgNocivo) Then
                                        For Each rowInfoAgNocivo As DataRow In dataInfoAgNocivo.Rows
                                            If Not PertenceALinha(rowInfoAgNocivo, rowremunPerApur) Then
                                                Continue For
                                            End If
                                            If rowInfoAgNocivo.Table.Columns.Contains("grauExp") = True Then
                                                grauExposicao = rowInfoAgNocivo("grauExp").ToString()
                                            End If
                                        Next
                                    End If

                                    If Not String.IsNullOrEmpty(grauExposicao) Then
                                        remunGravada.grauExp = grauExposicao
                                    End If

                                    remunGravada.listaInfoPerApurItensRemun = remunIsenta

                                    Dim conta As Integer = ideEstabLot.listaRemunPerApur.Count
                                    Dim conta2 As Integer = p.listaInfoPerApurIdeEstabLot.Count
                                    ' remunGravada is added only while both the lot's remuneration
                                    ' list and the dmDev's lot list are empty, so each dmDev keeps
                                    ' at most one remunPerApur. For example, a dmDev whose first
                                    ' lot holds two remunPerApur rows ends with a single entry,
                                    ' built from the first row.
                                    If conta = 0 And conta2 = 0 Then
                                        ideEstabLot.listaRemunPerApur.Add(remunGravada)
                                    End If

                                Next
                            End If
                            Dim contaLot As Integer = p.listaInfoPerApurIdeEstabLot.Count
                            ' Only the first ideEstabLot row of each dmDev is attached to it. The
                            ' later rows are built and then dropped.
                            If contaLot = 0 Then
                                p.listaInfoPerApurIdeEstabLot.Add(ideEstabLot)
                            End If

                        Next
                    End If

                    lista.Add(p)
                Next
            End If

            S1210.listaDmDev = lista


            If Not IsNothing(S1210) Then
                ' Saves only when no s1200 row has this idEsocial yet, so importing the same event
                ' again adds neither a record nor a log entry. VerificaRegitroS1200 gives -1
                ' when its query fails, and nothing is stored.
                Dim existe = VerificaRegitroS1200(S1210.IdESocial)
                If existe = 0 Then
                    ' The log entry is written only when Insert reports True. It records the id,
                    ' the event type S1200, the event and return XML texts, the reception time and
                    ' the protocol.
                    If Insert(S1210, S1210.idTipoRetorno) Then

                        BraleLio.Utils.InsertLog(S1210.IdESocial.ToString, "S1200", evtstr, eenvstr, S1210.dataHora, S1210.Protocolo)
                    End If
                End If
            End If

            Return S1210

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    'verifica se a linha está aninhada sob a linha ancestral
    Private Function PertenceALinha(ByVal row As DataRow, ByVal ancestral As DataRow) As Boolean
        ' Walks up from row through its parent rows, following on each level the first parent
        ' relation that yields a parent. Returns True when it reaches ancestral by reference, and
        ' False once a row has no parent; a row counts as nested under itself. For example, an
        ' itensRemun row climbs to its remunPerApur row, then its ideEstabLot row, and so on, so
        ' passing the dmDev row succeeds whenever the item sits anywhere below it.
        Dim atual As DataRow = row
        While atual IsNot Nothing
            If atual Is ancestral Then Return True
            Dim pai As DataRow = Nothing
            For Each rel As DataRelation In atual.Table.ParentRelations
                pai = atual.GetParentRow(rel)
                If pai IsNot Nothing Then Exit For
            Next
            atual = pai
        End While
        Return False
    End Function

    'função busca elementos do xml
    Function GetElement(ByVal doc As XDocument, ByVal elementName As String) As XElement
        ' Searches all descendants in document order and returns the first element whose local
        ' name matches, case-sensitively and regardless of namespace, or Nothing when none
        ' matches.
        For Each node As XNode In doc.DescendantNodes()
            If TypeOf node Is XElement Then
                Dim element As XElement = node
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function

    Function BuscaIDTrabalhador(matricula As String) As Integer?
        Try
            Using cn As SqlConnection = (New BraleLio.Connection).banco
                ' Company and firm come from [Shared], and the chapa is the registration text
                ' before the first hyphen. For example, "123-4" gives "123", and text without a
                ' hyphen is used whole.
                Dim values As List(Of String) = matricula.Split("-").ToList
                Dim sql As String = "Select ID from afpai09 where chapa = @chapa and codemp = @codemp and codfirma = @codfirma"
                ' SingleOrDefault gives Nothing when no row matches and throws when several do.
                ' That case and any query error show a message box and return Nothing.
                Dim data = cn.Query(Of Integer?)(sql, New With {.chapa = values(0).ToString, .codemp = [Shared].Empresa, .codfirma = [Shared].Firma}).SingleOrDefault
                Return data
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Function BuscaNomeFolha(matricula As String) As String
        Try
            Using cn As SqlConnection = (New BraleLio.Connection).banco
                Dim values As List(Of String) = matricula.Split("-").ToList
                Dim sql As String = "Select nome FROM afpai09 where codemp = @codemp and codfirma = @codfirma and chapa = @chapa"
                Dim data = cn.Query(Of String)(sql, New With {.codemp = [Shared].Empresa, .codfirma = [Shared].Firma, .chapa = values(0).ToString}).SingleOrDefault
                Return data
            End Using
        Catch ex As Exception
            ' Unlike BuscaIDTrabalhador, a failure here returns Nothing without a message box, so
            ' a missing name and a failed query look the same to the caller.
            Return Nothing
        End Try
    End Function

    Function VerificaRegitroS1200(ByVal idEsocial As String) As Integer
        Try
            ' Counts on the connection from bancoESocial, not on the payroll connection used by
            ' the two lookups above.
            Using cn As SqlConnection = (New Connection).bancoESocial
                Dim sql = "select count(*) from s1200 where idEsocial = @idEsocial"
                ' count(*) always yields one row, so the result is the number of s1200 records
                ' with this id, 0 when there are none.
                Dim data = cn.Query(Of Integer)(sql, New With {.idEsocial = idEsocial}).SingleOrDefault
                Return data
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' -1 is kept apart from 0, so a failed count does not read as "not saved".
            Return -1
        End Try
    End Function

End Class
