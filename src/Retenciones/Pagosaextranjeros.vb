Imports System.Xml.Serialization

''' <summary>
''' Complemento Pagos a extranjeros 1.0 de retenciones del SAT. Llega como JSON en
''' Complementos/Compl_PagoExtranjero del INI y se serializa a XML en el comprobante; el PDF lo imprime.
''' </summary>
<XmlRoot("Pagosaextranjeros", [Namespace]:=ACE_CFDI.CFDI_Complementos.URL_PAGOSAEXTRANJEROS)>
Public Class Pagosaextranjeros
    Public NoBeneficiario As PagosaextranjerosNoBeneficiario
    Public Beneficiario As PagosaextranjerosBeneficiario
    <XmlAttribute> Public Version As String = "1.0"
    <XmlAttribute> Public EsBenefEfectDelCobro As PagosaextranjerosEsBenefEfectDelCobro
End Class

Public Enum PagosaextranjerosEsBenefEfectDelCobro
    <XmlEnum("SI")> Item0
    <XmlEnum("NO")> Item1
End Enum

''' <summary>
''' Concepto del pago, catálogo del 1 al 9.
''' </summary>
Public Enum PagosaextranjerosConceptoPago
    <XmlEnum("1")> Item1
    <XmlEnum("2")> Item2
    <XmlEnum("3")> Item3
    <XmlEnum("4")> Item4
    <XmlEnum("5")> Item5
    <XmlEnum("6")> Item6
    <XmlEnum("7")> Item7
    <XmlEnum("8")> Item8
    <XmlEnum("9")> Item9
End Enum

Public Class PagosaextranjerosNoBeneficiario
    <XmlAttribute> Public PaisDeResidParaEfecFisc As String
    <XmlAttribute> Public ConceptoPago As PagosaextranjerosConceptoPago
    <XmlAttribute> Public DescripcionConcepto As String
End Class

Public Class PagosaextranjerosBeneficiario
    <XmlAttribute> Public RFC As String
    <XmlAttribute> Public CURP As String
    <XmlAttribute> Public NomDenRazSocB As String
    <XmlAttribute> Public ConceptoPago As PagosaextranjerosConceptoPago
    <XmlAttribute> Public DescripcionConcepto As String
End Class
