' Helpers for Windows Forms screens: they fill combo boxes with ComboList items bound through
' their "name" and "id" members, spell out money amounts in Spanish words, color labels and text
' boxes to show focus or enabled state, and check and reformat a date typed into a control. The
' routines share no module state and work on whatever controls and values are passed in. Every
' routine except pfc_CB_Numeros runs under On Error Resume Next, so a failing statement is skipped
' and the routine goes on.
Imports VB = Microsoft.VisualBasic

Namespace ACE_CFDI
Partial Module modACE_Comun

    ''' <summary>
    ''' Fills a period combo for the year lAnyoAct; item ids encode the period: 1-12 months, 21-31
    ''' bimesters, 41-50 quarters, 61/67 semesters, 100 year, 101 full history or consecutive, 102
    ''' user range, 103 day, 199 year close. byManejoEsp picks the set: 0 gives everything except
    ''' "Consecutivo", 3 gives months only, 4 gives months plus 102, and 99 gives months plus 199.
    ''' </summary>
    Public Sub pfaCB_Periodo(cbPeriodo As System.Windows.Forms.ComboBox, lAnyoAct As Long, Optional byManejoEsp As Byte = 0)
        On Error Resume Next
        Dim I As Long
        Dim boAnyoTit As Boolean
        'Asignación de Valores por Meses
        If lAnyoAct = 0 Then
            ' A zero year means the current year; boAnyoTit then stays False, which is passed to
            ' pffFecha and also drops the year from the "Anual" caption.
            boAnyoTit = False
            lAnyoAct = VB.Year(Now)
        Else
            boAnyoTit = True
        End If
        Dim colPer As New List(Of ComboList)
        For I = 1 To 12
            colPer.Add(New ComboList(I, pffFecha(VB.DateSerial(lAnyoAct, I, 1), "FMA", boAnyoTit)))
        Next I
        'Por Bimestres
        If byManejoEsp <> 20 And byManejoEsp <> 3 And byManejoEsp <> 4 And byManejoEsp <> 99 Then
            ' Bimester ids are the starting month plus 20, so I = 1, 3, ..., 11 gives 21, 23, ...,
            ' 31.
            For I = 1 To 12 Step 2
                colPer.Add(New ComboList(I + 20, pffFecha(VB.DateSerial(lAnyoAct, I, 1), "BIM", boAnyoTit)))
            Next I
            'Por Trimestres
            For I = 1 To 12 Step 3
                ' Quarters start at months 1, 4, 7 and 10, giving ids 41, 44, 47 and 50.
                colPer.Add(New ComboList(I + 40, pffFecha(VB.DateSerial(lAnyoAct, I, 1), "TRIM", boAnyoTit)))
            Next I
            'Por Semestres
            For I = 1 To 12 Step 6
                ' Semesters start at months 1 and 7, giving ids 61 and 67.
                colPer.Add(New ComboList(I + 60, pffFecha(VB.DateSerial(lAnyoAct, I, 1), "SEM", boAnyoTit)))
            Next I
        End If
        'Para el Año en Particular
        If byManejoEsp <> 3 And byManejoEsp <> 4 And byManejoEsp <> 99 Then
            colPer.Add(New ComboList(100, "Anual" & IIf(boAnyoTit, " para el " & VB.Format(lAnyoAct, "0000"), "")))
        End If
        'Para el Período Especificado por el Usuario
        If byManejoEsp = 4 Then
            ' Mode 4 skips the branches below, so its list ends with months and this single
            ' user-range item.
            colPer.Add(New ComboList(102, "Perído Especificado por el Usuario"))
        Else
            'Para la Balanza Acumulada desde el inicio
            If byManejoEsp = 10 Then
                ' Mode 10 gets full history but neither the user-range nor the day item.
                colPer.Add(New ComboList(101, "Historial Completo"))
            Else
                If byManejoEsp = 99 Then
                    colPer.Add(New ComboList(199, "Cierre del ejercicio"))
                Else
                    'Para el Día en Particular Especificado por el Usuario
                    If byManejoEsp <> 20 And byManejoEsp <> 5 And byManejoEsp <> 3 Then
                        ' This branch runs for any mode other than 3, 4, 5, 10, 20 and 99,
                        ' including unlisted values. Mode 2 stops after the day item, while mode 1
                        ' also gets "Consecutivo".
                        colPer.Add(New ComboList(102, "Perído Especificado por el Usuario"))
                        colPer.Add(New ComboList(103, "Día"))
                        'Para el Día para el acumulado
                        If byManejoEsp <> 2 Then colPer.Add(New ComboList(101, "Historial Completo"))
                        If byManejoEsp = 1 Then colPer.Add(New ComboList(101, "Consecutivo"))
                    End If
                End If
            End If
        End If
        ' The list is bound as the data source, so the combo shows each item's name and returns
        ' its id as SelectedValue.
        cbPeriodo.DataSource = colPer
        cbPeriodo.DisplayMember = "name"
        cbPeriodo.ValueMember = "id"
    End Sub
    ''' <summary>
    ''' Lists iInicio through iFinal inclusive, with the number as both id and text; the list is
    ''' empty when iInicio &gt; iFinal. The return value is inverted: False on success and True
    ''' after the error box.
    ''' </summary>
    Public Function pfc_CB_Numeros(cbNumeros As System.Windows.Forms.ComboBox, iInicio As Integer, iFinal As Integer) As Boolean
        Try
            Dim clsNum As New List(Of ComboList)
            Dim I As Integer

            For I = iInicio To iFinal
                clsNum.Add(New ComboList(I, CStr(I)))
            Next I
            cbNumeros.DataSource = clsNum
            cbNumeros.DisplayMember = "name"
            cbNumeros.ValueMember = "id"
            Return False
        Catch ex As Exception
            MsgBox("Error al cargar los datos del combo" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "LLenado de datos")
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Spells an amount in Spanish as "words + currency word + cents/100 + code"; e.g. 1234567 with
    ''' no options yields "Un Millón doscientos treinta y cuatro Mil quinientos sesenta y siete
    ''' Pesos 00/100 M.N.". It returns "" for negative amounts and for integer parts of one trillion
    ''' or more.
    ''' </summary>
    Public Function CS_Cantidad_Letra(CantNum As Double, Optional boDolares As Boolean = False, Optional sMoneda As String = "") As String
        On Error Resume Next
        Dim CantEnLetra As String = ""
        Dim CifraEnLetra As String = ""
        Dim Cifra As Double
        Dim Numero As String
        Dim Grandes As Byte
        Dim Tipo As String
        Dim CantLet As String
        'Verificar si es Dolares o Pesos
        If sMoneda <> "" Then
            ' With an explicit currency code, Tipo is "Dolares" only for "USD" and empty
            ' otherwise. The final assembly omits Tipo in that case, so it shows up only in the
            ' zero result.
            Tipo = If(sMoneda = "USD", "Dolares", "")
        Else
            Tipo = IIf(boDolares, "Dolares", "Pesos")
        End If
        'Trabajar con 2 decimales
        Numero = Format(CantNum, "0.00")
        'Modificar los centavos
        Numero = Right(Numero, 2) & "/100"
        'Modificar a Moneda
        If sMoneda <> "" Then
            ' The code, or " USD"/" M.N.", is appended to the cents, and this whole string is
            ' later stored in sCentavos as the tail of every result.
            Numero = Numero & " " & sMoneda
        Else
            Numero = Numero & IIf(boDolares, " USD", " M.N.")
        End If
        'Sacar Valor Entero, del mismo redondeo que los centavos
        Cifra = Int(CDbl(Format(CantNum, "0.00")))
        'Verificar si es > 999mil Millones
        If Cifra >= 1000000000000.0# Or CantNum < 0 Then
            ' At most four three-digit groups (up to 999,999,999,999) are handled by the loop
            ' below, hence this ceiling.
            Return ""
        End If
        'Probar si es CERO
        If Cifra = 0 Then
            If Tipo = "" Then
                ' Zero yields "Cero", the currency word when there is one, and the cents tail,
                ' e.g. "Cero Pesos 00/100 M.N.".
                Return "Cero " & Numero
            Else
                Return "Cero " & Tipo & " " & Numero
            End If
        End If
        'Analizar los Miles de Millones (el ciclo reutiliza Numero, los centavos quedan en sCentavos)
        Dim sCentavos As String = Numero
        ' Grandes counts three-digit groups from the right (1 units, 2 thousands, 3 millions, 4
        ' thousands of millions), and each group's words are prefixed to CifraEnLetra.
        Grandes = 1
        Do
            ' Zero-padding to Grandes*3 digits and then taking the right Grandes*3 and their left
            ' 3 isolates one group; for 1234567 with Grandes = 3, "001234567" gives "001", which
            ' is converted to 1 on the way into Cant_1a999.
            CantLet = StrDup(Grandes * 3, "0")
            Numero = Format(Cifra, CantLet)
            Numero = Right$(Numero, Grandes * 3)
            Numero = Left$(Numero, 3)
            CantLet = Cant_1a999(Numero)
            Select Case Grandes
                Case 1
                    CifraEnLetra = CantLet
                Case 2
                    If CantLet <> "" Then
                        CifraEnLetra = CantLet & " Mil " & CifraEnLetra
                    End If
                Case 3
                    If CantLet <> "" Then
                        CifraEnLetra = CantLet & " Millones " & CifraEnLetra
                    End If
                Case 4
                    If CantLet <> "" Then
                        ' A thousands-of-millions group reads "Mil Millones" when the millions
                        ' group was zero, and just "Mil" before an existing "Millones" phrase.
                        If InStr(1, CifraEnLetra, "Millones", CompareMethod.Text) = 0 Then
                            CifraEnLetra = CantLet & " Mil Millones " & CifraEnLetra
                        Else
                            CifraEnLetra = CantLet & " Mil " & CifraEnLetra
                        End If
                    End If
            End Select
            CantLet = StrDup(Grandes * 3, "0")
            Numero = Format(Cifra, CantLet)
            Numero = Right$(Numero, Grandes * 3)
            ' The loop ends once the padded low Grandes*3 digits equal the whole number, because
            ' no higher group is left; for 1234567 this happens at Grandes = 3, and 5 forces the
            ' exit.
            If Val(Numero) = Cifra Then
                Grandes = 5
            Else
                Grandes = Grandes + 1
            End If
            CantLet = ""
        Loop While Grandes < 5
        'Terminar la Cifra en Letra
        CifraEnLetra = Trim$(CifraEnLetra)
        ' Only a leading "un Millones" becomes "Un Millón"; when it is found, Replace rewrites
        ' every occurrence.
        If Left(CifraEnLetra, Len("un Millones")) = "un Millones" Then
            CifraEnLetra = Replace(CifraEnLetra, "un Millones", "Un Millón")
        End If
        ' The first letter is capitalized, and the currency word goes in only when no explicit
        ' code was given, before the cents tail.
        CifraEnLetra = Left$(UCase$(CifraEnLetra), 1) & Mid$(CifraEnLetra, 2) & " " & If(sMoneda <> "", "", Tipo & " ") & sCentavos
        Return CifraEnLetra
    End Function
    ''' <summary>
    ''' Spells 1 to 999 in lowercase Spanish by peeling off hundreds, then tens, then units, with
    ''' Centenas holding the remainder at each stage; e.g. 123 gives "ciento veintitres".
    ''' </summary>
    Private Function Cant_1a999(Cantidad As Long) As String
        On Error Resume Next
        Dim Cifra As String = ""
        ' Zero and values of 1000 or more give "", which the caller treats as an empty group.
        If Cantidad >= 1000 Or Cantidad <= 0 Then Return Cifra
        Dim Centenas As Long
        Dim boDiez As Boolean
        'Analizar las Centenas
        Select Case Cantidad
            Case Is >= 900
                Cifra = "novecientos "
                Centenas = Cantidad - 900
            Case Is >= 800
                Cifra = "ochocientos "
                Centenas = Cantidad - 800
            Case Is >= 700
                Cifra = "setecientos "
                Centenas = Cantidad - 700
            Case Is >= 600
                Cifra = "seiscientos "
                Centenas = Cantidad - 600
            Case Is >= 500
                Cifra = "quinientos "
                Centenas = Cantidad - 500
            Case Is >= 400
                Cifra = "cuatrocientos "
                Centenas = Cantidad - 400
            Case Is >= 300
                Cifra = "trescientos "
                Centenas = Cantidad - 300
            Case Is >= 200
                Cifra = "doscientos "
                Centenas = Cantidad - 200
            ' Exactly 100 is "cien"; 101-199 use "ciento".
            Case Is > 100
                Cifra = "ciento "
                Centenas = Cantidad - 100
            Case Is = 100
                Cifra = "cien "
                Centenas = Cantidad - 100
            Case Else
                Cifra = ""
                Centenas = Cantidad
        End Select
        ' boDiez marks whether a tens word has been written that needs "y" before the units; e.g.
        ' 45 gives "cuarenta y cinco".
        boDiez = True
        'Analizar las Decenas
        Select Case Centenas
            Case Is >= 90
                Cifra = Cifra & "noventa "
                Centenas = Centenas - 90
            Case Is >= 80
                Cifra = Cifra & "ochenta "
                Centenas = Centenas - 80
            Case Is >= 70
                Cifra = Cifra & "setenta "
                Centenas = Centenas - 70
            Case Is >= 60
                Cifra = Cifra & "sesenta "
                Centenas = Centenas - 60
            Case Is >= 50
                Cifra = Cifra & "cincuenta "
                Centenas = Centenas - 50
            Case Is >= 40
                Cifra = Cifra & "cuarenta "
                Centenas = Centenas - 40
            Case Is >= 30
                Cifra = Cifra & "treinta "
                Centenas = Centenas - 30
            Case Is > 20
                ' 21-29 join "veinti" with the unit and no space or "y", e.g. "veintitres"; 21
                ' gives "veintiun".
                Cifra = Cifra & "veinti"
                Centenas = Centenas - 20
                boDiez = False
            Case Is = 20
                Cifra = Cifra & "veinte "
                Centenas = Centenas - 20
            Case Is > 15
                ' 16-19 subtract only 10, so 6-9 remain for "dieci" plus the unit, e.g.
                ' "diecisiete".
                Cifra = Cifra & "dieci"
                Centenas = Centenas - 10
                boDiez = False
            Case Is = 15
                Cifra = Cifra & "quince "
                Centenas = Centenas - 15
            Case Is = 14
                Cifra = Cifra & "catorce "
                Centenas = Centenas - 14
            Case Is = 13
                Cifra = Cifra & "trece "
                Centenas = Centenas - 13
            Case Is = 12
                Cifra = Cifra & "doce "
                Centenas = Centenas - 12
            Case Is = 11
                Cifra = Cifra & "once "
                Centenas = Centenas - 11
            Case Is = 10
                Cifra = Cifra & "diez "
                Centenas = Centenas - 10
                boDiez = False
            Case Else
                boDiez = False
        End Select
        'Analizar las Unidades
        Select Case Centenas
            Case 1
                ' When Centenas is 0 (exact tens, hundreds or 11-15), none of these cases match
                ' and nothing is added.
                Cifra = Cifra & IIf(boDiez, "y ", "") & "un "
            Case 2
                Cifra = Cifra & IIf(boDiez, "y ", "") & "dos "
            Case 3
                Cifra = Cifra & IIf(boDiez, "y ", "") & "tres "
            Case 4
                Cifra = Cifra & IIf(boDiez, "y ", "") & "cuatro "
            Case 5
                Cifra = Cifra & IIf(boDiez, "y ", "") & "cinco "
            Case 6
                Cifra = Cifra & IIf(boDiez, "y ", "") & "seis "
            Case 7
                Cifra = Cifra & IIf(boDiez, "y ", "") & "siete "
            Case 8
                Cifra = Cifra & IIf(boDiez, "y ", "") & "ocho "
            Case 9
                Cifra = Cifra & IIf(boDiez, "y ", "") & "nueve "
        End Select
        ' The trailing space of the last word is trimmed off.
        Cant_1a999 = Trim$(Cifra)
    End Function
    'Funcion para darte el Foco y realizar las validaciones necesarias
    Public Sub pfcTx_Foco(lb As Label,
                          Optional sTipo As String = "B/Az",
                          Optional boSelec As Boolean = False,
                          Optional tx As TextBox = Nothing,
                          Optional boLB2 As Boolean = False,
                          Optional lb2 As Control = Nothing,
                          Optional byNegritasLB As Byte = 0,
                          Optional byNegritasTB As Byte = 0
                          )
        ' Colors the label lb by a style code and can select all text in tx and mirror the colors
        ' onto lb2.
        On Error Resume Next
        ' Codes that set only ForeColor ("Neg", "Az", "Am", "Az2", "Am2") keep the current
        ' BackColor, and an unknown code leaves both colors unchanged.
        Select Case sTipo
            Case "B/N"
                lb.BackColor = Color.Black
                lb.ForeColor = Color.White
            Case "Am/N"
                lb.BackColor = Color.Black
                lb.ForeColor = Color.Yellow
            Case "Az/G"
                lb.BackColor = Color.LightGray
                lb.ForeColor = Color.Navy
            Case "Neg"
                lb.ForeColor = Color.Black
            Case "Az"
                lb.ForeColor = Color.Navy
            Case "B/Az"
                lb.BackColor = Color.Navy
                lb.ForeColor = Color.White
            Case "Am/Az"
                lb.BackColor = Color.Navy
                lb.ForeColor = Color.Yellow
            Case "N/G"
                lb.BackColor = Color.LightGray
                lb.ForeColor = Color.Black
            Case "G/Az"
                lb.BackColor = Color.Navy
                lb.ForeColor = Color.LightGray
            Case "G3/Az"
                lb.BackColor = Color.Navy
                lb.ForeColor = Color.Gray
            Case "Az/Gf"
                lb.BackColor = Color.SlateGray
                lb.ForeColor = Color.Navy
            Case "B/V"
                lb.BackColor = Color.LightGreen
                lb.ForeColor = Color.White
            Case "B/G2"
                lb.BackColor = Color.Gray
                lb.ForeColor = Color.White
            Case "Am"
                lb.ForeColor = Color.Yellow
            Case "Az/Gc"
                lb.BackColor = Color.LightGray
                lb.ForeColor = Color.Navy
            Case "N/B"
                lb.BackColor = Color.White
                lb.ForeColor = Color.Black
            Case "Az2"
                lb.ForeColor = Color.Blue
            Case "Am2"
                lb.ForeColor = Color.GreenYellow
            Case "Az/Azc"
                lb.BackColor = Color.LightBlue
                lb.ForeColor = Color.Navy
        End Select
        ' tx must be passed when boSelec is True; the selection covers the full text.
        If boSelec Then
            tx.SelectionStart = 0
            tx.SelectionLength = (tx.Text.Length)
            If byNegritasTB > 0 Then
                'negritas
            End If
        Else
            'negritas
        End If
        If boLB2 Then
            ' lb2 receives the label's resulting colors, including any color the style code left
            ' unchanged.
            lb2.BackColor = lb.BackColor
            lb2.ForeColor = lb.ForeColor
        End If
    End Sub
    'Funcion para activar o deshabilitas los textos
    Public Sub pfcTx_Chk(tx As TextBox,
                         boActivado As Boolean,
                         Optional byConFoco As Byte = 0,
                         Optional byModColor As Byte = 0,
                         Optional byModFondo As Byte = 0,
                         Optional byDesSeleccionar As Byte = 0)
        ' Enables or disables tx and sets its tab stop and colors; each property is assigned only
        ' when it differs from the target value.
        On Error Resume Next
        If tx.Enabled = Not boActivado Then
            tx.Enabled = boActivado
        End If
        ' byConFoco 2 forces TabStop on and 1 forces it off whatever boActivado is; any other
        ' value makes TabStop follow boActivado.
        If byConFoco = 1 Or byConFoco = 2 Then
            If byConFoco = 2 Then
                If Not tx.TabStop Then tx.TabStop = True
            Else
                If tx.TabStop Then tx.TabStop = False
            End If
        Else
            If tx.TabStop <> boActivado Then
                tx.TabStop = boActivado
            End If
        End If
        ' Background: 3 white, 4 light gray, 5 gray, 1 unchanged; any other value gives white when
        ' enabled and light gray when disabled.
        If byModFondo = 3 Then
            If tx.BackColor <> Color.White Then tx.BackColor = Color.White
        ElseIf byModFondo = 4 Then
            If tx.BackColor <> Color.LightGray Then tx.BackColor = Color.LightGray
        ElseIf byModFondo = 5 Then
            If tx.BackColor <> Color.Gray Then tx.BackColor = Color.Gray
        ElseIf byModFondo = 1 Then
            'Dejarlo como esta.
        Else
            If boActivado Then
                If tx.BackColor <> Color.White Then tx.BackColor = Color.White
            Else
                If tx.BackColor <> Color.LightGray Then tx.BackColor = Color.LightGray
            End If
        End If
        ' Text color: 3 black, 4 navy, 1 unchanged; any other value gives black when enabled and
        ' navy when disabled.
        If byModColor = 3 Then
            If tx.ForeColor <> Color.Black Then tx.ForeColor = Color.Black
        ElseIf byModColor = 4 Then
            If tx.ForeColor <> Color.Navy Then tx.ForeColor = Color.Navy
        ElseIf byModColor = 1 Then
            'Lo dejamos como estaba
        Else
            If boActivado Then
                If tx.ForeColor <> Color.Black Then tx.ForeColor = Color.Black
            Else
                If tx.ForeColor <> Color.Navy Then tx.ForeColor = Color.Navy
            End If
        End If
        If byDesSeleccionar = 1 Then
            ' Moving SelectionStart to the end of the text places the caret after the last
            ' character.
            tx.SelectionStart = Len(tx.Text)
        End If
    End Sub
    ''' <summary>
    ''' Validates and normalizes a date typed into ctrFecha against min/max bounds and returns the
    ''' accepted date; the ByRef flags report the outcome. boSalir stays True only when nothing was
    ''' checked, boCancel is True after a rejection, and boEnProceso is set True once checking
    ''' starts.
    ''' </summary>
    Public Function pfcTB_Fecha_Validar(ctrFecha As Control,
                                       fValor As Date,
                                       sFormat As String,
                                       fValorMax As Date,
                                       fValorMin As Date,
                                       sMsgMax As String,
                                       sMsgMin As String,
                                       sTitMsg As String,
                                       ByRef boCancel As Boolean,
                                       ByRef boSalir As Boolean,
                                       fFechaDef As Date,
                                       ByRef boEnProceso As Boolean,
                                       Optional boCeroCancel As Boolean = False) As Date
        On Error Resume Next
        ' Defaults are "nothing to check, not cancelled"; they stay this way on the early exits.
        boSalir = True 'Le decimos que por el momento tenemos que salirnos
        boCancel = False
        ' A disabled control returns the Date default and leaves boEnProceso as it was.
        If Not ctrFecha.Enabled Then Exit Function
        ' A lone "-" is accepted as-is when the character just before the end of sFormat is also
        ' "-".
        If Not (ctrFecha.Text = "-" And VB.Mid(sFormat, VB.Len(sFormat) - 1, 1) = "-") Then
            ' Text that already equals fValor in sFormat counts as unchanged and is not rechecked;
            ' a Nothing fValor (Date.MinValue) never matches.
            If Not (ctrFecha.Text = pffFecha(fValor, sFormat, True) And fValor <> Nothing) Then
                boSalir = False
                boEnProceso = True
                Dim fRet As Date
                ' Empty, "-" and "0" are treated as no date and handled in the Else branch.
                If ctrFecha.Text <> vbNullString And ctrFecha.Text <> "-" And ctrFecha.Text <> "0" Then
                    fRet = CVFecha(ctrFecha.Text)
                    ' With no bound given (Nothing), the limits are 1 Jan 1950 to 1 Jan 2050, and
                    ' 31 Dec 2099 is still allowed above the upper limit.
                    If fValorMax = Nothing Then
                        If fRet > #1/1/2050# And fRet <> #12/31/2099# Then
                            MsgBox(sMsgMax & " no puede ser mayor que el 1º de Enero del 2050, Favor de Verificar... ", MsgBoxStyle.Information, sTitMsg)
                            ' After a rejection, boCancel is True, boEnProceso stays True and the
                            ' return value is the Date default.
                            boCancel = True
                            Exit Function
                        End If
                    Else
                        If fRet > fValorMax Then
                            MsgBox(sMsgMax & ", Favor de Verificar... ", MsgBoxStyle.Information, sTitMsg)
                            boCancel = True
                            Exit Function
                        End If
                    End If
                    If fValorMin = Nothing Then
                        If fRet < #1/1/1950# Then
                            MsgBox(sMsgMin & " no puede ser menor que el 1º de Enero del 1950, Favor de Verificar... ", MsgBoxStyle.Information, sTitMsg)
                            boCancel = True
                            Exit Function
                        End If
                    Else
                        If fRet < fValorMin Then
                            MsgBox(sMsgMin & ", Favor de Verificar... ", MsgBoxStyle.Information, sTitMsg)
                            boCancel = True
                            Exit Function
                        End If
                    End If
                Else
                    ' An empty entry is rejected with the minimum message when boCeroCancel is
                    ' set; otherwise fFechaDef is used.
                    If boCeroCancel Then
                        MsgBox(sMsgMin & ", Favor de Verificar... ", MsgBoxStyle.Information, sTitMsg)
                        boCancel = True
                        Exit Function
                    Else
                        fRet = fFechaDef
                    End If
                End If
                ' The accepted date is written back in sFormat, so later calls see text equal to
                ' the value and treat it as unchanged.
                ctrFecha.Text = pffFecha(fRet, sFormat, True)
                Return fRet
            End If
        End If
        ' Unchanged input clears boEnProceso and returns Nothing, which for Date is 1 Jan 0001.
        boEnProceso = False
        Return Nothing
    End Function

End Module
End Namespace
