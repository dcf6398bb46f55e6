' Shared helpers for the rest of the program. It reads and writes INI configuration values through
' the Win32 profile API, and it splits values that are too long for one key across numbered keys,
' which it later puts back together. It reports the Windows version, the system drive root, a
' volume's serial number, size and type, and the CPU speed and vendor from the registry. It finds
' or creates a DAO folder and offers text and number clean-up routines. It also has a matched pair
' of routines that shift characters with a random offset, where the decoder reads the offset back
' from the first character.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32

Namespace ACE_CFDI
Partial Module modACE_Comun

    ''' <summary>
    ''' No method in this module reads or writes this field.
    ''' </summary>
    Public gsTexto As String

    ' The texts go in as LPWStr: Mono copies a plain ByVal String back from UTF-8 by its length in
    ' characters, which breaks on accented text. The read buffer keeps the VB form.
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' The return value is the count of characters copied into the buffer, not counting the
    ''' terminator. pfwIni_Leer uses that count to cut the space-padded buffer down to the value.
    ''' When the key is missing, the API copies lpDefault and returns its length.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' This is the ANSI form and is not called in this module. A caller must pre-size lpResult,
    ''' because the API writes the path into it in place.
    ''' </summary>
    Friend Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As String) As Long

    ''' <summary>
    ''' Only the serial number output is used. The two StringBuilders receive the volume label and
    ''' the file system name, and their capacities are passed as the size arguments next to them.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As System.Text.StringBuilder, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As System.Text.StringBuilder, ByVal nFileSystemNameSize As Integer) As Integer
    ''' <summary>
    ''' A nonzero return means success, and pfw_HDD_Tamanyo_GB tests re &gt; 0 before it trusts
    ''' cbTotal.
    ''' </summary>
    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Long
    ''' <summary>
    ''' This is the cluster-based fallback that pfw_HDD_Tamanyo_GB uses when the Ex call fails.
    ''' </summary>
    Private Declare Function GetDiskFreeSpace Lib "Kernel32" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Long, ByRef lpBytesPerSector As Long, ByRef lpNumberOfFreeClusters As Long, ByRef lpTotalNumberOfClusters As Long) As Long
    ''' <summary>
    ''' It returns the drive-type codes listed in pfw_HDD_Tipo.
    ''' </summary>
    Private Declare Function GetDriveType Lib "Kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Long

    ''' <summary>
    ''' A missing key gives the default. The result is "" only when both the stored value and the
    ''' default are empty. Values longer than the 1024-character buffer come back truncated. The API
    ''' also strips a pair of quotes that encloses a value, which pfwIni_GuardarGrupo relies on.
    ''' </summary>
    Public Function pfwIni_Leer(ByVal sNomArchInicio As String, _
                                            ByVal sGrupo As String, ByVal sCampo As String, _
                                            Optional ByVal sDefaultValue As String = "") As String
        '--------------------------------------------------------------------------------
        'Function del API de Window que retorna un valor del ARCHIVO DE CONFIGURACIÓN
        'Si no existe el valor retonar una cadena vacia
        '  Como parametros:
        '   ARGR_ARCHIVO        Archivo de inicio
        '   ARGR_GRUPO          Grupo del Archivo de Inicio
        '   ARGR_CAMPO          Campo del Grupo
        '   ARGR_DEFAULT        Valor por Defecto
        '--------------------------------------------------------------------------------
        Dim lIndex As Integer
        ' The API writes into this pre-sized buffer in place, so its length caps what can be read.
        Dim ActStr As String = Space(1024)

        lIndex = GetPrivateProfileString(sGrupo, sCampo, sDefaultValue, ActStr, ActStr.Length, sNomArchInicio)
        If lIndex > 0 Then
            ' The count cuts away the trailing padding. For example, a stored "ABC" returns 3, and
            ' the result is "ABC".
            pfwIni_Leer = ActStr.Substring(0, lIndex)
        Else
            pfwIni_Leer = ""
        End If
    End Function

    ''' <summary>
    ''' When boVeifDatos is False the result is always False, whether or not the write worked. Only
    ''' in verify mode does the result mean something: the value is read back through pfwIni_Leer
    ''' and compared with sValor.
    ''' </summary>
    Public Function pfwIni_Guardar(ByVal sNomArchInicio As String, ByVal sProfGrupo As String, ByVal sProfKey As String, ByVal sValor As String, Optional ByVal boVeifDatos As Boolean = False) As Boolean
        '--------------------------------------------------------------------------------
        '   ARGR_ARCHIVO       Path absoluto del Archivo de Inicio
        '   ARGR_GRUPO         Nombre del Grupo que se va a buscar
        '   ARGR_CAMPO         Campo que se va a buscar 
        '   ARGR_VALOR         Valor a grabar del ARCHIVO DE CONFIGURACIÓN 
        '--------------------------------------------------------------------------------
        ''Argument sProfKey      ' 2  
        ''Argument sValor        ' 3      'cadena de caracteres
        ''Argument boVeifDatos   ' 4       'verificamos que este grabado 

        WritePrivateProfileString(sProfGrupo, sProfKey, sValor, sNomArchInicio)

        If boVeifDatos Then
            pfwIni_Guardar = (pfwIni_Leer(sNomArchInicio, sProfGrupo, sProfKey) = sValor)
        Else
            pfwIni_Guardar = False
        End If

    End Function

    ''' <summary>
    ''' It stores sValor in chunks of up to iBufferPP characters. The first chunk goes under
    ''' sProfKey and the rest under sProfKey_1, sProfKey_2 and so on. pfwIni_LeerGrupo joins them
    ''' back together. For example, 600 characters with iBufferPP 255 go to sProfKey (1-255),
    ''' sProfKey_1 (256-510) and sProfKey_2 (511-600). Keys from _3 up, left by an earlier longer
    ''' value, are then deleted. At most 101 keys are written, sProfKey plus _1 to _100.
    ''' </summary>
    Public Function pfwIni_GuardarGrupo(ByVal sNomArchInicio As String, ByVal sProfGrupo As String, ByVal sProfKey As String, ByVal sValor As String, ByVal iBufferPP As Integer, Optional ByVal boVeifDatos As Boolean = True) As Boolean
        '--------------------------------------------------------------------------------
        'Función para guardar mas de 255 caracteres en el archivo de configuración
        '--------------------------------------------------------------------------------
        Dim sValorTmp As String
        Dim lDesde As Long
        Dim lSeq As Long
        Dim sClave As String
        Dim sDatoTmp As String

        'Argumen sNomArchInicio     '1     'ruta del archivo
        'Argumen sProfGrupo         '2     'Ruta absoluta dentro del archivo ('seccion de datos de usuario)
        'Argumen sProfKey           '3     'clave

        lSeq = 1
        lDesde = 0

        '       Recorremos el Array
        Do While lSeq <= (sValor.Length)

            ' Mid$ is 1-based and returns fewer characters when the string runs out, so the last
            ' chunk can be short.
            sValorTmp = Mid$(sValor, lSeq, iBufferPP)

            ' The first chunk uses the bare key, so a value that fits in one chunk can also be
            ' read with pfwIni_Leer alone.
            If lDesde = 0 Then
                sClave = sProfKey
            Else
                ' Format with "0" gives a plain integer suffix. For example, lDesde 2 gives the
                ' key "Clave_2" when sProfKey is "Clave".
                sClave = sProfKey & "_" & Format(lDesde, "0")
            End If

            ' Entre comillas, para que la lectura no quite los espacios de las orillas del trozo
            WritePrivateProfileString(sProfGrupo, sClave, """" & sValorTmp & """", sNomArchInicio)
            ' Reading back strips the surrounding quotes, so sDatoTmp holds the chunk as it was
            ' stored.
            sDatoTmp = pfwIni_Leer(sNomArchInicio, sProfGrupo, sClave)
            ' The position advances by what was actually stored, not by iBufferPP. If a chunk
            ' reads back empty, lSeq stays put, and only the cap below ends the loop.
            lSeq = lSeq + sDatoTmp.Length
            lDesde = lDesde + 1

            ' After the 101st key is written lDesde is 101, and the loop stops even if characters
            ' remain.
            If (lDesde > 100) Then Exit Do
        Loop

        '       Se borran los trozos que sobren de un valor anterior más largo
        If lDesde = 0 Then WritePrivateProfileString(sProfGrupo, sProfKey, "", sNomArchInicio) : lDesde = 1
        ' Deletion stops at the first numbered key that reads empty. A gap in the numbering leaves
        ' any higher keys in place.
        Do While pfwIni_Leer(sNomArchInicio, sProfGrupo, sProfKey & "_" & Format(lDesde, "0")) <> ""
            ' Passing Nothing reaches the API as a null string, which removes the key instead of
            ' writing an empty value.
            WritePrivateProfileString(sProfGrupo, sProfKey & "_" & Format(lDesde, "0"), Nothing, sNomArchInicio)
            lDesde = lDesde + 1
        Loop

        If boVeifDatos = True Then
            ' The check compares the reassembled value, so it covers every chunk and not only the
            ' first.
            sDatoTmp = pfwIni_LeerGrupo(sNomArchInicio, sProfGrupo, sProfKey)
            pfwIni_GuardarGrupo = (sDatoTmp = sValor)
        Else
            pfwIni_GuardarGrupo = False
        End If

    End Function

    ''' <summary>
    ''' It starts from the bare key (or sDefaultValue) and appends sCampo_0, sCampo_1, and so on,
    ''' until the first empty key after index 0, or after _100. For example, with "ABC" under the
    ''' key, "DEF" under key_1 and no key_2, the result is "ABCDEF". The default applies only to the
    ''' bare key, so a missing bare key with a non-empty default puts the default in front of any
    ''' chunks.
    ''' </summary>
    Public Function pfwIni_LeerGrupo(ByVal sNomArchInicio As String, ByVal sGrupo As String, ByVal sCampo As String, Optional ByVal sDefaultValue As String = "") As String
        '--------------------------------------------------------------------------------
        'Funcion del API de Window que retorna un valor del Archivo de Confiuración
        'Si no existe el valor retonar una cadena vacia
        '--------------------------------------------------------------------------------
        'Argumen sIniFile           '1 'ruta del archivo
        'Argumen sGroup             '2 'Ruta absoluta dentro del archivo ('seccion de datos de usuario)
        'Argumen sKey               '3 'clave


        Dim lIndex As Integer
        Dim sClave As String
        Dim sDato As String

        lIndex = 0

        pfwIni_LeerGrupo = pfwIni_Leer(sNomArchInicio, sGrupo, sCampo, sDefaultValue)

        Do
            sClave = sCampo & "_" & Format(lIndex, "0")
            sDato = pfwIni_Leer(sNomArchInicio, sGrupo, sClave)

            If sDato = "" Then
                ' pfwIni_GuardarGrupo never writes _0, so an empty _0 must not end the loop. Only
                ' a gap from _1 onward stops it.
                If lIndex > 0 Then Exit Do
            Else
                pfwIni_LeerGrupo = pfwIni_LeerGrupo & sDato
            End If

            lIndex = lIndex + 1
            If lIndex > 100 Then Exit Do
        Loop

    End Function


    ''' <summary>
    ''' True for any major version 6 or higher, which the table in pfw_VersionWin maps to Vista and
    ''' later.
    ''' </summary>
    Public Function pfw_Vista() As Boolean
        '''' comprobamos si es la versón de windows VISTA
        pfw_Vista = (Environment.OSVersion.Version.Major >= 6)
    End Function

    Public Function pfw_VersionWXP() As Boolean
        ' This is the exact opposite of pfw_Vista: true for any major version below 6.
        pfw_VersionWXP = (Environment.OSVersion.Version.Major < 6)
    End Function

    Public Function pfw_VersionW95() As Boolean
        ' Only the version number is tested, not the platform, so Windows NT 4.0, which also
        ' reports 4.0, returns True as well.
        pfw_VersionW95 = (Environment.OSVersion.Version.Major = 4) And (Environment.OSVersion.Version.Minor = 0)
    End Function

    ''' <summary>
    ''' It picks a name from the platform first, then from the major and minor numbers. For example,
    ''' Win32NT 6.1 gives "Windows 7". An unlisted major version under Win32NT gives "Unknown". An
    ''' unlisted minor under major 5 or 6, or a platform not listed, leaves the result as "".
    ''' </summary>
    Public Function pfw_VersionWin() As String
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Version de Windows en plataforma 32bist (SP 1)
        'http://msdn.microsoft.com/es-es/library/windows/desktop/ms724832%28v=vs.85%29.aspx
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '   Windows 8.1                     6.3 *	 0
        '   Windows Server 2012 R2	        6.3 *	 1
        '   Windows 8                       6.2	     0
        '   Windows Server 2012             6.2	     0
        '   Windows 7	                    6.1	     0
        '   Windows Server 2008 R2          6.1	     0
        '   Windows Server 2008             6.0	     0
        '   Windows Vista                   6.0	     0
        '   Windows Server 2003 R2          5.2	     0
        '   Windows Server 2003	            5.2	     0
        '   Windows XP 64-Bit Edition	    5.2 **	 0
        '   Windows XP	                    5.1 **	 0
        '   Windows 2000                    5.0	     0
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Dim winVerStr As String = ""

        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S
                winVerStr = "Windows 3.1"
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0
                        winVerStr = "Windows 95"
                    Case 10
                        winVerStr = "Windows 98"
                    Case 90
                        winVerStr = "Windows ME"
                    Case Else
                        winVerStr = "Unknown"
                End Select
            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major
                    Case 3
                        winVerStr = "Windows NT 3.51"
                    Case 4
                        winVerStr = "Windows NT 4.0"
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                winVerStr = "Windows 2000"
                            Case 1
                                winVerStr = "Windows XP"
                            Case 2
                                winVerStr = "Windows 2003"
                        End Select
                    Case 6
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                winVerStr = "Windows Vista"
                            Case 1
                                winVerStr = "Windows 7"
                            Case 2
                                winVerStr = "Windows 8"
                            Case 3
                                winVerStr = "Windows 8.1"
                        End Select
                    Case Else
                        winVerStr = "Unknown"
                End Select
            Case PlatformID.WinCE
                winVerStr = "Windows CE"
            Case PlatformID.Unix
                winVerStr = "Unix"
            Case PlatformID.MacOSX
                winVerStr = "MacOS"
            Case PlatformID.Xbox
                winVerStr = "Xbox"
            Case Else
        End Select
        pfw_VersionWin = winVerStr

    End Function

    Public Function pfw_VersionWindows() As String
        ' This is the full display name the system reports, not a name picked from the version
        ' table.
        pfw_VersionWindows = My.Computer.Info.OSFullName
    End Function


    ''' <summary>
    ''' It returns the drive root of the system folder, up to and including the first backslash. For
    ''' example, "C:\Windows\system32" has its first "\" at position 3, so the result is "C:\". If
    ''' the path has no backslash, InStr gives 0 and Mid returns "".
    ''' </summary>
    Public Function pfw_HDD_Local() As String

        Dim RD As String
        Dim WD As String
        Dim lpos As Integer

        WD = System.Environment.SystemDirectory
        ' Sin carpeta de sistema (Mono), la raíz de la unidad desde la que corre el programa
        If WD = "" Then Return IO.Path.GetPathRoot(System.AppDomain.CurrentDomain.BaseDirectory)
        lpos = InStr(WD, "\", CompareMethod.Text)
        RD = Mid(WD, 1, lpos)

        pfw_HDD_Local = RD

    End Function

    ''' <summary>
    ''' sUnidad must be a root path such as "C:\". If the call fails, the serial stays at its
    ''' initial 0. The serial arrives in a signed Integer, so serials with the high bit set come
    ''' back negative after widening to Long. The buffers for the label and the file system name are
    ''' 255 characters before Vista and 1024 after.
    ''' </summary>
    Public Function pfw_HDD_Num(ByVal sUnidad As String) As Long
        'Entrada : Letra de la Unidad de Disco Ex : "C:\"
        'Salida  : Número de serie del volumen
        'Return Auxiliar : FlagsRet
        Dim lb As Integer = CInt(IIf(pfw_VersionWXP(), 255, 1024))
        Dim SerialNum As New System.Text.StringBuilder(lb)
        Dim Return_NumSerieHex As Integer
        Dim FlagsRet As Integer
        Dim aux_s As Integer
        Dim TmBufer As Integer = lb
        Dim NomTipoSGF As New System.Text.StringBuilder(TmBufer)
        Dim re As Long
        re = GetVolumeInformation(sUnidad, SerialNum, lb, Return_NumSerieHex, aux_s, FlagsRet, NomTipoSGF, TmBufer)

        pfw_HDD_Num = Return_NumSerieHex
    End Function

    ''' <summary>
    ''' It tries three sources in turn, each used only while the result is still 0 or less. First is
    ''' .NET DriveInfo, then GetDiskFreeSpaceEx, then the cluster counts. Bytes are divided by 1024
    ''' three times: 500107862016 bytes gives about 465.76.
    ''' </summary>
    Public Function pfw_HDD_Tamanyo_GB(ByVal sUnidad As String) As Double
        On Error Resume Next

        pfw_HDD_Tamanyo_GB = 0
        For Each Unidad As System.IO.DriveInfo In My.Computer.FileSystem.Drives
            ' DriveInfo names end in a backslash, so sUnidad must be written like "C:\" to match.
            If Unidad.Name = sUnidad Then
                ' A drive that is not ready throws here, and Resume Next skips the assignment. The
                ' result stays 0, so the API fallbacks below are tried.
                pfw_HDD_Tamanyo_GB = (Unidad.TotalSize / 1024) / 1024 / 1024
                Exit For
            End If
        Next

        If pfw_HDD_Tamanyo_GB <= 0 Then
            Dim re As Long

            Dim cbFreeA As Long
            Dim cbTotal As Long
            Dim cbTotalFree As Long
            re = GetDiskFreeSpaceEx(sUnidad, cbFreeA, cbTotal, cbTotalFree)

            If (re > 0) Then
                pfw_HDD_Tamanyo_GB = (cbTotal / 1024) / 1024 / 1024
            Else
                Dim lpSectorsPerCluster As Long
                Dim lpBytesPerSector As Long
                Dim lpNumberOfFreeClusters As Long
                Dim lpTotalNumberOfClusters As Long
                re = GetDiskFreeSpace(sUnidad, _
                                          lpSectorsPerCluster, _
                                          lpBytesPerSector, _
                                          lpNumberOfFreeClusters, _
                                          lpTotalNumberOfClusters)

                ' The size is clusters × bytes per sector × sectors per cluster, scaled to GB. For
                ' example, 1048576 clusters, 512 bytes and 8 sectors give (1048576 / 1024³) × 512
                ' × 8 = 4.
                pfw_HDD_Tamanyo_GB = (((lpTotalNumberOfClusters / 1024) / 1024) / 1024) * lpBytesPerSector * lpSectorsPerCluster
            End If
        End If
    End Function

    Public Function pfw_HDD_Tipo(ByVal sUnidad As String) As Integer
        'Nos icde el Tipo de Unidad de Disco
        '   Case 0 ' El tipo de unidad no se puede determinar
        '   Case 1 ' El directorio raíz no existe
        '   Case 2 ' Unidad extraible ( Disquetera )
        '   Case 3 ' Unidad de disco duro
        '   Case 4 ' Unidad de Red  ( Compartido )
        '   Case 5 ' Unidad de CD-ROM 
        '   Case 6 ' Unidad de disco RAM
        On Error Resume Next

        ' UNC paths such as "\\server\share" are classed as network drives without calling the
        ' API.
        If Mid(sUnidad, 1, 2) = "\\" Then
            pfw_HDD_Tipo = 4 ' Unidad de Red
        Else
            ' Only the first three characters go to the API, so "D:\datos" is queried as "D:\".
            pfw_HDD_Tipo = GetDriveType(Mid(sUnidad, 1, 3))
        End If
        Exit Function

    End Function

    ''' <summary>
    ''' It works like pfw_HDD_Tipo, but it also hands the type code back through iTipoUnidad and
    ''' returns True only when that code is 4.
    ''' </summary>
    Public Function pfw_HDD_Red(ByVal sUnidad As String, ByRef iTipoUnidad As Long) As Boolean
        'Verificamos si una unidad es Local o Remota
        On Error Resume Next
        If Mid(sUnidad, 1, 2) = "\\" Then
            iTipoUnidad = 4
            Return True
        End If

        iTipoUnidad = GetDriveType(Mid(sUnidad, 1, 3))
        ' Any code above 9 is folded into 4, so it also counts as remote.
        If iTipoUnidad > 9 Then iTipoUnidad = 4

        Return (iTipoUnidad = 4)
    End Function


    ''' <summary>
    ''' It reads the "~MHz" value of the first processor entry only. The result is 0 when the key or
    ''' the value is missing.
    ''' </summary>
    Public Function pfw_CPU_MHz() As Long
        On Error Resume Next

        Dim Conf As Long
        Dim sPath As String = "HARDWARE\DESCRIPTION\System\CentralProcessor\0"
        Dim sKey As String = "~MHz"
        Dim RegKey As RegistryKey

        Conf = 0
        RegKey = Registry.LocalMachine.OpenSubKey(sPath, False)
        If RegKey IsNot Nothing Then
            Conf = RegKey.GetValue(sKey)

        End If
        RegKey.Close()
        pfw_CPU_MHz = Conf
    End Function

    ''' <summary>
    ''' The vendor string is uppercased, and "Authentic" and "Genuine" are removed ignoring case,
    ''' before the keyword search. For example, "GenuineIntel" becomes "INTEL" and gives 1, while
    ''' "AuthenticAMD" becomes "AMD" and gives 2. A missing key gives 0, and an unmatched vendor
    ''' gives 5.
    ''' </summary>
    Public Function pfw_CPU_ProcL() As Long
        ' ---- Processos CPU ----
        ' 1 Intel
        ' 2 Amd
        ' 3 Pentium
        ' 4 IBM
        ' 5 = Procesador Generico
        On Error Resume Next

        Dim Conf As Long
        Dim sPath As String = "HARDWARE\DESCRIPTION\System\CentralProcessor\0"
        Dim sKey As String = "VendorIdentifier"
        Dim RegKey As RegistryKey

        Conf = 0
        RegKey = Registry.LocalMachine.OpenSubKey(sPath, False)
        If RegKey IsNot Nothing Then
            Dim cop As String = UCase(RegKey.GetValue(sKey))
            cop = Replace(cop, "Authentic", "", 1, , CompareMethod.Text)
            cop = Replace(cop, "Genuine", "", 1, , CompareMethod.Text)
            ' AMD is tested first, and the order decides the result whenever more than one keyword
            ' appears.
            If InStr(1, cop, "AMD", CompareMethod.Text) > 0 Then
                Conf = 2
            ElseIf InStr(1, cop, "INTEL", CompareMethod.Text) > 0 Then
                Conf = 1
            ElseIf InStr(1, cop, "PENTIUM", CompareMethod.Text) > 0 Then
                Conf = 3
            ElseIf InStr(1, cop, "IBM", CompareMethod.Text) > 0 Then
                Conf = 4
            Else
                Conf = 5
            End If
        End If
        RegKey.Close()
        pfw_CPU_ProcL = Conf
    End Function
    ''' <summary>
    ''' It returns a DAO folder path that ends in a backslash, or "" if every source fails. The
    ''' sources are tried in order, each only while the result is still empty. On a 64-bit OS it
    ''' first tries the WOW6432Node dao350.dll Path, then the Dao350 Path, then CommonFilesDir, then
    ''' the x86 Common Program Files folder. The last two append "Microsoft Shared\DAO\" and create
    ''' that folder if it is missing.
    ''' </summary>
    Public Function pfwd_DAO() As String
        On Error Resume Next
        Dim sPath As String
        Dim sKey As String
        Dim RegKey As RegistryKey

        Dim s32bits As String = ""

        If Environment.Is64BitOperatingSystem = True Then

            sPath = "SOFTWARE\Wow6432Node\Microsoft\Shared Tools\dao350.dll"
            sKey = "Path"

            RegKey = Registry.LocalMachine.OpenSubKey(sPath, False)
            If RegKey IsNot Nothing Then
                s32bits = RegKey.GetValue(sKey)
                RegKey.Close()
                If s32bits <> "" Then
                    ' The registry value names the file itself, so its parent folder is taken. For
                    ' example, "X:\Shared\DAO\dao350.dll" becomes "X:\Shared\DAO", and the next
                    ' line adds the trailing "\".
                    s32bits = My.Computer.FileSystem.GetParentPath(s32bits)
                    If Mid(s32bits, s32bits.Length, 1) <> "\" Then s32bits &= "\"
                End If
            End If
        End If

        If s32bits = "" Then

            sPath = "SOFTWARE\Microsoft\Shared Tools\Dao350"
            sKey = "Path"

            RegKey = Registry.LocalMachine.OpenSubKey(sPath, False)
            If RegKey IsNot Nothing Then
                s32bits = RegKey.GetValue(sKey)
                RegKey.Close()
                If s32bits <> "" Then
                    s32bits = My.Computer.FileSystem.GetParentPath(s32bits)
                    If Mid(s32bits, s32bits.Length, 1) <> "\" Then s32bits &= "\"
                End If
            End If
        End If

        If s32bits = "" Then

            sPath = "SOFTWARE\Microsoft\Windows\CurrentVersion"
            sKey = "CommonFilesDir"

            RegKey = Registry.LocalMachine.OpenSubKey(sPath, False)
            If RegKey IsNot Nothing Then
                s32bits = RegKey.GetValue(sKey)
                If Mid(s32bits, s32bits.Length, 1) <> "\" Then s32bits &= "\"
                s32bits = s32bits & "Microsoft Shared\DAO\"
                RegKey.Close()
                If My.Computer.FileSystem.DirectoryExists(s32bits) = False Then
                    My.Computer.FileSystem.CreateDirectory(s32bits)
                End If
            End If
        End If

        If s32bits = "" Then
            '32bits
            s32bits = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86)
            If s32bits <> "" Then
                If Mid(s32bits, s32bits.Length, 1) <> "\" Then s32bits &= "\"
                s32bits = s32bits & "Microsoft Shared\DAO\"
                If My.Computer.FileSystem.DirectoryExists(s32bits) = False Then
                    My.Computer.FileSystem.CreateDirectory(s32bits)
                End If
            End If

        End If

        Return s32bits

    End Function

    ''' <summary>
    ''' It capitalizes each space-separated word, except a word equal to "DE", which becomes "de".
    ''' For example, "JUAN DE LA CRUZ" gives "Juan de La Cruz". Runs of spaces produce empty words,
    ''' so the spaces are kept. An empty input skips the loop and returns Nothing.
    ''' </summary>
    Public Function NCase(ByVal sTexto As String) As String
        On Error Resume Next

        Dim lIndex As Long
        Dim lPos As Long
        Dim sPalabra As String
        Dim returnVal As String = Nothing

        lIndex = 0
        While lIndex < Len(sTexto)
            ' lIndex is the position of the last space consumed, so the search starts just past
            ' it.
            lPos = InStr(lIndex + 1, sTexto, " ", CompareMethod.Text)
            If lPos = 0 Then
                sPalabra = Mid(sTexto, lIndex + 1)
                ' With no space left, lPos is set to the length, which ends the loop after this
                ' last word.
                lPos = Len(sTexto)
            Else
                sPalabra = Mid(sTexto, lIndex + 1, lPos - 1 - lIndex)
            End If
            If sPalabra = "DE" Then
                sPalabra = LCase$(sPalabra)
            Else
                sPalabra = UCase$(Mid(sPalabra, 1, 1)) & LCase$(Mid(sPalabra, 2))
            End If
            ' No separator is added before the first word. After that, each word is preceded by
            ' the one space that ended the previous word.
            returnVal = returnVal & IIf(lIndex <> 0, " ", "") & sPalabra
            lIndex = lPos
        End While
        Return returnVal

    End Function
    ''' <summary>
    ''' It removes hyphens, underscores and spaces. For example, "ABC-123_4 5" gives "ABC12345".
    ''' </summary>
    Public Function CS_QuitarGuiones(ByVal sTxt As String) As String
        On Error Resume Next

        'Quita los guiones de sTxt y lo devuelve.
        Dim sRepostTXT As String

        sRepostTXT = Replace(sTxt, "-", "")
        sRepostTXT = Replace(sRepostTXT, "_", "")
        sRepostTXT = Replace(sRepostTXT, " ", "")
        Return sRepostTXT

    End Function
    ''' <summary>
    ''' Only the five acute-accented vowels, lower and upper case, are replaced. Other marked
    ''' letters pass through unchanged.
    ''' </summary>
    Public Function CS_QuitarAcentos(ByVal sTxt As String) As String
        On Error Resume Next

        Dim sRepostTXT As String

        sRepostTXT = Replace(sTxt, "á", "a")
        sRepostTXT = Replace(sRepostTXT, "é", "e")
        sRepostTXT = Replace(sRepostTXT, "í", "i")
        sRepostTXT = Replace(sRepostTXT, "ó", "o")
        sRepostTXT = Replace(sRepostTXT, "ú", "u")
        '20141208
        sRepostTXT = Replace(sRepostTXT, "Á", "A")
        sRepostTXT = Replace(sRepostTXT, "É", "E")
        sRepostTXT = Replace(sRepostTXT, "Í", "I")
        sRepostTXT = Replace(sRepostTXT, "Ó", "O")
        sRepostTXT = Replace(sRepostTXT, "Ú", "U")

        Return sRepostTXT

    End Function

    Public Function CS_QuitarSaltos(ByVal sTxt As String) As String
        On Error Resume Next

        'Quita los saltos de línea  y RETURNs. Los sustituye por espacios
        Dim sRepostTXT As String

        ' The CR+LF pair is replaced first, so one line break becomes a single space rather than
        ' two. For example, "a" & vbCrLf & "b" gives "a b". Lone CR or LF characters each become
        ' one space.
        sRepostTXT = Replace(sTxt, vbCrLf, " ", 1, , CompareMethod.Text)
        sRepostTXT = sRepostTXT.Replace(vbCr, " ")
        sRepostTXT = sRepostTXT.Replace(vbLf, " ")

        ''temporal
        sRepostTXT = sRepostTXT.Replace(vbCr, " ").Replace(vbLf, " ")

        Return sRepostTXT

    End Function
    ''' <summary>
    ''' It trims tab, LF, space and CR from both ends only. For example, "  ab " &amp; vbTab finds
    ''' its first non-blank at index 2, keeps "ab " &amp; vbTab, then scans back to "b" and returns
    ''' "ab". An empty or all-blank input returns "".
    ''' </summary>
    Public Function CS_Trim(ByVal sTxt As String) As String
        On Error Resume Next

        'Quita los espacios en blanco de cada extremo de la cadena.
        Dim sRepostTXT As String

        Dim Ini As Integer
        Dim j As Integer

        Ini = 0
        ' When every character is blank, Ini ends on the last index. That is how the test below
        ' recognizes an all-blank string.
        For j = 0 To Len(sTxt) - 1
            Ini = j
            If Asc(sTxt.Chars(j)) <> 9 And Asc(sTxt.Chars(j)) <> 10 _
               And Asc(sTxt.Chars(j)) <> 32 And Asc(sTxt.Chars(j)) <> 13 Then
                Exit For
            End If
        Next j

        ' The first part holds when a non-blank character comes before the last character. The
        ' second part catches a single non-blank character in the last place, as in "  a".
        If (Ini + 1) < Len(sTxt) OrElse (Len(sTxt) > 0 AndAlso InStr(vbTab & vbLf & " " & vbCr, sTxt.Chars(Ini)) = 0) Then

            sRepostTXT = Mid(sTxt, Ini + 1)
            Ini = Len(sRepostTXT)

            For j = Len(sRepostTXT) - 1 To 0 Step -1
                ' Ini becomes the length to keep, counted up to and including the last non-blank
                ' character.
                Ini = j + 1
                If Asc(sRepostTXT.Chars(j)) <> 9 And Asc(sRepostTXT.Chars(j)) <> 10 _
                    And Asc(sRepostTXT.Chars(j)) <> 32 And Asc(sRepostTXT.Chars(j)) <> 13 Then
                    Exit For
                End If
            Next j

            Return Mid(sRepostTXT, 1, Ini)
        Else
            Return ""
        End If

    End Function

    Public Function CS_CuentaCar(ByVal sTxt As String, ByVal ch As Char) As Integer

        ' String is enumerated as its characters, so this counts exact matches. For example,
        ' "a-b-c" with "-" gives 2.
        Return sTxt.Count(Function(car As Char) (car = ch))

    End Function

    ''' <summary>
    ''' It compares with late-bound Object equality and returns True at the first match. For
    ''' example, CS_In(3, 1, 2, 3) gives True. With no candidates the loop does not run, and the
    ''' result is False.
    ''' </summary>
    Public Function CS_In(ByVal sValor As Object, ByVal ParamArray sVarifcacion() As Object) As Boolean
        On Error Resume Next

        ' Comprueba si sValor está entre los valores recibidos
        Dim i As Long

        '--------------------------------------------------------------------------------
        '   argumento:
        '   sValor          '1 valor a buscar
        '   sVarifcacion    '2 Cadena de busqueda
        '--------------------------------------------------------------------------------
        For i = LBound(sVarifcacion) To UBound(sVarifcacion)
            If sValor = sVarifcacion(i) Then
                CS_In = True
                Exit Function
            End If
        Next i
        '-------------------------------------------------------
        CS_In = False

    End Function

    ''' <summary>
    ''' Only the ASCII digits 0-9 are kept, in order. For example, "RFC 12-34" gives "1234".
    ''' </summary>
    Public Function CS_SoloNumeros(ByVal sTexto As String) As String

        ' Quita todos los caracteres que no sean números.
        Dim ch As Char
        Dim i As Integer
        Dim strlen As Integer
        Dim Correctos As String
        Dim sRepostTXT As String

        Correctos = "0123456789"

        'recorremos todos los caracteres de Test.
        sRepostTXT = ""
        strlen = sTexto.Length
        For i = 1 To strlen
            ch = Mid(sTexto, i, 1)
            If Correctos.IndexOf(ch) >= 0 Then
                sRepostTXT = sRepostTXT & Mid(sTexto, i, 1)
            End If
        Next i

        Return sRepostTXT

    End Function
    Public Function CS_Numerico(ByVal sTexto As String, ByRef boTieneOp As Boolean, ByRef boChrNoValidos As Boolean) As String

        ' Quita todos los caracteres que no sean números o general %
        Dim ch As Char
        Dim i As Integer
        Dim strlen As Integer
        Dim Correctos As String
        Dim Condicion As String
        Dim sRepostTXT As String
        Dim boDosPuntos As Boolean
        Dim boPorcentaje As Boolean

        Correctos = "0123456789.%"
        Condicion = "+-()*/^"

        'recorremos todos los caracteres de Test.
        sRepostTXT = ""
        boDosPuntos = False
        boPorcentaje = False
        boTieneOp = False
        boChrNoValidos = False

        strlen = sTexto.Length
        For i = 1 To strlen
            ch = Mid(sTexto, i, 1)
            If Correctos.IndexOf(ch) >= 0 Then
                sRepostTXT = sRepostTXT & Mid(sTexto, i, 1)
                If ch = "." Then
                    If boDosPuntos Then
                        boTieneOp = True
                    End If
                    boDosPuntos = True
                ElseIf ch = "%" Then
                    If boPorcentaje Then
                        boTieneOp = True
                    End If
                    boPorcentaje = True
                End If
            ElseIf Condicion.IndexOf(ch) >= 0 Then
                boTieneOp = True
            Else
                boChrNoValidos = True
            End If
        Next i

        Return sRepostTXT

    End Function

    Public Function CS_Numero(ByVal sTexto As String) As Double
        On Error Resume Next

        ' Quita los símbolos de moneda, separadores y espacios.
        Dim sRepostTXT As String

        ' It removes the currency sign, apostrophe and comma group separators, and spaces before
        ' parsing. For example, "$1,234.50" becomes "1234.50" and returns 1234.5.
        sRepostTXT = sTexto.Replace("$", "")
        sRepostTXT = sRepostTXT.Replace("'", "")
        sRepostTXT = sRepostTXT.Replace(",", "")
        sRepostTXT = sRepostTXT.Replace(" ", "")

        ' The value is negated only when "(" appears after the first character, because IndexOf
        ' must be greater than 0.
        If sRepostTXT.IndexOf("("c) > 0 Then
            sRepostTXT = sRepostTXT.Replace("(", "")
            sRepostTXT = sRepostTXT.Replace(")", "")
            sRepostTXT = sRepostTXT.Trim
            sRepostTXT = "-" & sRepostTXT
        End If

        ' A bare "-", an empty string or anything not numeric becomes 0, so CDbl always receives
        ' parseable text.
        If (sRepostTXT = "-" Or sRepostTXT = "" Or Not IsNumeric(sRepostTXT)) Then
            sRepostTXT = "0"
        End If

        Return CDbl(sRepostTXT)

    End Function

    ''' <summary>
    ''' It detects the encoding only from a byte order mark. The StreamReader sets CurrentEncoding
    ''' after its first read, which is why Read comes first. Without a BOM, and for an empty file,
    ''' the StreamReader default, UTF-8, is returned.
    ''' </summary>
    Public Function GetFileEncoding(ByVal filePath As String) As System.Text.Encoding
        Using r As StreamReader = New StreamReader(filePath, True)
            r.Read()
            Return r.CurrentEncoding
        End Using
    End Function

    ''' <summary>
    ''' It reverses sLinea and adds a random offset lb (Rnd × lNumMax, rounded, plus lBaseCod) to
    ''' each character code. It then puts two characters in front: Chr(lb + 72), which carries the
    ''' offset, and one random filler character. For example, "AB" with lb 5 gives Chr(77) &amp;
    ''' filler &amp; "GF".
    ''' </summary>
    Public Function pfcAP_CodificarLinea(ByVal sLinea As String, ByVal lNumMax As Long, ByVal lBaseCod As Long) As String
        On Error Resume Next
        Dim x As Long
        Dim lb As Long
        Dim c As String

        '--------------------------------------------------------------------------------
        '   argumento:
        'sLinea '1 Linea de datos
        'lNumMax '2 numero maximo que pueda generar el random
        'lBaseCod '3  Base minimo que pueda generar el random  
        '--------------------------------------------------------------------------------
        lb = Math.Round(VBMath.Rnd() * lNumMax, 0) + lBaseCod
        c = ""
        For x = Len(sLinea) To 1 Step -1
            c = c & Chr(Asc(Mid(sLinea, x, 1)) + lb)
        Next

        ' The second character is random and carries no data. pfwfAP_DeCodificarLinea skips it.
        c = Chr(lb + 72) & Chr(Math.Round(VBMath.Rnd() * lNumMax, 0) + lBaseCod + 70) & c
        Return c
    End Function

    ''' <summary>
    ''' It reverses pfcAP_CodificarLinea. lNumMax and lBaseCod are not needed, because the offset is
    ''' read from the first character.
    ''' </summary>
    Public Function pfcAP_DeCodificarLinea(ByVal sLinea As String, ByVal lNumMax As Long, ByVal lBaseCod As Long) As String
        On Error Resume Next

        Dim x As Long
        Dim lb As Long
        Dim c As String

        '--------------------------------------------------------------------------------
        '   argumento:
        '   sLinea '1 Linea de datos
        '   lNumMax '2 numero maximo que pueda generar el random
        '   lBaseCod '3  Base minimo que pueda generar el random  
        '--------------------------------------------------------------------------------
        c = Mid(sLinea, 1, 1)
        ' The offset comes back from the key character. For example, "M" (77) gives lb 5.
        lb = Asc(c) - 72
        c = ""
        ' Decoding starts at position 3, which skips the key character and the filler character.
        For x = 3 To Len(sLinea)
            ' Each character is shifted back and put in front of the result, which undoes the
            ' reversal. For example, "GF" gives "B", then "AB".
            c = Chr(Asc(Mid(sLinea, x, 1)) - lb) & c
        Next
        Return c
    End Function

End Module
End Namespace
