' Defines the CartaPorte 3.x graph for XmlSerializer. The shared fields live in the abstract
' CartaPorte, and the caller creates a CartaPorte30 or a CartaPorte31, whose XmlRoot supplies the
' root name and namespace written. Classes declared here take precedence over same-named ones
' imported from CartaPorte20, so only Mercancias, Mercancia, Autotransporte and
' IdentificacionVehicular differ. Locations, figures, insurance, trailers and the other transport
' branches come from the 2.0 namespace with their Specified flags intact. The classes declared in
' this file have no Specified flags, so their optional attributes are left out only by being
' Nothing.
Imports System.Xml.Serialization
Imports ACE_CFDI.CFDI_Complementos.CartaPorte20

' Complementos Carta Porte 3.0 y 3.1 del SAT, con los miembros que llena el generador de la versión 3:
' los dos tienen los mismos nodos y sólo cambian la raíz y su namespace. Los nodos que no cambiaron
' desde la versión 2.0 se toman de CartaPorte20.
Namespace ACE_CFDI.CFDI_Complementos.CartaPorte3

    ''' <summary>
    ''' This class is MustInherit, so it cannot be instantiated. The two derived types add no fields
    ''' and differ only in their XmlRoot namespace.
    ''' </summary>
    Public MustInherit Class CartaPorte
        <XmlArrayItem("Ubicacion")> Public Ubicaciones As CartaPorteUbicacion()
        Public Mercancias As CartaPorteMercancias
        <XmlArrayItem("TiposFigura")> Public FiguraTransporte As CartaPorteTiposFigura()
        <XmlAttribute> Public Version As String
        ''' <summary>
        ''' IdCCP is the only root attribute that the 2.0 class lacks, and it is written as given.
        ''' </summary>
        <XmlAttribute> Public IdCCP As String
        <XmlAttribute> Public TranspInternac As String
        <XmlAttribute> Public EntradaSalidaMerc As String
        <XmlAttribute> Public PaisOrigenDestino As String
        <XmlAttribute> Public ViaEntradaSalida As String
        <XmlAttribute> Public TotalDistRec As String
    End Class

    <XmlRoot("CartaPorte", [Namespace]:="http://www.sat.gob.mx/CartaPorte30")>
    Public Class CartaPorte30
        Inherits CartaPorte
    End Class

    <XmlRoot("CartaPorte", [Namespace]:="http://www.sat.gob.mx/CartaPorte31")>
    Public Class CartaPorte31
        Inherits CartaPorte
    End Class

    ''' <summary>
    ''' Has the same shape as the 2.0 class but without PesoNetoTotalSpecified and
    ''' CargoPorTasacionSpecified. Those attributes therefore appear whenever they are not Nothing.
    ''' </summary>
    Public Class CartaPorteMercancias
        <XmlElement("Mercancia")> Public Mercancia As CartaPorteMercanciasMercancia()
        Public Autotransporte As CartaPorteMercanciasAutotransporte
        Public TransporteMaritimo As CartaPorteMercanciasTransporteMaritimo
        Public TransporteAereo As CartaPorteMercanciasTransporteAereo
        Public TransporteFerroviario As CartaPorteMercanciasTransporteFerroviario
        <XmlAttribute> Public PesoBrutoTotal As String
        <XmlAttribute> Public UnidadPeso As String
        <XmlAttribute> Public PesoNetoTotal As String
        <XmlAttribute> Public NumTotalMercancias As String
        <XmlAttribute> Public CargoPorTasacion As String
    End Class

    Public Class CartaPorteMercanciasMercancia
        ''' <summary>
        ''' DocumentacionAduanera entries are flattened as repeated elements, in the position that
        ''' 2.0 uses for Pedimentos.
        ''' </summary>
        <XmlElement("DocumentacionAduanera")> Public DocumentacionAduanera As CartaPorteMercanciasMercanciaDocumentacionAduanera()
        <XmlElement("GuiasIdentificacion")> Public GuiasIdentificacion As CartaPorteMercanciasMercanciaGuiasIdentificacion()
        <XmlElement("CantidadTransporta")> Public CantidadTransporta As CartaPorteMercanciasMercanciaCantidadTransporta()
        Public DetalleMercancia As CartaPorteMercanciasMercanciaDetalleMercancia
        <XmlAttribute> Public BienesTransp As String
        <XmlAttribute> Public ClaveSTCC As String
        <XmlAttribute> Public Descripcion As String
        <XmlAttribute> Public Cantidad As String
        <XmlAttribute> Public ClaveUnidad As String
        <XmlAttribute> Public Unidad As String
        <XmlAttribute> Public Dimensiones As String
        <XmlAttribute> Public MaterialPeligroso As String
        <XmlAttribute> Public CveMaterialPeligroso As String
        <XmlAttribute> Public Embalaje As String
        <XmlAttribute> Public DescripEmbalaje As String
        <XmlAttribute> Public PesoEnKg As String
        <XmlAttribute> Public ValorMercancia As String
        <XmlAttribute> Public Moneda As String
        <XmlAttribute> Public FraccionArancelaria As String
        <XmlAttribute> Public UUIDComercioExt As String
    End Class

    ''' <summary>
    ''' Documento aduanero de la mercancía; en la versión 3 reemplaza a Pedimentos.
    ''' </summary>
    Public Class CartaPorteMercanciasMercanciaDocumentacionAduanera
        <XmlAttribute> Public TipoDocumento As String
        <XmlAttribute> Public NumPedimento As String
    End Class

    ''' <summary>
    ''' Its IdentificacionVehicular field resolves to the 3.x class below, which adds
    ''' PesoBrutoVehicular. Seguros and Remolque still resolve to the imported 2.0 types.
    ''' </summary>
    Public Class CartaPorteMercanciasAutotransporte
        Public IdentificacionVehicular As CartaPorteMercanciasAutotransporteIdentificacionVehicular
        Public Seguros As CartaPorteMercanciasAutotransporteSeguros
        <XmlArrayItem("Remolque")> Public Remolques As CartaPorteMercanciasAutotransporteRemolque()
        <XmlAttribute> Public PermSCT As String
        <XmlAttribute> Public NumPermisoSCT As String
    End Class

    Public Class CartaPorteMercanciasAutotransporteIdentificacionVehicular
        <XmlAttribute> Public ConfigVehicular As String
        <XmlAttribute> Public PesoBrutoVehicular As String
        <XmlAttribute> Public PlacaVM As String
        <XmlAttribute> Public AnioModeloVM As String
    End Class

End Namespace
