Imports System.Xml.Serialization
Imports Org.BouncyCastle.Crypto

Imports System.Web.Services
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Math
Imports Microsoft.VisualBasic

Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksum
Imports System.Drawing
Imports System.Drawing.Imaging
Imports evvizo.QR.Codec

Imports evvizo.QR
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle
Imports System

''' <summary>
''' Shared helpers for the invoicing code: file and certificate I/O, QR images, calls to the
''' stamping service, reading the stamp from a stamped XML, zip packing and unpacking, text
''' filtering, and signing a string with an encrypted private key.
''' </summary>
Module globales

#Region " Struct "

    ''' <summary>
    ''' Filled by FuncionLecturaXML from the TimbreFiscalDigital element; any attribute that is not
    ''' found stays Nothing.
    ''' </summary>
    Structure ComponentesCFDI
        Dim UUID As String
        Dim FechaTimbrado As String
        Dim selloSAT As String
        Dim selloCFD As String
        Dim noCertificadoSAT As String
    End Structure

#End Region

#Region " Funciones Auxiliares "

    ''' <summary>
    ''' Creates or overwrites the file at Ruta. Any failure is rethrown with the same message and
    ''' the original exception as inner exception.
    ''' </summary>
    Public Sub CrearArchivo(ByVal bytes As Byte(), ByVal Ruta As String)
        Try
            Dim FileStream1 As New FileStream(Ruta, FileMode.Create, FileAccess.Write)
            Dim Writer As New BinaryWriter(FileStream1)
            Writer.Write(bytes)
            Writer.Close()
            FileStream1.Close()
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file in one Read call into a buffer whose upper bound is Length - 1, so it
    ''' holds exactly Length bytes; an empty file gives a zero-length array.
    ''' </summary>
    Public Function ArchivoBytes(ByVal Ruta As String) As Byte()

        Dim BufferBinario() As Byte

        Try
            Dim Stream As New FileStream(Trim(Ruta), FileMode.Open)
            Stream.Position = 0
            ReDim BufferBinario(CInt(Stream.Length - 1))
            Stream.Read(BufferBinario, 0, CInt(Stream.Length))
            Stream.Close()

            Return BufferBinario

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Each pass halves runs of spaces, so "a    b" becomes "a  b" and then "a b". The loop ends
    ''' once no double space remains, and tabs and other whitespace are left as they are.
    ''' </summary>
    Public Function LimpiarEspacios(ByVal Valor As String) _
    As String
        Dim ValorTemp As String = Valor
        Do Until Not ValorTemp.Contains("  ")
            ValorTemp = ValorTemp.Replace("  ", " ")
        Loop
        Return ValorTemp
    End Function

    ''' <summary>
    ''' Returns the certificate's raw bytes as Base64 text.
    ''' </summary>
    Public Function CertBase64(ByVal certificado As String) As String
        Dim cert As X509Certificate = X509Certificate.CreateFromCertFile(certificado)
        Return Convert.ToBase64String(cert.GetRawCertData())
    End Function

    ''' <summary>
    ''' Keeps only the characters at even positions of the hexadecimal serial string: the second,
    ''' the fourth and so on. An odd i gives a fractional i / 2 that differs from its rounded CLng
    ''' value, so it is skipped. For a serial string "3031" the result is "01".
    ''' </summary>
    Public Function SerieCert(ByVal certificado As String) As String
        Dim cert As X509Certificate = X509Certificate.CreateFromCertFile(certificado)
        Dim Serie As String = ""
        For i As Integer = 1 To cert.GetSerialNumberString.Length
            If i / 2 = CLng(i / 2) Then
                Serie &= Mid(cert.GetSerialNumberString, i, 1)
            End If
        Next
        Return Serie
    End Function

    ''' <summary>
    ''' The expiration date as text, in the format the framework gives for the current culture.
    ''' </summary>
    Public Function FechExpCert(ByVal certificado As String) As String
        Dim cert As X509Certificate = X509Certificate.CreateFromCertFile(certificado)
        Return cert.GetExpirationDateString()
    End Function

    ''' <summary>
    ''' Encodes value as a QR image and returns it as JPEG bytes.
    ''' </summary>
    Public Function FuncionQR(ByVal value As String) As Byte()
        Dim qrCodeEncoder As New QRCodeEncoder

        Dim ms As New MemoryStream
        Dim qrImage As Image
        qrCodeEncoder.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.BYTE
        ' Byte mode, 4 pixels per module, fixed version 8 (49 by 49 modules) and the lowest error
        ' correction level, L.
        qrCodeEncoder.QRCodeScale = 4
        qrCodeEncoder.QRCodeVersion = 8
        qrCodeEncoder.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.L

        qrImage = qrCodeEncoder.Encode(value)

        qrImage.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        qrImage.Dispose()

        ' MemoryStream.ToArray still returns the contents after Close.
        ms.Close()

        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Creates a new tcCFDI.ServCFDI for each call and returns whatever its TimbrePrueba returns;
    ''' FuncionTimbreCFDI does the same with TimbreProduccion.
    ''' </summary>
    Public Function FuncionPruebaCFDI(ByVal value As Byte(), Usuario As String) As Byte()
        Dim cfdi As New tcCFDI.ServCFDI
        Return cfdi.TimbrePrueba(value, Usuario)
    End Function

    Public Function FuncionTimbreCFDI(ByVal nip As String, pass As String, ByVal value As Byte()) As Byte()
        Dim cfdi As New tcCFDI.ServCFDI
        Return cfdi.TimbreProduccion(nip, pass, value)
    End Function

    ''' <summary>
    ''' Streams the file and, for every element whose local name is TimbreFiscalDigital whatever its
    ''' prefix, copies the five stamp attributes by exact name. A later such element overwrites
    ''' values taken from an earlier one. Parse errors propagate after the reader is closed in
    ''' Finally.
    ''' </summary>
    Public Function FuncionLecturaXML(ByVal Archivo As String) _
     As ComponentesCFDI

        Dim xmlReader As New XmlTextReader(Archivo)
        Dim componentes As ComponentesCFDI
        Dim i As Integer
        Dim existe As Boolean
        Try
            While xmlReader.Read()
                ' solo nodos element (se ignoran los atributos, salto de carro, espacios)
                If xmlReader.NodeType = XmlNodeType.Element Then
                    If xmlReader.LocalName = "TimbreFiscalDigital" Then
                        ' determina si el nodo element tiene atributos
                        existe = xmlReader.HasAttributes
                        If existe Then
                            ' recupera los atributos de la lista y los pasa a la estructura
                            For i = 0 To xmlReader.AttributeCount - 1
                                xmlReader.MoveToAttribute(i)
                                ' Compares the qualified name, so a prefixed attribute such as
                                ' x:UUID would not match.
                                existe = xmlReader.Name = "UUID"
                                If existe Then
                                    componentes.UUID = xmlReader.Value()
                                End If
                                existe = xmlReader.Name = "FechaTimbrado"
                                If existe Then
                                    componentes.FechaTimbrado = xmlReader.Value()
                                End If
                                existe = xmlReader.Name = "selloSAT"
                                If existe Then
                                    componentes.selloSAT = xmlReader.Value()
                                End If
                                existe = xmlReader.Name = "selloCFD"
                                If existe Then
                                    componentes.selloCFD = xmlReader.Value()
                                End If
                                existe = xmlReader.Name = "noCertificadoSAT"
                                If existe Then
                                    componentes.noCertificadoSAT = xmlReader.Value()
                                End If
                            Next i
                            ' Returns the reader from the last attribute to the element, so the
                            ' next Read continues with the following node.
                            xmlReader.MoveToElement()
                        End If
                    End If
                End If
            End While
        Finally
            ' cierra la variable XMLReader
            existe = Not (xmlReader Is Nothing)
            If existe Then xmlReader.Close()
        End Try

        Return componentes


    End Function


    ''' <summary>
    ''' Creates or overwrites zipFic and adds each source file as one entry named by its file name
    ''' only. Folders are therefore dropped, and two sources with the same name yield duplicate
    ''' entries. Each file is read whole into memory, and its size and CRC are set before
    ''' PutNextEntry.
    ''' </summary>
    Public Sub Comprimir(ByVal fileNames As String(), ByVal zipFic As String)
        Dim crc As New Crc32()
        Dim fileName As String
        Dim s As New ZipOutputStream(File.Create(zipFic))
        Dim buffer() As Byte
        Dim entry As ZipEntry
        Dim Fic As FileStream = Nothing
        Dim FicInfo As FileInfo
        Dim FicName As String
        Try
            ' Compression level 6 on a 0 to 9 scale.
            s.SetLevel(6)
            For Each fileName In fileNames
                Fic = File.OpenRead(fileName)
                ReDim buffer(Fic.Length - 1)
                Fic.Read(buffer, 0, buffer.Length)
                FicName = Path.GetFileName(fileName)
                entry = New ZipEntry(FicName)
                FicInfo = New FileInfo(fileName)
                entry.DateTime = FicInfo.LastWriteTime
                entry.Size = Fic.Length
                Fic.Close()
                ' Reset for each file so each entry's CRC covers only its own bytes.
                crc.Reset()
                crc.Update(buffer)
                entry.Crc = crc.Value
                s.PutNextEntry(entry)
                s.Write(buffer, 0, buffer.Length)
            Next
            ' Finish writes the zip's central directory; the Close in Finally then releases the
            ' underlying file.
            s.Finish()
        Finally
            ' A failed read or write leaves neither the source file nor the zip open.
            If Not Fic Is Nothing Then Fic.Close()
            s.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Extracts every entry under RutaDestino and returns the path of the first file written, or an
    ''' empty string when the archive holds no files. An entry that resolves outside RutaDestino
    ''' stops extraction with an IOException, and files already written stay in place.
    ''' </summary>
    Public Function Descomprimir(ByVal RutaDestino As String, ByVal ArchivoZip As String) As String
        Dim s As New ZipInputStream(New FileStream(ArchivoZip, FileMode.Open, FileAccess.Read))
        Dim theEntry As ZipEntry = Nothing
        Dim Archivo As String = ""
        Dim streamWriter As FileStream = Nothing

        Try
            theEntry = s.GetNextEntry()

            ' Create the destination dir
            Directory.CreateDirectory(RutaDestino)

            Do While Not theEntry Is Nothing
                ' Checked before any directory or file for the entry is created.
                RutaEntradaZip(RutaDestino, theEntry.Name)
                If theEntry.IsDirectory Then
                    ' Make the directory
                    Directory.CreateDirectory(RutaDestino + "\" + theEntry.Name)
                Else
                    If Directory.Exists(RutaDestino + "\" + Path.GetDirectoryName(theEntry.Name)) = False Then
                        Directory.CreateDirectory(RutaDestino + "\" + Path.GetDirectoryName(theEntry.Name))
                    End If
                    streamWriter = New FileStream(RutaDestino + "\" + theEntry.Name, FileMode.Create, FileAccess.Write)
                    If Archivo = "" Then
                        Archivo = RutaDestino + "\" + theEntry.Name
                    End If

                    ' New Byte(4096) has 4097 elements; only the first 4096 are used.
                    Dim _data As Byte() = New Byte(4096) {}
                    ' Copies the entry in chunks until Read returns 0 at its end.
                    Dim size As Integer = s.Read(_data, 0, 4096)
                    Do While (size > 0)
                        streamWriter.Write(_data, 0, size)
                        size = s.Read(_data, 0, 4096)
                    Loop
                    streamWriter.Close()
                End If
                Try
                    theEntry = s.GetNextEntry()
                Catch ex As Exception
                    Throw New Exception(ex.Message, ex)
                End Try
            Loop
        Finally
            ' An entry outside RutaDestino or a read or write error leaves no file open.
            If Not streamWriter Is Nothing Then streamWriter.Close()
            If Not s Is Nothing Then
                s.Close()
            End If
        End Try
        Return Archivo
    End Function

    ''' <summary>
    ''' Resolves both paths to full form and throws unless the entry lies inside the destination.
    ''' The trailing separator keeps C:\out from matching C:\outro\x.txt. The second test lets an
    ''' entry that resolves to the destination itself, such as ".", pass. For example, destination
    ''' C:\out and entry ..\x.txt resolve to C:\x.txt, which fails and throws. Case is ignored in
    ''' both comparisons.
    ''' </summary>
    Private Function RutaEntradaZip(ByVal RutaDestino As String, ByVal Nombre As String) As String
        Dim baseCompleta As String = Path.GetFullPath(RutaDestino)
        If Not baseCompleta.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseCompleta &= Path.DirectorySeparatorChar
        End If
        Dim rutaCompleta As String = Path.GetFullPath(RutaDestino + "\" + Nombre)
        If Not rutaCompleta.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase) AndAlso _
           Not (rutaCompleta + Path.DirectorySeparatorChar).Equals(baseCompleta, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("La entrada '" & Nombre & "' del archivo zip queda fuera de la ruta de destino")
        End If
        Return rutaCompleta
    End Function

    ''' <summary>
    ''' Keeps only characters found in the list chosen by tipo, then collapses runs of spaces and
    ''' trims. Tipo 0 turns "AB-12 C" into "AB12C" and tipo 2 turns "(55) 1234" into "551234"; only
    ''' tipo 1 keeps spaces. Any tipo other than 0, 1 or 2 has an empty list and returns an empty
    ''' string. Len of Nothing is 0, so a Nothing texto also gives an empty string.
    ''' </summary>
    Public Function FiltroCadena(ByRef texto As String, ByVal tipo As Integer) As String
        Dim valores As String = ""
        If tipo = 0 Then
            valores = "ABCDEFGHIJKLMNÑOPQRSTUVWXYZ0123456789&"
        ElseIf tipo = 1 Then
            valores = "ABCDEFGHIJKLMNÑOPQRSTUVWXYZabcdefghijklmnñopqrstuvwxyzÁÉÍÓÚáéíóúÄËÏÖÜäëïöü0123456789&!&<>'$%/()=?¿¡;,.:+*-_{}[]ç\" & Chr(34) & " "
        ElseIf tipo = 2 Then
            valores = "1234567890"
        End If
        Dim filtro As String = ""
        For x As Integer = 1 To Len(texto)
            If InStr(valores, Mid(texto, x, 1)) <> 0 Then
                filtro = filtro & Mid(texto, x, 1)
            End If
        Next
        filtro = filtro.Replace(vbCr, " ")

        Do Until Not filtro.Contains("  ")
            filtro = filtro.Replace("  ", " ")
        Loop

        Return Trim(filtro)
    End Function

    ''' <summary>
    ''' Decrypts the private key file with Password, passes the key through PEM text to read it back
    ''' as a key pair, then signs the UTF-8 bytes of Cadena with RSA and returns the signature in
    ''' Base64. Utils.opEncriptacion.SHA1 selects SHA-1; every other TipoEncriptacion selects MD5.
    ''' </summary>
    Public Function FuncSello(ByVal Cadena As String, ByVal LlavePrivada As String, ByVal Password As String, ByVal TipoEncriptacion As Integer) As String

        Dim pemReader As OpenSsl.PemReader
        Dim StringWriter As StringWriter
        Dim pemWriter As OpenSsl.PemWriter
        Dim KeyPair As AsymmetricCipherKeyPair
        Dim sign As ISigner
        Dim Sello As String
        Dim ClaveParametrosBouncy As AsymmetricKeyParameter
        Dim signature() As Byte
        Dim KeyByte() As Byte

        KeyByte = File.ReadAllBytes(LlavePrivada)
        ' DecryptKey expects the file's bytes to be an encrypted PKCS#8 private key.
        ClaveParametrosBouncy = Org.BouncyCastle.Security.PrivateKeyFactory.DecryptKey(Password.ToCharArray, KeyByte)
        StringWriter = New StringWriter()
        pemWriter = New OpenSsl.PemWriter(StringWriter)
        pemWriter.WriteObject(ClaveParametrosBouncy)
        pemWriter.Writer.Flush()
        StringWriter.Close()
        pemReader = New OpenSsl.PemReader(New StringReader(StringWriter.ToString()))
        KeyPair = TryCast(pemReader.ReadObject(), AsymmetricCipherKeyPair)

        If TipoEncriptacion = Utils.opEncriptacion.SHA1 Then
            sign = Org.BouncyCastle.Security.SignerUtilities.GetSigner("SHA1WithRSAEncryption")
        Else
            sign = Org.BouncyCastle.Security.SignerUtilities.GetSigner("MD5WithRSAEncryption")
        End If

        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Cadena)
        sign.Init(True, KeyPair.Private)
        sign.BlockUpdate(bytes, 0, bytes.Length)
        signature = sign.GenerateSignature()
        Sello = Convert.ToBase64String(signature)
        Return Sello
    End Function

#End Region

End Module
