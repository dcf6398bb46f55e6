' Defines the classes that XmlSerializer turns into the SAT partial construction services
' complement: a root element with Version and NumPerLicoAut, holding a single Inmueble element
' with the property's address. The optional NoInterior and Referencia attributes are written only
' when their Specified flags are True.
Imports System.Xml.Serialization

' Complemento Servicios Parciales de Construcción 1.0 del SAT, con los miembros que llena
' pfrCFDI_Complementos_ParcialesCostrucción.
Namespace ACE_CFDI.CFDI_Complementos

    <XmlRoot("parcialesconstruccion", [Namespace]:="http://www.sat.gob.mx/servicioparcialconstruccion")>
    Public Class parcialesconstruccion
        Public Inmueble As ParcialesConstruccionInmueble
        <XmlAttribute> Public Version As String
        <XmlAttribute> Public NumPerLicoAut As String
    End Class

    Public Class ParcialesConstruccionInmueble
        <XmlAttribute> Public Calle As String
        <XmlAttribute> Public NoExterior As String
        <XmlAttribute> Public NoInterior As String
        ''' <summary>
        ''' NoInterior and Referencia are left out of the XML unless their Specified flag is set,
        ''' even when the string has a value.
        ''' </summary>
        <XmlIgnore> Public NoInteriorSpecified As Boolean
        <XmlAttribute> Public Colonia As String
        <XmlAttribute> Public Localidad As String
        <XmlAttribute> Public Referencia As String
        <XmlIgnore> Public ReferenciaSpecified As Boolean
        <XmlAttribute> Public Municipio As String
        ''' <summary>
        ''' Unlike the notary complement, Estado here is a free string and is not tied to the
        ''' two-digit state catalog enum.
        ''' </summary>
        <XmlAttribute> Public Estado As String
        <XmlAttribute> Public CodigoPostal As String
    End Class

End Namespace
