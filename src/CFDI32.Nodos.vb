Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Partial Public Class CFDI32

#Region "3.2"

#Region "Comprobante"

    ''' <summary>
    ''' Holds the attributes of the Comprobante node. Values are set only through Nuevo and read
    ''' back through read-only properties. Until Nuevo runs, numbers are -1 and strings are "".
    ''' The builders treat those as absent.
    ''' </summary>
    Public Class Comprobante32
        Implements iComprobante32
        Private vfolio As String = ""
        Private vserie As String = ""
        Private vfecha As Date
        Private vformaDePago As String = ""
        Private vnoCertificado As String = ""
        Private vcertificado As String = ""
        Private vcondicionesDePago As String = ""
        ''' <summary>
        ''' -1 marks a number as not given. The builders omit descuento and MontoFolioFiscalOrig
        ''' while they are -1.
        ''' </summary>
        Private vsubTotal As Double = -1
        Private vdescuento As Double = -1
        Private vmotivoDescuento As String = ""
        Private vTipoCambio As String = ""
        Private vMoneda As String = ""
        Private vtotal As Double = -1
        Private vmetodoDePago As String = ""
        ''' <summary>
        ''' -1 until Nuevo stores a value in the range 0 to 2.
        ''' </summary>
        Private vtipoDeComprobante As Integer = -1
        Private vLugarExpedicion As String = ""
        Private vNumCtaPago As String = ""
        Private vFolioFiscalOrig As String = ""
        ''' <summary>
        ''' Stays at the Date default if Nuevo is never called. The builders write it only when
        ''' it is later than 1/1/1991.
        ''' </summary>
        Private vFechaFolioFiscalOrig As Date
        Private vMontoFolioFiscalOrig As Double = -1

        ''' <summary>
        ''' Establece los datos correspondientes al nodo Comprobante 
        ''' </summary>
        ''' <param name="fecha">Campo obligatorio valor de tipo date/time </param>
        ''' <param name="formaDePago">Campo obigatorio</param>
        ''' <param name="subTotal">Campo obligatorio valor de tipo numérico</param>
        ''' <param name="tipoDeComprobante">valores permitidos 'egreso', 'ingreso' y 'traslado'</param>
        ''' <param name="noCertificado">Campo obligatorio de veinte caracteres</param>
        ''' <param name="certificado">Campo obligatorio</param>
        ''' <param name="metodoDePago">Campo obigatorio</param>
        ''' <param name="total">Campo obligatorio valor de tipo numérico</param>
        ''' <param name="LugarExpedicion">Campo obigatorio</param>
        ''' <param name="Moneda">Campo obligatorio si Moneda es establecido</param>
        ''' <param name="folio">Campo opcional</param>
        ''' <param name="serie">Campo opcional</param>
        ''' <param name="condicionesDePago">Campo opcional</param>
        ''' <param name="descuento">Campo opcional</param>
        ''' <param name="motivodescuento">Campo obigatorio si descuento es establecido</param>
        ''' <param name="NumCtaPago">Campo opcional</param>
        ''' <param name="FolioFiscalOrig">Campo obigatorio si MontoFolioFiscalOrig es establecido</param>
        ''' <param name="FechaFolioFiscalOrig">Campo opcional</param>
        ''' <param name="MontoFolioFiscalOrig">Campo obigatorio si FolioFiscalOrig es establecido</param>
        Public Sub Nuevo(ByVal fecha As Date, _
                      ByVal formaDePago As String, _
                      ByVal tipoDeComprobante As opTipoDeComprobante, _
                      ByVal noCertificado As String, _
                      ByVal certificado As String, _
                      ByVal subTotal As Double, _
                      ByVal total As Double, _
                      ByVal metodoDePago As String, _
                      ByVal LugarExpedicion As String, _
                      Optional ByVal folio As String = "", _
                      Optional ByVal serie As String = "", _
                      Optional ByVal FolioFiscalOrig As String = "", _
                      Optional ByVal FechaFolioFiscalOrig As Date = #1/1/1991#, _
                      Optional ByVal MontoFolioFiscalOrig As Double = -1, _
                      Optional ByVal Moneda As String = "", _
                      Optional ByVal TipoCambio As String = "", _
                      Optional ByVal NumCtaPago As String = "", _
                      Optional ByVal condicionesDePago As String = "", _
                      Optional ByVal descuento As Double = -1, _
                      Optional ByVal motivodescuento As String = "") Implements iComprobante32.Nuevo
            ' An omitted folio or serie stays "" and is left out of the XML. Neither appears
            ' in the original string.
            vfolio = FiltroCadena(folio, 2)
            vserie = FiltroCadena(serie, 1)
            If IsDate(fecha) Then
                vfecha = fecha
            Else : Throw New System.ArgumentException("Error 2103: El campo fecha debe contener un dato de tipo date/time")
            End If
            ' Each required-string check runs on the filtered value. A string that becomes
            ' empty after FiltroCadena is rejected even if the raw input was not empty.
            If FiltroCadena(formaDePago, 1).Length >= 1 Then
                vformaDePago = FiltroCadena(formaDePago, 1)
            Else : Throw New System.ArgumentException("Error 2107: El campo formaDePago del Comprobante debe contener como mínimo un caracter")
            End If
            ' After filtering with mode 2, the certificate number must be exactly 20
            ' characters. This is stricter than verificarComprobante, which only requires it
            ' to be non-empty.
            If FiltroCadena(noCertificado, 2).Length = 20 Then
                vnoCertificado = FiltroCadena(noCertificado, 2)
            Else : Throw New System.ArgumentException("Error 2108: El campo noCertificado del Comprobante debe contener como veinte caracteres")
            End If
            ' certificado is not checked. An empty value leaves the certificado attribute out
            ' of the XML.
            vcertificado = FiltroCadena(certificado, 1)
            vcondicionesDePago = FiltroCadena(condicionesDePago, 1)
            If IsNumeric(subTotal) Then
                ' FormatNumber rounds to 6 decimals, and the resulting text is converted back
                ' to Double. For example, 10.1234567 is stored as 10.123457.
                vsubTotal = FormatNumber(subTotal, 6)
            Else : Throw New System.ArgumentException("Error 2111: El campo subTotal del Comprobante debe contener caracteres de tipo numéricos")
            End If
            ' The default -1 survives the rounding as -1, so an omitted discount is still
            ' recognised as absent.
            vdescuento = FormatNumber(descuento, 6)
            vmotivoDescuento = FiltroCadena(motivodescuento, 1)
            vTipoCambio = FiltroCadena(TipoCambio, 1)
            ' Moneda and TipoCambio are stored independently, and each is written only when
            ' non-empty.
            vMoneda = FiltroCadena(Moneda, 1)
            If IsNumeric(total) Then
                vtotal = FormatNumber(total, 6)
            Else : Throw New System.ArgumentException("Error 2116: El campo total del Comprobante debe contener caracteres de tipo numéricos")
            End If
            If FiltroCadena(metodoDePago, 1).Length >= 1 Then
                vmetodoDePago = FiltroCadena(metodoDePago, 1)
            Else : Throw New System.ArgumentException("Error 2119: El campo metodoDePago del Comprobante debe contener como mínimo un caracter")
            End If
            ' 0, 1 and 2 are ingreso, egreso and traslado, in the declaration order of
            ' opTipoDeComprobante.
            If tipoDeComprobante > 2 Or tipoDeComprobante < 0 Then
                Throw New System.ArgumentException("Error 2118: El campo tipoDeComprobante del Comprobante debe comprender entre la opcion 'egreso', 'ingreso' y 'traslado'")
            Else : vtipoDeComprobante = tipoDeComprobante
            End If
            If FiltroCadena(LugarExpedicion, 1).Length >= 1 Then
                vLugarExpedicion = FiltroCadena(LugarExpedicion, 1)
            Else : Throw New System.ArgumentException("Error 2120: El campo LugarExpedicion del Comprobante debe contener como mínimo un caracter")
            End If
            ' NumCtaPago and FolioFiscalOrig are optional and written only when non-empty.
            vNumCtaPago = FiltroCadena(NumCtaPago, 1)
            vFolioFiscalOrig = FiltroCadena(FolioFiscalOrig, 1)
            ' Stored as given. The default #1/1/1991# is what the builders test for to decide
            ' that no date was supplied.
            vFechaFolioFiscalOrig = FechaFolioFiscalOrig
            ' -1 stays -1 after rounding, which keeps the absent marker.
            vMontoFolioFiscalOrig = FormatNumber(MontoFolioFiscalOrig, 6)
        End Sub

        ''' <summary>
        ''' Almacena los datos relacionados al nodo Comprobante
        ''' </summary>
        Enum opTipoDeComprobante
            ''' <summary>
            ''' The member names are written verbatim as tipoDeComprobante. Their order gives
            ''' the values 0 to 2 that Nuevo checks.
            ''' </summary>
            ingreso
            egreso
            traslado
        End Enum

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo LugarExpedicion
        ''' </summary>
        Public ReadOnly Property LugarExpedicion() As String
            Get
                Return vLugarExpedicion
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo NumCtaPago
        ''' </summary>
        Public ReadOnly Property NumCtaPago() As String
            Get
                Return vNumCtaPago
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo FolioFiscalOrig
        ''' </summary>
        Public ReadOnly Property FolioFiscalOrig() As String
            Get
                Return vFolioFiscalOrig
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo Date/Time almacenado en el atributo FechaFolioFiscalOrig
        ''' </summary>
        Public ReadOnly Property FechaFolioFiscalOrig() As Date
            Get
                Return vFechaFolioFiscalOrig
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo Double almacenado en el atributo MontoFolioFiscalOrig
        ''' </summary>
        Public ReadOnly Property MontoFolioFiscalOrig() As Double
            Get
                Return vMontoFolioFiscalOrig
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo folio
        ''' </summary>
        Public ReadOnly Property folio() As String
            Get
                Return vfolio
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo serie
        ''' </summary>
        Public ReadOnly Property serie() As String
            Get
                Return vserie
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo Date/Time almacenado en el atributo fecha
        ''' </summary>
        Public ReadOnly Property fecha() As Date
            Get
                Return vfecha
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo formaDePago
        ''' </summary>
        Public ReadOnly Property formaDePago() As String
            Get
                Return vformaDePago
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo noCertificado
        ''' </summary>
        Public ReadOnly Property noCertificado() As String
            Get
                Return vnoCertificado
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo certificado
        ''' </summary>
        Public ReadOnly Property certificado() As String
            Get
                Return vcertificado
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo condicionesDePago
        ''' </summary>
        Public ReadOnly Property condicionesDePago() As String
            Get
                Return vcondicionesDePago
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo Double almacenado en el atributo subTotal
        ''' </summary>
        Public ReadOnly Property subTotal() As Double
            Get
                Return vsubTotal
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo Double almacenado en el atributo descuento
        ''' </summary>
        Public ReadOnly Property descuento() As Double
            Get
                Return vdescuento
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo motivoDescuento
        ''' </summary>
        Public ReadOnly Property motivoDescuento() As String
            Get
                Return vmotivoDescuento
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo TipoCambio
        ''' </summary>
        Public ReadOnly Property TipoCambio() As String
            Get
                Return vTipoCambio
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo Moneda
        ''' </summary>
        Public ReadOnly Property Moneda() As String
            Get
                Return vMoneda
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo Double almacenado en el atributo total
        ''' </summary>
        Public ReadOnly Property total() As Double
            Get
                Return vtotal
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo metodoDePago
        ''' </summary>
        Public ReadOnly Property metodoDePago() As String
            Get
                Return vmetodoDePago
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo opTipoDeComprobante almacenado en el atributo tipoDeComprobante
        ''' </summary>
        Public ReadOnly Property tipoDeComprobante() As opTipoDeComprobante
            Get
                Return vtipoDeComprobante
            End Get
        End Property

    End Class

#End Region

#Region "Emisor"

    ''' <summary>
    ''' Holds the issuer: rfc, nombre, the required regime list and two optional addresses. Each
    ''' address has a flag that is set only when the address was accepted.
    ''' </summary>
    Public Class Emisor32
        Implements iEmisor32

        Private vrfc As String = ""
        Private vnombre As String = ""
        ''' <summary>
        ''' ex tracks ExpedidoEn and df tracks DomicilioFiscal. While a flag is False, the
        ''' builders ignore the stored address.
        ''' </summary>
        Private ex As Boolean = False
        Private df As Boolean = False
        Private vDomicilioFiscal As DomicilioFiscal32
        Private vExpedidoEn As ExpedidoEn32
        Private vRegimenFiscal As RegimenFiscal32

        ''' <summary>
        ''' Establece los datos correspondientes al nodo Emisor 
        ''' </summary>
        ''' <param name="rfc">Campo obligatorio de doce a trece caracteres</param>
        ''' <param name="nombre">Campo Obligatorio</param>
        ''' <param name="RegimenFiscal">Campo Obligatorio</param>
        Public Sub Nuevo(ByVal rfc As String, ByVal RegimenFiscal As Emisor32.RegimenFiscal32, Optional ByVal nombre As String = "") Implements iEmisor32.Nuevo
            ' The rfc is uppercased before filtering. Only 12 or 13 characters are accepted
            ' after that.
            If FiltroCadena(rfc.ToUpper, 0).Length = 12 Or FiltroCadena(rfc.ToUpper, 0).Length = 13 Then
                Me.vrfc = FiltroCadena(rfc.ToUpper, 0)
            Else : Throw New System.ArgumentException("Error 2201: El campo rfc del Emisor debe contener como mínimo doce caracteres")
            End If
            ' Although optional in the signature, an empty nombre throws 2202. In practice a
            ' name is always required.
            If FiltroCadena(nombre, 1).Length >= 1 Then
                vnombre = FiltroCadena(nombre, 1)
            Else : Throw New System.ArgumentException("Error 2202: El campo nombre del Emisor debe contener como mínimo un caracter")
            End If
            ' Length > 1 because slot 0 is a placeholder, so this means at least one
            ' AgregarRegimen call. The object is kept by reference, so regimes added to it
            ' later also appear in the output.
            If RegimenFiscal.Regimen.Length > 1 Then
                vRegimenFiscal = RegimenFiscal
            Else : Throw New System.ArgumentException("Error 2203: El emisor debe contener como mínimo un regimen fiscal")
            End If
        End Sub

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo rfc
        ''' </summary>
        Public ReadOnly Property rfc() As String
            Get
                Return vrfc
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo nombre
        ''' </summary>
        Public ReadOnly Property nombre() As String
            Get
                Return vnombre
            End Get
        End Property

        ''' <summary>
        ''' Establece los datos correspondientes al nodo ExpedidoEn
        ''' </summary>
        Public Sub EstablecerExpedidoEn(ByVal Datos As ExpedidoEn32) Implements iEmisor32.EstablecerExpedidoEn
            ' Only pais is checked. On failure the flag is cleared, so any earlier ExpedidoEn
            ' is no longer written even though it stays stored.
            If Not Datos.pais.Length < 1 Then
                ex = True
                vExpedidoEn = Datos
            Else
                ex = False
                Throw New System.ArgumentException("Error 2211: El campo pais de ExpedidoEn debe contener como mínimo un caracter")
            End If
        End Sub

        ''' <summary>
        ''' Establece los datos correspondientes al nodo DomicilioFiscal
        ''' </summary>
        ''' <param name="Datos">Recibe los siguientes datos: pais, calle, municipio, estado, codigoPostal y colonia</param>
        Public Sub EstablecerDomicilioFiscal(ByVal Datos As DomicilioFiscal32) Implements iEmisor32.EstablecerDomicilioFiscal
            ' DomicilioFiscal32.Nuevo already enforces these fields. The test fails only for
            ' an instance whose Nuevo never ran or threw, leaving its fields at "".
            If Datos.pais.Length >= 1 And _
               Datos.calle.Length >= 1 And _
               Datos.estado.Length >= 1 And _
               Datos.municipio.Length >= 1 And _
               Datos.codigoPostal.Length >= 1 Then
                df = True
                vDomicilioFiscal = Datos
            Else
                df = False
                Throw New System.ArgumentException("Error 2291: El campos obligatorios del Domicilio Fiscal no se han establecido")
            End If
        End Sub
        ''' <summary>
        ''' Retorna el valor de tipo Boolean que indica si el nodo ExpedidoEn ha sido creado
        ''' </summary>
        Public Function Value() As Boolean Implements iEmisor32.Value
            Return ex
        End Function

        ''' <summary>
        ''' Retorna el valor de tipo Boolean que indica si el nodo DomicilioFiscal ha sido creado
        ''' </summary>
        Public Function ValueAt() As Boolean Implements iEmisor32.ValueAt
            Return df
        End Function

        ''' <summary>
        ''' Retorna un arreglo que almacena los datos del nodo ExpedidoEn.Use el método Value() para confirmar si el nodo ha sido establecido
        ''' </summary>
        Public Function Read() As ExpedidoEn32 Implements iEmisor32.Read
            Return vExpedidoEn
        End Function

        ''' <summary>
        ''' Retorna un arrelgo que almacena los datos del nodo DomicilioFiscal. Use el método ValueAt() para confirmar si el nodo ha sido establecido
        ''' </summary>
        Public Function ReadAt() As DomicilioFiscal32 Implements iEmisor32.ReadAt
            Return vDomicilioFiscal
        End Function

        ''' <summary>
        ''' Retorna un arrelgo que almacena los datos del nodo RegimenFiscal
        ''' </summary>
        Public Function ReadValue() As RegimenFiscal32 Implements iEmisor32.ReadValue
            Return vRegimenFiscal
        End Function

        ''' <summary>
        ''' Address type for the issuer's fiscal domicile. Five fields are required and the rest
        ''' are optional. Values are set only through Nuevo.
        ''' </summary>
        Public Class DomicilioFiscal32
            Implements iDomicilioFiscal32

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
            ''' Establece los datos correspondientes al nodo DomicilioFiscal 
            ''' </summary>
            ''' <param name="calle">Campo obligatorio</param>
            ''' <param name="noExterior">Campo opcional</param>
            ''' <param name="noInterior">Campo opcional</param>
            ''' <param name="colonia">Campo opcional</param>
            ''' <param name="localidad">Campo opcional</param>
            ''' <param name="referencia">Campo opcional</param>
            ''' <param name="municipio">Campo obligatorio</param>
            ''' <param name="estado">Campo obligatorio</param>
            ''' <param name="pais">Campo obligatorio</param>
            ''' <param name="codigoPostal">Campo obligatorio de cinco caracteres numericos</param>
            Public Sub Nuevo(ByVal calle As String, _
                          ByVal municipio As String, _
                          ByVal estado As String, _
                          ByVal pais As String, _
                          ByVal codigoPostal As String, _
                          Optional ByVal noExterior As String = "", _
                          Optional ByVal noInterior As String = "", _
                          Optional ByVal colonia As String = "", _
                          Optional ByVal localidad As String = "", _
                          Optional ByVal referencia As String = "") Implements iDomicilioFiscal32.Nuevo
                ' The required fields are checked in parameter order, so the first missing one
                ' decides the error code.
                If FiltroCadena(calle, 1).Length >= 1 Then
                    vcalle = FiltroCadena(calle, 1)
                Else : Throw New System.ArgumentException("Error 2203: El campo calle del Emisor debe contener como mínimo un caracter")
                End If
                vnoExterior = FiltroCadena(noExterior, 1)
                vnoInterior = FiltroCadena(noInterior, 1)
                vcolonia = FiltroCadena(colonia, 1)
                vlocalidad = FiltroCadena(localidad, 1)
                vreferencia = FiltroCadena(referencia, 1)
                If FiltroCadena(municipio, 1).Length >= 1 Then
                    vmunicipio = FiltroCadena(municipio, 1)
                Else : Throw New System.ArgumentException("Error 2209: El campo municipio del Emisor debe contener como mínimo un caracter")
                End If
                If FiltroCadena(estado, 1).Length >= 1 Then
                    vestado = FiltroCadena(estado, 1)
                Else : Throw New System.ArgumentException("Error 2210: El campo estado del Emisor debe contener como mínimo un caracter")
                End If
                If FiltroCadena(pais, 1).Length >= 1 Then
                    vpais = FiltroCadena(pais, 1)
                Else : Throw New System.ArgumentException("Error 2211: El campo pais del Emisor debe contener como mínimo un caracter")
                End If
                ' After filtering with mode 2, the postal code must be exactly 5 characters.
                If FiltroCadena(codigoPostal, 2).Length = 5 Then
                    vcodigoPostal = FiltroCadena(codigoPostal, 2)
                Else : Throw New System.ArgumentException("Error 2212: El campo codigoPostal del Emisor debe contener cinco caracteres numéricos")
                End If
            End Sub

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo calle
            ''' </summary>
            Public ReadOnly Property calle() As String
                Get
                    Return vcalle
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo noExterior
            ''' </summary>
            Public ReadOnly Property noExterior() As String
                Get
                    Return vnoExterior
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo noInterior
            ''' </summary>
            Public ReadOnly Property noInterior() As String
                Get
                    Return vnoInterior
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo colonia
            ''' </summary>
            Public ReadOnly Property colonia() As String
                Get
                    Return vcolonia
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo localidad
            ''' </summary>
            Public ReadOnly Property localidad() As String
                Get
                    Return vlocalidad
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo referencia
            ''' </summary>
            Public ReadOnly Property referencia() As String
                Get
                    Return vreferencia
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo municipio
            ''' </summary>
            Public ReadOnly Property municipio() As String
                Get
                    Return vmunicipio
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo estado
            ''' </summary>
            Public ReadOnly Property estado() As String
                Get
                    Return vestado
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo pais
            ''' </summary>
            Public ReadOnly Property pais() As String
                Get
                    Return vpais
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo codigoPostal
            ''' </summary>
            Public ReadOnly Property codigoPostal() As String
                Get
                    Return vcodigoPostal
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Address where the invoice is issued. Only pais is required, and every other field is
        ''' written only when non-empty.
        ''' </summary>
        Public Class ExpedidoEn32
            Implements iExpedidoEn32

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
            ''' Establece los datos correspondientes al nodo ExpedidoEn para determinar la dirección del local donde se expide el comprobante cuando se trata 
            ''' de un domicilio diferente al del emisor.
            ''' </summary>
            ''' <param name="calle">Campo opcional</param>
            ''' <param name="noExterior">Campo opcional</param>
            ''' <param name="noInterior">Campo opcional</param>
            ''' <param name="colonia">Campo opcional</param>
            ''' <param name="localidad">Campo opcional</param>
            ''' <param name="referencia">Campo opcional</param>
            ''' <param name="municipio">Campo opcional.Se recomienda que en municipio se registre la clave del INEGI</param>
            ''' <param name="estado">Campo opcional.Se recomienda que en estado se registre la clave del INEGI</param>
            ''' <param name="pais">Campo obligatorio para México se registra la clave MEX</param>
            ''' <param name="codigoPostal">Campo opcional</param>
            Public Sub Nuevo(ByVal pais As String, _
                             Optional ByVal calle As String = "", _
                             Optional ByVal noExterior As String = "", _
                             Optional ByVal noInterior As String = "", _
                             Optional ByVal colonia As String = "", _
                             Optional ByVal localidad As String = "", _
                             Optional ByVal referencia As String = "", _
                             Optional ByVal municipio As String = "", _
                             Optional ByVal estado As String = "", _
                          Optional ByVal codigoPostal As String = "") _
                             Implements iExpedidoEn32.Nuevo
                vcalle = FiltroCadena(calle, 1)
                vnoExterior = FiltroCadena(noExterior, 1)
                vnoInterior = FiltroCadena(noInterior, 1)
                vcolonia = FiltroCadena(colonia, 1)
                vlocalidad = FiltroCadena(localidad, 1)
                vreferencia = FiltroCadena(referencia, 1)
                vmunicipio = FiltroCadena(municipio, 1)
                vestado = FiltroCadena(estado, 1)
                If Not FiltroCadena(pais, 1).Length < 1 Then
                    vpais = FiltroCadena(pais, 1)
                Else
                    Throw New System.ArgumentException("Error 2221: El campo pais de ExpedidoEn debe contener como mínimo un caracter")
                End If
                ' Unlike DomicilioFiscal32, the postal code here has no length rule. Any
                ' filtered value, including "", is accepted.
                vcodigoPostal = FiltroCadena(codigoPostal, 2)
            End Sub

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo calle
            ''' </summary>
            Public ReadOnly Property calle() As String
                Get
                    Return vcalle
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo noExterior
            ''' </summary>
            Public ReadOnly Property noExterior() As String
                Get
                    Return vnoExterior
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo noInterior
            ''' </summary>
            Public ReadOnly Property noInterior() As String
                Get
                    Return vnoInterior
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo colonia
            ''' </summary>
            Public ReadOnly Property colonia() As String
                Get
                    Return vcolonia
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo localidad
            ''' </summary>
            Public ReadOnly Property localidad() As String
                Get
                    Return vlocalidad
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo referencia
            ''' </summary>
            Public ReadOnly Property referencia() As String
                Get
                    Return vreferencia
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo municipio
            ''' </summary>
            Public ReadOnly Property municipio() As String
                Get
                    Return vmunicipio
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo estado
            ''' </summary>
            Public ReadOnly Property estado() As String
                Get
                    Return vestado
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo pais
            ''' </summary>
            Public ReadOnly Property pais() As String
                Get
                    Return vpais
                End Get
            End Property

            ''' <summary>
            ''' Retorna el dato de tipo String almacenado en el atributo codigoPostal
            ''' </summary>
            Public ReadOnly Property codigoPostal() As String
                Get
                    Return vcodigoPostal
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Ordered list of regime names. Slot 0 of the array is never used, so after two
        ''' additions Length is 3 and the entries are at 1 and 2.
        ''' </summary>
        Public Class RegimenFiscal32
            Implements iRegimenFiscal32

            Private vRegimen(0) As String

            ''' <summary>
            ''' Agrega al nodo RegimenFiscal un dato de tipo String
            ''' </summary>
            ''' <param name="Regimen">Campo obligatorio</param>
            Public Sub AgregarRegimen(ByVal Regimen As String) Implements iRegimenFiscal32.AgregarRegimen
                If Not FiltroCadena(Regimen, 1).Length < 1 Then
                    ' The new slot takes the current Length as its index. Growing from Length
                    ' 1 gives index 1 and Length 2.
                    Dim Indice As Integer = vRegimen.Length
                    ReDim Preserve vRegimen(Indice)
                    vRegimen(Indice) = FiltroCadena(Regimen, 1)
                Else
                    Throw New System.ArgumentException("Error 2901: El campo Regimen del Emisor debe contener como mínimo un caracter")
                End If
            End Sub

            ''' <summary>
            ''' Retorna el dato de tipo array String almacenado en el atributo Regimen
            ''' </summary>
            Public ReadOnly Property Regimen() As String()
                Get
                    Return vRegimen
                End Get
            End Property
        End Class
    End Class

#End Region

#Region "Receptor"

    ''' <summary>
    ''' Holds the recipient: rfc, an optional name and an optional Domicilio.
    ''' </summary>
    Public Class Receptor32
        Implements iReceptor32

        Private vrfc As String = ""
        Private vnombre As String = ""
        ''' <summary>
        ''' Starts False, so without a successful EstablecerDomicilio no Domicilio element is
        ''' written.
        ''' </summary>
        Private dm As Boolean
        Private vDomicilio As Domicilio32

        ''' <summary>
        ''' Establece los datos correspondientes al nodo Receptor
        ''' </summary>
        ''' <param name="rfc">Campo obligatorio Valor con un mínimo de doce caracteres</param>
        ''' <param name="nombre">Campo Opcional</param>
        Public Sub Nuevo(ByVal rfc As String, Optional ByVal nombre As String = "") Implements iReceptor32.Nuevo
            ' The same rule as for the issuer: uppercased, then 12 or 13 characters after
            ' filtering.
            If FiltroCadena(rfc.ToUpper, 0).Length = 12 Or FiltroCadena(rfc.ToUpper, 0).Length = 13 Then
                Me.vrfc = FiltroCadena(rfc.ToUpper, 0)
            Else : Throw New System.ArgumentException("Error 2301: El campo rfc del Receptor debe contener como mínimo doce caracteres")
            End If
            ' The name is optional, and an empty one is left out of both outputs.
            vnombre = FiltroCadena(nombre, 1)
        End Sub

        ''' <summary>
        ''' Establece los datos correspondientes al nodo Domicilio 
        ''' </summary>
        ''' <param name="Datos">Variable que recibe los siguientes campos: pais, calle, noExterior, noInterior, colonia, localidad, referencia, municipio, estado y codigoPostal</param>
        Public Sub EstablecerDomicilio(ByVal Datos As Receptor32.Domicilio32) Implements iReceptor32.EstablecerDomicilio
            ' Only pais is checked. A Domicilio32 whose Nuevo never ran has an empty pais and
            ' is rejected here.
            If Not Datos.pais.Length < 1 Then
                dm = True
                vDomicilio = Datos
            Else
                dm = False
                Throw New System.ArgumentException("Error 2211: El campo pais del Receptor debe contener como mínimo un caracter")
            End If
        End Sub

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo rfc
        ''' </summary>
        Public ReadOnly Property rfc() As String
            Get
                Return vrfc
            End Get
        End Property

        ''' <summary>
        ''' Retorna el dato de tipo String almacenado en el atributo nombre
        ''' </summary>
        Public ReadOnly Property nombre() As String
            Get
                Return vnombre
            End Get
        End Property

        ''' <summary>
        ''' Retorna el valor de tipo Boolean que indica si el nodo Domicilio ha sido creado
        ''' </summary>
        Public Function Value() As Boolean Implements iReceptor32.Value
            Return dm
        End Function

        ''' <summary>
        '''  Retorna un arreglo que almacena los datos del nodo Domicilio.Use el método Value() para confirmar si el nodo ha sido establecido
        ''' </summary>
        Public Function Read() As Domicilio32 Implements iReceptor32.Read
            Return vDomicilio
        End Function
        ''' <summary>
        ''' Recipient address. Only pais is required, and codigoPostal has no length rule.
        ''' </summary>
        Public Class Domicilio32
            Implements iDomicilio32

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
            ''' Establece los datos correspondientes al nodo Domicilio
            ''' </summary>
            ''' <param name="calle">Campo opcional</param>
            ''' <param name="noExterior">Campo opcional</param>
            ''' <param name="noInterior">Campo opcional</param>
            ''' <param name="colonia">Campo opcional</param>
            ''' <param name="localidad">Campo opcional</param>
            ''' <param name="referencia">Campo opcional</param>
            ''' <param name="municipio">Campo opcional. Se recomienda que en municipio se registre la clave del INEGI</param>
            ''' <param name="estado">Campo opcional. Se recomienda que en estado se registre la clave del INEGI</param>
            ''' <param name="pais">Campo obligatorio. Considerar que México tiene la clave MEX</param>
            ''' <param name="codigoPostal">Campo opcional</param>
            Public Sub Nuevo(ByVal pais As String, _
                             Optional ByVal calle As String = "", _
                             Optional ByVal noExterior As String = "", _
                             Optional ByVal noInterior As String = "", _
                             Optional ByVal colonia As String = "", _
                             Optional ByVal localidad As String = "", _
                             Optional ByVal referencia As String = "", _
                             Optional ByVal municipio As String = "", _
                             Optional ByVal estado As String = "", _
                             Optional ByVal codigoPostal As String = "") Implements iDomicilio32.Nuevo
                vcalle = FiltroCadena(calle, 1)
                vnoExterior = FiltroCadena(noExterior, 1)
                vnoInterior = FiltroCadena(noInterior, 1)
                vcolonia = FiltroCadena(colonia, 1)
                vlocalidad = FiltroCadena(localidad, 1)
                vreferencia = FiltroCadena(referencia, 1)
                vmunicipio = FiltroCadena(municipio, 1)
                vestado = FiltroCadena(estado, 1)
                If Not FiltroCadena(pais, 1).Length < 1 Then
                    vpais = FiltroCadena(pais, 1)
                Else
                    Throw New System.ArgumentException("Error 2311: El campo pais del Receptor debe contener como mínimo un caracter")
                End If
                vcodigoPostal = FiltroCadena(codigoPostal, 2)
            End Sub

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo calle
            ''' </summary>
            Public ReadOnly Property calle() As String
                Get
                    Return vcalle
                End Get
            End Property

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo noExterior
            ''' </summary>
            Public ReadOnly Property noExterior() As String
                Get
                    Return vnoExterior
                End Get
            End Property

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo noInterior
            ''' </summary>
            Public ReadOnly Property noInterior() As String
                Get
                    Return vnoInterior
                End Get
            End Property

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo colonia
            ''' </summary>
            Public ReadOnly Property colonia() As String
                Get
                    Return vcolonia
                End Get
            End Property

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo localidad
            ''' </summary>
            Public ReadOnly Property localidad() As String
                Get
                    Return vlocalidad
                End Get
            End Property

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo referencia
            ''' </summary>
            Public ReadOnly Property referencia() As String
                Get
                    Return vreferencia
                End Get
            End Property

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo municipio
            ''' </summary>
            Public ReadOnly Property municipio() As String
                Get
                    Return vmunicipio
                End Get
            End Property

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo estado
            ''' </summary>
            Public ReadOnly Property estado() As String
                Get
                    Return vestado
                End Get
            End Property

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo pais
            ''' </summary>
            Public ReadOnly Property pais() As String
                Get
                    Return vpais
                End Get
            End Property

            ''' <summary>
            '''  Retorna el dato de tipo String almacenado en el atributo codigoPostal
            ''' </summary>
            Public ReadOnly Property codigoPostal() As String
                Get
                    Return vcodigoPostal
                End Get
            End Property
        End Class
    End Class

#End Region

#Region "Conceptos"

    ''' <summary>
    ''' Holds the concepts as resConcepto structures in insertion order. A structure is a value
    ''' type, so Read returns a copy, and changing that copy does not change the stored concept.
    ''' </summary>
    Public Class Conceptos32
        Implements iConceptos32

        Private index As ArrayList = New ArrayList

        ''' <summary>
        ''' ia, cp and iedu choose which child node the builders emit. Each overload sets at
        ''' most one of them. Overloads without a school node leave iedu at its default of
        ''' False.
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
            Public InformacionAduanera As InformacionAduanera32
            Public CuentaPredial As CuentaPredial32
            Public InstitucionEducativa As InstitucionEducativa32
        End Structure

        ''' <summary>
        ''' Establece los datos que conforman al nodo Concepto
        ''' </summary>
        ''' <param name="cantidad">Campo obligatorio</param>
        ''' <param name="unidad">Campo obligatorio</param>
        ''' <param name="noIdentificacion">Campo opcional</param>
        ''' <param name="descripcion">Campo obligatorio</param>
        ''' <param name="valorUnitario">Campo obligatorio</param>
        ''' <param name="importe">Campo opcional</param>
        ''' <param name="Nodo_InstitucionEducativa">Establece el nodo InstitucionEducativa</param>
        ''' <remarks>Recibe una objeto creado de la clase InstitucionEducativa32 para generar el nodo</remarks>
        Public Sub AgregarConcepto(ByVal cantidad As Double, _
                                   ByVal unidad As String, _
                                   ByVal noIdentificacion As String, _
                                   ByVal descripcion As String, _
                                   ByVal valorUnitario As Double, _
                                   ByVal importe As Double, _
                                   ByVal Nodo_InstitucionEducativa As InstitucionEducativa32) Implements iConceptos32.AgregarConcepto
            ' Every overload requires cantidad greater than 0 and a non-empty descripcion.
            ' unidad, valorUnitario and importe are not checked, so empty or zero values are
            ' written as they are.
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim registro As resConcepto = New resConcepto
                    ' The numbers are rounded to 6 decimals, the same as the Comprobante
                    ' amounts.
                    registro.cantidad = FormatNumber(cantidad, 6)
                    registro.unidad = FiltroCadena(unidad, 1)
                    registro.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    registro.descripcion = FiltroCadena(descripcion, 1)
                    registro.valorUnitario = FormatNumber(valorUnitario, 6)
                    registro.importe = FormatNumber(importe, 6)
                    registro.InformacionAduanera = Nothing
                    registro.ia = False
                    registro.CuentaPredial = Nothing
                    registro.cp = False
                    ' The node is kept by reference. A later Nuevo on the same
                    ' InstitucionEducativa32 changes what this concept writes.
                    registro.InstitucionEducativa = Nodo_InstitucionEducativa
                    registro.iedu = True
                    index.Add(registro)
                Else : Throw New System.ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else : Throw New System.ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Establece los datos que conforman al nodo Concepto
        ''' </summary>
        ''' <param name="cantidad">Campo obligatorio</param>
        ''' <param name="unidad">Campo obligatorio</param>
        ''' <param name="descripcion">Campo obligatorio</param>
        ''' <param name="valorUnitario">Campo obligatorio</param>
        ''' <param name="importe">Campo opcional</param>
        ''' <param name="Nodo_InstitucionEducativa">Establece los valores del nodo InstitucionEducativa</param>
        ''' <remarks>Recibe una objeto creado de la clase InstitucionEducativa32 para generar el nodo</remarks>
        Public Sub AgregarConcepto(ByVal cantidad As Double, _
                                   ByVal unidad As String, _
                                   ByVal descripcion As String, _
                                   ByVal valorUnitario As Double, _
                                   ByVal importe As Double, _
                                   ByVal Nodo_InstitucionEducativa As InstitucionEducativa32) Implements iConceptos32.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim registro As resConcepto = New resConcepto
                    registro.cantidad = FormatNumber(cantidad, 6)
                    registro.unidad = FiltroCadena(unidad, 1)
                    ' Overloads without noIdentificacion store "", so the attribute is
                    ' omitted.
                    registro.noIdentificacion = ""
                    registro.descripcion = FiltroCadena(descripcion, 1)
                    registro.valorUnitario = FormatNumber(valorUnitario, 6)
                    registro.importe = FormatNumber(importe, 6)
                    registro.InformacionAduanera = Nothing
                    registro.ia = False
                    registro.CuentaPredial = Nothing
                    registro.cp = False
                    registro.InstitucionEducativa = Nodo_InstitucionEducativa
                    registro.iedu = True
                    index.Add(registro)
                Else : Throw New System.ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else : Throw New System.ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Establece los datos que conforman al nodo Concepto
        ''' </summary>
        ''' <param name="cantidad">Campo obligatorio</param>
        ''' <param name="unidad">Campo obligatorio</param>
        ''' <param name="noIdentificacion">Campo opcional</param>
        ''' <param name="descripcion">Campo obligatorio</param>
        ''' <param name="valorUnitario">Campo obligatorio</param>
        ''' <param name="importe">Campo opcional</param>
        ''' <param name="Nodo_InformacionAduanera">Establece los valores del nodo InformacionAduanera</param>
        ''' <remarks>Recibe una objeto creado de la clase InformacionAduanera32 para generar el nodo</remarks>
        Public Sub AgregarConcepto(ByVal cantidad As Double, _
                                   ByVal unidad As String, _
                                   ByVal noIdentificacion As String, _
                                   ByVal descripcion As String, _
                                   ByVal valorUnitario As Double, _
                                   ByVal importe As Double, _
                                   ByVal Nodo_InformacionAduanera As InformacionAduanera32) Implements iConceptos32.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim registro As resConcepto = New resConcepto
                    registro.cantidad = FormatNumber(cantidad, 6)
                    registro.unidad = FiltroCadena(unidad, 1)
                    registro.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    registro.descripcion = FiltroCadena(descripcion, 1)
                    registro.valorUnitario = FormatNumber(valorUnitario, 6)
                    registro.importe = FormatNumber(importe, 6)
                    ' The InformacionAduanera32 is kept by reference. Pedimentos added to it
                    ' after this call are included too.
                    registro.InformacionAduanera = Nodo_InformacionAduanera
                    registro.ia = True
                    registro.CuentaPredial = Nothing
                    registro.cp = False
                    index.Add(registro)
                Else : Throw New System.ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else : Throw New System.ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Establece los datos que conforman al nodo Concepto
        ''' </summary>
        ''' <param name="cantidad">Campo obligatorio</param>
        ''' <param name="unidad">Campo obligatorio</param>
        ''' <param name="noIdentificacion">Campo opcional</param>
        ''' <param name="descripcion">Campo obligatorio</param>
        ''' <param name="valorUnitario">Campo obligatorio</param>
        ''' <param name="importe">Campo opcional</param>
        ''' <param name="Nodo_CuentaPredial">Establece los valores del nodo CuentaPredial</param>
        ''' <remarks>Recibe una objeto creado de la clase CuentaPredial32 para generar el nodo</remarks>
        Public Sub AgregarConcepto(ByVal cantidad As Double, _
                                   ByVal unidad As String, _
                                   ByVal noIdentificacion As String, _
                                   ByVal descripcion As String, _
                                   ByVal valorUnitario As Double, _
                                   ByVal importe As Double, _
                                   ByVal Nodo_CuentaPredial As CuentaPredial32) Implements iConceptos32.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim registro As resConcepto = New resConcepto
                    registro.cantidad = FormatNumber(cantidad, 6)
                    registro.unidad = FiltroCadena(unidad, 1)
                    registro.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    registro.descripcion = FiltroCadena(descripcion, 1)
                    registro.valorUnitario = FormatNumber(valorUnitario, 6)
                    registro.importe = FormatNumber(importe, 6)
                    registro.InformacionAduanera = Nothing
                    registro.ia = False
                    ' The CuentaPredial32 is kept by reference. If its Nuevo was never called,
                    ' numero is "" and no element is written.
                    registro.CuentaPredial = Nodo_CuentaPredial
                    registro.cp = True
                    index.Add(registro)
                Else : Throw New System.ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else : Throw New System.ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Establece los datos que conforman al nodo Concepto
        ''' </summary>
        ''' <param name="cantidad">Campo obligatorio</param>
        ''' <param name="unidad">Campo obligatorio</param>
        ''' <param name="noIdentificacion">Campo opcional</param>
        ''' <param name="descripcion">Campo obligatorio</param>
        ''' <param name="valorUnitario">Campo obligatorio</param>
        ''' <param name="importe">Campo opcional</param>
        ''' <remarks>Establece los datos correspondientes al nodo Concpeto </remarks>
        Public Sub AgregarConcepto(ByVal cantidad As Double, _
                                   ByVal unidad As String, _
                                   ByVal noIdentificacion As String, _
                                   ByVal descripcion As String, _
                                   ByVal valorUnitario As Double, _
                                   ByVal importe As Double) Implements iConceptos32.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim registro As resConcepto = New resConcepto
                    registro.cantidad = FormatNumber(cantidad, 6)
                    registro.unidad = FiltroCadena(unidad, 1)
                    registro.noIdentificacion = FiltroCadena(noIdentificacion, 1)
                    registro.descripcion = FiltroCadena(descripcion, 1)
                    registro.valorUnitario = FormatNumber(valorUnitario, 6)
                    registro.importe = FormatNumber(importe, 6)
                    registro.InformacionAduanera = Nothing
                    registro.ia = False
                    registro.CuentaPredial = Nothing
                    registro.cp = False
                    index.Add(registro)
                Else : Throw New System.ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else : Throw New System.ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Establece los datos que conforman al nodo Concepto
        ''' </summary>
        ''' <param name="cantidad">Campo obligatorio</param>
        ''' <param name="unidad">Campo obligatorio</param>
        ''' <param name="descripcion">Campo obligatorio</param>
        ''' <param name="valorUnitario">Campo obligatorio</param>
        ''' <param name="importe">Campo opcional</param>
        ''' <param name="Nodo_InformacionAduanera">Establece los valores del nodo InformacionAduanera</param>
        ''' <remarks>Recibe una objeto creado de la clase InformacionAduanera32 para generar el nodo</remarks>
        Public Sub AgregarConcepto(ByVal cantidad As Double, _
                                   ByVal unidad As String, _
                                   ByVal descripcion As String, _
                                   ByVal valorUnitario As Double, _
                                   ByVal importe As Double, _
                                   ByVal Nodo_InformacionAduanera As Conceptos32.InformacionAduanera32) Implements iConceptos32.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim registro As resConcepto = New resConcepto
                    registro.cantidad = FormatNumber(cantidad, 6)
                    registro.unidad = FiltroCadena(unidad, 1)
                    registro.noIdentificacion = ""
                    registro.descripcion = FiltroCadena(descripcion, 1)
                    registro.valorUnitario = FormatNumber(valorUnitario, 6)
                    registro.importe = FormatNumber(importe, 6)
                    registro.InformacionAduanera = Nodo_InformacionAduanera
                    registro.ia = True
                    registro.CuentaPredial = Nothing
                    registro.cp = False
                    index.Add(registro)
                Else : Throw New System.ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else : Throw New System.ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Establece los datos que conforman al nodo Concepto
        ''' </summary>
        ''' <param name="cantidad">Campo obligatorio</param>
        ''' <param name="unidad">Campo obligatorio</param>
        ''' <param name="descripcion">Campo obligatorio</param>
        ''' <param name="valorUnitario">Campo obligatorio</param>
        ''' <param name="importe">Campo opcional</param>
        ''' <param name="Nodo_CuentaPredial">Establece los valores del nodo CuentaPredial</param>
        ''' <remarks>Recibe una objeto creado de la clase CuentaPredial32 para generar el nodo</remarks>
        Public Sub AgregarConcepto(ByVal cantidad As Double, _
                                   ByVal unidad As String, _
                                   ByVal descripcion As String, _
                                   ByVal valorUnitario As Double, _
                                   ByVal importe As Double, _
                                   ByVal Nodo_CuentaPredial As Conceptos32.CuentaPredial32) Implements iConceptos32.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim registro As resConcepto = New resConcepto
                    registro.cantidad = FormatNumber(cantidad, 6)
                    registro.unidad = FiltroCadena(unidad, 1)
                    registro.noIdentificacion = ""
                    registro.descripcion = FiltroCadena(descripcion, 1)
                    registro.valorUnitario = FormatNumber(valorUnitario, 6)
                    registro.importe = FormatNumber(importe, 6)
                    registro.InformacionAduanera = Nothing
                    registro.ia = False
                    registro.CuentaPredial = Nodo_CuentaPredial
                    registro.cp = True
                    index.Add(registro)
                Else : Throw New System.ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else : Throw New System.ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Establece los datos que conforman al nodo Concepto
        ''' </summary>
        ''' <param name="cantidad">Campo obligatorio</param>
        ''' <param name="unidad">Campo obligatorio</param>
        ''' <param name="descripcion">Compo obligatorio</param>
        ''' <param name="valorUnitario">Campo obligatorio</param>
        ''' <param name="importe">Campo opcional</param>
        ''' <remarks>Establece los datos correspondientes al nodo Concpeto </remarks>
        Public Sub AgregarConcepto(ByVal cantidad As Double, _
                                   ByVal unidad As String, _
                                   ByVal descripcion As String, _
                                   ByVal valorUnitario As Double, _
                                   ByVal importe As Double) Implements iConceptos32.AgregarConcepto
            If cantidad > 0 Then
                If FiltroCadena(descripcion, 1).Length >= 1 Then
                    Dim registro As resConcepto = New resConcepto
                    registro.cantidad = FormatNumber(cantidad, 6)
                    registro.unidad = FiltroCadena(unidad, 1)
                    registro.noIdentificacion = ""
                    registro.descripcion = FiltroCadena(descripcion, 1)
                    registro.valorUnitario = FormatNumber(valorUnitario, 6)
                    registro.importe = FormatNumber(importe, 6)
                    registro.InformacionAduanera = Nothing
                    registro.ia = False
                    registro.CuentaPredial = Nothing
                    registro.cp = False
                    index.Add(registro)
                Else : Throw New System.ArgumentException("Error 2402: El campo descripcion del Concepto debe contener como mínimo un caracter")
                End If
            Else : Throw New System.ArgumentException("Error 2401: El campo cantidad del Concepto debe ser mayor a cero")
            End If
        End Sub

        ''' <summary>
        ''' Retorna el número de registros existentes a partir de cero
        ''' </summary>
        Public Function Count() As Integer Implements iConceptos32.Count
            ' Counts only concepts that were actually stored. Calls that threw added nothing.
            Return index.Count
        End Function

        ''' <summary>
        ''' Lee los registros existentes en el objeto
        ''' </summary>
        ''' <param name="item">Establece el registro </param>
        ''' <remarks>Se retorna una estructura que almacena los datos del registro indicado. Use el método Count() para saber el número de registros existentes</remarks>
        Public Function Read(ByVal item As Integer) As resConcepto Implements iConceptos32.Read
            ' An index outside 0 to Count - 1 makes ArrayList throw
            ' ArgumentOutOfRangeException.
            Return CType(index.Item(item), resConcepto)
        End Function

        ''' <summary>
        ''' Pedimento list kept as three parallel arrays of equal length, with slot 0 unused in
        ''' each.
        ''' </summary>
        Public Class InformacionAduanera32
            Implements iInformacionAduanera32


            Private vnumero(0) As String
            Private vfecha(0) As Date
            Private vaduana(0) As String

            ''' <summary>
            ''' Agrega nodos InformacionAduanera a los nodos Concepto
            ''' </summary>
            ''' <param name="numero">Campo obligatorio</param>
            ''' <param name="fecha">Campo obligatorio Debe contener un valor de tipo date/time</param>
            ''' <param name="aduana">Campo opcional</param>
            ''' <remarks>Este método permite generar cero y mas nodos InformacionAduanera</remarks>
            Public Sub AgregarPedimento(ByVal numero As String, _
                                        ByVal fecha As Date, _
                                        Optional ByVal aduana As String = "") Implements iInformacionAduanera32.AgregarPedimento
                ' All three arrays grow before the checks run. If a check below throws, the
                ' new slot stays behind with an empty numero, and both builders skip it.
                Dim tm As Integer = vnumero.Length
                ReDim Preserve vnumero(tm)
                ReDim Preserve vfecha(tm)
                ReDim Preserve vaduana(tm)
                If FiltroCadena(numero, 1).Length >= 1 Then
                    vnumero(tm) = FiltroCadena(numero, 1)
                Else : Throw New System.ArgumentException("Error 2451: El campo numero de la InformacionAduanera debe contener como mínimo un caracter")
                End If
                If IsDate(fecha) Then
                    vfecha(tm) = fecha
                Else : Throw New System.ArgumentException("Error 2452: El campo fecha de la InformacionAduanera debe ser de tipo date/time")
                End If
                ' aduana is optional. An empty value leaves only the aduana attribute out of
                ' that entry.
                vaduana(tm) = FiltroCadena(aduana, 1)
            End Sub

            ''' <summary>
            ''' Retorna un Array de tipo String que representa el atributo numero de cada uno de los nodos InformacionAduanera
            ''' </summary>
            Public ReadOnly Property numero() As String()
                Get
                    Return vnumero
                End Get
            End Property

            ''' <summary>
            ''' Retorna un Array de tipo Date/Time que representa el atributo fecha de cada uno de los nodos InformacionAduanera
            ''' </summary>
            Public ReadOnly Property fecha() As Date()
                Get
                    Return vfecha
                End Get
            End Property

            ''' <summary>
            ''' Retorna un Array de tipo String que representa el atributo aduana de cada uno de los nodos InformacionAduanera
            ''' </summary>
            Public ReadOnly Property aduana() As String()
                Get
                    Return vaduana
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Holds one property account number. It must be non-empty once Nuevo has run.
        ''' </summary>
        Public Class CuentaPredial32
            Implements iCuentaPredial32


            Private vnumero As String = ""

            ''' <summary>
            ''' Establece el valor para el nodo CuentaPredial
            ''' </summary>
            ''' <param name="numero">Campo obligatorio</param>
            Public Sub Nuevo(ByVal numero As String) Implements iCuentaPredial32.Nuevo
                If Not FiltroCadena(numero, 1).Length < 1 Then
                    vnumero = FiltroCadena(numero, 1)
                Else : Throw New System.ArgumentException("Error 2461: El campo numero de la CuentaPredial debe contener como mínimo un caracter")
                End If
            End Sub

            ''' <summary>
            ''' Retorna el valor de tipo String almacenado en el atributo numero
            ''' </summary>
            Public ReadOnly Property numero() As String
                Get
                    Return vnumero
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Data for the per-concept iedu complement. The version is fixed at "1.0". rfcPago
        ''' stays Nothing unless one is given.
        ''' </summary>
        Public Class InstitucionEducativa32
            Implements iInstitucionEducativa32

            Private vversion As String = "1.0"
            Private vnombreAlumno As String
            Private vCURP As String
            Private vnivelEducativo As String
            Private vautRVOE As String
            Private vrfcPago As String
            ''' <summary>
            ''' Establece el nodo Institucion Educativa
            ''' </summary>
            ''' <param name="nombreAlumno">Campo obligatorio</param>
            ''' <param name="CURP">Campo obligatorio de dieciocho caracteres</param>
            ''' <param name="nivelEducativo">Valores permitidos Preescolar, Primaria, Secundaria, Profesional_técnico y Bachillerato_o_su_equivalente</param>
            ''' <param name="autRVOE">Campo obligatorio</param>
            ''' <param name="rfcPago">Campo opcional 12 a 13 caracteres</param>
            Public Sub Nuevo(ByVal nombreAlumno As String, ByVal CURP As String, ByVal nivelEducativo As opnivelEducativo, ByVal autRVOE As String, Optional ByVal rfcPago As String = "") Implements iInstitucionEducativa32.Nuevo
                If FiltroCadena(nombreAlumno, 1).Length >= 1 Then
                    vnombreAlumno = FiltroCadena(nombreAlumno, 1)
                Else
                    Throw New System.ArgumentException("Error 2471: El campo nombreAlumno debe contener como mínimo un caracter")
                End If
                ' The length of 18 is checked on the mode 1 filter of CURP, but the value
                ' stored comes from the mode 0 filter.
                If FiltroCadena(CURP, 1).Length = 18 Then
                    vCURP = FiltroCadena(CURP, 0)
                Else
                    Throw New System.ArgumentException("Error 2472: El campo CURP debe contener 18 caracteres")
                End If
                If nivelEducativo >= 0 And nivelEducativo <= 4 Then
                    ' The enum name becomes the output text, with each underscore replaced by
                    ' a space. For example, Bachillerato_o_su_equivalente becomes
                    ' "Bachillerato o su equivalente".
                    vnivelEducativo = nivelEducativo.ToString.Replace("_", " ")
                Else
                    Throw New System.ArgumentException("Error 2473: El campo nivelEducativo no se ha establecido correctamente")
                End If
                If FiltroCadena(autRVOE, 1).Length >= 1 Then
                    vautRVOE = FiltroCadena(autRVOE, 1)
                Else
                    Throw New System.ArgumentException("Error 2474: El campo autRVOE debe contener como mínimo un caracter")
                End If
                ' rfcPago is optional. When given, it must be 12 or 13 characters after the
                ' mode 0 filter.
                If Trim(rfcPago) <> "" Then
                    If FiltroCadena(rfcPago, 0).Length >= 12 And FiltroCadena(rfcPago, 0).Length <= 13 Then
                        vrfcPago = FiltroCadena(rfcPago, 0)
                    Else
                        Throw New System.ArgumentException("Error 2474: El campo rfcPAGO en caso de ser establecido debe contener 12 a 13 caracteres")
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Retorna el valor de tipo String almacenado en el atributo version
            ''' </summary>
            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

            ''' <summary>
            ''' Retorna el valor de tipo String almacenado en el atributo nombreAlumno
            ''' </summary>
            Public ReadOnly Property nombreAlumno() As String
                Get
                    Return vnombreAlumno
                End Get
            End Property

            ''' <summary>
            ''' Retorna el valor de tipo String almacenado en el atributo CURP
            ''' </summary>
            Public ReadOnly Property CURP() As String
                Get
                    Return vCURP
                End Get
            End Property

            ''' <summary>
            ''' Retorna el valor de tipo String almacenado en el atributo nivelEducativo
            ''' </summary>
            Public ReadOnly Property nivelEducativo() As String
                Get
                    Return vnivelEducativo
                End Get
            End Property

            ''' <summary>
            ''' Retorna el valor de tipo String almacenado en el atributo autRVOE
            ''' </summary>
            Public ReadOnly Property autRVOE() As String
                Get
                    Return vautRVOE
                End Get
            End Property

            ''' <summary>
            ''' Retorna el valor de tipo String almacenado en el atributo rfcPago
            ''' </summary>
            Public ReadOnly Property rfcPago() As String
                Get
                    Return vrfcPago
                End Get
            End Property

            ''' <summary>
            ''' Define los posibles valores que puede tmar el campo nivelEducativo
            ''' </summary>
            Enum opnivelEducativo
                ''' <summary>
                ''' The member names, after the underscores are replaced, are written as
                ''' nivelEducativo, so renaming one changes the output.
                ''' </summary>
                Preescolar
                Primaria
                Secundaria
                Profesional_técnico
                Bachillerato_o_su_equivalente
            End Enum
        End Class
    End Class

#End Region

#Region "Complementos"

    ''' <summary>
    ''' Holds the document-level complements as parallel arrays: a type code in vtipo and the
    ''' data in vcomplemento. Slot 0 is unused. Addition order is output order, and the same
    ''' type may be added more than once.
    ''' </summary>
    Public Class Complementos32
        Implements iComplemento32

        ''' <summary>
        ''' Only the field matching the type code stored at the same index is set. The other two
        ''' stay Nothing.
        ''' </summary>
        Structure resComplementos
            Public vDonatarias As Donatarias32
            Public vDivisas As Divisas32
            Public vImpLocal As ImpuestosLocales32
        End Structure

        Private vtipo(0) As Integer
        Private vcomplemento(0) As Object
        ''' <summary>
        ''' Becomes True on the first addition and is never reset.
        ''' </summary>
        Private res As Boolean = False

        Public Function IsType() As Integer() Implements iComplemento32.IsType
            Return vtipo
        End Function

        Public Function Value() As Object Implements iComplemento32.Value
            Return vcomplemento
        End Function

        Public Function ValueAt() As Boolean Implements iComplemento32.ValueAt
            Return res
        End Function

        Public Sub AgregarComplemento(ByVal ComplementoDonatarias As Donatarias32) Implements iComplemento32.AgregarComplemento
            Dim registro As resComplementos
            ' Both arrays grow together, so IsType(i) and Value(i) always describe the same
            ' complement.
            Dim Indice As Integer = vtipo.Length
            ReDim Preserve vtipo(Indice)
            ReDim Preserve vcomplemento(Indice)
            vtipo(Indice) = 0
            registro = New resComplementos
            registro.vDonatarias = ComplementoDonatarias
            vcomplemento(Indice) = registro
            res = True
        End Sub

        Public Sub AgregarComplemento(ByVal ComplementoDivisas As Divisas32) Implements iComplemento32.AgregarComplemento
            Dim registro As resComplementos
            Dim Indice As Integer = vtipo.Length
            ReDim Preserve vtipo(Indice)
            ReDim Preserve vcomplemento(Indice)
            vtipo(Indice) = 1
            registro = New resComplementos
            registro.vDivisas = ComplementoDivisas
            vcomplemento(Indice) = registro
            res = True
        End Sub

        Public Sub AgregarComplemento(ByVal ComplementoImpuestosLocales As ImpuestosLocales32) Implements iComplemento32.AgregarComplemento
            Dim registro As resComplementos
            Dim Indice As Integer = vtipo.Length
            ReDim Preserve vtipo(Indice)
            ReDim Preserve vcomplemento(Indice)
            vtipo(Indice) = 2
            registro = New resComplementos
            registro.vImpLocal = ComplementoImpuestosLocales
            vcomplemento(Indice) = registro
            res = True
        End Sub

        ''' <summary>
        ''' Donation complement. The version is fixed at 1.1, and authorization number, date and
        ''' legend are all required.
        ''' </summary>
        Public Class Donatarias32
            Implements iDonatarias32

            Private vversion As String
            Private vnoAutorizacion As String
            Private vfechaAutorizacion As Date
            Private vleyenda As String

            Public Sub Nuevo(ByVal noAutorizacion As String, _
                             ByVal fechaAutorizacion As Date, _
                             ByVal leyenda As String) Implements iDonatarias32.Nuevo
                ' The version is set before the checks, so it is present even if Nuevo throws
                ' partway through.
                vversion = "1.1"
                If FiltroCadena(noAutorizacion, 1).Length >= 1 Then
                    vnoAutorizacion = FiltroCadena(noAutorizacion, 1)
                Else : Throw New System.ArgumentException("Error 7201: El campo noAutorizacion debe contener como mínimo un caracter")
                End If
                If CStr(fechaAutorizacion).Length >= 1 And IsDate(fechaAutorizacion) Then
                    vfechaAutorizacion = fechaAutorizacion
                Else : Throw New System.ArgumentException("Error 7201: El campo fechaAutorizacion debe contener ser de tipo fecha")
                End If
                If FiltroCadena(leyenda, 1).Length >= 1 Then
                    vleyenda = FiltroCadena(leyenda, 1)
                Else : Throw New System.ArgumentException("Error 7201: El campo fechaAutorizacion debe contener ser de tipo fecha")
                End If
            End Sub

            ''' <summary>
            ''' Obtener la version del CFDI del complemento
            ''' </summary>
            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

            ''' <summary>
            ''' Obtener número de autorización que le otorga elSAT al donatario
            ''' </summary>
            Public ReadOnly Property noAutorizacion() As String
                Get
                    Return vnoAutorizacion
                End Get
            End Property

            ''' <summary>
            ''' Obtener la fecha en que SAT emitió la autorización
            ''' </summary>
            Public ReadOnly Property fechaAutorizacion() As Date
                Get
                    Return vfechaAutorizacion
                End Get
            End Property

            ''' <summary>
            ''' Obtener la leyenda que le proporcione el SAT al donatario en la fecha de su autorización, de acuerdo a los datos consignados en el Tipo de Padrón, donde se determinan con exactitud las Actividades Objeto de Donativos que encuadra en la normatividad aplicable a su donación
            ''' </summary>
            Public ReadOnly Property leyenda() As String
                Get
                    Return vleyenda
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Currency-exchange complement. The version is fixed at 1.0, and tipoOperacion is
        ''' stored as the enum name, compra or venta.
        ''' </summary>
        Public Class Divisas32
            Implements iDivisas32

            Private vtipoOperacion As String
            Private vversion As String

            Public Sub Nuevo(ByVal TipoOperacion As optipoOperacion) Implements iDivisas32.Nuevo
                vversion = "1.0"
                If TipoOperacion = optipoOperacion.compra Or TipoOperacion = optipoOperacion.venta Then
                    vtipoOperacion = TipoOperacion.ToString
                Else
                    Throw New System.ArgumentException("Error 7101: El campo Operacion solo puede ser de tipo compra ó venta")
                End If
            End Sub

            ''' <summary>
            ''' Obtener la versión del complemento
            ''' </summary>
            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

            ''' <summary>
            ''' Obtener el tipo de Operacion (Compra o Venta)
            ''' </summary>
            Public ReadOnly Property tipoOperacion() As String
                Get
                    Return vtipoOperacion
                End Get
            End Property

            ''' <summary>
            ''' The member names are written verbatim as tipoOperacion.
            ''' </summary>
            Enum optipoOperacion
                compra
                venta
            End Enum
        End Class

        ''' <summary>
        ''' Local taxes complement. Names, rates and amounts are kept in parallel arrays with
        ''' slot 0 unused. Rates and amounts are rounded to 2 decimals.
        ''' </summary>
        Public Class ImpuestosLocales32
            Implements iImpuestos22Locales32

            Private vversion As String = "1.0"
            ''' <summary>
            ''' These totals start at 0, unlike the -1 in Impuestos32. Both are written even
            ''' when nothing of their kind was added.
            ''' </summary>
            Private vTotaldeRetenciones As Double = 0
            Private vTotaldeTraslados As Double = 0
            Private vImpLocRetenido(0) As String
            Private vTasadeRetencion(0) As Double
            Private vImporteRetencion(0) As Double
            Private vImpLocTraslado(0) As String
            Private vTasadeTraslado(0) As Double
            Private vImporteTraslado(0) As Double
            Private re As Boolean = False
            Private tr As Boolean = False

            ''' <summary>
            ''' Obtener la versión del complemento
            ''' </summary>
            Public ReadOnly Property version() As String
                Get
                    Return vversion
                End Get
            End Property

            ''' <summary>
            ''' Obtener la suma de todos los importes registrados de retenciones de impuestos
            ''' </summary>
            Public ReadOnly Property TotaldeRetenciones() As Double
                Get
                    Return vTotaldeRetenciones
                End Get
            End Property

            ''' <summary>
            ''' Obtener la suma de todos los importes registrados de traslados de impuestos
            ''' </summary>
            Public ReadOnly Property TotaldeTraslados() As Double
                Get
                    Return vTotaldeTraslados
                End Get
            End Property

            ''' <summary>
            ''' Obtener el nombre de los impuestos trasladados
            ''' </summary>
            Public ReadOnly Property ImpuestodeTraslado() As String()
                Get
                    Return vImpLocTraslado
                End Get
            End Property

            ''' <summary>
            ''' Obtener el nombre de la retención de impuestos
            ''' </summary>
            Public ReadOnly Property ImpuestodeRetencion() As String()
                Get
                    Return vImpLocRetenido
                End Get
            End Property

            ''' <summary>
            ''' Obtener Tasa de retención
            ''' </summary>
            Public ReadOnly Property TasadeRetencion() As Double()
                Get
                    Return vTasadeRetencion
                End Get
            End Property

            ''' <summary>
            ''' Obtener Tasa de Traslado
            ''' </summary>
            Public ReadOnly Property TasadeTraslado() As Double()
                Get
                    Return vTasadeTraslado
                End Get
            End Property

            ''' <summary>
            ''' Obtener el importe de Retención de Impuestos
            ''' </summary>
            Public ReadOnly Property ImportedeRetencion() As Double()
                Get
                    Return vImporteRetencion
                End Get
            End Property

            ''' <summary>
            ''' Obtener el importe de traslado de Impuestos
            ''' </summary>
            Public ReadOnly Property ImportedeTraslado() As Double()
                Get
                    Return vImporteTraslado
                End Get
            End Property

            ''' <summary>
            ''' Obtener el valor que indica si se ha establecido retenciones
            ''' </summary>
            Public Function IsRead() As Boolean Implements iImpuestos22Locales32.IsRead
                Return re
            End Function

            ''' <summary>
            ''' Obtener el valor que indica si se ha establecido traslados
            ''' </summary>
            Public Function IsReadAt() As Boolean Implements iImpuestos22Locales32.IsReadAt
                Return tr
            End Function

            ''' <summary>
            ''' Agregar un impuesto local retenido 
            ''' </summary>
            ''' <param name="Impuesto">Nombre del impuesto local retenido </param>
            ''' <param name="TasaDeRetencion">Tasa de retención del impuesto</param>
            ''' <param name="ImporteDeRetencion">Importe de retención del impuesto</param>
            Public Sub AgregarImpuestoLocalRetenido(ByVal Impuesto As String, ByVal TasaDeRetencion As Double, ByVal ImporteDeRetencion As Double) Implements iImpuestos22Locales32.AgregarImpuestoLocalRetenido
                If Not FiltroCadena(Impuesto, 1).Length < 1 Then
                    If TasaDeRetencion >= 0 Then
                        If ImporteDeRetencion >= 0 Then
                            ' All three retention arrays grow together, so they keep equal
                            ' length.
                            Dim Indice As Integer = vImpLocRetenido.Length
                            ReDim Preserve vImpLocRetenido(Indice)
                            ReDim Preserve vImporteRetencion(Indice)
                            ReDim Preserve vTasadeRetencion(Indice)
                            vImpLocRetenido(Indice) = FiltroCadena(Impuesto, 1)
                            ' Rounded to 2 decimals. An amount of 10.126 is stored as 10.13.
                            vImporteRetencion(Indice) = FormatNumber(ImporteDeRetencion, 2)
                            vTasadeRetencion(Indice) = FormatNumber(TasaDeRetencion, 2)
                            ' The total adds the rounded amounts. Retentions of 10.126 and
                            ' 5.004 give stored amounts of 10.13 and 5.00, and a total of
                            ' 15.13.
                            vTotaldeRetenciones = vTotaldeRetenciones + FormatNumber(ImporteDeRetencion, 2)
                            re = True
                        Else
                            Throw New System.ArgumentException("Error 7303: El importe de retencion del impuesto local retenido debe ser mayor ó igual a cero")
                        End If
                    Else
                        Throw New System.ArgumentException("Error 7302: La tasa de retencion del impuesto local retenido debe ser mayor ó igual a cero")
                    End If
                Else
                    Throw New System.ArgumentException("Error 7301: El nombre del impuesto local retenido no se ha definido correctamente")
                End If
            End Sub

            ''' <summary>
            ''' Agregar un impuesto local trasladado 
            ''' </summary>
            ''' <param name="Impuesto">Nombre del impuesto local trasladado </param>
            ''' <param name="TasaDeTraslado">Tasa de traslado del impuesto</param>
            ''' <param name="ImporteDeTraslado">Importe de traslado del impuesto</param>
            Public Sub AgregarImpuestoLocalTrasladado(ByVal Impuesto As String, ByVal TasaDeTraslado As Double, ByVal ImporteDeTraslado As Double) Implements iImpuestos22Locales32.AgregarImpuestoLocalTrasladado
                If Not FiltroCadena(Impuesto, 1).Length < 1 Then
                    If TasaDeTraslado >= 0 Then
                        If ImporteDeTraslado >= 0 Then
                            ' The transfer arrays grow together, just like the retention
                            ' arrays.
                            Dim Indice As Integer = vImpLocTraslado.Length
                            ReDim Preserve vImpLocTraslado(Indice)
                            ReDim Preserve vImporteTraslado(Indice)
                            ReDim Preserve vTasadeTraslado(Indice)
                            vImpLocTraslado(Indice) = FiltroCadena(Impuesto, 1)
                            vImporteTraslado(Indice) = FormatNumber(ImporteDeTraslado, 2)
                            vTasadeTraslado(Indice) = FormatNumber(TasaDeTraslado, 2)
                            vTotaldeTraslados = vTotaldeTraslados + FormatNumber(ImporteDeTraslado, 2)
                            tr = True
                        Else
                            Throw New System.ArgumentException("Error 7313: El importe de retencion del impuesto local trasladado debe ser mayor ó igual a cero")
                        End If
                    Else
                        Throw New System.ArgumentException("Error 7312: La tasa de retencion del impuesto local trasladado debe ser mayor ó igual a cero")
                    End If
                Else
                    Throw New System.ArgumentException("Error 7311: El nombre del impuesto local trasladado no se ha definido correctamente")
                End If
            End Sub
        End Class

    End Class

#End Region

#Region "Impuestos"
    ''' <summary>
    ''' Federal taxes for the Impuestos node. Each total is -1 until the first entry of its
    ''' kind. Entries are kept in parallel arrays with slot 0 unused, and amounts are rounded to
    ''' 6 decimals.
    ''' </summary>
    Public Class Impuestos32
        Implements iImpuestos32

        ''' <summary>
        ''' -1 means no entry yet. The builders omit a negative total.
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
        ''' The member names are written verbatim as the impuesto of each retention.
        ''' </summary>
        Enum opRetencion
            ISR
            IVA
        End Enum

        ''' <summary>
        ''' The member names are written verbatim as the impuesto of each transfer.
        ''' </summary>
        Enum opTraslado
            IVA
            IEPS
        End Enum

        ''' <summary>
        ''' Establece los datos que conforman al nodo Impuestos.Retencion y proporciona el total de impuestos retenidos en totalImpuestosRetenidos
        ''' </summary>
        ''' <param name="Impuesto">Recibe un valor que identifica el tipo de Impuesto. La entrada debe ser ISR o IVA</param>
        ''' <param name="Importe">Recibe el monto del impuesto a generar</param>
        Public Sub AgregarImpuestosRetenidos(ByVal Impuesto As opRetencion, ByVal Importe As Double) Implements iImpuestos32.AgregarImpuestosRetenidos
            ' A zero amount is accepted; only negative amounts are rejected.
            If Impuesto = opRetencion.ISR Or Impuesto = opRetencion.IVA Then
                If Importe >= 0 Then
                    Dim Indice As Integer = vrtimpuesto.Length
                    ReDim Preserve vrtimpuesto(Indice)
                    ReDim Preserve vrtimporte(Indice)
                    vrtimpuesto(Indice) = Impuesto.ToString
                    vrtimporte(Indice) = FormatNumber(Importe, 6)
                    ' The first addition turns -1 into 0, so the total is the plain sum of the
                    ' amounts. For example, ISR 100 plus IVA 16 gives 116.
                    If vtotalImpuestosRetenidos = -1 Then vtotalImpuestosRetenidos = 0
                    vtotalImpuestosRetenidos = vtotalImpuestosRetenidos + FormatNumber(Importe, 6)
                    re = True
                Else : Throw New System.ArgumentException("Error 2502: El importe de la retencion debe ser mayor a cero")
                End If
            Else : Throw New System.ArgumentException("Error 2501: El tipo de impuesto retenido no se ha definido correctamente")
            End If
        End Sub

        ''' <summary>
        ''' Establece los datos que conforman al nodo Impuestos.Traslado y proporciona el total de impuestos trasladados en totalImpuestosTrasladados
        ''' </summary>
        ''' <param name="Impuesto">Recibe un valor que identifica el tipo de Impuesto. La entrada debe ser IVA o IEPS</param>
        ''' <param name="Tasa">Recibe el valor de la tasa de impuesto</param>
        ''' <param name="Importe">Recibe el monto del impuesto a generar</param>
        Public Sub AgregarImpuestosTrasladados(ByVal Impuesto As opTraslado, ByVal Tasa As Double, ByVal Importe As Double) Implements iImpuestos32.AgregarImpuestosTrasladados
            If Impuesto = opTraslado.IVA Or Impuesto = opTraslado.IEPS Then
                If Tasa >= 0 Then
                    If Importe >= 0 Then
                        Dim Indice As Integer = vtrimpuesto.Length
                        ReDim Preserve vtrimpuesto(Indice)
                        ReDim Preserve vtrimporte(Indice)
                        ReDim Preserve vtrtasa(Indice)
                        vtrimpuesto(Indice) = Impuesto.ToString
                        vtrimporte(Indice) = FormatNumber(Importe, 6)
                        vtrtasa(Indice) = FormatNumber(Tasa, 6)
                        ' Same switch from -1 to 0 as for retentions, so the transfer total is
                        ' the sum of the rounded amounts.
                        If vtotalImpuestosTrasladados = -1 Then vtotalImpuestosTrasladados = 0
                        vtotalImpuestosTrasladados = vtotalImpuestosTrasladados + FormatNumber(Importe, 6)
                        tr = True
                    Else : Throw New System.ArgumentException("Error 2505: El importe del traslado debe ser mayor a cero")
                    End If
                Else : Throw New System.ArgumentException("Error 2504: La tasa de impuesto del traslado debe ser mayor a cero")
                End If
            Else : Throw New System.ArgumentException("Error 2503: El tipo de impuesto traslado no se ha definido correctamente")
            End If
        End Sub

        ''' <summary>
        ''' Retorna el nombre de los impuestos creados en los nodos impuestosTraslado. 
        ''' </summary>
        Public ReadOnly Property ImpuestoTraslados() As String()
            Get
                Return vtrimpuesto
            End Get
        End Property

        ''' <summary>
        ''' Retorna el nombre de los impuestos creados en los nodos Retenciones. 
        ''' </summary>
        Public ReadOnly Property ImpuestoRetenciones() As String()
            Get
                Return vrtimpuesto
            End Get
        End Property

        ''' <summary>
        ''' Retorna el importe de los impuestos creados en los nodos impuestosTraslado.
        ''' </summary>
        Public ReadOnly Property ImporteTraslados() As Double()
            Get
                Return vtrimporte
            End Get
        End Property

        ''' <summary>
        ''' Retorna el importe de los impuestos creados en los nodos Retenciones. 
        ''' </summary>
        Public ReadOnly Property ImporteRetenciones() As Double()
            Get
                Return vrtimporte
            End Get
        End Property

        ''' <summary>
        ''' Retorna la tasa de los impuestos creados en los nodos impuestosTraslado
        ''' </summary>
        Public ReadOnly Property TasaTraslados() As Double()
            Get
                Return vtrtasa
            End Get
        End Property

        ''' <summary>
        ''' Retorna el monto total de traslados de impuestos
        ''' </summary>
        Public ReadOnly Property totalImpuestosTrasladados() As Double
            Get
                Return vtotalImpuestosTrasladados
            End Get
        End Property

        ''' <summary>
        ''' Retorna el monto total de retenciones de impuestos 
        ''' </summary>
        Public ReadOnly Property totalImpuestosRetenidos() As Double
            Get
                Return vtotalImpuestosRetenidos
            End Get
        End Property

        ''' <summary>
        ''' Proporcióna un valor que indica si el nodo Impuestos.Retención es establecido
        ''' </summary>
        Public Function IsRead() As Boolean Implements iImpuestos32.IsRead
            Return re
        End Function

        ''' <summary>
        ''' Proporcióna un valor que indica si el nodo Impuestos.Traslado es establecido
        ''' </summary>
        Public Function IsReadAt() As Boolean Implements iImpuestos32.IsReadAt
            Return tr
        End Function
    End Class
#End Region

#End Region

End Class
