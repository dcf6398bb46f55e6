Public Class frmProceso

    ' Los generadores del CFDI avanzan por pasos del 0 al 39
    Private Const PASOS_TOTALES As Integer = 40

    Public Sub ActualizarProgreso(paso As Integer, texto As String)
        lbEstado.Text = texto
        Progreso1.Value = Math.Min(Progreso1.Maximum, paso * Progreso1.Maximum \ PASOS_TOTALES)
        Application.DoEvents()
    End Sub

End Class
