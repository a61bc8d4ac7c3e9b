' Recomputes per-customer figures stored on the customer table, one batch of customer codes per
' call. GenerateCustomerBalancesSQL writes aged unpaid balances from pbstrans.
' GenerateCustomerStatisticsSQL writes month, year-to-date and last-year sales, profit, receipt
' and transaction totals from custgrph. Each method takes the codes after fromItem, up to
' maxRecords, and returns one of three things: the last code handled, an empty string once no
' batch follows, or an error message. A caller loops by passing the returned code back as
' fromItem. Each call zeroes the batch's columns, aggregates into [pbssql].tmpCustomer and copies
' the aggregates onto customer through a join, comparing months as year*12+month integers.
Partial Public Class GenerateStatistics

    ''' <summary>
    ''' maxRecords sets the batch size. With its default of 0 the query fetches one row, and
    ''' lastItem stays False for it. Each call then handles one customer, and only a call that finds
    ''' none returns the empty string.
    ''' </summary>
    Public Function GenerateCustomerBalancesSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        'generates the aged balances for a range of customers
        Try
            Dim tmpCust As Boolean
            Dim bInfo As DataRow
            Dim tCustomer As DataTable
            Dim SQL As String = ""
            Dim sw As New Stopwatch
            Dim custSQL As String = ""
            Dim fromItemVal As String = ""
            Dim toItemVal As String = ""
            Dim lastItem As Boolean = False
            Dim swSelect As Stopwatch
            Dim mtdEnd As Integer
            Dim ytdCurrEnd As Integer
            Dim ytdEnd As Integer
            Dim currYM As Integer
            Dim currDT As Date
            Dim YEY As Integer
            Dim yearstart As Integer
            Dim period As Integer
            Dim sql999 As String
            Dim fromKey As String
            Dim toKey As String
            If NewPeriodYN Then
                ' With NewPeriodYN the end-of-month step runs first, with the same arguments and
                ' before currDate is checked below. A result starting with "!" is thrown, so the
                ' Catch logs it and returns it with a further "!" in front.
                sql999 = GenerateCustomerEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
                If Mid(sql999, 1, 1) = "!" Then
                    Throw New Exception(sql999)
                End If
            End If
            ' info and businfo are cross-joined and only the first row is read. An empty result
            ' makes Rows(0) throw, and the Catch turns that into a "!" message.
            bInfo = GetPBSData("Select pbsdate, activated999,YearEndMth from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            currDT = bInfo("PbsDate")
            If NewPeriodYN Then
                ' DateAdd clamps the day, then the value is formatted as day 01 and parsed back,
                ' both in the current culture. For example, 31 Jan 2024 becomes 29 Feb 2024 and
                ' then 1 Feb 2024.
                currDT = DateAdd(DateInterval.Month, 1, currDT)
                'latest month
                currDT = CDate(currDT.ToString("01/MMM/yyyy"))
            End If
            ' A non-empty currDate overrides both PbsDate and the new-period step. Text that
            ' IsDate rejects ends the call before this method changes any table.
            If currDate > "" Then
                If IsDate(currDate) Then
                    currDT = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            ' Activated999 picks the transaction source below: True reads pbo.pbstrans and False
            ' reads pbs.pbstrans.
            tmpCust = bInfo("Activated999")

            swSelect = New Stopwatch
            swSelect.Start()

            ' Fetches one row more than maxRecords, strictly after fromItem, so an extra row shows
            ' that another batch follows. For example, maxRecords 50 fetches up to 51 codes.
            ' Apostrophes are doubled for the Access string literal.
            custSQL = "select top " & Str(maxRecords + 1) & " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            tCustomer = GetPBSData(custSQL, "Customer", dbLocation).Tables(0)
            fromItemVal = fromItem
            ' When the extra row is present, the batch ends at the second-last row. With 51 rows
            ' for maxRecords 50, row 50 is the end. The Count > 1 test sends a single row fetched
            ' for maxRecords 0 to the next branch.
            If tCustomer.Rows.Count > maxRecords And tCustomer.Rows.Count > 1 Then
                'have more records
                toItemVal = tCustomer.Rows(tCustomer.Rows.Count - 2)("CustCode")
                lastItem = False
            ElseIf tCustomer.Rows.Count > 0 Then
                toItemVal = tCustomer.Rows(tCustomer.Rows.Count - 1)("CustCode")
                ' Fewer rows than requested means this is the final batch. With maxRecords 0 and
                ' one row, Count <= maxRecords is False, so the caller keeps going.
                lastItem = (tCustomer.Rows.Count <= maxRecords)
            Else
                ' When no customer follows fromItem, the range collapses to fromItem alone and the
                ' call reports completion.
                toItemVal = fromItem
                lastItem = True
            End If
            swSelect.Stop()
            ' The update range runs from fromItem to toItemVal, both inclusive, so a customer
            ' equal to fromItem is recomputed along with the fetched batch.
            fromKey = Replace(fromItemVal, "'", "''")
            toKey = Replace(toItemVal, "'", "''")

            sw.Start()

            ' pbssql.mdb is produced from pbzsql.mdb before [pbssql].tmpCustomer is filled. Any
            ' result other than "Success" ends the call with PBS.errorMessage.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If

            ' The later join only reaches customers that have open transactions. Zeroing the range
            ' first means a customer without any keeps zeros rather than earlier balances.
            SQL = "update customer set current =0,thirtydays=0, sixtydays=0,ninetydays=0,[120days]=0,total=0,future=0"

            SQL = SQL & " where custcode >='" & fromKey & "' and custcode <='" & toKey & "'"
            If UpdateSQL(SQL, dbLocation, "pbs.mdb", , True) <> "Success" Then
                Return PBS.errorMessage
            End If

            'setup the current year and the year start
            period = 6
            ' The year-end month falls back to 6 whenever Val yields 0 or less, as it does for
            ' empty or non-numeric text.
            If Val(bInfo("YearEndMth") & "") > 0 Then
                period = Val(bInfo("YearEndMth") & "")
            End If
            ' Consecutive months differ by one across a year end, e.g. Dec 2023 is 24288 and Jan
            ' 2024 is 24289.
            currYM = Year(currDT) * 12 + Month(currDT)
            mtdEnd = currYM
            If Month(currDT) > period Then
                YEY = Year(currDT) * 12 + (period + 1)
                ytdCurrEnd = mtdEnd
                yearstart = YEY - 12 'start of year
                ytdEnd = YEY - 1
            Else
                YEY = (Year(currDT) - 1) * 12 + (period + 1)
                ytdCurrEnd = mtdEnd
                yearstart = YEY - 12 'start of year
                ytdEnd = YEY - 1
            End If

            ' Buckets sum unpaid by due month relative to currYM. For March 2024, current is March
            ' and thirtydays February. sixtydays is January, ninetydays December 2023 and earlier,
            ' and 120days November 2023 and earlier. future covers April 2024 onward.
            SQL = " INSERT INTO [pbssql].tmpCustomer SELECT  billto AS custcode,"
            SQL = SQL & " sum( iif(month(duedate)+year(duedate)*12= " & currYM & ",unpaid,0)) AS [current] "
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12= " & currYM - 1 & ",unpaid,0)) AS thirtydays "
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12= " & currYM - 2 & ",unpaid,0)) AS sixtydays "
            ' The buckets overlap. ninetydays takes everything due three or more months back, so
            ' it already contains every amount in 120days, which starts four months back. total
            ' covers every month up to and including the current one, and future is left out of
            ' it.
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12<= " & currYM - 3 & ",unpaid,0)) AS ninetydays "
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12<= " & currYM - 4 & ",unpaid,0)) AS [120days] "

            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12<= " & currYM & ",unpaid,0)) AS total "
            SQL = SQL & ", sum( iif(month(duedate)+year(duedate)*12> " & currYM & ",unpaid,0)) AS future "
            If tmpCust Then
                ' 'IE*' is an Access wildcard, so only ids starting with IE count. Rows with zero
                ' or null unpaid are skipped.
                SQL = SQL & " from pbo.pbstrans where id like 'IE*' and Suspended = false and (unpaid<>0 and not isnull(unpaid)) "
            Else
                SQL = SQL & " from pbs.pbstrans where id like 'IE*' and Suspended = false and (unpaid<>0 and not isnull(unpaid)) "
            End If
            ' Grouping by BillTo within the batch range gives each billed customer at most one
            ' tmpCustomer row.
            SQL = SQL & " and pbstrans.BillTo >='" & fromKey & "' and pbstrans.BillTo <='" & toKey & "'"
            SQL = SQL & "GROUP BY pbstrans.billto"

            If UpdateSQL(SQL, dbLocation, "pbs.mdb", , True) <> "Success" Then
                Return PBS.errorMessage
            End If

            'updated to reflect the new mdb link table structure
            SQL = "UPDATE customer INNER JOIN [pbssql].tmpCustomer ON customer.custcode=tmpcustomer.custcode "
            SQL = SQL & " set customer.[current]=tmpcustomer.[current]"
            SQL = SQL & ", customer.thirtydays=tmpcustomer.thirtydays"
            SQL = SQL & ", customer.sixtydays=tmpcustomer.sixtydays"
            SQL = SQL & ", customer.ninetydays=tmpcustomer.ninetydays"
            SQL = SQL & ", customer.[120days]=tmpcustomer.[120days]"
            SQL = SQL & ", customer.total=tmpcustomer.total"
            SQL = SQL & ", customer.future=tmpcustomer.future"
            SQL = SQL & " where customer.custcode >='" & fromKey & "' and customer.custcode <='" & toKey & "'"

            ' Customers without a tmpCustomer row are not touched here and keep the zeros written
            ' earlier.
            If UpdateSQL(SQL, dbLocation, "pbs.mdb", , True) <> "Success" Then
                Return PBS.errorMessage
            End If
            sw.Stop()
            ' An empty string tells the caller to stop. Otherwise the returned code becomes the
            ' next fromItem.
            If lastItem Then toItemVal = ""
            Return toItemVal
        Catch ex As Exception
            ' Exceptions, including the rethrown end-of-month result, are logged under this
            ' method's name. They are returned with the same leading "!" that is tested on the
            ' end-of-month result above.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Uses the same batching, date override and return values as the balances method. It has no
    ''' end-of-month step, and NewPeriodYN only moves the date.
    ''' </summary>
    Public Function GenerateCustomerStatisticsSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        'generates the monthly statistics for a range of customers
        Try
            Dim tmpCust As Boolean
            Dim bInfo As DataRow
            Dim tCustomer As DataTable
            Dim sw As Stopwatch
            Dim swSelect As Stopwatch
            Dim SQL As String = ""
            Dim custSQL As String = ""
            Dim fromItemVal As String = ""
            Dim toItemVal As String = ""
            Dim lastItem As Boolean = False
            Dim mtdEnd As Integer
            Dim ytdCurrEnd As Integer
            Dim ytdEnd As Integer
            Dim currYM As Integer
            Dim currDT As Date
            Dim YEY As Integer
            Dim yearstart As Integer
            Dim period As Integer
            Dim fromKey As String
            Dim toKey As String

            sw = New Stopwatch
            sw.Start()


            ' Here pbssql.mdb is prepared before the business date is read, so a failing copy ends
            ' the call before any query runs.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If

            bInfo = GetPBSData("Select pbsdate, activated999,YearEndMth from info,businfo", "Info", dbLocation).Tables(0).Rows(0)
            currDT = bInfo("PbsDate")
            If NewPeriodYN Then
                currDT = DateAdd(DateInterval.Month, 1, currDT)
                'latest month
                currDT = CDate(currDT.ToString("01/MMM/yyyy"))
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    currDT = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            tmpCust = bInfo("Activated999")

            swSelect = New Stopwatch
            swSelect.Start()


            custSQL = "select top " & Str(maxRecords + 1) & " custcode from customer where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"
            tCustomer = GetPBSData(custSQL, "Customer", dbLocation).Tables(0)
            fromItemVal = fromItem
            If tCustomer.Rows.Count > maxRecords And tCustomer.Rows.Count > 1 Then
                'have more records
                toItemVal = tCustomer.Rows(tCustomer.Rows.Count - 2)("CustCode")
                lastItem = False
            ElseIf tCustomer.Rows.Count > 0 Then
                toItemVal = tCustomer.Rows(tCustomer.Rows.Count - 1)("CustCode")
                lastItem = (tCustomer.Rows.Count <= maxRecords)
            Else
                toItemVal = fromItem
                lastItem = True
            End If
            swSelect.Stop()
            fromKey = Replace(fromItemVal, "'", "''")
            toKey = Replace(toItemVal, "'", "''")

            ' All twelve figures are zeroed over the range, so a customer with no custgrph rows in
            ' the window ends at zero after the join.
            SQL = "update customer set salvalmtd=0,salvalytd=0,salvally=0,pftvalmtd=0,pftvalytd=0,pftvally=0"
            SQL = SQL & ",recmtd=0,recytd=0,recly=0,transmtd=0,transytd=0,transly=0"

            SQL = SQL & " where custcode >='" & fromKey & "' and custcode <='" & toKey & "'"

            If UpdateSQL(SQL, dbLocation, "pbs.mdb", , True) <> "Success" Then
                Return PBS.errorMessage
            End If

            'setup the current year and the year start

            period = 6
            If Val(bInfo("YearEndMth") & "") > 0 Then
                period = Val(bInfo("YearEndMth") & "")
            End If
            ' Example with YearEndMth 6 and March 2024: currYM is 24291, and March is not after
            ' June. YEY becomes July 2023 (24283), yearstart July 2022 (24271) and ytdEnd June
            ' 2023 (24282).
            currYM = Year(currDT) * 12 + Month(currDT)
            mtdEnd = currYM
            ' After the year-end month, the current year starts in the following month of this
            ' calendar year; otherwise it starts in that month of the previous year. The last year
            ' covers the twelve months before YEY.
            If Month(currDT) > period Then
                YEY = Year(currDT) * 12 + (period + 1)
                ytdCurrEnd = mtdEnd
                yearstart = YEY - 12 'start of year
                ytdEnd = YEY - 1
            Else
                YEY = (Year(currDT) - 1) * 12 + (period + 1)
                ytdCurrEnd = mtdEnd
                yearstart = YEY - 12 'start of year
                ytdEnd = YEY - 1
            End If

            'setup the current month and ytd yearstart - ytdend
            SQL = " INSERT INTO [pbssql].tmpCustomer SELECT custcode AS custcode,"
            ' mtd columns take only the currYM month. ytd columns take YEY through the current
            ' month. ly columns take yearstart through ytdEnd. Null source values count as 0.
            SQL = SQL & "  sum(iif(custgrph.[month]+custgrph.[year]*12= " & currYM & " and isnull(custgrph.salesval)=false,custgrph.salesval,0)) AS [salvalmtd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & YEY & " and custgrph.[month]+custgrph.[year]*12<= " & ytdCurrEnd & " and isnull(custgrph.salesval)=false,custgrph.salesval,0)) AS [salvalytd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & yearstart & " and custgrph.[month]+custgrph.[year]*12<= " & ytdEnd & " and isnull(custgrph.salesval)=false,custgrph.salesval,0)) AS [salvally] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12= " & currYM & " and isnull(custgrph.profitval)=false,custgrph.profitval,0)) AS [pftvalmtd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & YEY & " and custgrph.[month]+custgrph.[year]*12<= " & ytdCurrEnd & " and isnull(custgrph.profitval)=false,custgrph.profitval,0)) AS [pftvalytd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & yearstart & " and custgrph.[month]+custgrph.[year]*12<= " & ytdEnd & " and isnull(custgrph.profitval)=false,custgrph.profitval,0)) AS [pftvally] "
            SQL = SQL & ",  sum(iif(custgrph.[month]+custgrph.[year]*12= " & currYM & " and isnull(custgrph.rcptval)=false,custgrph.rcptval,0)) AS [recmtd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & YEY & " and custgrph.[month]+custgrph.[year]*12<= " & ytdCurrEnd & " and isnull(custgrph.rcptval)=false,custgrph.rcptval,0)) AS [recytd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & yearstart & " and custgrph.[month]+custgrph.[year]*12<= " & ytdEnd & " and isnull(custgrph.rcptval)=false,custgrph.rcptval,0)) AS [recly] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12= " & currYM & " and isnull(custgrph.trans)=false,custgrph.trans,0)) AS [transmtd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & YEY & " and custgrph.[month]+custgrph.[year]*12<= " & ytdCurrEnd & " and isnull(custgrph.trans)=false,custgrph.trans,0)) AS [transytd] "
            SQL = SQL & ", sum(iif(custgrph.[month]+custgrph.[year]*12>= " & yearstart & " and custgrph.[month]+custgrph.[year]*12<= " & ytdEnd & " and isnull(custgrph.trans)=false,custgrph.trans,0)) AS [transly] "
            ' The 24-month floor covers every window for a YearEndMth of 1 to 12. yearstart is at
            ' most 23 months back, reached when the current month equals the year-end month. For
            ' example, June 2024 with period 6 gives 24294 against 24271.
            SQL = SQL & " from pbs.custgrph where [year]*12+[month] >= " & currYM - 24
            SQL = SQL & " and custgrph.custcode >='" & fromKey & "' and custgrph.custcode <='" & toKey & "'"
            SQL = SQL & " GROUP BY custgrph.custcode"
            If UpdateSQL(SQL, dbLocation, "pbs.mdb", , True) <> "Success" Then
                Return PBS.errorMessage
            End If


            SQL = "UPDATE Customer INNER JOIN [pbssql].tmpCustomer ON customer.custcode=tmpcustomer.custcode set"
            ' Each value passes through iif(isnull(...),0,...), so a null aggregate is stored as 0
            ' rather than null.
            SQL = SQL & "  customer.[salvalmtd]=iif(isnull(tmpCustomer.[salvalmtd]),0,tmpCustomer.[salvalmtd])"
            SQL = SQL & ", Customer.[salvalytd]=iif(isnull(tmpCustomer.[salvalytd]),0,tmpCustomer.[salvalytd])"
            SQL = SQL & ", Customer.[salvally]=iif(isnull(tmpCustomer.[salvally]),0,tmpCustomer.[salvally])"
            SQL = SQL & ", Customer.[pftvalmtd]=iif(isnull(tmpCustomer.[pftvalmtd]),0,tmpCustomer.[pftvalmtd])"
            SQL = SQL & ", Customer.[pftvalytd]=iif(isnull(tmpCustomer.[pftvalytd]),0,tmpCustomer.[pftvalytd])"
            SQL = SQL & ", Customer.[pftvally]=iif(isnull(tmpCustomer.[pftvally]),0,tmpCustomer.[pftvally])"
            SQL = SQL & ", Customer.[recmtd]=iif(isnull(tmpCustomer.[recmtd]),0,tmpCustomer.[recmtd])"
            SQL = SQL & ", Customer.[recytd]=iif(isnull(tmpCustomer.[recytd]),0,tmpCustomer.[recytd])"
            SQL = SQL & ", Customer.[recly]=iif(isnull(tmpCustomer.[recly]),0,tmpCustomer.[recly])"
            SQL = SQL & ", Customer.[transmtd]=iif(isnull(tmpCustomer.[transmtd]),0,tmpCustomer.[transmtd])"
            SQL = SQL & ", Customer.[transytd]=iif(isnull(tmpCustomer.[transytd]),0,tmpCustomer.[transytd])"
            SQL = SQL & ", Customer.[transly]=iif(isnull(tmpCustomer.[transly]),0,tmpCustomer.[transly])"

            ' As in the balances method, the where clause keeps the update inside the batch range,
            ' and customers absent from tmpCustomer keep their zeros.
            SQL = SQL & " where customer.custcode >='" & fromKey & "' and customer.custcode <='" & toKey & "'"
            If UpdateSQL(SQL, dbLocation, "pbs.mdb", , True) <> "Success" Then
                Return PBS.errorMessage
            End If
            sw.Stop()
            If lastItem Then toItemVal = ""
            Return toItemVal
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

End Class
