Namespace ACE_CFDI
Partial Module modCFD

#Region "CFDI v33 Pago"
#Region "CFDI v33 timbre fiscal"
    ''' <summary>
    ''' Returns False when the program is not authorised, the version is not 4.0, or building,
    ''' signing or stamping fails. When CreaXML fails, its warnings and the status label text are
    ''' written to the ACE section. With boTimbrado False the XML is still created, but no stamp is
    ''' read back.
    ''' </summary>
    Public Function pfrCFDIv33c(ByRef sError As String, boTimbrado As Boolean) As Boolean
        sError = "Creando Timbre ACE_CFDIv33 (pi)"

        Dim oCer As New Certificado
        Dim oCom As ACE_CFDI33.ACE_CFDIv33.Complementos = Nothing
        Dim complementoXML As System.Collections.Generic.List(Of System.Xml.XmlElement) = New System.Collections.Generic.List(Of System.Xml.XmlElement)
        Dim xsiSchemaLocation As String = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"
        Dim proceso As New frmUTC_Proceso
        frmProceso = proceso
        Dim timbre_programa As ACE_Timbrado.Programas
        Dim programa As String = pfwIni_Leer(sArchivoIni, "ACE", "programa", "0")
        Dim API_KEY As String = pfwIni_Leer(sArchivoIni, "CFDI", "API_KEY", "-")
        Dim DeviceId As String = pfwIni_Leer(sArchivoIni, "CFDI", "DeviceId", "")
        Dim DeviceIdS As String = pfwIni_Leer(sArchivoIni, "CFDI", "DeviceIdS", "")
        ' Ejercicio must hold an integer: the default is an empty string, and CInt throws on it
        ' before any other check runs.
        Dim Ejercicio As Integer = CInt(pfwIni_Leer(sArchivoIni, "CFDI", "Ejercicio", ""))
        ' FechaT is parsed here only for the authorisation check below.
        Dim timbre_fechaT As DateTime = CVFechaT(pfwIni_Leer(sArchivoIni, "Comprobante", "FechaT", ""))
        sError = "Creando Timbre ACE_CFDIv33 (p)"
        ' Values 1, 2 and 3 map to Facturaw, api and NM. For example, programa=3 selects NM, which
        ' later also registers the stamp through NM_Timbrado.
        Select Case programa
            Case "1"
                timbre_programa = ACE_Timbrado.Programas.Facturaw
            Case "2"
                timbre_programa = ACE_Timbrado.Programas.api
            Case "3"
                timbre_programa = ACE_Timbrado.Programas.NM
            Case Else
                sError = "No se puede localizar el programa seleccionado"
                pfrCFDIv33c = False
                Exit Function
        End Select
        ' Any FechaT on or after the cut-off ends the run with False before anything is built.
        If timbre_fechaT >= #1/16/2026# Or (timbre_fechaT >= #1/16/2026# And DeviceIdS <> "noWeb") Then
            sError = "No se puede localizar la autorización del programa seleccionado"
            pfrCFDIv33c = False
            Exit Function
        End If
        Dim comprobante As New ACE_CFDI40.Comprobante
        Dim VersionCFDI As String = pfwIni_Leer(sArchivoIni, "ACE", "VersionCFDI", "")
        Dim timbre As New TimbreFiscalDigital
        Dim timbre40 As New ACE_CFDI40.TimbreFiscalDigital
        Dim cadenaoriginal As String = ""

        Dim cTipoComp As String = pfwIni_Leer(sArchivoIni, "Comprobante", "TipoDeComprobante", "")
        Dim CFDI_Configuracion As New CFDI_Configuracion
        Dim ConfiguracionXslt As String = pfwIni_Leer(sArchivoIni, "CFDI", "Xslt", "")
        ' Internet is the default; only the exact value Local switches to local XSLT, so an empty
        ' or other value keeps Internet.
        CFDI_Configuracion.Xlst = ManejoXslt.Internet
        If (Not String.IsNullOrEmpty(ConfiguracionXslt)) AndAlso ConfiguracionXslt = "Local" Then CFDI_Configuracion.Xlst = ManejoXslt.Local

        ' Types R, RE and retenciones take the withholding branch; every other type is built as an
        ' invoice.
        If cTipoComp <> "R" And cTipoComp <> "RE" And cTipoComp <> "retenciones" Then
            Dim advertencias As String = ""
            sError = "Creando Timbre ACE_CFDIv" & VersionCFDI & " (c)"
            ' Only version 4.0 is built on this path; any other VersionCFDI, including an empty
            ' one, fails in the Else below.
            If VersionCFDI = "4.0" Then
                xsiSchemaLocation = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
                comprobante.TipoDeComprobante = cTipoComp
                Dim EsVersionParaAdenda As Integer = 0
                ' The builder fills comprobante, oCer, oCom and complementoXML from the INI file,
                ' and CFDI_CreaXML then receives these same objects, so the builder must succeed
                ' first.
                If Not pfrCFDIv40_Comprobante(comprobante, oCer, oCom, complementoXML, xsiSchemaLocation, proceso, EsVersionParaAdenda, sError) Then
                    Return False
                End If
                sError = "Creando Timbre ACE_CFDIv" & VersionCFDI
                pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Creando Timbre ACE_CFDIv40", True)
                Dim CSD64 As String = pfwIni_Leer(sArchivoIni, "CFDI", "CSD64", "")
                Dim bCSDSE As Boolean = pfwIni_Leer(sArchivoIni, "CFDI", "CSDse", "") = "SE"
                Dim aTFD As String = pfwIni_Leer(sArchivoIni, "CFDI", "aTFD", "")
                ' A missing aTFD counts as Si, so bAdenda is False only when the key is exactly
                ' NO: empty gives True, NO gives False.
                If (String.IsNullOrEmpty(aTFD)) Then aTFD = "Si"
                Dim bAdenda As Boolean = aTFD <> "NO"
                ' timbre40 is the object later handed to pfrCFDIv40_TimbreFiscal when stamping was
                ' requested.
                If Not ACE_CFDI40.ACE_CFDIv40.CFDI_CreaXML(comprobante, oCer, sNomArchivo, API_KEY, boTimbrado, complementoXML, oCom, gsPathApp, xsiSchemaLocation, False, sArchivoIni, EsVersionParaAdenda, CSD64, bCSDSE, bAdenda, CFDI_Configuracion, proceso, timbre40, cadenaoriginal, advertencias) Then
                    pfwIni_Guardar(sArchivoIni, "ACE", "Advertencias", advertencias, True)
                    ' The status label text is saved so that whoever reads the INI file sees the
                    ' last status.
                    pfwIni_Guardar(sArchivoIni, "ACE", "Estado", frmProceso.lbEstado.Text, True)
                    Return False
                End If
            Else
                sError = "No se puede localizar la versión del CFDI v " & VersionCFDI
                Return False
            End If
        Else
            'Nuevo CFDI Retenciones
            sError = "Creando Timbre Retención ACE_CFDIv" & VersionCFDI & " (c)"
            Dim comprobante20 As New ACE_Timbrado.Retenciones20.Retenciones
            Dim CompltRet20 As ACE_Timbrado.Retenciones20.Timbrado.ComplementosRetenciones = Nothing
            If Not pfrCFDIv40_Retenciones20(comprobante20, oCer, CompltRet20, complementoXML, xsiSchemaLocation, proceso, sError) Then
                Return False
            End If
            sError = "Creando Timbre ACE_CFDIv40 retenciones"
            pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Creando Timbre ACE_CFDIv40 retenciones", True)
            Dim advertencias As String = ""
            ' Unlike the invoice path, this path also appends the warnings to sError, so the
            ' caller sees them in the error text.
            If Not ACE_CFDI40.ACE_CFDIv40.CFDI_CreaXML_Retenciones(comprobante20, oCer, sNomArchivo, API_KEY, boTimbrado, complementoXML, CompltRet20, gsPathApp, xsiSchemaLocation, True, sArchivoIni, proceso, timbre40, cadenaoriginal, advertencias) Then
                sError = sError + ", " + advertencias
                pfwIni_Guardar(sArchivoIni, "ACE", "Advertencias", advertencias, True)
                pfwIni_Guardar(sArchivoIni, "ACE", "Estado", frmProceso.lbEstado.Text, True)
                Return False
            End If
            ' Withholdings are always created through the 4.0 routines, so the messages that
            ' follow report version 4.0.
            VersionCFDI = "4.0"
        End If
        sError = "Extrae el Timbre ACE_CFDIv" & VersionCFDI
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Guardando datos del Timbrado", True)
        ' Without stamping, the XML has already been created, so the function succeeds with True
        ' and extracts no stamp data.
        If boTimbrado Then
            Dim xTimbre As Boolean = False
            xTimbre = pfrCFDIv40_TimbreFiscal(comprobante, timbre40, sError)
            sError = "Extrae el Timbre ACE_CFDIv" & VersionCFDI & " (2)"
            ' For NM, usage is registered after extraction. An exception from that call is only
            ' appended to sError and does not change the returned extraction result.
            If timbre_programa = ACE_Timbrado.Programas.NM Then
                Try
                    ACE_CFDI33.NM_Timbrado.NM_Timbrado_Escritorio_Agrega(DeviceId, API_KEY, 1, sError)
                Catch ex As Exception
                    sError = sError & String.Format(", error: {0}", ex.Message)
                End Try
            End If
            Return xTimbre
        Else
            Return True
        End If
    End Function
#End Region
#Region "CFDI v33 timbre fiscal"
    ''' <summary>
    ''' Same flow as pfrCFDIv33c but for version 3.3 invoices only. It has no withholding branch,
    ''' and it applies a date cut-off only for the NM program.
    ''' </summary>
    Public Function pfrCFDIv33w(ByRef sError As String, boTimbrado As Boolean) As Boolean
        Dim comprobante As New Comprobante
        Dim oCer As New Certificado
        Dim oCom As ACE_CFDI33.ACE_CFDIv33.Complementos = Nothing
        Dim complementoXML As System.Collections.Generic.List(Of System.Xml.XmlElement) = New System.Collections.Generic.List(Of System.Xml.XmlElement)
        Dim xsiSchemaLocation As String = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"
        Dim proceso As New frmUTC_Proceso
        frmProceso = proceso
        Dim timbre_programa As ACE_Timbrado.Programas
        Dim programa As String = pfwIni_Leer(sArchivoIni, "ACE", "programa", "0")
        Dim realizadoPor As String = pfwIni_Leer(sArchivoIni, "ACE", "realizadoPor", "")
        Dim API_KEY As String = pfwIni_Leer(sArchivoIni, "CFDI", "API_KEY", "-")
        Dim DeviceId As String = pfwIni_Leer(sArchivoIni, "CFDI", "DeviceId", "")
        Dim Ejercicio As Integer = CInt(pfwIni_Leer(sArchivoIni, "CFDI", "Ejercicio", ""))
        Dim timbre_fechaT As DateTime = CVFechaT(pfwIni_Leer(sArchivoIni, "Comprobante", "FechaT", ""))
        ' Fecha takes the raw FechaT text, while timbre_fechaT is the parsed value used for the NM
        ' check.
        comprobante.Fecha = pfwIni_Leer(sArchivoIni, "Comprobante", "FechaT", "")
        sError = "Creando Timbre ACE_CFDIv33 (p)"
        Select Case programa
            Case "1"
                timbre_programa = ACE_Timbrado.Programas.Facturaw
            Case "2"
                timbre_programa = ACE_Timbrado.Programas.api
            Case "3"
                timbre_programa = ACE_Timbrado.Programas.NM
                ' Or evaluates both sides, so the validation call always runs. Either a failed
                ' validation or a FechaT on or after the cut-off returns False.
                If (Not ACE_CFDI33.NM_Timbrado.NM_Timbrado_ValidaAsync(DeviceId, API_KEY, Ejercicio, sError)) Or (timbre_fechaT >= New Date(2022, 2, 2)) Then
                    sError = "No se ha registrado aún el timbrado de su aplicación"
                    pfrCFDIv33w = False
                    Exit Function
                End If
            Case Else
                sError = "No se puede localizar el programa seleccionado"
                pfrCFDIv33w = False
                Exit Function
        End Select
        Dim CFDI_Configuracion As New CFDI_Configuracion
        Dim ConfiguracionXslt As String = pfwIni_Leer(sArchivoIni, "CFDI", "Xslt", "")
        CFDI_Configuracion.Xlst = ManejoXslt.Internet
        If (Not String.IsNullOrEmpty(ConfiguracionXslt)) AndAlso ConfiguracionXslt = "Local" Then CFDI_Configuracion.Xlst = ManejoXslt.Local
        sError = "Creando Timbre ACE_CFDIv33 (c)"
        ' The 3.3 builder takes no adenda version argument, unlike the 4.0 builder.
        If Not pfrCFDIv33_Comprobante(comprobante, oCer, oCom, complementoXML, xsiSchemaLocation, proceso, sError) Then
            Return False
        End If
        Dim timbre As New TimbreFiscalDigital
        Dim cadenaoriginal As String = ""
        sError = "Creando Timbre ACE_CFDIv33"
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Creando Timbre ACE_CFDIv33", True)
        Dim bSelloAlterno As Boolean = pfwIni_Leer(sArchivoIni, "CFDI", "33alt", "alt") = "alt"
        Dim advertencias As String = ""
        ' The program chosen above and realizadoPor are passed in, so the stamping routine acts on
        ' that program choice.
        If Not ACE_Timbrado.Timbrado.CFDI_CreaXML(
            comprobante,
            oCer,
            sNomArchivo,
            API_KEY,
            boTimbrado,
            complementoXML,
            oCom,
            gsPathApp,
            xsiSchemaLocation,
            timbre_programa,
            realizadoPor,
            sArchivoIni,
            CFDI_Configuracion,
            proceso,
            timbre,
            cadenaoriginal,
            advertencias) Then
            pfwIni_Guardar(sArchivoIni, "ACE", "Advertencias", advertencias, True)
            pfwIni_Guardar(sArchivoIni, "ACE", "Estado", frmProceso.lbEstado.Text, True)
            Return False
        End If
        sError = "Extrae el Timbre ACE_CFDIv33"
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Guardando datos del Timbrado", True)
        If boTimbrado Then
            Dim xTimbre As Boolean = False
            ' pfrCFDIv33_TimbreFiscal reads the stamp from timbre, and its result becomes the
            ' function's result.
            xTimbre = pfrCFDIv33_TimbreFiscal(comprobante, timbre, sError)
            sError = "Extrae el Timbre ACE_CFDIv33 (2)"
            If timbre_programa = ACE_Timbrado.Programas.NM Then
                ' There is no Try here, so an exception from the NM registration leaves the
                ' function instead of being added to sError.
                ACE_CFDI33.NM_Timbrado.NM_Timbrado_Escritorio_Agrega(DeviceId, API_KEY, 1, sError)
            End If
            Return xTimbre
        Else
            sError = "Extrae el Timbre ACE_CFDIv33 (3)"
            Return True
        End If
    End Function
#End Region
#End Region
End Module
End Namespace
