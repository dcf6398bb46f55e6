' Checks the shared helpers of ACE_CFDI.modACE_Comun and SELBEVIO.modACE_Comun as the program uses
' them together. They cover INI storage, text cleanup, date and number parsing, the formula
' evaluator, formatting, amounts in words, WinForms capture validation, system queries, encodings,
' RFC and path helpers, child processes and the progress window. The tests run under Mono on Unix,
' so several assertions pin how Windows-style paths, drives and registry reads behave there. TZ
' and gsTexto are changed only for the duration of the test that needs them.
Imports ACE_CFDI.modACE_Comun
Imports Microsoft.Win32

' Los módulos comunes de ACE_CFDI y SELBEVIO, como los une el programa.
Public Class ComunTests

    <Fact>
    Public Sub IniLeeGuardaYPartePorGrupos()
        ' Spaces around key and value are trimmed, and section and key names match regardless of
        ' case.
        Dim sIni = IniTemp("[ACE]", "Programa = 1 ", "[Emisor]", "Nombre=Ñandú")
        Assert.Equal("1", pfwIni_Leer(sIni, "ace", "PROGRAMA"))
        Assert.Equal("Ñandú", pfwIni_Leer(sIni, "Emisor", "Nombre"))
        Assert.Equal("-", pfwIni_Leer(sIni, "ACE", "Falta", "-"))
        ' A missing file gives "" instead of an error.
        Assert.Equal("", pfwIni_Leer(sIni & ".no", "ACE", "Programa"))
        ' Saving into an existing section and a new one leaves the other entries intact.
        Assert.True(pfwIni_Guardar(sIni, "ACE", "Estado", "Generación del XML", True))
        Assert.True(pfwIni_Guardar(sIni, "Nuevo", "Clave", "valor", True))
        Assert.Equal("1", pfwIni_Leer(sIni, "ACE", "Programa"))
        ' "1,2,...,60" is 170 characters (9 one-digit numbers, 51 two-digit numbers, 59 commas).
        ' Chunks of 50 give four pieces, and characters 51 to 100 are stored under Json_1.
        Dim sLargo = String.Join(",", Enumerable.Range(1, 60))
        Assert.True(pfwIni_GuardarGrupo(sIni, "Complementos", "Json", sLargo, 50))
        Assert.Equal(Mid(sLargo, 51, 50), pfwIni_Leer(sIni, "Complementos", "Json_1"))
        ' LeerGrupo joins the pieces back in order.
        Assert.Equal(sLargo, pfwIni_LeerGrupo(sIni, "Complementos", "Json"))
        ' Un valor más corto borra los trozos sobrantes, los espacios en las orillas de un trozo quedan
        ' y el valor por omisión se da una vez
        Assert.True(pfwIni_GuardarGrupo(sIni, "Complementos", "Json", "a  b  c", 3))
        Assert.Equal("a  b  c", pfwIni_LeerGrupo(sIni, "Complementos", "Json"))
        Assert.Equal("-", pfwIni_LeerGrupo(sIni, "Complementos", "Falta", "-"))
    End Sub

    <Fact>
    Public Sub TextoSeLimpia()
        Assert.Equal("Juan de La Cruz", NCase("JUAN DE LA CRUZ"))
        ' Hyphens, underscores and spaces are all removed.
        Assert.Equal("ABC123", CS_QuitarGuiones("ABC-12_3 "))
        Assert.Equal("Jose Maria AEIOU", CS_QuitarAcentos("José María ÁÉÍÓÚ"))
        Assert.Equal("a b c", CS_QuitarSaltos("a" & vbCrLf & "b" & vbLf & "c"))
        Assert.Equal("a b", CS_Trim(vbTab & " a b " & vbCrLf))
        Assert.Equal("", CS_Trim("   "))
        ' Counts the occurrences of the character, three pipes here.
        Assert.Equal(3, CS_CuentaCar("a|b|c|d", "|"c))
        Assert.True(CS_In("PA", "I", "E", "PA"))
        Assert.False(CS_In("T", "I", "E"))
        Assert.Equal("123", CS_SoloNumeros("a1-2.3"))
        Dim boOp, boInval As Boolean
        ' boOp flags an arithmetic operator. With "2*3x" only the digits survive and both flags
        ' are set.
        Assert.Equal("12.5%", CS_Numerico("12.5%", boOp, boInval))
        Assert.False(boOp)
        Assert.Equal("23", CS_Numerico("2*3x", boOp, boInval))
        Assert.True(boOp)
        Assert.True(boInval)
        ' Parentheses make the value negative, and "$", spaces and the thousands comma are
        ' ignored; text with no number gives 0.
        Assert.Equal(-1234.5, CS_Numero("($ 1,234.50)"))
        Assert.Equal(0, CS_Numero("abc"))
    End Sub

    <Fact>
    Public Sub FechasYNumerosSeLeen()
        ' The certificate format is month, day, time and year.
        Assert.Equal(New Date(2024, 3, 5, 10, 20, 30), CVFecha_Certificado("Mar 05 10:20:30 2024"))
        Assert.Equal(New Date(2024, 3, 5), CVFecha("Martes 5 de Marzo del 2024"))
        Assert.Equal(New Date(2024, 3, 5), CVFecha("05/03/2024"))
        Assert.Equal(New Date(2024, 3, 5), CVFecha("05032024"))
        ' Six digits are read as ddmmyy, and "24" becomes 2024.
        Assert.Equal(New Date(2024, 3, 5), CVFecha("050324"))
        ' Eight digits are read as ddmmyyyy.
        Assert.Equal(New Date(1999, 12, 31), CVFecha("31121999"))
        Assert.Equal(New Date(2024, 10, 5), CVFecha("5 October 2024"))
        ' "-" maps to the same year-2099 date that pffFecha prints as "-" under FSL-.
        Assert.Equal(New Date(2099, 12, 31), CVFecha("-"))
        Assert.Equal(New Date(2024, 3, 5, 10, 20, 30), CVFechaT("2024-03-05T10:20:30"))
        ' Empty text gives Date.MinValue rather than an exception.
        Assert.Equal(Date.MinValue, CVFechaT(""))
        Assert.Equal(New Date(2024, 3, 5), CVFechaAMD("2024-03-05"))
        ' With True the time is kept; without it only the date part comes back.
        Assert.Equal(New Date(2024, 3, 5, 10, 20, 30), CVFechaTxt("20240305102030", True))
        Assert.Equal(New Date(2024, 3, 5), CVFechaTxt("2024-03-05 10:20:30"))
        Assert.Equal(New Date(2024, 3, 5), CVFechaF(New Date(2024, 3, 5, 23, 59, 0)))
        Assert.Equal(1234.5, CVDoble("1,234.50"))
        Assert.Equal(-12, CVDoble("(12)"))
        ' A percent sign divides by 100.
        Assert.Equal(0.15, CVDoble("15%"))
        Assert.Equal(5L, CV_ValBinaryToLong("&B0101"))
        ' 64 ones are the two's-complement pattern of -1 in a Long.
        Assert.Equal(-1L, CV_ValBinaryToLong(New String("1"c, 64)))
        Assert.Equal("00000101", CV_ValLongToBinary(5, False, 8))
        ' The default output is grouped in bytes separated by spaces, so 5 ends in "00000000
        ' 00000101".
        Assert.EndsWith("00000000 00000101", CV_ValLongToBinary(5))

        ' A UTC-6, la hora GMT del certificado pierde siempre seis horas, no a veces cinco
        Dim sTZ = Environment.GetEnvironmentVariable("TZ")
        ' In tz database names, Etc/GMT+6 means six hours behind UTC with no daylight saving.
        Environment.SetEnvironmentVariable("TZ", "Etc/GMT+6")
        ' Drops TimeZoneInfo's cached local zone so the new TZ takes effect in this process.
        TimeZoneInfo.ClearCachedData()
        Try
            ' Repeated 500 times so an intermittent wrong offset would show up; 10:20:30 GMT must
            ' always become 04:20:30.
            For i = 1 To 500
                Assert.Equal(New Date(2024, 3, 5, 4, 20, 30), CVFecha_Certificado("Mar 05 10:20:30 2024 GMT"))
            Next
        Finally
            ' Restores TZ and clears the cache again so later tests see the original zone.
            Environment.SetEnvironmentVariable("TZ", sTZ)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub FormulasSeEvaluan()
        Dim lErr As Long
        ' Multiplication binds tighter: 2+3*4 = 2+12 = 14.
        Assert.Equal(14, EvalCM("2+3*4", lErr))
        Assert.Equal(12, EvalCM("2*(3+(4-1))", lErr))
        ' 1>2 is false, so IIF gives 20, plus 1 makes 21.
        Assert.Equal(21, EvalCM("IIF(1>2,10,20)+1", lErr))
        ' 50% is 0.5, and times 200 gives 100.
        Assert.Equal(100, EvalCM("50%*200", lErr))
        ' The second minus negates 3: 5-(-3) = 8.
        Assert.Equal(8, EvalCM("5--3", lErr))
        ' Sumas y restas de izquierda a derecha; un IIF sin comas se evalúa como aritmética
        Assert.Equal(11, EvalCM("10-2+3", lErr))
        ' Evaluated left to right: (1-2)-3 = -4, not 1-(2-3) = 2.
        Assert.Equal(-4, EvalCM("1-2-3", lErr))
        Assert.Equal(5, Eval_IIF_CM("IIF(5)"))
        ' lErr is still 0 after all the formulas above.
        Assert.Equal(0, lErr)
        Assert.Equal(10, Eval_IIF_CM("IIF(3>2,5*2,7)"))
        Assert.True(EvalCondicion("1+1=2"))
        Assert.False(EvalCondicion("3>2 AND 1>2"))
        Assert.True(EvalCondicion("(1<2) AND (2<3)"))
        Assert.True(EvalCondicion("NOT (1>2)"))
        ' Searching forward from the "+" at 3 returns 6, the last digit of 345; searching backward
        ' from the "*" at 7 returns 4, its first digit.
        Assert.Equal(6L, fpEncuentraOper("12+345*6", 3, True))
        Assert.Equal(4L, fpEncuentraOper("12+345*6", 7, False))
        Assert.True(fpTieneOpNum("2+3"))
        Assert.False(fpTieneOpNum("abc"))
        ' El segundo operando empieza tras el signo, un 0 es número y una letra no
        Assert.True(EvalCondicion("20-10=10"))
        Assert.True(EvalCondicion("12+30=42"))
        Assert.Equal(1, EvalCM("IIF(20-10=10,1,2)", lErr))
        Assert.True(fpTieneOpNum("12+30"))
        Assert.True(fpTieneOpNum("0+5"))
        Assert.False(fpTieneOpNum("a+b"))
        Assert.True(fpTieneOpNum("10-0"))
        Assert.True(fpTieneOpNum("ab+c+12+3"))
        Assert.True(fpTieneOpCond("a>=b"))
        ' El último operador de "a<=b" es "<=" en 2, no su "=" en 3
        Dim args As Object() = {"a<=b", 1L, 0L, 0L, CByte(10)}
        ' The private routine is found by name through reflection, so renaming it breaks this test
        ' only at run time. Invoke copies its ByRef results back into args.
        GetType(ACE_CFDI.modCFD).Assembly.GetType("ACE_CFDI.modACE_Comun").GetMethod("subCondLastOp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, args)
        Assert.Equal({2L, 2L}, {args(3), args(2)})
        Assert.False(fpTieneOpCond("ab"))
    End Sub

    <Fact>
    Public Sub FormulaQueNoSeEvaluaAvisaAlLlamador()
        Dim lErr As Long = 0
        ' An unknown function leaves the result at 0 and sets lErr to 1 for the caller to check.
        Assert.Equal(0, EvalCM("2*X(3)", lErr))
        Assert.Equal(1L, lErr)
    End Sub

    <Fact>
    Public Sub NumerosFechasYPeriodosSeFormatean()
        ' Format names match regardless of case.
        Assert.Equal("1,234.50", pffNum(1234.5, "MilesF2"))
        ' Negatives go in parentheses with inner spaces. Zero prints as "-" under MILESF2 but as
        ' "0.00" under MILESF02.
        Assert.Equal("( 1,234.50 )", pffNum(-1234.5, "MILESF2"))
        Assert.Equal("-", pffNum(0, "MILESF2"))
        Assert.Equal("0.00", pffNum(0, "MILESF02"))
        Assert.Equal("1.123457", pffNum(1.1234567, "MILESF6"))
        Assert.Equal("12.50", pffNum(12.5, "DEC_E2"))
        ' DEC_E drops the decimals of a whole number.
        Assert.Equal("12", pffNum(12, "DEC_E2"))
        Assert.Equal("-0.50", pffNum(-0.5, "MILES2"))
        Assert.Equal("16.00 %", pffNum(0.16, "POR"))
        Assert.Equal("16 %", pffNum(0.16, "%2E"))
        ' Under %2EE, -1 prints as "Exento".
        Assert.Equal("Exento", pffNum(-1, "%2EE"))
        Assert.Equal("1,234.5", pffNum(1234.5, "DECALL"))
        Assert.Equal("$  1,000.-", pffNum(1000, "DENOM"))
        ' MILD2 rounds 1234.5678 to 1,234.57, and MILF3 keeps three decimals.
        Assert.Equal("1,234.57", pffNum(1234.5678, "MILD2"))
        Assert.Equal("1,234.568", pffNum(1234.5678, "MILF3"))
        Dim f As New Date(2024, 3, 5, 15, 4, 0)
        Assert.Equal("Martes, 5 de Marzo de 2024", pffFecha(f, "FL"))
        Assert.Equal("5 de Marzo", pffFecha(f, "FSL", False))
        Assert.Equal("05-Mar 2024 15:04:00", pffFecha(f, "FCHC"))
        ' March falls in the second two-month period.
        Assert.Equal("2do Bimestre de 2024", pffFecha(f, "BIM"))
        Assert.Equal("-", pffFecha(New Date(2099, 12, 31), "FSL-"))
        Assert.Equal("2024-03-05T15:04:00", pffFecha(f, "FT"))
        ' The search form is month-day-year between "#" marks.
        Assert.Equal("#03-5-2024 15:04:00#", pffFecha_Busq(f, True))
        ' Within one year neither date shows the year; across a year change both do.
        Assert.Equal("5 de Enero al 10 de Febrero", pffPeriodo(New Date(2023, 1, 5), New Date(2023, 2, 10), "FSL"))
        Assert.Equal("20 de Diciembre de 2023 al 5 de Enero de 2024", pffPeriodo(New Date(2023, 12, 20), New Date(2024, 1, 5), "FSL"))
    End Sub

    <Fact>
    Public Sub CantidadesEnLetra()
        ' The integer part is spelled out and the cents follow as nn/100 with a currency label.
        ' True switches to dollars, and a code replaces M.N.
        Assert.Equal("Un Mil doscientos treinta y cuatro Pesos 56/100 M.N.", CS_Cantidad_Letra(1234.56))
        Assert.Equal("Veintiun Dolares 50/100 USD", CS_Cantidad_Letra(21.5, True))
        Assert.Equal("Un Millón 00/100 EUR", CS_Cantidad_Letra(1000000, False, "EUR"))
        Assert.Equal("Dos Mil Millones Pesos 00/100 M.N.", CS_Cantidad_Letra(2000000000))
        Assert.Equal("Cero Pesos 00/100 M.N.", CS_Cantidad_Letra(0))
        ' 1234.996 rounds to 1235 with 00 cents.
        Assert.Equal("Un Mil doscientos treinta y cinco Pesos 00/100 M.N.", CS_Cantidad_Letra(1234.996))
        ' A negative amount gives an empty string.
        Assert.Equal("", CS_Cantidad_Letra(-5))
    End Sub

    <Fact>
    Public Sub CamposDeCapturaEnControles()
        ' The controls sit on a shown form so they have handles and a binding context while they
        ' are filled and read.
        Using f As New Form
            Dim cbPer As New ComboBox, cbNum As New ComboBox, cbEje As New ComboBox
            Dim lb As New Label, tx As New TextBox, txFecha As New TextBox, txNum As New TextBox
            f.Controls.AddRange({cbPer, cbNum, cbEje, lb, tx, txFecha, txNum})
            f.Show()
            pfaCB_Periodo(cbPer, 2024)
            ' One year gives 28 entries, with January as item 0.
            Assert.Equal(28, cbPer.Items.Count)
            Assert.Equal("Enero de 2024", cbPer.GetItemText(cbPer.Items(0)))
            cbPer.SelectedIndex = 12
            Assert.Equal(21, cbPer.SelectedValue)
            ' The third argument narrows the list to 12 items.
            pfaCB_Periodo(cbPer, 2024, 3)
            Assert.Equal(12, cbPer.Items.Count)
            Assert.False(pfc_CB_Numeros(cbNum, 1, 5))
            Assert.Equal("5", cbNum.GetItemText(cbNum.Items(4)))
            Assert.False(pfrEMS_Ejercicios(cbEje))
            ' One entry per year from 2015 to AP_EjercicioMax, with 2015 selected.
            Assert.Equal(SELBEVIO.modACE_Comun.AP_EjercicioMax - 2014, cbEje.Items.Count)
            Assert.Equal(2015, cbEje.SelectedValue)

            tx.Text = "texto"
            ' Besides recoloring the label, the call selects the whole text of tx, five characters
            ' here.
            pfcTx_Foco(lb, "Am/Az", True, tx)
            Assert.Equal(Color.Navy, lb.BackColor)
            Assert.Equal(Color.Yellow, lb.ForeColor)
            Assert.Equal(5, tx.SelectionLength)
            ' Passing False disables the box and switches it to gray with navy text.
            pfcTx_Chk(tx, False)
            Assert.False(tx.Enabled)
            Assert.Equal(Color.LightGray, tx.BackColor)
            Assert.Equal(Color.Navy, tx.ForeColor)

            Dim boCancel, boSalir, boEnProceso As Boolean
            txFecha.Text = "5 de marzo de 2024"
            ' Parses the Spanish text and rewrites the box in FSL form with the month capitalized.
            Dim fRet = pfcTB_Fecha_Validar(txFecha, Nothing, "FSL", Nothing, Nothing, "Fecha", "Fecha", "Captura", boCancel, boSalir, Nothing, boEnProceso)
            Assert.Equal(New Date(2024, 3, 5), fRet)
            Assert.Equal("5 de Marzo de 2024", txFecha.Text)
            Assert.False(boCancel)
            Assert.False(boSalir)
            ' A date in 1900 is refused: boCancel is set and one message appears, titled with the
            ' caption argument.
            txFecha.Text = "01/01/1900"
            Dim titulos = ConMensajes(Sub() fRet = pfcTB_Fecha_Validar(txFecha, Nothing, "FSL", Nothing, Nothing, "Fecha", "La fecha", "Captura", boCancel, boSalir, Nothing, boEnProceso))
            Assert.True(boCancel)
            Assert.Equal({"Captura"}, titulos)

            txNum.Text = "2*(3+4)"
            ' The box is evaluated as a formula, 2*(3+4) = 14, checked against the 1000 limit and
            ' rewritten as "14.00".
            Dim dRet = SELBEVIO.modACE_Comun.pfcTB_Num_Validar(txNum, 0, "MILESF2", False, 1000, 0, "Máx", "Mín", "Captura", boCancel, boSalir, boEnProceso)
            Assert.Equal(14, dRet)
            Assert.Equal("14.00", txNum.Text)
            Assert.False(boCancel)
            txNum.Text = "15"
            ' With POR2 and True, "15" is read as a percentage and returned as 0.15.
            Assert.Equal(0.15, SELBEVIO.modACE_Comun.pfcTB_Num_Validar(txNum, 0, "POR2", True, 1, 0, "Máx", "Mín", "Captura", boCancel, boSalir, boEnProceso), 6)
            txNum.Text = "5000"
            ' 5000 exceeds the 1000 maximum, so 0 comes back, boCancel is set and one message is
            ' shown.
            titulos = ConMensajes(Sub() dRet = SELBEVIO.modACE_Comun.pfcTB_Num_Validar(txNum, 0, "MILESF2", False, 1000, 0, "Máx", "Mín", "Captura", boCancel, boSalir, boEnProceso))
            Assert.Equal(0, dRet)
            Assert.True(boCancel)
            Assert.Equal({"Captura"}, titulos)
        End Using
    End Sub

    <Fact>
    Public Sub InformacionDelSistema()
        ' Under Mono on Unix the version text is "Unix", and the Vista and XP answers follow
        ' OSVersion.
        Assert.Equal("Unix", pfw_VersionWin())
        Assert.Equal(Environment.OSVersion.Version.Major >= 6, pfw_Vista())
        Assert.Equal(Not pfw_Vista(), pfw_VersionWXP())
        Assert.False(pfw_VersionW95())
        Assert.False(String.IsNullOrEmpty(pfw_VersionWindows()))
        ' The local drive is "/", and "C:\" maps to the same volume number.
        Assert.Equal("/", pfw_HDD_Local())
        Assert.NotEqual(0L, pfw_HDD_Num("/"))
        Assert.Equal(pfw_HDD_Num("/"), pfw_HDD_Num("C:\"))
        Assert.Equal(New DriveInfo("/").TotalSize / 1024 / 1024 / 1024, pfw_HDD_Tamanyo_GB("/"), 3)
        Assert.Equal(3, pfw_HDD_Tipo("/"))
        ' A missing path reports type 1 and "/" reports type 3; a UNC path counts as network, with
        ' type 4.
        Assert.Equal(1, pfw_HDD_Tipo("/no/existe"))
        Dim iTipo As Long
        Assert.True(pfw_HDD_Red("\\servidor\datos", iTipo))
        Assert.Equal(4L, iTipo)
        Assert.False(pfw_HDD_Red("/", iTipo))
        Assert.Equal(3L, iTipo)

        ' Mono emulates the registry, so the test writes the processor key itself for pfw_CPU_MHz
        ' to read.
        Using k = Registry.LocalMachine.CreateSubKey("HARDWARE\DESCRIPTION\System\CentralProcessor\0")
            k.SetValue("~MHz", 2400)
            k.SetValue("VendorIdentifier", "AuthenticAMD")
        End Using
        Assert.Equal(2400L, pfw_CPU_MHz())
        Assert.Equal(2L, pfw_CPU_ProcL())
        Dim sDao = CarpetaTemp() & "dao/"
        Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Shared Tools\Dao350")
            k.SetValue("Path", sDao & "dao350.dll")
        End Using
        ' The DLL's folder comes back with the trailing "/" replaced by "\".
        Assert.Equal(sDao.TrimEnd("/"c) & "\", pfwd_DAO())
    End Sub

    <Fact>
    Public Sub CodificacionDeLineasYTexto()
        ' Encoding changes the text after the first two characters, and decoding with the same two
        ' numbers restores it.
        Dim sCod = pfcAP_CodificarLinea("Hola Mundo 123", 4, 1)
        Assert.NotEqual("Hola Mundo 123", Mid(sCod, 3))
        Assert.Equal("Hola Mundo 123", pfcAP_DeCodificarLinea(sCod, 4, 1))
        ' DecodeUTF8 repairs the double-encoded text and leaves a trailing space.
        Assert.Equal("exhibición ", DecodeUTF8("exhibiciÃ³n"))
        ' isUTF8 reports UTF-8 bytes that were read as single-byte text, not proper accented
        ' characters.
        Assert.True(isUTF8("exhibiciÃ³n"))
        Assert.False(isUTF8("exhibición"))
        Assert.Equal("exhibición", Utf8Iso("exhibiciÃ³n"))
        ' The prefix takes the first characters while the length stays 36, and two calls give
        ' different values.
        Dim sUUID = NuevoUUID("ABC")
        Assert.Equal(36, sUUID.Length)
        Assert.StartsWith("ABC", sUUID)
        Assert.NotEqual(NuevoUUID(""), NuevoUUID(""))
        Dim sArch = CarpetaTemp() & "u.txt"
        ' Detection relies on the byte-order mark: UTF-8 with a BOM, then UTF-16 little-endian
        ' with a BOM.
        File.WriteAllText(sArch, "ñ", New System.Text.UTF8Encoding(True))
        Assert.Equal(System.Text.Encoding.UTF8.WebName, GetFileEncoding(sArch).WebName)
        File.WriteAllText(sArch, "n", New System.Text.UnicodeEncoding(False, True))
        Assert.Equal(System.Text.Encoding.Unicode.WebName, GetFileEncoding(sArch).WebName)
    End Sub

    <Fact>
    Public Sub RfcImssYEstados()
        ' Dashes separate the letters, the birth date and the last three characters; both four and
        ' three letters are accepted.
        Assert.Equal("ABCD-800101-XY1", SELBEVIO.modACE_Comun.CS_RFC("abcd800101xy1"))
        Assert.Equal("ABC-800101-XY1", SELBEVIO.modACE_Comun.CS_RFC("ABC800101XY1"))
        ' Month 13, or input that is too short, yields "".
        Assert.Equal("", SELBEVIO.modACE_Comun.CS_RFC("ABCD801301XY1"))
        Assert.Equal("", SELBEVIO.modACE_Comun.CS_RFC("ABC"))
        ' CS_RFC_Empl also accepts the ten-character form without the last three.
        Assert.Equal("ABCD-800101", SELBEVIO.modACE_Comun.CS_RFC_Empl("ABCD800101"))
        Assert.Equal("ABCD-800101-XY1", SELBEVIO.modACE_Comun.CS_RFC_Empl("ABCD800101XY1"))
        ' Separators are stripped and the eleven digits regrouped as 2-2-2-4-1.
        Assert.Equal("12-34-56-7890-1", SELBEVIO.modACE_Comun.CS_IMSS("12-345 67890_1"))
        Assert.Equal("Número", SELBEVIO.modACE_Comun.CS_TipoChr("7"))
        ' "&" counts as an uppercase letter, and unknown symbols give "?????".
        Assert.Equal("LetraMayusc", SELBEVIO.modACE_Comun.CS_TipoChr("&"))
        Assert.Equal("?????", SELBEVIO.modACE_Comun.CS_TipoChr("#"))
        Assert.Equal(12.5, SELBEVIO.modACE_Comun.CS_Null("12.5"))
        Assert.Equal(0, SELBEVIO.modACE_Comun.CS_Null(Nothing))
        Assert.Equal(0, SELBEVIO.modACE_Comun.CS_Null("x"))
        ' The second argument picks the output form. A name outside the table gives "00" for
        ' DIPSS2003 and comes back unchanged for Completo.
        Assert.Equal("09", SELBEVIO.modACE_Comun.pfc_ClaveEstado("Ciudad de México", "SAT"))
        Assert.Equal("NL", SELBEVIO.modACE_Comun.pfc_ClaveEstado("19", "Abrev"))
        Assert.Equal("GUANAJUATO", SELBEVIO.modACE_Comun.pfc_ClaveEstado("gto", "Completo"))
        Assert.Equal("GRO", SELBEVIO.modACE_Comun.pfc_ClaveEstado("Guerrero", "SAT_INE"))
        Assert.Equal("00", SELBEVIO.modACE_Comun.pfc_ClaveEstado("Atlántida", "DIPSS2003"))
        Assert.Equal("Atlántida", SELBEVIO.modACE_Comun.pfc_ClaveEstado("Atlántida", "Completo"))
    End Sub

    <Fact>
    Public Sub RutasYArchivos()
        Assert.Equal("C:\a\", SELBEVIO.modACE_Comun.pfwPath_Dir("C:\a\b.xml"))
        ' DirFuente returns the folder above the file's folder.
        Assert.Equal("C:\a\", SELBEVIO.modACE_Comun.pfwPath_DirFuente("C:\a\b\c.xml"))
        Assert.Equal("b", SELBEVIO.modACE_Comun.pfwPath_Archivo("C:\a\b.xml", False))
        Assert.Equal("b.xml", SELBEVIO.modACE_Comun.pfwPath_Archivo("C:\a\b.xml"))
        Assert.Equal("xml", SELBEVIO.modACE_Comun.pfwPath_Extencion("C:\a\b.xml"))
        ' A name without a dot yields its last three characters.
        Assert.Equal("DME", SELBEVIO.modACE_Comun.pfwPath_Extencion("README"))
        Assert.Equal("C:\f\fact_v2.xml", SELBEVIO.modACE_Comun.pfw_Archivo_CambiaFin("C:\f\fact.xml", "_v2"))
        Assert.Equal("C:\f\fact.pdf", SELBEVIO.modACE_Comun.pfw_Archivo_ExtCambia("C:\f\fact.xml", "pdf"))
        Dim sDir = CarpetaTemp() & "nueva/sub"
        ' Creates the nested folders, returns False and appends "\" to the ByRef path, hence the
        ' TrimEnd before Directory.Exists.
        Assert.False(SELBEVIO.modACE_Comun.pfwPath_DirVerif(sDir))
        Assert.True(Directory.Exists(sDir.TrimEnd("\"c)))
        Assert.EndsWith("\", sDir)
        Assert.True(SELBEVIO.modACE_Comun.pfwPath_Valido("/tmp/a.xml"))
        ' Only rooted paths are accepted.
        Assert.False(SELBEVIO.modACE_Comun.pfwPath_Valido("relativo.xml"))
        Dim sArch = CarpetaTemp() & "borrar.txt"
        File.WriteAllText(sArch, "x")
        ' False means the file was deleted.
        Assert.False(SELBEVIO.modACE_Comun.pfw_Archivo_Eliminar(sArch))
        Assert.False(File.Exists(sArch))
    End Sub

    <Fact>
    Public Sub ProgramasYVentanaDeProgreso()
        Dim sSalida = CarpetaTemp() & "salida.txt"
        Dim sValor As String = Nothing
        ' Runs the program, returns its standard output in sValor and also copies it to sSalida.
        SELBEVIO.modACE_Comun.pfw_Proceso("/bin/echo", "hola mundo", sValor, sSalida)
        Assert.Equal("hola mundo" & vbLf, sValor)
        Assert.Equal(sValor, File.ReadAllText(sSalida))
        ' Más salida de la que cabe en el tubo no detiene al programa ni a quien lo espera
        Assert.True(Task.Run(Sub() SELBEVIO.modACE_Comun.pfw_Proceso("/usr/bin/seq", "1 30000", sValor)).Wait(30000))
        Assert.EndsWith(vbLf & "30000" & vbLf, sValor)
        Assert.False(SELBEVIO.modACE_Comun.pfw_PrevInstance())
        ' Una segunda copia del programa que corre las pruebas, que espera a su padre; Mono la llama mono-sgen
        Dim sExe = File.ReadAllText("/proc/self/cmdline").Split(Chr(0)).First(Function(s) s.EndsWith(".exe"))
        Using p = Process.Start("mono", sExe & " --port 1 --parentprocessid " & Process.GetCurrentProcess.Id)
            Try
                ' The check must see a second instance while the child runs, and Kill in Finally
                ' stops the child even when the assertion fails.
                Assert.True(Esperar(Function() SELBEVIO.modACE_Comun.pfw_PrevInstance()))
            Finally
                p.Kill()
            End Try
        End Using
        Using frm As New frmUTC_Proceso
            frm.Show()
            ' Sets both label and bar. 150 is not accepted by the bar, so only the label changes.
            Assert.False(SELBEVIO.modACE_Comun.pfw_Proceso(frm, 40, "Procesando"))
            Assert.Equal("Procesando", frm.lbEstado.Text)
            Assert.Equal(40, frm.Progreso1.Value)
            Assert.False(SELBEVIO.modACE_Comun.pfw_Proceso(frm, 150, "Fuera de rango"))
            Assert.Equal("Fuera de rango", frm.lbEstado.Text)
            Assert.Equal(40, frm.Progreso1.Value)
            frm.ActualizarProgreso(20, "Paso 20")
            Assert.Equal(50, frm.Progreso1.Value)
            ' Cancel leaves "Progreso-Cancelar" in the shared gsTexto, which is cleared so later
            ' tests start without it.
            frm.btCancelar.PerformClick()
            Assert.Equal("Progreso-Cancelar", SELBEVIO.modACE_Comun.gsTexto)
            SELBEVIO.modACE_Comun.gsTexto = ""
        End Using
    End Sub

End Class
