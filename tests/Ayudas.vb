' Ayudas de las pruebas: carpetas temporales, archivos INI y cierre de los MsgBox.
Friend Module Ayudas

    Friend Function CarpetaTemp() As String
        Dim s = Path.Combine(Path.GetTempPath(), "app_pruebas_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(s)
        Return s & "/"
    End Function

    Friend Function IniTemp(sTexto As String) As String
        Dim s = CarpetaTemp() & "prueba.ini"
        File.WriteAllText(s, sTexto.Replace("|", vbCrLf))
        Return s
    End Function

    ''' <summary>
    ''' Corre la acción y cierra cada ventana modal (MsgBox) que abra; devuelve sus títulos.
    ''' </summary>
    Friend Function ConMensajes(accion As Action, Optional respuesta As DialogResult = DialogResult.OK) As List(Of String)
        Dim titulos As New List(Of String)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList()
                                   titulos.Add(f.Text)
                                   f.DialogResult = respuesta
                               Next
                           End Sub
        t.Start()
        Try
            accion()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return titulos
    End Function

End Module
