' Shared helpers for a Windows Forms program: checking numeric text boxes against limits, filling
' a year combo, splitting and checking backslash paths, mailing a notice with attachments,
' spotting another running copy, driving a progress form and rewriting XML invoice files. The XML
' path runs from pfXML_DarFormato, which picks the files, through pfXML_UTF8, which backs up,
' cleans and re-declares each file, to pfCFD_VerifComplemento when a file holds two
' cfdi:Complemento openings. Functions that report errors return True on failure and False on
' success, with the message coming back through a ByRef sError. Backup and dialog folders come
' from pfaUbic; mail server settings come from GetSetting.
Imports System.Net.Mail

Namespace SELBEVIO
Partial Module modACE_Comun
    ''' <summary>
    ''' Validates and normalises the text of a numeric control. The early returns leave boSalir True
    ''' and give back dValor unchanged: when the state is 0, the control is disabled, the text is
    ''' empty or "-" with a zero value, or the text already equals pffNum's rendering of dValor.
    ''' Past those, the result is the accepted value, or 0 when the value is rejected or cannot be
    ''' evaluated. boCancel tells the caller to keep focus.
    ''' </summary>
    Public Function pfcTB_Num_Validar(ctrNumerico As Control, dValor As Double, sFormat As String, boPorcentaje As Boolean, _
                                      dValorMax As Double, dValorMin As Double, sMsgMax As String, sMsgMin As String, _
                                      sTitMsg As String, ByRef boCancel As Boolean, ByRef boSalir As Boolean, ByRef boEnProceso As Boolean, _
                                      Optional byEstado As Byte = 1) As Double
        ' Any runtime error skips only the failing statement, so validation carries on with
        ' whatever values were already set.
        On Error Resume Next
        boSalir = True
        boCancel = False
        If byEstado = 0 Or ctrNumerico.Enabled = False Then Return dValor
        ' These two texts are sentinels. 999999999.99 stands for an open upper bound and -1 for
        ' the minimum wage. boSalir is False for both.
        If ctrNumerico.Text = "En Adelante" Then boSalir = False : Return 999999999.99
        If ctrNumerico.Text = "Salario Mínimo" Then boSalir = False : Return -1
        If (ctrNumerico.Text = vbNullString Or ctrNumerico.Text = "-") And dValor = 0 Then Return dValor
        ' Unchanged text means nothing was edited, so the stored value comes back without checking
        ' the limits again.
        If ctrNumerico.Text = pffNum(dValor, sFormat, 0) Then Return dValor
        boSalir = False
        ' boEnProceso stays True while validating and is reset at both exits below.
        boEnProceso = True
        Dim dValorNvo As Double
        Dim sValor As String
        Dim boCompleja As Boolean
        Dim lError As Long
        ' Empty text, "-" and "0" all give 0. Other text goes through CS_Numerico, which flags
        ' expressions in boCompleja.
        If ctrNumerico.Text <> vbNullString And ctrNumerico.Text <> "-" And ctrNumerico.Text <> "0" Then
            sValor = CS_Numerico(ctrNumerico.Text, boCompleja, False)
            ' Plain numbers are converted from the cleaned text. Expressions are evaluated from
            ' the original text by EvalCM, which reports failure through lError.
            If Not boCompleja Then dValor = CVDoble(sValor)
            If boCompleja Then
                lError = 0
                dValor = EvalCM(ctrNumerico.Text, lError)
                ' A failed evaluation returns 0 with boCancel set, after telling the user.
                If lError <> 0 Then
                    MsgBox("No se puede Evaluar la Función...", MsgBoxStyle.Critical, sTitMsg)
                    boCancel = True
                    boEnProceso = False
                    Return 0
                End If
            End If
        Else
            dValor = 0
        End If
        If boPorcentaje = True Then
            ' dValorNvo is still 0 here, so the test requires a non-zero value outside -1..1 that
            ' was typed without "%". For example, typing 16 in a percent field gives 0.16, while
            ' 0.16 or "16%" are left unscaled.
            If (dValor > 1 Or dValor < -1) And dValor <> dValorNvo And InStr(1, ctrNumerico.Text, "%", CompareMethod.Text) = 0 Then
                If ctrNumerico.Text <> pffNum(dValor, sFormat, 0) Then dValor = dValor / 100
            End If
        End If
        ' Limits are compared after percent scaling, so they are in stored units, such as 0.5 for
        ' fifty per cent. A rejected value leaves the text as typed and returns 0.
        If dValor > dValorMax Then
            MsgBox(sMsgMax & ", Favor de Verificar...", MsgBoxStyle.Information, sTitMsg)
            boCancel = True
        ElseIf dValor < dValorMin Then
            MsgBox(sMsgMin & ", Favor de verificar...", MsgBoxStyle.Information, sTitMsg)
            boCancel = True
        Else
            ' Writing the canonical text back makes the next call hit the unchanged-text early
            ' return.
            If ctrNumerico.Text <> pffNum(dValor, sFormat, 0) Then ctrNumerico.Text = pffNum(dValor, sFormat, 0)
            boCancel = False
            dValorNvo = dValor
        End If
        boEnProceso = False
        Return dValorNvo
    End Function

    ''' <summary>
    ''' Fills the combo with the years from 2015 through AP_EjercicioMax, each item carrying the
    ''' year as both id and name. The list is empty if the maximum is below 2015. Returns False
    ''' normally and True after showing a load error.
    ''' </summary>
    Public Function pfrEMS_Ejercicios(cb As ComboBox) As Boolean
        On Error GoTo NotificaError
        Dim clhlist = New List(Of ComboList)
        For lx As Integer = 2015 To AP_EjercicioMax
            clhlist.Add(New ComboList(lx, lx))
        Next
        cb.DataSource = clhlist
        ' These strings are resolved as property names on the ComboList items.
        cb.DisplayMember = "name"
        cb.ValueMember = "id"
        cb.Visible = True

        Exit Function
NotificaError:
        MsgBox("Error al cargar los ejercicios." & vbNewLine & "Error # " & Err.Number & "; " & Err.Description, MsgBoxStyle.Critical, "Despacho Fiscal Ejemplo - CFDI")
        Return True
    End Function

    ''' <summary>
    ''' Keeps the text up to and including the last backslash: "C:\a\b.xml" gives "C:\a\". Input
    ''' without a backslash comes back whole. Forward slashes are not treated as separators.
    ''' </summary>
    Public Function pfwPath_Dir(sPath As String) As String
        Dim lPos As Long = InStrRev(sPath, "\", , CompareMethod.Text)
        If lPos > 0 Then
            Return Mid$(sPath, 1, CInt(lPos))
        Else
            Return sPath
        End If
    End Function

    ''' <summary>
    ''' Goes up one more level. In "C:\a\b\c.xml" the last backslash is at 7 and the previous one at
    ''' 5, giving "C:\a\". With a single backslash the input comes back whole.
    ''' </summary>
    Public Function pfwPath_DirFuente(sPath As String) As String
        Dim lPos As Long = InStrRev(sPath, "\", , CompareMethod.Text)
        If lPos > 0 Then
            Dim lPos2 As Long = InStrRev(sPath, "\", lPos - 1, CompareMethod.Text)
            If lPos2 > 0 Then Return Mid$(sPath, 1, CInt(lPos2)) Else Return sPath
        Else
            Return sPath
        End If
    End Function

    ''' <summary>
    ''' Makes sure the folder exists, returning True when it still does not. The ByRef path gets a
    ''' trailing backslash that the caller keeps. Creation errors are swallowed, so the final
    ''' DirectoryExists check is the only report.
    ''' </summary>
    Public Function pfwPath_DirVerif(ByRef sPath As String) As Boolean
        On Error Resume Next
        If Mid(sPath, sPath.Length) <> "\" Then sPath = sPath & "\"
        Dim sDir As String = Mid(sPath, 1, sPath.Length - 1)
        If My.Computer.FileSystem.DirectoryExists(sDir) = False Then
            My.Computer.FileSystem.CreateDirectory(sDir)
        End If
        Err.Clear()
        Return My.Computer.FileSystem.DirectoryExists(sDir) = False
    End Function

    ''' <summary>
    ''' Returns the part after the last backslash, with or without its extension. LastIndexOf is
    ''' 0-based while lPos is 1-based, so for "C:\d\f.xml" lPos is 5 and the dot index is 6. That
    ''' gives length 1 and "f", or length 5 and "f.xml" with boIncExt.
    ''' </summary>
    Public Function pfwPath_Archivo(sPath As String, Optional boIncExt As Boolean = True) As String
        Dim lPos As Long = InStrRev(sPath, "\", , CompareMethod.Text)
        If lPos > 0 Then
            Dim lLong As Long = sPath.LastIndexOf("."c)
            ' A dot before the last backslash belongs to a folder, so the whole name is kept.
            If lLong < lPos Then lLong = sPath.Length
            If boIncExt Then lLong = sPath.Length
            lLong = lLong - lPos
            Return Mid$(sPath, CInt(lPos + 1), CInt(lLong))
        Else
            Return sPath
        End If
    End Function

    ''' <summary>
    ''' Returns the text after the last dot. Without a dot it returns the last three characters, so
    ''' "README" gives "DME".
    ''' </summary>
    Public Function pfwPath_Extencion(sPath As String) As String
        Dim lPos As Long = InStrRev(sPath, ".", , CompareMethod.Text)
        If lPos > 0 Then
            Return Mid$(sPath, CInt(lPos + 1))
        Else
            Return Mid$(sPath, sPath.Length - 2)
        End If
    End Function

    ''' <summary>
    ''' A path is valid when it has no invalid characters and is either a UNC path or rooted on one
    ''' of the machine's logical drives. Drives are compared ignoring case. A relative path has an
    ''' empty root and fails.
    ''' </summary>
    Public Function pfwPath_Valido(sPath As String) As Boolean
        Try
            ' The result is unused; the call is here so that a malformed path throws into the
            ' Catch and returns False.
            Dim pthInfo = IO.Path.GetDirectoryName(sPath)
            If Not pfwPath_EsNombreValido(sPath) Then Return False
            If Not sPath.StartsWith("\\") Then
                Dim sRoot = IO.Path.GetPathRoot(sPath)
                If sPath = "" OrElse Not IO.Directory.GetLogicalDrives().Contains(sRoot, StringComparer.OrdinalIgnoreCase) Then Return False
            End If
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Nothing is invalid. Otherwise each invalid character from the platform is searched for in
    ''' turn.
    ''' </summary>
    Private Function pfwPath_EsNombreValido(sPath As String) As Boolean
        If sPath Is Nothing Then Return False
        For Each item In IO.Path.GetInvalidPathChars()
            If InStr(sPath, item) > 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sends a notice to the fixed support mailbox through SMTP, showing progress when
    ''' boMostrarProceso is set. sAdjuntos holds file paths separated by "||".
    ''' </summary>
    Public Sub pfw_CorreoACE(sAsunto As String, sMensaje As String, boHTML As Boolean, sAdjuntos As String)
        ' Declared outside Try so that Finally frees them, and with them the attached files
        Dim mailMessage As MailMessage = Nothing
        Dim smtp As SmtpClient = Nothing
        Try
            If boMostrarProceso = True Then pfaProceso("Enviando correo electrónico a Despacho Fiscal Ejemplo", "Cargando datos del correo.", 0, True)

            mailMessage = New MailMessage()
            mailMessage.From = New MailAddress("avisos@despachofiscal.example")
            mailMessage.To.Add("soporte@despachofiscal.example")
            mailMessage.Subject = sAsunto
            mailMessage.IsBodyHtml = boHTML
            mailMessage.Body = sMensaje
            If sAdjuntos <> "" Then
                ' Empty pieces are skipped, so "a.pdf||||b.xml" attaches two files.
                Dim sArchivos As String() = Split(sAdjuntos, "||", -1, CompareMethod.Text)
                Dim attachment As System.Net.Mail.Attachment
                For lx As Long = 0 To sArchivos.LongCount - 1
                    If sArchivos(lx) <> "" Then
                        ' Attachment opens the file at once, so a missing or locked file throws
                        ' here and the message is never sent.
                        attachment = New System.Net.Mail.Attachment(sArchivos(lx))
                        mailMessage.Attachments.Add(attachment)
                    End If
                Next
            End If

            If boMostrarProceso = True Then pfaProceso("Enviando correo electrónico a Despacho Fiscal Ejemplo", "Cargando datos del correo.", 0, True)
            smtp = New SmtpClient()
            smtp.UseDefaultCredentials = False
            smtp.Credentials = New System.Net.NetworkCredential("avisos@despachofiscal.example", "<SMTP_PASSWORD>")
            ' Port 587 with EnableSsl upgrades the connection through STARTTLS. Servidor and Puerto
            ' under SELBEVIO/Correo point it at another server.
            smtp.Port = CInt(GetSetting("SELBEVIO", "Correo", "Puerto", "587"))
            smtp.EnableSsl = True
            ' Host and port are read on every call, so changed settings take effect on the next
            ' message.
            smtp.Host = GetSetting("SELBEVIO", "Correo", "Servidor", "smtp.gmail.com")

            If boMostrarProceso = True Then pfaProceso("Enviando correo electrónico a: " & mailMessage.To(0).ToString, 40)
            smtp.Send(mailMessage)
            If boMostrarProceso = True Then pfaProceso("Correo elctrónico enviado a : " & mailMessage.To(0).ToString, 100)

            ' Pauses 1.5 seconds so the final progress text stays visible before the form closes.
            System.Threading.Thread.Sleep(1500)
            gsTexto = "Progreso||Descargar"
            pfaProcesoCerrar()
        Catch ex As Exception
            ' Send errors are only shown to the user; the caller is not told. The progress form closes.
            If boMostrarProceso = True Then pfaProcesoCerrar()
            MsgBox("Error al enviar el correo electrónico" & vbNewLine & ex.Message.ToString, MsgBoxStyle.Critical, "Envío de correo electrónico")
        Finally
            If mailMessage IsNot Nothing Then mailMessage.Dispose()
            If smtp IsNot Nothing Then smtp.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when another copy of the program runs. Process.GetProcessesByName includes the
    ''' current process, so an upper bound above 0 means at least two matches.
    ''' </summary>
    Public Function pfw_PrevInstance() As Boolean
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then 'Doy true si ya se está ejecutando
            Return True
        Else
            ' Mono names only the current process after the program: the other copies carry the
            ' runtime's name (mono-sgen), and their command line names the program's exe.
            Dim pActual As Process = Process.GetCurrentProcess
            ' The candidates are processes named after this program's executable file, minus its
            ' extension, other than this one.
            For Each p As Process In Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(pActual.MainModule.FileName))
                If p.Id <> pActual.Id AndAlso IO.File.Exists("/proc/" & p.Id & "/cmdline") Then
                    ' /proc/<id>/cmdline lists the arguments separated by NUL characters. A match
                    ' is any argument whose file name is this process's name plus ".exe".
                    If IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(Chr(0)).Any(Function(sArg) IO.Path.GetFileName(sArg) = pActual.ProcessName & ".exe") Then Return True
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Updates the label and bar, then pumps messages so the form repaints inside long loops. CInt
    ''' rounds to even, so 50.5 shows as 50. A value outside the bar's range throws, and the throw
    ''' is skipped by Resume Next. Always returns False.
    ''' </summary>
    Public Function pfw_Proceso(frmProceso As frmUTC_Proceso, dPorc As Double, sTexto As String) As Boolean
        On Error Resume Next
        frmProceso.lbEstado.Text = sTexto
        frmProceso.Progreso1.Value = CInt(dPorc)
        Application.DoEvents()
        Return False
    End Function

    ''' <summary>
    ''' Cleans one XML file, or when sArchivo is empty, files chosen in a multi-select dialog. The
    ''' dialog opens in the folder stored under "XML_Formato" and stores the folder of the first
    ''' pick. Cancelling returns False; any reported error returns True.
    ''' </summary>
    Public Function pfXML_DarFormato(sArchivo As String, boAbrirArchivos As Boolean, boFormato As Boolean, boQuitarSecEsc As Boolean) As Boolean
        On Error GoTo NotificaError
        Dim sError As String = "Error al dar formato al archivo XML"
        Dim _Files(0) As String
        _Files(0) = sArchivo
        If sArchivo = "" Then
            Dim oOpenFileDialog As New OpenFileDialog()
            oOpenFileDialog.Title = "Seleccionar archivo XML a dar formato"
            oOpenFileDialog.DefaultExt = "xml"
            oOpenFileDialog.Filter = "Archivos XML|*.xml"
            oOpenFileDialog.FileName = ""
            oOpenFileDialog.CheckFileExists = True
            oOpenFileDialog.CheckPathExists = True
            oOpenFileDialog.Multiselect = True
            Dim sPath As String
            sPath = ""

            pfaUbic("XML_Formato", sPath, False)
            oOpenFileDialog.InitialDirectory = sPath
            If oOpenFileDialog.ShowDialog <> DialogResult.OK Then Exit Function
            _Files = oOpenFileDialog.FileNames()

            ' Only the first selected file is checked here. The loop below skips any later missing
            ' files silently.
            If Not My.Computer.FileSystem.FileExists(_Files(0)) Then
                MsgBox("El archivo XML no existe" & vbNewLine & "Archivo: " & _Files(0), MsgBoxStyle.Critical, "Formato archivo XML")
                Return True
            End If
            sPath = pfwPath_Dir(_Files(0))
            pfaUbic("XML_Formato", sPath, True)
        End If
        For lX As Integer = 0 To _Files.Length - 1
            If My.Computer.FileSystem.FileExists(_Files(lX)) Then
                Dim sXML_Text As String
                sXML_Text = System.IO.File.ReadAllText(_Files(lX))
                ' Re-encodes when the accented phrase is absent but its stem appears past the
                ' first character, meaning the accented ending was not read as expected. isUTF8
                ' and Utf8Iso decide and convert, and the file is rewritten before pfXML_UTF8
                ' reads it.
                If InStr(sXML_Text, "Pago en una sola exhibición", vbTextCompare) < 1 And InStr(sXML_Text, "Pago en una sola exhibici", vbTextCompare) > 1 Then
                    If isUTF8(sXML_Text) Then
                        sXML_Text = Utf8Iso(sXML_Text)
                        System.IO.File.WriteAllText(_Files(lX), sXML_Text, System.Text.Encoding.UTF8)
                    End If
                End If
                sXML_Text = ""
                ' A True return means pfXML_UTF8 failed and filled sError. Err.Number is 0 on this
                ' jump, so only that message is shown.
                If pfXML_UTF8(_Files(lX), boFormato, boQuitarSecEsc, sError) Then GoTo NotificaError
                ' The question is asked once, on the first file, and a No answer stops opening for
                ' every file after it.
                If boAbrirArchivos And lX = 0 Then
                    Dim lResp As MsgBoxResult = MsgBox("El archivo ha sido verificado con éxito. ¿ Desea abrirlo en este momento ?", MsgBoxStyle.Information + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, "Formato archivo XML")
                    If lResp <> MsgBoxResult.Yes Then boAbrirArchivos = False
                End If
                If boAbrirArchivos Then pfw_Archivo_Abrir(_Files(lX))
            End If
        Next
        Exit Function
NotificaError:
        If Err.Number() <> 0 Then sError &= vbNewLine & "Error # " & Err.Number() & "; " & Err.Description()
        MsgBox(sError, MsgBoxStyle.Critical, "Formato archivo XML")
        GoTo SalirError
        Resume
SalirError:
        Return True
    End Function

    ''' <summary>
    ''' Backs up the file, optionally strips line breaks and inter-tag spaces, forces an exact utf-8
    ''' declaration and writes the text back. sError is reset before each stage so a failure names
    ''' the stage it reached. Returns True on failure.
    ''' </summary>
    Private Function pfXML_UTF8(sArchivo As String, boFormato As Boolean, boQuitarSecEsc As Boolean, ByRef sError As String) As Boolean
        On Error GoTo NotificaError
        sError = "Error al verificar el archivo XML del documento"

        If sArchivo = "" Then
            sError = "No se puede localizar el archivo seleccionado"
            Return True
        ElseIf Not System.IO.File.Exists(sArchivo) Then
            sError = "No se puede localizar el archivo: " & sArchivo
            Return True
        End If

        sError = "Error al cambiar el archivo a formato UTF-8"
        Dim sXML As String
        sXML = System.IO.File.ReadAllText(sArchivo)

        ' Two cfdi:Complemento openings are first merged into one by pfCFD_VerifComplemento. That
        ' rewrites the file, which is why the text is read again below.
        Dim lPos As Long = InStr(1, sXML, "<cfdi:Complemento", vbTextCompare)
        Dim lPos2 As Long = 0
        If lPos > 0 Then lPos2 = InStr(lPos + 1, sXML, "<cfdi:Complemento", vbTextCompare)
        If lPos > 0 And lPos2 > 0 Then
            If pfCFD_VerifComplemento(sArchivo, sError) Then Return True
        End If

        Dim sPath As String
        sPath = ""
        pfaUbic("Ubic_Resp_CFDI", sPath, False)
        If Not My.Computer.FileSystem.DirectoryExists(sPath) Then My.Computer.FileSystem.CreateDirectory(sPath)

        Dim sArchivoResp As String
        sArchivoResp = sPath & My.Computer.FileSystem.GetName(sArchivo)
        Dim lArc As Integer
        ' Takes the first free backup name with suffix _00 through _100; Format$ gives "100" for
        ' the last. If all are taken, the _100 file is deleted and reused.
        For lArc = 0 To 100
            sArchivoResp = pfw_Archivo_CambiaFin(sPath & My.Computer.FileSystem.GetName(sArchivo), "_" & Format$(lArc, "00"))
            If Not System.IO.File.Exists(sArchivoResp) Then Exit For
        Next
        If System.IO.File.Exists(sArchivoResp) Then System.IO.File.Delete(sArchivoResp)

        sError = "Error al crear el archivo de respaldo"
        sXML = System.IO.File.ReadAllText(sArchivo)
        ' The backup is a copy: the original stays in place until the new text is written over it,
        ' so an error after this leaves it as it was.
        My.Computer.FileSystem.CopyFile(sArchivo, sArchivoResp)

        ' Carriage-return entities are removed only between the Comprobante opening and Emisor
        ' when both are found, and everywhere otherwise. Then CRLFs are removed and runs of 1 to
        ' 20 spaces between tags are collapsed, so ">   <" becomes "><". Longer runs stay.
        If boQuitarSecEsc Then
            lPos = InStr(1, sXML, "<cfdi:Comprobante", vbTextCompare)
            lPos2 = InStr(lPos + 1, sXML, "<cfdi:Emisor", vbTextCompare)
            Dim sTexto As String = "&#xD;&#xA;"
            Dim sTextoAct As String = sXML
            If lPos > 0 And lPos2 > 0 Then
                Dim sCompr As String = Mid$(sXML, CInt(lPos), CInt(lPos2 - lPos))
                Dim sComprNvo As String = Replace(sCompr, sTexto, "", 1, -1, CompareMethod.Text)
                sTextoAct = Replace(sXML, sCompr, sComprNvo, 1, -1, CompareMethod.Text)
            Else
                sTextoAct = Replace(sXML, sTexto, "", 1, -1, CompareMethod.Text)
            End If
            sXML = sTextoAct
            sTexto = vbNewLine
            sXML = Replace(sXML, sTexto, "", 1, -1, CompareMethod.Text)
            For lX As Long = 1 To 20
                sTexto = ">" & Space(CInt(lX)) & "<"
                sXML = Replace(sXML, sTexto, "><", 1, -1, CompareMethod.Text)
            Next
            lPos = InStr(1, sXML, "<cfdi:Complemento>", vbTextCompare)
            If lPos > 0 Then
                sTextoAct = Mid$(sXML, 1, CInt(lPos - 1))
                sTexto = "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" "
                ' VB's Replace with a start position returns only the text from that position, so
                ' the prefix is added back. The xsi declaration is dropped from the first plain
                ' Complemento opening onward, first with its trailing space and then without.
                sXML = sTextoAct & Replace(sXML, sTexto, "", CInt(lPos), -1, CompareMethod.Text)
                sTexto = "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"""
                sXML = sTextoAct & Replace(sXML, sTexto, "", CInt(lPos), -1, CompareMethod.Text)
            End If
        End If

        sError = "Error al verificar la codificación del archivo XML"
        Dim sDecl As String = "<?xml version=""1.0"" encoding=""utf-8""?>"
        ' The first tag is taken as the declaration. Any other declaration, such as one naming
        ' ISO-8859-1, is replaced by the exact utf-8 one; text without a declaration gets it
        ' prepended.
        lPos = InStr(sXML, ">", vbTextCompare)
        Dim sDeclAct As String = Mid$(sXML, 1, lPos)
        If sDeclAct <> sDecl Then
            If InStr(sDeclAct, "?xml", vbTextCompare) > 0 Then
                sXML = sDecl & Mid$(sXML, CInt(lPos + 1))
            Else
                sXML = sDecl & sXML
            End If
        End If

        ' The XmlDocument path also checks well-formedness: a parse error lands in NotificaError
        ' with the original untouched. WriteAllText with Encoding.UTF8 writes a byte-order mark.
        If Not boFormato Then
            System.IO.File.WriteAllText(sArchivo, sXML, System.Text.Encoding.UTF8)
        Else
            ' With PreserveWhitespace left False, Save writes the parsed tree back indented.
            Dim doc As Xml.XmlDocument = New Xml.XmlDocument()
            doc.LoadXml(sXML)
            doc.Save(sArchivo)
        End If
        Return False
NotificaError:
        ' The runtime error number and text are added to the message of the stage that failed.
        sError &= vbNewLine & "Error # " & Err.Number() & "; " & Err.Description()
        GoTo SalirError
SalirError:
        Return True
    End Function

    ''' <summary>
    ''' Merges a file's two Complemento elements into one. Nodes are read from the original file
    ''' (dXml) and the edit is made on a parse of a backup copy (doc). TimbreFiscalDigital is
    ''' required, plus at least one of Nomina, NotariosPublicos or ImpuestosLocales; only the first
    ''' of each is taken. Each lookup tries any depth, then the Comprobante path, then a top-level
    ''' node.
    ''' </summary>
    Private Function pfCFD_VerifComplemento(sArchivoXML As String, ByRef sError As String) As Boolean
        On Error GoTo NotificaError
        sError = "Error al verificar el archivo XML del documento"

        If Not System.IO.File.Exists(sArchivoXML) Then
            sError = "No se puede localizar el archivo: " & sArchivoXML
            Return True
        End If
        Dim sPath As String
        sPath = ""
        pfaUbic("Ubic_Resp_CFDI", sPath, False)
        If Not My.Computer.FileSystem.DirectoryExists(sPath) Then My.Computer.FileSystem.CreateDirectory(sPath)

        Dim sArchivoResp As String
        sArchivoResp = sPath & My.Computer.FileSystem.GetName(sArchivoXML)
        Dim lArc As Integer
        ' Same _00 to _100 backup naming as pfXML_UTF8. This copy is the one that doc loads and
        ' edits.
        For lArc = 0 To 100
            sArchivoResp = pfw_Archivo_CambiaFin(sPath & My.Computer.FileSystem.GetName(sArchivoXML), "_" & Format$(lArc, "00"))
            If Not System.IO.File.Exists(sArchivoResp) Then Exit For
        Next
        If System.IO.File.Exists(sArchivoResp) Then System.IO.File.Delete(sArchivoResp)
        System.IO.File.Copy(sArchivoXML, sArchivoResp)

        Dim doc As Xml.XmlDocument = New Xml.XmlDocument()
        Dim dXml As New Xml.XmlDocument
        doc.Load(sArchivoResp)
        dXml.Load(sArchivoXML)
        Dim xsp As New Xml.XmlNamespaceManager(dXml.NameTable)
        xsp.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
        xsp.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
        xsp.AddNamespace("nomina", "http://www.sat.gob.mx/nomina")
        xsp.AddNamespace("notariospublicos", "http://www.sat.gob.mx/notariospublicos")
        xsp.AddNamespace("implocal", "http://www.sat.gob.mx/implocal")
        xsp.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital")
        xsp.AddNamespace("terceros", "http://www.sat.gob.mx/terceros")
        Dim TimbreFiscalDigital As Xml.XmlNode = dXml.SelectSingleNode("//tfd:TimbreFiscalDigital", xsp)
        If TimbreFiscalDigital Is Nothing Then
            TimbreFiscalDigital = dXml.SelectSingleNode("cfdi:Comprobante/cfdi:Complemento/tfd:TimbreFiscalDigital", xsp)
            If TimbreFiscalDigital Is Nothing Then
                TimbreFiscalDigital = dXml.SelectSingleNode("tfd:TimbreFiscalDigital", xsp)
            End If
        End If
        If TimbreFiscalDigital Is Nothing Then
            sError = "No ha sido posible localizar el sello del documento CFDI"
            Return True
        End If
        Dim Nomina As Xml.XmlNode = dXml.SelectSingleNode("//nomina:Nomina", xsp)
        If Nomina Is Nothing Then
            Nomina = dXml.SelectSingleNode("cfdi:Comprobante/cfdi:Complemento/nomina:Nomina", xsp)
            If Nomina Is Nothing Then
                Nomina = dXml.SelectSingleNode("nomina:Nomina", xsp)
            End If
        End If
        Dim Notarios As Xml.XmlNode = dXml.SelectSingleNode("//notariospublicos:NotariosPublicos", xsp)
        If Notarios Is Nothing Then
            Notarios = dXml.SelectSingleNode("cfdi:Comprobante/cfdi:Complemento/notariospublicos:NotariosPublicos", xsp)
            If Notarios Is Nothing Then
                Notarios = dXml.SelectSingleNode("notariospublicos:NotariosPublicos", xsp)
            End If
        End If
        Dim ImpuestosLocales As Xml.XmlNode = dXml.SelectSingleNode("//implocal:ImpuestosLocales", xsp)
        If ImpuestosLocales Is Nothing Then
            ImpuestosLocales = dXml.SelectSingleNode("cfdi:Comprobante/cfdi:Complemento/implocal:ImpuestosLocales", xsp)
            If ImpuestosLocales Is Nothing Then
                ImpuestosLocales = dXml.SelectSingleNode("implocal:ImpuestosLocales", xsp)
            End If
        End If

        ' Without any known complement there is nothing to carry over, so the file is left as it
        ' was.
        If Nomina Is Nothing And Notarios Is Nothing And ImpuestosLocales Is Nothing Then
            sError = "No ha sido posible localizar el complemento seleccionado"
            Return True
        End If

        Dim xspA As New Xml.XmlNamespaceManager(doc.NameTable)
        xspA.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
        xspA.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
        xspA.AddNamespace("nomina", "http://www.sat.gob.mx/nomina")
        xspA.AddNamespace("notariospublicos", "http://www.sat.gob.mx/notariospublicos")
        xspA.AddNamespace("implocal", "http://www.sat.gob.mx/implocal")
        xspA.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital")
        xspA.AddNamespace("terceros", "http://www.sat.gob.mx/terceros")
        Dim Comprobante As Xml.XmlNode = doc.SelectSingleNode("//cfdi:Comprobante", xspA)
        If Comprobante Is Nothing Then
            Comprobante = doc.SelectSingleNode("//cfdi:Comprobante", xspA)
            If Comprobante Is Nothing Then
                Comprobante = doc.SelectSingleNode("cfdi:Comprobante", xspA)
            End If
        End If
        If Comprobante Is Nothing Then
            sError = "No ha sido posible seleccionar el comprobante"
            Return True
        End If
        Dim Complemento As Xml.XmlElement
        Complemento = doc.SelectSingleNode("//cfdi:Complemento", xspA)
        If Complemento Is Nothing Then
            Complemento = doc.SelectSingleNode("//cfdi:Comprobante/Complemento", xspA)
            If Complemento Is Nothing Then
                Complemento = doc.SelectSingleNode("cfdi:Complemento", xspA)
            End If
        End If
        If Complemento Is Nothing Then
            sError = "No ha sido posible seleccionar el complemento"
            Return True
        End If
        ' RemoveChild needs a direct child of Comprobante and throws into NotificaError otherwise.
        ' It runs twice because the file holds two Complemento elements. A file with only one
        ' fails at the second lookup.
        Comprobante.RemoveChild(Complemento)
        Complemento = Nothing
        Complemento = doc.SelectSingleNode("//cfdi:Complemento", xspA)
        If Complemento Is Nothing Then
            Complemento = doc.SelectSingleNode("//cfdi:Comprobante/Complemento", xspA)
            If Complemento Is Nothing Then
                Complemento = doc.SelectSingleNode("cfdi:Complemento", xspA)
            End If
        End If
        If Complemento Is Nothing Then
            sError = "No ha sido posible seleccionar el complemento"
            Return True
        End If
        Comprobante.RemoveChild(Complemento)
        Complemento = Nothing
        Dim spNS_CFDI As String = "http://www.sat.gob.mx/cfd/3"
        ' Creating the element with the cfdi namespace URI makes it serialise under the same cfdi
        ' prefix as the rest.
        Complemento = doc.CreateElement("cfdi", "Complemento", spNS_CFDI)
        Comprobante.AppendChild(Complemento)
        If Nomina IsNot Nothing Then
            Dim nodo As Xml.XmlNode
            ' ImportNode makes a deep copy owned by doc. Nodes from dXml cannot be appended to doc
            ' directly.
            nodo = doc.ImportNode(Nomina, True)
            Complemento.AppendChild(nodo)
            nodo = Nothing
        End If
        If Notarios IsNot Nothing Then
            Dim nodo As Xml.XmlNode
            nodo = doc.ImportNode(Notarios, True)
            Complemento.AppendChild(nodo)
            nodo = Nothing
        End If
        If ImpuestosLocales IsNot Nothing Then
            Dim nodo As Xml.XmlNode
            nodo = doc.ImportNode(ImpuestosLocales, True)
            Complemento.AppendChild(nodo)
            nodo = Nothing
        End If
        Dim nodo1 As Xml.XmlNode
        nodo1 = doc.ImportNode(TimbreFiscalDigital, True)
        ' The stamp goes last, after the other complements, in the order Nomina, NotariosPublicos,
        ' ImpuestosLocales.
        Complemento.AppendChild(nodo1)
        dXml = Nothing
        ' The original is moved into the backup folder under its own name, after any file already
        ' there is cleared. The merged document is then saved at the original path.
        sArchivoResp = sPath & "\" & My.Computer.FileSystem.GetName(sArchivoXML)
        If System.IO.File.Exists(sArchivoResp) Then System.IO.File.Delete(sArchivoResp)
        If System.IO.File.Exists(sArchivoResp) Then
            sError = "No ha sido posible borrar el archivo de respaldo"
            Return True
        End If
        sError = "Error al crear el archivo de respaldo"
        System.IO.File.Move(sArchivoXML, sArchivoResp)
        sError = "Error al modificar el nuevo archivo XML"
        doc.Save(sArchivoXML)
        doc = Nothing
        ' This path joins the folder and name without the extra backslash used above, and the file
        ' there is removed with pfw_Archivo_Eliminar.
        sArchivoResp = sPath & My.Computer.FileSystem.GetName(sArchivoXML)
        pfw_Archivo_Eliminar(sArchivoResp)
        Return False

NotificaError:
        sError &= vbNewLine & "Error # " & Err.Number() & "; " & Err.Description()
        GoTo SalirError
SalirError:
        Return True
    End Function

End Module
End Namespace
