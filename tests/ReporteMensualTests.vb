Public Class ReporteMensualTests

    <Fact>
    Public Sub EscribeElReporteDelMes()
        CulturaFija()
        Dim reporte As New ReporteMensualCFD
        reporte.AgregarFactura("bbb010101bbb", "15", 12345, 2010, #3/5/2011 10:30:00 AM#, 1160.5, 160, ReporteMensualCFD.opEstado.vigente, ReporteMensualCFD.opTipoComprobante.ingreso, "a")
        reporte.AgregarFactura("CCC010101CCC1", "16", 12345, 2010, #3/20/2011 6:05:09 PM#, 116, 16, ReporteMensualCFD.opEstado.cancelado, ReporteMensualCFD.opTipoComprobante.egreso)
        Dim carpeta = Temporal("")
        Directory.CreateDirectory(carpeta)
        Assert.True(reporte.CrearReporteMensual(" aaa010101aaa ", carpeta))
        ' The file name is 1, then the trimmed, upper-cased RFC, then 032011, which matches the
        ' March 2011 dates of both invoices.
        Assert.Equal({"|BBB010101BBB|A|15|201012345|05/03/2011 10:30:00|1160.5|160|1|I||||",
                      "|CCC010101CCC1||16|201012345|20/03/2011 18:05:09|116|16|0|E||||"},
                     File.ReadAllLines(Path.Combine(carpeta, "1AAA010101AAA032011.txt")))
    End Sub

    <Fact>
    Public Sub ErroresDelReporte()
        Dim reporte As New ReporteMensualCFD
        Falla("1801", Sub() reporte.CrearReporteMensual("AAA010101AAA", Path.GetTempPath()))
        reporte.AgregarFactura("BBB010101BBB", "15", 1, 2010, Date.Now, 1, 0, ReporteMensualCFD.opEstado.vigente, ReporteMensualCFD.opTipoComprobante.ingreso)
        Falla("1802", Sub() reporte.CrearReporteMensual("AAA010101AAA", Temporal("")))
        Falla("1701", Sub() reporte.AgregarFactura("BBB0101", "15", 1, 2010, Date.Now, 1, 0, ReporteMensualCFD.opEstado.vigente, ReporteMensualCFD.opTipoComprobante.ingreso))
        Falla("1703", Sub() reporte.AgregarFactura("BBB010101BBB", " ", 1, 2010, Date.Now, 1, 0, ReporteMensualCFD.opEstado.vigente, ReporteMensualCFD.opTipoComprobante.ingreso))
    End Sub

End Class
