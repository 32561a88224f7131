' Declares the interfaces that the CFDI 3.2 node classes implement, each marked for COM as an
' IUnknown-based, vtable-only interface. Their signatures must match the implementing members,
' including the optional parameters and their defaults. The sentinel defaults used here are the
' empty string and -1 amounts that the builders treat as absent.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Partial Public Class CFDI32
    '3.2
#Region "3.2"
''' <summary>
''' InterfaceIsIUnknown exposes this interface to COM as a plain vtable interface without IDispatch,
''' so COM clients bind to its members early.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iComprobante32
    ''' <summary>
    ''' The defaults repeat those of Comprobante32.Nuevo. The date default is the value CFDiaXML and
    ''' CFDiaCadena compare against to decide whether FechaFolioFiscalOrig is present.
    ''' </summary>
    Sub Nuevo(ByVal fecha As Date, _
              ByVal formaDePago As String, _
              ByVal tipoDeComprobante As CFDI32.Comprobante32.opTipoDeComprobante, _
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
              Optional ByVal motivodescuento As String = "")
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iEmisor32
    ''' <summary>
    ''' nombre is declared optional, yet Emisor32.Nuevo throws when it is empty.
    ''' </summary>
    Sub Nuevo(ByVal rfc As String, _
              ByVal RegimenFiscal As CFDI32.Emisor32.RegimenFiscal32, _
              Optional ByVal nombre As String = "") 'SET
    Sub EstablecerExpedidoEn(ByVal Datos As CFDI32.Emisor32.ExpedidoEn32) 'SET
    Sub EstablecerDomicilioFiscal(ByVal Datos As CFDI32.Emisor32.DomicilioFiscal32) 'SET
    ''' <summary>
    ''' Value and Read belong to ExpedidoEn, while ValueAt and ReadAt belong to DomicilioFiscal. The
    ''' builders depend on this pairing.
    ''' </summary>
    Function Value() As Boolean
    Function ValueAt() As Boolean
    Function Read() As CFDI32.Emisor32.ExpedidoEn32
    Function ReadAt() As CFDI32.Emisor32.DomicilioFiscal32
    ''' <summary>
    ''' Returns the RegimenFiscal32 passed to Nuevo, whose Regimen array has an unused slot 0.
    ''' </summary>
    Function ReadValue() As CFDI32.Emisor32.RegimenFiscal32
End Interface

Partial Public Class Emisor32

''' <summary>
''' Nested in Emisor32 so that the `Implements iDomicilioFiscal32` on Emisor32.DomicilioFiscal32
''' resolves.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iDomicilioFiscal32
    Sub Nuevo(ByVal calle As String, _
              ByVal municipio As String, _
              ByVal estado As String, _
              ByVal pais As String, _
              ByVal codigoPostal As String, _
              Optional ByVal noExterior As String = "", _
              Optional ByVal noInterior As String = "", _
              Optional ByVal colonia As String = "", _
              Optional ByVal localidad As String = "", _
              Optional ByVal referencia As String = "")
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iExpedidoEn32
    ''' <summary>
    ''' pais comes first because it is the only mandatory value for an ExpedidoEn address.
    ''' </summary>
    Sub Nuevo(ByVal pais As String, _
              Optional ByVal calle As String = "", _
              Optional ByVal noExterior As String = "", _
              Optional ByVal noInterior As String = "", _
              Optional ByVal colonia As String = "", _
              Optional ByVal localidad As String = "", _
              Optional ByVal referencia As String = "", _
              Optional ByVal municipio As String = "", _
              Optional ByVal estado As String = "", _
              Optional ByVal codigoPostal As String = "")
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iRegimenFiscal32
    ''' <summary>
    ''' Each call appends one regime after the unused slot 0.
    ''' </summary>
    Sub AgregarRegimen(ByVal Regimen As String)
End Interface

End Class

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iReceptor32
    Sub Nuevo(ByVal rfc As String, _
              Optional ByVal nombre As String = "")
    ''' <summary>
    ''' Sets the flag that Value reports; CFDiaXML and CFDiaCadena write the Domicilio only when it
    ''' is True.
    ''' </summary>
    Sub EstablecerDomicilio(ByVal Datos As CFDI32.Receptor32.Domicilio32)
    Function Value() As Boolean
    Function Read() As CFDI32.Receptor32.Domicilio32
End Interface

Partial Public Class Receptor32

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iDomicilio32
    Sub Nuevo(ByVal pais As String, _
              Optional ByVal calle As String = "", _
              Optional ByVal noExterior As String = "", _
              Optional ByVal noInterior As String = "", _
              Optional ByVal colonia As String = "", _
              Optional ByVal localidad As String = "", _
              Optional ByVal referencia As String = "", _
              Optional ByVal municipio As String = "", _
              Optional ByVal estado As String = "", _
              Optional ByVal codigoPostal As String = "")
End Interface

End Class

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iConceptos32
    ''' <summary>
    ''' The seven AgregarConcepto overloads differ only in whether noIdentificacion is passed and
    ''' which sub-node object, if any, is attached. In the class, passing an InstitucionEducativa32,
    ''' InformacionAduanera32 or CuentaPredial32 sets the iedu, ia or cp flag respectively.
    ''' </summary>
    Sub AgregarConcepto(ByVal cantidad As Double, _
                        ByVal unidad As String, _
                        ByVal noIdentificacion As String, _
                        ByVal descripcion As String, _
                        ByVal valorUnitario As Double, _
                        ByVal importe As Double, _
                        ByVal Nodo_InstitucionEducativa As CFDI32.Conceptos32.InstitucionEducativa32) 'SET
    Sub AgregarConcepto(ByVal cantidad As Double, _
                        ByVal unidad As String, _
              ByVal descripcion As String, _
              ByVal valorUnitario As Double, _
              ByVal importe As Double, _
              ByVal Nodo_InstitucionEducativa As CFDI32.Conceptos32.InstitucionEducativa32) 'SET

    Sub AgregarConcepto(ByVal cantidad As Double, _
                        ByVal unidad As String, _
                        ByVal noIdentificacion As String, _
                        ByVal descripcion As String, _
                        ByVal valorUnitario As Double, _
                        ByVal importe As Double, _
                        ByVal Nodo_InformacionAduanera As CFDI32.Conceptos32.InformacionAduanera32) 'SET
    Sub AgregarConcepto(ByVal cantidad As Double, _
                        ByVal unidad As String, _
                        ByVal noIdentificacion As String, _
                        ByVal descripcion As String, _
                        ByVal valorUnitario As Double, _
                        ByVal importe As Double, _
                        ByVal Nodo_CuentaPredial As CFDI32.Conceptos32.CuentaPredial32) 'SET
    Sub AgregarConcepto(ByVal cantidad As Double, _
                        ByVal unidad As String, _
                        ByVal noIdentificacion As String, _
                        ByVal descripcion As String, _
                        ByVal valorUnitario As Double, _
                        ByVal importe As Double) 'SET
    Sub AgregarConcepto(ByVal cantidad As Double, _
                        ByVal unidad As String, _
                        ByVal descripcion As String, _
                        ByVal valorUnitario As Double, _
                        ByVal importe As Double, _
                        ByVal Nodo_InformacionAduanera As CFDI32.Conceptos32.InformacionAduanera32) 'SET
    Sub AgregarConcepto(ByVal cantidad As Double, _
                        ByVal unidad As String, _
                        ByVal descripcion As String, _
                        ByVal valorUnitario As Double, _
                        ByVal importe As Double, _
                        ByVal Nodo_CuentaPredial As CFDI32.Conceptos32.CuentaPredial32) 'SET
    Sub AgregarConcepto(ByVal cantidad As Double, _
                        ByVal unidad As String, _
                        ByVal descripcion As String, _
                        ByVal valorUnitario As Double, _
                        ByVal importe As Double) 'SET

    ''' <summary>
    ''' Count and Read let CFDiaXML and CFDiaCadena iterate the records with indices from 0 to Count
    ''' - 1.
    ''' </summary>
    Function Count() As Integer
    Function Read(ByVal item As Integer) As CFDI32.Conceptos32.resConcepto
End Interface

Partial Public Class Conceptos32

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iCuentaPredial32
    Sub Nuevo(ByVal numero As String)
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iInformacionAduanera32
    ''' <summary>
    ''' Each call adds one pedimento at the next array index, leaving slot 0 unused.
    ''' </summary>
    Sub AgregarPedimento(ByVal numero As String, _
                         ByVal fecha As Date, _
                         Optional ByVal aduana As String = "")
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iInstitucionEducativa32
    ''' <summary>
    ''' nivelEducativo is an enum so that only the five listed levels can be stored, as text with
    ''' underscores replaced by spaces.
    ''' </summary>
    Sub Nuevo(ByVal nombreAlumno As String, _
              ByVal CURP As String, _
              ByVal nivelEducativo As CFDI32.Conceptos32.InstitucionEducativa32.opnivelEducativo, _
              ByVal autRVOE As String, _
              Optional ByVal rfcPago As String = "")
End Interface

End Class

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iComplemento32
    ''' <summary>
    ''' The result of IsType runs parallel to the array returned by Value: entry i holds the kind
    ''' code (0 Donatarias, 1 Divisas, 2 ImpuestosLocales) for complement i.
    ''' </summary>
    Function IsType() As Integer()
    ''' <summary>
    ''' Returned as Object, which is the complement array the builders index by position.
    ''' </summary>
    Function Value() As Object
    Function ValueAt() As Boolean
    ''' <summary>
    ''' The three AgregarComplemento overloads each append one entry to both parallel arrays and set
    ''' the ValueAt flag.
    ''' </summary>
    Sub AgregarComplemento(ByVal ComplementoDonatarias As CFDI32.Complementos32.Donatarias32) 'ADD
    Sub AgregarComplemento(ByVal ComplementoDivisas As CFDI32.Complementos32.Divisas32) 'ADD
    Sub AgregarComplemento(ByVal ComplementoImpuestosLocales As CFDI32.Complementos32.ImpuestosLocales32) 'ADD
End Interface

Partial Public Class Complementos32

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iDivisas32
    ''' <summary>
    ''' Only compra and venta are accepted; any other enum value makes Nuevo throw.
    ''' </summary>
    Sub Nuevo(ByVal TipoOperacion As CFDI32.Complementos32.Divisas32.optipoOperacion)
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iDonatarias32
    Sub Nuevo(ByVal noAutorizacion As String, _
              ByVal fechaAutorizacion As Date, _
              ByVal leyenda As String)
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iImpuestos22Locales32
    ''' <summary>
    ''' IsRead reports local retentions and IsReadAt local transfers, the same naming as in
    ''' iImpuestos32.
    ''' </summary>
    Function IsRead() As Boolean
    Function IsReadAt() As Boolean
    ''' <summary>
    ''' Each call appends one retained local tax and adds its importe to the running
    ''' TotaldeRetenciones.
    ''' </summary>
    Sub AgregarImpuestoLocalRetenido(ByVal Impuesto As String, _
                                     ByVal TasaDeRetencion As Double, _
                                     ByVal ImporteDeRetencion As Double)
    Sub AgregarImpuestoLocalTrasladado(ByVal Impuesto As String, _
                                       ByVal TasaDeTraslado As Double, _
                                       ByVal ImporteDeTraslado As Double)
End Interface

End Class

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface iImpuestos32
    ''' <summary>
    ''' Only the enum members ISR and IVA are accepted for retentions, and only IVA and IEPS for
    ''' transfers. The stored name is the member's ToString.
    ''' </summary>
    Sub AgregarImpuestosRetenidos(ByVal Impuesto As CFDI32.Impuestos32.opRetencion, ByVal Importe As Double) 'ADD
    Sub AgregarImpuestosTrasladados(ByVal Impuesto As CFDI32.Impuestos32.opTraslado, ByVal Tasa As Double, ByVal Importe As Double) 'ADD
    ''' <summary>
    ''' The flags that decide whether the builders write Retenciones and Traslados.
    ''' </summary>
    Function IsRead() As Boolean
    Function IsReadAt() As Boolean
End Interface

#End Region
End Class
