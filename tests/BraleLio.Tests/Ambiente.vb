<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Brings the program to the state its start leaves, with the stand-ins that tests/run brings up and the
''' settings stubs/up writes: PrincipalForm's own Load (registry settings, payroll checks, XSD list, certificate),
''' with its Shown once, as the first start on a new eSocial database, up to the restart box; then, for the
''' restart, Load and what Shown sets before the first-synchronization check (Shown itself is not run again:
''' leaving a box by an exception more than once leaves Mono's later dialogs unshown). The tests begin behind
''' that check and never record a synchronization.
''' </summary>
Public Module Ambiente

    Private bancoCriado As Boolean

    Public Function NovoPrincipal() As PrincipalForm
        ' The forms stay off the test thread's synchronization context: with the one WinForms installs there, Mono's
        ' HTTP client was seen to post the end of a web-service call to this thread while the program's synchronous
        ' call blocks it, so the call waited out its timeout. Nothing pumps this thread but the program's own dialogs.
        WindowsFormsSynchronizationContext.AutoInstall = False
        If Not bancoCriado Then
            [Shared].IP = Interaction.GetSetting("Folha", "Padrao", "IP")
            [Shared].UsuarioBanco = Interaction.GetSetting("Folha", "Padrao", "Usuario")
            [Shared].SenhaBanco = Interaction.GetSetting("Folha", "Padrao", "SENHA")
            [Shared].BancoDeDados = Interaction.GetSetting("Folha", "Padrao", "UltimoBanco")
            Dim esocial = Interaction.GetSetting("Folha", "Padrao", "eSocial")
            Using banco = New Connection().banco
                If banco.ExecuteScalar(Of Integer)("SELECT COUNT(*) FROM sys.databases WHERE name = @esocial", New With {esocial}) > 0 Then
                    banco.Execute("DROP DATABASE " & esocial)
                End If
            End Using
            Iniciar(Abrir(New PrincipalForm()))
            bancoCriado = True
        End If
        Dim form = Abrir(New PrincipalForm())
        ' The restart's Shown stops at the first-synchronization prompt; what it sets before that:
        [Shared].Grupo = New Business.ValorParametroBusiness().Item().grupo
        form.GetType().GetField("listaDescricaoErrosRelatorio", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(form, New RelatorioErroDescricaoBusiness().ListarErrosEventos())
        Return form
    End Function

    ''' <summary>
    ''' Runs the window's Shown up to the first box it opens, where the program waits for the user: on a first
    ''' start, the restart request (the process ends after it). The box is left unanswered: the steps stop there.
    ''' </summary>
    Private Sub Iniciar(form As Form)
        Dim caixa As Form = Nothing
        Try
            Respondendo(DialogResult.None, Sub() Chamar(form, "OnShown", EventArgs.Empty), form,
                        Sub(aberta)
                            caixa = aberta
                            Throw New OperationCanceledException()
                        End Sub)
        Catch ex As Exception When TypeOf ex.GetBaseException() Is OperationCanceledException
            ' Leaving the box's modal loop by the exception leaves the box open and the window it disabled disabled.
            caixa.Dispose()
            form.Enabled = True
        End Try
    End Sub

    ''' <summary>Runs a method of the program, private ones included, as its own events would.</summary>
    Public Function Chamar(alvo As Object, metodo As String, ParamArray argumentos() As Object) As Object
        Dim tipo = alvo.GetType()
        Do
            Dim m = tipo.GetMethod(metodo, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If m IsNot Nothing Then Return m.Invoke(alvo, argumentos)
            tipo = tipo.BaseType
        Loop
    End Function

    ''' <summary>A field or control of a form, private ones included.</summary>
    Public Function Campo(alvo As Object, nome As String) As Object
        Const todos = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim p = alvo.GetType().GetProperty(nome, todos)
        If p IsNot Nothing Then Return p.GetValue(alvo)
        Return alvo.GetType().GetField(nome, todos).GetValue(alvo)
    End Function

    ''' <summary>Clicks a menu element: raises its Click as the menu does.</summary>
    Public Sub Clicar(form As Object, elemento As String)
        Chamar(Campo(form, elemento), "RaiseClick")
    End Sub

    ''' <summary>Clicks a button of a form (a ribbon item or a button).</summary>
    Public Sub ClicarBotao(form As Object, botao As String)
        Dim alvo = Campo(form, botao)
        If TypeOf alvo Is Control Then Chamar(alvo, "OnClick", EventArgs.Empty) Else Chamar(alvo, "PerformClick")
    End Sub

    ''' <summary>Runs a form's Load, as showing it does.</summary>
    Public Function Abrir(Of T As Form)(form As T) As T
        Chamar(form, "OnLoad", EventArgs.Empty)
        Return form
    End Function

    ''' <summary>
    ''' Answers every dialog the program opens (message boxes, the flyout box) with the given result while
    ''' acao runs, as a user pressing that button would; lendo sees each dialog first.
    ''' </summary>
    Public Sub Respondendo(resposta As DialogResult, acao As Action, Optional principal As Form = Nothing, Optional lendo As Action(Of Form) = Nothing)
        Dim relogio As New Timer With {.Interval = 300}
        AddHandler relogio.Tick, Sub()
                                     For Each aberto As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                         If aberto.Modal AndAlso aberto IsNot principal Then
                                             If lendo IsNot Nothing Then lendo(aberto)
                                             aberto.DialogResult = resposta
                                         End If
                                     Next
                                 End Sub
        relogio.Start()
        Try
            acao()
        Finally
            relogio.Stop()
        End Try
    End Sub

    Public Function Consulta(Of T)(sql As String, Optional parametros As Object = Nothing) As List(Of T)
        Using banco = New Connection().bancoESocial
            Return banco.Query(Of T)(sql, parametros).ToList()
        End Using
    End Function

End Module
