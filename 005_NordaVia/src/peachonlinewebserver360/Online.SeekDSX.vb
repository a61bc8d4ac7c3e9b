' Client-side calls to a remote SOAP web service that queries and updates data chosen by a
' database location and, for most operations, a database name, returning either a string or a
' DataSet. Each operation follows one pattern. A blocking method packs its arguments into an
' object array, calls Invoke and casts the first result. A short async overload forwards with no
' user state. A full async overload creates a completion delegate on first use and calls
' InvokeAsync, and a private callback turns the base class's completion data into a typed event.
' The completion delegates and event backing fields are per-instance state reused by every call of
' the same operation.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace peachonlinewebserver360
    
    Partial Public Class Online
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Overloads Sub GetDSXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' The completion delegate is created once per proxy instance and reused by every later
            ' GetDSX async call, so overlapping calls share one callback and can be told apart
            ' only by their userState.
            If (Me.GetDSXOperationCompleted Is Nothing) Then
                Me.GetDSXOperationCompleted = AddressOf Me.OnGetDSXOperationCompleted
            End If
            ' The array order must match the declared parameter order of the service method,
            ' because the wrapped literal request writes one child element per parameter in that
            ' order. userState is not sent to the service; it comes back unchanged in the
            ' completion data and is also what the base class's CancelAsync uses to single out
            ' this call.
            Me.InvokeAsync("GetDSX", New Object() {SrchSQL, DBLocation, db}, Me.GetDSXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the base class finishes a GetDSX call started by GetDSXAsync; the base class
        ''' posts it through the synchronization context captured when the call began, so in a UI
        ''' application the handler runs on the thread that started the call.
        ''' </summary>
        Private Sub OnGetDSXOperationCompleted(ByVal arg As Object)
            ' GetDSXCompletedEvent is the hidden backing field Visual Basic creates for the
            ' GetDSXCompleted event; it is Nothing while no handler is attached, and then the
            ' reply, any error and any cancellation are dropped without notice.
            If (Not (Me.GetDSXCompletedEvent) Is Nothing) Then
                ' The base class hands the callback its completion data as an
                ' InvokeCompletedEventArgs typed as Object, so this narrowing cast recovers the
                ' results, error, cancellation flag and user state.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' When Error is set or Cancelled is True the Results array carries no usable
                ' reply, so a handler should check those two before reading the result.
                RaiseEvent GetDSXCompleted(Me, New GetDSXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SeekDSX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SeekDSX(ByVal TableName As String, ByVal IndexName As String, ByVal SeekComparison As String, ByVal SeekValue As String, ByVal SeekRecords As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Invoke blocks until the response arrives, and it finds the SOAP action and request
            ' element through the attribute on the method whose name it is given, so the string
            ' must match this method's own name. A SOAP fault or transport failure is thrown here
            ' as an exception rather than returned. For example, SeekDSX(t, i, ">=", "A100", "50",
            ' loc, db) sends those seven values as seven child elements in that order.
            Dim results() As Object = Me.Invoke("SeekDSX", New Object() {TableName, IndexName, SeekComparison, SeekValue, SeekRecords, DBLocation, db})
            ' With no ByRef parameters the results array holds only the return value, so index 0
            ' is the reply; a nil reply casts to Nothing rather than throwing. SeekRecords is
            ' declared as String, so a count such as "50" travels as text, not as a number.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SeekDSXAsync(ByVal TableName As String, ByVal IndexName As String, ByVal SeekComparison As String, ByVal SeekValue As String, ByVal SeekRecords As String, ByVal DBLocation As String, ByVal db As String)
            ' Forwards with userState Nothing, so overlapping SeekDSX calls cannot be matched to
            ' their replies in the completion handler and CancelAsync cannot target this one call.
            Me.SeekDSXAsync(TableName, IndexName, SeekComparison, SeekValue, SeekRecords, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SeekDSXAsync(ByVal TableName As String, ByVal IndexName As String, ByVal SeekComparison As String, ByVal SeekValue As String, ByVal SeekRecords As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' The check is not locked, so two threads starting calls at once may each assign a
            ' delegate; both point to OnSeekDSXOperationCompleted, so whichever assignment remains
            ' serves every later call.
            If (Me.SeekDSXOperationCompleted Is Nothing) Then
                Me.SeekDSXOperationCompleted = AddressOf Me.OnSeekDSXOperationCompleted
            End If
            ' The seven values go in the same order as the blocking SeekDSX sends them; changing
            ' the order in one place but not the other would make the two paths send different
            ' requests.
            Me.InvokeAsync("SeekDSX", New Object() {TableName, IndexName, SeekComparison, SeekValue, SeekRecords, DBLocation, db}, Me.SeekDSXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion path for SeekDSX: the typed SeekDSXCompletedEventArgs wraps the raw result
        ''' array, whose first element is the reply string when the call succeeded.
        ''' </summary>
        Private Sub OnSeekDSXOperationCompleted(ByVal arg As Object)
            ' Nothing is raised without a subscriber, so a caller that wants the reply must attach
            ' to SeekDSXCompleted before calling SeekDSXAsync, not after.
            If (Not (Me.SeekDSXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SeekDSXCompleted(Me, New SeekDSXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetPDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Takes the same three arguments as GetDSX's async call (a query string, a database
            ' location and a database name), and the single string reply is taken from index 0.
            Dim results() As Object = Me.Invoke("GetPDX", New Object() {SrchSQL, DBLocation, db})
            ' A nil reply casts to Nothing, so callers that read the string directly should allow
            ' for it.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetPDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String)
            ' With Nothing as state a single outstanding call works fine, but overlapping GetPDX
            ' calls then reach the GetPDXCompleted handler with nothing to match replies to
            ' requests.
            Me.GetPDXAsync(SrchSQL, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetPDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' GetPDXOperationCompleted is created on first use and kept for the life of the proxy,
            ' so repeated GetPDXAsync calls allocate no new delegate.
            If (Me.GetPDXOperationCompleted Is Nothing) Then
                Me.GetPDXOperationCompleted = AddressOf Me.OnGetPDXOperationCompleted
            End If
            Me.InvokeAsync("GetPDX", New Object() {SrchSQL, DBLocation, db}, Me.GetPDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPDXOperationCompleted(ByVal arg As Object)
            ' The check avoids building the event arguments when no handler is attached;
            ' RaiseEvent alone would also do nothing in that case.
            If (Not (Me.GetPDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPDXCompleted(Me, New GetPDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetPBSData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPBSData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal PBO As Integer, ByVal SearchRecords As Integer) As System.Data.DataSet
            ' PBO and SearchRecords are Integers, so they are serialized as XML integers, unlike
            ' the string-typed SeekRecords of SeekDSX; SearchRecords = 25, for instance, goes out
            ' as the number 25. The reply body is deserialized into a DataSet, schema and rows
            ' together.
            Dim results() As Object = Me.Invoke("GetPBSData", New Object() {SrchSQL, SrchTbl, DBLocation, PBO, SearchRecords})
            ' A nil result casts to Nothing, so callers should test for Nothing before reading
            ' Tables.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetPBSDataAsync(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal PBO As Integer, ByVal SearchRecords As Integer)
            ' Forwards with userState Nothing; use the six-argument overload when several
            ' GetPBSData calls may be outstanding at once.
            Me.GetPBSDataAsync(SrchSQL, SrchTbl, DBLocation, PBO, SearchRecords, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetPBSDataAsync(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal PBO As Integer, ByVal SearchRecords As Integer, ByVal userState As Object)
            If (Me.GetPBSDataOperationCompleted Is Nothing) Then
                Me.GetPBSDataOperationCompleted = AddressOf Me.OnGetPBSDataOperationCompleted
            End If
            ' The two Integers are boxed into the Object array, yet the serializer still writes
            ' them as integers because it follows the declared parameter types of GetPBSData, not
            ' the runtime types in the array.
            Me.InvokeAsync("GetPBSData", New Object() {SrchSQL, SrchTbl, DBLocation, PBO, SearchRecords}, Me.GetPBSDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPBSDataOperationCompleted(ByVal arg As Object)
            ' Only subscribers to GetPBSDataCompleted receive the DataSet; without one the fetched
            ' data is discarded.
            If (Not (Me.GetPBSDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPBSDataCompleted(Me, New GetPBSDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetProductPriceDS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProductPriceDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer) As System.Data.DataSet
            ' CustCode is sent as a string between DBLocation and SearchRecords; its position
            ' matters because the wrapped request lists parameters in declared order.
            Dim results() As Object = Me.Invoke("GetProductPriceDS", New Object() {SrchSQL, SrchTbl, DBLocation, CustCode, SearchRecords})
            ' The cast to DataSet fails with an exception only if the reply is some other non-nil
            ' type, and a nil reply yields Nothing.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetProductPriceDSAsync(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer)
            ' Forwards with userState Nothing; CancelAsync cannot then cancel this price request
            ' by itself.
            Me.GetProductPriceDSAsync(SrchSQL, SrchTbl, DBLocation, CustCode, SearchRecords, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetProductPriceDSAsync(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer, ByVal userState As Object)
            If (Me.GetProductPriceDSOperationCompleted Is Nothing) Then
                Me.GetProductPriceDSOperationCompleted = AddressOf Me.OnGetProductPriceDSOperationCompleted
            End If
            ' The compiler cannot check this Object array, so the argument order here must be kept
            ' in step with GetProductPriceDS's parameter list by hand.
            Me.InvokeAsync("GetProductPriceDS", New Object() {SrchSQL, SrchTbl, DBLocation, CustCode, SearchRecords}, Me.GetProductPriceDSOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetProductPriceDSOperationCompleted(ByVal arg As Object)
            ' The GetProductPriceDSCompleted backing field is Nothing until a handler is attached,
            ' and only then is the typed argument object built.
            If (Not (Me.GetProductPriceDSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetProductPriceDSCompleted(Me, New GetProductPriceDSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetPDAStocktake", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPDAStocktake(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal WHArea As String) As System.Data.DataSet
            ' Unlike GetPBSData there is no table-name argument, and the Integer SearchRecords
            ' comes before the WHArea string; a wrong order here would only show up at run time,
            ' because the array is typed Object.
            Dim results() As Object = Me.Invoke("GetPDAStocktake", New Object() {SrchSQL, DBLocation, SearchRecords, WHArea})
            ' The result is a DataSet, or Nothing if the service returned nil.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetPDAStocktakeAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal WHArea As String)
            ' Forwards with userState Nothing, so handler code cannot tell which warehouse area a
            ' reply belongs to unless it tracks that separately.
            Me.GetPDAStocktakeAsync(SrchSQL, DBLocation, SearchRecords, WHArea, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetPDAStocktakeAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal WHArea As String, ByVal userState As Object)
            If (Me.GetPDAStocktakeOperationCompleted Is Nothing) Then
                Me.GetPDAStocktakeOperationCompleted = AddressOf Me.OnGetPDAStocktakeOperationCompleted
            End If
            ' WHArea travels with the other three values; give a distinct userState, such as the
            ' area itself, when several stocktake requests run at once.
            Me.InvokeAsync("GetPDAStocktake", New Object() {SrchSQL, DBLocation, SearchRecords, WHArea}, Me.GetPDAStocktakeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPDAStocktakeOperationCompleted(ByVal arg As Object)
            ' Skips the event when GetPDAStocktakeCompleted has no handler, which also means a
            ' failed call is never reported.
            If (Not (Me.GetPDAStocktakeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPDAStocktakeCompleted(Me, New GetPDAStocktakeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateF11", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateF11(ByVal dx As String, ByVal StoreCode As String, ByVal DBLocation As String) As String
            ' dx is sent as plain text and is not checked on this side; the service's reply string
            ' is returned unchanged from index 0.
            Dim results() As Object = Me.Invoke("UpdateF11", New Object() {dx, StoreCode, DBLocation})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateF11Async(ByVal dx As String, ByVal StoreCode As String, ByVal DBLocation As String)
            ' Forwards with userState Nothing for callers that run only one UpdateF11 at a time.
            Me.UpdateF11Async(dx, StoreCode, DBLocation, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateF11Async(ByVal dx As String, ByVal StoreCode As String, ByVal DBLocation As String, ByVal userState As Object)
            If (Me.UpdateF11OperationCompleted Is Nothing) Then
                Me.UpdateF11OperationCompleted = AddressOf Me.OnUpdateF11OperationCompleted
            End If
            ' The three values are sent in the same order as the blocking UpdateF11: dx, then
            ' StoreCode, then DBLocation.
            Me.InvokeAsync("UpdateF11", New Object() {dx, StoreCode, DBLocation}, Me.UpdateF11OperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateF11OperationCompleted(ByVal arg As Object)
            ' Without a handler on UpdateF11Completed the outcome of the update, including any
            ' error, is not surfaced to the caller.
            If (Not (Me.UpdateF11CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateF11Completed(Me, New UpdateF11CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetF11", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetF11(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String
            ' GetRecordCount is a Boolean and is serialized as true or false; this side only
            ' returns whatever string comes back.
            Dim results() As Object = Me.Invoke("GetF11", New Object() {SrchSQL, DBLocation, GetRecordCount})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetF11Async(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean)
            ' Forwards with userState Nothing.
            Me.GetF11Async(SrchSQL, DBLocation, GetRecordCount, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetF11Async(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean, ByVal userState As Object)
            If (Me.GetF11OperationCompleted Is Nothing) Then
                Me.GetF11OperationCompleted = AddressOf Me.OnGetF11OperationCompleted
            End If
            ' The Boolean is boxed into the array, but it is still written as an XML boolean
            ' because the declared parameter type is what the serializer follows.
            Me.InvokeAsync("GetF11", New Object() {SrchSQL, DBLocation, GetRecordCount}, Me.GetF11OperationCompleted, userState)
        End Sub
        
        Private Sub OnGetF11OperationCompleted(ByVal arg As Object)
            ' Raising only when GetF11Completed has a handler avoids building the argument object
            ' for nobody.
            If (Not (Me.GetF11CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetF11Completed(Me, New GetF11CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/receivedx", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function receivedx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String
            ' receivedx has the same parameter list as GetF11 but is a separate service operation
            ' with its own action, delegate and completion event, so the two cannot be swapped by
            ' changing only the method name string.
            Dim results() As Object = Me.Invoke("receivedx", New Object() {SrchSQL, DBLocation, GetRecordCount})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub receivedxAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean)
            ' Forwards with userState Nothing.
            Me.receivedxAsync(SrchSQL, DBLocation, GetRecordCount, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub receivedxAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean, ByVal userState As Object)
            If (Me.receivedxOperationCompleted Is Nothing) Then
                Me.receivedxOperationCompleted = AddressOf Me.OnreceivedxOperationCompleted
            End If
            ' The operation name string matches the method name receivedx exactly, including its
            ' lower case, since Invoke and InvokeAsync look the method up by this name.
            Me.InvokeAsync("receivedx", New Object() {SrchSQL, DBLocation, GetRecordCount}, Me.receivedxOperationCompleted, userState)
        End Sub
        
        Private Sub OnreceivedxOperationCompleted(ByVal arg As Object)
            ' Checks the receivedxCompleted backing field before raising the event.
            If (Not (Me.receivedxCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent receivedxCompleted(Me, New receivedxCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/receiverefdx", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function receiverefdx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String
            ' Same shape as receivedx but a distinct operation; the reply string at index 0 is
            ' returned as is.
            Dim results() As Object = Me.Invoke("receiverefdx", New Object() {SrchSQL, DBLocation, GetRecordCount})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub receiverefdxAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean)
            ' Forwards with userState Nothing.
            Me.receiverefdxAsync(SrchSQL, DBLocation, GetRecordCount, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub receiverefdxAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean, ByVal userState As Object)
            If (Me.receiverefdxOperationCompleted Is Nothing) Then
                Me.receiverefdxOperationCompleted = AddressOf Me.OnreceiverefdxOperationCompleted
            End If
            ' The operation name string matches the method name receiverefdx exactly, which the
            ' base class needs to find its SOAP settings.
            Me.InvokeAsync("receiverefdx", New Object() {SrchSQL, DBLocation, GetRecordCount}, Me.receiverefdxOperationCompleted, userState)
        End Sub
        
        Private Sub OnreceiverefdxOperationCompleted(ByVal arg As Object)
            ' Nothing is reported when receiverefdxCompleted has no handler.
            If (Not (Me.receiverefdxCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent receiverefdxCompleted(Me, New receiverefdxCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateDX(ByVal dx As String, ByVal dxTable As String, ByVal dxIndexName As String, ByVal dxIndexCount As Integer, ByVal StoreCode As String, ByVal DBLocation As String) As String
            ' UpdateDX sends six values, including the Integer dxIndexCount; with dxIndexCount = 2
            ' that value is written as the integer 2, while every other argument is text.
            Dim results() As Object = Me.Invoke("UpdateDX", New Object() {dx, dxTable, dxIndexName, dxIndexCount, StoreCode, DBLocation})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateDXAsync(ByVal dx As String, ByVal dxTable As String, ByVal dxIndexName As String, ByVal dxIndexCount As Integer, ByVal StoreCode As String, ByVal DBLocation As String)
            ' Forwards with userState Nothing.
            Me.UpdateDXAsync(dx, dxTable, dxIndexName, dxIndexCount, StoreCode, DBLocation, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateDXAsync(ByVal dx As String, ByVal dxTable As String, ByVal dxIndexName As String, ByVal dxIndexCount As Integer, ByVal StoreCode As String, ByVal DBLocation As String, ByVal userState As Object)
            If (Me.UpdateDXOperationCompleted Is Nothing) Then
                Me.UpdateDXOperationCompleted = AddressOf Me.OnUpdateDXOperationCompleted
            End If
            ' The six values must stay in the order dx, dxTable, dxIndexName, dxIndexCount,
            ' StoreCode, DBLocation to match the declared parameters.
            Me.InvokeAsync("UpdateDX", New Object() {dx, dxTable, dxIndexName, dxIndexCount, StoreCode, DBLocation}, Me.UpdateDXOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateDXOperationCompleted(ByVal arg As Object)
            ' The UpdateDXCompleted handler receives the service's reply string or the error, if
            ' one is attached.
            If (Not (Me.UpdateDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateDXCompleted(Me, New UpdateDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateDXData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateDXData(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
            ' Four strings go out in declared order; the reply is the string at index 0, or
            ' Nothing if the service returned nil.
            Dim results() As Object = Me.Invoke("UpdateDXData", New Object() {dx, dxTable, dbLocation, db})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateDXDataAsync(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String)
            ' Forwards with userState Nothing.
            Me.UpdateDXDataAsync(dx, dxTable, dbLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateDXDataAsync(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, ByVal userState As Object)
            If (Me.UpdateDXDataOperationCompleted Is Nothing) Then
                Me.UpdateDXDataOperationCompleted = AddressOf Me.OnUpdateDXDataOperationCompleted
            End If
            ' Keep this array in step with the blocking UpdateDXData, since both must send the
            ' same four values in the same order.
            Me.InvokeAsync("UpdateDXData", New Object() {dx, dxTable, dbLocation, db}, Me.UpdateDXDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateDXDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateDXDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateDXDataCompleted(Me, New UpdateDXDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateUID", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateUID(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String) As String
            ' The wrapped literal request uses each declared parameter name as an element name, so
            ' renaming UID, Db, FldName or any other parameter here changes the XML the service
            ' receives, even though the array itself is positional.
            Dim results() As Object = Me.Invoke("UpdateUID", New Object() {UID, Db, dxTable, DBLocation, FldName, NewValue})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UpdateUIDAsync(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String)
            ' Forwards with userState Nothing.
            Me.UpdateUIDAsync(UID, Db, dxTable, DBLocation, FldName, NewValue, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateUIDAsync(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String, ByVal userState As Object)
            If (Me.UpdateUIDOperationCompleted Is Nothing) Then
                Me.UpdateUIDOperationCompleted = AddressOf Me.OnUpdateUIDOperationCompleted
            End If
            ' All six values are strings and go out in the order UID, Db, dxTable, DBLocation,
            ' FldName, NewValue.
            Me.InvokeAsync("UpdateUID", New Object() {UID, Db, dxTable, DBLocation, FldName, NewValue}, Me.UpdateUIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateUIDOperationCompleted(ByVal arg As Object)
            ' Raises UpdateUIDCompleted only when a handler is attached.
            If (Not (Me.UpdateUIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateUIDCompleted(Me, New UpdateUIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AddCustomer", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddCustomer(ByVal CustCode As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Sends the customer code with the location and database name and returns the reply
            ' string, which is Nothing on a nil reply; a fault is thrown rather than returned.
            Dim results() As Object = Me.Invoke("AddCustomer", New Object() {CustCode, DBLocation, db})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddCustomerAsync(ByVal CustCode As String, ByVal DBLocation As String, ByVal db As String)
            ' Forwards with userState Nothing.
            Me.AddCustomerAsync(CustCode, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddCustomerAsync(ByVal CustCode As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            If (Me.AddCustomerOperationCompleted Is Nothing) Then
                Me.AddCustomerOperationCompleted = AddressOf Me.OnAddCustomerOperationCompleted
            End If
            ' Uses the same three-value order as the blocking AddCustomer, and the shared
            ' AddCustomerOperationCompleted delegate receives the result.
            Me.InvokeAsync("AddCustomer", New Object() {CustCode, DBLocation, db}, Me.AddCustomerOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddCustomerOperationCompleted(ByVal arg As Object)
            ' With no subscriber to AddCustomerCompleted, the reply and any error from the add
            ' call are discarded.
            If (Not (Me.AddCustomerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base class's results, error, cancellation flag and user state into the
                ' typed argument object for the AddCustomerCompleted handler.
                RaiseEvent AddCustomerCompleted(Me, New AddCustomerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
