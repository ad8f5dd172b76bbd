' Reads and writes S1207 event data through Dapper on two connections: one to the eSocial database
' and one to the payroll database. It also turns a returned XML envelope into an S1207Mapping.
' DeserializeXML is the centre of the file. It parses the "evento" and "recibo" sections into
' DataSets with inferred tables, fills the mapping and its nested dmDev/ideEstab/itensRemun lists,
' and looks up the beneficiary name by CPF. It stores the event only when VerificaRegitroS1207
' reports no existing row for its id. Each data method catches its own exceptions, shows them with
' MsgBox, and returns a fallback value instead of throwing.
Imports Dapper
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports System.Data

Partial Public Class S1207Business

#Region "Update"

    ''' <summary>Atualiza o protocolo do log do evento selecionado.</summary>
    ''' <returns>Boolean</returns>
    public function UpdateEventoAceito(ByVal s1207 as S1207Mapping) as Boolean
        ' Dapper binds @protocolo and @idESocial by name from the properties of the passed
        ' S1207Mapping, and the affected-row count is not checked. True therefore means only that
        ' the UPDATE ran without an exception, even if no logXml row matched.
        try
            using con as SqlConnection = New Connection().bancoESocial
                dim query = con.Execute("UPDATE logXml SET protocolo = @protocolo WHERE id = @idESocial", s1207)
                return True
            end using
        catch ex as Exception
            ' On any failure, such as connection or SQL errors, the exception is shown and False
            ' is returned.
            MsgBox(ex.ToString)
            return False
        end try
    end function

#End Region

#Region "List"

    Public Function ListESocialSucesso() As List(Of S1207Mapping)
        Try
            Using con As SqlClient.SqlConnection = New Connection().bancoESocial
                ' Mes is a string left-padded to two characters, so for Mes "3" periodo becomes
                ' Ano & "-03", the monthly perApur format.
                Dim periodo = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                Dim sqlMesAnt As String = "SELECT s.* FROM S1207 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @periodo and s.tpAmb = @tpAmb" &
                                            " ORDER BY S.dataHora"
                ' The anonymous object's property is named periodo by inference, which matches the
                ' @periodo parameter; only successful (idTipoRetorno = 1), non-deleted rows of the
                ' current environment are returned.
                Dim mesAnterior = con.Query(Of S1207Mapping)(sqlMesAnt, New With {periodo, .tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList()
                ' For the twelfth month, the events filed for the whole year are appended after
                ' the monthly ones. Their perApur holds the year alone, so the same SQL is re-run
                ' with Ano as the period.
                If [Shared].Mes = 12 Then
                    sqlMesAnt = "SELECT s.* FROM S1207 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @periodo and s.tpAmb = @tpAmb" &
                                            " ORDER BY S.dataHora"
                    Dim anual = con.Query(Of S1207Mapping)(sqlMesAnt, New With {.periodo = [Shared].Ano, .tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList()
                    mesAnterior.AddRange(anual)
                End If
                Return mesAnterior
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Callers receive Nothing rather than an empty list when the query fails.
            Return Nothing
        End Try
    End Function

#End Region

#Region "Delete"

    'Delete
    Public Function LimpaBase() As Boolean
        Try
            Using con = New Connection().bancoESocial
                ' Removes every S1207 row whose tpAmb is 2, regardless of period.
                Dim sqlMesAnt = "delete from S1207 where tpAmb = 2"
                Dim teste = con.Execute(sqlMesAnt)
                ' CBool of the affected-row count gives True for any nonzero count and False when
                ' nothing was deleted.
                Return CBool(teste)
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

#End Region

    Public Function GetIdesocial(ByVal idEsocial As String) As S1207Mapping
        Try
            Using con As SqlClient.SqlConnection = New Connection().bancoESocial
                ' SingleOrDefault returns Nothing when no row matches and throws when several do;
                ' that exception is caught below, so both cases end as Nothing.
                Dim Idesoc = con.Query(Of S1207Mapping)("select * from s1207 where idEsocial = @idEsocial;", New With {idEsocial}, buffered:=True).SingleOrDefault
                Return Idesoc
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function verificaEnvioEventoRetificado(ByVal idEsocial As String) As Integer
        Try
            Using con As SqlClient.SqlConnection = New Connection().bancoESocial
                ' An unknown idEsocial short-circuits to 0 before the receipt-number query runs.
                Dim Idesoc = con.Query(Of S1207Mapping)("select * from s1207 where idEsocial = @idEsocial;", New With {idEsocial}, buffered:=True).SingleOrDefault
                If Idesoc Is Nothing Then Return 0
                ' Counts successful rows (IDTipoRetorno = 1) that share this event's receipt
                ' number, so a result above 0 means an event with that receipt was accepted.
                Dim numeroReciboS1207 = con.Query(Of Integer)("select count(nrRecibo) from s1207 where nrRecibo = @numeroRecibo and IDTipoRetorno = 1", New With {Idesoc.numeroRecibo}, buffered:=True).SingleOrDefault
                Return numeroReciboS1207
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    Public Function ListESocialSucessoPerRef() As List(Of S1207Mapping)
        Try
            Using con As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim periodo = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                ' The first query filters only by success, not-deleted, environment and the
                ' existence of at least one S1207DmDev row, so the periodo built above is not used
                ' by it; only three columns are selected, leaving the other mapping properties at
                ' their defaults.
                Dim sqlMesAnt As String = "SELECT  s.idesocial, s.perApur, s.cpf  FROM S1207 S WHERE EXISTS (SELECT 1 FROM S1207DmDev f WHERE s.idESocial = f.idesocial) and S.idTipoRetorno = 1 and s.excluido <> 1 and s.tpAmb = @tpAmb" &
                                            " ORDER BY S.dataHora"
                Dim mesAnterior = con.Query(Of S1207Mapping)(sqlMesAnt, New With {.tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList
                ' As in ListESocialSucesso, month 12 appends full rows of the annual period
                ' (perApur equal to Ano).
                If [Shared].Mes = 12 Then
                    sqlMesAnt = "SELECT s.* FROM S1207 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @periodo and s.tpAmb = @tpAmb" &
                                            " ORDER BY S.dataHora"
                    Dim anual = con.Query(Of S1207Mapping)(sqlMesAnt, New With {.periodo = [Shared].Ano, .tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList()
                    mesAnterior.AddRange(anual)
                End If
                Return mesAnterior
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

#Region "Métodos MelroVelFolha"

    ''' <summary>
    ''' Método utilizado para buscar nome do participante em seu cadastro MelroVelFolha
    ''' </summary>
    ''' <param name="cpf">Cpf do participante cadastrado</param>
    ''' <returns>Retorna nome utilizado do Participante</returns>
    Public Function BuscaNome(ByVal cpf As String) As String
        Try
            Using con As SqlClient.SqlConnection = New Connection().banco
                ' When the CPF has several rows, ordering by CHAPA descending makes FirstOrDefault
                ' return the name from the highest CHAPA; no match gives Nothing.
                Dim nome = con.Query(Of String)("SELECT AFPAI09.NOME FROM AFPAI09 WHERE afpai09.CPF = @cpf ORDER BY AFPAI09.CHAPA desc", New With {cpf}, buffered:=True).FirstOrDefault
                Return nome
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function BuscaMovimento(ByVal IDMovimento As String) As Date
        Try
            Using con As SqlClient.SqlConnection = New Connection().banco
                ' Reading as Nullable(Of Date) lets a NULL Pagamento column map without error.
                Dim nome = con.Query(Of Nullable(Of Date))("SELECT Pagamento FROM Movimento where id = @IDMovimento", New With {IDMovimento}, buffered:=True).SingleOrDefault
                ' A missing row or NULL date both become the default Date value.
                Return nome.GetValueOrDefault()
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Returning Nothing from a Date function also yields the default Date, so an error
            ' cannot be told apart from a missing payment.
            Return Nothing
        End Try
    End Function

#End Region

    Public Function DeserializeXML(ByVal xml As String) As S1207Mapping
        Try
            ' GetElement returns Nothing when a section is absent; the following ToString then
            ' throws and the whole call ends in the catch, returning Nothing.
            Dim document As XDocument = XDocument.Parse(xml)
            Dim evento As XElement = GetElement(document, "evento")
            Dim evento_strXML As String = evento.ToString
            ' Re-parsing the element text gives a standalone document, so ReadXml below infers
            ' tables only from that subtree.
            Dim documentevento As XDocument = XDocument.Parse(evento_strXML)
            Dim element As XElement = GetElement(documentevento, "eSocial")
            Dim strXML As String = element.ToString
            Dim doc As XDocument = XDocument.Parse(strXML)
            Dim dataEvento As New DataSet()
            ' ReadXml infers one DataTable per repeating or complex element, with attributes as
            ' columns and nested relations linking parent and child rows; the table lookups below
            ' rely on those element names.
            dataEvento.ReadXml(doc.CreateReader)

            Dim recibo As XElement = GetElement(document, "recibo")
            Dim recibo_strXML As String = recibo.ToString
            Dim documentorecibo As XDocument = XDocument.Parse(recibo_strXML)
            Dim elementrecibo As XElement = GetElement(documentorecibo, "eSocial")
            Dim strXMLrecibo As String = elementrecibo.ToString
            Dim docrecibo As XDocument = XDocument.Parse(strXMLrecibo)
            Dim dataRecibo As New DataSet()
            dataRecibo.ReadXml(docrecibo.CreateReader)

            Dim s1207 As New S1207Mapping
            s1207.Usuario = [Shared].UsuarioBanco
            s1207.Maquina = Environment.MachineName

            ' Each loop over a table keeps the value of its last row; a missing "recepcao" table
            ' makes For Each throw, which the catch turns into Nothing.
            Dim dhRecepcao = dataRecibo.Tables("recepcao")
            For Each row As DataRow In dhRecepcao.Rows
                Dim dh = row.Item("dhRecepcao").ToString
                s1207.dataHora = CDate(dh)
            Next

            Dim nrprotocolo = dataRecibo.Tables("recepcao")
            For Each row As DataRow In nrprotocolo.Rows
                Dim protocolo = row.Item("protocoloEnvioLote").ToString
                s1207.Protocolo = protocolo
            Next

            ' The "recibo" table exists only when the receipt carries one, and its nrRecibo
            ' decides the return type below.
            Dim nrRecibo = dataRecibo.Tables("recibo")
            If Not IsNothing(nrRecibo) Then
                For Each row As DataRow In nrRecibo.Rows
                    Dim recibos = row.Item("nrRecibo").ToString
                    s1207.numeroRecibo = recibos
                Next
            End If

            ' A receipt number marks the event as successful and keeps the receipt XML as the
            ' processing message; without one the event is classed as rejected.
            If Not String.IsNullOrEmpty(s1207.numeroRecibo) Then
                s1207.idTipoRetorno = TipoRetorno.SUCESSO
                s1207.mensagemProcessamento = strXMLrecibo
            Else
                s1207.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            s1207.excluido = False
            s1207.IDOperacao = OperacaoEvento.INCLUSAO
            s1207.retornoProcessamento = True

            ' The event id comes from the id attribute of evtBenPrRP; when that table is missing,
            ' Exit Function returns Nothing without storing anything.
            Dim evtBefPR = dataEvento.Tables("evtBenPrRP")
            If Not IsNothing(evtBefPR) Then
                For Each row As DataRow In evtBefPR.Rows
                    s1207.IdESocial = row.Item("id").ToString
                Next
            Else Exit Function
            End If

            Dim teste = dataEvento.Tables("ideEvento")
            For Each row As DataRow In teste.Rows
                ' CInt on an empty or non-numeric field throws, so a malformed ideEvento makes the
                ' whole call return Nothing.
                s1207.indRetif = CInt(row.Item("indRetif").ToString)
                s1207.indApuracao = CInt(row.Item("indApuracao").ToString)
                s1207.perApur = row.Item("perApur").ToString
                s1207.tpAmb = CInt(row.Item("tpAmb").ToString)
                s1207.procEmi = CInt(row.Item("procEmi").ToString)
                s1207.verProc = row.Item("verProc").ToString
            Next

            Dim ideEmpregador = dataEvento.Tables("ideEmpregador")
            For Each row As DataRow In ideEmpregador.Rows
                s1207.tpInsc = CInt(row.Item("tpInsc").ToString)
                s1207.nrInsc = row.Item("nrInsc").ToString
            Next

            Dim ideBeneficiario = dataEvento.Tables("ideBenef")
            For Each row As DataRow In ideBeneficiario.Rows
                s1207.Cpf = row.Item("cpfBenef").ToString
                ' Each CPF row triggers a name lookup on the payroll connection; that lookup
                ' returns "" when it fails.
                s1207.nome = BuscaNomeFolhaCpf(s1207.Cpf)
            Next

            Dim listDmDev As New List(Of S1207DmDev)
            Dim ideDmDevTable = dataEvento.Tables("dmDev")
            If Not IsNothing(ideDmDevTable) Then
                ' The ideEstab and itensRemun rows are read per parent row through the nested
                ' relations, so each dmDev gets its own ideEstab rows and each ideEstab its own
                ' item rows.
                For Each row As DataRow In ideDmDevTable.Rows
                    Dim ideDmDev As New S1207DmDev
                    ideDmDev.idEsocial = s1207.IdESocial
                    ideDmDev.ideDmDev = row.Item("ideDmDev").ToString
                    ideDmDev.nrBeneficio = row.Item("nrBeneficio").ToString

                    ' A dmDev is added to listDmDev only when the document has an ideEstab table
                    ' at all; otherwise it is skipped.
                    Dim ideEstabTable = dataEvento.Tables("ideEstab")
                    Dim listInfoPerApur_IdeEstab As New List(Of S1207InfoPerApur_IdeEstab)
                    If Not IsNothing(ideEstabTable) Then
                        For Each row1 As DataRow In LinhasDescendentes(row, "ideEstab")
                            Dim ideEstab As New S1207InfoPerApur_IdeEstab
                            ideEstab.idEsocial = s1207.IdESocial

                            ideEstab.tpInsc = CInt(row1.Item("tpInsc").ToString)
                            ideEstab.nrInsc = row1.Item("nrInsc").ToString

                            Dim itensRemunTable = dataEvento.Tables("itensRemun")
                            Dim listErroInfoPerApur_ItensRemun As New List(Of S1207InfoPerApur_ItensRemun)
                            If Not IsNothing(itensRemunTable) Then
                                ' Child rows are found through LinhasDescendentes rather than a
                                ' direct relation, so any intermediate elements between ideEstab
                                ' and itensRemun are crossed.
                                For Each itemErro In LinhasDescendentes(row1, "itensRemun")
                                    Dim itensRemunItensRemun As New S1207InfoPerApur_ItensRemun
                                    itensRemunItensRemun.idEsocial = s1207.IdESocial
                                    itensRemunItensRemun.nrBeneficio = ideDmDev.nrBeneficio
                                    itensRemunItensRemun.codRubr = itemErro.item("codRubr").ToString
                                    itensRemunItensRemun.ideTabRubr = itemErro.item("ideTabRubr").ToString
                                    ' qtdRubr and fatorRubr are converted only when present,
                                    ' leaving the properties at their defaults otherwise; vrRubr
                                    ' and indApurIR are always read and converted.
                                    If Not String.IsNullOrEmpty(itemErro.item("qtdRubr").ToString) Then
                                        itensRemunItensRemun.qtdRubr = itemErro.item("qtdRubr").ToString.ConvertStringToDecimalDataObject
                                    End If
                                    If Not String.IsNullOrEmpty(itemErro.item("fatorRubr").ToString) Then
                                        itensRemunItensRemun.fatorRubr = itemErro.item("fatorRubr").ToString.ConvertStringToDecimalDataObject
                                    End If
                                    itensRemunItensRemun.vrRubr = itemErro.item("vrRubr").ToString.ConvertStringToDecimalDataObject
                                    itensRemunItensRemun.indApurIR = CInt(itemErro.item("indApurIR").ToString)
                                    itensRemunItensRemun.ideDmDev = ideDmDev.ideDmDev
                                    listErroInfoPerApur_ItensRemun.Add(itensRemunItensRemun)
                                Next
                            End If
                            ideEstab.listaInfoPerApur_ItensRemun = New List(Of S1207InfoPerApur_ItensRemun)
                            ideEstab.listaInfoPerApur_ItensRemun = listErroInfoPerApur_ItensRemun
                            ideEstab.ideDmDev = ideDmDev.ideDmDev
                            listInfoPerApur_IdeEstab.Add(ideEstab)
                        Next
                        ideDmDev.listaInfoPerApur_IdeEstab = listInfoPerApur_IdeEstab
                        listDmDev.Add(ideDmDev)
                    End If
                    ' listaDmDev is reassigned to the same list instance on each pass, so after
                    ' the loop it holds every collected dmDev.
                    s1207.listaDmDev = listDmDev
                Next
            End If

            If Not IsNothing(s1207) Then
                ' The event and its log are written only when no row with this IdESocial exists,
                ' so reprocessing the same receipt returns the mapping without storing it again. A
                ' failed check returns -1, so nothing is stored.
                Dim card As Integer = VerificaRegitroS1207(s1207.IdESocial)
                If card = 0 Then
                    If Me.Insert(s1207, s1207.idTipoRetorno) Then
                        Utils.InsertLog(s1207.IdESocial.ToString, "S1207", evento_strXML, strXMLrecibo, s1207.dataHora, s1207.Protocolo)
                    End If
                End If
            End If
            ' The mapping is returned whether it was newly stored, already present, or the
            ' existence check failed.
            Return s1207
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function GetElement(ByVal doc As XDocument, ByVal elementName As String) As XElement
        ' DescendantNodes walks in document order, so the first element with the given local name
        ' wins. Comparing LocalName ignores namespaces, which lets "eSocial" match whatever
        ' namespace it is declared in; the match is case-sensitive.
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

    Private Function LinhasDescendentes(ByVal pai As DataRow, ByVal nomeTabela As String) As List(Of DataRow)
        Dim lista As New List(Of DataRow)
        ' Recursively follows every child relation from pai. A row of the requested table is
        ' collected without descending further, and rows of any other table are searched in turn.
        ' For example, from a dmDev row, ideEstab rows nested under an intermediate table are
        ' still found.
        For Each rel As DataRelation In pai.Table.ChildRelations
            For Each filho As DataRow In pai.GetChildRows(rel)
                ' The table check runs per child row, so rows of other tables under the same
                ' relation are always recursed into.
                If rel.ChildTable.TableName = nomeTabela Then
                    lista.Add(filho)
                Else
                    lista.AddRange(LinhasDescendentes(filho, nomeTabela))
                End If
            Next
        Next
        Return lista
    End Function
    Public Function VerificaRegitroS1207(ByVal idEsocial As String) As Integer
        Try
            Using con As SqlClient.SqlConnection = New Connection().bancoESocial
                ' count(*) always yields one row, so the result is 0 for a new id and the number
                ' of stored rows otherwise.
                Dim recsAfetados = con.Query(Of Integer)("select count(*) from s1207 where idEsocial = @idEsocial", New With {idEsocial}, buffered:=True).SingleOrDefault()

                Return recsAfetados
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' -1 here is kept apart from 0, which means no row found.
            Return -1
        End Try
    End Function

    Public Function BuscaNomeFolhaCpf(cpf As String) As String
        Try
            Using con As SqlClient.SqlConnection = New Connection().banco
                ' DISTINCT leaves one row per differing name, and FirstOrDefault takes whichever
                ' comes first, in no defined order; an unknown CPF gives Nothing.
                Dim nome = con.Query(Of String)("SELECT DISTINCT nome FROM AFPAI09 WHERE cpf = @cpf", New With {cpf}, buffered:=True).FirstOrDefault
                Return nome
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On failure this returns an empty string, whereas BuscaNome returns Nothing.
            Return ""
        End Try
    End Function
End Class
