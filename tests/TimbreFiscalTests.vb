Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the stamping service stand-in on 127.0.0.1 with one account, and points the library's
''' setting evvizo_xml_com_tcCFDI_ServCFDI at it.
''' </summary>
Public Class ServicioDePrueba
    Implements IDisposable

    ''' <summary>
    ''' This is the one account written to the file the service reads. The other NIP and password
    ''' values in these tests are the wrong ones.
    ''' </summary>
    Public Const Nip As String = "1234567890"
    Public Const Clave As String = "clave"
    Private ReadOnly proceso As Process

    Public Sub New()
        ' Port 0 lets the system choose a free port; the listener is stopped again so the service
        ' process can bind it.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        Dim cuentas = Temporal(".txt")
        File.WriteAllText(cuentas, Nip & " " & Clave & " 5 1" & vbLf)
        Dim direccion = "http://127.0.0.1:" & puerto & "/"
        ' The service is launched through mono, with its base address and the accounts file as its
        ' arguments.
        proceso = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServCFDI.exe") & """ " & direccion & " """ & cuentas & """") With {.UseShellExecute = False})
        ' Waits through up to 100 tries 100 ms apart, about ten seconds, until a TCP connection
        ' succeeds; if none does, the loop just ends and the constructor goes on.
        For intento = 1 To 100
            Try
                Using cliente As New TcpClient("127.0.0.1", puerto)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' My.MySettings is Friend: its public indexer takes the address (under dotnet test the
        ' library does not read tests.dll.config).
        Dim ajustes = GetType(Utils).Assembly.GetType("evvizo.xml.com.My.MySettings")
        ' Default returns the shared settings object, so each TimbreFiscal created after this
        ' reads the service's Servicios/ServCFDI.asmx address.
        CType(ajustes.GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)("evvizo_xml_com_tcCFDI_ServCFDI") = direccion & "Servicios/ServCFDI.asmx"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill ends the service once xUnit disposes the class fixture, after the last test of the
        ' class.
        proceso.Kill()
    End Sub

End Class

''' <summary>
''' All tests here share one service process and its account, so the folio tests compare counts
''' before and after instead of fixed numbers.
''' </summary>
Public Class TimbreFiscalTests
    Implements IClassFixture(Of ServicioDePrueba)

    ''' <summary>Writes a sealed CFDI 3.2 invoice and stamps it in production.</summary>
    Private Function TimbrarEnProduccion() As TimbreFiscal
        Dim origen = Temporal(".xml")
        Call New CFDI32Tests().EscribirFactura(origen)
        Dim timbre As New TimbreFiscal
        ' The stamped output goes to a fresh path that no caller reads; callers use only the
        ' returned object, such as its UUID.
        Assert.True(timbre.TimbreProduccion(origen, Temporal(".xml"), ServicioDePrueba.Nip, ServicioDePrueba.Clave))
        Return timbre
    End Function

    <Fact>
    Public Sub TimbraEnModoDePrueba()
        Dim origen = Temporal(".xml")
        Dim destino = Temporal(".xml")
        Dim sello = New CFDI32Tests().EscribirFactura(origen)
        Dim timbre As New TimbreFiscal
        Assert.True(timbre.TimbrePrueba(origen, destino, "usuario"))
        ' A successful stamp deletes the source file.
        Assert.False(File.Exists(origen))
        Assert.Equal(timbre.UUID, Nodo(Cargar(destino), "TimbreFiscalDigital").GetAttribute("UUID"))
        Assert.Equal(sello, timbre.selloCFD)
        ' Parse and ParseExact throw on a badly formed UUID or date, so each works as an
        ' assertion.
        Guid.Parse(timbre.UUID)
        Date.ParseExact(timbre.FechaTimbrado, "yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Assert.Equal(20, timbre.noCertificadoSAT.Length)
        Assert.NotEmpty(Convert.FromBase64String(timbre.selloSAT))
        ' The SAT chain is ||1.0|UUID|FechaTimbrado|sello|noCertificadoSAT||, built from the same
        ' values the object exposes.
        Assert.Equal("||1.0|" & timbre.UUID & "|" & timbre.FechaTimbrado & "|" & sello & "|" & timbre.noCertificadoSAT & "||", timbre.CadenaOriginalSAT)
        ' The same path for both: the stamped invoice replaces the source.
        Call New CFDI32Tests().EscribirFactura(origen)
        Assert.True(timbre.TimbrePrueba(origen, origen, "usuario"))
        Assert.Equal(timbre.UUID, Nodo(Cargar(origen), "TimbreFiscalDigital").GetAttribute("UUID"))
    End Sub

    <Fact>
    Public Sub TimbrarEnProduccionGastaUnFolio()
        Dim folios = New TimbreFiscal().CantidadFoliosNip(ServicioDePrueba.Nip)
        TimbrarEnProduccion()
        ' Production stamping spends exactly one folio of the account.
        Assert.Equal(folios - 1, New TimbreFiscal().CantidadFoliosNip(ServicioDePrueba.Nip))
    End Sub

    <Fact>
    Public Sub CuentaLosTimbresDelMes()
        Dim timbre As New TimbreFiscal
        Dim antes = timbre.CantidadFoliosNipPremium(ServicioDePrueba.Nip, Date.Now.Month, Date.Now.Year)
        TimbrarEnProduccion()
        ' The same object is reused; a stamp made in the current month raises that month's count
        ' by one.
        Assert.Equal(antes + 1, timbre.CantidadFoliosNipPremium(ServicioDePrueba.Nip, Date.Now.Month, Date.Now.Year))
    End Sub

    <Fact>
    Public Sub LeeElEstadoDeLaCuenta()
        Assert.Equal(1, New TimbreFiscal().EstadoNip(ServicioDePrueba.Nip))
    End Sub

    <Fact>
    Public Sub CancelaUnTimbre()
        Dim uuid = TimbrarEnProduccion().UUID
        Dim temporal = Apoyo.Temporal("")
        Directory.CreateDirectory(temporal)
        ' TEMP is redirected to an empty folder, so the check below sees only the files this
        ' cancellation leaves. WINDIR points at the stubs folder four levels above the output
        ' folder.
        Environment.SetEnvironmentVariable("TEMP", temporal)
        Environment.SetEnvironmentVariable("WINDIR", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs")))
        Dim acuse = Apoyo.Temporal(".xml")
        Assert.True(New TimbreFiscal().CancelarCFDI(Dato("prueba.cer"), Dato("prueba.key"), Password, ServicioDePrueba.Nip, ServicioDePrueba.Clave, "AAA010101AAA", uuid, acuse))
        Dim folio = Nodo(Cargar(acuse), "Folios")
        Assert.Equal(uuid, folio("UUID").InnerText)
        ' The receipt holds a Folios node whose UUID and EstatusUUID children carry the cancelled
        ' UUID and 201.
        Assert.Equal("201", folio("EstatusUUID").InnerText)
        ' The decrypted key and the package are not left in the temporary folder, so a later
        ' call with a wrong password or a bad certificate fails.
        Assert.Empty(Directory.GetFiles(temporal))
        Falla("9009", Sub() Call New TimbreFiscal().CancelarCFDI(Dato("prueba.cer"), Dato("prueba.key"), "otra", ServicioDePrueba.Nip, ServicioDePrueba.Clave, "AAA010101AAA", uuid, acuse))
        Dim danado = Apoyo.Temporal(".cer")
        File.WriteAllText(danado, "no es un certificado")
        Falla("9011", Sub() Call New TimbreFiscal().CancelarCFDI(danado, Dato("prueba.key"), Password, ServicioDePrueba.Nip, ServicioDePrueba.Clave, "AAA010101AAA", uuid, acuse))
    End Sub

    <Fact>
    Public Sub ErroresDelTimbrado()
        Dim timbre As New TimbreFiscal
        ' These paths were never created: a .txt source gives 2501 in test mode and 2601 in
        ' production.
        Falla("2501", Sub() timbre.TimbrePrueba(Temporal(".txt"), Temporal(".xml"), "usuario"))
        Falla("2601", Sub() timbre.TimbreProduccion(Temporal(".txt"), Temporal(".xml"), ServicioDePrueba.Nip, ServicioDePrueba.Clave))
        ' A nine-digit NIP gives 2604, and the three-digit one gives 3041 and 3061.
        Falla("2604", Sub() timbre.TimbreProduccion(Temporal(".xml"), Temporal(".xml"), "123456789", ServicioDePrueba.Clave))
        Falla("3041", Sub() timbre.CantidadFoliosNip("123"))
        Falla("3061", Sub() timbre.EstadoNip("123"))
        ' Cancellation rejects a short RFC with 9001, a key file in the certificate's place with
        ' 9003, and a certificate in the key's place with 9005.
        Falla("9001", Sub() timbre.CancelarCFDI(Dato("prueba.cer"), Dato("prueba.key"), Password, ServicioDePrueba.Nip, ServicioDePrueba.Clave, "AAA0101", "X", Temporal(".xml")))
        Falla("9003", Sub() timbre.CancelarCFDI(Dato("prueba.key"), Dato("prueba.key"), Password, ServicioDePrueba.Nip, ServicioDePrueba.Clave, "AAA010101AAA", "X", Temporal(".xml")))
        Falla("9005", Sub() timbre.CancelarCFDI(Dato("prueba.cer"), Dato("prueba.cer"), Password, ServicioDePrueba.Nip, ServicioDePrueba.Clave, "AAA010101AAA", "X", Temporal(".xml")))
        Dim origen = Temporal(".xml")
        Call New CFDI32Tests().EscribirFactura(origen)
        ' A wrong account password surfaces as an ArgumentException with its own message, not as a
        ' coded error. The source file is kept, unlike after a successful stamp.
        Dim ex = Assert.Throws(Of ArgumentException)(Sub() timbre.TimbreProduccion(origen, Temporal(".xml"), ServicioDePrueba.Nip, "otra"))
        Assert.Contains("La contraseña de la cuenta NIP es incorrecta", ex.Message)
        Assert.True(File.Exists(origen))
    End Sub

End Class
