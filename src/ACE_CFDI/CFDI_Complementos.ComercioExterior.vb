' Models the Comercio Exterior 1.1 element for XmlSerializer. It runs from the ComercioExterior
' root down to Emisor, Propietario, Receptor, Destinatario and Mercancias, which are written as
' child elements in that declared order. Several amounts are Integer or Decimal fields, which the
' serializer would always write, even as 0, without a companion XxxSpecified flag; the flags here
' decide which of them appear. String attributes are omitted when Nothing, and those with a flag
' also need it set to True.
Imports System.Xml.Serialization

' Complemento Comercio Exterior 1.1 del SAT, con los miembros que llena pfrCFDI_Complementos_ComercioExterior.
Namespace ACE_CFDI.CFDI_Complementos

    <XmlRoot("ComercioExterior", [Namespace]:="http://www.sat.gob.mx/ComercioExterior11")>
    Public Class ComercioExterior
        Public Emisor As ComercioExteriorEmisor
        ''' <summary>
        ''' Propietario and Destinatario are flattened into repeated elements. Mercancias is instead
        ''' wrapped in a Mercancias element with Mercancia children.
        ''' </summary>
        <XmlElement("Propietario")> Public Propietario As ComercioExteriorPropietario()
        Public Receptor As ComercioExteriorReceptor
        <XmlElement("Destinatario")> Public Destinatario As ComercioExteriorDestinatario()
        <XmlArrayItem("Mercancia")> Public Mercancias As ComercioExteriorMercancia()
        <XmlAttribute> Public Version As String
        <XmlAttribute> Public MotivoTraslado As String
        <XmlIgnore> Public MotivoTrasladoSpecified As Boolean
        <XmlAttribute> Public TipoOperacion As String
        <XmlAttribute> Public ClaveDePedimento As String
        <XmlIgnore> Public ClaveDePedimentoSpecified As Boolean
        ''' <summary>
        ''' CertificadoOrigen is an Integer, so the attribute is dropped unless
        ''' CertificadoOrigenSpecified is True. When the flag is True, the value is written as plain
        ''' digits, for example 0 or 1.
        ''' </summary>
        <XmlAttribute> Public CertificadoOrigen As Integer
        <XmlIgnore> Public CertificadoOrigenSpecified As Boolean
        <XmlAttribute> Public NumCertificadoOrigen As String
        <XmlAttribute> Public NumeroExportadorConfiable As String
        <XmlAttribute> Public Incoterm As String
        <XmlIgnore> Public IncotermSpecified As Boolean
        <XmlAttribute> Public Subdivision As Integer
        <XmlIgnore> Public SubdivisionSpecified As Boolean
        <XmlAttribute> Public Observaciones As String
        ''' <summary>
        ''' Decimal values are written in invariant culture with their own scale, so a TipoCambioUSD
        ''' of 19.8750D is written as 19.8750. Any rounding to the schema's decimals has to happen
        ''' before assignment.
        ''' </summary>
        <XmlAttribute> Public TipoCambioUSD As Decimal
        <XmlIgnore> Public TipoCambioUSDSpecified As Boolean
        <XmlAttribute> Public TotalUSD As Decimal
        <XmlIgnore> Public TotalUSDSpecified As Boolean
    End Class

    Public Class ComercioExteriorEmisor
        Public Domicilio As ComercioExteriorEmisorDomicilio
        <XmlAttribute> Public Curp As String
    End Class

    ''' <summary>
    ''' Domicilio de comercio exterior (receptor y destinatario).
    ''' </summary>
    Public Class ComercioExteriorReceptorDomicilio
        <XmlAttribute> Public Calle As String
        <XmlAttribute> Public NumeroExterior As String
        <XmlAttribute> Public NumeroInterior As String
        <XmlAttribute> Public Colonia As String
        <XmlAttribute> Public Localidad As String
        <XmlAttribute> Public Referencia As String
        <XmlAttribute> Public Municipio As String
        <XmlAttribute> Public Estado As String
        <XmlAttribute> Public Pais As String
        <XmlAttribute> Public CodigoPostal As String
    End Class

    Public Class ComercioExteriorDestinatarioDomicilio
        Inherits ComercioExteriorReceptorDomicilio
    End Class

    ''' <summary>
    ''' Adds flags for Colonia, Localidad and Municipio, so only the emisor's address can suppress
    ''' those three attributes by flag. The flags start as False, which hides the attributes even
    ''' when they are set. The receptor and destinatario addresses write these attributes whenever
    ''' they are not Nothing.
    ''' </summary>
    Public Class ComercioExteriorEmisorDomicilio
        Inherits ComercioExteriorReceptorDomicilio
        <XmlIgnore> Public ColoniaSpecified As Boolean
        <XmlIgnore> Public LocalidadSpecified As Boolean
        <XmlIgnore> Public MunicipioSpecified As Boolean
    End Class

    Public Class ComercioExteriorPropietario
        <XmlAttribute> Public NumRegIdTrib As String
        <XmlAttribute> Public ResidenciaFiscal As String
    End Class

    Public Class ComercioExteriorReceptor
        Public Domicilio As ComercioExteriorReceptorDomicilio
        <XmlAttribute> Public NumRegIdTrib As String
    End Class

    Public Class ComercioExteriorDestinatario
        ''' <summary>
        ''' A destinatario may carry several addresses, and each is flattened as its own Domicilio
        ''' element.
        ''' </summary>
        <XmlElement("Domicilio")> Public Domicilio As ComercioExteriorDestinatarioDomicilio()
        <XmlAttribute> Public NumRegIdTrib As String
        <XmlAttribute> Public Nombre As String
    End Class

    Public Class ComercioExteriorMercancia
        <XmlElement("DescripcionesEspecificas")> Public DescripcionesEspecificas As ComercioExteriorMercanciaDescripcionesEspecificas()
        <XmlAttribute> Public NoIdentificacion As String
        <XmlAttribute> Public FraccionArancelaria As String
        <XmlIgnore> Public FraccionArancelariaSpecified As Boolean
        <XmlAttribute> Public CantidadAduana As Decimal
        <XmlIgnore> Public CantidadAduanaSpecified As Boolean
        <XmlAttribute> Public UnidadAduana As String
        <XmlIgnore> Public UnidadAduanaSpecified As Boolean
        <XmlAttribute> Public ValorUnitarioAduana As Decimal
        <XmlIgnore> Public ValorUnitarioAduanaSpecified As Boolean
        ''' <summary>
        ''' ValorDolares has no flag, so it is always written, as 0 when never assigned.
        ''' </summary>
        <XmlAttribute> Public ValorDolares As Decimal
    End Class

    Public Class ComercioExteriorMercanciaDescripcionesEspecificas
        <XmlAttribute> Public Marca As String
        <XmlAttribute> Public Modelo As String
        <XmlAttribute> Public SubModelo As String
        <XmlAttribute> Public NumeroSerie As String
    End Class

End Namespace
