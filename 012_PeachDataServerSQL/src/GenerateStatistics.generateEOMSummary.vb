' Builds the month-end summary row for the month that holds the business's current posting date.
' It also provides a file copy within the database folder and a helper that appends a key to a
' parameter string. generateEOMSummary reads the posting date from Info and Businfo, works out the
' first day of that month, and finds the first stktrans and pbstrans uids posted on or after that
' day. It then recreates the month's Summary row and fills its columns one group at a time. Each
' group runs an aggregate select and writes the single result row back through an Update limited
' by the same month-and-year filter. Date-range columns run from the first of the month to the
' posting date, while the gen columns take every row from the starting uid onward.
Imports System.IO

Partial Public Class GenerateStatistics
#Region " Summary "

#Region " Populate Summary"
    ''' <summary>
    ''' Returns "Success", or "!" followed by the exception text when any step throws, and the same
    ''' text goes to PBS.errorMessage and the error log. The database must open through sqldb and
    ''' the Info/Businfo select must return a row; otherwise the method fails before Summary is
    ''' changed.
    ''' </summary>
    Public Function generateEOMSummary(ByVal dbLocation As String) As String
        Try
            Dim strSelect As String
            Dim dtInfo As DataTable
            Dim rowPBS As DataRow
            Dim activated999 As Boolean
            Dim dtSales As DataTable
            Dim dtsuppPmt As DataTable
            Dim PbsDate As Date
            Dim PbsMtdDate As String
            Dim PbsDate1 As Date
            Dim PbsMtdDate1 As String
            Dim CurrentMonth As Integer
            Dim CurrentYear As Integer
            Dim DBQualifier As String
            Dim PbsUID As Double = 0
            Dim STKUID As Double = 0


            ' Info and Businfo are listed without a join condition, so the select returns their
            ' cross product and only row 0 is read. With more than one row in either table, the
            ' values used depend on the order the database returns them in.
            strSelect = "Select Name, PbsDate,Activated999 from Info,Businfo"
            If Not sqldb.open(dbLocation) Then Throw New System.Exception(sqldb.ErrorMessage)
            dtInfo = sqldb.getData(strSelect).Tables(0)
            If dtInfo.Rows.Count = 0 Then Throw New System.ArgumentException("!Info Data not found...")
            activated999 = dtInfo.Rows(0)("Activated999")
            ' Format treats 0 and 1 as literal characters, so this pattern keeps the month and
            ' year and forces the day to 01. A PbsDate on the 17th becomes the 1st of that month,
            ' which is then converted back to a Date and becomes the lower bound of every
            ' month-to-date range below.
            PbsDate1 = Format(dtInfo.Rows(0)("PbsDate"), "01/MMM/yyyy")
            PbsMtdDate1 = PbsDate1.ToString("dd/MMM/yyyy")
            ' PbsDate keeps the real posting day and is the inclusive upper bound of the date
            ' ranges. Both bounds are written as dd/MMM/yyyy text for the #...# date literals in
            ' the selects.
            PbsDate = dtInfo.Rows(0)("PbsDate")
            PbsMtdDate = PbsDate.ToString("dd/MMM/yyyy")
            CurrentMonth = DateAndTime.Month(PbsDate1)
            CurrentYear = DateAndTime.Year(PbsDate1)
            ' Str puts a leading space before a positive number, and Trim removes it, so month 3
            ' gives "[month] = 3". Every later delete and update on Summary appends this filter,
            ' so each of them touches only the current month's row.
            DBQualifier = " where [month] = " & Trim(Str(CurrentMonth)) & " and [year] = " & Trim(Str(CurrentYear))

            ' Finds the earliest stktrans row linked by id to a pbstrans dated on or after the
            ' first of the month, with ties on date going to the smaller stktrans uid. That uid is
            ' the first candidate for STKUID, which stays 0 when nothing matches.
            strSelect = "SELECT top 1 date,stktrans.uid as stktransuid ,pbstrans.uid as pbstransuid,pbstrans.duedate  from pbstrans inner join pbs.stktrans on stktrans.id = pbstrans.id where date >= #" & PbsMtdDate1 & "# order by date asc ,stktrans.uid asc"
            dtSales = sqldb.getData(strSelect, "Stktrans").Tables(0)
            If dtSales.Rows.Count > 0 Then
                STKUID = dtSales.Rows(0)("stktransuid")
            End If

            ' The first stocktake line (trntype ST) due on or after the first of the month is the
            ' second candidate for STKUID.
            strSelect = "SELECT  top 1 duedate, uid as stktransuid from stktrans where duedate>= #" & PbsMtdDate1 & "# and trntype='ST' order by duedate asc ,stktrans.uid asc"
            dtSales = sqldb.getData(strSelect, "Stktrans").Tables(0)
            If dtSales.Rows.Count > 0 Then
                ' This takes the lower uid of the first sale and the first stocktake. If the sales
                ' query found nothing, STKUID is still 0 and the stocktake's uid becomes it.
                If STKUID = 0 OrElse dtSales.Rows(0)("stktransuid") < STKUID Then
                    STKUID = dtSales.Rows(0)("stktransuid")
                End If
            End If

            ' PbsUID becomes the uid of the first pbstrans dated on or after the first of the
            ' month, or stays 0 when there is none. A 0 here later makes every pbstrans gen and
            ' open-forward column a literal 0 instead of a query result.
            strSelect = "SELECT top 1 date,pbstrans.uid as pbstransuid,pbstrans.duedate from pbstrans where date >= #" & PbsMtdDate1 & "# order by date asc,pbstrans.uid asc"
            dtsuppPmt = sqldb.getData(strSelect, "Pbstrans").Tables(0)
            If dtsuppPmt.Rows.Count > 0 Then
                PbsUID = dtsuppPmt.Rows(0)("pbstransuid")
            End If


            Dim DBorg As String
            DBorg = "pbs.mdb"

            ' Delete Existing Summary For Current Month And Year
            strUpdate = "Delete from Summary" & DBQualifier
            ' Deleting before inserting keeps one Summary row per month and year. Rerunning for
            ' the same month rebuilds the row instead of adding a second one that every later
            ' Update would also change.
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            ' Insert New Row For Current Month And Year
            strUpdate = "Insert into Summary ([Month], [Year]) values (" & CurrentMonth & "," & CurrentYear & ")"
            ' Only Month and Year are set here, and the updates below fill every other column.
            ' Each statement runs on its own, so an exception partway through leaves this row with
            ' only the columns written so far.
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)



            ' Find Customer Totals
            strUpdate = "select"
            strUpdate = strUpdate & " sum([current]) as customercurrent"
            strUpdate = strUpdate & ", sum(thirtydays) as customer30days"
            strUpdate = strUpdate & ", sum(sixtydays) as customer60days"
            strUpdate = strUpdate & ", sum(ninetydays) as customer90days"
            strUpdate = strUpdate & ", sum(total) as customertotal"
            strUpdate = strUpdate & ", sum(future) as customerfuture"
            strUpdate = strUpdate & ", sum(openbal) as customeropenbalance"
            strUpdate = strUpdate & " from customer"
            ' A sum without GROUP BY yields one row even when the table is empty, so Rows(0)
            ' exists and its sums are null in that case.
            dtSales = sqldb.getData(strUpdate, "Customer").Tables(0)
            rowPBS = dtSales.Rows(0)
            ' Update Summary with Customer Data
            strUpdate = "Update Summary set"
            ' Appending an empty string turns a DBNull sum into "", and Val("") is 0, so an empty
            ' table stores 0. A sum of 1250.5 stays 1250.5, since Val reads the period as the
            ' decimal point.
            strUpdate = strUpdate & " customercurrent=" & Val(rowPBS("customercurrent") & "")
            strUpdate = strUpdate & ", customer30days=" & Val(rowPBS("customer30days") & "")
            strUpdate = strUpdate & ", customer60days=" & Val(rowPBS("customer60days") & "")
            strUpdate = strUpdate & ", customer90days=" & Val(rowPBS("customer90days") & "")
            strUpdate = strUpdate & ", customertotal=" & Val(rowPBS("customertotal") & "")
            strUpdate = strUpdate & ", customeropenbalance=" & Val(rowPBS("customeropenbalance") & "")
            strUpdate = strUpdate & ", customerfuture=" & Val(rowPBS("customerfuture") & "")
            ' Without DBQualifier, this update would overwrite these columns on every month's
            ' Summary row.
            strUpdate = strUpdate & DBQualifier
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)


            ' Find Supplier Totals
            strUpdate = "select"
            strUpdate = strUpdate & " sum([current]) as suppliercurrent"
            strUpdate = strUpdate & ", sum(thirtydays) as supplier30days"
            strUpdate = strUpdate & ", sum(sixtydays) as supplier60days"
            strUpdate = strUpdate & ", sum(ninetydays) as supplier90days"
            strUpdate = strUpdate & ", sum(total) as suppliertotal"
            strUpdate = strUpdate & ", sum(future) as supplierfuture"
            strUpdate = strUpdate & ", sum(openbal) as supplieropenbalance"
            strUpdate = strUpdate & " from supplier"
            ' Supplier totals follow the customer pattern, summing the same seven column kinds
            ' from the supplier table.
            dtSales = sqldb.getData(strUpdate).Tables(0)
            rowPBS = dtSales.Rows(0)
            ' Update Summary with Supplier Data
            strUpdate = "Update Summary set"
            strUpdate = strUpdate & " suppliercurrent=" & Val(rowPBS("suppliercurrent") & "")
            strUpdate = strUpdate & ", supplier30days=" & Val(rowPBS("supplier30days") & "")
            strUpdate = strUpdate & ", supplier60days=" & Val(rowPBS("supplier60days") & "")
            strUpdate = strUpdate & ", supplier90days=" & Val(rowPBS("supplier90days") & "")
            strUpdate = strUpdate & ", suppliertotal=" & Val(rowPBS("suppliertotal") & "")
            strUpdate = strUpdate & ", supplieropenbalance=" & Val(rowPBS("supplieropenbalance") & "")
            strUpdate = strUpdate & ", supplierfuture=" & Val(rowPBS("supplierfuture") & "")
            strUpdate = strUpdate & DBQualifier
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)


            ' Find Product Totals
            strUpdate = "select"
            ' Only two product columns are summed: openval into productopenbalance and instkval
            ' into producttotal.
            strUpdate = strUpdate & " sum(openval) as productopenbalance"
            strUpdate = strUpdate & ", sum(instkval) as producttotal"
            strUpdate = strUpdate & " from product"
            dtSales = sqldb.getData(strUpdate).Tables(0)
            rowPBS = dtSales.Rows(0)
            ' Update Summary with Product Data
            strUpdate = "Update Summary set"
            strUpdate = strUpdate & " productopenbalance=" & Val(rowPBS("productopenbalance") & "")
            strUpdate = strUpdate & ", producttotal=" & Val(rowPBS("producttotal") & "")

            strUpdate = strUpdate & DBQualifier
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)


            ' Find PbsTrans Totals
            strUpdate = "select"
            ' Each stktrans line adds supp times price as sales and supp times cost as cost of
            ' goods, with missing values counted as 0. For supp 3, price 10 and cost 6, the line
            ' adds 30 to sales, 18 to cogs and 12 to profit.
            strUpdate = strUpdate & " sum(ISNULL(supp,0)*ISNULL(price,0)) as salesmtd"
            strUpdate = strUpdate & ", sum(ISNULL(supp,0)*ISNULL(cost,0)) as cogsmtd"
            strUpdate = strUpdate & ", sum(ISNULL(supp,0)*ISNULL(price,0)-ISNULL(supp,0)*ISNULL(cost,0)) as profitmtd"
            ' Both ends of the range are inclusive, from the first of the month to the posting
            ' date itself, and only lines with trntype IE or TI count.
            strUpdate = strUpdate & " from stktrans where duedate >=#" & PbsMtdDate1 & "# and duedate <=#" & PbsMtdDate & "#"
            strUpdate = strUpdate & " and (trntype ='IE' or trntype ='TI') "
            dtSales = sqldb.getData(strUpdate).Tables(0)
            rowPBS = dtSales.Rows(0)
            ' Update Summary with PbsTrans Data
            strUpdate = "Update Summary set"
            strUpdate = strUpdate & " salesmtd=" & Val(rowPBS("salesmtd") & "")
            strUpdate = strUpdate & ", cogsmtd=" & Val(rowPBS("cogsmtd") & "")
            strUpdate = strUpdate & ", profitmtd=" & Val(rowPBS("profitmtd") & "")
            strUpdate = strUpdate & DBQualifier
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)


            ' purchasesmtd
            strUpdate = "select"
            strUpdate = strUpdate & " sum(ISNULL(supp,0)*ISNULL(price,0)) as purchasesmtd"
            strUpdate = strUpdate & " from stktrans where duedate >=#" & PbsMtdDate1 & "# and duedate <=#" & PbsMtdDate & "#"
            ' Purchases are chosen by an id starting with GI instead of by trntype, and suspended
            ' lines are left out.
            strUpdate = strUpdate & " and (id like 'GI*' and suspended = false) "
            dtSales = sqldb.getData(strUpdate).Tables(0)
            rowPBS = dtSales.Rows(0)
            ' Update Summary with PbsTrans Data
            strUpdate = "Update Summary set"
            strUpdate = strUpdate & " purchasesmtd=" & Val(rowPBS("purchasesmtd") & "")
            strUpdate = strUpdate & DBQualifier
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            ' paymentsmtd
            strUpdate = "select"
            ' Each SP row adds received plus discount, so received 95 with discount 5 adds 100.
            strUpdate = strUpdate & " sum(ISNULL(received,0)+ISNULL(discount,0)) as paymentsmtd"
            strUpdate = strUpdate & " from pbstrans where duedate >=#" & PbsMtdDate1 & "# and duedate <=#" & PbsMtdDate & "#"
            strUpdate = strUpdate & " and (id like 'SP*') "
            dtSales = sqldb.getData(strUpdate).Tables(0)
            rowPBS = dtSales.Rows(0)
            ' Update Summary with PbsTrans Data
            strUpdate = "Update Summary set"
            strUpdate = strUpdate & " paymentsmtd=" & Val(rowPBS("paymentsmtd") & "")
            strUpdate = strUpdate & DBQualifier
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)


            ' The gen variant has no date bound and sums every SP row from PbsUID upward. A row
            ' therefore counts once its uid is high enough, whatever its due date. When no
            ' pbstrans is dated this month, the column is set to 0 without a query.
            If PbsUID > 0 Then
                ' supppmtgenmtd

                strUpdate = "select"
                strUpdate = strUpdate & " sum(ISNULL(received,0)+ISNULL(discount,0)) as supppmtgenmtd"
                strUpdate = strUpdate & " from pbstrans where uid >= " & PbsUID
                strUpdate = strUpdate & " and (id like 'SP*') "
                dtSales = sqldb.getData(strUpdate).Tables(0)
                rowPBS = dtSales.Rows(0)
                ' Update Summary with PbsTrans Data
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " supppmtgenmtd=" & Val(rowPBS("supppmtgenmtd") & "")
                strUpdate = strUpdate & DBQualifier
            Else
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " supppmtgenmtd=0"
                strUpdate = strUpdate & DBQualifier
            End If
            ' One UpdateData call runs whichever statement the branch above built, so each branch
            ' must leave a complete Update in strUpdate. The same shape repeats for every gen and
            ' open-forward column below.
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            ' receiptsmtd
            strUpdate = "select"
            strUpdate = strUpdate & " sum(ISNULL(received,0)+ISNULL(discount,0)) as receiptsmtd"
            strUpdate = strUpdate & " from pbstrans where duedate >=#" & PbsMtdDate1 & "# and duedate <=#" & PbsMtdDate & "#"
            ' Same received-plus-discount sum as paymentsmtd, taken over rows whose id starts with
            ' CR.
            strUpdate = strUpdate & " and (id like 'CR*') "
            dtSales = sqldb.getData(strUpdate).Tables(0)
            rowPBS = dtSales.Rows(0)
            ' Update Summary with PbsTrans Data
            strUpdate = "Update Summary set"
            strUpdate = strUpdate & " receiptsmtd=" & Val(rowPBS("receiptsmtd") & "")
            strUpdate = strUpdate & DBQualifier
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            ' CR counterpart of supppmtgenmtd, again computed only when PbsUID was found.
            If PbsUID > 0 Then
                ' custrecgenmtd

                strUpdate = "select"
                strUpdate = strUpdate & " sum(ISNULL(received,0)+ISNULL(discount,0)) as custrecgenmtd"
                strUpdate = strUpdate & " from pbstrans where uid >= " & PbsUID
                strUpdate = strUpdate & " and (id like 'CR*') "
                dtSales = sqldb.getData(strUpdate).Tables(0)
                rowPBS = dtSales.Rows(0)
                ' Update Summary with PbsTrans Data
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " custrecgenmtd=" & Val(rowPBS("custrecgenmtd") & "")
                strUpdate = strUpdate & DBQualifier
            Else
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " custrecgenmtd=0"
                strUpdate = strUpdate & DBQualifier
            End If
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            If PbsUID > 0 Then
                ' customeropenfwd
                strUpdate = "select"
                strUpdate = strUpdate & " sum(total) as customeropenfwd"
                ' Open-forward takes rows due on or after the first of the month but with a uid
                ' below PbsUID, which is the uid range the gen totals (uid >= PbsUID) exclude.
                ' With PbsUID 500, an invoice with uid 480 due this month lands here, while uid
                ' 520 lands in custinvgenmtd. Suspended invoices are left out.
                strUpdate = strUpdate & " from pbstrans where duedate >=#" & PbsMtdDate1 & "# and uid < " & PbsUID
                strUpdate = strUpdate & " and ((id like 'IE*' or id like 'TI*') and suspended =false) "
                dtSales = sqldb.getData(strUpdate).Tables(0)
                rowPBS = dtSales.Rows(0)
                ' Update Summary with PbsTrans Data
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " customeropenfwd=" & Val(rowPBS("customeropenfwd") & "")
                strUpdate = strUpdate & DBQualifier
            Else
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " customeropenfwd=0"
                strUpdate = strUpdate & DBQualifier
            End If
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            ' supplieropenfwd

            If PbsUID > 0 Then
                strUpdate = "select"
                strUpdate = strUpdate & " sum(total) as supplieropenfwd"
                strUpdate = strUpdate & " from pbstrans where duedate >=#" & PbsMtdDate1 & "# and uid < " & PbsUID
                ' Supplier side of the same uid split, over GI rows that are not suspended.
                strUpdate = strUpdate & " and (id like 'GI*'  and suspended =false) "
                dtSales = sqldb.getData(strUpdate).Tables(0)
                rowPBS = dtSales.Rows(0)
                ' Update Summary with PbsTrans Data
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " supplieropenfwd=" & Val(rowPBS("supplieropenfwd") & "")
                strUpdate = strUpdate & DBQualifier
            Else
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " supplieropenfwd=0"
                strUpdate = strUpdate & DBQualifier
            End If
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            'day_custinvmtd
            strUpdate = "select"
            strUpdate = strUpdate & " sum(total) as custinvmtd"
            strUpdate = strUpdate & " from pbstrans where duedate >=#" & PbsMtdDate1 & "# and duedate <=#" & PbsMtdDate & "#"
            ' This month-to-date invoice total has no suspended condition, unlike customeropenfwd,
            ' so suspended IE and TI rows are included.
            strUpdate = strUpdate & " and ((id like 'IE*' or id like 'TI*') ) "
            dtSales = sqldb.getData(strUpdate).Tables(0)
            rowPBS = dtSales.Rows(0)
            ' Update Summary with PbsTrans Data
            strUpdate = "Update Summary set"
            strUpdate = strUpdate & " custinvmtd=" & Val(rowPBS("custinvmtd") & "")
            strUpdate = strUpdate & DBQualifier
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            If PbsUID > 0 Then
                'custinvgenmtd
                strUpdate = "select"
                strUpdate = strUpdate & " sum(total) as custinvgenmtd"
                ' Sums invoice totals from PbsUID upward with no date or suspended condition.
                strUpdate = strUpdate & " from pbstrans where uid >= " & PbsUID
                strUpdate = strUpdate & " and ((id like 'IE*' or id like 'TI*') ) "
                dtSales = sqldb.getData(strUpdate).Tables(0)
                rowPBS = dtSales.Rows(0)
                ' Update Summary with PbsTrans Data
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " custinvgenmtd=" & Val(rowPBS("custinvgenmtd") & "")
                strUpdate = strUpdate & DBQualifier
            Else
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " custinvgenmtd=0"
                strUpdate = strUpdate & DBQualifier
            End If
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)


            'day_suppinvmtd
            strUpdate = "select"
            strUpdate = strUpdate & " sum(total) as suppinvmtd"
            strUpdate = strUpdate & " from pbstrans where duedate >=#" & PbsMtdDate1 & "# and duedate <=#" & PbsMtdDate & "#"
            ' Supplier invoices due within the month range, excluding suspended ones.
            strUpdate = strUpdate & " and (id like  'GI*' and suspended =false) "
            dtSales = sqldb.getData(strUpdate).Tables(0)
            rowPBS = dtSales.Rows(0)
            ' Update Summary with PbsTrans Data
            strUpdate = "Update Summary set"
            strUpdate = strUpdate & " suppinvmtd=" & Val(rowPBS("suppinvmtd") & "")
            strUpdate = strUpdate & DBQualifier
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            If PbsUID > 0 Then
                'suppinvgen
                strUpdate = "select"
                strUpdate = strUpdate & " sum(total) as suppinvgenmtd"
                ' Gen supplier invoices keep the suspended = false condition, unlike the customer
                ' gen total above.
                strUpdate = strUpdate & " from pbstrans where uid >= " & PbsUID
                strUpdate = strUpdate & " and (id like  'GI*' and suspended =false) "
                dtSales = sqldb.getData(strUpdate).Tables(0)
                rowPBS = dtSales.Rows(0)
                ' Update Summary with PbsTrans Data
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " suppinvgenmtd=" & Val(rowPBS("suppinvgenmtd") & "")
                strUpdate = strUpdate & DBQualifier
            Else
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " suppinvgenmtd=0"
                strUpdate = strUpdate & DBQualifier
            End If
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            'if STKUID found, get cogsmtd and profitmtd and salesmtd of since STKUID
            If STKUID > 0 Then
                ' Find PbsTrans Totals
                strUpdate = "select"
                ' These gen totals start at STKUID, the smaller uid of the first sale and the
                ' first stocktake. With a first sale at uid 700 and a stocktake at 650, counting
                ' starts at 650. Lines are picked by an id starting with IE or TI, not by trntype
                ' as in salesmtd.
                strUpdate = strUpdate & " sum(ISNULL(supp,0)*ISNULL(price,0)) as salesgenmtd"
                strUpdate = strUpdate & ", sum(ISNULL(supp,0)*ISNULL(cost,0)) as cogsgenmtd"
                strUpdate = strUpdate & ", sum(ISNULL(supp,0)*ISNULL(price,0) - ISNULL(supp,0)*ISNULL(cost,0)) as profitgenmtd"
                strUpdate = strUpdate & " from stktrans where uid >=" & STKUID
                strUpdate = strUpdate & " and ((id like 'IE*' or id like 'TI*') ) "
                dtSales = sqldb.getData(strUpdate).Tables(0)
                rowPBS = dtSales.Rows(0)
                ' Update cogsmtd ,proftimtd and salesgen  Data
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " salesgenmtd=" & Val(rowPBS("salesgenmtd") & "")
                strUpdate = strUpdate & ", cogsgenmtd=" & Val(rowPBS("cogsgenmtd") & "")
                strUpdate = strUpdate & ", profitgenmtd=" & Val(rowPBS("profitgenmtd") & "")
                strUpdate = strUpdate & DBQualifier
            Else
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " salesgenmtd=0"
                strUpdate = strUpdate & ", cogsgenmtd=0"
                strUpdate = strUpdate & ", profitgenmtd=0"
                strUpdate = strUpdate & DBQualifier
            End If
            ' As in the pbstrans blocks, a STKUID of 0 writes zero to all three columns.
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            'purchasesgenmtd
            If STKUID > 0 Then
                strUpdate = "select"
                strUpdate = strUpdate & " sum(ISNULL(supp,0)*ISNULL(price,0)) as purchasesgenmtd"
                ' Purchases and stocktake use uid >= STKUID, so the row at STKUID itself is
                ' included, as in the sales gen totals above.
                strUpdate = strUpdate & " from stktrans where uid >= " & STKUID
                strUpdate = strUpdate & " and (ID Like 'GI*' ) "
                dtSales = sqldb.getData(strUpdate).Tables(0)
                rowPBS = dtSales.Rows(0)
                ' Update Summary with PbsTrans Data
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " purchasesgenmtd=" & Val(rowPBS("purchasesgenmtd") & "")
                strUpdate = strUpdate & DBQualifier
            Else
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " purchasesgenmtd=0"
                strUpdate = strUpdate & DBQualifier
            End If
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            'stocktakemtd
            If STKUID > 0 Then
                strUpdate = "select"
                ' Stocktake value is supp times price over lines whose id starts with ST, from
                ' STKUID onward.
                strUpdate = strUpdate & " sum(ISNULL(supp,0)*ISNULL(price,0)) as stocktakemtd"
                strUpdate = strUpdate & " from stktrans where uid >= " & STKUID
                strUpdate = strUpdate & " and (id like 'ST*' ) "
                dtSales = sqldb.getData(strUpdate).Tables(0)
                rowPBS = dtSales.Rows(0)
                ' Update Summary with PbsTrans Data
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " stocktakemtd=" & Val(rowPBS("stocktakemtd") & "")
                strUpdate = strUpdate & DBQualifier
            Else
                strUpdate = "Update Summary set"
                strUpdate = strUpdate & " stocktakemtd=0"
                strUpdate = strUpdate & DBQualifier
            End If
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)


            'lastpostinguid
            strUpdate = "select top 1 uid from stktrans  where duedate>= #" & PbsMtdDate1 & "# order by uid desc"
            ' Takes the highest stktrans uid due on or after the first of the month. When there is
            ' none, no update runs and lastpostinguid keeps whatever the insert gave it.
            Dim dtLastPostingUID As DataTable = sqldb.getData(strUpdate).Tables(0)
            If dtLastPostingUID.Rows.Count > 0 Then
                rowPBS = dtLastPostingUID.Rows(0)
                ' Update Summary with PbsTrans Data
                strUpdate = "Update Summary set"
                ' Val again turns a null into 0 before the uid is written.
                strUpdate = strUpdate & " lastpostinguid=" & Val(rowPBS("uid") & "")
                strUpdate = strUpdate & DBQualifier
                If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
            End If

            ' Reached only when every step above completed without throwing.
            generateEOMSummary = "Success"


        Catch ex As Exception
            ' Any failure ends the method here, including the exceptions raised from
            ' sqldb.ErrorMessage. The "!" prefix on the result marks it as an error for the
            ' caller.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            generateEOMSummary = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Copies fromFile to ToFile inside the dbLocation folder and overwrites ToFile if it exists.
    ''' On failure it returns the bare exception message, while PBS.errorMessage gets the "!"
    ''' prefix. Only a comparison with "Success" tells the two outcomes apart.
    ''' </summary>
    Friend Function copytmpFile(ByVal dbLocation As String, ByVal fromFile As String, ByVal ToFile As String) As String
        Try
            Dim result As String
            ' Both paths are built by joining dbLocation and a file name with a backslash.
            File.Copy(dbLocation & "\" & fromFile, dbLocation & "\" & ToFile, True)
            result = "Success"
            Return result
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            Return ex.Message

        End Try
    End Function
#End Region

#End Region


    ''' <summary>
    ''' Returns strParam with "&amp;key=" appended, followed by an eight-digit checksum of the text
    ''' and a string from the current clock. Text that already contains "&amp;key", in any letter
    ''' case, comes back unchanged. The time part comes from Now, so two calls on the same text
    ''' share the checksum but differ in the time digits.
    ''' </summary>
    Private Function fnPOLKey(ByVal strParam As String) As String
        ' Add a hidden key to the end the parameters using its own file date-time as the key.
        ' The key is a simple as possible to keep things simple but against casual observation.
        Dim intL As Integer
        Dim intI As Integer
        Dim lngAsc As Double

        intL = Len(strParam)
        ' Weighting each character by the square of its position makes the order of characters
        ' change the sum: "ab" gives 97*1 + 98*4 = 489. Only the first 300 characters are
        ' weighted; longer text still loops but adds nothing more.
        For intI = 1 To intL
            If intI <= 300 Then lngAsc = lngAsc + Asc(Mid(strParam, intI, 1)) * intI * intI
        Next
        ' Mod binds tighter than +, so the sum keeps its last seven digits and gains 90000000,
        ' giving a value from 90000000 to 99999999. For "ab", 489 becomes 90000489.
        lngAsc = lngAsc Mod 10000000 + 90000000

        ' Text that already carries a key is returned as is, so calling this twice does not append
        ' a second key.
        If InStr(LCase(strParam), "&key") > 0 Then
            fnPOLKey = strParam
            Exit Function
        End If
        ' Key = FileTimeStr
        Dim strKey As String = Now.ToFileTime
        ' The Mid statement overwrites the first digit in place with the letter O, keeping the
        ' string's length the same.
        Mid(strKey, 1, 1) = "O"
        ' Str adds a leading space to the positive checksum, and Trim removes it, so "ab" yields
        ' "ab&key=90000489O" followed by the remaining time digits.
        fnPOLKey = strParam & "&key=" & Trim(Str(lngAsc)) & strKey


    End Function

End Class
