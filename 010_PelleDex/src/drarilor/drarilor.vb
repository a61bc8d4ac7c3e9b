' Defines the XML data shapes exchanged with a web service and the completion argument types for
' its asynchronous calls. The data classes are plain property bags over private fields. There are
' request shapes (IndividualInputParams with one SKU and ListInputParams with an array of SKUs,
' each with UserId and Password) and response shapes that nest a status object with arrays of
' per-SKU or per-location records. XmlSerializer maps each public property to a child element
' named after it, in the namespace given by XmlTypeAttribute, so property names and the two
' XmlElementAttribute overrides fix the XML format. Each completion class stores an Object array
' at construction, and its Result property returns the first entry, converted, only after
' rethrowing any error or cancellation recorded by the base class. No setter here validates or
' transforms data; whatever the serializer or a caller assigns is returned unchanged.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace drarilor

    ''' <summary>
    ''' Every data class in this namespace carries the same attribute set. DebuggerStepThrough makes
    ''' the debugger step over these accessors, and Serializable lets runtime formatters copy the
    ''' private backing fields. XmlType binds the type to the namespace named in the attribute, so
    ''' changing that string changes which XML the type matches. DesignerCategory("code") keeps the
    ''' class opening in the code editor. ThumbnailResultsClass pairs one status block with an array
    ''' of per-SKU thumbnail records.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ThumbnailResultsClass

        ''' <summary>
        ''' Stays Nothing when the XML has no ResponseStatus element, so code reading
        ''' ResponseStatus.StatusCode needs a null check first.
        ''' </summary>
        Private responseStatusField As ResultsStatus

        ''' <summary>
        ''' Serialized as a wrapper element named SkuThumbnailsResults, with one ThumbnailImagePath
        ''' child per entry. A missing wrapper leaves this field Nothing, while an empty wrapper
        ''' gives a zero-length array, so callers must handle both cases.
        ''' </summary>
        Private skuThumbnailsResultsField() As ThumbnailImagePath

        ''' <summary>
        ''' The getter and setter pass the ResultsStatus reference straight through, so editing the
        ''' returned object edits this instance's status.
        ''' </summary>
        Public Property ResponseStatus() As ResultsStatus
            Get
                Return Me.responseStatusField
            End Get
            Set
                Me.responseStatusField = value
            End Set
        End Property

        ''' <summary>
        ''' The setter keeps the caller's array itself, not a copy, so later writes into that array
        ''' show up here and in any XML produced afterwards.
        ''' </summary>
        Public Property SkuThumbnailsResults() As ThumbnailImagePath()
            Get
                Return Me.skuThumbnailsResultsField
            End Get
            Set
                Me.skuThumbnailsResultsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Status block used by ThumbnailResultsClass and IndividualResultsClass.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ResultsStatus

        ''' <summary>
        ''' An Integer field defaults to 0, and it also holds 0 after deserializing XML without a
        ''' StatusCode element, so a genuine code of 0 and a missing code look the same.
        ''' </summary>
        Private statusCodeField As Integer

        ''' <summary>
        ''' Free-text status. It is Nothing when absent, and no length or format rule is applied.
        ''' </summary>
        Private statusField As String

        ''' <summary>
        ''' A plain pass-through; any meaning of particular code values belongs to the code that
        ''' reads it.
        ''' </summary>
        Public Property StatusCode() As Integer
            Get
                Return Me.statusCodeField
            End Get
            Set
                Me.statusCodeField = value
            End Set
        End Property

        ''' <summary>
        ''' Returned exactly as stored, with no trimming or case change.
        ''' </summary>
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One stock record: two integer identifiers plus a location name and a stock level, each
    ''' mapped to a child element named after its property. VendorStockReturn carries an array of
    ''' these.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VendorStockLevelResult

        ''' <summary>
        ''' AgentId and PartId default to 0 when the matching elements are missing, so 0 cannot be
        ''' taken as a valid id without outside knowledge.
        ''' </summary>
        Private agentIdField As Integer

        Private partIdField As Integer

        ''' <summary>
        ''' Location name as text; Nothing when the element is absent.
        ''' </summary>
        Private locationNameField As String

        ''' <summary>
        ''' The stock level is kept as a String, not a number. A value such as "12" arrives as text,
        ''' so any arithmetic needs an explicit parse by the caller, which must also handle Nothing
        ''' or non-numeric text.
        ''' </summary>
        Private locationStockLevelField As String

        ''' <summary>
        ''' Filled by the serializer from the AgentId element or set by callers building a record;
        ''' there is no range check.
        ''' </summary>
        Public Property AgentId() As Integer
            Get
                Return Me.agentIdField
            End Get
            Set
                Me.agentIdField = value
            End Set
        End Property

        ''' <summary>
        ''' Behaves like AgentId: stored and returned unchanged.
        ''' </summary>
        Public Property PartId() As Integer
            Get
                Return Me.partIdField
            End Get
            Set
                Me.partIdField = value
            End Set
        End Property

        Public Property LocationName() As String
            Get
                Return Me.locationNameField
            End Get
            Set
                Me.locationNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the raw text. Two records for the same location are not merged or summed here.
        ''' </summary>
        Public Property LocationStockLevel() As String
            Get
                Return Me.locationStockLevelField
            End Get
            Set
                Me.locationStockLevelField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Status pair reported alongside stock results: an integer flag and a message text. This class
    ''' does not restrict the integer to any set of values.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AgentsStatusReturn

        ''' <summary>
        ''' The XML element name comes from the property name Sucess exactly as spelled. Renaming
        ''' the property would stop existing XML from filling this field.
        ''' </summary>
        Private sucessField As Integer

        ''' <summary>
        ''' Message text; Nothing when the XML omits it.
        ''' </summary>
        Private messageField As String

        ''' <summary>
        ''' Integer pass-through that defaults to 0 when unset.
        ''' </summary>
        Public Property Sucess() As Integer
            Get
                Return Me.sucessField
            End Get
            Set
                Me.sucessField = value
            End Set
        End Property

        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Response wrapper that combines an AgentsStatusReturn with an array of VendorStockLevelResult
    ''' records, serialized under the element names Status and StockLevels.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VendorStockReturn

        ''' <summary>
        ''' Nothing until it is assigned or deserialized from a Status element.
        ''' </summary>
        Private statusField As AgentsStatusReturn

        ''' <summary>
        ''' Serialized as a StockLevels wrapper with one VendorStockLevelResult child per entry, in
        ''' array order. The array may be Nothing or empty, depending on the XML.
        ''' </summary>
        Private stockLevelsField() As VendorStockLevelResult

        Public Property Status() As AgentsStatusReturn
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property

        ''' <summary>
        ''' Hands out the stored array reference; replacing an element through it changes this
        ''' response object.
        ''' </summary>
        Public Property StockLevels() As VendorStockLevelResult()
            Get
                Return Me.stockLevelsField
            End Get
            Set
                Me.stockLevelsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Request shape for a single-SKU lookup: a numeric user id, a password string and one SKU
    ''' string, serialized as three child elements named after the properties.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class IndividualInputParams

        ''' <summary>
        ''' Defaults to 0 when never set, and 0 is what would be sent if a caller forgets to assign
        ''' it.
        ''' </summary>
        Private userIdField As Integer

        ''' <summary>
        ''' Held as an ordinary String and written into the XML as element text; the only encoding
        ''' applied is XML escaping.
        ''' </summary>
        Private passwordField As String

        ''' <summary>
        ''' Holds a single SKU; ListInputParams is the array form of the same request.
        ''' </summary>
        Private sKUField As String

        Public Property UserId() As Integer
            Get
                Return Me.userIdField
            End Get
            Set
                Me.userIdField = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as given. Whitespace or case differences in the SKU are not normalized here.
        ''' </summary>
        Public Property SKU() As String
            Get
                Return Me.sKUField
            End Get
            Set
                Me.sKUField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One specification line for a SKU: a title and a value, both free strings.
    ''' IndividualResultsClass holds an array of these.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Specifications

        ''' <summary>
        ''' The SKU is repeated on each record, so records for different SKUs can share one array
        ''' and still be told apart.
        ''' </summary>
        Private sKUField As String

        Private specificationTitleField As String

        ''' <summary>
        ''' Specification text is kept verbatim; any structure inside it is not parsed here.
        ''' </summary>
        Private specificationField As String

        Public Property SKU() As String
            Get
                Return Me.sKUField
            End Get
            Set
                Me.sKUField = value
            End Set
        End Property

        Public Property SpecificationTitle() As String
            Get
                Return Me.specificationTitleField
            End Get
            Set
                Me.specificationTitleField = value
            End Set
        End Property

        Public Property Specification() As String
            Get
                Return Me.specificationField
            End Get
            Set
                Me.specificationField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Links a SKU to a single technical path string.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class TechPath

        Private sKUField As String

        ''' <summary>
        ''' Backing field for TechPath1. Its XML element name is set by the attribute on the
        ''' property, not by this field's name.
        ''' </summary>
        Private techPath1Field As String

        Public Property SKU() As String
            Get
                Return Me.sKUField
            End Get
            Set
                Me.sKUField = value
            End Set
        End Property

        ''' <summary>
        ''' The attribute keeps the element name TechPath in the XML while the property is called
        ''' TechPath1. Without it, the serializer would look for a TechPath1 element and leave this
        ''' value Nothing on read.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("TechPath")>  _
        Public Property TechPath1() As String
            Get
                Return Me.techPath1Field
            End Get
            Set
                Me.techPath1Field = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Links a SKU to one image path. It has the same element layout as TechPath, with ImagePath as
    ''' the path element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ImagePath

        Private sKUField As String

        Private imagePath1Field As String

        Public Property SKU() As String
            Get
                Return Me.sKUField
            End Get
            Set
                Me.sKUField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlElement maps the ImagePath element onto ImagePath1; without it the property would
        ''' serialize as ImagePath1. ThumbnailImagePath reaches the same element name through a
        ''' property that is actually named ImagePath.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("ImagePath")>  _
        Public Property ImagePath1() As String
            Get
                Return Me.imagePath1Field
            End Get
            Set
                Me.imagePath1Field = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Single-SKU response holding one status block plus three separate arrays: images, technical
    ''' paths and specifications. Nothing here links an image entry to a specification entry except
    ''' the SKU each record carries.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class IndividualResultsClass

        ''' <summary>
        ''' Nothing when the XML lacks a ResponseStatus element; check it before reading the status
        ''' code or text.
        ''' </summary>
        Private responseStatusField As ResultsStatus

        ''' <summary>
        ''' Serialized as SkuImageResults with ImagePath children; each child's path is read through
        ''' ImagePath1.
        ''' </summary>
        Private skuImageResultsField() As ImagePath

        ''' <summary>
        ''' Serialized as SkuTechResults with TechPath children; each child's path is read through
        ''' TechPath1.
        ''' </summary>
        Private skuTechResultsField() As TechPath

        ''' <summary>
        ''' Serialized as a Specifications wrapper whose items are also named Specifications,
        ''' because the item element takes the type name.
        ''' </summary>
        Private specificationsField() As Specifications

        Public Property ResponseStatus() As ResultsStatus
            Get
                Return Me.responseStatusField
            End Get
            Set
                Me.responseStatusField = value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores the array reference. No check ties the lengths of the three result
        ''' arrays together.
        ''' </summary>
        Public Property SkuImageResults() As ImagePath()
            Get
                Return Me.skuImageResultsField
            End Get
            Set
                Me.skuImageResultsField = value
            End Set
        End Property

        Public Property SkuTechResults() As TechPath()
            Get
                Return Me.skuTechResultsField
            End Get
            Set
                Me.skuTechResultsField = value
            End Set
        End Property

        Public Property Specifications() As Specifications()
            Get
                Return Me.specificationsField
            End Get
            Set
                Me.specificationsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Request shape for a multi-SKU lookup: the same credentials as IndividualInputParams, but SKU
    ''' is an array.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ListInputParams

        Private userIdField As Integer

        Private passwordField As String

        ''' <summary>
        ''' Serialized as an SKU wrapper whose items use the default element name for strings,
        ''' string. A Nothing array writes no SKU element at all, and an empty array writes an empty
        ''' wrapper.
        ''' </summary>
        Private sKUField() As String

        Public Property UserId() As Integer
            Get
                Return Me.userIdField
            End Get
            Set
                Me.userIdField = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property

        ''' <summary>
        ''' Duplicate SKUs are kept exactly as given; no de-duplication or sorting happens here.
        ''' </summary>
        Public Property SKU() As String()
            Get
                Return Me.sKUField
            End Get
            Set
                Me.sKUField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One SKU and thumbnail path pair inside ThumbnailResultsClass.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://teltenix.com.au/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ThumbnailImagePath

        Private sKUField As String

        ''' <summary>
        ''' Path text as received; nothing checks that it is a valid path or address.
        ''' </summary>
        Private imagePathField As String

        Public Property SKU() As String
            Get
                Return Me.sKUField
            End Get
            Set
                Me.sKUField = value
            End Set
        End Property

        ''' <summary>
        ''' The property name ImagePath gives the element name directly, so no XmlElement attribute
        ''' is needed here, unlike the ImagePath class.
        ''' </summary>
        Public Property ImagePath() As String
            Get
                Return Me.imagePathField
            End Get
            Set
                Me.imagePathField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Completion data for a call whose single return value is a Boolean. Like every completion
    ''' class below, it inherits Error, Cancelled and UserState from AsyncCompletedEventArgs and
    ''' adds only Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Raw return values of the finished call. Only index 0 is read, so any later entries are
        ''' ignored.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend constructor, so only code in this assembly can create instances. The exception,
        ''' cancelled flag and user state go to the base class, which is what
        ''' RaiseExceptionIfNecessary later inspects.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Reading Result is allowed without first checking Error or Cancelled, but in those cases
        ''' it throws instead of returning a value.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws a TargetInvocationException wrapping Error when an error was recorded, or
                ' InvalidOperationException when the call was cancelled. As a result, results(0)
                ' is only touched for a successful completion.
                Me.RaiseExceptionIfNecessary
                ' CType converts the boxed value. A boxed True returns True, a Nothing entry
                ' returns False, and a value that cannot convert throws InvalidCastException. A
                ' Nothing or empty results array fails here with a null reference or index error.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose Result is the DataSet returned by the finished call. Apart from the
    ''' result type, it has the same layout as GetStatusCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VehicleInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Expected to hold a DataSet, or Nothing, at element 0.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' The arguments are not checked. A Nothing results array is accepted here and only fails
        ''' when Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' CType on a reference type: Nothing passes through as Nothing, a DataSet comes
                ' back as the same instance, and any other object throws InvalidCastException.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same completion layout, with a DataSet result read from index 0 of the stored array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VehicleInfoCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' The exception argument is Nothing for a successful call; a non-Nothing value makes every
        ''' later read of Result throw.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' Each read casts the same array element, so repeated reads return one shared
                ' DataSet instance, and edits to its tables are seen by every reader.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data carrying a DataSet result; how many tables or rows it holds is not checked
    ''' here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetPartIdCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' The results array is stored by reference, not copied.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' An empty DataSet and a Nothing result are returned as they are; callers must
                ' tell the two apart themselves.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data with a DataSet result, guarded by the base class error and cancellation
    ''' state.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetPartDetailsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' The check runs on every read, so a failed completion throws each time Result is
                ' accessed, not just the first time.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose DataSet result is exposed read-only; the private array cannot be
    ''' replaced through this class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartGroupsSubsetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' UserState passes through to the base class, so a handler can use it to tell overlapping
        ''' calls apart.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' A non-DataSet value at index 0 throws InvalidCastException here rather than
                ' returning Nothing.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern again: stored Object array, guarded read, DataSet cast of the first entry.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartGroupsSubsetCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' The cancelled flag set here makes Result throw InvalidOperationException instead of
        ''' returning data.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 is the only one used; additional return values in the array stay
                ' unreachable through this class.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for another DataSet-returning call, built only from inside this assembly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartGroupsVehicleCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' When Error is set, the exception thrown here is a TargetInvocationException, and
                ' the original error is its InnerException.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' DataSet completion data; Result has no setter, so consumers can only read the outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartGroupsSubGroupsVehicleCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' Every argument is forwarded or stored without validation.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' The same DataSet reference is returned on each successful read; nothing is
                ' cloned.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose Result surfaces the DataSet at index 0 after the base class state
    ''' check.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartGroupsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' The exception may be Nothing, and cancelled may be False, for a normal completion; only
        ''' that combination lets Result return.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing entry gives a Nothing Result rather than an empty DataSet.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same completion layout, with a DataSet result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartGroupsCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast needs element 0 to be a DataSet or Nothing; otherwise reading Result
                ' throws InvalidCastException.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' DataSet completion data, read through the guarded Result property.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartGroupsSubGroupsCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Check Error or Cancelled in the handler before reading Result to avoid an
                ' exception inside the event handler.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data with a DataSet result, following the same pattern as the classes above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartGroupsSubGroupsSubcatCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' A zero-length results array makes this line throw an index error even after a
                ' successful completion.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data holding a DataSet result from a finished call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SubGroupsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Rethrows the recorded failure before any array access, so no partial data is
                ' returned on error.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same DataSet completion layout.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SubGroupsCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' Called with the raw results array; this class neither copies nor checks its length.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast returns the shared DataSet instance; disposing it affects every holder
                ' of this Result.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose Result is a DataSet.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartsListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' Only the first entry of the stored array is converted and returned.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' DataSet completion data; Error, Cancelled and UserState come from the base class unchanged.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartsListACompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' When cancelled, InvalidOperationException is thrown here, and the array is never
                ' read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern, with a DataSet result read from index 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartsListBCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing entry gives a Nothing result; any table access on it then raises a
                ' null reference error in the caller.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data carrying a DataSet result, exposed read-only.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartBomCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' Friend access keeps construction inside this assembly; other code only receives finished
        ''' instances.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the stored DataSet reference directly, with no table or row checks.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' DataSet completion data using the same guarded Result pattern.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartsListQACompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' A recorded error is wrapped, not returned, so handlers see a
                ' TargetInvocationException when reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same completion layout, with a DataSet result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartsListCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' InvalidCastException is raised here if the first entry is some other type.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose Result is the DataSet at index 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PartListingInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' Repeated reads give the same instance; nothing is recomputed or refetched.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' DataSet completion data, built only within this assembly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VehicleQueryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' No value is returned until the base class confirms there was neither an error
                ' nor a cancellation.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same guarded pattern, with a DataSet result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VehicleQueryACompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' The result may be Nothing even on success if that is what the results array
                ' held.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data carrying a DataSet result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VehicleQueryBCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' The base class keeps the exception, cancelled flag and user state; this class keeps only
        ''' the results array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' DataSet completion data following the shared pattern.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VehicleQueryCMIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' Only element 0 is cast; the array length is not checked beforehand.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same completion layout, with a DataSet result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VehicleQueryCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Throws instead of returning when the call failed or was cancelled, on every
                ' read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose Result is a DataSet from the finished call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AdminACompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the stored reference, so changes made to the DataSet by one handler are
                ' visible to the next.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' DataSet completion data, the last one here using the same guarded Result pattern.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AdvancedCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' Stores the raw results array, and hands the exception, cancelled flag and user state to
        ''' AsyncCompletedEventArgs.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' A DataSet or Nothing is returned, and any other value throws
                ' InvalidCastException.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

End Namespace
