' Stand-in for DevExpress WinForms (XtraBars: bar items, ribbon, accordion, flyout dialog): the ribbon shows its
' linked items as buttons and the accordion its elements as buttons, each raising the item's own event.
Namespace DevExpress.XtraBars
    Public Class BarItem
        Public Property Id As Integer
        Public Property Name As String
        Public Property Caption As String
    End Class

    Public Class BarButtonItem
        Inherits BarItem

        Public Event ItemClick(sender As Object, e As ItemClickEventArgs)
        Public ReadOnly Property ImageOptions As New DevExpress.Utils.ImageOptions

        Friend Sub PerformClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs)
        End Sub
    End Class

    Public Class ItemClickEventArgs
        Inherits EventArgs
    End Class
End Namespace

Namespace DevExpress.XtraBars.Ribbon
    Public Enum RibbonControlStyle
        [Default]
        Office2010
        Office2013
        MacOffice
        TabletOffice
    End Enum

    Public Enum RibbonQuickAccessToolbarLocation
        [Default]
        Hidden
    End Enum

    Public Enum ShowPageHeadersMode
        [Default]
        Show
        Hide
    End Enum

    Public Class RibbonForm
        Inherits Form
        Public Property Ribbon As RibbonControl
        Public Property StatusBar As RibbonStatusBar
    End Class

    Public Class RibbonPage
        Public Property Name As String
        Public Property Text As String
        Public ReadOnly Property Groups As New List(Of RibbonPageGroup)
    End Class

    Public Class RibbonPageGroup
        Public Property Name As String
        Public Property Text As String
        Public ReadOnly Property ItemLinks As New List(Of DevExpress.XtraBars.BarItem)
    End Class

    ''' <summary>A strip at the top of the form with one button for each item linked into the groups of its pages.</summary>
    Public Class RibbonControl
        Inherits FlowLayoutPanel
        Implements ISupportInitialize

        Public Sub New()
            Dock = DockStyle.Top
        End Sub

        Public ReadOnly Property ExpandCollapseItem As New DevExpress.XtraBars.BarItem
        Public ReadOnly Property SearchEditItem As New DevExpress.XtraBars.BarItem
        Public ReadOnly Property Items As New List(Of DevExpress.XtraBars.BarItem)
        Public ReadOnly Property Pages As New List(Of RibbonPage)
        Public Property MaxItemId As Integer
        Public Property RibbonStyle As RibbonControlStyle
        Public Property ShowPageHeadersMode As ShowPageHeadersMode
        Public Property StatusBar As RibbonStatusBar
        Public Property ToolbarLocation As RibbonQuickAccessToolbarLocation

        ''' <summary>
        ''' The DevExpress ribbon shows one page at a time under tabs, but this stub puts the button
        ''' items of every page and group side by side in one strip. The strip is built once, when
        ''' the control is created, so items linked later never appear, and RibbonStyle,
        ''' ShowPageHeadersMode and ToolbarLocation change nothing.
        ''' </summary>
        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            If Controls.Count > 0 Then Return
            For Each item In Pages.SelectMany(Function(p) p.Groups).SelectMany(Function(g) g.ItemLinks).OfType(Of DevExpress.XtraBars.BarButtonItem)()
                Dim b As New Button With {.Text = item.Caption, .AutoSize = True, .Height = 40}
                AddHandler b.Click, Sub() item.PerformClick()
                Controls.Add(b)
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RibbonStatusBar
        Inherits Panel

        Public Sub New()
            Dock = DockStyle.Bottom
        End Sub

        Public Property Ribbon As RibbonControl
    End Class
End Namespace

Namespace DevExpress.XtraBars.Navigation
    Public Enum ElementStyle
        Group
        Item
    End Enum

    Public Enum ExpandElementMode
        [Single]
    End Enum

    Public Enum HeaderElementType
        ContextButtons
        HeaderControl
        Image
        Text
    End Enum

    Public Enum ScrollBarMode
        Auto
    End Enum

    Public Class HeaderElementInfo
        Public Sub New(elementType As HeaderElementType)
            Me.ElementType = elementType
        End Sub

        Public ReadOnly Property ElementType As HeaderElementType
    End Class

    Public Class AccordionControlAppearances
        Public ReadOnly Property AccordionControl As New DevExpress.Utils.AppearanceObject
    End Class

    Public Class AccordionElementAppearances
        Public ReadOnly Property Normal As New DevExpress.Utils.AppearanceObject
        Public ReadOnly Property Hovered As New DevExpress.Utils.AppearanceObject
        Public ReadOnly Property Pressed As New DevExpress.Utils.AppearanceObject
    End Class

    ''' <summary>A group (top level) or an item (inside a group) of an AccordionControl.</summary>
    Public Class AccordionControlElement
        Private _enabled As Boolean = True
        Private _visible As Boolean = True
        Private _text As String
        Friend Owner As AccordionControl
        Friend Button As Button
        Friend Expanded As Boolean

        Public Event Click As EventHandler
        Public Property Name As String
        Public Property Style As ElementStyle
        Public ReadOnly Property Appearance As New AccordionElementAppearances
        Public ReadOnly Property Elements As New List(Of AccordionControlElement)
        Public ReadOnly Property HeaderTemplate As New List(Of HeaderElementInfo)

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(v As Boolean)
                _enabled = v
                Owner?.Sync()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(v As Boolean)
                _visible = v
                Owner?.Sync()
            End Set
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(v As String)
                _text = v
                Owner?.Sync()
            End Set
        End Property

        Friend Sub RaiseClick()
            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' A vertical list with a button per group and, below an open group, a button per item. Clicking a group
    ''' opens it and closes the others; clicking any element raises its Click.
    ''' </summary>
    Public Class AccordionControl
        Inherits FlowLayoutPanel
        Implements ISupportInitialize

        Public Sub New()
            FlowDirection = FlowDirection.TopDown
            WrapContents = False
            AutoScroll = True
        End Sub

        Public ReadOnly Property Appearance As New AccordionControlAppearances
        Public ReadOnly Property Elements As New List(Of AccordionControlElement)
        Public Property ExpandElementMode As ExpandElementMode
        Public Property ScrollBarMode As ScrollBarMode

        ''' <summary>
        ''' Only two levels get buttons here: groups and their direct items. The DevExpress
        ''' accordion can nest groups deeper, but deeper elements get no button in this stub. Only
        ''' the Normal appearance's colours are used, so Hovered, Pressed and HeaderTemplate change
        ''' nothing.
        ''' </summary>
        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            If Controls.Count > 0 Then Return
            If Not Appearance.AccordionControl.BackColor.IsEmpty Then BackColor = Appearance.AccordionControl.BackColor
            For Each group In Elements
                AddButton(group, 0)
                For Each item In group.Elements
                    AddButton(item, 16)
                Next
            Next
            Sync()
        End Sub

        Private Sub AddButton(element As AccordionControlElement, indent As Integer)
            Dim b As New Button With {.FlatStyle = FlatStyle.Flat, .TextAlign = ContentAlignment.MiddleLeft, .Height = 28,
                .Width = ClientSize.Width - indent - SystemInformation.VerticalScrollBarWidth - 4, .Margin = New Padding(indent, 1, 0, 0)}
            If Not element.Appearance.Normal.BackColor.IsEmpty Then b.BackColor = element.Appearance.Normal.BackColor
            If Not element.Appearance.Normal.ForeColor.IsEmpty Then b.ForeColor = element.Appearance.Normal.ForeColor
            AddHandler b.Click, Sub() Clicked(element)
            element.Owner = Me
            element.Button = b
            Controls.Add(b)
        End Sub

        Private Sub Clicked(element As AccordionControlElement)
            If Elements.Contains(element) Then
                Dim open = Not element.Expanded
                For Each group In Elements
                    group.Expanded = group Is element AndAlso open
                Next
                Sync()
            End If
            element.RaiseClick()
        End Sub

        Friend Sub Sync()
            For Each group In Elements
                ShowElement(group, group.Visible)
                For Each item In group.Elements
                    ShowElement(item, group.Visible AndAlso group.Expanded AndAlso item.Visible)
                Next
            Next
        End Sub

        Private Sub ShowElement(element As AccordionControlElement, visible As Boolean)
            If element.Button Is Nothing Then Return
            element.Button.Text = element.Text
            element.Button.Enabled = element.Enabled
            element.Button.Visible = visible
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraBars.Docking2010.Views.WindowsUI
    Public Enum FlyoutStyle
        Popup
    End Enum

    Public Class FlyoutCommand
        Public Property Text As String
        Public Property Result As DialogResult
    End Class

    Public Class FlyoutAction
        Public Property Caption As String
        Public Property Description As String
        Public ReadOnly Property Commands As New List(Of FlyoutCommand)
    End Class

    Public Class FlyoutProperties
        Public Property ButtonSize As Size
        Public Property Style As FlyoutStyle
    End Class
End Namespace

Namespace DevExpress.XtraBars.Docking2010.Customization
    Public Class FlyoutDialog
        ''' <summary>
        ''' Shows the action's caption and description with one button per command, modal over the owner, and returns
        ''' the Result of the command chosen. The dialog closes only when canClose accepts the result.
        ''' </summary>
        Public Shared Function Show(owner As Control, action As DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutAction,
                                    properties As DevExpress.XtraBars.Docking2010.Views.WindowsUI.FlyoutProperties,
                                    canClose As Predicate(Of DialogResult)) As DialogResult
            ' DevExpress draws the flyout as an overlay across the owner form, but this stub opens
            ' an ordinary modal dialog and ignores properties.Style. With a missing or hidden
            ' owner, the dialog is shown without one.
            Using dialog As New Form With {.Text = action.Caption, .FormBorderStyle = FormBorderStyle.FixedDialog, .ControlBox = False,
                    .ShowInTaskbar = False, .StartPosition = FormStartPosition.CenterParent, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .Padding = New Padding(12)}
                panel.Controls.Add(New Label With {.Text = action.Caption, .AutoSize = True, .Font = New Font(dialog.Font, FontStyle.Bold)})
                panel.Controls.Add(New Label With {.Text = action.Description, .AutoSize = True, .MaximumSize = New Size(480, 0)})
                Dim buttons As New FlowLayoutPanel With {.WrapContents = False, .AutoSize = True}
                For Each flyoutCommand In action.Commands
                    buttons.Controls.Add(New Button With {.Text = flyoutCommand.Text, .DialogResult = flyoutCommand.Result, .Size = properties.ButtonSize})
                Next
                panel.Controls.Add(buttons)
                dialog.Controls.Add(panel)
                AddHandler dialog.FormClosing, Sub(s, e) e.Cancel = Not canClose(dialog.DialogResult)
                If owner IsNot Nothing AndAlso owner.Visible Then Return dialog.ShowDialog(owner)
                Return dialog.ShowDialog()
            End Using
        End Function
    End Class
End Namespace
