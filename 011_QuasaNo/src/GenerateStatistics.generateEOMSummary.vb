' Rebuilds one month's row in the Summary table of pbs.mdb from the customer, supplier and product
' balances and from the transaction tables. The month comes from PbsDate in Info. Each figure is
' one of three kinds: a balance summed over a whole master table, a total over duedates from the
' first of that month up to PbsDate, or a total over every row at or past a cutoff uid found at
' the start. The row is deleted and re-inserted first. Each later step then reads one result
' through GetPBSData and writes it with one Update through UpdateSQL.
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Web.HttpApplication
Imports System.Web.HttpRequest
Imports System.Web.HttpResponse
Imports System.Web
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Data
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Linq
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.Web.UI


Partial Public Class GenerateStatistics
    ''' <summary>
    ''' Returns "Success" once every step has run. If an UpdateSQL call does not return "Success",
    ''' it returns the text of PBS.errorMessage. If anything is thrown, it returns "!" plus the
    ''' exception message. dbLocation is passed unchanged to every GetPBSData and UpdateSQL call.
    ''' The steps after a failed update are skipped, so a failure can leave the Summary row holding
    ''' only the columns written up to that point.
    ''' </summary>
    Public Function generateEOMSummary(ByVal dbLocation As String) As String
        Try

            Dim showErrorAsEmail As Boolean
            Dim rowCustomer, rowSupplier As DataRow
            Dim data, stkdata As System.Data.DataTable
            Dim sql, dbFile, whereClause, qu As String
            Dim stocktrans, pbstrans As Double
            Dim fromdate, todate As Date
            Dim formattodate, formattodatetime As String
            ' Info and Businfo are listed without a join condition, so the result pairs every row
            ' of one with every row of the other. Only the first row is read.
            sql = "Select Name, PbsDate,Activated999 from Info,Businfo"
            data = Me.GetPBSData(sql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            ' An empty result is raised as an exception so that the Catch block logs it. Its
            ' message already starts with "!", so the caller receives "!!Info Data not found...".
            If data.Rows.Count = 0 Then
                Throw New ArgumentException("!Info Data not found...")
            End If
            ' This flag is read once. It then picks the pbs or pbo tables in every duedate-range
            ' and cutoff-based query below, while the three cutoff lookups always read pbs.
            showErrorAsEmail = CBool(data.Rows(0)("Activated999"))

            stocktrans = 0
            pbstrans = 0
            ' Formatting PbsDate with the day fixed as 01 and parsing it back gives the first day
            ' of the same month and year, so a PbsDate on day 17 becomes day 1 of that month.
            ' formattodate therefore holds the start of the range, and formattodatetime, set from
            ' PbsDate itself, holds the end.
            fromdate = CDate(Format(data.Rows(0)("PbsDate"), "01/MMM/yyyy"))
            formattodate = fromdate.ToString("dd/MMM/yyyy")
            todate = data.Rows(0)("PbsDate")
            formattodatetime = todate.ToString("dd/MMM/yyyy")
            qu = ""
            Dim monthnumber As Integer
            Dim yearnumber As Integer
            monthnumber = Month(fromdate)
            yearnumber = Year(fromdate)
            ' Str puts a leading space before a positive number and Trim removes it, so month 3
            ' gives "[month] = 3". Every Delete, Insert and Update on Summary uses this clause,
            ' which ties all of them to the single row for this month and year.
            whereClause = " where [month] = " & Trim(Str(monthnumber)) & " and [year] = " & Trim(Str(yearnumber))
            'check last stkuid and pbsuid
            sql = "SELECT top 1 date,stktrans.uid as stktransuid ,pbstrans.uid as pbstransuid,pbstrans.duedate  from pbs.pbstrans inner join pbs.stktrans on stktrans.id = pbstrans.id where date >= #" & formattodate & "# order by date asc ,stktrans.uid asc"
            stkdata = Me.GetPBSData(sql, "Stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            If stkdata.Rows.Count > 0 Then
                ' The value stays 0 when nothing matches, and 0 is later treated as having no
                ' cutoff.
                stocktrans = stkdata.Rows(0)("stktransuid")
            End If
            ' This lookup needs no pbstrans row. It filters stktrans by its own duedate and keeps
            ' only stocktake rows with trntype 'ST'.
            sql = "SELECT  top 1 duedate, uid as stktransuid from pbs.stktrans where duedate>= #" & formattodate & "# and trntype='ST' order by duedate asc ,stktrans.uid asc"
            stkdata = Me.GetPBSData(sql, "Stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            If stkdata.Rows.Count > 0 Then
                ' A month-start stocktake (ST) with a lower uid moves the cutoff back. When the
                ' join query found nothing, stocktrans is 0 and the ST uid becomes the cutoff.
                If stocktrans = 0 OrElse stkdata.Rows(0)("stktransuid") < stocktrans Then
                    stocktrans = stkdata.Rows(0)("stktransuid")
                End If
            End If

            ' This cutoff comes from pbstrans alone, so it can differ from the stktrans cutoff
            ' above. It drives the uid-based pbstrans totals and the open-forward totals below,
            ' and stays 0 when no pbstrans row is dated in or after the month.
            sql = "SELECT top 1 date,pbstrans.uid as pbstransuid,pbstrans.duedate from pbs.pbstrans where date >= #" & formattodate & "# order by date asc,pbstrans.uid asc"
            stkdata = Me.GetPBSData(sql, "Pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            If stkdata.Rows.Count > 0 Then
                pbstrans = stkdata.Rows(0)("pbstransuid")
            End If

            ' Every UpdateSQL call below writes to this one file whatever the Activated999 flag
            ' says; the flag only changes which tables are read.
            dbFile = "pbs.mdb"
            ' Deleting first lets the method be rerun for the same month without adding a second
            ' row. The Insert must come before any Update, because each Update only changes an
            ' existing row matching whereClause and would otherwise match nothing.
            qu = "Delete * from Summary" & whereClause
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            ' Only Month and Year are set here. Every other column holds whatever default Summary
            ' gives it until its own Update below runs.
            qu = "Insert into Summary ([Month], [Year]) values (" & monthnumber & "," & yearnumber & ")"
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            qu = "select"
            ' Each column is null-guarded with IIF(ISNULL(...)) before summing, so a null in one
            ' row counts as 0. An aggregate select with no GROUP BY returns one row even from an
            ' empty table, which is why Rows(0) is read without a count check; on an empty table
            ' the sums themselves are null.
            qu = qu & " sum(IIF(ISNULL(current),0,current)) as customercurrent"
            qu = qu & ", sum(IIF(ISNULL(thirtydays),0,thirtydays)) as customer30days"
            qu = qu & ", sum(IIF(ISNULL(sixtydays),0,sixtydays)) as customer60days"
            qu = qu & ", sum(IIF(ISNULL(ninetydays),0,ninetydays)) as customer90days"
            qu = qu & ", sum(IIF(ISNULL(total),0,total)) as customertotal"
            qu = qu & ", sum(IIF(ISNULL(future),0,future)) as customerfuture"
            qu = qu & ", sum(IIF(ISNULL(openbal),0,openbal)) as customeropenbalance"
            qu = qu & " from customer"

            rowCustomer = Me.GetPBSData(qu, "Customer", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            qu = "Update Summary set"
            ' Appending "" turns a DBNull sum into an empty string and Val turns that into 0, so
            ' an empty customer table writes zeros rather than failing.
            qu = qu & " customercurrent=" & Val(rowCustomer("customercurrent") & "")
            qu = qu & ", customer30days=" & Val(rowCustomer("customer30days") & "")
            qu = qu & ", customer60days=" & Val(rowCustomer("customer60days") & "")
            qu = qu & ", customer90days=" & Val(rowCustomer("customer90days") & "")
            qu = qu & ", customertotal=" & Val(rowCustomer("customertotal") & "")
            qu = qu & ", customeropenbalance=" & Val(rowCustomer("customeropenbalance") & "")
            qu = qu & ", customerfuture=" & Val(rowCustomer("customerfuture") & "")
            qu = qu & whereClause

            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            ' Supplier balances follow the same sum-then-update pattern as the customer block,
            ' over the same ageing and balance columns.
            qu = "select"
            qu = qu & " sum(IIF(ISNULL(current),0,current)) as suppliercurrent"
            qu = qu & ", sum(IIF(ISNULL(thirtydays),0,thirtydays)) as supplier30days"
            qu = qu & ", sum(IIF(ISNULL(sixtydays),0,sixtydays)) as supplier60days"
            qu = qu & ", sum(IIF(ISNULL(ninetydays),0,ninetydays)) as supplier90days"
            qu = qu & ", sum(IIF(ISNULL(total),0,total)) as suppliertotal"
            qu = qu & ", sum(IIF(ISNULL(future),0,future)) as supplierfuture"
            qu = qu & ", sum(IIF(ISNULL(openbal),0,openbal)) as supplieropenbalance"
            qu = qu & " from supplier"

            rowSupplier = Me.GetPBSData(qu, "supplier", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            qu = "Update Summary set"
            qu = qu & " suppliercurrent=" & Val(rowSupplier("suppliercurrent") & "")
            qu = qu & ", supplier30days=" & Val(rowSupplier("supplier30days") & "")
            qu = qu & ", supplier60days=" & Val(rowSupplier("supplier60days") & "")
            qu = qu & ", supplier90days=" & Val(rowSupplier("supplier90days") & "")
            qu = qu & ", suppliertotal=" & Val(rowSupplier("suppliertotal") & "")
            qu = qu & ", supplieropenbalance=" & Val(rowSupplier("supplieropenbalance") & "")
            qu = qu & ", supplierfuture=" & Val(rowSupplier("supplierfuture") & "")
            qu = qu & whereClause
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            qu = "select"
            ' Product totals sum openval and instkval. rowSupplier is reused here and below to
            ' hold whichever single result row was read last.
            qu = qu & " sum(IIF(ISNULL(openval),0,openval)) as productopenbalance"
            qu = qu & ", sum(IIF(ISNULL(instkval),0,instkval)) as producttotal"
            qu = qu & " from product"

            rowSupplier = Me.GetPBSData(qu, "supplier", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            qu = "Update Summary set"
            qu = qu & " productopenbalance=" & Val(rowSupplier("productopenbalance") & "")
            qu = qu & ", producttotal=" & Val(rowSupplier("producttotal") & "")
            qu = qu & whereClause
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If


            qu = "select"
            ' Sales value is supp times price and cost of goods is supp times cost, with each
            ' factor null-guarded. Profit is taken per row as their difference and then summed, so
            ' it equals salesmtd minus cogsmtd; a row with supp 2, price 10 and cost 6 adds 20, 12
            ' and 8.
            qu = qu & " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as salesmtd"
            qu = qu & ", sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(cost),0,cost)) as cogsmtd"
            qu = qu & ", sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price) - IIF(ISNULL(supp),0,supp)*IIF(ISNULL(cost),0,cost)) as profitmtd"
            If showErrorAsEmail = False Then
                ' Both date bounds are inclusive: the range runs from the first of the month
                ' through PbsDate.
                qu = qu & " from pbs.stktrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            Else
                qu = qu & " from pbo.stktrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            End If
            ' This block picks sales rows by trntype, whereas the uid-based sales block further
            ' down picks them by id prefix.
            qu = qu & " and (trntype ='IE' or trntype ='TI') "
            rowSupplier = Me.GetPBSData(qu, "supplier", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            qu = "Update Summary set"
            qu = qu & " salesmtd=" & Val(rowSupplier("salesmtd") & "")
            qu = qu & ", cogsmtd=" & Val(rowSupplier("cogsmtd") & "")
            qu = qu & ", profitmtd=" & Val(rowSupplier("profitmtd") & "")
            qu = qu & whereClause
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            qu = "select"
            ' Purchases are valued at price, and only stktrans rows whose id starts with GI and
            ' that are not suspended count. In these LIKE patterns * matches any tail.
            qu = qu & " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as purchasesmtd"
            If showErrorAsEmail = False Then
                qu = qu & " from pbs.stktrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            Else
                qu = qu & " from pbo.stktrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            End If
            qu = qu & " and (id like 'GI*' and suspended = false) "
            rowSupplier = Me.GetPBSData(qu, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            qu = "Update Summary set"
            qu = qu & " purchasesmtd=" & Val(rowSupplier("purchasesmtd") & "")
            qu = qu & whereClause
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            qu = "select"
            ' Payments add received and discount per row, so a row with received 95 and discount 5
            ' counts as 100.
            qu = qu & " sum(IIF(ISNULL(received),0,received)+IIF(ISNULL(discount),0,discount)) as paymentsmtd"
            If showErrorAsEmail = False Then
                qu = qu & " from pbs.pbstrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            Else
                qu = qu & " from pbo.pbstrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            End If
            ' SP-prefixed ids count as payments here, and CR-prefixed ids count as receipts
            ' further down, both over the same duedate range.
            qu = qu & " and (id like 'SP*') "
            rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            qu = "Update Summary set"
            qu = qu & " paymentsmtd=" & Val(rowSupplier("paymentsmtd") & "")
            qu = qu & whereClause
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            ' The genmtd totals have no date bound: they take every row from the cutoff uid
            ' onward, including rows due after PbsDate. When no cutoff was found, the column is
            ' set to 0 explicitly instead of keeping its inserted value.
            If pbstrans > 0 Then

                qu = "select"
                qu = qu & " sum(IIF(ISNULL(received),0,received)+IIF(ISNULL(discount),0,discount)) as supppmtgenmtd"
                If showErrorAsEmail = False Then
                    ' Using >= includes the cutoff row itself.
                    qu = qu & " from pbs.pbstrans where uid >= " & pbstrans
                Else
                    qu = qu & " from pbo.pbstrans where uid >= " & pbstrans
                End If
                qu = qu & " and (id like 'SP*') "
                rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

                qu = "Update Summary set"
                qu = qu & " supppmtgenmtd=" & Val(rowSupplier("supppmtgenmtd") & "")
                qu = qu & whereClause
            Else
                qu = "Update Summary set"
                qu = qu & " supppmtgenmtd=0"
                qu = qu & whereClause
            End If
            ' One UpdateSQL call serves both branches, so this column is written whether or not a
            ' cutoff exists.
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            qu = "select"
            qu = qu & " sum(IIF(ISNULL(received),0,received)+IIF(ISNULL(discount),0,discount)) as receiptsmtd"
            If showErrorAsEmail = False Then
                qu = qu & " from pbs.pbstrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            Else
                qu = qu & " from pbo.pbstrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            End If
            qu = qu & " and (id like 'CR*') "
            rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            qu = "Update Summary set"
            qu = qu & " receiptsmtd=" & Val(rowSupplier("receiptsmtd") & "")
            qu = qu & whereClause
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If
            ' The same cutoff rule as supppmtgenmtd is applied here to CR receipts.
            If pbstrans > 0 Then
                qu = "select"
                qu = qu & " sum(IIF(ISNULL(received),0,received)+IIF(ISNULL(discount),0,discount)) as custrecgenmtd"
                If showErrorAsEmail = False Then
                    qu = qu & " from pbs.pbstrans where uid >= " & pbstrans
                Else
                    qu = qu & " from pbo.pbstrans where uid >= " & pbstrans
                End If
                qu = qu & " and (id like 'CR*') "
                rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

                qu = "Update Summary set"
                qu = qu & " custrecgenmtd=" & Val(rowSupplier("custrecgenmtd") & "")
                qu = qu & whereClause
            Else

                qu = "Update Summary set"
                qu = qu & " custrecgenmtd=0"
                qu = qu & whereClause
            End If
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            ' The open-forward totals take rows due on or after the first of the month whose uid
            ' is below the cutoff, meaning rows that come before the cutoff row in uid order. The
            ' genmtd totals start at the cutoff uid, so no row counts in both.
            If pbstrans > 0 Then
                qu = "select"
                qu = qu & " sum(IIF(ISNULL(total),0,total)) as customeropenfwd"

                If showErrorAsEmail = False Then
                    qu = qu & " from pbs.pbstrans where duedate >=#" & formattodate & "# and uid < " & pbstrans
                Else
                    qu = qu & " from pbo.pbstrans where duedate >=#" & formattodate & "# and uid < " & pbstrans
                End If
                ' Only IE and TI rows that are not suspended count toward the customer
                ' open-forward total.
                qu = qu & " and ((id like 'IE*' or id like 'TI*') and suspended =false) "
                rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

                qu = "Update Summary set"
                qu = qu & " customeropenfwd=" & Val(rowSupplier("customeropenfwd") & "")
                qu = qu & whereClause
            Else
                qu = "Update Summary set"
                qu = qu & " customeropenfwd=0"
                qu = qu & whereClause
            End If
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            If pbstrans > 0 Then
                qu = "select"
                qu = qu & " sum(IIF(ISNULL(total),0,total)) as supplieropenfwd"

                If showErrorAsEmail = False Then
                    qu = qu & " from pbs.pbstrans where duedate >=#" & formattodate & "# and uid < " & pbstrans
                Else
                    qu = qu & " from pbo.pbstrans where duedate >=#" & formattodate & "# and uid < " & pbstrans
                End If
                ' The supplier open-forward total uses GI ids with the same filter that excludes
                ' suspended rows.
                qu = qu & " and (id like 'GI*'  and suspended =false) "
                rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

                qu = "Update Summary set"
                qu = qu & " supplieropenfwd=" & Val(rowSupplier("supplieropenfwd") & "")
                qu = qu & whereClause
            Else
                qu = "Update Summary set"
                qu = qu & " supplieropenfwd=0"
                qu = qu & whereClause
            End If
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            ' Unlike the supplier invoice totals, the customer invoice totals here and in
            ' custinvgenmtd have no suspended filter, so suspended IE and TI rows are included.
            qu = "select"
            qu = qu & " sum(IIF(ISNULL(total),0,total)) as custinvmtd"
            If showErrorAsEmail = False Then
                qu = qu & " from pbs.pbstrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            Else
                qu = qu & " from pbo.pbstrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            End If
            qu = qu & " and ((id like 'IE*' or id like 'TI*') ) "
            rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            qu = "Update Summary set"
            qu = qu & " custinvmtd=" & Val(rowSupplier("custinvmtd") & "")
            qu = qu & whereClause
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            If pbstrans > 0 Then
                qu = "select"
                qu = qu & " sum(IIF(ISNULL(total),0,total)) as custinvgenmtd"
                If showErrorAsEmail = False Then
                    qu = qu & " from pbs.pbstrans where uid >= " & pbstrans
                Else
                    qu = qu & " from pbo.pbstrans where uid >= " & pbstrans
                End If
                qu = qu & " and ((id like 'IE*' or id like 'TI*') ) "
                rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

                qu = "Update Summary set"
                qu = qu & " custinvgenmtd=" & Val(rowSupplier("custinvgenmtd") & "")
                qu = qu & whereClause
            Else
                qu = "Update Summary set"
                qu = qu & " custinvgenmtd=0"
                qu = qu & whereClause
            End If
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            ' This reads pbstrans with the same GI, not-suspended filter that purchasesmtd applied
            ' to stktrans.
            qu = "select"
            qu = qu & " sum(IIF(ISNULL(total),0,total)) as suppinvmtd"
            If showErrorAsEmail = False Then
                qu = qu & " from pbs.pbstrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            Else
                qu = qu & " from pbo.pbstrans where duedate >=#" & formattodate & "# and duedate <=#" & formattodatetime & "#"
            End If
            qu = qu & " and (id like  'GI*' and suspended =false) "
            rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            qu = "Update Summary set"
            qu = qu & " suppinvmtd=" & Val(rowSupplier("suppinvmtd") & "")
            qu = qu & whereClause
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If
            If pbstrans > 0 Then
                qu = "select"
                qu = qu & " sum(IIF(ISNULL(total),0,total)) as suppinvgenmtd"
                If showErrorAsEmail = False Then
                    qu = qu & " from pbs.pbstrans where uid >= " & pbstrans
                Else
                    qu = qu & " from pbo.pbstrans where uid >= " & pbstrans
                End If
                qu = qu & " and (id like  'GI*' and suspended =false) "
                rowSupplier = Me.GetPBSData(qu, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

                qu = "Update Summary set"
                qu = qu & " suppinvgenmtd=" & Val(rowSupplier("suppinvgenmtd") & "")
                qu = qu & whereClause
            Else
                qu = "Update Summary set"
                qu = qu & " suppinvgenmtd=0"
                qu = qu & whereClause
            End If
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            ' These stock totals use the stocktrans cutoff, which is the ST stocktake uid when
            ' that one is lower. This sales select filters by IE/TI id prefix rather than by
            ' trntype.
            If stocktrans > 0 Then
                qu = "select"
                qu = qu & " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as salesgenmtd"
                qu = qu & ", sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(cost),0,cost)) as cogsgenmtd"
                qu = qu & ", sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price) - IIF(ISNULL(supp),0,supp)*IIF(ISNULL(cost),0,cost)) as profitgenmtd"
                If showErrorAsEmail = False Then
                    qu = qu & " from pbs.stktrans where uid >=" & stocktrans
                Else
                    qu = qu & " from pbo.stktrans where uid >=" & stocktrans
                End If
                qu = qu & " and ((id like 'IE*' or id like 'TI*') ) "
                rowSupplier = Me.GetPBSData(qu, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

                qu = "Update Summary set"
                qu = qu & " salesgenmtd=" & Val(rowSupplier("salesgenmtd") & "")
                qu = qu & ", cogsgenmtd=" & Val(rowSupplier("cogsgenmtd") & "")
                qu = qu & ", profitgenmtd=" & Val(rowSupplier("profitgenmtd") & "")
                qu = qu & whereClause
            Else
                qu = "Update Summary set"
                qu = qu & " salesgenmtd=0"
                qu = qu & ", cogsgenmtd=0"
                qu = qu & ", profitgenmtd=0"
                qu = qu & whereClause
            End If
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            If stocktrans > 0 Then
                qu = "select"
                qu = qu & " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as purchasesgenmtd"
                If showErrorAsEmail = False Then
                    ' This uses >=, so the row at the cutoff uid itself is included, the same as
                    ' the sales totals above. There is no suspended filter here.
                    qu = qu & " from pbs.stktrans where uid >= " & stocktrans
                Else
                    qu = qu & " from pbo.stktrans where uid >= " & stocktrans
                End If
                qu = qu & " and (ID Like 'GI*' ) "

                rowSupplier = Me.GetPBSData(qu, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

                qu = "Update Summary set"
                qu = qu & " purchasesgenmtd=" & Val(rowSupplier("purchasesgenmtd") & "")
                qu = qu & whereClause
            Else
                qu = "Update Summary set"
                qu = qu & " purchasesgenmtd=0"
                qu = qu & whereClause
            End If
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            ' The stocktake value sums supp times price for ST-prefixed ids from the cutoff
            ' onward.
            If stocktrans > 0 Then
                qu = "select"
                qu = qu & " sum(IIF(ISNULL(supp),0,supp)*IIF(ISNULL(price),0,price)) as stocktakemtd"
                If showErrorAsEmail = False Then
                    qu = qu & " from pbs.stktrans where uid >= " & stocktrans
                Else
                    qu = qu & " from pbo.stktrans where uid >= " & stocktrans
                End If
                qu = qu & " and (id like 'ST*' ) "

                rowSupplier = Me.GetPBSData(qu, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

                qu = "Update Summary set"
                qu = qu & " stocktakemtd=" & Val(rowSupplier("stocktakemtd") & "")
                qu = qu & whereClause
            Else
                qu = "Update Summary set"
                qu = qu & " stocktakemtd=0"
                qu = qu & whereClause
            End If
            If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                Return PBS.errorMessage
            End If

            ' The highest stktrans uid with a duedate on or after the first of the month is stored
            ' as lastpostinguid. When no such row exists the Update is skipped and the column
            ' keeps its inserted value.
            If showErrorAsEmail = False Then
                qu = "select top 1 uid from pbs.stktrans  where duedate>= #" & formattodate & "# order by uid desc"
            Else
                qu = "select top 1 uid from pbo.stktrans  where duedate>= #" & formattodate & "# order by uid desc"
            End If
            data = Me.GetPBSData(qu, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            If data.Rows.Count > 0 Then
                rowSupplier = data.Rows(0)
                qu = "Update Summary set"
                qu = qu & " lastpostinguid=" & Val(rowSupplier("uid") & "")
                qu = qu & whereClause
                If (Me.UpdateSQL(qu, dbLocation, dbFile, "", True, "") = "Success") = False Then
                    Return PBS.errorMessage
                End If
            End If

            Return "Success"

        Catch ex As Exception
            ' The error is logged under this method's name and the message is returned with a
            ' leading "!" instead of being rethrown, so callers must check the returned string.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

End Class
