<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUTC_Proceso
    Inherits frmProceso

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btCancelar = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btCancelar
        '
        Me.btCancelar.Location = New System.Drawing.Point(344, 80)
        Me.btCancelar.Name = "btCancelar"
        Me.btCancelar.Size = New System.Drawing.Size(88, 26)
        Me.btCancelar.TabIndex = 2
        Me.btCancelar.Text = "Cancelar"
        '
        'frmUTC_Proceso
        '
        Me.ClientSize = New System.Drawing.Size(444, 116)
        Me.Controls.Add(Me.btCancelar)
        Me.Name = "frmUTC_Proceso"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btCancelar As System.Windows.Forms.Button
End Class
