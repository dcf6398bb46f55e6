' Stand-in for the maker's ACE_CFDI40 library: the complement flags, CFDI_CreaComplemento in the
' form that takes the complement's namespace URL (withholdings), and the building, sealing and
' stamping of 4.0 invoices and Retenciones 2.0 (CFDI_Sellado).
Imports System.Windows.Forms
Imports System.Xml
Imports ACE_Util

Namespace ACE_CFDI40

    Public Class ACE_CFDIv40

        ''' <summary>
        ''' Complementos del comprobante 4.0, con los mismos bits que los de 3.3.
        ''' </summary>
        <Flags>
        Public Enum Complementos As Integer
            Ninguno = 0
            Complemento_Nomina = 1 << 0
            ImpuestosLocales = 1 << 1
            PorCuentadeTerceros = 1 << 2
            InstEducativas = 1 << 3
            Pagos = 1 << 4
            ComercioExterior = 1 << 5
            ParcialesConstruccion = 1 << 6
            LeyendasFiscales = 1 << 7
            NotariosPublicos = 1 << 13
            VehiculoUsado = 1 << 14
            INE = 1 << 20
            CartaPorte = &H80000000
        End Enum

        ''' <summary>
        ''' Serializa un complemento de retenciones cuyo namespace es sUrl. Como en los esquemas del
        ''' SAT, el xsd está en sUrl/&lt;nombre&gt;.xsd y el prefijo es el último tramo de sUrl.
        ''' </summary>
        Public Shared Function CFDI_CreaComplemento(sUrl As String, complemento As Object, ByRef schema As String) As XmlElement
            Dim sNombre = sUrl.Substring(sUrl.LastIndexOf("/"c) + 1)
            Return ACE_Util.XmlComplemento.Crea(complemento, sNombre, sUrl & "/" & sNombre & ".xsd", schema)
        End Function

        ''' <summary>
        ''' Arma el XML 4.0 con sus complementos, lo sella con el CSD, lo timbra si boTimbrado y lo
        ''' guarda en sNomArchivo. La adenda, el CSD en base 64 y el API_KEY del PAC no se usan aquí.
        ''' </summary>
        Public Shared Function CFDI_CreaXML(comprobante As Comprobante, certificado As Certificado, sNomArchivo As String, API_KEY As String,
                                            boTimbrado As Boolean, complementoXML As List(Of XmlElement), complementos As Complementos,
                                            sPathApp As String, xsiSchemaLocation As String, boRetenciones As Boolean, sArchivoIni As String,
                                            EsVersionParaAdenda As Integer, CSD64 As String, bCSDSE As Boolean, bAdenda As Boolean,
                                            configuracion As CFDI_Configuracion, proceso As Form, timbre As TimbreFiscalDigital,
                                            ByRef cadenaOriginal As String, ByRef advertencias As String) As Boolean
            Return CFDI_Sellado.CreaXML(comprobante, "cfdi", certificado, sNomArchivo, boTimbrado, complementoXML, xsiSchemaLocation, configuracion, timbre, cadenaOriginal, advertencias)
        End Function

        ''' <summary>
        ''' Lo mismo para una retención (Retenciones 2.0).
        ''' </summary>
        Public Shared Function CFDI_CreaXML_Retenciones(retencion As ACE_Timbrado.Retenciones20.Retenciones, certificado As Certificado, sNomArchivo As String,
                                                        API_KEY As String, boTimbrado As Boolean, complementoXML As List(Of XmlElement),
                                                        complementos As ACE_Timbrado.Retenciones20.Timbrado.ComplementosRetenciones,
                                                        sPathApp As String, xsiSchemaLocation As String, boRetenciones As Boolean, sArchivoIni As String,
                                                        proceso As Form, timbre As TimbreFiscalDigital,
                                                        ByRef cadenaOriginal As String, ByRef advertencias As String) As Boolean
            Return CFDI_Sellado.CreaXML(retencion, "retenciones", certificado, sNomArchivo, boTimbrado, complementoXML, xsiSchemaLocation, New CFDI_Configuracion, timbre, cadenaOriginal, advertencias)
        End Function

    End Class

End Namespace
