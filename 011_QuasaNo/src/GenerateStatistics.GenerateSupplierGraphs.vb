' Rebuilds per-month supplier graph rows in the suppgrph table from transactions for the 24 months
' ending at the processing date, then rolls those rows into month-to-date, year-to-date and
' last-year totals on each Supplier record. Both functions work in batches of supplier codes: each
' returns the last code handled when more remain, "" when the run is finished, or a message
' starting with "!" on failure. GenerateSupplierStatistics can call GenerateSupplierGraphs first
' so its totals read freshly rebuilt graph rows. Both open pbs.mdb through DAO and locate rows
' with indexed Seek on SuppCode-keyed indexes.
Imports Microsoft.Office.Interop
Imports System.Reflection
Imports System.Data.OleDb
Imports BizMaths

Partial Public Class GenerateStatistics

    ''' <summary>
    ''' fromItem is an exclusive lower bound: only codes strictly greater than it are processed, so
    ''' a caller can pass back the code this function returned to continue with the next batch.
    ''' </summary>
    Public Function GenerateSupplierGraphs(ByVal dbLocation As String, Optional ByVal fromItem As String = "", _
                                           Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal fromDate As String = "") As String
        Dim supplierTable As DataTable
        Dim CountSupplier As Integer
        Dim activated999 As Boolean
        Dim i As Integer
        Dim b
        Dim msg As String = ""
        Dim sqlCmd As String = ""
        Dim lastItem As String = ""
        Dim lastSupplier As String = ""
        Dim EndOfTable As Boolean = False
        Dim CompleteYN As Boolean = False
        Dim supID As String = ""
        Dim j As Integer = 0
        Dim SuppRow As DataRow
        Dim DueDate As Date
        Dim recs As Integer = 0
        Dim db As Access.Dao.Database
        Dim rs As Access.Dao.Recordset


        Dim keyValue As String = ""
        Dim sw As New Stopwatch
        sw.Start()

        ' Incoming codes carry "^" and "`" in place of "&" and "<", and these are turned back
        ' before the codes are compared in SQL.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try
            ' Reads the processing date and the Activated999 flag from the first row of the
            ' info/businfo join; if that join returns no row, Rows(0) throws and the Catch block
            ' reports the error.
            SuppRow = GetPBSData("Select pbsdate, activated999,CsgnYN from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            Dim PbsDate As Date = SuppRow("PbsDate")
            activated999 = SuppRow("Activated999")

            ' Asks for one row more than maxRecords as a look-ahead. For example, with maxRecords
            ' = 50, TOP 51 is requested; if 51 rows come back, the batch ends at the 50th row and
            ' more suppliers are known to remain.
            sqlCmd = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1) & " ", "") & "SuppCode from Supplier where SuppCode > '" & fromItem.Replace("'", "''") & "' order by SuppCode"
            supplierTable = GetPBSData(sqlCmd, "Supplier", dbLocation).Tables(0)

            supID = fromItem

            ' No supplier after fromItem means there is nothing left, so "" signals completion.
            If supplierTable.Rows.Count = 0 Then
                Return ""
            ElseIf maxRecords > 0 And supplierTable.Rows.Count > maxRecords Then
                ' Count - 2 skips the look-ahead row, so the batch stops at the maxRecords-th code
                ' and CompleteYN stays False.
                lastSupplier = supplierTable.Rows(supplierTable.Rows.Count - 2)("SuppCode")
                CompleteYN = False
            Else
                lastSupplier = supplierTable.Rows(supplierTable.Rows.Count - 1)("SuppCode")
                CompleteYN = True
            End If
            ' db and rs are shared with the Catch block, which closes whatever is still open.
            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            b = New Object

            Dim calculatedDueDate As Date = Date.MinValue
            Dim st As Date = Date.MinValue
            Dim sp As Date = Date.MinValue
            Dim SuppChanged As Boolean = False

            Dim lineNumber As Integer = 0
            Dim PrevTnum As String = ""
            Dim From As String = ""
            Dim PrevSuppCode As String = ""
            Dim nYear As Integer = 0
            Dim nMonth As Integer = 0

            Dim SuppCode As String = ""
            Dim lastDueMonth As Integer = 0
            Dim lastDueYear As Integer = 0
            Dim TranDate As Date
            Dim lastSaleDate As String
            Dim sttxt As String = ""
            Dim sptxt As String = ""
            Dim startDate As Date
            Dim endDate As Date
            Dim sDay As String = ""
            Dim m As Integer = 0
            Dim StartPeriodTxt As String = ""

            Dim SuppTransTable As DataTable
            Dim rindex As Integer = 0
            Dim fieldName As String = ""

            Dim UpdateYear As Integer = 0
            Dim UpdateMonth As Integer = 0
            Dim StatsTableKey As String = ""
            Dim purValue As Double = 0
            Dim paidVal As Double = 0
            Dim ActualFOB As Double = 0
            Dim FOBtotal As Double = 0
            Dim fobCount As Integer = 0
            Dim purchDay As String = ""
            Dim totalDuringPeriod As Double = 0
            Dim generalCount As Integer = 0
            Dim Tnum As String = ""


            Dim EndPeriodDate As Date
            Dim EndPeriod As String = ""

            Dim forecast As Double
            Dim KeyFind As Integer = 0

            Dim s As Stopwatch
            Dim i1 As Integer = 0, i2 As Integer = 0
            Dim ms1 As Long = 0, ms2 As Long = 0
            Dim dataView As DataView
            Dim fobAmount As Double = 0
            Dim TotalPaid As Double = 0
            Dim TotalPurch As Double = 0
            Dim TotalFOB As Double = 0
            Dim RebuildTable As Boolean
            Dim groupMonths As Integer = 0

            Dim actualSales As Double = 0

            Dim i2var As Integer = 0

            sw.Start()
            rs = db.OpenRecordset("suppgrph")
            ' Seek below passes SuppCode, Year and Month, so this index must cover all three
            ' columns in that order.
            rs.Index = "SuppCode"

            'Recalculate graphs.
            sqlCmd = "Select Supplier.SuppCode from Supplier"
            ' Re-fetches the batch without TOP, covering codes above fromItem up to and including
            ' lastSupplier, the same range used in every query below.
            sqlCmd &= " where Supplier.SuppCode > '" & supID.Replace("'", "''") & "' and Supplier.SuppCode <= '" & lastSupplier.Replace("'", "''") & "'"
            sqlCmd &= " order by Supplier.SuppCode"

            supplierTable = GetPBSData(sqlCmd, "Pbstrans", dbLocation, "pbs.mdb").Tables(0)

            ' m runs 1 to 24 and shifts PbsDate by m - 24 months, so m = 24 is PbsDate's own
            ' month. For example, with PbsDate 15/Mar/2024, m = 1 gives Apr 2022 and m = 24 gives
            ' Mar 2024.
            For m = 1 To 24
                'first day of each of the last 24 months
                st = DateAdd(DateInterval.Month, -24 + m, PbsDate)
                ' Builds the first day of the month as text with the full month name, then parses
                ' it back with CDate, so the parse relies on the current culture reading
                ' day/month-name/year.
                sttxt = "01/" & MonthName(Month(st), False) & "/" & Year(st)
                st = CDate(sttxt)
                ' The month's last day is found as the next month's first day minus one day. For
                ' example, 01/Feb/2024 gives 29/Feb/2024, which handles leap years and month
                ' lengths without a lookup table.
                EndPeriodDate = DateAdd(DateInterval.Month, 1, st)
                EndPeriodDate = DateAdd(DateInterval.Day, -1, EndPeriodDate)
                EndPeriod = EndPeriodDate.ToString("dd/MMM/yyyy")
                UpdateMonth = Month(st)
                UpdateYear = Year(st)

                ' Activated999 only chooses which qualifier, pbo or pbs, the pbstrans table is
                ' read through; the columns and filters are the same.
                If activated999 Then
                    sqlCmd = "Select SuppCode,billto,duedate,trntype,subtotal,profit,received from pbo.pbstrans "
                Else
                    sqlCmd = "Select SuppCode,billto,duedate,trntype,subtotal,profit,received from pbs.pbstrans "
                End If
                sqlCmd &= " where suppcode >'" & supID.Replace("'", "''") & "' and suppcode <= '" & lastSupplier.Replace("'", "''") & "'"
                ' Both date bounds are inclusive and written as #-delimited Access date literals,
                ' so every transaction due in that calendar month is included.
                sqlCmd &= " and duedate>=#" & sttxt & "# and duedate <=#" & EndPeriod & "#"
                'Get data from transactions that fall under the period. 
                SuppTransTable = GetPBSData(sqlCmd, "Pbstrans", dbLocation, "pbs.mdb").Tables(0)

                ' Existing graph rows for this month are zeroed first. Suppliers with no
                ' transactions this month are skipped below, so this step is what clears their
                ' values left from an earlier run.
                sqlCmd = "Update suppgrph set PurchVal=0,PurchFOB=0,PaidVal=0"
                sqlCmd &= " where suppgrph.year=" & UpdateYear & " And suppgrph.month=" & UpdateMonth
                sqlCmd &= " and SuppCode >'" & supID.Replace("'", "''") & "' and SuppCode <= '" & lastSupplier.Replace("'", "''") & "'"
                db.Execute(sqlCmd)

                ' Sorting by SuppCode keeps each supplier's rows next to each other, which lets
                ' Find locate a position and the loop scan forward until the code changes.
                dataView = New DataView(SuppTransTable)
                dataView.Sort = "SuppCode"

                KeyFind = 0
                rindex = 0

                For rindex = 0 To supplierTable.Rows.Count - 1 'Loop through each supplier
                    'only calculate data for that supplier and month 

                    SuppCode = Trim(supplierTable.Rows(rindex)("SuppCode") & "")
                    ' The accumulators are reset for each supplier so totals never carry over from
                    ' the previous code.
                    purValue = 0
                    ActualFOB = 0
                    paidVal = 0
                    FOBtotal = 0

                    KeyFind = dataView.Find(SuppCode)
                    If KeyFind >= 0 Then
                        Dim i3var As Integer

                        For i3var = KeyFind To dataView.Count - 1
                            If Trim(dataView(i3var)("SuppCode") & "") <> SuppCode Then
                                Exit For
                            End If
                            ' GI rows add their SubTotal to the purchase value and count toward
                            ' FOBtotal, and SP rows add their Received amount to the paid value.
                            ' Val returns 0 for empty or non-numeric text, so such rows add
                            ' nothing.
                            If Trim(dataView(i3var)("TrnType") & "") = "GI" Then
                                purValue = purValue + Val(dataView(i3var)("SubTotal") & "")
                                FOBtotal = FOBtotal + 1
                            End If
                            If Trim(dataView(i3var)("TrnType") & "") = "SP" Then paidVal = paidVal + Val(dataView(i3var)("Received") & "")
                        Next
                    End If

                    ' A graph row is written only when the supplier has at least one transaction
                    ' in the month. A missing (SuppCode, Year, Month) row is created with its key
                    ' fields set; otherwise the existing row is edited, and either way the values
                    ' are saved by UpdateRec.
                    If KeyFind >= 0 Then
                        rs.Seek("=", SuppCode, UpdateYear, UpdateMonth)
                        If rs.NoMatch Then
                            AddNewRec(rs)
                            rs.Fields("SuppCode").Value = SuppCode
                            rs.Fields("Year").Value = UpdateYear
                            rs.Fields("Month").Value = UpdateMonth
                        Else
                            EditRec(rs)
                        End If
                        rs.Fields("PurchVal").Value = purValue
                        rs.Fields("PaidVal").Value = paidVal
                        rs.Fields("PurchFOB").Value = ActualFOB
                        UpdateRec(rs)
                    End If
                Next
            Next
            rs.Close()
            db.Close()
            sw.Stop()

            sw.Stop()
            ' A complete run returns "", so the caller stops; otherwise lastSupplier is returned
            ' as the fromItem for the next call.
            If CompleteYN Then lastSupplier = ""
            Return lastSupplier
        Catch ex As Exception
            ' The "!" prefix is how callers, including GenerateSupplierStatistics, tell an error
            ' message apart from a resume code.
            PBS.LogError("DataAccess : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            CloseQuietly(db, rs)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Unlike GenerateSupplierGraphs, fromItem here is inclusive: processing starts by seeking that
    ''' exact code, and a code that does not exist is reported as an error.
    ''' </summary>
    Public Function GenerateSupplierStatistics(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, _
                                                    Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", _
                                                    Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "", Optional ByVal rebuildGraphs As Boolean = False) As String
        Dim i1 As Integer, i2 As Integer

        If rebuildGraphs Then
            ' Only a failure from the graph rebuild stops this method; its resume code is not
            ' used, and the statistics loop below keeps its own batching.
            Dim graphResult As String = GenerateSupplierGraphs(dbLocation, fromItem, toItem, maxRecords)
            If graphResult.StartsWith("!") Then Return graphResult
        End If

        Dim recs As Integer = 0
        Dim lastSupplier As String = ""

        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Dim db As Access.Dao.Database
        Dim suppRS As Access.Dao.Recordset
        Dim gstRS As Access.Dao.Recordset
        Dim supptransRS As Access.Dao.Recordset
        Dim activated999 As Boolean

        Dim PbsDate As Date
        Dim a As String
        Dim YearEndMth As Integer
        Dim presentMonth As Integer
        Dim presentYear As Integer
        Dim monthsInYear As Integer
        Dim totPurchased As Double = 0
        Dim purYear As Integer
        Dim purMonth As Integer
        Dim releventYear As Integer
        Dim releventMonth As Integer
        Dim releventLastYear As Integer
        Dim monthCount As Integer

        Try
            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            suppRS = db.OpenRecordset("Select Activated999 from Businfo")
            gstRS = db.OpenRecordset("Select PbsDate,YearEndMth from Info")


            PbsDate = gstRS.Fields("PbsDate").Value

            If NewPeriodYN Then
                Dim startDate As Date = DateAdd(DateInterval.Month, 1, PbsDate)
                ' Moves to the first day of the following month. For example, 20/Jun/2024 becomes
                ' 01/Jul/2024.
                PbsDate = CDate(startDate.ToString("01/MMM/yyyy"))
            End If

            'Useful when processing only a selected period.
            If currDate > "" Then
                ' currDate, when given, replaces PbsDate, including any shift made for
                ' NewPeriodYN. Text that IsDate rejects closes the handles already open and
                ' returns an error.
                If IsDate(currDate) Then
                    PbsDate = CDate(currDate)
                Else
                    CloseQuietly(db, suppRS, gstRS)
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            activated999 = suppRS.Fields("Activated999").Value
            purMonth = Month(PbsDate)
            purYear = Year(PbsDate)
            ' The financial year ends in month 6 unless Info holds a positive YearEndMth.
            YearEndMth = 6
            If Val(gstRS.Fields("YearEndMth").Value & "") > 0 Then
                YearEndMth = Val(gstRS.Fields("YearEndMth").Value & "")
            End If
            ' presentMonth is the coming financial year-end as an absolute month count, year * 12
            ' + month. For example, with year-end 6 and PbsDate in Aug 2024, 8 > 6 gives 2025 * 12
            ' + 6 = 24306 (Jun 2025); with PbsDate in Mar 2024 it gives 24294 (Jun 2024).
            If purMonth > YearEndMth Then
                presentMonth = ((purYear + 1) * 12) + YearEndMth
            Else
                presentMonth = ((purYear + 0) * 12) + YearEndMth
            End If
            suppRS.Close()
            gstRS.Close()
            supptransRS = db.OpenRecordset("Supplier")
            supptransRS.Index = "SuppCode"
            suppRS = db.OpenRecordset("SuppGrph")
            suppRS.Index = "SuppCode"


            If fromItem > "" Then
                supptransRS.Seek("=", fromItem)
                If supptransRS.NoMatch Then
                    supptransRS.Close()
                    suppRS.Close()
                    db.Close()
                    Return "! SuppCode:" & fromItem & "Not found."
                End If
            Else
                supptransRS.MoveFirst()
            End If

            ' Walks Supplier in index order from fromItem, or from the first record, until EOF or
            ' until maxRecords suppliers have been processed.
            While Not supptransRS.EOF
                ' All nine totals are zeroed and then rebuilt from graph rows, so re-running a
                ' supplier gives the same result rather than doubling its totals.
                EditRec(supptransRS)
                supptransRS.Fields("PurValMtd").Value = 0
                supptransRS.Fields("FOBValMtd").Value = 0
                supptransRS.Fields("PaidMtd").Value = 0
                supptransRS.Fields("PurValYtd").Value = 0
                supptransRS.Fields("FOBValYtd").Value = 0
                supptransRS.Fields("PaidYtd").Value = 0
                supptransRS.Fields("PurValLy").Value = 0
                supptransRS.Fields("FOBValLy").Value = 0
                supptransRS.Fields("PaidLy").Value = 0
                monthsInYear = purMonth 'Current month
                presentYear = purYear
                totPurchased = 0
                ' Steps back one month at a time over 24 months from PbsDate's month. With d =
                ' presentMonth - (year * 12 + month), d < 12 counts toward year-to-date and 12 <=
                ' d < 24 toward last year. With presentMonth 24306, Aug 2024 (d = 10) is
                ' year-to-date, Jun 2024 (d = 12) is last year, and Jun 2023 (d = 24) is neither.
                For monthCount = 1 To 24
                    releventLastYear = 0
                    releventYear = 0
                    releventMonth = 0
                    ' Only the first step matches PbsDate's month and year, so month-to-date takes
                    ' a single month's values.
                    If monthsInYear = purMonth And presentYear = purYear Then releventMonth = 1
                    If presentMonth - ((presentYear * 12) + monthsInYear) < 12 Then releventYear = 1
                    If presentMonth - ((presentYear * 12) + monthsInYear) < 24 And presentMonth - ((presentYear * 12) + monthsInYear) >= 12 Then releventLastYear = 1

                    ' A month with no graph row adds nothing to any total.
                    suppRS.Seek("=", supptransRS.Fields("SuppCode"), presentYear, monthsInYear)
                    If Not suppRS.NoMatch Then
                        If releventLastYear = 1 Then
                            supptransRS.Fields("PurValLy").Value = Val(supptransRS.Fields("PurValLy").Value & "") + Val(suppRS.Fields("PurchVal").Value & "")
                            supptransRS.Fields("FOBValLy").Value = Val(supptransRS.Fields("FOBValLy").Value & "") + Val(suppRS.Fields("PurchFOB").Value & "")
                            supptransRS.Fields("PaidLy").Value = Val(supptransRS.Fields("PaidLy").Value & "") + Val(suppRS.Fields("PaidVal").Value & "")
                        End If
                        If releventYear = 1 Then
                            supptransRS.Fields("PurValYtd").Value = Val(supptransRS.Fields("PurValYtd").Value & "") + Val(suppRS.Fields("PurchVal").Value & "")
                            supptransRS.Fields("FOBValYtd").Value = Val(supptransRS.Fields("FOBValYtd").Value & "") + Val(suppRS.Fields("PurchFOB").Value & "")
                            supptransRS.Fields("PaidYtd").Value = Val(supptransRS.Fields("PaidYtd").Value & "") + Val(suppRS.Fields("PaidVal").Value & "")
                        End If
                        If releventMonth = 1 Then
                            supptransRS.Fields("PurValMtd").Value = Val(supptransRS.Fields("PurValMtd").Value & "") + Val(suppRS.Fields("PurchVal").Value & "")
                            supptransRS.Fields("FOBValMtd").Value = Val(supptransRS.Fields("FOBValMtd").Value & "") + Val(suppRS.Fields("PurchFOB").Value & "")
                            supptransRS.Fields("PaidMtd").Value = Val(supptransRS.Fields("PaidMtd").Value & "") + Val(suppRS.Fields("PaidVal").Value & "")
                        End If
                        If monthCount < 13 Then
                            totPurchased += Val(suppRS.Fields("PurchVal").Value & "")
                        End If
                    End If

                    ' Moves back one month, wrapping from January to December of the previous
                    ' year.
                    monthsInYear = monthsInYear - 1
                    If monthsInYear < 1 Then
                        monthsInYear = 12
                        presentYear = presentYear - 1
                    End If
                Next monthCount
                ' The supplier's totals are committed once, after all 24 months have been added.
                UpdateRec(supptransRS)

                ' The code is recorded before the batch limit is checked, so it names the last
                ' supplier actually updated.
                lastSupplier = supptransRS.Fields("SuppCode").Value & ""
                recs += 1
                If maxRecords > 0 And recs >= maxRecords Then Exit While

                supptransRS.MoveNext()
            End While
            ' And binds tighter than Or, so this reads (EOF and no limit) or (a limit that was not
            ' reached). Either case means the run is finished and "" is returned.
            If supptransRS.EOF And maxRecords = 0 Or (maxRecords > 0 And recs < maxRecords) Then lastSupplier = ""

            supptransRS.Close()
            suppRS.Close()
            db.Close()

            Return lastSupplier

        Catch ex As Exception
            PBS.LogError("DataAccess : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Closes whatever recordsets and database are still open before the error text is
            ' returned.
            CloseQuietly(db, suppRS, gstRS, supptransRS)
            Return "!" & ex.Message
        End Try
    End Function

End Class
