<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConsultaProtocoloForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConsultaProtocoloForm))
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.pesquisaBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.RibbonPage2 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.numeroProtocoloTextBox = New System.Windows.Forms.TextBox()
        Me.eventoComboBox = New System.Windows.Forms.ComboBox()
        Me.pesquisarLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.arquivoSaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.BarButtonItem1 = New DevExpress.XtraBars.BarButtonItem()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RibbonControl1
        '
        '
        '
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem, Me.pesquisaBarButtonItem, Me.BarButtonItem1})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 3
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.TabletOffice
        Me.RibbonControl1.ShowPageHeadersMode = DevExpress.XtraBars.Ribbon.ShowPageHeadersMode.Show
        Me.RibbonControl1.Size = New System.Drawing.Size(535, 60)
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        Me.RibbonControl1.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
        '
        'pesquisaBarButtonItem
        '
        Me.pesquisaBarButtonItem.Caption = "Pesquisar"
        Me.pesquisaBarButtonItem.Id = 1
        Me.pesquisaBarButtonItem.ImageOptions.Image = CType(resources.GetObject("pesquisaBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.pesquisaBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("pesquisaBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.pesquisaBarButtonItem.Name = "pesquisaBarButtonItem"
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1})
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "RibbonPage1"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.pesquisaBarButtonItem)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "RibbonPageGroup1"
        '
        'RibbonStatusBar1
        '
        Me.RibbonStatusBar1.Location = New System.Drawing.Point(0, 235)
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        Me.RibbonStatusBar1.Size = New System.Drawing.Size(535, 23)
        '
        'RibbonPage2
        '
        Me.RibbonPage2.Name = "RibbonPage2"
        Me.RibbonPage2.Text = "RibbonPage2"
        '
        'numeroProtocoloTextBox
        '
        Me.numeroProtocoloTextBox.Location = New System.Drawing.Point(44, 166)
        Me.numeroProtocoloTextBox.Name = "numeroProtocoloTextBox"
        Me.numeroProtocoloTextBox.Size = New System.Drawing.Size(456, 21)
        Me.numeroProtocoloTextBox.TabIndex = 2
        '
        'eventoComboBox
        '
        Me.eventoComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.eventoComboBox.FormattingEnabled = True
        Me.eventoComboBox.Location = New System.Drawing.Point(44, 104)
        Me.eventoComboBox.Name = "eventoComboBox"
        Me.eventoComboBox.Size = New System.Drawing.Size(456, 21)
        Me.eventoComboBox.TabIndex = 3
        '
        'pesquisarLabel
        '
        Me.pesquisarLabel.AutoSize = True
        Me.pesquisarLabel.Location = New System.Drawing.Point(45, 85)
        Me.pesquisarLabel.Name = "pesquisarLabel"
        Me.pesquisarLabel.Size = New System.Drawing.Size(119, 13)
        Me.pesquisarLabel.TabIndex = 4
        Me.pesquisarLabel.Text = "Pesquisar nome Evento"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(41, 147)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(92, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Numero Protocolo"
        '
        'BarButtonItem1
        '
        Me.BarButtonItem1.Caption = "teste"
        Me.BarButtonItem1.Id = 2
        Me.BarButtonItem1.Name = "BarButtonItem1"
        '
        'ConsultaProtocoloForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(535, 258)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pesquisarLabel)
        Me.Controls.Add(Me.eventoComboBox)
        Me.Controls.Add(Me.numeroProtocoloTextBox)
        Me.Controls.Add(Me.RibbonStatusBar1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ConsultaProtocoloForm"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Text = "Consulta Protocolo"
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents RibbonPage2 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents pesquisaBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents numeroProtocoloTextBox As System.Windows.Forms.TextBox
    Friend WithEvents eventoComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents pesquisarLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents arquivoSaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents BarButtonItem1 As DevExpress.XtraBars.BarButtonItem
End Class
