' Stand-in for the maker's ACE_Timbrado library: the stamping programs, the building, sealing and
' stamping of 3.3 invoices (CFDI_Sellado), the Retenciones 2.0 model, with SAT's element and
' attribute names and namespace, and the flags of the withholding complements.
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Serialization
Imports ACE_Util

Namespace ACE_Timbrado

    ''' <summary>
    ''' Programa que timbra: ACE/programa 1, 2 o 3 del INI.
    ''' </summary>
    Public Enum Programas
        Facturaw = 1
        api = 2
        NM = 3
    End Enum

End Namespace

Namespace ACE_Timbrado.Timbrado

    Public Module modTimbrado
        ''' <summary>
        ''' Arma el XML 3.3 con sus complementos, lo sella con el CSD, lo timbra si boTimbrado y lo
        ''' guarda en sNomArchivo, como CFDI_CreaXML de 4.0.
        ''' </summary>
        Public Function CFDI_CreaXML(comprobante As ACE_CFDI33.Comprobante, certificado As Certificado, sNomArchivo As String, API_KEY As String,
                                     boTimbrado As Boolean, complementoXML As List(Of XmlElement), complementos As ACE_CFDI33.ACE_CFDIv33.Complementos,
                                     sPathApp As String, xsiSchemaLocation As String, programa As Programas, realizadoPor As String,
                                     sArchivoIni As String, configuracion As CFDI_Configuracion, proceso As Form,
                                     timbre As ACE_CFDI33.TimbreFiscalDigital, ByRef cadenaOriginal As String, ByRef advertencias As String) As Boolean
            Return CFDI_Sellado.CreaXML(comprobante, "cfdi", certificado, sNomArchivo, boTimbrado, complementoXML, xsiSchemaLocation, configuracion, timbre, cadenaOriginal, advertencias)
        End Function
    End Module

End Namespace

Namespace ACE_Timbrado.Retenciones20

    Public Class Timbrado
        ''' <summary>
        ''' Complementos de retenciones. Complementos/Complementos del INI es la suma de sus bits:
        ''' 2 Dividendos, 4 Pagos a extranjeros, 64 Intereses...
        ''' </summary>
        <Flags>
        Public Enum ComplementosRetenciones As Integer
            Retenciones = 1
            Dividendos = 2
            PagosaExtranjeros = 4
            EnajenacionAcciones = 8
            ArrendamientoEnFideicomiso = 16
            Fideicomisonoempresarial = 32
            Intereses = 64
            Intereseshipotecarios = 128
            Operacionesconderivados = 256
            PlanesDeRetiro11 = 512
            Premios = 1024
            SectorFinanciero = 2048
            ServiciosPlataformasTecnologicas = 4096
        End Enum
    End Class

    <XmlRoot("Retenciones", [Namespace]:=Retenciones.NS)>
    Public Class Retenciones
        Public Const NS As String = "http://www.sat.gob.mx/esquemas/retencionpago/2"
        Public CfdiRetenRelacionados As RetencionesCfdiRetenRelacionados
        Public Emisor As RetencionesEmisor
        Public Receptor As RetencionesReceptor
        Public Periodo As RetencionesPeriodo
        Public Totales As RetencionesTotales
        Public Complemento As RetencionesComplemento
        <XmlAttribute> Public Version As String
        <XmlAttribute> Public FolioInt As String
        <XmlAttribute> Public NoCertificado As String
        <XmlAttribute> Public FechaExp As String
        <XmlAttribute> Public LugarExpRetenc As String
        <XmlAttribute> Public CveRetenc As String
        <XmlAttribute> Public DescRetenc As String
    End Class

    Public Class RetencionesCfdiRetenRelacionados
        <XmlAttribute> Public TipoRelacion As String
        <XmlAttribute> Public UUID As String
    End Class

    Public Class RetencionesEmisor
        <XmlAttribute> Public RfcE As String
        <XmlAttribute> Public NomDenRazSocE As String
        <XmlAttribute> Public RegimenFiscalE As String
    End Class

    Public Enum RetencionesReceptorNacionalidadR
        Nacional
        Extranjero
    End Enum

    Public Class RetencionesReceptor
        <XmlElement("Nacional", GetType(RetencionesReceptorNacional))>
        <XmlElement("Extranjero", GetType(RetencionesReceptorExtranjero))>
        Public Item As Object
        <XmlAttribute> Public NacionalidadR As RetencionesReceptorNacionalidadR
    End Class

    Public Class RetencionesReceptorNacional
        <XmlAttribute> Public RfcR As String
        <XmlAttribute> Public NomDenRazSocR As String
        <XmlAttribute> Public CurpR As String
        <XmlAttribute> Public DomicilioFiscalR As String
    End Class

    Public Class RetencionesReceptorExtranjero
        <XmlAttribute> Public NumRegIdTribR As String
        <XmlAttribute> Public NomDenRazSocR As String
    End Class

    Public Class RetencionesPeriodo
        <XmlAttribute> Public MesIni As String
        <XmlAttribute> Public MesFin As String
        <XmlAttribute> Public Ejercicio As String
    End Class

    Public Class RetencionesTotales
        <XmlElement("ImpRetenidos")> Public ImpRetenidos As RetencionesTotalesImpRetenidos()
        <XmlAttribute> Public MontoTotOperacion As Decimal
        <XmlAttribute> Public MontoTotGrav As Decimal
        <XmlAttribute> Public MontoTotExent As Decimal
        <XmlAttribute> Public MontoTotRet As Decimal
        <XmlAttribute> Public UtilidadBimestral As Decimal
        <XmlIgnore> Public UtilidadBimestralSpecified As Boolean
        <XmlAttribute> Public ISRCorrespondiente As Decimal
        <XmlIgnore> Public ISRCorrespondienteSpecified As Boolean
    End Class

    Public Class RetencionesTotalesImpRetenidos
        <XmlAttribute> Public BaseRet As Decimal
        <XmlIgnore> Public BaseRetSpecified As Boolean
        <XmlAttribute> Public ImpuestoRet As String
        <XmlIgnore> Public ImpuestoRetSpecified As Boolean
        <XmlAttribute> Public MontoRet As Decimal
        <XmlAttribute> Public TipoPagoRet As String
    End Class

    Public Class RetencionesComplemento
        <XmlAnyElement> Public Any As XmlElement()
    End Class

End Namespace
