' Stand-in for DevExpress WinForms (XtraEditors, Utils, LookAndFeel): thin Windows Forms subclasses and
' property bags holding only the members this program uses.
Namespace DevExpress.Utils
    Public Enum DefaultBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum HorzAlignment
        [Default]
        Center
    End Enum

    Public Enum VertAlignment
        [Default]
        Center
    End Enum

    ''' <summary>Colours, font and image of one state. When it belongs to a control, font and colours go to that control.</summary>
    Public Class AppearanceObject
        Private ReadOnly owner As Control
        Private _font As Font
        Private _foreColor As Color
        Private _backColor As Color

        Public Sub New(Optional owner As Control = Nothing)
            Me.owner = owner
        End Sub

        ''' <summary>
        ''' This stub ignores Options and pushes Font, ForeColor and BackColor straight to the
        ''' owning control. BackColor2, BorderColor, GradientMode and Image are stored but never
        ''' drawn, whereas DevExpress paints them.
        ''' </summary>
        Public Property Font As Font
            Get
                Return _font
            End Get
            Set(v As Font)
                _font = v
                If owner IsNot Nothing Then owner.Font = v
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return _foreColor
            End Get
            Set(v As Color)
                _foreColor = v
                If owner IsNot Nothing Then owner.ForeColor = v
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Return _backColor
            End Get
            Set(v As Color)
                _backColor = v
                If owner IsNot Nothing Then owner.BackColor = v
            End Set
        End Property

        Public Property BackColor2 As Color
        Public Property BorderColor As Color
        Public Property GradientMode As System.Drawing.Drawing2D.LinearGradientMode
        Public Property Image As Image
        Public ReadOnly Property Options As New AppearanceOptions
        Public ReadOnly Property TextOptions As New TextOptions
    End Class

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseBorderColor As Boolean
        Public Property UseFont As Boolean
        Public Property UseForeColor As Boolean
        Public Property UseImage As Boolean
        Public Property UseTextOptions As Boolean
    End Class

    Public Class TextOptions
        Public Property HAlignment As HorzAlignment
        Public Property VAlignment As VertAlignment
    End Class

    Public Class ImageOptions
        Public Property Image As Image
        Public Property LargeImage As Image
        Public Property Location As DevExpress.XtraEditors.ImageLocation
    End Class
End Namespace

Namespace DevExpress.LookAndFeel
    Public Class UserLookAndFeel
        Public Property SkinName As String
        Public Property UseDefaultLookAndFeel As Boolean = True
    End Class

    Public Class DefaultLookAndFeel
        Inherits Component

        ''' <summary>
        ''' SkinName set through LookAndFeel changes nothing here, whereas DevExpress applies it as
        ''' the application's default skin.
        ''' </summary>
        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public ReadOnly Property LookAndFeel As New UserLookAndFeel
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Controls
    Public Enum BorderStyles
        [Default]
        NoBorder
        Simple
    End Enum

    Public Enum PaintStyles
        [Default]
        Light
    End Enum

    Public Enum TextEditStyles
        Standard
        DisableTextEditor
        HideTextEditor
    End Enum

    Public Class ButtonPressedEventArgs
        Inherits EventArgs
    End Class
End Namespace

Namespace DevExpress.XtraEditors
    Public Enum ImageAlignToText
        None
        LeftCenter
    End Enum

    Public Enum ImageLocation
        [Default]
        MiddleLeft
    End Enum

    Public Enum LabelAutoSizeMode
        [Default]
        Vertical
    End Enum

    Public Class SimpleButton
        Inherits Button

        ''' <summary>
        ''' Only Appearance reaches the button here. The hovered, pressed and disabled appearances,
        ''' ImageOptions, ButtonStyle, PaintStyle and ToolTip are kept but have no effect, unlike in
        ''' DevExpress.
        ''' </summary>
        Public Sub New()
            Appearance = New DevExpress.Utils.AppearanceObject(Me)
        End Sub

        Public ReadOnly Property Appearance As DevExpress.Utils.AppearanceObject
        Public ReadOnly Property AppearanceDisabled As New DevExpress.Utils.AppearanceObject
        Public ReadOnly Property AppearanceHovered As New DevExpress.Utils.AppearanceObject
        Public ReadOnly Property AppearancePressed As New DevExpress.Utils.AppearanceObject
        Public ReadOnly Property ImageOptions As New DevExpress.Utils.ImageOptions
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public Property ButtonStyle As DevExpress.XtraEditors.Controls.BorderStyles
        Public Property PaintStyle As DevExpress.XtraEditors.Controls.PaintStyles
        Public Property ShowFocusRectangle As DevExpress.Utils.DefaultBoolean
        Public Property ToolTip As String
    End Class

    Public Class LabelControl
        Inherits Label

        ''' <summary>
        ''' ToolTip, AppearanceHovered and the Vertical auto-size mode are stored but unused in this
        ''' stub, whereas DevExpress shows the tooltip and wraps the text.
        ''' </summary>
        Public Sub New()
            Appearance = New DevExpress.Utils.AppearanceObject(Me)
        End Sub

        Public ReadOnly Property Appearance As DevExpress.Utils.AppearanceObject
        Public ReadOnly Property AppearanceHovered As New DevExpress.Utils.AppearanceObject
        Public Property AutoSizeMode As LabelAutoSizeMode
        Public Property ImageAlignToText As ImageAlignToText
        Public Property ToolTip As String
    End Class

    Public Class ProgressBarControl
        Inherits ProgressBar

        Public Sub New()
            Properties = New DevExpress.XtraEditors.Repository.RepositoryItemProgressBar(Me)
        End Sub

        Public ReadOnly Property Properties As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar

        ''' <summary>The bar position, kept between Minimum and Maximum.</summary>
        Public Property EditValue As Object
            Get
                Return Value
            End Get
            Set(v As Object)
                Value = Math.Max(Minimum, Math.Min(Maximum, CInt(v)))
            End Set
        End Property
    End Class

    Public Class MarqueeProgressBarControl
        Inherits ProgressBar

        Public Sub New()
            Style = ProgressBarStyle.Marquee
            Properties = New DevExpress.XtraEditors.Repository.RepositoryItemMarqueeProgressBar(Me)
        End Sub

        Public ReadOnly Property Properties As DevExpress.XtraEditors.Repository.RepositoryItemMarqueeProgressBar
        Public Property EditValue As Object
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Repository
    Public Class RepositoryItem
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
    End Class

    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItem

        Public Event ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        Public Property TextEditStyle As DevExpress.XtraEditors.Controls.TextEditStyles

        Friend Sub RaiseButtonClick()
            RaiseEvent ButtonClick(Me, New DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        End Sub
    End Class

    Public Class RepositoryItemProgressBar
        Implements ISupportInitialize
        Private ReadOnly owner As ProgressBar

        Friend Sub New(owner As ProgressBar)
            Me.owner = owner
        End Sub

        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel

        Public Property Maximum As Integer
            Get
                Return owner.Maximum
            End Get
            Set(v As Integer)
                owner.Maximum = v
            End Set
        End Property

        Public Property [Step] As Integer
            Get
                Return owner.Step
            End Get
            Set(v As Integer)
                owner.Step = v
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RepositoryItemMarqueeProgressBar
        Implements ISupportInitialize
        Private ReadOnly owner As ProgressBar

        Friend Sub New(owner As ProgressBar)
            Me.owner = owner
        End Sub

        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        ''' <summary>
        ''' MarqueeWidth is ignored by this stub; only MarqueeAnimationSpeed reaches the bar.
        ''' </summary>
        Public Property MarqueeWidth As Integer

        Public Property MarqueeAnimationSpeed As Integer
            Get
                Return owner.MarqueeAnimationSpeed
            End Get
            Set(v As Integer)
                owner.MarqueeAnimationSpeed = v
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
