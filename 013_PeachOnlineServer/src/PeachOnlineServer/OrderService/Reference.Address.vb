' Defines the data shapes for the address, store location, customer membership and payment
' sections of an order-creation request, which XmlSerializer maps to and from XML in one target
' namespace. Each class keeps one private field per XML element. It exposes that field through a
' property whose setter stores the value and then calls the class's own RaisePropertyChanged with
' the property name, so any bound listener hears about every assignment. The payment section nests
' an Address as its billing address, and that is the only link between these classes. The Order
' values on each property, not the order of declaration, fix the element sequence on the wire.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Xml.Serialization

Namespace PeachOnlineServer.OrderService

    ''' <summary>
    ''' This is a named schema type (it has no AnonymousType flag), and here
    ''' OrderCreateRequestHeaderPaymentInfo.BillingAddress refers to it. DebuggerStepThrough makes
    ''' the debugger step over its accessors. DesignerCategory "code" makes the IDE open the file as
    ''' code rather than in a designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class Address
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Backing fields hold raw values and start as Nothing. On write, XmlSerializer leaves out
        ''' the element for any string still Nothing, while an empty string is written as an empty
        ''' element.
        ''' </summary>
        Private titleField As String

        Private firstNameField As String

        Private middleNameField As String

        Private lastNameField As String

        Private companyField As String

        Private emailField As String

        Private buildingNumberField As String

        Private buildingNameField As String

        Private streetNumberField As String

        Private streetNameField As String

        Private countyOrSuburbField As String

        Private cityField As String

        Private stateField As String

        Private postCodeField As String

        Private districtField As String

        Private phone1Field As String

        Private phone2Field As String

        Private countryField As String

        ''' <summary>
        ''' Unqualified form writes this child element with no namespace, even though the type sits
        ''' in a namespace. Order 0 puts it first. No element name is given, so the property name is
        ''' the XML element name, and renaming the property changes the wire format.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property Title() As String
            Get
                Return Me.titleField
            End Get
            Set
                ' The field is assigned before the event fires, so a handler reading Title sees
                ' the new value.
                Me.titleField = value
                ' There is no equality check, so assigning the same value again still raises
                ' PropertyChanged.
                Me.RaisePropertyChanged("Title")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
                Me.RaisePropertyChanged("FirstName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property MiddleName() As String
            Get
                Return Me.middleNameField
            End Get
            Set
                Me.middleNameField = value
                Me.RaisePropertyChanged("MiddleName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property Company() As String
            Get
                Return Me.companyField
            End Get
            Set
                Me.companyField = value
                Me.RaisePropertyChanged("Company")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property Email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
                Me.RaisePropertyChanged("Email")
            End Set
        End Property

        ''' <summary>
        ''' Building and street numbers are text, so values such as "12A" or "4-6" pass through
        ''' unchanged in both directions.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property BuildingNumber() As String
            Get
                Return Me.buildingNumberField
            End Get
            Set
                Me.buildingNumberField = value
                Me.RaisePropertyChanged("BuildingNumber")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property BuildingName() As String
            Get
                Return Me.buildingNameField
            End Get
            Set
                Me.buildingNameField = value
                Me.RaisePropertyChanged("BuildingName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
        Public Property StreetNumber() As String
            Get
                Return Me.streetNumberField
            End Get
            Set
                Me.streetNumberField = value
                Me.RaisePropertyChanged("StreetNumber")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9)>  _
        Public Property StreetName() As String
            Get
                Return Me.streetNameField
            End Get
            Set
                Me.streetNameField = value
                Me.RaisePropertyChanged("StreetName")
            End Set
        End Property

        ''' <summary>
        ''' The numbers run 0 through 17 with no gaps. XmlSerializer emits elements in ascending
        ''' Order, so a new element needs a number that places it where the schema's sequence
        ''' expects it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=10)>  _
        Public Property CountyOrSuburb() As String
            Get
                Return Me.countyOrSuburbField
            End Get
            Set
                Me.countyOrSuburbField = value
                Me.RaisePropertyChanged("CountyOrSuburb")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=11)>  _
        Public Property City() As String
            Get
                Return Me.cityField
            End Get
            Set
                Me.cityField = value
                Me.RaisePropertyChanged("City")
            End Set
        End Property

        ''' <summary>
        ''' The string passed here must match the property name exactly. Binding frameworks compare
        ''' it to decide which value to refresh, so a mismatch would stop updates without any error.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=12)>  _
        Public Property State() As String
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
                Me.RaisePropertyChanged("State")
            End Set
        End Property

        ''' <summary>
        ''' Kept as text, so leading zeros and letters in a code survive a round trip. A numeric
        ''' type would drop or reject them.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=13)>  _
        Public Property PostCode() As String
            Get
                Return Me.postCodeField
            End Get
            Set
                Me.postCodeField = value
                Me.RaisePropertyChanged("PostCode")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=14)>  _
        Public Property District() As String
            Get
                Return Me.districtField
            End Get
            Set
                Me.districtField = value
                Me.RaisePropertyChanged("District")
            End Set
        End Property

        ''' <summary>
        ''' Phone1 and Phone2 are independent elements at Order 15 and 16. Either may be Nothing,
        ''' and it is then omitted from the output.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=15)>  _
        Public Property Phone1() As String
            Get
                Return Me.phone1Field
            End Get
            Set
                Me.phone1Field = value
                Me.RaisePropertyChanged("Phone1")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=16)>  _
        Public Property Phone2() As String
            Get
                Return Me.phone2Field
            End Get
            Set
                Me.phone2Field = value
                Me.RaisePropertyChanged("Phone2")
            End Set
        End Property

        ''' <summary>
        ''' Once any member of a class carries an Order, XmlSerializer requires every serialized
        ''' member of that class to carry one. A new property added without an Order makes
        ''' serializer construction fail.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=17)>  _
        Public Property Country() As String
            Get
                Return Me.countryField
            End Get
            Set
                Me.countryField = value
                Me.RaisePropertyChanged("Country")
            End Set
        End Property

        ''' <summary>
        ''' Declared with Implements so the class satisfies INotifyPropertyChanged. With no
        ''' subscriber, RaiseEvent does nothing, so setters cost little when nothing is bound.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected, so a derived class can signal its own properties the same way. Handlers run
        ''' synchronously on the setting thread. If a handler throws, the exception leaves the
        ''' setter after the field has already changed.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' AnonymousType true means the schema defines this shape inline inside its parent element
    ''' rather than as a named type. The class name therefore matters only on the code side, not in
    ''' the XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class OrderCreateRequestHeaderStoreLocation
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' The store identifier is a string, so leading zeros or letters in it are kept as given.
        ''' </summary>
        Private storeIdField As String

        Private stateField As String

        Private countryField As String

        Private supplyLocationField As String

        ''' <summary>
        ''' Order numbering starts again at 0 for each class, because XmlSerializer orders members
        ''' only within their own declaring type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property StoreId() As String
            Get
                Return Me.storeIdField
            End Get
            Set
                Me.storeIdField = value
                Me.RaisePropertyChanged("StoreId")
            End Set
        End Property

        ''' <summary>
        ''' This State shares its name with Address.State but is a separate field on a separate
        ''' class; setting one never touches the other.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property State() As String
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
                Me.RaisePropertyChanged("State")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property Country() As String
            Get
                Return Me.countryField
            End Get
            Set
                Me.countryField = value
                Me.RaisePropertyChanged("Country")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property SupplyLocation() As String
            Get
                Return Me.supplyLocationField
            End Get
            Set
                Me.supplyLocationField = value
                Me.RaisePropertyChanged("SupplyLocation")
            End Set
        End Property

        ''' <summary>
        ''' Each class declares its own event and raiser, so subscribing to one section never
        ''' reports changes in another.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The same pattern as in Address: every setter in this class funnels through here with its
        ''' own property name.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Holds three membership card elements, again as an inline schema type. All three are strings,
    ''' and nothing here checks their format or length.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class OrderCreateRequestHeaderCustomerMembership
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private cardTypeField As String

        Private cardIdField As String

        Private cardNumberField As String

        ''' <summary>
        ''' If CardType is left as Nothing, its element disappears while the others are still
        ''' written. The receiving side may then see a card number with no type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property CardType() As String
            Get
                Return Me.cardTypeField
            End Get
            Set
                Me.cardTypeField = value
                Me.RaisePropertyChanged("CardType")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property CardId() As String
            Get
                Return Me.cardIdField
            End Get
            Set
                Me.cardIdField = value
                Me.RaisePropertyChanged("CardId")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property CardNumber() As String
            Get
                Return Me.cardNumberField
            End Get
            Set
                Me.cardNumberField = value
                Me.RaisePropertyChanged("CardNumber")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' This is the largest section. It has fifteen elements in Order 0 to 14: thirteen strings, a
    ''' nested Address and a Date. Values are carried exactly as assigned, and no amount, count or
    ''' identifier is parsed or validated in this class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class OrderCreateRequestHeaderPaymentInfo
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private paymentModeField As String

        Private authStatusField As String

        Private gateWayField As String

        ''' <summary>
        ''' FailedAttempts is a string, so a value such as "3" goes out verbatim. Any counting or
        ''' comparison must parse it first.
        ''' </summary>
        Private failedAttemptsField As String

        Private paymentAuthTokenField As String

        ''' <summary>
        ''' AmountCaptured is also text, for example "125.50". Its decimal separator and precision
        ''' are whatever the caller wrote, with no culture conversion applied here.
        ''' </summary>
        Private amountCapturedField As String

        ''' <summary>
        ''' Holds a reference to an Address. Edits to that Address's own properties raise
        ''' PropertyChanged on the Address, not here, so listeners on this object only hear when the
        ''' whole reference is replaced.
        ''' </summary>
        Private billingAddressField As Address

        ''' <summary>
        ''' Date is a value type and can never be Nothing. If never set, it stays at Date.MinValue
        ''' and is still written, because XmlSerializer always emits value-type elements that have
        ''' no matching specified flag.
        ''' </summary>
        Private paymentDateField As Date

        Private cardDetailsField As String

        Private cardTypeField As String

        Private authIdField As String

        Private sTANField As String

        Private rRNField As String

        Private merchantIDField As String

        Private terminalIDField As String

        ''' <summary>
        ''' PaymentMode, AuthStatus and GateWay are free text. This class enforces no list of
        ''' allowed values, so checking them is left to whichever side reads the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property PaymentMode() As String
            Get
                Return Me.paymentModeField
            End Get
            Set
                Me.paymentModeField = value
                Me.RaisePropertyChanged("PaymentMode")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property AuthStatus() As String
            Get
                Return Me.authStatusField
            End Get
            Set
                Me.authStatusField = value
                Me.RaisePropertyChanged("AuthStatus")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property GateWay() As String
            Get
                Return Me.gateWayField
            End Get
            Set
                Me.gateWayField = value
                Me.RaisePropertyChanged("GateWay")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property FailedAttempts() As String
            Get
                Return Me.failedAttemptsField
            End Get
            Set
                Me.failedAttemptsField = value
                Me.RaisePropertyChanged("FailedAttempts")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property PaymentAuthToken() As String
            Get
                Return Me.paymentAuthTokenField
            End Get
            Set
                Me.paymentAuthTokenField = value
                Me.RaisePropertyChanged("PaymentAuthToken")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property AmountCaptured() As String
            Get
                Return Me.amountCapturedField
            End Get
            Set
                Me.amountCapturedField = value
                Me.RaisePropertyChanged("AmountCaptured")
            End Set
        End Property

        ''' <summary>
        ''' The BillingAddress element itself is unqualified and placed at Order 6. Its children
        ''' follow the Address class's own attributes and its Order 0 to 17 sequence nested inside
        ''' it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property BillingAddress() As Address
            Get
                Return Me.billingAddressField
            End Get
            Set
                Me.billingAddressField = value
                Me.RaisePropertyChanged("BillingAddress")
            End Set
        End Property

        ''' <summary>
        ''' Written as xs:dateTime. The Kind of the assigned Date decides the text: a UTC value ends
        ''' in Z, a local value carries an offset, and an unspecified value carries neither.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property PaymentDate() As Date
            Get
                Return Me.paymentDateField
            End Get
            Set
                Me.paymentDateField = value
                Me.RaisePropertyChanged("PaymentDate")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
        Public Property CardDetails() As String
            Get
                Return Me.cardDetailsField
            End Get
            Set
                Me.cardDetailsField = value
                Me.RaisePropertyChanged("CardDetails")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9)>  _
        Public Property CardType() As String
            Get
                Return Me.cardTypeField
            End Get
            Set
                Me.cardTypeField = value
                Me.RaisePropertyChanged("CardType")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=10)>  _
        Public Property AuthId() As String
            Get
                Return Me.authIdField
            End Get
            Set
                Me.authIdField = value
                Me.RaisePropertyChanged("AuthId")
            End Set
        End Property

        ''' <summary>
        ''' Property names serve verbatim as element names, and XML names are case-sensitive. The
        ''' capitals in STAN, RRN, MerchantID and TerminalID must therefore match the schema
        ''' exactly.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=11)>  _
        Public Property STAN() As String
            Get
                Return Me.sTANField
            End Get
            Set
                Me.sTANField = value
                Me.RaisePropertyChanged("STAN")
            End Set
        End Property

        ''' <summary>
        ''' The backing field rRNField differs from the property only in the case of its first
        ''' letter. The setter must keep writing this field and passing "RRN", or the getter and the
        ''' event would disagree.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=12)>  _
        Public Property RRN() As String
            Get
                Return Me.rRNField
            End Get
            Set
                Me.rRNField = value
                Me.RaisePropertyChanged("RRN")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=13)>  _
        Public Property MerchantID() As String
            Get
                Return Me.merchantIDField
            End Get
            Set
                Me.merchantIDField = value
                Me.RaisePropertyChanged("MerchantID")
            End Set
        End Property

        ''' <summary>
        ''' TerminalID at Order 14 is the last element, so it is written after MerchantID. A new
        ''' payment element would take Order 15 or shift these numbers.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=14)>  _
        Public Property TerminalID() As String
            Get
                Return Me.terminalIDField
            End Get
            Set
                Me.terminalIDField = value
                Me.RaisePropertyChanged("TerminalID")
            End Set
        End Property

        ''' <summary>
        ''' Subscribers to this event hear about top-level changes only, including a replaced
        ''' BillingAddress or a new PaymentDate, but not edits inside the nested Address.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The last raiser in the file and identical to the others. A change to how events are
        ''' raised has to be repeated in each class, because none shares a base class beyond Object.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
