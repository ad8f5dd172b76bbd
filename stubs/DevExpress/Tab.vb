' Stand-in for DevExpress WinForms (XtraTab, XtraSplashScreen): a TabControl raising the page-changing events,
' and a splash manager that shows and closes a form of the given type.
Namespace DevExpress.XtraTab
    Public Class XtraTabPage
        Inherits TabPage
    End Class

    Public Class TabPageChangingEventArgs
        Inherits CancelEventArgs
    End Class

    Public Class TabPageChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class XtraTabControl
        Inherits TabControl
        Implements ISupportInitialize

        Public Event SelectedPageChanging(sender As Object, e As TabPageChangingEventArgs)
        Public Event SelectedPageChanged(sender As Object, e As TabPageChangedEventArgs)

        Public Property SelectedTabPage As XtraTabPage
            Get
                Return TryCast(SelectedTab, XtraTabPage)
            End Get
            Set(v As XtraTabPage)
                If TabPages.Contains(v) Then SelectedTab = v
            End Set
        End Property

        Public Property SelectedTabPageIndex As Integer
            Get
                Return SelectedIndex
            End Get
            Set(v As Integer)
                SelectedIndex = v
            End Set
        End Property

        Protected Overrides Sub OnSelecting(e As TabControlCancelEventArgs)
            Dim changing As New TabPageChangingEventArgs
            ' Neither event's arguments carry pages in this stub, unlike DevExpress, whose
            ' arguments give the previous and the new page.
            RaiseEvent SelectedPageChanging(Me, changing)
            e.Cancel = changing.Cancel
            MyBase.OnSelecting(e)
        End Sub

        Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
            MyBase.OnSelectedIndexChanged(e)
            RaiseEvent SelectedPageChanged(Me, New TabPageChangedEventArgs)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraSplashScreen
    Public Class SplashScreenManager
        Private Shared shown As Form

        ''' <summary>Shows a new form of the given type, centred, without blocking the caller.</summary>
        Public Shared Sub ShowForm(formType As Type, useFadeIn As Boolean, useFadeOut As Boolean)
            CloseForm(False, False)
            ' The fade flags are ignored and the form runs on the caller's thread in this stub,
            ' whereas DevExpress fades the form and shows it on a thread of its own.
            shown = CType(Activator.CreateInstance(formType), Form)
            shown.StartPosition = FormStartPosition.CenterScreen
            shown.Show()
            shown.Refresh()
        End Sub

        Public Shared Sub CloseForm(throwIfNotShown As Boolean, waitForClose As Boolean)
            If shown Is Nothing Then
                If throwIfNotShown Then Throw New InvalidOperationException("No splash form is shown.")
                Return
            End If
            shown.Close()
            shown = Nothing
        End Sub
    End Class
End Namespace
