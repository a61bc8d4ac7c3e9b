' Stand-in for Jet's expression functions inside SQL (Val, Format, Year, IsNull, First …), registered as SQLite functions
' under the names the Jet SQL translation (JetSql.vb) rewrites them to.
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace Microsoft.Office.Interop.Access.Dao

    Friend MustInherit Class JetScalar
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim name = DirectCast(Me.GetType().GetCustomAttributes(GetType(SqliteFunctionAttribute), False)(0), SqliteFunctionAttribute).Name
            Try
                Return JetFunctions.Eval(name.Substring(3).ToUpperInvariant(), args)
            Catch ex As Exception
                ' Any failing conversion or call gives Null here, where Jet raises an error
                ' instead.
                Return DBNull.Value
            End Try
        End Function
    End Class

    ''' <summary>First/Last aggregates: the first or last value of the group.</summary>
    Friend MustInherit Class JetFirstLast
        Inherits SqliteFunction
        Protected MustOverride ReadOnly Property TakeLast As Boolean
        Public Overrides Sub [Step](args() As Object, stepNumber As Integer, ByRef contextData As Object)
            If stepNumber = 1 OrElse TakeLast Then contextData = New Object() {args(0)}
        End Sub
        Public Overrides Function Final(contextData As Object) As Object
            If contextData Is Nothing Then Return DBNull.Value
            Return DirectCast(contextData, Object())(0)
        End Function
    End Class

    <SqliteFunction(Name:="JetFirst", Arguments:=1, FuncType:=FunctionType.Aggregate)> Friend Class FFirst : Inherits JetFirstLast
        Protected Overrides ReadOnly Property TakeLast As Boolean = False
    End Class
    <SqliteFunction(Name:="JetLast", Arguments:=1, FuncType:=FunctionType.Aggregate)> Friend Class FLast : Inherits JetFirstLast
        Protected Overrides ReadOnly Property TakeLast As Boolean = True
    End Class
    <SqliteFunction(Name:="JetIsNull", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FIsNull : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetVal", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FVal : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetFormat", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FFormat : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetYear", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FYear : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetMonth", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FMonth : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetDay", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FDay : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetWeekday", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FWeekday : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetNz", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FNz : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetLeft", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FLeft : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetRight", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FRight : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetMid", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FMid : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetLen", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FLen : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetUCase", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FUCase : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetLCase", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FLCase : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetInStr", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FInStr : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetCInt", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FCInt : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetCLng", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FCLng : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetCDbl", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FCDbl : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetCSng", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FCSng : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetCCur", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FCCur : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetCStr", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FCStr : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetCDate", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FCDate : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetInt", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FInt : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetFix", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FFix : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetNow", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FNow : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetDate", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FDate : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetDateAdd", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FDateAdd : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetDateDiff", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FDateDiff : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetDateSerial", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FDateSerial : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetDateValue", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FDateValue : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetStr", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FStr : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetConcat", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FConcat : Inherits JetScalar : End Class
    <SqliteFunction(Name:="JetSwitch", Arguments:=-1, FuncType:=FunctionType.Scalar)> Friend Class FSwitch : Inherits JetScalar : End Class

    Friend NotInheritable Class JetFunctions
        ''' <summary>Jet function names the SQL translation rewrites to "Jet" + name.</summary>
        Friend Shared ReadOnly Names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "First", "Last", "IsNull", "Val", "Format", "Year", "Month", "Day", "Weekday", "Nz", "Left", "Right", "Mid", "Len",
            "UCase", "LCase", "InStr", "CInt", "CLng", "CDbl", "CSng", "CCur", "CStr", "CDate", "CVDate", "Int", "Fix", "Now", "Date",
            "DateAdd", "DateDiff", "DateSerial", "DateValue", "Str", "Switch"}

        Friend Shared Sub Register()
            For Each t In GetType(JetFunctions).Assembly.GetTypes()
                If t.IsSubclassOf(GetType(SqliteFunction)) AndAlso Not t.IsAbstract Then SqliteFunction.RegisterFunction(t)
            Next
        End Sub

        Private Shared Function Arg(args() As Object, i As Integer) As Object
            If args Is Nothing OrElse i >= args.Length Then Return DBNull.Value
            Return args(i)
        End Function

        Private Shared Function AsDate(v As Object) As Object
            If TypeOf v Is DBNull OrElse v Is Nothing Then Return DBNull.Value
            Return JetEngine.DateOf(v)
        End Function

        Private Shared Function Num(v As Object) As Double
            If TypeOf v Is String Then Return CDbl(v)
            Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function Eval(name As String, args() As Object) As Object
            Dim a0 = Arg(args, 0)
            Select Case name
                ' Gives 1 for Null and 0 otherwise; Jet's IsNull gives -1 (True) and 0.
                Case "ISNULL" : Return If(TypeOf a0 Is DBNull, 1, 0)
                Case "NZ"
                    If Not TypeOf a0 Is DBNull Then Return a0
                    ' Without a second argument Null becomes 0 here, whereas Access's Nz in a
                    ' query expression gives a zero-length string.
                    Return If(args.Length > 1, args(1), CObj(0))
                Case "NOW" : Return JetEngine.ToStorage(Now)
                Case "DATE" : Return JetEngine.ToStorage(Today)
                Case "CONCAT"
                    If args.All(Function(x) TypeOf x Is DBNull) Then Return DBNull.Value
                    Return String.Concat(args.Select(Function(x) If(TypeOf x Is DBNull, "", CStr(x))))
                Case "SWITCH" ' the value after the first true condition, else Null
                    For i As Integer = 0 To args.Length - 2 Step 2
                        If Not TypeOf args(i) Is DBNull AndAlso Num(args(i)) <> 0 Then Return args(i + 1)
                    Next
                    Return DBNull.Value
            End Select
            If TypeOf a0 Is DBNull Then
                If name = "CSTR" OrElse name = "VAL" Then Return If(name = "VAL", CObj(0), DBNull.Value)
                If name <> "DATESERIAL" AndAlso name <> "DATEADD" AndAlso name <> "DATEDIFF" Then Return DBNull.Value
            End If
            Select Case name
                Case "VAL" : Return Conversion.Val(CStr(a0))
                Case "FORMAT"
                    Dim v As Object = a0
                    If TypeOf v Is String AndAlso CStr(v).Length = 19 AndAlso CStr(v)(4) = "-"c Then v = JetEngine.DateOf(v)
                    If args.Length < 2 OrElse TypeOf args(1) Is DBNull Then Return CStr(v)
                    ' Strings.Format hands patterns such as "mm/dd/yyyy" to .NET, where mm means
                    ' minutes, while VBA's Format reads that mm as the month.
                    Return Strings.Format(v, CStr(args(1)))
                Case "YEAR" : Return JetEngine.DateOf(a0).Year
                Case "MONTH" : Return JetEngine.DateOf(a0).Month
                Case "DAY" : Return JetEngine.DateOf(a0).Day
                ' A second argument is ignored, so Sunday is always 1, unlike Jet's Weekday, which
                ' takes a first day of the week.
                Case "WEEKDAY" : Return CInt(JetEngine.DateOf(a0).DayOfWeek) + 1
                Case "LEFT" : Return Strings.Left(CStr(a0), CInt(Num(args(1))))
                Case "RIGHT" : Return Strings.Right(CStr(a0), CInt(Num(args(1))))
                Case "MID"
                    If args.Length > 2 Then Return Strings.Mid(CStr(a0), CInt(Num(args(1))), CInt(Num(args(2))))
                    Return Strings.Mid(CStr(a0), CInt(Num(args(1))))
                Case "LEN" : Return CStr(a0).Length
                Case "UCASE" : Return UCase(CStr(a0))
                Case "LCASE" : Return LCase(CStr(a0))
                Case "INSTR"
                    If args.Length > 2 Then Return InStr(CInt(Num(a0)), CStr(args(1)), CStr(args(2)), CompareMethod.Text)
                    Return InStr(CStr(a0), CStr(args(1)), CompareMethod.Text)
                ' CInt gives a 32-bit and CLng a 64-bit number here, so 40000 passes CInt where
                ' Jet's 16-bit Integer overflows, and CLng passes values past 2147483647 where
                ' Jet's 32-bit Long overflows.
                Case "CINT" : Return CInt(Num(a0))
                Case "CLNG" : Return CLng(Num(a0))
                ' CCur gives the plain Double, so CCur(1.23456) is 1.23456 here but 1.2346 in Jet,
                ' whose Currency keeps four decimals.
                Case "CDBL", "CCUR" : Return Num(a0)
                Case "CSNG" : Return CDbl(CSng(Num(a0)))
                Case "CSTR", "STR"
                    ' Str shares CStr's result, without the leading space VBA's Str puts before a
                    ' non-negative number (" 5").
                    If TypeOf a0 Is Double Then Return CStr(CDbl(a0))
                    Return CStr(a0)
                Case "CDATE", "CVDATE", "DATEVALUE"
                    Dim d = JetEngine.DateOf(a0)
                    Return JetEngine.ToStorage(If(name = "DATEVALUE", d.Date, d))
                Case "INT" : Return Math.Floor(Num(a0))
                Case "FIX" : Return Math.Truncate(Num(a0))
                Case "DATEADD" : Return JetEngine.ToStorage(DateAndTime.DateAdd(CStr(a0), Num(args(1)), JetEngine.DateOf(args(2))))
                Case "DATEDIFF" : Return DateAndTime.DateDiff(CStr(a0), JetEngine.DateOf(args(1)), JetEngine.DateOf(args(2)))
                Case "DATESERIAL" : Return JetEngine.ToStorage(DateAndTime.DateSerial(CInt(Num(a0)), CInt(Num(args(1))), CInt(Num(args(2)))))
            End Select
            Return DBNull.Value
        End Function
    End Class

End Namespace
