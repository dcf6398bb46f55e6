' Turns a Double into display text chosen by a format code: percentages, fixed or optional decimal
' places, thousands separators and currency. The single function uppercases the code and
' dispatches through one Select Case, where each branch builds its string and returns at once.
' Codes no Case matches fall to the prefix families MILD, MILF/MILA and Esp, and finally to Format
' with the code itself as the pattern. Several branches print "-" for zero and wrap negatives in
' "( … )" instead of a minus sign.
Namespace ACE_CFDI
Partial Module modACE_Comun

    ''' <summary>
    ''' byTipo is read only by the MILESF8/MILESF08 and MILESF8SM branches, where 1 prints zero as
    ''' "0.00" instead of "-".
    ''' </summary>
    Public Function pffNum(ByVal dNumAct As Double, ByVal sTipo As String, Optional ByVal byTipo As Byte = 0) As String
        'Formatear números por tipo de dato

        On Error Resume Next

        Dim sNumFrm As String
        Dim sNum As String
        Dim lPos As Long
        Dim lI As Long
        Dim bSalMin As Boolean

        ' True only for codes starting "MILESF0", such as "MILESF02", which makes the MILESF
        ' branches print zero as "0.00" rather than "-". For codes shorter than seven characters
        ' Substring raises, the assignment is skipped and the flag stays False.
        bSalMin = (UCase(sTipo).Substring(0, 7) = "MILESF0")

        Select Case UCase$(sTipo)
            Case "POR"
                ' POR moves the decimal point two places by editing the text of the absolute
                ' value. Trace 0.125: text "0.125", point at 2, length 5, so the lPos + 3 branch
                ' builds "012.50", the loop strips it to "12.50" and the result is "12.50 %".
                sNum = Trim$(CStr(Math.Abs(dNumAct)))
                lPos = InStr(1, sNum, ".")
                If lPos = 0 Then
                    sNumFrm = Trim$(sNum) & "00.00"
                ElseIf lPos + 1 = Len(sNum) Then
                    sNumFrm = Mid(sNum, 1, lPos - 1) & Mid(sNum, lPos + 1) & "0.00"
                ElseIf lPos + 2 = Len(sNum) Then
                    sNumFrm = Mid(sNum, 1, lPos - 1) & Mid(sNum, lPos + 1, 2) & ".00"
                ElseIf lPos + 3 = Len(sNum) Then
                    sNumFrm = Mid(sNum, 1, lPos - 1) & Mid(sNum, lPos + 1, 2) & "." & Mid(sNum, lPos + 3) & "0"
                Else
                    sNumFrm = Mid(sNum, 1, lPos - 1) & Mid(sNum, lPos + 1, 2) & "." & Mid(sNum, lPos + 3)
                End If
                ' Leading zeros and spaces are stripped, but the loop stops once the text starts
                ' "0.", keeping one zero: 0.001 gives "000.10", then "00.10", then "0.10".
                Do While Left(sNumFrm, 1) = "0" Or Left(sNumFrm, 1) = " "
                    sNumFrm = Mid$(sNumFrm, 2)
                    If Left(sNumFrm, 2) = "0." Then Exit Do
                Loop
                ' Math.Abs dropped the sign above, so negatives get a "- " prefix here.
                If dNumAct < 0 Then sNumFrm = "- " & sNumFrm
                sNumFrm = sNumFrm & " %"
                Return sNumFrm
            Case "POR1"
                ' POR1 and POR2 scale by 100 with exactly two decimals; POR1 omits the space
                ' before "%" when the input is 10 or more.
                sNumFrm = Format$(dNumAct * 100, "0.00")
                If dNumAct >= 10 Then
                    sNumFrm = sNumFrm & "%"
                Else
                    sNumFrm = sNumFrm & " %"
                End If

                Return sNumFrm

            Case "POR2"
                sNumFrm = Format$(dNumAct * 100, "0.00")
                sNumFrm = sNumFrm & " %"
                Return sNumFrm

            Case "%E"
                ' Up to two decimals, no percent sign: 0.16 gives "16", 0.0825 gives "8.25". A
                ' bare trailing "." is removed if the pattern leaves one.
                sNumFrm = Format$(dNumAct * 100, "0.##")
                If Mid(sNumFrm, Len(sNumFrm), 1) = "." Then
                    sNumFrm = Mid(sNumFrm, 1, Len(sNumFrm) - 1)
                End If
                Return sNumFrm

            Case "%2E"
                sNumFrm = Format$(dNumAct * 100, "0.##")
                If Mid(sNumFrm, Len(sNumFrm), 1) = "." Then
                    sNumFrm = Mid(sNumFrm, 1, Len(sNumFrm) - 1)
                End If
                ' Text longer than four characters gets "%" without a space: 0.1234 gives
                ' "12.34%", while 0.0825 gives "8.25 %".
                If Len(sNumFrm) > 4 Then
                    sNumFrm += "%"
                Else
                    sNumFrm += " %"
                End If
                Return sNumFrm

            Case "%2EE" '--**01/09/2013 cambiamos el criterio de porcentaje NO EXENTO ayer se traía a enteros ahora no 
                ' Any negative input prints "Exento" instead of a rate.
                If dNumAct < 0 Then
                    sNumFrm = "Exento"
                    Return sNumFrm
                End If

                sNumFrm = Format$(dNumAct * 100, "0.##")
                If Mid(sNumFrm, Len(sNumFrm), 1) = "." Then
                    sNumFrm = Mid(sNumFrm, 1, Len(sNumFrm) - 1)
                End If
                If Len(sNumFrm) > 4 Then
                    sNumFrm += "%"
                Else
                    sNumFrm += " %"
                End If
                Return sNumFrm

            Case "%2E-"
                ' Zero prints "-"; other values follow the %2E rules.
                If dNumAct = 0 Then
                    sNumFrm = "-"
                    Return sNumFrm
                End If
                sNumFrm = Format$(dNumAct * 100, "0.##")
                If Mid(sNumFrm, Len(sNumFrm), 1) = "." Then
                    sNumFrm = Mid(sNumFrm, 1, Len(sNumFrm) - 1)
                End If
                If Len(sNumFrm) > 4 Then
                    sNumFrm += "%"
                Else
                    sNumFrm += " %"
                End If
                Return sNumFrm

            Case "%4E"
                sNumFrm = Format$(dNumAct * 100, "0.####")
                If Mid(sNumFrm, Len(sNumFrm), 1) = "." Then
                    sNumFrm = Mid(sNumFrm, 1, Len(sNumFrm) - 1)
                End If
                If Len(sNumFrm) > 4 Then
                    sNumFrm += "%"
                Else
                    sNumFrm += " %"
                End If
                Return sNumFrm

            Case "%6E"
                ' Uses the same four-place pattern as %4E.
                sNumFrm = Format$(dNumAct * 100, "0.####")
                If Mid(sNumFrm, Len(sNumFrm), 1) = "." Then
                    sNumFrm = Mid(sNumFrm, 1, Len(sNumFrm) - 1)
                End If
                If Len(sNumFrm) > 4 Then
                    sNumFrm += "%"
                Else
                    sNumFrm += " %"
                End If
                Return sNumFrm

            Case "%DE"
                ' Up to ten decimals, with the same space rule as %2E.
                sNumFrm = Format$(dNumAct * 100, "0.##########")
                If Mid(sNumFrm, Len(sNumFrm), 1) = "." Then
                    sNumFrm = Mid(sNumFrm, 1, Len(sNumFrm) - 1)
                End If
                If Len(sNumFrm) > 4 Then
                    sNumFrm += "%"
                Else
                    sNumFrm += " %"
                End If
                Return sNumFrm

            Case "%DEE"
                If dNumAct < 0 Then
                    sNumFrm = "Exento"
                    Return sNumFrm
                End If
                sNumFrm = Format$(dNumAct * 100, "0.##########")
                If Mid(sNumFrm, Len(sNumFrm), 1) = "." Then
                    sNumFrm = Mid(sNumFrm, 1, Len(sNumFrm) - 1)
                End If
                If Len(sNumFrm) > 4 Then
                    sNumFrm += "%"
                Else
                    sNumFrm += " %"
                End If
                Return sNumFrm

            Case "DEC"
                sNumFrm = Format(dNumAct)
                Return sNumFrm
            Case "DECALL"
                sNum = Format(dNumAct)
                ' General text can come out in exponent form, so it is redone with a fixed pattern
                ' of up to twenty decimals before the fraction is cut from it.
                If InStr(1, sNum, "E", vbTextCompare) > 0 Then
                    sNum = Format(dNumAct, "0.0###################")
                End If
                lI = 0
                lI = InStr(1, sNum, ".")
                sNumFrm = Format(Fix(dNumAct), "#,##0")
                If lI > 0 Then
                    ' The integer part comes from the absolute value with the sign re-added from
                    ' the text, because Fix(-0.5) is 0 and would lose the minus; the fraction is
                    ' copied from the point onward. So 1234.5 gives "1,234.5", -0.5 gives "-0.5"
                    ' and 1234 gives "1,234.00".
                    sNumFrm = IIf(Mid(sNum, 1, 1) = "-", "-", Nothing) & Format(Fix(Math.Abs(dNumAct)), "#,##0") & Mid(sNum, lI)
                Else
                    sNumFrm = sNumFrm & ".00"
                End If
                Return sNumFrm

            Case "DEC1"
                ' DEC1 to DEC12 print whole numbers without decimals; otherwise DEC1 gives one
                ' decimal and the others at least two, up to 4, 6, 8 or 12.
                If dNumAct = Fix(dNumAct) Then
                    sNumFrm = Format(dNumAct, "0")
                Else
                    sNumFrm = Format(dNumAct, "0.0")
                End If
                Return sNumFrm
            Case "DEC2"
                If dNumAct = Fix(dNumAct) Then
                    sNumFrm = Format(dNumAct, "0")
                Else
                    sNumFrm = Format(dNumAct, "0.00")
                End If
                Return sNumFrm

            Case "DEC4", "DEC4-"
                ' Compares the raw code, so only uppercase "DEC4-" prints "-" for zero; "dec4-"
                ' still reaches this Case but prints "0".
                If dNumAct = 0 And sTipo = "DEC4-" Then
                    sNumFrm = "-"
                ElseIf dNumAct = Fix(dNumAct) Then
                    sNumFrm = Format(dNumAct, "0")
                Else
                    sNumFrm = Format(dNumAct, "0.00##")
                End If
                Return sNumFrm

            Case "DEC6"
                If dNumAct = Fix(dNumAct) Then
                    sNumFrm = Format(dNumAct, "0")
                Else
                    sNumFrm = Format(dNumAct, "0.00####")
                End If
                Return sNumFrm

            Case "DEC8"
                If dNumAct = Fix(dNumAct) Then
                    sNumFrm = Format(dNumAct, "0")
                Else
                    sNumFrm = Format(dNumAct, "0.00######")
                End If
                Return sNumFrm

            Case "DEC12"
                If dNumAct = Fix(dNumAct) Then
                    sNumFrm = Format(dNumAct, "0")
                Else
                    sNumFrm = Format(dNumAct, "0.00##########")
                End If
                Return sNumFrm
            Case "DEC_E2"
                ' Rounds to two places before the whole-number test: 3.001 gives "3", while 2.999
                ' rounds to 3 against Fix 2 and prints "3.00".
                If Math.Round(dNumAct, 2) = Fix(dNumAct) Then
                    sNumFrm = Format(dNumAct, "0")
                Else
                    sNumFrm = Format(dNumAct, "0.00")
                End If
                Return sNumFrm

            Case "MILES2"
                '2 decimales con separadores de mil
                sNumFrm = IIf(dNumAct < 0, "-", "") & Format$(Fix(Math.Abs(dNumAct)), "#,##0")
                lI = InStr(dNumAct.ToString, ".", vbTextCompare)
                ' For whole numbers there is no point, lI is 0, Mid raises and the assignment is
                ' skipped, so sNum is empty and ".00" is appended: 1234 gives "1,234.00".
                sNum = Mid(dNumAct, lI)
                sNum = Trim(sNum)
                If Left(sNum, 2) = "0." Then
                    sNum = Mid(sNum, 3)
                ElseIf Left(sNum, 1) = "." Then
                    sNum = Mid(sNum, 2)
                End If

                ' A one- or two-digit fraction is padded to two, so 1234.5 gives "1,234.50";
                ' longer fractions stay whole, so 1234.567 gives "1,234.567".
                If Len(sNum) <= 0 Then
                    sNumFrm = sNumFrm & ".00"
                ElseIf Len(sNum) <= 2 Then
                    sNumFrm = sNumFrm & Format$(Val(Mid(dNumAct, lI)), ".00")
                Else
                    sNumFrm = sNumFrm & "." & sNum
                End If

                Return sNumFrm

            Case "MILES2E"
                sNumFrm = Format$(dNumAct, "#,##0.00")
                ' A ".00" ending is dropped: 1500 gives "1,500", 1500.5 gives "1,500.50".
                If Mid(sNumFrm, Len(sNumFrm) - 2) = ".00" Then
                    sNumFrm = Mid(sNumFrm, 1, Len(sNumFrm) - 3)
                    Return sNumFrm
                Else
                    Return sNumFrm
                End If

            Case "MILESF2", "MILESF02"
                ' 2 decimales miles sin signo peso <<los siguientes formatos son similares pero varia el número de decimales>>
                If dNumAct = 0 And Not bSalMin Then
                    sNumFrm = "-"
                    Return sNumFrm
                Else
                    sNumFrm = Format$(Math.Abs(dNumAct), "#,##0.00")
                    If dNumAct < 0 Then
                        sNumFrm = Chr(40) & " " & sNumFrm & " " & Chr(41)
                        Return sNumFrm
                    Else
                        Return sNumFrm
                    End If
                End If

            Case "MILESF3", "MILESF03"
                If dNumAct = 0 And Not bSalMin Then
                    sNumFrm = "-"
                    Return sNumFrm
                Else
                    sNumFrm = Format$(Math.Abs(dNumAct), "#,##0.00#")
                    If dNumAct < 0 Then
                        sNumFrm = Chr(40) & " " & sNumFrm & " " & Chr(41)
                        Return sNumFrm
                    Else
                        Return sNumFrm
                    End If
                End If
            Case "MILESF4", "MILESF04"
                If dNumAct = 0 And Not bSalMin Then
                    sNumFrm = "-"
                    Return sNumFrm
                Else
                    sNumFrm = Format$(Math.Abs(dNumAct), "#,##0.00##")
                    If dNumAct < 0 Then
                        sNumFrm = Chr(40) & " " & sNumFrm & " " & Chr(41)
                        Return sNumFrm
                    Else
                        Return sNumFrm
                    End If
                End If
            Case "MILESF5", "MILESF05"
                If dNumAct = 0 And Not bSalMin Then
                    sNumFrm = "-"
                    Return sNumFrm
                Else
                    sNumFrm = Format$(Math.Abs(dNumAct), "#,##0.00###")
                    If dNumAct < 0 Then
                        sNumFrm = Chr(40) & " " & sNumFrm & " " & Chr(41)
                        Return sNumFrm
                    Else
                        Return sNumFrm
                    End If
                End If
            Case "MILESF6", "MILESF06"
                If dNumAct = 0 And Not bSalMin Then
                    sNumFrm = "-"
                    Return sNumFrm
                Else
                    sNumFrm = Format$(Math.Abs(dNumAct), "#,##0.00####")
                    If dNumAct < 0 Then
                        sNumFrm = Chr(40) & " " & sNumFrm & " " & Chr(41)
                        Return sNumFrm
                    Else
                        Return sNumFrm
                    End If
                End If
            Case "MILESF7", "MILESF07"
                If dNumAct = 0 And Not bSalMin Then
                    sNumFrm = "-"
                    Return sNumFrm
                Else
                    sNumFrm = Format$(Math.Abs(dNumAct), "#,##0.00#####")
                    If dNumAct < 0 Then
                        sNumFrm = Chr(40) & " " & sNumFrm & " " & Chr(41)
                        Return sNumFrm
                    Else
                        Return sNumFrm
                    End If
                End If
            Case "MILESF8", "MILESF08"
                If dNumAct = 0 And Not bSalMin Then
                    ' With MILESF08 zero never reaches here, because bSalMin is set and it goes to
                    ' Format.
                    If byTipo = 1 Then
                        sNumFrm = "0.00"
                    Else
                        sNumFrm = "-"
                    End If

                    Return sNumFrm
                Else
                    sNumFrm = Format$(Math.Abs(dNumAct), "#,##0.00######")
                    If dNumAct < 0 Then
                        sNumFrm = Chr(40) & " " & sNumFrm & " " & Chr(41)
                        Return sNumFrm
                    Else
                        Return sNumFrm
                    End If
                End If
            Case "MILESF8SM"
                If dNumAct = 0 Then
                    If byTipo = 1 Then
                        sNumFrm = "0.00"
                    Else
                        sNumFrm = "-"
                    End If

                    Return sNumFrm
                ElseIf dNumAct = -1 Then
                    sNumFrm = "Salario Mínimo"
                    Return sNumFrm
                Else
                    sNumFrm = Format$(Math.Abs(dNumAct), "#,##0.00######")
                    If dNumAct < 0 Then
                        sNumFrm = Chr(40) & " " & sNumFrm & " " & Chr(41)
                        Return sNumFrm
                    Else
                        Return sNumFrm
                    End If
                End If

            Case "M"
                '2 decimales con signo de pesos
                If dNumAct = 0 Then
                    sNumFrm = "-"
                    Return sNumFrm
                Else
                    sNumFrm = Format$(Math.Abs(dNumAct), "#,##0.00")
                    If dNumAct < 0 Then sNumFrm = Chr(40) & " " & sNumFrm & " " & Chr(41)
                End If
                sNumFrm = Chr(36) & "  " & sNumFrm
                Return sNumFrm

            Case "DENOM"
                ' 2 ultimos decimales con signo de pesos (Denominaciones)
                If Math.Abs(dNumAct) < 1 Then
                    sNumFrm = Format$(Math.Round(Math.Abs(dNumAct) * 100, 0), "0")
                    sNumFrm = sNumFrm & " " & Chr(162)
                Else
                    ' Amounts that are whole at two places print as "$  20.-", others as "$
                    ' 2.50".
                    If Fix(Math.Abs(dNumAct)) = Math.Round(Math.Abs(dNumAct), 2) Then
                        sNumFrm = Format(Fix(Math.Abs(dNumAct)), "#,##0")
                        sNumFrm = Chr(36) & "  " & sNumFrm & ".-"
                    Else
                        sNumFrm = Format(Math.Round(Math.Abs(dNumAct), 2), "#,##0.00")
                        sNumFrm = Chr(36) & "  " & sNumFrm
                    End If
                End If
                Return sNumFrm
            Case Else
                ' MILD<n> gives fractional values up to n optional decimals and whole values none:
                ' "MILD3" with 1234.5 gives "1,234.5". A non-numeric suffix makes CLng raise, so
                ' lI stays 0 and the pattern is "#,##0".
                If UCase(Mid$(sTipo, 1, Len("MILD"))) = "MILD" Then
                    ' Número con decimales minimo, définidos por el usuario
                    lI = CLng(Mid$(sTipo, Len("MILD") + 1))
                    If lI > 0 And Fix(dNumAct) <> dNumAct Then
                        sNumFrm = "#,##0." & StrDup(CInt(lI), "#")
                    Else
                        sNumFrm = "#,##0"
                    End If
                    sNumFrm = Format(dNumAct, sNumFrm)
                ElseIf UCase(Mid$(sTipo, 1, Len("MILF"))) = "MILF" Or UCase(Mid$(sTipo, 1, Len("MILA"))) = "MILA" Then
                    ' Número con decimales fijos, definidos por el usuario
                    lI = CLng(Mid$(sTipo, Len("MILF") + 1))
                    If lI > 2 Then
                        sNumFrm = "#,##0.00" & StrDup(CInt(lI - 2), "#")
                    Else
                        sNumFrm = "#,##0.00"
                    End If
                    sNumFrm = Format(dNumAct, sNumFrm)
                ElseIf Mid$(sTipo, 1, 3) = "Esp" Then
                    '01/Ago/2006 INICIO formato especial introducido por el usuario
                    sNumFrm = Replace(Mid$(sTipo, 4), "X", "#", , , vbTextCompare)
                    If sNumFrm = vbNullString Then sNumFrm = "0"
                    sNumFrm = Format(dNumAct, sNumFrm)
                    ' Everything before the first digit is dropped, including literal text and a
                    ' minus sign: "$X,XX0.00" with 12.5 formats to "$12.50" and returns "12.50".
                    ' With no digit the formatted text is returned unchanged.
                    lPos = 0
                    For lI = 1 To Len(sNumFrm)
                        sNum = Mid(sNumFrm, lI, 1)
                        If Asc(sNum) >= 48 And Asc(sNum) <= 57 Then
                            lPos = lI
                            Exit For
                        End If
                    Next
                    If lPos > 0 Then
                        If lPos > Len(sNumFrm) Then
                            sNumFrm = "0"
                        Else
                            sNumFrm = Mid(sNumFrm, lPos)
                        End If
                    End If
                    '01/Ago/2006 FIN
                Else
                    ' Any other code is passed straight to Format as the pattern.
                    sNumFrm = Format(dNumAct, sTipo)
                End If
                Return sNumFrm
        End Select

    End Function

End Module
End Namespace
