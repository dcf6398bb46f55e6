' Stand-in for Windows' GDI font lookup, which PDFsharp uses and which fails on Mono: resolves the
' fonts the PDF asks for (Arial and any other) to Debian's fonts-liberation files.
Imports System.IO
Imports PdfSharp.Fonts

Public Class FuentesLiberation
    Implements IFontResolver

    Private Const CARPETA As String = "/usr/share/fonts/truetype/liberation/"

    Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Dim sEstilo = If(isBold, "Bold", "") & If(isItalic, "Italic", "")
        Return New FontResolverInfo("LiberationSans-" & If(sEstilo = "", "Regular", sEstilo))
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
        Return File.ReadAllBytes(CARPETA & faceName & ".ttf")
    End Function
End Class
