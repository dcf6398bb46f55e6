' Models the INE complement for XmlSerializer. The root lists Entidad elements, each with repeated
' Contabilidad children, and carries the process, committee and accounting attributes. Enum texts
' come from member names or from XmlEnum, and Specified flags decide whether TipoComite,
' IdContabilidad and Ambito are written.
Imports System.Xml.Serialization

' Complemento INE 1.1 del SAT, con los miembros que llena pfrCFDI_Complementos_INE.
Namespace ACE_CFDI.CFDI_Complementos

    <XmlRoot("INE", [Namespace]:="http://www.sat.gob.mx/ine")>
    Public Class INE
        <XmlElement("Entidad")> Public Entidad As INEEntidad()
        <XmlAttribute> Public Version As String
        ''' <summary>
        ''' TipoProceso has no flag, so it is always written, as Ordinario when unassigned.
        ''' Precampaña and Campaña are written with their accents as spelled.
        ''' </summary>
        <XmlAttribute> Public TipoProceso As INETipoProceso
        <XmlAttribute> Public TipoComite As INETipoComite
        <XmlIgnore> Public TipoComiteSpecified As Boolean
        <XmlAttribute> Public IdContabilidad As Integer
        <XmlIgnore> Public IdContabilidadSpecified As Boolean
    End Class

    Public Enum INETipoProceso
        Ordinario
        Precampaña
        Campaña
    End Enum

    Public Enum INETipoComite
        <XmlEnum("Ejecutivo Nacional")> Ejecutivo_Nacional
        <XmlEnum("Ejecutivo Estatal")> Ejecutivo_Estatal
        <XmlEnum("Directivo Estatal")> Directivo_Estatal
    End Enum

    Public Class INEEntidad
        <XmlElement("Contabilidad")> Public Contabilidad As INEEntidadContabilidad()
        <XmlAttribute> Public ClaveEntidad As String
        <XmlAttribute> Public Ambito As INEEntidadAmbito
        <XmlIgnore> Public AmbitoSpecified As Boolean
    End Class

    Public Enum INEEntidadAmbito
        Local
        Federal
    End Enum

    Public Class INEEntidadContabilidad
        ''' <summary>
        ''' This value is always written, as 0 when unassigned.
        ''' </summary>
        <XmlAttribute> Public IdContabilidad As Integer
    End Class

End Namespace
