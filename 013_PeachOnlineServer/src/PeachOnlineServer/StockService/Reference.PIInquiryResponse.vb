' Describes the XML shape of a price and inventory inquiry reply and the message envelopes around
' it, so that XmlSerializer and the WCF channel can turn a reply into objects and back.
' SubmitResponse carries one PIInquiryResponse. That object holds customer fields, an array of
' PIInquiryResponseItem lines and an array of PIInquiryResponseAltStore lines, while SubmitRequest
' carries the matching request object. Every data class keeps its values in private fields behind
' properties, and each setter stores the value first and then raises PropertyChanged with the
' property's name, so bound views see every change. The order of child elements on the wire is
' fixed by the Order arguments.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.ServiceModel


Namespace PeachOnlineServer.StockService

    ''' <summary>
    ''' Top-level reply body. AnonymousType means no named schema type stands behind it, so its
    ''' element is matched by the name and namespace given in SubmitResponse. Form Unqualified on
    ''' each member puts its child elements in no namespace, so only the outer element carries the
    ''' namespace shown here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.fenrovan.com/integration/midlayer/schema/ace/priceinventorycwp0105")>  _
    Public Class PIInquiryResponse
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Backing fields are read and written only through the properties below, so each change
        ''' goes through RaisePropertyChanged. Assigning a field directly inside the class would
        ''' skip the notification.
        ''' </summary>
        Private custUniqueIdField As String

        Private custAceAcctNoField As String

        Private custSuffixField As String

        Private custCompanyField As String

        Private custDivField As String

        Private inventoryInquiryField As String

        Private pricingInquiryField As String

        ''' <summary>
        ''' Stays Nothing until it is set or until deserialization finds an Items wrapper element,
        ''' so code that walks the lines should allow for Nothing as well as for an empty array.
        ''' </summary>
        Private itemsField() As PIInquiryResponseItem

        Private altStoresField() As PIInquiryResponseAltStore

        ''' <summary>
        ''' Order values 0 to 8 fix the element sequence. XmlSerializer requires that once one
        ''' member has an Order, every serialized member has one, so a new property here needs the
        ''' next number, 9, or building the serializer fails.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property CustUniqueId() As String
            Get
                Return Me.custUniqueIdField
            End Get
            Set(value As String)
                Me.custUniqueIdField = value
                Me.RaisePropertyChanged("CustUniqueId")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property CustAceAcctNo() As String
            Get
                Return Me.custAceAcctNoField
            End Get
            Set(value As String)
                Me.custAceAcctNoField = value
                Me.RaisePropertyChanged("CustAceAcctNo")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property CustSuffix() As String
            Get
                Return Me.custSuffixField
            End Get
            Set(value As String)
                Me.custSuffixField = value
                Me.RaisePropertyChanged("CustSuffix")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property CustCompany() As String
            Get
                Return Me.custCompanyField
            End Get
            Set(value As String)
                Me.custCompanyField = value
                Me.RaisePropertyChanged("CustCompany")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property CustDiv() As String
            Get
                Return Me.custDivField
            End Get
            Set(value As String)
                Me.custDivField = value
                Me.RaisePropertyChanged("CustDiv")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property InventoryInquiry() As String
            Get
                Return Me.inventoryInquiryField
            End Get
            Set(value As String)
                Me.inventoryInquiryField = value
                Me.RaisePropertyChanged("InventoryInquiry")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property PricingInquiry() As String
            Get
                Return Me.pricingInquiryField
            End Get
            Set(value As String)
                Me.pricingInquiryField = value
                Me.RaisePropertyChanged("PricingInquiry")
            End Set
        End Property

        ''' <summary>
        ''' Serialized as one Items wrapper element holding one Item element per array entry; two
        ''' lines give Items containing two Item children. IsNullable false means a Nothing entry is
        ''' left out instead of being written as an xsi:nil placeholder.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Items() As PIInquiryResponseItem()
            Get
                Return Me.itemsField
            End Get
            Set(value As PIInquiryResponseItem())
                Me.itemsField = value
                Me.RaisePropertyChanged("Items")
            End Set
        End Property

        ''' <summary>
        ''' Same array layout as Items, with an AltStores wrapper and one AltStore element per
        ''' entry. It sits after Items because of Order 8, so it is read and written after all item
        ''' lines.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8),  _
         System.Xml.Serialization.XmlArrayItemAttribute("AltStore", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property AltStores() As PIInquiryResponseAltStore()
            Get
                Return Me.altStoresField
            End Get
            Set(value As PIInquiryResponseAltStore())
                Me.altStoresField = value
                Me.RaisePropertyChanged("AltStores")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Called by every setter after the field is stored, so a handler that reads the property
        ''' sees the new value. It fires even when the new value equals the old one, and RaiseEvent
        ''' does nothing when no handler is attached. The name string must match the property name
        ''' exactly; if a property is renamed without changing its string, listeners wait for a name
        ''' that never arrives.
        ''' </summary>
        Protected Sub RaisePropertyChanged(propertyName As String)
            ' Me is passed as sender, so one handler can serve several response objects and tell
            ' them apart.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' One line of the reply for a single item. It holds the item's identity and requested
    ''' quantity, its price figures, flags, optional customer and deposit prices, store and DC stock
    ''' counts, and its own error flag and message. It uses the same namespace and
    ''' unqualified-element rules as PIInquiryResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.fenrovan.com/integration/midlayer/schema/ace/priceinventorycwp0105")>  _
    Public Class PIInquiryResponseItem
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private skuField As String

        Private requestQtyField As String

        Private storeIdField As String

        ''' <summary>
        ''' Decimal fields that have no Specified partner are always written, so a price that was
        ''' never set goes out as 0.
        ''' </summary>
        Private basePriceExcGSTField As Decimal

        Private basePriceGSTField As Decimal

        Private basePriceIncGSTField As Decimal

        Private rRPExcGSTField As Decimal

        Private rRPGSTField As Decimal

        Private rRPIncGSTField As Decimal

        Private pOAFlagField As String

        Private itemClassField As String

        Private specialDisplayIndField As String

        Private everydayFlagField As String

        Private customerBasePriceField As Decimal

        ''' <summary>
        ''' Presence flag for the optional CustomerBasePrice element. The same pairing holds for
        ''' customerBaseGST, depositPrice and depositGST with their FieldSpecified fields.
        ''' </summary>
        Private customerBasePriceFieldSpecified As Boolean

        Private customerBaseGSTField As Decimal

        Private customerBaseGSTFieldSpecified As Boolean

        Private depositItemIDField As String

        Private depositPriceField As Decimal

        Private depositPriceFieldSpecified As Boolean

        Private depositGSTField As Decimal

        Private depositGSTFieldSpecified As Boolean

        Private skuUOMField As String

        Private availableField As String

        Private storeAvailableQtyField As String

        Private storeIntransField As String

        Private storeOnDockField As String

        Private storeOnOrderField As String

        Private dCLocationField As String

        Private dCAvailableQtyField As String

        Private dCIntransField As String

        Private dCOnDockField As String

        Private dCOnOrderField As String

        Private errorFlagField As String

        Private errorMsgField As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property Sku() As String
            Get
                Return Me.skuField
            End Get
            Set(value As String)
                Me.skuField = value
                Me.RaisePropertyChanged("Sku")
            End Set
        End Property

        ''' <summary>
        ''' DataType integer on a String property keeps the schema type xs:integer, which has no
        ''' size limit, while the value stays as text. Arithmetic therefore needs a parse first, for
        ''' example turning "5" into 5 before it is compared with StoreAvailableQty.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property RequestQty() As String
            Get
                Return Me.requestQtyField
            End Get
            Set(value As String)
                Me.requestQtyField = value
                Me.RaisePropertyChanged("RequestQty")
            End Set
        End Property

        ''' <summary>
        ''' StoreId is integer text as well, whereas AltStoreId in PIInquiryResponseAltStore has no
        ''' DataType and is plain text.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property StoreId() As String
            Get
                Return Me.storeIdField
            End Get
            Set(value As String)
                Me.storeIdField = value
                Me.RaisePropertyChanged("StoreId")
            End Set
        End Property

        ''' <summary>
        ''' The three base price values arrive and are stored separately. Nothing here checks that
        ''' ExcGST plus GST equals IncGST, so values such as 10.00, 1.00 and 11.00 are kept exactly
        ''' as given.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property BasePriceExcGST() As Decimal
            Get
                Return Me.basePriceExcGSTField
            End Get
            Set(value As Decimal)
                Me.basePriceExcGSTField = value
                Me.RaisePropertyChanged("BasePriceExcGST")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property BasePriceGST() As Decimal
            Get
                Return Me.basePriceGSTField
            End Get
            Set(value As Decimal)
                Me.basePriceGSTField = value
                Me.RaisePropertyChanged("BasePriceGST")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property BasePriceIncGST() As Decimal
            Get
                Return Me.basePriceIncGSTField
            End Get
            Set(value As Decimal)
                Me.basePriceIncGSTField = value
                Me.RaisePropertyChanged("BasePriceIncGST")
            End Set
        End Property

        ''' <summary>
        ''' The RRP group follows the same pattern as the base price group: three independent
        ''' decimals at Orders 6 to 8, each always written.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property RRPExcGST() As Decimal
            Get
                Return Me.rRPExcGSTField
            End Get
            Set(value As Decimal)
                Me.rRPExcGSTField = value
                Me.RaisePropertyChanged("RRPExcGST")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property RRPGST() As Decimal
            Get
                Return Me.rRPGSTField
            End Get
            Set(value As Decimal)
                Me.rRPGSTField = value
                Me.RaisePropertyChanged("RRPGST")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
        Public Property RRPIncGST() As Decimal
            Get
                Return Me.rRPIncGSTField
            End Get
            Set(value As Decimal)
                Me.rRPIncGSTField = value
                Me.RaisePropertyChanged("RRPIncGST")
            End Set
        End Property

        ''' <summary>
        ''' POAFlag, ItemClass, SpecialDisplayInd and EverydayFlag are held as raw strings. This
        ''' class does not define or check their allowed codes.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9)>  _
        Public Property POAFlag() As String
            Get
                Return Me.pOAFlagField
            End Get
            Set(value As String)
                Me.pOAFlagField = value
                Me.RaisePropertyChanged("POAFlag")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=10)>  _
        Public Property ItemClass() As String
            Get
                Return Me.itemClassField
            End Get
            Set(value As String)
                Me.itemClassField = value
                Me.RaisePropertyChanged("ItemClass")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=11)>  _
        Public Property SpecialDisplayInd() As String
            Get
                Return Me.specialDisplayIndField
            End Get
            Set(value As String)
                Me.specialDisplayIndField = value
                Me.RaisePropertyChanged("SpecialDisplayInd")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=12)>  _
        Public Property EverydayFlag() As String
            Get
                Return Me.everydayFlagField
            End Get
            Set(value As String)
                Me.everydayFlagField = value
                Me.RaisePropertyChanged("EverydayFlag")
            End Set
        End Property

        ''' <summary>
        ''' Optional element. XmlSerializer writes it only while CustomerBasePriceSpecified is True,
        ''' and when reading it sets that flag to True if the element is present. If the element is
        ''' absent, the value stays 0 with the flag False, so check the flag before treating 0 as a
        ''' real price.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=13)>  _
        Public Property CustomerBasePrice() As Decimal
            Get
                Return Me.customerBasePriceField
            End Get
            Set(value As Decimal)
                Me.customerBasePriceField = value
                Me.RaisePropertyChanged("CustomerBasePrice")
            End Set
        End Property

        ''' <summary>
        ''' XmlIgnore keeps the flag itself off the wire. The serializer finds it through the name
        ''' pattern PropertyName plus Specified, so renaming either property breaks the pairing.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property CustomerBasePriceSpecified() As Boolean
            Get
                Return Me.customerBasePriceFieldSpecified
            End Get
            Set(value As Boolean)
                Me.customerBasePriceFieldSpecified = value
                Me.RaisePropertyChanged("CustomerBasePriceSpecified")
            End Set
        End Property

        ''' <summary>
        ''' Paired with CustomerBaseGSTSpecified. Setting this value alone does not set the flag, so
        ''' code that builds a reply must set both, or the value is silently dropped from the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=14)>  _
        Public Property CustomerBaseGST() As Decimal
            Get
                Return Me.customerBaseGSTField
            End Get
            Set(value As Decimal)
                Me.customerBaseGSTField = value
                Me.RaisePropertyChanged("CustomerBaseGST")
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property CustomerBaseGSTSpecified() As Boolean
            Get
                Return Me.customerBaseGSTFieldSpecified
            End Get
            Set(value As Boolean)
                Me.customerBaseGSTFieldSpecified = value
                Me.RaisePropertyChanged("CustomerBaseGSTSpecified")
            End Set
        End Property

        ''' <summary>
        ''' As with the other String elements, a Nothing value is left out of the XML instead of
        ''' being written as an empty element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=15)>  _
        Public Property DepositItemID() As String
            Get
                Return Me.depositItemIDField
            End Get
            Set(value As String)
                Me.depositItemIDField = value
                Me.RaisePropertyChanged("DepositItemID")
            End Set
        End Property

        ''' <summary>
        ''' Optional like CustomerBasePrice. For example, DepositPrice = 0.10 with
        ''' DepositPriceSpecified still False produces no DepositPrice element at all.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=16)>  _
        Public Property DepositPrice() As Decimal
            Get
                Return Me.depositPriceField
            End Get
            Set(value As Decimal)
                Me.depositPriceField = value
                Me.RaisePropertyChanged("DepositPrice")
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property DepositPriceSpecified() As Boolean
            Get
                Return Me.depositPriceFieldSpecified
            End Get
            Set(value As Boolean)
                Me.depositPriceFieldSpecified = value
                Me.RaisePropertyChanged("DepositPriceSpecified")
            End Set
        End Property

        ''' <summary>
        ''' The last of the four optional decimals. It depends on DepositGSTSpecified in the same
        ''' way and sits at Order 17, before SkuUOM.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=17)>  _
        Public Property DepositGST() As Decimal
            Get
                Return Me.depositGSTField
            End Get
            Set(value As Decimal)
                Me.depositGSTField = value
                Me.RaisePropertyChanged("DepositGST")
            End Set
        End Property

        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property DepositGSTSpecified() As Boolean
            Get
                Return Me.depositGSTFieldSpecified
            End Get
            Set(value As Boolean)
                Me.depositGSTFieldSpecified = value
                Me.RaisePropertyChanged("DepositGSTSpecified")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=18)>  _
        Public Property SkuUOM() As String
            Get
                Return Me.skuUOMField
            End Get
            Set(value As String)
                Me.skuUOMField = value
                Me.RaisePropertyChanged("SkuUOM")
            End Set
        End Property

        ''' <summary>
        ''' Available is plain text with no integer DataType, unlike the stock counts that follow
        ''' it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=19)>  _
        Public Property Available() As String
            Get
                Return Me.availableField
            End Get
            Set(value As String)
                Me.availableField = value
                Me.RaisePropertyChanged("Available")
            End Set
        End Property

        ''' <summary>
        ''' The four store counts and the five DC values from Order 24 onward are all integer text,
        ''' so each needs parsing before any sum. For example, StoreAvailableQty "3" plus
        ''' StoreIntrans "2" must become 3 + 2 = 5, not the string "32".
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=20)>  _
        Public Property StoreAvailableQty() As String
            Get
                Return Me.storeAvailableQtyField
            End Get
            Set(value As String)
                Me.storeAvailableQtyField = value
                Me.RaisePropertyChanged("StoreAvailableQty")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=21)>  _
        Public Property StoreIntrans() As String
            Get
                Return Me.storeIntransField
            End Get
            Set(value As String)
                Me.storeIntransField = value
                Me.RaisePropertyChanged("StoreIntrans")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=22)>  _
        Public Property StoreOnDock() As String
            Get
                Return Me.storeOnDockField
            End Get
            Set(value As String)
                Me.storeOnDockField = value
                Me.RaisePropertyChanged("StoreOnDock")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=23)>  _
        Public Property StoreOnOrder() As String
            Get
                Return Me.storeOnOrderField
            End Get
            Set(value As String)
                Me.storeOnOrderField = value
                Me.RaisePropertyChanged("StoreOnOrder")
            End Set
        End Property

        ''' <summary>
        ''' DCLocation is declared integer text too, so the schema expects a number here and not a
        ''' free-form code.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=24)>  _
        Public Property DCLocation() As String
            Get
                Return Me.dCLocationField
            End Get
            Set(value As String)
                Me.dCLocationField = value
                Me.RaisePropertyChanged("DCLocation")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=25)>  _
        Public Property DCAvailableQty() As String
            Get
                Return Me.dCAvailableQtyField
            End Get
            Set(value As String)
                Me.dCAvailableQtyField = value
                Me.RaisePropertyChanged("DCAvailableQty")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=26)>  _
        Public Property DCIntrans() As String
            Get
                Return Me.dCIntransField
            End Get
            Set(value As String)
                Me.dCIntransField = value
                Me.RaisePropertyChanged("DCIntrans")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=27)>  _
        Public Property DCOnDock() As String
            Get
                Return Me.dCOnDockField
            End Get
            Set(value As String)
                Me.dCOnDockField = value
                Me.RaisePropertyChanged("DCOnDock")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=28)>  _
        Public Property DCOnOrder() As String
            Get
                Return Me.dCOnOrderField
            End Get
            Set(value As String)
                Me.dCOnOrderField = value
                Me.RaisePropertyChanged("DCOnOrder")
            End Set
        End Property

        ''' <summary>
        ''' Error state is held per item, and the reply object has no error field of its own.
        ''' Callers therefore check each item's ErrorFlag and ErrorMsg, and one item can report an
        ''' error while the others carry values.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=29)>  _
        Public Property ErrorFlag() As String
            Get
                Return Me.errorFlagField
            End Get
            Set(value As String)
                Me.errorFlagField = value
                Me.RaisePropertyChanged("ErrorFlag")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=30)>  _
        Public Property ErrorMsg() As String
            Get
                Return Me.errorMsgField
            End Get
            Set(value As String)
                Me.errorMsgField = value
                Me.RaisePropertyChanged("ErrorMsg")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Same notification helper as in PIInquiryResponse. Because it is Protected, a derived
        ''' class can raise the event for properties it adds.
        ''' </summary>
        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Stock figures for one alternative store and one sku, listed under AltStores. Every value is
    ''' a String: AltRequestQty and the four stock counts are integer text, while AltSku,
    ''' AltStoreId, AltStoreAvailable and the error fields are plain text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.fenrovan.com/integration/midlayer/schema/ace/priceinventorycwp0105")>  _
    Public Class PIInquiryResponseAltStore
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private altSkuField As String

        Private altStoreIdField As String

        Private altRequestQtyField As String

        Private altStoreAvailableField As String

        Private altStoreAvailableQtyField As String

        Private altStoreInTransField As String

        Private altStoreOnDockField As String

        Private altStoreOnOrderField As String

        ''' <summary>
        ''' Each alternative store carries its own error flag and message, separate from the
        ''' item-level ErrorFlag, so a failure for one store does not mark the whole item.
        ''' </summary>
        Private altErrorFlagField As String

        Private altErrorMsgField As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property AltSku() As String
            Get
                Return Me.altSkuField
            End Get
            Set(value As String)
                Me.altSkuField = value
                Me.RaisePropertyChanged("AltSku")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property AltStoreId() As String
            Get
                Return Me.altStoreIdField
            End Get
            Set(value As String)
                Me.altStoreIdField = value
                Me.RaisePropertyChanged("AltStoreId")
            End Set
        End Property

        ''' <summary>
        ''' Integer text, like RequestQty on the item, so it needs parsing before it is compared
        ''' with AltStoreAvailableQty.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property AltRequestQty() As String
            Get
                Return Me.altRequestQtyField
            End Get
            Set(value As String)
                Me.altRequestQtyField = value
                Me.RaisePropertyChanged("AltRequestQty")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property AltStoreAvailable() As String
            Get
                Return Me.altStoreAvailableField
            End Get
            Set(value As String)
                Me.altStoreAvailableField = value
                Me.RaisePropertyChanged("AltStoreAvailable")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property AltStoreAvailableQty() As String
            Get
                Return Me.altStoreAvailableQtyField
            End Get
            Set(value As String)
                Me.altStoreAvailableQtyField = value
                Me.RaisePropertyChanged("AltStoreAvailableQty")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property AltStoreInTrans() As String
            Get
                Return Me.altStoreInTransField
            End Get
            Set(value As String)
                Me.altStoreInTransField = value
                Me.RaisePropertyChanged("AltStoreInTrans")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property AltStoreOnDock() As String
            Get
                Return Me.altStoreOnDockField
            End Get
            Set(value As String)
                Me.altStoreOnDockField = value
                Me.RaisePropertyChanged("AltStoreOnDock")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(DataType:="integer", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property AltStoreOnOrder() As String
            Get
                Return Me.altStoreOnOrderField
            End Get
            Set(value As String)
                Me.altStoreOnOrderField = value
                Me.RaisePropertyChanged("AltStoreOnOrder")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
        Public Property AltErrorFlag() As String
            Get
                Return Me.altErrorFlagField
            End Get
            Set(value As String)
                Me.altErrorFlagField = value
                Me.RaisePropertyChanged("AltErrorFlag")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9)>  _
        Public Property AltErrorMsg() As String
            Get
                Return Me.altErrorMsgField
            End Get
            Set(value As String)
                Me.altErrorMsgField = value
                Me.RaisePropertyChanged("AltErrorMsg")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises PropertyChanged after every setter, even when the value is unchanged. The name
        ''' strings must match the Alt property names.
        ''' </summary>
        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' WCF message contract for the outgoing call. IsWrapped false means the SOAP body holds the
    ''' PIInquiryRequest element directly, with no wrapper element named after the operation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class SubmitRequest

        ''' <summary>
        ''' The namespace here applies to the body element itself. Order 0 places it first, and it
        ''' is the only body member.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.fenrovan.com/integration/midlayer/schema/ace/priceinventorycwp0105", Order:=0)>  _
        Public PIInquiryRequest As PIInquiryRequest

        ''' <summary>
        ''' Leaves PIInquiryRequest as Nothing, so the field has to be assigned before the call for
        ''' a request body to be sent.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Wraps an existing request object in one step.
        ''' </summary>
        Public Sub New(PIInquiryRequest As PIInquiryRequest)
            MyBase.New()
            Me.PIInquiryRequest = PIInquiryRequest
        End Sub
    End Class

    ''' <summary>
    ''' Message contract for the reply. Because it is unwrapped, the PIInquiryResponse element in
    ''' the SOAP body is read straight into the field below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(IsWrapped:=false)>  _
    Public Class SubmitResponse

        ''' <summary>
        ''' Matched by element name and this namespace. If the reply's body element uses a different
        ''' namespace, the element does not match this member.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://www.fenrovan.com/integration/midlayer/schema/ace/priceinventorycwp0105", Order:=0)>  _
        Public PIInquiryResponse As PIInquiryResponse

        ''' <summary>
        ''' Leaves PIInquiryResponse as Nothing until it is assigned or filled from a received
        ''' message.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Builds a reply around an existing response object, for example when a test or a caller
        ''' composes a SubmitResponse by hand.
        ''' </summary>
        Public Sub New(PIInquiryResponse As PIInquiryResponse)
            MyBase.New()
            Me.PIInquiryResponse = PIInquiryResponse
        End Sub
    End Class

End Namespace
