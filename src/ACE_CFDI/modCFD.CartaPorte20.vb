Imports System.Xml

Imports ACE_CFDI33
Imports ACE_CFDI40

Namespace ACE_CFDI
Partial Module modCFD

#Region "Complemento Carta de Porte 2.0"
    ''' <summary>
    ''' Builds the Carta Porte 2.0 object from the settings file named by sArchivoIni, turns it into
    ''' one XmlElement and appends that element to complementoXML. Every group is loaded in turn by
    ''' a pfCartaPorte_* loader, and each loader returns True when it fails. The first required
    ''' group that fails stops the build: sError gets a Spanish message naming the group and its
    ''' indexes, and the function returns True. On success it returns False after adding the node
    ''' and updating schemaCFDI.
    ''' </summary>
    Public Function pfrCFDI_Complementos_CartaPorte20(ByRef complementoXML As List(Of XmlElement), ByVal schemaActual As String, ByRef schemaCFDI As String,
                                                        ByRef complementosCFDI33 As ACE_CFDIv33.Complementos, ByRef complementosCFDI40 As ACE_CFDIv40.Complementos, ByRef sError As String)
        ' Both complement flag sets, for 3.3 and 4.0 invoices, get the CartaPorte flag ORed in
        ' before anything is loaded. The flag therefore stays set even when a later step fails and
        ' the function returns True with nothing added to complementoXML.
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDIv33.Complementos.CartaPorte
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDIv40.Complementos.CartaPorte

        'Carta Porte
        Dim CartaPorte As New CartaPorte20.CartaPorte
        ' These key arrays are passed to every loader below, so whatever one loader puts in them
        ' is seen by the next. They start with a single element.
        Dim sKeyUbicacion(0 To 0) As String
        Dim sKeyFiguraTransporte(0 To 0) As String
        Dim iKeySecFiguraTransporte(0 To 0) As Integer
        ' This is one buffer shared by every loader. Each pf* call refills it for its own group,
        ' so the fields of a group must be copied out before the next loader runs, or they are
        ' lost.
        Dim sDatos As New Dictionary(Of String, String)
        Dim iUbicacion As Integer
        Dim iMercanciaDeclarada As Integer
        Dim iCantidadGrupo As Integer
        Dim cpMercancias As CartaPorte20.CartaPorteMercancias
        Dim lstcpMercancias As List(Of CartaPorte20.CartaPorteMercanciasMercancia)
        Dim cpUbicaciones As List(Of CartaPorte20.CartaPorteUbicacion)
        Dim xmlNodo As XmlElement
        ' CVTextoCfdiDiccionario reports through this flag whether a key was present. It is reused
        ' for every optional field, so each xxxSpecified assignment must come right after the read
        ' it belongs to.
        Dim bExiste As Boolean = False

        ' The general data is required: if it fails to load, the whole complement is abandoned
        ' before any other section is read.
        If pfCartaPorte_DatosGenerales(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, 2) Then
            sError = "Error al cargar los Datos Generales de la Carta de Porte"
            Return True
        End If

        With CartaPorte
            .Version = CVTextoCfdiDiccionario(sDatos, "Version")
            .TranspInternac = CVTextoCfdiDiccionario(sDatos, "TranspInternac")
            ' XML serialization writes an optional attribute only when its xxxSpecified flag is
            ' True. Passing bExiste therefore leaves out any field the settings do not contain,
            ' instead of writing an empty value.
            .EntradaSalidaMerc = CVTextoCfdiDiccionario(sDatos, "EntradaSalidaMerc", bExiste)
            .EntradaSalidaMercSpecified = bExiste
            .PaisOrigenDestino = CVTextoCfdiDiccionario(sDatos, "PaisOrigenDestino", bExiste)
            .PaisOrigenDestinoSpecified = bExiste
            .ViaEntradaSalida = CVTextoCfdiDiccionario(sDatos, "ViaEntradaSalida", bExiste)
            .ViaEntradaSalidaSpecified = bExiste
            .TotalDistRec = CVTextoCfdiDiccionario(sDatos, "TotalDistRec", bExiste)
            .TotalDistRecSpecified = bExiste


            'Ubicaciones
            iUbicacion = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Ubicaciones", "Ubicaciones")
            ' With a count of zero the loop is skipped and Ubicaciones is never assigned, so the
            ' complement carries no locations.
            If iUbicacion > 0 Then
                cpUbicaciones = New List(Of CartaPorte20.CartaPorteUbicacion)
                For iCantidad As Integer = 1 To iUbicacion
                    ' Locations are numbered from 1. The loader replaces sDatos with the fields of
                    ' location iCantidad, and a failure on any location aborts the whole build.
                    If pfCartaPorte_Ubicaciones(sArchivoIni, iCantidad, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        sError = "Error al cargar las Ubicaciones de la Carta de Porte"
                        Return True
                    End If

                    Dim ubicaciones As New CartaPorte20.CartaPorteUbicacion
                    With ubicaciones
                        ' All location fields are copied before the address loader runs, because
                        ' that loader overwrites sDatos with the address keys.
                        .TipoUbicacion = CVTextoCfdiDiccionario(sDatos, "TipoUbicacion")
                        .IDUbicacion = CVTextoCfdiDiccionario(sDatos, "IDUbicacion")
                        .RFCRemitenteDestinatario = CVTextoCfdiDiccionario(sDatos, "RFCRemitenteDestinatario")
                        .NombreRemitenteDestinatario = CVTextoCfdiDiccionario(sDatos, "NombreRemitenteDestinatario")
                        .NumRegIdTrib = CVTextoCfdiDiccionario(sDatos, "NumRegIdTrib")
                        .ResidenciaFiscal = CVTextoCfdiDiccionario(sDatos, "ResidenciaFiscal", bExiste)
                        .ResidenciaFiscalSpecified = bExiste
                        .NumEstacion = CVTextoCfdiDiccionario(sDatos, "NumEstacion", bExiste)
                        .NumEstacionSpecified = bExiste
                        .NombreEstacion = CVTextoCfdiDiccionario(sDatos, "NombreEstacion")
                        .NavegacionTrafico = CVTextoCfdiDiccionario(sDatos, "NavegacionTrafico", bExiste)
                        .NavegacionTraficoSpecified = bExiste
                        .FechaHoraSalidaLlegada = CVTextoCfdiDiccionario(sDatos, "FechaHoraSalidaLlegada")
                        .TipoEstacion = CVTextoCfdiDiccionario(sDatos, "TipoEstacion", bExiste)
                        .TipoEstacionSpecified = bExiste
                        .DistanciaRecorrida = CVTextoCfdiDiccionario(sDatos, "DistanciaRecorrida", bExiste)
                        .DistanciaRecorridaSpecified = bExiste
                    End With

                    ' The address is optional. If its loader fails, the location is still added,
                    ' only without a Domicilio, and the build carries on.
                    If Not pfCartaPorte_Ubicaciones_Domicilio(sArchivoIni, iCantidad, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        Dim cPUDomicilio As New CartaPorte20.CartaPorteUbicacionDomicilio
                        With cPUDomicilio
                            .Calle = CVTextoCfdiDiccionario(sDatos, "Calle")
                            .NumeroExterior = CVTextoCfdiDiccionario(sDatos, "NumeroExterior")
                            .NumeroInterior = CVTextoCfdiDiccionario(sDatos, "NumeroInterior")
                            .Colonia = CVTextoCfdiDiccionario(sDatos, "Colonia")
                            .Localidad = CVTextoCfdiDiccionario(sDatos, "Localidad")
                            .Referencia = CVTextoCfdiDiccionario(sDatos, "Referencia")
                            .Municipio = CVTextoCfdiDiccionario(sDatos, "Municipio")
                            .Estado = CVTextoCfdiDiccionario(sDatos, "Estado")
                            .Pais = CVTextoCfdiDiccionario(sDatos, "Pais")
                            .CodigoPostal = CVTextoCfdiDiccionario(sDatos, "CodigoPostal")

                            ubicaciones.Domicilio = cPUDomicilio
                        End With
                    End If

                    ' The location is added whether or not it got an address, so the array keeps
                    ' the same order and count as the settings indexes 1 to iUbicacion.
                    cpUbicaciones.Add(ubicaciones)
                Next

                .Ubicaciones = cpUbicaciones.ToArray
            End If


            'Mercancias
            cpMercancias = New CartaPorte20.CartaPorteMercancias

            ' The totals loader replaces the last location's data in sDatos. A failure here
            ' aborts, because the Mercancias element must carry these totals.
            If pfCartaPorte_MarcanciasTotales(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, 2) Then
                sError = "Error al cargar los Totales de Mercancías de la Carta de Porte"
                Return True
            End If

            With cpMercancias

                ' PesoBrutoTotal, UnidadPeso and NumTotalMercancias are read without a presence
                ' flag. The optional totals, PesoNetoTotal and CargoPorTasacion, are written only
                ' when present.
                .PesoBrutoTotal = CVTextoCfdiDiccionario(sDatos, "PesoBrutoTotal")
                .UnidadPeso = CVTextoCfdiDiccionario(sDatos, "UnidadPeso")
                .PesoNetoTotal = CVTextoCfdiDiccionario(sDatos, "PesoNetoTotal", bExiste)
                .PesoNetoTotalSpecified = bExiste
                .NumTotalMercancias = CVTextoCfdiDiccionario(sDatos, "NumTotalMercancias")
                .CargoPorTasacion = CVTextoCfdiDiccionario(sDatos, "CargoPorTasacion", bExiste)
                .CargoPorTasacionSpecified = bExiste

                'Declaración de Mercancías
                iMercanciaDeclarada = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Mercancias")
                ' At least one goods entry is always loaded. If the settings report 0 (or a
                ' missing group), the count becomes 1, so the loader is still called for index 1,
                ' and its failure aborts the build.
                If iMercanciaDeclarada < 1 Then iMercanciaDeclarada = 1

                lstcpMercancias = New List(Of CartaPorte20.CartaPorteMercanciasMercancia)
                Dim oCPMercancias As CartaPorte20.CartaPorteMercanciasMercancia
                For K As Integer = 1 To iMercanciaDeclarada

                    ' The index K selects which goods entry the loader puts into sDatos. Its
                    ' sub-groups below are found by K formatted to three digits.
                    If pfCartaPorte_Mercancias(sArchivoIni, K, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, 2) Then
                        sError = String.Format("Error al cargar las Mercancías ({0}) de la Carta de Porte", K)
                        Return True
                    End If

                    oCPMercancias = New CartaPorte20.CartaPorteMercanciasMercancia

                    With oCPMercancias
                        ' These goods fields must be read before the sub-group loaders below run,
                        ' because each of them refills sDatos.
                        .BienesTransp = CVTextoCfdiDiccionario(sDatos, "BienesTransp")
                        .ClaveSTCC = CVTextoCfdiDiccionario(sDatos, "ClaveSTCC")
                        .Descripcion = CVTextoCfdiDiccionario(sDatos, "Descripcion")
                        .Cantidad = CVTextoCfdiDiccionario(sDatos, "Cantidad")
                        .ClaveUnidad = CVTextoCfdiDiccionario(sDatos, "ClaveUnidad")
                        .Unidad = CVTextoCfdiDiccionario(sDatos, "Unidad")
                        .Dimensiones = CVTextoCfdiDiccionario(sDatos, "Dimensiones")
                        ' The hazardous-material, packaging, value, currency and tariff fields are
                        ' optional. Each is written only when its key was found.
                        .MaterialPeligroso = CVTextoCfdiDiccionario(sDatos, "MaterialPeligroso", bExiste)
                        .MaterialPeligrosoSpecified = bExiste
                        .CveMaterialPeligroso = CVTextoCfdiDiccionario(sDatos, "CveMaterialPeligroso", bExiste)
                        .CveMaterialPeligrosoSpecified = bExiste
                        .Embalaje = CVTextoCfdiDiccionario(sDatos, "Embalaje", bExiste)
                        .EmbalajeSpecified = bExiste
                        .DescripEmbalaje = CVTextoCfdiDiccionario(sDatos, "DescripEmbalaje")
                        .PesoEnKg = CVTextoCfdiDiccionario(sDatos, "PesoEnKg")
                        .ValorMercancia = CVTextoCfdiDiccionario(sDatos, "ValorMercancia", bExiste)
                        .ValorMercanciaSpecified = bExiste
                        .Moneda = CVTextoCfdiDiccionario(sDatos, "Moneda", bExiste)
                        .MonedaSpecified = bExiste
                        .FraccionArancelaria = CVTextoCfdiDiccionario(sDatos, "FraccionArancelaria", bExiste)
                        .FraccionArancelariaSpecified = bExiste
                        .UUIDComercioExt = CVTextoCfdiDiccionario(sDatos, "UUIDComercioExt")

                        'Pedimentos
                        Dim iCantidad As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Pedimentos_" & Format(K, "000"))
                        ' The sub-group count is keyed per goods entry. For K = 7 the key is
                        ' "Pedimentos_007", and with a count of 2 the loader is called with (7, 1)
                        ' and then (7, 2).
                        If iCantidad > 0 Then
                            Dim lstPedimentos As New List(Of CartaPorte20.CartaPorteMercanciasMercanciaPedimentos)
                            For Q As Integer = 1 To iCantidad
                                ' Any failing customs entry aborts the build, and its goods and
                                ' entry numbers appear in the message.
                                If pfCartaPorte_Mercancias_Pedimentos(sArchivoIni, K, Q, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, 2) Then
                                    sError = String.Format("Error al cargar las Mercancías Pedimentos ({0}-{1}) de la Carta de Porte", K, Q)
                                    Return True
                                End If

                                Dim Pedimento As New CartaPorte20.CartaPorteMercanciasMercanciaPedimentos

                                Pedimento.Pedimento = CVTextoCfdiDiccionario(sDatos, "Pedimento")

                                lstPedimentos.Add(Pedimento)
                            Next

                            ' When the count is zero the Pedimentos array stays unset, and the
                            ' goods entry has no customs entries.
                            .Pedimentos = lstPedimentos.ToArray
                        End If

                        'Guias Identificación
                        iCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "GuiasIdentificacion_" & Format(K, "000"))
                        ' Identification guides follow the same pattern, keyed per goods entry as
                        ' "GuiasIdentificacion_NNN", with each item loaded by goods index K and
                        ' item index Q.
                        If iCantidad > 0 Then
                            Dim lstGuias As New List(Of CartaPorte20.CartaPorteMercanciasMercanciaGuiasIdentificacion)
                            For Q As Integer = 1 To iCantidad
                                ' A failure on any guide stops the build. Guides that were already
                                ' loaded are discarded along with the rest.
                                If pfCartaPorte_Mercancias_GuiasIdentificacion(sArchivoIni, K, Q, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                                    sError = String.Format("Error al cargar las Mercancías Guias de Identificación ({0}-{1}) de la Carta de Porte", K, Q)
                                    Return True
                                End If

                                Dim Guia As New CartaPorte20.CartaPorteMercanciasMercanciaGuiasIdentificacion

                                Guia.NumeroGuiaIdentificacion = CVTextoCfdiDiccionario(sDatos, "NumeroGuiaIdentificacion")
                                Guia.DescripGuiaIdentificacion = CVTextoCfdiDiccionario(sDatos, "DescripGuiaIdentificacion")
                                Guia.PesoGuiaIdentificacion = CVTextoCfdiDiccionario(sDatos, "PesoGuiaIdentificacion")

                                lstGuias.Add(Guia)
                            Next

                            .GuiasIdentificacion = lstGuias.ToArray
                        End If


                        'CantidadTransporta
                        iCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "CantTrans_" & Format(K, "000"))
                        ' Transported quantities are keyed per goods entry as "CantTrans_NNN".
                        ' Each item records how much of the goods travels between the origin and
                        ' destination location IDs.
                        If iCantidad > 0 Then
                            Dim lstCantidadTransporta As New List(Of CartaPorte20.CartaPorteMercanciasMercanciaCantidadTransporta)
                            For Q As Integer = 1 To iCantidad
                                If pfCartaPorte_Mercancias_CantTrans(sArchivoIni, K, Q, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                                    sError = String.Format("Error al cargar las Mercancías Cantidad Transporte ({0}-{1}) de la Carta de Porte", K, Q)
                                    Return True
                                End If

                                Dim CantidadTransporta As New CartaPorte20.CartaPorteMercanciasMercanciaCantidadTransporta

                                ' This "Cantidad" is the quantity for this origin/destination
                                ' pair, loaded by the CantTrans loader. It is not the goods
                                ' quantity read earlier, which sDatos has already replaced.
                                CantidadTransporta.Cantidad = CVTextoCfdiDiccionario(sDatos, "Cantidad")
                                CantidadTransporta.IDOrigen = CVTextoCfdiDiccionario(sDatos, "IDOrigen")
                                CantidadTransporta.IDDestino = CVTextoCfdiDiccionario(sDatos, "IDDestino")
                                ' The transport keys are optional per item and are written only
                                ' when present in the settings.
                                CantidadTransporta.CvesTransporte = CVTextoCfdiDiccionario(sDatos, "CvesTransporte", bExiste)
                                CantidadTransporta.CvesTransporteSpecified = bExiste

                                lstCantidadTransporta.Add(CantidadTransporta)
                            Next

                            .CantidadTransporta = lstCantidadTransporta.ToArray
                        End If

                        'DetalleMercancia
                        iCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "DetalleMercancia_" & Format(K, "000"))
                        If iCantidad > 0 Then
                            ' The loop runs exactly once, so each goods entry gets at most one
                            ' detail element, the first, however large the group count is, which
                            ' fits the single DetalleMercancia property it fills.
                            For Q As Integer = 1 To 1
                                If pfCartaPorte_Mercancias_DetalleMercancia(sArchivoIni, K, Q, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                                    sError = String.Format("Error al cargar las Mercancías Detalle Mercancías ({0}-{1}) de la Carta de Porte", K, Q)
                                    Return True
                                End If

                                Dim DetalleMercancia As New CartaPorte20.CartaPorteMercanciasMercanciaDetalleMercancia

                                ' The weight unit and the gross, net and tare weights are always
                                ' assigned. Only the piece count is conditional.
                                DetalleMercancia.UnidadPesoMerc = CVTextoCfdiDiccionario(sDatos, "UnidadPesoMerc")
                                DetalleMercancia.PesoBruto = CVTextoCfdiDiccionario(sDatos, "PesoBruto")
                                DetalleMercancia.PesoNeto = CVTextoCfdiDiccionario(sDatos, "PesoNeto")
                                DetalleMercancia.PesoTara = CVTextoCfdiDiccionario(sDatos, "PesoTara")
                                DetalleMercancia.NumPiezas = CVTextoCfdiDiccionario(sDatos, "NumPiezas", bExiste)
                                DetalleMercancia.NumPiezasSpecified = bExiste

                                ' This assigns a single object, not an array. A second pass would
                                ' replace it rather than add to it.
                                .DetalleMercancia = DetalleMercancia
                            Next
                        End If

                        ' The goods entry is added only after all its sub-groups have loaded; any
                        ' earlier failure has already returned.
                        lstcpMercancias.Add(oCPMercancias)
                    End With
                Next

                ' The goods array is attached only after every entry has been built, in settings
                ' order 1 to iMercanciaDeclarada.
                .Mercancia = lstcpMercancias.ToArray

                'Autotransporte Federal
                If modACE_Comun.pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "AutotransporteFederal", "0") = "Si" Then
                    ' This block runs only when the switch read just above equals "Si". A missing
                    ' key returns the default "0", so road transport is left out.
                    If pfCartaPorte_AutotransporteFederal(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        sError = "Error al cargar Autotransporte Federal de la Carta de Porte"
                        Return True
                    End If

                    ' The road-transport permit type and number are always copied from the data
                    ' the loader just put into sDatos.
                    Dim cpAutotransporteFederal As New CartaPorte20.CartaPorteMercanciasAutotransporte

                    cpAutotransporteFederal.PermSCT = CVTextoCfdiDiccionario(sDatos, "PermSCT")
                    cpAutotransporteFederal.NumPermisoSCT = CVTextoCfdiDiccionario(sDatos, "NumPermisoSCT")

                    ' Vehicle identification is optional. When its loader fails, the
                    ' road-transport element is built without it instead of aborting.
                    If Not pfCartaPorte_AutotransporteFederal_IdentificacionVehicular(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, 2) Then
                        Dim cpAFIdentificacionVehicular As New CartaPorte20.CartaPorteMercanciasAutotransporteIdentificacionVehicular

                        cpAFIdentificacionVehicular.ConfigVehicular = CVTextoCfdiDiccionario(sDatos, "ConfigVehicular")
                        cpAFIdentificacionVehicular.PlacaVM = CVTextoCfdiDiccionario(sDatos, "PlacaVM")
                        cpAFIdentificacionVehicular.AnioModeloVM = CVTextoCfdiDiccionario(sDatos, "AnioModeloVM")

                        cpAutotransporteFederal.IdentificacionVehicular = cpAFIdentificacionVehicular
                    End If

                    ' Insurance is optional in the same way. Only the premium is guarded by a
                    ' presence flag; the insurer and policy fields are always assigned.
                    If Not pfCartaPorte_AutotransporteFederal_Seguros(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        Dim cpAFSeguros As New CartaPorte20.CartaPorteMercanciasAutotransporteSeguros

                        cpAFSeguros.AseguraRespCivil = CVTextoCfdiDiccionario(sDatos, "AseguraRespCivil")
                        cpAFSeguros.PolizaRespCivil = CVTextoCfdiDiccionario(sDatos, "PolizaRespCivil")
                        cpAFSeguros.AseguraMedAmbiente = CVTextoCfdiDiccionario(sDatos, "AseguraMedAmbiente")
                        cpAFSeguros.PolizaMedAmbiente = CVTextoCfdiDiccionario(sDatos, "PolizaMedAmbiente")
                        cpAFSeguros.AseguraCarga = CVTextoCfdiDiccionario(sDatos, "AseguraCarga")
                        cpAFSeguros.PolizaCarga = CVTextoCfdiDiccionario(sDatos, "PolizaCarga")
                        cpAFSeguros.PrimaSeguro = CVTextoCfdiDiccionario(sDatos, "PrimaSeguro", bExiste)
                        cpAFSeguros.PrimaSeguroSpecified = bExiste

                        cpAutotransporteFederal.Seguros = cpAFSeguros
                    End If

                    'Remolques
                    iCantidadGrupo = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "Remolque")
                    ' Trailers are numbered from 1 under the road-transport section. With a count
                    ' of zero the Remolques array stays unset.
                    If iCantidadGrupo > 0 Then
                        Dim lstCPAutotransportesFederalRemolques As New List(Of CartaPorte20.CartaPorteMercanciasAutotransporteRemolque)
                        For T As Integer = 1 To iCantidadGrupo
                            ' Unlike the vehicle and insurance data, a trailer that fails to load
                            ' aborts the whole complement.
                            If pfCartaPorte_AutotransporteFederal_Remolque(sArchivoIni, T, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                                sError = "Error al cargar Autotransporte Federal Remolque de la Carta de Porte"
                                Return True
                            End If

                            Dim cpAFRemolques As New CartaPorte20.CartaPorteMercanciasAutotransporteRemolque

                            cpAFRemolques.SubTipoRem = CVTextoCfdiDiccionario(sDatos, "SubTipoRem")
                            cpAFRemolques.Placa = CVTextoCfdiDiccionario(sDatos, "Placa")

                            lstCPAutotransportesFederalRemolques.Add(cpAFRemolques)
                        Next

                        cpAutotransporteFederal.Remolques = lstCPAutotransportesFederalRemolques.ToArray
                    End If

                    ' The road-transport element is attached to the goods only after its optional
                    ' parts and trailers are complete.
                    cpMercancias.Autotransporte = cpAutotransporteFederal

                End If

                'Transporte Marítimo
                If modACE_Comun.pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "TransporteMaritimo", "0") = "Si" Then
                    ' Sea transport has its own switch. It does not depend on road transport, so
                    ' several transport modes can be added to the same goods element.
                    If pfCartaPorte_TransporteMaritimo(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, 2) Then
                        sError = "Error al cargar Transporte Marítimo de la Carta de Porte"
                        Return True
                    End If

                    Dim cpTransporteMaritimo As New CartaPorte20.CartaPorteMercanciasTransporteMaritimo

                    ' Here PermSCT carries a presence flag, so for sea transport the permit type
                    ' can be left out, while for road and air it is always assigned.
                    cpTransporteMaritimo.PermSCT = CVTextoCfdiDiccionario(sDatos, "PermSCT", bExiste)
                    cpTransporteMaritimo.PermSCTSpecified = bExiste
                    cpTransporteMaritimo.NumPermisoSCT = CVTextoCfdiDiccionario(sDatos, "NumPermisoSCT")
                    cpTransporteMaritimo.NombreAseg = CVTextoCfdiDiccionario(sDatos, "NombreAseg")
                    cpTransporteMaritimo.NumPolizaSeguro = CVTextoCfdiDiccionario(sDatos, "NumPolizaSeguro")
                    cpTransporteMaritimo.TipoEmbarcacion = CVTextoCfdiDiccionario(sDatos, "TipoEmbarcacion")
                    cpTransporteMaritimo.Matricula = CVTextoCfdiDiccionario(sDatos, "Matricula")
                    cpTransporteMaritimo.NumeroOMI = CVTextoCfdiDiccionario(sDatos, "NumeroOMI")
                    ' The vessel year and the length, beam and draught measures are optional and
                    ' are written only when found.
                    cpTransporteMaritimo.AnioEmbarcacion = CVTextoCfdiDiccionario(sDatos, "AnioEmbarcacion", bExiste)
                    cpTransporteMaritimo.AnioEmbarcacionSpecified = bExiste
                    cpTransporteMaritimo.NombreEmbarc = CVTextoCfdiDiccionario(sDatos, "NombreEmbarc")
                    cpTransporteMaritimo.NacionalidadEmbarc = CVTextoCfdiDiccionario(sDatos, "NacionalidadEmbarc")
                    cpTransporteMaritimo.UnidadesDeArqBruto = CVTextoCfdiDiccionario(sDatos, "UnidadesDeArqBruto")
                    cpTransporteMaritimo.TipoCarga = CVTextoCfdiDiccionario(sDatos, "TipoCarga")
                    cpTransporteMaritimo.NumCertITC = CVTextoCfdiDiccionario(sDatos, "NumCertITC")
                    cpTransporteMaritimo.Eslora = CVTextoCfdiDiccionario(sDatos, "Eslora", bExiste)
                    cpTransporteMaritimo.EsloraSpecified = bExiste
                    cpTransporteMaritimo.Manga = CVTextoCfdiDiccionario(sDatos, "Manga", bExiste)
                    cpTransporteMaritimo.MangaSpecified = bExiste
                    cpTransporteMaritimo.Calado = CVTextoCfdiDiccionario(sDatos, "Calado", bExiste)
                    cpTransporteMaritimo.CaladoSpecified = bExiste
                    cpTransporteMaritimo.LineaNaviera = CVTextoCfdiDiccionario(sDatos, "LineaNaviera")
                    cpTransporteMaritimo.NombreAgenteNaviero = CVTextoCfdiDiccionario(sDatos, "NombreAgenteNaviero")
                    cpTransporteMaritimo.NumAutorizacionNaviero = CVTextoCfdiDiccionario(sDatos, "NumAutorizacionNaviero")
                    cpTransporteMaritimo.NumViaje = CVTextoCfdiDiccionario(sDatos, "NumViaje")
                    cpTransporteMaritimo.NumConocEmbarc = CVTextoCfdiDiccionario(sDatos, "NumConocEmbarc")


                    'Contenedor
                    iCantidadGrupo = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "Contenedor")
                    ' Containers are counted under the sea-transport section. Each one is loaded
                    ' by its own index T and has a registration, a type and a seal number.
                    If iCantidadGrupo > 0 Then
                        Dim lstContenedor As New List(Of CartaPorte20.CartaPorteMercanciasTransporteMaritimoContenedor)
                        For T As Integer = 1 To iCantidadGrupo
                            ' If any container fails to load, the sea-transport block and the
                            ' whole complement are abandoned.
                            If pfCartaPorte_TransporteMaritimo_Contenedor(sArchivoIni, T, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, 2) Then
                                sError = "Error al cargar Transporte Marítimo Remolque de la Carta de Porte"
                                Return True
                            End If

                            Dim Contenedor As New CartaPorte20.CartaPorteMercanciasTransporteMaritimoContenedor

                            Contenedor.MatriculaContenedor = CVTextoCfdiDiccionario(sDatos, "MatriculaContenedor")
                            Contenedor.TipoContenedor = CVTextoCfdiDiccionario(sDatos, "TipoContenedor")
                            Contenedor.NumPrecinto = CVTextoCfdiDiccionario(sDatos, "NumPrecinto")

                            lstContenedor.Add(Contenedor)
                        Next

                        cpTransporteMaritimo.Contenedor = lstContenedor.ToArray
                    End If

                    ' The sea-transport element is attached only once all its containers are in
                    ' place.
                    cpMercancias.TransporteMaritimo = cpTransporteMaritimo

                End If

                'Transporte Aereo
                If modACE_Comun.pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteAereo", "TransporteAereo", "0") = "Si" Then
                    ' Air transport is loaded from a single group with no repeating children, so
                    ' one loader call fills all its fields.
                    If pfCartaPorte_TransporteAereo(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        sError = "Error al cargar Transporte Aereo de la Carta de Porte"
                        Return True
                    End If

                    Dim cpTransporteAereo As New CartaPorte20.CartaPorteMercanciasTransporteAereo

                    ' Every air field except the shipper's tax residence is assigned without a
                    ' presence check.
                    cpTransporteAereo.PermSCT = CVTextoCfdiDiccionario(sDatos, "PermSCT")
                    cpTransporteAereo.NumPermisoSCT = CVTextoCfdiDiccionario(sDatos, "NumPermisoSCT")
                    cpTransporteAereo.MatriculaAeronave = CVTextoCfdiDiccionario(sDatos, "MatriculaAeronave")
                    cpTransporteAereo.NombreAseg = CVTextoCfdiDiccionario(sDatos, "NombreAseg")
                    cpTransporteAereo.NumPolizaSeguro = CVTextoCfdiDiccionario(sDatos, "NumPolizaSeguro")
                    cpTransporteAereo.NumeroGuia = CVTextoCfdiDiccionario(sDatos, "NumeroGuia")
                    cpTransporteAereo.LugarContrato = CVTextoCfdiDiccionario(sDatos, "LugarContrato")
                    cpTransporteAereo.CodigoTransportista = CVTextoCfdiDiccionario(sDatos, "CodigoTransportista")
                    cpTransporteAereo.RFCEmbarcador = CVTextoCfdiDiccionario(sDatos, "RFCEmbarcador")
                    cpTransporteAereo.NumRegIdTribEmbarc = CVTextoCfdiDiccionario(sDatos, "NumRegIdTribEmbarc")
                    cpTransporteAereo.ResidenciaFiscalEmbarc = CVTextoCfdiDiccionario(sDatos, "ResidenciaFiscalEmbarc", bExiste)
                    cpTransporteAereo.ResidenciaFiscalEmbarcSpecified = bExiste
                    cpTransporteAereo.NombreEmbarcador = CVTextoCfdiDiccionario(sDatos, "NombreEmbarcador")

                    ' The air-transport element is attached to the same goods object as any other
                    ' enabled modes.
                    cpMercancias.TransporteAereo = cpTransporteAereo

                End If

                'Transporte Ferroviario
                If modACE_Comun.pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "TransporteFerroviario", "0") = "Si" Then
                    ' Rail transport is enabled by its own "Si" switch and loads its base fields
                    ' before its two repeating groups.
                    If pfCartaPorte_TransporteFerroviario(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        sError = "Error al cargar Transporte Ferroviario de la Carta de Porte"
                        Return True
                    End If

                    Dim cpTransporteFerroviario As New CartaPorte20.CartaPorteMercanciasTransporteFerroviario

                    ' The service type, traffic type and insurer data must be copied now, because
                    ' the right-of-way and car loaders below refill sDatos.
                    cpTransporteFerroviario.TipoDeServicio = CVTextoCfdiDiccionario(sDatos, "TipoDeServicio")
                    cpTransporteFerroviario.TipoDeTrafico = CVTextoCfdiDiccionario(sDatos, "TipoDeTrafico")
                    cpTransporteFerroviario.NombreAseg = CVTextoCfdiDiccionario(sDatos, "NombreAseg")
                    cpTransporteFerroviario.NumPolizaSeguro = CVTextoCfdiDiccionario(sDatos, "NumPolizaSeguro")

                    'Derechos de Paso
                    iCantidadGrupo = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "DerechosDePaso")
                    ' Rights of way are numbered from 1 under the rail section. Any failing entry
                    ' aborts the build.
                    If iCantidadGrupo > 0 Then
                        Dim lstDerechoPaso As New List(Of CartaPorte20.CartaPorteMercanciasTransporteFerroviarioDerechosDePaso)
                        For T As Integer = 1 To iCantidadGrupo
                            If pfCartaPorte_TransporteFerroviario_DerechosDePaso(sArchivoIni, T, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                                sError = "Error al cargar Transporte Ferroviario Derechos de Paso de la Carta de Porte"
                                Return True
                            End If

                            Dim DerechosPaso As New CartaPorte20.CartaPorteMercanciasTransporteFerroviarioDerechosDePaso

                            DerechosPaso.TipoDerechoDePaso = CVTextoCfdiDiccionario(sDatos, "TipoDerechoDePaso")
                            DerechosPaso.KilometrajePagado = CVTextoCfdiDiccionario(sDatos, "KilometrajePagado")

                            lstDerechoPaso.Add(DerechosPaso)
                        Next

                        cpTransporteFerroviario.DerechosDePaso = lstDerechoPaso.ToArray
                    End If


                    'Carro
                    iCantidadGrupo = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Carro")
                    ' Each rail car is loaded by index T, and then its own containers are loaded,
                    ' so sDatos is refilled at both levels.
                    If iCantidadGrupo > 0 Then
                        Dim lstCarro As New List(Of CartaPorte20.CartaPorteMercanciasTransporteFerroviarioCarro)
                        For T As Integer = 1 To iCantidadGrupo
                            If pfCartaPorte_TransporteFerroviario_Carro(sArchivoIni, T, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                                sError = "Error al cargar Transporte Ferroviario Carro de la Carta de Porte"
                                Return True
                            End If

                            Dim Carro As New CartaPorte20.CartaPorteMercanciasTransporteFerroviarioCarro

                            ' The car fields are read before the container loader for this car
                            ' runs and replaces sDatos.
                            Carro.TipoCarro = CVTextoCfdiDiccionario(sDatos, "TipoCarro")
                            Carro.MatriculaCarro = CVTextoCfdiDiccionario(sDatos, "MatriculaCarro")
                            Carro.GuiaCarro = CVTextoCfdiDiccionario(sDatos, "GuiaCarro")
                            Carro.ToneladasNetasCarro = CVTextoCfdiDiccionario(sDatos, "ToneladasNetasCarro")

                            ' Containers inside a car are keyed per car. For T = 3 the key is
                            ' "Contenedor_003" in the rail section, which is separate from the
                            ' sea-transport "Contenedor" group.
                            Dim iCantidadContenedor As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Contenedor_" & Format(T, "000"))
                            If iCantidadContenedor > 0 Then
                                Dim lstCarroContenedor As New List(Of CartaPorte20.CartaPorteMercanciasTransporteFerroviarioCarroContenedor)

                                For L As Integer = 1 To iCantidadContenedor
                                    ' The loader takes both the car index T and the container
                                    ' index L. Any failure aborts with one generic rail-container
                                    ' message.
                                    If pfCartaPorte_TransporteFerroviario_Carro_Contenedor(sArchivoIni, T, L, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                                        sError = "Error al cargar Transporte Ferroviario Contenedor de la Carta de Porte"
                                        Return True
                                    End If

                                    Dim CarroContenedor As New CartaPorte20.CartaPorteMercanciasTransporteFerroviarioCarroContenedor

                                    CarroContenedor.TipoContenedor = CVTextoCfdiDiccionario(sDatos, "TipoContenedor")
                                    CarroContenedor.PesoContenedorVacio = CVTextoCfdiDiccionario(sDatos, "PesoContenedorVacio")
                                    CarroContenedor.PesoNetoMercancia = CVTextoCfdiDiccionario(sDatos, "PesoNetoMercancia")

                                    lstCarroContenedor.Add(CarroContenedor)
                                Next

                                ' A car whose container count is zero keeps Contenedor unset.
                                Carro.Contenedor = lstCarroContenedor.ToArray
                            End If

                            lstCarro.Add(Carro)
                        Next

                        ' The cars array is attached after all cars and their containers have
                        ' loaded.
                        cpTransporteFerroviario.Carro = lstCarro.ToArray
                    End If

                    cpMercancias.TransporteFerroviario = cpTransporteFerroviario

                End If

            End With

            ' The goods element is always attached, even when no transport mode switch is "Si". In
            ' that case it carries only the totals and goods entries.
            .Mercancias = cpMercancias

            'FiguraTransporte
            iCantidadGrupo = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "FiguraTransporte")
            ' Transport figures are numbered from 1. With a count of zero FiguraTransporte stays
            ' unset.
            If iCantidadGrupo > 0 Then
                Dim lstFiguraTransporte As New List(Of CartaPorte20.CartaPorteTiposFigura)
                For iCantidadFiguras As Integer = 1 To iCantidadGrupo
                    Dim cpFiguraTransporte As New CartaPorte20.CartaPorteTiposFigura

                    ' A failing figure loader aborts, as the other loaders do, instead of adding a
                    ' figure with its fields left unassigned.
                    If Not pfCartaPorte_FiguraTransporte(sArchivoIni, iCantidadFiguras, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        cpFiguraTransporte.TipoFigura = CVTextoCfdiDiccionario(sDatos, "TipoFigura")
                        cpFiguraTransporte.RFCFigura = CVTextoCfdiDiccionario(sDatos, "RFCFigura")
                        cpFiguraTransporte.NumLicencia = CVTextoCfdiDiccionario(sDatos, "NumLicencia")
                        cpFiguraTransporte.NombreFigura = CVTextoCfdiDiccionario(sDatos, "NombreFigura")
                        cpFiguraTransporte.NumRegIdTribFigura = CVTextoCfdiDiccionario(sDatos, "NumRegIdTribFigura")
                        cpFiguraTransporte.ResidenciaFiscalFigura = CVTextoCfdiDiccionario(sDatos, "ResidenciaFiscalFigura", bExiste)
                        cpFiguraTransporte.ResidenciaFiscalFiguraSpecified = bExiste
                    Else
                        sError = String.Format("Error al cargar la Figura de Transporte ({0}) de la Carta de Porte", iCantidadFiguras)
                        Return True
                    End If


                    'PartesTransporte
                    Dim iCantidadPartesTransporte As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "PartesTransporte_" & Format(iCantidadFiguras, "000"))
                    ' Parts are keyed per figure. For figure 2 the key is "PartesTransporte_002",
                    ' and the loader is called with (2, 1), (2, 2) and so on.
                    If iCantidadPartesTransporte > 0 Then
                        Dim lstPartesTransporte As New List(Of CartaPorte20.CartaPorteTiposFiguraPartesTransporte)

                        For iCantidadPart As Integer = 1 To iCantidadPartesTransporte
                            ' A part that fails to load is skipped without aborting, so the parts
                            ' array can be shorter than the count.
                            If Not pfCartaPorte_FiguraTransporte_ParteTransporte(sArchivoIni, iCantidadFiguras, iCantidadPart, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                                Dim cPPartesTransporte As New CartaPorte20.CartaPorteTiposFiguraPartesTransporte

                                cPPartesTransporte.ParteTransporte = CVTextoCfdiDiccionario(sDatos, "ParteTransporte")

                                lstPartesTransporte.Add(cPPartesTransporte)
                            End If
                        Next

                        ' If every part fails, this assigns an empty array rather than leaving the
                        ' property unset.
                        cpFiguraTransporte.PartesTransporte = lstPartesTransporte.ToArray
                    End If

                    'Domicilio
                    Dim iCantidadDomicilio As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "Domicilio_" & Format(iCantidadFiguras, "000"))
                    ' The address count only decides whether an address is loaded. Each figure
                    ' gets at most one Domicilio, loaded by the figure index alone.
                    If iCantidadDomicilio > 0 Then
                        ' An address that is listed but fails to load aborts the build, unlike the
                        ' figure's own fields and its parts.
                        If pfCartaPorte_FiguraTransporte_Domicilio(sArchivoIni, iCantidadFiguras, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                            sError = "Error al cargar Figuras Transporte Domicilio de la Carta de Porte"
                            Return True
                        End If

                        Dim cPFDomicilio As New CartaPorte20.CartaPorteTiposFiguraDomicilio

                        cPFDomicilio.Calle = CVTextoCfdiDiccionario(sDatos, "Calle")
                        cPFDomicilio.NumeroExterior = CVTextoCfdiDiccionario(sDatos, "NumeroExterior")
                        cPFDomicilio.NumeroInterior = CVTextoCfdiDiccionario(sDatos, "NumeroInterior")
                        cPFDomicilio.Colonia = CVTextoCfdiDiccionario(sDatos, "Colonia")
                        cPFDomicilio.Localidad = CVTextoCfdiDiccionario(sDatos, "Localidad")
                        cPFDomicilio.Referencia = CVTextoCfdiDiccionario(sDatos, "Referencia")
                        cPFDomicilio.Municipio = CVTextoCfdiDiccionario(sDatos, "Municipio")
                        cPFDomicilio.Estado = CVTextoCfdiDiccionario(sDatos, "Estado")
                        cPFDomicilio.Pais = CVTextoCfdiDiccionario(sDatos, "Pais")
                        cPFDomicilio.CodigoPostal = CVTextoCfdiDiccionario(sDatos, "CodigoPostal")

                        ' The address is attached only after all ten fields are copied from
                        ' sDatos.
                        cpFiguraTransporte.Domicilio = cPFDomicilio

                    End If

                    ' The figure is always added, so the array length equals the figure count read
                    ' from the settings.
                    lstFiguraTransporte.Add(cpFiguraTransporte)
                Next

                ' The figure array is attached as the last part of the complement before
                ' serialization.
                .FiguraTransporte = lstFiguraTransporte.ToArray
            End If

            ' The finished object is serialized through the 3.3 helper for either invoice version,
            ' with schemaActual passed along for the complement's schema.
            xmlNodo = ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDIv33.CFDI_Complementos.CartaPorte, CartaPorte, schemaActual)
            ' The node is appended to the caller's list rather than replacing it, so complements
            ' built by other calls stay in place.
            complementoXML.Add(xmlNodo)

            ' The caller's schema text is replaced by CVTextoSchema's result built from its
            ' current value and schemaActual. This happens only on success; every failure path
            ' returns before this line.
            schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

            ' False signals success, the opposite of the True returned on every failure path
            ' above.
            Return False
        End With
    End Function

#End Region

End Module
End Namespace
