Namespace SELBEVIO
Partial Module modPDF

#Region "Imprimir"


    ''' <summary>
    ''' Prints the advance-payment amortization summary, reading aDatAmotrA by fixed position.
    ''' Element 1 holds the main concept label, 2 the amortization label, 10 the amortization
    ''' amount, 12 the VAT of the amortization and 40 the number of deductions. Deduction n takes
    ''' its label from element 2+n and its amount from element 14+2(n-1). Elements are strings,
    ''' converted implicitly to Double wherever they are compared or summed. dUbicY is the vertical
    ''' cursor and is left just below the last row drawn.
    ''' </summary>
    Private Sub pfPDF_FL_Desc(pdfDoc As PdfSharp.Pdf.PdfDocument, ByRef pdfPagina As PdfSharp.Pdf.PdfPage,
                              ByRef gfx As PdfSharp.Drawing.XGraphics, gfxPrev As PdfSharp.Drawing.XGraphics,
                              ByRef dUbicY As Double,
                              dIniIzq As Double, dAnchoMax As Double, ByVal font1 As PdfSharp.Drawing.XFont,
                              ByVal fontb As PdfSharp.Drawing.XFont, brushFondo As PdfSharp.Drawing.XBrush,
                              iLetra As Long, fFact As DateTime,
                              dSubTotal As Double, dTotal As Double, ByVal sManejoEM As String, aDatAmotrA() As String,
                              iFormato As Long,
                              ByRef sError As String)

        ' sError is set before any drawing and is never cleared here, so the caller always
        ' receives this context text.
        sError = "Error al generar los datos especiales de amortización de anticipos"

        ' The label column takes 15/30 (half) of the usable width and the amount column 5/30. With
        ' dAnchoMax 540 they are 270 and 90.
        Dim dAncho As Double = dAnchoMax * 15 / 30
        Dim dAncho2 As Double = dAnchoMax * 5 / 30

        Dim dIniIzq2 As Double = dIniIzq + dAncho2
        Dim dAlto As Double = font1.Height * (1 + dEspaciado)
        ' Rows may be placed only down to 97% of the page height, and every overflow check below
        ' compares against this limit.
        Dim dLimiteY As Double = pdfPagina.Height

        'a 97 %
        dLimiteY *= 0.97

        ' A blank row is left above the summary before any check or drawing.
        dUbicY += dAlto
        Dim sImprime As String

        ' Implicit string-to-Double conversion. A non-numeric element 10 raises an exception here,
        ' before anything is drawn.
        Dim dAmor As Double = aDatAmotrA(10)
        'ubica y calcula si se pasa
        If dUbicY + dAlto * 5 > dLimiteY Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact,
                      sManejoEM, iFormato, False, False, sError)
        End If

        Dim dIVATasa As Double

        'Datos generales

        If dAmor > 0 Then
            sImprime = aDatAmotrA(1)
            dIniIzq2 = dIniIzq + dAncho2
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                        brushFondo, True, False, 1, False, 1)

            ' When element 12 is 0, the first amount is the gross before amortization. SubTotal
            ' 1000 and amortization 200 print 1200, followed by rows for 200 and for the SubTotal
            ' of 1000. Otherwise only the SubTotal is printed here. IIf evaluates both branches.
            sImprime = pffNum(dSubTotal + IIf(aDatAmotrA(12) = 0, dAmor, 0), sMilesF & "2", 0)
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                        brushFondo, True, False, 1, False, 1)
            dUbicY += dAlto + font1.Height * dEspaciado

            ' The amortization and SubTotal breakdown rows appear only when the amortization
            ' carries no VAT of its own.
            If aDatAmotrA(12) = 0 Then
                sImprime = aDatAmotrA(2)
                dIniIzq2 = dIniIzq + dAncho2
                pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

                sImprime = pffNum(dAmor, sMilesF & "2", 0)
                pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

                dUbicY += dAlto + font1.Height * dEspaciado


                sImprime = "SubTotal"
                dIniIzq2 = dIniIzq + dAncho2
                pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, True, False, 1, False, 1)

                sImprime = pffNum(dSubTotal, sMilesF & "2", 0)
                pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, True, False, 1, False, 1)

                dUbicY += dAlto + font1.Height * dEspaciado

            End If


            'ubica y calcula si se pasa
            If dUbicY + dAlto * 2 > dLimiteY Then
                ' The VAT and total rows must fit below the limit, so pfPDF_Empresa is called
                ' first when they would not.
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact,
                          sManejoEM, iFormato, False, False, sError)
            End If

            Dim sTasa As String

            ' The rate text comes from the ini file. "Exento" is printed as it stands, and any
            ' other value gets a " %" suffix, so "16" yields the NomIVA text followed by "16 %
            ' I.V.A.".
            sTasa = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "Tasa", "")

            sImprime = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "NomIVA", "")
            sImprime &= " " & IIf(sTasa = "Exento", sTasa, sTasa & " %") & " I.V.A."
            dIniIzq2 = dIniIzq + dAncho2

            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                           brushFondo, False, False, 1, False, 1)


            ' The IVA key holds the VAT amount of the invoice, converted implicitly to Double.
            dIVATasa = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "IVA", "")

            ' Without separate amortization VAT, the VAT is scaled from the net SubTotal to the
            ' gross amount. IVA 160, SubTotal 1000 and amortization 200 give 160 / 1000 * 1200 =
            ' 192. A SubTotal of 0 makes the division non-finite.
            If aDatAmotrA(12) = 0 Then
                dIVATasa /= dSubTotal
                dIVATasa *= dSubTotal + aDatAmotrA(10)
            End If

            sImprime = pffNum(dIVATasa, sMilesF & "2", 0)
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                       brushFondo, False, False, 1, False, 1)
            'FIN DE IVA
            dUbicY += dAlto + font1.Height * dEspaciado

            'Imprime el total antes del IVA  INDENTADO  sin recuadro
            If InStr(1, aDatAmotrA(1), "Importe", CompareMethod.Text) > 0 Then
                sImprime = UCase(Replace(aDatAmotrA(1), "IMPORTE", "IMPORTE TOTAL", 1, -1, CompareMethod.Text))
            Else
                sImprime = "TOTAL DE " & UCase(aDatAmotrA(1))
            End If

            ' Replace with CompareMethod.Text matches regardless of case, so "de estimacion"
            ' becomes "DE LA ESTIMACION".
            sImprime = UCase(Replace(sImprime, "DE ESTIMACION", "DE LA ESTIMACION", 1, -1, CompareMethod.Text))

            dIniIzq2 = dIniIzq + dAncho2
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, True, False, 1, False, 1)

            ' dIVATasa is reread unscaled, so the total is the SubTotal plus the ini VAT (1000 +
            ' 160 = 1160 in the example). This unscaled value is also what the deduction block
            ' below sees.
            dIVATasa = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "IVA", "")

            sImprime = pffNum(dSubTotal + dIVATasa, sMilesF & "2", 0)
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                       brushFondo, True, False, 1, False, 1)


            ' An extra half row separates the totals from the deductions.
            dUbicY += (dAlto + font1.Height * dEspaciado) * 1.5
        End If

        'ubica y calcula si se pasa
        If dUbicY + dAlto * 2 > dLimiteY Then
            ' Checked again for the DEDUCCIONES heading and its first row, whether or not the
            ' block above ran.
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact,
                      sManejoEM, iFormato, False, False, sError)
        End If

        sImprime = "DEDUCCIONES"
        dIniIzq2 = dIniIzq + dAncho2
        pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                        brushFondo, True, False, 1, False, 1)

        dUbicY += dAlto + font1.Height * dEspaciado

        ' Runs only when the VAT value left above is positive and element 12 is positive, which
        ' requires the dAmor > 0 block to have run. And evaluates both operands.
        If dIVATasa > 0 And aDatAmotrA(12) > 0 Then

            sImprime = aDatAmotrA(2)
            dIniIzq2 = dIniIzq + dAncho2
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

            sImprime = pffNum(dAmor, sMilesF & "2", 0)
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

            dUbicY += dAlto + font1.Height * dEspaciado

            sImprime = "IVA DE AMORTIZACION"
            dIniIzq2 = dIniIzq + dAncho2
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

            ' Element 12 is printed as the amortization VAT.
            sImprime = pffNum(aDatAmotrA(12), sMilesF & "2", 0)
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)


            dUbicY += dAlto + font1.Height * dEspaciado

            sImprime = "TOTAL AMORTIZACION"
            dIniIzq2 = dIniIzq + dAncho2
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

            ' The total amortization is the amortization printed above plus element 12, so 200 + 32
            ' prints 232.
            dIVATasa = dAmor + aDatAmotrA(12)

            sImprime = pffNum(dIVATasa, sMilesF & "2", 0)
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

            dUbicY += dAlto + font1.Height * dEspaciado

        End If

        ' From here on, dIVATasa is reused as the running sum of the deduction amounts.
        dIVATasa = 0
        Dim iNumDeduc As Double
        ' Element 40 gives the count, and 0 or less skips the loop. For n = 1, 2, 3 the amounts
        ' are read from elements 14, 16 and 18. iNumDeduc is a Double counter, and its bound is
        ' converted from the string element. Rows inside the loop are placed without a page-limit
        ' check.
        For iNumDeduc = 1 To aDatAmotrA(40)
            sImprime = aDatAmotrA(2 + iNumDeduc)

            dIVATasa += aDatAmotrA(14 + (iNumDeduc - 1) * 2)
            dIniIzq2 = dIniIzq + dAncho2
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

            sImprime = pffNum(aDatAmotrA(14 + (iNumDeduc - 1) * 2), sMilesF & "2", 0)
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

            dUbicY += dAlto + font1.Height * dEspaciado
        Next

        ' The total line is printed only for two or more deductions. A single deduction is shown
        ' alone.
        If aDatAmotrA(40) > 0 And aDatAmotrA(40) > 1 Then
            sImprime = "TOTAL DEDUCCIONES"
            dIniIzq2 = dIniIzq + dAncho2
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

            sImprime = pffNum(dIVATasa, sMilesF & "2", 0)
            pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                            brushFondo, False, False, 1, False, 1)

            dUbicY += (dAlto + font1.Height * dEspaciado) * 1.5
        End If
        ' Half a row of space is added in every case, so after a total the gap is two rows.
        dUbicY += (dAlto + font1.Height * dEspaciado) * 0.5

        ' The net amount printed is the dTotal argument itself, not a value computed from the rows
        ' above.
        sImprime = "IMPORTE LIQUIDO"
        dIniIzq2 = dIniIzq + dAncho2
        pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                           brushFondo, True, False, 1, False, 1)

        sImprime = pffNum(dTotal, sMilesF & "2", 0)
        pfPDF_Impresion(sImprime, dIniIzq2, dUbicY, dAncho2, dAlto, 2, 2, gfx, gfxPrev, font1, PdfSharp.Drawing.XBrushes.Black,
                       brushFondo, True, False, 1, False, 1)

        dUbicY += (dAlto + font1.Height * dEspaciado) * 1.5

    End Sub

    ''' <summary>
    ''' Prints the dividends add-on, read as JSON from the Compl_Dividendos key of the ini file and
    ''' deserialized into Dividendos. Rows form a grid of three equal columns separated by 1% gaps,
    ''' and each cell is a bold caption above its value. After each row, dUbicY moves to the bottom
    ''' returned by the last cell drawn, plus a gap.
    ''' </summary>
    Private Sub pfPDF_Compl_Dividendos(pdfDoc As PdfSharp.Pdf.PdfDocument, ByRef pdfPagina As PdfSharp.Pdf.PdfPage,
                              ByRef gfx As PdfSharp.Drawing.XGraphics, gfxPrev As PdfSharp.Drawing.XGraphics,
                              ByRef dUbicY As Double,
                              dIniIzq As Double, dAnchoMax As Double,
                              iLetra As Long, fFact As DateTime,
                              ByVal sManejoEM As String,
                              brushFondo As PdfSharp.Drawing.XBrush, iFormato As Long,
                              ByRef sError As String)

        sError = "Error al exportar los datos del Complemento Dividendos"


        Dim sDatosDividendos As String
        ' When the key is missing, the default "-" is not valid JSON, so deserialization throws
        ' and sError keeps the message above.
        sDatosDividendos = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_Dividendos", "-")
        Dim objDatosDividendos As Dividendos
        objDatosDividendos = New Dividendos
        objDatosDividendos = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dividendos)(sDatosDividendos)

        Dim fontN As PdfSharp.Drawing.XFont
        Dim fontB As PdfSharp.Drawing.XFont
        ' Both fonts are built here from iLetra, whereas pfPDF_FL_Desc receives its fonts as
        ' arguments.
        fontN = New PdfSharp.Drawing.XFont("Arial", iLetra, PdfSharp.Drawing.XFontStyle.Regular)
        fontB = New PdfSharp.Drawing.XFont("Arial", iLetra, PdfSharp.Drawing.XFontStyle.Bold)

        Dim dAnchoReal As Double = dIniIzq
        Dim dAnchoMaxReal As Double = dAnchoMax

        Dim dAncho As Double = 0
        ' Rows here use half of the shared spacing factor, so the height is the font height times
        ' (1 + dEspaciado / 2).
        Dim dAlto As Double = fontN.Height * (1 + dEspaciado / 2)

        Dim dLimiteY As Double = pdfPagina.Height

        'a 97 %
        dLimiteY *= 0.97

        Dim sImprime As String

        'ubica y calcula si se pasa
        sImprime = "Datos del Complemento Dividendos Versión 1.00"

        Dim iNumCampos As Integer
        ' Seven rows ahead are reserved before the heading, and the later rows are placed without
        ' further page checks.
        iNumCampos = 7

        If dUbicY + dAlto * iNumCampos > dLimiteY Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact,
                      sManejoEM, iFormato, False, False, sError)
        End If

        dAnchoReal = dIniIzq
        Dim dUbicYAux As Double = pfPDF_Impresion(sImprime, dAnchoReal, dUbicY,
                                 dAnchoMaxReal, dAlto, 2, 2, gfx, gfxPrev, fontB, PdfSharp.Drawing.XBrushes.Navy, brushFondo,
                                 True, False, 1, False, 1)
        ' pfPDF_Impresion returns the Y position below what it drew, and that value becomes the
        ' cursor.
        dUbicY = dUbicYAux

        'tengo en 0 
        dAnchoReal = dIniIzq
        dAlto = fontN.Height * (1 + dEspaciado / 2)

        dAncho = dAnchoMax * 0.01
        ' Three columns plus three 1% gaps fill the width. With dAnchoMax 540 the gap is 5.4 and
        ' each column is (540 - 16.2) / 3 = 174.6.
        dAnchoMaxReal = (dAnchoMax - (dAncho * 3)) / 3

        dAnchoReal = dIniIzq
        sImprime = "Tipo de Dividendo o" & vbNewLine & "Utilidad distribuida"
        Dim sImprime1 As String

        ' The enum member for the dividend type is turned into its catalog code and description.
        Select Case objDatosDividendos.DividOUtil.CveTipDivOUtil

            Case c_TipoDividendoOUtilidadDistribuida.Item01
                sImprime1 = "01  - Proviene de CUFIN"
            Case c_TipoDividendoOUtilidadDistribuida.Item02
                sImprime1 = "02  - No proviene de CUFIN"
            Case c_TipoDividendoOUtilidadDistribuida.Item03
                sImprime1 = "03  - Reembolso o reducción de capital"
            Case c_TipoDividendoOUtilidadDistribuida.Item04
                sImprime1 = "04  - Liquidación de la persona moral"
            Case c_TipoDividendoOUtilidadDistribuida.Item05
                sImprime1 = "05  - CUFINRE"
            Case c_TipoDividendoOUtilidadDistribuida.Item06
                sImprime1 = "06  - Proviene de CUFIN al 31 de diciembre 2013."
            Case Else
                sImprime1 = objDatosDividendos.DividOUtil.CveTipDivOUtil + 1
        End Select

        ' The value is printed below its two-line caption in the first column.
        dUbicYAux = pfPDF_Impresion_CamposAbajo(sImprime, sImprime1, dAnchoReal, dUbicY, dAnchoMaxReal, dAlto, 2, 1, 2,
                            gfx, gfxPrev, fontB, fontN,
                            PdfSharp.Drawing.XBrushes.Black, PdfSharp.Drawing.XBrushes.Black, brushFondo, True, False, False, 5, False)

        ' The gap after a row is 1.5 times the spacing share of the font height.
        dUbicY = dUbicYAux + fontN.Height * dEspaciado * 1.5

        Dim dMaxY As Double
        Dim iNumLinea As Integer
        Dim iConta As Integer

        dMaxY = dUbicY

        iConta = 1
        dAnchoReal = dIniIzq
        ' There are three candidate amounts. The first two are always printed because their flag
        ' is fixed to True, and the third only when it is positive or flagged as specified. Choose
        ' returns Object, which is converted to Double and Boolean.
        Do While iConta <= 3
            Dim dDato As Double
            Dim bDato As Boolean
            dDato = Choose(iConta, objDatosDividendos.DividOUtil.MontISRAcredRetMexico,
                                                    objDatosDividendos.DividOUtil.MontISRAcredRetExtranjero, objDatosDividendos.DividOUtil.MontRetExtDivExt)
            bDato = Choose(iConta, True, True, objDatosDividendos.DividOUtil.MontRetExtDivExtSpecified)
            If dDato > 0 Or bDato Then

                ' The second and third captions are the same text.
                sImprime = Choose(iConta, "Importe o retención del dividendo o" & vbNewLine & "utilidad en territorio nacional",
                                                    "Importe o retención del dividendo o" & vbNewLine & "utilidad en territorio extranjero",
                                                    "Importe o retención del dividendo o" & vbNewLine & "utilidad en territorio extranjero")
                ' Amounts are formatted with the "6" suffix, unlike the "2" used in the
                ' amortization summary.
                sImprime1 = pffNum(dDato, sMilesF & "6", 0)

                dUbicYAux = pfPDF_Impresion_CamposAbajo(sImprime, sImprime1, dAnchoReal, dUbicY, dAnchoMaxReal, dAlto, 2, 2, 2,
                                            gfx, gfxPrev, fontB, fontN,
                                            PdfSharp.Drawing.XBrushes.Black, PdfSharp.Drawing.XBrushes.Black, brushFondo, True, False, False, 5, False)
                If dMaxY < dUbicYAux Then
                    dMaxY = dUbicYAux
                End If
                dAnchoReal += dAncho
            End If
            iConta += 1
        Loop

        ' The next row starts below the tallest cell of the row, plus the 1.5 gap.
        dUbicY = dMaxY + fontN.Height * dEspaciado * 1.5

        dAnchoReal = dIniIzq
        sImprime = "Dividendo es distribuido" & vbNewLine & "por sociedades nacionales o extranjeras"

        ' Item1 and Item2 map to a national and a foreign company. Any other value is converted to
        ' text as it stands.
        Select Case objDatosDividendos.DividOUtil.TipoSocDistrDiv
            Case DividendosDividOUtilTipoSocDistrDiv.Item1
                sImprime1 = "Sociedad Nacional"
            Case DividendosDividOUtilTipoSocDistrDiv.Item2
                sImprime1 = "Sociedad Extranjera"
            Case Else
                sImprime1 = objDatosDividendos.DividOUtil.TipoSocDistrDiv
        End Select

        dUbicYAux = pfPDF_Impresion_CamposAbajo(sImprime, sImprime1, dAnchoReal, dUbicY, dAnchoMaxReal, dAlto, 2, 2, 2,
                                                           gfx, gfxPrev, fontB, fontN,
                                                           PdfSharp.Drawing.XBrushes.Black, PdfSharp.Drawing.XBrushes.Black, brushFondo, True, False, False, 5, False)
        dUbicY = dUbicYAux + fontN.Height * dEspaciado * 1.5




        iNumLinea = 0
        dAnchoReal = dIniIzq
        iConta = 1
        ' There are four optional values, each printed only when it is positive or flagged as
        ' specified. The fourth comes from Remanente rather than DividOUtil; Choose reads all four,
        ' so a JSON without Remanente gets an empty one, which is not printed.
        If objDatosDividendos.Remanente Is Nothing Then objDatosDividendos.Remanente = New DividendosRemanente
        Do While iConta <= 4

            Dim dDato As Double
            Dim bDato As Boolean
            dDato = Choose(iConta, objDatosDividendos.DividOUtil.MontISRAcredNal, objDatosDividendos.DividOUtil.MontDivAcumNal,
                                                    objDatosDividendos.DividOUtil.MontDivAcumExt, objDatosDividendos.Remanente.ProporcionRem)
            bDato = Choose(iConta, objDatosDividendos.DividOUtil.MontISRAcredNalSpecified, objDatosDividendos.DividOUtil.MontDivAcumNalSpecified,
                                                    objDatosDividendos.DividOUtil.MontDivAcumExtSpecified, objDatosDividendos.Remanente.ProporcionRemSpecified)

            If dDato > 0 Or bDato Then
                ' After three printed cells the row wraps: the left edge returns to dIniIzq and
                ' the cursor moves below the last cell. Only a fourth printed value therefore
                ' starts a second row.
                If iNumLinea = 3 Then
                    dAnchoReal = dIniIzq
                    dUbicY = dUbicYAux + fontN.Height * dEspaciado * 1.5
                    iNumLinea = 0
                End If

                sImprime = Choose(iConta, "Monto del ISR" & vbNewLine & "acreditable nacional",
                                                    "Monto del dividendo" & vbNewLine & "acumulable nacional",
                                                    "Monto del dividendo" & vbNewLine & "acumulable extranjero",
                                                    "Porcentaje de participación" & vbNewLine & "de sus integrantes o accionistas")

                sImprime1 = pffNum(dDato, sMilesF & "6", 0)

                dUbicYAux = pfPDF_Impresion_CamposAbajo(sImprime, sImprime1, dAnchoReal, dUbicY, dAnchoMaxReal, dAlto, 2, 2, 2,
                                            gfx, gfxPrev, fontB, fontN,
                                            PdfSharp.Drawing.XBrushes.Black, PdfSharp.Drawing.XBrushes.Black, brushFondo, True, False, False, 5, False)
                If dMaxY < dUbicYAux Then
                    dMaxY = dMaxY
                End If
                dAnchoReal += dAncho
                iNumLinea += 1
            End If
            iConta += 1
        Loop
        ' The section ends two spacing shares below the last cell drawn.
        dUbicY = dUbicYAux + fontN.Height * dEspaciado * 2

    End Sub


    ''' <summary>
    ''' Prints the payments-to-foreign-residents add-on from the JSON in the Compl_PagoExtranjero
    ''' ini key. After the heading comes a yes/no row stating whether the beneficiary is the person
    ''' who withholds. Then come the non-beneficiary block and the beneficiary block, each only when
    ''' that object is present. Both use the same three-column, caption-above-value grid as the
    ''' dividends section.
    ''' </summary>
    Private Sub pfPDF_Compl_PagosAExtranjeros(pdfDoc As PdfSharp.Pdf.PdfDocument, ByRef pdfPagina As PdfSharp.Pdf.PdfPage,
                              ByRef gfx As PdfSharp.Drawing.XGraphics, gfxPrev As PdfSharp.Drawing.XGraphics,
                              ByRef dUbicY As Double,
                              dIniIzq As Double, dAnchoMax As Double,
                              iLetra As Long, fFact As DateTime,
                              ByVal sManejoEM As String,
                              brushFondo As PdfSharp.Drawing.XBrush,
                              iFormato As Long,
                              ByRef sError As String)

        sError = "Error al exportar los datos del Complemento Pago a Extranjeros"


        Dim sDatosPagoAExtranjeros As String
        ' As with dividends, a missing key yields "-", deserialization throws, and the message
        ' above stays in sError.
        sDatosPagoAExtranjeros = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_PagoExtranjero", "-")
        Dim objDatosPagoAExtranjeros As Pagosaextranjeros
        objDatosPagoAExtranjeros = New Pagosaextranjeros
        objDatosPagoAExtranjeros = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Pagosaextranjeros)(sDatosPagoAExtranjeros)

        Dim fontN As PdfSharp.Drawing.XFont
        Dim fontB As PdfSharp.Drawing.XFont
        fontN = New PdfSharp.Drawing.XFont("Arial", iLetra, PdfSharp.Drawing.XFontStyle.Regular)
        fontB = New PdfSharp.Drawing.XFont("Arial", iLetra, PdfSharp.Drawing.XFontStyle.Bold)

        Dim dAnchoReal As Double = dIniIzq
        Dim dAnchoMaxReal As Double = dAnchoMax

        Dim dAncho As Double = 0
        Dim dAlto As Double = fontN.Height * (1 + dEspaciado / 2)

        Dim dLimiteY As Double = pdfPagina.Height

        'a 97 %
        dLimiteY *= 0.97

        Dim sImprime As String

        'ubica y calcula si se pasa
        sImprime = "Datos del Complemento Pago a Extranjeros Versión 1.00"

        Dim iNumCampos As Integer
        iNumCampos = 7

        ' This is the only check against the 97% limit in the section, and the blocks below are
        ' placed without further checks.
        If dUbicY + dAlto * iNumCampos > dLimiteY Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact,
                      sManejoEM, iFormato, False, False, sError)
        End If

        dAnchoReal = dIniIzq
        Dim dUbicYAux As Double = pfPDF_Impresion(sImprime, dAnchoReal, dUbicY,
                                 dAnchoMaxReal, dAlto, 2, 2, gfx, gfxPrev, fontB, PdfSharp.Drawing.XBrushes.Navy, brushFondo,
                                 True, False, 1, False, 1)
        dUbicY = dUbicYAux

        'tengo en 0 
        dAnchoReal = dIniIzq
        dAlto = fontN.Height * (1 + dEspaciado / 2)

        dAncho = dAnchoMax * 0.01
        dAnchoMaxReal = (dAnchoMax - (dAncho * 3)) / 3

        dAnchoReal = dIniIzq
        sImprime = "El beneficiario del pago es la misma persona que retiene"

        ' Item0 prints "Si" and any other value prints "No". The cell spans two columns plus one
        ' gap, with the answer to the right of the caption.
        dUbicYAux = pfPDF_Impresion_CamposDer(sImprime, If(objDatosPagoAExtranjeros.EsBenefEfectDelCobro = PagosaextranjerosEsBenefEfectDelCobro.Item0, "    Si", "    No"),
                                           dAnchoReal, dUbicY, dAnchoMaxReal * 2 + dAncho, dAlto, 2, 1, 2,
                            gfx, gfxPrev, fontB, fontN,
                            PdfSharp.Drawing.XBrushes.Black, PdfSharp.Drawing.XBrushes.Black, brushFondo, True, False, False, 5, False, False, False)

        dUbicY = dUbicYAux + fontN.Height * dEspaciado * 1.5

        Dim dMaxY As Double

        dMaxY = dUbicY

        ' This block is skipped entirely when NoBeneficiario is absent from the JSON.
        If Not objDatosPagoAExtranjeros.NoBeneficiario Is Nothing Then

            sImprime = "Información del residente extranjero efectivo del cobro"

            dAnchoReal = dIniIzq
            dUbicYAux = pfPDF_Impresion(sImprime, dAnchoReal, dUbicY,
                                     dAnchoMax, dAlto, 2, 2, gfx, gfxPrev, fontB, PdfSharp.Drawing.XBrushes.Navy, brushFondo,
                                     True, False, 1, False, 1)
            dUbicY = dUbicYAux

            dAnchoReal = dIniIzq
            Dim iConta As Integer
            iConta = 1
            Do While iConta <= 3

                ' Choose picks the raw field for this cell, and cells 1 and 2 then replace it with
                ' readable text.
                sImprime = Choose(iConta, objDatosPagoAExtranjeros.NoBeneficiario.PaisDeResidParaEfecFisc, objDatosPagoAExtranjeros.NoBeneficiario.ConceptoPago, objDatosPagoAExtranjeros.NoBeneficiario.DescripcionConcepto)

                If iConta = 1 Then
                    ' The country name is looked up in the ini file using the raw country code as
                    ' the key. If no entry exists, the code itself is printed.
                    sImprime = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_PagoExtranjero_Pais", objDatosPagoAExtranjeros.NoBeneficiario.PaisDeResidParaEfecFisc)
                End If

                If iConta = 2 Then

                    ' ConceptoPago is a zero-based enum, so adding 1 gives the catalog number, and
                    ' ordinal 2 prints "3 - Persona moral". Outside 1 to 9, the raw field from
                    ' Choose is kept.
                    Select Case objDatosPagoAExtranjeros.NoBeneficiario.ConceptoPago + 1
                        Case 1
                            sImprime = "1 - Artistas, deportistas y espectáculos públicos"
                        Case 2
                            sImprime = "2 - Otras personas físicas"
                        Case 3
                            sImprime = "3 - Persona moral"
                        Case 4
                            sImprime = "4 - Fideicomiso"
                        Case 5
                            sImprime = "5 - Asociación en participación"
                        Case 6
                            sImprime = "6 - Organizaciones Internacionales o de gobierno"
                        Case 7
                            sImprime = "7 - Organizaciones exentas"
                        Case 8
                            sImprime = "8 - Agentes pagadores"
                        Case 9
                            sImprime = "9 - Otros"
                    End Select

                End If
                ' The caption for each cell is also chosen by iConta and matches the three value
                ' fields in order.
                dUbicYAux = pfPDF_Impresion_CamposAbajo(Choose(iConta, "Clave del país" & vbNewLine & "de residencia",
                                                            "Tipo contribuyente sujeto a la" & vbNewLine & "retención, conforme al catálogo",
                                                            "Descripción de la definición de" & vbNewLine & "pago del residente en el extranjero"),
                                                     sImprime, dAnchoReal, dUbicY, dAnchoMaxReal, dAlto, 2, 2, 2,
                                        gfx, gfxPrev, fontB, fontN,
                                        PdfSharp.Drawing.XBrushes.Black, PdfSharp.Drawing.XBrushes.Black, brushFondo, True, False, False, 5, False)
                If dMaxY < dUbicYAux Then
                    dMaxY = dUbicYAux
                End If
                dAnchoReal += dAncho
                iConta += 1
            Loop

            ' The next block starts below the tallest of the three cells, with the usual 1.5 gap.
            dUbicY = dMaxY + fontN.Height * dEspaciado * 1.5
        End If

        If Not objDatosPagoAExtranjeros.Beneficiario Is Nothing Then
            sImprime = "Información del representante para efectos fiscales en México"

            dAnchoReal = dIniIzq
            dUbicYAux = pfPDF_Impresion(sImprime, dAnchoReal, dUbicY,
                                     dAnchoMax, dAlto, 2, 2, gfx, gfxPrev, fontB, PdfSharp.Drawing.XBrushes.Navy, brushFondo,
                                     True, False, 1, False, 1)
            dUbicY = dUbicYAux

            dAnchoReal = dIniIzq
            Dim iConta As Integer
            iConta = 1
            Do While iConta <= 5

                ' Five fields are read. Cell 4 is translated from its enum as ConceptoPago is
                ' above, and the others print as stored.
                sImprime = Choose(iConta, objDatosPagoAExtranjeros.Beneficiario.RFC, objDatosPagoAExtranjeros.Beneficiario.CURP, objDatosPagoAExtranjeros.Beneficiario.NomDenRazSocB, objDatosPagoAExtranjeros.Beneficiario.ConceptoPago, objDatosPagoAExtranjeros.Beneficiario.DescripcionConcepto)

                If iConta = 4 Then
                    Select Case objDatosPagoAExtranjeros.Beneficiario.ConceptoPago + 1
                        Case 1
                            sImprime = "1 - Artistas, deportistas y espectáculos públicos"
                        Case 2
                            sImprime = "2 - Otras personas físicas"
                        Case 3
                            sImprime = "3 - Persona moral"
                        Case 4
                            sImprime = "4 - Fideicomiso"
                        Case 5
                            sImprime = "5 - Asociación en participación"
                        Case 6
                            sImprime = "6 - Organizaciones Internacionales o de gobierno"
                        Case 7
                            sImprime = "7 - Organizaciones exentas"
                        Case 8
                            sImprime = "8 - Agentes pagadores"
                        Case 9
                            sImprime = "9 - Otros"
                    End Select
                End If
                dUbicYAux = pfPDF_Impresion_CamposAbajo(Choose(iConta, "Registro federal de contribuyentes" & vbNewLine & "del representante legal en México",
                                                            " CURP del" & vbNewLine & "representante legal",
                                                            "Nombre, denominación o razón" & vbNewLine & "social del contribuyente en México",
                                                            "Tipo contribuyente sujeto a la" & vbNewLine & "retención, conforme al catálogo",
                                                            "Descripción de la definición de" & vbNewLine & "pago del residente en el extranjero"),
                                                     sImprime, dAnchoReal, dUbicY, dAnchoMaxReal, dAlto, 2, 2, 2,
                                        gfx, gfxPrev, fontB, fontN,
                                        PdfSharp.Drawing.XBrushes.Black, PdfSharp.Drawing.XBrushes.Black, brushFondo, True, False, False, 5, False)
                If dMaxY < dUbicYAux Then
                    dMaxY = dMaxY
                End If
                dAnchoReal += dAncho
                ' After the third cell the row wraps, so RFC, CURP and name fill the first row and
                ' concept and description fill the second.
                If iConta = 3 Then
                    dUbicY = dUbicYAux
                    dAnchoReal = dIniIzq
                End If
                iConta += 1
            Loop

            dUbicY = dUbicYAux + fontN.Height * dEspaciado * 1.5
        End If


        ' Replaces the cursor set at 616 with a gap of two spacing shares below the last cell
        ' drawn. When neither block is present, this is measured from below the yes/no row.
        dUbicY = dUbicYAux + fontN.Height * dEspaciado * 2

    End Sub

#End Region

End Module
End Namespace
