' Client proxy for a SOAP web service bound as "OnlineSoap", built on SoapHttpClientProtocol so
' that each service call travels as a SOAP message over HTTP. The constructor reads the endpoint
' address from application settings and chooses the first credential setting. The Url and
' UseDefaultCredentials properties shadow the base properties and share one private flag that
' records whether the credential choice was made by a caller. Through that flag, default
' credentials that were switched on automatically for a local endpoint are switched off again when
' the address moves elsewhere, while a caller's own setting is kept. Each service operation has a
' SendOrPostCallback field and a matching Completed event for reporting asynchronous results.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace peachonlinewebserver360
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="OnlineSoap", [Namespace]:="http://tempuri.org/")>  _
    Partial Public Class Online
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One field per service operation, each typed as SendOrPostCallback, the delegate that a
        ''' SynchronizationContext invokes through Send or Post. This lets an asynchronous call's
        ''' completion run on the caller's context before the matching Completed event is raised.
        ''' The operation-name prefix is what pairs each field with its event.
        ''' </summary>
        Private AddProductOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddSupplierOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdatePBSDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdatePBSSQLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPBSSQLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateLocationStocktakeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLocationStocktakeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdatePDAStocktakeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ImportDTSProductsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ImportProductsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DisplayProgressOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateProdLcnDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetXDSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateDSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSQLDSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSQLDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateSQLDSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private dxUpdateGIOperationCompleted As System.Threading.SendOrPostCallback
        
        Private dxUpdateIEOperationCompleted As System.Threading.SendOrPostCallback
        
        Private dxUpdateSOOperationCompleted As System.Threading.SendOrPostCallback
        
        Private dxUpdateCOOperationCompleted As System.Threading.SendOrPostCallback
        
        Private dxUpdatePOSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private dxUpdateCROperationCompleted As System.Threading.SendOrPostCallback
        
        Private dxUpdateSPOperationCompleted As System.Threading.SendOrPostCallback
        
        Private dxUpdateGIMOperationCompleted As System.Threading.SendOrPostCallback
        
        Private dxUpdateDISOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateCSVOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReceiveProductSalesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReceiveSummarySalesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckPBSDatav30OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCatalogListDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetFieldsDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCDSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateCDSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateCDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCatalogsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetProductStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetProductRefStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetProductStatusDSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetProductPriceDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetProductQtyPriceDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateSupplierOrderDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateCustomerOrderDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateCustomerOrderDSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateCustomerInvoiceDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdatePartListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRefPartsDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSCAPartsDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPartAndRefDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPartQtyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetXMLDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDSXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SeekDSXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPBSDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetProductPriceDSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPDAStocktakeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateF11OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetF11OperationCompleted As System.Threading.SendOrPostCallback
        
        Private receivedxOperationCompleted As System.Threading.SendOrPostCallback
        
        Private receiverefdxOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateDXOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateDXDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateUIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the last per-operation callback, and it follows the same pattern as the fields
        ''' above: its name ties it to the AddCustomer operation.
        ''' </summary>
        Private AddCustomerOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once credential handling counts as fixed, either by a caller through the shadowed
        ''' UseDefaultCredentials setter or by the constructor for a non-local endpoint. While it is
        ''' False, the Url setter may still turn default credentials off by itself. Only the
        ''' constructor sets it to False.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The address comes from the application settings and goes through the shadowed Url
            ' setter below. At this point the flag still holds the Boolean default of False, so
            ' the setter's credential check runs before any credential choice is made here.
            Me.Url = Global.NordaVia.My.MySettings.Default.NordaVia_peachonlinewebserver360_Online
            ' A local file-system endpoint gets default credentials automatically. The order of
            ' the next two lines matters: the shadowed UseDefaultCredentials setter sets the flag
            ' to True, so the flag has to be reset to False afterwards, or a later move to a
            ' remote address would keep the local credentials.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint nothing is switched on, and the flag is set to True.
                ' Because the Url setter only acts while the flag is False, later address changes
                ' on this instance never change the credential setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the address can undo default credentials that were
        ''' enabled only because the previous address was local.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold. For example, an instance built with a local
                ' address has UseDefaultCredentials True and the flag False, and assigning a
                ' remote address then turns credentials off. If a caller set UseDefaultCredentials
                ' in between, the flag is True and that setting is kept. Moving from one local
                ' address to another also leaves it unchanged.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes to MyBase rather than Me, so the flag stays False. Switching
                    ' back to a local address later does not turn credentials on again, because
                    ' only the constructor does that.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base address is replaced only after the check, so the check above compares
                ' the old address (MyBase.Url) with the new value.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any explicit assignment is recorded. Reads pass
        ''' straight through to the base value.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, True or False, marks the choice as explicit. From then on the
                ' Url setter will not override the caller's decision.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event AddProductCompleted As AddProductCompletedEventHandler
        
        '''<remarks/>
        Public Event AddSupplierCompleted As AddSupplierCompletedEventHandler
        
        '''<remarks/>
        Public Event GetIDXCompleted As GetIDXCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdatePBSDataCompleted As UpdatePBSDataCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdatePBSSQLCompleted As UpdatePBSSQLCompletedEventHandler
        
        '''<remarks/>
        Public Event GetPBSSQLCompleted As GetPBSSQLCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateLocationStocktakeCompleted As UpdateLocationStocktakeCompletedEventHandler
        
        '''<remarks/>
        Public Event GetLocationStocktakeCompleted As GetLocationStocktakeCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdatePDAStocktakeCompleted As UpdatePDAStocktakeCompletedEventHandler
        
        '''<remarks/>
        Public Event GetLDXCompleted As GetLDXCompletedEventHandler
        
        '''<remarks/>
        Public Event ImportDTSProductsCompleted As ImportDTSProductsCompletedEventHandler
        
        '''<remarks/>
        Public Event ImportProductsCompleted As ImportProductsCompletedEventHandler
        
        '''<remarks/>
        Public Event DisplayProgressCompleted As DisplayProgressCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateProdLcnDXCompleted As UpdateProdLcnDXCompletedEventHandler
        
        '''<remarks/>
        Public Event GetXDSCompleted As GetXDSCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateDSCompleted As UpdateDSCompletedEventHandler
        
        '''<remarks/>
        Public Event GetSQLDSCompleted As GetSQLDSCompletedEventHandler
        
        '''<remarks/>
        Public Event GetSQLDXCompleted As GetSQLDXCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateSQLDSCompleted As UpdateSQLDSCompletedEventHandler
        
        '''<remarks/>
        Public Event AVersionCompleted As AVersionCompletedEventHandler
        
        '''<remarks/>
        Public Event dxUpdateGICompleted As dxUpdateGICompletedEventHandler
        
        '''<remarks/>
        Public Event dxUpdateIECompleted As dxUpdateIECompletedEventHandler
        
        '''<remarks/>
        Public Event dxUpdateSOCompleted As dxUpdateSOCompletedEventHandler
        
        '''<remarks/>
        Public Event dxUpdateCOCompleted As dxUpdateCOCompletedEventHandler
        
        '''<remarks/>
        Public Event dxUpdatePOSCompleted As dxUpdatePOSCompletedEventHandler
        
        '''<remarks/>
        Public Event dxUpdateCRCompleted As dxUpdateCRCompletedEventHandler
        
        '''<remarks/>
        Public Event dxUpdateSPCompleted As dxUpdateSPCompletedEventHandler
        
        '''<remarks/>
        Public Event dxUpdateGIMCompleted As dxUpdateGIMCompletedEventHandler
        
    End Class
    
End Namespace
