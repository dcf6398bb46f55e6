' Stand-in for the maker's ACE_CFDI40 library: the CFDI 4.0 model, with the members the 4.0
' builder fills, under SAT's names and namespace, and the stamp it gets back.
Imports System.Xml
Imports System.Xml.Serialization

Namespace ACE_CFDI40

    <XmlRoot("Comprobante", [Namespace]:="http://www.sat.gob.mx/cfd/4")>
    Public Class Comprobante
        Public InformacionGlobal As ComprobanteInformacionGlobal
        <XmlElement("CfdiRelacionados")> Public CfdiRelacionados As ComprobanteCfdiRelacionados()
        Public Emisor As ComprobanteEmisor
        Public Receptor As ComprobanteReceptor
        <XmlArrayItem("Concepto")> Public Conceptos As ComprobanteConcepto()
        Public Impuestos As ComprobanteImpuestos
        <XmlElement("Complemento")> Public Complemento As ComprobanteComplemento()
        <XmlAttribute> Public Version As String
        <XmlAttribute> Public Serie As String
        <XmlAttribute> Public Folio As String
        <XmlAttribute> Public Fecha As String
        <XmlAttribute> Public FormaPago As String
        <XmlIgnore> Public FormaPagoSpecified As Boolean
        <XmlAttribute> Public NoCertificado As String
        <XmlAttribute> Public CondicionesDePago As String
        <XmlAttribute> Public SubTotal As String
        <XmlAttribute> Public Descuento As Decimal
        <XmlIgnore> Public DescuentoSpecified As Boolean
        <XmlAttribute> Public Moneda As String
        <XmlAttribute> Public TipoCambio As Decimal
        <XmlIgnore> Public TipoCambioSpecified As Boolean
        <XmlAttribute> Public Total As String
        <XmlAttribute> Public TipoDeComprobante As String
        <XmlAttribute> Public Exportacion As String
        <XmlAttribute> Public MetodoPago As String
        <XmlIgnore> Public MetodoPagoSpecified As Boolean
        <XmlAttribute> Public LugarExpedicion As String
        <XmlAttribute> Public Confirmacion As String
    End Class

    Public Class ComprobanteInformacionGlobal
        <XmlAttribute> Public Periodicidad As String
        <XmlAttribute> Public Meses As String
        <XmlAttribute> Public Año As String
    End Class

    Public Class ComprobanteCfdiRelacionados
        <XmlElement("CfdiRelacionado")> Public CfdiRelacionado As ComprobanteCfdiRelacionadosCfdiRelacionado()
        <XmlAttribute> Public TipoRelacion As String
    End Class

    Public Class ComprobanteCfdiRelacionadosCfdiRelacionado
        <XmlAttribute> Public UUID As String
    End Class

    Public Class ComprobanteEmisor
        <XmlAttribute> Public Rfc As String
        <XmlAttribute> Public Nombre As String
        <XmlAttribute> Public RegimenFiscal As String
    End Class

    Public Class ComprobanteReceptor
        <XmlAttribute> Public Rfc As String
        <XmlAttribute> Public Nombre As String
        <XmlAttribute> Public DomicilioFiscalReceptor As String
        <XmlAttribute> Public ResidenciaFiscal As String
        <XmlAttribute> Public NumRegIdTrib As String
        <XmlAttribute> Public RegimenFiscalReceptor As String
        <XmlAttribute> Public UsoCFDI As String
    End Class

    Public Class ComprobanteConcepto
        Public Impuestos As ComprobanteConceptoImpuestos
        <XmlElement("InformacionAduanera")> Public InformacionAduanera As ComprobanteConceptoInformacionAduanera()
        Public CuentaPredial As ComprobanteConceptoCuentaPredial
        Public ComplementoConcepto As ComprobanteConceptoComplementoConcepto
        <XmlAttribute> Public ClaveProdServ As String
        <XmlAttribute> Public NoIdentificacion As String
        <XmlAttribute> Public Cantidad As String
        <XmlAttribute> Public ClaveUnidad As String
        <XmlAttribute> Public Unidad As String
        <XmlAttribute> Public Descripcion As String
        <XmlAttribute> Public ValorUnitario As String
        <XmlAttribute> Public Importe As String
        <XmlAttribute> Public Descuento As Decimal
        <XmlAttribute> Public ObjetoImp As String
    End Class

    Public Class ComprobanteConceptoImpuestos
        <XmlArrayItem("Traslado")> Public Traslados As ComprobanteConceptoImpuestosTraslado()
        <XmlArrayItem("Retencion")> Public Retenciones As ComprobanteConceptoImpuestosRetencion()
    End Class

    Public Class ComprobanteConceptoImpuestosTraslado
        <XmlAttribute> Public Base As String
        <XmlAttribute> Public Impuesto As String
        <XmlAttribute> Public TipoFactor As String
        <XmlAttribute> Public TasaOCuota As Decimal
        <XmlIgnore> Public TasaOCuotaSpecified As Boolean
        <XmlAttribute> Public Importe As Decimal
        <XmlIgnore> Public ImporteSpecified As Boolean
    End Class

    Public Class ComprobanteConceptoImpuestosRetencion
        <XmlAttribute> Public Base As String
        <XmlAttribute> Public Impuesto As String
        <XmlAttribute> Public TipoFactor As String
        <XmlAttribute> Public TasaOCuota As Decimal
        <XmlAttribute> Public Importe As Decimal
    End Class

    Public Class ComprobanteConceptoInformacionAduanera
        <XmlAttribute> Public NumeroPedimento As String
    End Class

    Public Class ComprobanteConceptoCuentaPredial
        <XmlAttribute> Public Numero As String
    End Class

    Public Class ComprobanteConceptoComplementoConcepto
        <XmlAnyElement> Public Any As XmlElement()
    End Class

    Public Class ComprobanteImpuestos
        <XmlArrayItem("Retencion")> Public Retenciones As ComprobanteImpuestosRetencion()
        <XmlArrayItem("Traslado")> Public Traslados As ComprobanteImpuestosTraslado()
        <XmlAttribute> Public TotalImpuestosRetenidos As Decimal
        <XmlIgnore> Public TotalImpuestosRetenidosSpecified As Boolean
        <XmlAttribute> Public TotalImpuestosTrasladados As Decimal
        <XmlIgnore> Public TotalImpuestosTrasladadosSpecified As Boolean
    End Class

    Public Class ComprobanteImpuestosRetencion
        <XmlAttribute> Public Impuesto As String
        <XmlAttribute> Public Importe As Decimal
    End Class

    Public Class ComprobanteImpuestosTraslado
        <XmlAttribute> Public Base As Decimal
        <XmlAttribute> Public Impuesto As String
        <XmlAttribute> Public TipoFactor As String
        <XmlAttribute> Public TasaOCuota As Decimal
        <XmlIgnore> Public TasaOCuotaSpecified As Boolean
        <XmlAttribute> Public Importe As Decimal
        <XmlIgnore> Public ImporteSpecified As Boolean
    End Class

    Public Class ComprobanteComplemento
        <XmlAnyElement> Public Any As XmlElement()
    End Class

    ''' <summary>
    ''' Timbre Fiscal Digital que devuelve el timbrado de un CFDI 4.0 o de una retención.
    ''' </summary>
    Public Class TimbreFiscalDigital
        Inherits ACE_Util.Timbre
    End Class

End Namespace
