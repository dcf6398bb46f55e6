Namespace ACE_CFDI
Partial Module modCFD

#Region "Carta Porte: lectura del INI"
    '------------------------------------------------------------------------------------------
    ' Carta Porte en el INI. Cada grupo es una sección Compl_CartaPorte_<grupo>, y cada nodo es un
    ' valor "Atributo=valor||Atributo=valor" con los nombres de atributo del SAT (un valor largo
    ' puede seguir en <clave>_0, <clave>_1..., como lo guarda pfwIni_GuardarGrupo). Un nodo que se
    ' repite lleva su número de tres cifras (Ubicaciones_001, Ubicaciones_002...), y CVGrupoCantidad
    ' cuenta esos números seguidos; el subgrupo de la entrada K lleva además el número de K
    ' (Pedimentos_007_001 es el primer pedimento de la mercancía 7).
    '   [Compl_CartaPorte_DatosGenerales]        Version (2.0, 3.0 o 3.1: la versión que se arma), Datos
    '   [Compl_CartaPorte_Ubicaciones]           Ubicaciones_nnn, Domicilio_nnn
    '   [Compl_CartaPorte_Mercancias]            Datos (totales), Mercancias_kkk, Pedimentos_kkk_nnn,
    '                                            GuiasIdentificacion_kkk_nnn, CantTrans_kkk_nnn,
    '                                            DetalleMercancia_kkk_nnn
    '   [Compl_CartaPorte_AutotransporteFederal] AutotransporteFederal=Si, Datos, IdentificacionVehicular,
    '                                            Seguros, Remolque_nnn
    '   [Compl_CartaPorte_TransporteMaritimo]    TransporteMaritimo=Si, Datos, Contenedor_nnn
    '   [Compl_CartaPorte_TransporteAereo]       TransporteAereo=Si, Datos
    '   [Compl_CartaPorte_TransporteFerroviario] TransporteFerroviario=Si, Datos, DerechosDePaso_nnn,
    '                                            Carro_nnn, Contenedor_ttt_nnn
    '   [Compl_CartaPorte_FiguraTransporte]      FiguraTransporte_nnn, PartesTransporte_iii_nnn,
    '                                            Domicilio_iii_001
    ' Los lectores pfCartaPorte_* cargan un nodo en sDatos, que reemplaza lo que dejó el anterior, y
    ' regresan True cuando el nodo no está. Reciben las claves de ubicaciones y figuras que comparten
    ' entre sí, si el nodo es visible (bVisible) y la versión de Carta Porte que lo pide (iVersion:
    ' 2, 30 o 31): los grupos son los mismos para todas las versiones.
    '------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Valor de la llave en los datos del nodo: Nothing cuando falta o no trae dato ("" o "-").
    ''' bExiste dice si el dato está.
    ''' </summary>
    Public Function CVTextoCfdiDiccionario(ByVal sDatos As Dictionary(Of String, String), ByVal sLlave As String, Optional ByRef bExiste As Boolean = False) As String
        Dim sValor As String = Nothing
        sDatos.TryGetValue(sLlave, sValor)
        sValor = CVTextoCfdi(sValor)
        bExiste = (sValor IsNot Nothing)
        Return sValor
    End Function

    ''' <summary>
    ''' Número de entradas del grupo sLlave en la sección (sLlave_001, sLlave_002...); 0 si no hay.
    ''' </summary>
    Public Function CVGrupoCantidad(ByVal sArchivoIni As String, ByVal sSeccion As String, ByVal sLlave As String) As Integer
        Dim iCantidad As Integer = 0
        Do While pfwIni_Leer(sArchivoIni, sSeccion, sLlave & "_" & Format(iCantidad + 1, "000"), "") <> ""
            iCantidad += 1
        Loop
        Return iCantidad
    End Function

    ''' <summary>
    ''' Carga en sDatos el nodo sLlave de la sección Compl_CartaPorte_sGrupo. True si no está.
    ''' </summary>
    Private Function pfCartaPorte_Nodo(ByVal sArchivoIni As String, ByVal sGrupo As String, ByVal sLlave As String, ByRef sDatos As Dictionary(Of String, String)) As Boolean
        Dim sValor As String = pfwIni_LeerGrupo(sArchivoIni, "Compl_CartaPorte_" & sGrupo, sLlave, "")
        sDatos.Clear()
        If sValor = "" Then Return True
        For Each sCampo As String In Split(sValor, "||")
            Dim iPos As Integer = InStr(sCampo, "=")
            If iPos > 1 Then sDatos(Trim(Mid(sCampo, 1, iPos - 1))) = Mid(sCampo, iPos + 1)
        Next
        Return False
    End Function

    Private Function NN(ByVal iNumero As Integer) As String
        Return "_" & Format(iNumero, "000")
    End Function

    Public Function pfCartaPorte_DatosGenerales(ByVal sArchivoIni As String, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean, ByVal iVersion As Integer) As Boolean
        If pfCartaPorte_Nodo(sArchivoIni, "DatosGenerales", "Datos", sDatos) Then Return True
        sDatos("Version") = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_DatosGenerales", "Version", "")
        Return False
    End Function

    Public Function pfCartaPorte_Ubicaciones(ByVal sArchivoIni As String, ByVal iUbicacion As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "Ubicaciones", "Ubicaciones" & NN(iUbicacion), sDatos)
    End Function

    Public Function pfCartaPorte_Ubicaciones_Domicilio(ByVal sArchivoIni As String, ByVal iUbicacion As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "Ubicaciones", "Domicilio" & NN(iUbicacion), sDatos)
    End Function

    Public Function pfCartaPorte_MarcanciasTotales(ByVal sArchivoIni As String, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean, ByVal iVersion As Integer) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "Mercancias", "Datos", sDatos)
    End Function

    Public Function pfCartaPorte_Mercancias(ByVal sArchivoIni As String, ByVal iMercancia As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean, ByVal iVersion As Integer) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "Mercancias", "Mercancias" & NN(iMercancia), sDatos)
    End Function

    Public Function pfCartaPorte_Mercancias_Pedimentos(ByVal sArchivoIni As String, ByVal iMercancia As Integer, ByVal iPedimento As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean, ByVal iVersion As Integer) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "Mercancias", "Pedimentos" & NN(iMercancia) & NN(iPedimento), sDatos)
    End Function

    Public Function pfCartaPorte_Mercancias_GuiasIdentificacion(ByVal sArchivoIni As String, ByVal iMercancia As Integer, ByVal iGuia As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "Mercancias", "GuiasIdentificacion" & NN(iMercancia) & NN(iGuia), sDatos)
    End Function

    Public Function pfCartaPorte_Mercancias_CantTrans(ByVal sArchivoIni As String, ByVal iMercancia As Integer, ByVal iCantTrans As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "Mercancias", "CantTrans" & NN(iMercancia) & NN(iCantTrans), sDatos)
    End Function

    ''' <summary>
    ''' Detalle de la mercancía: la última entrada de su grupo (iCantidad).
    ''' </summary>
    Public Function pfCartaPorte_Mercancias_DetalleMercancia(ByVal sArchivoIni As String, ByVal iMercancia As Integer, ByVal iCantidad As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "Mercancias", "DetalleMercancia" & NN(iMercancia) & NN(iCantidad), sDatos)
    End Function

    Public Function pfCartaPorte_AutotransporteFederal(ByVal sArchivoIni As String, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "AutotransporteFederal", "Datos", sDatos)
    End Function

    Public Function pfCartaPorte_AutotransporteFederal_IdentificacionVehicular(ByVal sArchivoIni As String, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean, ByVal iVersion As Integer) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "AutotransporteFederal", "IdentificacionVehicular", sDatos)
    End Function

    Public Function pfCartaPorte_AutotransporteFederal_Seguros(ByVal sArchivoIni As String, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "AutotransporteFederal", "Seguros", sDatos)
    End Function

    Public Function pfCartaPorte_AutotransporteFederal_Remolque(ByVal sArchivoIni As String, ByVal iRemolque As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "AutotransporteFederal", "Remolque" & NN(iRemolque), sDatos)
    End Function

    Public Function pfCartaPorte_TransporteMaritimo(ByVal sArchivoIni As String, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean, ByVal iVersion As Integer) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "TransporteMaritimo", "Datos", sDatos)
    End Function

    Public Function pfCartaPorte_TransporteMaritimo_Contenedor(ByVal sArchivoIni As String, ByVal iContenedor As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean, ByVal iVersion As Integer) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "TransporteMaritimo", "Contenedor" & NN(iContenedor), sDatos)
    End Function

    Public Function pfCartaPorte_TransporteAereo(ByVal sArchivoIni As String, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "TransporteAereo", "Datos", sDatos)
    End Function

    Public Function pfCartaPorte_TransporteFerroviario(ByVal sArchivoIni As String, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "TransporteFerroviario", "Datos", sDatos)
    End Function

    Public Function pfCartaPorte_TransporteFerroviario_DerechosDePaso(ByVal sArchivoIni As String, ByVal iDerecho As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "TransporteFerroviario", "DerechosDePaso" & NN(iDerecho), sDatos)
    End Function

    Public Function pfCartaPorte_TransporteFerroviario_Carro(ByVal sArchivoIni As String, ByVal iCarro As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "TransporteFerroviario", "Carro" & NN(iCarro), sDatos)
    End Function

    Public Function pfCartaPorte_TransporteFerroviario_Carro_Contenedor(ByVal sArchivoIni As String, ByVal iCarro As Integer, ByVal iContenedor As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "TransporteFerroviario", "Contenedor" & NN(iCarro) & NN(iContenedor), sDatos)
    End Function

    Public Function pfCartaPorte_FiguraTransporte(ByVal sArchivoIni As String, ByVal iFigura As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "FiguraTransporte", "FiguraTransporte" & NN(iFigura), sDatos)
    End Function

    Public Function pfCartaPorte_FiguraTransporte_ParteTransporte(ByVal sArchivoIni As String, ByVal iFigura As Integer, ByVal iParte As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "FiguraTransporte", "PartesTransporte" & NN(iFigura) & NN(iParte), sDatos)
    End Function

    Public Function pfCartaPorte_FiguraTransporte_Domicilio(ByVal sArchivoIni As String, ByVal iFigura As Integer, ByRef sKeyUbicacion() As String, ByRef sKeyFiguraTransporte() As String, ByRef sDatos As Dictionary(Of String, String), ByVal bVisible As Boolean) As Boolean
        Return pfCartaPorte_Nodo(sArchivoIni, "FiguraTransporte", "Domicilio" & NN(iFigura) & NN(1), sDatos)
    End Function
#End Region

End Module
End Namespace
