' Declares an IUnknown-only COM contract whose methods take file paths, credentials or an RFC and
' report results as Boolean or Integer, alongside six read-only String properties exposed by the
' same object.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iTimbreFiscal
	Function CancelarCFDI(ByVal Certificado As String, ByVal LlavePrivada As String, ByVal PasswordLlavePrivada As String, ByVal CuentaNIP As String, ByVal PasswordNIP As String, ByVal RfcEmisor As String, ByVal FolioFiscal As String, ByVal AcuseReciboXML As String) As Boolean

	Function TimbrePrueba(ByVal RutaArchivo As String, ByVal RutaDestino As String, ByVal UsuarioDePanel As String) As Boolean

	Function TimbreProduccion(ByVal RutaArchivo As String, ByVal RutaDestino As String, ByVal CuentaNIP As String, ByVal PasswordNIP As String) As Boolean

	Function CantidadFoliosNip(ByVal CuentaNIP As String) As Integer

	''' <summary>
	''' Unlike CantidadFoliosNip this count is narrowed by a month and a year; Año is a valid VB
	''' identifier despite its non-ASCII letter.
	''' </summary>
	Function CantidadFoliosNipPremium(ByVal CuentaNIP As String, ByVal Mes As Integer, ByVal Año As Integer) As Integer

	Function EstadoNip(ByVal CuentaNIP As String) As Integer

	ReadOnly Property UUID() As String

	ReadOnly Property CadenaOriginalSAT() As String

	ReadOnly Property selloSAT() As String

	ReadOnly Property selloCFD() As String

	ReadOnly Property FechaTimbrado() As String

	ReadOnly Property noCertificadoSAT() As String

End Interface
