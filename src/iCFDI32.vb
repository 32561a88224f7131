' Declares the dual COM contract for the CFDI32 types. CrearXML overloads take a SelloDigital
' string plus a Ruta path and return Boolean, and CrearCadena overloads take only the document
' parts and return a String. Each name has four overloads, one for each combination of passing or
' omitting Complementos32 and Impuestos32, so callers without those sections need not build empty
' objects.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface iCFDI32
    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFDI32.Comprobante32, [Emisor] As CFDI32.Emisor32, [Receptor] As CFDI32.Receptor32, [Conceptos] As CFDI32.Conceptos32, [Impuestos] As CFDI32.Impuestos32, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFDI32.Comprobante32, [Emisor] As CFDI32.Emisor32, [Receptor] As CFDI32.Receptor32, [Conceptos] As CFDI32.Conceptos32, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFDI32.Comprobante32, [Emisor] As CFDI32.Emisor32, [Receptor] As CFDI32.Receptor32, [Conceptos] As CFDI32.Conceptos32, [Complementos] As CFDI32.Complementos32, [Impuestos] As CFDI32.Impuestos32, [Ruta] As [String]) As Boolean

    ''' <summary>
    ''' Argument order is part of the COM signature: positional COM callers must pass Complementos
    ''' before Ruta exactly as declared, and adding or reordering a parameter changes what existing
    ''' clients bind to.
    ''' </summary>
    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFDI32.Comprobante32, [Emisor] As CFDI32.Emisor32, [Receptor] As CFDI32.Receptor32, [Conceptos] As CFDI32.Conceptos32, [Complementos] As CFDI32.Complementos32, [Ruta] As [String]) As Boolean

    Function CrearCadena([Comprobante] As CFDI32.Comprobante32, [Emisor] As CFDI32.Emisor32, [Receptor] As CFDI32.Receptor32, [Conceptos] As CFDI32.Conceptos32, [Impuestos] As CFDI32.Impuestos32) As [String]

    Function CrearCadena([Comprobante] As CFDI32.Comprobante32, [Emisor] As CFDI32.Emisor32, [Receptor] As CFDI32.Receptor32, [Conceptos] As CFDI32.Conceptos32) As [String]

    Function CrearCadena([Comprobante] As CFDI32.Comprobante32, [Emisor] As CFDI32.Emisor32, [Receptor] As CFDI32.Receptor32, [Conceptos] As CFDI32.Conceptos32, [Complementos] As CFDI32.Complementos32, [Impuestos] As CFDI32.Impuestos32) As [String]

    Function CrearCadena([Comprobante] As CFDI32.Comprobante32, [Emisor] As CFDI32.Emisor32, [Receptor] As CFDI32.Receptor32, [Conceptos] As CFDI32.Conceptos32, [Complementos] As CFDI32.Complementos32) As [String]

End Interface
