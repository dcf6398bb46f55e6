' Stand-in for the maker's ACE_Util library: the CSD data (Certificado), reading a .cer file
' (SelloDigital.leerCER), the configuration of the XSLT used for the cadena original, and the
' serialization of a complement into the XmlElement that goes into cfdi:Complemento.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Serialization

Namespace ACE_Util

    ''' <summary>
    ''' Datos del Certificado de Sello Digital (CSD): ubicación, archivos y datos leídos del .cer.
    ''' </summary>
    Public Class Certificado
        Public Ubic As String
        Public Cer As String
        Public Key As String
        Public Contraseña As String
        Public Inicio As String
        Public Terminacion As String
        Public Serie As String
        Public Numero As String
    End Class

    Public Class SelloDigital
        ''' <summary>
        ''' Lee del .cer (DER) el inicio y fin de vigencia (como los da openssl: "Mar 05 10:20:30 2024
        ''' GMT"), el número de serie en hexadecimal y el número de certificado, que en los
        ''' certificados del SAT son los dígitos ASCII del número de serie.
        ''' </summary>
        Public Shared Sub leerCER(sArchivoCer As String, ByRef sInicioVigencia As String, ByRef sFinVigencia As String,
                                  ByRef sNumSerie As String, ByRef sNumero As String)
            Dim cer As New X509Certificate2(File.ReadAllBytes(sArchivoCer))
            Dim ci = Globalization.CultureInfo.InvariantCulture
            sInicioVigencia = cer.NotBefore.ToUniversalTime().ToString("MMM dd HH:mm:ss yyyy", ci) & " GMT"
            sFinVigencia = cer.NotAfter.ToUniversalTime().ToString("MMM dd HH:mm:ss yyyy", ci) & " GMT"
            sNumSerie = cer.SerialNumber
            Dim serie As New Text.StringBuilder
            For i As Integer = 0 To sNumSerie.Length - 2 Step 2
                serie.Append(ChrW(Convert.ToInt32(sNumSerie.Substring(i, 2), 16)))
            Next
            sNumero = serie.ToString()
        End Sub
    End Class

    ''' <summary>
    ''' De dónde se toma la hoja XSLT del SAT para la cadena original.
    ''' </summary>
    Public Enum ManejoXslt
        Internet
        Local
    End Enum

    Public Class CFDI_Configuracion
        Public Xlst As ManejoXslt = ManejoXslt.Internet
    End Class

    ''' <summary>
    ''' Serializa un complemento (clase XmlSerializer con su XmlRoot) en un XmlElement con el prefijo
    ''' dado, y entrega en schema el par "namespace xsd" del complemento.
    ''' </summary>
    Public Module XmlComplemento
        Public Function Crea(complemento As Object, sPrefijo As String, sXsd As String, ByRef schema As String) As XmlElement
            Dim raiz = CType(Attribute.GetCustomAttribute(complemento.GetType(), GetType(XmlRootAttribute)), XmlRootAttribute)
            Dim espacios As New XmlSerializerNamespaces
            espacios.Add(sPrefijo, raiz.Namespace)
            schema = raiz.Namespace & " " & sXsd
            Return Serializa(complemento, espacios).DocumentElement
        End Function

        ''' <summary>
        ''' El objeto serializado, con sus prefijos, en un XmlDocument nuevo.
        ''' </summary>
        Friend Function Serializa(objeto As Object, espacios As XmlSerializerNamespaces) As XmlDocument
            Dim doc As New XmlDocument
            Using w = doc.CreateNavigator().AppendChild()
                Call New XmlSerializer(objeto.GetType()).Serialize(w, objeto, espacios)
            End Using
            Return doc
        End Function
    End Module

End Namespace
