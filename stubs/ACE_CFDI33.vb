' Stand-in for the maker's ACE_CFDI33 library (the CFDI 3.3 model): the complement flags and
' names, and CFDI_CreaComplemento, which serializes a complement with SAT's prefix and schema.
Imports System.Xml

Namespace ACE_CFDI33

    Public Class ACE_CFDIv33

        ''' <summary>
        ''' Complementos del comprobante, uno por bit.
        ''' </summary>
        <Flags>
        Public Enum Complementos As Integer
            Ninguno = 0
            Complemento_Nomina = 1 << 0
            ImpuestosLocales = 1 << 1
            PorCuentadeTerceros = 1 << 2
            InstEducativas = 1 << 3
            Donatarias = 1 << 8
            Pagos = 1 << 4
            ComercioExterior = 1 << 5
            ParcialesConstruccion = 1 << 6
            LeyendasFiscales = 1 << 7
            NotariosPublicos = 1 << 13
            VehiculoUsado = 1 << 14
            INE = 1 << 20
            CartaPorte = &H80000000
        End Enum

        Public Enum CFDI_Complementos
            Nomina
            ImpuestosLocales
            PorCuentadeTerceros
            InstEducativas
            Donatarias
            Pagos
            ComercioExterior
            ParcialesConstruccion
            LeyendasFiscales
            NotariosPublicos
            VehiculoUsado
            INE
            CartaPorte
        End Enum

        Private Const SITIO As String = "http://www.sat.gob.mx/sitio_internet/cfd/"

        ''' <summary>
        ''' Serializa el complemento y deja en schema su par "namespace xsd".
        ''' </summary>
        Public Shared Function CFDI_CreaComplemento(tipo As CFDI_Complementos, complemento As Object, ByRef schema As String) As XmlElement
            Dim sPrefijo As String, sXsd As String
            Select Case tipo
                Case CFDI_Complementos.Nomina : sPrefijo = "nomina12" : sXsd = "nomina/nomina12.xsd"
                Case CFDI_Complementos.ImpuestosLocales : sPrefijo = "implocal" : sXsd = "implocal/implocal.xsd"
                Case CFDI_Complementos.PorCuentadeTerceros : sPrefijo = "terceros" : sXsd = "terceros/terceros11.xsd"
                Case CFDI_Complementos.InstEducativas : sPrefijo = "iedu" : sXsd = "iedu/iedu.xsd"
                Case CFDI_Complementos.Donatarias : sPrefijo = "donat" : sXsd = "donat/donat11.xsd"
                Case CFDI_Complementos.Pagos : sPrefijo = "pago10" : sXsd = "Pagos/Pagos10.xsd"
                Case CFDI_Complementos.ComercioExterior : sPrefijo = "cce11" : sXsd = "ComercioExterior11/ComercioExterior11.xsd"
                Case CFDI_Complementos.ParcialesConstruccion : sPrefijo = "servicioparcial" : sXsd = "servicioparcialconstruccion/servicioparcialconstruccion.xsd"
                Case CFDI_Complementos.LeyendasFiscales : sPrefijo = "leyendasFisc" : sXsd = "leyendasFiscales/leyendasFisc.xsd"
                Case CFDI_Complementos.NotariosPublicos : sPrefijo = "notariospublicos" : sXsd = "notariospublicos/notariospublicos.xsd"
                Case CFDI_Complementos.VehiculoUsado : sPrefijo = "vehiculousado" : sXsd = "vehiculousado/vehiculousado.xsd"
                Case CFDI_Complementos.INE : sPrefijo = "ine" : sXsd = "ine/ine11.xsd"
                Case Else
                    ' Carta Porte 2.0, 3.0 o 3.1: la versión la dice el namespace del objeto
                    Dim sNs = CType(Attribute.GetCustomAttribute(complemento.GetType(), GetType(Serialization.XmlRootAttribute)), Serialization.XmlRootAttribute).Namespace
                    sXsd = sNs.Substring(sNs.LastIndexOf("/"c) + 1)
                    sPrefijo = LCase(sXsd)
                    sXsd = "CartaPorte/" & sXsd & ".xsd"
            End Select
            Return ACE_Util.XmlComplemento.Crea(complemento, sPrefijo, SITIO & sXsd, schema)
        End Function

    End Class

End Namespace
