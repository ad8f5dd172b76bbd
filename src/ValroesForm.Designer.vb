<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ValroesForm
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ValroesForm))
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.salvarBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.BarButtonItem2 = New DevExpress.XtraBars.BarButtonItem()
        Me.alteracaoXmlBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.RibbonPage2 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.data1Label = New System.Windows.Forms.Label()
        Me.dataObrigatoriedadeFase1TextBox = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.grupoTextBox = New System.Windows.Forms.TextBox()
        Me.dataObrigatoriedadeFase1DateTimePicker = New System.Windows.Forms.DateTimePicker()
        Me.dataObrigatoriedadeFase3DateTimePicker = New System.Windows.Forms.DateTimePicker()
        Me.dataObrigatoriedadeFase3TextBox = New System.Windows.Forms.TextBox()
        Me.data3Label = New System.Windows.Forms.Label()
        Me.dataObrigatoriedadeFase2DateTimePicker = New System.Windows.Forms.DateTimePicker()
        Me.dataObrigatoriedadeFase2TextBox = New System.Windows.Forms.TextBox()
        Me.data2Label = New System.Windows.Forms.Label()
        Me.dataObrigatoriedadeFase4DateTimePicker = New System.Windows.Forms.DateTimePicker()
        Me.dataObrigatoriedadeFase4TextBox = New System.Windows.Forms.TextBox()
        Me.data4Label = New System.Windows.Forms.Label()
        Me.DefaultLookAndFeel1 = New DevExpress.LookAndFeel.DefaultLookAndFeel(Me.components)
        Me.tipoAmbienteLabel = New System.Windows.Forms.Label()
        Me.tipoAmbienteTextBox = New System.Windows.Forms.TextBox()
        Me.possuiLiquidoCheckBox = New System.Windows.Forms.CheckBox()
        Me.dataImportacaoDateTimePicker = New System.Windows.Forms.DateTimePicker()
        Me.dataImportacaoTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dataAlteracaoCheckBox = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.dataAlteracaoTextBox = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.periodoAquisitivoGroupBox = New System.Windows.Forms.GroupBox()
        Me.periodoAquisitivoInicialCheckBox = New System.Windows.Forms.CheckBox()
        Me.periodoAquisitivoFinalCheckBox = New System.Windows.Forms.CheckBox()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.periodoAquisitivoGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'RibbonControl1
        '
        '
        '
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem, Me.salvarBarButtonItem, Me.BarButtonItem2, Me.alteracaoXmlBarButtonItem})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 4
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.TabletOffice
        Me.RibbonControl1.ShowPageHeadersMode = DevExpress.XtraBars.Ribbon.ShowPageHeadersMode.Hide
        Me.RibbonControl1.Size = New System.Drawing.Size(411, 60)
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        Me.RibbonControl1.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
        '
        'salvarBarButtonItem
        '
        Me.salvarBarButtonItem.Caption = "Salvar"
        Me.salvarBarButtonItem.Id = 1
        Me.salvarBarButtonItem.ImageOptions.Image = CType(resources.GetObject("salvarBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.salvarBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("salvarBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.salvarBarButtonItem.Name = "salvarBarButtonItem"
        '
        'BarButtonItem2
        '
        Me.BarButtonItem2.Caption = "Cancelar"
        Me.BarButtonItem2.Id = 2
        Me.BarButtonItem2.ImageOptions.Image = CType(resources.GetObject("BarButtonItem2.ImageOptions.Image"), System.Drawing.Image)
        Me.BarButtonItem2.ImageOptions.LargeImage = CType(resources.GetObject("BarButtonItem2.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.BarButtonItem2.Name = "BarButtonItem2"
        '
        'alteracaoXmlBarButtonItem
        '
        Me.alteracaoXmlBarButtonItem.Caption = "Alteração XML"
        Me.alteracaoXmlBarButtonItem.Id = 3
        Me.alteracaoXmlBarButtonItem.ImageOptions.Image = CType(resources.GetObject("alteracaoXmlBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.alteracaoXmlBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("alteracaoXmlBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.alteracaoXmlBarButtonItem.Name = "alteracaoXmlBarButtonItem"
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
        Me.RibbonPageGroup1.ItemLinks.Add(Me.BarButtonItem2)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.alteracaoXmlBarButtonItem)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "Salvar"
        '
        'RibbonStatusBar1
        '
        Me.RibbonStatusBar1.Location = New System.Drawing.Point(0, 579)
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        Me.RibbonStatusBar1.Size = New System.Drawing.Size(411, 23)
        '
        'RibbonPage2
        '
        Me.RibbonPage2.Name = "RibbonPage2"
        Me.RibbonPage2.Text = "RibbonPage2"
        '
        'data1Label
        '
        Me.data1Label.AutoSize = True
        Me.data1Label.Location = New System.Drawing.Point(36, 72)
        Me.data1Label.Name = "data1Label"
        Me.data1Label.Size = New System.Drawing.Size(146, 13)
        Me.data1Label.TabIndex = 2
        Me.data1Label.Text = "Data Obrigatoriedade Fase 1"
        '
        'dataObrigatoriedadeFase1TextBox
        '
        Me.dataObrigatoriedadeFase1TextBox.Location = New System.Drawing.Point(39, 88)
        Me.dataObrigatoriedadeFase1TextBox.MaxLength = 10
        Me.dataObrigatoriedadeFase1TextBox.Name = "dataObrigatoriedadeFase1TextBox"
        Me.dataObrigatoriedadeFase1TextBox.Size = New System.Drawing.Size(136, 21)
        Me.dataObrigatoriedadeFase1TextBox.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(36, 180)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(36, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Grupo"
        '
        'grupoTextBox
        '
        Me.grupoTextBox.Location = New System.Drawing.Point(39, 196)
        Me.grupoTextBox.MaxLength = 1
        Me.grupoTextBox.Name = "grupoTextBox"
        Me.grupoTextBox.Size = New System.Drawing.Size(136, 21)
        Me.grupoTextBox.TabIndex = 6
        '
        'dataObrigatoriedadeFase1DateTimePicker
        '
        Me.dataObrigatoriedadeFase1DateTimePicker.Location = New System.Drawing.Point(158, 88)
        Me.dataObrigatoriedadeFase1DateTimePicker.Name = "dataObrigatoriedadeFase1DateTimePicker"
        Me.dataObrigatoriedadeFase1DateTimePicker.Size = New System.Drawing.Size(17, 21)
        Me.dataObrigatoriedadeFase1DateTimePicker.TabIndex = 7
        '
        'dataObrigatoriedadeFase3DateTimePicker
        '
        Me.dataObrigatoriedadeFase3DateTimePicker.Location = New System.Drawing.Point(158, 139)
        Me.dataObrigatoriedadeFase3DateTimePicker.Name = "dataObrigatoriedadeFase3DateTimePicker"
        Me.dataObrigatoriedadeFase3DateTimePicker.Size = New System.Drawing.Size(17, 21)
        Me.dataObrigatoriedadeFase3DateTimePicker.TabIndex = 10
        '
        'dataObrigatoriedadeFase3TextBox
        '
        Me.dataObrigatoriedadeFase3TextBox.Location = New System.Drawing.Point(39, 139)
        Me.dataObrigatoriedadeFase3TextBox.MaxLength = 10
        Me.dataObrigatoriedadeFase3TextBox.Name = "dataObrigatoriedadeFase3TextBox"
        Me.dataObrigatoriedadeFase3TextBox.Size = New System.Drawing.Size(136, 21)
        Me.dataObrigatoriedadeFase3TextBox.TabIndex = 9
        '
        'data3Label
        '
        Me.data3Label.AutoSize = True
        Me.data3Label.Location = New System.Drawing.Point(36, 123)
        Me.data3Label.Name = "data3Label"
        Me.data3Label.Size = New System.Drawing.Size(146, 13)
        Me.data3Label.TabIndex = 8
        Me.data3Label.Text = "Data Obrigatoriedade Fase 3"
        '
        'dataObrigatoriedadeFase2DateTimePicker
        '
        Me.dataObrigatoriedadeFase2DateTimePicker.Location = New System.Drawing.Point(327, 88)
        Me.dataObrigatoriedadeFase2DateTimePicker.Name = "dataObrigatoriedadeFase2DateTimePicker"
        Me.dataObrigatoriedadeFase2DateTimePicker.Size = New System.Drawing.Size(17, 21)
        Me.dataObrigatoriedadeFase2DateTimePicker.TabIndex = 13
        '
        'dataObrigatoriedadeFase2TextBox
        '
        Me.dataObrigatoriedadeFase2TextBox.Location = New System.Drawing.Point(208, 88)
        Me.dataObrigatoriedadeFase2TextBox.MaxLength = 10
        Me.dataObrigatoriedadeFase2TextBox.Name = "dataObrigatoriedadeFase2TextBox"
        Me.dataObrigatoriedadeFase2TextBox.Size = New System.Drawing.Size(136, 21)
        Me.dataObrigatoriedadeFase2TextBox.TabIndex = 12
        '
        'data2Label
        '
        Me.data2Label.AutoSize = True
        Me.data2Label.Location = New System.Drawing.Point(205, 72)
        Me.data2Label.Name = "data2Label"
        Me.data2Label.Size = New System.Drawing.Size(146, 13)
        Me.data2Label.TabIndex = 11
        Me.data2Label.Text = "Data Obrigatoriedade Fase 2"
        '
        'dataObrigatoriedadeFase4DateTimePicker
        '
        Me.dataObrigatoriedadeFase4DateTimePicker.Location = New System.Drawing.Point(327, 139)
        Me.dataObrigatoriedadeFase4DateTimePicker.Name = "dataObrigatoriedadeFase4DateTimePicker"
        Me.dataObrigatoriedadeFase4DateTimePicker.Size = New System.Drawing.Size(17, 21)
        Me.dataObrigatoriedadeFase4DateTimePicker.TabIndex = 16
        '
        'dataObrigatoriedadeFase4TextBox
        '
        Me.dataObrigatoriedadeFase4TextBox.Location = New System.Drawing.Point(208, 139)
        Me.dataObrigatoriedadeFase4TextBox.MaxLength = 10
        Me.dataObrigatoriedadeFase4TextBox.Name = "dataObrigatoriedadeFase4TextBox"
        Me.dataObrigatoriedadeFase4TextBox.Size = New System.Drawing.Size(136, 21)
        Me.dataObrigatoriedadeFase4TextBox.TabIndex = 15
        '
        'data4Label
        '
        Me.data4Label.AutoSize = True
        Me.data4Label.Location = New System.Drawing.Point(205, 123)
        Me.data4Label.Name = "data4Label"
        Me.data4Label.Size = New System.Drawing.Size(146, 13)
        Me.data4Label.TabIndex = 14
        Me.data4Label.Text = "Data Obrigatoriedade Fase 4"
        '
        'DefaultLookAndFeel1
        '
        Me.DefaultLookAndFeel1.LookAndFeel.SkinName = "Office 2013 Light Gray"
        '
        'tipoAmbienteLabel
        '
        Me.tipoAmbienteLabel.AutoSize = True
        Me.tipoAmbienteLabel.Location = New System.Drawing.Point(205, 180)
        Me.tipoAmbienteLabel.Name = "tipoAmbienteLabel"
        Me.tipoAmbienteLabel.Size = New System.Drawing.Size(75, 13)
        Me.tipoAmbienteLabel.TabIndex = 19
        Me.tipoAmbienteLabel.Text = "Tipo Ambiente"
        '
        'tipoAmbienteTextBox
        '
        Me.tipoAmbienteTextBox.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.tipoAmbienteTextBox.Location = New System.Drawing.Point(208, 196)
        Me.tipoAmbienteTextBox.Name = "tipoAmbienteTextBox"
        Me.tipoAmbienteTextBox.ReadOnly = True
        Me.tipoAmbienteTextBox.Size = New System.Drawing.Size(136, 21)
        Me.tipoAmbienteTextBox.TabIndex = 20
        '
        'possuiLiquidoCheckBox
        '
        Me.possuiLiquidoCheckBox.AutoSize = True
        Me.possuiLiquidoCheckBox.Location = New System.Drawing.Point(208, 252)
        Me.possuiLiquidoCheckBox.Name = "possuiLiquidoCheckBox"
        Me.possuiLiquidoCheckBox.Size = New System.Drawing.Size(97, 17)
        Me.possuiLiquidoCheckBox.TabIndex = 24
        Me.possuiLiquidoCheckBox.Text = "Possui Liquidos"
        Me.possuiLiquidoCheckBox.UseVisualStyleBackColor = True
        '
        'dataImportacaoDateTimePicker
        '
        Me.dataImportacaoDateTimePicker.Location = New System.Drawing.Point(158, 250)
        Me.dataImportacaoDateTimePicker.Name = "dataImportacaoDateTimePicker"
        Me.dataImportacaoDateTimePicker.Size = New System.Drawing.Size(17, 21)
        Me.dataImportacaoDateTimePicker.TabIndex = 29
        '
        'dataImportacaoTextBox
        '
        Me.dataImportacaoTextBox.Location = New System.Drawing.Point(39, 250)
        Me.dataImportacaoTextBox.MaxLength = 10
        Me.dataImportacaoTextBox.Name = "dataImportacaoTextBox"
        Me.dataImportacaoTextBox.Size = New System.Drawing.Size(136, 21)
        Me.dataImportacaoTextBox.TabIndex = 28
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(36, 234)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(159, 13)
        Me.Label1.TabIndex = 27
        Me.Label1.Text = "Data Importação Outro Sistema"
        '
        'dataAlteracaoCheckBox
        '
        Me.dataAlteracaoCheckBox.AutoSize = True
        Me.dataAlteracaoCheckBox.Location = New System.Drawing.Point(20, 20)
        Me.dataAlteracaoCheckBox.Name = "dataAlteracaoCheckBox"
        Me.dataAlteracaoCheckBox.Size = New System.Drawing.Size(212, 43)
        Me.dataAlteracaoCheckBox.TabIndex = 32
        Me.dataAlteracaoCheckBox.Text = "Pegar a data Informada para " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "alteração dos cadastros enviados" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(S2205, " &
    "S2206, S2306, S2405, S2416)"
        Me.dataAlteracaoCheckBox.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.dataAlteracaoTextBox)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.dataAlteracaoCheckBox)
        Me.GroupBox1.Location = New System.Drawing.Point(39, 277)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(305, 123)
        Me.GroupBox1.TabIndex = 33
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Parametros de alterção de Data"
        '
        'dataAlteracaoTextBox
        '
        Me.dataAlteracaoTextBox.Location = New System.Drawing.Point(20, 83)
        Me.dataAlteracaoTextBox.MaxLength = 10
        Me.dataAlteracaoTextBox.Name = "dataAlteracaoTextBox"
        Me.dataAlteracaoTextBox.Size = New System.Drawing.Size(179, 21)
        Me.dataAlteracaoTextBox.TabIndex = 34
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(17, 67)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 13)
        Me.Label3.TabIndex = 33
        Me.Label3.Text = "Data Alteração"
        '
        'periodoAquisitivoGroupBox
        '
        Me.periodoAquisitivoGroupBox.Controls.Add(Me.periodoAquisitivoFinalCheckBox)
        Me.periodoAquisitivoGroupBox.Controls.Add(Me.periodoAquisitivoInicialCheckBox)
        Me.periodoAquisitivoGroupBox.Location = New System.Drawing.Point(39, 406)
        Me.periodoAquisitivoGroupBox.Name = "periodoAquisitivoGroupBox"
        Me.periodoAquisitivoGroupBox.Size = New System.Drawing.Size(305, 112)
        Me.periodoAquisitivoGroupBox.TabIndex = 36
        Me.periodoAquisitivoGroupBox.TabStop = False
        Me.periodoAquisitivoGroupBox.Text = "Gerar Periodo Aquisistivo"
        '
        'periodoAquisitivoInicialCheckBox
        '
        Me.periodoAquisitivoInicialCheckBox.AutoSize = True
        Me.periodoAquisitivoInicialCheckBox.Location = New System.Drawing.Point(17, 32)
        Me.periodoAquisitivoInicialCheckBox.Name = "periodoAquisitivoInicialCheckBox"
        Me.periodoAquisitivoInicialCheckBox.Size = New System.Drawing.Size(146, 17)
        Me.periodoAquisitivoInicialCheckBox.TabIndex = 0
        Me.periodoAquisitivoInicialCheckBox.Text = "Periodo Aquisistivo Inicial"
        Me.periodoAquisitivoInicialCheckBox.UseVisualStyleBackColor = True
        '
        'periodoAquisitivoFinalCheckBox
        '
        Me.periodoAquisitivoFinalCheckBox.AutoSize = True
        Me.periodoAquisitivoFinalCheckBox.Location = New System.Drawing.Point(17, 69)
        Me.periodoAquisitivoFinalCheckBox.Name = "periodoAquisitivoFinalCheckBox"
        Me.periodoAquisitivoFinalCheckBox.Size = New System.Drawing.Size(141, 17)
        Me.periodoAquisitivoFinalCheckBox.TabIndex = 1
        Me.periodoAquisitivoFinalCheckBox.Text = "Periodo Aquisistivo Final"
        Me.periodoAquisitivoFinalCheckBox.UseVisualStyleBackColor = True
        '
        'ValroesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(411, 602)
        Me.Controls.Add(Me.periodoAquisitivoGroupBox)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.dataImportacaoDateTimePicker)
        Me.Controls.Add(Me.dataImportacaoTextBox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.possuiLiquidoCheckBox)
        Me.Controls.Add(Me.tipoAmbienteTextBox)
        Me.Controls.Add(Me.tipoAmbienteLabel)
        Me.Controls.Add(Me.dataObrigatoriedadeFase4DateTimePicker)
        Me.Controls.Add(Me.dataObrigatoriedadeFase4TextBox)
        Me.Controls.Add(Me.data4Label)
        Me.Controls.Add(Me.dataObrigatoriedadeFase2DateTimePicker)
        Me.Controls.Add(Me.dataObrigatoriedadeFase2TextBox)
        Me.Controls.Add(Me.data2Label)
        Me.Controls.Add(Me.dataObrigatoriedadeFase3DateTimePicker)
        Me.Controls.Add(Me.dataObrigatoriedadeFase3TextBox)
        Me.Controls.Add(Me.data3Label)
        Me.Controls.Add(Me.dataObrigatoriedadeFase1DateTimePicker)
        Me.Controls.Add(Me.grupoTextBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.dataObrigatoriedadeFase1TextBox)
        Me.Controls.Add(Me.data1Label)
        Me.Controls.Add(Me.RibbonStatusBar1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ValroesForm"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Text = "Valores de Parametros"
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.periodoAquisitivoGroupBox.ResumeLayout(False)
        Me.periodoAquisitivoGroupBox.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents RibbonPage2 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents salvarBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents data1Label As Label
    Friend WithEvents dataObrigatoriedadeFase1TextBox As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents grupoTextBox As TextBox
    Friend WithEvents dataObrigatoriedadeFase1DateTimePicker As DateTimePicker
    Friend WithEvents dataObrigatoriedadeFase3DateTimePicker As DateTimePicker
    Friend WithEvents dataObrigatoriedadeFase3TextBox As TextBox
    Friend WithEvents data3Label As Label
    Friend WithEvents dataObrigatoriedadeFase2DateTimePicker As DateTimePicker
    Friend WithEvents dataObrigatoriedadeFase2TextBox As TextBox
    Friend WithEvents data2Label As Label
    Friend WithEvents dataObrigatoriedadeFase4DateTimePicker As DateTimePicker
    Friend WithEvents dataObrigatoriedadeFase4TextBox As TextBox
    Friend WithEvents data4Label As Label
    Friend WithEvents DefaultLookAndFeel1 As DevExpress.LookAndFeel.DefaultLookAndFeel
    Friend WithEvents tipoAmbienteLabel As Label
    Friend WithEvents tipoAmbienteTextBox As TextBox
    Friend WithEvents possuiLiquidoCheckBox As CheckBox
    Friend WithEvents dataImportacaoDateTimePicker As DateTimePicker
    Friend WithEvents dataImportacaoTextBox As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents alteracaoXmlBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents dataAlteracaoCheckBox As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents dataAlteracaoTextBox As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents periodoAquisitivoGroupBox As GroupBox
    Friend WithEvents periodoAquisitivoFinalCheckBox As CheckBox
    Friend WithEvents periodoAquisitivoInicialCheckBox As CheckBox
End Class
