' Ayudas de las pruebas: carpetas temporales, archivos INI y cierre de los MsgBox.
Friend Module Ayudas

    Friend Function CarpetaTemp() As String
        Dim s = Path.Combine(Path.GetTempPath(), "app_pruebas_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(s)
        Return s & "/"
    End Function

    Friend Function IniTemp(ParamArray lineas() As String) As String
        Dim s = CarpetaTemp() & "prueba.ini"
        File.WriteAllLines(s, lineas)
        Return s
    End Function

    ''' <summary>
    ''' Corre la acción y cierra cada ventana modal (MsgBox) que abra; devuelve sus títulos.
    ''' alVer recibe en cada vuelta las demás ventanas abiertas.
    ''' </summary>
    Friend Function ConMensajes(accion As Action, Optional alVer As Action(Of Form) = Nothing) As List(Of String)
        Dim titulos As New List(Of String)
        Dim t As New Timer With {.Interval = 10}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form).ToList()
                                   If f.Modal Then
                                       titulos.Add(f.Text)
                                       f.DialogResult = DialogResult.OK
                                   ElseIf alVer IsNot Nothing Then
                                       alVer(f)
                                   End If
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

    ''' <summary>
    ''' Espera hasta 10 s a que se cumpla la condición.
    ''' </summary>
    Friend Function Esperar(condicion As Func(Of Boolean)) As Boolean
        For i = 1 To 200
            If condicion() Then Return True
            Threading.Thread.Sleep(50)
        Next
        Return condicion()
    End Function

    ''' <summary>
    ''' Corre un programa de la máquina y devuelve su salida.
    ''' </summary>
    Friend Function Correr(sExe As String, sArgs As String) As String
        Using p = Process.Start(New ProcessStartInfo(sExe, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim s = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return s
        End Using
    End Function

End Module
