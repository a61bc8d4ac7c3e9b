' Defines the XML and SOAP message shapes and the client proxy used to submit an order to a remote
' Orders service, and to read back its status. A caller passes an OrderCreateRequest to
' OrdersClient.Submit or SubmitAsync. Either method wraps it in a SubmitRequest message, sends it
' over the ClientBase channel, and receives a SubmitResponse whose OrderResponse carries a status
' code and message. The data classes only hold the values assigned to them and raise
' PropertyChanged from every setter; none of them validates or converts its content. Request types
' and the reply type are bound to separate XML namespaces, so moving a property between them
' changes the wire format.
Option Strict On
Option Explicit On


Namespace PeachOnlineServer.OrderService
    
    ''' <summary>
    ''' One order line of a create request. XmlSerializer writes its twelve elements, unqualified
    ''' and in the request namespace, in the sequence fixed by the Order arguments 0 through 11.
    ''' Renumbering those arguments reorders the output elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.partsgroup.example/integration/GenCustOrd/Schema/External/GenCustOrdReq"& _ 
        "V1")>  _
    Public Class OrderCreateRequestOrderLines
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' A Nothing value makes XmlSerializer leave the OrderLineId element out rather than write
        ''' an empty one; the same holds for every string field below.
        ''' </summary>
        Private orderLineIdField As String
        
        Private productCodeField As String
        
        Private partNumberField As String
        
        Private partDescriptionField As String
        
        ''' <summary>
        ''' Held as text, not as a number: a value such as "2" or "2.5" passes through unparsed, and
        ''' no range or sign check applies before it is sent.
        ''' </summary>
        Private qtyOrderedField As String
        
        Private brandField As String
        
        ''' <summary>
        ''' TaxRateOfItem and ActualTaxRateUsed are independent strings; nothing in this class
        ''' relates them or checks that they agree.
        ''' </summary>
        Private taxRateOfItemField As String
        
        Private actualTaxRateUsedField As String
        
        Private priceInfoField As PriceInfo
        
        ''' <summary>
        ''' The array fields keep whatever array reference the caller assigns, with no copy.
        ''' Changing an element inside that array later alters the next serialization without
        ''' raising PropertyChanged.
        ''' </summary>
        Private discountsField() As Discount
        
        Private promotionsField() As Promotion
        
        Private miscChargesField() As MiscellaneousCharges
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property OrderLineId() As String
            Get
                Return Me.orderLineIdField
            End Get
            Set
                ' The value is stored first and the event raised second, so a handler that reads
                ' the property sees the new value. There is no equality check, so assigning the
                ' current value again still raises PropertyChanged.
                Me.orderLineIdField = value
                Me.RaisePropertyChanged("OrderLineId")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property ProductCode() As String
            Get
                Return Me.productCodeField
            End Get
            Set
                Me.productCodeField = value
                Me.RaisePropertyChanged("ProductCode")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property PartNumber() As String
            Get
                Return Me.partNumberField
            End Get
            Set
                Me.partNumberField = value
                Me.RaisePropertyChanged("PartNumber")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property PartDescription() As String
            Get
                Return Me.partDescriptionField
            End Get
            Set
                Me.partDescriptionField = value
                Me.RaisePropertyChanged("PartDescription")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property QtyOrdered() As String
            Get
                Return Me.qtyOrderedField
            End Get
            Set
                Me.qtyOrderedField = value
                Me.RaisePropertyChanged("QtyOrdered")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property Brand() As String
            Get
                Return Me.brandField
            End Get
            Set
                Me.brandField = value
                Me.RaisePropertyChanged("Brand")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property TaxRateOfItem() As String
            Get
                Return Me.taxRateOfItemField
            End Get
            Set
                Me.taxRateOfItemField = value
                Me.RaisePropertyChanged("TaxRateOfItem")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property ActualTaxRateUsed() As String
            Get
                Return Me.actualTaxRateUsedField
            End Get
            Set
                Me.actualTaxRateUsedField = value
                Me.RaisePropertyChanged("ActualTaxRateUsed")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
        Public Property PriceInfo() As PriceInfo
            Get
                Return Me.priceInfoField
            End Get
            Set
                Me.priceInfoField = value
                Me.RaisePropertyChanged("PriceInfo")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Discounts", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9)>  _
        Public Property Discounts() As Discount()
            Get
                Return Me.discountsField
            End Get
            Set
                ' With XmlElementAttribute on an array, rather than XmlArray, each entry is
                ' written as its own sibling element named Discounts with no wrapping container. A
                ' Nothing array and an empty array both produce no Discounts elements.
                Me.discountsField = value
                Me.RaisePropertyChanged("Discounts")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Promotions", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=10)>  _
        Public Property Promotions() As Promotion()
            Get
                Return Me.promotionsField
            End Get
            Set
                ' Serialized the same way as Discounts: one unwrapped Promotions element per
                ' entry.
                Me.promotionsField = value
                Me.RaisePropertyChanged("Promotions")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("MiscCharges", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=11)>  _
        Public Property MiscCharges() As MiscellaneousCharges()
            Get
                Return Me.miscChargesField
            End Get
            Set
                ' The element name MiscCharges differs from the item type name
                ' MiscellaneousCharges. The XML uses the name given in the attribute.
                Me.miscChargesField = value
                Me.RaisePropertyChanged("MiscCharges")
            End Set
        End Property
        
        ''' <summary>
        ''' With no subscribers, RaiseEvent does nothing, so every setter behaves the same whether
        ''' or not anyone is listening.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every setter calls this. The name passed here is what PropertyChangedEventArgs reports
        ''' to listeners, so a string that does not match the property misreports which property
        ''' changed.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.partsgroup.example/integration/GenCustOrd/Schema/External/GenCustOrdRep"& _ 
        "V1"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class OrderResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Reply payload with two free-text elements, StatusCode (Order 0) then StatusMessage
        ''' (Order 1). OrdersClient hands this object back without inspecting it, so callers must
        ''' judge success from these strings themselves.
        ''' </summary>
        Private statusCodeField As String
        
        Private statusMessageField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property StatusCode() As String
            Get
                Return Me.statusCodeField
            End Get
            Set
                Me.statusCodeField = value
                Me.RaisePropertyChanged("StatusCode")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property StatusMessage() As String
            Get
                Return Me.statusMessageField
            End Get
            Set
                Me.statusMessageField = value
                Me.RaisePropertyChanged("StatusMessage")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class SubmitRequest
        
        '''<remarks/>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.partsgroup.example/integration/GenCustOrd/Schema/External/GenCustOrdReq"& _ 
            "V1", Order:=0)>  _
        Public OrderCreateRequest As OrderCreateRequest
        
        '''<remarks/>
        Public Sub New()
            ' The message contract is unwrapped, so the OrderCreateRequest member sits directly in
            ' the SOAP body, in the request namespace, with no operation-named wrapper element.
            MyBase.New
        End Sub
        
        '''<remarks/>
        Public Sub New(ByVal OrderCreateRequest As OrderCreateRequest)
            ' The parameterless form leaves the field as Nothing. OrdersClient.Submit and
            ' SubmitAsync use that form and assign the field afterwards, with the same result as
            ' this overload.
            MyBase.New
            Me.OrderCreateRequest = OrderCreateRequest
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class SubmitResponse
        
        '''<remarks/>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.partsgroup.example/integration/GenCustOrd/Schema/External/GenCustOrdRep"& _ 
            "V1", Order:=0)>  _
        Public OrderResponse As OrderResponse
        
        '''<remarks/>
        Public Sub New()
            ' Unwrapped like SubmitRequest: the reply body's OrderResponse element maps straight
            ' to the public field, which stays Nothing if the body lacks that element.
            MyBase.New
        End Sub
        
        '''<remarks/>
        Public Sub New(ByVal OrderResponse As OrderResponse)
            MyBase.New
            Me.OrderResponse = OrderResponse
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class OrdersClient
        Inherits System.ServiceModel.ClientBase(Of Global.PeachOnlineServer.OrderService.Orders)
        Implements Global.PeachOnlineServer.OrderService.Orders
        
        '''<remarks/>
        Public Sub New()
            ' Uses the single endpoint configured for the Orders contract in the application
            ' configuration. The other overloads select a named endpoint, override its address, or
            ' supply the binding and address directly without any configuration.
            MyBase.New
        End Sub
        
        '''<remarks/>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        '''<remarks/>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            ' The string address replaces the configured endpoint's address while keeping that
            ' endpoint's binding.
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        '''<remarks/>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        '''<remarks/>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        '''<remarks/>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function OrderService_Orders_Submit(ByVal request As Global.PeachOnlineServer.OrderService.SubmitRequest) As Global.PeachOnlineServer.OrderService.SubmitResponse Implements Global.PeachOnlineServer.OrderService.Orders.Submit
            ' Message-level implementation of Orders.Submit. It forwards the whole SubmitRequest
            ' to the ClientBase channel, and communication errors or service faults propagate to
            ' the caller as exceptions.
            Return MyBase.Channel.Submit(request)
        End Function
        
        '''<remarks/>
        Public Function Submit(ByVal OrderCreateRequest As Global.PeachOnlineServer.OrderService.OrderCreateRequest) As Global.PeachOnlineServer.OrderService.OrderResponse
            ' Wraps the bare request in a message, sends it through the message-level method
            ' above, and unwraps the reply. A reply without an OrderResponse element yields
            ' Nothing rather than an error.
            Dim inValue As Global.PeachOnlineServer.OrderService.SubmitRequest = New Global.PeachOnlineServer.OrderService.SubmitRequest()
            inValue.OrderCreateRequest = OrderCreateRequest
            ' The class exposes the message-level method only under the name
            ' OrderService_Orders_Submit, so casting to Orders is what routes this call to it by
            ' interface member.
            Dim retVal As Global.PeachOnlineServer.OrderService.SubmitResponse = CType(Me, Global.PeachOnlineServer.OrderService.Orders).Submit(inValue)
            Return retVal.OrderResponse
        End Function
        
        '''<remarks/>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function OrderService_Orders_SubmitAsync(ByVal request As Global.PeachOnlineServer.OrderService.SubmitRequest) As System.Threading.Tasks.Task(Of Global.PeachOnlineServer.OrderService.SubmitResponse) Implements Global.PeachOnlineServer.OrderService.Orders.SubmitAsync
            ' Returns the channel's task directly; nothing here awaits it or changes its result.
            Return MyBase.Channel.SubmitAsync(request)
        End Function
        
        '''<remarks/>
        Public Function SubmitAsync(ByVal OrderCreateRequest As Global.PeachOnlineServer.OrderService.OrderCreateRequest) As System.Threading.Tasks.Task(Of Global.PeachOnlineServer.OrderService.SubmitResponse)
            ' Unlike Submit, this returns a task of the whole SubmitResponse rather than the
            ' unwrapped OrderResponse, so an awaiting caller must read its OrderResponse field
            ' itself.
            Dim inValue As Global.PeachOnlineServer.OrderService.SubmitRequest = New Global.PeachOnlineServer.OrderService.SubmitRequest()
            inValue.OrderCreateRequest = OrderCreateRequest
            Return CType(Me, Global.PeachOnlineServer.OrderService.Orders).SubmitAsync(inValue)
        End Function
    End Class
End Namespace
