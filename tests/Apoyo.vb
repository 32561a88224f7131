Imports System.Xml

''' <summary>
''' Test data, temporary paths and checks shared by the tests.
''' </summary>
Friend Module Apoyo

    Friend Const Password As String = "12345678a"

    Friend Function Dato(ByVal nombre As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", nombre)
    End Function

    Friend Function Temporal(ByVal extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>The action throws an exception whose message carries the coded error.</summary>
    Friend Sub Falla(ByVal codigo As String, ByVal accion As Action)
        Dim ex = Assert.ThrowsAny(Of Exception)(accion)
        Assert.Contains("Error " & codigo & ":", ex.Message)
    End Sub

    ''' <summary>Amounts and dates are written with the current culture; the tests fix it.</summary>
    Friend Sub CulturaFija()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub

    Friend Function Sellar(ByVal cadena As String) As String
        Return New Utils().CrearSello(cadena, Dato("prueba.key"), Password, Utils.opEncriptacion.SHA1)
    End Function

    ''' <summary>The first element of that local name, or Nothing.</summary>
    Friend Function Nodo(ByVal documento As XmlDocument, ByVal nombre As String) As XmlElement
        Return CType(documento.SelectSingleNode("//*[local-name()='" & nombre & "']"), XmlElement)
    End Function

    Friend Function Cargar(ByVal ruta As String) As XmlDocument
        Dim documento As New XmlDocument
        documento.Load(ruta)
        Return documento
    End Function

    ''' <summary>
    ''' Checks a written invoice: the root and its version, the seal, and each node the full
    ''' tests fill (iedu, the three complements, the taxes with their totals).
    ''' </summary>
    Friend Sub RevisarXML(ByVal ruta As String, ByVal version As String, ByVal sello As String, ByVal leyenda As String)
        Dim documento = Cargar(ruta)
        Dim raiz = documento.DocumentElement
        Assert.Equal("Comprobante", raiz.LocalName)
        Assert.Equal(version, raiz.GetAttribute("version"))
        Assert.Equal(sello, raiz.GetAttribute("sello"))
        Assert.Equal("JUAN PEREZ", Nodo(documento, "instEducativas").GetAttribute("nombreAlumno"))
        Assert.Equal(leyenda, Nodo(documento, "Donatarias").GetAttribute("leyenda"))
        Assert.Equal("compra", Nodo(documento, "Divisas").GetAttribute("tipoOperacion"))
        Assert.Equal("20", Nodo(documento, "ImpuestosLocales").GetAttribute("TotaldeRetenciones"))
        Dim impuestos = Nodo(documento, "Impuestos")
        Assert.Equal("100", impuestos.GetAttribute("totalImpuestosRetenidos"))
        Assert.Equal("160", impuestos.GetAttribute("totalImpuestosTrasladados"))
    End Sub

    ''' <summary>The fixed leyenda that CFD 2.0 and CFDI 3.0 write for the donat complement.</summary>
    Friend Const LeyendaDonat As String = "Este comprobante ampara un donativo, el cual será destinado por la donataria a los fines propios de su objeto social. En el caso de que los bienes donados hayan sido deducidos previamente para los efectos del impuesto sobre la renta, este donativo no es deducible. La reproducción no autorizada de este comprobante constituye un delito en los términos de las disposiciones fiscales."

    ''' <summary>
    ''' The rules every builder shares, reached late-bound as a COM client would: the overloads
    ''' without Impuestos or Complementos leave those parts out of both outputs, and the checked
    ''' mistakes give their codes. The last three nodes are new ones, never filled.
    ''' </summary>
    Friend Sub RevisarReglas(ByVal cfd As Object, ByVal c As Object, ByVal e As Object, ByVal r As Object, ByVal conceptos As Object, ByVal complementos As Object, ByVal impuestos As Object, ByVal esperada As String, ByVal receptorVacio As Object, ByVal conceptosVacios As Object, ByVal complementosVacios As Object)
        Dim impuestosEnCadena = "|ISR|100|100|IVA|16|160|160"
        Assert.Equal(esperada.Replace(impuestosEnCadena, ""), cfd.CrearCadena(c, e, r, conceptos, complementos))
        Assert.Equal(esperada.Substring(0, esperada.IndexOf(impuestosEnCadena) + impuestosEnCadena.Length) & "||", cfd.CrearCadena(c, e, r, conceptos, impuestos))
        Dim ruta = Temporal(".xml")
        cfd.CrearXML("x", c, e, r, conceptos, complementos, ruta)
        Assert.Null(Nodo(Cargar(ruta), "Traslado"))
        Assert.NotNull(Nodo(Cargar(ruta), "Divisas"))
        cfd.CrearXML("x", c, e, r, conceptos, impuestos, ruta)
        Assert.Null(Nodo(Cargar(ruta), "Complemento"))
        Assert.NotNull(Nodo(Cargar(ruta), "Traslado"))
        Falla("2600", Sub() cfd.CrearXML("", c, e, r, conceptos, ruta))
        Falla("2301", Sub() cfd.CrearCadena(c, e, receptorVacio, conceptos))
        Falla("2401", Sub() cfd.CrearCadena(c, e, r, conceptosVacios))
        Falla("2501", Sub() cfd.CrearCadena(c, e, r, conceptos, complementosVacios))
    End Sub

End Module
