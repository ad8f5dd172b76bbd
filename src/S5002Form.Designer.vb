<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class S5002Form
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(S5002Form))
        Me.DefaultLookAndFeel1 = New DevExpress.LookAndFeel.DefaultLookAndFeel(Me.components)
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.RibbonPage2 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.pesquisaReciboEsocialGridControl = New DevExpress.XtraGrid.GridControl()
        Me.pesquisaReciboEsocialGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.valorFolhaGridControl = New DevExpress.XtraGrid.GridControl()
        Me.valorFolhaGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.descricaoLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pesquisaReciboEsocialGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pesquisaReciboEsocialGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.valorFolhaGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.valorFolhaGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DefaultLookAndFeel1
        '
        Me.DefaultLookAndFeel1.LookAndFeel.SkinName = "Office 2013 Light Gray"
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 1
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.TabletOffice
        Me.RibbonControl1.ShowPageHeadersMode = DevExpress.XtraBars.Ribbon.ShowPageHeadersMode.Show
        Me.RibbonControl1.Size = New System.Drawing.Size(1014, 60)
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        Me.RibbonControl1.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "RibbonPage1"
        '
        'RibbonStatusBar1
        '
        Me.RibbonStatusBar1.Location = New System.Drawing.Point(0, 514)
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        '
        '
        '
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        Me.RibbonStatusBar1.Size = New System.Drawing.Size(1014, 23)
        '
        'RibbonPage2
        '
        Me.RibbonPage2.Name = "RibbonPage2"
        Me.RibbonPage2.Text = "RibbonPage2"
        '
        'pesquisaReciboEsocialGridControl
        '
        Me.pesquisaReciboEsocialGridControl.Location = New System.Drawing.Point(12, 99)
        Me.pesquisaReciboEsocialGridControl.MainView = Me.pesquisaReciboEsocialGridView
        Me.pesquisaReciboEsocialGridControl.MenuManager = Me.RibbonControl1
        Me.pesquisaReciboEsocialGridControl.Name = "pesquisaReciboEsocialGridControl"
        Me.pesquisaReciboEsocialGridControl.Size = New System.Drawing.Size(990, 197)
        Me.pesquisaReciboEsocialGridControl.TabIndex = 17
        Me.pesquisaReciboEsocialGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.pesquisaReciboEsocialGridView})
        '
        'pesquisaReciboEsocialGridView
        '
        Me.pesquisaReciboEsocialGridView.GridControl = Me.pesquisaReciboEsocialGridControl
        Me.pesquisaReciboEsocialGridView.Name = "pesquisaReciboEsocialGridView"
        Me.pesquisaReciboEsocialGridView.OptionsView.ShowGroupPanel = False
        Me.pesquisaReciboEsocialGridView.OptionsView.ShowIndicator = False
        '
        'valorFolhaGridControl
        '
        Me.valorFolhaGridControl.Location = New System.Drawing.Point(12, 342)
        Me.valorFolhaGridControl.MainView = Me.valorFolhaGridView
        Me.valorFolhaGridControl.MenuManager = Me.RibbonControl1
        Me.valorFolhaGridControl.Name = "valorFolhaGridControl"
        Me.valorFolhaGridControl.Size = New System.Drawing.Size(990, 154)
        Me.valorFolhaGridControl.TabIndex = 18
        Me.valorFolhaGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.valorFolhaGridView})
        '
        'valorFolhaGridView
        '
        Me.valorFolhaGridView.GridControl = Me.valorFolhaGridControl
        Me.valorFolhaGridView.Name = "valorFolhaGridView"
        Me.valorFolhaGridView.OptionsView.ShowGroupPanel = False
        Me.valorFolhaGridView.OptionsView.ShowIndicator = False
        '
        'descricaoLabel
        '
        Me.descricaoLabel.AutoSize = True
        Me.descricaoLabel.Location = New System.Drawing.Point(12, 315)
        Me.descricaoLabel.Name = "descricaoLabel"
        Me.descricaoLabel.Size = New System.Drawing.Size(232, 13)
        Me.descricaoLabel.TabIndex = 21
        Me.descricaoLabel.Text = "IRRF - Recolhimento - Folha de Pagamento MILELOR"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 73)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(166, 13)
        Me.Label1.TabIndex = 22
        Me.Label1.Text = "IRRF - Recolhimento - MILELOR Esocial"
        '
        'S5002Form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1014, 537)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.descricaoLabel)
        Me.Controls.Add(Me.valorFolhaGridControl)
        Me.Controls.Add(Me.pesquisaReciboEsocialGridControl)
        Me.Controls.Add(Me.RibbonStatusBar1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "S5002Form"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Text = "S-5002 - Imposto de Renda Retido na Fonte por Trabalhador"
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pesquisaReciboEsocialGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pesquisaReciboEsocialGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.valorFolhaGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.valorFolhaGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DefaultLookAndFeel1 As DevExpress.LookAndFeel.DefaultLookAndFeel
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents RibbonPage2 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents pesquisaReciboEsocialGridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents pesquisaReciboEsocialGridView As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents valorFolhaGridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents valorFolhaGridView As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents descricaoLabel As Label
    Friend WithEvents Label1 As Label
End Class
