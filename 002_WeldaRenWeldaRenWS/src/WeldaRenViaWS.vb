' Acts as a SOAP client over HTTP for seven remote operations, each exposed as a blocking call and
' as an event-based async call. A blocking method passes its arguments in declared order to Invoke
' and unpacks the returned object array, putting element 0 in the return value and any later
' element in a ByRef argument. An async method binds its completion callback on first use and
' starts InvokeAsync; when the call ends, the callback raises the matching Completed event with
' results, error, cancellation flag and user state. The endpoint comes from application settings,
' and the shadowed Url and UseDefaultCredentials properties share a flag so that default
' credentials used for a localhost endpoint are dropped when the Url moves to another host, unless
' the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' The binding name and namespace here must match the service contract, because each SOAP action
''' and wrapper element below is built under the same namespace.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="WeldaRenViaWSSoap", [Namespace]:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/")>  _
Public Class WeldaRenViaWS
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Each of these callbacks starts as Nothing and is created on the first async call for its
    ''' operation, then reused by every later call.
    ''' </summary>
    Private PreAuthOperationCompleted As System.Threading.SendOrPostCallback
    
    Private AuthRequestOperationCompleted As System.Threading.SendOrPostCallback
    
    Private PostDocOperationCompleted As System.Threading.SendOrPostCallback
    
    Private ProcessRequestOperationCompleted As System.Threading.SendOrPostCallback
    
    Private WriteAuthReqXMLOperationCompleted As System.Threading.SendOrPostCallback
    
    Private WriteAuthReqXMLwithPointsOperationCompleted As System.Threading.SendOrPostCallback
    
    Private PostCustomDocOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' True once credentials count as chosen by the caller or by the constructor for a non-local
    ''' endpoint; while False, the Url setter may turn default credentials off.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    '''<remarks/>
    Public Sub New()
        ' The Url assignment goes through the shadowed setter, whose check sees a base Url that is
        ' not yet a localhost address, so it never changes credentials at this point.
        MyBase.New
        Me.Url = Global.WeldaRen.WeldaRenWS.My.MySettings.Default.WeldaRen_WeldaRenWS_WeldaRenViaWS
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            ' Assigning through the shadowed property also sets the flag to True, so the next line
            ' must follow it to mark these credentials as automatic rather than caller-chosen.
            Me.UseDefaultCredentials = true
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            ' For a non-local endpoint the current credential setting is treated as deliberate, so
            ' later Url changes never alter it.
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                ' This writes the base property directly so the flag stays False, and a later move
                ' back and away again is still handled.
                MyBase.UseDefaultCredentials = false
            End If
            ' The old base Url is tested before this assignment, so moving the assignment above
            ' the check would make the check compare the new value with itself.
            MyBase.Url = value
        End Set
    End Property
    
    Public Shadows Property UseDefaultCredentials() As Boolean
        Get
            Return MyBase.UseDefaultCredentials
        End Get
        Set
            MyBase.UseDefaultCredentials = value
            ' Any assignment, even of the current value, marks credentials as caller-chosen, and
            ' from then on the Url setter never touches them.
            Me.useDefaultCredentialsSetExplicitly = true
        End Set
    End Property
    
    '''<remarks/>
    Public Event PreAuthCompleted As PreAuthCompletedEventHandler
    
    '''<remarks/>
    Public Event AuthRequestCompleted As AuthRequestCompletedEventHandler
    
    '''<remarks/>
    Public Event PostDocCompleted As PostDocCompletedEventHandler
    
    '''<remarks/>
    Public Event ProcessRequestCompleted As ProcessRequestCompletedEventHandler
    
    '''<remarks/>
    Public Event WriteAuthReqXMLCompleted As WriteAuthReqXMLCompletedEventHandler
    
    '''<remarks/>
    Public Event WriteAuthReqXMLwithPointsCompleted As WriteAuthReqXMLwithPointsCompletedEventHandler
    
    '''<remarks/>
    Public Event PostCustomDocCompleted As PostCustomDocCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/PreAuth", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function PreAuth(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByRef strFailReason As String) As Boolean
        ' The initial strFailReason is sent as an input element. The response array holds the
        ' Boolean result at index 0 and the returned fail reason at index 1, and a mismatched type
        ' there makes CType throw.
        Dim results() As Object = Me.Invoke("PreAuth", New Object() {strReq, blnStandAloneTesting, strFailReason})
        strFailReason = CType(results(1),String)
        Return CType(results(0),Boolean)
    End Function
    
    '''<remarks/>
    Public Overloads Sub PreAuthAsync(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByVal strFailReason As String)
        ' Passes Nothing as user state, so handlers of PreAuthCompleted cannot tell concurrent
        ' calls of this overload apart.
        Me.PreAuthAsync(strReq, blnStandAloneTesting, strFailReason, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub PreAuthAsync(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByVal strFailReason As String, ByVal userState As Object)
        ' The delegate is bound lazily, so calls that are only blocking never allocate it.
        If (Me.PreAuthOperationCompleted Is Nothing) Then
            Me.PreAuthOperationCompleted = AddressOf Me.OnPreAuthOperationCompleted
        End If
        ' Unlike PreAuth, strFailReason is ByVal here, so the returned reason reaches the caller
        ' only through the PreAuthCompleted event arguments.
        Me.InvokeAsync("PreAuth", New Object() {strReq, blnStandAloneTesting, strFailReason}, Me.PreAuthOperationCompleted, userState)
    End Sub
    
    Private Sub OnPreAuthOperationCompleted(ByVal arg As Object)
        ' PreAuthCompletedEvent is the backing delegate VB creates for the event, and with no
        ' subscribers the finished call's results are discarded.
        If (Not (Me.PreAuthCompletedEvent) Is Nothing) Then
            ' The argument passed to a callback started through InvokeAsync is an
            ' InvokeCompletedEventArgs, so this cast holds for every call made by PreAuthAsync.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PreAuthCompleted(Me, New PreAuthCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/AuthRequest", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function AuthRequest(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByRef strRtn As String) As Integer
        ' The response array gives the Integer status at index 0 and the text for strRtn at index
        ' 1, and the incoming strRtn is sent along with the request.
        Dim results() As Object = Me.Invoke("AuthRequest", New Object() {strReq, blnStandAloneTesting, strRtn})
        strRtn = CType(results(1),String)
        Return CType(results(0),Integer)
    End Function
    
    '''<remarks/>
    Public Overloads Sub AuthRequestAsync(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByVal strRtn As String)
        ' Forwards with no user state, so the completion event gets Nothing as UserState.
        Me.AuthRequestAsync(strReq, blnStandAloneTesting, strRtn, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub AuthRequestAsync(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByVal strRtn As String, ByVal userState As Object)
        If (Me.AuthRequestOperationCompleted Is Nothing) Then
            Me.AuthRequestOperationCompleted = AddressOf Me.OnAuthRequestOperationCompleted
        End If
        ' strRtn is ByVal here, so its returned value is read from the AuthRequestCompleted event
        ' arguments rather than from a variable.
        Me.InvokeAsync("AuthRequest", New Object() {strReq, blnStandAloneTesting, strRtn}, Me.AuthRequestOperationCompleted, userState)
    End Sub
    
    Private Sub OnAuthRequestOperationCompleted(ByVal arg As Object)
        ' With no handler attached, the completed AuthRequest result is dropped.
        If (Not (Me.AuthRequestCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent AuthRequestCompleted(Me, New AuthRequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/PostDoc", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function PostDoc(ByVal strNodDoc As String, ByVal blnStandAloneTesting As Boolean) As String
        ' PostDoc has no out parameters, so only index 0 of the response is read and converted to
        ' String.
        Dim results() As Object = Me.Invoke("PostDoc", New Object() {strNodDoc, blnStandAloneTesting})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub PostDocAsync(ByVal strNodDoc As String, ByVal blnStandAloneTesting As Boolean)
        Me.PostDocAsync(strNodDoc, blnStandAloneTesting, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub PostDocAsync(ByVal strNodDoc As String, ByVal blnStandAloneTesting As Boolean, ByVal userState As Object)
        ' Created once and shared by every PostDocAsync call on this instance.
        If (Me.PostDocOperationCompleted Is Nothing) Then
            Me.PostDocOperationCompleted = AddressOf Me.OnPostDocOperationCompleted
        End If
        Me.InvokeAsync("PostDoc", New Object() {strNodDoc, blnStandAloneTesting}, Me.PostDocOperationCompleted, userState)
    End Sub
    
    Private Sub OnPostDocOperationCompleted(ByVal arg As Object)
        ' Raises PostDocCompleted only when at least one handler is attached.
        If (Not (Me.PostDocCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PostDocCompleted(Me, New PostDocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/ProcessRequest", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function ProcessRequest(ByVal strNodReq As String, ByVal blnStandAloneTesting As Boolean) As String
        ' Sends the request text and the testing flag and returns the single string element of the
        ' response.
        Dim results() As Object = Me.Invoke("ProcessRequest", New Object() {strNodReq, blnStandAloneTesting})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub ProcessRequestAsync(ByVal strNodReq As String, ByVal blnStandAloneTesting As Boolean)
        Me.ProcessRequestAsync(strNodReq, blnStandAloneTesting, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub ProcessRequestAsync(ByVal strNodReq As String, ByVal blnStandAloneTesting As Boolean, ByVal userState As Object)
        ' Binds the completion callback on the first async ProcessRequest and keeps it for later
        ' calls.
        If (Me.ProcessRequestOperationCompleted Is Nothing) Then
            Me.ProcessRequestOperationCompleted = AddressOf Me.OnProcessRequestOperationCompleted
        End If
        Me.InvokeAsync("ProcessRequest", New Object() {strNodReq, blnStandAloneTesting}, Me.ProcessRequestOperationCompleted, userState)
    End Sub
    
    Private Sub OnProcessRequestOperationCompleted(ByVal arg As Object)
        ' Results, error and cancellation state are passed on unchanged, so a failed call reaches
        ' the handler through the event's error value rather than as a thrown exception.
        If (Not (Me.ProcessRequestCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent ProcessRequestCompleted(Me, New ProcessRequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/WriteAuthReqXML", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function WriteAuthReqXML(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double) As String
        ' The six values are serialized in this order, with intDocType and dblAuthAmt sent as
        ' numeric elements, and index 0 of the response is returned as String.
        Dim results() As Object = Me.Invoke("WriteAuthReqXML", New Object() {strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub WriteAuthReqXMLAsync(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double)
        Me.WriteAuthReqXMLAsync(strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub WriteAuthReqXMLAsync(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double, ByVal userState As Object)
        ' Lazily binds the WriteAuthReqXML completion callback.
        If (Me.WriteAuthReqXMLOperationCompleted Is Nothing) Then
            Me.WriteAuthReqXMLOperationCompleted = AddressOf Me.OnWriteAuthReqXMLOperationCompleted
        End If
        Me.InvokeAsync("WriteAuthReqXML", New Object() {strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt}, Me.WriteAuthReqXMLOperationCompleted, userState)
    End Sub
    
    Private Sub OnWriteAuthReqXMLOperationCompleted(ByVal arg As Object)
        ' Skips building event arguments when WriteAuthReqXMLCompleted has no subscribers.
        If (Not (Me.WriteAuthReqXMLCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent WriteAuthReqXMLCompleted(Me, New WriteAuthReqXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/WriteAuthReqXMLwithPoints", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function WriteAuthReqXMLwithPoints(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double, ByVal blnPreAuth As Boolean, ByVal strPtsType As String, ByVal strLogin As String, ByVal strPwd As String) As String
        ' Sends ten values in declared order, adding the pre-auth flag, points type, login and
        ' password to the six used by WriteAuthReqXML, and returns index 0 of the response as
        ' String.
        Dim results() As Object = Me.Invoke("WriteAuthReqXMLwithPoints", New Object() {strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt, blnPreAuth, strPtsType, strLogin, strPwd})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub WriteAuthReqXMLwithPointsAsync(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double, ByVal blnPreAuth As Boolean, ByVal strPtsType As String, ByVal strLogin As String, ByVal strPwd As String)
        Me.WriteAuthReqXMLwithPointsAsync(strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt, blnPreAuth, strPtsType, strLogin, strPwd, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub WriteAuthReqXMLwithPointsAsync(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double, ByVal blnPreAuth As Boolean, ByVal strPtsType As String, ByVal strLogin As String, ByVal strPwd As String, ByVal userState As Object)
        ' Binds the completion callback for this operation once per instance.
        If (Me.WriteAuthReqXMLwithPointsOperationCompleted Is Nothing) Then
            Me.WriteAuthReqXMLwithPointsOperationCompleted = AddressOf Me.OnWriteAuthReqXMLwithPointsOperationCompleted
        End If
        Me.InvokeAsync("WriteAuthReqXMLwithPoints", New Object() {strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt, blnPreAuth, strPtsType, strLogin, strPwd}, Me.WriteAuthReqXMLwithPointsOperationCompleted, userState)
    End Sub
    
    Private Sub OnWriteAuthReqXMLwithPointsOperationCompleted(ByVal arg As Object)
        ' Raises WriteAuthReqXMLwithPointsCompleted only when a handler is attached.
        If (Not (Me.WriteAuthReqXMLwithPointsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent WriteAuthReqXMLwithPointsCompleted(Me, New WriteAuthReqXMLwithPointsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/PostCustomDoc", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function PostCustomDoc(ByVal strNodDoc As String, ByVal strSuppID As String, ByVal blnStandAloneTesting As Boolean) As String
        ' Like PostDoc but with strSuppID between the document and the testing flag, so the array
        ' order must stay document, supplier, flag.
        Dim results() As Object = Me.Invoke("PostCustomDoc", New Object() {strNodDoc, strSuppID, blnStandAloneTesting})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub PostCustomDocAsync(ByVal strNodDoc As String, ByVal strSuppID As String, ByVal blnStandAloneTesting As Boolean)
        Me.PostCustomDocAsync(strNodDoc, strSuppID, blnStandAloneTesting, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub PostCustomDocAsync(ByVal strNodDoc As String, ByVal strSuppID As String, ByVal blnStandAloneTesting As Boolean, ByVal userState As Object)
        ' Binds the PostCustomDoc completion callback on first use.
        If (Me.PostCustomDocOperationCompleted Is Nothing) Then
            Me.PostCustomDocOperationCompleted = AddressOf Me.OnPostCustomDocOperationCompleted
        End If
        Me.InvokeAsync("PostCustomDoc", New Object() {strNodDoc, strSuppID, blnStandAloneTesting}, Me.PostCustomDocOperationCompleted, userState)
    End Sub
    
    Private Sub OnPostCustomDocOperationCompleted(ByVal arg As Object)
        ' Forwards the outcome of PostCustomDoc to handlers, if any are attached.
        If (Not (Me.PostCustomDocCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PostCustomDocCompleted(Me, New PostCustomDocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Passes the same userState object given to an async call so the base class can cancel
        ' that pending call, whose Completed event then reports Cancelled.
        MyBase.CancelAsync(userState)
    End Sub
    
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        ' Nothing or String.Empty returns False before parsing, which lets the constructor and
        ' setter call this on an unset base Url.
        If ((url Is Nothing)  _
                    OrElse (url Is String.Empty)) Then
            Return false
        End If
        ' Building a Uri from a relative or malformed string throws UriFormatException, so such a
        ' Url fails both here and in the Url setter.
        Dim wsUri As System.Uri = New System.Uri(url)
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        Return false
    End Function
End Class
