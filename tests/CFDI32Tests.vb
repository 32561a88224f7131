Imports evvizo.xml.com.CFDI32

Public Class CFDI32Tests

    Private Comprobante As New Comprobante32
    Private Emisor As New Emisor32
    Private Receptor As New Receptor32
    Private Conceptos As New Conceptos32
    Private Impuestos As New Impuestos32
    Private Complementos As New Complementos32

    ''' <summary>Every node filled once: each kind of concept child, each complement, both taxes.</summary>
    Public Sub New()
        CulturaFija()
        ' Into the chain go 3.2|2012-03-01T10:30:00|ingreso|PAGO EN UNA SOLA
        ' EXHIBICION|CONTADO|1000|10|1.00|MXN|1050, then EFECTIVO|MONTERREY
        ' NL|1234|FF01|2012-01-15T09:00:00|500. Unlike CFD 2.2, the "15" and "A" are not written,
        ' and this Nuevo takes no "B".
        Comprobante.Nuevo(#3/1/2012 10:30:00 AM#, "PAGO EN UNA SOLA EXHIBICION", Comprobante32.opTipoDeComprobante.ingreso, "30001000000200000293", "MIIBcert", 1000, 1050, "EFECTIVO", "MONTERREY NL", "15", "A", "FF01", #1/15/2012 9:00:00 AM#, 500, "MXN", "1.00", "1234", "CONTADO", 10, "PRONTO PAGO")
        Dim regimen As New Emisor32.RegimenFiscal32
        regimen.AgregarRegimen("REGIMEN GENERAL")
        ' The regime is written at the close of the emisor part, after the ExpedidoEn address that
        ' ends MEXICO|64000.
        Emisor.Nuevo("aaa010101aaa", regimen, "EMPRESA SA")
        Dim fiscal As New Emisor32.DomicilioFiscal32
        fiscal.Nuevo("REFORMA", "CUAUHTEMOC", "DF", "MEXICO", "06600", "100", "2", "JUAREZ", "CENTRO", "ESQUINA")
        Emisor.EstablecerDomicilioFiscal(fiscal)
        Dim expedido As New Emisor32.ExpedidoEn32
        expedido.Nuevo("MEXICO", "CALLE 5", "10", "B", "OBISPADO", "MTY", "PARQUE", "MONTERREY", "NL", "64000")
        Emisor.EstablecerExpedidoEn(expedido)
        Receptor.Nuevo("BBB010101BBB", "CLIENTE SA")
        Dim domicilio As New Receptor32.Domicilio32
        domicilio.Nuevo("MEXICO", "CALLE 1", "1", "A", "COL", "LOC", "REF", "MUN", "EDO", "01000")
        ' The receptor's address is set after Nuevo, as in CFD 2.2, and gives the same run as the
        ' other versions: ...|EDO|MEXICO|01000.
        Receptor.EstablecerDomicilio(domicilio)
        Dim aduana As New Conceptos32.InformacionAduanera32
        aduana.AgregarPedimento("10 47 3807", #2/10/2012#, "NUEVO LAREDO")
        Conceptos.AgregarConcepto(2, "PIEZA", "P001", "PRODUCTO", 250, 500, aduana)
        Dim predial As New Conceptos32.CuentaPredial32
        predial.Nuevo("123456")
        Conceptos.AgregarConcepto(1, "SERVICIO", "RENTA", 300, 300, predial)
        Dim escuela As New Conceptos32.InstitucionEducativa32
        escuela.Nuevo("JUAN PEREZ", "PEGJ800101HDFRRN09", Conceptos32.InstitucionEducativa32.opnivelEducativo.Primaria, "RVOE1", "CCC010101CCC")
        Conceptos.AgregarConcepto(1, "CURSO", "C01", "COLEGIATURA", 200, 200, escuela)
        Impuestos.AgregarImpuestosRetenidos(Impuestos32.opRetencion.ISR, 100)
        Impuestos.AgregarImpuestosTrasladados(Impuestos32.opTraslado.IVA, 16, 160)
        Dim donat As New Complementos32.Donatarias32
        ' The leyenda argument makes this complement 1.1|0123|2011-05-01|LEYENDA, as in CFD 2.2.
        donat.Nuevo("0123", #5/1/2011#, "LEYENDA")
        Complementos.AgregarComplemento(donat)
        Dim divisas As New Complementos32.Divisas32
        divisas.Nuevo(Complementos32.Divisas32.optipoOperacion.compra)
        Complementos.AgregarComplemento(divisas)
        Dim locales As New Complementos32.ImpuestosLocales32
        locales.AgregarImpuestoLocalRetenido("ISH", 2, 20)
        locales.AgregarImpuestoLocalTrasladado("CEDULAR", 3, 30)
        Complementos.AgregarComplemento(locales)
    End Sub

    ''' <summary>
    ''' From the emisor RFC to the final ||, this string is the same as the CFD 2.2 one; only the
    ''' comprobante part differs.
    ''' </summary>
    Private Const Esperada As String = "||3.2|2012-03-01T10:30:00|ingreso|PAGO EN UNA SOLA EXHIBICION|CONTADO|1000|10|1.00|MXN|1050|EFECTIVO|MONTERREY NL|1234|FF01|2012-01-15T09:00:00|500" &
        "|AAA010101AAA|EMPRESA SA|REFORMA|100|2|JUAREZ|CENTRO|ESQUINA|CUAUHTEMOC|DF|MEXICO|06600|CALLE 5|10|B|OBISPADO|MTY|PARQUE|MONTERREY|NL|MEXICO|64000|REGIMEN GENERAL" &
        "|BBB010101BBB|CLIENTE SA|CALLE 1|1|A|COL|LOC|REF|MUN|EDO|MEXICO|01000" &
        "|2|PIEZA|P001|PRODUCTO|250|500|10 47 3807|2012-02-10|NUEVO LAREDO|1|SERVICIO|RENTA|300|300|123456" &
        "|1|CURSO|C01|COLEGIATURA|200|200|1.0|JUAN PEREZ|PEGJ800101HDFRRN09|Primaria|RVOE1|CCC010101CCC" &
        "|ISR|100|100|IVA|16|160|160|1.1|0123|2011-05-01|LEYENDA|1.0|compra|1.0|20|30|ISH|2|20|CEDULAR|3|30||"

    <Fact>
    Public Sub CadenaYXMLDelComprobanteCompleto()
        Dim cfdi As New CFDI32
        Dim cadena = cfdi.CrearCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos)
        Assert.Equal(Esperada, cadena)
        Dim sello = Sellar(cadena)
        Dim ruta = Temporal(".xml")
        Assert.True(cfdi.CrearXML(sello, Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos, ruta))
        RevisarXML(ruta, "3.2", sello, "LEYENDA")
    End Sub

    ''' <summary>Writes the full invoice, sealed with the test key, and returns the seal.</summary>
    Friend Function EscribirFactura(ByVal ruta As String) As String
        ' TimbreFiscalTests calls this on a new CFDI32Tests, whose constructor fills the six
        ' nodes. Each call builds its own CFDI32, so the seal returned is the one the written file
        ' carries.
        Dim cfdi As New CFDI32
        Dim sello = Sellar(cfdi.CrearCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos))
        cfdi.CrearXML(sello, Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos, ruta)
        ' TimbreFiscalTests compares this seal with the stamp's selloCFD and with the seal inside
        ' its SAT chain.
        Return sello
    End Function

    <Fact>
    Public Sub ReglasDeLasSobrecargasYErrores()
        ' The empty Receptor32, Conceptos32 and Complementos32 give the codes 2301, 2401 and 2501.
        RevisarReglas(New CFDI32, Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos, Esperada, New Receptor32, New Conceptos32, New Complementos32)
        Dim otro As New Emisor32
        Falla("2201", Sub() otro.Nuevo("AAA0101", New Emisor32.RegimenFiscal32, "X"))
        ' A Comprobante whose Nuevo stopped at its tipoDeComprobante keeps that type unset.
        Dim sinTipo As New Comprobante32
        ' The value 5 is forced into opTipoDeComprobante by CType, and Nuevo answers it with 2118.
        ' The emisor, receptor and conceptos used below are the valid ones, so only the type is at
        ' fault.
        Falla("2118", Sub() sinTipo.Nuevo(Date.Now, "PAGO", CType(5, Comprobante32.opTipoDeComprobante), "30001000000200000293", "", 1, 1, "EFECTIVO", "MTY"))
        ' Both builders check the type again: CrearCadena fails with 2103 and CrearXML with 2104,
        ' each through the overload that takes only conceptos.
        Falla("2103", Sub() Call New CFDI32().CrearCadena(sinTipo, Emisor, Receptor, Conceptos))
        Falla("2104", Sub() Call New CFDI32().CrearXML("x", sinTipo, Emisor, Receptor, Conceptos, Temporal(".xml")))
    End Sub

End Class
