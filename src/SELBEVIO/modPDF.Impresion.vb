Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace SELBEVIO
Partial Module modPDF

    ''' <summary>
    ''' Imprime en un PDF nuevo (sArchivoPDF) las secciones de sArchivoIni: el resumen de
    ''' amortización de anticipos cuando se da aDatAmotrA (con SubTotal, Total y FechaT de la sección
    ''' Comprobante), el complemento Dividendos cuando el INI trae Complementos/Compl_Dividendos y el
    ''' de Pagos a extranjeros cuando trae Complementos/Compl_PagoExtranjero. True si falla, con sError.
    ''' </summary>
    Public Function pfPDF_Imprimir(ByVal sArchivoPDF As String, ByVal aDatAmotrA() As String, ByRef sError As String) As Boolean
        Try
            sError = "Error al preparar el documento PDF"
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New FuentesLiberation
            Dim iLetra As Long = 9
            Dim font1 As New XFont("Arial", iLetra, XFontStyle.Regular)
            Dim fontb As New XFont("Arial", iLetra, XFontStyle.Bold)
            Dim brushFondo As XBrush = XBrushes.LightGray
            Dim fFact As Date = CVFechaT(pfwIni_Leer(sArchivoIni, "Comprobante", "FechaT", ""))
            Dim pdfDoc As New PdfDocument
            Dim pdfPagina As PdfPage = Nothing
            Dim gfx As XGraphics = Nothing
            Dim dUbicY As Double
            Dim dIniIzq As Double = 30
            iPagina = 0
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, Nothing, dUbicY, dIniIzq, 0, iLetra, fFact, "", 0, False, False, sError)
            Dim dAnchoMax As Double = pdfPagina.Width.Point - 2 * dIniIzq

            If aDatAmotrA IsNot Nothing Then
                pfPDF_FL_Desc(pdfDoc, pdfPagina, gfx, Nothing, dUbicY, dIniIzq, dAnchoMax, font1, fontb, brushFondo, iLetra, fFact,
                              CVDoble(pfwIni_Leer(sArchivoIni, "Comprobante", "SubTotal", "")),
                              CVDoble(pfwIni_Leer(sArchivoIni, "Comprobante", "Total", "")), "", aDatAmotrA, 0, sError)
            End If
            If pfwIni_Leer(sArchivoIni, "Complementos", "Compl_Dividendos", "-") <> "-" Then
                pfPDF_Compl_Dividendos(pdfDoc, pdfPagina, gfx, Nothing, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, "", brushFondo, 0, sError)
            End If
            If pfwIni_Leer(sArchivoIni, "Complementos", "Compl_PagoExtranjero", "-") <> "-" Then
                pfPDF_Compl_PagosAExtranjeros(pdfDoc, pdfPagina, gfx, Nothing, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, "", brushFondo, 0, sError)
            End If

            sError = "Error al guardar el documento PDF: " & sArchivoPDF
            gfx.Dispose()
            pdfDoc.Save(sArchivoPDF)
            Return False
        Catch ex As Exception
            sError &= vbNewLine & ex.Message
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Empieza una página: la agrega al documento, cambia la página y el gráfico que lleva quien
    ''' llama, la cuenta en iPagina e imprime el encabezado del emisor (nombre y RFC de la sección
    ''' Emisor del INI, la fecha y el número de página). dUbicY queda debajo del encabezado.
    ''' sManejoEM, iFormato, boReservado1 y boReservado2 no se usan aquí.
    ''' </summary>
    Private Sub pfPDF_Empresa(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics,
                              ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As DateTime,
                              ByVal sManejoEM As String, iFormato As Long, boReservado1 As Boolean, boReservado2 As Boolean, ByRef sError As String)
        If gfx IsNot Nothing Then gfx.Dispose()
        pdfPagina = pdfDoc.AddPage()
        gfx = XGraphics.FromPdfPage(pdfPagina)
        iPagina += 1
        Dim dAncho As Double = pdfPagina.Width.Point - 2 * dIniIzq
        Dim fontT As New XFont("Arial", iLetra + 3, XFontStyle.Bold)
        Dim fontN As New XFont("Arial", iLetra, XFontStyle.Regular)
        Dim dX As Double = dIniIzq
        dUbicY = pfPDF_Impresion(pfwIni_Leer(sArchivoIni, "Emisor", "Nombre", ""), dX, dIniIzq, dAncho, fontT.Height * 1.2, 0, 2,
                                 gfx, Nothing, fontT, XBrushes.Navy, XBrushes.White, False, False, 1, False, 1)
        dX = dIniIzq
        pfPDF_Impresion("RFC: " & pfwIni_Leer(sArchivoIni, "Emisor", "Rfc", ""), dX, dUbicY, dAncho / 2, fontN.Height * 1.2, 0, 2,
                        gfx, Nothing, fontN, XBrushes.Black, XBrushes.White, False, False, 1, False, 1)
        dUbicY = pfPDF_Impresion(pffFecha(fFact, "FSL") & "    Página " & iPagina, dX, dUbicY, dAncho / 2, fontN.Height * 1.2, 1, 2,
                                 gfx, Nothing, fontN, XBrushes.Black, XBrushes.White, False, False, 1, False, 1)
        gfx.DrawLine(XPens.Navy, dIniIzq, dUbicY + 2, dIniIzq + dAncho, dUbicY + 2)
        dUbicY += fontN.Height
    End Sub

    ''' <summary>
    ''' Imprime el texto (una línea por cada vbNewLine) en la caja que empieza en dX, dY, con dAlto por
    ''' línea, alineado con iAlinH e iAlinV (0 izquierda o arriba, 1 derecha o abajo, 2 al centro,
    ''' como el Alignment de VB6). boResaltar rellena la caja con brushFondo y boRecuadro la enmarca con
    ''' un trazo de iGrosor. Dibuja también en gfxPrev cuando lo hay. dX avanza el ancho de la caja;
    ''' regresa la Y debajo de lo impreso. boReservado e iReservado no se usan (todas las llamadas
    ''' pasan False y 1).
    ''' </summary>
    Private Function pfPDF_Impresion(sImprime As String, ByRef dX As Double, dY As Double, dAncho As Double, dAlto As Double,
                                     iAlinH As Integer, iAlinV As Integer, gfx As XGraphics, gfxPrev As XGraphics,
                                     font As XFont, brush As XBrush, brushFondo As XBrush, boResaltar As Boolean,
                                     boRecuadro As Boolean, iGrosor As Integer, boReservado As Boolean, iReservado As Integer) As Double
        Dim sLineas() As String = Split(If(sImprime, ""), vbNewLine)
        Dim caja As New XRect(dX, dY, dAncho, dAlto * sLineas.Length)
        Dim formato As New XStringFormat With {
            .Alignment = {XStringAlignment.Near, XStringAlignment.Far, XStringAlignment.Center}(iAlinH),
            .LineAlignment = {XLineAlignment.Near, XLineAlignment.Far, XLineAlignment.Center}(iAlinV)}
        For Each g In {gfx, gfxPrev}
            If g Is Nothing Then Continue For
            If boResaltar Then g.DrawRectangle(brushFondo, caja)
            If boRecuadro Then g.DrawRectangle(New XPen(XColors.Black, iGrosor), caja)
            For iLinea As Integer = 0 To sLineas.Length - 1
                g.DrawString(sLineas(iLinea), font, brush, New XRect(dX + 2, dY + dAlto * iLinea, dAncho - 4, dAlto), formato)
            Next
        Next
        dX += dAncho
        Return caja.Bottom
    End Function

    ''' <summary>
    ''' Celda con el título (en negritas, resaltado con boResaltar) arriba de su valor, en el ancho
    ''' dAncho que empieza en dX; dX avanza ese ancho. Regresa la Y debajo de la celda. boRecuadro
    ''' enmarca la celda, iMargen separa el valor del título; boReservado1 y boReservado2 no se usan.
    ''' </summary>
    Private Function pfPDF_Impresion_CamposAbajo(sTitulo As String, sValor As String, ByRef dX As Double, dY As Double,
                                                 dAncho As Double, dAlto As Double, iAlinTitulo As Integer, iAlinValor As Integer,
                                                 iAlinV As Integer, gfx As XGraphics, gfxPrev As XGraphics, fontTitulo As XFont,
                                                 fontValor As XFont, brushTitulo As XBrush, brushValor As XBrush, brushFondo As XBrush,
                                                 boResaltar As Boolean, boRecuadro As Boolean, boReservado1 As Boolean,
                                                 iMargen As Integer, boReservado2 As Boolean) As Double
        Dim dXTitulo As Double = dX
        Dim dYValor As Double = pfPDF_Impresion(sTitulo, dXTitulo, dY, dAncho, dAlto, iAlinTitulo, iAlinV, gfx, gfxPrev,
                                                fontTitulo, brushTitulo, brushFondo, boResaltar, False, 1, False, 1)
        Dim dYFin As Double = pfPDF_Impresion(sValor, dX, dYValor + iMargen / 2, dAncho, dAlto, iAlinValor, iAlinV, gfx, gfxPrev,
                                              fontValor, brushValor, brushFondo, False, False, 1, False, 1)
        If boRecuadro Then
            pfPDF_Impresion("", dXTitulo, dY, dAncho, dYFin - dY, 0, 0, gfx, gfxPrev, fontValor, brushValor, brushFondo, False, True, 1, False, 1)
        End If
        Return dYFin
    End Function

    ''' <summary>
    ''' Como pfPDF_Impresion_CamposAbajo, pero el valor va a la derecha del título, en la misma fila.
    ''' </summary>
    Private Function pfPDF_Impresion_CamposDer(sTitulo As String, sValor As String, ByRef dX As Double, dY As Double,
                                               dAncho As Double, dAlto As Double, iAlinTitulo As Integer, iAlinValor As Integer,
                                               iAlinV As Integer, gfx As XGraphics, gfxPrev As XGraphics, fontTitulo As XFont,
                                               fontValor As XFont, brushTitulo As XBrush, brushValor As XBrush, brushFondo As XBrush,
                                               boResaltar As Boolean, boRecuadro As Boolean, boReservado1 As Boolean,
                                               iMargen As Integer, boReservado2 As Boolean, boReservado3 As Boolean,
                                               boReservado4 As Boolean) As Double
        Dim dAnchoTitulo As Double = Math.Min(dAncho, gfx.MeasureString(sTitulo, fontTitulo).Width + iMargen + 4)
        Dim dXTitulo As Double = dX
        Dim dYFin As Double = pfPDF_Impresion(sTitulo, dX, dY, dAnchoTitulo, dAlto, iAlinTitulo, iAlinV, gfx, gfxPrev,
                                              fontTitulo, brushTitulo, brushFondo, boResaltar, False, 1, False, 1)
        dYFin = Math.Max(dYFin, pfPDF_Impresion(sValor, dX, dY, dAncho - dAnchoTitulo, dAlto, iAlinValor, iAlinV, gfx, gfxPrev,
                                                fontValor, brushValor, brushFondo, False, False, 1, False, 1))
        If boRecuadro Then
            pfPDF_Impresion("", dXTitulo, dY, dAncho, dYFin - dY, 0, 0, gfx, gfxPrev, fontValor, brushValor, brushFondo, False, True, 1, False, 1)
        End If
        Return dYFin
    End Function

End Module
End Namespace
