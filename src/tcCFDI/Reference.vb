' Client proxy for a SOAP web service: each remote operation is exposed as a blocking function
' that sends its arguments through Invoke and casts the first returned value, plus two async
' overloads that start the same call through InvokeAsync and report back through a matching
' Completed event. Each async path lazily caches one SendOrPostCallback per operation, and that
' callback wraps the framework's InvokeCompletedEventArgs into an operation-specific args object
' before raising the event. The endpoint URL comes from application settings in the constructor.
' The shadowed Url and UseDefaultCredentials properties share one flag that decides whether moving
' off a localhost endpoint drops the default credentials.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace tcCFDI
    
    ''' <summary>
    ''' The binding name ties every operation below to one SOAP binding. DebuggerStepThrough makes
    ''' the debugger step over these members instead of into them, and the designer category keeps
    ''' the class opening as code rather than in a designer surface.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServCFDISoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class ServCFDI
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these delegate fields stays Nothing until the first async call of its operation,
        ''' then holds the bound completion handler so later calls reuse the same delegate instead
        ''' of allocating a new one.
        ''' </summary>
        Private TimbrePruebaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelacionesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelacionesViejoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private TimbreProduccionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecepcionXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarRecepcionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarCodigoTimbreOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CantidadFoliosStandardOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CantidadFoliosPremiumOperationCompleted As System.Threading.SendOrPostCallback
        
        Private StatusNipOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CambiarPasswordOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GenerarLicenciaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarLicenciaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FirmaAutorizacionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AltaCertificadosOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarPasswordPanelCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RecuperarUsuarioPanelCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has chosen UseDefaultCredentials themselves; while False, the Url
        ''' setter may switch default credentials off when the endpoint moves away from localhost.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Builds the proxy pointed at the configured endpoint; credential defaults depend on
        ''' whether that endpoint is a localhost address on a high port.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter below, not straight to the base, so the
            ' localhost credential check runs on the configured value as well.
            Me.Url = My.MySettings.Default.evvizo_xml_com_tcCFDI_ServCFDI
            ' Example: a configured URL with host localhost and port 8080 passes the check (8080
            ' >= 1024), so default credentials are turned on; port 80 on localhost fails it and
            ' takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Setting the shadowed property marks the flag True as a side effect, so the next
                ' line has to run after this one to put it back to False; swapping them would
                ' leave the flag True and stop the Url setter from ever clearing these
                ' credentials.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any non-local endpoint the flag is marked as already decided, so later Url
                ' changes never touch UseDefaultCredentials on their own.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base URL so that credential defaults picked for a local endpoint do not
        ''' carry over to a remote one.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current URL is local, the caller never set
                ' credentials, and the new URL is not local. Example: moving from localhost:8080
                ' to any other host clears default credentials, while moving from localhost:8080
                ' to localhost:9090 keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit-choice flag stays False;
                    ' going through the shadowed setter would mark it True.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base URL is assigned last because the check above has to compare against the
                ' old value still held by the base.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment here counts as a deliberate choice and permanently disables the automatic
        ''' clearing done in the Url setter.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' One event per operation; each is raised only by its own completion callback, which the
        ''' base InvokeAsync machinery calls through the synchronization context captured when the
        ''' async call started.
        ''' </summary>
        Public Event TimbrePruebaCompleted As TimbrePruebaCompletedEventHandler
        
        Public Event CancelacionesCompleted As CancelacionesCompletedEventHandler
        
        Public Event CancelacionesViejoCompleted As CancelacionesViejoCompletedEventHandler
        
        Public Event TimbreProduccionCompleted As TimbreProduccionCompletedEventHandler
        
        Public Event RecepcionXMLCompleted As RecepcionXMLCompletedEventHandler
        
        Public Event RecuperarRecepcionCompleted As RecuperarRecepcionCompletedEventHandler
        
        Public Event RecuperarXMLCompleted As RecuperarXMLCompletedEventHandler
        
        Public Event RecuperarCodigoTimbreCompleted As RecuperarCodigoTimbreCompletedEventHandler
        
        Public Event CantidadFoliosStandardCompleted As CantidadFoliosStandardCompletedEventHandler
        
        Public Event CantidadFoliosPremiumCompleted As CantidadFoliosPremiumCompletedEventHandler
        
        Public Event StatusNipCompleted As StatusNipCompletedEventHandler
        
        Public Event CambiarPasswordCompleted As CambiarPasswordCompletedEventHandler
        
        Public Event GenerarLicenciaCompleted As GenerarLicenciaCompletedEventHandler
        
        Public Event RecuperarLicenciaCompleted As RecuperarLicenciaCompletedEventHandler
        
        Public Event FirmaAutorizacionCompleted As FirmaAutorizacionCompletedEventHandler
        
        Public Event AltaCertificadosCompleted As AltaCertificadosCompletedEventHandler
        
        Public Event RecuperarPasswordPanelCFDICompleted As RecuperarPasswordPanelCFDICompletedEventHandler
        
        Public Event RecuperarUsuarioPanelCFDICompleted As RecuperarUsuarioPanelCFDICompletedEventHandler
        
        ''' <summary>
        ''' The attribute fixes the SOAPAction and namespaces and uses literal, wrapped style, so
        ''' the arguments travel inside one element named after the operation, in the order given in
        ''' the array below.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TimbrePrueba", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TimbrePrueba(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal XML As Byte(), ByVal Usuario As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Invoke blocks until the response arrives; a SOAP fault or transport error surfaces
            ' as an exception here instead of as a return value.
            Dim results() As Object = Me.Invoke("TimbrePrueba", New Object() {XML, Usuario})
            ' The wrapped response carries a single return element, so index 0 is the whole
            ' result; a Nothing in that slot yields Nothing rather than an empty array.
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes no user state, so a call started this way can only be
        ''' cancelled by calling CancelAsync with Nothing.
        ''' </summary>
        Public Overloads Sub TimbrePruebaAsync(ByVal XML As Byte(), ByVal Usuario As String)
            Me.TimbrePruebaAsync(XML, Usuario, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns right away; the result reaches the caller only through TimbrePruebaCompleted, so
        ''' a handler has to be attached before the call completes.
        ''' </summary>
        Public Overloads Sub TimbrePruebaAsync(ByVal XML As Byte(), ByVal Usuario As String, ByVal userState As Object)
            ' The delegate is created on first use and reused afterwards; several concurrent calls
            ' share it and are told apart by their userState.
            If (Me.TimbrePruebaOperationCompleted Is Nothing) Then
                Me.TimbrePruebaOperationCompleted = AddressOf Me.OnTimbrePruebaOperationCompleted
            End If
            ' Same operation name and argument order as the blocking call; userState is handed
            ' back untouched in the completion args and is also the key CancelAsync uses.
            Me.InvokeAsync("TimbrePrueba", New Object() {XML, Usuario}, Me.TimbrePruebaOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the async call finishes, fails or is cancelled; arg is always the
        ''' InvokeCompletedEventArgs built by the base class.
        ''' </summary>
        Private Sub OnTimbrePruebaOperationCompleted(ByVal arg As Object)
            ' TimbrePruebaCompletedEvent is the hidden backing field of the event; when nobody has
            ' subscribed, the result and any error are simply discarded.
            If (Not (Me.TimbrePruebaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are passed through as they are, so a handler has to check
                ' them before reading the result from Results.
                RaiseEvent TimbrePruebaCompleted(Me, New TimbrePruebaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the account, password and XML bytes in that order; the response, like the request
        ''' XML, is a base64-encoded byte array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Cancelaciones", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Cancelaciones(ByVal CuentaNIP As String, ByVal Password As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal XML As Byte()) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Argument order in this array must match the parameter order the service declares,
            ' since the wrapped request is built element by element from it.
            Dim results() As Object = Me.Invoke("Cancelaciones", New Object() {CuentaNIP, Password, XML})
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing state to the four-argument overload below.
        ''' </summary>
        Public Overloads Sub CancelacionesAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte)
            Me.CancelacionesAsync(CuentaNIP, Password, XML, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts Cancelaciones without blocking and delivers the byte-array result through
        ''' CancelacionesCompleted.
        ''' </summary>
        Public Overloads Sub CancelacionesAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte, ByVal userState As Object)
            If (Me.CancelacionesOperationCompleted Is Nothing) Then
                Me.CancelacionesOperationCompleted = AddressOf Me.OnCancelacionesOperationCompleted
            End If
            Me.InvokeAsync("Cancelaciones", New Object() {CuentaNIP, Password, XML}, Me.CancelacionesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the framework result for CancelacionesCompleted; nothing is raised if no handler
        ''' is attached.
        ''' </summary>
        Private Sub OnCancelacionesOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelacionesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelacionesCompleted(Me, New CancelacionesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Six values are sent: four strings, an array of UUID strings serialized as repeated
        ''' elements, and the pfx bytes encoded as base64.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CancelacionesViejo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelacionesViejo(ByVal nip As String, ByVal key As String, ByVal rfc As String, ByVal UUID() As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal pfx() As Byte, ByVal Password As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' An empty UUID array is still sent as an empty array element; a Nothing array is
            ' serialized per the XML serializer's null handling.
            Dim results() As Object = Me.Invoke("CancelacionesViejo", New Object() {nip, key, rfc, UUID, pfx, Password})
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Overload that carries no user state, so concurrent calls of this operation started
        ''' through it cannot be told apart in the event.
        ''' </summary>
        Public Overloads Sub CancelacionesViejoAsync(ByVal nip As String, ByVal key As String, ByVal rfc As String, ByVal UUID() As String, ByVal pfx() As Byte, ByVal Password As String)
            Me.CancelacionesViejoAsync(nip, key, rfc, UUID, pfx, Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same six arguments as the blocking call, in the same order, plus the caller's state
        ''' object.
        ''' </summary>
        Public Overloads Sub CancelacionesViejoAsync(ByVal nip As String, ByVal key As String, ByVal rfc As String, ByVal UUID() As String, ByVal pfx() As Byte, ByVal Password As String, ByVal userState As Object)
            If (Me.CancelacionesViejoOperationCompleted Is Nothing) Then
                Me.CancelacionesViejoOperationCompleted = AddressOf Me.OnCancelacionesViejoOperationCompleted
            End If
            Me.InvokeAsync("CancelacionesViejo", New Object() {nip, key, rfc, UUID, pfx, Password}, Me.CancelacionesViejoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the completion data into CancelacionesViejoCompletedEventArgs before raising
        ''' the event.
        ''' </summary>
        Private Sub OnCancelacionesViejoOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelacionesViejoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelacionesViejoCompleted(Me, New CancelacionesViejoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same argument shape as Cancelaciones (account, password, base64 XML) and also answers
        ''' with base64 bytes, but it is dispatched under its own SOAPAction.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TimbreProduccion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TimbreProduccion(ByVal CuentaNIP As String, ByVal Password As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal XML As Byte()) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Blocks until the service answers; any fault is thrown from here.
            Dim results() As Object = Me.Invoke("TimbreProduccion", New Object() {CuentaNIP, Password, XML})
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Starts TimbreProduccion with no user state.
        ''' </summary>
        Public Overloads Sub TimbreProduccionAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte)
            Me.TimbreProduccionAsync(CuentaNIP, Password, XML, Nothing)
        End Sub
        
        ''' <summary>
        ''' The result bytes arrive through TimbreProduccionCompleted rather than being returned.
        ''' </summary>
        Public Overloads Sub TimbreProduccionAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte, ByVal userState As Object)
            If (Me.TimbreProduccionOperationCompleted Is Nothing) Then
                Me.TimbreProduccionOperationCompleted = AddressOf Me.OnTimbreProduccionOperationCompleted
            End If
            Me.InvokeAsync("TimbreProduccion", New Object() {CuentaNIP, Password, XML}, Me.TimbreProduccionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Only raises the event when a subscriber exists, so an unsubscribed call finishes
        ''' silently even when it failed.
        ''' </summary>
        Private Sub OnTimbreProduccionOperationCompleted(ByVal arg As Object)
            If (Not (Me.TimbreProduccionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent TimbreProduccionCompleted(Me, New TimbreProduccionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends two base64 byte arrays, the XML and CertificadoPAC, after the account and
        ''' password, and gets back a Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecepcionXML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecepcionXML(ByVal CuentaNIP As String, ByVal Password As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal XML() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal CertificadoPAC() As Byte) As Boolean
            Dim results() As Object = Me.Invoke("RecepcionXML", New Object() {CuentaNIP, Password, XML, CertificadoPAC})
            ' CType unboxes the deserialized Boolean; the blocking call cannot report anything
            ' beyond True or False except by throwing.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Five-argument overload that forwards with no user state.
        ''' </summary>
        Public Overloads Sub RecepcionXMLAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte, ByVal CertificadoPAC() As Byte)
            Me.RecepcionXMLAsync(CuentaNIP, Password, XML, CertificadoPAC, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts RecepcionXML asynchronously with both byte arrays in the same positions as the
        ''' blocking call.
        ''' </summary>
        Public Overloads Sub RecepcionXMLAsync(ByVal CuentaNIP As String, ByVal Password As String, ByVal XML() As Byte, ByVal CertificadoPAC() As Byte, ByVal userState As Object)
            If (Me.RecepcionXMLOperationCompleted Is Nothing) Then
                Me.RecepcionXMLOperationCompleted = AddressOf Me.OnRecepcionXMLOperationCompleted
            End If
            Me.InvokeAsync("RecepcionXML", New Object() {CuentaNIP, Password, XML, CertificadoPAC}, Me.RecepcionXMLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Packs the Boolean outcome, error and cancel flag into RecepcionXMLCompletedEventArgs.
        ''' </summary>
        Private Sub OnRecepcionXMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecepcionXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RecepcionXMLCompleted(Me, New RecepcionXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The only operation here that returns a String array; the response element holds a
        ''' repeated list of strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarRecepcion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarRecepcion(ByVal RFC As String, ByVal Usuario As String) As String()
            Dim results() As Object = Me.Invoke("RecuperarRecepcion", New Object() {RFC, Usuario})
            ' An empty list comes back as a zero-length array; a missing element may come back as
            ' Nothing, so callers should check both.
            Return CType(results(0),String())
        End Function
        
        ''' <summary>
        ''' Starts RecuperarRecepcion with only the RFC and user name.
        ''' </summary>
        Public Overloads Sub RecuperarRecepcionAsync(ByVal RFC As String, ByVal Usuario As String)
            Me.RecuperarRecepcionAsync(RFC, Usuario, Nothing)
        End Sub
        
        ''' <summary>
        ''' The string array reaches the caller through RecuperarRecepcionCompleted.
        ''' </summary>
        Public Overloads Sub RecuperarRecepcionAsync(ByVal RFC As String, ByVal Usuario As String, ByVal userState As Object)
            If (Me.RecuperarRecepcionOperationCompleted Is Nothing) Then
                Me.RecuperarRecepcionOperationCompleted = AddressOf Me.OnRecuperarRecepcionOperationCompleted
            End If
            Me.InvokeAsync("RecuperarRecepcion", New Object() {RFC, Usuario}, Me.RecuperarRecepcionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises RecuperarRecepcionCompleted with the framework's results array, which holds the
        ''' string array at index 0.
        ''' </summary>
        Private Sub OnRecuperarRecepcionOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarRecepcionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RecuperarRecepcionCompleted(Me, New RecuperarRecepcionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes one string code and returns the matching XML as base64-decoded bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarXML", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarXML(ByVal CodigoTimbre As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' A one-element argument array, since the request wraps a single CodigoTimbre element.
            Dim results() As Object = Me.Invoke("RecuperarXML", New Object() {CodigoTimbre})
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Forwards to the overload with user state set to Nothing.
        ''' </summary>
        Public Overloads Sub RecuperarXMLAsync(ByVal CodigoTimbre As String)
            Me.RecuperarXMLAsync(CodigoTimbre, Nothing)
        End Sub
        
        ''' <summary>
        ''' Async form of RecuperarXML; the bytes are delivered in the completion event.
        ''' </summary>
        Public Overloads Sub RecuperarXMLAsync(ByVal CodigoTimbre As String, ByVal userState As Object)
            If (Me.RecuperarXMLOperationCompleted Is Nothing) Then
                Me.RecuperarXMLOperationCompleted = AddressOf Me.OnRecuperarXMLOperationCompleted
            End If
            Me.InvokeAsync("RecuperarXML", New Object() {CodigoTimbre}, Me.RecuperarXMLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards completion of RecuperarXML to its event subscribers, if any.
        ''' </summary>
        Private Sub OnRecuperarXMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RecuperarXMLCompleted(Me, New RecuperarXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a UUID and an RFC, in that order, and receives a single string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarCodigoTimbre", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarCodigoTimbre(ByVal UUID As String, ByVal RFC As String) As String
            Dim results() As Object = Me.Invoke("RecuperarCodigoTimbre", New Object() {UUID, RFC})
            ' The string is returned as deserialized; an absent value gives Nothing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts RecuperarCodigoTimbre without a user state.
        ''' </summary>
        Public Overloads Sub RecuperarCodigoTimbreAsync(ByVal UUID As String, ByVal RFC As String)
            Me.RecuperarCodigoTimbreAsync(UUID, RFC, Nothing)
        End Sub
        
        ''' <summary>
        ''' Both string arguments keep the blocking call's order inside the array.
        ''' </summary>
        Public Overloads Sub RecuperarCodigoTimbreAsync(ByVal UUID As String, ByVal RFC As String, ByVal userState As Object)
            If (Me.RecuperarCodigoTimbreOperationCompleted Is Nothing) Then
                Me.RecuperarCodigoTimbreOperationCompleted = AddressOf Me.OnRecuperarCodigoTimbreOperationCompleted
            End If
            Me.InvokeAsync("RecuperarCodigoTimbre", New Object() {UUID, RFC}, Me.RecuperarCodigoTimbreOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises RecuperarCodigoTimbreCompleted with the single string result inside Results.
        ''' </summary>
        Private Sub OnRecuperarCodigoTimbreOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarCodigoTimbreCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RecuperarCodigoTimbreCompleted(Me, New RecuperarCodigoTimbreCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Resultado is an input parameter sent by value as the second element; the count comes
        ''' back only as the function's Integer return value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CantidadFoliosStandard", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CantidadFoliosStandard(ByVal CuentaNIP As String, ByVal Resultado As Integer) As Integer
            Dim results() As Object = Me.Invoke("CantidadFoliosStandard", New Object() {CuentaNIP, Resultado})
            ' Unboxes the deserialized Integer; a missing response element would make this
            ' conversion fail instead of returning zero.
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Starts CantidadFoliosStandard with no user state.
        ''' </summary>
        Public Overloads Sub CantidadFoliosStandardAsync(ByVal CuentaNIP As String, ByVal Resultado As Integer)
            Me.CantidadFoliosStandardAsync(CuentaNIP, Resultado, Nothing)
        End Sub
        
        ''' <summary>
        ''' The Integer argument is boxed into the Object array here and unboxed again by the
        ''' serializer when the request is written.
        ''' </summary>
        Public Overloads Sub CantidadFoliosStandardAsync(ByVal CuentaNIP As String, ByVal Resultado As Integer, ByVal userState As Object)
            If (Me.CantidadFoliosStandardOperationCompleted Is Nothing) Then
                Me.CantidadFoliosStandardOperationCompleted = AddressOf Me.OnCantidadFoliosStandardOperationCompleted
            End If
            Me.InvokeAsync("CantidadFoliosStandard", New Object() {CuentaNIP, Resultado}, Me.CantidadFoliosStandardOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Delivers the Integer result through CantidadFoliosStandardCompleted.
        ''' </summary>
        Private Sub OnCantidadFoliosStandardOperationCompleted(ByVal arg As Object)
            If (Not (Me.CantidadFoliosStandardCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CantidadFoliosStandardCompleted(Me, New CantidadFoliosStandardCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the account plus a month and a year as separate Integers; the client passes them
        ''' as given and does no range checking, so, for example, a month of 13 is sent as is.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CantidadFoliosPremium", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CantidadFoliosPremium(ByVal CuentaNIP As String, ByVal Mes As Integer, ByVal Año As Integer) As Integer
            ' Order is account, Mes, Año, matching the method's parameters.
            Dim results() As Object = Me.Invoke("CantidadFoliosPremium", New Object() {CuentaNIP, Mes, Año})
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing user state.
        ''' </summary>
        Public Overloads Sub CantidadFoliosPremiumAsync(ByVal CuentaNIP As String, ByVal Mes As Integer, ByVal Año As Integer)
            Me.CantidadFoliosPremiumAsync(CuentaNIP, Mes, Año, Nothing)
        End Sub
        
        ''' <summary>
        ''' Async form; the three inputs are boxed in the same order as in the blocking call.
        ''' </summary>
        Public Overloads Sub CantidadFoliosPremiumAsync(ByVal CuentaNIP As String, ByVal Mes As Integer, ByVal Año As Integer, ByVal userState As Object)
            If (Me.CantidadFoliosPremiumOperationCompleted Is Nothing) Then
                Me.CantidadFoliosPremiumOperationCompleted = AddressOf Me.OnCantidadFoliosPremiumOperationCompleted
            End If
            Me.InvokeAsync("CantidadFoliosPremium", New Object() {CuentaNIP, Mes, Año}, Me.CantidadFoliosPremiumOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises CantidadFoliosPremiumCompleted carrying the Integer result.
        ''' </summary>
        Private Sub OnCantidadFoliosPremiumOperationCompleted(ByVal arg As Object)
            If (Not (Me.CantidadFoliosPremiumCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CantidadFoliosPremiumCompleted(Me, New CantidadFoliosPremiumCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends only the account and gets an Integer back; the client gives the number no meaning
        ''' and returns it unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/StatusNip", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function StatusNip(ByVal CuentaNIP As String) As Integer
            Dim results() As Object = Me.Invoke("StatusNip", New Object() {CuentaNIP})
            ' Unboxes the Integer result from the single response element.
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Starts StatusNip with no user state.
        ''' </summary>
        Public Overloads Sub StatusNipAsync(ByVal CuentaNIP As String)
            Me.StatusNipAsync(CuentaNIP, Nothing)
        End Sub
        
        ''' <summary>
        ''' The Integer result arrives through StatusNipCompleted.
        ''' </summary>
        Public Overloads Sub StatusNipAsync(ByVal CuentaNIP As String, ByVal userState As Object)
            If (Me.StatusNipOperationCompleted Is Nothing) Then
                Me.StatusNipOperationCompleted = AddressOf Me.OnStatusNipOperationCompleted
            End If
            Me.InvokeAsync("StatusNip", New Object() {CuentaNIP}, Me.StatusNipOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Skips the event entirely when nobody has subscribed.
        ''' </summary>
        Private Sub OnStatusNipOperationCompleted(ByVal arg As Object)
            If (Not (Me.StatusNipCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent StatusNipCompleted(Me, New StatusNipCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the account, current password and new password, in that order, and returns the
        ''' service's Boolean answer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CambiarPassword", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CambiarPassword(ByVal CuentaNIP As String, ByVal PasswordActual As String, ByVal PasswordNuevo As String) As Boolean
            ' Swapping the two password arguments here would send them under each other's element
            ' names, because the wrapped request is built positionally.
            Dim results() As Object = Me.Invoke("CambiarPassword", New Object() {CuentaNIP, PasswordActual, PasswordNuevo})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Starts CambiarPassword with no user state.
        ''' </summary>
        Public Overloads Sub CambiarPasswordAsync(ByVal CuentaNIP As String, ByVal PasswordActual As String, ByVal PasswordNuevo As String)
            Me.CambiarPasswordAsync(CuentaNIP, PasswordActual, PasswordNuevo, Nothing)
        End Sub
        
        ''' <summary>
        ''' Async form of CambiarPassword with the same three strings.
        ''' </summary>
        Public Overloads Sub CambiarPasswordAsync(ByVal CuentaNIP As String, ByVal PasswordActual As String, ByVal PasswordNuevo As String, ByVal userState As Object)
            If (Me.CambiarPasswordOperationCompleted Is Nothing) Then
                Me.CambiarPasswordOperationCompleted = AddressOf Me.OnCambiarPasswordOperationCompleted
            End If
            Me.InvokeAsync("CambiarPassword", New Object() {CuentaNIP, PasswordActual, PasswordNuevo}, Me.CambiarPasswordOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises CambiarPasswordCompleted with the Boolean outcome.
        ''' </summary>
        Private Sub OnCambiarPasswordOperationCompleted(ByVal arg As Object)
            If (Not (Me.CambiarPasswordCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CambiarPasswordCompleted(Me, New CambiarPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a user name and an RFC and returns one string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GenerarLicencia", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GenerarLicencia(ByVal Usuario As String, ByVal RFC As String) As String
            Dim results() As Object = Me.Invoke("GenerarLicencia", New Object() {Usuario, RFC})
            ' The deserialized string is returned unchanged.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts GenerarLicencia with no user state.
        ''' </summary>
        Public Overloads Sub GenerarLicenciaAsync(ByVal Usuario As String, ByVal RFC As String)
            Me.GenerarLicenciaAsync(Usuario, RFC, Nothing)
        End Sub
        
        ''' <summary>
        ''' Delivers the string through GenerarLicenciaCompleted.
        ''' </summary>
        Public Overloads Sub GenerarLicenciaAsync(ByVal Usuario As String, ByVal RFC As String, ByVal userState As Object)
            If (Me.GenerarLicenciaOperationCompleted Is Nothing) Then
                Me.GenerarLicenciaOperationCompleted = AddressOf Me.OnGenerarLicenciaOperationCompleted
            End If
            Me.InvokeAsync("GenerarLicencia", New Object() {Usuario, RFC}, Me.GenerarLicenciaOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the framework completion data for GenerarLicenciaCompleted.
        ''' </summary>
        Private Sub OnGenerarLicenciaOperationCompleted(ByVal arg As Object)
            If (Not (Me.GenerarLicenciaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GenerarLicenciaCompleted(Me, New GenerarLicenciaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same argument pair and string return as GenerarLicencia, but dispatched as its own
        ''' operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarLicencia", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarLicencia(ByVal Usuario As String, ByVal RFC As String) As String
            Dim results() As Object = Me.Invoke("RecuperarLicencia", New Object() {Usuario, RFC})
            ' Returns the string from the single response element.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts RecuperarLicencia with no user state.
        ''' </summary>
        Public Overloads Sub RecuperarLicenciaAsync(ByVal Usuario As String, ByVal RFC As String)
            Me.RecuperarLicenciaAsync(Usuario, RFC, Nothing)
        End Sub
        
        ''' <summary>
        ''' Async form of RecuperarLicencia.
        ''' </summary>
        Public Overloads Sub RecuperarLicenciaAsync(ByVal Usuario As String, ByVal RFC As String, ByVal userState As Object)
            If (Me.RecuperarLicenciaOperationCompleted Is Nothing) Then
                Me.RecuperarLicenciaOperationCompleted = AddressOf Me.OnRecuperarLicenciaOperationCompleted
            End If
            Me.InvokeAsync("RecuperarLicencia", New Object() {Usuario, RFC}, Me.RecuperarLicenciaOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises RecuperarLicenciaCompleted when a handler is attached.
        ''' </summary>
        Private Sub OnRecuperarLicenciaOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarLicenciaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RecuperarLicenciaCompleted(Me, New RecuperarLicenciaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The widest operation here: seven values, with the Cer and Key byte arrays in the fourth
        ''' and fifth positions, both sent as base64 text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FirmaAutorizacion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FirmaAutorizacion(ByVal RFC As String, ByVal RazonSocial As String, ByVal Email As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Cer() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Key() As Byte, ByVal Password As String, ByVal Distribuidor As String) As Boolean
            ' The array order has to match the parameter list exactly, since each value is written
            ' under the element name at the same position.
            Dim results() As Object = Me.Invoke("FirmaAutorizacion", New Object() {RFC, RazonSocial, Email, Cer, Key, Password, Distribuidor})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Seven-argument overload that forwards with no user state.
        ''' </summary>
        Public Overloads Sub FirmaAutorizacionAsync(ByVal RFC As String, ByVal RazonSocial As String, ByVal Email As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal Distribuidor As String)
            Me.FirmaAutorizacionAsync(RFC, RazonSocial, Email, Cer, Key, Password, Distribuidor, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts FirmaAutorizacion without blocking; the Boolean arrives in the completion event.
        ''' </summary>
        Public Overloads Sub FirmaAutorizacionAsync(ByVal RFC As String, ByVal RazonSocial As String, ByVal Email As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal Distribuidor As String, ByVal userState As Object)
            If (Me.FirmaAutorizacionOperationCompleted Is Nothing) Then
                Me.FirmaAutorizacionOperationCompleted = AddressOf Me.OnFirmaAutorizacionOperationCompleted
            End If
            Me.InvokeAsync("FirmaAutorizacion", New Object() {RFC, RazonSocial, Email, Cer, Key, Password, Distribuidor}, Me.FirmaAutorizacionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises FirmaAutorizacionCompleted with the Boolean result, error and cancel flag.
        ''' </summary>
        Private Sub OnFirmaAutorizacionOperationCompleted(ByVal arg As Object)
            If (Not (Me.FirmaAutorizacionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent FirmaAutorizacionCompleted(Me, New FirmaAutorizacionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends an RFC, the Cer and Key bytes and a password, and returns a Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AltaCertificados", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AltaCertificados(ByVal RFC As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Cer() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Key() As Byte, ByVal Password As String) As Boolean
            ' Four arguments in the order RFC, Cer, Key, Password, the same shape used by the two
            ' panel recovery operations below.
            Dim results() As Object = Me.Invoke("AltaCertificados", New Object() {RFC, Cer, Key, Password})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Starts AltaCertificados with no user state.
        ''' </summary>
        Public Overloads Sub AltaCertificadosAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String)
            Me.AltaCertificadosAsync(RFC, Cer, Key, Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Async form with the same four arguments.
        ''' </summary>
        Public Overloads Sub AltaCertificadosAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal userState As Object)
            If (Me.AltaCertificadosOperationCompleted Is Nothing) Then
                Me.AltaCertificadosOperationCompleted = AddressOf Me.OnAltaCertificadosOperationCompleted
            End If
            Me.InvokeAsync("AltaCertificados", New Object() {RFC, Cer, Key, Password}, Me.AltaCertificadosOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises AltaCertificadosCompleted carrying the Boolean result.
        ''' </summary>
        Private Sub OnAltaCertificadosOperationCompleted(ByVal arg As Object)
            If (Not (Me.AltaCertificadosCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AltaCertificadosCompleted(Me, New AltaCertificadosCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same inputs as AltaCertificados but returns a string instead of a Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarPasswordPanelCFDI", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarPasswordPanelCFDI(ByVal RFC As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Cer() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Key() As Byte, ByVal Password As String) As String
            ' Blocks until the string response arrives or a fault is thrown.
            Dim results() As Object = Me.Invoke("RecuperarPasswordPanelCFDI", New Object() {RFC, Cer, Key, Password})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts RecuperarPasswordPanelCFDI with no user state.
        ''' </summary>
        Public Overloads Sub RecuperarPasswordPanelCFDIAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String)
            Me.RecuperarPasswordPanelCFDIAsync(RFC, Cer, Key, Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' The string result is delivered through RecuperarPasswordPanelCFDICompleted.
        ''' </summary>
        Public Overloads Sub RecuperarPasswordPanelCFDIAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal userState As Object)
            If (Me.RecuperarPasswordPanelCFDIOperationCompleted Is Nothing) Then
                Me.RecuperarPasswordPanelCFDIOperationCompleted = AddressOf Me.OnRecuperarPasswordPanelCFDIOperationCompleted
            End If
            Me.InvokeAsync("RecuperarPasswordPanelCFDI", New Object() {RFC, Cer, Key, Password}, Me.RecuperarPasswordPanelCFDIOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the completion data for RecuperarPasswordPanelCFDICompleted.
        ''' </summary>
        Private Sub OnRecuperarPasswordPanelCFDIOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarPasswordPanelCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RecuperarPasswordPanelCFDICompleted(Me, New RecuperarPasswordPanelCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shares its argument list with the previous operation; only the operation name and result
        ''' differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RecuperarUsuarioPanelCFDI", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RecuperarUsuarioPanelCFDI(ByVal RFC As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Cer() As Byte, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal Key() As Byte, ByVal Password As String) As String
            ' Returns the string from index 0 of the wrapped response.
            Dim results() As Object = Me.Invoke("RecuperarUsuarioPanelCFDI", New Object() {RFC, Cer, Key, Password})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts RecuperarUsuarioPanelCFDI with no user state.
        ''' </summary>
        Public Overloads Sub RecuperarUsuarioPanelCFDIAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String)
            Me.RecuperarUsuarioPanelCFDIAsync(RFC, Cer, Key, Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Async form of RecuperarUsuarioPanelCFDI.
        ''' </summary>
        Public Overloads Sub RecuperarUsuarioPanelCFDIAsync(ByVal RFC As String, ByVal Cer() As Byte, ByVal Key() As Byte, ByVal Password As String, ByVal userState As Object)
            If (Me.RecuperarUsuarioPanelCFDIOperationCompleted Is Nothing) Then
                Me.RecuperarUsuarioPanelCFDIOperationCompleted = AddressOf Me.OnRecuperarUsuarioPanelCFDIOperationCompleted
            End If
            Me.InvokeAsync("RecuperarUsuarioPanelCFDI", New Object() {RFC, Cer, Key, Password}, Me.RecuperarUsuarioPanelCFDIOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises RecuperarUsuarioPanelCFDICompleted, the last completion event in the class.
        ''' </summary>
        Private Sub OnRecuperarUsuarioPanelCFDIOperationCompleted(ByVal arg As Object)
            If (Not (Me.RecuperarUsuarioPanelCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RecuperarUsuarioPanelCFDICompleted(Me, New RecuperarUsuarioPanelCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call started with the same userState; its Completed event then
        ''' reports Cancelled as True instead of delivering a result.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL points at localhost on a non-privileged port; the constructor and
        ''' the Url setter both rely on it.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and the shared empty-string instance count as not local, so an unset URL
            ' never triggers the credential logic.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws on a relative or malformed URL, so such a value fails in
            ' the constructor or the Url setter instead of returning False.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Every other URL, including localhost on port 80, counts as remote.
            Return false
        End Function
    End Class
    
End Namespace
