' Reads Mexican tax-invoice XML files (CFDI version 3.x, with a fallback to the older CFD 2
' namespace) and pulls a fixed set of summary fields into a 14-slot string array. pfrCFDI_DatosXML
' makes a UTF-8 copy of the source file in a "Temp" folder under gsPathApp and hands that copy to
' pfrCFDI_DatosXML_Datos, which parses it with XmlDocument. pfrCFDI_DatosXML2 wraps the same read
' so the slots land in one column of a two-dimensional table. All three functions return True on
' failure and False on success. Slots: 0 type, 1 UUID, 2–3 issuer RFC/name, 4–5 receiver RFC/name,
' 6 total, 7 currency, 8 exchange rate, 9 stamp date, 10 transferred taxes, 11 withheld taxes, 12
' source path, 13 read mark.
Imports System.IO
Imports System.Text

Namespace SELBEVIO

#Region "modCFD"
    Module modCFDIs

#Region "Declaraciones"

#End Region 'Declaraciones


#Region "Funciones"

        'Leer datos de archivos CFDIs
        Function pfrCFDI_DatosXML2(ByVal sArchivoXML As String, ByRef aDatos_CFDI(,) As String, ByVal iCFDI As Integer) As Boolean
            ' The initial True is always overwritten by the call below, so it only documents the
            ' failure convention.
            Dim bError As Boolean = True
            Dim aDatosTemp(13) As String

            ' A True result means the file could not be read, and the caller's table is left
            ' untouched for this column.
            bError = pfrCFDI_DatosXML(sArchivoXML, aDatosTemp)
            If bError Then Return True

            Dim ii As Integer
            ' Copies slot ii into row ii of column iCFDI. The caller must size the first dimension
            ' to at least 13 and the second to at least iCFDI; there is no error handler here, so
            ' a short array raises an exception to the caller.
            For ii = 0 To 13
                aDatos_CFDI(ii, iCFDI) = aDatosTemp(ii)
            Next

            Return False
        End Function

        Public Function pfrCFDI_DatosXML(ByVal sArchivoXML As String, ByRef aDatos_CFDI() As String) As Boolean
            On Error GoTo L_Error
            Dim sError = "Error al verificar el archivo XML del documento, Datos iniciales para leer la información del documento"

            Dim aCFDI(13) As String
            ' Slot 12 keeps the path the caller passed, not the temporary copy that is actually
            ' parsed.
            aCFDI(12) = sArchivoXML     'Original recibido 
            ' The integer is stored as the string "0", and nothing in this module changes it
            ' afterwards.
            aCFDI(13) = 0               'Marca si el documento no se ha leido o verificado

            Dim sCadena, sArchivoXMLTemp As String
            sCadena = gsPathApp & "Temp\"
            pfwPath_DirVerif(sCadena)
            ' The temporary copy keeps the name taken from the source path but lives in the
            ' application's Temp folder, which pfwPath_DirVerif is called on first.
            sArchivoXMLTemp = sCadena & pfwPath_Archivo(sArchivoXML, True)
            sCadena = sArchivoXMLTemp

            Dim ii As Integer = 0
            ' A leftover copy from an earlier run is removed, unless the source file already sits
            ' in the Temp folder under the same name; deleting it then would destroy the input.
            If My.Computer.FileSystem.FileExists(sArchivoXMLTemp) And sArchivoXMLTemp <> sArchivoXML Then
                pfw_Archivo_Eliminar(sArchivoXMLTemp) 'si existe y no son el mismo archivo, se borra el temp
            End If
            ' If the name is still taken, numbered variants are tried through
            ' pfw_Archivo_ExtCambia with "_0", "_1", and so on. After 101 attempts the loop stops
            ' and the last name is used anyway.
            Do While My.Computer.FileSystem.FileExists(sArchivoXMLTemp)
                sArchivoXMLTemp = pfw_Archivo_ExtCambia(sCadena, "_" & Format(ii, "0"))
                ii = ii + 1
                If ii > 100 Then Exit Do
            Loop

            'Leer archivo XML en UTF8 y grabar el archivo temportal para abrirlo con formato UTF8 y poder leer caracteres especiales 
            sCadena = IO.File.ReadAllText(Path:=sArchivoXML, Encoding:=Encoding.UTF8)
            ' The chosen temp name is cleared before writing, so the UTF-8 copy always starts from
            ' an empty file.
            pfw_Archivo_Eliminar(sArchivoXMLTemp)
            File.WriteAllText(Path:=sArchivoXMLTemp, contents:=sCadena, encoding:=Encoding.UTF8)

            ' On a parse failure the function returns before assigning aDatos_CFDI, so the
            ' caller's array keeps its previous contents.
            If pfrCFDI_DatosXML_Datos(sArchivoXMLTemp, aCFDI) Then Return True
            ' The caller now refers to the same array object. Erase below only clears the local
            ' variable, so the caller's data survives.
            aDatos_CFDI = aCFDI

            Erase aCFDI
            Return False

L_Error:
            ' Err.Number is zero when the handler is reached without an active error; only then is
            ' the message left without a number.
            If Err.Number <> 0 Then sError = sError & vbNewLine & "Error # " & Err.Number & "; " & Err.Description
            MsgBox(sError, vbCritical, "Cargar datos desde archivos CFDIs")
            Resume L_Retorno
L_Retorno:
            ' Any failure in the copy step reports through the message box and then returns True.
            Return True
        End Function

        'Leer contenido de archivos XML del SAT (CFDI 3.3)
        Public Function pfrCFDI_DatosXML_Datos(ByVal sArchivoXML As String, ByRef aCFDI() As String) As Boolean
            On Error GoTo L_Error
            Dim sError = "Error al verificar el archivo XML del documento, Abrir archivo XML"

            'Leer archivo XML
            Dim docXML As New System.Xml.XmlDocument()
            ' Parsing errors, such as a file that is not well-formed XML, jump to L_Error with the
            ' "Abrir archivo XML" message.
            docXML.Load(sArchivoXML)   'Leer archivo xml

            'Verificar el tipo de documento del XML (CFD o CFDI)
            Dim bCFDI As Boolean = True
            sError = "Error al verificar el archivo XML del documento, verificando nodos " & IIf(bCFDI, "CFDI", "CFD")
            Dim nsmgr As New System.Xml.XmlNamespaceManager(docXML.NameTable)
            Dim n_ListNodos As Xml.XmlNodeList
            Dim nodeXML As Xml.XmlNode
            Dim sBase As String = IIf(bCFDI, "cfdi:", "")
            Dim ii As Integer
            Dim bNodoNoEncontrado As Boolean = False

            If bCFDI Then
                nsmgr.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
                nsmgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
                nsmgr.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital")
                ' The first search finds a Comprobante node anywhere in the document; the second
                ' looks only at a root-level node.
                nodeXML = docXML.SelectSingleNode("//cfdi:Comprobante", nsmgr)    'Datos de Comprobante, nodo Principal
                If nodeXML Is Nothing Then
                    nodeXML = docXML.SelectSingleNode("cfdi:Comprobante", nsmgr)    'Datos de Comprobante, nodo Principal
                End If
                If nodeXML Is Nothing Then bNodoNoEncontrado = True
            Else
                nsmgr.AddNamespace("cfd", "http://www.sat.gob.mx/cfd/2")
                nsmgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
                nodeXML = docXML.SelectSingleNode("//cfd:Comprobante", nsmgr)    'Datos de Comprobante, nodo Principal
                If nodeXML Is Nothing Then
                    nodeXML = docXML.SelectSingleNode("cfd:Comprobante", nsmgr)    'Datos de Comprobante, nodo Principal
                End If
                If nodeXML Is Nothing Then bNodoNoEncontrado = True
            End If

            'Verificar el tipo de documento del XML (CFD o CFDI)
            If bNodoNoEncontrado Then
                ' In the fallback pass, CFD mode sets sBase to an empty string, so later tag
                ' lookups use unprefixed element names. The fallback does not check whether it
                ' found anything; a missing node surfaces later as an error.
                bCFDI = Not bCFDI
                sBase = IIf(bCFDI, "cfdi:", "")
                nsmgr = Nothing
                n_ListNodos = Nothing
                nodeXML = Nothing
                sError = "Error al verificar el archivo XML del documento, verificando nodos " & IIf(bCFDI, "CFDI", "CFD")
                nsmgr = New System.Xml.XmlNamespaceManager(docXML.NameTable)
                If bCFDI Then
                    nsmgr.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
                    nsmgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
                    nsmgr.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital")
                    nodeXML = docXML.SelectSingleNode("//cfdi:Comprobante", nsmgr)    'Datos de Comprobante, nodo Principal
                    If nodeXML Is Nothing Then
                        nodeXML = docXML.SelectSingleNode("cfdi:Comprobante", nsmgr)    'Datos de Comprobante, nodo Principal
                    End If
                Else
                    nsmgr.AddNamespace("cfd", "http://www.sat.gob.mx/cfd/2")
                    nsmgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
                    nodeXML = docXML.SelectSingleNode("//cfd:Comprobante", nsmgr)    'Datos de Comprobante, nodo Principal
                    If nodeXML Is Nothing Then
                        nodeXML = docXML.SelectSingleNode("cfd:Comprobante", nsmgr)    'Datos de Comprobante, nodo Principal
                    End If
                End If
            End If

            'Carga de datos del comprobante
            Dim sNodoBusqueda As String = "Comprobante"
            sError = "Error al verificar el archivo XML del documento " & IIf(bCFDI, "CFDI", "CFD") & ", cargando datos del nodo " & sNodoBusqueda
            Dim sTag, sDato As String
            Dim sCadena As String = sBase & sNodoBusqueda
            ' Files without a "Version" attribute are treated as 3.2. Only "3.3" switches to the
            ' capitalized attribute names ("Total", "Rfc"), and XmlAttributeCollection lookups are
            ' case-sensitive.
            Dim sVersion As String = "3.2"
            n_ListNodos = docXML.GetElementsByTagName(sCadena)
            ' GetElementsByTagName matches the literal prefixed name, for example
            ' "cfdi:Comprobante". An empty list yields Nothing at index 0, so files using another
            ' prefix fall through to the namespace-aware XPath search.
            nodeXML = n_ListNodos(0)
            If nodeXML Is Nothing Then  'Datos de Comprobante
                nodeXML = docXML.SelectSingleNode("//" & sCadena, nsmgr)
            End If

            ' If no Comprobante node was found by any route, this line raises a null reference and
            ' the error message names the Comprobante node.
            If nodeXML.Attributes("Version") IsNot Nothing Then
                sVersion = nodeXML.Attributes("Version").Value
            End If

            sTag = IIf(sVersion = "3.3", "TipoDeComprobante", "tipoDeComprobante")
            ' The type attribute is required; if it is missing, the read fails. Version 3.3
            ' single-letter codes are expanded, unknown codes are kept as read, and 3.2 values are
            ' stored unchanged.
            aCFDI(0) = nodeXML.Attributes(sTag).Value 'Tipo de Documento 
            If sVersion = "3.3" Then
                Select Case aCFDI(0)
                    Case "E"
                        aCFDI(0) = "Egreso"
                    Case "I"
                        aCFDI(0) = "Ingreso"
                    Case "N"
                        aCFDI(0) = "Nómina"
                    Case "P"
                        aCFDI(0) = "Pago"
                    Case "T"
                        aCFDI(0) = "Traslado"
                End Select
            End If

            sTag = IIf(sVersion = "3.3", "Total", "total")
            aCFDI(6) = nodeXML.Attributes(sTag).Value 'Total del documento

            ' Currency and exchange rate are optional; when absent, slots 7 and 8 stay Nothing
            ' rather than empty strings.
            If nodeXML.Attributes("Moneda") IsNot Nothing Then      'Moneda
                aCFDI(7) = nodeXML.Attributes("Moneda").Value
            End If
            If nodeXML.Attributes("TipoCambio") IsNot Nothing Then  'Tipo de cambio, se usa en versión 33
                aCFDI(8) = nodeXML.Attributes("TipoCambio").Value
            End If

            'Carga de datos del Emisor
            sNodoBusqueda = "Emisor"
            sError = "Error al verificar el archivo XML del documento " & IIf(bCFDI, "CFDI", "CFD") & ", cargando datos del nodo " & sNodoBusqueda
            ' The path becomes, for example, "cfdi:Comprobante/cfdi:Emisor"; it is used only if
            ' the tag-name lookup finds no node.
            sCadena &= "/" & sBase & sNodoBusqueda
            n_ListNodos = docXML.GetElementsByTagName(sBase & sNodoBusqueda)
            nodeXML = n_ListNodos(0)
            If nodeXML Is Nothing Then  'Datos de Comprobante
                nodeXML = docXML.SelectSingleNode("//" & sCadena, nsmgr)
            End If

            sTag = IIf(sVersion = "3.3", "Rfc", "rfc")
            ' The issuer RFC is required, while a missing name is stored as "-".
            aCFDI(2) = nodeXML.Attributes(sTag).Value 'Emisor.rfc   RFC Emisor del CFDI

            sTag = IIf(sVersion = "3.3", "Nombre", "nombre")
            If nodeXML.Attributes(sTag) Is Nothing Then
                aCFDI(3) = "-"
            Else
                aCFDI(3) = nodeXML.Attributes(sTag).Value 'Emisor.Nombre   Nombre del Emisor/ razón social/ denominación
            End If


            'Carga de datos del Receptor
            sNodoBusqueda = "Receptor"
            sError = "Error al verificar el archivo XML del documento " & IIf(bCFDI, "CFDI", "CFD") & ", cargando datos del nodo " & sNodoBusqueda
            ' The path is rebuilt from Comprobante, because sCadena still ends in Emisor from the
            ' previous step.
            sCadena = sBase & "Comprobante/" & sBase & sNodoBusqueda
            n_ListNodos = docXML.GetElementsByTagName(sBase & sNodoBusqueda)
            nodeXML = n_ListNodos(0)
            If nodeXML Is Nothing Then  'Datos de Comprobante
                nodeXML = docXML.SelectSingleNode("//" & sCadena, nsmgr)
            End If

            sTag = IIf(sVersion = "3.3", "Rfc", "rfc")
            ' The receiver follows the same rules as the issuer: RFC required, name defaulting to
            ' "-".
            aCFDI(4) = nodeXML.Attributes(sTag).Value

            sTag = IIf(sVersion = "3.3", "Nombre", "nombre")
            If nodeXML.Attributes(sTag) Is Nothing Then
                aCFDI(5) = "-"
            Else
                aCFDI(5) = nodeXML.Attributes(sTag).Value
            End If

            'Carga de los Impuestos (Retenidos y Trasladados)
            sNodoBusqueda = "Impuestos"     ' Retenciones, Traslados
            sError = "Error al verificar el archivo XML del documento " & IIf(bCFDI, "CFDI", "CFD") & ", cargando datos del nodo " & sNodoBusqueda
            sCadena = sBase & "Comprobante/" & sBase & sNodoBusqueda
            n_ListNodos = docXML.GetElementsByTagName(sBase & sNodoBusqueda)
            If n_ListNodos Is Nothing Then      'Datos de Comprobante
                n_ListNodos = docXML.SelectNodes("//" & sCadena, nsmgr)
            End If
            nodeXML = n_ListNodos(0)

            'Impuestos retenidos
            sNodoBusqueda = "Retenciones"
            sError = "Error al verificar el archivo XML del documento " & IIf(bCFDI, "CFDI", "CFD") & ", cargando datos del nodo " & sNodoBusqueda
            ' The XPath reaches only the Impuestos node directly under Comprobante. Tax nodes
            ' nested elsewhere, such as per line item, are not collected.
            sDato = sCadena & "/" & sBase & "Retenciones/" & sBase & "Retencion"
            n_ListNodos = docXML.SelectNodes("//" & sDato, nsmgr)
            If n_ListNodos Is Nothing Then
                n_ListNodos = docXML.GetElementsByTagName(sBase & "Retencion")
            End If

            Dim sDatosImpuestos As String = ""
            If Not n_ListNodos Is Nothing Then
                ii = 1
                ' Each withholding becomes "tax|amount", and entries are joined with "||". For
                ' example, codes 002 with 160.00 and 001 with 100.00 give
                ' "IVA|160.00||ISR|100.00". A missing attribute raises an error, and no
                ' withholdings leave an empty string.
                For Each nodeXML In n_ListNodos
                    If sDatosImpuestos <> "" Then sDatosImpuestos &= "||"
                    Dim iDato As Integer
                    For iDato = 1 To 2
                        sTag = IIf(sVersion = "3.3", Choose(iDato, "Impuesto", "Importe"), Choose(iDato, "impuesto", "importe"))
                        sDato = nodeXML.Attributes.GetNamedItem(sTag).Value
                        If sVersion = "3.3" And iDato = 1 Then
                            Select Case sDato
                                Case "001"
                                    sDato = "ISR"
                                Case "002"
                                    sDato = "IVA"
                                Case "003"
                                    sDato = "IEPS"
                            End Select
                        End If
                        sDatosImpuestos &= sDato
                        If iDato = 1 Then sDatosImpuestos &= "|"
                    Next
                    ii += 1
                Next
            End If
            aCFDI(11) = sDatosImpuestos

            'Impuestos trasladados
            sNodoBusqueda = "Traslados"
            sError = "Error al verificar el archivo XML del documento " & IIf(bCFDI, "CFDI", "CFD") & ", cargando datos del nodo " & sNodoBusqueda
            ' This uses the same Comprobante-level path as the withholdings, so only
            ' document-level transferred taxes are read.
            sDato = sCadena & "/" & sBase & "Traslados/" & sBase & "Traslado"
            n_ListNodos = docXML.SelectNodes("//" & sDato, nsmgr)
            If n_ListNodos Is Nothing Then
                n_ListNodos = docXML.GetElementsByTagName(sBase & "Traslado")
            End If

            sDatosImpuestos = ""
            ii = 1
            For Each nodeXML In n_ListNodos
                If sDatosImpuestos <> "" Then sDatosImpuestos &= "||"
                Dim iDato As Integer
                ' Each transferred tax becomes "tax|rate|amount", with "||" between entries. For
                ' example, 002, 0.160000 and 320.00 give "IVA|16.0000|320.00".
                For iDato = 1 To 3
                    sTag = IIf(sVersion = "3.3", Choose(iDato, "Impuesto", "TasaOCuota", "Importe"), Choose(iDato, "impuesto", "tasa", "importe"))
                    sDato = nodeXML.Attributes.GetNamedItem(sTag).Value
                    If sVersion = "3.3" And iDato = 1 Then
                        Select Case sDato
                            Case "001"
                                sDato = "ISR"
                            Case "002"
                                sDato = "IVA"
                            Case "003"
                                sDato = "IEPS"
                        End Select
                    ElseIf sVersion = "3.3" And iDato = 2 Then
                        ' In 3.3 the rate is a fraction; it is converted with CVDoble, multiplied
                        ' by 100 and formatted to four decimals. A 3.2 "tasa" is kept as written.
                        sDato = Format(CVDoble(sDato) * 100, "0.0000")
                    End If
                    sDatosImpuestos &= sDato
                    If iDato < 3 Then sDatosImpuestos &= "|"
                Next
                ii += 1
            Next
            aCFDI(10) = sDatosImpuestos

            'Carga de los datos del timbre fiscal
            If bCFDI Then      'Sólo si es CFDI
                ' CFD documents skip this block, so slots 1 and 9 stay Nothing for them.
                sError = "Error al verificar el archivo XML del documento " & IIf(bCFDI, "CFDI", "CFD") & ", verificando nodo CFDI"
                'Buscar Datos de Timbre Fiscal /Comprobante/Complemento/
                nodeXML = docXML.SelectSingleNode("//tfd:TimbreFiscalDigital", nsmgr)
                If nodeXML Is Nothing Then
                    nodeXML = docXML.SelectSingleNode("cfdi:Comprobante/cfdi:Complemento/tfd:TimbreFiscalDigital", nsmgr)
                End If
                If nodeXML Is Nothing Then
                    n_ListNodos = docXML.GetElementsByTagName("tfd:TimbreFiscalDigital")
                    nodeXML = n_ListNodos(0)
                End If

                sNodoBusqueda = "CFDI"
                sError = "Error al verificar el archivo XML del documento " & IIf(bCFDI, "CFDI", "CFD") & ", cargando datos del nodo " & sNodoBusqueda
                aCFDI(1) = nodeXML.Attributes("UUID").Value         'UUID Folio XML
                aCFDI(9) = nodeXML.Attributes("FechaTimbrado").Value
            End If

            docXML = Nothing
            ' Success is reported as False, matching the inverted convention of the callers.
            Return False

L_Error:
            If Err.Number <> 0 Then
                sError = sError & vbNewLine & "Error # " & Err.Number & "; " & Err.Description

                ' When the error text contains "META" (case-insensitive), the file is scanned for
                ' a specific login-form tag. If that tag is present, the function returns True
                ' without showing a message, so the caller still treats the read as failed.
                If InStr(sError, "META", CompareMethod.Text) > 0 Then   'Verificando login del servicio del SAT
                    Dim sTextoXML As String = My.Computer.FileSystem.ReadAllText(sArchivoXML)
                    Dim sTextoLogin1 As String = "<form method=""POST"" enctype=""application/x-www-form-urlencoded"" action=""/nidp/wsfed/ep?id=SATUPCFDiCon&sid=0&option=credential&sid=0"">"
                    If InStr(sTextoXML, sTextoLogin1, CompareMethod.Text) > 0 Then
                        Return True
                    End If
                End If
            End If

            ' All other failures are reported once in a message box before returning True.
            MsgBox(sError, vbCritical, "Cargar datos desde archivos CFDIs")
            Resume L_Retorno
L_Retorno:
            Return True
        End Function

#End Region 'Funciones

    End Module
#End Region 'modCFD

End Namespace
