<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class CertificadoForm
    Inherits System.Windows.Forms.Form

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
        Me.certificadoLabel = New System.Windows.Forms.Label()
        Me.certificadoGridControl = New DevExpress.XtraGrid.GridControl()
        Me.certificadoGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.selecionarSimpleButton = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.certificadoGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.certificadoGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'certificadoLabel
        '
        Me.certificadoLabel.AutoSize = True
        Me.certificadoLabel.Location = New System.Drawing.Point(12, 9)
        Me.certificadoLabel.Name = "certificadoLabel"
        Me.certificadoLabel.Size = New System.Drawing.Size(300, 13)
        Me.certificadoLabel.TabIndex = 0
        Me.certificadoLabel.Text = "Selecione o Certificado Digital usado na assinatura dos eventos"
        '
        'certificadoGridControl
        '
        Me.certificadoGridControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.certificadoGridControl.Location = New System.Drawing.Point(12, 30)
        Me.certificadoGridControl.MainView = Me.certificadoGridView
        Me.certificadoGridControl.Name = "certificadoGridControl"
        Me.certificadoGridControl.Size = New System.Drawing.Size(660, 280)
        Me.certificadoGridControl.TabIndex = 1
        Me.certificadoGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.certificadoGridView})
        '
        'certificadoGridView
        '
        Me.certificadoGridView.GridControl = Me.certificadoGridControl
        Me.certificadoGridView.Name = "certificadoGridView"
        Me.certificadoGridView.OptionsView.ShowGroupPanel = False
        Me.certificadoGridView.OptionsView.ShowIndicator = False
        '
        'selecionarSimpleButton
        '
        Me.selecionarSimpleButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.selecionarSimpleButton.Location = New System.Drawing.Point(572, 320)
        Me.selecionarSimpleButton.Name = "selecionarSimpleButton"
        Me.selecionarSimpleButton.Size = New System.Drawing.Size(100, 25)
        Me.selecionarSimpleButton.TabIndex = 2
        Me.selecionarSimpleButton.Text = "Selecionar"
        '
        'CertificadoForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(684, 357)
        Me.Controls.Add(Me.selecionarSimpleButton)
        Me.Controls.Add(Me.certificadoGridControl)
        Me.Controls.Add(Me.certificadoLabel)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CertificadoForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Certificado Digital"
        CType(Me.certificadoGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.certificadoGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents certificadoLabel As System.Windows.Forms.Label
    Friend WithEvents certificadoGridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents certificadoGridView As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents selecionarSimpleButton As DevExpress.XtraEditors.SimpleButton
End Class
