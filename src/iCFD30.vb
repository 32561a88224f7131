' Declares the dual COM contract for the version 3.0 types, which come from the CFDI30 namespace.
' Four CrearXML overloads need a SelloDigital string and a target Ruta and answer with a Boolean,
' and four CrearCadena overloads return a String built from the same parts minus those two. The
' overloads vary only in whether Complementos30 and Impuestos30 are supplied.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface iCFD30
    ''' <summary>
    ''' The square brackets around names such as [String] and [Ruta] only escape the identifiers;
    ''' [String] is the ordinary System.String type.
    ''' </summary>
    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFDI30.Comprobante30, [Emisor] As CFDI30.Emisor30, [Receptor] As CFDI30.Receptor30, [Conceptos] As CFDI30.Conceptos30, [Impuestos] As CFDI30.Impuestos30, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFDI30.Comprobante30, [Emisor] As CFDI30.Emisor30, [Receptor] As CFDI30.Receptor30, [Conceptos] As CFDI30.Conceptos30, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFDI30.Comprobante30, [Emisor] As CFDI30.Emisor30, [Receptor] As CFDI30.Receptor30, [Conceptos] As CFDI30.Conceptos30, [Complementos] As CFDI30.Complementos30, [Impuestos] As CFDI30.Impuestos30, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFDI30.Comprobante30, [Emisor] As CFDI30.Emisor30, [Receptor] As CFDI30.Receptor30, [Conceptos] As CFDI30.Conceptos30, [Complementos] As CFDI30.Complementos30, [Ruta] As [String]) As Boolean

    Function CrearCadena([Comprobante] As CFDI30.Comprobante30, [Emisor] As CFDI30.Emisor30, [Receptor] As CFDI30.Receptor30, [Conceptos] As CFDI30.Conceptos30, [Impuestos] As CFDI30.Impuestos30) As [String]

    Function CrearCadena([Comprobante] As CFDI30.Comprobante30, [Emisor] As CFDI30.Emisor30, [Receptor] As CFDI30.Receptor30, [Conceptos] As CFDI30.Conceptos30) As [String]

    Function CrearCadena([Comprobante] As CFDI30.Comprobante30, [Emisor] As CFDI30.Emisor30, [Receptor] As CFDI30.Receptor30, [Conceptos] As CFDI30.Conceptos30, [Complementos] As CFDI30.Complementos30, [Impuestos] As CFDI30.Impuestos30) As [String]

    Function CrearCadena([Comprobante] As CFDI30.Comprobante30, [Emisor] As CFDI30.Emisor30, [Receptor] As CFDI30.Receptor30, [Conceptos] As CFDI30.Conceptos30, [Complementos] As CFDI30.Complementos30) As [String]

End Interface
