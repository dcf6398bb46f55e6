Namespace SELBEVIO
Partial Module modACE_Comun

    ''' <summary>
    ''' Muestra la ventana de progreso en los procesos largos (envío de correo).
    ''' </summary>
    Public boMostrarProceso As Boolean

    ''' <summary>
    ''' Último ejercicio fiscal que lista el combo de ejercicios: el año en curso.
    ''' </summary>
    Public AP_EjercicioMax As Integer = Year(Now)

    ' Ventana que abren pfaProceso y cierra pfaProcesoCerrar
    Private frmAvance As frmUTC_Proceso

    ''' <summary>
    ''' Abre (boNueva) o actualiza la ventana de progreso con su título, el texto y el porcentaje.
    ''' </summary>
    Public Function pfaProceso(sTitulo As String, sTexto As String, dPorc As Double, boNueva As Boolean) As Boolean
        If boNueva Then pfaProcesoCerrar()
        If frmAvance Is Nothing OrElse frmAvance.IsDisposed Then
            frmAvance = New frmUTC_Proceso
            frmAvance.Show()
        End If
        frmAvance.Text = sTitulo
        Return pfw_Proceso(frmAvance, dPorc, sTexto)
    End Function

    Public Function pfaProceso(sTexto As String, dPorc As Double) As Boolean
        If frmAvance Is Nothing OrElse frmAvance.IsDisposed Then Return pfaProceso("", sTexto, dPorc, True)
        Return pfw_Proceso(frmAvance, dPorc, sTexto)
    End Function

    Public Sub pfaProcesoCerrar()
        If frmAvance IsNot Nothing Then frmAvance.Close()
        frmAvance = Nothing
    End Sub

    ''' <summary>
    ''' Carpeta recordada por clave: boGuardar False la lee en sPath, True la guarda.
    ''' Sin dato guardado devuelve la carpeta del programa. Siempre termina en "\".
    ''' </summary>
    Public Sub pfaUbic(sClave As String, ByRef sPath As String, boGuardar As Boolean)
        If boGuardar Then
            SaveSetting("SELBEVIO", "Ubicaciones", sClave, sPath)
        Else
            sPath = GetSetting("SELBEVIO", "Ubicaciones", sClave, My.Application.Info.DirectoryPath)
        End If
        If Right(sPath, 1) <> "\" Then sPath &= "\"
    End Sub

End Module
End Namespace
