' Declares the dual COM contract over the CFD22 types: CrearXML overloads take a SelloDigital
' string and a Ruta path and return Boolean, and CrearCadena overloads take only the document
' parts and return a String. Each group has four overloads covering every mix of the optional
' Complementos22 and Impuestos22 arguments, which always sit between Conceptos and the remaining
' parameters.
Imports System.Runtime.InteropServices

''' <summary>
''' InterfaceIsDual exposes the members through IDispatch for late-bound script callers and through
''' the vtable for early-bound callers, so both kinds of client can use one object.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface iCFD22
    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFD22.Comprobante22, [Emisor] As CFD22.Emisor22, [Receptor] As CFD22.Receptor22, [Conceptos] As CFD22.Conceptos22, [Impuestos] As CFD22.Impuestos22, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFD22.Comprobante22, [Emisor] As CFD22.Emisor22, [Receptor] As CFD22.Receptor22, [Conceptos] As CFD22.Conceptos22, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFD22.Comprobante22, [Emisor] As CFD22.Emisor22, [Receptor] As CFD22.Receptor22, [Conceptos] As CFD22.Conceptos22, [Complementos] As CFD22.Complementos22, [Impuestos] As CFD22.Impuestos22, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFD22.Comprobante22, [Emisor] As CFD22.Emisor22, [Receptor] As CFD22.Receptor22, [Conceptos] As CFD22.Conceptos22, [Complementos] As CFD22.Complementos22, [Ruta] As [String]) As Boolean

    Function CrearCadena([Comprobante] As CFD22.Comprobante22, [Emisor] As CFD22.Emisor22, [Receptor] As CFD22.Receptor22, [Conceptos] As CFD22.Conceptos22, [Impuestos] As CFD22.Impuestos22) As [String]

    Function CrearCadena([Comprobante] As CFD22.Comprobante22, [Emisor] As CFD22.Emisor22, [Receptor] As CFD22.Receptor22, [Conceptos] As CFD22.Conceptos22) As [String]

    Function CrearCadena([Comprobante] As CFD22.Comprobante22, [Emisor] As CFD22.Emisor22, [Receptor] As CFD22.Receptor22, [Conceptos] As CFD22.Conceptos22, [Complementos] As CFD22.Complementos22, [Impuestos] As CFD22.Impuestos22) As [String]

    Function CrearCadena([Comprobante] As CFD22.Comprobante22, [Emisor] As CFD22.Emisor22, [Receptor] As CFD22.Receptor22, [Conceptos] As CFD22.Conceptos22, [Complementos] As CFD22.Complementos22) As [String]

End Interface
