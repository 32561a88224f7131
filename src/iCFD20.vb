' Declares the dual COM contract for the CFD20 document types. Four CrearXML overloads take a
' SelloDigital string and a Ruta path and return success as a Boolean. Four CrearCadena overloads
' take the same document parts without those two and return a String. Within each group the
' overloads differ only in whether Complementos20, Impuestos20, both or neither are passed, so the
' caller picks the one matching the sections it has.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface iCFD20
    ''' <summary>
    ''' COM has no overloading, so COM clients see these same-named members under distinct decorated
    ''' names and must call the exported name of the overload they want.
    ''' </summary>
    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFD20.Comprobante20, [Emisor] As CFD20.Emisor20, [Receptor] As CFD20.Receptor20, [Conceptos] As CFD20.Conceptos20, [Impuestos] As CFD20.Impuestos20, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFD20.Comprobante20, [Emisor] As CFD20.Emisor20, [Receptor] As CFD20.Receptor20, [Conceptos] As CFD20.Conceptos20, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFD20.Comprobante20, [Emisor] As CFD20.Emisor20, [Receptor] As CFD20.Receptor20, [Conceptos] As CFD20.Conceptos20, [Complementos] As CFD20.Complementos20, [Impuestos] As CFD20.Impuestos20, [Ruta] As [String]) As Boolean

    Function CrearXML([SelloDigital] As [String], [Comprobante] As CFD20.Comprobante20, [Emisor] As CFD20.Emisor20, [Receptor] As CFD20.Receptor20, [Conceptos] As CFD20.Conceptos20, [Complementos] As CFD20.Complementos20, [Ruta] As [String]) As Boolean

    Function CrearCadena([Comprobante] As CFD20.Comprobante20, [Emisor] As CFD20.Emisor20, [Receptor] As CFD20.Receptor20, [Conceptos] As CFD20.Conceptos20, [Impuestos] As CFD20.Impuestos20) As [String]

    Function CrearCadena([Comprobante] As CFD20.Comprobante20, [Emisor] As CFD20.Emisor20, [Receptor] As CFD20.Receptor20, [Conceptos] As CFD20.Conceptos20) As [String]

    Function CrearCadena([Comprobante] As CFD20.Comprobante20, [Emisor] As CFD20.Emisor20, [Receptor] As CFD20.Receptor20, [Conceptos] As CFD20.Conceptos20, [Complementos] As CFD20.Complementos20, [Impuestos] As CFD20.Impuestos20) As [String]

    Function CrearCadena([Comprobante] As CFD20.Comprobante20, [Emisor] As CFD20.Emisor20, [Receptor] As CFD20.Receptor20, [Conceptos] As CFD20.Conceptos20, [Complementos] As CFD20.Complementos20) As [String]

End Interface
