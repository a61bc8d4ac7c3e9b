' Holds the completion event arguments for a set of asynchronous calls, along with the delegate
' types that handlers of those completion events must match. Each event-args class inherits
' AsyncCompletedEventArgs, and its Friend constructor takes four things: the call's raw output
' array, any exception, the cancellation flag and the caller's user state. Its Result property
' first lets the base class throw for a failed or cancelled call, then reads element 0 of that
' array. Most classes expose a String; GetPBSData, GetProductPriceDS and GetPDAStocktake expose a
' DataSet. A handler should check Error or Cancelled before reading Result, or be ready for Result
' to throw.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PeltaLiaServerWeb

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateCustomerOrderDXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Raw outputs of the finished call. Only element 0 is ever read, and nothing checks the
        ''' array's length or element type until Result is accessed.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend, so only code in this assembly builds these arguments from a call's outputs and
        ''' outcome. Instances are handed to handlers of type
        ''' UpdateCustomerOrderDXCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the exception as Error, the flag as Cancelled and the state as
            ' UserState. UserState is what lets a caller with several calls in flight tell this
            ' completion apart from the others.
            MyBase.New(exception, cancelled, userState)
            ' The array reference itself is stored, not a copy, so Result sees whatever the array
            ' holds at the moment it is read.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Must run before the array is touched. If Error is set, this throws a
                ' TargetInvocationException wrapping it; if Cancelled is True, it throws
                ' InvalidOperationException. A failed call therefore surfaces its own cause
                ' instead of an indexing fault.
                Me.RaiseExceptionIfNecessary
                ' CType from Object to String uses the Visual Basic runtime conversion. Nothing
                ' comes back as Nothing, and a non-string is converted rather than rejected, so
                ' outputs {42} would yield "42". A Nothing or empty array throws here.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateCustomerOrderDSCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Same storage role as in the order DX arguments: element 0 carries the String outcome of
        ''' the DS order update.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Instances reach handlers of type UpdateCustomerOrderDSCompletedEventHandler. The
        ''' outputs, error, flag and state are all fixed at construction, and nothing here can
        ''' change them afterwards.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Passing the exception up is what makes the base Error property non-Nothing for a
            ' failed call, which in turn makes Result throw.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Example: with outputs {"OK"}, Error Nothing and Cancelled False, this returns
                ' normally. With Cancelled True, it throws even though element 0 holds "OK".
                Me.RaiseExceptionIfNecessary
                ' Only reached once the call is known to have succeeded, so the first output is
                ' taken as the answer.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateCustomerInvoiceDXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Output array for the invoice DX update; its first slot is the String result.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Paired with UpdateCustomerInvoiceDXCompletedEventHandler, whose second parameter is this
        ''' type.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Kept by reference, so later writes to the same array by its creator would show
            ' through Result.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' A handler that reads Result without first checking Error has to catch the
                ' TargetInvocationException raised here; its InnerException is the original
                ' failure.
                Me.RaiseExceptionIfNecessary
                ' Reading Result twice converts element 0 each time, because the value is not
                ' cached.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdatePartListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First slot holds the String returned for the part list update.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' The constructor does no validation: a Nothing or empty results array is accepted and
        ''' only fails when Result is read on a successful call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Error, Cancelled and UserState are read from the base class and are safe to inspect
            ' without triggering the throw that Result performs.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' The error check comes first by design; swapping these two lines would let a
                ' failed call report an indexing error instead of its real cause.
                Me.RaiseExceptionIfNecessary
                ' Result type is String, and it is handed to UpdatePartListCompletedEventHandler
                ' subscribers through this property.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetRefPartsDXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Outputs for the reference-parts DX lookup; only index 0 matters.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Built only inside this assembly and delivered to GetRefPartsDXCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' No copy is taken, so this instance shares the array with whoever created it.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws for an error or a cancellation before any output is examined.
                Me.RaiseExceptionIfNecessary
                ' The String conversion returns Nothing unchanged when the first output is
                ' Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetSCAPartsDXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First slot holds the String outcome of the SCA parts DX lookup.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Consumers subscribe with GetSCAPartsDXCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is stored as given; its length is never checked.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' When Cancelled is True, this throws InvalidOperationException regardless of what
                ' the outputs hold.
                Me.RaiseExceptionIfNecessary
                ' An empty outputs array makes this index throw IndexOutOfRangeException on a call
                ' that otherwise succeeded.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetPartAndRefDXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Outputs for the combined part-and-reference DX lookup.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Delivered to GetPartAndRefDXCompletedEventHandler subscribers; the user state passed
        ''' here is returned unchanged by UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stored without inspection, so any problem with the outputs shows up only at Result.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Error takes effect before Cancelled is ever consulted, since an error is checked
                ' first.
                Me.RaiseExceptionIfNecessary
                ' The value is a String even when it represents a quantity or a list; any parsing
                ' is left to the handler.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetPartQtyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First output of the part quantity call, delivered as a String.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Matches GetPartQtyCompletedEventHandler; the sender parameter of that delegate is
        ''' separate from these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' A shared reference, not a snapshot of the outputs.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Guards the read below against a failed or cancelled call.
                Me.RaiseExceptionIfNecessary
                ' Example: outputs {12} would be converted and returned as "12" by the Visual
                ' Basic String conversion, rather than causing a cast failure.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Outputs for the GetDX call; index 0 is the String answer.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Handlers use GetDXCompletedEventHandler to receive this type.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Kept as-is for the deferred read in Result.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Reading Result is the only member here that can throw because of the call's
                ' outcome.
                Me.RaiseExceptionIfNecessary
                ' Nothing in element 0 yields a Nothing String, not an empty one.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetRDXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First slot carries the GetRDX String result.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Paired with GetRDXCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Array shared with its creator and never modified here.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' The failure check stays ahead of the indexing so the caller sees the original
                ' error.
                Me.RaiseExceptionIfNecessary
                ' Converts element 0 on every read of Result.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetXMLDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Outputs of the XML data call; the first is returned as a String and is not parsed here.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Received by GetXMLDataCompletedEventHandler subscribers.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The constructor only records state; no XML is read or checked.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' A failed call throws here, wrapped in TargetInvocationException.
                Me.RaiseExceptionIfNecessary
                ' Any XML content comes back as raw text; loading it into a document is up to the
                ' handler.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDSXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First output of the GetDSX call, as a String.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Delivered through GetDSXCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stored by reference for the later read.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Cancellation and errors are turned into exceptions before the output is read.
                Me.RaiseExceptionIfNecessary
                ' A Nothing or empty outputs array fails here only when the call succeeded.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SeekDSXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Outputs for the SeekDSX call; index 0 holds the String result.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend constructor, like the others, so outside code cannot fabricate completed results
        ''' of this type.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' No defensive copy is made.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws on error or cancellation before the value is exposed.
                Me.RaiseExceptionIfNecessary
                ' Returns the first output as a String via the Visual Basic conversion.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetPDXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First slot holds the GetPDX String result.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Paired with GetPDXCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Shares the caller-supplied array.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Required ordering: check the outcome, then read the output.
                Me.RaiseExceptionIfNecessary
                ' Nothing passes through as Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetPBSDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Unlike most classes here, element 0 is expected to be a DataSet.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Delivered to GetPBSDataCompletedEventHandler subscribers.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Only the array reference is stored, so the DataSet inside is the same object the
            ' creator holds.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Throws for an error or a cancellation before any DataSet is handed out.
                Me.RaiseExceptionIfNecessary
                ' CType to DataSet is a reference conversion: Nothing passes through, and any
                ' other type throws InvalidCastException. The returned DataSet is the shared
                ' instance, so changes to it are visible to every reader of Result.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetProductPriceDSCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Element 0 is expected to hold the DataSet for the product price DS call.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Paired with GetProductPriceDSCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stored by reference; the DataSet is not cloned.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Guards against exposing data from a failed or cancelled call.
                Me.RaiseExceptionIfNecessary
                ' A non-DataSet first output throws InvalidCastException here, unlike the String
                ' classes, which convert instead.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetPDAStocktakeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First output is the stocktake DataSet.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Delivered through GetPDAStocktakeCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The DataSet stays shared with whatever code built the array.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Error and cancellation checks run on every access, not just the first.
                Me.RaiseExceptionIfNecessary
                ' Returns the same DataSet instance each time, so edits made by one reader are
                ' seen by the next.
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateF11CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First slot carries the String outcome of the F11 update.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Paired with UpdateF11CompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stored as given.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws instead of returning when the update failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                ' The String outcome is returned without interpretation.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetF11CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Outputs of the GetF11 call; index 0 is the String result.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Delivered through GetF11CompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Array kept by reference.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Outcome checked before the read.
                Me.RaiseExceptionIfNecessary
                ' Converted to String on each access.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class receivedxCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First output of the receivedx call, as a String.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Built inside this assembly from the call's outputs and outcome.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' No validation of the array happens here.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Raises the stored error or a cancellation exception first.
                Me.RaiseExceptionIfNecessary
                ' Returns Nothing if element 0 is Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class receiverefdxCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First output of the receiverefdx call.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Same four inputs as every class here; only the array is kept locally.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Shared, not copied.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Failure surfaces here rather than at construction.
                Me.RaiseExceptionIfNecessary
                ' String conversion of the first output.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateDXCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Index 0 carries the UpdateDX String result.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Paired with UpdateDXCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stored for the deferred read.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws on error or cancellation.
                Me.RaiseExceptionIfNecessary
                ' Returns the first output as a String.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateDXDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First slot holds the UpdateDXData String outcome.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Delivered through UpdateDXDataCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Kept by reference.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Outcome checked before the value is exposed.
                Me.RaiseExceptionIfNecessary
                ' An empty array throws IndexOutOfRangeException here on success.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateUIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First output of the UID update, as a String.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Constructed only within this assembly.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Array stored without inspection.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Ensures a failed update is reported as its original error.
                Me.RaiseExceptionIfNecessary
                ' String conversion of element 0.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AddCustomerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First output of the add-customer call.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Paired with AddCustomerCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Shared array reference.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws before reading if the call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                ' Returns the String outcome; Nothing stays Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AddProductCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' First output of the add-product call, as a String.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Delivered through AddProductCompletedEventHandler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Kept as given for Result.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Reports an error or cancellation as an exception.
                Me.RaiseExceptionIfNecessary
                ' Converts the first output to String on each read.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub AVersionCompletedEventHandler(ByVal sender As Object, ByVal e As AVersionCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub AddCustomerCompletedEventHandler(ByVal sender As Object, ByVal e As AddCustomerCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub AddProductCompletedEventHandler(ByVal sender As Object, ByVal e As AddProductCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub AddSupplierCompletedEventHandler(ByVal sender As Object, ByVal e As AddSupplierCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub CheckPBSDatav30CompletedEventHandler(ByVal sender As Object, ByVal e As CheckPBSDatav30CompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub CreateCSVCompletedEventHandler(ByVal sender As Object, ByVal e As CreateCSVCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub DisplayProgressCompletedEventHandler(ByVal sender As Object, ByVal e As DisplayProgressCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetCDSCompletedEventHandler(ByVal sender As Object, ByVal e As GetCDSCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetCDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetCDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetCDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetCDataCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetCatalogListDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetCatalogListDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetCatalogsCompletedEventHandler(ByVal sender As Object, ByVal e As GetCatalogsCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetDSXCompletedEventHandler(ByVal sender As Object, ByVal e As GetDSXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetF11CompletedEventHandler(ByVal sender As Object, ByVal e As GetF11CompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetFieldsDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetFieldsDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetIDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetIDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetLDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetLDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetLocationStocktakeCompletedEventHandler(ByVal sender As Object, ByVal e As GetLocationStocktakeCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetPBSDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetPBSDataCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetPBSSQLCompletedEventHandler(ByVal sender As Object, ByVal e As GetPBSSQLCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetPDAStocktakeCompletedEventHandler(ByVal sender As Object, ByVal e As GetPDAStocktakeCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetPDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetPDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetPartAndRefDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetPartAndRefDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetPartQtyCompletedEventHandler(ByVal sender As Object, ByVal e As GetPartQtyCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetProductPriceDSCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductPriceDSCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetProductPriceDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductPriceDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetProductQtyPriceDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductQtyPriceDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetProductRefStatusCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductRefStatusCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetProductStatusCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductStatusCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetProductStatusDSCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductStatusDSCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetRDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetRDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetRefPartsDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetRefPartsDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetSCAPartsDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetSCAPartsDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetSQLDSCompletedEventHandler(ByVal sender As Object, ByVal e As GetSQLDSCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetSQLDXCompletedEventHandler(ByVal sender As Object, ByVal e As GetSQLDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetXDSCompletedEventHandler(ByVal sender As Object, ByVal e As GetXDSCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetXMLDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetXMLDataCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub ImportDTSProductsCompletedEventHandler(ByVal sender As Object, ByVal e As ImportDTSProductsCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub UpdateCustomerInvoiceDXCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateCustomerInvoiceDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub UpdateCustomerOrderDSCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateCustomerOrderDSCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub UpdateCustomerOrderDXCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateCustomerOrderDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub UpdateDXCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDXCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub UpdateDXDataCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDXDataCompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub UpdateF11CompletedEventHandler(ByVal sender As Object, ByVal e As UpdateF11CompletedEventArgs)

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub UpdatePartListCompletedEventHandler(ByVal sender As Object, ByVal e As UpdatePartListCompletedEventArgs)

End Namespace
