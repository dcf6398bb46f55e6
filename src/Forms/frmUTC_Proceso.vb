Public Class frmUTC_Proceso

    ' La descarga FTP revisa SELBEVIO.gsTexto después de cada bloque
    Private Sub btCancelar_Click(sender As Object, e As EventArgs) Handles btCancelar.Click
        SELBEVIO.modACE_Comun.gsTexto = "Progreso-Cancelar"
    End Sub

End Class
