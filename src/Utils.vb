' Supports an eSocial submission client. It keeps send and return XML per event id in the logXML
' table, signs event XML with a certificate from the current user's Windows store, places signed
' events into a local batch file and validates them against XSD files. It also reads employer
' settings and sync history from SQL Server and MySQL. The XML flow runs through fixed working
' files: CriarPastaXml sets CaminhoPastaXml and CriaArquivosXml creates the files there; Envelopar
' copies eventoSigned.xml into loteEventos.xml and logs it through GravaLOG; VerificaXml then
' finds that event in loteEventos.xml by Id and validates it, sharing the instance fields
' msgValidaXml and tagErros with its validation handler. Most methods catch their own exceptions,
' show a message box or flyout, and return Nothing, False or an empty string instead of throwing.
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml.Schema
Imports Dapper
Imports System.Data.SqlClient
Imports Microsoft.Win32

Public Class Utils
    ''' <summary>
    ''' Reset to an empty string at the start of each VerificaXml call. The validation handler then
    ''' appends one line-framed block per warning or error, so after validation it holds every
    ''' message in the order the reader raised them.
    ''' </summary>
    Private msgValidaXml As String 'Propriedade que guardará os erros durante a validação do xsd
    ''' <summary>
    ''' Filled only on errors, not warnings, with the name taken from the event sender. VerificaXml
    ''' hands this same list object to its result and never clears it, so a Utils instance reused
    ''' for several validations also returns names from earlier runs.
    ''' </summary>
    Private tagErros As New List(Of String)
    ''' <summary>
    ''' IDOperacao values, numbered as the rows SysTabela seeds in Operacao.
    ''' </summary>
    Public Enum OperacaoEvento
        INCLUSAO = 1
        ALTERACAO = 2
    End Enum
    ''' <summary>
    ''' idTipoRetorno values, numbered as the rows SysTabela seeds in tiposRetorno; NAO_GERADO is
    ''' "Aguardando Envio".
    ''' </summary>
    Public Enum TipoRetorno
        SUCESSO = 1
        REJEITADOS = 2
        ''' <summary>
        ''' New rows written by GravaLOG store the literal 3 in IDTipoRetorno, which is this member,
        ''' while InsertLog stores 1, which is SUCESSO.
        ''' </summary>
        AGUARDANDO_PROCESSAMENTO = 3
        NAO_GERADO = 4
    End Enum
    ''' <summary>
    ''' Keeps only the digits: "12.345.678/0001-95" gives "12345678000195", and Nothing gives "".
    ''' </summary>
    Shared Function RetornaSomenteNumeros(ByVal texto As String) As String
        Return New String(If(texto, "").Where(Function(c) Char.IsDigit(c)).ToArray())
    End Function
    ''' <summary>
    ''' Returns the logXML send XML for id only if it parses as XML. No row, a NULL column,
    ''' malformed XML and a connection error all end in the catch and give Nothing with no message
    ''' shown, so callers cannot tell these cases apart.
    ''' </summary>
    Function RetornaXLMEnvio(ByVal id As String) As String
        Try
            Dim CnnStr As String = ""
            ' Only the connection string is taken from bancoESocial. That connection is disposed
            ' at once, and a fresh SqlConnection is opened and closed below, so this method
            ' controls its own connection state.
            Using Cnn As SqlConnection = New Connection().bancoESocial
                CnnStr = Cnn.ConnectionString
            End Using
            Dim result2 As Object = Nothing
            Using Cnn2 As SqlConnection = New SqlConnection(CnnStr)
                Dim Cmd2 As New SqlCommand("SELECT xml_envio FROM logXML WHERE id = @id", Cnn2)
                Cmd2.Parameters.Add("@id", SqlDbType.NVarChar).Value = id
                If Cnn2.State = ConnectionState.Closed Then Cnn2.Open()
                result2 = Cmd2.ExecuteScalar
                Cnn2.Close()
            End Using

            Dim xml As New XmlDocument
            ' The parsed document is thrown away; loading only checks well-formedness. Any
            ' XmlException sends control to the catch, so a damaged stored value comes back as
            ' Nothing rather than as text.
            xml.LoadXml(result2)
            RetornaXLMEnvio = CType(result2, String)
        Catch ex As Exception
            RetornaXLMEnvio = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same contract as RetornaXLMEnvio, for the xml_retorno column, but through Dapper, which
    ''' opens the closed connection itself and closes it again. SingleOrDefault throws when more
    ''' than one row has the id, and that case also ends as Nothing.
    ''' </summary>
    Function RetornaXLMRetorno(ByVal id As String) As String
        Try
            Using cnn As SqlConnection = New Connection().bancoESocial
                Dim Sql = "SELECT xml_retorno FROM logXML WHERE id = @id"
                Dim xml = cnn.Query(Of String)(Sql, New With {.id = id}).SingleOrDefault()
                Dim doc As New XmlDocument()
                doc.LoadXml(xml)
                Return xml
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Records send and return XML for one event id in logXML. It first inserts any LogXml rows
    ''' from listaLogXml whose ids are not yet present, then either updates the existing row for id
    ''' or inserts a new one. It returns True only when a new row for id is inserted. An update, a
    ''' new id with both documents Nothing, or an error returns False, and an error is also shown in
    ''' a message box.
    ''' </summary>
    Function GravaLOG(ByVal id As String, ByVal evento As String, ByVal xml_envio As XmlDocument, ByVal xml_retorno As XmlDocument, Optional ByVal IDTipoRetono As Integer? = Nothing, Optional listaLogXml As List(Of LogXml) = Nothing) As Boolean
        Dim Cnn As SqlConnection = Nothing
        Try
            Dim strCnn As String = ""
            ' As in RetornaXLMEnvio, only the connection string is copied. Cnn is built from it
            ' and owned by this method, and the Finally block disposes it on every path.
            Using CnnAux As SqlConnection = New Connection().bancoESocial
                strCnn = CnnAux.ConnectionString
            End Using

            Cnn = New SqlConnection(strCnn)
            Dim Cmd As SqlCommand
            Dim count As Integer = 0
            Using Cnn3 = New Connection().bancoESocial
                ' count is read once, before the list loop runs, and decides below whether the row
                ' for id is updated (count > 0) or inserted.
                count = Cnn3.Query(Of Integer)("SELECT COUNT(*) FROM logXML WHERE id = @id", New With {.id = id}).FirstOrDefault()
            End Using

            If Not IsNothing(listaLogXml) Then
                ' Each list entry gets its own connection and is inserted only when its id is
                ' absent, so the list never overwrites existing log rows. The entry's own
                ' properties supply every parameter except dataHora.
                For Each log As LogXml In listaLogXml
                    Using cnnLog = New Connection().bancoESocial
                        Dim sqlLog = "Select count(*) from logXml where id = @id"
                        ' The anonymous object written as {log.id} infers a property named id,
                        ' which Dapper binds to @id.
                        Dim counLogId = cnnLog.Query(Of Integer)(sqlLog, New With {log.id}).SingleOrDefault()
                        If counLogId = 0 Then
                            ' dataHora is concatenated into the SQL as a yyyy-MM-dd HH:mm:ss
                            ' literal from this machine's local clock. It is not taken from the
                            ' database server or from the LogXml object.
                            Dim sqlInserirLog = "INSERT INTO logXML( evento, xml_envio, xml_retorno, id, dataHora, usuario, maquina, IDTipoAmbiente, IDTipoRetorno, protocolo) VALUES ( @evento, @xml_envio, @xml_retorno, @id, '" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "', @usuario, @maquina, @IDTipoAmbiente, @IDTipoRetorno, @protocolo );"
                            cnnLog.Execute(sqlInserirLog, log) ' 1 Registro inserido, 0 Erro ao inserir
                        End If
                    End Using
                Next
            End If
            ' Existing row: each document that was passed overwrites only its own column, in a
            ' separate UPDATE, with Cnn opened and closed around each statement. A Nothing
            ' document leaves its column untouched.
            If count > 0 Then
                If Not IsNothing(xml_envio) Then
                    ' COALESCE keeps the stored status when no IDTipoRetono is given, because
                    ' @tipo is then DBNull. For example, a row at 3 updated with Nothing stays 3,
                    ' and the same row updated with 1 becomes 1.
                    Cmd = New SqlCommand("UPDATE logXML SET xml_envio = @xml, idTipoRetorno = COALESCE(@tipo, idTipoRetorno) WHERE id = @id", Cnn)
                    Cmd.Parameters.Add("@id", SqlDbType.NVarChar).Value = id
                    Cmd.Parameters.Add("@tipo", SqlDbType.Int).Value = If(IDTipoRetono.HasValue, CObj(IDTipoRetono.Value), DBNull.Value)
                    ' The document is passed as a SqlXml value read from its InnerXml through an
                    ' XmlTextReader, so the parameter has the SQL xml type rather than plain text.
                    Cmd.Parameters.Add("@xml", SqlDbType.Xml).Value = New SqlTypes.SqlXml(New XmlTextReader(xml_envio.InnerXml, XmlNodeType.Document, Nothing))
                    If Cnn.State = ConnectionState.Closed Then Cnn.Open()
                    Cmd.ExecuteNonQuery()
                    Cnn.Close()
                End If

                If Not IsNothing(xml_retorno) Then
                    Cmd = New SqlCommand("UPDATE logXML SET xml_retorno = @xml, idTipoRetorno = COALESCE(@tipo, idTipoRetorno)  WHERE id = @id", Cnn)
                    Cmd.Parameters.Add("@id", SqlDbType.NVarChar).Value = id
                    Cmd.Parameters.Add("@tipo", SqlDbType.Int).Value = If(IDTipoRetono.HasValue, CObj(IDTipoRetono.Value), DBNull.Value)
                    Cmd.Parameters.Add("@xml", SqlDbType.Xml).Value = New SqlTypes.SqlXml(New XmlTextReader(xml_retorno.InnerXml, XmlNodeType.Document, Nothing))
                    If Cnn.State = ConnectionState.Closed Then Cnn.Open()
                    Cmd.ExecuteNonQuery()
                    Cnn.Close()
                End If
                ' False here means the row already existed and its columns were updated. Callers
                ' that need to know whether an insert happened must test for True.
                Return False
            Else
                ' New row: the branch is chosen by which documents are present. Each of the three
                ' inserts stamps IDTipoRetorno 3 and takes the environment from TipoAmbiente,
                ' concatenated into the SQL text. The IDTipoRetono argument is not used on insert.
                If Not IsNothing(xml_envio) And IsNothing(xml_retorno) Then
                    Cmd = New SqlCommand("INSERT INTO logXML (id, evento, xml_envio, dataHora, usuario, maquina, IDTipoAmbiente, IDTipoRetorno) VALUES (@id, @evento, @xml," & "'" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "', @usuario, @maquina," & TipoAmbiente & ",3)", Cnn)
                    Cmd.Parameters.Add("@id", SqlDbType.NVarChar).Value = id
                    Cmd.Parameters.Add("@evento", SqlDbType.VarChar).Value = evento
                    ' A Nothing UsuarioBanco is stored as an empty string. In these inserts the
                    ' machine column comes from Environment.MachineName.
                    Cmd.Parameters.Add("@usuario", SqlDbType.NVarChar).Value = If(UsuarioBanco, "")
                    Cmd.Parameters.Add("@maquina", SqlDbType.NVarChar).Value = Environment.MachineName
                    Cmd.Parameters.Add("@xml", SqlDbType.Xml).Value = New SqlTypes.SqlXml(New XmlTextReader(xml_envio.InnerXml, XmlNodeType.Document, Nothing))
                    If Cnn.State = ConnectionState.Closed Then Cnn.Open()
                    Cmd.ExecuteNonQuery()
                    Cnn.Close()
                    Return True
                End If

                If Not IsNothing(xml_retorno) And IsNothing(xml_envio) Then
                    Cmd = New SqlCommand("INSERT INTO logXML (id, evento, xml_retorno, dataHora, usuario, maquina, IDTipoAmbiente, IDTipoRetorno) VALUES (@id, @evento, @xml," & "'" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "', @usuario, @maquina," & TipoAmbiente & ",3)", Cnn)
                    Cmd.Parameters.Add("@id", SqlDbType.NVarChar).Value = id
                    Cmd.Parameters.Add("@evento", SqlDbType.VarChar).Value = evento
                    Cmd.Parameters.Add("@usuario", SqlDbType.NVarChar).Value = If(UsuarioBanco, "")
                    Cmd.Parameters.Add("@maquina", SqlDbType.NVarChar).Value = Environment.MachineName
                    Cmd.Parameters.Add("@xml", SqlDbType.Xml).Value = New SqlTypes.SqlXml(New XmlTextReader(xml_retorno.InnerXml, XmlNodeType.Document, Nothing))
                    If Cnn.State = ConnectionState.Closed Then Cnn.Open()
                    Cmd.ExecuteNonQuery()
                    Cnn.Close()
                    Return True
                End If
                ' Both documents present: @xml1 binds the send XML and @xml2 the return XML,
                ' matching the column order of the INSERT.
                If Not IsNothing(xml_retorno) And Not IsNothing(xml_envio) Then
                    Cmd = New SqlCommand("INSERT INTO logXML (id, evento, xml_envio, xml_retorno, dataHora, usuario, maquina, IDTipoAmbiente, IDTipoRetorno) VALUES (@id, @evento, @xml1, @xml2," & "'" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "', @usuario, @maquina, " & TipoAmbiente & ",3)", Cnn)
                    Cmd.Parameters.Add("@id", SqlDbType.NVarChar).Value = id
                    Cmd.Parameters.Add("@evento", SqlDbType.VarChar).Value = evento
                    Cmd.Parameters.Add("@usuario", SqlDbType.NVarChar).Value = If(UsuarioBanco, "")
                    Cmd.Parameters.Add("@maquina", SqlDbType.NVarChar).Value = Environment.MachineName
                    Cmd.Parameters.Add("@xml1", SqlDbType.Xml).Value = New SqlTypes.SqlXml(New XmlTextReader(xml_envio.InnerXml, XmlNodeType.Document, Nothing))
                    Cmd.Parameters.Add("@xml2", SqlDbType.Xml).Value = New SqlTypes.SqlXml(New XmlTextReader(xml_retorno.InnerXml, XmlNodeType.Document, Nothing))
                    If Cnn.State = ConnectionState.Closed Then Cnn.Open()
                    Cmd.ExecuteNonQuery()
                    Cnn.Close()
                    Return True
                End If
            End If
            ' Reached only for a new id when both xml_envio and xml_retorno are Nothing. In that
            ' case no row for id is written.
            Return False
        Catch ex As Exception
            ' The full exception text is shown to the user instead of propagating, so callers only
            ' ever see False.
            MsgBox(ex.ToString(), MsgBoxStyle.Critical)
            Return False
        Finally
            ' Cnn is not in a Using block, so this Finally is what disposes it, whichever branch
            ' returned.
            If Cnn IsNot Nothing Then Cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds an event id from "ID1", then the first tamanho characters of cnpj right-padded with
    ''' zeros to 14, then the current local date as yyyyMMdd and the time as HHmmss, 31 characters
    ''' in all. The string ends at the seconds, so two calls with the same cnpj within one second
    ''' return the same id.
    ''' </summary>
    Shared Function GetID(ByVal cnpj As String, Optional tamanho As Integer = 8) As String
        Try
            ' Example: cnpj "12345678000195" with the default tamanho 8 gives the inscription part
            ' "12345678000000", while tamanho 14 keeps all 14 digits. A cnpj shorter than tamanho
            ' makes Substring throw, and control goes to the catch.
            Dim st As String = "ID1" & cnpj.Substring(0, tamanho).PadRight(14, "0") & Today.Year & Today.Month.ToString.PadLeft(2, "0") & Today.Day.ToString.PadLeft(2, "0") & Now.Hour.ToString.PadLeft(2, "0") & Now.Minute.ToString.PadLeft(2, "0") & Now.Second.ToString.PadLeft(2, "0")
            'iDevento  String  Dtype  nmCampo Descricao   Tamanho     Valores     Obs
            '22 - 36	9(14)	inscrição do empregador  	    Número Inscrição empregador
            '37 - 44	9(8)	data (ano/mes/dia) do lote	    Verificação: com base na data do sistema
            '45 - 50	9(6)	hora/min do lote    	        Verificação: com base na data do sistema
            '51 – 55	X(5)	sequencial  	                Verificação: (“ID2”)

            Return st
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Shows a modal DevExpress flyout over PrincipalForm and returns the DialogResult of the
    ''' button pressed. YesNo gives Sim/Cancelar mapped to Yes/No. RetryCancel gives Tentar
    ''' Novamente/Cancelar mapped to Retry/Cancel. Every other style, including the default
    ''' OkCancel, gives a single Ok button. If showing the flyout throws, None is returned.
    ''' </summary>
    Shared Function MsgBox10(cabecalho As String, mensagem As String, Optional botoes As MsgBoxStyle = MsgBoxStyle.OkCancel) As DialogResult
        Try
            Dim action = New DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutAction() With {.Caption = cabecalho, .Description = mensagem}
            Dim flyoutResult As DialogResult
            If botoes = MsgBoxStyle.YesNo Then
                Dim cmdSim = New DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutCommand() With {.Text = "Sim", .Result = DialogResult.Yes}
                Dim cmdNao = New DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutCommand() With {.Text = "Cancelar", .Result = DialogResult.No}
                action.Commands.Add(cmdSim)
                action.Commands.Add(cmdNao)
            ElseIf botoes = MsgBoxStyle.RetryCancel Then
                Dim cmdsim = New DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutCommand() With {.Text = "Tentar Novamente", .Result = DialogResult.Retry}
                Dim cmdCancel = New DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutCommand() With {.Text = "Cancelar", .Result = DialogResult.Cancel}
                action.Commands.Add(cmdsim)
                action.Commands.Add(cmdCancel)
            Else
                Dim cmdOk = New DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutCommand() With {.Text = "Ok", .Result = DialogResult.OK}
                action.Commands.Add(cmdOk)
            End If
            Dim properties = New DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutProperties With {.ButtonSize = New Size(100, 40), .Style = DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutStyle.Popup}
            ' canCloseFunc is passed as the closing predicate, so the flyout stays open while the
            ' result is None and closes on any button's result.
            flyoutResult = DevExpress.XtraBars.Docking2010.Customization.FlyoutDialog.Show(PrincipalForm, action, properties, AddressOf canCloseFunc)

            Return flyoutResult
        Catch ex As Exception
            Return DialogResult.None
        End Try
    End Function
    Private Shared Function canCloseFunc(ByVal parameter As DialogResult) As Boolean
        ' return true if the flyout can be closed 
        Return parameter <> System.Windows.Forms.DialogResult.None
    End Function
    ''' <summary>
    ''' Signs the XML file FileName with an enveloped RSA-SHA256 XML signature over the whole
    ''' document and saves it to SignedFileName. The key and embedded certificate come from
    ''' GetCertificateBySubject. Returns True on success; any failure is shown in a flyout and
    ''' returns False.
    ''' </summary>
    Function AssinaXML(ByVal FileName As String, ByVal SignedFileName As String, ByVal Certificado As String) As Boolean
        Try

            'Retorna o certificado digital selecionado
            Dim cert As X509Certificate2 = GetCertificateBySubject(Certificado)

            ' If GetCertificateBySubject finds nothing, it has already shown its own message and
            ' returned Nothing. The first use of cert, reading its private key, then throws into
            ' the catch, and a second message follows.
            Dim doc As New XmlDocument()

            ' PreserveWhitespace must be set before Load. It keeps whitespace nodes in the
            ' document that gets digested, and it also stops Save from re-indenting, so the saved
            ' file holds exactly the text that was signed.
            doc.PreserveWhitespace = True
            doc.Load(FileName)

            'Cria o objeto pela assinatura digital
            Dim xmlAssinado As New SignedXml(doc)


            'Adiciona chave ao SignedXml
            xmlAssinado.SigningKey = cert.GetRSAPrivateKey()
            ' Replaces SignedXml's default signature method with RSA over SHA-256, which pairs
            ' with the SHA-256 digest set on the reference below.
            xmlAssinado.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

            Dim referencia As New Reference()

            ' An empty Uri makes the reference cover the whole document. The enveloped-signature
            ' transform added next removes the Signature element from what is digested, so
            ' appending it to the root afterwards leaves the digest valid. C14N then canonicalizes
            ' the rest.
            referencia.Uri = ""

            'Add in the enveloped signature transform.
            referencia.AddTransform(New XmlDsigEnvelopedSignatureTransform())

            'Add in the XML canonicalization transform.
            referencia.AddTransform(New XmlDsigC14NTransform())

            ' Sets a SHA-256 digest for the reference, matching the RSA-SHA256 signature method.
            referencia.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"
            Dim info As New KeyInfo()
            ' Embeds the signing certificate in KeyInfo, so a verifier can check the signature
            ' using only the signed file.
            Dim data As New KeyInfoX509Data(cert)

            info.AddClause(data)
            xmlAssinado.KeyInfo = info
            xmlAssinado.AddReference(referencia)

            'calcula a assinatura
            xmlAssinado.ComputeSignature()


            ' GetXml returns the Signature element belonging to SignedXml's own document, which is
            ' why ImportNode is needed before appending it to doc's root.
            Dim xmlDigitalSignature As XmlElement = xmlAssinado.GetXml()

            'Adiciona a assinatura do elemtno root do documento XML
            doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, True))

            ' The XML declaration is removed only after signing. Canonical XML leaves the
            ' declaration out of the digest, so removing it does not invalidate the signature.
            If TypeOf doc.FirstChild Is XmlDeclaration Then
                doc.RemoveChild(doc.FirstChild)
                'Na declaração para remover a codificação
            End If

            ' With PreserveWhitespace True, Save writes no indentation of its own, so the file
            ' keeps the layout that was digested.
            doc.Save(SignedFileName)
            Return True
        Catch ex As Exception
            ' When [Shared].Certificado is empty, the same flyout is shown and is then followed by
            ' focusing PrincipalForm's certificadoButton.
            If [Shared].Certificado = "" Then
                MsgBox10("Erro ao assinar documento XML. Corrija o erro abaixo e tente novamente!", ex.ToString, MsgBoxStyle.OkCancel)
                PrincipalForm.certificadoButton.ShowFocusRectangle = DevExpress.Utils.DefaultBoolean.True
                PrincipalForm.certificadoButton.Select()
            Else
                MsgBox10("Erro ao assinar documento XML. Corrija o erro abaixo e tente novamente!", ex.ToString, MsgBoxStyle.OkCancel)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches the current user's personal store for the first certificate whose Subject equals
    ''' CertificateSubject and whose SerialNumber equals Serial, both exact string comparisons. VB's
    ''' string "=" treats Nothing and "" as equal, so an empty subject also throws
    ''' ArgumentNullException, before the store is opened. Every later failure is shown and turned
    ''' into a Nothing result.
    ''' </summary>
    Function GetCertificateBySubject(ByVal CertificateSubject As String) As X509Certificate2
        'Check CertificateSubject for Nothing 
        If Nothing = CertificateSubject Then Throw New ArgumentNullException("CertificateSubject")

        'Localiza o certificado no repositório de certificados do Windows 
        Dim FoundCertificate As X509Certificate2 = Nothing
        ' Only CurrentUser\My is searched. Certificates installed only in the LocalMachine store
        ' are not found.
        Dim WindowsMyStore As X509Store = New X509Store("My", StoreLocation.CurrentUser)
        Try
            ' OpenExistingOnly makes Open fail rather than create the store when it does not
            ' exist.
            WindowsMyStore.Open(OpenFlags.OpenExistingOnly)
            For Each CurrentCertificate As X509Certificate2 In WindowsMyStore.Certificates
                ' Serial is read from outside this method. The match needs both the subject and
                ' the serial number, so two certificates with the same subject are told apart by
                ' serial.
                If CurrentCertificate.Subject = CertificateSubject And CurrentCertificate.SerialNumber = Serial Then

                    FoundCertificate = CurrentCertificate
                    Exit For
                End If
            Next 'CurrentCertificate
            ' The not-found case is raised as an exception only so that it reaches the same
            ' message box as other errors just below.
            If FoundCertificate Is Nothing Then
                Throw New CryptographicException("The certificate could not be found.")
            End If
        Catch ex As Exception

            ' The error, including the not-found exception thrown above, is only displayed.
            ' Control then passes through Finally, and the method returns Nothing.
            MsgBox(ex.ToString)
        Finally
            ' The store is closed on every path, whether a certificate was found or not.
            WindowsMyStore.Close()
        End Try
        Return FoundCertificate
    End Function
    ''' <summary>
    ''' Maps an event code to the local name of its event element; for example, "S2200" gives
    ''' "evtAdmissao". Unknown codes give an empty string. eventoNome is Object, so each Case
    ''' compares late-bound against the string. GetGrupo lists the same codes, so a new code must be
    ''' added to both, or it gets a name but a NaoIdentificado group, or the reverse.
    ''' </summary>
    Shared Function eventoXml(ByVal eventoNome As Object) As String
        Select Case eventoNome
            Case Is = "S1000"
                Return "evtInfoEmpregador"
            Case Is = "S1005"
                Return "evtTabEstab"
            Case Is = "S1010"
                Return "evtTabRubrica"
            Case Is = "S1020"
                Return "evtTabLotacao"
            Case Is = "S1030"
                Return "evtTabCargo"
            Case Is = "S1035"
                Return "evtTabCarreira"
            Case Is = "S1040"
                Return "evtTabFuncao"
            Case Is = "S1050"
                Return "evtTabHorTur"
            Case Is = "S1060"
                Return "evtTabAmbiente"
            Case Is = "S1070"
                Return "evtTabProcesso"
            Case Is = "S1080"
                Return "evtTabOperPort"
            Case Is = "S1200"
                Return "evtRemun"
            Case Is = "S2190"
                Return "evtAdmPrelim"
            Case Is = "S2200"
                Return "evtAdmissao"
            Case Is = "S2205"
                Return "evtAltCadastral"
            Case Is = "S2206"
                Return "evtAltContratual"
            Case Is = "S2210"
                Return "evtCAT"
            Case Is = "S2220"
                Return "evtMonit"
            Case Is = "S2221"
                Return "evtToxic"
            Case Is = "S2230"
                Return "evtAfastTemp"
            Case Is = "S2231"
                Return "evtCessao"
            Case Is = "S2240"
                Return "evtExpRisco"
            Case Is = "S2245"
                Return "evtTreiCap"
            Case Is = "S2250"
                Return "evtAvPrevio"
            Case Is = "S2260"
                Return "evtConvInterm"
            Case Is = "S2298"
                Return "evtReintegr"
            Case Is = "S2299"
                Return "evtDeslig"
            Case Is = "S2300"
                Return "evtTSVInicio"
            Case Is = "S2306"
                Return "evtTSVAltContr"
            Case Is = "S2399"
                Return "evtTSVTermino"
            Case Is = "S2400"
                Return "evtCdBenefIn"
            Case Is = "S2405"
                Return "evtCdBenefAlt"
            Case Is = "S2410"
                Return "evtCdBenIn"
            Case Is = "S2416"
                Return "evtCdBenAlt"
            Case Is = "S2418"
                Return "evtReativBen"
            Case Is = "S2420"
                Return "evtCdBenTerm"
            Case Is = "S3000"
                Return "evtExclusao"
            Case Is = "S5001"
                Return "evtBasesTrab"
            Case Is = "S5002"
                Return "evtIrrfBenef"
            Case Is = "S5003"
                Return "evtBasesFGTS"
            Case Is = "S5011"
                Return "evtCS"
            Case Is = "S5012"
                Return "evtIrrf"
            Case Is = "S5013"
                Return "evtFGTS"
            Case Is = "S1200"
                Return "evtRemun"
            Case Is = "S1202"
                Return "evtRmnRPPS"
            Case Is = "S1207"
                Return "evtBenPrRP"
            Case Is = "S1210"
                Return "evtPgtos"
            Case Is = "S1250"
                Return "evtAqProd"
            Case Is = "S1260"
                Return "evtComProd"
            Case Is = "S1270"
                Return "evtContratAvNP"
            Case Is = "S1280"
                Return "evtInfoComplPer"
            Case Is = "S1295"
                Return "evtTotConting"
            Case Is = "S1298"
                Return "evtReabreEvPer"
            Case Is = "S1299"
                Return "evtFechaEvPer"
            Case Is = "S1300"
                Return "evtContrSindPatr"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Turns a layout label such as "Versão S-1.2" into a version tag such as "v_S_01_02_00". The
    ''' tag is returned only when VersaoXSD has an entry for wSchema with that tag. Only the five
    ''' listed labels produce a tag. When no entry matches, FirstOrDefault gives Nothing, the
    ''' property access throws, and the catch returns an empty string.
    ''' </summary>
    Shared Function RetornaVersaoXSD(ByVal wSchema As String, ByVal versaoEsocial As String) As String
        Try
            Dim versao As String = ""
            If versaoEsocial = "Versão 2.5" Then versao = "v02_05_00"
            If versaoEsocial = "Versão S-1.0" Then versao = "v_S_01_00_00"
            If versaoEsocial = "Versão S-1.1" Then versao = "v_S_01_01_00"
            If versaoEsocial = "Versão S-1.2" Then versao = "v_S_01_02_00"
            If versaoEsocial = "Versão S-1.3" Then versao = "v_S_01_03_00"
            ' Both conditions must hold on the same entry: the schema name and the tag. The
            ' returned value is the entry's own Versao, which equals the tag that was searched
            ' for.
            Dim xsd As XSDVersao = VersaoXSD.Where(Function(x) x.Schema = wSchema And x.Versao = versao).FirstOrDefault()
            Return xsd.Versao
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Validates one event, already placed in loteEventos.xml by Envelopar, against its XSD. It
    ''' returns a ValidacaoXsd carrying the collected messages and the failing node names. Any
    ''' exception, such as a missing schema file, an event Id not in the batch or a malformed batch,
    ''' is shown and returns Nothing.
    ''' </summary>
    Function VerificaXml(ByVal evento As Evento) As ValidacaoXsd
        Try
            Dim retorno As ValidacaoXsd = New ValidacaoXsd
            msgValidaXml = ""
            Dim settings As XmlReaderSettings = New XmlReaderSettings
            Dim end_schema_link As String = ""
            ' The schema path is built only when VersaoEsocial is "Versão S-1.3". It takes the
            ' form CaminhoPastaXsd\tag\XSD.xsd; for example, an XSD named evtAdmissao becomes
            ' ...\v_S_01_03_00\evtAdmissao.xsd. For any other label, end_schema_link stays empty.
            If VersaoEsocial = "Versão S-1.3" Then
                end_schema_link = CaminhoPastaXsd & "\" & RetornaVersaoXSD(evento.XSD, VersaoEsocial) & "\" & evento.XSD & ".xsd"
            End If
            ' Schemas.Add requires evento.Schema to match the schema's targetNamespace. The same
            ' value is used below to find the event's root element by its xmlns attribute.
            settings.Schemas.Add(evento.Schema, end_schema_link)
            settings.ValidationType = ValidationType.Schema
            'set handler for validation errors and warnings
            AddHandler settings.ValidationEventHandler, AddressOf eventoSettingsValidationEventHandler
            'Aqui obtemos o xml do lote atual
            Dim xDoc As XDocument = XDocument.Load(CaminhoPastaXml & "\loteEventos.xml")
            'agora capturamos somente o node do evento que estamos testando
            Dim elemento As XElement = (From xe As XElement In xDoc.Descendants().Descendants() Where xe.Attribute("Id") = evento.Id).First
            ' Two lookups: first the earliest element in the batch whose Id attribute equals
            ' evento.Id, then inside it the first descendant whose literal xmlns attribute equals
            ' evento.Schema. That descendant is the event document without the batch envelope.
            ' First throws if either lookup finds nothing.
            elemento = (From xe As XElement In elemento.Descendants() Where xe.Attribute("xmlns") = evento.Schema).First 'pegamos o xml sem o envelope esocial
            ' Only the subtree read through this reader is validated, and the schema and handler
            ' in settings apply to that event alone, not to the whole batch.
            Dim reader = XmlReader.Create(elemento.CreateReader(), settings) 'criamos um novo xmlReader para validação                       
            ' The empty loop is what drives validation. Each Read can raise the handler, which
            ' fills msgValidaXml and tagErros.
            While reader.Read()
                'here the reades read the xml
            End While
            'No final passamos os resultados de nosso objeto criado acima
            retorno.msgValidaXml = msgValidaXml
            ' The result gets a reference to the instance's own list, not a copy, so later
            ' validations on this instance change what earlier results see.
            retorno.tagErros = tagErros
            Return retorno
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Warnings add text only; errors add text and also a node name to tagErros. Each message is
    ''' framed by line breaks: an error with message m appends CRLF &amp; "ERROR: " &amp; m &amp;
    ''' CRLF.
    ''' </summary>
    Private Sub eventoSettingsValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
        'esse metoddo irá capturar as mensagens de ERROS e WARNINGS durante a validação do Xml
        If e.Severity = XmlSeverityType.Warning Then
            msgValidaXml &= vbCrLf & "WARNING: " & e.Message & vbCrLf
        ElseIf e.Severity = XmlSeverityType.[Error] Then
            msgValidaXml &= vbCrLf & "ERROR: " & e.Message & vbCrLf
            ' sender is typed Object, so Name is resolved late-bound on the reader that raised the
            ' event, which gives the node being read when the error fired.
            tagErros.Add(sender.name)
        End If
    End Sub
    ''' <summary>
    ''' Appends the signed event from eventoSigned.xml to loteEventos.xml. It finds the batch
    ''' element whose grupo attribute matches evento.Grupo and adds an evento element carrying the
    ''' event's Id under its eventos child, creating eventos if absent. It then puts the signed XML
    ''' inside that element, saves the batch and logs the send XML through GravaLOG. It also sets
    ''' evento.Xml to the signed file's text. Errors show a flyout and return False.
    ''' </summary>
    Function Envelopar(ByVal evento As Evento) As Boolean
        Try
            ' The eventos and evento elements are created in this batch namespace. The grupo
            ' element itself is found by attribute alone, whatever its namespace.
            Dim ns As XNamespace = "http://www.esocial.gov.br/schema/lote/eventos/envio/v1_1_1"
            Dim xDoc As XDocument = XDocument.Load(CaminhoPastaXml & "\loteEventos.xml")
            ' pegamos a url do arquivo para validala posteriormente
            Dim base As String = xDoc.BaseUri
            ' evento.Grupo must be 1, 2 or 3, and the batch must already contain an element with
            ' that grupo attribute. Anything else ends in the catch and returns False.
            Dim remun As XElement
            ' Verifica o grupo do evento posteriormente nós pegamos o elemento eventos para adicionar o novo evento na sua devida posição
            If evento.Grupo = 1 Then
                remun = (From xe As XElement In xDoc.Descendants() Where xe.Attribute("grupo") = "1").First
            End If
            If evento.Grupo = 2 Then
                remun = (From xe As XElement In xDoc.Descendants() Where xe.Attribute("grupo") = "2").First
            End If
            If evento.Grupo = 3 Then
                remun = (From xe As XElement In xDoc.Descendants() Where xe.Attribute("grupo") = "3").First
            End If
            ' The check lets several events share one group: the first event creates the eventos
            ' list, and later calls append to it in call order.
            If remun.Element(ns + "eventos") Is Nothing Then
                'Caso não tenha nada na lista de eventos
                remun.Add(New XElement(ns + "eventos", New XElement(ns + "evento", New XAttribute("Id", evento.Id))))
            Else
                'Caso já tenha outro evento na lista
                remun.Element(ns + "eventos").Add(New XElement(ns + "evento", New XAttribute("Id", evento.Id)))
            End If
            ' pegamos o elemento que iremos inserir o evento
            Dim xElemenetEnvio = (From xe As XElement In xDoc.Descendants() Where xe.Attribute("Id") = evento.Id).First
            'Carregamos o arquivo a ser enviado
            Dim xml = XElement.Parse(File.ReadAllText(CaminhoPastaXml & "\eventoSigned.xml"))

            'Passamos o conteúdo do arquivo que será enviado
            evento.Xml = File.ReadAllText(CaminhoPastaXml & "\eventoSigned.xml")
            'Adicionamos o elemento a ser enviado
            xElemenetEnvio.Add(xml)
            ' The batch is saved before the log row is written, so loteEventos.xml already holds
            ' the event whatever GravaLOG does.
            xDoc.Save(CaminhoPastaXml & "\loteEventos.xml")
            'Gerando o LOG
            Dim xmlEnvio As XmlDocument = New XmlDocument()
            ' The signed file is loaded again as an XmlDocument only because GravaLOG takes
            ' documents, not strings.
            xmlEnvio.Load(CaminhoPastaXml & "\eventoSigned.xml")
            ' With xml_retorno Nothing and no status, a new id gets a row holding only the send
            ' XML with IDTipoRetorno 3, while an existing id has xml_envio overwritten and keeps
            ' its status. The Boolean result is not checked.
            Dim gravaLogEnvio = (New Utils).GravaLOG(evento.Id, evento.Nome, xmlEnvio, Nothing)
            'Limpando as variaveis 
            xDoc = Nothing
            xmlEnvio = Nothing
            Return True
        Catch ex As Exception
            ' The flyout names the event only; the exception text is not shown here.
            MsgBox10("Erro ao envelopar XML do evento: " & evento.Nome & "!", "Favor informar a MILELOR Sistemas antes de prosseguir com o envio")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Classifies an event code: the listed S10xx codes are IniciaisETabelas, the S12xx and S13xx
    ''' codes are Periodicos, and the S2xxx, S3000 and S50xx codes are NaoPeriodicos. Anything else
    ''' is NaoIdentificado.
    ''' </summary>
    Function GetGrupo(ByVal nomeEvento As String) As EnumHelper.Grupo
        ' The code is upper-cased first, so "s2200" also matches. A Nothing code throws
        ' NullReferenceException to the caller, since there is no Try here.
        Select Case nomeEvento.ToUpper
            Case Is = "S1000"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1005"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1010"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1020"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1030"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1035"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1040"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1050"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1060"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1070"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1080"
                Return EnumHelper.Grupo.IniciaisETabelas
            Case Is = "S1200"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1202"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1207"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1210"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1250"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1260"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1270"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1280"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1295"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1298"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1299"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S1300"
                Return EnumHelper.Grupo.Periodicos
            Case Is = "S2190"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2200"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2205"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2206"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2210"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2220"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2221"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2230"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2231"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2240"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2245"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2250"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2260"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2298"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2299"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2300"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2306"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2399"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2400"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2405"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2410"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2416"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2418"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S2420"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S3000"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S5001"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S5002"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S5003"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S5011"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S5012"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Is = "S5013"
                Return EnumHelper.Grupo.NaoPeriodicos
            Case Else
                Return EnumHelper.Grupo.NaoIdentificado
        End Select
    End Function


    ''' <summary>
    ''' Re-indents an XML string. It loads the string, writes it through an indented XmlTextWriter
    ''' into a memory stream, and reads the text back. Malformed input shows a message box and
    ''' returns an empty string.
    ''' </summary>
    Function XmlBeautifier(ByVal xml As String) As String
        Dim XmlString As String = ""
        Dim mStream As New MemoryStream
        Dim writer As New XmlTextWriter(mStream, System.Text.Encoding.Unicode)
        Dim docreceive As New XmlDocument
        Try
            'Load the XmlDocument with the XML.
            docreceive.LoadXml(xml)
            writer.Formatting = Formatting.Indented
            'Write the XML into a formatting XmlTextWriter
            docreceive.WriteContentTo(writer)
            writer.Flush()
            mStream.Flush()
            ' The stream must be rewound after writing. Without this, ReadToEnd starts at the end
            ' and returns nothing.
            mStream.Position = 0
            'Read MemoryStream contents into a StreamReader.
            Dim sReader As StreamReader = New StreamReader(mStream)
            Dim formattedXML As String = sReader.ReadToEnd
            XmlString = formattedXML
        Catch e As Exception
            MsgBox(e.ToString())
        End Try
        ' Stream and writer are closed whether or not formatting succeeded.
        mStream.Close()
        writer.Close()

        Return XmlString

    End Function
    ''' <summary>
    ''' Reads the employer's Ambiente and swaps it: a stored 1 returns 2, a stored 2 returns 1, and
    ''' anything else returns Nothing. No row also gives Nothing. More than one row in
    ''' InformacaoEmpregador makes SingleOrDefault throw, which is shown and returns Nothing.
    ''' </summary>
    Function RetornaTipoAmbiente() As Integer?
        Try
            Using cnn As SqlConnection = New Connection().banco
                Dim Sql = "SELECT CASE WHEN InformacaoEmpregador.Ambiente = 1 THEN 2 when InformacaoEmpregador.Ambiente = 2 THEN 1 ELSE NULL END AS tpAmb FROM InformacaoEmpregador"
                Dim tpAmb = cnn.Query(Of Integer?)(Sql).SingleOrDefault()
                Return tpAmb
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same single-row expectation as RetornaTipoAmbiente. The label is returned exactly as stored,
    ''' and RetornaVersaoXSD and VerificaXml compare it byte for byte with strings such as "Versão
    ''' S-1.3".
    ''' </summary>
    Function RetornaVersaoEsocial() As String
        Try
            Using cnn As SqlConnection = New Connection().banco
                Dim Sql = "SELECT versaoEsocial FROM InformacaoEmpregador"
                Dim versao = cnn.Query(Of String)(Sql).SingleOrDefault()
                Return versao
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The CNPJ is returned exactly as stored, including any punctuation. RetornaSomenteNumeros
    ''' reduces it to digits where that is needed.
    ''' </summary>
    Function RetornaCnpjEmpregador() As String
        Try
            Using cnn As SqlConnection = New Connection().banco
                Dim Sql = "Select InformacaoEmpregador.cnpjEmpregador as cnpj from InformacaoEmpregador"
                Dim cnpjEmpregador = cnn.Query(Of String)(Sql).SingleOrDefault()
                Return cnpjEmpregador
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True only when a certificate is found and X509Certificate2.Verify accepts its chain under
    ''' the default policy, which includes revocation checking. If no certificate is found, cert is
    ''' Nothing, Verify throws, and the message box is followed by False.
    ''' </summary>
    Function ValidadorDeCertificadoDigital(ByVal certificado As String) As Boolean
        Try
            Dim cert As X509Certificate2 = GetCertificateBySubject(certificado) ' PEGA O CERTIFICADO A SER ASSINADO   
            If (cert.Verify()) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the firm name in afpai02 for the current Empresa, Firma, Ano and Mes. No row gives
    ''' Nothing; more than one row throws into the catch.
    ''' </summary>
    Function GetNomeEmpresa() As String
        Try
            Using cnn As SqlConnection = New Connection().banco
                Dim Sql = "SELECT nomFirma FROM afpai02 where afpai02.CODEMP = @codEmp and codfirma = @codFirma and ano = @ano and mes = @mes"
                Dim nomeEmpresa = cnn.Query(Of String)(Sql, New With {.codemp = Empresa, .codfirma = Firma, .ano = Ano, .mes = Mes}).SingleOrDefault()
                Return nomeEmpresa
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reopens key's container with PIN supplied in code, so signing does not ask the user. A
    ''' CspParameters is filled with key's provider, container name and key number, plus the PIN as
    ''' a SecureString. Any failure, including a Nothing key, returns Nothing.
    ''' </summary>
    Public Shared Function LerDispositivo(ByVal key As RSACryptoServiceProvider, ByVal PIN As String) As RSACryptoServiceProvider
        Try
            Dim cspParams As New CspParameters(key.CspKeyContainerInfo.ProviderType, key.CspKeyContainerInfo.ProviderName)
            Dim secure As New System.Security.SecureString
            For Each c As Char In PIN
                secure.AppendChar(c)
            Next

            cspParams.ProviderName = key.CspKeyContainerInfo.ProviderName
            cspParams.ProviderType = key.CspKeyContainerInfo.ProviderType
            ' CspParameters.KeyNumber expects 1 for an exchange key and 2 for a signature key, so
            ' the enum value is translated to those numbers.
            cspParams.KeyNumber = If(key.CspKeyContainerInfo.KeyNumber = KeyNumber.Exchange, 1, 2)
            cspParams.KeyContainerName = key.CspKeyContainerInfo.KeyContainerName
            cspParams.KeyPassword = secure
            ' NoPrompt makes a wrong or missing PIN raise an exception, which becomes Nothing
            ' below, instead of opening a PIN dialog. UseExistingKey keeps a new key from being
            ' generated in the container.
            cspParams.Flags = CspProviderFlags.UseDefaultKeyContainer Or CspProviderFlags.UseExistingKey Or CspProviderFlags.NoPrompt

            Dim provider As New RSACryptoServiceProvider(cspParams)
            Return provider
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks that signing works with the named certificate and PIN by signing the XML file at path
    ''' xml in memory. Returns "Sucesso" when the signature computes, and the exception message
    ''' otherwise.
    ''' </summary>
    Shared Function ValidarSenha2(ByVal xml As String, ByVal cert As String, ByVal pin As String) As String
        Try
            Dim util As New Utils
            Dim certificado As X509Certificate2 = util.GetCertificateBySubject(cert) ' PEGA O CERTIFICADO A SER ASSINADO

            Dim objDoc As New XmlDocument
            Dim key = New RSACryptoServiceProvider 'chave para leitura do pendrive
            Dim xmlAssinado As SignedXml = Nothing
            Dim objKeyInfo As New KeyInfo


            ' xml is a path or URI passed to Load, not XML text.
            objDoc.Load(xml)

            ' If the private key is not exposed as an RSACryptoServiceProvider, this cast throws,
            ' and the exception message is what gets returned.
            key = CType(certificado.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)

            objKeyInfo.AddClause(New KeyInfoX509Data(certificado))

            xmlAssinado = New SignedXml(objDoc)
            ' When LerDispositivo returns Nothing, for a wrong PIN or any other failure there,
            ' signing falls back to the certificate's own RSA private key.
            Dim provider As RSACryptoServiceProvider = LerDispositivo(key, pin)
            If Not IsNothing(provider) Then
                xmlAssinado.SigningKey = provider
            Else
                xmlAssinado.SigningKey = certificado.GetRSAPrivateKey()
            End If

            xmlAssinado.KeyInfo = objKeyInfo

            'reference (referência para a assintura)
            Dim referencia As Reference = New Reference()
            referencia.Uri = String.Empty

            referencia.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            ' Passing True canonicalizes with comments included, unlike the C14N transforms in
            ' AssinaXML and SignXmlFile2.
            referencia.AddTransform(New XmlDsigC14NTransform(True))

            'assina
            xmlAssinado.AddReference(referencia)

            xmlAssinado.ComputeSignature()

            'Adiciona a assinatura do elemtno root do documento XML
            Dim xmlDigitalSignature = xmlAssinado.GetXml()
            objDoc.DocumentElement.AppendChild(objDoc.ImportNode(xmlDigitalSignature, True))
            ' Reaching this line shows only that a signature could be computed with the chosen
            ' key. The signed document stays in memory and is discarded.
            Return "Sucesso"
        Catch ex As Exception
            Dim erro As String = CType(ex.Message, String).ToString
            Return erro
        End Try

    End Function
    ''' <summary>
    ''' Uses the same enveloped RSA-SHA256 signing as AssinaXML, but writes the output through an
    ''' XmlTextWriter in UTF-8 without a byte-order mark. Errors are shown in a message box rather
    ''' than a flyout, and False is returned.
    ''' </summary>
    Function SignXmlFile2(ByVal FileName As String, ByVal SignedFileName As String, ByVal Certificado As String) As Boolean
        Try
            'Retorna o certificado digital selecionado
            Dim util As New Utils
            ' A second Utils instance is used for the lookup. When no certificate is found, cert
            ' is Nothing and reading its private key throws into the catch.
            Dim cert As X509Certificate2 = util.GetCertificateBySubject(Certificado)

            'CARREGA O ARQUIVO XML QUE DEVERÁ SER ASSINADO
            Dim doc As New XmlDocument()
            ' Unlike AssinaXML, PreserveWhitespace stays False, so whitespace-only nodes are
            ' dropped on load and the signature covers the compacted document.
            doc.Load(FileName)

            Dim xmlAssinado As New SignedXml(doc)
            xmlAssinado.SigningKey = cert.GetRSAPrivateKey()   'CHAVE PRIVADA
            xmlAssinado.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"

            'Cria a referência para a assinatura
            Dim referencia As New Reference()
            referencia.Uri = "" 'Identifica o objeto que está sendo assinado

            referencia.AddTransform(New XmlDsigEnvelopedSignatureTransform()) 'ENVELOPED ×  ENVELOPING
            referencia.AddTransform(New XmlDsigC14NTransform())

            referencia.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"

            Dim infoChave As New KeyInfo()
            Dim certificateData As New KeyInfoX509Data(cert)
            infoChave.AddClause(certificateData)

            xmlAssinado.KeyInfo = infoChave 'acrescenta keyInfo no elemento <Signature>
            xmlAssinado.AddReference(referencia)
            xmlAssinado.ComputeSignature()
            Dim xmlDigitalSignature As XmlElement = xmlAssinado.GetXml()

            'Adiciona a assinatura do elemtno root do documento XML
            doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, True))

            If TypeOf doc.FirstChild Is XmlDeclaration Then
                doc.RemoveChild(doc.FirstChild)
                'Na declaração para remover a codificação
            End If

            'Grava o arquivo assinado
            Dim escritorXml = New XmlTextWriter(SignedFileName, New System.Text.UTF8Encoding(False))

            ' A default XmlTextWriter adds no indentation, so the file holds the same compact form
            ' that was digested.
            doc.WriteTo(escritorXml)
            'Close the writer.
            escritorXml.Close()
            'Dispose the writer.
            escritorXml.Dispose()

            doc = Nothing
            xmlAssinado = Nothing
            xmlDigitalSignature = Nothing

            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Points CaminhoPastaXml at a fixed folder and creates it if absent. CriaArquivosXml,
    ''' Envelopar, VerificaXml and the signing callers build file paths from that value, so this
    ''' must run before them.
    ''' </summary>
    Function CriarPastaXml() As Boolean
        Try
            Dim caminhoPasta As String = "C:\ExeBW\BraleLio\xml"
            ' The path is stored before the directory is created, so CaminhoPastaXml is set even
            ' when creation fails and False is returned.
            CaminhoPastaXml = caminhoPasta
            If Not Directory.Exists(caminhoPasta) Then
                Directory.CreateDirectory(caminhoPasta)
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as CriarPastaXml, for CaminhoPastaRelatorios.
    ''' </summary>
    Function CriarPastaRelatorios() As Boolean
        Try
            Dim caminhoPasta As String = "C:\ExeBW\BraleLio\relatorios"
            CaminhoPastaRelatorios = caminhoPasta
            If Not Directory.Exists(caminhoPasta) Then
                Directory.CreateDirectory(caminhoPasta)
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern for CaminhoPastaXsd, the root that VerificaXml joins with the version tag and
    ''' the schema file name.
    ''' </summary>
    Function CriarPastaXsd() As Boolean
        Try
            Dim caminhoPasta As String = "C:\ExeBW\BraleLio\eSocialXSD"
            CaminhoPastaXsd = caminhoPasta
            If Not Directory.Exists(caminhoPasta) Then
                Directory.CreateDirectory(caminhoPasta)
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates the working files in CaminhoPastaXml when they are missing and leaves existing files
    ''' untouched. consultaLote, eventoSigned, loteEventos and loteEventosAux start at zero bytes,
    ''' while evento.xml starts as an empty eSocial root element with a fixed namespace. When the
    ''' folder is absent, the function ends without a Return, which yields False.
    ''' </summary>
    Function CriaArquivosXml() As Boolean
        Try
            If Directory.Exists(CaminhoPastaXml) Then
                Dim strConsultaLote As String = CaminhoPastaXml & "\consultaLote.xml"
                Dim strEvento As String = CaminhoPastaXml & "\evento.xml"
                Dim strEventoSigned As String = CaminhoPastaXml & "\eventoSigned.xml"
                Dim strLoteEventos As String = CaminhoPastaXml & "\loteEventos.xml"
                Dim strLoteEventosAux As String = CaminhoPastaXml & "\loteEventosAux.xml"
                'Gera arquivo consultaLote.Xml
                If Not File.Exists(strConsultaLote) Then
                    ' File.Create returns an open stream. Disposing it at once releases the
                    ' handle, so later code can open the file.
                    File.Create(strConsultaLote).Dispose()
                End If
                'Gera arquivo evento.Xml
                If Not File.Exists(strEvento) Then
                    ' Append mode on a file that does not yet exist simply creates it, and it
                    ' receives only the three lines below.
                    Dim fs As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(strEvento, True)
                    fs.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?>") ' Write to the file.    
                    fs.WriteLine("<eSocial xmlns=" & Chr(34) & "http://www.esocial.gov.br/schema/evt/evtTabLotacao/v_S_01_00_00" & Chr(34) & ">") ' Write to the file.
                    fs.WriteLine("</eSocial>") ' Write to the file.
                    fs.Close() ' Close the stream.
                End If
                'Gera arquivo eventoSigned.xml
                If Not File.Exists(strEventoSigned) Then
                    File.Create(strEventoSigned).Dispose()
                End If
                'Gera arquivo loteEventos.xml
                If Not File.Exists(strLoteEventos) Then
                    ' loteEventos.xml stays at zero bytes until a batch skeleton is written into
                    ' it; until then, XDocument.Load in Envelopar and VerificaXml fails.
                    ' VerificaArquivoXmlVazio detects this state.
                    File.Create(strLoteEventos).Dispose()
                End If
                'Gera arquivo loteEventosaux.xml
                If Not File.Exists(strLoteEventosAux) Then
                    File.Create(strLoteEventosAux).Dispose()
                End If
                'Se não tiver a pasta xml então não cria os arquivos
                Return True
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns a send-batch service client, with no client certificate set here. Both proxies are
    ''' constructed on every call, and only the selected one is returned. On an exception, a message
    ''' is shown and the function ends without a Return, so the caller gets Nothing.
    ''' </summary>
    Function EnviarLoteEventos()
        Try

            Dim ProducaoRestriccao = New BraleLio.WsEnviarLoteEventos_S_1_0AmbienteProducao.ServicoEnviarLoteEventosClient()
            Dim Produto = New BraleLio.WsEnviarLoteEventos_S_1_0.ServicoEnviarLoteEventosClient()

            ' TipoAmbiente 1 selects the proxy whose type name ends in AmbienteProducao. Any other
            ' value selects the other proxy.
            If TipoAmbiente = 1 Then
                Return ProducaoRestriccao
            Else
                Return Produto
            End If
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Returns a batch-query client chosen by TipoAmbiente, as in EnviarLoteEventos, with
    ''' certificado attached as its client certificate. Proxy construction is outside any Try, so
    ''' its exceptions reach the caller.
    ''' </summary>
    Public Function ConsultarLoteEventos(ByVal certificado As System.Security.Cryptography.X509Certificates.X509Certificate2, Optional ByVal pin As String = Nothing)

        Dim ProducaoRestriccao = New BraleLio.WsConsultarLoteEventos_S_1_0AmbienteProducao.ServicoConsultarLoteEventosClient()
        Dim Produto = New BraleLio.WsConsultarLoteEventos_S_1_0.ServicoConsultarLoteEventosClient()

        If TipoAmbiente = 1 Then
            ProducaoRestriccao.ClientCredentials.ClientCertificate.Certificate = certificado
            ' SetPinForPrivateKey is called only for a non-empty pin. An exception from it is
            ' shown, and the client is still returned with the certificate attached.
            If Not String.IsNullOrEmpty(pin) Then
                Try
                    ProducaoRestriccao.ClientCredentials.ClientCertificate.Certificate.SetPinForPrivateKey(pin)
                Catch ex As Exception
                    MsgBox(ex.Message.ToString)
                End Try
            End If
            Return ProducaoRestriccao
        Else
            Produto.ClientCredentials.ClientCertificate.Certificate = certificado
            If Not String.IsNullOrEmpty(pin) Then
                Try
                    Produto.ClientCredentials.ClientCertificate.Certificate.SetPinForPrivateKey(pin)
                Catch ex As Exception
                    MsgBox(ex.Message.ToString)
                End Try
            End If
            Return Produto
        End If

    End Function
    Function GetVersionFrameworkMin() As Boolean
        Try
            Const subkey As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\"

            ' RegistryView.Registry32 reads the 32-bit view of HKLM whatever the bitness of the
            ' process. The Using block closes the opened subkey.
            Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(subkey)

                If ndpKey IsNot Nothing AndAlso ndpKey.GetValue("Release") IsNot Nothing Then
                    ' A missing key or missing Release value returns False without a message.
                    ' Otherwise the value is converted to Integer and judged by
                    ' CheckFor45PlusVersion.
                    Return CheckFor45PlusVersion(CInt(Math.Truncate(ndpKey.GetValue("Release"))))
                Else

                    Return False
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ' Checking the version using >= will enable forward compatibility.
    Shared Function CheckFor45PlusVersion(ByVal releaseKey As Integer) As String
        ' Every threshold branch returns True, so the 394802 bound alone decides the outcome. For
        ' example, 461308 and 528040 both give True, while 394801 gives False.
        If releaseKey >= 528040 Then
            Return True
        ElseIf releaseKey >= 461808 Then
            Return True
        ElseIf releaseKey >= 461308 Then
            Return True
        ElseIf releaseKey >= 460798 Then
            Return True
        ElseIf releaseKey >= 394802 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The SQL casts to int so that Dapper can map the value to Integer?. A NULL column and a
    ''' missing row both give Nothing.
    ''' </summary>
    Function RetornaCodigoEstabelecimento() As Integer?
        Try
            Using cnn As SqlClient.SqlConnection = New Connection().banco
                Dim Sql = "SELECT cast(afpai02.codEstabelecimento as int) FROM afpai02 WHERE afpai02.CODEMP = @codemp and afpai02.codfirma = @codFirma and afpai02.ano = @ano and afpai02.mes = @mes"
                Dim codEstabelecimento = cnn.Query(Of Integer?)(Sql, New With {.codemp = Empresa, .codfirma = Firma, .ano = Ano, .mes = Mes}).SingleOrDefault()
                Return codEstabelecimento
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' No row gives False, the default Boolean from SingleOrDefault.
    ''' </summary>
    Function RetornaTipoParecelaUnica13() As Boolean
        Try
            Using cnn As SqlClient.SqlConnection = New Connection().banco
                Dim Sql = "select [parcelaUnica13] from informacaoEmpregador"
                Dim parcelaUnicas = cnn.Query(Of Boolean)(Sql).SingleOrDefault()
                Return parcelaUnicas
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The CASE turns any value other than 1, NULL included, into 0, so the Integer read never
    ''' meets NULL. Only 1 yields True.
    ''' </summary>
    Function RetornaApenas13Salario() As Boolean
        Try
            Using cnn As SqlConnection = New Connection().banco
                Dim Sql = "SELECT CASE WHEN geraApenas13Salario = 1 then 1 ELSE 0 end as geraApenas13Salario FROM InformacaoEmpregador"
                Dim geraApenas13Salario = cnn.Query(Of Integer)(Sql).SingleOrDefault()
                Dim retorno As Boolean = Convert.ToBoolean(geraApenas13Salario)
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same CASE normalisation as RetornaApenas13Salario, applied to gera13Ano.
    ''' </summary>
    Function RetornaApenas13SalarioAno() As Boolean
        Try
            Using cnn As SqlConnection = New Connection().banco
                Dim Sql = "SELECT CASE WHEN gera13Ano = 1 then 1 ELSE 0 end as gera13Ano FROM InformacaoEmpregador"
                Dim gera13Ano = cnn.Query(Of Integer)(Sql).SingleOrDefault()
                Dim retorno As Boolean = Convert.ToBoolean(gera13Ano)
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same CASE normalisation, applied to gera13AnoAdiantamento.
    ''' </summary>
    Function RetornaApenas13SalarioAnoTipoAdiantamento() As Boolean
        Try
            Using cnn As SqlConnection = New Connection().banco
                Dim Sql = "SELECT CASE WHEN gera13AnoAdiantamento = 1 then 1 ELSE 0 end as gera13AnoAdiantamento FROM InformacaoEmpregador"
                Dim gera13AnoAdiantamento = cnn.Query(Of Integer)(Sql).SingleOrDefault()
                Dim retorno As Boolean = Convert.ToBoolean(gera13AnoAdiantamento)
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Like RetornaXLMEnvio, but the value is not parsed as XML, and errors are shown in a message
    ''' box before Nothing is returned.
    ''' </summary>
    Function RetornaXmlLogEnvio(ByVal IDEsocial As String) As String
        Try
            Using cnn As SqlConnection = New Connection().bancoESocial
                Dim sql = "SELECT xml_envio FROM logXML WHERE id = @idEsocial"
                Dim xml = cnn.Query(Of String)(sql, New With {.idEsocial = IDEsocial}).SingleOrDefault()
                Return xml
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' True when the file is zero bytes, and also when its length cannot be read. FileInfo.Length
    ''' throws for a file that does not exist, so callers treat missing and empty files alike.
    ''' </summary>
    Function VerificaArquivoXmlVazio(ByVal caminho As String) As Boolean
        Try
            Dim stream As New System.IO.FileInfo(caminho) ' Caminho do arquivo xml
            If stream.Length = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Replaces any existing caminhoSaida with a pretty-printed copy of arquivoXml and returns that
    ''' path. Errors from file access show a message and return Nothing.
    ''' </summary>
    Function CriarArquivosXmlExportacao(ByVal arquivoXml As String, ByVal caminhoSaida As String) As String
        Try
            If File.Exists(caminhoSaida) Then
                File.Delete(caminhoSaida)
            End If

            If Not File.Exists(caminhoSaida) Then
                Using sw As StreamWriter = File.CreateText(caminhoSaida)
                    ' For malformed XML, XmlBeautifier shows its own message and returns an empty
                    ' string. The file is still created, holding only a line break, and the path
                    ' is still returned.
                    Dim xmlFormatado As String = XmlBeautifier(arquivoXml)
                    sw.WriteLine(xmlFormatado)
                    sw.Close()
                    Return caminhoSaida
                End Using
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing 'retorna nulo qaundo não cria o arquivo
        End Try
    End Function
    ''' <summary>
    ''' Builds caminhoZip from the files in caminho and then deletes the source files. Any existing
    ''' zip is deleted first; apart from that, both branches do the same work. Errors show a message
    ''' and return False.
    ''' </summary>
    Function ZiparArquivo(ByVal caminho As List(Of String), ByVal caminhoZip As String) As Boolean
        Try
            If Not File.Exists(caminhoZip) Then
                Using zip As New Ionic.Zip.ZipFile()
                    For Each envio In caminho
                        ' An empty directory path in the archive stores each file at the zip root,
                        ' without its folder. The archive is written to caminhoZip after each
                        ' addition.
                        zip.AddFile(envio, "")
                        zip.Save(caminhoZip)
                    Next
                    ' Sources are deleted only after every file has been added and saved, so an
                    ' error while zipping leaves all originals on disk.
                    For Each envio In caminho
                        If File.Exists(envio) Then
                            File.Delete(envio)
                        End If
                    Next
                End Using
            Else
                File.Delete(caminhoZip)
                Using zip As New Ionic.Zip.ZipFile()
                    For Each envio In caminho
                        zip.AddFile(envio, "")
                        zip.Save(caminhoZip)
                    Next
                    For Each envio In caminho
                        If File.Exists(envio) Then
                            File.Delete(envio)
                        End If
                    Next
                End Using
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites caminho with texto followed by a line break and returns True. Errors show a
    ''' message and return False.
    ''' </summary>
    Function ExportaErrosValidacaoXml(ByVal texto As String, ByVal caminho As String) As Boolean
        Try
            If File.Exists(caminho) Then
                File.Delete(caminho)
            End If
            If Not File.Exists(caminho) Then
                Using erros As StreamWriter = File.CreateText(caminho)
                    erros.WriteLine(texto)
                    erros.Close()
                    Return True
                End Using
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row into SincronizacoesEsocialDados in the eSocial SQL Server database and
    ''' returns Dapper's affected-row count, 1 for this single-row insert. Empresa, Firma,
    ''' UsuarioBanco, VersaoAplicativoEsocial and TipoAmbiente come from outside the method, and the
    ''' GUID is stored in its string form. Errors return Nothing.
    ''' </summary>
    Shared Function GravaSincronizacaoBancoEsocialSQLSERVER(ByVal codigoGuid As Guid, ByVal dataHoraSincronizacao As DateTime, ByVal IpInternet As String, ByVal IpLocal As String, ByVal cnpj As String, ByVal mac As String)
        Try
            Using Cnn As SqlConnection = New Connection().bancoESocial

                Dim Query = "INSERT INTO SincronizacoesEsocialDados( Empresa, Firma, CodigoGuid, DataHora, usuario, maquina, versaoEsocial, tpAmb, IpInternet, IpLocal, cnpj, mac) VALUES ( @Empresa, @Firma, @CodigoGuid, @DataHora, @usuario, @maquina, @versaoEsocial, @tpAmb, @IpInternet, @IpLocal, @cnpj, @mac);"
                Dim result = Cnn.Execute(Query, New With {.Empresa = Empresa, .Firma = Firma, .CodigoGuid = codigoGuid.ToString, .DataHora = dataHoraSincronizacao, .usuario = UsuarioBanco, .maquina = Environment.MachineName, .versaoEsocial = VersaoAplicativoEsocial, .tpAmb = TipoAmbiente, .IpInternet = IpInternet, .iplocal = IpLocal, .cnpj = cnpj, .mac = mac})
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same insert and column set as the SQL Server version, written to the MySQL database through
    ''' bancoMysql.
    ''' </summary>
    Shared Function GravaSincronizacaoBancoEsocialMysql(ByVal codigoGuid As Guid, ByVal dataHoraSincronizacao As DateTime, ByVal IpInternet As String, ByVal IpLocal As String, ByVal cnpj As String, ByVal mac As String)
        Try
            Using Cnn As MySql.Data.MySqlClient.MySqlConnection = New Connection().bancoMysql
                Dim Query = "INSERT INTO SincronizacoesEsocialDados( Empresa, Firma, CodigoGuid, DataHora, usuario, maquina, versaoEsocial, tpAmb, IpInternet, IpLocal, cnpj, mac) VALUES ( @Empresa, @Firma, @CodigoGuid, @DataHora, @usuario, @maquina, @versaoEsocial, @tpAmb, @IpInternet, @IpLocal, @cnpj, @mac);"
                Dim result = Cnn.Execute(Query, New With {.Empresa = Empresa, .Firma = Firma, .CodigoGuid = codigoGuid.ToString, .DataHora = dataHoraSincronizacao, .usuario = UsuarioBanco, .maquina = Environment.MachineName, .versaoEsocial = VersaoAplicativoEsocial, .tpAmb = TipoAmbiente, .IpInternet = IpInternet, .iplocal = IpLocal, .cnpj = cnpj, .mac = mac})
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Asks a public IP echo service for this machine's external address. IPAddress.Parse lets only
    ''' a valid IPv4 or IPv6 literal through. Network errors or a reply that is not an address show
    ''' the message and return Nothing.
    ''' </summary>
    Public Shared Function RetonaIPInternet() As String
        Try
            ' In VB, "\r\n" and "\n" are literal backslash sequences, not line breaks; the
            ' trailing newline of the reply is removed by Trim.
            Dim externalip As String = New WebClient().DownloadString("http://icanhazip.com/").Replace("\r\n", "").Replace("\n", "").Trim()
            Dim enderecoIp As System.Net.IPAddress = System.Net.IPAddress.Parse(externalip)
            Return enderecoIp.ToString
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the first IPv4 address resolved for the host name. When the host resolves only to
    ''' IPv6 addresses, the loop ends and the function returns Nothing without a message.
    ''' </summary>
    Shared Function GetLocalIPAddress() As String
        Try
            Dim host As String = System.Net.Dns.GetHostName()
            Dim ip As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(host)
            For Each endereco As System.Net.IPAddress In ip.AddressList
                If (endereco.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                    Return endereco.ToString()
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Records one sent protocol in historicosnumerosprotocolos in MySQL. The row's cnpj, mac and
    ''' DataHora come from cnpjGravalog, [Shared].mac and the current local time. Errors return
    ''' Nothing after a message.
    ''' </summary>
    Shared Function GravaHistoricosProtocoloEnviadosEsocial(ByVal evento As String, ByVal Protocolo As String, ByVal IpLocal As String, ByVal IpInternet As String, ByVal DataHora As DateTime, ByVal cnpj As String, ByVal mac As String)
        Try
            Using Cnn As MySql.Data.MySqlClient.MySqlConnection = New Connection().bancoMysql
                Dim Query = "INSERT INTO historicosnumerosprotocolos(Empresa, Firma, Evento, Protocolo, Usuario, Maquina, VersaoEsocial, tpAmb, IpLocal, IpInternet, DataHora, cnpj, mac) VALUES ( @Empresa, @Firma, @Evento, @Protocolo, @Usuario, @Maquina, @VersaoEsocial, @tpAmb, @IpLocal, @IpInternet, @DataHora, @cnpj, @mac);"
                Dim result = Cnn.Execute(Query, New With {.Empresa = Empresa, .Firma = Firma, .Evento = evento, .Protocolo = Protocolo, .Usuario = UsuarioBanco, .Maquina = Environment.MachineName, .VersaoEsocial = VersaoAplicativoEsocial, .tpAmb = TipoAmbiente, .IpLocal = IpLocal, .IpInternet = IpInternet, .DataHora = Date.Now, .cnpj = cnpjGravalog, .mac = [Shared].mac})
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns codigoGuid from the latest sync row for the current Empresa, Firma and cnpjGravalog,
    ''' which is the row whose DataHora equals the group's maximum. No rows give Nothing. Two rows
    ''' sharing that maximum make SingleOrDefault throw, which is shown and also returns Nothing.
    ''' </summary>
    Shared Function RetornaGuidMysql() As String
        Try
            Using Cnn As MySql.Data.MySqlClient.MySqlConnection = New Connection().bancoMysql
                Dim Sql = "SELECT codigoGuid FROM sincronizacoesesocialdados WHERE empresa = @empresa AND firma = @firma AND cnpj = @cnpj and dataHora = (SELECT max(DataHora) FROM sincronizacoesesocialdados where Empresa = @empresa and Firma = @firma and cnpj = @cnpj)"
                Dim result = Cnn.Query(Of String)(Sql, New With {.empresa = Empresa, .firma = Firma, .cnpj = cnpjGravalog}).SingleOrDefault
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same query against the SQL Server sync table.
    ''' </summary>
    Shared Function RetornaGuidSqlServer()
        Try
            Using Cnn As SqlConnection = New Connection().bancoESocial
                Dim Sql = "SELECT codigoGuid FROM sincronizacoesesocialdados WHERE empresa = @empresa AND firma = @firma AND cnpj = @cnpj and dataHora = (SELECT max(DataHora) FROM sincronizacoesesocialdados where Empresa = @empresa and Firma = @firma and cnpj = @cnpj)"
                Dim result = Cnn.Query(Of String)(Sql, New With {.empresa = Empresa, .firma = Firma, .cnpj = cnpjGravalog}).SingleOrDefault
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Counts the rows at the latest DataHora for this Empresa, Firma and cnpjGravalog. The count
    ''' is 0 when no sync is recorded, and otherwise at least 1, the number of rows tied at the
    ''' maximum. Errors return Nothing.
    ''' </summary>
    Shared Function EnviarPrimeiraVezMysql() As Integer?
        Try
            Using Cnn As MySql.Data.MySqlClient.MySqlConnection = New Connection().bancoMysql
                Dim Sql = "SELECT Count(*) FROM sincronizacoesesocialdados WHERE empresa = @empresa AND firma = @firma AND cnpj = @cnpj and dataHora = (SELECT max(DataHora) FROM sincronizacoesesocialdados where Empresa = @empresa and Firma = @firma and cnpj = @cnpj)"
                Dim result = Cnn.Query(Of Integer?)(Sql, New With {.empresa = Empresa, .firma = Firma, .cnpj = cnpjGravalog}).SingleOrDefault
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same count in SQL Server, with 0 returned on error, so an error and "no sync yet" look the
    ''' same to the caller.
    ''' </summary>
    Shared Function EnviarPrimeiraVezSqlServer() As Integer
        Try
            Using Cnn As SqlConnection = New Connection().bancoESocial
                Dim Sql = "SELECT Count(*) FROM sincronizacoesesocialdados WHERE empresa = @empresa AND firma = @firma AND cnpj = @cnpj AND dataHora = (SELECT max(DataHora) FROM sincronizacoesesocialdados where Empresa = @empresa and Firma = @firma and cnpj = @cnpj)"
                Dim result = Cnn.Query(Of Integer)(Sql, New With {.empresa = Empresa, .firma = Firma, .cnpj = cnpjGravalog}).SingleOrDefault
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' COUNT(*) returns one row, so result has a value whenever the query runs. The function
    ''' returns True whenever the query succeeds and False only when it throws.
    ''' </summary>
    Shared Function VerificaAntesEnviarEsocial() As Boolean
        Try
            Using Cnn As MySql.Data.MySqlClient.MySqlConnection = New Connection().bancoMysql
                Dim Sql = "select count(*) from sincronizacoesesocialdados where empresa = @empresa AND firma = @firma and cnpj = @cnpj"
                Dim result = Cnn.Query(Of Integer?)(Sql, New With {.empresa = Empresa, .firma = Firma, .cnpj = cnpjGravalog}).SingleOrDefault
                If Not IsNothing(result) Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads CGC from AFPAI02 for the current Empresa, Firma, Ano and Mes and passes it through
    ''' ExtendedMethods.RemoveSpecialCharacters. The trimmed value is returned only when
    ''' ExtendedMethods.IsCnpj accepts it; otherwise an empty string is returned.
    ''' </summary>
    Shared Function VerificaCnpjLog() As String
        Try
            Using Cnn As SqlClient.SqlConnection = New Connection().banco
                Dim Sql = "SELECT CGC FROM AFPAI02 WHERE CODEMP = @codemp and CODFIRMA = @codfirma and ano = @ano and mes = @mes"
                Dim result = Cnn.Query(Of String)(Sql, New With {.codemp = Empresa, .codfirma = Firma, .ano = Ano, .mes = Mes}).SingleOrDefault
                Dim cgc = ExtendedMethods.RemoveSpecialCharacters(result)
                Dim cnpj As String = ""
                Dim valid As Boolean = ExtendedMethods.IsCnpj(cgc)
                ' Both conditions are evaluated, because And does not short-circuit. Only a
                ' non-empty value that IsCnpj accepts is returned.
                If Not String.IsNullOrEmpty(cgc) And valid = True Then
                    cnpj = cgc.Trim
                    Return cnpj
                Else
                    Return cnpj
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the physical address of the first interface whose status is Up, formatted by
    ''' PhysicalAddress.ToString as hex digits without separators. When no interface is up,
    ''' FirstOrDefault gives Nothing, ToString throws, and an empty string is returned.
    ''' </summary>
    Public Shared Function GetMac() As String
        Try
            Dim enderecoMac As String = (From nic In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces Where nic.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up Select nic.GetPhysicalAddress).FirstOrDefault.ToString
            Return enderecoMac
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Inserts a finished logXML row with idTipoRetorno fixed at 1, which is SUCESSO, and stores
    ''' the XML strings as given. Returns True when Dapper reports a nonzero affected-row count. It
    ''' does not check whether the id already exists, unlike GravaLOG.
    ''' </summary>
    Shared Function InsertLog(ByVal idEsocial As String, ByVal evento As String, ByVal xmlEnvio As String, ByVal xmlRecibo As String, dataHora As DateTime?, ByVal protocolo As String) As Boolean
        Try
            Using Cnn As SqlConnection = New Connection().bancoESocial
                Dim Query = "Insert into logXml (evento, Xml_Envio, xml_Retorno, id, datahora, usuario, maquina, IDTipoAmbiente, idTipoRetorno, protocolo) values (@evento, @Xml_Envio, @xml_Retorno, @idEsocial, @datahora, @usuario, @maquina, @IDTipoAmbiente, @idTipoRetorno, @protocolo)"
                Dim result = Cnn.Execute(Query, New With {.evento = evento, .Xml_Envio = xmlEnvio, .xml_Retorno = xmlRecibo, .idEsocial = idEsocial, .dataHora = dataHora, .usuario = UsuarioBanco, .maquina = Environment.MachineName, .IDTipoAmbiente = TipoAmbiente, .idTipoRetorno = 1, .protocolo = protocolo}) <> 0
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ' Só aceita números 
    Public Shared Function SoNumeros(ByVal Keyascii As Short, Optional ByVal exception As String = "") As Short
        ' Keeps digit key codes and maps every other key to 0, then lets 8 (backspace) and 13
        ' (enter) through. For example, 55 ('7') returns 55, 65 ('A') returns 0 and 8 returns 8.
        If InStr("1234567890", Chr(Keyascii)) = 0 Then
            SoNumeros = 0
        Else
            SoNumeros = Keyascii
        End If
        Select Case Keyascii
            Case 8 'Aceita teclas backspace 
                SoNumeros = Keyascii
            Case 13 'Aceita teclas enter
                SoNumeros = Keyascii
        End Select
    End Function
    ''' <summary>
    ''' Sends a HEAD request with a 5-second timeout and returns True on 200 OK. Any other status, a
    ''' timeout or an unreachable host falls through to the function's default False.
    ''' </summary>
    Public Shared Function VerificarUrlDisponivel(ByVal url As String) As Boolean
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "HEAD" ' Para cada vez que for solicitar só pegar o cabeçalho, diminuir a latência na rede
            request.Timeout = 5000 ' 5 Segundos
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                If response.StatusCode = HttpStatusCode.OK Then
                    Return True
                End If
            End Using
        Catch ex As WebException
            ' A WebException carries a response only when the server answered; timeouts and
            ' name-resolution failures have none.
            If TypeOf ex.Response Is HttpWebResponse Then
                Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                If response.StatusCode = HttpStatusCode.NotFound Then
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
