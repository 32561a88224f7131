' Builds a version 2.2 comprobante either as XML bytes handed to CrearArchivo with a path, or as
' the pipe-delimited original string, from nested data classes the caller fills first. The caller
' creates Comprobante22, Emisor22, Receptor22 and Conceptos22, plus Impuestos22 and Complementos22
' when needed, and each Nuevo, Establecer or Agregar method validates its input and throws an
' ArgumentException with a numbered message on the first bad value. A CrearXML or CrearCadena
' overload then re-checks the main nodes through the private verificar functions and passes
' everything to CFDaXML, which assembles an XmlDocument, or to CFDaCadena, which concatenates
' fields. The string leaves out the seal, so it can be built with CrearCadena before CrearXML
' receives SelloDigital. Both builders share conventions: -1 marks an unset amount in
' Comprobante22 and Impuestos22, an empty string marks unset text, and every ReDim-grown array
' keeps slot 0 empty so readers start at index 1.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices


''' <summary>
''' Entry class with no fields of its own, so each public call works only on the objects passed in.
''' The nested classes below carry all the data and are reached as CFD22.Comprobante22,
''' CFD22.Emisor22 and so on; Option Strict Off lets the builders mix Double, Date, enum and String
''' values without explicit conversions.
''' </summary>
Public Class CFD22
    Implements iCFD22
    ''' <summary>
    ''' Full XML overload: validates the seal text and the Comprobante, Emisor and Receptor nodes,
    ''' deletes any file already at Ruta, and builds the document with the caller's Impuestos
    ''' enabled. Conceptos and Complementos are not checked here, unlike in CrearCadena, so a
    ''' document with an empty Conceptos element can be produced. Returns True on success; every
    ''' failure surfaces as an ArgumentException rather than a False result.
    ''' </summary>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22, ByVal Complementos As Complementos22, ByVal Impuestos As Impuestos22, ByVal Ruta As String) As Boolean Implements iCFD22.CrearXML
        ' The seal is tested after FiltroCadena mode 1, but the unfiltered SelloDigital is what
        ' CFDaXML writes into the sello attribute.
        If FiltroCadena(SelloDigital, 1).Length < 1 Then
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        Else
            ' Checks run in a fixed order, and each verificar function throws its own field-level
            ' error on the first failing field, so the caller sees the most specific message for
            ' the earliest bad node.
            If verificarComprobante(Comprobante) Then
                If verificarEmisor(Emisor) Then
                    If verificarReceptor(Receptor) Then
                        ' The old file is removed before the new bytes are built and written, so
                        ' if CFDaXML or CrearArchivo throws afterwards, nothing remains at Ruta.
                        If File.Exists(Ruta) Then
                            File.Delete(Ruta)
                        End If
                        ' True enables the attributes and children of the Impuestos element;
                        ' CFDaXML appends the Impuestos element whether or not this flag is set.
                        CrearArchivo(CFDaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos), Ruta)
                        Return True
                    Else
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If

        End If
    End Function

    ''' <summary>
    ''' Overload for documents without taxes: it passes Habilitar_Impuestos False with a fresh
    ''' Impuestos22, so CFDaXML still appends an Impuestos element but leaves it with no attributes
    ''' or children.
    ''' </summary>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22, ByVal Complementos As Complementos22, ByVal Ruta As String) As Boolean Implements iCFD22.CrearXML
        If FiltroCadena(SelloDigital, 1).Length < 1 Then
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        Else
            If verificarComprobante(Comprobante) Then
                If verificarEmisor(Emisor) Then
                    If verificarReceptor(Receptor) Then
                        If File.Exists(Ruta) Then
                            File.Delete(Ruta)
                        End If
                        ' The fresh Impuestos22 only fills the parameter; with the flag False,
                        ' CFDaXML never reads it.
                        CrearArchivo(CFDaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, False, New Impuestos22), Ruta)
                        Return True
                    Else
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        End If
    End Function

    ''' <summary>
    ''' Overload without complements: a new Complementos22 reports ValueAt False, so CFDaXML adds no
    ''' complement namespaces, schema locations or Complemento element. The iedu namespace can still
    ''' appear, because it is driven by the Conceptos rather than by Complementos.
    ''' </summary>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22, ByVal Impuestos As Impuestos22, ByVal Ruta As String) As Boolean Implements iCFD22.CrearXML
        If FiltroCadena(SelloDigital, 1).Length < 1 Then
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        Else
            If verificarComprobante(Comprobante) Then
                If verificarEmisor(Emisor) Then
                    If verificarReceptor(Receptor) Then
                        If File.Exists(Ruta) Then
                            File.Delete(Ruta)
                        End If
                        ' The caller's Impuestos are used with the flag True, so totals,
                        ' Retenciones and Traslados appear according to what was added to it.
                        CrearArchivo(CFDaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, New Complementos22, True, Impuestos), Ruta)
                        Return True
                    Else
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        End If
    End Function

    ''' <summary>
    ''' Minimal overload: no taxes and no complements, so the output carries an empty Impuestos
    ''' element and no Complemento element.
    ''' </summary>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22, ByVal Ruta As String) As Boolean Implements iCFD22.CrearXML
        If FiltroCadena(SelloDigital, 1).Length < 1 Then
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        Else
            If verificarComprobante(Comprobante) Then
                If verificarEmisor(Emisor) Then
                    If verificarReceptor(Receptor) Then
                        If File.Exists(Ruta) Then
                            File.Delete(Ruta)
                        End If
                        CrearArchivo(CFDaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, New Complementos22, False, New Impuestos22), Ruta)
                        Return True
                    Else
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        End If
    End Function

    ''' <summary>
    ''' Full original-string overload. It uses verificarComprobanteCadena, which skips the
    ''' noCertificado check because CFDaCadena never writes noCertificado, certificado, sello or
    ''' motivoDescuento. Unlike CrearXML it also requires at least one Concepto and, since a
    ''' Complementos22 is passed, at least one added complement.
    ''' </summary>
    Public Function CrearCadena(ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22, ByVal Complementos As Complementos22, ByVal Impuestos As Impuestos22) As String Implements iCFD22.CrearCadena
        If verificarComprobanteCadena(Comprobante) Then
            If verificarEmisor(Emisor) Then
                If verificarReceptor(Receptor) Then
                    If verificarConceptos(Conceptos) Then
                        ' verificarComplementos throws 2501 when no AgregarComplemento call was
                        ' made, so a caller without complements has to use an overload that takes
                        ' no Complementos22.
                        If verificarComplementos(Complementos) Then
                            Return CFDaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos)
                        Else
                            Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                        End If
                    Else
                        Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else
            Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    ''' <summary>
    ''' No taxes and no complements: the string ends with the concept fields followed by the closing
    ''' double pipe.
    ''' </summary>
    Public Function CrearCadena(ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22) As String Implements iCFD22.CrearCadena
        If verificarComprobanteCadena(Comprobante) Then
            If verificarEmisor(Emisor) Then
                If verificarReceptor(Receptor) Then
                    If verificarConceptos(Conceptos) Then
                        Return CFDaCadena(Comprobante, Emisor, Receptor, Conceptos, New Complementos22, False, New Impuestos22)
                    Else
                        Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else
            Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    ''' <summary>
    ''' Taxes enabled with an empty Complementos22, so only the Conceptos and tax sections follow
    ''' the receptor data.
    ''' </summary>
    Public Function CrearCadena(ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22, ByVal Impuestos As Impuestos22) As String Implements iCFD22.CrearCadena
        If verificarComprobanteCadena(Comprobante) Then
            If verificarEmisor(Emisor) Then
                If verificarReceptor(Receptor) Then
                    If verificarConceptos(Conceptos) Then
                        Return CFDaCadena(Comprobante, Emisor, Receptor, Conceptos, New Complementos22, True, Impuestos)
                    Else
                        Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else
            Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    ''' <summary>
    ''' Complements without taxes: Habilitar_Impuestos False means the fresh Impuestos22 is never
    ''' read, and the complement fields follow the concept fields directly.
    ''' </summary>
    Public Function CrearCadena(ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22, ByVal Complementos As Complementos22) As String Implements iCFD22.CrearCadena
        If verificarComprobanteCadena(Comprobante) Then
            If verificarEmisor(Emisor) Then
                If verificarReceptor(Receptor) Then
                    If verificarConceptos(Conceptos) Then
                        If verificarComplementos(Complementos) Then
                            Return CFDaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, False, New Impuestos22)
                        Else
                            Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                        End If
                    Else
                        Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else
            Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    ''' <summary>
    ''' Checks the Comprobante fields the XML needs, in the order fecha, formaDePago, noCertificado,
    ''' tipoDeComprobante, metodoDePago, LugarExpedicion, throwing on the first failure and
    ''' returning True otherwise. noCertificado is only tested for at least one character here; the
    ''' twenty-character rule lives in Comprobante22.Nuevo. A Comprobante22 whose Nuevo never ran
    ''' fails at formaDePago, since its string fields start empty.
    ''' </summary>
    Private Function verificarComprobante(ByVal c As Comprobante22) As Boolean
        If IsDate(c.fecha) Then
            If c.formaDePago.Length >= 1 Then
                If c.noCertificado.Length >= 1 Then
                    ' 0 to 2 are the three opTipoDeComprobante members; a Comprobante22 whose
                    ' Nuevo never ran still holds -1 here and fails.
                    If c.tipoDeComprobante >= 0 And c.tipoDeComprobante <= 2 Then
                        If c.metodoDePago.Length >= 1 Then
                            If c.LugarExpedicion.Length >= 1 Then
                                Return True
                            Else
                                Throw New ArgumentException("Error 2106: El campo LugarExpedicion del Comprobante debe contener como mínimo un caracter")
                            End If
                        Else
                            Throw New ArgumentException("Error 2105: El campo metodoDePago del Comprobante debe contener como mínimo un caracter")
                        End If
                    Else
                        Throw New ArgumentException("Error 2104: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
                    End If
                Else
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
    ''' Same as verificarComprobante minus the noCertificado test, since the original string has no
    ''' certificate number. Because one check is missing, the later messages carry lower numbers: an
    ''' empty LugarExpedicion reports 2105 here but 2106 in verificarComprobante.
    ''' </summary>
    Private Function verificarComprobanteCadena(ByVal c As Comprobante22) As Boolean
        If IsDate(c.fecha) Then
            If c.formaDePago.Length >= 1 Then
                If c.tipoDeComprobante >= 0 And c.tipoDeComprobante <= 2 Then
                    If c.metodoDePago.Length >= 1 Then
                        If c.LugarExpedicion.Length >= 1 Then
                            Return True
                        Else
                            Throw New ArgumentException("Error 2105: El campo LugarExpedicion del Comprobante debe contener como mínimo un caracter")
                        End If
                    Else
                        Throw New ArgumentException("Error 2104: El campo metodoDePago del Comprobante debe contener como mínimo un caracter")
                    End If
                Else
                    Throw New ArgumentException("Error 2103: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
                End If
            Else
                Throw New ArgumentException("Error 2102: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
            End If
        Else
            Throw New ArgumentException("Error 2101: El campo fecha debe contener un dato de tipo date/time")
        End If
    End Function

    ''' <summary>
    ''' Accepts only an rfc of exactly 12 or 13 characters: an 11- or 14-character value throws
    ''' 2201. Emisor22.Nuevo applies the same rule, so this mainly catches an Emisor22 whose Nuevo
    ''' never ran and whose rfc is still empty.
    ''' </summary>
    Private Function verificarEmisor(ByVal e As Emisor22) As Boolean
        If e.rfc.Length = 12 Or e.rfc.Length = 13 Then
            Return True
        Else
            Throw New ArgumentException("Error 2201: El campo rfc del Emisor debe contener como mínimo doce caracteres")
        End If
    End Function

    ''' <summary>
    ''' Same length rule as verificarEmisor, applied to the receptor rfc; an unset Receptor22 has an
    ''' empty rfc and fails here.
    ''' </summary>
    Private Function verificarReceptor(ByVal r As Receptor22) As Boolean
        If r.rfc.Length = 12 Or r.rfc.Length = 13 Then
            Return True
        Else
            Throw New ArgumentException("Error 2301: El campo rfc del Receptor debe contener como mínimo doce caracteres")
        End If
    End Function

    ''' <summary>
    ''' Requires at least one AgregarConcepto call; only the CrearCadena overloads run this check.
    ''' </summary>
    Private Function verificarConceptos(ByVal c As Conceptos22) As Boolean
        If c.Count() > 0 Then
            Return True
        Else
            Throw New ArgumentException("Error 2401: Deben existir registros en los Conceptos")
        End If
    End Function

    ''' <summary>
    ''' ValueAt becomes True on the first AgregarComplemento call and nothing sets it back to False,
    ''' so this only tells whether any complement was ever added.
    ''' </summary>
    Private Function verificarComplementos(ByVal cm As Complementos22) As Boolean
        If cm.ValueAt() = True Then
            Return True
        Else
            Throw New ArgumentException("Error 2501: Deben existir registros en los Complementos")
        End If
    End Function

    ''' <summary>
    ''' Builds the whole document in memory and returns its serialized bytes. Order matters:
    ''' namespace and schemaLocation attributes are gathered first from the complements and
    ''' concepts, then come the Comprobante attributes, then the Emisor, Receptor, Conceptos,
    ''' Impuestos and Complemento children in that order. Optional values are left out by the same
    ''' emptiness tests CFDaCadena uses, with -1 meaning unset for amounts. Nothing is written to
    ''' disk here.
    ''' </summary>
    Private Function CFDaXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22, ByVal Complementos As Complementos22, ByVal Habilitar_Impuestos As Boolean, ByVal Impuestos As Impuestos22) As Byte()
        Dim xmlDoc As New XmlDocument
        Dim esquemas As String

        'INICIO DEL ENCABEZADO DEL XML2

        'Creacion del nodo de declaracion
        Dim xmlDec As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        ' The declaration names UTF-8 with no standalone value, and XmlDocument.Save uses this
        ' declaration's encoding when it writes to the stream.
        xmlDoc.AppendChild(xmlDec)

        ' La raiz  
        Dim raiz As XmlElement = xmlDoc.CreateElement("Comprobante")

        ' Atributos
        Dim atributo As XmlAttribute
        Dim atributoVersion As XmlAttribute

        ' xmlns, xmlns:xsi and xsi:schemaLocation are created up front but appended later, so
        ' their values can be filled in after the complement and iedu scans have finished adding
        ' to esquemas.
        Dim atributoXmlns As XmlAttribute = xmlDoc.CreateAttribute("xmlns")
        Dim atributoXmlnsXsi As XmlAttribute = xmlDoc.CreateAttribute("xmlns:xsi")
        Dim atributoSchemaLocation As XmlAttribute = xmlDoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")

        'Namespace de la raiz
        atributoXmlns.Value = "http://www.sat.gob.mx/cfd/2"
        atributoXmlnsXsi.Value = "http://www.w3.org/2001/XMLSchema-instance"

        ' Schema locations are one space-separated list of namespace and schema pairs; each
        ' complement in use appends its own pair to this text before it is assigned to
        ' schemaLocation.
        esquemas = "http://www.sat.gob.mx/cfd/2 http://www.sat.gob.mx/sitio_internet/cfd/2/cfdv22.xsd"

        ' ValueAt is True once any complement was added. IsType keeps slot 0 unused, so Length >=
        ' 2 means at least one real entry, and the loop starts at index 1.
        If Complementos.ValueAt() = True Then
            If Complementos.IsType().Length >= 2 Then
                For i As Integer = 1 To Complementos.IsType().Length - 1
                    ' Type codes 0, 1 and 2 come from the three AgregarComplemento overloads
                    ' (donatarias, divisas, local taxes). If one kind was added twice, its schema
                    ' pair is appended twice to esquemas, while Attributes.Append replaces the
                    ' earlier xmlns attribute of the same name, so only one declaration stays on
                    ' the root.
                    Select Case Complementos.IsType(i)
                        Case 0
                            esquemas += " http://www.sat.gob.mx/donat http://www.sat.gob.mx/sitio_internet/cfd/donat/donat11.xsd"
                            Dim atributor As XmlAttribute = xmlDoc.CreateAttribute("xmlns:donat")
                            atributor.Value = "http://www.sat.gob.mx/donat"
                            raiz.Attributes.Append(atributor)
                        Case 1
                            esquemas += " http://www.sat.gob.mx/divisas http://www.sat.gob.mx/sitio_internet/cfd/divisas/divisas.xsd"
                            Dim atributod As XmlAttribute = xmlDoc.CreateAttribute("xmlns:divisas")
                            atributod.Value = "http://www.sat.gob.mx/divisas"
                            raiz.Attributes.Append(atributod)
                        Case 2
                            esquemas += " http://www.sat.gob.mx/implocal http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd"
                            Dim atributol As XmlAttribute = xmlDoc.CreateAttribute("xmlns:implocal")
                            atributol.Value = "http://www.sat.gob.mx/implocal"
                            raiz.Attributes.Append(atributol)
                    End Select

                Next
            End If
        End If

        'Verificador del complemento iedu en los Conceptos
        For i As Integer = 0 To Conceptos.Count() - 1
            ' The iedu namespace is declared once if any concept carries a student complement;
            ' Exit For stops at the first match so its pair is not repeated in schemaLocation.
            ' Only the AgregarConcepto overloads that take an InstitucionEducativa22 set iedu
            ' True.
            If Conceptos.Read(i).iedu = True Then
                esquemas += " http://www.sat.gob.mx/iedu http://www.sat.gob.mx/sitio_internet/cfd/iedu/iedu.xsd"
                Dim atributoi As XmlAttribute = xmlDoc.CreateAttribute("xmlns:iedu")
                atributoi.Value = "http://www.sat.gob.mx/iedu"
                raiz.Attributes.Append(atributoi)
                Exit For
            End If
        Next


        ' Assigned only now, after every complement and iedu pair has been added to esquemas.
        atributoSchemaLocation.Value = esquemas

        'Agregando el namespace
        raiz.Attributes.Append(atributoXmlns)
        ' Root attribute order follows these Append calls: any complement namespace declarations
        ' first, then xmlns, xsi:schemaLocation and xmlns:xsi, then version and the data
        ' attributes in the order below.
        raiz.Attributes.Append(atributoSchemaLocation)
        raiz.Attributes.Append(atributoXmlnsXsi)

        'Creando atributo de version 2.2 en el raiz
        atributoVersion = xmlDoc.CreateAttribute("version")
        ' The version text is fixed; CFDaCadena likewise opens its string with 2.2.
        atributoVersion.Value = "2.2"
        raiz.Attributes.Append(atributoVersion)


        ' serie is optional: an empty value omits the attribute, and CFDaCadena drops its field
        ' under the same test.
        If Comprobante.serie.Length >= 1 Then
            'Asignar atributo Serie
            Dim atributoSerie As XmlAttribute = xmlDoc.CreateAttribute("serie")
            atributoSerie.Value = Comprobante.serie
            raiz.Attributes.Append(atributoSerie)
        End If

        'Asignar atributo Folio
        atributo = xmlDoc.CreateAttribute("folio")
        ' folio is always written, even when Nuevo stored an empty value for it.
        atributo.Value = Comprobante.folio
        raiz.Attributes.Append(atributo)

        'Asignar atributo Fecha
        atributo = xmlDoc.CreateAttribute("fecha")
        ' The Date becomes year-month-day, a literal T, then 24-hour time with seconds; CFDaCadena
        ' formats fecha with the same pattern so the two outputs agree.
        atributo.Value = Format(Comprobante.fecha, "yyyy-MM-ddTHH:mm:ss")
        raiz.Attributes.Append(atributo)

        'Asignar atributo Sello
        atributo = xmlDoc.CreateAttribute("sello")
        ' The seal is inserted as given; it is not part of the original string, so adding it does
        ' not change what CrearCadena returns for the same data.
        atributo.Value = SelloDigital
        raiz.Attributes.Append(atributo)

        'Asignar atributo FormaDePago
        atributo = xmlDoc.CreateAttribute("formaDePago")
        atributo.Value = Comprobante.formaDePago
        raiz.Attributes.Append(atributo)


        'Asignar atributo NumeroCertificado
        atributo = xmlDoc.CreateAttribute("noCertificado")
        atributo.Value = Comprobante.noCertificado
        raiz.Attributes.Append(atributo)

        ' certificado and motivoDescuento appear only in the XML; CFDaCadena writes
        ' condicionesDePago under the same test as here but never writes certificado or
        ' motivoDescuento.
        If Comprobante.certificado.Length >= 1 Then
            'Asignar atributo Certificado
            Dim atributoCertificado As XmlAttribute = xmlDoc.CreateAttribute("certificado")
            atributoCertificado.Value = Comprobante.certificado
            raiz.Attributes.Append(atributoCertificado)
        End If


        If Comprobante.condicionesDePago.Length >= 1 Then
            ' Asignar atributo condicionesDePago
            Dim atributoCondiciones As XmlAttribute = xmlDoc.CreateAttribute("condicionesDePago")
            atributoCondiciones.Value = Comprobante.condicionesDePago
            raiz.Attributes.Append(atributoCondiciones)
        End If

        'Asignar atributo Subtotal
        atributo = xmlDoc.CreateAttribute("subTotal")
        ' subTotal is a Double, so under Option Strict Off it is turned into text with the current
        ' culture's number format and without trailing zeros; 150.5 is written as 150.5, not
        ' 150.500000. total, descuento and the tax amounts follow the same rule.
        atributo.Value = Comprobante.subTotal
        raiz.Attributes.Append(atributo)

        ' descuento defaults to -1 in Comprobante22, so the attribute appears only when a value
        ' was given; an explicit 0 is written as 0.
        If Comprobante.descuento >= 0 Then
            ' Asginar el atributo descuento
            Dim atributoDescuento As XmlAttribute = xmlDoc.CreateAttribute("descuento")
            atributoDescuento.Value = Comprobante.descuento
            raiz.Attributes.Append(atributoDescuento)
        End If


        If Comprobante.motivoDescuento.Length >= 1 Then
            ' Asginar el atributo motivoDescuento
            Dim atributoDescuento As XmlAttribute = xmlDoc.CreateAttribute("motivoDescuento")
            atributoDescuento.Value = Comprobante.motivoDescuento
            raiz.Attributes.Append(atributoDescuento)
        End If

        'Asignar atributo NoAprobacion
        atributo = xmlDoc.CreateAttribute("noAprobacion")
        ' noAprobacion and anoAprobacion are Integers and always written; they are 0 if Nuevo
        ' never ran.
        atributo.Value = Comprobante.noAprobacion
        raiz.Attributes.Append(atributo)

        'Asignar atributo AnoAprobacion
        atributo = xmlDoc.CreateAttribute("anoAprobacion")
        atributo.Value = Comprobante.anoAprobacion
        raiz.Attributes.Append(atributo)

        ' TipoCambio and Moneda are kept as text, so they are written exactly as
        ' Comprobante22.Nuevo filtered them, and omitted when empty.
        If Comprobante.TipoCambio.Length >= 1 Then
            ' Asginar el atributo tipo de cambio
            Dim atributoTC As XmlAttribute = xmlDoc.CreateAttribute("TipoCambio")
            atributoTC.Value = Comprobante.TipoCambio
            raiz.Attributes.Append(atributoTC)
        End If

        If Comprobante.Moneda.Length >= 1 Then
            ' Asginar el atributo Moneda
            Dim atributoM As XmlAttribute = xmlDoc.CreateAttribute("Moneda")
            atributoM.Value = Comprobante.Moneda
            raiz.Attributes.Append(atributoM)
        End If

        'Asignar atributo Total
        atributo = xmlDoc.CreateAttribute("total")
        atributo.Value = Comprobante.total
        raiz.Attributes.Append(atributo)

        'Asignar atributo MetodoDePago
        atributo = xmlDoc.CreateAttribute("metodoDePago")
        atributo.Value = Comprobante.metodoDePago
        raiz.Attributes.Append(atributo)

        'Asignar atributo tipoDeComprobante
        atributo = xmlDoc.CreateAttribute("tipoDeComprobante")
        ' The property returns opTipoDeComprobante, so ToString yields the member name: 0 gives
        ' ingreso, 1 egreso, 2 traslado.
        atributo.Value = Comprobante.tipoDeComprobante.ToString()
        raiz.Attributes.Append(atributo)

        'Asignar atributo LugarDeExpedicion
        atributo = xmlDoc.CreateAttribute("LugarExpedicion")
        atributo.Value = Comprobante.LugarExpedicion
        raiz.Attributes.Append(atributo)

        If Comprobante.NumCtaPago.Length >= 1 Then
            ' Asignar numero de cuenta 
            Dim atributoNCP As XmlAttribute = xmlDoc.CreateAttribute("NumCtaPago")
            atributoNCP.Value = Comprobante.NumCtaPago
            raiz.Attributes.Append(atributoNCP)
        End If
        'CFD 2.2 ---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        If Comprobante.FolioFiscalOrig.Length >= 1 Then
            Dim atributoFFO As XmlAttribute = xmlDoc.CreateAttribute("FolioFiscalOrig")
            atributoFFO.Value = Comprobante.FolioFiscalOrig
            raiz.Attributes.Append(atributoFFO)
        End If

        If Comprobante.SerieFolioFiscalOrig.Length >= 1 Then
            Dim atributoSFFO As XmlAttribute = xmlDoc.CreateAttribute("SerieFolioFiscalOrig")
            atributoSFFO.Value = Comprobante.SerieFolioFiscalOrig
            raiz.Attributes.Append(atributoSFFO)
        End If

        ' A Date is compared with text under Option Strict Off, so the text is converted to a Date
        ' first. That text equals the default of Nuevo's optional FechaFolioFiscalOrig, so only a
        ' strictly later date is written; a Comprobante22 whose Nuevo never ran holds the minimum
        ' Date and is also skipped.
        If Comprobante.FechaFolioFiscalOrig > "1/1/1991" Then
            Dim atributoFFFO As XmlAttribute = xmlDoc.CreateAttribute("FechaFolioFiscalOrig")
            atributoFFFO.Value = Format(Comprobante.FechaFolioFiscalOrig, "yyyy-MM-ddTHH:mm:ss")
            raiz.Attributes.Append(atributoFFFO)
        End If

        ' MontoFolioFiscalOrig defaults to -1, so the attribute appears only when a non-negative
        ' amount was supplied; 0 is written.
        If Comprobante.MontoFolioFiscalOrig >= 0 Then
            Dim atributoMFFO As XmlAttribute = xmlDoc.CreateAttribute("MontoFolioFiscalOrig")
            atributoMFFO.Value = Comprobante.MontoFolioFiscalOrig
            raiz.Attributes.Append(atributoMFFO)
        End If


        'Inicio del Nodo Emisor

        Dim Emisores As XmlElement


        'Creacion nodo raiz Emisor
        Emisores = xmlDoc.CreateElement("Emisor")

        Dim atributoEmisor As XmlAttribute
        'Creacion atributo rfc de Emisor
        atributoEmisor = xmlDoc.CreateAttribute("rfc")
        ' rfc was already uppercased by Emisor22.Nuevo and length-checked there and in
        ' verificarEmisor.
        atributoEmisor.Value = Emisor.rfc
        Emisores.Attributes.Append(atributoEmisor)


        ' Emisor22.Nuevo throws 2202 for an empty nombre, so for an Emisor22 whose Nuevo completed
        ' this attribute is present; the test matters only for a partly filled object.
        If Emisor.nombre.Length >= 1 Then
            Dim atributoEmisorn As XmlAttribute
            'Creacion atributo nombre de Emisor
            atributoEmisorn = xmlDoc.CreateAttribute("nombre")
            atributoEmisorn.Value = Emisor.nombre
            Emisores.Attributes.Append(atributoEmisorn)
        End If


        'INICIO DE LOS NODOS HIJO DE EMISOR-DomicilioFiscal
        Dim Nodo_DomicilioFiscal_2 As XmlElement


        ' ValueAt reports the df flag, set only by a successful EstablecerDomicilioFiscal, and
        ' ReadAt returns the stored DomicilioFiscal22.
        If Emisor.ValueAt() = True Then
            Dim DomicilioFiscal As Emisor22.DomicilioFiscal22 = Emisor.ReadAt()

            Nodo_DomicilioFiscal_2 = xmlDoc.CreateElement("DomicilioFiscal")

            Dim dfat2 As XmlAttribute
            'Creacion atributo calle del Domicilio Fiscal
            dfat2 = xmlDoc.CreateAttribute("calle")
            ' calle, municipio, estado, pais and codigoPostal are written without a length test
            ' because EstablecerDomicilioFiscal refuses a DomicilioFiscal22 missing any of them.
            dfat2.Value = DomicilioFiscal.calle
            Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)

            If DomicilioFiscal.noExterior.Length >= 1 Then
                dfat2 = xmlDoc.CreateAttribute("noExterior")
                dfat2.Value = DomicilioFiscal.noExterior
                Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)
            End If

            If DomicilioFiscal.noInterior.Length >= 1 Then
                dfat2 = xmlDoc.CreateAttribute("noInterior")
                dfat2.Value = DomicilioFiscal.noInterior
                Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)
            End If


            If DomicilioFiscal.colonia.Length >= 1 Then
                dfat2 = xmlDoc.CreateAttribute("colonia")
                dfat2.Value = DomicilioFiscal.colonia
                Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)
            End If

            If DomicilioFiscal.localidad.Length >= 1 Then
                dfat2 = xmlDoc.CreateAttribute("localidad")
                dfat2.Value = DomicilioFiscal.localidad
                Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)
            End If

            If DomicilioFiscal.referencia.Length >= 1 Then
                dfat2 = xmlDoc.CreateAttribute("referencia")
                dfat2.Value = DomicilioFiscal.referencia
                Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)
            End If

            dfat2 = xmlDoc.CreateAttribute("municipio")
            dfat2.Value = DomicilioFiscal.municipio
            Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)

            dfat2 = xmlDoc.CreateAttribute("estado")
            dfat2.Value = DomicilioFiscal.estado
            Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)

            dfat2 = xmlDoc.CreateAttribute("pais")
            dfat2.Value = DomicilioFiscal.pais
            Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)

            dfat2 = xmlDoc.CreateAttribute("codigoPostal")
            dfat2.Value = DomicilioFiscal.codigoPostal
            Nodo_DomicilioFiscal_2.Attributes.Append(dfat2)

            Emisores.AppendChild(Nodo_DomicilioFiscal_2)


        End If

        'INICIO DE LOS NODOS HIJO DE EMISOR-ExpedidoEN
        Dim Nodo_ExpedidoEN_2 As XmlElement

        ' Value reports the ex flag from EstablecerExpedidoEn and Read returns the stored
        ' ExpedidoEn22; only pais is guaranteed there, so every other attribute is optional.
        If Emisor.Value() = True Then
            Dim ExpedidoEN As Emisor22.ExpedidoEn22 = Emisor.Read()

            Nodo_ExpedidoEN_2 = xmlDoc.CreateElement("ExpedidoEn")

            If ExpedidoEN.calle.Length >= 1 Then
                Dim atributoeen As XmlAttribute
                atributoeen = xmlDoc.CreateAttribute("calle")
                atributoeen.Value = ExpedidoEN.calle
                Nodo_ExpedidoEN_2.Attributes.Append(atributoeen)
            End If

            If ExpedidoEN.noExterior.Length >= 1 Then
                Dim atributoeen As XmlAttribute
                atributoeen = xmlDoc.CreateAttribute("noExterior")
                atributoeen.Value = ExpedidoEN.noExterior
                Nodo_ExpedidoEN_2.Attributes.Append(atributoeen)
            End If

            If ExpedidoEN.noInterior.Length >= 1 Then
                Dim atributoeen As XmlAttribute
                atributoeen = xmlDoc.CreateAttribute("noInterior")
                atributoeen.Value = ExpedidoEN.noInterior
                Nodo_ExpedidoEN_2.Attributes.Append(atributoeen)
            End If

            If ExpedidoEN.colonia.Length >= 1 Then
                Dim atributoeen As XmlAttribute
                atributoeen = xmlDoc.CreateAttribute("colonia")
                atributoeen.Value = ExpedidoEN.colonia
                Nodo_ExpedidoEN_2.Attributes.Append(atributoeen)
            End If

            If ExpedidoEN.localidad.Length >= 1 Then
                Dim atributoeen As XmlAttribute
                atributoeen = xmlDoc.CreateAttribute("localidad")
                atributoeen.Value = ExpedidoEN.localidad
                Nodo_ExpedidoEN_2.Attributes.Append(atributoeen)
            End If

            If ExpedidoEN.referencia.Length >= 1 Then
                Dim atributoeen As XmlAttribute
                atributoeen = xmlDoc.CreateAttribute("referencia")
                atributoeen.Value = ExpedidoEN.referencia
                Nodo_ExpedidoEN_2.Attributes.Append(atributoeen)
            End If

            If ExpedidoEN.municipio.Length >= 1 Then
                Dim atributoeen As XmlAttribute
                atributoeen = xmlDoc.CreateAttribute("municipio")
                atributoeen.Value = ExpedidoEN.municipio
                Nodo_ExpedidoEN_2.Attributes.Append(atributoeen)
            End If

            If ExpedidoEN.estado.Length >= 1 Then
                Dim atributoeen As XmlAttribute
                atributoeen = xmlDoc.CreateAttribute("estado")
                atributoeen.Value = ExpedidoEN.estado
                Nodo_ExpedidoEN_2.Attributes.Append(atributoeen)
            End If

            ' pais is unconditional because EstablecerExpedidoEn rejects an ExpedidoEn22 with an
            ' empty pais.
            Dim atributoeen2 As XmlAttribute
            atributoeen2 = xmlDoc.CreateAttribute("pais")
            atributoeen2.Value = ExpedidoEN.pais
            Nodo_ExpedidoEN_2.Attributes.Append(atributoeen2)

            If ExpedidoEN.codigoPostal.Length >= 1 Then
                Dim atributoeen As XmlAttribute
                atributoeen = xmlDoc.CreateAttribute("codigoPostal")
                atributoeen.Value = ExpedidoEN.codigoPostal
                Nodo_ExpedidoEN_2.Attributes.Append(atributoeen)
            End If

            Emisores.AppendChild(Nodo_ExpedidoEN_2)

        End If

        'INICIO DE LOS NODOS HIJO DE EMISOR-RegimenFiscal
        Dim Nodo_RegimenFiscal_2 As XmlElement
        ' ReadValue returns the RegimenFiscal22 that Emisor22.Nuevo required to hold at least one
        ' entry. Slot 0 of Regimen is never filled, so the loop starts at 1 and emits one
        ' RegimenFiscal child per AgregarRegimen call, in call order.
        Dim RegimenFiscal As Emisor22.RegimenFiscal22 = Emisor.ReadValue

        For i As Integer = 1 To RegimenFiscal.Regimen.Length - 1
            Nodo_RegimenFiscal_2 = xmlDoc.CreateElement("RegimenFiscal")
            Dim deRF As XmlAttribute = xmlDoc.CreateAttribute("Regimen")
            deRF.Value = RegimenFiscal.Regimen(i)
            Nodo_RegimenFiscal_2.Attributes.Append(deRF)
            Emisores.AppendChild(Nodo_RegimenFiscal_2)
        Next


        'AÑADIR EL NODO EMISOR

        raiz.AppendChild(Emisores)

        'FIN DEL NODO EMISOR

        'Inicio del Nodo Receptor

        Dim Nodo_Receptor_2 As XmlElement

        'Creacion nodo raiz Receptor
        Nodo_Receptor_2 = xmlDoc.CreateElement("Receptor")

        Dim atributoReceptor As XmlAttribute
        'Creacion atributo rfc de Receptor
        atributoReceptor = xmlDoc.CreateAttribute("rfc")
        atributoReceptor.Value = Receptor.rfc
        Nodo_Receptor_2.Attributes.Append(atributoReceptor)


        If Receptor.nombre.Length >= 1 Then
            Dim atributoReceptorn As XmlAttribute
            'Creacion atributo nombre de Receptor
            atributoReceptorn = xmlDoc.CreateAttribute("nombre")
            atributoReceptorn.Value = Receptor.nombre
            Nodo_Receptor_2.Attributes.Append(atributoReceptorn)
        End If


        'Inicio de los nodos hijo de Receptor - Domicilio 2
        If Receptor.Value() = True Then
            ' Value reports the rm flag from EstablecerDomicilio and Read returns the stored
            ' Domicilio22; only pais is guaranteed, so it is the single unconditional attribute
            ' below.
            Dim Domicilio_2 As Receptor22.Domicilio22 = Receptor.Read()
            Dim Nodo_Domicilio_2 As XmlElement
            Nodo_Domicilio_2 = xmlDoc.CreateElement("Domicilio")


            If Domicilio_2.calle.Length >= 1 Then
                Dim adcalle As XmlAttribute = xmlDoc.CreateAttribute("calle")
                adcalle.Value = Domicilio_2.calle
                Nodo_Domicilio_2.Attributes.Append(adcalle)
            End If

            If Domicilio_2.noExterior.Length >= 1 Then
                Dim adn As XmlAttribute = xmlDoc.CreateAttribute("noExterior")
                adn.Value = Domicilio_2.noExterior
                Nodo_Domicilio_2.Attributes.Append(adn)
            End If

            If Domicilio_2.noInterior.Length >= 1 Then
                Dim adn As XmlAttribute = xmlDoc.CreateAttribute("noInterior")
                adn.Value = Domicilio_2.noInterior
                Nodo_Domicilio_2.Attributes.Append(adn)
            End If

            If Domicilio_2.colonia.Length >= 1 Then
                Dim adcolonia As XmlAttribute = xmlDoc.CreateAttribute("colonia")
                adcolonia.Value = Domicilio_2.colonia
                Nodo_Domicilio_2.Attributes.Append(adcolonia)
            End If

            If Domicilio_2.localidad.Length >= 1 Then
                Dim adl As XmlAttribute = xmlDoc.CreateAttribute("localidad")
                adl.Value = Domicilio_2.localidad
                Nodo_Domicilio_2.Attributes.Append(adl)
            End If

            If Domicilio_2.referencia.Length >= 1 Then
                Dim adr As XmlAttribute = xmlDoc.CreateAttribute("referencia")
                adr.Value = Domicilio_2.referencia
                Nodo_Domicilio_2.Attributes.Append(adr)
            End If

            If Domicilio_2.municipio.Length >= 1 Then
                Dim adm As XmlAttribute = xmlDoc.CreateAttribute("municipio")
                adm.Value = Domicilio_2.municipio
                Nodo_Domicilio_2.Attributes.Append(adm)
            End If

            If Domicilio_2.estado.Length >= 1 Then
                Dim ade As XmlAttribute = xmlDoc.CreateAttribute("estado")
                ade.Value = Domicilio_2.estado
                Nodo_Domicilio_2.Attributes.Append(ade)
            End If


            ' pais is written without a test because EstablecerDomicilio rejects a Domicilio22
            ' whose pais is empty.
            Dim adp As XmlAttribute = xmlDoc.CreateAttribute("pais")
            adp.Value = Domicilio_2.pais
            Nodo_Domicilio_2.Attributes.Append(adp)

            If Domicilio_2.codigoPostal.Length >= 1 Then
                Dim adc As XmlAttribute = xmlDoc.CreateAttribute("codigoPostal")
                adc.Value = Domicilio_2.codigoPostal
                Nodo_Domicilio_2.Attributes.Append(adc)
            End If

            Nodo_Receptor_2.AppendChild(Nodo_Domicilio_2)

        End If
        'Fin de los nodos hijos de Receptor-Domicilio 2

        'Añadir el nodo Receptor
        raiz.AppendChild(Nodo_Receptor_2)

        'Fin del Nodo Receptor

        'Inicio del Nodo Conceptos

        Dim Nodo_Conceptos_2 As XmlElement

        'Creacion nodo raiz Conceptos
        Nodo_Conceptos_2 = xmlDoc.CreateElement("Conceptos")


        ' One Concepto child per stored item, in the order AgregarConcepto was called; Read(i)
        ' returns the resConcepto stored at that position.
        For i As Integer = 0 To Conceptos.Count() - 1
            Dim Item As Conceptos22.resConcepto = Conceptos.Read(i)

            'Creacion del nodo interior Concepto
            Dim Nodo_Concepto_2 As XmlElement = xmlDoc.CreateElement("Concepto")

            Dim atributoIcantidad As XmlAttribute = xmlDoc.CreateAttribute("cantidad")
            ' cantidad, valorUnitario and importe are Doubles already rounded to six decimals by
            ' AgregarConcepto; they are written in the current culture's format without trailing
            ' zeros.
            atributoIcantidad.Value = Item.cantidad
            Nodo_Concepto_2.Attributes.Append(atributoIcantidad)

            Dim atributoIunidad As XmlAttribute = xmlDoc.CreateAttribute("unidad")
            ' unidad is written even when empty, since AgregarConcepto does not require it.
            atributoIunidad.Value = Item.unidad
            Nodo_Concepto_2.Attributes.Append(atributoIunidad)

            ' The overloads without noIdentificacion store an empty string, so the attribute is
            ' then omitted.
            If Item.noIdentificacion.Length >= 1 Then
                Dim atributoInoi As XmlAttribute = xmlDoc.CreateAttribute("noIdentificacion")
                atributoInoi.Value = Item.noIdentificacion
                Nodo_Concepto_2.Attributes.Append(atributoInoi)
            End If

            Dim atributoIdescripcion As XmlAttribute = xmlDoc.CreateAttribute("descripcion")
            atributoIdescripcion.Value = Item.descripcion
            Nodo_Concepto_2.Attributes.Append(atributoIdescripcion)

            Dim atributoIValorU As XmlAttribute = xmlDoc.CreateAttribute("valorUnitario")
            atributoIValorU.Value = Item.valorUnitario
            Nodo_Concepto_2.Attributes.Append(atributoIValorU)

            Dim atributoIImporte As XmlAttribute = xmlDoc.CreateAttribute("importe")
            atributoIImporte.Value = Item.importe
            Nodo_Concepto_2.Attributes.Append(atributoIImporte)

            'INICIO DE LOS ATRIBUTOS INFORMACION ADUANERA
            If Item.ia = True Then
                ' Pedimento arrays keep slot 0 empty, so the loop starts at 1. An entry is written
                ' only if its numero is non-empty; AgregarPedimento grows the arrays before
                ' validating, so a call that threw on numero leaves a slot with an empty numero
                ' that this test skips.
                Dim ia As Conceptos22.InformacionAduanera22 = Item.InformacionAduanera
                For e As Integer = 1 To ia.numero.Length - 1
                    If IsDate(ia.fecha(e)) = True And ia.numero(e) <> "" Then
                        Dim Nodo_InformacionAduanera As XmlElement = xmlDoc.CreateElement("InformacionAduanera")

                        Dim adNumero As XmlAttribute = xmlDoc.CreateAttribute("numero")
                        adNumero.Value = ia.numero(e)
                        Nodo_InformacionAduanera.Attributes.Append(adNumero)

                        Dim adFecha As XmlAttribute = xmlDoc.CreateAttribute("fecha")
                        ' Customs dates carry only year-month-day, unlike the comprobante fecha.
                        adFecha.Value = Format(ia.fecha(e), "yyyy-MM-dd")
                        Nodo_InformacionAduanera.Attributes.Append(adFecha)

                        ' aduana is optional per pedimento and is omitted for an entry whose
                        ' aduana is empty.
                        If ia.aduana(e) <> "" Then
                            Dim adAduana As XmlAttribute = xmlDoc.CreateAttribute("aduana")
                            adAduana.Value = ia.aduana(e)
                            Nodo_InformacionAduanera.Attributes.Append(adAduana)
                        End If

                        Nodo_Concepto_2.AppendChild(Nodo_InformacionAduanera)
                    End If
                Next
            End If

            'INICIO DE LOS ATRIBUTOS CUENTA PREDIAL
            If Item.cp = True Then
                ' The CuentaPredial child is written only when its numero is non-empty;
                ' CuentaPredial22.Nuevo enforces a non-empty numero, so the skipped case is an
                ' instance whose Nuevo never ran.
                Dim cp As Conceptos22.CuentaPredial22 = Item.CuentaPredial
                If cp.numero <> "" Then
                    Dim Nodo_CuentaPredial As XmlElement = xmlDoc.CreateElement("CuentaPredial")

                    Dim adNumero As XmlAttribute = xmlDoc.CreateAttribute("numero")
                    adNumero.Value = cp.numero
                    Nodo_CuentaPredial.Attributes.Append(adNumero)

                    Nodo_Concepto_2.AppendChild(Nodo_CuentaPredial)
                End If
            End If


            ' _____________________________________________________________NODOS COMPLEMENTO - INSTITUCION EDUCATIVA ___________________________________________________________________________________________

            If Item.iedu = True Then
                ' The student data goes inside a ComplementoConcepto wrapper as a prefixed
                ' instEducativas element in the iedu namespace, whose declaration was put on the
                ' root earlier. It is skipped when nombreAlumno is empty or Nothing, which happens
                ' only for an InstitucionEducativa22 whose Nuevo never completed.
                Dim ie As Conceptos22.InstitucionEducativa22 = Item.InstitucionEducativa
                If ie.nombreAlumno <> "" Then
                    Dim Nodo_Complemento_Concepto As XmlElement = xmlDoc.CreateElement("ComplementoConcepto")
                    Dim nodo_iedu As XmlElement = xmlDoc.CreateElement("iedu", "instEducativas", "http://www.sat.gob.mx/iedu")

                    ' version comes fixed from InstitucionEducativa22, and nivelEducativo is the
                    ' enum member name with underscores turned into spaces.
                    Dim adVersion As XmlAttribute = xmlDoc.CreateAttribute("version")
                    adVersion.Value = ie.version
                    nodo_iedu.Attributes.Append(adVersion)

                    Dim adNombreAlumno As XmlAttribute = xmlDoc.CreateAttribute("nombreAlumno")
                    adNombreAlumno.Value = ie.nombreAlumno
                    nodo_iedu.Attributes.Append(adNombreAlumno)

                    Dim adCURP As XmlAttribute = xmlDoc.CreateAttribute("CURP")
                    adCURP.Value = ie.CURP
                    nodo_iedu.Attributes.Append(adCURP)

                    Dim adNivelEducativo As XmlAttribute = xmlDoc.CreateAttribute("nivelEducativo")
                    adNivelEducativo.Value = ie.nivelEducativo
                    nodo_iedu.Attributes.Append(adNivelEducativo)

                    Dim adAutRVOE As XmlAttribute = xmlDoc.CreateAttribute("autRVOE")
                    adAutRVOE.Value = ie.autRVOE
                    nodo_iedu.Attributes.Append(adAutRVOE)

                    ' rfcPago stays Nothing when it was not supplied, and VB string comparison
                    ' treats Nothing as equal to the empty string, so the attribute is omitted in
                    ' that case too.
                    If ie.rfcPago = "" Then
                    Else
                        Dim adRfcPago As XmlAttribute = xmlDoc.CreateAttribute("rfcPago")
                        adRfcPago.Value = ie.rfcPago
                        nodo_iedu.Attributes.Append(adRfcPago)
                    End If

                    Nodo_Complemento_Concepto.AppendChild(nodo_iedu)
                    Nodo_Concepto_2.AppendChild(Nodo_Complemento_Concepto)
                End If
            End If

            'Añadir el nodo concepto al Nodo Conceptos
            Nodo_Conceptos_2.AppendChild(Nodo_Concepto_2)

        Next

        'Añadir el nodo conceptos
        raiz.AppendChild(Nodo_Conceptos_2)

        'Fin del nodo Conceptos - Version 2


        'Inicio del Nodo Impuestos
        Dim Nodo_Impuestos_2 As XmlElement

        'Creacion nodo raiz Impuestos
        Nodo_Impuestos_2 = xmlDoc.CreateElement("Impuestos")

        'VALIDAMOS SI SE DEBEN HABILITAR LOS IMPUESTOS DENTRO DEL XML
        If Habilitar_Impuestos = True Then

            ' Reached only when Habilitar_Impuestos is True; otherwise the Impuestos element
            ' appended after this block stays empty. Each total starts at -1 in Impuestos22 and
            ' becomes 0 plus the amounts on the first Agregar call, so a total attribute appears
            ' only if that kind of tax was added.
            If Impuestos.totalImpuestosRetenidos >= 0 Then
                Dim atributoTotalImpuestos As XmlAttribute = xmlDoc.CreateAttribute("totalImpuestosRetenidos")
                atributoTotalImpuestos.Value = Impuestos.totalImpuestosRetenidos
                Nodo_Impuestos_2.Attributes.Append(atributoTotalImpuestos)
            End If

            If Impuestos.totalImpuestosTrasladados >= 0 Then
                Dim atributoTotalImpuestos As XmlAttribute = xmlDoc.CreateAttribute("totalImpuestosTrasladados")
                atributoTotalImpuestos.Value = Impuestos.totalImpuestosTrasladados
                Nodo_Impuestos_2.Attributes.Append(atributoTotalImpuestos)
            End If


            ' IsRead is the retention flag set by AgregarImpuestosRetenidos; without it no
            ' Retenciones element is emitted.
            If Impuestos.IsRead() = True Then

                'INICIO DE IMPUESTOS RETENCIONES
                Dim Nodo_Retenciones As XmlElement
                Nodo_Retenciones = xmlDoc.CreateElement("Retenciones")

                ' ImpuestoRetenciones and ImporteRetenciones grow together, so index i pairs a tax
                ' name with its amount; slot 0 is unused.
                For i As Integer = 1 To Impuestos.ImpuestoRetenciones.Length - 1
                    Dim Nodo_Retencion As XmlElement = xmlDoc.CreateElement("Retencion")

                    Dim atributoImpuesto As XmlAttribute = xmlDoc.CreateAttribute("impuesto")
                    atributoImpuesto.Value = Impuestos.ImpuestoRetenciones(i)
                    Nodo_Retencion.Attributes.Append(atributoImpuesto)

                    Dim atributoImporte As XmlAttribute = xmlDoc.CreateAttribute("importe")
                    atributoImporte.Value = Impuestos.ImporteRetenciones(i)
                    Nodo_Retencion.Attributes.Append(atributoImporte)

                    Nodo_Retenciones.AppendChild(Nodo_Retencion)
                Next

                Nodo_Impuestos_2.AppendChild(Nodo_Retenciones)
                'FIN DE IMPUESTOS RETENCIONES

            End If

            ' IsReadAt is the transfer flag set by AgregarImpuestosTrasladados; without it no
            ' Traslados element is emitted.
            If Impuestos.IsReadAt() = True Then

                'INICIO DE IMPUESTOS TRASLADOS
                Dim Nodo_Traslados As XmlElement
                Nodo_Traslados = xmlDoc.CreateElement("Traslados")

                ' The three transfer arrays share one length, so bounding the loop by
                ' ImporteTraslados visits the same entries CFDaCadena reaches through
                ' ImpuestoTraslados.
                For i As Integer = 1 To Impuestos.ImporteTraslados.Length - 1
                    Dim Nodo_Traslado As XmlElement = xmlDoc.CreateElement("Traslado")

                    Dim atributoImpuesto As XmlAttribute = xmlDoc.CreateAttribute("impuesto")
                    atributoImpuesto.Value = Impuestos.ImpuestoTraslados(i)
                    Nodo_Traslado.Attributes.Append(atributoImpuesto)

                    Dim atributoTasa As XmlAttribute = xmlDoc.CreateAttribute("tasa")
                    atributoTasa.Value = Impuestos.TasaTraslados(i)
                    Nodo_Traslado.Attributes.Append(atributoTasa)

                    Dim atributoImporte As XmlAttribute = xmlDoc.CreateAttribute("importe")
                    atributoImporte.Value = Impuestos.ImporteTraslados(i)
                    Nodo_Traslado.Attributes.Append(atributoImporte)

                    Nodo_Traslados.AppendChild(Nodo_Traslado)

                Next
                Nodo_Impuestos_2.AppendChild(Nodo_Traslados)
                'FIN DE LOS IMPUESTOS TRASLADOS
            End If

        End If

        ' AÑADIR EL NODO IMPUESTOS

        raiz.AppendChild(Nodo_Impuestos_2)

        ' FIN DEL NODO DE IMPUESTOS_2

        '______________________________________________________________XML Complementos______________________________________________________________________________________________________

        If Complementos.ValueAt = True Then

            ' The Complemento element groups one prefixed child per added complement, in the order
            ' they were added.
            Dim Nodo_Complementos As XmlElement
            Dim Complemento As Complementos22.resComplementos

            Nodo_Complementos = xmlDoc.CreateElement("Complemento")
            If Complementos.IsType.Length >= 2 Then
                For i As Integer = 1 To Complementos.IsType.Length - 1

                    ' Value returns the Object array of resComplementos; with Option Strict Off,
                    ' Value(i) indexes that array late-bound and CType unboxes the structure. Only
                    ' the field matching IsType(i) was set; the other two are Nothing.
                    Complemento = CType(Complementos.Value(i), Complementos22.resComplementos)
                    ' Verificamos que complemento se va instanciar dentro del xml
                    Select Case Complementos.IsType(i)

                        'COMPLEMENTO DONATARIAS
                        Case 0
                            ' Donatarias writes version, noAutorizacion, fechaAutorizacion and
                            ' leyenda, all required by Donatarias22.Nuevo, so none is tested here.
                            Dim vDonat As Complementos22.Donatarias22 = Complemento.vDonatarias

                            ' The donat prefix matches the xmlns:donat declaration that was put on
                            ' the root while the schema list was built.
                            Dim CompDonatarias As XmlElement = xmlDoc.CreateElement("donat", "Donatarias", "http://www.sat.gob.mx/donat")

                            Dim adVersion As XmlAttribute = xmlDoc.CreateAttribute("version")
                            adVersion.Value = vDonat.version
                            CompDonatarias.Attributes.Append(adVersion)

                            Dim adNoAutorizacion As XmlAttribute = xmlDoc.CreateAttribute("noAutorizacion")
                            adNoAutorizacion.Value = vDonat.noAutorizacion
                            CompDonatarias.Attributes.Append(adNoAutorizacion)

                            Dim adFechaAutorizacion As XmlAttribute = xmlDoc.CreateAttribute("fechaAutorizacion")
                            ' fechaAutorizacion carries only year-month-day, the same pattern
                            ' CFDaCadena uses for it.
                            adFechaAutorizacion.Value = Format(vDonat.fechaAutorizacion, "yyyy-MM-dd")
                            CompDonatarias.Attributes.Append(adFechaAutorizacion)

                            Dim adLeyenda As XmlAttribute = xmlDoc.CreateAttribute("leyenda")
                            adLeyenda.Value = vDonat.leyenda
                            CompDonatarias.Attributes.Append(adLeyenda)

                            Nodo_Complementos.AppendChild(CompDonatarias)

                            'COMPLEMENTO DIVISAS
                        Case 1
                            ' Divisas carries only version and tipoOperacion, the latter being the
                            ' enum name compra or venta.
                            Dim vDivisas As Complementos22.Divisas22 = Complemento.vDivisas

                            Dim CompDivisas As XmlElement = xmlDoc.CreateElement("divisas", "Divisas", "http://www.sat.gob.mx/divisas")

                            Dim adVersion As XmlAttribute = xmlDoc.CreateAttribute("version")
                            adVersion.Value = vDivisas.version
                            CompDivisas.Attributes.Append(adVersion)

                            Dim adTipoOperacion As XmlAttribute = xmlDoc.CreateAttribute("tipoOperacion")
                            adTipoOperacion.Value = vDivisas.tipoOperacion
                            CompDivisas.Attributes.Append(adTipoOperacion)

                            Nodo_Complementos.AppendChild(CompDivisas)


                            '__________________________________________________________________________________________________________
                            'COMPLEMENTO IMPUESTOS LOCALES  _________________________________________________________________________
                            '__________________________________________________________________________________________________________
                        Case 2
                            ' Local taxes: the node's totals are sums kept by ImpuestosLocales22,
                            ' followed by one RetencionesLocales child per retained tax and one
                            ' TrasladosLocales child per transferred tax.
                            Dim vImpLoc As Complementos22.ImpuestosLocales22 = Complemento.vImpLocal

                            'INICIO DE SU NODO PRINCIPAL Y ATRIBUTOS
                            Dim CompImpLoc As XmlElement = xmlDoc.CreateElement("implocal", "ImpuestosLocales", "http://www.sat.gob.mx/implocal")

                            Dim adVersion As XmlAttribute = xmlDoc.CreateAttribute("version")
                            adVersion.Value = vImpLoc.version
                            CompImpLoc.Attributes.Append(adVersion)

                            'TOTALDE RETENCIONES
                            Dim adTotaldeRetenciones As XmlAttribute = xmlDoc.CreateAttribute("TotaldeRetenciones")
                            ' TotaldeRetenciones and TotaldeTraslados start at 0, not -1, so both
                            ' are written even when no local tax of that kind was added.
                            adTotaldeRetenciones.Value = vImpLoc.TotaldeRetenciones
                            CompImpLoc.Attributes.Append(adTotaldeRetenciones)

                            'TOTAL DE TRASLADOS
                            Dim adTotaldeTraslados As XmlAttribute = xmlDoc.CreateAttribute("TotaldeTraslados")
                            adTotaldeTraslados.Value = vImpLoc.TotaldeTraslados
                            CompImpLoc.Attributes.Append(adTotaldeTraslados)

                            'FIN DE SU NODO RIAZ Y ATRIBUTOS


                            'INICIO DE SUS NODOS HIJOS

                            'Se recorren todos los impuestos retenidos locales
                            For a As Integer = 1 To vImpLoc.ImportedeRetencion.Length - 1

                                'Nodo de Retenciones Locales
                                Dim nodoRetLoc As XmlElement = xmlDoc.CreateElement("implocal", "RetencionesLocales", "http://www.sat.gob.mx/implocal")

                                'atributo Impuesto Local Retenido
                                Dim adImpLocRetenido As XmlAttribute = xmlDoc.CreateAttribute("ImpLocRetenido")
                                ' Retention arrays are parallel with slot 0 unused; index a pairs
                                ' the name, rate and amount from one AgregarImpuestoLocalRetenido
                                ' call.
                                adImpLocRetenido.Value = vImpLoc.ImpuestodeRetencion(a)
                                nodoRetLoc.Attributes.Append(adImpLocRetenido)

                                'atributo Tasa de Retencion
                                Dim adTasadeRetencion As XmlAttribute = xmlDoc.CreateAttribute("TasadeRetencion")
                                adTasadeRetencion.Value = vImpLoc.TasadeRetencion(a)
                                nodoRetLoc.Attributes.Append(adTasadeRetencion)

                                'atributo Importe de retencion
                                Dim adImporte As XmlAttribute = xmlDoc.CreateAttribute("Importe")
                                adImporte.Value = vImpLoc.ImportedeRetencion(a)
                                nodoRetLoc.Attributes.Append(adImporte)

                                ' Añadir el nodo de Retenciones Locales
                                CompImpLoc.AppendChild(nodoRetLoc)
                            Next

                            'Se recorren todos los impuestos trasladados locales
                            For a As Integer = 1 To vImpLoc.ImportedeTraslado.Length - 1
                                'Nodo de Trasladados Locales
                                Dim nodoTrasLoc As XmlElement = xmlDoc.CreateElement("implocal", "TrasladosLocales", "http://www.sat.gob.mx/implocal")

                                'atributo Impuesto Local Trasladado
                                Dim adImpLocTrasladado As XmlAttribute = xmlDoc.CreateAttribute("ImpLocTrasladado")
                                ' Transfers use the same parallel-array layout as retentions,
                                ' filled by AgregarImpuestoLocalTrasladado.
                                adImpLocTrasladado.Value = vImpLoc.ImpuestodeTraslado(a)
                                nodoTrasLoc.Attributes.Append(adImpLocTrasladado)

                                'atributo Tasa de Traslado
                                Dim adTasadeTraslado As XmlAttribute = xmlDoc.CreateAttribute("TasadeTraslado")
                                adTasadeTraslado.Value = vImpLoc.TasadeTraslado(a)
                                nodoTrasLoc.Attributes.Append(adTasadeTraslado)

                                'atributo Importe de Traslado
                                Dim adImporte As XmlAttribute = xmlDoc.CreateAttribute("Importe")
                                adImporte.Value = vImpLoc.ImportedeTraslado(a)
                                nodoTrasLoc.Attributes.Append(adImporte)

                                ' Añadir el nodo de Trasladados Locales
                                CompImpLoc.AppendChild(nodoTrasLoc)
                            Next

                            Nodo_Complementos.AppendChild(CompImpLoc)

                    End Select
                Next
            End If

            'FIN DE LOS COMPLEMENTOS
            raiz.AppendChild(Nodo_Complementos)
        End If

        ' FIN DE LOS COMPLEMENTOS

        xmlDoc.AppendChild(raiz)

        'retornamos la cadena de bytes XML2 (Byte())
        Dim ms As New MemoryStream
        ' Save serializes the finished tree into the MemoryStream, and ToArray copies out the
        ' bytes that the CrearXML overloads pass to CrearArchivo.
        xmlDoc.Save(ms)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Builds the original string: fields joined by single pipes, opened and closed by double
    ''' pipes, in a fixed order (comprobante, emisor with addresses and regimes, receptor, concepts
    ''' with their customs, property and student data, taxes, complements). Optional fields are left
    ''' out entirely rather than written as empty, while required ones are appended as they are.
    ''' This order, not the XML attribute order, decides the text, so moving any block changes the
    ''' result.
    ''' </summary>
    Private Function CFDaCadena(ByVal Comprobante As Comprobante22, ByVal Emisor As Emisor22, ByVal Receptor As Receptor22, ByVal Conceptos As Conceptos22, ByVal Complementos As Complementos22, ByVal Habilitar_Impuestos As Boolean, ByVal Impuestos As Impuestos22) As String
        ' Starts empty and only grows; each field is appended with its leading pipe.
        Dim cad As String = ""

        'INICIO DE LA CADENA ORIGINAL 

        'Datos del Comprobante.


        cad &= "||2.2"
        ' The string opens with ||2.2. Example: serie A and folio 15 give ||2.2|A|15 followed by
        ' the date; with an empty serie the start is ||2.2|15.
        If Comprobante.serie.Length >= 1 Then
            cad &= "|" & Comprobante.serie

        End If

        ' folio is appended even when empty, which then leaves two adjacent pipes in the string.
        cad &= "|" & Comprobante.folio
        cad &= "|" & Format(Comprobante.fecha, "yyyy-MM-ddTHH:mm:ss")
        ' noAprobacion and anoAprobacion come right after fecha here, although in the XML they
        ' follow the discount attributes.
        cad &= "|" & Comprobante.noAprobacion
        cad &= "|" & Comprobante.anoAprobacion
        cad &= "|" & Comprobante.tipoDeComprobante.ToString()
        cad &= "|" & Comprobante.formaDePago
        If Comprobante.condicionesDePago.Length >= 1 Then
            cad &= "|" & Comprobante.condicionesDePago
        End If

        ' Doubles are appended in the current culture's format without trailing zeros, the same
        ' text the XML attributes receive.
        cad &= "|" & Comprobante.subTotal
        ' Same -1 test as the XML: descuento 0 adds |0, the default adds nothing.
        If Comprobante.descuento >= 0 Then
            cad &= "|" & Comprobante.descuento
        End If

        ' TipoCambio and Moneda come after descuento and before total, as the standard orders
        ' them. Reordering these lines changes the signed string, even though the XML would
        ' not change.
        If Comprobante.TipoCambio.Length >= 1 Then
            cad &= "|" & Comprobante.TipoCambio
        End If

        If Comprobante.Moneda.Length >= 1 Then
            cad &= "|" & Comprobante.Moneda
        End If

        ' total, metodoDePago and LugarExpedicion are unconditional; the latter two are required
        ' by Comprobante22.Nuevo.
        cad &= "|" & Comprobante.total
        cad &= "|" & Comprobante.metodoDePago
        cad &= "|" & Comprobante.LugarExpedicion

        ' NumCtaPago and the four FolioFiscalOrig fields are optional and close the comprobante
        ' block, in the same order as their XML attributes.
        If Comprobante.NumCtaPago.Length >= 1 Then
            cad &= "|" & Comprobante.NumCtaPago
        End If

        'CFD 2.2 -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

        If Comprobante.FolioFiscalOrig.Length >= 1 Then
            cad &= "|" & Comprobante.FolioFiscalOrig
        End If

        If Comprobante.SerieFolioFiscalOrig.Length >= 1 Then
            cad &= "|" & Comprobante.SerieFolioFiscalOrig
        End If

        ' Same Date-versus-text test as CFDaXML; only a FechaFolioFiscalOrig later than Nuevo's
        ' default adds a field.
        If Comprobante.FechaFolioFiscalOrig > "1/1/1991" Then
            cad &= "|" & Format(Comprobante.FechaFolioFiscalOrig, "yyyy-MM-ddTHH:mm:ss")
        End If

        If Comprobante.MontoFolioFiscalOrig >= 0 Then
            cad &= "|" & Comprobante.MontoFolioFiscalOrig
        End If
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------


        'Datos del Emisor

        cad &= "|" & Emisor.rfc


        'VALIDA EL ENVIO DEL NOMBRE 2
        If Emisor.nombre.Length >= 1 Then
            ' The emisor name follows its rfc directly when present.
            cad &= "|" & Emisor.nombre
        End If


        'INICIO DE LOS NODOS HIJO DE EMISOR-DomicilioFiscal
        If Emisor.ValueAt() = True Then

            ' DomicilioFiscal fields follow the emisor name in the same order as the XML
            ' attributes; calle, municipio, estado, pais and codigoPostal are unconditional
            ' because EstablecerDomicilioFiscal requires them.
            Dim DomicilioFiscal As Emisor22.DomicilioFiscal22 = Emisor.ReadAt()

            cad &= "|" & DomicilioFiscal.calle

            If DomicilioFiscal.noExterior.Length >= 1 Then
                cad &= "|" & DomicilioFiscal.noExterior
            End If

            If DomicilioFiscal.noInterior.Length >= 1 Then
                cad &= "|" & DomicilioFiscal.noInterior
            End If

            If DomicilioFiscal.colonia.Length >= 1 Then
                cad &= "|" & DomicilioFiscal.colonia
            End If

            If DomicilioFiscal.localidad.Length >= 1 Then
                cad &= "|" & DomicilioFiscal.localidad
            End If

            If DomicilioFiscal.referencia.Length >= 1 Then
                cad &= "|" & DomicilioFiscal.referencia
            End If

            cad &= "|" & DomicilioFiscal.municipio

            cad &= "|" & DomicilioFiscal.estado

            cad &= "|" & DomicilioFiscal.pais

            cad &= "|" & DomicilioFiscal.codigoPostal

        End If


        'INICIO DE LOS NODOS HIJO DE EMISOR-ExpedidoEn

        If Emisor.Value() = True Then

            ' ExpedidoEn follows DomicilioFiscal; every part except pais is skipped when empty.
            Dim ExpedidoEN As Emisor22.ExpedidoEn22 = Emisor.Read()

            If ExpedidoEN.calle.Length >= 1 Then
                cad &= "|" & ExpedidoEN.calle
            End If

            If ExpedidoEN.noExterior.Length >= 1 Then
                cad &= "|" & ExpedidoEN.noExterior
            End If

            If ExpedidoEN.noInterior.Length >= 1 Then
                cad &= "|" & ExpedidoEN.noInterior
            End If

            If ExpedidoEN.colonia.Length >= 1 Then
                cad &= "|" & ExpedidoEN.colonia
            End If

            If ExpedidoEN.localidad.Length >= 1 Then
                cad &= "|" & ExpedidoEN.localidad
            End If

            If ExpedidoEN.referencia.Length >= 1 Then
                cad &= "|" & ExpedidoEN.referencia
            End If

            If ExpedidoEN.municipio.Length >= 1 Then
                cad &= "|" & ExpedidoEN.municipio
            End If

            If ExpedidoEN.estado.Length >= 1 Then
                cad &= "|" & ExpedidoEN.estado
            End If

            ' pais always appears here because EstablecerExpedidoEn requires it.
            cad &= "|" & ExpedidoEN.pais

            If ExpedidoEN.codigoPostal.Length >= 1 Then
                cad &= "|" & ExpedidoEN.codigoPostal
            End If

        End If

        'INICIO DE LOS NODOS HIJO DE EMISOR-RegimenFiscal
        Dim RegimenFiscal As Emisor22.RegimenFiscal22 = Emisor.ReadValue

        ' One field per regime, slot 0 skipped, in AgregarRegimen call order as in the XML.
        For i As Integer = 1 To RegimenFiscal.Regimen.Length - 1
            cad &= "|" & RegimenFiscal.Regimen(i)
        Next


        ' INICIO DE DATOS DE RECEPTOR

        cad &= "|" & Receptor.rfc

        'VALIDA EL ENVIO DEL NOMBRE DEL RECEPTOR 2
        If Receptor.nombre.Length >= 1 Then
            cad &= "|" & Receptor.nombre
        End If

        'Inicio de los nodos hijo de Receptor-Domicilio 2
        If Receptor.Value() = True Then
            ' Receptor Domicilio: pais unconditional, every other part only when non-empty.
            Dim Domicilio_2 As Receptor22.Domicilio22 = Receptor.Read()

            If Domicilio_2.calle.Length >= 1 Then
                cad &= "|" & Domicilio_2.calle
            End If

            If Domicilio_2.noExterior.Length >= 1 Then
                cad &= "|" & Domicilio_2.noExterior
            End If

            If Domicilio_2.noInterior.Length >= 1 Then
                cad &= "|" & Domicilio_2.noInterior
            End If

            If Domicilio_2.colonia.Length >= 1 Then
                cad &= "|" & Domicilio_2.colonia
            End If

            If Domicilio_2.localidad.Length >= 1 Then
                cad &= "|" & Domicilio_2.localidad
            End If

            If Domicilio_2.referencia.Length >= 1 Then
                cad &= "|" & Domicilio_2.referencia
            End If

            If Domicilio_2.municipio.Length >= 1 Then
                cad &= "|" & Domicilio_2.municipio
            End If

            If Domicilio_2.estado.Length >= 1 Then
                cad &= "|" & Domicilio_2.estado
            End If
            ' pais is appended without a test because EstablecerDomicilio rejects an empty one.
            cad &= "|" & Domicilio_2.pais

            If Domicilio_2.codigoPostal.Length >= 1 Then
                cad &= "|" & Domicilio_2.codigoPostal
            End If

        End If
        'Fin de los nodos hijos de Receptor-Domicilio 2

        'INICIO DE DATOS DEL CONCEPTO - ARTICULO
        For i As Integer = 0 To Conceptos.Count() - 1
            ' Per concept: cantidad, unidad, optional noIdentificacion, descripcion, valorUnitario
            ' and importe, then its customs, property and student fields. Example: cantidad 2,
            ' unidad pieza, descripcion Libro, valorUnitario 50 and importe 100 give
            ' |2|pieza|Libro|50|100.
            Dim Item As Conceptos22.resConcepto = Conceptos.Read(i)

            ' unidad and descripcion are appended unconditionally, so an empty unidad still adds a
            ' pipe.
            cad &= "|" & Item.cantidad
            cad &= "|" & Item.unidad
            ' VALIDACION NOID
            If Item.noIdentificacion.Length >= 1 Then
                cad &= "|" & Item.noIdentificacion
            End If

            cad &= "|" & Item.descripcion
            cad &= "|" & Item.valorUnitario
            cad &= "|" & Item.importe


            'INICIO DE LOS ATRIBUTOS INFORMACION ADUANERA
            If Item.ia = True Then
                Dim ia As Conceptos22.InformacionAduanera22 = Item.InformacionAduanera
                ' Each valid pedimento adds numero, the year-month-day date and, when present,
                ' aduana, in slot order from 1; slots with an empty numero are skipped as in the
                ' XML.
                For e As Integer = 1 To ia.numero.Length - 1
                    If IsDate(ia.fecha(e)) = True And ia.numero(e) <> "" Then
                        cad &= "|" & ia.numero(e)
                        cad &= "|" & Format(ia.fecha(e), "yyyy-MM-dd")
                        If ia.aduana(e) <> "" Then
                            cad &= "|" & ia.aduana(e)
                        End If
                    End If
                Next
            End If
            'INICIO DE LOS ATRIBUTOS CUENTA PREDIAL
            If Item.cp = True Then
                ' A property-account number adds one field after the customs fields.
                Dim cp As Conceptos22.CuentaPredial22 = Item.CuentaPredial
                If cp.numero <> "" Then
                    cad &= "|" & cp.numero
                End If
            End If

            'Institucion Educativa - Privadas
            If Item.iedu = True Then
                ' Student fields follow the concept's own fields in the order version,
                ' nombreAlumno, CURP, nivelEducativo, autRVOE, then rfcPago if one was given.
                Dim ie As Conceptos22.InstitucionEducativa22 = Item.InstitucionEducativa
                If ie.nombreAlumno <> "" Then

                    cad &= "|" & ie.version
                    cad &= "|" & ie.nombreAlumno
                    cad &= "|" & ie.CURP
                    cad &= "|" & ie.nivelEducativo
                    cad &= "|" & ie.autRVOE
                    If ie.rfcPago = "" Then
                    Else
                        cad &= "|" & ie.rfcPago
                    End If



                End If
            End If
        Next

        ' INICIO DE DATOS DE IMPUESTOS
        If Habilitar_Impuestos = True Then
            '______________________________________________________________________________
            ' IMPUESTOS RETENIDOS
            If Impuestos.IsRead = True Then
                ' Each retention adds its tax name then its amount, and the total follows all of
                ' them. Example: retentions ISR 100 and IVA 16 give |ISR|100|IVA|16|116.
                For i As Integer = 1 To Impuestos.ImpuestoRetenciones.Length - 1
                    cad &= "|" & Impuestos.ImpuestoRetenciones(i)
                    cad &= "|" & Impuestos.ImporteRetenciones(i)

                Next

                ' The retention total comes after the individual retentions, and only when at
                ' least one retention was added.
                cad &= "|" & Impuestos.totalImpuestosRetenidos
            End If

            '______________________________________________________________________________
            'IMPUESTOS TRASLADADOS
            If Impuestos.IsReadAt() = True Then
                ' Each transfer adds name, rate and amount, then the total follows. Example: one
                ' IVA transfer at rate 16 with amount 160 gives |IVA|16|160|160.
                For i As Integer = 1 To Impuestos.ImpuestoTraslados.Length - 1
                    cad &= "|" & Impuestos.ImpuestoTraslados(i)
                    cad &= "|" & Impuestos.TasaTraslados(i)
                    cad &= "|" & Impuestos.ImporteTraslados(i)
                Next

                cad &= "|" & Impuestos.totalImpuestosTrasladados
            End If
        End If

        ' Complementos
        If Complementos.ValueAt = True Then
            ' Complement fields follow the taxes in the order complements were added; slot 0 of
            ' IsType is skipped.
            If Complementos.IsType.Length >= 2 Then
                For i As Integer = 1 To Complementos.IsType.Length - 1

                    ' Same late-bound lookup as in CFDaXML: the resComplementos at index i, with
                    ' only the field for its type set.
                    Dim Complemento As Complementos22.resComplementos = CType(Complementos.Value(i), Complementos22.resComplementos)

                    Select Case Complementos.IsType(i)

                        Case 0
                            'Donatarias
                            Dim Donat As Complementos22.Donatarias22 = Complemento.vDonatarias

                            cad &= "|" & Donat.version
                            cad &= "|" & Donat.noAutorizacion
                            ' fechaAutorizacion uses year-month-day as in the XML.
                            cad &= "|" & Format(Donat.fechaAutorizacion, "yyyy-MM-dd")
                            cad &= "|" & Donat.leyenda

                        Case 1
                            'Divisas
                            Dim Divis As Complementos22.Divisas22 = Complemento.vDivisas

                            ' Divisas adds version and then the operation name.
                            cad &= "|" & Divis.version
                            cad &= "|" & Divis.tipoOperacion

                        Case 2
                            'Impuestos Locales
                            Dim ImpLoc As Complementos22.ImpuestosLocales22 = Complemento.vImpLocal

                            ' Local taxes add version and both totals first, then each retention's
                            ' name, rate and amount, then each transfer's. Example: one retention
                            ' named Local at rate 2 with amount 20 and no transfers give
                            ' |1.0|20|0|Local|2|20.
                            cad &= "|" & ImpLoc.version
                            cad &= "|" & ImpLoc.TotaldeRetenciones
                            cad &= "|" & ImpLoc.TotaldeTraslados

                            'Se recorren todos los impuestos retenidos locales
                            For a As Integer = 1 To ImpLoc.ImportedeRetencion.Length - 1

                                cad &= "|" & ImpLoc.ImpuestodeRetencion(a)
                                cad &= "|" & ImpLoc.TasadeRetencion(a)
                                cad &= "|" & ImpLoc.ImportedeRetencion(a)

                            Next

                            'Se recorren todos los impuestos trasladados locales
                            For a As Integer = 1 To ImpLoc.ImportedeTraslado.Length - 1

                                cad &= "|" & ImpLoc.ImpuestodeTraslado(a)
                                cad &= "|" & ImpLoc.TasadeTraslado(a)
                                cad &= "|" & ImpLoc.ImportedeTraslado(a)

                            Next


                    End Select
                Next
            End If
            ' FIN DE LOS COMPLEMENTOS
        End If

        ' The closing double pipe ends the string; it is appended whether or not any optional
        ' section was added.
        cad &= "||"

        ' FIN DE LA CADENA ORIGINAL DEL CFD - VERSION 2.2

        Return cad
    End Function

    ''' <summary>
    ''' Holds the comprobante header. Nuevo validates and stores every value in one call, and the
    ''' read-only properties expose them to CFDaXML and CFDaCadena. Amounts are rounded to six
    ''' decimals on entry, and -1 marks an amount that was not supplied.
    ''' </summary>
    Public Class Comprobante22
        Implements iComprobante22

        Private vfolio As String = ""
        Private vserie As String = ""
        Private vfecha As Date
        Private vnoAprobacion As Integer = Nothing
        Private vanoAprobacion As Integer = Nothing
        Private vformaDePago As String = ""
        Private vnoCertificado As String = ""
        Private vcertificado As String = ""
        Private vcondicionesDePago As String = ""
        ''' <summary>
        ''' -1 is the unset marker for subTotal, descuento, total and MontoFolioFiscalOrig;
        ''' descuento and MontoFolioFiscalOrig keep it after Nuevo when their optional arguments are
        ''' left out, which both builders read as absent.
        ''' </summary>
        Private vsubTotal As Double = -1
        Private vdescuento As Double = -1
        Private vmotivoDescuento As String = ""
        Private vTipoCambio As String = ""
        Private vMoneda As String = ""
        Private vtotal As Double = -1
        Private vmetodoDePago As String = ""
        ''' <summary>
        ''' Stored as Integer and returned as opTipoDeComprobante; -1 until Nuevo assigns a value in
        ''' 0..2.
        ''' </summary>
        Private vtipoDeComprobante As Integer = -1
        Private vLugarExpedicion As String = ""

        Private vNumCtaPago As String = ""
        Private vFolioFiscalOrig As String = ""
        Private vSerieFolioFiscalOrig As String = ""
        ''' <summary>
        ''' No initializer, so it holds the minimum Date until Nuevo copies its argument, and
        ''' neither builder writes it in that state.
        ''' </summary>
        Private vFechaFolioFiscalOrig As Date
        Private vMontoFolioFiscalOrig As Double = -1

        ''' <summary>
        ''' Members number 0, 1, 2 in this order; the builders write the member name, so renaming a
        ''' member changes both outputs.
        ''' </summary>
        Enum opTipoDeComprobante
            ingreso
            egreso
            traslado
        End Enum


        ''' <summary>
        ''' Validates and stores all header fields, throwing on the first bad required value. Fields
        ''' assigned before the throw keep their new values, so a failed Nuevo can leave the object
        ''' partly filled; a later successful call overwrites every field.
        ''' </summary>
        Public Sub Nuevo(ByVal folio As String, ByVal serie As String, ByVal noAprobacion As Integer, ByVal anoAprobacion As Integer, ByVal noCertificado As String, ByVal fecha As Date, ByVal formaDePago As String, ByVal tipoDeComprobante As opTipoDeComprobante, ByVal subTotal As Double, ByVal total As Double, ByVal metodoDePago As String, ByVal LugarExpedicion As String, Optional ByVal FolioFiscalOrig As String = "", Optional ByVal SerieFolioFiscalOrig As String = "", Optional ByVal FechaFolioFiscalOrig As Date = #1/1/1991#, Optional ByVal MontoFolioFiscalOrig As Double = -1, Optional ByVal Moneda As String = "", Optional ByVal TipoCambio As String = "", Optional ByVal NumCtaPago As String = "", Optional ByVal condicionesDePago As String = "", Optional ByVal descuento As Double = -1, Optional ByVal motivodescuento As String = "", Optional ByVal certificado As String = "") Implements iComprobante22.Nuevo

            ' folio goes through FiltroCadena mode 2 and serie through mode 1; neither is required
            ' here.
            vfolio = FiltroCadena(folio, 2)
            vserie = FiltroCadena(serie, 1)

            If IsDate(fecha) Then
                vfecha = fecha
            Else
                Throw New ArgumentException("Error 2103: El campo fecha debe contener un dato de tipo date/time")
            End If

            If IsNumeric(noAprobacion) Then
                vnoAprobacion = noAprobacion
            Else
                Throw New ArgumentException("Error 1105: El campo noAprobacion del Comprobante debe contener caracteres de tipo numéricos")
            End If

            If IsNumeric(anoAprobacion) Then
                vanoAprobacion = anoAprobacion
            Else
                Throw New ArgumentException("Error 1106: El campo anoAprobacion del Comprobante debe contener caracteres de tipo numéricos")
            End If

            If FiltroCadena(formaDePago, 1).Length >= 1 Then
                vformaDePago = FiltroCadena(formaDePago, 1)
            Else
                Throw New ArgumentException("Error 2107: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
            End If


            ' noCertificado must be exactly 20 characters after mode-2 filtering; 19 or 21
            ' characters throw 2108.
            If FiltroCadena(noCertificado, 2).Length = 20 Then
                vnoCertificado = FiltroCadena(noCertificado, 2)
            Else
                Throw New ArgumentException("Error 2108: El campo noCertificado del Comprobante debe contener como veinte caracteres")
            End If

            vcertificado = FiltroCadena(certificado, 1)

            vcondicionesDePago = FiltroCadena(condicionesDePago, 1)

            If IsNumeric(subTotal) Then
                ' FormatNumber rounds to six decimals and returns text, which Option Strict Off
                ' converts back to Double; 10.1234567 is stored as 10.123457.
                vsubTotal = FormatNumber(subTotal, 6)
            Else
                Throw New ArgumentException("Error 2111: El campo subTotal del Comprobante debe contener caracteres de tipo numéricos")
            End If

            ' With the default -1, FormatNumber gives minus one with six zero decimals, which
            ' converts back to -1, so the unset marker survives.
            vdescuento = FormatNumber(descuento, 6)
            vmotivoDescuento = FiltroCadena(motivodescuento, 1)
            vTipoCambio = FiltroCadena(TipoCambio, 1)
            vMoneda = FiltroCadena(Moneda, 1)

            If IsNumeric(total) Then
                vtotal = FormatNumber(total, 6)
            Else
                Throw New ArgumentException("Error 2116: El campo total del Comprobante debe contener caracteres de tipo numéricos")
            End If

            If FiltroCadena(metodoDePago, 1).Length >= 1 Then
                vmetodoDePago = FiltroCadena(metodoDePago, 1)
            Else
                Throw New ArgumentException("Error 2119: El campo metodoDePago del Comprobante debe contener como mínimo un caracter")
            End If

            ' Rejects integers cast into the enum from outside its range; only the three members
            ' 0..2 pass.
            If tipoDeComprobante > 2 Or tipoDeComprobante < 0 Then
                Throw New ArgumentException("Error 2118: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
            Else
                vtipoDeComprobante = tipoDeComprobante
            End If

            If FiltroCadena(LugarExpedicion, 1).Length >= 1 Then
                vLugarExpedicion = FiltroCadena(LugarExpedicion, 1)
            Else
                Throw New ArgumentException("Error 2120: El campo LugarExpedicion del Comprobante debe contener como mínimo un caracter")
            End If

            vNumCtaPago = FiltroCadena(NumCtaPago, 1)

            vFolioFiscalOrig = FiltroCadena(FolioFiscalOrig, 1)
            vSerieFolioFiscalOrig = FiltroCadena(SerieFolioFiscalOrig, 1)
            ' FechaFolioFiscalOrig is stored without a check; its default is the value both
            ' builders compare against to decide whether to write it.
            vFechaFolioFiscalOrig = FechaFolioFiscalOrig
            ' Same six-decimal rounding as the other amounts; the default -1 survives as the unset
            ' marker.
            vMontoFolioFiscalOrig = FormatNumber(MontoFolioFiscalOrig, 6)
        End Sub

        Public ReadOnly Property LugarExpedicion() As String
            Get
                Return vLugarExpedicion
            End Get
        End Property

        Public ReadOnly Property NumCtaPago() As String
            Get
                Return vNumCtaPago
            End Get
        End Property

        'CFD 2.2 -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

        Public ReadOnly Property FolioFiscalOrig() As String
            Get
                Return vFolioFiscalOrig
            End Get
        End Property

        Public ReadOnly Property noAprobacion() As Integer
            Get
                Return vnoAprobacion
            End Get
        End Property

        Public ReadOnly Property anoAprobacion() As Integer
            Get
                Return vanoAprobacion
            End Get
        End Property

        Public ReadOnly Property SerieFolioFiscalOrig() As String
            Get
                Return vSerieFolioFiscalOrig
            End Get
        End Property

        Public ReadOnly Property FechaFolioFiscalOrig() As Date
            Get
                Return vFechaFolioFiscalOrig
            End Get
        End Property

        Public ReadOnly Property MontoFolioFiscalOrig() As Double
            Get
                Return vMontoFolioFiscalOrig
            End Get
        End Property
        '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

        Public ReadOnly Property folio() As String
            Get
                Return vfolio
            End Get
        End Property

        Public ReadOnly Property serie() As String
            Get
                Return vserie
            End Get
        End Property

        Public ReadOnly Property fecha() As Date
            Get
                Return vfecha
            End Get
        End Property

        Public ReadOnly Property formaDePago() As String
            Get
                Return vformaDePago
            End Get
        End Property

        Public ReadOnly Property noCertificado() As String
            Get
                Return vnoCertificado
            End Get
        End Property

        Public ReadOnly Property certificado() As String
            Get
                Return vcertificado
            End Get
        End Property

        Public ReadOnly Property condicionesDePago() As String
            Get
                Return vcondicionesDePago
            End Get
        End Property

        Public ReadOnly Property subTotal() As Double
            Get
                Return vsubTotal
            End Get
        End Property

        Public ReadOnly Property descuento() As Double
            Get
                Return vdescuento
            End Get
        End Property

        Public ReadOnly Property motivoDescuento() As String
            Get
                Return vmotivoDescuento
            End Get
        End Property

        Public ReadOnly Property TipoCambio() As String
            Get
                Return vTipoCambio
            End Get
        End Property

        Public ReadOnly Property Moneda() As String
            Get
                Return vMoneda
            End Get
        End Property

        Public ReadOnly Property total() As Double
            Get
                Return vtotal
            End Get
        End Property

        Public ReadOnly Property metodoDePago() As String
            Get
                Return vmetodoDePago
            End Get
        End Property

        Public ReadOnly Property tipoDeComprobante() As opTipoDeComprobante
            Get
                ' The Integer field is converted to the enum on return, so callers get an
                ' opTipoDeComprobante whose ToString is the member name.
                Return vtipoDeComprobante
            End Get
        End Property

    End Class

    ''' <summary>
    ''' COM-visible IUnknown-based interface declaring Nuevo with the same parameters and defaults
    ''' as Comprobante22.Nuevo; the Implements clause needs both signatures to match exactly, so a
    ''' change to one must be made in the other.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iComprobante22


        Sub Nuevo(ByVal folio As String, _
                    ByVal serie As String, _
                    ByVal noAprobacion As Integer, _
                    ByVal anoAprobacion As Integer, _
                    ByVal noCertificado As String, _
                    ByVal fecha As Date, _
                    ByVal formaDePago As String, _
                    ByVal tipoDeComprobante As Comprobante22.opTipoDeComprobante, _
                    ByVal subTotal As Double, _
                    ByVal total As Double, _
                    ByVal metodoDePago As String, _
                    ByVal LugarExpedicion As String, _
                    Optional ByVal FolioFiscalOrig As String = "", _
                    Optional ByVal SerieFolioFiscalOrig As String = "", _
                    Optional ByVal FechaFolioFiscalOrig As Date = #1/1/1991#, _
                    Optional ByVal MontoFolioFiscalOrig As Double = -1, _
                    Optional ByVal Moneda As String = "", _
                    Optional ByVal TipoCambio As String = "", _
                    Optional ByVal NumCtaPago As String = "", _
                    Optional ByVal condicionesDePago As String = "", _
                    Optional ByVal descuento As Double = -1, _
                    Optional ByVal motivodescuento As String = "", _
                    Optional ByVal certificado As String = "")

    End Interface

    ''' <summary>
    ''' Holds the issuer: rfc, name and the required RegimenFiscal22, plus an optional
    ''' DomicilioFiscal22 and ExpedidoEn22 whose presence is tracked by two flags. The builders read
    ''' these through Value and Read (ExpedidoEn), ValueAt and ReadAt (DomicilioFiscal) and
    ''' ReadValue (regimes).
    ''' </summary>
    Public Class Emisor22
        Implements iEmisor22

        Private vrfc As String = ""
        Private vnombre As String = ""
        ''' <summary>
        ''' ex says whether an ExpedidoEn22 is attached and is read through Value.
        ''' </summary>
        Private ex As Boolean = false
        ''' <summary>
        ''' df says whether a DomicilioFiscal22 is attached and is read through ValueAt.
        ''' </summary>
        Private df As Boolean = false
        Private vDomicilioFiscal As DomicilioFiscal22
        Private vExpedidoEn As ExpedidoEn22
        Private vRegimenFiscal As RegimenFiscal22

        ''' <summary>
        ''' Requires rfc, a non-empty nombre and at least one regime, checked in that order; fields
        ''' set before a throw keep their values.
        ''' </summary>
        Public Sub Nuevo(ByVal rfc As String, ByVal RegimenFiscal As RegimenFiscal22, Optional ByVal nombre As String = "") Implements iEmisor22.Nuevo
            ' The rfc is uppercased before filtering, so lowercase input is stored in uppercase;
            ' after mode-0 filtering it must be 12 or 13 characters.
            If FiltroCadena(rfc.ToUpper, 0).Length = 12 Or FiltroCadena(rfc.ToUpper, 0).Length = 13 Then
                vrfc = FiltroCadena(rfc.ToUpper, 0)
            Else
                Throw New ArgumentException("Error 2201: El campo rfc del Emisor debe contener como mínimo doce caracteres")
            End If

            ' nombre is optional in the signature, but an empty filtered value throws 2202.
            If FiltroCadena(nombre, 1).Length >= 1 Then
                vnombre = FiltroCadena(nombre, 1)
            Else
                Throw New ArgumentException("Error 2202: El campo nombre del Emisor debe contener como mínimo un caracter")
            End If

            ' Length > 1 means at least one AgregarRegimen call, since slot 0 is never filled: one
            ' call gives Length 2 and passes, none gives Length 1 and throws. The object itself is
            ' kept, so regimes added after Nuevo also reach the output.
            If RegimenFiscal.Regimen.Length > 1 Then
                vRegimenFiscal = RegimenFiscal
            Else
                Throw New ArgumentException("Error 2203: El emisor debe contener como mínimo un regimen fiscal")
            End If

        End Sub

        Public ReadOnly Property rfc() As String
            Get
                Return vrfc
            End Get
        End Property

        Public ReadOnly Property nombre() As String
            Get
                Return vnombre
            End Get
        End Property

        ' Agregacion de Expedido En
        Public Sub EstablecerExpedidoEn(ByVal Datos As ExpedidoEn22) Implements iEmisor22.EstablecerExpedidoEn
            ' Only pais is required to attach an ExpedidoEn22. A failed call clears ex, so a
            ' previously attached ExpedidoEn is no longer emitted even though vExpedidoEn still
            ' holds it.
            If Datos.pais.Length >= 1 Then
                ex = True
                vExpedidoEn = Datos
            Else
                ex = False
                Throw New ArgumentException("Error 2211: El campo pais de ExpedidoEn debe contener como mínimo un caracter")
            End If
        End Sub

        'Agregacion de Domicilio Fiscal
        Public Sub EstablecerDomicilioFiscal(ByVal Datos As DomicilioFiscal22) Implements iEmisor22.EstablecerDomicilioFiscal
            ' Requires pais, calle, estado, municipio and codigoPostal, the parts CFDaXML and
            ' CFDaCadena write without a length test. A failure clears df, as EstablecerExpedidoEn
            ' clears ex.
            If Datos.pais.Length >= 1 And Datos.calle.Length >= 1 And Datos.estado.Length >= 1 And Datos.municipio.Length >= 1 And Datos.codigoPostal.Length >= 1 Then
                df = True
                vDomicilioFiscal = Datos
            Else
                df = False
                Throw New ArgumentException("Error 2291: El campos obligatorios del Domicilio Fiscal no se han establecido")
            End If
        End Sub

        ''' <summary>
        ''' Value, ValueAt, Read, ReadAt and ReadValue are the accessors the builders call: Value
        ''' and Read for ExpedidoEn, ValueAt and ReadAt for DomicilioFiscal, ReadValue for the
        ''' regimes.
        ''' </summary>
        Public Function Value() As Boolean Implements iEmisor22.Value
            Return ex
        End Function

        Public Function ValueAt() As Boolean Implements iEmisor22.ValueAt
            Return df
        End Function

        Public Function Read() As ExpedidoEn22 Implements iEmisor22.Read
            Return vExpedidoEn
        End Function

        Public Function ReadAt() As DomicilioFiscal22 Implements iEmisor22.ReadAt
            Return vDomicilioFiscal
        End Function

        Public Function ReadValue() As RegimenFiscal22 Implements iEmisor22.ReadValue
            Return vRegimenFiscal
        End Function

        ''' <summary>
        ''' Branch address with every part optional except pais; codigoPostal goes through mode 2
        ''' with no length rule.
        ''' </summary>
        Public Class ExpedidoEn22
            Implements iExpedidoEn22

            Private vcalle As String = ""
            Private vnoExterior As String = ""
            Private vnoInterior As String = ""
            Private vcolonia As String = ""
            Private vlocalidad As String = ""
            Private vreferencia As String = ""
            Private vmunicipio As String = ""
            Private vestado As String = ""
            Private vpais As String = ""
            Private vcodigoPostal As String = ""

            Public Sub Nuevo(ByVal pais As String, Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "") Implements iExpedidoEn22.Nuevo
                vcalle = FiltroCadena(calle, 1)
                vnoExterior = FiltroCadena(noExterior, 1)
                vnoInterior = FiltroCadena(noInterior, 1)
                vcolonia = FiltroCadena(colonia, 1)
                vlocalidad = FiltroCadena(localidad, 1)
                vreferencia = FiltroCadena(referencia, 1)
                vmunicipio = FiltroCadena(municipio, 1)
                vestado = FiltroCadena(estado, 1)
                ' pais is checked after the optional parts are stored, so a throw here leaves
                ' those parts filled.
                If FiltroCadena(pais, 1).Length >= 1 Then
                    vpais = FiltroCadena(pais, 1)
                Else
                    Throw New ArgumentException("Error 2221: El campo pais de ExpedidoEn debe contener como mínimo un caracter")
                End If
                vcodigoPostal = FiltroCadena(codigoPostal, 2)
            End Sub

            Public ReadOnly Property calle() As String
                Get
                    Return vcalle
                End Get
            End Property

            Public ReadOnly Property noExterior() As String
                Get
                    Return vnoExterior
                End Get
            End Property

            Public ReadOnly Property noInterior() As String
                Get
                    Return vnoInterior
                End Get
            End Property

            Public ReadOnly Property colonia() As String
                Get
                    Return vcolonia
                End Get
            End Property

            Public ReadOnly Property localidad() As String
                Get
                    Return vlocalidad
                End Get
            End Property

            Public ReadOnly Property referencia() As String
                Get
                    Return vreferencia
                End Get
            End Property

            Public ReadOnly Property municipio() As String
                Get
                    Return vmunicipio
                End Get
            End Property

            Public ReadOnly Property estado() As String
                Get
                    Return vestado
                End Get
            End Property

            Public ReadOnly Property pais() As String
                Get
                    Return vpais
                End Get
            End Property

            Public ReadOnly Property codigoPostal() As String
                Get
                    Return vcodigoPostal
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Fiscal address: calle, municipio, estado, pais and a five-character codigoPostal are
        ''' required, the other parts optional.
        ''' </summary>
        Public Class DomicilioFiscal22
            Implements iDomicilioFiscal22

            Private vcalle As String = ""
            Private vnoExterior As String = ""
            Private vnoInterior As String = ""
            Private vcolonia As String = ""
            Private vlocalidad As String = ""
            Private vreferencia As String = ""
            Private vmunicipio As String = ""
            Private vestado As String = ""
            Private vpais As String = ""
            Private vcodigoPostal As String = ""

            Public Sub Nuevo(ByVal calle As String, ByVal municipio As String, ByVal estado As String, ByVal pais As String, ByVal codigoPostal As String, Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "") Implements iDomicilioFiscal22.Nuevo
                If FiltroCadena(calle, 1).Length >= 1 Then
                    vcalle = FiltroCadena(calle, 1)
                Else
                    Throw New ArgumentException("Error 2203: El campo calle del Emisor debe contener como mínimo un caracter")
                End If

                vnoExterior = FiltroCadena(noExterior, 1)
                vnoInterior = FiltroCadena(noInterior, 1)
                vcolonia = FiltroCadena(colonia, 1)
                vlocalidad = FiltroCadena(localidad, 1)
                vreferencia = FiltroCadena(referencia, 1)

                If FiltroCadena(municipio, 1).Length >= 1 Then
                    vmunicipio = FiltroCadena(municipio, 1)
                Else
                    Throw New ArgumentException("Error 2209: El campo municipio del Emisor debe contener como mínimo un caracter")
                End If

                If FiltroCadena(estado, 1).Length >= 1 Then
                    vestado = FiltroCadena(estado, 1)
                Else
                    Throw New ArgumentException("Error 2210: El campo estado del Emisor debe contener como mínimo un caracter")
                End If

                If FiltroCadena(pais, 1).Length >= 1 Then
                    vpais = FiltroCadena(pais, 1)
                Else
                    Throw New ArgumentException("Error 2211: El campo pais del Emisor debe contener como mínimo un caracter")
                End If

                ' codigoPostal must be exactly five characters after mode-2 filtering; four or six
                ' throw 2212.
                If FiltroCadena(codigoPostal, 2).Length = 5 Then
                    vcodigoPostal = FiltroCadena(codigoPostal, 2)
                Else
                    Throw New ArgumentException("Error 2212: El campo codigoPostal del Emisor debe contener cinco caracteres numéricos")
                End If
            End Sub

            Public ReadOnly Property calle() As String
                Get
                    Return vcalle
                End Get
            End Property

            Public ReadOnly Property noExterior() As String
                Get
                    Return vnoExterior
                End Get
            End Property

            Public ReadOnly Property noInterior() As String
                Get
                    Return vnoInterior
                End Get
            End Property

            Public ReadOnly Property colonia() As String
                Get
                    Return vcolonia
                End Get
            End Property

            Public ReadOnly Property localidad() As String
                Get
                    Return vlocalidad
                End Get
            End Property

            Public ReadOnly Property referencia() As String
                Get
                    Return vreferencia
                End Get
            End Property

            Public ReadOnly Property municipio() As String
                Get
                    Return vmunicipio
                End Get
            End Property

            Public ReadOnly Property estado() As String
                Get
                    Return vestado
                End Get
            End Property

            Public ReadOnly Property pais() As String
                Get
                    Return vpais
                End Get
            End Property

            Public ReadOnly Property codigoPostal() As String
                Get
                    Return vcodigoPostal
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Growable list of regime names; slot 0 of vRegimen stays empty.
        ''' </summary>
        Public Class RegimenFiscal22
            Implements iRegimenFiscal22

            Private vRegimen(0) As String

            ''' <summary>
            ''' Appends at index Length after growing the array by one. Example: from Length 1, the
            ''' first call stores at index 1 and the second at index 2, giving Length 3 and two
            ''' RegimenFiscal entries. An empty filtered name throws before the array grows.
            ''' </summary>
            Public Sub AgregarRegimen(ByVal Regimen As String) Implements iRegimenFiscal22.AgregarRegimen
                If FiltroCadena(Regimen, 1).Length >= 1 Then
                    Dim ub As Integer = vRegimen.Length
                    ReDim Preserve vRegimen(ub)
                    vRegimen(ub) = FiltroCadena(Regimen, 1)
                Else
                    Throw New ArgumentException("Error 2901: El campo Regimen del Emisor debe contener como mínimo un caracter")
                End If
            End Sub

            ''' <summary>
            ''' Returns the internal array itself, including the empty slot 0 that every reader
            ''' skips.
            ''' </summary>
            Public ReadOnly Property Regimen() As String()
                Get
                    Return vRegimen
                End Get
            End Property

        End Class

        ''' <summary>
        ''' COM interfaces mirroring the nested classes' Nuevo and AgregarRegimen signatures; each
        ''' must match its class's method exactly for the Implements clauses.
        ''' </summary>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iExpedidoEn22
            Sub Nuevo(ByVal pais As String, Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "")
        End Interface

        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iDomicilioFiscal22
            Sub Nuevo(ByVal calle As String, ByVal municipio As String, ByVal estado As String, ByVal pais As String, ByVal codigoPostal As String, Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "")
        End Interface

        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iRegimenFiscal22
            Sub AgregarRegimen(ByVal Regimen As String)
        End Interface

    End Class

    ''' <summary>
    ''' Holds the receiver: a required rfc, an optional nombre and an optional Domicilio22 tracked
    ''' by rm.
    ''' </summary>
    Public Class Receptor22
        Implements iReceptor22

        Private vrfc As String = ""
        Private vnombre As String = ""

        ''' <summary>
        ''' rm is set by EstablecerDomicilio and read through Value; it starts False, so no
        ''' Domicilio is written until one is attached.
        ''' </summary>
        Private rm As Boolean
        Private vDomicilio As Domicilio22

        ''' <summary>
        ''' Same rfc rule as Emisor22, but nombre may stay empty, in which case both builders omit
        ''' it.
        ''' </summary>
        Public Sub Nuevo(ByVal rfc As String, Optional ByVal nombre As String = "") Implements iReceptor22.Nuevo
            If FiltroCadena(rfc.ToUpper, 0).Length = 12 Or FiltroCadena(rfc.ToUpper, 0).Length = 13 Then
                vrfc = FiltroCadena(rfc.ToUpper, 0)
            Else
                Throw New ArgumentException("Error 2301: El campo rfc del Receptor debe contener como mínimo doce caracteres")
            End If
            vnombre = FiltroCadena(nombre, 1)
        End Sub

        ''' <summary>
        ''' Only pais is required; a failed call clears rm, so an earlier Domicilio22 is no longer
        ''' emitted.
        ''' </summary>
        Public Sub EstablecerDomicilio(ByVal Datos As Domicilio22) Implements iReceptor22.EstablecerDomicilio
            If Datos.pais.Length >= 1 Then
                rm = True
                vDomicilio = Datos
            Else
                rm = False
                Throw New ArgumentException("Error 2211: El campo pais del Receptor debe contener como mínimo un caracter")
            End If
        End Sub


        Public ReadOnly Property rfc() As String
            Get
                Return vrfc
            End Get
        End Property

        Public ReadOnly Property nombre() As String
            Get
                Return vnombre
            End Get
        End Property

        Public Function Value() As Boolean Implements iReceptor22.Value
            Return rm
        End Function

        Public Function Read() As Domicilio22 Implements iReceptor22.Read
            Return vDomicilio
        End Function

        ''' <summary>
        ''' Receiver address with only pais required; codigoPostal goes through mode 2 with no
        ''' length rule.
        ''' </summary>
        Public Class Domicilio22
            Implements iDomicilio22

            Private vcalle As String = ""
            Private vnoExterior As String = ""
            Private vnoInterior As String = ""
            Private vcolonia As String = ""
            Private vlocalidad As String = ""
            Private vreferencia As String = ""
            Private vmunicipio As String = ""
            Private vestado As String = ""
            Private vpais As String = ""
            Private vcodigoPostal As String = ""

            Public Sub Nuevo(ByVal pais As String, Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "") Implements iDomicilio22.Nuevo
                vcalle = FiltroCadena(calle, 1)
                vnoExterior = FiltroCadena(noExterior, 1)
                vnoInterior = FiltroCadena(noInterior, 1)
                vcolonia = FiltroCadena(colonia, 1)
                vlocalidad = FiltroCadena(localidad, 1)
                vreferencia = FiltroCadena(referencia, 1)
                vmunicipio = FiltroCadena(municipio, 1)
                vestado = FiltroCadena(estado, 1)
                If FiltroCadena(pais, 1).Length >= 1 Then
                    vpais = FiltroCadena(pais, 1)
                Else
                    Throw New ArgumentException("Error 2311: El campo pais del Receptor debe contener como mínimo un caracter")
                End If
                vcodigoPostal = FiltroCadena(codigoPostal, 2)
            End Sub

            Public ReadOnly Property calle() As String
                Get
                    Return vcalle
                End Get
            End Property

            Public ReadOnly Property noExterior() As String
                Get
                    Return vnoExterior
                End Get
            End Property

            Public ReadOnly Property noInterior() As String
                Get
                    Return vnoInterior
                End Get
            End Property

            Public ReadOnly Property colonia() As String
                Get
                    Return vcolonia
                End Get
            End Property

            Public ReadOnly Property localidad() As String
                Get
                    Return vlocalidad
                End Get
            End Property

            Public ReadOnly Property referencia() As String
                Get
                    Return vreferencia
                End Get
            End Property

            Public ReadOnly Property municipio() As String
                Get
                    Return vmunicipio
                End Get
            End Property

            Public ReadOnly Property estado() As String
                Get
                    Return vestado
                End Get
            End Property

            Public ReadOnly Property pais() As String
                Get
                    Return vpais
                End Get
            End Property

            Public ReadOnly Property codigoPostal() As String
                Get
                    Return vcodigoPostal
                End Get
            End Property

        End Class

        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
            Public Interface iDomicilio22
            Sub Nuevo(ByVal pais As String, Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "")
        End Interface


    End Class

    ''' <summary>
    ''' Ordered list of line items. Each AgregarConcepto overload requires cantidad &gt; 0 and a
    ''' non-empty descripcion, rounds the amounts to six decimals and appends a resConcepto; the
    ''' overloads differ only in whether noIdentificacion is taken and which one sub-node (student,
    ''' customs or property) is attached.
    ''' </summary>
    Public Class Conceptos22
        Implements iConceptos22

        ''' <summary>
        ''' ArrayList of boxed resConcepto structures in insertion order; Read unboxes by position.
        ''' </summary>
        Private index As New ArrayList

        ''' <summary>
        ''' Student overload with noIdentificacion: sets iedu True and attaches the
        ''' InstitucionEducativa22 while clearing the customs and property nodes. cantidad is
        ''' checked first, so cantidad 0 throws 2401 before descripcion is looked at.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa22) Implements iConceptos22.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim c As New resConcepto
                    c.cantidad = FormatNumber(cantidad, 6)
                    c.unidad = FiltroCadena(unidad, 1)
                    c.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    c.descripcion = FiltroCadena(descripcion, 1)
                    c.valorUnitario = FormatNumber(valorUnitario, 6)
                    c.importe = FormatNumber(importe, 6)
                    c.InformacionAduanera = Nothing
                    c.ia = False
                    c.CuentaPredial = Nothing
                    c.cp = False
                    c.InstitucionEducativa = Nodo_InstitucionEducativa
                    ' iedu True makes CFDaXML declare the iedu namespace and both builders emit
                    ' the student fields for this item.
                    c.iedu = True
                    index.Add(c)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Same as the previous overload without noIdentificacion, which is stored empty so the
        ''' builders omit it.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa22) Implements iConceptos22.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim c As New resConcepto
                    c.cantidad = FormatNumber(cantidad, 6)
                    c.unidad = FiltroCadena(unidad, 1)
                    c.noIdentificacion = ""
                    c.descripcion = FiltroCadena(descripcion, 1)
                    c.valorUnitario = FormatNumber(valorUnitario, 6)
                    c.importe = FormatNumber(importe, 6)
                    c.InformacionAduanera = Nothing
                    c.ia = False
                    c.CuentaPredial = Nothing
                    c.cp = False
                    c.InstitucionEducativa = Nodo_InstitucionEducativa
                    c.iedu = True
                    index.Add(c)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub


        ''' <summary>
        ''' Customs overload with noIdentificacion: sets ia True and attaches the
        ''' InformacionAduanera22; iedu keeps the structure default False because it is not
        ''' assigned.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As InformacionAduanera22) Implements iConceptos22.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim c As New resConcepto
                    c.cantidad = FormatNumber(cantidad, 6)
                    c.unidad = FiltroCadena(unidad, 1)
                    c.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    c.descripcion = FiltroCadena(descripcion, 1)
                    c.valorUnitario = FormatNumber(valorUnitario, 6)
                    c.importe = FormatNumber(importe, 6)
                    c.InformacionAduanera = Nodo_InformacionAduanera
                    c.ia = True
                    c.CuentaPredial = Nothing
                    c.cp = False
                    index.Add(c)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Property-account overload with noIdentificacion: sets cp True and attaches the
        ''' CuentaPredial22.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As CuentaPredial22) Implements iConceptos22.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim c As New resConcepto
                    c.cantidad = FormatNumber(cantidad, 6)
                    c.unidad = FiltroCadena(unidad, 1)
                    c.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    c.descripcion = FiltroCadena(descripcion, 1)
                    c.valorUnitario = FormatNumber(valorUnitario, 6)
                    c.importe = FormatNumber(importe, 6)
                    c.InformacionAduanera = Nothing
                    c.ia = False
                    c.CuentaPredial = Nodo_CuentaPredial
                    c.cp = True
                    index.Add(c)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub


        ''' <summary>
        ''' Plain overload with noIdentificacion and no sub-node; all three flags end False.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos22.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim c As New resConcepto
                    c.cantidad = FormatNumber(cantidad, 6)
                    c.unidad = FiltroCadena(unidad, 1)
                    c.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    c.descripcion = FiltroCadena(descripcion, 1)
                    c.valorUnitario = FormatNumber(valorUnitario, 6)
                    c.importe = FormatNumber(importe, 6)
                    c.InformacionAduanera = Nothing
                    c.ia = False
                    c.CuentaPredial = Nothing
                    c.cp = False
                    index.Add(c)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Customs overload without noIdentificacion.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As InformacionAduanera22) Implements iConceptos22.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim c As New resConcepto
                    c.cantidad = FormatNumber(cantidad, 6)
                    c.unidad = FiltroCadena(unidad, 1)
                    c.noIdentificacion = ""
                    c.descripcion = FiltroCadena(descripcion, 1)
                    c.valorUnitario = FormatNumber(valorUnitario, 6)
                    c.importe = FormatNumber(importe, 6)
                    c.InformacionAduanera = Nodo_InformacionAduanera
                    c.ia = True
                    c.CuentaPredial = Nothing
                    c.cp = False
                    index.Add(c)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Property-account overload without noIdentificacion.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As CuentaPredial22) Implements iConceptos22.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim c As New resConcepto
                    c.cantidad = FormatNumber(cantidad, 6)
                    c.unidad = FiltroCadena(unidad, 1)
                    c.noIdentificacion = ""
                    c.descripcion = FiltroCadena(descripcion, 1)
                    c.valorUnitario = FormatNumber(valorUnitario, 6)
                    c.importe = FormatNumber(importe, 6)
                    c.InformacionAduanera = Nothing
                    c.ia = False
                    c.CuentaPredial = Nodo_CuentaPredial
                    c.cp = True
                    index.Add(c)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Plain overload without noIdentificacion or sub-node.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos22.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim c As New resConcepto
                    c.cantidad = FormatNumber(cantidad, 6)
                    c.unidad = FiltroCadena(unidad, 1)
                    c.noIdentificacion = ""
                    c.descripcion = FiltroCadena(descripcion, 1)
                    c.valorUnitario = FormatNumber(valorUnitario, 6)
                    c.importe = FormatNumber(importe, 6)
                    c.InformacionAduanera = Nothing
                    c.ia = False
                    c.CuentaPredial = Nothing
                    c.cp = False
                    index.Add(c)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Number of stored items; CrearCadena requires at least one through verificarConceptos.
        ''' </summary>
        Public Function Count() As Integer Implements iConceptos22.Count
            Return index.Count
        End Function

        ''' <summary>
        ''' Positional read from 0 to Count - 1; an index outside that range throws from the
        ''' ArrayList.
        ''' </summary>
        Public Function Read(ByVal item As Integer) As resConcepto Implements iConceptos22.Read
            Return index.Item(item)
        End Function

        ''' <summary>
        ''' Customs documents for one item as three parallel arrays; slot 0 of each stays empty and
        ''' every AgregarPedimento call adds one slot to all three.
        ''' </summary>
        Public Class InformacionAduanera22
            Implements iInformacionAduanera22

            Private vnumero(0) As String
            Private vfecha(0) As Date
            Private vaduana(0) As String

            ''' <summary>
            ''' Grows all three arrays before validating, then requires a non-empty numero. A throw
            ''' on numero leaves the new slot blank, and CFDaXML and CFDaCadena skip such slots by
            ''' their numero test.
            ''' </summary>
            Public Sub AgregarPedimento(ByVal numero As String, ByVal fecha As Date, Optional ByVal aduana As String = "") Implements iInformacionAduanera22.AgregarPedimento
                Dim ub As Integer = vnumero.Length
                ReDim Preserve vnumero(ub)
                ReDim Preserve vfecha(ub)
                ReDim Preserve vaduana(ub)
                If FiltroCadena(numero, 1).Length >= 1 Then
                    vnumero(ub) = FiltroCadena(numero, 1)
                Else
                    Throw New ArgumentException("Error 2451: El campo numero de la InformacionAduanera debe contener como mínimo un caracter")
                End If
                If IsDate(fecha) Then
                    vfecha(ub) = fecha
                Else
                    Throw New ArgumentException("Error 2452: El campo fecha de la InformacionAduanera debe ser de tipo date/time")
                End If
                ' aduana is optional; when empty the builders omit it for this entry.
                vaduana(ub) = FiltroCadena(aduana, 1)
            End Sub

            Public ReadOnly Property numero() As String()
                Get
                    Return vnumero
                End Get
            End Property

            Public ReadOnly Property fecha() As Date()
                Get
                    Return vfecha
                End Get
            End Property

            Public ReadOnly Property aduana() As String()
                Get
                    Return vaduana
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Single property-account number; Nuevo requires it to be non-empty.
        ''' </summary>
        Public Class CuentaPredial22
            Implements iCuentaPredial22

            Private vnumero As String = ""

            Public Sub Nuevo(ByVal numero As String) Implements iCuentaPredial22.Nuevo
                If FiltroCadena(numero, 1).Length >= 1 Then
                    vnumero = FiltroCadena(numero, 1)
                Else
                    Throw New ArgumentException("Error 2461: El campo numero de la CuentaPredial debe contener como mínimo un caracter")
                End If
            End Sub

            Public ReadOnly Property numero() As String
                Get
                    Return vnumero
                End Get
            End Property
        End Class

        'Institucion Educativa Privadas
        Public Class InstitucionEducativa22
            Implements iInstitucionEducativa22

            ''' <summary>
            ''' Members 0 to 4; Nuevo stores the name with underscores replaced by spaces, so
            ''' renaming a member changes the emitted level.
            ''' </summary>
            Enum opnivelEducativo
                Preescolar
                Primaria
                Secundaria
                Profesional_técnico
                Bachillerato_o_su_equivalente
            End Enum


            ''' <summary>
            ''' Fixed complement version; the other fields start as Nothing until Nuevo sets them,
            ''' and vrfcPago stays Nothing when no rfcPago is given.
            ''' </summary>
            Private vversion As String = "1.0"
            Private vnombreAlumno As String
            Private vCURP As String
            Private vnivelEducativo As String
            Private vautRVOE As String
            Private vrfcPago As String

            ''' <summary>
            ''' Validates and stores the student data in field order; the first bad field throws,
            ''' leaving earlier fields set.
            ''' </summary>
            Public Sub Nuevo(ByVal nombreAlumno As String, ByVal CURP As String, ByVal nivelEducativo As opnivelEducativo, ByVal autRVOE As String, Optional ByVal rfcPago As String = "") Implements iInstitucionEducativa22.Nuevo
                If FiltroCadena(nombreAlumno, 1).Length >= 1 Then
                    vnombreAlumno = FiltroCadena(nombreAlumno, 1)
                Else
                    Throw New ArgumentException("Error 2471: El campo nombreAlumno debe contener como mínimo un caracter")
                End If

                ' CURP must be 18 characters after mode-1 filtering, while the stored value is the
                ' mode-0 result.
                If FiltroCadena(CURP, 1).Length = 18 Then
                    vCURP = FiltroCadena(CURP, 0)
                Else
                    Throw New ArgumentException("Error 2472: El campo CURP debe contener 18 caracteres")
                End If

                If nivelEducativo >= 0 And nivelEducativo <= 4 Then
                    ' Example: Profesional_técnico becomes Profesional técnico and
                    ' Bachillerato_o_su_equivalente becomes Bachillerato o su equivalente; values
                    ' outside 0..4 throw 2473.
                    vnivelEducativo = nivelEducativo.ToString().Replace("_", " ")
                Else
                    Throw New ArgumentException("Error 2473: El campo nivelEducativo no se ha establecido correctamente")
                End If

                If FiltroCadena(autRVOE, 1).Length >= 1 Then
                    vautRVOE = FiltroCadena(autRVOE, 1)
                Else
                    Throw New ArgumentException("Error 2474: El campo autRVOE debe contener como mínimo un caracter")
                End If

                ' rfcPago is checked only when not blank, and must then be 12 or 13 characters
                ' after mode 0; when blank, vrfcPago stays Nothing, which the builders treat as
                ' empty.
                If Trim(rfcPago) <> "" Then
                    If FiltroCadena(rfcPago, 0).Length >= 12 And FiltroCadena(rfcPago, 0).Length <= 13 Then
                        vrfcPago = FiltroCadena(rfcPago, 0)
                    Else
                        Throw New ArgumentException("Error 2474: El campo rfcPAGO en caso de ser establecido debe contener 12 a 13 caracteres")
                    End If
                End If

            End Sub

            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

            Public ReadOnly Property nombreAlumno() As String
                Get
                    Return vnombreAlumno
                End Get
            End Property

            Public ReadOnly Property CURP() As String
                Get
                    Return vCURP
                End Get
            End Property

            Public ReadOnly Property nivelEducativo() As String
                Get
                    Return vnivelEducativo
                End Get
            End Property

            Public ReadOnly Property autRVOE() As String
                Get
                    Return vautRVOE
                End Get
            End Property

            Public ReadOnly Property rfcPago() As String
                Get
                    Return vrfcPago
                End Get
            End Property


        End Class

        ''' <summary>
        ''' COM interfaces for CuentaPredial22, InformacionAduanera22 and InstitucionEducativa22,
        ''' matching their Nuevo and AgregarPedimento signatures and defaults.
        ''' </summary>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
            Public Interface iCuentaPredial22
            Sub Nuevo(ByVal numero As String)

        End Interface

        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
            Public Interface iInformacionAduanera22

            Sub AgregarPedimento(ByVal numero As String, ByVal fecha As Date, Optional ByVal aduana As String = "")

        End Interface

        'Institucion Educativa Privadas
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
            Public Interface iInstitucionEducativa22

            Sub Nuevo(ByVal nombreAlumno As String, ByVal CURP As String, ByVal nivelEducativo As InstitucionEducativa22.opnivelEducativo, ByVal autRVOE As String, Optional ByVal rfcPago As String = "")

        End Interface

        ''' <summary>
        ''' One stored line item. ia, cp and iedu say which of InformacionAduanera, CuentaPredial
        ''' and InstitucionEducativa is set, and each AgregarConcepto overload sets at most one of
        ''' them True.
        ''' </summary>
        Public Structure resConcepto
            Public cantidad As Double
            Public unidad As String
            Public noIdentificacion As String
            Public descripcion As String
            Public valorUnitario As Double
            Public importe As Double
            Public ia As Boolean
            Public cp As Boolean
            Public iedu As Boolean
            Public InformacionAduanera As InformacionAduanera22
            Public CuentaPredial As CuentaPredial22
            Public InstitucionEducativa As InstitucionEducativa22
        End Structure

    End Class

    ''' <summary>
    ''' Holds complements of three kinds in two parallel arrays: vtipo records the kind code and
    ''' vcomplemento the resComplementos carrying the data. Slot 0 of both stays empty, so readers
    ''' start at index 1 and treat Length &gt;= 2 as non-empty.
    ''' </summary>
    Public Class Complementos22
        Implements iComplemento22

        ''' <summary>
        ''' Type codes are 0 for donatarias, 1 for divisas and 2 for local taxes, assigned by the
        ''' AgregarComplemento overloads.
        ''' </summary>
        Private vtipo(0) As Integer
        Private vcomplemento(0) As Object

        ''' <summary>
        ''' res becomes True on the first AgregarComplemento call and is read through ValueAt.
        ''' </summary>
        Private res As Boolean = False

        ''' <summary>
        ''' Wrapper with one field per complement kind; only the field matching the entry's type
        ''' code is set.
        ''' </summary>
        Public Structure resComplementos
            Public vDonatarias As Donatarias22
            Public vDivisas As Divisas22
            Public vImpLocal As ImpuestosLocales22
        End Structure

        ''' <summary>
        ''' Returns the type-code array itself, including slot 0, which holds 0 and would read as
        ''' donatarias if a reader visited it.
        ''' </summary>
        Function IsType() As Integer() Implements iComplemento22.IsType
            Return vtipo
        End Function

        ''' <summary>
        ''' Returns the whole vcomplemento array as Object; callers index it late-bound under Option
        ''' Strict Off.
        ''' </summary>
        Function Value() As Object Implements iComplemento22.Value
            Return vcomplemento
        End Function

        Function ValueAt() As Boolean Implements iComplemento22.ValueAt
            Return res
        End Function

        ''' <summary>
        ''' Example: adding donatarias then divisas gives vtipo {0, 0, 1} with slots 1 and 2 in use,
        ''' so the builders emit donatarias first, then divisas.
        ''' </summary>
        Public Sub AgregarComplemento(ByVal ComplementoDonatarias As Donatarias22) Implements iComplemento22.AgregarComplemento
            Dim ub As Integer = vtipo.Length
            ReDim Preserve vtipo(ub)
            ReDim Preserve vcomplemento(ub)
            vtipo(ub) = 0
            Dim c As New resComplementos
            c.vDonatarias = ComplementoDonatarias
            vcomplemento(ub) = c
            res = True
        End Sub

        Public Sub AgregarComplemento(ByVal ComplementoDivisas As Divisas22) Implements iComplemento22.AgregarComplemento
            Dim ub As Integer = vtipo.Length
            ReDim Preserve vtipo(ub)
            ReDim Preserve vcomplemento(ub)
            vtipo(ub) = 1
            Dim c As New resComplementos
            c.vDivisas = ComplementoDivisas
            vcomplemento(ub) = c
            res = True
        End Sub

        Public Sub AgregarComplemento(ByVal ComplementoImpuestosLocales As ImpuestosLocales22) Implements iComplemento22.AgregarComplemento
            Dim ub As Integer = vtipo.Length
            ReDim Preserve vtipo(ub)
            ReDim Preserve vcomplemento(ub)
            vtipo(ub) = 2
            Dim c As New resComplementos
            c.vImpLocal = ComplementoImpuestosLocales
            vcomplemento(ub) = c
            res = True
        End Sub

        ''' <summary>
        ''' Donatarias data with version fixed at 1.1; Nuevo requires noAutorizacion and leyenda to
        ''' be non-empty.
        ''' </summary>
        Public Class Donatarias22
            Implements iDonatarias22

            Private vversion As String
            Private vnoAutorizacion As String
            Private vfechaAutorizacion As Date
            Private vleyenda As String
            Public Sub Nuevo(ByVal noAutorizacion As String, ByVal fechaAutorizacion As Date, ByVal leyenda As String) Implements iDonatarias22.Nuevo
                vversion = "1.1"
                If FiltroCadena(noAutorizacion, 1).Length >= 1 Then
                    vnoAutorizacion = FiltroCadena(noAutorizacion, 1)
                Else
                    Throw New ArgumentException("Error 7201: El campo noAutorizacion debe contener como mínimo un caracter")
                End If
                If CStr(fechaAutorizacion).Length >= 1 And IsDate(fechaAutorizacion) Then
                    vfechaAutorizacion = fechaAutorizacion
                Else
                    Throw New ArgumentException("Error 7201: El campo fechaAutorizacion debe contener ser de tipo fecha")
                End If
                If FiltroCadena(leyenda, 1).Length >= 1 Then
                    vleyenda = FiltroCadena(leyenda, 1)
                Else
                    Throw New ArgumentException("Error 7201: El campo fechaAutorizacion debe contener ser de tipo fecha")
                End If
            End Sub

            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

            Public ReadOnly Property noAutorizacion() As String
                Get
                    Return vnoAutorizacion
                End Get
            End Property

            Public ReadOnly Property fechaAutorizacion() As Date
                Get
                    Return vfechaAutorizacion
                End Get
            End Property

            Public ReadOnly Property leyenda() As String
                Get
                    Return vleyenda
                End Get
            End Property

        End Class

        'Complemento Divisas
        Public Class Divisas22
            Implements iDivisas22

            ''' <summary>
            ''' Divisas data with version fixed at 1.0 and the operation stored as its enum name.
            ''' </summary>
            Private vtipoOperacion As String
            Private vversion As String

            Enum optipoOperacion
                compra
                venta
            End Enum

            Public Sub Nuevo(ByVal TipoOperacion As optipoOperacion) Implements iDivisas22.Nuevo
                vversion = "1.0"
                ' Only compra (0) and venta (1) pass; other values cast into the enum throw 7101.
                If TipoOperacion = optipoOperacion.compra Or TipoOperacion = optipoOperacion.venta Then
                    vtipoOperacion = TipoOperacion.ToString()
                Else
                    Throw New ArgumentException("Error 7101: El campo Operacion solo puede ser de tipo compra ó venta")
                End If
            End Sub

            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property


            Public ReadOnly Property tipoOperacion() As String
                Get
                    Return vtipoOperacion
                End Get
            End Property

        End Class


        'Complemento Impuestos Locales
        Public Class ImpuestosLocales22
            Implements iImpuestos22Locales22

            ''' <summary>
            ''' Local taxes: parallel arrays of retained and transferred taxes with slot 0 empty,
            ''' plus running totals that start at 0. Amounts and rates are rounded to two decimals,
            ''' unlike the six used elsewhere in this file.
            ''' </summary>
            Private vversion As String = "1.0"

            Private vTotaldeRetenciones As Double = 0 'a nivel de nodo
            Private vTotaldeTraslados As Double = 0 'a nivel de nodo
            ' Impuestos locales retenidos
            Private vImpLocRetenido(0) As String
            Private vTasadeRetencion(0) As Double
            Private vImporteRetencion(0) As Double
            ' Impuestos Locales Trasladados
            Private vImpLocTraslado(0) As String
            Private vTasadeTraslado(0) As Double
            Private vImporteTraslado(0) As Double

            ''' <summary>
            ''' re and tr turn True on the first retained or transferred entry and are read through
            ''' IsRead and IsReadAt.
            ''' </summary>
            Private re As Boolean = False
            Private tr As Boolean = False

            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

            ''' <summary>
            ''' Sum of the two-decimal retention amounts; 0 when none was added.
            ''' </summary>
            Public ReadOnly Property TotaldeRetenciones() As Double
                Get
                    Return vTotaldeRetenciones
                End Get
            End Property

            Public ReadOnly Property TotaldeTraslados() As Double
                Get
                    Return vTotaldeTraslados
                End Get
            End Property

            ''' <summary>
            ''' The six array properties return the internal arrays; the retention arrays share one
            ''' length and the transfer arrays another, each with slot 0 empty.
            ''' </summary>
            Public ReadOnly Property ImpuestodeTraslado() As String()
                Get
                    Return vImpLocTraslado
                End Get
            End Property

            Public ReadOnly Property ImpuestodeRetencion() As String()
                Get
                    Return vImpLocRetenido
                End Get
            End Property

            Public ReadOnly Property TasadeRetencion() As Double()
                Get
                    Return vTasadeRetencion
                End Get
            End Property

            Public ReadOnly Property TasadeTraslado() As Double()
                Get
                    Return vTasadeTraslado
                End Get
            End Property

            Public ReadOnly Property ImportedeRetencion() As Double()
                Get
                    Return vImporteRetencion
                End Get
            End Property

            Public ReadOnly Property ImportedeTraslado() As Double()
                Get
                    Return vImporteTraslado
                End Get
            End Property

            Public Function IsRead() As Boolean Implements iImpuestos22Locales22.IsRead
                Return re
            End Function

            Public Function IsReadAt() As Boolean Implements iImpuestos22Locales22.IsReadAt
                Return tr
            End Function

            ''' <summary>
            ''' Requires a non-empty name and a non-negative rate and amount, then appends one slot
            ''' to all three retention arrays and adds the rounded amount to the total. Example:
            ''' amounts 10.5 and 4.25 leave TotaldeRetenciones at 14.75.
            ''' </summary>
            Public Sub AgregarImpuestoLocalRetenido(ByVal Impuesto As String, ByVal TasaDeRetencion As Double, ByVal ImporteDeRetencion As Double) Implements iImpuestos22Locales22.AgregarImpuestoLocalRetenido
                If FiltroCadena(Impuesto, 1).Length >= 1 Then
                    If TasaDeRetencion >= 0 Then
                        If ImporteDeRetencion >= 0 Then
                            Dim ub As Integer = vImpLocRetenido.Length
                            ReDim Preserve vImpLocRetenido(ub)
                            ReDim Preserve vImporteRetencion(ub)
                            ReDim Preserve vTasadeRetencion(ub)

                            'Se asignan los atributos obligatorios
                            vImpLocRetenido(ub) = FiltroCadena(Impuesto, 1)
                            vImporteRetencion(ub) = FormatNumber(ImporteDeRetencion, 2)
                            vTasadeRetencion(ub) = FormatNumber(TasaDeRetencion, 2)

                            'Añadimos el impuesto a los totales
                            vTotaldeRetenciones += FormatNumber(ImporteDeRetencion, 2)

                            re = True
                        Else
                            Throw New ArgumentException("Error 7303: El importe de retencion del impuesto local retenido debe ser mayor ó igual a cero")
                        End If
                    Else
                        Throw New ArgumentException("Error 7302: La tasa de retencion del impuesto local retenido debe ser mayor ó igual a cero")
                    End If
                Else
                    Throw New ArgumentException("Error 7301: El nombre del impuesto local retenido no se ha definido correctamente")
                End If
            End Sub

            ''' <summary>
            ''' Transfer counterpart of AgregarImpuestoLocalRetenido, with the same checks,
            ''' two-decimal rounding and a running total in TotaldeTraslados.
            ''' </summary>
            Public Sub AgregarImpuestoLocalTrasladado(ByVal Impuesto As String, ByVal TasaDeTraslado As Double, ByVal ImporteDeTraslado As Double) Implements iImpuestos22Locales22.AgregarImpuestoLocalTrasladado
                If FiltroCadena(Impuesto, 1).Length >= 1 Then
                    If TasaDeTraslado >= 0 Then
                        If ImporteDeTraslado >= 0 Then
                            Dim ub As Integer = vImpLocTraslado.Length
                            ReDim Preserve vImpLocTraslado(ub)
                            ReDim Preserve vImporteTraslado(ub)
                            ReDim Preserve vTasadeTraslado(ub)

                            'Se asignan los atributos obligatorios
                            vImpLocTraslado(ub) = FiltroCadena(Impuesto, 1)
                            vImporteTraslado(ub) = FormatNumber(ImporteDeTraslado, 2)
                            vTasadeTraslado(ub) = FormatNumber(TasaDeTraslado, 2)

                            'Añadimos el impuesto a los totales
                            vTotaldeTraslados += FormatNumber(ImporteDeTraslado, 2)

                            tr = True
                        Else
                            Throw New ArgumentException("Error 7313: El importe de retencion del impuesto local trasladado debe ser mayor ó igual a cero")
                        End If
                    Else
                        Throw New ArgumentException("Error 7312: La tasa de retencion del impuesto local trasladado debe ser mayor ó igual a cero")
                    End If
                Else
                    Throw New ArgumentException("Error 7311: El nombre del impuesto local trasladado no se ha definido correctamente")
                End If
            End Sub

        End Class

        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iDonatarias22
            Sub Nuevo(ByVal noAutorizacion As String, ByVal fechaAutorizacion As Date, ByVal leyenda As String)

        End Interface

        'Complemento Divisas
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iDivisas22
            Sub Nuevo(ByVal TipoOperacion As Divisas22.optipoOperacion)
        End Interface

        'Complemento Imp Locales
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
            Public Interface iImpuestos22Locales22
            Function IsRead() As Boolean
            Function IsReadAt() As Boolean
            Sub AgregarImpuestoLocalRetenido(ByVal Impuesto As String, ByVal TasaDeRetencion As Double, ByVal ImporteDeRetencion As Double)
            Sub AgregarImpuestoLocalTrasladado(ByVal Impuesto As String, ByVal TasaDeTraslado As Double, ByVal ImporteDeTraslado As Double)
        End Interface

    End Class

    ''' <summary>
    ''' Federal taxes for the Impuestos element: retentions (ISR or IVA) with amounts and transfers
    ''' (IVA or IEPS) with rate and amount, in parallel arrays with slot 0 empty. Totals start at -1
    ''' so the builders can tell no entry from a zero sum, and re and tr record whether any
    ''' retention or transfer was added.
    ''' </summary>
    Public Class Impuestos22
        Implements iImpuestos22

        ''' <summary>
        ''' Enum names become the impuesto text in both outputs; opRetencion.ISR writes ISR.
        ''' </summary>
        Public Enum opRetencion
            ISR
            IVA
        End Enum

        Public Enum opTraslado
            IVA
            IEPS
        End Enum


        'Impuestos globales del CFD2.2
        Private vtotalImpuestosRetenidos As Double = -1
        Private vtotalImpuestosTrasladados As Double = -1

        'Impuestos Retencion
        Private vrtimpuesto(0) As String
        Private vrtimporte(0) As Double
        'Impuestos Traslado
        Private vtrimpuesto(0) As String
        Private vtrtasa(0) As Double
        Private vtrimporte(0) As Double

        Private re As Boolean = False
        Private tr As Boolean = False

        ''' <summary>
        ''' Rejects values outside the enum and negative amounts, then appends the name and the
        ''' amount rounded to six decimals. Example: a first call with ISR 100 moves the total from
        ''' -1 to 0 and then to 100; a second call with IVA 16 makes it 116.
        ''' </summary>
        Public Sub AgregarImpuestosRetenidos(ByVal Impuesto As opRetencion, ByVal Importe As Double) Implements iImpuestos22.AgregarImpuestosRetenidos
            If Impuesto = opRetencion.ISR Or Impuesto = opRetencion.IVA Then
                If Importe >= 0 Then
                    Dim ub As Integer = vrtimpuesto.Length
                    ReDim Preserve vrtimpuesto(ub)
                    ReDim Preserve vrtimporte(ub)

                    vrtimpuesto(ub) = Impuesto.ToString()
                    vrtimporte(ub) = FormatNumber(Importe, 6)

                    'Totales
                    If vtotalImpuestosRetenidos = -1 Then
                        ' Resetting -1 to 0 before adding keeps the unset marker out of the sum; a
                        ' zero amount still turns the total into 0, which the builders then write.
                        vtotalImpuestosRetenidos = 0
                    End If
                    vtotalImpuestosRetenidos += FormatNumber(Importe, 6)

                    re = True
                Else
                    Throw New ArgumentException("Error 2502: El importe de la retencion debe ser mayor a cero")
                End If
            Else
                Throw New ArgumentException("Error 2501: El tipo de impuesto retenido no se ha definido correctamente")
            End If
        End Sub

        ''' <summary>
        ''' Same pattern for transfers, also storing the rate; each call grows the three transfer
        ''' arrays together so their indexes stay aligned.
        ''' </summary>
        Public Sub AgregarImpuestosTrasladados(ByVal Impuesto As opTraslado, ByVal Tasa As Double, ByVal Importe As Double) Implements iImpuestos22.AgregarImpuestosTrasladados
            If Impuesto = opTraslado.IVA Or Impuesto = opTraslado.IEPS Then
                If Tasa >= 0 Then
                    If Importe >= 0 Then
                        Dim ub As Integer = vtrimpuesto.Length
                        ReDim Preserve vtrimpuesto(ub)
                        ReDim Preserve vtrimporte(ub)
                        ReDim Preserve vtrtasa(ub)
                        vtrimpuesto(ub) = Impuesto.ToString()
                        vtrimporte(ub) = FormatNumber(Importe, 6)
                        vtrtasa(ub) = FormatNumber(Tasa, 6)

                        'Totales
                        If vtotalImpuestosTrasladados = -1 Then
                            vtotalImpuestosTrasladados = 0
                        End If
                        vtotalImpuestosTrasladados += FormatNumber(Importe, 6)
                        tr = True
                    Else
                        Throw New ArgumentException("Error 2505: El importe del traslado debe ser mayor a cero")
                    End If
                Else
                    Throw New ArgumentException("Error 2504: La tasa de impuesto del traslado debe ser mayor a cero")
                End If
            Else
                Throw New ArgumentException("Error 2503: El tipo de impuesto traslado no se ha definido correctamente")
            End If
        End Sub

        ''' <summary>
        ''' ImpuestoTraslados, ImporteTraslados and TasaTraslados return the internal arrays with
        ''' slot 0 empty; index i in each belongs to the same AgregarImpuestosTrasladados call.
        ''' </summary>
        Public ReadOnly Property ImpuestoTraslados() As String()
            Get
                Return vtrimpuesto
            End Get
        End Property

        ''' <summary>
        ''' ImpuestoRetenciones pairs by index with ImporteRetenciones, both filled by
        ''' AgregarImpuestosRetenidos.
        ''' </summary>
        Public ReadOnly Property ImpuestoRetenciones() As String()
            Get
                Return vrtimpuesto
            End Get
        End Property

        Public ReadOnly Property ImporteTraslados() As Double()
            Get
                Return vtrimporte
            End Get
        End Property

        Public ReadOnly Property ImporteRetenciones() As Double()
            Get
                Return vrtimporte
            End Get
        End Property

        Public ReadOnly Property TasaTraslados() As Double()
            Get
                Return vtrtasa
            End Get
        End Property

        ''' <summary>
        ''' -1 until the first transfer is added; the builders skip it in that state.
        ''' </summary>
        Public ReadOnly Property totalImpuestosTrasladados() As Double
            Get
                Return vtotalImpuestosTrasladados
            End Get
        End Property

        ''' <summary>
        ''' -1 until the first retention is added; the builders skip it in that state.
        ''' </summary>
        Public ReadOnly Property totalImpuestosRetenidos() As Double
            Get
                Return vtotalImpuestosRetenidos
            End Get
        End Property

        ''' <summary>
        ''' IsRead is True after any retention and IsReadAt after any transfer; both builders gate
        ''' their tax sections on these flags.
        ''' </summary>
        Public Function IsRead() As Boolean Implements iImpuestos22.IsRead
            Return re
        End Function

        Public Function IsReadAt() As Boolean Implements iImpuestos22.IsReadAt
            Return tr
        End Function

    End Class

    ''' <summary>
    ''' COM interface for Complementos22; the three AgregarComplemento overloads differ only by
    ''' parameter type.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iComplemento22

        Function IsType() As Integer()
        Function Value() As Object
        Function ValueAt() As Boolean

        Sub AgregarComplemento(ByVal ComplementoDonatarias As Complementos22.Donatarias22)
        Sub AgregarComplemento(ByVal ComplementoDivisas As Complementos22.Divisas22)
        Sub AgregarComplemento(ByVal ComplementoImpuestosLocales As Complementos22.ImpuestosLocales22)

    End Interface

    ''' <summary>
    ''' COM interface listing all eight AgregarConcepto overloads plus Count and Read; the overloads
    ''' are told apart by their parameter types.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iConceptos22

        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos22.InstitucionEducativa22)

        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos22.InstitucionEducativa22)

        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos22.InformacionAduanera22)

        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos22.CuentaPredial22)

        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)

        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos22.InformacionAduanera22)

        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos22.CuentaPredial22)

        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)

        Function Count() As Integer

        Function Read(ByVal item As Integer) As Conceptos22.resConcepto
    End Interface

    ''' <summary>
    ''' COM interface for Emisor22, exposing the setup methods and the accessors CFDaXML and
    ''' CFDaCadena call.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iEmisor22
        Sub Nuevo(ByVal rfc As String, ByVal RegimenFiscal As Emisor22.RegimenFiscal22, Optional ByVal nombre As String = "")
        Sub EstablecerExpedidoEn(ByVal Datos As Emisor22.ExpedidoEn22)
        Sub EstablecerDomicilioFiscal(ByVal Datos As Emisor22.DomicilioFiscal22)
        Function Value() As Boolean
        Function ValueAt() As Boolean
        Function Read() As Emisor22.ExpedidoEn22
        Function ReadAt() As Emisor22.DomicilioFiscal22
        Function ReadValue() As Emisor22.RegimenFiscal22
    End Interface

    ''' <summary>
    ''' COM interface for Impuestos22's two Agregar methods and its two flags.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iImpuestos22
        Sub AgregarImpuestosRetenidos(ByVal Impuesto As Impuestos22.opRetencion, ByVal Importe As Double)
        Sub AgregarImpuestosTrasladados(ByVal Impuesto As Impuestos22.opTraslado, ByVal Tasa As Double, ByVal Importe As Double)
        Function IsRead() As Boolean
        Function IsReadAt() As Boolean
    End Interface

    ''' <summary>
    ''' COM interface for Receptor22's setup methods and the Value and Read accessors.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iReceptor22
        Sub Nuevo(ByVal rfc As String, Optional ByVal nombre As String = "")
        Sub EstablecerDomicilio(ByVal Datos As Receptor22.Domicilio22)
        Function Value() As Boolean
        Function Read() As Receptor22.Domicilio22
    End Interface

End Class
