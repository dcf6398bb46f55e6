Namespace ACE_CFDI
Partial Module modCFD

    ''' <summary>
    ''' Arranque: App.exe &lt;archivo.ini&gt;. Genera y timbra el CFDI que pide el INI (3.3 con
    ''' pfrCFDIv33w; 4.0 y retenciones con pfrCFDIv33c), muestra el resultado y termina con 0 si lo
    ''' logró, 1 si no.
    ''' </summary>
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Uso: App.exe <archivo.ini>")
            Return 1
        End If
        sArchivoIni = IO.Path.GetFullPath(args(0))
        gsPathApp = My.Application.Info.DirectoryPath & IO.Path.DirectorySeparatorChar
        Dim sError As String = ""
        Dim boGenerado As Boolean
        If pfwIni_Leer(sArchivoIni, "ACE", "VersionCFDI", "") = "3.3" Then
            boGenerado = pfrCFDIv33w(sError, True)
        Else
            boGenerado = pfrCFDIv33c(sError, True)
        End If
        Console.WriteLine(If(boGenerado, "CFDI generado. ", "No se generó el CFDI: ") & sError)
        Return If(boGenerado, 0, 1)
    End Function

End Module
End Namespace
