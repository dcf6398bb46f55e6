' Builds the Carta Porte 3.0 or 3.1 complement from INI groups and adds it to the CFDI being
' assembled. Each section is loaded the same way: a reader function loads one INI node into the
' shared sDatos dictionary and returns True on failure. pfCartaPorte_Llenar then copies that
' dictionary into a new node by matching String field names. Group counts from CVGrupoCantidad
' size the arrays, and child groups are keyed by the parent's three-digit index. Any mandatory
' reader failure stops the build with sError, and only a complete build touches the caller's
' outputs.
Imports System.Xml
Imports ACE_CFDI.modCFD
Imports ACE_CFDI.CFDI_Complementos.CartaPorte20
Imports ACE_CFDI.CFDI_Complementos.CartaPorte3

Namespace ACE_CFDI.CFDI_Complementos

    Public Module modCFDI_Complementos

        ''' <summary>
        ''' Namespaces de los complementos de retenciones que se arman desde el JSON del INI.
        ''' </summary>
        Public Const URL_DIVIDENDOS As String = "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos"
        Public Const URL_PAGOSAEXTRANJEROS As String = "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros"

#Region "Complemento Carta de Porte 3.0 y 3.1"
        ''' <summary>
        ''' Builds a 3.0 root and passes 30 as the version number that is forwarded to the readers.
        ''' It returns True on failure, like the shared builder.
        ''' </summary>
        Public Function pfrCFDI_Complementos_CartaPorte30(ByRef complementoXML As List(Of XmlElement), ByVal schemaActual As String, ByRef schemaCFDI As String,
                                                          ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos, ByRef sError As String) As Boolean
            Return pfrCFDI_Complementos_CartaPorte3(New CartaPorte30 With {.Version = "3.0"}, 30, complementoXML, schemaActual, schemaCFDI, complementosCFDI33, sError)
        End Function

        ''' <summary>
        ''' Same as the 3.0 entry point, but with a 3.1 root and version number 31.
        ''' </summary>
        Public Function pfrCFDI_Complementos_CartaPorte31(ByRef complementoXML As List(Of XmlElement), ByVal schemaActual As String, ByRef schemaCFDI As String,
                                                          ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos, ByRef sError As String) As Boolean
            Return pfrCFDI_Complementos_CartaPorte3(New CartaPorte31 With {.Version = "3.1"}, 31, complementoXML, schemaActual, schemaCFDI, complementosCFDI33, sError)
        End Function

        ''' <summary>
        ''' Arma la Carta Porte versión 3 (3.0 o 3.1, según la raíz recibida) de los mismos grupos del INI
        ''' y con los mismos lectores que la 2.0: los atributos de cada nodo se toman por nombre. Agrega
        ''' también lo que pide la versión 3: IdCCP (uno nuevo si el INI no lo trae), el peso bruto
        ''' vehicular y la documentación aduanera, que reemplaza a los pedimentos (tipo 01 si el INI no
        ''' dice otro). Regresa True si falla, con sError; si no, agrega el nodo, la bandera y el esquema.
        ''' </summary>
        Private Function pfrCFDI_Complementos_CartaPorte3(ByVal cp As CartaPorte3.CartaPorte, ByVal iVersion As Integer,
                                                         ByRef complementoXML As List(Of XmlElement), ByVal schemaActual As String, ByRef schemaCFDI As String,
                                                         ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos, ByRef sError As String) As Boolean
            Dim sKeyUbicacion(0 To 0) As String
            Dim sKeyFiguraTransporte(0 To 0) As String
            ' Every reader fills this single dictionary, so each pfCartaPorte_Llenar call must
            ' come right after its reader and before the next reader reuses it.
            Dim sDatos As New Dictionary(Of String, String)
            ' pfCartaPorte_Llenar copies every matching String field, so a "Version" key in the
            ' general data would replace the version set by the caller. It is saved here and put
            ' back after the copy.
            Dim sVersion As String = cp.Version

            If pfCartaPorte_DatosGenerales(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, iVersion) Then
                sError = "Error al cargar los Datos Generales de la Carta de Porte"
                Return True
            End If
            pfCartaPorte_Llenar(cp, sDatos)
            cp.Version = sVersion
            ' The new IdCCP is upper-cased and is assigned only when the general data left the
            ' field as Nothing.
            If cp.IdCCP Is Nothing Then cp.IdCCP = UCase(NuevoUUID("CCC"))

            'Ubicaciones
            Dim iCantidad As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Ubicaciones", "Ubicaciones")
            If iCantidad > 0 Then
                ' The INI counts from 1 and VB arrays take the upper bound. With 3 locations, the
                ' array has indices 0 to 2, and location i goes into slot i - 1.
                cp.Ubicaciones = New CartaPorteUbicacion(iCantidad - 1) {}
                For i As Integer = 1 To iCantidad
                    ' A failed location read aborts the whole complement. The partly built cp is
                    ' discarded, and nothing is added to complementoXML.
                    If pfCartaPorte_Ubicaciones(sArchivoIni, i, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        sError = "Error al cargar las Ubicaciones de la Carta de Porte"
                        Return True
                    End If
                    cp.Ubicaciones(i - 1) = pfCartaPorte_Llenar(New CartaPorteUbicacion, sDatos)
                    ' The address is optional: when its reader reports failure, Domicilio is
                    ' simply left Nothing instead of raising an error.
                    If Not pfCartaPorte_Ubicaciones_Domicilio(sArchivoIni, i, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        cp.Ubicaciones(i - 1).Domicilio = pfCartaPorte_Llenar(New CartaPorteUbicacionDomicilio, sDatos)
                    End If
                Next
            End If

            'Mercancias
            If pfCartaPorte_MarcanciasTotales(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, iVersion) Then
                sError = "Error al cargar los Totales de Mercancías de la Carta de Porte"
                Return True
            End If
            cp.Mercancias = pfCartaPorte_Llenar(New CartaPorte3.CartaPorteMercancias, sDatos)
            ' Math.Max forces at least one goods item. A count of 0 still gives a one-slot array,
            ' and the reader is called with K = 1.
            iCantidad = Math.Max(1, CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Mercancias"))
            cp.Mercancias.Mercancia = New CartaPorte3.CartaPorteMercanciasMercancia(iCantidad - 1) {}
            For K As Integer = 1 To iCantidad
                If pfCartaPorte_Mercancias(sArchivoIni, K, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, iVersion) Then
                    sError = String.Format("Error al cargar las Mercancías ({0}) de la Carta de Porte", K)
                    Return True
                End If
                Dim oMercancia = pfCartaPorte_Llenar(New CartaPorte3.CartaPorteMercanciasMercancia, sDatos)
                cp.Mercancias.Mercancia(K - 1) = oMercancia
                ' Three-digit index used to build the child group keys. For example, K = 7 gives
                ' "007", so the keys are "Pedimentos_007", "GuiasIdentificacion_007" and so on.
                Dim sMercancia As String = Format(K, "000")

                Dim lstDocumentos As New List(Of CartaPorteMercanciasMercanciaDocumentacionAduanera)
                ' The For bound is read once. A count of 0 skips the loop, and
                ' DocumentacionAduanera then stays Nothing.
                For Q As Integer = 1 To CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Pedimentos_" & sMercancia)
                    If pfCartaPorte_Mercancias_Pedimentos(sArchivoIni, K, Q, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, iVersion) Then
                        sError = String.Format("Error al cargar las Mercancías Pedimentos ({0}-{1}) de la Carta de Porte", K, Q)
                        Return True
                    End If
                    Dim oDocumento = pfCartaPorte_Llenar(New CartaPorteMercanciasMercanciaDocumentacionAduanera, sDatos)
                    ' When the data has no NumPedimento key, the number is taken from the
                    ' "Pedimento" key instead.
                    If oDocumento.NumPedimento Is Nothing Then oDocumento.NumPedimento = CVTextoCfdiDiccionario(sDatos, "Pedimento")
                    If oDocumento.TipoDocumento Is Nothing Then oDocumento.TipoDocumento = "01"
                    lstDocumentos.Add(oDocumento)
                Next
                ' Each child array is assigned only when at least one entry was loaded, so an item
                ' with none keeps the property as Nothing, not an empty array.
                If lstDocumentos.Count > 0 Then oMercancia.DocumentacionAduanera = lstDocumentos.ToArray

                Dim lstGuias As New List(Of CartaPorteMercanciasMercanciaGuiasIdentificacion)
                For Q As Integer = 1 To CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "GuiasIdentificacion_" & sMercancia)
                    If pfCartaPorte_Mercancias_GuiasIdentificacion(sArchivoIni, K, Q, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        sError = String.Format("Error al cargar las Mercancías Guias de Identificación ({0}-{1}) de la Carta de Porte", K, Q)
                        Return True
                    End If
                    lstGuias.Add(pfCartaPorte_Llenar(New CartaPorteMercanciasMercanciaGuiasIdentificacion, sDatos))
                Next
                If lstGuias.Count > 0 Then oMercancia.GuiasIdentificacion = lstGuias.ToArray

                Dim lstCantidad As New List(Of CartaPorteMercanciasMercanciaCantidadTransporta)
                For Q As Integer = 1 To CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "CantTrans_" & sMercancia)
                    If pfCartaPorte_Mercancias_CantTrans(sArchivoIni, K, Q, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        sError = String.Format("Error al cargar las Mercancías Cantidad Transporte ({0}-{1}) de la Carta de Porte", K, Q)
                        Return True
                    End If
                    lstCantidad.Add(pfCartaPorte_Llenar(New CartaPorteMercanciasMercanciaCantidadTransporta, sDatos))
                Next
                If lstCantidad.Count > 0 Then oMercancia.CantidadTransporta = lstCantidad.ToArray

                ' However large the count is, only the first DetalleMercancia entry (index 1) is
                ' read, because the node holds a single detail.
                Dim iDetalle As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "DetalleMercancia_" & sMercancia)
                If iDetalle > 0 Then
                    If pfCartaPorte_Mercancias_DetalleMercancia(sArchivoIni, K, 1, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        sError = String.Format("Error al cargar las Mercancías Detalle Mercancías ({0}-1) de la Carta de Porte", K)
                        Return True
                    End If
                    oMercancia.DetalleMercancia = pfCartaPorte_Llenar(New CartaPorteMercanciasMercanciaDetalleMercancia, sDatos)
                End If
            Next

            'Autotransporte
            If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "AutotransporteFederal", "0") = "Si" Then
                If pfCartaPorte_AutotransporteFederal(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                    sError = "Error al cargar Autotransporte Federal de la Carta de Porte"
                    Return True
                End If
                Dim oAuto = pfCartaPorte_Llenar(New CartaPorte3.CartaPorteMercanciasAutotransporte, sDatos)
                ' The vehicle identification and the insurance are optional: a reader failure
                ' leaves them Nothing and does not stop the build.
                If Not pfCartaPorte_AutotransporteFederal_IdentificacionVehicular(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, iVersion) Then
                    oAuto.IdentificacionVehicular = pfCartaPorte_Llenar(New CartaPorte3.CartaPorteMercanciasAutotransporteIdentificacionVehicular, sDatos)
                End If
                If Not pfCartaPorte_AutotransporteFederal_Seguros(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                    oAuto.Seguros = pfCartaPorte_Llenar(New CartaPorteMercanciasAutotransporteSeguros, sDatos)
                End If
                iCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "Remolque")
                If iCantidad > 0 Then
                    oAuto.Remolques = New CartaPorteMercanciasAutotransporteRemolque(iCantidad - 1) {}
                    For T As Integer = 1 To iCantidad
                        If pfCartaPorte_AutotransporteFederal_Remolque(sArchivoIni, T, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                            sError = "Error al cargar Autotransporte Federal Remolque de la Carta de Porte"
                            Return True
                        End If
                        oAuto.Remolques(T - 1) = pfCartaPorte_Llenar(New CartaPorteMercanciasAutotransporteRemolque, sDatos)
                    Next
                End If
                ' oAuto is attached only after all of its remolques load. Any failure returns
                ' earlier, so it is never attached.
                cp.Mercancias.Autotransporte = oAuto
            End If

            'Transporte Marítimo
            If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "TransporteMaritimo", "0") = "Si" Then
                If pfCartaPorte_TransporteMaritimo(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, iVersion) Then
                    sError = "Error al cargar Transporte Marítimo de la Carta de Porte"
                    Return True
                End If
                Dim oMaritimo = pfCartaPorte_Llenar(New CartaPorteMercanciasTransporteMaritimo, sDatos)
                iCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "Contenedor")
                If iCantidad > 0 Then
                    oMaritimo.Contenedor = New CartaPorteMercanciasTransporteMaritimoContenedor(iCantidad - 1) {}
                    For T As Integer = 1 To iCantidad
                        If pfCartaPorte_TransporteMaritimo_Contenedor(sArchivoIni, T, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False, iVersion) Then
                            sError = "Error al cargar Transporte Marítimo Contenedor de la Carta de Porte"
                            Return True
                        End If
                        oMaritimo.Contenedor(T - 1) = pfCartaPorte_Llenar(New CartaPorteMercanciasTransporteMaritimoContenedor, sDatos)
                    Next
                End If
                cp.Mercancias.TransporteMaritimo = oMaritimo
            End If

            'Transporte Aéreo
            If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteAereo", "TransporteAereo", "0") = "Si" Then
                If pfCartaPorte_TransporteAereo(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                    sError = "Error al cargar Transporte Aereo de la Carta de Porte"
                    Return True
                End If
                cp.Mercancias.TransporteAereo = pfCartaPorte_Llenar(New CartaPorteMercanciasTransporteAereo, sDatos)
            End If

            'Transporte Ferroviario
            If pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "TransporteFerroviario", "0") = "Si" Then
                If pfCartaPorte_TransporteFerroviario(sArchivoIni, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                    sError = "Error al cargar Transporte Ferroviario de la Carta de Porte"
                    Return True
                End If
                Dim oFerroviario = pfCartaPorte_Llenar(New CartaPorteMercanciasTransporteFerroviario, sDatos)
                iCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "DerechosDePaso")
                If iCantidad > 0 Then
                    oFerroviario.DerechosDePaso = New CartaPorteMercanciasTransporteFerroviarioDerechosDePaso(iCantidad - 1) {}
                    For T As Integer = 1 To iCantidad
                        If pfCartaPorte_TransporteFerroviario_DerechosDePaso(sArchivoIni, T, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                            sError = "Error al cargar Transporte Ferroviario Derechos de Paso de la Carta de Porte"
                            Return True
                        End If
                        oFerroviario.DerechosDePaso(T - 1) = pfCartaPorte_Llenar(New CartaPorteMercanciasTransporteFerroviarioDerechosDePaso, sDatos)
                    Next
                End If
                iCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Carro")
                If iCantidad > 0 Then
                    oFerroviario.Carro = New CartaPorteMercanciasTransporteFerroviarioCarro(iCantidad - 1) {}
                    For T As Integer = 1 To iCantidad
                        If pfCartaPorte_TransporteFerroviario_Carro(sArchivoIni, T, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                            sError = "Error al cargar Transporte Ferroviario Carro de la Carta de Porte"
                            Return True
                        End If
                        Dim oCarro = pfCartaPorte_Llenar(New CartaPorteMercanciasTransporteFerroviarioCarro, sDatos)
                        Dim lstContenedor As New List(Of CartaPorteMercanciasTransporteFerroviarioCarroContenedor)
                        ' Containers are grouped per railcar. For example, railcar T = 2 reads the
                        ' count under "Contenedor_002".
                        For L As Integer = 1 To CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Contenedor_" & Format(T, "000"))
                            If pfCartaPorte_TransporteFerroviario_Carro_Contenedor(sArchivoIni, T, L, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                                sError = "Error al cargar Transporte Ferroviario Contenedor de la Carta de Porte"
                                Return True
                            End If
                            lstContenedor.Add(pfCartaPorte_Llenar(New CartaPorteMercanciasTransporteFerroviarioCarroContenedor, sDatos))
                        Next
                        If lstContenedor.Count > 0 Then oCarro.Contenedor = lstContenedor.ToArray
                        oFerroviario.Carro(T - 1) = oCarro
                    Next
                End If
                cp.Mercancias.TransporteFerroviario = oFerroviario
            End If

            'FiguraTransporte
            iCantidad = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "FiguraTransporte")
            If iCantidad > 0 Then
                cp.FiguraTransporte = New CartaPorteTiposFigura(iCantidad - 1) {}
                For i As Integer = 1 To iCantidad
                    Dim oFigura As New CartaPorteTiposFigura
                    If pfCartaPorte_FiguraTransporte(sArchivoIni, i, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                        sError = String.Format("Error al cargar la Figura de Transporte ({0}) de la Carta de Porte", i)
                        Return True
                    End If
                    ' The return value is ignored because the fields are set on the oFigura
                    ' instance itself. This works only while CartaPorteTiposFigura is a class.
                    pfCartaPorte_Llenar(oFigura, sDatos)
                    Dim lstPartes As New List(Of CartaPorteTiposFiguraPartesTransporte)
                    For j As Integer = 1 To CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "PartesTransporte_" & Format(i, "000"))
                        ' Unlike the other child loops, a failed part read is skipped silently and
                        ' the remaining parts are still loaded.
                        If Not pfCartaPorte_FiguraTransporte_ParteTransporte(sArchivoIni, i, j, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                            lstPartes.Add(pfCartaPorte_Llenar(New CartaPorteTiposFiguraPartesTransporte, sDatos))
                        End If
                    Next
                    If lstPartes.Count > 0 Then oFigura.PartesTransporte = lstPartes.ToArray
                    ' The address is read only when its Domicilio_NNN group has a count. Once it
                    ' is requested, a read failure is an error.
                    If CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "Domicilio_" & Format(i, "000")) > 0 Then
                        If pfCartaPorte_FiguraTransporte_Domicilio(sArchivoIni, i, sKeyUbicacion, sKeyFiguraTransporte, sDatos, False) Then
                            sError = "Error al cargar Figuras Transporte Domicilio de la Carta de Porte"
                            Return True
                        End If
                        oFigura.Domicilio = pfCartaPorte_Llenar(New CartaPorteTiposFiguraDomicilio, sDatos)
                    End If
                    cp.FiguraTransporte(i - 1) = oFigura
                Next
            End If

            ' All three outputs change only here, after every mandatory part has loaded. On any
            ' earlier failure, complementoXML, the flags and schemaCFDI stay as the caller passed
            ' them. Or keeps the complement flags that were already set.
            complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.CartaPorte
            complementoXML.Add(ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.CartaPorte, cp, schemaActual))
            schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)
            ' False means success, matching the True-on-error convention of the readers.
            Return False
        End Function

        ''' <summary>
        ''' Pasa a los atributos del nodo (campos String del mismo nombre) los datos que cargó el
        ''' lector, con su bandera xxxSpecified cuando el nodo la tiene.
        ''' </summary>
        Private Function pfCartaPorte_Llenar(Of T)(ByVal oNodo As T, ByVal sDatos As Dictionary(Of String, String)) As T
            ' Walks the public fields of the type T and handles only String fields. Decimal, enum,
            ' array and nested node fields are left as they were.
            Dim bExiste As Boolean
            For Each oCampo In GetType(T).GetFields()
                ' T comes from the declared type of the argument, so fields that exist only on a
                ' subclass are not visited. Pass each node as its own type.
                If oCampo.FieldType Is GetType(String) Then
                    Dim sValor As String = CVTextoCfdiDiccionario(sDatos, oCampo.Name, bExiste)
                    ' A key missing from sDatos leaves the field untouched, so a new node keeps
                    ' Nothing there.
                    If bExiste Then oCampo.SetValue(oNodo, sValor)
                    Dim oEspecificado = GetType(T).GetField(oCampo.Name & "Specified")
                    ' The flag mirrors whether the key was found. For example, "NoInterior" = "5"
                    ' sets NoInterior to "5" and NoInteriorSpecified to True, while a missing key
                    ' sets the flag to False.
                    If oEspecificado IsNot Nothing Then oEspecificado.SetValue(oNodo, bExiste)
                End If
            Next
            ' Returns the same instance, so a call can create, fill and assign a node in one
            ' expression.
            Return oNodo
        End Function
#End Region

    End Module

End Namespace
