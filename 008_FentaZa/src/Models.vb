' Declares the data contracts that carry WooCommerce, Shopify and Xero payloads, plus a parameter
' bag for each of the three integrations and a small stopwatch. Incoming JSON is read into wrapper
' types such as WooOrderResponse or XeroContactsResponse. Their lists hold entity types, which in
' turn nest address, line, image and error types. Outgoing bodies are built by filling batch or
' list wrappers and then serializing them. Each wire key is the DataMember Name, or the member's
' own spelling when no Name is given, so renaming an unnamed member changes the format. Most
' amounts, counts and dates are strings, leaving parsing to callers.
Option Compare Text

Imports System.Runtime.Serialization
Imports System.Web.Script.Serialization
Imports System.Web

''' <summary>
''' Types declared in a VB Module are promoted to the enclosing namespace. Code can refer to
''' FentaZa.WooOrder without the Models prefix.
''' </summary>
Module Models
    ''' <summary>
    ''' Adds one step-marking method to the framework Stopwatch. Everything else, such as Elapsed
    ''' and ElapsedMilliseconds, comes from the base class, so a step's duration is read between one
    ''' WriteLogStep call and the next.
    ''' </summary>
    Public Class PBSStopwatch
        Inherits System.Diagnostics.Stopwatch

        ''' <summary>
        ''' Restarts timing from zero. Reset stops the watch and clears the elapsed time, then Start
        ''' runs it again. The order matters: Start followed by Reset would leave the watch stopped
        ''' at zero. For example, if the previous step had reached 1,250 ms, Elapsed drops to 0 here
        ''' and climbs again from this call.
        ''' </summary>
        Public Sub WriteLogStep(ByVal funcName As String, ByVal funcDescr As String)
            Reset()
            Start()
        End Sub
    End Class
    ''' <summary>
    ''' Parameter bag for the WooCommerce side. Every public field is a DataMember without a Name,
    ''' so each JSON key is the field name exactly as spelled here, for example wooServerURL, and a
    ''' key spelled differently is not mapped to any field.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooPBSParams
        <DataMember> Public funcName As String
        <DataMember> Public dbLocation As String
        <DataMember> Public serverIP As String
        <DataMember> Public db As String
        ''' <summary>
        ''' The server address and both credentials are ordinary DataMembers like the rest. They are
        ''' written out whenever this object is serialized and read back from the same keys.
        ''' </summary>
        <DataMember> Public wooServerURL As String
        <DataMember> Public wooUsername As String
        <DataMember> Public wooPassword As String
        ''' <summary>
        ''' fromDate and toDate are strings, not Date values, so no format is checked or converted
        ''' here. Whatever text arrives passes through unchanged to the code that reads it.
        ''' </summary>
        <DataMember> Public fromDate As String
        <DataMember> Public toDate As String
        <DataMember> Public state As String
        ''' <summary>
        ''' usernameList, orderList, updateFields and productFilters are single strings rather than
        ''' lists. Splitting any of them into items is left to the code that consumes them.
        ''' </summary>
        <DataMember> Public usernameList As String
        <DataMember> Public orderList As String
        <DataMember> Public orderStatus As String
        <DataMember> Public updateFields As String
        <DataMember> Public productFilters As String
        <DataMember> Public prodaltSuppCode As String
        ''' <summary>
        ''' Unlike the two Boolean switches below, this flag is a string, so its meaning depends on
        ''' how the reader interprets the text.
        ''' </summary>
        <DataMember> Public dontUpdateStockFlag As String
        ''' <summary>
        ''' addNewProducts and updateProducts have no EmitDefaultValue setting, so False is still
        ''' written rather than dropped. A payload missing either key leaves that field False.
        ''' </summary>
        <DataMember> Public addNewProducts As Boolean
        <DataMember> Public updateProducts As Boolean
        <DataMember> Public wooMiscPart As String
        <DataMember> Public productList As String
    End Class
    ''' <summary>
    ''' Wrapper for a body that holds an orders array. The list starts empty when the object is made
    ''' with New. A data-contract deserializer skips field initializers, though, so if the orders
    ''' key is absent the field can come back as Nothing rather than as an empty list.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooOrderResponse
        <DataMember(Name:="orders")>
        Public Orders As New List(Of WooOrder)
    End Class
    ''' <summary>
    ''' Request body for a batch call with create, update and delete arrays. EmitDefaultValue False
    ''' drops a list only when it is Nothing, and each list is created with New, so an object built
    ''' in code writes all three keys. For example, adding two orders to update gives update with
    ''' two entries plus create and delete as empty arrays. Setting a list to Nothing removes its
    ''' key entirely.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooOrderBatch
        ''' <summary>
        ''' IsRequired False means reading a body without this key does not fail; the field is
        ''' simply left unset.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(Name:="create", IsRequired:=False, EmitDefaultValue:=False)>
        Public create As New List(Of WooOrder)
        <System.Runtime.Serialization.DataMember(Name:="update", IsRequired:=False, EmitDefaultValue:=False)>
        Public update As New List(Of WooOrder)
        ''' <summary>
        ''' Delete entries are full WooOrder objects. Every WooOrder member omits its default, so an
        ''' entry with only orderid set serializes to an object holding just the id key.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(Name:="delete", IsRequired:=False, EmitDefaultValue:=False)>
        Public delete As New List(Of WooOrder)
    End Class
    ''' <summary>
    ''' Same create, update and delete shape as WooOrderBatch, but over WooProduct. Again only a
    ''' list set to Nothing is left out. A product entry with only id set writes just id, plus
    ''' reviews_allowed if that flag is True.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooProductBatch
        <System.Runtime.Serialization.DataMember(Name:="create", IsRequired:=False, EmitDefaultValue:=False)>
        Public create As New List(Of WooProduct)
        <System.Runtime.Serialization.DataMember(Name:="update", IsRequired:=False, EmitDefaultValue:=False)>
        Public update As New List(Of WooProduct)
        <System.Runtime.Serialization.DataMember(Name:="delete", IsRequired:=False, EmitDefaultValue:=False)>
        Public delete As New List(Of WooProduct)
    End Class
    ''' <summary>
    ''' Error object holding code and message strings. Both are omitted on output when Nothing, and
    ''' each stays Nothing on input when its key is missing.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooError
        <System.Runtime.Serialization.DataMember(Name:="code", EmitDefaultValue:=False)>
        Public code As String
        <System.Runtime.Serialization.DataMember(Name:="message", EmitDefaultValue:=False)>
        Public message As String
    End Class
    ''' <summary>
    ''' Product record whose members use snake_case keys and are all omitted when unset, so an
    ''' update payload carries only the fields a caller assigned. Every value except the two nested
    ''' lists and reviews_allowed is a string, so prices arrive as text and need parsing before any
    ''' arithmetic.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooProduct
        ''' <summary>
        ''' Mapped from the key error, so a product entry that comes back with an error object keeps
        ''' it here alongside its other keys. It stays Nothing when the entry has no error key, so a
        ''' Nothing test separates entries with and without an error.
        ''' </summary>
        <DataMember(Name:="error", EmitDefaultValue:=False)>
        Public producterror As WooError
        <DataMember(Name:="id", EmitDefaultValue:=False)>
        Public id As String
        <DataMember(Name:="slug", EmitDefaultValue:=False)>
        Public slug As String
        <DataMember(Name:="name", EmitDefaultValue:=False)>
        Public name As String
        ''' <summary>
        ''' Each timestamp has a local key and a _gmt key, and each maps to its own string. Nothing
        ''' links the pair, so setting one leaves the other unset and therefore omitted from output.
        ''' </summary>
        <DataMember(Name:="date_created", EmitDefaultValue:=False)>
        Public date_created As String
        <DataMember(Name:="date_created_gmt", EmitDefaultValue:=False)>
        Public date_created_gmt As String
        <DataMember(Name:="date_modified", EmitDefaultValue:=False)>
        Public date_modified As String
        <DataMember(Name:="date_modified_gmt", EmitDefaultValue:=False)>
        Public date_modified_gmt As String
        <DataMember(Name:="type", EmitDefaultValue:=False)>
        Public type As String
        <DataMember(Name:="status", EmitDefaultValue:=False)>
        Public status As String
        <DataMember(Name:="featured", EmitDefaultValue:=False)>
        Public featured As String
        <DataMember(Name:="catalog_visibility", EmitDefaultValue:=False)>
        Public catalog_visibility As String
        <DataMember(Name:="description", EmitDefaultValue:=False)>
        Public description As String
        <DataMember(Name:="short_description", EmitDefaultValue:=False)>
        Public short_description As String
        <DataMember(Name:="sku", EmitDefaultValue:=False)>
        Public sku As String
        ''' <summary>
        ''' price, regular_price and sale_price are text. Only Nothing counts as the default that
        ''' EmitDefaultValue drops; any assigned string, however short, is written.
        ''' </summary>
        <DataMember(Name:="price", EmitDefaultValue:=False)>
        Public price As String
        <DataMember(Name:="regular_price", EmitDefaultValue:=False)>
        Public regular_price As String
        <DataMember(Name:="sale_price", EmitDefaultValue:=False)>
        Public sale_price As String
        ''' <summary>
        ''' The sale window dates follow the same local and _gmt pairing as the timestamps above,
        ''' with no consistency kept between a date and its _gmt twin.
        ''' </summary>
        <DataMember(Name:="date_on_sale_from", EmitDefaultValue:=False)>
        Public date_on_sale_from As String
        <DataMember(Name:="date_on_sale_from_gmt", EmitDefaultValue:=False)>
        Public date_on_sale_from_gmt As String
        <DataMember(Name:="date_on_sale_to", EmitDefaultValue:=False)>
        Public date_on_sale_to As String
        <DataMember(Name:="date_on_sale_to_gmt", EmitDefaultValue:=False)>
        Public date_on_sale_to_gmt As String
        <DataMember(Name:="on_sale", EmitDefaultValue:=False)>
        Public on_sale As String
        <DataMember(Name:="purchasable", EmitDefaultValue:=False)>
        Public purchasable As String
        <DataMember(Name:="total_sales", EmitDefaultValue:=False)>
        Public total_sales As String
        <DataMember(Name:="virtual", EmitDefaultValue:=False)>
        Public virtual As String
        <DataMember(Name:="tax_status", EmitDefaultValue:=False)>
        Public tax_status As String
        <DataMember(Name:="tax_class", EmitDefaultValue:=False)>
        Public tax_class As String
        ''' <summary>
        ''' manage_stock and stock_quantity are both strings, so a quantity is sent as whatever text
        ''' the caller formats. Leaving stock_quantity as Nothing removes the key from the payload
        ''' altogether.
        ''' </summary>
        <DataMember(Name:="manage_stock", EmitDefaultValue:=False)>
        Public manage_stock As String
        <DataMember(Name:="stock_quantity", EmitDefaultValue:=False)>
        Public stock_quantity As String
        <DataMember(Name:="stock_status", EmitDefaultValue:=False)>
        Public stock_status As String
        <DataMember(Name:="backorders", EmitDefaultValue:=False)>
        Public backorders As String
        <DataMember(Name:="backorders_allowed", EmitDefaultValue:=False)>
        Public backorders_allowed As String
        <DataMember(Name:="backordered", EmitDefaultValue:=False)>
        Public backordered As String
        <DataMember(Name:="sold_individually", EmitDefaultValue:=False)>
        Public sold_individually As String
        <DataMember(Name:="weight", EmitDefaultValue:=False)>
        Public weight As String
        <DataMember(Name:="shipping_required", EmitDefaultValue:=False)>
        Public shipping_required As String
        <DataMember(Name:="shipping_taxable", EmitDefaultValue:=False)>
        Public shipping_taxable As String
        <DataMember(Name:="shipping_class", EmitDefaultValue:=False)>
        Public shipping_class As String
        <DataMember(Name:="shipping_class_id", EmitDefaultValue:=False)>
        Public shipping_class_id As String
        <DataMember(Name:="purchase_note", EmitDefaultValue:=False)>
        Public purchase_note As String
        ''' <summary>
        ''' categories and images are not created by default. They stay Nothing, and are omitted,
        ''' until a caller assigns a list; an assigned empty list is written as an empty array.
        ''' </summary>
        <DataMember(Name:="categories", EmitDefaultValue:=False)>
        Public productcategories As List(Of WooProductCategory)
        <DataMember(Name:="images", EmitDefaultValue:=False)>
        Public productimages As List(Of WooProductImage)

        ''' <summary>
        ''' The only Boolean in the product. Because EmitDefaultValue is False, False is never
        ''' written, so a payload can carry reviews_allowed only as True. A missing key on input
        ''' also reads as False.
        ''' </summary>
        <DataMember(Name:="reviews_allowed", EmitDefaultValue:=False)>
        Public reviews_allowed As Boolean
    End Class
    ''' <summary>
    ''' Image entry whose members are all strings omitted when Nothing. An image given only imagesrc
    ''' therefore serializes to a single src key.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooProductImage
        <DataMember(Name:="id", EmitDefaultValue:=False)>
        Public imageid As String
        <DataMember(Name:="date_created", EmitDefaultValue:=False)>
        Public imagedatecreated As String
        <DataMember(Name:="date_created_gmt", EmitDefaultValue:=False)>
        Public imagedatecreated_gmt As String
        <DataMember(Name:="date_modified", EmitDefaultValue:=False)>
        Public imagedatemodified As String
        <DataMember(Name:="date_modified_gmt", EmitDefaultValue:=False)>
        Public imagedatemodifiedgmt As String
        <DataMember(Name:="src", EmitDefaultValue:=False)>
        Public imagesrc As String
        <DataMember(Name:="name", EmitDefaultValue:=False)>
        Public imagename As String
        <DataMember(Name:="alt", EmitDefaultValue:=False)>
        Public imagealt As String
    End Class
    ''' <summary>
    ''' Category reference. An entry with only productcategoryid set serializes to just an id key,
    ''' the smallest form a category list entry can take here.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooProductCategory
        <DataMember(Name:="id", EmitDefaultValue:=False)>
        Public productcategoryid As String
        <DataMember(Name:="name", EmitDefaultValue:=False)>
        Public productcategoryname As String
        <DataMember(Name:="slug", EmitDefaultValue:=False)>
        Public productcategoryslug As String
    End Class
    ''' <summary>
    ''' Customer record that nests the same WooBilling and WooShipping types that WooOrder uses, so
    ''' address mapping code can serve both records.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooCustomer
        <DataMember(Name:="id", EmitDefaultValue:=False)>
        Public customerid As String
        <DataMember(Name:="date_created", EmitDefaultValue:=False)>
        Public customerdatecreated As String
        <DataMember(Name:="date_created_gmt", EmitDefaultValue:=False)>
        Public customerdatecreatedgmt As String
        <DataMember(Name:="date_modified", EmitDefaultValue:=False)>
        Public customerdatemodified As String
        <DataMember(Name:="date_modified_gmt", EmitDefaultValue:=False)>
        Public customerdatemodifiedgmt As String
        <DataMember(Name:="email", EmitDefaultValue:=False)>
        Public customeremail As String
        <DataMember(Name:="first_name", EmitDefaultValue:=False)>
        Public customerfirstname As String
        <DataMember(Name:="last_name", EmitDefaultValue:=False)>
        Public customerlastname As String
        <DataMember(Name:="role", EmitDefaultValue:=False)>
        Public customerrole As String
        <DataMember(Name:="username", EmitDefaultValue:=False)>
        Public customerusername As String
        <DataMember(Name:="billing", EmitDefaultValue:=False)>
        Public customerbilling As WooBilling
        <DataMember(Name:="shipping", EmitDefaultValue:=False)>
        Public customershipping As WooShipping
        <DataMember(Name:="is_paying_customer", EmitDefaultValue:=False)>
        Public customerispayingcustomer As String
        <DataMember(Name:="avatar_url", EmitDefaultValue:=False)>
        Public customeravatarurl As String
    End Class
    ''' <summary>
    ''' Order record read from order responses and written inside WooOrderBatch. Amounts such as
    ''' total and shipping_total are strings and must be parsed before they are summed. The nested
    ''' billing, shipping, line_items and meta_data members start as Nothing and stay out of the
    ''' output until set.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooOrder
        ''' <summary>
        ''' Members carry an order prefix, but the wire keys are the plain names given in Name. For
        ''' example, orderid maps to id and orderstatus maps to status.
        ''' </summary>
        <DataMember(Name:="id", EmitDefaultValue:=False)>
        Public orderid As String
        <DataMember(Name:="parent_id", EmitDefaultValue:=False)>
        Public orderparentid As String
        ''' <summary>
        ''' Written only when assigned, so an update entry holding just orderid and orderstatus
        ''' becomes an object with exactly those two keys.
        ''' </summary>
        <DataMember(Name:="status", EmitDefaultValue:=False)>
        Public orderstatus As String
        <DataMember(Name:="prices_include_tax", EmitDefaultValue:=False)>
        Public orderpricesincludetax As String
        <DataMember(Name:="date_created", EmitDefaultValue:=False)>
        Public orderdatecreated As String
        <DataMember(Name:="shipping_total", EmitDefaultValue:=False)>
        Public ordershippingtotal As String
        <DataMember(Name:="shipping_tax", EmitDefaultValue:=False)>
        Public ordershippingtax As String
        <DataMember(Name:="cart_tax", EmitDefaultValue:=False)>
        Public ordercarttax As String
        <DataMember(Name:="total", EmitDefaultValue:=False)>
        Public ordertotal As String
        <DataMember(Name:="total_tax", EmitDefaultValue:=False)>
        Public ordertotaltax As String
        <DataMember(Name:="customer_id", EmitDefaultValue:=False)>
        Public ordercustomerid As String
        <DataMember(Name:="billing", EmitDefaultValue:=False)>
        Public orderbilling As WooBilling
        <DataMember(Name:="shipping", EmitDefaultValue:=False)>
        Public ordershipping As WooShipping
        <DataMember(Name:="payment_method", EmitDefaultValue:=False)>
        Public orderpaymentmethod As String
        <DataMember(Name:="payment_method_title", EmitDefaultValue:=False)>
        Public orderpaymentmethodtitle As String
        <DataMember(Name:="transaction_id", EmitDefaultValue:=False)>
        Public ordertransactionid As String
        <DataMember(Name:="customer_note", EmitDefaultValue:=False)>
        Public ordercustomernote As String
        ''' <summary>
        ''' number is mapped separately from id. The two are independent strings, and nothing here
        ''' requires them to match.
        ''' </summary>
        <DataMember(Name:="number", EmitDefaultValue:=False)>
        Public ordernumber As String
        <DataMember(Name:="date_paid", EmitDefaultValue:=False)>
        Public orderdatepaid As String
        <DataMember(Name:="line_items", EmitDefaultValue:=False)>
        Public orderlineitems As List(Of WooLineItem)
        ''' <summary>
        ''' The field is named meta but is keyed meta_data. Each entry holds id, key and value as
        ''' strings.
        ''' </summary>
        <DataMember(Name:="meta_data", EmitDefaultValue:=False)>
        Public meta As List(Of WooMeta)
    End Class
    ''' <summary>
    ''' Key and value pair within an order's meta_data list. Nothing here enforces unique keys
    ''' within that list, so duplicate keys survive reading and writing.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooMeta
        <DataMember(Name:="id", EmitDefaultValue:=False)>
        Public metaid As String
        <DataMember(Name:="key", EmitDefaultValue:=False)>
        Public metakey As String
        <DataMember(Name:="value", EmitDefaultValue:=False)>
        Public metavalue As String
    End Class
    ''' <summary>
    ''' Order line. quantity, subtotal, total and price are strings and no arithmetic happens here.
    ''' A caller computing 2 × 9.50 = 19.00 must first parse both strings.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooLineItem
        <DataMember(Name:="id", EmitDefaultValue:=False)>
        Public lineid As String
        <DataMember(Name:="name", EmitDefaultValue:=False)>
        Public linename As String
        <DataMember(Name:="product_id", EmitDefaultValue:=False)>
        Public lineproductid As String
        <DataMember(Name:="variation_id", EmitDefaultValue:=False)>
        Public linevariationid As String
        <DataMember(Name:="quantity", EmitDefaultValue:=False)>
        Public linequantity As String
        <DataMember(Name:="tax_class", EmitDefaultValue:=False)>
        Public linetaxclass As String
        <DataMember(Name:="subtotal", EmitDefaultValue:=False)>
        Public linesubtotal As String
        <DataMember(Name:="subtotal_tax", EmitDefaultValue:=False)>
        Public linesubtotaltax As String
        <DataMember(Name:="total", EmitDefaultValue:=False)>
        Public linetotal As String
        <DataMember(Name:="total_tax", EmitDefaultValue:=False)>
        Public linetotaltax As String
        <DataMember(Name:="sku", EmitDefaultValue:=False)>
        Public linesku As String
        <DataMember(Name:="price", EmitDefaultValue:=False)>
        Public lineprice As String
    End Class
    ''' <summary>
    ''' Shipping address. Its members carry a shipping prefix while the keys are the plain address
    ''' names. Unlike WooBilling it has no email key, but it does map phone.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooShipping
        <DataMember(Name:="first_name", EmitDefaultValue:=False)>
        Public shippingfirstname As String
        <DataMember(Name:="last_name", EmitDefaultValue:=False)>
        Public shippinglastname As String
        <DataMember(Name:="company", EmitDefaultValue:=False)>
        Public shippingcompany As String
        <DataMember(Name:="address_1", EmitDefaultValue:=False)>
        Public shippingaddress1 As String
        <DataMember(Name:="address_2", EmitDefaultValue:=False)>
        Public shippingaddress2 As String
        <DataMember(Name:="city", EmitDefaultValue:=False)>
        Public shippingcity As String
        <DataMember(Name:="state", EmitDefaultValue:=False)>
        Public shippingstate As String
        <DataMember(Name:="postcode", EmitDefaultValue:=False)>
        Public shippingpostcode As String
        <DataMember(Name:="country", EmitDefaultValue:=False)>
        Public shippingcountry As String
        <DataMember(Name:="phone", EmitDefaultValue:=False)>
        Public shippingphone As String
    End Class
    ''' <summary>
    ''' Billing address with the same keys as WooShipping plus email. The two types are distinct, so
    ''' moving data between them means copying field by field.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class WooBilling
        <DataMember(Name:="first_name", EmitDefaultValue:=False)>
        Public billingfirstname As String
        <DataMember(Name:="last_name", EmitDefaultValue:=False)>
        Public billinglastname As String
        <DataMember(Name:="company", EmitDefaultValue:=False)>
        Public billingcompany As String
        <DataMember(Name:="address_1", EmitDefaultValue:=False)>
        Public billingaddress1 As String
        <DataMember(Name:="address_2", EmitDefaultValue:=False)>
        Public billingaddress2 As String
        <DataMember(Name:="city", EmitDefaultValue:=False)>
        Public billingcity As String
        <DataMember(Name:="state", EmitDefaultValue:=False)>
        Public billingstate As String
        <DataMember(Name:="postcode", EmitDefaultValue:=False)>
        Public billingpostcode As String
        <DataMember(Name:="country", EmitDefaultValue:=False)>
        Public billingcountry As String
        <DataMember(Name:="email", EmitDefaultValue:=False)>
        Public billingemail As String
        <DataMember(Name:="phone", EmitDefaultValue:=False)>
        Public billingphone As String
    End Class
    ''' <summary>
    ''' Wrapper for a body with an inventory_levels array. The DataMember has no Name, so the
    ''' snake_case field name itself is the key.
    ''' </summary>
    <DataContract>
    Public Class ShopifyInventoryLevelResult
        <DataMember()> Public inventory_levels As New List(Of ShopifyInventoryLevel)
    End Class
    ''' <summary>
    ''' Inventory record. available is a string, so any numeric use needs parsing first, and
    ''' updated_at stays as raw text.
    ''' </summary>
    <DataContract>
    Public Class ShopifyInventoryLevel
        <DataMember()> Public inventory_item_id As String
        <DataMember()> Public location_id As String
        <DataMember()> Public available As String
        <DataMember()> Public updated_at As String
        <DataMember()> Public admin_graphql_api_id As String
    End Class
    ''' <summary>
    ''' Wrapper for a body with a locations array. The field name is the key, and the list starts
    ''' empty only for objects made with New.
    ''' </summary>
    <DataContract>
    Public Class ShopifyLocationsResult
        <DataMember()> Public locations As New List(Of ShopifyLocation)
    End Class
    ''' <summary>
    ''' Only id and name are mapped. Other keys in a location object are ignored when reading.
    ''' </summary>
    <DataContract>
    Public Class ShopifyLocation
        <DataMember()> Public id As String
        <DataMember()> Public name As String
    End Class
    ''' <summary>
    ''' Reads a GraphQL reply. data maps each top-level field name under data to its result,
    ''' extensions carries the query cost, and errors lists any reported errors. With a mutation
    ''' aliased as p1, the product id is at data("p1").product.id. A deserializer that skips
    ''' initializers can leave errors as Nothing when the key is absent, so check for Nothing before
    ''' reading Count.
    ''' </summary>
    <DataContract>
    Public Class ShopifyGraphQLProductMutationResponse
        <DataMember()> Public data As New Dictionary(Of String, ShopifyGraphQLMutationResult)
        <DataMember()> Public extensions As ShopifyGraphQLCost
        <DataMember()> Public errors As New List(Of ShopifyGraphQLError)
    End Class
    ''' <summary>
    ''' Matches the extensions object, whose only mapped member is cost.
    ''' </summary>
    <DataContract>
    Public Class ShopifyGraphQLCost
        <DataMember()> Public cost As ShopifyGraphQLCostDetails
    End Class
    ''' <summary>
    ''' Both costs are Doubles, so a missing key reads as 0, and a missing throttleStatus stays
    ''' Nothing.
    ''' </summary>
    <DataContract>
    Public Class ShopifyGraphQLCostDetails
        <DataMember()> Public requestedQueryCost As Double
        <DataMember()> Public actualQueryCost As Double
        <DataMember()> Public throttleStatus As ShopifyGraphQLCostThrottleStatus
    End Class
    ''' <summary>
    ''' All three values are Doubles. An absent key reads as 0, which a caller cannot tell apart
    ''' from a real zero.
    ''' </summary>
    <DataContract>
    Public Class ShopifyGraphQLCostThrottleStatus
        <DataMember()> Public maximumAvailable As Double
        <DataMember()> Public currentlyAvailable As Double
        <DataMember()> Public restoreRate As Double
    End Class
    ''' <summary>
    ''' Holds a message plus an extensions object with code and requestId. extensions stays Nothing
    ''' when an error has none, so reading its code needs a Nothing check first.
    ''' </summary>
    <DataContract>
    Public Class ShopifyGraphQLError
        <DataMember()> Public message As String
        <DataMember()> Public extensions As ShopifyGraphQLErrorExtension
    End Class
    <DataContract>
    Public Class ShopifyGraphQLErrorExtension
        <DataMember()> Public code As String
        <DataMember()> Public requestId As String
    End Class
    ''' <summary>
    ''' Each data entry maps only product. Any other fields the mutation returns are not mapped and
    ''' are dropped on reading.
    ''' </summary>
    <DataContract>
    Public Class ShopifyGraphQLMutationResult
        <DataMember()> Public product As ShopifyGraphQLProduct
    End Class
    ''' <summary>
    ''' variants follows the edges and node connection shape. The first variant's SKU is
    ''' product.variants.edges(0).node.sku, and its inventory item id is
    ''' product.variants.edges(0).node.inventoryItem.id.
    ''' </summary>
    <DataContract>
    Public Class ShopifyGraphQLProduct
        <DataMember()> Public id As String
        <DataMember()> Public variants As ShopifyGraphQLProductVariants
    End Class
    ''' <summary>
    ''' The edges list starts empty under New. After deserialization it holds one edge per returned
    ''' variant, in the order the reply lists them.
    ''' </summary>
    <DataContract>
    Public Class ShopifyGraphQLProductVariants
        <DataMember()> Public edges As New List(Of ShopifyGraphQLProductVariantEdge)
    End Class
    <DataContract>
    Public Class ShopifyGraphQLProductVariantEdge
        <DataMember()> Public node As ShopifyGraphQLInventory
    End Class
    ''' <summary>
    ''' Models a variant node, whatever its name suggests. It holds the node's id, its sku, and a
    ''' nested inventoryItem whose only mapped member is id.
    ''' </summary>
    <DataContract>
    Public Class ShopifyGraphQLInventory
        <DataMember()> Public id As String
        <DataMember()> Public sku As String
        <DataMember()> Public inventoryItem As ShopifyGraphQLInventoryItem
    End Class
    <DataContract>
    Public Class ShopifyGraphQLInventoryItem
        <DataMember()> Public id As String
    End Class
    ''' <summary>
    ''' Shopify counterpart of WooPBSParams. It has shopify-prefixed server and credential fields
    ''' and three extra members: locationId, nextLink and csvFile. As there, keys are the field
    ''' names as spelled, and every value except the two Booleans is a string.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyPBSParams
        <DataMember> Public funcName As String
        <DataMember> Public dbLocation As String
        <DataMember> Public serverIP As String
        <DataMember> Public db As String
        <DataMember> Public shopifyServerURL As String
        <DataMember> Public shopifyUsername As String
        <DataMember> Public shopifyPassword As String
        <DataMember> Public fromDate As String
        <DataMember> Public toDate As String
        <DataMember> Public state As String
        <DataMember> Public usernameList As String
        <DataMember> Public orderList As String
        <DataMember> Public orderStatus As String
        <DataMember> Public updateFields As String
        <DataMember> Public productFilters As String
        <DataMember> Public prodaltSuppCode As String
        <DataMember> Public dontUpdateStockFlag As String
        <DataMember> Public addNewProducts As Boolean
        <DataMember> Public updateProducts As Boolean
        <DataMember> Public shopifyMiscPart As String
        <DataMember> Public productList As String
        <DataMember> Public locationId As String
        <DataMember> Public nextLink As String
        <DataMember> Public csvFile As String
    End Class
    ''' <summary>
    ''' Product in the REST shape, with every member omitted when unset. images and variants are
    ''' created with New, so an object built in code always writes both arrays, empty if nothing was
    ''' added to them.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyProduct
        <DataMember(Name:="body_html", IsRequired:=False, EmitDefaultValue:=False)> Public body_html As String
        <DataMember(Name:="created_at", IsRequired:=False, EmitDefaultValue:=False)> Public created_at As String
        <DataMember(Name:="id", IsRequired:=False, EmitDefaultValue:=False)> Public id As String
        <DataMember(Name:="images", IsRequired:=False, EmitDefaultValue:=False)> Public images As New List(Of ShopifyProductImage)
        <DataMember(Name:="product_type", IsRequired:=False, EmitDefaultValue:=False)> Public product_type As String
        <DataMember(Name:="published_at", IsRequired:=False, EmitDefaultValue:=False)> Public published_at As String
        <DataMember(Name:="published_scope", IsRequired:=False, EmitDefaultValue:=False)> Public published_scope As String
        <DataMember(Name:="status", IsRequired:=False, EmitDefaultValue:=False)> Public status As String
        <DataMember(Name:="tags", IsRequired:=False, EmitDefaultValue:=False)> Public tags As String
        <DataMember(Name:="title", IsRequired:=False, EmitDefaultValue:=False)> Public title As String
        <DataMember(Name:="updated_at", IsRequired:=False, EmitDefaultValue:=False)> Public updated_at As String
        <DataMember(Name:="vendor", IsRequired:=False, EmitDefaultValue:=False)> Public vendor As String
        ''' <summary>
        ''' Each element is a single variant entry, despite the plural name of the element type.
        ''' </summary>
        <DataMember(Name:="variants", IsRequired:=False, EmitDefaultValue:=False)> Public variants As New List(Of ShopifyProductVariants)

    End Class
    ''' <summary>
    ''' One variant. price and sku are strings. product_id repeats the owning product's id, and
    ''' nothing here keeps the two in step.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyProductVariants
        <DataMember(Name:="id", IsRequired:=False, EmitDefaultValue:=False)> Public id As String
        <DataMember(Name:="product_id", IsRequired:=False, EmitDefaultValue:=False)> Public product_id As String
        <DataMember(Name:="title", IsRequired:=False, EmitDefaultValue:=False)> Public title As String
        <DataMember(Name:="price", IsRequired:=False, EmitDefaultValue:=False)> Public price As String
        <DataMember(Name:="sku", IsRequired:=False, EmitDefaultValue:=False)> Public sku As String

    End Class
    ''' <summary>
    ''' Wrapper for a body with a products array. The list starts empty only for objects made with
    ''' New.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyProductResponse
        <DataMember(Name:="products")> Public products As New List(Of ShopifyProduct)
    End Class
    ''' <summary>
    ''' position, width and height are strings, so ordering images by position needs parsing:
    ''' compared as text, "10" sorts before "2".
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyProductImage
        <DataMember(Name:="id", IsRequired:=False, EmitDefaultValue:=False)> Public id As String
        <DataMember(Name:="product_id", IsRequired:=False, EmitDefaultValue:=False)> Public product_id As String
        <DataMember(Name:="position", IsRequired:=False, EmitDefaultValue:=False)> Public position As String
        <DataMember(Name:="created_at", IsRequired:=False, EmitDefaultValue:=False)> Public created_at As String
        <DataMember(Name:="updated_at", IsRequired:=False, EmitDefaultValue:=False)> Public updated_at As String
        <DataMember(Name:="width", IsRequired:=False, EmitDefaultValue:=False)> Public width As String
        <DataMember(Name:="height", IsRequired:=False, EmitDefaultValue:=False)> Public height As String
        <DataMember(Name:="src", IsRequired:=False, EmitDefaultValue:=False)> Public src As String
    End Class
    ''' <summary>
    ''' Wrapper for a body with an orders array of ShopifyOrder.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyOrderResponse
        <DataMember(Name:="orders")> Public orders As New List(Of ShopifyOrder)
    End Class
    ''' <summary>
    ''' These DataMembers have no EmitDefaultValue setting, so unset members are written as null
    ''' rather than left out. The Woo types above drop them instead.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyShippingAddress
        <DataMember(Name:="first_name")> Public shippingaddressfirstname As String
        <DataMember(Name:="address1")> Public shippingaddressaddress1 As String
        <DataMember(Name:="phone")> Public shippingaddressphone As String
        <DataMember(Name:="city")> Public shippingaddresscity As String
        <DataMember(Name:="zip")> Public shippingaddresszip As String
        <DataMember(Name:="province")> Public shippingaddressprovince As String
        <DataMember(Name:="country")> Public shippingaddresscountry As String
        <DataMember(Name:="last_name")> Public shippingaddresslastname As String
        <DataMember(Name:="address2")> Public shippingaddressaddress2 As String
        <DataMember(Name:="company")> Public shippingaddresscompany As String
        ''' <summary>
        ''' latitude and longitude are kept as strings, so no numeric precision is lost or added on
        ''' reading.
        ''' </summary>
        <DataMember(Name:="latitude")> Public shippingaddresslatitude As String
        <DataMember(Name:="longitude")> Public shippingaddresslongitude As String
        <DataMember(Name:="name")> Public shippingaddressname As String
        <DataMember(Name:="country_code")> Public shippingaddresscountrycode As String
        <DataMember(Name:="province_code")> Public shippingaddressprovincecode As String
    End Class
    ''' <summary>
    ''' One entry of an order's shipping_lines array. price and discounted_price are strings, so a
    ''' discount is the difference of two parsed values: for example, 10.00 minus 7.50 gives 2.50.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyShipping
        <DataMember(Name:="id")> Public shippingid As String
        <DataMember(Name:="carrier_identifier")> Public shippingcarrieridentifier As String
        <DataMember(Name:="code")> Public shippingcode As String
        <DataMember(Name:="delivery_category")> Public shippingdeliverycategory As String
        <DataMember(Name:="discounted_price")> Public shippingdiscountedprice As String
        <DataMember(Name:="phone")> Public shippingphone As String ' Same property for 2 different levels
        <DataMember(Name:="price")> Public shippingprice As String
        <DataMember(Name:="requested_fulfillment_service_id")> Public shippingrequestedfulfillmentserviceid As String
        <DataMember(Name:="source")> Public shippingsource As String
        <DataMember(Name:="title")> Public shippingtitle As String

    End Class
    ''' <summary>
    ''' Same key set as ShopifyShippingAddress, but a separate type. The two cannot be assigned to
    ''' each other, so copying goes member by member. Note that billingcountry_code keeps an
    ''' underscore in its member name while its siblings do not.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyBilling
        <DataMember(Name:="first_name")> Public billingfirstname As String
        <DataMember(Name:="address1")> Public billingaddress1 As String
        <DataMember(Name:="phone")> Public billingphone As String
        <DataMember(Name:="city")> Public billingcity As String
        <DataMember(Name:="zip")> Public billingzip As String
        <DataMember(Name:="province")> Public billingprovince As String
        <DataMember(Name:="country")> Public billingcountry As String
        <DataMember(Name:="last_name")> Public billinglastname As String
        <DataMember(Name:="address2")> Public billingaddress2 As String
        <DataMember(Name:="company")> Public billingcompany As String
        <DataMember(Name:="latitude")> Public billinglatitude As String
        <DataMember(Name:="longitude")> Public billinglongitude As String
        <DataMember(Name:="name")> Public billingname As String
        <DataMember(Name:="country_code")> Public billingcountry_code As String
        <DataMember(Name:="province_code")> Public billingprovincecode As String
    End Class
    ''' <summary>
    ''' Wrapper for a body with a customers array of ShopifyCustomer.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyCustomerResponse
        <DataMember(Name:="customers")> Public customers As New List(Of ShopifyCustomer)
    End Class
    ''' <summary>
    ''' Read both from customer lists and from an order's customer key. Flags such as
    ''' accepts_marketing, verified_email and tax_exempt are typed as String rather than Boolean, so
    ''' callers test them as text.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyCustomer
        <DataMember(Name:="id")> Public customerid As String
        <DataMember(Name:="email")> Public customeremail As String
        <DataMember(Name:="accepts_marketing")> Public customeracceptsmarketing As String
        <DataMember(Name:="created_at")> Public customercreatedat As String
        <DataMember(Name:="updated_at")> Public customerupdatedat As String
        <DataMember(Name:="first_name")> Public customerfirstname As String
        <DataMember(Name:="last_name")> Public customerlastname As String
        <DataMember(Name:="orders_count")> Public customerorderscount As String
        <DataMember(Name:="state")> Public customerstate As String
        <DataMember(Name:="total_spent")> Public customertotalspent As String
        <DataMember(Name:="last_order_id")> Public customerlastorderid As String
        <DataMember(Name:="note")> Public customernote As String
        <DataMember(Name:="verified_email")> Public customerverifiedemail As String
        <DataMember(Name:="multipass_identifier")> Public customermultipassidentifier As String
        <DataMember(Name:="tax_exempt")> Public customertaxexempt As String
        <DataMember(Name:="phone")> Public customerphone As String
        <DataMember(Name:="tags")> Public customertags As String
        <DataMember(Name:="last_order_name")> Public customerlastordername As String
        <DataMember(Name:="currency")> Public customercurrency As String
        <DataMember(Name:="accepts_marketing_updated_at")> Public customeracceptsmarketingupdatedat As String
        <DataMember(Name:="marketing_opt_in_level")> Public customermarketingoptinlevel As String
        <DataMember(Name:="tax_exemptions")> Public customertaxexemptions As String
        <DataMember(Name:="admin_graphql_api_id")> Public customeradmingraphqlapiid As String
    End Class
    ''' <summary>
    ''' Order in the REST shape. It carries id, number, order_number and name, each in its own
    ''' string, and nothing here derives one from another. Amounts such as subtotal_price, total_tax
    ''' and total_price are strings.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyOrder
        <DataMember(Name:="id")> Public orderid As String
        <DataMember(Name:="created_at")> Public ordercreatedat As String
        <DataMember(Name:="email")> Public orderemail As String
        <DataMember(Name:="financial_status")> Public orderfinancialstatus As String
        <DataMember(Name:="fulfillment_status")> Public orderfulfillmentstatus As String
        <DataMember(Name:="location_id")> Public orderlocation_id As String
        <DataMember(Name:="name")> Public ordername As String
        <DataMember(Name:="note")> Public ordernote As String
        <DataMember(Name:="number")> Public ordernumber As String
        <DataMember(Name:="order_number")> Public orderordernumber As String
        <DataMember(Name:="phone")> Public orderphone As String
        <DataMember(Name:="processed_at")> Public orderprocessedat As String
        <DataMember(Name:="processing_method")> Public orderprocessingmethod As String
        <DataMember(Name:="reference")> Public orderreference As String
        <DataMember(Name:="subtotal_price")> Public ordersubtotalprice As String
        <DataMember(Name:="tags")> Public ordertags As String
        <DataMember(Name:="taxes_included")> Public ordertaxesincluded As String
        ''' <summary>
        ''' The field name ordertotallineitemsprice differs from its key "total_line_items_price";
        ''' the key is what is matched.
        ''' </summary>
        <DataMember(Name:="total_line_items_price")> Public ordertotallineitemsprice As String
        <DataMember(Name:="total_price")> Public ordertotalprice As String
        <DataMember(Name:="total_tax")> Public ordertotaltax As String
        <DataMember(Name:="total_weight")> Public ordertotalweight As String
        <DataMember(Name:="updated_at")> Public orderupdatedat As String
        <DataMember(Name:="user_id")> Public orderuserid As String
        ''' <summary>
        ''' line_items and shipping_lines start as empty lists under New, while billing_address,
        ''' customer and shipping_address stay Nothing until read or set.
        ''' </summary>
        <DataMember(Name:="line_items")> Public orderlineitems As New List(Of ShopifyLineItem)
        <DataMember(Name:="billing_address")> Public orderbillingaddress As ShopifyBilling
        <DataMember(Name:="customer")> Public ordercustomer As ShopifyCustomer
        <DataMember(Name:="shipping_lines")> Public ordershippinglines As New List(Of ShopifyShipping)
        <DataMember(Name:="shipping_address")> Public ordershippingaddress As ShopifyShippingAddress
        ''' <summary>
        ''' gateway is a single string on the order, separate from any shipping line.
        ''' </summary>
        <DataMember(Name:="gateway")> Public ordergateway As String
    End Class
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class ShopifyLineItem
        <DataMember(Name:="id")> Public lineid As String
        <DataMember(Name:="fulfillable_quantity")> Public linefulfillablequantity As String
        <DataMember(Name:="fulfillment_service")> Public linefulfillmentservice As String
        <DataMember(Name:="fulfillment_status")> Public linefulfillmentstatus As String
        <DataMember(Name:="name")> Public linename As String
        <DataMember(Name:="price")> Public lineprice As String
        <DataMember(Name:="product_exists")> Public lineproductexists As String
        <DataMember(Name:="product_id")> Public lineproductid As String
        <DataMember(Name:="quantity")> Public linequantity As String
        <DataMember(Name:="requires_shipping")> Public linerequiresshipping As String
        <DataMember(Name:="sku")> Public linesku As String
        <DataMember(Name:="taxable")> Public linetaxable As String
        <DataMember(Name:="title")> Public linetitle As String
        <DataMember(Name:="total_discount")> Public linetotaldiscount As String
        <DataMember(Name:="variant_id")> Public linevariantid As String
        <DataMember(Name:="variant_inventory_management")> Public linevariantinventorymanagement As String
        <DataMember(Name:="variant_title")> Public linevarianttitle As String
        <DataMember(Name:="vendor")> Public linevendor As String
    End Class
    ''' <summary>
    ''' List to hold Xero UID values
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroUIDArrayList
        ''' <summary>
        ''' Groups XeroUIDArray entries in uidArrayCollection under one type string. uidArrayCount,
        ''' recordCount and idCount are plain counters, and nothing here keeps them in step with the
        ''' collection, so whoever fills it must update them. If maxRecs bounds each array, 250 ids
        ''' would need three arrays holding 100, 100 and 50.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public type As String
        ''' <summary>
        ''' Starts at 100 only for objects made with New. A deserializer that skips initializers
        ''' leaves it 0 when the key is absent.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public maxRecs As Integer = 100
        <System.Runtime.Serialization.DataMember()> Public uidArrayCount As Integer
        <System.Runtime.Serialization.DataMember()> Public recordCount As Integer
        <System.Runtime.Serialization.DataMember()> Public idCount As Integer
        <System.Runtime.Serialization.DataMember()> Public uidArrayCollection As New List(Of XeroUIDArray)
    End Class
    ''' <summary>
    ''' List of records that need a payment made
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroUIDArray
        ''' <summary>
        ''' One batch entry. uidArray holds the identifiers, and uidArrayCount is stored beside it
        ''' rather than taken from uidArray.Length, so the two must be set together. uidArray is
        ''' Nothing until assigned.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public funcName As String
        <System.Runtime.Serialization.DataMember()> Public uidArray() As String
        <System.Runtime.Serialization.DataMember()> Public uidArrayCount As Integer
        <System.Runtime.Serialization.DataMember()> Public dx As String
        ''' <summary>
        ''' isCredit has no EmitDefaultValue setting, so False is written and a missing key reads as
        ''' False.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public isCredit As Boolean
    End Class


    ''' <summary>
    ''' Xero parameters
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroPBSParams
        ''' <summary>
        ''' Parameter bag for the Xero integration, with every member keyed by its own name. Members
        ''' given initial values, such as the four max*Recs at 100 and the two status strings, hold
        ''' those values only for objects made with New. A deserializer that skips initializers
        ''' leaves them 0 or Nothing when their keys are missing.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public funcName As String
        <System.Runtime.Serialization.DataMember()> Public dbLocation As String
        <System.Runtime.Serialization.DataMember()> Public serverIP As String
        <System.Runtime.Serialization.DataMember()> Public db As String
        ''' <summary>
        ''' code, state and redirectUri are strings carried as given. Nothing here checks them or
        ''' links them to one another.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public code As String
        <System.Runtime.Serialization.DataMember()> Public state As String
        <System.Runtime.Serialization.DataMember()> Public redirectUri As String
        <System.Runtime.Serialization.DataMember()> Public fromDate As String
        <System.Runtime.Serialization.DataMember()> Public toDate As String
        ''' <summary>
        ''' The export, import and other switches are Booleans without EmitDefaultValue. Each is
        ''' written even when False, and each reads as False when its key is absent.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public exportJournals As Boolean
        <System.Runtime.Serialization.DataMember()> Public exportPurchases As Boolean
        <System.Runtime.Serialization.DataMember()> Public exportSales As Boolean
        <System.Runtime.Serialization.DataMember()> Public exportGIM As Boolean
        <System.Runtime.Serialization.DataMember()> Public importCR As Boolean
        <System.Runtime.Serialization.DataMember()> Public isCredit As Boolean
        <System.Runtime.Serialization.DataMember()> Public glDivision As Boolean
        <System.Runtime.Serialization.DataMember()> Public resetSupplierBalances As Boolean
        ''' <summary>
        ''' fromUID and toUID are strings, so any ordering between them is text ordering unless the
        ''' reader parses them.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public fromUID As String
        <System.Runtime.Serialization.DataMember()> Public toUID As String
        <System.Runtime.Serialization.DataMember()> Public bypassExportFlag As Boolean
        <System.Runtime.Serialization.DataMember()> Public batchID As String
        ''' <summary>
        ''' The four record limits default to 100 each under New. A value read from JSON replaces
        ''' the default, and an absent key can leave 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public maxJournalRecs As Integer = 100
        <System.Runtime.Serialization.DataMember()> Public maxPurchaseRecs As Integer = 100
        <System.Runtime.Serialization.DataMember()> Public maxSaleRecs As Integer = 100
        <System.Runtime.Serialization.DataMember()> Public maxReceiptRecs As Integer = 100
        ''' <summary>
        ''' Tenant and client identifiers and the client secret are ordinary DataMembers, written
        ''' whenever this object is serialized.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public xeroTenantId As String
        <System.Runtime.Serialization.DataMember()> Public xeroClientId As String
        <System.Runtime.Serialization.DataMember()> Public xeroClientSecret As String
        ''' <summary>
        ''' Default status strings used when a caller builds the object with New and does not
        ''' override them.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public xeroInvoiceStatus As String = "AUTHORISED"
        <System.Runtime.Serialization.DataMember()> Public xeroJournalStatus As String = "POSTED"
        <System.Runtime.Serialization.DataMember()> Public csvFile As String
        ''' <summary>
        ''' page is an Integer, so it reads as 0 when its key is missing.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public page As Integer
        <System.Runtime.Serialization.DataMember()> Public cashCust As String = ""
    End Class

    ''' <summary>
    ''' Payments uses a capitalised key, so it matches a body whose array is named Payments. The
    ''' list is not created by default and stays Nothing when absent.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroCreatePaymentResponse
        <System.Runtime.Serialization.DataMember()> Public Payments As List(Of XeroPayment)
    End Class
    ''' <summary>
    ''' Holds a single message string. It is used for both warnings and validation errors in the
    ''' payment, invoice and journal types.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroWarning
        <System.Runtime.Serialization.DataMember()> Public message As String
    End Class
    ''' <summary>
    ''' Unlike XeroCreatePaymentResponse, payments here is lowercase and starts as an empty list
    ''' under New. The two wrappers match differently spelled keys.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroPaymentResponse
        <System.Runtime.Serialization.DataMember()> Public status As String
        <System.Runtime.Serialization.DataMember()> Public payments As New List(Of XeroPayment)
    End Class
    ''' <summary>
    ''' Outgoing wrapper with the same single Payments member as the response type. The list has no
    ''' EmitDefaultValue setting, so leaving it Nothing writes Payments as null.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroCreatePayment
        <System.Runtime.Serialization.DataMember()> Public Payments As List(Of XeroPayment)
    End Class
    ''' <summary>
    ''' One payment. Key spelling follows the member names, so StatusAttributeString, Warnings,
    ''' ValidationErrors and CreditNote are capitalised while paymentID, amount and the rest start
    ''' lowercase.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroPayment
        <System.Runtime.Serialization.DataMember()> Public StatusAttributeString As String
        <System.Runtime.Serialization.DataMember()> Public Warnings As List(Of XeroWarning)
        <System.Runtime.Serialization.DataMember()> Public ValidationErrors As List(Of XeroWarning)
        <System.Runtime.Serialization.DataMember()> Public paymentID As String
        ''' <summary>
        ''' The brackets only escape the Visual Basic keyword; the key is date. The value is a
        ''' string in whatever format the caller supplies.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public [date] As String
        ''' <summary>
        ''' bankAmount and amount are Decimals written even when 0, and each reads as 0 when its key
        ''' is missing.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public bankAmount As Decimal
        <System.Runtime.Serialization.DataMember()> Public amount As Decimal
        <System.Runtime.Serialization.DataMember()> Public reference As String
        <System.Runtime.Serialization.DataMember()> Public paymentType As String
        <System.Runtime.Serialization.DataMember()> Public status As String
        <System.Runtime.Serialization.DataMember()> Public updatedDateUTC As String
        <System.Runtime.Serialization.DataMember()> Public hasAccount As Boolean
        <System.Runtime.Serialization.DataMember()> Public isReconciled As Boolean
        <System.Runtime.Serialization.DataMember()> Public account As XeroGLCode
        ''' <summary>
        ''' invoice and CreditNote both use XeroInvoice, which maps InvoiceNumber and
        ''' CreditNoteNumber side by side. Whichever is unset is written as null.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public invoice As XeroInvoice
        <System.Runtime.Serialization.DataMember()> Public CreditNote As XeroInvoice
        ''' <summary>
        ''' The Boolean flags here read as False when their keys are absent and are always written.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public hasValidationErrors As Boolean
    End Class
    ''' <summary>
    ''' Error body for journals. errorNumber, type and message describe the failure, and elements
    ''' holds journals, each with its own validationErrors and warnings lists. Unlike the invoice
    ''' error body, its lists are not created by default.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroJournalErrorResponse
        <System.Runtime.Serialization.DataMember()> Public errorNumber As Integer
        <System.Runtime.Serialization.DataMember()> Public type As String
        <System.Runtime.Serialization.DataMember()> Public message As String
        <System.Runtime.Serialization.DataMember()> Public elements As List(Of XeroJournal)
        <System.Runtime.Serialization.DataMember()> Public validationErrors As List(Of XeroWarning)
        <System.Runtime.Serialization.DataMember()> Public warnings As List(Of XeroWarning)
    End Class
    ''' <summary>
    ''' Wrapper for a body with a Contacts array, keyed with a capital C as the member is spelled.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroContactsResponse
        <System.Runtime.Serialization.DataMember()> Public Contacts As List(Of XeroContact)
    End Class
    ''' <summary>
    ''' Error body for invoices and credit notes. elements, validationErrors and warnings start as
    ''' empty lists under New. Invoices and CreditNotes let a body carrying either array fit this
    ''' one type.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroInvoiceErrorResponse
        <System.Runtime.Serialization.DataMember()> Public errorNumber As Integer
        <System.Runtime.Serialization.DataMember()> Public type As String
        <System.Runtime.Serialization.DataMember()> Public message As String
        <System.Runtime.Serialization.DataMember()> Public elements As New List(Of XeroInvoice)
        <System.Runtime.Serialization.DataMember()> Public validationErrors As New List(Of XeroWarning)
        <System.Runtime.Serialization.DataMember()> Public warnings As New List(Of XeroWarning)
        ''' <summary>
        ''' IsRequired False means a body lacking Invoices or CreditNotes still reads without error.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(IsRequired:=False)> Public Invoices As New List(Of XeroInvoice)
        <System.Runtime.Serialization.DataMember(IsRequired:=False)> Public CreditNotes As New List(Of XeroInvoice)
    End Class
    ''' <summary>
    ''' Wrapper whose Invoices list is an auto-implemented property. The DataMember sits on the
    ''' property, so the key is Invoices.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroInvoices
        <System.Runtime.Serialization.DataMember()> Public Property Invoices As List(Of XeroInvoice)
    End Class
    ''' <summary>
    ''' Credit notes reuse XeroInvoice, so the same contact and line item shapes serve both.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroCreditNotes
        <System.Runtime.Serialization.DataMember()> Public Property CreditNotes As List(Of XeroInvoice)
    End Class
    ''' <summary>
    ''' Serves invoices and credit notes alike, carrying both InvoiceNumber and CreditNoteNumber.
    ''' The data members are the properties, not the private backing fields, so keys use the
    ''' property spelling. validationErrors and warnings are public fields that start empty under
    ''' New.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroInvoice
        ''' <summary>
        ''' Backing stores for the properties below. They carry no DataMember, so only the property
        ''' values are written.
        ''' </summary>
        Private _RemainingCredit As Decimal
        Private _AmountDue As Decimal
        Private _Type As String
        Private _Contact As XeroContact
        Private _DateString As String
        Private _DueDateString As String
        Private _InvoiceNumber As String
        Private _CreditNoteNumber As String
        Private _Reference As String
        Private _Status As String
        Private _LineItems As List(Of XeroLineItem)
        <System.Runtime.Serialization.DataMember()> Public validationErrors As List(Of XeroWarning) = New List(Of XeroWarning)
        <System.Runtime.Serialization.DataMember()> Public warnings As List(Of XeroWarning) = New List(Of XeroWarning)

        ''' <summary>
        ''' RemainingCredit is a Decimal with no EmitDefaultValue setting, so 0 is written rather
        ''' than omitted. A request that never sets RemainingCredit or AmountDue still sends both as
        ''' 0.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public Property RemainingCredit As Decimal
            Get
                Return _RemainingCredit
            End Get
            Set(ByVal value As Decimal)
                _RemainingCredit = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property AmountDue As Decimal
            Get
                Return _AmountDue
            End Get
            Set(ByVal value As Decimal)
                _AmountDue = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property Type As String
            Get
                Return _Type
            End Get
            Set(ByVal value As String)
                _Type = value
            End Set
        End Property

        ''' <summary>
        ''' Nested contact, written as a full XeroContact object, so its own omission rules apply
        ''' inside it.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public Property Contact As XeroContact
            Get
                Return _Contact
            End Get
            Set(ByVal value As XeroContact)
                _Contact = value
            End Set
        End Property

        ''' <summary>
        ''' DateString and DueDateString are passed as given; no date parsing or formatting happens
        ''' here.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public Property DateString As String
            Get
                Return _DateString
            End Get
            Set(ByVal value As String)
                _DateString = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property DueDateString As String
            Get
                Return _DueDateString
            End Get
            Set(ByVal value As String)
                _DueDateString = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property InvoiceNumber As String
            Get
                Return _InvoiceNumber
            End Get
            Set(ByVal value As String)
                _InvoiceNumber = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property CreditNoteNumber As String
            Get
                Return _CreditNoteNumber
            End Get
            Set(ByVal value As String)
                _CreditNoteNumber = value
            End Set
        End Property

        ''' <summary>
        ''' The only member here with EmitDefaultValue False. Reference is dropped when Nothing,
        ''' while every other unset string in this type is written as null.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> Public Property Reference As String
            Get
                Return _Reference
            End Get
            Set(ByVal value As String)
                _Reference = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property Status As String
            Get
                Return _Status
            End Get
            Set(ByVal value As String)
                _Status = value
            End Set
        End Property

        ''' <summary>
        ''' LineItems is not created by default, so it is Nothing until a caller assigns a list.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public Property LineItems As List(Of XeroLineItem)
            Get
                Return _LineItems
            End Get
            Set(ByVal value As List(Of XeroLineItem))
                _LineItems = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Xero Customer object
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroContact
        ''' <summary>
        ''' Contact for customers and suppliers alike, flagged by IsCustomer and IsSupplier.
        ''' ContactID, FirstName, LastName, EmailAddress, Phones and Addresses are omitted when
        ''' unset. ContactNumber and Name are always written, as null when unset. So a contact given
        ''' only a Name serializes with Name, ContactNumber as null and both flags as false.
        ''' </summary>
        Private _ContactID As String
        Private _ContactNumber As String
        Private _Name As String
        Private _FirstName As String
        Private _LastName As String
        Private _IsSupplier As Boolean
        Private _IsCustomer As Boolean
        Private _EmailAddress As String
        ''' <summary>
        ''' Phones and Addresses are not created by default. Left as Nothing, they are omitted from
        ''' output.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> Public Phones As List(Of XeroPhone)
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> Public Addresses As List(Of XeroAddress)

        ''' <summary>
        ''' Omitted when Nothing, so a contact object without an id writes no ContactID key at all.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> Public Property ContactID As String
            Get
                Return _ContactID
            End Get
            Set(ByVal value As String)
                _ContactID = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property ContactNumber As String
            Get
                Return _ContactNumber
            End Get
            Set(ByVal value As String)
                _ContactNumber = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property Name As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> Public Property FirstName As String
            Get
                Return _FirstName
            End Get
            Set(ByVal value As String)
                _FirstName = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> Public Property LastName As String
            Get
                Return _LastName
            End Get
            Set(ByVal value As String)
                _LastName = value
            End Set
        End Property

        ''' <summary>
        ''' IsSupplier and IsCustomer are plain Booleans, written even when False and read as False
        ''' when absent.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public Property IsSupplier As Boolean
            Get
                Return _IsSupplier
            End Get
            Set(ByVal value As Boolean)
                _IsSupplier = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property IsCustomer As Boolean
            Get
                Return _IsCustomer
            End Get
            Set(ByVal value As Boolean)
                _IsCustomer = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)> Public Property EmailAddress As String
            Get
                Return _EmailAddress
            End Get
            Set(ByVal value As String)
                _EmailAddress = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Address (string, street, city etc)
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroAddress
        ''' <summary>
        ''' Only one address line is mapped. Every member is written, as null when unset.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public AddressType As String
        <System.Runtime.Serialization.DataMember()> Public AddressLine1 As String
        <System.Runtime.Serialization.DataMember()> Public City As String
        <System.Runtime.Serialization.DataMember()> Public PostalCode As String
        <System.Runtime.Serialization.DataMember()> Public AttentionTo As String
    End Class
    ''' <summary>
    ''' Phone numbers
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroPhone
        ''' <summary>
        ''' Each part of the number is a string, so leading zeros survive: an area code 09 stays 09.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public PhoneType As String
        <System.Runtime.Serialization.DataMember()> Public PhoneNumber As String
        <System.Runtime.Serialization.DataMember()> Public PhoneAreaCode As String
        <System.Runtime.Serialization.DataMember()> Public PhoneCountryCode As String
    End Class

    ''' <summary>
    ''' Object containing a line item for an invoice
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroLineItem
        ''' <summary>
        ''' Quantity and UnitAmount are strings, so the line value is not computed here. A caller
        ''' must parse both: for example, "3" and "12.50" give 37.50. All six keys are written, as
        ''' null when unset.
        ''' </summary>
        Private _ItemCode As String
        Private _Description As String
        Private _Quantity As String
        Private _UnitAmount As String
        Private _TaxType As String
        Private _AccountCode As String

        <System.Runtime.Serialization.DataMember()> Public Property ItemCode As String
            Get
                Return _ItemCode
            End Get
            Set(ByVal value As String)
                _ItemCode = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property Description As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property Quantity As String
            Get
                Return _Quantity
            End Get
            Set(ByVal value As String)
                _Quantity = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property UnitAmount As String
            Get
                Return _UnitAmount
            End Get
            Set(ByVal value As String)
                _UnitAmount = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property TaxType As String
            Get
                Return _TaxType
            End Get
            Set(ByVal value As String)
                _TaxType = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property AccountCode As String
            Get
                Return _AccountCode
            End Get
            Set(ByVal value As String)
                _AccountCode = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Object containing ManualJournal data
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroManualJournal
        ''' <summary>
        ''' Wrapper for a list of journals under the key manualJournals. The property has no access
        ''' modifier, which in a class makes it Public. The list stays Nothing until assigned.
        ''' </summary>
        Private _manualJournals As List(Of XeroJournal)
        <System.Runtime.Serialization.DataMember()> Property manualJournals() As List(Of XeroJournal)
            Get
                Return _manualJournals
            End Get
            Set(ByVal value As List(Of XeroJournal))
                _manualJournals = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Object for creating a Journal
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroJournalLine
        ''' <summary>
        ''' Journal line whose lineAmount is a Decimal, unlike the string amounts on XeroLineItem,
        ''' and 0 is still written. No separate member marks a line as debit or credit.
        ''' </summary>
        Private _description As String
        Private _lineAmount As Decimal
        Private _accountCode As String
        Private _taxType As String

        <System.Runtime.Serialization.DataMember()> Public Property description As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property lineAmount As Decimal
            Get
                Return _lineAmount
            End Get
            Set(ByVal value As Decimal)
                _lineAmount = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property accountCode As String
            Get
                Return _accountCode
            End Get
            Set(ByVal value As String)
                _accountCode = value
            End Set
        End Property
        <System.Runtime.Serialization.DataMember()> Public Property taxType As String
            Get
                Return _taxType
            End Get
            Set(ByVal value As String)
                _taxType = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Object containing Xero Journal data
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroJournal
        ''' <summary>
        ''' Mixes public fields (date, status and the two warning lists) with properties (narration,
        ''' lineAmountTypes and journalLines). All are DataMembers, so a serialized journal has
        ''' seven keys regardless of which form each member takes.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public [date] As String
        <System.Runtime.Serialization.DataMember()> Public status As String
        Private _narration As String
        Private _lineAmountTypes As String
        Private _journalLines As List(Of XeroJournalLine)
        <System.Runtime.Serialization.DataMember()> Public validationErrors As List(Of XeroWarning)
        <System.Runtime.Serialization.DataMember()> Public warnings As List(Of XeroWarning)

        <System.Runtime.Serialization.DataMember()> Public Property narration As String
            Get
                Return _narration
            End Get
            Set(ByVal value As String)
                _narration = value
            End Set
        End Property

        <System.Runtime.Serialization.DataMember()> Public Property lineAmountTypes As String
            Get
                Return _lineAmountTypes
            End Get
            Set(ByVal value As String)
                _lineAmountTypes = value
            End Set
        End Property

        ''' <summary>
        ''' journalLines is not created by default, so it must be assigned before any line is added
        ''' to it.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public Property journalLines As List(Of XeroJournalLine)
            Get
                Return _journalLines
            End Get
            Set(ByVal value As List(Of XeroJournalLine))
                _journalLines = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Object containing GL code data
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroGLCodesResponse
        ''' <summary>
        ''' Response holding accounts alongside the id, status, providerName and dateTimeUtc
        ''' strings. The accounts list is Nothing when its key is absent.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()> Public id As String
        <System.Runtime.Serialization.DataMember()> Public status As String
        <System.Runtime.Serialization.DataMember()> Public providerName As String
        <System.Runtime.Serialization.DataMember()> Public dateTimeUtc As String
        <System.Runtime.Serialization.DataMember()> Public accounts As List(Of XeroGLCode)
    End Class
    ''' <summary>
    ''' Account entry, also nested in XeroPayment.account. EnablePaymentsToAccount is a Boolean that
    ''' reads False when absent, and it is the only capitalised key in this type.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroGLCode
        <System.Runtime.Serialization.DataMember()> Public accountID As String
        <System.Runtime.Serialization.DataMember()> Public code As String
        <System.Runtime.Serialization.DataMember()> Public name As String
        <System.Runtime.Serialization.DataMember()> Public status As String
        <System.Runtime.Serialization.DataMember()> Public type As String
        <System.Runtime.Serialization.DataMember()> Public description As String
        <System.Runtime.Serialization.DataMember()> Public systemAccount As String
        <System.Runtime.Serialization.DataMember()> Public EnablePaymentsToAccount As Boolean
    End Class
    ''' <summary>
    ''' Xero tenant object
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroTenant
        ''' <summary>
        ''' All seven members are strings, including the two date stamps, so no date parsing happens
        ''' on reading.
        ''' </summary>
        <DataMember()> Public id As String
        <DataMember()> Public authEventId As String
        <DataMember()> Public tenantId As String
        <DataMember()> Public tenantType As String
        <DataMember()> Public tenantName As String
        <DataMember()> Public createdDateUtc As String
        <DataMember()> Public updatedDateUtc As String
    End Class
    ''' <summary>
    ''' Token reply with snake_case keys taken from the member names. expires_in is a string, while
    ''' expiry_date is the only Date member. If a body has no expiry_date key it keeps
    ''' Date.MinValue, so any comparison with the current time finds it in the past. Deriving it
    ''' from expires_in means parsing that string first and adding the seconds.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute()>
    Public Class XeroAccessToken
        <DataMember()> Public access_token As String
        <DataMember()> Public refresh_token As String
        <DataMember()> Public expires_in As String
        <DataMember()> Public token_type As String
        <DataMember()> Public id_token As String
        <DataMember()> Public scope As String
        <DataMember()> Public expiry_date As Date
    End Class
End Module
