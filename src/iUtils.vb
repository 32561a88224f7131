' Declares an IUnknown-only COM contract for certificate queries on an untyped Object, QR creation
' to a path, and producing a sello string with a chosen opEncriptacion.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iUtils
	Function CertificadoEnBase64(ByVal certificado As Object) As String

	Function NoSerieDeCertificado(ByVal certificado As Object) As String

	Function ExpiracionDeCertificado(ByVal certificado As Object) As String

	Function CrearQR(ByVal Cadena As String, ByVal RutaDestino As String) As Boolean

	Function CrearSello(ByVal Cadena As String, ByVal LlavePrivadaKey As String, ByVal PasswordLlavePrivadaKey As String, ByVal TipoEncriptado As Utils.opEncriptacion) As String

End Interface
