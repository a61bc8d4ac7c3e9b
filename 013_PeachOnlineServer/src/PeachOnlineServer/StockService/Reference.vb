' Describes the XML body of an inventory and pricing inquiry. One PIInquiryRequest carries
' customer identifiers, two inquiry selectors, and a primary store. It also holds a list of
' PIInquiryRequestItem entries, each with a product code and requested quantity, and a list of
' PIInquiryRequestAltStore entries naming further stores. All three classes only store what
' callers assign and raise PropertyChanged from every setter, and none checks or converts values,
' so every field, the quantity included, is text sent as given. XmlSerializer writes each class's
' elements in its Order sequence within one shared namespace.
Option Strict On
Option Explicit On


Namespace PeachOnlineServer.StockService
    
    ''' <summary>
    ''' Top-level request; its ten elements are written in Order 0 through 9. Both inquiry
    ''' properties are plain strings, so which values turn inventory or pricing lookup on is decided
    ''' by whatever reads the XML, not here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.partsgroup.example/integration/midlayer/schema/ace/priceinventoryc"& _ 
        "wp0105")>  _
    Public Class PIInquiryRequest
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The five customer fields are sent independently. Nothing here requires any of them or
        ''' checks that they identify the same customer, and a Nothing field is simply omitted from
        ''' the XML.
        ''' </summary>
        Private custUniqueIdField As String
        
        Private custAceAcctNoField As String
        
        Private custSuffixField As String
        
        Private custCompanyField As String
        
        Private custDivField As String
        
        Private inventoryInquiryField As String
        
        Private pricingInquiryField As String
        
        Private primaryStoreIdField As String
        
        ''' <summary>
        ''' XmlArray plus XmlArrayItem produce a container element named Items holding one Item
        ''' element per entry. A Nothing array omits the container entirely, while an empty array
        ''' writes an empty Items element.
        ''' </summary>
        Private itemsField() As PIInquiryRequestItem
        
        ''' <summary>
        ''' Serialized the same way as Items, as an AltStores container with one AltStore child per
        ''' entry, in array order.
        ''' </summary>
        Private altStoresField() As PIInquiryRequestAltStore
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property CustUniqueId() As String
            Get
                Return Me.custUniqueIdField
            End Get
            Set
                ' The setter does not compare old and new values, so assigning the same string
                ' again still raises PropertyChanged.
                Me.custUniqueIdField = value
                Me.RaisePropertyChanged("CustUniqueId")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property CustAceAcctNo() As String
            Get
                Return Me.custAceAcctNoField
            End Get
            Set
                Me.custAceAcctNoField = value
                Me.RaisePropertyChanged("CustAceAcctNo")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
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
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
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
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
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
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property InventoryInquiry() As String
            Get
                Return Me.inventoryInquiryField
            End Get
            Set
                Me.inventoryInquiryField = value
                Me.RaisePropertyChanged("InventoryInquiry")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property PricingInquiry() As String
            Get
                Return Me.pricingInquiryField
            End Get
            Set
                Me.pricingInquiryField = value
                Me.RaisePropertyChanged("PricingInquiry")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property PrimaryStoreId() As String
            Get
                Return Me.primaryStoreIdField
            End Get
            Set
                Me.primaryStoreIdField = value
                Me.RaisePropertyChanged("PrimaryStoreId")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8), _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Items() As PIInquiryRequestItem()
            Get
                Return Me.itemsField
            End Get
            Set
                ' The array reference is stored as given. Replacing an element inside it raises
                ' nothing; only assigning a new array does. With IsNullable:=false on the item
                ' attribute, no xsi:nil Item is written for a Nothing entry.
                Me.itemsField = value
                Me.RaisePropertyChanged("Items")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9), _
         System.Xml.Serialization.XmlArrayItemAttribute("AltStore", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property AltStores() As PIInquiryRequestAltStore()
            Get
                Return Me.altStoresField
            End Get
            Set
                Me.altStoresField = value
                Me.RaisePropertyChanged("AltStores")
            End Set
        End Property
        
        ''' <summary>
        ''' With no handlers attached, RaiseEvent does nothing, so setters work the same with or
        ''' without listeners.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The name passed here is what listeners receive in PropertyChangedEventArgs, so it must
        ''' match the property's own name exactly.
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
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.partsgroup.example/integration/midlayer/schema/ace/priceinventoryc"& _ 
        "wp0105")>  _
    Public Class PIInquiryRequestItem
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' One inquiry line: ProductCode is written first (Order 0) and RequestQty second (Order
        ''' 1).
        ''' </summary>
        Private productCodeField As String
        
        ''' <summary>
        ''' DataType:="integer" maps this string to the schema type xs:integer, so the XML declares
        ''' an integer while the property accepts any text. A value such as "3" is written as-is,
        ''' and this class does not reject a non-integer string.
        ''' </summary>
        Private requestQtyField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property ProductCode() As String
            Get
                Return Me.productCodeField
            End Get
            Set
                Me.productCodeField = value
                Me.RaisePropertyChanged("ProductCode")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType:="integer", Order:=1)>  _
        Public Property RequestQty() As String
            Get
                Return Me.requestQtyField
            End Get
            Set
                Me.requestQtyField = value
                Me.RaisePropertyChanged("RequestQty")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.partsgroup.example/integration/midlayer/schema/ace/priceinventoryc"& _ 
        "wp0105")>  _
    Public Class PIInquiryRequestAltStore
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Each AltStore entry carries only a store identifier, and entries appear in the XML in
        ''' the order they hold in the AltStores array.
        ''' </summary>
        Private altStoreIdField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property AltStoreId() As String
            Get
                Return Me.altStoreIdField
            End Get
            Set
                Me.altStoreIdField = value
                Me.RaisePropertyChanged("AltStoreId")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Called only by the AltStoreId setter, after the new value is stored.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
