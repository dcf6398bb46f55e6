Imports System.Xml.Serialization

' Complemento Notarios Públicos 1.0 del SAT, con los miembros que llena pfrCFDI_Complementos_NotariosPublicos.
Namespace ACE_CFDI.CFDI_Complementos

    <XmlRoot("NotariosPublicos", [Namespace]:="http://www.sat.gob.mx/notariospublicos")>
    Public Class NotariosPublicos
        <XmlArrayItem("DescInmueble")> Public DescInmuebles As NotariosPublicosDescInmueble()
        Public DatosOperacion As NotariosPublicosDatosOperacion
        Public DatosNotario As NotariosPublicosDatosNotario
        Public DatosEnajenante As NotariosPublicosDatosEnajenante
        Public DatosAdquiriente As NotariosPublicosDatosAdquiriente
        <XmlAttribute> Public Version As String
    End Class

    Public Class NotariosPublicosDescInmueble
        <XmlAttribute> Public TipoInmueble As String
        <XmlAttribute> Public Calle As String
        <XmlAttribute> Public NoExterior As String
        <XmlAttribute> Public NoInterior As String
        <XmlIgnore> Public NoInteriorSpecified As Boolean
        <XmlAttribute> Public Colonia As String
        <XmlAttribute> Public Localidad As String
        <XmlAttribute> Public Referencia As String
        <XmlIgnore> Public ReferenciaSpecified As Boolean
        <XmlAttribute> Public Municipio As String
        <XmlAttribute> Public Estado As Integer
        <XmlAttribute> Public Pais As String
        <XmlAttribute> Public CodigoPostal As String
    End Class

    Public Class NotariosPublicosDatosOperacion
        <XmlAttribute> Public NumInstrumentoNotarial As Integer
        <XmlAttribute(DataType:="date")> Public FechaInstNotarial As Date
        <XmlAttribute> Public MontoOperacion As Decimal
        <XmlAttribute> Public Subtotal As Decimal
        <XmlAttribute> Public IVA As Decimal
    End Class

    Public Class NotariosPublicosDatosNotario
        <XmlAttribute> Public CURP As String
        <XmlAttribute> Public NumNotaria As Integer
        <XmlAttribute> Public EntidadFederativa As Integer
        <XmlAttribute> Public Adscripcion As String
    End Class

    ''' <summary>
    ''' Si el enajenante (o el adquiriente) es copropiedad o sociedad conyugal.
    ''' </summary>
    Public Enum NotariosPublicosDatosEnajenanteCoproSocConyugalE
        <XmlEnum("Si")> si
        <XmlEnum("No")> no
    End Enum

    Public Class NotariosPublicosDatosEnajenante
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
        <XmlElement("DatosEnajenanteCopSC")> Public DatosEnajenanteCopSC As NotariosPublicosDatosEnajenanteDatosEnajenantesCopSCDatosEnajenanteCopSC()
    End Class

    Public Class NotariosPublicosDatosEnajenanteDatosEnajenantesCopSCDatosEnajenanteCopSC
        Inherits NotariosPublicosDatosEnajenanteDatosUnEnajenante
        <XmlAttribute> Public Porcentaje As Decimal
    End Class

    Public Class NotariosPublicosDatosAdquiriente
        <XmlElement("DatosUnAdquiriente", GetType(NotariosPublicosDatosAdquirienteDatosUnAdquiriente))>
        <XmlElement("DatosAdquirientesCopSC", GetType(NotariosPublicosDatosAdquirienteDatosAdquirientesCopSC))>
        Public Item As Object
        <XmlAttribute> Public CoproSocConyugalE As NotariosPublicosDatosEnajenanteCoproSocConyugalE
    End Class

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
