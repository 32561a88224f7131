' Turns a set of caller-filled objects into a version 2.0 Comprobante, either as a pipe-delimited
' string or as an XML file. CrearCadena checks the objects and flattens their values through
' CFDaCadena into a string that opens with "||2.0" and closes with "||". CrearXML checks them,
' deletes any file at the target path, builds the XmlDocument in CFDiaXML and hands the serialized
' bytes to CrearArchivo. The nested classes are created empty and filled through their Nuevo or
' Agregar methods, which pass text through FiltroCadena, check each value and throw
' ArgumentException on bad input. The overloads of both entry points differ only in whether
' Impuestos20 and Complementos20 are supplied; a missing one becomes a fresh empty instance, and
' missing taxes also turn the tax flag off. ReDim-grown arrays keep slot 0 unused, so readers loop
' from 1, while descuento and the tax totals use -1 to mean not set and are emitted only when zero
' or more.
Imports System.Xml
Imports System.IO

''' <summary>
''' Has no fields of its own: every entry point works only on the objects passed in and on a new
''' XmlDocument per call, so one instance can build any number of vouchers in turn without state
''' carrying over.
''' </summary>
Public Class CFD20
    Implements iCFD20
    ''' <summary>
    ''' Overload for a voucher with taxes but no complements. The caller's Impuestos20 is written
    ''' with the tax flag True, and an empty Complementos20, whose ValueAt is False, makes CFDiaXML
    ''' skip both the complement namespaces and the Complemento element. The checks run in the order
    ''' seal, Comprobante, Emisor, Receptor and stop at the first failure. Conceptos is not checked
    ''' here, so an empty Conceptos20 yields an empty Conceptos element rather than an error, unlike
    ''' CrearCadena, which rejects it.
    ''' </summary>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20, ByVal Impuestos As Impuestos20, ByVal Ruta As String) As Boolean Implements iCFD20.CrearXML

        'Verifica si el selo digital está vacío.'
        If SelloDigital.Length >= 1 Then

            'Verifica si el nodo Comprobante contiene los datos mínimos requeridos.'
            If verificarComprobante(Comprobante) = True Then

                'Verifica si el nodo Emisor contiene los datos mínimos requeridos.'
                If verificarEmisor(Emisor) = True Then

                    'Verifica si el nodo Receptor contiene los datos mínimos requeridos.'
                    If verificarReceptor(Receptor) = True Then

                        'Creamos un objeto llamado complementos con valores predeterminados.'
                        Dim Complementos As New Complementos20()

                        'Verificamos si el archivo existe y luego lo eliminamos.'
                        If File.Exists(Ruta) = True Then File.Delete(Ruta)

                        'Creamos el archivo XML en la ruta especificada.'
                        CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos), Ruta)

                        ' Reached only after CrearArchivo returns; each failing check above throws
                        ' instead, so this method never returns False and a caller can treat any
                        ' return as success.
                        Return True
                    Else
                        ' verificarReceptor throws its own field-specific ArgumentException (2301
                        ' or 2302) before it could return False, so that message, not this one, is
                        ' what a caller sees for a bad rfc or pais.
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    ' As with the Receptor branch, verificarEmisor reports the failing field
                    ' itself; for example, an rfc of 14 characters surfaces as the rfc message
                    ' raised inside verificarEmisor.
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                ' The full verificarComprobante runs here, not the relaxed variant CrearCadena
                ' uses, so noCertificado must be non-empty for the XML but not for the string.
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else
            ' A SelloDigital of Nothing fails on .Length with NullReferenceException before this
            ' branch is reached, so only an empty string gets this message.
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function
    ''' <summary>
    ''' Overload without taxes or complements. An empty Impuestos20 is passed together with False,
    ''' which makes CFDiaXML write its Impuestos element with no attributes or children; the element
    ''' itself is still present in the output. An empty Complementos20 leaves out the Complemento
    ''' element.
    ''' </summary>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20, ByVal Ruta As String) As Boolean Implements iCFD20.CrearXML

        'Verifica si el selo digital está vacío.'
        If SelloDigital.Length >= 1 Then

            'Verifica si el nodo Comprobante contiene los datos mínimos requeridos.'
            If verificarComprobante(Comprobante) = True Then

                'Verifica si el nodo Emisor contiene los datos mínimos requeridos.'
                If verificarEmisor(Emisor) = True Then

                    'Verifica si el nodo Receptor contiene los datos mínimos requeridos.'
                    If verificarReceptor(Receptor) = True Then
                        'Creamos un objeto llamado impuestos con valores predeterminados.'
                        Dim Impuestos As New Impuestos20()

                        'Creamos un objeto llamado complementos con valores predeterminados.'
                        Dim Complementos As New Complementos20()

                        'Verificamos si el archivo existe y luego lo eliminamos.'
                        If File.Exists(Ruta) = True Then File.Delete(Ruta)

                        'Creamos el archivo XML en la ruta especificada.'
                        CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos), Ruta)

                        ' As in every overload, True means the checks passed and CrearArchivo was
                        ' called with the bytes of the finished document.
                        Return True
                    Else
                        ' The verifier raises its own, more specific exception first, so this text
                        ' is only seen if verificarReceptor returns False.
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else
            ' The seal is tested only for length; its content is not compared with anything
            ' CrearCadena produces.
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If


    End Function
    ''' <summary>
    ''' Overload with both optional sections supplied. The Complementos20 is passed as given without
    ''' verificarComplementos, so one with no entries simply produces no Complemento element and no
    ''' extra schema pairs, whereas CrearCadena's complement overloads reject such an object.
    ''' </summary>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20, ByVal Complementos As Complementos20, ByVal Impuestos As Impuestos20, ByVal Ruta As String) As Boolean Implements iCFD20.CrearXML
        'Verifica si el selo digital está vacío.'
        If SelloDigital.Length >= 1 Then

            'Verifica si el nodo Comprobante contiene los datos mínimos requeridos.'
            If verificarComprobante(Comprobante) = True Then

                'Verifica si el nodo Emisor contiene los datos mínimos requeridos.'
                If verificarEmisor(Emisor) = True Then

                    'Verifica si el nodo Receptor contiene los datos mínimos requeridos.'
                    If verificarReceptor(Receptor) = True Then

                        'Verificamos si el archivo existe y luego lo eliminamos.'
                        If File.Exists(Ruta) = True Then File.Delete(Ruta)

                        'Creamos el archivo XML en la ruta especificada.'
                        CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos), Ruta)

                        ' The order of the two steps above matters: the existing file is removed
                        ' first and the XML is built only as CrearArchivo's argument, so an
                        ' exception while building leaves no file at Ruta at all.
                        Return True
                    Else
                        Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    ' verificarEmisor throws the field-specific message, for example the
                    ' codigoPostal one when it is not exactly five characters, before this branch
                    ' could run.
                    Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else
            ' Any non-empty text passes; the seal is written verbatim into the sello attribute.
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If


    End Function
    ''' <summary>
    ''' Overload with complements but no taxes: Impuestos is an empty Impuestos20 and the tax flag
    ''' is False, so the output carries an empty Impuestos element followed by the Complemento
    ''' element when at least one complement was added.
    ''' </summary>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20, ByVal Complementos As Complementos20, ByVal Ruta As String) As Boolean Implements iCFD20.CrearXML
        ' Only the length of the seal is tested; any non-empty text is accepted and copied
        ' unchanged into the sello attribute.
        If SelloDigital.Length >= 1 Then
            'Verifica si el nodo Comprobante contiene los datos mínimos requeridos.'
            If verificarComprobante(Comprobante) = True Then
                'Verifica si el nodo Emisor contiene los datos mínimos requeridos.'
                If verificarEmisor(Emisor) = True Then
                    'Verifica si el nodo Receptor contiene los datos mínimos requeridos.'
                    If verificarReceptor(Receptor) = True Then
                        'Creamos un objeto llamado impuestos con valores predeterminados.'
                        Dim Impuestos As New Impuestos20()
                        'Verificamos si el archivo existe y luego lo eliminamos.'
                        If File.Exists(Ruta) = True Then File.Delete(Ruta)
                        'Creamos el archivo XML en la ruta especificada.'
                        CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos), Ruta)
                        ' Every failure above leaves through an exception, so this is the only
                        ' return value the method produces.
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
        Else
            Throw New ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function

    ''' <summary>
    ''' Builds the string for a voucher with taxes but no complements. Unlike CrearXML, it runs
    ''' verificarComprobanteCadena, which leaves out the noCertificado test, and it also requires at
    ''' least one concepto through verificarConceptos. The result is assigned to the function name
    ''' rather than returned, and each failure throws, so the caller never receives a partial
    ''' string.
    ''' </summary>
    Public Function CrearCadena(ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20, ByVal Impuestos As Impuestos20) As String Implements iCFD20.CrearCadena
        'Verifica si el nodo Comprobante contiene los datos mínimos requeridos.'
        If verificarComprobanteCadena(Comprobante) = True Then
            'Verifica si el nodo Emisor contiene los datos mínimos requeridos.'
            If verificarEmisor(Emisor) = True Then
                'Verifica si el nodo Receptor contiene los datos mínimos requeridos.'
                If verificarReceptor(Receptor) = True Then
                    'Verifica si el nodo Conceptos contiene los datos mínimos requeridos.'
                    If verificarConceptos(Conceptos) = True Then
                        'Creamos un objeto llamado complementos con valores predeterminados.'
                        Dim Complementos As New Complementos20()

                        ' True enables the tax fields, so retention and transfer entries and their
                        ' totals appear only for the kinds the caller actually added to
                        ' Impuestos20.
                        CrearCadena = CFDaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos)
                    Else
                        ' verificarConceptos throws its own 2401 exception when Count is zero, so
                        ' that is the message a caller sees for an empty list.
                        Throw New ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else
                    Throw New ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else
                Throw New ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else
            ' verificarComprobanteCadena throws for the first failing field itself, so this
            ' message appears only on a False return.
            Throw New ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function
    ''' <summary>
    ''' Variant without taxes: the empty Impuestos20 together with the False flag means no tax field
    ''' at all enters the string, not even a zero total.
    ''' </summary>
    Public Function CrearCadena(ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20) As String Implements iCFD20.CrearCadena
        'Verifica si el nodo Comprobante contiene los datos mínimos requeridos.'
        If verificarComprobanteCadena(Comprobante) = True Then
            'Verifica si el nodo Emisor contiene los datos mínimos requeridos.'
            If verificarEmisor(Emisor) = True Then
                'Verifica si el nodo Receptor contiene los datos mínimos requeridos.'
                If verificarReceptor(Receptor) = True Then
                    'Verifica si el nodo Conceptos contiene los datos mínimos requeridos.'
                    If verificarConceptos(Conceptos) = True Then
                        'Creamos un objeto llamado impuestos con valores predeterminados.'
                        Dim Impuestos As New Impuestos20()

                        'Creamos un objeto llamado complementos con valores predeterminados.'
                        Dim Complementos As New Complementos20()

                        ' With False, CFDaCadena skips the whole tax block, so the concepto fields
                        ' are followed directly by the closing pipes or by complement fields.
                        CrearCadena = CFDaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos)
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
    ''' Variant with both sections. verificarComplementos requires ValueAt, so the caller must have
    ''' added at least one complement; an empty Complementos20 is rejected here although the XML
    ''' overloads accept it.
    ''' </summary>
    Public Function CrearCadena(ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20, ByVal Complementos As Complementos20, ByVal Impuestos As Impuestos20) As String Implements iCFD20.CrearCadena
        'Verifica si el nodo Comprobante contiene los datos mínimos requeridos.'
        If verificarComprobanteCadena(Comprobante) = True Then
            'Verifica si el nodo Emisor contiene los datos mínimos requeridos.'
            If verificarEmisor(Emisor) = True Then
                'Verifica si el nodo Receptor contiene los datos mínimos requeridos.'
                If verificarReceptor(Receptor) = True Then
                    'Verifica si el nodo Conceptos contiene los datos mínimos requeridos.'
                    If verificarConceptos(Conceptos) = True Then
                        'Verifica si el nodo Complementos contiene los datos mínimos requeridos.'
                        If verificarComplementos(Complementos) = True Then

                            ' Both flags are on: taxes follow the conceptos, and complements
                            ' follow the taxes in the order they were added.
                            CrearCadena = CFDaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos)
                        Else
                            ' verificarComplementos throws 2501 itself when nothing was added, so
                            ' this text is only seen on a False return.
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
    ''' Variant with complements but no taxes; the complement check is the same as in the overload
    ''' above, and an empty Impuestos20 with False keeps all tax fields out.
    ''' </summary>
    Public Function CrearCadena(ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20, ByVal Complementos As Complementos20) As String Implements iCFD20.CrearCadena
        'Verifica si el nodo Comprobante contiene los datos mínimos requeridos.'
        If verificarComprobanteCadena(Comprobante) = True Then
            'Verifica si el nodo Emisor contiene los datos mínimos requeridos.'
            If verificarEmisor(Emisor) = True Then
                'Verifica si el nodo Receptor contiene los datos mínimos requeridos.'
                If verificarReceptor(Receptor) = True Then
                    'Verifica si el nodo Conceptos contiene los datos mínimos requeridos.'
                    If verificarConceptos(Conceptos) = True Then
                        'Verifica si el nodo Complementos contiene los datos mínimos requeridos.'
                        If verificarComplementos(Complementos) = True Then
                            'Creamos un objeto llamado impuestos con valores predeterminados.'
                            Dim Impuestos As New Impuestos20()

                            ' With False the tax block is skipped, so the complement fields follow
                            ' the last concepto field directly.
                            CrearCadena = CFDaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos)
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
    ''' Walks the Comprobante fields in a fixed order and throws on the first failure, so a caller
    ''' learns of one problem per call; it never returns False. It catches objects whose Nuevo never
    ''' ran or threw part-way: the defaults are an empty folio, zero approval numbers, subTotal and
    ''' total of -1 and tipoDeComprobante of -1, each of which fails one of these tests.
    ''' </summary>
    Private Function verificarComprobante(ByVal c As Comprobante20) As Boolean
        'Verificamos si el folio está vacío'
        If c.folio.Length >= 1 Then
            If IsDate(c.fecha) Then
                'Verificamos si el número de aprobacion del comprobante está vacío'
                'y que éste contenga un valor mayor a cero.'
                If c.noAprobacion > 0 Then
                    'Verificamos si el año de aprobacion está vacío'
                    'y que éste contenga un valor mayor a cero'
                    If c.anoAprobacion > 0 Then
                        'Verificamos que la forma de pago no esté vacía'
                        If c.formaDePago.Length >= 1 Then
                            ' Comprobante20.Nuevo already demands exactly 20 characters, so this
                            ' only rejects an object left with the empty default, for example when
                            ' Nuevo threw at noCertificado after folio, fecha, the approval
                            ' numbers and formaDePago had already been stored.
                            If c.noCertificado.Length >= 1 Then
                                'Verifica si el subtotal contiene un valor mayor a cero'
                                If c.subTotal > 0 Then
                                    'Verifica si el total contiene un valor mayor a cero'
                                    If c.total > 0 Then
                                        'Verifica si el tipo de comprobante se ha establecido'
                                        If c.tipoDeComprobante >= 0 And c.tipoDeComprobante <= 2 Then
                                            ' The only non-throwing exit; reaching it means every
                                            ' header field passed.
                                            Return True
                                        Else
                                            ' tipoDeComprobante reads back as the enum, so 0 to 2
                                            ' stand for ingreso, egreso and traslado, and the -1
                                            ' default of an unfilled object ends here.
                                            Throw New ArgumentException("Error 2116: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
                                        End If
                                    Else
                                        Throw New ArgumentException("Error 2114: El campo total del Comprobante debe contener caracteres de tipo numéricos")
                                    End If
                                Else
                                    ' A subTotal of 0, which Nuevo accepts, lands here because the
                                    ' test above is strictly greater than zero; total is treated
                                    ' the same way.
                                    Throw New ArgumentException("Error 2111: El campo subTotal del Comprobante debe contener caracteres de tipo numéricos")
                                End If
                            Else
                                Throw New ArgumentException("Error 2108: El campo noCertificado del Comprobante debe contener como veinte caracteres")
                            End If
                        Else
                            Throw New ArgumentException("Error 2107: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
                        End If
                    Else
                        Throw New ArgumentException("Error 2106: El campo anoAprobacion del Comprobante debe contener caracteres de tipo numéricos")
                    End If
                Else
                    Throw New ArgumentException("Error 2105: El campo noAprobacion del Comprobante debe contener caracteres de tipo numéricos")
                End If
            Else
                Throw New ArgumentException("Error 2103: El campo fecha debe contener un dato de tipo date/time")
            End If
        Else
            ' An empty folio is not rejected by Comprobante20.Nuevo, so this is where it is first
            ' caught.
            Throw New ArgumentException("Error 2101: El campo folio del Comprobante debe contener como contener entre uno y veinte caracteres")
        End If
    End Function

    ''' <summary>
    ''' Same sequence as verificarComprobante minus the noCertificado test; CFDaCadena never writes
    ''' noCertificado into the string, and this check set leaves it out as well.
    ''' </summary>
    Private Function verificarComprobanteCadena(ByVal c As Comprobante20) As Boolean
        'Verificamos si el folio está vacío'
        If c.folio.Length >= 1 Then
            If IsDate(c.fecha) Then
                'Verificamos si el número de aprobacion del comprobante está vacío'
                'y que éste contenga un valor mayor a cero.'
                If c.noAprobacion > 0 Then
                    'Verificamos si el año de aprobacion está vacío'
                    'y que éste contenga un valor mayor a cero'
                    If c.anoAprobacion > 0 Then
                        'Verificamos que la forma de pago no esté vacía'
                        If c.formaDePago.Length >= 1 Then
                            'Verifica si el subtotal contiene un valor mayor a cero'
                            If c.subTotal > 0 Then
                                'Verifica si el total contiene un valor mayor a cero'
                                If c.total > 0 Then
                                    'Verifica si el tipo de comprobante se ha establecido'
                                    If c.tipoDeComprobante >= 0 And c.tipoDeComprobante <= 2 Then
                                        ' Like its XML counterpart, this function either returns
                                        ' True or throws.
                                        Return True
                                    Else
                                        Throw New ArgumentException("Error 2116: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
                                    End If
                                Else
                                    Throw New ArgumentException("Error 2114: El campo total del Comprobante debe contener caracteres de tipo numéricos")
                                End If
                            Else
                                Throw New ArgumentException("Error 2111: El campo subTotal del Comprobante debe contener caracteres de tipo numéricos")
                            End If
                        Else
                            Throw New ArgumentException("Error 2107: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
                        End If
                    Else
                        Throw New ArgumentException("Error 2106: El campo anoAprobacion del Comprobante debe contener caracteres de tipo numéricos")
                    End If
                Else
                    Throw New ArgumentException("Error 2105: El campo noAprobacion del Comprobante debe contener caracteres de tipo numéricos")
                End If
            Else
                Throw New ArgumentException("Error 2103: El campo fecha debe contener un dato de tipo date/time")
            End If
        Else
            ' A Comprobante20 whose Nuevo was never called stops here, since its folio is still
            ' the empty default.
            Throw New ArgumentException("Error 2101: El campo folio del Comprobante debe contener como contener entre uno y veinte caracteres")
        End If
    End Function
    ''' <summary>
    ''' Emisor20.Nuevo accepts an rfc of 12 or more characters, but this check narrows it to exactly
    ''' 12 or 13, so a 14-character value is stored by Nuevo and rejected only here. The other
    ''' fields need at least one character and codigoPostal exactly five, repeating what Nuevo
    ''' already enforced, so these mainly catch objects whose Nuevo never ran or threw part-way.
    ''' </summary>
    Private Function verificarEmisor(ByVal e As Emisor20) As Boolean
        'Valida el RFC.'
        If e.rfc.Length = 12 Or e.rfc.Length = 13 Then
            'Verifica si el Nombre del Emisor NO está vacío.'
            If e.nombre.Length >= 1 Then
                'Verifica si la calle del Emisor NO está vacía.'
                If e.calle.Length >= 1 Then
                    'Verifica si el Municipio del Emisor NO está vacío.'
                    If e.municipio.Length >= 1 Then
                        'Verifica si e estado NO está vacío.'
                        If e.estado.Length >= 1 Then
                            'Verifica si el País NO está vacío.'
                            If e.pais.Length >= 1 Then
                                'Verifica si el Código Postal NO contiene menos de 5 caracteres.'
                                If e.codigoPostal.Length = 5 Then
                                    ' Reached only when every required Emisor field is present.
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
            ' An Emisor20 whose Nuevo never ran has an empty rfc and stops at this first test.
            Throw New ArgumentException("Error 2201: El campo rfc del Emisor debe contener como mínimo doce caracteres")
        End If
    End Function
    ''' <summary>
    ''' Only rfc and pais are checked, because every other Receptor20 field is optional and both
    ''' writers skip empty ones. As with the Emisor, Nuevo's minimum of 12 becomes exactly 12 or 13
    ''' here.
    ''' </summary>
    Private Function verificarReceptor(ByVal r As Receptor20) As Boolean
        'Verifica si el RFC NO contiene como mínimo doce caracteres.'
        If r.rfc.Length = 12 Or r.rfc.Length = 13 Then
            'Verifica si el país del Receptor NO está vacío.'
            If r.pais.Length >= 1 Then
                Return True
            Else
                Throw New ArgumentException("Error 2302: El campo pais del Receptor debe contener como mínimo un caracter")
            End If
        Else
            ' A 14-character rfc passes Receptor20.Nuevo but is rejected at this point.
            Throw New ArgumentException("Error 2301: El campo rfc del Receptor debe contener como mínimo doce caracteres")
        End If
    End Function
    ''' <summary>
    ''' Only CrearCadena calls this; the XML overloads accept an empty list.
    ''' </summary>
    Private Function verificarConceptos(ByVal c As Conceptos20) As Boolean
        'Verifica si existe como mínimo un registro en la sección de conceptos.'
        If c.Count > 0 Then
            ' Each stored item already passed AgregarConcepto's cantidad and descripcion checks
            ' before index.Add, so emptiness is the only thing left to test.
            Return True
        Else
            Throw New ArgumentException("Error 2401: Deben existir registros en los Conceptos")
        End If
    End Function
    ''' <summary>
    ''' ValueAt turns True on the first AgregarComplemento call of any kind and is never set back,
    ''' so this passes once any complement has been added; the contents of the complements are not
    ''' examined.
    ''' </summary>
    Private Function verificarComplementos(ByVal cm As Complementos20) As Boolean
        If cm.ValueAt = True Then
            Return True
        Else
            Throw New ArgumentException("Error 2501: Deben existir registros en los Complementos")
        End If
    End Function
    ''' <summary>
    ''' Builds the whole voucher as an XmlDocument and returns it serialized. The children of
    ''' Comprobante are appended in a fixed order: Emisor, Receptor, Conceptos, Impuestos and, when
    ''' any complement exists, Complemento. Each optional value is tested for an empty string or a
    ''' -1 default before an attribute is created, so an unset field leaves no empty attribute
    ''' behind. It expects the verifiers to have run first; a Nothing argument fails at its first
    ''' property read.
    ''' </summary>
    Private Function CFDiaXML(ByVal SelloDigital As String, ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20, ByVal Complementos As Complementos20, ByVal Habilitar_Impuestos As Boolean, ByVal Impuestos As Impuestos20) As Byte()
        ' A new document per call, so nothing carries over between vouchers built by the same
        ' CFD20 instance.
        Dim documento As New XmlDocument()
        Dim declaracion As XmlDeclaration
        ' Passing Nothing for standalone leaves that attribute out of the declaration; UTF-8 is
        ' the encoding the declaration names.
        declaracion = documento.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        documento.AppendChild(declaracion)

        Dim nodoComprobante As XmlElement
        ' Created without a namespace URI; the default namespace is attached only as a plain xmlns
        ' attribute further down.
        nodoComprobante = documento.CreateElement("Comprobante")

        Dim Atributo_serie As XmlAttribute
        Dim Atributo_folio As XmlAttribute
        Dim Atributo_fecha As XmlAttribute
        Dim Atributo_sello As XmlAttribute
        Dim Atributo_formaDePago As XmlAttribute
        Dim Atributo_noCertificado As XmlAttribute
        Dim Atributo_certificado As XmlAttribute
        Dim Atributo_condicionesDePago As XmlAttribute
        Dim Atributo_subTotal As XmlAttribute
        Dim Atributo_descuento As XmlAttribute
        Dim Atributo_motivoDescuento As XmlAttribute
        Dim Atributo_noAprobacion As XmlAttribute
        Dim Atributo_anoAprobacion As XmlAttribute
        Dim Atributo_total As XmlAttribute
        Dim Atributo_metodoDePago As XmlAttribute
        Dim Atributo_tipoDeComprobante As XmlAttribute
        Dim atbxmlns As XmlAttribute
        Dim atbxsi As XmlAttribute
        Dim atbesquema As XmlAttribute
        Dim atbversion As XmlAttribute

        ' A plain xmlns attribute set to the base namespace, then xmlns:xsi declaring the prefix
        ' that the schemaLocation attribute created next relies on.
        atbxmlns = documento.CreateAttribute("xmlns")
        atbxsi = documento.CreateAttribute("xmlns:xsi")
        ' Created in the XML Schema instance namespace with the xsi prefix; its value is set only
        ' after every complement and iedu pair has been appended to urlEsquema.
        atbesquema = documento.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")

        atbxmlns.Value = "http://www.sat.gob.mx/cfd/2"
        atbxsi.Value = "http://www.w3.org/2001/XMLSchema-instance"
        ' Holds space-separated pairs of namespace and schema location, the xsi:schemaLocation
        ' format; it starts with the base pair and grows by one pair per complement entry and by
        ' at most one pair for iedu.
        Dim urlEsquema As String = "http://www.sat.gob.mx/cfd/2 http://www.sat.gob.mx/sitio_internet/cfd/2/cfdv2.xsd"

        ' Complements are visited twice in this method: here only to declare their namespaces on
        ' the root, and near the end to build their elements. Both loops read the same IsType
        ' array, so the entries match by position.
        If Complementos.ValueAt = True Then
            ' IsType always has the unused slot 0, so a length of at least 2 means at least one
            ' real complement.
            If Complementos.IsType.Length >= 2 Then
                ' Starts at 1 to skip slot 0; with one complement IsType.Length is 2 and the loop
                ' body runs once.
                For i As Integer = 1 To Complementos.IsType.Length - 1
                    ' The codes 0, 1 and 2 are the only values AgregarComplemento writes. Adding
                    ' the same kind twice appends its schema pair twice, while the second xmlns
                    ' attribute of the same name replaces the first in the attribute collection.
                    Select Case Complementos.IsType(i)
                        Case 0 'Donatarias
                            urlEsquema = urlEsquema & " http://www.sat.gob.mx/donat http://www.sat.gob.mx/sitio_internet/cfd/donat/donat.xsd"
                            Dim Atributo_donatarias As XmlAttribute

                            Atributo_donatarias = documento.CreateAttribute("xmlns:donat")
                            Atributo_donatarias.Value = "http://www.sat.gob.mx/donat"

                            ' Declared on the root so the prefixed element built later with the
                            ' same namespace URI falls under this declaration.
                            nodoComprobante.Attributes.Append(Atributo_donatarias)

                        Case 1 'Divisas
                            urlEsquema = urlEsquema & " http://www.sat.gob.mx/divisas http://www.sat.gob.mx/sitio_internet/cfd/divisas/divisas.xsd"
                            Dim Atributo_divisas As XmlAttribute

                            Atributo_divisas = documento.CreateAttribute("xmlns:divisas")
                            Atributo_divisas.Value = "http://www.sat.gob.mx/divisas"

                            nodoComprobante.Attributes.Append(Atributo_divisas)

                        Case 2 'ImpuestosLocales
                            urlEsquema = urlEsquema & " http://www.sat.gob.mx/implocal http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd"
                            Dim Atributo_implocales As XmlAttribute

                            Atributo_implocales = documento.CreateAttribute("xmlns:implocal")
                            Atributo_implocales.Value = "http://www.sat.gob.mx/implocal"

                            nodoComprobante.Attributes.Append(Atributo_implocales)
                    End Select
                Next
            End If
        End If

        ' Scans the conceptos only to learn whether any carries an InstitucionEducativa20; the
        ' Concepto elements themselves are built in the second loop further down.
        For i As Integer = 0 To Conceptos.Count - 1
            Dim res As Conceptos20.resConcepto

            res = Conceptos.Read(i)
            ' iedu is True only for items added through the overloads that take an
            ' InstitucionEducativa20; the other overloads leave the structure default of False.
            If res.iedu = True Then
                urlEsquema = urlEsquema & " http://www.sat.gob.mx/iedu http://www.sat.gob.mx/sitio_internet/cfd/iedu/iedu.xsd"
                Dim Atributo_iedu As XmlAttribute

                Atributo_iedu = documento.CreateAttribute("xmlns:iedu")
                Atributo_iedu.Value = "http://www.sat.gob.mx/iedu"

                nodoComprobante.Attributes.Append(Atributo_iedu)

                ' Leaving after the first match keeps the iedu pair and namespace from being added
                ' once per concepto; with three educational conceptos the schema pair still
                ' appears once.
                Exit For
            End If


        Next

        ' Assigned only now, after both loops above have finished extending urlEsquema.
        atbesquema.Value = urlEsquema
        ' Appended after any complement or iedu namespace attributes already on the root, so in
        ' the output those declarations come first.
        nodoComprobante.Attributes.Append(atbxmlns)
        nodoComprobante.Attributes.Append(atbesquema)
        nodoComprobante.Attributes.Append(atbxsi)

        atbversion = documento.CreateAttribute("version")
        ' Fixed at 2.0 whatever objects are passed in, matching the "||2.0" that opens the string
        ' from CFDaCadena.
        atbversion.Value = "2.0"

        nodoComprobante.Attributes.Append(atbversion)


        ' serie is optional: Nuevo defaults it to an empty string, and then no attribute is
        ' written; the same empty test guards each optional text field below.
        If (Comprobante.serie.Length >= 1) Then
            Atributo_serie = documento.CreateAttribute("serie")
            Atributo_serie.Value = Comprobante.serie

            nodoComprobante.Attributes.Append(Atributo_serie)
        End If

        Atributo_folio = documento.CreateAttribute("folio")
        Atributo_fecha = documento.CreateAttribute("fecha")
        Atributo_sello = documento.CreateAttribute("sello")
        Atributo_formaDePago = documento.CreateAttribute("formaDePago")
        Atributo_noCertificado = documento.CreateAttribute("noCertificado")

        Atributo_folio.Value = Comprobante.folio
        ' Renders the date with 24-hour time and a literal T between date and time; CFDaCadena
        ' uses the same pattern, so both outputs show the same timestamp.
        Atributo_fecha.Value = Format(Comprobante.fecha, "yyyy-MM-ddTHH:mm:ss")
        ' The seal is copied as given; it is neither computed nor checked here.
        Atributo_sello.Value = SelloDigital
        Atributo_formaDePago.Value = Comprobante.formaDePago
        Atributo_noCertificado.Value = Comprobante.noCertificado

        nodoComprobante.Attributes.Append(Atributo_folio)
        nodoComprobante.Attributes.Append(Atributo_fecha)
        nodoComprobante.Attributes.Append(Atributo_sello)
        nodoComprobante.Attributes.Append(Atributo_formaDePago)
        nodoComprobante.Attributes.Append(Atributo_noCertificado)

        ' certificado is optional and is written only when the caller supplied one to Nuevo.
        If Comprobante.certificado.Length >= 1 Then
            Atributo_certificado = documento.CreateAttribute("certificado")
            Atributo_certificado.Value = Comprobante.certificado
            nodoComprobante.Attributes.Append(Atributo_certificado)
        End If

        If Comprobante.condicionesDePago.Length >= 1 Then
            Atributo_condicionesDePago = documento.CreateAttribute("condicionesDePago")
            Atributo_condicionesDePago.Value = Comprobante.condicionesDePago
            nodoComprobante.Attributes.Append(Atributo_condicionesDePago)
        End If

        Atributo_subTotal = documento.CreateAttribute("subTotal")

        ' The Double is turned into text by the default conversion, so a subTotal of 150 is
        ' written as 150, not 150.00.
        Atributo_subTotal.Value = Comprobante.subTotal

        nodoComprobante.Attributes.Append(Atributo_subTotal)


        ' descuento defaults to -1 in Comprobante20, so the attribute is left out when no discount
        ' was given; a discount of 0 is written, since the test is zero or more.
        If Comprobante.descuento >= 0 Then
            Atributo_descuento = documento.CreateAttribute("descuento")
            Atributo_descuento.Value = Comprobante.descuento
            nodoComprobante.Attributes.Append(Atributo_descuento)
        End If

        ' motivoDescuento is written independently of descuento: either can appear without the
        ' other.
        If Comprobante.motivoDescuento.Length >= 1 Then
            Atributo_motivoDescuento = documento.CreateAttribute("motivoDescuento")
            Atributo_motivoDescuento.Value = Comprobante.motivoDescuento
            nodoComprobante.Attributes.Append(Atributo_motivoDescuento)
        End If

        Atributo_noAprobacion = documento.CreateAttribute("noAprobacion")
        Atributo_anoAprobacion = documento.CreateAttribute("anoAprobacion")

        ' Both are Integers converted to text; verificarComprobante has already required each to
        ' be above zero.
        Atributo_noAprobacion.Value = Comprobante.noAprobacion
        Atributo_anoAprobacion.Value = Comprobante.anoAprobacion

        nodoComprobante.Attributes.Append(Atributo_noAprobacion)
        nodoComprobante.Attributes.Append(Atributo_anoAprobacion)

        Atributo_total = documento.CreateAttribute("total")

        Atributo_total.Value = Comprobante.total

        nodoComprobante.Attributes.Append(Atributo_total)

        ' metodoDePago appears only in the XML; CFDaCadena does not include it.
        If Comprobante.metodoDePago.Length >= 1 Then
            Atributo_metodoDePago = documento.CreateAttribute("metodoDePago")
            Atributo_metodoDePago.Value = Comprobante.metodoDePago
            nodoComprobante.Attributes.Append(Atributo_metodoDePago)
        End If

        Atributo_tipoDeComprobante = documento.CreateAttribute("tipoDeComprobante")
        ' tipoDeComprobante comes back as the opTipoDeComprobante enum, so ToString writes its
        ' name: a stored 1 becomes egreso, not the digit 1.
        Atributo_tipoDeComprobante.Value = Comprobante.tipoDeComprobante.ToString

        nodoComprobante.Attributes.Append(Atributo_tipoDeComprobante)
        'Nodo Emisor'

        Dim NodoEmisor As XmlElement
        Dim Atributo_Emisor_calle As XmlAttribute
        Dim Atributo_Emisor_noExterior As XmlAttribute
        Dim Atributo_Emisor_noInterior As XmlAttribute
        Dim Atributo_Emisor_colonia As XmlAttribute
        Dim Atributo_Emisor_localidad As XmlAttribute
        Dim Atributo_Emisor_referencia As XmlAttribute
        Dim Atributo_Emisor_municipio As XmlAttribute
        Dim Atributo_Emisor_estado As XmlAttribute
        Dim Atributo_Emisor_pais As XmlAttribute
        Dim Atributo_Emisor_codigoPostal As XmlAttribute

        Dim NodoDomicilioFiscal As XmlElement
        Dim Atributo_Emisor_rfc As XmlAttribute
        Dim Atributo_Emisor_nombre As XmlAttribute

        ' Only rfc and, when not empty, nombre go on Emisor itself; the address goes on the
        ' DomicilioFiscal child.
        NodoEmisor = documento.CreateElement("Emisor")
        Atributo_Emisor_rfc = documento.CreateAttribute("rfc")

        ' Already upper-cased and filtered in Emisor20.Nuevo, and checked to be 12 or 13
        ' characters by verificarEmisor.
        Atributo_Emisor_rfc.Value = Emisor.rfc
        NodoEmisor.Attributes.Append(Atributo_Emisor_rfc)      'RFC.'

        If Emisor.nombre.Length >= 1 Then
            Atributo_Emisor_nombre = documento.CreateAttribute("nombre")
            Atributo_Emisor_nombre.Value = Emisor.nombre
            NodoEmisor.Attributes.Append(Atributo_Emisor_nombre)  'Nombre del Emisor.'
        End If

        ' DomicilioFiscal is always written; calle, municipio, estado, pais and codigoPostal
        ' always get attributes because Nuevo requires them, and the other parts only when not
        ' empty.
        NodoDomicilioFiscal = documento.CreateElement("DomicilioFiscal")
        Atributo_Emisor_calle = documento.CreateAttribute("calle")

        Atributo_Emisor_calle.Value = Emisor.calle
        NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_calle)  'Calle del Emisor.'

        ' The five optional address parts follow calle in a fixed order, each only when non-empty.
        If Emisor.noExterior.Length >= 1 Then
            Atributo_Emisor_noExterior = documento.CreateAttribute("noExterior")
            Atributo_Emisor_noExterior.Value = Emisor.noExterior
            NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_noExterior)  'No Exterior del Emisor.'
        End If

        If Emisor.noInterior.Length >= 1 Then
            Atributo_Emisor_noInterior = documento.CreateAttribute("noInterior")
            Atributo_Emisor_noInterior.Value = Emisor.noInterior
            NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_noInterior)  'No Interior del Emisor.'
        End If

        If Emisor.colonia.Length >= 1 Then
            Atributo_Emisor_colonia = documento.CreateAttribute("colonia")
            Atributo_Emisor_colonia.Value = Emisor.colonia
            NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_colonia)  'Colonia del Emisor.'
        End If

        If Emisor.localidad.Length >= 1 Then
            Atributo_Emisor_localidad = documento.CreateAttribute("localidad")
            Atributo_Emisor_localidad.Value = Emisor.localidad
            NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_localidad)  'Localidad del Emisor.'
        End If

        If Emisor.referencia.Length >= 1 Then
            Atributo_Emisor_referencia = documento.CreateAttribute("referencia")
            Atributo_Emisor_referencia.Value = Emisor.referencia
            NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_referencia)  'Referencia del Emisor.'
        End If

        ' These four are written without an empty test, relying on Nuevo and verificarEmisor
        ' having required them.
        Atributo_Emisor_municipio = documento.CreateAttribute("municipio")
        Atributo_Emisor_estado = documento.CreateAttribute("estado")
        Atributo_Emisor_pais = documento.CreateAttribute("pais")
        Atributo_Emisor_codigoPostal = documento.CreateAttribute("codigoPostal")

        Atributo_Emisor_municipio.Value = Emisor.municipio
        Atributo_Emisor_estado.Value = Emisor.estado
        Atributo_Emisor_pais.Value = Emisor.pais
        Atributo_Emisor_codigoPostal.Value = Emisor.codigoPostal

        NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_municipio)
        NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_estado)
        NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_pais)
        NodoDomicilioFiscal.Attributes.Append(Atributo_Emisor_codigoPostal)

        ' DomicilioFiscal becomes the first child of Emisor, ahead of the optional ExpedidoEn.
        NodoEmisor.AppendChild(NodoDomicilioFiscal)

        'Revisando si existe lugar donde se expidio el comprobante'
        If Emisor.Value = True Then
            ' Reached only when EstablecerExpedidoEn has accepted an ExpedidoEn20 with a non-empty
            ' pais; Value reports that flag.
            Dim NodoExpedidoEn As XmlElement
            ' Read returns the stored object itself, so values changed on it by a later Nuevo call
            ' after EstablecerExpedidoEn still show up here.
            Dim expedidoen As Emisor20.ExpedidoEn20 = Emisor.Read

            NodoExpedidoEn = documento.CreateElement("ExpedidoEn")

            ' Every ExpedidoEn field except pais is optional and is written only when non-empty.
            If expedidoen.calle.Length >= 1 Then
                Dim Atributo_ExpedidoEn_calle As XmlAttribute

                Atributo_ExpedidoEn_calle = documento.CreateAttribute("calle")
                Atributo_ExpedidoEn_calle.Value = expedidoen.calle

                NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_calle)  'Calle del Emisor.'
            End If

            If expedidoen.noExterior.Length >= 1 Then
                Dim Atributo_ExpedidoEn_noExterior As XmlAttribute

                Atributo_ExpedidoEn_noExterior = documento.CreateAttribute("noExterior")
                Atributo_ExpedidoEn_noExterior.Value = expedidoen.noExterior

                NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_noExterior)  'No Exterior del Emisor.'

            End If

            If expedidoen.noInterior.Length >= 1 Then
                Dim Atributo_ExpedidoEn_noInterior As XmlAttribute

                Atributo_ExpedidoEn_noInterior = documento.CreateAttribute("noInterior")
                Atributo_ExpedidoEn_noInterior.Value = expedidoen.noInterior

                NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_noInterior)  'No Interior del Emisor.'

            End If

            If expedidoen.colonia.Length >= 1 Then
                Dim Atributo_ExpedidoEn_colonia As XmlAttribute

                Atributo_ExpedidoEn_colonia = documento.CreateAttribute("colonia")
                Atributo_ExpedidoEn_colonia.Value = expedidoen.colonia

                NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_colonia)  'Colonia del Emisor.'

            End If

            If expedidoen.localidad.Length >= 1 Then
                Dim Atributo_ExpedidoEn_localidad As XmlAttribute

                Atributo_ExpedidoEn_localidad = documento.CreateAttribute("localidad")
                Atributo_ExpedidoEn_localidad.Value = expedidoen.localidad

                NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_localidad)  'Localidad del Emisor.'

            End If

            If expedidoen.referencia.Length >= 1 Then
                Dim Atributo_ExpedidoEn_referencia As XmlAttribute

                Atributo_ExpedidoEn_referencia = documento.CreateAttribute("referencia")
                Atributo_ExpedidoEn_referencia.Value = expedidoen.referencia

                NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_referencia)  'Referencia del Emisor.'

            End If

            If expedidoen.municipio.Length >= 1 Then
                Dim Atributo_ExpedidoEn_municipio As XmlAttribute

                Atributo_ExpedidoEn_municipio = documento.CreateAttribute("municipio")
                Atributo_ExpedidoEn_municipio.Value = expedidoen.municipio

                NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_municipio)

            End If

            If expedidoen.estado.Length >= 1 Then
                Dim Atributo_ExpedidoEn_estado As XmlAttribute

                Atributo_ExpedidoEn_estado = documento.CreateAttribute("estado")
                Atributo_ExpedidoEn_estado.Value = expedidoen.estado

                NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_estado)

            End If


            ' pais is written unconditionally because it is the one field that both
            ' ExpedidoEn20.Nuevo and EstablecerExpedidoEn require.
            Dim Atributo_ExpedidoEn_pais As XmlAttribute

            Atributo_ExpedidoEn_pais = documento.CreateAttribute("pais")
            Atributo_ExpedidoEn_pais.Value = expedidoen.pais

            NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_pais)

            ' codigoPostal here is optional, unlike DomicilioFiscal's, since ExpedidoEn20.Nuevo
            ' defaults it to an empty string.
            If expedidoen.codigoPostal.Length >= 1 Then
                Dim Atributo_ExpedidoEn_codigoPostal As XmlAttribute

                Atributo_ExpedidoEn_codigoPostal = documento.CreateAttribute("codigoPostal")
                Atributo_ExpedidoEn_codigoPostal.Value = expedidoen.codigoPostal

                NodoExpedidoEn.Attributes.Append(Atributo_ExpedidoEn_codigoPostal)

            End If

            ' Appended after DomicilioFiscal, so ExpedidoEn is always the second child of Emisor
            ' when present.
            NodoEmisor.AppendChild(NodoExpedidoEn)

        End If

        ' Emisor is the first child of Comprobante.
        nodoComprobante.AppendChild(NodoEmisor)

        'Nodo Receptor'

        Dim NodoReceptor As XmlElement
        Dim Atributo_Receptor_rfc As XmlAttribute
        Dim Atributo_Receptor_nombre As XmlAttribute

        ' Receptor carries rfc and an optional nombre; its Domicilio child is always written, even
        ' when pais is its only attribute.
        NodoReceptor = documento.CreateElement("Receptor")
        Atributo_Receptor_rfc = documento.CreateAttribute("rfc")

        ' Checked to be 12 or 13 characters by verificarReceptor; unlike the Emisor rfc, it was
        ' not upper-cased.
        Atributo_Receptor_rfc.Value = Receptor.rfc
        NodoReceptor.Attributes.Append(Atributo_Receptor_rfc)

        If Receptor.nombre.Length >= 1 Then
            Atributo_Receptor_nombre = documento.CreateAttribute("nombre")
            Atributo_Receptor_nombre.Value = Receptor.nombre
            NodoReceptor.Attributes.Append(Atributo_Receptor_nombre)
        End If

        Dim NodoDomicilio As XmlElement
        Dim Atributo_Receptor_domicilio_calle As XmlAttribute
        Dim Atributo_Receptor_domicilio_noExterior As XmlAttribute
        Dim Atributo_Receptor_domicilio_noInterior As XmlAttribute
        Dim Atributo_Receptor_domicilio_colonia As XmlAttribute
        Dim Atributo_Receptor_domicilio_localidad As XmlAttribute
        Dim Atributo_Receptor_domicilio_referencia As XmlAttribute
        Dim Atributo_Receptor_domicilio_pais As XmlAttribute
        Dim Atributo_Receptor_domicilio_codigoPostal As XmlAttribute
        Dim Atributo_Receptor_domicilio_municipio As XmlAttribute
        Dim Atributo_Receptor_domicilio_estado As XmlAttribute

        ' Every Domicilio attribute except pais is guarded by an empty test, since
        ' Receptor20.Nuevo makes them all optional.
        NodoDomicilio = documento.CreateElement("Domicilio")

        If Receptor.calle.Length >= 1 Then
            Atributo_Receptor_domicilio_calle = documento.CreateAttribute("calle")
            Atributo_Receptor_domicilio_calle.Value = Receptor.calle
            NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_calle)
        End If

        If Receptor.noExterior.Length >= 1 Then
            Atributo_Receptor_domicilio_noExterior = documento.CreateAttribute("noExterior")
            Atributo_Receptor_domicilio_noExterior.Value = Receptor.noExterior
            NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_noExterior)
        End If

        If Receptor.noInterior.Length >= 1 Then
            Atributo_Receptor_domicilio_noInterior = documento.CreateAttribute("noInterior")
            Atributo_Receptor_domicilio_noInterior.Value = Receptor.noInterior
            NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_noInterior)
        End If

        If Receptor.colonia.Length >= 1 Then
            Atributo_Receptor_domicilio_colonia = documento.CreateAttribute("colonia")
            Atributo_Receptor_domicilio_colonia.Value = Receptor.colonia
            NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_colonia)
        End If

        If Receptor.localidad.Length >= 1 Then
            Atributo_Receptor_domicilio_localidad = documento.CreateAttribute("localidad")
            Atributo_Receptor_domicilio_localidad.Value = Receptor.localidad
            NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_localidad)
        End If

        If Receptor.referencia.Length >= 1 Then
            Atributo_Receptor_domicilio_referencia = documento.CreateAttribute("referencia")
            Atributo_Receptor_domicilio_referencia.Value = Receptor.referencia
            NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_referencia)
        End If

        If Receptor.municipio.Length >= 1 Then
            Atributo_Receptor_domicilio_municipio = documento.CreateAttribute("municipio")
            Atributo_Receptor_domicilio_municipio.Value = Receptor.municipio
            NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_municipio)
        End If

        If Receptor.estado.Length >= 1 Then
            Atributo_Receptor_domicilio_estado = documento.CreateAttribute("estado")
            Atributo_Receptor_domicilio_estado.Value = Receptor.estado
            NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_estado)

        End If

        ' pais is the one Domicilio attribute written without a test, since Receptor20.Nuevo and
        ' verificarReceptor both require it.
        Atributo_Receptor_domicilio_pais = documento.CreateAttribute("pais")
        Atributo_Receptor_domicilio_pais.Value = Receptor.pais
        NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_pais)

        If Receptor.codigoPostal.Length >= 1 Then

            Atributo_Receptor_domicilio_codigoPostal = documento.CreateAttribute("codigoPostal")
            Atributo_Receptor_domicilio_codigoPostal.Value = Receptor.codigoPostal
            NodoDomicilio.Attributes.Append(Atributo_Receptor_domicilio_codigoPostal)
        End If

        ' Domicilio is appended even when only pais is set, so Receptor always has exactly one
        ' child.
        NodoReceptor.AppendChild(NodoDomicilio)
        ' Receptor follows Emisor in Comprobante.
        nodoComprobante.AppendChild(NodoReceptor)

        'Nodo Conceptos'

        Dim NodoConceptos As XmlElement
        Dim NodoConcepto As XmlElement

        Dim Atributo_Concepto_cantidad As XmlAttribute
        Dim Atributo_Concepto_unidad As XmlAttribute
        Dim Atributo_Concepto_noIdentificacion As XmlAttribute
        Dim Atributo_Concepto_descripcion As XmlAttribute
        Dim Atributo_Concepto_valorUnitario As XmlAttribute
        Dim Atributo_Concepto_importe As XmlAttribute

        ' One Conceptos element holds every item; it is appended to the root after the loop, even
        ' when the list is empty.
        NodoConceptos = documento.CreateElement("Conceptos")

        ' Reads items from index 0 because Conceptos20 stores them in an ArrayList, unlike the
        ' arrays elsewhere that leave slot 0 unused.
        For i As Integer = 0 To Conceptos.Count - 1
            Dim res As Conceptos20.resConcepto


            ' Read unboxes a copy of the stored resConcepto structure; its InformacionAduanera20,
            ' CuentaPredial20 and InstitucionEducativa20 members are still shared object
            ' references.
            res = Conceptos.Read(i)

            ' A new Concepto element per item; the attribute variables declared above are
            ' reassigned each time, so no attribute node is shared between items.
            NodoConcepto = documento.CreateElement("Concepto")
            Atributo_Concepto_cantidad = documento.CreateAttribute("cantidad")
            ' cantidad was rounded to two decimals in AgregarConcepto and is written through the
            ' default Double conversion, so 2 is written as 2.
            Atributo_Concepto_cantidad.Value = res.cantidad
            NodoConcepto.Attributes.Append(Atributo_Concepto_cantidad)


            If res.unidad.Length >= 1 Then
                Atributo_Concepto_unidad = documento.CreateAttribute("unidad")
                Atributo_Concepto_unidad.Value = res.unidad
                NodoConcepto.Attributes.Append(Atributo_Concepto_unidad)
            End If

            If res.noIdentificacion.Length >= 1 Then
                Atributo_Concepto_noIdentificacion = documento.CreateAttribute("noIdentificacion")
                Atributo_Concepto_noIdentificacion.Value = res.noIdentificacion
                NodoConcepto.Attributes.Append(Atributo_Concepto_noIdentificacion)
            End If

            ' descripcion is always present because AgregarConcepto rejects an empty one;
            ' valorUnitario and importe follow with no range check of their own.
            Atributo_Concepto_descripcion = documento.CreateAttribute("descripcion")
            Atributo_Concepto_descripcion.Value = res.descripcion
            NodoConcepto.Attributes.Append(Atributo_Concepto_descripcion)

            Atributo_Concepto_valorUnitario = documento.CreateAttribute("valorUnitario")
            Atributo_Concepto_valorUnitario.Value = res.valorUnitario
            NodoConcepto.Attributes.Append(Atributo_Concepto_valorUnitario)

            Atributo_Concepto_importe = documento.CreateAttribute("importe")
            Atributo_Concepto_importe.Value = res.importe
            NodoConcepto.Attributes.Append(Atributo_Concepto_importe)
            'Terminando nodo Concepto'

            'Estableciendo la informacion aduanera del concepto'

            If res.ia = True Then
                ' The arrays inside InformacionAduanera20 keep slot 0 empty, so the loop starts at
                ' 1; after two AgregarPedimento calls numero.Length is 3 and x runs over 1 and 2.
                Dim info_aduanera As Conceptos20.InformacionAduanera20 = res.InformacionAduanera
                For x As Integer = 1 To info_aduanera.numero.Length - 1
                    ' AgregarPedimento grows all three arrays before it validates, so a call that
                    ' threw leaves a slot whose numero or aduana is still Nothing; Nothing
                    ' compares equal to an empty string, so this test skips such half-filled
                    ' slots.
                    If info_aduanera.aduana(x) <> "" And IsDate(info_aduanera.fecha(x)) = True And info_aduanera.numero(x) <> "" Then

                        Dim nodoinformacionaduanera As XmlElement
                        Dim atbinfoaduaneranumero As XmlAttribute
                        Dim atbinfoaduaneranfecha As XmlAttribute
                        Dim atbinfoaduanerana As XmlAttribute

                        nodoinformacionaduanera = documento.CreateElement("InformacionAduanera")
                        atbinfoaduaneranumero = documento.CreateAttribute("numero")
                        atbinfoaduaneranumero.Value = info_aduanera.numero(x)
                        nodoinformacionaduanera.Attributes.Append(atbinfoaduaneranumero)

                        atbinfoaduaneranfecha = documento.CreateAttribute("fecha")
                        ' Only the date part of a pedimento is written, in year-month-day form,
                        ' unlike the full timestamp of the Comprobante.
                        atbinfoaduaneranfecha.Value = Format(info_aduanera.fecha(x), "yyyy-MM-dd")
                        nodoinformacionaduanera.Attributes.Append(atbinfoaduaneranfecha)

                        atbinfoaduanerana = documento.CreateAttribute("aduana")
                        atbinfoaduanerana.Value = info_aduanera.aduana(x)
                        nodoinformacionaduanera.Attributes.Append(atbinfoaduanerana)

                        ' Each valid pedimento becomes its own InformacionAduanera child of the
                        ' Concepto, in the order it was added.
                        NodoConcepto.AppendChild(nodoinformacionaduanera)

                    End If

                Next
            End If


            'Terminando informacion aduanera del concepto'

            'Estableciendo la cuenta predial del concepto'
            If res.cp Then
                ' cp is True only for items added through a CuentaPredial20 overload.
                Dim cp As Conceptos20.CuentaPredial20
                cp = res.CuentaPredial

                ' A CuentaPredial20 whose Nuevo never ran still holds its empty default numero, so
                ' no CuentaPredial element is written for it.
                If cp.numero <> "" Then
                    Dim NodoCuentaPredial As XmlElement
                    Dim AtributoCuentaPredial_numero As XmlAttribute


                    NodoCuentaPredial = documento.CreateElement("CuentaPredial")
                    AtributoCuentaPredial_numero = documento.CreateAttribute("numero")

                    AtributoCuentaPredial_numero.Value = cp.numero
                    NodoCuentaPredial.Attributes.Append(AtributoCuentaPredial_numero)

                    NodoConcepto.AppendChild(NodoCuentaPredial)

                End If
            End If
            'Terminado cuenta predial del concepto'

            'Estableciendo instituciones educativas'
            If res.iedu Then
                ' The educational overloads set iedu to True whatever they receive, so the caller
                ' must pass a real InstitucionEducativa20 instance, whose properties are read
                ' here.
                Dim iedu As Conceptos20.InstitucionEducativa20
                iedu = res.InstitucionEducativa

                ' An object whose Nuevo never ran, or threw at the first field, has nombreAlumno
                ' Nothing, which compares equal to an empty string, so nothing is written for it.
                If iedu.nombreAlumno <> "" Then
                    Dim NodoComplementoConcepto As XmlElement
                    Dim NodoInstitucionEducativa As XmlElement

                    Dim atbiedu_version As XmlAttribute
                    Dim atbiedu_nombreAlumno As XmlAttribute
                    Dim atbiedu_CURP As XmlAttribute
                    Dim atbiedu_nivelEducativo As XmlAttribute
                    Dim atbiedu_autRVOE As XmlAttribute
                    Dim atbiedu_rfcPago As XmlAttribute


                    ' ComplementoConcepto has no namespace, while the element inside it is created
                    ' in the iedu namespace with the iedu prefix that the root declared in the
                    ' first loop.
                    NodoComplementoConcepto = documento.CreateElement("ComplementoConcepto")
                    NodoInstitucionEducativa = documento.CreateElement("iedu", "instEducativas", "http://www.sat.gob.mx/iedu")


                    ' Attributes are created without a namespace, so they stay unprefixed on the
                    ' iedu element.
                    atbiedu_version = documento.CreateAttribute("version")
                    atbiedu_version.Value = iedu.version
                    NodoInstitucionEducativa.Attributes.Append(atbiedu_version)

                    atbiedu_nombreAlumno = documento.CreateAttribute("nombreAlumno")
                    atbiedu_nombreAlumno.Value = iedu.nombreAlumno
                    NodoInstitucionEducativa.Attributes.Append(atbiedu_nombreAlumno)

                    atbiedu_CURP = documento.CreateAttribute("CURP")
                    atbiedu_CURP.Value = iedu.CURP
                    NodoInstitucionEducativa.Attributes.Append(atbiedu_CURP)

                    atbiedu_nivelEducativo = documento.CreateAttribute("nivelEducativo")
                    ' nivelEducativo already holds the enum name with its underscores turned into
                    ' spaces.
                    atbiedu_nivelEducativo.Value = iedu.nivelEducativo
                    NodoInstitucionEducativa.Attributes.Append(atbiedu_nivelEducativo)

                    atbiedu_autRVOE = documento.CreateAttribute("autRVOE")
                    atbiedu_autRVOE.Value = iedu.autRVOE
                    NodoInstitucionEducativa.Attributes.Append(atbiedu_autRVOE)


                    ' Len of Nothing is 0, so an unset rfcPago leaves the attribute out; a set one
                    ' has 12 or 13 characters after InstitucionEducativa20.Nuevo.
                    If Len(iedu.rfcPago) >= 12 Then
                        atbiedu_rfcPago = documento.CreateAttribute("rfcPago")
                        atbiedu_rfcPago.Value = iedu.rfcPago
                        NodoInstitucionEducativa.Attributes.Append(atbiedu_rfcPago)
                    End If

                    NodoComplementoConcepto.AppendChild(NodoInstitucionEducativa)
                    ' ComplementoConcepto is appended after any InformacionAduanera or
                    ' CuentaPredial children of the same Concepto.
                    NodoConcepto.AppendChild(NodoComplementoConcepto)

                End If
            End If

            'Terminando instituciones educativas'


            NodoConceptos.AppendChild(NodoConcepto)
        Next

        ' Appended even when there are no items, giving an empty Conceptos element.
        nodoComprobante.AppendChild(NodoConceptos)

        'Nodo Impuestos'


        Dim NodoImpuestos As XmlElement
        Dim atbImpuestos_totalImpuestosRetenidos As XmlAttribute
        Dim atbImpuestos_totalImpuestosTrasladados As XmlAttribute
        ' Impuestos is created and, further down, appended in every case, so the output always has
        ' this element, empty when the tax flag is False.
        NodoImpuestos = documento.CreateElement("Impuestos")

        If Habilitar_Impuestos = True Then
            ' totalImpuestosRetenidos starts at -1 and becomes 0 plus the rounded amounts on the
            ' first retention, so the attribute appears only after at least one retention was
            ' added; one retention of 100 gives 100.
            If Impuestos.totalImpuestosRetenidos >= 0 Then
                atbImpuestos_totalImpuestosRetenidos = documento.CreateAttribute("totalImpuestosRetenidos")
                atbImpuestos_totalImpuestosRetenidos.Value = Impuestos.totalImpuestosRetenidos
                NodoImpuestos.Attributes.Append(atbImpuestos_totalImpuestosRetenidos)
            End If

            ' Same -1 test for transfers; the two totals are independent, so either attribute can
            ' appear alone.
            If Impuestos.totalImpuestosTrasladados >= 0 Then
                atbImpuestos_totalImpuestosTrasladados = documento.CreateAttribute("totalImpuestosTrasladados")
                atbImpuestos_totalImpuestosTrasladados.Value = Impuestos.totalImpuestosTrasladados
                NodoImpuestos.Attributes.Append(atbImpuestos_totalImpuestosTrasladados)
            End If

            ' IsRead is Impuestos20's flag for at least one retention; the transfer block below
            ' uses IsReadAt.
            If Impuestos.IsRead = True Then
                Dim NodoRetenciones As XmlElement
                Dim NodoRetencion As XmlElement
                Dim Atributo_Retencion_impuesto As XmlAttribute
                Dim Atributo_Retencion_importe As XmlAttribute

                NodoRetenciones = documento.CreateElement("Retenciones")
                ' Starts at 1 because Impuestos20 keeps slot 0 of each array unused; its add
                ' methods grow the name and amount arrays together, so index i lines them up.
                For i As Integer = 1 To Impuestos.ImpuestoRetenciones.Length - 1

                    NodoRetencion = documento.CreateElement("Retencion")
                    Atributo_Retencion_impuesto = documento.CreateAttribute("impuesto")
                    ' The stored name is the opRetencion enum name, ISR or IVA.
                    Atributo_Retencion_impuesto.Value = Impuestos.ImpuestoRetenciones(i)
                    NodoRetencion.Attributes.Append(Atributo_Retencion_impuesto)

                    Atributo_Retencion_importe = documento.CreateAttribute("importe")
                    Atributo_Retencion_importe.Value = Impuestos.ImporteRetenciones(i)
                    NodoRetencion.Attributes.Append(Atributo_Retencion_importe)

                    NodoRetenciones.AppendChild(NodoRetencion)

                Next
                ' Retenciones is appended before Traslados, so retentions always come first inside
                ' Impuestos.
                NodoImpuestos.AppendChild(NodoRetenciones)
            End If


            If Impuestos.IsReadAt = True Then
                Dim NodoTraslados As XmlElement
                Dim NodoTraslado As XmlElement
                Dim Atributo_Traslado_impuesto As XmlAttribute
                Dim Atributo_Traslado_tasa As XmlAttribute
                Dim Atributo_Traslado_importe As XmlAttribute

                NodoTraslados = documento.CreateElement("Traslados")
                ' The bound comes from ImporteTraslados, while CFDaCadena uses ImpuestoTraslados;
                ' both are grown in the same call, so their lengths match.
                For i As Integer = 1 To Impuestos.ImporteTraslados.Length - 1

                    NodoTraslado = documento.CreateElement("Traslado")
                    Atributo_Traslado_impuesto = documento.CreateAttribute("impuesto")
                    ' The stored name is the opTraslado enum name, IVA or IEPS.
                    Atributo_Traslado_impuesto.Value = Impuestos.ImpuestoTraslados(i)
                    NodoTraslado.Attributes.Append(Atributo_Traslado_impuesto)


                    Atributo_Traslado_tasa = documento.CreateAttribute("tasa")
                    ' Tasa was rounded to two decimals when added and is written through the
                    ' default conversion, so 16 is written as 16.
                    Atributo_Traslado_tasa.Value = Impuestos.TasaTraslados(i)
                    NodoTraslado.Attributes.Append(Atributo_Traslado_tasa)


                    Atributo_Traslado_importe = documento.CreateAttribute("importe")
                    Atributo_Traslado_importe.Value = Impuestos.ImporteTraslados(i)
                    NodoTraslado.Attributes.Append(Atributo_Traslado_importe)

                    NodoTraslados.AppendChild(NodoTraslado)
                Next
                NodoImpuestos.AppendChild(NodoTraslados)
            End If
        End If

        ' Appended whatever the tax flag, right after Conceptos.
        nodoComprobante.AppendChild(NodoImpuestos)

        'Termina nodo impuestos'
        'Nodo complementos'

        If Complementos.ValueAt = True Then

            Dim NodoComplemento As XmlElement
            ' Complemento exists only when at least one complement was added; its children follow
            ' the order of the AgregarComplemento calls.
            NodoComplemento = documento.CreateElement("Complemento")
            Dim complemento As Complementos20.resComplementos

            ' Slot 0 is unused, so at least two entries in IsType are needed for any complement to
            ' be present.
            If Complementos.IsType.Length >= 2 Then
                For i As Integer = 1 To Complementos.IsType.Length - 1
                    ' Value returns the whole Object array and Value(i) indexes it late-bound,
                    ' then unboxes the resComplementos structure; only the member matching the
                    ' type code at i was set.
                    complemento = Complementos.Value(i)
                    Select Case Complementos.IsType(i)
                        Case 0 'Donatarias

                            Dim donatarias As Complementos20.Donatarias20 = complemento.vDonatarias

                            Dim NodoDonatarias As XmlElement
                            Dim Attributo_donatarias_version As XmlAttribute
                            Dim Attributo_donatarias_noAutorizacion As XmlAttribute

                            Dim Attributo_donatarias_fechaAutorizacion As XmlAttribute
                            Dim Attributo_donatarias_leyenda As XmlAttribute

                            ' Created with the donat prefix and the namespace declared on the root
                            ' in the first loop.
                            NodoDonatarias = documento.CreateElement("donat", "Donatarias", "http://www.sat.gob.mx/donat")

                            Attributo_donatarias_version = documento.CreateAttribute("version")
                            Attributo_donatarias_version.Value = donatarias.version
                            NodoDonatarias.Attributes.Append(Attributo_donatarias_version)

                            Attributo_donatarias_noAutorizacion = documento.CreateAttribute("noAutorizacion")
                            Attributo_donatarias_noAutorizacion.Value = donatarias.noAutorizacion
                            NodoDonatarias.Attributes.Append(Attributo_donatarias_noAutorizacion)

                            Attributo_donatarias_fechaAutorizacion = documento.CreateAttribute("fechaAutorizacion")
                            ' Only the date part of fechaAutorizacion is written.
                            Attributo_donatarias_fechaAutorizacion.Value = Format(donatarias.fechaAutorizacion, "yyyy-MM-dd")
                            NodoDonatarias.Attributes.Append(Attributo_donatarias_fechaAutorizacion)

                            Attributo_donatarias_leyenda = documento.CreateAttribute("leyenda")
                            ' The leyenda is the fixed text set in Donatarias20.Nuevo, so every
                            ' donation complement carries the same wording.
                            Attributo_donatarias_leyenda.Value = donatarias.leyenda
                            NodoDonatarias.Attributes.Append(Attributo_donatarias_leyenda)

                            NodoComplemento.AppendChild(NodoDonatarias)

                        Case 1 'Divisas
                            Dim divisas As Complementos20.Divisas20 = complemento.vDivisas

                            Dim NodoDivisas As XmlElement
                            Dim Attributo_divisas_version As XmlAttribute
                            Dim Attributo_divisas_tipoOperacion As XmlAttribute

                            ' Created with the divisas prefix declared on the root in the first
                            ' loop.
                            NodoDivisas = documento.CreateElement("divisas", "Divisas", "http://www.sat.gob.mx/divisas")

                            Attributo_divisas_version = documento.CreateAttribute("version")
                            Attributo_divisas_version.Value = divisas.version
                            NodoDivisas.Attributes.Append(Attributo_divisas_version)

                            Attributo_divisas_tipoOperacion = documento.CreateAttribute("tipoOperacion")
                            ' tipoOperacion holds the enum name, compra or venta.
                            Attributo_divisas_tipoOperacion.Value = divisas.tipoOperacion
                            NodoDivisas.Attributes.Append(Attributo_divisas_tipoOperacion)

                            NodoComplemento.AppendChild(NodoDivisas)

                        Case 2 'ImpuestosLocales
                            Dim implocales As Complementos20.ImpuestosLocales20 = complemento.vImpLocal

                            Dim NodoImpuestosLocales As XmlElement
                            Dim Attributo_ImpuestosLocales_version As XmlAttribute
                            Dim Attributo_ImpuestosLocales_TotaldeRetenciones As XmlAttribute
                            Dim Attributo_ImpuestosLocales_TotaldeTrasladados As XmlAttribute

                            ' Created with the implocal prefix; its RetencionesLocales and
                            ' TrasladosLocales children use the same prefix and namespace.
                            NodoImpuestosLocales = documento.CreateElement("implocal", "ImpuestosLocales", "http://www.sat.gob.mx/implocal")

                            Attributo_ImpuestosLocales_version = documento.CreateAttribute("version")
                            ' These attributes carry the running sums that ImpuestosLocales20
                            ' keeps as each local tax is added.
                            Attributo_ImpuestosLocales_TotaldeRetenciones = documento.CreateAttribute("TotaldeRetenciones")
                            Attributo_ImpuestosLocales_TotaldeTrasladados = documento.CreateAttribute("TotaldeTraslados")

                            Attributo_ImpuestosLocales_version.Value = implocales.version
                            Attributo_ImpuestosLocales_TotaldeRetenciones.Value = implocales.TotaldeRetenciones
                            Attributo_ImpuestosLocales_TotaldeTrasladados.Value = implocales.TotaldeTraslados

                            NodoImpuestosLocales.Attributes.Append(Attributo_ImpuestosLocales_version)
                            NodoImpuestosLocales.Attributes.Append(Attributo_ImpuestosLocales_TotaldeRetenciones)
                            NodoImpuestosLocales.Attributes.Append(Attributo_ImpuestosLocales_TotaldeTrasladados)

                            ' Slot 0 of the local-tax arrays is unused, so with nothing added the
                            ' length is 1 and the loop writes no RetencionesLocales; no IsRead
                            ' test is needed for that.
                            For i2 As Integer = 1 To implocales.ImportedeRetencion.Length - 1
                                Dim NodoRetencionesLocales As XmlElement
                                Dim Attributo_RetencionesLocales_ImpuestodeRetencion As XmlAttribute
                                Dim Attributo_RetencionesLocales_ImporteDeRetencion As XmlAttribute
                                Dim Attributo_RetencionesLocales_TasadeRetencion As XmlAttribute

                                ' Each retention becomes a separate RetencionesLocales child; all
                                ' retentions precede all transfers because the two loops run in
                                ' that order.
                                NodoRetencionesLocales = documento.CreateElement("implocal", "RetencionesLocales", "http://www.sat.gob.mx/implocal")
                                Attributo_RetencionesLocales_ImpuestodeRetencion = documento.CreateAttribute("ImpLocRetenido")
                                Attributo_RetencionesLocales_TasadeRetencion = documento.CreateAttribute("TasadeRetencion")
                                Attributo_RetencionesLocales_ImporteDeRetencion = documento.CreateAttribute("Importe")


                                ' Three parallel arrays grown in the same
                                ' AgregarImpuestoLocalRetenido call, so index i2 names, rates and
                                ' amounts the same tax.
                                Attributo_RetencionesLocales_ImpuestodeRetencion.Value = implocales.ImpuestodeRetencion(i2)
                                Attributo_RetencionesLocales_TasadeRetencion.Value = implocales.TasadeRetencion(i2)
                                Attributo_RetencionesLocales_ImporteDeRetencion.Value = implocales.ImportedeRetencion(i2)

                                NodoRetencionesLocales.Attributes.Append(Attributo_RetencionesLocales_ImpuestodeRetencion)
                                NodoRetencionesLocales.Attributes.Append(Attributo_RetencionesLocales_TasadeRetencion)
                                NodoRetencionesLocales.Attributes.Append(Attributo_RetencionesLocales_ImporteDeRetencion)

                                NodoImpuestosLocales.AppendChild(NodoRetencionesLocales)

                            Next i2


                            ' Transfers follow the same layout as the retentions above, one
                            ' TrasladosLocales element per entry.
                            For i2 As Integer = 1 To implocales.ImportedeTraslado.Length - 1
                                Dim NodoTrasladosLocales As XmlElement
                                Dim Attributo_TrasladosLocales_ImpuestodeTraslado As XmlAttribute
                                Dim Attributo_TrasladosLocales_ImporteDeTraslado As XmlAttribute
                                Dim Attributo_TrasladosLocales_TasadeTraslado As XmlAttribute

                                NodoTrasladosLocales = documento.CreateElement("implocal", "TrasladosLocales", "http://www.sat.gob.mx/implocal")
                                Attributo_TrasladosLocales_ImpuestodeTraslado = documento.CreateAttribute("ImpLocTrasladado")
                                Attributo_TrasladosLocales_TasadeTraslado = documento.CreateAttribute("TasadeTraslado")
                                Attributo_TrasladosLocales_ImporteDeTraslado = documento.CreateAttribute("Importe")

                                Attributo_TrasladosLocales_ImpuestodeTraslado.Value = implocales.ImpuestodeTraslado(i2)
                                Attributo_TrasladosLocales_TasadeTraslado.Value = implocales.TasadeTraslado(i2)
                                Attributo_TrasladosLocales_ImporteDeTraslado.Value = implocales.ImportedeTraslado(i2)

                                NodoTrasladosLocales.Attributes.Append(Attributo_TrasladosLocales_ImpuestodeTraslado)
                                NodoTrasladosLocales.Attributes.Append(Attributo_TrasladosLocales_TasadeTraslado)
                                NodoTrasladosLocales.Attributes.Append(Attributo_TrasladosLocales_ImporteDeTraslado)

                                NodoImpuestosLocales.AppendChild(NodoTrasladosLocales)

                            Next i2

                            ' Each ImpuestosLocales complement carries its own retention and
                            ' transfer lists.
                            NodoComplemento.AppendChild(NodoImpuestosLocales)
                    End Select
                Next

            End If

            ' Complemento is the last child of Comprobante.
            nodoComprobante.AppendChild(NodoComplemento)
        End If

        'Termina nodo complementos'
        documento.AppendChild(nodoComprobante)

        'Retornando el documento'
        Dim bytearray As MemoryStream = New MemoryStream()
        ' Save serializes the whole document, declaration included, into the memory stream.
        documento.Save(bytearray)

        ' ToArray copies the whole buffer regardless of the stream position, so no rewind is
        ' needed.
        Return bytearray.ToArray()

    End Function
    ''' <summary>
    ''' Flattens the data CFDiaXML writes into one string, each value preceded by a pipe, between
    ''' "||2.0" and a closing "||". The order is fixed: Comprobante, Emisor and its ExpedidoEn,
    ''' Receptor, each concepto with its attachments, the taxes, then the complements. Optional
    ''' fields are left out when empty rather than written as an empty slot between pipes. sello,
    ''' noCertificado, certificado, motivoDescuento and metodoDePago appear in the XML but not here.
    ''' </summary>
    Private Function CFDaCadena(ByVal Comprobante As Comprobante20, ByVal Emisor As Emisor20, ByVal Receptor As Receptor20, ByVal Conceptos As Conceptos20, ByVal Complementos As Complementos20, ByVal Habilitar_Impuestos As Boolean, ByVal Impuestos As Impuestos20) As String
        Dim cadenaoriginal As String = ""
        ' The version opens the string right after the two leading pipes; with no serie the folio
        ' follows, so folio 7 gives "||2.0|7|".
        cadenaoriginal = cadenaoriginal & "||2.0"

        '@ Comprobante @'
        If (Comprobante.serie.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Comprobante.serie
        End If
        cadenaoriginal = cadenaoriginal & "|" & Comprobante.folio
        ' Same timestamp pattern as the XML fecha attribute.
        cadenaoriginal = cadenaoriginal & "|" & Format(Comprobante.fecha, "yyyy-MM-ddTHH:mm:ss")
        cadenaoriginal = cadenaoriginal & "|" & Comprobante.noAprobacion
        cadenaoriginal = cadenaoriginal & "|" & Comprobante.anoAprobacion
        ' Written as the enum name, for example egreso, matching the XML attribute.
        cadenaoriginal = cadenaoriginal & "|" & Comprobante.tipoDeComprobante.ToString
        cadenaoriginal = cadenaoriginal & "|" & Comprobante.formaDePago
        If (Comprobante.condicionesDePago.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Comprobante.condicionesDePago
        End If
        cadenaoriginal = cadenaoriginal & "|" & Comprobante.subTotal
        ' The -1 default stands for no discount and is skipped; a discount of 0 adds "|0".
        If (Comprobante.descuento >= 0) Then
            cadenaoriginal = cadenaoriginal & "|" & Comprobante.descuento
        End If
        ' total directly follows subTotal, or the discount when one was given.
        cadenaoriginal = cadenaoriginal & "|" & Comprobante.total
        '@ Emisor @'
        cadenaoriginal = cadenaoriginal & "|" & Emisor.rfc
        If (Emisor.nombre.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Emisor.nombre
        End If
        ' calle, municipio, estado, pais and codigoPostal have no empty test, since Nuevo and
        ' verificarEmisor require them.
        cadenaoriginal = cadenaoriginal & "|" & Emisor.calle
        If (Emisor.noExterior.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Emisor.noExterior
        End If
        If (Emisor.noInterior.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Emisor.noInterior
        End If
        If (Emisor.colonia.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Emisor.colonia
        End If
        If (Emisor.localidad.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Emisor.localidad
        End If
        If (Emisor.referencia.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Emisor.referencia
        End If
        cadenaoriginal = cadenaoriginal & "|" & Emisor.municipio
        cadenaoriginal = cadenaoriginal & "|" & Emisor.estado
        cadenaoriginal = cadenaoriginal & "|" & Emisor.pais
        cadenaoriginal = cadenaoriginal & "|" & Emisor.codigoPostal
        ' The ExpedidoEn values follow the Emisor's own address with no marker between them, and
        ' pais is the only one always present.
        If (Emisor.Value = True) Then
            Dim expedidoen As Emisor20.ExpedidoEn20 = Emisor.Read
            If (expedidoen.calle.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & expedidoen.calle
            End If
            If (expedidoen.noExterior.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & expedidoen.noExterior
            End If
            If (expedidoen.noInterior.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & expedidoen.noInterior
            End If
            If (expedidoen.colonia.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & expedidoen.colonia
            End If
            If (expedidoen.localidad.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & expedidoen.localidad
            End If
            If (expedidoen.referencia.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & expedidoen.referencia
            End If
            If (expedidoen.municipio.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & expedidoen.municipio
            End If
            If (expedidoen.estado.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & expedidoen.estado
            End If
            ' Written unconditionally, mirroring the XML, because EstablecerExpedidoEn refuses an
            ' ExpedidoEn20 without pais.
            cadenaoriginal = cadenaoriginal & "|" & expedidoen.pais
            If (expedidoen.codigoPostal.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & expedidoen.codigoPostal
            End If
        End If
        '@ Receptor @'
        cadenaoriginal = cadenaoriginal & "|" & Receptor.rfc
        If (Receptor.nombre.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.nombre
        End If
        If (Receptor.calle.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.calle
        End If
        If (Receptor.noExterior.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.noExterior
        End If
        If (Receptor.noInterior.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.noInterior
        End If
        If (Receptor.colonia.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.colonia
        End If
        If (Receptor.localidad.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.localidad
        End If
        If (Receptor.referencia.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.referencia
        End If
        If (Receptor.municipio.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.municipio
        End If
        If (Receptor.estado.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.estado
        End If
        ' pais is the only Receptor address field always written.
        cadenaoriginal = cadenaoriginal & "|" & Receptor.pais
        If (Receptor.codigoPostal.Length >= 1) Then
            cadenaoriginal = cadenaoriginal & "|" & Receptor.codigoPostal
        End If
        'Detalles de los conceptos'
        For i As Integer = 0 To Conceptos.Count - 1
            Dim res As Conceptos20.resConcepto

            ' Items are read from index 0 in insertion order, the same order the XML uses.
            res = Conceptos.Read(i)
            'Detallando el concepto'
            cadenaoriginal = cadenaoriginal & "|" & res.cantidad
            ' unidad and noIdentificacion are stored as empty strings by overloads that do not
            ' take them, so they are skipped here.
            If (res.unidad.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & res.unidad
            End If
            If (res.noIdentificacion.Length >= 1) Then
                cadenaoriginal = cadenaoriginal & "|" & res.noIdentificacion
            End If
            cadenaoriginal = cadenaoriginal & "|" & res.descripcion
            cadenaoriginal = cadenaoriginal & "|" & res.valorUnitario
            ' Each amount goes through the default Double conversion, so 12 appears as "|12", not
            ' "|12.00".
            cadenaoriginal = cadenaoriginal & "|" & res.importe
            'Informacion aduanera'
            If res.ia = True Then
                Dim info_aduanera As Conceptos20.InformacionAduanera20 = res.InformacionAduanera
                ' Same slot-0-skipping loop and the same half-filled-slot filter as in CFDiaXML,
                ' so the string and the XML list the same pedimentos.
                For x As Integer = 1 To info_aduanera.numero.Length - 1
                    If info_aduanera.aduana(x) <> "" And IsDate(info_aduanera.fecha(x)) = True And info_aduanera.numero(x) <> "" Then
                        cadenaoriginal = cadenaoriginal & "|" & info_aduanera.numero(x)
                        ' Date only, as in the XML.
                        cadenaoriginal = cadenaoriginal & "|" & Format(info_aduanera.fecha(x), "yyyy-MM-dd")
                        cadenaoriginal = cadenaoriginal & "|" & info_aduanera.aduana(x)

                    End If

                Next
            End If
            'Finalizando informacion aduanera'

            'Si existe registro de cuenta predial establecemos la informacion'
            If res.cp Then
                Dim cp As Conceptos20.CuentaPredial20
                cp = res.CuentaPredial

                ' An unset numero adds nothing, matching the XML.
                If cp.numero <> "" Then
                    cadenaoriginal = cadenaoriginal & "|" & cp.numero
                End If
            End If
            'Finaliza registro de cuenta predial del concepto'

            If res.iedu Then
                Dim iedu As Conceptos20.InstitucionEducativa20
                iedu = res.InstitucionEducativa

                ' The same nombreAlumno test as in CFDiaXML decides whether any educational field
                ' is written.
                If iedu.nombreAlumno <> "" Then

                    cadenaoriginal = cadenaoriginal & "|" & iedu.version
                    cadenaoriginal = cadenaoriginal & "|" & iedu.nombreAlumno
                    cadenaoriginal = cadenaoriginal & "|" & iedu.CURP
                    cadenaoriginal = cadenaoriginal & "|" & iedu.nivelEducativo
                    cadenaoriginal = cadenaoriginal & "|" & iedu.autRVOE
                    ' rfcPago is Nothing when the caller gave none, and Nothing compares equal to
                    ' an empty string here, so the field is skipped.
                    If iedu.rfcPago = "" Then
                        'vacia'
                    Else
                        cadenaoriginal = cadenaoriginal & "|" & iedu.rfcPago
                    End If

                End If
            End If
        Next

        'Detallando los impuestos para la cadena original.'
        If Habilitar_Impuestos = True Then
            ' Each retention adds its name and amount, and the running total follows once at the
            ' end.
            If Impuestos.IsRead = True Then
                For i As Integer = 1 To Impuestos.ImpuestoRetenciones.Length - 1
                    cadenaoriginal = cadenaoriginal & "|" & Impuestos.ImpuestoRetenciones(i)
                    cadenaoriginal = cadenaoriginal & "|" & Impuestos.ImporteRetenciones(i)
                Next
                ' The total is the sum of the two-decimal amounts; with ISR 100 and IVA 16 the
                ' string gains "|ISR|100|IVA|16|116".
                cadenaoriginal = cadenaoriginal & "|" & Impuestos.totalImpuestosRetenidos
            End If

            If Impuestos.IsReadAt = True Then
                ' Transfers add name, rate and amount in that order, then their total.
                For i As Integer = 1 To Impuestos.ImpuestoTraslados.Length - 1
                    cadenaoriginal = cadenaoriginal & "|" & Impuestos.ImpuestoTraslados(i)
                    cadenaoriginal = cadenaoriginal & "|" & Impuestos.TasaTraslados(i)
                    cadenaoriginal = cadenaoriginal & "|" & Impuestos.ImporteTraslados(i)
                Next
                cadenaoriginal = cadenaoriginal & "|" & Impuestos.totalImpuestosTrasladados
            End If
        End If

        '@ Complementos @'
        If Complementos.ValueAt = True Then
            Dim complemento As Complementos20.resComplementos
            If (Complementos.IsType.Length >= 2) Then
                ' Complements appear in the order they were added, again starting at slot 1.
                For i As Integer = 1 To Complementos.IsType.Length - 1
                    complemento = Complementos.Value(i)
                    Select Case Complementos.IsType(i)
                        Case 0 'Donatarias
                            ' vDonatarias is the only member set for a code-0 entry; the other
                            ' members of the structure stay Nothing.
                            Dim donatarias As Complementos20.Donatarias20 = complemento.vDonatarias
                            cadenaoriginal = cadenaoriginal & "|" & donatarias.version
                            cadenaoriginal = cadenaoriginal & "|" & donatarias.noAutorizacion
                            ' The Donatarias part of the string is version, noAutorizacion, the
                            ' date-only fechaAutorizacion and the leyenda, as in the XML.
                            cadenaoriginal = cadenaoriginal & "|" & Format(donatarias.fechaAutorizacion, "yyyy-MM-dd")
                            cadenaoriginal = cadenaoriginal & "|" & donatarias.leyenda
                        Case 1 'Divisas
                            ' tipoOperacion is already the enum name.
                            Dim divisas As Complementos20.Divisas20 = complemento.vDivisas
                            cadenaoriginal = cadenaoriginal & "|" & divisas.version
                            cadenaoriginal = cadenaoriginal & "|" & divisas.tipoOperacion
                        Case 2 'ImpuestosLocales
                            Dim implocales As Complementos20.ImpuestosLocales20 = complemento.vImpLocal
                            ' Version and both totals come first, then all retention triples, then
                            ' all transfer triples, mirroring the element order in the XML.
                            cadenaoriginal = cadenaoriginal & "|" & implocales.version
                            cadenaoriginal = cadenaoriginal & "|" & implocales.TotaldeRetenciones
                            cadenaoriginal = cadenaoriginal & "|" & implocales.TotaldeTraslados

                            For i2 As Integer = 1 To implocales.ImportedeRetencion.Length - 1
                                cadenaoriginal = cadenaoriginal & "|" & implocales.ImpuestodeRetencion(i2)
                                cadenaoriginal = cadenaoriginal & "|" & implocales.TasadeRetencion(i2)
                                cadenaoriginal = cadenaoriginal & "|" & implocales.ImportedeRetencion(i2)
                            Next

                            For i2 As Integer = 1 To implocales.ImportedeTraslado.Length - 1
                                cadenaoriginal = cadenaoriginal & "|" & implocales.ImpuestodeTraslado(i2)
                                cadenaoriginal = cadenaoriginal & "|" & implocales.TasadeTraslado(i2)
                                cadenaoriginal = cadenaoriginal & "|" & implocales.ImportedeTraslado(i2)
                            Next

                    End Select
                Next

            End If
        End If
        ' Closes with two pipes, so a string built from checked objects always begins with "||2.0"
        ' and ends with "||".
        cadenaoriginal = cadenaoriginal & "||"
        Return cadenaoriginal
    End Function

    ''' <summary>
    ''' Holds the header values of the voucher. It starts with the defaults below and only Nuevo
    ''' fills it; there are no setters, so calling Nuevo again is the only way to change values.
    ''' Because Nuevo stores fields one by one as it checks them, an exception leaves the earlier
    ''' fields set and the rest at their defaults, which the CFD20 verifiers then reject.
    ''' </summary>
    Public Class Comprobante20
        Implements iComprobante20
        Private vfolio As String = ""
        Private vserie As String = ""
        ''' <summary>
        ''' An unset Date holds the type's minimum value; no check here tells it apart from a real
        ''' date.
        ''' </summary>
        Private vfecha As Date
        Private vnoAprobacion As Integer = 0
        Private vanoAprobacion As Integer = 0
        Private vformaDePago As String = ""
        Private vnoCertificado As String = ""
        Private vcertificado As String = ""
        Private vcondicionesDePago As String = ""
        ''' <summary>
        ''' -1 marks unset; verificarComprobante requires subTotal and total above zero.
        ''' </summary>
        Private vsubTotal As Double = -1
        ''' <summary>
        ''' -1 means no discount, and both writers leave the field out in that case.
        ''' </summary>
        Private vdescuento As Double = -1
        Private vmotivoDescuento As String = ""
        Private vtotal As Double = -1
        Private vmetodoDePago As String = ""
        ''' <summary>
        ''' -1 lies outside the 0 to 2 range of opTipoDeComprobante, so an unfilled object fails the
        ''' verifier's range check.
        ''' </summary>
        Private vtipoDeComprobante As Integer = -1

        ''' <summary>
        ''' Every required value is a parameter, and the optional ones default to empty strings or
        ''' -1, which the writers treat as absent.
        ''' </summary>
        Public Sub Nuevo(ByVal folio As String, ByVal fecha As Date, ByVal noAprobacion As Integer, ByVal anoAprobacion As Integer, ByVal formaDePago As String, ByVal tipoDeComprobante As opTipoDeComprobante, ByVal subTotal As Double, ByVal total As Double, ByVal noCertificado As String, Optional ByVal serie As String = "", Optional ByVal certificado As String = "", Optional ByVal condicionesDePago As String = "", Optional ByVal descuento As Double = -1, Optional ByVal motivodescuento As String = "", Optional ByVal metodoDePago As String = "") Implements iComprobante20.Nuevo
            ' folio and serie go through FiltroCadena with modes 2 and 1; an empty folio is not
            ' rejected here but fails verificarComprobante later.
            vfolio = FiltroCadena(folio, 2)
            vserie = FiltroCadena(serie, 1)

            If IsDate(fecha) = True Then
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

            ' FiltroCadena runs twice, once for the test and once for the stored value, with the
            ' same input and mode both times.
            If FiltroCadena(formaDePago, 1).Length >= 1 Then
                vformaDePago = FiltroCadena(formaDePago, 1)
            Else
                Throw New ArgumentException("Error 2107: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
            End If

            ' Requires exactly 20 characters after filtering, stricter than the non-empty test in
            ' verificarComprobante.
            If FiltroCadena(noCertificado, 2).Length = 20 Then
                vnoCertificado = FiltroCadena(noCertificado, 2)
            Else
                Throw New ArgumentException("Error 2108: El campo noCertificado del Comprobante debe contener como veinte caracteres")
            End If

            vcertificado = FiltroCadena(certificado, 1)
            vcondicionesDePago = FiltroCadena(condicionesDePago, 1)

            If IsNumeric(subTotal) Then
                ' FormatNumber rounds to two decimals and returns text, which converts back to
                ' Double on assignment; 10.004 is stored as 10.
                vsubTotal = FormatNumber(subTotal, 2)
            Else
                Throw New ArgumentException("Error 2111: El campo subTotal del Comprobante debe contener caracteres de tipo numéricos")
            End If

            ' Rounded the same way without a range check, so the default -1 stays -1 and still
            ' means no discount.
            vdescuento = FormatNumber(descuento, 2)
            vmotivoDescuento = FiltroCadena(motivodescuento, 1)

            If IsNumeric(total) Then
                vtotal = FormatNumber(total, 2)
            Else
                Throw New ArgumentException("Error 2116: El campo total del Comprobante debe contener caracteres de tipo numéricos")
            End If

            vmetodoDePago = FiltroCadena(metodoDePago, 1)

            ' An opTipoDeComprobante parameter can still carry any Integer, for example one cast
            ' from 5, so the range is checked explicitly.
            If tipoDeComprobante > 2 Or tipoDeComprobante < 0 Then
                Throw New ArgumentException("Error 2118: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
            End If

            ' Stored as an Integer and converted back to the enum by the property.
            vtipoDeComprobante = tipoDeComprobante
        End Sub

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

        ''' <summary>
        ''' Returns the Integer field as the enum, which is why ToString in the writers yields a
        ''' name rather than a digit.
        ''' </summary>
        Public ReadOnly Property tipoDeComprobante() As opTipoDeComprobante
            Get
                Return vtipoDeComprobante
            End Get
        End Property

        ''' <summary>
        ''' The values 0 to 2 are the range both verifiers accept.
        ''' </summary>
        Public Enum opTipoDeComprobante As Integer
            ingreso = 0
            egreso = 1
            traslado = 2
        End Enum

    End Class

    ''' <summary>
    ''' Holds the Emisor's rfc, nombre and DomicilioFiscal address, plus an optional ExpedidoEn20
    ''' set through EstablecerExpedidoEn. Nuevo checks the required fields in parameter order and
    ''' stores each as it goes, so a failure leaves later fields at their empty defaults.
    ''' </summary>
    Public Class Emisor20
        Implements iEmisor20
        Private vrfc As String = ""
        Private vnombre As String = ""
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

        Public Sub Nuevo(ByVal rfc As String, ByVal nombre As String, ByVal calle As String, ByVal municipio As String, ByVal estado As String, ByVal pais As String, ByVal codigoPostal As String, Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "") Implements iEmisor20.Nuevo
            ' The rfc is upper-cased before filtering; at least 12 characters are needed here, and
            ' verificarEmisor later also caps the length at 13.
            If FiltroCadena(rfc.ToUpper, 0).Length >= 12 Then

                vrfc = FiltroCadena(rfc.ToUpper, 0)

            Else
                Throw New ArgumentException("Error 2201: El campo rfc del Emisor debe contener como mínimo doce caracteres")
            End If

            If FiltroCadena(nombre, 1).Length >= 1 Then
                vnombre = FiltroCadena(nombre, 1)
            Else
                Throw New ArgumentException("Error 2202: El campo nombre del Emisor debe contener como mínimo un caracter")
            End If

            If FiltroCadena(calle, 1).Length >= 1 Then
                vcalle = FiltroCadena(calle, 1)
            Else
                Throw New ArgumentException("Error 2203: El campo calle del Emisor debe contener como mínimo un caracter")
            End If

            ' The five optional address parts are stored without a check and default to empty
            ' strings, which both writers skip.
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

            ' codigoPostal goes through mode 2 of FiltroCadena and must then be exactly five
            ' characters long.
            If FiltroCadena(codigoPostal, 2).Length = 5 Then
                vcodigoPostal = FiltroCadena(codigoPostal, 2)
            Else
                Throw New ArgumentException("Error 2212: El campo codigoPostal del Emisor debe contener cinco caracteres numéricos")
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

        ''' <summary>
        ''' Replaces any earlier ExpedidoEn20 when pais is set. On an empty pais the flag is cleared
        ''' before throwing, so an earlier ExpedidoEn is no longer written even though the old
        ''' object stays in vExpedidoEn.
        ''' </summary>
        Public Sub EstablecerExpedidoEn(ByVal Datos As ExpedidoEn20) Implements iEmisor20.EstablecerExpedidoEn
            If Datos.pais.Length >= 1 Then
                ex = True
                vExpedidoEn = Datos
            Else
                ex = False
                Throw New ArgumentException("Error 2211: El campo pais del Receptor debe contener como mínimo un caracter")
            End If
        End Sub

        ''' <summary>
        ''' Flag read through Value; both writers include ExpedidoEn only when it is True.
        ''' </summary>
        Private ex As Boolean = False
        Public Function Value() As Boolean Implements iEmisor20.Value
            Return ex
        End Function

        Private vExpedidoEn As ExpedidoEn20
        ''' <summary>
        ''' Returns the stored reference without copying.
        ''' </summary>
        Public Function Read() As ExpedidoEn20 Implements iEmisor20.Read
            Return vExpedidoEn
        End Function

        ''' <summary>
        ''' All fields but pais are optional, and all default to empty strings so the writers can
        ''' test them with Length.
        ''' </summary>
        Public Class ExpedidoEn20
            Implements iExpedidoEn20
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

            ''' <summary>
            ''' Unlike Emisor20.Nuevo, pais comes first and is the only required parameter;
            ''' codigoPostal is filtered with mode 2 but, being optional, has no length rule.
            ''' </summary>
            Public Sub Nuevo(ByVal pais As String, Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "") Implements iExpedidoEn20.Nuevo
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
        ''' InterfaceIsIUnknown exposes the interface to COM as an IUnknown-based vtable interface
        ''' without IDispatch, so COM clients reach Nuevo through early binding.
        ''' </summary>
        <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iExpedidoEn20
            Sub Nuevo(ByVal pais As String, Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "")
        End Interface


    End Class

    ''' <summary>
    ''' Only rfc and pais are required; every other field defaults to an empty string and is skipped
    ''' by the writers when left so.
    ''' </summary>
    Public Class Receptor20
        Implements iReceptor20
        Private vrfc As String = ""
        Private vnombre As String = ""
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

        Public Sub Nuevo(ByVal rfc As String, ByVal pais As String, Optional ByVal nombre As String = "", Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "") Implements iReceptor20.Nuevo
            ' Unlike Emisor20.Nuevo, no ToUpper is applied before filtering; only a minimum of 12
            ' characters is checked here.
            If FiltroCadena(rfc, 0).Length >= 12 Then
                vrfc = FiltroCadena(rfc, 0)
            Else
                Throw New ArgumentException("Error 2301: El campo rfc del Receptor debe contener como mínimo doce caracteres")
            End If

            vnombre = FiltroCadena(nombre, 1)
            vcalle = FiltroCadena(calle, 1)
            vnoExterior = FiltroCadena(noExterior, 1)
            vnoInterior = FiltroCadena(noInterior, 1)
            vcolonia = FiltroCadena(colonia, 1)
            vlocalidad = FiltroCadena(localidad, 1)
            vreferencia = FiltroCadena(referencia, 1)
            vmunicipio = FiltroCadena(municipio, 1)
            vestado = FiltroCadena(estado, 1)

            ' pais is checked after the optional fields have been stored, so a failure here leaves
            ' them set on the object.
            If FiltroCadena(pais, 1).Length >= 1 Then
                vpais = FiltroCadena(pais, 1)
            Else
                Throw New ArgumentException("Error 2311: El campo pais del Receptor debe contener como mínimo un caracter")
            End If

            ' Optional here, so no length rule applies to the filtered value.
            vcodigoPostal = FiltroCadena(codigoPostal, 2)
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
    ''' An ordered list of line items. Each AgregarConcepto overload checks cantidad and
    ''' descripcion, rounds the amounts to two decimals, records which single attachment the item
    ''' carries and appends a resConcepto structure to index. Count and Read are the only way out,
    ''' and the CFD20 writers read items back in insertion order.
    ''' </summary>
    Public Class Conceptos20
        Implements iConceptos20
        ''' <summary>
        ''' Dim at class level makes this Private; the ArrayList holds the resConcepto structures
        ''' boxed, and items are never removed.
        ''' </summary>
        Dim index As New ArrayList

        ''' <summary>
        ''' ia, cp and iedu say which attachment is meaningful; the writers test those flags rather
        ''' than the attachment references.
        ''' </summary>
        Public Structure resConcepto
            Dim cantidad As Double
            Dim unidad As String
            Dim noIdentificacion As String
            Dim descripcion As String
            Dim valorUnitario As Double
            Dim importe As Double
            Dim ia As Boolean
            Dim cp As Boolean
            Dim iedu As Boolean
            Dim InformacionAduanera As InformacionAduanera20
            Dim CuentaPredial As CuentaPredial20
            Dim InstitucionEducativa As InstitucionEducativa20
        End Structure

        ''' <summary>
        ''' Holds the educational attachment for one concepto; all fields except version stay
        ''' Nothing until Nuevo stores them.
        ''' </summary>
        Public Class InstitucionEducativa20
            Implements iInstitucionEducativa20
            ''' <summary>
            ''' Fixed at 1.0; Nuevo never changes it.
            ''' </summary>
            Private vversion As String = "1.0"
            Private vnombreAlumno As String
            Private vCURP As String
            Private vnivelEducativo As String
            Private vautRVOE As String
            ''' <summary>
            ''' Left Nothing when no rfcPago is given; both writers treat Nothing like an empty
            ''' string.
            ''' </summary>
            Private vrfcPago As String

            ''' <summary>
            ''' The underscores in these names become spaces when Nuevo stores the level.
            ''' </summary>
            Public Enum opnivelEducativo
                Preescolar
                Primaria
                Secundaria
                Profesional_técnico
                Bachillerato_o_su_equivalente
            End Enum

            Public Sub Nuevo(ByVal nombreAlumno As String, ByVal CURP As String, ByVal nivelEducativo As opnivelEducativo, ByVal autRVOE As String, Optional ByVal rfcPago As String = "") Implements iInstitucionEducativa20.Nuevo

                If FiltroCadena(nombreAlumno, 1).Length >= 1 Then
                    vnombreAlumno = FiltroCadena(nombreAlumno, 1)
                Else
                    Throw New ArgumentException("Error 2471: El campo nombreAlumno debe contener como mínimo un caracter")
                End If

                ' The 18-character rule is measured on the mode 1 result, while the stored value
                ' comes from mode 0.
                If FiltroCadena(CURP, 1).Length = 18 Then
                    vCURP = FiltroCadena(CURP, 0)
                Else
                    Throw New ArgumentException("Error 2472: El campo CURP debe contener 18 caracteres")
                End If

                ' Guards against any Integer outside 0 to 4 passed as the enum.
                If nivelEducativo >= 0 And nivelEducativo <= 4 Then
                    ' Bachillerato_o_su_equivalente is stored as "Bachillerato o su equivalente".
                    vnivelEducativo = nivelEducativo.ToString.Replace("_", " ")
                Else
                    Throw New ArgumentException("Error 2473: El campo nivelEducativo no se ha establecido correctamente")
                End If

                If FiltroCadena(autRVOE, 1).Length >= 1 Then
                    vautRVOE = FiltroCadena(autRVOE, 1)
                Else
                    Throw New ArgumentException("Error 2474: El campo autRVOE debe contener como mínimo un caracter")
                End If

                ' rfcPago is optional: blank input leaves the field Nothing, otherwise it must be
                ' 12 or 13 characters after filtering.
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
        ''' The sixteen AgregarConcepto overloads cover every mix of the optional unidad and
        ''' noIdentificacion with one of four attachments: none, InformacionAduanera20,
        ''' CuentaPredial20 or InstitucionEducativa20. A text field an overload does not take is
        ''' stored as an empty string, which both writers skip. This one takes both text fields and
        ''' an InstitucionEducativa20.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    ' Rounded to two decimals through FormatNumber and converted back to Double,
                    ' so 3.14159 is stored as 3.14; valorUnitario and importe get the same
                    ' treatment.
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = FiltroCadena(unidad, 1)
                    res.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nothing
                    res.cp = False

                    ' iedu becomes True whatever the argument, so the object passed must be an
                    ' InstitucionEducativa20 instance for the writers to read its properties.
                    res.InstitucionEducativa = Nodo_InstitucionEducativa
                    res.iedu = True

                    ' Only reached after both checks pass, so a rejected item never enters the
                    ' list.
                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Taking noIdentificacion first as a String, rather than cantidad as a Double, is what
        ''' tells this overload apart from the one with unidad.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = ""
                    res.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nothing
                    res.cp = False

                    res.InstitucionEducativa = Nodo_InstitucionEducativa
                    res.iedu = True

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' unidad without noIdentificacion, with an educational attachment; noIdentificacion is
        ''' stored empty.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = FiltroCadena(unidad, 1)
                    res.noIdentificacion = ""
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nothing
                    res.cp = False

                    res.InstitucionEducativa = Nodo_InstitucionEducativa
                    res.iedu = True

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub


        ''' <summary>
        ''' Neither text field: only cantidad, descripcion, the amounts and the educational
        ''' attachment.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = ""
                    res.noIdentificacion = ""
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nothing
                    res.cp = False

                    res.InstitucionEducativa = Nodo_InstitucionEducativa
                    res.iedu = True

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub


        ''' <summary>
        ''' Collects pedimentos in three parallel arrays that each start with one unused slot 0 and
        ''' grow by one per AgregarPedimento call.
        ''' </summary>
        Public Class InformacionAduanera20
            Implements iInformacionAduanera20
            ''' <summary>
            ''' The initial size of one element gives the unused slot 0.
            ''' </summary>
            Private vnumero(0) As String
            Private vfecha(0) As Date
            Private vaduana(0) As String

            Public Sub AgregarPedimento(ByVal numero As String, ByVal fecha As Date, ByVal aduana As String) Implements iInformacionAduanera20.AgregarPedimento
                ' The current length is the index of the new slot, so the first call fills index
                ' 1.
                Dim index As Integer = vnumero.Length


                ' The arrays grow before the inputs are checked, so a call that throws still
                ' leaves a new slot with Nothing text, which both writers skip.
                ReDim Preserve vnumero(index)
                ReDim Preserve vfecha(index)
                ReDim Preserve vaduana(index)

                If FiltroCadena(numero, 1).Length >= 1 Then
                    vnumero(index) = FiltroCadena(numero, 1)
                Else
                    Throw New ArgumentException("Error 2451: El campo numero de la InformacionAduanera debe contener como mínimo un caracter")
                End If

                If IsDate(fecha) Then
                    vfecha(index) = fecha
                Else
                    Throw New ArgumentException("Error 2452: El campo fecha de la InformacionAduanera debe ser de tipo date/time")
                End If

                If FiltroCadena(aduana, 1).Length >= 1 Then
                    vaduana(index) = FiltroCadena(aduana, 1)
                Else
                    Throw New ArgumentException("Error 2453: El campo aduana de la InformacionAduanera debe contener como mínimo un caracter")
                End If
            End Sub

            ''' <summary>
            ''' Returns the stored array itself, slot 0 included; readers must start at index 1.
            ''' </summary>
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
        ''' Holds a single numero; Nuevo rejects an empty one, and the empty default of an unfilled
        ''' object produces no output.
        ''' </summary>
        Public Class CuentaPredial20
            Implements iCuentaPredial20
            Private vnumero As String = ""

            Public Sub Nuevo(ByVal numero As String) Implements iCuentaPredial20.Nuevo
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

        ''' <summary>
        ''' Same COM exposure as the other interfaces: IUnknown-based, without IDispatch.
        ''' </summary>
        <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iInformacionAduanera20
            Sub AgregarPedimento(ByVal numero As String, ByVal fecha As Date, ByVal aduana As String)
        End Interface

        <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iCuentaPredial20
            Sub Nuevo(ByVal numero As String)
        End Interface

        <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iInstitucionEducativa20
            Sub Nuevo(ByVal nombreAlumno As String, ByVal CURP As String, ByVal nivelEducativo As InstitucionEducativa20.opnivelEducativo, ByVal autRVOE As String, Optional ByVal rfcPago As String = "")
        End Interface

        ''' <summary>
        ''' Both text fields plus an InformacionAduanera20; ia becomes True and iedu keeps its
        ''' structure default of False.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As InformacionAduanera20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = FiltroCadena(unidad, 1)
                    res.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    ' Stored by reference, so pedimentos added to the object after this call still
                    ' appear in the output.
                    res.InformacionAduanera = Nodo_InformacionAduanera
                    res.ia = True

                    res.CuentaPredial = Nothing
                    res.cp = False

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Both text fields plus a CuentaPredial20; cp becomes True.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As CuentaPredial20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = FiltroCadena(unidad, 1)
                    res.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    ' Stored by reference, so a later Nuevo on the same CuentaPredial20 changes
                    ' what is written.
                    res.CuentaPredial = Nodo_CuentaPredial
                    res.cp = True

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Both text fields and no attachment; all three flags end up False.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = FiltroCadena(unidad, 1)
                    res.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nothing
                    res.cp = False

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub


        ''' <summary>
        ''' noIdentificacion only, with pedimentos; unidad is stored empty.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As InformacionAduanera20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = ""
                    res.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nodo_InformacionAduanera
                    res.ia = True

                    res.CuentaPredial = Nothing
                    res.cp = False

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' noIdentificacion only, with a CuentaPredial20.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As CuentaPredial20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = ""
                    res.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nodo_CuentaPredial
                    res.cp = True

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub


        ''' <summary>
        ''' noIdentificacion only and no attachment.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = ""
                    res.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nothing
                    res.cp = False

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub


        ''' <summary>
        ''' unidad only, with pedimentos; noIdentificacion is stored empty.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As InformacionAduanera20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = FiltroCadena(unidad, 1)
                    res.noIdentificacion = ""
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nodo_InformacionAduanera
                    res.ia = True

                    res.CuentaPredial = Nothing
                    res.cp = False

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' unidad only, with a CuentaPredial20.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As CuentaPredial20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = FiltroCadena(unidad, 1)
                    res.noIdentificacion = ""
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nodo_CuentaPredial
                    res.cp = True

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' unidad only and no attachment.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = FiltroCadena(unidad, 1)
                    res.noIdentificacion = ""
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nothing
                    res.cp = False

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub


        ''' <summary>
        ''' Neither text field, with pedimentos.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As InformacionAduanera20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = ""
                    res.noIdentificacion = ""
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nodo_InformacionAduanera
                    res.ia = True

                    res.CuentaPredial = Nothing
                    res.cp = False

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Neither text field, with a CuentaPredial20.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As CuentaPredial20) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = ""
                    res.noIdentificacion = ""
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nodo_CuentaPredial
                    res.cp = True

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' The smallest form: cantidad, descripcion and the two amounts, with no attachment.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos20.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim res As New resConcepto
                    res.cantidad = FormatNumber(cantidad, 2)
                    res.unidad = ""
                    res.noIdentificacion = ""
                    res.descripcion = FiltroCadena(descripcion, 1)
                    res.valorUnitario = FormatNumber(valorUnitario, 2)
                    res.importe = FormatNumber(importe, 2)

                    res.InformacionAduanera = Nothing
                    res.ia = False

                    res.CuentaPredial = Nothing
                    res.cp = False

                    index.Add(res)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Number of items added; verificarConceptos needs it above zero.
        ''' </summary>
        Public Function Count() As Integer Implements iConceptos20.Count
            Return index.Count
        End Function

        ''' <summary>
        ''' Zero-based; an item outside 0 to Count - 1 makes the ArrayList throw
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Public Function Read(ByVal item As Integer) As resConcepto Implements iConceptos20.Read
            Return index(item)
        End Function
    End Class

    ''' <summary>
    ''' Keeps complements in two parallel arrays: vtipo holds the kind code and vcomplemento the
    ''' boxed resComplementos. Both start with an unused slot 0 and grow by one per
    ''' AgregarComplemento call, and res records whether any was added.
    ''' </summary>
    Public Class Complementos20
        Implements iComplementos20

        ''' <summary>
        ''' Codes 0, 1 and 2 stand for Donatarias, Divisas and ImpuestosLocales, as
        ''' AgregarComplemento writes them.
        ''' </summary>
        Private vtipo(0) As Integer
        Private vcomplemento(0) As Object


        ''' <summary>
        ''' Returns the live array, slot 0 included, which is why the writers start at 1 and test
        ''' Length &gt;= 2.
        ''' </summary>
        Public Function IsType() As Integer() Implements iComplementos20.IsType
            Return vtipo
        End Function

        ''' <summary>
        ''' Returns the array typed as Object; callers index it late-bound, as the writers do with
        ''' Value(i).
        ''' </summary>
        Public Function Value() As Object Implements iComplementos20.Value
            Return vcomplemento
        End Function

        Private res As Boolean = False
        ''' <summary>
        ''' False until the first AgregarComplemento call, True afterwards.
        ''' </summary>
        Public Function ValueAt() As Boolean Implements iComplementos20.ValueAt
            Return res
        End Function

        ''' <summary>
        ''' Only the member matching the kind code at the same index is set; the other two stay
        ''' Nothing.
        ''' </summary>
        Public Structure resComplementos
            Dim vDonatarias As Donatarias20
            Dim vDivisas As Divisas20
            Dim vImpLocal As ImpuestosLocales20
        End Structure

        Public Sub AgregarComplemento(ByVal ComplementoDonatarias As Donatarias20) Implements iComplementos20.AgregarComplemento
            ' The current length becomes the new index, so the first complement lands at 1.
            Dim index As Integer = vtipo.Length

            ReDim Preserve vtipo(index)
            ReDim Preserve vcomplemento(index)

            vtipo(index) = 0 'Donatarias

            Dim resComplemento As New resComplementos
            resComplemento.vDonatarias = ComplementoDonatarias

            ' The structure is boxed into the Object array; the Donatarias20 inside stays a shared
            ' reference.
            vcomplemento(index) = resComplemento

            ' Set on every add and never cleared.
            res = True
        End Sub
        Public Sub AgregarComplemento(ByVal ComplementoDivisas As Divisas20) Implements iComplementos20.AgregarComplemento
            Dim index As Integer = vtipo.Length

            ReDim Preserve vtipo(index)
            ReDim Preserve vcomplemento(index)

            vtipo(index) = 1 'Divisas

            Dim resComplemento As New resComplementos
            resComplemento.vDivisas = ComplementoDivisas

            vcomplemento(index) = resComplemento

            res = True
        End Sub
        ''' <summary>
        ''' Same growth pattern as the other two overloads, with code 2.
        ''' </summary>
        Public Sub AgregarComplemento(ByVal ComplementoImpuestosLocales As ImpuestosLocales20) Implements iComplementos20.AgregarComplemento
            Dim index As Integer = vtipo.Length

            ReDim Preserve vtipo(index)
            ReDim Preserve vcomplemento(index)

            vtipo(index) = 2 'ImpuestosLocales

            Dim resComplemento As New resComplementos
            resComplemento.vImpLocal = ComplementoImpuestosLocales

            vcomplemento(index) = resComplemento

            res = True
        End Sub

        ''' <summary>
        ''' The donation complement. version "1.0" and the fixed leyenda text are set in Nuevo. The
        ''' leyenda is written to the XML and to the cadena.
        ''' </summary>
        Public Class Donatarias20
            Implements iDonatarias20

            Private vversion As String
            Private vnoAutorizacion As String
            Private vfechaAutorizacion As Date
            Private vleyenda As String

            ''' <summary>
            ''' noAutorizacion must be non-empty after FiltroCadena mode 1, and the date is stored
            ''' as given.
            ''' </summary>
            Public Sub Nuevo(ByVal noAutorizacion As String, ByVal fechaAutorizacion As Date) Implements iDonatarias20.Nuevo
                vversion = "1.0"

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

                vleyenda = "Este comprobante ampara un donativo, el cual será destinado por la donataria a los fines propios de su objeto social. En el caso de que los bienes donados hayan sido deducidos previamente para los efectos del impuesto sobre la renta, este donativo no es deducible. La reproducción no autorizada de este comprobante constituye un delito en los términos de las disposiciones fiscales."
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

        ''' <summary>
        ''' Holds only version and the operation name.
        ''' </summary>
        Public Class Divisas20
            Implements iDivisas20

            Private vtipoOperacion As String
            Private vversion As String

            Public Enum optipoOperacion
                compra
                venta
            End Enum

            Public Sub Nuevo(ByVal TipoOperacion As optipoOperacion) Implements iDivisas20.Nuevo
                vversion = "1.0"

                ' The enum parameter can carry any Integer, so values other than 0 and 1 are
                ' rejected; a valid one is stored as its name, compra or venta.
                If TipoOperacion = optipoOperacion.compra Or TipoOperacion = optipoOperacion.venta Then
                    vtipoOperacion = TipoOperacion.ToString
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

        ''' <summary>
        ''' Keeps local retentions and transfers in parallel arrays with slot 0 unused, along with
        ''' running totals that grow by each rounded amount; re and tr record whether any of each
        ''' kind was added.
        ''' </summary>
        Public Class ImpuestosLocales20
            Implements iImpuestosLocales20

            Private vversion As String = "1.0"
            ''' <summary>
            ''' Totals start at 0 rather than -1, so TotaldeRetenciones and TotaldeTraslados are
            ''' written even when nothing of that kind was added.
            ''' </summary>
            Private vTotaldeRetenciones As Double = 0.0
            Private vTotaldeTraslados As Double = 0.0
            Private vImpLocRetenido(0) As String
            Private vTasadeRetencion(0) As Double
            Private vImporteRetencion(0) As Double
            Private vImpLocTraslado(0) As String
            Private vTasadeTraslado(0) As Double
            Private vImporteTraslado(0) As Double

            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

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
            ''' These properties return the stored arrays themselves, slot 0 included.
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

            ''' <summary>
            ''' Set by the first retention and never cleared.
            ''' </summary>
            Private re As Boolean = False
            Public Function IsRead() As Boolean Implements iImpuestosLocales20.IsRead
                Return re
            End Function

            Private tr As Boolean = False
            Public Function IsReadAt() As Boolean Implements iImpuestosLocales20.IsReadAt
                Return tr
            End Function

            ''' <summary>
            ''' Checks the name, rate and amount in that order; a rate or amount of 0 is accepted.
            ''' </summary>
            Public Sub AgregarImpuestoLocalRetenido(ByVal Impuesto As String, ByVal TasaDeRetencion As Double, ByVal ImporteDeRetencion As Double) Implements iImpuestosLocales20.AgregarImpuestoLocalRetenido
                If FiltroCadena(Impuesto, 1).Length >= 1 Then
                    If TasaDeRetencion >= 0 Then
                        If ImporteDeRetencion >= 0 Then
                            ' The arrays grow only after all three checks pass, so, unlike
                            ' AgregarPedimento, a rejected call leaves no empty slot.
                            Dim index As Integer = vImpLocRetenido.Length

                            ReDim Preserve vImpLocRetenido(index)
                            ReDim Preserve vImporteRetencion(index)
                            ReDim Preserve vTasadeRetencion(index)

                            vImpLocRetenido(index) = FiltroCadena(Impuesto, 1)
                            vImporteRetencion(index) = FormatNumber(ImporteDeRetencion, 2)
                            vTasadeRetencion(index) = FormatNumber(TasaDeRetencion, 2)
                            ' Adds the rounded amount, so the total equals the sum of the stored
                            ' importes; amounts of 10.004 and 5.004 add 10 and 5 for a total of
                            ' 15.
                            vTotaldeRetenciones = vTotaldeRetenciones + FormatNumber(ImporteDeRetencion, 2)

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
            ''' Same flow as the retention method, updating the transfer arrays and total and
            ''' setting tr.
            ''' </summary>
            Public Sub AgregarImpuestoLocalTrasladado(ByVal Impuesto As String, ByVal TasaDeTraslado As Double, ByVal ImporteDeTraslado As Double) Implements iImpuestosLocales20.AgregarImpuestoLocalTrasladado
                If FiltroCadena(Impuesto, 1).Length >= 1 Then
                    If TasaDeTraslado >= 0 Then
                        If ImporteDeTraslado >= 0 Then
                            Dim index As Integer = vImpLocTraslado.Length

                            ReDim Preserve vImpLocTraslado(index)
                            ReDim Preserve vImporteTraslado(index)
                            ReDim Preserve vTasadeTraslado(index)

                            vImpLocTraslado(index) = FiltroCadena(Impuesto, 1)
                            vImporteTraslado(index) = FormatNumber(ImporteDeTraslado, 2)
                            vTasadeTraslado(index) = FormatNumber(TasaDeTraslado, 2)
                            vTotaldeTraslados = vTotaldeTraslados + FormatNumber(ImporteDeTraslado, 2)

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

        ''' <summary>
        ''' COM-visible interface for Divisas20.Nuevo.
        ''' </summary>
        <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iDivisas20
            Sub Nuevo(ByVal TipoOperacion As Divisas20.optipoOperacion)
        End Interface

        <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iDonatarias20
            Sub Nuevo(ByVal noAutorizacion As String, ByVal fechaAutorizacion As Date)
        End Interface

        <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
        Public Interface iImpuestosLocales20
            Function IsRead() As Boolean
            Function IsReadAt() As Boolean

            Sub AgregarImpuestoLocalRetenido(ByVal Impuesto As String, ByVal TasaDeRetencion As Double, ByVal ImporteDeRetencion As Double)
            Sub AgregarImpuestoLocalTrasladado(ByVal Impuesto As String, ByVal TasaDeTraslado As Double, ByVal ImporteDeTraslado As Double)
        End Interface

    End Class


    ''' <summary>
    ''' Collects the retentions and transfers that the writers emit when the tax flag is True. Each
    ''' kind has parallel arrays with slot 0 unused and a total that stays -1 until the first entry
    ''' of that kind; re and tr, read through IsRead and IsReadAt, say whether any entry exists.
    ''' </summary>
    Public Class Impuestos20
        Implements iImpuestos20

        ''' <summary>
        ''' -1 means no retention yet; CFDiaXML tests for zero or more before writing the total.
        ''' </summary>
        Private vtotalImpuestosRetenidos As Double = -1
        Private vtotalImpuestosTrasladados As Double = -1
        Private vrtimpuesto(0) As String
        Private vrtimporte(0) As Double
        Private vtrimpuesto(0) As String
        Private vtrtasa(0) As Double
        Private vtrimporte(0) As Double
        Private re As Boolean = False
        Private tr As Boolean = False

        ''' <summary>
        ''' Only ISR and IVA are accepted as retentions.
        ''' </summary>
        Public Enum opRetencion
            ISR
            IVA
        End Enum

        ''' <summary>
        ''' Only IVA and IEPS are accepted as transfers.
        ''' </summary>
        Public Enum opTraslado
            IVA
            IEPS
        End Enum

        Public Sub AgregarImpuestosRetenidos(ByVal Impuesto As opRetencion, ByVal Importe As Double) Implements iImpuestos20.AgregarImpuestosRetenidos
            ' Enum parameters accept any Integer, so values outside the two names are rejected
            ' here.
            If Impuesto = opRetencion.ISR Or Impuesto = opRetencion.IVA Then
                If Importe >= 0 Then
                    ' The current length is the new index, so the first retention fills slot 1.
                    Dim index As Integer = vrtimpuesto.Length

                    ReDim Preserve vrtimpuesto(index)
                    ReDim Preserve vrtimporte(index)

                    vrtimpuesto(index) = Impuesto.ToString
                    vrtimporte(index) = FormatNumber(Importe, 2)

                    ' The -1 default becomes 0 on the first entry before adding, so one retention
                    ' of 50 gives a total of 50, not 49.
                    If vtotalImpuestosRetenidos = -1 Then
                        vtotalImpuestosRetenidos = 0
                    End If

                    vtotalImpuestosRetenidos = vtotalImpuestosRetenidos + FormatNumber(Importe, 2)
                    re = True
                Else
                    Throw New ArgumentException("Error 2502: El importe de la retencion debe ser mayor a cero")
                End If
            Else
                Throw New ArgumentException("Error 2501: El tipo de impuesto retenido no se ha definido correctamente")
            End If
        End Sub

        ''' <summary>
        ''' Checks the kind, then the rate, then the amount; zero is accepted for both numbers.
        ''' </summary>
        Public Sub AgregarImpuestosTrasladados(ByVal Impuesto As opTraslado, ByVal Tasa As Double, ByVal Importe As Double) Implements iImpuestos20.AgregarImpuestosTrasladados
            If Impuesto = opTraslado.IVA Or Impuesto = opTraslado.IEPS Then
                If Tasa >= 0 Then
                    If Importe >= 0 Then
                        Dim index As Integer = vtrimpuesto.Length

                        ReDim Preserve vtrimpuesto(index)
                        ReDim Preserve vtrimporte(index)
                        ReDim Preserve vtrtasa(index)

                        vtrimpuesto(index) = Impuesto.ToString
                        vtrimporte(index) = FormatNumber(Importe, 2)
                        ' Tasa is stored rounded to two decimals; no upper bound applies.
                        vtrtasa(index) = FormatNumber(Tasa, 2)

                        ' Same -1-to-0 step as for retentions, kept separately for transfers.
                        If vtotalImpuestosTrasladados = -1 Then
                            vtotalImpuestosTrasladados = 0
                        End If

                        vtotalImpuestosTrasladados = vtotalImpuestosTrasladados + FormatNumber(Importe, 2)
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
        ''' Returns the live array, slot 0 included.
        ''' </summary>
        Public ReadOnly Property ImpuestoTraslados() As String()
            Get
                Return vtrimpuesto
            End Get
        End Property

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

        Public ReadOnly Property totalImpuestosTrasladados() As Double
            Get
                Return vtotalImpuestosTrasladados
            End Get
        End Property

        Public ReadOnly Property totalImpuestosRetenidos() As Double
            Get
                Return vtotalImpuestosRetenidos
            End Get
        End Property

        ''' <summary>
        ''' True once any retention was added.
        ''' </summary>
        Public Function IsRead() As Boolean Implements iImpuestos20.IsRead
            Return re
        End Function

        ''' <summary>
        ''' True once any transfer was added.
        ''' </summary>
        Public Function IsReadAt() As Boolean Implements iImpuestos20.IsReadAt
            Return tr
        End Function
    End Class

    ''' <summary>
    ''' COM-visible interface for Comprobante20.Nuevo, with the same optional defaults as the class.
    ''' </summary>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iComprobante20
        Sub Nuevo(ByVal folio As String, ByVal fecha As Date, ByVal noAprobacion As Integer, ByVal anoAprobacion As Integer, ByVal formaDePago As String, ByVal tipoDeComprobante As Comprobante20.opTipoDeComprobante, ByVal subTotal As Double, ByVal total As Double, ByVal noCertificado As String, Optional ByVal serie As String = "", Optional ByVal certificado As String = "", Optional ByVal condicionesDePago As String = "", Optional ByVal descuento As Double = -1, Optional ByVal motivodescuento As String = "", Optional ByVal metodoDePago As String = "")
    End Interface

    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
   Public Interface iEmisor20
        Sub Nuevo(ByVal rfc As String, ByVal nombre As String, ByVal calle As String, ByVal municipio As String, ByVal estado As String, ByVal pais As String, ByVal codigoPostal As String, Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "")
        Sub EstablecerExpedidoEn(ByVal Datos As Emisor20.ExpedidoEn20)
        Function Value() As Boolean
        Function Read() As Emisor20.ExpedidoEn20
    End Interface

    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
   Public Interface iReceptor20
        Sub Nuevo(ByVal rfc As String, ByVal pais As String, Optional ByVal nombre As String = "", Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "")
    End Interface

    ''' <summary>
    ''' Declares the sixteen AgregarConcepto overloads that Conceptos20 implements, plus Count and
    ''' Read.
    ''' </summary>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
   Public Interface iConceptos20
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos20.InstitucionEducativa20)
        Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos20.InstitucionEducativa20)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos20.InstitucionEducativa20)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos20.InstitucionEducativa20)


        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos20.InformacionAduanera20)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos20.CuentaPredial20)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)
        Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos20.InformacionAduanera20)
        Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos20.CuentaPredial20)
        Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)

        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos20.InformacionAduanera20)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos20.CuentaPredial20)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos20.InformacionAduanera20)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos20.CuentaPredial20)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)

        Function Count() As Integer
        Function Read(ByVal item As Integer) As Conceptos20.resConcepto
    End Interface

    ''' <summary>
    ''' The three AgregarComplemento overloads differ only in the complement type they take.
    ''' </summary>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iComplementos20
        Sub AgregarComplemento(ByVal ComplementoDonatarias As Complementos20.Donatarias20)
        Sub AgregarComplemento(ByVal ComplementoDivisas As Complementos20.Divisas20)
        Sub AgregarComplemento(ByVal ComplementoImpuestosLocales As Complementos20.ImpuestosLocales20)

        Function IsType() As Integer()
        Function Value() As Object
        Function ValueAt() As Boolean

    End Interface

    ''' <summary>
    ''' IsRead and IsReadAt let callers ask whether any retention or transfer was added.
    ''' </summary>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface iImpuestos20
        Function IsRead() As Boolean
        Function IsReadAt() As Boolean

        Sub AgregarImpuestosRetenidos(ByVal Impuesto As Impuestos20.opRetencion, ByVal Importe As Double)
        Sub AgregarImpuestosTrasladados(ByVal Impuesto As Impuestos20.opTraslado, ByVal Tasa As Double, ByVal Importe As Double)
    End Interface


End Class
