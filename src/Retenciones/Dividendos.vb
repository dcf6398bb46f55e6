' Dividendos is the XmlSerializer root under the complement namespace, and its DividOUtil and
' Remanente members become child elements whose fields are written as attributes. Amounts that may
' be left out are paired with an XmlIgnore Specified flag, which XmlSerializer checks before
' writing the attribute.
Imports System.Xml.Serialization

''' <summary>
''' Complemento Dividendos 1.0 de retenciones del SAT. Llega como JSON en Complementos/Compl_Dividendos
''' del INI y se serializa a XML en el comprobante; el PDF lo imprime.
''' </summary>
<XmlRoot("Dividendos", [Namespace]:=ACE_CFDI.CFDI_Complementos.URL_DIVIDENDOS)>
Public Class Dividendos
    Public DividOUtil As DividendosDividOUtil
    Public Remanente As DividendosRemanente
    <XmlAttribute> Public Version As String = "1.0"
End Class

Public Class DividendosDividOUtil
    <XmlAttribute> Public CveTipDivOUtil As c_TipoDividendoOUtilidadDistribuida
    ''' <summary>
    ''' These two amounts have no Specified flag, so they are always written, as 0 when never set.
    ''' </summary>
    <XmlAttribute> Public MontISRAcredRetMexico As Decimal
    <XmlAttribute> Public MontISRAcredRetExtranjero As Decimal
    <XmlAttribute> Public MontRetExtDivExt As Decimal
    ''' <summary>
    ''' If this stays False, MontRetExtDivExt is left out of the XML even when it is nonzero.
    ''' </summary>
    <XmlIgnore> Public MontRetExtDivExtSpecified As Boolean
    <XmlAttribute> Public TipoSocDistrDiv As DividendosDividOUtilTipoSocDistrDiv
    <XmlAttribute> Public MontISRAcredNal As Decimal
    <XmlIgnore> Public MontISRAcredNalSpecified As Boolean
    <XmlAttribute> Public MontDivAcumNal As Decimal
    <XmlIgnore> Public MontDivAcumNalSpecified As Boolean
    <XmlAttribute> Public MontDivAcumExt As Decimal
    <XmlIgnore> Public MontDivAcumExtSpecified As Boolean
End Class

Public Class DividendosRemanente
    <XmlAttribute> Public ProporcionRem As Decimal
    <XmlIgnore> Public ProporcionRemSpecified As Boolean
End Class

''' <summary>
''' XmlEnum sets the text that is written, so Item03 serializes as "03".
''' </summary>
Public Enum c_TipoDividendoOUtilidadDistribuida
    <XmlEnum("01")> Item01
    <XmlEnum("02")> Item02
    <XmlEnum("03")> Item03
    <XmlEnum("04")> Item04
    <XmlEnum("05")> Item05
    <XmlEnum("06")> Item06
End Enum

Public Enum DividendosDividOUtilTipoSocDistrDiv
    <XmlEnum("Sociedad Nacional")> Item1
    <XmlEnum("Sociedad Extranjera")> Item2
End Enum
