' Turns filled-in Comprobante30, Emisor30, Receptor30 and Conceptos30 objects, with optional
' Impuestos30 and Complementos30, into either an XML document or the pipe-delimited cadena. Each
' public overload runs a fixed chain of verificar functions that throw on the first bad field,
' creates empty Impuestos30 or Complementos30 objects for the parts it was not given, and then
' calls CFDiaXML or CFDiaCadena, passing Habilitar_Impuestos to say whether taxes are emitted.
' CrearXML deletes any file at Ruta and hands the bytes from CFDiaXML, together with Ruta, to
' CrearArchivo; CrearCadena returns the string from CFDiaCadena directly. The two builders walk
' the same objects section by section and apply the same skip rules for empty values to the fields
' they share.
Imports System.Xml

Partial Public Class CFDI30
    Implements iCFD30

    ''' <summary>
    ''' Crea el documento electrónico XML
    ''' </summary>
    ''' <param name="SelloDigital">Sello Digital</param>
    ''' <param name="Comprobante">Nodo principal del CFDI</param>
    ''' <param name="Emisor">Entidad emisora del CFDI</param>
    ''' <param name="Receptor">Entidad receptora del CFDI</param>
    ''' <param name="Conceptos">Conceptos del CFDI</param>
    ''' <param name="Impuestos">Impuesto</param>
    ''' <param name="Ruta">Ruta del archivo primario</param>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30, ByVal Impuestos As Impuestos30, ByVal Ruta As String) As Boolean Implements iCFD30.CrearXML
        ' Variant with explicit taxes and no complements: an empty Complementos30 is passed, so no
        ' complement namespace or element is written, and Habilitar_Impuestos is True. Conceptos
        ' is not checked on this path, so zero concepts produce an empty cfdi:Conceptos element.
        If FiltroCadena(SelloDigital, 1).Length >= 1 Then
            ' The sello is tested first, then the verificar functions, which throw their own
            ' numbered errors (210x, 220x, 230x) at the first bad field, so those messages are
            ' what a caller normally sees.
            If verificarComprobante(Comprobante) = True Then
                If verificarEmisor(Emisor) = True Then
                    If verificarReceptor(Receptor) = True Then
                        Dim Complementos As New Complementos30
                        ' Any existing file at Ruta is deleted before the XML is built, so if
                        ' CFDiaXML or CrearArchivo throws afterwards the old file is already gone.
                        If IO.File.Exists(Ruta) Then IO.File.Delete(Ruta)
                        ' The bytes from CFDiaXML are handed straight to CrearArchivo together
                        ' with Ruta.
                        CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos), Ruta)
                        ' Success returns True; every failure on this path surfaces as an
                        ' exception rather than False.
                        Return True
                    Else  'VALIDACIONES EN EL RECEPTOR
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else        'VALIDACIONES EN EL EMISOR
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else            'VALIDACIONES EN EL COMPROBANTE
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else                'VALIDACIONES EN EL SELLO DIGITAL
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function

    ''' <summary>
    ''' Crea el documento electrónico XML
    ''' </summary>
    ''' <param name="SelloDigital">Sello Digital</param>
    ''' <param name="Comprobante">Nodo principal del CFDI</param>
    ''' <param name="Emisor">Entidad emisora del CFDI</param>
    ''' <param name="Receptor">Entidad receptora del CFDI</param>
    ''' <param name="Conceptos">Conceptos del CFDI</param>
    ''' <param name="Ruta">Ruta del archivo primario</param>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30, ByVal Ruta As String) As Boolean Implements iCFD30.CrearXML
        ' Variant without taxes: a fresh Impuestos30 and Complementos30 are created and
        ' Habilitar_Impuestos is False, so the cfdi:Impuestos element is written with no
        ' attributes or children.
        If FiltroCadena(SelloDigital, 1).Length >= 1 Then
            If verificarComprobante(Comprobante) = True Then
                If verificarEmisor(Emisor) = True Then
                    If verificarReceptor(Receptor) = True Then
                        Dim Impuestos As New Impuestos30
                        Dim Complementos As New Complementos30
                        If IO.File.Exists(Ruta) Then IO.File.Delete(Ruta)
                        ' False suppresses tax output even though an Impuestos30 object is passed.
                        CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos), Ruta)
                        Return True
                    Else  'VALIDACIONES EN EL RECEPTOR
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else        'VALIDACIONES EN EL EMISOR
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else            'VALIDACIONES EN EL COMPROBANTE
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else                'VALIDACIONES EN EL SELLO DIGITAL
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function

    ''' <summary>
    ''' Crea el documento electrónico XML
    ''' </summary>
    ''' <param name="SelloDigital">Sello Digital</param>
    ''' <param name="Comprobante">Nodo principal del CFDI</param>
    ''' <param name="Emisor">Entidad emisora del CFDI</param>
    ''' <param name="Receptor">Entidad receptora del CFDI</param>
    ''' <param name="Conceptos">Conceptos del CFDI</param>
    ''' <param name="Complementos">Complementos para el CFDI</param>
    ''' <param name="Impuestos">Impuestos</param>
    ''' <param name="Ruta">Ruta del archivo primario</param>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30, ByVal Complementos As Complementos30, ByVal Impuestos As Impuestos30, ByVal Ruta As String) As Boolean Implements iCFD30.CrearXML
        ' Variant with both taxes and complements supplied. The complements are not verified here,
        ' so a Complementos30 with nothing added simply yields no complement element.
        If FiltroCadena(SelloDigital, 1).Length >= 1 Then
            If verificarComprobante(Comprobante) = True Then
                If verificarEmisor(Emisor) = True Then
                    If verificarReceptor(Receptor) = True Then
                        If IO.File.Exists(Ruta) Then IO.File.Delete(Ruta)
                        ' True enables the tax section using the caller's Impuestos30.
                        CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos), Ruta)
                        Return True
                    Else  'VALIDACIONES EN EL RECEPTOR
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else        'VALIDACIONES EN EL EMISOR
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else            'VALIDACIONES EN EL COMPROBANTE
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else                'VALIDACIONES EN EL SELLO DIGITAL
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function

    ''' <summary>
    ''' Crea el documento electrónico XML
    ''' </summary>
    ''' <param name="SelloDigital">Sello Digital</param>
    ''' <param name="Comprobante">Nodo principal del CFDI</param>
    ''' <param name="Emisor">Entidad emisora del CFDI</param>
    ''' <param name="Receptor">Entidad receptora del CFDI</param>
    ''' <param name="Conceptos">Conceptos del CFDI</param>
    ''' <param name="Complementos">Complementos para el CFDI</param>
    ''' <param name="Ruta">Ruta del archivo primario</param>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30, ByVal Complementos As Complementos30, ByVal Ruta As String) As Boolean Implements iCFD30.CrearXML
        ' Variant with complements but no taxes; a fresh Impuestos30 is passed with
        ' Habilitar_Impuestos False.
        If FiltroCadena(SelloDigital, 1).Length >= 1 Then
            If verificarComprobante(Comprobante) = True Then
                If verificarEmisor(Emisor) = True Then
                    If verificarReceptor(Receptor) = True Then
                        Dim Impuestos As New Impuestos30
                        If IO.File.Exists(Ruta) Then IO.File.Delete(Ruta)
                        ' The caller's Complementos30 is used as given; its ValueAt decides
                        ' whether a Complemento element appears.
                        CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos), Ruta)
                        Return True
                    Else  'VALIDACIONES EN EL RECEPTOR
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else        'VALIDACIONES EN EL EMISOR
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else            'VALIDACIONES EN EL COMPROBANTE
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else                'VALIDACIONES EN EL SELLO DIGITAL
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function

    ''' <summary>
    ''' Crea la cadena original del CFDI
    ''' </summary>
    ''' <param name="Comprobante">Nodo principal del CFDI</param>
    ''' <param name="Emisor">Entidad emisora del CFDI</param>
    ''' <param name="Receptor">Entidad receptora del CFDI</param>
    ''' <param name="Conceptos">Conceptos del CFDI</param>
    ''' <param name="Impuestos">Impuestos</param>
    Public Function CrearCadena(ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30, ByVal Impuestos As Impuestos30) As String Implements iCFD30.CrearCadena
        ' Cadena variant with taxes and no complements. It uses verificarComprobanteCadena, which
        ' skips the noCertificado test, and additionally requires at least one concept through
        ' verificarConceptos before building the string.
        If verificarComprobanteCadena(Comprobante) = True Then
            If verificarEmisor(Emisor) = True Then
                If verificarReceptor(Receptor) = True Then
                    If verificarConceptos(Conceptos) Then
                        Dim Complementos As New Complementos30
                        ' True makes CFDiaCadena append the retention and transfer entries with
                        ' their totals.
                        Return CFDiaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos)
                    Else        'VALIDACIONES EN LOS CONCEPTOS
                        Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else        'VALIDACIONES EN EL RECEPTOR
                    Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else        'VALIDACIONES EN EL EMISOR
                Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else            'VALIDACIONES EN EL COMPROBANTE
            Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    ''' <summary>
    ''' Crea la cadena original del CFDI
    ''' </summary>
    ''' <param name="Comprobante">Nodo principal del CFDI</param>
    ''' <param name="Emisor">Entidad emisora del CFDI</param>
    ''' <param name="Receptor">Entidad receptora del CFDI</param>
    ''' <param name="Conceptos">Conceptos del CFDI</param>
    Public Function CrearCadena(ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30) As String Implements iCFD30.CrearCadena
        ' Cadena variant without taxes or complements; the fresh Impuestos30 is passed with False,
        ' so no tax fields appear.
        If verificarComprobanteCadena(Comprobante) = True Then
            If verificarEmisor(Emisor) = True Then
                If verificarReceptor(Receptor) = True Then
                    If verificarConceptos(Conceptos) Then
                        Dim Impuestos As New Impuestos30
                        Dim Complementos As New Complementos30
                        Return CFDiaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos)
                    Else        'VALIDACIONES EN LOS CONCEPTOS
                        Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else        'VALIDACIONES EN EL RECEPTOR
                    Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else        'VALIDACIONES EN EL EMISOR
                Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else            'VALIDACIONES EN EL COMPROBANTE
            Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    ''' <summary>
    ''' Crea la cadena original del CFDI
    ''' </summary>
    ''' <param name="Comprobante">Nodo principal del CFDI</param>
    ''' <param name="Emisor">Entidad emisora del CFDI</param>
    ''' <param name="Receptor">Entidad receptora del CFDI</param>
    ''' <param name="Conceptos">Conceptos del CFDI</param>
    ''' <param name="Complementos">Complementos para el CFDI</param>
    ''' <param name="Impuestos">Impuestos</param>
    Public Function CrearCadena(ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30, ByVal Complementos As Complementos30, ByVal Impuestos As Impuestos30) As String Implements iCFD30.CrearCadena
        ' Cadena variant with complements and taxes. verificarComplementos requires at least one
        ' added complement, so a fresh Complementos30 throws 2501 there.
        If verificarComprobanteCadena(Comprobante) = True Then
            If verificarEmisor(Emisor) = True Then
                If verificarReceptor(Receptor) = True Then
                    If verificarConceptos(Conceptos) Then
                        If verificarComplementos(Complementos) Then
                            ' Both the caller's complements and taxes reach the cadena,
                            ' complements last.
                            Return CFDiaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos)
                        Else        'VALIDACIONES EN LOS COMPLEMENTOS
                            Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                        End If
                    Else        'VALIDACIONES EN LOS CONCEPTOS
                        Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else        'VALIDACIONES EN EL RECEPTOR
                    Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else        'VALIDACIONES EN EL EMISOR
                Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else            'VALIDACIONES EN EL COMPROBANTE
            Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    ''' <summary>
    ''' Crea la cadena original del CFDI
    ''' </summary>
    ''' <param name="Comprobante">Nodo principal del CFDI</param>
    ''' <param name="Emisor">Entidad emisora del CFDI</param>
    ''' <param name="Receptor">Entidad receptora del CFDI</param>
    ''' <param name="Conceptos">Conceptos del CFDI</param>
    ''' <param name="Complementos">Complementos para el CFDI</param>
    Public Function CrearCadena(ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30, ByVal Complementos As Complementos30) As String Implements iCFD30.CrearCadena
        ' Cadena variant with complements and no taxes; it has the same complement requirement as
        ' the variant above.
        If verificarComprobanteCadena(Comprobante) = True Then
            If verificarEmisor(Emisor) = True Then
                If verificarReceptor(Receptor) = True Then
                    If verificarConceptos(Conceptos) Then
                        If verificarComplementos(Complementos) Then
                            Dim Impuestos As New Impuestos30
                            Return CFDiaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos)
                        Else        'VALIDACIONES EN LOS COMPLEMENTOS
                            Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                        End If
                    Else        'VALIDACIONES EN LOS CONCEPTOS
                        Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else        'VALIDACIONES EN EL RECEPTOR
                    Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else        'VALIDACIONES EN EL EMISOR
                Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else            'VALIDACIONES EN EL COMPROBANTE
            Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    '--------------------------------------------------------------------------------------------------------------------------
    'TODO LO QUE SE DECLARE A PARTIR DE AQUI ES PRIVADO
    Private Function verificarComprobante(ByVal c As Comprobante30) As Boolean
        'verificar Fecha
        If IsDate(c.fecha) = True Then
            'verificar formaDePago
            If c.formaDePago.Length >= 1 Then
                'verificar noCertificado
                If c.noCertificado.Length >= 1 Then
                    'verificar tipoDeComprobante
                    If c.tipoDeComprobante >= 0 And c.tipoDeComprobante <= 2 Then
                        ' Reached only when fecha, formaDePago, noCertificado and
                        ' tipoDeComprobante pass, tested in that order; the first failing one
                        ' decides the 210x error, and the function never returns False.
                        Return True
                    Else
                        Throw New ArgumentException("Error 2104: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
                    End If
                Else
                    ' Reached when noCertificado is empty; the twenty-character rule is applied
                    ' earlier, in Comprobante30.Nuevo.
                    Throw New ArgumentException("Error 2103: El campo noCertificado del Comprobante debe contener como veinte caracteres")
                End If
            Else
                Throw New ArgumentException("Error 2102: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
            End If
        Else
            Throw New ArgumentException("Error 2101: El campo fecha debe contener un dato de tipo date/time")
        End If
    End Function

    ''' <summary>
    ''' Same checks as verificarComprobante minus noCertificado, which the cadena does not contain;
    ''' it returns True or throws.
    ''' </summary>
    Private Function verificarComprobanteCadena(ByVal c As Comprobante30) As Boolean
        'verificar Fecha
        If IsDate(c.fecha) = True Then
            'verificar formaDePago
            If c.formaDePago.Length >= 1 Then
                'verificar tipoDeComprobante
                If c.tipoDeComprobante >= 0 And c.tipoDeComprobante <= 2 Then
                    Return True
                Else
                    Throw New ArgumentException("Error 2104: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
                End If
            Else
                Throw New ArgumentException("Error 2102: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
            End If
        Else
            Throw New ArgumentException("Error 2101: El campo fecha debe contener un dato de tipo date/time")
        End If
    End Function

    ''' <summary>
    ''' Re-checks the fields Emisor30.Nuevo requires, in the order rfc, nombre, calle, municipio,
    ''' estado, pais, codigoPostal; an Emisor30 on which Nuevo never ran has an empty rfc and fails
    ''' the first test. It does not look at ExpedidoEn.
    ''' </summary>
    Private Function verificarEmisor(ByVal e As Emisor30) As Boolean
        'verificar Veracidad de dominios
        If e.rfc.Length = 12 Or e.rfc.Length = 13 Then
            If e.nombre.Length >= 1 Then
                If e.calle.Length >= 1 Then
                    If e.municipio.Length >= 1 Then
                        If e.estado.Length >= 1 Then
                            If e.pais.Length >= 1 Then
                                ' Exactly five characters, the same rule Nuevo applies.
                                If e.codigoPostal.Length = 5 Then
                                    Return True
                                Else
                                    Throw New ArgumentException("Error 2205: El campo codigoPostal del Emisor debe contener cinco caracteres numéricos")
                                End If
                            Else
                                Throw New ArgumentException("Error 2204: El campo pais del Emisor debe contener como mínimo un caracter")
                            End If
                        Else
                            Throw New ArgumentException("Error 2203: El campo estado del Emisor debe contener como mínimo un caracter")
                        End If
                    Else
                        Throw New ArgumentException("Error 2202: El campo municipio del Emisor debe contener como mínimo un caracter")
                    End If
                Else
                    Throw New ArgumentException("Error 2201: El campo calle del Emisor debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2202: El campo nombre del Emisor debe contener como mínimo un caracter")
            End If
        Else
            Throw New ArgumentException("Error 2201: El campo rfc del Emisor debe contener como mínimo doce caracteres")
        End If
    End Function

    ''' <summary>
    ''' Only an rfc of 12 or 13 characters and a non-empty pais are required of the receiver; the
    ''' other address parts are optional.
    ''' </summary>
    Private Function verificarReceptor(ByVal r As Receptor30) As Boolean
        'verificar Veracidad de dominios
        If r.rfc.Length = 12 Or r.rfc.Length = 13 Then
            'verificar pais
            If r.pais.Length >= 1 Then
                Return True
            Else
                Throw New ArgumentException("Error 2302: El campo pais del Receptor debe contener como mínimo un caracter")
            End If
        Else
            Throw New ArgumentException("Error 2301: El campo rfc del Receptor debe contener como mínimo doce caracteres")
        End If
    End Function

    ''' <summary>
    ''' A Conceptos30 with no entries throws; only the CrearCadena overloads call this.
    ''' </summary>
    Private Function verificarConceptos(ByVal c As Conceptos30) As Boolean
        If c.Count() > 0 Then
            Return True
        Else
            Throw New ArgumentException("Error 2401: Deben existir registros en los Conceptos")
        End If
    End Function

    ''' <summary>
    ''' Requires that at least one complement was added; used by the two CrearCadena complement
    ''' variants.
    ''' </summary>
    Private Function verificarComplementos(ByVal cm As Complementos30) As Boolean
        If cm.ValueAt() Then
            Return True
        Else
            Throw New ArgumentException("Error 2501: Deben existir registros en los Complementos")
        End If
    End Function

    ''' <summary>
    ''' Builds the whole document in memory and returns its bytes. Under cfdi:Comprobante the
    ''' children come in the order Emisor, Receptor, Conceptos, Impuestos and, when a complement was
    ''' added, Complemento. Attributes are appended in the order written, and optional ones are
    ''' skipped when their string is empty or, for descuento and the tax totals, when the number is
    ''' negative.
    ''' </summary>
    Private Function CFDiaXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30, ByVal Complementos As Complementos30, ByVal Habilitar_Impuestos As Boolean, ByVal Impuestos As Impuestos30) As Byte()
        Dim documento As New XmlDocument
        Dim atributo As XmlAttribute
        ' XML declaration with version 1.0 and UTF-8 encoding; Save later writes the document with
        ' the encoding named here.
        Dim declaracion As XmlDeclaration = documento.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        documento.AppendChild(declaracion)

        'NODO COMPROBANTE
        Dim nComprobante As XmlElement = documento.CreateElement("cfdi", "Comprobante", "http://www.sat.gob.mx/cfd/3")
        ' The xmlns attributes are created as ordinary attributes holding the namespace URIs;
        ' schemaLocation is created in the XMLSchema-instance namespace with the xsi prefix.
        Dim aXmlnsCfdi As XmlAttribute = documento.CreateAttribute("xmlns:cfdi")
        Dim aXmlnsXsi As XmlAttribute = documento.CreateAttribute("xmlns:xsi")
        Dim aSchemaLocation As XmlAttribute = documento.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
        aXmlnsCfdi.Value = "http://www.sat.gob.mx/cfd/3"
        aXmlnsXsi.Value = "http://www.w3.org/2001/XMLSchema-instance"
        ' The cfdi namespace and its XSD form the first pair of the space-separated schemaLocation
        ' list; complement and iedu pairs are appended to it below.
        Dim esquemas As String = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv3.xsd"

        'Esquemas de los complementos
        If Complementos.ValueAt() Then
            ' A length of 1 means only Complementos30's placeholder exists. Each added complement
            ' appends one namespace/XSD pair and one xmlns attribute, with codes 0, 1 and 2
            ' matching the AgregarComplemento overloads; two complements of the same type append
            ' the pair twice.
            If Complementos.IsType().Length >= 2 Then
                For i As Integer = 1 To Complementos.IsType().Length - 1
                    Select Case Complementos.IsType()(i)
                        Case 0
                            esquemas &= " http://www.sat.gob.mx/donat http://www.sat.gob.mx/sitio_internet/cfd/donat/donat.xsd"
                            atributo = documento.CreateAttribute("xmlns:donat")
                            atributo.Value = "http://www.sat.gob.mx/donat"
                            nComprobante.Attributes.Append(atributo)
                        Case 1
                            esquemas &= " http://www.sat.gob.mx/divisas http://www.sat.gob.mx/sitio_internet/cfd/divisas/divisas.xsd"
                            atributo = documento.CreateAttribute("xmlns:divisas")
                            atributo.Value = "http://www.sat.gob.mx/divisas"
                            nComprobante.Attributes.Append(atributo)
                        Case 2
                            esquemas &= " http://www.sat.gob.mx/implocal http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd"
                            atributo = documento.CreateAttribute("xmlns:implocal")
                            atributo.Value = "http://www.sat.gob.mx/implocal"
                            nComprobante.Attributes.Append(atributo)
                    End Select
                Next
            End If
        End If

        'Esquema de Institucion Educativa
        For i As Integer = 0 To Conceptos.Count() - 1
            ' Only the first concept with iedu set adds the iedu pair and namespace; Exit For
            ' keeps it from being declared again for later school concepts.
            Dim concepto As Conceptos30.resConcepto = Conceptos.Read(i)
            If concepto.iedu Then
                esquemas &= " http://www.sat.gob.mx/iedu http://www.sat.gob.mx/sitio_internet/cfd/iedu/iedu.xsd"
                atributo = documento.CreateAttribute("xmlns:iedu")
                atributo.Value = "http://www.sat.gob.mx/iedu"
                nComprobante.Attributes.Append(atributo)
                Exit For
            End If
        Next

        ' The schema list is complete only here, after the complement and iedu loops have appended
        ' to it. The cfdi, schemaLocation and xsi attributes follow any complement or iedu xmlns
        ' attributes already on the root.
        aSchemaLocation.Value = esquemas
        nComprobante.Attributes.Append(aXmlnsCfdi)
        nComprobante.Attributes.Append(aSchemaLocation)
        nComprobante.Attributes.Append(aXmlnsXsi)

        atributo = documento.CreateAttribute("version")
        ' The version is always 3.0, matching the "||3.0" that opens the cadena.
        atributo.Value = "3.0"
        nComprobante.Attributes.Append(atributo)
        ' serie and folio are written only when non-empty.
        If Comprobante.serie.Length >= 1 Then
            atributo = documento.CreateAttribute("serie")
            atributo.Value = Comprobante.serie
            nComprobante.Attributes.Append(atributo)
        End If
        If Comprobante.folio.Length >= 1 Then
            atributo = documento.CreateAttribute("folio")
            atributo.Value = Comprobante.folio
            nComprobante.Attributes.Append(atributo)
        End If
        atributo = documento.CreateAttribute("fecha")
        ' The T is not a format specifier and is copied literally, giving the date and the 24-hour
        ' time joined by T.
        atributo.Value = Format(Comprobante.fecha, "yyyy-MM-ddTHH:mm:ss")
        nComprobante.Attributes.Append(atributo)
        atributo = documento.CreateAttribute("sello")
        ' The caller's sello is written as given; nothing here compares it with the cadena.
        atributo.Value = SelloDigital
        nComprobante.Attributes.Append(atributo)
        atributo = documento.CreateAttribute("formaDePago")
        atributo.Value = Comprobante.formaDePago
        nComprobante.Attributes.Append(atributo)
        atributo = documento.CreateAttribute("noCertificado")
        atributo.Value = Comprobante.noCertificado
        nComprobante.Attributes.Append(atributo)
        ' certificado and condicionesDePago are skipped when empty.
        If Comprobante.certificado.Length >= 1 Then
            atributo = documento.CreateAttribute("certificado")
            atributo.Value = Comprobante.certificado
            nComprobante.Attributes.Append(atributo)
        End If
        If Comprobante.condicionesDePago.Length >= 1 Then
            atributo = documento.CreateAttribute("condicionesDePago")
            atributo.Value = Comprobante.condicionesDePago
            nComprobante.Attributes.Append(atributo)
        End If
        atributo = documento.CreateAttribute("subTotal")
        ' CStr writes the shortest text for the Double, so a subTotal rounded to 1500.500000
        ' appears as 1500.5 under a culture with a period decimal separator.
        atributo.Value = CStr(Comprobante.subTotal)
        nComprobante.Attributes.Append(atributo)
        ' The -1 default omits descuento, while a descuento of 0 is written as "0".
        If Comprobante.descuento >= 0 Then
            atributo = documento.CreateAttribute("descuento")
            atributo.Value = CStr(Comprobante.descuento)
            nComprobante.Attributes.Append(atributo)
        End If
        If Comprobante.motivoDescuento.Length >= 1 Then
            atributo = documento.CreateAttribute("motivoDescuento")
            atributo.Value = Comprobante.motivoDescuento
            nComprobante.Attributes.Append(atributo)
        End If
        If Comprobante.TipoCambio.Length >= 1 Then
            atributo = documento.CreateAttribute("TipoCambio")
            atributo.Value = Comprobante.TipoCambio
            nComprobante.Attributes.Append(atributo)
        End If
        If Comprobante.Moneda.Length >= 1 Then
            atributo = documento.CreateAttribute("Moneda")
            atributo.Value = Comprobante.Moneda
            nComprobante.Attributes.Append(atributo)
        End If
        atributo = documento.CreateAttribute("total")
        atributo.Value = CStr(Comprobante.total)
        nComprobante.Attributes.Append(atributo)
        ' metodoDePago appears only here, not in the cadena.
        If Comprobante.metodoDePago.Length >= 1 Then
            atributo = documento.CreateAttribute("metodoDePago")
            atributo.Value = Comprobante.metodoDePago
            nComprobante.Attributes.Append(atributo)
        End If
        atributo = documento.CreateAttribute("tipoDeComprobante")
        ' ToString on the enum gives the member name, for example "ingreso".
        atributo.Value = Comprobante.tipoDeComprobante.ToString()
        nComprobante.Attributes.Append(atributo)

        'NODO EMISOR
        Dim nEmisor As XmlElement = documento.CreateElement("cfdi", "Emisor", "http://www.sat.gob.mx/cfd/3")
        ' The rfc is always written; nombre follows only when non-empty.
        atributo = documento.CreateAttribute("rfc")
        atributo.Value = Emisor.rfc
        nEmisor.Attributes.Append(atributo)
        If Emisor.nombre.Length >= 1 Then
            atributo = documento.CreateAttribute("nombre")
            atributo.Value = Emisor.nombre
            nEmisor.Attributes.Append(atributo)
        End If
        ' calle, municipio, estado, pais and codigoPostal are written unconditionally because
        ' Emisor30.Nuevo and verificarEmisor require them; the other parts are skipped when empty.
        Dim nDomicilioFiscal As XmlElement = documento.CreateElement("cfdi", "DomicilioFiscal", "http://www.sat.gob.mx/cfd/3")
        atributo = documento.CreateAttribute("calle")
        atributo.Value = Emisor.calle
        nDomicilioFiscal.Attributes.Append(atributo)
        If Emisor.noExterior.Length >= 1 Then
            atributo = documento.CreateAttribute("noExterior")
            atributo.Value = Emisor.noExterior
            nDomicilioFiscal.Attributes.Append(atributo)
        End If
        If Emisor.noInterior.Length >= 1 Then
            atributo = documento.CreateAttribute("noInterior")
            atributo.Value = Emisor.noInterior
            nDomicilioFiscal.Attributes.Append(atributo)
        End If
        If Emisor.colonia.Length >= 1 Then
            atributo = documento.CreateAttribute("colonia")
            atributo.Value = Emisor.colonia
            nDomicilioFiscal.Attributes.Append(atributo)
        End If
        If Emisor.localidad.Length >= 1 Then
            atributo = documento.CreateAttribute("localidad")
            atributo.Value = Emisor.localidad
            nDomicilioFiscal.Attributes.Append(atributo)
        End If
        If Emisor.referencia.Length >= 1 Then
            atributo = documento.CreateAttribute("referencia")
            atributo.Value = Emisor.referencia
            nDomicilioFiscal.Attributes.Append(atributo)
        End If
        atributo = documento.CreateAttribute("municipio")
        atributo.Value = Emisor.municipio
        nDomicilioFiscal.Attributes.Append(atributo)
        atributo = documento.CreateAttribute("estado")
        atributo.Value = Emisor.estado
        nDomicilioFiscal.Attributes.Append(atributo)
        atributo = documento.CreateAttribute("pais")
        atributo.Value = Emisor.pais
        nDomicilioFiscal.Attributes.Append(atributo)
        atributo = documento.CreateAttribute("codigoPostal")
        atributo.Value = Emisor.codigoPostal
        nDomicilioFiscal.Attributes.Append(atributo)
        ' DomicilioFiscal is appended before the optional ExpedidoEn, which fixes their order
        ' inside Emisor.
        nEmisor.AppendChild(nDomicilioFiscal)

        'NODO EXPEDIDO EN
        If Emisor.Value() Then
            ' Only after a successful EstablecerExpedidoEn; every part except pais is optional
            ' here, including calle, municipio and estado, which are mandatory in the fiscal
            ' address.
            Dim expedido As Emisor30.ExpedidoEn30 = Emisor.Read()
            Dim nExpedidoEn As XmlElement = documento.CreateElement("cfdi", "ExpedidoEn", "http://www.sat.gob.mx/cfd/3")
            If expedido.calle.Length >= 1 Then
                atributo = documento.CreateAttribute("calle")
                atributo.Value = expedido.calle
                nExpedidoEn.Attributes.Append(atributo)
            End If
            If expedido.noExterior.Length >= 1 Then
                atributo = documento.CreateAttribute("noExterior")
                atributo.Value = expedido.noExterior
                nExpedidoEn.Attributes.Append(atributo)
            End If
            If expedido.noInterior.Length >= 1 Then
                atributo = documento.CreateAttribute("noInterior")
                atributo.Value = expedido.noInterior
                nExpedidoEn.Attributes.Append(atributo)
            End If
            If expedido.colonia.Length >= 1 Then
                atributo = documento.CreateAttribute("colonia")
                atributo.Value = expedido.colonia
                nExpedidoEn.Attributes.Append(atributo)
            End If
            If expedido.localidad.Length >= 1 Then
                atributo = documento.CreateAttribute("localidad")
                atributo.Value = expedido.localidad
                nExpedidoEn.Attributes.Append(atributo)
            End If
            If expedido.referencia.Length >= 1 Then
                atributo = documento.CreateAttribute("referencia")
                atributo.Value = expedido.referencia
                nExpedidoEn.Attributes.Append(atributo)
            End If
            If expedido.municipio.Length >= 1 Then
                atributo = documento.CreateAttribute("municipio")
                atributo.Value = expedido.municipio
                nExpedidoEn.Attributes.Append(atributo)
            End If
            If expedido.estado.Length >= 1 Then
                atributo = documento.CreateAttribute("estado")
                atributo.Value = expedido.estado
                nExpedidoEn.Attributes.Append(atributo)
            End If
            ' pais is written unconditionally; EstablecerExpedidoEn refused any address whose pais
            ' was empty.
            atributo = documento.CreateAttribute("pais")
            atributo.Value = expedido.pais
            nExpedidoEn.Attributes.Append(atributo)
            If expedido.codigoPostal.Length >= 1 Then
                atributo = documento.CreateAttribute("codigoPostal")
                atributo.Value = expedido.codigoPostal
                nExpedidoEn.Attributes.Append(atributo)
            End If
            nEmisor.AppendChild(nExpedidoEn)
        End If
        ' The Emisor element goes under the root before the Receptor.
        nComprobante.AppendChild(nEmisor)

        'NODO RECEPTOR
        Dim nReceptor As XmlElement = documento.CreateElement("cfdi", "Receptor", "http://www.sat.gob.mx/cfd/3")
        ' Receiver rfc, always written; the optional nombre follows.
        atributo = documento.CreateAttribute("rfc")
        atributo.Value = Receptor.rfc
        nReceptor.Attributes.Append(atributo)
        If Receptor.nombre.Length >= 1 Then
            atributo = documento.CreateAttribute("nombre")
            atributo.Value = Receptor.nombre
            nReceptor.Attributes.Append(atributo)
        End If
        ' The Domicilio element is always created and appended, even when only pais is known.
        Dim nDomicilio As XmlElement = documento.CreateElement("cfdi", "Domicilio", "http://www.sat.gob.mx/cfd/3")
        If Receptor.calle.Length >= 1 Then
            atributo = documento.CreateAttribute("calle")
            atributo.Value = Receptor.calle
            nDomicilio.Attributes.Append(atributo)
        End If
        If Receptor.noExterior.Length >= 1 Then
            atributo = documento.CreateAttribute("noExterior")
            atributo.Value = Receptor.noExterior
            nDomicilio.Attributes.Append(atributo)
        End If
        If Receptor.noInterior.Length >= 1 Then
            atributo = documento.CreateAttribute("noInterior")
            atributo.Value = Receptor.noInterior
            nDomicilio.Attributes.Append(atributo)
        End If
        If Receptor.colonia.Length >= 1 Then
            atributo = documento.CreateAttribute("colonia")
            atributo.Value = Receptor.colonia
            nDomicilio.Attributes.Append(atributo)
        End If
        If Receptor.localidad.Length >= 1 Then
            atributo = documento.CreateAttribute("localidad")
            atributo.Value = Receptor.localidad
            nDomicilio.Attributes.Append(atributo)
        End If
        If Receptor.referencia.Length >= 1 Then
            atributo = documento.CreateAttribute("referencia")
            atributo.Value = Receptor.referencia
            nDomicilio.Attributes.Append(atributo)
        End If
        If Receptor.municipio.Length >= 1 Then
            atributo = documento.CreateAttribute("municipio")
            atributo.Value = Receptor.municipio
            nDomicilio.Attributes.Append(atributo)
        End If
        If Receptor.estado.Length >= 1 Then
            atributo = documento.CreateAttribute("estado")
            atributo.Value = Receptor.estado
            nDomicilio.Attributes.Append(atributo)
        End If
        ' pais is the one Domicilio attribute written unconditionally.
        atributo = documento.CreateAttribute("pais")
        atributo.Value = Receptor.pais
        nDomicilio.Attributes.Append(atributo)
        If Receptor.codigoPostal.Length >= 1 Then
            atributo = documento.CreateAttribute("codigoPostal")
            atributo.Value = Receptor.codigoPostal
            nDomicilio.Attributes.Append(atributo)
        End If
        nReceptor.AppendChild(nDomicilio)
        nComprobante.AppendChild(nReceptor)

        'NODO CONCEPTOS
        Dim nConceptos As XmlElement = documento.CreateElement("cfdi", "Conceptos", "http://www.sat.gob.mx/cfd/3")
        ' Concepts are read by zero-based index in insertion order.
        For i As Integer = 0 To Conceptos.Count() - 1
            Dim concepto As Conceptos30.resConcepto = Conceptos.Read(i)
            Dim nConcepto As XmlElement = documento.CreateElement("cfdi", "Concepto", "http://www.sat.gob.mx/cfd/3")
            atributo = documento.CreateAttribute("cantidad")
            ' cantidad, valorUnitario and importe are written through CStr, without trailing
            ' zeros.
            atributo.Value = CStr(concepto.cantidad)
            nConcepto.Attributes.Append(atributo)
            ' Overloads without unidad or noIdentificacion stored empty strings, so these
            ' attributes are skipped for them.
            If concepto.unidad.Length >= 1 Then
                atributo = documento.CreateAttribute("unidad")
                atributo.Value = concepto.unidad
                nConcepto.Attributes.Append(atributo)
            End If
            If concepto.noIdentificacion.Length >= 1 Then
                atributo = documento.CreateAttribute("noIdentificacion")
                atributo.Value = concepto.noIdentificacion
                nConcepto.Attributes.Append(atributo)
            End If
            atributo = documento.CreateAttribute("descripcion")
            atributo.Value = concepto.descripcion
            nConcepto.Attributes.Append(atributo)
            atributo = documento.CreateAttribute("valorUnitario")
            atributo.Value = CStr(concepto.valorUnitario)
            nConcepto.Attributes.Append(atributo)
            atributo = documento.CreateAttribute("importe")
            atributo.Value = CStr(concepto.importe)
            nConcepto.Attributes.Append(atributo)

            'Informacion Aduanera
            If concepto.ia Then
                ' Pedimentos start at index 1 because slot 0 of the arrays is unused; numero's
                ' length bounds the loop for all three arrays.
                Dim aduanera As Conceptos30.InformacionAduanera30 = concepto.InformacionAduanera
                For j As Integer = 1 To aduanera.numero.Length - 1
                    ' Slots left by a rejected AgregarPedimento hold Nothing in numero or aduana,
                    ' which compares equal to "" and is skipped here.
                    If aduanera.aduana(j) <> "" And IsDate(aduanera.fecha(j)) And aduanera.numero(j) <> "" Then
                        Dim nAduanera As XmlElement = documento.CreateElement("cfdi", "InformacionAduanera", "http://www.sat.gob.mx/cfd/3")
                        atributo = documento.CreateAttribute("numero")
                        atributo.Value = aduanera.numero(j)
                        nAduanera.Attributes.Append(atributo)
                        atributo = documento.CreateAttribute("fecha")
                        ' Only the date part of the pedimento fecha is written.
                        atributo.Value = Format(aduanera.fecha(j), "yyyy-MM-dd")
                        nAduanera.Attributes.Append(atributo)
                        atributo = documento.CreateAttribute("aduana")
                        atributo.Value = aduanera.aduana(j)
                        nAduanera.Attributes.Append(atributo)
                        nConcepto.AppendChild(nAduanera)
                    End If
                Next
            End If

            'Cuenta Predial
            If concepto.cp Then
                ' The CuentaPredial element is written only when the node's numero is non-empty.
                Dim predial As Conceptos30.CuentaPredial30 = concepto.CuentaPredial
                If predial.numero <> "" Then
                    Dim nPredial As XmlElement = documento.CreateElement("cfdi", "CuentaPredial", "http://www.sat.gob.mx/cfd/3")
                    atributo = documento.CreateAttribute("numero")
                    atributo.Value = predial.numero
                    nPredial.Attributes.Append(atributo)
                    nConcepto.AppendChild(nPredial)
                End If
            End If

            'Institucion Educativa
            If concepto.iedu Then
                ' A node on which Nuevo never set nombreAlumno has Nothing there, which compares
                ' equal to "", so no ComplementoConcepto is written, although the iedu namespace
                ' was already declared on the root for this concept.
                Dim institucion As Conceptos30.InstitucionEducativa30 = concepto.InstitucionEducativa
                If institucion.nombreAlumno <> "" Then
                    ' The school data is wrapped in cfdi:ComplementoConcepto and uses the iedu
                    ' prefix and namespace declared on the root.
                    Dim nComplementoConcepto As XmlElement = documento.CreateElement("cfdi", "ComplementoConcepto", "http://www.sat.gob.mx/cfd/3")
                    Dim nInstitucion As XmlElement = documento.CreateElement("iedu", "instEducativas", "http://www.sat.gob.mx/iedu")
                    atributo = documento.CreateAttribute("version")
                    atributo.Value = institucion.version
                    nInstitucion.Attributes.Append(atributo)
                    atributo = documento.CreateAttribute("nombreAlumno")
                    atributo.Value = institucion.nombreAlumno
                    nInstitucion.Attributes.Append(atributo)
                    atributo = documento.CreateAttribute("CURP")
                    atributo.Value = institucion.CURP
                    nInstitucion.Attributes.Append(atributo)
                    atributo = documento.CreateAttribute("nivelEducativo")
                    atributo.Value = institucion.nivelEducativo
                    nInstitucion.Attributes.Append(atributo)
                    atributo = documento.CreateAttribute("autRVOE")
                    atributo.Value = institucion.autRVOE
                    nInstitucion.Attributes.Append(atributo)
                    ' Empty branch: an rfcPago that is Nothing or empty produces no attribute.
                    If institucion.rfcPago = "" Then
                    Else
                        atributo = documento.CreateAttribute("rfcPago")
                        atributo.Value = institucion.rfcPago
                        nInstitucion.Attributes.Append(atributo)
                    End If
                    nComplementoConcepto.AppendChild(nInstitucion)
                    nConcepto.AppendChild(nComplementoConcepto)
                End If
            End If

            ' Each concept is appended after its sub-nodes are built.
            nConceptos.AppendChild(nConcepto)
        Next
        nComprobante.AppendChild(nConceptos)

        'NODO IMPUESTOS
        Dim nImpuestos As XmlElement = documento.CreateElement("cfdi", "Impuestos", "http://www.sat.gob.mx/cfd/3")
        ' With Habilitar_Impuestos False the Impuestos element is still appended below, just
        ' without attributes or children.
        If Habilitar_Impuestos Then
            ' A total of 0 or more means at least one retention was added; the -1 marker leaves
            ' the attribute out.
            If Impuestos.totalImpuestosRetenidos >= 0 Then
                atributo = documento.CreateAttribute("totalImpuestosRetenidos")
                atributo.Value = CStr(Impuestos.totalImpuestosRetenidos)
                nImpuestos.Attributes.Append(atributo)
            End If
            If Impuestos.totalImpuestosTrasladados >= 0 Then
                atributo = documento.CreateAttribute("totalImpuestosTrasladados")
                atributo.Value = CStr(Impuestos.totalImpuestosTrasladados)
                nImpuestos.Attributes.Append(atributo)
            End If
            If Impuestos.IsRead() Then
                Dim nRetenciones As XmlElement = documento.CreateElement("cfdi", "Retenciones", "http://www.sat.gob.mx/cfd/3")
                ' Slot 0 is skipped: after one ISR retention of 100 the loop runs once, with i =
                ' 1.
                For i As Integer = 1 To Impuestos.ImpuestoRetenciones.Length - 1
                    Dim nRetencion As XmlElement = documento.CreateElement("cfdi", "Retencion", "http://www.sat.gob.mx/cfd/3")
                    atributo = documento.CreateAttribute("impuesto")
                    atributo.Value = Impuestos.ImpuestoRetenciones(i)
                    nRetencion.Attributes.Append(atributo)
                    atributo = documento.CreateAttribute("importe")
                    atributo.Value = CStr(Impuestos.ImporteRetenciones(i))
                    nRetencion.Attributes.Append(atributo)
                    nRetenciones.AppendChild(nRetencion)
                Next
                nImpuestos.AppendChild(nRetenciones)
            End If
            If Impuestos.IsReadAt() Then
                Dim nTraslados As XmlElement = documento.CreateElement("cfdi", "Traslados", "http://www.sat.gob.mx/cfd/3")
                ' The loop bound comes from ImporteTraslados; ImpuestoTraslados and TasaTraslados
                ' have the same length because they grow together.
                For i As Integer = 1 To Impuestos.ImporteTraslados.Length - 1
                    Dim nTraslado As XmlElement = documento.CreateElement("cfdi", "Traslado", "http://www.sat.gob.mx/cfd/3")
                    atributo = documento.CreateAttribute("impuesto")
                    atributo.Value = Impuestos.ImpuestoTraslados(i)
                    nTraslado.Attributes.Append(atributo)
                    atributo = documento.CreateAttribute("tasa")
                    atributo.Value = CStr(Impuestos.TasaTraslados(i))
                    nTraslado.Attributes.Append(atributo)
                    atributo = documento.CreateAttribute("importe")
                    atributo.Value = CStr(Impuestos.ImporteTraslados(i))
                    nTraslado.Attributes.Append(atributo)
                    nTraslados.AppendChild(nTraslado)
                Next
                nImpuestos.AppendChild(nTraslados)
            End If
        End If
        ' Appended whether or not taxes were enabled.
        nComprobante.AppendChild(nImpuestos)

        'NODO COMPLEMENTO
        If Complementos.ValueAt() Then
            ' Built only when at least one complement was added, and appended as the last child of
            ' the root.
            Dim nComplemento As XmlElement = documento.CreateElement("cfdi", "Complemento", "http://www.sat.gob.mx/cfd/3")
            If Complementos.IsType().Length >= 2 Then
                For i As Integer = 1 To Complementos.IsType().Length - 1
                    ' Each entry is unboxed from the Object array back to resComplementos; the
                    ' code at the same index chooses which field to read.
                    Dim complemento As Complementos30.resComplementos = CType(Complementos.Value()(i), Complementos30.resComplementos)
                    Select Case Complementos.IsType()(i)
                        Case 0
                            Dim donataria As Complementos30.Donatarias30 = complemento.vDonatarias
                            ' The donat prefix matches the xmlns:donat attribute added to the root
                            ' earlier for this code.
                            Dim nDonatarias As XmlElement = documento.CreateElement("donat", "Donatarias", "http://www.sat.gob.mx/donat")
                            atributo = documento.CreateAttribute("version")
                            atributo.Value = donataria.version
                            nDonatarias.Attributes.Append(atributo)
                            atributo = documento.CreateAttribute("noAutorizacion")
                            atributo.Value = donataria.noAutorizacion
                            nDonatarias.Attributes.Append(atributo)
                            atributo = documento.CreateAttribute("fechaAutorizacion")
                            ' Date-only format for the authorization date.
                            atributo.Value = Format(donataria.fechaAutorizacion, "yyyy-MM-dd")
                            nDonatarias.Attributes.Append(atributo)
                            atributo = documento.CreateAttribute("leyenda")
                            ' leyenda is the fixed text set by Donatarias30.Nuevo. It goes
                            ' into the XML and into CFDiaCadena.
                            atributo.Value = donataria.leyenda
                            nDonatarias.Attributes.Append(atributo)
                            nComplemento.AppendChild(nDonatarias)
                        Case 1
                            Dim divisa As Complementos30.Divisas30 = complemento.vDivisas
                            ' divisas carries its version and tipoOperacion, the member name
                            ' "compra" or "venta".
                            Dim nDivisas As XmlElement = documento.CreateElement("divisas", "Divisas", "http://www.sat.gob.mx/divisas")
                            atributo = documento.CreateAttribute("version")
                            atributo.Value = divisa.version
                            nDivisas.Attributes.Append(atributo)
                            atributo = documento.CreateAttribute("tipoOperacion")
                            atributo.Value = divisa.tipoOperacion
                            nDivisas.Attributes.Append(atributo)
                            nComplemento.AppendChild(nDivisas)
                        Case 2
                            Dim locales As Complementos30.ImpuestosLocales30 = complemento.vImpLocal
                            ' Local taxes are written with both totals first and then one element
                            ' per entry.
                            Dim nLocales As XmlElement = documento.CreateElement("implocal", "ImpuestosLocales", "http://www.sat.gob.mx/implocal")
                            atributo = documento.CreateAttribute("version")
                            atributo.Value = locales.version
                            nLocales.Attributes.Append(atributo)
                            atributo = documento.CreateAttribute("TotaldeRetenciones")
                            ' Both totals are written even when zero, unlike the federal totals.
                            atributo.Value = CStr(locales.TotaldeRetenciones)
                            nLocales.Attributes.Append(atributo)
                            atributo = documento.CreateAttribute("TotaldeTraslados")
                            atributo.Value = CStr(locales.TotaldeTraslados)
                            nLocales.Attributes.Append(atributo)
                            ' Retention and transfer entries are read from index 1 in insertion
                            ' order.
                            For j As Integer = 1 To locales.ImportedeRetencion.Length - 1
                                Dim nRetencionLocal As XmlElement = documento.CreateElement("implocal", "RetencionesLocales", "http://www.sat.gob.mx/implocal")
                                atributo = documento.CreateAttribute("ImpLocRetenido")
                                atributo.Value = locales.ImpuestodeRetencion(j)
                                nRetencionLocal.Attributes.Append(atributo)
                                atributo = documento.CreateAttribute("TasadeRetencion")
                                atributo.Value = CStr(locales.TasadeRetencion(j))
                                nRetencionLocal.Attributes.Append(atributo)
                                atributo = documento.CreateAttribute("Importe")
                                atributo.Value = CStr(locales.ImportedeRetencion(j))
                                nRetencionLocal.Attributes.Append(atributo)
                                nLocales.AppendChild(nRetencionLocal)
                            Next
                            For j As Integer = 1 To locales.ImportedeTraslado.Length - 1
                                Dim nTrasladoLocal As XmlElement = documento.CreateElement("implocal", "TrasladosLocales", "http://www.sat.gob.mx/implocal")
                                atributo = documento.CreateAttribute("ImpLocTrasladado")
                                atributo.Value = locales.ImpuestodeTraslado(j)
                                nTrasladoLocal.Attributes.Append(atributo)
                                atributo = documento.CreateAttribute("TasadeTraslado")
                                atributo.Value = CStr(locales.TasadeTraslado(j))
                                nTrasladoLocal.Attributes.Append(atributo)
                                atributo = documento.CreateAttribute("Importe")
                                atributo.Value = CStr(locales.ImportedeTraslado(j))
                                nTrasladoLocal.Attributes.Append(atributo)
                                nLocales.AppendChild(nTrasladoLocal)
                            Next
                            nComplemento.AppendChild(nLocales)
                    End Select
                Next
            End If
            nComprobante.AppendChild(nComplemento)
        End If

        ' The root is attached to the document last, after all its children are built.
        documento.AppendChild(nComprobante)
        ' MemoryStream.ToArray copies the whole buffer regardless of the current position, so no
        ' rewind is needed after Save.
        Dim flujo As New IO.MemoryStream
        documento.Save(flujo)
        Return flujo.ToArray()
    End Function

    ''' <summary>
    ''' Builds the cadena by concatenation: it opens with "||3.0", adds "|" followed by each value
    ''' in a fixed order, and closes with "||". An optional value that is empty, or descuento at -1,
    ''' is skipped together with its separator, so there are no empty fields; with no
    ''' condicionesDePago, for example, the text runs straight from formaDePago to subTotal.
    ''' </summary>
    Private Function CFDiaCadena(ByVal Comprobante As Comprobante30, ByVal Emisor As Emisor30, ByVal Receptor As Receptor30, ByVal Conceptos As Conceptos30, ByVal Complementos As Complementos30, ByVal Habilitar_Impuestos As Boolean, ByVal Impuestos As Impuestos30) As String
        Dim cadena As String = ""
        ' The version is the first value.
        cadena &= "||3.0"
        ' Same format as the fecha attribute, so both outputs carry the same timestamp text.
        cadena = cadena & "|" & Format(Comprobante.fecha, "yyyy-MM-ddTHH:mm:ss")
        ' tipoDeComprobante comes right after fecha here, unlike its place as the last attribute
        ' of the XML root.
        cadena = cadena & "|" & Comprobante.tipoDeComprobante.ToString()
        cadena = cadena & "|" & Comprobante.formaDePago
        ' Optional condicionesDePago, between formaDePago and subTotal.
        If Comprobante.condicionesDePago.Length >= 1 Then cadena = cadena & "|" & Comprobante.condicionesDePago
        cadena = cadena & "|" & CStr(Comprobante.subTotal)
        ' Same >= 0 rule as the XML: -1 omits descuento, 0 is written.
        If Comprobante.descuento >= 0 Then cadena = cadena & "|" & CStr(Comprobante.descuento)
        If Comprobante.TipoCambio.Length >= 1 Then cadena = cadena & "|" & Comprobante.TipoCambio
        If Comprobante.Moneda.Length >= 1 Then cadena = cadena & "|" & Comprobante.Moneda
        ' total closes the header part; serie, folio, noCertificado, certificado, motivoDescuento
        ' and metodoDePago do not appear in the cadena.
        cadena = cadena & "|" & CStr(Comprobante.total)

        'EMISOR
        cadena = cadena & "|" & Emisor.rfc
        ' Emisor values follow in address order after the rfc; optional parts are skipped when
        ' empty.
        If Emisor.nombre.Length >= 1 Then cadena = cadena & "|" & Emisor.nombre
        cadena = cadena & "|" & Emisor.calle
        If Emisor.noExterior.Length >= 1 Then cadena = cadena & "|" & Emisor.noExterior
        If Emisor.noInterior.Length >= 1 Then cadena = cadena & "|" & Emisor.noInterior
        If Emisor.colonia.Length >= 1 Then cadena = cadena & "|" & Emisor.colonia
        If Emisor.localidad.Length >= 1 Then cadena = cadena & "|" & Emisor.localidad
        If Emisor.referencia.Length >= 1 Then cadena = cadena & "|" & Emisor.referencia
        ' municipio, estado, pais and codigoPostal are always present for the emisor.
        cadena = cadena & "|" & Emisor.municipio
        cadena = cadena & "|" & Emisor.estado
        cadena = cadena & "|" & Emisor.pais
        cadena = cadena & "|" & Emisor.codigoPostal
        ' The ExpedidoEn block follows the fiscal address only when the flag is set; pais is its
        ' one mandatory value.
        If Emisor.Value() Then
            Dim expedido As Emisor30.ExpedidoEn30 = Emisor.Read()
            If expedido.calle.Length >= 1 Then cadena = cadena & "|" & expedido.calle
            If expedido.noExterior.Length >= 1 Then cadena = cadena & "|" & expedido.noExterior
            If expedido.noInterior.Length >= 1 Then cadena = cadena & "|" & expedido.noInterior
            If expedido.colonia.Length >= 1 Then cadena = cadena & "|" & expedido.colonia
            If expedido.localidad.Length >= 1 Then cadena = cadena & "|" & expedido.localidad
            If expedido.referencia.Length >= 1 Then cadena = cadena & "|" & expedido.referencia
            If expedido.municipio.Length >= 1 Then cadena = cadena & "|" & expedido.municipio
            If expedido.estado.Length >= 1 Then cadena = cadena & "|" & expedido.estado
            cadena = cadena & "|" & expedido.pais
            If expedido.codigoPostal.Length >= 1 Then cadena = cadena & "|" & expedido.codigoPostal
        End If

        'RECEPTOR
        cadena = cadena & "|" & Receptor.rfc
        ' Receptor values after its rfc, with only pais mandatory.
        If Receptor.nombre.Length >= 1 Then cadena = cadena & "|" & Receptor.nombre
        If Receptor.calle.Length >= 1 Then cadena = cadena & "|" & Receptor.calle
        If Receptor.noExterior.Length >= 1 Then cadena = cadena & "|" & Receptor.noExterior
        If Receptor.noInterior.Length >= 1 Then cadena = cadena & "|" & Receptor.noInterior
        If Receptor.colonia.Length >= 1 Then cadena = cadena & "|" & Receptor.colonia
        If Receptor.localidad.Length >= 1 Then cadena = cadena & "|" & Receptor.localidad
        If Receptor.referencia.Length >= 1 Then cadena = cadena & "|" & Receptor.referencia
        If Receptor.municipio.Length >= 1 Then cadena = cadena & "|" & Receptor.municipio
        If Receptor.estado.Length >= 1 Then cadena = cadena & "|" & Receptor.estado
        cadena = cadena & "|" & Receptor.pais
        If Receptor.codigoPostal.Length >= 1 Then cadena = cadena & "|" & Receptor.codigoPostal

        'CONCEPTOS
        For i As Integer = 0 To Conceptos.Count() - 1
            ' Per concept: cantidad, optional unidad and noIdentificacion, descripcion,
            ' valorUnitario, importe, then the fields of whichever sub-node its flag selects.
            Dim concepto As Conceptos30.resConcepto = Conceptos.Read(i)
            cadena = cadena & "|" & CStr(concepto.cantidad)
            If concepto.unidad.Length >= 1 Then cadena = cadena & "|" & concepto.unidad
            If concepto.noIdentificacion.Length >= 1 Then cadena = cadena & "|" & concepto.noIdentificacion
            cadena = cadena & "|" & concepto.descripcion
            cadena = cadena & "|" & CStr(concepto.valorUnitario)
            cadena = cadena & "|" & CStr(concepto.importe)
            ' Each valid pedimento adds numero, date and aduana, in that order.
            If concepto.ia Then
                Dim aduanera As Conceptos30.InformacionAduanera30 = concepto.InformacionAduanera
                For j As Integer = 1 To aduanera.numero.Length - 1
                    ' Same skip rule as CFDiaXML for slots with an empty or Nothing numero or
                    ' aduana.
                    If aduanera.aduana(j) <> "" And IsDate(aduanera.fecha(j)) And aduanera.numero(j) <> "" Then
                        cadena = cadena & "|" & aduanera.numero(j)
                        cadena = cadena & "|" & Format(aduanera.fecha(j), "yyyy-MM-dd")
                        cadena = cadena & "|" & aduanera.aduana(j)
                    End If
                Next
            End If
            ' A property-account concept adds its numero only when non-empty.
            If concepto.cp Then
                Dim predial As Conceptos30.CuentaPredial30 = concepto.CuentaPredial
                If predial.numero <> "" Then cadena = cadena & "|" & predial.numero
            End If
            If concepto.iedu Then
                Dim institucion As Conceptos30.InstitucionEducativa30 = concepto.InstitucionEducativa
                If institucion.nombreAlumno <> "" Then
                    ' School fields in the order version, nombreAlumno, CURP, nivelEducativo,
                    ' autRVOE and, when present, rfcPago.
                    cadena = cadena & "|" & institucion.version
                    cadena = cadena & "|" & institucion.nombreAlumno
                    cadena = cadena & "|" & institucion.CURP
                    cadena = cadena & "|" & institucion.nivelEducativo
                    cadena = cadena & "|" & institucion.autRVOE
                    If institucion.rfcPago = "" Then
                    Else
                        cadena = cadena & "|" & institucion.rfcPago
                    End If
                End If
            End If
        Next

        'IMPUESTOS
        If Habilitar_Impuestos Then
            ' Each retention adds impuesto and importe, and the total follows the list: ISR 100
            ' and IVA 16 give |ISR|100|IVA|16|116.
            If Impuestos.IsRead() Then
                For i As Integer = 1 To Impuestos.ImpuestoRetenciones.Length - 1
                    cadena = cadena & "|" & Impuestos.ImpuestoRetenciones(i)
                    cadena = cadena & "|" & CStr(Impuestos.ImporteRetenciones(i))
                Next
                cadena = cadena & "|" & CStr(Impuestos.totalImpuestosRetenidos)
            End If
            ' Each transfer adds impuesto, tasa and importe, then the total: one IVA at tasa 16
            ' with importe 160 gives |IVA|16|160|160.
            If Impuestos.IsReadAt() Then
                For i As Integer = 1 To Impuestos.ImpuestoTraslados.Length - 1
                    cadena = cadena & "|" & Impuestos.ImpuestoTraslados(i)
                    cadena = cadena & "|" & CStr(Impuestos.TasaTraslados(i))
                    cadena = cadena & "|" & CStr(Impuestos.ImporteTraslados(i))
                Next
                cadena = cadena & "|" & CStr(Impuestos.totalImpuestosTrasladados)
            End If
        End If

        'COMPLEMENTOS
        If Complementos.ValueAt() Then
            ' Complements are read in the order added, skipping the placeholder at index 0.
            If Complementos.IsType().Length >= 2 Then
                For i As Integer = 1 To Complementos.IsType().Length - 1
                    ' The entry is unboxed the same way as in CFDiaXML.
                    Dim complemento As Complementos30.resComplementos = CType(Complementos.Value()(i), Complementos30.resComplementos)
                    Select Case Complementos.IsType()(i)
                        Case 0
                            Dim donataria As Complementos30.Donatarias30 = complemento.vDonatarias
                            cadena = cadena & "|" & donataria.version
                            cadena = cadena & "|" & donataria.noAutorizacion
                            ' donat contributes version, noAutorizacion, fechaAutorizacion
                            ' and the leyenda.
                            cadena = cadena & "|" & Format(donataria.fechaAutorizacion, "yyyy-MM-dd")
                            cadena = cadena & "|" & donataria.leyenda
                        ' divisas adds its version and tipoOperacion.
                        Case 1
                            Dim divisa As Complementos30.Divisas30 = complemento.vDivisas
                            cadena = cadena & "|" & divisa.version
                            cadena = cadena & "|" & divisa.tipoOperacion
                        ' Local taxes add their version and both totals, then each retention and
                        ' each transfer as name, tasa and importe.
                        Case 2
                            Dim locales As Complementos30.ImpuestosLocales30 = complemento.vImpLocal
                            cadena = cadena & "|" & locales.version
                            cadena = cadena & "|" & CStr(locales.TotaldeRetenciones)
                            cadena = cadena & "|" & CStr(locales.TotaldeTraslados)
                            For j As Integer = 1 To locales.ImportedeRetencion.Length - 1
                                cadena = cadena & "|" & locales.ImpuestodeRetencion(j)
                                cadena = cadena & "|" & CStr(locales.TasadeRetencion(j))
                                cadena = cadena & "|" & CStr(locales.ImportedeRetencion(j))
                            Next
                            For j As Integer = 1 To locales.ImportedeTraslado.Length - 1
                                cadena = cadena & "|" & locales.ImpuestodeTraslado(j)
                                cadena = cadena & "|" & CStr(locales.TasadeTraslado(j))
                                cadena = cadena & "|" & CStr(locales.ImportedeTraslado(j))
                            Next
                    End Select
                Next
            End If
        End If

        ' The closing "||" completes the string that the CrearCadena overloads return.
        cadena &= "||"
        Return cadena
    End Function

End Class
