' Renders PDFs through SELBEVIO.modPDF.pfPDF_Imprimir after PrepararIni loads "pdf.ini", extracts
' their text with the external pdftotext tool and checks for expected phrases. Texto flattens the
' text so that phrases spread over lines or columns can be matched as one string. The amortization
' test passes the array built by Amortizacion, and the complement tests first write a JSON value
' into the "Complementos" section of the ini. The assertions treat a False return as success, and
' a True return as failure with the message left in sError. One test calls a private routine by
' reflection to check how a section moves to the next page.
Imports ACE_CFDI.modACE_Comun
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

' Las secciones del PDF de SELBEVIO (modPDF), leídas de vuelta con pdftotext.
Public Class PdfTests
    ''' <summary>
    ''' Receives the error text from each print call, and the assertions pass it as their failure
    ''' message so a failed print shows its cause.
    ''' </summary>
    Private sError As String = ""

    ''' <summary>
    ''' Writes the extracted text to standard output ("-"), then replaces every run of whitespace,
    ''' including page breaks, with one space.
    ''' </summary>
    Private Shared Function Texto(sPdf As String) As String
        Return Text.RegularExpressions.Regex.Replace(Correr("pdftotext", "-enc UTF-8 " & sPdf & " -"), "\s+", " ")
    End Function

    ''' <summary>
    ''' Arreglo del resumen de amortización: 1 concepto, 2 amortización, 3 y 4 deducciones, 10 la
    ''' amortización, 12 su IVA, 14 y 16 los importes de las deducciones, 40 cuántas son.
    ''' </summary>
    Private Shared Function Amortizacion(sIVA As String) As String()
        ' Has 41 entries so that index 40 exists, and every position not set below stays "0".
        Dim a = Enumerable.Repeat("0", 41).ToArray()
        a(1) = "Importe de la estimación" : a(2) = "Amortización de anticipo"
        a(3) = "Retención 5 al millar" : a(4) = "Fondo de garantía"
        ' Position 12 is the amortization IVA, and the test calls this with "0" and with "32" to
        ' compare the two layouts.
        a(10) = "200" : a(12) = sIVA : a(14) = "5.00" : a(16) = "50.00" : a(40) = "2"
        Return a
    End Function

    <Fact>
    Public Sub ResumenDeAmortizacion()
        PrepararIni("pdf.ini")
        Dim sPdf = ACE_CFDI.modCFD.gsPathApp & "amortizacion.pdf"
        Assert.False(SELBEVIO.modPDF.pfPDF_Imprimir(sPdf, Amortizacion("0"), sError), sError)
        Dim s = Texto(sPdf)
        Assert.Contains("ESCUELA KEMPER URGATE RFC: EKU9003173C9 18 de Diciembre de 2026", s)
        Assert.Contains("Página 1", s)
        ' Per the expected text, when the IVA is zero the amortization is subtracted inside the
        ' estimate block, above SubTotal.
        Assert.Contains("Importe de la estimación 1,200.00 Amortización de anticipo 200.00 SubTotal 1,000.00 16 % I.V.A. 192.00 IMPORTE TOTAL DE LA ESTIMACIÓN 1,160.00", s)
        ' TOTAL DEDUCCIONES 55.00 is 5.00 + 50.00, taken from positions 14 and 16.
        Assert.Contains("DEDUCCIONES Retención 5 al millar 5.00 Fondo de garantía 50.00 TOTAL DEDUCCIONES 55.00 IMPORTE LIQUIDO 1,080.00", s)
        Assert.DoesNotContain("IVA DE AMORTIZACION", s)

        ' With an amortization IVA of 32, the amortization moves into the deductions block with
        ' its IVA, and 200 + 32 gives TOTAL AMORTIZACION 232.00.
        Assert.False(SELBEVIO.modPDF.pfPDF_Imprimir(sPdf, Amortizacion("32"), sError), sError)
        s = Texto(sPdf)
        Assert.Contains("Importe de la estimación 1,000.00 16 % I.V.A. 160.00", s)
        Assert.Contains("DEDUCCIONES Amortización de anticipo 200.00 IVA DE AMORTIZACION 32.00 TOTAL AMORTIZACION 232.00", s)
    End Sub

    <Fact>
    Public Sub Dividendos()
        Dim sIni = PrepararIni("pdf.ini")
        ' CveTipDivOUtil 0 is expected as "01 - Proviene de CUFIN" and TipoSocDistrDiv 0 as
        ' "Sociedad Nacional". The six-decimal ISR amount must keep all six decimals, while 250.5
        ' is printed with two.
        pfwIni_Guardar(sIni, "Complementos", "Compl_Dividendos", "{""DividOUtil"":{""CveTipDivOUtil"":0,""MontISRAcredRetMexico"":1234.567891,""MontISRAcredRetExtranjero"":250.5,""TipoSocDistrDiv"":0}}")
        Dim sPdf = ACE_CFDI.modCFD.gsPathApp & "dividendos.pdf"
        ' No amortization array is passed, so the liquid amount line must be absent.
        Assert.False(SELBEVIO.modPDF.pfPDF_Imprimir(sPdf, Nothing, sError), sError)
        Dim s = Texto(sPdf)
        Assert.Contains("Datos del Complemento Dividendos Versión 1.00", s)
        Assert.Contains("01 - Proviene de CUFIN", s)
        Assert.Contains("1,234.567891", s)
        Assert.Contains("250.50", s)
        Assert.Contains("Sociedad Nacional", s)
        Assert.DoesNotContain("IMPORTE LIQUIDO", s)
    End Sub

    ''' <summary>
    ''' Each case gives the JSON and then, through the ParamArray, the phrases it must produce:
    ''' EsBenefEfectDelCobro 0 is expected with "Si" and the non-beneficiary block, and 1 with "No"
    ''' and the representative block.
    ''' </summary>
    <Theory>
    <InlineData("{""EsBenefEfectDelCobro"":0,""NoBeneficiario"":{""PaisDeResidParaEfecFisc"":""US"",""ConceptoPago"":1,""DescripcionConcepto"":""Regalías""}}",
                "la misma persona que retiene Si", "Clave del país de residencia", "2 - Otras personas físicas", "Regalías")>
    <InlineData("{""EsBenefEfectDelCobro"":1,""Beneficiario"":{""RFC"":""AAA010101AAA"",""CURP"":""PELJ800101HDFRPN01"",""NomDenRazSocB"":""Representante SA"",""ConceptoPago"":2,""DescripcionConcepto"":""Servicios""}}",
                "la misma persona que retiene No", "Información del representante para efectos fiscales en México", "3 - Persona moral", "Representante SA")>
    Public Sub PagosAExtranjeros(sJson As String, ParamArray sTextos() As String)
        Dim sIni = PrepararIni("pdf.ini")
        pfwIni_Guardar(sIni, "Complementos", "Compl_PagoExtranjero", sJson)
        Dim sPdf = ACE_CFDI.modCFD.gsPathApp & "pagos.pdf"
        Assert.False(SELBEVIO.modPDF.pfPDF_Imprimir(sPdf, Nothing, sError), sError)
        Dim s = Texto(sPdf)
        Assert.Contains("Datos del Complemento Pago a Extranjeros Versión 1.00", s)
        For Each sTexto In sTextos
            Assert.Contains(sTexto, s)
        Next
    End Sub

    <Fact>
    Public Sub SeccionAlFinalDeLaPaginaPasaALaSiguiente()
        Dim sIni = PrepararIni("pdf.ini")
        pfwIni_Guardar(sIni, "Complementos", "Compl_Dividendos", "{""DividOUtil"":{""CveTipDivOUtil"":1,""MontISRAcredRetMexico"":10,""MontISRAcredRetExtranjero"":0,""TipoSocDistrDiv"":1}}")
        ' Fonts must resolve before XGraphics draws text, and the resolver setting is
        ' process-wide, so it is installed only if no earlier test has set one.
        If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FontResolver = New FuentesLiberation
        ' Sets the private page counter to 1, so the page that the routine adds must be numbered
        ' "Página 2".
        GetType(SELBEVIO.modPDF).GetField("iPagina", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, 1)
        Dim doc As New PdfDocument
        Dim pagina = doc.AddPage()
        ' The vertical position starts at 95% of the page height, which leaves too little room for
        ' the section and forces a new page.
        Dim args() As Object = {doc, pagina, XGraphics.FromPdfPage(pagina), Nothing, pagina.Height.Point * 0.95, 30.0, pagina.Width.Point - 60,
                                9L, New Date(2026, 12, 18), "", XBrushes.LightGray, 0L, sError}
        ' The arguments stay in an array because reflection copies any ByRef results back into it,
        ' so args(2) afterwards holds whatever graphics object the routine ended with.
        GetType(SELBEVIO.modPDF).GetMethod("pfPDF_Compl_Dividendos", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, args)
        CType(args(2), XGraphics).Dispose()
        Dim sPdf = ACE_CFDI.modCFD.gsPathApp & "paginas.pdf"
        doc.Save(sPdf)
        Assert.Equal(2, doc.PageCount)
        ' pdftotext separates pages with a form feed (character 12), so splitting on it gives one
        ' string per page.
        Dim sPaginas = Correr("pdftotext", "-enc UTF-8 " & sPdf & " -").Split(ChrW(12))
        Assert.DoesNotContain("Dividendos", sPaginas(0))
        Assert.Contains("Página 2", sPaginas(1))
        ' Whitespace is collapsed only for this phrase, because it may be broken across lines on
        ' the page.
        Assert.Contains("02 - No proviene de CUFIN", Text.RegularExpressions.Regex.Replace(sPaginas(1), "\s+", " "))
        Assert.Contains("Sociedad Extranjera", sPaginas(1))
    End Sub

    <Fact>
    Public Sub JsonInvalidoOVacio()
        Dim sIni = PrepararIni("pdf.ini")
        Dim sPdf = ACE_CFDI.modCFD.gsPathApp & "error.pdf"
        ' A truncated JSON value must make printing fail with a message naming the Dividendos
        ' complement.
        pfwIni_Guardar(sIni, "Complementos", "Compl_Dividendos", "{DividOUtil:")
        Assert.True(SELBEVIO.modPDF.pfPDF_Imprimir(sPdf, Nothing, sError))
        Assert.StartsWith("Error al exportar los datos del Complemento Dividendos", sError)
        pfwIni_Guardar(sIni, "Complementos", "Compl_Dividendos", Nothing)
        ' An empty JSON value for the foreign-payments complement is also expected to fail.
        pfwIni_Guardar(sIni, "Complementos", "Compl_PagoExtranjero", "")
        Assert.True(SELBEVIO.modPDF.pfPDF_Imprimir(sPdf, Nothing, sError))
        Assert.StartsWith("Error al exportar los datos del Complemento Pago a Extranjeros", sError)
        ' After the failures, no PDF file may be left at the target path.
        Assert.False(File.Exists(sPdf))
    End Sub

End Class
