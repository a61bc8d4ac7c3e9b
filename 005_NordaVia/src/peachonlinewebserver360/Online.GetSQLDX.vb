' Client-side proxy methods for a remote SOAP service. Each operation can be called as a blocking
' function, which passes its arguments to Invoke and casts the first returned value to String.
' Most operations can also be called as an asynchronous pair: the call is started through
' InvokeAsync, and a private On...OperationCompleted handler later raises that operation's typed
' Completed event. The asynchronous path keeps one cached callback delegate per operation in a
' field that is filled on first use. Arguments travel as positional object arrays whose order must
' match the declared parameters. The SOAP action and the request and response namespaces come from
' each method's SoapDocumentMethod attribute.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace peachonlinewebserver360
    
    Partial Public Class Online
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for the GetSQLDS asynchronous call. The framework hands the outcome
        ''' over boxed as Object, so it is cast back to InvokeCompletedEventArgs before being
        ''' rewrapped in the operation's own event args.
        ''' </summary>
        Private Sub OnGetSQLDSOperationCompleted(ByVal arg As Object)
            ' GetSQLDSCompletedEvent is the hidden delegate field that VB creates for the
            ' GetSQLDSCompleted event. Testing it first skips building event args when no handler
            ' is attached, so the result of an unobserved call is simply dropped.
            If (Not (Me.GetSQLDSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState pass through unchanged. A handler
                ' therefore sees the same userState object that was supplied when the call
                ' started, and can use it to tell overlapping calls apart.
                RaiseEvent GetSQLDSCompleted(Me, New GetSQLDSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Document/literal wrapped binding: the request body is a single element named after the
        ''' operation, with one child element per parameter, and the first string is sent as the
        ''' SOAPAction. Renaming the method or its parameters changes the message the server
        ''' receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetSQLDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSQLDX(ByVal strSql As String, ByVal strCon As String) As String
            ' Invoke finds this method's SOAP metadata by the name given and serializes the array
            ' entries in parameter order. It blocks until the response arrives and returns the
            ' response values as an array. A SOAP fault surfaces here as an exception, not as a
            ' return value.
            Dim results() As Object = Me.Invoke("GetSQLDX", New Object() {strSql, strCon})
            ' Element 0 holds the operation's return value. CType turns it into a String, so a
            ' null result stays Nothing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Shorthand overload that starts the call with no user state. Handlers then receive
        ''' Nothing as UserState and cannot use it to tell concurrent GetSQLDX calls apart.
        ''' </summary>
        Public Overloads Sub GetSQLDXAsync(ByVal strSql As String, ByVal strCon As String)
            Me.GetSQLDXAsync(strSql, strCon, Nothing)
        End Sub
        
        Public Overloads Sub GetSQLDXAsync(ByVal strSql As String, ByVal strCon As String, ByVal userState As Object)
            ' The callback delegate is created only when the field is still empty. It is then
            ' cached, so every later GetSQLDX call reuses the same delegate instance.
            If (Me.GetSQLDXOperationCompleted Is Nothing) Then
                Me.GetSQLDXOperationCompleted = AddressOf Me.OnGetSQLDXOperationCompleted
            End If
            ' InvokeAsync returns at once. The completion is posted back through the
            ' synchronization context that was current when the call started, so on a UI thread
            ' the GetSQLDXCompleted event fires on that same thread.
            Me.InvokeAsync("GetSQLDX", New Object() {strSql, strCon}, Me.GetSQLDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same repackaging as the GetSQLDS handler above, applied to the GetSQLDX results.
        ''' </summary>
        Private Sub OnGetSQLDXOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSQLDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The server's String result is still inside Results here. It is handed to
                ' GetSQLDXCompletedEventArgs together with any Error and the Cancelled flag,
                ' rather than being read directly.
                RaiseEvent GetSQLDXCompleted(Me, New GetSQLDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same wrapped literal binding as GetSQLDX. Here the first argument is a string named ds,
        ''' which is sent without any transformation by this proxy.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateSQLDS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateSQLDS(ByVal ds As String, ByVal strCon As String) As String
            ' The object array must list ds before strCon. Swapping them would put each value into
            ' the other's child element on the wire.
            Dim results() As Object = Me.Invoke("UpdateSQLDS", New Object() {ds, strCon})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts UpdateSQLDS with Nothing as user state. The three-argument overload below does
        ''' the actual work.
        ''' </summary>
        Public Overloads Sub UpdateSQLDSAsync(ByVal ds As String, ByVal strCon As String)
            Me.UpdateSQLDSAsync(ds, strCon, Nothing)
        End Sub
        
        Public Overloads Sub UpdateSQLDSAsync(ByVal ds As String, ByVal strCon As String, ByVal userState As Object)
            ' Lazy, one-time creation of the UpdateSQLDS callback delegate. It follows the same
            ' caching rule as the other async starters.
            If (Me.UpdateSQLDSOperationCompleted Is Nothing) Then
                Me.UpdateSQLDSOperationCompleted = AddressOf Me.OnUpdateSQLDSOperationCompleted
            End If
            ' Because completion comes later through OnUpdateSQLDSOperationCompleted, any error
            ' from the server shows up as the Error of the completed event args, not as an
            ' exception at this call.
            Me.InvokeAsync("UpdateSQLDS", New Object() {ds, strCon}, Me.UpdateSQLDSOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateSQLDSOperationCompleted(ByVal arg As Object)
            ' The completion is only surfaced when something is subscribed to
            ' UpdateSQLDSCompleted.
            If (Not (Me.UpdateSQLDSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateSQLDSCompleted(Me, New UpdateSQLDSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' AVersion takes no arguments, so its wrapped request element is empty. The response still
        ''' carries one String value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AVersion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AVersion() As String
            ' New Object(-1) {} declares an array whose upper bound is -1, which means zero
            ' elements. This matches the parameterless signature, while Invoke still receives an
            ' array.
            Dim results() As Object = Me.Invoke("AVersion", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts AVersion asynchronously with Nothing as user state.
        ''' </summary>
        Public Overloads Sub AVersionAsync()
            Me.AVersionAsync(Nothing)
        End Sub
        
        Public Overloads Sub AVersionAsync(ByVal userState As Object)
            If (Me.AVersionOperationCompleted Is Nothing) Then
                Me.AVersionOperationCompleted = AddressOf Me.OnAVersionOperationCompleted
            End If
            ' The empty argument array is built again on each call, just as in the blocking
            ' version.
            Me.InvokeAsync("AVersion", New Object(-1) {}, Me.AVersionOperationCompleted, userState)
        End Sub
        
        Private Sub OnAVersionOperationCompleted(ByVal arg As Object)
            ' If no handler is attached to AVersionCompleted, the version string returned by the
            ' server is discarded.
            If (Not (Me.AVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AVersionCompleted(Me, New AVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' First of several operations that share the shape (dx, DBLocation, PostingUID) and return
        ''' a String. Each one differs only in its operation name and SOAP action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dxUpdateGI", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function dxUpdateGI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
            ' PostingUID is declared Double and is serialized as an xs:double. A whole-number id
            ' such as 42 travels as 42, but integers above 2^53 (9007199254740992) cannot all be
            ' represented exactly and may change before they are sent.
            Dim results() As Object = Me.Invoke("dxUpdateGI", New Object() {dx, DBLocation, PostingUID})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards to the four-argument overload with Nothing as user state.
        ''' </summary>
        Public Overloads Sub dxUpdateGIAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double)
            Me.dxUpdateGIAsync(dx, DBLocation, PostingUID, Nothing)
        End Sub
        
        Public Overloads Sub dxUpdateGIAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, ByVal userState As Object)
            ' Callback delegate for dxUpdateGI, created once and then reused.
            If (Me.dxUpdateGIOperationCompleted Is Nothing) Then
                Me.dxUpdateGIOperationCompleted = AddressOf Me.OndxUpdateGIOperationCompleted
            End If
            ' The array order is dx, DBLocation, PostingUID, matching the declared parameters. The
            ' serializer maps entries to elements by position, not by name.
            Me.InvokeAsync("dxUpdateGI", New Object() {dx, DBLocation, PostingUID}, Me.dxUpdateGIOperationCompleted, userState)
        End Sub
        
        Private Sub OndxUpdateGIOperationCompleted(ByVal arg As Object)
            ' Raises dxUpdateGICompleted only when there is a subscriber.
            If (Not (Me.dxUpdateGICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent dxUpdateGICompleted(Me, New dxUpdateGICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same three-parameter shape as dxUpdateGI, but it targets the dxUpdateIE action and
        ''' request element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dxUpdateIE", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function dxUpdateIE(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
            ' Blocking call. The thread waits for the full round trip, and any transport or SOAP
            ' failure is thrown from here.
            Dim results() As Object = Me.Invoke("dxUpdateIE", New Object() {dx, DBLocation, PostingUID})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub dxUpdateIEAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double)
            Me.dxUpdateIEAsync(dx, DBLocation, PostingUID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous starter for dxUpdateIE. The userState given here comes back untouched in
        ''' dxUpdateIECompletedEventArgs.
        ''' </summary>
        Public Overloads Sub dxUpdateIEAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, ByVal userState As Object)
            If (Me.dxUpdateIEOperationCompleted Is Nothing) Then
                Me.dxUpdateIEOperationCompleted = AddressOf Me.OndxUpdateIEOperationCompleted
            End If
            ' Passes the cached dxUpdateIEOperationCompleted delegate, so the completion is routed
            ' to OndxUpdateIEOperationCompleted.
            Me.InvokeAsync("dxUpdateIE", New Object() {dx, DBLocation, PostingUID}, Me.dxUpdateIEOperationCompleted, userState)
        End Sub
        
        Private Sub OndxUpdateIEOperationCompleted(ByVal arg As Object)
            ' Skips building the event args when dxUpdateIECompleted has no handlers.
            If (Not (Me.dxUpdateIECompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent dxUpdateIECompleted(Me, New dxUpdateIECompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' dxUpdateSO uses the same dx, DBLocation, PostingUID parameters and String result as the
        ''' other dxUpdate operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dxUpdateSO", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function dxUpdateSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
            ' Positional argument array: changing the parameter order in the signature without
            ' changing this array would send values under the wrong element names.
            Dim results() As Object = Me.Invoke("dxUpdateSO", New Object() {dx, DBLocation, PostingUID})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub dxUpdateSOAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double)
            Me.dxUpdateSOAsync(dx, DBLocation, PostingUID, Nothing)
        End Sub
        
        ''' <summary>
        ''' The completion for this call arrives later through OndxUpdateSOOperationCompleted and
        ''' the dxUpdateSOCompleted event.
        ''' </summary>
        Public Overloads Sub dxUpdateSOAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, ByVal userState As Object)
            If (Me.dxUpdateSOOperationCompleted Is Nothing) Then
                Me.dxUpdateSOOperationCompleted = AddressOf Me.OndxUpdateSOOperationCompleted
            End If
            Me.InvokeAsync("dxUpdateSO", New Object() {dx, DBLocation, PostingUID}, Me.dxUpdateSOOperationCompleted, userState)
        End Sub
        
        Private Sub OndxUpdateSOOperationCompleted(ByVal arg As Object)
            ' Same guard on the hidden event field as in the other completion handlers.
            If (Not (Me.dxUpdateSOCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent dxUpdateSOCompleted(Me, New dxUpdateSOCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' dxUpdateCO follows the same pattern: one SOAP action, a wrapped request, and a single
        ''' String response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dxUpdateCO", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function dxUpdateCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
            ' The PostingUID Double is boxed into the Object array here and serialized as an
            ' xs:double.
            Dim results() As Object = Me.Invoke("dxUpdateCO", New Object() {dx, DBLocation, PostingUID})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub dxUpdateCOAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double)
            Me.dxUpdateCOAsync(dx, DBLocation, PostingUID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily creates the dxUpdateCO callback. Because the check and the assignment are
        ''' separate steps, two threads starting calls at the same moment may each create one;
        ''' either delegate routes to the same handler.
        ''' </summary>
        Public Overloads Sub dxUpdateCOAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, ByVal userState As Object)
            If (Me.dxUpdateCOOperationCompleted Is Nothing) Then
                Me.dxUpdateCOOperationCompleted = AddressOf Me.OndxUpdateCOOperationCompleted
            End If
            Me.InvokeAsync("dxUpdateCO", New Object() {dx, DBLocation, PostingUID}, Me.dxUpdateCOOperationCompleted, userState)
        End Sub
        
        Private Sub OndxUpdateCOOperationCompleted(ByVal arg As Object)
            ' Turns the framework's completion arguments into dxUpdateCOCompletedEventArgs for
            ' subscribers.
            If (Not (Me.dxUpdateCOCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent dxUpdateCOCompleted(Me, New dxUpdateCOCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' dxUpdatePOS has the same three parameters. Only its action and element name set it apart
        ''' from the other dxUpdate calls.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dxUpdatePOS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function dxUpdatePOS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
            ' The result array's first element is the String the server returned for dxUpdatePOS.
            Dim results() As Object = Me.Invoke("dxUpdatePOS", New Object() {dx, DBLocation, PostingUID})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub dxUpdatePOSAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double)
            Me.dxUpdatePOSAsync(dx, DBLocation, PostingUID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts dxUpdatePOS without blocking. Cancellation and errors are reported through the
        ''' Cancelled and Error values of the completed event args.
        ''' </summary>
        Public Overloads Sub dxUpdatePOSAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, ByVal userState As Object)
            If (Me.dxUpdatePOSOperationCompleted Is Nothing) Then
                Me.dxUpdatePOSOperationCompleted = AddressOf Me.OndxUpdatePOSOperationCompleted
            End If
            Me.InvokeAsync("dxUpdatePOS", New Object() {dx, DBLocation, PostingUID}, Me.dxUpdatePOSOperationCompleted, userState)
        End Sub
        
        Private Sub OndxUpdatePOSOperationCompleted(ByVal arg As Object)
            ' No allocation takes place and no event is raised when dxUpdatePOSCompleted is
            ' unsubscribed.
            If (Not (Me.dxUpdatePOSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent dxUpdatePOSCompleted(Me, New dxUpdatePOSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' dxUpdateCR targets its own SOAP action and request element, with the shared dx,
        ''' DBLocation, PostingUID parameters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dxUpdateCR", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function dxUpdateCR(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
            ' Synchronous round trip. Element 0 of the results is the returned string.
            Dim results() As Object = Me.Invoke("dxUpdateCR", New Object() {dx, DBLocation, PostingUID})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub dxUpdateCRAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double)
            Me.dxUpdateCRAsync(dx, DBLocation, PostingUID, Nothing)
        End Sub
        
        ''' <summary>
        ''' The userState passed here is handed back in the event args of dxUpdateCRCompleted.
        ''' </summary>
        Public Overloads Sub dxUpdateCRAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, ByVal userState As Object)
            If (Me.dxUpdateCROperationCompleted Is Nothing) Then
                Me.dxUpdateCROperationCompleted = AddressOf Me.OndxUpdateCROperationCompleted
            End If
            Me.InvokeAsync("dxUpdateCR", New Object() {dx, DBLocation, PostingUID}, Me.dxUpdateCROperationCompleted, userState)
        End Sub
        
        Private Sub OndxUpdateCROperationCompleted(ByVal arg As Object)
            ' Fires dxUpdateCRCompleted with the repackaged result when a handler exists.
            If (Not (Me.dxUpdateCRCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent dxUpdateCRCompleted(Me, New dxUpdateCRCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' dxUpdateSP has the same parameters and String result as the other dxUpdate operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dxUpdateSP", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function dxUpdateSP(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
            ' The arguments go into the request element in the order dx, DBLocation, PostingUID.
            Dim results() As Object = Me.Invoke("dxUpdateSP", New Object() {dx, DBLocation, PostingUID})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub dxUpdateSPAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double)
            Me.dxUpdateSPAsync(dx, DBLocation, PostingUID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Reuses the cached dxUpdateSPOperationCompleted delegate after the first call.
        ''' </summary>
        Public Overloads Sub dxUpdateSPAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, ByVal userState As Object)
            If (Me.dxUpdateSPOperationCompleted Is Nothing) Then
                Me.dxUpdateSPOperationCompleted = AddressOf Me.OndxUpdateSPOperationCompleted
            End If
            Me.InvokeAsync("dxUpdateSP", New Object() {dx, DBLocation, PostingUID}, Me.dxUpdateSPOperationCompleted, userState)
        End Sub
        
        Private Sub OndxUpdateSPOperationCompleted(ByVal arg As Object)
            ' Guards the raise of dxUpdateSPCompleted on an attached handler.
            If (Not (Me.dxUpdateSPCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent dxUpdateSPCompleted(Me, New dxUpdateSPCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' dxUpdateGIM is a separate operation from dxUpdateGI, with its own action and request
        ''' element name, despite the shared prefix.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dxUpdateGIM", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function dxUpdateGIM(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
            ' The blocking call returns only after the server has answered the dxUpdateGIM
            ' request.
            Dim results() As Object = Me.Invoke("dxUpdateGIM", New Object() {dx, DBLocation, PostingUID})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub dxUpdateGIMAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double)
            Me.dxUpdateGIMAsync(dx, DBLocation, PostingUID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous starter for dxUpdateGIM. The completion is raised as dxUpdateGIMCompleted.
        ''' </summary>
        Public Overloads Sub dxUpdateGIMAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, ByVal userState As Object)
            If (Me.dxUpdateGIMOperationCompleted Is Nothing) Then
                Me.dxUpdateGIMOperationCompleted = AddressOf Me.OndxUpdateGIMOperationCompleted
            End If
            Me.InvokeAsync("dxUpdateGIM", New Object() {dx, DBLocation, PostingUID}, Me.dxUpdateGIMOperationCompleted, userState)
        End Sub
        
        Private Sub OndxUpdateGIMOperationCompleted(ByVal arg As Object)
            ' Builds dxUpdateGIMCompletedEventArgs only for subscribed handlers.
            If (Not (Me.dxUpdateGIMCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent dxUpdateGIMCompleted(Me, New dxUpdateGIMCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' dxUpdateDIS follows the same dx, DBLocation, PostingUID pattern as the operations above.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/dxUpdateDIS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function dxUpdateDIS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String
            ' The PostingUID value is sent with Double precision, as described for dxUpdateGI.
            Dim results() As Object = Me.Invoke("dxUpdateDIS", New Object() {dx, DBLocation, PostingUID})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub dxUpdateDISAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double)
            Me.dxUpdateDISAsync(dx, DBLocation, PostingUID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily assigns the dxUpdateDIS callback, then starts the call and returns immediately.
        ''' </summary>
        Public Overloads Sub dxUpdateDISAsync(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double, ByVal userState As Object)
            If (Me.dxUpdateDISOperationCompleted Is Nothing) Then
                Me.dxUpdateDISOperationCompleted = AddressOf Me.OndxUpdateDISOperationCompleted
            End If
            Me.InvokeAsync("dxUpdateDIS", New Object() {dx, DBLocation, PostingUID}, Me.dxUpdateDISOperationCompleted, userState)
        End Sub
        
        Private Sub OndxUpdateDISOperationCompleted(ByVal arg As Object)
            ' Raises dxUpdateDISCompleted only when a handler is attached.
            If (Not (Me.dxUpdateDISCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent dxUpdateDISCompleted(Me, New dxUpdateDISCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' CreateCSV takes four parameters in the order filename, DBLocation, dx, AppendYN, which
        ''' differs from the dxUpdate methods where dx comes first. AppendYN is sent as an
        ''' xs:boolean, that is true or false.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CreateCSV", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateCSV(ByVal filename As String, ByVal DBLocation As String, ByVal dx As String, ByVal AppendYN As Boolean) As String
            ' The positional array mirrors the declared order. Passing dx where filename is
            ' expected would still compile, because both are strings, but the server would receive
            ' swapped values.
            Dim results() As Object = Me.Invoke("CreateCSV", New Object() {filename, DBLocation, dx, AppendYN})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CreateCSVAsync(ByVal filename As String, ByVal DBLocation As String, ByVal dx As String, ByVal AppendYN As Boolean)
            Me.CreateCSVAsync(filename, DBLocation, dx, AppendYN, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous CreateCSV. The Boolean AppendYN is boxed along with the three strings.
        ''' </summary>
        Public Overloads Sub CreateCSVAsync(ByVal filename As String, ByVal DBLocation As String, ByVal dx As String, ByVal AppendYN As Boolean, ByVal userState As Object)
            If (Me.CreateCSVOperationCompleted Is Nothing) Then
                Me.CreateCSVOperationCompleted = AddressOf Me.OnCreateCSVOperationCompleted
            End If
            Me.InvokeAsync("CreateCSV", New Object() {filename, DBLocation, dx, AppendYN}, Me.CreateCSVOperationCompleted, userState)
        End Sub
        
        Private Sub OnCreateCSVOperationCompleted(ByVal arg As Object)
            ' Delivers the CreateCSV result through CreateCSVCompleted when something is
            ' listening.
            If (Not (Me.CreateCSVCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateCSVCompleted(Me, New CreateCSVCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' ReceiveProductSales puts dbLocation first and dx second, which is the reverse of the
        ''' dxUpdate methods. Callers copying arguments from those calls need to swap them.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ReceiveProductSales", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReceiveProductSales(ByVal dbLocation As String, ByVal dx As String) As String
            ' Both arguments are strings, so a swapped order would not be caught at compile time.
            Dim results() As Object = Me.Invoke("ReceiveProductSales", New Object() {dbLocation, dx})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ReceiveProductSalesAsync(ByVal dbLocation As String, ByVal dx As String)
            Me.ReceiveProductSalesAsync(dbLocation, dx, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts ReceiveProductSales asynchronously. The result arrives in
        ''' ReceiveProductSalesCompleted.
        ''' </summary>
        Public Overloads Sub ReceiveProductSalesAsync(ByVal dbLocation As String, ByVal dx As String, ByVal userState As Object)
            If (Me.ReceiveProductSalesOperationCompleted Is Nothing) Then
                Me.ReceiveProductSalesOperationCompleted = AddressOf Me.OnReceiveProductSalesOperationCompleted
            End If
            Me.InvokeAsync("ReceiveProductSales", New Object() {dbLocation, dx}, Me.ReceiveProductSalesOperationCompleted, userState)
        End Sub
        
        Private Sub OnReceiveProductSalesOperationCompleted(ByVal arg As Object)
            ' Skips the ReceiveProductSalesCompleted event when it has no subscribers.
            If (Not (Me.ReceiveProductSalesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ReceiveProductSalesCompleted(Me, New ReceiveProductSalesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' ReceiveSummarySales has the same dbLocation, dx parameter order as ReceiveProductSales,
        ''' with its own SOAP action and element name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ReceiveSummarySales", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReceiveSummarySales(ByVal dbLocation As String, ByVal dx As String) As String
            ' Blocking call. Element 0 of the response array is the String the server returned,
            ' converted by CType on the next line.
            Dim results() As Object = Me.Invoke("ReceiveSummarySales", New Object() {dbLocation, dx})
            Return CType(results(0),String)
        End Function
        
    End Class
    
End Namespace
