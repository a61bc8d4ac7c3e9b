' Recomputes the per-part, per-area statistics held in ProdCsgn for one batch of parts:
' month-to-date, year-to-date and last-year totals, the last three months' sales, rolling sales
' averages and stock value. It reads the period date and flags from info/businfo and turns months
' into period numbers (year*12+month). It then fixes the part range, either as given or by walking
' the Product table up to maxRecords, and on a new period first runs GenerateProdCsgnEOM over that
' range. Graph history for the range is loaded once into a DataView, and each ProdCsgn row is
' rewritten through EditRec/UpdateRec. The result is the last part handled, "" when Product ran
' out, or a message starting with "!" on failure.
Imports System.Security
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Partial Public Class GenerateStatistics

    ''' <summary>
    ''' When toItem is empty, fromItem is exclusive: the batch starts at the first part after it, so
    ''' a returned part can be passed back as fromItem to go on. currDate, when given, replaces the
    ''' period date read from info.
    ''' </summary>
    Public Function GenerateProductAreaStatistics(ByVal dbLocation As String,
                                            ByVal NewPeriodYN As Boolean,
                                            Optional ByVal fromItem As String = "",
                                            Optional ByVal toItem As String = "",
                                            Optional ByVal maxRecords As Integer = 0,
                                            Optional ByVal currDate As String = "",
                                            Optional ByVal stat24 As Boolean = False,
                                            Optional ByVal rebuildGraphs As Boolean = False) As String
        ' Graphs are rebuilt before any statistics, using the raw fromItem/toItem rather than the
        ' range resolved below.
        If rebuildGraphs Then GenerateProductAreaGraphs(dbLocation, fromItem, toItem, maxRecords, "")

        Dim idx As Integer = 0
        Dim insertSql As String = ""
        Dim sql As String = ""
        Dim sql2 As String = ""
        Dim fromPart As String = ""
        Dim toPart As String = ""
        Dim tmp As String
        Dim act As Boolean
        Dim insufficient As Boolean = False
        Dim cls As Boolean = False
        Dim consol As Boolean = False
        Dim needsUsage As Boolean = False
        Dim db As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim rsStock As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try

            Dim sw As New Stopwatch
            sw.Start()
            ' A single row is read from info and businfo together; if the query yields no rows,
            ' Rows(0) throws and the function returns "!" plus the message.
            Dim row As DataRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth" &
                                            " from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            Dim currPeriodPbsDate As Date = row("PbsDate")
            If NewPeriodYN Then
                ' A new period moves to the first day of the following month, e.g. a date in month
                ' 3 becomes day 1 of month 4 of the same year.
                Dim prior As Date = DateAdd(DateInterval.Month, 1, currPeriodPbsDate)
                currPeriodPbsDate = CDate(prior.ToString("01/MMM/yyyy"))
            End If
            ' The string comparison is true for any non-empty currDate, which then overrides both
            ' PbsDate and the new-period shift; an unparsable value returns before anything is
            ' written.
            If currDate > "" Then
                If IsDate(currDate) Then
                    currPeriodPbsDate = CDate(currDate)
                Else
                    tmp = "! Incorrect date format: " & currDate
                    Return tmp
                End If
            End If
            act = row("Activated999")
            cls = row("CsgnYN")
            consol = row("ConsolidateMinMax")
            needsUsage = row("SalesIncludeUsage")

            Dim infoYMth As Integer = 6
            ' A blank or zero year-end month falls back to 6.
            If Val(row("YearEndMth") & "") > 0 Then infoYMth = Val(row("YearEndMth") & "")

            ' Periods are single integers so that month windows can cross year boundaries, e.g.
            ' month 1 of year Y is Y*12+1, and one less is month 12 of Y-1.
            Dim toCurrentPeriod As Integer = (Year(currPeriodPbsDate) * 12) + Month(currPeriodPbsDate)
            Dim current As Integer = toCurrentPeriod
            Dim toYearStartPeriod As Integer
            Dim to3MonthPeriod As Integer
            Dim fromPeriod As Integer
            Dim toPeriod As Integer
            ' With year-end month 6, current month 9 of year Y gives a year start of Y*12+7, and
            ' last year spans (Y-1)*12+7 to Y*12+6. Current month 3 of Y gives a start of
            ' (Y-1)*12+7. In both cases YTD runs from the month after year end through the current
            ' month, and LY is the twelve months before that.
            If Month(currPeriodPbsDate) > infoYMth Then
                toYearStartPeriod = (Year(currPeriodPbsDate) * 12) + (infoYMth + 1)
                to3MonthPeriod = current
                fromPeriod = toYearStartPeriod - 12
                toPeriod = toYearStartPeriod - 1
            Else
                toYearStartPeriod = ((Year(currPeriodPbsDate) - 1) * 12) + (infoYMth + 1)
                to3MonthPeriod = current
                fromPeriod = toYearStartPeriod - 12
                toPeriod = toYearStartPeriod - 1
            End If


            ' With no toItem, the range is found by walking Product in Part index order.
            If toItem = "" Then
                db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
                rs = db.OpenTable("Product")
                rs.Index = "Part"
                If fromItem > "" Then
                    ' If Seek lands exactly on fromItem, it steps past it to keep fromItem
                    ' exclusive. If that runs off the end, MoveLast returns to the last part, so
                    ' the range is that part again.
                    rs.Seek(">=", fromItem)
                    If fromItem = rs.Fields("Part").Value & "" Then
                        If Not rs.EOF Then rs.MoveNext()
                        If rs.EOF Then rs.MoveLast(0)
                    End If
                    fromPart = rs.Fields("Part").Value & ""
                Else
                    rs.MoveFirst()
                    fromPart = rs.Fields("Part").Value & ""
                End If
                ' toPart is taken before the count check, so the record that trips the limit is
                ' still included. maxRecords 2 covers three parts, and the default 0 covers one.
                Dim cnt As Integer = 0
                Do Until rs.EOF
                    toPart = rs.Fields("Part").Value & ""
                    cnt += 1
                    If cnt > maxRecords Then Exit Do
                    rs.MoveNext()
                Loop
                ' Stepping past toPart shows whether any part follows it. If the loop already hit
                ' EOF, ranOut is simply true.
                If Not rs.EOF Then rs.MoveNext()
                Dim ranOut As Boolean = rs.EOF
                ' This connection is closed here; a new one is opened after the end-of-month step.
                rs.Close()
                db.Close()
                ' No part after toPart means the table ran out, so this batch is the last
                ' and the function returns "".
                If ranOut Then
                    insufficient = True
                Else
                    insufficient = False
                End If
            Else
                fromPart = fromItem
                toPart = toItem
            End If

            If NewPeriodYN Then
                ' End-of-month processing runs on the resolved range before recomputing. A "!"
                ' reply is rethrown so it comes back through the Catch with its text.
                sql2 = GenerateProdCsgnEOM(dbLocation, NewPeriodYN, fromPart, toPart, maxRecords, currDate)
                If Mid(sql2, 1, 1) = "!" Then Throw New Exception(sql2)
            End If

            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            sw.Stop()
            Dim cnt2 As Integer = 0
            Dim delCnt As Integer = 0
            Dim part As String = ""
            Dim prev As String = ""
            Dim i As Integer = 0
            Dim cnt1 As Integer = 0
            Dim area As String

            Dim CalSalesMtd As Double = 0
            Dim CalSalesYtd As Double = 0
            Dim CalSalesLy As Double = 0
            Dim CalSalesValMtd As Double = 0
            Dim CalSalesValYtd As Double = 0
            Dim CalSalesValLy As Double = 0
            Dim CalPurMtd As Double = 0
            Dim CalPurYtd As Double = 0
            Dim CalPurLy As Double = 0
            Dim CalPurValMtd As Double = 0
            Dim CalPurValYtd As Double = 0
            Dim CalPurValLy As Double = 0
            Dim CalProfValMtd As Double = 0
            Dim CalProfValYtd As Double = 0
            Dim CalProfValLy As Double = 0
            Dim CalUsageMtd As Double = 0
            Dim CalUsageYtd As Double = 0
            Dim CalUsageLy As Double = 0
            Dim CalPctProfMtd As Double = 0
            Dim CalPctProfYtd As Double = 0
            Dim CalPctProfLY As Double = 0

            Dim mth As Integer = 0
            Dim yr As Integer = 0

            Dim cSalesM1 As Double = 0
            Dim cSalesM2 As Double = 0
            Dim cSalesM3 As Double = 0

            Dim CalcSaleQty3Month As Double = 0
            Dim CalcSaleQty6Month As Double = 0
            Dim CalcSaleQty9Month As Double = 0
            Dim CalcSaleQty12Month As Double = 0

            Dim foundMth As Boolean = False

            sw.Start()
            '----StkQty
            rsStock = db.OpenRecordset("Product")
            rsStock.Index = "Part"
            '-------------------------------
            'delete all prodcsgn for INTERSECT
            If fromPart = "" Then
                ' These deletes run only when the resolved range begins with an empty part value,
                ' and they happen before the range query below.
                sql = "Delete * from ProdCsgn where part like '\*' "
                UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "")

                sql = "Delete * from ProdGrph where part like '\*' "
                UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "")
                sw.Stop()
            End If

            sw.Start()
            Dim s As String = "prodcsgn.Part, prodcsgn.area" & _
               ",SalQtyMtd,UseQtyMtd,SalValMtd,PurQtyMtd,PurValMtd,PftValMtd,PftPcMtd" & _
               ",SalQtyYtd,UseQtyYtd,SalValYtd,PurQtyYtd,PurValYtd,PftValYtd,PftPcYtd" & _
               ",SalQtyLy,UseQtyLy,SalValLy,PurQtyLy,PurValLy,PftValLy,PftPcLy" & _
               ",aveSale,Ave3Month,ave6Month,ave9Month,ave12Month,salQtyM1,salQtyM2,salQtyM3" & _
               ",InStkQty,InStkVal,SuppCsgnQty,MinLvlQty,MaxLvlQty,CustOrdQty,SuppOrdQty,BkOrdQty,JCOrdQty"
            sql = "Select " & s & " from prodcsgn"

            ' Both bounds are inclusive, and quotes are doubled so part codes containing an
            ' apostrophe still form valid SQL. Rows are ordered by part, then area.
            sql = sql & " where prodcsgn.part >='" & Replace(fromPart, "'", "''") & "' and prodcsgn.part <= '" & Replace(toPart, "'", "''") & "' " & _
                " order by prodcsgn.part,prodcsgn.area"

            rs = db.OpenRecordset(sql)

            sw.Stop()
            sw.Start()

            '-------------------------------------------------------------------------------------------
            sql = "Select csgngrph.Part, csgngrph.area, [Month],[Year], SalesQty,UsageQty,SalesVal,PurchQty,PurchVal,ProfitVal"
            sql = sql & " from csgngrph inner join prodcsgn on (prodcsgn.part= csgngrph.part and prodcsgn.area = csgngrph.area) "
            ' The inner join keeps only history for part/area pairs present in ProdCsgn. The year
            ' floor of two years back still covers the earliest last-year month, which is at least
            ' year Y-2.
            sql = sql & " where csgngrph.part >='" & Replace(fromPart, "'", "''") & "' and csgngrph.part <= '" & Replace(toPart, "'", "''") & "' and [year] >= " & (Year(currPeriodPbsDate) - 2)
            sql = sql & " and (SalesQty is not null or UsageQty is not null or PurchQty is not null)"
            sql = sql & " order by csgngrph.part, csgngrph.area"

            ' All history for the batch is read once into memory instead of being queried per row.
            Dim dtProdGrph As DataTable = GetPBSData(sql, "prodgrph", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
            '-------------------------------------------------------------------------------------------
            sw.Stop()
            sw.Start()

            area = ""
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Dim dv As New DataView(dtProdGrph)
                ' The view is sorted on Part alone. Rows are found by part, and area is checked
                ' row by row inside the scan.
                dv.Sort = "Part"
                Dim dvIdx As Integer = 0

                Do Until rs.EOF

                    part = Trim(rs.Fields("Part").Value & "")
                    area = Trim(rs.Fields("Area").Value & "")
                    ' Every total is reset per ProdCsgn row so nothing carries over between
                    ' part/area pairs.
                    CalSalesMtd = 0
                    CalUsageMtd = 0
                    CalSalesValMtd = 0
                    CalPurMtd = 0
                    CalPurValMtd = 0
                    CalProfValMtd = 0
                    CalPctProfMtd = 0
                    CalSalesYtd = 0
                    CalUsageYtd = 0
                    CalSalesValYtd = 0
                    CalPurYtd = 0
                    CalPurValYtd = 0
                    CalProfValYtd = 0
                    CalPctProfYtd = 0
                    CalSalesLy = 0
                    CalUsageLy = 0
                    CalSalesValLy = 0
                    CalPurLy = 0
                    CalPurValLy = 0
                    CalProfValLy = 0
                    CalPctProfLY = 0
                    cSalesM1 = 0
                    cSalesM2 = 0
                    cSalesM3 = 0
                    CalcSaleQty3Month = 0
                    CalcSaleQty6Month = 0
                    CalcSaleQty9Month = 0
                    CalcSaleQty12Month = 0
                    foundMth = False


                    dvIdx = dv.Find(part)
                    If dvIdx >= 0 Then
                        foundMth = True


                        ' The scan runs forward from the found row and stops at the first row of a
                        ' different part.
                        For i = dvIdx To dv.Count - 1

                            If (Trim(dv(i)("Part") & "") <> part) Then Exit For

                            mth = dv(i)("Month")
                            yr = dv(i)("Year")
                            ' Rows for other areas of the same part are passed over.
                            If (Trim(dv(i)("Area") & "") = Trim(rs.Fields("Area").Value & "")) Then

                                If (yr * 12) + mth = toCurrentPeriod Then
                                    CalSalesMtd = CalSalesMtd + Val(dv(i)("SalesQty") & "")
                                    CalUsageMtd = CalUsageMtd + Val(dv(i)("UsageQty") & "")
                                    CalSalesValMtd = CalSalesValMtd + Val(dv(i)("SalesVal") & "")
                                    CalPurMtd = CalPurMtd + Val(dv(i)("PurchQty") & "")
                                    CalPurValMtd = CalPurValMtd + Val(dv(i)("PurchVal") & "")
                                    CalProfValMtd = CalProfValMtd + Val(dv(i)("ProfitVal") & "")
                                    ' The percentage is recalculated after each addition, so it
                                    ' ends as total profit over total sales value, e.g. 25 over
                                    ' 200 gives 12.5. A zero sales value gives 0 rather than a
                                    ' division error.
                                    If CalSalesValMtd <> 0 Then
                                        CalPctProfMtd = CalProfValMtd * 100 / CalSalesValMtd
                                    Else
                                        CalPctProfMtd = 0
                                    End If
                                End If

                                ' to3MonthPeriod equals the current period, so this window
                                ' includes the current month.
                                If (yr * 12) + mth >= toYearStartPeriod And (yr * 12) + mth <= to3MonthPeriod Then
                                    CalSalesYtd = CalSalesYtd + Val(dv(i)("SalesQty") & "")
                                    CalUsageYtd = CalUsageYtd + Val(dv(i)("UsageQty") & "")
                                    CalSalesValYtd = CalSalesValYtd + Val(dv(i)("SalesVal") & "")
                                    CalPurYtd = CalPurYtd + Val(dv(i)("PurchQty") & "")
                                    CalPurValYtd = CalPurValYtd + Val(dv(i)("PurchVal") & "")
                                    CalProfValYtd = CalProfValYtd + Val(dv(i)("ProfitVal") & "")
                                    If CalSalesValYtd <> 0 Then
                                        CalPctProfYtd = CalProfValYtd * 100 / CalSalesValYtd
                                    Else
                                        CalPctProfYtd = 0
                                    End If
                                End If


                                If (yr * 12) + mth >= fromPeriod And (yr * 12) + mth <= toPeriod Then
                                    CalSalesLy = CalSalesLy + Val(dv(i)("SalesQty") & "")
                                    CalUsageLy = CalUsageLy + Val(dv(i)("UsageQty") & "")
                                    CalSalesValLy = CalSalesValLy + Val(dv(i)("SalesVal") & "")
                                    CalPurLy = CalPurLy + Val(dv(i)("PurchQty") & "")
                                    CalPurValLy = CalPurValLy + Val(dv(i)("PurchVal") & "")
                                    CalProfValLy = CalProfValLy + Val(dv(i)("ProfitVal") & "")

                                    If CalSalesValLy <> 0 Then
                                        CalPctProfLY = CalProfValLy * 100 / CalSalesValLy
                                    Else
                                        CalPctProfLY = 0
                                    End If
                                End If

                                ' M1 to M3 are the one, two and three months before the current
                                ' month. These are assignments, so the last matching history row
                                ' wins.
                                If (yr * 12) + mth = toCurrentPeriod - 1 Then cSalesM1 = Val(dv(i)("SalesQty") & "")
                                If (yr * 12) + mth = toCurrentPeriod - 2 Then cSalesM2 = Val(dv(i)("SalesQty") & "")
                                If (yr * 12) + mth = toCurrentPeriod - 3 Then cSalesM3 = Val(dv(i)("SalesQty") & "")
                                ' The rolling windows exclude the current month: for current
                                ' period P, the 3-month window is P-3 to P-1.
                                If (((yr * 12) + mth) >= toCurrentPeriod - 3) And (((yr * 12) + mth) < toCurrentPeriod) Then CalcSaleQty3Month = CalcSaleQty3Month + Val(dv(i)("SalesQty") & "")
                                If (((yr * 12) + mth) >= toCurrentPeriod - 6) And (((yr * 12) + mth) < toCurrentPeriod) Then CalcSaleQty6Month = CalcSaleQty6Month + Val(dv(i)("SalesQty") & "")
                                If (((yr * 12) + mth) >= toCurrentPeriod - 9) And (((yr * 12) + mth) < toCurrentPeriod) Then CalcSaleQty9Month = CalcSaleQty9Month + Val(dv(i)("SalesQty") & "")
                                If (((yr * 12) + mth) >= toCurrentPeriod - 12) And (((yr * 12) + mth) < toCurrentPeriod) Then CalcSaleQty12Month = CalcSaleQty12Month + Val(dv(i)("SalesQty") & "")

                            End If

                        Next

                    End If

                    EditRec(rs)
                    rs.Fields("SalQtyMTD").Value = CalSalesMtd
                    rs.Fields("UseQtyMTD").Value = CalUsageMtd
                    rs.Fields("SalValMTD").Value = CalSalesValMtd
                    rs.Fields("PurQtyMTD").Value = CalPurMtd
                    rs.Fields("PurValMTD").Value = CalPurValMtd
                    rs.Fields("PftValMTD").Value = CalProfValMtd
                    rs.Fields("PftPcMTD").Value = CalPctProfMtd

                    rs.Fields("SalQtyYTD").Value = CalSalesYtd
                    rs.Fields("UseQtyYTD").Value = CalUsageYtd
                    rs.Fields("SalValYTD").Value = CalSalesValYtd
                    rs.Fields("PurQtyYTD").Value = CalPurYtd
                    rs.Fields("PurValYTD").Value = CalPurValYtd
                    rs.Fields("PftValYTD").Value = CalProfValYtd
                    rs.Fields("PftPcYTD").Value = CalPctProfYtd

                    rs.Fields("SalQtyLY").Value = CalSalesLy
                    rs.Fields("UseQtyLY").Value = CalUsageLy
                    rs.Fields("SalValLY").Value = CalSalesValLy
                    rs.Fields("PurQtyLY").Value = CalPurLy
                    rs.Fields("PurValLY").Value = CalPurValLy
                    rs.Fields("PftValLY").Value = CalProfValLy
                    rs.Fields("PftPcLY").Value = CalPctProfLY

                    rs.Fields("SalQtyM1").Value = cSalesM1
                    rs.Fields("SalQtyM2").Value = cSalesM2
                    rs.Fields("SalQtyM3").Value = cSalesM3

                    '----average Sales
                    rs.Fields("AveSale").Value = CalcSaleQty12Month / 12
                    rs.Fields("Ave3Month").Value = CalcSaleQty3Month / 3
                    rs.Fields("Ave6Month").Value = CalcSaleQty6Month / 6
                    rs.Fields("Ave9Month").Value = CalcSaleQty9Month / 9
                    rs.Fields("Ave12Month").Value = CalcSaleQty12Month / 12

                    '----StkQty
                    rsStock.Seek("=", rs.Fields("Part").Value & "")
                    If Not rsStock.NoMatch Then
                        If rsStock.Fields("ZeroStock").Value = True Then rs.Fields("InStkQty").Value = 0
                        rs.Fields("InStkVal").Value = Val(rs.Fields("InStkQty").Value & "") * Val(rsStock.Fields("AveCost").Value & "")
                    Else
                        rs.Fields("InStkVal").Value = 0
                    End If

                    ' This commits the edit that EditRec began before the field assignments.
                    UpdateRec(rs)
                    rs.MoveNext()
                    cnt1 = cnt1 + 1
                    If cnt1 Mod 100 = 0 Then
                        cnt1 = cnt1
                    End If


                Loop

            End If
            ' The recordsets are closed before their database.
            rsStock.Close()
            rs.Close()
            db.Close()
            sw.Stop()

            If insufficient Then toPart = ""

            ' Otherwise the last part of the batch is returned.
            tmp = toPart

        Catch ex As Exception
            ' Errors are logged under this method's name and returned with a "!" prefix.
            ' CloseQuietly releases whichever of the database and recordsets were left open.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            tmp = "!" & ex.Message
            CloseQuietly(db, rsStock, rs)
        End Try
        Return tmp
    End Function

End Class
