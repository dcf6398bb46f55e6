' Defines the classes that XmlSerializer turns into the SAT used-vehicle complement. The root
' carries the vehicle and amount attributes and may repeat InformacionAduanera elements, each
' holding a customs document number, date and customs office.
Imports System.Xml.Serialization

' Complemento Vehículo Usado 1.0 del SAT, con los miembros que llena pfrCFDI_Complementos_VehiculoUsado.
Namespace ACE_CFDI.CFDI_Complementos

    <XmlRoot("VehiculoUsado", [Namespace]:="http://www.sat.gob.mx/vehiculousado")>
    Public Class VehiculoUsado
        ''' <summary>
        ''' XmlElement on the array writes each entry as a direct InformacionAduanera child with no
        ''' wrapper element. A Nothing array writes no child at all.
        ''' </summary>
        <XmlElement("InformacionAduanera")> Public InformacionAduanera As t_InformacionAduanera()
        <XmlAttribute> Public Version As String
        ''' <summary>
        ''' The Decimal amounts are value types and are always written, as 0 when left unset.
        ''' </summary>
        <XmlAttribute> Public montoAdquisicion As Decimal
        <XmlAttribute> Public montoEnajenacion As Decimal
        <XmlAttribute> Public claveVehicular As String
        <XmlAttribute> Public marca As String
        <XmlAttribute> Public tipo As String
        <XmlAttribute> Public modelo As String
        <XmlAttribute> Public numeroMotor As String
        <XmlAttribute> Public numeroSerie As String
        <XmlAttribute> Public NIV As String
        <XmlAttribute> Public valor As Decimal
    End Class

    Public Class t_InformacionAduanera
        <XmlAttribute> Public numero As String
        ''' <summary>
        ''' DataType "date" writes the customs date as yyyy-MM-dd with no time part.
        ''' </summary>
        <XmlAttribute(DataType:="date")> Public fecha As Date
        <XmlAttribute> Public aduana As String
    End Class

End Namespace
