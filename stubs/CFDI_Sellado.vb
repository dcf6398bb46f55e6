' Stand-in for the sealing done inside the maker's libraries (ACE_CFDI33, ACE_CFDI40, ACE_Timbrado):
' serializes the document, makes its cadena original with the stand-in of SAT's XSLT, seals it
' with the CSD (SHA256withRSA over the encrypted PKCS#8 .key, via BouncyCastle), has it stamped
' by the PAC stand-in and saves the XML.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Xsl
Imports Org.BouncyCastle.Security

Namespace ACE_Util

    ''' <summary>
    ''' Datos del Timbre Fiscal Digital 1.1 que devuelve el PAC.
    ''' </summary>
    Public Class Timbre
        Public Version As String
        Public UUID As String
        Public FechaTimbrado As String
        Public RfcProvCertif As String
        Public SelloCFD As String
        Public NoCertificadoSAT As String
        Public SelloSAT As String
    End Class

    Friend Module CFDI_Sellado

        Friend Const XSI As String = "http://www.w3.org/2001/XMLSchema-instance"

        ''' <summary>
        ''' Arma, sella y (con boTimbrado) timbra el comprobante, y lo guarda en sNomArchivo. False con
        ''' advertencias cuando algo falla.
        ''' </summary>
        Friend Function CreaXML(oComprobante As Object, sPrefijo As String, certificado As Certificado, sNomArchivo As String,
                                boTimbrado As Boolean, complementoXML As List(Of XmlElement), xsiSchemaLocation As String,
                                configuracion As CFDI_Configuracion, timbre As Timbre,
                                ByRef cadenaOriginal As String, ByRef advertencias As String) As Boolean
            Try
                advertencias = "Error al armar el XML del comprobante"
                Dim sNs = CType(Attribute.GetCustomAttribute(oComprobante.GetType(), GetType(XmlRootAttribute)), XmlRootAttribute).Namespace
                Dim espacios As New XmlSerializerNamespaces
                espacios.Add(sPrefijo, sNs)
                espacios.Add("xsi", XSI)
                Dim doc = XmlComplemento.Serializa(oComprobante, espacios)
                Dim raiz = doc.DocumentElement
                raiz.SetAttribute("schemaLocation", XSI, xsiSchemaLocation)
                If Complemento(raiz, sPrefijo, sNs, False) Is Nothing AndAlso complementoXML IsNot Nothing AndAlso complementoXML.Count > 0 Then
                    Dim nodo = Complemento(raiz, sPrefijo, sNs, True)
                    For Each el In complementoXML
                        nodo.AppendChild(doc.ImportNode(el, True))
                    Next
                End If

                advertencias = "Error al leer el certificado del CSD"
                Dim cer = File.ReadAllBytes(Path.Combine(certificado.Ubic, certificado.Cer))
                If raiz.GetAttribute("NoCertificado") = "" Then raiz.SetAttribute("NoCertificado", certificado.Numero)
                raiz.SetAttribute("Certificado", Convert.ToBase64String(cer))

                advertencias = "Error al generar la cadena original (XSLT " & configuracion.Xlst.ToString() & ")"
                cadenaOriginal = CadenaDe(doc)

                advertencias = "Error al sellar el comprobante con la llave del CSD"
                Dim llave = PrivateKeyFactory.DecryptKey(certificado.Contraseña.ToCharArray(), File.ReadAllBytes(Path.Combine(certificado.Ubic, certificado.Key)))
                raiz.SetAttribute("Sello", Firma(llave, cadenaOriginal))

                If boTimbrado Then
                    advertencias = "Error al timbrar el comprobante"
                    PAC.Timbrar(raiz, cadenaOriginal, cer, timbre)
                    Complemento(raiz, sPrefijo, sNs, True).AppendChild(PAC.Nodo(doc, timbre))
                End If

                advertencias = "Error al guardar el XML en " & sNomArchivo
                doc.Save(sNomArchivo)
                advertencias = ""
                Return True
            Catch ex As Exception
                advertencias &= ": " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Nodo Complemento del comprobante; lo agrega al final cuando falta y boCrear.
        ''' </summary>
        Private Function Complemento(raiz As XmlElement, sPrefijo As String, sNs As String, boCrear As Boolean) As XmlElement
            For Each nodo As XmlNode In raiz.ChildNodes
                If nodo.LocalName = "Complemento" AndAlso nodo.NamespaceURI = sNs Then Return CType(nodo, XmlElement)
            Next
            If Not boCrear Then Return Nothing
            Return CType(raiz.AppendChild(raiz.OwnerDocument.CreateElement(sPrefijo, "Complemento", sNs)), XmlElement)
        End Function

        ''' <summary>
        ''' Cadena original del documento con la hoja XSLT (la misma para ManejoXslt Internet y Local:
        ''' no hay red).
        ''' </summary>
        Friend Function CadenaDe(doc As XmlDocument) As String
            Dim xslt As New XslCompiledTransform
            Using r = XmlReader.Create(GetType(CFDI_Sellado).Assembly.GetManifestResourceStream("cadenaoriginal.xslt"))
                xslt.Load(r)
            End Using
            Using sw As New StringWriter
                xslt.Transform(doc, Nothing, sw)
                Return sw.ToString()
            End Using
        End Function

        Friend Function Firma(llave As Org.BouncyCastle.Crypto.AsymmetricKeyParameter, sCadena As String) As String
            Dim firmador = SignerUtilities.GetSigner("SHA256withRSA")
            firmador.Init(True, llave)
            Dim datos = Text.Encoding.UTF8.GetBytes(sCadena)
            firmador.BlockUpdate(datos, 0, datos.Length)
            Return Convert.ToBase64String(firmador.GenerateSignature())
        End Function

        Friend Function FirmaValida(llave As Org.BouncyCastle.Crypto.AsymmetricKeyParameter, sCadena As String, sFirma As String) As Boolean
            Dim verificador = SignerUtilities.GetSigner("SHA256withRSA")
            verificador.Init(False, llave)
            Dim datos = Text.Encoding.UTF8.GetBytes(sCadena)
            verificador.BlockUpdate(datos, 0, datos.Length)
            Return verificador.VerifySignature(Convert.FromBase64String(sFirma))
        End Function

    End Module

End Namespace
