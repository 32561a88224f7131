' Holds and validates the data of each part of a version 3.0 comprobante before the builders in
' CFDI30.vb turn it into XML or a cadena: the header, the issuer with an optional issuing address,
' the receiver, the line items with optional customs, property-account or school sub-nodes, the
' federal taxes, and the donatarias, divisas and local-tax complements. Objects are filled through
' Nuevo, the Agregar methods or EstablecerExpedidoEn, most of which check their arguments in a
' fixed order, throw ArgumentException with a numbered message on the first failure and keep
' accepted values in private fields exposed by read-only properties. Repeating data sits in arrays
' whose slot 0 is left unused, so readers loop from index 1, while concepts sit in a zero-based
' ArrayList. Unset optional values stay empty, Nothing or -1, which lets CFDiaXML and CFDiaCadena
' leave the matching attribute or field out.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams
Imports ICSharpCode.SharpZipLib.Zip.Compression
Imports ICSharpCode.SharpZipLib.Checksum
Imports ICSharpCode.SharpZipLib.Core
Partial Public Class CFDI30

#Region "NODOS/ENTIDADES"
    ''' <summary>
    ''' Header node of the comprobante. Nuevo must run before the object reaches CrearXML or
    ''' CrearCadena: until then formaDePago is empty and tipoDeComprobante is -1, and the verificar
    ''' functions in CFDI30.vb reject both with an exception instead of letting an empty header
    ''' through.
    ''' </summary>
    Public Class Comprobante30
        Implements iComprobante30

#Region "Constructor/destructor"
        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New()

        End Sub
#End Region

        ''' <summary>
        ''' Datos principales del comprobante
        ''' </summary>
        ''' <param name="fecha">Fecha y Hora de Emision del Comprobante</param>
        ''' <param name="formaDePago">Forma de pago</param>
        ''' <param name="tipoDeComprobante">Tipo de Comprobante</param>
        ''' <param name="noCertificado">No. de Certificado</param>
        ''' <param name="subTotal">Subtotal de Conceptos</param>
        ''' <param name="total">Total</param>
        ''' <param name="Moneda">Moneda</param>
        ''' <param name="folio">Folio del comprobante</param>
        ''' <param name="serie">Serie de emision del comprobante</param>
        ''' <param name="certificado">Certificado</param>
        ''' <param name="condicionesDePago">Condiciones de pago</param>
        ''' <param name="descuento">Descuento</param>
        ''' <param name="motivodescuento">Motivo de Descuento</param>
        ''' <param name="metodoDePago">Método de pago</param>
        ''' <param name="TipoCambio">Tipo de cambio</param>
        Public Sub Nuevo(ByVal fecha As Date, ByVal formaDePago As String, ByVal tipoDeComprobante As opTipoDeComprobante, ByVal noCertificado As String, ByVal subTotal As Double, ByVal total As Double, Optional ByVal Moneda As String = "", Optional ByVal folio As String = "", Optional ByVal serie As String = "", Optional ByVal certificado As String = "", Optional ByVal condicionesDePago As String = "", Optional ByVal descuento As Double = -1, Optional ByVal motivodescuento As String = "", Optional ByVal metodoDePago As String = "", Optional ByVal TipoCambio As String = "") Implements iComprobante30.Nuevo
            ' Fields are validated and stored one by one in this order: folio, serie, fecha,
            ' formaDePago, noCertificado, certificado, condicionesDePago, subTotal, descuento,
            ' motivoDescuento, TipoCambio, Moneda, total, metodoDePago, tipoDeComprobante. A throw
            ' stops the sequence, so fields before the failing one already hold the new values and
            ' fields after it keep their previous ones. Required are a non-empty formaDePago, a
            ' 20-character noCertificado and a tipoDeComprobante from 0 to 2; every optional
            ' string defaults to empty and descuento to -1.
            vfolio = FiltroCadena(folio, 2)
            ' folio above goes through FiltroCadena with mode 2 and serie with mode 1; the same
            ' split recurs below, where noCertificado uses mode 2 and the free-text fields use
            ' mode 1, so the mode travels with the field when one is moved or copied.
            vserie = FiltroCadena(serie, 1)
            ' fecha is already typed as Date when it arrives, so this test runs on a Date value;
            ' the stored value is later formatted as yyyy-MM-ddTHH:mm:ss by CFDiaXML and becomes
            ' the second value of the cadena in CFDiaCadena.
            If IsDate(fecha) Then vfecha = fecha Else Throw New ArgumentException("Error 2103: El campo fecha debe contener un dato de tipo date/time")
            ' The filtered text, not the raw argument, is both length-tested and stored, so an
            ' argument that FiltroCadena turns into an empty string is rejected with 2107 just
            ' like an empty argument.
            If FiltroCadena(formaDePago, 1).Length >= 1 Then vformaDePago = FiltroCadena(formaDePago, 1) Else Throw New ArgumentException("Error 2107: El campo formaDePago del Comprobante debe contener como " & _
            "mínimo un caracter")
            ' The length must be exactly 20 after FiltroCadena mode 2: 19 or 21 characters both
            ' throw 2108. verificarComprobante later only asks for at least one character, so this
            ' is the place where the twenty-character rule is enforced.
            If FiltroCadena(noCertificado, 2).Length = 20 Then vnoCertificado = FiltroCadena(noCertificado, 2) Else Throw New ArgumentException("Error 2108: El campo noCertificado del Comprobante debe contener como veinte caracteres")
            ' certificado and condicionesDePago accept any filtered text including empty; an empty
            ' value makes CFDiaXML skip the attribute, condicionesDePago is also skipped in the
            ' cadena when empty, and certificado never appears in the cadena.
            vcertificado = FiltroCadena(certificado, 1)
            vcondicionesDePago = FiltroCadena(condicionesDePago, 1)
            ' FormatNumber(subTotal, 6) formats the value to six decimal places and the text is
            ' converted back into the Double field, which rounds it: 10.1234567 is stored as
            ' 10.123457.
            If IsNumeric(subTotal) Then vsubTotal = FormatNumber(subTotal, 6) Else Throw New ArgumentException("Error 2111: El campo subTotal del Comprobante debe contener caracteres de tipo numéricos")
            ' descuento is rounded the same way but has no range check. The default -1 passes
            ' through unchanged and is the marker both builders use to omit descuento; any value
            ' of 0 or more, including 0 itself, is written.
            vdescuento = FormatNumber(descuento, 6)
            ' motivoDescuento is optional text that CFDiaXML writes only when non-empty;
            ' CFDiaCadena never reads it.
            vmotivoDescuento = FiltroCadena(motivodescuento, 1)
            ' TipoCambio is kept as filtered text rather than as a number, so it is written
            ' exactly as FiltroCadena returns it, without the six-decimal rounding applied to the
            ' amounts.
            vTipoCambio = FiltroCadena(TipoCambio, 1)
            ' Moneda is optional text; when non-empty it appears both as an attribute and in the
            ' cadena, right after TipoCambio.
            vMoneda = FiltroCadena(Moneda, 1)
            ' total is rounded to six decimals like subTotal. Nothing here compares it with
            ' subTotal, descuento or any tax amount, so the amounts are only as consistent as the
            ' caller makes them.
            If IsNumeric(total) Then vtotal = FormatNumber(total, 6) Else Throw New ArgumentException("Error 2116: El campo total del Comprobante debe contener caracteres de tipo numéricos")
            ' metodoDePago goes only into the XML, as an optional attribute; CFDiaCadena does not
            ' read it.
            vmetodoDePago = FiltroCadena(metodoDePago, 1)
            ' The parameter is an enum, but any integer can be cast to it, so the range is tested
            ' explicitly: 0, 1 and 2 pass, while 3 or -1 throw 2118 and leave the previous
            ' tipoDeComprobante in place.
            If tipoDeComprobante > 2 Or tipoDeComprobante < 0 Then
                Throw New ArgumentException("Error 2118: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
            Else
                ' Stored in the Integer field and converted back to opTipoDeComprobante by the
                ' property, so ToString in the builders yields the member name: 1 becomes "egreso"
                ' in both the XML and the cadena.
                vtipoDeComprobante = tipoDeComprobante
            End If
        End Sub
#Region "Funcion de Acceso"
        ''' <summary>
        ''' 3.3.1.1. Folio (MX010).- Folio que se indique en el campo del comprobante "Folio de sustitución"
        ''' </summary>
        Public ReadOnly Property folio() As String
            Get
                ' Empty until Nuevo sets it. CFDiaXML writes folio only when it is non-empty, and
                ' CFDiaCadena does not use it.
                Return vfolio
            End Get
        End Property

        ''' <summary>
        '''    3.3.1.2. Serie (MX009).- Es el código de control interno para identificar al comprobante.
        ''' </summary>
        Public ReadOnly Property serie() As String
            Get
                ' Empty until Nuevo sets it; written as the serie attribute just before folio when
                ' non-empty, and not part of the cadena.
                Return vserie
            End Get
        End Property

        ''' <summary>
        ''' 3.3.1.3. Fecha (MX02).- Fecha de Emisión del Comprobante
        ''' </summary>
        Public ReadOnly Property fecha() As Date
            Get
                ' Holds the default Date value until Nuevo runs; CFDiaXML and CFDiaCadena format
                ' it with the same pattern, so the same timestamp text appears in both outputs.
                Return vfecha
            End Get
        End Property

        ''' <summary>
        ''' 3.3.1.5. FormaDePago (MX14).- 
        ''' </summary>
        Public ReadOnly Property formaDePago() As String
            Get
                ' Required by both verificar functions in CFDI30.vb and always written; in the
                ' cadena it is the fourth value, after the version, fecha and tipoDeComprobante.
                Return vformaDePago
            End Get
        End Property

        ''' <summary>
        ''' 3.3.1.6. NoCertificado (MX03).-
        ''' </summary>
        Public ReadOnly Property noCertificado() As String
            Get
                ' Twenty characters after a successful Nuevo. verificarComprobante checks that it
                ' is non-empty, verificarComprobanteCadena does not, and the cadena does not
                ' contain it.
                Return vnoCertificado
            End Get
        End Property

        ''' <summary>
        ''' Optional certificate text; written as an attribute only when non-empty and never part of
        ''' the cadena.
        ''' </summary>
        Public ReadOnly Property certificado() As String
            Get
                Return vcertificado
            End Get
        End Property

        ''' <summary>
        ''' 3.3.1.11. CondicionesDePago (MX28).-   Nota: 'Campo libre'
        ''' </summary>
        Public ReadOnly Property condicionesDePago() As String
            Get
                ' Free text; included in both outputs when non-empty, placed between formaDePago
                ' and subTotal in the cadena.
                Return vcondicionesDePago
            End Get
        End Property

        ''' <summary>
        ''' 3.3.1.12. SubTotal (MX16).- 
        ''' </summary>
        Public ReadOnly Property subTotal() As Double
            Get
                ' Six-decimal value from Nuevo, or -1 if Nuevo never ran. The builders write it
                ' with CStr, which drops trailing zeros, so a stored 100.5 appears as 100.5 under
                ' a culture with a period decimal separator, not as 100.500000.
                Return vsubTotal
            End Get
        End Property

        ''' <summary>
        ''' 3.3.1.13. Descuento (MX17).-
        ''' </summary>
        Public ReadOnly Property descuento() As Double
            Get
                ' -1 means no discount was given; the builders test descuento >= 0 before writing
                ' it.
                Return vdescuento
            End Get
        End Property

        ''' <summary>
        ''' 3.3.1.14. MotivoDescuento (MX17a).-
        ''' </summary>
        Public ReadOnly Property motivoDescuento() As String
            Get
                ' Written as an attribute when non-empty but not included in the cadena.
                Return vmotivoDescuento
            End Get
        End Property

        ''' <summary>
        ''' Filtered text from Nuevo; empty means both the attribute and the cadena field are left
        ''' out. In the cadena it comes after descuento and before Moneda.
        ''' </summary>
        Public ReadOnly Property TipoCambio() As String
            Get
                Return vTipoCambio
            End Get
        End Property

        ''' <summary>
        ''' Filtered text from Nuevo; in the cadena it follows TipoCambio and precedes total, and is
        ''' skipped when empty.
        ''' </summary>
        Public ReadOnly Property Moneda() As String
            Get
                Return vMoneda
            End Get
        End Property

        ''' <summary>
        ''' Six-decimal value; always written, and the last header value of the cadena before the
        ''' emisor rfc.
        ''' </summary>
        Public ReadOnly Property total() As Double
            Get
                Return vtotal
            End Get
        End Property

        ''' <summary>
        ''' Optional; written only as an XML attribute when non-empty.
        ''' </summary>
        Public ReadOnly Property metodoDePago() As String
            Get
                Return vmetodoDePago
            End Get
        End Property

        ''' <summary>
        ''' 3.3.1.4. Tipo de Comprobante (MX13).- Se declaran los posibles tipos de comprobante a ingresar dentro del nodo 'tipoDeComprobante' del nodo Comprobante30
        ''' </summary>
        Public ReadOnly Property tipoDeComprobante() As opTipoDeComprobante
            Get
                ' Returns -1 cast to the enum if Nuevo never ran; the verificar functions test the
                ' 0 to 2 range and throw 2104 for it.
                Return vtipoDeComprobante
            End Get
        End Property
        ''' <summary>
        ''' The numeric values are what Nuevo range-checks and the member names are what the
        ''' builders write, so renaming a member changes the output text while renumbering changes
        ''' which integers pass the check.
        ''' </summary>
        Public Enum opTipoDeComprobante
            ingreso = 0
            egreso = 1
            traslado = 2
        End Enum
#End Region
#Region "Factura"
        ''' <summary>
        ''' Backing fields for the properties above. Strings start empty and the three amounts start
        ''' at -1, so the builders' Length &gt;= 1 and &gt;= 0 tests can tell an unset optional
        ''' value from a set one.
        ''' </summary>
        Private vfolio As String = ""
        Private vserie As String = ""
        Private vfecha As Date
        Private vformaDePago As String = ""
        Private vnoCertificado As String = ""
        Private vcertificado As String = ""
        Private vcondicionesDePago As String = ""
        Private vsubTotal As Double = -1
        Private vdescuento As Double = -1
        Private vmotivoDescuento As String = ""
        Private vTipoCambio As String = ""
        Private vMoneda As String = ""
        Private vtotal As Double = -1
        Private vmetodoDePago As String = ""
        ''' <summary>
        ''' Kept as Integer with -1 meaning not set; the property converts it to opTipoDeComprobante
        ''' on every read.
        ''' </summary>
        Private vtipoDeComprobante As Integer = -1
#End Region
    End Class

    ''' <summary>
    ''' Issuer node: fiscal address plus an optional ExpedidoEn address. Nuevo fills and validates
    ''' the fiscal fields; EstablecerExpedidoEn attaches a separate ExpedidoEn30 and raises the flag
    ''' that Value reports, and the builders call Read for that address only when Value is True.
    ''' </summary>
    Public Class Emisor30
        Implements iEmisor30

#Region "Nodo Expedido En"
        ''' <summary>
        ''' COM interface of IUnknown type that exposes only Nuevo; the read-only properties are
        ''' members of the class, not of this interface.
        ''' </summary>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Public Interface iExpedidoEn30
            ''' <summary>
            ''' Establece el contenido de ExpedidoEn
            ''' </summary>
            ''' <param name="pais">Pais</param>
            ''' <param name="calle">Calle</param>
            ''' <param name="noExterior">Número externo</param>
            ''' <param name="noInterior">Número interno</param>
            ''' <param name="colonia">Colonia</param>
            ''' <param name="localidad">Localidad</param>
            ''' <param name="referencia">Referencia/Observaciones</param>
            ''' <param name="municipio">Municipio</param>
            ''' <param name="estado">Estado</param>
            ''' <param name="codigoPostal">Código postal</param>
            ''' <remarks>Pais es obligatorio</remarks>
            Sub Nuevo(ByVal pais As String, Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "")
        End Interface

        ''' <summary>
        ''' Issuing address attached to an Emisor30. Only pais is required; verificarEmisor does not
        ''' look at this object, so the pais tests in Nuevo and in EstablecerExpedidoEn are its only
        ''' guards.
        ''' </summary>
        Public Class ExpedidoEn30
            Implements iExpedidoEn30

#Region "Function de acceso"
            ''' <summary>
            ''' 3.2.5.1. Calle (MX08a).        Field: String
            ''' </summary>
            ''' <remarks>Domicilio donde expide</remarks>
            Public ReadOnly Property calle() As String
                Get
                    ' Empty until Nuevo; like every ExpedidoEn value except pais, the builders
                    ' write it only when non-empty, first in the ExpedidoEn element and first in
                    ' the cadena's issuing-address block.
                    Return vcalle
                End Get
            End Property

            ''' <summary>
            ''' 3.2.5.2. NoExterior (MX08b).    Field: String
            ''' </summary>
            ''' <remarks>Domicilio donde expide</remarks>
            Public ReadOnly Property noExterior() As String
                Get
                    ' Optional; follows calle in both outputs and is skipped when empty.
                    Return vnoExterior
                End Get
            End Property

            ''' <summary>
            ''' 3.2.5.3. NoInterior (MX08c).    Field: String
            ''' </summary>
            ''' <remarks>Domicilio donde expide</remarks>
            Public ReadOnly Property noInterior() As String
                Get
                    ' Optional; follows noExterior in both outputs and is skipped when empty.
                    Return vnoInterior
                End Get
            End Property

            ''' <summary>
            ''' 3.2.5.4 Colonia (MX08d).        Field: String
            ''' </summary>
            ''' <remarks>Domicilio donde expide</remarks>
            Public ReadOnly Property colonia() As String
                Get
                    ' Optional; written after noInterior when non-empty.
                    Return vcolonia
                End Get
            End Property

            ''' <summary>
            ''' 3.2.5.5. Localidad (MX08e).     Field: String
            ''' </summary>
            Public ReadOnly Property localidad() As String
                Get
                    ' Optional; written after colonia when non-empty.
                    Return vlocalidad
                End Get
            End Property

            ''' <summary>
            ''' 3.2.5.6. Referencia (MX08f).    Field: String
            ''' </summary>
            ''' <remarks>Punto de referencia del domicilio donde expide</remarks>
            Public ReadOnly Property referencia() As String
                Get
                    ' Optional free text; written after localidad when non-empty.
                    Return vreferencia
                End Get
            End Property

            ''' <summary>
            ''' 3.2.5.7. Municipio (MX08g).     Field: String
            ''' </summary>
            ''' <remarks>Municipio donde expide</remarks>
            Public ReadOnly Property municipio() As String
                Get
                    ' Optional here, while the emisor's fiscal municipio is required by
                    ' Emisor30.Nuevo and verificarEmisor.
                    Return vmunicipio
                End Get
            End Property

            ''' <summary>
            ''' 3.2.5.8. Estado (MX08h).        Field: String
            ''' </summary>
            ''' <remarks>Estado donde expide</remarks>
            Public ReadOnly Property estado() As String
                Get
                    ' Optional here, while the fiscal estado is required; skipped in both outputs
                    ' when empty.
                    Return vestado
                End Get
            End Property

            ''' <summary>
            ''' 3.2.5.9. Pais (MX08i).          Field: String
            ''' </summary>
            ''' <remarks>Pais donde expide</remarks>
            Public ReadOnly Property pais() As String
                Get
                    ' The only ExpedidoEn value the builders write unconditionally;
                    ' EstablecerExpedidoEn refuses the object while this is still empty.
                    Return vpais
                End Get
            End Property

            ''' <summary>
            ''' 3.2.5.10. CodigoPostal (MX08j). Field: String
            ''' </summary>
            ''' <remarks>Codigo postal del domicilio donde expide</remarks>
            Public ReadOnly Property codigoPostal() As String
                Get
                    ' No length rule applies here, unlike the emisor's five-character fiscal
                    ' codigoPostal: any filtered value, including empty, is accepted, and an empty
                    ' one is left out.
                    Return vcodigoPostal
                End Get
            End Property

#End Region

#Region "Factura"

            ''' <summary>
            ''' Backing fields; all start empty, so an ExpedidoEn30 on which Nuevo never ran has an
            ''' empty pais and is refused by EstablecerExpedidoEn.
            ''' </summary>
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
            ''' Assigns the optional fields first and validates pais near the end, so when pais is
            ''' rejected the fields calle through estado already hold the new values and
            ''' codigoPostal keeps its old one.
            ''' </summary>
            Public Sub Nuevo(ByVal pais As String, Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "") Implements iExpedidoEn30.Nuevo
                vcalle = FiltroCadena(calle, 1)
                vnoExterior = FiltroCadena(noExterior, 1)
                vnoInterior = FiltroCadena(noInterior, 1)
                vcolonia = FiltroCadena(colonia, 1)
                vlocalidad = FiltroCadena(localidad, 1)
                vreferencia = FiltroCadena(referencia, 1)
                vmunicipio = FiltroCadena(municipio, 1)
                vestado = FiltroCadena(estado, 1)
                ' pais must keep at least one character after FiltroCadena mode 1, otherwise 2221
                ' is thrown.
                If FiltroCadena(pais, 1).Length >= 1 Then vpais = FiltroCadena(pais, 1) Else Throw New ArgumentException("Error 2221: El campo pais de ExpedidoEn debe contener como mínimo un caracter")
                ' Filtered with mode 2, the same mode as the emisor's fiscal codigoPostal, but
                ' without the five-character requirement.
                vcodigoPostal = FiltroCadena(codigoPostal, 2)
            End Sub
#End Region

        End Class
#End Region

#Region "Funcion de Acceso"
        ''' <summary>
        ''' (MX05).-  3.2.1. RFC601.-
        ''' </summary>
        Public ReadOnly Property rfc() As String
            Get
                ' Uppercased, then filtered with mode 0, and only 12 or 13 characters are accepted
                ' by Nuevo; verificarEmisor repeats the same length test before any output is
                ' built.
                Return vrfc
            End Get
        End Property

        ''' <summary>
        ''' 3.2.2. Nombre (MX06).- 
        ''' </summary>
        Public ReadOnly Property nombre() As String
            Get
                ' Required: Nuevo and verificarEmisor both demand at least one character.
                Return vnombre
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3. Domicilio Fiscal
        ''' 3.2.3.1. Calle (MX07a).- 
        ''' </summary>
        Public ReadOnly Property calle() As String
            Get
                ' Required; always written as the first value of DomicilioFiscal and as the first
                ' address value after nombre in the cadena.
                Return vcalle
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3.2. NoExterior (MX07b).- 
        ''' </summary>
        Public ReadOnly Property noExterior() As String
            Get
                ' Optional; skipped in both outputs when empty.
                Return vnoExterior
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3.3. NoInterior (MX07c).- 
        ''' </summary>
        Public ReadOnly Property noInterior() As String
            Get
                ' Optional, like noExterior, colonia, localidad and referencia; none of these five
                ' has a length rule.
                Return vnoInterior
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3.4. Colonia (MX07d).- 
        ''' </summary>
        Public ReadOnly Property colonia() As String
            Get
                ' Optional; written after noInterior when non-empty.
                Return vcolonia
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3.5. Localidad (MX07e).- 
        ''' </summary>
        Public ReadOnly Property localidad() As String
            Get
                ' Optional; written after colonia when non-empty.
                Return vlocalidad
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3.6. Referencia (MX07f).- 
        ''' </summary>
        Public ReadOnly Property referencia() As String
            Get
                ' Optional free text; written after localidad when non-empty.
                Return vreferencia
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3.7. Municipio (MX07g).- 
        ''' </summary>
        Public ReadOnly Property municipio() As String
            Get
                ' Required, together with estado, pais and codigoPostal; these four are written
                ' unconditionally after the optional address parts.
                Return vmunicipio
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3.8. Estado (MX07h).- 
        ''' </summary>
        Public ReadOnly Property estado() As String
            Get
                ' Required; verificarEmisor throws 2203 if it is empty.
                Return vestado
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3.9. Pais (MX07i).- 
        ''' </summary>
        Public ReadOnly Property pais() As String
            Get
                ' Required; written unconditionally in DomicilioFiscal and in the cadena.
                Return vpais
            End Get
        End Property

        ''' <summary>
        ''' 3.2.3.10. CodigoPostal (MX07j).- 
        ''' </summary>
        Public ReadOnly Property codigoPostal() As String
            Get
                ' Exactly five characters after FiltroCadena mode 2; verificarEmisor checks the
                ' same length again.
                Return vcodigoPostal
            End Get
        End Property

        ''' <summary>
        ''' Accepts the address only when its pais is non-empty, which only Nuevo on that object can
        ''' make it, so a fresh ExpedidoEn30 throws 2211. On failure the flag is cleared before
        ''' throwing, so an address attached earlier is no longer emitted even though vExpedidoEn
        ''' still references it. A Nothing argument fails on Datos.pais before the flag changes.
        ''' </summary>
        Public Sub EstablecerExpedidoEn(ByVal Datos As Emisor30.ExpedidoEn30) Implements iEmisor30.EstablecerExpedidoEn
            If Datos.pais.Length >= 1 Then ex = True : vExpedidoEn = Datos Else ex = False : Throw New ArgumentException("Error 2211: El campo pais del Receptor debe contener como mínimo un caracter")
        End Sub

        ''' <summary>
        ''' True only after a successful EstablecerExpedidoEn; both builders check it before calling
        ''' Read.
        ''' </summary>
        Public Function Value() As Boolean Implements iEmisor30.Value
            Return ex
        End Function

        ''' <summary>
        ''' Returns the attached object itself, not a copy, so calling Nuevo on it after attaching
        ''' changes what the builders write. Returns Nothing if no address was ever attached.
        ''' </summary>
        Public Function Read() As Emisor30.ExpedidoEn30 Implements iEmisor30.Read
            Return vExpedidoEn
        End Function

#End Region
#Region "Factura"
        ''' <summary>
        ''' Backing fields for the fiscal data, all empty until Nuevo succeeds; an Emisor30 never
        ''' filled fails verificarEmisor on its empty rfc.
        ''' </summary>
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
        ''' <summary>
        ''' Flag paired with vExpedidoEn; the builders trust this flag and never test vExpedidoEn
        ''' for Nothing.
        ''' </summary>
        Private ex As Boolean = False
        ''' <summary>
        ''' Holds the reference passed to EstablecerExpedidoEn; it stays set even after a later
        ''' failed attachment clears ex.
        ''' </summary>
        Private vExpedidoEn As ExpedidoEn30

        ''' <summary>
        ''' Nuevo Nodo Emisor
        ''' </summary>
        ''' <param name="rfc">Registro Federal de Contribuyentes</param>
        ''' <param name="nombre">Nombre del emisor</param>
        ''' <param name="calle">Calle</param>
        ''' <param name="noExterior">Número externo</param>
        ''' <param name="noInterior">Número interno</param>
        ''' <param name="colonia">Colonia</param>
        ''' <param name="localidad">Localidad</param>
        ''' <param name="referencia">Referencia / Observaciones</param>
        ''' <param name="municipio">Municipio</param>
        ''' <param name="estado">Estado</param>
        ''' <param name="pais">Pais</param>
        ''' <param name="codigoPostal">Codigo Postal</param>
        Public Sub Nuevo(ByVal rfc As String, ByVal nombre As String, ByVal calle As String, ByVal municipio As String, ByVal estado As String, ByVal pais As String, ByVal codigoPostal As String, Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "") Implements iEmisor30.Nuevo
            ' Uppercasing happens before filtering, so lowercase input is accepted and stored in
            ' capitals. Only a filtered length of 12 or 13 passes: 11 or 14 characters both throw
            ' 2201. As in the other Nuevo methods, each check stores its field on success, so a
            ' later failure leaves earlier fields updated.
            If FiltroCadena(rfc.ToUpper, 0).Length = 12 Or FiltroCadena(rfc.ToUpper, 0).Length = 13 Then vrfc = FiltroCadena(rfc.ToUpper, 0) Else Throw New ArgumentException("Error 2201: El campo rfc del Emisor debe contener como mínimo doce caracteres")
            ' nombre and calle must each keep at least one character after FiltroCadena mode 1;
            ' they fail with 2202 and 2203 respectively.
            If FiltroCadena(nombre, 1).Length >= 1 Then vnombre = FiltroCadena(nombre, 1) Else Throw New ArgumentException("Error 2202: El campo nombre del Emisor debe contener como mínimo un caracter")
            If FiltroCadena(calle, 1).Length >= 1 Then vcalle = FiltroCadena(calle, 1) Else Throw New ArgumentException("Error 2203: El campo calle del Emisor debe contener como mínimo un caracter")
            ' The five optional address parts are stored without checks; empty ones are later
            ' skipped by both builders.
            vnoExterior = FiltroCadena(noExterior, 1)
            vnoInterior = FiltroCadena(noInterior, 1)
            vcolonia = FiltroCadena(colonia, 1)
            vlocalidad = FiltroCadena(localidad, 1)
            vreferencia = FiltroCadena(referencia, 1)
            ' municipio, estado and pais are required, checked in that order, with errors 2209,
            ' 2210 and 2211.
            If FiltroCadena(municipio, 1).Length >= 1 Then vmunicipio = FiltroCadena(municipio, 1) Else Throw New ArgumentException("Error 2209: El campo municipio del Emisor debe contener como mínimo un caracter")
            If FiltroCadena(estado, 1).Length >= 1 Then vestado = FiltroCadena(estado, 1) Else Throw New ArgumentException("Error 2210: El campo estado del Emisor debe contener como mínimo un caracter")
            If FiltroCadena(pais, 1).Length >= 1 Then vpais = FiltroCadena(pais, 1) Else Throw New ArgumentException("Error 2211: El campo pais del Emisor debe contener como mínimo un caracter")
            ' Exactly five characters after FiltroCadena mode 2, so four or six both throw 2212.
            ' Because it is the last check, an earlier missing field is always reported first.
            If FiltroCadena(codigoPostal, 2).Length = 5 Then vcodigoPostal = FiltroCadena(codigoPostal, 2) Else Throw New ArgumentException("Error 2212: El campo codigoPostal del Emisor debe contener cinco caracteres numéricos")
        End Sub
#End Region
    End Class

    ''' <summary>
    ''' Receiver node. Only rfc and pais are required; every other address part may be empty and is
    ''' then left out. CFDiaXML still writes a Domicilio element for the receiver, holding at least
    ''' pais.
    ''' </summary>
    Public Class Receptor30
        Implements iReceptor30

#Region "Funcion de Acceso"
        ''' <summary>
        ''' (MX10).- 3.4.1. RFC601.- 
        ''' </summary>
        Public ReadOnly Property rfc() As String
            Get
                ' Uppercased, filtered with mode 0 and 12 or 13 characters long after a successful
                ' Nuevo; verificarReceptor repeats the length test.
                Return vrfc
            End Get
        End Property

        ''' <summary>
        ''' 3.4.2. Nombre (MX11).- 
        ''' </summary>
        Public ReadOnly Property nombre() As String
            Get
                ' Optional here, unlike the emisor's nombre; empty means no nombre attribute and
                ' no cadena field.
                Return vnombre
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3. Domicilio
        ''' 3.4.3.1. Calle (MX12a).- 
        ''' </summary>
        Public ReadOnly Property calle() As String
            Get
                ' Optional for the receiver; when empty the Domicilio element simply lacks a calle
                ' attribute.
                Return vcalle
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3.2. NoExterior (MX12b).- 
        ''' </summary>
        Public ReadOnly Property noExterior() As String
            Get
                Return vnoExterior
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3.3. NoInterior (MX12c).- 
        ''' </summary>
        Public ReadOnly Property noInterior() As String
            Get
                Return vnoInterior
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3.4. Colonia (MX12d).- 
        ''' </summary>
        Public ReadOnly Property colonia() As String
            Get
                Return vcolonia
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3.5. Localidad (MX12e).- 
        ''' </summary>
        Public ReadOnly Property localidad() As String
            Get
                Return vlocalidad
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3.6. Referencia (MX12f).- 
        ''' </summary>
        Public ReadOnly Property referencia() As String
            Get
                Return vreferencia
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3.7. Municipio (MX12g).- 
        ''' </summary>
        Public ReadOnly Property municipio() As String
            Get
                ' Optional for the receiver, unlike the emisor's municipio.
                Return vmunicipio
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3.8. Estado (MX12h).- 
        ''' </summary>
        Public ReadOnly Property estado() As String
            Get
                Return vestado
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3.9. Pais (MX12i).- 
        ''' </summary>
        Public ReadOnly Property pais() As String
            Get
                ' Required; the one address value always written for the receiver.
                Return vpais
            End Get
        End Property

        ''' <summary>
        ''' 3.4.3.10. CodigoPostal (MX12j).- 
        ''' </summary>
        Public ReadOnly Property codigoPostal() As String
            Get
                ' Optional and without a length rule; filtered with mode 2 and skipped when empty.
                Return vcodigoPostal
            End Get
        End Property

#End Region
#Region "Factura"
        ''' <summary>
        ''' Backing fields, all empty until Nuevo; an unfilled Receptor30 fails verificarReceptor on
        ''' its empty rfc.
        ''' </summary>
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

        ''' <summary>
        ''' Nuevo Receptor
        ''' </summary>
        ''' <param name="rfc">Registro Federal de Contribuyentes</param>
        ''' <param name="nombre">Nombre del receptor</param>
        ''' <param name="calle">Calle</param>
        ''' <param name="noExterior">Número externo</param>
        ''' <param name="noInterior">Número interno</param>
        ''' <param name="colonia">Colonia</param>
        ''' <param name="localidad">Localidad</param>
        ''' <param name="referencia">Referencia/Observaciones</param>
        ''' <param name="municipio">Municipio</param>
        ''' <param name="estado">Estado</param>
        ''' <param name="pais">Pais</param>
        ''' <param name="codigoPostal">Código Postal</param>
        Public Sub Nuevo(ByVal rfc As String, ByVal pais As String, Optional ByVal nombre As String = "", Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "") Implements iReceptor30.Nuevo
            ' Same rfc rule as the emisor: uppercase, filter with mode 0 and accept only 12 or 13
            ' characters, otherwise throw 2301 before any other field is touched.
            If FiltroCadena(rfc.ToUpper, 0).Length = 12 Or FiltroCadena(rfc.ToUpper, 0).Length = 13 Then vrfc = FiltroCadena(rfc.ToUpper, 0) Else Throw New ArgumentException("Error 2301: El campo rfc del Receptor debe contener como mínimo doce caracteres")
            ' Every optional field is stored as filtered, without checks.
            vnombre = FiltroCadena(nombre, 1)
            vcalle = FiltroCadena(calle, 1)
            vnoExterior = FiltroCadena(noExterior, 1)
            vnoInterior = FiltroCadena(noInterior, 1)
            vcolonia = FiltroCadena(colonia, 1)
            vlocalidad = FiltroCadena(localidad, 1)
            vreferencia = FiltroCadena(referencia, 1)
            vmunicipio = FiltroCadena(municipio, 1)
            vestado = FiltroCadena(estado, 1)
            ' pais is the only other requirement; it is checked after the optional fields have
            ' already been assigned, so a failure leaves those updated and codigoPostal unchanged.
            If FiltroCadena(pais, 1).Length >= 1 Then vpais = FiltroCadena(pais, 1) Else Throw New ArgumentException("Error 2311: El campo pais del Receptor debe contener como mínimo un caracter")
            ' Mode 2 like the emisor's, but any length including empty is accepted.
            vcodigoPostal = FiltroCadena(codigoPostal, 2)
        End Sub
#End Region
    End Class

    ''' <summary>
    ''' Line-item collection. Every AgregarConcepto overload applies the same two checks, cantidad
    ''' greater than zero and then a non-empty filtered descripcion, rounds cantidad, valorUnitario
    ''' and importe to six decimals, and appends one resConcepto to index. The overloads differ only
    ''' in whether they take unidad and noIdentificacion, which become empty strings and thus
    ''' unwritten values when absent, and in which sub-node they attach; at most one of ia, cp and
    ''' iedu is True per concept. importe is taken as given and not recomputed from cantidad and
    ''' valorUnitario.
    ''' </summary>
    Public Class Conceptos30
        Implements iConceptos30

#Region "Funciones de Acceso"
        ''' <summary>
        ''' Sobrecarga - Nodo_InstitucionEducativa
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa30) Implements iConceptos30.AgregarConcepto
            ' Full form with unidad, noIdentificacion and an InstitucionEducativa30 node. cantidad
            ' is tested before descripcion, so cantidad 0 with an empty descripcion reports 2401,
            ' not 2402; valorUnitario and importe have no range check.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    ' FormatNumber rounds to six decimals and the text converts back to Double, so
                    ' 2.0000004 is stored as 2 and later written by CStr as "2".
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = FiltroCadena(unidad, 1)
                    resultado.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    ' All three sub-node slots are set explicitly; the builders look only at the
                    ' flags, so the iedu flag set True below is what makes them read
                    ' InstitucionEducativa.
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    ' The node is kept by reference. The builders write it only if its
                    ' nombreAlumno is non-empty, which the first step of its Nuevo sets, but
                    ' CFDiaXML declares the iedu namespace for any concept whose iedu flag is
                    ' True.
                    resultado.InstitucionEducativa = Nodo_InstitucionEducativa
                    resultado.iedu = True
                    ' index is zero-based and keeps insertion order, which is the order the
                    ' concepts are written in both outputs.
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - Nodo_InstitucionEducativa
        ''' </summary>
        Public Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa30) Implements iConceptos30.AgregarConcepto
            ' Variant whose first argument is a String: the leading noIdentificacion is what
            ' separates it from the cantidad-first overloads. unidad is stored as empty, so no
            ' unidad attribute or cadena field is produced.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = ""
                    resultado.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    resultado.InstitucionEducativa = Nodo_InstitucionEducativa
                    resultado.iedu = True
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - Nodo_InstitucionEducativa
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa30) Implements iConceptos30.AgregarConcepto
            ' cantidad then unidad, without noIdentificacion, which is stored as empty. Against
            ' the noIdentificacion-first variant with the same node, only the order of the first
            ' two argument types differs: Double then String here, String then Double there.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = FiltroCadena(unidad, 1)
                    resultado.noIdentificacion = ""
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    resultado.InstitucionEducativa = Nodo_InstitucionEducativa
                    resultado.iedu = True
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - Nodo_InstitucionEducativa
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As InstitucionEducativa30) Implements iConceptos30.AgregarConcepto
            ' Shortest form with a school node: only cantidad, descripcion, the two amounts and
            ' the node; unidad and noIdentificacion are both empty.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = ""
                    resultado.noIdentificacion = ""
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    resultado.InstitucionEducativa = Nodo_InstitucionEducativa
                    resultado.iedu = True
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - informacion  aduanera
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos30.InformacionAduanera30) Implements iConceptos30.AgregarConcepto
            ' Full form with an InformacionAduanera30 node. The node is stored by reference, so
            ' pedimentos added to it after this call still reach the output; iedu is left at the
            ' structure default, False.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = FiltroCadena(unidad, 1)
                    resultado.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nodo_InformacionAduanera
                    resultado.ia = True
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - CuentaPredial
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos30.CuentaPredial30) Implements iConceptos30.AgregarConcepto
            ' Full form with a CuentaPredial30 node. The builders write its numero only when
            ' non-empty, so a node whose Nuevo never succeeded adds nothing; iedu stays False.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = FiltroCadena(unidad, 1)
                    resultado.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nodo_CuentaPredial
                    resultado.cp = True
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - Sin Nodos
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos30.AgregarConcepto
            ' Full form with no sub-node: all three flags end up False, so only the concept's own
            ' attributes and cadena fields are produced.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = FiltroCadena(unidad, 1)
                    resultado.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - informacion aduanera
        ''' </summary>
        Public Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos30.InformacionAduanera30) Implements iConceptos30.AgregarConcepto
            ' noIdentificacion first, customs node last, unidad empty; same checks and rounding as
            ' every other overload.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = ""
                    resultado.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nodo_InformacionAduanera
                    resultado.ia = True
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - CuentaPredial
        ''' </summary>
        Public Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos30.CuentaPredial30) Implements iConceptos30.AgregarConcepto
            ' noIdentificacion first, property-account node last, unidad empty.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = ""
                    resultado.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nodo_CuentaPredial
                    resultado.cp = True
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - Sin Nodos
        ''' </summary>
        Public Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos30.AgregarConcepto
            ' noIdentificacion first and no sub-node; unidad is empty and all three flags are
            ' False.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = ""
                    resultado.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - informaciion aduanera
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos30.InformacionAduanera30) Implements iConceptos30.AgregarConcepto
            ' cantidad and unidad first, customs node last; noIdentificacion is empty.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = FiltroCadena(unidad, 1)
                    resultado.noIdentificacion = ""
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nodo_InformacionAduanera
                    resultado.ia = True
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' cantidad and unidad first, property-account node last; noIdentificacion is empty and
        ''' only the cp flag is set.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos30.CuentaPredial30) Implements iConceptos30.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = FiltroCadena(unidad, 1)
                    resultado.noIdentificacion = ""
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nodo_CuentaPredial
                    resultado.cp = True
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - Sin Nodos
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos30.AgregarConcepto
            ' cantidad and unidad with no sub-node; only noIdentificacion is empty.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = FiltroCadena(unidad, 1)
                    resultado.noIdentificacion = ""
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - informacion aduanera
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos30.InformacionAduanera30) Implements iConceptos30.AgregarConcepto
            ' Minimal form with a customs node: unidad and noIdentificacion are empty and ia is
            ' True.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = ""
                    resultado.noIdentificacion = ""
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nodo_InformacionAduanera
                    resultado.ia = True
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Minimal form with a property-account node: unidad and noIdentificacion are empty and cp
        ''' is True.
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos30.CuentaPredial30) Implements iConceptos30.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = ""
                    resultado.noIdentificacion = ""
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nodo_CuentaPredial
                    resultado.cp = True
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Sobrecarga - Sin Nodos
        ''' </summary>
        Public Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double) Implements iConceptos30.AgregarConcepto
            ' Minimal form with no sub-node: a concept made of cantidad, descripcion,
            ' valorUnitario and importe alone.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim resultado As New resConcepto
                    resultado.cantidad = FormatNumber(cantidad, 6)
                    resultado.unidad = ""
                    resultado.noIdentificacion = ""
                    resultado.descripcion = FiltroCadena(descripcion, 1)
                    resultado.valorUnitario = FormatNumber(valorUnitario, 6)
                    resultado.importe = FormatNumber(importe, 6)
                    resultado.InformacionAduanera = Nothing
                    resultado.ia = False
                    resultado.CuentaPredial = Nothing
                    resultado.cp = False
                    index.Add(resultado)
                Else
                    Throw New ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else
                Throw New ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Number of concepts added; verificarConceptos in CFDI30.vb requires it to be above 0
        ''' before a cadena is built.
        ''' </summary>
        Public Function Count() As Integer Implements iConceptos30.Count
            Return index.Count
        End Function

        ''' <summary>
        ''' Zero-based, unlike the pedimento, tax and complement arrays, so callers go from 0 to
        ''' Count - 1. The stored structure is unboxed from the ArrayList into a copy, so changing
        ''' the returned value does not change the stored concept; an index outside that range makes
        ''' ArrayList throw ArgumentOutOfRangeException.
        ''' </summary>
        Public Function Read(ByVal item As Integer) As resConcepto Implements iConceptos30.Read
            Return index.Item(item)
        End Function

        ''' <summary>
        ''' Holds boxed resConcepto values in insertion order; only the AgregarConcepto overloads
        ''' add to it and nothing removes entries.
        ''' </summary>
        Private index As New ArrayList

        ''' <summary>
        ''' Flat record of one concept. ia, cp and iedu say which node field is meaningful; the
        ''' builders test only these flags and then use the matching field without a Nothing check.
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
            Dim InformacionAduanera As InformacionAduanera30
            Dim CuentaPredial As CuentaPredial30
            Dim InstitucionEducativa As InstitucionEducativa30
        End Structure

#End Region

#Region "Clase Informacion Aduanera"
        ''' <summary>
        ''' COM interface of IUnknown type exposing AgregarPedimento; the array properties are on
        ''' the class only.
        ''' </summary>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Public Interface iInformacionAduanera30
            ''' <summary>
            ''' Agrega un Pedimento - Punto 21, información aduanera
            ''' </summary>
            ''' <param name="numero">Número del Pedimento</param>
            ''' <param name="fecha">Fecha de expedicion del pedimento</param>
            ''' <param name="aduana">Nombre de la aduana donde se origino el pedimento</param>
            ''' <remarks>La captura de todos los valores son obligatorios dentro del pedimento </remarks>
            Sub AgregarPedimento(ByVal numero As String, ByVal fecha As Date, ByVal aduana As String)
        End Interface

        ''' <summary>
        ''' Código Factura - Información Aduanera
        ''' </summary>
        Public Class InformacionAduanera30
            Implements iInformacionAduanera30

            ''' <summary>
            ''' Three parallel arrays that each start with one unused slot. Pedimento k is stored at
            ''' index k from 1 upwards, and every call resizes all three together, so they always
            ''' have the same length.
            ''' </summary>
            Private vnumero(0) As String
            Private vfecha(0) As DateTime
            Private vaduana(0) As String

            Public Sub AgregarPedimento(ByVal numero As String, ByVal fecha As Date, ByVal aduana As String) Implements iInformacionAduanera30.AgregarPedimento
                ' The current length is the next free index: the first call sees 1 and grows all
                ' three arrays to length 2, filling index 1; the second sees 2 and fills index 2.
                Dim codigo As Integer = vnumero.Length
                ' The arrays grow before any argument is checked, so a call that throws still
                ' leaves a slot behind. Its numero or aduana then stays Nothing, and because
                ' Nothing compares equal to "" in Visual Basic, the builders' non-empty tests skip
                ' that slot.
                ReDim Preserve vnumero(codigo) : ReDim Preserve vfecha(codigo) : ReDim Preserve vaduana(codigo)
                ' numero must keep at least one character after FiltroCadena mode 1, otherwise
                ' 2451 is thrown.
                If FiltroCadena(numero, 1).Length >= 1 Then vnumero(codigo) = FiltroCadena(numero, 1) Else Throw New ArgumentException("Error 2451: El campo numero de la InformacionAduanera debe contener como mínimo un caracter")
                ' The builders write this value as yyyy-MM-dd, so any time of day passed here does
                ' not appear in the output.
                If IsDate(fecha) Then vfecha(codigo) = fecha Else Throw New ArgumentException("Error 2452: El campo fecha de la InformacionAduanera debe ser de tipo date/time")
                ' aduana is checked last; rejecting it leaves numero and fecha already stored in
                ' the new slot.
                If FiltroCadena(aduana, 1).Length >= 1 Then vaduana(codigo) = FiltroCadena(aduana, 1) Else Throw New ArgumentException("Error 2453: El campo aduana de la InformacionAduanera debe contener como mínimo un caracter")
            End Sub

#Region "Function de acceso"
            ''' <summary>
            ''' 3.3.3.1.2. Número (MX10a, MX10b, Punto 24, 25, 26, 27, informacion aduanera). - Número del pedimento
            ''' </summary>
            Public ReadOnly Property numero() As String()
                Get
                    ' Returns the internal array itself, slot 0 included; the builders start at
                    ' index 1 and use this array's length as the loop bound for all three arrays.
                    Return vnumero
                End Get
            End Property

            ''' <summary>
            ''' 3.3.3.1.3. Fecha (MX10a, MX10b, Punto 24, 25, 26, 27, informacion aduanera). Fecha de expedición del pedimento
            ''' </summary>
            Public ReadOnly Property fecha() As Date()
                Get
                    ' Same indexing as numero; slot 0 holds the default Date.
                    Return vfecha
                End Get
            End Property

            ''' <summary>
            ''' 3.3.3.1.4. Aduana (MX10a, MX10b, Punto 24, 25, 26, 27, informacion aduanera)
            ''' Nombre de la aduana por la que ingresó la mercancía
            ''' </summary>
            Public ReadOnly Property aduana() As String()
                Get
                    ' Same indexing as numero; slot 0 is Nothing.
                    Return vaduana
                End Get
            End Property
#End Region
        End Class
#End Region

#Region "Clase Cuenta Predial"
        ''' <summary>
        ''' COM interface of IUnknown type exposing only Nuevo.
        ''' </summary>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Public Interface iCuentaPredial30
            ''' <summary>
            ''' Nueva Cuenta Predial
            ''' </summary>
            ''' <param name="numero">Número de la Cuenta predial</param>
            Sub Nuevo(ByVal numero As String)
        End Interface

        ''' <summary>
        ''' Código de Cuenta Predial
        ''' </summary>
        Public Class CuentaPredial30
            Implements iCuentaPredial30

            ''' <summary>
            ''' Empty until Nuevo succeeds; the builders skip the CuentaPredial output while it is
            ''' empty.
            ''' </summary>
            Private vnumero As String = ""

            ''' <summary>
            ''' 3.3.3.2.1. Número (MX11).- Número de la cuenta predial
            ''' </summary>
            Public ReadOnly Property numero() As String
                Get
                    ' Written as the numero attribute of cfdi:CuentaPredial and as one cadena
                    ' field right after the concept's importe.
                    Return vnumero
                End Get
            End Property

            ''' <summary>
            ''' Nueva Cuenta  predial
            ''' </summary>
            ''' <param name="numero">Número</param>
            Public Sub Nuevo(ByVal numero As String) Implements iCuentaPredial30.Nuevo
                ' Only rule: at least one character after FiltroCadena mode 1, otherwise 2461; a
                ' failure keeps the previous numero.
                If FiltroCadena(numero, 1).Length >= 1 Then vnumero = FiltroCadena(numero, 1) Else Throw New ArgumentException("Error 2461: El campo numero de la CuentaPredial debe contener como mínimo un caracter")
            End Sub
        End Class
#End Region

#Region "Clase Institucion Educativa"
        ''' <summary>
        ''' COM interface of IUnknown type exposing only Nuevo for the school node.
        ''' </summary>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Public Interface iInstitucionEducativa30
            Sub Nuevo(ByVal nombreAlumno As String, ByVal CURP As String, ByVal nivelEducativo As InstitucionEducativa30.opnivelEducativo, ByVal autRVOE As String, Optional ByVal rfcPago As String = "")
        End Interface

        ''' <summary>
        ''' Código de Institución Educativa
        ''' </summary>
        Public Class InstitucionEducativa30
            Implements iInstitucionEducativa30

#Region "Code"
            ''' <summary>
            ''' Fixed version string, written first in the instEducativas element and first among
            ''' the node's cadena fields.
            ''' </summary>
            Private vversion As String = "1.0"
            ''' <summary>
            ''' These fields stay Nothing until Nuevo sets them; Nothing compares equal to "" in the
            ''' builders' tests, which is how an unfilled node is skipped.
            ''' </summary>
            Private vnombreAlumno As String
            Private vCURP As String
            Private vnivelEducativo As String
            Private vautRVOE As String
            Private vrfcPago As String
            ''' <summary>
            ''' Establece un nuevo nodo InstitucionEducativa 
            ''' </summary>
            ''' <param name="nombreAlumno">Nombre del alumno</param>
            ''' <param name="CURP">Clave Única del Registro de Población</param>
            ''' <param name="nivelEducativo">Nivel Educativo</param>
            ''' <param name="autRVOE">Autorización o Reconocimiento de Validez Oficial de Estudios</param>
            ''' <param name="rfcPago">Registro Federal de Contribuyentes de la persona que realiza el pago</param>
            Public Sub Nuevo(ByVal nombreAlumno As String, ByVal CURP As String, ByVal nivelEducativo As opnivelEducativo, ByVal autRVOE As String, Optional ByVal rfcPago As String = "") Implements iInstitucionEducativa30.Nuevo
                ' Checks run nombreAlumno, CURP, nivelEducativo, autRVOE, then the optional
                ' rfcPago; each stores its value on success, so a throw leaves earlier fields set.
                ' nombreAlumno is the field the builders test to decide whether the node is
                ' written.
                If FiltroCadena(nombreAlumno, 1).Length >= 1 Then vnombreAlumno = FiltroCadena(nombreAlumno, 1) Else Throw New ArgumentException("Error 2471: El campo nombreAlumno debe contener como mínimo un caracter")
                ' The 18-character test uses FiltroCadena mode 1 while the stored CURP uses mode
                ' 0, so the length rule applies to the mode 1 result.
                If FiltroCadena(CURP, 1).Length = 18 Then vCURP = FiltroCadena(CURP, 0) Else Throw New ArgumentException("Error 2472: El campo CURP debe contener 18 caracteres")
                '--------------------------------------------------------------------------------------------------------------
                If nivelEducativo >= 0 And nivelEducativo <= 4 Then vnivelEducativo = nivelEducativo.ToString.Replace("_", " ") Else Throw New ArgumentException("Error 2473: El campo nivelEducativo no se ha establecido correctamente")

                'Enumeracion :

                'Preescolar
                'Primaria
                'Secundaria
                'Profesional técnico
                'Bachillerato o su equivalente 
                '----------------------------

                If FiltroCadena(autRVOE, 1).Length >= 1 Then vautRVOE = FiltroCadena(autRVOE, 1) Else Throw New ArgumentException("Error 2474: El campo autRVOE debe contener como mínimo un caracter")
                ' A blank or all-space rfcPago skips the check and leaves vrfcPago as Nothing,
                ' which the builders' rfcPago = "" test treats as absent, so no rfcPago attribute
                ' or cadena field is written.
                If Trim(rfcPago) <> "" Then
                    ' A given rfcPago needs 12 or 13 characters after filtering.
                    If FiltroCadena(rfcPago, 0).Length >= 12 And FiltroCadena(rfcPago, 0).Length <= 13 Then vrfcPago = FiltroCadena(rfcPago, 0) Else Throw New ArgumentException("Error 2474: El campo rfcPAGO en caso de ser establecido debe contener 12 a 13 caracteres")
                End If
            End Sub
#End Region

#Region "Function de Acceso"
            ''' <summary>
            ''' Código Factura - Institución Educativa
            ''' </summary>
            Public ReadOnly Property version() As String
                Get
                    ' Always "1.0", set at declaration, so it is available even before Nuevo runs.
                    Return vversion
                End Get
            End Property

            Public ReadOnly Property nombreAlumno() As String
                Get
                    ' Set first in Nuevo; its being non-empty is the builders' signal to write the
                    ' node.
                    Return vnombreAlumno
                End Get
            End Property

            Public ReadOnly Property CURP() As String
                Get
                    ' 18 characters by the mode 1 measure, stored in its mode 0 form.
                    Return vCURP
                End Get
            End Property

            Public ReadOnly Property nivelEducativo() As String
                Get
                    ' Enum member name with spaces in place of underscores, such as "Primaria" or
                    ' "Profesional técnico".
                    Return vnivelEducativo
                End Get
            End Property

            Public ReadOnly Property autRVOE() As String
                Get
                    ' Non-empty after a successful Nuevo; written as the autRVOE attribute.
                    Return vautRVOE
                End Get
            End Property

            Public ReadOnly Property rfcPago() As String
                Get
                    ' Nothing, or 12 to 13 characters after FiltroCadena mode 0.
                    Return vrfcPago
                End Get
            End Property

            ''' <summary>
            ''' Nuevo accepts values 0 to 4 and stores the member name with underscores replaced by
            ''' spaces, so Profesional_técnico is written as "Profesional técnico" and
            ''' Bachillerato_o_su_equivalente as "Bachillerato o su equivalente"; renaming a member
            ''' changes that text.
            ''' </summary>
            Public Enum opnivelEducativo
                Preescolar = 0
                Primaria = 1
                Secundaria = 2
                Profesional_técnico = 3
                Bachillerato_o_su_equivalente = 4
            End Enum
#End Region

        End Class
#End Region

    End Class
#End Region

#Region "Complementos"

    ''' <summary>
    ''' Ordered list of complements. Each AgregarComplemento overload appends a type code to vtipo,
    ''' 0 for donatarias, 1 for divisas and 2 for local taxes, and at the same index a
    ''' resComplementos with only the matching field set. Index 0 of both arrays is a placeholder
    ''' made in New; ValueAt reports whether anything was added, and the builders walk indices 1 to
    ''' Length - 1, switching on the code.
    ''' </summary>
    Public Class Complementos30
        Implements iComplementos30

        ''' <summary>
        ''' Type code per complement, parallel to vcomplemento; slot 0 is the placeholder.
        ''' </summary>
        Private vtipo() As Integer
        ''' <summary>
        ''' Boxed resComplementos per slot, stored as Object; readers cast each entry back.
        ''' </summary>
        Private vcomplemento() As Object
        ''' <summary>
        ''' Becomes True on the first AgregarComplemento and never goes back to False.
        ''' </summary>
        Private res As Boolean = False

        ''' <summary>
        ''' Both arrays start with one element so the first complement lands at index 1; the
        ''' placeholder's code is 0, the donataria code, which is why the builders never visit index
        ''' 0.
        ''' </summary>
        Public Sub New()
            ReDim vtipo(0)
            ReDim vcomplemento(0)
        End Sub

        ''' <summary>
        ''' Returns the internal code array itself, placeholder included; a length of 1 means
        ''' nothing was added.
        ''' </summary>
        Public Function IsType() As Integer() Implements iComplementos30.IsType
            Return vtipo
        End Function

        ''' <summary>
        ''' Returns the Object array as a single Object; callers index it and CType each element to
        ''' resComplementos.
        ''' </summary>
        Public Function Value() As Object Implements iComplementos30.Value
            Return vcomplemento
        End Function

        ''' <summary>
        ''' True once any complement has been added; CrearCadena's complement variants require it
        ''' and both builders use it to decide whether to emit complements.
        ''' </summary>
        Public Function ValueAt() As Boolean Implements iComplementos30.ValueAt
            Return res
        End Function

        ''' <summary>
        ''' Stores the reference without checking it; the builders later read version,
        ''' noAutorizacion, fechaAutorizacion and leyenda from it, so the values written are
        ''' whatever the object holds at that time.
        ''' </summary>
        Public Sub AgregarComplemento(ByVal ComplementoDonatarias As Donatarias30) Implements iComplementos30.AgregarComplemento
            ' The current length is the next free index: with one donataria already added vtipo
            ' has length 2, so the next complement of any kind goes to index 2.
            Dim codigo As Integer = vtipo.Length
            ReDim Preserve vtipo(codigo)
            ReDim Preserve vcomplemento(codigo)
            ' Code 0 sends this slot to the donatarias branch of both builders.
            vtipo(codigo) = 0
            Dim resultado As New resComplementos
            resultado.vDonatarias = ComplementoDonatarias
            ' resComplementos is a Structure, so assigning it to the Object array boxes a copy;
            ' its other two fields stay Nothing.
            vcomplemento(codigo) = resultado
            ' Marks the collection as non-empty for ValueAt.
            res = True
        End Sub

        ''' <summary>
        ''' Same growth scheme as the donatarias overload, with code 1 and only vDivisas set.
        ''' </summary>
        Public Sub AgregarComplemento(ByVal ComplementoDivisas As Divisas30) Implements iComplementos30.AgregarComplemento
            Dim codigo As Integer = vtipo.Length
            ReDim Preserve vtipo(codigo)
            ReDim Preserve vcomplemento(codigo)
            vtipo(codigo) = 1
            Dim resultado As New resComplementos
            resultado.vDivisas = ComplementoDivisas
            vcomplemento(codigo) = resultado
            res = True
        End Sub

        ''' <summary>
        ''' Same growth scheme, with code 2 and only vImpLocal set; the ImpuestosLocales30 object is
        ''' kept by reference, so taxes added to it afterwards still appear in the output.
        ''' </summary>
        Public Sub AgregarComplemento(ByVal ComplementoImpuestosLocales As ImpuestosLocales30) Implements iComplementos30.AgregarComplemento
            Dim codigo As Integer = vtipo.Length
            ReDim Preserve vtipo(codigo)
            ReDim Preserve vcomplemento(codigo)
            vtipo(codigo) = 2
            Dim resultado As New resComplementos
            resultado.vImpLocal = ComplementoImpuestosLocales
            vcomplemento(codigo) = resultado
            res = True
        End Sub

        ''' <summary>
        ''' Holder with one field per complement type; the code in vtipo at the same index says
        ''' which of the three is filled.
        ''' </summary>
        Public Structure resComplementos
            Dim vDonatarias As Donatarias30
            Dim vDivisas As Divisas30
            Dim vImpLocal As ImpuestosLocales30
        End Structure

#Region "Clase de complemento Donatarias"
        ''' <summary>
        ''' COM interface of IUnknown type exposing only Nuevo.
        ''' </summary>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Public Interface iDonatarias30
            ''' <summary>
            ''' Establece una nueva Donataria
            ''' </summary>
            ''' <param name="noAutorizacion">Número de autorización otorgado por el SAT a la donataria autorizada previo a la emisión de este comprobante Fiscal.</param>
            ''' <param name="fechaAutorizacion">Fecha de autorizacion del numero de autorizacion.</param>
            Sub Nuevo(ByVal noAutorizacion As String, ByVal fechaAutorizacion As Date)
        End Interface

        ''' <summary>
        ''' Donatarias complement: a version, an authorization number and date, and a fixed leyenda,
        ''' all set by Nuevo and written in that order by both builders.
        ''' </summary>
        Public Class Donatarias30
            Implements iDonatarias30

#Region "Code"
            ''' <summary>
            ''' All four fields stay Nothing or the default Date until Nuevo runs, since version is
            ''' assigned in Nuevo rather than at declaration.
            ''' </summary>
            Private vversion As String
            Private vnoAutorizacion As String
            Private vfechaAutorizacion As DateTime
            Private vleyenda As String
            ''' <summary>
            ''' 3.4.1 version v1.0 (contador norma SAT).-     FIELD:STRING
            ''' Resultado del campo 'ContadorSAT', incluye el 'n' v.1.0 (Notas: Contador).- Resultado del campo 'v.1.0'
            ''' </summary>
            Public Sub Nuevo(ByVal noAutorizacion As String, ByVal fechaAutorizacion As Date) Implements iDonatarias30.Nuevo
                ' version is set before the checks, so even a Nuevo call that then throws leaves
                ' version at "1.0". noAutorizacion must keep a character after FiltroCadena mode 1
                ' and the date test follows; both failures use 7201.
                vversion = "1.0"

                '3.4.2 Número de autorización (verificado extemporáneamente).- FIELD.STRING
                'Número de autorización otorgado por el SAT a la donataria autorizada previo a la emisión de este Comprobante Fiscal.
                If FiltroCadena(noAutorizacion, 1).Length >= 1 Then vnoAutorizacion = FiltroCadena(noAutorizacion, 1) Else Throw New ArgumentException("Error 7201: El campo noAutorizacion debe contener como mínimo un caracter")


                '3.4.3 Fecha de autorización (verificado extemporáneamente).- FIELD:DATE
                'Fecha de autorización del numero de autorización.
                If CStr(fechaAutorizacion).Length >= 1 And IsDate(fechaAutorizacion) = True Then vfechaAutorizacion = fechaAutorizacion Else Throw New ArgumentException("Error 7201: El campo fechaAutorizacion debe contener ser de tipo fecha")

                ' Fixed text, written as the leyenda attribute in the XML and in the string.
                vleyenda = "Este comprobante ampara un donativo, el cual será destinado por la donataria a los fines propios de su objeto social. En el caso de que los bienes donados hayan sido deducidos previamente para los efectos del impuesto sobre la renta, este donativo no es deducible. La reproducción no autorizada de este comprobante constituye un delito en los términos de las disposiciones fiscales."
            End Sub

#End Region

#Region "Funcion de Acceso"
            ''' <summary>
            ''' 3.4.1. (Notas: Contador).- Resultado del campo 'v.1.0'
            ''' </summary>
            Public ReadOnly Property version() As String
                Get
                    ' "1.0" after Nuevo, Nothing before.
                    Return vversion
                End Get
            End Property

            ''' <summary>
            ''' 3.4.2. Numero de autorizacion
            ''' Numero de autorizacion otorgado por el SAT a la donataria autorizada previo a la emision de este Comprobante Fiscal.
            ''' </summary>
            Public ReadOnly Property noAutorizacion() As String
                Get
                    ' Filtered authorization number, written as noAutorizacion and as the second
                    ' donat value in the cadena.
                    Return vnoAutorizacion
                End Get
            End Property

            ''' <summary>
            ''' 3.4.3. FechaAutorización
            ''' Fecha de autorización del numero de autorización
            ''' </summary>
            Public ReadOnly Property fechaAutorizacion() As Date
                Get
                    ' Written date-only as yyyy-MM-dd in both outputs.
                    Return vfechaAutorizacion
                End Get
            End Property

            ''' <summary>
            ''' Fixed text set by Nuevo; Nothing before it runs.
            ''' </summary>
            Public ReadOnly Property leyenda() As String
                Get
                    Return vleyenda
                End Get
            End Property
#End Region
        End Class
#End Region

#Region "Clase de complemento Divisas"
        ''' <summary>
        ''' COM interface of IUnknown type exposing only Nuevo.
        ''' </summary>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Public Interface iDivisas30
            ''' <summary>
            ''' Establece una nueva Divisa
            ''' </summary>
            ''' <param name="TipoOperacion">Tipo de operación</param>
            Sub Nuevo(ByVal TipoOperacion As Divisas30.optipoOperacion)
        End Interface

        ''' <summary>
        ''' Divisas complement: a fixed version and a compra or venta operation, written as version
        ''' and tipoOperacion in both outputs.
        ''' </summary>
        Public Class Divisas30
            Implements iDivisas30

#Region "Nodo Divisa"
            ''' <summary>
            ''' Nothing until Nuevo runs.
            ''' </summary>
            Private vtipoOperacion As String
            Private vversion As String
            ''' <summary>
            '''3.6.1.  version v1.0 (contador norma SAT) STRING
            '''Resultado del campo ContadorSat, incluye el 'n' v.1.0 (Notas: Contador).- Resultado del campo 'v.1.0'
            ''' </summary>
            Public Sub Nuevo(ByVal TipoOperacion As optipoOperacion) Implements iDivisas30.Nuevo
                ' version is set before the check, so it becomes "1.0" even if the call then
                ' throws. Only compra (0) and venta (1) pass; any other integer cast to the enum
                ' throws 7101. The stored text is the member name, so the output reads "compra" or
                ' "venta".
                vversion = "1.0"
                '3.6.2.  TipoOperacion (Elementos referenciados en la norma 603 MX22) ENUMERACION
                If TipoOperacion = optipoOperacion.compra Or TipoOperacion = optipoOperacion.venta Then vtipoOperacion = TipoOperacion.ToString Else Throw New ArgumentException("Error 7101: El campo Operacion solo puede ser de tipo compra ó venta")
            End Sub
#End Region

#Region "Function de Acceso"
            ''' <summary>
            ''' 3.6.1.  version v1.0 (contador norma SAT) STRING
            ''' Resultado del campo ContadorSat, incluye el 'n' v.1.0 (Notas: Contador).- Resultado del campo 'v.1.0'
            ''' </summary>
            Public ReadOnly Property version() As String
                Get
                    ' "1.0" after Nuevo, Nothing before.
                    Return vversion
                End Get
            End Property

            ''' <summary>
            ''' 3.6.2. TipoOperacion
            ''' </summary>
            Public ReadOnly Property tipoOperacion() As String
                Get
                    ' Member name of the accepted operation.
                    Return vtipoOperacion
                End Get
            End Property

            ''' <summary>
            ''' The member names are the output text, so renaming one changes what is written.
            ''' </summary>
            Public Enum optipoOperacion
                compra = 0
                venta = 1
            End Enum
#End Region
        End Class
#End Region

#Region "Clase de complemento Impuestos Locales"
        ''' <summary>
        ''' COM interface of IUnknown type with the two Agregar methods and the IsRead and IsReadAt
        ''' flags.
        ''' </summary>
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Public Interface iImpuestosLocales30

            ''' <summary>
            ''' Agrega un nuevo Impuesto Retenido
            ''' </summary>
            ''' <param name="Impuesto">Tipo de impuesto</param>
            ''' <param name="TasaDeRetencion">Tasa de retención del impuesto retenido</param>
            ''' <param name="ImporteDeRetencion">Importe de retención del impuesto retenido</param>
            Sub AgregarImpuestoLocalRetenido(ByVal Impuesto As String, ByVal TasaDeRetencion As Double, ByVal ImporteDeRetencion As Double)

            ''' <summary>
            ''' Agrega un nuevo Impuesto Trasladado
            ''' </summary>
            ''' <param name="Impuesto">Tipo de impuesto</param>
            ''' <param name="TasaDeTraslado">Tasa de Traslado del impuesto trasladado</param>
            ''' <param name="ImporteDeTraslado">Importe de Traslado</param>
            Sub AgregarImpuestoLocalTrasladado(ByVal Impuesto As String, ByVal TasaDeTraslado As Double, ByVal ImporteDeTraslado As Double)

            ''' <summary>
            ''' Se ha establecido el nodo Retencion?
            ''' </summary>
            ''' <returns>True or False</returns>
            Function IsRead() As Boolean

            ''' <summary>
            ''' Se ha establecido el nodo Traslado?
            ''' </summary>
            ''' <returns>True or False</returns>
            Function IsReadAt() As Boolean

        End Interface

        ''' <summary>
        ''' Local taxes complement: two independent lists, retenidos and trasladados, each held in
        ''' three parallel arrays with an unused slot 0, plus running totals that start at 0. Both
        ''' builders always write the two totals and loop over each list from index 1, so an object
        ''' with no entries still produces TotaldeRetenciones and TotaldeTraslados of 0.
        ''' </summary>
        Public Class ImpuestosLocales30
            Implements iImpuestosLocales30

            ''' <summary>
            ''' Nothing to initialise; field initialisers set the version, the zero totals and the
            ''' one-slot arrays.
            ''' </summary>
            Public Sub New()

            End Sub

#Region "Funciones de Acceso"
            ''' <summary>
            '''3.7.2. Version .- Version STRING
            ''' </summary>
            Public ReadOnly Property version() As String
                Get
                    ' Always "1.0", set at declaration.
                    Return vversion
                End Get
            End Property

            ''' <summary>
            ''' 3.7.6. TotaldeRetenciones
            ''' Suma de los valores de cada uno de los atributos Importe de los nodos Retenciones
            ''' </summary>
            Public ReadOnly Property TotaldeRetenciones() As Double
                Get
                    ' Running sum of the two-decimal retention amounts: adding 1.5 and then 2.25
                    ' gives 1.5, then 3.75.
                    Return vTotaldeRetenciones
                End Get
            End Property

            ''' <summary>
            ''' 3.7.7. TotaldeTraslados.- DECIMALES ADMITIDOS 2 (SUMATORIA DE TODOS LOS IMPORTES DECLARADOS 
            ''' </summary>
            Public ReadOnly Property TotaldeTraslados() As Double
                Get
                    ' Running sum of the two-decimal transfer amounts, built the same way as
                    ' TotaldeRetenciones.
                    Return vTotaldeTraslados
                End Get
            End Property

            ''' <summary>
            ''' 3.7.8.1. ImpLocTrasladado STRING .- (Impuesto Trasladado)
            ''' </summary>
            Public ReadOnly Property ImpuestodeTraslado() As String()
                Get
                    ' Internal array, slot 0 unused; parallel to TasadeTraslado and
                    ' ImportedeTraslado.
                    Return vImpLocTraslado
                End Get
            End Property

            ''' <summary>
            ''' 3.7.9.1. ImpLocRetenido STRING .- (Impuesto Retenido)
            ''' </summary>
            Public ReadOnly Property ImpuestodeRetencion() As String()
                Get
                    ' Internal array, slot 0 unused; parallel to TasadeRetencion and
                    ' ImportedeRetencion.
                    Return vImpLocRetenido
                End Get
            End Property

            ''' <summary>
            ''' 3.7.9.2. TasadeRetencion DECIMALES ADMITIDOS 2  .- 
            ''' </summary>
            Public ReadOnly Property TasadeRetencion() As Double()
                Get
                    ' Rates rounded to two decimals, aligned by index with ImpuestodeRetencion.
                    Return vTasadeRetencion
                End Get
            End Property

            ''' <summary>
            ''' 3.7.8.2. TasadeTraslado    DECIMALES ADMITIDOS 2  .- 
            ''' </summary>
            Public ReadOnly Property TasadeTraslado() As Double()
                Get
                    ' Rates rounded to two decimals, aligned by index with ImpuestodeTraslado.
                    Return vTasadeTraslado
                End Get
            End Property

            ''' <summary>
            ''' 3.7.9.3. Importe DECIMALES ADMITIDOS 2  .- (impuesto retenido)
            ''' </summary>
            Public ReadOnly Property ImportedeRetencion() As Double()
                Get
                    ' Its length drives the builders' retention loop, so the three retention
                    ' arrays are always resized together.
                    Return vImporteRetencion
                End Get
            End Property

            ''' <summary>
            ''' 3.7.8.3. Importe DECIMALES ADMITIDOS 2  .- (impuesto trasladado)
            ''' </summary>
            Public ReadOnly Property ImportedeTraslado() As Double()
                Get
                    ' Its length drives the builders' transfer loop, the same way
                    ' ImportedeRetencion does for retentions.
                    Return vImporteTraslado
                End Get
            End Property

            ''' <summary>
            ''' Se ha establecido el nodo Retencion?
            ''' </summary>
            ''' <returns>True or False</returns>
            Public Function IsRead() As Boolean Implements iImpuestosLocales30.IsRead
                ' True after the first accepted retenido; the builders loop over the array lengths
                ' instead of consulting it.
                Return re
            End Function

            ''' <summary>
            ''' Se ha establecido el nodo Traslado?
            ''' </summary>
            ''' <returns>True or False</returns>
            Public Function IsReadAt() As Boolean Implements iImpuestosLocales30.IsReadAt
                ' True after the first accepted trasladado.
                Return tr
            End Function

#End Region

#Region "Code"
            'Norma 115, complemento 'ImpuestosLocales'

            '3.7.2. Version .- Version STRING
            Private vversion As String = "1.0"

            '3.7.6. TotaldeRetenciones
            Private vTotaldeRetenciones As Double = 0

            '3.7.7. TotaldeTraslados
            Private vTotaldeTraslados As Double = 0

            '3.7.8.1. ImpLocTrasladado STRING .- (Impuesto Trasladado)
            Private vImpLocTraslado(0) As String

            '3.7.9.1. ImpLocRetenido STRING .- (Impuesto Retenido)
            Private vImpLocRetenido(0) As String

            '3.7.9.2. TasadeRetencion .-
            Private vTasadeRetencion(0) As Double

            '3.7.8.2. TasadeTraslado
            Private vTasadeTraslado(0) As Double

            '3.7.9.3. Importe DECIMALES ADMITIDOS 2  .- (impuesto retenido)
            Private vImporteRetencion(0) As Double

            '3.7.8.3. Importe .- (impuesto trasladado)
            Private vImporteTraslado(0) As Double

            'Se ha establecido el nodo Retencion?
            Private re As Boolean = False

            'Se ha establecido el nodo Traslado?
            Private tr As Boolean = False


            ''' <summary>
            ''' AGREGAR IMPUESTO RETENIDO
            ''' </summary>
            ''' <param name="Impuesto">Tipo de impuesto</param>
            ''' <param name="TasaDeRetencion">Tasa de retención del impuesto retenido</param>
            ''' <param name="ImporteDeRetencion">Importe de retención del impuesto retenido</param>
            Public Sub AgregarImpuestoLocalRetenido(ByVal Impuesto As String, ByVal TasaDeRetencion As Double, ByVal ImporteDeRetencion As Double) Implements iImpuestosLocales30.AgregarImpuestoLocalRetenido
                '3.7.9.1. ImpLocRetenido STRING.- (Impuesto local Retenido)
                If FiltroCadena(Impuesto, 1).Length >= 1 Then
                    '3.7.9.2. TasadeRetencion .- (2 decimales)
                    If TasaDeRetencion >= 0 Then

                        '3.7.9.3. Importe DECIMALES ADMITIDOS 2  .- (impuesto retenido) importe de la retencion de ese impuesto
                        If ImporteDeRetencion >= 0 Then

                            ' The three checks run first, name, tasa, importe, and the arrays grow
                            ' only after all pass, so a rejected call leaves the lists unchanged.
                            ' The current length is the next free index: the first retenido sees 1
                            ' and is stored at index 1.
                            Dim codigo As Integer = vImpLocRetenido.Length

                            ' All three retention arrays are resized together to keep their
                            ' indices aligned.
                            ReDim Preserve vImpLocRetenido(codigo)
                            ReDim Preserve vImporteRetencion(codigo)
                            ReDim Preserve vTasadeRetencion(codigo)

                            ' The filtered name is stored; empty names were already rejected
                            ' above.
                            vImpLocRetenido(codigo) = FiltroCadena(Impuesto, 1)

                            '3.7.9.3. Importe
                            vImporteRetencion(codigo) = FormatNumber(ImporteDeRetencion, 2)

                            '3.7.9.2. TasadeRetencion .- (2 decimales)
                            vTasadeRetencion(codigo) = FormatNumber(TasaDeRetencion, 2)
                            'Sumar los impuestos retenidos
                            vTotaldeRetenciones = vTotaldeRetenciones + FormatNumber(ImporteDeRetencion, 2)
                            ' Marks that a retention exists; the total above has already grown by
                            ' the rounded importe, for example from 0 to 1.5 for an importe of
                            ' 1.5.
                            re = True

                        Else
                            ' Zero is accepted; only a negative importe reaches this branch.
                            Throw New ArgumentException("Error 7303: El importe de retencion del impuesto local retenido debe ser mayor ó igual a cero")
                        End If
                    Else
                        ' Zero is accepted; only a negative tasa reaches this branch.
                        Throw New ArgumentException("Error 7302: La tasa de retencion del impuesto local retenido debe ser mayor ó igual a cero")
                    End If
                Else
                    ' Reached when FiltroCadena mode 1 leaves no characters of the name.
                    Throw New ArgumentException("Error 7301: El nombre del impuesto local retenido no se ha definido correctamente")
                End If
            End Sub

            ''' <summary>
            ''' AGREGAR IMPUESTOS TRASLADADOS
            ''' </summary>
            ''' <param name="Impuesto">Tipo de impuesto</param>
            ''' <param name="TasaDeTraslado">Tasa de Traslado del impuesto trasladado</param>
            ''' <param name="ImporteDeTraslado">Importe de Traslado</param>
            Public Sub AgregarImpuestoLocalTrasladado(ByVal Impuesto As String, ByVal TasaDeTraslado As Double, ByVal ImporteDeTraslado As Double) Implements iImpuestosLocales30.AgregarImpuestoLocalTrasladado
                '3.7.8.1. ImpLocTrasladado STRING.- (Impuesto local Trasladado)
                If FiltroCadena(Impuesto, 1).Length >= 1 Then
                    '3.7.8.2. TasadeTraslado .- (2 decimales)
                    If TasaDeTraslado >= 0 Then
                        '3.7.8.3. Importe .- (Importe local Trasladado)
                        If ImporteDeTraslado >= 0 Then
                            ' Same order as for retenidos: checks first, then growth, so a
                            ' rejected call leaves the transfer lists unchanged; the first
                            ' transfer lands at index 1.
                            Dim codigo As Integer = vImpLocTraslado.Length
                            ReDim Preserve vImpLocTraslado(codigo)
                            ReDim Preserve vImporteTraslado(codigo)
                            ReDim Preserve vTasadeTraslado(codigo)

                            ' Filtered name stored at the new index, aligned with its tasa and
                            ' importe.
                            vImpLocTraslado(codigo) = FiltroCadena(Impuesto, 1)

                            '3.7.8.3. Importe
                            vImporteTraslado(codigo) = FormatNumber(ImporteDeTraslado, 2)

                            '3.7.8.2. TasadeTraslado .- (2 decimales)
                            vTasadeTraslado(codigo) = FormatNumber(TasaDeTraslado, 2)
                            'Sumar los impuestos trasladados
                            vTotaldeTraslados = vTotaldeTraslados + FormatNumber(ImporteDeTraslado, 2)
                            ' Marks that a transfer exists; TotaldeTraslados has already grown by
                            ' the two-decimal importe.
                            tr = True

                        Else
                            ' Only a negative importe reaches this branch; zero is accepted.
                            Throw New ArgumentException("Error 7313: El importe de retencion del impuesto local trasladado debe ser mayor ó igual a cero")
                        End If
                    Else
                        ' Only a negative tasa reaches this branch.
                        Throw New ArgumentException("Error 7312: La tasa de retencion del impuesto local trasladado debe ser mayor ó igual a cero")
                    End If
                Else
                    ' Reached when the filtered name is empty.
                    Throw New ArgumentException("Error 7311: El nombre del impuesto local trasladado no se ha definido correctamente")
                End If
            End Sub

#End Region

        End Class
#End Region

    End Class

    ''' <summary>
    ''' COM interface of IUnknown type; the three AgregarComplemento overloads are told apart by
    ''' argument type.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface iComplementos30
        Function IsType() As Integer()
        Function Value() As Object
        Function ValueAt() As Boolean
        Sub AgregarComplemento(ByVal ComplementoDonatarias As Complementos30.Donatarias30)
        Sub AgregarComplemento(ByVal ComplementoDivisas As Complementos30.Divisas30)
        Sub AgregarComplemento(ByVal ComplementoImpuestosLocales As Complementos30.ImpuestosLocales30)
    End Interface

#End Region

#Region "Clase de Impuestos"

    ''' <summary>
    ''' Federal taxes of the comprobante: retenciones of ISR or IVA with an importe, and traslados
    ''' of IVA or IEPS with a tasa and an importe, each kept in parallel arrays with an unused slot
    ''' 0. The two totals start at -1, meaning nothing added; the first add resets its total to 0
    ''' before summing, and CFDiaXML writes a total only when it is 0 or more. IsRead and IsReadAt
    ''' tell the builders whether a Retenciones or Traslados block is needed.
    ''' </summary>
    Public Class Impuestos30
        Implements iImpuestos30

#Region "Constructores"
        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New()

        End Sub
#End Region

#Region "Interfaz Impuestos"

        ''' <summary>
        ''' Tipos de impuesto retenido
        ''' </summary>
        Public Enum opRetencion
            ''' <summary>
            ''' Stored by name through ToString, so the output carries "ISR" or "IVA", never 0 or 1.
            ''' </summary>
            ISR = 0
            IVA = 1
        End Enum

        ''' <summary>
        ''' Agrega un nuevo Impuesto Retenido
        ''' </summary>
        ''' <param name="Impuesto">Tipo de impuesto</param>
        ''' <param name="Importe">Importe de retención del impuesto retenido</param>
        Public Sub AgregarImpuestosRetenidos(ByVal Impuesto As opRetencion, ByVal Importe As Double) Implements iImpuestos30.AgregarImpuestosRetenidos
            ' Any integer other than 0 or 1 cast to opRetencion fails this test with 2501.
            If Impuesto = opRetencion.ISR Or Impuesto = opRetencion.IVA Then
                ' Zero is accepted; only a negative importe throws 2502.
                If Importe >= 0 Then
                    ' The current length is the next free index; the first retention is stored at
                    ' index 1.
                    Dim codigo As Integer = vrtimpuesto.Length
                    ReDim Preserve vrtimpuesto(codigo)
                    ReDim Preserve vrtimporte(codigo)
                    vrtimpuesto(codigo) = Impuesto.ToString
                    ' Rounded to six decimals by FormatNumber; the same rounded amount is added to
                    ' the total below.
                    vrtimporte(codigo) = FormatNumber(Importe, 6)
                    ' -1 is the no-retention-yet marker; resetting it first makes the first sum
                    ' start from 0, so adding 100 and then 16.5 gives 100, then 116.5.
                    If vtotalImpuestosRetenidos = -1 Then vtotalImpuestosRetenidos = 0
                    vtotalImpuestosRetenidos = vtotalImpuestosRetenidos + FormatNumber(Importe, 6)
                    ' Tells both builders to write the retention entries.
                    re = True
                Else
                    Throw New ArgumentException("Error 2502: El importe de la retencion debe ser mayor a cero")
                End If
            Else
                Throw New ArgumentException("Error 2501: El tipo de impuesto retenido no se ha definido correctamente")
            End If

        End Sub

        ''' <summary>
        ''' Tipos de impuesto trasladado
        ''' </summary>
        Public Enum opTraslado
            ''' <summary>
            ''' IVA is 0 here but 1 in opRetencion; only the member name reaches the output, so the
            ''' two numberings never meet.
            ''' </summary>
            IVA = 0
            IEPS = 1
        End Enum

        ''' <summary>
        ''' Agrega un nuevo Impuesto Trasladado
        ''' </summary>
        ''' <param name="Impuesto">Tipo de impuesto</param>
        ''' <param name="Tasa">Tasa de impuesto del traslado</param>
        ''' <param name="Importe">Importe de Traslado</param>
        Public Sub AgregarImpuestosTrasladados(ByVal Impuesto As opTraslado, ByVal Tasa As Double, ByVal Importe As Double) Implements iImpuestos30.AgregarImpuestosTrasladados
            ' Any integer other than 0 or 1 cast to opTraslado throws 2503.
            If Impuesto = opTraslado.IVA Or Impuesto = opTraslado.IEPS Then
                ' A tasa of 0 is accepted; only negatives throw 2504.
                If Tasa >= 0 Then
                    ' An importe of 0 is accepted; only negatives throw 2505.
                    If Importe >= 0 Then
                        ' All checks pass before growth, so a rejected call leaves the arrays
                        ' unchanged; the first transfer lands at index 1.
                        Dim codigo As Integer = vtrimpuesto.Length
                        ReDim Preserve vtrimpuesto(codigo)
                        ReDim Preserve vtrimporte(codigo)
                        ReDim Preserve vtrtasa(codigo)
                        vtrimpuesto(codigo) = Impuesto.ToString
                        vtrimporte(codigo) = FormatNumber(Importe, 6)
                        ' The tasa is rounded to six decimals and is not added to any total.
                        vtrtasa(codigo) = FormatNumber(Tasa, 6)
                        ' Same -1 marker as for retentions: an IVA of 160 then an IEPS of 20 give
                        ' 160, then 180.
                        If vtotalImpuestosTrasladados = -1 Then vtotalImpuestosTrasladados = 0
                        vtotalImpuestosTrasladados = vtotalImpuestosTrasladados + FormatNumber(Importe, 6)
                        ' Tells both builders to write the transfer entries.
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

#End Region

#Region "Funciones de Acceso"

        ''' <summary>
        ''' Returns the internal array itself, slot 0 included; the same holds for the other array
        ''' properties below.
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

        ''' <summary>
        ''' -1 until the first transfer, then the running sum.
        ''' </summary>
        Public ReadOnly Property totalImpuestosTrasladados() As Double
            Get
                Return vtotalImpuestosTrasladados
            End Get
        End Property

        ''' <summary>
        ''' -1 until the first retention, then the running sum.
        ''' </summary>
        Public ReadOnly Property totalImpuestosRetenidos() As Double
            Get
                Return vtotalImpuestosRetenidos
            End Get
        End Property

        ''' <summary>
        ''' Se ha establecido el nodo Retencion?
        ''' </summary>
        ''' <returns>True or False</returns>
        Public Function IsRead() As Boolean Implements iImpuestos30.IsRead
            ' True after the first accepted retention.
            Return re
        End Function

        ''' <summary>
        ''' Se ha establecido el nodo Traslado?
        ''' </summary>
        ''' <returns>True or False</returns>
        Public Function IsReadAt() As Boolean Implements iImpuestos30.IsReadAt
            ' True after the first accepted transfer.
            Return tr
        End Function

#End Region

#Region "Code"
        '-------------------------------------------------------------------------------------------------------------------------

        '3.4.1.  totalImpuestosRetenidos (MX38).- Suma de los impuestos retenidos
        Private vtotalImpuestosRetenidos As Double = -1

        '3.3.2.  totalImpuestosTrasladados (MX33a).- Suma de los impuestos trasladados
        Private vtotalImpuestosTrasladados As Double = -1

        '3.4.3.1.  impuesto (MX31) token
        Private vrtimpuesto(0) As String

        '3.4.3.2.  importe .- (MX32)
        Private vrtimporte(0) As Double

        '3.4.4.1.  impuesto (MX34) token
        Private vtrimpuesto(0) As String

        '3.4.4.2.  tasa .- (MX35)
        Private vtrtasa(0) As Double

        '3.4.4.3.  importe .- (MX36)
        Private vtrimporte(0) As Double

        'Se ha establecido el nodo Retencion?
        Private re As Boolean = False

        'Se ha establecido el nodo Traslado?
        Private tr As Boolean = False
#End Region

    End Class
#End Region

#Region "Interfaces"
    ''' <summary>
    ''' COM interface of IUnknown type declaring Nuevo with the same optional defaults as the class,
    ''' descuento included at -1.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface iComprobante30
        Sub Nuevo(ByVal fecha As Date, ByVal formaDePago As String, ByVal tipoDeComprobante As Comprobante30.opTipoDeComprobante, ByVal noCertificado As String, ByVal subTotal As Double, ByVal total As Double, Optional ByVal Moneda As String = "", Optional ByVal folio As String = "", Optional ByVal serie As String = "", Optional ByVal certificado As String = "", Optional ByVal condicionesDePago As String = "", Optional ByVal descuento As Double = -1, Optional ByVal motivodescuento As String = "", Optional ByVal metodoDePago As String = "", Optional ByVal TipoCambio As String = "")
    End Interface

    ''' <summary>
    ''' COM interface declaring the sixteen AgregarConcepto overloads together with Count and Read.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface iConceptos30
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos30.InstitucionEducativa30)
        Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos30.InstitucionEducativa30)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos30.InstitucionEducativa30)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InstitucionEducativa As Conceptos30.InstitucionEducativa30)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos30.InformacionAduanera30)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos30.CuentaPredial30)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal noIdentificacion As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)
        Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos30.InformacionAduanera30)
        Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos30.CuentaPredial30)
        Sub AgregarConcepto(ByVal noIdentificacion As String, ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos30.InformacionAduanera30)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos30.CuentaPredial30)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal unidad As String, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_InformacionAduanera As Conceptos30.InformacionAduanera30)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double, ByVal Nodo_CuentaPredial As Conceptos30.CuentaPredial30)
        Sub AgregarConcepto(ByVal cantidad As Double, ByVal descripcion As String, ByVal valorUnitario As Double, ByVal importe As Double)
        Function Count() As Integer
        Function Read(ByVal item As Integer) As Conceptos30.resConcepto
    End Interface

    ''' <summary>
    ''' COM interface for the issuer: Nuevo, EstablecerExpedidoEn and the Read and Value pair the
    ''' builders use.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface iEmisor30
        Sub Nuevo(ByVal rfc As String, ByVal nombre As String, ByVal calle As String, ByVal municipio As String, ByVal estado As String, ByVal pais As String, ByVal codigoPostal As String, Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "")
        Sub EstablecerExpedidoEn(ByVal Datos As Emisor30.ExpedidoEn30)
        Function Read() As Emisor30.ExpedidoEn30
        Function Value() As Boolean
    End Interface

    ''' <summary>
    ''' COM interface for the federal taxes: the two Agregar methods and the IsRead and IsReadAt
    ''' flags.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface iImpuestos30
        Sub AgregarImpuestosRetenidos(ByVal Impuesto As Impuestos30.opRetencion, ByVal Importe As Double)
        Sub AgregarImpuestosTrasladados(ByVal Impuesto As Impuestos30.opTraslado, ByVal Tasa As Double, ByVal Importe As Double)
        Function IsRead() As Boolean
        Function IsReadAt() As Boolean
    End Interface

    ''' <summary>
    ''' COM interface for the receiver, exposing only Nuevo.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface iReceptor30
        Sub Nuevo(ByVal rfc As String, ByVal pais As String, Optional ByVal nombre As String = "", Optional ByVal calle As String = "", Optional ByVal noExterior As String = "", Optional ByVal noInterior As String = "", Optional ByVal colonia As String = "", Optional ByVal localidad As String = "", Optional ByVal referencia As String = "", Optional ByVal municipio As String = "", Optional ByVal estado As String = "", Optional ByVal codigoPostal As String = "")
    End Interface
#End Region
End Class
