' Models the Leyendas Fiscales element as a root with a lower-case version attribute and a
' flattened list of Leyenda elements. Each Leyenda's three String attributes are omitted when
' Nothing.
Imports System.Xml.Serialization

' Complemento Leyendas Fiscales 1.0 del SAT, con los miembros que llena pfrCFDI_Complementos_LeyendasFiscales.
Namespace ACE_CFDI.CFDI_Complementos

    <XmlRoot("LeyendasFiscales", [Namespace]:="http://www.sat.gob.mx/leyendasFiscales")>
    Public Class LeyendasFiscales
        ''' <summary>
        ''' A Nothing or empty array writes no Leyenda elements at all.
        ''' </summary>
        <XmlElement("Leyenda")> Public Leyenda As LeyendasFiscalesLeyenda()
        <XmlAttribute> Public version As String
    End Class

    Public Class LeyendasFiscalesLeyenda
        <XmlAttribute> Public disposicionFiscal As String
        <XmlAttribute> Public norma As String
        <XmlAttribute> Public textoLeyenda As String
    End Class

End Namespace
