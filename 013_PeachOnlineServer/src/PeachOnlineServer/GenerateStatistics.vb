' Routes each statistics, balance, order and end-of-month request to a matching method on
' QuasaNo.GenerateStatistics, choosing the target from two marker files in the application's base
' directory. isSQLConnection is checked first on every call. When SQLConnection.ini exists, most
' routines go to a variant whose name ends in SQL, three call their ordinary method, and four
' return a fixed string without calling anything. Only when that file is absent does accessVersion
' look for DBVersion12.ini. Neither check is cached and the class has no fields, so adding or
' removing a marker file changes routing from the next call on. Each wrapper creates its own
' QuasaNo.GenerateStatistics, so nothing carries over between calls.
Imports System.IO

Namespace PeachOnlineServer
''' <summary>
''' All members are Friend, so only code in the same assembly can reach them. The class keeps no
''' state, so instances are interchangeable and no call order is needed between wrappers.
''' </summary>
Public Class GenerateStatistics

    ''' <summary>
    ''' Returns 12 when DBVersion12.ini exists in the base directory and 2 otherwise. Those are the
    ''' only two values, so the wrappers compare only against 12. The file's contents are never
    ''' read; only its presence counts.
    ''' </summary>
    Private Function accessVersion() As Integer

        'V12 Code
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            Return 12
        Else
            ' Any install without DBVersion12.ini, including a fresh one with no marker files at
            ' all, lands here and gets the fallback branch in each wrapper.
            Return 2
        End If

    End Function

    ''' <summary>
    ''' Presence test only: SQLConnection.ini is never opened, so an empty file still switches every
    ''' wrapper to its SQL path. The path is the base directory joined directly to the file name
    ''' with no separator added.
    ''' </summary>
    Private Function isSQLConnection() As Boolean

        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Customer statistics entry point. The optional defaults (empty strings, 0 for maxRecords,
    ''' False for the flags) pass through unchanged, so whatever an empty range or a zero record
    ''' limit means is decided by the target method.
    ''' </summary>
    Friend Function GenerateCustomerStatistics(ByVal dbLocation As String,
                                               ByVal NewPeriodYN As Boolean,
                                               Optional ByVal fromItem As String = "",
                                               Optional ByVal toItem As String = "",
                                               Optional ByVal maxRecords As Integer = 0,
                                               Optional ByVal currDate As String = "",
                                               Optional ByVal stat24 As Boolean = False,
                                               Optional ByVal rebuildGraphs As Boolean = False) As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL variant takes only the first six arguments, so stat24 and rebuildGraphs are
            ' dropped here and have no effect while SQLConnection.ini is present.
            Return genStats.GenerateCustomerStatisticsSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            ' Reached only when SQLConnection.ini is absent. The SQL marker always wins, even if
            ' DBVersion12.ini also exists.
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCustomerStatistics(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate, stat24, rebuildGraphs)
        Else
            ' Fallback for accessVersion returning 2. It makes the same call with the same eight
            ' arguments as the version-12 branch, so a change meant for only one version has to be
            ' made in the right branch.
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCustomerStatistics(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate, stat24, rebuildGraphs)
        End If

    End Function

    ''' <summary>
    ''' Supplier counterpart of GenerateCustomerStatistics. It has no stat24 parameter, so
    ''' rebuildGraphs is the seventh argument, not the eighth.
    ''' </summary>
    Friend Function GenerateSupplierStatistics(ByVal dbLocation As String,
                                               ByVal NewPeriodYN As Boolean,
                                               Optional ByVal fromItem As String = "",
                                               Optional ByVal toItem As String = "",
                                               Optional ByVal maxRecords As Integer = 0,
                                               Optional ByVal currDate As String = "",
                                               Optional ByVal rebuildGraphs As Boolean = False) As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' rebuildGraphs is not passed to the SQL variant, so it has no effect on SQL-backed
            ' installs.
            Return genStats.GenerateSupplierStatisticsSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            ' Non-SQL paths pass all seven arguments, including rebuildGraphs.
            Return genStats.GenerateSupplierStatistics(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate, rebuildGraphs)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateSupplierStatistics(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate, rebuildGraphs)
        End If

    End Function

    ''' <summary>
    ''' Product statistics entry point. Its parameter list and branch structure match
    ''' GenerateCustomerStatistics.
    ''' </summary>
    Friend Function GenerateProductStatistics(ByVal dbLocation As String,
                                              ByVal NewPeriodYN As Boolean,
                                              Optional ByVal fromItem As String = "",
                                              Optional ByVal toItem As String = "",
                                              Optional ByVal maxRecords As Integer = 0,
                                              Optional ByVal currDate As String = "",
                                              Optional ByVal stat24 As Boolean = False,
                                              Optional ByVal rebuildGraphs As Boolean = False) As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' As with customers, only six arguments reach the SQL variant, so stat24 and
            ' rebuildGraphs are ignored on this path.
            Return genStats.GenerateProductStatisticsSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductStatistics(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate, stat24, rebuildGraphs)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductStatistics(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate, stat24, rebuildGraphs)
        End If

    End Function

    ''' <summary>
    ''' There is no SQL target here. With SQLConnection.ini present the method returns an empty
    ''' string without creating a QuasaNo.GenerateStatistics, whatever the arguments are.
    ''' </summary>
    Friend Function GenerateProdStat24(ByVal dbLocation As String,
                                           ByVal NewPeriodYN As Boolean,
                                           Optional ByVal fromItem As String = "",
                                           Optional ByVal toItem As String = "",
                                           Optional ByVal maxRecords As Integer = 0,
                                           Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            ' Empty string returned before any work is done. An empty result from this wrapper can
            ' therefore come from the SQL short circuit as well as from the target method.
            Return ""
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProdStat24(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProdStat24(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Same short-circuit shape as GenerateProdStat24. On the SQL path it returns an empty string,
    ''' unlike GenerateCustStat24, which returns a marker text.
    ''' </summary>
    Friend Function GenerateCsgnStat24(ByVal dbLocation As String,
                                           ByVal NewPeriodYN As Boolean,
                                           Optional ByVal fromItem As String = "",
                                           Optional ByVal toItem As String = "",
                                           Optional ByVal maxRecords As Integer = 0,
                                           Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            ' No instance is created on this path, so none of the arguments are looked at.
            Return ""
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCsgnStat24(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCsgnStat24(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Product-area statistics. Its eight-parameter shape matches GenerateCustomerStatistics,
    ''' including the two flags that only the non-SQL paths use.
    ''' </summary>
    Friend Function GenerateProductAreaStatistics(ByVal dbLocation As String,
                                                  ByVal NewPeriodYN As Boolean,
                                                  Optional ByVal fromItem As String = "",
                                                  Optional ByVal toItem As String = "",
                                                  Optional ByVal maxRecords As Integer = 0,
                                                  Optional ByVal currDate As String = "",
                                                  Optional ByVal stat24 As Boolean = False,
                                                  Optional ByVal rebuildGraphs As Boolean = False) As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' stat24 and rebuildGraphs are not forwarded to the SQL variant.
            Return genStats.GenerateProductAreaStatisticsSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductAreaStatistics(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate, stat24, rebuildGraphs)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductAreaStatistics(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate, stat24, rebuildGraphs)
        End If

    End Function

    ''' <summary>
    ''' Customer balances. There are no stat24 or rebuildGraphs flags, so all six arguments reach
    ''' the target on every path, SQL included.
    ''' </summary>
    Friend Function GenerateCustomerBalances(ByVal dbLocation As String, _
                                        ByVal NewPeriodYN As Boolean, _
                                        Optional ByVal fromItem As String = "", _
                                        Optional ByVal toItem As String = "", _
                                        Optional ByVal maxRecords As Integer = 0, _
                                        Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL variant takes exactly the same six arguments as the non-SQL method.
            Return genStats.GenerateCustomerBalancesSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCustomerBalances(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCustomerBalances(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Customer counterpart of the two Stat24 wrappers above, but with a different SQL result.
    ''' </summary>
    Friend Function GenerateCustStat24(ByVal dbLocation As String,
                                           ByVal NewPeriodYN As Boolean,
                                           Optional ByVal fromItem As String = "",
                                           Optional ByVal toItem As String = "",
                                           Optional ByVal maxRecords As Integer = 0,
                                           Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            ' This returns the literal '!Not Activated' rather than the empty string that
            ' GenerateProdStat24 and GenerateCsgnStat24 return. A caller testing for one of those
            ' results will not catch the other.
            Return "!Not Activated"
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCustStat24(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCustStat24(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Supplier balances. It is built like GenerateCustomerBalances, with all six arguments
    ''' forwarded on every path.
    ''' </summary>
    Friend Function GenerateSupplierBalances(ByVal dbLocation As String, _
                                        ByVal NewPeriodYN As Boolean, _
                                        Optional ByVal fromItem As String = "", _
                                        Optional ByVal toItem As String = "", _
                                        Optional ByVal maxRecords As Integer = 0, _
                                        Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL variant receives the full argument list unchanged.
            Return genStats.GenerateSupplierBalancesSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateSupplierBalances(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateSupplierBalances(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Product orders wrapper. Its six-argument shape matches the balance wrappers.
    ''' </summary>
    Friend Function GenerateProductOrders(ByVal dbLocation As String, _
                                          ByVal NewPeriodYN As Boolean, _
                                          Optional ByVal fromItem As String = "", _
                                          Optional ByVal toItem As String = "", _
                                          Optional ByVal maxRecords As Integer = 0, _
                                          Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL branch forwards all six arguments to the SQL-suffixed method.
            Return genStats.GenerateProductOrdersSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductOrders(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductOrders(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Takes only the database location, with no range, limit or date. Every branch forwards that
    ''' single value.
    ''' </summary>
    Friend Function generateBranchTransfers(ByVal DBLocation As String) As String

        'V12 Code
        If isSQLConnection() Then
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL path uses the SQL-suffixed method with the same lone argument.
            Return genStats.generateBranchTransfersSQL(DBLocation)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.generateBranchTransfers(DBLocation)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.generateBranchTransfers(DBLocation)
        End If

    End Function

    ''' <summary>
    ''' fromItem and toItem are required here and there is no NewPeriodYN. The order is therefore
    ''' location, range, maxRecords, currDate, which differs from the other wrappers.
    ''' </summary>
    Friend Function generateCustGrp(ByVal DBLocation As String, ByVal fromItem As String, ByVal toItem As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String

        'Only V12 Code
        If isSQLConnection() Then
            ' Same '!Not Activated' literal as GenerateCustStat24, returned before any instance is
            ' created.
            Return "!Not Activated"
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.generateCustGrp(DBLocation, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.generateCustGrp(DBLocation, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object holding whatever SetNewPeriod on the
    ''' target returns. All three branches make the identical call, so the marker files do not
    ''' change which method runs.
    ''' </summary>
    Friend Function SetNewPeriod(ByVal dblocation As String)

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' Unlike most SQL branches, this one calls the ordinary SetNewPeriod, not a
            ' SQL-suffixed variant.
            Return genStats.SetNewPeriod(dblocation)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.SetNewPeriod(dblocation)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.SetNewPeriod(dblocation)
        End If

    End Function

    ''' <summary>
    ''' Product-area orders. All six arguments are forwarded on every path.
    ''' </summary>
    Friend Function GenerateProductAreaOrders(ByVal dbLocation As String, _
                                              ByVal NewPeriodYN As Boolean, _
                                              Optional ByVal fromItem As String = "", _
                                              Optional ByVal toItem As String = "", _
                                              Optional ByVal maxRecords As Integer = 0, _
                                              Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL variant takes the same six arguments as the non-SQL method.
            Return genStats.GenerateProductAreaOrdersSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductAreaOrders(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductAreaOrders(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Product-area quantities. It follows the same six-argument pattern as
    ''' GenerateProductAreaOrders.
    ''' </summary>
    Friend Function GenerateProductAreaQty(ByVal dbLocation As String,
                                           ByVal NewPeriodYN As Boolean,
                                           Optional ByVal fromItem As String = "",
                                           Optional ByVal toItem As String = "",
                                           Optional ByVal maxRecords As Integer = 0,
                                           Optional ByVal currDate As String = "") As String
        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' All six arguments reach the SQL variant unchanged.
            Return genStats.GenerateProductAreaQtySQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductAreaQty(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductAreaQty(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If
    End Function

    ''' <summary>
    ''' Checks only the SQL marker, never the version file. Both branches make the identical
    ''' seven-argument call, so the result never depends on the marker files. No database location
    ''' is passed; the inputs are two integers, table and field names, and the usage flag.
    ''' </summary>
    Friend Function buildstatsql(ByVal startmtd As Integer, _
                                     ByVal monthno As Integer, _
                                     ByVal stattbl As String, _
                                     ByVal statfld As String, _
                                     ByVal grphtbl As String, _
                                     ByVal grphfld As String, _
                                     ByVal SalesIncludeUsage As Boolean) As String

        'V12 Code
        If isSQLConnection() Then
            Dim genStats As New QuasaNo.GenerateStatistics
            ' Same method and arguments as the other branch; the SQL check does not change the
            ' target here.
            Return genStats.buildstatsql(startmtd, monthno, stattbl, statfld, grphtbl, grphfld, SalesIncludeUsage)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.buildstatsql(startmtd, monthno, stattbl, statfld, grphtbl, grphfld, SalesIncludeUsage)
        End If

    End Function

    ''' <summary>
    ''' Customer end-of-month wrapper. It has the six-argument shape and passes every argument
    ''' through on all paths.
    ''' </summary>
    Friend Function GenerateCustomerEOM(ByVal dbLocation As String,
                                        ByVal NewPeriodYN As Boolean,
                                        Optional ByVal fromItem As String = "",
                                        Optional ByVal toItem As String = "",
                                        Optional ByVal maxRecords As Integer = 0,
                                        Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL path goes to the SQL-suffixed end-of-month method with identical arguments.
            Return genStats.GenerateCustomerEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCustomerEOM(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateCustomerEOM(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Supplier end-of-month wrapper. Its structure matches GenerateCustomerEOM.
    ''' </summary>
    Friend Function GenerateSupplierEOM(ByVal dbLocation As String,
                                        ByVal NewPeriodYN As Boolean,
                                        Optional ByVal fromItem As String = "",
                                        Optional ByVal toItem As String = "",
                                        Optional ByVal maxRecords As Integer = 0,
                                        Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' All six arguments reach the SQL variant unchanged.
            Return genStats.GenerateSupplierEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateSupplierEOM(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateSupplierEOM(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Product end-of-month wrapper. It follows the same three-way routing as the other
    ''' end-of-month wrappers.
    ''' </summary>
    Friend Function GenerateProductEOM(ByVal dbLocation As String,
                                       ByVal NewPeriodYN As Boolean,
                                       Optional ByVal fromItem As String = "",
                                       Optional ByVal toItem As String = "",
                                       Optional ByVal maxRecords As Integer = 0,
                                       Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL variant gets the same six arguments.
            Return genStats.GenerateProductEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductEOM(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProductEOM(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' End-of-month wrapper for the Csgn product data. Its shape matches GenerateProductEOM.
    ''' </summary>
    Friend Function GenerateProdCsgnEOM(ByVal dbLocation As String,
                                       ByVal NewPeriodYN As Boolean,
                                       Optional ByVal fromItem As String = "",
                                       Optional ByVal toItem As String = "",
                                       Optional ByVal maxRecords As Integer = 0,
                                       Optional ByVal currDate As String = "") As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL path uses the SQL-suffixed variant with the same six arguments.
            Return genStats.GenerateProdCsgnEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProdCsgnEOM(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.GenerateProdCsgnEOM(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
        End If

    End Function

    ''' <summary>
    ''' Takes only the database location. Every branch, SQL included, calls generateEOMSummary
    ''' itself rather than a SQL-suffixed variant, so the marker files do not affect which method
    ''' runs.
    ''' </summary>
    Friend Function generateEOMSummary(ByVal dbLocation As String) As String

        'V12 Code
        If isSQLConnection() Then
            'MS SQL Code
            Dim genStats As New QuasaNo.GenerateStatistics
            ' The SQL branch makes the same call as the two branches below it.
            Return genStats.generateEOMSummary(dbLocation)
        ElseIf accessVersion() = 12 Then
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.generateEOMSummary(dbLocation)
        Else
            Dim genStats As New QuasaNo.GenerateStatistics
            Return genStats.generateEOMSummary(dbLocation)
        End If

    End Function

End Class
End Namespace
