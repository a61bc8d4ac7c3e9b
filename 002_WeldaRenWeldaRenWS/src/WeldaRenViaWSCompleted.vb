' Pairs each of seven asynchronous web-service calls with a handler delegate and an event-args
' class that carries the call's outcome to handlers. The proxy passes in a raw object array of
' return values along with the error, the cancelled flag and the caller's state token. The
' AsyncCompletedEventArgs base class keeps the error, the flag and the token. Every typed property
' first lets the base class throw if the call failed or was cancelled, and only then casts one
' fixed slot of the array. The classes differ only in the result type and in how many slots they
' read.
Option Strict Off
Option Explicit On

' Completion delegates and event arguments of the WeldaRenViaWS proxy's async calls, written
' from the proxy's own RaiseEvent calls: Result is Invoke's results(0), out values follow in order.

'''<remarks/>
Public Delegate Sub PreAuthCompletedEventHandler(ByVal sender As Object, ByVal e As PreAuthCompletedEventArgs)

'''<remarks/>
Public Class PreAuthCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' Holds the same array reference the proxy passed in, without copying it, so slot positions
    ''' must match the order in which the service returns its values.
    ''' </summary>
    Private results() As Object

    ''' <summary>
    ''' Friend, so only code in this assembly can build these arguments; the error and cancelled
    ''' values go straight to the base class, which stores them for RaiseExceptionIfNecessary.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As Boolean
        Get
            ' Throws a TargetInvocationException wrapping Error if the call failed, or an
            ' InvalidOperationException if it was cancelled, so a handler never reads a slot from
            ' a call that produced no results.
            Me.RaiseExceptionIfNecessary
            ' CType turns a Nothing slot into False rather than throwing, so a missing value looks
            ' the same as a real False result.
            Return CType(Me.results(0),Boolean)
        End Get
    End Property

    '''<remarks/>
    Public ReadOnly Property strFailReason() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Needs the array to have at least two elements; a shorter array throws
            ' IndexOutOfRangeException here even when the call succeeded.
            Return CType(Me.results(1),String)
        End Get
    End Property
End Class

'''<remarks/>
Public Delegate Sub AuthRequestCompletedEventHandler(ByVal sender As Object, ByVal e As AuthRequestCompletedEventArgs)

'''<remarks/>
Public Class AuthRequestCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As Integer
        Get
            Me.RaiseExceptionIfNecessary
            ' A Nothing slot converts to 0, which a handler cannot tell apart from a returned
            ' zero.
            Return CType(Me.results(0),Integer)
        End Get
    End Property

    '''<remarks/>
    Public ReadOnly Property strRtn() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Reads the second slot, which the proxy fills after the integer result; a Nothing
            ' value stays Nothing.
            Return CType(Me.results(1),String)
        End Get
    End Property
End Class

'''<remarks/>
Public Delegate Sub PostDocCompletedEventHandler(ByVal sender As Object, ByVal e As PostDocCompletedEventArgs)

'''<remarks/>
Public Class PostDocCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Only slot 0 is read, so an array with extra elements is accepted and the extras are
            ' ignored.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
Public Delegate Sub ProcessRequestCompletedEventHandler(ByVal sender As Object, ByVal e As ProcessRequestCompletedEventArgs)

'''<remarks/>
Public Class ProcessRequestCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' String results pass through CType unchanged, including Nothing, so handlers should
            ' check for Nothing before using the text.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
Public Delegate Sub WriteAuthReqXMLCompletedEventHandler(ByVal sender As Object, ByVal e As WriteAuthReqXMLCompletedEventArgs)

'''<remarks/>
Public Class WriteAuthReqXMLCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Goes through the same guard-then-cast path as the other single-string results.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
Public Delegate Sub WriteAuthReqXMLwithPointsCompletedEventHandler(ByVal sender As Object, ByVal e As WriteAuthReqXMLwithPointsCompletedEventArgs)

'''<remarks/>
Public Class WriteAuthReqXMLwithPointsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Reads slot 0 only after the base-class check, in the same way as the class above.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
Public Delegate Sub PostCustomDocCompletedEventHandler(ByVal sender As Object, ByVal e As PostCustomDocCompletedEventArgs)

'''<remarks/>
Public Class PostCustomDocCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' The final single-string result. If the slot holds a non-string value, CType converts
            ' it where it can and throws InvalidCastException where it cannot.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class
