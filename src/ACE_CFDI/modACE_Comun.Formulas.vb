' Evaluates formula text. EvalCM computes arithmetic with parentheses and
' IIF(condition,then,else), and EvalCondicion turns a comparison or logical condition into a
' Boolean. EvalCM keeps reducing the innermost group to a number with EvalFunc or Eval_IIF_CM and
' splices that number back into the text. EvalFunc works in operator passes and uses
' fpEncuentraOper to find each operand's bounds. Eval_IIF_CM picks a branch with EvalCondicion,
' which reduces arithmetic pieces through EvalCM while fpTieneOpNum still sees arithmetic, then
' collapses groups into "True" or "False" through EvalSoloCond. Every routine runs under On Error
' Resume Next, so a failing statement is skipped rather than raised.
Namespace ACE_CFDI
Partial Module modACE_Comun

    ''' <summary>
    ''' Each pass takes the rightmost "(" and the first ")" after it, so inner groups and nested
    ''' IIFs are reduced before the groups around them, and each group's text is replaced by its
    ''' value until no "(" is left. EvalFunc then evaluates the flat rest. Example: in "2*(3+4)" the
    ''' group "(3+4)" gives 7, the text becomes "2*7", and the result is 14.
    ''' </summary>
    Public Function EvalCM(ByVal sValStr As String, ByRef cmErr As Long) As Double
        Dim vValorActual As Double
        Dim vValOpers As String
        Dim lPosI, lPosF, Pos As Long
        Dim sOperActual As String
        Dim boIIF As Boolean
        Dim dValor As Double

        On Error Resume Next
        cmErr = 0
        vValorActual = 0
        ' Empty text returns 0 and leaves cmErr at 0.
        If Len(sValStr) = 0 Then
            Exit Function
        End If
        vValOpers = sValStr
        lPosI = InStrRev(vValOpers, "(", , vbTextCompare)
        Do Until lPosI <= 0
            lPosF = InStr(lPosI, vValOpers, ")", vbTextCompare)
            ' An unclosed group is closed at the end of the text, so "2*(3+4" is evaluated as
            ' "2*(3+4)".
            If lPosF = 0 Then
                vValOpers = vValOpers & ")"
                lPosF = Len(vValOpers)
            End If
            boIIF = False
            sOperActual = ""
            ' A "(" at the very start needs nothing before it. Anywhere else it must follow +, -,
            ' *, / or the letters IIF in any case. Otherwise cmErr becomes 1 and the function
            ' returns 0.
            If lPosI <> 1 Then
                sOperActual = Mid(vValOpers, lPosI - 1, 1)
                If (sOperActual <> "+") And (sOperActual <> "-") And (sOperActual <> "*") And (sOperActual <> "/") Then
                    If lPosI >= 3 Then
                        sOperActual = UCase(Mid(vValOpers, lPosI - 3, 3))
                    End If
                    If sOperActual <> "IIF" Then
                        cmErr = 1
                        Exit Function
                    End If
                    ' Takes the text from "IIF(" through the ")", so the whole call is replaced by
                    ' the chosen branch's value, not just its parenthesised part.
                    sOperActual = Mid(vValOpers, lPosI - 3, lPosF - lPosI + 4)
                    dValor = Math.Round(Eval_IIF_CM(sOperActual), 10)
                    boIIF = True
                End If
            End If
            If Not boIIF Then
                sOperActual = Mid(vValOpers, lPosI, lPosF - lPosI + 1)
                ' Mid drops the outer parentheses, so EvalFunc sees only the flat text inside. The
                ' value is rounded to 10 decimals before it goes back into the text, so 0.1+0.2 is
                ' written as 0.3.
                dValor = Math.Round(EvalFunc(Mid(sOperActual, 2, Len(sOperActual) - 2)), 10)
            End If
            ' Replace swaps every occurrence of the same group text, so identical groups all take
            ' their value in one pass.
            vValOpers = Replace(vValOpers, sOperActual, dValor)
            lPosI = InStrRev(vValOpers, "(", , vbTextCompare)
        Loop
        vValorActual = EvalFunc(vValOpers)
        EvalCM = vValorActual
    End Function

    ''' <summary>
    ''' Evaluates text without parentheses in fixed passes: %, then /, *, and + with -. Each pass
    ''' rewrites "a op b" as its result until that operator is gone, so "2+3*4" becomes "2+12" and
    ''' then 14.
    ''' </summary>
    Private Function EvalFunc(ByVal sValOper As String) As Double
        Dim vValorActual As Double
        Dim vValOpers As String
        Dim Pos, PosF As Long
        Dim sOperActual As String
        Dim sOper1 As String
        Dim AnteriorOper As Long
        Dim TextoSup As String
        Dim ls_PosDO As Long
        Dim Operador1, Operador2 As Double

        On Error Resume Next
        vValOpers = sValOper
        ' Spaces are removed first, so each operand runs straight up to the operator next to it.
        vValOpers = Replace(vValOpers, " ", "")
        'Por porcentaje
        Pos = InStrRev(vValOpers, "%", , vbTextCompare)
        Do Until Pos <= 0
            ' In "200*15%", the "%" is at 7 and the left scan stops after the "*" at 4. The
            ' operand starts at 5, so "15" becomes 0.15, and "15%" is replaced by pffNum's text
            ' for 0.15.
            PosF = fpEncuentraOper(vValOpers, Pos, False)
            sOperActual = Mid(vValOpers, PosF, Pos - PosF)
            Operador2 = CS_Null(sOperActual)
            vValorActual = Operador2 / 100

            TextoSup = Mid(vValOpers, 1, PosF - 1)
            sOper1 = pffNum(vValorActual, "DECALL", 0)
            TextoSup = TextoSup & sOper1 & Mid(vValOpers, Pos + 1)
            vValOpers = TextoSup
            Pos = InStrRev(vValOpers, "%", , vbTextCompare)
        Loop

        'Divisiones
        Pos = InStr(1, vValOpers, "/")
        Do Until Pos <= 0
            AnteriorOper = fpEncuentraOper(vValOpers, Pos, True)
            ' AnteriorOper is the last character of the right operand, so this slice is the
            ' divisor, with a leading "-" kept as its sign.
            sOperActual = Mid(vValOpers, Pos + 1, AnteriorOper - Pos)

            Operador2 = CS_Null(sOperActual)
            PosF = fpEncuentraOper(vValOpers, Pos, False)
            ' PosF is the first character of the left operand. The text from PosF to AnteriorOper
            ' is then replaced by the quotient.
            sOperActual = Mid(vValOpers, PosF, Pos - PosF)
            Operador1 = CS_Null(sOperActual)


            ' A zero divisor gives Infinity or NaN as a Double rather than an error, and that
            ' value is written back through pffNum.
            vValorActual = Operador1 / Operador2
            TextoSup = Mid(vValOpers, 1, PosF - 1)
            sOper1 = pffNum(vValorActual, "DECALL", 0)
            TextoSup = TextoSup & sOper1 & Mid(vValOpers, AnteriorOper + 1)
            vValOpers = TextoSup
            Pos = InStr(1, vValOpers, "/")
        Loop

        'Multiplicación
        Pos = InStrRev(vValOpers, "*", , vbTextCompare)
        Do Until Pos <= 0
            AnteriorOper = fpEncuentraOper(vValOpers, Pos, True)
            sOperActual = Mid(vValOpers, Pos + 1, AnteriorOper - Pos)
            Operador2 = CS_Null(sOperActual)
            PosF = fpEncuentraOper(vValOpers, Pos, False)
            sOperActual = Mid(vValOpers, PosF, Pos - PosF)
            Operador1 = CS_Null(sOperActual)
            vValorActual = Operador1 * Operador2
            TextoSup = Mid(vValOpers, 1, PosF - 1)
            sOper1 = pffNum(vValorActual, "DECALL", 0)
            TextoSup = TextoSup & sOper1 & Mid(vValOpers, AnteriorOper + 1)
            vValOpers = TextoSup
            Pos = InStrRev(vValOpers, "*", , vbTextCompare)
        Loop

        'Suma
        ' Each "-" after a number becomes "+-" ("5--3" becomes "5+3"), so that sums and
        ' subtractions are reduced as one sum of signed terms, in whichever order.
        vValOpers = Replace(Replace(vValOpers, "--", "+"), "-", "+-")
        ' After the rewrite, "10-3+2" is "10+-3+2". The last "+" adds -3 and 2 to give "10+-1",
        ' and then 10 and -1 give 9.
        Pos = InStrRev(vValOpers, "+", , vbTextCompare)
        Do Until Pos <= 0
            AnteriorOper = fpEncuentraOper(vValOpers, Pos, True)
            sOperActual = Mid(vValOpers, Pos + 1, AnteriorOper - Pos)
            Operador2 = CS_Null(sOperActual)
            PosF = fpEncuentraOper(vValOpers, Pos, False)
            sOperActual = Mid(vValOpers, PosF, Pos - PosF)
            Operador1 = CS_Null(sOperActual)

            vValorActual = Operador1 + Operador2
            TextoSup = Mid(vValOpers, 1, PosF - 1)
            sOper1 = pffNum(vValorActual, "DECALL", 0)
            TextoSup = TextoSup & sOper1 & Mid(vValOpers, AnteriorOper + 1)
            vValOpers = TextoSup
            Pos = InStrRev(vValOpers, "+", , vbTextCompare)
        Loop

        'Resta
        Pos = InStrRev(vValOpers, "-", , vbTextCompare)
        Do Until Pos <= 1
            sOperActual = Mid(vValOpers, Pos - 1, 1)
            ' When two minus signs touch, Pos moves to the first one, so the second stays with the
            ' right operand as its sign.
            If sOperActual = "-" Then Pos = Pos - 1
            AnteriorOper = fpEncuentraOper(vValOpers, Pos, True)
            sOperActual = Mid(vValOpers, Pos + 1, AnteriorOper - Pos)
            Operador2 = CS_Null(sOperActual)
            PosF = fpEncuentraOper(vValOpers, Pos, False)
            sOperActual = Mid(vValOpers, PosF, Pos - PosF)
            Operador1 = CS_Null(sOperActual)
            vValorActual = Operador1 - Operador2
            TextoSup = Mid(vValOpers, 1, PosF - 1)
            sOper1 = pffNum(vValorActual, "DECALL", 0)
            TextoSup = TextoSup & sOper1 & Mid(vValOpers, AnteriorOper + 1)
            vValOpers = TextoSup
            Pos = InStrRev(vValOpers, "-", , vbTextCompare)
        Loop

        ' If CDbl cannot read the remaining text, Resume Next skips the assignment and the
        ' function returns 0.
        EvalFunc = CDbl(vValOpers)
    End Function

    ''' <summary>
    ''' Finds where the operand next to the operator at lIni ends. With boIzqDer True it scans right
    ''' and returns the operand's last character; otherwise it scans left and returns the operand's
    ''' first character. A "-" counts as the operand's sign when it comes right after the operator,
    ''' when it is at position 1, or when another operator is before it. Any other "-" is a
    ''' subtraction and ends the operand. Examples: in "3*-2", the right scan from the "*" at 2
    ''' gives 4 ("-2"); in "5-2*3", the left scan from the "*" at 4 gives 3 ("2").
    ''' </summary>
    Public Function fpEncuentraOper(ByVal sValOper As String, ByVal lIni As Long, ByVal boIzqDer As Boolean) As Long
        Dim i As Long
        Dim sCaracter As String

        On Error Resume Next
        fpEncuentraOper = 0

        If boIzqDer Then
            For i = lIni + 1 To Len(sValOper)
                sCaracter = Mid(sValOper, i, 1)
                If sCaracter = "+" Or sCaracter = "*" Or sCaracter = "/" Or sCaracter = "%" Then
                    fpEncuentraOper = i - 1
                    Exit Function
                ElseIf sCaracter = "-" Then
                    If i <> lIni + 1 Then
                        fpEncuentraOper = i - 1
                        Exit Function
                    End If
                End If
            Next i
            ' With no operator to the right, the operand runs to the end of the text.
            fpEncuentraOper = Len(sValOper)
        Else
            For i = lIni - 1 To 1 Step -1
                sCaracter = Mid(sValOper, i, 1)
                If sCaracter = "+" Or sCaracter = "*" Or sCaracter = "/" Or sCaracter = "%" Then
                    fpEncuentraOper = i + 1
                    Exit Function

                ElseIf sCaracter = "-" Then
                    'Signo negativo al principio
                    If i = 1 Then
                        fpEncuentraOper = 1
                        Exit Function
                    Else
                        sCaracter = Mid(sValOper, i - 1, 1)
                        If sCaracter = "+" Or sCaracter = "*" Or sCaracter = "/" Or sCaracter = "%" Or sCaracter = "-" Then
                            fpEncuentraOper = i
                            Exit Function
                        Else
                            fpEncuentraOper = i + 1
                            Exit Function
                        End If
                    End If
                End If
            Next i
            ' With no operator to the left, the operand starts at position 1.
            fpEncuentraOper = 1
        End If
    End Function

    ''' <summary>
    ''' Decides whether the text holds arithmetic that EvalCondicion should reduce through EvalCM.
    ''' Blank text gives False, and any "*", "/" or "%" gives True at once. A "+" or "-" counts only
    ''' when the operand text on both sides of one passes the CS_SoloNumeros check. Those operands
    ''' are cut at the positions that subCond1erOp and subCondLastOp report.
    ''' </summary>
    Public Function fpTieneOpNum(ByVal sValStr As String) As Boolean
        Dim lPos1 As Long
        Dim lLenOp As Long
        Dim sOper As String
        Dim sExpressStr As String

        Dim Pos As Long
        Dim Operador As String
        Dim Operando1, Operando2 As String
        Dim largo_Pos As Long
        Dim largo_op As Long

        On Error Resume Next
        If Len(Trim(sValStr)) = 0 Then
            fpTieneOpNum = False
            Exit Function
        End If
        fpTieneOpNum = True
        If InStr(1, sValStr, "*", vbTextCompare) > 0 Then Exit Function
        If InStr(1, sValStr, "/", vbTextCompare) > 0 Then Exit Function
        If InStr(1, sValStr, "%", vbTextCompare) > 0 Then Exit Function

        Pos = InStr(1, sValStr, "+", vbTextCompare)
        ' The scan runs only when the first "+" has text on both sides.
        If Pos > 1 And Pos < Len(sValStr) Then
            sExpressStr = sValStr
            Do Until InStr(1, sExpressStr, "+", vbTextCompare) <= 0 Or Trim(Len(sExpressStr)) <= 0
                subCond1erOp(sExpressStr, Pos - 1, largo_op, lPos1, 15)
                sOper = Mid(sExpressStr, 1, Pos - 1)
                subCondLastOp(sOper, 1, lLenOp, lPos1, 10)

                ' A reported position of 1 is taken as no bound, so the left operand runs from the
                ' start of the piece.
                If lPos1 = 1 Then lPos1 = 0
                Operando1 = Trim(Mid(sOper, lPos1 + lLenOp + 1))

                If CS_SoloNumeros(Operando1) <> vbNullString And Trim(Operando1) <> vbNullString Then
                    sOper = Mid(sExpressStr, Pos + largo_op)
                    subCond1erOp(sOper, 1, lLenOp, lPos1, 10)
                    ' In the same way, the right operand then runs to the end of the piece.
                    If lPos1 = 1 Then lPos1 = Len(sOper) + 1
                    Operando2 = Trim(Mid(sOper, 1, lPos1 - 1))
                    If CS_SoloNumeros(Operando2) <> vbNullString And Trim(Operando2) <> vbNullString Then
                        Exit Function
                    End If
                End If
                ' Moves past this "+" by largo_op characters and looks for the next one in the
                ' rest.
                sExpressStr = Mid(sExpressStr, Pos + largo_op)
                Pos = InStr(1, sExpressStr, "+", vbTextCompare)
            Loop
        End If

        Pos = InStr(1, sValStr, "-", vbTextCompare)
        If Pos > 1 And Pos < Len(sValStr) Then
            sExpressStr = sValStr
            Do Until InStr(1, sExpressStr, "-", vbTextCompare) <= 0 Or Trim(Len(sExpressStr)) <= 0
                subCond1erOp(sExpressStr, Pos - 1, largo_op, lPos1, 15)
                sOper = Mid(sExpressStr, 1, Pos - 1)
                subCondLastOp(sOper, 1, lLenOp, lPos1, 10)

                If lPos1 = 1 Then lPos1 = 0
                Operando1 = Trim(Mid(sOper, lPos1 + lLenOp + 1))

                ' Here only the CS_SoloNumeros results are checked, without the extra blank test
                ' of the "+" scan.
                If CS_SoloNumeros(Operando1) <> vbNullString Then
                    sOper = Mid(sExpressStr, Pos + largo_op)
                    subCond1erOp(sOper, 1, lLenOp, lPos1, 10)
                    If lPos1 = 1 Then lPos1 = Len(sOper) + 1
                    Operando2 = Trim(Mid(sOper, 1, lPos1 - 1))
                    If CS_SoloNumeros(Operando2) <> vbNullString Then
                        Exit Function
                    End If
                End If
                sExpressStr = Mid(sExpressStr, Pos + largo_op)
                Pos = InStr(1, sExpressStr, "-", vbTextCompare)
            Loop
        End If

        fpTieneOpNum = False
    End Function

    ''' <summary>
    ''' Evaluates text of the form "IIF(condition,then,else)". The condition starts at the fifth
    ''' character, after "IIF(", and the else part loses its last character, the ")". Only the
    ''' chosen branch is evaluated with EvalCM. When EvalCM is the caller, any group or nested IIF
    ''' inside the arguments lies right of this "(" and has already been reduced to a number. So the
    ''' commas found here belong to this IIF.
    ''' </summary>
    Public Function Eval_IIF_CM(ByVal sValStrIIF As String) As Double
        Dim Exped1, Exped2, ExpedF, Result As String
        Dim i1Pos As Integer
        Dim i2Pos As Long

        On Error Resume Next
        ' The text is split at its first two commas, so a comma can appear only in the else part.
        ' With fewer than two commas, the text after "IIF" is evaluated as arithmetic.
        i1Pos = InStr(1, sValStrIIF, ",")
        If i1Pos = 0 Then
            Eval_IIF_CM = EvalCM(Mid(sValStrIIF, 4), 0)
            Exit Function
        End If
        Exped1 = Mid(sValStrIIF, 5, i1Pos - 5)
        i2Pos = InStr(i1Pos + 1, sValStrIIF, ",")
        If i2Pos = 0 Then
            Eval_IIF_CM = EvalCM(Mid(sValStrIIF, 4), 0)
            Exit Function
        End If

        Exped2 = Mid(sValStrIIF, i1Pos + 1, i2Pos - i1Pos - 1)

        ExpedF = Mid(sValStrIIF, i2Pos + 1)
        ExpedF = Mid(ExpedF, 1, Len(ExpedF) - 1)
        ' An empty else part equals Nothing for a String and becomes "0", so a false condition
        ' with no else yields 0.
        If ExpedF = Nothing Then
            ExpedF = 0
        End If


        If EvalCondicion(Exped1) Then
            Eval_IIF_CM = EvalCM(Exped2, 0)
        Else
            Eval_IIF_CM = EvalCM(ExpedF, 0)
        End If
    End Function

    ''' <summary>
    ''' Reduces a condition string step by step to the text "True" or "False". Operator spellings
    ''' are normalized first. Arithmetic pieces are then replaced by their numbers through EvalCM
    ''' while fpTieneOpNum still sees arithmetic. Next each innermost parenthesised group is
    ''' collapsed with EvalSoloCond, and last the flat text is collapsed the same way.
    ''' </summary>
    Public Function EvalCondicion(ByVal sCondicion As String) As Boolean
        Dim iPos, iLenCond1, lPos As Long
        Dim sCondicion1, sCondicion2, sCondicion3, sCondicionF As String
        Dim sValor, sOper As String
        Dim DifPos As Long
        Dim lPos1, iLenCond2 As Long
        Dim bMod As Boolean
        Dim NumOper As Double

        On Error Resume Next
        'Se eliminan opers "=>" , "=<" , "><"
        sCondicion1 = sCondicion
        sCondicion1 = Replace(sCondicion1, "><", "<>", , , vbTextCompare)
        sCondicion1 = Replace(sCondicion1, "=>", ">=", , , vbTextCompare)
        sCondicion1 = Replace(sCondicion1, "=<", "<=", , , vbTextCompare)
        sCondicion1 = Replace(sCondicion1, "==", "=", , , vbTextCompare)
        sCondicion1 = Replace(sCondicion1, "!=", "<>", , , vbTextCompare)
        sCondicion1 = Replace(sCondicion1, "=!", "<>", , , vbTextCompare)
        sCondicion1 = Replace(sCondicion1, "! =", "<>", , , vbTextCompare)
        sCondicion1 = Replace(sCondicion1, "= !", "<>", , , vbTextCompare)

        ' Any "!" left over is read as "<>". The two-character forms must be replaced first, or
        ' "!=" would become "<>=".
        sCondicion1 = Replace(sCondicion1, "!", "<>", , , vbTextCompare)
        lPos1 = 0

        While fpTieneOpNum(sCondicion1)
            subCond1erOp(sCondicion1, 1, iLenCond2, iLenCond1, 1)
            ' When subCond1erOp reports position 1, the whole text is treated as arithmetic and
            ' any nonzero EvalCM result is True; "5-5" gives False.
            If iLenCond1 = 1 Then
                NumOper = EvalCM(sCondicion1, 1)
                EvalCondicion = (NumOper <> 0)
                Exit Function
            End If
            iPos = 1
            Do
                ' Walks the pieces between the operators that subCond1erOp reports, starting at
                ' iPos. Each piece is cut at any operator inside it before it is tested for
                ' arithmetic.
                sCondicion2 = Trim(Mid(sCondicion1, iPos, iLenCond1 - 1))
                subCond1erOp(sCondicion2, 1, lPos, lPos1, 1)
                If lPos1 <> 1 Then
                    sCondicion2 = Trim(Mid(sCondicion2, 1, lPos1 - 1))
                End If
                bMod = fpTieneOpNum(sCondicion2)
                If bMod Then
                    ' Only part of an arithmetic piece goes to EvalCM: the innermost "(" group,
                    ' the text after an unclosed "(", or the text before a stray ")". A
                    ' parenthesis that belongs to the condition therefore stays out of the
                    ' arithmetic.
                    lPos = InStrRev(sCondicion2, "(", , vbTextCompare)
                    DifPos = InStr(IIf(lPos > 0, lPos, 1), sCondicion2, ")", vbTextCompare)
                    If DifPos = 0 And lPos > 0 Then
                        sCondicion2 = Mid(sCondicion2, lPos + 1)
                    ElseIf lPos > 0 Then
                        sCondicion2 = Mid(sCondicion2, lPos, DifPos - lPos + 1)
                    ElseIf DifPos > 0 Then
                        sCondicion2 = Mid(sCondicion2, 1, DifPos - 1)
                    End If
                    ' DifPos serves as EvalCM's error flag and stays 0 on success.
                    DifPos = 0
                    NumOper = EvalCM(sCondicion2, DifPos)
                    If DifPos = 0 Then
                        sCondicion3 = CStr(NumOper)
                        sCondicion1 = Replace(sCondicion1, sCondicion2, sCondicion3, , 1, vbTextCompare)
                        ' DifPos becomes the change in length, so the next start still lands past
                        ' the same operator once the number is in place. When "2+3" is replaced by
                        ' "5", DifPos is -2.
                        DifPos = Len(sCondicion3) - Len(sCondicion2)
                        ' The number is removed from a copy to test whether arithmetic remains
                        ' elsewhere; if none does, the While ends early.
                        sCondicionF = Replace(sCondicion1, sCondicion3, Nothing, , 1, vbTextCompare)
                        If Not fpTieneOpNum(sCondicionF) Then Exit While
                    Else
                        lPos1 = lPos1 + 1
                    End If
                Else
                    DifPos = 0
                End If
                iPos = iLenCond1 + DifPos + iLenCond2
                subCond1erOp(sCondicion1, iPos, iLenCond2, iLenCond1, 1)
            Loop Until iPos = iLenCond1
            ' The piece after the last operator is handled the same way as the pieces in the loop.
            sCondicion2 = Trim(Mid(sCondicion1, iPos))
            subCond1erOp(sCondicion2, 1, lPos, lPos1, 1)
            If lPos1 <> 1 Then
                sCondicion2 = Trim(Mid(sCondicion2, 1, lPos1 - 1))
            End If
            bMod = fpTieneOpNum(sCondicion2)
            If bMod Then
                lPos = InStrRev(sCondicion2, "(", , vbTextCompare)
                DifPos = InStr(IIf(lPos > 0, lPos, 1), sCondicion2, ")", vbTextCompare)
                If DifPos = 0 And lPos > 0 Then
                    sCondicion2 = Mid(sCondicion2, lPos + 1)
                ElseIf lPos > 0 Then
                    sCondicion2 = Mid(sCondicion2, lPos, DifPos - lPos + 1)
                ElseIf DifPos > 0 Then
                    sCondicion2 = Mid(sCondicion2, 1, DifPos - 1)
                End If
                DifPos = 0
                NumOper = EvalCM(sCondicion2, DifPos)
                If DifPos = 0 Then
                    sCondicion3 = CStr(NumOper)
                    sCondicion1 = Replace(sCondicion1, sCondicion2, sCondicion3, , 1, vbTextCompare)
                Else
                    lPos1 = lPos1 + 1
                End If
            End If
            ' lPos1 is raised after each EvalCM that reports an error, and it is also set by
            ' subCond1erOp; the While ends once it exceeds 10.
            If lPos1 > 10 Then Exit While
        End While
        ' Groups are collapsed from the last "(" outward, each up to the first ")" after it or to
        ' the end of the text.
        iPos = InStr(1, sCondicion1, "(")
        Do Until iPos <= 0
            iPos = InStrRev(sCondicion1, "(", , vbTextCompare)
            lPos = iPos
            DifPos = InStr(iPos, sCondicion1, ")", vbTextCompare)
            If DifPos = 0 Then
                DifPos = Len(sCondicion1)
            End If
            sCondicion2 = Trim(Mid(sCondicion1, iPos, DifPos - iPos + 1))
            subCond1erOp(sCondicion2, 1, iLenCond2, iLenCond1, 1)
            ' A group with no operator is a bare value. It counts as True when "True" appears in
            ' it. It is negated when "not" appears in the four characters starting five places
            ' before its "(".
            If iLenCond1 = 1 Then
                iLenCond2 = 5
                Err.Clear()
                ' Mid raises when iPos - 5 is below 1. The error is caught here, and the first
                ' four characters are read instead, with a NOT prefix length of 4.
                sCondicionF = Trim(Mid(sCondicion1, iPos - 5, 4))
                If Err.Number <> 0 Then
                    sCondicionF = Trim(Mid(sCondicion1, 1, 4))
                    iLenCond2 = 4
                End If
                If InStr(1, sCondicionF, "not", vbTextCompare) <> 0 Then
                    If UCase(Mid(sCondicionF, 1, 1)) <> "N" Then
                        iLenCond2 = iLenCond2 - 1
                    End If
                    If InStr(1, sCondicion2, "True", vbTextCompare) > 0 Then
                        sCondicionF = "False"
                    Else
                        sCondicionF = "True"
                    End If
                    ' The cut is widened back by iLenCond2 so that the NOT and its group are
                    ' replaced together.
                    sCondicion2 = Mid(sCondicion1, iPos - iLenCond2, DifPos - (iPos - iLenCond2) + 1)
                    lPos = iPos - iLenCond2
                Else
                    If InStr(1, sCondicion2, "True", vbTextCompare) > 0 Then
                        sCondicionF = "True"
                    Else
                        sCondicionF = "False"
                    End If
                End If
            Else
                ' The outer "(" and the closing ")", when present, are stripped. The replaced text
                ' therefore lies inside the parentheses, which stay until a later pass finds a
                ' bare value.
                If Right(sCondicion2, 1) <> ")" Then
                    sCondicion2 = Trim(Mid(sCondicion2, 2, Len(sCondicion2) - 1))
                Else
                    sCondicion2 = Trim(Mid(sCondicion2, 2, Len(sCondicion2) - 2))
                End If
                subCond1erOp(sCondicion2, 1, iLenCond2, iLenCond1, 1)

                sCondicion3 = Trim(Mid(sCondicion2, 1, iLenCond1 - 1))
                sOper = UCase(Trim(Mid(sCondicion2, iLenCond1, iLenCond2)))
                subCond1erOp(sCondicion2, iLenCond1 + iLenCond2, lPos1, iPos, 1)

                ' When the next operator is reported right at the end of this one, the right
                ' operand runs to the end of the group.
                If iLenCond1 + iLenCond2 = iPos Then
                    iPos = Len(sCondicion2) + 1
                ElseIf sOper = "AND" Or sOper = "OR" Then
                    sCondicionF = UCase(Trim(Mid(sCondicion2, iPos, lPos1)))

                    If sCondicionF <> "AND" And sCondicionF <> "OR" Then
                        sCondicion3 = Trim(Mid(sCondicion2, iLenCond1 + iLenCond2, iPos - (iLenCond1 + iLenCond2)))
                        sOper = sCondicionF
                        sCondicion2 = Trim(Mid(sCondicion2, iLenCond1 + iLenCond2))
                        subCond1erOp(sCondicion2, 1, iLenCond2, iLenCond1, 1)
                        subCond1erOp(sCondicion2, iLenCond1 + iLenCond2, lPos1, iPos, 1)

                        If iLenCond1 + iLenCond2 = iPos Then
                            iPos = Len(sCondicion2) + 1
                        End If
                    End If
                End If
                sCondicionF = Trim(Mid(sCondicion2, iLenCond1 + iLenCond2, iPos - (iLenCond1 + iLenCond2)))

                ' When another operator follows the right operand, only the evaluated part is cut
                ' out for replacement.
                If lPos1 > 0 Then
                    sCondicion2 = Trim(Mid(sCondicion2, 1, iPos - 1))
                End If
                If EvalSoloCond(sCondicion3, sOper, sCondicionF) Then
                    sCondicionF = "True"
                Else
                    sCondicionF = "False"
                End If
            End If
            ' The group text, together with any NOT before it, is replaced by "True" or "False",
            ' where that group stands (lPos), not where an identical text comes first.
            sCondicion1 = Left(sCondicion1, lPos - 1) & Replace(sCondicion1, sCondicion2, sCondicionF, lPos, 1, vbTextCompare)
            iPos = InStr(1, sCondicion1, "(")
        Loop
        ' The flat text is collapsed one operation per pass, with the same AND/OR handling as for
        ' groups. This goes on until fpTieneOpCond finds no operator or subCond1erOp reports
        ' position 1.
        Do Until Not fpTieneOpCond(sCondicion1)
            iPos = 1
            DifPos = Len(sCondicion1)
            If DifPos = 0 Then
                DifPos = Len(sCondicion1)
            End If
            sCondicion2 = Trim(Mid(sCondicion1, iPos, DifPos - iPos + 1))
            subCond1erOp(sCondicion2, 1, iLenCond2, iLenCond1, 1)
            If iLenCond1 = 1 Then
                Exit Do
            Else
                subCond1erOp(sCondicion2, 1, iLenCond2, iLenCond1, 1)
                sCondicion3 = Trim(Mid(sCondicion2, 1, iLenCond1 - 1))
                sOper = UCase(Trim(Mid(sCondicion2, iLenCond1, iLenCond2)))
                subCond1erOp(sCondicion2, iLenCond1 + iLenCond2, lPos1, iPos, 1)
                If iLenCond1 + iLenCond2 = iPos Then
                    iPos = Len(sCondicion2) + 1
                ElseIf sOper = "AND" Or sOper = "OR" Then
                    sCondicionF = UCase(Trim(Mid(sCondicion2, iPos, lPos1)))
                    If sCondicionF <> "AND" And sCondicionF <> "OR" Then
                        sCondicion3 = Trim(Mid(sCondicion2, iLenCond1 + iLenCond2, iPos - (iLenCond1 + iLenCond2)))
                        sOper = sCondicionF
                        sCondicion2 = Trim(Mid(sCondicion2, iLenCond1 + iLenCond2))
                        subCond1erOp(sCondicion2, 1, iLenCond2, iLenCond1, 1)
                        subCond1erOp(sCondicion2, iLenCond1 + iLenCond2, lPos1, iPos, 1)
                        If iLenCond1 + iLenCond2 = iPos Then
                            iPos = Len(sCondicion2) + 1
                        End If
                    End If
                End If
            End If
            sCondicionF = Trim(Mid(sCondicion2, iLenCond1 + iLenCond2, iPos - (iLenCond1 + iLenCond2)))
            If lPos1 > 0 Then
                sCondicion2 = Trim(Mid(sCondicion2, 1, iPos - 1))
            End If
            If EvalSoloCond(sCondicion3, sOper, sCondicionF) Then sCondicionF = "True" Else sCondicionF = "False"
            ' Here the first match anywhere in the text is replaced, not a match anchored at a
            ' position.
            sCondicion1 = Replace(sCondicion1, sCondicion2, sCondicionF, , 1, vbTextCompare)
        Loop
        ' The text must equal "True" exactly; any leftover text gives False.
        EvalCondicion = (sCondicion1 = "True")
    End Function


End Module
End Namespace
