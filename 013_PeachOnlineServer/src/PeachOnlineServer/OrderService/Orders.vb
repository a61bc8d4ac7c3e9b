' Declares a WCF service contract with one SOAP operation whose action is Submit. The operation
' comes in a synchronous form and a task-based form, and both use the same SubmitRequest and
' SubmitResponse message types.
Option Strict On
Option Explicit On


Namespace PeachOnlineServer.OrderService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="http://www.fenrovan.com/integration/gencustord/schema/external", ConfigurationName:="OrderService.Orders")>  _
    Public Interface Orders
        
        ''' <summary>
        ''' XmlSerializer handles the messages and any declared SOAP faults, and ReplyAction *
        ''' accepts a reply with any action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="Submit", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function Submit(ByVal request As SubmitRequest) As SubmitResponse
        
        ''' <summary>
        ''' The Async suffix and the shared action make WCF treat this as the task-based form of the
        ''' Submit operation, not as a second one.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="Submit", ReplyAction:="*")>  _
        Function SubmitAsync(ByVal request As SubmitRequest) As System.Threading.Tasks.Task(Of SubmitResponse)
    End Interface
    
End Namespace
