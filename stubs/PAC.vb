' Stand-in for the stamping service (PAC). It checks the seal of the comprobante against its
' certificate and returns a Timbre Fiscal Digital 1.1 with a new UUID, the stamping time, and a
' SelloSAT signed with a key of its own, made when the program starts.
Imports System.Xml
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Namespace ACE_Util

    Friend Module PAC

        Private Const NS_TFD As String = "http://www.sat.gob.mx/TimbreFiscalDigital"
        ' Identidad del PAC de prueba
        Private Const RFC_PAC As String = "AAA010101AAA"
        Private Const CERTIFICADO_PAC As String = "00001000000000000001"

        Private ReadOnly llavePAC As AsymmetricCipherKeyPair = NuevaLlave()

        Private Function NuevaLlave() As AsymmetricCipherKeyPair
            Dim generador As New RsaKeyPairGenerator
            generador.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
            Return generador.GenerateKeyPair()
        End Function

        ''' <summary>
        ''' Revisa el sello del comprobante con su certificado y llena el timbre.
        ''' </summary>
        Friend Sub Timbrar(raiz As XmlElement, sCadena As String, cer As Byte(), timbre As Timbre)
            Dim certificado = New X509CertificateParser().ReadCertificate(cer)
            Dim sSello = raiz.GetAttribute("Sello")
            If Not CFDI_Sellado.FirmaValida(certificado.GetPublicKey(), sCadena, sSello) Then
                Throw New Exception("El sello del comprobante no corresponde a su certificado")
            End If
            timbre.Version = "1.1"
            timbre.UUID = Guid.NewGuid().ToString().ToUpper()
            timbre.FechaTimbrado = Now.ToString("yyyy-MM-ddTHH:mm:ss")
            timbre.RfcProvCertif = RFC_PAC
            timbre.SelloCFD = sSello
            timbre.NoCertificadoSAT = CERTIFICADO_PAC
            timbre.SelloSAT = CFDI_Sellado.Firma(llavePAC.Private, CadenaTimbre(timbre))
        End Sub

        ''' <summary>
        ''' Cadena original del timbre: "||Version|UUID|FechaTimbrado|RfcProvCertif|SelloCFD|NoCertificadoSAT||".
        ''' </summary>
        Friend Function CadenaTimbre(timbre As Timbre) As String
            Return String.Join("|", "|", timbre.Version, timbre.UUID, timbre.FechaTimbrado, timbre.RfcProvCertif, timbre.SelloCFD, timbre.NoCertificadoSAT, "|")
        End Function

        Friend Function Nodo(doc As XmlDocument, timbre As Timbre) As XmlElement
            Dim tfd = doc.CreateElement("tfd", "TimbreFiscalDigital", NS_TFD)
            tfd.SetAttribute("schemaLocation", CFDI_Sellado.XSI, NS_TFD & " http://www.sat.gob.mx/sitio_internet/cfd/TimbreFiscalDigital/TimbreFiscalDigitalv11.xsd")
            For Each sAtributo In {"Version", "UUID", "FechaTimbrado", "RfcProvCertif", "SelloCFD", "NoCertificadoSAT", "SelloSAT"}
                tfd.SetAttribute(sAtributo, CStr(GetType(Timbre).GetField(sAtributo).GetValue(timbre)))
            Next
            Return tfd
        End Function

    End Module

End Namespace
