' Converts a Mexican state, given as a full name, abbreviation, two-digit key or SAT_INE code,
' into whichever of those four forms the caller asks for. The first Select Case fills all four
' forms for the recognised state. The second Select Case picks one of them according to sFormato.
' Because every alias of a state leads to the same four values, any accepted form can be turned
' into any other, for example "JAL" to "14".
Option Strict Off
Option Explicit On

Imports System.Security.Cryptography
Imports SELBEVIO33.CFDI33
Imports SELBEVIO33

Namespace SELBEVIO
Partial Module modACE_Comun
    ''' <summary>
    ''' Returns one representation of sEstado selected by sFormato. Unknown states give key "00" and
    ''' empty abbreviation and SAT_INE values, so callers should test for those rather than expect
    ''' an error.
    ''' </summary>
    Function pfc_ClaveEstado(sEstado As String, sFormato As String) As String

        ' Any runtime error makes execution continue with the next statement. The result then
        ' keeps whatever was last assigned, which starts as vbNullString.
        On Error Resume Next

        ' The four forms of the matched state: the two-digit key, the short abbreviation, the full
        ' name, and the SAT_INE code.
        Dim pstrClave, pstrAbrev, pstrComp, pstrSAT_INE As String
        pfc_ClaveEstado = vbNullString
        ' Matching ignores case because the input is upper-cased first, but it needs an exact
        ' string otherwise. Spaces are not trimmed, and accents must match the listed spellings:
        ' "Michoacan" without the accent falls to Case Else.
        Select Case UCase(sEstado)
            ' Each Case lists the full name, the abbreviation, the key and, where it differs, the
            ' SAT_INE code. "ags", "01" and "AGU" all yield key "01", abbreviation "AGS" and
            ' SAT_INE "AGU".
            Case "AGUASCALIENTES", "AGS", "01", "AGU"
                pstrClave = "01"
                pstrAbrev = "AGS"
                pstrComp = "AGUASCALIENTES"
                pstrSAT_INE = "AGU"
            Case "BAJA CALIFORNIA", "BC", "02", "BCN"
                pstrClave = "02"
                pstrAbrev = "BC"
                pstrComp = "BAJA CALIFORNIA"
                pstrSAT_INE = "BCN"
            Case "BAJA CALIFORNIA SUR", "BCS", "03"
                pstrClave = "03"
                pstrAbrev = "BCS"
                pstrComp = "BAJA CALIFORNIA SUR"
                pstrSAT_INE = "BCS"
            Case "CAMPECHE", "CAM", "04"
                pstrClave = "04"
                pstrAbrev = "CAM"
                pstrComp = "CAMPECHE"
                pstrSAT_INE = "CAM"
            Case "COAHUILA", "COA", "05"
                pstrClave = "05"
                pstrAbrev = "COA"
                pstrComp = "COAHUILA"
                pstrSAT_INE = "COA"
            Case "COLIMA", "COL", "06"
                pstrClave = "06"
                pstrAbrev = "COL"
                pstrComp = "COLIMA"
                pstrSAT_INE = "COL"
            Case "CHIAPAS", "CHA", "07", "CHP"
                pstrClave = "07"
                pstrAbrev = "CHA"
                pstrComp = "CHIAPAS"
                pstrSAT_INE = "CHP"
            Case "CHIHUAHUA", "CHI", "08", "CHH"
                pstrClave = "08"
                pstrAbrev = "CHI"
                pstrComp = "CHIHUAHUA"
                pstrSAT_INE = "CHH"
            ' Several old and new names for the capital are accepted. Whatever the input, the full
            ' name returned is "CIUDAD DE MÉXICO", while the abbreviation stays "DF" and the
            ' SAT_INE code "DIF".
            Case "DISTRITO FEDERAL", "DISTRITO FEDERAL / CD. DE MÉXICO", "DF", "09", "DIF", "CMX", "CIUDAD DE MÉXICO", "CIUDAD DE MEXICO"
                pstrClave = "09"
                pstrAbrev = "DF"
                pstrComp = "CIUDAD DE MÉXICO"
                pstrSAT_INE = "DIF"
            Case "DURANGO", "DUR", "10"
                pstrClave = "10"
                pstrAbrev = "DUR"
                pstrComp = "DURANGO"
                pstrSAT_INE = "DUR"
            Case "GUANAJUATO", "GTO", "11", "GUA"
                pstrClave = "11"
                pstrAbrev = "GTO"
                pstrComp = "GUANAJUATO"
                pstrSAT_INE = "GUA"
            Case "GUERRERO", "GUE", "12", "GRO"
                pstrClave = "12"
                pstrAbrev = "GUE"
                pstrComp = "GUERRERO"
                pstrSAT_INE = "GRO"
            Case "HIDALGO", "HID", "13"
                pstrClave = "13"
                pstrAbrev = "HID"
                pstrComp = "HIDALGO"
                pstrSAT_INE = "HID"
            Case "JALISCO", "JAL", "14"
                pstrClave = "14"
                pstrAbrev = "JAL"
                pstrComp = "JALISCO"
                pstrSAT_INE = "JAL"
            ' "MEX" is this state's SAT_INE code, not its abbreviation. "MEX" with format "Abrev"
            ' returns "EMX".
            Case "ESTADO DE MÉXICO", "EMX", "ESTADO DE MEXICO", "15", "MEX"
                pstrClave = "15"
                pstrAbrev = "EMX"
                pstrComp = "ESTADO DE MÉXICO"
                pstrSAT_INE = "MEX"
            Case "MICHOACÁN", "MIC", "16"
                pstrClave = "16"
                pstrAbrev = "MIC"
                pstrComp = "MICHOACÁN"
                pstrSAT_INE = "MIC"
            Case "MORELOS", "MOR", "17"
                pstrClave = "17"
                pstrAbrev = "MOR"
                pstrComp = "MORELOS"
                pstrSAT_INE = "MOR"
            Case "NAYARIT", "NAY", "18"
                pstrClave = "18"
                pstrAbrev = "NAY"
                pstrComp = "NAYARIT"
                pstrSAT_INE = "NAY"
            Case "NUEVO LEÓN", "NL", "19", "NLE"
                pstrClave = "19"
                pstrAbrev = "NL"
                pstrComp = "NUEVO LEÓN"
                pstrSAT_INE = "NLE"
            Case "OAXACA", "OAX", "20"
                pstrClave = "20"
                pstrAbrev = "OAX"
                pstrComp = "OAXACA"
                pstrSAT_INE = "OAX"
            Case "PUEBLA", "PUE", "21"
                pstrClave = "21"
                pstrAbrev = "PUE"
                pstrComp = "PUEBLA"
                pstrSAT_INE = "PUE"
            ' Both the accented and unaccented spellings are accepted here, and "QTO" is also
            ' accepted. The full name returned always carries the accent.
            Case "QUERÉTARO", "QUE", "22", "QUERETARO", "QTO"
                pstrClave = "22"
                pstrAbrev = "QUE"
                pstrComp = "QUERÉTARO"
                pstrSAT_INE = "QTO"
            Case "QUINTANA ROO", "QUI", "23", "ROO"
                pstrClave = "23"
                pstrAbrev = "QUI"
                pstrComp = "QUINTANA ROO"
                pstrSAT_INE = "ROO"
            Case "SAN LUIS POTOSÍ", "SLP", "24", "SAN LUIS POTOSI"
                pstrClave = "24"
                pstrAbrev = "SLP"
                pstrComp = "SAN LUIS POTOSÍ"
                pstrSAT_INE = "SLP"
            Case "SINALOA", "SIN", "25"
                pstrClave = "25"
                pstrAbrev = "SIN"
                pstrComp = "SINALOA"
                pstrSAT_INE = "SIN"
            Case "SONORA", "SON", "26"
                pstrClave = "26"
                pstrAbrev = "SON"
                pstrComp = "SONORA"
                pstrSAT_INE = "SON"
            Case "TABASCO", "TAB", "27"
                pstrClave = "27"
                pstrAbrev = "TAB"
                pstrComp = "TABASCO"
                pstrSAT_INE = "TAB"
            Case "TAMAULIPAS", "TAM", "28"
                pstrClave = "28"
                pstrAbrev = "TAM"
                pstrComp = "TAMAULIPAS"
                pstrSAT_INE = "TAM"
            Case "TLAXCALA", "TLA", "29"
                pstrClave = "29"
                pstrAbrev = "TLA"
                pstrComp = "TLAXCALA"
                pstrSAT_INE = "TLA"
            Case "VERACRUZ", "VER", "30"
                pstrClave = "30"
                pstrAbrev = "VER"
                pstrComp = "VERACRUZ"
                pstrSAT_INE = "VER"
            Case "YUCATÁN", "YUC", "31"
                pstrClave = "31"
                pstrAbrev = "YUC"
                pstrComp = "YUCATÁN"
                pstrSAT_INE = "YUC"
            Case "ZACATECAS", "ZAC", "32"
                pstrClave = "32"
                pstrAbrev = "ZAC"
                pstrComp = "ZACATECAS"
                pstrSAT_INE = "ZAC"
            ' For an unrecognised input the full form echoes sEstado exactly as passed, in its
            ' original case and not upper-cased. So "Texas" with "Completo" returns "Texas", with
            ' "SAT" returns "00", and with "Abrev" returns "".
            Case Else
                pstrClave = "00"
                pstrAbrev = ""
                pstrComp = sEstado
                pstrSAT_INE = ""
        End Select

        ' sFormato is compared with the module's default string comparison, case-sensitive unless
        ' Option Compare is set elsewhere. Under that default, "sat" does not match "SAT" and
        ' falls to Case Else, returning the abbreviation instead of the key.
        Select Case sFormato
            ' Both format names return the same two-digit key, for example "GUERRERO" gives "12".
            Case "DIPSS2003", "SAT"
                pfc_ClaveEstado = pstrClave
            Case "Abrev"
                pfc_ClaveEstado = pstrAbrev
            Case "Completo"
                pfc_ClaveEstado = pstrComp
            Case "SAT_INE"
                pfc_ClaveEstado = pstrSAT_INE
            ' Any other format, including an empty string, returns the abbreviation, so "Abrev"
            ' and an unknown format behave the same.
            Case Else
                pfc_ClaveEstado = pstrAbrev
        End Select

    End Function

End Module
End Namespace
