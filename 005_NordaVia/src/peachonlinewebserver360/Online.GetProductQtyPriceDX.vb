' Exposes a set of remote SOAP operations as ordinary methods of a client proxy, and each one
' returns a string built by the service. Every operation has three parts: a blocking function that
' calls Invoke and casts the first result element to String, and a pair of asynchronous overloads
' that send the same argument array through InvokeAsync. The asynchronous path uses one callback
' delegate per operation. That delegate is created on first use, stored on the proxy instance, and
' turns the framework's completion arguments into a typed Completed event. Each argument array
' must list its values in the same order as the method's parameters, because the framework maps
' them by position onto the declared signature.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace peachonlinewebserver360
    
    Partial Public Class Online
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Document/literal wrapped binding: the request body is one element named after the
        ''' operation in the request namespace, with one child element per parameter, and the reply
        ''' wraps the return value the same way. The action string and namespaces must match what
        ''' the service expects, or calls are rejected.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetProductQtyPriceDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProductQtyPriceDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal Qty As Integer) As String
            ' Invoke finds this method by the name given and serializes the array by position
            ' against its parameters. It then blocks until the reply arrives, and a SOAP fault
            ' surfaces here as an exception. For example, Qty is the sixth parameter, so it sits
            ' at index 5 of the array and CustCode at index 4.
            Dim results() As Object = Me.Invoke("GetProductQtyPriceDX", New Object() {SrchSQL, WHArea, DBLocation, SearchRecords, CustCode, Qty})
            ' The reply holds only the return value, so results has one element, and index 0 is
            ' the string the service produced. CType makes the narrowing from Object explicit, so
            ' the code does not depend on Option Strict Off.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Convenience overload that forwards every argument and passes Nothing as userState, so
        ''' handlers of the Completed event see Nothing in UserState for calls made this way.
        ''' </summary>
        Public Overloads Sub GetProductQtyPriceDXAsync(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal Qty As Integer)
            Me.GetProductQtyPriceDXAsync(SrchSQL, WHArea, DBLocation, SearchRecords, CustCode, Qty, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based asynchronous form: the call returns at once, and the outcome arrives later
        ''' through GetProductQtyPriceDXCompleted rather than as a return value.
        ''' </summary>
        Public Overloads Sub GetProductQtyPriceDXAsync(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal Qty As Integer, ByVal userState As Object)
            ' The callback delegate is built once per proxy instance and then reused, so every
            ' later asynchronous call of this operation shares the same callback.
            If (Me.GetProductQtyPriceDXOperationCompleted Is Nothing) Then
                Me.GetProductQtyPriceDXOperationCompleted = AddressOf Me.OnGetProductQtyPriceDXOperationCompleted
            End If
            ' The argument array must match the one built by the blocking function, in the same
            ' order. When the reply, a fault or a cancellation arrives, InvokeAsync posts the
            ' callback through the synchronization context captured at the start, and userState
            ' travels unchanged to the event args.
            Me.InvokeAsync("GetProductQtyPriceDX", New Object() {SrchSQL, WHArea, DBLocation, SearchRecords, CustCode, Qty}, Me.GetProductQtyPriceDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs once for each finished asynchronous call of this operation, whether it succeeded,
        ''' failed or was cancelled.
        ''' </summary>
        Private Sub OnGetProductQtyPriceDXOperationCompleted(ByVal arg As Object)
            ' GetProductQtyPriceDXCompletedEvent is the backing delegate that Visual Basic
            ' generates for the event. It is Nothing when no handler is attached, and in that case
            ' the result and any error are dropped without notice.
            If (Not (Me.GetProductQtyPriceDXCompletedEvent) Is Nothing) Then
                ' InvokeAsync hands this callback an InvokeCompletedEventArgs typed as Object, and
                ' the cast restores its type so that Results, Error, Cancelled and UserState can
                ' be read.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Nothing is thrown on this path. A failed call is reported only through the Error
                ' property of the new args, so handlers should check Error and Cancelled before
                ' they use the result.
                RaiseEvent GetProductQtyPriceDXCompleted(Me, New GetProductQtyPriceDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same wrapped literal binding as the other operations, with its own action string. The
        ''' data string and DBLocation are sent as two child elements, in that order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateSupplierOrderDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateSupplierOrderDX(ByVal ds As String, ByVal DBLocation As String) As String
            ' The ds value is a plain string, not a DataSet, so the proxy passes its content
            ' through without change. results(0) is again the service's single string reply.
            Dim results() As Object = Me.Invoke("UpdateSupplierOrderDX", New Object() {ds, DBLocation})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState and forwards the other arguments to the full overload.
        ''' </summary>
        Public Overloads Sub UpdateSupplierOrderDXAsync(ByVal ds As String, ByVal DBLocation As String)
            Me.UpdateSupplierOrderDXAsync(ds, DBLocation, Nothing)
        End Sub
        
        Public Overloads Sub UpdateSupplierOrderDXAsync(ByVal ds As String, ByVal DBLocation As String, ByVal userState As Object)
            ' Creates the completion delegate on the first asynchronous call only. Later calls
            ' reuse it, so the check must stay ahead of InvokeAsync, which needs a non-Nothing
            ' callback to raise the event.
            If (Me.UpdateSupplierOrderDXOperationCompleted Is Nothing) Then
                Me.UpdateSupplierOrderDXOperationCompleted = AddressOf Me.OnUpdateSupplierOrderDXOperationCompleted
            End If
            Me.InvokeAsync("UpdateSupplierOrderDX", New Object() {ds, DBLocation}, Me.UpdateSupplierOrderDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateSupplierOrderDXOperationCompleted(ByVal arg As Object)
            ' Skips the event when no handler is attached. Any error from the call is then lost,
            ' because this path never throws.
            If (Not (Me.UpdateSupplierOrderDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies the framework's results, error, cancellation flag and userState into the
                ' typed args for this operation, so handlers receive the same outcome that the
                ' blocking call would have returned or thrown.
                RaiseEvent UpdateSupplierOrderDXCompleted(Me, New UpdateSupplierOrderDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Wrapped literal binding for the customer order update that takes its data as a string.
        ''' The DataSet variant further down uses a separate action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateCustomerOrderDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateCustomerOrderDX(ByVal dx As String, ByVal DBLocation As String) As String
            ' Sends dx and DBLocation by position and blocks. With one return value, results(0) is
            ' the reply string.
            Dim results() As Object = Me.Invoke("UpdateCustomerOrderDX", New Object() {dx, DBLocation})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub UpdateCustomerOrderDXAsync(ByVal dx As String, ByVal DBLocation As String)
            Me.UpdateCustomerOrderDXAsync(dx, DBLocation, Nothing)
        End Sub
        
        Public Overloads Sub UpdateCustomerOrderDXAsync(ByVal dx As String, ByVal DBLocation As String, ByVal userState As Object)
            ' Creates the delegate once per proxy instance. It is then shared by all asynchronous
            ' calls of this operation.
            If (Me.UpdateCustomerOrderDXOperationCompleted Is Nothing) Then
                Me.UpdateCustomerOrderDXOperationCompleted = AddressOf Me.OnUpdateCustomerOrderDXOperationCompleted
            End If
            ' Returns immediately. The delegate stored above later raises
            ' UpdateCustomerOrderDXCompleted with the same userState that was passed here.
            Me.InvokeAsync("UpdateCustomerOrderDX", New Object() {dx, DBLocation}, Me.UpdateCustomerOrderDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateCustomerOrderDXOperationCompleted(ByVal arg As Object)
            ' Without a handler, the outcome of the call is discarded.
            If (Not (Me.UpdateCustomerOrderDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateCustomerOrderDXCompleted(Me, New UpdateCustomerOrderDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the string-based update calls, this operation takes a System.Data.DataSet, which
        ''' the XML serializer writes as XML inside its parameter element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateCustomerOrderDS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateCustomerOrderDS(ByVal ds As System.Data.DataSet, ByVal DBLocation As String) As String
            ' The DataSet object goes into the argument array as it is. The framework serializes
            ' it when the request is built, and the string reply comes back in results(0).
            Dim results() As Object = Me.Invoke("UpdateCustomerOrderDS", New Object() {ds, DBLocation})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub UpdateCustomerOrderDSAsync(ByVal ds As System.Data.DataSet, ByVal DBLocation As String)
            Me.UpdateCustomerOrderDSAsync(ds, DBLocation, Nothing)
        End Sub
        
        Public Overloads Sub UpdateCustomerOrderDSAsync(ByVal ds As System.Data.DataSet, ByVal DBLocation As String, ByVal userState As Object)
            ' Lazy creation of the callback, as in the other operations. The field stays set for
            ' the life of the proxy.
            If (Me.UpdateCustomerOrderDSOperationCompleted Is Nothing) Then
                Me.UpdateCustomerOrderDSOperationCompleted = AddressOf Me.OnUpdateCustomerOrderDSOperationCompleted
            End If
            ' The DataSet is serialized when the request is written, so changes the caller makes
            ' to it after this call starts may or may not be sent.
            Me.InvokeAsync("UpdateCustomerOrderDS", New Object() {ds, DBLocation}, Me.UpdateCustomerOrderDSOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateCustomerOrderDSOperationCompleted(ByVal arg As Object)
            ' The completion is raised only when at least one handler is attached.
            If (Not (Me.UpdateCustomerOrderDSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateCustomerOrderDSCompleted(Me, New UpdateCustomerOrderDSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Wrapped literal binding for the invoice update. Its parameters are again a data string
        ''' and DBLocation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateCustomerInvoiceDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateCustomerInvoiceDX(ByVal ds As String, ByVal DBLocation As String) As String
            ' Positional array: ds at index 0 and DBLocation at index 1, matching the parameter
            ' order. results(0) is the reply.
            Dim results() As Object = Me.Invoke("UpdateCustomerInvoiceDX", New Object() {ds, DBLocation})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub UpdateCustomerInvoiceDXAsync(ByVal ds As String, ByVal DBLocation As String)
            Me.UpdateCustomerInvoiceDXAsync(ds, DBLocation, Nothing)
        End Sub
        
        Public Overloads Sub UpdateCustomerInvoiceDXAsync(ByVal ds As String, ByVal DBLocation As String, ByVal userState As Object)
            ' Builds the completion delegate the first time it is needed.
            If (Me.UpdateCustomerInvoiceDXOperationCompleted Is Nothing) Then
                Me.UpdateCustomerInvoiceDXOperationCompleted = AddressOf Me.OnUpdateCustomerInvoiceDXOperationCompleted
            End If
            ' The completion arrives through UpdateCustomerInvoiceDXCompleted, with errors carried
            ' in the event args instead of being thrown.
            Me.InvokeAsync("UpdateCustomerInvoiceDX", New Object() {ds, DBLocation}, Me.UpdateCustomerInvoiceDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateCustomerInvoiceDXOperationCompleted(ByVal arg As Object)
            ' Drops the outcome when no handler is attached.
            If (Not (Me.UpdateCustomerInvoiceDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateCustomerInvoiceDXCompleted(Me, New UpdateCustomerInvoiceDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Wrapped literal binding for the part list update. It follows the same two-argument shape
        ''' as the other update calls.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdatePartList", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdatePartList(ByVal dx As String, ByVal DBLocation As String) As String
            ' Blocks until the reply arrives. A fault surfaces as an exception, and a normal reply
            ' yields results(0) as the string.
            Dim results() As Object = Me.Invoke("UpdatePartList", New Object() {dx, DBLocation})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub UpdatePartListAsync(ByVal dx As String, ByVal DBLocation As String)
            Me.UpdatePartListAsync(dx, DBLocation, Nothing)
        End Sub
        
        Public Overloads Sub UpdatePartListAsync(ByVal dx As String, ByVal DBLocation As String, ByVal userState As Object)
            ' Creates the completion delegate once per proxy instance.
            If (Me.UpdatePartListOperationCompleted Is Nothing) Then
                Me.UpdatePartListOperationCompleted = AddressOf Me.OnUpdatePartListOperationCompleted
            End If
            ' Returns at once. The stored delegate later raises UpdatePartListCompleted.
            Me.InvokeAsync("UpdatePartList", New Object() {dx, DBLocation}, Me.UpdatePartListOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdatePartListOperationCompleted(ByVal arg As Object)
            ' No handler means the result and any error are not seen by anyone.
            If (Not (Me.UpdatePartListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdatePartListCompleted(Me, New UpdatePartListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Wrapped literal binding with five parameters. MaxRecs is sent as an integer element, and
        ''' the others as strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetRefPartsDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRefPartsDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal MaxRecs As Integer) As String
            ' Order matters: Part, FromPart, Brand and DBLocation fill indexes 0 to 3, and MaxRecs
            ' is at index 4. Swapping two string arguments would not be caught, because every one
            ' of them is a String.
            Dim results() As Object = Me.Invoke("GetRefPartsDX", New Object() {Part, FromPart, Brand, DBLocation, MaxRecs})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards all five values with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetRefPartsDXAsync(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal MaxRecs As Integer)
            Me.GetRefPartsDXAsync(Part, FromPart, Brand, DBLocation, MaxRecs, Nothing)
        End Sub
        
        Public Overloads Sub GetRefPartsDXAsync(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal MaxRecs As Integer, ByVal userState As Object)
            ' Builds the completion delegate on first use.
            If (Me.GetRefPartsDXOperationCompleted Is Nothing) Then
                Me.GetRefPartsDXOperationCompleted = AddressOf Me.OnGetRefPartsDXOperationCompleted
            End If
            ' Uses the same five-element array as the blocking call, plus the shared callback and
            ' the caller's userState.
            Me.InvokeAsync("GetRefPartsDX", New Object() {Part, FromPart, Brand, DBLocation, MaxRecs}, Me.GetRefPartsDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRefPartsDXOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler is attached.
            If (Not (Me.GetRefPartsDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetRefPartsDXCompleted(Me, New GetRefPartsDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Six parameters, and ProductIP sits between DBLocation and MaxRecs. That order must match
        ''' the service's signature exactly.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetSCAPartsDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSCAPartsDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal ProductIP As String, ByVal MaxRecs As Integer) As String
            ' Index layout: Part 0, FromPart 1, Brand 2, DBLocation 3, ProductIP 4, MaxRecs 5.
            ' results(0) is the single string reply.
            Dim results() As Object = Me.Invoke("GetSCAPartsDX", New Object() {Part, FromPart, Brand, DBLocation, ProductIP, MaxRecs})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetSCAPartsDXAsync(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal ProductIP As String, ByVal MaxRecs As Integer)
            Me.GetSCAPartsDXAsync(Part, FromPart, Brand, DBLocation, ProductIP, MaxRecs, Nothing)
        End Sub
        
        Public Overloads Sub GetSCAPartsDXAsync(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal ProductIP As String, ByVal MaxRecs As Integer, ByVal userState As Object)
            ' Creates the delegate once per proxy instance and reuses it afterwards.
            If (Me.GetSCAPartsDXOperationCompleted Is Nothing) Then
                Me.GetSCAPartsDXOperationCompleted = AddressOf Me.OnGetSCAPartsDXOperationCompleted
            End If
            ' Returns at once, and the outcome arrives through GetSCAPartsDXCompleted.
            Me.InvokeAsync("GetSCAPartsDX", New Object() {Part, FromPart, Brand, DBLocation, ProductIP, MaxRecs}, Me.GetSCAPartsDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetSCAPartsDXOperationCompleted(ByVal arg As Object)
            ' Without a handler, the outcome is discarded.
            If (Not (Me.GetSCAPartsDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSCAPartsDXCompleted(Me, New GetSCAPartsDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes two separate query strings and a record limit, and sends them as four child
        ''' elements of the wrapped request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetPartAndRefDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPartAndRefDX(ByVal PartSQL As String, ByVal RefSQL As String, ByVal DBLocation As String, ByVal MaxRecs As Integer) As String
            ' PartSQL and RefSQL go to the service as strings at indexes 0 and 1, followed by
            ' DBLocation and MaxRecs. The service returns its combined answer as one string.
            Dim results() As Object = Me.Invoke("GetPartAndRefDX", New Object() {PartSQL, RefSQL, DBLocation, MaxRecs})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetPartAndRefDXAsync(ByVal PartSQL As String, ByVal RefSQL As String, ByVal DBLocation As String, ByVal MaxRecs As Integer)
            Me.GetPartAndRefDXAsync(PartSQL, RefSQL, DBLocation, MaxRecs, Nothing)
        End Sub
        
        Public Overloads Sub GetPartAndRefDXAsync(ByVal PartSQL As String, ByVal RefSQL As String, ByVal DBLocation As String, ByVal MaxRecs As Integer, ByVal userState As Object)
            ' Builds the completion delegate on first use.
            If (Me.GetPartAndRefDXOperationCompleted Is Nothing) Then
                Me.GetPartAndRefDXOperationCompleted = AddressOf Me.OnGetPartAndRefDXOperationCompleted
            End If
            ' Uses the same four-element array as the blocking call.
            Me.InvokeAsync("GetPartAndRefDX", New Object() {PartSQL, RefSQL, DBLocation, MaxRecs}, Me.GetPartAndRefDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPartAndRefDXOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler is attached.
            If (Not (Me.GetPartAndRefDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPartAndRefDXCompleted(Me, New GetPartAndRefDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Three string parameters: the data string, Brand and DBLocation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetPartQty", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPartQty(ByVal dx As String, ByVal Brand As String, ByVal DBLocation As String) As String
            ' Blocks until the reply arrives and returns results(0) as the string.
            Dim results() As Object = Me.Invoke("GetPartQty", New Object() {dx, Brand, DBLocation})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetPartQtyAsync(ByVal dx As String, ByVal Brand As String, ByVal DBLocation As String)
            Me.GetPartQtyAsync(dx, Brand, DBLocation, Nothing)
        End Sub
        
        Public Overloads Sub GetPartQtyAsync(ByVal dx As String, ByVal Brand As String, ByVal DBLocation As String, ByVal userState As Object)
            ' Creates the completion delegate once per proxy instance.
            If (Me.GetPartQtyOperationCompleted Is Nothing) Then
                Me.GetPartQtyOperationCompleted = AddressOf Me.OnGetPartQtyOperationCompleted
            End If
            ' Returns at once, and GetPartQtyCompleted later reports the outcome.
            Me.InvokeAsync("GetPartQty", New Object() {dx, Brand, DBLocation}, Me.GetPartQtyOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPartQtyOperationCompleted(ByVal arg As Object)
            ' Without a handler, the outcome is dropped.
            If (Not (Me.GetPartQtyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPartQtyCompleted(Me, New GetPartQtyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' GetDX, GetRDX, GetXMLData and GetDSX share the signature SrchSQL, DBLocation, db and
        ''' differ only in operation name. When one block is copied, the action string, the Invoke
        ''' name, the InvokeAsync name and the delegate field must all change together.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Sends the three strings by position and blocks. results(0) is the reply.
            Dim results() As Object = Me.Invoke("GetDX", New Object() {SrchSQL, DBLocation, db})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String)
            Me.GetDXAsync(SrchSQL, DBLocation, db, Nothing)
        End Sub
        
        Public Overloads Sub GetDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' Builds the completion delegate on first use.
            If (Me.GetDXOperationCompleted Is Nothing) Then
                Me.GetDXOperationCompleted = AddressOf Me.OnGetDXOperationCompleted
            End If
            ' Returns at once, and the stored delegate later raises GetDXCompleted.
            Me.InvokeAsync("GetDX", New Object() {SrchSQL, DBLocation, db}, Me.GetDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDXOperationCompleted(ByVal arg As Object)
            ' No handler means the outcome is discarded.
            If (Not (Me.GetDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDXCompleted(Me, New GetDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same three-string shape as GetDX, but with a different operation name and action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetRDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' The operation name passed to Invoke selects this method's binding, so it must match
            ' the function's own name.
            Dim results() As Object = Me.Invoke("GetRDX", New Object() {SrchSQL, DBLocation, db})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetRDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String)
            Me.GetRDXAsync(SrchSQL, DBLocation, db, Nothing)
        End Sub
        
        Public Overloads Sub GetRDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' Creates the delegate once per proxy instance.
            If (Me.GetRDXOperationCompleted Is Nothing) Then
                Me.GetRDXOperationCompleted = AddressOf Me.OnGetRDXOperationCompleted
            End If
            ' Returns at once, and the outcome arrives through GetRDXCompleted.
            Me.InvokeAsync("GetRDX", New Object() {SrchSQL, DBLocation, db}, Me.GetRDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRDXOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler is attached.
            If (Not (Me.GetRDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetRDXCompleted(Me, New GetRDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same three-string shape again. The reply is still returned as a single string, not as an
        ''' XML document object.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetXMLData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetXMLData(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Blocks until the reply arrives. A fault is thrown here, and a normal reply is cast
            ' from results(0).
            Dim results() As Object = Me.Invoke("GetXMLData", New Object() {SrchSQL, DBLocation, db})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetXMLDataAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String)
            Me.GetXMLDataAsync(SrchSQL, DBLocation, db, Nothing)
        End Sub
        
        Public Overloads Sub GetXMLDataAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' Builds the completion delegate on first use and keeps it for later calls.
            If (Me.GetXMLDataOperationCompleted Is Nothing) Then
                Me.GetXMLDataOperationCompleted = AddressOf Me.OnGetXMLDataOperationCompleted
            End If
            ' Returns at once, and GetXMLDataCompleted later carries the outcome with the caller's
            ' userState.
            Me.InvokeAsync("GetXMLData", New Object() {SrchSQL, DBLocation, db}, Me.GetXMLDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetXMLDataOperationCompleted(ByVal arg As Object)
            ' Without a handler, the result and any error are dropped.
            If (Not (Me.GetXMLDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetXMLDataCompleted(Me, New GetXMLDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Last operation with the shared three-string shape. Its action string must stay in step
        ''' with the name used in Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetDSX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDSX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Sends SrchSQL, DBLocation and db at indexes 0 to 2 and returns results(0) as the
            ' string.
            Dim results() As Object = Me.Invoke("GetDSX", New Object() {SrchSQL, DBLocation, db})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of GetDSX without a caller state.
        ''' </summary>
        Public Overloads Sub GetDSXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String)
            ' Passes Nothing as userState, so handlers of the completion see Nothing in UserState
            ' for calls made through this overload.
            Me.GetDSXAsync(SrchSQL, DBLocation, db, Nothing)
        End Sub
        
    End Class
    
End Namespace
