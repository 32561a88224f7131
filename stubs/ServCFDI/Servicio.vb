' Stand-in for the remote stamping web service (ServCFDI.asmx) that the library reaches through the
' SOAP proxy tcCFDI.ServCFDI; the real service can't be had here. It answers, on 127.0.0.1 only, the
' six operations the library calls, as SOAP 1.1 document/literal wrapped messages in the namespace
' http://tempuri.org/, and refuses a call with a SOAP fault.
'   mono ServCFDI.exe http://127.0.0.1:PORT/ accounts.txt
' accounts.txt holds one account a line: NIP, password, folios left, status number.
Imports System.Globalization
Imports System.Net
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports Org.BouncyCastle.Pkcs

''' <summary>
''' Answers SOAP calls for six stamping operations one request at a time, looping on a single
''' HttpListener. Atender parses the envelope and Ejecutar dispatches on the name of the body's
''' first element. Any exception is sent back as a soap:Server fault with status 500. Accounts are
''' read from the text file given at start. Accounts, issued stamps and the signing key are kept
''' only in memory for the life of the process.
''' </summary>
Public Module Servicio

    Private Const Soap As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const Tempuri As String = "http://tempuri.org/"
    Private Const Tfd As String = "http://www.sat.gob.mx/TimbreFiscalDigital"
    Private Const NoCertificadoSAT As String = "00001000000000000001"

    Private Class Cuenta
        Public Password As String
        Public Folios As Integer
        Public Estado As Integer
    End Class

    Private Class Timbre
        Public UUID As String
        Public Nip As String
        Public Rfc As String
        Public Fecha As Date
        Public Cancelado As Boolean
    End Class

    Private ReadOnly Cuentas As New Dictionary(Of String, Cuenta)
    Private ReadOnly Timbres As New List(Of Timbre)
    ''' <summary>
    ''' The key is generated anew on each run and paired with a fixed certificate number, so
    ''' selloSAT cannot be verified against any published certificate; a real stamping service signs
    ''' with a certificate the tax authority issues.
    ''' </summary>
    Private ReadOnly LlaveSAT As New RSACryptoServiceProvider(2048)

    Public Sub Main(ByVal args As String())
        If args.Length <> 2 OrElse New Uri(args(0)).Host <> "127.0.0.1" Then
            Console.Error.WriteLine("uso: ServCFDI.exe http://127.0.0.1:PUERTO/ cuentas.txt")
            Environment.Exit(2)
        End If
        For Each linea In File.ReadAllLines(args(1)).Where(Function(l) l.Trim() <> "")
            Dim campos = linea.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Cuentas(campos(0)) = New Cuenta With {.Password = campos(1), .Folios = CInt(campos(2)), .Estado = CInt(campos(3))}
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("ServCFDI escuchando en " & args(0))
        Do
            Atender(listener.GetContext())
        Loop
    End Sub

    Private Sub Atender(ByVal contexto As HttpListenerContext)
        Dim respuesta As String
        Try
            Dim peticion As New XmlDocument
            peticion.Load(contexto.Request.InputStream)
            Dim operacion = CType(peticion.GetElementsByTagName("Body", Soap)(0).FirstChild, XmlElement)
            Dim nombre = operacion.LocalName
            respuesta = "<" & nombre & "Response xmlns=""" & Tempuri & """><" & nombre & "Result>" &
                SecurityElement.Escape(Ejecutar(operacion)) & "</" & nombre & "Result></" & nombre & "Response>"
            contexto.Response.StatusCode = 200
        Catch ex As Exception
            respuesta = "<soap:Fault><faultcode>soap:Server</faultcode><faultstring>" & SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
            contexto.Response.StatusCode = 500
        End Try
        Dim bytes = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & Soap & """><soap:Body>" & respuesta & "</soap:Body></soap:Envelope>")
        contexto.Response.ContentType = "text/xml; charset=utf-8"
        contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
        contexto.Response.Close()
    End Sub

    ''' <summary>Runs one operation on its parameters and returns the result element's text.</summary>
    Private Function Ejecutar(ByVal p As XmlElement) As String
        Dim valor = Function(nombre As String) p.Item(nombre, Tempuri)?.InnerText
        Select Case p.LocalName
            Case "TimbrePrueba"
                If String.IsNullOrEmpty(valor("Usuario")) Then Throw New Exception("El usuario de panel es requerido")
                Return Convert.ToBase64String(Timbrar(Convert.FromBase64String(valor("XML")), Nothing))
            Case "TimbreProduccion"
                Dim cuenta = Autenticar(valor("CuentaNIP"), valor("Password"))
                If cuenta.Folios < 1 Then Throw New Exception("La cuenta no tiene folios disponibles")
                Dim timbrado = Timbrar(Convert.FromBase64String(valor("XML")), valor("CuentaNIP"))
                cuenta.Folios -= 1
                Return Convert.ToBase64String(timbrado)
            Case "CantidadFoliosStandard"
                Return Buscar(valor("CuentaNIP")).Folios.ToString()
            Case "CantidadFoliosPremium"
                Buscar(valor("CuentaNIP"))
                Return Timbres.Where(Function(t) t.Nip = valor("CuentaNIP") AndAlso t.Fecha.Month = CInt(valor("Mes")) AndAlso t.Fecha.Year = CInt(valor("Año"))).Count().ToString()
            Case "StatusNip"
                Return Buscar(valor("CuentaNIP")).Estado.ToString()
            Case "CancelacionesViejo"
                Return Convert.ToBase64String(Cancelar(p, valor))
        End Select
        Throw New Exception("Operación no soportada: " & p.LocalName)
    End Function

    Private Function Buscar(ByVal nip As String) As Cuenta
        If nip Is Nothing OrElse Not Cuentas.ContainsKey(nip) Then Throw New Exception("La cuenta NIP no existe")
        Return Cuentas(nip)
    End Function

    Private Function Autenticar(ByVal nip As String, ByVal password As String) As Cuenta
        Dim cuenta = Buscar(nip)
        If cuenta.Password <> password Then Throw New Exception("La contraseña de la cuenta NIP es incorrecta")
        Return cuenta
    End Function

    ''' <summary>
    ''' Adds a TimbreFiscalDigital to a sealed Comprobante and, for an account's stamp, records it.
    ''' </summary>
    Private Function Timbrar(ByVal xml As Byte(), ByVal nip As String) As Byte()
        Dim documento As New XmlDocument With {.PreserveWhitespace = True}
        Using entrada As New MemoryStream(xml)
            documento.Load(entrada)
        End Using
        Dim raiz = documento.DocumentElement
        If raiz.LocalName <> "Comprobante" Then Throw New Exception("El XML no es un Comprobante")
        Dim selloCFD = raiz.GetAttribute("sello")
        If selloCFD = "" Then Throw New Exception("El Comprobante no está sellado")
        Dim complemento = raiz.Item("Complemento", raiz.NamespaceURI)
        If complemento Is Nothing Then complemento = CType(raiz.AppendChild(documento.CreateElement(raiz.Prefix, "Complemento", raiz.NamespaceURI)), XmlElement)
        Dim uuid = Guid.NewGuid().ToString().ToUpperInvariant()
        Dim fecha = Date.Now
        Dim fechaTimbrado = fecha.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        Dim cadena = "||1.0|" & uuid & "|" & fechaTimbrado & "|" & selloCFD & "|" & NoCertificadoSAT & "||"
        Dim timbre = documento.CreateElement("tfd", "TimbreFiscalDigital", Tfd)
        timbre.SetAttribute("version", "1.0")
        timbre.SetAttribute("UUID", uuid)
        timbre.SetAttribute("FechaTimbrado", fechaTimbrado)
        timbre.SetAttribute("selloCFD", selloCFD)
        timbre.SetAttribute("noCertificadoSAT", NoCertificadoSAT)
        timbre.SetAttribute("selloSAT", Convert.ToBase64String(LlaveSAT.SignData(Encoding.UTF8.GetBytes(cadena), "SHA1")))
        complemento.AppendChild(timbre)
        If nip IsNot Nothing Then
            Dim emisor = raiz.Item("Emisor", raiz.NamespaceURI)
            Timbres.Add(New Timbre With {.UUID = uuid, .Nip = nip, .Rfc = emisor?.GetAttribute("rfc"), .Fecha = fecha})
        End If
        Using salida As New MemoryStream
            documento.Save(salida)
            Return salida.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Opens the pfx with its password and answers an Acuse with a status for each UUID: 201 for
    ''' one this service stamped for that RFC, now cancelled; 202 if it was cancelled before; 205
    ''' for one it does not know.
    ''' </summary>
    Private Function Cancelar(ByVal p As XmlElement, ByVal valor As Func(Of String, String)) As Byte()
        Autenticar(valor("nip"), valor("key"))
        Try
            ' The pfx is opened only to check its password and is then discarded. Nothing is
            ' signed or sent on to the tax authority, as a real cancellation is, and each status
            ' comes solely from this process's own list of stamps.
            Using pfx As New MemoryStream(Convert.FromBase64String(valor("pfx")))
                Dim almacen As New Pkcs12Store(pfx, valor("Password").ToCharArray())
            End Using
        Catch ex As Exception
            Throw New Exception("No se pudo abrir el pfx con la contraseña dada: " & ex.Message)
        End Try
        Dim rfc = valor("rfc")
        Dim acuse As New XmlDocument
        Dim raiz = CType(acuse.AppendChild(acuse.CreateElement("Acuse")), XmlElement)
        raiz.SetAttribute("Fecha", Date.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture))
        raiz.SetAttribute("RfcEmisor", rfc)
        For Each uuid As XmlNode In p.Item("UUID", Tempuri).ChildNodes
            Dim timbre = Timbres.FirstOrDefault(Function(t) t.UUID.Equals(uuid.InnerText.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso t.Rfc = rfc)
            Dim folio = CType(raiz.AppendChild(acuse.CreateElement("Folios")), XmlElement)
            folio.AppendChild(acuse.CreateElement("UUID")).InnerText = uuid.InnerText
            folio.AppendChild(acuse.CreateElement("EstatusUUID")).InnerText = If(timbre Is Nothing, "205", If(timbre.Cancelado, "202", "201"))
            If timbre IsNot Nothing Then timbre.Cancelado = True
        Next
        Using salida As New MemoryStream
            acuse.Save(salida)
            Return salida.ToArray()
        End Using
    End Function

End Module
