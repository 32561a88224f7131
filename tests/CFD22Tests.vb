Imports evvizo.xml.com.CFD22

Public Class CFD22Tests

    Private Comprobante As New Comprobante22
    Private Emisor As New Emisor22
    Private Receptor As New Receptor22
    Private Conceptos As New Conceptos22
    Private Impuestos As New Impuestos22
    Private Complementos As New Complementos22

    ''' <summary>Every node filled once: each kind of concept child, each complement, both taxes.</summary>
    Public Sub New()
        CulturaFija()
        ' Traced into the chain: A|15|2012-03-01T10:30:00|12345|2011 lead, then ingreso, the
        ' payment text and CONTADO|1000|10|1.00|MXN|1050. Last come EFECTIVO|MONTERREY
        ' NL|1234|FF01|B|2012-01-15T09:00:00|500. "PRONTO PAGO", "MIIBcert" and the 20-digit
        ' number are left out.
        Comprobante.Nuevo("15", "A", 12345, 2011, "30001000000200000293", #3/1/2012 10:30:00 AM#, "PAGO EN UNA SOLA EXHIBICION", Comprobante22.opTipoDeComprobante.ingreso, 1000, 1050, "EFECTIVO", "MONTERREY NL", "FF01", "B", #1/15/2012 9:00:00 AM#, 500, "MXN", "1.00", "1234", "CONTADO", 10, "PRONTO PAGO", "MIIBcert")
        Dim regimen As New Emisor22.RegimenFiscal22
        regimen.AgregarRegimen("REGIMEN GENERAL")
        ' The regime is passed here but written last in the emisor part, after both addresses:
        ' ...|NL|MEXICO|64000|REGIMEN GENERAL.
        Emisor.Nuevo("aaa010101aaa", regimen, "EMPRESA SA")
        Dim fiscal As New Emisor22.DomicilioFiscal22
        ' The fiscal address goes in through its own object. The chain orders it as
        ' REFORMA|100|2|JUAREZ|CENTRO|ESQUINA|CUAUHTEMOC|DF|MEXICO|06600, the same run CFD 2.0
        ' builds from Emisor.Nuevo.
        fiscal.Nuevo("REFORMA", "CUAUHTEMOC", "DF", "MEXICO", "06600", "100", "2", "JUAREZ", "CENTRO", "ESQUINA")
        Emisor.EstablecerDomicilioFiscal(fiscal)
        Dim expedido As New Emisor22.ExpedidoEn22
        expedido.Nuevo("MEXICO", "CALLE 5", "10", "B", "OBISPADO", "MTY", "PARQUE", "MONTERREY", "NL", "64000")
        Emisor.EstablecerExpedidoEn(expedido)
        Receptor.Nuevo("BBB010101BBB", "CLIENTE SA")
        Dim domicilio As New Receptor22.Domicilio22
        domicilio.Nuevo("MEXICO", "CALLE 1", "1", "A", "COL", "LOC", "REF", "MUN", "EDO", "01000")
        ' The name follows the RFC in the chain. The address set here, with MEXICO moved to just
        ' before 01000, gives the same receptor part as CFD 2.0.
        Receptor.EstablecerDomicilio(domicilio)
        Dim aduana As New Conceptos22.InformacionAduanera22
        aduana.AgregarPedimento("10 47 3807", #2/10/2012#, "NUEVO LAREDO")
        Conceptos.AgregarConcepto(2, "PIEZA", "P001", "PRODUCTO", 250, 500, aduana)
        Dim predial As New Conceptos22.CuentaPredial22
        predial.Nuevo("123456")
        Conceptos.AgregarConcepto(1, "SERVICIO", "RENTA", 300, 300, predial)
        Dim escuela As New Conceptos22.InstitucionEducativa22
        escuela.Nuevo("JUAN PEREZ", "PEGJ800101HDFRRN09", Conceptos22.InstitucionEducativa22.opnivelEducativo.Primaria, "RVOE1", "CCC010101CCC")
        Conceptos.AgregarConcepto(1, "CURSO", "C01", "COLEGIATURA", 200, 200, escuela)
        Impuestos.AgregarImpuestosRetenidos(Impuestos22.opRetencion.ISR, 100)
        Impuestos.AgregarImpuestosTrasladados(Impuestos22.opTraslado.IVA, 16, 160)
        Dim donat As New Complementos22.Donatarias22
        ' Unlike in 2.0, this complement takes its leyenda as an argument, and it is written as
        ' 1.1|0123|2011-05-01|LEYENDA.
        donat.Nuevo("0123", #5/1/2011#, "LEYENDA")
        Complementos.AgregarComplemento(donat)
        Dim divisas As New Complementos22.Divisas22
        divisas.Nuevo(Complementos22.Divisas22.optipoOperacion.compra)
        Complementos.AgregarComplemento(divisas)
        Dim locales As New Complementos22.ImpuestosLocales22
        locales.AgregarImpuestoLocalRetenido("ISH", 2, 20)
        locales.AgregarImpuestoLocalTrasladado("CEDULAR", 3, 30)
        Complementos.AgregarComplemento(locales)
    End Sub

    ''' <summary>
    ''' Apart from the extra comprobante fields and the regime, this chain keeps the CFD 2.0 order:
    ''' taxes before complements, opened and closed by ||.
    ''' </summary>
    Private Const Esperada As String = "||2.2|A|15|2012-03-01T10:30:00|12345|2011|ingreso|PAGO EN UNA SOLA EXHIBICION|CONTADO|1000|10|1.00|MXN|1050|EFECTIVO|MONTERREY NL|1234|FF01|B|2012-01-15T09:00:00|500" &
        "|AAA010101AAA|EMPRESA SA|REFORMA|100|2|JUAREZ|CENTRO|ESQUINA|CUAUHTEMOC|DF|MEXICO|06600|CALLE 5|10|B|OBISPADO|MTY|PARQUE|MONTERREY|NL|MEXICO|64000|REGIMEN GENERAL" &
        "|BBB010101BBB|CLIENTE SA|CALLE 1|1|A|COL|LOC|REF|MUN|EDO|MEXICO|01000" &
        "|2|PIEZA|P001|PRODUCTO|250|500|10 47 3807|2012-02-10|NUEVO LAREDO|1|SERVICIO|RENTA|300|300|123456" &
        "|1|CURSO|C01|COLEGIATURA|200|200|1.0|JUAN PEREZ|PEGJ800101HDFRRN09|Primaria|RVOE1|CCC010101CCC" &
        "|ISR|100|100|IVA|16|160|160|1.1|0123|2011-05-01|LEYENDA|1.0|compra|1.0|20|30|ISH|2|20|CEDULAR|3|30||"

    <Fact>
    Public Sub CadenaYXMLDelComprobanteCompleto()
        Dim cfdi As New CFD22
        Dim cadena = cfdi.CrearCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos)
        Assert.Equal(Esperada, cadena)
        Dim sello = Sellar(cadena)
        Dim ruta = Temporal(".xml")
        Assert.True(cfdi.CrearXML(sello, Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos, ruta))
        ' The donat leyenda checked here is the one passed to Nuevo, not LeyendaDonat.
        RevisarXML(ruta, "2.2", sello, "LEYENDA")
    End Sub

    <Fact>
    Public Sub ReglasDeLasSobrecargasYErrores()
        RevisarReglas(New CFD22, Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos, Esperada, New Receptor22, New Conceptos22, New Complementos22)
        Dim otro As New Emisor22
        ' With an empty regime object, the seven-character RFC gives 2201.
        Falla("2201", Sub() otro.Nuevo("AAA0101", New Emisor22.RegimenFiscal22, "X"))
    End Sub

End Class
