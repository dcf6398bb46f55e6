' Holds the XmlSerializer models for five separate complements, each with its own XmlRoot name and
' namespace, so each root class is serialized on its own. Attribute names come straight from field
' names, so the lower-case and mixed-case spellings here are the spellings written to XML. Enum
' fields are written by member name unless XmlEnum gives other text. Decimal, Date and enum fields
' without a Specified flag are always written, using their default value when unassigned.
Imports System.Xml.Serialization

' Complementos del SAT que llena el generador del CFDI 3.3 (pfrCFDIv33_Comprobante): por cuenta de
' terceros e instituciones educativas en los conceptos; impuestos locales, donatarias y recibo de
' pagos en el comprobante.
Namespace ACE_CFDI.CFDI_Complementos

    <XmlRoot("PorCuentadeTerceros", [Namespace]:="http://www.sat.gob.mx/terceros")>
    Public Class PorCuentadeTerceros
        Public InformacionFiscalTercero As PorCuentadeTercerosInformacionFiscalTercero
        Public Impuestos As PorCuentadeTercerosImpuestos
        ''' <summary>
        ''' The lower-case version, rfc and nombre are written exactly as spelled here, so renaming
        ''' a field renames the attribute.
        ''' </summary>
        <XmlAttribute> Public version As String
        <XmlAttribute> Public rfc As String
        <XmlAttribute> Public nombre As String
    End Class

    Public Class PorCuentadeTercerosInformacionFiscalTercero
        <XmlAttribute> Public calle As String
        <XmlAttribute> Public noExterior As String
        <XmlAttribute> Public noInterior As String
        <XmlAttribute> Public colonia As String
        <XmlAttribute> Public localidad As String
        <XmlAttribute> Public referencia As String
        <XmlAttribute> Public municipio As String
        <XmlAttribute> Public estado As String
        <XmlAttribute> Public pais As String
        <XmlAttribute> Public codigoPostal As String
    End Class

    Public Class PorCuentadeTercerosImpuestos
        ''' <summary>
        ''' Both arrays are wrapped, as Retenciones with Retencion children and as Traslados with
        ''' Traslado children. A Nothing array leaves out its wrapper.
        ''' </summary>
        <XmlArrayItem("Retencion")> Public Retenciones As PorCuentadeTercerosImpuestosRetencion()
        <XmlArrayItem("Traslado")> Public Traslados As PorCuentadeTercerosImpuestosTraslado()
    End Class

    ''' <summary>
    ''' Without XmlEnum the serializer writes the member names, so ISR and IVA are the exact
    ''' attribute texts.
    ''' </summary>
    Public Enum PorCuentadeTercerosImpuestosRetencionImpuesto
        ISR
        IVA
    End Enum

    Public Class PorCuentadeTercerosImpuestosRetencion
        ''' <summary>
        ''' This enum field has no flag, so an unassigned retención is written as ISR, the member
        ''' with value 0.
        ''' </summary>
        <XmlAttribute> Public impuesto As PorCuentadeTercerosImpuestosRetencionImpuesto
        <XmlAttribute> Public importe As String
    End Class

    Public Enum PorCuentadeTercerosImpuestosTrasladoImpuesto
        IVA
        IEPS
    End Enum

    Public Class PorCuentadeTercerosImpuestosTraslado
        <XmlAttribute> Public impuesto As PorCuentadeTercerosImpuestosTrasladoImpuesto
        ''' <summary>
        ''' tasa and importe are Decimals written with their scale, so 0.160000D becomes 0.160000.
        ''' The retención importe above is a String and is written as given.
        ''' </summary>
        <XmlAttribute> Public tasa As Decimal
        <XmlAttribute> Public importe As Decimal
    End Class

    <XmlRoot("instEducativas", [Namespace]:="http://www.sat.gob.mx/iedu")>
    Public Class instEducativas
        <XmlAttribute> Public version As String
        <XmlAttribute> Public nombreAlumno As String
        <XmlAttribute> Public CURP As String
        ''' <summary>
        ''' There is no Specified flag here, so an unassigned nivelEducativo is written as
        ''' Preescolar, the text of member 0.
        ''' </summary>
        <XmlAttribute> Public nivelEducativo As instEducativasNivelEducativo
        <XmlAttribute> Public autRVOE As String
        <XmlAttribute> Public rfcPago As String
    End Class

    Public Enum instEducativasNivelEducativo
        <XmlEnum("Preescolar")> preescolar
        <XmlEnum("Primaria")> primaria
        <XmlEnum("Secundaria")> secundaria
        ''' <summary>
        ''' The XmlEnum texts, including their spaces and the accented é, are what appear in the
        ''' XML. The member names themselves are never written.
        ''' </summary>
        <XmlEnum("Profesional técnico")> ProfesionalTécnico
        <XmlEnum("Bachillerato o su equivalente")> BachilleratoOSuEquivalente
    End Enum

    <XmlRoot("ImpuestosLocales", [Namespace]:="http://www.sat.gob.mx/implocal")>
    Public Class ImpuestosLocales
        ''' <summary>
        ''' Both arrays are flattened, and every RetencionesLocales element comes before every
        ''' TrasladosLocales element.
        ''' </summary>
        <XmlElement("RetencionesLocales")> Public RetencionesLocales As ImpuestosLocalesRetencionesLocales()
        <XmlElement("TrasladosLocales")> Public TrasladosLocales As ImpuestosLocalesTrasladosLocales()
        <XmlAttribute> Public version As String
        ''' <summary>
        ''' The totals are not computed here. They are written as assigned, or as 0 when left unset.
        ''' </summary>
        <XmlAttribute> Public TotaldeRetenciones As Decimal
        <XmlAttribute> Public TotaldeTraslados As Decimal
    End Class

    Public Class ImpuestosLocalesRetencionesLocales
        <XmlAttribute> Public ImpLocRetenido As String
        <XmlAttribute> Public TasadeRetencion As Decimal
        <XmlAttribute> Public Importe As Decimal
    End Class

    Public Class ImpuestosLocalesTrasladosLocales
        <XmlAttribute> Public ImpLocTrasladado As String
        <XmlAttribute> Public TasadeTraslado As Decimal
        <XmlAttribute> Public Importe As Decimal
    End Class

    <XmlRoot("Donatarias", [Namespace]:="http://www.sat.gob.mx/donat")>
    Public Class Donatarias
        <XmlAttribute> Public version As String
        <XmlAttribute> Public noAutorizacion As String
        ''' <summary>
        ''' DataType date writes only the calendar part, as year-month-day, and drops any time. An
        ''' unassigned Date is written as 0001-01-01.
        ''' </summary>
        <XmlAttribute(DataType:="date")> Public fechaAutorizacion As Date
        <XmlAttribute> Public leyenda As String
    End Class

    <XmlRoot("Pagos", [Namespace]:="http://www.sat.gob.mx/Pagos")>
    Public Class Pagos
        ''' <summary>
        ''' Each payment becomes a flattened Pago element, and each Pago holds its own flattened
        ''' DoctoRelacionado children.
        ''' </summary>
        <XmlElement("Pago")> Public Pago As PagosPago()
        <XmlAttribute> Public Version As String
    End Class

    Public Class PagosPago
        <XmlElement("DoctoRelacionado")> Public DoctoRelacionado As PagosPagoDoctoRelacionado()
        <XmlAttribute> Public FechaPago As String
        <XmlAttribute> Public FormaDePagoP As String
        <XmlAttribute> Public MonedaP As String
        <XmlAttribute> Public TipoCambioP As Decimal
        <XmlIgnore> Public TipoCambioPSpecified As Boolean
        <XmlAttribute> Public Monto As String
        <XmlAttribute> Public NumOperacion As String
        <XmlAttribute> Public RfcEmisorCtaOrd As String
        <XmlAttribute> Public NomBancoOrdExt As String
        <XmlAttribute> Public CtaOrdenante As String
        <XmlAttribute> Public RfcEmisorCtaBen As String
        <XmlAttribute> Public CtaBeneficiario As String
        ''' <summary>
        ''' An enum field defaults to 0, which is not a c_TipoCadenaPago member, and XmlSerializer
        ''' throws when it writes an undefined enum value. TipoCadPagoSpecified should therefore
        ''' become True only after Item01 is assigned.
        ''' </summary>
        <XmlAttribute> Public TipoCadPago As c_TipoCadenaPago
        <XmlIgnore> Public TipoCadPagoSpecified As Boolean
        ''' <summary>
        ''' Byte arrays with DataType base64Binary are encoded as base64 text when written and are
        ''' omitted when Nothing. CadPago, by contrast, is plain text.
        ''' </summary>
        <XmlAttribute(DataType:="base64Binary")> Public CertPago As Byte()
        <XmlAttribute> Public CadPago As String
        <XmlAttribute(DataType:="base64Binary")> Public SelloPago As Byte()
    End Class

    ''' <summary>
    ''' Tipo de cadena de pago (catálogo c_TipoCadenaPago del SAT): 01, SPEI.
    ''' </summary>
    Public Enum c_TipoCadenaPago
        <XmlEnum("01")> Item01 = 1
    End Enum

    Public Class PagosPagoDoctoRelacionado
        <XmlAttribute> Public IdDocumento As String
        <XmlAttribute> Public Serie As String
        <XmlAttribute> Public Folio As String
        <XmlAttribute> Public MonedaDR As String
        <XmlAttribute> Public TipoCambioDR As Decimal
        <XmlIgnore> Public TipoCambioDRSpecified As Boolean
        <XmlAttribute> Public MetodoDePagoDR As String
        <XmlAttribute> Public NumParcialidad As String
        ''' <summary>
        ''' Each balance has its own flag, so ImpSaldoAnt, ImpPagado and ImpSaldoInsoluto are
        ''' emitted independently. With all three flags True and values 1000, 400 and 600, those
        ''' values are written as assigned, and no relation between them is enforced here.
        ''' </summary>
        <XmlAttribute> Public ImpSaldoAnt As Decimal
        <XmlIgnore> Public ImpSaldoAntSpecified As Boolean
        <XmlAttribute> Public ImpPagado As Decimal
        <XmlIgnore> Public ImpPagadoSpecified As Boolean
        <XmlAttribute> Public ImpSaldoInsoluto As Decimal
        <XmlIgnore> Public ImpSaldoInsolutoSpecified As Boolean
    End Class

End Namespace
