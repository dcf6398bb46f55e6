' Detects and rewrites text that contains UTF-8 style multi-character sequences, and also defines
' small helpers for identifiers and ID/name pairs. isUTF8 only reports whether the input contains
' any entry from a fixed pattern list. DecodeUTF8 and Utf8Iso each rewrite text on their own. None
' of these functions calls another, so a caller decides whether to test before converting.
' NuevoUUID builds identifiers from a fresh Guid, and ComboList and ComboListStr hold an ID and a
' name, with integer or string IDs.
Imports System.Web
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports ACE_CFDI
Imports Newtonsoft.Json
Imports System.IO.Compression

Namespace ACE_CFDI
Partial Module modACE_Comun

#Region "Valida y decodifica UTF8"
    Friend Function isUTF8(ByVal ptstr As String)
        Dim i, j As Integer
        Dim arr
        Dim CadErr As String
        Dim sCad As String
        Dim ValUTF8 = False

        CadErr = ""
        ' CadErr becomes the input's character codes joined with "|", such as "65|66|", so that a
        ' pattern missed by the text search can still match by its codes. An empty input leaves
        ' CadErr empty, and the function returns False.
        For i = 1 To Len(ptstr)
            CadErr = CadErr & Asc(Mid(ptstr, i, 1)) & "|"
        Next

        arr = Split("Ã„|Ã…|Ã‡|Ã‰|Ã‘|Ã–|ÃŒ|Ã¡|Ã" & ChrW(&H10) & "|Ã¢|Ã¤|Ã£|Ã¥|Ã§|Ã©|Ã¨|Ãª|Ã«|Ã" & ChrW(&HAD) & "|Ã¬|Ã®|Ã¯|Ã±|Ã³|Ã²|Ã´|Ã¶|Ãµ|Ãº|Ã¹|Ã»|Ã¼|â€|Â°|Â¢|Â£|Â§|â€¢|Â¶|ÃŸ|Â®|Â©|â„¢|Â´|Â¨|â‰|Ã†|Ã˜|âˆž|Â±|â‰¤|â‰¥|Â¥|Âµ|âˆ‚|âˆ‘|âˆ" & ChrW(&H8F) & "|Ï€|âˆ«|Âª|Âº|Î©|Ã¦|Ã¸|Â¿|Â¡|Â¬|âˆš|Æ’|â‰ˆ|âˆ†|Â«|Â»|â€¦|Â" & ChrW(&H10) & "|Ã€|Ãƒ|Ã•|Å’|Å|â€""" & _
            "|â€" & _
            "|â€œ|â€" & ChrW(&H9D) & "|â€˜|â€™|Ã·|â—Š|Ã¿|Å¸|â" & ChrW(&H81) & "„|â‚¬|â€¹|â€º|ï¬" & ChrW(&H81) & "|ï¬‚|â€¡|Â·|â€š|â€ž|â€°|Ã‚|Ãš|Ã" & ChrW(&H81) & "|Ã‹|Ãˆ|Ã" & ChrW(&H8D) & "|ÃŽ|Ã" & ChrW(&H8F) & "|ÃŒ|Ã" & _
            "|Ã" & _
            "|ï£¿|Ã’|Ãš|Ã›|Ã™|Ä±|Ë†|Ëœ|Â¯|Ë˜|Ë™|Ëš|Â¸|Ë" & ChrW(&H9D) & "|Ë›|Ë‡|Å" & ChrW(&H10) & "|Å¡|Â¦|Â²|Â³|Â¹|Â¼|Â½|Â¾|Ã" & ChrW(&H90) & "|Ã—|Ã" & ChrW(&H9D) & "|Ãž|Ã°|Ã½|Ã¾|â‰|âˆž|â‰¤|â‰¥|âˆ‚|âˆ‘|âˆ" & ChrW(&H8F) & "|Ï€|âˆ«|Î©|âˆš|â‰ˆ|âˆ†|â—Š|â" & ChrW(&H81) & "„|ï¬" & ChrW(&H81) & "|ï¬‚|ï£¿|Ä±|Ë˜|Ë™|Ëš|Ë" & ChrW(&H9D) & "|Ë›|Ë‡", "|")
        ' The scan stops at the first pattern found, either as text with a case-insensitive
        ' compare or as its own code sequence inside CadErr.
        If UBound(arr) > 0 Then
            i = 0
            Do While Not ValUTF8 And i <= UBound(arr)
                If InStr(1, ptstr, arr(i), CompareMethod.Text) > 0 Then ValUTF8 = True
                If Not ValUTF8 Then
                    sCad = ""
                    For j = 1 To Len(arr(i))
                        sCad = sCad & Asc(Mid(arr(i), j, 1)) & "|"
                    Next
                    If InStr(1, CadErr, sCad) > 0 Then ValUTF8 = True
                End If
                i = i + 1
            Loop
        End If
        isUTF8 = ValUTF8
    End Function

    Function DecodeUTF8(s)
        Dim i, j, u
        ' The space acts as a sentinel: the continuation loop stops before the last character, so
        ' a sequence at the end of s cannot run past the real text. The space stays in the
        ' returned value.
        s = s & " "
        i = 1
        Do While i <= Len(s)
            u = Asc(Mid(s, i, 1))
            If u And 128 Then
                j = 1
                ' j counts the lead character plus each following character whose top two bits are
                ' 10, meaning its code And 192 equals 128.
                Do While i + j < Len(s)
                    If (Asc(Mid(s, i + j, 1)) And 192) <> 128 Then Exit Do
                    j = j + 1
                Loop
                ' Only a two-character sequence with a 110xxxxx lead is decoded, as the
                ' continuation code plus 64 when the lead is odd. For example, lead 195 with
                ' continuation 169 gives 169 + 64 = 233. Longer or malformed sequences become code
                ' 191.
                If j = 2 And (u And 224) = 192 Then
                    u = Asc(Mid(s, i + 1, 1)) + 64 * (u And 1)
                Else
                    u = 191
                End If
                ' The j characters collapse into one, so i + 1 next points at the character that
                ' followed the sequence.
                s = Left(s, i - 1) & Chr(u) & Mid(s, i + j)
            End If
            i = i + 1
        Loop
        DecodeUTF8 = s
    End Function

    Friend Function Utf8Iso(ByVal vsStr As String)
        Dim sRegresa As String

        ' The Replace calls run innermost first, so the pairs are applied in the order listed and
        ' each later pair sees the earlier results. Replace compares case-sensitively here.
        sRegresa = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(vsStr, "Ã§", "ç"), "ä§", "ç"), "Ã©", "é"), "ä©", "é"), "Ã¨", "è"), "ä¨", "è"), "Ãª", "ê"), "äª", "ê"), "Ã«", "ë"), "ä«", "ë"), "ÃŠ", "Ê"), "äŠ", "Ê"), "Ã‹", "Ë"), "ä‹", "Ë"), "Ã®", "î"), "ä®", "î"), "Ã¯", "ï"), "ä¯", "ï"), "Ã¬", "ì"), "ÃŽ", "Î"), "äŽ", "Î"), "Ã²", "ò"), "ä²", "ò"), "Ã´", "ô"), "ä´", "ô"), "Ã¶", "ö"), "ä¶", "ö"), "Ãµ", "õ"), "Ã³", "ó"), "Ã¸", "ø"), "äµ", "õ"), "ä³", "ó"), "ä¸", "ø"), "Ã""", "Ô"), "ä""", "Ô"), "Ã–", "Ö"), "ä–", "Ö"), "Ã ", "à"), "ä ", "à"), "Ã¢", "â"), "ä¢", "â"), "Ã¤", "ä"), "ä¤", "ä"), "Ã¥", "å"), "ä¥", "å"), "Ã‚", "Â"), "ä‚", "Â"), "Ã„", "Ä"), "ä„", "Ä"), "Ã¹", "ù"), "Ã»", "û"), "Ã¼", "ü"), "ä¼", "ü"), "Ã›", "Û"), "Ãœ", "Ü"), "ä¹", "ù"), "ä»", "û"), "ä¼", "ü"), "ä¼", "ü"), "ä›", "Û"), "äœ", "Ü"), "Ã²", "ñ"), "Ã±", "ñ")
        Return sRegresa
    End Function
#End Region

    Public Function NuevoUUID(ByVal sConstante As String) As String

        Dim oUUID As Guid
        Dim sUUID As String = ""

        oUUID = Guid.NewGuid
        If String.IsNullOrEmpty(sConstante) Then
            sUUID = oUUID.ToString
        Else
            ' The prefix overwrites the Guid's first characters and keeps the 36-character length:
            ' "ABC" gives "ABC" followed by the Guid from index 3. A prefix longer than 36
            ' characters makes Substring throw.
            sUUID = sConstante & oUUID.ToString.Substring(sConstante.Length())
        End If
        NuevoUUID = sUUID

    End Function

    ''' <summary>
    ''' Pairs an integer ID with a name through read/write properties and stores the values exactly
    ''' as given.
    ''' </summary>
    Public Class ComboList
        Private mID As Integer
        Private mName As String

        Public Sub New(ByVal id As Integer, ByVal name As String)
            mID = id
            mName = name
        End Sub

        Public Property ID() As Integer
            Get
                Return (mID)
            End Get
            Set(ByVal Value As Integer)
                mID = Value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return (mName)
            End Get
            Set(ByVal Value As String)
                mName = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the same pairing as ComboList, but with a string ID.
    ''' </summary>
    Public Class ComboListStr
        Private mID As String
        Private mName As String

        Public Sub New(ByVal id As String, ByVal name As String)
            mID = id
            mName = name
        End Sub

        Public Property ID() As String
            Get
                Return (mID)
            End Get
            Set(ByVal Value As String)
                mID = Value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return (mName)
            End Get
            Set(ByVal Value As String)
                mName = Value
            End Set
        End Property
    End Class

End Module
End Namespace
