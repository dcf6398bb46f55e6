Imports System.Xml
Imports System.Xml.Serialization

Namespace ACE_CFDI
Partial Module modCFD

    '------------------------------------------------------------------------------------------
    ' CFDI 4.0. Lee las mismas secciones y claves del INI que el CFDI 3.3 (pfrCFDIv33_Comprobante,
    ' con los mismos complementos) y además las que agrega la versión 4.0:
    '   [Comprobante]       Exportacion (01 si falta)
    '   [Receptor]          DomicilioFiscalReceptor, RegimenFiscalReceptor
    '   [CONCEPTO]          ObjetoImp<n> (si falta: 02 cuando el concepto lleva impuestos, si no 01)
    '   [Impuestos]         TrasladoBase<nn>, la base de cada traslado del comprobante
    '   [InformacionGlobal] Periodicidad, Meses, Año; el nodo va sólo cuando hay Periodicidad
    '------------------------------------------------------------------------------------------
    Private Function pfrCFDIv40_Comprobante(ByRef comprobante As ACE_CFDI40.Comprobante, ByRef certificado As Certificado,
                                            ByRef complementosCFDI As ACE_CFDI33.ACE_CFDIv33.Complementos, ByRef complementoXML As List(Of XmlElement),
                                            ByRef schemaCFDI As String, ByRef fProceso As frmProceso, ByRef EsVersionParaAdenda As Integer,
                                            ByRef sError As String) As Boolean
        Dim comprobante33 As New ACE_CFDI33.Comprobante
        Dim sSchema40 As String = schemaCFDI
        If Not pfrCFDIv33_Comprobante(comprobante33, certificado, complementosCFDI, complementoXML, schemaCFDI, fProceso, sError) Then Return False

        sError = "Error al cargar los datos del CFDI 4.0"
        ' Los nodos que 4.0 comparte con 3.3 se llaman igual: el comprobante pasa por su XML con el
        ' namespace de 4.0, y el esquema base del 3.3 se cambia por el de 4.0.
        Dim sXml As New IO.StringWriter
        Call New XmlSerializer(GetType(ACE_CFDI33.Comprobante)).Serialize(sXml, comprobante33)
        comprobante = CType(New XmlSerializer(GetType(ACE_CFDI40.Comprobante)).Deserialize(
                            New IO.StringReader(sXml.ToString().Replace("http://www.sat.gob.mx/cfd/3", "http://www.sat.gob.mx/cfd/4"))), ACE_CFDI40.Comprobante)
        schemaCFDI = schemaCFDI.Replace("http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd", sSchema40)

        comprobante.Version = "4.0"
        comprobante.Exportacion = pfwIni_Leer(sArchivoIni, "Comprobante", "Exportacion", "01")
        comprobante.Receptor.DomicilioFiscalReceptor = pfwIni_Leer(sArchivoIni, "Receptor", "DomicilioFiscalReceptor", "")
        comprobante.Receptor.RegimenFiscalReceptor = pfwIni_Leer(sArchivoIni, "Receptor", "RegimenFiscalReceptor", "")
        For iConcepto As Integer = 0 To comprobante.Conceptos.Length - 1
            With comprobante.Conceptos(iConcepto)
                .ObjetoImp = pfwIni_Leer(sArchivoIni, "CONCEPTO", "ObjetoImp" & Format(iConcepto, "0"), If(.Impuestos Is Nothing, "01", "02"))
            End With
        Next
        If comprobante.Impuestos IsNot Nothing AndAlso comprobante.Impuestos.Traslados IsNot Nothing Then
            For iTraslado As Integer = 0 To comprobante.Impuestos.Traslados.Length - 1
                comprobante.Impuestos.Traslados(iTraslado).Base = CDec(pfwIni_Leer(sArchivoIni, "Impuestos", "TrasladoBase" & Format(iTraslado, "00"), "0"))
            Next
        End If
        If pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Periodicidad", "") <> "" Then
            comprobante.InformacionGlobal = New ACE_CFDI40.ComprobanteInformacionGlobal With {
                .Periodicidad = pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Periodicidad", ""),
                .Meses = pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Meses", ""),
                .Año = pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Año", "")}
        End If
        Return True
    End Function

    ''' <summary>
    ''' Guarda en la sección TimbreFiscal del INI los datos del timbre que devolvió el timbrado:
    ''' UUID, FechaTimbrado, RfcProvCertif, NoCertificadoSAT, SelloSAT y SelloCFD. Todo sale del
    ''' timbre, así sirve igual a facturas y retenciones. True sólo cuando hay timbre con UUID.
    ''' </summary>
    Private Function pfrCFDIv40_TimbreFiscal(ByVal comprobante As ACE_CFDI40.Comprobante, ByVal timbre As Timbre, ByRef sError As String) As Boolean
        sError = "No se puede localizar el Timbre Fiscal Digital del comprobante"
        If timbre Is Nothing OrElse String.IsNullOrEmpty(timbre.UUID) Then Return False
        sError = "Error al guardar los datos del Timbre Fiscal Digital"
        pfwIni_Guardar(sArchivoIni, "TimbreFiscal", "UUID", timbre.UUID)
        pfwIni_Guardar(sArchivoIni, "TimbreFiscal", "FechaTimbrado", timbre.FechaTimbrado)
        pfwIni_Guardar(sArchivoIni, "TimbreFiscal", "RfcProvCertif", timbre.RfcProvCertif)
        pfwIni_Guardar(sArchivoIni, "TimbreFiscal", "NoCertificadoSAT", timbre.NoCertificadoSAT)
        pfwIni_Guardar(sArchivoIni, "TimbreFiscal", "SelloSAT", timbre.SelloSAT)
        pfwIni_Guardar(sArchivoIni, "TimbreFiscal", "SelloCFD", timbre.SelloCFD)
        Return True
    End Function

End Module
End Namespace
