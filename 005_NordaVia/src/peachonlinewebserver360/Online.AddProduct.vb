' A SOAP client proxy that calls a remote web service's AddProduct, AddSupplier and GetIDX
' operations. Each of them sends a part code, supplier code or ID together with a database
' location and database name. Each operation has a blocking method that returns the service's
' string reply, plus an asynchronous overload that returns at once. The asynchronous path caches a
' completion delegate, starts the call with InvokeAsync, and on completion raises the operation's
' Completed event with the result, error, cancellation flag and caller state. The events declared
' here use the same pattern for the service's other operations.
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
        
        '''<remarks/>
        Public Event dxUpdateDISCompleted As dxUpdateDISCompletedEventHandler
        
        '''<remarks/>
        Public Event CreateCSVCompleted As CreateCSVCompletedEventHandler
        
        '''<remarks/>
        Public Event ReceiveProductSalesCompleted As ReceiveProductSalesCompletedEventHandler
        
        '''<remarks/>
        Public Event ReceiveSummarySalesCompleted As ReceiveSummarySalesCompletedEventHandler
        
        '''<remarks/>
        Public Event CheckPBSDatav30Completed As CheckPBSDatav30CompletedEventHandler
        
        '''<remarks/>
        Public Event GetCDXCompleted As GetCDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCatalogListDXCompleted As GetCatalogListDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetFieldsDXCompleted As GetFieldsDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCDSCompleted As GetCDSCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateCDSCompleted As UpdateCDSCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateCDXCompleted As UpdateCDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCDataCompleted As GetCDataCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCatalogsCompleted As GetCatalogsCompletedEventHandler
        
        '''<remarks/>
        Public Event GetProductStatusCompleted As GetProductStatusCompletedEventHandler
        
        '''<remarks/>
        Public Event GetProductRefStatusCompleted As GetProductRefStatusCompletedEventHandler
        
        '''<remarks/>
        Public Event GetProductStatusDSCompleted As GetProductStatusDSCompletedEventHandler
        
        '''<remarks/>
        Public Event GetProductPriceDXCompleted As GetProductPriceDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetProductQtyPriceDXCompleted As GetProductQtyPriceDXCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateSupplierOrderDXCompleted As UpdateSupplierOrderDXCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateCustomerOrderDXCompleted As UpdateCustomerOrderDXCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateCustomerOrderDSCompleted As UpdateCustomerOrderDSCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateCustomerInvoiceDXCompleted As UpdateCustomerInvoiceDXCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdatePartListCompleted As UpdatePartListCompletedEventHandler
        
        '''<remarks/>
        Public Event GetRefPartsDXCompleted As GetRefPartsDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetSCAPartsDXCompleted As GetSCAPartsDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetPartAndRefDXCompleted As GetPartAndRefDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetPartQtyCompleted As GetPartQtyCompletedEventHandler
        
        '''<remarks/>
        Public Event GetDXCompleted As GetDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetRDXCompleted As GetRDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetXMLDataCompleted As GetXMLDataCompletedEventHandler
        
        '''<remarks/>
        Public Event GetDSXCompleted As GetDSXCompletedEventHandler
        
        '''<remarks/>
        Public Event SeekDSXCompleted As SeekDSXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetPDXCompleted As GetPDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetPBSDataCompleted As GetPBSDataCompletedEventHandler
        
        '''<remarks/>
        Public Event GetProductPriceDSCompleted As GetProductPriceDSCompletedEventHandler
        
        '''<remarks/>
        Public Event GetPDAStocktakeCompleted As GetPDAStocktakeCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateF11Completed As UpdateF11CompletedEventHandler
        
        '''<remarks/>
        Public Event GetF11Completed As GetF11CompletedEventHandler
        
        '''<remarks/>
        Public Event receivedxCompleted As receivedxCompletedEventHandler
        
        '''<remarks/>
        Public Event receiverefdxCompleted As receiverefdxCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateDXCompleted As UpdateDXCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateDXDataCompleted As UpdateDXDataCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateUIDCompleted As UpdateUIDCompletedEventHandler
        
        '''<remarks/>
        Public Event AddCustomerCompleted As AddCustomerCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AddProduct", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddProduct(ByVal Part As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Invoke finds this method's SOAP attribute by the name passed, so the string must
            ' match the method name exactly. The object array must list the arguments in the order
            ' the service expects. A SOAP fault or transport failure comes back from Invoke as an
            ' exception, not as a return value.
            Dim results() As Object = Me.Invoke("AddProduct", New Object() {Part, DBLocation, db})
            ' The first element of the results array holds the operation's return value. With
            ' Option Strict Off, CType turns a Nothing result into a Nothing string rather than
            ' failing.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddProductAsync(ByVal Part As String, ByVal DBLocation As String, ByVal db As String)
            ' Passing Nothing as userState means the completion event cannot tell this call apart
            ' from other calls started the same way.
            Me.AddProductAsync(Part, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddProductAsync(ByVal Part As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' The delegate is created once on first use and then reused for every later AddProduct
            ' call, so repeated calls do not each allocate a new callback.
            If (Me.AddProductOperationCompleted Is Nothing) Then
                Me.AddProductOperationCompleted = AddressOf Me.OnAddProductOperationCompleted
            End If
            ' This returns without waiting. The reply arrives later through
            ' OnAddProductOperationCompleted, which gets the results, any error and the userState
            ' given here.
            Me.InvokeAsync("AddProduct", New Object() {Part, DBLocation, db}, Me.AddProductOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' InvokeAsync calls this back when an AddProduct request finishes, whether it succeeded,
        ''' failed or was cancelled.
        ''' </summary>
        Private Sub OnAddProductOperationCompleted(ByVal arg As Object)
            ' AddProductCompletedEvent is the backing field of the AddProductCompleted event. When
            ' it is Nothing, no handler is attached, so the event arguments are not built at all.
            If (Not (Me.AddProductCompletedEvent) Is Nothing) Then
                ' The object that InvokeAsync passes to its callback is an
                ' InvokeCompletedEventArgs, so this cast holds for any call started by
                ' AddProductAsync.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error and Cancelled are passed on unchanged, so a handler must check
                ' Error and Cancelled before it reads the result.
                RaiseEvent AddProductCompleted(Me, New AddProductCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AddSupplier", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddSupplier(ByVal SuppCode As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Works like AddProduct: the operation name must match this method's name, and the
            ' supplier code goes first in the argument array.
            Dim results() As Object = Me.Invoke("AddSupplier", New Object() {SuppCode, DBLocation, db})
            ' Only the first result is returned, cast to String in the same way as in AddProduct.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AddSupplierAsync(ByVal SuppCode As String, ByVal DBLocation As String, ByVal db As String)
            ' Forwards to the overload that takes a userState, with Nothing as the state.
            Me.AddSupplierAsync(SuppCode, DBLocation, db, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AddSupplierAsync(ByVal SuppCode As String, ByVal DBLocation As String, ByVal db As String, ByVal userState As Object)
            ' The supplier callback is cached on first use in the same way as the AddProduct
            ' delegate.
            If (Me.AddSupplierOperationCompleted Is Nothing) Then
                Me.AddSupplierOperationCompleted = AddressOf Me.OnAddSupplierOperationCompleted
            End If
            ' The arguments must stay in the same order as in the blocking AddSupplier call,
            ' because both send the same SOAP message.
            Me.InvokeAsync("AddSupplier", New Object() {SuppCode, DBLocation, db}, Me.AddSupplierOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddSupplierOperationCompleted(ByVal arg As Object)
            ' Skips building the event arguments when no handler is attached to
            ' AddSupplierCompleted.
            If (Not (Me.AddSupplierCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A failed call raises the event with Error set instead of throwing. The handler
                ' is the only place that failure shows up.
                RaiseEvent AddSupplierCompleted(Me, New AddSupplierCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetIDX", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIDX(ByVal ID As String, ByVal DBLocation As String, ByVal db As String) As String
            ' Sends the ID with the database location and name. The string "GetIDX" must match
            ' this method's name for Invoke to find its SOAP attribute.
            Dim results() As Object = Me.Invoke("GetIDX", New Object() {ID, DBLocation, db})
            ' Returns the first element of the results array cast to String, in the same way as
            ' the other blocking calls.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetIDXAsync(ByVal ID As String, ByVal DBLocation As String, ByVal db As String)
            ' Starts the GetIDX call without waiting and with no userState. The result is
            ' delivered later through the GetIDX completion path, not returned here.
            Me.GetIDXAsync(ID, DBLocation, db, Nothing)
        End Sub
        
    End Class
    
End Namespace
