' Recalculates the aged creditor balances (current, 30, 60, 90, 120 days, future and total) on
' Supplier rows from their unpaid GI transactions, one page of supplier codes per call.
' GenerateSupplierBalances loads the page's transactions into a DataView and writes each supplier
' through a DAO recordset. GenerateSupplierBalancesSQL produces the same buckets with grouped Jet
' SQL into a temporary table, then applies them with a join update. Both read the period date from
' info/businfo and, when a new period starts, first run the matching end-of-month routine. Both
' return the last supplier code processed, an empty string once the table end is reached, or a
' message starting with "!"; passing the returned code back as fromItem continues with the next
' page.
Imports System.Web.Services
Imports System.Web
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop
Imports System.Math
Partial Public Class GenerateStatistics
	Inherits System.Web.Services.WebService
#Region "Supplier Stats"

    ''' <summary>
    ''' Ages one page of suppliers through DAO. maxRecords sets the page size, and currDate, when
    ''' given, replaces the period date.
    ''' </summary>
    Public Function GenerateSupplierBalances(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim sql, criteria, lastSupp, fx, errormsg, currentSuppCode As String
        Dim rec As DataRow
        Dim dt, paytable As DataTable
        Dim suppWatch As Stopwatch
        Dim fdSupp, Activated999, CsgnYN, ConsolidateMinMax, SalesIncludeUsage As Boolean
        Dim yearend, fdCnt, numpays, x, curYear, months As Integer
        Dim PbsDate, NewDate, fdate As Date
        Dim AsAtTDate, CM, CM_Min1, CM_Min2, CM_Min4 As Integer
        Dim bodgetdb2 As Microsoft.Office.Interop.Access.Dao.Database
        Dim current, thirty, sixty, ninety, onetwenty, total As Double
        Dim SuppBal As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim rows, start, SuppNo, pi As Integer
        Dim FirstFromYear As Integer
        Dim LastToSupp As String
        Dim msg As String = ""
        sql = ""
        lastSupp = ""
        LastToSupp = ""
        fdSupp = False
        CsgnYN = False
        ConsolidateMinMax = False
        SalesIncludeUsage = False
        fx = ""
        numpays = 0
        errormsg = ""
        suppWatch = New Stopwatch()
        suppWatch.Start()
        ' Reverse the character substitution used to pass supplier codes: ^ becomes & and `
        ' becomes <, so codes containing those characters compare correctly in the SQL below.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try

            ' Only the first row of the info/businfo join is read. It supplies the period date,
            ' the flag that picks the pbo or pbs transaction table, and the year-end month.
            rec = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            PbsDate = rec.Item("PbsDate")
            ' Starting a new period ages against the first day of the month after the stored
            ' period date, e.g. any day in March becomes 1 April.
            If NewPeriodYN = True Then
                NewDate = DateAdd(DateInterval.Month, 1, PbsDate)
                PbsDate = CDate(NewDate.ToString("01/MMM/yyyy"))
            End If
            ' An explicit currDate overrides both the stored and the new-period date. An
            ' unparseable value ends the call with a "!" message before anything is written.
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = CDate(currDate)
                Else
                    GenerateSupplierBalances = "! Incorrect date format: " & currDate
                    Exit Try
                End If
            End If
            AsAtTDate = Month(PbsDate)
            curYear = Year(PbsDate)
            Activated999 = rec.Item("Activated999")
            CsgnYN = rec.Item("CsgnYN")
            ConsolidateMinMax = rec.Item("ConsolidateMinMax")
            SalesIncludeUsage = rec.Item("SalesIncludeUsage")

            ' Fetch one more code than the page size after fromItem; the extra row only signals
            ' whether more suppliers follow. Quotes in fromItem are doubled for the SQL literal.
            sql = "select top " & Str(maxRecords + 1) & " suppcode from supplier where suppcode > '" & Replace(fromItem, "'", "''") & "' order by suppcode"
            dt = GetPBSData(sql, "supplier", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            lastSupp = fromItem
            ' Page end: with maxRecords 50 and 51 rows back, the 50th code ends the page and more
            ' remain. With fewer rows, the last row ends the page and fdSupp marks the end of the
            ' table. With maxRecords 0, a single row comes back, takes the ElseIf branch and
            ' leaves fdSupp False. With no rows, the run is finished.
            If dt.Rows.Count > maxRecords And dt.Rows.Count > 1 Then
                LastToSupp = dt.Rows(dt.Rows.Count - 2).Item("suppcode")
                fdSupp = False
            ElseIf dt.Rows.Count > 0 Then
                LastToSupp = dt.Rows(dt.Rows.Count - 1).Item("suppcode")
                fdSupp = (dt.Rows.Count <= maxRecords)
            Else
                LastToSupp = fromItem
                fdSupp = True
            End If

            yearend = 6
            ' The year-end month defaults to 6 when YearEndMth is blank, zero or non-numeric,
            ' since Val returns 0 for those.
            If Val("" & rec.Item("YearEndMth") & "") > 0 Then yearend = Val("" & rec.Item("YearEndMth") & "")
            ' Months are counted as year*12+month, so gaps across a year boundary are plain
            ' subtraction: for January of year Y, CM is 12Y+1 and CM-1 is 12(Y-1)+12, the prior
            ' December. FirstFromYear is the month after the year-end, e.g. yearend 6 and month 3
            ' give July of the previous year. Only CM feeds the aging below.
            CM = (Year(PbsDate) * 12) + Month(PbsDate)
            CM_Min1 = CM
            If Month(PbsDate) > yearend Then
                FirstFromYear = (Year(PbsDate) * 12) + (yearend + 1)
                CM_Min4 = CM_Min1
                months = FirstFromYear - 12
                CM_Min2 = FirstFromYear - 1
            Else
                FirstFromYear = ((Year(PbsDate) - 1) * 12) + (yearend + 1)
                CM_Min4 = CM_Min1
                months = FirstFromYear - 12
                CM_Min2 = FirstFromYear - 1
            End If

            'Store Supplier end of month balance inclusing the value of the parts in stock at that time
            If NewPeriodYN = True Then
                ' The EOM snapshot covers the same supplier range as this page and runs before the
                ' aging is rewritten. A "!" result is rethrown, so the Catch returns it with a
                ' second "!" in front.
                errormsg = GenerateSupplierEOM(dbLocation, NewPeriodYN, lastSupp, LastToSupp, maxRecords, currDate)
                If Mid(errormsg, 1, 1) = "!" Then
                    Throw New Exception(errormsg)
                End If
            End If


            ' First In database
            bodgetdb2 = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)

            Dim tempCost As Object
            tempCost = New Object
            fdCnt = 0
            x = 0
            currentSuppCode = ""
            criteria = ""
            pi = 0
            current = 0
            thirty = 0
            sixty = 0
            ninety = 0
            total = 0
            onetwenty = 0
            SuppNo = 0
            rows = 0
            start = 0

            suppWatch.Start()

            sql = "Select suppcode,billto,openbal,current,thirtydays,sixtydays,ninetydays,[120days],future,total from supplier"
            ' The supplier range excludes lastSupp (the previous page's last code) and includes
            ' LastToSupp, so consecutive pages neither overlap nor skip codes.
            sql = sql & " where suppcode >'" & Replace(lastSupp, "'", "''") & "' and suppcode <= '" & Replace(LastToSupp, "'", "''") & "'"
            sql = sql & " order by suppcode"
            SuppBal = bodgetdb2.OpenRecordset(sql)

            ' Activated999 picks which pbstrans table is read. Only GI transactions that are
            ' posted, not suspended and still unpaid are loaded, using the Access * wildcard. The
            ' whole page range is loaded once rather than queried per supplier.
            If Activated999 = True Then sql = "Select suppcode,billto,duedate,total,unpaid from pbo.pbstrans " Else sql = "Select suppcode,billto,duedate,total,unpaid from pbs.pbstrans "
            sql = sql & " where billto >'" & Replace(lastSupp, "'", "''") & "' and billto <= '" & Replace(LastToSupp, "'", "''") & "'"
            sql = sql & " and unpaid <>0 and (ID like 'GI*' and suspended = false and dontpost = false)"
            sql = sql & " order by billto"
            paytable = GetPBSData(sql, "Pbstrans", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)

            ' An empty supplier range skips the loop and goes straight to closing the recordset
            ' and database.
            If SuppBal.RecordCount > 0 Then
                SuppBal.MoveFirst()
                ' Sorting the view on BillTo lets Find do a keyed lookup for each supplier instead
                ' of scanning the whole table.
                Dim dv As New DataView(paytable)
                dv.Sort = "BillTo"
                Dim startIdx As Integer = 0
                While Not SuppBal.EOF
                    currentSuppCode = Trim("" & SuppBal.Fields("suppcode").Value & "")
                    ' Buckets are reset per supplier, so a supplier with no open transactions is
                    ' written back with all zeros.
                    current = 0
                    thirty = 0
                    sixty = 0
                    ninety = 0
                    onetwenty = 0
                    total = 0
                    ' Find returns -1 when the supplier has no open transactions. Otherwise the
                    ' loop walks forward while BillTo still equals the code, relying on the sort
                    ' to keep a supplier's rows together.
                    startIdx = dv.Find(currentSuppCode)
                    If startIdx >= 0 Then
                        For pi = startIdx To dv.Count - 1
                            If Trim("" & dv.Item(pi).Item("BillTo") & "") <> currentSuppCode Then Exit For
                            ' Each unpaid amount is bucketed by due month relative to CM. ninety
                            ' is cumulative for every month at or before CM-3, so 120-day amounts
                            ' land in both ninety and onetwenty. The variable total gathers
                            ' amounts due after CM and is written to Future. With CM = 12Y+5: a
                            ' month-3 due date adds to sixty, month 1 adds to ninety and
                            ' onetwenty, and month 7 goes to Future.
                            fdate = dv.Item(pi).Item("DueDate")
                            If (Year(fdate) * 12) + Month(fdate) = CM Then
                                current = current + Val("" & dv.Item(pi).Item("UnPaid") & "")
                            End If
                            If (Year(fdate) * 12) + Month(fdate) = CM - 1 Then
                                thirty = thirty + Val("" & dv.Item(pi).Item("UnPaid") & "")
                            End If
                            If (Year(fdate) * 12) + Month(fdate) = CM - 2 Then
                                sixty = sixty + Val("" & dv.Item(pi).Item("UnPaid") & "")
                            End If
                            If (Year(fdate) * 12) + Month(fdate) <= CM - 3 Then
                                ninety = ninety + Val("" & dv.Item(pi).Item("UnPaid") & "")
                            End If
                            If (Year(fdate) * 12) + Month(fdate) <= CM - 4 Then
                                onetwenty = onetwenty + Val("" & dv.Item(pi).Item("UnPaid") & "")
                            End If
                            If (Year(fdate) * 12) + Month(fdate) > CM Then
                                total = total + Val("" & dv.Item(pi).Item("UnPaid") & "")
                            End If
                        Next
                    End If


                    ' EditRec and UpdateRec wrap the field writes on the current DAO record. Total
                    ' adds current through ninety only, so 120-day amounts already inside ninety
                    ' are not counted twice and future amounts stay out.
                    EditRec(SuppBal)
                    SuppBal.Fields("Current").Value = current
                    SuppBal.Fields("ThirtyDays").Value = thirty
                    SuppBal.Fields("SixtyDays").Value = sixty
                    SuppBal.Fields("NinetyDays").Value = ninety
                    SuppBal.Fields("120Days").Value = onetwenty
                    SuppBal.Fields("Future").Value = total
                    SuppBal.Fields("Total").Value = current + thirty + sixty + ninety
                    UpdateRec(SuppBal)

                    SuppBal.MoveNext()
                    SuppNo = SuppNo + 1
                End While
            End If
            ' Both DAO objects are closed on success; the Catch path releases them through
            ' CloseQuietly instead.
            SuppBal.Close()
            bodgetdb2.Close()


            suppWatch.Stop()



            suppWatch.Stop()
            ' An empty string means the last page is done; otherwise the returned code is where
            ' the next call resumes.
            If fdSupp = True Then LastToSupp = ""
            GenerateSupplierBalances = LastToSupp

        Catch ex As Exception
            ' Errors are logged with the method name and returned with a leading "!", the same
            ' marker used by the date check and the EOM step.
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            GenerateSupplierBalances = "!" & ex.Message
            CloseQuietly(bodgetdb2, SuppBal)
        End Try
    End Function

    ''' <summary>
    ''' Set-based counterpart of GenerateSupplierBalances. It runs the EOM step, zeroes the page's
    ''' aging columns, then fills them from grouped Jet SQL through pbssql.tmpSupplier, with the
    ''' same paging and return values.
    ''' </summary>
    Public Function GenerateSupplierBalancesSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim sql, SuppSql As String
        Dim rec As DataRow
        Dim SuppBal As DataTable
        Dim suppWatch, watch As Stopwatch
        Dim fdSupp, Activated999 As Boolean
        Dim yearend As Integer
        Dim PbsDate As Date
        Dim CM, CM_Min1, CM_Min2, CM_Min4, months As Integer
        Dim FirstFromYear As Integer
        Dim fromSupp As String
        Dim LastToSupp As String
        Dim errormsg As String
        Try
            sql = ""
            watch = New Stopwatch()
            SuppSql = ""
            fromSupp = ""
            LastToSupp = ""
            fdSupp = False

            If NewPeriodYN = True Then
                ' Unlike the DAO version, the EOM step runs before the period date is read. It
                ' receives the raw fromItem and toItem rather than the computed page range.
                errormsg = GenerateSupplierEOMSQL(dbLocation, NewPeriodYN, fromItem, toItem, maxRecords, currDate)
                If Mid(errormsg, 1, 1) = "!" Then
                    Throw New Exception(errormsg)
                End If
            End If

            rec = GetPBSData("Select pbsdate, activated999,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            PbsDate = rec.Item("PbsDate")
            If NewPeriodYN = True Then
                Dim NewDate As Date
                NewDate = DateAdd(DateInterval.Month, 1, PbsDate)
                PbsDate = CDate(NewDate.ToString("01/MMM/yyyy"))
            End If
            If currDate > "" Then
                If IsDate(currDate) Then
                    PbsDate = CDate(currDate)
                Else
                    GenerateSupplierBalancesSQL = "! Incorrect date format: " & currDate
                    Exit Try
                End If
            End If
            Activated999 = rec.Item("Activated999")
            suppWatch = New Stopwatch()
            suppWatch.Start()

            ' Same page-size probe as the DAO version: maxRecords+1 codes are fetched, and the
            ' extra one only signals that more remain.
            SuppSql = "select top " & Str(maxRecords + 1) & " SuppCode from Supplier where SuppCode > '" & Replace(fromItem, "'", "''") & "' order by SuppCode"
            SuppBal = GetPBSData(SuppSql, "Supplier", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            fromSupp = fromItem
            If SuppBal.Rows.Count > maxRecords And SuppBal.Rows.Count > 1 Then
                LastToSupp = SuppBal.Rows(SuppBal.Rows.Count - 2).Item("SuppCode")
                fdSupp = False
            ElseIf SuppBal.Rows.Count > 0 Then
                LastToSupp = SuppBal.Rows(SuppBal.Rows.Count - 1).Item("SuppCode")
                fdSupp = (SuppBal.Rows.Count <= maxRecords)
            Else
                LastToSupp = fromItem
                fdSupp = True
            End If
            suppWatch.Stop()


            'First get all the SQL Data
            watch.Start()
            ' A copy of pbzsql.mdb becomes pbssql.mdb, the file holding tmpSupplier for the insert
            ' below. If the copy fails, errorMessage is returned.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                GenerateSupplierBalancesSQL = errorMessage
                Exit Try
            End If


            ' Zero the page first, because the later join update only reaches suppliers with open
            ' transactions; the rest must end with zero balances. This range includes fromSupp
            ' itself, while the DAO version starts after it.
            sql = "update Supplier set current =0,thirtydays=0, sixtydays=0,ninetydays=0,[120days]=0,total=0,future=0"
            sql = sql & " where SuppCode >='" & Replace(fromSupp, "'", "''") & "' and SuppCode <='" & Replace(LastToSupp, "'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                GenerateSupplierBalancesSQL = errorMessage
                Exit Try
            End If

            yearend = 6
            If Val("" & rec.Item("YearEndMth") & "") > 0 Then yearend = Val("" & rec.Item("YearEndMth") & "")
            ' CM uses the same year*12+month index as the DAO version. The year-end values are
            ' derived the same way, but only CM reaches the SQL.
            CM = (Year(PbsDate) * 12) + Month(PbsDate)
            CM_Min1 = CM
            If Month(PbsDate) > yearend Then
                FirstFromYear = (Year(PbsDate) * 12) + (yearend + 1)
                CM_Min4 = CM_Min1
                months = FirstFromYear - 12
                CM_Min2 = FirstFromYear - 1
            Else
                FirstFromYear = ((Year(PbsDate) - 1) * 12) + (yearend + 1)
                CM_Min4 = CM_Min1
                months = FirstFromYear - 12
                CM_Min2 = FirstFromYear - 1
            End If

            ' Grouping by billto gives one row per supplier with the same buckets as the DAO loop,
            ' using month+year*12 inside IIf. Here total sums everything due up to CM, which
            ' equals current+thirty+sixty+ninety, and future sums everything after CM.
            sql = " INSERT INTO [pbssql].tmpSupplier SELECT  billto AS SuppCode,"
            sql = sql & " sum( iif(month(duedate)+year(duedate)*12= " & CM & ",unpaid,0)) AS [current] "
            sql = sql & ", sum( iif(month(duedate)+year(duedate)*12= " & CM - 1 & ",unpaid,0)) AS thirtydays "
            sql = sql & ", sum( iif(month(duedate)+year(duedate)*12= " & CM - 2 & ",unpaid,0)) AS sixtydays "
            sql = sql & ", sum( iif(month(duedate)+year(duedate)*12<= " & CM - 3 & ",unpaid,0)) AS ninetydays "
            sql = sql & ", sum( iif(month(duedate)+year(duedate)*12<= " & CM - 4 & ",unpaid,0)) AS [120days] "
            sql = sql & ", sum( iif(month(duedate)+year(duedate)*12<= " & CM & ",unpaid,0)) AS total "
            sql = sql & ", sum( iif(month(duedate)+year(duedate)*12> " & CM & ",unpaid,0)) AS future "
            ' not isnull(unpaid) keeps null amounts out of the sums; the other filters match the
            ' DAO version.
            If Activated999 = True Then
                sql = sql & " from pbo.pbstrans where id like 'GI*' and dontpost=false and suspended=false and (unpaid<>0 and not isnull(unpaid)) "
            Else
                sql = sql & " from pbs.pbstrans where id like 'GI*' and dontpost=false and suspended=false and (unpaid<>0 and not isnull(unpaid)) "
            End If
            ' BillTo bounds include both ends, matching the zeroing update.
            sql = sql & " and pbstrans.BillTo >='" & Replace(fromSupp, "'", "''") & "' and pbstrans.BillTo <='" & Replace(LastToSupp, "'", "''") & "'"
            sql = sql & "GROUP BY pbstrans.billto"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                GenerateSupplierBalancesSQL = errorMessage
                Exit Try
            End If

            ' The inner join copies the grouped totals onto Supplier, so only suppliers present in
            ' tmpSupplier change. The SuppCode bounds keep the update inside this page.
            sql = "UPDATE Supplier INNER JOIN [pbssql].tmpSupplier ON Supplier.SuppCode=tmpSupplier.SuppCode "
            sql = sql & " set Supplier.[current]=tmpSupplier.[current]"
            sql = sql & ", Supplier.thirtydays=tmpSupplier.thirtydays"
            sql = sql & ", Supplier.sixtydays=tmpSupplier.sixtydays"
            sql = sql & ", Supplier.ninetydays=tmpSupplier.ninetydays"
            sql = sql & ", Supplier.[120days]=tmpSupplier.[120days]"
            sql = sql & ", Supplier.total=tmpSupplier.total"
            sql = sql & ", Supplier.future=tmpSupplier.future"
            sql = sql & " where Supplier.SuppCode >='" & Replace(fromSupp, "'", "''") & "' and Supplier.SuppCode <='" & Replace(LastToSupp, "'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                GenerateSupplierBalancesSQL = errorMessage
                Exit Try
            End If

            watch.Stop()
            ' The return works as in the DAO version: "" when the table end was reached, otherwise
            ' the last code of the page.
            If fdSupp = True Then LastToSupp = ""
            GenerateSupplierBalancesSQL = LastToSupp
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' Failures are logged and returned with a leading "!".
            GenerateSupplierBalancesSQL = "!" & ex.Message
        End Try
    End Function



#End Region

End Class
