' Calls a remote SOAP web service over HTTP by handing an operation name and an argument array to
' the Invoke and InvokeAsync methods inherited from SoapHttpClientProtocol. Each blocking method
' waits for the reply and casts the first result element to String or DataSet. Each asynchronous
' pair funnels into one overload that fills a callback field on first use, starts the request and
' later gets InvokeCompletedEventArgs back on that callback. The callback wraps those values in an
' operation-specific event-args object and raises the matching Completed event, so a caller sees
' the result only if a handler is attached by the time the reply is processed.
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
        
        '''<remarks/>
        Public Overloads Sub ReceiveSummarySalesAsync(ByVal dbLocation As String, ByVal dx As String)
            ' Passes Nothing as the user state, so a completion raised for this call carries no
            ' token to tell it apart from another pending ReceiveSummarySales request.
            Me.ReceiveSummarySalesAsync(dbLocation, dx, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ReceiveSummarySalesAsync(ByVal dbLocation As String, ByVal dx As String, ByVal userState As Object)
            ' The callback delegate is created on the first asynchronous call and kept in the
            ' field, so later calls reuse one delegate instead of allocating a new one each time.
            If (Me.ReceiveSummarySalesOperationCompleted Is Nothing) Then
                Me.ReceiveSummarySalesOperationCompleted = AddressOf Me.OnReceiveSummarySalesOperationCompleted
            End If
            ' The base class looks up a method by this name on the proxy type to read its SOAP
            ' mapping, and it matches the array to that method's parameters by position, so the
            ' string and the element order must follow the declared signature.
            Me.InvokeAsync("ReceiveSummarySales", New Object() {dbLocation, dx}, Me.ReceiveSummarySalesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the base class finishes the request, whether it succeeded, failed or was
        ''' cancelled; arg is cast to InvokeCompletedEventArgs to reach the outcome.
        ''' </summary>
        Private Sub OnReceiveSummarySalesOperationCompleted(ByVal arg As Object)
            ' ReceiveSummarySalesCompletedEvent is the delegate field Visual Basic generates
            ' behind the ReceiveSummarySalesCompleted event; with no handler attached the reply is
            ' dropped and no event-args object is built.
            If (Not (Me.ReceiveSummarySalesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed through unchanged, so a
                ' handler should check Error and Cancelled before it relies on anything in
                ' Results.
                RaiseEvent ReceiveSummarySalesCompleted(Me, New ReceiveSummarySalesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CheckPBSDatav30", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckPBSDatav30(ByVal DBLocation As String) As String
            ' Blocks the calling thread until the reply arrives or the protocol's Timeout elapses;
            ' a SOAP fault returned by the server surfaces here as a thrown SoapException, not as
            ' a return value.
            Dim results() As Object = Me.Invoke("CheckPBSDatav30", New Object() {DBLocation})
            ' results(0) holds the deserialized return value; any ByRef or out parameters would
            ' follow it in the array, and this signature has none.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CheckPBSDatav30Async(ByVal DBLocation As String)
            ' Same as calling the full overload with Nothing as userState, so the completion
            ' cannot be matched to a particular request through UserState.
            Me.CheckPBSDatav30Async(DBLocation, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CheckPBSDatav30Async(ByVal DBLocation As String, ByVal userState As Object)
            ' Once set, this field is never cleared in the shown code, so every later
            ' CheckPBSDatav30Async call on this instance reports through the same handler method.
            If (Me.CheckPBSDatav30OperationCompleted Is Nothing) Then
                Me.CheckPBSDatav30OperationCompleted = AddressOf Me.OnCheckPBSDatav30OperationCompleted
            End If
            ' Returns as soon as the request is started; the string result reaches callers only
            ' through the CheckPBSDatav30Completed event.
            Me.InvokeAsync("CheckPBSDatav30", New Object() {DBLocation}, Me.CheckPBSDatav30OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' If several CheckPBSDatav30 calls overlap, each completion arrives here separately, and
        ''' the UserState carried in arg is the only thing that ties it to its request.
        ''' </summary>
        Private Sub OnCheckPBSDatav30OperationCompleted(ByVal arg As Object)
            ' The check keeps the cast and the allocation off the path when nobody listens;
            ' RaiseEvent by itself would also do nothing with no handlers.
            If (Not (Me.CheckPBSDatav30CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckPBSDatav30Completed(Me, New CheckPBSDatav30CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCDX(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' With the literal, wrapped style set by the attribute above, the request body is one
            ' GetCDX element whose children are named after these parameters, so renaming a
            ' parameter changes the XML the server receives.
            Dim results() As Object = Me.Invoke("GetCDX", New Object() {SrchSQL, CountSQL, DBLocation, db})
            ' The reply is returned as a raw string; any structure in it is parsed by the caller,
            ' not by this proxy.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCDXAsync(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String)
            ' Forwards all four strings in the same order to the overload that takes userState,
            ' passing Nothing for it.
            Me.GetCDXAsync(SrchSQL, CountSQL, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCDXAsync(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' The delegate is tied to this proxy instance, so the handler and event belong to
            ' whichever object started the call.
            If (Me.GetCDXOperationCompleted Is Nothing) Then
                Me.GetCDXOperationCompleted = AddressOf Me.OnGetCDXOperationCompleted
            End If
            ' While this request is pending, calling CancelAsync with the same userState object
            ' asks the base class to cancel it, and the completion then reports Cancelled.
            Me.InvokeAsync("GetCDX", New Object() {SrchSQL, CountSQL, DBLocation, db}, Me.GetCDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' InvokeAsync captures the synchronization context of the thread that started the call, so
        ''' on a UI thread this handler, and the event it raises, run back on that thread.
        ''' </summary>
        Private Sub OnGetCDXOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCDXCompleted(Me, New GetCDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCatalogListDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCatalogListDX(ByVal DBLocation As String) As String
            ' Takes only the location string, so the request body holds a single DBLocation
            ' element inside GetCatalogListDX.
            Dim results() As Object = Me.Invoke("GetCatalogListDX", New Object() {DBLocation})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCatalogListDXAsync(ByVal DBLocation As String)
            ' Passing Nothing here means CancelAsync cannot target this request by a userState
            ' token.
            Me.GetCatalogListDXAsync(DBLocation, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCatalogListDXAsync(ByVal DBLocation As String, ByVal userState As Object)
            ' Uses its own callback field, so completions of GetCatalogListDX never reach the
            ' handlers of other operations.
            If (Me.GetCatalogListDXOperationCompleted Is Nothing) Then
                Me.GetCatalogListDXOperationCompleted = AddressOf Me.OnGetCatalogListDXOperationCompleted
            End If
            ' The single-element array must stay aligned with the one parameter of
            ' GetCatalogListDX, or the base class cannot map it.
            Me.InvokeAsync("GetCatalogListDX", New Object() {DBLocation}, Me.GetCatalogListDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetCatalogListDXCompleted with the raw outcome; the string result is unpacked
        ''' from Results by the event-args class.
        ''' </summary>
        Private Sub OnGetCatalogListDXOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCatalogListDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCatalogListDXCompleted(Me, New GetCatalogListDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetFieldsDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFieldsDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Sends three strings: SrchSQL, DBLocation and db, in that order, which matches the
            ' declared parameters the base class reads.
            Dim results() As Object = Me.Invoke("GetFieldsDX", New Object() {SrchSQL, DBLocation, db})
            ' A missing or empty reply element is not checked here; whatever the deserializer
            ' produced at index 0 is cast and returned.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetFieldsDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String)
            ' Forwards to the four-argument overload with Nothing as the state token.
            Me.GetFieldsDXAsync(SrchSQL, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetFieldsDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' The first call fills the field; later calls skip the assignment and reuse the stored
            ' delegate.
            If (Me.GetFieldsDXOperationCompleted Is Nothing) Then
                Me.GetFieldsDXOperationCompleted = AddressOf Me.OnGetFieldsDXOperationCompleted
            End If
            ' The operation name must match GetFieldsDX exactly, because the base class reads the
            ' SOAP action and parameter names from that method.
            Me.InvokeAsync("GetFieldsDX", New Object() {SrchSQL, DBLocation, db}, Me.GetFieldsDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called once per finished GetFieldsDX request, including failed and cancelled ones.
        ''' </summary>
        Private Sub OnGetFieldsDXOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetFieldsDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetFieldsDXCompleted(Me, New GetFieldsDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCDS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal db As String) As System.Data.DataSet
            ' SrchTbl goes between SrchSQL and DBLocation here, unlike GetCDX, which sends
            ' CountSQL in that slot; the array follows this method's own order.
            Dim results() As Object = Me.Invoke("GetCDS", New Object() {SrchSQL, SrchTbl, DBLocation, db})
            ' The DataSet is rebuilt on the client from the schema and rows in the reply, so it is
            ' a separate object with no link back to the server's data.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCDSAsync(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal db As String)
            ' Forwards the four strings unchanged, adding Nothing as userState.
            Me.GetCDSAsync(SrchSQL, SrchTbl, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCDSAsync(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' Same lazy setup as the other operations, with a field of its own for GetCDS.
            If (Me.GetCDSOperationCompleted Is Nothing) Then
                Me.GetCDSOperationCompleted = AddressOf Me.OnGetCDSOperationCompleted
            End If
            ' The DataSet reply arrives later through GetCDSCompleted; this call returns before
            ' any data is read.
            Me.InvokeAsync("GetCDS", New Object() {SrchSQL, SrchTbl, DBLocation, db}, Me.GetCDSOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' A cancelled or failed GetCDS call still raises GetCDSCompleted, with Error or Cancelled
        ''' set and no usable DataSet expected.
        ''' </summary>
        Private Sub OnGetCDSOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCDSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCDSCompleted(Me, New GetCDSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateCDS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateCDS(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' UpdateSQL is sent as plain text and the reply is a string; this proxy gives it no
            ' meaning, so callers decide from its content whether the update worked.
            Dim results() As Object = Me.Invoke("UpdateCDS", New Object() {UpdateSQL, DBLocation, db})
            ' A SOAP fault is thrown by Invoke on the line above, so reaching this line means the
            ' server sent a normal reply.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateCDSAsync(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String)
            ' Forwards to the overload that takes userState, with Nothing for it.
            Me.UpdateCDSAsync(UpdateSQL, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateCDSAsync(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' Kept apart from the UpdateCDX field even though the signatures match, so each
            ' operation raises only its own event.
            If (Me.UpdateCDSOperationCompleted Is Nothing) Then
                Me.UpdateCDSOperationCompleted = AddressOf Me.OnUpdateCDSOperationCompleted
            End If
            ' The three arguments keep the order UpdateSQL, DBLocation, db, matching the declared
            ' parameters.
            Me.InvokeAsync("UpdateCDS", New Object() {UpdateSQL, DBLocation, db}, Me.UpdateCDSOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the outcome in UpdateCDSCompletedEventArgs for UpdateCDSCompleted handlers.
        ''' </summary>
        Private Sub OnUpdateCDSOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateCDSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateCDSCompleted(Me, New UpdateCDSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateCDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateCDX(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Same parameters as UpdateCDS; on the wire only the operation name and SOAP action
            ' differ, so swapping the two name strings would silently call the other server
            ' method.
            Dim results() As Object = Me.Invoke("UpdateCDX", New Object() {UpdateSQL, DBLocation, db})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateCDXAsync(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String)
            ' Forwards with Nothing as userState.
            Me.UpdateCDXAsync(UpdateSQL, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateCDXAsync(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' Fills the UpdateCDX callback field on first use only.
            If (Me.UpdateCDXOperationCompleted Is Nothing) Then
                Me.UpdateCDXOperationCompleted = AddressOf Me.OnUpdateCDXOperationCompleted
            End If
            ' Uses the UpdateCDX name, so the base class reads the mapping from UpdateCDX rather
            ' than UpdateCDS.
            Me.InvokeAsync("UpdateCDX", New Object() {UpdateSQL, DBLocation, db}, Me.UpdateCDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises UpdateCDXCompleted; handlers for UpdateCDSCompleted are not involved.
        ''' </summary>
        Private Sub OnUpdateCDXOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateCDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateCDXCompleted(Me, New UpdateCDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCData(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal SrchTbl As String, ByVal db As String, ByVal DBLocation As String) As System.Data.DataSet
            ' db comes before DBLocation in this signature, the reverse of the other operations,
            ' so the array must keep this order or the two values reach the wrong elements.
            Dim results() As Object = Me.Invoke("GetCData", New Object() {SrchSQL, CountSQL, SrchTbl, db, DBLocation})
            ' The reply element is cast straight to DataSet; a reply of another type would make
            ' the cast throw InvalidCastException.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCDataAsync(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal SrchTbl As String, ByVal db As String, ByVal DBLocation As String)
            ' Keeps the db-before-DBLocation order when forwarding, adding Nothing as userState.
            Me.GetCDataAsync(SrchSQL, CountSQL, SrchTbl, db, DBLocation, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCDataAsync(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal SrchTbl As String, ByVal db As String, ByVal DBLocation As String, ByVal userState As Object)
            ' Sets the GetCData callback only when the field is still Nothing.
            If (Me.GetCDataOperationCompleted Is Nothing) Then
                Me.GetCDataOperationCompleted = AddressOf Me.OnGetCDataOperationCompleted
            End If
            ' Five arguments in the same order as the synchronous GetCData call.
            Me.InvokeAsync("GetCData", New Object() {SrchSQL, CountSQL, SrchTbl, db, DBLocation}, Me.GetCDataOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' GetCDataCompleted carries the DataSet inside Results once the request ends.
        ''' </summary>
        Private Sub OnGetCDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCDataCompleted(Me, New GetCDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCatalogs", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCatalogs(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal Make As String, ByVal Model As String) As String
            ' Six strings are sent: the two SQL texts, the location, db, Make and Model, each as
            ' its own child element of GetCatalogs.
            Dim results() As Object = Me.Invoke("GetCatalogs", New Object() {SrchSQL, CountSQL, DBLocation, db, Make, Model})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCatalogsAsync(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal Make As String, ByVal Model As String)
            ' Forwards all six values unchanged and passes Nothing for userState.
            Me.GetCatalogsAsync(SrchSQL, CountSQL, DBLocation, db, Make, Model, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCatalogsAsync(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal Make As String, ByVal Model As String, ByVal userState As Object)
            ' Fills the GetCatalogs callback field on first use.
            If (Me.GetCatalogsOperationCompleted Is Nothing) Then
                Me.GetCatalogsOperationCompleted = AddressOf Me.OnGetCatalogsOperationCompleted
            End If
            ' The array order must match the six declared parameters, since the base class maps
            ' them by position.
            Me.InvokeAsync("GetCatalogs", New Object() {SrchSQL, CountSQL, DBLocation, db, Make, Model}, Me.GetCatalogsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetCatalogsCompleted with the raw outcome of the request.
        ''' </summary>
        Private Sub OnGetCatalogsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCatalogsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCatalogsCompleted(Me, New GetCatalogsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetProductStatus", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProductStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As String
            ' dx goes first, ahead of WHArea, CustCode and DBLocation; the same four names and
            ' order are used by GetProductRefStatus.
            Dim results() As Object = Me.Invoke("GetProductStatus", New Object() {dx, WHArea, CustCode, DBLocation})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetProductStatusAsync(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String)
            ' Forwards with Nothing as userState.
            Me.GetProductStatusAsync(dx, WHArea, CustCode, DBLocation, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetProductStatusAsync(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String, ByVal userState As Object)
            ' Sets the GetProductStatus callback field on first use.
            If (Me.GetProductStatusOperationCompleted Is Nothing) Then
                Me.GetProductStatusOperationCompleted = AddressOf Me.OnGetProductStatusOperationCompleted
            End If
            ' Uses the GetProductStatus name, which selects its SOAP action and element names.
            Me.InvokeAsync("GetProductStatus", New Object() {dx, WHArea, CustCode, DBLocation}, Me.GetProductStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetProductStatusCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnGetProductStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetProductStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetProductStatusCompleted(Me, New GetProductStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetProductRefStatus", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProductRefStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As String
            ' Same arguments as GetProductStatus; only the operation name sent to the server
            ' differs.
            Dim results() As Object = Me.Invoke("GetProductRefStatus", New Object() {dx, WHArea, CustCode, DBLocation})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetProductRefStatusAsync(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String)
            ' Forwards with Nothing as userState.
            Me.GetProductRefStatusAsync(dx, WHArea, CustCode, DBLocation, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetProductRefStatusAsync(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String, ByVal userState As Object)
            ' Keeps its own callback so GetProductRefStatus and GetProductStatus completions stay
            ' separate.
            If (Me.GetProductRefStatusOperationCompleted Is Nothing) Then
                Me.GetProductRefStatusOperationCompleted = AddressOf Me.OnGetProductRefStatusOperationCompleted
            End If
            ' Four arguments in the declared order dx, WHArea, CustCode, DBLocation.
            Me.InvokeAsync("GetProductRefStatus", New Object() {dx, WHArea, CustCode, DBLocation}, Me.GetProductRefStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetProductRefStatusCompleted with the string result inside Results.
        ''' </summary>
        Private Sub OnGetProductRefStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetProductRefStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetProductRefStatusCompleted(Me, New GetProductRefStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetProductStatusDS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProductStatusDS(ByVal ds As System.Data.DataSet, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As System.Data.DataSet
            ' A DataSet goes out in the request as well as back in the reply; the serializer
            ' writes its schema and rows into the ds element, and the server returns a new DataSet
            ' rather than changing the one passed in.
            Dim results() As Object = Me.Invoke("GetProductStatusDS", New Object() {ds, WHArea, CustCode, DBLocation})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetProductStatusDSAsync(ByVal ds As System.Data.DataSet, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String)
            ' Forwards the DataSet and the three strings, adding Nothing as userState.
            Me.GetProductStatusDSAsync(ds, WHArea, CustCode, DBLocation, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetProductStatusDSAsync(ByVal ds As System.Data.DataSet, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String, ByVal userState As Object)
            ' Fills the GetProductStatusDS callback field on first use.
            If (Me.GetProductStatusDSOperationCompleted Is Nothing) Then
                Me.GetProductStatusDSOperationCompleted = AddressOf Me.OnGetProductStatusDSOperationCompleted
            End If
            ' The DataSet is serialized when the request is sent, so changes made to ds after this
            ' call returns may or may not be included.
            Me.InvokeAsync("GetProductStatusDS", New Object() {ds, WHArea, CustCode, DBLocation}, Me.GetProductStatusDSOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetProductStatusDSCompleted with the returned DataSet inside Results.
        ''' </summary>
        Private Sub OnGetProductStatusDSOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetProductStatusDSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetProductStatusDSCompleted(Me, New GetProductStatusDSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetProductPriceDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProductPriceDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String) As String
            ' SearchRecords is boxed into the argument array and sent as an integer element, so it
            ' always has a value; 0 is sent as 0, not left out.
            Dim results() As Object = Me.Invoke("GetProductPriceDX", New Object() {SrchSQL, WHArea, DBLocation, SearchRecords, CustCode})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetProductPriceDXAsync(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String)
            ' Forwards all five values with Nothing as userState.
            Me.GetProductPriceDXAsync(SrchSQL, WHArea, DBLocation, SearchRecords, CustCode, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetProductPriceDXAsync(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal userState As Object)
            ' Fills the GetProductPriceDX callback field on first use.
            If (Me.GetProductPriceDXOperationCompleted Is Nothing) Then
                Me.GetProductPriceDXOperationCompleted = AddressOf Me.OnGetProductPriceDXOperationCompleted
            End If
            ' The Integer sits fourth, between DBLocation and CustCode, matching the declared
            ' parameter order.
            Me.InvokeAsync("GetProductPriceDX", New Object() {SrchSQL, WHArea, DBLocation, SearchRecords, CustCode}, Me.GetProductPriceDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetProductPriceDXCompleted with the string result inside Results.
        ''' </summary>
        Private Sub OnGetProductPriceDXOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetProductPriceDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetProductPriceDXCompleted(Me, New GetProductPriceDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
