' Defines the XML shape of an order-creation request for System.Xml.Serialization.
' OrderCreateRequest holds one Header object and a Body array of order lines. The header nests
' related-order references, delivery, store, payment, discount and total data, and PriceInfo with
' its BasisOfPriceCalc child carries monetary amounts and the basis they were priced on. On
' serialization the serializer reads each object's public properties in their Order sequence and
' writes child elements unqualified, and on deserialization it calls the same setters. Values live
' in private backing fields, and every setter raises PropertyChanged with its own property name,
' so listeners also see assignments made by the deserializer.
Namespace PeachOnlineServer.OrderService

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1"& _ 
        "", AnonymousType:=true)>  _
    Public Class OrderCreateRequest
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Stays Nothing until assigned, and a Nothing header produces no Header element at all
        ''' rather than an empty one.
        ''' </summary>
        Private headerField As OrderCreateRequestHeader
        
        ''' <summary>
        ''' Holds the array reference itself, so editing an element of an array already assigned
        ''' raises no PropertyChanged; only replacing the whole array notifies.
        ''' </summary>
        Private bodyField() As OrderCreateRequestOrderLines
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property Header() As OrderCreateRequestHeader
            Get
                Return Me.headerField
            End Get
            Set
                ' The value is stored before notification, so a handler that reads Header inside
                ' the event sees the new value, not the old one.
                Me.headerField = value
                ' There is no comparison with the previous value, so assigning the same header
                ' object again still notifies listeners.
                Me.RaisePropertyChanged("Header")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1),  _
         System.Xml.Serialization.XmlArrayItemAttribute("OrderLines", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Body() As OrderCreateRequestOrderLines()
            Get
                ' The XmlArray and XmlArrayItem attributes make the serializer write one Body
                ' wrapper element with an OrderLines child per array entry; because IsNullable is
                ' false, Nothing entries are skipped rather than written as nil elements.
                Return Me.bodyField
            End Get
            Set
                ' A zero-length array and Nothing are both accepted as given; no minimum number of
                ' order lines is enforced here.
                Me.bodyField = value
                Me.RaisePropertyChanged("Body")
            End Set
        End Property
        
        ''' <summary>
        ''' In Visual Basic, RaiseEvent does nothing when no handler is attached, so objects that
        ''' are built and serialized without listeners work without any subscription.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so that a derived class can notify for members it adds; the name string
        ''' reaches listeners exactly as passed, with no check that such a property exists.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Passes Me as sender and a new PropertyChangedEventArgs on each call; handlers run
            ' synchronously before the setter returns.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1"& _ 
        "", AnonymousType:=true)>  _
    Public Class OrderCreateRequestHeader
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' String backing fields stay Nothing until set, and a Nothing string omits its element
        ''' from the output instead of writing an empty one.
        ''' </summary>
        Private custUniqueIDField As String
        
        Private orderSourceField As String
        
        Private custACEAcctNoField As String
        
        Private custSuffixField As String
        
        Private custCompanyField As String
        
        Private custDivField As String
        
        Private custIDField As String
        
        Private custRefOrderNoField As String
        
        ''' <summary>
        ''' Each entry pairs a number with a type; see the property below for how repeated entries
        ''' are laid out.
        ''' </summary>
        Private relatedOrderNosField() As OrderCreateRequestHeaderRelatedOrderNos
        
        ''' <summary>
        ''' Date is a value type, so this field is never Nothing. An OrderDateTime that was never
        ''' set is still written, with the Date minimum value, because the class offers no Specified
        ''' flag to suppress it.
        ''' </summary>
        Private orderDateTimeField As Date
        
        Private deliveryModeField As String
        
        Private deliveryAddressField As Address
        
        Private storeLocationField As OrderCreateRequestHeaderStoreLocation
        
        ''' <summary>
        ''' The four comment fields are independent strings written in sequence as Order 13 to 16;
        ''' no length or content limit is applied to any of them.
        ''' </summary>
        Private custOrdComment1Field As String
        
        Private custOrdComment2Field As String
        
        Private custOrdComment3Field As String
        
        Private custOrdComment4Field As String
        
        ''' <summary>
        ''' MiscCharges, PaymentInfo, TotalDiscounts and TotalPromotions are arrays written as
        ''' repeated sibling elements named after the property. An empty array and Nothing both
        ''' produce no elements.
        ''' </summary>
        Private miscChargesField() As MiscellaneousCharges
        
        Private customerMembershipField As OrderCreateRequestHeaderCustomerMembership
        
        Private paymentInfoField() As OrderCreateRequestHeaderPaymentInfo
        
        Private totalDiscountsField() As Discount
        
        Private totalPromotionsField() As Promotion
        
        ''' <summary>
        ''' Last member of the header sequence, written after all the repeated discount and
        ''' promotion elements.
        ''' </summary>
        Private totalPriceInfoField As HeaderPriceInfo
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property CustUniqueID() As String
            Get
                ' Order values 0 to 22 fix the element sequence of the header. XmlSerializer
                ' rejects a type in which some serialized members have Order and others do not, so
                ' any added property needs its own Order number.
                Return Me.custUniqueIDField
            End Get
            Set
                Me.custUniqueIDField = value
                ' Like every setter in these classes, this one accepts any string, including
                ' Nothing or an empty string, with no validation.
                Me.RaisePropertyChanged("CustUniqueID")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property OrderSource() As String
            Get
                Return Me.orderSourceField
            End Get
            Set
                Me.orderSourceField = value
                Me.RaisePropertyChanged("OrderSource")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property CustACEAcctNo() As String
            Get
                Return Me.custACEAcctNoField
            End Get
            Set
                ' Stored exactly as given; no trimming, padding or format check is applied.
                Me.custACEAcctNoField = value
                Me.RaisePropertyChanged("CustACEAcctNo")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property CustSuffix() As String
            Get
                Return Me.custSuffixField
            End Get
            Set
                Me.custSuffixField = value
                Me.RaisePropertyChanged("CustSuffix")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property CustCompany() As String
            Get
                Return Me.custCompanyField
            End Get
            Set
                Me.custCompanyField = value
                Me.RaisePropertyChanged("CustCompany")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property CustDiv() As String
            Get
                Return Me.custDivField
            End Get
            Set
                Me.custDivField = value
                Me.RaisePropertyChanged("CustDiv")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property CustID() As String
            Get
                Return Me.custIDField
            End Get
            Set
                Me.custIDField = value
                Me.RaisePropertyChanged("CustID")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property CustRefOrderNo() As String
            Get
                Return Me.custRefOrderNoField
            End Get
            Set
                ' Customer-side reference held as free text, with no uniqueness check against
                ' other requests.
                Me.custRefOrderNoField = value
                Me.RaisePropertyChanged("CustRefOrderNo")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("RelatedOrderNos", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
        Public Property RelatedOrderNos() As OrderCreateRequestHeaderRelatedOrderNos()
            Get
                ' Returns the stored array, so a caller that changes an entry in place alters the
                ' serialized output without any PropertyChanged on the header.
                Return Me.relatedOrderNosField
            End Get
            Set
                ' Because this uses XmlElement rather than XmlArray, each entry becomes a
                ' RelatedOrderNos element directly inside Header, with no wrapper; two entries
                ' give two sibling elements.
                Me.relatedOrderNosField = value
                Me.RaisePropertyChanged("RelatedOrderNos")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9)>  _
        Public Property OrderDateTime() As Date
            Get
                ' An unset value reads back as the Date minimum rather than Nothing, so code
                ' testing for a missing date must compare against that value.
                Return Me.orderDateTimeField
            End Get
            Set
                ' The Kind of the Date is kept as given, and XmlSerializer writes the zone part of
                ' the text according to that Kind, so a Local and a Utc value with the same clock
                ' time produce different XML.
                Me.orderDateTimeField = value
                Me.RaisePropertyChanged("OrderDateTime")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=10)>  _
        Public Property DeliveryMode() As String
            Get
                Return Me.deliveryModeField
            End Get
            Set
                ' Any string is accepted; nothing here links the chosen mode to whether
                ' DeliveryAddress or StoreLocation is filled.
                Me.deliveryModeField = value
                Me.RaisePropertyChanged("DeliveryMode")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=11)>  _
        Public Property DeliveryAddress() As Address
            Get
                Return Me.deliveryAddressField
            End Get
            Set
                ' Order 11 places this element after DeliveryMode and before StoreLocation; when
                ' left Nothing, the element is omitted.
                Me.deliveryAddressField = value
                Me.RaisePropertyChanged("DeliveryAddress")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=12)>  _
        Public Property StoreLocation() As OrderCreateRequestHeaderStoreLocation
            Get
                Return Me.storeLocationField
            End Get
            Set
                ' May be set together with DeliveryAddress or on its own; the class enforces
                ' neither combination.
                Me.storeLocationField = value
                Me.RaisePropertyChanged("StoreLocation")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=13)>  _
        Public Property CustOrdComment1() As String
            Get
                Return Me.custOrdComment1Field
            End Get
            Set
                Me.custOrdComment1Field = value
                Me.RaisePropertyChanged("CustOrdComment1")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=14)>  _
        Public Property CustOrdComment2() As String
            Get
                Return Me.custOrdComment2Field
            End Get
            Set
                Me.custOrdComment2Field = value
                Me.RaisePropertyChanged("CustOrdComment2")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=15)>  _
        Public Property CustOrdComment3() As String
            Get
                Return Me.custOrdComment3Field
            End Get
            Set
                Me.custOrdComment3Field = value
                Me.RaisePropertyChanged("CustOrdComment3")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=16)>  _
        Public Property CustOrdComment4() As String
            Get
                Return Me.custOrdComment4Field
            End Get
            Set
                Me.custOrdComment4Field = value
                Me.RaisePropertyChanged("CustOrdComment4")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("MiscCharges", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=17)>  _
        Public Property MiscCharges() As MiscellaneousCharges()
            Get
                Return Me.miscChargesField
            End Get
            Set
                ' Replacing the array notifies; adding charges to an array already assigned does
                ' not.
                Me.miscChargesField = value
                Me.RaisePropertyChanged("MiscCharges")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=18)>  _
        Public Property CustomerMembership() As OrderCreateRequestHeaderCustomerMembership
            Get
                Return Me.customerMembershipField
            End Get
            Set
                Me.customerMembershipField = value
                Me.RaisePropertyChanged("CustomerMembership")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("PaymentInfo", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=19)>  _
        Public Property PaymentInfo() As OrderCreateRequestHeaderPaymentInfo()
            Get
                Return Me.paymentInfoField
            End Get
            Set
                ' Each payment entry becomes its own PaymentInfo element, in array order.
                Me.paymentInfoField = value
                Me.RaisePropertyChanged("PaymentInfo")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("TotalDiscounts", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=20)>  _
        Public Property TotalDiscounts() As Discount()
            Get
                Return Me.totalDiscountsField
            End Get
            Set
                ' Header-level discounts are kept apart from any per-line data in Body; no totals
                ' are derived from either.
                Me.totalDiscountsField = value
                Me.RaisePropertyChanged("TotalDiscounts")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("TotalPromotions", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=21)>  _
        Public Property TotalPromotions() As Promotion()
            Get
                Return Me.totalPromotionsField
            End Get
            Set
                ' Serialized after TotalDiscounts because of its higher Order value, one
                ' TotalPromotions element per entry.
                Me.totalPromotionsField = value
                Me.RaisePropertyChanged("TotalPromotions")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=22)>  _
        Public Property TotalPriceInfo() As HeaderPriceInfo
            Get
                Return Me.totalPriceInfoField
            End Get
            Set
                ' Whatever totals the caller assigns are written as given; nothing recomputes them
                ' from the order lines or charges.
                Me.totalPriceInfoField = value
                Me.RaisePropertyChanged("TotalPriceInfo")
            End Set
        End Property
        
        ''' <summary>
        ''' Listeners on the header are told only about header-level assignments, not about changes
        ''' inside nested objects such as DeliveryAddress.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same pattern as in the request class; each class carries its own copy rather than
        ''' sharing a base.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1"& _ 
        "", AnonymousType:=true)>  _
    Public Class OrderCreateRequestHeaderRelatedOrderNos
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Pairs a related order number with its type as two strings; neither is required, so an
        ''' entry with only one set is written with the other element omitted.
        ''' </summary>
        Private relatedOrderNoField As String
        
        Private relatedOrderNoTypeField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property RelatedOrderNo() As String
            Get
                Return Me.relatedOrderNoField
            End Get
            Set
                ' Any value is accepted, including a number identical to another entry in the same
                ' array.
                Me.relatedOrderNoField = value
                Me.RaisePropertyChanged("RelatedOrderNo")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property RelatedOrderNoType() As String
            Get
                Return Me.relatedOrderNoTypeField
            End Get
            Set
                ' The type is free text, with no fixed list of allowed values.
                Me.relatedOrderNoTypeField = value
                Me.RaisePropertyChanged("RelatedOrderNoType")
            End Set
        End Property
        
        ''' <summary>
        ''' An entry raises this only for its own two properties; the header is not notified when an
        ''' entry changes.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected hook for notifications from derived classes, passing the name through
        ''' unchanged.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class PriceInfo
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Unlike the other classes, PriceInfo has no AnonymousType flag and so maps to a named
        ''' schema type. Amounts are Double, so 0.1 plus 0.2 is stored as 0.30000000000000004 and
        ''' written with that precision.
        ''' </summary>
        Private unitPriceExcTaxField As Double
        
        Private unitTaxField As Double
        
        ''' <summary>
        ''' Nothing ties this to UnitPriceExcTax and UnitTax: setting those to 10 and 2 leaves this
        ''' field at 0 until the caller assigns 12 itself.
        ''' </summary>
        Private unitPriceIncTaxField As Double
        
        ''' <summary>
        ''' Totals are stored independently of the unit amounts; for 3 units at 10 the caller must
        ''' set 30 here, because the class multiplies nothing.
        ''' </summary>
        Private totalPriceExcTaxField As Double
        
        Private totalTaxField As Double
        
        Private totalPriceIncTaxField As Double
        
        ''' <summary>
        ''' Free text with no check against the amounts; a missing currency omits only this element.
        ''' </summary>
        Private currencyField As String
        
        ''' <summary>
        ''' When left Nothing, the BasisOfPriceCalc element is omitted while all six Double amounts
        ''' are still written, as 0 if never set.
        ''' </summary>
        Private basisOfPriceCalcField As PriceInfoBasisOfPriceCalc
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property UnitPriceExcTax() As Double
            Get
                Return Me.unitPriceExcTaxField
            End Get
            Set
                ' Negative values and zero are accepted alike; no range check is applied to any
                ' amount.
                Me.unitPriceExcTaxField = value
                Me.RaisePropertyChanged("UnitPriceExcTax")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property UnitTax() As Double
            Get
                Return Me.unitTaxField
            End Get
            Set
                Me.unitTaxField = value
                Me.RaisePropertyChanged("UnitTax")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property UnitPriceIncTax() As Double
            Get
                Return Me.unitPriceIncTaxField
            End Get
            Set
                Me.unitPriceIncTaxField = value
                Me.RaisePropertyChanged("UnitPriceIncTax")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property TotalPriceExcTax() As Double
            Get
                Return Me.totalPriceExcTaxField
            End Get
            Set
                ' Assigning a total notifies only for that total; no related unit or tax property
                ' is updated or notified.
                Me.totalPriceExcTaxField = value
                Me.RaisePropertyChanged("TotalPriceExcTax")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property TotalTax() As Double
            Get
                Return Me.totalTaxField
            End Get
            Set
                Me.totalTaxField = value
                Me.RaisePropertyChanged("TotalTax")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property TotalPriceIncTax() As Double
            Get
                Return Me.totalPriceIncTaxField
            End Get
            Set
                Me.totalPriceIncTaxField = value
                Me.RaisePropertyChanged("TotalPriceIncTax")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property Currency() As String
            Get
                Return Me.currencyField
            End Get
            Set
                Me.currencyField = value
                Me.RaisePropertyChanged("Currency")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property BasisOfPriceCalc() As PriceInfoBasisOfPriceCalc
            Get
                ' Returns the stored object; changing its properties later alters the output
                ' without raising PropertyChanged on this PriceInfo.
                Return Me.basisOfPriceCalcField
            End Get
            Set
                Me.basisOfPriceCalcField = value
                Me.RaisePropertyChanged("BasisOfPriceCalc")
            End Set
        End Property
        
        ''' <summary>
        ''' Raised once per setter call, with the changed property's name.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same notification pattern as the other classes, kept per class.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1"& _ 
        "", AnonymousType:=true)>  _
    Public Class PriceInfoBasisOfPriceCalc
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Six descriptive strings in Order 0 to 5 come before two Double amounts. The strings drop
        ''' out of the XML when Nothing; the amounts never do.
        ''' </summary>
        Private priceTypeField As String
        
        Private priceSubType1Field As String
        
        Private priceSubType2Field As String
        
        Private priceIdField As String
        
        Private priceSourceField As String
        
        Private priceHierarchyField As String
        
        ''' <summary>
        ''' A basis amount kept separate from the unit and total figures on PriceInfo; the two
        ''' classes never reconcile them.
        ''' </summary>
        Private priceAmountExcTaxField As Double
        
        ''' <summary>
        ''' An unset tax amount is written as 0, so a zero in the output does not show whether it
        ''' was ever assigned.
        ''' </summary>
        Private priceTaxAmountField As Double
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property PriceType() As String
            Get
                Return Me.priceTypeField
            End Get
            Set
                ' Any string is accepted; the class keeps no list of valid price types or
                ' subtypes.
                Me.priceTypeField = value
                Me.RaisePropertyChanged("PriceType")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property PriceSubType1() As String
            Get
                Return Me.priceSubType1Field
            End Get
            Set
                Me.priceSubType1Field = value
                Me.RaisePropertyChanged("PriceSubType1")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property PriceSubType2() As String
            Get
                Return Me.priceSubType2Field
            End Get
            Set
                Me.priceSubType2Field = value
                Me.RaisePropertyChanged("PriceSubType2")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property PriceId() As String
            Get
                Return Me.priceIdField
            End Get
            Set
                ' Stored as given, with no lookup or uniqueness check.
                Me.priceIdField = value
                Me.RaisePropertyChanged("PriceId")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property PriceSource() As String
            Get
                Return Me.priceSourceField
            End Get
            Set
                Me.priceSourceField = value
                Me.RaisePropertyChanged("PriceSource")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property PriceHierarchy() As String
            Get
                Return Me.priceHierarchyField
            End Get
            Set
                ' Held as a single string; the class does not parse it into levels.
                Me.priceHierarchyField = value
                Me.RaisePropertyChanged("PriceHierarchy")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property PriceAmountExcTax() As Double
            Get
                Return Me.priceAmountExcTaxField
            End Get
            Set
                ' Any Double is accepted, including 0 and negative values.
                Me.priceAmountExcTaxField = value
                Me.RaisePropertyChanged("PriceAmountExcTax")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property PriceTaxAmount() As Double
            Get
                Return Me.priceTaxAmountField
            End Get
            Set
                ' The last element in the sequence, written after PriceAmountExcTax because of its
                ' higher Order.
                Me.priceTaxAmountField = value
                Me.RaisePropertyChanged("PriceTaxAmount")
            End Set
        End Property
        
        ''' <summary>
        ''' Listeners here hear only about changes to the basis itself, not to the PriceInfo that
        ''' holds it.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The event is raised on the caller's thread before the setter returns.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
