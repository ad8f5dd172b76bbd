<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AguardeWaitForm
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
        Me.aguardeLabel = New System.Windows.Forms.Label()
        Me.aguardeProgressBar = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'aguardeLabel
        '
        Me.aguardeLabel.AutoSize = True
        Me.aguardeLabel.Location = New System.Drawing.Point(12, 15)
        Me.aguardeLabel.Name = "aguardeLabel"
        Me.aguardeLabel.Size = New System.Drawing.Size(150, 13)
        Me.aguardeLabel.TabIndex = 0
        Me.aguardeLabel.Text = "Aguarde, processando..."
        '
        'aguardeProgressBar
        '
        Me.aguardeProgressBar.Location = New System.Drawing.Point(12, 40)
        Me.aguardeProgressBar.MarqueeAnimationSpeed = 30
        Me.aguardeProgressBar.Name = "aguardeProgressBar"
        Me.aguardeProgressBar.Size = New System.Drawing.Size(260, 18)
        Me.aguardeProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.aguardeProgressBar.TabIndex = 1
        '
        'AguardeWaitForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 80)
        Me.ControlBox = False
        Me.Controls.Add(Me.aguardeProgressBar)
        Me.Controls.Add(Me.aguardeLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "AguardeWaitForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Aguarde"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents aguardeLabel As System.Windows.Forms.Label
    Friend WithEvents aguardeProgressBar As System.Windows.Forms.ProgressBar
End Class
