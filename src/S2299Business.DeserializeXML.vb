' Turns a stored XML exchange that holds an evento element and a recibo element into an
' S2299Mapping, and saves it once per event id. It also provides small Dapper queries over the
' eSocial and payroll databases. DeserializeXML drives the flow: GetElement isolates each subtree,
' DataSet.ReadXml flattens it into tables named after its elements, and rows are copied onto the
' mapping and its child lists. BuscaIDTrabalhadorFolha resolves the worker id, and
' VerificaRegitroS2299 decides whether Insert and the log write run. Every method except
' GetElement catches its own exceptions, shows them in a message box and returns a fallback value
' instead of rethrowing.
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq
Imports Dapper
Imports DevExpress

Partial Public Class S2299Business


    Public Function UpdateEventoAceito(ByVal s2299 As S2299Mapping) As Boolean
        Try
            Using cn As SqlConnection = New Connection().bancoESocial
                Return cn.Execute("UPDATE logXml SET protocolo = @protocolo WHERE id = @idESocial", s2299) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the newest S2299 row per IDTrabalhador for the current [Shared].TipoAmbiente, but
    ''' only when that newest row has idTipoRetorno 1 and is not marked excluido. For example, if a
    ''' worker has rows at 10:00 (rejected) and 11:00 (success), only the 11:00 row is returned. If
    ''' the 11:00 row were rejected, that worker would be left out entirely, even though an older
    ''' row succeeded.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S2299Mapping)
        Try

            Using cn As SqlConnection = New Connection().bancoESocial
                ' The inner query picks MAX(datahora) per worker, and the join keeps only the row
                ' carrying that exact timestamp. Two rows sharing the maximum timestamp would both
                ' come back.
                Dim SQL As String = "SELECT S2299.* FROM S2299 INNER JOIN( SELECT S2299.IDTrabalhador, MAX ( datahora) AS datahora FROM S2299 WHERE tpAmb = " & [Shared].TipoAmbiente & " GROUP BY IDTrabalhador ) AS tb1 ON S2299.IDTrabalhador = tb1.IDTrabalhador AND S2299.dataHora = tb1.datahora WHERE S2299.idTipoRetorno = 1 AND S2299.excluido <> 1 ORDER BY S2299.dataHora"
                Dim S2200List = cn.Query(Of S2299Mapping)(SQL, buffered:=True).ToList
                Return S2200List
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On failure the caller receives Nothing rather than an empty list, so callers must
            ' check for it before iterating.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every S2299 row whose tpAmb is 2, whatever the current environment setting. It
    ''' returns True only when at least one row was removed.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using cn As SqlConnection = New Connection().bancoESocial
                Dim SQL As String = "delete from S2299 where tpAmb = 2"
                Return cn.Execute(SQL) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns the filled mapping. It returns Nothing if parsing fails, a required element or
    ''' column is missing, or no evtDeslig id is found; in that last case nothing is saved.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S2299Mapping
        Try
            ' Any missing element makes GetElement return Nothing, and the following ToString
            ' throws. That exception lands in the Catch, which shows the message and returns
            ' Nothing.
            Dim xDocumentoCompleto As XDocument = XDocument.Parse(xml)

            'Evento
            Dim xNode1 = GetElement(xDocumentoCompleto, "evento")
            Dim xmlString1 = xNode1.ToString()
            ' Re-parsing the serialized subtree gives the DataSet a document whose root is that
            ' eSocial element, so tables inferred from evento are never mixed with those from
            ' recibo.
            Dim xDocumentoEvento As XDocument = XDocument.Parse(xmlString1)
            Dim xNode2 = GetElement(xDocumentoEvento, "eSocial")
            Dim xmlString2 = xNode2.ToString()
            Dim xDocumentoEventoeSocial As XDocument = XDocument.Parse(xmlString2)
            Dim dsevento As DataSet = New DataSet()
            ' ReadXml infers one table per repeating or complex element and one column per simple
            ' child, so later code finds data by element name regardless of nesting depth.
            dsevento.ReadXml(xDocumentoEventoeSocial.CreateReader)

            'recibo
            Dim xNode3 = GetElement(xDocumentoCompleto, "recibo")
            Dim xmlString3 = xNode3.ToString()
            Dim xDocumentoRecibo As XDocument = XDocument.Parse(xmlString3)
            Dim xNode4 = GetElement(xDocumentoRecibo, "eSocial")
            Dim xmlString4 = xNode4.ToString()
            Dim xDocumentoReciboeSocial As XDocument = XDocument.Parse(xmlString4)
            Dim dsrecibo As DataSet = New DataSet()
            dsrecibo.ReadXml(xDocumentoReciboeSocial.CreateReader)

            Dim mapping As S2299Mapping = New S2299Mapping
            mapping.Usuario = [Shared].UsuarioBanco
            mapping.Maquina = Environment.MachineName

            ' When recepcao has several rows, the last dhRecepcao wins. The table must exist, or
            ' the loop throws.
            For Each dr As DataRow In dsrecibo.Tables("recepcao").Rows
                Dim dataHora As String = dr("dhRecepcao").ToString
                mapping.dataHora = dataHora
            Next

            For Each dr As DataRow In dsrecibo.Tables("recepcao").Rows
                ' protocoloEnvioLote is optional, so its column is checked first; without it
                ' Protocolo keeps its default.
                If dr.Table.Columns.Contains("protocoloEnvioLote") Then
                    Dim protocolo As String = dr("protocoloEnvioLote").ToString
                    mapping.Protocolo = protocolo
                End If
            Next

            If Not IsNothing(dsrecibo.Tables("recibo")) Then
                For Each dr As DataRow In dsrecibo.Tables("recibo").Rows
                    Dim numeroRecibo As String = dr("nrRecibo").ToString
                    mapping.numeroRecibo = numeroRecibo
                Next
            End If

            ' A receipt number is the only signal of acceptance. Its presence marks the mapping
            ' SUCESSO and keeps the recibo's eSocial XML as the processing message; otherwise the
            ' mapping is REJEITADOS.
            If Not String.IsNullOrEmpty(mapping.numeroRecibo) Then
                mapping.idTipoRetorno = TipoRetorno.SUCESSO
                mapping.mensagemProcessamento = xmlString4
            Else
                mapping.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            ' Every deserialized event is recorded as an inclusion, regardless of indRetif.
            mapping.IDOperacao = OperacaoEvento.INCLUSAO

            mapping.retornoProcessamento = True

            ' The evtDeslig row supplies the event id that keys deduplication and links all child
            ' records.
            Dim Movimento = dsevento.Tables("evtDeslig")

            If Not IsNothing(Movimento) Then
                For Each dr1 As DataRow In Movimento.Rows
                    Dim idESocial As String = dr1("id").ToString
                    mapping.IdESocial = idESocial
                Next
            End If

            If String.IsNullOrEmpty(mapping.IdESocial) Then
                ' Exit Function in a function returning a class yields Nothing, so an XML without
                ' an evtDeslig id produces no mapping and no database write.
                Exit Function
            End If

            Dim Recibo = dsevento.Tables("ideEvento")
            ' ideEvento and ideEmpregador must exist and contain the listed columns, or the lookup
            ' throws and the whole call returns Nothing. Only nrRecibo and indGuia are optional.
            For Each dr1 As DataRow In Recibo.Rows
                mapping.indRetif = dr1("indRetif").ToString
                If dr1.Table.Columns.Contains("nrRecibo") Then
                    mapping.nrRecibo = dr1("nrRecibo").ToString
                End If
                If dr1.Table.Columns.Contains("indGuia") Then
                    mapping.indGuia = dr1("indGuia").ToString
                End If
                mapping.tpAmb = dr1("tpAmb").ToString
                mapping.procEmi = dr1("procEmi").ToString
                mapping.verProc = dr1("verProc").ToString
            Next

            Dim ideEmpregador = dsevento.Tables("ideEmpregador")
            For Each dr1 As DataRow In ideEmpregador.Rows
                Dim tpInsc As String = dr1("tpInsc").ToString
                Dim nrInsc As String = dr1("nrInsc").ToString


                mapping.tpInsc = tpInsc
                mapping.nrInsc = nrInsc
            Next

            Dim ideVinculo = dsevento.Tables("ideVinculo")
            If Not IsNothing(ideVinculo) Then
                For Each dr1 As DataRow In ideVinculo.Rows
                    Dim cpf As String = dr1("cpfTrab").ToString
                    Dim matricula As String = dr1("matricula").ToString
                    mapping.cpf = cpf
                    mapping.matricula = matricula
                    ' The employee code is the text before the first hyphen of matricula. For
                    ' example, "123-4" yields "123", which is passed to BuscaIDTrabalhadorFolha as
                    ' its chapa parameter. A matricula without a hyphen is used whole.
                    Dim list = matricula.Split("-").ToList
                    Dim codEmp As String = list(0).ToString
                    mapping.IDTrabalhador = BuscaIDTrabalhadorFolha(codEmp)
                Next
            End If
            Dim InfoDeslig = dsevento.Tables("infoDeslig")
            If Not IsNothing(InfoDeslig) Then
                For Each dr1 As DataRow In InfoDeslig.Rows

                    Dim mtvDeslig As String = dr1("mtvDeslig").ToString
                    mapping.mtvDeslig = mtvDeslig

                    ' Dates go through CDate and back to text, so the stored string follows the
                    ' current culture's date format rather than the XML's format.
                    Dim dtDeslig As String = CDate(dr1("dtDeslig")).ToString
                    mapping.dtDeslig = dtDeslig

                    If dr1.Table.Columns.Contains("dtAvPrv") Then

                        Dim dtAvPrv As String = CDate(dr1("dtAvPrv")).ToString
                        mapping.dtAvPrv = dtAvPrv

                    End If

                    Dim indPagtoAPI As String = dr1("indPagtoAPI").ToString
                    mapping.indPagtoAPI = indPagtoAPI

                    If dr1.Table.Columns.Contains("dtProjFimAPI") Then
                        Dim dtProjFimAPI As String = CDate(dr1("dtProjFimAPI")).ToString
                        mapping.dtProjFimAPI = dtProjFimAPI
                    End If

                    If dr1.Table.Columns.Contains("pensAlim") Then
                        Dim pensAlim As String = CInt(dr1("pensAlim")).ToString
                        mapping.pensAlim = pensAlim
                    End If

                    If dr1.Table.Columns.Contains("percAliment") Then
                        Dim percAliment As String = CDec(dr1("percAliment")).ToString
                        mapping.percAliment = percAliment
                    End If

                    If dr1.Table.Columns.Contains("vrAlim") Then
                        Dim vrAlim As String = CDec(dr1("vrAlim")).ToString
                        mapping.vrAlim = vrAlim
                    End If

                    If dr1.Table.Columns.Contains("nrProcTrab") Then
                        Dim nrProcTrab As String = dr1("nrProcTrab").ToString
                        mapping.nrProcTrab = nrProcTrab
                    End If

                    ' Because ReadXml flattens the document, infoInterm, verbasResc, dmDev,
                    ' ideEstabLot and detVerbas are read as whole tables rather than as children
                    ' of the current row. The lists below are rebuilt for each infoDeslig row, and
                    ' the last one assigned wins.
                    Dim InfoInterm = dsevento.Tables("infoInterm")
                    Dim ListaInfoInterm As List(Of S2299InfoInterm) = New List(Of S2299InfoInterm)
                    If Not IsNothing(InfoInterm) Then
                        For Each dr2 As DataRow In InfoInterm.Rows
                            Dim infoIntermMap As S2299InfoInterm = New S2299InfoInterm
                            infoIntermMap.idEsocial = mapping.IdESocial
                            Dim dia As String = dr2("dia").ToString
                            infoIntermMap.dia = dia

                            ListaInfoInterm.Add(infoIntermMap)

                        Next
                    End If

                    mapping.listaInfoInterm = ListaInfoInterm

                    'Verbas Rescisórias

                    Dim DtVerbas = dsevento.Tables("verbasResc")
                    Dim ListaVerbas As List(Of S2299DmDev) = New List(Of S2299DmDev)

                    If Not IsNothing(DtVerbas) Then
                        For Each dr2 As DataRow In DtVerbas.Rows

                            ' One S2299DmDev is built per verbasResc row. Its ideDmDev ends up
                            ' holding the value from the last dmDev row that has that column, and
                            ' dtPgto is copied from the reception date.
                            Dim VerbasMap As S2299DmDev = New S2299DmDev

                            Dim dmdev = dsevento.Tables("dmDev")

                            ' The dmDev table must exist here, or iterating its rows throws.
                            For Each dr3 As DataRow In dmdev.Rows
                                If dr3.Table.Columns.Contains("ideDmDev") Then
                                    Dim ideDmDev As String = dr3("ideDmDev").ToString

                                    VerbasMap.ideDmDev = ideDmDev
                                    VerbasMap.dtPgto = mapping.dataHora
                                End If
                            Next

                            VerbasMap.IDTrabalhador = mapping.IDTrabalhador
                            VerbasMap.cpf = mapping.cpf

                            Dim ideEstabLot = dsevento.Tables("ideEstabLot")
                            Dim ListaInfoPerApur_IdeEstabLot As New List(Of S2299InfoPerApur_IdeEstabLot)

                            If Not IsNothing(ideEstabLot) Then
                                ' Each establishment entry receives the worker id, CPF and the
                                ' current ideDmDev. tpInsc is passed through CInt, so a
                                ' non-numeric value throws.
                                For Each dr3 As DataRow In ideEstabLot.Rows

                                    Dim InfoPerApur_IdeEstabLot As New S2299InfoPerApur_IdeEstabLot
                                    InfoPerApur_IdeEstabLot.IDTrabalhador = mapping.IDTrabalhador
                                    InfoPerApur_IdeEstabLot.cpf = mapping.cpf
                                    InfoPerApur_IdeEstabLot.tpInsc = CInt(dr3("tpInsc")).ToString
                                    InfoPerApur_IdeEstabLot.nrInsc = dr3("nrInsc").ToString
                                    InfoPerApur_IdeEstabLot.codLotacao = dr3("codLotacao").ToString
                                    InfoPerApur_IdeEstabLot.ideDmDev = VerbasMap.ideDmDev

                                    Dim detVerbas = dsevento.Tables("detVerbas")

                                    Dim ListaDetverbas As New List(Of S2299InfoPerApur_DetVerbas)

                                    If Not IsNothing(detVerbas) Then
                                        ' Every detVerbas row in the document is attached to each
                                        ' ideEstabLot entry. With two establishments and three
                                        ' rubrics, each establishment carries all three rubrics.
                                        For Each dr4 As DataRow In detVerbas.Rows
                                            Dim detVerbasmap As New S2299InfoPerApur_DetVerbas

                                            detVerbasmap.codRubr = dr4("codRubr").ToString.StringOrNothing
                                            detVerbasmap.ideTabRubr = dr4("ideTabRubr").ToString
                                            ' qtdRubr, fatorRubr and indApurIR are optional and
                                            ' are set only when their columns exist. codRubr,
                                            ' ideTabRubr and vrRubr are required.
                                            If dr4.Table.Columns.Contains("qtdRubr") Then
                                                detVerbasmap.qtdRubr = dr4("qtdRubr").ToString.ConvertStringToDecimalDataObject
                                            End If

                                            If dr4.Table.Columns.Contains("fatorRubr") Then
                                                detVerbasmap.fatorRubr = dr4("fatorRubr").ToString.ConvertStringToDecimalDataObject
                                            End If

                                            detVerbasmap.vrRubr = dr4("vrRubr").ToString.ConvertStringToDecimalDataObject

                                            If dr4.Table.Columns.Contains("indApurIR") Then
                                                detVerbasmap.indApurIR = dr4("indApurIR").ToString
                                            End If
                                            ListaDetverbas.Add(detVerbasmap)
                                        Next
                                    End If

                                    InfoPerApur_IdeEstabLot.listaDetVerbas = ListaDetverbas

                                    ListaInfoPerApur_IdeEstabLot.Add(InfoPerApur_IdeEstabLot)
                                Next
                            End If

                            VerbasMap.listaInfoPerApur_IdeEstabLot = ListaInfoPerApur_IdeEstabLot

                            ListaVerbas.Add(VerbasMap)
                        Next
                    End If

                    mapping.listaDmDev = ListaVerbas
                Next
            End If

            ' mapping is always assigned at this point, so the check never skips saving.
            If Not IsNothing(mapping) Then
                ' Saving is keyed on IdESocial, so a record and its log entry are written only the
                ' first time an event id is seen. A failed count returns -1 and nothing is
                ' saved.
                Dim cont = VerificaRegitroS2299(mapping.IdESocial)
                If cont = 0 Then
                    ' The log entry stores the event XML and the receipt XML, and it is written
                    ' only after Insert reports success.
                    If Insert(mapping, mapping.idTipoRetorno.Value) Then

                        Dim logxml As Boolean = Utils.InsertLog(mapping.IdESocial.ToString, "S2299", xmlString1, xmlString4, mapping.dataHora, mapping.Protocolo)
                    End If
                End If
            End If
            ' The mapping is returned whether it was newly saved, already present, or the count
            ' query failed.
            Return mapping
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks every descendant in document order and returns the first element whose local name
    ''' matches, ignoring namespaces. This lets callers find eSocial elements whatever namespace the
    ''' XML declares. If no element matches, the result is Nothing.
    ''' </summary>
    Public Function GetElement(ByVal doc As XDocument, ByVal elementName As String) As XElement
        For Each node As XNode In doc.DescendantNodes()
            If TypeOf node Is XElement Then
                Dim element = CType(node, XElement)
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the payroll worker ID for the configured company and firm. SingleOrDefault yields 0
    ''' when no row matches, and it throws when several rows match.
    ''' </summary>
    Public Function BuscaIDTrabalhadorFolha(matricula As Integer) As Integer
        Try
            Using cn As SqlConnection = New Connection().banco
                Dim SQL As String = "Select ID as IDTrabalhador from afpai09 where CodEmp = @Empresa AND Codfirma = @Firma and chapa = @matricula"
                Dim lista As Integer = cn.Query(Of Integer)(SQL, New With {.Empresa = [Shared].Empresa, .Firma = [Shared].Firma, .matricula = matricula}).SingleOrDefault
                Return lista
            End Using
        Catch ex As Exception
            ' After an error, the function ends without a Return, so the caller receives 0.
            MsgBox(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' The result drives saving in DeserializeXML: 0 means the event id is new, a positive count
    ''' means it is already stored, and -1 means the query failed.
    ''' </summary>
    Public Function VerificaRegitroS2299(idEsocial As String) As Integer
        Try
            Using cn As SqlConnection = New Connection().bancoESocial
                Dim SQL As String = "select count(*) from s2299 where idEsocial = @idEsocial"
                Dim lista As Integer = cn.Query(Of Integer)(SQL, New With {.idEsocial = idEsocial}).SingleOrDefault
                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the Pagamento date of one Movimento row. A missing row, or Nothing on error, becomes
    ''' the default Date value, 01/01/0001.
    ''' </summary>
    Public Function BuscaMovimento(IDMovimento As String) As Date
        Try
            Using cn As SqlConnection = New Connection().banco
                Dim SQL As String = "SELECT Pagamento FROM Movimento where id = @IDMovimento"
                Dim lista As Date = cn.Query(Of Date)(SQL, New With {.IDMovimento = IDMovimento}).SingleOrDefault
                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Counts deparaMatriculas rows mapped from this worker id. Returning Nothing from an Integer
    ''' function yields 0, so an error reads as zero matches.
    ''' </summary>
    Public Function ContarMatriculaAnterior(IDTrabalhador As Integer) As Integer
        Try
            Using cn As SqlConnection = New Connection().bancoESocial
                Dim SQL As String = "Select count(*) from deparaMatriculas where idMatriculaBW = @IDTrabalhador"
                Dim listTp As Integer = cn.Query(Of Integer)(SQL, New With {.IDTrabalhador = IDTrabalhador}, buffered:=True).SingleOrDefault
                Return listTp
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the idMatriculaAnterior mapped to this worker id. The result is Nothing when no row
    ''' exists or the query fails, and SingleOrDefault throws into the Catch when more than one row
    ''' matches.
    ''' </summary>
    Public Function RetornaMatriculaAnteriorGeradaEsocial(IDTrabalhador As Integer) As String
        Try
            Using cn As SqlConnection = New Connection().bancoESocial
                Dim SQL As String = "Select idMatriculaAnterior from deparaMatriculas where idMatriculaBW = @IDTrabalhador"
                Dim listTp As String = cn.Query(Of String)(SQL, New With {.IDTrabalhador = IDTrabalhador}, buffered:=True).SingleOrDefault
                Return listTp
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
