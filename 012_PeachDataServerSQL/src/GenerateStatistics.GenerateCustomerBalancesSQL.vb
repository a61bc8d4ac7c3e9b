' Recomputes the aged balance fields, and the month, year-to-date and last-year statistics, stored
' on customer and supplier rows, working through the codes in batches with set-based SQL updates.
' Each function opens sqldb and reads the system date and year-end month. It then picks the next
' batch of codes after fromItem and zeroes the target columns for that range. Last, it builds a
' grouped derived table in the shared strDT string and copies its sums into the rows through an
' inner join. Callers loop by passing each returned code back as fromItem until "" comes back, and
' any failure returns text starting with "!".
Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Returns the last custcode of the batch it processed, "" once the final batch is done, or "!"
    ''' followed by the error text. The batch is picked strictly after fromItem, but the zeroing and
    ''' aggregation ranges start at fromItem inclusively; maxRecords sets the batch size.
    ''' </summary>
    Function GenerateCustomerBalancesSQL(dbLocation As String, NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim totalStopWatch As New Stopwatch
            Dim selstr = ""
            Dim fromstr = ""
            Dim strToItem = ""
            Dim ExitedEarly = False
            ' A failed open is turned into an exception, so the Catch block logs it and returns it
            ' with the "!" prefix.
            If sqldb.open(dbLocation, "") = False Then Throw New Exception(sqldb.ErrorMessage)
            If NewPeriodYN = True Then
                ' For a new period the end-of-month routine runs first with the same arguments. A
                ' "!"-prefixed result from it aborts this method through the Catch block before
                ' any balances here are touched.
                Dim errMsg = GenerateCustomerEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
                If Mid(errMsg, 1, 1) = "!" Then Throw New Exception(errMsg)
            End If

            ' Reads the system date and year-end month from the first row of info joined with
            ' businfo. An empty result makes Rows(0) throw, which ends in the "!" return.
            Dim infoDR As DataRow = sqldb.getData("Select pbsdate, activated999,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim dt As Date = infoDR("PbsDate")
            If NewPeriodYN = True Then
                ' A new period ages against the first day of the following month. For example, a
                ' PbsDate of 15 Mar 2024 becomes 1 Apr 2024, converted back into dt from the
                ' formatted string.
                dt = DateAdd(DateInterval.Month, 1, dt).ToString("01/MMM/yyyy")
            End If
            ' Any non-empty currDate overrides both the system date and the new-period shift. A
            ' value IsDate rejects is returned as a "!" message after closing the connection,
            ' before this method makes its own updates.
            If currDate > "" Then
                If IsDate(currDate) = True Then
                    dt = currDate
                Else
                    sqldb.close()
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim activated999 As Boolean = infoDR("Activated999")

            Dim SelectStopwatch As New Stopwatch
            SelectStopwatch.Start()
            ' Codes are taken strictly after fromItem, in custcode order. Doubling single quotes
            ' keeps a code that contains an apostrophe inside the SQL literal.
            selstr = "select top " & Str(maxRecords + 1) & " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            Dim dr As DataTable = sqldb.getData(selstr, "").Tables(0)
            fromstr = fromItem
            ' The query asks for one code more than maxRecords. When that extra row comes back,
            ' the batch stops at the row before it, and that code is returned so the caller can
            ' resume from it. With maxRecords = 100 and 101 rows, the batch ends at the 100th
            ' code. With 40 rows it ends at the 40th, and "" is returned to mark the last batch.
            If dr.Rows.Count > maxRecords And dr.Rows.Count > 1 Then
                strToItem = dr.Rows(dr.Rows.Count - 2)("CustCode")
                ExitedEarly = False
            ElseIf dr.Rows.Count > 0 Then
                strToItem = dr.Rows(dr.Rows.Count - 1)("CustCode")
                ExitedEarly = (dr.Rows.Count <= maxRecords)
            Else
                strToItem = fromItem
                ExitedEarly = True
            End If
            SelectStopwatch.Stop()
            totalStopWatch.Start()
            ' The range is zeroed first because the later inner join only reaches customers that
            ' have open items. Without this step, a customer in the batch whose items are all paid
            ' would keep the figures from the last run.
            strUpdate = "update customer set [current] =0,thirtydays=0, sixtydays=0,ninetydays=0,[120Days]=0,total=0,future=0"
            strUpdate = strUpdate & " where custcode >='" & Replace(fromstr, "'", "''") & "' and custcode <='" & Replace(strToItem, "'", "''") & "'"
            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            Dim sdt As Integer
            Dim mths As Integer
            Dim mthsYE As Integer = 6
            ' YearEndMth falls back to 6 when it is empty, non-numeric or zero.
            If Val(infoDR("YearEndMth") & "") > 0 Then mthsYE = Val(infoDR("YearEndMth") & "")
            ' Dates become a month index, year*12+month, so months can be subtracted across years:
            ' Dec 2023 is 24288 and Jan 2024 is 24289.
            mths = Year(dt) * 12 + Month(dt)
            sdt = mths
            Dim startytd As Integer
            Dim endytd As Integer
            Dim lystart As Integer
            Dim lyend As Integer

            ' The financial year runs from the month after mthsYE through mthsYE, and last year is
            ' the twelve months before startytd. With mthsYE 6 and dt in Sep 2024, month 9 is past
            ' 6, so startytd is 24295 (Jul 2024), lystart 24283 and lyend 24294.
            If Month(dt) > mthsYE Then 'if it is the yearend month-it will be the last period
                startytd = ((Year(dt)) * 12) + (mthsYE + 1)
                endytd = sdt
                lystart = startytd - 12
                lyend = startytd - 1
            Else
                startytd = ((Year(dt) - 1) * 12) + (mthsYE + 1)
                endytd = sdt
                lystart = startytd - 12
                lyend = startytd - 1
            End If

            ' Builds only the text of the derived table, summing unpaid amounts per billto by
            ' due-date month relative to mths. The text is kept in strDT and spliced into the
            ' UPDATE below.
            strUpdate = " (SELECT  billto,"
            ' Each bucket compares the due date's month index with mths. Current is the same
            ' month, thirtydays one month earlier and sixtydays two. Ninetydays is three or more
            ' months earlier and 120Days four or more. Total is everything up to this month and
            ' future is anything later.
            strUpdate = strUpdate & " sum( iif(month(duedate)+year(duedate)*12= " & mths & ",unpaid,0)) AS [current] "
            ' With mths 24291 (Mar 2024), thirtydays takes items due in Feb 2024 (24290) and
            ' sixtydays takes those due in Jan 2024 (24289).
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12= " & mths - 1 & ",unpaid,0)) AS thirtydays "
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12= " & mths - 2 & ",unpaid,0)) AS sixtydays "
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12<= " & mths - 3 & ",unpaid,0)) AS ninetydays"
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12<= " & mths - 4 & ",unpaid,0)) AS [120Days] "
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12<= " & mths & ",unpaid,0)) AS total "
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12> " & mths & ",unpaid,0)) AS future "
            ' Only pbstrans rows whose id matches 'IE*', that are not suspended and that have a
            ' non-null, non-zero unpaid amount count toward the buckets.
            strUpdate = strUpdate & " from pbstrans where id like 'IE*' and Suspended = false and (unpaid<>0 and unpaid is NOT NULL)"
            ' billto is bounded by the same inclusive range that was zeroed, so only this batch's
            ' customers are aggregated.
            strUpdate = strUpdate & " and billto >='" & Replace(fromstr, "'", "''") & "' and billto <='" & Replace(strToItem, "'", "''") & "'"
            strUpdate = strUpdate & " GROUP BY billto"
            strUpdate = strUpdate & ") as dvdt_customer"
            strDT = strUpdate

            strUpdate = "UPDATE customer"
            strUpdate = strUpdate & " set customer.[current]=dvdt_customer.[current]"
            strUpdate = strUpdate & ", customer.thirtydays=dvdt_customer.thirtydays"
            strUpdate = strUpdate & ", customer.sixtydays=dvdt_customer.sixtydays"
            strUpdate = strUpdate & ", customer.ninetydays=dvdt_customer.ninetydays"
            strUpdate = strUpdate & ", customer.[120Days]=dvdt_customer.[120Days]"
            strUpdate = strUpdate & ", customer.total=dvdt_customer.total"
            strUpdate = strUpdate & ", customer.future=dvdt_customer.future"
            ' Customers with no matching billto in the derived table are not touched by this join,
            ' so they keep the zeros set earlier.
            strUpdate = strUpdate & " from customer INNER JOIN " & strDT & " ON customer.custcode=dvdt_customer.billto"
            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            sqldb.close()
            ' A batch that ran out of codes returns "" so the caller stops. Otherwise the last
            ' code processed is returned, and when it is passed back as fromItem the next select
            ' starts strictly after it.
            If ExitedEarly = True Then strToItem = ""

            Return strToItem

        Catch ex As Exception
            ' The log entry is tagged with this method's name. The message is also stored in
            ' PBS.errorMessage, and the connection is closed only if it is still open, so the next
            ' call can open it again.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen = True Then sqldb.close()
            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Rebuilds sales, profit, receipt and transaction figures from custgrph for one batch of
    ''' customers. Each figure is kept for the current month, year to date and last year. The return
    ''' follows the same convention as the balance routine: the resume code, "", or a "!" message.
    ''' Unlike the balance functions, no end-of-month step runs first.
    ''' </summary>
    Function GenerateCustomerStatisticsSQL(dbLocation As String, NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim selstr = ""
            Dim fromstr = ""
            Dim strToItem = ""
            Dim ExitedEarly = False
            Dim totalStopWatch As New Stopwatch
            totalStopWatch.Start()
            If sqldb.open(dbLocation, "") = False Then Throw New Exception(sqldb.ErrorMessage)

            Dim infoDR As DataRow = sqldb.getData("Select pbsdate, activated999,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim dt As Date = infoDR("PbsDate")
            If NewPeriodYN = True Then
                dt = DateAdd(DateInterval.Month, 1, dt).ToString("01/MMM/yyyy")
            End If
            If currDate > "" Then
                If IsDate(currDate) = True Then
                    dt = currDate
                Else
                    sqldb.close()
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim activated999 As Boolean = infoDR("Activated999")

            Dim SelectStopwatch As New Stopwatch
            SelectStopwatch.Start()
            selstr = "select top " & Str(maxRecords + 1) & " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            Dim dr As DataTable = sqldb.getData(selstr, "").Tables(0)
            fromstr = fromItem
            If dr.Rows.Count > maxRecords And dr.Rows.Count > 1 Then
                strToItem = dr.Rows(dr.Rows.Count - 2)("CustCode")
                ExitedEarly = False
            ElseIf dr.Rows.Count > 0 Then
                strToItem = dr.Rows(dr.Rows.Count - 1)("CustCode")
                ExitedEarly = (dr.Rows.Count <= maxRecords)
            Else
                strToItem = fromItem
                ExitedEarly = True
            End If
            SelectStopwatch.Stop()

            'first initialise customer fields to zero 
            '1. get to and from customer codes to populate - select top (0+1) custcode from customer where custcode > '0' order by custcode 

            strUpdate = "update customer set salvalmtd=0,salvalytd=0,salvally=0,pftvalmtd=0,pftvalytd=0,pftvally=0"
            strUpdate = strUpdate & ",recmtd=0,recytd=0,recly=0,transmtd=0,transytd=0,transly=0"
            strUpdate = strUpdate & " where custcode >='" & Replace(fromstr, "'", "''") & "' and custcode <='" & Replace(strToItem, "'", "''") & "'"
            ' Every statistics column in the batch range is now zero, so customers with no
            ' custgrph rows in the window end at zero after the join below.
            If sqldb.UpdateData(strUpdate) = False Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            Dim sdt As Integer
            Dim mths As Integer
            Dim mthsYE As Integer = 6
            If Val(infoDR("YearEndMth") & "") > 0 Then mthsYE = Val(infoDR("YearEndMth") & "")
            mths = Year(dt) * 12 + Month(dt)
            sdt = mths
            Dim startytd As Integer
            Dim endytd As Integer
            Dim lystart As Integer
            Dim lyend As Integer

            ' With mthsYE 6 and dt in Mar 2024 (24291), the else branch gives startytd 24283 (Jul
            ' 2023) and endytd 24291. It also gives lystart 24271 (Jul 2022) and lyend 24282 (Jun
            ' 2023).
            If Month(dt) > mthsYE Then 'if it is the yearend month-it will be the last period
                startytd = ((Year(dt)) * 12) + (mthsYE + 1)
                endytd = sdt
                lystart = startytd - 12
                lyend = startytd - 1
            Else
                startytd = ((Year(dt) - 1) * 12) + (mthsYE + 1)
                endytd = sdt
                lystart = startytd - 12
                lyend = startytd - 1
            End If
            ' Each column sums one custgrph measure over a month-index window: equal to mths for
            ' the month, startytd to endytd for year to date, and lystart to lyend for last year,
            ' all inclusive.
            strUpdate = "(SELECT custcode,"
            strUpdate = strUpdate & "  sum(iif(custgrph.[month]+custgrph.[year]*12= " & mths & " ,custgrph.salesval,0)) AS [salvalmtd] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & startytd & " and custgrph.[month]+custgrph.[year]*12<= " & endytd & " ,custgrph.salesval,0)) AS [salvalytd] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lystart & " and custgrph.[month]+custgrph.[year]*12<= " & lyend & " ,custgrph.salesval,0)) AS [salvally] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12= " & mths & ",custgrph.profitval,0)) AS [pftvalmtd] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & startytd & " and custgrph.[month]+custgrph.[year]*12<= " & endytd & " ,custgrph.profitval,0)) AS [pftvalytd] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lystart & " and custgrph.[month]+custgrph.[year]*12<= " & lyend & " ,custgrph.profitval,0)) AS [pftvally] "
            strUpdate = strUpdate & ",  sum(iif(custgrph.[month]+custgrph.[year]*12= " & mths & " ,custgrph.rcptval,0)) AS [recmtd] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & startytd & " and custgrph.[month]+custgrph.[year]*12<= " & endytd & " ,custgrph.rcptval,0)) AS [recytd] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lystart & " and custgrph.[month]+custgrph.[year]*12<= " & lyend & " ,custgrph.rcptval,0)) AS [recly] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12= " & mths & " ,custgrph.trans,0)) AS [transmtd] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & startytd & " and custgrph.[month]+custgrph.[year]*12<= " & endytd & " ,custgrph.trans,0)) AS [transytd] "
            strUpdate = strUpdate & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & lystart & " and custgrph.[month]+custgrph.[year]*12<= " & lyend & ",custgrph.trans,0)) AS [transly] "
            ' For mthsYE from 1 to 12, startytd lies between mths-11 and mths, so lystart is never
            ' earlier than mths-23. The 24-month floor therefore drops only rows that no column
            ' would count.
            strUpdate = strUpdate & " from custgrph where [year]*12+[month] >= " & mths - 24
            strUpdate = strUpdate & " and custgrph.custcode >='" & Replace(fromstr, "'", "''") & "' and custgrph.custcode <='" & Replace(strToItem, "'", "''") & "'"
            strUpdate = strUpdate & " GROUP BY custgrph.custcode"
            strUpdate = strUpdate & ") as dvdt_custgrph"
            strDT = strUpdate

            strUpdate = "UPDATE Customer set"
            ' isnull turns a null sum into 0, so a customer in the join never receives a null
            ' statistic.
            strUpdate = strUpdate & "  customer.[salvalmtd]=isnull(dvdt_custgrph.[salvalmtd],0)"
            strUpdate = strUpdate & ", Customer.[salvalytd]=isnull(dvdt_custgrph.[salvalytd],0)"
            strUpdate = strUpdate & ", Customer.[salvally]=isnull(dvdt_custgrph.[salvally],0)"
            strUpdate = strUpdate & ", Customer.[pftvalmtd]=isnull(dvdt_custgrph.[pftvalmtd],0)"
            strUpdate = strUpdate & ", Customer.[pftvalytd]=isnull(dvdt_custgrph.[pftvalytd],0)"
            strUpdate = strUpdate & ", Customer.[pftvally]=isnull(dvdt_custgrph.[pftvally],0)"
            strUpdate = strUpdate & ", Customer.[recmtd]=isnull(dvdt_custgrph.[recmtd],0)"
            strUpdate = strUpdate & ", Customer.[recytd]=isnull(dvdt_custgrph.[recytd],0)"
            strUpdate = strUpdate & ", Customer.[recly]=isnull(dvdt_custgrph.[recly],0)"
            strUpdate = strUpdate & ", Customer.[transmtd]=isnull(dvdt_custgrph.[transmtd],0)"
            strUpdate = strUpdate & ", Customer.[transytd]=isnull(dvdt_custgrph.[transytd],0)"
            strUpdate = strUpdate & ", Customer.[transly]=isnull(dvdt_custgrph.[transly],0)"
            strUpdate = strUpdate & "  from customer INNER JOIN " & strDT & " ON customer.custcode=dvdt_custgrph.custcode"
            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)
            totalStopWatch.Stop()

            sqldb.close()
            If ExitedEarly = True Then strToItem = ""

            Return strToItem

        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen = True Then sqldb.close()
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Supplier counterpart of the customer balance routine, with the same batching, date handling
    ''' and buckets, applied to Supplier by SuppCode. For a new period, the supplier end-of-month
    ''' step runs first.
    ''' </summary>
    Function GenerateSupplierBalancesSQL(dbLocation As String, NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim totalStopWatch As New Stopwatch
            Dim selstr = ""
            Dim fromstr = ""
            Dim strToItem = ""
            Dim ExitedEarly = False
            If sqldb.open(dbLocation, "") = False Then Throw New Exception(sqldb.ErrorMessage)
            If NewPeriodYN = True Then
                Dim errMsg = GenerateSupplierEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
                If Mid(errMsg, 1, 1) = "!" Then Throw New Exception(errMsg)
            End If

            Dim infoDR As DataRow = sqldb.getData("Select pbsdate, activated999,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim dt As Date = infoDR("PbsDate")
            If NewPeriodYN = True Then
                dt = DateAdd(DateInterval.Month, 1, dt).ToString("01/MMM/yyyy")
            End If
            If currDate > "" Then
                If IsDate(currDate) = True Then
                    dt = currDate
                Else
                    sqldb.close()
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim activated999 As Boolean = infoDR("Activated999")

            Dim SelectStopwatch As New Stopwatch
            SelectStopwatch.Start()
            selstr = "select top " & Str(maxRecords + 1) & " SuppCode from Supplier where SuppCode > '" & Replace(fromItem, "'", "''") & "' order by SuppCode"
            Dim dr As DataTable = sqldb.getData(selstr, "").Tables(0)
            fromstr = fromItem
            ' With maxRecords 0, top 1 returns one row. A count of 1 is not above 1, so the ElseIf
            ' takes that code, and ExitedEarly is false because 1 <= 0 fails; each call then
            ' handles a single code.
            If dr.Rows.Count > maxRecords And dr.Rows.Count > 1 Then
                strToItem = dr.Rows(dr.Rows.Count - 2)("SuppCode")
                ExitedEarly = False
            ElseIf dr.Rows.Count > 0 Then
                strToItem = dr.Rows(dr.Rows.Count - 1)("SuppCode")
                ExitedEarly = (dr.Rows.Count <= maxRecords)
            Else
                strToItem = fromItem
                ExitedEarly = True
            End If
            SelectStopwatch.Stop()
            totalStopWatch.Start()
            ' Zeroing before the join matters here as it does for customers: without it, suppliers
            ' with no qualifying items in the batch would keep their old buckets.
            strUpdate = "update Supplier set [current] =0,thirtydays=0, sixtydays=0,ninetydays=0,[120Days]=0,total=0,future=0"
            strUpdate = strUpdate & " where SuppCode >='" & Replace(fromstr, "'", "''") & "' and SuppCode <='" & Replace(strToItem, "'", "''") & "'"
            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            Dim sdt As Integer
            Dim mths As Integer
            Dim mthsYE As Integer = 6
            If Val(infoDR("YearEndMth") & "") > 0 Then mthsYE = Val(infoDR("YearEndMth") & "")
            mths = Year(dt) * 12 + Month(dt)
            sdt = mths
            Dim startytd As Integer
            Dim endytd As Integer
            Dim lystart As Integer
            Dim lyend As Integer

            If Month(dt) > mthsYE Then 'if it is the yearend month-it will be the last period
                startytd = ((Year(dt)) * 12) + (mthsYE + 1)
                endytd = sdt
                lystart = startytd - 12
                lyend = startytd - 1
            Else
                startytd = ((Year(dt) - 1) * 12) + (mthsYE + 1)
                endytd = sdt
                lystart = startytd - 12
                lyend = startytd - 1
            End If

            strUpdate = " (SELECT  billto,"
            strUpdate = strUpdate & " sum( iif(month(duedate)+year(duedate)*12= " & mths & ",unpaid,0)) AS [current] "
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12= " & mths - 1 & ",unpaid,0)) AS thirtydays "
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12= " & mths - 2 & ",unpaid,0)) AS sixtydays "
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12<= " & mths - 3 & ",unpaid,0)) AS ninetydays"
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12<= " & mths - 4 & ",unpaid,0)) AS [120Days] "
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12<= " & mths & ",unpaid,0)) AS total "
            strUpdate = strUpdate & ", sum( iif(month(duedate)+year(duedate)*12> " & mths & ",unpaid,0)) AS future "
            ' Supplier items are pbstrans rows matching 'GI*'. Unlike the customer query, rows
            ' with dontpost set are also excluded.
            strUpdate = strUpdate & " from pbstrans where id like 'GI*' and dontpost=false and suspended=false and (unpaid<>0 and unpaid is NOT NULL)"
            strUpdate = strUpdate & " and billto >='" & Replace(fromstr, "'", "''") & "' and billto <='" & Replace(strToItem, "'", "''") & "'"
            strUpdate = strUpdate & " GROUP BY billto"
            strUpdate = strUpdate & ") as dvdt_supplier"
            strDT = strUpdate

            strUpdate = "UPDATE supplier"
            strUpdate = strUpdate & " set supplier.[current]=dvdt_supplier.[current]"
            strUpdate = strUpdate & ", supplier.thirtydays=dvdt_supplier.thirtydays"
            strUpdate = strUpdate & ", supplier.sixtydays=dvdt_supplier.sixtydays"
            strUpdate = strUpdate & ", supplier.ninetydays=dvdt_supplier.ninetydays"
            strUpdate = strUpdate & ", supplier.[120Days]=dvdt_supplier.[120Days]"
            strUpdate = strUpdate & ", supplier.total=dvdt_supplier.total"
            strUpdate = strUpdate & ", supplier.future=dvdt_supplier.future"
            ' Here billto holds the supplier code and is joined to supplier.suppcode.
            strUpdate = strUpdate & " from supplier INNER JOIN " & strDT & " ON supplier.suppcode=dvdt_supplier.billto"
            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            totalStopWatch.Stop()
            ' The resume code is settled before the connection closes; "" still marks the final
            ' batch.
            If ExitedEarly = True Then strToItem = ""

            sqldb.close()

            Return strToItem

        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen = True Then sqldb.close()
            Return "!" & ex.Message
        End Try

    End Function
End Class
