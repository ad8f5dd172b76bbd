<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AuxliaresEsocialForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AuxliaresEsocialForm))
        Me.prazoGridControl = New DevExpress.XtraGrid.GridControl()
        Me.prazoGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.consultaCpfBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.consultaCnpjBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.documentacaoEsocialBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.valoresBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.siteBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.importarXmlBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.relatoriosBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.consultaProtocoloBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        Me.RibbonPage1 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.RibbonPageGroup1 = New DevExpress.XtraBars.Ribbon.RibbonPageGroup()
        Me.RibbonPage2 = New DevExpress.XtraBars.Ribbon.RibbonPage()
        Me.DefaultLookAndFeel1 = New DevExpress.LookAndFeel.DefaultLookAndFeel(Me.components)
        Me.deparaBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
        CType(Me.prazoGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.prazoGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'prazoGridControl
        '
        Me.prazoGridControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.prazoGridControl.Location = New System.Drawing.Point(0, 60)
        Me.prazoGridControl.MainView = Me.prazoGridView
        Me.prazoGridControl.Name = "prazoGridControl"
        Me.prazoGridControl.Size = New System.Drawing.Size(1170, 430)
        Me.prazoGridControl.TabIndex = 0
        Me.prazoGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.prazoGridView})
        '
        'prazoGridView
        '
        Me.prazoGridView.GridControl = Me.prazoGridControl
        Me.prazoGridView.Name = "prazoGridView"
        Me.prazoGridView.OptionsView.ShowGroupPanel = False
        Me.prazoGridView.OptionsView.ShowIndicator = False
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.RibbonControl1.SearchEditItem, Me.consultaCpfBarButtonItem, Me.consultaCnpjBarButtonItem, Me.documentacaoEsocialBarButtonItem, Me.valoresBarButtonItem, Me.siteBarButtonItem, Me.importarXmlBarButtonItem, Me.relatoriosBarButtonItem, Me.consultaProtocoloBarButtonItem, Me.deparaBarButtonItem})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 10
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage1})
        Me.RibbonControl1.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonControlStyle.MacOffice
        Me.RibbonControl1.ShowPageHeadersMode = DevExpress.XtraBars.Ribbon.ShowPageHeadersMode.Show
        Me.RibbonControl1.Size = New System.Drawing.Size(1170, 60)
        Me.RibbonControl1.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
        '
        'consultaCpfBarButtonItem
        '
        Me.consultaCpfBarButtonItem.Caption = "Consulta Cpf"
        Me.consultaCpfBarButtonItem.Id = 1
        Me.consultaCpfBarButtonItem.ImageOptions.Image = CType(resources.GetObject("consultaCpfBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.consultaCpfBarButtonItem.Name = "consultaCpfBarButtonItem"
        '
        'consultaCnpjBarButtonItem
        '
        Me.consultaCnpjBarButtonItem.Caption = "Consulta Cnpj"
        Me.consultaCnpjBarButtonItem.Id = 2
        Me.consultaCnpjBarButtonItem.ImageOptions.Image = CType(resources.GetObject("consultaCnpjBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.consultaCnpjBarButtonItem.Name = "consultaCnpjBarButtonItem"
        '
        'documentacaoEsocialBarButtonItem
        '
        Me.documentacaoEsocialBarButtonItem.Caption = "Leiautes Esocial S 1.0"
        Me.documentacaoEsocialBarButtonItem.Id = 3
        Me.documentacaoEsocialBarButtonItem.ImageOptions.Image = CType(resources.GetObject("documentacaoEsocialBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.documentacaoEsocialBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("documentacaoEsocialBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.documentacaoEsocialBarButtonItem.Name = "documentacaoEsocialBarButtonItem"
        '
        'valoresBarButtonItem
        '
        Me.valoresBarButtonItem.Caption = "Valores"
        Me.valoresBarButtonItem.Id = 4
        Me.valoresBarButtonItem.ImageOptions.Image = CType(resources.GetObject("valoresBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.valoresBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("valoresBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.valoresBarButtonItem.Name = "valoresBarButtonItem"
        '
        'siteBarButtonItem
        '
        Me.siteBarButtonItem.Caption = "Site Esocial"
        Me.siteBarButtonItem.Id = 5
        Me.siteBarButtonItem.ImageOptions.Image = CType(resources.GetObject("siteBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.siteBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("siteBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.siteBarButtonItem.Name = "siteBarButtonItem"
        '
        'importarXmlBarButtonItem
        '
        Me.importarXmlBarButtonItem.Caption = "Importar XML"
        Me.importarXmlBarButtonItem.Id = 6
        Me.importarXmlBarButtonItem.ImageOptions.Image = CType(resources.GetObject("importarXmlBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.importarXmlBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("importarXmlBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.importarXmlBarButtonItem.Name = "importarXmlBarButtonItem"
        '
        'relatoriosBarButtonItem
        '
        Me.relatoriosBarButtonItem.Caption = "Relatorios Conferencia"
        Me.relatoriosBarButtonItem.Id = 7
        Me.relatoriosBarButtonItem.ImageOptions.Image = CType(resources.GetObject("relatoriosBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.relatoriosBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("relatoriosBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.relatoriosBarButtonItem.Name = "relatoriosBarButtonItem"
        '
        'consultaProtocoloBarButtonItem
        '
        Me.consultaProtocoloBarButtonItem.Caption = "Consulta Protocolo"
        Me.consultaProtocoloBarButtonItem.Id = 8
        Me.consultaProtocoloBarButtonItem.ImageOptions.Image = CType(resources.GetObject("consultaProtocoloBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.consultaProtocoloBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("consultaProtocoloBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.consultaProtocoloBarButtonItem.Name = "consultaProtocoloBarButtonItem"
        '
        'RibbonPage1
        '
        Me.RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.RibbonPageGroup1})
        Me.RibbonPage1.Name = "RibbonPage1"
        Me.RibbonPage1.Text = "RibbonPage1"
        '
        'RibbonPageGroup1
        '
        Me.RibbonPageGroup1.ItemLinks.Add(Me.consultaCpfBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.consultaCnpjBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.documentacaoEsocialBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.valoresBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.siteBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.relatoriosBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.importarXmlBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.consultaProtocoloBarButtonItem)
        Me.RibbonPageGroup1.ItemLinks.Add(Me.deparaBarButtonItem)
        Me.RibbonPageGroup1.Name = "RibbonPageGroup1"
        Me.RibbonPageGroup1.Text = "RibbonPageGroup1"
        '
        'RibbonPage2
        '
        Me.RibbonPage2.Name = "RibbonPage2"
        Me.RibbonPage2.Text = "RibbonPage2"
        '
        'DefaultLookAndFeel1
        '
        Me.DefaultLookAndFeel1.LookAndFeel.SkinName = "Office 2013 Light Gray"
        '
        'deparaBarButtonItem
        '
        Me.deparaBarButtonItem.Caption = "Tabela De Conversão de Matriculas"
        Me.deparaBarButtonItem.Id = 9
        Me.deparaBarButtonItem.ImageOptions.Image = CType(resources.GetObject("deparaBarButtonItem.ImageOptions.Image"), System.Drawing.Image)
        Me.deparaBarButtonItem.ImageOptions.LargeImage = CType(resources.GetObject("deparaBarButtonItem.ImageOptions.LargeImage"), System.Drawing.Image)
        Me.deparaBarButtonItem.Name = "deparaBarButtonItem"
        '
        'AuxliaresEsocialForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1170, 490)
        Me.Controls.Add(Me.prazoGridControl)
        Me.Controls.Add(Me.RibbonControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "AuxliaresEsocialForm"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Prazo Esocial - Documentação - Auxliares"
        CType(Me.prazoGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.prazoGridView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents prazoGridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents prazoGridView As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents RibbonPage1 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents RibbonPageGroup1 As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RibbonPage2 As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents DefaultLookAndFeel1 As DevExpress.LookAndFeel.DefaultLookAndFeel
    Friend WithEvents consultaCpfBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents consultaCnpjBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents documentacaoEsocialBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents valoresBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents siteBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents importarXmlBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents relatoriosBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents consultaProtocoloBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents deparaBarButtonItem As DevExpress.XtraBars.BarButtonItem
End Class
