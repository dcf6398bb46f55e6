Imports System.Xml

Namespace ACE_CFDI
Partial Module modCFD

    ''' <summary>
    ''' Builds the foreign-trade complement from the "||"-separated Compl_CE setting, with the
    ''' emitter and receiver addresses taken from the [Emisor] and [Receptor] sections. It then
    ''' appends the resulting XML element to complementoXML, sets the ComercioExterior bit in both
    ''' version masks and merges schemaActual into schemaCFDI. All four of these are ByRef, so the
    ''' caller's objects are the ones changed.
    ''' </summary>
    Function pfrCFDI_Complementos_ComercioExterior(ByRef complementoXML As List(Of XmlElement), schemaActual As String, ByRef schemaCFDI As String,
                                          ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos, ByRef complementosCFDI40 As ACE_CFDI40.ACE_CFDIv40.Complementos, ByRef sError As String)

        ' This version is only a starting value: it is replaced by field 1 once that field passes
        ' the check below.
        Dim complemento As ComercioExterior = New ComercioExterior()
        complemento.Version = "1.1"

        Dim sSeccion As String = "Complementos"
        ' The value can span several keys: Compl_CE holds the start, and Compl_CE_1, Compl_CE_2
        ' and so on are appended in order.
        Dim ValorIni As String = pfwIni_Leer(sArchivoIni, sSeccion, "Compl_CE", "")

        ' Numbering of the continuation keys starts at 1, because the unnumbered key was already
        ' read into Linea.
        Dim iNumLinea As Short = 1
        Dim Linea As String = ValorIni
        ' The loop stops at the first empty or missing continuation key, so a gap in the numbering
        ' hides every later key. If Compl_CE itself is empty, no continuation key is read at all.
        Do While Not String.IsNullOrEmpty(ValorIni)
            ValorIni = pfwIni_Leer(sArchivoIni, sSeccion, String.Format("Compl_CE_{0}", iNumLinea.ToString("0")), "")
            If Not String.IsNullOrEmpty(ValorIni) Then Linea = Linea & ValorIni
            iNumLinea += 1S
        Loop
        ' An empty setting is replaced by "0", which splits into a single field.
        If String.IsNullOrEmpty(Linea) Then
            Linea = "0"
        End If

        ' With "||" as the separator and no limit, a value such as "||1.1||A||..." splits into
        ' ("", "1.1", "A", ...). Index 0 is whatever precedes the first separator, which is why
        ' the fields below start at index 1.
        Dim oDatos() As String = Split(Linea, "||", -1, CompareMethod.Text)

        'Comprobar la versión
        If UBound(oDatos) < 1 OrElse oDatos(1) <> "1.1" Then
            ' A version other than 1.1 returns before anything is added to the complement list or
            ' the flags.
            pfrCFDI_Complementos_ComercioExterior = False
            Exit Function
        End If

        complemento.Version = oDatos(1)

        complemento.MotivoTraslado = CVTextoCfdi(oDatos(12))
        ' Each optional attribute takes its Specified flag from CVTextoCfdiEspecificado applied to
        ' the same raw field. This keeps the value and its flag derived from one source.
        complemento.MotivoTrasladoSpecified = CVTextoCfdiEspecificado(oDatos(12))

        ' Any value other than "A", including an empty one, becomes "2".
        complemento.TipoOperacion = If(oDatos(2) = "A", "A", "2")

        complemento.ClaveDePedimento = CVTextoCfdi(oDatos(3))
        complemento.ClaveDePedimentoSpecified = CVTextoCfdiEspecificado(oDatos(3))

        ' The certificate flag is written only for the exact text "1" or "0". Anything else leaves
        ' the attribute unspecified.
        If oDatos(4) = "1" Or oDatos(4) = "0" Then
            complemento.CertificadoOrigen = CInt(oDatos(4))
            complemento.CertificadoOrigenSpecified = True
        Else
            complemento.CertificadoOrigenSpecified = False
        End If

        complemento.NumCertificadoOrigen = CVTextoCfdi(oDatos(5))
        complemento.NumeroExportadorConfiable = CVTextoCfdi(oDatos(6))

        complemento.Incoterm = CVTextoCfdi(oDatos(7))
        complemento.IncotermSpecified = CVTextoCfdiEspecificado(oDatos(7))

        ' CInt and CDec throw on text they cannot convert, so fields 8, 9 and 10 must hold numbers
        ' in the INI.
        complemento.Subdivision = CInt(CVTextoCfdi(oDatos(8)))
        complemento.SubdivisionSpecified = CVTextoCfdiEspecificado(oDatos(8))

        complemento.TipoCambioUSD = CDec(CVTextoCfdi(oDatos(9)))
        complemento.TipoCambioUSDSpecified = CVTextoCfdiEspecificado(oDatos(9))

        complemento.TotalUSD = CDec(CVTextoCfdi(oDatos(10)))
        complemento.TotalUSDSpecified = CVTextoCfdiEspecificado(oDatos(10))

        complemento.Observaciones = CVTextoCfdi(oDatos(11))

        Dim ComercioExteriorEmisor As ComercioExteriorEmisor = New ComercioExteriorEmisor()
        ComercioExteriorEmisor.Curp = CVTextoCfdi(oDatos(13))

        Dim ComercioExteriorEmisorDomicilio As ComercioExteriorEmisorDomicilio = New ComercioExteriorEmisorDomicilio()
        ' The emitter address does not come from the Compl_CE fields; each part is read from its
        ' own key in the [Emisor] section. Only Colonia, Localidad and Municipio get a Specified
        ' flag.
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "calle", "")
        ComercioExteriorEmisorDomicilio.Calle = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "noExterior", "")
        ComercioExteriorEmisorDomicilio.NumeroExterior = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "noInterior", "")
        ComercioExteriorEmisorDomicilio.NumeroInterior = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "colonia", "")
        ComercioExteriorEmisorDomicilio.Colonia = CVTextoCfdi(ValorIni)
        ComercioExteriorEmisorDomicilio.ColoniaSpecified = CVTextoCfdiEspecificado(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "localidad", "")
        ComercioExteriorEmisorDomicilio.Localidad = CVTextoCfdi(ValorIni)
        ComercioExteriorEmisorDomicilio.LocalidadSpecified = CVTextoCfdiEspecificado(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "referencia", "")
        ComercioExteriorEmisorDomicilio.Referencia = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "municipio", "")
        ComercioExteriorEmisorDomicilio.Municipio = CVTextoCfdi(ValorIni)
        ComercioExteriorEmisorDomicilio.MunicipioSpecified = CVTextoCfdiEspecificado(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "estado", "")
        ComercioExteriorEmisorDomicilio.Estado = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "pais", "")
        ComercioExteriorEmisorDomicilio.Pais = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Emisor", "codigoPostal", "")
        ComercioExteriorEmisorDomicilio.CodigoPostal = CVTextoCfdi(ValorIni)

        ComercioExteriorEmisor.Domicilio = ComercioExteriorEmisorDomicilio

        complemento.Emisor = ComercioExteriorEmisor

        ' The owner's tax id and residence are fields 16 and 17, that is, 15 plus 1 and 15 plus 2.
        Dim iPosicion As Integer = 15

        Dim ComercioExteriorPropietario As ComercioExteriorPropietario = New ComercioExteriorPropietario()
        ComercioExteriorPropietario.NumRegIdTrib = CVTextoCfdi(oDatos(iPosicion + 1))
        ComercioExteriorPropietario.ResidenciaFiscal = CVTextoCfdi(oDatos(iPosicion + 2))

        ' The owner is attached only when at least one of its two values is non-empty after
        ' CVTextoCfdi. Otherwise Propietario keeps its default.
        If Not String.IsNullOrEmpty(ComercioExteriorPropietario.NumRegIdTrib) Or Not String.IsNullOrEmpty(ComercioExteriorPropietario.ResidenciaFiscal) Then
            Dim l_Propietario As List(Of ComercioExteriorPropietario) = New List(Of ComercioExteriorPropietario)
            l_Propietario.Add(ComercioExteriorPropietario)
            complemento.Propietario = l_Propietario.ToArray()
        End If


        ' The receiver's tax id is field 15, which is 13 plus 2.
        iPosicion = 13

        Dim ComercioExteriorReceptor As ComercioExteriorReceptor = New ComercioExteriorReceptor()
        ComercioExteriorReceptor.NumRegIdTrib = CVTextoCfdi(oDatos(iPosicion + 2))

        ' Apart from the postal code, the receiver address is read only from the [Receptor]
        ' section.
        Dim ComercioExteriorReceptorDomicilio As ComercioExteriorReceptorDomicilio = New ComercioExteriorReceptorDomicilio()
        ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "calle", "")
        ComercioExteriorReceptorDomicilio.Calle = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "noExterior", "")
        ComercioExteriorReceptorDomicilio.NumeroExterior = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "noInterior", "")
        ComercioExteriorReceptorDomicilio.NumeroInterior = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "colonia", "")
        ComercioExteriorReceptorDomicilio.Colonia = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "localidad", "")
        ComercioExteriorReceptorDomicilio.Localidad = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "referencia", "")
        ComercioExteriorReceptorDomicilio.Referencia = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "municipio", "")
        ComercioExteriorReceptorDomicilio.Municipio = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "estado", "")
        ComercioExteriorReceptorDomicilio.Estado = CVTextoCfdi(ValorIni)
        ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "pais", "")
        ComercioExteriorReceptorDomicilio.Pais = CVTextoCfdi(ValorIni)

        ' Field 34 is taken as is and is tried first. Field 34 is also read again below as the
        ' recipient's postal code, so one value feeds both addresses.
        ComercioExteriorReceptorDomicilio.CodigoPostal = oDatos(34)

        ' The INI key is used only when field 34 is empty.
        If String.IsNullOrEmpty(ComercioExteriorReceptorDomicilio.CodigoPostal) Then
            ValorIni = pfwIni_Leer(sArchivoIni, "Receptor", "codigoPostal", "")
            ComercioExteriorReceptorDomicilio.CodigoPostal = CVTextoCfdi(ValorIni)
        End If

        ComercioExteriorReceptor.Domicilio = ComercioExteriorReceptorDomicilio

        complemento.Receptor = ComercioExteriorReceptor

        ' Recipient offsets from 20: the name is field 23 and the tax id is field 39.
        iPosicion = 20

        Dim ComercioExteriorDestinatario As ComercioExteriorDestinatario = New ComercioExteriorDestinatario()

        ComercioExteriorDestinatario.Nombre = CVTextoCfdi(oDatos(iPosicion + 3))

        ComercioExteriorDestinatario.NumRegIdTrib = CVTextoCfdi(oDatos(iPosicion + 19))

        Dim ComercioExteriorDestinatarioDomicilio As ComercioExteriorDestinatarioDomicilio = New ComercioExteriorDestinatarioDomicilio()

        ' The recipient address occupies fields 27 to 35 plus field 38 for Referencia. Fields 36
        ' and 37 are not read here.
        iPosicion = 26
        ComercioExteriorDestinatarioDomicilio.Calle = CVTextoCfdi(oDatos(iPosicion + 1))
        ComercioExteriorDestinatarioDomicilio.NumeroExterior = CVTextoCfdi(oDatos(iPosicion + 2))
        ComercioExteriorDestinatarioDomicilio.NumeroInterior = CVTextoCfdi(oDatos(iPosicion + 3))
        ComercioExteriorDestinatarioDomicilio.Colonia = CVTextoCfdi(oDatos(iPosicion + 4))
        ComercioExteriorDestinatarioDomicilio.Municipio = CVTextoCfdi(oDatos(iPosicion + 5))
        ComercioExteriorDestinatarioDomicilio.Localidad = CVTextoCfdi(oDatos(iPosicion + 6))
        ComercioExteriorDestinatarioDomicilio.Estado = CVTextoCfdi(oDatos(iPosicion + 7))
        ComercioExteriorDestinatarioDomicilio.CodigoPostal = CVTextoCfdi(oDatos(iPosicion + 8))
        ComercioExteriorDestinatarioDomicilio.Pais = CVTextoCfdi(oDatos(iPosicion + 9))
        ComercioExteriorDestinatarioDomicilio.Referencia = CVTextoCfdi(oDatos(iPosicion + 12))

        ' Domicilio is an array, so the single parsed address is wrapped in a one-element list
        ' first.
        Dim listaDomiciliosDestinatario As List(Of ComercioExteriorDestinatarioDomicilio) = New List(Of ComercioExteriorDestinatarioDomicilio)
        listaDomiciliosDestinatario.Add(ComercioExteriorDestinatarioDomicilio)
        ComercioExteriorDestinatario.Domicilio = listaDomiciliosDestinatario.ToArray()

        Dim listaDestinatarios As List(Of ComercioExteriorDestinatario) = New List(Of ComercioExteriorDestinatario)
        ' The recipient is attached only when it has a name, a tax id or a street, as the owner above.
        If Not String.IsNullOrEmpty(ComercioExteriorDestinatario.Nombre) Or Not String.IsNullOrEmpty(ComercioExteriorDestinatario.NumRegIdTrib) Or Not String.IsNullOrEmpty(ComercioExteriorDestinatarioDomicilio.Calle) Then
            listaDestinatarios.Add(ComercioExteriorDestinatario)
        End If
        complemento.Destinatario = listaDestinatarios.ToArray()

        'Mercancias
        If oDatos.Length > 40 Then
            Dim listaMercancias As New List(Of ComercioExteriorMercancia)

            iPosicion = 41

            Dim ComercioExteriorMercancia As ComercioExteriorMercancia = Nothing
            ' Every index from 41 on is tested against the markers, so a record is recognised
            ' wherever a "DM_PR" or "DE_PR" field appears, not at fixed steps. Its data is read at
            ' fixed offsets after the marker.
            For iPos As Int32 = iPosicion To oDatos.Length - 1
                'Mercancia
                If oDatos(iPos) = "DM_PR" Then
                    If Not ComercioExteriorMercancia Is Nothing Then listaMercancias.Add(ComercioExteriorMercancia)
                    ComercioExteriorMercancia = New ComercioExteriorMercancia()

                    ComercioExteriorMercancia.NoIdentificacion = CVTextoCfdi(oDatos(iPos + 5))
                    ComercioExteriorMercancia.FraccionArancelaria = CVTextoCfdi(oDatos(iPos + 6))
                    ComercioExteriorMercancia.FraccionArancelariaSpecified = CVTextoCfdiEspecificado(oDatos(iPos + 6))
                    ComercioExteriorMercancia.CantidadAduana = CDec(CVTextoCfdi(oDatos(iPos + 7)))
                    ComercioExteriorMercancia.CantidadAduanaSpecified = CVTextoCfdiEspecificado(oDatos(iPos + 7))
                    ' Only the first two characters are kept, after trimming, so "01 KG" gives
                    ' "01". The Specified flag, however, is computed from the full untrimmed
                    ' field.
                    ComercioExteriorMercancia.UnidadAduana = CVTextoCfdi(Trim(Mid(oDatos(iPos + 8), 1, 2)))
                    ComercioExteriorMercancia.UnidadAduanaSpecified = CVTextoCfdiEspecificado(oDatos(iPos + 8))
                    ComercioExteriorMercancia.ValorUnitarioAduana = CDec(CVTextoCfdi(oDatos(iPos + 9)))
                    ComercioExteriorMercancia.ValorUnitarioAduanaSpecified = CVTextoCfdiEspecificado(oDatos(iPos + 9))
                    ComercioExteriorMercancia.ValorDolares = CDec(CVTextoCfdi(oDatos(iPos + 10)))
                ElseIf oDatos(iPos) = "DE_PR" Then
                    Dim ComercioExteriorMercanciaDescripcionesEspecificas As ComercioExteriorMercanciaDescripcionesEspecificas = New ComercioExteriorMercanciaDescripcionesEspecificas()

                    ComercioExteriorMercanciaDescripcionesEspecificas.Marca = CVTextoCfdi(oDatos(iPos + 5))
                    ComercioExteriorMercanciaDescripcionesEspecificas.Modelo = CVTextoCfdi(oDatos(iPos + 6))
                    ComercioExteriorMercanciaDescripcionesEspecificas.SubModelo = CVTextoCfdi(oDatos(iPos + 7))
                    ComercioExteriorMercanciaDescripcionesEspecificas.NumeroSerie = CVTextoCfdi(oDatos(iPos + 8))

                    Dim listaDescripcionesEspecificas As List(Of ComercioExteriorMercanciaDescripcionesEspecificas) = New List(Of ComercioExteriorMercanciaDescripcionesEspecificas)
                    listaDescripcionesEspecificas.Add(ComercioExteriorMercanciaDescripcionesEspecificas)
                    ComercioExteriorMercancia.DescripcionesEspecificas = listaDescripcionesEspecificas.ToArray()
                End If
            Next

            ' A good is added to the list only when the next "DM_PR" is seen, so the last one is
            ' added here after the loop.
            If Not ComercioExteriorMercancia Is Nothing Then listaMercancias.Add(ComercioExteriorMercancia)
            complemento.Mercancias = listaMercancias.ToArray()

        End If

        'Comercio exterior
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.ComercioExterior
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.ComercioExterior

        ' The element is built by the 3.3 library for both versions, using schemaActual.
        ' CVTextoSchema then combines the current schema text with this complement's schema.
        Dim xmlComplemento As XmlElement = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.ComercioExterior, complemento, schemaActual)
        complementoXML.Add(xmlComplemento)
        schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

        oDatos = Nothing

        pfrCFDI_Complementos_ComercioExterior = False

    End Function

    ''' <summary>
    ''' Builds the partial-construction complement from the single Compl_COC setting, with no
    ''' continuation keys. It appends its XML, sets the ParcialesConstruccion bit in both masks and
    ''' merges its schema, in the same way as the foreign-trade method.
    ''' </summary>
    Function pfrCFDI_Complementos_ParcialesCostrucción(ByRef complementoXML As List(Of XmlElement), schemaActual As String, ByRef schemaCFDI As String,
                                          ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos, ByRef complementosCFDI40 As ACE_CFDI40.ACE_CFDIv40.Complementos, ByRef sError As String)

        Dim sSeccion As String = "Complementos"

        ' The value is split on "||" as in the foreign-trade parser, so index 0 is the text before
        ' the first separator and the data starts at index 1.
        Dim oDatos() As String = Split(pfwIni_Leer(sArchivoIni, sSeccion, "Compl_COC", ""), "||", -1, CompareMethod.Text)

        Dim parcialesconstruccion As New parcialesconstruccion()
        ' Version and NumPerLicoAut are copied raw, without CVTextoCfdi.
        parcialesconstruccion.Version = oDatos(1)
        parcialesconstruccion.NumPerLicoAut = oDatos(2)

        ' The property address occupies fields 3 to 11. Only NoInterior (field 5) and Referencia
        ' (field 8) get Specified flags.
        Dim inmuebleConstruccion As New ParcialesConstruccionInmueble()
        inmuebleConstruccion.Calle = CVTextoCfdi(oDatos(3))
        inmuebleConstruccion.NoExterior = CVTextoCfdi(oDatos(4))
        inmuebleConstruccion.NoInterior = CVTextoCfdi(oDatos(5))
        inmuebleConstruccion.NoInteriorSpecified = CVTextoCfdiEspecificado(oDatos(5))

        inmuebleConstruccion.Colonia = CVTextoCfdi(oDatos(6))
        inmuebleConstruccion.Localidad = CVTextoCfdi(oDatos(7))

        inmuebleConstruccion.Referencia = CVTextoCfdi(oDatos(8))
        inmuebleConstruccion.ReferenciaSpecified = CVTextoCfdiEspecificado(oDatos(8))

        inmuebleConstruccion.Municipio = CVTextoCfdi(oDatos(9))
        inmuebleConstruccion.Estado = CVTextoCfdi(oDatos(10))
        inmuebleConstruccion.CodigoPostal = CVTextoCfdi(oDatos(11))
        parcialesconstruccion.Inmueble = inmuebleConstruccion

        ' The bit is added to both masks, and the element is built by the 3.3 library, as for the
        ' other complements.
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.ParcialesConstruccion
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.ParcialesConstruccion
        Dim xmlComplemento As XmlElement = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.ParcialesConstruccion, parcialesconstruccion, schemaActual)
        complementoXML.Add(xmlComplemento)

        schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

        oDatos = Nothing

        Return False

    End Function

    ''' <summary>
    ''' Builds the tax-legends complement with exactly one legend from the Compl_LeyFiscal setting.
    ''' It appends its XML, sets the LeyendasFiscales bit in both masks and merges its schema.
    ''' </summary>
    Function pfrCFDI_Complementos_LeyendasFiscales(ByRef complementoXML As List(Of XmlElement), schemaActual As String, ByRef schemaCFDI As String,
                                          ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos, ByRef complementosCFDI40 As ACE_CFDI40.ACE_CFDIv40.Complementos, ByRef sError As String)

        Dim sSeccion As String = "Complementos"

        ' Split on "||" like the other two settings, the form whose "Compl_LeyFiscal||1.0" start
        ' turns the complement on. For example, "Compl_LeyFiscal||1.0||x||disp||norma||texto" gives
        ' version "1.0" at index 1, skips index 2, and fills the legend from indexes 3 to 5.
        Dim oDatos() As String = Split(pfwIni_Leer(sArchivoIni, sSeccion, "Compl_LeyFiscal", ""), "||", -1, CompareMethod.Text)

        Dim Complemento As LeyendasFiscales = New LeyendasFiscales()

        Complemento.version = oDatos(1)

        Dim leyenda As LeyendasFiscalesLeyenda = New LeyendasFiscalesLeyenda()
        ' The legend fields are copied raw, without CVTextoCfdi, so the setting's text reaches the
        ' XML as written.
        leyenda.disposicionFiscal = oDatos(3)
        leyenda.norma = oDatos(4)
        leyenda.textoLeyenda = oDatos(5)

        ' Leyenda is an array, and only this one legend is put into it.
        Dim listaLeyendas As List(Of LeyendasFiscalesLeyenda) = New List(Of LeyendasFiscalesLeyenda)
        listaLeyendas.Add(leyenda)
        Complemento.Leyenda = listaLeyendas.ToArray()

        'complementos
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.LeyendasFiscales
        ' The bit is set in both version masks, and the element is built by the 3.3 library, as in
        ' the other two methods.
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.LeyendasFiscales

        Dim xmlComplemento As XmlElement = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.LeyendasFiscales, Complemento, schemaActual)
        complementoXML.Add(xmlComplemento)

        ' As in the other methods, the combined schema text is written back through the ByRef
        ' schemaCFDI.
        schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

        oDatos = Nothing

        Return False

    End Function

End Module
End Namespace
