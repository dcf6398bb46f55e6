Imports System.Data.SqlClient
Imports System.XML
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Reflection
Imports Newtonsoft.Json

Namespace ACE_CFDI
Partial Module modCFD

	''' <summary>
	''' Builds one payroll complement per pay run listed in the settings file and appends each as an
	''' XML element to complementoXML. It also sets the payroll flag in both complement sets and
	''' merges the current schema into schemaCFDI. Records are "||"-separated fields read at fixed
	''' positions, so a record with too few fields throws on indexing. Every path that completes
	''' returns False.
	''' </summary>
	Function pfrCFDI_Complementos_Nomina12(ByRef complementoXML As List(Of XmlElement), ByVal schemaActual As String, ByRef schemaCFDI As String,
										  ByRef complementosCFDI33 As ACE_CFDI33.ACE_CFDIv33.Complementos, ByRef complementosCFDI40 As ACE_CFDI40.ACE_CFDIv40.Complementos, ByRef sError As String)

		' Every payroll key is read from this one section, and per-run keys are prefixed with "NM"
		' and the run number.
		Dim sSeccion As String = "Nomina_12"

		' Mov holds the number of pay runs. An empty or non-numeric value leaves the count at
		' zero, so the loop never runs and no complement is added.
		Dim sValores As String = pfwIni_Leer(sArchivoIni, sSeccion, "Mov", "")
		Dim sRegistro() As String
		Dim iTotalNomina As Long = 0

		If sValores <> "" And IsNumeric(sValores) Then iTotalNomina = CLng(sValores)
		For iNum As Long = 1 To iTotalNomina
			' Progress is written to key Avance of section ACE before each stage, so after a
			' failure the last value shows which run and stage were being loaded.
			pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("Cargando datos del complemento Nomina 1.2 - Nómina: {0}", iNum), False)
			Dim nomina As New Nomina

			' The main record of run iNum sits under its own key, such as NM2_Nomina for the
			' second run, and must carry at least nine fields.
			sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_Nomina", "")

			sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
			' sError is set before each section is parsed, so that if a conversion throws it still
			' names the section being loaded.
			sError = "Error al cargar los datos del complemento Nomina"
			nomina.Version = sRegistro(0)
			nomina.TipoNomina = sRegistro(1)
			nomina.FechaPago = sRegistro(2)
			nomina.FechaInicialPago = sRegistro(3)
			nomina.FechaFinalPago = sRegistro(4)
			nomina.NumDiasPagados = CVTextoCfdi(sRegistro(5))
			' The earnings total is forced to zero only when both field 6 (earnings) and field 8
			' (other payments) are blank or "-". Otherwise field 6 is taken as given.
			If (sRegistro(6) = "" Or sRegistro(6) = "-") And (sRegistro(8) = "" Or sRegistro(8) = "-") Then
				nomina.TotalPercepciones = CDec("0.00")
			Else
				nomina.TotalPercepciones = CVTextoCfdi(sRegistro(6))
			End If
			' The various textual spellings of zero, along with blank and "-", clear
			' TotalDeduccionesSpecified, which makes XmlSerializer omit the attribute. Any other
			' value is written out.
			If sRegistro(7) = "" Or sRegistro(7) = "-" Or sRegistro(7) = "0.00" Or sRegistro(7) = "0" Or sRegistro(7) = "0.0" Then
				nomina.TotalDeducciones = CDec(0)
				nomina.TotalDeduccionesSpecified = False
			Else
				nomina.TotalDeducciones = CVTextoCfdi(sRegistro(7))
				nomina.TotalDeduccionesSpecified = True
			End If
			nomina.TotalOtrosPagos = CVTextoCfdi(sRegistro(8))
			' Other payments total is always marked as present, even when its value is zero.
			nomina.TotalOtrosPagosSpecified = True

			'---- Emisor
			sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_Emisor", "")
			sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
			sError = "Error al cargar los datos del complemento Nomina - Emisor"
			pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("Cargando datos del complemento Nomina 1.2 - Nómina: {0} - Emisor", iNum), False)
			Dim nominaEmisor As New NominaEmisor
			' The issuer node is attached only when at least one of Curp, RegistroPatronal,
			' RfcPatronOrigen or the EntidadSNCF data has a value. Both "" and "-" count as
			' absent.
			Dim nominaEmisorValido As Boolean = False
			If sRegistro(0) <> "" And sRegistro(0) <> "-" Then
				nominaEmisor.Curp = sRegistro(0)
				nominaEmisorValido = True
			Else
				nominaEmisor.Curp = Nothing
			End If
			If sRegistro(1) <> "" And sRegistro(1) <> "-" Then
				nominaEmisor.RegistroPatronal = sRegistro(1)
				nominaEmisorValido = True
			Else
				nominaEmisor.RegistroPatronal = Nothing
			End If
			If sRegistro(2) <> "" And sRegistro(2) <> "-" Then
				nominaEmisor.RfcPatronOrigen = sRegistro(2)
				nominaEmisorValido = True
			Else
				nominaEmisor.RfcPatronOrigen = Nothing
			End If
			Dim nominaEntidadSNCFValido As Boolean = False
			Dim nominaEmisorEntidadSNCF As New NominaEmisorEntidadSNCF
			sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_EntidadSNCF", "")
			sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
			sError = "Error al cargar los datos del complemento Nomina - EntidadSNCF"
			If sRegistro(0) <> "" And sRegistro(0) <> "-" Then
				nominaEmisorEntidadSNCF.OrigenRecurso = sRegistro(0)
				nominaEntidadSNCFValido = True
			Else
				nominaEmisorEntidadSNCF.OrigenRecurso = Nothing
			End If
			If sRegistro(1) <> "" And sRegistro(1) <> "-" Then
				' A non-numeric amount here makes CDec throw; only "" and "-" are mapped to zero.
				nominaEmisorEntidadSNCF.MontoRecursoPropio = CDec(sRegistro(1))
				nominaEntidadSNCFValido = True
			Else
				nominaEmisorEntidadSNCF.MontoRecursoPropio = CDec(0)
			End If
			' Having any EntidadSNCF value is enough to make the issuer node valid, even when its
			' own three fields are absent.
			If nominaEntidadSNCFValido = True Then
				nominaEmisorValido = True
				nominaEmisor.EntidadSNCF = nominaEmisorEntidadSNCF
			End If
			If nominaEmisorValido = True Then nomina.Emisor = nominaEmisor

			'---- Receptor
			pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("Cargando datos del complemento Nomina 1.2 - Nómina: {0} - Receptor", iNum), False)
			sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_Receptor", "")
			sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
			sError = "Error al cargar los datos del complemento Nomina - Receptor"
			Dim nominaReceptor As New NominaReceptor
			' Unlike the issuer, the receptor node is always attached, with all eighteen fields
			' passed through CVTextoCfdi.
			nominaReceptor.Curp = CVTextoCfdi(sRegistro(0))
			nominaReceptor.NumSeguridadSocial = CVTextoCfdi(sRegistro(1))
			nominaReceptor.FechaInicioRelLaboral = CVTextoCfdi(sRegistro(2))
			nominaReceptor.Antigüedad = CVTextoCfdi(sRegistro(3))
			nominaReceptor.TipoContrato = CVTextoCfdi(sRegistro(4))
			nominaReceptor.Sindicalizado = CVTextoCfdi(sRegistro(5))
			nominaReceptor.TipoJornada = CVTextoCfdi(sRegistro(6))
			nominaReceptor.TipoRegimen = CVTextoCfdi(sRegistro(7))
			nominaReceptor.NumEmpleado = CVTextoCfdi(sRegistro(8))
			nominaReceptor.Departamento = CVTextoCfdi(sRegistro(9))
			nominaReceptor.Puesto = CVTextoCfdi(sRegistro(10))
			nominaReceptor.RiesgoPuesto = CVTextoCfdi(sRegistro(11))
			nominaReceptor.PeriodicidadPago = CVTextoCfdi(sRegistro(12))
			nominaReceptor.Banco = CVTextoCfdi(sRegistro(13))
			nominaReceptor.CuentaBancaria = CVTextoCfdi(sRegistro(14))
			nominaReceptor.SalarioBaseCotApor = CVTextoCfdi(sRegistro(15))
			nominaReceptor.SalarioDiarioIntegrado = CVTextoCfdi(sRegistro(16))
			nominaReceptor.ClaveEntFed = CVTextoCfdi(sRegistro(17))

			pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("Cargando datos del complemento Nomina 1.2 - Nómina: {0} - SubContratación", iNum), False)
			sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_SubContratacion", "")
			sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
			sError = "Error al cargar los datos del complemento Nomina - SubContratacion"
			Dim nominaSubContValido As Boolean = False
			Dim nominaSubContValidoAux As Boolean = False
			' SubContratacion is a flat list of (RfcLabora, PorcentajeTiempo) pairs. For example,
			' "X||50||-||-" yields a single entry (X, 50), because the second pair is fully absent
			' and is dropped. An odd field count throws on the last pair.
			If sValores <> "" Then
				Dim nominaSubCont As New List(Of NominaReceptorSubContratacion)
				For i As Integer = 0 To sRegistro.Length - 1 Step 2
					Dim nominaRecSub As New NominaReceptorSubContratacion
					' The per-pair flag decides whether this pair is kept. The outer flag records
					' whether any pair at all was kept, which is what attaches the array.
					nominaSubContValidoAux = False
					If sRegistro(i + 0) <> "" And sRegistro(i + 0) <> "-" Then
						nominaRecSub.RfcLabora = sRegistro(i + 0)
						nominaSubContValido = True
						nominaSubContValidoAux = True
					Else
						nominaRecSub.RfcLabora = Nothing
					End If

					If sRegistro(i + 1) <> "" And sRegistro(i + 1) <> "-" Then
						nominaRecSub.PorcentajeTiempo = CDec(sRegistro(i + 1))
						nominaSubContValido = True
						nominaSubContValidoAux = True
					Else
						nominaRecSub.PorcentajeTiempo = CDec(0)
					End If
					If nominaSubContValidoAux = True Then
						nominaSubCont.Add(nominaRecSub)
					End If
				Next
				If nominaSubContValido = True Then
					nominaReceptor.SubContratacion = nominaSubCont.ToArray
				End If
			End If

			nomina.Receptor = nominaReceptor

			'-------------------------------------------------------------------
			pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("Cargando datos del complemento Nomina 1.2 - Nómina: {0} - Percepciones", iNum), False)
			sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_Percepciones", "")
			sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
			sError = "Error al cargar los datos del complemento Nomina - Percepciones"
			' Layout: five totals, a field at index 5 that is never read, then groups of five per
			' earning line starting at index 6. The test compares against the literal text "0.00",
			' so a blank or "0" total counts as non-zero. "0.00||0.00||0.00||0.00||0.00||" splits
			' into six fields with all totals "0.00", so earnings are skipped.
			If sRegistro.Length > 6 OrElse
				sRegistro(0) <> "0.00" OrElse
				sRegistro(1) <> "0.00" OrElse
				sRegistro(2) <> "0.00" OrElse
				sRegistro(3) <> "0.00" OrElse
				sRegistro(4) <> "0.00" Then
				Dim nominaPercepciones As New NominaPercepciones
				If sRegistro(0) <> "" And sRegistro(0) <> "-" And sRegistro(0) <> "0.00" Then nominaPercepciones.TotalSueldos = CDec(sRegistro(0)) Else nominaPercepciones.TotalSueldos = CDec(0)
				If sRegistro(1) <> "" And sRegistro(1) <> "-" And sRegistro(1) <> "0.00" Then nominaPercepciones.TotalSeparacionIndemnizacion = CDec(sRegistro(1)) Else nominaPercepciones.TotalSeparacionIndemnizacion = CDec(0)
				If sRegistro(2) <> "" And sRegistro(2) <> "-" And sRegistro(2) <> "0.00" Then nominaPercepciones.TotalJubilacionPensionRetiro = CDec(sRegistro(2)) Else nominaPercepciones.TotalJubilacionPensionRetiro = CDec(0)
				If sRegistro(3) <> "" And sRegistro(3) <> "-" And sRegistro(3) <> "0.00" Then nominaPercepciones.TotalGravado = CDec(sRegistro(3)) Else nominaPercepciones.TotalGravado = CDec("0.00")
				If sRegistro(4) <> "" And sRegistro(4) <> "-" And sRegistro(4) <> "0.00" Then nominaPercepciones.TotalExento = CDec(sRegistro(4)) Else nominaPercepciones.TotalExento = CDec("0.00")

				' One-based count of earning lines, used to build per-line keys. The third line,
				' for instance, reads NM1_HorasExtra_03.
				Dim lTotalPercepciones As Integer = 0
				Dim nominaPercepcion As New List(Of NominaPercepcionesPercepcion)
				For i As Integer = 6 To sRegistro.Length - 1 Step 5
					lTotalPercepciones += 1
					Dim percepcion As New NominaPercepcionesPercepcion
					percepcion.TipoPercepcion = sRegistro(i + 0)
					percepcion.Clave = sRegistro(i + 1)
					percepcion.Concepto = sRegistro(i + 2)
					percepcion.ImporteGravado = CDec(sRegistro(i + 3))
					percepcion.ImporteExento = CDec(sRegistro(i + 4))
					' Type "019" reads its overtime detail as groups of four: days, hour type,
					' hours and amount paid. A missing key leaves HorasExtra unset.
					If sRegistro(i) = "019" Then ' Horas Extras
						sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, String.Concat("NM", CStr(iNum), "_HorasExtra_", Format(lTotalPercepciones, "00")), "")
						If sValores <> "" Then
							Dim sHoras() As String = Split(sValores, "||", -1, CompareMethod.Text)
							Dim horas As New List(Of NominaPercepcionesPercepcionHorasExtra)
							For j As Integer = 0 To sHoras.Length - 1 Step 4
								Dim hora As New NominaPercepcionesPercepcionHorasExtra
								hora.Dias = CInt(sHoras(j + 0))
								hora.TipoHoras = sHoras(j + 1)
								hora.HorasExtra = CInt(sHoras(j + 2))
								hora.ImportePagado = CDec(sHoras(j + 3))
								horas.Add(hora)
							Next
							percepcion.HorasExtra = horas.ToArray()
						End If
					ElseIf sRegistro(i) = "045" Then ' Acciones o Títulos
						sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, String.Concat("NM", CStr(iNum), "_AccionesOTitulos_", Format(lTotalPercepciones, "00")), "")
						If sValores <> "" Then
							Dim sAccionesOTitulos() As String = Split(sValores, "||", -1, CompareMethod.Text)
							Dim accionesOTitulos As New NominaPercepcionesPercepcionAccionesOTitulos
							accionesOTitulos.ValorMercado = CDec(sAccionesOTitulos(0))
							accionesOTitulos.PrecioAlOtorgarse = CDec(sAccionesOTitulos(1))
							percepcion.AccionesOTitulos = accionesOTitulos
						End If
					End If
					nominaPercepcion.Add(percepcion)
				Next
				nominaPercepciones.Percepcion = nominaPercepcion.ToArray

				' Retirement detail is attached only when its key exists and one of its first five
				' fields differs from "0.00". Fields 3 and 4 are converted directly, so they must
				' be numeric.
				sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_JubilacionPensionRetiro", "")
				If sValores <> "" Then
					sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
					sError = "Error al cargar los datos del complemento Nomina - JubilacionPensionRetiro"
					If sRegistro(0) <> "0.00" OrElse
					   sRegistro(1) <> "0.00" OrElse
					   sRegistro(2) <> "0.00" OrElse
					   sRegistro(3) <> "0.00" OrElse
					   sRegistro(4) <> "0.00" Then
						Dim nominaPercepcionesJubilacionPensionRetiro As New NominaPercepcionesJubilacionPensionRetiro
						If sRegistro(0) <> "" And sRegistro(0) <> "-" And sRegistro(0) <> "0.00" Then nominaPercepcionesJubilacionPensionRetiro.TotalUnaExhibicion = CDec(sRegistro(0)) Else nominaPercepcionesJubilacionPensionRetiro.TotalUnaExhibicion = CDec(0)
						If sRegistro(1) <> "" And sRegistro(1) <> "-" And sRegistro(1) <> "0.00" Then nominaPercepcionesJubilacionPensionRetiro.TotalParcialidad = CDec(sRegistro(1)) Else nominaPercepcionesJubilacionPensionRetiro.TotalParcialidad = CDec(0)
						If sRegistro(2) <> "" And sRegistro(2) <> "-" And sRegistro(2) <> "0.00" Then nominaPercepcionesJubilacionPensionRetiro.MontoDiario = CDec(sRegistro(2)) Else nominaPercepcionesJubilacionPensionRetiro.MontoDiario = CDec(0)
						nominaPercepcionesJubilacionPensionRetiro.IngresoAcumulable = CDec(sRegistro(3))
						nominaPercepcionesJubilacionPensionRetiro.IngresoNoAcumulable = CDec(sRegistro(4))
						nominaPercepciones.JubilacionPensionRetiro = nominaPercepcionesJubilacionPensionRetiro
					End If
				End If
				sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_SeparacionIndemnizacion", "")
				If sValores <> "" Then
					sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
					sError = "Error al cargar los datos del complemento Nomina - SeparacionIndemnizacion"
					' Severance detail is attached whenever TotalPagado is not the text "0.00",
					' and all five fields are then converted as given.
					If sRegistro(0) <> "0.00" Then
						Dim nominaPercepcionesSeparacionIndemnizacion As New NominaPercepcionesSeparacionIndemnizacion
						nominaPercepcionesSeparacionIndemnizacion.TotalPagado = CDec(sRegistro(0))
						nominaPercepcionesSeparacionIndemnizacion.NumAñosServicio = CInt(sRegistro(1))
						nominaPercepcionesSeparacionIndemnizacion.UltimoSueldoMensOrd = CDec(sRegistro(2))
						nominaPercepcionesSeparacionIndemnizacion.IngresoAcumulable = CDec(sRegistro(3))
						nominaPercepcionesSeparacionIndemnizacion.IngresoNoAcumulable = CDec(sRegistro(4))
						nominaPercepciones.SeparacionIndemnizacion = nominaPercepcionesSeparacionIndemnizacion
					End If
				End If

				nomina.Percepciones = nominaPercepciones
			End If
			'----------------------------------------------------------
			pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("Cargando datos del complemento Nomina 1.2 - Nómina: {0} - Deducciones", iNum), False)
			sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_Deducciones", "")
			' A record that starts with the separator has an empty first total. Prefixing "0"
			' turns "||12.50||…" into "0||12.50||…", so CDec reads zero. Because "0" is not
			' "0.00", the deductions block is then entered.
			If sValores.Substring(0, 2) = "||" Then sValores = String.Concat("0", sValores)
			sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
			sError = "Error al cargar los datos del complemento Nomina - Deducciones"
			' Layout: other deductions total, taxes withheld total, a field at index 2 that is
			' never read, then groups of four per deduction line starting at index 3.
			If sRegistro(0) <> "0.00" OrElse
				sRegistro(1) <> "0.00" Then
				Dim nominaDeducciones As New NominaDeducciones
				nominaDeducciones.TotalOtrasDeducciones = CDec(sRegistro(0))
				nominaDeducciones.TotalImpuestosRetenidos = CDec(sRegistro(1))
				Dim nominaDeduccion As New List(Of NominaDeduccionesDeduccion)
				For i As Integer = 3 To sRegistro.Length - 1 Step 4
					Dim deduccion As New NominaDeduccionesDeduccion
					deduccion.TipoDeduccion = sRegistro(i + 0)
					deduccion.Clave = sRegistro(i + 1)
					deduccion.Concepto = sRegistro(i + 2)
					deduccion.Importe = CDec(sRegistro(i + 3))
					nominaDeduccion.Add(deduccion)
				Next
				nominaDeducciones.Deduccion = nominaDeduccion.ToArray

				nomina.Deducciones = nominaDeducciones
			End If

			'----------------------------------------------------------
			pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("Cargando datos del complemento Nomina 1.2 - Nómina: {0} - Otros Pagos", iNum), False)
			sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_OtrosPagos", "")
			If sValores <> "" Then
				sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
				sError = "Error al cargar los datos del complemento Nomina - OtrosPagos"
				Dim nominaOtrosPagos As New List(Of NominaOtroPago)
				' Each other payment has four fields. A field count that is not a multiple of four
				' throws on the last group.
				For i As Integer = 0 To sRegistro.Length - 1 Step 4
					Dim nominaPago As New NominaOtroPago
					nominaPago.TipoOtroPago = sRegistro(i + 0)
					nominaPago.Clave = sRegistro(i + 1)
					nominaPago.Concepto = sRegistro(i + 2)
					nominaPago.Importe = CDec(sRegistro(i + 3))
					' Type "002" reads the employment subsidy from a single key per run, not per
					' line. That value is one decimal with no splitting, and every "002" line in
					' the run gets the same value.
					If sRegistro(i) = "002" Then
						sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, String.Concat("NM", iNum, "_SubsidioAlEmpleo"), "")
						If sValores <> "" Then
							Dim subsidioAlEmp As New NominaOtroPagoSubsidioAlEmpleo
							subsidioAlEmp.SubsidioCausado = CDec(sValores)
							nominaPago.SubsidioAlEmpleo = subsidioAlEmp
						End If
					ElseIf sRegistro(i) = "004" Then
						sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_CompensacionSaldosAFavor", "")
						If sValores <> "" Then
							Dim sCompensacion() As String = Split(sValores, "||", -1, CompareMethod.Text)
							Dim compensacion As New NominaOtroPagoCompensacionSaldosAFavor
							compensacion.SaldoAFavor = CDec(sCompensacion(0))
							compensacion.Año = CShort(sCompensacion(1))
							compensacion.RemanenteSalFav = CDec(sCompensacion(2))
							nominaPago.CompensacionSaldosAFavor = compensacion
						End If
					End If
					nominaOtrosPagos.Add(nominaPago)
				Next
				nomina.OtrosPagos = nominaOtrosPagos.ToArray
			End If

			'----------------------------------------------------------
			pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("Cargando datos del complemento Nomina 1.2 - Nómina: {0} - Incapacidades", iNum), False)
			sValores = pfwIni_LeerGrupo(sArchivoIni, sSeccion, "NM" & iNum & "_Incapacidades", "")
			If sValores <> "" Then
				Dim nominaIncapacidades As New List(Of NominaIncapacidad)

				sRegistro = Split(sValores, "||", -1, CompareMethod.Text)
				sError = "Error al cargar los datos del complemento Nomina - Incapacidades"
				' Disability records come in groups of three: days, type and amount.
				For i As Integer = 0 To sRegistro.Length - 1 Step 3
					Dim nominaIncapacidad As New NominaIncapacidad
					nominaIncapacidad.DiasIncapacidad = CInt(sRegistro(i + 0))
					nominaIncapacidad.TipoIncapacidad = CStr(sRegistro(i + 1))
					nominaIncapacidad.ImporteMonetario = CDec(sRegistro(i + 2))
					nominaIncapacidades.Add(nominaIncapacidad)
				Next
				nomina.Incapacidades = nominaIncapacidades.ToArray()
			End If

			pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("Cargando datos del complemento Nomina 1.2 - Nómina: {0} - xml element", iNum), False)

			' Both complement sets get the payroll flag on every run. Since Or is idempotent,
			' running several times leaves the same flag set.
			complementosCFDI33 = complementosCFDI33 Or ACE_CFDI33.ACE_CFDIv33.Complementos.Complemento_Nomina
			complementosCFDI40 = complementosCFDI40 Or ACE_CFDI40.ACE_CFDIv40.Complementos.Complemento_Nomina
			' The element is built with the 3.3 helper regardless of which flag set the caller
			' uses, and one element per run is appended in run order.
			Dim oElement = ACE_CFDI33.ACE_CFDIv33.CFDI_CreaComplemento(ACE_CFDI33.ACE_CFDIv33.CFDI_Complementos.Nomina, nomina, schemaActual)
			complementoXML.Add(oElement)
			' The run's schema is merged into the accumulated schemaCFDI on every run.
			schemaCFDI = CVTextoSchema(schemaCFDI, schemaActual)
			sRegistro = Nothing
		Next


		Return False
	End Function

End Module
End Namespace
