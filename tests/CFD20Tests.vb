Imports evvizo.xml.com.CFD20

Public Class CFD20Tests

    Private Comprobante As New Comprobante20
    Private Emisor As New Emisor20
    Private Receptor As New Receptor20
    Private Conceptos As New Conceptos20
    Private Impuestos As New Impuestos20
    Private Complementos As New Complementos20

    ''' <summary>Every node filled once: each kind of concept child, each complement, both taxes.</summary>
    Public Sub New()
        CulturaFija()
        ' The chain starts ||2.0|A|15|2010-03-01T10:30:00|12345|2009. The "A" comes before the
        ' "15" even though Nuevo takes it later, and "MIIBcert", "PRONTO PAGO", "EFECTIVO" and the
        ' 20-digit number never reach the chain.
        Comprobante.Nuevo("15", #3/1/2010 10:30:00 AM#, 12345, 2009, "PAGO EN UNA SOLA EXHIBICION", Comprobante20.opTipoDeComprobante.ingreso, 1000, 1050, "30001000000200000293", "A", "MIIBcert", "CONTADO", 10, "PRONTO PAGO", "EFECTIVO")
        ' The RFC comes out upper-cased, and the chain moves the last five arguments (100, 2,
        ' JUAREZ, CENTRO, ESQUINA) to just after the street REFORMA.
        Emisor.Nuevo("aaa010101aaa", "EMPRESA SA", "REFORMA", "CUAUHTEMOC", "DF", "MEXICO", "06600", "100", "2", "JUAREZ", "CENTRO", "ESQUINA")
        Dim expedido As New Emisor20.ExpedidoEn20
        ' Its first argument, MEXICO, is written just before 64000, at the end of this address in
        ' the chain.
        expedido.Nuevo("MEXICO", "CALLE 5", "10", "B", "OBISPADO", "MTY", "PARQUE", "MONTERREY", "NL", "64000")
        Emisor.EstablecerExpedidoEn(expedido)
        ' Here too MEXICO, the second argument, lands just before 01000, while CLIENTE SA follows
        ' the RFC.
        Receptor.Nuevo("BBB010101BBB", "MEXICO", "CLIENTE SA", "CALLE 1", "1", "A", "COL", "LOC", "REF", "MUN", "EDO", "01000")
        Dim aduana As New Conceptos20.InformacionAduanera20
        aduana.AgregarPedimento("10 47 3807", #2/10/2010#, "NUEVO LAREDO")
        ' A concept's own fields come first, then its child: the pedimento is written as 10 47
        ' 3807|2010-02-10|NUEVO LAREDO, with its date and no time.
        Conceptos.AgregarConcepto(2, "PIEZA", "P001", "PRODUCTO", 250, 500, aduana)
        Dim predial As New Conceptos20.CuentaPredial20
        predial.Nuevo("123456")
        Conceptos.AgregarConcepto(1, "SERVICIO", "RENTA", 300, 300, predial)
        Dim escuela As New Conceptos20.InstitucionEducativa20
        ' This child is written with 1.0 ahead of its fields, and the level by its enum name,
        ' Primaria.
        escuela.Nuevo("JUAN PEREZ", "PEGJ800101HDFRRN09", Conceptos20.InstitucionEducativa20.opnivelEducativo.Primaria, "RVOE1", "CCC010101CCC")
        Conceptos.AgregarConcepto(1, "CURSO", "C01", "COLEGIATURA", 200, 200, escuela)
        Impuestos.AgregarImpuestosRetenidos(Impuestos20.opRetencion.ISR, 100)
        ' Each tax is followed by its group total, giving ISR|100|100 and IVA|16|160|160;
        ' RevisarXML reads these totals back as 100 and 160.
        Impuestos.AgregarImpuestosTrasladados(Impuestos20.opTraslado.IVA, 16, 160)
        Dim donat As New Complementos20.Donatarias20
        donat.Nuevo("0123", #5/1/2009#)
        Complementos.AgregarComplemento(donat)
        Dim divisas As New Complementos20.Divisas20
        divisas.Nuevo(Complementos20.Divisas20.optipoOperacion.compra)
        Complementos.AgregarComplemento(divisas)
        Dim locales As New Complementos20.ImpuestosLocales20
        ' The complement writes its totals 20 and 30 before the two entries, giving
        ' 1.0|20|30|ISH|2|20|CEDULAR|3|30.
        locales.AgregarImpuestoLocalRetenido("ISH", 2, 20)
        locales.AgregarImpuestoLocalTrasladado("CEDULAR", 3, 30)
        Complementos.AgregarComplemento(locales)
    End Sub

    ''' <summary>
    ''' Taxes come before complements in the chain, even though CrearCadena takes Complementos
    ''' first. RevisarReglas cuts and removes the run |ISR|100|100|IVA|16|160|160 found in this
    ''' string.
    ''' </summary>
    Private Const Esperada As String = "||2.0|A|15|2010-03-01T10:30:00|12345|2009|ingreso|PAGO EN UNA SOLA EXHIBICION|CONTADO|1000|10|1050" &
        "|AAA010101AAA|EMPRESA SA|REFORMA|100|2|JUAREZ|CENTRO|ESQUINA|CUAUHTEMOC|DF|MEXICO|06600|CALLE 5|10|B|OBISPADO|MTY|PARQUE|MONTERREY|NL|MEXICO|64000" &
        "|BBB010101BBB|CLIENTE SA|CALLE 1|1|A|COL|LOC|REF|MUN|EDO|MEXICO|01000" &
        "|2|PIEZA|P001|PRODUCTO|250|500|10 47 3807|2010-02-10|NUEVO LAREDO|1|SERVICIO|RENTA|300|300|123456" &
        "|1|CURSO|C01|COLEGIATURA|200|200|1.0|JUAN PEREZ|PEGJ800101HDFRRN09|Primaria|RVOE1|CCC010101CCC" &
        "|ISR|100|100|IVA|16|160|160|1.0|0123|2009-05-01|" & LeyendaDonat & "|1.0|compra|1.0|20|30|ISH|2|20|CEDULAR|3|30||"

    <Fact>
    Public Sub CadenaYXMLDelComprobanteCompleto()
        Dim cfdi As New CFD20
        Dim cadena = cfdi.CrearCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos)
        Assert.Equal(Esperada, cadena)
        Dim sello = Sellar(cadena)
        Dim ruta = Temporal(".xml")
        Assert.True(cfdi.CrearXML(sello, Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos, ruta))
        RevisarXML(ruta, "2.0", sello, LeyendaDonat)
    End Sub

    <Fact>
    Public Sub ReglasDeLasSobrecargasYErrores()
        ' The fresh, empty nodes in the last three places give the codes 2301, 2401 and 2501.
        RevisarReglas(New CFD20, Comprobante, Emisor, Receptor, Conceptos, Complementos, Impuestos, Esperada, New Receptor20, New Conceptos20, New Complementos20)
        Dim otro As New Emisor20
        ' Nuevo itself rejects the seven-character RFC with 2201, before any builder runs.
        Falla("2201", Sub() otro.Nuevo("AAA0101", "X", "C", "M", "E", "P", "06600"))
    End Sub

End Class
