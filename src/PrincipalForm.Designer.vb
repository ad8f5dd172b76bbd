Partial Class PrincipalForm
    Inherits System.Windows.Forms.Form

    'Observação: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PrincipalForm))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.mostarDiferencasCheckBox = New System.Windows.Forms.CheckBox()
        Me.selecionarCheckBox = New System.Windows.Forms.CheckBox()
        Me.retificacaoSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.statusLabel = New DevExpress.XtraEditors.LabelControl()
        Me.MarqueeBarraCarregamento = New DevExpress.XtraEditors.MarqueeProgressBarControl()
        Me.BarraCarregamento = New DevExpress.XtraEditors.ProgressBarControl()
        Me.principalXtraTabControl = New DevExpress.XtraTab.XtraTabControl()
        Me.pendenciaXtraTabPage = New DevExpress.XtraTab.XtraTabPage()
        Me.situacaoGridControl = New DevExpress.XtraGrid.GridControl()
        Me.situacaoGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.enviadosXtraTabPage = New DevExpress.XtraTab.XtraTabPage()
        Me.enviadosGridControl = New DevExpress.XtraGrid.GridControl()
        Me.enviadosGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.estruturaXtraTabPage = New DevExpress.XtraTab.XtraTabPage()
        Me.textoPanel = New System.Windows.Forms.Panel()
        Me.relacaoErroRichTextBox = New System.Windows.Forms.RichTextBox()
        Me.relacaoErroLabel = New System.Windows.Forms.Label()
        Me.xmlTextBox = New System.Windows.Forms.RichTextBox()
        Me.erroLabel = New System.Windows.Forms.Label()
        Me.xmlLabel = New System.Windows.Forms.Label()
        Me.erroTextBox = New System.Windows.Forms.RichTextBox()
        Me.imprimirButton = New DevExpress.XtraEditors.SimpleButton()
        Me.exclusaoButton = New DevExpress.XtraEditors.SimpleButton()
        Me.transmitirButton = New DevExpress.XtraEditors.SimpleButton()
        Me.menuAccordion = New DevExpress.XtraBars.Navigation.AccordionControl()
        Me.iniciaisGroupAccordion = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1000Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1005Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1010Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1020Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1070Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.periodicosGroupAccordion = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1200Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1202Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1207Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1210Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1260Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1280Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1295Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1298Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1299Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s1300Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.naoPeriodicosGroupAccordion = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2190Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2200Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2205Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2206Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2210Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2220Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2221Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2230Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2231Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2240Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2298Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2299Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2300Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2306Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2399Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2400Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2405Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2410Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2416Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2418Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s2420Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s3000Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s5001Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s5002Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s5003Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s5011Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s5012Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s5013Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.s8299Element = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.evento1Label = New DevExpress.XtraEditors.LabelControl()
        Me.separator1Label = New DevExpress.XtraEditors.LabelControl()
        Me.separator4Label = New DevExpress.XtraEditors.LabelControl()
        Me.evento8Label = New DevExpress.XtraEditors.LabelControl()
        Me.separator7Label = New DevExpress.XtraEditors.LabelControl()
        Me.evento7Label = New DevExpress.XtraEditors.LabelControl()
        Me.separator6Label = New DevExpress.XtraEditors.LabelControl()
        Me.evento6Label = New DevExpress.XtraEditors.LabelControl()
        Me.separator5Label = New DevExpress.XtraEditors.LabelControl()
        Me.evento5Label = New DevExpress.XtraEditors.LabelControl()
        Me.evento4Label = New DevExpress.XtraEditors.LabelControl()
        Me.separator3Label = New DevExpress.XtraEditors.LabelControl()
        Me.evento3Label = New DevExpress.XtraEditors.LabelControl()
        Me.separator2Label = New DevExpress.XtraEditors.LabelControl()
        Me.evento2Label = New DevExpress.XtraEditors.LabelControl()
        Me.eventoTextBox = New DevExpress.XtraEditors.LabelControl()
        Me.AccordionControlElement13 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement14 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement15 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement16 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement17 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement18 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement19 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement20 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement21 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement22 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement23 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement24 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement25 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement26 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement27 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement28 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement29 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement30 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement31 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement32 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement33 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement34 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement35 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement36 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement37 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement38 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.AccordionControlElement39 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.certificadoButton = New DevExpress.XtraEditors.SimpleButton()
        Me.fecharSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.limparBaseSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.AuliaresSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.enviarCargaInicialSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.errosXmlSaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.exportarErrosSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        Me.exportaRejeitadosSaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        CType(Me.pictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        CType(Me.MarqueeBarraCarregamento.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BarraCarregamento.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.principalXtraTabControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.principalXtraTabControl.SuspendLayout()
        Me.pendenciaXtraTabPage.SuspendLayout()
        CType(Me.situacaoGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.situacaoGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.enviadosXtraTabPage.SuspendLayout()
        CType(Me.enviadosGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.enviadosGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.estruturaXtraTabPage.SuspendLayout()
        Me.textoPanel.SuspendLayout()
        CType(Me.menuAccordion, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel4.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Panel1.Location = New System.Drawing.Point(151, 13)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1, 39)
        Me.Panel1.TabIndex = 9
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.Label1.Location = New System.Drawing.Point(2, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(969, 23)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Ferramenta de Integração com o eSocial"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pictureBox1
        '
        Me.pictureBox1.Image = My.Resources.Resources.LogoBW
        Me.pictureBox1.Location = New System.Drawing.Point(7, 6)
        Me.pictureBox1.Name = "pictureBox1"
        Me.pictureBox1.Size = New System.Drawing.Size(138, 50)
        Me.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pictureBox1.TabIndex = 8
        Me.pictureBox1.TabStop = False
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.Controls.Add(Me.mostarDiferencasCheckBox)
        Me.Panel2.Controls.Add(Me.selecionarCheckBox)
        Me.Panel2.Controls.Add(Me.retificacaoSimpleButton)
        Me.Panel2.Controls.Add(Me.statusLabel)
        Me.Panel2.Controls.Add(Me.MarqueeBarraCarregamento)
        Me.Panel2.Controls.Add(Me.BarraCarregamento)
        Me.Panel2.Controls.Add(Me.principalXtraTabControl)
        Me.Panel2.Controls.Add(Me.imprimirButton)
        Me.Panel2.Controls.Add(Me.exclusaoButton)
        Me.Panel2.Controls.Add(Me.transmitirButton)
        Me.Panel2.Controls.Add(Me.menuAccordion)
        Me.Panel2.Controls.Add(Me.Panel4)
        Me.Panel2.Location = New System.Drawing.Point(-1, 62)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(1115, 602)
        Me.Panel2.TabIndex = 13
        '
        'mostarDiferencasCheckBox
        '
        Me.mostarDiferencasCheckBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mostarDiferencasCheckBox.AutoSize = True
        Me.mostarDiferencasCheckBox.Location = New System.Drawing.Point(289, 571)
        Me.mostarDiferencasCheckBox.Name = "mostarDiferencasCheckBox"
        Me.mostarDiferencasCheckBox.Size = New System.Drawing.Size(115, 17)
        Me.mostarDiferencasCheckBox.TabIndex = 49
        Me.mostarDiferencasCheckBox.Text = "Mostrar Diferenças"
        Me.mostarDiferencasCheckBox.UseVisualStyleBackColor = True
        Me.mostarDiferencasCheckBox.Visible = False
        '
        'selecionarCheckBox
        '
        Me.selecionarCheckBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.selecionarCheckBox.AutoSize = True
        Me.selecionarCheckBox.Location = New System.Drawing.Point(289, 548)
        Me.selecionarCheckBox.Name = "selecionarCheckBox"
        Me.selecionarCheckBox.Size = New System.Drawing.Size(140, 17)
        Me.selecionarCheckBox.TabIndex = 48
        Me.selecionarCheckBox.Text = "Selecionar todos do grid"
        Me.selecionarCheckBox.UseVisualStyleBackColor = True
        '
        'retificacaoSimpleButton
        '
        Me.retificacaoSimpleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.retificacaoSimpleButton.Appearance.BackColor = System.Drawing.Color.White
        Me.retificacaoSimpleButton.Appearance.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.retificacaoSimpleButton.Appearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.retificacaoSimpleButton.Appearance.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.retificacaoSimpleButton.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.retificacaoSimpleButton.Appearance.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.retificacaoSimpleButton.Appearance.Options.UseBackColor = True
        Me.retificacaoSimpleButton.Appearance.Options.UseBorderColor = True
        Me.retificacaoSimpleButton.Appearance.Options.UseFont = True
        Me.retificacaoSimpleButton.Appearance.Options.UseForeColor = True
        Me.retificacaoSimpleButton.Appearance.Options.UseTextOptions = True
        Me.retificacaoSimpleButton.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.retificacaoSimpleButton.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.retificacaoSimpleButton.AppearanceDisabled.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.retificacaoSimpleButton.AppearanceDisabled.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.retificacaoSimpleButton.AppearanceDisabled.BorderColor = System.Drawing.Color.DimGray
        Me.retificacaoSimpleButton.AppearanceDisabled.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.retificacaoSimpleButton.AppearanceDisabled.ForeColor = System.Drawing.Color.Gray
        Me.retificacaoSimpleButton.AppearanceDisabled.Options.UseBackColor = True
        Me.retificacaoSimpleButton.AppearanceDisabled.Options.UseBorderColor = True
        Me.retificacaoSimpleButton.AppearanceDisabled.Options.UseFont = True
        Me.retificacaoSimpleButton.AppearanceDisabled.Options.UseForeColor = True
        Me.retificacaoSimpleButton.AppearanceDisabled.Options.UseTextOptions = True
        Me.retificacaoSimpleButton.AppearanceDisabled.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.retificacaoSimpleButton.AppearanceHovered.BackColor = System.Drawing.Color.White
        Me.retificacaoSimpleButton.AppearanceHovered.BackColor2 = System.Drawing.Color.Lavender
        Me.retificacaoSimpleButton.AppearanceHovered.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.retificacaoSimpleButton.AppearanceHovered.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.retificacaoSimpleButton.AppearanceHovered.ForeColor = System.Drawing.Color.MidnightBlue
        Me.retificacaoSimpleButton.AppearanceHovered.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.retificacaoSimpleButton.AppearanceHovered.Options.UseBackColor = True
        Me.retificacaoSimpleButton.AppearanceHovered.Options.UseBorderColor = True
        Me.retificacaoSimpleButton.AppearanceHovered.Options.UseFont = True
        Me.retificacaoSimpleButton.AppearanceHovered.Options.UseForeColor = True
        Me.retificacaoSimpleButton.AppearanceHovered.Options.UseTextOptions = True
        Me.retificacaoSimpleButton.AppearanceHovered.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.retificacaoSimpleButton.AppearanceHovered.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.retificacaoSimpleButton.AppearancePressed.BackColor = System.Drawing.Color.White
        Me.retificacaoSimpleButton.AppearancePressed.BackColor2 = System.Drawing.Color.Lavender
        Me.retificacaoSimpleButton.AppearancePressed.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.retificacaoSimpleButton.AppearancePressed.ForeColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(84, Byte), Integer), CType(CType(157, Byte), Integer))
        Me.retificacaoSimpleButton.AppearancePressed.Options.UseBackColor = True
        Me.retificacaoSimpleButton.AppearancePressed.Options.UseBorderColor = True
        Me.retificacaoSimpleButton.AppearancePressed.Options.UseForeColor = True
        Me.retificacaoSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.retificacaoSimpleButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.retificacaoSimpleButton.Location = New System.Drawing.Point(517, 549)
        Me.retificacaoSimpleButton.LookAndFeel.UseDefaultLookAndFeel = False
        Me.retificacaoSimpleButton.Name = "retificacaoSimpleButton"
        Me.retificacaoSimpleButton.Size = New System.Drawing.Size(90, 45)
        Me.retificacaoSimpleButton.TabIndex = 47
        Me.retificacaoSimpleButton.Text = "Retificação"
        '
        'statusLabel
        '
        Me.statusLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.statusLabel.Appearance.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.statusLabel.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.statusLabel.Appearance.Options.UseFont = True
        Me.statusLabel.Appearance.Options.UseForeColor = True
        Me.statusLabel.Appearance.Options.UseImage = True
        Me.statusLabel.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.statusLabel.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.statusLabel.Location = New System.Drawing.Point(289, 497)
        Me.statusLabel.Name = "statusLabel"
        Me.statusLabel.Size = New System.Drawing.Size(352, 21)
        Me.statusLabel.TabIndex = 46
        Me.statusLabel.ToolTip = "Status"
        '
        'MarqueeBarraCarregamento
        '
        Me.MarqueeBarraCarregamento.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MarqueeBarraCarregamento.EditValue = 0
        Me.MarqueeBarraCarregamento.Location = New System.Drawing.Point(289, 524)
        Me.MarqueeBarraCarregamento.Name = "MarqueeBarraCarregamento"
        Me.MarqueeBarraCarregamento.Properties.LookAndFeel.SkinName = "VS2010"
        Me.MarqueeBarraCarregamento.Properties.LookAndFeel.UseDefaultLookAndFeel = False
        Me.MarqueeBarraCarregamento.Properties.MarqueeAnimationSpeed = 50
        Me.MarqueeBarraCarregamento.Properties.MarqueeWidth = 200
        Me.MarqueeBarraCarregamento.Size = New System.Drawing.Size(815, 18)
        Me.MarqueeBarraCarregamento.TabIndex = 45
        Me.MarqueeBarraCarregamento.Visible = False
        '
        'BarraCarregamento
        '
        Me.BarraCarregamento.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BarraCarregamento.Location = New System.Drawing.Point(289, 524)
        Me.BarraCarregamento.Name = "BarraCarregamento"
        Me.BarraCarregamento.Properties.LookAndFeel.SkinName = "VS2010"
        Me.BarraCarregamento.Properties.LookAndFeel.UseDefaultLookAndFeel = False
        Me.BarraCarregamento.Properties.Step = 1
        Me.BarraCarregamento.Size = New System.Drawing.Size(815, 18)
        Me.BarraCarregamento.TabIndex = 44
        '
        'principalXtraTabControl
        '
        Me.principalXtraTabControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.principalXtraTabControl.Location = New System.Drawing.Point(289, 56)
        Me.principalXtraTabControl.Margin = New System.Windows.Forms.Padding(2)
        Me.principalXtraTabControl.Name = "principalXtraTabControl"
        Me.principalXtraTabControl.SelectedTabPage = Me.pendenciaXtraTabPage
        Me.principalXtraTabControl.Size = New System.Drawing.Size(815, 436)
        Me.principalXtraTabControl.TabIndex = 19
        Me.principalXtraTabControl.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.pendenciaXtraTabPage, Me.enviadosXtraTabPage, Me.estruturaXtraTabPage})
        '
        'pendenciaXtraTabPage
        '
        Me.pendenciaXtraTabPage.Controls.Add(Me.situacaoGridControl)
        Me.pendenciaXtraTabPage.Margin = New System.Windows.Forms.Padding(2)
        Me.pendenciaXtraTabPage.Name = "pendenciaXtraTabPage"
        Me.pendenciaXtraTabPage.Size = New System.Drawing.Size(813, 411)
        Me.pendenciaXtraTabPage.Text = "Aguardando Envio / Aguardando Processamento / Rejeitados"
        '
        'situacaoGridControl
        '
        Me.situacaoGridControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.situacaoGridControl.Location = New System.Drawing.Point(0, 0)
        Me.situacaoGridControl.MainView = Me.situacaoGridView
        Me.situacaoGridControl.Name = "situacaoGridControl"
        Me.situacaoGridControl.Size = New System.Drawing.Size(813, 411)
        Me.situacaoGridControl.TabIndex = 338
        Me.situacaoGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.situacaoGridView})
        '
        'situacaoGridView
        '
        Me.situacaoGridView.DetailHeight = 284
        Me.situacaoGridView.GridControl = Me.situacaoGridControl
        Me.situacaoGridView.Name = "situacaoGridView"
        Me.situacaoGridView.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.situacaoGridView.OptionsView.ShowAutoFilterRow = True
        Me.situacaoGridView.OptionsView.ShowGroupPanel = False
        Me.situacaoGridView.OptionsView.ShowIndicator = False
        '
        'enviadosXtraTabPage
        '
        Me.enviadosXtraTabPage.Controls.Add(Me.enviadosGridControl)
        Me.enviadosXtraTabPage.Name = "enviadosXtraTabPage"
        Me.enviadosXtraTabPage.Size = New System.Drawing.Size(813, 411)
        Me.enviadosXtraTabPage.Text = "Enviados"
        '
        'enviadosGridControl
        '
        Me.enviadosGridControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.enviadosGridControl.Location = New System.Drawing.Point(0, 0)
        Me.enviadosGridControl.MainView = Me.enviadosGridView
        Me.enviadosGridControl.Name = "enviadosGridControl"
        Me.enviadosGridControl.Size = New System.Drawing.Size(813, 411)
        Me.enviadosGridControl.TabIndex = 0
        Me.enviadosGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.enviadosGridView})
        '
        'enviadosGridView
        '
        Me.enviadosGridView.GridControl = Me.enviadosGridControl
        Me.enviadosGridView.Name = "enviadosGridView"
        Me.enviadosGridView.OptionsView.ShowAutoFilterRow = True
        Me.enviadosGridView.OptionsView.ShowGroupPanel = False
        Me.enviadosGridView.OptionsView.ShowIndicator = False
        '
        'estruturaXtraTabPage
        '
        Me.estruturaXtraTabPage.Controls.Add(Me.textoPanel)
        Me.estruturaXtraTabPage.Margin = New System.Windows.Forms.Padding(2)
        Me.estruturaXtraTabPage.Name = "estruturaXtraTabPage"
        Me.estruturaXtraTabPage.Size = New System.Drawing.Size(813, 411)
        Me.estruturaXtraTabPage.Text = "Estrutura XML / Mensagem"
        '
        'textoPanel
        '
        Me.textoPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.textoPanel.Controls.Add(Me.relacaoErroRichTextBox)
        Me.textoPanel.Controls.Add(Me.relacaoErroLabel)
        Me.textoPanel.Controls.Add(Me.xmlTextBox)
        Me.textoPanel.Controls.Add(Me.erroLabel)
        Me.textoPanel.Controls.Add(Me.xmlLabel)
        Me.textoPanel.Controls.Add(Me.erroTextBox)
        Me.textoPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.textoPanel.Location = New System.Drawing.Point(0, 0)
        Me.textoPanel.Name = "textoPanel"
        Me.textoPanel.Size = New System.Drawing.Size(813, 411)
        Me.textoPanel.TabIndex = 18
        '
        'relacaoErroRichTextBox
        '
        Me.relacaoErroRichTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.relacaoErroRichTextBox.BackColor = System.Drawing.Color.White
        Me.relacaoErroRichTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.relacaoErroRichTextBox.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.relacaoErroRichTextBox.Location = New System.Drawing.Point(3, 31)
        Me.relacaoErroRichTextBox.Name = "relacaoErroRichTextBox"
        Me.relacaoErroRichTextBox.ReadOnly = True
        Me.relacaoErroRichTextBox.Size = New System.Drawing.Size(805, 361)
        Me.relacaoErroRichTextBox.TabIndex = 23
        Me.relacaoErroRichTextBox.Text = ""
        '
        'relacaoErroLabel
        '
        Me.relacaoErroLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.relacaoErroLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.relacaoErroLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.relacaoErroLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.relacaoErroLabel.Location = New System.Drawing.Point(566, 0)
        Me.relacaoErroLabel.Name = "relacaoErroLabel"
        Me.relacaoErroLabel.Size = New System.Drawing.Size(247, 28)
        Me.relacaoErroLabel.TabIndex = 22
        Me.relacaoErroLabel.Text = "Relação de Erros"
        Me.relacaoErroLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'xmlTextBox
        '
        Me.xmlTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.xmlTextBox.BackColor = System.Drawing.Color.White
        Me.xmlTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.xmlTextBox.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.xmlTextBox.Location = New System.Drawing.Point(-1, 31)
        Me.xmlTextBox.Name = "xmlTextBox"
        Me.xmlTextBox.ReadOnly = True
        Me.xmlTextBox.Size = New System.Drawing.Size(809, 375)
        Me.xmlTextBox.TabIndex = 17
        Me.xmlTextBox.Text = ""
        '
        'erroLabel
        '
        Me.erroLabel.BackColor = System.Drawing.Color.WhiteSmoke
        Me.erroLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.erroLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.erroLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.erroLabel.Location = New System.Drawing.Point(310, 0)
        Me.erroLabel.Name = "erroLabel"
        Me.erroLabel.Size = New System.Drawing.Size(268, 28)
        Me.erroLabel.TabIndex = 21
        Me.erroLabel.Text = "Validações XSD"
        Me.erroLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'xmlLabel
        '
        Me.xmlLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.xmlLabel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.xmlLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.xmlLabel.Location = New System.Drawing.Point(-2, 0)
        Me.xmlLabel.Name = "xmlLabel"
        Me.xmlLabel.Size = New System.Drawing.Size(318, 28)
        Me.xmlLabel.TabIndex = 20
        Me.xmlLabel.Text = "Visualizar XML"
        Me.xmlLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'erroTextBox
        '
        Me.erroTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.erroTextBox.BackColor = System.Drawing.Color.White
        Me.erroTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.erroTextBox.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.erroTextBox.Location = New System.Drawing.Point(0, 31)
        Me.erroTextBox.Name = "erroTextBox"
        Me.erroTextBox.ReadOnly = True
        Me.erroTextBox.Size = New System.Drawing.Size(808, 375)
        Me.erroTextBox.TabIndex = 18
        Me.erroTextBox.Text = ""
        Me.erroTextBox.Visible = False
        '
        'imprimirButton
        '
        Me.imprimirButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.imprimirButton.Appearance.BackColor = System.Drawing.Color.White
        Me.imprimirButton.Appearance.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.imprimirButton.Appearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.imprimirButton.Appearance.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.imprimirButton.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.imprimirButton.Appearance.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.imprimirButton.Appearance.Options.UseBackColor = True
        Me.imprimirButton.Appearance.Options.UseBorderColor = True
        Me.imprimirButton.Appearance.Options.UseFont = True
        Me.imprimirButton.Appearance.Options.UseForeColor = True
        Me.imprimirButton.Appearance.Options.UseTextOptions = True
        Me.imprimirButton.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.imprimirButton.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.imprimirButton.AppearanceDisabled.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.imprimirButton.AppearanceDisabled.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.imprimirButton.AppearanceDisabled.BorderColor = System.Drawing.Color.DimGray
        Me.imprimirButton.AppearanceDisabled.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.imprimirButton.AppearanceDisabled.ForeColor = System.Drawing.Color.Gray
        Me.imprimirButton.AppearanceDisabled.Options.UseBackColor = True
        Me.imprimirButton.AppearanceDisabled.Options.UseBorderColor = True
        Me.imprimirButton.AppearanceDisabled.Options.UseFont = True
        Me.imprimirButton.AppearanceDisabled.Options.UseForeColor = True
        Me.imprimirButton.AppearanceDisabled.Options.UseTextOptions = True
        Me.imprimirButton.AppearanceDisabled.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.imprimirButton.AppearanceHovered.BackColor = System.Drawing.Color.White
        Me.imprimirButton.AppearanceHovered.BackColor2 = System.Drawing.Color.Lavender
        Me.imprimirButton.AppearanceHovered.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.imprimirButton.AppearanceHovered.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.imprimirButton.AppearanceHovered.ForeColor = System.Drawing.Color.MidnightBlue
        Me.imprimirButton.AppearanceHovered.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.imprimirButton.AppearanceHovered.Options.UseBackColor = True
        Me.imprimirButton.AppearanceHovered.Options.UseBorderColor = True
        Me.imprimirButton.AppearanceHovered.Options.UseFont = True
        Me.imprimirButton.AppearanceHovered.Options.UseForeColor = True
        Me.imprimirButton.AppearanceHovered.Options.UseTextOptions = True
        Me.imprimirButton.AppearanceHovered.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.imprimirButton.AppearanceHovered.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.imprimirButton.AppearancePressed.BackColor = System.Drawing.Color.White
        Me.imprimirButton.AppearancePressed.BackColor2 = System.Drawing.Color.Lavender
        Me.imprimirButton.AppearancePressed.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.imprimirButton.AppearancePressed.ForeColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(84, Byte), Integer), CType(CType(157, Byte), Integer))
        Me.imprimirButton.AppearancePressed.Options.UseBackColor = True
        Me.imprimirButton.AppearancePressed.Options.UseBorderColor = True
        Me.imprimirButton.AppearancePressed.Options.UseForeColor = True
        Me.imprimirButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.imprimirButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.imprimirButton.Location = New System.Drawing.Point(435, 549)
        Me.imprimirButton.LookAndFeel.UseDefaultLookAndFeel = False
        Me.imprimirButton.Name = "imprimirButton"
        Me.imprimirButton.Size = New System.Drawing.Size(76, 45)
        Me.imprimirButton.TabIndex = 26
        Me.imprimirButton.Text = "Imprimir"
        '
        'exclusaoButton
        '
        Me.exclusaoButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.exclusaoButton.Appearance.BackColor = System.Drawing.Color.White
        Me.exclusaoButton.Appearance.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.exclusaoButton.Appearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.exclusaoButton.Appearance.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.exclusaoButton.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.exclusaoButton.Appearance.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.exclusaoButton.Appearance.Options.UseBackColor = True
        Me.exclusaoButton.Appearance.Options.UseBorderColor = True
        Me.exclusaoButton.Appearance.Options.UseFont = True
        Me.exclusaoButton.Appearance.Options.UseForeColor = True
        Me.exclusaoButton.Appearance.Options.UseTextOptions = True
        Me.exclusaoButton.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.exclusaoButton.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.exclusaoButton.AppearanceDisabled.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.exclusaoButton.AppearanceDisabled.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.exclusaoButton.AppearanceDisabled.BorderColor = System.Drawing.Color.DimGray
        Me.exclusaoButton.AppearanceDisabled.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.exclusaoButton.AppearanceDisabled.ForeColor = System.Drawing.Color.Gray
        Me.exclusaoButton.AppearanceDisabled.Options.UseBackColor = True
        Me.exclusaoButton.AppearanceDisabled.Options.UseBorderColor = True
        Me.exclusaoButton.AppearanceDisabled.Options.UseFont = True
        Me.exclusaoButton.AppearanceDisabled.Options.UseForeColor = True
        Me.exclusaoButton.AppearanceDisabled.Options.UseTextOptions = True
        Me.exclusaoButton.AppearanceDisabled.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.exclusaoButton.AppearanceHovered.BackColor = System.Drawing.Color.White
        Me.exclusaoButton.AppearanceHovered.BackColor2 = System.Drawing.Color.Lavender
        Me.exclusaoButton.AppearanceHovered.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.exclusaoButton.AppearanceHovered.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.exclusaoButton.AppearanceHovered.ForeColor = System.Drawing.Color.MidnightBlue
        Me.exclusaoButton.AppearanceHovered.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.exclusaoButton.AppearanceHovered.Options.UseBackColor = True
        Me.exclusaoButton.AppearanceHovered.Options.UseBorderColor = True
        Me.exclusaoButton.AppearanceHovered.Options.UseFont = True
        Me.exclusaoButton.AppearanceHovered.Options.UseForeColor = True
        Me.exclusaoButton.AppearanceHovered.Options.UseTextOptions = True
        Me.exclusaoButton.AppearanceHovered.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.exclusaoButton.AppearanceHovered.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.exclusaoButton.AppearancePressed.BackColor = System.Drawing.Color.White
        Me.exclusaoButton.AppearancePressed.BackColor2 = System.Drawing.Color.Lavender
        Me.exclusaoButton.AppearancePressed.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.exclusaoButton.AppearancePressed.ForeColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(84, Byte), Integer), CType(CType(157, Byte), Integer))
        Me.exclusaoButton.AppearancePressed.Options.UseBackColor = True
        Me.exclusaoButton.AppearancePressed.Options.UseBorderColor = True
        Me.exclusaoButton.AppearancePressed.Options.UseForeColor = True
        Me.exclusaoButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.exclusaoButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.exclusaoButton.Location = New System.Drawing.Point(613, 549)
        Me.exclusaoButton.Name = "exclusaoButton"
        Me.exclusaoButton.Size = New System.Drawing.Size(75, 45)
        Me.exclusaoButton.TabIndex = 22
        Me.exclusaoButton.Text = "Exclusão"
        '
        'transmitirButton
        '
        Me.transmitirButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.transmitirButton.Appearance.BackColor = System.Drawing.Color.White
        Me.transmitirButton.Appearance.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.transmitirButton.Appearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.transmitirButton.Appearance.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.transmitirButton.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.transmitirButton.Appearance.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.transmitirButton.Appearance.Options.UseBackColor = True
        Me.transmitirButton.Appearance.Options.UseBorderColor = True
        Me.transmitirButton.Appearance.Options.UseFont = True
        Me.transmitirButton.Appearance.Options.UseForeColor = True
        Me.transmitirButton.Appearance.Options.UseTextOptions = True
        Me.transmitirButton.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.transmitirButton.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.transmitirButton.AppearanceDisabled.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.transmitirButton.AppearanceDisabled.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.transmitirButton.AppearanceDisabled.BorderColor = System.Drawing.Color.DimGray
        Me.transmitirButton.AppearanceDisabled.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.transmitirButton.AppearanceDisabled.ForeColor = System.Drawing.Color.Gray
        Me.transmitirButton.AppearanceDisabled.Options.UseBackColor = True
        Me.transmitirButton.AppearanceDisabled.Options.UseBorderColor = True
        Me.transmitirButton.AppearanceDisabled.Options.UseFont = True
        Me.transmitirButton.AppearanceDisabled.Options.UseForeColor = True
        Me.transmitirButton.AppearanceDisabled.Options.UseTextOptions = True
        Me.transmitirButton.AppearanceDisabled.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.transmitirButton.AppearanceHovered.BackColor = System.Drawing.Color.White
        Me.transmitirButton.AppearanceHovered.BackColor2 = System.Drawing.Color.Lavender
        Me.transmitirButton.AppearanceHovered.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.transmitirButton.AppearanceHovered.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.transmitirButton.AppearanceHovered.ForeColor = System.Drawing.Color.MidnightBlue
        Me.transmitirButton.AppearanceHovered.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal
        Me.transmitirButton.AppearanceHovered.Options.UseBackColor = True
        Me.transmitirButton.AppearanceHovered.Options.UseBorderColor = True
        Me.transmitirButton.AppearanceHovered.Options.UseFont = True
        Me.transmitirButton.AppearanceHovered.Options.UseForeColor = True
        Me.transmitirButton.AppearanceHovered.Options.UseTextOptions = True
        Me.transmitirButton.AppearanceHovered.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.transmitirButton.AppearanceHovered.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.transmitirButton.AppearancePressed.BackColor = System.Drawing.Color.White
        Me.transmitirButton.AppearancePressed.BackColor2 = System.Drawing.Color.Lavender
        Me.transmitirButton.AppearancePressed.BorderColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.transmitirButton.AppearancePressed.ForeColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(84, Byte), Integer), CType(CType(157, Byte), Integer))
        Me.transmitirButton.AppearancePressed.Options.UseBackColor = True
        Me.transmitirButton.AppearancePressed.Options.UseBorderColor = True
        Me.transmitirButton.AppearancePressed.Options.UseForeColor = True
        Me.transmitirButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.transmitirButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.transmitirButton.Location = New System.Drawing.Point(695, 548)
        Me.transmitirButton.LookAndFeel.UseDefaultLookAndFeel = False
        Me.transmitirButton.Name = "transmitirButton"
        Me.transmitirButton.Size = New System.Drawing.Size(408, 45)
        Me.transmitirButton.TabIndex = 16
        Me.transmitirButton.Text = "Transmitir"
        '
        'menuAccordion
        '
        Me.menuAccordion.Appearance.AccordionControl.BackColor = System.Drawing.Color.White
        Me.menuAccordion.Appearance.AccordionControl.Options.UseBackColor = True
        Me.menuAccordion.Cursor = System.Windows.Forms.Cursors.Default
        Me.menuAccordion.Elements.AddRange(New DevExpress.XtraBars.Navigation.AccordionControlElement() {Me.iniciaisGroupAccordion, Me.periodicosGroupAccordion, Me.naoPeriodicosGroupAccordion})
        Me.menuAccordion.ExpandElementMode = DevExpress.XtraBars.Navigation.ExpandElementMode.Single
        Me.menuAccordion.Location = New System.Drawing.Point(3, 3)
        Me.menuAccordion.Name = "menuAccordion"
        Me.menuAccordion.ScrollBarMode = DevExpress.XtraBars.Navigation.ScrollBarMode.Auto
        Me.menuAccordion.Size = New System.Drawing.Size(280, 499)
        Me.menuAccordion.TabIndex = 14
        Me.menuAccordion.Text = "AccordionControl1"
        '
        'iniciaisGroupAccordion
        '
        Me.iniciaisGroupAccordion.Appearance.Hovered.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.iniciaisGroupAccordion.Appearance.Hovered.BackColor2 = System.Drawing.Color.White
        Me.iniciaisGroupAccordion.Appearance.Hovered.ForeColor = System.Drawing.Color.White
        Me.iniciaisGroupAccordion.Appearance.Hovered.Options.UseBackColor = True
        Me.iniciaisGroupAccordion.Appearance.Hovered.Options.UseForeColor = True
        Me.iniciaisGroupAccordion.Appearance.Normal.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.iniciaisGroupAccordion.Appearance.Normal.ForeColor = System.Drawing.Color.White
        Me.iniciaisGroupAccordion.Appearance.Normal.Options.UseBackColor = True
        Me.iniciaisGroupAccordion.Appearance.Normal.Options.UseForeColor = True
        Me.iniciaisGroupAccordion.Elements.AddRange(New DevExpress.XtraBars.Navigation.AccordionControlElement() {Me.s1000Element, Me.s1005Element, Me.s1010Element, Me.s1020Element, Me.s1070Element})
        Me.iniciaisGroupAccordion.HeaderTemplate.AddRange(New DevExpress.XtraBars.Navigation.HeaderElementInfo() {New DevExpress.XtraBars.Navigation.HeaderElementInfo(DevExpress.XtraBars.Navigation.HeaderElementType.ContextButtons), New DevExpress.XtraBars.Navigation.HeaderElementInfo(DevExpress.XtraBars.Navigation.HeaderElementType.HeaderControl), New DevExpress.XtraBars.Navigation.HeaderElementInfo(DevExpress.XtraBars.Navigation.HeaderElementType.Image), New DevExpress.XtraBars.Navigation.HeaderElementInfo(DevExpress.XtraBars.Navigation.HeaderElementType.Text)})
        Me.iniciaisGroupAccordion.Name = "iniciaisGroupAccordion"
        Me.iniciaisGroupAccordion.Text = "Eventos Iniciais e Tabelas"
        '
        's1000Element
        '
        Me.s1000Element.Appearance.Hovered.BackColor = System.Drawing.Color.FromArgb(CType(CType(172, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(187, Byte), Integer))
        Me.s1000Element.Appearance.Hovered.Options.UseBackColor = True
        Me.s1000Element.Appearance.Pressed.BackColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.s1000Element.Appearance.Pressed.Options.UseBackColor = True
        Me.s1000Element.HeaderTemplate.AddRange(New DevExpress.XtraBars.Navigation.HeaderElementInfo() {New DevExpress.XtraBars.Navigation.HeaderElementInfo(DevExpress.XtraBars.Navigation.HeaderElementType.ContextButtons), New DevExpress.XtraBars.Navigation.HeaderElementInfo(DevExpress.XtraBars.Navigation.HeaderElementType.HeaderControl), New DevExpress.XtraBars.Navigation.HeaderElementInfo(DevExpress.XtraBars.Navigation.HeaderElementType.Image), New DevExpress.XtraBars.Navigation.HeaderElementInfo(DevExpress.XtraBars.Navigation.HeaderElementType.Text)})
        Me.s1000Element.Name = "s1000Element"
        Me.s1000Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1000Element.Text = "S1000 - Informações do Empregador/Contribuinte"
        '
        's1005Element
        '
        Me.s1005Element.Appearance.Hovered.BackColor = System.Drawing.Color.FromArgb(CType(CType(172, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(187, Byte), Integer))
        Me.s1005Element.Appearance.Hovered.Options.UseBackColor = True
        Me.s1005Element.Appearance.Pressed.BackColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.s1005Element.Appearance.Pressed.Options.UseBackColor = True
        Me.s1005Element.Name = "s1005Element"
        Me.s1005Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1005Element.Text = "S1005 - Tabela de Estabelecimentos e Obras"
        '
        's1010Element
        '
        Me.s1010Element.Appearance.Hovered.BackColor = System.Drawing.Color.FromArgb(CType(CType(172, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(187, Byte), Integer))
        Me.s1010Element.Appearance.Hovered.Options.UseBackColor = True
        Me.s1010Element.Appearance.Pressed.BackColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.s1010Element.Appearance.Pressed.Options.UseBackColor = True
        Me.s1010Element.Name = "s1010Element"
        Me.s1010Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1010Element.Text = "S1010 - Tabela de Rubricas"
        '
        's1020Element
        '
        Me.s1020Element.Appearance.Hovered.BackColor = System.Drawing.Color.FromArgb(CType(CType(172, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(187, Byte), Integer))
        Me.s1020Element.Appearance.Hovered.Options.UseBackColor = True
        Me.s1020Element.Appearance.Pressed.BackColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.s1020Element.Appearance.Pressed.Options.UseBackColor = True
        Me.s1020Element.Name = "s1020Element"
        Me.s1020Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1020Element.Text = "S1020 - Tabela de Lotações Tributárias"
        '
        's1070Element
        '
        Me.s1070Element.Appearance.Hovered.BackColor = System.Drawing.Color.FromArgb(CType(CType(172, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(187, Byte), Integer))
        Me.s1070Element.Appearance.Hovered.Options.UseBackColor = True
        Me.s1070Element.Appearance.Pressed.BackColor = System.Drawing.Color.FromArgb(CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.s1070Element.Appearance.Pressed.Options.UseBackColor = True
        Me.s1070Element.Name = "s1070Element"
        Me.s1070Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1070Element.Text = "S1070 - Tabela de Processos Adm./Judiciais"
        '
        'periodicosGroupAccordion
        '
        Me.periodicosGroupAccordion.Appearance.Hovered.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.periodicosGroupAccordion.Appearance.Hovered.BackColor2 = System.Drawing.Color.White
        Me.periodicosGroupAccordion.Appearance.Hovered.ForeColor = System.Drawing.Color.White
        Me.periodicosGroupAccordion.Appearance.Hovered.Options.UseBackColor = True
        Me.periodicosGroupAccordion.Appearance.Hovered.Options.UseForeColor = True
        Me.periodicosGroupAccordion.Appearance.Normal.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.periodicosGroupAccordion.Appearance.Normal.BackColor2 = System.Drawing.Color.White
        Me.periodicosGroupAccordion.Appearance.Normal.ForeColor = System.Drawing.Color.White
        Me.periodicosGroupAccordion.Appearance.Normal.Options.UseBackColor = True
        Me.periodicosGroupAccordion.Appearance.Normal.Options.UseForeColor = True
        Me.periodicosGroupAccordion.Elements.AddRange(New DevExpress.XtraBars.Navigation.AccordionControlElement() {Me.s1200Element, Me.s1202Element, Me.s1207Element, Me.s1210Element, Me.s1260Element, Me.s1280Element, Me.s1295Element, Me.s1298Element, Me.s1299Element, Me.s1300Element})
        Me.periodicosGroupAccordion.Enabled = False
        Me.periodicosGroupAccordion.Name = "periodicosGroupAccordion"
        Me.periodicosGroupAccordion.Text = "Eventos Periódicos"
        '
        's1200Element
        '
        Me.s1200Element.Name = "s1200Element"
        Me.s1200Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1200Element.Text = "S 1200 - Remuneração de trabalhador vinculado ao Regime Geral de Previdência Soci" & _
    "al"
        '
        's1202Element
        '
        Me.s1202Element.Name = "s1202Element"
        Me.s1202Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1202Element.Text = "S 1202 - Remuneração de servidor vinculado a Regime Próprio de Previdência Social " & _
    "– RPPS"
        '
        's1207Element
        '
        Me.s1207Element.Name = "s1207Element"
        Me.s1207Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1207Element.Text = "S 1207 - Benefícios previdenciários - RPPS"
        '
        's1210Element
        '
        Me.s1210Element.Name = "s1210Element"
        Me.s1210Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1210Element.Text = "S 1210 - Pagamentos de Rendimentos do Trabalho"
        '
        's1260Element
        '
        Me.s1260Element.Name = "s1260Element"
        Me.s1260Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1260Element.Text = "S-1260 - Comercialização da Produção Rural Pessoa Física"
        Me.s1260Element.Visible = False
        '
        's1280Element
        '
        Me.s1280Element.Name = "s1280Element"
        Me.s1280Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1280Element.Text = "S 1280 - Informações Complementares aos Eventos Periódicos"
        Me.s1280Element.Visible = False
        '
        's1295Element
        '
        Me.s1295Element.Name = "s1295Element"
        Me.s1295Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1295Element.Text = "S 1295 - Solicitação de Totalização para Pagamento em Contingência"
        Me.s1295Element.Visible = False
        '
        's1298Element
        '
        Me.s1298Element.Name = "s1298Element"
        Me.s1298Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1298Element.Text = "S 1298 - Reabertura dos Eventos Periódicos"
        '
        's1299Element
        '
        Me.s1299Element.Name = "s1299Element"
        Me.s1299Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1299Element.Text = "S 1299 - Fechamento dos Eventos Periódicos"
        '
        's1300Element
        '
        Me.s1300Element.Name = "s1300Element"
        Me.s1300Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s1300Element.Text = "S 1300 - Contribuição Sindical Patronal"
        Me.s1300Element.Visible = False
        '
        'naoPeriodicosGroupAccordion
        '
        Me.naoPeriodicosGroupAccordion.Appearance.Hovered.BackColor = System.Drawing.Color.FromArgb(CType(CType(60, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.naoPeriodicosGroupAccordion.Appearance.Hovered.ForeColor = System.Drawing.Color.White
        Me.naoPeriodicosGroupAccordion.Appearance.Hovered.Options.UseBackColor = True
        Me.naoPeriodicosGroupAccordion.Appearance.Hovered.Options.UseForeColor = True
        Me.naoPeriodicosGroupAccordion.Appearance.Normal.BackColor = System.Drawing.Color.FromArgb(CType(CType(49, Byte), Integer), CType(CType(68, Byte), Integer), CType(CType(126, Byte), Integer))
        Me.naoPeriodicosGroupAccordion.Appearance.Normal.BackColor2 = System.Drawing.Color.White
        Me.naoPeriodicosGroupAccordion.Appearance.Normal.ForeColor = System.Drawing.Color.White
        Me.naoPeriodicosGroupAccordion.Appearance.Normal.Options.UseBackColor = True
        Me.naoPeriodicosGroupAccordion.Appearance.Normal.Options.UseForeColor = True
        Me.naoPeriodicosGroupAccordion.Elements.AddRange(New DevExpress.XtraBars.Navigation.AccordionControlElement() {Me.s2190Element, Me.s2200Element, Me.s2205Element, Me.s2206Element, Me.s2210Element, Me.s2220Element, Me.s2221Element, Me.s2230Element, Me.s2231Element, Me.s2240Element, Me.s2298Element, Me.s2299Element, Me.s2300Element, Me.s2306Element, Me.s2399Element, Me.s2400Element, Me.s2405Element, Me.s2410Element, Me.s2416Element, Me.s2418Element, Me.s2420Element, Me.s3000Element, Me.s5001Element, Me.s5002Element, Me.s5003Element, Me.s5011Element, Me.s5012Element, Me.s5013Element, Me.s8299Element})
        Me.naoPeriodicosGroupAccordion.Enabled = False
        Me.naoPeriodicosGroupAccordion.Name = "naoPeriodicosGroupAccordion"
        Me.naoPeriodicosGroupAccordion.Text = "Eventos Não Periódicos"
        '
        's2190Element
        '
        Me.s2190Element.Name = "s2190Element"
        Me.s2190Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2190Element.Text = "S 2190 - Admissão de Trabalhador - Registro Preliminar"
        '
        's2200Element
        '
        Me.s2200Element.Name = "s2200Element"
        Me.s2200Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2200Element.Text = "S 2200 - Cadastramento Inicial do Vínculo e Admissão/Ingresso de Trabalhador"
        '
        's2205Element
        '
        Me.s2205Element.Name = "s2205Element"
        Me.s2205Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2205Element.Text = "S 2205 - Alteração de Dados Cadastrais do Trabalhador"
        '
        's2206Element
        '
        Me.s2206Element.Name = "s2206Element"
        Me.s2206Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2206Element.Text = "S 2206 - Alteração de Contrato de Trabalho"
        '
        's2210Element
        '
        Me.s2210Element.Name = "s2210Element"
        Me.s2210Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2210Element.Text = "S 2210 - Comunicação de Acidente de Trabalho"
        '
        's2220Element
        '
        Me.s2220Element.Name = "s2220Element"
        Me.s2220Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2220Element.Text = "S 2220 - Monitoramento da Saúde do Trabalhador"
        '
        's2221Element
        '
        Me.s2221Element.Enabled = False
        Me.s2221Element.Name = "s2221Element"
        Me.s2221Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2221Element.Text = "S 2221 - Exame Toxicológico do Motorista Profissional"
        Me.s2221Element.Visible = False
        '
        's2230Element
        '
        Me.s2230Element.Name = "s2230Element"
        Me.s2230Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2230Element.Text = "S 2230 - Afastamento Temporário"
        '
        's2231Element
        '
        Me.s2231Element.Name = "s2231Element"
        Me.s2231Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2231Element.Text = "S-2231 - Cessão/Exercício em Outro Órgão"
        '
        's2240Element
        '
        Me.s2240Element.Name = "s2240Element"
        Me.s2240Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2240Element.Text = "S 2240 - Condições Ambientais do Trabalho - Fatores de Risco"
        '
        's2298Element
        '
        Me.s2298Element.Name = "s2298Element"
        Me.s2298Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2298Element.Text = "S 2298 - Reintegração"
        '
        's2299Element
        '
        Me.s2299Element.Name = "s2299Element"
        Me.s2299Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2299Element.Text = "S 2299 - Desligamento"
        '
        's2300Element
        '
        Me.s2300Element.Name = "s2300Element"
        Me.s2300Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2300Element.Text = "S 2300 - Trabalhador Sem Vínculo de Emprego/Estatutário - Início"
        '
        's2306Element
        '
        Me.s2306Element.Name = "s2306Element"
        Me.s2306Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2306Element.Text = "S 2306 - Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual"
        '
        's2399Element
        '
        Me.s2399Element.Name = "s2399Element"
        Me.s2399Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2399Element.Text = "S 2399 - Trabalhador Sem Vínculo de Emprego/Estatutário - Término"
        '
        's2400Element
        '
        Me.s2400Element.Name = "s2400Element"
        Me.s2400Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2400Element.Text = "S 2400 - Cadastro de Beneficiário - Entes Públicos - Início"
        '
        's2405Element
        '
        Me.s2405Element.Name = "s2405Element"
        Me.s2405Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2405Element.Text = "S 2405 - Cadastro de Beneficiário - Entes Públicos - Alteração"
        '
        's2410Element
        '
        Me.s2410Element.Name = "s2410Element"
        Me.s2410Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2410Element.Text = "S-2410 - Cadastro de Benefício - Entes Públicos - Início" & Global.Microsoft.VisualBasic.ChrW(13)
        '
        's2416Element
        '
        Me.s2416Element.Name = "s2416Element"
        Me.s2416Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2416Element.Text = "S-2416 - Cadastro de Benefício - Entes Públicos - Alteração"
        '
        's2418Element
        '
        Me.s2418Element.Name = "s2418Element"
        Me.s2418Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2418Element.Text = "S-2418 - Reativação de Benefício - Entes Públicos"
        '
        's2420Element
        '
        Me.s2420Element.Name = "s2420Element"
        Me.s2420Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s2420Element.Text = "S-2420 - Cadastro de Benefício - Entes Públicos - Término"
        '
        's3000Element
        '
        Me.s3000Element.Name = "s3000Element"
        Me.s3000Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s3000Element.Text = "S 3000 - Exclusão de eventos"
        '
        's5001Element
        '
        Me.s5001Element.Name = "s5001Element"
        Me.s5001Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s5001Element.Text = "S 5001 - Informações das contribuições sociais por trabalhador"
        '
        's5002Element
        '
        Me.s5002Element.Name = "s5002Element"
        Me.s5002Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s5002Element.Text = "S 5002 - Imposto de Renda Retido na Fonte"
        '
        's5003Element
        '
        Me.s5003Element.Name = "s5003Element"
        Me.s5003Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s5003Element.Text = "S 5003 - Informações do FGTS por Trabalhador"
        '
        's5011Element
        '
        Me.s5011Element.Name = "s5011Element"
        Me.s5011Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s5011Element.Text = "S 5011 - Informações das contribuições sociais consolidadas por contribuinte"
        '
        's5012Element
        '
        Me.s5012Element.Name = "s5012Element"
        Me.s5012Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s5012Element.Text = "S 5012 - Informações do IRRF consolidadas por contribuinte"
        '
        's5013Element
        '
        Me.s5013Element.Name = "s5013Element"
        Me.s5013Element.Style = DevExpress.XtraBars.Navigation.ElementStyle.Item
        Me.s5013Element.Text = "S 5013 - Informações do FGTS consolidadas por contribuinte"
        '
        's8299Element
        '
        Me.s8299Element.Name = "s8299Element"
        Me.s8299Element.Text = "S-8299 - Baixa Judicial do Vínculo"
        Me.s8299Element.Visible = False
        '
        'Panel4
        '
        Me.Panel4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel4.BackColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(223, Byte), Integer))
        Me.Panel4.Controls.Add(Me.evento1Label)
        Me.Panel4.Controls.Add(Me.separator1Label)
        Me.Panel4.Controls.Add(Me.separator4Label)
        Me.Panel4.Controls.Add(Me.evento8Label)
        Me.Panel4.Controls.Add(Me.separator7Label)
        Me.Panel4.Controls.Add(Me.evento7Label)
        Me.Panel4.Controls.Add(Me.separator6Label)
        Me.Panel4.Controls.Add(Me.evento6Label)
        Me.Panel4.Controls.Add(Me.separator5Label)
        Me.Panel4.Controls.Add(Me.evento5Label)
        Me.Panel4.Controls.Add(Me.evento4Label)
        Me.Panel4.Controls.Add(Me.separator3Label)
        Me.Panel4.Controls.Add(Me.evento3Label)
        Me.Panel4.Controls.Add(Me.separator2Label)
        Me.Panel4.Controls.Add(Me.evento2Label)
        Me.Panel4.Controls.Add(Me.eventoTextBox)
        Me.Panel4.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Panel4.Location = New System.Drawing.Point(289, 3)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(814, 48)
        Me.Panel4.TabIndex = 19
        '
        'evento1Label
        '
        Me.evento1Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.evento1Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.evento1Label.Appearance.Options.UseFont = True
        Me.evento1Label.Appearance.Options.UseForeColor = True
        Me.evento1Label.Appearance.Options.UseTextOptions = True
        Me.evento1Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.evento1Label.AppearanceHovered.ForeColor = System.Drawing.Color.White
        Me.evento1Label.AppearanceHovered.Options.UseForeColor = True
        Me.evento1Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.evento1Label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.evento1Label.Location = New System.Drawing.Point(37, 13)
        Me.evento1Label.Name = "evento1Label"
        Me.evento1Label.Size = New System.Drawing.Size(69, 23)
        Me.evento1Label.TabIndex = 8
        Me.evento1Label.Text = "S1000"
        Me.evento1Label.Visible = False
        '
        'separator1Label
        '
        Me.separator1Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.separator1Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.separator1Label.Appearance.Options.UseFont = True
        Me.separator1Label.Appearance.Options.UseForeColor = True
        Me.separator1Label.Appearance.Options.UseTextOptions = True
        Me.separator1Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.separator1Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.separator1Label.Cursor = System.Windows.Forms.Cursors.Default
        Me.separator1Label.Location = New System.Drawing.Point(103, 12)
        Me.separator1Label.Name = "separator1Label"
        Me.separator1Label.Size = New System.Drawing.Size(14, 23)
        Me.separator1Label.TabIndex = 9
        Me.separator1Label.Text = "|"
        Me.separator1Label.Visible = False
        '
        'separator4Label
        '
        Me.separator4Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.separator4Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.separator4Label.Appearance.Options.UseFont = True
        Me.separator4Label.Appearance.Options.UseForeColor = True
        Me.separator4Label.Appearance.Options.UseTextOptions = True
        Me.separator4Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.separator4Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.separator4Label.Cursor = System.Windows.Forms.Cursors.Default
        Me.separator4Label.Location = New System.Drawing.Point(331, 12)
        Me.separator4Label.Name = "separator4Label"
        Me.separator4Label.Size = New System.Drawing.Size(14, 23)
        Me.separator4Label.TabIndex = 15
        Me.separator4Label.Text = "|"
        Me.separator4Label.Visible = False
        '
        'evento8Label
        '
        Me.evento8Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.evento8Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.evento8Label.Appearance.Options.UseFont = True
        Me.evento8Label.Appearance.Options.UseForeColor = True
        Me.evento8Label.Appearance.Options.UseTextOptions = True
        Me.evento8Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.evento8Label.AppearanceHovered.ForeColor = System.Drawing.Color.White
        Me.evento8Label.AppearanceHovered.Options.UseForeColor = True
        Me.evento8Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.evento8Label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.evento8Label.Location = New System.Drawing.Point(568, 13)
        Me.evento8Label.Name = "evento8Label"
        Me.evento8Label.Size = New System.Drawing.Size(69, 23)
        Me.evento8Label.TabIndex = 22
        Me.evento8Label.Text = "S1050"
        Me.evento8Label.Visible = False
        '
        'separator7Label
        '
        Me.separator7Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.separator7Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.separator7Label.Appearance.Options.UseFont = True
        Me.separator7Label.Appearance.Options.UseForeColor = True
        Me.separator7Label.Appearance.Options.UseTextOptions = True
        Me.separator7Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.separator7Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.separator7Label.Cursor = System.Windows.Forms.Cursors.Default
        Me.separator7Label.Location = New System.Drawing.Point(558, 12)
        Me.separator7Label.Name = "separator7Label"
        Me.separator7Label.Size = New System.Drawing.Size(14, 23)
        Me.separator7Label.TabIndex = 21
        Me.separator7Label.Text = "|"
        Me.separator7Label.Visible = False
        '
        'evento7Label
        '
        Me.evento7Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.evento7Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.evento7Label.Appearance.Options.UseFont = True
        Me.evento7Label.Appearance.Options.UseForeColor = True
        Me.evento7Label.Appearance.Options.UseTextOptions = True
        Me.evento7Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.evento7Label.AppearanceHovered.ForeColor = System.Drawing.Color.White
        Me.evento7Label.AppearanceHovered.Options.UseForeColor = True
        Me.evento7Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.evento7Label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.evento7Label.Location = New System.Drawing.Point(492, 13)
        Me.evento7Label.Name = "evento7Label"
        Me.evento7Label.Size = New System.Drawing.Size(69, 23)
        Me.evento7Label.TabIndex = 20
        Me.evento7Label.Text = "S1000"
        Me.evento7Label.Visible = False
        '
        'separator6Label
        '
        Me.separator6Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.separator6Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.separator6Label.Appearance.Options.UseFont = True
        Me.separator6Label.Appearance.Options.UseForeColor = True
        Me.separator6Label.Appearance.Options.UseTextOptions = True
        Me.separator6Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.separator6Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.separator6Label.Cursor = System.Windows.Forms.Cursors.Default
        Me.separator6Label.Location = New System.Drawing.Point(482, 12)
        Me.separator6Label.Name = "separator6Label"
        Me.separator6Label.Size = New System.Drawing.Size(14, 23)
        Me.separator6Label.TabIndex = 19
        Me.separator6Label.Text = "|"
        Me.separator6Label.Visible = False
        '
        'evento6Label
        '
        Me.evento6Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.evento6Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.evento6Label.Appearance.Options.UseFont = True
        Me.evento6Label.Appearance.Options.UseForeColor = True
        Me.evento6Label.Appearance.Options.UseTextOptions = True
        Me.evento6Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.evento6Label.AppearanceHovered.ForeColor = System.Drawing.Color.White
        Me.evento6Label.AppearanceHovered.Options.UseForeColor = True
        Me.evento6Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.evento6Label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.evento6Label.Location = New System.Drawing.Point(416, 13)
        Me.evento6Label.Name = "evento6Label"
        Me.evento6Label.Size = New System.Drawing.Size(69, 23)
        Me.evento6Label.TabIndex = 18
        Me.evento6Label.Text = "S1050"
        Me.evento6Label.Visible = False
        '
        'separator5Label
        '
        Me.separator5Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.separator5Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.separator5Label.Appearance.Options.UseFont = True
        Me.separator5Label.Appearance.Options.UseForeColor = True
        Me.separator5Label.Appearance.Options.UseTextOptions = True
        Me.separator5Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.separator5Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.separator5Label.Cursor = System.Windows.Forms.Cursors.Default
        Me.separator5Label.Location = New System.Drawing.Point(406, 12)
        Me.separator5Label.Name = "separator5Label"
        Me.separator5Label.Size = New System.Drawing.Size(14, 23)
        Me.separator5Label.TabIndex = 17
        Me.separator5Label.Text = "|"
        Me.separator5Label.Visible = False
        '
        'evento5Label
        '
        Me.evento5Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.evento5Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.evento5Label.Appearance.Options.UseFont = True
        Me.evento5Label.Appearance.Options.UseForeColor = True
        Me.evento5Label.Appearance.Options.UseTextOptions = True
        Me.evento5Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.evento5Label.AppearanceHovered.ForeColor = System.Drawing.Color.White
        Me.evento5Label.AppearanceHovered.Options.UseForeColor = True
        Me.evento5Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.evento5Label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.evento5Label.Location = New System.Drawing.Point(340, 13)
        Me.evento5Label.Name = "evento5Label"
        Me.evento5Label.Size = New System.Drawing.Size(69, 23)
        Me.evento5Label.TabIndex = 16
        Me.evento5Label.Text = "S1000"
        Me.evento5Label.Visible = False
        '
        'evento4Label
        '
        Me.evento4Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.evento4Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.evento4Label.Appearance.Options.UseFont = True
        Me.evento4Label.Appearance.Options.UseForeColor = True
        Me.evento4Label.Appearance.Options.UseTextOptions = True
        Me.evento4Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.evento4Label.AppearanceHovered.ForeColor = System.Drawing.Color.White
        Me.evento4Label.AppearanceHovered.Options.UseForeColor = True
        Me.evento4Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.evento4Label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.evento4Label.Location = New System.Drawing.Point(265, 13)
        Me.evento4Label.Name = "evento4Label"
        Me.evento4Label.Size = New System.Drawing.Size(69, 23)
        Me.evento4Label.TabIndex = 14
        Me.evento4Label.Text = "S1050"
        Me.evento4Label.Visible = False
        '
        'separator3Label
        '
        Me.separator3Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.separator3Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.separator3Label.Appearance.Options.UseFont = True
        Me.separator3Label.Appearance.Options.UseForeColor = True
        Me.separator3Label.Appearance.Options.UseTextOptions = True
        Me.separator3Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.separator3Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.separator3Label.Cursor = System.Windows.Forms.Cursors.Default
        Me.separator3Label.Location = New System.Drawing.Point(255, 12)
        Me.separator3Label.Name = "separator3Label"
        Me.separator3Label.Size = New System.Drawing.Size(14, 23)
        Me.separator3Label.TabIndex = 13
        Me.separator3Label.Text = "|"
        Me.separator3Label.Visible = False
        '
        'evento3Label
        '
        Me.evento3Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.evento3Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.evento3Label.Appearance.Options.UseFont = True
        Me.evento3Label.Appearance.Options.UseForeColor = True
        Me.evento3Label.Appearance.Options.UseTextOptions = True
        Me.evento3Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.evento3Label.AppearanceHovered.ForeColor = System.Drawing.Color.White
        Me.evento3Label.AppearanceHovered.Options.UseForeColor = True
        Me.evento3Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.evento3Label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.evento3Label.Location = New System.Drawing.Point(189, 13)
        Me.evento3Label.Name = "evento3Label"
        Me.evento3Label.Size = New System.Drawing.Size(69, 23)
        Me.evento3Label.TabIndex = 12
        Me.evento3Label.Text = "S1000"
        Me.evento3Label.Visible = False
        '
        'separator2Label
        '
        Me.separator2Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.separator2Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.separator2Label.Appearance.Options.UseFont = True
        Me.separator2Label.Appearance.Options.UseForeColor = True
        Me.separator2Label.Appearance.Options.UseTextOptions = True
        Me.separator2Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.separator2Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.separator2Label.Cursor = System.Windows.Forms.Cursors.Default
        Me.separator2Label.Location = New System.Drawing.Point(179, 12)
        Me.separator2Label.Name = "separator2Label"
        Me.separator2Label.Size = New System.Drawing.Size(14, 23)
        Me.separator2Label.TabIndex = 11
        Me.separator2Label.Text = "|"
        Me.separator2Label.Visible = False
        '
        'evento2Label
        '
        Me.evento2Label.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.evento2Label.Appearance.ForeColor = System.Drawing.Color.LightGray
        Me.evento2Label.Appearance.Options.UseFont = True
        Me.evento2Label.Appearance.Options.UseForeColor = True
        Me.evento2Label.Appearance.Options.UseTextOptions = True
        Me.evento2Label.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.evento2Label.AppearanceHovered.ForeColor = System.Drawing.Color.White
        Me.evento2Label.AppearanceHovered.Options.UseForeColor = True
        Me.evento2Label.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.evento2Label.Cursor = System.Windows.Forms.Cursors.Hand
        Me.evento2Label.Location = New System.Drawing.Point(113, 13)
        Me.evento2Label.Name = "evento2Label"
        Me.evento2Label.Size = New System.Drawing.Size(69, 23)
        Me.evento2Label.TabIndex = 10
        Me.evento2Label.Text = "S1050"
        Me.evento2Label.Visible = False
        '
        'eventoTextBox
        '
        Me.eventoTextBox.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.eventoTextBox.Appearance.ForeColor = System.Drawing.Color.White
        Me.eventoTextBox.Appearance.Options.UseFont = True
        Me.eventoTextBox.Appearance.Options.UseForeColor = True
        Me.eventoTextBox.Appearance.Options.UseTextOptions = True
        Me.eventoTextBox.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.eventoTextBox.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.eventoTextBox.Location = New System.Drawing.Point(30, 13)
        Me.eventoTextBox.Name = "eventoTextBox"
        Me.eventoTextBox.Size = New System.Drawing.Size(312, 23)
        Me.eventoTextBox.TabIndex = 7
        Me.eventoTextBox.Text = "Selecione o evento que deseja enviar"
        '
        'AccordionControlElement13
        '
        Me.AccordionControlElement13.Name = "AccordionControlElement13"
        '
        'AccordionControlElement14
        '
        Me.AccordionControlElement14.Name = "AccordionControlElement14"
        '
        'AccordionControlElement15
        '
        Me.AccordionControlElement15.Name = "AccordionControlElement15"
        '
        'AccordionControlElement16
        '
        Me.AccordionControlElement16.Name = "AccordionControlElement16"
        '
        'AccordionControlElement17
        '
        Me.AccordionControlElement17.Name = "AccordionControlElement17"
        '
        'AccordionControlElement18
        '
        Me.AccordionControlElement18.Name = "AccordionControlElement18"
        '
        'AccordionControlElement19
        '
        Me.AccordionControlElement19.Name = "AccordionControlElement19"
        '
        'AccordionControlElement20
        '
        Me.AccordionControlElement20.Name = "AccordionControlElement20"
        '
        'AccordionControlElement21
        '
        Me.AccordionControlElement21.Name = "AccordionControlElement21"
        '
        'AccordionControlElement22
        '
        Me.AccordionControlElement22.Name = "AccordionControlElement22"
        '
        'AccordionControlElement23
        '
        Me.AccordionControlElement23.Name = "AccordionControlElement23"
        '
        'AccordionControlElement24
        '
        Me.AccordionControlElement24.Name = "AccordionControlElement24"
        '
        'AccordionControlElement25
        '
        Me.AccordionControlElement25.Name = "AccordionControlElement25"
        '
        'AccordionControlElement26
        '
        Me.AccordionControlElement26.Name = "AccordionControlElement26"
        '
        'AccordionControlElement27
        '
        Me.AccordionControlElement27.Name = "AccordionControlElement27"
        '
        'AccordionControlElement28
        '
        Me.AccordionControlElement28.Name = "AccordionControlElement28"
        '
        'AccordionControlElement29
        '
        Me.AccordionControlElement29.Name = "AccordionControlElement29"
        '
        'AccordionControlElement30
        '
        Me.AccordionControlElement30.Name = "AccordionControlElement30"
        '
        'AccordionControlElement31
        '
        Me.AccordionControlElement31.Name = "AccordionControlElement31"
        '
        'AccordionControlElement32
        '
        Me.AccordionControlElement32.Name = "AccordionControlElement32"
        '
        'AccordionControlElement33
        '
        Me.AccordionControlElement33.Name = "AccordionControlElement33"
        '
        'AccordionControlElement34
        '
        Me.AccordionControlElement34.Name = "AccordionControlElement34"
        '
        'AccordionControlElement35
        '
        Me.AccordionControlElement35.Name = "AccordionControlElement35"
        '
        'AccordionControlElement36
        '
        Me.AccordionControlElement36.Name = "AccordionControlElement36"
        '
        'AccordionControlElement37
        '
        Me.AccordionControlElement37.Name = "AccordionControlElement37"
        '
        'AccordionControlElement38
        '
        Me.AccordionControlElement38.Name = "AccordionControlElement38"
        '
        'AccordionControlElement39
        '
        Me.AccordionControlElement39.Name = "AccordionControlElement39"
        '
        'certificadoButton
        '
        Me.certificadoButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.certificadoButton.Appearance.Image = My.Resources.Resources.if_icon_138_certificate_314505__2_
        Me.certificadoButton.Appearance.Options.UseImage = True
        Me.certificadoButton.AppearanceHovered.Image = My.Resources.Resources.certificateAtivo
        Me.certificadoButton.AppearanceHovered.Options.UseImage = True
        Me.certificadoButton.AppearancePressed.Image = My.Resources.Resources.certificateAtivo
        Me.certificadoButton.AppearancePressed.Options.UseImage = True
        Me.certificadoButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.certificadoButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.certificadoButton.Location = New System.Drawing.Point(1020, 11)
        Me.certificadoButton.Name = "certificadoButton"
        Me.certificadoButton.ShowFocusRectangle = DevExpress.Utils.DefaultBoolean.[False]
        Me.certificadoButton.Size = New System.Drawing.Size(47, 39)
        Me.certificadoButton.TabIndex = 14
        Me.certificadoButton.ToolTip = "Selecionar certificado digital"
        '
        'fecharSimpleButton
        '
        Me.fecharSimpleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fecharSimpleButton.Appearance.Image = My.Resources.Resources.Sair
        Me.fecharSimpleButton.Appearance.Options.UseImage = True
        Me.fecharSimpleButton.AppearanceHovered.Image = My.Resources.Resources.Sair_Red
        Me.fecharSimpleButton.AppearanceHovered.Options.UseImage = True
        Me.fecharSimpleButton.AppearancePressed.Image = My.Resources.Resources.Sair_Red
        Me.fecharSimpleButton.AppearancePressed.Options.UseImage = True
        Me.fecharSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.fecharSimpleButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.fecharSimpleButton.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.fecharSimpleButton.Location = New System.Drawing.Point(1073, 15)
        Me.fecharSimpleButton.Name = "fecharSimpleButton"
        Me.fecharSimpleButton.ShowFocusRectangle = DevExpress.Utils.DefaultBoolean.[False]
        Me.fecharSimpleButton.Size = New System.Drawing.Size(30, 30)
        Me.fecharSimpleButton.TabIndex = 17
        Me.fecharSimpleButton.ToolTip = "Sair do Esocial"
        '
        'limparBaseSimpleButton
        '
        Me.limparBaseSimpleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.limparBaseSimpleButton.Appearance.Options.UseImage = True
        Me.limparBaseSimpleButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.limparBaseSimpleButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.limparBaseSimpleButton.ImageOptions.Image = My.Resources.Resources.Icon_32x32
        Me.limparBaseSimpleButton.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.limparBaseSimpleButton.Location = New System.Drawing.Point(942, 15)
        Me.limparBaseSimpleButton.Name = "limparBaseSimpleButton"
        Me.limparBaseSimpleButton.ShowFocusRectangle = DevExpress.Utils.DefaultBoolean.[False]
        Me.limparBaseSimpleButton.Size = New System.Drawing.Size(30, 30)
        Me.limparBaseSimpleButton.TabIndex = 18
        Me.limparBaseSimpleButton.ToolTip = "Limpar Base Esocial - Ambiente de Teste"
        '
        'AuliaresSimpleButton
        '
        Me.AuliaresSimpleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AuliaresSimpleButton.ImageOptions.Image = CType(resources.GetObject("AuliaresSimpleButton.ImageOptions.Image"), System.Drawing.Image)
        Me.AuliaresSimpleButton.Location = New System.Drawing.Point(978, 13)
        Me.AuliaresSimpleButton.Name = "AuliaresSimpleButton"
        Me.AuliaresSimpleButton.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Light
        Me.AuliaresSimpleButton.Size = New System.Drawing.Size(36, 39)
        Me.AuliaresSimpleButton.TabIndex = 19
        Me.AuliaresSimpleButton.ToolTip = "Informações Auxliares Esocial"
        '
        'enviarCargaInicialSimpleButton
        '
        Me.enviarCargaInicialSimpleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.enviarCargaInicialSimpleButton.ImageOptions.Image = CType(resources.GetObject("enviarCargaInicialSimpleButton.ImageOptions.Image"), System.Drawing.Image)
        Me.enviarCargaInicialSimpleButton.Location = New System.Drawing.Point(904, 15)
        Me.enviarCargaInicialSimpleButton.Name = "enviarCargaInicialSimpleButton"
        Me.enviarCargaInicialSimpleButton.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Light
        Me.enviarCargaInicialSimpleButton.Size = New System.Drawing.Size(32, 30)
        Me.enviarCargaInicialSimpleButton.TabIndex = 20
        '
        'errosXmlSaveFileDialog
        '
        '
        'exportarErrosSimpleButton
        '
        Me.exportarErrosSimpleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.exportarErrosSimpleButton.ImageOptions.Image = CType(resources.GetObject("exportarErrosSimpleButton.ImageOptions.Image"), System.Drawing.Image)
        Me.exportarErrosSimpleButton.Location = New System.Drawing.Point(856, 12)
        Me.exportarErrosSimpleButton.Name = "exportarErrosSimpleButton"
        Me.exportarErrosSimpleButton.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Light
        Me.exportarErrosSimpleButton.Size = New System.Drawing.Size(42, 39)
        Me.exportarErrosSimpleButton.TabIndex = 21
        Me.exportarErrosSimpleButton.Text = "Exportar Erros"
        '
        'PrincipalForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.ClientSize = New System.Drawing.Size(1115, 668)
        Me.Controls.Add(Me.exportarErrosSimpleButton)
        Me.Controls.Add(Me.enviarCargaInicialSimpleButton)
        Me.Controls.Add(Me.AuliaresSimpleButton)
        Me.Controls.Add(Me.limparBaseSimpleButton)
        Me.Controls.Add(Me.fecharSimpleButton)
        Me.Controls.Add(Me.certificadoButton)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.pictureBox1)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "PrincipalForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.pictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.MarqueeBarraCarregamento.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BarraCarregamento.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.principalXtraTabControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.principalXtraTabControl.ResumeLayout(False)
        Me.pendenciaXtraTabPage.ResumeLayout(False)
        CType(Me.situacaoGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.situacaoGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.enviadosXtraTabPage.ResumeLayout(False)
        CType(Me.enviadosGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.enviadosGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.estruturaXtraTabPage.ResumeLayout(False)
        Me.textoPanel.ResumeLayout(False)
        CType(Me.menuAccordion, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
