' A caller of the library from end to end: a CFDI 3.2 invoice built, sealed, written with its QR
' image, and stamped in test mode by the stamping service that App.config names.
'   mono Ejemplo.exe certificado.cer llave.key password
Module Ejemplo

    ''' <summary>
    ''' Needs three arguments (certificate file, key file, key password). Fewer than three throws
    ''' IndexOutOfRangeException when the missing index is first read.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim utilidades As New Utils
        Dim noCertificado = utilidades.NoSerieDeCertificado(args(0))

        Dim comprobante As New Comprobante32
        ' The amounts must agree with the lines below: 2 × 100 + 1 × 100 gives the subtotal of
        ' 300, and adding 48 IVA gives the total of 348.
        comprobante.Nuevo(Date.Now, "PAGO EN UNA SOLA EXHIBICION", Comprobante32.opTipoDeComprobante.ingreso, noCertificado, utilidades.CertificadoEnBase64(args(0)), 300, 348, "EFECTIVO", "MONTERREY, NUEVO LEON")
        Dim regimen As New Emisor32.RegimenFiscal32
        regimen.AgregarRegimen("REGIMEN GENERAL DE LEY PERSONAS MORALES")
        Dim emisor As New Emisor32
        emisor.Nuevo("AAA010101AAA", regimen, "EMPRESA DE PRUEBA SA DE CV")
        Dim receptor As New Receptor32
        receptor.Nuevo("BBB010101BBB", "CLIENTE DE PRUEBA SA DE CV")
        Dim conceptos As New Conceptos32
        conceptos.AgregarConcepto(2, "PIEZA", "ARTICULO", 100, 200)
        conceptos.AgregarConcepto(1, "SERVICIO", "INSTALACION", 100, 100)
        Dim impuestos As New Impuestos32
        impuestos.AgregarImpuestosTrasladados(Impuestos32.opTraslado.IVA, 16, 48)

        Dim cfdi As New CFDI32
        Dim cadena = cfdi.CrearCadena(comprobante, emisor, receptor, conceptos, impuestos)
        ' The seal signs the cadena, so it is made after CrearCadena and passed into CrearXML.
        Dim sello = utilidades.CrearSello(cadena, args(1), args(2), Utils.opEncriptacion.SHA1)
        cfdi.CrearXML(sello, comprobante, emisor, receptor, conceptos, impuestos, "factura.xml")
        ' The tt value is the total 348, padded to ten integer digits and six decimals.
        utilidades.CrearQR("?re=AAA010101AAA&rr=BBB010101BBB&tt=0000000348.000000", "factura.png")

        Dim timbre As New TimbreFiscal
        ' Reads the factura.xml written above, so it must follow CrearXML.
        timbre.TimbrePrueba("factura.xml", "factura_timbrada.xml", "usuario")
        Console.WriteLine("Cadena original: " & cadena)
        Console.WriteLine("Archivos: factura_timbrada.xml, factura.png")
        Console.WriteLine("UUID: " & timbre.UUID)
        Console.WriteLine("Cadena original del timbre: " & timbre.CadenaOriginalSAT)
    End Sub

End Module
