' Reads S1202 records from the eSocial database and looks up worker data in the payroll database.
' It also turns a returned XML document, holding an event and its receipt, into an S1202Mapping
' tree that is stored once. DeserializeXML isolates the evento and recibo parts and loads each
' into a DataSet. It then walks dmDev, infoPerApur, ideEstab, remunPerApur and itensRemun through
' the DataSet's parent-child relations via FilhosDe, and calls VerificaRegitroS1202 before Insert
' and the log. Each query helper opens its own connection in a Using block and filters by the
' Shared settings. Most helpers show errors and return Nothing, 0 or -1, while the
' deparaMatriculas and Movimento lookups rethrow.
Imports System.Xml
Imports System.Xml.Linq
Imports Dapper
Imports System.Data.SqlClient
Imports System.Linq
Partial Public Class S1202Business


    ''' <summary>
    ''' Returns the single s1202 row with this idEsocial, or Nothing when no row matches. Duplicate
    ''' rows make SingleOrDefault throw, and the Catch shows that error and also returns Nothing.
    ''' </summary>
    Public Function GetIdesocial(idEsocial As String) As S1202Mapping
        Try
            Using dbConn As SqlConnection = New Connection().bancoESocial
                Dim sql = "select * from s1202 where idEsocial = @idEsocial;"
                Dim result = dbConn.Query(Of S1202Mapping)(sql, New With {.idEsocial = idEsocial}).SingleOrDefault

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counts S1202 rows that share the receipt number of the event found by idEsocial and have
    ''' IDTipoRetorno 3. An unknown event and a failed query both return 0, so 0 does not tell these
    ''' cases apart.
    ''' </summary>
    Public Function verificaEnvioEventoRetificado(idEsocial As String) As Integer
        Try
            Using dbConn As SqlConnection = New Connection().bancoESocial
                Dim sql = "select * from s1202 where idEsocial = @idEsocial;"
                Dim result = dbConn.Query(Of S1202Mapping)(sql, New With {.idEsocial = idEsocial}).SingleOrDefault
                If result Is Nothing Then Return 0

                Dim strSql = "select count(nrRecibo) from S1202 where nrRecibo = @numeroRecibo and IDTipoRetorno = 3"
                ' The receipt number comes from the first query, so both queries must run in this
                ' order on the same open connection.
                Dim count = dbConn.Query(Of Integer)(strSql, New With {.numeroRecibo = result.numeroRecibo}).SingleOrDefault

                Return count

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Lists successful (idTipoRetorno 1), non-excluded events of the current environment whose
    ''' perApur contains Shared.Ano, ordered by dataHora. Returns Nothing on failure.
    ''' </summary>
    Public Function ListESocialSucessoPerRef() As List(Of S1202Mapping)
        Try
            Using dbConn As SqlConnection = New Connection().bancoESocial

                Dim sql = "SELECT s.idESocial, S.cpf, s.perApur FROM S1202 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and " +
                "s.tpAmb = " & [Shared].TipoAmbiente & " and s.perApur LIKE @perApur ORDER BY S.dataHora"

                ' The year is wrapped in %, so any perApur whose text contains the year matches,
                ' whether it is a monthly period or the bare year.
                Dim m_Result = dbConn.Query(Of S1202Mapping)(sql, New With {.perApur = "%" + [Shared].Ano + "%"}).ToList()

                ' In December the rows whose period equals the year exactly are queried again and
                ' those not already listed are appended.
                If [Shared].Mes = 12.0 Then
                    Dim strSql = "SELECT s.idESocial, S.cpf, s.perApur FROM S1202 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = " & [Shared].TipoAmbiente & " ORDER BY S.dataHora"
                    Dim anual = dbConn.Query(Of S1202Mapping)(strSql, New With {.perApur = [Shared].Ano}).ToList()
                    ' Rows whose perApur equals Ano also pass the first LIKE query, so this filter
                    ' keeps only ids not yet listed. ToList runs before AddRange, so the check
                    ' sees the list as it was before the append.
                    m_Result.AddRange(anual.Where(Function(a) Not m_Result.Any(Function(r) r.IdESocial = a.IdESocial)).ToList())
                End If

                Return m_Result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds the worker name in afpai09 by CPF within the current Empresa and Firma. FirstOrDefault
    ''' takes the first of several matches, and no match or a failure gives Nothing.
    ''' </summary>
    Public Function BuscaNomeFolha(cpf As String) As String
        Try
            Using dbConn As SqlConnection = New Connection().banco
                Dim sql = "Select nome from afpai09 where codemp = @codemp and codfirma = @codfirma and cpf = @cpf"
                Dim result = dbConn.Query(Of String)(sql, New With {.codemp = [Shared].Empresa, .codfirma = [Shared].Firma, .cpf = cpf}).FirstOrDefault
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the filled mapping after storing it when new. It returns Nothing when evtRmnRPPS is
    ''' absent or when any step throws; these exceptions are swallowed without a message.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S1202Mapping
        Try
            Dim m_documento As XDocument = XDocument.Parse(xml)
            ' GetElement returns the first element with this local name. If evento is missing,
            ' ToString on Nothing throws and the Catch returns Nothing.
            Dim evento = GetElement(m_documento, "evento")

            Dim s = evento.ToString
            ' Reparsing the element text makes evento the root of a new document, so the eSocial
            ' search below only sees the event part and not the receipt's eSocial element.
            Dim eventoEsocial = XDocument.Parse(s)
            Dim eSocial = GetElement(eventoEsocial, "eSocial")

            Dim mresult = eSocial.ToString()
            Dim doc As XDocument = XDocument.Parse(mresult)

            Dim dsEvento As New DataSet
            ' ReadXml infers a table for each complex element name and links nested elements by
            ' parent-child relations; FilhosDe depends on these relations.
            dsEvento.ReadXml(doc.CreateReader)

            '------------------------------------------------------------------------------------------

            Dim recibo = GetElement(m_documento, "recibo")

            ' The receipt is isolated the same way, from the recibo element down to its inner
            ' eSocial element.
            mresult = recibo.ToString()
            doc = XDocument.Parse(mresult)

            Dim recibos = GetElement(doc, "eSocial")

            ' mresult now holds the receipt's eSocial XML. It is later stored as
            ' mensagemProcessamento and passed to the log.
            mresult = recibos.ToString()

            doc = XDocument.Parse(mresult)

            Dim dsRecibo As New DataSet
            dsRecibo.ReadXml(doc.CreateReader)

            Dim m_evento As New S1202Mapping
            m_evento.Usuario = [Shared].UsuarioBanco()
            m_evento.Maquina = Environment.MachineName()

            'Lendo Recepção
            Dim tableRecepcao = dsRecibo.Tables("recepcao")
            ' Each loop overwrites the same field, so only the last row counts. A missing recepcao
            ' table makes Rows throw, and the method returns Nothing.
            For Each dr As DataRow In tableRecepcao.Rows
                m_evento.dataHora = dr("dhRecepcao").ToString()
            Next
            tableRecepcao = dsRecibo.Tables("recepcao")
            For Each dr As DataRow In tableRecepcao.Rows
                m_evento.Protocolo = dr("protocoloEnvioLote").ToString()
            Next

            Dim tableRecibo = dsRecibo.Tables("recibo")
            ' The recibo table is optional. Without it numeroRecibo stays empty and the event is
            ' marked rejected below.
            If Not IsNothing(tableRecibo) Then
                For Each dr As DataRow In tableRecibo.Rows
                    m_evento.numeroRecibo = dr("nrRecibo").ToString()
                Next
            End If

            ' A non-empty receipt number is the only test of success. With nrRecibo present the
            ' result is SUCESSO and the receipt XML is kept; otherwise it is REJEITADOS and no
            ' message is stored.
            If String.IsNullOrEmpty(m_evento.numeroRecibo) = False Then
                m_evento.idTipoRetorno = TipoRetorno.SUCESSO
                m_evento.mensagemProcessamento = mresult
            Else
                m_evento.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            m_evento.excluido = False
            m_evento.IDOperacao = OperacaoEvento.INCLUSAO
            m_evento.retornoProcessamento = True


            Dim tableEvtRmnRPPS = dsEvento.Tables("evtRmnRPPS")

            ' Without evtRmnRPPS, Nothing is returned before anything is inserted or logged.
            If IsNothing(tableEvtRmnRPPS) <> True Then
                For Each dr As DataRow In tableEvtRmnRPPS.Rows
                    m_evento.IdESocial = dr("id").ToString
                Next
            Else
                Return Nothing
            End If

            Dim tableIdeEvento = dsEvento.Tables("ideEvento")
            ' The ideEvento, ideEmpregador and ideTrabalhador tables are read without a check, so
            ' if any is absent the loop throws and the method returns Nothing.
            For Each dr As DataRow In tableIdeEvento.Rows
                m_evento.indRetif = dr("indRetif").ToString
                m_evento.indApuracao = dr("indApuracao").ToString
                m_evento.perApur = dr("perApur").ToString
                m_evento.tpAmb = dr("tpAmb").ToString
                m_evento.procEmi = dr("procEmi").ToString
                m_evento.verProc = dr("verProc").ToString
            Next

            Dim tableIdeEmpregador = dsEvento.Tables("ideEmpregador")
            For Each dr As DataRow In tableIdeEmpregador.Rows
                m_evento.tpInsc = dr("tpInsc").ToString
                m_evento.nrInsc = dr("nrInsc").ToString
            Next

            Dim tableIdeTrabalhador = dsEvento.Tables("ideTrabalhador")
            For Each dr As DataRow In tableIdeTrabalhador.Rows
                m_evento.cpf = dr("cpfTrab").ToString
                m_evento.nome = BuscaNomeFolhaCpf(m_evento.cpf)
            Next

            Dim tableInfoComplem = dsEvento.Tables("infoComplem")

            If IsNothing(tableInfoComplem) <> True Then
                For Each dr As DataRow In tableInfoComplem.Rows
                    ' When infoComplem exists, nmTrab from the XML replaces the name that was
                    ' looked up by CPF.
                    m_evento.nome = dr("nmTrab").ToString
                    m_evento.nmTrab = dr("nmTrab").ToString
                    m_evento.dtNascto = dr("dtNascto").ToString
                Next
            End If

            Dim listaDmDev As New List(Of S1202DmDev)
            Dim tableDmdev = dsEvento.Tables("dmDev")


            If IsNothing(tableDmdev) <> True Then
                ' Each dmDev row becomes one S1202DmDev carrying the event id, with its own nested
                ' establishment list.
                For Each dr As DataRow In tableDmdev.Rows
                    Dim dmDev As New S1202DmDev
                    dmDev.idEsocial = m_evento.IdESocial
                    dmDev.ideDmDev = dr("ideDmDev").ToString
                    dmDev.codCateg = dr("codCateg").ToString


                    '<ideEstab>
                    Dim tableIdeEstab = dsEvento.Tables("ideEstab")
                    Dim listinfoPerApur As New List(Of S1202InfoPerApurIdeEstab)

                    ' This global table check only guards against ideEstab being absent. The rows
                    ' used are those reached from this dmDev through infoPerApur, so
                    ' establishments of other dmDev blocks are not mixed in.
                    If IsNothing(tableIdeEstab) <> True Then
                        'recuperando tipo e Inscrição
                        For Each dr1 As DataRow In FilhosDe(dr, "infoPerApur").SelectMany(Function(p) FilhosDe(p, "ideEstab"))
                            Dim IdeEstabPerApur As New S1202InfoPerApurIdeEstab
                            IdeEstabPerApur.idEsocial = m_evento.IdESocial
                            IdeEstabPerApur.tpInsc = dr1("tpInsc").ToString
                            IdeEstabPerApur.nrInsc = dr1("nrInsc").ToString


                            '<remunPerApur>
                            Dim listRemunPerApur As New List(Of S1202InfoPerApurRenumPerApur)
                            Dim tableremunPerApur = dsEvento.Tables("remunPerApur")

                            If IsNothing(tableremunPerApur) <> True Then
                                For Each dr2 As DataRow In FilhosDe(dr1, "remunPerApur")
                                    Dim remunPerApur As New S1202InfoPerApurRenumPerApur
                                    remunPerApur.idEsocial = m_evento.IdESocial
                                    ' ReadXml creates the matricula column only when some element
                                    ' has it, so the Contains check prevents an exception when no
                                    ' record carries one.
                                    If dr2.Table.Columns.Contains("matricula") = True Then
                                        remunPerApur.matricula = dr2.Item("matricula").ToString
                                    End If

                                    '<itensRemun>
                                    Dim listItensRemun As New List(Of S1202InfoPerApurItensRemun)
                                    Dim ItensRemun = dsEvento.Tables("itensRemun")


                                    If IsNothing(ItensRemun) <> True Then
                                        For Each dr3 As DataRow In FilhosDe(dr2, "itensRemun")
                                            Dim itensRemuns As New S1202InfoPerApurItensRemun
                                            itensRemuns.idEsocial = m_evento.IdESocial
                                            itensRemuns.IDTrabalhador = remunPerApur.IDTrabalhador
                                            itensRemuns.ideDmDev = dmDev.ideDmDev
                                            ' codRubr, ideTabRubr and vrRubr are read without a
                                            ' column check, so an itensRemun table that lacks one
                                            ' of them makes the whole method return Nothing.
                                            itensRemuns.codRubr = dr3.item("codRubr").ToString()
                                            itensRemuns.ideTabRubr = dr3.item("ideTabRubr").ToString()
                                            If dr3.Table.Columns.Contains("qtdRubr") = True Then
                                                ' The optional columns qtdRubr and fatorRubr are
                                                ' converted only when present; otherwise those
                                                ' fields keep their defaults.
                                                itensRemuns.qtdRubr = ExtendedMethods.ConvertStringToDecimalDataObject(dr3.item("qtdRubr").ToString())
                                            End If

                                            If dr3.Table.Columns.Contains("fatorRubr") = True Then
                                                itensRemuns.fatorRubr = ExtendedMethods.ConvertStringToDecimalDataObject(dr3.item("fatorRubr").ToString())
                                            End If

                                            itensRemuns.vrRubr = ExtendedMethods.ConvertStringToDecimalDataObject(dr3.item("vrRubr").ToString())

                                            If dr3.Table.Columns.Contains("indApurIR") = True Then
                                                itensRemuns.indApurIR = dr3.item("indApurIR").ToString()
                                            End If

                                            listItensRemun.Add(itensRemuns)
                                        Next
                                    End If
                                    remunPerApur.listaInfoPerApurItensRemun = listItensRemun

                                    listRemunPerApur.Add(remunPerApur)
                                Next
                            End If

                            IdeEstabPerApur.listaInfoPerApurRemunPerApur = listRemunPerApur

                            listinfoPerApur.Add(IdeEstabPerApur)
                        Next
                    End If

                    ' When no ideEstab rows exist, dmDev gets an empty list rather than Nothing.
                    ' The same holds at every nested level.
                    dmDev.listaInfoPerApur = listinfoPerApur
                    listaDmDev.Add(dmDev)
                Next
            End If

            m_evento.listaDmDev = listaDmDev

            If IsNothing(m_evento) <> True Then
                ' Insert runs only when the count is exactly 0. An existing row (a positive count)
                ' or a failed check (-1) skips both insert and log, but the mapping is still
                ' returned.
                Dim ExisteEvento As Integer = VerificaRegitroS1202(m_evento.IdESocial)
                If ExisteEvento = 0 Then
                    If Insert(m_evento, m_evento.idTipoRetorno) Then
                        ' The log receives the event XML s, the receipt XML mresult, the reception
                        ' time and the protocol, and it is written only when Insert succeeds.
                        Dim log = Utils.InsertLog(m_evento.IdESocial.ToString, "S1202", s, mresult, m_evento.dataHora, m_evento.Protocolo)
                    End If
                End If
            End If

            Return m_evento

        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Searches every descendant node in document order, including the root element, and matches
    ''' only the local name, so any namespace is accepted. Returns the first hit, or Nothing when
    ''' none matches.
    ''' </summary>
    Public Function GetElement(doc As XDocument, elementName As String) As XElement

        For Each e As XNode In doc.DescendantNodes()
            Dim element As XElement = TryCast(e, XElement)
            If element IsNot Nothing Then
                ' Make a check for something more.' Here we just test the name.
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Finds the relation from pai's table to the child table named tabelaFilha and returns pai's
    ''' rows in it. Returns an empty array when no such relation exists, so callers can chain calls
    ''' without null checks.
    ''' </summary>
    Private Function FilhosDe(pai As DataRow, tabelaFilha As String) As DataRow()
        For Each rel As DataRelation In pai.Table.ChildRelations
            If rel.ChildTable.TableName = tabelaFilha Then
                Return pai.GetChildRows(rel)
            End If
        Next
        Return New DataRow() {}
    End Function

    ''' <summary>
    ''' Uses the part of matricula before the first '-' as chapa, so "123-4" looks up chapa "123".
    ''' No match, several matches or a failure all give Nothing, and no message is shown.
    ''' </summary>
    Public Function BuscaNomeFolhaMatricula(matricula As String) As String
        Try
            Using dbConn As SqlConnection = New Connection().banco

                Dim m_matricula As Generic.List(Of String) = matricula.Split("-"c).ToList
                Dim sql = "Select nome FROM afpai09 where codemp = @codemp and codfirma = @codfirma and chapa = @chapa"
                Dim result = dbConn.Query(Of String)(sql, New With {.codemp = [Shared].Empresa, .codfirma = [Shared].Firma, .chapa = m_matricula(0).ToString()}).SingleOrDefault

                Return result
            End Using
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Uses the part after the first '-', so "123-4" looks up chapa "4". A matricula without '-'
    ''' makes index 1 throw, which is shown and turned into Nothing.
    ''' </summary>
    Public Function BuscaIDTrabalhador(matricula As String) As Integer?
        Try
            Using dbConn As SqlConnection = New Connection().banco

                Dim m_matricula As Generic.List(Of String) = matricula.Split("-"c).ToList
                Dim sql = "Select ID from afpai09 where chapa = @chapa and codemp = @codemp and codFirma = @codFirma"
                Dim result = dbConn.Query(Of Integer?)(sql, New With {.chapa = m_matricula(1).ToString(), .codemp = [Shared].Empresa, .codFirma = [Shared].Firma}).SingleOrDefault

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when no row exists and -1 when the query fails, so a failed check does not
    ''' let the caller insert.
    ''' </summary>
    Public Function VerificaRegitroS1202(idEsocial As String) As Integer
        Try
            Using dbConn As SqlConnection = New Connection().bancoESocial

                Dim sql = "select count(*) from s1202 where idEsocial = @idEsocial"
                ' count(*) always yields exactly one row, so SingleOrDefault returns the count
                ' itself.
                Dim result = dbConn.Query(Of Integer)(sql, New With {.idEsocial = idEsocial}).SingleOrDefault

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Maps a payroll worker ID to its earlier matricula through deparaMatriculas. No row gives
    ''' Nothing, several rows make SingleOrDefault throw, and errors are shown and then rethrown.
    ''' </summary>
    Public Function RetornaMatriculaAnteriorGeradaEsocial(IDTrabalhador As Integer) As String
        Try
            Using dbConn As SqlConnection = New Connection().bancoESocial
                Dim sql = "Select idMatriculaAnterior from deparaMatriculas where idMatriculaBW = @IDTrabalhador"
                Dim result = dbConn.Query(Of String)(sql, New With {.IDTrabalhador = IDTrabalhador}).SingleOrDefault

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A failure is shown and passed on to the caller, not returned as 0.
    ''' </summary>
    Public Function ContarMatriculaAnterior(IDTrabalhador As Integer) As Integer
        Try
            Using dbConn As SqlConnection = New Connection().bancoESocial
                ' A count above 1 marks the case where RetornaMatriculaAnteriorGeradaEsocial would
                ' throw from SingleOrDefault.
                Dim sql = "Select count(*) from deparaMatriculas where idMatriculaBW = @IDTrabalhador"
                Dim result = dbConn.Query(Of Integer)(sql, New With {.IDTrabalhador = IDTrabalhador}).SingleOrDefault

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' No matching row gives DateTime's default value; a failure is shown and passed on.
    ''' </summary>
    Public Function BuscaMovimento(IDMovimento As String) As DateTime
        Try
            Using dbConn As SqlConnection = New Connection().banco
                Dim sql = "SELECT Pagamento FROM Movimento where id = @id"
                ' More than one Movimento row with this id makes SingleOrDefault throw; the error
                ' is shown and rethrown.
                Dim result = dbConn.Query(Of DateTime)(sql, New With {.id = IDMovimento}).SingleOrDefault

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Throw
        End Try
    End Function

End Class
