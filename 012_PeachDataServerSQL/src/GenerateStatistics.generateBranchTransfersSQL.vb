' Period-end statistics routines, run as SQL against the shared sqldb connection and the shared
' strUpdate text. generateBranchTransfersSQL opens the database itself and adds branch transfer
' quantities and values into prodcsgn. The customer, supplier and product EOM methods use sqldb
' without opening it, and each works through one batch of keys. A batch copies current totals into
' opening fields and into this month's statistics row. Each returns the last key it handled so the
' caller can pass it back as fromItem, "" once every key is done, or "!" plus a message on
' failure.
Imports System.Reflection
Imports System.Data.SqlClient
Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Opens DBLocation, checks that any BT transfer with a nonzero supp exists, then runs two
    ''' UPDATEs: one adds received quantity and value to the sending area, one adds them to the
    ''' receiving area. Success returns "", and so does having no transfers, so only a leading "!"
    ''' tells a failure apart.
    ''' </summary>
    Public Function generateBranchTransfersSQL(ByVal DBLocation As String) As String
        Try

            Dim fromItem As String = ""
            Dim toItem As String = ""
            Dim maxItem As String = ""
            Dim complete As Boolean = False

            Dim RBSyn As Boolean = False
            Dim csgn As Boolean = False

            Dim ProductCnt As Integer = 0
            Dim CustCnt As Integer = 0
            Dim SupplierCnt As Integer = 0

            Dim watch = New Stopwatch()
            watch.Start()

            ' A failed open is turned into an exception so it goes through the same logging and
            ' "!" return as every other failure below.
            If sqldb.open(DBLocation, "") = False Then Throw New Exception(sqldb.ErrorMessage)

            Dim dt As DataTable
            Dim Dr As DataRow
            ' Takes the first row of the joined info tables; if the join gives no rows, Rows(0)
            ' throws and the catch block returns "!" with that message.
            Dr = sqldb.getData("Select pbsdate, activated999, CsgnYN, BOMonths, COMonths, SOMonths,IndustryStyle,YearEndMth from info,pbsinfo,businfo", "").Tables(0).Rows(0)
            Dim PbsDate As Date = Dr("PbsDate")
            Dim Activated999 As Boolean = Dr("Activated999")
            csgn = Dr("CsgnYN")
            Dim industryStyle As String = Trim(Dr("industryStyle") & "")

            'check is any data is selected
            strUpdate = "Select Part,TrnType,Ord,Supp,Price,Nett,FromArea,ToArea,Status from pbo.Stktrans " + _
                        "where (id like 'BT%' and supp <> 0)" + _
                        " order by part"
            ' This table is only used to count rows; the updates below read stktrans again with
            ' their own filters.
            Dim Table As DataTable = sqldb.getData(strUpdate, "").Tables(0)

            ' The connection is closed before the early return because the catch block will not
            ' run on this path.
            If Table.Rows.Count = 0 Then
                sqldb.close()
                Return ""
            End If

            'ES only update prodcsgn
            strUpdate = "(SELECT stktrans.part,stktrans.fromarea"

            'NO Consolidate then
            strUpdate = strUpdate & ", sum(stktrans.supp) AS [jcordqty]"
            ' product is joined per part, so min(avecost) picks that part's cost for the group,
            ' and a missing cost counts as 0. Example: supp 3 and 2 for one part and area at
            ' avecost 10 give jcordqty 5 and jcordval 50.
            strUpdate = strUpdate & ", sum(stktrans.supp) * min(isnull(product.avecost,0)) as [jcordval]"

            strUpdate = strUpdate & " FROM stktrans inner Join product on product.part = stktrans.part"
            ' On the sending side only status 'R' rows count, grouped by fromarea.
            strUpdate = strUpdate & " where  stktrans.id  like 'BT%' and stktrans.part >=''" & " and stktrans.status='R'"

            strUpdate = strUpdate & " GROUP BY stktrans.part, stktrans.fromarea"
            strUpdate = strUpdate & ") as dvdt_stktrans"

            ' strDT keeps the derived table text so strUpdate can be reused to build the UPDATE
            ' around it.
            strDT = strUpdate
            strUpdate = "UPDATE prodcsgn set"
            'No consolidation then
            strUpdate = strUpdate & " prodcsgn.[jcordqty] = prodcsgn.[jcordqty] + isnull(dvdt_stktrans.[jcordqty],0)"
            strUpdate = strUpdate & ",prodcsgn.[jcordval] =  prodcsgn.[jcordval] + isnull(dvdt_stktrans.[jcordval],0)"

            ' The inner join only touches prodcsgn rows that already exist for that part and area;
            ' transfers to other areas are dropped. The values are added to what is there, so
            ' running this twice counts the same transfers twice.
            strUpdate = strUpdate & "  from prodcsgn INNER JOIN " + strDT + " ON prodcsgn.part=dvdt_stktrans.part and prodcsgn.area=dvdt_stktrans.fromarea"

            ' UpdateData reports failure by returning False, and the message is raised here so the
            ' catch block logs it.
            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            strUpdate = "(SELECT stktrans.part,stktrans.toarea"

            'NO Consolidate then
            strUpdate = strUpdate & ", sum(stktrans.supp) AS [jcordqty]"
            strUpdate = strUpdate & ", sum(stktrans.supp) * min(isnull(product.avecost,0)) as [jcordval]"


            strUpdate = strUpdate & " FROM stktrans inner Join product on product.part = stktrans.part"
            ' The receiving side takes status 'R' and 'T' rows and groups them by toarea, so one
            ' transfer can count here even when it has no 'R' status on the sending side.
            strUpdate = strUpdate & " where  stktrans.id  like 'BT%' and stktrans.part >=''" & " and (stktrans.status='R' or stktrans.status='T')"

            strUpdate = strUpdate & " GROUP BY stktrans.part, stktrans.toarea"
            strUpdate = strUpdate & ") as dvdt_stktrans"

            strDT = strUpdate
            strUpdate = "UPDATE prodcsgn set"
            'No consolidation then
            strUpdate = strUpdate & " prodcsgn.[suppordqty] = prodcsgn.[suppordqty] + isnull(dvdt_stktrans.[jcordqty],0)"
            strUpdate = strUpdate & ",prodcsgn.[suppordval] =  prodcsgn.[suppordval] + isnull(dvdt_stktrans.[jcordval],0)"

            ' The same derived table columns feed suppordqty and suppordval, joined on toarea this
            ' time.
            strUpdate = strUpdate & "  from prodcsgn INNER JOIN " + strDT + " ON prodcsgn.part=dvdt_stktrans.part and prodcsgn.area=dvdt_stktrans.toarea"

            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            watch.Stop()
            sqldb.close()

            Return ""
        Catch ex As Exception
            ' Every failure is logged under this method's name, stored in PBS.errorMessage with a
            ' "!" prefix, and returned with the same prefix after the connection is closed.
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen Then sqldb.close()
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Always returns a "!"-prefixed text, which callers see in the same form as a caught error.
    ''' </summary>
    Public Function GenerateProdStat24SQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional currDate As String = "") As String
        Return "! Not Activated"
    End Function
    ''' <summary>
    ''' Always returns the same "!"-prefixed text as GenerateProdStat24SQL.
    ''' </summary>
    Function GenerateCsgnStat24SQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional currDate As String = "") As String
        Return "! Not Activated"
    End Function
    ''' <summary>
    ''' Builds one SET fragment "stattbl.statfldN=" with an IIF that takes the graph value only when
    ''' the graph row's month index (month + year*12) equals startmtd - 24 - 1 + monthno. Example:
    ''' startmtd 24300 and monthno 1 give 24276, and monthno 24 gives 24299, so months 1 to 24 cover
    ''' the 24 indexes before startmtd. Str puts a leading space before positive numbers, and Trim
    ''' removes it before the number goes into the text.
    ''' </summary>
    Friend Function buildstatsql(ByVal startmtd As Integer, ByVal monthno As Integer, ByVal stattbl As String, ByVal statfld As String, ByVal grphtbl As String, ByVal grphfld As String, _
                                 ByVal SalesIncludeUsage As Boolean) As String
        buildstatsql = " " + stattbl + "." + statfld + Trim(Str(monthno)) & "="
        ' When the field is "x" and usage counts as sales, the value is salesqty plus usageqty,
        ' each through val, and there is no null check on the graph field.
        If statfld = "x" And SalesIncludeUsage Then
            buildstatsql = buildstatsql & " IIF (" + grphtbl & ".[month] + " & grphtbl & ".[year]*12 = " & Trim(Str(startmtd - 24 - 1 + monthno))
            buildstatsql = buildstatsql & ",val(" & grphtbl & ".[salesqty] & '') + val(" & grphtbl & ".[usageqty]),0) "
        Else
            ' Otherwise the named graph field is used only when it is not null, and 0 is used in
            ' every other case.
            buildstatsql = buildstatsql & " IIF (" & grphtbl & ".[month] + " & grphtbl & ".[year]*12 = " & Trim(Str(startmtd - 24 - 1 + monthno)) & " and isnull(" & grphtbl & ".[" & grphfld & "]) = false"
            buildstatsql = buildstatsql & "," & grphtbl & ".[" & grphfld & "],0)"
        End If

    End Function
    ''' <summary>
    ''' Handles one batch of customers: sets openbal to total, adds missing custgrph rows for
    ''' PbsDate's month, and copies total into that row's balance.
    ''' </summary>
    Public Function GenerateCustomerEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional currDate As String = "") As String
        Try
            Dim strSQL As String = ""

            Dim fromCust As String = ""
            Dim toCust As String = ""
            Dim maxCust As String = ""
            Dim complete As Boolean = False

            Dim RBSyn As Boolean = False
            Dim csgn As Boolean = False
            Dim ConsolidateMinMax As Boolean = False
            Dim bOMIncludeProjFreeIssue As Boolean = False
            Dim OutOfPeriod = False
            Dim salesIncludeUsage = False
            Dim ConsolidateSupplier As Boolean = False

            Dim watch = New Stopwatch()
            watch.Start()


            Dim dt As DataTable
            Dim Dr As DataRow
            Dr = sqldb.getData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim PbsDate As Date = Dr("PbsDate")
            ' currDate overrides the stored period date. An unparseable value returns at once,
            ' without logging and without setting PBS.errorMessage.
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            Dim Activated999 As Boolean = Dr("Activated999")
            csgn = Dr("CsgnYN")
            ConsolidateMinMax = Dr("ConsolidateMinMax")
            salesIncludeUsage = Dr("SalesIncludeUsage")

            Dim watMax As New Stopwatch()
            watMax.Start()

            ' Asks for one row more than maxRecords, only to learn whether more codes follow. The
            ' > comparison starts after fromItem, so an empty fromItem starts from the first code,
            ' and quotes in fromItem are doubled.
            strSQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " custcode from customer" & " where custcode > '" & Replace(fromItem, "'", "''") & "' order by custcode"

            Dim Table As DataTable = sqldb.getData(strSQL, "").Tables(0)
            fromCust = fromItem

            ' Example: with maxRecords 100 and 101 rows back, toCust is the 100th code and more
            ' batches remain. maxRecords 0 takes every code; with no codes after fromItem the
            ' batch ends at fromItem.
            If maxRecords > 0 AndAlso Table.Rows.Count > maxRecords Then
                ' The extra row is the last one, so the batch ends at the row before it.
                toCust = Table.Rows(Table.Rows.Count - 2)("custcode")
                complete = False
            Else
                If Table.Rows.Count > 0 Then toCust = Table.Rows(Table.Rows.Count - 1)("custcode") Else toCust = fromItem
                complete = True
            End If

            watMax.Stop()

            ' A blank or zero YearEndMth falls back to 6.
            Dim YearEndMth = 6
            If Val(Dr("YearEndMth") & "") > 0 Then
                YearEndMth = Val(Dr("YearEndMth") & "")
            End If

            ' Month indexes are year*12 + month. Example: PbsDate in March 2024 with YearEndMth 6
            ' takes the Else branch, so startYear = 2023*12 + 7 = 24283, startMonth 24271 and
            ' stopMonth 24282.
            Dim baseindex = Year(PbsDate) * 12 + Month(PbsDate)
            Dim nextindex = baseindex
            Dim startYear As Integer, stopYear As Integer, startMonth As Integer, stopMonth As Integer
            If Month(PbsDate) > YearEndMth Then
                startYear = Year(PbsDate) * 12 + (YearEndMth + 1)
                stopYear = nextindex
                startMonth = startYear - 12
                stopMonth = startYear - 1
            Else
                startYear = (Year(PbsDate) - 1) * 12 + (YearEndMth + 1)
                stopYear = nextindex
                startMonth = startYear - 12
                stopMonth = startYear - 1
            End If


            'set openbal same as total - since we done on closing
            strUpdate = "update customer set openbal= isnull(total,0)"
            ' The range includes both ends, starting at fromCust itself, so the previous batch's
            ' last code is handled again. Each of the three statements gives the same result when
            ' repeated, so the overlap does not change the outcome.
            strUpdate = strUpdate & " where custcode >='" & Replace(fromCust, "'", "''") & "' and custcode <='" & Replace(toCust, "'", "''") & "'"
            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)
            'Insert Missing Stat Records
            strUpdate = "insert into custgrph (custcode,[month],[year])"
            ' Only customers with a nonzero, non-null total get a row for this month, and the NOT
            ' EXISTS check stops the same month and year being added twice.
            strUpdate = strUpdate & " select custcode," & Month(PbsDate) & " as [month], " & Year(PbsDate) & " as [year]"
            strUpdate = strUpdate & " from customer"
            strUpdate = strUpdate & " where not exists"
            strUpdate = strUpdate & " (select custgrph.custcode from custgrph where custgrph.custcode = customer.custcode"

            strUpdate = strUpdate & " and custgrph.[month]=" & Month(PbsDate) & " And custgrph.[year] = " & Year(PbsDate) & " )"

            strUpdate = strUpdate & " and customer.custcode >='" & Replace(fromCust, "'", "''") & "' and customer.custcode <='" & Replace(toCust, "'", "''") & "'"
            strUpdate = strUpdate & " and customer.total<>0 and customer.total IS NOT NULL"

            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            ' Balance is set from the current total, not added to it, so a rerun for the same
            ' month leaves the same value.
            strUpdate = "Update custgrph set custgrph.balance = customer.total"
            strUpdate = strUpdate & " from customer inner join custgrph on  (customer.custcode=custgrph.custcode"

            strUpdate = strUpdate & " and custgrph.[month]=" & Month(PbsDate) & " and custgrph.[year] = " & Year(PbsDate) & ")"
            ' A customer whose total is now zero or null keeps whatever balance its existing row
            ' for this month already had.
            strUpdate = strUpdate & " where (customer.total IS NOT NULL and customer.total <>0)"
            strUpdate = strUpdate & " and customer.custcode >='" & Replace(fromCust, "'", "''") & "' and customer.custcode <='" & Replace(toCust, "'", "''") & "'"

            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            watch.Stop()
            ' "" tells the caller that no batches remain; otherwise the returned code is the
            ' fromItem for the next call.
            If complete Then toCust = ""

            Return toCust

        Catch ex As Exception
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen Then sqldb.close()
            Return "!" & ex.Message
        End Try


    End Function
    ''' <summary>
    ''' Handles one batch of suppliers in the same way as GenerateCustomerEOMSQL, using supplier,
    ''' suppgrph and suppcode.
    ''' </summary>
    Public Function GenerateSupplierEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional currDate As String = "") As String
        Try
            Dim strSQL As String = ""

            Dim fromSupp As String = ""
            Dim toSupp As String = ""
            Dim maxSupp As String = ""
            Dim complete As Boolean = False

            Dim RBSyn As Boolean = False
            Dim csgn As Boolean = False
            Dim ConsolidateMinMax As Boolean = False
            Dim bOMIncludeProjFreeIssue As Boolean = False
            Dim OutOfPeriod = False
            Dim salesIncludeUsage = False
            Dim ConsolidateSupplier As Boolean = False

            Dim watch = New Stopwatch()
            watch.Start()


            Dim dt As DataTable
            Dim Dr As DataRow
            Dr = sqldb.getData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim PbsDate As Date = Dr("PbsDate")
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = CDate(currDate)
                Else
                    ' As with customers, a bad currDate returns before any update runs.
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            Dim Activated999 As Boolean = Dr("Activated999")
            csgn = Dr("CsgnYN")
            ConsolidateMinMax = Dr("ConsolidateMinMax")
            salesIncludeUsage = Dr("SalesIncludeUsage")

            Dim watMax As New Stopwatch()
            watMax.Start()

            ' Fetches maxRecords + 1 codes after fromItem, so the extra row only shows that more
            ' codes follow.
            strSQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " suppcode from supplier" & " where suppcode > '" & Replace(fromItem, "'", "''") & "' order by suppcode"

            Dim Table As DataTable = sqldb.getData(strSQL, "").Tables(0)
            fromSupp = fromItem

            ' Example: with maxRecords 100 and 101 rows back, toSupp is the 100th code. maxRecords
            ' 0 takes every code; with no codes after fromItem the batch ends at fromItem.
            If maxRecords > 0 AndAlso Table.Rows.Count > maxRecords Then
                ' The last row only marks that more codes remain, so the batch ends at the one
                ' before it.
                toSupp = Table.Rows(Table.Rows.Count - 2)("suppcode")
                complete = False
            Else
                If Table.Rows.Count > 0 Then toSupp = Table.Rows(Table.Rows.Count - 1)("suppcode") Else toSupp = fromItem
                complete = True
            End If

            watMax.Stop()

            Dim YearEndMth = 6
            If Val(Dr("YearEndMth") & "") > 0 Then
                YearEndMth = Val(Dr("YearEndMth") & "")
            End If

            Dim baseindex = Year(PbsDate) * 12 + Month(PbsDate)
            Dim nextindex = baseindex
            Dim startYear As Integer, stopYear As Integer, startMonth As Integer, stopMonth As Integer
            If Month(PbsDate) > YearEndMth Then
                startYear = Year(PbsDate) * 12 + (YearEndMth + 1)
                stopYear = nextindex
                startMonth = startYear - 12
                stopMonth = startYear - 1
            Else
                startYear = (Year(PbsDate) - 1) * 12 + (YearEndMth + 1)
                stopYear = nextindex
                startMonth = startYear - 12
                stopMonth = startYear - 1
            End If


            'set openbal same as total - since we done on closing
            strUpdate = "update supplier set openbal= isnull(total,0)"
            ' Both bounds are inclusive, so the code passed in as fromItem is updated again, with
            ' the same result.
            strUpdate = strUpdate & " where suppcode >='" & Replace(fromSupp, "'", "''") & "' and suppcode <='" & Replace(toSupp, "'", "''") & "'"
            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)
            'Insert Missing Stat Records
            strUpdate = "insert into suppgrph (suppcode,[month],[year])"
            ' The month and year come from PbsDate, so an overridden currDate files the row under
            ' that month instead.
            strUpdate = strUpdate & " select suppcode," & Month(PbsDate) & " as [month], " & Year(PbsDate) & " as [year]"
            strUpdate = strUpdate & " from supplier"
            strUpdate = strUpdate & " where not exists"
            strUpdate = strUpdate & " (select suppgrph.suppcode from suppgrph where suppgrph.suppcode = supplier.suppcode"

            strUpdate = strUpdate & " and suppgrph.[month]=" & Month(PbsDate) & " and suppgrph.[year] = " & Year(PbsDate) & " )"

            strUpdate = strUpdate & " and supplier.suppcode >='" & Replace(fromSupp, "'", "''") & "' and supplier.suppcode <='" & Replace(toSupp, "'", "''") & "'"
            strUpdate = strUpdate & " and supplier.total<>0 and supplier.total IS NOT NULL"

            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            strUpdate = "Update suppgrph set suppgrph.balance = supplier.total"
            strUpdate = strUpdate & " from supplier  inner join suppgrph on  (supplier.suppcode=suppgrph.suppcode"

            strUpdate = strUpdate & " and suppgrph.[month]=" & Month(PbsDate) & " and suppgrph.[year] = " & Year(PbsDate) & ")"
            ' Suppliers whose total is zero or null get no new row, and an existing row keeps its
            ' old balance.
            strUpdate = strUpdate & " where (supplier.total IS NOT NULL and supplier.total <>0)"
            strUpdate = strUpdate & " and supplier.suppcode >='" & Replace(fromSupp, "'", "''") & "' and supplier.suppcode <='" & Replace(toSupp, "'", "''") & "'"

            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            watch.Stop()
            ' "" means no suppliers remain after toSupp; otherwise the caller passes toSupp back
            ' as fromItem.
            If complete Then toSupp = ""

            Return toSupp

        Catch ex As Exception
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen Then sqldb.close()
            Return "!" & ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Handles one batch of products: sets the opening quantity and value from stock on hand, adds
    ''' missing prodgrph rows for PbsDate's month, and copies instkqty into them.
    ''' </summary>
    Public Function GenerateProductEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional currDate As String = "") As String
        Try


            Dim strSQL As String = ""

            Dim fromProd As String = ""
            Dim toProd As String = ""
            Dim maxProd As String = ""
            Dim complete As Boolean = False

            Dim RBSyn As Boolean = False
            Dim csgn As Boolean = False
            Dim ConsolidateMinMax As Boolean = False
            Dim bOMIncludeProjFreeIssue As Boolean = False
            Dim OutOfPeriod = False
            Dim salesIncludeUsage = False
            Dim ConsolidateSupplier As Boolean = False

            Dim watch = New Stopwatch()
            watch.Start()


            Dim dt As DataTable
            Dim Dr As DataRow
            Dr = sqldb.getData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim PbsDate As Date = Dr("PbsDate")
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = CDate(currDate)
                Else
                    ' A bad currDate stops the batch before anything is written.
                    Return "! Incorrect date format: " & currDate
                End If
            End If

            Dim Activated999 As Boolean = Dr("Activated999")
            csgn = Dr("CsgnYN")
            ConsolidateMinMax = Dr("ConsolidateMinMax")
            salesIncludeUsage = Dr("SalesIncludeUsage")

            Dim watMax As New Stopwatch()
            watMax.Start()

            ' Fetches maxRecords + 1 parts after fromItem; the extra row decides whether the batch
            ' is complete.
            strSQL = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product" & " where part > '" & Replace(fromItem, "'", "''") & "' order by part"

            Dim Table As DataTable = sqldb.getData(strSQL, "").Tables(0)
            fromProd = fromItem

            ' Example: with maxRecords 100 and 101 rows back, toProd is the 100th part. maxRecords
            ' 0 takes every part; with no parts after fromItem the batch ends at fromItem.
            If maxRecords > 0 AndAlso Table.Rows.Count > maxRecords Then
                ' The extra row sits last, so the batch ends at the second-to-last part.
                toProd = Table.Rows(Table.Rows.Count - 2)("Part")
                complete = False
            Else
                If Table.Rows.Count > 0 Then toProd = Table.Rows(Table.Rows.Count - 1)("Part") Else toProd = fromItem
                complete = True
            End If

            watMax.Stop()

            Dim YearEndMth = 6
            If Val(Dr("YearEndMth") & "") > 0 Then
                YearEndMth = Val(Dr("YearEndMth") & "")
            End If

            Dim baseindex = Year(PbsDate) * 12 + Month(PbsDate)
            Dim nextindex = baseindex
            Dim startYear As Integer, stopYear As Integer, startMonth As Integer, stopMonth As Integer
            If Month(PbsDate) > YearEndMth Then
                startYear = Year(PbsDate) * 12 + (YearEndMth + 1)
                stopYear = nextindex
                startMonth = startYear - 12
                stopMonth = startYear - 1
            Else
                startYear = (Year(PbsDate) - 1) * 12 + (YearEndMth + 1)
                stopYear = nextindex
                startMonth = startYear - 12
                stopMonth = startYear - 1
            End If


            'set openbal=openqty*avecost - since we done on closing
            strUpdate = "update product set openqty=isnull(instkqty,0), openval = isnull(instkqty,0) * isnull(avecost,0)"
            ' Null quantity or cost counts as 0. Example: instkqty 4 at avecost 2.5 sets openqty 4
            ' and openval 10.
            strUpdate = strUpdate & " where part >='" & Replace(fromProd, "'", "''") & "' and part <='" & Replace(toProd, "'", "''") & "'"
            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)
            'Insert Missing Stat Records
            strUpdate = "insert into prodgrph (part, [month], [year])"
            strUpdate = strUpdate & " select product.part as part," & Month(PbsDate) & " As [month], " & Year(PbsDate) & " As [year]"
            strUpdate = strUpdate & " from product"
            strUpdate = strUpdate & " where not exists"
            strUpdate = strUpdate & " (select prodgrph.part from prodgrph where prodgrph.part = product.part"

            strUpdate = strUpdate & " and prodgrph.[month]=" & Month(PbsDate) & " And prodgrph.[year] = " & Year(PbsDate) & " )"

            strUpdate = strUpdate & " and product.part >='" & Replace(fromProd, "'", "''") & "' and product.part <='" & Replace(toProd, "'", "''") & "'"
            ' Only parts with nonzero, non-null stock get a new statistics row for this month.
            strUpdate = strUpdate & " and product.instkqty<>0 and product.instkqty IS NOT NULL"

            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            ' Only instkqty is copied into the month row; no value is stored there.
            strUpdate = "Update prodgrph set prodgrph.instkqty = product.instkqty"
            strUpdate = strUpdate & " from product  inner join prodgrph on  (product.part=prodgrph.part"

            strUpdate = strUpdate & " and prodgrph.[month]=" & Month(PbsDate) & " and prodgrph.[year] = " & Year(PbsDate) & ")"
            strUpdate = strUpdate & " where (product.instkqty IS NOT NULL and product.instkqty <>0)"
            strUpdate = strUpdate & " and product.part >='" & Replace(fromProd, "'", "''") & "' and product.part <='" & Replace(toProd, "'", "''") & "'"

            If sqldb.UpdateData(strUpdate) = False Then Throw New Exception(sqldb.ErrorMessage)

            watch.Stop()
            ' "" signals that every part has been processed; otherwise toProd is the next
            ' fromItem.
            If complete Then toProd = ""

            Return toProd

        Catch ex As Exception
            ' Failures are logged, stored with a "!" prefix and returned with the same prefix, as
            ' in the other methods.
            PBS.LogError("DataAccess : " & MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen Then sqldb.close()
            Return "!" & ex.Message
        End Try


    End Function

End Class
