Namespace ACE_CFDI
Partial Module modCFD

    ''' <summary>
    ''' Valor de un campo del INI para un atributo opcional del CFDI: Nothing cuando no hay dato
    ''' ("" o "-"), si no el mismo texto.
    ''' </summary>
    Public Function CVTextoCfdi(ByVal sTexto As String) As String
        If sTexto Is Nothing OrElse sTexto = "" OrElse sTexto = "-" Then Return Nothing
        Return sTexto
    End Function

    ''' <summary>
    ''' True cuando el texto crudo trae un dato que debe escribirse (ni vacío ni "-"), aunque sea "0".
    ''' </summary>
    Public Function CVTextoCfdiEspecificado(ByVal sTexto As String) As Boolean
        Return CVTextoCfdi(sTexto) IsNot Nothing
    End Function

    ''' <summary>
    ''' Agrega al xsi:schemaLocation acumulado el par "namespace xsd" del complemento, una sola vez.
    ''' </summary>
    Public Function CVTextoSchema(ByVal schemaCFDI As String, ByVal schemaActual As String) As String
        If String.IsNullOrEmpty(schemaActual) Then Return schemaCFDI
        If String.IsNullOrEmpty(schemaCFDI) Then Return schemaActual
        If (" " & schemaCFDI & " ").Contains(" " & schemaActual & " ") Then Return schemaCFDI
        Return schemaCFDI & " " & schemaActual
    End Function

End Module
End Namespace
