' Rebuilds the sales, profit, purchase and usage totals in prodcsgn for one batch of parts, split
' by area, for the current month, the current financial year and the whole previous financial
' year. It first copies pbzsql.mdb to pbssql.mdb and reads the system date and settings. It then
' picks a part range, either the caller's or the next maxRecords parts after fromItem, and runs
' GenerateProdCsgnEOMSQL on it. Next it zeroes the range in prodcsgn, sums csgngrph into the
' copied tmpProduct table by part and area, and copies those sums back. The return value is the
' last part handled, so a caller can pass it as the next fromItem; an empty string means no batch
' follows and a leading "!" marks an error.
Imports System.Data.OleDb
Imports System.Web.Security
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms
Imports System.Net.Mail
Imports System.Web.Hosting
Imports System.IO.Compression
Imports vb = Microsoft.VisualBasic
Imports System.Math
Imports GemBox

Partial Public Class GenerateStatistics

    Public Function GenerateProductAreaStatisticsSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Try
            Dim sqlText, sqlText2, newFromItem, newToItem As String
            sqlText = ""
            sqlText2 = ""
            newFromItem = ""
            newToItem = ""
            Dim moreRecordsExist, salesIncludeUsage As Boolean
            moreRecordsExist = False
            salesIncludeUsage = False
            Dim processTime As New Stopwatch
            processTime.Start()
            Dim strError As String
            ' The copy runs before anything else, because the tmpProduct insert below writes into
            ' the copied pbssql database; if the copy fails, the run stops with PBS.errorMessage.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If
            ' One row is read from info and businfo, which supplies the system date, the usage
            ' flag and the year-end month used below.
            Dim iRow As DataRow = GetPBSData("Select pbsdate, activated999,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            Dim currentDate As Date = iRow("PbsDate")
            If NewPeriodYN = True Then
                ' For a new period the date moves to the first of the next month. For example, a
                ' PbsDate of 15 Mar 2024 becomes 01/Apr/2024.
                currentDate = DateAdd(DateInterval.Month, 1, currentDate).ToString("01/MMM/yyyy")
            End If
            ' A non-empty currDate overrides both the stored date and the new-period shift. It is
            ' checked with IsDate first, so a bad value returns a "!" message before any data is
            ' touched.
            If currDate > "" Then
                If IsDate(currDate) Then
                    currentDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim _activated999 As Boolean = iRow("Activated999")
            salesIncludeUsage = iRow("SalesIncludeUsage")
            ' With no toItem the range is paged. Up to maxRecords+1 parts strictly after fromItem
            ' are fetched, and the extra row shows whether another batch exists.
            If toItem = "" Then
                sqlText2 = "select top " & Str(maxRecords + 1) & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim productRecs As DataTable = GetPBSData(sqlText2, "Product", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                newFromItem = fromItem
                ' This is the full batch case. With maxRecords 2 and parts B, C and D after "A",
                ' three rows come back, newToItem is C (the second last row) and C is returned for
                ' the next call.
                If productRecs.Rows.Count > maxRecords And productRecs.Rows.Count > 1 Then ' if true there are more records then the max records
                    newToItem = productRecs.Rows(productRecs.Rows.Count - 2)("Part")
                    moreRecordsExist = False
                ElseIf productRecs.Rows.Count > 0 Then
                    newToItem = productRecs.Rows(productRecs.Rows.Count - 1)("Part")
                    ' Here the remaining parts fit in one batch, so the flag is set and the
                    ' function returns "" at the end. With maxRecords 0 and one row it stays
                    ' False, and that row is returned.
                    moreRecordsExist = (productRecs.Rows.Count <= maxRecords)
                Else
                    ' No parts follow fromItem, so the range collapses to fromItem and "" is
                    ' returned.
                    newToItem = fromItem
                    moreRecordsExist = True
                End If
            Else
                newFromItem = fromItem
                newToItem = toItem
            End If

            ' A "!" result from GenerateProdCsgnEOMSQL is raised as an exception, so the Catch
            ' below logs it and returns it with a "!" prefix.
            strError = GenerateProdCsgnEOMSQL(dbLocation, NewPeriodYN, newFromItem, newToItem, maxRecords, currDate)
            If Mid(strError, 1, 1) = "!" Then
                Throw New Exception(strError)
            End If
            ' Every statistic in the range is zeroed first. The later join update only touches
            ' part and area pairs that have csgngrph rows, so pairs without history end up at 0
            ' rather than keeping stale totals.
            sqlText = "update prodcsgn set salvalmtd=0,salvalytd=0,salvally=0,pftvalmtd=0,pftvalytd=0,pftvally=0,purvalmtd=0,purvalytd=0,purvally=0"
            sqlText = sqlText & ",salqtymtd=0,salqtyytd=0,salqtyly=0,useqtymtd=0,useqtyytd=0,useqtyly=0,purqtymtd=0,purqtyytd=0,purqtyly=0"
            sqlText = sqlText & " where part >='" & Replace(newFromItem, "'", "''") & "' and part <='" & Replace(newToItem, "'", "''") & "'"
            If UpdateSQL(sqlText, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            ' The financial year ends in month 6 unless YearEndMth holds a positive number.
            Dim yearEnd As Integer = 6
            If Val(iRow("YearEndMth") & "") > 0 Then yearEnd = CInt(Val(iRow("YearEndMth") & ""))

            Dim currentMonth, LastMonth, Lastyear, LastYearEndMonth, currentMonth24, lastyear24 As Integer

            ' Months are indexed as year*12+month, so a range of months is a simple between test.
            ' The SQL builds the same index from csgngrph year and month.
            currentMonth = Year(currentDate) * 12 + Month(currentDate)
            LastMonth = currentMonth
            ' currentMonth24 is the first month of the current financial year and lastyear24 is
            ' the last month of the previous one. With yearEnd 6 and March 2024, the year to date
            ' runs from July 2023 to March 2024, and last year runs from July 2022 to June 2023.
            If Month(currentDate) > yearEnd Then
                currentMonth24 = Year(currentDate) * 12 + (yearEnd + 1)
                LastYearEndMonth = LastMonth
                Lastyear = currentMonth24 - 12
                lastyear24 = currentMonth24 - 1
            Else
                ' When yearEnd is 12, month is never above it, and (Y-1)*12+13 equals Y*12+1,
                ' which is January of the current year.
                currentMonth24 = (Year(currentDate) - 1) * 12 + (yearEnd + 1)
                LastYearEndMonth = LastMonth
                Lastyear = currentMonth24 - 12
                lastyear24 = currentMonth24 - 1
            End If
            ' Each column is a conditional sum: a csgngrph row adds its value only when its month
            ' index falls in that column's window and the value is not null. Otherwise it adds 0.
            sqlText = " INSERT INTO [pbssql].tmpProduct SELECT part AS part, area" & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & currentMonth & " and isnull(csgngrph.salesval)=false,csgngrph.salesval,0)) AS [salvalmtd] " & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth24 & " and csgngrph.[month]+csgngrph.[year]*12<= " & LastYearEndMonth & _
                            " and isnull(csgngrph.salesval)=false,csgngrph.salesval,0)) AS [salvalytd] " & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & Lastyear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastyear24 & _
                            " and isnull(csgngrph.salesval)=false,csgngrph.salesval,0)) AS [salvally] "
            If salesIncludeUsage = False Then
                sqlText = sqlText & _
                ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & currentMonth & " and isnull(csgngrph.salesqty)=false,csgngrph.salesqty,0)) AS [salqtymtd] " & _
                ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth24 & " and csgngrph.[month]+csgngrph.[year]*12<= " & LastYearEndMonth & _
                    " and isnull(csgngrph.salesqty)=false,csgngrph.salesqty,0)) AS [salqtyytd] " & _
                ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & Lastyear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastyear24 & _
                    " and isnull(csgngrph.salesqty)=false,csgngrph.salesqty,0)) AS [salqtyly] "
            Else
                ' When sales include usage, each sales quantity adds salesqty and usageqty. Val of
                ' the value concatenated with '' turns a null into 0, so a null in either field
                ' does not void the row.
                sqlText = sqlText & _
                ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & currentMonth & " ,val(csgngrph.salesqty &'') +val(csgngrph.usageqty &''),0)) AS [salqtymtd] " & _
                ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth24 & " and csgngrph.[month]+csgngrph.[year]*12<= " & LastYearEndMonth & _
                    " ,val(csgngrph.salesqty &'') +val(csgngrph.usageqty &''),0)) AS [salqtyytd] " & _
                ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & Lastyear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastyear24 & _
                    " ,val(csgngrph.salesqty &'') +val(csgngrph.usageqty &''),0)) AS [salqtyly] "
            End If
            ' The usage, profit, purchase value and purchase quantity columns always use the
            ' null-skipping form, whatever the SalesIncludeUsage setting.
            sqlText = sqlText & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & currentMonth & " and isnull(csgngrph.usageqty)=false,csgngrph.usageqty,0)) AS [useqtymtd] " & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth24 & " and csgngrph.[month]+csgngrph.[year]*12<= " & LastYearEndMonth & _
                            " and isnull(csgngrph.usageqty)=false,csgngrph.usageqty,0)) AS [useqtyytd] " & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & Lastyear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastyear24 & _
                            " and isnull(csgngrph.usageqty)=false,csgngrph.usageqty,0)) AS [useqtyly] " & _
                          ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & currentMonth & " and isnull(csgngrph.profitval)=false,csgngrph.profitval,0)) AS [pftvalmtd] " & _
                            ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth24 & " and csgngrph.[month]+csgngrph.[year]*12<= " & LastYearEndMonth & _
                                " and isnull(csgngrph.profitval)=false,csgngrph.profitval,0)) AS [pftvalytd] " & _
                            ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & Lastyear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastyear24 & _
                                " and isnull(csgngrph.profitval)=false,csgngrph.profitval,0)) AS [pftvally] " & _
                            ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & currentMonth & " and isnull(csgngrph.purchval)=false,csgngrph.purchval,0)) AS [purvalmtd] " & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth24 & " and csgngrph.[month]+csgngrph.[year]*12<= " & LastYearEndMonth & _
                            " and isnull(csgngrph.purchval)=false,csgngrph.purchval,0)) AS [purvalytd] " & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & Lastyear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastyear24 & _
                            " and isnull(csgngrph.purchval)=false,csgngrph.purchval,0)) AS [purvally] " & _
                    ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & currentMonth & " and isnull(csgngrph.purchqty)=false,csgngrph.purchqty,0)) AS [purqtymtd] " & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & currentMonth24 & " and csgngrph.[month]+csgngrph.[year]*12<= " & LastYearEndMonth & _
                            " and isnull(csgngrph.purchqty)=false,csgngrph.purchqty,0)) AS [purqtyytd] " & _
                        ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & Lastyear & " and csgngrph.[month]+csgngrph.[year]*12<= " & lastyear24 & _
                            " and isnull(csgngrph.purchqty)=false,csgngrph.purchqty,0)) AS [purqtyly] "

            ' Only the last 24 months are scanned. The earliest month needed is the start of last
            ' financial year, which is at most 23 months before currentMonth.
            sqlText = sqlText & " from pbs.csgngrph where [year]*12+[month] >= " & (currentMonth - 24)
            sqlText = sqlText & " and csgngrph.part >='" & Replace(newFromItem, "'", "''") & "' and csgngrph.part <='" & Replace(newToItem, "'", "''") & "'"
            ' Grouping by part and area gives one tmpProduct row per pair, which matches the join
            ' keys used in the next update.
            sqlText = sqlText & " GROUP BY csgngrph.part, csgngrph.area"
            If UpdateSQL(sqlText, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            ' The inner join updates only prodcsgn rows that have a tmpProduct row for the same
            ' part and area. The isnull guards store 0 for any null sum.
            sqlText = "UPDATE prodcsgn INNER JOIN [pbssql].tmpProduct ON prodcsgn.part=tmpProduct.part and prodcsgn.area= tmpProduct.area set"
            sqlText = sqlText & "  prodcsgn.[salvalmtd]=iif(isnull(tmpProduct.[salvalmtd]),0,tmpProduct.[salvalmtd])"
            sqlText = sqlText & ", prodcsgn.[salvalytd]=iif(isnull(tmpProduct.[salvalytd]),0,tmpProduct.[salvalytd])"
            sqlText = sqlText & ", prodcsgn.[salvally]=iif(isnull(tmpProduct.[salvally]),0,tmpProduct.[salvally])"
            sqlText = sqlText & ", prodcsgn.[pftvalmtd]=iif(isnull(tmpProduct.[pftvalmtd]),0,tmpProduct.[pftvalmtd])"
            sqlText = sqlText & ", prodcsgn.[pftvalytd]=iif(isnull(tmpProduct.[pftvalytd]),0,tmpProduct.[pftvalytd])"
            sqlText = sqlText & ", prodcsgn.[pftvally]=iif(isnull(tmpProduct.[pftvally]),0,tmpProduct.[pftvally])"
            sqlText = sqlText & ", prodcsgn.[purvalmtd]=iif(isnull(tmpProduct.[purvalmtd]),0,tmpProduct.[purvalmtd])"
            sqlText = sqlText & ", prodcsgn.[purvalytd]=iif(isnull(tmpProduct.[purvalytd]),0,tmpProduct.[purvalytd])"
            sqlText = sqlText & ", prodcsgn.[purvally]=iif(isnull(tmpProduct.[purvally]),0,tmpProduct.[purvally])"
            sqlText = sqlText & ", prodcsgn.[salqtymtd]=iif(isnull(tmpProduct.[salqtymtd]),0,tmpProduct.[salqtymtd])"
            sqlText = sqlText & ", prodcsgn.[salqtyytd]=iif(isnull(tmpProduct.[salqtyytd]),0,tmpProduct.[salqtyytd])"
            sqlText = sqlText & ", prodcsgn.[salqtyly]=iif(isnull(tmpProduct.[salqtyly]),0,tmpProduct.[salqtyly])"
            sqlText = sqlText & ", prodcsgn.[purqtymtd]=iif(isnull(tmpProduct.[purqtymtd]),0,tmpProduct.[purqtymtd])"
            sqlText = sqlText & ", prodcsgn.[purqtyytd]=iif(isnull(tmpProduct.[purqtyytd]),0,tmpProduct.[purqtyytd])"
            sqlText = sqlText & ", prodcsgn.[purqtyly]=iif(isnull(tmpProduct.[purqtyly]),0,tmpProduct.[purqtyly])"
            sqlText = sqlText & ", prodcsgn.[useqtymtd]=iif(isnull(tmpProduct.[useqtymtd]),0,tmpProduct.[useqtymtd])"
            sqlText = sqlText & ", prodcsgn.[useqtyytd]=iif(isnull(tmpProduct.[useqtyytd]),0,tmpProduct.[useqtyytd])"
            sqlText = sqlText & ", prodcsgn.[useqtyly]=iif(isnull(tmpProduct.[useqtyly]),0,tmpProduct.[useqtyly])"
            ' The range filter keeps the update to this batch's parts and matches the bounds used
            ' by the zeroing and the insert.
            sqlText = sqlText & " where prodcsgn.part >='" & Replace(newFromItem, "'", "''") & "' and prodcsgn.part <='" & Replace(newToItem, "'", "''") & "'"

            If UpdateSQL(sqlText, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            processTime.Stop()
            ' When the flag is set, no batch follows and "" is returned. When the caller supplied
            ' toItem, the flag stays False and toItem is returned unchanged.
            If moreRecordsExist = True Then
                newToItem = ""
            End If
            Return newToItem
        Catch ex As Exception
            ' Any exception is logged with this method's name and returned with a "!" prefix, the
            ' same form that callers test for above.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

End Class
