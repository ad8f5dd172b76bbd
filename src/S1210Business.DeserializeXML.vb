' Reads and writes S1210 payment events in SQL Server through Dapper. Each method opens its own
' connection from Connection, and most show a message box and return a fallback value on any
' exception. DeserializeXML is the main path: it finds the "evento" and "recibo" elements in a
' response XML, re-parses the eSocial subtree of each, and loads both into DataSets. It then fills
' an S1210Mapping with receipt data, event data and payment lines, and inserts it only when
' VerificaRegitroS1210 reports no existing row. The other methods count and look up rows, sync
' exclusion flags between S3000, S5002 and S1210, and list sent S1210 payment lines that match
' S1200 or S1202 demonstrations.
Imports BraleLio.ExtendedMethods
Imports System.Data.SqlClient
Imports Dapper
Imports System.Xml.Linq
Imports System.Data
Partial Public Class S1210Business


    ''' <summary>
    ''' Counts the ideDmDev rows stored for one idEsocial in the DmDev table of the given event
    ''' code.
    ''' </summary>
    Public Function ContarRegistros(ByVal idEsocial As String, ByVal Evento As String) As Integer
        Try
            Using conn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = ""
                Dim Total As Integer
                ' Only these five codes set a query. Any other code leaves sql empty, Query
                ' throws, and the catch returns 0 after the message box, the same value as a
                ' genuine zero count.
                Select Case Evento
                    Case "S1200"
                        sql = "SELECT Count(ideDmDev) FROM S1200DmDev WHERE idESocial = @idEsocial"
                    Case "S2299"
                        sql = "SELECT Count(ideDmDev) FROM S2299DmDev WHERE idESocial = @idEsocial"
                    Case "S2399"
                        sql = "SELECT Count(ideDmDev) FROM S2399DmDev WHERE idESocial = @idEsocial"
                    Case "S1202"
                        sql = "SELECT Count(ideDmDev) FROM S1202DmDev WHERE idESocial = @idEsocial"
                    Case "S1207"
                        sql = "SELECT Count(ideDmDev) FROM S1207DmDev WHERE idESocial = @idEsocial"
                End Select
                ' COUNT always yields exactly one row, so SingleOrDefault returns that count.
                Total = conn.Query(Of Integer)(sql,
                                               New With {.idEsocial = idEsocial}).SingleOrDefault
                Return Total
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the S1210 row for idEsocial, or Nothing when no row matches. Nothing is also
    ''' returned after a message box when several rows match, because SingleOrDefault throws in that
    ''' case.
    ''' </summary>
    Public Function GetIdesocial(ByVal idEsocial As String) As S1210Mapping
        Try
            Using conn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "select * from s1210 where idEsocial = @idEsocial;"

                Dim ret As S1210Mapping = conn.Query(Of S1210Mapping)(sql,
                                                                     New With {.idEsocial = idEsocial}).SingleOrDefault
                Return ret
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the S1210 row for idEsocial, then counts the S1210 rows that share its receipt number
    ''' and have IDTipoRetorno 3.
    ''' </summary>
    Public Function verificaEnvioEventoRetificado(ByVal idEsocial As String) As Integer
        Try
            Using conn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "select * from S1210 where idEsocial = @idEsocial;"

                ' If no row matches, result is Nothing and reading result.numeroRecibo throws, so
                ' the method ends in the catch and returns 0.
                Dim result As S1210Mapping = conn.Query(Of S1210Mapping)(sql,
                                                                         New With {.idEsocial = idEsocial}).SingleOrDefault

                Dim sql2 As String = "select count(nrRecibo) from S1210 where nrRecibo = @numeroRecibo and IDTipoRetorno = 3   "

                Dim result2 As Integer = conn.Query(Of Integer)(sql2,
                                                                         New With {.numeroRecibo = result.numeroRecibo}).SingleOrDefault


                Return result2

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' For each log entry of event S5002, marks the matching S3000 exclusion for the current
    ''' period, environment and CPF as excluded. It then copies exclusion flags from S1210 or S3000
    ''' back into S5002. It returns Nothing on every path, and a Nothing listLog does nothing.
    ''' </summary>
    Public Function AtualizaExclusaoTotalizadores(ByVal idEsocial As String, ByVal cpf As String, ByVal listLog As List(Of LogXml)) As Object
        Try
            Using conn As SqlConnection = New Connection().bancoESocial

                If Not IsNothing(listLog) Then
                    For Each log In listLog
                        If log.evento = "S5002" Then


                            ' Builds the period as year, hyphen and zero-padded month, so a Mes of
                            ' "3" becomes "…-03" to match the stored perApur text.
                            Dim perApur = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)
                            ' Year, month and environment are concatenated into the SQL text,
                            ' while only cpf is passed as a parameter. When more than one row
                            ' matches, SingleOrDefault throws and the whole method goes to the
                            ' catch.
                            Dim sqls3000 = "SELECT * FROM S3000 " & _
                                "WHERE S3000.tpEvento = 'S-1210' " & _
                                "AND S3000.perApur = '" & perApur & "' " & _
                                "AND s3000.tpAmb = " & [Shared].TipoAmbiente & " AND excluido = 0 and IDTipoRetorno = 1 and cpf = @cpf"

                            Dim s3000 As S3000Mapping = conn.Query(Of S3000Mapping)(sqls3000,
                                                                                 New With {.cpf = cpf}).SingleOrDefault
                            ' Only an S3000 row that is still active and has return type 1 is
                            ' flagged. Running this again finds no row because excluido is then 1.
                            If Not IsNothing(s3000) Then
                                Dim excluirI = "update S3000 set excluido = 1 where S3000.idEsocialEvento = @idEsocialEvento"
                                Dim resultI = conn.Execute(excluirI,
                                                           New With {.idEsocialEvento = s3000.IDesocialEvento}) <> 0
                            End If

                            ' Selects every S5002 row whose excluido differs from the linked S1210
                            ' or S3000 row. With a LEFT JOIN that finds no match, the comparison
                            ' with NULL is not true, so that side never selects the row on its
                            ' own.
                            Dim sqls5002 As String = "SELECT s5002.idesocial, s5002.IDEvento, " & _
                                "s5002.IDEsocialEvento, s5002.excluido AS s5002Excluido, " & _
                                "s1210.excluido AS s1210excluido, " & _
                                           "S3000.excluido AS S3000excluido " & _
                                                   "FROM s5002 " & _
                                                         "LEFT JOIN s1210 ON " & _
                                                         "s1210.idESocial = s5002.IDEsocialEvento " & _
                                                         "LEFT JOIN s3000 ON " & _
                                                         "s5002.IDEsocialEvento = S3000.idesocial " & _
                                                         "WHERE( s5002.excluido <> s1210.excluido) " & _
                                                         "OR ( s5002.excluido <> S3000.excluido)"

                            Dim listS5002 = conn.Query(Of S5002ControleExclusao)(sqls5002,
                                                                                New With {.idEsocialEvento = idEsocial}).ToList

                            ' The S5002 row's own idEvento decides which joined flag is copied, so
                            ' S5002 ends up mirroring its source event's exclusion state.
                            For Each s5002 In listS5002
                                If s5002.idEvento = "S1210" Then


                                    Dim sqlS1210 As String = "update S5002 set excluido = @excluido where idEsocial = @id"
                                    Dim ResultS1210 As Boolean = conn.Execute(sqlS1210,
                                                                        New With {.excluido = s5002.S1210Excluido,
                                                                       .id = s5002.idEsocial}) <> 0
                                End If

                                ' Same update as above, but takes the flag from the S3000 join for
                                ' S5002 rows produced by an S3000 event.
                                If s5002.idEvento = "S3000" Then

                                    Dim sqlUpdateS3000 As String = "update S5002 set excluido = @excluido where idEsocial = @id"
                                    Dim ResultS3000 As Boolean = conn.Execute(sqlUpdateS3000,
                                                                        New With {.excluido = s5002.S3000Excluido,
                                                                       .id = s5002.idEsocial}) <> 0
                                End If

                            Next
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses a transmission response into an S1210Mapping and stores it if new. A missing
    ''' "evento", "recibo" or "eSocial" element makes GetElement return Nothing, and the following
    ''' ToString throws, so the method returns Nothing after a message box.
    ''' </summary>
    Public Function DeserializeXML(ByVal xml As String) As S1210Mapping
        Try
            Dim xDoc As XDocument = System.Xml.Linq.XDocument.Parse(xml)
            ' GetElement matches on local name only, so the first "evento" in document order is
            ' used whatever its namespace.
            Dim xElEvento As XElement = GetElement(xDoc, "evento")
            Dim respostaYmlEventoSemNameSpace = xElEvento.ToString
            ' Serialising the found element and parsing it again gives a standalone document for
            ' the next GetElement call and for ReadXml.
            Dim xDocEventoSemNameSpace As XDocument = System.Xml.Linq.XDocument.Parse(respostaYmlEventoSemNameSpace)
            Dim xElEvento2 As XElement = GetElement(xDocEventoSemNameSpace, "eSocial")
            Dim SemNameSpace = xElEvento2.ToString
            Dim xDocSemNameSpace As XDocument = System.Xml.Linq.XDocument.Parse(SemNameSpace)
            Dim dsEvento As New DataSet
            ' ReadXml infers one DataTable per complex or repeated element. The tables are later
            ' fetched by element name, such as "evtPgtos", "ideEvento", "ideBenef" and "infoPgto".
            dsEvento.ReadXml(xDocSemNameSpace.CreateReader())

            Dim xElRecibo As XElement = GetElement(xDoc, "recibo")
            Dim respostaYml = xElRecibo.ToString
            Dim xDocRecibo As XDocument = System.Xml.Linq.XDocument.Parse(respostaYml)
            Dim xElRecibo2 As XElement = GetElement(xDocRecibo, "eSocial")
            Dim xmlRecibo = xElRecibo2.ToString
            Dim xDocReciboSemNameSpace As XDocument = System.Xml.Linq.XDocument.Parse(xmlRecibo)
            Dim dsRecibo As New DataSet
            dsRecibo.ReadXml(xDocReciboSemNameSpace.CreateReader())


            'dataset utilizado para pegar dados do XML

            Dim mapping As New S1210Mapping
            mapping.Usuario = [Shared].UsuarioBanco
            mapping.Maquina = System.Environment.MachineName


            ' Each loop keeps only the last row's value. If the "recepcao" table is absent, Rows
            ' on Nothing throws and the method returns Nothing.
            Dim TabelaRecibo As DataTable = dsRecibo.Tables("recepcao")
            For Each LinhaRecibo As DataRow In TabelaRecibo.Rows
                Dim dhrecepcao = LinhaRecibo.Item("dhRecepcao").ToString
                mapping.dataHora = CDate(dhrecepcao)
            Next
            ' Reads the same "recepcao" table again, this time for the batch protocol.
            Dim Tabelaprotocolo As DataTable = dsRecibo.Tables("recepcao")
            For Each Linhaprotocolo As DataRow In Tabelaprotocolo.Rows
                Dim protocoloEnvioLoteID = Linhaprotocolo.Item("protocoloEnvioLote").ToString
                mapping.Protocolo = protocoloEnvioLoteID
            Next


            Dim Tabelarecibo2 As DataTable = dsRecibo.Tables("recibo")
            ' Only the "recibo" table is checked for Nothing, because a rejected response can lack
            ' a receipt number.
            If Not IsNothing(Tabelarecibo2) Then
                For Each LinhaRecibo2 As DataRow In Tabelarecibo2.Rows
                    Dim numeroRecibo = LinhaRecibo2.Item("nrRecibo").ToString
                    mapping.numeroRecibo = numeroRecibo
                Next
            End If

            ' A non-empty receipt number marks success and keeps the receipt XML as the processing
            ' message. Without one the event is marked rejected and no message is stored.
            If Not String.IsNullOrEmpty(mapping.numeroRecibo) Then
                mapping.idTipoRetorno = TipoRetorno.SUCESSO
                mapping.mensagemProcessamento = xmlRecibo
            Else
                mapping.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            mapping.excluido = False
            mapping.IDOperacao = OperacaoEvento.INCLUSAO
            mapping.retornoProcessamento = True

            ' The id attribute of evtPgtos becomes IdESocial. It must be set before the infoPgto
            ' loop below, which copies it into each payment line.
            Dim TabelaEvtPgtos As DataTable = dsEvento.Tables("evtPgtos")
            For Each LinhaevtPgtos As DataRow In TabelaEvtPgtos.Rows
                Dim id = LinhaevtPgtos.Item("id").ToString
                mapping.IdESocial = id
            Next

            Dim TabelaIdeEvento As DataTable = dsEvento.Tables("ideEvento")
            For Each LinhaIdeEvento As DataRow In TabelaIdeEvento.Rows
                ' CInt and CDate on the text values throw on non-numeric or invalid input, which
                ' aborts the whole parse.
                Dim indRetif = CInt(LinhaIdeEvento.Item("indRetif").ToString)
                Dim perApur = LinhaIdeEvento.Item("perApur").ToString
                Dim tpAmb = CInt(LinhaIdeEvento.Item("tpAmb").ToString)
                Dim procEmi = CInt(LinhaIdeEvento.Item("procEmi").ToString)
                Dim verProc = LinhaIdeEvento.Item("verProc").ToString
                mapping.indRetif = indRetif
                mapping.perApur = perApur
                mapping.tpAmb = tpAmb
                mapping.procEmi = procEmi
                mapping.verProc = verProc
            Next

            Dim TabelaIdebenef As DataTable = dsEvento.Tables("ideBenef")
            For Each LinhaIdebenef As DataRow In TabelaIdebenef.Rows
                Dim Cpf = LinhaIdebenef.Item("cpfBenef").ToString
                mapping.Cpf = Cpf
                ' The beneficiary name comes from S1200 payroll data looked up by CPF, and is done
                ' once per ideBenef row.
                mapping.nome = New S1200Business().BuscaNomeFolhaCpf(mapping.Cpf)
            Next

            Dim listaInfoPgto As New List(Of S1210InfoPgto)
            Dim TabelaInfoPgto As DataTable = dsEvento.Tables("infoPgto")

            ' Each infoPgto row becomes one S1210InfoPgto linked to the event by IdESocial. vrLiq
            ' goes through the ConvertStringToDecimalDataObject extension.
            For Each LinhaInfoPgto As DataRow In TabelaInfoPgto.Rows
                Dim infoPgto As New S1210InfoPgto

                infoPgto.IDEsocial = mapping.IdESocial
                infoPgto.dtPgto = CDate(LinhaInfoPgto.Item("dtPgto").ToString)
                infoPgto.tpPgto = CInt(LinhaInfoPgto.Item("tpPgto").ToString)
                infoPgto.perRef = LinhaInfoPgto.Item("perRef").ToString
                infoPgto.ideDmDev = LinhaInfoPgto.Item("ideDmDev").ToString
                infoPgto.vrLiq = LinhaInfoPgto.Item("vrLiq").ToString.ConvertStringToDecimalDataObject

                listaInfoPgto.Add(infoPgto)

            Next

            mapping.listaInfoPgto = listaInfoPgto

            If Not IsNothing(mapping) Then
                ' Insert runs only when the count is exactly 0, and AndAlso skips it otherwise. A
                ' failed count (-1) or an existing row therefore leaves the database untouched,
                ' and the mapping is still returned. The log is written only when Insert returns a
                ' non-zero value.
                Dim S1210Inserido As Integer = VerificaRegitroS1210(mapping.IdESocial)
                If S1210Inserido = 0 AndAlso Insert(mapping, mapping.idTipoRetorno.Value) <> 0 Then
                    ' The log keeps both the event XML and the receipt XML together with the
                    ' reception time and protocol.
                    Utils.InsertLog(mapping.IdESocial.ToString, "S1210", respostaYmlEventoSemNameSpace, xmlRecibo, mapping.dataHora, mapping.Protocolo)
                End If
            End If

            Console.WriteLine("IdESocial = " & mapping.IdESocial & "| Cpf = " & mapping.Cpf & " | PerApur = " & mapping.perApur)

            Return mapping


        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks every descendant node in document order and returns the first element whose local name
    ''' equals elementName, ignoring namespaces. Returns Nothing when none matches.
    ''' </summary>
    Public Function GetElement(ByVal doc As XDocument, ByVal elementName As String) As XElement
        For Each node As XNode In doc.DescendantNodes
            If TypeOf node Is XElement Then
                Dim element As XElement = DirectCast(node, XElement)
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 when no row exists and -1 when the query fails.
    ''' </summary>
    Public Function VerificaRegitroS1210(ByVal idEsocial As String) As Integer
        Try
            Using conn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "select count(*) from s1210 where idEsocial = @idEsocial"
                ' COUNT(*) gives 0 or more, so callers must treat only 0 as "not yet stored",
                ' because -1 also means the check failed.
                Dim qtdIEsocial As Integer = conn.Query(Of Integer)(sql,
                                                                    New With {.idEsocial = idEsocial}).SingleOrDefault
                Return qtdIEsocial
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Lists distinct CPF, perRef and ideDmDev triples of S1210 payment lines that match an S1200
    ''' demonstration by CPF, by period equal to perRef, and by ideDmDev. Both events must be not
    ''' excluded, in the current environment and with return type 1, and results are ordered by
    ''' perRef. On error it returns an empty list.
    ''' </summary>
    Public Function ContarEnviados1200() As List(Of S1210InfoPgto)
        Try
            Using conn As SqlConnection = New Connection().bancoESocial
                Dim sql = "SELECT DISTINCT S1210.cpf, S1210InfoPgto.perRef, S1210InfoPgto.ideDmDev " & _
                           "FROM S1200 INNER JOIN S1200Dmdev ON S1200.idESocial = S1200Dmdev.idEsocial INNER JOIN S1210 ON S1200.cpf = S1210.Cpf " & _
                           "INNER JOIN S1210InfoPgto ON S1210.idESocial = S1210InfoPgto.idesocial " & _
                           "AND S1200.perApur = S1210InfoPgto.perRef " & _
                           "AND S1210InfoPgto.ideDmDev = S1200Dmdev.ideDmDev " & _
                           "WHERE S1200.excluido <> 1 AND S1200.tpAmb = " & [Shared].TipoAmbiente & " AND S1200.IDTipoRetorno = 1 " & _
                           "AND S1210.excluido <> 1 AND S1210.tpAmb = " & [Shared].TipoAmbiente & " AND S1210.IDTipoRetorno = 1 " & _
                           "ORDER BY S1210InfoPgto.perRef"

                Dim RetornoEnviados = conn.Query(Of S1210InfoPgto)(sql).ToList
                Return RetornoEnviados
            End Using
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
            Dim RetornoEnviados As New List(Of S1210InfoPgto)
            Return RetornoEnviados
        End Try
    End Function

    ''' <summary>
    ''' Same matching as ContarEnviados1200 but against S1202. There is no IDTipoRetorno filter and
    ''' no ordering, so rejected events are included and row order is not defined.
    ''' </summary>
    Public Function ContarEnviados1202() As List(Of S1210InfoPgto)
        Try
            Using conn As SqlConnection = New Connection().bancoESocial
                Dim sql = "SELECT DISTINCT S1210.cpf, S1210InfoPgto.perRef, S1210InfoPgto.ideDmDev " & _
                           "FROM S1202 INNER JOIN S1202Dmdev ON S1202.idESocial = S1202Dmdev.idEsocial INNER JOIN S1210 ON S1202.cpf = S1210.Cpf " & _
                           "INNER JOIN S1210InfoPgto ON S1210.idESocial = S1210InfoPgto.idesocial " & _
                           "AND S1202.perApur = S1210InfoPgto.perRef " & _
                           "AND S1210InfoPgto.ideDmDev = S1202Dmdev.ideDmDev " & _
                           "WHERE S1202.excluido <> 1 AND S1202.tpAmb = " & [Shared].TipoAmbiente & _
                           " AND S1210.excluido <> 1 AND S1210.tpAmb = " & [Shared].TipoAmbiente & ""

                Dim RetornoEnviados = conn.Query(Of S1210InfoPgto)(sql).ToList
                Return RetornoEnviados
            End Using
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
            Dim RetornoEnviados As New List(Of S1210InfoPgto)
            Return RetornoEnviados
        End Try
    End Function

    ''' <summary>
    ''' Reads the import date for the current environment. When no row exists, SingleOrDefault on
    ''' Date yields the default Date value rather than Nothing. Nothing is returned only after an
    ''' exception, including when several rows match.
    ''' </summary>
    Public Function DateImportacaoOutroSisitema() As Date?
        Try
            Using conn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "Select dataImportacao from valoresParametros where tpAmb = " & [Shared].TipoAmbiente & ""
                Dim resultData As Date = conn.Query(Of Date)(sql).SingleOrDefault
                Return resultData
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the banco connection instead of bancoESocial to read every Movimento row, aliasing
    ''' Pagamento to dataPagamento for mapping. Unlike the other methods, it returns an empty list
    ''' on error without a message box.
    ''' </summary>
    Public Function BuscaListaMovimento() As List(Of BuscaMovimento)
        Try
            Using conn As SqlConnection = New Connection().banco
                Dim BuscasqlMovimento As String = "SELECT id, Pagamento as dataPagamento, IDTipoCalculo FROM Movimento"
                Dim BuscaMovimentos As List(Of BuscaMovimento) = conn.Query(Of BuscaMovimento)(BuscasqlMovimento).ToList
                Return BuscaMovimentos
            End Using
        Catch ex As Exception
            Dim BuscaMovimentos As New List(Of BuscaMovimento)
            Return BuscaMovimentos
        End Try
    End Function

End Class
