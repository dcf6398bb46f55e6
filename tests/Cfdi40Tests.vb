' Builds a CFDI 4.0 invoice and a retention 2.0 document end to end from a prepared INI, then
' checks the files written under gsPathApp. Factura and Retencion run the steps in the program's
' order. A private builder, reached by name through Privada, fills a shared argument array.
' CFDI_CreaXML or CFDI_CreaXML_Retenciones then writes the XML, and pfrCFDIv40_TimbreFiscal takes
' the stamp. Those helpers write sError, sCadena, sAdvertencias and timbre, and the assertions
' read them, so each test calls a helper before inspecting them. Nodos binds the cfdi, retenciones
' and tfd prefixes that every XPath query uses.
Imports System.Xml
Imports ACE_CFDI.modACE_Comun
Imports ACE_CFDI.modCFD
Imports ACE_Util

' Factura 4.0 y retención 2.0. pfrCFDIv33c rechaza toda FechaT desde el 16 de enero de 2026, así
' que estas pruebas empiezan detrás de esa revisión: llaman, en su orden, lo que corre después.
Public Class Cfdi40Tests
    ''' <summary>
    ''' Schema-location pair for the 4.0 namespace. It goes to the builder as args(4) and must open
    ''' the document's xsi:schemaLocation, with complement pairs appended after it.
    ''' </summary>
    Private Const XSI40 As String = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
    Private sError As String = ""
    Private sCadena As String = ""
    Private sAdvertencias As String = ""
    ''' <summary>
    ''' Filled by CFDI_CreaXML and CFDI_CreaXML_Retenciones. xUnit creates a new class instance per
    ''' test, so each test starts with a fresh instance.
    ''' </summary>
    Private ReadOnly timbre As New ACE_CFDI40.TimbreFiscalDigital

    ''' <summary>
    ''' pfrCFDIv40_Comprobante, CFDI_CreaXML y pfrCFDIv40_TimbreFiscal sobre el INI.
    ''' </summary>
    Private Function Factura(boTimbrado As Boolean) As Boolean
        ' Left unassigned, so the builder starts from the enum's default value; it travels as
        ' args(2).
        Dim oCom As ACE_CFDI33.ACE_CFDIv33.Complementos
        ' Slot order matters to both the builder and CreaXML: 0 comprobante of type "I", 1
        ' certificate, 2 complement flags, 3 complement elements, 4 schema location, 5 progress
        ' form, 6 an integer, 7 error text. Whatever the builder leaves in these slots is what
        ' CreaXML receives.
        Dim args() As Object = {New ACE_CFDI40.Comprobante With {.TipoDeComprobante = "I"}, New Certificado, oCom, New List(Of XmlElement), XSI40, New frmUTC_Proceso, 0, ""}
        Dim boRet = CBool(Privada("pfrCFDIv40_Comprobante", args))
        ' Copied before the result check, so a failing builder's message reaches the assertion
        ' text and the missing-key test.
        sError = CStr(args(7))
        If Not boRet Then Return False
        ' Returns the original chain in sCadena and notes in sAdvertencias, and the tests then
        ' load F-100.xml from gsPathApp. boTimbrado decides whether a stamp is requested.
        If Not ACE_CFDI40.ACE_CFDIv40.CFDI_CreaXML(args(0), args(1), sNomArchivo, "-", boTimbrado, args(3), args(2), gsPathApp, args(4), False, sArchivoIni,
                                                   CInt(args(6)), "", False, True, New CFDI_Configuracion With {.Xlst = ManejoXslt.Local}, args(5), timbre, sCadena, sAdvertencias) Then Return False
        ' When boTimbrado is False the function succeeds here without calling the stamping step,
        ' which the unstamped test relies on when it expects an empty UUID in the INI.
        Return Not boTimbrado OrElse CBool(Privada("pfrCFDIv40_TimbreFiscal", {args(0), timbre, sError}))
    End Function

    Private Shared Function Xml(sArchivo As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(sArchivo)
        Return doc
    End Function

    ''' <summary>
    ''' Queries must use these three prefixes, whatever prefixes the file itself uses. Cast(Of
    ''' XmlElement) throws if a query selects attributes or text instead of elements.
    ''' </summary>
    Private Shared Function Nodos(doc As XmlDocument, sRuta As String) As List(Of XmlElement)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/4")
        ns.AddNamespace("retenciones", "http://www.sat.gob.mx/esquemas/retencionpago/2")
        ns.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital")
        Return doc.SelectNodes(sRuta, ns).Cast(Of XmlElement).ToList()
    End Function

    <Fact>
    Public Sub FacturaSeArmaSellaYTimbra()
        ' PrepararIni returns the INI path, used later to read back what stamping stored.
        Dim sIni = PrepararIni("factura40.ini")
        Assert.True(Factura(True), sError & sAdvertencias)
        Dim doc = Xml(gsPathApp & "F-100.xml")
        Dim raiz = doc.DocumentElement
        Assert.Equal("4.0", raiz.GetAttribute("Version"))
        Assert.Equal("01", raiz.GetAttribute("Exportacion"))
        ' The leyendasFiscales pair must come directly after the base pair, showing the
        ' complement's schema was appended behind XSI40.
        Assert.StartsWith(XSI40 & " http://www.sat.gob.mx/leyendasFiscales ", raiz.GetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance"))
        ' Fixes the field order of the chain the seal is computed over. The totals are consistent:
        ' 1533.33 − 1500.00 + 206.67 leaves 240.00 of transferred tax.
        Assert.StartsWith("||4.0|F|100|2026-12-18T10:00:00|03|30001000000500003416|Contado|1500.00|MXN|1533.33|I|01|PUE|06000|", sCadena)
        Assert.True(SelloValido(raiz, sCadena))
        Assert.Equal("04", Nodos(doc, "/cfdi:Comprobante/cfdi:CfdiRelacionados")(0).GetAttribute("TipoRelacion"))
        Assert.Equal("65000", Nodos(doc, "//cfdi:Receptor")(0).GetAttribute("DomicilioFiscalReceptor"))
        Dim conceptos = Nodos(doc, "//cfdi:Concepto")
        Assert.Equal({"02", "02"}, conceptos.Select(Function(c) c.GetAttribute("ObjetoImp")))
        ' [1] picks the first Concepto of its parent, and its two withholdings must appear in this
        ' order.
        Assert.Equal({"100.00", "106.67"}, Nodos(doc, "//cfdi:Concepto[1]/cfdi:Impuestos/cfdi:Retenciones/cfdi:Retencion").Select(Function(r) r.GetAttribute("Importe")))
        Assert.Equal("80.00", Nodos(doc, "//cfdi:Concepto[2]/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado")(0).GetAttribute("Importe"))
        Assert.Equal("1500.00", Nodos(doc, "/cfdi:Comprobante/cfdi:Impuestos/cfdi:Traslados/cfdi:Traslado")(0).GetAttribute("Base"))
        ' The two withholdings of the first concept, 100.00 + 106.67, give this 206.67.
        Assert.Equal("206.67", Nodos(doc, "/cfdi:Comprobante/cfdi:Impuestos")(0).GetAttribute("TotalImpuestosRetenidos"))
        Dim compl = Nodos(doc, "/cfdi:Comprobante/cfdi:Complemento")(0)
        ' The leyendas complement must be the first child of Complemento, ahead of the stamp, and
        ' it uses a lowercase version attribute.
        Assert.Equal("1.0", CType(compl.FirstChild, XmlElement).GetAttribute("version"))
        Assert.Equal("Artículo 5-A", CType(compl.FirstChild.FirstChild, XmlElement).GetAttribute("disposicionFiscal"))
        Dim tfd = Nodos(doc, "//tfd:TimbreFiscalDigital")
        Assert.Single(tfd)
        ' The stamp copies the comprobante's seal, so it can only be taken after sealing.
        Assert.Equal(raiz.GetAttribute("Sello"), tfd(0).GetAttribute("SelloCFD"))
        Assert.Equal(timbre.UUID, tfd(0).GetAttribute("UUID"))
        ' Uppercase hex with a version-4 nibble, the random-UUID layout.
        Assert.Matches("^[0-9A-F]{8}-[0-9A-F]{4}-4[0-9A-F]{3}-[0-9A-F]{4}-[0-9A-F]{12}$", timbre.UUID)
        ' After stamping, the INI holds UUID and SelloSAT under TimbreFiscal and the certificate
        ' serial under Certificado.
        Assert.Equal(timbre.UUID, pfwIni_Leer(sIni, "TimbreFiscal", "UUID"))
        Assert.Equal(timbre.SelloSAT, pfwIni_Leer(sIni, "TimbreFiscal", "SelloSAT"))
        Assert.Equal("30001000000500003416", pfwIni_Leer(sIni, "Certificado", "Serie"))
    End Sub

    <Fact>
    Public Sub FacturaSinTimbrarOSinLlave()
        Dim sIni = PrepararIni("factura40.ini")
        Assert.True(Factura(False), sError & sAdvertencias)
        Dim doc = Xml(gsPathApp & "F-100.xml")
        ' The seal is present and verifies even when no stamp is requested.
        Assert.True(SelloValido(doc.DocumentElement, sCadena))
        Assert.Empty(Nodos(doc, "//tfd:TimbreFiscalDigital"))
        ' With no comprobante the stamping step returns False, the value Factura treats as
        ' failure, and the INI UUID stays empty.
        Assert.False(CBool(Privada("pfrCFDIv40_TimbreFiscal", {Nothing, timbre, sError})))
        Assert.Equal("", pfwIni_Leer(sIni, "TimbreFiscal", "UUID"))

        ' Pointing the key at a missing file makes the builder fail, and its message arrives
        ' through args(7).
        pfwIni_Guardar(sIni, "Certificado", "Llave", "no_existe.key")
        Assert.False(Factura(True))
        Assert.StartsWith("No se puede localizar el archivo de la llave del CSD", sError)
    End Sub

    ''' <summary>
    ''' pfrCFDIv40_Retenciones20, CFDI_CreaXML_Retenciones y pfrCFDIv40_TimbreFiscal sobre el INI.
    ''' </summary>
    Private Function Retencion() As Boolean
        ' Default value, passed as args(2) like oCom in Factura.
        Dim comp As ACE_Timbrado.Retenciones20.Timbrado.ComplementosRetenciones
        ' Same layout as Factura with one slot fewer: 0 retention document, 1 certificate, 2
        ' flags, 3 elements, 4 schema location starting empty, 5 progress form, 6 error text.
        Dim args() As Object = {New ACE_Timbrado.Retenciones20.Retenciones, New Certificado, comp, New List(Of XmlElement), "", New frmUTC_Proceso, ""}
        Dim boRet = CBool(Privada("pfrCFDIv40_Retenciones20", args))
        sError = CStr(args(6))
        If Not boRet Then Return False
        ' Retencion always passes True where Factura passes boTimbrado, so R-001.xml ends with a
        ' TimbreFiscalDigital complement.
        If Not ACE_CFDI40.ACE_CFDIv40.CFDI_CreaXML_Retenciones(args(0), args(1), sNomArchivo, "-", True, args(3), args(2), gsPathApp, args(4), True, sArchivoIni,
                                                               args(5), timbre, sCadena, sAdvertencias) Then Return False
        ' The stamp step gets an empty Comprobante together with the timbre filled above; the
        ' dividend test then expects that stamp's UUID in the INI.
        Return CBool(Privada("pfrCFDIv40_TimbreFiscal", {New ACE_CFDI40.Comprobante, timbre, sError}))
    End Function

    <Fact>
    Public Sub RetencionConDividendosYPagosAExtranjeros()
        Dim sIni = PrepararIni("retencion20.ini")
        Assert.True(Retencion(), sError & sAdvertencias)
        Dim doc = Xml(gsPathApp & "R-001.xml")
        Dim raiz = doc.DocumentElement
        Assert.Equal("2.0", raiz.GetAttribute("Version"))
        Assert.Equal("14", raiz.GetAttribute("CveRetenc"))
        Assert.Equal("R1", raiz.GetAttribute("FolioInt"))
        Assert.True(SelloValido(raiz, sCadena))
        Assert.Equal("601", Nodos(doc, "//retenciones:Emisor")(0).GetAttribute("RegimenFiscalE"))
        Assert.Equal("URE180429TM6", Nodos(doc, "//retenciones:Receptor/retenciones:Nacional")(0).GetAttribute("RfcR"))
        Dim totales = Nodos(doc, "//retenciones:Totales")(0)
        Assert.Equal("10000.00", totales.GetAttribute("MontoTotOperacion"))
        Assert.Equal("1000.00", totales.GetAttribute("MontoTotRet"))
        Assert.False(totales.HasAttribute("UtilidadBimestral"))
        Dim imp = Nodos(doc, "//retenciones:Totales/retenciones:ImpRetenidos")(0)
        Assert.Equal("001", imp.GetAttribute("ImpuestoRet"))
        Assert.Equal("01", imp.GetAttribute("TipoPagoRet"))
        Dim compl = Nodos(doc, "//retenciones:Complemento")(0).ChildNodes.Cast(Of XmlElement).ToList()
        ' Complement order is fixed: the INI-driven complements come first and the stamp last.
        Assert.Equal({"Dividendos", "Pagosaextranjeros", "TimbreFiscalDigital"}, compl.Select(Function(c) c.LocalName))
        Assert.Equal("01", CType(compl(0).FirstChild, XmlElement).GetAttribute("CveTipDivOUtil"))
        Assert.Equal("Sociedad Nacional", CType(compl(0).FirstChild, XmlElement).GetAttribute("TipoSocDistrDiv"))
        Assert.Equal("SI", compl(1).GetAttribute("EsBenefEfectDelCobro"))
        Assert.Equal("2", CType(compl(1).FirstChild, XmlElement).GetAttribute("ConceptoPago"))
        ' Contains rather than StartsWith, because the dividends pair follows the base pair
        ' somewhere in the list.
        Assert.Contains("http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos/dividendos.xsd", raiz.GetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance"))
        Assert.Equal(compl(2).GetAttribute("UUID"), pfwIni_Leer(sIni, "TimbreFiscal", "UUID"))
    End Sub

    <Fact>
    Public Sub RetencionConComplementoNoSoportado()
        Dim sIni = PrepararIni("retencion20.ini")
        ' Writing 64 to the Complementos key asks for a complement the 2.0 builder refuses; the
        ' builder fails and reports it through args(6).
        pfwIni_Guardar(sIni, "Complementos", "Complementos", "64")
        Assert.False(Retencion())
        Assert.Equal("Complemento no relacionado. Intereses", sError)
    End Sub

End Class
