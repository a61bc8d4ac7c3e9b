' A client-side proxy for a SOAP web service. Each remote operation has a blocking method that
' packs its arguments into an object array, calls the inherited Invoke and casts the first
' returned value. Most operations also have a pair of Async overloads and a private callback that
' turns the background result into a public event. The per-operation callback fields and events
' live on the proxy instance, so every Async call of one operation on that instance shares one
' callback and one event. A caller on the background path needs its event handler attached before
' the call completes, and should give each outstanding call its own userState.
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
        ''' The completion delegate is created on the first background call and reused for every
        ''' later call of this operation on this instance.
        ''' </summary>
        Public Overloads Sub GetIDXAsync(ByVal ID As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' The field holds the SendOrPostCallback that InvokeAsync expects, and the Nothing
            ' check creates it lazily. If two threads race here, each assigns an equivalent
            ' delegate to the same method, so which one wins does not change where completion
            ' goes.
            If (Me.GetIDXOperationCompleted Is Nothing) Then
                ' AddressOf Me binds the delegate to this instance, so the pending operation keeps
                ' the proxy reachable until the callback has run.
                Me.GetIDXOperationCompleted = AddressOf Me.OnGetIDXOperationCompleted
            End If
            ' userState is handed back unchanged in the completed event's arguments. That lets a
            ' caller with several calls outstanding tell which result belongs to which call.
            Me.InvokeAsync("GetIDX", New Object() {ID, DBLocation, db}, Me.GetIDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This runs when the background call finishes. The protocol posts it through the operation
        ''' it created in InvokeAsync, so in Windows Forms the handlers run on the starting thread
        ''' when that thread has a synchronization context.
        ''' </summary>
        Private Sub OnGetIDXOperationCompleted(ByVal arg As Object)
            ' When no handler is attached, the result is dropped silently, including any error.
            ' The check also avoids building event arguments that nobody would read.
            If (Not (Me.GetIDXCompletedEvent) Is Nothing) Then
                ' The protocol always passes an InvokeCompletedEventArgs here, which is what this
                ' cast relies on. In the background path a failure is not thrown; it arrives in
                ' Error alongside the Cancelled flag.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed on exactly as received, and
                ' the handler has to check Error itself.
                RaiseEvent GetIDXCompleted(Me, New GetIDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Invoke looks up this attribute through the method name passed to it. The string in each
        ''' Invoke and InvokeAsync call must therefore stay equal to the method name it belongs to,
        ''' and renaming one without the other breaks the call. The first argument goes out as the
        ''' SOAPAction header, and both namespaces must match the server's or it will not recognise
        ''' the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdatePBSData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdatePBSData(ByVal ds As System.Data.DataSet, ByVal db As String) As String
            ' Values are matched to the operation's parameters by their position in this array.
            ' The order here must follow the declared parameter order.
            Dim results() As Object = Me.Invoke("UpdatePBSData", New Object() {ds, db})
            ' Only the first result is read. A SOAP fault from the server is thrown out of Invoke
            ' as an exception, so this line never runs on failure.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdatePBSDataAsync(ByVal ds As System.Data.DataSet, ByVal db As String)
            ' The overload without userState passes Nothing, so completions from such calls cannot
            ' be told apart by their state.
            UpdatePBSDataAsync(ds, db, Nothing)
        End Sub
        
        ''' <summary>
        ''' This returns as soon as the request is started. The string reply arrives later, inside
        ''' the Results passed to UpdatePBSDataCompleted.
        ''' </summary>
        Public Overloads Sub UpdatePBSDataAsync(ByVal ds As System.Data.DataSet, ByVal db As String, ByVal userState As Object)
            ' Same one-time delegate setup as the other background calls; only the first call
            ' assigns it.
            If (Me.UpdatePBSDataOperationCompleted Is Nothing) Then
                Me.UpdatePBSDataOperationCompleted = AddressOf Me.OnUpdatePBSDataOperationCompleted
            End If
            ' The background request is built from the blocking UpdatePBSData method's attribute
            ' and parameter list, found by the name string. This array therefore follows the same
            ' ds, db order as that method.
            Me.InvokeAsync("UpdatePBSData", New Object() {ds, db}, Me.UpdatePBSDataOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The argument arrives typed as Object because SendOrPostCallback takes a single Object.
        ''' The protocol fills it with the InvokeCompletedEventArgs it built for this call.
        ''' </summary>
        Private Sub OnUpdatePBSDataOperationCompleted(ByVal arg As Object)
            ' UpdatePBSDataCompletedEvent is the hidden backing field that Visual Basic generates
            ' for the UpdatePBSDataCompleted event. It is Nothing exactly when no handler is
            ' attached.
            If (Not (Me.UpdatePBSDataCompletedEvent) Is Nothing) Then
                ' Results, Error, Cancelled and UserState reach the handler unchanged.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments receive the whole Results array, not just its first element.
                ' When Error is set or Cancelled is true, the array carries no usable reply.
                RaiseEvent UpdatePBSDataCompleted(Me, New UpdatePBSDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This sets the SOAPAction for UpdatePBSSQL. Literal use means the body follows the schema
        ''' directly, with no SOAP-encoding type attributes on the elements.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdatePBSSQL", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdatePBSSQL(ByVal SQL As String, ByVal db As String) As String
            ' The SQL text is sent as a plain string element and is not inspected or escaped
            ' beyond XML encoding on this side.
            Dim results() As Object = Me.Invoke("UpdatePBSSQL", New Object() {SQL, db})
            ' If the first result is Nothing, CType returns Nothing instead of throwing, so
            ' callers must allow for a Nothing string coming back.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdatePBSSQLAsync(ByVal SQL As String, ByVal db As String)
            ' This forwards to the three-argument overload with no userState. A call started this
            ' way cannot be singled out later, because CancelAsync on the proxy takes a userState
            ' as its key and Nothing gives no per-call handle.
            UpdatePBSSQLAsync(SQL, db, Nothing)
        End Sub
        
        Public Overloads Sub UpdatePBSSQLAsync(ByVal SQL As String, ByVal db As String, ByVal userState As Object)
            ' The field is checked on every call but assigned only once. Later calls reuse the
            ' same delegate, so the callback target cannot differ from one call to the next.
            If (Me.UpdatePBSSQLOperationCompleted Is Nothing) Then
                Me.UpdatePBSSQLOperationCompleted = AddressOf Me.OnUpdatePBSSQLOperationCompleted
            End If
            ' SQL and db go in that order, matching the UpdatePBSSQL method's parameters. Control
            ' returns before the reply arrives.
            Me.InvokeAsync("UpdatePBSSQL", New Object() {SQL, db}, Me.UpdatePBSSQLOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdatePBSSQLOperationCompleted(ByVal arg As Object)
            ' The handler list is read when this callback runs, not when the call started.
            ' Attaching or detaching a handler while a call is pending therefore changes who
            ' receives its result.
            If (Not (Me.UpdatePBSSQLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Attached handlers run in the order they were added. An exception thrown by one
                ' stops the rest and propagates out of this callback.
                RaiseEvent UpdatePBSSQLCompleted(Me, New UpdatePBSSQLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Wrapped parameter style means the request body is a single element named after the
        ''' operation, with one child per parameter. The response wraps its result the same way.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetPBSSQL", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPBSSQL(ByVal SQL As String, ByVal db As String) As System.Data.DataSet
            ' The declared return type tells the serializer to read the first result as a DataSet.
            Dim results() As Object = Me.Invoke("GetPBSSQL", New Object() {SQL, db})
            ' The DataSet is rebuilt from the schema and data the server put in the response. Its
            ' tables and column types are whatever that schema describes.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetPBSSQLAsync(ByVal SQL As String, ByVal db As String)
            GetPBSSQLAsync(SQL, db, Nothing)
        End Sub
        
        ''' <summary>
        ''' Like every three-argument Async overload here, this returns immediately and reports only
        ''' through the operation's completed event.
        ''' </summary>
        Public Overloads Sub GetPBSSQLAsync(ByVal SQL As String, ByVal db As String, ByVal userState As Object)
            If (Me.GetPBSSQLOperationCompleted Is Nothing) Then
                Me.GetPBSSQLOperationCompleted = AddressOf Me.OnGetPBSSQLOperationCompleted
            End If
            ' Several GetPBSSQL calls may be outstanding at once on one instance. They all finish
            ' through the same callback and event, distinguished only by their userState.
            Me.InvokeAsync("GetPBSSQL", New Object() {SQL, db}, Me.GetPBSSQLOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPBSSQLOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPBSSQLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A new event-arguments object is built for each completion, so a handler may keep
                ' a reference to it after returning.
                RaiseEvent GetPBSSQLCompleted(Me, New GetPBSSQLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateLocationStocktake", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateLocationStocktake(ByVal xmlp As String, ByVal tbl As String, ByVal DBLocation As String, ByVal Location As String) As String
            ' xmlp is sent as a string element, so any markup inside it is escaped as text rather
            ' than sent as child XML. Nothing on this side checks that it is well formed.
            Dim results() As Object = Me.Invoke("UpdateLocationStocktake", New Object() {xmlp, tbl, DBLocation, Location})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateLocationStocktakeAsync(ByVal xmlp As String, ByVal tbl As String, ByVal DBLocation As String, ByVal Location As String)
            UpdateLocationStocktakeAsync(xmlp, tbl, DBLocation, Location, Nothing)
        End Sub
        
        ''' <summary>
        ''' The userState given here comes back in UpdateLocationStocktakeCompletedEventArgs and is
        ''' the only link from a result back to this particular call.
        ''' </summary>
        Public Overloads Sub UpdateLocationStocktakeAsync(ByVal xmlp As String, ByVal tbl As String, ByVal DBLocation As String, ByVal Location As String, ByVal userState As Object)
            If (Me.UpdateLocationStocktakeOperationCompleted Is Nothing) Then
                Me.UpdateLocationStocktakeOperationCompleted = AddressOf Me.OnUpdateLocationStocktakeOperationCompleted
            End If
            Me.InvokeAsync("UpdateLocationStocktake", New Object() {xmlp, tbl, DBLocation, Location}, Me.UpdateLocationStocktakeOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateLocationStocktakeOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateLocationStocktakeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateLocationStocktakeCompleted(Me, New UpdateLocationStocktakeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This mixes four strings and an Integer. Each value is matched to its request element by
        ''' its position in the Invoke array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetLocationStocktake", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLocationStocktake(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal Location As String, ByVal SearchRecords As Integer) As String
            ' SearchRecords is sent as an integer element without any range check on this side.
            Dim results() As Object = Me.Invoke("GetLocationStocktake", New Object() {SrchSQL, SrchTbl, DBLocation, Location, SearchRecords})
            ' The reply comes back as one string. Any structure inside it is left for the caller
            ' to parse.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetLocationStocktakeAsync(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal Location As String, ByVal SearchRecords As Integer)
            GetLocationStocktakeAsync(SrchSQL, SrchTbl, DBLocation, Location, SearchRecords, Nothing)
        End Sub
        
        Public Overloads Sub GetLocationStocktakeAsync(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal Location As String, ByVal SearchRecords As Integer, ByVal userState As Object)
            ' The callback field belongs to this operation alone, so GetLocationStocktake and
            ' UpdateLocationStocktake never share a callback or an event.
            If (Me.GetLocationStocktakeOperationCompleted Is Nothing) Then
                Me.GetLocationStocktakeOperationCompleted = AddressOf Me.OnGetLocationStocktakeOperationCompleted
            End If
            Me.InvokeAsync("GetLocationStocktake", New Object() {SrchSQL, SrchTbl, DBLocation, Location, SearchRecords}, Me.GetLocationStocktakeOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This runs once for each finished GetLocationStocktake call, whether that call succeeded,
        ''' failed or was cancelled.
        ''' </summary>
        Private Sub OnGetLocationStocktakeOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLocationStocktakeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLocationStocktakeCompleted(Me, New GetLocationStocktakeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' AddCount is the one Boolean among the four parameters; the other three are strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdatePDAStocktake", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdatePDAStocktake(ByVal xmlp As String, ByVal DBLocation As String, ByVal WHArea As String, ByVal AddCount As Boolean) As String
            Dim results() As Object = Me.Invoke("UpdatePDAStocktake", New Object() {xmlp, DBLocation, WHArea, AddCount})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdatePDAStocktakeAsync(ByVal xmlp As String, ByVal DBLocation As String, ByVal WHArea As String, ByVal AddCount As Boolean)
            UpdatePDAStocktakeAsync(xmlp, DBLocation, WHArea, AddCount, Nothing)
        End Sub
        
        Public Overloads Sub UpdatePDAStocktakeAsync(ByVal xmlp As String, ByVal DBLocation As String, ByVal WHArea As String, ByVal AddCount As Boolean, ByVal userState As Object)
            If (Me.UpdatePDAStocktakeOperationCompleted Is Nothing) Then
                Me.UpdatePDAStocktakeOperationCompleted = AddressOf Me.OnUpdatePDAStocktakeOperationCompleted
            End If
            ' The Boolean travels in the same Object array as the strings. Its fourth position is
            ' what ties it to the AddCount element.
            Me.InvokeAsync("UpdatePDAStocktake", New Object() {xmlp, DBLocation, WHArea, AddCount}, Me.UpdatePDAStocktakeOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdatePDAStocktakeOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdatePDAStocktakeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdatePDAStocktakeCompleted(Me, New UpdatePDAStocktakeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetLDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Three strings go out in the order SrchSQL, DBLocation, db, and that order alone ties
            ' each value to its request element.
            Dim results() As Object = Me.Invoke("GetLDX", New Object() {SrchSQL, DBLocation, db})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetLDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String)
            GetLDXAsync(SrchSQL, DBLocation, db, Nothing)
        End Sub
        
        Public Overloads Sub GetLDXAsync(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            If (Me.GetLDXOperationCompleted Is Nothing) Then
                Me.GetLDXOperationCompleted = AddressOf Me.OnGetLDXOperationCompleted
            End If
            ' This array matches the blocking GetLDX array exactly, since both requests are built
            ' against that method's parameter list.
            Me.InvokeAsync("GetLDX", New Object() {SrchSQL, DBLocation, db}, Me.GetLDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This callback has the same handler check and event shape as every other completion
        ''' callback here. Only the event and the event-arguments class differ.
        ''' </summary>
        Private Sub OnGetLDXOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLDXCompleted(Me, New GetLDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike most operations here, this one declares Object as its return type, so the
        ''' response element is read without a fixed type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ImportDTSProducts", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ImportDTSProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean) As Object
            Dim results() As Object = Me.Invoke("ImportDTSProducts", New Object() {db, fle, CreateNew})
            ' The value is returned without a cast. The caller gets whatever object the serializer
            ' built for the response element and has to test its type before using it.
            Return results(0)
        End Function
        
        Public Overloads Sub ImportDTSProductsAsync(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean)
            ImportDTSProductsAsync(db, fle, CreateNew, Nothing)
        End Sub
        
        ''' <summary>
        ''' CreateNew is boxed into the array as a Boolean and written as the XML value true or
        ''' false.
        ''' </summary>
        Public Overloads Sub ImportDTSProductsAsync(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean, ByVal userState As Object)
            If (Me.ImportDTSProductsOperationCompleted Is Nothing) Then
                Me.ImportDTSProductsOperationCompleted = AddressOf Me.OnImportDTSProductsOperationCompleted
            End If
            ' The request array must list db, fle and CreateNew in the same order as the blocking
            ' ImportDTSProducts method.
            Me.InvokeAsync("ImportDTSProducts", New Object() {db, fle, CreateNew}, Me.ImportDTSProductsOperationCompleted, userState)
        End Sub
        
        Private Sub OnImportDTSProductsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ImportDTSProductsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments receive the untyped Results array, so the value inside has
                ' the same loose typing as the blocking call's return.
                RaiseEvent ImportDTSProductsCompleted(Me, New ImportDTSProductsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes the same three parameters, in the same order, as ImportDTSProducts.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ImportProducts", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ImportProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean) As Object
            ' CreateNew is sent as an XML boolean alongside the file name fle; its effect is
            ' decided by the server.
            Dim results() As Object = Me.Invoke("ImportProducts", New Object() {db, fle, CreateNew})
            ' This value is also returned uncast. ImportProducts and ImportDTSProducts send
            ' identical argument lists, so the operation name string is the only thing that routes
            ' a call to one or the other.
            Return results(0)
        End Function
        
        Public Overloads Sub ImportProductsAsync(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean)
            ImportProductsAsync(db, fle, CreateNew, Nothing)
        End Sub
        
        ''' <summary>
        ''' ImportProductsAsync and ImportDTSProductsAsync keep separate callback fields and events,
        ''' so handlers on one never see the other's results.
        ''' </summary>
        Public Overloads Sub ImportProductsAsync(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean, ByVal userState As Object)
            If (Me.ImportProductsOperationCompleted Is Nothing) Then
                Me.ImportProductsOperationCompleted = AddressOf Me.OnImportProductsOperationCompleted
            End If
            Me.InvokeAsync("ImportProducts", New Object() {db, fle, CreateNew}, Me.ImportProductsOperationCompleted, userState)
        End Sub
        
        Private Sub OnImportProductsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ImportProductsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ImportProductsCompleted(Me, New ImportProductsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' TaskID and CancelTask are the only inputs to this operation. What the server does with
        ''' CancelTask is decided on its side.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DisplayProgress", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DisplayProgress(ByVal TaskID As String, ByVal CancelTask As Boolean) As Object
            Dim results() As Object = Me.Invoke("DisplayProgress", New Object() {TaskID, CancelTask})
            ' The result is again an Object, and its type is for the caller to check.
            Return results(0)
        End Function
        
        Public Overloads Sub DisplayProgressAsync(ByVal TaskID As String, ByVal CancelTask As Boolean)
            DisplayProgressAsync(TaskID, CancelTask, Nothing)
        End Sub
        
        ''' <summary>
        ''' A DisplayProgress call started here can be outstanding at the same time as an import
        ''' call on this instance. Each operation reports through its own event.
        ''' </summary>
        Public Overloads Sub DisplayProgressAsync(ByVal TaskID As String, ByVal CancelTask As Boolean, ByVal userState As Object)
            If (Me.DisplayProgressOperationCompleted Is Nothing) Then
                Me.DisplayProgressOperationCompleted = AddressOf Me.OnDisplayProgressOperationCompleted
            End If
            ' CancelAsync on this proxy abandons only the pending request and marks it Cancelled.
            ' CancelTask, by contrast, is just a Boolean value sent inside the request.
            Me.InvokeAsync("DisplayProgress", New Object() {TaskID, CancelTask}, Me.DisplayProgressOperationCompleted, userState)
        End Sub
        
        Private Sub OnDisplayProgressOperationCompleted(ByVal arg As Object)
            If (Not (Me.DisplayProgressCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DisplayProgressCompleted(Me, New DisplayProgressCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateProdLcnDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateProdLcnDX(ByVal db As String, ByVal dx As String, ByVal prt As String, ByVal descr As String, ByVal barcode As String, ByVal lcn As String, ByVal area As String) As String
            ' All seven parameters are strings sent by position. Swapping two of them at a call
            ' site still compiles but puts the values in the wrong request elements.
            Dim results() As Object = Me.Invoke("UpdateProdLcnDX", New Object() {db, dx, prt, descr, barcode, lcn, area})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateProdLcnDXAsync(ByVal db As String, ByVal dx As String, ByVal prt As String, ByVal descr As String, ByVal barcode As String, ByVal lcn As String, ByVal area As String)
            UpdateProdLcnDXAsync(db, dx, prt, descr, barcode, lcn, area, Nothing)
        End Sub
        
        Public Overloads Sub UpdateProdLcnDXAsync(ByVal db As String, ByVal dx As String, ByVal prt As String, ByVal descr As String, ByVal barcode As String, ByVal lcn As String, ByVal area As String, ByVal userState As Object)
            If (Me.UpdateProdLcnDXOperationCompleted Is Nothing) Then
                Me.UpdateProdLcnDXOperationCompleted = AddressOf Me.OnUpdateProdLcnDXOperationCompleted
            End If
            ' This keeps the same seven-value order as the blocking UpdateProdLcnDX. The compiler
            ' checks none of it, because the array is typed Object.
            Me.InvokeAsync("UpdateProdLcnDX", New Object() {db, dx, prt, descr, barcode, lcn, area}, Me.UpdateProdLcnDXOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion comes through here whichever overload started the call, since the short
        ''' overload forwards to the one that wires this callback.
        ''' </summary>
        Private Sub OnUpdateProdLcnDXOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateProdLcnDXCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateProdLcnDXCompleted(Me, New UpdateProdLcnDXCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetXDS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetXDS(ByVal ds As System.Data.DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As System.Data.DataSet
            ' ds is serialized into the request, and the result is a separate DataSet built from
            ' the response. Nothing the server does is written back into the ds that was passed
            ' in.
            Dim results() As Object = Me.Invoke("GetXDS", New Object() {ds, db, TableName, Index1, Index2})
            ' A Nothing first result comes back as Nothing. Any first result that is not a DataSet
            ' makes the cast throw an InvalidCastException.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetXDSAsync(ByVal ds As System.Data.DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String)
            GetXDSAsync(ds, db, TableName, Index1, Index2, Nothing)
        End Sub
        
        Public Overloads Sub GetXDSAsync(ByVal ds As System.Data.DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String, ByVal userState As Object)
            If (Me.GetXDSOperationCompleted Is Nothing) Then
                Me.GetXDSOperationCompleted = AddressOf Me.OnGetXDSOperationCompleted
            End If
            ' ds is sent in full with its schema on both the blocking and the background path, so
            ' a large DataSet makes a large request either way.
            Me.InvokeAsync("GetXDS", New Object() {ds, db, TableName, Index1, Index2}, Me.GetXDSOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetXDSOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetXDSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' GetXDSCompletedEventArgs receives the raw Results array, and reading the DataSet
                ' out of it is left to that class.
                RaiseEvent GetXDSCompleted(Me, New GetXDSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/UpdateDS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateDS(ByVal ds As System.Data.DataSet, ByVal db As String) As String
            ' DataSet serialization writes the schema and a diffgram, so each row's state and, for
            ' changed rows, its original values go out with the data. Calling AcceptChanges before
            ' this call would send every row as unchanged and drop deleted rows from the request.
            Dim results() As Object = Me.Invoke("UpdateDS", New Object() {ds, db})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UpdateDSAsync(ByVal ds As System.Data.DataSet, ByVal db As String)
            UpdateDSAsync(ds, db, Nothing)
        End Sub
        
        Public Overloads Sub UpdateDSAsync(ByVal ds As System.Data.DataSet, ByVal db As String, ByVal userState As Object)
            If (Me.UpdateDSOperationCompleted Is Nothing) Then
                Me.UpdateDSOperationCompleted = AddressOf Me.OnUpdateDSOperationCompleted
            End If
            ' UpdateDS and UpdatePBSData send the same ds and db pair, so only the operation name
            ' decides which one the server runs.
            Me.InvokeAsync("UpdateDS", New Object() {ds, db}, Me.UpdateDSOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateDSOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateDSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateDSCompleted(Me, New UpdateDSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetSQLDS", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSQLDS(ByVal strSql As String, ByVal strCon As String) As System.Data.DataSet
            ' A blocking call, like every non-Async method here. It holds the calling thread until
            ' the response or a fault arrives, so on a form's thread the window stops responding
            ' meanwhile.
            Dim results() As Object = Me.Invoke("GetSQLDS", New Object() {strSql, strCon})
            ' Nothing on this side ties strCon to the proxy's own endpoint; it is only a string
            ' value inside the request.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetSQLDSAsync(ByVal strSql As String, ByVal strCon As String)
            GetSQLDSAsync(strSql, strCon, Nothing)
        End Sub
        
        Public Overloads Sub GetSQLDSAsync(ByVal strSql As String, ByVal strCon As String, ByVal userState As Object)
            ' Same one-time delegate setup as the other background calls.
            If (Me.GetSQLDSOperationCompleted Is Nothing) Then
                Me.GetSQLDSOperationCompleted = AddressOf Me.OnGetSQLDSOperationCompleted
            End If
            ' The request array must match the blocking GetSQLDS call's array, order included.
            Me.InvokeAsync("GetSQLDS", New Object() {strSql, strCon}, Me.GetSQLDSOperationCompleted, userState)
        End Sub
        
    End Class
    
End Namespace
