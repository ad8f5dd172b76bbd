' Reads a message holding an eSocial event and its receipt, and turns both into an S1000Mapping
' that it stores once per event id. DeserializeXML drives the flow. GetElement finds each wrapper
' element, and each eSocial subtree is loaded into its own DataSet, so fields are read by table
' and column name. Receipt tables set the timestamp, protocol and return type. Event tables set
' the employer fields and the operation. VerificaRegitroS1000 then decides whether Insert and
' Utils.InsertLog run. On any failure a message box is shown, and the caller gets Nothing or -1.
Imports System.Windows.Forms
Imports System.Xml
Imports BraleLio.ESConsultas
Imports Dapper
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports DevExpress.XtraEditors

Partial Public Class S1000Business

  ''' <summary>
  ''' The input needs an "evento" element and a "recibo" element, each with an "eSocial" descendant.
  ''' The method returns the filled entity. It returns Nothing when parsing fails, when a required
  ''' table or column is missing, or when the event has no id.
  ''' </summary>
  Function DeserializeXML(ByVal xml As String) As S1000Mapping
    Try

      ' Each found element is turned back into text and parsed as a new document. The next
      ' GetElement call then searches only inside that subtree. A search for "eSocial" over the
      ' whole message would stop at the first match, which may belong to the other part. If
      ' "evento" is absent, GetElement returns Nothing and ToString throws, which the Catch
      ' handles.
      Dim XmlDocument = System.Xml.Linq.XDocument.Parse(xml)
      Dim elementS1000 As System.Xml.Linq.XElement = GetElement(XmlDocument, "evento")
      Dim strXmlS1000 As String = elementS1000.ToString()
      Dim XmlDocumentS1000 = System.Xml.Linq.XDocument.Parse(strXmlS1000)
      Dim elementS1000Evento As System.Xml.Linq.XElement = GetElement(XmlDocumentS1000, "eSocial")
      Dim strXmlEventoS1000 As String = elementS1000Evento.ToString()
      Dim XmlDocumentEventoS1000 = System.Xml.Linq.XDocument.Parse(strXmlEventoS1000)
      Dim rwsS1000Evento As New DataSet()
      ' ReadXml infers tables from element names and turns simple child elements and attributes
      ' into columns. A column exists only if some row had that element, which is why optional
      ' fields are checked with Columns.Contains before they are read.
      rwsS1000Evento.ReadXml(XmlDocumentEventoS1000.CreateReader)

      Dim elementReciboS1000 As System.Xml.Linq.XElement = GetElement(XmlDocument, "recibo")
      Dim strXmlReciboS1000 As String = elementReciboS1000.ToString()
      Dim XmlDocumentReciboS1000 = System.Xml.Linq.XDocument.Parse(strXmlReciboS1000)
      Dim elementS1000Recibo As System.Xml.Linq.XElement = GetElement(XmlDocumentReciboS1000, "eSocial")
      Dim strXmlReciboEventoS1000 As String = elementS1000Recibo.ToString()
      Dim XmlDocumentReciboEventoS1000 = System.Xml.Linq.XDocument.Parse(strXmlReciboEventoS1000)
      Dim rwsS1000Recibo As New DataSet()
      rwsS1000Recibo.ReadXml(XmlDocumentReciboEventoS1000.CreateReader)

      Dim objEntity As New S1000Mapping()

      objEntity.Usuario = [Shared].UsuarioBanco
      objEntity.Maquina = System.Environment.MachineName

      ' A missing "recepcao" table makes this For Each throw, so the receipt must contain it. When
      ' there are several rows, the last one sets the value.
      For Each row As DataRow In rwsS1000Recibo.Tables("recepcao").Rows
        Dim protocolo = row("dhRecepcao").ToString
        objEntity.dataHora = protocolo
      Next

      For Each row As DataRow In rwsS1000Recibo.Tables("recepcao").Rows

        If row.Table.Columns.Contains("protocoloEnvioLote") Then
          Dim protocoloEnvio = row("protocoloEnvioLote").ToString
          objEntity.Protocolo = protocoloEnvio
        End If

      Next

      ' The "recibo" table is optional. Without it, numeroRecibo stays empty and the event counts
      ' as rejected below.
      If Not IsNothing(rwsS1000Recibo.Tables("recibo")) Then
        For Each row As DataRow In rwsS1000Recibo.Tables("recibo").Rows
          Dim numRecibo = row("nrRecibo").ToString
          objEntity.numeroRecibo = numRecibo
        Next
      End If

      ' Any non-empty nrRecibo marks success, and the receipt's eSocial XML is kept as the
      ' processing message. Otherwise mensagemProcessamento is left unset.
      If Not String.IsNullOrEmpty(objEntity.numeroRecibo) Then
        objEntity.idTipoRetorno = TipoRetorno.SUCESSO
        objEntity.mensagemProcessamento = strXmlReciboEventoS1000
      Else
        objEntity.idTipoRetorno = TipoRetorno.REJEITADOS
      End If

      ' This is the default operation. The inclusao, alteracao and exclusao blocks below may
      ' overwrite it, in that order, so a later block wins if more than one table is present.
      objEntity.IDOperacao = OperacaoEvento.INCLUSAO

      objEntity.retornoProcessamento = True

      ' The "id" attribute of evtInfoEmpregador becomes a column of this table, which is where the
      ' event id comes from.
      Dim tbInfoEmpregador As DataTable = rwsS1000Evento.Tables("evtInfoEmpregador")
      If Not IsNothing(tbInfoEmpregador) Then
        For Each row As DataRow In tbInfoEmpregador.Rows
          Dim idESocial = row("id").ToString
          objEntity.idESocial = idESocial
        Next

      End If

      ' Exit Function returns the function's default value, Nothing. An event without an id is
      ' therefore neither looked up nor stored, and the caller cannot tell this case from an
      ' exception.
      If String.IsNullOrEmpty(objEntity.idESocial) Then Exit Function

      ' Neither ideEvento nor ideEmpregador is checked for Nothing. If either is absent, the loop
      ' throws and the method returns Nothing through the Catch.
      Dim tbIdeEventoS1000 As DataTable = rwsS1000Evento.Tables("ideEvento")
      For Each row As DataRow In tbIdeEventoS1000.Rows
        objEntity.tpAmb = row("tpAmb").ToString
        objEntity.procEmi = row("procEmi").ToString
        objEntity.verProc = row("verProc").ToString
      Next

      Dim tbIdeEmpregadorS1000 As DataTable = rwsS1000Evento.Tables("ideEmpregador")
      For Each row As DataRow In tbIdeEmpregadorS1000.Rows
        objEntity.tpInsc = row("tpInsc").ToString
        objEntity.nrInsc = row("nrInsc").ToString
      Next


      ' Tables in the DataSet are global by element name. idePeriodo and infoCadastro are
      ' therefore read from the whole event, not from the current inclusao row. Repeated rows
      ' overwrite the same fields, so the last row wins.
      Dim tbInclusao As DataTable = rwsS1000Evento.Tables("inclusao")
      If Not IsNothing(tbInclusao) Then
        For Each row As DataRow In tbInclusao.Rows
          objEntity.IDOperacao = OperacaoEvento.INCLUSAO
          Dim tbIdePeriodoS1000 As DataTable = rwsS1000Evento.Tables("idePeriodo")
          If Not IsNothing(tbIdePeriodoS1000) Then
            For Each rowPeriodo As DataRow In tbIdePeriodoS1000.Rows
              objEntity.IniValid = rowPeriodo("IniValid").ToString
              If rowPeriodo.Table.Columns.Contains("fimValid") Then
                objEntity.fimValid = rowPeriodo("fimValid").ToString
              End If
            Next
          End If
          Dim tbinfoCadastroS1000 As DataTable = rwsS1000Evento.Tables("infoCadastro")
          If Not IsNothing(tbinfoCadastroS1000) Then
            For Each rowCadastro As DataRow In tbinfoCadastroS1000.Rows
              ' classTrib, indDesFolha and indOptRegEletron are read without a column check. If
              ' any of them is missing, an exception is thrown.
              objEntity.classTrib = rowCadastro("classTrib").ToString
              If rowCadastro.Table.Columns.Contains("indCoop") Then
                objEntity.indCoop = rowCadastro("indCoop").ToString
              End If
              If rowCadastro.Table.Columns.Contains("indConstr") Then
                objEntity.indConstr = rowCadastro("indConstr").ToString
              End If
              objEntity.indDesFolha = rowCadastro("indDesFolha").ToString
              If rowCadastro.Table.Columns.Contains("indOpcCP") Then
                objEntity.indOpcCP = rowCadastro("indOpcCP").ToString
              End If
              If rowCadastro.Table.Columns.Contains("indPorte") Then
                objEntity.indPorte = rowCadastro("indPorte").ToString
              End If
              objEntity.indOptRegEletron = rowCadastro("indOptRegEletron").ToString
              If rowCadastro.Table.Columns.Contains("cnpjEFR") Then
                objEntity.cnpjEFR = rowCadastro("cnpjEFR").ToString
              End If
              If rowCadastro.Table.Columns.Contains("dtTrans11096") Then
                ' Converting to a date, formatting as yyyy-MM-dd and converting back drops the
                ' time of day. For example, a value of 10:30 on some date becomes midnight of that
                ' same date.
                objEntity.dtTrans11096 = CDate(CDate(rowCadastro("dtTrans11096")).ToString("yyyy-MM-dd"))
              End If
              Dim tbDadosIsencao As DataTable = rwsS1000Evento.Tables("dadosIsencao")
              If Not IsNothing(tbDadosIsencao) Then
                For Each rowIsencao As DataRow In tbDadosIsencao.Rows
                  objEntity.ideMinLei = rowIsencao("ideMinLei").ToString
                  objEntity.nrCertif = rowIsencao("nrCertif").ToString
                  objEntity.dtEmisCertif = CDate(CDate(rowIsencao("dtEmisCertif")).ToString("yyyy-MM-dd"))
                  objEntity.dtVencCertif = CDate(CDate(rowIsencao("dtVencCertif")).ToString("yyyy-MM-dd"))
                  If rowIsencao.Table.Columns.Contains("nrProtRenov") Then
                    objEntity.nrProtRenov = rowIsencao("nrProtRenov").ToString
                  End If
                  If rowIsencao.Table.Columns.Contains("dtProtRenov") Then
                    objEntity.dtProtRenov = CDate(CDate(rowIsencao("dtProtRenov")).ToString("yyyy-MM-dd"))
                  End If
                  If rowIsencao.Table.Columns.Contains("dtDou") Then
                    objEntity.dtDou = CDate(CDate(rowIsencao("dtDou")).ToString("yyyy-MM-dd"))
                  End If

                  If rowIsencao.Table.Columns.Contains("pagDou") Then
                    ' CInt throws if pagDou is not numeric. The Catch then discards the whole
                    ' entity.
                    objEntity.pagDou = CInt(rowIsencao("pagDou"))
                  End If

                Next

              End If
              ' Only the first infoOrgInternacional row is read. The table is checked for rows,
              ' but the indAcordoIsenMulta column is not checked.
              If Not IsNothing(rwsS1000Evento.Tables("infoOrgInternacional")) AndAlso rwsS1000Evento.Tables("infoOrgInternacional").Rows.Count > 0 Then
                objEntity.indAcordoIsenMulta = CInt(rwsS1000Evento.Tables("infoOrgInternacional").Rows(0)("indAcordoIsenMulta"))
              End If
            Next
          End If
        Next
      End If

      ' Unlike the inclusao block, the operation here is set before the loop. An alteracao table
      ' with no rows still marks the entity as an alteration. infoCadastro is read only when an
      ' idePeriodo table exists.
      Dim tbAlteracao As DataTable = rwsS1000Evento.Tables("alteracao")
      If Not IsNothing(tbAlteracao) Then
        objEntity.IDOperacao = OperacaoEvento.ALTERACAO
        For Each row As DataRow In tbAlteracao.Rows
          Dim tbIdePeriodoS1000 As DataTable = rwsS1000Evento.Tables("idePeriodo")
          If Not IsNothing(tbIdePeriodoS1000) Then
            For Each rowPeriodo As DataRow In tbIdePeriodoS1000.Rows
              objEntity.IniValid = rowPeriodo("IniValid").ToString
              If rowPeriodo.Table.Columns.Contains("fimValid") Then
                objEntity.fimValid = rowPeriodo("fimValid").ToString
              End If
            Next
            Dim tbinfoCadastroS1000 As DataTable = rwsS1000Evento.Tables("infoCadastro")
            If Not IsNothing(tbinfoCadastroS1000) Then
              For Each rowCadastro As DataRow In tbinfoCadastroS1000.Rows
                objEntity.classTrib = rowCadastro("classTrib").ToString
                If rowCadastro.Table.Columns.Contains("indCoop") Then
                  objEntity.indCoop = rowCadastro("indCoop").ToString
                End If
                If rowCadastro.Table.Columns.Contains("indConstr") Then
                  objEntity.indConstr = rowCadastro("indConstr").ToString
                End If
                objEntity.indDesFolha = rowCadastro("indDesFolha").ToString
                If rowCadastro.Table.Columns.Contains("indOpcCP") Then
                  objEntity.indOpcCP = rowCadastro("indOpcCP").ToString
                End If
                If rowCadastro.Table.Columns.Contains("indPorte") Then
                  objEntity.indPorte = rowCadastro("indPorte").ToString
                End If
                objEntity.indOptRegEletron = rowCadastro("indOptRegEletron").ToString
                If rowCadastro.Table.Columns.Contains("cnpjEFR") Then
                  objEntity.cnpjEFR = rowCadastro("cnpjEFR").ToString
                End If
                If rowCadastro.Table.Columns.Contains("dtTrans11096") Then
                  objEntity.dtTrans11096 = CDate(CDate(rowCadastro("dtTrans11096")).ToString("yyyy-MM-dd"))
                End If
                Dim tbDadosIsencao As DataTable = rwsS1000Evento.Tables("dadosIsencao")
                If Not IsNothing(tbDadosIsencao) Then
                  For Each rowIsencao As DataRow In tbDadosIsencao.Rows
                    objEntity.ideMinLei = rowIsencao("ideMinLei").ToString
                    objEntity.nrCertif = rowIsencao("nrCertif").ToString
                    objEntity.dtEmisCertif = CDate(CDate(rowIsencao("dtEmisCertif")).ToString("yyyy-MM-dd"))
                    objEntity.dtVencCertif = CDate(CDate(rowIsencao("dtVencCertif")).ToString("yyyy-MM-dd"))
                    If rowIsencao.Table.Columns.Contains("nrProtRenov") Then
                      objEntity.nrProtRenov = rowIsencao("nrProtRenov").ToString
                    End If
                    If rowIsencao.Table.Columns.Contains("dtProtRenov") Then
                      objEntity.dtProtRenov = CDate(CDate(rowIsencao("dtProtRenov")).ToString("yyyy-MM-dd"))
                    End If
                    If rowIsencao.Table.Columns.Contains("dtDou") Then
                      objEntity.dtDou = CDate(CDate(rowIsencao("dtDou")).ToString("yyyy-MM-dd"))
                    End If
                    If rowIsencao.Table.Columns.Contains("pagDou") Then
                      objEntity.pagDou = CInt(rowIsencao("pagDou"))
                    End If
                  Next

                End If
                If Not IsNothing(rwsS1000Evento.Tables("infoOrgInternacional")) AndAlso rwsS1000Evento.Tables("infoOrgInternacional").Rows.Count > 0 Then
                  objEntity.indAcordoIsenMulta = CInt(rwsS1000Evento.Tables("infoOrgInternacional").Rows(0)("indAcordoIsenMulta"))
                End If
              Next
            End If
          End If
        Next
      End If

      Dim tbExclusao As DataTable = rwsS1000Evento.Tables("exclusao")
      If Not IsNothing(tbExclusao) Then
        For Each row As DataRow In tbExclusao.Rows
          ' An exclusion reads only the validity period. The cadastral fields stay empty unless an
          ' earlier block filled them.
          objEntity.IDOperacao = 4
          Dim tbIdePeriodoS1000 As DataTable = rwsS1000Evento.Tables("idePeriodo")
          If Not IsNothing(tbIdePeriodoS1000) Then
            For Each rowPeriodo As DataRow In tbIdePeriodoS1000.Rows
              objEntity.IniValid = rowPeriodo("IniValid").ToString
              If rowPeriodo.Table.Columns.Contains("fimValid") Then
                objEntity.fimValid = rowPeriodo("fimValid").ToString
              End If
            Next
          End If
        Next

      End If

      If Not IsNothing(objEntity) Then

        ' Insert and log happen only when no S1000 row has this idESocial, so a repeated message
        ' is skipped without notice. A failed lookup returns -1, so the insert is skipped.
        Dim verificaExistenciaS1000 = VerificaRegitroS1000(objEntity.idESocial)
        If verificaExistenciaS1000 = 0 Then
          ' The log entry stores the full evento XML and the receipt's eSocial XML. It is written
          ' only when Insert reports success.
          If Insert(objEntity, objEntity.idTipoRetorno) Then
            Utils.InsertLog(objEntity.idESocial.ToString, "S1000", strXmlS1000, strXmlReciboEventoS1000, objEntity.dataHora, objEntity.Protocolo)
          End If
        End If

      End If

      ' The entity is returned whether or not it was stored. A duplicate or a failed lookup still
      ' yields a filled object.
      Return objEntity

    Catch ex As Exception
      ' The full exception text is shown in a modal box on the calling thread before Nothing is
      ' returned.
      MsgBox(ex.ToString)
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' The search walks the descendant nodes in document order and returns the first element whose
  ''' local name matches exactly, case-sensitive. The namespace is ignored. The result is Nothing
  ''' when no element matches.
  ''' </summary>
  Public Function GetElement(doc As XDocument, elementName As String) As XElement
    For Each n As XNode In doc.DescendantNodes
      If TypeOf n Is XElement Then
        Dim e As XElement = n
        If e.Name.LocalName.Equals(elementName) Then
          Return e
        End If
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Counts the S1000 rows stored for this event id. On a database error it shows the error and
  ''' returns -1, which callers do not read as "not stored".
  ''' </summary>
  Function VerificaRegitroS1000(ByVal idEsocial As String) As Integer
    Try


      ' The connection is closed by Using on every path, including when the query throws.
      Using cn As SqlConnection = New Connection().bancoESocial
        Dim SQL As String = "select count(*) from S1000 where idEsocial = @idEsocial"
        ' Dapper binds the id as a parameter from the anonymous object. A count query returns one
        ' row, so SingleOrDefault yields that count, and 0 means the id is not stored yet.
        Dim result = cn.Query(Of Integer)(SQL, New With {.idEsocial = idEsocial}).SingleOrDefault
        Return result

      End Using
    Catch ex As Exception
      MsgBox(ex.ToString)
      Return -1
    End Try
  End Function

End Class
