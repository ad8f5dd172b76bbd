<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AlteracaoInformacaoForm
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
        Me.salvarBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.possuiAlteracaoDataCheckBox = New System.Windows.Forms.CheckBox()
        Me.dataAlteracaoLabel = New System.Windows.Forms.Label()
        Me.dataAlteracaoDateTimePicker = New System.Windows.Forms.DateTimePicker()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem, Me.salvarBarButtonItem})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 2
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.TabletOffice
        Me.RibbonControl1.ShowPageHeadersMode = DevExpress.XtraBars.Ribbon.ShowPageHeadersMode.Hide
        Me.RibbonControl1.Size = New System.Drawing.Size(360, 60)
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        Me.RibbonControl1.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
        '
        'salvarBarButtonItem
        '
        Me.salvarBarButtonItem.Caption = "Salvar"
        Me.salvarBarButtonItem.Id = 1
        Me.salvarBarButtonItem.Name = "salvarBarButtonItem"
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1})
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "RibbonPage1"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.salvarBarButtonItem)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Salvar"
        '
        'RibbonStatusBar1
        '
        Me.RibbonStatusBar1.Location = New System.Drawing.Point(0, 197)
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        Me.RibbonStatusBar1.Size = New System.Drawing.Size(360, 23)
        '
        'possuiAlteracaoDataCheckBox
        '
        Me.possuiAlteracaoDataCheckBox.AutoSize = True
        Me.possuiAlteracaoDataCheckBox.Location = New System.Drawing.Point(20, 80)
        Me.possuiAlteracaoDataCheckBox.Name = "possuiAlteracaoDataCheckBox"
        Me.possuiAlteracaoDataCheckBox.Size = New System.Drawing.Size(300, 43)
        Me.possuiAlteracaoDataCheckBox.TabIndex = 1
        Me.possuiAlteracaoDataCheckBox.Text = "Pegar a data informada para alteração dos cadastros" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "enviados (S2205, S2206, S2306, S2405, S2416)"
        Me.possuiAlteracaoDataCheckBox.UseVisualStyleBackColor = True
        '
        'dataAlteracaoLabel
        '
        Me.dataAlteracaoLabel.AutoSize = True
        Me.dataAlteracaoLabel.Location = New System.Drawing.Point(17, 135)
        Me.dataAlteracaoLabel.Name = "dataAlteracaoLabel"
        Me.dataAlteracaoLabel.Size = New System.Drawing.Size(79, 13)
        Me.dataAlteracaoLabel.TabIndex = 2
        Me.dataAlteracaoLabel.Text = "Data Alteração"
        '
        'dataAlteracaoDateTimePicker
        '
        Me.dataAlteracaoDateTimePicker.Enabled = False
        Me.dataAlteracaoDateTimePicker.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dataAlteracaoDateTimePicker.Location = New System.Drawing.Point(20, 152)
        Me.dataAlteracaoDateTimePicker.Name = "dataAlteracaoDateTimePicker"
        Me.dataAlteracaoDateTimePicker.Size = New System.Drawing.Size(179, 21)
        Me.dataAlteracaoDateTimePicker.TabIndex = 3
        '
        'AlteracaoInformacaoForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 220)
        Me.Controls.Add(Me.dataAlteracaoDateTimePicker)
        Me.Controls.Add(Me.dataAlteracaoLabel)
        Me.Controls.Add(Me.possuiAlteracaoDataCheckBox)
        Me.Controls.Add(Me.RibbonStatusBar1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "AlteracaoInformacaoForm"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Text = "Alteração XML"
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents salvarBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents possuiAlteracaoDataCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents dataAlteracaoLabel As System.Windows.Forms.Label
    Friend WithEvents dataAlteracaoDateTimePicker As System.Windows.Forms.DateTimePicker
End Class
