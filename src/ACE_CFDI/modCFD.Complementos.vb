Imports System.Web
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports Chilkat

Namespace ACE_CFDI
Partial Module modCFD

#Region "Complementos"
#Region "Concentradores"

    ''' <summary>
    ''' Builds the notarial complement from four INI entries under section Notarios, read in this
    ''' order: Inmueble, Notario, Enajenante and Aquiriente. Returns False once the element is
    ''' added; sError is never written here.
    ''' </summary>
    Public Function pfrCFDI_Complementos_NotariosPublicos(ByRef complementoXML As List(Of XmlElement), ByVal schemaActual As String _
                                                               , ByRef schemaCFDI As String _
                                                               , ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos _
                                                               , ByRef complementosCFDI40 As ACE_CFDI40.ACE_CFDIv40.Complementos _
                                                               , ByRef sError As String) As Object

        '###################################################
        'SECCION - NOTARIOS PÚBLICOS
        '###################################################
        ' iCampo is the running index into the current split line while the seller and buyer
        ' records are read.
        Dim iCampo As Integer
        Dim sSeccion As String

        Dim complemento As New NotariosPublicos
        complemento.Version = "1.0"

        ' DescInmuebles is an array built from this list, and only one property is ever added to
        ' it here.
        Dim listaDescInmuebles As New List(Of NotariosPublicosDescInmueble)
        Dim descInmueble As New NotariosPublicosDescInmueble

        Dim buff As String
        Dim aux() As String

        Dim sClave As String
        Dim datosNotario As New NotariosPublicosDatosNotario

        Dim datosOperacion As New NotariosPublicosDatosOperacion

        Dim datosEnajenante As New NotariosPublicosDatosEnajenante

        Dim enajenantesCopSC As New NotariosPublicosDatosEnajenanteDatosEnajenantesCopSC
        Dim listaEnajenantesCopSC As New List(Of NotariosPublicosDatosEnajenanteDatosEnajenantesCopSCDatosEnajenanteCopSC)
        Dim unEnajenante As New NotariosPublicosDatosEnajenanteDatosUnEnajenante

        Dim datosAdquiriente As NotariosPublicosDatosAdquiriente
        Dim adquirientesCopSC As New NotariosPublicosDatosAdquirienteDatosAdquirientesCopSC
        Dim listaAdquirientesCopSC As New List(Of NotariosPublicosDatosAdquirienteDatosAdquirientesCopSCDatosAdquirienteCopSC)
        Dim unAdquiriente As New NotariosPublicosDatosAdquirienteDatosUnAdquiriente


        sSeccion = "Notarios"
        sClave = "Inmueble"
        ' The Inmueble entry holds property and operation data in one line. Positions 0–10
        ' describe the property and 11–15 the operation, so at least sixteen fields are required
        ' or indexing fails.
        buff = pfwIni_Leer(sArchivoIni, sSeccion, sClave, "")

        aux = Split(buff, "|", -1, CompareMethod.Text)

        descInmueble.TipoInmueble = aux(0)
        descInmueble.Calle = aux(1)
        descInmueble.NoExterior = aux(2)
        descInmueble.NoInterior = aux(3)
        ' NoInterior is stored raw, while its Specified flag comes from CVTextoCfdiEspecificado on
        ' the same text. Referencia also passes through CVTextoCfdi.
        descInmueble.NoInteriorSpecified = CVTextoCfdiEspecificado(aux(3))

        descInmueble.Colonia = aux(4)
        descInmueble.Localidad = aux(5)
        descInmueble.Referencia = CVTextoCfdi(aux(6))
        descInmueble.ReferenciaSpecified = CVTextoCfdiEspecificado(aux(6))
        descInmueble.Municipio = aux(7)
        ' Estado is converted with CInt, so a non-numeric state field throws here.
        descInmueble.Estado = CInt(aux(8))
        descInmueble.Pais = aux(9)
        descInmueble.CodigoPostal = aux(10)

        listaDescInmuebles.Add(descInmueble)
        complemento.DescInmuebles = listaDescInmuebles.ToArray

        datosOperacion.NumInstrumentoNotarial = CInt(aux(11))
        ' CDate parses with the current culture's date rules, so the INI date must match the
        ' machine's format.
        datosOperacion.FechaInstNotarial = CDate(aux(12))
        datosOperacion.MontoOperacion = CDec(aux(13))
        datosOperacion.Subtotal = CDec(aux(14))
        datosOperacion.IVA = CDec(aux(15))
        complemento.DatosOperacion = datosOperacion

        sClave = "Notario"

        ' Notario is read with pfwIni_LeerGrupo. Its fields are CURP, notary number, federal
        ' entity and adscripción, and the middle two must be numeric.
        buff = pfwIni_LeerGrupo(sArchivoIni, sSeccion, sClave, "")
        aux = Split(buff, "|", -1, CompareMethod.Text)

        datosNotario.CURP = aux(0)
        datosNotario.NumNotaria = CInt(aux(1))
        datosNotario.EntidadFederativa = CInt(aux(2))
        datosNotario.Adscripcion = aux(3)
        complemento.DatosNotario = datosNotario

        ' Starts at 1 because field 0 of the seller line is the co-ownership flag.
        iCampo = 1
        'Datos Enajenante
        sClave = "Enajenante"

        buff = pfwIni_LeerGrupo(sArchivoIni, sSeccion, sClave, "")
        aux = Split(buff, "|", -1, CompareMethod.Text)

        ' Any value other than exactly "Si" selects the single-seller form.
        datosEnajenante.CoproSocConyugalE = If(aux(0) = "Si",
                                          NotariosPublicosDatosEnajenanteCoproSocConyugalE.si,
                                          NotariosPublicosDatosEnajenanteCoproSocConyugalE.no)

        If aux(0) = "Si" Then

            ' Each co-owner takes six consecutive fields. For example, "Si" followed by two groups
            ' of six gives UBound 12; iCampo goes 1, 7, 13 and the loop stops after two owners. A
            ' trailing group shorter than six fields makes aux(iCampo + k) run past the end.
            Do While iCampo <= UBound(aux)
                Dim enajenanteCopSC As New NotariosPublicosDatosEnajenanteDatosEnajenantesCopSCDatosEnajenanteCopSC

                enajenanteCopSC.Nombre = aux(iCampo)
                enajenanteCopSC.ApellidoPaterno = aux(iCampo + 1)
                enajenanteCopSC.ApellidoPaternoSpecified = CVTextoCfdiEspecificado(aux(iCampo + 1))

                enajenanteCopSC.ApellidoMaterno = aux(iCampo + 2)
                enajenanteCopSC.ApellidoMaternoSpecified = CVTextoCfdiEspecificado(aux(iCampo + 2))

                enajenanteCopSC.RFC = aux(iCampo + 3)

                enajenanteCopSC.CURP = aux(iCampo + 4)
                enajenanteCopSC.CURPSpecified = CVTextoCfdiEspecificado(aux(iCampo + 4))

                enajenanteCopSC.Porcentaje = CDec(aux(iCampo + 5))
                listaEnajenantesCopSC.Add(enajenanteCopSC)
                iCampo = iCampo + 6
            Loop

            enajenantesCopSC.DatosEnajenanteCopSC = listaEnajenantesCopSC.ToArray
            datosEnajenante.Item = enajenantesCopSC
        Else

            ' A single seller uses only the five fields after the flag, and no Porcentaje is read
            ' for this form.
            iCampo = 1

            unEnajenante.Nombre = aux(iCampo)
            unEnajenante.ApellidoPaterno = aux(iCampo + 1)
            unEnajenante.ApellidoPaternoSpecified = CVTextoCfdiEspecificado(aux(iCampo + 1))
            unEnajenante.ApellidoMaterno = aux(iCampo + 2)
            unEnajenante.ApellidoMaternoSpecified = CVTextoCfdiEspecificado(aux(iCampo + 2))
            unEnajenante.RFC = aux(iCampo + 3)
            unEnajenante.CURP = aux(iCampo + 4)
            unEnajenante.CURPSpecified = CVTextoCfdiEspecificado(aux(iCampo + 4))

            datosEnajenante.Item = unEnajenante
        End If
        complemento.DatosEnajenante = datosEnajenante


        'Datos Adquiriente
        sClave = "Aquiriente"

        ' The buyer line uses the seller layout: the flag in field 0, then groups of six for
        ' co-owners or five fields for a single buyer. The key is spelled Aquiriente, so the INI
        ' entry must use that spelling.
        buff = pfwIni_LeerGrupo(sArchivoIni, sSeccion, sClave, "")
        aux = Split(buff, "|", -1, CompareMethod.Text)

        datosAdquiriente = New NotariosPublicosDatosAdquiriente()
        datosAdquiriente.CoproSocConyugalE = If(aux(0) = "Si",
                                          NotariosPublicosDatosEnajenanteCoproSocConyugalE.si,
                                          NotariosPublicosDatosEnajenanteCoproSocConyugalE.no)
        If aux(0) = "Si" Then
            ' Reset to 1 because iCampo still holds the position the seller loop reached.
            iCampo = 1
            Do While iCampo <= UBound(aux)
                Dim adquirienteCopSC As New NotariosPublicosDatosAdquirienteDatosAdquirientesCopSCDatosAdquirienteCopSC

                adquirienteCopSC.Nombre = aux(iCampo)

                adquirienteCopSC.ApellidoPaterno = aux(iCampo + 1)
                adquirienteCopSC.ApellidoPaternoSpecified = CVTextoCfdiEspecificado(aux(iCampo + 1))

                adquirienteCopSC.ApellidoMaterno = aux(iCampo + 2)
                adquirienteCopSC.ApellidoMaternoSpecified = CVTextoCfdiEspecificado(aux(iCampo + 2))

                adquirienteCopSC.RFC = aux(iCampo + 3)

                adquirienteCopSC.CURP = aux(iCampo + 4)
                adquirienteCopSC.CURPSpecified = CVTextoCfdiEspecificado(aux(iCampo + 4))

                adquirienteCopSC.Porcentaje = CDec(aux(iCampo + 5))
                listaAdquirientesCopSC.Add(adquirienteCopSC)
                iCampo = iCampo + 6
            Loop

            adquirientesCopSC.DatosAdquirienteCopSC = listaAdquirientesCopSC.ToArray
            datosAdquiriente.Item = adquirientesCopSC

        Else

            iCampo = 1

            unAdquiriente.Nombre = aux(iCampo)
            unAdquiriente.ApellidoPaterno = aux(iCampo + 1)
            unAdquiriente.ApellidoPaternoSpecified = CVTextoCfdiEspecificado(aux(iCampo + 1))
            unAdquiriente.ApellidoMaterno = aux(iCampo + 2)
            unAdquiriente.ApellidoMaternoSpecified = CVTextoCfdiEspecificado(aux(iCampo + 2))
            unAdquiriente.RFC = aux(iCampo + 3)
            unAdquiriente.CURP = aux(iCampo + 4)
            unAdquiriente.CURPSpecified = CVTextoCfdiEspecificado(aux(iCampo + 4))

            datosAdquiriente.Item = unAdquiriente

        End If
        complemento.DatosAdquiriente = datosAdquiriente

        ' The NotariosPublicos flag is ORed into both the 3.3 and 4.0 flag values, leaving any
        ' bits already set untouched.
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.NotariosPublicos
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.NotariosPublicos

        Dim xmlComplemento As XmlElement

        ' The element is always produced through the 3.3 CFDI_CreaComplemento, whatever version
        ' the caller targets.
        xmlComplemento = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.NotariosPublicos, complemento, schemaActual)
        complementoXML.Add(xmlComplemento)
        ' schemaCFDI is rebuilt from its own value and schemaActual, so each added section extends
        ' it.
        schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

        'COMPLEMENTO. Notarios Públicos - Fin

        Return False
    End Function


    ''' <summary>
    ''' Builds the used-vehicle complement for one invoice line from key ComplAA plus the two-digit
    ''' line number under section CONCEPTO; for example, iConcepto 3 reads ComplAA03. Returns True
    ''' when that key is empty and nothing is added, and False after the element is appended.
    ''' </summary>
    Public Function pfrCFDI_Complementos_VehiculoUsado(ByRef complementoXML As List(Of XmlElement), ByVal schemaActual As String _
                                                               , ByRef schemaCFDI As String _
                                                               , ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos _
                                                               , ByRef complementosCFDI40 As ACE_CFDI40.ACE_CFDIv40.Complementos _
                                                               , ByVal iConcepto As Integer _
                                                               , ByRef sError As String) As Object

        Dim iCampo As Integer
        Dim sSeccion As String
        Dim sClave As String
        'VEHICULOS USADOS
        Dim complemento As New VehiculoUsado
        complemento.Version = "1.0"

        Dim infoAduanera As t_InformacionAduanera

        Dim listaInfoAduanera As List(Of t_InformacionAduanera)
        Dim buff As String
        Dim aux() As String

        sSeccion = "CONCEPTO"
        sClave = "ComplAA" & Format(iConcepto, "00")
        buff = pfwIni_Leer(sArchivoIni, sSeccion, sClave, "")
        ' Returning here skips the flag bits, the XML and the schema update entirely.
        If buff = "" Then Return True

        aux = Split(buff, "|", -1, CompareMethod.Text)
        iCampo = 0

        Dim xmlComplemento As XmlElement
        ' Field 0 is a record tag, and only one tag is handled per call because there is no loop.
        ' Tags other than VU leave the amounts and vehicle data unset, and the element is still
        ' created and flagged below.
        Select Case aux(iCampo)
            Case "VU"
                iCampo = iCampo + 1
                ' sError is assigned before the conversions, so it already holds this message if a
                ' CDec below throws.
                sError = "Error al cargar los datos del complemento Vehículos Usados"
                ' The VU layout after the tag is acquisition amount, sale amount, vehicle key,
                ' brand, type, model, engine number, serial number, NIV and value: ten fields at
                ' positions 1–10.
                complemento.montoAdquisicion = CDec(aux(iCampo + 0))
                complemento.montoEnajenacion = CDec(aux(iCampo + 1))
                complemento.claveVehicular = aux(iCampo + 2)
                complemento.marca = aux(iCampo + 3)
                complemento.tipo = aux(iCampo + 4)
                complemento.modelo = aux(iCampo + 5)
                complemento.numeroMotor = aux(iCampo + 6)
                complemento.numeroSerie = aux(iCampo + 7)
                complemento.NIV = aux(iCampo + 8)
                complemento.valor = CDec(aux(iCampo + 9))
                iCampo = iCampo + 10
            Case "VV"
                iCampo = iCampo + 4
            Case "AD"
                iCampo = iCampo + 1

                ' The AD layout after the tag is customs document number, date and customs office
                ' at positions 1–3. The entry is appended to InformacionAduanera by rebuilding the
                ' array through a list.
                infoAduanera = New t_InformacionAduanera()
                listaInfoAduanera = New List(Of t_InformacionAduanera)

                If complemento.InformacionAduanera IsNot Nothing Then listaInfoAduanera = complemento.InformacionAduanera.ToList

                infoAduanera.numero = aux(iCampo + 0)
                infoAduanera.fecha = CDate(aux(iCampo + 1))
                infoAduanera.aduana = aux(iCampo + 2)
                listaInfoAduanera.Add(infoAduanera)

                complemento.InformacionAduanera = listaInfoAduanera.ToArray
                iCampo = iCampo + 3
            Case Else
                iCampo = iCampo + 1
        End Select

        ' The VehiculoUsado flag marks the vehicle section in both flag values.
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.VehiculoUsado
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.VehiculoUsado
        xmlComplemento = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.VehiculoUsado, complemento, schemaActual)
        complementoXML.Add(xmlComplemento)
        schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

        'Vehiculo Usados
        aux = Nothing

        Return False
    End Function


    ''' <summary>
    ''' Builds the electoral-body complement from the single INE entry in section Complementos.
    ''' Returns False after adding the element.
    ''' </summary>
    Public Function pfrCFDI_Complementos_INE(ByRef complementoXML As List(Of XmlElement), ByVal schemaActual As String _
                                                               , ByRef schemaCFDI As String _
                                                               , ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos _
                                                               , ByRef complementosCFDI40 As ACE_CFDI40.ACE_CFDIv40.Complementos _
                                                               , ByRef sError As String) As Object

        '###################################################
        'SECCION - INE
        '###################################################

        Dim aux() As String
        Dim buff As String
        Dim sSeccion As String

        Dim complemento As New INE
        'Entidad
        Dim listaEntidades As List(Of INEEntidad)
        Dim entidad As INEEntidad
        Dim listaContabilidad As List(Of INEEntidadContabilidad)
        Dim contabilidad As INEEntidadContabilidad

        sSeccion = "Complementos"
        buff = pfwIni_Leer(sArchivoIni, sSeccion, "INE", "")
        ' Splits on the two-character "||", so a single pipe stays inside a field. Positions 0–3
        ' hold the version, process type, committee type and accounting id, and entity data starts
        ' at position 4.
        aux = Split(buff, "||", -1, CompareMethod.Text)

        complemento.Version = aux(0)
        ' ORD, PRE and CAM map to the process types; any other code leaves TipoProceso at its
        ' default.
        Select Case aux(1)
            Case "ORD"
                complemento.TipoProceso = INETipoProceso.Ordinario
            Case "PRE"
                complemento.TipoProceso = INETipoProceso.Precampaña
            Case "CAM"
                complemento.TipoProceso = INETipoProceso.Campaña
        End Select

        ' Unrecognized committee codes, including an empty one, mark TipoComite as not specified
        ' so that it is omitted.
        Select Case aux(2)
            Case "EN"
                complemento.TipoComite = INETipoComite.Ejecutivo_Nacional
                complemento.TipoComiteSpecified = True
            Case "EE"
                complemento.TipoComite = INETipoComite.Ejecutivo_Estatal
                complemento.TipoComiteSpecified = True
            Case "DE"
                complemento.TipoComite = INETipoComite.Directivo_Estatal
                complemento.TipoComiteSpecified = True
            Case Else
                complemento.TipoComiteSpecified = False
        End Select

        ' An empty field omits IdContabilidad; otherwise Integer.Parse throws on non-numeric text.
        If String.IsNullOrEmpty(aux(3)) Then
            complemento.IdContabilidadSpecified = False
        Else
            complemento.IdContabilidad = Integer.Parse(aux(3))
            complemento.IdContabilidadSpecified = True
        End If

        listaEntidades = New List(Of INEEntidad)
        'Entidad
        entidad = Nothing
        listaContabilidad = New List(Of INEEntidadContabilidad)

        ' Entity data is read as triples of a tag and two values. For example,
        ' "INE_EDO||AGU||LO||INE_IDCE||123||-" gives a tag at 4 (entity AGU, scope Local) and one
        ' at 7 (account 123). The third slot of an INE_IDCE triple is never read.
        For iINEEntidad As Integer = 4 To aux.Length - 1 Step 3
            ' A new INE_EDO tag adds the entity being built to the list before starting the next
            ' one; the last entity is added after the loop.
            If aux(iINEEntidad) = "INE_EDO" Then
                'Agrega el objeto anterior a la lista
                If entidad IsNot Nothing Then
                    listaEntidades.Add(entidad)
                End If

                entidad = New INEEntidad

                entidad.ClaveEntidad = aux(iINEEntidad + 1)
                entidad.AmbitoSpecified = False
                ' An empty or "-" scope leaves Ambito unspecified; only LO and FE set it.
                If Not String.IsNullOrEmpty(aux(iINEEntidad + 2)) AndAlso aux(iINEEntidad + 2) <> "-" Then
                    Select Case aux(iINEEntidad + 2)
                        Case "LO"
                            entidad.Ambito = INEEntidadAmbito.Local
                            entidad.AmbitoSpecified = True
                        Case "FE"
                            entidad.Ambito = INEEntidadAmbito.Federal
                            entidad.AmbitoSpecified = True
                        Case Else
                            entidad.AmbitoSpecified = False
                    End Select
                End If
            ElseIf aux(iINEEntidad) = "INE_IDCE" Then
                ' An INE_IDCE triple must follow an INE_EDO one, since it appends to
                ' entidad. Empty or "-" ids are skipped.
                If Not String.IsNullOrEmpty(aux(iINEEntidad + 1)) AndAlso aux(iINEEntidad + 1) <> "-" Then
                    If entidad.Contabilidad Is Nothing Then
                        listaContabilidad = New List(Of INEEntidadContabilidad)
                    ElseIf entidad.Contabilidad IsNot Nothing Or entidad.Contabilidad.Length > 0 Then
                        listaContabilidad = entidad.Contabilidad.ToList
                    Else
                        listaContabilidad = New List(Of INEEntidadContabilidad)
                    End If

                    ' Each id is appended by rebuilding Contabilidad from a list, so one entity
                    ' can carry several accounting ids.
                    contabilidad = New INEEntidadContabilidad
                    contabilidad.IdContabilidad = CInt(aux(iINEEntidad + 1))
                    listaContabilidad.Add(contabilidad)
                    entidad.Contabilidad = listaContabilidad.ToArray
                End If
            End If
        Next
        ' Adds the last entity, which no later INE_EDO tag closed. With no INE_EDO tags, Entidad
        ' becomes an empty array.
        If entidad IsNot Nothing Then
            listaEntidades.Add(entidad)
        End If

        complemento.Entidad = listaEntidades.ToArray

        ' The INE flag marks the INE section in both flag values.
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.INE
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.INE
        Dim xmlComplemento As XmlElement
        xmlComplemento = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.INE, complemento, schemaActual)
        complementoXML.Add(xmlComplemento)
        schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)

        'INE - Fin
        '#####################################################

        aux = Nothing
        Return False
    End Function
#End Region
#End Region

End Module
End Namespace
