''' <summary>
''' Collects invoices for a monthly report and writes them as a pipe-delimited text file.
''' AgregarFactura validates each invoice, normalizes its text and amounts, and appends it to the
''' shared index list. CrearReporteMensual then walks that list in insertion order and writes one
''' line per invoice. At least one AgregarFactura call must come before CrearReporteMensual, which
''' otherwise throws. The list is never emptied, so each report call rewrites every invoice added so
''' far.
''' </summary>
Public Class ReporteMensualCFD
Implements iReporteMensualCFD

    ''' <summary>
    ''' Stored and written as their integer values: cancelado is 0 and vigente is 1.
    ''' </summary>
    Enum opEstado : cancelado : vigente : End Enum
    ''' <summary>
    ''' ingreso is 0, egreso is 1 and traslado is 2; the report writes them as I, E and T.
    ''' </summary>
    Enum opTipoComprobante : ingreso : egreso : traslado : End Enum

#Region "Variables"
    ''' <summary>
    ''' Boxed resReporteMensual values in the order they were added; the first one's fecha names the
    ''' report file.
    ''' </summary>
    Private index As ArrayList
#End Region

#Region "Estructuras"
    ''' <summary>
    ''' One validated invoice as it will be written: rfc and serie trimmed and uppercased, amounts
    ''' rounded to two decimals, and both enums held as integers.
    ''' </summary>
    Structure resReporteMensual
        Dim rfc As String
        Dim serie As String
        Dim folio As String
        Dim noAprobacion As Integer
        Dim anoAprobacion As Integer
        Dim fecha As Date
        Dim total As Double
        Dim iva As Double
        Dim estado As Integer
        Dim comprobante As Integer
    End Structure
#End Region

#Region "Constructores"
    Public Sub New()
        index = New ArrayList
    End Sub
#End Region

#Region "Metodos"

    ''' <summary>
    ''' Each failed check throws an ArgumentException with its own error number, so an invalid
    ''' invoice never reaches the list. The two branches below differ only in how serie is stored.
    ''' </summary>
    Public Sub AgregarFactura(ByVal RfcReceptor As String, ByVal Folio As String, ByVal noAprobacion As Integer, ByVal anoAprobacion As Integer, ByVal fecha As Date, ByVal total As Double, ByVal IVA As Double, ByVal estado As opEstado, ByVal comprobante As opTipoComprobante, Optional ByVal serie As String = "") Implements iReporteMensualCFD.AgregarFactura

        ' Only trimmed lengths of 12 or 13 pass; an RFC of 11 or of 14 characters throws error
        ' 1701.
        If Trim(RfcReceptor.ToUpper).Length = 12 Or Trim(RfcReceptor.ToUpper).Length = 13 Then
            ' A non-blank serie is stored trimmed and uppercased. The Else branch stores an empty
            ' serie instead, which the report writes as an empty field.
            If Trim(serie.ToUpper) <> "" Then
                If Trim(Folio).Length >= 1 Then
                    If IsDate(fecha) Then
                        ' An enum parameter can still carry any integer, so a value such as
                        ' CType(2, opEstado) fails here with error 1705.
                        If estado = opEstado.cancelado Or estado = opEstado.vigente Then
                            Dim resFactura As New resReporteMensual

                            resFactura.rfc = Trim(RfcReceptor.ToUpper)
                            resFactura.serie = Trim(serie.ToUpper)
                            resFactura.folio = Trim(Folio)
                            resFactura.noAprobacion = noAprobacion
                            resFactura.anoAprobacion = anoAprobacion
                            resFactura.fecha = fecha
                            ' FormatNumber gives text with two decimals, which is converted back
                            ' to Double on assignment, so a total of 10.456 is stored as 10.46.
                            resFactura.total = FormatNumber(total, 2)
                            resFactura.iva = FormatNumber(IVA, 2)
                            resFactura.estado = estado
                            resFactura.comprobante = comprobante

                            index.Add(resFactura)
                        Else : Throw New ArgumentException("Error 1705: El estado del comprobante para el Reporte Mensual debe ser entre 0 y 1")
                        End If
                    Else
                         Throw New ArgumentException("Error 1704: El campo fecha para el Reporte Mensual debe ser de tipo date/time")
                    End If
                Else
                    Throw New ArgumentException("Error 1703: El campo folio para el Reporte Mensual debe contener como mínimo un caracter")
                End If
            Else
                If Trim(Folio).Length >= 1 Then
                   If IsDate(fecha) Then
                      If estado = opEstado.cancelado Or estado = opEstado.vigente Then
                         Dim resFactura As New resReporteMensual

                         resFactura.rfc = Trim(RfcReceptor.ToUpper)
                         resFactura.serie = ""
                         resFactura.folio = Trim(Folio)
                         resFactura.noAprobacion = noAprobacion
                         resFactura.anoAprobacion = anoAprobacion
                         resFactura.fecha = fecha
                         resFactura.total = FormatNumber(total, 2)
                         resFactura.iva = FormatNumber(IVA, 2)
                         resFactura.estado = estado
                         resFactura.comprobante = comprobante

                         index.Add(resFactura)
                      Else : Throw New ArgumentException("Error 1705: El estado del comprobante para el Reporte Mensual debe ser entre 0 y 1")
                      End If
                   Else
                      Throw New ArgumentException("Error 1704: El campo fecha para el Reporte Mensual debe ser de tipo date/time")
                   End If
                Else
                   Throw New ArgumentException("Error 1703: El campo folio para el Reporte Mensual debe contener como mínimo un caracter")
                End If
         End If
      Else
         Throw New ArgumentException("Error 1701: El campo rfc para el Reporte Mensual debe contener como mínimo doce caracteres")
      End If
   End Sub

   ''' <summary>
   ''' Returns True once every invoice is written. An empty list throws 1801 and a folder that does
   ''' not exist throws 1802, both before any file is opened. An existing report with the same name
   ''' is overwritten.
   ''' </summary>
   Public Function CrearReporteMensual(ByVal RfcEmisor As String, ByVal RutaCarpetaReporte As String) As Boolean Implements iReporteMensualCFD.CrearReporteMensual
      If index.Count > 0 Then
         If IO.Directory.Exists(Trim(RutaCarpetaReporte)) Then
            ' The report is named as the tax authority names it: 1, the issuer's RFC, then the month
            ' and year of the invoices reported (those of the first one added).
            Dim sw As New IO.StreamWriter(IO.Path.Combine(Trim(RutaCarpetaReporte), "1" & Trim(RfcEmisor).ToUpper & Format(CType(index(0), resReporteMensual).fecha, "MMyyyy") & ".txt"))
            Dim linea As String
            Dim _resReporteMensual As resReporteMensual

            For i As Integer = 0 To index.Count - 1
               _resReporteMensual = CType(index(i), resReporteMensual)

               ' Each line is |rfc|serie|folio|approval|date|total|iva|estado|type|||| and the
               ' last four fields are always empty.
               linea = "|"

               linea = linea & _resReporteMensual.rfc & "|"
               If _resReporteMensual.serie <> "" Then
                  linea = linea & _resReporteMensual.serie & "|"
               Else
                  linea = linea & "|"
               End If
               linea = linea & _resReporteMensual.folio & "|"
               ' Year and number are joined with no separator, so anoAprobacion 12 and
               ' noAprobacion 345 give 12345.
               linea = linea & _resReporteMensual.anoAprobacion & _resReporteMensual.noAprobacion & "|"
               linea = linea & Format(_resReporteMensual.fecha, "dd/MM/yyyy HH:mm:ss") & "|"
               ' Doubles are concatenated in their default text form for the current culture, so
               ' 10.5 is written as 10.5, not 10.50.
               linea = linea & _resReporteMensual.total & "|"
               linea = linea & _resReporteMensual.iva & "|"
               linea = linea & _resReporteMensual.estado & "|"

               ' Any value other than ingreso or egreso, traslado included, is written as T.
               If _resReporteMensual.comprobante = opTipoComprobante.ingreso Then
                  linea = linea & "I||||"
               Else
                  If _resReporteMensual.comprobante = opTipoComprobante.egreso Then
                     linea = linea & "E||||"
                  Else
                     linea = linea & "T||||"
                  End If
               End If

               sw.WriteLine(linea)
            Next

            ' Closing flushes the buffered lines to disk; the file is incomplete until then.
            sw.Close()
            Return True
         Else : Throw New ArgumentException("Error 1802: La ruta de destino para el Reporte Mensual no existe y no ha sido posible crear el directorio")
         End If
      Else
         Throw New ArgumentException("Error 1801: Para generar el reporte mensual debe existir por lo menos una factura a reportar")
      End If
   End Function
#End Region

End Class
