' Turns text into dates and numbers, and converts Long values to and from strings of binary
' digits. Most date parsers read fields at fixed character positions. CVFecha first rewrites
' free-form Spanish or English text into a day-month-year string. CVDoble builds a numeric string
' by filtering characters, and hands percentages to EvalCM. The functions share no state and can
' be called in any order; several read the current clock.
Namespace ACE_CFDI
Partial Module modACE_Comun
    '********* Construye una fecha a partir de un DateString
    Public Function CVFecha_Certificado(ByVal sFecha_Certificado As String) As Date
        sFecha_Certificado = Trim(sFecha_Certificado)
        ' Expects month, day, time, year and zone at fixed places: month 1-3, day 5-6, hour 8-9,
        ' minute 11-12, second 14-15, year 17-20, zone 22-24. A one-digit day padded with a space
        ' still converts, because CInt ignores the space.
        Dim sMes As String = Mid(sFecha_Certificado, 1, 3)
        Dim iMes As Integer
        Select Case sMes
            Case "Ene", "Jan" : iMes = 1
            Case "Feb" : iMes = 2
            Case "Mar" : iMes = 3
            Case "Abr", "Apr" : iMes = 4
            Case "May" : iMes = 5
            Case "Jun" : iMes = 6
            Case "Jul" : iMes = 7
            Case "Ago", "Aug" : iMes = 8
            Case "Sep" : iMes = 9
            Case "Oct" : iMes = 10
            Case "Nov" : iMes = 11
            Case "Dic", "Dec" : iMes = 12
            Case Else
                ' An unrecognised month prefix falls back to CDate under the current culture.
                ' There is no error handler here, so a string CDate cannot read raises an
                ' exception to the caller.
                Return CDate(sFecha_Certificado)
        End Select
        Dim iDia As Integer = CInt(Mid(sFecha_Certificado, 5, 2))
        Dim iHora As Integer = CInt(Mid(sFecha_Certificado, 8, 2))
        Dim iMinuto As Integer = CInt(Mid(sFecha_Certificado, 11, 2))
        Dim iSegundo As Integer = CInt(Mid(sFecha_Certificado, 14, 2))
        Dim dttRet As DateTime
        dttRet = DateSerial(CInt(Mid(sFecha_Certificado, 17, 4)), iMes, iDia)
        dttRet = dttRet.AddHours(iHora)
        dttRet = dttRet.AddMinutes(iMinuto)
        dttRet = dttRet.AddSeconds(iSegundo)
        ' This is the whole-hour gap between local time and UTC right now. The current offset is
        ' used even when the stamp falls in another daylight-saving period.
        ' The clock is read once: two reads a moment apart can lose an hour to the truncation.
        Dim dttAhora As DateTime = DateTime.Now
        Dim iDifHoraGMT As Double = DateDiff(DateInterval.Hour, dttAhora.ToUniversalTime(), dttAhora)
        ' Only a zone text of exactly GMT triggers the shift to local time; any other zone, or
        ' none, returns the parsed clock time unchanged.
        If Mid(sFecha_Certificado, 22, 3) = "GMT" Then
            dttRet = DateAdd(DateInterval.Hour, iDifHoraGMT, dttRet)
        End If
        Return dttRet
    End Function
    '********* Construye una fecha a partir de un DateString
    Public Function CVFecha(ByVal sFecha As String) As Date
        ' Any failing step is skipped and the code continues. A part that cannot be converted
        ' keeps today's day, month or year from the defaults below.
        On Error Resume Next
        If Trim(sFecha) = "" Then Return Fix(Now())
        If Trim(sFecha) = "-" Then Return DateSerial(2099, 12, 31) '31/diciembre/2099 Aquí defino una fecha de infinito. ¡No elimine esta referencia!
        Dim sFechaAux As String
        ' Defaults come from today, so a date without a year gets the current year.
        Dim iDia As Long = Now.Day
        Dim iMes As Long = Now.Month
        Dim iAno As Long = Now.Year
        Dim iPosicion As Long
        Dim d As Date

        ' Upper-casing first makes the later name replacements case-insensitive.
        sFechaAux = Replace(UCase(sFecha), "LUNES", "")
        sFechaAux = Replace(sFechaAux, "MARTES", "")
        sFechaAux = Replace(sFechaAux, "Miércoles", "")
        sFechaAux = Replace(sFechaAux, "MIÉRCOLES", "")
        sFechaAux = Replace(sFechaAux, "JUEVES", "")
        sFechaAux = Replace(sFechaAux, "VIERNES", "")
        sFechaAux = Replace(sFechaAux, "SÁBADO", "")
        sFechaAux = Replace(sFechaAux, "SABADO", "")
        sFechaAux = Replace(sFechaAux, "DOMINGO", "")

        sFechaAux = Replace(sFechaAux, "MONDAY", "")
        sFechaAux = Replace(sFechaAux, "TUESDAY", "")
        sFechaAux = Replace(sFechaAux, "WEDNESDAY", "")
        sFechaAux = Replace(sFechaAux, "THURSDAY", "")
        sFechaAux = Replace(sFechaAux, "FRIDAY", "")
        sFechaAux = Replace(sFechaAux, "SATURDAY", "")
        sFechaAux = Replace(sFechaAux, "SUNDAY", "")

        sFechaAux = Replace(sFechaAux, ",", "")

        ' " DEL " must go before " DE ", otherwise a stray L would be left behind.
        sFechaAux = Replace(sFechaAux, " DEL ", " ")
        sFechaAux = Replace(sFechaAux, " DE ", " ")
        ' Full month names are replaced before their three-letter forms; in the reverse order
        ' ENERO would become 01RO and MARZO would become 03ZO.
        sFechaAux = Replace(sFechaAux, "ENERO", "01")
        sFechaAux = Replace(sFechaAux, "JANUARY", "01")
        sFechaAux = Replace(sFechaAux, "ENE", "01")
        sFechaAux = Replace(sFechaAux, "JAN", "01")
        sFechaAux = Replace(sFechaAux, "FEBRERO", "02")
        sFechaAux = Replace(sFechaAux, "FEBRUARY", "02")
        sFechaAux = Replace(sFechaAux, "FEB", "02")
        sFechaAux = Replace(sFechaAux, "MARZO", "03")
        sFechaAux = Replace(sFechaAux, "MARCH", "03")
        sFechaAux = Replace(sFechaAux, "MAR", "03")
        sFechaAux = Replace(sFechaAux, "MZO", "03")
        sFechaAux = Replace(sFechaAux, "ABRIL", "04")
        sFechaAux = Replace(sFechaAux, "APRIL", "04")
        sFechaAux = Replace(sFechaAux, "ABR", "04")
        sFechaAux = Replace(sFechaAux, "APR", "04")
        sFechaAux = Replace(sFechaAux, "MAYO", "05")
        sFechaAux = Replace(sFechaAux, "MAY", "05")
        sFechaAux = Replace(sFechaAux, "JUNIO", "06")
        sFechaAux = Replace(sFechaAux, "JUNE", "06")
        sFechaAux = Replace(sFechaAux, "JUN", "06")
        sFechaAux = Replace(sFechaAux, "JULIO", "07")
        sFechaAux = Replace(sFechaAux, "JULY", "07")
        sFechaAux = Replace(sFechaAux, "JUL", "07")
        sFechaAux = Replace(sFechaAux, "AGOSTO", "08")
        sFechaAux = Replace(sFechaAux, "AUGUST", "08")
        sFechaAux = Replace(sFechaAux, "AGO", "08")
        sFechaAux = Replace(sFechaAux, "AUG", "08")
        sFechaAux = Replace(sFechaAux, "SEPTIEMBRE", "09")
        sFechaAux = Replace(sFechaAux, "SEPTEMBER", "09")
        sFechaAux = Replace(sFechaAux, "SEP", "09")
        sFechaAux = Replace(sFechaAux, "OCTUBRE", "10")
        sFechaAux = Replace(sFechaAux, "OCTOBER", "10")
        sFechaAux = Replace(sFechaAux, "OCT", "10")
        sFechaAux = Replace(sFechaAux, "NOVIEMBRE", "11")
        sFechaAux = Replace(sFechaAux, "NOVEMBER", "11")
        sFechaAux = Replace(sFechaAux, "NOV", "11")
        sFechaAux = Replace(sFechaAux, "DICIEMBRE", "12")
        sFechaAux = Replace(sFechaAux, "DECEMBER", "12")
        sFechaAux = Replace(sFechaAux, "DIC", "12")
        sFechaAux = Replace(sFechaAux, "DEC", "12")

        ' Collapses spaces and turns every separator into a hyphen. For example, "Lunes 5 de marzo
        ' del 2021" becomes "5 03 2021" and then "5-03-2021".
        sFechaAux = Replace(Trim(sFechaAux), "  ", " ")
        sFechaAux = Replace(sFechaAux, "  ", " ")
        sFechaAux = Replace(sFechaAux, " ", "-")
        sFechaAux = Replace(sFechaAux, "/", "-")
        sFechaAux = Replace(sFechaAux, "\", "-")
        sFechaAux = Replace(sFechaAux, "--", "-")

        ' In the hyphenated form the parts are day, month and optional year. With only two parts,
        ' the remainder is the month and the year stays current.
        iPosicion = InStr(1, sFechaAux, "-", 1)
        If iPosicion > 0 Then
            iDia = Mid(sFechaAux, 1, iPosicion - 1)
            sFechaAux = Mid(sFechaAux, iPosicion + 1)
            iPosicion = InStr(1, sFechaAux, "-", 1)
            If iPosicion > 0 Then
                iMes = Mid(sFechaAux, 1, iPosicion - 1)
                sFechaAux = Mid(sFechaAux, iPosicion + 1)
                If Len(sFechaAux) > 0 Then
                    iAno = CLng(sFechaAux)
                End If
            Else
                iMes = sFechaAux
            End If
        ElseIf Len(sFechaAux) >= 3 Then
            iPosicion = Len(sFechaAux)
            iPosicion = IIf(iPosicion = 7 Or iPosicion = 5 Or iPosicion = 3 Or iPosicion = 1, 1, 2)
            iDia = Mid(sFechaAux, 1, iPosicion)
            iMes = Mid(sFechaAux, iPosicion + 1, 2)
            sFechaAux = Mid(sFechaAux, iPosicion + 3)
            ' A year of one to three digits is taken as an offset from 2000. With four or more
            ' digits, only the first four are read.
            If Len(sFechaAux) > 0 And Len(sFechaAux) < 4 Then
                iAno = 2000 + CLng(sFechaAux)
            ElseIf Len(sFechaAux) >= 4 Then
                iAno = CLng(Mid(sFechaAux, 1, 4))
            End If
        Else
            Return Fix(Now())
        End If
        ' DateSerial carries out-of-range months or days into the next period rather than
        ' rejecting them.
        d = DateSerial(iAno, iMes, iDia)
        Return d
    End Function
    '********* Construye una fecha a partir de una cadena de texto de 19 caracteres: AAAA-MM-dd HH:mm:ss
    Public Function CVFechaT(ByVal sFecha As String) As Date
        ' An empty string or "0" yields the default Date value instead of raising an error.
        If sFecha = "" Or sFecha = "0" Then Return Nothing

        ' Fields are read purely by position, so any separator character works between them.
        Dim dttRet As DateTime = DateSerial(CInt(Mid(sFecha, 1, 4)), CInt(Mid(sFecha, 6, 2)), CInt(Mid(sFecha, 9, 2)))
        dttRet = dttRet.AddHours(CInt(Mid(sFecha, 12, 2)))
        dttRet = dttRet.AddMinutes(CInt(Mid(sFecha, 15, 2)))
        dttRet = dttRet.AddSeconds(CInt(Mid(sFecha, 18, 2)))

        Return dttRet
    End Function
    ''' <summary>
    ''' Reads only the year, month and day from the same positions used by CVFechaT (1-4, 6-7,
    ''' 9-10). Any time part is ignored, and empty or "0" gives the default Date.
    ''' </summary>
    Public Function CVFechaAMD(ByVal sFecha As String) As Date
        If sFecha = "" Or sFecha = "0" Then Return Nothing
        Return DateSerial(CInt(Mid(sFecha, 1, 4)), CInt(Mid(sFecha, 6, 2)), CInt(Mid(sFecha, 9, 2)))
    End Function
    '********* Construye una fecha a partir de una cadena de texto de 14 caracteres: AAAAMMDDHHmmss
    Public Function CVFechaTxt(ByVal sFecha As String, Optional boIncHora As Boolean = False) As Date
        If sFecha = "" Or sFecha = "0" Then Return Nothing
        ' Removing separators first lets "2021-03-15 10:20:30" and "20210315102030" both reduce to
        ' the same 14-digit layout.
        sFecha = Replace(sFecha, "_", "", 1, -1, CompareMethod.Text)
        sFecha = Replace(sFecha, "-", "", 1, -1, CompareMethod.Text)
        sFecha = Replace(sFecha, "/", "", 1, -1, CompareMethod.Text)
        sFecha = Replace(sFecha, ":", "", 1, -1, CompareMethod.Text)
        sFecha = Replace(sFecha, " ", "", 1, -1, CompareMethod.Text)
        Dim dtt As DateTime = DateSerial(CInt(Mid(sFecha, 1, 4)), CInt(Mid(sFecha, 5, 2)), CInt(Mid(sFecha, 7, 2)))
        ' Without boIncHora the result is midnight, even when time digits are present.
        If boIncHora Then
            dtt = dtt.AddHours(CInt(Mid(sFecha, 9, 2)))
            dtt = dtt.AddMinutes(CInt(Mid(sFecha, 11, 2)))
            dtt = dtt.AddSeconds(CInt(Mid(sFecha, 13, 2)))
        End If
        Return dtt
    End Function
    '********* Obtiene solo la parte de la fecha, quitando la hora
    Public Function CVFechaF(ByVal fFecha As Date) As Date
        ' The whole part of an OLE Automation date counts days and the fraction holds the time of
        ' day, so dropping the fraction gives midnight.
        Return DateTime.FromOADate(Fix(fFecha.ToOADate))
    End Function
    Public Function CVDoble(ByVal sValor As String) As Double
        On Error Resume Next
        Dim sCaracter As String
        Dim iPos As Long
        Dim sAux As String
        Dim boPuntoDecimal As Boolean = False
        If sValor Is Nothing Or sValor = "-" Or sValor = "" Or sValor = "0" Then Return 0
        ' The result starts as "0" so that a string with no digits still converts; the "0" also
        ' tells the sign check below that nothing has been kept yet.
        sAux = "0"
        For iPos = 1 To Len(sValor)
            sCaracter = Mid(sValor, iPos, 1)
            If sCaracter >= "0" And sCaracter <= "9" Then sAux &= sCaracter
            ' Only the first decimal point is kept: "1.2.3" becomes "01.23", which is 1.23.
            If sCaracter = "." And Not boPuntoDecimal Then
                sAux &= sCaracter
                boPuntoDecimal = True
            End If
            If sCaracter = "%" Then sAux &= sCaracter
            ' A minus sign or opening parenthesis counts only before any other character has been
            ' kept. "$(1,234.50)" becomes "-01234.50", which is -1234.5, while "5-3" becomes
            ' "053", which is 53.
            If (sCaracter = "-" Or sCaracter = "(") And sAux = "0" Then sAux = "-0"
        Next
        If sAux = "." Or sAux = "" Then sAux = "0"
        ' Any kept percent sign sends the cleaned text to EvalCM instead of CDbl.
        If InStr(1, sAux, "%", 1) > 0 Then
            Return EvalCM(sAux, 0)
        Else
            Return CDbl(sAux)
        End If
    End Function
    '********* Convierte una cadena de dígitos binarios a un valor Long
    Public Function CV_ValBinaryToLong(ByVal binary_value As String) As Long
        binary_value = binary_value.Trim().ToUpper()
        If binary_value.StartsWith("&B") Then binary_value = binary_value.Substring(2)
        binary_value = binary_value.Replace(" ", "")
        ' Padding to 64 characters lets the loop always read 16 groups of four bits.
        binary_value = binary_value.PadLeft(64, "0"c)
        Dim sHex As String = ""
        For iGrupo As Integer = 0 To 15
            Dim iFactor As Integer = 1
            Dim iValor As Integer = 0
            ' Within each group the rightmost character has weight 1 and the weights double to the
            ' left. Only the character "1" counts, so "0101" gives 5.
            For iBit As Integer = 3 To 0 Step -1
                If binary_value.Substring(iGrupo * 4 + iBit, 1).Equals("1") Then
                    iValor += iFactor
                End If
                iFactor *= 2
            Next
            sHex &= iValor.ToString("X")
        Next
        ' Sixteen hex digits are parsed as a two's-complement Long, so a leading 1 bit produces a
        ' negative number.
        Return Long.Parse(sHex, Globalization.NumberStyles.HexNumber)
    End Function
    '********* Convierte un valor Long a una cadena de dígitos binarios
    Public Function CV_ValLongToBinary(ByVal long_value As Long, Optional separate_bytes As Boolean = True, Optional iCantChr As Integer = -1) As String
        ' A negative value formats as its 16-digit two's-complement hex, so the bit string shows
        ' all 64 bits.
        Dim sHex As String = long_value.ToString("X")
        sHex = sHex.PadLeft(16, "0"c)
        Dim sRet As String = ""
        For iDigito As Integer = 0 To 15
            Dim iValor As Integer = Integer.Parse(sHex.Substring(iDigito, 1), Globalization.NumberStyles.HexNumber)
            ' The factor runs 8, 4, 2, 1, so each hex digit yields its four bits with the highest
            ' bit first.
            Dim iFactor As Integer = 8
            Dim sBits As String = ""
            For iBit As Integer = 0 To 3
                If (iValor And iFactor) <> 0 Then
                    sBits &= "1"
                Else
                    sBits &= "0"
                End If
                iFactor \= 2
            Next
            sRet &= sBits
        Next
        ' Byte separation gives eight groups of eight bits joined by spaces. iCantChr applies only
        ' when separate_bytes is False.
        If separate_bytes Then
            Dim sAux As String = ""
            For iPos As Integer = 0 To sRet.Length - 8 Step 8
                sAux = sAux & sRet.Substring(iPos, 8) & " "
            Next
            sRet = sAux.Substring(0, sAux.Length - 1)
        ElseIf iCantChr > 0 Then
            ' Leading zeros are cut up to the first 1, and the result is padded back to iCantChr
            ' characters. For example, 5 with iCantChr 8 gives "00000101". For zero, the last "0"
            ' is kept and padded.
            Dim iPosUno As Long = InStr(sRet, "1", CompareMethod.Text)
            If iPosUno = 0 Then iPosUno = sRet.Length
            sRet = Mid(sRet, iPosUno).PadLeft(iCantChr, "0"c)
        End If
        Return sRet
    End Function

End Module
End Namespace
