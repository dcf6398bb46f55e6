Imports System.IO
Imports System.Text
Imports System.Xml
Imports ACE_CFDI.CFDI_Complementos
Imports ACE_CFDI33
Imports ACE_CFDI33.ACE_CFDIv33
Imports ACE_Util

Namespace ACE_CFDI
Partial Module modCFD

#Region "Datos Del CFDI 3.3"
    ''' <summary>
    ''' Fills the ByRef comprobante and certificado from the INI file named by the module-level
    ''' sArchivoIni, in a fixed order: certificate, header, related CFDIs, issuer, receiver,
    ''' concepts with their taxes and per-concept complements, global taxes, then invoice-level
    ''' complements. complementosCFDI collects one flag per complement used, complementoXML ends
    ''' holding only the invoice-level complement elements, and schemaCFDI grows with each
    ''' complement's schema pair. It returns True only when it reaches the end. On True, sError
    ''' still holds the last stage label, so callers must test the Boolean.
    ''' </summary>
    Private Function pfrCFDIv33_Comprobante(ByRef comprobante As Comprobante, ByRef certificado As Certificado,
                              ByRef complementosCFDI As Complementos, ByRef complementoXML As List(Of XmlElement),
                              ByRef schemaCFDI As String,
                              ByRef fProceso As frmProceso, ByRef sError As String) As Boolean

        ' Scratch buffer reused for almost every INI read; it is overwritten before each test, so
        ' no read depends on an earlier one.
        Dim vlsTmp As String
        ' Current INI section name, reassigned at each stage and passed as the section argument of
        ' the reads that follow.
        Dim vlsCadena As String
        Dim vlsSerie As String

        ' The progress form is shown before any work so every ActualizarProgreso call below has a
        ' visible window; this function never closes it.
        fProceso.Show()
        fProceso.Text = "Generación de Comprobante Fiscal Digital a través de Internet"

        ' Progress values are step markers from 0 to 39, not percentages; several steps reuse the
        ' same value.
        fProceso.ActualizarProgreso(0, "Cargando datos del CSD")
        ' sError is set to the label of the step about to run, so when a step returns False or an
        ' exception escapes, the last label shows which stage failed.
        sError = "Error al cargar los datos del CSD"

        ' Writes the current stage into ACE/Avance of the same INI file; later stages overwrite
        ' it, so the key ends holding the last stage reached.
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos del CFDI", True)

        ' sNomArchivo is module-level and ends up as the output path inside gsPathApp, e.g.
        ' NomArchivo=F100 gives F100.xml in that folder.
        sNomArchivo = pfwIni_Leer(sArchivoIni, "ACE", "NomArchivo", "")

        sNomArchivo = Path.Combine(
                            gsPathApp,
                            sNomArchivo & ".xml"
                                  )

        ' The invoice timestamp comes from Comprobante/FechaT and falls back to EMISOR/FechaT when
        ' empty. fFact is used again in the customs block, where the pedimento number takes the
        ' last digit of its year.
        vlsTmp = pfwIni_Leer(sArchivoIni, "Comprobante", "FechaT", "")
        If vlsTmp = "" Then
            vlsTmp = pfwIni_Leer(sArchivoIni, "EMISOR", "FechaT", "")
        End If
        fFact = CVFechaT(vlsTmp)


        ' The certificate and key file names are both resolved against the folder given in
        ' Certificado/Ruta.
        certificado.Ubic = pfwIni_Leer(sArchivoIni, "Certificado", "Ruta", "")
        certificado.Cer = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado", "")
        certificado.Key = pfwIni_Leer(sArchivoIni, "Certificado", "Llave", "")

        vlsTmp = pfwIni_Leer(sArchivoIni, "Certificado", "Password", "")
        ' Drops the first and last character of the stored password, so a value wrapped in
        ' delimiters such as [abc] becomes abc; the stored text must be at least two characters
        ' long for the Mid length to be valid.
        certificado.Contraseña = Mid(vlsTmp, 2, vlsTmp.Length - 2)

        ' The certificate file is checked before the key file, and the first missing one ends the
        ' function before any comprobante field is filled.
        If Not My.Computer.FileSystem.FileExists(Path.Combine(
                                                        certificado.Ubic,
                                                        certificado.Cer)) Then

            sError = "No se puede localizar el archivo del CSD. Error: No se puede localizar el archivo KEY en la ubicación: " & Path.Combine(certificado.Ubic, certificado.Cer)
            ' Returning here leaves certificado with only Ubic, Cer, Key and Contraseña set.
            Return False

        ElseIf Not My.Computer.FileSystem.FileExists(Path.Combine(
                                                        certificado.Ubic,
                                                        certificado.Key)) Then

            sError = "No se puede localizar el archivo de la llave del CSD. Error: No se puede localizar el archivo KEY en la ubicación: " & Path.Combine(certificado.Ubic, certificado.Key)
            Return False

        Else
            sError = "Error al cargar los datos del Certificado de Sello Digital (CSD)"

            fProceso.ActualizarProgreso(2, "Cargando datos del Certificado de Sello Digital (CSD)")

            Dim inicioVigencia As String = ""
            Dim finVigencia As String = ""
            Dim numSerie As String = ""
            Dim numero As String = ""


            ' leerCER fills the four ByRef strings from the certificate file; they are copied onto
            ' certificado, and the number also becomes comprobante.NoCertificado further down.
            SelloDigital.leerCER(Path.Combine(
                                                        certificado.Ubic,
                                                        certificado.Cer),
                                    inicioVigencia,
                                    finVigencia,
                                    numSerie,
                                    numero)

            certificado.Inicio = inicioVigencia
            certificado.Terminacion = finVigencia
            certificado.Serie = numSerie
            certificado.Numero = numero

            ' Saves the value returned as numero under Certificado/Serie in the INI file,
            ' overwriting any earlier value there.
            pfwIni_Guardar(sArchivoIni, "Certificado", "Serie", numero, False)

            sError = "Error al cargar los datos del comprobante"

            fProceso.ActualizarProgreso(2, "Cargando datos del Certificado de Sello Digital (CSD)")

            ' Reads come from the Comprobante section until the related-CFDI block switches
            ' sections.
            vlsCadena = "Comprobante"

            ' The version is fixed in code and not read from the INI.
            comprobante.Version = "3.3"
            vlsSerie = pfwIni_Leer(sArchivoIni, vlsCadena, "Serie", "")

            ' An empty Serie becomes Nothing so the serializer omits the attribute instead of
            ' writing an empty one.
            If vlsSerie = "" Then
                comprobante.Serie = Nothing
            Else
                comprobante.Serie = vlsSerie
            End If
            ' Folio is taken as written; unlike Serie, an empty value stays an empty string.
            comprobante.Folio = pfwIni_Leer(sArchivoIni, vlsCadena, "Folio", "")

            ' Fecha takes the raw FechaT text, unlike fFact, which is parsed through CVFechaT.
            comprobante.Fecha = pfwIni_Leer(sArchivoIni, vlsCadena, "FechaT", "")

            ' Optional attributes follow one pattern: the INI text passes through CVTextoCfdi, and
            ' the Specified flag is derived from the result, so the attribute is written only when
            ' that result is not Nothing.
            comprobante.FormaPago = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "FormaPago", ""))
            comprobante.FormaPagoSpecified = (comprobante.FormaPago IsNot Nothing)

            comprobante.NoCertificado = certificado.Numero

            comprobante.CondicionesDePago = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "CondicionesDePago", ""))

            'datos de los encabezados del CFDI
            fProceso.ActualizarProgreso(3, "Cargando datos de los encabezados del CFDI")

            ' SubTotal and Total are taken as written in the INI; nothing here recomputes them
            ' from the concepts.
            comprobante.SubTotal = pfwIni_Leer(sArchivoIni, vlsCadena, "subtotal", "")

            comprobante.Descuento = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "descuento", ""))
            ' Descuento is written only when nonzero; a discount of exactly 0 is left out of the
            ' XML.
            comprobante.DescuentoSpecified = (comprobante.Descuento <> 0)

            comprobante.Total = pfwIni_Leer(sArchivoIni, vlsCadena, "Total", "")

            ' Moneda, TipoDeComprobante and LugarExpedicion are copied with no empty check.
            comprobante.Moneda = pfwIni_Leer(sArchivoIni, vlsCadena, "Moneda", "")

            comprobante.TipoCambio = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "TipoCambio", ""))
            ' TipoCambio is written when nonzero, or when CVTextoCfdiEspecificado accepts the raw
            ' INI text; the key is read a second time for that test.
            comprobante.TipoCambioSpecified = (comprobante.TipoCambio <> 0 OrElse
                                                CVTextoCfdiEspecificado(pfwIni_Leer(sArchivoIni, vlsCadena, "TipoCambio", "")))

            comprobante.TipoDeComprobante = pfwIni_Leer(sArchivoIni, vlsCadena, "TipoDeComprobante", "")
            ' MetodoPago uses the same Nothing-based Specified rule as FormaPago.
            comprobante.MetodoPago = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "MetodoPago", ""))
            comprobante.MetodoPagoSpecified = (comprobante.MetodoPago IsNot Nothing)

            comprobante.LugarExpedicion = pfwIni_Leer(sArchivoIni, vlsCadena, "LugarExpedicion", "")
            ' An empty Confirmacion becomes Nothing so no empty attribute is written.
            comprobante.Confirmacion = pfwIni_Leer(sArchivoIni, vlsCadena, "Confirmacion", "")
            If comprobante.Confirmacion = "" Then comprobante.Confirmacion = Nothing

            sError = "Error al cargar los datos de los Cfdi Relacionados"

            fProceso.ActualizarProgreso(4, "Cargando datos de los CFDIs relacionados")
            ' The related-CFDI count is used only when it is numeric and positive; missing, text
            ' or zero values give 0 and no CfdiRelacionados node.
            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "CfdiRelacionados", "")
            Dim vliNumCfdiRelacionados As Integer = 0
            If vlsTmp <> "" Then
                If IsNumeric(vlsTmp) Then
                    If CLng(vlsTmp) > 0 Then
                        vliNumCfdiRelacionados = CLng(vlsTmp)
                    End If
                End If
            End If
            If vliNumCfdiRelacionados > 0 Then

                Dim vloCfdiRelacionados As ComprobanteCfdiRelacionados
                Dim vloCfdiRelacionadosCfdiRelacionado As List(Of ComprobanteCfdiRelacionadosCfdiRelacionado)

                Dim vliCfdiRelacionados As Integer
                Dim vloCfdiRelacionado As ComprobanteCfdiRelacionadosCfdiRelacionado

                vlsCadena = "CfdiRelacionados"

                vloCfdiRelacionados = New ComprobanteCfdiRelacionados
                vloCfdiRelacionadosCfdiRelacionado = New List(Of ComprobanteCfdiRelacionadosCfdiRelacionado)

                ' UUID keys are zero-based with two digits: a count of 3 reads UUID00, UUID01 and
                ' UUID02 from the CfdiRelacionados section.
                For vliCfdiRelacionados = 1 To vliNumCfdiRelacionados

                    vloCfdiRelacionado = New ComprobanteCfdiRelacionadosCfdiRelacionado
                    vloCfdiRelacionado.UUID = pfwIni_Leer(sArchivoIni, vlsCadena, "UUID" & Format(vliCfdiRelacionados - 1, "00"), "")
                    vloCfdiRelacionadosCfdiRelacionado.Add(vloCfdiRelacionado)

                Next

                ' Only TipoRelacion00 is read, so every related UUID shares one relation type.
                vloCfdiRelacionados.TipoRelacion = pfwIni_Leer(sArchivoIni, vlsCadena, "TipoRelacion00", "")
                vloCfdiRelacionados.CfdiRelacionado = vloCfdiRelacionadosCfdiRelacionado.ToArray
                ' The node is attached only inside this branch, so a zero count leaves
                ' comprobante.CfdiRelacionados untouched.
                comprobante.CfdiRelacionados = vloCfdiRelacionados
            End If


            ' -----------------------
            '  Encabezados
            ' -----------------------

            pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos del Emisor / Receptor", True)

            '  Emisor 

            Dim loEmisor As ComprobanteEmisor

            vlsCadena = "Emisor"

            sError = "Error al cargar los datos del Emisor"

            fProceso.ActualizarProgreso(5, "Cargando datos del Emisor")

            ' Issuer name, regime and RFC are copied as written, with no empty check.
            loEmisor = New ComprobanteEmisor
            loEmisor.Nombre = pfwIni_Leer(sArchivoIni, vlsCadena, "Nombre", "")
            loEmisor.RegimenFiscal = pfwIni_Leer(sArchivoIni, vlsCadena, "RegimenFiscal", "")
            loEmisor.Rfc = pfwIni_Leer(sArchivoIni, vlsCadena, "Rfc", "")

            comprobante.Emisor = loEmisor

            '  Receptor 

            Dim loReceptor As ComprobanteReceptor

            sError = "Error al cargar los datos del Receptor"

            vlsCadena = "Receptor"

            fProceso.ActualizarProgreso(6, "Cargando datos del Receptor")

            loReceptor = New ComprobanteReceptor
            loReceptor.Nombre = pfwIni_Leer(sArchivoIni, vlsCadena, "Nombre", "")
            loReceptor.Rfc = pfwIni_Leer(sArchivoIni, vlsCadena, "Rfc", "")

            ' Empty ResidenciaFiscal and NumRegIdTrib are turned into Nothing so these optional
            ' attributes disappear from the XML.
            loReceptor.ResidenciaFiscal = pfwIni_Leer(sArchivoIni, vlsCadena, "ResidenciaFiscal", "")
            If loReceptor.ResidenciaFiscal = "" Then loReceptor.ResidenciaFiscal = Nothing

            loReceptor.NumRegIdTrib = pfwIni_Leer(sArchivoIni, vlsCadena, "NumRegIdTrib", "")
            If loReceptor.NumRegIdTrib = "" Then loReceptor.NumRegIdTrib = Nothing

            ' UsoCFDI is copied as written, so an empty key yields an empty attribute value.
            loReceptor.UsoCFDI = pfwIni_Leer(sArchivoIni, vlsCadena, "UsoCFDI", "")

            comprobante.Receptor = loReceptor

            ' -----------------------
            ' Detalle de los Conceptos
            ' -----------------------

            complementosCFDI = Complementos.Ninguno

            '-------------------
            pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos de los Conceptos", True)

            sError = "Error al cargar los datos de los conceptos"

            vlsCadena = "CONCEPTO"

            fProceso.ActualizarProgreso(7, "Cargando datos de los conceptos")

            ' Each per-concept feature is on only when its INI value is exactly "Si"; the "-"
            ' default and any other text, including lowercase "si", leave it off. These
            ' module-level flags apply to every concept in the loop.
            boPorCuentaTerceros = (pfwIni_Leer(sArchivoIni, vlsCadena, "PorCuentaTerceros", "-") = "Si")
            boCompl_IEDU = (pfwIni_Leer(sArchivoIni, vlsCadena, "Compl_IEDU", "-") = "Si")
            boPedimentoAduanal = (pfwIni_Leer(sArchivoIni, vlsCadena, "PedimentoAduanal", "-") = "Si")
            boComplAA = (pfwIni_Leer(sArchivoIni, vlsCadena, "ComplAA", "-") = "Si")

            ' Concepts are collected in a list and turned into an array once the loop ends,
            ' preserving INI order.
            Dim conceptos As New List(Of ComprobanteConcepto)

            Dim complementoConcepto As XmlElement
            complementoXML = New List(Of XmlElement)

            Dim vlsComplementosUsados As String

            Dim prefix_add As String
            ' schemaCFDI starts from the base pair in prefix_add; each complement later merges its
            ' own pair into it through CVTextoSchema, after CFDI_CreaComplemento has been called
            ' with prefix_add.
            prefix_add = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"
            schemaCFDI = prefix_add

            ' vlsComplementosUsados holds CONCEPTO/Conceptos, the number of concepts; a missing,
            ' non-numeric or non-positive value gives zero passes and an empty Conceptos array.
            vlsComplementosUsados = pfwIni_Leer(sArchivoIni, vlsCadena, "Conceptos", "")
            Dim vliNumConceptos As Integer = 0

            If vlsComplementosUsados <> "" Then
                If IsNumeric(vlsComplementosUsados) Then
                    If CLng(vlsComplementosUsados) > 0 Then
                        vliNumConceptos = CLng(vlsComplementosUsados)
                    End If
                End If
            End If

            ' Concept keys use the zero-based index without padding: the first concept reads
            ' ClaveProdServ0, the eleventh ClaveProdServ10.
            For vliConceptos As Integer = 1 To vliNumConceptos

                ' The label includes the one-based concept number, so an error message identifies
                ' the failing concept.
                sError = "Error al cargar los datos del concepto " & vliConceptos

                fProceso.ActualizarProgreso(8, "Cargando datos de los conceptos " & vliConceptos)


                Dim vloConcepto As New ComprobanteConcepto
                vloConcepto.ClaveProdServ = pfwIni_Leer(sArchivoIni, vlsCadena, "ClaveProdServ" & Format(vliConceptos - 1, "0"), "")

                vloConcepto.NoIdentificacion = pfwIni_Leer(sArchivoIni, vlsCadena, "NoIdentificacion" & Format(vliConceptos - 1, "0"), "")
                ' Empty NoIdentificacion and Unidad are set to Nothing so those optional
                ' attributes are omitted.
                If vloConcepto.NoIdentificacion = "" Then vloConcepto.NoIdentificacion = Nothing
                vloConcepto.Cantidad = pfwIni_Leer(sArchivoIni, vlsCadena, "Cantidad" & Format(vliConceptos - 1, "0"), "")
                vloConcepto.ClaveUnidad = pfwIni_Leer(sArchivoIni, vlsCadena, "ClaveUnidad" & Format(vliConceptos - 1, "0"), "")

                vloConcepto.Unidad = pfwIni_Leer(sArchivoIni, vlsCadena, "Unidad" & Format(vliConceptos - 1, "0"), "")
                If vloConcepto.Unidad = "" Then vloConcepto.Unidad = Nothing

                vloConcepto.Descripcion = pfwIni_Leer(sArchivoIni, vlsCadena, "Descripcion" & Format(vliConceptos - 1, "0"), "")

                ' ValorUnitario and Importe are taken as written; nothing checks them against
                ' Cantidad.
                vloConcepto.ValorUnitario = pfwIni_Leer(sArchivoIni, vlsCadena, "ValorUnitario" & Format(vliConceptos - 1, "0"), "")
                vloConcepto.Importe = pfwIni_Leer(sArchivoIni, vlsCadena, "Importe" & Format(vliConceptos - 1, "0"), "")

                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "Descuento" & Format(vliConceptos - 1, "0"), "")
                ' Any text other than "", "0" and "0.00" goes through CDec, so "0.000" still
                ' converts to 0, and non-numeric text raises an exception that nothing in this
                ' part catches.
                If vlsTmp <> "" And vlsTmp <> "0" And vlsTmp <> "0.00" Then
                    vloConcepto.Descuento = CDec(vlsTmp)
                Else
                    vloConcepto.Descuento = 0
                End If

                '-------------------------
                ' Imputestos del concepto
                '-------------------------

                Dim vliTraslados As Integer = 0
                Dim vliRetenciones As Integer = 0

                ' Tax row counts for this concept; missing or non-numeric counts stay 0, and a
                ' negative count behaves like 0 in the checks below.
                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "Traslados" & Format(vliConceptos - 1, "0"), "")
                If vlsTmp <> "" Then
                    If IsNumeric(vlsTmp) Then vliTraslados = CLng(vlsTmp)
                End If

                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "Retenciones" & Format(vliConceptos - 1, "0"), "")
                If vlsTmp <> "" Then
                    If IsNumeric(vlsTmp) Then vliRetenciones = CLng(vlsTmp)
                End If

                ' The Impuestos node is created only when the concept has at least one transfer or
                ' retention row.
                If vliTraslados > 0 Or vliRetenciones > 0 Then
                    Dim vloImpuestos As New ComprobanteConceptoImpuestos

                    If vliTraslados > 0 Then
                        sError = "Error al cargar los datos del concepto " & vliConceptos & " Impuestos Traslados"
                        fProceso.ActualizarProgreso(8, "Cargando datos de los conceptos " & vliConceptos & " Impuestos Traslados")

                        Dim vloTraslados As New List(Of ComprobanteConceptoImpuestosTraslado)
                        Dim vloTraslado As ComprobanteConceptoImpuestosTraslado

                        ' The count variable is reused as the loop index, so the last index is
                        ' saved first; a count of 2 reads suffixes _0 and _1, e.g. TrasladoBase3_1
                        ' for the second row of the fourth concept.
                        Dim vliUltimoTralado As Integer = vliTraslados - 1

                        For vliTraslados = 0 To vliUltimoTralado
                            vloTraslado = New ComprobanteConceptoImpuestosTraslado
                            ' Base is assigned straight from the INI text; the other fields are
                            ' set only when their key is present.
                            vloTraslado.Base = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoBase" & Format(vliConceptos - 1, "0") & "_" & Format(vliTraslados, "0"), "")
                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoImpuesto" & Format(vliConceptos - 1, "0") & "_" & Format(vliTraslados, "0"), "")
                            If vlsTmp <> "" Then
                                vloTraslado.Impuesto = vlsTmp
                            End If
                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoFactor" & Format(vliConceptos - 1, "0") & "_" & Format(vliTraslados, "0"), "")
                            If vlsTmp <> "" Then
                                vloTraslado.TipoFactor = vlsTmp
                            End If
                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoTasaOCuota" & Format(vliConceptos - 1, "0") & "_" & Format(vliTraslados, "0"), "")
                            ' TasaOCuota and Importe each get their Specified flag together with
                            ' the value, so a row without rate or amount is written without those
                            ' attributes.
                            If vlsTmp <> "" Then
                                vloTraslado.TasaOCuota = CDec(vlsTmp)
                                vloTraslado.TasaOCuotaSpecified = True
                            End If
                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoImporte" & Format(vliConceptos - 1, "0") & "_" & Format(vliTraslados, "0"), "")
                            If vlsTmp <> "" Then
                                vloTraslado.Importe = CDec(vlsTmp)
                                vloTraslado.ImporteSpecified = True
                            End If
                            vloTraslados.Add(vloTraslado)
                        Next
                        vloImpuestos.Traslados = vloTraslados.ToArray
                    End If

                    If vliRetenciones > 0 Then
                        sError = "Error al cargar los datos del concepto " & vliConceptos & " Impuestos Retenciones"

                        Dim vloRetenciones As New List(Of ComprobanteConceptoImpuestosRetencion)
                        Dim vloRetencion As ComprobanteConceptoImpuestosRetencion

                        ' Same indexing as the transfers, with Ret-prefixed keys, e.g.
                        ' RetImporte0_0 for the first retention of the first concept.
                        Dim vliUltimaRetencion As Integer = vliRetenciones - 1

                        For vliRetenciones = 0 To vliUltimaRetencion
                            vloRetencion = New ComprobanteConceptoImpuestosRetencion
                            vloRetencion.Base = pfwIni_Leer(sArchivoIni, vlsCadena, "RetBase" & Format(vliConceptos - 1, "0") & "_" & Format(vliRetenciones, "0"), "")
                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "RetImpuesto" & Format(vliConceptos - 1, "0") & "_" & Format(vliRetenciones, "0"), "")
                            If vlsTmp <> "" Then
                                vloRetencion.Impuesto = vlsTmp
                            End If
                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "RetFactor" & Format(vliConceptos - 1, "0") & "_" & Format(vliRetenciones, "0"), "")
                            If vlsTmp <> "" Then
                                vloRetencion.TipoFactor = vlsTmp
                            End If
                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "RetTasaOCuota" & Format(vliConceptos - 1, "0") & "_" & Format(vliRetenciones, "0"), "")
                            ' Retention rows have no Specified flags here; a missing rate or
                            ' amount leaves the property at its default.
                            If vlsTmp <> "" Then
                                vloRetencion.TasaOCuota = CDec(vlsTmp)
                            End If
                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "RetImporte" & Format(vliConceptos - 1, "0") & "_" & Format(vliRetenciones, "0"), "")
                            If vlsTmp <> "" Then
                                vloRetencion.Importe = CDec(vlsTmp)
                            End If

                            vloRetenciones.Add(vloRetencion)
                        Next
                        vloImpuestos.Retenciones = vloRetenciones.ToArray
                    End If

                    ' Transfers and retentions share one Impuestos object, so a concept can carry
                    ' either list or both.
                    vloConcepto.Impuestos = vloImpuestos
                End If

                ' ----------------------------
                '  Pedimento aduanal

                ' ----------------------------

                If boPedimentoAduanal Then
                    Dim infoAduanera As New List(Of ComprobanteConceptoInformacionAduanera)

                    fProceso.ActualizarProgreso(8, "Cargando datos de los conceptos " & vliConceptos & " Pedimento Aduanal")

                    Dim infoDet As ComprobanteConceptoInformacionAduanera

                    ' Reads PedimentoAduanal<concept>_<n> for n from 0 upward and stops at the
                    ' first empty value, so at most 101 entries are read and none after a gap.
                    For vliPedimento As Integer = 0 To 100
                        vlsTmp = pfwIni_LeerGrupo(sArchivoIni, vlsCadena, "PedimentoAduanal" & Format(vliConceptos - 1, "0") & "_" & Format(vliPedimento, "0"), "")

                        If vlsTmp = "" Then Exit For

                        infoDet = New ComprobanteConceptoInformacionAduanera

                        ' An entry is either one 21-character field used verbatim, or at least
                        ' three pipe-separated fields (number, date, customs office) that are
                        ' reassembled; anything else is skipped without error.
                        Dim campos() As String = Split(vlsTmp, "|", , CompareMethod.Text)
                        If (campos.Length = 1) And (campos(0).Length = 21) Then
                            infoDet.NumeroPedimento = campos(0)
                            infoAduanera.Add(infoDet)
                        Else
                            ' The three length checks are preconditions for the Mid calls below;
                            ' failing any one returns False with its own message.
                            If UBound(campos) >= 2 Then
                                ' validación del número de pedimento
                                ' cambio solicitado el 28 Junio 2023
                                If campos(0).Length < 11 Then
                                    sError = "El número de Pedimento debe tener al menos 11 caracteres"
                                    Return False
                                End If
                                If campos(1).Length < 4 Then
                                    sError = "La fecha del Pedimento debe tener al menos 4 caracteres"
                                    Return False
                                End If
                                If campos(2).Length < 2 Then
                                    sError = "La Aduana de despacho del Pedimento debe tener al menos 2 caracteres"
                                    Return False
                                End If
                                ' Builds four blocks separated by two spaces: characters 3-4 of
                                ' the date field, the last two of the customs office, the first
                                ' four of the number, then the last year digit of fFact plus the
                                ' last six of the number. Example: number ABCD0123456, date field
                                ' WX56, office 470 and a year ending in 7 give "56  70  ABCD
                                ' 7123456", 21 characters like the verbatim form.
                                vlsTmp = Mid(campos(1), 3, 2) & "  " & Mid(campos(2), (campos(2).Length - 1), 2) & "  " & Mid(campos(0), 1, 4)
                                ' se requiere solo tener el último dígito del año
                                vlsTmp = vlsTmp & "  " & Mid(Format(fFact, "yyyy"), 4, 1) & Mid(campos(0), (campos(0).Length - 5), 6)
                                infoDet.NumeroPedimento = vlsTmp
                                infoAduanera.Add(infoDet)
                            End If
                        End If

                    Next

                    ' InformacionAduanera is set only when at least one entry was accepted.
                    If infoAduanera.Count() > 0 Then
                        vloConcepto.InformacionAduanera = infoAduanera.ToArray
                    End If
                End If

                '  Cuenta Predial

                '-------------------
                vlsTmp = pfwIni_Leer(sArchivoIni, "Receptor", "CuentaPredial", "")

                If vlsTmp <> "" Then
                    fProceso.ActualizarProgreso(8, "Cargando datos de los conceptos " & vliConceptos & " Cuenta Predial")

                    Dim oCuenta As ComprobanteConceptoCuentaPredial
                    oCuenta = New ComprobanteConceptoCuentaPredial
                    oCuenta.Numero = vlsTmp

                    vloConcepto.CuentaPredial = oCuenta

                End If

                ' A fresh list per concept, so the complements built below belong only to this
                ' concept's ComplementoConcepto; the ByRef variable is replaced once more before
                ' the invoice-level complements.
                complementoXML = New List(Of XmlElement)

                '  Facturas para cuenta de terceros

                If boPorCuentaTerceros Then

                    fProceso.ActualizarProgreso(8, "Cargando datos de los conceptos " & vliConceptos & " Por cuenta de Terceros")

                    ' pfCFD_Datos_PorCuentaTerceros turns the per-concept value into one
                    ' pipe-separated record.
                    vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "PorCuentaTerceros" & Format(vliConceptos - 1, "0"), "")

                    If vlsTmp <> "" Then
                        Dim vlsCadenaTerceros As String = pfCFD_Datos_PorCuentaTerceros(vlsTmp)
                        ' An empty record becomes "-" so Split yields a single element and the
                        ' length check below skips the complement.
                        If vlsCadenaTerceros = "" Then vlsCadenaTerceros = "-"
                        Dim vlsArregloTercero() As String = Split(vlsCadenaTerceros, "|", , CompareMethod.Text)

                        ' The record needs at least 22 fields. Fields 0-2 are version, RFC and
                        ' name, 3-12 the fiscal address, 13-16 two retention name/amount pairs,
                        ' and from 17 two transfer name/rate/amount triples.
                        If UBound(vlsArregloTercero) >= 21 Then

                            ' The flag is added only when the record passes the length check.
                            complementosCFDI = complementosCFDI Or ACE_CFDIv33.Complementos.PorCuentadeTerceros

                            Dim CfdiTerceros As PorCuentadeTerceros

                            CfdiTerceros = New PorCuentadeTerceros

                            CfdiTerceros.version = vlsArregloTercero(0)
                            CfdiTerceros.rfc = vlsArregloTercero(1)
                            CfdiTerceros.nombre = vlsArregloTercero(2)

                            Dim informacionFiscalTercero As New PorCuentadeTercerosInformacionFiscalTercero

                            informacionFiscalTercero.calle = CVTextoCfdi(vlsArregloTercero(3))
                            informacionFiscalTercero.noExterior = CVTextoCfdi(vlsArregloTercero(4))
                            informacionFiscalTercero.noInterior = CVTextoCfdi(vlsArregloTercero(5))
                            informacionFiscalTercero.colonia = CVTextoCfdi(vlsArregloTercero(6))
                            informacionFiscalTercero.localidad = CVTextoCfdi(vlsArregloTercero(7))
                            informacionFiscalTercero.referencia = CVTextoCfdi(vlsArregloTercero(8))
                            informacionFiscalTercero.municipio = CVTextoCfdi(vlsArregloTercero(9))
                            informacionFiscalTercero.estado = CVTextoCfdi(vlsArregloTercero(10))
                            informacionFiscalTercero.pais = CVTextoCfdi(vlsArregloTercero(11))
                            informacionFiscalTercero.codigoPostal = CVTextoCfdi(vlsArregloTercero(12))

                            CfdiTerceros.InformacionFiscalTercero = informacionFiscalTercero

                            ' The tax node exists only when at least one of the tax-name fields
                            ' 13, 15, 17 or 20 is filled.
                            If vlsArregloTercero(13) <> "" Or
                               vlsArregloTercero(15) <> "" Or
                               vlsArregloTercero(17) <> "" Or
                               vlsArregloTercero(20) <> "" Then

                                Dim impuestosTerceros As New PorCuentadeTercerosImpuestos

                                If vlsArregloTercero(13) <> "" Or
                                   vlsArregloTercero(15) <> "" Then

                                    Dim impuestosRetenidos As List(Of PorCuentadeTercerosImpuestosRetencion)
                                    impuestosRetenidos = New List(Of PorCuentadeTercerosImpuestosRetencion)

                                    Dim impuestoRetenidos As PorCuentadeTercerosImpuestosRetencion

                                    ' Visits fields 13 and 15; each non-empty name is followed by
                                    ' its amount in the next field.
                                    For vliCampos As Integer = 13 To 15 Step 2
                                        If vlsArregloTercero(vliCampos) <> "" Then
                                            impuestoRetenidos = New PorCuentadeTercerosImpuestosRetencion
                                            vlsTmp = vlsArregloTercero(vliCampos)
                                            ' Known tax names map to enum members; other text is
                                            ' assigned as is.
                                            Select Case vlsTmp
                                                Case "IVA"
                                                    impuestoRetenidos.impuesto = PorCuentadeTercerosImpuestosRetencionImpuesto.IVA
                                                Case "ISR"
                                                    impuestoRetenidos.impuesto = PorCuentadeTercerosImpuestosRetencionImpuesto.ISR
                                                Case Else
                                                    impuestoRetenidos.impuesto = vlsArregloTercero(vliCampos)
                                            End Select
                                            impuestoRetenidos.importe = vlsArregloTercero(vliCampos + 1)
                                            impuestosRetenidos.Add(impuestoRetenidos)
                                        End If
                                    Next

                                    impuestosTerceros.Retenciones = impuestosRetenidos.ToArray

                                End If

                                If vlsArregloTercero(17) <> "" Or
                                   vlsArregloTercero(20) <> "" Then

                                    Dim impuestosTraslados As List(Of PorCuentadeTercerosImpuestosTraslado)
                                    impuestosTraslados = New List(Of PorCuentadeTercerosImpuestosTraslado)

                                    Dim impuestoTraslado As PorCuentadeTercerosImpuestosTraslado

                                    ' Step 3 visits fields 17 and 20; each non-empty name is
                                    ' followed by rate then amount, e.g. IVA|0.16|160.00 at 17-19.
                                    ' Rate and amount go through CDec, so non-numeric text raises
                                    ' an exception.
                                    For vliCampos As Integer = 17 To 20 Step 3
                                        If vlsArregloTercero(vliCampos) <> "" Then
                                            impuestoTraslado = New PorCuentadeTercerosImpuestosTraslado

                                            vlsTmp = vlsArregloTercero(vliCampos)
                                            Select Case vlsTmp
                                                Case "IVA"
                                                    impuestoTraslado.impuesto = PorCuentadeTercerosImpuestosTrasladoImpuesto.IVA
                                                Case "IEPS"
                                                    impuestoTraslado.impuesto = PorCuentadeTercerosImpuestosTrasladoImpuesto.IEPS
                                                Case Else
                                                    impuestoTraslado.impuesto = vlsArregloTercero(vliCampos)
                                            End Select

                                            impuestoTraslado.tasa = CDec(vlsArregloTercero(vliCampos + 1))
                                            impuestoTraslado.importe = CDec(vlsArregloTercero(vliCampos + 2))

                                            impuestosTraslados.Add(impuestoTraslado)
                                        End If
                                    Next

                                    impuestosTerceros.Traslados = impuestosTraslados.ToArray

                                End If

                                ' Añadir a las facturas

                                CfdiTerceros.Impuestos = impuestosTerceros

                            End If

                            ' CFDI_CreaComplemento turns the complement object into an XmlElement,
                            ' which is collected for this concept's ComplementoConcepto.
                            complementoConcepto = CFDI_CreaComplemento(ACE_CFDIv33.CFDI_Complementos.PorCuentadeTerceros,
                                               CfdiTerceros,
                                               prefix_add)

                            complementoXML.Add(complementoConcepto)

                            ' recuperar el Schema
                            schemaCFDI = CVTextoSchema(schemaCFDI,
                                                        prefix_add)

                        End If 'de longitud mínima

                    End If

                End If

                ' -----------------------------------------
                '  Complemento de Instituciones Educativas
                ' -----------------------------------------

                If boCompl_IEDU Then
                    sError = "Complemento no relacionado. IEDU"

                    fProceso.ActualizarProgreso(8, "Cargando datos de los conceptos " & vliConceptos & " IEDU")

                    Dim strPedimentoAduanal As String
                    ' Unlike the other concept keys, this key uses two digits: the first concept
                    ' reads Compl_IEDU_00.
                    strPedimentoAduanal = "Compl_IEDU_" & Format(vliConceptos - 1, "00")

                    vlsTmp = pfwIni_LeerGrupo(sArchivoIni, vlsCadena, strPedimentoAduanal, "")

                    If vlsTmp <> "" Then

                        ' The flag is added only when the concept actually has a value.
                        complementosCFDI = complementosCFDI Or ACE_CFDIv33.Complementos.InstEducativas

                        ' The value is split on "||" and read in groups of six: the first element
                        ' of each group is not read, and the next five are student name, CURP,
                        ' level, RVOE authorization and payer RFC. Each group becomes its own
                        ' complement element, and a trailing group of fewer than six parts makes
                        ' the index reads raise an exception.
                        Dim aDatosIedu() As String = Split(vlsTmp, "||", , CompareMethod.Text)

                        For e As Integer = 0 To UBound(aDatosIedu) Step 6

                            ' The complement version is fixed in code.
                            Dim iedu As New instEducativas
                            iedu.version = "1.0"
                            iedu.nombreAlumno = CVTextoCfdi(aDatosIedu(e + 1))
                            iedu.CURP = CVTextoCfdi(aDatosIedu(e + 2))

                            ' The level is matched on the lowered text, so several spellings map
                            ' to one member, e.g. "Preparatoria" becomes
                            ' BachilleratoOSuEquivalente.
                            Select Case aDatosIedu(e + 3).ToLower
                                Case "preescolar"
                                    iedu.nivelEducativo = instEducativasNivelEducativo.preescolar
                                Case "primaria"
                                    iedu.nivelEducativo = instEducativasNivelEducativo.primaria
                                Case "secundaria"
                                    iedu.nivelEducativo = instEducativasNivelEducativo.secundaria
                                Case "bachillerato", "preparatoria", "prepa", "BachilleratoOSuEquivalente".ToLower, "Bachillerato o su equivalente".ToLower
                                    iedu.nivelEducativo = instEducativasNivelEducativo.BachilleratoOSuEquivalente
                                Case "ProfesionalTécnico".ToLower, "ProfesionalTecnico".ToLower, "profesional", "tecnico"
                                    iedu.nivelEducativo = instEducativasNivelEducativo.ProfesionalTécnico
                                Case Else
                                    ' An unknown level throws. This block is outside the Try
                                    ' further down, so the exception leaves the function with
                                    ' sError still "Complemento no relacionado. IEDU".
                                    Throw New Exception(String.Format("No se puede localizar la Institución Educativa : {0}.", aDatosIedu(e + 3)))
                            End Select

                            iedu.autRVOE = CVTextoCfdi(aDatosIedu(e + 4))
                            iedu.rfcPago = CVTextoCfdi(aDatosIedu(e + 5))

                            ' preparar el complemento
                            complementoConcepto = CFDI_CreaComplemento(ACE_CFDIv33.CFDI_Complementos.InstEducativas,
                                                iedu,
                                                prefix_add
                                                )

                            complementoXML.Add(complementoConcepto)

                            ' recuperar el Schema
                            schemaCFDI = CVTextoSchema(schemaCFDI,
                                                        prefix_add)

                        Next

                    End If
                End If

                ' -----------------------------------
                '  Complemento de Vehículo Usado
                ' ----------------------------------

                If boComplAA Then

                    sError = "Complemento Vehículo Usado"

                    fProceso.ActualizarProgreso(8, "Cargando datos de los conceptos " & vliConceptos & " Vehículo Usado")

                    ' A True result from the helper aborts the build, returning False with the
                    ' sError the helper left; the helper also receives the concept number.
                    If pfrCFDI_Complementos_VehiculoUsado(complementoXML, prefix_add, schemaCFDI, complementosCFDI,
                                        ACE_CFDI40.ACE_CFDIv40.Complementos.Ninguno, vliConceptos, sError) Then
                        Return False
                    End If

                    ' The flag is added after the helper call returns without aborting.
                    complementosCFDI = complementosCFDI Or ACE_CFDIv33.Complementos.VehiculoUsado

                End If

                ' The concept's ComplementoConcepto is set only when at least one element was
                ' collected for it.
                If Not IsNothing(complementoXML) Then
                    If complementoXML.Count > 0 Then
                        Dim complementoDelConcepto As New ComprobanteConceptoComplementoConcepto

                        complementoDelConcepto.Any = complementoXML.ToArray
                        vloConcepto.ComplementoConcepto = complementoDelConcepto
                    End If
                End If

                '  Cerrar el concepto

                conceptos.Add(vloConcepto)

            Next

            ' ------------------------------------
            '  Recuperar el acumulado de los Conceptos
            sError = "Error al cargar los datos del acumulado de los conceptos"
            fProceso.ActualizarProgreso(15, "Cargando datos del Acumulado de Conceptos")
            ' Concepts keep the INI order.
            comprobante.Conceptos = conceptos.ToArray

            ' -----------------------
            '  Impuestos Detalle 
            ' -----------------------

            pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos de los Impuestos", True)

            sError = "Error al cargar los datos del impuestos, totales"
            fProceso.ActualizarProgreso(16, "Cargando datos del total de los impuestos")

            ' The global tax block runs when Impuestos/Traslados is positive or, failing that,
            ' when Impuestos/Retenciones is positive; e.g. Traslados=0 with Retenciones=2 still
            ' enters.
            Dim vliTraslados_Ret As Integer = 0
            vlsCadena = "Impuestos"

            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "Traslados", "")
            If IsNumeric(vlsTmp) Then
                vliTraslados_Ret = CLng(vlsTmp)
            Else
                vliTraslados_Ret = 0
            End If

            If vliTraslados_Ret <= 0 Then
                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "Retenciones", "")
                If IsNumeric(vlsTmp) Then
                    vliTraslados_Ret = CLng(vlsTmp)
                Else
                    vliTraslados_Ret = 0
                End If
            End If


            If vliTraslados_Ret > 0 Then

                ' Nodo_Impuestos records whether anything went into cfdImpuestos; the node is
                ' attached to the comprobante only when this ends True.
                Dim Nodo_Impuestos As Boolean

                Nodo_Impuestos = False

                sError = "Error al cargar los datos del impuestos, retenciones"

                Dim cfdImpuestos As ComprobanteImpuestos

                cfdImpuestos = New ComprobanteImpuestos

                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TotalImpuestosRetenidos", "")

                ' Retentions are handled only when TotalImpuestosRetenidos is given; that total
                ' alone makes the node count as filled, even with a retention row count of zero.
                If vlsTmp <> "" Then

                    cfdImpuestos.TotalImpuestosRetenidos = CDec(vlsTmp)
                    cfdImpuestos.TotalImpuestosRetenidosSpecified = True

                    Nodo_Impuestos = True

                    vliTraslados_Ret = 0

                    vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "Retenciones", "")
                    If IsNumeric(vlsTmp) Then
                        vliTraslados_Ret = CLng(vlsTmp)
                    Else
                        vliTraslados_Ret = 0
                    End If

                    If vliTraslados_Ret > 0 Then

                        Dim cfdImp_Ret As List(Of ComprobanteImpuestosRetencion)
                        Dim cfdImp_Det_Ret As ComprobanteImpuestosRetencion
                        Dim vliUltimoRenglon As Integer

                        cfdImp_Ret = New List(Of ComprobanteImpuestosRetencion)

                        vliUltimoRenglon = vliTraslados_Ret - 1

                        For vliTraslados As Integer = 0 To vliUltimoRenglon

                            sError = "Error al cargar los datos del impuestos, retenciones (" & vliTraslados & ")"

                            cfdImp_Det_Ret = New ComprobanteImpuestosRetencion
                            ' Global retention keys use one unpadded digit (RetClave0, rsttotal0),
                            ' while the global transfer keys below use two (TrasladoClave00).
                            cfdImp_Det_Ret.Impuesto = pfwIni_Leer(sArchivoIni, vlsCadena, "RetClave" & Format(vliTraslados, "0"), "")
                            ' A missing amount leaves CDec with empty text, which raises an
                            ' exception that nothing in this part catches.
                            cfdImp_Det_Ret.Importe = CDec(pfwIni_Leer(sArchivoIni, vlsCadena, "rsttotal" & Format(vliTraslados, "0"), ""))
                            cfdImp_Ret.Add(cfdImp_Det_Ret)

                        Next

                        cfdImpuestos.Retenciones = cfdImp_Ret.ToArray()

                    End If
                End If

                sError = "Error al cargar los datos del impuestos, traslados"

                ' The total is kept in vlsTotalImpuestosTrasladados because vlsTmp is reused for
                ' the counts.
                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TotalImpuestosTrasladados", "")
                Dim vlsTotalImpuestosTrasladados As String
                vlsTotalImpuestosTrasladados = vlsTmp

                If vlsTmp <> "" Then

                    vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "Traslados", "")
                    vliTraslados_Ret = 0
                    If IsNumeric(vlsTmp) Then
                        vliTraslados_Ret = CLng(vlsTmp)
                    Else
                        vliTraslados_Ret = 0
                    End If

                    ' Exempt case: a single transfer whose total is exactly "0.00" and whose
                    ' TrasladoClave00 is empty is treated as no transfers. Example: Traslados=1,
                    ' total 0.00, empty key gives count 0 and no Traslados node. "0" or "0.000"
                    ' does not match the text test.
                    If vliTraslados_Ret = 1 Then
                        'Exento
                        vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TotalImpuestosTrasladados", "")
                        If vlsTmp = "0.00" Then 'Exento 
                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoClave00", "")
                            If vlsTmp = "" Then
                                vliTraslados_Ret = 0
                            End If
                        End If
                    End If

                    If vliTraslados_Ret > 0 Then
                        Nodo_Impuestos = True

                        ' The transfer total is written unless there is exactly one row and its
                        ' TrasladoFactor00 is "Exento"; that single exempt row is still listed
                        ' below, just without the total.
                        If vliTraslados_Ret > 1 Or pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoFactor00", "") <> "Exento" Then

                            cfdImpuestos.TotalImpuestosTrasladados = CDec(vlsTotalImpuestosTrasladados)
                            cfdImpuestos.TotalImpuestosTrasladadosSpecified = True
                        End If

                        Dim cfdImp_Tra As List(Of ComprobanteImpuestosTraslado)
                        Dim cfdImp_Det_Tra As ComprobanteImpuestosTraslado
                        Dim vliUltimoRenglon As Integer

                        cfdImp_Tra = New List(Of ComprobanteImpuestosTraslado)

                        vliUltimoRenglon = vliTraslados_Ret - 1

                        For vliTraslados As Integer = 0 To vliUltimoRenglon

                            sError = "Error al cargar los datos del impuestos, traslados (" & vliTraslados & ")"

                            cfdImp_Det_Tra = New ComprobanteImpuestosTraslado
                            cfdImp_Det_Tra.Impuesto = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoClave" & Format(vliTraslados, "00"), "")

                            cfdImp_Det_Tra.TipoFactor = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoFactor" & Format(vliTraslados, "00"), "")

                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoTasaOCuota" & Format(vliTraslados, "00"), "")

                            ' When TrasladoTasaOCuota is absent, the TrasladoTasa key is read as a
                            ' percentage: 16 becomes 0.16, while 0.16 stays 0.16 because only
                            ' values above 1 are divided. If both keys are absent, TasaOCuota
                            ' keeps its default.
                            If vlsTmp = "" Then
                                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoTasa" & Format(vliTraslados, "00"), "")

                                If vlsTmp <> "" Then
                                    Dim decTasaOCuota As Decimal
                                    decTasaOCuota = Decimal.Parse(vlsTmp)
                                    If decTasaOCuota > 1 Then
                                        decTasaOCuota = decTasaOCuota / 100
                                    End If
                                    cfdImp_Det_Tra.TasaOCuota = decTasaOCuota
                                End If
                            Else
                                cfdImp_Det_Tra.TasaOCuota = CDec(vlsTmp)
                            End If

                            vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TrasladoImporte" & Format(vliTraslados, "00"), "")

                            ' Importe is set only when its key is present.
                            If vlsTmp <> "" Then
                                cfdImp_Det_Tra.Importe = CDec(vlsTmp)
                            End If

                            cfdImp_Tra.Add(cfdImp_Det_Tra)

                        Next

                        cfdImpuestos.Traslados = cfdImp_Tra.ToArray()

                    End If
                End If

                ' If neither retentions nor transfers produced data, comprobante.Impuestos stays
                ' unset even though a count was positive.
                If Nodo_Impuestos Then
                    comprobante.Impuestos = cfdImpuestos
                End If

            End If

            sError = "Error al cargar los datos del Complemento CFDI"

            ' ---------------------------
            '  Complementos de los Impuestos
            ' ---------------------------

            pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos de los Complementos", True)

            fProceso.ActualizarProgreso(17, "Cargando datos de los Complementos del CFDI")

            ' Concept-level complements are already attached, so the list is replaced to collect
            ' invoice-level complements from here on.
            complementoXML = New List(Of XmlElement)

            ' boImpLocales becomes True when either the local retention or the local transfer
            ' count is positive. It is assigned only when a count is numeric, so with neither key
            ' it keeps its prior module-level value.
            vlsTmp = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "Retenciones", "")
            If vlsTmp <> "" And IsNumeric(vlsTmp) Then boImpLocales = ((CLng(vlsTmp) > 0))
            If Not boImpLocales Then
                vlsTmp = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "Traslados", "")
                If vlsTmp <> "" And IsNumeric(vlsTmp) Then boImpLocales = ((CLng(vlsTmp) > 0))
            End If

            ' Each complement flag comes from an exact text or a prefix, e.g. Compl_CE must begin
            ' with "Compl_CE||1.1" and INE with "1.1"; any other version leaves the complement
            ' off.
            vlsTmp = pfwIni_Leer(sArchivoIni, "CFDI", "Nomina", "-")
            boNomina_11 = (vlsTmp = "NM")

            vlsTmp = pfwIni_Leer(sArchivoIni, "CFDI", "Nomina_1.2", "-")
            boNomina_12 = (vlsTmp = "NM")

            vlsTmp = pfwIni_Leer(sArchivoIni, "CFDI", "Notarios", "-")
            boNotarios = (vlsTmp = "NP")

            vlsTmp = pfwIni_Leer(sArchivoIni, "Complementos", "INE", "-")
            boCompl_INE = (Mid(vlsTmp, 1, 3) = "1.1")

            vlsTmp = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_CE", "-")
            boCompl_CE = (Mid(vlsTmp, 1, 13) = "Compl_CE||1.1")

            vlsTmp = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_COC", "-")
            boCompl_COC = (Mid(vlsTmp, 1, 14) = "Compl_COC||1.0")

            vlsTmp = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_Donat", "-")
            boCompl_Donat = (Mid(vlsTmp, 1, 16) = "Compl_Donat||1.1")

            vlsTmp = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_LeyFiscal", "-")
            boCompl_LeyFiscal = (Mid(vlsTmp, 1, 20) = "Compl_LeyFiscal||1.0")

            ' One Version key selects at most one Carta Porte variant, since it can equal only one
            ' of the three texts.
            vlsTmp = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_DatosGenerales", "Version", "-")
            boCompl_CartaPorte = (vlsTmp = "2.0")
            boCompl_CartaPorte30 = (vlsTmp = "3.0")
            boCompl_CartaPorte31 = (vlsTmp = "3.1")

            ' ACE/TipoDoc equal to PA turns on the payment receipt complement.
            vlsTmp = pfwIni_Leer(sArchivoIni, "ACE", "TipoDoc", "-")
            boPA_CFDI = (vlsTmp = "PA")

            ' ------------------------
            '   Complementos de Impuestos Locales
            ' ------------------------


            If boImpLocales Then
                sError = "Error al cargar los datos del complemento Impuestos Locales"

                fProceso.ActualizarProgreso(18, "Cargando datos de los Complementos del CFDI")

                Dim impLocales As ImpuestosLocales

                vlsCadena = "IMP_LOCALES"

                impLocales = New ImpuestosLocales
                ' The local-taxes version is fixed in code.
                impLocales.version = "1.0"

                ' Missing totals default to 0.00 so CDec does not fail on empty text.
                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TotaldeRetenciones", "")
                If vlsTmp = "" Then vlsTmp = "0.00"
                impLocales.TotaldeRetenciones = CDec(vlsTmp)

                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "TotaldeTraslados", "")
                If vlsTmp = "" Then vlsTmp = "0.00"
                impLocales.TotaldeTraslados = CDec(vlsTmp)

                sError = "Error al cargar los datos del complemento Impuestos Locales, Retenciones Locales"

                ' vliTraslados_Ret is reused as the local retention count; local keys are
                ' one-based and unpadded, e.g. ImpLoc1, Tasa1 and Importe1 for the first row.
                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "Retenciones", "")
                If IsNumeric(vlsTmp) Then
                    vliTraslados_Ret = CLng(vlsTmp)
                Else
                    vliTraslados_Ret = 0
                End If

                If vliTraslados_Ret > 0 Then
                    'Impuestos del emisor
                    Dim locRetenida As List(Of ImpuestosLocalesRetencionesLocales)
                    Dim vloRetLocal As ImpuestosLocalesRetencionesLocales

                    locRetenida = New List(Of ImpuestosLocalesRetencionesLocales)

                    For vliTraslados As Integer = 1 To vliTraslados_Ret

                        sError = "Error al cargar los datos del Complemento Impuestos Locales, retenciones (" & vliTraslados & ")"

                        vloRetLocal = New ImpuestosLocalesRetencionesLocales
                        vloRetLocal.ImpLocRetenido = pfwIni_Leer(sArchivoIni, vlsCadena, "ImpLoc" & Format(vliTraslados, "0"), "")
                        vloRetLocal.TasadeRetencion = CDec(pfwIni_Leer(sArchivoIni, vlsCadena, "Tasa" & Format(vliTraslados, "0"), ""))
                        vloRetLocal.Importe = CDec(pfwIni_Leer(sArchivoIni, vlsCadena, "Importe" & Format(vliTraslados, "0"), ""))
                        locRetenida.Add(vloRetLocal)
                    Next

                    impLocales.RetencionesLocales = locRetenida.ToArray
                End If

                ' Impuestos Traslados
                sError = "Error al cargar los datos del complemento Impuestos Locales, Traslados Locales"

                ' Local transfer rows use T-prefixed keys: TImpLoc1, TTasa1, TImporte1 for the
                ' first row.
                vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "Traslados", "")

                If IsNumeric(vlsTmp) Then
                    vliTraslados_Ret = CLng(vlsTmp)
                Else
                    vliTraslados_Ret = 0
                End If

                If vliTraslados_Ret > 0 Then

                    Dim locTrasladado As List(Of ImpuestosLocalesTrasladosLocales)
                    Dim vloTrasLocal As ImpuestosLocalesTrasladosLocales

                    locTrasladado = New List(Of ImpuestosLocalesTrasladosLocales)

                    For vliTraslados As Integer = 1 To vliTraslados_Ret

                        sError = "Error al cargar los datos del Complemento Impuestos Locales, retenciones (" & vliTraslados & ")"

                        vloTrasLocal = New ImpuestosLocalesTrasladosLocales
                        vloTrasLocal.ImpLocTrasladado = pfwIni_Leer(sArchivoIni, vlsCadena, "TImpLoc" & Format(vliTraslados, "0"), "")
                        vloTrasLocal.TasadeTraslado = CDec(pfwIni_Leer(sArchivoIni, vlsCadena, "TTasa" & Format(vliTraslados, "0"), ""))
                        vloTrasLocal.Importe = CDec(pfwIni_Leer(sArchivoIni, vlsCadena, "TImporte" & Format(vliTraslados, "0"), ""))
                        locTrasladado.Add(vloTrasLocal)
                    Next

                    impLocales.TrasladosLocales = locTrasladado.ToArray

                End If

                ' The local-taxes element is built and added even when only the totals were read.
                complementosCFDI = complementosCFDI Or ACE_CFDIv33.Complementos.ImpuestosLocales

                complementoConcepto = CFDI_CreaComplemento(ACE_CFDIv33.CFDI_Complementos.ImpuestosLocales,
                                                impLocales,
                                                prefix_add)
                complementoXML.Add(complementoConcepto)

                ' recuperar el Schema
                schemaCFDI = CVTextoSchema(schemaCFDI,
                                                prefix_add)

            End If

            ' Only the invoice-level complements below run inside this Try; any exception becomes
            ' a False return with its message appended to the current sError.
            Try

                If boNomina_11 Then
                    sError = "Complemento no relacionado. Nómina 11"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Nómina 11")

                    ' Payroll 1.1 is always refused: its flag makes the function return False with
                    ' this label. Because of the ElseIf, 1.2 is handled only when 1.1 is off.
                    Return False

                ElseIf boNomina_12 Then
                    sError = "Error en el Complemento Nómina 12"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Nómina 12")
                    ' Each helper receives the shared element list, prefix, schema and flags; a
                    ' True result aborts the build with False and the helper's sError.
                    If pfrCFDI_Complementos_Nomina12(complementoXML, prefix_add, schemaCFDI, complementosCFDI, 0, sError) Then
                        Return False
                    End If
                End If

                ' ------------------------
                '  Complemento de Notarias Públicas
                ' ------------------------
                If boNotarios Then
                    sError = "Error en el Complemento Notarios Públicos"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Notarios Públicos")
                    ' The helpers run in this fixed order, which also sets the order of their
                    ' elements in the invoice-level list.
                    If pfrCFDI_Complementos_NotariosPublicos(complementoXML, prefix_add, schemaCFDI, complementosCFDI, 0, sError) Then
                        Return False
                    End If
                End If

                ' ------------------------
                ' Complemento para INE 
                ' ------------------------
                If boCompl_INE Then
                    sError = "Error en el Complemento INE"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento INE")
                    If pfrCFDI_Complementos_INE(complementoXML, prefix_add, schemaCFDI, complementosCFDI, 0, sError) Then
                        Return False
                    End If
                End If

                ' ------------------------
                ' Comercio Exterior
                ' ------------------------

                If boCompl_CE Then
                    sError = "Error en el Complemento Comercio Exterior"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Comercio Exterior")
                    If pfrCFDI_Complementos_ComercioExterior(complementoXML, prefix_add, schemaCFDI, complementosCFDI, 0, sError) Then
                        Return False
                    End If
                End If


                ' ----------------------------
                ' Servicio Parciales de Construcción
                ' ----------------------------
                If boCompl_COC Then
                    sError = "Error en el Complemento Servicio Parciales de Construcción"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Servicio Parciales de Construcción")
                    If pfrCFDI_Complementos_ParcialesCostrucción(complementoXML, prefix_add, schemaCFDI, complementosCFDI, 0, sError) Then
                        Return False
                    End If
                End If

                ' ----------------------------
                ' Leyendas Fiscales
                ' ----------------------------
                If boCompl_LeyFiscal Then
                    sError = "Error en el Complemento Leyendas Fiscales"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Leyendas Fiscales")
                    If pfrCFDI_Complementos_LeyendasFiscales(complementoXML, prefix_add, schemaCFDI, complementosCFDI, 0, sError) Then
                        Return False
                    End If
                End If


                ' ------------------------
                '  Complemento de Donatarias
                ' ------------------------
                If boCompl_Donat Then
                    sError = "Error en el Complemento Donatarias"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Donatarias")

                    complementosCFDI = complementosCFDI Or ACE_CFDIv33.Complementos.Donatarias
                    ' The whole Donatarias record is read from the same key that set the flag.
                    vlsTmp = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_Donat", "")

                    If vlsTmp = "" Then
                        sError = sError & ", sin valores del complemento"
                        Return False
                    End If

                    Dim vls_CFD_Donatarias() As String

                    vls_CFD_Donatarias = Split(vlsTmp, "||")

                    ' The record needs at least five "||" parts and must start with Compl_Donat.
                    ' Part 1 is the version, 2 the authorization number, 3 the authorization date
                    ' converted by CVFechaAMD and 4 the legend; extra parts are ignored.
                    If vls_CFD_Donatarias.Length < 5 Or
                        vls_CFD_Donatarias(0) <> "Compl_Donat" Then

                        sError = sError & ", sin valores del complemento o datos incorrectos"
                        Return False
                    End If

                    sError = "Error al cargar los datos del complemento Donatarias"

                    Dim cfdDonatarias As New Donatarias

                    cfdDonatarias.version = vls_CFD_Donatarias(1)
                    cfdDonatarias.noAutorizacion = vls_CFD_Donatarias(2)
                    cfdDonatarias.fechaAutorizacion = CVFechaAMD(vls_CFD_Donatarias(3))
                    cfdDonatarias.leyenda = vls_CFD_Donatarias(4)

                    complementosCFDI = complementosCFDI Or ACE_CFDIv33.Complementos.Donatarias

                    Dim complementoDonatarias As XmlElement
                    complementoDonatarias = CFDI_CreaComplemento(ACE_CFDIv33.CFDI_Complementos.Donatarias,
                                                            cfdDonatarias,
                                                            prefix_add)

                    ' The Donatarias element joins the invoice-level list after any elements added
                    ' by earlier helpers.
                    complementoXML.Add(complementoDonatarias)

                    ' recuperar el Schema
                    schemaCFDI = CVTextoSchema(schemaCFDI,
                                                    prefix_add)


                End If

                '  -----------------------------
                '  Carta de Porte v 2.0
                If boCompl_CartaPorte Then

                    sError = "Error en el Complemento Carta de Porte"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Carta de Porte")

                    ' The 2.0 helper takes an extra flags argument, passed the CFDI 4.0 Ninguno
                    ' value; it aborts the build the same way as the other helpers.
                    If pfrCFDI_Complementos_CartaPorte20(complementoXML, prefix_add, schemaCFDI, complementosCFDI, ACE_CFDI40.ACE_CFDIv40.Complementos.Ninguno, sError) Then
                        Return False
                    End If

                End If

                ' -----------------------------
                ' Carta Porte 3.0
                ' -----------------------------

                If boCompl_CartaPorte30 Then

                    sError = "Error en el Complemento Carta de Porte v 3.0"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Carta de Porte v 3.0")

                    ' The 3.0 and 3.1 helpers are called through CFDI_Complementos and take no
                    ' extra flags argument.
                    If ACE_CFDI.CFDI_Complementos.pfrCFDI_Complementos_CartaPorte30(complementoXML, prefix_add, schemaCFDI, complementosCFDI, sError) Then
                        Return False
                    End If

                End If

                ' -----------------------------
                ' Carta Porte 3.1
                ' -----------------------------

                If boCompl_CartaPorte31 Then

                    sError = "Error en el Complemento Carta de Porte v 3.0"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Carta de Porte v 3.0")

                    If ACE_CFDI.CFDI_Complementos.pfrCFDI_Complementos_CartaPorte31(complementoXML, prefix_add, schemaCFDI, complementosCFDI, sError) Then
                        Return False
                    End If

                End If


                ' -----------------------
                '   Complemento de Recibo de Pago
                ' -----------------------
                If boPA_CFDI Then
                    sError = "Error en el Complemento Recibo Electrónico de Pago"

                    fProceso.ActualizarProgreso(39, "Cargando datos del complemento Recibo Electrónico de Pago")

                    ' The Pagos flag is added here and again after the element is built; the
                    ' second Or has no further effect.
                    complementosCFDI = complementosCFDI Or ACE_CFDIv33.Complementos.Pagos

                    vlsCadena = "CFDI_Pago"
                    ' The related-document count is read from the key that shares the section's
                    ' name, e.g. CFDI_Pago=3 inside the CFDI_Pago section; missing or non-numeric
                    ' text gives 0 documents.
                    vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, vlsCadena, "")
                    Dim ParcialidadesPago As Long = 0
                    If vlsTmp <> "" And IsNumeric(vlsTmp) Then
                        ParcialidadesPago = CLng(vlsTmp)
                    End If
                    sError = "Error al cargar los datos del complemento Pago de CFDI"

                    Dim recPago As New Pagos

                    recPago.Version = pfwIni_Leer(sArchivoIni, vlsCadena, "Version", "")

                    ' cambio para atender conciliación bancaria 02 sep 2022

                    Dim vlaPagos As List(Of PagosPago) = New List(Of PagosPago)
                    Dim vloPago As PagosPago

                    ' Exactly one Pago is built per receipt, and every related document below
                    ' hangs from it.
                    vloPago = New PagosPago()

                    vloPago.FechaPago = pfwIni_Leer(sArchivoIni, vlsCadena, "FechaPago", "")
                    vloPago.FormaDePagoP = pfwIni_Leer(sArchivoIni, vlsCadena, "FormaDePagoP", "")
                    vloPago.MonedaP = pfwIni_Leer(sArchivoIni, vlsCadena, "MonedaP", "")
                    vloPago.TipoCambioP = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "TipoCambioP", ""))
                    ' TipoCambioP is written when it is not negative and the pair is not MXN at
                    ' rate 1: MXN at 1 is omitted, USD at 18.5 is written.
                    vloPago.TipoCambioPSpecified = (vloPago.TipoCambioP >= 0 And
                                                    (vloPago.MonedaP <> "MXN" Or
                                                     vloPago.TipoCambioP <> 1))

                    ' Monto is taken as written.
                    vloPago.Monto = pfwIni_Leer(sArchivoIni, vlsCadena, "Monto", "")

                    vloPago.NumOperacion = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "NumOperacion", ""))

                    vloPago.RfcEmisorCtaOrd = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "RfcEmisorCtaOrd", ""))
                    vloPago.NomBancoOrdExt = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "NomBancoOrdExt", ""))
                    vloPago.CtaOrdenante = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "CtaOrdenante", ""))
                    vloPago.RfcEmisorCtaBen = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "RfcEmisorCtaBen", ""))
                    vloPago.CtaBeneficiario = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "CtaBeneficiario", ""))

                    vloPago.TipoCadPago = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "TipoCadPago", ""))
                    ' TipoCadPago follows the TipoCambio rule: written when nonzero or when the
                    ' raw text is accepted by CVTextoCfdiEspecificado.
                    vloPago.TipoCadPagoSpecified = (vloPago.TipoCadPago <> 0 OrElse
                                                    CVTextoCfdiEspecificado(pfwIni_Leer(sArchivoIni, vlsCadena, "TipoCadPago", "")))

                    vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "CertPago", "")
                    ' CertPago and SelloPago are stored as the UTF-8 bytes of the INI text; empty
                    ' or "-" leaves them unset.
                    If vlsTmp <> "" And vlsTmp <> "-" Then vloPago.CertPago = UTF8Encoding.UTF8.GetBytes(vlsTmp)
                    vloPago.CadPago = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "CadPago", ""))
                    vlsTmp = pfwIni_Leer(sArchivoIni, vlsCadena, "SelloPago", "")
                    If vlsTmp <> "" And vlsTmp <> "-" Then vloPago.SelloPago = UTF8Encoding.UTF8.GetBytes(vlsTmp)


                    Dim vlaPagoDoctoRelacionado As List(Of PagosPagoDoctoRelacionado) = New List(Of PagosPagoDoctoRelacionado)
                    Dim vloPagoDoctoRelacionado As PagosPagoDoctoRelacionado

                    ' Related documents come from the sections CFDI_Pago_00, CFDI_Pago_01 and so
                    ' on. vlsCadena is overwritten each time, so after the loop it no longer names
                    ' the payment section.
                    For vliParcialidades As Long = 0 To ParcialidadesPago - 1

                        vlsCadena = "CFDI_Pago_" & Format(vliParcialidades, "00")

                        vloPagoDoctoRelacionado = New PagosPagoDoctoRelacionado()

                        vloPagoDoctoRelacionado.IdDocumento = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "IdDocumento", ""))

                        vloPagoDoctoRelacionado.Serie = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "Serie", ""))

                        vloPagoDoctoRelacionado.Folio = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "Folio", ""))

                        vloPagoDoctoRelacionado.MonedaDR = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "MonedaDR", ""))

                        vloPagoDoctoRelacionado.TipoCambioDR = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "TipoCambioDR", ""))
                        ' TipoCambioDR and the three amounts below follow the same rule: written
                        ' when nonzero or when the raw text is accepted by
                        ' CVTextoCfdiEspecificado.
                        vloPagoDoctoRelacionado.TipoCambioDRSpecified = (vloPagoDoctoRelacionado.TipoCambioDR <> 0 OrElse
                                                                        CVTextoCfdiEspecificado(pfwIni_Leer(sArchivoIni, vlsCadena, "TipoCambioDR", "")))

                        vloPagoDoctoRelacionado.MetodoDePagoDR = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "MetodoDePagoDR", ""))

                        vloPagoDoctoRelacionado.NumParcialidad = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "NumParcialidad", ""))

                        vloPagoDoctoRelacionado.ImpSaldoAnt = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "ImpSaldoAnt", ""))
                        vloPagoDoctoRelacionado.ImpSaldoAntSpecified = (vloPagoDoctoRelacionado.ImpSaldoAnt <> 0 OrElse
                                                                        CVTextoCfdiEspecificado(pfwIni_Leer(sArchivoIni, vlsCadena, "ImpSaldoAnt", "")))

                        vloPagoDoctoRelacionado.ImpPagado = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "ImpPagado", ""))
                        vloPagoDoctoRelacionado.ImpPagadoSpecified = (vloPagoDoctoRelacionado.ImpPagado <> 0 OrElse
                                                                        CVTextoCfdiEspecificado(pfwIni_Leer(sArchivoIni, vlsCadena, "ImpPagado", "")))

                        vloPagoDoctoRelacionado.ImpSaldoInsoluto = CVTextoCfdi(pfwIni_Leer(sArchivoIni, vlsCadena, "ImpSaldoInsoluto", ""))
                        vloPagoDoctoRelacionado.ImpSaldoInsolutoSpecified = (vloPagoDoctoRelacionado.ImpSaldoInsoluto <> 0 OrElse
                                                                        CVTextoCfdiEspecificado(pfwIni_Leer(sArchivoIni, vlsCadena, "ImpSaldoInsoluto", "")))

                        vlaPagoDoctoRelacionado.Add(vloPagoDoctoRelacionado)


                    Next

                    ' The related documents are attached even when the list is empty, giving an
                    ' empty DoctoRelacionado array.
                    vloPago.DoctoRelacionado = vlaPagoDoctoRelacionado.ToArray

                    vlaPagos.Add(vloPago)

                    recPago.Pago = vlaPagos.ToArray

                    complementosCFDI = complementosCFDI Or ACE_CFDIv33.Complementos.Pagos

                    complementoConcepto = CFDI_CreaComplemento(ACE_CFDIv33.CFDI_Complementos.Pagos,
                                                recPago,
                                                prefix_add)
                    ' The payment element is added last, after every other invoice-level
                    ' complement.
                    complementoXML.Add(complementoConcepto)

                    ' recuperar el Schema
                    schemaCFDI = CVTextoSchema(schemaCFDI,
                                                    prefix_add)
                End If

            Catch ex As Exception
                ' The exception message is appended after a line break to the step label, e.g.
                ' "Error en el Complemento INE" followed by "Error: " and the message.
                sError = sError & Environment.NewLine() & "Error: " & ex.Message()
                Return False
            End Try

            '  Recuperar el acumulado de los complementos del cfdi
            sError = "Error al cargar los datos del acumulado de los complementos del CFDI"
            fProceso.ActualizarProgreso(39, "Cargando datos del acumulado de los Complementos del CFDI")

            ' complementoXML was given a new list above, so this branch always runs, and
            ' Complemento is set with whatever invoice-level elements were collected, possibly
            ' none.
            If Not IsNothing(complementoXML) Then
                Dim complementoComprobante As New ComprobanteComplemento

                complementoComprobante.Any = complementoXML.ToArray

                Dim complementos As New List(Of ComprobanteComplemento)
                complementos.Add(complementoComprobante)
                comprobante.Complemento = complementos.ToArray

            End If

            ' Reaching here means every stage finished; sError still holds the last label and
            ' carries no meaning on a True return.
            Return True
        End If

    End Function


#End Region

End Module
End Namespace
