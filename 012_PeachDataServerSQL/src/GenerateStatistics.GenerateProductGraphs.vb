' Rebuilds the ProdGrph monthly product statistics for a range of parts over the 24 months that
' end with the system date's month. Settings come from one SQL row. The part range comes either
' from the caller or from a walk of the Access Product table. For each month the stock
' transactions in range are read once and that month's ProdGrph totals are zeroed. Each part's
' totals are then summed from a sorted view and written back through a DAO recordset. The return
' value is the part to resume from, an empty string when the walk reached the table's end, or a
' message starting with "!" on failure.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports pbs.statistics
Imports GemBox.Spreadsheet

Partial Public Class GenerateStatistics
    ''' <summary>
    ''' A non-empty toItem fixes the range directly and the function then returns toItem; maxRecords
    ''' and the table walk are used only when toItem is empty.
    ''' </summary>
    Public Function GenerateProductGraphs(ByVal dbLocation As String, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal fromDate As String = "") As String
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim rs, rs2 As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim cmd As String = ""
        Dim ReportFromProductItem As String = ""
        Dim ReportToProductItem As String = ""
        Dim Finished As Boolean = False
        Dim Last As Boolean = False
        Dim RunningTotal As Integer = 0
        Dim LastEntry As String = ""
        Dim tmr As New Stopwatch()
        tmr.Start()
        ' Turns ^ back into & and ` back into < in both bounds before they are used as part
        ' numbers.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        Try
            ' Only the first row is read; these settings choose the table schema, how JC and TI
            ' transactions count, and the final month of the graphs.
            Dim rw As DataRow = sqldb.getData("Select pbsdate, activated999,CsgnYN,IndustryStyle ,TIUsage from info,pbsinfo,businfo", "").Tables(0).Rows(0)
            Dim PbsDate As Date = rw.Item("PbsDate")
            Dim Activated999 As Boolean = rw.Item("Activated999")
            Dim style As String = Trim(rw.Item("IndustryStyle") & "")
            Dim TimeStockUsed As Boolean = rw.Item("TIUsage")

            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            ' With no upper bound, the range is found by walking the Part index from fromItem.
            If toItem = "" Then
                rs = db.OpenTable("Product")
                rs.Index = "Part"
                If fromItem > "" Then
                    rs.Seek(">=", fromItem)
                    ' An exact hit on fromItem moves one part on, so fromItem starts the range
                    ' only when it is the last part in the table.
                    If fromItem = rs("Part").Value & "" Then
                        If Not rs.EOF Then
                            rs.MoveNext()
                        End If
                        If rs.EOF Then rs.MoveLast()
                    End If
                    ReportFromProductItem = rs("Part").Value & ""
                Else
                    rs.MoveFirst()
                    ReportFromProductItem = rs("Part").Value & ""
                End If

                Dim cnt3 As Integer = 0
                ' Worked example: with maxRecords 2, the first part counts 1 and the second counts
                ' 2. The third is set as the end and the loop stops at count 3, so the range spans
                ' maxRecords + 1 parts.
                Do While Not rs.EOF
                    ReportToProductItem = rs("Part").Value & ""
                    cnt3 += 1
                    If cnt3 > maxRecords Then Exit Do
                    rs.MoveNext()
                Loop
                rs.Close()
                ' Finished is set only when the table ran out with fewer than maxRecords parts
                ' counted; it makes the function return an empty string.
                If cnt3 < maxRecords Then Finished = True Else Finished = False
            Else
                ReportFromProductItem = fromItem
                ReportToProductItem = toItem
            End If

            ' Single quotes are doubled so the bounds can sit inside SQL string literals.
            Dim SqlFromItem As String = Replace(ReportFromProductItem, "'", "''")
            Dim SqlToItem As String = Replace(ReportToProductItem, "'", "''")

            Dim cnt As Integer = 0, TblCnt As Integer = 0, LastPart As String = "", NextPart As String = ""
            Dim tptr As Integer = 0
            Dim SalesQty As Double = 0
            Dim SalesVal As Double = 0
            Dim ProfitVal As Double = 0
            Dim UsageQty As Double = 0
            Dim PurchVal As Double = 0
            Dim PurchQty As Double = 0
            Dim FirstDay As Integer = 0
            Dim LastDay As Integer = 0
            Dim LastEntryPeachMech As Integer = 0
            tmr.Start()
            rs2 = db.OpenRecordset("ProdGrph")
            rs2.Index = "part"

            cmd = "Select product.part from product"
            cmd &= " where product.part >= '" & SqlFromItem & "' and product.part <= '" & SqlToItem & "'"
            cmd &= " order by product.part"
            ' The ordered parts in range; only these parts are written to ProdGrph.
            Dim dt As DataTable = sqldb.getData(cmd, "").Tables(0)

            Dim CurrentDateOffset As Integer = 0
            For CurrentDateOffset = 1 To 24  '2 years graphs
                Dim StartDateOrig As String
                ' Offset 1 is 23 months before PbsDate's month and offset 24 is PbsDate's own
                ' month. Rebuilding the date from a day-01 string moves it to the first of that
                ' month.
                Dim StartDate As Date = DateAdd(DateInterval.Month, -24 + CurrentDateOffset, PbsDate)
                StartDateOrig = "01/" & MonthName(Month(StartDate)) & "/" & Year(StartDate)
                StartDate = CDate(StartDateOrig)
                Dim EndDate As Date = DateAdd(DateInterval.Month, 1, StartDate)
                ' The first of the next month less one day gives the month's last day, so a 1
                ' February start ends on 28 or 29 February.
                EndDate = DateAdd(DateInterval.Day, -1, EndDate)
                Dim EndDateOrig As String = EndDate.ToString("dd/MMM/yyyy")
                Dim CurrentMonth As Integer = Month(StartDate)
                Dim CurrentYear As Integer = Year(StartDate)

                'get sales info
                If Activated999 Then
                    ' Activated999 only decides whether stktrans is qualified with pbo.
                    cmd = "Select part,reference,duedate,trntype,ord,supp,price,pretaxprice,nett,profit,cost,enteredfrom from pbo.stktrans "
                Else
                    cmd = "Select part,reference,duedate,trntype,ord,supp,price,pretaxprice,nett,profit,cost,enteredfrom from stktrans "
                End If
                cmd &= " where part >='" & SqlFromItem & "' and part <= '" & SqlToItem & "'"
                ' Dates go in as day/month-name/year text inside # delimiters, and both ends of
                ' the month are included.
                cmd &= " and duedate>=#" & StartDateOrig & "# and duedate <=#" & EndDateOrig & "#"
                cmd &= " and suspended=false"
                Dim dt2 As DataTable = sqldb.getData(cmd, "").Tables(0)

                ' Zeroing first clears this month for every part in range, so a part with no
                ' transactions this month keeps no totals from an earlier run.
                Dim updCmd As String = "Update ProdGrph set SalesQty=0,UsageQty=0,SalesVal=0,ProfitVal=0,PurchQty=0,PurchVal=0"
                updCmd &= " where ProdGrph.year=" & CurrentYear & " And ProdGrph.month=" & CurrentMonth
                updCmd &= " and part >='" & SqlFromItem & "' and part <= '" & SqlToItem & "'"
                db.Execute(updCmd)

                Dim dv As New DataView(dt2)
                ' Sorting by Part lets Find locate a part and lets the loop below read that part's
                ' rows as one run.
                dv.Sort = "Part"
                Dim cnt2 As Integer = 0
                Dim x As Integer = 0
                'first update prodgrph table
                For x = 0 To dt.Rows.Count - 1
                    LastPart = Trim(dt.Rows(x)("part") & "")
                    UsageQty = 0
                    SalesVal = 0
                    SalesQty = 0
                    PurchQty = 0
                    PurchVal = 0
                    ProfitVal = 0
                    ' Find returns -1 when the part has no transactions this month; nothing is
                    ' then summed or written for it.
                    cnt2 = dv.Find(LastPart)

                    If cnt2 >= 0 Then
                        ' The loop stops at the first row of a different part, and Val turns empty
                        ' fields into 0.
                        For cnt = cnt2 To dv.Count - 1
                            NextPart = Trim(dv(cnt)("Part") & "")
                            If NextPart <> LastPart Then Exit For
                            If Trim(dv(cnt)("TrnType") & "") = "IE" Then
                                SalesQty += Val(dv(cnt)("Supp") & "")
                                ' Value is pre-tax unit price times supplied quantity, e.g. price
                                ' 2.5 and Supp 4 add 10.
                                SalesVal += (Val(dv(cnt)("PreTaxPrice") & "") * Val(dv(cnt)("Supp") & ""))
                                ProfitVal += Val(dv(cnt)("Profit") & "")
                            End If
                            If Trim(dv(cnt)("TrnType") & "") = "GI" Then
                                PurchQty += Val(dv(cnt)("Supp") & "")
                                PurchVal += (Val(dv(cnt)("PreTaxPrice") & "") * Val(dv(cnt)("Supp") & ""))
                            End If
                            If Trim(dv(cnt)("TrnType") & "") = "KM" Then
                                ' KM usage entered from KM or GI adds Supp; usage entered from
                                ' anywhere else subtracts it.
                                If Trim(dv(cnt)("EnteredFrom") & "") = "KM" Or Trim(dv(cnt)("EnteredFrom") & "") = "GI" Then
                                    UsageQty += Val(dv(cnt)("Supp") & "") 'Qty used
                                Else
                                    UsageQty += (Val(dv(cnt)("Supp") & "") * -1)
                                End If
                            End If
                            If Trim(dv(cnt)("TrnType") & "") = "JC" Then
                                ' JC rows count only for the MECH industry style with KMF entry,
                                ' and they use Ord rather than Supp.
                                If UCase(style) = "MECH" And Trim(dv(cnt)("EnteredFrom") & "") = "KMF" Then
                                    UsageQty += Val(dv(cnt)("Ord") & "") 'keypad usage
                                End If
                            End If
                            If Trim(dv(cnt)("TrnType") & "") = "TI" Then
                                ' With TIUsage off, TI subtracts from purchases, e.g. Supp 5 at
                                ' price 2 gives PurchQty -5 and PurchVal -10; with TIUsage on, it
                                ' subtracts Supp from usage.
                                If Not TimeStockUsed Then
                                    PurchQty += Val(dv(cnt)("Supp") & "") * -1
                                    PurchVal += (Val(dv(cnt)("PreTaxPrice") & "") * (Val(dv(cnt)("Supp") & "")) * -1)
                                Else
                                    UsageQty += (Val(dv(cnt)("Supp") & "") * -1)
                                End If
                            End If
                        Next cnt
                    End If

                    If cnt2 >= 0 Then
                        ' The seek matches part, year and month together. A miss adds a new row
                        ' keyed by them, a hit edits the existing row, and all six totals are then
                        ' overwritten.
                        rs2.Seek("=", LastPart, CurrentYear, CurrentMonth)
                        If rs2.NoMatch Then
                            AddNewRec(rs2)
                            rs2("part").Value = LastPart
                            rs2("Year").Value = CurrentYear
                            rs2("Month").Value = CurrentMonth
                        Else
                            EditRec(rs2)
                        End If
                        rs2("SalesQty").Value = SalesQty
                        rs2("UsageQty").Value = UsageQty
                        rs2("SalesVal").Value = SalesVal
                        rs2("ProfitVal").Value = ProfitVal
                        rs2("PurchQty").Value = PurchQty
                        rs2("PurchVal").Value = PurchVal
                        UpdateRec(rs2)
                    End If
                Next
            Next
            rs2.Close()
            db.Close()
            tmr.Stop()
            tmr.Stop()
            ' An empty return means the table walk is done; otherwise the returned part serves as
            ' the next fromItem.
            If Finished Then ReportToProductItem = ""
            GenerateProductGraphs = ReportToProductItem
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' On failure the DAO objects are closed, and the message is both stored in
            ' errorMessage and returned with a leading "!".
            CloseQuietly(db, rs, rs2)
            errorMessage = "!" & ex.Message
            GenerateProductGraphs = "!" & ex.Message
        End Try
    End Function

End Class
