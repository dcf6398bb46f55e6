' Holds two helpers for evaluating conditions written as text. EvalSoloCond takes two operand
' strings and one operator, and returns the Boolean outcome. subCond1erOp scans a condition string
' from a given start for the earliest operator and reports its position and length through ByRef
' arguments. That is enough to cut the string into a left operand, the operator text and the rest,
' which is the shape EvalSoloCond takes. The two share no state, and both run under On Error
' Resume Next, so failures fall through silently instead of raising.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports PdfSharp.Fonts
Imports System.Web.Services
Imports Newtonsoft.Json

Namespace ACE_CFDI
Partial Module modACE_Comun

    ''' <summary>
    ''' Covers the operators &lt;&gt;, =, &lt;=, &gt;=, &gt;, &lt;, AND and OR. Any other operator
    ''' string leaves the default False. For the ordering and logical operators, each operand is
    ''' classified by CS_SoloNumeros. An operand it accepts is passed through EvalCM(…, 0), the
    ''' literal strings "True" and "False" become Booleans, and anything else stays a string for
    ''' Visual Basic's implicit conversion.
    ''' </summary>
    Private Function EvalSoloCond(ByVal sCond1 As String, ByVal sOperador As String,
                                  ByVal sCond2 As String) As Boolean
        ' A statement that raises, such as converting a non-numeric string, is skipped. The
        ' function then returns the False assigned below instead of throwing to the caller.
        On Error Resume Next

        'Valor predeterminado
        EvalSoloCond = False

        Select Case sOperador
            ' Equality and inequality compare the raw strings with no numeric reading, so "5" and
            ' "5.0" count as different.
            Case "<>"
                EvalSoloCond = sCond1 <> sCond2
            Case "="
                EvalSoloCond = sCond1 = sCond2
            ' Each ordering operator repeats the same four-way split: both operands numeric, only
            ' the left, only the right, or neither.
            Case Is = "<="

                Dim bCond1 As Boolean, bCond2 As Boolean
                bCond1 = CS_SoloNumeros(sCond1)
                bCond2 = CS_SoloNumeros(sCond2)

                If bCond1 = True And bCond2 = True Then

                    ' With both operands accepted by CS_SoloNumeros, the comparison is made on
                    ' what EvalCM returns for each, not on the text.
                    EvalSoloCond = EvalCM(sCond1, 0) <= EvalCM(sCond2, 0)

                ElseIf bCond1 = True Then

                    If sCond2 = "True" Or sCond2 = "False" Then
                        ' A Boolean in a numeric comparison takes Visual Basic's value of -1 for
                        ' True and 0 for False, so a number is compared against -1 when the other
                        ' side is "True".
                        EvalSoloCond = EvalCM(sCond1, 0) <= (sCond2 = "True")
                    Else
                        ' A numeric value against a plain string is left to run-time conversion.
                        ' If that conversion raises, the skipped assignment leaves the result
                        ' False.
                        EvalSoloCond = EvalCM(sCond1, 0) <= sCond2
                    End If

                ElseIf bCond2 = True Then

                    If sCond1 = "True" Or sCond1 = "False" Then
                        EvalSoloCond = (sCond1 = "True") <= EvalCM(sCond2, 0)
                    Else
                        EvalSoloCond = sCond1 <= EvalCM(sCond2, 0)
                    End If

                Else
                    If sCond1 = "True" Or sCond1 = "False" Then
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 = "True") <= sCond2 = "True"
                        Else
                            EvalSoloCond = (sCond1 = "True") <= sCond2
                        End If
                    Else
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 <= sCond2) = "True"
                        Else
                            ' Neither operand is numeric or Boolean, so this is a text comparison.
                            ' For example, "10" <= "9" is True because '1' sorts before '9'.
                            EvalSoloCond = sCond1 <= sCond2
                        End If
                    End If
                End If

            ' Same branching as "<=", with the direction reversed and equality still included.
            Case Is = ">="

                Dim bCond1 As Boolean, bCond2 As Boolean
                bCond1 = CS_SoloNumeros(sCond1)
                bCond2 = CS_SoloNumeros(sCond2)

                If bCond1 = True And bCond2 = True Then

                    EvalSoloCond = EvalCM(sCond1, 0) >= EvalCM(sCond2, 0)

                ElseIf bCond1 = True Then

                    If sCond2 = "True" Or sCond2 = "False" Then
                        EvalSoloCond = EvalCM(sCond1, 0) >= (sCond2 = "True")
                    Else
                        EvalSoloCond = EvalCM(sCond1, 0) >= sCond2
                    End If

                ElseIf bCond2 = True Then

                    If sCond1 = "True" Or sCond1 = "False" Then
                        EvalSoloCond = (sCond1 = "True") >= EvalCM(sCond2, 0)
                    Else
                        EvalSoloCond = sCond1 >= EvalCM(sCond2, 0)
                    End If

                Else
                    If sCond1 = "True" Or sCond1 = "False" Then
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 = "True") >= sCond2 = "True"
                        Else
                            EvalSoloCond = (sCond1 = "True") >= sCond2
                        End If
                    Else
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 >= sCond2) = "True"
                        Else
                            EvalSoloCond = sCond1 >= sCond2
                        End If
                    End If
                End If

            ' Strict greater-than, split the same way, so equal operands give False in every
            ' branch.
            Case Is = ">"

                Dim bCond1 As Boolean, bCond2 As Boolean
                bCond1 = CS_SoloNumeros(sCond1)
                bCond2 = CS_SoloNumeros(sCond2)

                If bCond1 = True And bCond2 = True Then

                    EvalSoloCond = EvalCM(sCond1, 0) > EvalCM(sCond2, 0)

                ElseIf bCond1 = True Then

                    If sCond2 = "True" Or sCond2 = "False" Then
                        EvalSoloCond = EvalCM(sCond1, 0) > (sCond2 = "True")
                    Else
                        EvalSoloCond = EvalCM(sCond1, 0) > sCond2
                    End If

                ElseIf bCond2 = True Then

                    If sCond1 = "True" Or sCond1 = "False" Then
                        EvalSoloCond = (sCond1 = "True") > EvalCM(sCond2, 0)
                    Else
                        EvalSoloCond = sCond1 > EvalCM(sCond2, 0)
                    End If

                Else
                    If sCond1 = "True" Or sCond1 = "False" Then
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 = "True") > sCond2 = "True"
                        Else
                            EvalSoloCond = (sCond1 = "True") > sCond2
                        End If
                    Else
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 > sCond2) = "True"
                        Else
                            EvalSoloCond = sCond1 > sCond2
                        End If
                    End If
                End If

            ' Strict less-than, mirroring the ">" case above.
            Case Is = "<"

                Dim bCond1 As Boolean, bCond2 As Boolean
                bCond1 = CS_SoloNumeros(sCond1)
                bCond2 = CS_SoloNumeros(sCond2)

                If bCond1 = True And bCond2 = True Then

                    EvalSoloCond = EvalCM(sCond1, 0) < EvalCM(sCond2, 0)

                ElseIf bCond1 = True Then

                    If sCond2 = "True" Or sCond2 = "False" Then
                        EvalSoloCond = EvalCM(sCond1, 0) < (sCond2 = "True")
                    Else
                        EvalSoloCond = EvalCM(sCond1, 0) < sCond2
                    End If

                ElseIf bCond2 = True Then

                    If sCond1 = "True" Or sCond1 = "False" Then
                        EvalSoloCond = (sCond1 = "True") < EvalCM(sCond2, 0)
                    Else
                        EvalSoloCond = sCond1 < EvalCM(sCond2, 0)
                    End If

                Else
                    If sCond1 = "True" Or sCond1 = "False" Then
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 = "True") < sCond2 = "True"
                        Else
                            EvalSoloCond = (sCond1 = "True") < sCond2
                        End If
                    Else
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 < sCond2) = "True"
                        Else
                            EvalSoloCond = sCond1 < sCond2
                        End If
                    End If
                End If

            ' AND and OR follow the same branching as the ordering operators. Numeric operands are
            ' converted to Long before combining, and any nonzero value counts as true.
            Case Is = "AND"

                Dim bCond1 As Boolean, bCond2 As Boolean
                bCond1 = CS_SoloNumeros(sCond1)
                bCond2 = CS_SoloNumeros(sCond2)

                If bCond1 = True And bCond2 = True Then

                    ' Each operand is tested against zero on its own before combining, so the
                    ' result is True only when both values are nonzero.
                    EvalSoloCond = (CLng(EvalCM(sCond1, 0)) <> 0) And (CLng(EvalCM(sCond2, 0)) <> 0)
                ElseIf bCond1 = True Then
                    If sCond2 = "True" Or sCond2 = "False" Then
                        EvalSoloCond = (CLng(EvalCM(sCond1, 0))) And (sCond2 = "True")
                    Else
                        EvalSoloCond = (CLng(EvalCM(sCond1, 0)) And sCond2)
                    End If
                ElseIf bCond2 = True Then
                    If sCond1 = "True" Or sCond1 = "False" Then
                        EvalSoloCond = (sCond1 = "True") And (CLng(EvalCM(sCond2, 0)))
                    Else
                        EvalSoloCond = (CLng(sCond1) And CLng(EvalCM(sCond2, 0)))
                    End If
                Else
                    If sCond1 = "True" Or sCond1 = "False" Then
                        If sCond2 = "True" Or sCond2 = "False" Then
                            ' Both operands are literal Booleans, so they are combined as plain
                            ' Boolean values.
                            EvalSoloCond = (sCond1 = "True") And (sCond2 = "True")
                        Else
                            EvalSoloCond = (sCond1 = "True") And sCond2
                        End If
                    Else
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 And sCond2 = "True")
                        Else
                            EvalSoloCond = (CLng(sCond1 And sCond2))
                        End If
                    End If
                End If
            Case Is = "OR"

                Dim bCond1 As Boolean, bCond2 As Boolean
                bCond1 = CS_SoloNumeros(sCond1)
                bCond2 = CS_SoloNumeros(sCond2)

                If bCond1 = True And bCond2 = True Then

                    ' The bitwise Or of two Longs is nonzero exactly when at least one of them is
                    ' nonzero, so the <> 0 test turns this into a logical OR. For values 2 and 0,
                    ' 2 Or 0 = 2, giving True.
                    EvalSoloCond = (CLng(EvalCM(sCond1, 0)) Or CLng(EvalCM(sCond2, 0))) <> 0

                ElseIf bCond1 = True Then

                    If sCond2 = "True" Or sCond2 = "False" Then
                        EvalSoloCond = (CLng(EvalCM(sCond1, 0))) Or (sCond2 = "True")
                    Else
                        EvalSoloCond = (CLng(EvalCM(sCond1, 0)) Or sCond2)
                    End If

                ElseIf bCond2 = True Then

                    If sCond1 = "True" Or sCond1 = "False" Then
                        EvalSoloCond = (sCond1 = "True") Or (CLng(EvalCM(sCond2, 0)))
                    Else
                        EvalSoloCond = (CLng(sCond1) Or CLng(EvalCM(sCond2, 0)))
                    End If

                Else
                    If sCond1 = "True" Or sCond1 = "False" Then
                        If sCond2 = "True" Or sCond2 = "False" Then
                            ' Two literal Booleans are combined directly, so "False" OR "True"
                            ' gives True.
                            EvalSoloCond = (sCond1 = "True") Or (sCond2 = "True")
                        Else
                            EvalSoloCond = (sCond1 = "True") Or sCond2
                        End If
                    Else
                        If sCond2 = "True" Or sCond2 = "False" Then
                            EvalSoloCond = (sCond1 Or sCond2 = "True")
                        Else
                            EvalSoloCond = (CLng(sCond1 Or sCond2))
                        End If
                    End If
                End If

        End Select

    End Function

    ''' <summary>
    ''' Finds the earliest operator at or after lInicioBusq. It returns its 1-based position in
    ''' lInicioCond and its length in lLenCond, with a length of 0 meaning no operator was found.
    ''' byTipo widens the search. 0 looks only for AND/OR, other values add comparison operators, 10
    ''' also adds arithmetic operators, and 15 considers arithmetic operators only.
    ''' </summary>
    Private Sub subCond1erOp(ByVal sCond As String,
                             ByVal lInicioBusq As Long,
                             ByRef lLenCond As Long,
                             ByRef lInicioCond As Long,
                             Optional ByVal byTipo As Byte = 0)


        On Error Resume Next

        ' InStr returns 0 when nothing is found, which is why every test below also requires a
        ' value above 0.
        Dim I As Long, J As Long, K As Long

        'Buscar si el inicio es un operador lógico
        I = InStr(lInicioBusq, sCond, "AND", vbTextCompare)
        ' vbTextCompare makes the match case-insensitive, so "and" and "Or" are found as well.
        J = InStr(lInicioBusq, sCond, "OR", vbTextCompare)

        ' Keeps whichever of AND and OR starts first. J = 0 means there is no OR, so any AND found
        ' wins.
        If (I < J Or J = 0) And I > 0 Then
            lInicioCond = I
            lLenCond = 3
        ElseIf J > 0 Then
            lInicioCond = J
            lLenCond = 2
        Else
            lInicioCond = lInicioBusq
            lLenCond = 0
        End If

        ' For byTipo 0 only logical operators matter, and the result above is final.
        If byTipo = 0 Then Exit Sub

        ' With no logical operator found, the bound becomes the string length, so the strict
        ' "earlier than" tests below can pick up a comparison operator.
        If lLenCond = 0 Then
            lInicioCond = Len(sCond)
        End If

        ' Two-character comparisons are tried before one-character ones, and a later match
        ' replaces the current one only if it starts strictly earlier. For "A>=5 AND B" with
        ' byTipo 1, AND sets position 6 and length 3, then ">=" sets 2 and 2. The ">" found at 2
        ' is not earlier, so the length stays 2.
        I = InStr(lInicioBusq, sCond, "<>", vbTextCompare)
        J = InStr(lInicioBusq, sCond, "<=", vbTextCompare)
        K = InStr(lInicioBusq, sCond, ">=", vbTextCompare)

        If I < lInicioCond And I > 0 Then
            lInicioCond = I
            lLenCond = 2
        End If

        If J < lInicioCond And J > 0 Then
            lInicioCond = J
            lLenCond = 2
        End If

        If K < lInicioCond And K > 0 Then
            lInicioCond = K
            lLenCond = 2
        End If

        ' One-character comparisons win only when they start strictly before anything found so
        ' far.
        I = InStr(lInicioBusq, sCond, "=", vbTextCompare)
        J = InStr(lInicioBusq, sCond, "<", vbTextCompare)
        K = InStr(lInicioBusq, sCond, ">", vbTextCompare)

        If I < lInicioCond And I > 0 Then
            lInicioCond = I
            lLenCond = 1
        End If

        If J < lInicioCond And J > 0 Then
            lInicioCond = J
            lLenCond = 1
        End If

        If K < lInicioCond And K > 0 Then
            lInicioCond = K
            lLenCond = 1
        End If

        ' Types other than 10 and 15 stop here. When nothing was found, the position is reset to
        ' the search start so callers see (lInicioBusq, 0).
        If byTipo <> 10 And byTipo <> 15 Then
            If lLenCond = 0 Then
                lInicioCond = lInicioBusq
            End If
            Exit Sub
        End If

        ' Type 15 discards any logical or comparison hit, so only the arithmetic scans below can
        ' set a result.
        If byTipo = 15 Then
            lLenCond = 0
            lInicioCond = Len(sCond)
        End If

        ' The sign pairs are tested before single "+" and "-" so that a pair keeps length 2. For
        ' example, with "+-" at 4, the "+" also at 4 is not strictly earlier and does not override
        ' it.
        I = InStr(lInicioBusq, sCond, "+-", vbTextCompare)
        J = InStr(lInicioBusq, sCond, "-+", vbTextCompare)
        K = InStr(lInicioBusq, sCond, "+", vbTextCompare)

        If I < lInicioCond And I > 0 Then
            lInicioCond = I
            lLenCond = 2
        End If

        If J < lInicioCond And J > 0 Then
            lInicioCond = J
            lLenCond = 2
        End If
        If K < lInicioCond And K > 0 Then
            lInicioCond = K
            lLenCond = 1
        End If

        ' A lone "-" counts only if it starts before every operator already found.
        I = InStr(lInicioBusq, sCond, "-", vbTextCompare)

        If I < lInicioCond And I > 0 Then
            lInicioCond = I
            lLenCond = 1
        End If

        ' Position, not operator kind, decides the result. For "3*4+1" with byTipo 15, "+" first
        ' gives position 4, then "*" gives 2, so the result is position 2 with length 1.
        I = InStr(lInicioBusq, sCond, "/", vbTextCompare)
        J = InStr(lInicioBusq, sCond, "%", vbTextCompare)
        K = InStr(lInicioBusq, sCond, "*", vbTextCompare)

        If I < lInicioCond And I > 0 Then
            lInicioCond = I
            lLenCond = 1
        End If
        If J < lInicioCond And J > 0 Then
            lInicioCond = J
            lLenCond = 1
        End If
        If K < lInicioCond And K > 0 Then
            lInicioCond = K
            lLenCond = 1
        End If

        ' No operator of any requested kind was found, so the position falls back to the search
        ' start with length 0.
        If lLenCond = 0 Then
            lInicioCond = lInicioBusq
        End If

    End Sub

End Module
End Namespace
