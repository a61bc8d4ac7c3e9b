' Exposes the operations of a remote SOAP service as members of one client class, each in a
' blocking form and in two Async forms. A blocking function packs its arguments, in declared
' order, into an object array, hands it to the base Invoke under the operation's name, and
' converts the first returned object to the declared type, mostly DataSet. Each Async form without
' userState forwards Nothing to the form with userState, which caches one completion delegate per
' operation and calls InvokeAsync with the same array; when the call ends, the base class invokes
' that delegate, which raises the operation's Completed event with the results, error,
' cancellation flag and userState. The constructor reads the endpoint from configuration, and the
' shadowed Url and UseDefaultCredentials properties share one flag that decides whether default
' credentials are dropped when the endpoint leaves localhost. CancelAsync passes a userState on to
' the base class to stop a pending Async call.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace DrariLor
    
    ''' <summary>
    ''' This is the client for the parts catalogue service. Each operation has three public entry
    ''' points: a blocking function that returns the decoded reply, an Async overload without state,
    ''' and an Async overload with a userState. The Async calls report back through the operation's
    ''' Completed event. Because of the DebuggerStepThrough attribute, stepping into a call skips
    ''' these members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="TeltenixASPwebserviceSoap", [Namespace]:="http://teltenix.com.au/")>  _
    Public Class TeltenixASPwebservice
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' There is one cached callback per operation. Each stays Nothing until the first Async
        ''' call for that operation creates it, and later calls reuse it, so repeated calls allocate
        ''' no new delegate.
        ''' </summary>
        Private GetStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' VehicleInfoAsync with a userState writes this on its first run and hands it to every
        ''' later InvokeAsync for VehicleInfo; the overload without userState reaches it only by
        ''' forwarding.
        ''' </summary>
        Private VehicleInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Kept apart from the VehicleInfo callback because the delegate, not the request, decides
        ''' which event fires: a VehicleInfoC reply must reach OnVehicleInfoCOperationCompleted and
        ''' so VehicleInfoCCompleted.
        ''' </summary>
        Private VehicleInfoCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Points at OnGetPartIdOperationCompleted once the six-parameter GetPartIdAsync has run;
        ''' until then it is Nothing.
        ''' </summary>
        Private GetPartIdOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Written only by the GetPartDetailsAsync overload that takes userState, the one Async
        ''' path where a Long PartId enters InvokeAsync.
        ''' </summary>
        Private GetPartDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' PartGroupsSubset and PartGroups send the same two arguments, so their separate callbacks
        ''' are what keep a PartGroupsSubset reply off PartGroupsCompleted.
        ''' </summary>
        Private PartGroupsSubsetOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Filled by the six-parameter PartGroupsSubsetCAsync, whose array holds five request
        ''' values before userState.
        ''' </summary>
        Private PartGroupsSubsetCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Created the first time PartGroupsVehicleCAsync runs with userState and bound to this
        ''' instance, so a reply raises only this client's PartGroupsVehicleCCompleted.
        ''' </summary>
        Private PartGroupsVehicleCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' PartGroupsSubGroupsVehicleC has the same arguments as PartGroupsVehicleC; sharing one
        ''' callback between them would send both operations' replies to a single event.
        ''' </summary>
        Private PartGroupsSubGroupsVehicleCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Stays Nothing on a client that only calls the blocking PartGroups, since only
        ''' PartGroupsAsync with userState assigns it.
        ''' </summary>
        Private PartGroupsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Assigned lazily by the six-parameter PartGroupsCAsync and then reused for each
        ''' PartGroupsC call on the instance.
        ''' </summary>
        Private PartGroupsCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Its operation shares PartGroupsC's five arguments, so this field and the operation name
        ''' string are the only things separating the two Async paths.
        ''' </summary>
        Private PartGroupsSubGroupsCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Same pattern for PartGroupsSubGroupsSubcatC: one delegate, created once, aimed at
        ''' OnPartGroupsSubGroupsSubcatCOperationCompleted.
        ''' </summary>
        Private PartGroupsSubGroupsSubcatCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Filled by the four-parameter SubGroupsAsync, whose only operation-specific argument is
        ''' the Integer PG.
        ''' </summary>
        Private SubGroupsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Written by the eight-parameter SubGroupsCAsync, where CallingMethod is the last request
        ''' value before userState.
        ''' </summary>
        Private SubGroupsCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Bound by the seven-parameter PartsListAsync; the blocking PartsList never touches it.
        ''' </summary>
        Private PartsListOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' PartsListA takes PartsList's six arguments, and this separate callback is what routes
        ''' its replies to PartsListACompleted instead of PartsListCompleted.
        ''' </summary>
        Private PartsListAOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Filled in PartsListBAsync, whose array has seven request values with CallingIP last.
        ''' </summary>
        Private PartsListBOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the seven-parameter PartBomCAsync, the callback for a request whose PartId is an
        ''' Integer.
        ''' </summary>
        Private PartBomCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in PartsListQAAsync with userState, for the request that carries ClubMembership
        ''' where others carry UserAccount.
        ''' </summary>
        Private PartsListQAOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the ten-parameter PartsListCAsync, which passes nine request values and
        ''' userState.
        ''' </summary>
        Private PartsListCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in PartListingInfoAsync with nine parameters, eight of them request values.
        ''' </summary>
        Private PartListingInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the seventeen-parameter VehicleQueryAsync: sixteen request values and userState.
        ''' </summary>
        Private VehicleQueryOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in VehicleQueryAAsync, whose eighteenth parameter is userState, after UseFiller.
        ''' </summary>
        Private VehicleQueryAOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in VehicleQueryBAsync, where CallingIp is the eighteenth request value.
        ''' </summary>
        Private VehicleQueryBOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in VehicleQueryCAsync, the overload with the most parameters here: twenty-two
        ''' request values plus userState.
        ''' </summary>
        Private VehicleQueryCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in AdminAAsync; the delegate persists across calls, while SC and CL belong only to
        ''' the argument array of the call that passed them.
        ''' </summary>
        Private AdminAOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the nine-parameter AdvancedCAsync and reused for every later AdvancedC call.
        ''' </summary>
        Private AdvancedCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the five-parameter AdminVAsync.
        ''' </summary>
        Private AdminVOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in GetPicDimAsync with userState; it is the first of three GetPicDim callbacks, each
        ''' of which raises a different event.
        ''' </summary>
        Private GetPicDimOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the seven-parameter GetPicDimCAsync.
        ''' </summary>
        Private GetPicDimCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in GetPicDimAAPIAsync, whose third request value is AAPI where GetPicDimC has
        ''' PartId.
        ''' </summary>
        Private GetPicDimAAPIOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the fifteen-parameter AdvancedVinCAsync.
        ''' </summary>
        Private AdvancedVinCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in F7searchCAsync, which passes SearchText on as given.
        ''' </summary>
        Private F7searchCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in F7searchVehiclesCAsync, whose Integer argument is named PartID.
        ''' </summary>
        Private F7searchVehiclesCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in SkuThumbnailsAsync, whose argument array holds a single request object.
        ''' </summary>
        Private SkuThumbnailsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in SkuAttributesIndividualAsync, the other Async path with a single request object.
        ''' </summary>
        Private SkuAttributesIndividualOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the ten-parameter VehicleByLicencePlateMIDAsync.
        ''' </summary>
        Private VehicleByLicencePlateMIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the eight-parameter VehicleByLicencePlateAsync.
        ''' </summary>
        Private VehicleByLicencePlateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the four-parameter VehicleByLicencePlateApermissionAsync; its operation's reply
        ''' is a Boolean, as GetStatus's is.
        ''' </summary>
        Private VehicleByLicencePlateApermissionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the ten-parameter VehicleByLicencePlateAAsync.
        ''' </summary>
        Private VehicleByLicencePlateAOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in SaveRegistrationAsync, the only Async path whose first request value is a Long.
        ''' </summary>
        Private SaveRegistrationOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in the nineteen-parameter VehicleQueryDAsync.
        ''' </summary>
        Private VehicleQueryDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Set in VIDtoMIDAsync, whose array lists the caller strings in reverse order.
        ''' </summary>
        Private VIDtoMIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This records whether the caller has chosen UseDefaultCredentials. While it is False, the
        ''' Url setter may clear the default credentials the constructor switched on for a localhost
        ''' endpoint. Once it is True, credentials are left alone whatever Url becomes.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' This builds a client aimed at the endpoint of the web.config setting CatalogueServer, else the one
        ''' held in the application settings. The setting
        ''' is read once here, so a later change to it does not move an existing instance; only
        ''' assigning Url does.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs first, since the Url assignment after it reads MyBase.Url.
            ' That assignment takes the CatalogueServer entry whenever the key exists, because the
            ' two-operand If returns its first operand unless it is Nothing; only a missing key
            ' falls back to the application setting.
            MyBase.New
            ' The assignment goes through the shadowed Url setter, not MyBase, so construction
            ' follows the same credential rule as any later change of endpoint.
            Me.Url = If(System.Configuration.ConfigurationManager.AppSettings("CatalogueServer"), Global.QuasaNo.My.MySettings.Default.QuasaNo_DrariLor_TeltenixASPwebservice)
            ' The URL is parsed here, so a setting that is not an absolute URL makes construction
            ' throw rather than the first call.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' The shadowed setter marks the choice as explicit, so the next line has to put
                ' the flag back to False afterwards. With the two lines swapped the flag would
                ' stay True, and the Url setter would never clear these credentials when the
                ' client moves off localhost.
                Me.UseDefaultCredentials = true
                ' Worked trace for an endpoint on localhost port 8080: the pair ends as
                ' credentials True and flag False. A later assignment of a remote endpoint, or of
                ' localhost on port 80, then clears the credentials, while localhost on another
                ' port from 1024 up leaves them on.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A client that starts on a non-local endpoint is treated as if the caller had
                ' already decided. Moving it to localhost later never turns default credentials
                ' on, and moving it away never turns them off.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' This uses Shadows, not Overrides. Code that holds this object through a
        ''' SoapHttpClientProtocol or WebClientProtocol reference sets the base Url directly and
        ''' skips the credential rule below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' The getter reads the base directly, so this property and a base-typed reference
                ' always report the same endpoint, even though only this setter applies the
                ' credential rule.
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are cleared only on a move from a localhost endpoint to a
                ' non-local one, and only if the caller never set UseDefaultCredentials. AndAlso
                ' short-circuits, so the new value is parsed only when the first two tests pass.
                ' Moving back to localhost does not switch them on again.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly so the explicit flag stays False.
                    ' Going through Me.UseDefaultCredentials would mark the choice as explicit and
                    ' stop every later automatic change.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base assignment must come after the check, because the check reads the old
                ' Url from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, True or False, counts as the caller's decision. It turns off the
        ''' automatic clearing in the Url setter for the rest of this instance's life.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' This reads the base too, so the value reported here may have been set by the
                ' constructor, by the Url setter's automatic clearing, or by a caller.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Assigning the value the property already holds still sets this flag. A client
                ' built on localhost port 8080 that runs UseDefaultCredentials = True keeps
                ' credentials True, but afterwards a move to a remote endpoint no longer clears
                ' them.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each Completed event fires once per Async call, after the reply arrives, the call fails
        ''' or it is cancelled. If no handler is attached, the outcome of an Async call, including
        ''' any error, is dropped silently.
        ''' </summary>
        Public Event GetStatusCompleted As GetStatusCompletedEventHandler
        
        ''' <summary>
        ''' Raised only by OnVehicleInfoOperationCompleted; the blocking VehicleInfo returns its
        ''' DataSet directly and never raises this.
        ''' </summary>
        Public Event VehicleInfoCompleted As VehicleInfoCompletedEventHandler
        
        ''' <summary>
        ''' Handlers are checked when the reply is processed, not when VehicleInfoCAsync starts, so
        ''' a handler attached in between still receives that reply.
        ''' </summary>
        Public Event VehicleInfoCCompleted As VehicleInfoCCompletedEventHandler
        
        ''' <summary>
        ''' One event serves every pending GetPartId call on the instance, so a handler must compare
        ''' UserState to tell overlapping calls apart.
        ''' </summary>
        Public Event GetPartIdCompleted As GetPartIdCompletedEventHandler
        
        ''' <summary>
        ''' Raised with GetPartDetailsCompletedEventArgs built from the base class's completion
        ''' data, never from the blocking GetPartDetails.
        ''' </summary>
        Public Event GetPartDetailsCompleted As GetPartDetailsCompletedEventHandler
        
        ''' <summary>
        ''' Fires for PartGroupsSubset calls only; PartGroupsCompleted does not fire for them,
        ''' although the two requests carry the same arguments.
        ''' </summary>
        Public Event PartGroupsSubsetCompleted As PartGroupsSubsetCompletedEventHandler
        
        ''' <summary>
        ''' Raised from OnPartGroupsSubsetCOperationCompleted, once for each PartGroupsSubsetCAsync
        ''' call that finds a handler attached when it completes.
        ''' </summary>
        Public Event PartGroupsSubsetCCompleted As PartGroupsSubsetCCompletedEventHandler
        
        ''' <summary>
        ''' If every handler is detached before a reply arrives, that reply is dropped, because the
        ''' handler test then finds the event empty.
        ''' </summary>
        Public Event PartGroupsVehicleCCompleted As PartGroupsVehicleCCompletedEventHandler
        
        ''' <summary>
        ''' Distinct from PartGroupsVehicleCCompleted; a handler on one never sees the other's
        ''' replies, though both requests are built from the same six values.
        ''' </summary>
        Public Event PartGroupsSubGroupsVehicleCCompleted As PartGroupsSubGroupsVehicleCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for PartGroupsAsync calls; the blocking PartGroups raises nothing.
        ''' </summary>
        Public Event PartGroupsCompleted As PartGroupsCompletedEventHandler
        
        ''' <summary>
        ''' Raised from OnPartGroupsCOperationCompleted with the userState that was given to the
        ''' PartGroupsCAsync call.
        ''' </summary>
        Public Event PartGroupsCCompleted As PartGroupsCCompletedEventHandler
        
        ''' <summary>
        ''' This is one of three events whose operations take the same five arguments; which one
        ''' fires follows from which Async method was called.
        ''' </summary>
        Public Event PartGroupsSubGroupsCCompleted As PartGroupsSubGroupsCCompletedEventHandler
        
        ''' <summary>
        ''' Raised once for each PartGroupsSubGroupsSubcatCAsync call whose completion finds a
        ''' handler attached.
        ''' </summary>
        Public Event PartGroupsSubGroupsSubcatCCompleted As PartGroupsSubGroupsSubcatCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for SubGroupsAsync calls, each carrying back the userState it was started with.
        ''' </summary>
        Public Event SubGroupsCompleted As SubGroupsCompletedEventHandler
        
        ''' <summary>
        ''' Raised for SubGroupsCAsync calls; the blocking SubGroupsC reports failure by exception
        ''' instead.
        ''' </summary>
        Public Event SubGroupsCCompleted As SubGroupsCCompletedEventHandler
        
        ''' <summary>
        ''' Fires for PartsListAsync calls only, never for PartsListA, PartsListB or PartsListC,
        ''' which each have their own event.
        ''' </summary>
        Public Event PartsListCompleted As PartsListCompletedEventHandler
        
        ''' <summary>
        ''' Raised for PartsListAAsync, whose request matches PartsList's apart from the operation
        ''' name.
        ''' </summary>
        Public Event PartsListACompleted As PartsListACompletedEventHandler
        
        ''' <summary>
        ''' Raised for PartsListBAsync calls; the CallingIP that was sent is not echoed back.
        ''' </summary>
        Public Event PartsListBCompleted As PartsListBCompletedEventHandler
        
        ''' <summary>
        ''' Raised for PartBomCAsync calls. The request's PartId is not in the event, so a handler
        ''' that needs it must receive it through userState.
        ''' </summary>
        Public Event PartBomCCompleted As PartBomCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for PartsListQAAsync calls; VehicleID is not passed to the event args, so a
        ''' handler that needs it must get it from userState.
        ''' </summary>
        Public Event PartsListQACompleted As PartsListQACompletedEventHandler
        
        ''' <summary>
        ''' Raised for PartsListCAsync calls and for no other operation's calls.
        ''' </summary>
        Public Event PartsListCCompleted As PartsListCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for PartListingInfoAsync; SKU and PartId are not among the four values from which
        ''' the handler builds its event args.
        ''' </summary>
        Public Event PartListingInfoCompleted As PartListingInfoCompletedEventHandler
        
        ''' <summary>
        ''' Raised for VehicleQueryAsync; none of its sixteen request values is passed on, only
        ''' Results, Error, Cancelled and UserState.
        ''' </summary>
        Public Event VehicleQueryCompleted As VehicleQueryCompletedEventHandler
        
        ''' <summary>
        ''' Raised for VehicleQueryAAsync calls; the UseFiller flag is not echoed back.
        ''' </summary>
        Public Event VehicleQueryACompleted As VehicleQueryACompletedEventHandler
        
        ''' <summary>
        ''' Raised for VehicleQueryBAsync calls.
        ''' </summary>
        Public Event VehicleQueryBCompleted As VehicleQueryBCompletedEventHandler
        
        ''' <summary>
        ''' Raised for VehicleQueryCAsync calls, whose eleven flags are not echoed back.
        ''' </summary>
        Public Event VehicleQueryCCompleted As VehicleQueryCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for AdminAAsync calls; the SC and CL arrays are not passed to the handler.
        ''' </summary>
        Public Event AdminACompleted As AdminACompletedEventHandler
        
        ''' <summary>
        ''' Raised for AdvancedCAsync calls.
        ''' </summary>
        Public Event AdvancedCCompleted As AdvancedCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for AdminVAsync calls; neither Sig nor VS is passed into the event args.
        ''' </summary>
        Public Event AdminVCompleted As AdminVCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetPicDimAsync calls, which carry an Integer PartId.
        ''' </summary>
        Public Event GetPicDimCompleted As GetPicDimCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetPicDimCAsync calls; GetPicDimAAPIAsync never raises it, although its
        ''' request has the same shape.
        ''' </summary>
        Public Event GetPicDimCCompleted As GetPicDimCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for GetPicDimAAPIAsync; the AAPI value is not in the event, so carry it in
        ''' userState if the handler needs it.
        ''' </summary>
        Public Event GetPicDimAAPICompleted As GetPicDimAAPICompletedEventHandler
        
        ''' <summary>
        ''' Raised for AdvancedVinCAsync calls; none of the fourteen request values is passed to the
        ''' handler.
        ''' </summary>
        Public Event AdvancedVinCCompleted As AdvancedVinCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for F7searchCAsync calls; the SearchText is not echoed to the handler.
        ''' </summary>
        Public Event F7searchCCompleted As F7searchCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for F7searchVehiclesCAsync calls.
        ''' </summary>
        Public Event F7searchVehiclesCCompleted As F7searchVehiclesCCompletedEventHandler
        
        ''' <summary>
        ''' Raised for SkuThumbnailsAsync; the reply object arrives inside the Results array, not as
        ''' a DataSet.
        ''' </summary>
        Public Event SkuThumbnailsCompleted As SkuThumbnailsCompletedEventHandler
        
        ''' <summary>
        ''' Raised for SkuAttributesIndividualAsync, with the decoded reply in Results.
        ''' </summary>
        Public Event SkuAttributesIndividualCompleted As SkuAttributesIndividualCompletedEventHandler
        
        ''' <summary>
        ''' Raised for VehicleByLicencePlateMIDAsync calls.
        ''' </summary>
        Public Event VehicleByLicencePlateMIDCompleted As VehicleByLicencePlateMIDCompletedEventHandler
        
        ''' <summary>
        ''' Raised for VehicleByLicencePlateAsync calls; VehicleByLicencePlateMID and
        ''' VehicleByLicencePlateA replies go to their own events.
        ''' </summary>
        Public Event VehicleByLicencePlateCompleted As VehicleByLicencePlateCompletedEventHandler
        
        ''' <summary>
        ''' Raised for VehicleByLicencePlateApermissionAsync; Results holds the Boolean reply in
        ''' boxed form.
        ''' </summary>
        Public Event VehicleByLicencePlateApermissionCompleted As VehicleByLicencePlateApermissionCompletedEventHandler
        
        ''' <summary>
        ''' Raised for VehicleByLicencePlateAAsync calls.
        ''' </summary>
        Public Event VehicleByLicencePlateACompleted As VehicleByLicencePlateACompletedEventHandler
        
        ''' <summary>
        ''' Raised for SaveRegistrationAsync; Results holds the Integer reply in boxed form.
        ''' </summary>
        Public Event SaveRegistrationCompleted As SaveRegistrationCompletedEventHandler
        
        ''' <summary>
        ''' Raised for VehicleQueryDAsync calls.
        ''' </summary>
        Public Event VehicleQueryDCompleted As VehicleQueryDCompletedEventHandler
        
        ''' <summary>
        ''' Raised for VIDtoMIDAsync calls; it is the last of the forty-four Completed events
        ''' declared here.
        ''' </summary>
        Public Event VIDtoMIDCompleted As VIDtoMIDCompletedEventHandler
        
        ''' <summary>
        ''' This is a blocking call. The SoapAction string and the request and response namespaces
        ''' must match what the service expects exactly. In the Wrapped style the arguments travel
        ''' inside an element named after the operation, with one child per parameter named after
        ''' that parameter, so renaming UserId or AuthCode changes what the service receives. A SOAP
        ''' fault or transport error comes back as an exception from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetStatus", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetStatus(ByVal UserId As Integer, ByVal AuthCode As String) As Boolean
            ' The name passed to Invoke must equal this function's name, because Invoke finds the
            ' method's attribute and parameter list by that name. The array must also list the
            ' arguments in parameter order.
            Dim results() As Object = Me.Invoke("GetStatus", New Object() {UserId, AuthCode})
            ' results(0) holds the return value. The Boolean reply is unboxed here.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' This passes Nothing as userState, so the call cannot be told apart from other stateless
        ''' calls in the Completed handler or cancelled on its own.
        ''' </summary>
        Public Overloads Sub GetStatusAsync(ByVal UserId As Integer, ByVal AuthCode As String)
            ' Forwarding keeps the callback caching and the InvokeAsync call in one place, the
            ' three-parameter overload, so a change to how the request starts is made only once.
            Me.GetStatusAsync(UserId, AuthCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' This returns as soon as the request has started, and the outcome arrives through
        ''' GetStatusCompleted with the same userState. Give each concurrent call its own userState
        ''' object if it may need cancelling.
        ''' </summary>
        Public Overloads Sub GetStatusAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal userState As Object)
            ' Without this test each call would create a fresh delegate. With it, the first
            ' delegate serves every later GetStatus call on this instance, and concurrent first
            ' calls that both see Nothing each store a delegate aimed at the same handler.
            If (Me.GetStatusOperationCompleted Is Nothing) Then
                ' AddressOf binds to Me, so a completion always returns to the client instance
                ' that started it and raises that instance's GetStatusCompleted.
                Me.GetStatusOperationCompleted = AddressOf Me.OnGetStatusOperationCompleted
            End If
            ' InvokeAsync reuses the metadata of the blocking GetStatus function it finds by this
            ' name. Renaming that function, or changing its parameters, breaks this call at run
            ' time and not at compile time.
            Me.InvokeAsync("GetStatus", New Object() {UserId, AuthCode}, Me.GetStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This runs through the synchronization context captured when the call started. In a
        ''' Windows Forms or WPF application, that means the handler runs on the thread that started
        ''' the call.
        ''' </summary>
        Private Sub OnGetStatusOperationCompleted(ByVal arg As Object)
            ' GetStatusCompletedEvent is the backing field Visual Basic provides for the event. It
            ' is Nothing when no handler is attached, and in that case the event args are never
            ' built.
            If (Not (Me.GetStatusCompletedEvent) Is Nothing) Then
                ' The base class hands its completion data to this callback as
                ' InvokeCompletedEventArgs, which is why the cast is made without a check.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed through unchanged. When Error
                ' is set or Cancelled is True, Results holds no usable reply.
                RaiseEvent GetStatusCompleted(Me, New GetStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This looks up one vehicle by VehicleId and returns the reply as a DataSet. The tables
        ''' and columns in it come from the service, not from this client.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleInfo", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleInfo(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer) As System.Data.DataSet
            ' For VehicleInfo, VehicleId must sit in slot 2. An array that put it at index 0 would
            ' send the vehicle number as the UserId element, and nothing here would object.
            Dim results() As Object = Me.Invoke("VehicleInfo", New Object() {UserId, AuthCode, VehicleId})
            ' If the reply is of another type, this cast throws InvalidCastException. A missing
            ' reply becomes Nothing.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleInfoAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer)
            ' This file has Option Strict Off. If these forwarded arguments were reordered to put
            ' AuthCode in the Integer VehicleId slot, the call would still compile, and at run
            ' time it would throw InvalidCastException unless AuthCode held only digits.
            Me.VehicleInfoAsync(UserId, AuthCode, VehicleId, Nothing)
        End Sub
        
        ''' <summary>
        ''' The result is read from VehicleInfoCompletedEventArgs in the VehicleInfoCompleted
        ''' handler, matched to this call by userState.
        ''' </summary>
        Public Overloads Sub VehicleInfoAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer, ByVal userState As Object)
            If (Me.VehicleInfoOperationCompleted Is Nothing) Then
                Me.VehicleInfoOperationCompleted = AddressOf Me.OnVehicleInfoOperationCompleted
            End If
            ' UserId and VehicleId are boxed into a new array here, so the request uses the values
            ' they had when VehicleInfoAsync was called, even if the caller's variables change
            ' before the reply.
            Me.InvokeAsync("VehicleInfo", New Object() {UserId, AuthCode, VehicleId}, Me.VehicleInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleInfoOperationCompleted(ByVal arg As Object)
            ' Not binds more loosely than Is, so this reads Not (event Is Nothing), and the body
            ' runs only when at least one handler is attached.
            If (Not (Me.VehicleInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Because one VehicleInfoCompleted serves every VehicleInfo call on this instance,
                ' two overlapping calls raise it twice, and only UserState tells the two raisings
                ' apart.
                RaiseEvent VehicleInfoCompleted(Me, New VehicleInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This sends the same lookup as VehicleInfo with three more strings after VehicleId, in
        ''' the order CallingIP, UserCookie, UserAccount. All three are strings, so passing them
        ''' positionally in the wrong order still compiles, and only the service sees the mistake.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleInfoC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleInfoC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Six slots: VehicleId at index 2, then CallingIP, UserCookie and UserAccount at 3, 4
            ' and 5. VIDtoMID uses a different map, with CallingIp at 4 and VehicleID at 5.
            Dim results() As Object = Me.Invoke("VehicleInfoC", New Object() {UserId, AuthCode, VehicleId, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleInfoCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' The caller strings are forwarded in the order CallingIP, UserCookie, UserAccount and
            ' then Nothing, so the seven-parameter overload sees them in the positions the
            ' blocking call uses.
            Me.VehicleInfoCAsync(UserId, AuthCode, VehicleId, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub VehicleInfoCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            ' Unlike VehicleInfo, VehicleInfoC has its own cached callback, so its replies raise
            ' VehicleInfoCCompleted; a handler attached only to VehicleInfoCompleted never sees
            ' them.
            If (Me.VehicleInfoCOperationCompleted Is Nothing) Then
                Me.VehicleInfoCOperationCompleted = AddressOf Me.OnVehicleInfoCOperationCompleted
            End If
            ' The strings go into the array as references, but .NET strings cannot be changed in
            ' place, so later reassignment of the caller's variables does not alter this request.
            Me.InvokeAsync("VehicleInfoC", New Object() {UserId, AuthCode, VehicleId, CallingIP, UserCookie, UserAccount}, Me.VehicleInfoCOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleInfoCOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleInfoCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleInfoCCompleted(Me, New VehicleInfoCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PartNumber goes as text and Partialnumber as an Integer. The last parameter is spelt
        ''' CallingIpaddress here, and that spelling is its element name in the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetPartId", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPartId(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartNumber As String, ByVal Partialnumber As Integer, ByVal CallingIpaddress As String) As System.Data.DataSet
            ' Five slots: PartNumber at 2 as text, Partialnumber at 3 as an Integer and
            ' CallingIpaddress at 4. Because PartNumber is text, a part number such as 00123 keeps
            ' its leading zeros, which an Integer would turn into 123.
            Dim results() As Object = Me.Invoke("GetPartId", New Object() {UserId, AuthCode, PartNumber, Partialnumber, CallingIpaddress})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetPartIdAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartNumber As String, ByVal Partialnumber As Integer, ByVal CallingIpaddress As String)
            ' Under this file's Option Strict Off, swapping PartNumber and Partialnumber in this
            ' forwarding call would compile; the part number text would then be converted to
            ' Integer and throw unless it were all digits.
            Me.GetPartIdAsync(UserId, AuthCode, PartNumber, Partialnumber, CallingIpaddress, Nothing)
        End Sub
        
        Public Overloads Sub GetPartIdAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartNumber As String, ByVal Partialnumber As Integer, ByVal CallingIpaddress As String, ByVal userState As Object)
            If (Me.GetPartIdOperationCompleted Is Nothing) Then
                Me.GetPartIdOperationCompleted = AddressOf Me.OnGetPartIdOperationCompleted
            End If
            ' CallingIpaddress is the last slot, index 4, matching its place in the blocking
            ' GetPartId parameter list.
            Me.InvokeAsync("GetPartId", New Object() {UserId, AuthCode, PartNumber, Partialnumber, CallingIpaddress}, Me.GetPartIdOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPartIdOperationCompleted(ByVal arg As Object)
            ' The event is tested once here, and RaiseEvent checks for handlers again itself, so a
            ' handler removed between the two steps does not cause a call on Nothing.
            If (Not (Me.GetPartIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPartIdCompleted(Me, New GetPartIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PartId is a Long here, whereas PartBomC, GetPicDim, GetPicDimC and PartListingInfo take
        ''' an Integer PartId. A part id of 3,000,000,000 fits this call but cannot be passed to
        ''' those, and narrowing it with CInt throws OverflowException.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetPartDetails", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPartDetails(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Long) As System.Data.DataSet
            ' PartId occupies slot 2 as a boxed Long. A value such as 3,000,000,000 passes through
            ' unchanged, whereas the Integer PartId slot of GetPicDim tops out at 2,147,483,647.
            Dim results() As Object = Me.Invoke("GetPartDetails", New Object() {UserId, AuthCode, PartId})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' The Long PartId is boxed into the argument array just as in the blocking call, so the
        ''' Async and blocking forms send the same request.
        ''' </summary>
        Public Overloads Sub GetPartDetailsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Long)
            Me.GetPartDetailsAsync(UserId, AuthCode, PartId, Nothing)
        End Sub
        
        Public Overloads Sub GetPartDetailsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Long, ByVal userState As Object)
            If (Me.GetPartDetailsOperationCompleted Is Nothing) Then
                Me.GetPartDetailsOperationCompleted = AddressOf Me.OnGetPartDetailsOperationCompleted
            End If
            ' An Integer passed to this overload widens to Long before it reaches the array, so
            ' callers that hold Integer ids need no conversion.
            Me.InvokeAsync("GetPartDetails", New Object() {UserId, AuthCode, PartId}, Me.GetPartDetailsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPartDetailsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPartDetailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPartDetailsCompleted(Me, New GetPartDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes only UserId and AuthCode, so the reply cannot depend on any vehicle or caller
        ''' detail sent from here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsSubset", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsSubset(ByVal UserId As Integer, ByVal AuthCode As String) As System.Data.DataSet
            ' Only the two credentials fill the array, so the Wrapped request element has exactly
            ' two children, UserId and AuthCode.
            Dim results() As Object = Me.Invoke("PartGroupsSubset", New Object() {UserId, AuthCode})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsSubsetAsync(ByVal UserId As Integer, ByVal AuthCode As String)
            Me.PartGroupsSubsetAsync(UserId, AuthCode, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsSubsetAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal userState As Object)
            If (Me.PartGroupsSubsetOperationCompleted Is Nothing) Then
                Me.PartGroupsSubsetOperationCompleted = AddressOf Me.OnPartGroupsSubsetOperationCompleted
            End If
            ' The array is identical to the one PartGroups builds; the name passed here, not the
            ' data, selects the PartGroupsSubset SoapAction and the handling of the response.
            Me.InvokeAsync("PartGroupsSubset", New Object() {UserId, AuthCode}, Me.PartGroupsSubsetOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsSubsetOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsSubsetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsSubsetCompleted(Me, New PartGroupsSubsetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Like the other operations whose names end in C, this one sends CallingIP, UserCookie and
        ''' UserAccount. It has no arguments of its own, so the three strings follow AuthCode
        ''' directly.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsSubsetC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsSubsetC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' The caller strings take indexes 2, 3 and 4 here. Operations that also take a
            ' VehicleID or PartId start them at index 3 instead.
            Dim results() As Object = Me.Invoke("PartGroupsSubsetC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsSubsetCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' Forwarding passes Nothing as the sixth argument, and the five request values keep
            ' their slots.
            Me.PartGroupsSubsetCAsync(UserId, AuthCode, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsSubsetCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsSubsetCOperationCompleted Is Nothing) Then
                Me.PartGroupsSubsetCOperationCompleted = AddressOf Me.OnPartGroupsSubsetCOperationCompleted
            End If
            Me.InvokeAsync("PartGroupsSubsetC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount}, Me.PartGroupsSubsetCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsSubsetCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsSubsetCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsSubsetCCompleted(Me, New PartGroupsSubsetCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter is spelt VehicleID here, with a capital D, but VehicleId in VehicleInfo.
        ''' Each spelling is the element name its own operation expects, so unifying them would
        ''' change one of the requests.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsVehicleC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsVehicleC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' The layout matches VehicleInfoC slot for slot, an Integer at 2 and then CallingIP,
            ' UserCookie and UserAccount, although the Integer's element name differs in case.
            Dim results() As Object = Me.Invoke("PartGroupsVehicleC", New Object() {UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsVehicleCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartGroupsVehicleCAsync(UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsVehicleCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsVehicleCOperationCompleted Is Nothing) Then
                Me.PartGroupsVehicleCOperationCompleted = AddressOf Me.OnPartGroupsVehicleCOperationCompleted
            End If
            Me.InvokeAsync("PartGroupsVehicleC", New Object() {UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount}, Me.PartGroupsVehicleCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsVehicleCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsVehicleCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsVehicleCCompleted(Me, New PartGroupsVehicleCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes the same arguments as PartGroupsVehicleC but is a separate operation with its
        ''' own SoapAction. Any code shared between the two must keep the operation names distinct.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsSubGroupsVehicleC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsSubGroupsVehicleC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' The argument array is element for element the same as PartGroupsVehicleC's; only the
            ' operation name given to Invoke selects this operation's metadata and SoapAction.
            Dim results() As Object = Me.Invoke("PartGroupsSubGroupsVehicleC", New Object() {UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsSubGroupsVehicleCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartGroupsSubGroupsVehicleCAsync(UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsSubGroupsVehicleCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsSubGroupsVehicleCOperationCompleted Is Nothing) Then
                Me.PartGroupsSubGroupsVehicleCOperationCompleted = AddressOf Me.OnPartGroupsSubGroupsVehicleCOperationCompleted
            End If
            ' Only the name string separates this from the PartGroupsVehicleCAsync call. A wrong
            ' name here would still raise PartGroupsSubGroupsVehicleCCompleted, because the
            ' callback, not the name, picks the event, and the handler would receive the other
            ' operation's reply.
            Me.InvokeAsync("PartGroupsSubGroupsVehicleC", New Object() {UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount}, Me.PartGroupsSubGroupsVehicleCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsSubGroupsVehicleCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsSubGroupsVehicleCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsSubGroupsVehicleCCompleted(Me, New PartGroupsSubGroupsVehicleCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes credentials only, like PartGroupsSubset, but is a different operation with a
        ''' different SoapAction.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroups", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroups(ByVal UserId As Integer, ByVal AuthCode As String) As System.Data.DataSet
            ' Two slots only. PartGroups, PartGroupsSubset and GetStatus all send this same pair,
            ' so a mix-up among them shows only in the reply type: GetStatus returns a Boolean,
            ' the other two a DataSet.
            Dim results() As Object = Me.Invoke("PartGroups", New Object() {UserId, AuthCode})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsAsync(ByVal UserId As Integer, ByVal AuthCode As String)
            Me.PartGroupsAsync(UserId, AuthCode, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal userState As Object)
            ' Created on the first PartGroupsAsync call with userState and reused afterwards.
            ' Dropping this test would not change which handler runs, only how many delegates are
            ' made.
            If (Me.PartGroupsOperationCompleted Is Nothing) Then
                Me.PartGroupsOperationCompleted = AddressOf Me.OnPartGroupsOperationCompleted
            End If
            Me.InvokeAsync("PartGroups", New Object() {UserId, AuthCode}, Me.PartGroupsOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsCompleted(Me, New PartGroupsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is PartGroups plus the three caller strings, in the order CallingIP, UserCookie,
        ''' UserAccount.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Five slots with the caller strings at 2, 3 and 4, the same layout PartGroupsSubsetC,
            ' PartGroupsSubGroupsC and PartGroupsSubGroupsSubcatC use.
            Dim results() As Object = Me.Invoke("PartGroupsC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartGroupsCAsync(UserId, AuthCode, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsCOperationCompleted Is Nothing) Then
                Me.PartGroupsCOperationCompleted = AddressOf Me.OnPartGroupsCOperationCompleted
            End If
            Me.InvokeAsync("PartGroupsC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount}, Me.PartGroupsCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsCCompleted(Me, New PartGroupsCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This has the same parameter list as PartGroupsC and PartGroupsSubGroupsSubcatC, so only
        ''' the operation name tells the three apart.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsSubGroupsC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsSubGroupsC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Four blocking functions here build this same five-slot array; the name string is the
            ' one thing that makes it a PartGroupsSubGroupsC request.
            Dim results() As Object = Me.Invoke("PartGroupsSubGroupsC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsSubGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartGroupsSubGroupsCAsync(UserId, AuthCode, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsSubGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsSubGroupsCOperationCompleted Is Nothing) Then
                Me.PartGroupsSubGroupsCOperationCompleted = AddressOf Me.OnPartGroupsSubGroupsCOperationCompleted
            End If
            ' This name and PartGroupsSubGroupsCOperationCompleted together tie the reply to
            ' PartGroupsSubGroupsCCompleted, and both must change together if the operation is
            ' renamed.
            Me.InvokeAsync("PartGroupsSubGroupsC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount}, Me.PartGroupsSubGroupsCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsSubGroupsCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsSubGroupsCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsSubGroupsCCompleted(Me, New PartGroupsSubGroupsCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This has the same arguments as PartGroupsSubGroupsC. Calling the wrong one of the two
        ''' compiles and returns a reply of whatever shape that operation gives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsSubGroupsSubcatC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsSubGroupsSubcatC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("PartGroupsSubGroupsSubcatC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsSubGroupsSubcatCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartGroupsSubGroupsSubcatCAsync(UserId, AuthCode, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsSubGroupsSubcatCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsSubGroupsSubcatCOperationCompleted Is Nothing) Then
                Me.PartGroupsSubGroupsSubcatCOperationCompleted = AddressOf Me.OnPartGroupsSubGroupsSubcatCOperationCompleted
            End If
            ' The operation name and the callback field must both refer to
            ' PartGroupsSubGroupsSubcatC. A mismatch would send one operation's request and raise
            ' another operation's event.
            Me.InvokeAsync("PartGroupsSubGroupsSubcatC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount}, Me.PartGroupsSubGroupsSubcatCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsSubGroupsSubcatCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsSubGroupsSubcatCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsSubGroupsSubcatCCompleted(Me, New PartGroupsSubGroupsSubcatCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PG is sent as an Integer element named PG.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/SubGroups", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubGroups(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer) As System.Data.DataSet
            ' PG is boxed into slot 2 as an Integer, so it always carries a number and can never
            ' be Nothing.
            Dim results() As Object = Me.Invoke("SubGroups", New Object() {UserId, AuthCode, PG})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub SubGroupsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer)
            Me.SubGroupsAsync(UserId, AuthCode, PG, Nothing)
        End Sub
        
        Public Overloads Sub SubGroupsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer, ByVal userState As Object)
            If (Me.SubGroupsOperationCompleted Is Nothing) Then
                Me.SubGroupsOperationCompleted = AddressOf Me.OnSubGroupsOperationCompleted
            End If
            Me.InvokeAsync("SubGroups", New Object() {UserId, AuthCode, PG}, Me.SubGroupsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubGroupsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubGroupsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubGroupsCompleted(Me, New SubGroupsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is the only operation here that takes CallingMethod, and it comes last, after
        ''' UserAccount. The Async overloads keep it just before userState.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/SubGroupsC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubGroupsC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal CallingMethod As String) As System.Data.DataSet
            ' Seven slots, with CallingMethod last at index 6 after the caller strings at 3, 4 and
            ' 5.
            Dim results() As Object = Me.Invoke("SubGroupsC", New Object() {UserId, AuthCode, PG, CallingIP, UserCookie, UserAccount, CallingMethod})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub SubGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal CallingMethod As String)
            ' CallingMethod is forwarded just before Nothing, so the eight-parameter overload
            ' receives the same seven request values in the same order.
            Me.SubGroupsCAsync(UserId, AuthCode, PG, CallingIP, UserCookie, UserAccount, CallingMethod, Nothing)
        End Sub
        
        Public Overloads Sub SubGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal CallingMethod As String, ByVal userState As Object)
            If (Me.SubGroupsCOperationCompleted Is Nothing) Then
                Me.SubGroupsCOperationCompleted = AddressOf Me.OnSubGroupsCOperationCompleted
            End If
            Me.InvokeAsync("SubGroupsC", New Object() {UserId, AuthCode, PG, CallingIP, UserCookie, UserAccount, CallingMethod}, Me.SubGroupsCOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubGroupsCOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubGroupsCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubGroupsCCompleted(Me, New SubGroupsCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' VehicleID, PartGroup, SubGroup and Layout are four Integers in a row. A swapped pair
        ''' compiles and is sent exactly as written, so named arguments are the only guard.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartsList", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartsList(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer) As System.Data.DataSet
            ' Four Integers sit in slots 2 to 5: VehicleID, PartGroup, SubGroup and Layout. A call
            ' meant for part group 12 and subgroup 3 that swaps them sends PartGroup 3 and
            ' SubGroup 12, and nothing here notices.
            Dim results() As Object = Me.Invoke("PartsList", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartsListAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer)
            ' The forwarding keeps the four Integers in declared order. Since they share a type, a
            ' reorder here would compile and change the request without any error.
            Me.PartsListAsync(UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, Nothing)
        End Sub
        
        Public Overloads Sub PartsListAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal userState As Object)
            If (Me.PartsListOperationCompleted Is Nothing) Then
                Me.PartsListOperationCompleted = AddressOf Me.OnPartsListOperationCompleted
            End If
            Me.InvokeAsync("PartsList", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout}, Me.PartsListOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartsListOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartsListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartsListCompleted(Me, New PartsListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PartsListA takes exactly the same arguments as PartsList, and only the operation name
        ''' and SoapAction differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartsListA", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartsListA(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer) As System.Data.DataSet
            ' This is the same six-slot array as PartsList's; only the operation name in this call
            ' picks the PartsListA SoapAction and response.
            Dim results() As Object = Me.Invoke("PartsListA", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartsListAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer)
            Me.PartsListAAsync(UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, Nothing)
        End Sub
        
        Public Overloads Sub PartsListAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal userState As Object)
            If (Me.PartsListAOperationCompleted Is Nothing) Then
                Me.PartsListAOperationCompleted = AddressOf Me.OnPartsListAOperationCompleted
            End If
            Me.InvokeAsync("PartsListA", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout}, Me.PartsListAOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartsListAOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartsListACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartsListACompleted(Me, New PartsListACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is PartsList's six arguments with CallingIP appended, and without UserCookie or
        ''' UserAccount.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartsListB", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartsListB(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String) As System.Data.DataSet
            ' CallingIP is slot 6, right after Layout. PartsListC keeps it at 6 as well and adds
            ' UserCookie and UserAccount at 7 and 8.
            Dim results() As Object = Me.Invoke("PartsListB", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartsListBAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String)
            ' With Option Strict Off, swapping CallingIP and the Integer Layout in this forwarding
            ' call would compile, and the address text would then fail its conversion to Integer
            ' at run time.
            Me.PartsListBAsync(UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP, Nothing)
        End Sub
        
        Public Overloads Sub PartsListBAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String, ByVal userState As Object)
            If (Me.PartsListBOperationCompleted Is Nothing) Then
                Me.PartsListBOperationCompleted = AddressOf Me.OnPartsListBOperationCompleted
            End If
            Me.InvokeAsync("PartsListB", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP}, Me.PartsListBOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartsListBOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartsListBCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartsListBCompleted(Me, New PartsListBCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PartId is an Integer here, unlike the Long taken by GetPartDetails.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartBomC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartBomC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' PartId goes in slot 2 as an Integer, which holds values up to 2,147,483,647, so ids
            ' that fit only the Long of GetPartDetails cannot be sent through PartBomC.
            Dim results() As Object = Me.Invoke("PartBomC", New Object() {UserId, AuthCode, PartId, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartBomCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartBomCAsync(UserId, AuthCode, PartId, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartBomCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartBomCOperationCompleted Is Nothing) Then
                Me.PartBomCOperationCompleted = AddressOf Me.OnPartBomCOperationCompleted
            End If
            Me.InvokeAsync("PartBomC", New Object() {UserId, AuthCode, PartId, CallingIP, UserCookie, UserAccount}, Me.PartBomCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartBomCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartBomCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartBomCCompleted(Me, New PartBomCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The address string is spelt CallingIPaddress, with a capital IP, and the last string is
        ''' ClubMembership instead of UserAccount. Both spellings are element names in the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartsListQA", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartsListQA(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIPaddress As String, ByVal UserCookie As String, ByVal ClubMembership As String) As System.Data.DataSet
            ' Six slots: VehicleID at 2, then CallingIPaddress, UserCookie and ClubMembership at 3
            ' to 5, so ClubMembership takes the slot UserAccount fills in VehicleInfoC.
            Dim results() As Object = Me.Invoke("PartsListQA", New Object() {UserId, AuthCode, VehicleID, CallingIPaddress, UserCookie, ClubMembership})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartsListQAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIPaddress As String, ByVal UserCookie As String, ByVal ClubMembership As String)
            Me.PartsListQAAsync(UserId, AuthCode, VehicleID, CallingIPaddress, UserCookie, ClubMembership, Nothing)
        End Sub
        
        Public Overloads Sub PartsListQAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIPaddress As String, ByVal UserCookie As String, ByVal ClubMembership As String, ByVal userState As Object)
            If (Me.PartsListQAOperationCompleted Is Nothing) Then
                Me.PartsListQAOperationCompleted = AddressOf Me.OnPartsListQAOperationCompleted
            End If
            Me.InvokeAsync("PartsListQA", New Object() {UserId, AuthCode, VehicleID, CallingIPaddress, UserCookie, ClubMembership}, Me.PartsListQAOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartsListQAOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartsListQACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartsListQACompleted(Me, New PartsListQACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This sends nine arguments: PartsList's six followed by CallingIP, UserCookie and
        ''' UserAccount.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartsListC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartsListC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Nine slots: the six of PartsList at 0 to 5, then CallingIP at 6, UserCookie at 7 and
            ' UserAccount at 8.
            Dim results() As Object = Me.Invoke("PartsListC", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartsListCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartsListCAsync(UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartsListCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartsListCOperationCompleted Is Nothing) Then
                Me.PartsListCOperationCompleted = AddressOf Me.OnPartsListCOperationCompleted
            End If
            Me.InvokeAsync("PartsListC", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP, UserCookie, UserAccount}, Me.PartsListCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartsListCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartsListCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartsListCCompleted(Me, New PartsListCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SKU is a string sent alongside the Integer VehicleID and PartId, before the three caller
        ''' strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartListingInfo", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartListingInfo(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartId As Integer, ByVal SKU As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Eight slots: VehicleID at 2, PartId at 3, SKU at 4 as text, then the caller strings
            ' at 5, 6 and 7.
            Dim results() As Object = Me.Invoke("PartListingInfo", New Object() {UserId, AuthCode, VehicleID, PartId, SKU, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartListingInfoAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartId As Integer, ByVal SKU As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' Under this file's Option Strict Off, swapping PartId and SKU in this forwarding call
            ' would compile, and SKU would then be converted to Integer and throw unless it were
            ' all digits.
            Me.PartListingInfoAsync(UserId, AuthCode, VehicleID, PartId, SKU, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartListingInfoAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartId As Integer, ByVal SKU As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartListingInfoOperationCompleted Is Nothing) Then
                Me.PartListingInfoOperationCompleted = AddressOf Me.OnPartListingInfoOperationCompleted
            End If
            Me.InvokeAsync("PartListingInfo", New Object() {UserId, AuthCode, VehicleID, PartId, SKU, CallingIP, UserCookie, UserAccount}, Me.PartListingInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartListingInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartListingInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartListingInfoCompleted(Me, New PartListingInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This has sixteen positional arguments, eight of them Booleans in a fixed order from AU
        ''' to SeriesCheck. If a flag shifts by one place, the call still compiles and is sent
        ''' without any warning, so named arguments are the guard. Year travels as a string, not a
        ''' number, and the make parameter is lowercase on the wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleQuery", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleQuery(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean) As System.Data.DataSet
            ' Slot map: the strings ReturnField, make, Model, Year, SeriesChassis and Engine at 2
            ' to 7, then the Booleans, with AU at 8, NZ at 9, PA at 10 and on to SeriesCheck at
            ' 15.
            Dim results() As Object = Me.Invoke("VehicleQuery", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleQueryAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean)
            ' Sixteen values are forwarded by position. With Option Strict Off, a string moved
            ' into a Boolean slot here would still compile, and most text would then fail its
            ' conversion at run time.
            Me.VehicleQueryAsync(UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, Nothing)
        End Sub
        
        Public Overloads Sub VehicleQueryAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal userState As Object)
            If (Me.VehicleQueryOperationCompleted Is Nothing) Then
                Me.VehicleQueryOperationCompleted = AddressOf Me.OnVehicleQueryOperationCompleted
            End If
            Me.InvokeAsync("VehicleQuery", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck}, Me.VehicleQueryOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleQueryOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleQueryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleQueryCompleted(Me, New VehicleQueryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is VehicleQuery's sixteen arguments with UseFiller appended, making seventeen.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleQueryA", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleQueryA(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean) As System.Data.DataSet
            ' UseFiller is slot 16, after SeriesCheck at 15; the first sixteen slots match
            ' VehicleQuery exactly.
            Dim results() As Object = Me.Invoke("VehicleQueryA", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleQueryAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean)
            Me.VehicleQueryAAsync(UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, Nothing)
        End Sub
        
        Public Overloads Sub VehicleQueryAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal userState As Object)
            If (Me.VehicleQueryAOperationCompleted Is Nothing) Then
                Me.VehicleQueryAOperationCompleted = AddressOf Me.OnVehicleQueryAOperationCompleted
            End If
            Me.InvokeAsync("VehicleQueryA", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller}, Me.VehicleQueryAOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleQueryAOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleQueryACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleQueryACompleted(Me, New VehicleQueryACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is VehicleQueryA's seventeen arguments with CallingIp appended, spelt with a
        ''' lowercase p.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleQueryB", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleQueryB(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String) As System.Data.DataSet
            ' CallingIp is slot 17. Up to there the array is VehicleQueryA's, so the same flag
            ' positions hold: AU at 8, PA at 10, SeriesCheck at 15 and UseFiller at 16.
            Dim results() As Object = Me.Invoke("VehicleQueryB", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleQueryBAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String)
            Me.VehicleQueryBAsync(UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp, Nothing)
        End Sub
        
        Public Overloads Sub VehicleQueryBAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String, ByVal userState As Object)
            If (Me.VehicleQueryBOperationCompleted Is Nothing) Then
                Me.VehicleQueryBOperationCompleted = AddressOf Me.OnVehicleQueryBOperationCompleted
            End If
            Me.InvokeAsync("VehicleQueryB", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp}, Me.VehicleQueryBOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleQueryBOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleQueryBCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleQueryBCompleted(Me, New VehicleQueryBCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' JD and US are inserted between NZ and PA, not appended. Code moving from VehicleQueryB
        ''' to this call must shift every later Boolean by two places. There are eleven Booleans and
        ''' twenty-two arguments in all.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleQueryC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleQueryC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal JD As Boolean, ByVal US As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Slot map: AU 8, NZ 9, JD 10, US 11, PA 12 through SeriesCheck 17, UseFiller 18, then
            ' CallingIp, UserCookie and UserAccount at 19 to 21. PA moves from index 10 in
            ' VehicleQueryB to 12 here.
            Dim results() As Object = Me.Invoke("VehicleQueryC", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, JD, US, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleQueryCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal JD As Boolean, ByVal US As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' Twenty-two values and Nothing are forwarded. Shifting one Boolean here would compile
            ' and move every later flag into its neighbour's element.
            Me.VehicleQueryCAsync(UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, JD, US, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub VehicleQueryCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal JD As Boolean, ByVal US As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.VehicleQueryCOperationCompleted Is Nothing) Then
                Me.VehicleQueryCOperationCompleted = AddressOf Me.OnVehicleQueryCOperationCompleted
            End If
            ' The argument array here must list JD and US in the same places as the blocking
            ' VehicleQueryC, because the request is built from that function's parameter list.
            Me.InvokeAsync("VehicleQueryC", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, JD, US, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp, UserCookie, UserAccount}, Me.VehicleQueryCOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleQueryCOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleQueryCCompletedEvent) Is Nothing) Then
                ' The cast happens only after the handler test, so with no handler attached, arg
                ' is never examined.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleQueryCCompleted(Me, New VehicleQueryCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SC and CL are arrays, and each entry becomes one child element of its parameter. A
        ''' Nothing array and an empty array may not reach the service the same way.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/AdminA", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdminA(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean) As System.Data.DataSet
            ' SC and CL go into slots 4 and 5 as given, each with its own length; the client sends
            ' a three-entry SC alongside a two-entry CL unchanged.
            Dim results() As Object = Me.Invoke("AdminA", New Object() {UserId, AuthCode, Sig, Init, SC, CL})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdminAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean)
            Me.AdminAAsync(UserId, AuthCode, Sig, Init, SC, CL, Nothing)
        End Sub
        
        Public Overloads Sub AdminAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean, ByVal userState As Object)
            If (Me.AdminAOperationCompleted Is Nothing) Then
                Me.AdminAOperationCompleted = AddressOf Me.OnAdminAOperationCompleted
            End If
            ' The array stores references to SC and CL, not copies of them, so the caller should
            ' leave both arrays unchanged until AdminACompleted reports that the call has
            ' finished.
            Me.InvokeAsync("AdminA", New Object() {UserId, AuthCode, Sig, Init, SC, CL}, Me.AdminAOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdminAOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdminACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdminACompleted(Me, New AdminACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes the same Init, SC and CL as AdminA, but without Sig, followed by CallingIp,
        ''' UserCookie and UserAccount.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/AdvancedC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdvancedC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Init, SC and CL take slots 2, 3 and 4 here, one place earlier than in AdminA because
            ' Sig is absent; the caller strings follow at 5 to 7.
            Dim results() As Object = Me.Invoke("AdvancedC", New Object() {UserId, AuthCode, Init, SC, CL, CallingIp, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdvancedCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.AdvancedCAsync(UserId, AuthCode, Init, SC, CL, CallingIp, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub AdvancedCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.AdvancedCOperationCompleted Is Nothing) Then
                Me.AdvancedCOperationCompleted = AddressOf Me.OnAdvancedCOperationCompleted
            End If
            ' As in AdminAAsync, SC and CL enter the array by reference, and the same rule about
            ' leaving them unchanged until completion applies.
            Me.InvokeAsync("AdvancedC", New Object() {UserId, AuthCode, Init, SC, CL, CallingIp, UserCookie, UserAccount}, Me.AdvancedCOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdvancedCOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdvancedCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdvancedCCompleted(Me, New AdvancedCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sig and VS are both strings passed after AuthCode in that order, so swapping them still
        ''' compiles.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/AdminV", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdminV(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal VS As String) As System.Data.DataSet
            ' Only four slots. Unlike AdminA there is no Init and no array argument, so no part of
            ' this request is a list.
            Dim results() As Object = Me.Invoke("AdminV", New Object() {UserId, AuthCode, Sig, VS})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdminVAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal VS As String)
            Me.AdminVAsync(UserId, AuthCode, Sig, VS, Nothing)
        End Sub
        
        Public Overloads Sub AdminVAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal VS As String, ByVal userState As Object)
            If (Me.AdminVOperationCompleted Is Nothing) Then
                Me.AdminVOperationCompleted = AddressOf Me.OnAdminVOperationCompleted
            End If
            Me.InvokeAsync("AdminV", New Object() {UserId, AuthCode, Sig, VS}, Me.AdminVOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdminVOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdminVCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdminVCompleted(Me, New AdminVCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes an Integer PartId and returns a DataSet.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetPicDim", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPicDim(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer) As System.Data.DataSet
            ' Three slots, the same shape as the VehicleInfo and GetPartDetails requests: UserId,
            ' AuthCode, then the id at 2, here an Integer PartId.
            Dim results() As Object = Me.Invoke("GetPicDim", New Object() {UserId, AuthCode, PartId})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetPicDimAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer)
            Me.GetPicDimAsync(UserId, AuthCode, PartId, Nothing)
        End Sub
        
        Public Overloads Sub GetPicDimAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal userState As Object)
            If (Me.GetPicDimOperationCompleted Is Nothing) Then
                Me.GetPicDimOperationCompleted = AddressOf Me.OnGetPicDimOperationCompleted
            End If
            Me.InvokeAsync("GetPicDim", New Object() {UserId, AuthCode, PartId}, Me.GetPicDimOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPicDimOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPicDimCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPicDimCompleted(Me, New GetPicDimCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is GetPicDim plus the three caller strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetPicDimC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPicDimC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Six slots: PartId at 2, then CallingIp, UserCookie and UserAccount at 3 to 5, the
            ' layout of VehicleInfoC with a part id in place of the vehicle id.
            Dim results() As Object = Me.Invoke("GetPicDimC", New Object() {UserId, AuthCode, PartId, CallingIp, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetPicDimCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.GetPicDimCAsync(UserId, AuthCode, PartId, CallingIp, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub GetPicDimCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.GetPicDimCOperationCompleted Is Nothing) Then
                Me.GetPicDimCOperationCompleted = AddressOf Me.OnGetPicDimCOperationCompleted
            End If
            Me.InvokeAsync("GetPicDimC", New Object() {UserId, AuthCode, PartId, CallingIp, UserCookie, UserAccount}, Me.GetPicDimCOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPicDimCOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPicDimCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPicDimCCompleted(Me, New GetPicDimCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' AAPI is an Integer sent in the place where GetPicDimC sends PartId. The rest of the
        ''' argument list is the same.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetPicDimAAPI", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPicDimAAPI(ByVal UserId As Integer, ByVal AuthCode As String, ByVal AAPI As Integer, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' This has the same six-slot layout as GetPicDimC, but the element in slot 2 is named
            ' AAPI, not PartId, so the two requests differ in that element name as well as in
            ' SoapAction.
            Dim results() As Object = Me.Invoke("GetPicDimAAPI", New Object() {UserId, AuthCode, AAPI, CallingIp, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetPicDimAAPIAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal AAPI As Integer, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.GetPicDimAAPIAsync(UserId, AuthCode, AAPI, CallingIp, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub GetPicDimAAPIAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal AAPI As Integer, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.GetPicDimAAPIOperationCompleted Is Nothing) Then
                Me.GetPicDimAAPIOperationCompleted = AddressOf Me.OnGetPicDimAAPIOperationCompleted
            End If
            Me.InvokeAsync("GetPicDimAAPI", New Object() {UserId, AuthCode, AAPI, CallingIp, UserCookie, UserAccount}, Me.GetPicDimAAPIOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPicDimAAPIOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPicDimAAPICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPicDimAAPICompleted(Me, New GetPicDimAAPICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This sends fourteen arguments, and every one after UserId is a string, so the compiler
        ''' cannot catch two swapped values. year, cc and engineCode are lowercase and go out with
        ''' that casing, while Make is capitalised, unlike make in VehicleQuery.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/AdvancedVinC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdvancedVinC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VinString As String, ByVal Make As String, ByVal Model As String, ByVal SubModel As String, ByVal year As String, ByVal cc As String, ByVal engineCode As String, ByVal Chassis As String, ByVal Series As String, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Slot map: VinString 2, Make 3, Model 4, SubModel 5, year 6, cc 7, engineCode 8,
            ' Chassis 9 and Series 10, then the caller strings at 11 to 13. VehicleQueryD uses the
            ' same order for its first eleven slots, with VIN in place of VinString.
            Dim results() As Object = Me.Invoke("AdvancedVinC", New Object() {UserId, AuthCode, VinString, Make, Model, SubModel, year, cc, engineCode, Chassis, Series, CallingIp, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdvancedVinCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VinString As String, ByVal Make As String, ByVal Model As String, ByVal SubModel As String, ByVal year As String, ByVal cc As String, ByVal engineCode As String, ByVal Chassis As String, ByVal Series As String, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.AdvancedVinCAsync(UserId, AuthCode, VinString, Make, Model, SubModel, year, cc, engineCode, Chassis, Series, CallingIp, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub AdvancedVinCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VinString As String, ByVal Make As String, ByVal Model As String, ByVal SubModel As String, ByVal year As String, ByVal cc As String, ByVal engineCode As String, ByVal Chassis As String, ByVal Series As String, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.AdvancedVinCOperationCompleted Is Nothing) Then
                Me.AdvancedVinCOperationCompleted = AddressOf Me.OnAdvancedVinCOperationCompleted
            End If
            Me.InvokeAsync("AdvancedVinC", New Object() {UserId, AuthCode, VinString, Make, Model, SubModel, year, cc, engineCode, Chassis, Series, CallingIp, UserCookie, UserAccount}, Me.AdvancedVinCOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdvancedVinCOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdvancedVinCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdvancedVinCCompleted(Me, New AdvancedVinCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' SearchText is passed through as given, and this client does not trim or check it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/F7searchC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function F7searchC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal SearchText As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Six slots: SearchText at 2 and the caller strings at 3 to 5. F7searchVehiclesC uses
            ' the same layout with an Integer PartID in slot 2.
            Dim results() As Object = Me.Invoke("F7searchC", New Object() {UserId, AuthCode, SearchText, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub F7searchCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal SearchText As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.F7searchCAsync(UserId, AuthCode, SearchText, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub F7searchCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal SearchText As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.F7searchCOperationCompleted Is Nothing) Then
                Me.F7searchCOperationCompleted = AddressOf Me.OnF7searchCOperationCompleted
            End If
            Me.InvokeAsync("F7searchC", New Object() {UserId, AuthCode, SearchText, CallingIP, UserCookie, UserAccount}, Me.F7searchCOperationCompleted, userState)
        End Sub
        
        Private Sub OnF7searchCOperationCompleted(ByVal arg As Object)
            If (Not (Me.F7searchCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent F7searchCCompleted(Me, New F7searchCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PartID is spelt with a capital D here, unlike PartId in the other part calls, and that
        ''' spelling is its element name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/F7searchVehiclesC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function F7searchVehiclesC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("F7searchVehiclesC", New Object() {UserId, AuthCode, PartID, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub F7searchVehiclesCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.F7searchVehiclesCAsync(UserId, AuthCode, PartID, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub F7searchVehiclesCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.F7searchVehiclesCOperationCompleted Is Nothing) Then
                Me.F7searchVehiclesCOperationCompleted = AddressOf Me.OnF7searchVehiclesCOperationCompleted
            End If
            Me.InvokeAsync("F7searchVehiclesC", New Object() {UserId, AuthCode, PartID, CallingIP, UserCookie, UserAccount}, Me.F7searchVehiclesCOperationCompleted, userState)
        End Sub
        
        Private Sub OnF7searchVehiclesCOperationCompleted(ByVal arg As Object)
            If (Not (Me.F7searchVehiclesCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent F7searchVehiclesCCompleted(Me, New F7searchVehiclesCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the other operations, this takes a single ListInputParams object and returns a
        ''' ThumbnailResultsClass instead of a DataSet. The parameter shares its type's name, and
        ''' that name is also its element in the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/SkuThumbnails", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SkuThumbnails(ByVal ListInputParams As ListInputParams) As ThumbnailResultsClass
            ' Slot 0 holds the single input object, and the serializer turns its public members
            ' into child elements of the ListInputParams element.
            Dim results() As Object = Me.Invoke("SkuThumbnails", New Object() {ListInputParams})
            ' A reply with no result element casts to Nothing, so callers should check for it
            ' before use.
            Return CType(results(0),ThumbnailResultsClass)
        End Function
        
        Public Overloads Sub SkuThumbnailsAsync(ByVal ListInputParams As ListInputParams)
            Me.SkuThumbnailsAsync(ListInputParams, Nothing)
        End Sub
        
        Public Overloads Sub SkuThumbnailsAsync(ByVal ListInputParams As ListInputParams, ByVal userState As Object)
            If (Me.SkuThumbnailsOperationCompleted Is Nothing) Then
                Me.SkuThumbnailsOperationCompleted = AddressOf Me.OnSkuThumbnailsOperationCompleted
            End If
            ' The array holds a reference to the ListInputParams object, so the caller should
            ' leave that object unchanged until SkuThumbnailsCompleted fires.
            Me.InvokeAsync("SkuThumbnails", New Object() {ListInputParams}, Me.SkuThumbnailsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSkuThumbnailsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SkuThumbnailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SkuThumbnailsCompleted(Me, New SkuThumbnailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This also takes a single input object and returns a typed result rather than a DataSet.
        ''' The parameter name IndividualInputParams is the element name sent.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/SkuAttributesIndividual", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SkuAttributesIndividual(ByVal IndividualInputParams As IndividualInputParams) As IndividualResultsClass
            ' Again one slot, holding the IndividualInputParams object. The reply converts to
            ' IndividualResultsClass, and the conversion throws InvalidCastException if the
            ' decoded object is of another type.
            Dim results() As Object = Me.Invoke("SkuAttributesIndividual", New Object() {IndividualInputParams})
            ' A missing result comes back as Nothing, not as an empty IndividualResultsClass.
            Return CType(results(0),IndividualResultsClass)
        End Function
        
        Public Overloads Sub SkuAttributesIndividualAsync(ByVal IndividualInputParams As IndividualInputParams)
            Me.SkuAttributesIndividualAsync(IndividualInputParams, Nothing)
        End Sub
        
        Public Overloads Sub SkuAttributesIndividualAsync(ByVal IndividualInputParams As IndividualInputParams, ByVal userState As Object)
            If (Me.SkuAttributesIndividualOperationCompleted Is Nothing) Then
                Me.SkuAttributesIndividualOperationCompleted = AddressOf Me.OnSkuAttributesIndividualOperationCompleted
            End If
            Me.InvokeAsync("SkuAttributesIndividual", New Object() {IndividualInputParams}, Me.SkuAttributesIndividualOperationCompleted, userState)
        End Sub
        
        Private Sub OnSkuAttributesIndividualOperationCompleted(ByVal arg As Object)
            If (Not (Me.SkuAttributesIndividualCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SkuAttributesIndividualCompleted(Me, New SkuAttributesIndividualCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The order here is Country, Licenceplate, State, while VehicleByLicencePlateA sends
        ''' State, Country, Licenceplate. All three are strings, so code switching between the two
        ''' calls must reorder the arguments by name. AcceptCharge is an Integer, not a Boolean.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleByLicencePlateMID", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleByLicencePlateMID(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Country As String, ByVal Licenceplate As String, ByVal State As String, ByVal AcceptCharge As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Slot map: Country 2, Licenceplate 3, State 4, AcceptCharge 5 and the caller strings
            ' 6 to 8. AcceptCharge is boxed as an Integer, so a value of 1 is sent as the number
            ' 1, not as a Boolean.
            Dim results() As Object = Me.Invoke("VehicleByLicencePlateMID", New Object() {UserId, AuthCode, Country, Licenceplate, State, AcceptCharge, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleByLicencePlateMIDAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Country As String, ByVal Licenceplate As String, ByVal State As String, ByVal AcceptCharge As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.VehicleByLicencePlateMIDAsync(UserId, AuthCode, Country, Licenceplate, State, AcceptCharge, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub VehicleByLicencePlateMIDAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Country As String, ByVal Licenceplate As String, ByVal State As String, ByVal AcceptCharge As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.VehicleByLicencePlateMIDOperationCompleted Is Nothing) Then
                Me.VehicleByLicencePlateMIDOperationCompleted = AddressOf Me.OnVehicleByLicencePlateMIDOperationCompleted
            End If
            Me.InvokeAsync("VehicleByLicencePlateMID", New Object() {UserId, AuthCode, Country, Licenceplate, State, AcceptCharge, CallingIP, UserCookie, UserAccount}, Me.VehicleByLicencePlateMIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleByLicencePlateMIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleByLicencePlateMIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleByLicencePlateMIDCompleted(Me, New VehicleByLicencePlateMIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This has neither Country nor State, so Licenceplate follows AuthCode directly.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleByLicencePlate", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleByLicencePlate(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Licenceplate As String, ByVal AcceptCharge As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Seven slots: Licenceplate 2, AcceptCharge 3 and the caller strings 4 to 6. Code
            ' moving from VehicleByLicencePlateMID must drop Country and State and shift the rest
            ' down by two.
            Dim results() As Object = Me.Invoke("VehicleByLicencePlate", New Object() {UserId, AuthCode, Licenceplate, AcceptCharge, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleByLicencePlateAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Licenceplate As String, ByVal AcceptCharge As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.VehicleByLicencePlateAsync(UserId, AuthCode, Licenceplate, AcceptCharge, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub VehicleByLicencePlateAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Licenceplate As String, ByVal AcceptCharge As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.VehicleByLicencePlateOperationCompleted Is Nothing) Then
                Me.VehicleByLicencePlateOperationCompleted = AddressOf Me.OnVehicleByLicencePlateOperationCompleted
            End If
            Me.InvokeAsync("VehicleByLicencePlate", New Object() {UserId, AuthCode, Licenceplate, AcceptCharge, CallingIP, UserCookie, UserAccount}, Me.VehicleByLicencePlateOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleByLicencePlateOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleByLicencePlateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleByLicencePlateCompleted(Me, New VehicleByLicencePlateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This returns a Boolean and takes UserAccount, but not CallingIP or UserCookie.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleByLicencePlateApermission", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleByLicencePlateApermission(ByVal UserId As Integer, ByVal AuthCode As String, ByVal UserAccount As String) As Boolean
            ' Three slots, with UserAccount in slot 2, the place where most operations here put
            ' their first operation-specific argument.
            Dim results() As Object = Me.Invoke("VehicleByLicencePlateApermission", New Object() {UserId, AuthCode, UserAccount})
            ' CType from Object to Boolean converts rather than only unboxing, so a Nothing in
            ' results(0) would come back as False. A False from this function does not by itself
            ' show that the reply held a value.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub VehicleByLicencePlateApermissionAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal UserAccount As String)
            Me.VehicleByLicencePlateApermissionAsync(UserId, AuthCode, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub VehicleByLicencePlateApermissionAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.VehicleByLicencePlateApermissionOperationCompleted Is Nothing) Then
                Me.VehicleByLicencePlateApermissionOperationCompleted = AddressOf Me.OnVehicleByLicencePlateApermissionOperationCompleted
            End If
            Me.InvokeAsync("VehicleByLicencePlateApermission", New Object() {UserId, AuthCode, UserAccount}, Me.VehicleByLicencePlateApermissionOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleByLicencePlateApermissionOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleByLicencePlateApermissionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleByLicencePlateApermissionCompleted(Me, New VehicleByLicencePlateApermissionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' State comes first of the three location strings here. Compare VehicleByLicencePlateMID
        ''' before copying arguments between the two.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleByLicencePlateA", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleByLicencePlateA(ByVal UserId As Integer, ByVal AuthCode As String, ByVal State As String, ByVal Country As String, ByVal Licenceplate As String, ByVal AcceptCharge As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Slot map: State 2, Country 3, Licenceplate 4, AcceptCharge 5 and the caller strings
            ' 6 to 8. Compared with VehicleByLicencePlateMID, only AcceptCharge and the caller
            ' strings keep their slots.
            Dim results() As Object = Me.Invoke("VehicleByLicencePlateA", New Object() {UserId, AuthCode, State, Country, Licenceplate, AcceptCharge, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleByLicencePlateAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal State As String, ByVal Country As String, ByVal Licenceplate As String, ByVal AcceptCharge As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.VehicleByLicencePlateAAsync(UserId, AuthCode, State, Country, Licenceplate, AcceptCharge, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub VehicleByLicencePlateAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal State As String, ByVal Country As String, ByVal Licenceplate As String, ByVal AcceptCharge As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.VehicleByLicencePlateAOperationCompleted Is Nothing) Then
                Me.VehicleByLicencePlateAOperationCompleted = AddressOf Me.OnVehicleByLicencePlateAOperationCompleted
            End If
            Me.InvokeAsync("VehicleByLicencePlateA", New Object() {UserId, AuthCode, State, Country, Licenceplate, AcceptCharge, CallingIP, UserCookie, UserAccount}, Me.VehicleByLicencePlateAOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleByLicencePlateAOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleByLicencePlateACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleByLicencePlateACompleted(Me, New VehicleByLicencePlateACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' userid is a Long and spelt in lowercase, unlike the Integer UserId of every other
        ''' operation. XML element names are case-sensitive, so the lowercase name must stay. An
        ''' Integer UserId widens to Long without a cast. The reply is an Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/SaveRegistration", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveRegistration(ByVal userid As Long, ByVal AuthCode As String, ByVal RegistrationPlate As String, ByVal State As String, ByVal VID As Integer) As Integer
            ' Five slots: userid as a Long at 0, then AuthCode, RegistrationPlate and State, and
            ' the Integer VID at 4.
            Dim results() As Object = Me.Invoke("SaveRegistration", New Object() {userid, AuthCode, RegistrationPlate, State, VID})
            ' As with the Boolean replies, CType to Integer turns a Nothing in results(0) into 0
            ' rather than throwing, so 0 cannot be told apart from an absent value at this point.
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub SaveRegistrationAsync(ByVal userid As Long, ByVal AuthCode As String, ByVal RegistrationPlate As String, ByVal State As String, ByVal VID As Integer)
            Me.SaveRegistrationAsync(userid, AuthCode, RegistrationPlate, State, VID, Nothing)
        End Sub
        
        ''' <summary>
        ''' The Long userid is carried into the argument array unchanged, so the Async form sends
        ''' the same lowercase element as the blocking call.
        ''' </summary>
        Public Overloads Sub SaveRegistrationAsync(ByVal userid As Long, ByVal AuthCode As String, ByVal RegistrationPlate As String, ByVal State As String, ByVal VID As Integer, ByVal userState As Object)
            If (Me.SaveRegistrationOperationCompleted Is Nothing) Then
                Me.SaveRegistrationOperationCompleted = AddressOf Me.OnSaveRegistrationOperationCompleted
            End If
            Me.InvokeAsync("SaveRegistration", New Object() {userid, AuthCode, RegistrationPlate, State, VID}, Me.SaveRegistrationOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveRegistrationOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveRegistrationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveRegistrationCompleted(Me, New SaveRegistrationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This sends eighteen arguments. ResultType, an Integer, comes last, after the three
        ''' caller strings rather than before them. year, cc and engineCode keep their lowercase
        ''' element names.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleQueryD", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleQueryD(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VIN As String, ByVal Make As String, ByVal Model As String, ByVal SubModel As String, ByVal year As String, ByVal cc As String, ByVal engineCode As String, ByVal Chassis As String, ByVal Series As String, ByVal Body As String, ByVal Fuel As String, ByVal ProfileCountry As String, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal ResultType As Integer) As System.Data.DataSet
            ' Slot map: VIN at 2 through ProfileCountry at 13, the caller strings at 14 to 16, and
            ' ResultType at 17.
            Dim results() As Object = Me.Invoke("VehicleQueryD", New Object() {UserId, AuthCode, VIN, Make, Model, SubModel, year, cc, engineCode, Chassis, Series, Body, Fuel, ProfileCountry, CallingIp, UserCookie, UserAccount, ResultType})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleQueryDAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VIN As String, ByVal Make As String, ByVal Model As String, ByVal SubModel As String, ByVal year As String, ByVal cc As String, ByVal engineCode As String, ByVal Chassis As String, ByVal Series As String, ByVal Body As String, ByVal Fuel As String, ByVal ProfileCountry As String, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal ResultType As Integer)
            ' Under Option Strict Off, moving ResultType into one of the string slots of this
            ' forwarding call would still compile, with the number turned into text, so the order
            ' here has to be checked by eye.
            Me.VehicleQueryDAsync(UserId, AuthCode, VIN, Make, Model, SubModel, year, cc, engineCode, Chassis, Series, Body, Fuel, ProfileCountry, CallingIp, UserCookie, UserAccount, ResultType, Nothing)
        End Sub
        
        Public Overloads Sub VehicleQueryDAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VIN As String, ByVal Make As String, ByVal Model As String, ByVal SubModel As String, ByVal year As String, ByVal cc As String, ByVal engineCode As String, ByVal Chassis As String, ByVal Series As String, ByVal Body As String, ByVal Fuel As String, ByVal ProfileCountry As String, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal ResultType As Integer, ByVal userState As Object)
            If (Me.VehicleQueryDOperationCompleted Is Nothing) Then
                Me.VehicleQueryDOperationCompleted = AddressOf Me.OnVehicleQueryDOperationCompleted
            End If
            Me.InvokeAsync("VehicleQueryD", New Object() {UserId, AuthCode, VIN, Make, Model, SubModel, year, cc, engineCode, Chassis, Series, Body, Fuel, ProfileCountry, CallingIp, UserCookie, UserAccount, ResultType}, Me.VehicleQueryDOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleQueryDOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleQueryDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleQueryDCompleted(Me, New VehicleQueryDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The caller strings come in the order UserAccount, UserCookie, CallingIp, the reverse of
        ''' the other operations, and VehicleID is last. An argument list copied from another call
        ''' compiles but sends the account where the address is expected.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VIDtoMID", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VIDtoMID(ByVal UserId As Integer, ByVal AuthCode As String, ByVal UserAccount As String, ByVal UserCookie As String, ByVal CallingIp As String, ByVal VehicleID As Integer) As System.Data.DataSet
            ' Slot map: UserAccount 2, UserCookie 3, CallingIp 4, VehicleID 5. In VehicleInfoC the
            ' same kinds of value sit at VehicleId 2, CallingIP 3, UserCookie 4 and UserAccount 5.
            Dim results() As Object = Me.Invoke("VIDtoMID", New Object() {UserId, AuthCode, UserAccount, UserCookie, CallingIp, VehicleID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VIDtoMIDAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal UserAccount As String, ByVal UserCookie As String, ByVal CallingIp As String, ByVal VehicleID As Integer)
            Me.VIDtoMIDAsync(UserId, AuthCode, UserAccount, UserCookie, CallingIp, VehicleID, Nothing)
        End Sub
        
        ''' <summary>
        ''' The Async form keeps the same reversed order of caller strings, with userState added
        ''' after VehicleID.
        ''' </summary>
        Public Overloads Sub VIDtoMIDAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal UserAccount As String, ByVal UserCookie As String, ByVal CallingIp As String, ByVal VehicleID As Integer, ByVal userState As Object)
            If (Me.VIDtoMIDOperationCompleted Is Nothing) Then
                Me.VIDtoMIDOperationCompleted = AddressOf Me.OnVIDtoMIDOperationCompleted
            End If
            Me.InvokeAsync("VIDtoMID", New Object() {UserId, AuthCode, UserAccount, UserCookie, CallingIp, VehicleID}, Me.VIDtoMIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnVIDtoMIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.VIDtoMIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VIDtoMIDCompleted(Me, New VIDtoMIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The base CancelAsync is Protected, and this Shadows wrapper makes it callable from
        ''' outside. Pass the same userState object given to the Async call you want to stop. Calls
        ''' started through the overloads without a userState were given Nothing and cannot be
        ''' singled out.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Naming MyBase sends this call to the base implementation and does not recurse into
            ' this Shadows method.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Called from the constructor with the new endpoint, and from the Url setter with both the
        ''' old and the new endpoint; its answer alone decides whether default credentials are
        ''' switched on at construction or cleared on a move.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing url returns False here, before the Uri constructor runs, so Nothing never
            ' causes an exception.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw UriFormatException here,
            ' and nothing in this class catches it. A bad endpoint setting therefore fails while
            ' the client is being built.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both tests must hold. A high port on another host, or localhost on a low port,
            ' returns False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' This is reached for any parsed URL that fails either test, such as a remote host on
            ' port 8080.
            Return false
        End Function
    End Class
    
End Namespace
