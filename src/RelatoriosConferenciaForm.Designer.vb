<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class RelatoriosConferenciaForm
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
        Me.gerarBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.relatorioLabel = New System.Windows.Forms.Label()
        Me.relatorioComboBox = New System.Windows.Forms.ComboBox()
        Me.relatorioGridControl = New DevExpress.XtraGrid.GridControl()
        Me.relatorioGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.relatorioGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.relatorioGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem, Me.gerarBarButtonItem})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 2
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.TabletOffice
        Me.RibbonControl1.ShowPageHeadersMode = DevExpress.XtraBars.Ribbon.ShowPageHeadersMode.Show
        Me.RibbonControl1.Size = New System.Drawing.Size(998, 60)
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        Me.RibbonControl1.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
        '
        'gerarBarButtonItem
        '
        Me.gerarBarButtonItem.Caption = "Gerar Relatório"
        Me.gerarBarButtonItem.Id = 1
        Me.gerarBarButtonItem.Name = "gerarBarButtonItem"
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1})
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "RibbonPage1"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.gerarBarButtonItem)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Relatório"
        '
        'RibbonStatusBar1
        '
        Me.RibbonStatusBar1.Location = New System.Drawing.Point(0, 576)
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        Me.RibbonStatusBar1.Size = New System.Drawing.Size(998, 23)
        '
        'relatorioLabel
        '
        Me.relatorioLabel.AutoSize = True
        Me.relatorioLabel.Location = New System.Drawing.Point(12, 75)
        Me.relatorioLabel.Name = "relatorioLabel"
        Me.relatorioLabel.Size = New System.Drawing.Size(50, 13)
        Me.relatorioLabel.TabIndex = 1
        Me.relatorioLabel.Text = "Relatório"
        '
        'relatorioComboBox
        '
        Me.relatorioComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.relatorioComboBox.FormattingEnabled = True
        Me.relatorioComboBox.Location = New System.Drawing.Point(12, 92)
        Me.relatorioComboBox.Name = "relatorioComboBox"
        Me.relatorioComboBox.Size = New System.Drawing.Size(456, 21)
        Me.relatorioComboBox.TabIndex = 2
        '
        'relatorioGridControl
        '
        Me.relatorioGridControl.Location = New System.Drawing.Point(12, 124)
        Me.relatorioGridControl.MainView = Me.relatorioGridView
        Me.relatorioGridControl.MenuManager = Me.RibbonControl1
        Me.relatorioGridControl.Name = "relatorioGridControl"
        Me.relatorioGridControl.Size = New System.Drawing.Size(974, 440)
        Me.relatorioGridControl.TabIndex = 3
        Me.relatorioGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.relatorioGridView})
        '
        'relatorioGridView
        '
        Me.relatorioGridView.GridControl = Me.relatorioGridControl
        Me.relatorioGridView.Name = "relatorioGridView"
        Me.relatorioGridView.OptionsView.ShowGroupPanel = False
        Me.relatorioGridView.OptionsView.ShowIndicator = False
        '
        'RelatoriosConferenciaForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(998, 599)
        Me.Controls.Add(Me.relatorioGridControl)
        Me.Controls.Add(Me.relatorioComboBox)
        Me.Controls.Add(Me.relatorioLabel)
        Me.Controls.Add(Me.RibbonStatusBar1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "RelatoriosConferenciaForm"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Text = "Relatórios de Conferência"
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.relatorioGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.relatorioGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents gerarBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents relatorioLabel As System.Windows.Forms.Label
    Friend WithEvents relatorioComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents relatorioGridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents relatorioGridView As DevExpress.XtraGrid.Views.Grid.GridView
End Class
