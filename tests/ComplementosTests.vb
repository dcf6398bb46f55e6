' Exercises the complement builders in modCFD with the arguments the CFDI generators pass. Each
' builder reads its section of the INI named by the module variable sArchivoIni, appends
' XmlElements to lista, sets its bit in both c33 and c40, and appends its namespace and schema
' location to schema. Construir runs a builder twice to show that elements accumulate while the
' schema pair is added only once, then hands back the first element for attribute checks. The
' builders return False on success, and the fields start fresh for each test because xUnit creates
' a new instance per test.
Imports System.Xml
Imports ACE_CFDI.modCFD
Imports ACE_CFDI33
Imports ACE_CFDI40

' Los complementos de modCFD (Nomina12, Complementos y ComercioExterior), llamados como los
' llaman los generadores del CFDI.
Public Class ComplementosTests
    Private Const BASE As String = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
    Private lista As New List(Of XmlElement)
    ''' <summary>
    ''' Starts at BASE so builders append after it; a builder that adds nothing leaves it equal to
    ''' BASE.
    ''' </summary>
    Private schema As String = BASE
    Private c33 As ACE_CFDIv33.Complementos
    Private c40 As ACE_CFDIv40.Complementos
    Private sError As String = ""

    ''' <summary>
    ''' Corre el constructor dos veces sobre el INI: cada vez agrega sus elementos con el namespace del
    ''' SAT, prende su bit en los dos juegos de banderas y deja el par del esquema una sola vez.
    ''' </summary>
    Private Function Construir(sIni As String(), llamada As Func(Of Object), sNs As String, iBit As Integer, Optional iElementos As Integer = 1) As XmlElement
        ' Builders find the INI through this module-level path, so it must be set before each
        ' call.
        sArchivoIni = IniTemp(sIni)
        Assert.False(CBool(llamada()))
        ' iElementos is 2 for payroll with Mov=2, one element per NMn_ group.
        Assert.Equal(iElementos, lista.Count)
        Assert.Equal(sNs, lista(0).NamespaceURI)
        ' And masks out the other bits, so the check holds whatever other flags are already set.
        Assert.Equal(iBit, CInt(c33) And iBit)
        Assert.Equal(iBit, CInt(c40) And iBit)
        ' After one call, schema is BASE, a space, the namespace, a space and a location on the
        ' SAT site.
        Assert.StartsWith(BASE & " " & sNs & " http://www.sat.gob.mx/sitio_internet/cfd/", schema)
        ' The second call reads the same INI: the list doubles, but schema must not gain a second
        ' copy of the pair.
        Dim sSchema = schema
        Assert.False(CBool(llamada()))
        Assert.Equal(2 * iElementos, lista.Count)
        Assert.Equal(sSchema, schema)
        Return lista(0)
    End Function

    Private Shared Function Nodo(el As XmlElement, sRuta As String) As XmlElement
        ' FirstOrDefault turns a missing child into Nothing, so absence is checked with
        ' Assert.Null instead of surfacing as an exception.
        Return Nodos(el, sRuta).FirstOrDefault()
    End Function

    <Fact>
    Public Sub Nomina12ConDosNominas()
        ' Receptor line reused by both payroll groups; fields in these INI values are separated by
        ' "||".
        Const RECEPTOR = "PELJ800101HDFRPN01||12345678901||2020-01-01||P219W||01||No||01||02||E001||Ventas||Vendedor||1||04||012||1234567890||350.00||360.00||JAL"
        ' Mov=2 makes the builder read both the NM1_ and NM2_ key groups, producing two Nomina
        ' elements.
        Dim el = Construir({"[Nomina_12]", "Mov=2",
            "NM1_Nomina=1.2||O||2024-03-15||2024-03-01||2024-03-15||15||10000.00||1500.00||0.00",
            "NM1_Emisor=-||B5510768108||-", "NM1_EntidadSNCF=-||-", "NM1_Receptor=" & RECEPTOR,
            "NM1_Percepciones=10000.00||0.00||0.00||8000.00||2000.00||||001||001||Sueldo||8000.00||2000.00",
            "NM1_Deducciones=500.00||1000.00||||002||002||ISR||1000.00||001||001||IMSS||500.00",
            "NM2_Nomina=1.2||E||2024-03-31||2024-03-16||2024-03-31||16||5000.00||0.00||200.00",
            "NM2_Emisor=-||-||-", "NM2_EntidadSNCF=IP||100.00", "NM2_Receptor=" & RECEPTOR,
            "NM2_SubContratacion=AAA010101AAA||60||BBB010101BBB||40",
            "NM2_Percepciones=0.00||0.00||5000.00||5000.00||0.00||||019||019||Horas extra||5000.00||0.00",
            "NM2_HorasExtra_01=1||Dobles||2||500.00",
            "NM2_JubilacionPensionRetiro=0.00||5000.00||150.00||5000.00||0.00",
            "NM2_Deducciones=0.00||0.00||",
            "NM2_OtrosPagos=002||002||Subsidio||200.00", "NM2_SubsidioAlEmpleo=250.00",
            "NM2_Incapacidades=2||01||300.00"},
            Function() pfrCFDI_Complementos_Nomina12(lista, BASE, schema, c33, c40, sError), "http://www.sat.gob.mx/nomina12", ACE_CFDIv33.Complementos.Complemento_Nomina, 2)
        Assert.Equal("nomina12:Nomina", el.Name)
        Assert.Equal("2024-03-15", el.GetAttribute("FechaPago"))
        ' The declared 1500.00 matches the two deductions on NM1_Deducciones, 1000.00 + 500.00,
        ' which become the two Deduccion children counted below.
        Assert.Equal("1500.00", el.GetAttribute("TotalDeducciones"))
        Assert.Equal("B5510768108", Nodo(el, "c:Emisor").GetAttribute("RegistroPatronal"))
        Assert.Equal("Sueldo", Nodo(el, "c:Percepciones/c:Percepcion").GetAttribute("Concepto"))
        Assert.Equal(2, el.SelectNodes("*[local-name()='Deducciones']/*").Count)

        Dim el2 = lista(1)
        Assert.Equal("E", el2.GetAttribute("TipoNomina"))
        ' The second payroll declares 0.00 of deductions, so the attribute is left out, and
        ' NM2_Deducciones, all zeros, produces no Deducciones node.
        Assert.False(el2.HasAttribute("TotalDeducciones"))
        ' "IP||100.00" yields the EntidadSNCF child, while the first payroll's "-||-" yields none.
        Assert.Equal("100.00", Nodo(el2, "c:Emisor/c:EntidadSNCF").GetAttribute("MontoRecursoPropio"))
        ' Both SubContratacion pairs on one line, 60 and 40, become children of Receptor.
        Assert.Equal(2, el2.SelectNodes("*[local-name()='Receptor']/*").Count)
        Assert.Equal("Dobles", Nodo(el2, "c:Percepciones/c:Percepcion/c:HorasExtra").GetAttribute("TipoHoras"))
        ' MontoDiario comes from the third field of the JubilacionPensionRetiro line.
        Assert.Equal("150.00", Nodo(el2, "c:Percepciones/c:JubilacionPensionRetiro").GetAttribute("MontoDiario"))
        Assert.Null(Nodo(el2, "c:Deducciones"))
        Assert.Equal("250.00", Nodo(el2, "c:OtrosPagos/c:OtroPago/c:SubsidioAlEmpleo").GetAttribute("SubsidioCausado"))
        Assert.Equal("300.00", Nodo(el2, "c:Incapacidades/c:Incapacidad").GetAttribute("ImporteMonetario"))
    End Sub

    <Fact>
    Public Sub NotariosPublicos()
        ' Notarios fields are separated by a single "|", and the flag is checked as bit 13 (8192).
        Dim el = Construir({"[Notarios]",
            "Inmueble=01|Reforma|100|-|Centro|Cuauhtémoc|-|Cuauhtémoc|09|MEX|06000|12345|2024-03-01|1000000.00|1000000.00|0.00",
            "Notario=NOTA800101HDFRRR01|15|9|Ciudad de México",
            "Enajenante=No|Juan|Pérez|López|PELJ800101AB1|PELJ800101HDFRPN01",
            "Aquiriente=Si|Ana|García|-|GARA800101AB1|-|50.00|Luis|Mora|Ruiz|MORL800101AB1|MORL800101HDFRRS01|50.00"},
            Function() pfrCFDI_Complementos_NotariosPublicos(lista, BASE, schema, c33, c40, sError), "http://www.sat.gob.mx/notariospublicos", 1 << 13)
        Assert.Equal("Reforma", Nodo(el, "c:DescInmuebles/c:DescInmueble").GetAttribute("Calle"))
        ' A "-" field leaves the attribute out, here the fourth Inmueble field.
        Assert.False(Nodo(el, "c:DescInmuebles/c:DescInmueble").HasAttribute("NoInterior"))
        Assert.Equal("2024-03-01", Nodo(el, "c:DatosOperacion").GetAttribute("FechaInstNotarial"))
        Assert.Equal("15", Nodo(el, "c:DatosNotario").GetAttribute("NumNotaria"))
        ' The notary line gives the state by name, yet the element carries "09", the same key the
        ' property line gives directly.
        Assert.Equal("09", Nodo(el, "c:DatosNotario").GetAttribute("EntidadFederativa"))
        Assert.Equal("09", Nodo(el, "c:DescInmuebles/c:DescInmueble").GetAttribute("Estado"))
        Assert.Equal("No", Nodo(el, "c:DatosEnajenante").GetAttribute("CoproSocConyugalE"))
        Assert.Equal("Pérez", Nodo(el, "c:DatosEnajenante/c:DatosUnEnajenante").GetAttribute("ApellidoPaterno"))
        Assert.Equal("Si", Nodo(el, "c:DatosAdquiriente").GetAttribute("CoproSocConyugalE"))
        Dim copro = el.SelectNodes("*[local-name()='DatosAdquiriente']/*/*")
        Assert.Equal(2, copro.Count)
        Assert.False(CType(copro(0), XmlElement).HasAttribute("CURP"))
        Assert.Equal("50.00", CType(copro(1), XmlElement).GetAttribute("Porcentaje"))
    End Sub

    <Fact>
    Public Sub VehiculoUsadoDelConcepto()
        ' The builder receives concept number 1 and reads the [CONCEPTO] section.
        Dim el = Construir({"[CONCEPTO]", "ComplAA01=VU|100000.00|120000.00|123|Nissan|Sedan|2018|M123|S123|NIV123|110000.00"},
            Function() pfrCFDI_Complementos_VehiculoUsado(lista, BASE, schema, c33, c40, 1, sError), "http://www.sat.gob.mx/vehiculousado", ACE_CFDIv33.Complementos.VehiculoUsado)
        Assert.Equal("120000.00", el.GetAttribute("montoEnajenacion"))
        Assert.Equal("NIV123", el.GetAttribute("NIV"))
        ' Concept 2 has no entry, so the builder returns True and adds nothing, leaving only the
        ' two elements from Construir.
        Assert.True(CBool(pfrCFDI_Complementos_VehiculoUsado(lista, BASE, schema, c33, c40, 2, sError)))
        Assert.Equal(2, lista.Count)
    End Sub

    <Fact>
    Public Sub INE()
        ' Each INE_EDO starts an Entidad and the INE_IDCE entries after it become its children, so
        ' AGU gets two; "LO" becomes "Local", and "-" leaves Ambito out.
        Dim el = Construir({"[Complementos]", "INE=1.1||ORD||EN||123||INE_EDO||AGU||LO||INE_IDCE||456||-||INE_IDCE||789||-||INE_EDO||JAL||-"},
            Function() pfrCFDI_Complementos_INE(lista, BASE, schema, c33, c40, sError), "http://www.sat.gob.mx/ine", 1 << 20)
        Assert.Equal("Ordinario", el.GetAttribute("TipoProceso"))
        Assert.Equal("Ejecutivo Nacional", el.GetAttribute("TipoComite"))
        Assert.Equal("123", el.GetAttribute("IdContabilidad"))
        Dim ent = el.SelectNodes("*[local-name()='Entidad']")
        Assert.Equal(2, ent.Count)
        Assert.Equal("Local", CType(ent(0), XmlElement).GetAttribute("Ambito"))
        Assert.Equal(2, ent(0).ChildNodes.Count)
        Assert.False(CType(ent(1), XmlElement).HasAttribute("Ambito"))
    End Sub

    ''' <summary>
    ''' Returns 61 fields joined by "||". Unset slots, slot 0 included, join as empty strings, so
    ''' the text begins with "||" and field numbers equal array indexes.
    ''' </summary>
    Private Shared Function CampoCE(Optional bDestinatario As Boolean = False) As String
        Dim f(60) As String
        f(1) = "1.1" : f(2) = "A" : f(3) = "A1" : f(4) = "1" : f(5) = "-" : f(6) = "-" : f(7) = "CIF"
        f(8) = "0" : f(9) = "20.50" : f(10) = "1000.00" : f(11) = "-" : f(12) = "-" : f(13) = "-"
        f(15) = "TAX123" : f(34) = "90210"
        ' f(51) is the 1000.00 later asserted as ValorDolares, and only the leading "06" of f(49)
        ' reaches UnidadAduana.
        f(41) = "DM_PR" : f(46) = "P001" : f(47) = "84713001" : f(48) = "2.000" : f(49) = "06 PIEZA" : f(50) = "500.00" : f(51) = "1000.00"
        ' The destination variant adds a Destinatario block and specific-description fields; the
        ' "-" in f(59) checks that SubModelo is omitted.
        If bDestinatario Then
            f(23) = "Importadora del Norte" : f(27) = "Main St" : f(33) = "CA" : f(35) = "USA" : f(39) = "DEST456"
            f(52) = "DE_PR" : f(57) = "Nissan" : f(58) = "Sentra" : f(59) = "-" : f(60) = "SN123"
        End If
        Return String.Join("||", f)
    End Function

    <Fact>
    Public Sub ComercioExterior()
        ' The emitter's address comes from the [Emisor] section, while the receiver's tax id and
        ' postal code come from fields 15 and 34 of the CE line.
        Dim el = Construir({"[Complementos]", "Compl_CE=" & CampoCE(),
            "[Emisor]", "calle=Reforma", "colonia=0101", "codigoPostal=06000", "estado=CMX", "pais=MEX",
            "[Receptor]", "calle=Main St", "estado=CA", "pais=USA"},
            Function() pfrCFDI_Complementos_ComercioExterior(lista, BASE, schema, c33, c40, sError), "http://www.sat.gob.mx/ComercioExterior11", ACE_CFDIv33.Complementos.ComercioExterior)
        Assert.Equal("1.1", el.GetAttribute("Version"))
        Assert.Equal("A1", el.GetAttribute("ClaveDePedimento"))
        Assert.Equal("1", el.GetAttribute("CertificadoOrigen"))
        Assert.Equal("CIF", el.GetAttribute("Incoterm"))
        Assert.Equal("20.50", el.GetAttribute("TipoCambioUSD"))
        Assert.False(el.HasAttribute("MotivoTraslado"))
        Assert.Equal("0101", Nodo(el, "c:Emisor/c:Domicilio").GetAttribute("Colonia"))
        ' [Emisor] has no key for it, so Localidad is absent.
        Assert.False(Nodo(el, "c:Emisor/c:Domicilio").HasAttribute("Localidad"))
        Assert.Equal("TAX123", Nodo(el, "c:Receptor").GetAttribute("NumRegIdTrib"))
        Assert.Equal("90210", Nodo(el, "c:Receptor/c:Domicilio").GetAttribute("CodigoPostal"))
        Dim merc = Nodo(el, "c:Mercancias/c:Mercancia")
        Assert.Equal("84713001", merc.GetAttribute("FraccionArancelaria"))
        Assert.Equal("06", merc.GetAttribute("UnidadAduana"))
        Assert.Equal("1000.00", merc.GetAttribute("ValorDolares"))
        Assert.Null(Nodo(el, "c:Destinatario"))

        ' lista keeps the earlier two elements, so the new one is read through lista.Last.
        sArchivoIni = IniTemp("[Complementos]", "Compl_CE=" & CampoCE(True))
        Assert.False(CBool(pfrCFDI_Complementos_ComercioExterior(lista, BASE, schema, c33, c40, sError)))
        Dim dest = Nodo(lista.Last, "c:Destinatario")
        Assert.Equal("Importadora del Norte", dest.GetAttribute("Nombre"))
        Assert.Equal("DEST456", dest.GetAttribute("NumRegIdTrib"))
        Assert.Equal("Main St", Nodo(dest, "c:Domicilio").GetAttribute("Calle"))
        Dim desc = Nodo(lista.Last, "c:Mercancias/c:Mercancia/c:DescripcionesEspecificas")
        Assert.Equal("Nissan", desc.GetAttribute("Marca"))
        Assert.False(desc.HasAttribute("SubModelo"))
        Assert.Equal("SN123", desc.GetAttribute("NumeroSerie"))
    End Sub

    <Fact>
    Public Sub ParcialesDeConstruccion()
        ' Field 0 is empty, as in CampoCE, and the "-" for the interior number drops NoInterior.
        Dim el = Construir({"[Complementos]", "Compl_COC=||1.0||LIC-123||Reforma||100||-||Centro||Cuauhtémoc||-||Cuauhtémoc||09||06000"},
            Function() pfrCFDI_Complementos_ParcialesCostrucción(lista, BASE, schema, c33, c40, sError), "http://www.sat.gob.mx/servicioparcialconstruccion", ACE_CFDIv33.Complementos.ParcialesConstruccion)
        Assert.Equal("LIC-123", el.GetAttribute("NumPerLicoAut"))
        Assert.Equal("06000", Nodo(el, "c:Inmueble").GetAttribute("CodigoPostal"))
        Assert.False(Nodo(el, "c:Inmueble").HasAttribute("NoInterior"))
    End Sub

    <Fact>
    Public Sub LeyendasFiscales()
        ' Here field 0 holds the key name instead of being empty, and the result is still built
        ' from the fields after it.
        Dim el = Construir({"[Complementos]", "Compl_LeyFiscal=Compl_LeyFiscal||1.0||1||Artículo 1||Ley del ISR||Texto de la leyenda"},
            Function() pfrCFDI_Complementos_LeyendasFiscales(lista, BASE, schema, c33, c40, sError), "http://www.sat.gob.mx/leyendasFiscales", ACE_CFDIv33.Complementos.LeyendasFiscales)
        ' This complement's version attribute is lowercase.
        Assert.Equal("1.0", el.GetAttribute("version"))
        Assert.Equal("Texto de la leyenda", Nodo(el, "c:Leyenda").GetAttribute("textoLeyenda"))
    End Sub

    <Fact>
    Public Sub SinDatosNoSeAgregaNada()
        ' Mov=0, and a Compl_CE line with only three fields, must add nothing; an empty Compl_CE
        ' below must add nothing either.
        sArchivoIni = IniTemp("[Nomina_12]", "Mov=0", "[Complementos]", "Compl_CE=||1.0||A")
        Assert.False(CBool(pfrCFDI_Complementos_Nomina12(lista, BASE, schema, c33, c40, sError)))
        Assert.False(CBool(pfrCFDI_Complementos_ComercioExterior(lista, BASE, schema, c33, c40, sError)))
        sArchivoIni = IniTemp("[Complementos]", "Compl_CE=")
        Assert.False(CBool(pfrCFDI_Complementos_ComercioExterior(lista, BASE, schema, c33, c40, sError)))
        ' All three calls returned False yet changed nothing, so False alone does not mean an
        ' element was added.
        Assert.Empty(lista)
        Assert.Equal(ACE_CFDIv33.Complementos.Ninguno, c33)
        Assert.Equal(BASE, schema)
    End Sub

End Class
