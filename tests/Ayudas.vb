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

    ''' <summary>
    ''' Copia el INI de data/ a una carpeta nueva, porque las corridas escriben en él, y deja ahí
    ''' sArchivoIni y gsPathApp. El CSD sigue en data/csd.
    ''' </summary>
    Friend Function PrepararIni(sNombre As String) As String
        Dim sDir = CarpetaTemp()
        File.Copy("data/" & sNombre, sDir & sNombre)
        ACE_CFDI.modACE_Comun.pfwIni_Guardar(sDir & sNombre, "Certificado", "Ruta", Path.GetFullPath("data/csd"))
        ACE_CFDI.modCFD.sArchivoIni = sDir & sNombre
        ACE_CFDI.modCFD.gsPathApp = sDir
        Return sDir & sNombre
    End Function

    ''' <summary>
    ''' Llama una función Private de modCFD; args queda con los valores ByRef que devuelve.
    ''' </summary>
    Friend Function Privada(sNombre As String, args() As Object) As Object
        Return GetType(ACE_CFDI.modCFD).GetMethod(sNombre, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, args)
    End Function

    ''' <summary>
    ''' Nodos de la ruta XPath bajo el elemento; el prefijo c es el namespace del elemento.
    ''' </summary>
    Friend Function Nodos(el As Xml.XmlElement, sRuta As String) As List(Of Xml.XmlElement)
        Dim ns As New Xml.XmlNamespaceManager(el.OwnerDocument.NameTable)
        ns.AddNamespace("c", el.NamespaceURI)
        Return el.SelectNodes(sRuta, ns).Cast(Of Xml.XmlElement).ToList()
    End Function

    ''' <summary>
    ''' True si el Sello del comprobante verifica con el certificado de prueba sobre la cadena original.
    ''' </summary>
    Friend Function SelloValido(raiz As Xml.XmlElement, sCadena As String) As Boolean
        Dim cer As New Security.Cryptography.X509Certificates.X509Certificate2("data/csd/csd.cer")
        Assert.Equal(Convert.ToBase64String(cer.RawData), raiz.GetAttribute("Certificado"))
        Return Security.Cryptography.X509Certificates.RSACertificateExtensions.GetRSAPublicKey(cer).VerifyData(
            Text.Encoding.UTF8.GetBytes(sCadena), Convert.FromBase64String(raiz.GetAttribute("Sello")),
            Security.Cryptography.HashAlgorithmName.SHA256, Security.Cryptography.RSASignaturePadding.Pkcs1)
    End Function

End Module
