' Defines a WCF contract for a price and inventory inquiry sent as one SOAP Submit operation, plus
' a client proxy built on ClientBase that implements it. Callers pass a PIInquiryRequest, which
' the proxy wraps in a SubmitRequest and sends through the channel by way of the explicit
' interface implementations. The synchronous wrapper unwraps PIInquiryResponse from the
' SubmitResponse. The async wrapper returns the whole SubmitResponse task, so its callers must
' read PIInquiryResponse themselves. The constructors only choose the endpoint configuration,
' address or binding that ClientBase uses to build the channel.
Option Strict On
Option Explicit On


Namespace PeachOnlineServer.StockService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://www.fenrovan.com/integration/midlayer/schema/ace/priceinventorycwp0105", ConfigurationName:="StockService.PriceInventory")>  _
    Public Interface PriceInventory
        
        <System.ServiceModel.OperationContractAttribute(Action:="Submit", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function Submit(ByVal request As SubmitRequest) As SubmitResponse
        
        <System.ServiceModel.OperationContractAttribute(Action:="Submit", ReplyAction:="*")>  _
        Function SubmitAsync(ByVal request As SubmitRequest) As System.Threading.Tasks.Task(Of SubmitResponse)
    End Interface
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Partial Public Class PriceInventoryClient
        Inherits System.ServiceModel.ClientBase(Of Global.PeachOnlineServer.StockService.PriceInventory)
        Implements Global.PeachOnlineServer.StockService.PriceInventory
        
        ''' <summary>
        ''' With no arguments, ClientBase looks up this contract's endpoint in configuration. The
        ''' other overloads name an endpoint configuration, override its address, or supply binding
        ''' and address directly.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function StockService_PriceInventory_Submit(ByVal request As SubmitRequest) As SubmitResponse Implements PriceInventory.Submit
            Return MyBase.Channel.Submit(request)
        End Function
        
        Public Function Submit(ByVal PIInquiryRequest As PIInquiryRequest) As PIInquiryResponse
            Dim inValue As SubmitRequest = New SubmitRequest()
            inValue.PIInquiryRequest = PIInquiryRequest
            ' Casting Me to the interface routes the call to the explicit implementation above
            ' instead of recursing into this overload.
            Dim retVal As SubmitResponse = CType(Me,Global.PeachOnlineServer.StockService.PriceInventory).Submit(inValue)
            Return retVal.PIInquiryResponse
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function StockService_PriceInventory_SubmitAsync(ByVal request As SubmitRequest) As System.Threading.Tasks.Task(Of SubmitResponse) Implements PriceInventory.SubmitAsync
            Return MyBase.Channel.SubmitAsync(request)
        End Function
        
        ''' <summary>
        ''' Unlike Submit, this does not unwrap the response: the task yields the SubmitResponse
        ''' envelope, and any fault or communication error surfaces when the task is awaited.
        ''' </summary>
        Public Function SubmitAsync(ByVal PIInquiryRequest As PIInquiryRequest) As System.Threading.Tasks.Task(Of SubmitResponse)
            Dim inValue As SubmitRequest = New SubmitRequest()
            inValue.PIInquiryRequest = PIInquiryRequest
            Return CType(Me,Global.PeachOnlineServer.StockService.PriceInventory).SubmitAsync(inValue)
        End Function
    End Class
End Namespace
