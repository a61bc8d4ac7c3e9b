' Recomputes month-to-date, year-to-date and last-year totals on Supplier and product rows from
' the monthly SuppGrph and prodgrph history, one key range per call, so a caller can work through
' a large table in batches. Each method opens the shared sqldb connection, reads the system date
' and year-end month from info and businfo, and picks the batch range. It then zeroes the
' statistic columns in that range and overwrites them with one UPDATE joined to a grouped derived
' table, built in the shared strUpdate and strDT strings. The result is the last key processed,
' which is passed back as fromItem for the next batch; it is an empty string after the final
' batch, or a message starting with "!" on failure. The connection is closed before every return,
' and the product method also chains to GenerateProductEOMSQL and GenerateProductAreaQtySQL when
' the settings ask for it.
Imports System.Text.RegularExpressions
Imports GemBox.Spreadsheet
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class GenerateStatistics


    ''' <summary>
    ''' Generate Supplier Statistics based on data in SuppGrph
    ''' </summary>
    Public Function GenerateSupplierStatisticsSQL(ByVal dbLocation As String, NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim strSel As String = ""
            Dim strfrom As String = ""
            Dim strto As String = ""
            Dim lastrow As Boolean = False

            Dim stpWatch As Stopwatch = New Stopwatch()

            stpWatch.Start()

            If Not sqldb.open(dbLocation, "") Then Throw New Exception(sqldb.ErrorMessage)
            'get current date
            Dim rowData As DataRow = sqldb.getData("Select pbsdate, activated999,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim todayperiod As Date = CDate(rowData.Item("PbsDate"))
            If NewPeriodYN Then
                ' Building for a new period moves one month on and snaps to day 1. For example, a
                ' PbsDate of 15 Mar 2024 becomes 15 Apr 2024, formatted as "01/Apr/2024" and
                ' parsed back as 1 Apr 2024.
                todayperiod = CDate(DateAdd(DateInterval.Month, 1, todayperiod).ToString("01/MMM/yyyy"))
            End If
            'if currdate is entered then change the to-date
            If currDate > "" Then
                ' A valid currDate replaces the period outright, including any NewPeriodYN shift
                ' made above.
                If IsDate(currDate) Then
                    todayperiod = CDate(currDate)
                Else
                    sqldb.close()
                    ' This path returns a "!" message directly instead of throwing, so nothing is
                    ' logged and PBS.errorMessage is left unchanged.
                    Return "! Incorrect date format: " + currDate
                End If
            End If
            Dim activated999 As Boolean = CBool(rowData.Item("Activated999"))


            'Get the records to reevaluate
            Dim tbl As DataTable
            Dim stp1 As Stopwatch = New Stopwatch()
            stp1.Start()



            ' Asking for one row more than maxRecords shows whether more suppliers follow this
            ' batch. The strict > skips fromItem when choosing keys, and doubling single quotes
            ' keeps a code containing an apostrophe inside the SQL literal.
            strSel = "select top " & Str(maxRecords + 1) & " SuppCode from Supplier where SuppCode > '" & Replace(fromItem, "'", "''") & "' order by SuppCode"
            tbl = sqldb.getData(strSel, "").Tables(0)

            strfrom = fromItem
            ' When the extra row came back, the batch ends on the row before it. Otherwise this is
            ' the final batch.
            If tbl.Rows.Count > maxRecords And tbl.Rows.Count > 1 Then
                ' With maxRecords = 100 and 101 rows returned, strto is the 100th code and the
                ' 101st is left to start the next batch.
                strto = tbl.Rows(tbl.Rows.Count - 2).Item("SuppCode")
                lastrow = False
            ElseIf tbl.Rows.Count > 0 Then
                strto = tbl.Rows(tbl.Rows.Count - 1).Item("SuppCode")
                ' Fewer rows than maxRecords means the table ran out, so this is the last batch.
                lastrow = (tbl.Rows.Count <= maxRecords)
            Else
                ' No supplier follows fromItem, so the range shrinks to fromItem alone and the
                ' caller is told to stop.
                strto = fromItem
                lastrow = True
            End If

            stp1.Stop()


            ' Clears all nine totals across the batch range before the aggregate update, so values
            ' from an earlier run cannot survive.
            strUpdate = "update Supplier set purvalmtd=0,purvalytd=0,purvally=0"
            strUpdate &= ",fobvalmtd=0,fobvalytd=0,fobvally=0"
            strUpdate &= ",paidmtd=0,paidytd=0,paidly=0"
            ' The lower bound is inclusive, so the supplier equal to fromItem, which closed the
            ' previous batch, is cleared and recomputed here as well.
            strUpdate &= " where SuppCode >='" & Replace(strfrom, "'", "''") & "' and SuppCode <='" & Replace(strto, "'", "''") & "'"
            If Not (sqldb.UpdateData(strUpdate)) Then Throw New Exception(sqldb.ErrorMessage)

            Dim yearendmth As Integer = 6
            ' An empty or zero YearEndMth gives Val 0 here, which keeps the default year end of
            ' month 6.
            If Val(rowData.Item("YearEndMth") & "") > 0 Then
                yearendmth = Val(rowData.Item("YearEndMth") & "")
            End If
            ' Periods are counted as year*12+month so that ranges crossing a calendar year compare
            ' as plain integers; March 2024 gives 2024*12+3 = 24291.
            Dim currm As Integer = CInt(Year(todayperiod) * 12 + Month(todayperiod))
            Dim mtd As Integer = currm
            Dim ystartm, yendm, lystartm, lyendm As Integer
            ' With year end 6 and March 2024, the year started last July: ystartm = 2023*12+7 =
            ' 24283, and last year runs 24271 to 24282. For August 2024, ystartm = 2024*12+7 =
            ' 24295.
            If Month(todayperiod) > yearendmth Then
                ystartm = CInt(Year(todayperiod) * 12 + (yearendmth + 1))
                yendm = mtd
                lystartm = ystartm - 12
                lyendm = ystartm - 1
            Else
                ystartm = CInt((Year(todayperiod) - 1) * 12 + (yearendmth + 1))
                yendm = mtd
                lystartm = ystartm - 12
                lyendm = ystartm - 1
            End If


            ' Each output column sums one measure through iif over the same month index, so one
            ' pass over SuppGrph yields all three periods for purchases, FOB and payments.
            strUpdate = " (SELECT  suppcode,"
            strUpdate &= "  sum(iif(SuppGrph.[month]+SuppGrph.[year]*12= " & currm & " ,SuppGrph.purchval,0)) AS [purvalmtd] "
            strUpdate += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & ystartm & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & yendm & ",SuppGrph.purchval,0)) AS [purvalytd] "
            strUpdate += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & lystartm & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & lyendm & ",SuppGrph.purchval,0)) AS [purvally] "


            strUpdate += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12= " & currm & " ,SuppGrph.purchfob,0)) AS [fobvalmtd] "
            strUpdate += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & ystartm & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & yendm & ",SuppGrph.purchfob,0)) AS [fobvalytd] "
            strUpdate += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & lystartm & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & lyendm & " ,SuppGrph.purchfob,0)) AS [fobvally] "

            strUpdate += ",  sum(iif(SuppGrph.[month]+SuppGrph.[year]*12= " & currm & " ,SuppGrph.paidval,0)) AS [paidmtd] "
            strUpdate += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & ystartm & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & yendm & " ,SuppGrph.paidval,0)) AS [paidytd] "
            strUpdate += ", sum(iif(SuppGrph.[month]+SuppGrph.[year]*12>= " & lystartm & " and SuppGrph.[month]+SuppGrph.[year]*12<= " & lyendm & " ,SuppGrph.paidval,0)) AS [paidly] "

            ' lystartm is never earlier than currm-23, so a 24-month floor covers every period
            ' summed while limiting the rows scanned.
            strUpdate &= " from SuppGrph where [year]*12+[month] >= " & currm - 24
            ' Uses the same inclusive range as the zeroing step, so only suppliers in this batch
            ' are aggregated.
            strUpdate &= " and SuppGrph.SuppCode >='" & Replace(strfrom, "'", "''") & "' and SuppGrph.SuppCode <='" & Replace(strto, "'", "''") & "'"

            strUpdate &= " GROUP BY SuppGrph.SuppCode"
            strUpdate &= ") as dvdt_suppgrph"
            strDT = strUpdate


            strUpdate = "UPDATE Supplier set"
            ' isnull turns a NULL sum into 0, for example when every contributing SuppGrph value
            ' in the group is NULL.
            strUpdate &= "  Supplier.[purvalmtd]=isnull(dvdt_suppgrph.[purvalmtd],0)"
            strUpdate &= ", Supplier.[purvalytd]=isnull(dvdt_suppgrph.[purvalytd],0)"
            strUpdate &= ", Supplier.[purvally]=isnull(dvdt_suppgrph.[purvally],0)"
            strUpdate &= ", Supplier.[fobvalmtd]=isnull(dvdt_suppgrph.[fobvalmtd],0)"
            strUpdate &= ", Supplier.[fobvalytd]=isnull(dvdt_suppgrph.[fobvalytd],0)"
            strUpdate &= ", Supplier.[fobvally]=isnull(dvdt_suppgrph.[fobvally],0)"
            strUpdate &= ", Supplier.[paidmtd]=isnull(dvdt_suppgrph.[paidmtd],0)"
            strUpdate &= ", Supplier.[paidytd]=isnull(dvdt_suppgrph.[paidytd],0)"
            strUpdate &= ", Supplier.[paidly]=isnull(dvdt_suppgrph.[paidly],0)"
            ' Suppliers with no SuppGrph rows in the 24-month window are not touched by this
            ' statement and keep the zeros set above.
            strUpdate &= "  from supplier INNER JOIN " & strDT & " ON supplier.suppcode=dvdt_suppgrph.suppcode"


            If Not (sqldb.UpdateData(strUpdate)) Then Throw New Exception(sqldb.ErrorMessage)

            stpWatch.Stop()
            ' An empty result tells the caller that no batch is left.
            If lastrow Then strto = ""

            sqldb.close()


            Return strto
        Catch ex As Exception
            ' Failures are logged under this method's name, copied to PBS.errorMessage, and
            ' returned with a "!" prefix, which callers detect by the first character as done at
            ' the product step below.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen Then sqldb.close()
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Follows the same steps for product rows with sales, profit, purchase and usage measures. A
    ''' non-empty toItem fixes the range instead of batching from fromItem.
    ''' </summary>
    Public Function GenerateProductStatisticsSQL(ByVal dbLocation As String, NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim strSel As String = ""
            Dim strfrom As String = ""
            Dim strto As String = ""
            Dim lastrow As Boolean = False

            Dim activated999, consolidateMINMAX, salesIncludeUsage As Boolean
            Dim areaqty As Boolean = False
            Dim stpWatch As Stopwatch = New Stopwatch()

            stpWatch.Start()

            If Not sqldb.open(dbLocation, "") Then Throw New Exception(sqldb.ErrorMessage)
            'get current date
            Dim rowData As DataRow = sqldb.getData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim todayperiod As Date = CDate(rowData.Item("PbsDate"))
            If NewPeriodYN Then
                todayperiod = CDate(DateAdd(DateInterval.Month, 1, todayperiod).ToString("01/MMM/yyyy"))
            End If
            'if currdate is entered then change the to-date
            If currDate > "" Then
                If IsDate(currDate) Then
                    todayperiod = CDate(currDate)
                Else
                    sqldb.close()
                    Return "! Incorrect date format: " + currDate
                End If
            End If
            activated999 = CBool(rowData.Item("Activated999"))
            ' CsgnYN decides whether the area quantity step runs after the main update.
            areaqty = CBool(rowData.Item("CsgnYN"))
            consolidateMINMAX = CBool(rowData.Item("ConsolidateMinMax"))
            ' When set, the sales quantities below include usage quantities.
            salesIncludeUsage = CBool(rowData.Item("SalesIncludeUsage"))

            'Get the records to reevaluate
            If toItem = "" Then
                Dim tbl As DataTable
                Dim stp1 As Stopwatch = New Stopwatch()

                ' Same look-ahead batching as the supplier query, keyed on part.
                strSel = "select top " & Str(maxRecords + 1) & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                tbl = sqldb.getData(strSel, "").Tables(0)

                strfrom = fromItem
                If tbl.Rows.Count > maxRecords Then
                    ' The extra row means more parts follow; the batch ends on the row before it.
                    strto = tbl.Rows(tbl.Rows.Count - 2).Item("Part")
                    lastrow = False
                Else
                    strto = tbl.Rows(tbl.Rows.Count - 1).Item("Part")
                    lastrow = True
                End If

            Else
                ' With an explicit range, lastrow stays False, so the method returns toItem
                ' instead of an empty string.
                strfrom = fromItem
                strto = toItem
            End If

            'qty available for new period
            If NewPeriodYN Then
                ' The end-of-month step runs with the same range before any statistics are
                ' cleared. A "!" reply is rethrown so it is logged and the connection is closed.
                strSel = GenerateProductEOMSQL(dbLocation, NewPeriodYN, strfrom, strto, maxRecords, currDate)
                If Mid(strSel, 1, 1) = "!" Then Throw New Exception(strSel)
            End If

            ' Clears all eighteen value and quantity totals in the range, so parts without recent
            ' prodgrph rows end at zero.
            strUpdate = "update product set salvalmtd=0,salvalytd=0,salvally=0,pftvalmtd=0,pftvalytd=0,pftvally=0,purvalmtd=0,purvalytd=0,purvally=0"
            strUpdate &= ",salqtymtd=0,salqtyytd=0,salqtyly=0,useqtymtd=0,useqtyytd=0,useqtyly=0,purqtymtd=0,purqtyytd=0,purqtyly=0"
            strUpdate &= " where part >='" & Replace(strfrom, "'", "''") & "' and part <='" & Replace(strto, "'", "''") & "'"

            If Not (sqldb.UpdateData(strUpdate)) Then Throw New Exception(sqldb.ErrorMessage)

            'product
            Dim yearendmth As Integer = 6
            If Val(rowData.Item("YearEndMth") & "") > 0 Then
                yearendmth = Val(rowData.Item("YearEndMth") & "")
            End If
            Dim currm As Integer = CInt(Year(todayperiod) * 12 + Month(todayperiod))
            Dim mtd As Integer = currm
            Dim ystartm, yendm, lystartm, lyendm As Integer
            If Month(todayperiod) > yearendmth Then
                ystartm = CInt(Year(todayperiod) * 12 + (yearendmth + 1))
                yendm = mtd
                lystartm = ystartm - 12
                lyendm = ystartm - 1
            Else
                ystartm = CInt((Year(todayperiod) - 1) * 12 + (yearendmth + 1))
                yendm = mtd
                lystartm = ystartm - 12
                lyendm = ystartm - 1
            End If


            'product
            strUpdate = "(SELECT part,"
            strUpdate &= " sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & currm & " ,prodgrph.salesval,0)) AS [salvalmtd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & ystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & yendm & " ,prodgrph.salesval,0)) AS [salvalytd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & lystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & lyendm & ",prodgrph.salesval,0)) AS [salvally] "

            If Not salesIncludeUsage Then
                strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & currm & " ,prodgrph.salesqty,0)) AS [salqtymtd] "
                strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & ystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & yendm & " ,prodgrph.salesqty,0)) AS [salqtyytd] "
                strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & lystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & lyendm & " ,prodgrph.salesqty,0)) AS [salqtyly] "
            Else
                ' Each side is wrapped in isnull because NULL plus a number is NULL in SQL. A
                ' month with salesqty 5 and usageqty NULL adds 5, not NULL.
                strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & currm & " ,isnull(prodgrph.salesqty,0) +isnull(prodgrph.usageqty,0),0)) AS [salqtymtd] "
                strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & ystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & yendm & " ,isnull(prodgrph.salesqty,0) +isnull(prodgrph.usageqty,0),0)) AS [salqtyytd] "
                strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & lystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & lyendm & " ,isnull(prodgrph.salesqty,0) +isnull(prodgrph.usageqty,0),0)) AS [salqtyly] "
            End If
            ' Usage totals are always stored on their own, whichever way the sales quantities were
            ' built.
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & currm & " ,prodgrph.usageqty,0)) AS [useqtymtd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & ystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & yendm & " ,prodgrph.usageqty,0)) AS [useqtyytd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & lystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & lyendm & " ,prodgrph.usageqty,0)) AS [useqtyly] "

            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & currm & " ,prodgrph.profitval,0)) AS [pftvalmtd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & ystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & yendm & " ,prodgrph.profitval,0)) AS [pftvalytd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & lystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & lyendm & " ,prodgrph.profitval,0)) AS [pftvally] "

            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & currm & " ,prodgrph.purchval,0)) AS [purvalmtd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & ystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & yendm & " ,prodgrph.purchval,0)) AS [purvalytd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & lystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & lyendm & " ,prodgrph.purchval,0)) AS [purvally] "

            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12= " & currm & " ,prodgrph.purchqty,0)) AS [purqtymtd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & ystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & yendm & " ,prodgrph.purchqty,0)) AS [purqtyytd] "
            strUpdate &= ", sum(iif(prodgrph.[month]+prodgrph.[year]*12>= " & lystartm & " and prodgrph.[month]+prodgrph.[year]*12<= " & lyendm & " ,prodgrph.purchqty,0)) AS [purqtyly] "

            ' Same 24-month floor as the supplier query, which is enough to reach the start of
            ' last year.
            strUpdate &= " from prodgrph where [year]*12+[month] >= " & currm - 24
            strUpdate &= " and prodgrph.part >='" & Replace(strfrom, "'", "''") & "' and prodgrph.part <='" & Replace(strto, "'", "''") & "'"

            strUpdate &= " GROUP BY prodgrph.part"
            strUpdate &= ") as dvdt_prodgrph"
            strDT = strUpdate

            strUpdate = "UPDATE product set"
            strUpdate &= " product.[salvalmtd]=isnull(dvdt_prodgrph.[salvalmtd],0)"
            strUpdate &= ", product.[salvalytd]= isnull(dvdt_prodgrph.[salvalytd],0)"
            strUpdate &= ", product.[salvally]= isnull(dvdt_prodgrph.[salvally],0)"

            strUpdate &= ", product.[pftvalmtd]= isnull(dvdt_prodgrph.[pftvalmtd],0)"
            strUpdate &= ", product.[pftvalytd]= isnull(dvdt_prodgrph.[pftvalytd],0)"
            strUpdate &= ", product.[pftvally]= isnull(dvdt_prodgrph.[pftvally],0)"

            strUpdate &= ", product.[purvalmtd]= isnull(dvdt_prodgrph.[purvalmtd],0)"
            strUpdate &= ", product.[purvalytd]= isnull(dvdt_prodgrph.[purvalytd],0)"
            strUpdate &= ", product.[purvally]= isnull(dvdt_prodgrph.[purvally],0)"

            strUpdate &= ", product.[salqtymtd]= isnull(dvdt_prodgrph.[salqtymtd],0)"
            strUpdate &= ", product.[salqtyytd]= isnull(dvdt_prodgrph.[salqtyytd],0)"
            strUpdate &= ", product.[salqtyly]= isnull(dvdt_prodgrph.[salqtyly],0)"

            strUpdate &= ", product.[purqtymtd]= isnull(dvdt_prodgrph.[purqtymtd],0)"
            strUpdate &= ", product.[purqtyytd]= isnull(dvdt_prodgrph.[purqtyytd],0)"
            strUpdate &= ", product.[purqtyly]= isnull(dvdt_prodgrph.[purqtyly],0)"

            strUpdate &= ", product.[useqtymtd]= isnull(dvdt_prodgrph.[useqtymtd],0)"
            strUpdate &= ", product.[useqtyytd]= isnull(dvdt_prodgrph.[useqtyytd],0)"
            strUpdate &= ", product.[useqtyly]=isnull(dvdt_prodgrph.[useqtyly],0)"
            ' The inner join limits the update to parts that have prodgrph rows in the window.
            strUpdate &= "  from product INNER JOIN " & strDT & " ON product.part=dvdt_prodgrph.part"


            If Not (sqldb.UpdateData(strUpdate)) Then Throw New Exception(sqldb.ErrorMessage)
            stpWatch.Stop()

            If areaqty Then
                ' Area quantities are built after the product totals, for the same part range.
                strSel = GenerateProductAreaQtySQL(dbLocation, NewPeriodYN, strfrom, strto, maxRecords, currDate)
                If Mid(strSel, 1, 1) = "!" Then Throw New Exception(strSel)
            End If
            ' Only the final look-ahead batch reports an empty string.
            If lastrow Then strto = ""

            sqldb.close()

            Return strto
        Catch ex As Exception
            ' Same error path as the supplier method: log the error, record it in
            ' PBS.errorMessage, close the connection if open, and return a "!" message.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            If sqldb.isOpen Then sqldb.close()
            Return "!" & ex.Message
        End Try

    End Function

End Class
