' Models the Nómina 1.2 element for XmlSerializer. The Nomina root holds Emisor, Receptor,
' Percepciones, Deducciones, OtrosPagos and Incapacidades, written as child elements in that
' declared order and each omitted when Nothing. Most money amounts are Decimal fields, and only
' TotalDeducciones and TotalOtrosPagos have Specified flags, so every other Decimal, Integer and
' Short attribute is written even when zero. Dates, day counts and the receptor's codes are
' Strings passed through unchanged, so they must be formatted before assignment.
Imports System.Xml.Serialization

' Complemento Nómina 1.2 del SAT (nomina12), con los miembros que llena pfrCFDI_Complementos_Nomina12.
Namespace ACE_CFDI.CFDI_Complementos

    <XmlRoot("Nomina", [Namespace]:="http://www.sat.gob.mx/nomina12")>
    Public Class Nomina
        Public Emisor As NominaEmisor
        Public Receptor As NominaReceptor
        Public Percepciones As NominaPercepciones
        Public Deducciones As NominaDeducciones
        ''' <summary>
        ''' OtrosPagos and Incapacidades are wrapped arrays. Percepcion, Deduccion and
        ''' SubContratacion, by contrast, are flattened inside their parents.
        ''' </summary>
        <XmlArrayItem("OtroPago")> Public OtrosPagos As NominaOtroPago()
        <XmlArrayItem("Incapacidad")> Public Incapacidades As NominaIncapacidad()
        <XmlAttribute> Public Version As String
        <XmlAttribute> Public TipoNomina As String
        <XmlAttribute> Public FechaPago As String
        <XmlAttribute> Public FechaInicialPago As String
        <XmlAttribute> Public FechaFinalPago As String
        ''' <summary>
        ''' NumDiasPagados is text, so a value such as 15.000 is written with its digits exactly as
        ''' given.
        ''' </summary>
        <XmlAttribute> Public NumDiasPagados As String
        ''' <summary>
        ''' TotalPercepciones has no flag, so it appears even when Percepciones is Nothing, written
        ''' as 0 if unassigned.
        ''' </summary>
        <XmlAttribute> Public TotalPercepciones As Decimal
        <XmlAttribute> Public TotalDeducciones As Decimal
        <XmlIgnore> Public TotalDeduccionesSpecified As Boolean
        ''' <summary>
        ''' This String is gated by a flag: while TotalOtrosPagosSpecified is False, the attribute
        ''' is left out even if OtrosPagos entries exist.
        ''' </summary>
        <XmlAttribute> Public TotalOtrosPagos As String
        <XmlIgnore> Public TotalOtrosPagosSpecified As Boolean
    End Class

    Public Class NominaEmisor
        Public EntidadSNCF As NominaEmisorEntidadSNCF
        <XmlAttribute> Public Curp As String
        <XmlAttribute> Public RegistroPatronal As String
        <XmlAttribute> Public RfcPatronOrigen As String
    End Class

    Public Class NominaEmisorEntidadSNCF
        <XmlAttribute> Public OrigenRecurso As String
        ''' <summary>
        ''' This value is always written on the EntidadSNCF element, as 0 when unassigned.
        ''' </summary>
        <XmlAttribute> Public MontoRecursoPropio As Decimal
    End Class

    Public Class NominaReceptor
        <XmlElement("SubContratacion")> Public SubContratacion As NominaReceptorSubContratacion()
        <XmlAttribute> Public Curp As String
        <XmlAttribute> Public NumSeguridadSocial As String
        <XmlAttribute> Public FechaInicioRelLaboral As String
        ''' <summary>
        ''' The attribute name is written with the ü exactly as the field is spelled. Antigüedad,
        ''' NumAñosServicio and Año all rely on these non-ASCII field names.
        ''' </summary>
        <XmlAttribute> Public Antigüedad As String
        <XmlAttribute> Public TipoContrato As String
        <XmlAttribute> Public Sindicalizado As String
        <XmlAttribute> Public TipoJornada As String
        <XmlAttribute> Public TipoRegimen As String
        <XmlAttribute> Public NumEmpleado As String
        <XmlAttribute> Public Departamento As String
        <XmlAttribute> Public Puesto As String
        <XmlAttribute> Public RiesgoPuesto As String
        <XmlAttribute> Public PeriodicidadPago As String
        <XmlAttribute> Public Banco As String
        <XmlAttribute> Public CuentaBancaria As String
        <XmlAttribute> Public SalarioBaseCotApor As String
        <XmlAttribute> Public SalarioDiarioIntegrado As String
        <XmlAttribute> Public ClaveEntFed As String
    End Class

    Public Class NominaReceptorSubContratacion
        <XmlAttribute> Public RfcLabora As String
        ''' <summary>
        ''' PorcentajeTiempo is written with its decimal scale, so 100.000D becomes 100.000.
        ''' </summary>
        <XmlAttribute> Public PorcentajeTiempo As Decimal
    End Class

    Public Class NominaPercepciones
        <XmlElement("Percepcion")> Public Percepcion As NominaPercepcionesPercepcion()
        Public JubilacionPensionRetiro As NominaPercepcionesJubilacionPensionRetiro
        Public SeparacionIndemnizacion As NominaPercepcionesSeparacionIndemnizacion
        ''' <summary>
        ''' All five totals are written on every Percepciones element. A payroll without separation
        ''' or retirement income therefore still carries TotalSeparacionIndemnizacion and
        ''' TotalJubilacionPensionRetiro as 0.
        ''' </summary>
        <XmlAttribute> Public TotalSueldos As Decimal
        <XmlAttribute> Public TotalSeparacionIndemnizacion As Decimal
        <XmlAttribute> Public TotalJubilacionPensionRetiro As Decimal
        <XmlAttribute> Public TotalGravado As Decimal
        <XmlAttribute> Public TotalExento As Decimal
    End Class

    Public Class NominaPercepcionesPercepcion
        ''' <summary>
        ''' AccionesOTitulos comes before the HorasExtra elements. It is omitted when Nothing, and
        ''' the HorasExtra elements are omitted when the array is Nothing or empty.
        ''' </summary>
        Public AccionesOTitulos As NominaPercepcionesPercepcionAccionesOTitulos
        <XmlElement("HorasExtra")> Public HorasExtra As NominaPercepcionesPercepcionHorasExtra()
        <XmlAttribute> Public TipoPercepcion As String
        <XmlAttribute> Public Clave As String
        <XmlAttribute> Public Concepto As String
        <XmlAttribute> Public ImporteGravado As Decimal
        <XmlAttribute> Public ImporteExento As Decimal
    End Class

    Public Class NominaPercepcionesPercepcionAccionesOTitulos
        <XmlAttribute> Public ValorMercado As Decimal
        <XmlAttribute> Public PrecioAlOtorgarse As Decimal
    End Class

    Public Class NominaPercepcionesPercepcionHorasExtra
        <XmlAttribute> Public Dias As Integer
        <XmlAttribute> Public TipoHoras As String
        ''' <summary>
        ''' The class and this attribute share the name HorasExtra. The element name comes from the
        ''' Percepcion field, and the attribute name comes from this field.
        ''' </summary>
        <XmlAttribute> Public HorasExtra As Integer
        <XmlAttribute> Public ImportePagado As Decimal
    End Class

    Public Class NominaPercepcionesJubilacionPensionRetiro
        <XmlAttribute> Public TotalUnaExhibicion As Decimal
        <XmlAttribute> Public TotalParcialidad As Decimal
        <XmlAttribute> Public MontoDiario As Decimal
        <XmlAttribute> Public IngresoAcumulable As Decimal
        <XmlAttribute> Public IngresoNoAcumulable As Decimal
    End Class

    Public Class NominaPercepcionesSeparacionIndemnizacion
        <XmlAttribute> Public TotalPagado As Decimal
        <XmlAttribute> Public NumAñosServicio As Integer
        <XmlAttribute> Public UltimoSueldoMensOrd As Decimal
        <XmlAttribute> Public IngresoAcumulable As Decimal
        <XmlAttribute> Public IngresoNoAcumulable As Decimal
    End Class

    Public Class NominaDeducciones
        <XmlElement("Deduccion")> Public Deduccion As NominaDeduccionesDeduccion()
        ''' <summary>
        ''' Both totals are always written on Deducciones, as 0 when unassigned.
        ''' </summary>
        <XmlAttribute> Public TotalOtrasDeducciones As Decimal
        <XmlAttribute> Public TotalImpuestosRetenidos As Decimal
    End Class

    Public Class NominaDeduccionesDeduccion
        <XmlAttribute> Public TipoDeduccion As String
        <XmlAttribute> Public Clave As String
        <XmlAttribute> Public Concepto As String
        <XmlAttribute> Public Importe As Decimal
    End Class

    Public Class NominaOtroPago
        ''' <summary>
        ''' SubsidioAlEmpleo comes before CompensacionSaldosAFavor, and each child is written only
        ''' when assigned.
        ''' </summary>
        Public SubsidioAlEmpleo As NominaOtroPagoSubsidioAlEmpleo
        Public CompensacionSaldosAFavor As NominaOtroPagoCompensacionSaldosAFavor
        <XmlAttribute> Public TipoOtroPago As String
        <XmlAttribute> Public Clave As String
        <XmlAttribute> Public Concepto As String
        <XmlAttribute> Public Importe As Decimal
    End Class

    Public Class NominaOtroPagoSubsidioAlEmpleo
        <XmlAttribute> Public SubsidioCausado As Decimal
    End Class

    Public Class NominaOtroPagoCompensacionSaldosAFavor
        <XmlAttribute> Public SaldoAFavor As Decimal
        ''' <summary>
        ''' Año is a Short, written as plain digits and always present on this element.
        ''' </summary>
        <XmlAttribute> Public Año As Short
        <XmlAttribute> Public RemanenteSalFav As Decimal
    End Class

    Public Class NominaIncapacidad
        ''' <summary>
        ''' DiasIncapacidad is an Integer and ImporteMonetario is a Decimal, and both are always
        ''' written. TipoIncapacidad is omitted only when Nothing.
        ''' </summary>
        <XmlAttribute> Public DiasIncapacidad As Integer
        <XmlAttribute> Public TipoIncapacidad As String
        <XmlAttribute> Public ImporteMonetario As Decimal
    End Class

End Namespace
