' Runs the form's startup checks and the cycle that finds, processes and records pending events.
' PrincipalForm_Load runs when the form loads. It reads the command line, fills fields of [Shared]
' from Utils and XSDVersaoBusiness, creates working folders and files, and ends the process with
' Environment.Exit(0) on the first failed check. ConsultaPendentes and ProcessoPendentes call
' VerificaRegistrosEmProcessamento between calls to LimparListas, so the form-level event lists
' are emptied before and after each pass. GravarProcessamento sends the outcome of one event to
' the business class for its code.
Imports System.Net.Mail
Imports BraleLio.WsEnvioLoteEventos
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Serialization
Imports BraleLio.TReinf
Imports DevExpress.XtraEditors
Imports Stimulsoft.Report
Imports DevExpress.XtraBars
Imports DevExpress.XtraTab
Imports DevExpress.Utils
Imports DevExpress.XtraBars.Navigation
Imports System.Linq
Imports DevExpress.Printing.ExportHelpers.XmlDgmlExportHelper

Partial Public Class PrincipalForm


    ''' <summary>
    ''' Chooses the business class by the event's Nome, upper-cased so that "s1000" and "S1000"
    ''' reach the same Case. It passes the return type, the success flag, the event Id, the message
    ''' and the optional receipt number to that class's UpdateEventoProcessado. Nome must not be
    ''' Nothing, since ToUpper is called on it. A name with no Case here, such as S2221 or S5001,
    ''' falls through the Select with no update and no error.
    ''' </summary>
    Private Sub GravarProcessamento(evento As Evento, retornoProcessamento As Boolean, mensagemProcessamento As String,
                                    idTipoRetorno As Integer, Optional numeroRecibo As String = Nothing, Optional listLog As List(Of LogXml) = Nothing, Optional codigo As String = Nothing)
        Select Case evento.Nome.ToUpper()
            Case "S1000"
                ' Each branch creates a new business object, calls it once and lets it go out of
                ' scope at the end of the Case, so no business state carries over between calls.
                Dim s1000Business As S1000Business = New S1000Business()
                Dim resultado As Boolean = s1000Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)

            Case "S1005"
                Dim s1005Business As S1005Business = New S1005Business()
                Dim resultado As Boolean = s1005Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S1010"
                Dim s1010Business As S1010Business = New S1010Business()
                Dim resultado As Boolean = s1010Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S1020"
                Dim s1020Business As S1020Business = New S1020Business()
                Dim resultado As Boolean = s1020Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S1070"
                Dim s1070Business As S1070Business = New S1070Business()
                Dim resultado As Boolean = s1070Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2190"
                Dim s2190Business As S2190Business = New S2190Business()
                Dim resultado As Boolean = s2190Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2200"
                Dim s2200Business As S2200Business = New S2200Business()
                Dim resultado As Boolean = s2200Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2205"
                Dim s2205Business As S2205Business = New S2205Business()
                Dim resultado As Boolean = s2205Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2206"
                Dim s2206Business As S2206Business = New S2206Business()
                Dim resultado As Boolean = s2206Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2230"
                Dim s2230Business As S2230Business = New S2230Business()
                Dim resultado As Boolean = s2230Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2231"
                Dim s2231Business As S2231Business = New S2231Business()
                Dim resultado As Boolean = s2231Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2298"
                Dim s2298Business As S2298Business = New S2298Business()
                Dim resultado As Boolean = s2298Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2299"
                Dim s2299Business As S2299Business = New S2299Business()
                Dim resultado As Boolean = s2299Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2300"
                Dim s2300Business As S2300Business = New S2300Business()
                Dim resultado As Boolean = s2300Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2306"
                Dim s2306Business As S2306Business = New S2306Business()
                Dim resultado As Boolean = s2306Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2399"
                Dim s2399Business As S2399Business = New S2399Business()
                Dim resultado As Boolean = s2399Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2400"
                Dim s2400Business As S2400Business = New S2400Business()
                Dim resultado As Boolean = s2400Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2405"
                Dim s2405Business As S2405Business = New S2405Business()
                Dim resultado As Boolean = s2405Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2410"
                Dim s2410Business As S2410Business = New S2410Business()
                Dim resultado As Boolean = s2410Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2416"
                Dim s2416Business As S2416Business = New S2416Business()
                Dim resultado As Boolean = s2416Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2418"
                Dim s2418Business As S2418Business = New S2418Business()
                Dim resultado As Boolean = s2418Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            Case "S2420"
                Dim s2420Business As S2420Business = New S2420Business()
                Dim resultado As Boolean = s2420Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)
            ' S3000 is the only branch that forwards both listLog and codigo; codigo has no effect
            ' for any other event name.
            Case "S3000"
                Dim s3000Business As S3000Business = New S3000Business()
                Dim resultado As Boolean = s3000Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento, evento.Id,
                                                                                mensagemProcessamento, numeroRecibo, listLog,
                                                                                codigo)

            ' S1200, S1210, S1299 and S3000 are the only codes that forward listLog, so log
            ' entries passed with any other name are not handed on.
            Case "S1200"
                Dim s1200Business As S1200Business = New S1200Business()
                Dim resultado As Boolean = s1200Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo,
                                                                                listLog)

            Case "S1202"
                Dim s1202Business As S1202Business = New S1202Business()

                Dim resultado As Boolean = s1202Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)

            Case "S1207"
                Dim s1207Business As S1207Business = New S1207Business()

                Dim resultado As Boolean = s1207Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)

            Case "S1210"
                Dim s1210Business As S1210Business = New S1210Business()
                Dim resultado As Boolean = s1210Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo,
                                                                                listLog)

            Case "S1260"
                Dim s1260Business As S1260Business = New S1260Business()
                Dim resultado As Boolean = s1260Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)


            Case "S1270"
                Dim s1270Business As S1270Business = New S1270Business()

                Dim resultado As Boolean = s1270Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)

            Case "S1280"
                Dim s1280Business As S1280Business = New S1280Business()

                Dim resultado As Boolean = s1280Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)

            Case "S1298"
                Dim s1298Business As S1298Business = New S1298Business()

                Dim resultado As Boolean = s1298Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)


            Case "S1299"
                Dim s1299Business As S1299Business = New S1299Business()

                Dim resultado As Boolean = s1299Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo,
                                                                                listLog)
            ' S2210, S2220 and S2240 follow the same pattern. Their place after S1299 does not
            ' matter, since only the one Case whose label equals the name runs.
            Case "S2210"
                Dim s2210Business As S2210Business = New S2210Business()

                Dim resultado As Boolean = s2210Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)

            Case "S2220"
                Dim s2220Business As S2220Business = New S2220Business()
                Dim resultado As Boolean = s2220Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)

            Case "S2240"
                Dim s2240Business As S2240Business = New S2240Business()
                Dim resultado As Boolean = s2240Business.UpdateEventoProcessado(idTipoRetorno, retornoProcessamento,
                                                                                evento.Id,
                                                                                mensagemProcessamento, numeroRecibo)

        End Select
    End Sub

    ''' <summary>
    ''' Empties the form-level lists that the event passes fill: eventoList first, then one list per
    ''' event code. A list is cleared only when it exists. A list that is still Nothing stays
    ''' Nothing and is not created here, so code that reads these lists later must still allow for
    ''' Nothing. Clear keeps the same list instance, so any other reference to that list also sees
    ''' it empty.
    ''' </summary>
    Public Sub LimparListas()

        If Not IsNothing(eventoList) Then
            eventoList.Clear()
        End If

        If Not IsNothing(s1000List) Then
            s1000List.Clear()
        End If

        If Not IsNothing(s1005List) Then
            s1005List.Clear()
        End If

        If Not IsNothing(s1010List) Then
            s1010List.Clear()
        End If

        If Not IsNothing(s1020List) Then
            s1020List.Clear()
        End If

        If Not IsNothing(s1070List) Then
            s1070List.Clear()
        End If

        If Not IsNothing(s2190List) Then
            s2190List.Clear()
        End If

        If Not IsNothing(s2200List) Then
            s2200List.Clear()
        End If

        If Not IsNothing(s2205List) Then
            s2205List.Clear()
        End If

        If Not IsNothing(s2206List) Then
            s2206List.Clear()
        End If

        If Not IsNothing(s2210List) Then
            s2210List.Clear()
        End If

        If Not IsNothing(s2220List) Then
            s2220List.Clear()
        End If

        If Not IsNothing(s2221List) Then
            s2221List.Clear()
        End If

        If Not IsNothing(s2230List) Then
            s2230List.Clear()
        End If

        If Not IsNothing(s2231List) Then
            s2231List.Clear()
        End If

        If Not IsNothing(s2240List) Then
            s2240List.Clear()
        End If

        If Not IsNothing(s2245List) Then
            s2245List.Clear()
        End If

        If Not IsNothing(s2250List) Then
            s2250List.Clear()
        End If

        If Not IsNothing(s2260List) Then
            s2260List.Clear()
        End If

        If Not IsNothing(s2298List) Then
            s2298List.Clear()
        End If

        If Not IsNothing(s2299List) Then
            s2299List.Clear()
        End If

        If Not IsNothing(s2300List) Then
            s2300List.Clear()
        End If

        If Not IsNothing(s2306List) Then
            s2306List.Clear()
        End If

        ' Visual Basic names are case-insensitive, so the capital S still refers to the same
        ' field, whatever its declared casing.
        If Not IsNothing(S2399List) Then
            S2399List.Clear()
        End If

        If Not IsNothing(s2400List) Then
            s2400List.Clear()
        End If

        If Not IsNothing(s2405List) Then
            s2405List.Clear()
        End If

        If Not IsNothing(s2410List) Then
            s2410List.Clear()
        End If

        If Not IsNothing(s2416List) Then
            s2416List.Clear()
        End If

        If Not IsNothing(s2418List) Then
            s2418List.Clear()
        End If

        If Not IsNothing(s2420List) Then
            s2420List.Clear()
        End If

        If Not IsNothing(s3000List) Then
            s3000List.Clear()
        End If

        If Not IsNothing(s5001List) Then
            s5001List.Clear()
        End If

        If Not IsNothing(s5002List) Then
            s5002List.Clear()
        End If

        If Not IsNothing(s5003List) Then
            s5003List.Clear()
        End If

        If Not IsNothing(s5011List) Then
            s5011List.Clear()
        End If

        If Not IsNothing(s5012List) Then
            s5012List.Clear()
        End If

        If Not IsNothing(s5013List) Then
            s5013List.Clear()
        End If


        ' The s1200List to s1300List group is cleared last. Each Clear is independent of the
        ' others, so the order of these blocks has no effect.
        If Not IsNothing(s1200List) Then
            s1200List.Clear()
        End If

        If Not IsNothing(s1202List) Then
            s1202List.Clear()
        End If

        If Not IsNothing(s1207List) Then
            s1207List.Clear()
        End If

        If Not IsNothing(s1210List) Then
            s1210List.Clear()
        End If

        If Not IsNothing(s1250List) Then
            s1250List.Clear()
        End If

        If Not IsNothing(s1260List) Then
            s1260List.Clear()
        End If

        If Not IsNothing(s1270List) Then
            s1270List.Clear()
        End If

        If Not IsNothing(s1280List) Then
            s1280List.Clear()
        End If

        If Not IsNothing(s1295List) Then
            s1295List.Clear()
        End If

        If Not IsNothing(s1298List) Then
            s1298List.Clear()
        End If

        If Not IsNothing(s1299List) Then
            s1299List.Clear()
        End If

        If Not IsNothing(s1300List) Then
            s1300List.Clear()
        End If


    End Sub

    ''' <summary>
    ''' Runs the startup sequence in a fixed order: command line, window title, environment type,
    ''' version, folders and files, framework check, employer CNPJ, establishment code, XSD version,
    ''' tab handler, event buttons, certificate and log CNPJ. Every failed check shows a message and
    ''' then calls Environment.Exit(0). That ends the process at once, so later steps never run with
    ''' a missing value.
    ''' </summary>
    Private Sub PrincipalForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Called before anything else in Load, ahead of the first reads of [Shared] fields below.
        GetCommandLineArgs()

        ' The product version is stored in [Shared].VersaoAplicativoEsocial so that other code can
        ' read the running version.
        Dim versaoAplicativo As String = Application.ProductVersion

        [Shared].VersaoAplicativoEsocial = versaoAplicativo

        ' A first, shorter title is set before the Try, so the window shows the period and the
        ' entity before any check runs. Mes is padded to two digits: "3" shows as "03" and "12"
        ' stays "12". An exception from GetNomeEmpresa at this point is outside the Catch below.
        Me.Text = "Versão:" & versaoAplicativo & " - Periodo de Validade Selecionado: " & [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c) & " - Entidade: " & (New Utils()).GetNomeEmpresa()
        Try
            [Shared].TipoAmbiente = (New Utils()).RetornaTipoAmbiente()


            ' The environment type is tested through its IntegerToString form. A null or empty
            ' result means no type is set up, and startup ends.
            If String.IsNullOrEmpty([Shared].TipoAmbiente.IntegerToString) Then

                MessageBox.Show("Favor cadastrar o tipo de ambiente na folha o tipo de ambiente de envio", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Environment.Exit(0)
            End If

            [Shared].VersaoEsocial = (New Utils()).RetornaVersaoEsocial()

            ' The title is rebuilt now that the environment type and the version are known, and it
            ' replaces the shorter one set before the Try.
            Me.Text = "Versão do Aplicativo:" & versaoAplicativo & " - Periodo de Validade Selecionado: " & [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c) & " - Entidade: " & (New Utils()).GetNomeEmpresa() & " - Tipo Ambiente: " & [Shared].TipoAmbiente & " - Versão Esocial: " & [Shared].VersaoEsocial

            ' The folders and auxiliary files are created in this order, and each step returns
            ' False on failure. The XML folder is created before the XML files step, then the
            ' reports folder and the XSD folder follow.
            Dim resultadoCriaPasta = (New Utils()).CriarPastaXml()

            If resultadoCriaPasta = False Then

                MessageBox.Show("Erro ao criar pasta auxiliar xml do esocial", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Environment.Exit(0)
            End If

            Dim resultadoCriaArquivosXml = (New Utils()).CriaArquivosXml()

            If resultadoCriaArquivosXml = False Then

                MessageBox.Show("Erro ao criar arquivos auxiliar xml do esocial", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Environment.Exit(0)
            End If


            Dim resultadoPastaRelatorios = (New Utils()).CriarPastaRelatorios()

            If resultadoPastaRelatorios = False Then

                MessageBox.Show("Erro ao criar pasta Relatorios do esocial", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Environment.Exit(0)
            End If

            Dim resultadoPastaXsd = (New Utils()).CriarPastaXsd()

            If resultadoPastaXsd = False Then

                MessageBox.Show("Erro ao criar pasta do xsd", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Environment.Exit(0)
            End If


            ' GetVersionFrameworkMin returns False when the installed framework does not meet the
            ' minimum named in the message.
            Dim resultadoFramework = (New Utils()).GetVersionFrameworkMin()

            If resultadoFramework = False Then

                MessageBox.Show("Por favor Instale a versão do don net framework 4.6.2 ou superior para executar o sistema", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Dim message As String = "Deseja fazer o download do don net framework 4.6.2?"
                Dim caption As String = ""
                Dim buttons As MessageBoxButtons = MessageBoxButtons.YesNo
                Dim result As DialogResult


                ' Both answers end the process. Yes first opens the download page in the default
                ' browser through Process.Start, and No exits at once.
                result = MessageBox.Show(message, caption, buttons, MessageBoxIcon.Question)

                If result = DialogResult.Yes Then

                    System.Diagnostics.Process.Start("https://www.microsoft.com/pt-br/download/details.aspx?id=53344")
                    Environment.Exit(0)
                Else

                    Environment.Exit(0)
                End If


            End If

            ' Buscando cnpj empregador no cadastro de firma
            [Shared].CNPJEmpregador = (New Utils()).RetornaCnpjEmpregador()

            ' Both Nothing and an empty string are rejected. The message shows [Shared].Ano and
            ' [Shared].Mes so the user knows which period's record to fill.
            If String.IsNullOrEmpty([Shared].CNPJEmpregador) Then

                MessageBox.Show("Favor cadastrar o cnpj empregador na folha de pagamento na competência selecionada! Informação Empregador. Campo: Informacao Empregador (Transmissor) " & [Shared].Ano & " - " & [Shared].Mes, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Environment.Exit(0)
            End If
            [Shared].CodigoEstabelecimento = (New Utils()).RetornaCodigoEstabelecimento()


            ' Only a Nothing result stops startup here. Unlike the CNPJ check above, an empty
            ' string is not tested.
            If IsNothing([Shared].CodigoEstabelecimento) Then

                MessageBox.Show("Favor cadastrar o Codigo do Estabelecimento na folha de pagamento na competência selecionada! Cadastro de firma. Campo:[codigo Estabelecimento] " & [Shared].Ano & " - " & [Shared].Mes, "",
                      MessageBoxButtons.OK,
                      MessageBoxIcon.Information)
                Environment.Exit(0)

            End If

            [Shared].VersaoXSD = (New XSDVersaoBusiness()).Get()

            ' A Nothing result from XSDVersaoBusiness.Get is reported as a failed database
            ' connection, and startup ends.
            If IsNothing([Shared].VersaoXSD) Then
                MessageBox.Show("Falha ao conectar ao banco mysql para buscar o nome dos arquivos xsd do esocial", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Environment.Exit(0)

            End If

            ' The tab-change handler is called directly with Nothing for both sender and arguments
            ' to run its logic once at startup. That handler must therefore not dereference either
            ' argument.
            XtraTabControl1_SelectedPageChanging(Nothing, Nothing)


            ' The 43 event elements are gathered into eventoElements, and all of them are wired to
            ' the same click handler, which receives the clicked element as sender. AddHandler
            ' runs every time Load runs, so the handler is attached once per load.
            eventoElements = {s1000Element, s1005Element, s1010Element, s1020Element, s1070Element, s1200Element,
            s1202Element, s1207Element, s1210Element, s1260Element, s1280Element, s1295Element, s1298Element, s1299Element,
            s1300Element, s2190Element, s2200Element, s2205Element, s2206Element, s2210Element, s2220Element, s2221Element,
            s2230Element, s2231Element, s2240Element, s2298Element, s2299Element, s2300Element,
            s2306Element, s2399Element, s2400Element, s2405Element, s2410Element, s2416Element,
            s2418Element, s2420Element, s3000Element, s5001Element, s5002Element, s5003Element, s5011Element, s5012Element, s5013Element}
            For Each elemento In eventoElements
                AddHandler elemento.Click, AddressOf eventoElement_Click
            Next

            ' The seven separator labels and, below, the eight event labels are kept in arrays so
            ' that other members of the form can work over them as groups.
            separatorLabels = {separator1Label, separator2Label, separator3Label, separator4Label,
            separator5Label, separator6Label, separator7Label}

            eventoLabels = {evento1Label, evento2Label, evento3Label, evento4Label, evento5Label, evento6Label,
            evento7Label, evento8Label}

            VerificaCertificadoSelecionado()
            ' VerificaCnpjLog is called as a Shared method of Utils, unlike the instance calls
            ' above. An empty or Nothing result ends startup, and the message then shows no value
            ' after the colon.
            [Shared].cnpjGravalog = Utils.VerificaCnpjLog()
            If String.IsNullOrEmpty([Shared].cnpjGravalog) Then
                MessageBox.Show("Não foi possivel pegar o Cnpj para o Log: " & [Shared].cnpjGravalog, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Environment.Exit(0)
            End If

            ' Sets the initial control state: exclusion and rectification start disabled, and the
            ' selection check box starts enabled.
            exclusaoButton.Enabled = False
            retificacaoSimpleButton.Enabled = False
            selecionarCheckBox.Enabled = True

            relacaoErroLabel.BackColor = Color.WhiteSmoke


        Catch ex As Exception
            ' Any exception raised inside the Try is shown as "Erro Load" and ends the
            ' application. The title steps before the Try are not covered by this handler.
            MsgBox("Erro Load: " & ex.Message.ToString)
            Environment.Exit(0)
        End Try


    End Sub

    ''' <summary>
    ''' Refreshes the processing status of records without sending anything. The lists are emptied
    ''' so the check starts from nothing, VerificaRegistrosEmProcessamento runs, and the lists are
    ''' emptied again so its results do not stay in memory for the next caller.
    ''' </summary>
    Public Sub ConsultaPendentes()
        LimparListas()
        VerificaRegistrosEmProcessamento()
        LimparListas()
    End Sub

    ''' <summary>
    ''' Does the same refresh as ConsultaPendentes, but places a processing step between two status
    ''' checks. The second VerificaRegistrosEmProcessamento sees the state left by ProcessarEventos.
    ''' </summary>
    Public Sub ProcessoPendentes()

        LimparListas()
        VerificaRegistrosEmProcessamento()

        ' Keeps only events whose idTipoRetorno is AGUARDANDO_PROCESSAMENTO; for example, five
        ' events with two awaiting leave two. Where and ToList build a new list and assign it to
        ' eventoList, so any other reference to the old list still holds all five. eventoList must
        ' not be Nothing here, or Where throws ArgumentNullException.
        eventoList = eventoList.Where(Function(x) x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()

        ' ProcessarEventos works on the filtered eventoList. When no event is waiting, it is not
        ' called.
        If eventoList.Count > 0 Then
            ProcessarEventos()
        End If

        ' After processing, the lists are cleared, the status is checked again, and the results
        ' are cleared. The lists are left empty when the method returns.
        LimparListas()
        VerificaRegistrosEmProcessamento()
        LimparListas()

    End Sub


End Class
