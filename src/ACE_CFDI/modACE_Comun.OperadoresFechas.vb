' Formats dates as Spanish text or fixed patterns, builds #-delimited date literals for search
' expressions, and inspects condition strings for operators. subCondLastOp scans a condition from
' the right for the last logical, comparison or arithmetic operator and reports its 1-based start
' and length through its ByRef arguments. fpTieneOpCond only answers whether any operator sign or
' AND/OR text appears. pffFecha picks a layout from a type code, and pffFecha_Busq produces the
' delimited literal. The members share no state, and each runs under On Error Resume Next, so a
' failing statement is skipped rather than raised.
Namespace ACE_CFDI
Partial Module modACE_Comun

    ''' <summary>
    ''' Finds the last operator in sCond that lies after lInicioBusq. byTipo selects which kinds
    ''' count: 0 means only AND/OR, and any other value adds comparison signs. A value of 10 also
    ''' adds arithmetic signs, while 15 discards the AND/OR and comparison result and looks only at
    ''' arithmetic signs. When nothing qualifies, lInicioCond returns lInicioBusq and lLenCond
    ''' returns 0.
    ''' </summary>
    Private Sub subCondLastOp(sCond As String, lInicioBusq As Long, _
                              ByRef lLenCond As Long, ByRef lInicioCond As Long, _
                              Optional byTipo As Byte = 0)

        ' A failing statement skips to the next one, so the ByRef outputs keep whatever was last
        ' assigned to them.
        On Error Resume Next

        Dim lInicioCondAux As Long
        Dim lLenCondAux As Long

        ' InStrRev ignores case here and returns the 1-based position of the last occurrence, or 0
        ' if there is none; both results are held before one of them wins.
        lInicioCondAux = InStrRev(sCond, "AND", , vbTextCompare)
        lLenCondAux = InStrRev(sCond, "OR", , vbTextCompare)

        ' AND wins only when it lies after any OR and after lInicioBusq; otherwise OR is tested
        ' against lInicioBusq alone. Example: in 'x>1 AND y<=2' with lInicioBusq 0 there is no OR,
        ' so AND at 5 gives start 5 and length 3.
        If (lInicioCondAux > lLenCondAux Or lLenCondAux = 0) And lInicioCondAux > lInicioBusq Then
            lInicioCond = lInicioCondAux
            lLenCond = 3
        Else
            If lLenCondAux > lInicioBusq Then
                lInicioCond = lLenCondAux
                lLenCond = 2
            Else
                lInicioCond = lInicioBusq
                lLenCond = 0
            End If
        End If

        ' With byTipo 0 the scan ends here, so only AND/OR positions are reported.
        If byTipo = 0 Then Exit Sub

        lInicioCondAux = InStrRev(sCond, "<>", , vbTextCompare)
        lLenCondAux = InStrRev(sCond, "<=", , vbTextCompare)
        Dim lCond3 As Long
        lCond3 = InStrRev(sCond, ">=", , vbTextCompare)

        ' Each two-character comparison replaces the result only if it starts after the current
        ' start. Continuing the example, '<=' at 10 beats AND at 5, giving start 10 and length 2.
        If lInicioCondAux > lInicioCond Then
            lInicioCond = lInicioCondAux
            lLenCond = 2
        End If
        If lLenCondAux > lInicioCond Then
            lInicioCond = lLenCondAux
            lLenCond = 2
        End If
        If lCond3 > lInicioCond Then
            lInicioCond = lCond3
            lLenCond = 2
        End If

        ' Single-character signs are checked after the two-character ones. Any of them found past
        ' the end of the earlier result replaces it with length 1; the "=" of "<=" does not.
        lInicioCondAux = InStrRev(sCond, "=", , vbTextCompare)
        lLenCondAux = InStrRev(sCond, "<", , vbTextCompare)
        lCond3 = InStrRev(sCond, ">", , vbTextCompare)

        ' Continuing the example, '=' at 11 is not past 10 + 1, so '<=' stands; '<' at 10 and '>'
        ' at 2 also lose.
        If lInicioCondAux > lInicioCond + Math.Max(lLenCond - 1, 0) Then
            lInicioCond = lInicioCondAux
            lLenCond = 1
        End If
        If lLenCondAux > lInicioCond + Math.Max(lLenCond - 1, 0) Then
            lInicioCond = lLenCondAux
            lLenCond = 1
        End If
        If lCond3 > lInicioCond + Math.Max(lLenCond - 1, 0) Then
            lInicioCond = lCond3
            lLenCond = 1
        End If

        If byTipo = 10 Or byTipo = 15 Then

            ' Type 15 discards everything found so far, so only arithmetic signs after lInicioBusq
            ' can be reported.
            If byTipo = 15 Then
                lLenCond = 0
                lInicioCond = lInicioBusq
            End If

            ' Two-character pairs come before the single "+" and "-". After that, whichever
            ' position is later decides, past the end of a pair found.
            lInicioCondAux = InStrRev(sCond, "+-", , vbTextCompare)
            lLenCondAux = InStrRev(sCond, "-+", , vbTextCompare)
            lCond3 = InStrRev(sCond, "+", , vbTextCompare)

            ' Example: in 'a+-b' the pair '+-' at 2 gives length 2; the lone '+' at 2 and the '-'
            ' at 3 are not past 2 + 1, so the pair stands.
            If lInicioCondAux > lInicioCond Then
                lInicioCond = lInicioCondAux
                lLenCond = 2
            End If
            If lLenCondAux > lInicioCond Then
                lInicioCond = lLenCondAux
                lLenCond = 2
            End If
            If lCond3 > lInicioCond + Math.Max(lLenCond - 1, 0) Then
                lInicioCond = lCond3
                lLenCond = 1
            End If

            ' '-' is tested after '+', so a later minus wins only when it starts past the end of
            ' the current match.
            lInicioCondAux = InStrRev(sCond, "-", , vbTextCompare)

            If lInicioCondAux > lInicioCond + Math.Max(lLenCond - 1, 0) Then
                lInicioCond = lInicioCondAux
                lLenCond = 1
            End If

            lInicioCondAux = InStrRev(sCond, "/", , vbTextCompare)
            lLenCondAux = InStrRev(sCond, "%", , vbTextCompare)
            lCond3 = InStrRev(sCond, "*", , vbTextCompare)

            ' These three signs are compared with the current start, not its end, unlike '+' and
            ' '-'.
            If lInicioCondAux > lInicioCond Then
                lInicioCond = lInicioCondAux
                lLenCond = 1
            End If
            If lLenCondAux > lInicioCond Then
                lInicioCond = lLenCondAux
                lLenCond = 1
            End If
            If lCond3 > lInicioCond Then
                lInicioCond = lCond3
                lLenCond = 1
            End If

            ' Every assignment above sets a nonzero length, so a zero length still pairs with
            ' lInicioBusq as the start, the same rule the other branch applies.
            If lLenCond = 0 Then
                lInicioCond = lInicioBusq
            End If

        Else

            If lLenCond = 0 Then
                lInicioCond = lInicioBusq
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True when sValStr contains any of '&gt;', '&lt;', '=', '!', 'AND' or 'OR', ignoring
    ''' case, and False for text that is empty or only spaces. The letters are matched as
    ''' substrings, so 'OR' inside a longer word also counts.
    ''' </summary>
    Public Function fpTieneOpCond(sValStr As String) As Boolean

        On Error Resume Next

        If Len(Trim(sValStr)) = 0 Then
            fpTieneOpCond = False
            Exit Function
        End If

        ' True is assumed first so that each match can simply exit; only falling through every
        ' test sets False.
        fpTieneOpCond = True

        If InStr(1, sValStr, ">", vbTextCompare) > 0 Then
            Exit Function
        End If

        If InStr(1, sValStr, "<", vbTextCompare) > 0 Then
            Exit Function
        End If

        If InStr(1, sValStr, "=", vbTextCompare) > 0 Then
            Exit Function
        End If

        If InStr(1, sValStr, "!", vbTextCompare) > 0 Then
            Exit Function
        End If

        If InStr(1, sValStr, "AND", vbTextCompare) > 0 Then
            Exit Function
        End If

        If InStr(1, sValStr, "OR", vbTextCompare) > 0 Then
            Exit Function
        End If

        fpTieneOpCond = False

    End Function

    ''' <summary>
    ''' Builds the text of fFecha for the layout code sTipo, using Spanish month and weekday names.
    ''' boIncAnyo controls whether the year is appended in the layouts that test it. A trailing '-'
    ''' on sTipo is stripped for choosing the layout, and at the end it turns far-future or default
    ''' dates into a single '-'. Unknown codes are passed to Format as a custom pattern.
    ''' </summary>
    Public Function pffFecha(fFecha As Date, _
                                    Optional sTipo As String = "FSL", _
                                    Optional boIncAnyo As Boolean = True _
                                    ) As String

        On Error Resume Next

        Dim sMes As String
        Dim sDia As String

        '* Mes
        '*
        Select Case Month(fFecha)

            Case 1
                sMes = "Enero"

            Case 2
                sMes = "Febrero"

            Case 3
                sMes = "Marzo"

            Case 4
                sMes = "Abril"

            Case 5
                sMes = "Mayo"

            Case 6
                sMes = "Junio"

            Case 7
                sMes = "Julio"

            Case 8
                sMes = "Agosto"

            Case 9
                sMes = "Septiembre"

            Case 10
                sMes = "Octubre"

            Case 11
                sMes = "Noviembre"

            Case 12
                sMes = "Diciembre"

            Case Else
                sMes = "Enero"

        End Select
        '*
        '* fin: Mes


        '* Reemplazar "-" al final, para abreviar el tipo de fecha.
        '*
        Dim sFechaTipo As String

        ' Mid from the last position yields the final character. For example, 'FSL-' becomes
        ' 'FSL', while 'FL-HM' keeps its inner dash because only a trailing one is removed.
        If Mid(sTipo, Len(sTipo)) = "-" Then
            sFechaTipo = Mid(sTipo, 1, Len(sTipo) - 1)
        Else
            sFechaTipo = sTipo
        End If
        '*
        '* fin: Reemplazar "-" al final, para abreviar el tipo de fecha.


        '* Tipo
        '*
        Select Case UCase(sFechaTipo)

            ' The match ignores case, and so do the suffix tests further down.
            Case "FL", "FL-HM"

                ' With Sunday as the first day, Weekday returns 1 for Sunday through 7 for
                ' Saturday, so the Else case is Sunday.
                Select Case Weekday(fFecha, FirstDayOfWeek.Sunday)

                    Case 2
                        sDia = "Lunes, "

                    Case 3
                        sDia = "Martes, "

                    Case 4
                        sDia = "Miércoles, "

                    Case 5
                        sDia = "Jueves, "

                    Case 6
                        sDia = "Viernes, "

                    Case 7
                        sDia = "Sábado, "

                    Case Else
                        sDia = "Domingo, "

                End Select


                ' The day is added without padding, so day 5 gives '5 de' followed by the month
                ' name.
                sDia = sDia & fFecha.Day & " de " & sMes

                If boIncAnyo Then
                    If Year(fFecha) >= 2000 Then
                        sDia = sDia & " de " & Format(fFecha, "yyyy")
                    Else
                        sDia = sDia & " de " & Format(fFecha, "yyyy")
                    End If
                End If

                If UCase(sFechaTipo) = "FL-HM" Then
                    sDia = sDia & " " & Format(fFecha, "HH:mm")
                End If

            Case "FSL", "FSL-HM", "FSLH", "FSL-HMC", "FSLHC", "FSL-HL", "FSLHL"

                sDia = fFecha.Day & " de " & sMes

                If boIncAnyo Then
                    If Year(fFecha) >= 2000 Then
                        sDia = sDia & " de " & Format(fFecha, "yyyy")
                    Else
                        sDia = sDia & " de " & Format(fFecha, "yyyy")
                    End If
                End If

                If UCase(sFechaTipo) = "FSL-HM" Or UCase(sFechaTipo) = "FSLH" Then

                    sDia = sDia & " " & Format(fFecha, "HH:mm")

                ElseIf UCase(sFechaTipo) = "FSL-HMC" Or UCase(sFechaTipo) = "FSLHC" Then
                    sDia = sDia & " " & Format(fFecha, "HH:mm:ss")

                ElseIf UCase(sFechaTipo) = "FSL-HL" Or UCase(sFechaTipo) = "FSLHL" Then
                    ' In the .NET pattern, 't' is the first character of the culture's AM/PM
                    ' designator and '\m' is a literal m.
                    sDia = sDia & " " & Format(fFecha, "h:mm:ss t\m")
                End If

            Case "FSL2", "FS2"

                sDia = fFecha.Day & " " & sMes

                If boIncAnyo Then
                    sDia = sDia & " " & Format(fFecha, "yyyy")
                End If

            Case "FSC"

                sDia = fFecha.Day & "-" & sMes

                If boIncAnyo Then
                    sDia = sDia & "-" & Format(fFecha, "yyyy")
                End If

            Case "FLA"

                sDia = Format(fFecha, "yyyyMMdd_HHmmss")

            Case "FLA2"

                sDia = Format(fFecha, "ddMMyyyyHHmmss")

            Case "FSA"

                sDia = Format(fFecha, "yyyyMMdd")

            Case "FC", "FCHC"

                ' Left takes the first three letters of the month name, for example 'Sep' for
                ' month 9, and 'dd' pads the day to two digits.
                sDia = Format(fFecha, "dd") & "-" & Left(sMes, 3)

                If boIncAnyo Then
                    sDia = sDia & " " & Format(fFecha, "yyyy")
                End If

                If UCase(sFechaTipo) = "FCHC" Then
                    sDia = sDia & " " & Format(fFecha, "HH:mm:ss")
                End If

            Case "FCC"

                sDia = Format(fFecha, "dd") & "-" & Left(sMes, 3)

                If boIncAnyo Then
                    sDia = sDia & " " & Format(fFecha, "yy")
                End If

            Case "FCCC"

                sDia = Format(fFecha, "dd") & "-" & Left(sMes, 3)

            Case "FCCC2"

                sDia = Format(fFecha, "d") & "-" & Left(sMes, 3)

            Case "FCU"

                ' In a .NET custom pattern, '/' is replaced by the current culture's date
                ' separator, so this layout and 'FC/' follow the culture.
                sDia = Format(fFecha, "MM/dd")

                If boIncAnyo Then
                    sDia = sDia & Format(fFecha, "/yyyy")
                End If

            Case "FC/"

                sDia = Format(fFecha, "dd/MM")

                If boIncAnyo Then
                    sDia = sDia & Format(fFecha, "/yy")
                End If

            Case "DIA"

                '* Día de la semana
                '*
                Select Case Weekday(fFecha, FirstDayOfWeek.Sunday)

                    Case 2
                        sDia = "Lunes"

                    Case 3
                        sDia = "Martes"

                    Case 4
                        sDia = "Miércoles"

                    Case 5
                        sDia = "Jueves"

                    Case 6
                        sDia = "Viernes"

                    Case 7
                        sDia = "Sábado"

                    Case Else
                        sDia = "Domingo"

                End Select
                '*
                '* fin: Día de la semana

            Case "FMA"

                sDia = sMes

                If boIncAnyo Then
                    sDia = sDia & " de " & Format(fFecha, "yyyy")
                End If

            Case "FMAC"

                sDia = Mid(sMes, 1, 3)

                If boIncAnyo Then
                    sDia = sDia & "-" & Format(fFecha, "yyyy")
                End If

            Case "FDM"

                sDia = Format(fFecha, "d") & " de " & sMes

            Case "FDM2"

                sDia = Format(fFecha, "d") & " " & sMes

            Case "MES"

                sDia = sMes

            Case "MES3"

                sDia = Mid(sMes, 1, 3)

            Case "HM"

                sDia = Format(fFecha, "HH:mm")

            Case "BIM"

                ' Months pair up as 1–2, 3–4 and so on; month 7 fails the earlier tests, passes
                ' '<= 8' and gives '4to Bimestre'.
                If Month(fFecha) <= 2 Then
                    sDia = "1er Bimestre"
                ElseIf Month(fFecha) <= 4 Then
                    sDia = "2do Bimestre"
                ElseIf Month(fFecha) <= 6 Then
                    sDia = "3er Bimestre"
                ElseIf Month(fFecha) <= 8 Then
                    sDia = "4to Bimestre"
                ElseIf Month(fFecha) <= 10 Then
                    sDia = "5to Bimestre"
                Else
                    sDia = "6to Bimestre"
                End If

                If boIncAnyo Then
                    sDia = sDia & " de " & Format(fFecha, "yyyy")
                End If

            Case "TRIM"

                ' Months split in threes; month 8 passes only from the '<= 9' test onward, giving
                ' '3er Trimestre'.
                If Month(fFecha) <= 3 Then
                    sDia = "1er Trimestre"
                ElseIf Month(fFecha) <= 6 Then
                    sDia = "2do Trimestre"
                ElseIf Month(fFecha) <= 9 Then
                    sDia = "3er Trimestre"
                Else
                    sDia = "4to Trimestre"
                End If

                If boIncAnyo Then
                    sDia = sDia & " de " & Format(fFecha, "yyyy")
                End If

            Case "TRIM2"

                If Month(fFecha) <= 6 Then
                    sDia = "1er y 2do Trimestre"
                Else
                    sDia = "3er y 4to Trimestre"
                End If

                If boIncAnyo Then
                    sDia = sDia & " de " & Format(fFecha, "yyyy")
                End If

            Case "SEM"

                If Month(fFecha) <= 6 Then
                    sDia = "1er Semestre"
                Else
                    sDia = "2do Semestre"
                End If

                If boIncAnyo Then
                    sDia = sDia & " de " & Format(fFecha, "yyyy")
                End If

            Case "H-AMPM"

                ' UCase capitalises the designator letter and the literal m, unlike H-AMPM-L,
                ' which keeps the culture's case.
                sDia = UCase(Format(fFecha, "h:mm t\m"))

            Case "H-AMPM-L"

                sDia = Format(fFecha, "h:mm t\m")

            Case "HH-AMPM"

                sDia = UCase(Format(fFecha, "hh:mm t\m"))
            Case "HMS-AMPM"
                sDia = UCase(Format(fFecha, "h:mm:ss t\m"))

            Case "HMH"

                sDia = Format(fFecha, "h:mm") & " Hrs"

            Case "FT"

                ' 'T' is not a .NET date specifier, so it is copied literally between the date and
                ' the time.
                sDia = Format(fFecha, "yyyy-MM-ddTHH:mm:ss")

            Case Else

                ' Any code not listed is used directly as a Format pattern, so a caller can pass
                ' its own layout.
                sDia = Format(fFecha, sFechaTipo)

        End Select
        '*
        '* fin: Tipo


        pffFecha = sDia

        ' The '-' placeholder requires the original sTipo to end in '-'. It replaces dates on or
        ' after the cutoff literal and the default Date value, which is what the time-only literal
        ' #12:00:00 AM# denotes.
        If (fFecha >= #12/30/2099# Or fFecha = #12:00:00 AM#) And Right(sTipo, 1) = "-" Then
            pffFecha = "-"
        End If

    End Function


    ''' <summary>
    ''' Wraps fValor in '#' delimiters as month-day-year, with a two-digit month and an unpadded
    ''' day, and adds the 24-hour time when boHora is True. For the fifth day of the third month the
    ''' text begins '#03-5-'.
    ''' </summary>
    Public Function pffFecha_Busq(fValor As Date, _
                                                 Optional boHora As Boolean = False _
                                                 ) As String

        On Error Resume Next

        pffFecha_Busq = "#" & Format(fValor, "MM-d-yyyy")

        If boHora Then
            pffFecha_Busq = pffFecha_Busq & " " & Format(fValor, "HH:mm:ss")
        End If

        ' The closing '#' is appended last so that it follows the optional time.
        pffFecha_Busq = pffFecha_Busq & "#"

    End Function

End Module
End Namespace
