Namespace ACE_CFDI
Partial Module modCFD

    ' Banderas que pfrCFDIv33_Comprobante toma del INI y lee más adelante en la misma llamada
    Private boPorCuentaTerceros As Boolean
    Private boCompl_IEDU As Boolean
    Private boPedimentoAduanal As Boolean
    Private boComplAA As Boolean
    Private boImpLocales As Boolean
    Private boNomina_11 As Boolean
    Private boNomina_12 As Boolean
    Private boNotarios As Boolean
    Private boCompl_INE As Boolean
    Private boCompl_CE As Boolean
    Private boCompl_COC As Boolean
    Private boCompl_Donat As Boolean
    Private boCompl_LeyFiscal As Boolean
    Private boCompl_CartaPorte As Boolean
    Private boCompl_CartaPorte30 As Boolean
    Private boCompl_CartaPorte31 As Boolean
    Private boPA_CFDI As Boolean

    ''' <summary>
    ''' CONCEPTO/PorCuentaTerceros&lt;n&gt; (campos separados por "||") como un registro de 23 campos
    ''' separados por "|": versión, RFC, nombre, los 10 del domicilio fiscal, dos retenciones
    ''' (impuesto, importe) y dos traslados (impuesto, tasa, importe). Los que falten al final quedan
    ''' vacíos. "" cuando no hay datos.
    ''' </summary>
    Private Function pfCFD_Datos_PorCuentaTerceros(ByVal sValor As String) As String
        If CVTextoCfdi(sValor) Is Nothing Then Return ""
        Dim sCampos As New List(Of String)(Split(sValor, "||"))
        Do While sCampos.Count < 23
            sCampos.Add("")
        Loop
        Return String.Join("|", sCampos)
    End Function

    ''' <summary>
    ''' Guarda los datos del timbre del CFDI 3.3 en el INI, como pfrCFDIv40_TimbreFiscal.
    ''' </summary>
    Private Function pfrCFDIv33_TimbreFiscal(ByVal comprobante As ACE_CFDI33.Comprobante, ByVal timbre As ACE_CFDI33.TimbreFiscalDigital, ByRef sError As String) As Boolean
        Return pfrCFDIv40_TimbreFiscal(Nothing, timbre, sError)
    End Function

End Module
End Namespace
