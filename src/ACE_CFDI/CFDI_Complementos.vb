Namespace ACE_CFDI.CFDI_Complementos

    ''' <summary>
    ''' Namespaces de los complementos de retenciones que se arman desde el JSON del INI.
    ''' </summary>
    Public Module modCFDI_Complementos
        Public Const URL_DIVIDENDOS As String = "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos"
        Public Const URL_PAGOSAEXTRANJEROS As String = "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros"
    End Module

End Namespace
