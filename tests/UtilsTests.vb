Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Public Class UtilsTests

    Private ReadOnly u As New Utils

    <Fact>
    Public Sub LeeElCertificado()
        Dim cer = Dato("prueba.cer")
        ' The expected value is the Base64 of the raw file bytes, so CertificadoEnBase64 must
        ' encode the .cer contents unchanged.
        Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(cer)), u.CertificadoEnBase64(cer))
        Assert.Equal("30001000000200000293", u.NoSerieDeCertificado(cer))
        ' The returned expiry text is parsed back with Date.Parse, so it must round-trip to the
        ' same instant as NotAfter under the current culture.
        Assert.Equal(New X509Certificate2(cer).NotAfter, Date.Parse(u.ExpiracionDeCertificado(cer)))
        Falla("3001", Sub() u.NoSerieDeCertificado(Dato("prueba.key")))
        Falla("3002", Sub() u.ExpiracionDeCertificado(Temporal(".cer")))
    End Sub

    <Theory>
    <InlineData(Utils.opEncriptacion.SHA1, "SHA1")>
    <InlineData(Utils.opEncriptacion.MD5, "MD5")>
    Public Sub ElSelloVerificaConElCertificado(ByVal tipo As Utils.opEncriptacion, ByVal digesto As String)
        ' The ñ makes the check depend on UTF-8: verification hashes the UTF-8 bytes, so the seal
        ' must sign the same encoding.
        Dim cadena = "||2.2|A|1|2011-03-01T10:00:00|ñ||"
        Dim sello = u.CrearSello(cadena, Dato("prueba.key"), Password, tipo)
        Dim rsa = CType(New X509Certificate2(Dato("prueba.cer")).PublicKey.Key, RSACryptoServiceProvider)
        Assert.True(rsa.VerifyData(Text.Encoding.UTF8.GetBytes(cadena), digesto, Convert.FromBase64String(sello)))
    End Sub

    <Fact>
    Public Sub ElSelloRechazaLlaveYPassword()
        ' A wrong password gives 3034, a key path from Temporal gives 3032, and an empty password
        ' gives 3033.
        Falla("3034", Sub() u.CrearSello("||x||", Dato("prueba.key"), "otra", Utils.opEncriptacion.SHA1))
        Falla("3032", Sub() u.CrearSello("||x||", Temporal(".key"), Password, Utils.opEncriptacion.SHA1))
        Falla("3033", Sub() u.CrearSello("||x||", Dato("prueba.key"), "", Utils.opEncriptacion.SHA1))
    End Sub

    <Fact>
    Public Sub CreaElQR()
        Dim destino = Temporal(".png")
        Assert.True(u.CrearQR("?re=AAA010101AAA&rr=BBB010101BBB&tt=0000000116.000000&id=AD662D33-6934-459C-A128-BDF0393E0F44", destino))
        Using imagen As New Drawing.Bitmap(destino)
            Assert.True(imagen.Width > 0)
        End Using
        ' An input of 4001 characters must be rejected with 3021.
        Falla("3021", Sub() u.CrearQR(New String("a"c, 4001), destino))
        Falla("3022", Sub() u.CrearQR("abc", Temporal(".txt")))
    End Sub

    <Fact>
    Public Sub DescomprimeSobreUnArchivoMayor()
        ' Comprimir and Descomprimir belong to the library's inner module globales.
        Dim globales = GetType(Utils).Assembly.GetType("evvizo.xml.com.globales")
        Dim carpeta = Temporal("")
        Directory.CreateDirectory(carpeta)
        Dim archivo = Path.Combine(carpeta, "factura.xml")
        File.WriteAllText(archivo, "<nuevo/>")
        Dim zip = Temporal(".zip")
        ' Invoke takes Nothing as its target because these are module members; the arguments are
        ' the array of files, then the zip path.
        globales.GetMethod("Comprimir").Invoke(Nothing, {New String() {archivo}, zip})
        ' Overwriting with longer text checks that extraction replaces the whole file; leftover
        ' trailing characters would fail the assertion.
        File.WriteAllText(archivo, "<anterior>mas largo</anterior>")
        globales.GetMethod("Descomprimir").Invoke(Nothing, {carpeta, zip})
        Assert.Equal("<nuevo/>", File.ReadAllText(archivo))
    End Sub

End Class
