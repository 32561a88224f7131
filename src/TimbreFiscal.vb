' Sends CFDI XML files for stamping, cancels a stamped folio, and queries account folio counts and
' status, passing the remote work to globales helpers and ServCFDI. TimbrePrueba and
' TimbreProduccion read an XML file as bytes and send it. They write the response to the
' destination, delete the source when it is a different file, then parse the written file into
' private fields that the read-only properties expose. CancelarCFDI runs an external crypto.exe
' from the Windows folder three times to turn a .cer certificate and an encrypted .key into a
' password-protected package in %TEMP%, then sends it with the folio and writes the returned
' acknowledgement to an XML path. Validation failures raise ArgumentException with a numbered
' message, and the Try blocks rewrap any exception as an ArgumentException with the same message.
Imports evvizo.xml.com.tcCFDI
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Instances hold state: each successful TimbrePrueba or TimbreProduccion call overwrites the stamp
''' fields, so the properties describe the last such call on this instance.
''' </summary>
Public Class TimbreFiscal
    Implements evvizo.xml.com.iTimbreFiscal
    ''' <summary>
    ''' Stamp values copied from the destination XML after a successful stamping call; CancelarCFDI
    ''' and the query methods never change them.
    ''' </summary>
    Private vUUID As String
    Private vselloSAT As String
    Private vselloCFD As String
    Private vFechaTimbrado As String
    Private vnoCertificadoSAT As String
    ''' <summary>
    ''' Built from the copied fields as ||1.0|UUID|FechaTimbrado|selloCFD|noCertificadoSAT|| and
    ''' exposed through CadenaOriginalSAT.
    ''' </summary>
    Private vCadenaOriginal As String

    ''' <summary>
    ''' Checks run in a fixed order: RFC, folio, certificate extension and existence, key extension
    ''' and existence, then acknowledgement extension. The first one that fails raises its error
    ''' before any file or process is touched. Returns True only after the acknowledgement has been
    ''' written; every other outcome throws.
    ''' </summary>
    Public Function CancelarCFDI(ByVal Certificado As String, ByVal LlavePrivada As String, ByVal PasswordLlavePrivada As String, ByVal CuentaNIP As String, ByVal PasswordNIP As String, ByVal RfcEmisor As String, ByVal FolioFiscal As String, ByVal AcuseReciboXML As String) As Boolean Implements iTimbreFiscal.CancelarCFDI
        ' The upper-case RFC, after FiltroCadena with mode 0, must be 12 or 13 characters long; a
        ' Nothing RFC throws NullReferenceException from ToUpper, outside any Try.
        If globales.FiltroCadena(RfcEmisor.ToUpper, 0).Length = 12 Or globales.FiltroCadena(RfcEmisor.ToUpper, 0).Length = 13 Then
            ' The folio only has to keep at least one character after FiltroCadena with mode 1; no
            ' other format check is made here.
            If globales.FiltroCadena(FolioFiscal, 1).Length >= 1 Then
                ' The extension is the text after the last dot of the trimmed path, compared in
                ' lower case, so cert.CER passes, while a path with no dot compares its whole text
                ' with cer and gets error 9003.
                Dim arrCertificado() As String = Split(Trim(Certificado), ".")
                'Obtiene la extensión del archivo del certificado
                If LCase(arrCertificado(arrCertificado.Length - 1)) = "cer" Then
                    ' Existence is tested on the trimmed path, the same string later passed in
                    ' quotes to the external tool.
                    If System.IO.File.Exists(Trim(Certificado)) Then

                        Dim arrLlavePrivada() As String = Split(Trim(LlavePrivada), ".")
                        'Obtiene la extensión del archivo de la llave privada
                        If LCase(arrLlavePrivada(arrLlavePrivada.Length - 1)) = "key" Then
                            If System.IO.File.Exists(Trim(LlavePrivada)) Then
                                ' Only the lower-case ending xml is tested here, not a dot-split
                                ' extension as for the certificate and key.
                                If Trim(LCase(AcuseReciboXML)).EndsWith("xml") Then
                                    'Crea la ruta de la variable de entorno %TEMP% para llave.pem
                                    Dim rutallave As String = Environment.GetEnvironmentVariable("TEMP") & "\llave.pem"
                                    'Crea la ruta de la variable de entorno %TEMP% para certificado.pem
                                    Dim rutacert As String = Environment.GetEnvironmentVariable("TEMP") & "\certificado.pem"
                                    'Crea la ruta de la variable de entorno %TEMP% para casado.pfx
                                    Dim rutacasado As String = Environment.GetEnvironmentVariable("TEMP") & "\casado.pfx"
                                    ' Everything from the first external run to the web-service
                                    ' call sits in this Try, so its Finally deletes the three
                                    ' temporary files on success, on each thrown error and after
                                    ' Return True.
                                    Try
                                        'Obtiene la ruta de la variable de entorno %WINDIR% donde se encuentra CRYPTO.EXE
                                        Dim crypto As New Process()
                                        ' The same executable under %WINDIR% is run three times in
                                        ' sequence, and each run is awaited so that its output
                                        ' file exists before the next step reads it.
                                        crypto.StartInfo.FileName = Trim(Environment.GetEnvironmentVariable("WINDIR") & "\crypto.exe")

                                        'Creación del argumento para llave.pem
                                        crypto.StartInfo.Arguments = "pkcs8 -inform DER -in """ & Trim(LlavePrivada) & """ -passin pass:" & ArgumentoEntreComillas(PasswordLlavePrivada) & " -out """ & rutallave & """"
                                        crypto.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                                        ' A llave.pem left by an earlier call must not pass for
                                        ' this one.
                                        File.Delete(rutallave)
                                        'Llamado de la función CRYPTO.EXE
                                        crypto.Start()
                                        ' The exit code is never read; each run is judged only by
                                        ' the file it should have written.
                                        crypto.WaitForExit()
                                        crypto.Dispose()

                                        ' FileInfo.Length throws FileNotFoundException when the
                                        ' tool wrote no llave.pem, and the outer Catch turns that
                                        ' into an ArgumentException with the framework message
                                        ' instead of error 9009.
                                        Dim llave As New System.IO.FileInfo(rutallave)
                                        ' A decrypted key file longer than 700 bytes is taken as
                                        ' proof that the password was right; at 700 bytes or less
                                        ' the key is deleted and error 9009 is raised.
                                        If llave.Length > 700 Then

                                            ' Second run: the DER certificate becomes PEM at
                                            ' rutacert. Its result is not checked on its own and
                                            ' only shows through the package step that reads it.
                                            Dim crypto1 As New Process()
                                            crypto1.StartInfo.FileName = Trim(Environment.GetEnvironmentVariable("WINDIR") & "\crypto.exe")

                                            'Creación del argumento para certificado.pem
                                            crypto1.StartInfo.Arguments = "x509 -inform DER -in """ & Trim(Certificado) & """ -out """ & rutacert & """"
                                            crypto1.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                                            File.Delete(rutacert)
                                            'Llamado de la función CRYPTO.EXE
                                            crypto1.Start()
                                            crypto1.WaitForExit()
                                            crypto1.Dispose()

                                            ' Third run: joins rutallave and rutacert into
                                            ' rutacasado, protected with the private-key password,
                                            ' which the service later receives alongside the
                                            ' package bytes.
                                            Dim crypto2 As New Process()
                                            crypto2.StartInfo.FileName = Trim(Environment.GetEnvironmentVariable("WINDIR") & "\crypto.exe")

                                            'Creación del argumento para casado.pfx
                                            crypto2.StartInfo.Arguments = "pkcs12 -export -out """ & rutacasado & """ -inkey """ & rutallave & """ -in """ & rutacert & """ -passout pass:" & ArgumentoEntreComillas(PasswordLlavePrivada) & ""
                                            crypto2.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                                            File.Delete(rutacasado)
                                            'Llamado de la función CRYPTO.EXE
                                            crypto2.Start()
                                            crypto2.WaitForExit()
                                            crypto2.Dispose()

                                            ' The existence of casado.pfx, deleted before this
                                            ' run, is the only check that the packing step worked.
                                            If My.Computer.FileSystem.FileExists(rutacasado) Then
                                                If Trim(LCase(AcuseReciboXML)).EndsWith("xml") Then
                                                    Try
                                                        ' The service takes an array of folios; this call
                                                        ' always sends exactly one.
                                                        Dim uuid(0) As String
                                                        uuid(0) = FolioFiscal
                                                        ' CancelacionesViejo receives the NIP account and
                                                        ' password, the RFC, the folio array, the package
                                                        ' read as bytes and the key password, and
                                                        ' CrearArchivo writes its result to AcuseReciboXML.
                                                        Dim cfdi As New ServCFDI
                                                        'Llamado al WebService
                                                        globales.CrearArchivo(cfdi.CancelacionesViejo(CuentaNIP, PasswordNIP, RfcEmisor, uuid, globales.ArchivoBytes(rutacasado), PasswordLlavePrivada), AcuseReciboXML)
                                                        ' Return True leaves through the Finally, which
                                                        ' removes the temporary files before the caller gets
                                                        ' the result.
                                                        Return True
                                                    Catch ex As Exception
                                                        ' Only the message is kept, and the outer Catch
                                                        ' wraps it once more with the same message, so the
                                                        ' caller sees an ArgumentException without the
                                                        ' original type or stack.
                                                        Throw New ArgumentException(ex.Message)
                                                    End Try
                                                Else
                                                    Throw New ArgumentException("Error 9011: El acuse de recibo debe ser una extensión *.xml")
                                                End If
                                            Else
                                                Throw New ArgumentException("Error 9011: El archivo empaquetado no se ha generado por falta de permisos en su equipo")
                                            End If
                                        Else
                                            ' Deleted here and again in Finally; File.Delete on a
                                            ' missing file raises no error, so the repeat does not
                                            ' throw.
                                            File.Delete(rutallave)
                                            Throw New ArgumentException("Error 9009: La contraseña de la llave privada es incorrecta")
                                        End If
                                    Catch ex As Exception
                                        'Se devuelve el error controlado 
                                        Throw New ArgumentException(ex.Message)
                                    Finally
                                        ' The decrypted key, the certificate and the package are
                                        ' not left in the temporary folder.
                                        File.Delete(rutallave)
                                        File.Delete(rutacert)
                                        File.Delete(rutacasado)
                                    End Try
                                Else
                                    Throw New ArgumentException("Error 9011: El acuse de recibo debe ser una extensión *.xml")
                                End If
                            Else
                                Throw New ArgumentException("Error 9006: La ruta de la llave privada no existe")
                            End If
                        Else
                            Throw New ArgumentException("Error 9005: La llave privada debe contener una extensión *.key")
                        End If
                    Else
                        Throw New ArgumentException("Error 9004: La ruta del certificado digital no existe")
                    End If
                Else
                    Throw New ArgumentException("Error 9003: El certificado digital debe contener una extensión *.cer")
                End If
            Else
                Throw New ArgumentException("Error 9002: El Folio fiscal de la cancelación es incorrecto")
            End If
        Else
            Throw New ArgumentException("Error 9001: El RFC de la cancelación es incorrecto")
        End If
    End Function

    ''' <summary>
    ''' Quotes a value so that a Windows command line passes it as one argument with its text
    ''' unchanged. Backslashes are counted and only written once the next character is known. Before
    ''' a quote they are doubled plus one escape. At the end they are doubled so the closing quote
    ''' stays a delimiter. Elsewhere they stay as they were. Example: a\"b becomes "a\\\"b" and C:\
    ''' becomes "C:\\"; Nothing or an empty value gives a bare pair of quotes.
    ''' </summary>
    Private Shared Function ArgumentoEntreComillas(ByVal valor As String) As String
        'Encierra el valor entre comillas para que se reciba como un solo argumento
        Dim resultado As New System.Text.StringBuilder("""")
        ' Backslashes seen since the last other character and not yet written.
        Dim diagonales As Integer = 0
        For Each caracter As Char In If(valor, "")
            If caracter = "\"c Then
                diagonales += 1
            ElseIf caracter = """"c Then
                ' With two pending backslashes before a quote, five are written: four become two
                ' literal backslashes and the fifth escapes the quote.
                resultado.Append("\"c, diagonales * 2 + 1)
                resultado.Append(caracter)
                diagonales = 0
            Else
                resultado.Append("\"c, diagonales)
                resultado.Append(caracter)
                diagonales = 0
            End If
        Next
        resultado.Append("\"c, diagonales * 2)
        resultado.Append(""""c)
        Return resultado.ToString()
    End Function

    ''' <summary>
    ''' Test stamping: FuncionPruebaCFDI receives the bytes of RutaArchivo with UsuarioDePanel, and
    ''' its answer is written to RutaDestino, which is then parsed into the stamp fields. Both paths
    ''' must end in xml after their last dot, compared in lower case.
    ''' </summary>
    Public Function TimbrePrueba(ByVal RutaArchivo As String, ByVal RutaDestino As String, ByVal UsuarioDePanel As String) As Boolean Implements iTimbreFiscal.TimbrePrueba
        Dim arrRutaArchivo() As String = Split(Trim(RutaArchivo), ".")
        'Obtiene la extensión del archivo (RutaArchivo)
        If LCase(arrRutaArchivo(arrRutaArchivo.Length - 1)) = "xml" Then
            If Trim(RutaArchivo).Length >= 1 Then
                Dim arrRutaDestino() As String = Split(Trim(RutaDestino), ".")
                'Obtiene la extensión del archivo (RutaDestino)
                If LCase(arrRutaDestino(arrRutaDestino.Length - 1)) = "xml" Then
                    ' The source file is read and sent, and the response is written to RutaDestino
                    ' before the source is deleted. If any step fails, the source file stays where
                    ' it was. When RutaDestino is RutaArchivo, the stamped file replaces it.
                    Try
                        'Se convierten las cadenas en bytes, a través de la funcion ArchivoBytes(), y se pasan como argumento en el metodo FuncionPruebaCFDI
                        globales.CrearArchivo(globales.FuncionPruebaCFDI(globales.ArchivoBytes(RutaArchivo), UsuarioDePanel), RutaDestino)

                        'Se valida si exíste el archivo origen (RutaArchivo), en caso de existir se elimina
                        If System.IO.File.Exists(Trim(RutaArchivo)) And Not String.Equals(Path.GetFullPath(Trim(RutaArchivo)), Path.GetFullPath(Trim(RutaDestino)), StringComparison.OrdinalIgnoreCase) Then
                            File.Delete(Trim(RutaArchivo))
                        End If

                        'Sobre estructura se pasa como parametro RutaDestino
                        Dim strStructura As globales.ComponentesCFDI = globales.FuncionLecturaXML(Trim(RutaDestino))

                        ' Assigned only after the destination file has been parsed, so a failure
                        ' in sending, writing or reading leaves the values of the previous
                        ' successful call in place.
                        vUUID = strStructura.UUID
                        vFechaTimbrado = strStructura.FechaTimbrado
                        vselloSAT = strStructura.selloSAT
                        vselloCFD = strStructura.selloCFD
                        vnoCertificadoSAT = strStructura.noCertificadoSAT

                        'Instrucciones para creación de la cadena original
                        Dim cadenaOriginal As String
                        ' Worked example: UUID U, date F, selloCFD S and certificate N give
                        ' ||1.0|U|F|S|N||; an empty field leaves two bars side by side.
                        cadenaOriginal = "||1.0|"
                        cadenaOriginal = cadenaOriginal & vUUID & "|"
                        cadenaOriginal = cadenaOriginal & vFechaTimbrado & "|"
                        cadenaOriginal = cadenaOriginal & strStructura.selloCFD & "|"
                        cadenaOriginal = cadenaOriginal & vnoCertificadoSAT & "||"
                        vCadenaOriginal = cadenaOriginal

                        Return True
                    Catch ex As Exception
                        'Se devuelve el error controlado 
                        Throw New ArgumentException(ex.Message)
                    End Try
                Else
                    Throw New ArgumentException("Error 2503: La ruta destino debe contener una extensión *.xml")
                End If
            Else
                Throw New ArgumentException("Error 2502: El valor del codigo de barras debe contener entre 1 y 4000 caracteres")
            End If
        Else
            Throw New ArgumentException("Error 2501: La ruta del archivo debe contener una extensión *.xml")
        End If
    End Function

    ''' <summary>
    ''' Production stamping takes the same steps as TimbrePrueba, but FuncionTimbreCFDI receives the
    ''' account and its password instead of a panel user. Two credential checks follow the path
    ''' checks.
    ''' </summary>
    Public Function TimbreProduccion(ByVal RutaArchivo As String, ByVal RutaDestino As String, ByVal CuentaNIP As String, ByVal PasswordNIP As String) As Boolean Implements iTimbreFiscal.TimbreProduccion
        Dim arrRutaArchivo() As String = Split(Trim(RutaArchivo), ".")
        'Obtiene la extensión del archivo (RutaArchivo)
        If LCase(arrRutaArchivo(arrRutaArchivo.Length - 1)) = "xml" Then
            If Trim(RutaArchivo).Length >= 1 Then
                Dim arrRutaDestino() As String = Split(Trim(RutaDestino), ".")
                'Obtiene la extensión del archivo (RutaDestino)
                If LCase(arrRutaDestino(arrRutaDestino.Length - 1)) = "xml" Then
                    ' The account must be exactly 10 characters. A Nothing account or password
                    ' throws NullReferenceException here rather than an ArgumentException, because
                    ' the Try only starts below.
                    If CuentaNIP.Length = 10 Then
                        If PasswordNIP.Length >= 1 Then
                            Try
                                'Se convierten las cadenas en bytes, a través de la funcion ArchivoBytes(), y se pasan como argumento en el metodo FuncionTimbreCFDI
                                globales.CrearArchivo(globales.FuncionTimbreCFDI(CuentaNIP, PasswordNIP, globales.ArchivoBytes(RutaArchivo)), RutaDestino)

                                'Se valida si exíste el archivo origen (RutaArchivo), en caso de existir se elimina
                                If System.IO.File.Exists(Trim(RutaArchivo)) And Not String.Equals(Path.GetFullPath(Trim(RutaArchivo)), Path.GetFullPath(Trim(RutaDestino)), StringComparison.OrdinalIgnoreCase) Then
                                    File.Delete(Trim(RutaArchivo))
                                End If

                                'Sobre estructura se pasa como parametro RutaDestino
                                Dim strStructura As globales.ComponentesCFDI = globales.FuncionLecturaXML(Trim(RutaDestino))

                                vUUID = strStructura.UUID
                                vFechaTimbrado = strStructura.FechaTimbrado
                                vselloSAT = strStructura.selloSAT
                                vselloCFD = strStructura.selloCFD
                                vnoCertificadoSAT = strStructura.noCertificadoSAT

                                'Instrucciones para creación de la cadena original
                                Dim cadenaOriginal As String
                                ' Same layout as in TimbrePrueba, built from the fields just
                                ' assigned.
                                cadenaOriginal = "||1.0|"
                                cadenaOriginal = cadenaOriginal & vUUID & "|"
                                cadenaOriginal = cadenaOriginal & vFechaTimbrado & "|"
                                cadenaOriginal = cadenaOriginal & vselloCFD & "|"
                                cadenaOriginal = cadenaOriginal & vnoCertificadoSAT & "||"
                                vCadenaOriginal = cadenaOriginal

                                Return True
                            Catch ex As Exception
                                'Se devuelve el error controlado 
                                Throw New ArgumentException(ex.Message)
                            End Try
                        Else
                            Throw New ArgumentException("Error 2605: La key debe contener como mínimo un caracter")
                        End If
                    Else
                        Throw New ArgumentException("Error 2604: La cuenta nip debe contener diez caracteres")
                    End If
                Else
                    Throw New ArgumentException("Error 2603: La ruta destino debe contener una extensión *.xml")
                End If
            Else
                Throw New ArgumentException("Error 2602: El valor del codigo de barras debe contener entre 1 y 4000 caracteres")
            End If
        Else
            Throw New ArgumentException("Error 2601: La ruta del archivo debe contener una extensión *.xml")
        End If
    End Function

    ''' <summary>
    ''' Returns what CantidadFoliosStandard reports for the account with a second argument of 0;
    ''' service errors reach the caller unwrapped because no Try surrounds the call.
    ''' </summary>
    Public Function CantidadFoliosNip(ByVal CuentaNIP As String) As Integer Implements iTimbreFiscal.CantidadFoliosNip
        If CuentaNIP.Length = 10 Then
            Dim cfdi As New ServCFDI
            Return cfdi.CantidadFoliosStandard(CuentaNIP, 0)
        Else
            Throw New ArgumentException("Error 3041: El nip debe contener diez caracteres")
        End If
    End Function

    ''' <summary>
    ''' Mes and Año are passed through without range checks; only the account length is validated.
    ''' </summary>
    Public Function CantidadFoliosNipPremium(ByVal CuentaNIP As String, ByVal Mes As Integer, ByVal Año As Integer) As Integer Implements iTimbreFiscal.CantidadFoliosNipPremium
        If CuentaNIP.Length = 10 Then
            Dim cfdi As New ServCFDI
            Return cfdi.CantidadFoliosPremium(CuentaNIP, Mes, Año)
        Else
            Throw New ArgumentException("Error 3041: El nip debe contener diez caracteres")
        End If
    End Function

    ''' <summary>
    ''' Shares the 10-character rule with the other query methods but reports it under code 3061
    ''' instead of 3041.
    ''' </summary>
    Public Function EstadoNip(ByVal CuentaNIP As String) As Integer Implements iTimbreFiscal.EstadoNip
        If CuentaNIP.Length = 10 Then
            Dim cfdi As New ServCFDI
            Return cfdi.StatusNip(CuentaNIP)
        Else
            Throw New ArgumentException("Error 3061: El nip debe contener diez caracteres")
        End If
    End Function

    ''' <summary>
    ''' Nothing until a stamping call on this instance has reached the field assignments.
    ''' </summary>
    Public ReadOnly Property UUID() As String Implements iTimbreFiscal.UUID
        Get
            Return vUUID
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on each successful stamping call from that call's values.
    ''' </summary>
    Public ReadOnly Property CadenaOriginalSAT() As String Implements iTimbreFiscal.CadenaOriginalSAT
        Get
            Return vCadenaOriginal
        End Get
    End Property

    Public ReadOnly Property selloSAT() As String Implements iTimbreFiscal.selloSAT
        Get
            Return vselloSAT
        End Get
    End Property

    Public ReadOnly Property selloCFD() As String Implements iTimbreFiscal.selloCFD
        Get
            Return vselloCFD
        End Get
    End Property

    Public ReadOnly Property FechaTimbrado() As String Implements iTimbreFiscal.FechaTimbrado
        Get
            Return vFechaTimbrado
        End Get
    End Property

    Public ReadOnly Property noCertificadoSAT() As String Implements iTimbreFiscal.noCertificadoSAT
        Get
            Return vnoCertificadoSAT
        End Get
    End Property
End Class
