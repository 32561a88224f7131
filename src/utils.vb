Public Class Utils
    Implements evvizo.xml.com.iUtils

    ''' <summary>
    ''' The numeric value of this choice is passed to FuncSello to pick the digest.
    ''' </summary>
    Public Enum opEncriptacion
        SHA1 = 0
        MD5 = 1
    End Enum

    ''' <summary>
    ''' The parameter has no declared type, so it arrives as Object and is converted to String by
    ''' Split and File.Exists. The path is not trimmed here, so trailing spaces make the extension
    ''' check fail.
    ''' </summary>
    Public Function CertificadoEnBase64(ByVal certificado) As String Implements iUtils.CertificadoEnBase64
        'Crea un arreglo separando los componentes del certificado
        Dim arrCertificado() As String = Split(certificado, ".")
        'Obtiene la extensión del archivo del certificado
        If LCase(arrCertificado(arrCertificado.Length - 1)) = "cer" Then
            'Valida que exista el certificado en la ruta agregada
            If System.IO.File.Exists(certificado) Then
                Return globales.CertBase64(certificado)
            Else
                Throw New ArgumentException("Error 3002: La ruta del certificado no existe")
            End If
        Else
            Throw New ArgumentException("Error 3001: El archivo debe contener una extensión *.cer para la lectura del certificado digital")
        End If
    End Function

    ''' <summary>
    ''' Same extension and existence checks as CertificadoEnBase64, with the same error codes 3001
    ''' and 3002.
    ''' </summary>
    Public Function NoSerieDeCertificado(ByVal certificado) As String Implements iUtils.NoSerieDeCertificado
        'Crea un arreglo separando los componentes del certificado
        Dim arrCertificado() As String = Split(certificado, ".")
        'Obtiene la extensión del archivo del certificado
        If LCase(arrCertificado(arrCertificado.Length - 1)) = "cer" Then
            'Valida que exista el certificado en la ruta agregada
            If System.IO.File.Exists(certificado) Then
                'Llamado a la función "SerieCert" que devuelve la serie
                Return globales.SerieCert(certificado)
            Else
                Throw New ArgumentException("Error 3002: La ruta del certificado no existe")
            End If
        Else
            Throw New ArgumentException("Error 3001: El archivo debe contener una extensión *.cer para la lectura del certificado digital")
        End If
    End Function

    ''' <summary>
    ''' Same checks again. The expiration is returned as the string given by FechExpCert.
    ''' </summary>
    Public Function ExpiracionDeCertificado(ByVal certificado) As String Implements iUtils.ExpiracionDeCertificado
        'Crea un arreglo separando los componentes del certificado
        Dim arrCertificado() As String = Split(certificado, ".")
        'Obtiene la extensión del archivo del certificado
        If LCase(arrCertificado(arrCertificado.Length - 1)) = "cer" Then
            'Valida que exista el certificado en la ruta agregada
            If System.IO.File.Exists(certificado) Then
                'Llamado a la función "FechExpCert" que devuelve la fecha de expiración del certificado
                Return globales.FechExpCert(certificado)
            Else
                Throw New ArgumentException("Error 3002: La ruta del certificado no existe")
            End If
        Else
            Throw New ArgumentException("Error 3001: El archivo debe contener una extensión *.cer para la lectura del certificado digital")
        End If
    End Function

    Public Function CrearQR(ByVal Cadena As String, ByVal RutaDestino As String) As Boolean Implements iUtils.CrearQR
        ' The trimmed text must have 1 to 4000 characters. Trim turns Nothing into an empty
        ' string, so Nothing gives error 3021.
        If Trim(Cadena).Length >= 1 And Trim(Cadena).Length <= 4000 Then
            Dim arrRutaDestino() As String = Split(Trim(RutaDestino), ".")
            'Obtiene la extensión del archivo (RutaDestino)
            If LCase(arrRutaDestino(arrRutaDestino.Length - 1)) = "jpg" Or LCase(arrRutaDestino(arrRutaDestino.Length - 1)) = "jpeg" Or LCase(arrRutaDestino(arrRutaDestino.Length - 1)) = "bmp" Or LCase(arrRutaDestino(arrRutaDestino.Length - 1)) = "png" Then
                globales.CrearArchivo(globales.FuncionQR(Trim(Cadena)), Trim(RutaDestino))
                Return True
            Else
                Throw New ArgumentException("Error 3022: La ruta destino debe contener una extensión *.jpg, *.jpeg, *.bmp ó *.png")
            End If
        Else
            Throw New ArgumentException("Error 3021: El valor del codigo de barras debe contener entre 1 y 4000 caracteres")
        End If
    End Function

    ''' <summary>
    ''' Signs Cadena with the private key, using the digest chosen by TipoEncriptado.
    ''' </summary>
    Public Function CrearSello(ByVal Cadena As String, ByVal LlavePrivadaKey As String, ByVal PasswordLlavePrivadaKey As String, ByVal TipoEncriptado As opEncriptacion) As String Implements iUtils.CrearSello
        Dim arrLlavePrivada() As String = Split(Trim(LlavePrivadaKey), ".")
        'Obtiene la extensión del archivo de la llave privada
        If LCase(arrLlavePrivada(arrLlavePrivada.Length - 1)) = "key" Then
            'Verificar que la llave privada exista en la ruta agregada
            If System.IO.File.Exists(Trim(LlavePrivadaKey)) Then
                'Valida que exista una password para la llave privada
                If Not Len(PasswordLlavePrivadaKey) < 1 Then
                    ' Any exception from FuncSello, whatever its cause, is reported as a wrong
                    ' password with error 3034.
                    Try
                        ' The trimmed path, whose existence was checked above.
                        Return globales.FuncSello(Cadena, Trim(LlavePrivadaKey), PasswordLlavePrivadaKey, TipoEncriptado)
                    Catch ex As Exception
                        Throw New ArgumentException("Error 3034: La contraseña establecida para la llave privada no es correcta")
                    End Try
                Else
                    Throw New ArgumentException("Error 3033: La contraseña de la llave privada no puede ser null")
                End If
            Else
                Throw New ArgumentException("Error 3032: La ruta de la LLave Privada no existe")
            End If
        Else
            Throw New ArgumentException("Error 3031: La ruta destino debe contener una extensión *.key")
        End If
    End Function

End Class
