Partial Class PrincipalForm
    Inherits System.Windows.Forms.Form

    Private WithEvents exclusaoButton As DevExpress.XtraEditors.SimpleButton
    Private WithEvents principalXtraTabControl As DevExpress.XtraTab.XtraTabControl

    Private WithEvents pendenciaXtraTabPage As DevExpress.XtraTab.XtraTabPage

    Private WithEvents situacaoGridControl As DevExpress.XtraGrid.GridControl
    Private WithEvents situacaoGridView As DevExpress.XtraGrid.Views.Grid.GridView
    Private WithEvents imprimirButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents enviadosXtraTabPage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents enviadosGridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents enviadosGridView As DevExpress.XtraGrid.Views.Grid.GridView
    Private WithEvents estruturaXtraTabPage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents textoPanel As Panel
    Friend WithEvents xmlTextBox As RichTextBox
    Friend WithEvents xmlLabel As Label
    Friend WithEvents erroLabel As Label
    Friend WithEvents erroTextBox As RichTextBox

    Private WithEvents fecharSimpleButton As DevExpress.XtraEditors.SimpleButton

    Private WithEvents limparBaseSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents MarqueeBarraCarregamento As DevExpress.XtraEditors.MarqueeProgressBarControl
    Friend WithEvents BarraCarregamento As DevExpress.XtraEditors.ProgressBarControl
    Friend WithEvents statusLabel As DevExpress.XtraEditors.LabelControl
    Private WithEvents s2190Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2200Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2205Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2206Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2231Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2210Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2220Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2221Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2230Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2240Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2298Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2299Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2300Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2306Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2399Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2400Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s3000Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s5001Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s5002Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s5003Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s5011Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s5012Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s5013Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2405Element As DevExpress.XtraBars.Navigation.AccordionControlElement
End Class
