' Recalculates report figures in memory on DataTables that are passed in or fetched through
' GetPBSData, and returns the same objects modified in place. RebalanceSuppliers rebuilds supplier
' aged balances as at a date: it clears the Prior columns, adds unpaid invoices by due month, then
' adds payments dated after the report date but applied on or before it. CalcTradingSummary
' branches on the tbl name to adjust a product valuation, split stock transactions, or add day,
' month and financial-year columns to pbstrans rows. calc24mthReport spreads one amount per
' Pbstrans row into twelve month columns counted back from the info table's pbsdate. Each function
' catches its own exceptions and reports them by renaming a table to "!" plus the message instead
' of rethrowing; Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text
Imports PBS.Data
Imports System.Net.Http
Imports System.Net.Http.Headers

Imports Microsoft.Reporting.WebForms
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text.UTF8Encoding
Partial Public Class GenerateReport

    ''' <summary>
    ''' dtSupplier must already hold a SuppCode column and the six Prior columns. dxDate is
    ''' converted to Date before the Try, so an unparseable string throws to the caller instead of
    ''' being caught below.
    ''' </summary>
    Public Function RebalanceSuppliers(ByVal dxDate As String, ByVal dbLocation As String, ByVal dtSupplier As DataTable) As DataTable
        Dim dtDate As Date = dxDate
        Dim i As Integer
        Dim dtReturn As DataTable


        Try
            ' Buckets start at zero because every later step adds to the current value; without
            ' this, figures from an earlier call would be counted twice.
            For i = 0 To dtSupplier.Rows.Count - 1
                dtSupplier.Rows(i).Item("PriorCurrent") = 0
                dtSupplier.Rows(i).Item("PriorThirtyDays") = 0
                dtSupplier.Rows(i).Item("PriorSixtyDays") = 0
                dtSupplier.Rows(i).Item("PriorNinetyDays") = 0
                dtSupplier.Rows(i).Item("PriorPaid") = 0
                dtSupplier.Rows(i).Item("PriorTotal") = 0
            Next

            ' The SuppCode key lets Rows.Find look suppliers up by code; duplicate or null codes
            ' make this assignment throw, which ends in the Catch.
            Dim pk(1) As DataColumn ' Adding Primary key
            pk(0) = dtSupplier.Columns("SuppCode")
            dtSupplier.PrimaryKey = pk

            ' remove paid invoices or invoices that are unposted/suspended
            Dim dtInv As New DataTable
            ' Access-style SQL is used, with * as the Like wildcard and # around dates. It selects
            ' GI transactions with a nonzero unpaid amount that are due on or before the report
            ' date, so no invoice here falls after the current month.
            Dim strSql As String = "Select id,suppcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans where (ID like 'GI*' ) "
            strSql = strSql + "and (UnPaid is not null and Unpaid<>0) and DueDate <=#" + Format(dtDate, "dd/MMM/yyyy") + "#"

            dtInv = GetPBSData(strSql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            Dim stx As String
            Dim dRow, pdRow As DataRow
            Dim datecheck, currentdate As Integer
            ' Months are counted as year*12+month, so subtracting two values gives whole calendar
            ' months apart. For example, 2020*12+3 = 24243 and a December 2019 due date gives
            ' 24240, a difference of 3.
            currentdate = DateAndTime.Year(dtDate) * 12 + DateAndTime.Month(dtDate)
            For i = 0 To dtInv.Rows.Count - 1
                ' Invoices flagged DontPost or Suspended are skipped even though the query
                ' returned them.
                If dtInv.Rows(i)("DontPost") = False And dtInv.Rows(i)("Suspended") = False Then
                    datecheck = DateAndTime.Year(CDate(dtInv.Rows(i)("DueDate"))) * 12 + DateAndTime.Month(CDate(dtInv.Rows(i)("DueDate")))
                    ' The supplier is matched on BillTo, not on SuppCode. Appending "" turns a
                    ' null BillTo into an empty string, so Find never receives DBNull.
                    stx = dtInv.Rows(i)("BillTo") & ""
                    dRow = dtSupplier.Rows.Find(stx)
                    ' Find returns Nothing for a BillTo with no matching supplier, so those
                    ' invoices are silently left out.
                    If Not IsNothing(dRow) Then
                        ' Month difference 0 goes to current, 1 to thirty, 2 to sixty, and 3 or
                        ' more to ninety. Only one bucket can match for each invoice.
                        If datecheck = currentdate Then
                            dRow("PriorCurrent") = Val(dRow("PriorCurrent") & "") + Val(dtInv.Rows(i)("UnPaid") & "")
                        End If
                        If datecheck = currentdate - 1 Then
                            dRow("PriorThirtyDays") = Val(dRow("PriorThirtyDays") & "") + Val(dtInv.Rows(i)("UnPaid") & "")
                        End If
                        If datecheck = currentdate - 2 Then
                            dRow("PriorSixtyDays") = Val(dRow("PriorSixtyDays") & "") + Val(dtInv.Rows(i)("UnPaid") & "")
                        End If
                        If datecheck <= currentdate - 3 Then
                            dRow("PriorNinetyDays") = Val(dRow("PriorNinetyDays") & "") + Val(dtInv.Rows(i)("UnPaid") & "")
                        End If
                        ' PriorTotal is rebuilt from the four buckets after each invoice, so it is
                        ' always their sum; PriorPaid is not part of it.
                        dRow("PriorTotal") = Val(dRow("PriorCurrent") & "") + Val(dRow("PriorThirtyDays") & "") + Val(dRow("PriorSixtyDays") & "") + Val(dRow("PriorNinetyDays") & "")

                    End If
                End If



            Next


            ' These are SP payments entered after the report date but applied on or before it.
            ' Their amounts are added into the supplier buckets by month, in the same way as
            ' unpaid invoices.
            strSql = "Select * from InvPmt where Reference Like 'SP*' "
            strSql = strSql + " and (TrnDate >#" + Format(dtDate, "dd/MMM/yyyy") + "#"
            strSql = strSql + " and ApplyDate <=#" + Format(dtDate, "dd/MMM/yyyy") + "#)"
            strSql = strSql & " order by TrnDate"
            Dim dtInvPaid As New DataTable
            Dim dtInvPayments As New DataTable
            dtInvPaid = GetPBSData(strSql, "invpmt", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            For i = 0 To dtInvPaid.Rows.Count - 1
                ' The bucket is chosen from the payment's ApplyDate month, not its TrnDate.
                datecheck = DateAndTime.Year(CDate(dtInvPaid.Rows(i)("ApplyDate"))) * 12 + DateAndTime.Month(CDate(dtInvPaid.Rows(i)("ApplyDate")))
                currentdate = DateAndTime.Year(dtDate) * 12 + DateAndTime.Month(dtDate)
                ' Payments are matched to suppliers through the CustSupp column; rows with no
                ' matching supplier are skipped.
                stx = dtInvPaid.Rows(i)("CustSupp") & ""
                pdRow = dtSupplier.Rows.Find(stx)
                If Not IsNothing(pdRow) Then
                    If datecheck = currentdate Then
                        pdRow("PriorCurrent") = Val(pdRow("PriorCurrent") & "") + Val(dtInvPaid.Rows(i)("Amount") & "")
                    End If
                    If datecheck = currentdate - 1 Then
                        pdRow("PriorThirtyDays") = Val(pdRow("PriorThirtyDays") & "") + Val(dtInvPaid.Rows(i)("Amount") & "")
                    End If
                    If datecheck = currentdate - 2 Then
                        pdRow("PriorSixtyDays") = Val(pdRow("PriorSixtyDays") & "") + Val(dtInvPaid.Rows(i)("Amount") & "")
                    End If
                    If datecheck <= currentdate - 3 Then
                        pdRow("PriorNinetyDays") = Val(pdRow("PriorNinetyDays") & "") + Val(dtInvPaid.Rows(i)("Amount") & "")
                    End If
                    ' PriorPaid gathers every matched payment whatever its bucket, while
                    ' PriorTotal below still sums only the four buckets.
                    pdRow("PriorPaid") = Val(pdRow("PriorPaid") & "") + Val(dtInvPaid.Rows(i)("Amount") & "")
                    pdRow("PriorTotal") = Val(pdRow("PriorCurrent") & "") + Val(pdRow("PriorThirtyDays") & "") + Val(pdRow("PriorSixtyDays") & "") + Val(pdRow("PriorNinetyDays") & "")
                End If
            Next



            dtReturn = dtSupplier
        Catch ex As Exception
            ' Failure is signalled by the table name starting with "!", and any bucket values
            ' already changed are kept.
            dtSupplier.TableName = "!" + ex.Message
            dtReturn = dtSupplier
        End Try
        Return dtReturn

    End Function
    ''' <summary>
    ''' dtPBO is changed in place; tbl picks the branch, and any tbl value other than the three
    ''' handled returns the table unchanged.
    ''' </summary>
    Public Function CalcTradingSummary(ByVal dbLocation As String, ByVal dtPBO As DataTable, ByVal sysDate As Date, ByVal tbl As String, ByVal CsgnWH As String) As DataTable
        Dim dtReturn As DataTable
        ' Converting to a short date string and back to Date strips the time of day, so the
        ' DueDate equality test further down compares dates only.
        sysDate = sysDate.ToShortDateString
        Try
            Dim dtTemp As DataTable
            Dim strSQL As String
            If tbl = "product" Then
                If CsgnWH <> "" Then
                    dtTemp = New DataTable
                    ' The warehouse name has its quotes doubled before being placed in the SQL. A
                    ' SUM with no GROUP BY returns one row, and when nothing matches its null
                    ' becomes 0 through Val.
                    strSQL = "select sum(prodcsgn.instkval) as csgnvalue" & " from prodcsgn where prodcsgn.area = '" & CsgnWH.Replace("'", "''") & "'"
                    dtTemp = GetPBSData(strSQL, "ProdCsgn", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                    If dtTemp.Rows.Count > 0 Then
                        ' Row 0 of dtPBO must exist here, because this branch does not check it.
                        ' For prodvalue 1000 and a consignment sum of 300, csgnvalue becomes 700,
                        ' prodvalue becomes 300 and totalvalue becomes 1000.
                        dtPBO.Rows(0).Item("csgnvalue") = Val(dtPBO.Rows(0).Item("prodvalue") & "") - Val(dtTemp.Rows(0).Item("csgnvalue") & "")
                        dtPBO.Rows(0).Item("prodvalue") = Val(dtTemp.Rows(0).Item("csgnvalue") & "")
                        dtPBO.Rows(0).Item("totalvalue") = Val(dtPBO.Rows(0).Item("csgnvalue") & "") + Val(dtPBO.Rows(0).Item("prodvalue") & "")
                    End If
                Else
                    If dtPBO.Rows.Count > 0 Then
                        dtPBO.Rows(0).Item("totalvalue") = Val(dtPBO.Rows(0).Item("prodvalue") & "")
                    End If
                    ' Only the branch without a warehouse returns early; the warehouse branch
                    ' falls through the other tbl tests to the common return.
                    Return dtPBO
                End If
            End If
            If tbl = "stktrans" Then
                dtPBO.Columns.Add("coval", Type.GetType("System.Double"))
                dtPBO.Columns.Add("soval", Type.GetType("System.Double"))
                dtPBO.Columns.Add("boval", Type.GetType("System.Double"))
                Dim i As Integer = 0
                For i = 0 To dtPBO.Rows.Count - 1
                    Dim stkRow As DataRow = dtPBO.Rows(i)
                    ' Rows whose trntype is neither CO nor SO keep null in both new columns.
                    ' Because of text comparison, "co" and "so" also match.
                    If stkRow("trntype") = "CO" Then
                        stkRow("coval") = Val(stkRow("stknett") & "")
                    ElseIf stkRow("trntype") = "SO" Then
                        stkRow("soval") = Val(stkRow("stknett") & "")
                    End If
                Next


            End If
            ' The d columns are filled only when DueDate equals sysDate, and the m columns only
            ' when dtemth and dteyr match sysDate's month and year. Unmatched rows keep null in
            ' those columns.
            If tbl = "pbstrans" Then
                dtPBO.Columns.Add("dparts", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mparts", Type.GetType("System.Double"))
                dtPBO.Columns.Add("yparts", Type.GetType("System.Double"))
                dtPBO.Columns.Add("dlabour", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mlabour", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ylabour", Type.GetType("System.Double"))
                dtPBO.Columns.Add("dfreight", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mfreight", Type.GetType("System.Double"))
                dtPBO.Columns.Add("yfreight", Type.GetType("System.Double"))
                dtPBO.Columns.Add("dsubtotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("msubtotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ysubtotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("dgst", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mgst", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ygst", Type.GetType("System.Double"))
                dtPBO.Columns.Add("dtotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mtotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ytotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("dprofit", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mprofit", Type.GetType("System.Double"))
                dtPBO.Columns.Add("yprofit", Type.GetType("System.Double"))
                dtPBO.Columns.Add("dcogs", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mcogs", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ycogs", Type.GetType("System.Double"))
                dtPBO.Columns.Add("fyear", Type.GetType("System.String"))
                dtPBO.Columns.Add("sysdate", Type.GetType("System.DateTime"))

                Dim i As Integer = 0

                For i = 0 To dtPBO.Rows.Count - 1
                    Dim pboRow As DataRow = dtPBO.Rows(i)
                    pboRow("sysdate") = sysDate
                    ' Parts is derived by subtracting gst, freight and labour from total, and
                    ' subtotal then adds labour back, leaving freight out. For total 115, gst 15,
                    ' freight 10 and labour 30, parts is 60 and subtotal is 90.
                    pboRow("parts") = Val(pboRow("total") & "") - Val(pboRow("gst") & "") - Val(pboRow("freight") & "") - Val(pboRow("labour") & "")
                    pboRow("subtotal") = Val(pboRow("parts") & "") + Val(pboRow("labour") & "")
                    If pboRow("DueDate") = sysDate Then
                        pboRow("dparts") = Val(pboRow("parts") & "")
                        pboRow("dlabour") = Val(pboRow("labour") & "")
                        pboRow("dfreight") = Val(pboRow("freight") & "")
                        pboRow("dsubtotal") = Val(pboRow("subtotal") & "")
                        pboRow("dgst") = Val(pboRow("gst") & "")
                        pboRow("dtotal") = Val(pboRow("total") & "")
                        pboRow("dprofit") = Val(pboRow("profit") & "")
                        pboRow("dcogs") = Val(pboRow("cogs") & "")
                    End If
                    If pboRow("dtemth") = DateAndTime.Month(sysDate) And pboRow("dteyr") = DateAndTime.Year(sysDate) Then
                        pboRow("mparts") = Val(pboRow("parts") & "")
                        pboRow("mlabour") = Val(pboRow("labour") & "")
                        pboRow("mfreight") = Val(pboRow("freight") & "")
                        pboRow("msubtotal") = Val(pboRow("subtotal") & "")
                        pboRow("mgst") = Val(pboRow("gst") & "")
                        pboRow("mtotal") = Val(pboRow("total") & "")
                        pboRow("mprofit") = Val(pboRow("profit") & "")
                        pboRow("mcogs") = Val(pboRow("cogs") & "")
                    End If
                    ' If both helpers return True, fyear ends as LY because that assignment comes
                    ' second. Rows matching neither stay null.
                    If isFinYear(pboRow("dtemth"), pboRow("dteyr"), sysDate) = True Then
                        pboRow("fyear") = "TY"
                    End If
                    If isPriorFinYear(pboRow("dtemth"), pboRow("dteyr"), sysDate) = True Then
                        pboRow("fyear") = "LY"
                    End If

                Next
            End If
            dtReturn = dtPBO

        Catch ex As Exception
            dtPBO.TableName = "!" + ex.Message
            dtReturn = dtPBO
        End Try
        Return dtReturn

    End Function

    ''' <summary>
    ''' Only twelve month columns are built: m12 is the month of pbsdate and m1 is eleven months
    ''' earlier. The amount column depends on rptFile, using nett for 12s.rdl, profit for 12p.rdl,
    ''' and supp otherwise; when a name contains both, profit wins because it is tested last.
    ''' </summary>
    Public Function calc24mthReport(ByVal dsRpt As DataSet, ByVal rptFile As String) As DataSet
        Dim dtsDate As Date
        Dim fld As String
        Dim dtrDate As Date
        Dim i As Integer
        Dim dMths As Double
        Dim amt As Double
        Dim drt As DataRow

        Try
            ' totals for each of the 12 months
            dsRpt.Tables("Pbstrans").Columns.Add("m1", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m2", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m3", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m4", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m5", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m6", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m7", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m8", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m9", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m10", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m11", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m12", Type.GetType("System.Double"))
            ' Round-tripping through a formatted string drops the time of day. The info table must
            ' have at least one row.
            dtsDate = Format(dsRpt.Tables("info").Rows(0)("pbsdate"), "dd/MMM/yyyy")
            fld = "supp"
            If InStr(LCase(rptFile), "12s.rdl", CompareMethod.Text) > 0 Then
                fld = "nett"
            End If
            If InStr(LCase(rptFile), "12p.rdl", CompareMethod.Text) > 0 Then
                fld = "profit"
            End If


            For i = 0 To dsRpt.Tables("Pbstrans").Rows.Count - 1
                drt = dsRpt.Tables("Pbstrans").Rows(i)
                dtrDate = Format(drt("duedate"), "dd/MMM/yyyy")
                amt = Val(drt(fld) & "")
                ' DateDiff by month counts calendar-month boundaries, so a due date of 31 January
                ' and a pbsdate of 1 February give 1. A January due date against a June pbsdate
                ' gives 5, which lands in m7.
                dMths = DateDiff(DateInterval.Month, dtrDate, dtsDate)
                ' Every column is reset to 0 for each row, so each row carries at most one nonzero
                ' month. Rows dated after pbsdate or more than eleven months before it stay all
                ' zero.
                drt("m1") = 0
                drt("m2") = 0
                drt("m3") = 0
                drt("m4") = 0
                drt("m5") = 0
                drt("m6") = 0
                drt("m7") = 0
                drt("m8") = 0
                drt("m9") = 0
                drt("m10") = 0
                drt("m11") = 0
                drt("m12") = 0

                Select Case dMths
                    Case 11
                        drt("m1") = Val(drt("m1") & "") + amt
                    Case 10
                        drt("m2") = Val(drt("m2") & "") + amt
                    Case 9
                        drt("m3") = Val(drt("m3") & "") + amt
                    Case 8
                        drt("m4") = Val(drt("m4") & "") + amt
                    Case 7
                        drt("m5") = Val(drt("m5") & "") + amt
                    Case 6
                        drt("m6") = Val(drt("m6") & "") + amt
                    Case 5
                        drt("m7") = Val(drt("m7") & "") + amt
                    Case 4
                        drt("m8") = Val(drt("m8") & "") + amt
                    Case 3
                        drt("m9") = Val(drt("m9") & "") + amt
                    Case 2
                        drt("m10") = Val(drt("m10") & "") + amt
                    Case 1
                        drt("m11") = Val(drt("m11") & "") + amt
                    Case 0
                        drt("m12") = Val(drt("m12") & "") + amt
                End Select
            Next
            ' Assigning to the function name sets the value returned when the function ends.
            calc24mthReport = dsRpt
        Catch ex As Exception
            ' The error is marked on the first table in the set, which need not be Pbstrans.
            dsRpt.Tables(0).TableName = "!" + ex.Message
            calc24mthReport = dsRpt
        End Try

    End Function

End Class
