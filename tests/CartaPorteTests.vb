' Checks the Carta Porte complement routines of modCFD against one INI, for version 2.0 and for
' 3.0 and 3.1. Each routine adds the complement element to lista, extends schema and sets flags in
' c33 (and in c40 for 2.0) through its arguments, and the tests read all of these back afterwards.
' Revisar holds the checks common to every version, and each test adds what differs. A False
' result counts as success here, while True comes with a message in sError.
Imports System.Xml
Imports ACE_CFDI.modCFD
Imports ACE_CFDI.CFDI_Complementos
Imports ACE_CFDI33
Imports ACE_CFDI40

' Carta Porte 2.0 (modCFD.CartaPorte20) y 3.0/3.1, desde data/cartaporte.ini: dos ubicaciones con domicilio,
' dos mercancías (la primera con dos pedimentos), autotransporte con remolque y una figura.
Public Class CartaPorteTests
    Private Const BASE As String = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
    ''' <summary>
    ''' xUnit builds a new instance for each test case, so lista, schema, c33, c40 and sError start
    ''' again as empty, BASE, zero, zero and "" in every test.
    ''' </summary>
    Private lista As New List(Of XmlElement)
    Private schema As String = BASE
    Private c33 As ACE_CFDIv33.Complementos
    Private c40 As ACE_CFDIv40.Complementos
    Private sError As String = ""

    ' Lo que la versión 2.0 y la 3 comparten
    Private Function Revisar(sVersion As String, sPedimento As String, sAtributo As String) As XmlElement
        ' Exactly one element is expected, because the routine adds the whole complement as a
        ' single node.
        Assert.Single(lista)
        Dim el = lista(0)
        ' The namespace ends in the version without its dot, so "3.1" expects a namespace ending
        ' in CartaPorte31.
        Assert.Equal("http://www.sat.gob.mx/CartaPorte" & sVersion.Replace(".", ""), el.NamespaceURI)
        Assert.Equal(sVersion, el.GetAttribute("Version"))
        Assert.Equal("Entrada", el.GetAttribute("EntradaSalidaMerc"))
        Assert.Equal("01", el.GetAttribute("ViaEntradaSalida"))
        Assert.Equal("120", el.GetAttribute("TotalDistRec"))
        Dim ubic = Nodos(el, "c:Ubicaciones/c:Ubicacion")
        Assert.Equal({"Origen", "Destino"}, ubic.Select(Function(u) u.GetAttribute("TipoUbicacion")))
        Assert.Equal("120", ubic(1).GetAttribute("DistanciaRecorrida"))
        Assert.Equal("Juárez", Nodos(ubic(1), "c:Domicilio")(0).GetAttribute("Calle"))
        Dim merc = Nodos(el, "c:Mercancias/c:Mercancia")
        Assert.Equal("1500.000", Nodos(el, "c:Mercancias")(0).GetAttribute("PesoBrutoTotal"))
        Assert.Equal({"Ganado", "Semillas"}, merc.Select(Function(m) m.GetAttribute("Descripcion")))
        ' sPedimento and sAtributo carry the element and attribute names that differ between 2.0
        ' and 3. Index 1 is the second pedimento, which CartaPorte3 leaves as the INI has it, so
        ' the same value holds in every version.
        Assert.Equal("24  47  3807  4003486", Nodos(merc(0), sPedimento)(1).GetAttribute(sAtributo))
        Assert.Empty(Nodos(merc(1), sPedimento))
        Assert.Equal("DE000002", Nodos(merc(0), "c:CantidadTransporta")(0).GetAttribute("IDDestino"))
        Assert.Equal("MXN", merc(1).GetAttribute("Moneda"))
        Assert.Equal("1000", Nodos(merc(0), "c:DetalleMercancia")(0).GetAttribute("PesoNeto"))
        Assert.Equal("ABC1234", Nodos(el, "c:Mercancias/c:Autotransporte/c:Remolques/c:Remolque")(0).GetAttribute("Placa"))
        Assert.Equal("500.00", Nodos(el, "c:Mercancias/c:Autotransporte/c:Seguros")(0).GetAttribute("PrimaSeguro"))
        Dim fig = Nodos(el, "c:FiguraTransporte/c:TiposFigura")
        Assert.Single(fig)
        Assert.Equal("Juan Pérez", fig(0).GetAttribute("NombreFigura"))
        Assert.Equal("PT01", Nodos(fig(0), "c:PartesTransporte")(0).GetAttribute("ParteTransporte"))
        Assert.Equal("03100", Nodos(fig(0), "c:Domicilio")(0).GetAttribute("CodigoPostal"))
        ' c33 starts at zero, so this checks the exact value the routine writes back through its
        ' flags argument.
        Assert.Equal(&H80000000, CInt(c33))
        ' The complement's namespace and its xsd are appended, each after a space, to the text
        ' passed in. For "3.1" that is BASE, then the namespace ending in CartaPorte31, then the
        ' schema file CartaPorte31.xsd.
        Assert.Equal(BASE & " " & el.NamespaceURI & " http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte" & sVersion.Replace(".", "") & ".xsd", schema)
        Return el
    End Function

    <Fact>
    Public Sub CartaPorte20()
        ' Reads data/cartaporte.ini in place, without the copy that CartaPorte3 makes before
        ' writing to it.
        sArchivoIni = Path.GetFullPath("data/cartaporte.ini")
        ' Version 2.0 also receives the 4.0 flags c40, which are checked after Revisar.
        Assert.False(CBool(pfrCFDI_Complementos_CartaPorte20(lista, BASE, schema, c33, c40, sError)))
        Dim el = Revisar("2.0", "c:Pedimentos", "Pedimento")
        Assert.Equal(&H80000000, CInt(c40))
        ' IdCCP belongs only to version 3, so 2.0 must not emit it.
        Assert.False(el.HasAttribute("IdCCP"))
        Assert.Equal("501AAA", Nodos(el, "c:Mercancias/c:Autotransporte/c:IdentificacionVehicular")(0).GetAttribute("PlacaVM"))
    End Sub

    <Theory>
    <InlineData("3.0")>
    <InlineData("3.1")>
    Public Sub CartaPorte3(sVersion As String)
        ' El primer pedimento viene con el nombre de la versión 3, NumPedimento
        sArchivoIni = PrepararIni("cartaporte.ini")
        ' Writes to the copy only. The first pedimento of the first mercancía gets the version 3
        ' key name, NumPedimento, and a value that differs from the INI's.
        ACE_CFDI.modACE_Comun.pfwIni_Guardar(sArchivoIni, "Compl_CartaPorte_Mercancias", "Pedimentos_001_001", "TipoDocumento=01||NumPedimento=24  47  3807  4003487")
        If sVersion = "3.0" Then
            Assert.False(pfrCFDI_Complementos_CartaPorte30(lista, BASE, schema, c33, sError))
        Else
            Assert.False(pfrCFDI_Complementos_CartaPorte31(lista, BASE, schema, c33, sError))
        End If
        Dim el = Revisar(sVersion, "c:DocumentacionAduanera", "NumPedimento")
        ' IdCCP must look like an uppercase version 4 GUID whose first three characters are CCC,
        ' so its first group still has eight characters.
        Assert.Matches("^CCC[0-9A-F]{5}-[0-9A-F]{4}-4[0-9A-F]{3}-[89AB][0-9A-F]{3}-[0-9A-F]{12}$", el.GetAttribute("IdCCP"))
        Assert.Equal("01", Nodos(el, "c:Mercancias/c:Mercancia/c:DocumentacionAduanera")(0).GetAttribute("TipoDocumento"))
        Assert.Equal("24  47  3807  4003487", Nodos(el, "c:Mercancias/c:Mercancia/c:DocumentacionAduanera")(0).GetAttribute("NumPedimento"))
        ' PesoBrutoVehicular is checked only for version 3.
        Assert.Equal("12.5", Nodos(el, "c:Mercancias/c:Autotransporte/c:IdentificacionVehicular")(0).GetAttribute("PesoBrutoVehicular"))
    End Sub

    <Fact>
    Public Sub SinDatosGeneralesNoSeArma()
        ' An INI with one location and no general data section.
        sArchivoIni = IniTemp("[Compl_CartaPorte_Ubicaciones]", "Ubicaciones_001=TipoUbicacion=Origen")
        ' True marks failure, and the message names the missing general data.
        Assert.True(CBool(pfrCFDI_Complementos_CartaPorte20(lista, BASE, schema, c33, c40, sError)))
        Assert.Equal("Error al cargar los Datos Generales de la Carta de Porte", sError)
        ' Clearing sError proves that the 3.1 routine sets the message itself.
        sError = ""
        Assert.True(pfrCFDI_Complementos_CartaPorte31(lista, BASE, schema, c33, sError))
        Assert.Equal("Error al cargar los Datos Generales de la Carta de Porte", sError)
        ' Neither failed call may leave a node in lista or change schema.
        Assert.Empty(lista)
        Assert.Equal(BASE, schema)
    End Sub

End Class
