<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class pesquisaReciboForm
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(pesquisaReciboForm))
        Me.pesquisaGridControl = New DevExpress.XtraGrid.GridControl()
        Me.pesquisaGridView = New DevExpress.XtraGrid.Views.Grid.GridView()
        CType(Me.pesquisaGridControl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pesquisaGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pesquisaGridControl
        '
        Me.pesquisaGridControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pesquisaGridControl.Location = New System.Drawing.Point(0, 0)
        Me.pesquisaGridControl.MainView = Me.pesquisaGridView
        Me.pesquisaGridControl.Name = "pesquisaGridControl"
        Me.pesquisaGridControl.Size = New System.Drawing.Size(800, 450)
        Me.pesquisaGridControl.TabIndex = 0
        Me.pesquisaGridControl.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.pesquisaGridView})
        '
        'pesquisaGridView
        '
        Me.pesquisaGridView.GridControl = Me.pesquisaGridControl
        Me.pesquisaGridView.Name = "pesquisaGridView"
        Me.pesquisaGridView.OptionsView.ShowGroupPanel = False
        Me.pesquisaGridView.OptionsView.ShowIndicator = False
        '
        'pesquisaReciboForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.pesquisaGridControl)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "pesquisaReciboForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Pesquisa Recibo"
        CType(Me.pesquisaGridControl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pesquisaGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pesquisaGridControl As DevExpress.XtraGrid.GridControl
    Friend WithEvents pesquisaGridView As DevExpress.XtraGrid.Views.Grid.GridView
End Class
