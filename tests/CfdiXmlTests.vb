' Reads a stamped 3.3 document through pfrCFDI_DatosXML and pfrCFDI_DatosXML2, which return False
' on success and True when the file is not a CFDI, and checks the extracted values and the table
' column they fill.
Imports SELBEVIO.modCFDIs

' Lectura de los datos de un CFDI 3.3 timbrado (SELBEVIO.modCFDIs).
Public Class CfdiXmlTests

    <Fact>
    Public Sub LeeLosDatosDelCfdiTimbrado()
        ' Reading leaves a copy under gsPathApp's Temp folder, so gsPathApp is pointed at a
        ' scratch directory.
        ACE_CFDI.modCFD.gsPathApp = CarpetaTemp()
        ' La ruta va como en Windows, con "\"; MONO_IOMAP la resuelve
        Dim sArch = Path.GetFullPath("data/cfdi33_timbrado.xml").Replace("/", "\")
        Dim aDatos() As String = Nothing
        ' aDatos starts as Nothing and comes back with 14 values in a fixed order: taxes joined
        ' with "|", then the source path and a final "0".
        Assert.False(pfrCFDI_DatosXML(sArch, aDatos))
        Assert.Equal({"Ingreso", "6F3E1A2B-4C5D-4E6F-8A9B-0C1D2E3F4A5B", "EKU9003173C9", "ESCUELA KEMPER URGATE",
                      "XAXX010101000", "Público en general", "1060.00", "USD", "17.50", "2024-03-05T10:21:00",
                      "IVA|16.0000|160.00", "ISR|100.00", sArch, "0"}, aDatos)
        Assert.True(File.Exists(ACE_CFDI.modCFD.gsPathApp & "Temp/cfdi33_timbrado.xml"))

        Dim aTabla(13, 2) As String
        ' The last argument picks the column: the UUID lands in row 1 of column 1, while column 0
        ' stays Nothing.
        Assert.False(pfrCFDI_DatosXML2(sArch, aTabla, 1))
        Assert.Equal("6F3E1A2B-4C5D-4E6F-8A9B-0C1D2E3F4A5B", aTabla(1, 1))
        Assert.Null(aTabla(1, 0))
    End Sub

    <Fact>
    Public Sub UnArchivoQueNoEsCfdiSeReporta()
        ACE_CFDI.modCFD.gsPathApp = CarpetaTemp()
        Dim sArch = CarpetaTemp() & "otro.xml"
        File.WriteAllText(sArch, "<a><b/></a>")
        ' Converted after writing, so only the path handed to the reader uses backslashes.
        sArch = sArch.Replace("/", "\")
        ' Sin nodo Comprobante avisa, falla y la fila queda vacía
        Dim aTabla(13, 0) As String, boRet As Boolean
        Dim titulos = ConMensajes(Sub() boRet = pfrCFDI_DatosXML2(sArch, aTabla, 0))
        Assert.True(boRet)
        Assert.Equal({"Cargar datos desde archivos CFDIs"}, titulos)
        ' A failed read writes nothing, so the rows of column 0 stay Nothing.
        Assert.Null(aTabla(1, 0))
        Assert.Null(aTabla(12, 0))
    End Sub

End Class
