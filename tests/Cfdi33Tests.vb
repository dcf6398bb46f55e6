' Runs the 3.3 invoice generation over a copied INI, both from Main and from the pfrCFDIv33w and
' pfrCFDIv33c entry points. It checks the XML saved in gsPathApp, its seal and its stamp.
' PrepararIni gives each test its own INI copy and points sArchivoIni and gsPathApp at that
' folder. Outputs and the keys a run writes back (ACE Avance, Estado and Advertencias, and the
' TimbreFiscal UUID) therefore never mix between tests. The failing cases check the message and
' that no XML file is left behind.
Imports System.Xml
Imports ACE_CFDI.modACE_Comun
Imports ACE_CFDI.modCFD

' Factura 3.3 y el arranque del programa, sobre examples/factura33.ini: dos conceptos con impuestos y
' pedimento, dos CFDI relacionados, instituciones educativas y por cuenta de terceros.
Public Class Cfdi33Tests

    ''' <summary>
    ''' ns is returned ByRef so that a test can add the prefixes of its own complements before
    ''' querying.
    ''' </summary>
    Private Shared Function Leer(sArchivo As String, ByRef ns As XmlNamespaceManager) As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(sArchivo)
        ns = New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
        ns.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital")
        Return doc
    End Function

    <Theory>
    <InlineData("1")>
    <InlineData("2")>
    Public Sub FacturaDesdeElArranque(sPrograma As String)
        ' Programs 1 and 2 must both produce the same sealed and stamped invoice.
        Dim sIni = PrepararIni("factura33.ini")
        pfwIni_Guardar(sIni, "ACE", "programa", sPrograma)
        ' Main takes the INI path as its only argument and returns 0 on success.
        Assert.Equal(0, Main({sIni}))
        ' PrepararIni already set this path, so this checks that Main leaves the global pointing
        ' at the same INI.
        Assert.Equal(sIni, sArchivoIni)
        Dim ns As XmlNamespaceManager = Nothing
        Dim doc = Leer(gsPathApp & "F33-200.xml", ns)
        Dim raiz = doc.DocumentElement
        Assert.Equal("3.3", raiz.GetAttribute("Version"))
        ' The cadena original is rebuilt from the saved file with the same XSLT and verified
        ' against data/csd/csd.cer. The attributes that were saved must therefore be the ones that
        ' were sealed.
        Assert.True(SelloValido(raiz, ACE_Util.CFDI_Sellado.CadenaDe(doc)))
        Assert.Equal(2, doc.SelectNodes("//cfdi:CfdiRelacionado", ns).Count)
        Assert.Equal({"21  47  3807  8003832", "21  70  3807  6003832"},
                     doc.SelectNodes("//cfdi:InformacionAduanera/@NumeroPedimento", ns).Cast(Of XmlNode).Select(Function(n) n.Value))
        Assert.Equal({"instEducativas", "PorCuentadeTerceros"},
                     doc.SelectNodes("//cfdi:ComplementoConcepto/*", ns).Cast(Of XmlNode).Select(Function(n) n.LocalName))
        Dim tfd = CType(doc.SelectSingleNode("/cfdi:Comprobante/cfdi:Complemento/tfd:TimbreFiscalDigital", ns), XmlElement)
        ' The stamp repeats the comprobante's Sello as SelloCFD.
        Assert.Equal(raiz.GetAttribute("Sello"), tfd.GetAttribute("SelloCFD"))
        ' The UUID in the XML must match the one written back to the INI.
        Assert.Equal(tfd.GetAttribute("UUID"), pfwIni_Leer(sIni, "TimbreFiscal", "UUID"))
        ' Avance keeps the last step reached, here the saving of the stamp data.
        Assert.Equal("Guardando datos del Timbrado", pfwIni_Leer(sIni, "ACE", "Avance"))
        Assert.Equal("", pfwIni_Leer(sIni, "ACE", "Advertencias"))
    End Sub

    <Fact>
    Public Sub ReciboDePagoEImpuestosLocales()
        Dim sIni = PrepararIni("factura33.ini")
        ' Each entry is section|key|value, split at the pipes below and written into the copy.
        ' Together they make a payment receipt with one related document plus one local retention.
        For Each sDato In {"ACE|TipoDoc|PA", "CFDI_Pago|CFDI_Pago|1", "CFDI_Pago|Version|1.0", "CFDI_Pago|FechaPago|2026-12-17T12:00:00",
                           "CFDI_Pago|FormaDePagoP|03", "CFDI_Pago|MonedaP|MXN", "CFDI_Pago|Monto|1533.33", "CFDI_Pago|TipoCadPago|01",
                           "CFDI_Pago_00|IdDocumento|5FB2822E-396D-4725-8521-CDC4BDD20CCF", "CFDI_Pago_00|MonedaDR|MXN",
                           "CFDI_Pago_00|MetodoDePagoDR|PPD", "CFDI_Pago_00|NumParcialidad|1", "CFDI_Pago_00|ImpSaldoAnt|1533.33",
                           "CFDI_Pago_00|ImpPagado|1533.33", "CFDI_Pago_00|ImpSaldoInsoluto|0",
                           "IMP_LOCALES|Retenciones|1", "IMP_LOCALES|TotaldeRetenciones|30.00", "IMP_LOCALES|ImpLoc1|ISH",
                           "IMP_LOCALES|Tasa1|3.00", "IMP_LOCALES|Importe1|30.00"}
            Dim s = sDato.Split("|"c)
            pfwIni_Guardar(sIni, s(0), s(1), s(2))
        Next
        Dim sError As String = ""
        ' True means success here, and sError serves as the failure message of the assertion.
        Assert.True(pfrCFDIv33w(sError, True), sError)
        Dim ns As XmlNamespaceManager = Nothing
        Dim doc = Leer(gsPathApp & "F33-200.xml", ns)
        ' Leer registers only cfdi and tfd, so the complement prefixes are added here.
        ns.AddNamespace("pago10", "http://www.sat.gob.mx/Pagos")
        ns.AddNamespace("implocal", "http://www.sat.gob.mx/implocal")
        Assert.Equal("01", doc.SelectSingleNode("/cfdi:Comprobante/cfdi:Complemento/pago10:Pagos/pago10:Pago/@TipoCadPago", ns).Value)
        Dim docto = CType(doc.SelectSingleNode("/cfdi:Comprobante/cfdi:Complemento/pago10:Pagos/pago10:Pago/pago10:DoctoRelacionado", ns), XmlElement)
        Assert.Equal("1533.33", docto.GetAttribute("ImpPagado"))
        Assert.Equal("0", docto.GetAttribute("ImpSaldoInsoluto"))
        Dim ret = CType(doc.SelectSingleNode("/cfdi:Comprobante/cfdi:Complemento/implocal:ImpuestosLocales/implocal:RetencionesLocales", ns), XmlElement)
        Assert.Equal("ISH", ret.GetAttribute("ImpLocRetenido"))
        ' The complements are part of the sealed document, and the seal must still verify.
        Assert.True(SelloValido(doc.DocumentElement, ACE_Util.CFDI_Sellado.CadenaDe(doc)))
        pfwIni_Guardar(sIni, "IMP_LOCALES", "Retenciones", "0")
    End Sub

    <Fact>
    Public Sub ProgramaSinLicenciaODesconocido()
        Dim sIni = PrepararIni("factura33.ini")
        Dim sError As String = ""
        ' Program 3 yields the unregistered message, while 9 yields the unknown-program message.
        pfwIni_Guardar(sIni, "ACE", "programa", "3")
        Assert.False(pfrCFDIv33w(sError, True))
        Assert.Equal("No se ha registrado aún el timbrado de su aplicación", sError)
        pfwIni_Guardar(sIni, "ACE", "programa", "9")
        ' Each call overwrites sError, so each check sees only the message of its own call.
        Assert.False(pfrCFDIv33w(sError, True))
        Assert.Equal("No se puede localizar el programa seleccionado", sError)
        ' The c entry point rejects the unknown program with the same message.
        Assert.False(pfrCFDIv33c(sError, True))
        Assert.Equal("No se puede localizar el programa seleccionado", sError)
        ' None of the failed calls may leave the output file.
        Assert.False(File.Exists(gsPathApp & "F33-200.xml"))
    End Sub

    <Fact>
    Public Sub DonatariasPrendeSuBandera()
        PrepararIni("factura33.ini")
        pfwIni_Guardar(sArchivoIni, "Complementos", "Compl_Donat", "Compl_Donat||1.1||123||2024-01-15||Leyenda")
        Dim oCom As ACE_CFDI33.ACE_CFDIv33.Complementos
        ' Arguments in the order the private routine takes them, with oCom starting at zero.
        ' Invoke copies ByRef results back into args, which is read afterwards: index 2 holds the
        ' flags, 3 the complement nodes and 6 the error text.
        Dim args() As Object = {New ACE_CFDI33.Comprobante, New ACE_Util.Certificado, oCom, New List(Of XmlElement), "", New frmUTC_Proceso, ""}
        Assert.True(CBool(Privada("pfrCFDIv33_Comprobante", args)), CStr(args(6)))
        Assert.Equal("donat:Donatarias", CType(args(3), List(Of XmlElement)).Single().Name)
        ' Masking with both flags must leave only Donatarias. The donation complement sets its own
        ' flag and not the local taxes one.
        Assert.Equal(ACE_CFDI33.ACE_CFDIv33.Complementos.Donatarias, CType(args(2), ACE_CFDI33.ACE_CFDIv33.Complementos) And
                     (ACE_CFDI33.ACE_CFDIv33.Complementos.Donatarias Or ACE_CFDI33.ACE_CFDIv33.Complementos.ImpuestosLocales))
    End Sub

    <Theory>
    <InlineData("I")>
    <InlineData("R")>
    Public Sub FacturaYRetencionPasadaLaFechaLimite(sTipo As String)
        Dim sIni = PrepararIni("factura40.ini")
        pfwIni_Guardar(sIni, "Comprobante", "TipoDeComprobante", sTipo)
        Dim sSalida As New StringWriter
        ' Main reports through the console, so its output is captured in a StringWriter.
        Console.SetOut(sSalida)
        Try
            Assert.Equal(1, Main({sIni}))
        Finally
            ' Even on failure, a new auto-flushing writer on the real standard output replaces the
            ' StringWriter, so later output does not go into this buffer.
            Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        End Try
        ' Main returns 1 and prints this single line.
        Assert.Equal("No se generó el CFDI: No se puede localizar la autorización del programa seleccionado", sSalida.ToString().Trim())
        Assert.False(File.Exists(gsPathApp & "F-100.xml"))
        ' An empty Avance shows that the run stopped before its first recorded step.
        Assert.Equal("", pfwIni_Leer(sIni, "ACE", "Avance"))
    End Sub

    <Fact>
    Public Sub SinCertificadoOConLaLlaveMal()
        Dim sIni = PrepararIni("factura33.ini")
        Dim sError As String = ""
        ' A certificate file name that does not exist in data/csd.
        pfwIni_Guardar(sIni, "Certificado", "Certificado", "falta.cer")
        Assert.False(pfrCFDIv33w(sError, True))
        Assert.StartsWith("No se puede localizar el archivo del CSD", sError)

        pfwIni_Guardar(sIni, "Certificado", "Certificado", "csd.cer")
        ' With the certificate restored, a wrong password makes the key decryption fail. CreaXML
        ' then appends ": " and the exception message to its warning, hence StartsWith.
        pfwIni_Guardar(sIni, "Certificado", "Password", "[otra]")
        Assert.False(pfrCFDIv33w(sError, True))
        ' The warning is read from the INI copy rather than from sError.
        Assert.StartsWith("Error al sellar el comprobante con la llave del CSD", pfwIni_Leer(sIni, "ACE", "Advertencias"))
        ' Estado keeps the step reached before sealing failed.
        Assert.Equal("Cargando datos del acumulado de los Complementos del CFDI", pfwIni_Leer(sIni, "ACE", "Estado"))
        Assert.False(File.Exists(gsPathApp & "F33-200.xml"))
    End Sub

End Class
