' Rebuilds stored sales, profit, purchase and usage statistics and moves the business period
' forward. GenerateProductAreaStatisticsSQL works through product codes in batches over the shared
' sqldb connection. For each part range it zeroes the prodcsgn statistics, then fills them from
' csgngrph totals grouped by part and area, and returns the last part handled so the caller can
' pass it back as fromItem. generateCustGrp opens pbs.mdb through DAO and adds Stktrans lines into
' CustGrp totals, and SetNewPeriod advances the Info business date by one month. Errors caught by
' each method are logged, stored in PBS.errorMessage and returned with a leading "!", so callers
' test the first character.
Imports Microsoft.Office.Interop.Access.Dao
Imports BTVersions64
Partial Public Class GenerateStatistics
    ''' <summary>
    ''' Returns one of three things: the part to use as fromItem for the next batch; an empty string
    ''' once the range is finished or no product follows fromItem; or a message starting with "!".
    ''' maxRecords sets the batch size only when toItem is empty. When toItem is given, the whole
    ''' fromItem..toItem range is done in one call.
    ''' </summary>
    Public Function GenerateProductAreaStatisticsSQL(dbLocation As String, NewPeriodYN As Boolean, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Int32 = 0, Optional currDate As String = "") As String
        Try
            Dim sqlQuery As String = ""
            Dim fromPart As String = ""
            Dim toPart As String = ""
            Dim completedYN As Boolean = False
            Dim usesUsage As Boolean = False

            Dim myStopwatch As New Stopwatch
            myStopwatch.Start()

            ' sqldb is shared state, and every exit below closes it, including the early returns
            ' and the catch block.
            If Not sqldb.open(dbLocation, "") Then Throw New Exception(sqldb.ErrorMessage)

            ' info and businfo are cross-joined, so the first row supplies the business date, the
            ' 999 flag, whether usage counts as sales, and the year-end month.
            Dim drInfo As DataRow = sqldb.getData("Select pbsdate, activated999,SalesIncludeUsage,YearEndMth from info,businfo", "").Tables(0).Rows(0)
            Dim pbsDate As Date = drInfo("PbsDate")
            ' For a new period, statistics are built for the first day of the month after the
            ' stored date. For example, a PbsDate in March 2024 gives 1 April 2024.
            If NewPeriodYN Then pbsDate = DateAdd(DateInterval.Month, 1, pbsDate).ToString("01/MMM/yyyy")
            ' A non-empty currDate replaces that date outright. One that IsDate rejects ends the
            ' call with a "!" message before any table is changed.
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = currDate
                Else
                    sqldb.close()
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            Dim isActivated999 As Boolean = drInfo("Activated999")
            usesUsage = drInfo("SalesIncludeUsage")

            If toItem = "" Then
                ' One row more than the batch size is fetched so the code can tell whether parts
                ' remain. Parts here are strictly greater than fromItem, but the updates below use
                ' >=, so fromItem itself falls inside each batch again.
                sqlQuery = "select top " & Str(maxRecords + 1) & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim dtItems As DataTable = sqldb.getData(sqlQuery, "").Tables(0)
                fromPart = fromItem
                ' Example with maxRecords 3: four rows p1..p4 mean more remain, so the batch ends
                ' at p3, the second-to-last row, and p3 is returned. Two rows end the batch at the
                ' last row with completedYN True. With the default maxRecords of 0, one row is
                ' read and becomes toPart with completedYN False.
                If dtItems.Rows.Count > maxRecords And dtItems.Rows.Count > 1 Then
                    toPart = dtItems.Rows(dtItems.Rows.Count - 2).Item("Part")
                    completedYN = False
                Else
                    If dtItems.Rows.Count = 0 Then
                        sqldb.close()
                        Return ""
                    End If
                    toPart = dtItems.Rows(dtItems.Rows.Count - 1).Item("Part")
                    completedYN = (dtItems.Rows.Count <= maxRecords)
                End If
            Else
                fromPart = fromItem
                toPart = toItem
            End If

            If NewPeriodYN Then
                ' For a new period, the end-of-month step runs first over the same part range and
                ' date. A "!" result from it aborts this method through the catch block.
                Dim ret1 As String = GenerateProdCsgnEOMSQL(dbLocation, NewPeriodYN, fromPart, toPart, maxRecords, currDate)
                If Mid(ret1, 1, 1) = "!" Then Throw New Exception(ret1)
            End If

            ' Every statistic in the range is zeroed first because the later UPDATE only reaches
            ' prodcsgn rows that have matching csgngrph totals. Rows with no history in the window
            ' would otherwise keep their old figures.
            strUpdate = "update prodcsgn set salvalmtd=0,salvalytd=0,salvally=0,pftvalmtd=0,pftvalytd=0,pftvally=0,purvalmtd=0,purvalytd=0,purvally=0"
            strUpdate &= ",salqtymtd=0,salqtyytd=0,salqtyly=0,useqtymtd=0,useqtyytd=0,useqtyly=0,purqtymtd=0,purqtyytd=0,purqtyly=0"
            strUpdate &= " where part >='" & Replace(fromPart, "'", "''") & "' and part <='" & Replace(toPart, "'", "''") & "'"
            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)

            ' The year-end month defaults to 6 when YearEndMth is empty, non-numeric or not
            ' positive.
            Dim YearEndMth As Integer = 6
            If Val(drInfo("YearEndMth") & "") > 0 Then YearEndMth = Val(drInfo("YearEndMth") & "")
            Dim monthIndex As Integer
            ' Months are numbered as year*12+month so ranges crossing a year boundary compare as
            ' plain integers, matching the csgngrph [year]*12+[month] expressions below.
            monthIndex = (Year(pbsDate) * 12) + Month(pbsDate)
            Dim pdMonthIndex As Integer = monthIndex
            Dim pyMonthIndex As Integer
            Dim lyFromMonthIndex As Integer
            Dim lyToMonthIndex As Integer
            ' pyMonthIndex is the first month of the current financial year, the month after
            ' YearEndMth. Example with YearEndMth 6 in March 2024: March is not after June, so the
            ' year began July 2023 (24283). Year to date is then 24283..24291, and last year is
            ' 24271..24282, July 2022 to June 2023. With YearEndMth 12 the else branch yields
            ' January of the current year.
            If Month(pbsDate) > YearEndMth Then
                pyMonthIndex = (Year(pbsDate) * 12 + (YearEndMth + 1))
                lyFromMonthIndex = pdMonthIndex
                lyToMonthIndex = pyMonthIndex - 12
            Else
                pyMonthIndex = (Year(pbsDate) - 1) * 12 + (YearEndMth + 1)
                lyFromMonthIndex = pdMonthIndex
                lyToMonthIndex = pyMonthIndex - 12
            End If

            ' The derived table sums csgngrph per part and area. It uses iif on the month number
            ' to split each measure into the current month, the year to date and the previous
            ' financial year.
            strUpdate = "(SELECT part,area"
            '-------- value -----------
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & pdMonthIndex & ",csgngrph.salesval,0)) AS [salvalmtd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & pyMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & lyFromMonthIndex & " ,csgngrph.salesval,0)) AS [salvalytd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & lyToMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & (pyMonthIndex - 1) & " ,csgngrph.salesval,0)) AS [salvally] "
            '-------- qty ----------
            If Not usesUsage Then
                strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & pdMonthIndex & " ,csgngrph.salesqty,0)) AS [salqtymtd] "
                strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & pyMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & lyFromMonthIndex & " ,csgngrph.salesqty,0)) AS [salqtyytd] "
                strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & lyToMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & pyMonthIndex - 1 & " ,csgngrph.salesqty,0)) AS [salqtyly] "
            Else
                strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & pdMonthIndex & " ,isnull(csgngrph.salesqty,0) +isnull(csgngrph.usageqty,0),0)) AS [salqtymtd] "
                strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & pyMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & lyFromMonthIndex & " ,isnull(csgngrph.salesqty,0) +isnull(csgngrph.usageqty,0),0)) AS [salqtyytd] "
                strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & lyToMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & pyMonthIndex - 1 & " ,isnull(csgngrph.salesqty,0) +isnull(csgngrph.usageqty,0),0)) AS [salqtyly] "
            End If
            '-----usage ------
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & pdMonthIndex & " ,csgngrph.usageqty,0)) AS [useqtymtd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & pyMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & lyFromMonthIndex & " ,csgngrph.usageqty,0)) AS [useqtyytd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & lyToMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & pyMonthIndex - 1 & " ,csgngrph.usageqty,0)) AS [useqtyly] "
            '-----profit-------
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & pdMonthIndex & " ,csgngrph.profitval,0)) AS [pftvalmtd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & pyMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & lyFromMonthIndex & " ,csgngrph.profitval,0)) AS [pftvalytd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & lyToMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & pyMonthIndex - 1 & " ,csgngrph.profitval,0)) AS [pftvally] "
            '-----purchase---
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & pdMonthIndex & " ,csgngrph.purchval,0)) AS [purvalmtd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & pyMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & lyFromMonthIndex & " ,csgngrph.purchval,0)) AS [purvalytd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & lyToMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & pyMonthIndex - 1 & " ,csgngrph.purchval,0)) AS [purvally] "
            '-----'purqty---
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12= " & pdMonthIndex & " ,csgngrph.purchqty,0)) AS [purqtymtd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & pyMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & lyFromMonthIndex & " ,csgngrph.purchqty,0)) AS [purqtyytd] "
            strUpdate &= ", sum(iif(csgngrph.[month]+csgngrph.[year]*12>= " & lyToMonthIndex & " and csgngrph.[month]+csgngrph.[year]*12<= " & pyMonthIndex - 1 & " ,csgngrph.purchqty,0)) AS [purqtyly] "

            ' Reading 24 months back is enough, because the start of the previous financial year
            ' is at most 23 months before the current month.
            strUpdate &= " from csgngrph where [year]*12+[month] >= " & monthIndex - 24
            strUpdate &= " and csgngrph.part >='" & Replace(fromPart, "'", "''") & "' and csgngrph.part <='" & Replace(toPart, "'", "''") & "'"
            strUpdate &= " GROUP BY csgngrph.part, csgngrph.area"
            strUpdate &= ") as dvdt_csgngrph"

            '---store this string
            strDT = strUpdate

            'now update prodcsgn from strDT.
            strUpdate = "UPDATE prodcsgn set"
            ' isnull writes 0 where a group's sum is null, so no statistic is left null.
            strUpdate &= "  prodcsgn.[salvalmtd]=isnull(dvdt_csgngrph.[salvalmtd],0)"
            strUpdate &= ", prodcsgn.[salvalytd]=isnull(dvdt_csgngrph.[salvalytd],0)"
            strUpdate &= ", prodcsgn.[salvally]=isnull(dvdt_csgngrph.[salvally],0)"
            strUpdate &= ", prodcsgn.[pftvalmtd]=isnull(dvdt_csgngrph.[pftvalmtd],0)"
            strUpdate &= ", prodcsgn.[pftvalytd]=isnull(dvdt_csgngrph.[pftvalytd],0)"
            strUpdate &= ", prodcsgn.[pftvally]=isnull(dvdt_csgngrph.[pftvally],0)"
            strUpdate &= ", prodcsgn.[purvalmtd]=isnull(dvdt_csgngrph.[purvalmtd],0)"
            strUpdate &= ", prodcsgn.[purvalytd]=isnull(dvdt_csgngrph.[purvalytd],0)"
            strUpdate &= ", prodcsgn.[purvally]=isnull(dvdt_csgngrph.[purvally],0)"

            strUpdate &= ", prodcsgn.[salqtymtd]=isnull(dvdt_csgngrph.[salqtymtd],0)"
            strUpdate &= ", prodcsgn.[salqtyytd]=isnull(dvdt_csgngrph.[salqtyytd],0)"
            strUpdate &= ", prodcsgn.[salqtyly]=isnull(dvdt_csgngrph.[salqtyly],0)"

            strUpdate &= ", prodcsgn.[purqtymtd]=isnull(dvdt_csgngrph.[purqtymtd],0)"
            strUpdate &= ", prodcsgn.[purqtyytd]=isnull(dvdt_csgngrph.[purqtyytd],0)"
            strUpdate &= ", prodcsgn.[purqtyly]=isnull(dvdt_csgngrph.[purqtyly],0)"

            strUpdate &= ", prodcsgn.[useqtymtd]=isnull(dvdt_csgngrph.[useqtymtd],0)"
            strUpdate &= ", prodcsgn.[useqtyytd]=isnull(dvdt_csgngrph.[useqtyytd],0)"
            strUpdate &= ", prodcsgn.[useqtyly]=isnull(dvdt_csgngrph.[useqtyly],0)"
            ' This UPDATE ... FROM ... INNER JOIN form and two-argument isnull are SQL Server
            ' syntax. The derived table held in strDT is joined on both part and area, so each
            ' prodcsgn row gets the totals for its own area.
            strUpdate &= "  from prodcsgn INNER JOIN " & strDT & " ON (prodcsgn.part=dvdt_csgngrph.part and prodcsgn.area=dvdt_csgngrph.area)"

            If Not sqldb.UpdateData(strUpdate) Then Throw New Exception(sqldb.ErrorMessage)
            myStopwatch.Stop()
            ' After the last batch the empty return signals completion. Otherwise the returned
            ' part becomes the next fromItem.
            If completedYN Then toPart = ""
            sqldb.close()

            Return toPart

        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            ' The connection is closed only if open, since the failure may come from sqldb.open
            ' itself.
            If sqldb.isOpen Then sqldb.close()
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Adds IE Stktrans lines for parts fromItem..toItem, due from 24 months before the business
    ''' date, into CustGrp totals per customer Reference, group, year and month. It returns
    ''' "Success" or a "!" message.
    ''' </summary>
    Public Function generateCustGrp(DBLocation As String, fromItem As String, toItem As String, Optional maxRecords As Int32 = 0, Optional currDate As String = "") As String
        Dim SQLstring As String = ""
        Dim maxCounter As Integer = 0
        Dim nextPart As String = ""
        Dim db As Database
        Dim rs As Recordset, rs2 As Recordset
        Dim pbsDate As Date
        Dim part As String = ""
        Dim custCode As String = ""
        Dim grpCode As String = ""
        Dim strRef As String = ""
        Dim profit As Double = 0.0
        Try

            Dim drInfo As DataRow = sqldb.getData("Select pbsdate, activated999 from info,businfo", "").Tables(0).Rows(0)
            pbsDate = drInfo("PbsDate")
            Dim isActivated999 As Boolean = drInfo("Activated999")

            ' DAO opens pbs.mdb shared (not exclusive) and writable.
            db = dbEngine.OpenDatabase(DBLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            ' A table-type recordset is needed for Seek. Seek below passes four values, so the
            ' CustCode index must cover customer, group, year and month in that order.
            rs = db.OpenRecordset("CustGrp")
            rs.Index = "CustCode" 'pick the index - no need to sort after that
            Dim yrMthMinus24 As Date = DateAdd(DateInterval.Month, -24, pbsDate)
            ' The cut-off is moved to the first of its month. For example, a business date of 15
            ' March 2024 gives 1 March 2022.
            yrMthMinus24 = "01/" & MonthName(Month(yrMthMinus24), False) & "/" & Year(yrMthMinus24)
            ' Rows of the business date's year and before are deleted only when fromItem is empty, that
            ' is, on the first batch; those from the cut-off on are built again below.
            If fromItem = "" Then
                SQLstring = "Delete * from CustGrp"
                SQLstring &= " where year <= " & Year(pbsDate) & " Or (Year = " & Year(yrMthMinus24) & " and month < " & Month(yrMthMinus24) & ")"
                db.Execute(SQLstring)
            End If
            ' With 999 activated, transactions come from pbo's Stktrans. Either query is then
            ' passed through PBS.setDBOpenString before being opened.
            If isActivated999 Then
                strRef = "Select Stktrans.Part,Product.GrpCode,Stktrans.Reference,Stktrans.DueDate,Stktrans.Profit,Supp,PreTaxPrice,Nett from pbo.Stktrans inner join product on product.part=stktrans.part"
                ' Only IE transactions are read, matched with the Access wildcard *, and only
                ' those due on or after the cut-off. The # delimiters make it an Access date
                ' literal.
                strRef &= " where Stktrans.ID Like 'IE*' and DueDate>=#" & yrMthMinus24 & "#"
            Else
                strRef = "Select Stktrans.Part,Product.GrpCode,Stktrans.Reference,Stktrans.DueDate,Stktrans.Profit,Supp,PreTaxPrice,Nett from Stktrans inner join product on product.part=stktrans.part"
                strRef &= " where Stktrans.ID Like 'IE*' and DueDate>=#" & yrMthMinus24 & "#"
            End If

            ' This part range includes both ends, and fromItem and toItem are used exactly as
            ' given.
            strRef &= " and  stktrans.part>='" & Replace(fromItem, "'", "''") & "' and stktrans.part <='" & Replace(toItem, "'", "''") & "'"

            strRef = PBS.setDBOpenString(strRef, DBLocation)
            rs2 = db.OpenRecordset(strRef)
            If rs2.RecordCount > 0 Then
                rs2.MoveLast()
                rs2.MoveFirst()
                While Not rs2.EOF
                    part = rs2.Fields("Part").Value & ""
                    custCode = Trim(rs2.Fields("Reference").Value & "")
                    grpCode = Trim(rs2.Fields("GrpCode").Value & "")
                    ' Group codes sorting before "0" are filed under BLANK so every line gets a
                    ' usable key.
                    If grpCode < "0" Then grpCode = "BLANK"
                    ' Seek looks for an existing row for this customer, group and due month. A
                    ' match is edited; otherwise a new row is added with its four key fields set.
                    rs.Seek("=", custCode, grpCode, Year(rs2.Fields("DueDate").Value), Month(rs2.Fields("DueDate").Value))
                    If Not rs.NoMatch Then
                        If EditRec(rs) = False Then Throw New Exception("Error generateCustGrp " & PBS.errorMessage)
                    Else
                        If AddNewRec(rs) = False Then Throw New Exception("Error generateCustGrp " & PBS.errorMessage)
                        rs.Fields("CustCode").Value = custCode
                        rs.Fields("GrpCode").Value = grpCode
                        rs.Fields("Year").Value = Year(rs2.Fields("DueDate").Value)
                        rs.Fields("Month").Value = Month(rs2.Fields("DueDate").Value)

                    End If
                    ' Amounts accumulate onto the row, and Val on value & "" turns nulls in a new
                    ' row into 0. Example: Supp 3 at PreTaxPrice 12.50 with Profit 9 adds 3 to
                    ' Trans, 37.50 to SalesVal and 9 to ProfitVal.
                    rs.Fields("Trans").Value = Val((rs.Fields("Trans").Value & "")) + Val(rs2.Fields("Supp").Value & "")
                    rs.Fields("SalesVal").Value = Val((rs.Fields("SalesVal").Value & "")) + Val((rs2.Fields("PreTaxPrice").Value & "")) * Val((rs2.Fields("Supp").Value & ""))
                    rs.Fields("ProfitVal").Value = Val(rs.Fields("ProfitVal").Value & "") + Val(rs2.Fields("Profit").Value & "")
                    If UpdateRec(rs) = False Then Throw New Exception("Error BT StkUpdate " & PBS.errorMessage)

                    rs2.MoveNext()
                End While
            End If
            rs2.Close()
            db.Close()
            Return "Success"
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            ' Both recordsets and the database go to CloseQuietly, since the failure may have come
            ' before any of them was opened.
            CloseQuietly(db, rs, rs2)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Moves the business period forward one month and records the highest Stktrans UID at that
    ''' point in BUSInfo.lastmthuid. It returns "Success" or a "!" message.
    ''' </summary>
    Public Function SetNewPeriod(dblocation As String)
        Dim dbPBS As Database, dbPBO As Database
        Try
            Dim rsInfo As Recordset
            Dim rsBUS As Recordset

            dbPBS = dbEngine.OpenDatabase(dblocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            dbPBO = dbEngine.OpenDatabase(dblocation & "\pbo.mdb", False, False, ";pwd=" & PBS.dbPwd)
            rsInfo = dbPBS.OpenRecordset("Info")
            rsInfo.MoveFirst()
            rsBUS = dbPBS.OpenRecordset("BUSInfo")
            Dim activated999 As Boolean = rsBUS.Fields("activated999").Value
            Dim loPbsDate As Date
            Dim hiPbsDate As Date

            loPbsDate = rsInfo.Fields("PbsDate").Value
            ' The new date is the first of the following month. For example, PbsDate 15 March 2024
            ' gives 1 April 2024, PeriodNo 4 and YearNo 2024.
            hiPbsDate = DateAdd(DateInterval.Month, 1, loPbsDate).ToString("01/MMM/yyyy")

            If EditRec(rsInfo) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
            rsInfo.Fields("PbsDate").Value = hiPbsDate
            rsInfo.Fields("PeriodNo").Value = Month(hiPbsDate)
            rsInfo.Fields("YearNo").Value = Year(hiPbsDate)
            If UpdateRec(rsInfo) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)

            Dim rs2 As Recordset
            ' Stktrans is read from pbo.mdb when 999 is activated and from pbs.mdb otherwise,
            ' matching the source chosen in generateCustGrp.
            If activated999 Then
                rs2 = dbPBO.OpenRecordset("Stktrans")
            Else
                rs2 = dbPBS.OpenRecordset("Stktrans")
            End If

            ' With the UID index set on the table-type recordset, MoveLast lands on the highest
            ' UID. If Stktrans is empty, lastmthuid is left unchanged.
            rs2.Index = "UID"
            If rs2.RecordCount > 0 Then
                rs2.MoveLast()
                If EditRec(rsBUS) = False Then Throw New Exception("Error EditRec BUSInfo - " & PBS.errorMessage)
                rsBUS.Fields("lastmthuid").Value = Val(rs2.Fields("uid").Value & "")
                If UpdateRec(rsBUS) = False Then Throw New Exception("Error UpdateRec BUSInfo - " & PBS.errorMessage)
            End If

            rs2.Close()
            rsInfo.Close()
            rsBUS.Close()
            dbPBS.Close()
            dbPBO.Close()
            Return "Success"
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            CloseQuietly(dbPBS)
            CloseQuietly(dbPBO)
            Return "!" & ex.Message
        End Try

    End Function

End Class
