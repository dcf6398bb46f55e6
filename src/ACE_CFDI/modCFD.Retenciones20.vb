Imports ACE_CFDI.modACE_Comun
Imports ACE_CFDI40.ACE_CFDIv40
Imports ACE_Timbrado
Imports ACE_Timbrado.Retenciones20
Imports ACE_Util
Imports Newtonsoft.Json

Imports System.Web.Services
Imports System.Xml
Imports Chilkat


Namespace ACE_CFDI
Partial Module modCFD
    ''' <summary>
    ''' Path of the INI file that every pfwIni_Leer and pfwIni_Guardar call in
    ''' pfrCFDIv40_Retenciones20 reads from and writes to, so it must be set before that function
    ''' runs.
    ''' </summary>
    Public sArchivoIni As String
    ''' <summary>
    ''' Full path of the output XML, built by pfrCFDIv40_Retenciones20 from the ACE/NomArchivo
    ''' setting plus gsPathApp and the ".xml" extension.
    ''' </summary>
    Public sNomArchivo As String

    ''' <summary>
    ''' Receives the date parsed from FechaT by CVFechaT.
    ''' </summary>
    Private fFact As Date
    Private frmProceso As frmUTC_Proceso

    ''' <summary>
    ''' Folder in which the output XML file name is placed, so it must be set before the receipt is
    ''' built.
    ''' </summary>
    Public gsPathApp As String


#Region "Funciones públicas"

#Region "Retenciones 20"

    ''' <summary>
    ''' Fills retencion with the header, issuer, recipient, totals, withheld taxes and optional
    ''' supplements from the INI sections, and fills certificado from the INI and the .cer file.
    ''' complementosCFDI returns as flags the Retenciones value plus each supplement built,
    ''' complementoXML holds their XML elements, and schemaCFDI holds the schema-location text.
    ''' sError is reassigned before each stage, so after a failure or an exception it names the
    ''' stage that was running. Returns False when a certificate file is missing or an unsupported
    ''' supplement is requested, and True otherwise.
    ''' </summary>
    Private Function pfrCFDIv40_Retenciones20(ByRef retencion As Retenciones20.Retenciones,
                                           ByRef certificado As Certificado,
                                           ByRef complementosCFDI As Timbrado.ComplementosRetenciones,
                                           ByRef complementoXML As List(Of Xml.XmlElement),
                                           ByRef schemaCFDI As String,
                                           ByRef fProceso As frmProceso,
                                           ByRef sError As String) As Boolean
        fProceso.Show()
        fProceso.Text = "Generación de Comprobante Fiscal Digital a través de Internet (Retenciones)"
        fProceso.ActualizarProgreso(0, "Cargando datos del CSD")

        sError = "Error al cargar los datos del CSD"
        ' Each ACE/Avance write stores the current stage in the INI file, so the last stage
        ' reached stays in the file.
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos del CFDI", True)
        sNomArchivo = pfwIni_Leer(sArchivoIni, "ACE", "NomArchivo", "")
        ' For example, NomArchivo "R001" becomes gsPathApp\R001.xml.
        sNomArchivo = IO.Path.Combine(gsPathApp, sNomArchivo & ".xml")

        ' The date is taken from Comprobante/FechaT and, when that is empty, from EMISOR/FechaT.
        Dim sTemp As String = pfwIni_Leer(sArchivoIni, "Comprobante", "FechaT", "")
        If sTemp = "" Then
            sTemp = pfwIni_Leer(sArchivoIni, "EMISOR", "FechaT", "")
        End If
        fFact = CVFechaT(sTemp)

        certificado.Ubic = pfwIni_Leer(sArchivoIni, "Certificado", "Ruta", "")
        certificado.Cer = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado", "")
        certificado.Key = pfwIni_Leer(sArchivoIni, "Certificado", "Llave", "")
        sTemp = pfwIni_Leer(sArchivoIni, "Certificado", "Password", "")
        ' Drops the first and last character of the stored password, so a value saved in quotes,
        ' such as "abc" with its quotes, becomes abc. A value shorter than two characters gives
        ' Mid a negative length, which raises an exception.
        certificado.Contraseña = Mid(sTemp, 2, sTemp.Length - 2)

        ' Both certificate files are looked up under the Ruta folder, and the function stops at
        ' the first one that is missing.
        If My.Computer.FileSystem.FileExists(IO.Path.Combine(certificado.Ubic, certificado.Cer)) = False Then
            sError = "No se puede localizar el archivo del CSD. Error: No se puede localizar el archivo KEY en la ubicación: " & IO.Path.Combine(certificado.Ubic, certificado.Cer)
            Return False
        End If

        If My.Computer.FileSystem.FileExists(IO.Path.Combine(certificado.Ubic, certificado.Key)) = False Then
            sError = "No se puede localizar el archivo de la llave del CSD. Error: No se puede localizar el archivo KEY en la ubicación: " & IO.Path.Combine(certificado.Ubic, certificado.Key)
            Return False
        End If

        sError = "Error al cargar los datos del Certificado de Sello Digital (CSD)"
        fProceso.ActualizarProgreso(2, "Cargando datos del Certificado de Sello Digital (CSD)")

        Dim sInicio As String = ""
        Dim sTerminacion As String = ""
        Dim sSerie As String = ""
        Dim sNumero As String = ""

        ' leerCER fills the four strings through ByRef arguments: validity start, validity end,
        ' serial and certificate number.
        SelloDigital.leerCER(IO.Path.Combine(certificado.Ubic, certificado.Cer), sInicio, sTerminacion, sSerie, sNumero)

        certificado.Inicio = sInicio
        certificado.Terminacion = sTerminacion
        certificado.Serie = sSerie
        certificado.Numero = sNumero
        ' The certificate number read from the file is written back under the INI key Serie.
        pfwIni_Guardar(sArchivoIni, "Certificado", "Serie", sNumero, False)

        sError = "Error al cargar los datos del comprobante"
        fProceso.ActualizarProgreso(2, "Cargando datos del Certificado de Sello Digital (CSD)")

        Dim seccion As String = "Comprobante"
        retencion.Version = "2.0"

        ' The internal folio is the series text followed by the folio text, so "A" and "15" give
        ' "A15".
        Dim sValor As String = pfwIni_Leer(sArchivoIni, seccion, "Serie", "") & pfwIni_Leer(sArchivoIni, seccion, "Folio", "")
        retencion.FolioInt = sValor

        retencion.FechaExp = pfwIni_Leer(sArchivoIni, seccion, "FechaT", "")
        retencion.LugarExpRetenc = pfwIni_Leer(sArchivoIni, seccion, "LugarExpedicion", "")
        retencion.NoCertificado = certificado.Numero
        ' The INI holds a value one lower than the key that is written: 0 becomes 1 and is
        ' formatted as "01", and 24 becomes "25". An empty or non-numeric value makes CDbl raise
        ' an exception.
        retencion.CveRetenc = Format(CDbl(pfwIni_Leer(sArchivoIni, seccion, "CveRetenc", "")) + 1, "00")
        retencion.DescRetenc = CVTextoCfdi(pfwIni_Leer(sArchivoIni, seccion, "DescRetenc", ""))

        Dim periodo As New Retenciones20.RetencionesPeriodo
        periodo.MesIni = pfwIni_Leer(sArchivoIni, seccion, "MesIni", "")
        periodo.MesFin = pfwIni_Leer(sArchivoIni, seccion, "MesFin", "")
        periodo.Ejercicio = pfwIni_Leer(sArchivoIni, seccion, "Ejerc", "")

        retencion.Periodo = periodo


        fProceso.ActualizarProgreso(3, "Cargando datos de los encabezados del CFDI")
        sError = "Error al cargar los datos de los Cfdi Relacionados"

        fProceso.ActualizarProgreso(4, "Cargando datos de los CFDIs relacionados")

        ' The count only turns on the related-CFDI block when it is numeric and above zero, so "",
        ' "abc", "0" and "-3" all leave it off.
        sValor = pfwIni_Leer(sArchivoIni, seccion, "CfdiRelacionados", "")
        Dim iConceptos As Integer = 0
        If sValor <> "" Then
            If IsNumeric(sValor) Then
                If CLng(sValor) > 0 Then
                    iConceptos = CLng(sValor)
                End If
            End If
        End If

        If iConceptos > 0 Then
            seccion = "CfdiRelacionados"

            Dim cfdiRelacionados As New Retenciones20.RetencionesCfdiRetenRelacionados

            ' Only the entry with suffix 00 is read, whatever count is given.
            cfdiRelacionados.UUID = pfwIni_Leer(sArchivoIni, seccion, "UUID00", "")
            cfdiRelacionados.TipoRelacion = pfwIni_Leer(sArchivoIni, seccion, "TipoRelacion00", "")

            retencion.CfdiRetenRelacionados = cfdiRelacionados

        End If

        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos del Emisor / Receptor", True)

        seccion = "Emisor"
        sError = "Error al cargar los datos del Emisor"

        fProceso.ActualizarProgreso(5, "Cargando datos del Emisor")

        Dim emisor As New Retenciones20.RetencionesEmisor

        emisor.NomDenRazSocE = CVTextoCfdi(pfwIni_Leer(sArchivoIni, seccion, "Nombre", ""))
        emisor.RfcE = pfwIni_Leer(sArchivoIni, seccion, "Rfc", "")
        ' Only the first three characters of the regime are kept, so "601 - General" becomes
        ' "601".
        emisor.RegimenFiscalE = CVTextoCfdi(Mid(pfwIni_Leer(sArchivoIni, seccion, "RegimenFiscal", ""), 1, 3))

        retencion.Emisor = emisor

        sError = "Error al cargar los datos del Receptor"

        seccion = "Receptor"
        fProceso.ActualizarProgreso(6, "Cargando datos del Receptor")

        Dim receptor As New Retenciones20.RetencionesReceptor

        Dim residencia As String = pfwIni_Leer(sArchivoIni, seccion, "ResidenciaFiscal", "")
        ' A residence of MX, "-" or empty marks the recipient as national, and any other value
        ' marks it as foreign.
        If residencia = "MX" Or residencia = "-" Or residencia = "" Then

            receptor.NacionalidadR = Retenciones20.RetencionesReceptorNacionalidadR.Nacional

            Dim receptorNacional As New Retenciones20.RetencionesReceptorNacional
            receptorNacional.NomDenRazSocR = pfwIni_Leer(sArchivoIni, seccion, "nombre", "")
            receptorNacional.RfcR = pfwIni_Leer(sArchivoIni, seccion, "rfc", "")
            receptorNacional.DomicilioFiscalR = CVTextoCfdi(pfwIni_Leer(sArchivoIni, seccion, "codigoPostal", ""))
            receptorNacional.CurpR = CVTextoCfdi(pfwIni_Leer(sArchivoIni, seccion, "curp", ""))

            receptor.Item = receptorNacional

        Else
            receptor.NacionalidadR = Retenciones20.RetencionesReceptorNacionalidadR.Extranjero

            Dim receptorExtranjero As New Retenciones20.RetencionesReceptorExtranjero

            receptorExtranjero.NomDenRazSocR = pfwIni_Leer(sArchivoIni, seccion, "nombre", "")
            ' For a foreign recipient, the tax registration number comes from the same rfc key
            ' that holds a national recipient's RFC.
            receptorExtranjero.NumRegIdTribR = CVTextoCfdi(pfwIni_Leer(sArchivoIni, seccion, "rfc", ""))

            receptor.Item = receptorExtranjero
        End If

        retencion.Receptor = receptor
        fProceso.ActualizarProgreso(7, "Cargando datos de los totales")
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos de los Totales", True)

        sError = "Error al cargar los datos de los Totales"
        seccion = "Totales"

        Dim totales As New Retenciones20.RetencionesTotales
        ' The INI strings are converted implicitly into the totals properties, so an empty or
        ' non-numeric amount raises an exception at this point.
        totales.MontoTotOperacion = pfwIni_Leer(sArchivoIni, seccion, "montoTotOperacion", "")
        totales.MontoTotGrav = pfwIni_Leer(sArchivoIni, seccion, "montoTotGrav", "")
        totales.MontoTotExent = pfwIni_Leer(sArchivoIni, seccion, "montoTotExent", "")
        totales.MontoTotRet = pfwIni_Leer(sArchivoIni, seccion, "montoTotRet", "")
        totales.UtilidadBimestral = pfwIni_Leer(sArchivoIni, seccion, "UtilidadBimestral", "")
        totales.ISRCorrespondiente = pfwIni_Leer(sArchivoIni, seccion, "ISRCorrespondiente", "")
        ' Both Specified flags use the same test, so the two optional values are serialized
        ' together or not at all. For example, a profit of 0 and an ISR of 150.50 write both, with
        ' the profit as 0.
        totales.UtilidadBimestralSpecified = (totales.UtilidadBimestral >= 0.01 Or totales.ISRCorrespondiente >= 0.01)
        totales.ISRCorrespondienteSpecified = (totales.UtilidadBimestral >= 0.01 Or totales.ISRCorrespondiente >= 0.01)


        fProceso.ActualizarProgreso(7, "Cargando datos de los Impuestos Retenidos")
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos de los Impuestos Retenidos", True)
        sError = "Error al cargar los datos de los Impuestos Retenidos"

        seccion = "CONCEPTO"

        Dim lstImpRetenidos As New List(Of Retenciones20.RetencionesTotalesImpRetenidos)


        ' The count follows the same rule as the related-CFDI count: only a positive numeric value
        ' adds entries.
        sValor = pfwIni_Leer(sArchivoIni, seccion, "Conceptos", "")
        iConceptos = 0
        If sValor <> "" Then
            If IsNumeric(sValor) Then
                If CLng(sValor) > 0 Then
                    iConceptos = CLng(sValor)
                End If
            End If
        End If

        ' The loop is one-based but the keys are zero-based, so the first pass (i = 1) reads
        ' BaseRet0, ImpuestoRet0, montoRet0 and TipoPagoRet0.
        For i = 1 To iConceptos
            ' The message is updated on each pass, so a failure names the entry being read.
            sError = "Error al cargar los datos de los Impuestos Retenidos " & i
            fProceso.ActualizarProgreso(8, "Cargando datos de los Impuestos Retenidos " & i)

            Dim impRetenidos As New Retenciones20.RetencionesTotalesImpRetenidos

            impRetenidos.BaseRet = pfwIni_Leer(sArchivoIni, seccion, "BaseRet" & Format(i - 1, "0"), "")
            ' A base below 0.01 is kept off the XML through its Specified flag.
            impRetenidos.BaseRetSpecified = (impRetenidos.BaseRet >= 0.01)

            sValor = pfwIni_Leer(sArchivoIni, seccion, "ImpuestoRet" & Format(i - 1, "0"), "")

            impRetenidos.ImpuestoRetSpecified = True
            ' Codes written with one, two or three digits are normalized to three, so "2" and "02"
            ' both give "002". Any other value, including an empty one, omits the tax attribute.
            Select Case sValor
                Case "1", "01", "001"
                    impRetenidos.ImpuestoRet = "001"
                Case "2", "02", "002"
                    impRetenidos.ImpuestoRet = "002"
                Case "3", "03", "003"
                    impRetenidos.ImpuestoRet = "003"
                Case Else
                    impRetenidos.ImpuestoRet = Nothing
                    impRetenidos.ImpuestoRetSpecified = False
            End Select

            impRetenidos.MontoRet = pfwIni_Leer(sArchivoIni, seccion, "montoRet" & Format(i - 1, "0"), "")
            impRetenidos.TipoPagoRet = pfwIni_Leer(sArchivoIni, seccion, "TipoPagoRet" & Format(i - 1, "0"), "")


            lstImpRetenidos.Add(impRetenidos)
        Next

        sError = "Error al cargar los datos del acumulado de los conceptos"
        fProceso.ActualizarProgreso(15, "Cargando datos del Acumulado de Conceptos")

        ' With a count of zero, the list is empty and Totales gets an empty array.
        totales.ImpRetenidos = lstImpRetenidos.ToArray
        retencion.Totales = totales


        sError = "Error al cargar los datos del Complemento CFDI"
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Datos de los Complementos", True)

        fProceso.ActualizarProgreso(17, "Cargando datos de los Complementos del CFDI")
        Dim sNamespaceComplemento As String

        ' Agregar los NameSpace dependiendo de los complementos insertados
        complementoXML = New List(Of Xml.XmlElement)

        ' The base schema location pairs the withholding namespace with its XSD. Each supplement
        ' that is built merges the namespace text handed to CFDI_CreaComplemento into schemaCFDI
        ' through CVTextoSchema.
        sNamespaceComplemento = "http://www.sat.gob.mx/esquemas/retencionpago/2 http://www.sat.gob.mx/esquemas/retencionpago/2/retencionpagov2.xsd"
        schemaCFDI = sNamespaceComplemento
        seccion = "Complementos"

        sValor = pfwIni_Leer(sArchivoIni, seccion, "Complementos", "")
        ' An empty value means no supplements, so none of the flag tests below succeed.
        If sValor = "" Then sValor = "0"

        ' The integer is read as a set of bit flags, so one INI value can request several
        ' supplements at once.
        Dim complementosSolicitados As Timbrado.ComplementosRetenciones = CInt(sValor)

        ' The Retenciones flag is always present, and each supplement that is built is OR-ed in
        ' after it.
        complementosCFDI = Timbrado.ComplementosRetenciones.Retenciones


        If complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.Dividendos) Then
            sError = "Error al cargar los datos del complemento Dividendos"
            fProceso.ActualizarProgreso(18, "Cargando datos de los Complementos del CFDI")
            sValor = pfwIni_Leer(sArchivoIni, seccion, "Compl_Dividendos", "")

            Dim miDividendo As New Global.Dividendos
            ' The dividend supplement arrives as JSON text in Complementos/Compl_Dividendos and is
            ' deserialized directly into the Dividendos type.
            miDividendo = JsonConvert.DeserializeObject(Of Global.Dividendos)(sValor)
            ' A remainder whose ProporcionRemSpecified flag is False is removed, so no Remanente
            ' node is written for it.
            If miDividendo.Remanente IsNot Nothing Then
                If miDividendo.Remanente.ProporcionRemSpecified = False Then
                    miDividendo.Remanente = Nothing
                End If
            End If

            complementosCFDI = complementosCFDI Or Timbrado.ComplementosRetenciones.Dividendos

            Dim vComplemento As Xml.XmlElement
            vComplemento = CFDI_CreaComplemento(CFDI_Complementos.URL_DIVIDENDOS, miDividendo, sNamespaceComplemento)
            complementoXML.Add(vComplemento)
            schemaCFDI = CVTextoSchema(schemaCFDI, sNamespaceComplemento)
        End If


        If complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.PagosaExtranjeros) Then
            sError = "Complemento no relacionado. Pagos a extranjeros"

            fProceso.ActualizarProgreso(18, "Cargando datos de los Complementos del CFDI")
            sValor = pfwIni_Leer(sArchivoIni, seccion, "Compl_PagoExtranjero", "")

            Dim miPagoAExtranjero As New Global.Pagosaextranjeros
            ' The foreign-payment supplement is likewise read as JSON, from Compl_PagoExtranjero.
            miPagoAExtranjero = JsonConvert.DeserializeObject(Of Global.Pagosaextranjeros)(sValor)

            complementosCFDI = complementosCFDI Or Timbrado.ComplementosRetenciones.PagosaExtranjeros

            Dim vComplemento As Xml.XmlElement
            vComplemento = CFDI_CreaComplemento(CFDI_Complementos.URL_PAGOSAEXTRANJEROS, miPagoAExtranjero, sNamespaceComplemento)
            complementoXML.Add(vComplemento)
            schemaCFDI = CVTextoSchema(schemaCFDI, sNamespaceComplemento)
        End If

        ' The unsupported supplements are checked after the two supported ones, and only the first
        ' matching flag in this chain is reported. A request that combines Dividendos with
        ' Intereses builds the dividend element first and then returns False, without attaching it
        ' to retencion.
        If complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.EnajenacionAcciones) Then
            sError = "Complemento no relacionado. Enajenación Acciones"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento Enajenación Acciones")
            Return False
        ElseIf complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.ArrendamientoEnFideicomiso) Then
            sError = "Complemento no relacionado. Arrendamiento en fideicomiso"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento Arrendamiento en fideicomiso")
            Return False
        ElseIf complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.Fideicomisonoempresarial) Then
            sError = "Complemento no relacionado. Fideicomisonoempresarial"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento Fideicomisonoempresarial")
            Return False
        ElseIf complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.Intereses) Then
            sError = "Complemento no relacionado. Intereses"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento Intereses")
            Return False
        ElseIf complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.Intereseshipotecarios) Then
            sError = "Complemento no relacionado. Intereseshipotecarios"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento Intereseshipotecarios")
            Return False
        ElseIf complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.Operacionesconderivados) Then
            sError = "Complemento no relacionado. Operacionesconderivados"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento Operacionesconderivados")
            Return False
        ElseIf complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.PlanesDeRetiro11) Then
            sError = "Complemento no relacionado. PlanesDeRetiro11"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento PlanesDeRetiro11")
            Return False
        ElseIf complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.Premios) Then
            sError = "Complemento no relacionado. Premios"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento Premios")
            Return False
        ElseIf complementosSolicitados.HasFlag(Timbrado.ComplementosRetenciones.SectorFinanciero) Then
            sError = "Complemento no relacionado. SectorFinanciero"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento SectorFinanciero")
            Return False

        ElseIf complementosSolicitados.HasFlag(Retenciones20.Timbrado.ComplementosRetenciones.ServiciosPlataformasTecnologicas) Then
            sError = "Complemento no relacionado. ServiciosPlataformasTecnologicas"
            fProceso.ActualizarProgreso(39, "Cargando datos del complemento ServiciosPlataformasTecnologicas")
            Return False
        End If


        sError = "Error al cargar los datos del acumulado de los complementos del CFDI"
        fProceso.ActualizarProgreso(39, "Cargando datos del acumulado de los Complementos del CFDI")

        ' A Complemento node is attached only when at least one supplement element was built, so a
        ' plain receipt carries none.
        If (complementoXML IsNot Nothing) And complementoXML.Count > 0 Then
            Dim complementoRetencion As New RetencionesComplemento
            complementoRetencion.Any = complementoXML.ToArray

            retencion.Complemento = complementoRetencion
        End If

        ' Reaching this point means every requested supplement was supported and built.
        Return True

    End Function

#End Region

#End Region

End Module
End Namespace
