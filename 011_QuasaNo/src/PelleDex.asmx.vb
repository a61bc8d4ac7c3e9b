' Recomputes the month-to-date, year-to-date and last-year sales, profit, purchase and usage
' figures held on product rows for one range of parts per call. GenerateProductStatisticsSQL first
' refreshes the pbssql.mdb scratch copy and reads settings from info and businfo. It then fixes
' the reporting month and the part range, zeroes the figures in that range, sums prodgrph history
' into tmpProduct and writes those sums back onto product. GenerateProductEOMSQL runs first when
' NewPeriodYN is set, and GenerateProductAreaQtySQL runs last when CsgnYN is set, both over the
' same range. The result is the part to resume after, an empty string when no parts remain, or
' text starting with "!" on failure.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.Reporting.WebForms
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.SqlClient

Partial Public Class GenerateStatistics
    ''' <summary>
    ''' Callers page through the parts by passing the returned value back as fromItem with toItem
    ''' empty, and maxRecords caps the parts in each batch. Failures reported by copytmpFile or
    ''' UpdateSQL return PBS.errorMessage unchanged, while exceptions and "!" results from the
    ''' helper routines come back prefixed with "!".
    ''' </summary>
    Function GenerateProductStatisticsSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim errorMsg As String = "", theSQL As String = ""
            Dim sqlAX As String = ""
            Dim activate999 As Boolean, activateCSGN As Boolean, consolidateMinMax As Boolean, salesIncludeUsage As Boolean
            Dim calcLedgerBalSW As New Stopwatch
            Dim infoRow As DataRow
            Dim lastItem As String = ""
            Dim maxRecSW As Stopwatch
            Dim processAllRec As Boolean = False

            'test performance
            calcLedgerBalSW.Start()

            ' The copy runs before anything else, so if it fails no product row has changed;
            ' tmpProduct, filled further down, is referenced through [pbssql].
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then 'refresh data - copy pbzsql.mdb to pbssql.mdb
                Return PBS.errorMessage
            End If

            ' The query joins info and businfo with no condition, and only the first combined row
            ' is read.
            infoRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            Dim currentPeriodoDate As DateTime = infoRow("PbsDate")
            ' Format and convert back give the first day of the next month: a PbsDate of 15 Mar
            ' 2024 becomes "01/Apr/2024", then 1 Apr 2024.
            If NewPeriodYN = True Then currentPeriodoDate = DateAdd(DateInterval.Month, 1, currentPeriodoDate).ToString("01/MMM/yyyy")
            ' A valid currDate overrides both PbsDate and the NewPeriodYN shift. A non-date
            ' returns an error after the scratch copy has run but before any product row is
            ' touched.
            If currDate > "" Then
                If IsDate(currDate) Then currentPeriodoDate = CDate(currDate) Else Return "! Incorrect date format: " & currDate
            End If
            activate999 = infoRow("Activated999") 'update minimum option
            activateCSGN = infoRow("CsgnYN") 'update minimum option
            consolidateMinMax = infoRow("ConsolidateMinMax") 'update minum option by minmax tables; update on; permanent disable off
            salesIncludeUsage = infoRow("SalesIncludeUsage") 'update ledger with minmax info
            ' With no toItem, one row beyond maxRecords is read to tell whether more parts remain.
            ' If more rows come back than maxRecords, the batch ends at the maxRecords-th part.
            If toItem = "" Then
                maxRecSW = New Stopwatch
                'get next item from product file; read by maxRecords parameter
                sqlAX = "select top " & Str(maxRecords + 1) & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim tmpProduct As DataTable = GetPBSData(sqlAX, "Product", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                lastItem = fromItem
                ' Both conditions hold only when the extra probe row came back. For example, with
                ' maxRecords 100 and 101 rows, toItem becomes the 100th part and more batches
                ' follow. With maxRecords 0, TOP 1 returns a single row, which fails the second
                ' test and falls through to the next branch.
                If tmpProduct.Rows.Count > maxRecords And tmpProduct.Rows.Count > 1 Then
                    toItem = tmpProduct.Rows(tmpProduct.Rows.Count - 2).Item("Part")
                    processAllRec = False
                ElseIf tmpProduct.Rows.Count > 0 Then
                    ' Fewer than maxRecords+1 rows means the end of the list was reached. For
                    ' example, 60 rows with maxRecords 100 give toItem as the 60th part and
                    ' processAllRec True. With maxRecords 0, processAllRec is (1 <= 0) = False, so
                    ' the paging advances one part per call.
                    toItem = tmpProduct.Rows(tmpProduct.Rows.Count - 1).Item("Part")
                    processAllRec = (tmpProduct.Rows.Count <= maxRecords)
                Else
                    ' With no parts after fromItem, the range shrinks to fromItem alone and the
                    ' call reports completion.
                    toItem = fromItem
                    processAllRec = True
                End If
            Else
                ' A caller-supplied toItem leaves processAllRec False, so that same toItem is
                ' returned.
                lastItem = fromItem
            End If

            If NewPeriodYN = True Then
                ' End-of-month work runs before the figures are reset, on the same range and date
                ' inputs. Its "!" error is rethrown so the catch below logs it.
                errorMsg = GenerateProductEOMSQL(dbLocation, NewPeriodYN, lastItem, toItem, maxRecords, currDate)
                If Mid(errorMsg, 1, 1) = "!" Then Throw New Exception(errorMsg)
            End If
            ' Zeroing first matters because the write-back below joins only parts that have
            ' prodgrph rows in the window. Without it, a part with no recent history would keep
            ' its old figures.
            theSQL = "update product set salvalmtd=0,salvalytd=0,salvally=0,pftvalmtd=0,pftvalytd=0,pftvally=0,purvalmtd=0,purvalytd=0,purvally=0"
            theSQL = theSQL & ",salqtymtd=0,salqtyytd=0,salqtyly=0,useqtymtd=0,useqtyytd=0,useqtyly=0,purqtymtd=0,purqtyytd=0,purqtyly=0"
            ' Both ends are inclusive, so fromItem itself falls in the range even though the batch
            ' lookup above starts after it.
            theSQL = theSQL & " where part >='" & Replace(lastItem, "'", "''") & "' and part <='" & Replace(toItem, "'", "''") & "'"

            If UpdateSQL(theSQL, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            ' YearEndMth holds the fiscal year-end month, and the fiscal year starts the month
            ' after. A blank, zero or non-numeric value gives Val 0, which keeps the default of 6.
            Dim fyStartPeriod As Integer = 6
            ' get begining fiscal period
            If Val(infoRow("YearEndMth") & "") > 0 Then
                fyStartPeriod = Val(infoRow("YearEndMth") & "")
            End If

            'period and year
            Dim p1CurPeriod As Integer = Year(currentPeriodoDate) * 12 + Month(currentPeriodoDate)
            ' Months are numbered as year*12+month, so ranges that cross a year boundary become
            ' plain numeric comparisons; March 2024 is 24291.
            Dim c1CurPeriod As Integer = p1CurPeriod
            Dim fyFirstPeriod As Integer, ytdEndPeriod As Integer, lyStartPeriod As Integer, scratchPeriod As Integer

            ' set date range for current year to date for audit printingbackflush sales
            If Month(currentPeriodoDate) > fyStartPeriod Then 'the fiscal year started in this calendar year
                ' Example: September 2024 with year-end 6 gives fyFirstPeriod 24295 (July 2024),
                ' year-to-date up to 24297, and last year from 24283 to 24294 (July 2023 to June
                ' 2024).
                fyFirstPeriod = Year(currentPeriodoDate) * 12 + (fyStartPeriod + 1)
                ytdEndPeriod = c1CurPeriod
                lyStartPeriod = fyFirstPeriod - 12
                scratchPeriod = fyFirstPeriod - 1
            Else
                'for the beginning months of a fiscal year that started in the previous calendar year
                fyFirstPeriod = (Year(currentPeriodoDate) - 1) * 12 + (fyStartPeriod + 1)
                ' Example: March 2024 with year-end 6 gives fyFirstPeriod 24283 (July 2023) and
                ' last year from 24271 to 24282. With year-end 12, Month can never exceed 12, so
                ' this branch gives (year-1)*12+13, which is January of the current year.
                ytdEndPeriod = c1CurPeriod
                lyStartPeriod = fyFirstPeriod - 12
                scratchPeriod = fyFirstPeriod - 1
            End If

            'prepare SQL procedure for Period piece for MTH, YTD, YLY
            theSQL = " INSERT INTO [pbssql].tmpProduct SELECT part AS part,"
            ' Each column is a conditional sum over one window: the current period for mtd,
            ' fyFirstPeriod to ytdEndPeriod for ytd, and lyStartPeriod to scratchPeriod for ly.
            ' Rows outside the window add 0, and null values are skipped through isnull.
            theSQL = theSQL & " sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & CStr(p1CurPeriod) & " and isnull(prodgrph.salesval)=false,prodgrph.salesval,0)) AS [salvalmtd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(fyFirstPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(ytdEndPeriod) & " and isnull(prodgrph.salesval)=false,prodgrph.salesval,0)) AS [salvalytd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(lyStartPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(scratchPeriod) & " and isnull(prodgrph.salesval)=false,prodgrph.salesval,0)) AS [salvally] "
            If salesIncludeUsage = False Then
                theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & CStr(p1CurPeriod) & " and isnull(prodgrph.salesqty)=false,prodgrph.salesqty,0)) AS [salqtymtd] "
                theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(fyFirstPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(ytdEndPeriod) & " and isnull(prodgrph.salesqty)=false,prodgrph.salesqty,0)) AS [salqtyytd] "
                theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(lyStartPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(scratchPeriod) & " and isnull(prodgrph.salesqty)=false,prodgrph.salesqty,0)) AS [salqtyly] "
            Else
                ' When SalesIncludeUsage is set, sales quantities add usageqty to salesqty. val(x
                ' & '') turns a null into 0, so a null in either field does not drop the other.
                theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & CStr(p1CurPeriod) & " ,val(prodgrph.salesqty &'') +val(prodgrph.usageqty &''),0)) AS [salqtymtd] "
                theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(fyFirstPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(ytdEndPeriod) & " ,val(prodgrph.salesqty &'') +val(prodgrph.usageqty &''),0)) AS [salqtyytd] "
                theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(lyStartPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(scratchPeriod) & " ,val(prodgrph.salesqty &'') +val(prodgrph.usageqty &''),0)) AS [salqtyly] "
            End If
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & CStr(p1CurPeriod) & " and isnull(prodgrph.usageqty)=false,prodgrph.usageqty,0)) AS [useqtymtd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(fyFirstPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(ytdEndPeriod) & " and isnull(prodgrph.usageqty)=false,prodgrph.usageqty,0)) AS [useqtyytd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(lyStartPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(scratchPeriod) & " and isnull(prodgrph.usageqty)=false,prodgrph.usageqty,0)) AS [useqtyly] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & CStr(p1CurPeriod) & " and isnull(prodgrph.profitval)=false,prodgrph.profitval,0)) AS [pftvalmtd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(fyFirstPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(ytdEndPeriod) & " and isnull(prodgrph.profitval)=false,prodgrph.profitval,0)) AS [pftvalytd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(lyStartPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(scratchPeriod) & " and isnull(prodgrph.profitval)=false,prodgrph.profitval,0)) AS [pftvally] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & CStr(p1CurPeriod) & " and isnull(prodgrph.purchval)=false,prodgrph.purchval,0)) AS [purvalmtd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(fyFirstPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(ytdEndPeriod) & " and isnull(prodgrph.purchval)=false,prodgrph.purchval,0)) AS [purvalytd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(lyStartPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(scratchPeriod) & " and isnull(prodgrph.purchval)=false,prodgrph.purchval,0)) AS [purvally] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & CStr(p1CurPeriod) & " and isnull(prodgrph.purchqty)=false,prodgrph.purchqty,0)) AS [purqtymtd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(fyFirstPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(ytdEndPeriod) & " and isnull(prodgrph.purchqty)=false,prodgrph.purchqty,0)) AS [purqtyytd] "
            theSQL = theSQL & ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & CStr(lyStartPeriod) & " and prodgrph.[month]+prodgrph.[year]*12<= " & CStr(scratchPeriod) & " and isnull(prodgrph.purchqty)=false,prodgrph.purchqty,0)) AS [purqtyly] "
            ' For year-end months 1 to 12, fyFirstPeriod is at most 11 months before the current
            ' period, so lyStartPeriod is at most 23 months back and falls inside this 24-month
            ' lower bound.
            theSQL = theSQL & " from pbs.prodgrph where [year]*12+[month] >= " & CStr(p1CurPeriod - 24)
            theSQL = theSQL & " and prodgrph.part >='" & Replace(lastItem, "'", "''") & "' and prodgrph.part <='" & Replace(toItem, "'", "''") & "'"
            theSQL = theSQL & " GROUP BY prodgrph.part"
            ' The insert produces one row per part that has prodgrph rows in the window and the
            ' range.
            If UpdateSQL(theSQL, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            ' Because of the inner join, only parts present in tmpProduct are written; every other
            ' part in the range keeps the zeros set by the reset. Each isnull guard writes 0
            ' rather than null.
            theSQL = "UPDATE product INNER JOIN [pbssql].tmpProduct ON product.part=tmpProduct.part set"
            theSQL = theSQL & "  product.[salvalmtd]=iif(isnull(tmpProduct.[salvalmtd]),0,tmpProduct.[salvalmtd])"
            theSQL = theSQL & ", product.[salvalytd]=iif(isnull(tmpProduct.[salvalytd]),0,tmpProduct.[salvalytd])"
            theSQL = theSQL & ", product.[salvally]=iif(isnull(tmpProduct.[salvally]),0,tmpProduct.[salvally])"
            theSQL = theSQL & ", product.[pftvalmtd]=iif(isnull(tmpProduct.[pftvalmtd]),0,tmpProduct.[pftvalmtd])"
            theSQL = theSQL & ", product.[pftvalytd]=iif(isnull(tmpProduct.[pftvalytd]),0,tmpProduct.[pftvalytd])"
            theSQL = theSQL & ", product.[pftvally]=iif(isnull(tmpProduct.[pftvally]),0,tmpProduct.[pftvally])"
            theSQL = theSQL & ", product.[purvalmtd]=iif(isnull(tmpProduct.[purvalmtd]),0,tmpProduct.[purvalmtd])"
            theSQL = theSQL & ", product.[purvalytd]=iif(isnull(tmpProduct.[purvalytd]),0,tmpProduct.[purvalytd])"
            theSQL = theSQL & ", product.[purvally]=iif(isnull(tmpProduct.[purvally]),0,tmpProduct.[purvally])"
            ' Salesqty include usage qty for customer returns and and paid bill credit who includes the usage qty for the part, this code was
            ' original writen for the minimun and maximun backflush
            theSQL = theSQL & ", product.[salqtymtd]=iif(isnull(tmpProduct.[salqtymtd]),0,tmpProduct.[salqtymtd])"
            theSQL = theSQL & ", product.[salqtyytd]=iif(isnull(tmpProduct.[salqtyytd]),0,tmpProduct.[salqtyytd])"
            theSQL = theSQL & ", product.[salqtyly]=iif(isnull(tmpProduct.[salqtyly]),0,tmpProduct.[salqtyly])"
            theSQL = theSQL & ", product.[purqtymtd]=iif(isnull(tmpProduct.[purqtymtd]),0,tmpProduct.[purqtymtd])"
            theSQL = theSQL & ", product.[purqtyytd]=iif(isnull(tmpProduct.[purqtyytd]),0,tmpProduct.[purqtyytd])"
            theSQL = theSQL & ", product.[purqtyly]=iif(isnull(tmpProduct.[purqtyly]),0,tmpProduct.[purqtyly])"
            theSQL = theSQL & ", product.[useqtymtd]=iif(isnull(tmpProduct.[useqtymtd]),0,tmpProduct.[useqtymtd])"
            theSQL = theSQL & ", product.[useqtyytd]=iif(isnull(tmpProduct.[useqtyytd]),0,tmpProduct.[useqtyytd])"
            theSQL = theSQL & ", product.[useqtyly]=iif(isnull(tmpProduct.[useqtyly]),0,tmpProduct.[useqtyly])"
            theSQL = theSQL & " where product.part >='" & Replace(lastItem, "'", "''") & "' and product.part <='" & Replace(toItem, "'", "''") & "'"

            ' This is the last UpdateSQL; its failure returns PBS.errorMessage after the reset, so
            ' parts in the range may be left at zero.
            If UpdateSQL(theSQL, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If
            calcLedgerBalSW.Stop()

            ' The area-quantity step runs only after product figures are written, over the same
            ' lastItem to toItem range.
            If activateCSGN = True Then
                errorMsg = GenerateProductAreaQtySQL(dbLocation, NewPeriodYN, lastItem, toItem, maxRecords, currDate)
                If Mid(errorMsg, 1, 1) = "!" Then Throw New Exception(errorMsg)
            End If
            ' An empty return tells the caller the last batch is done. Otherwise toItem goes back
            ' as the next fromItem, and the next lookup starts at parts after it.
            If processAllRec = True Then toItem = ""
            Return toItem

        Catch ex As Exception
            ' The method name is logged with the message. The "!" prefix marks failure, the same
            ' test this method applies to its helpers' results.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
End Class
