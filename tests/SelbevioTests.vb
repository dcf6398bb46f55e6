' Tests SELBEVIO.modACE_Comun helpers against local services: the FTP helpers against a Python FTP
' server, the support mail against ServidorSmtp, and the file opener against a shell script placed
' first on PATH. ServidorFtp is an xUnit class fixture, so one server and one random file serve
' every FTP test in the class. ConMensajes runs the call, hands each form it sees to an optional
' callback and returns the titles it collected. The tests then check files, the global gsTexto and
' the open forms. The last two tests feed XML to pfXML_DarFormato and check the rewritten file and
' its backups.
Imports SELBEVIO.modACE_Comun

''' <summary>
''' Servidor FTP de Debian (pyftpdlib) en 127.0.0.1 con un archivo de 512 KB hecho por la prueba.
''' </summary>
Public Class ServidorFtp
    Implements IDisposable
    ''' <summary>
    ''' Built from the port number that the server script prints as its first line of standard
    ''' output.
    ''' </summary>
    Public ReadOnly Url As String
    Public ReadOnly Contenido As Byte()
    Private ReadOnly p As Process

    Public Sub New()
        Dim sDir = CarpetaTemp()
        ' VB array bounds give the last index, so this holds 512 × 1024 = 524,288 bytes.
        Contenido = New Byte(512 * 1024 - 1) {}
        ' The fixed seed makes the file contents the same on every run.
        Dim rnd As New Random(7)
        rnd.NextBytes(Contenido)
        File.WriteAllBytes(sDir & "cfdi.bin", Contenido)
        ' Standard output is redirected so the port can be read, and the user "usuario" with
        ' password "clave" is what every FTP test logs in with.
        p = Process.Start(New ProcessStartInfo("/usr/bin/python3", "data/servidor_ftp.py " & sDir & " usuario clave") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine blocks until the server has printed its port, so no test starts before it is
        ' listening.
        Url = "ftp://127.0.0.1:" & p.StandardOutput.ReadLine() & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes the fixture after the last test in the class, which ends the server
        ' process.
        p.Kill()
    End Sub
End Class

' SELBEVIO: FTP, correo de soporte, abrir archivos y la página, reparar el XML del CFDI.
Public Class SelbevioTests
    Implements IClassFixture(Of ServidorFtp)
    Private ReadOnly ftp As ServidorFtp

    ''' <summary>
    ''' xUnit injects the shared fixture instance here.
    ''' </summary>
    Public Sub New(servidor As ServidorFtp)
        ftp = servidor
    End Sub

    <Fact>
    Public Sub FtpDescargaConProgresoYLista()
        Dim sLocal = CarpetaTemp() & "bajado.bin"
        ' The size query must report the full 524,288 bytes, and it reports -1 for a file that is
        ' not there.
        Assert.Equal(ftp.Contenido.Length, pfw_FTP_ArchivoTamanyo(ftp.Url & "cfdi.bin", sLocal, "usuario", "clave"))
        Dim avances As New List(Of Integer)
        Dim boRet As Boolean
        ' Each time a progress form is seen, the callback records its bar value, so different
        ' values show that the bar moved during the download.
        ConMensajes(Sub() boRet = pfw_FTP_Descarga(ftp.Url & "cfdi.bin", sLocal, "usuario", "clave"),
                    Sub(f) If TypeOf f Is frmUTC_Proceso Then avances.Add(CType(f, frmUTC_Proceso).Progreso1.Value))
        Assert.False(boRet)
        Assert.Equal(ftp.Contenido, File.ReadAllBytes(sLocal))
        Assert.Equal("Progreso||Descargar", gsTexto)
        Assert.NotEmpty(avances)
        Assert.True(avances.Max() > avances.Min())
        Assert.Contains("cfdi.bin", pfw_FTP_Listado(ftp.Url, "usuario", "clave"))
    End Sub

    <Fact>
    Public Sub FtpCanceladoOFaltanteNoDescarga()
        Dim sLocal = CarpetaTemp() & "bajado.bin"
        Dim boRet As Boolean
        ' Clicking Cancel on the progress form makes the download return True after one titled
        ' message, and it leaves a partial file shorter than the original.
        Dim titulos = ConMensajes(Sub() boRet = pfw_FTP_Descarga(ftp.Url & "cfdi.bin", sLocal, "usuario", "clave"),
                                  Sub(f) If TypeOf f Is frmUTC_Proceso Then CType(f, frmUTC_Proceso).btCancelar.PerformClick())
        Assert.True(boRet)
        Assert.Equal({"Descarga de archivos"}, titulos)
        Assert.Equal("Progreso||Cancelar", gsTexto)
        Assert.True(New FileInfo(sLocal).Length < ftp.Contenido.Length)

        Assert.Equal(-1, pfw_FTP_ArchivoTamanyo(ftp.Url & "falta.bin", sLocal, "usuario", "clave"))
        ' For a missing remote file, the download fails and the partial file from the cancelled
        ' run is gone afterwards.
        Assert.True(pfw_FTP_Descarga(ftp.Url & "falta.bin", sLocal, "usuario", "clave"))
        Assert.False(File.Exists(sLocal))
        ' A listing with a wrong password is expected to return an empty string rather than fail.
        Assert.Equal("", pfw_FTP_Listado(ftp.Url & "falta/", "usuario", "mala"))
    End Sub

    <Fact>
    Public Sub CorreoDeSoporteLlegaConAdjuntos()
        Dim srv As New ServidorSmtp()
        ' The mail server and port are read from the SELBEVIO/Correo settings, which the Finally
        ' block deletes again.
        SaveSetting("SELBEVIO", "Correo", "Servidor", "127.0.0.1")
        SaveSetting("SELBEVIO", "Correo", "Puerto", CStr(srv.Puerto))
        Dim sDir = CarpetaTemp()
        File.WriteAllText(sDir & "uno.txt", "primero")
        File.WriteAllText(sDir & "dos.xml", "<a/>")
        ' The test certificate is self-signed, so validation accepts a certificate only when its
        ' hash matches the one the test server loaded.
        Net.ServicePointManager.ServerCertificateValidationCallback = Function(o, c, ch, e) c.GetCertHashString() = srv.Certificado.Thumbprint
        Try
            ' Turns on the progress window, whose label and bar value the SMTP server records when
            ' it receives MAIL FROM.
            boMostrarProceso = True
            ' Attachment paths are joined with "||", including a trailing separator.
            Dim titulos = ConMensajes(Sub() pfw_CorreoACE("Asunto de prueba", "Cuerpo del mensaje", False, sDir & "uno.txt||" & sDir & "dos.xml||"))
            Assert.Empty(titulos)
        Finally
            ' The callback and the flag are global, so they are reset even if sending throws, to
            ' keep other tests unaffected.
            Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
            boMostrarProceso = False
            DeleteSetting("SELBEVIO", "Correo")
        End Try
        Assert.Contains("Subject: Asunto de prueba", srv.Mensaje)
        Assert.Contains("Cuerpo del mensaje", srv.Mensaje)
        Assert.Contains("uno.txt", srv.Mensaje)
        Assert.Contains("dos.xml", srv.Mensaje)
        Assert.Equal("Enviando correo electrónico a: soporte@despachofiscal.example|40", srv.EstadoAlEnviar)
        Assert.Equal("Progreso||Descargar", gsTexto)
        ' The sending window must be closed once the call returns.
        Assert.Empty(Application.OpenForms.OfType(Of frmUTC_Proceso).Where(Function(f) f.Text.StartsWith("Enviando correo")))
    End Sub

    <Fact>
    Public Sub AbreArchivosYLaPaginaConElProgramaDelSistema()
        Dim sDir = CarpetaTemp()
        ' The script appends its arguments to abiertos.txt, and putting its folder first on PATH
        ' makes it the opener that gets found.
        File.WriteAllText(sDir & "xdg-open", "#!/bin/sh" & vbLf & "echo ""$@"" >> " & sDir & "abiertos.txt" & vbLf)
        Correr("chmod", "+x " & sDir & "xdg-open")
        Dim sPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", sDir & ":" & sPath)
        Try
            File.WriteAllText(sDir & "factura.xml", "<a/>")
            Assert.Equal(sDir & "xdg-open", pfw_Archivo_Exe(sDir & "factura.xml"))
            ' For a file that does not exist, the expected result is "\notepad.exe".
            Assert.Equal("\notepad.exe", pfw_Archivo_Exe(sDir & "no_existe.xml"))
            Assert.False(pfw_Archivo_Abrir(sDir & "factura.xml"))
            ' The opener runs in another process, so Esperar polls until the file appears.
            Assert.True(Esperar(Function() File.Exists(sDir & "abiertos.txt")))

            ' With True, the page file is written with the site link and then opened; with False,
            ' an existing file must be left as it is.
            pfw_Web_ACE(sDir, "", True)
            Assert.Contains("http://www.empresa.example", File.ReadAllText(sDir & "dalravia.html"))
            Assert.True(Esperar(Function() File.ReadAllText(sDir & "abiertos.txt").Contains("http://www.empresa.example")))
            File.WriteAllText(sDir & "dalravia.html", "propia")
            pfw_Web_ACE(sDir, "", False)
            Assert.Equal("propia", File.ReadAllText(sDir & "dalravia.html"))
        Finally
            ' PATH is restored in Finally, since the change affects the whole test process.
            Environment.SetEnvironmentVariable("PATH", sPath)
        End Try
        ' The XML file was opened first, so its path starts the log.
        Assert.StartsWith(sDir & "factura.xml", File.ReadAllText(sDir & "abiertos.txt"))
    End Sub

    ''' <summary>
    ''' Holds two Complemento elements, an accented word stored as UTF-8 bytes read as Latin-1
    ''' ("Ã³"), and CR/LF character references in two attributes.
    ''' </summary>
    Private Const CFDI_DOBLE As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
        "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" CondicionesDePago=""Pago en una sola exhibiciÃ³n&#xD;&#xA;contado"" Total=""116.00"">" & vbCrLf &
        "  <cfdi:Emisor Rfc=""AAA010101AAA"" Nombre=""Empresa&#xD;&#xA;SA"" />" & vbCrLf &
        "  <cfdi:Complemento><tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" UUID=""0A1B2C3D-0000-4000-8000-000000000001"" /></cfdi:Complemento>" & vbCrLf &
        "  <cfdi:Complemento><nomina:Nomina xmlns:nomina=""http://www.sat.gob.mx/nomina"" Version=""1.1"" /><implocal:ImpuestosLocales xmlns:implocal=""http://www.sat.gob.mx/implocal"" version=""1.0"" /></cfdi:Complemento>" & vbCrLf &
        "</cfdi:Comprobante>"

    <Fact>
    Public Sub XmlDelCfdiSeReparaYFormatea()
        Dim sDir = CarpetaTemp(), sResp = CarpetaTemp() & "respaldo"
        ' Points the CFDI backup location at sResp, where numbered copies are expected.
        pfaUbic("Ubic_Resp_CFDI", sResp, True)
        Dim sArch = sDir & "cfdi.xml"
        File.WriteAllText(sArch, CFDI_DOBLE)
        Assert.False(pfXML_DarFormato(sArch, False, False, True))

        Dim sXml = File.ReadAllText(sArch)
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8""?>", sXml)
        ' Only CondicionesDePago loses its CR/LF references and gets the accent repaired, while
        ' Nombre keeps its references.
        Assert.Contains("Pago en una sola exhibición", sXml)
        Assert.DoesNotContain("&#xD;&#xA;contado", sXml)
        Assert.Contains("Empresa&#xD;&#xA;SA", sXml)
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(sXml)
        Dim compl = doc.DocumentElement.ChildNodes.Cast(Of Xml.XmlNode).Where(Function(n) n.LocalName = "Complemento").ToList()
        ' The two complements are merged into one, with the stamp moved after the other two.
        Assert.Single(compl)
        Assert.Equal({"Nomina", "ImpuestosLocales", "TimbreFiscalDigital"}, compl(0).ChildNodes.Cast(Of Xml.XmlNode).Select(Function(n) n.LocalName))
        ' The first backup is the input with only the accent repaired, and a second backup must
        ' also exist.
        Assert.Equal(CFDI_DOBLE.Replace("Ã³", "ó"), File.ReadAllText(sResp & "/cfdi_00.xml"))
        Assert.True(File.Exists(sResp & "/cfdi_01.xml"))
    End Sub

    <Fact>
    Public Sub XmlConFormatoOMalFormado()
        Dim sDir = CarpetaTemp(), sResp = sDir & "respaldo"
        pfaUbic("Ubic_Resp_CFDI", sResp, True)
        Dim sArch = sDir & "uno.xml"
        File.WriteAllText(sArch, "<?xml version=""1.0"" encoding=""iso-8859-1""?><a><b>x</b></a>")
        Assert.False(pfXML_DarFormato(sArch, False, True, False))
        ' The iso-8859-1 declaration becomes utf-8, and each element is indented by two spaces,
        ' with lines joined by Environment.NewLine.
        Assert.Equal(String.Join(Environment.NewLine, "<?xml version=""1.0"" encoding=""utf-8""?>", "<a>", "  <b>x</b>", "</a>"), File.ReadAllText(sArch))

        File.WriteAllText(sArch, "<a><b>sin cerrar</a>")
        Dim boRet As Boolean
        ' Malformed XML must make the call return True after one titled message, leaving the file
        ' unchanged.
        Dim titulos = ConMensajes(Sub() boRet = pfXML_DarFormato(sArch, False, True, False))
        Assert.True(boRet)
        Assert.Equal({"Formato archivo XML"}, titulos)
        Assert.Equal("<a><b>sin cerrar</a>", File.ReadAllText(sArch))
    End Sub

End Class
