' Recomputes each Product record's month-to-date, year-to-date and last-year sales, usage,
' purchase and profit totals, its rolling sales averages, stock and min/max values and,
' optionally, its Active flag from the monthly Prodgrph history, then writes the results back
' through DAO. It runs in batches. When toItem is empty it finds its own part range from fromItem
' and maxRecords and returns the last part processed, so the caller can pass that back as the next
' fromItem; an empty result means the final range is done. Around the recompute it may call
' GenerateProductGraphs, GenerateProductEOM, generateCustGrp and the area and location generators,
' all for the same range. Every failure comes back as a string starting with "!", and timings go
' to GenStatsLog.csv.
Imports System.IO

Partial Public Class GenerateStatistics
    'Version 9.0.0 - .Net version 
    Public Function GenerateProductStatistics(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean _
                                              , Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "" _
                                              , Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "" _
                                              , Optional ByVal stat24 As Boolean = False _
                                             , Optional ByVal rebuildGraphs As Boolean = False) As String
        Dim activatedYN As Boolean
        Dim businfoRow As Data.DataRow
        Dim status As String
        ' Fiscal year-end month number. Months after it start a new fiscal year.
        Dim maxMonthOfYear As Integer
        Dim pbsDate As Date
        ' These period bounds, like fromMthYear and toMthYear, are month indexes of the form
        ' year*12+month. That form lets ranges cross a year boundary with plain integer
        ' comparisons.
        Dim ProdringStartQuarter As Integer
        Dim prodringEndQuarter As Integer
        Dim ytdEndQrt As Integer
        Dim from24Qrt As Integer

        Dim ProductDb As Microsoft.Office.Interop.Access.Dao.Database
        Dim ProductAltFile As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim ProductFile As Microsoft.Office.Interop.Access.Dao.Recordset

        Dim index As Integer
        Dim keyLen As Integer
        Dim cntr As Integer
        Dim fromMthYear As Integer
        Dim toMthYear As Integer

        Dim Key As String
        Dim rCount As Integer
        Dim activePart As Boolean
        Dim partActiveYN As Boolean
        Dim mtdQty As Double, usageQty As Double, mtdVal As Double, mtdPurQty As Double, mtdPurVal As Double, mtdProfit As Double, mtdProfitPc As Double
        Dim ytdQty As Double, ytdUsageQty As Double, ytdVal As Double, ytdPurQty As Double, ytdPurVal As Double, ytdProfit As Double, ytdProfitPc As Double
        Dim lyQty As Double, lyUsageQty As Double, lyVal As Double, lyPurQty As Double, lyPurVal As Double, lyProfit As Double, lyProfitPc As Double
        Dim dtProdGrph As DataTable
        Dim prodFields As String
        Dim rowpos As Integer
        Dim foundCntr As Integer
        Dim resultsDT As DataTable
        Dim prodGrphMth As Integer
        Dim prodGrphYear As Integer
        Dim prodGrphDS As DataView
        Dim usageDetected As Boolean
        Dim prevMnth1Qty As Double, prevMnth2Qty As Double, prevMnth3Qty As Double
        Dim usageThis3mnths As Double, usageThis6mnths As Double, usageThis9mnths As Double, usageThis12mnths As Double
        Dim currCompressed As String
        Dim dtPartDtl As Data.DataTable
        Dim compPartChar As String

        Dim activePartCount As Integer, inactivePartCount As Integer

        ' The graphs are rebuilt before anything is read, so the Prodgrph history loaded below
        ' already reflects the rebuild. A "!" status stops the run before any Product record is
        ' touched.
        If rebuildGraphs Then
            status = Me.GenerateProductGraphs(dbLocation, fromItem, toItem, maxRecords, currDate)
            If status.StartsWith("!") Then Return status
        End If

        Dim eom As String = ""
        Dim prodSQLstatement As String = ""
        Dim firstPart As String = ""
        Dim lastPart As String = ""
        Dim lastRangeYN As Boolean = False
        Dim CsgnYN As Boolean = False
        Dim ConsolidateMinMax As Boolean = False
        Dim salesIncludeUsage As Boolean = False
        Dim custGrpGeneratedYN As Boolean = False
        Dim activePartsOnly As Boolean = False

        ' One stopwatch per stage, logged in this order: range search, product recordset, history
        ' load, per-part loop, customer grouping, and area/location generation.
        Dim sw1 As New Stopwatch, sw2 As New Stopwatch, sw3 As New Stopwatch, sw4 As New Stopwatch, sw5 As New Stopwatch, sw6 As New Stopwatch

        ' The incoming part bounds carry ^ and ` in place of & and <, and these are mapped back
        ' before any comparison or SQL.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Try
            Dim swTotal As New Stopwatch
            swTotal.Start()

            strSQL = "Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,LastGenerated,ActivePartsOnly,YearEndMth from info,pbsinfo,businfo"
            ' Takes the first row of the joined info tables, so at least one row must exist.
            ' Otherwise Rows(0) throws and the catch returns "!" plus the message.
            businfoRow = GetPBSData(strSQL, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            'check if usage should go to Area Qty
            strSQL = "Select * from userlist where userName = 'v12Global' and field ='option_AllocateBinLocations'"
            ' The v12Global option_AllocateBinLocations setting. When it is true, location
            ' generation runs near the end of the method.
            dtPartDtl = GetPBSData(strSQL, "prodgrph", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
            usageDetected = False
            If dtPartDtl.Rows.Count > 0 Then
                usageDetected = PBS.fnTrue(dtPartDtl.Rows(0)("Value") & "")
            End If

            ' An '@GenDate' row in CustGrp is the marker written after the final batch. While it
            ' exists, every batch skips customer grouping.
            dtProdGrph = GetPBSData("Select CustCode,GrpCode from CustGrp where CustCode = '@GenDate' ", "CustGrp", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            If dtProdGrph.Rows.Count > 0 Then
                'bt11794 Dont re-generate Custgrp table if '@GenDate' record already present 
                custGrpGeneratedYN = True
            End If

            pbsDate = CDate(businfoRow.Item("PbsDate"))
            '12567  Add option to choose a new period-end
            If NewPeriodYN Then
                ' Moves to the first day of the next month. For example, a pbsDate anywhere in
                ' month 3 becomes day 1 of month 4.
                pbsDate = CDate(DateAdd(DateInterval.Month, 1, pbsDate).ToString("01/MMM/yyyy"))
            End If
            'end of 12567
            'bt10838
            If currDate > "" Then
                ' A given currDate overrides both the stored date and the new-period shift. A bad
                ' date sets a "!" status and leaves the Try before any file or record is changed.
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    status = "! Incorrect date format: " & currDate
                    Exit Try
                End If
            End If
            'end of bt10838

            activatedYN = CBool(businfoRow.Item("Activated999"))
            CsgnYN = CBool(businfoRow.Item("CsgnYN"))
            ConsolidateMinMax = CBool(businfoRow.Item("ConsolidateMinMax"))
            salesIncludeUsage = CBool(businfoRow.Item("SalesIncludeUsage"))
            activePartsOnly = CBool(businfoRow.Item("ActivePartsOnly"))

            'BT8166 incorrect yearstartmth in "Qtrs to this quarter" col in GenProductgraphs
            maxMonthOfYear = 6
            ' A missing or zero YearEndMth keeps the default of 6.
            If Val(businfoRow.Item("YearEndMth") & "") > 0 Then maxMonthOfYear = Val(businfoRow.Item("YearEndMth") & "")
            ' end of BT8166

            'get first and last month/year to be processed
            toMthYear = (Year(pbsDate) * 12) + Month(pbsDate)
            prodringEndQuarter = toMthYear

            ' The test is strictly greater. A pbsDate in the year-end month itself still belongs
            ' to the fiscal year that started the previous year.
            If Month(pbsDate) > maxMonthOfYear Then
                fromMthYear = (Year(pbsDate) * 12) + (maxMonthOfYear + 1)
                ytdEndQrt = prodringEndQuarter
                ProdringStartQuarter = fromMthYear - 12

                from24Qrt = fromMthYear - 1

            Else
                ' Example with year-end 6 and pbsDate in month 3 of year Y. fromMthYear is
                ' 12(Y-1)+7, so YTD covers months 7 of the previous year through 3 of this one.
                fromMthYear = ((Year(pbsDate) - 1) * 12) + (maxMonthOfYear + 1)
                ytdEndQrt = prodringEndQuarter

                ProdringStartQuarter = fromMthYear - 12

                from24Qrt = fromMthYear - 1

            End If

            ' An empty fromItem marks the first batch, so the log is recreated with its header
            ' here. Later batches only append.
            If fromItem = "" Then
                If File.Exists(dbLocation & "\GenStatsLog.csv") Then
                    File.Delete(dbLocation & "\GenStatsLog.csv")
                End If

                Using fs As New FileStream(dbLocation & "\GenStatsLog.csv", FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim sw As New StreamWriter(fs)
                    sw.WriteLine("Function,fromPart,toPart,dtProduct,Product SQL,prodGrph SQL,Update,custgrp,Area Qty")
                    sw.Flush()
                    sw.Close()
                End Using
            End If
            'end of write to log file
            sw1.Start()
            'G10342
            ProductDb = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)

            'determine part range based on system number
            ' get first part in range
            If toItem = "" Then
                ' Without an explicit upper bound, the range is found by walking the Product table
                ' in Part index order.
                ProductFile = ProductDb.OpenTable("Product")
                ProductFile.Index = "Part"

                If fromItem > "" Then
                    ProductFile.Seek(">=", fromItem)

                    ' A fromItem that exists as a part was the previous batch's last part, so the
                    ' range starts at the part after it. If it is the final part in the table,
                    ' MoveLast returns to it and firstPart equals fromItem.
                    If fromItem = ProductFile.Fields("Part").Value & "" Then
                        If Not ProductFile.EOF Then
                            ProductFile.MoveNext()
                            If ProductFile.EOF Then ProductFile.MoveLast() 'first part requested is the last part in the file
                        End If
                    End If
                    firstPart = ProductFile.Fields("Part").Value & "" 'get the first record that we want

                Else
                    ProductFile.MoveFirst()
                    firstPart = ProductFile.Fields("Part").Value & ""
                End If

                ' Get the last part in range
                cntr = 0

                ' Stops once cntr exceeds maxRecords, so the range holds maxRecords+1 parts. With
                ' maxRecords 100 the 101st part becomes lastPart. With the default 0 the loop
                ' exits on the first record, and lastPart equals firstPart.
                Do While Not ProductFile.EOF

                    lastPart = ProductFile.Fields("Part").Value & ""

                    cntr = cntr + 1
                    If cntr > maxRecords Then
                        Exit Do
                    End If
                    ProductFile.MoveNext()
                Loop
                ' The cursor is still on lastPart after the loop. Stepping once shows whether any
                ' part follows it.
                If Not ProductFile.EOF Then ProductFile.MoveNext()
                ' The batch counts as the last range only when no part follows lastPart. This flag
                ' decides whether the @GenDate marker is written and whether an empty status ends
                ' the batching.
                lastRangeYN = ProductFile.EOF
                ProductFile.Close()
                'end of G10342

            Else
                ' With an explicit range, both bounds are used as given, and lastRangeYN stays
                ' False. No @GenDate marker is written, and the returned status is toItem.
                firstPart = fromItem
                lastPart = toItem

            End If

            ' swTotal pauses here and restarts after the end-of-month step, so EOM time is left
            ' out of it.
            sw1.Stop()
            swTotal.Stop()

            Key = ""
            foundCntr = 0
            rCount = 0

            ' Accumulators start at zero. The per-part loop resets them again for each part.
            mtdQty = 0.0
            ytdQty = 0.0
            lyQty = 0.0
            mtdVal = 0.0
            ytdVal = 0.0
            lyVal = 0.0
            mtdPurQty = 0.0
            ytdPurQty = 0.0
            lyPurQty = 0.0
            mtdPurVal = 0.0
            ytdPurVal = 0.0
            lyPurVal = 0.0
            mtdProfit = 0.0
            ytdProfit = 0.0
            lyProfit = 0.0
            usageQty = 0.0
            ytdUsageQty = 0.0
            lyUsageQty = 0.0
            mtdProfitPc = 0.0
            ytdProfitPc = 0.0
            lyProfitPc = 0.0
            prodGrphMth = 0
            prodGrphYear = 0
            prevMnth1Qty = 0.0
            prevMnth2Qty = 0.0
            prevMnth3Qty = 0.0
            usageThis3mnths = 0.0
            usageThis6mnths = 0.0
            usageThis9mnths = 0.0
            usageThis12mnths = 0.0
            activePartCount = 0
            inactivePartCount = 0
            activePart = False
            currCompressed = ""

            'Get new eom figures
            If NewPeriodYN Then
                ' End-of-month figures are produced for the same range before the statistics are
                ' recalculated. A "!" result is rethrown so the catch handles it.
                eom = GenerateProductEOM(dbLocation, NewPeriodYN, firstPart, lastPart, maxRecords, currDate) 'sending currDate for new end of month figures
                If Mid(eom, 1, 1) = "!" Then
                    Throw New Exception(eom)
                End If
            End If

            swTotal.Start()

            prodFields = "Part"

            prodFields &= ",SalQtyMtd,UseQtyMtd,SalValMtd,PurQtyMtd,PurValMtd,PftValMtd,PftPcMtd"
            prodFields &= ",SalQtyYtd,UseQtyYtd,SalValYtd,PurQtyYtd,PurValYtd,PftValYtd,PftPcYtd"
            prodFields &= ",SalQtyLy,UseQtyLy,SalValLy,PurQtyLy,PurValLy,PftValLy,PftPcLy"
            prodFields &= ",aveSale,Ave3Month,ave6Month,ave9Month,ave12Month"
            prodFields &= ",InStkQty,InStkVal,MinLvlQty,MinLvlVal,MaxLvlQty,MaxLvlVal"
            'G10542 - Add 'OpeningQty,OpeningVal,SuppCsgnQty,AveCost,Active,ZeroStock,CompressedPart' fields to query           

            prodFields &= ",CustOrdQty,SuppOrdQty,BkOrdQty,JCOrdQty,AveCost,Active,ZeroStock,OpeningQty,OpeningVal,SuppCsgnQty,CompressedPart,CreateDate"

            ' Single quotes in part codes are doubled so each bound stays one SQL string literal.
            ' The same range bounds the history query below.
            prodSQLstatement = "Select " & prodFields & " from Product where part >='" & Replace(firstPart, "'", "''") & "' and part <= '" & Replace(lastPart, "'", "''") & "' order by part"
            sw2.Start()
            ProductFile = ProductDb.OpenRecordset(prodSQLstatement)
            sw2.Stop()

            'Get Recordset once instead of opening a recordset for each product component ...
            prodSQLstatement = "Select ProdGrph.Part,[Month],[Year], SalesQty,UsageQty,SalesVal,PurchQty,PurchVal,ProfitVal from Prodgrph"
            ' Only history from two years before pbsDate is loaded. The earliest month any window
            ' needs is month YearEndMth+1 of that year, the start of the last-year window. Rows
            ' where all three quantities are null are dropped.
            prodSQLstatement = prodSQLstatement & " where  Prodgrph.part >='" & Replace(firstPart, "'", "''") & "' and Prodgrph.part <= '" & Replace(lastPart, "'", "''") & "' and [year] >= " & Year(pbsDate) - 2
            prodSQLstatement = prodSQLstatement & " and (SalesQty is not null or UsageQty is not null or PurchQty is not null)"
            prodSQLstatement = prodSQLstatement & " order by prodgrph.part"
            sw3.Start()
            ' The whole history for the range is loaded once into memory. The per-part loop then
            ' searches this table instead of querying the database for each part.
            resultsDT = GetPBSData(prodSQLstatement, "prodgrph", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
            sw3.Stop()

            sw4.Start()
            ' ProdAlt is kept open across the loop and seeked with the part and its compressed
            ' form, so each pair gets at most one alternate row.
            ProductAltFile = ProductDb.OpenRecordset("ProdAlt")
            ProductAltFile.Index = "ProdPart"

            'start of loops
            If ProductFile.RecordCount > 0 Then

                ProductFile.MoveFirst() 'ensure that we start from the top
                'set sort
                prodGrphDS = New DataView(resultsDT)
                ' Sorting on Part lets Find locate a part's history. The inner loop then reads
                ' forward from that row while the Part column still matches.
                prodGrphDS.Sort = "Part"

                rowpos = 0
                'get each part details and do the math
                Do While Not ProductFile.EOF

                    Key = Trim(ProductFile.Fields("Part").Value & "")

                    mtdQty = 0.0
                    usageQty = 0.0
                    mtdVal = 0.0
                    mtdPurQty = 0.0
                    mtdPurVal = 0.0
                    mtdProfit = 0.0
                    mtdProfitPc = 0.0
                    ytdQty = 0.0
                    ytdUsageQty = 0.0
                    ytdVal = 0.0
                    ytdPurQty = 0.0
                    ytdPurVal = 0.0
                    ytdProfit = 0.0
                    ytdProfitPc = 0.0
                    lyQty = 0.0
                    lyUsageQty = 0.0
                    lyVal = 0.0
                    lyPurQty = 0.0
                    lyPurVal = 0.0
                    lyProfit = 0.0
                    lyProfitPc = 0.0
                    prevMnth1Qty = 0.0
                    prevMnth2Qty = 0.0
                    prevMnth3Qty = 0.0
                    usageThis3mnths = 0.0
                    usageThis6mnths = 0.0
                    usageThis9mnths = 0.0
                    usageThis12mnths = 0.0
                    activePart = False

                    ' Any history row for the part marks it as having activity within the loaded
                    ' years, and that feeds the Active decision further down.
                    rowpos = prodGrphDS.Find(Key)
                    If rowpos >= 0 Then
                        activePart = True

                        For foundCntr = rowpos To prodGrphDS.Count - 1

                            If Trim(prodGrphDS(foundCntr)("Part") & "") <> Key Then Exit For

                            prodGrphMth = prodGrphDS(foundCntr)("Month")
                            prodGrphYear = prodGrphDS(foundCntr)("Year")

                            ' Only the month whose index equals toMthYear counts as the current
                            ' period. Profit % is recomputed after each addition, so the final
                            ' value is total profit*100/total sales value. For example, profit 25
                            ' on sales 200 gives 12.5, and zero sales value gives 0.
                            If ((prodGrphYear * 12) + prodGrphMth) = toMthYear Then
                                'current period
                                mtdQty = mtdQty + Val(prodGrphDS(foundCntr)("SalesQty") & "")
                                usageQty = usageQty + Val(prodGrphDS(foundCntr)("UsageQty") & "")
                                mtdVal = mtdVal + Val(prodGrphDS(foundCntr)("SalesVal") & "")
                                mtdPurQty = mtdPurQty + Val(prodGrphDS(foundCntr)("PurchQty") & "")
                                mtdPurVal = mtdPurVal + Val(prodGrphDS(foundCntr)("PurchVal") & "")
                                mtdProfit = mtdProfit + Val(prodGrphDS(foundCntr)("ProfitVal") & "")
                                If mtdVal <> 0 Then
                                    mtdProfitPc = ((mtdProfit * 100) / mtdVal)
                                Else
                                    mtdProfitPc = 0.0
                                End If
                            End If

                            ' The YTD window is inclusive at both ends and includes the current
                            ' month.
                            If (prodGrphYear * 12) + prodGrphMth >= fromMthYear And (prodGrphYear * 12) + prodGrphMth <= ytdEndQrt Then
                                ytdQty = ytdQty + Val(prodGrphDS(foundCntr)("SalesQty") & "")
                                ytdUsageQty = ytdUsageQty + Val(prodGrphDS(foundCntr)("UsageQty") & "")
                                ytdVal = ytdVal + Val(prodGrphDS(foundCntr)("SalesVal") & "")
                                ytdPurQty = ytdPurQty + Val(prodGrphDS(foundCntr)("PurchQty") & "")
                                ytdPurVal = ytdPurVal + Val(prodGrphDS(foundCntr)("PurchVal") & "")
                                ytdProfit = ytdProfit + Val(prodGrphDS(foundCntr)("ProfitVal") & "")
                                If ytdVal <> 0 Then
                                    ytdProfitPc = ((ytdProfit * 100) / ytdVal)
                                Else
                                    ytdProfitPc = 0.0
                                End If
                            End If

                            'last years period
                            If (prodGrphYear * 12) + prodGrphMth >= ProdringStartQuarter And (prodGrphYear * 12) + prodGrphMth <= from24Qrt Then
                                lyQty = lyQty + Val(prodGrphDS(foundCntr)("SalesQty") & "")
                                lyUsageQty = lyUsageQty + Val(prodGrphDS(foundCntr)("UsageQty") & "")
                                lyVal = lyVal + Val(prodGrphDS(foundCntr)("SalesVal") & "")
                                lyPurQty = lyPurQty + Val(prodGrphDS(foundCntr)("PurchQty") & "")
                                lyPurVal = lyPurVal + Val(prodGrphDS(foundCntr)("PurchVal") & "")
                                lyProfit = lyProfit + Val(prodGrphDS(foundCntr)("ProfitVal") & "")
                                If lyVal <> 0 Then
                                    lyProfitPc = ((lyProfit * 100) / lyVal)
                                Else
                                    lyProfitPc = 0.0
                                End If
                            End If

                            'sales of each of the last three months
                            If (prodGrphYear * 12) + prodGrphMth = toMthYear - 1 Then
                                ' These are assigned rather than added, so a second row for the
                                ' same month replaces the first.
                                prevMnth1Qty = Val(prodGrphDS(foundCntr)("SalesQty") & "")
                            End If
                            If (prodGrphYear * 12) + prodGrphMth = toMthYear - 2 Then
                                prevMnth2Qty = Val(prodGrphDS(foundCntr)("SalesQty") & "")
                            End If
                            If (prodGrphYear * 12) + prodGrphMth = toMthYear - 3 Then prevMnth3Qty = Val(prodGrphDS(foundCntr)("SalesQty") & "")

                            ' The rolling windows end the month before the current period and sum
                            ' SalesQty. For example, with toMthYear at month 9, the 3-month window
                            ' covers months 6, 7 and 8.
                            If ((prodGrphYear * 12) + prodGrphMth >= toMthYear - 3 And (prodGrphYear * 12) + prodGrphMth < toMthYear) Then usageThis3mnths = usageThis3mnths + Val(prodGrphDS(foundCntr)("SalesQty") & "")
                            If ((prodGrphYear * 12) + prodGrphMth >= toMthYear - 6 And (prodGrphYear * 12) + prodGrphMth < toMthYear) Then usageThis6mnths = usageThis6mnths + Val(prodGrphDS(foundCntr)("SalesQty") & "")
                            If ((prodGrphYear * 12) + prodGrphMth >= toMthYear - 9 And (prodGrphYear * 12) + prodGrphMth < toMthYear) Then usageThis9mnths = usageThis9mnths + Val(prodGrphDS(foundCntr)("SalesQty") & "")
                            If ((prodGrphYear * 12) + prodGrphMth >= toMthYear - 12 And (prodGrphYear * 12) + prodGrphMth < toMthYear) Then usageThis12mnths = usageThis12mnths + Val(prodGrphDS(foundCntr)("SalesQty") & "")

                        Next foundCntr

                    End If

                    ' Every field write for this part falls between this EditRec and the UpdateRec
                    ' at the end of the loop body.
                    EditRec(ProductFile)

                    ProductFile.Fields("SalQtyMTD").Value = mtdQty
                    ProductFile.Fields("UseQtyMTD").Value = usageQty
                    ProductFile.Fields("SalValMTD").Value = mtdVal
                    ProductFile.Fields("PurQtyMTD").Value = mtdPurQty
                    ProductFile.Fields("PurValMTD").Value = mtdPurVal
                    ProductFile.Fields("PftValMTD").Value = mtdProfit
                    ProductFile.Fields("PftPcMTD").Value = mtdProfitPc
                    ProductFile.Fields("SalQtyYTD").Value = ytdQty
                    ProductFile.Fields("UseQtyYTD").Value = ytdUsageQty
                    ProductFile.Fields("SalValYTD").Value = ytdVal
                    ProductFile.Fields("PurQtyYTD").Value = ytdPurQty
                    ProductFile.Fields("PurValYTD").Value = ytdPurVal
                    ProductFile.Fields("PftValYTD").Value = ytdProfit
                    ProductFile.Fields("PftPcYTD").Value = ytdProfitPc
                    ProductFile.Fields("SalQtyLY").Value = lyQty
                    ProductFile.Fields("UseQtyLY").Value = lyUsageQty
                    ProductFile.Fields("SalValLY").Value = lyVal
                    ProductFile.Fields("PurQtyLY").Value = lyPurQty
                    ProductFile.Fields("PurValLY").Value = lyPurVal
                    ProductFile.Fields("PftValLY").Value = lyProfit
                    ProductFile.Fields("PftPcLY").Value = lyProfitPc

                    'work out averages
                    ProductFile.Fields("AveSale").Value = usageThis12mnths / 12
                    ProductFile.Fields("Ave3Month").Value = usageThis3mnths / 3
                    ProductFile.Fields("Ave6Month").Value = usageThis6mnths / 6
                    ProductFile.Fields("Ave9Month").Value = usageThis9mnths / 9
                    ProductFile.Fields("Ave12Month").Value = usageThis12mnths / 12

                    ' ZeroStock clears the quantity before the value lines run. The stock value,
                    ' opening quantity and opening value therefore all become 0 as well.
                    If ProductFile.Fields("ZeroStock").Value = True Then ProductFile.Fields("InStkQty").Value = 0
                    ' Values are quantity times AveCost. Val turns a null or blank into 0, so 10
                    ' units at 2.5 gives 25, and a missing cost gives 0.
                    ProductFile.Fields("InStkVal").Value = Val(ProductFile.Fields("InStkQty").Value & "") * Val(ProductFile.Fields("AveCost").Value & "")
                    ProductFile.Fields("MinLvlVal").Value = Val(ProductFile.Fields("MinLvlQty").Value & "") * Val(ProductFile.Fields("AveCost").Value & "")
                    ProductFile.Fields("MaxLvlVal").Value = Val(ProductFile.Fields("MaxLvlQty").Value & "") * Val(ProductFile.Fields("AveCost").Value & "")
                    'BT-802 - added code below to set the Opening qty and val which are used to allow
                    'users to change the MTD figures in consolidate opening. 
                    ProductFile.Fields("OpeningQty").Value = Val(ProductFile.Fields("InStkQty").Value & "")
                    ProductFile.Fields("OpeningVal").Value = Val(ProductFile.Fields("InStkVal").Value & "")

                    'Count active parts
                    If activePartsOnly Then
                        partActiveYN = False

                        ' A part is active if any one of these holds: sales or usage history,
                        ' stock, min/max levels, consignment, open orders, loaded history rows, or
                        ' a recent creation date.
                        If usageThis12mnths <> 0 Or lyQty <> 0 Or ytdQty <> 0 Or lyUsageQty <> 0 Or ytdUsageQty <> 0 Or lyPurQty <> 0 Or ytdPurQty <> 0 Then partActiveYN = True

                        If Val(ProductFile.Fields("InStkQty").Value & "") <> 0 Or Val(ProductFile.Fields("MinLvlQty").Value & "") <> 0 Or Val(ProductFile.Fields("MaxLvlQty").Value & "") <> 0 Or Val(ProductFile.Fields("SuppCsgnQty").Value & "") <> 0 Then partActiveYN = True

                        If Val(ProductFile.Fields("CustOrdQty").Value & "") <> 0 Or Val(ProductFile.Fields("SuppOrdQty").Value & "") <> 0 Or Val(ProductFile.Fields("BkOrdQty").Value & "") <> 0 Or Val(ProductFile.Fields("JCOrdQty").Value & "") <> 0 Then partActiveYN = True

                        'bt11794 parts created within the last 90 days count as active
                        If Not IsDBNull(ProductFile.Fields("CreateDate").Value) Then
                            ' The day difference is measured up to pbsDate, so a creation date on
                            ' or before 90 days earlier, or a date after pbsDate, qualifies.
                            If DateDiff(DateInterval.Day, CDate(ProductFile.Fields("CreateDate").Value), pbsDate) <= 90 Then activePart = True
                        End If
                        If activePart Then partActiveYN = True
                        ProductFile.Fields("Active").Value = partActiveYN
                        If partActiveYN Then
                            activePartCount = activePartCount + 1
                        Else
                            inactivePartCount = inactivePartCount + 1
                        End If
                    End If '12231

                    'get compressed part
                    compPartChar = ""
                    currCompressed = ""
                    keyLen = Len(Key)
                    For index = 1 To keyLen  'need to check upper case to reduce problem with prevailing char set
                        compPartChar = UCase(Mid(Key, index, 1))
                        If compPartChar >= "0" And compPartChar <= "Z" Then
                            currCompressed = currCompressed & compPartChar
                        End If
                    Next index
                    ' A part with no qualifying characters keeps its stored CompressedPart.
                    If currCompressed > "" Then

                        ProductFile.Fields("CompressedPart").Value = currCompressed
                        ' An alternate entry, with SuppCode "#", is added only when the compressed
                        ' form differs from the part. The Seek stops it being added again on later
                        ' runs.
                        If currCompressed <> Key Then

                            'G10547 Check if already exists
                            ProductAltFile.Seek("=", Key, currCompressed)
                            If ProductAltFile.NoMatch Then
                                AddNewRec(ProductAltFile)
                                ProductAltFile.Fields("SuppProd").Value = Key
                                ProductAltFile.Fields("SuppPart").Value = currCompressed
                                ProductAltFile.Fields("SuppCode").Value = "#"
                                UpdateRec(ProductAltFile)
                            End If
                        End If

                    End If

                    ' Commits this part's edits and moves on. rCount only counts parts processed.
                    UpdateRec(ProductFile)
                    ProductFile.MoveNext() 'get the next part
                    rCount = rCount + 1

                Loop
            End If
            sw4.Stop()

            'end of loops
            ProductFile.Close()
            ProductAltFile.Close()
            ProductDb.Close()

            sw5.Start()

            ' Each batch groups customers for its own range until the final batch writes the
            ' marker. After that, no batch in the run does customer grouping.
            If Not custGrpGeneratedYN Then

                ' Generate customer grouping for entire range
                eom = Me.generateCustGrp(dbLocation, firstPart, lastPart, maxRecords, currDate)

                If Mid(eom, 1, 1) = "!" Then
                    Throw New Exception(eom)
                End If

                ' write genDate to CustGrp for 'previous period' reports
                If lastRangeYN Then
                    ProductDb = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
                    ' The marker stores pbsDate as dd/MMM/yy in grpCode for the previous-period
                    ' reports.
                    ProductDb.Execute("Insert into CustGrp ([CustCode], [grpCode]) values ('@GenDate','" & pbsDate.ToString("dd/MMM/yy") & "')")
                    ProductDb.Close()
                End If

            End If
            sw5.Stop()
            swTotal.Stop()

            sw6.Start()

            '14740
            ' generate area Qty 
            If CsgnYN And Not NewPeriodYN Then
                eom = Me.GenerateProductAreaQty(dbLocation, NewPeriodYN, firstPart, lastPart, maxRecords, currDate)

                If Mid(eom, 1, 1) = "!" Then
                    Throw New Exception(eom)
                End If

            End If

            '14740
            ' generate area locations
            If usageDetected And Not NewPeriodYN Then

                If CsgnYN Then
                    eom = Me.GenerateProductAreaLcn(dbLocation, NewPeriodYN, firstPart, lastPart, maxRecords, currDate)
                Else
                    eom = Me.GenerateProductLcn(dbLocation, NewPeriodYN, firstPart, lastPart, maxRecords, currDate)
                End If

                If Mid(eom, 1, 1) = "!" Then
                    Throw New Exception(eom)
                End If

            End If
            sw6.Stop()

            ' An empty returned status tells the caller that no parts remain. Otherwise lastPart
            ' is returned as the next fromItem, and the range search steps past it.
            If lastRangeYN Then
                lastPart = "" 'clear company range for healthcheck
            End If

            Using fs As New FileStream(dbLocation & "\GenStatsLog.csv", FileMode.Append, FileAccess.Write, FileShare.Read)
                Dim sw As New StreamWriter(fs)
                ' The columns follow the header written on the first batch: the function name, the
                ' range, then sw1 to sw6 in milliseconds.
                sw.WriteLine("GenerateProductStatistics," & firstPart & "," & lastPart & "," & sw1.ElapsedMilliseconds.ToString & "," & sw2.ElapsedMilliseconds.ToString & "," & sw3.ElapsedMilliseconds.ToString & "," & sw4.ElapsedMilliseconds.ToString & "," & sw5.ElapsedMilliseconds.ToString & "," & sw6.ElapsedMilliseconds.ToString)
                sw.Flush()
                sw.Close()
            End Using
            'end of write to log file

            status = lastPart 'need last part to begin next run

        Catch ex As Exception

            ' Every failure, including the rethrown "!" results from helpers, ends here. It is
            ' logged, returned with a "!" prefix, and the DAO objects still held are released.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            status = "!" & ex.Message
            CloseQuietly(ProductDb, ProductFile, ProductAltFile)
        End Try

        ' Returns the next start part, an empty string after the final range, or a "!" error
        ' message.
        Return status
    End Function

End Class
