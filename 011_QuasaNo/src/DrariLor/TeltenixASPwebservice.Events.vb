' Delegates and completion data of the catalogue client's Async calls (TeltenixASPwebservice.vb);
' the other completion classes are 010's (PelleDex.drarilor).

Namespace DrariLor

    ''' <summary>
    ''' Each handler receives the sender and the completion object whose name matches its own. It
    ''' should check e.Error and e.Cancelled before reading e.Result, because Result throws when
    ''' either is set.
    ''' </summary>
    Public Delegate Sub GetStatusCompletedEventHandler(ByVal sender As Object, ByVal e As GetStatusCompletedEventArgs)
    Public Delegate Sub VehicleInfoCompletedEventHandler(ByVal sender As Object, ByVal e As VehicleInfoCompletedEventArgs)
    Public Delegate Sub VehicleInfoCCompletedEventHandler(ByVal sender As Object, ByVal e As VehicleInfoCCompletedEventArgs)
    Public Delegate Sub GetPartIdCompletedEventHandler(ByVal sender As Object, ByVal e As GetPartIdCompletedEventArgs)
    Public Delegate Sub GetPartDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As GetPartDetailsCompletedEventArgs)
    Public Delegate Sub PartGroupsSubsetCompletedEventHandler(ByVal sender As Object, ByVal e As PartGroupsSubsetCompletedEventArgs)
    Public Delegate Sub PartGroupsSubsetCCompletedEventHandler(ByVal sender As Object, ByVal e As PartGroupsSubsetCCompletedEventArgs)
    Public Delegate Sub PartGroupsVehicleCCompletedEventHandler(ByVal sender As Object, ByVal e As PartGroupsVehicleCCompletedEventArgs)
    Public Delegate Sub PartGroupsSubGroupsVehicleCCompletedEventHandler(ByVal sender As Object, ByVal e As PartGroupsSubGroupsVehicleCCompletedEventArgs)
    Public Delegate Sub PartGroupsCompletedEventHandler(ByVal sender As Object, ByVal e As PartGroupsCompletedEventArgs)
    Public Delegate Sub PartGroupsCCompletedEventHandler(ByVal sender As Object, ByVal e As PartGroupsCCompletedEventArgs)
    Public Delegate Sub PartGroupsSubGroupsCCompletedEventHandler(ByVal sender As Object, ByVal e As PartGroupsSubGroupsCCompletedEventArgs)
    Public Delegate Sub PartGroupsSubGroupsSubcatCCompletedEventHandler(ByVal sender As Object, ByVal e As PartGroupsSubGroupsSubcatCCompletedEventArgs)
    Public Delegate Sub SubGroupsCompletedEventHandler(ByVal sender As Object, ByVal e As SubGroupsCompletedEventArgs)
    Public Delegate Sub SubGroupsCCompletedEventHandler(ByVal sender As Object, ByVal e As SubGroupsCCompletedEventArgs)
    Public Delegate Sub PartsListCompletedEventHandler(ByVal sender As Object, ByVal e As PartsListCompletedEventArgs)
    Public Delegate Sub PartsListACompletedEventHandler(ByVal sender As Object, ByVal e As PartsListACompletedEventArgs)
    Public Delegate Sub PartsListBCompletedEventHandler(ByVal sender As Object, ByVal e As PartsListBCompletedEventArgs)
    Public Delegate Sub PartBomCCompletedEventHandler(ByVal sender As Object, ByVal e As PartBomCCompletedEventArgs)
    Public Delegate Sub PartsListQACompletedEventHandler(ByVal sender As Object, ByVal e As PartsListQACompletedEventArgs)
    Public Delegate Sub PartsListCCompletedEventHandler(ByVal sender As Object, ByVal e As PartsListCCompletedEventArgs)
    Public Delegate Sub PartListingInfoCompletedEventHandler(ByVal sender As Object, ByVal e As PartListingInfoCompletedEventArgs)
    Public Delegate Sub VehicleQueryCompletedEventHandler(ByVal sender As Object, ByVal e As VehicleQueryCompletedEventArgs)
    Public Delegate Sub VehicleQueryACompletedEventHandler(ByVal sender As Object, ByVal e As VehicleQueryACompletedEventArgs)
    Public Delegate Sub VehicleQueryBCompletedEventHandler(ByVal sender As Object, ByVal e As VehicleQueryBCompletedEventArgs)
    Public Delegate Sub VehicleQueryCCompletedEventHandler(ByVal sender As Object, ByVal e As VehicleQueryCCompletedEventArgs)
    Public Delegate Sub AdminACompletedEventHandler(ByVal sender As Object, ByVal e As AdminACompletedEventArgs)
    Public Delegate Sub AdvancedCCompletedEventHandler(ByVal sender As Object, ByVal e As AdvancedCCompletedEventArgs)
    Public Delegate Sub AdminVCompletedEventHandler(ByVal sender As Object, ByVal e As AdminVCompletedEventArgs)
    Public Delegate Sub GetPicDimCompletedEventHandler(ByVal sender As Object, ByVal e As GetPicDimCompletedEventArgs)
    Public Delegate Sub GetPicDimCCompletedEventHandler(ByVal sender As Object, ByVal e As GetPicDimCCompletedEventArgs)
    Public Delegate Sub GetPicDimAAPICompletedEventHandler(ByVal sender As Object, ByVal e As GetPicDimAAPICompletedEventArgs)
    Public Delegate Sub AdvancedVinCCompletedEventHandler(ByVal sender As Object, ByVal e As AdvancedVinCCompletedEventArgs)
    Public Delegate Sub F7searchCCompletedEventHandler(ByVal sender As Object, ByVal e As F7searchCCompletedEventArgs)
    Public Delegate Sub F7searchVehiclesCCompletedEventHandler(ByVal sender As Object, ByVal e As F7searchVehiclesCCompletedEventArgs)
    Public Delegate Sub SkuThumbnailsCompletedEventHandler(ByVal sender As Object, ByVal e As SkuThumbnailsCompletedEventArgs)
    Public Delegate Sub SkuAttributesIndividualCompletedEventHandler(ByVal sender As Object, ByVal e As SkuAttributesIndividualCompletedEventArgs)
    ''' <summary>
    ''' These four plate lookups return different shapes: the MID, plain and A variants carry a
    ''' DataSet, while the Apermission variant carries a Boolean.
    ''' </summary>
    Public Delegate Sub VehicleByLicencePlateMIDCompletedEventHandler(ByVal sender As Object, ByVal e As VehicleByLicencePlateMIDCompletedEventArgs)
    Public Delegate Sub VehicleByLicencePlateCompletedEventHandler(ByVal sender As Object, ByVal e As VehicleByLicencePlateCompletedEventArgs)
    Public Delegate Sub VehicleByLicencePlateApermissionCompletedEventHandler(ByVal sender As Object, ByVal e As VehicleByLicencePlateApermissionCompletedEventArgs)
    Public Delegate Sub VehicleByLicencePlateACompletedEventHandler(ByVal sender As Object, ByVal e As VehicleByLicencePlateACompletedEventArgs)
    ''' <summary>
    ''' SaveRegistration is the only call here whose completion data holds an Integer.
    ''' </summary>
    Public Delegate Sub SaveRegistrationCompletedEventHandler(ByVal sender As Object, ByVal e As SaveRegistrationCompletedEventArgs)
    Public Delegate Sub VehicleQueryDCompletedEventHandler(ByVal sender As Object, ByVal e As VehicleQueryDCompletedEventArgs)
    Public Delegate Sub VIDtoMIDCompletedEventHandler(ByVal sender As Object, ByVal e As VIDtoMIDCompletedEventArgs)

    ''' <summary>
    ''' The base constructor supplies Error, Cancelled and UserState, and the service's return
    ''' values are kept in results. Result reads the first of those values only after the base class
    ''' confirms the call neither failed nor was cancelled.
    ''' </summary>
    Public Class AdminVCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Holds the returned values in call order. Only element 0 is read, so extra elements are
        ''' ignored. An empty array makes Result throw IndexOutOfRangeException, but only when no
        ''' error or cancellation was recorded.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend means only code in this assembly can build these objects. The exception and
        ''' cancelled arguments decide whether Result may be read at all.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' VB requires the base constructor call to come first. The array is stored after it,
            ' and the base class never reads the array.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' RaiseExceptionIfNecessary checks Error first and throws a
                ' TargetInvocationException wrapping it. Otherwise, if Cancelled is True, it
                ' throws InvalidOperationException. So a failed call whose results array is
                ' Nothing still reports its real error rather than a NullReferenceException.
                Me.RaiseExceptionIfNecessary
                ' CType to a reference type is a cast, not a conversion. A Nothing element reads
                ' as Nothing, and an element of any other type throws InvalidCastException.
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Picture-dimension completion data with a DataSet result.
    ''' </summary>
    Public Class GetPicDimCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' The array stays as it was at construction, and no member here replaces it.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' The check runs again on every read of Result, so a cancelled call throws each
                ' time rather than only once.
                Me.RaiseExceptionIfNecessary
                ' The same DataSet object comes back on every read, so changes one reader makes to
                ' its tables are seen by later readers.
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Differs from the class above only in its name, which pairs it with its own delegate.
    ''' </summary>
    Public Class GetPicDimCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Because of this check, Result is safe to read only after confirming that Error
                ' is Nothing and Cancelled is False.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The AAPI picture-dimension variant, again with a DataSet as its single result.
    ''' </summary>
    Public Class GetPicDimAAPICompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' A DataSet with no tables is still returned as is, so callers that index
                ' Tables(0) must check Tables.Count first.
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for the advanced VIN lookup.
    ''' </summary>
    Public Class AdvancedVinCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' When Cancelled is True and Error is also set, the wrapped Error is what gets
                ' thrown.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for an F7search call.
    ''' </summary>
    Public Class F7searchCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Result carries nothing that identifies the call that produced it. UserState,
                ' passed to the base constructor, is what lets a handler tell overlapping calls
                ' apart.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The vehicles variant of F7search, with the same DataSet result and the same check-then-cast
    ''' read.
    ''' </summary>
    Public Class F7searchVehiclesCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The first class here whose result is not a DataSet.
    ''' </summary>
    Public Class SkuThumbnailsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' The element is cast to ThumbnailResultsClass, so any other returned type throws
        ''' InvalidCastException here rather than later in the handler.
        ''' </summary>
        Public ReadOnly Property Result() As ThumbnailResultsClass
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), ThumbnailResultsClass)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data holding an IndividualResultsClass value.
    ''' </summary>
    Public Class SkuAttributesIndividualCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As IndividualResultsClass
            Get
                Me.RaiseExceptionIfNecessary
                ' As with the thumbnail result, a Nothing element reads as Nothing without error.
                Return CType(Me.results(0), IndividualResultsClass)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Licence-plate lookup by MID, returning a DataSet.
    ''' </summary>
    Public Class VehicleByLicencePlateMIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The plain licence-plate lookup.
    ''' </summary>
    Public Class VehicleByLicencePlateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data whose result is a Boolean rather than an object.
    ''' </summary>
    Public Class VehicleByLicencePlateApermissionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Value-type result: the read cannot return Nothing to signal absence.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' CType of Nothing to Boolean yields False. A missing value therefore looks the
                ' same as a real False, and a string such as "True" is converted by VB rules.
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The A variant of the plate lookup, returning a DataSet.
    ''' </summary>
    Public Class VehicleByLicencePlateACompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for SaveRegistration, with a numeric result.
    ''' </summary>
    Public Class SaveRegistrationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' CType gives 0 for a Nothing element. A boxed Double is rounded to even, so 2.5
                ' becomes 2 and 3.5 becomes 4. A value outside Integer range throws
                ' OverflowException.
                Return CType(Me.results(0), Integer)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for the D variant of the vehicle query.
    ''' </summary>
    Public Class VehicleQueryDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for the VID-to-MID lookup, again with one DataSet result.
    ''' </summary>
    Public Class VIDtoMIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' If the service returned nothing usable, this yields Nothing rather than
                ' throwing, so handlers must test the DataSet before using its tables.
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

End Namespace
