' Holds the settings of the Xero, WooCommerce and Shopify routines in one request type that
' converts to and from each platform's parameter class. Every conversion runs through CopyFields,
' which pairs public fields by name and type through reflection. A field therefore crosses over
' only when both classes declare it with the same name and type, and any other field keeps its
' default. The DataContract and DataMember attributes mark what DataContractJsonSerializer writes
' and reads. XeroPBSParams gains more Xero-only members here, and the shared type does not carry
' them.
Option Compare Text

Imports System.Runtime.Serialization
Imports System.Reflection

Partial Module Models

    ''' <summary>
    ''' The common parameter object of the Xero, WooCommerce and Shopify routines: it holds the
    ''' fields of all three *PBSParams classes and converts to and from each by field name.
    ''' </summary>
    <DataContract()>
    Public Class SerializableGenRequest
        ''' <summary>
        ''' Names and types here must match the platform classes' fields exactly, because CopyFields
        ''' pairs them by name. A field that is renamed or retyped on one side is skipped without
        ''' any report.
        ''' </summary>
        <DataMember> Public funcName As String
        <DataMember> Public dbLocation As String
        <DataMember> Public serverIP As String
        <DataMember> Public db As String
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
        <DataMember> Public productList As String
        <DataMember> Public csvFile As String
        <DataMember> Public wooServerURL As String
        <DataMember> Public wooUsername As String
        <DataMember> Public wooPassword As String
        <DataMember> Public wooMiscPart As String
        <DataMember> Public shopifyServerURL As String
        <DataMember> Public shopifyUsername As String
        <DataMember> Public shopifyPassword As String
        <DataMember> Public shopifyMiscPart As String
        <DataMember> Public locationId As String
        <DataMember> Public nextLink As String
        <DataMember> Public code As String
        <DataMember> Public redirectUri As String
        <DataMember> Public isCredit As Boolean
        <DataMember> Public page As Integer
        <DataMember> Public xeroTenantId As String
        <DataMember> Public xeroClientId As String
        <DataMember> Public xeroClientSecret As String

        ''' <summary>
        ''' Creates a new T and fills each public field of T from the same-named public field of src
        ''' when the two types are identical. Type.GetField matches names case-sensitively, and
        ''' Option Compare Text does not change that. A Nothing source gives a T with every field at
        ''' its default.
        ''' </summary>
        Private Shared Function CopyFields(Of T As New)(src As Object) As T
            Dim dst As New T
            If src Is Nothing Then Return dst
            For Each f As FieldInfo In GetType(T).GetFields()
                Dim sf As FieldInfo = src.GetType().GetField(f.Name)
                ' The types must match exactly. A source Integer field will not fill a String
                ' field of the same name, so no conversion happens and no exception is thrown.
                If sf IsNot Nothing AndAlso sf.FieldType Is f.FieldType Then f.SetValue(dst, sf.GetValue(src))
            Next
            Return dst
        End Function

        Public Shared Widening Operator CType(p As XeroPBSParams) As SerializableGenRequest
            Return CopyFields(Of SerializableGenRequest)(p)
        End Operator
        Public Shared Widening Operator CType(p As WooPBSParams) As SerializableGenRequest
            Return CopyFields(Of SerializableGenRequest)(p)
        End Operator
        Public Shared Widening Operator CType(p As ShopifyPBSParams) As SerializableGenRequest
            Return CopyFields(Of SerializableGenRequest)(p)
        End Operator
        ''' <summary>
        ''' Fields the shared type lacks, such as accessToken or xeroCompanyUID, come back at their
        ''' defaults on the resulting XeroPBSParams. Only the shared fields survive a round trip.
        ''' </summary>
        Public Shared Widening Operator CType(p As SerializableGenRequest) As XeroPBSParams
            Return CopyFields(Of XeroPBSParams)(p)
        End Operator
        Public Shared Widening Operator CType(p As SerializableGenRequest) As WooPBSParams
            Return CopyFields(Of WooPBSParams)(p)
        End Operator
        Public Shared Widening Operator CType(p As SerializableGenRequest) As ShopifyPBSParams
            Return CopyFields(Of ShopifyPBSParams)(p)
        End Operator
    End Class

    ''' <summary>
    ''' A credit note sent to Xero: an invoice record carrying CreditNoteNumber.
    ''' </summary>
    <DataContract()>
    Public Class XeroCreditNoteItem
        Inherits XeroInvoice
    End Class

    <DataContract()>
    Public Class TrackingCategory
        <DataMember> Public Name As String
        <DataMember> Public [Option] As String
    End Class

    Partial Public Class XeroPBSParams
        <DataMember()> Public accessToken As String
        <DataMember()> Public fileLocation As String
        <DataMember()> Public isSalesPrepayment As Boolean
        <DataMember()> Public jrnlExportItemNo As Integer
        <DataMember()> Public jrnlsMethod As Integer
        <DataMember()> Public jrnlsacct As Integer
        <DataMember()> Public recreateSalesArray As Boolean
        <DataMember()> Public stockTable As String
        <DataMember()> Public trackingCategories As Integer
        <DataMember()> Public xeroCompanyUID As String
    End Class
End Module
