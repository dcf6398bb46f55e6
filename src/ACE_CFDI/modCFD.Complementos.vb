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
        ' wErro is the running index into the current split line while the seller and buyer
        ' records are read.
        Dim wErro As Integer
        Dim In1 As String

        Dim complemento1 As New NotariosPublicos
        complemento1.Version = "1.0"

        ' DescInmuebles is an array built from this list, and only one property is ever added to
        ' it here.
        Dim complInt9 As New List(Of NotariosPublicosDescInmueble)
        Dim comple1_16 As New NotariosPublicosDescInmueble

        Dim buff1 As String
        Dim aux1() As String

        Dim g1 As String
        Dim complNotario As New NotariosPublicosDatosNotario

        Dim comple1_17 As New NotariosPublicosDatosOperacion

        Dim comple1_18 As New NotariosPublicosDatosEnajenante

        Dim comple1_18_1 As New NotariosPublicosDatosEnajenanteDatosEnajenantesCopSC
        Dim complList188 As New List(Of NotariosPublicosDatosEnajenanteDatosEnajenantesCopSCDatosEnajenanteCopSC)
        Dim complList18_1 As New NotariosPublicosDatosEnajenanteDatosUnEnajenante

        Dim comple1_18_2 As NotariosPublicosDatosAdquiriente
        Dim comple1_18_3 As New NotariosPublicosDatosAdquirienteDatosAdquirientesCopSC
        Dim complList18_2 As New List(Of NotariosPublicosDatosAdquirienteDatosAdquirientesCopSCDatosAdquirienteCopSC)
        Dim complList182_1 As New NotariosPublicosDatosAdquirienteDatosUnAdquiriente


        In1 = "Notarios"
        g1 = "Inmueble"
        ' The Inmueble entry holds property and operation data in one line. Positions 0–10
        ' describe the property and 11–15 the operation, so at least sixteen fields are required
        ' or indexing fails.
        buff1 = pfwIni_Leer(sArchivoIni, In1, g1, "")

        aux1 = Split(buff1, "|", -1, CompareMethod.Text)

        comple1_16.TipoInmueble = aux1(0)
        comple1_16.Calle = aux1(1)
        comple1_16.NoExterior = aux1(2)
        comple1_16.NoInterior = aux1(3)
        ' NoInterior is stored raw, while its Specified flag comes from CVTextoCfdiEspecificado on
        ' the same text. Referencia also passes through CVTextoCfdi.
        comple1_16.NoInteriorSpecified = CVTextoCfdiEspecificado(aux1(3))

        comple1_16.Colonia = aux1(4)
        comple1_16.Localidad = aux1(5)
        comple1_16.Referencia = CVTextoCfdi(aux1(6))
        comple1_16.ReferenciaSpecified = CVTextoCfdiEspecificado(aux1(6))
        comple1_16.Municipio = aux1(7)
        ' Estado is converted with CInt, so a non-numeric state field throws here.
        comple1_16.Estado = CInt(aux1(8))
        comple1_16.Pais = aux1(9)
        comple1_16.CodigoPostal = aux1(10)

        complInt9.Add(comple1_16)
        complemento1.DescInmuebles = complInt9.ToArray

        comple1_17.NumInstrumentoNotarial = CInt(aux1(11))
        ' CDate parses with the current culture's date rules, so the INI date must match the
        ' machine's format.
        comple1_17.FechaInstNotarial = CDate(aux1(12))
        comple1_17.MontoOperacion = CDec(aux1(13))
        comple1_17.Subtotal = CDec(aux1(14))
        comple1_17.IVA = CDec(aux1(15))
        complemento1.DatosOperacion = comple1_17

        g1 = "Notario"

        ' Notario is read with pfwIni_LeerGrupo. Its fields are CURP, notary number, federal
        ' entity and adscripción, and the middle two must be numeric.
        buff1 = pfwIni_LeerGrupo(sArchivoIni, In1, g1, "")
        aux1 = Split(buff1, "|", -1, CompareMethod.Text)

        complNotario.CURP = aux1(0)
        complNotario.NumNotaria = CInt(aux1(1))
        complNotario.EntidadFederativa = CInt(aux1(2))
        complNotario.Adscripcion = aux1(3)
        complemento1.DatosNotario = complNotario

        ' Starts at 1 because field 0 of the seller line is the co-ownership flag.
        wErro = 1
        'Datos Enajenante
        g1 = "Enajenante"

        buff1 = pfwIni_LeerGrupo(sArchivoIni, In1, g1, "")
        aux1 = Split(buff1, "|", -1, CompareMethod.Text)

        ' Any value other than exactly "Si" selects the single-seller form.
        comple1_18.CoproSocConyugalE = If(aux1(0) = "Si",
                                          NotariosPublicosDatosEnajenanteCoproSocConyugalE.si,
                                          NotariosPublicosDatosEnajenanteCoproSocConyugalE.no)

        If aux1(0) = "Si" Then

            ' Each co-owner takes six consecutive fields. For example, "Si" followed by two groups
            ' of six gives UBound 12; wErro goes 1, 7, 13 and the loop stops after two owners. A
            ' trailing group shorter than six fields makes aux1(wErro + k) run past the end.
            Do While wErro <= UBound(aux1)
                Dim comple1_8821 As New NotariosPublicosDatosEnajenanteDatosEnajenantesCopSCDatosEnajenanteCopSC

                comple1_8821.Nombre = aux1(wErro)
                comple1_8821.ApellidoPaterno = aux1(wErro + 1)
                comple1_8821.ApellidoPaternoSpecified = CVTextoCfdiEspecificado(aux1(wErro + 1))

                comple1_8821.ApellidoMaterno = aux1(wErro + 2)
                comple1_8821.ApellidoMaternoSpecified = CVTextoCfdiEspecificado(aux1(wErro + 2))

                comple1_8821.RFC = aux1(wErro + 3)

                comple1_8821.CURP = aux1(wErro + 4)
                comple1_8821.CURPSpecified = CVTextoCfdiEspecificado(aux1(wErro + 4))

                comple1_8821.Porcentaje = CDec(aux1(wErro + 5))
                complList188.Add(comple1_8821)
                wErro = wErro + 6
            Loop

            comple1_18_1.DatosEnajenanteCopSC = complList188.ToArray
            comple1_18.Item = comple1_18_1
        Else

            ' A single seller uses only the five fields after the flag, and no Porcentaje is read
            ' for this form.
            wErro = 1

            complList18_1.Nombre = aux1(wErro)
            complList18_1.ApellidoPaterno = aux1(wErro + 1)
            complList18_1.ApellidoPaternoSpecified = CVTextoCfdiEspecificado(aux1(wErro + 1))
            complList18_1.ApellidoMaterno = aux1(wErro + 2)
            complList18_1.ApellidoMaternoSpecified = CVTextoCfdiEspecificado(aux1(wErro + 2))
            complList18_1.RFC = aux1(wErro + 3)
            complList18_1.CURP = aux1(wErro + 4)
            complList18_1.CURPSpecified = CVTextoCfdiEspecificado(aux1(wErro + 4))

            comple1_18.Item = complList18_1
        End If
        complemento1.DatosEnajenante = comple1_18


        'Datos Adquiriente
        g1 = "Aquiriente"

        ' The buyer line uses the seller layout: the flag in field 0, then groups of six for
        ' co-owners or five fields for a single buyer. The key is spelled Aquiriente, so the INI
        ' entry must use that spelling.
        buff1 = pfwIni_LeerGrupo(sArchivoIni, In1, g1, "")
        aux1 = Split(buff1, "|", -1, CompareMethod.Text)

        comple1_18_2 = New NotariosPublicosDatosAdquiriente()
        comple1_18_2.CoproSocConyugalE = If(aux1(0) = "Si",
                                          NotariosPublicosDatosEnajenanteCoproSocConyugalE.si,
                                          NotariosPublicosDatosEnajenanteCoproSocConyugalE.no)
        If aux1(0) = "Si" Then
            ' Reset to 1 because wErro still holds the position the seller loop reached.
            wErro = 1
            Do While wErro <= UBound(aux1)
                Dim comple18_2_1 As New NotariosPublicosDatosAdquirienteDatosAdquirientesCopSCDatosAdquirienteCopSC

                comple18_2_1.Nombre = aux1(wErro)

                comple18_2_1.ApellidoPaterno = aux1(wErro + 1)
                comple18_2_1.ApellidoPaternoSpecified = CVTextoCfdiEspecificado(aux1(wErro + 1))

                comple18_2_1.ApellidoMaterno = aux1(wErro + 2)
                comple18_2_1.ApellidoMaternoSpecified = CVTextoCfdiEspecificado(aux1(wErro + 2))

                comple18_2_1.RFC = aux1(wErro + 3)

                comple18_2_1.CURP = aux1(wErro + 4)
                comple18_2_1.CURPSpecified = CVTextoCfdiEspecificado(aux1(wErro + 4))

                comple18_2_1.Porcentaje = CDec(aux1(wErro + 5))
                complList18_2.Add(comple18_2_1)
                wErro = wErro + 6
            Loop

            comple1_18_3.DatosAdquirienteCopSC = complList18_2.ToArray
            comple1_18_2.Item = comple1_18_3

        Else

            wErro = 1

            complList182_1.Nombre = aux1(wErro)
            complList182_1.ApellidoPaterno = aux1(wErro + 1)
            complList182_1.ApellidoPaternoSpecified = CVTextoCfdiEspecificado(aux1(wErro + 1))
            complList182_1.ApellidoMaterno = aux1(wErro + 2)
            complList182_1.ApellidoMaternoSpecified = CVTextoCfdiEspecificado(aux1(wErro + 2))
            complList182_1.RFC = aux1(wErro + 3)
            complList182_1.CURP = aux1(wErro + 4)
            complList182_1.CURPSpecified = CVTextoCfdiEspecificado(aux1(wErro + 4))

            comple1_18_2.Item = complList182_1

        End If
        complemento1.DatosAdquiriente = comple1_18_2

        ' The NotariosPublicos flag is ORed into both the 3.3 and 4.0 flag values, leaving any
        ' bits already set untouched.
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.NotariosPublicos
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.NotariosPublicos

        Dim xml_9 As XmlElement

        ' The element is always produced through the 3.3 CFDI_CreaComplemento, whatever version
        ' the caller targets.
        xml_9 = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.NotariosPublicos, complemento1, schemaActual)
        complementoXML.Add(xml_9)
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

        Dim wErro As Integer
        Dim In1 As String
        Dim g As String
        'VEHICULOS USADOS
        Dim complemento63 As New VehiculoUsado
        complemento63.Version = "1.0"

        Dim comple63_9 As t_InformacionAduanera

        Dim complInt34 As List(Of t_InformacionAduanera)
        Dim buff As String
        Dim aux() As String

        In1 = "CONCEPTO"
        g = "ComplAA" & Format(iConcepto, "00")
        buff = pfwIni_Leer(sArchivoIni, In1, g, "")
        ' Returning here skips the flag bits, the XML and the schema update entirely.
        If buff = "" Then Return True

        aux = Split(buff, "|", -1, CompareMethod.Text)
        wErro = 0

        Dim xml_7 As XmlElement
        ' Field 0 is a record tag, and only one tag is handled per call because there is no loop.
        ' Tags other than VU leave the amounts and vehicle data unset, and the element is still
        ' created and flagged below.
        Select Case aux(wErro)
            Case "VU"
                wErro = wErro + 1
                ' sError is assigned before the conversions, so it already holds this message if a
                ' CDec below throws.
                sError = "Error al cargar los datos del complemento Vehículos Usados"
                ' The VU layout after the tag is acquisition amount, sale amount, vehicle key,
                ' brand, type, model, engine number, serial number, NIV and value: ten fields at
                ' positions 1–10.
                complemento63.montoAdquisicion = CDec(aux(wErro + 0))
                complemento63.montoEnajenacion = CDec(aux(wErro + 1))
                complemento63.claveVehicular = aux(wErro + 2)
                complemento63.marca = aux(wErro + 3)
                complemento63.tipo = aux(wErro + 4)
                complemento63.modelo = aux(wErro + 5)
                complemento63.numeroMotor = aux(wErro + 6)
                complemento63.numeroSerie = aux(wErro + 7)
                complemento63.NIV = aux(wErro + 8)
                complemento63.valor = CDec(aux(wErro + 9))
                wErro = wErro + 10
            Case "VV"
                wErro = wErro + 4
            Case "AD"
                wErro = wErro + 1

                ' The AD layout after the tag is customs document number, date and customs office
                ' at positions 1–3. The entry is appended to InformacionAduanera by rebuilding the
                ' array through a list.
                comple63_9 = New t_InformacionAduanera()
                complInt34 = New List(Of t_InformacionAduanera)

                If complemento63.InformacionAduanera IsNot Nothing Then complInt34 = complemento63.InformacionAduanera.ToList

                comple63_9.numero = aux(wErro + 0)
                comple63_9.fecha = CDate(aux(wErro + 1))
                comple63_9.aduana = aux(wErro + 2)
                complInt34.Add(comple63_9)

                complemento63.InformacionAduanera = complInt34.ToArray
                wErro = wErro + 3
            Case Else
                wErro = wErro + 1
        End Select

        ' The VehiculoUsado flag marks the vehicle section in both flag values.
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.VehiculoUsado
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.VehiculoUsado
        xml_7 = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.VehiculoUsado, complemento63, schemaActual)
        complementoXML.Add(xml_7)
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
        'SECCION 21 - INE
        '###################################################

        Dim aux() As String
        Dim buff As String
        Dim In1 As String

        Dim MD1 As New INE
        'Entidad
        Dim complEntidad As List(Of INEEntidad)
        Dim complEntidad_7 As INEEntidad
        Dim complEntidadContabilidad As List(Of INEEntidadContabilidad)
        Dim complEntidadConta_1 As INEEntidadContabilidad

        In1 = "Complementos"
        buff = pfwIni_Leer(sArchivoIni, In1, "INE", "")
        ' Splits on the two-character "||", so a single pipe stays inside a field. Positions 0–3
        ' hold the version, process type, committee type and accounting id, and entity data starts
        ' at position 4.
        aux = Split(buff, "||", -1, CompareMethod.Text)

        MD1.Version = aux(0)
        ' ORD, PRE and CAM map to the process types; any other code leaves TipoProceso at its
        ' default.
        Select Case aux(1)
            Case "ORD"
                MD1.TipoProceso = INETipoProceso.Ordinario
            Case "PRE"
                MD1.TipoProceso = INETipoProceso.Precampaña
            Case "CAM"
                MD1.TipoProceso = INETipoProceso.Campaña
        End Select

        ' Unrecognized committee codes, including an empty one, mark TipoComite as not specified
        ' so that it is omitted.
        Select Case aux(2)
            Case "EN"
                MD1.TipoComite = INETipoComite.Ejecutivo_Nacional
                MD1.TipoComiteSpecified = True
            Case "EE"
                MD1.TipoComite = INETipoComite.Ejecutivo_Estatal
                MD1.TipoComiteSpecified = True
            Case "DE"
                MD1.TipoComite = INETipoComite.Directivo_Estatal
                MD1.TipoComiteSpecified = True
            Case Else
                MD1.TipoComiteSpecified = False
        End Select

        ' An empty field omits IdContabilidad; otherwise Integer.Parse throws on non-numeric text.
        If String.IsNullOrEmpty(aux(3)) Then
            MD1.IdContabilidadSpecified = False
        Else
            MD1.IdContabilidad = Integer.Parse(aux(3))
            MD1.IdContabilidadSpecified = True
        End If

        complEntidad = New List(Of INEEntidad)
        'Entidad
        complEntidad_7 = Nothing
        complEntidadContabilidad = New List(Of INEEntidadContabilidad)

        ' Entity data is read as triples of a tag and two values. For example,
        ' "INE_EDO||AGU||LO||INE_IDCE||123||-" gives a tag at 4 (entity AGU, scope Local) and one
        ' at 7 (account 123). The third slot of an INE_IDCE triple is never read.
        For iINEEntidad As Integer = 4 To aux.Length - 1 Step 3
            ' A new INE_EDO tag adds the entity being built to the list before starting the next
            ' one; the last entity is added after the loop.
            If aux(iINEEntidad) = "INE_EDO" Then
                'Agrega el objeto anterior a la lista
                If complEntidad_7 IsNot Nothing Then
                    complEntidad.Add(complEntidad_7)
                End If

                complEntidad_7 = New INEEntidad

                complEntidad_7.ClaveEntidad = aux(iINEEntidad + 1)
                complEntidad_7.AmbitoSpecified = False
                ' An empty or "-" scope leaves Ambito unspecified; only LO and FE set it.
                If Not String.IsNullOrEmpty(aux(iINEEntidad + 2)) AndAlso aux(iINEEntidad + 2) <> "-" Then
                    Select Case aux(iINEEntidad + 2)
                        Case "LO"
                            complEntidad_7.Ambito = INEEntidadAmbito.Local
                            complEntidad_7.AmbitoSpecified = True
                        Case "FE"
                            complEntidad_7.Ambito = INEEntidadAmbito.Federal
                            complEntidad_7.AmbitoSpecified = True
                        Case Else
                            complEntidad_7.AmbitoSpecified = False
                    End Select
                End If
            ElseIf aux(iINEEntidad) = "INE_IDCE" Then
                ' An INE_IDCE triple must follow an INE_EDO one, since it appends to
                ' complEntidad_7. Empty or "-" ids are skipped.
                If Not String.IsNullOrEmpty(aux(iINEEntidad + 1)) AndAlso aux(iINEEntidad + 1) <> "-" Then
                    If complEntidad_7.Contabilidad Is Nothing Then
                        complEntidadContabilidad = New List(Of INEEntidadContabilidad)
                    ElseIf complEntidad_7.Contabilidad IsNot Nothing Or complEntidad_7.Contabilidad.Length > 0 Then
                        complEntidadContabilidad = complEntidad_7.Contabilidad.ToList
                    Else
                        complEntidadContabilidad = New List(Of INEEntidadContabilidad)
                    End If

                    ' Each id is appended by rebuilding Contabilidad from a list, so one entity
                    ' can carry several accounting ids.
                    complEntidadConta_1 = New INEEntidadContabilidad
                    complEntidadConta_1.IdContabilidad = CInt(aux(iINEEntidad + 1))
                    complEntidadContabilidad.Add(complEntidadConta_1)
                    complEntidad_7.Contabilidad = complEntidadContabilidad.ToArray
                End If
            End If
        Next
        ' Adds the last entity, which no later INE_EDO tag closed. With no INE_EDO tags, Entidad
        ' becomes an empty array.
        If complEntidad_7 IsNot Nothing Then
            complEntidad.Add(complEntidad_7)
        End If

        MD1.Entidad = complEntidad.ToArray

        ' The INE flag marks the INE section in both flag values.
        complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.INE
        complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.INE
        Dim xml_17 As XmlElement
        xml_17 = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.INE, MD1, schemaActual)
        complementoXML.Add(xml_17)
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
