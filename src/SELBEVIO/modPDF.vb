Imports System.Data.Odbc
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf


Namespace SELBEVIO
Partial Module modPDF
    ''' <summary>
    ''' Module-level Dim fields are private to the module, so this and the flags below are shared
    ''' across every partial file of modPDF but hidden outside it.
    ''' </summary>
    Dim sCFDI_Version As String

    ''' <summary>
    ''' Calls a native routine in QRCodeLib.dll, passing both arguments as strings by value.
    ''' </summary>
    Private Declare Sub FastQRCode Lib "QRCodeLib.dll" (ByVal texto As String, ByVal FileName As String)

    ''' <summary>
    ''' Almacena el espaciado entre las lineas
    ''' </summary>
    Dim dEspaciado As Double = 0.3

    ''' <summary>
    ''' Define en que pagina nos encontramos
    ''' </summary>
    Dim iPagina As Integer = 1

    Dim boNomina_12 As Boolean = False
    Dim boPA_CFDI As Boolean = False
    Dim boRE_CFDI As Boolean = False
    Dim boCFDI33 As Boolean = False
    Dim boCFDI40 As Boolean = False
    Dim sMilesF As String = "MilesF"

End Module
End Namespace
