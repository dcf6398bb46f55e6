' Shared helpers for a Windows Forms program. They format date ranges, put IMSS numbers and RFC
' codes into hyphenated form, run external programs and capture their output, open files with
' their associated program, edit file paths, and download or list files over FTP with a progress
' window. Both RFC routines classify each character through CS_TipoChr, and the file-opening and
' web routines find their program through pfw_Archivo_Exe. The FTP download first gets the file
' size from pfw_FTP_ArchivoTamanyo, then streams the file while checking the module-level gsTexto
' for a cancel request. Many routines use On Error Resume Next and report failure through return
' values (an empty string, -1 or True).
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Net
Imports System.IO

Namespace SELBEVIO
Partial Module modACE_Comun
    ''' <summary>
    ''' Module-wide text signal shared with the download loop. The loop treats "Progreso-Cancelar"
    ''' as a cancel request, and it leaves "Progreso||Cancelar" or "Progreso||Descargar" here when
    ''' it finishes.
    ''' </summary>
    Public gsTexto As String


#Region "Extraer Periodo yyyy"

    ''' <summary>
    ''' Builds a text such as "start&lt;separator&gt;end" by formatting each date through pffFecha
    ''' with sFormato. For each end, byIncAnyo decides whether the year is shown. With the default
    ''' 5, a range from December of one year to January of the next shows both years, while a range
    ''' inside a single year shows neither.
    ''' </summary>
    Public Function pffPeriodo(ByVal fInicio As Date, ByVal fTerminacion As Date, ByVal sFormato As String, Optional ByVal byIncAnyo As Byte = 5, Optional ByVal sSeparador As String = " al ") As String
        On Error Resume Next

        Dim sInicio As String, sFin As String
        Dim boIncAnyo As Boolean

        ' Fecha INICIO
        ' byIncAnyo:
        '1_ Incluir año de la fecha de INICIO
        '2_ Incluir año de la fecha de TERMINACIÓN
        '3_ Incluir año de la fecha de INICIO y TERMINACIÓN
        '4_No incluir año de la fecha de INICIO NI TERMINACIÓN
        '5_(Default) Incluir año de la fecha de INICIO y TERMINACIÓN si es DIFERENTE
        '6_Incluir año de la fecha de INICIO si es DIFERENTE
        '7_Incluir año de la fecha de TERMINACIÓN si es DIFERENTE
        boIncAnyo = (byIncAnyo = 1 Or byIncAnyo = 3 Or ((byIncAnyo = 5 Or byIncAnyo = 6) And Year(fInicio) <> Year(fTerminacion)))
        ' Only the start-date flag accepts modes 1, 3, 5 and 6. Mode 7 affects only the end date.
        sInicio = pffFecha(fInicio, sFormato, boIncAnyo)

        ' Fecha FIN
        boIncAnyo = (byIncAnyo = 2 Or byIncAnyo = 3 Or ((byIncAnyo = 5 Or byIncAnyo = 7) And Year(fInicio) <> Year(fTerminacion)))
        ' Only the end-date flag accepts modes 2, 3, 5 and 7, so modes 1 and 6 never add the year
        ' to the end date.
        sFin = pffFecha(fTerminacion, sFormato, boIncAnyo)

        ' CONTRUCCION DEL PERIODO 
        If fInicio = fTerminacion Then
            ' When both dates are equal, only the end date is returned, without a separator.
            pffPeriodo = sFin
        Else
            pffPeriodo = sInicio & sSeparador & sFin
        End If
    End Function


#End Region

#Region "CORRECIONES"


    ''' <summary>
    ''' Regroups the digits returned by CS_QuitarGuiones as 2-2-2-4-rest, adding a hyphen only when
    ''' more characters follow. For example, "12345678901" becomes "12-34-56-7890-1", and a
    ''' 3-character value gives "12-3".
    ''' </summary>
    Public Function CS_IMSS(ByVal sValor As String) As String
        On Error Resume Next

        Dim sValor2 As String
        Dim i As Double

        sValor2 = CS_QuitarGuiones(sValor)
        CS_IMSS = ""
        CS_IMSS = Mid(sValor2, 1, 2)
        ' Each nested length test stops the hyphenation at the last group that has characters, so
        ' short input never ends in a hyphen.
        If Len(sValor2) > 2 Then
            CS_IMSS = CS_IMSS & "-" & Mid(sValor2, 3, 2)
            If Len(sValor2) > 4 Then
                CS_IMSS = CS_IMSS & "-" & Mid(sValor2, 5, 2)
                If Len(sValor2) > 6 Then
                    CS_IMSS = CS_IMSS & "-" & Mid(sValor2, 7, 4)
                    If Len(sValor2) > 10 Then
                        CS_IMSS = CS_IMSS & "-" & Mid(sValor2, 11)
                    End If
                End If
            End If
        End If

        ' Any error raised while building the value is cleared, so the caller always gets whatever
        ' text was built so far.
        Err.Clear()
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Validación del RFC
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function CS_RFC(ByVal sRFC As String) As String
        ' Returns the RFC in hyphenated form, such as "ABCD-800101-XYZ" (13 characters) or
        ' "ABC-800101-9Z1" (12 characters), or "" when the text fails any check. Each Exit
        ' Function leaves the "" set below.
        On Error Resume Next

        Dim sTipoDeCaracter As String
        Dim i As Byte
        Dim sTipo As String
        Dim bAntesLimpio As Byte

        CS_RFC = ""

        Dim sAntes As String

        sAntes = ""
        ' The length is checked on the raw input before filtering, and again after the filter
        ' below drops unwanted characters.
        If Len(sRFC) < 12 Then Exit Function

        ' Filters by the character's position in the raw input: positions 1-3 keep only letters, 4
        ' keeps a letter or digit, 5-9 keep only digits, and the rest keep letters or digits. A
        ' dropped character still uses up its position, so a stray hyphen at position 5 shifts the
        ' later digits into the letters-or-digits range.
        For i = 1 To Len(sRFC)
            sTipoDeCaracter = CS_TipoChr(UCase(Mid(sRFC, i, 1)))

            Select Case i
                Case 1, 2, 3
                    If sTipoDeCaracter = "LetraMayusc" Then
                        sAntes = sAntes & UCase(Mid(sRFC, i, 1))
                    End If
                Case 4
                    If sTipoDeCaracter = "LetraMayusc" Or sTipoDeCaracter = "Número" Then
                        sAntes = sAntes & UCase(Mid(sRFC, i, 1))
                    End If
                Case 5, 6, 7, 8, 9
                    If sTipoDeCaracter = "Número" Then
                        sAntes = sAntes & (Mid(sRFC, i, 1))
                    End If
                Case Else
                    If sTipoDeCaracter = "LetraMayusc" Or sTipoDeCaracter = "Número" Then
                        sAntes = sAntes & UCase(Mid(sRFC, i, 1))
                    End If
            End Select
        Next

        ' After filtering, the text must have 12 or 13 characters and begin with three letters
        ' ("&" counts as a letter through CS_TipoChr).
        If Len(sAntes) < 12 Or Len(sAntes) > 13 Then Exit Function
        If CS_TipoChr(Mid(sAntes, 1, 1)) <> "LetraMayusc" Then Exit Function
        If CS_TipoChr(Mid(sAntes, 2, 1)) <> "LetraMayusc" Then Exit Function
        If CS_TipoChr(Mid(sAntes, 3, 1)) <> "LetraMayusc" Then Exit Function

        sTipo = Mid(sAntes, 1, 3)

        ' bAntesLimpio records whether the fourth character is a letter. That choice decides where
        ' the hyphens go and shifts every later position check by one.
        sTipoDeCaracter = CS_TipoChr(Mid(sAntes, 4, 1))
        If sTipoDeCaracter = "LetraMayusc" Then
            sTipo = sTipo & Mid(sAntes, 4, 1) & "-"
            bAntesLimpio = 1
        End If
        If sTipoDeCaracter = "Número" Then
            sTipo = sTipo & "-" & Mid(sAntes, 4, 1)
            bAntesLimpio = 0
        End If

        ' Builds the hyphenated text. Positions 5-9 must be digits, and position 10 is placed
        ' before or after its hyphen depending on bAntesLimpio. For "ABCD800101XYZ" this gives
        ' "ABCD-", then "ABCD-80010", then "ABCD-800101-", and finally "ABCD-800101-XYZ".
        For i = 5 To Len(sAntes)
            sTipoDeCaracter = CS_TipoChr(Mid(sAntes, i, 1))

            Select Case i
                Case 5 To 9
                    sTipo = sTipo & Mid(sAntes, i, 1)
                    If CS_TipoChr(Mid(sAntes, i, 1)) <> "Número" Then
                        Exit Function
                    End If
                Case 10

                    ' A digit is required at position 10 only in the four-letter form. In the
                    ' three-letter form, that character starts the final group.
                    If CS_TipoChr(Mid(sAntes, i, 1)) <> "Número" And bAntesLimpio = 1 Then
                        Exit Function
                    End If

                    If bAntesLimpio = 0 Then
                        sTipo = sTipo & "-" & Mid(sAntes, i, 1)
                    Else
                        sTipo = sTipo & Mid(sAntes, i, 1) & "-"
                    End If
                Case Else
                    sTipo = sTipo & UCase(Mid(sAntes, i, 1))
            End Select
        Next

        ' Only complete codes reach this point: 14 characters for the three-letter form and 15 for
        ' the four-letter form.
        If Len(sTipo) <> 14 + bAntesLimpio Then Exit Function

        ' Checks the month and day digits of the six-digit date. In "ABCD-800101-XYZ", position 8
        ' is the month's tens digit "0" (it must be at most 1, and at most 2 follows a 1), and
        ' position 10 is the day's tens digit "0" (it must be at most 3, and at most 1 follows a
        ' 3).
        i = Mid(sTipo, 7 + bAntesLimpio, 1)
        If i > 1 Then Exit Function
        If i = 1 And Mid(sTipo, 8 + bAntesLimpio, 1) > 2 Then Exit Function

        i = Mid(sTipo, 9 + bAntesLimpio, 1)
        If i > 3 Then Exit Function
        If i = 3 And Mid(sTipo, 10 + bAntesLimpio, 1) > 1 Then Exit Function

        CS_RFC = sTipo
    End Function

    ''' <summary>
    ''' Same filtering and hyphenation as CS_RFC, but it also accepts the 10-character form without
    ''' the final group, such as "ABCD800101", which becomes "ABCD-800101". All four leading
    ''' characters must be letters here.
    ''' </summary>
    Public Function CS_RFC_Empl(ByVal sRFC As String) As String
        On Error Resume Next

        Dim sTipoDeCaracter As String
        Dim i As Byte
        Dim sTipo As String
        Dim bAntesLimpio As Byte


        CS_RFC_Empl = ""

        Dim sAntes As String

        sAntes = ""
        ' Applies the same minimum of 10 to the raw input as the post-filter check below does.
        If Len(sRFC) < 10 Then Exit Function

        For i = 1 To Len(sRFC)
            sTipoDeCaracter = CS_TipoChr(UCase(Mid(sRFC, i, 1)))

            Select Case i
                Case 1, 2, 3
                    If sTipoDeCaracter = "LetraMayusc" Then
                        sAntes = sAntes & UCase(Mid(sRFC, i, 1))
                    End If
                Case 4
                    If sTipoDeCaracter = "LetraMayusc" Or sTipoDeCaracter = "Número" Then
                        sAntes = sAntes & UCase(Mid(sRFC, i, 1))
                    End If
                Case 5, 6, 7, 8, 9
                    If sTipoDeCaracter = "Número" Then
                        sAntes = sAntes & (Mid(sRFC, i, 1))
                    End If
                Case Else
                    If sTipoDeCaracter = "LetraMayusc" Or sTipoDeCaracter = "Número" Then
                        sAntes = sAntes & UCase(Mid(sRFC, i, 1))
                    End If
            End Select
        Next

        If Len(sAntes) < 10 Or Len(sAntes) > 13 Then Exit Function
        If CS_TipoChr(Mid(sAntes, 1, 1)) <> "LetraMayusc" Then Exit Function
        If CS_TipoChr(Mid(sAntes, 2, 1)) <> "LetraMayusc" Then Exit Function
        If CS_TipoChr(Mid(sAntes, 3, 1)) <> "LetraMayusc" Then Exit Function
        If CS_TipoChr(Mid(sAntes, 4, 1)) <> "LetraMayusc" Then Exit Function
        sTipo = Mid(sAntes, 1, 3)

        sTipoDeCaracter = CS_TipoChr(Mid(sAntes, 4, 1))
        If sTipoDeCaracter = "LetraMayusc" Then
            sTipo = sTipo & Mid(sAntes, 4, 1) & "-"
            bAntesLimpio = 1
        End If
        If sTipoDeCaracter = "Número" Then
            sTipo = sTipo & "-" & Mid(sAntes, 4, 1)
            bAntesLimpio = 0
        End If

        For i = 5 To Len(sAntes)
            sTipoDeCaracter = CS_TipoChr(Mid(sAntes, i, 1))

            Select Case i
                Case 5 To 9
                    sTipo = sTipo & Mid(sAntes, i, 1)
                    If CS_TipoChr(Mid(sAntes, i, 1)) <> "Número" Then
                        Exit Function
                    End If
                Case 10

                    If CS_TipoChr(Mid(sAntes, i, 1)) <> "Número" And bAntesLimpio = 1 Then
                        Exit Function
                    End If

                    If bAntesLimpio = 0 Then
                        sTipo = sTipo & "-" & Mid(sAntes, i, 1)
                    Else
                        sTipo = sTipo & Mid(sAntes, i, 1) & "-"
                    End If
                Case Else
                    sTipo = sTipo & UCase(Mid(sAntes, i, 1))
            End Select
        Next

        ' A 10-character code ends right after position 10, which leaves a trailing hyphen that is
        ' removed here.
        If Right(sTipo, 1) = "-" Then
            sTipo = Left(sTipo, Len(sTipo) - 1)
        End If

        ' Accepts only 11 or 15 characters (10+1 or 14+1 with a letter in position 4). So, after
        ' filtering, only 10- or 13-character codes pass, and 11- or 12-character ones are
        ' rejected.
        If Len(sTipo) <> 10 + bAntesLimpio Then
            If Len(sTipo) <> 14 + bAntesLimpio Then
                Exit Function
            End If
        End If

        ' Uses the same month and day tens-digit checks as CS_RFC, shifted by bAntesLimpio.
        i = Mid(sTipo, 7 + bAntesLimpio, 1)
        If i > 1 Then Exit Function
        If i = 1 And Mid(sTipo, 8 + bAntesLimpio, 1) > 2 Then Exit Function

        i = Mid(sTipo, 9 + bAntesLimpio, 1)
        If i > 3 Then Exit Function
        If i = 3 And Mid(sTipo, 10 + bAntesLimpio, 1) > 1 Then Exit Function

        CS_RFC_Empl = sTipo
    End Function


    ''' <summary>
    ''' Classifies one character by string comparison against the ranges "0"-"9", "A"-"Z" and
    ''' "a"-"z". "&amp;" is deliberately reported as an uppercase letter, and anything not listed
    ''' gives "?????".
    ''' </summary>
    Public Function CS_TipoChr(ByVal chrStr As String) As String
        On Error Resume Next
        If chrStr >= "0" And chrStr <= "9" Then
            CS_TipoChr = "Número"
        ElseIf chrStr >= "A" And chrStr <= "Z" Then
            CS_TipoChr = "LetraMayusc"
        ElseIf chrStr = "&" Then
            CS_TipoChr = "LetraMayusc"
        ElseIf chrStr >= "a" And chrStr <= "z" Then
            CS_TipoChr = "LetraMinusc"
        ElseIf chrStr = "-" Then
            CS_TipoChr = "Guión"
        ElseIf chrStr = " " Then
            CS_TipoChr = "Espacio"
        ElseIf chrStr = "." Then
            CS_TipoChr = "Punto"
        ElseIf chrStr = "," Then
            CS_TipoChr = "Coma"
        Else
            CS_TipoChr = "?????"
        End If
    End Function


    ''' <summary>
    ''' Converts text to a Double, returning 0 for Nothing, for "", and for text IsNumeric rejects.
    ''' Only text that passes IsNumeric reaches CDbl.
    ''' </summary>
    Public Function CS_Null(ByVal sDato As String) As Double
        CS_Null = 0

        If sDato Is Nothing Then
            CS_Null = 0
        ElseIf sDato = "" Then
            CS_Null = 0
        Else
            If IsNumeric(sDato) Then
                CS_Null = CDbl(sDato)
            Else
                CS_Null = 0
            End If
        End If
    End Function


#End Region


#Region "PROCESOS"

    ''' <summary>
    ''' Runs sExe with sParametros, returns its standard output in sValorDevuelto, and uses
    ''' sArchivoSalida either as a copy of that output or as a fallback source when the output is
    ''' empty. sExe must be a full path, because its parent folder becomes the working directory.
    ''' There is no error handler here, so a failed Start reaches the caller.
    ''' </summary>
    Public Sub pfw_Proceso(ByVal sExe As String, ByVal sParametros As String, ByRef sValorDevuelto As String, Optional ByVal sArchivoSalida As String = "", Optional ByVal boValorDevuelto As Boolean = True, Optional ByVal boCrea_ArchivoSalida As Boolean = True, Optional ByVal boVerifShell As Boolean = False, Optional ByVal boShell_ArchivoSalida As Boolean = False)
        'sExe es obligatorio indicarlo... sin el no hace nada
        Dim p As System.Diagnostics.Process

        ' Deleting any previous output file first makes the later FileExists tests reflect only
        ' what this run produced.
        If sArchivoSalida <> "" Then
            If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
                My.Computer.FileSystem.DeleteFile(sArchivoSalida)
            End If
        End If

        sValorDevuelto = ""

        p = New System.Diagnostics.Process()
        p.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
        p.StartInfo.CreateNoWindow = True

        p.StartInfo.FileName = sExe
        p.StartInfo.Arguments = sParametros
        p.StartInfo.WorkingDirectory = My.Computer.FileSystem.GetParentPath(sExe)

        ' UseShellExecute must be False for RedirectStandardOutput to be allowed.
        p.StartInfo.UseShellExecute = False
        p.StartInfo.ErrorDialog = False
        p.StartInfo.RedirectStandardOutput = True

        p.Start()
        ' The output is read before waiting: a child that fills the pipe would wait for the reader.
        sValorDevuelto = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        p.Close()

        ' With non-empty output, the text is saved to sArchivoSalida unless the program itself
        ' already created that file. With empty output and boValorDevuelto, the file the program
        ' may have written is read instead.
        If sValorDevuelto <> "" And sArchivoSalida <> "" And boCrea_ArchivoSalida Then
            If My.Computer.FileSystem.FileExists(sArchivoSalida) = False Then
                System.IO.File.AppendAllText(sArchivoSalida, sValorDevuelto)
            End If
        ElseIf boValorDevuelto And sValorDevuelto = "" Then
            If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
                sValorDevuelto = System.IO.File.ReadAllText(sArchivoSalida)
            End If
        End If

        ' Optional second attempt through Shell when the output file still does not exist. Shell
        ' waits up to 5000 ms and then the file is read if output is still empty.
        If boVerifShell And sArchivoSalida <> "" And boCrea_ArchivoSalida Then
            If My.Computer.FileSystem.FileExists(sArchivoSalida) = False Then
                Shell(sExe & " " & sParametros, AppWinStyle.MinimizedNoFocus, True, 5000)
                If boValorDevuelto And sValorDevuelto = "" Then
                    If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
                        sValorDevuelto = System.IO.File.ReadAllText(sArchivoSalida)
                    End If
                End If
            End If
        End If

        ' Last attempt: the command line gets " > " and the output file path appended, and the
        ' file is read afterwards if it appeared.
        If boShell_ArchivoSalida And sValorDevuelto = "" And sArchivoSalida <> "" Then
            If My.Computer.FileSystem.FileExists(sArchivoSalida) = False Then
                Shell(sExe & " " & sParametros & " > " & sArchivoSalida, AppWinStyle.MinimizedNoFocus, True, 5000)
                If boValorDevuelto Then
                    If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
                        sValorDevuelto = System.IO.File.ReadAllText(sArchivoSalida)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the program associated with a file, found by passing the file name and its folder to
    ''' FindExecutable with a 255-character buffer. Falls back to Notepad for lowercase ".xml" files
    ''' with no association, and to Explorer when nothing is found or the result is a DLL.
    ''' </summary>
    Public Function pfw_Archivo_Exe(ByVal sNomYUbicArch As String) As String
        On Error Resume Next
        '=====================================================================
        '   FUNCION:    Buscar el ejecutable que se requiere para abrir un archivo
        '   INPUT:      1_ [sNomYUbicArch], nombre del archivo con todo y ubicación
        '   OUTPUT:     1_ Nombre del ejecutable
        '=====================================================================
        Dim s As String, q As String
        Dim findres As Long, sPath As String
        Dim lShell As Long

        Dim sNomArch As String
        sNomArch = My.Computer.FileSystem.GetName(sNomYUbicArch)

        Dim lNom As Long
        ' The folder part is everything before the file name, so it keeps its trailing separator.
        lNom = sNomYUbicArch.Length - sNomArch.Length

        'Si el archivo esta en la misma carpeta del executable el SO pide el path. Si se agrega
        sPath = Mid$(sNomYUbicArch, 1, lNom)

        s = Space(255)

        findres = FindExecutable(sNomArch, sPath, s)
        ' Keeps only the text before the first Chr(0) in the filled buffer.
        s = Mid$(s, 1, InStr(s, Chr(0)) - 1)

        If s = "" And Path.GetExtension(sNomYUbicArch) = ".xml" Then
            s = Environment.GetEnvironmentVariable("WinDir") & "\notepad.exe"
        ElseIf s = "" Or Path.GetExtension(s) = ".dll" Then
            s = Environment.GetEnvironmentVariable("WinDir") & "\EXPLORER.EXE"
        End If

        Return s
    End Function


    ''' <summary>
    ''' Opens a file with its associated program by running "exe "file"" through Shell without
    ''' waiting. It returns True only when no program is found; otherwise it falls through with the
    ''' default False.
    ''' </summary>
    Public Function pfw_Archivo_Abrir(ByVal sArchivo As String) As Boolean
        On Error Resume Next
        Dim sExe As String
        sExe = pfw_Archivo_Exe(sArchivo)

        If sExe = "" Then
            Return True
        End If

        sExe = sExe & " " & Chr(34) & sArchivo & Chr(34)

        Shell(sExe, AppWinStyle.NormalFocus)
    End Function

    ' CAMBIA la parte FINAL de un archivo
    Public Function pfw_Archivo_CambiaFin(ByVal sArchivo As String, ByVal sTxt As String) As String
        ' COLOCAR ubicacion completa del ARCHIVO
        ' INDICAR la ULTIMA CADENA DE CARACTERES que permanece en el NOMBRE del ARCHIVO
        On Error Resume Next

        Dim i As Integer
        ' Position of the last dot. Text is inserted just before it, so "C:\docs\rep.pdf" with
        ' "_1" becomes "C:\docs\rep_1.pdf".
        i = InStrRev(sArchivo, ".", -1, CompareMethod.Text)
        pfw_Archivo_CambiaFin = Mid(sArchivo, 1, i - 1) & sTxt & Mid(sArchivo, i)
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' COLOCAR ubicacion completa del ARCHIVO
    '' INDICAR el NUEVO TIPO DE ARCHIVO
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function pfw_Archivo_ExtCambia(ByVal sArchivo As String, ByVal sExt As String) As String

        On Error Resume Next

        Dim i As Integer
        ' Everything from the last dot onward is replaced, so "C:\docs\rep.txt" with "xml" becomes
        ' "C:\docs\rep.xml". sExt is given without its dot.
        i = InStrRev(sArchivo, ".", -1, CompareMethod.Text)
        pfw_Archivo_ExtCambia = Mid(sArchivo, 1, i - 1) & "." & sExt
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' ELIMINA UN ARCHIVO Y COMPRUEBA SI AÚN EXISTE
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' RETURN: TRUE (ARCHIVO DE LA RUTA AÚN EXISTE!!)
    '''         FALSE (el archivo ya NO existe)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function pfw_Archivo_Eliminar(ByVal sArchivo As String) As Boolean
        On Error Resume Next

        ' A failed delete is ignored here because the result comes from checking whether the file
        ' still exists.
        File.Delete(sArchivo)

        Err.Clear()
        Return File.Exists(sArchivo)

    End Function

#End Region

#Region "MANEJO FTP"


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' Descarga un archivo del servidor FTP a la PC local
    ''' [sArchivo_FTP], path y nombre del archivo del servidor FTP que se descargará a la PC local
    ''' [sArchivo_Local] las mismas observaciones que [sArchivo_FTP].
    ''' 
    ''' RETURN: TRUE (ARCHIVO NO DESCARGADO)
    '''         FALSE (Archivo descargado)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function pfw_FTP_Descarga(ByVal sArchivo_FTP As String, ByVal sArchivo_Local As String, ByVal sUsuario As String, ByVal sContrasenya As String) As Boolean

        ' Si el archivo DESTINO -->de la descarga<-- existe, lo eliminamos
        If My.Computer.FileSystem.FileExists(sArchivo_Local) Then
            ' Deleting the local target first means a stale copy is never mistaken for a new
            ' download.
            My.Computer.FileSystem.DeleteFile(sArchivo_Local)
        End If

        ' Visualizar Progreso
        Dim i As Integer

        ' The server-side size drives the progress bar, and a failed size query (-1) ends the
        ' download before any transfer.
        i = pfw_FTP_ArchivoTamanyo(sArchivo_FTP, sArchivo_Local, sUsuario, sContrasenya)

        If i < 0 Then
            Return True
        End If

        ' PROGRESO
        Dim Form As New frmUTC_Proceso()
        Form.Text = "Descarga de archivos"
        Form.lbEstado.Text = sArchivo_FTP
        Form.Progreso1.Value = 0

        Form.Show()
        ' DoEvents lets the new progress window paint before the blocking FTP request starts.
        Application.DoEvents()

        ' GET FILE
        Dim request As FtpWebRequest = CType(WebRequest.Create(sArchivo_FTP), FtpWebRequest)

        ' LOGIN
        request.Credentials = New NetworkCredential(sUsuario, sContrasenya)

        request.KeepAlive = False
        request.UseBinary = True
        request.Method = WebRequestMethods.Ftp.DownloadFile
        Try

            Using Response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)

                Using responseStream As Stream = Response.GetResponseStream()
                    Using fileStream As New FileStream(sArchivo_Local, FileMode.Create)
                        ' Copies in 2048-byte blocks until Read returns 0.
                        Dim bytes As Byte() = New Byte(2047) {}
                        Dim iReaded As Integer = 0
                        Dim slTamArchLoc As Long = 0
                        Dim dPorciento As Double
                        Do
                            'Read
                            iReaded = responseStream.Read(bytes, 0, bytes.Length)

                            'Write
                            fileStream.Write(bytes, 0, iReaded)

                            slTamArchLoc += iReaded

                            'Visualiza progreso
                            If i > 0 Then
                                ' Progress is downloaded bytes over the reported size, capped at
                                ' 100%. For example, 1024 of 4096 bytes gives 25. A reported size
                                ' of 0 leaves the bar at 0.
                                dPorciento = slTamArchLoc / i
                            Else
                                dPorciento = 0
                            End If
                            If dPorciento > 1 Then dPorciento = 1
                            dPorciento = dPorciento * 100
                            Form.Progreso1.Value = CInt(dPorciento)
                            Application.DoEvents()


                            ' A cancel request is detected only between blocks. The flag is
                            ' rewritten so the same request is not handled again, and True reports
                            ' that nothing was downloaded.
                            If gsTexto = "Progreso-Cancelar" Then
                                gsTexto = "Progreso||Cancelar"
                                MsgBox("Proceso cancelado por el usuario", MsgBoxStyle.Information, "Descarga de archivos")
                                Form.Close()
                                Return True
                            End If
                        Loop Until iReaded = 0

                        responseStream.Close()
                        fileStream.Flush()
                        fileStream.Close()
                    End Using

                    responseStream.Close()

                End Using
                Response.Close()

            End Using
            ' Success resets the shared flag and returns False, because this function returns True
            ' for failure.
            gsTexto = "Progreso||Descargar"
            Form.Close()
            Return False

        Catch err As Exception
            ' Any FTP or file error is shown to the user and reported as a failed download.
            MsgBox(err.Message)
            gsTexto = "Progreso||Descargar"
            Form.Close()
            Return True
        End Try


    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' Examina el tamaño de un archivo  del servidor FTP
    ''' [sArchivo_FTP], path y nombre del archivo del servidor FTP que se descargará a la PC local
    ''' [sArchivo_Local] las mismas observaciones que [sArchivo_FTP].
    ''' 
    ''' RETURN: >= 0 (Tamaño del archivo a descargar)
    '''         -1 (ERROR al examinar el archivo)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function pfw_FTP_ArchivoTamanyo(ByVal sArchivo_FTP As String, ByVal sArchivo_Local As String, ByVal sUsuario As String, ByVal sContrasenya As String) As Integer

        ' EXAMINAR TAMAÑO DE ARCHIVOS...
        Dim sizerequest As FtpWebRequest = CType(WebRequest.Create(sArchivo_FTP), FtpWebRequest) 'para determinar el tamaño del archivo

        ' LOGIN
        sizerequest.Credentials = New NetworkCredential(sUsuario, sContrasenya)

        sizerequest.KeepAlive = False
        sizerequest.UseBinary = True

        Try
            ' Asks the server for the file size. A negative ContentLength is treated as 0. Any
            ' error returns -1, including a size too large for CInt.
            sizerequest.Method = WebRequestMethods.Ftp.GetFileSize 'para determinar el tamaño del archivo
            Dim sizeresponse As FtpWebResponse = CType(sizerequest.GetResponse(), FtpWebResponse)
            Dim fsize As Long = sizeresponse.ContentLength
            sizeresponse.Close()
            sizerequest.Abort()

            If fsize < 0 Then fsize = 0

            Return CInt(fsize)
        Catch err As Exception
            Return -1
        End Try

    End Function

    ' ++++++++++++++++++++++++++++++++++++++++++++++++
    ' ++++++++++++++++++++++++++++++++++++++++++++++++
    ' LISTAR CONTENIDO DE UNA CARPETA DEL SERVIDOR FTP

    ' El sig para mostrar archivos de un DIRECTORIO del FTP
    Public Function pfw_FTP_Listado(ByVal sDirectorio_FTP As String, ByVal sUsuario As String, ByVal sContrasenya As String) As String
        ' Returns the server's detailed directory listing as raw text, one entry per line as the
        ' server sends it, and writes it to the console. Any failure returns "".
        Dim sTxtContenidoFTP As String

        Try
            Dim Request As FtpWebRequest = CType(WebRequest.Create(sDirectorio_FTP), FtpWebRequest)

            Dim Credential As New NetworkCredential(sUsuario, sContrasenya)
            Request.Credentials = Credential
            Request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            Request.Method = WebRequestMethods.Ftp.ListDirectoryDetails ' archivos a detalle
            Using Response As WebResponse = Request.GetResponse(), reader As New StreamReader(Response.GetResponseStream())
                sTxtContenidoFTP = reader.ReadToEnd()
                Console.WriteLine(sTxtContenidoFTP)
            End Using
        Catch ex As Exception
            Return ""
        End Try

        Return sTxtContenidoFTP
    End Function

#End Region

    ' PUBLICIDAD
    Public Sub pfw_Web_ACE(ByVal sPath As String, ByVal sExe As String, ByVal boAbrir As Boolean)
        On Error GoTo Falla

        Dim sArch As String
        Dim sTxt As String

        ' sPath is joined directly to the file name, so it must end with a path separator.
        sArch = sPath & "dalravia.html"

        ' The local HTML page is written only once and reused on later calls.
        If My.Computer.FileSystem.FileExists(sArch) = False Then
            sTxt = "<html>< head ><meta http-equiv=" & Chr(34) & "Content-Language" & Chr(34) & " content=" & Chr(34) & "es-mx" & Chr(34) & ">"
            sTxt = sTxt & "<meta http-equiv=" & Chr(34) & "Content-Type" & Chr(34) & " content=" & Chr(34) & "text/html; charset=windows-1252" & Chr(34) & "><title>empresa.example</title></head>"
            sTxt = sTxt & "<body><p><a href=" & Chr(34) & "http://www.empresa.example" & Chr(34) & ">www.empresa.example</a></p>"
            sTxt = sTxt & "<p><a href=" & Chr(34) & "mailto:contacto@empresa.example" & Chr(34) & ">contacto@empresa.example</a></p>"
            sTxt = sTxt & "<p><a href=" & Chr(34) & "mailto:soporte@empresa.example" & Chr(34) & ">soporte@empresa.example</a></p>"
            sTxt = sTxt & "<p>&nbsp;</p></body></html>"
            File.WriteAllText(sArch, sTxt)
        End If

        ' The program associated with the HTML page (normally the default browser) replaces the
        ' sExe passed in, which is never used.
        sExe = pfw_Archivo_Exe(sArch)

        ' The browser is started with the web address rather than with the local page.
        If boAbrir Then
            Shell(sExe & " " & Chr(34) & "http://www.empresa.example" & Chr(34), AppWinStyle.NormalFocus)
        End If

        Exit Sub
' Any error in this routine, including a failed file write or launch, jumps here and is shown with
' its number and description.
Falla:
        MsgBox("Error al cargar la página de ineternet" & ControlChars.CrLf & "Error # " & Err.Number & "; " & Err.Description, MsgBoxStyle.Critical, "ElnoNix")
    End Sub

End Module
End Namespace
