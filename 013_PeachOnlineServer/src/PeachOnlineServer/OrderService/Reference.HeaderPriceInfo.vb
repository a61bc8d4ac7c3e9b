' Declares the XML-serializable data classes for the header pricing, promotion, discount and
' miscellaneous-charge parts of an order request in the OrderService namespace. Each class keeps
' one private backing field per property. Each setter stores the incoming value and then raises
' PropertyChanged with the property's name, so bound views or listeners see every assignment.
' XmlSerializer writes and reads the properties as child elements in the order given by each Order
' argument. HeaderPriceInfo links to the rest only through its BasisOfPriceCalc property, which
' holds a HeaderPriceInfoBasisOfPriceCalc instance; the other classes stand alone.
Namespace PeachOnlineServer.OrderService
    
    ''' <summary>
    ''' Header-level price totals for an order. The six amounts are independent stored values and
    ''' nothing here derives one from another. For example, on a new instance, setting
    ''' SubTotalPriceExcTax to 100 and SubTotalTax to 20 leaves SubTotalPriceIncTax at 0 until a
    ''' caller assigns it. Any consistency between excluding-tax, tax and including-tax figures is
    ''' up to the code that fills the object. DebuggerStepThrough makes the debugger step over these
    ''' accessors rather than into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class HeaderPriceInfo
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Double fields start at 0. Because they are plain value types with no matching
        ''' "Specified" flags, XmlSerializer always writes them, so an unset amount goes out as 0
        ''' rather than being omitted.
        ''' </summary>
        Private subTotalPriceExcTaxField As Double
        
        Private subTotalTaxField As Double
        
        Private subTotalPriceIncTaxField As Double
        
        ''' <summary>
        ''' Order totals, kept apart from the subtotals above. They serialize after the subtotals
        ''' because of their higher Order values.
        ''' </summary>
        Private totalPriceExcTaxField As Double
        
        Private totalTaxField As Double
        
        Private totalPriceIncTaxField As Double
        
        ''' <summary>
        ''' Currency is free text with no format check here. When it is Nothing, XmlSerializer
        ''' leaves the Currency element out of the output.
        ''' </summary>
        Private currencyField As String
        
        ''' <summary>
        ''' Holds the nested pricing-basis object. It stays Nothing until assigned, and then the
        ''' element is not written at all. Reading a deserialized instance without a
        ''' BasisOfPriceCalc element also yields Nothing, so callers must check before
        ''' dereferencing.
        ''' </summary>
        Private basisOfPriceCalcField As HeaderPriceInfoBasisOfPriceCalc
        
        ''' <summary>
        ''' XmlSerializer names the element after the property because no ElementName is given.
        ''' Renaming the property therefore changes the wire format. Unqualified form means the
        ''' child element carries no namespace prefix, even though the type itself sits in the
        ''' target namespace.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property SubTotalPriceExcTax() As Double
            Get
                Return Me.subTotalPriceExcTaxField
            End Get
            Set
                ' The field is assigned before the event is raised, so handlers that read the
                ' property get the new value. No equality check is made, so assigning the same
                ' value again still raises the event.
                Me.subTotalPriceExcTaxField = value
                Me.RaisePropertyChanged("SubTotalPriceExcTax")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property SubTotalTax() As Double
            Get
                Return Me.subTotalTaxField
            End Get
            Set
                Me.subTotalTaxField = value
                Me.RaisePropertyChanged("SubTotalTax")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property SubTotalPriceIncTax() As Double
            Get
                Return Me.subTotalPriceIncTaxField
            End Get
            Set
                Me.subTotalPriceIncTaxField = value
                Me.RaisePropertyChanged("SubTotalPriceIncTax")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property TotalPriceExcTax() As Double
            Get
                Return Me.totalPriceExcTaxField
            End Get
            Set
                Me.totalPriceExcTaxField = value
                Me.RaisePropertyChanged("TotalPriceExcTax")
            End Set
        End Property
        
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
        
        ''' <summary>
        ''' Order 7 puts BasisOfPriceCalc last in the sequence. Inserting a property or changing any
        ''' Order value shifts the element order the receiver expects.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property BasisOfPriceCalc() As HeaderPriceInfoBasisOfPriceCalc
            Get
                Return Me.basisOfPriceCalcField
            End Get
            Set
                Me.basisOfPriceCalcField = value
                Me.RaisePropertyChanged("BasisOfPriceCalc")
            End Set
        End Property
        
        ''' <summary>
        ''' Implements INotifyPropertyChanged. With no subscribers, RaiseEvent does nothing, so
        ''' objects used only for serialization pay no cost beyond creating the event args.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Shared by every setter in this class. The name string must match the property name
        ''' exactly, because listeners filter on it and a mismatch would leave bound views stale.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' The pricing basis nested inside HeaderPriceInfo. AnonymousType:=true maps it to an inline
    ''' complex type under the BasisOfPriceCalc element rather than to a named schema type. As a
    ''' result, the element name comes from the owning property, not from this class name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class HeaderPriceInfoBasisOfPriceCalc
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Six descriptive string fields, each omitted from the XML when left as Nothing.
        ''' </summary>
        Private priceTypeField As String
        
        Private priceSubType1Field As String
        
        Private priceSubType2Field As String
        
        Private priceIdField As String
        
        Private priceSourceField As String
        
        Private priceHierarchyField As String
        
        ''' <summary>
        ''' Amount and tax for the pricing basis, held separately, the same way as the totals in
        ''' HeaderPriceInfo. Both always serialize, as 0 when unset.
        ''' </summary>
        Private priceAmountExcTaxField As Double
        
        Private priceTaxAmountField As Double
        
        ''' <summary>
        ''' Elements follow Order 0 through 7 in the sequence listed here. A deserialized document
        ''' that puts them in another order may not populate them as expected.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property PriceType() As String
            Get
                Return Me.priceTypeField
            End Get
            Set
                Me.priceTypeField = value
                Me.RaisePropertyChanged("PriceType")
            End Set
        End Property
        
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
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property PriceId() As String
            Get
                Return Me.priceIdField
            End Get
            Set
                Me.priceIdField = value
                Me.RaisePropertyChanged("PriceId")
            End Set
        End Property
        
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
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property PriceHierarchy() As String
            Get
                Return Me.priceHierarchyField
            End Get
            Set
                Me.priceHierarchyField = value
                Me.RaisePropertyChanged("PriceHierarchy")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property PriceAmountExcTax() As Double
            Get
                Return Me.priceAmountExcTaxField
            End Get
            Set
                Me.priceAmountExcTaxField = value
                Me.RaisePropertyChanged("PriceAmountExcTax")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property PriceTaxAmount() As Double
            Get
                Return Me.priceTaxAmountField
            End Get
            Set
                Me.priceTaxAmountField = value
                Me.RaisePropertyChanged("PriceTaxAmount")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same pattern as in HeaderPriceInfo. The event is raised on this instance, so a listener
        ''' on the parent HeaderPriceInfo is not notified when a field of this nested object
        ''' changes.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' One promotion applied to an order. Five descriptive strings and an identifier come first,
    ''' then a currency and two adjustment amounts. The type is named (not anonymous), so it maps to
    ''' a schema type of its own in the target namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class Promotion
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private promoRuleField As String
        
        Private promoTypeField As String
        
        Private promoSubType1Field As String
        
        Private promoSubType2Field As String
        
        Private originField As String
        
        Private promoIdField As String
        
        ''' <summary>
        ''' The promotion carries its own currency string, separate from the header Currency.
        ''' Nothing here checks that the two agree.
        ''' </summary>
        Private currencyField As String
        
        ''' <summary>
        ''' Adjustment amounts are stored exactly as given, and no sign is enforced. Whether a
        ''' reduction arrives as a positive or negative number depends on the producer. Each amount
        ''' serializes as 0 when unset.
        ''' </summary>
        Private totalAdjustAmountExcTaxField As Double
        
        Private totalAdjustTaxAmountField As Double
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property PromoRule() As String
            Get
                Return Me.promoRuleField
            End Get
            Set
                Me.promoRuleField = value
                Me.RaisePropertyChanged("PromoRule")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property PromoType() As String
            Get
                Return Me.promoTypeField
            End Get
            Set
                Me.promoTypeField = value
                Me.RaisePropertyChanged("PromoType")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property PromoSubType1() As String
            Get
                Return Me.promoSubType1Field
            End Get
            Set
                Me.promoSubType1Field = value
                Me.RaisePropertyChanged("PromoSubType1")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property PromoSubType2() As String
            Get
                Return Me.promoSubType2Field
            End Get
            Set
                Me.promoSubType2Field = value
                Me.RaisePropertyChanged("PromoSubType2")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property Origin() As String
            Get
                Return Me.originField
            End Get
            Set
                Me.originField = value
                Me.RaisePropertyChanged("Origin")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property PromoId() As String
            Get
                Return Me.promoIdField
            End Get
            Set
                Me.promoIdField = value
                Me.RaisePropertyChanged("PromoId")
            End Set
        End Property
        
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
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property TotalAdjustAmountExcTax() As Double
            Get
                Return Me.totalAdjustAmountExcTaxField
            End Get
            Set
                Me.totalAdjustAmountExcTaxField = value
                Me.RaisePropertyChanged("TotalAdjustAmountExcTax")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
        Public Property TotalAdjustTaxAmount() As Double
            Get
                Return Me.totalAdjustTaxAmountField
            End Get
            Set
                Me.totalAdjustTaxAmountField = value
                Me.RaisePropertyChanged("TotalAdjustTaxAmount")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raises PropertyChanged for the named property, with the same matching-name rule as the
        ''' other classes.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' One discount applied to an order. It shares Origin, Currency and the two adjustment amounts
    ''' with Promotion but is a separate type with its own element order, so the two cannot be
    ''' swapped in the XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class Discount
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private discountRuleField As String
        
        Private discountIDField As String
        
        Private originField As String
        
        Private currencyField As String
        
        Private totalAdjustAmountExcTaxField As Double
        
        Private totalAdjustTaxAmountField As Double
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property DiscountRule() As String
            Get
                Return Me.discountRuleField
            End Get
            Set
                Me.discountRuleField = value
                Me.RaisePropertyChanged("DiscountRule")
            End Set
        End Property
        
        ''' <summary>
        ''' The element is written as "DiscountID", with a capital D at the end, because the name is
        ''' taken from this property. That differs from PromoId in Promotion, and changing the
        ''' casing changes the element name.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property DiscountID() As String
            Get
                Return Me.discountIDField
            End Get
            Set
                Me.discountIDField = value
                Me.RaisePropertyChanged("DiscountID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property Origin() As String
            Get
                Return Me.originField
            End Get
            Set
                Me.originField = value
                Me.RaisePropertyChanged("Origin")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property Currency() As String
            Get
                Return Me.currencyField
            End Get
            Set
                Me.currencyField = value
                Me.RaisePropertyChanged("Currency")
            End Set
        End Property
        
        ''' <summary>
        ''' Same meaning and default as the adjustment amounts in Promotion, but at Order 4 here
        ''' rather than 7.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property TotalAdjustAmountExcTax() As Double
            Get
                Return Me.totalAdjustAmountExcTaxField
            End Get
            Set
                Me.totalAdjustAmountExcTaxField = value
                Me.RaisePropertyChanged("TotalAdjustAmountExcTax")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property TotalAdjustTaxAmount() As Double
            Get
                Return Me.totalAdjustTaxAmountField
            End Get
            Set
                Me.totalAdjustTaxAmountField = value
                Me.RaisePropertyChanged("TotalAdjustTaxAmount")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' A miscellaneous charge consisting of a reason and a cost. Both are strings, so either can be
    ''' omitted when left as Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.fenrovan.com/integration/GenCustOrd/Schema/External/GenCustOrdReqV1")>  _
    Public Class MiscellaneousCharges
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private reasonField As String
        
        ''' <summary>
        ''' Unlike the other monetary values in this namespace, the cost is held as a String rather
        ''' than a Double. No numeric parsing or validation happens here, and any text round-trips
        ''' unchanged.
        ''' </summary>
        Private costIncTaxField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property Reason() As String
            Get
                Return Me.reasonField
            End Get
            Set
                Me.reasonField = value
                Me.RaisePropertyChanged("Reason")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property CostIncTax() As String
            Get
                Return Me.costIncTaxField
            End Get
            Set
                Me.costIncTaxField = value
                Me.RaisePropertyChanged("CostIncTax")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raises PropertyChanged on this instance with the given name. Setters call it after
        ''' storing the value.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
