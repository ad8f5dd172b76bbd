<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ConversaoMatriculaForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.novoBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.salvarBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.excluirBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.matriculaAnteriorLabel = New System.Windows.Forms.Label()
        Me.matriculaAnteriorTextBox = New System.Windows.Forms.TextBox()
        Me.matriculaBWLabel = New System.Windows.Forms.Label()
        Me.matriculaBWTextBox = New System.Windows.Forms.TextBox()
        Me.deparaGridControl = New DevExpress.XtraGrid.GridControl()
        Me.deparaGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.deparaGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.deparaGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem, Me.novoBarButtonItem, Me.salvarBarButtonItem, Me.excluirBarButtonItem})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 4
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.TabletOffice
        Me.RibbonControl1.ShowPageHeadersMode = DevExpress.XtraBars.Ribbon.ShowPageHeadersMode.Show
        Me.RibbonControl1.Size = New System.Drawing.Size(534, 60)
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        Me.RibbonControl1.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
        '
        'novoBarButtonItem
        '
        Me.novoBarButtonItem.Caption = "Novo"
        Me.novoBarButtonItem.Id = 1
        Me.novoBarButtonItem.Name = "novoBarButtonItem"
        '
        'salvarBarButtonItem
        '
        Me.salvarBarButtonItem.Caption = "Salvar"
        Me.salvarBarButtonItem.Id = 2
        Me.salvarBarButtonItem.Name = "salvarBarButtonItem"
        '
        'excluirBarButtonItem
        '
        Me.excluirBarButtonItem.Caption = "Excluir"
        Me.excluirBarButtonItem.Id = 3
        Me.excluirBarButtonItem.Name = "excluirBarButtonItem"
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1})
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "RibbonPage1"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.novoBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.salvarBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.excluirBarButtonItem)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Conversão"
        '
        'RibbonStatusBar1
        '
        Me.RibbonStatusBar1.Location = New System.Drawing.Point(0, 456)
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        Me.RibbonStatusBar1.Size = New System.Drawing.Size(534, 23)
        '
        'matriculaAnteriorLabel
        '
        Me.matriculaAnteriorLabel.AutoSize = True
        Me.matriculaAnteriorLabel.Location = New System.Drawing.Point(12, 75)
        Me.matriculaAnteriorLabel.Name = "matriculaAnteriorLabel"
        Me.matriculaAnteriorLabel.Size = New System.Drawing.Size(95, 13)
        Me.matriculaAnteriorLabel.TabIndex = 1
        Me.matriculaAnteriorLabel.Text = "Matricula Anterior"
        '
        'matriculaAnteriorTextBox
        '
        Me.matriculaAnteriorTextBox.Location = New System.Drawing.Point(12, 92)
        Me.matriculaAnteriorTextBox.MaxLength = 255
        Me.matriculaAnteriorTextBox.Name = "matriculaAnteriorTextBox"
        Me.matriculaAnteriorTextBox.Size = New System.Drawing.Size(240, 21)
        Me.matriculaAnteriorTextBox.TabIndex = 2
        '
        'matriculaBWLabel
        '
        Me.matriculaBWLabel.AutoSize = True
        Me.matriculaBWLabel.Location = New System.Drawing.Point(282, 75)
        Me.matriculaBWLabel.Name = "matriculaBWLabel"
        Me.matriculaBWLabel.Size = New System.Drawing.Size(70, 13)
        Me.matriculaBWLabel.TabIndex = 3
        Me.matriculaBWLabel.Text = "Matricula BW"
        '
        'matriculaBWTextBox
        '
        Me.matriculaBWTextBox.Location = New System.Drawing.Point(282, 92)
        Me.matriculaBWTextBox.MaxLength = 9
        Me.matriculaBWTextBox.Name = "matriculaBWTextBox"
        Me.matriculaBWTextBox.Size = New System.Drawing.Size(240, 21)
        Me.matriculaBWTextBox.TabIndex = 4
        '
        'deparaGridControl
        '
        Me.deparaGridControl.Location = New System.Drawing.Point(12, 124)
        Me.deparaGridControl.MainView = Me.deparaGridView
        Me.deparaGridControl.MenuManager = Me.RibbonControl1
        Me.deparaGridControl.Name = "deparaGridControl"
        Me.deparaGridControl.Size = New System.Drawing.Size(510, 320)
        Me.deparaGridControl.TabIndex = 5
        Me.deparaGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.deparaGridView})
        '
        'deparaGridView
        '
        Me.deparaGridView.GridControl = Me.deparaGridControl
        Me.deparaGridView.Name = "deparaGridView"
        Me.deparaGridView.OptionsView.ShowGroupPanel = False
        Me.deparaGridView.OptionsView.ShowIndicator = False
        '
        'ConversaoMatriculaForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(534, 479)
        Me.Controls.Add(Me.deparaGridControl)
        Me.Controls.Add(Me.matriculaBWTextBox)
        Me.Controls.Add(Me.matriculaBWLabel)
        Me.Controls.Add(Me.matriculaAnteriorTextBox)
        Me.Controls.Add(Me.matriculaAnteriorLabel)
        Me.Controls.Add(Me.RibbonStatusBar1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "ConversaoMatriculaForm"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Text = "Tabela de Conversão de Matriculas"
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.deparaGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.deparaGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents novoBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents salvarBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents excluirBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents matriculaAnteriorLabel As System.Windows.Forms.Label
    Friend WithEvents matriculaAnteriorTextBox As System.Windows.Forms.TextBox
    Friend WithEvents matriculaBWLabel As System.Windows.Forms.Label
    Friend WithEvents matriculaBWTextBox As System.Windows.Forms.TextBox
    Friend WithEvents deparaGridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents deparaGridView As DevExpress.XtraGrid.Views.Grid.GridView
End Class
