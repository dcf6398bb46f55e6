<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProceso
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbEstado = New System.Windows.Forms.Label()
        Me.Progreso1 = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'lbEstado
        '
        Me.lbEstado.Location = New System.Drawing.Point(12, 12)
        Me.lbEstado.Name = "lbEstado"
        Me.lbEstado.Size = New System.Drawing.Size(420, 34)
        Me.lbEstado.TabIndex = 0
        '
        'Progreso1
        '
        Me.Progreso1.Location = New System.Drawing.Point(12, 52)
        Me.Progreso1.Name = "Progreso1"
        Me.Progreso1.Size = New System.Drawing.Size(420, 20)
        Me.Progreso1.TabIndex = 1
        '
        'frmProceso
        '
        Me.ClientSize = New System.Drawing.Size(444, 84)
        Me.Controls.Add(Me.lbEstado)
        Me.Controls.Add(Me.Progreso1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmProceso"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Proceso"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbEstado As System.Windows.Forms.Label
    Friend WithEvents Progreso1 As System.Windows.Forms.ProgressBar
End Class
