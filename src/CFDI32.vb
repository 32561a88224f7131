''' <summary>
''' Public entry point that turns prepared node objects into either an XML file or the
''' pipe-separated string. Each CrearXML and CrearCadena overload runs the private verificar checks
''' in a fixed order and throws an ArgumentException at the first failure, so a returned True or
''' string always means every check passed. Overloads that lack Impuestos or Complementos create
''' fresh empty instances and pass Habilitar_Impuestos False, because the builders in
''' CFDI32.Construccion.vb need non-Nothing objects. CrearXML checks the seal, Comprobante, Emisor
''' and Receptor, while CrearCadena skips the seal and certificate number and adds the Conceptos and
''' Complementos checks.
''' </summary>
Public Class CFDI32
    Implements iCFDI32

#Region "Crear Archivo"

    ''' <summary>
    ''' Comprueba las dependencias de los nodos y éstos si se les asignaron los atributos requeridos para la generación una factura
    ''' </summary>
    ''' <param name="SelloDigital">Guarda el certificado de sello digital el cual es generado a través del la clase Org.BouncyCastle</param>
    ''' <param name="Comprobante">Establece los atributos del nodo comprobante</param>
    ''' <param name="Emisor">Establece los atributos del nodo emisor</param>
    ''' <param name="Receptor">Establece los atributos del nodo receptor</param>
    ''' <param name="Conceptos">Establece los atributos del nodo conceptos</param>
    ''' <param name="Impuestos">Establece los atributos relacionados a los impuestos</param>
    ''' <param name="Ruta">Indica la ruta donde el archivo será guardado</param>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As CFDI32.Comprobante32, ByVal Emisor As CFDI32.Emisor32, ByVal Receptor As CFDI32.Receptor32, ByVal Conceptos As CFDI32.Conceptos32, ByVal Impuestos As CFDI32.Impuestos32, ByVal Ruta As String) As Boolean Implements iCFDI32.CrearXML
        ' A fresh Complementos32 has ValueAt False, so CFDiaXML writes no complement namespaces
        ' and no cfdi:Complemento element.
        Dim Complementos As Complementos32
        ' Only an empty seal is rejected here; its content is not inspected.
        If SelloDigital.Length >= 1 Then
            If verificarComprobante(Comprobante) Then
                If verificarEmisor(Emisor) Then
                    If verificarReceptor(Receptor) Then
                        Complementos = New Complementos32
                        ' Any existing file at Ruta is removed before the new bytes are handed to
                        ' globales.CrearArchivo.
                        If System.IO.File.Exists(Ruta) Then
                            System.IO.File.Delete(Ruta)
                        End If
                        ' Taxes are enabled, but the empty Complementos yields no complement
                        ' nodes.
                        globales.CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos), Ruta)
                        ' Every failure path throws, so a caller never receives False from this
                        ' method.
                        Return True
                    Else
                        Throw New System.ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New System.ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else
            Throw New System.ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function

    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As CFDI32.Comprobante32, ByVal Emisor As CFDI32.Emisor32, ByVal Receptor As CFDI32.Receptor32, ByVal Conceptos As CFDI32.Conceptos32, ByVal Ruta As String) As Boolean Implements iCFDI32.CrearXML
        Dim Complementos As CFDI32.Complementos32
        If SelloDigital.Length >= 1 Then
            If verificarComprobante(Comprobante) Then
                If verificarEmisor(Emisor) Then
                    If verificarReceptor(Receptor) Then
                        ' The empty Impuestos32 is passed only to satisfy the parameter. With
                        ' Habilitar_Impuestos False, CFDiaXML ignores it and writes an empty
                        ' cfdi:Impuestos element.
                        Dim Impuestos As New CFDI32.Impuestos32
                        Complementos = New CFDI32.Complementos32
                        If System.IO.File.Exists(Ruta) Then
                            System.IO.File.Delete(Ruta)
                        End If
                        globales.CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos), Ruta)
                        Return True
                    Else
                        Throw New System.ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New System.ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else
            Throw New System.ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function

    ''' <summary>
    ''' This is the only CrearXML overload that forwards both caller-supplied Complementos and
    ''' Impuestos. It does not run verificarComplementos, so an empty Complementos simply produces
    ''' no complement nodes.
    ''' </summary>
    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As CFDI32.Comprobante32, ByVal Emisor As CFDI32.Emisor32, ByVal Receptor As CFDI32.Receptor32, ByVal Conceptos As CFDI32.Conceptos32, ByVal Complementos As CFDI32.Complementos32, ByVal Impuestos As CFDI32.Impuestos32, ByVal Ruta As String) As Boolean Implements iCFDI32.CrearXML
        If SelloDigital.Length >= 1 Then
            If verificarComprobante(Comprobante) Then
                If verificarEmisor(Emisor) Then
                    If verificarReceptor(Receptor) Then
                        If System.IO.File.Exists(Ruta) Then
                            System.IO.File.Delete(Ruta)
                        End If
                        globales.CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos), Ruta)
                        Return True
                    Else
                        Throw New System.ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New System.ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else
            Throw New System.ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function

    Public Function CrearXML(ByVal SelloDigital As String, ByVal Comprobante As CFDI32.Comprobante32, ByVal Emisor As CFDI32.Emisor32, ByVal Receptor As CFDI32.Receptor32, ByVal Conceptos As CFDI32.Conceptos32, ByVal Complementos As CFDI32.Complementos32, ByVal Ruta As String) As Boolean Implements iCFDI32.CrearXML
        Dim Impuestos As CFDI32.Impuestos32
        If SelloDigital.Length >= 1 Then
            If verificarComprobante(Comprobante) Then
                If verificarEmisor(Emisor) Then
                    If verificarReceptor(Receptor) Then
                        ' Complements are written, but taxes are disabled, so this Impuestos
                        ' instance is never read.
                        Impuestos = New CFDI32.Impuestos32
                        If System.IO.File.Exists(Ruta) Then
                            System.IO.File.Delete(Ruta)
                        End If
                        globales.CrearArchivo(CFDiaXML(SelloDigital, Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos), Ruta)
                        Return True
                    Else
                        Throw New System.ArgumentException("Error 2603: El nodo Receptor contiene errores")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2602: El nodo Emisor contiene errores")
                End If
            Else
                Throw New System.ArgumentException("Error 2601: El nodo Comprobante contiene errores")
            End If
        Else
            Throw New System.ArgumentException("Error 2600: El sello digital debe contener como mínimo un caracter")
        End If
    End Function

#End Region

#Region "Crear Cadena"

    ''' <summary>
    ''' Comprueba las dependencias de los nodos y éstos si se les asignaron los atributos requeridos para la generación la cadena de origen de una factura 
    ''' </summary>
    ''' <param name="Comprobante">Establece los atributos del nodo Comprobante</param>
    ''' <param name="Emisor">Establece los atributos del nodo Emisor</param>
    ''' <param name="Receptor">Establece los atributos del nodo Receptor</param>
    ''' <param name="Conceptos">Establece los atributos del nodo Conceptos</param>
    ''' <param name="Impuestos">Establece los atributos del nodo Impuestos</param>
    Public Function CrearCadena(ByVal Comprobante As CFDI32.Comprobante32, ByVal Emisor As CFDI32.Emisor32, ByVal Receptor As CFDI32.Receptor32, ByVal Conceptos As CFDI32.Conceptos32, ByVal Impuestos As CFDI32.Impuestos32) As String Implements iCFDI32.CrearCadena
        Dim Complementos As CFDI32.Complementos32
        ' The string path uses verificarComprobanteCadena, which does not require noCertificado.
        If verificarComprobanteCadena(Comprobante) Then
            If verificarEmisor(Emisor) Then
                If verificarReceptor(Receptor) Then
                    ' Only the CrearCadena overloads require at least one concepto; CrearXML
                    ' builds a document even with an empty list.
                    If verificarConceptos(Conceptos) Then
                        Complementos = New CFDI32.Complementos32
                        ' Taxes are appended only for the kinds that have entries, because
                        ' CFDiaCadena also tests IsRead and IsReadAt.
                        Return CFDiaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos)
                    Else
                        Throw New System.ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else
                Throw New System.ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else
            Throw New System.ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    Public Function CrearCadena(ByVal Comprobante As CFDI32.Comprobante32, ByVal Emisor As CFDI32.Emisor32, ByVal Receptor As CFDI32.Receptor32, ByVal Conceptos As CFDI32.Conceptos32) As String Implements iCFDI32.CrearCadena
        If verificarComprobanteCadena(Comprobante) Then
            If verificarEmisor(Emisor) Then
                If verificarReceptor(Receptor) Then
                    If verificarConceptos(Conceptos) Then
                        Dim Impuestos As New CFDI32.Impuestos32
                        Dim Complementos As New CFDI32.Complementos32
                        ' With Habilitar_Impuestos False, no tax values appear in the string.
                        Return CFDiaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos)
                    Else
                        Throw New System.ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else
                Throw New System.ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else
            Throw New System.ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    Public Function CrearCadena(ByVal Comprobante As CFDI32.Comprobante32, ByVal Emisor As CFDI32.Emisor32, ByVal Receptor As CFDI32.Receptor32, ByVal Conceptos As CFDI32.Conceptos32, ByVal Complementos As CFDI32.Complementos32, ByVal Impuestos As CFDI32.Impuestos32) As String Implements iCFDI32.CrearCadena
        If verificarComprobanteCadena(Comprobante) Then
            If verificarEmisor(Emisor) Then
                If verificarReceptor(Receptor) Then
                    If verificarConceptos(Conceptos) Then
                        ' verificarComplementos throws when no complement was added, so these
                        ' overloads refuse an empty Complementos32 where the others substitute
                        ' one.
                        If verificarComplementos(Complementos) Then
                            Return CFDiaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, True, Impuestos)
                        Else
                            Throw New System.ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                        End If
                    Else
                        Throw New System.ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else
                Throw New System.ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else
            Throw New System.ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

    Public Function CrearCadena(ByVal Comprobante As CFDI32.Comprobante32, ByVal Emisor As CFDI32.Emisor32, ByVal Receptor As CFDI32.Receptor32, ByVal Conceptos As CFDI32.Conceptos32, ByVal Complementos As CFDI32.Complementos32) As String Implements iCFDI32.CrearCadena
        If verificarComprobanteCadena(Comprobante) Then
            If verificarEmisor(Emisor) Then
                If verificarReceptor(Receptor) Then
                    If verificarConceptos(Conceptos) Then
                        If verificarComplementos(Complementos) Then
                            Dim Impuestos As New CFDI32.Impuestos32
                            ' Complement values are appended, but with taxes disabled the string
                            ' has no tax section.
                            Return CFDiaCadena(Comprobante, Emisor, Receptor, Conceptos, Complementos, False, Impuestos)
                        Else
                            Throw New System.ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                        End If
                    Else
                        Throw New System.ArgumentException("Error 2604: El nodo Conceptos contiene errores")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2603: El nodo Receptor contiene errores")
                End If
            Else
                Throw New System.ArgumentException("Error 2602: El nodo Emisor contiene errores")
            End If
        Else
            Throw New System.ArgumentException("Error 2601: El nodo Comprobante contiene errores")
        End If
    End Function

#End Region

#Region "Comprobar Nodos"

    ''' <summary>
    ''' These checks catch a Comprobante32 whose Nuevo was never run or was abandoned by an
    ''' exception, because the fields then keep their initial "" and -1 values. Each failed check
    ''' throws its own numbered error instead of returning False.
    ''' </summary>
    Private Function verificarComprobante(ByVal c As Comprobante32) As Boolean
        If IsDate(c.fecha) Then
            If c.formaDePago.Length >= 1 Then
                ' Only a non-empty value is required here; Comprobante32.Nuevo already enforces
                ' the 20-character length.
                If c.noCertificado.Length >= 1 Then
                    ' vtipoDeComprobante starts at -1, so an object that never went through Nuevo
                    ' fails this range test.
                    If c.tipoDeComprobante >= 0 And c.tipoDeComprobante <= 2 Then
                        If c.metodoDePago.Length >= 1 Then
                            If c.LugarExpedicion.Length >= 1 Then
                                Return True
                            Else
                                Throw New System.ArgumentException("Error 2106: El campo LugarExpedicion del Comprobante debe contener como mínimo un caracter")
                            End If
                        Else
                            Throw New System.ArgumentException("Error 2105: El campo metodoDePago del Comprobante debe contener como mínimo un caracter")
                        End If
                    Else
                        Throw New System.ArgumentException("Error 2104: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2103: El campo noCertificado del Comprobante debe contener como veinte caracteres")
                End If
            Else
                Throw New System.ArgumentException("Error 2102: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
            End If
        Else
            Throw New System.ArgumentException("Error 2101: El campo fecha debe contener un dato de tipo date/time")
        End If
    End Function

    ''' <summary>
    ''' Same sequence as verificarComprobante without the noCertificado step.
    ''' </summary>
    Private Function verificarComprobanteCadena(ByVal c As CFDI32.Comprobante32) As Boolean
        If IsDate(c.fecha) Then
            If c.formaDePago.Length >= 1 Then
                If c.tipoDeComprobante >= 0 And c.tipoDeComprobante <= 2 Then
                    If c.metodoDePago.Length >= 1 Then
                        If c.LugarExpedicion.Length >= 1 Then
                            Return True
                        Else
                            Throw New System.ArgumentException("Error 2105: El campo LugarExpedicion del Comprobante debe contener como mínimo un caracter")
                        End If
                    Else
                        Throw New System.ArgumentException("Error 2104: El campo metodoDePago del Comprobante debe contener como mínimo un caracter")
                    End If
                Else
                    Throw New System.ArgumentException("Error 2103: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
                End If
            Else
                Throw New System.ArgumentException("Error 2102: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
            End If
        Else
            Throw New System.ArgumentException("Error 2101: El campo fecha debe contener un dato de tipo date/time")
        End If
    End Function

    ''' <summary>
    ''' A new Emisor32 has rfc "", which fails here. Only one that passed Emisor32.Nuevo's
    ''' 12-or-13-character filter gets through.
    ''' </summary>
    Private Function verificarEmisor(ByVal e As CFDI32.Emisor32) As Boolean
        If e.rfc.Length = 12 Or e.rfc.Length = 13 Then
            Return True
        Else
            Throw New System.ArgumentException("Error 2201: El campo rfc del Emisor debe contener como mínimo doce caracteres")
        End If
    End Function

    Private Function verificarReceptor(ByVal r As CFDI32.Receptor32) As Boolean
        If r.rfc.Length = 12 Or r.rfc.Length = 13 Then
            Return True
        Else
            Throw New System.ArgumentException("Error 2301: El campo rfc del Receptor debe contener como mínimo doce caracteres")
        End If
    End Function

    ''' <summary>
    ''' Count is the number of stored records, so an empty list throws.
    ''' </summary>
    Private Function verificarConceptos(ByVal c As CFDI32.Conceptos32) As Boolean
        If c.Count > 0 Then
            Return True
        Else
            Throw New System.ArgumentException("Error 2401: Deben existir registros en los Conceptos")
        End If
    End Function

    ''' <summary>
    ''' ValueAt becomes True after the first AgregarComplemento of any kind.
    ''' </summary>
    Private Function verificarComplementos(ByVal cm As CFDI32.Complementos32) As Boolean
        If cm.ValueAt Then
            Return True
        Else
            Throw New System.ArgumentException("Error 2501: Deben existir registros en los Complementos")
        End If
    End Function

#End Region

End Class
