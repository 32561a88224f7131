' Declares an IUnknown-only COM contract: AgregarFactura takes one invoice's fields per call, and
' CrearReporteMensual takes an issuer RFC and folder path, returning Boolean.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iReporteMensualCFD
	''' <summary>
	''' The optional serie defaults to an empty string, so callers may omit it.
	''' </summary>
	Sub AgregarFactura(ByVal RfcReceptor As String, ByVal Folio As String, ByVal noAprobacion As Integer, ByVal anoAprobacion As Integer, ByVal fecha As DateTime, ByVal total As Double, ByVal IVA As Double, ByVal estado As ReporteMensualCFD.opEstado, ByVal comprobante As ReporteMensualCFD.opTipoComprobante, Optional ByVal serie As String = "")

	Function CrearReporteMensual(ByVal RfcEmisor As String, ByVal RutaCarpetaReporte As String) As Boolean

End Interface
