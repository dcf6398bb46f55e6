' Defines the classes that XmlSerializer turns into the SAT Notarios Públicos complement.
' NotariosPublicos is the root and holds the property list, the operation, the notary, the seller
' and the buyer. Seller and buyer each hold either one person or a list of co-owners with a
' percentage. The buyer classes inherit from the seller classes, so both sides write the same
' person attributes. Optional string attributes are paired with a Boolean xxxSpecified field, and
' the serializer writes the attribute only when that flag is True.
Imports System.Xml.Serialization

' Complemento Notarios Públicos 1.0 del SAT, con los miembros que llena pfrCFDI_Complementos_NotariosPublicos.
Namespace ACE_CFDI.CFDI_Complementos

    <XmlRoot("NotariosPublicos", [Namespace]:="http://www.sat.gob.mx/notariospublicos")>
    Public Class NotariosPublicos
        ''' <summary>
        ''' Because there is no XmlElement here, XmlArrayItem makes the serializer write a wrapper
        ''' element named DescInmuebles, with one DescInmueble child per array entry.
        ''' </summary>
        <XmlArrayItem("DescInmueble")> Public DescInmuebles As NotariosPublicosDescInmueble()
        Public DatosOperacion As NotariosPublicosDatosOperacion
        Public DatosNotario As NotariosPublicosDatosNotario
        Public DatosEnajenante As NotariosPublicosDatosEnajenante
        Public DatosAdquiriente As NotariosPublicosDatosAdquiriente
        ''' <summary>
        ''' Version is a plain string with no default, so the caller must set it; a Nothing value
        ''' leaves the attribute out.
        ''' </summary>
        <XmlAttribute> Public Version As String
    End Class

    Public Class NotariosPublicosDescInmueble
        <XmlAttribute> Public TipoInmueble As String
        <XmlAttribute> Public Calle As String
        <XmlAttribute> Public NoExterior As String
        <XmlAttribute> Public NoInterior As String
        ''' <summary>
        ''' XmlIgnore keeps this flag out of the XML. By the serializer's xxxSpecified convention,
        ''' NoInterior is written only while this is True, whatever its value.
        ''' </summary>
        <XmlIgnore> Public NoInteriorSpecified As Boolean
        <XmlAttribute> Public Colonia As String
        <XmlAttribute> Public Localidad As String
        <XmlAttribute> Public Referencia As String
        <XmlIgnore> Public ReferenciaSpecified As Boolean
        <XmlAttribute> Public Municipio As String
        ''' <summary>
        ''' Estado is typed with the catalog enum, so it is written as the two-digit XmlEnum name.
        ''' It must be given one of the members before serializing, because the default 0 matches no
        ''' member.
        ''' </summary>
        <XmlAttribute> Public Estado As c_EntidadFederativa
        <XmlAttribute> Public Pais As String
        <XmlAttribute> Public CodigoPostal As String
    End Class

    Public Class NotariosPublicosDatosOperacion
        <XmlAttribute> Public NumInstrumentoNotarial As Integer
        ''' <summary>
        ''' DataType "date" writes only the date part, as yyyy-MM-dd, and drops the time.
        ''' </summary>
        <XmlAttribute(DataType:="date")> Public FechaInstNotarial As Date
        ''' <summary>
        ''' These Decimal fields are value types, so they are always written, and an unset field is
        ''' written as 0. Decimal keeps its scale, so 1500.50D is written as "1500.50".
        ''' </summary>
        <XmlAttribute> Public MontoOperacion As Decimal
        <XmlAttribute> Public Subtotal As Decimal
        <XmlAttribute> Public IVA As Decimal
    End Class

    Public Class NotariosPublicosDatosNotario
        <XmlAttribute> Public CURP As String
        <XmlAttribute> Public NumNotaria As Integer
        <XmlAttribute> Public EntidadFederativa As c_EntidadFederativa
        <XmlAttribute> Public Adscripcion As String
    End Class

    ''' <summary>
    ''' Clave de la entidad federativa (catálogo c_EntidadFederativa del SAT): el número del estado
    ''' se escribe con sus dos dígitos, 09 y no 9.
    ''' </summary>
    Public Enum c_EntidadFederativa
        ''' <summary>
        ''' Starting at 1 makes each member's value equal its state number, because the members
        ''' after it count up by one, so Item32 = 32. For example, CType(9, c_EntidadFederativa)
        ''' gives Item09, which is written as "09".
        ''' </summary>
        <XmlEnum("01")> Item01 = 1
        <XmlEnum("02")> Item02
        <XmlEnum("03")> Item03
        <XmlEnum("04")> Item04
        <XmlEnum("05")> Item05
        <XmlEnum("06")> Item06
        <XmlEnum("07")> Item07
        <XmlEnum("08")> Item08
        <XmlEnum("09")> Item09
        <XmlEnum("10")> Item10
        <XmlEnum("11")> Item11
        <XmlEnum("12")> Item12
        <XmlEnum("13")> Item13
        <XmlEnum("14")> Item14
        <XmlEnum("15")> Item15
        <XmlEnum("16")> Item16
        <XmlEnum("17")> Item17
        <XmlEnum("18")> Item18
        <XmlEnum("19")> Item19
        <XmlEnum("20")> Item20
        <XmlEnum("21")> Item21
        <XmlEnum("22")> Item22
        <XmlEnum("23")> Item23
        <XmlEnum("24")> Item24
        <XmlEnum("25")> Item25
        <XmlEnum("26")> Item26
        <XmlEnum("27")> Item27
        <XmlEnum("28")> Item28
        <XmlEnum("29")> Item29
        <XmlEnum("30")> Item30
        <XmlEnum("31")> Item31
        <XmlEnum("32")> Item32
    End Enum

    ''' <summary>
    ''' Si el enajenante (o el adquiriente) es copropiedad o sociedad conyugal.
    ''' </summary>
    Public Enum NotariosPublicosDatosEnajenanteCoproSocConyugalE
        ''' <summary>
        ''' The first member has the value 0, so a CoproSocConyugalE field that is never assigned is
        ''' si and is written as "Si".
        ''' </summary>
        <XmlEnum("Si")> si
        <XmlEnum("No")> no
    End Enum

    Public Class NotariosPublicosDatosEnajenante
        ''' <summary>
        ''' The two XmlElement attributes make Item a choice. The runtime type of the object in Item
        ''' picks the element name: a single person gives DatosUnEnajenante and the co-owner list
        ''' gives DatosEnajenantesCopSC.
        ''' </summary>
        <XmlElement("DatosUnEnajenante", GetType(NotariosPublicosDatosEnajenanteDatosUnEnajenante))>
        <XmlElement("DatosEnajenantesCopSC", GetType(NotariosPublicosDatosEnajenanteDatosEnajenantesCopSC))>
        Public Item As Object
        <XmlAttribute> Public CoproSocConyugalE As NotariosPublicosDatosEnajenanteCoproSocConyugalE
    End Class

    Public Class NotariosPublicosDatosEnajenanteDatosUnEnajenante
        <XmlAttribute> Public Nombre As String
        <XmlAttribute> Public ApellidoPaterno As String
        <XmlIgnore> Public ApellidoPaternoSpecified As Boolean
        <XmlAttribute> Public ApellidoMaterno As String
        <XmlIgnore> Public ApellidoMaternoSpecified As Boolean
        <XmlAttribute> Public RFC As String
        <XmlAttribute> Public CURP As String
        <XmlIgnore> Public CURPSpecified As Boolean
    End Class

    Public Class NotariosPublicosDatosEnajenanteDatosEnajenantesCopSC
        ''' <summary>
        ''' With XmlElement and no array wrapper, each co-owner is written as a repeated
        ''' DatosEnajenanteCopSC element directly inside DatosEnajenantesCopSC.
        ''' </summary>
        <XmlElement("DatosEnajenanteCopSC")> Public DatosEnajenanteCopSC As NotariosPublicosDatosEnajenanteDatosEnajenantesCopSCDatosEnajenanteCopSC()
    End Class

    ''' <summary>
    ''' A co-owner takes all the name, RFC and CURP attributes and Specified flags from the
    ''' single-person class and adds only Porcentaje.
    ''' </summary>
    Public Class NotariosPublicosDatosEnajenanteDatosEnajenantesCopSCDatosEnajenanteCopSC
        Inherits NotariosPublicosDatosEnajenanteDatosUnEnajenante
        <XmlAttribute> Public Porcentaje As Decimal
    End Class

    Public Class NotariosPublicosDatosAdquiriente
        <XmlElement("DatosUnAdquiriente", GetType(NotariosPublicosDatosAdquirienteDatosUnAdquiriente))>
        <XmlElement("DatosAdquirientesCopSC", GetType(NotariosPublicosDatosAdquirienteDatosAdquirientesCopSC))>
        Public Item As Object
        ''' <summary>
        ''' The buyer reuses the seller's Si/No enum, so both nodes write the same two values.
        ''' </summary>
        <XmlAttribute> Public CoproSocConyugalE As NotariosPublicosDatosEnajenanteCoproSocConyugalE
    End Class

    ''' <summary>
    ''' The buyer person class adds nothing, so DatosUnAdquiriente carries exactly the same
    ''' attributes as DatosUnEnajenante.
    ''' </summary>
    Public Class NotariosPublicosDatosAdquirienteDatosUnAdquiriente
        Inherits NotariosPublicosDatosEnajenanteDatosUnEnajenante
    End Class

    Public Class NotariosPublicosDatosAdquirienteDatosAdquirientesCopSC
        <XmlElement("DatosAdquirienteCopSC")> Public DatosAdquirienteCopSC As NotariosPublicosDatosAdquirienteDatosAdquirientesCopSCDatosAdquirienteCopSC()
    End Class

    Public Class NotariosPublicosDatosAdquirienteDatosAdquirientesCopSCDatosAdquirienteCopSC
        Inherits NotariosPublicosDatosEnajenanteDatosEnajenantesCopSCDatosEnajenanteCopSC
    End Class

End Namespace
