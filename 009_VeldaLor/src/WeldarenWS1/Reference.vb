' Client proxy for a SOAP web service, built on SoapHttpClientProtocol, with seven remote
' operations. Each operation has a blocking method that calls Invoke and unpacks the returned
' object array. Each operation also has two Async overloads that call InvokeAsync with a
' completion callback. That callback is created on first use and raises a matching Completed
' event. The shadowed Url and UseDefaultCredentials properties share one flag, so that default
' credentials switched on automatically for a local service are switched off again when the Url
' moves to a remote host. The CompletedEventArgs classes keep the raw results array and rethrow
' any call error when a result property is read.
Option Compare Text
Option Strict On
Option Explicit On


Namespace WeldarenWS1
    
    ''' <summary>
    ''' The binding name ties this class to the service's SOAP binding. DebuggerStepThrough makes
    ''' the debugger step over its members, and the designer category keeps the class opening as
    ''' code rather than in a designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WeldaRenViaWSSoap", [Namespace]:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/")>  _
    Public Class WeldaRenViaWS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these callback fields stays Nothing until its operation's first Async call. The
        ''' delegate is then created once and reused by every later Async call of that operation.
        ''' </summary>
        Private PreAuthOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AuthRequestOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PostDocOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ProcessRequestOperationCompleted As System.Threading.SendOrPostCallback
        
        Private WriteAuthReqXMLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private WriteAuthReqXMLwithPointsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PostCustomDocOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This flag is True once the caller sets UseDefaultCredentials, or when the constructor
        ''' sees a non-local Url. While it is False, the Url setter may turn default credentials
        ''' off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The Url comes from application settings. The assignment goes through the shadowed
            ' Url setter below, not straight to the base property.
            Me.Url = My.MySettings.Default.PeachApp_WeldaRenWS1_WeldaRenViaWS
            ' For example, a settings Url with host localhost and port 8080 counts as local, so
            ' default credentials are switched on. The flag is left False so that a later switch
            ' to a remote Url can undo this.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote Url at construction marks the credentials as explicit, so later Url
                ' changes never alter UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' The reset happens only when all three hold: the current Url is local,
                ' credentials were not set by the caller, and the new Url is not local. In that
                ' case the automatically enabled default credentials are not carried to the new
                ' host. Any other combination leaves credentials as they are.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes MyBase directly, not the shadowed property, so the explicit-set
                    ' flag stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new Url is stored after the credential check, because that check must
                ' compare against the old Url in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, marks the setting as explicit, and
                ' from then on the Url setter no longer resets it.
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
            ' The method name must match the operation named in the attribute above. Arguments are
            ' sent in this order, and strFailReason is sent as well, because it is a ByRef in/out
            ' parameter.
            Dim results() As Object = Me.Invoke("PreAuth", New Object() {strReq, blnStandAloneTesting, strFailReason})
            ' The response array holds the return value at index 0 and the ByRef value at index 1.
            ' The ByRef value is copied back into the caller's variable.
            strFailReason = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub PreAuthAsync(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByVal strFailReason As String)
            ' This overload passes Nothing as userState, so the Completed event cannot tell this
            ' call apart from others by its state object.
            Me.PreAuthAsync(strReq, blnStandAloneTesting, strFailReason, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub PreAuthAsync(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByVal strFailReason As String, ByVal userState As Object)
            ' The callback delegate is built only once and then reused for every later PreAuth
            ' Async call.
            If (Me.PreAuthOperationCompleted Is Nothing) Then
                Me.PreAuthOperationCompleted = AddressOf Me.OnPreAuthOperationCompleted
            End If
            ' The call returns at once. The result later reaches OnPreAuthOperationCompleted
            ' through the callback, and strFailReason here is only sent, never written back,
            ' because it is ByVal.
            Me.InvokeAsync("PreAuth", New Object() {strReq, blnStandAloneTesting, strFailReason}, Me.PreAuthOperationCompleted, userState)
        End Sub
        
        Private Sub OnPreAuthOperationCompleted(ByVal arg As Object)
            ' If no handler is attached to PreAuthCompleted, the result is dropped, including any
            ' error or cancellation.
            If (Not (Me.PreAuthCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors are not thrown here. They are wrapped in the event args and raised only
                ' when a handler reads Result or strFailReason.
                RaiseEvent PreAuthCompleted(Me, New PreAuthCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/AuthRequest", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AuthRequest(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByRef strRtn As String) As Integer
            ' AuthRequest sends strRtn both ways, like strFailReason in PreAuth.
            Dim results() As Object = Me.Invoke("AuthRequest", New Object() {strReq, blnStandAloneTesting, strRtn})
            strRtn = CType(results(1),String)
            ' The element at index 0 is converted to Integer. Under Option Strict this CType is an
            ' explicit conversion of the deserialized value.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AuthRequestAsync(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByVal strRtn As String)
            ' This overload supplies Nothing as userState and delegates to the four-argument
            ' overload.
            Me.AuthRequestAsync(strReq, blnStandAloneTesting, strRtn, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AuthRequestAsync(ByVal strReq As String, ByVal blnStandAloneTesting As Boolean, ByVal strRtn As String, ByVal userState As Object)
            If (Me.AuthRequestOperationCompleted Is Nothing) Then
                Me.AuthRequestOperationCompleted = AddressOf Me.OnAuthRequestOperationCompleted
            End If
            ' In this form strRtn is ByVal, so its reply is available only through
            ' AuthRequestCompletedEventArgs.strRtn, not through the argument.
            Me.InvokeAsync("AuthRequest", New Object() {strReq, blnStandAloneTesting, strRtn}, Me.AuthRequestOperationCompleted, userState)
        End Sub
        
        Private Sub OnAuthRequestOperationCompleted(ByVal arg As Object)
            ' With no AuthRequestCompleted handler, the finished call is ignored.
            If (Not (Me.AuthRequestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AuthRequestCompleted(Me, New AuthRequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/PostDoc", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PostDoc(ByVal strNodDoc As String, ByVal blnStandAloneTesting As Boolean) As String
            ' PostDoc has no ByRef parameters, so the response array holds only the string return
            ' value at index 0.
            Dim results() As Object = Me.Invoke("PostDoc", New Object() {strNodDoc, blnStandAloneTesting})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub PostDocAsync(ByVal strNodDoc As String, ByVal blnStandAloneTesting As Boolean)
            ' Same pattern as the other Async overloads: Nothing is passed as userState.
            Me.PostDocAsync(strNodDoc, blnStandAloneTesting, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub PostDocAsync(ByVal strNodDoc As String, ByVal blnStandAloneTesting As Boolean, ByVal userState As Object)
            If (Me.PostDocOperationCompleted Is Nothing) Then
                Me.PostDocOperationCompleted = AddressOf Me.OnPostDocOperationCompleted
            End If
            ' Completion is routed to OnPostDocOperationCompleted, which raises PostDocCompleted
            ' only when a handler is attached.
            Me.InvokeAsync("PostDoc", New Object() {strNodDoc, blnStandAloneTesting}, Me.PostDocOperationCompleted, userState)
        End Sub
        
        Private Sub OnPostDocOperationCompleted(ByVal arg As Object)
            If (Not (Me.PostDocCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results array, error, cancel flag and userState are passed unchanged to
                ' PostDocCompletedEventArgs.
                RaiseEvent PostDocCompleted(Me, New PostDocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/ProcessRequest", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ProcessRequest(ByVal strNodReq As String, ByVal blnStandAloneTesting As Boolean) As String
            ' ProcessRequest sends two values in declaration order and returns the single string
            ' result.
            Dim results() As Object = Me.Invoke("ProcessRequest", New Object() {strNodReq, blnStandAloneTesting})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ProcessRequestAsync(ByVal strNodReq As String, ByVal blnStandAloneTesting As Boolean)
            Me.ProcessRequestAsync(strNodReq, blnStandAloneTesting, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ProcessRequestAsync(ByVal strNodReq As String, ByVal blnStandAloneTesting As Boolean, ByVal userState As Object)
            ' The callback is created once and kept for all later ProcessRequest Async calls on
            ' this instance.
            If (Me.ProcessRequestOperationCompleted Is Nothing) Then
                Me.ProcessRequestOperationCompleted = AddressOf Me.OnProcessRequestOperationCompleted
            End If
            Me.InvokeAsync("ProcessRequest", New Object() {strNodReq, blnStandAloneTesting}, Me.ProcessRequestOperationCompleted, userState)
        End Sub
        
        Private Sub OnProcessRequestOperationCompleted(ByVal arg As Object)
            If (Not (Me.ProcessRequestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Any failure of the call travels inside the event args rather than being thrown
                ' on this callback.
                RaiseEvent ProcessRequestCompleted(Me, New ProcessRequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/WriteAuthReqXML", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function WriteAuthReqXML(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double) As String
            ' Six values are sent by position, and their order must match the service's parameter
            ' order. The Integer and Double values are serialized as their SOAP types.
            Dim results() As Object = Me.Invoke("WriteAuthReqXML", New Object() {strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub WriteAuthReqXMLAsync(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double)
            Me.WriteAuthReqXMLAsync(strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub WriteAuthReqXMLAsync(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double, ByVal userState As Object)
            ' The callback is created lazily, as for the other operations.
            If (Me.WriteAuthReqXMLOperationCompleted Is Nothing) Then
                Me.WriteAuthReqXMLOperationCompleted = AddressOf Me.OnWriteAuthReqXMLOperationCompleted
            End If
            Me.InvokeAsync("WriteAuthReqXML", New Object() {strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt}, Me.WriteAuthReqXMLOperationCompleted, userState)
        End Sub
        
        Private Sub OnWriteAuthReqXMLOperationCompleted(ByVal arg As Object)
            If (Not (Me.WriteAuthReqXMLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The completion for WriteAuthReqXML is wrapped into
                ' WriteAuthReqXMLCompletedEventArgs, along with any error.
                RaiseEvent WriteAuthReqXMLCompleted(Me, New WriteAuthReqXMLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/WriteAuthReqXMLwithPoints", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function WriteAuthReqXMLwithPoints(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double, ByVal blnPreAuth As Boolean, ByVal strPtsType As String, ByVal strLogin As String, ByVal strPwd As String) As String
            ' This sends ten values in declaration order: the six of WriteAuthReqXML followed by
            ' blnPreAuth, strPtsType, strLogin and strPwd.
            Dim results() As Object = Me.Invoke("WriteAuthReqXMLwithPoints", New Object() {strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt, blnPreAuth, strPtsType, strLogin, strPwd})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub WriteAuthReqXMLwithPointsAsync(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double, ByVal blnPreAuth As Boolean, ByVal strPtsType As String, ByVal strLogin As String, ByVal strPwd As String)
            ' This overload forwards all ten values and passes Nothing as userState.
            Me.WriteAuthReqXMLwithPointsAsync(strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt, blnPreAuth, strPtsType, strLogin, strPwd, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub WriteAuthReqXMLwithPointsAsync(ByVal strRefID As String, ByVal strSupplierID As String, ByVal strMemberID As String, ByVal intDocType As Integer, ByVal strBSDocNum As String, ByVal dblAuthAmt As Double, ByVal blnPreAuth As Boolean, ByVal strPtsType As String, ByVal strLogin As String, ByVal strPwd As String, ByVal userState As Object)
            If (Me.WriteAuthReqXMLwithPointsOperationCompleted Is Nothing) Then
                Me.WriteAuthReqXMLwithPointsOperationCompleted = AddressOf Me.OnWriteAuthReqXMLwithPointsOperationCompleted
            End If
            ' The argument array must keep the same order as in the blocking call, or the service
            ' receives mismatched values.
            Me.InvokeAsync("WriteAuthReqXMLwithPoints", New Object() {strRefID, strSupplierID, strMemberID, intDocType, strBSDocNum, dblAuthAmt, blnPreAuth, strPtsType, strLogin, strPwd}, Me.WriteAuthReqXMLwithPointsOperationCompleted, userState)
        End Sub
        
        Private Sub OnWriteAuthReqXMLwithPointsOperationCompleted(ByVal arg As Object)
            ' Without a WriteAuthReqXMLwithPointsCompleted handler, the reply is discarded.
            If (Not (Me.WriteAuthReqXMLwithPointsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent WriteAuthReqXMLwithPointsCompleted(Me, New WriteAuthReqXMLwithPointsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/PostCustomDoc", RequestNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", ResponseNamespace:="http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PostCustomDoc(ByVal strNodDoc As String, ByVal strSuppID As String, ByVal blnStandAloneTesting As Boolean) As String
            ' PostCustomDoc adds strSuppID between the document and the testing flag, and returns
            ' one string.
            Dim results() As Object = Me.Invoke("PostCustomDoc", New Object() {strNodDoc, strSuppID, blnStandAloneTesting})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub PostCustomDocAsync(ByVal strNodDoc As String, ByVal strSuppID As String, ByVal blnStandAloneTesting As Boolean)
            Me.PostCustomDocAsync(strNodDoc, strSuppID, blnStandAloneTesting, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub PostCustomDocAsync(ByVal strNodDoc As String, ByVal strSuppID As String, ByVal blnStandAloneTesting As Boolean, ByVal userState As Object)
            ' The callback is created on first use and reused afterwards.
            If (Me.PostCustomDocOperationCompleted Is Nothing) Then
                Me.PostCustomDocOperationCompleted = AddressOf Me.OnPostCustomDocOperationCompleted
            End If
            Me.InvokeAsync("PostCustomDoc", New Object() {strNodDoc, strSuppID, blnStandAloneTesting}, Me.PostCustomDocOperationCompleted, userState)
        End Sub
        
        Private Sub OnPostCustomDocOperationCompleted(ByVal arg As Object)
            If (Not (Me.PostCustomDocCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The completion is forwarded to PostCustomDocCompleted handlers with any error or
                ' cancellation left inside the event args.
                RaiseEvent PostCustomDocCompleted(Me, New PostCustomDocCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' userState picks out which pending call to cancel, so it must be the same object that
            ' was passed to that operation's Async overload.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' The result decides whether default credentials are switched on in the constructor and
        ''' whether they are reset in the Url setter.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing or empty Url counts as not local, and the check stops before the Uri
            ' constructor would fail on it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A malformed or relative Url makes the Uri constructor throw. That exception escapes
            ' to the constructor or to the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PreAuthCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This is the raw response array from the async call, with the return value at index 0 and
        ''' strFailReason at index 1.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the error, the cancel flag and userState, which
            ' RaiseExceptionIfNecessary checks later.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' If the call failed or was cancelled, this throws before the results array is
                ' touched. That matters because the array may not hold valid values in that case.
                Me.RaiseExceptionIfNecessary
                ' The value at index 0 is the Boolean return value of PreAuth.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property strFailReason() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' The value at index 1 is the strFailReason reply from the service.
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AuthRequestCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the AuthRequest response array, with the Integer result at index 0 and strRtn
        ''' at index 1.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Only the proxy's completion callback builds these args, because the constructor is
        ''' Friend.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Integer
            Get
                ' Reading Result on a failed or cancelled call throws here instead of returning a
                ' default value.
                Me.RaiseExceptionIfNecessary
                ' The value at index 0 is converted to the Integer return value of AuthRequest.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property strRtn() As String
            Get
                ' The same error check as Result guards the ByRef reply.
                Me.RaiseExceptionIfNecessary
                ' The value at index 1 is the strRtn value returned by the service.
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
End Namespace
