' Defines the object graph that XmlSerializer turns into the CartaPorte 2.0 element. A caller
' builds a CartaPorte, fills its Ubicaciones, Mercancias and FiguraTransporte branches, and
' serializes it, with the root name and namespace taken from XmlRoot. Every value is a public
' field that the serializer reads directly: fields marked XmlAttribute become attributes, and the
' rest become child elements written in declaration order. An optional attribute is left out when
' its String is Nothing, and where a field has a matching XxxSpecified Boolean it is written only
' while that flag is True. Several of these classes are also reused by the 3.x complement.
Imports System.Xml.Serialization

' Complemento Carta Porte 2.0 del SAT, con los miembros que llena pfrCFDI_Complementos_CartaPorte20.
' Los nodos que no cambian en la versión 3 sirven también a CartaPorte3.
Namespace ACE_CFDI.CFDI_Complementos.CartaPorte20

    <XmlRoot("CartaPorte", [Namespace]:="http://www.sat.gob.mx/CartaPorte20")>
    Public Class CartaPorte
        ''' <summary>
        ''' XmlArrayItem makes the serializer write a wrapper element named Ubicaciones that holds
        ''' one Ubicacion child per array entry. A Nothing array leaves out the wrapper, while an
        ''' empty array still writes an empty Ubicaciones element.
        ''' </summary>
        <XmlArrayItem("Ubicacion")> Public Ubicaciones As CartaPorteUbicacion()
        ''' <summary>
        ''' This is a single child element, and Nothing leaves out the whole Mercancias subtree.
        ''' </summary>
        Public Mercancias As CartaPorteMercancias
        ''' <summary>
        ''' This array is wrapped the same way as Ubicaciones: the wrapper keeps the field name
        ''' FiguraTransporte, and each entry becomes a TiposFigura child.
        ''' </summary>
        <XmlArrayItem("TiposFigura")> Public FiguraTransporte As CartaPorteTiposFigura()
        ''' <summary>
        ''' Version is written exactly as assigned, and no default is supplied here, so a Nothing
        ''' value leaves the attribute out.
        ''' </summary>
        <XmlAttribute> Public Version As String
        <XmlAttribute> Public TranspInternac As String
        <XmlAttribute> Public EntradaSalidaMerc As String
        ''' <summary>
        ''' XmlSerializer pairs a Boolean named after a field plus Specified with that field. While
        ''' it is False, EntradaSalidaMerc is left out even if it holds text, so setting the string
        ''' alone is not enough.
        ''' </summary>
        <XmlIgnore> Public EntradaSalidaMercSpecified As Boolean
        <XmlAttribute> Public PaisOrigenDestino As String
        <XmlIgnore> Public PaisOrigenDestinoSpecified As Boolean
        <XmlAttribute> Public ViaEntradaSalida As String
        <XmlIgnore> Public ViaEntradaSalidaSpecified As Boolean
        ''' <summary>
        ''' Distances and other numbers in this complement are String fields, so the caller formats
        ''' them. The serializer writes the text unchanged, so a value formatted as 125.50 is
        ''' written as 125.50 and keeps its trailing zero.
        ''' </summary>
        <XmlAttribute> Public TotalDistRec As String
        <XmlIgnore> Public TotalDistRecSpecified As Boolean
    End Class

    ''' <summary>
    ''' Represents one origin or destination point. Domicilio is its only child element and is
    ''' omitted when Nothing, while the remaining fields become attributes of the Ubicacion element.
    ''' </summary>
    Public Class CartaPorteUbicacion
        Public Domicilio As CartaPorteUbicacionDomicilio
        <XmlAttribute> Public TipoUbicacion As String
        <XmlAttribute> Public IDUbicacion As String
        <XmlAttribute> Public RFCRemitenteDestinatario As String
        <XmlAttribute> Public NombreRemitenteDestinatario As String
        <XmlAttribute> Public NumRegIdTrib As String
        <XmlAttribute> Public ResidenciaFiscal As String
        <XmlIgnore> Public ResidenciaFiscalSpecified As Boolean
        <XmlAttribute> Public NumEstacion As String
        <XmlIgnore> Public NumEstacionSpecified As Boolean
        <XmlAttribute> Public NombreEstacion As String
        <XmlAttribute> Public NavegacionTrafico As String
        <XmlIgnore> Public NavegacionTraficoSpecified As Boolean
        ''' <summary>
        ''' This value is passed through as text, so the date and time must already be in the form
        ''' the schema expects.
        ''' </summary>
        <XmlAttribute> Public FechaHoraSalidaLlegada As String
        <XmlAttribute> Public TipoEstacion As String
        <XmlIgnore> Public TipoEstacionSpecified As Boolean
        ''' <summary>
        ''' DistanciaRecorrida is written only when DistanciaRecorridaSpecified is True. The 3.x
        ''' complement uses this same class, so the flag governs those documents too.
        ''' </summary>
        <XmlAttribute> Public DistanciaRecorrida As String
        <XmlIgnore> Public DistanciaRecorridaSpecified As Boolean
    End Class

    ''' <summary>
    ''' Domicilio de una ubicación o de una figura de transporte.
    ''' </summary>
    Public Class CartaPorteUbicacionDomicilio
        <XmlAttribute> Public Calle As String
        <XmlAttribute> Public NumeroExterior As String
        <XmlAttribute> Public NumeroInterior As String
        <XmlAttribute> Public Colonia As String
        <XmlAttribute> Public Localidad As String
        <XmlAttribute> Public Referencia As String
        <XmlAttribute> Public Municipio As String
        <XmlAttribute> Public Estado As String
        <XmlAttribute> Public Pais As String
        <XmlAttribute> Public CodigoPostal As String
    End Class

    ''' <summary>
    ''' Adds no members, so it writes exactly the attributes inherited from
    ''' CartaPorteUbicacionDomicilio. A field added to the base class therefore appears in both
    ''' location addresses and figure addresses.
    ''' </summary>
    Public Class CartaPorteTiposFiguraDomicilio
        Inherits CartaPorteUbicacionDomicilio
    End Class

    Public Class CartaPorteMercancias
        ''' <summary>
        ''' XmlElement on an array flattens it: each entry is written as a Mercancia element
        ''' directly inside Mercancias, with no wrapper. A Nothing or empty array writes none.
        ''' </summary>
        <XmlElement("Mercancia")> Public Mercancia As CartaPorteMercanciasMercancia()
        ''' <summary>
        ''' The four transport branches follow the Mercancia elements in this declared order. Each
        ''' is omitted when Nothing, so a document carries only the branches that were assigned.
        ''' </summary>
        Public Autotransporte As CartaPorteMercanciasAutotransporte
        Public TransporteMaritimo As CartaPorteMercanciasTransporteMaritimo
        Public TransporteAereo As CartaPorteMercanciasTransporteAereo
        Public TransporteFerroviario As CartaPorteMercanciasTransporteFerroviario
        <XmlAttribute> Public PesoBrutoTotal As String
        <XmlAttribute> Public UnidadPeso As String
        <XmlAttribute> Public PesoNetoTotal As String
        <XmlIgnore> Public PesoNetoTotalSpecified As Boolean
        <XmlAttribute> Public NumTotalMercancias As String
        <XmlAttribute> Public CargoPorTasacion As String
        <XmlIgnore> Public CargoPorTasacionSpecified As Boolean
    End Class

    Public Class CartaPorteMercanciasMercancia
        ''' <summary>
        ''' Pedimentos, GuiasIdentificacion and CantidadTransporta are each flattened into repeated
        ''' elements, in that order, ahead of DetalleMercancia.
        ''' </summary>
        <XmlElement("Pedimentos")> Public Pedimentos As CartaPorteMercanciasMercanciaPedimentos()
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
        ''' <summary>
        ''' MaterialPeligroso and CveMaterialPeligroso each have their own flag. Writing the key
        ''' therefore needs CveMaterialPeligrosoSpecified set, separately from
        ''' MaterialPeligrosoSpecified.
        ''' </summary>
        <XmlIgnore> Public MaterialPeligrosoSpecified As Boolean
        <XmlAttribute> Public CveMaterialPeligroso As String
        <XmlIgnore> Public CveMaterialPeligrosoSpecified As Boolean
        <XmlAttribute> Public Embalaje As String
        <XmlIgnore> Public EmbalajeSpecified As Boolean
        <XmlAttribute> Public DescripEmbalaje As String
        <XmlAttribute> Public PesoEnKg As String
        <XmlAttribute> Public ValorMercancia As String
        <XmlIgnore> Public ValorMercanciaSpecified As Boolean
        <XmlAttribute> Public Moneda As String
        <XmlIgnore> Public MonedaSpecified As Boolean
        <XmlAttribute> Public FraccionArancelaria As String
        <XmlIgnore> Public FraccionArancelariaSpecified As Boolean
        ''' <summary>
        ''' UUIDComercioExt has no Specified flag, so it is kept out of the output only when it is
        ''' Nothing.
        ''' </summary>
        <XmlAttribute> Public UUIDComercioExt As String
    End Class

    Public Class CartaPorteMercanciasMercanciaPedimentos
        <XmlAttribute> Public Pedimento As String
    End Class

    Public Class CartaPorteMercanciasMercanciaGuiasIdentificacion
        <XmlAttribute> Public NumeroGuiaIdentificacion As String
        <XmlAttribute> Public DescripGuiaIdentificacion As String
        <XmlAttribute> Public PesoGuiaIdentificacion As String
    End Class

    Public Class CartaPorteMercanciasMercanciaCantidadTransporta
        <XmlAttribute> Public Cantidad As String
        <XmlAttribute> Public IDOrigen As String
        <XmlAttribute> Public IDDestino As String
        <XmlAttribute> Public CvesTransporte As String
        <XmlIgnore> Public CvesTransporteSpecified As Boolean
    End Class

    Public Class CartaPorteMercanciasMercanciaDetalleMercancia
        <XmlAttribute> Public UnidadPesoMerc As String
        <XmlAttribute> Public PesoBruto As String
        <XmlAttribute> Public PesoNeto As String
        <XmlAttribute> Public PesoTara As String
        <XmlAttribute> Public NumPiezas As String
        ''' <summary>
        ''' NumPiezas is a String, yet it is still gated by NumPiezasSpecified. The four weights
        ''' above it are omitted only when Nothing.
        ''' </summary>
        <XmlIgnore> Public NumPiezasSpecified As Boolean
    End Class

    Public Class CartaPorteMercanciasAutotransporte
        Public IdentificacionVehicular As CartaPorteMercanciasAutotransporteIdentificacionVehicular
        Public Seguros As CartaPorteMercanciasAutotransporteSeguros
        ''' <summary>
        ''' This array is wrapped as Remolques with Remolque children, unlike the flattened arrays
        ''' elsewhere in Mercancias.
        ''' </summary>
        <XmlArrayItem("Remolque")> Public Remolques As CartaPorteMercanciasAutotransporteRemolque()
        <XmlAttribute> Public PermSCT As String
        <XmlAttribute> Public NumPermisoSCT As String
    End Class

    Public Class CartaPorteMercanciasAutotransporteIdentificacionVehicular
        <XmlAttribute> Public ConfigVehicular As String
        <XmlAttribute> Public PlacaVM As String
        <XmlAttribute> Public AnioModeloVM As String
    End Class

    Public Class CartaPorteMercanciasAutotransporteSeguros
        <XmlAttribute> Public AseguraRespCivil As String
        <XmlAttribute> Public PolizaRespCivil As String
        <XmlAttribute> Public AseguraMedAmbiente As String
        <XmlAttribute> Public PolizaMedAmbiente As String
        <XmlAttribute> Public AseguraCarga As String
        <XmlAttribute> Public PolizaCarga As String
        <XmlAttribute> Public PrimaSeguro As String
        ''' <summary>
        ''' PrimaSeguro is the only Seguros attribute with a flag. The insurer and policy pairs are
        ''' omitted only by leaving them Nothing.
        ''' </summary>
        <XmlIgnore> Public PrimaSeguroSpecified As Boolean
    End Class

    Public Class CartaPorteMercanciasAutotransporteRemolque
        <XmlAttribute> Public SubTipoRem As String
        <XmlAttribute> Public Placa As String
    End Class

    Public Class CartaPorteMercanciasTransporteMaritimo
        ''' <summary>
        ''' Containers are flattened as repeated Contenedor elements. The ferroviario Carro uses a
        ''' different class, with other attributes, for its own Contenedor elements.
        ''' </summary>
        <XmlElement("Contenedor")> Public Contenedor As CartaPorteMercanciasTransporteMaritimoContenedor()
        <XmlAttribute> Public PermSCT As String
        ''' <summary>
        ''' In the maritime branch PermSCT is controlled by a flag, whereas in Autotransporte and
        ''' TransporteAereo it has no flag.
        ''' </summary>
        <XmlIgnore> Public PermSCTSpecified As Boolean
        <XmlAttribute> Public NumPermisoSCT As String
        <XmlAttribute> Public NombreAseg As String
        <XmlAttribute> Public NumPolizaSeguro As String
        <XmlAttribute> Public TipoEmbarcacion As String
        <XmlAttribute> Public Matricula As String
        <XmlAttribute> Public NumeroOMI As String
        <XmlAttribute> Public AnioEmbarcacion As String
        <XmlIgnore> Public AnioEmbarcacionSpecified As Boolean
        <XmlAttribute> Public NombreEmbarc As String
        <XmlAttribute> Public NacionalidadEmbarc As String
        <XmlAttribute> Public UnidadesDeArqBruto As String
        <XmlAttribute> Public TipoCarga As String
        <XmlAttribute> Public NumCertITC As String
        <XmlAttribute> Public Eslora As String
        <XmlIgnore> Public EsloraSpecified As Boolean
        <XmlAttribute> Public Manga As String
        <XmlIgnore> Public MangaSpecified As Boolean
        <XmlAttribute> Public Calado As String
        <XmlIgnore> Public CaladoSpecified As Boolean
        <XmlAttribute> Public LineaNaviera As String
        <XmlAttribute> Public NombreAgenteNaviero As String
        <XmlAttribute> Public NumAutorizacionNaviero As String
        <XmlAttribute> Public NumViaje As String
        <XmlAttribute> Public NumConocEmbarc As String
    End Class

    Public Class CartaPorteMercanciasTransporteMaritimoContenedor
        <XmlAttribute> Public MatriculaContenedor As String
        <XmlAttribute> Public TipoContenedor As String
        <XmlAttribute> Public NumPrecinto As String
    End Class

    Public Class CartaPorteMercanciasTransporteAereo
        <XmlAttribute> Public PermSCT As String
        <XmlAttribute> Public NumPermisoSCT As String
        <XmlAttribute> Public MatriculaAeronave As String
        <XmlAttribute> Public NombreAseg As String
        <XmlAttribute> Public NumPolizaSeguro As String
        <XmlAttribute> Public NumeroGuia As String
        <XmlAttribute> Public LugarContrato As String
        <XmlAttribute> Public CodigoTransportista As String
        <XmlAttribute> Public RFCEmbarcador As String
        <XmlAttribute> Public NumRegIdTribEmbarc As String
        <XmlAttribute> Public ResidenciaFiscalEmbarc As String
        <XmlIgnore> Public ResidenciaFiscalEmbarcSpecified As Boolean
        <XmlAttribute> Public NombreEmbarcador As String
    End Class

    Public Class CartaPorteMercanciasTransporteFerroviario
        ''' <summary>
        ''' Following field order, every DerechosDePaso element is written before any Carro element.
        ''' </summary>
        <XmlElement("DerechosDePaso")> Public DerechosDePaso As CartaPorteMercanciasTransporteFerroviarioDerechosDePaso()
        <XmlElement("Carro")> Public Carro As CartaPorteMercanciasTransporteFerroviarioCarro()
        <XmlAttribute> Public TipoDeServicio As String
        <XmlAttribute> Public TipoDeTrafico As String
        <XmlAttribute> Public NombreAseg As String
        <XmlAttribute> Public NumPolizaSeguro As String
    End Class

    Public Class CartaPorteMercanciasTransporteFerroviarioDerechosDePaso
        <XmlAttribute> Public TipoDerechoDePaso As String
        <XmlAttribute> Public KilometrajePagado As String
    End Class

    Public Class CartaPorteMercanciasTransporteFerroviarioCarro
        ''' <summary>
        ''' The flattening is nested: each Carro element holds its own repeated Contenedor children.
        ''' </summary>
        <XmlElement("Contenedor")> Public Contenedor As CartaPorteMercanciasTransporteFerroviarioCarroContenedor()
        <XmlAttribute> Public TipoCarro As String
        <XmlAttribute> Public MatriculaCarro As String
        <XmlAttribute> Public GuiaCarro As String
        <XmlAttribute> Public ToneladasNetasCarro As String
    End Class

    Public Class CartaPorteMercanciasTransporteFerroviarioCarroContenedor
        <XmlAttribute> Public TipoContenedor As String
        <XmlAttribute> Public PesoContenedorVacio As String
        <XmlAttribute> Public PesoNetoMercancia As String
    End Class

    Public Class CartaPorteTiposFigura
        ''' <summary>
        ''' PartesTransporte entries are written as repeated elements before the Domicilio child.
        ''' </summary>
        <XmlElement("PartesTransporte")> Public PartesTransporte As CartaPorteTiposFiguraPartesTransporte()
        Public Domicilio As CartaPorteTiposFiguraDomicilio
        <XmlAttribute> Public TipoFigura As String
        <XmlAttribute> Public RFCFigura As String
        <XmlAttribute> Public NumLicencia As String
        <XmlAttribute> Public NombreFigura As String
        <XmlAttribute> Public NumRegIdTribFigura As String
        <XmlAttribute> Public ResidenciaFiscalFigura As String
        <XmlIgnore> Public ResidenciaFiscalFiguraSpecified As Boolean
    End Class

    Public Class CartaPorteTiposFiguraPartesTransporte
        <XmlAttribute> Public ParteTransporte As String
    End Class

End Namespace
