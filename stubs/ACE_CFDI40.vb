' Stand-in for the maker's ACE_CFDI40 library (the CFDI 4.0 model): the complement flags and
' CFDI_CreaComplemento in the form that takes the complement's namespace URL (withholdings).
Imports System.Xml

Namespace ACE_CFDI40

    Public Class ACE_CFDIv40

        ''' <summary>
        ''' Complementos del comprobante 4.0, con los mismos bits que los de 3.3.
        ''' </summary>
        <Flags>
        Public Enum Complementos As Integer
            Ninguno = 0
            Complemento_Nomina = 1 << 0
            ImpuestosLocales = 1 << 1
            PorCuentadeTerceros = 1 << 2
            InstEducativas = 1 << 3
            Pagos = 1 << 4
            ComercioExterior = 1 << 5
            ParcialesConstruccion = 1 << 6
            LeyendasFiscales = 1 << 7
            NotariosPublicos = 1 << 13
            VehiculoUsado = 1 << 14
            INE = 1 << 20
            CartaPorte = &H80000000
        End Enum

        ''' <summary>
        ''' Serializa un complemento de retenciones cuyo namespace es sUrl. Como en los esquemas del
        ''' SAT, el xsd está en sUrl/&lt;nombre&gt;.xsd y el prefijo es el último tramo de sUrl.
        ''' </summary>
        Public Shared Function CFDI_CreaComplemento(sUrl As String, complemento As Object, ByRef schema As String) As XmlElement
            Dim sNombre = sUrl.Substring(sUrl.LastIndexOf("/"c) + 1)
            Return ACE_Util.XmlComplemento.Crea(complemento, sNombre, sUrl & "/" & sNombre & ".xsd", schema)
        End Function

    End Class

End Namespace
