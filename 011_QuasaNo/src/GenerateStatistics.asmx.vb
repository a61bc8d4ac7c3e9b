' Recomputes the order totals for each part and area in the ProdCsgn table of pbs.mdb, one batch
' of parts per call, and returns the part at which the batch ended. GenerateProductAreaOrders
' reads its settings from one info row. It sets the part range either by walking the Product table
' for up to maxRecords parts or from the given fromItem and toItem, and zeroes the totals in that
' range. It then makes two passes over the ProdCsgn rows in range. The first pass sums back,
' customer, supplier and suspended orders from stock transactions, and the second adds JC
' transactions onto the totals the first pass stored, so the passes must run in that order.
' Failures come back as text starting with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.IO.Compression

Partial Public Class GenerateStatistics
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns "" when NewPeriodYN is True or when the batch reaches the end of the Product table,
    ''' and the batch's upper part code otherwise. A bad currDate or an exception returns "!" plus a
    ''' message, and a failed reset returns PBS.errorMessage. maxRecords is used only when toItem is
    ''' empty.
    ''' </summary>
    Public Function GenerateProductAreaOrders(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        ' currDate allows the date to be selected
        Dim activated999, consolidateMinMax, consign As Boolean
        Dim dr As DataRow
        Dim lastBatch As Boolean
        Dim yearendPeriod, currPeriod, poPeriod As Int32
        Dim fromPart, sqlStmt, searchStr As String
        Dim compareValue As Int32
        Dim errstring As String
        Dim currdateval As DateTime
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim salesIncludeUsage As Boolean
        Dim startPeriod, thisPeriod, yearStart As Int32
        Dim toPart, updateStr As String
        Dim avCost, bkOrdQty, bkOrdVal, custOrdQty, custOrdVal As Double
        Dim fieldlist As String
        Dim transactionTable As DataTable
        Dim startPart, prevPart As String
        Dim indx As Integer
        Dim indstyl As String
        Dim jcOrdQty, jcOrdVal, lastCost As Double
        Dim rowCount, lineCount As Integer
        Dim currPart As String
        Dim recCount As Integer
        Dim suppOrdDate As DateTime
        Dim suppOrdQty, suppOrdVal As Double
        Dim sw As Stopwatch
        Dim yearendMth, numrows, prindx As Integer
        Dim prdview As DataView
        Dim jcindx As Integer
        Dim jcView As DataView
        Dim ex As Exception

        If NewPeriodYN Then
            GenerateProductAreaOrders = "" ' running at the end of period - do nothing
        Else
            errstring = ""
            compareValue = 0
            searchStr = ""
            sqlStmt = ""
            updateStr = ""
            fromPart = ""
            toPart = ""
            lastBatch = False
            consign = False
            consolidateMinMax = False
            salesIncludeUsage = False
            Try
                sw = New Stopwatch
                sw.Start()
                ' Only the first row of the joined info, pbsinfo and businfo query is read; it
                ' supplies the run date and every setting used below.
                dr = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,BOMonths,COMonths,SOMonths,IndustryStyle,YearEndMth from info,pbsinfo,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
                currdateval = CDate(dr("PbsDate"))
                ' A non-empty currDate replaces the stored date, and an unparseable one ends the
                ' call before any database is opened or changed.
                If currDate > "" Then ' determine current date from currDate
                    If IsDate(currDate) Then
                        currdateval = CDate(currDate)
                    Else
                        GenerateProductAreaOrders = "! Incorrect date format: " & currDate
                        Exit Function
                    End If
                End If
                activated999 = CBool(dr("Activated999"))
                consign = CBool(dr("CsgnYN"))
                consolidateMinMax = CBool(dr("ConsolidateMinMax"))
                salesIncludeUsage = CBool(dr("SalesIncludeUsage"))
                indstyl = Trim(dr("industryStyle") & "")
                ' The year-end month defaults to 6 when the stored value is blank, zero, negative
                ' or non-numeric, because Val gives 0 or less for those.
                yearendMth = 6
                If Val(dr("YearEndMth") & "") > 0 Then
                    yearendMth = CInt(Val(dr("YearEndMth") & ""))
                End If
                ' Periods are counted as year*12+month, so consecutive months differ by exactly
                ' one, including across a year boundary.
                thisPeriod = Year(currdateval) * 12 + Month(currdateval)
                currPeriod = thisPeriod
                ' For example, with yearendMth 6, a date in month 8 of year Y gives yearStart =
                ' Y*12+7, and a date in month 3 gives (Y-1)*12+7; in both cases this is the month
                ' 7 that most recently began the financial year.
                If Month(currdateval) > yearendMth Then
                    yearStart = Year(currdateval) * 12 + (yearendMth + 1)
                    poPeriod = currPeriod
                    startPeriod = yearStart - 12
                    yearendPeriod = yearStart - 1
                Else
                    yearStart = (Year(currdateval) - 1) * 12 + (yearendMth + 1)
                    poPeriod = currPeriod
                    startPeriod = yearStart - 12
                    yearendPeriod = yearStart - 1
                End If

                ' With no toItem, the end of the batch is found by walking the Product table in
                ' Part index order.
                If toItem = "" Then
                    db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
                    rs = db.OpenTable("Product")
                    rs.Index = "Part"
                    ' Seek lands on the first part not below fromItem. An exact match is stepped
                    ' over so the batch starts after fromItem, and if nothing follows it the
                    ' cursor is put back on the last part instead of being left at EOF.
                    If fromItem > "" Then
                        rs.Seek(">=", fromItem)
                        If fromItem = rs.Fields("Part").Value & "" Then
                            If Not rs.EOF Then rs.MoveNext()
                            If rs.EOF Then rs.MoveLast()
                        End If
                        fromPart = rs.Fields("Part").Value & ""
                    Else
                        rs.MoveFirst()
                        fromPart = rs.Fields("Part").Value & ""
                    End If
                    ' The walk stops once the count exceeds maxRecords, leaving toPart on the part
                    ' where it stopped. For example, with maxRecords 2 and parts A, B, C, D from
                    ' the start, toPart becomes C and the cursor moves on to D.
                    numrows = 0
                    Do While Not rs.EOF
                        toPart = rs.Fields("Part").Value & ""
                        numrows += 1
                        If numrows > maxRecords Then
                            rs.MoveNext()
                            Exit Do
                        End If
                        rs.MoveNext()
                    Loop
                    ' EOF here means no part lies beyond the walk, so this batch is the last one.
                    lastBatch = rs.EOF
                    rs.Close()
                    db.Close()
                    ' The batch is the last when the walk reached the end of the table, or on a
                    ' short count.
                    If lastBatch Or numrows < maxRecords Then
                        lastBatch = True
                    Else
                        lastBatch = False
                    End If
                Else
                    fromPart = fromItem
                    toPart = toItem
                End If

                ' Both passes below share this connection and the single ProdCsgn recordset opened
                ' from it.
                db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
                ' Zeroing first means a part-area with no matching transactions ends with zero
                ' totals and a null SuppOrdDate.
                updateStr = "update prodcsgn set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0,supporddate=null"
                ' Single quotes in part codes are doubled so they stay inside the SQL string
                ' literals.
                updateStr = updateStr & " where part >='" & Replace(fromPart, "'", "''") & "' and part <='" & Replace(toPart, "'", "''") & "'"
                If UpdateSQL(updateStr, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    db.Close()
                    GenerateProductAreaOrders = PBS.errorMessage
                    Exit Function
                End If

                rowCount = 0
                lineCount = 0
                currPart = ""
                prevPart = ""
                indx = 0
                recCount = 0
                custOrdQty = 0
                custOrdVal = 0
                suppOrdQty = 0
                suppOrdVal = 0
                bkOrdQty = 0
                bkOrdVal = 0
                jcOrdQty = 0
                jcOrdVal = 0
                avCost = 0
                lastCost = 0
                suppOrdDate = Nothing
                sw.Start()

                fieldlist = "Part,  Area"
                fieldlist &= ",CustOrdQty,CustOrdVal,SuppOrdQty,SuppOrdVal,BkOrdQty,BkOrdVal,JCOrdQty,JCOrdVal,AveCost,LastCost,SuppOrdDate"
                ' The rows are ordered by part and then area, and each row's own Area later
                ' selects which transactions it receives.
                sqlStmt = "Select " & fieldlist & " from ProdCsgn where part >='" & Replace(fromPart, "'", "''") & "' and part <= '" & Replace(toPart, "'", "''") & "' order by part,area"
                rs = db.OpenRecordset(sqlStmt)

                ' The activated999 setting decides whether transactions are read from pbo.Stktrans
                ' or pbs.Stktrans; the columns and filters are the same either way.
                If activated999 Then
                    sqlStmt = "Select Part,FromArea,TrnType,Ord,Supp,Price,Nett,Suspended,BkOrd,duedate from pbo.Stktrans"
                Else
                    sqlStmt = "Select Part,FromArea,TrnType,Ord,Supp,Price,Nett,Suspended,BkOrd,duedate from pbs.Stktrans"
                End If
                startPart = fromPart
                ' An empty fromPart becomes "." as the lower bound of both transaction queries,
                ' while the ProdCsgn reset and select use fromPart unchanged.
                If startPart = "" Then startPart = "."
                sqlStmt = sqlStmt & " where part >='" & Replace(startPart, "'", "''") & "' and part <= '" & Replace(toPart, "'", "''") & "'"
                ' Only transactions whose id matches the BO, CO or SO patterns are loaded for the
                ' first pass.
                sqlStmt &= " and (id like 'BO*' or id like 'CO*' or id like 'SO*')"
                sqlStmt &= " order by part,fromarea"
                transactionTable = GetPBSData(sqlStmt, "prodgrph", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)

                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    ' A view sorted on Part lets Find locate a part's transactions without
                    ' scanning the table. The inner loop then steps forward while Part still
                    ' matches, and the FromArea test keeps only the rows for the current area.
                    prdview = New DataView(transactionTable)
                    prdview.Sort = "Part"
                    prindx = 0
                    Do While Not rs.EOF
                        currPart = Trim(rs.Fields("Part").Value & "")
                        avCost = Val(rs.Fields("AveCost").Value & "")
                        lastCost = Val(rs.Fields("LastCost").Value & "")
                        ' Totals restart for each ProdCsgn row, and MinValue marks that no
                        ' supplier due date has been found yet.
                        custOrdQty = 0
                        custOrdVal = 0
                        suppOrdQty = 0
                        suppOrdVal = 0
                        bkOrdQty = 0
                        bkOrdVal = 0
                        jcOrdQty = 0
                        jcOrdVal = 0
                        suppOrdDate = DateTime.MinValue
                        prindx = prdview.Find(currPart)
                        If prindx >= 0 Then
                            For indx = prindx To prdview.Count - 1
                                If Trim(prdview(indx)("Part") & "") <> currPart Then
                                    Exit For
                                End If
                                If Trim(prdview(indx)("FromArea") & "") = Trim(rs.Fields("Area").Value & "") Then
                                    ' Back orders use the BkOrd quantity rather than Ord, valued
                                    ' at the transaction Price.
                                    If Trim(prdview(indx)("TrnType") & "") = "BO" Then
                                        bkOrdQty += Val(prdview(indx)("BkOrd") & "")
                                        bkOrdVal += Val(prdview(indx)("BkOrd") & "") * Val(prdview(indx)("Price") & "")
                                    End If
                                    If Trim(prdview(indx)("TrnType") & "") = "CO" Then
                                        ' Suspended CO lines are added to the JC totals instead of
                                        ' the customer order totals.
                                        If PBS.fnTrue(prdview(indx)("Suspended")) Then
                                            jcOrdQty += Val(prdview(indx)("Ord") & "")
                                            jcOrdVal += Val(prdview(indx)("Ord") & "") * Val(prdview(indx)("Price") & "")
                                        Else
                                            custOrdQty += Val(prdview(indx)("Ord") & "")
                                            custOrdVal += Val(prdview(indx)("Ord") & "") * Val(prdview(indx)("Price") & "")
                                        End If
                                    End If
                                    ' Supplier orders are valued at the ProdCsgn row's LastCost,
                                    ' not the transaction Price; for example, Ord 4 with LastCost
                                    ' 2.5 adds 10 to SuppOrdVal.
                                    If Trim(prdview(indx)("TrnType") & "") = "SO" Then
                                        suppOrdQty += Val(prdview(indx)("Ord") & "")
                                        suppOrdVal += Val(prdview(indx)("Ord") & "") * lastCost
                                        ' Only supplier orders with a positive quantity and a due
                                        ' date take part in finding the earliest due date.
                                        If Val(prdview(indx)("Ord") & "") > 0 AndAlso Not IsDBNull(prdview(indx)("DueDate")) Then
                                            ' The earliest qualifying due date is kept: due dates
                                            ' on days 10 and 5 of the same month leave the day 5
                                            ' date, whatever order the rows come in.
                                            If suppOrdDate = DateTime.MinValue Then
                                                suppOrdDate = CDate(prdview(indx)("DueDate"))
                                            Else
                                                If suppOrdDate > prdview(indx)("DueDate") Then
                                                    suppOrdDate = CDate(prdview(indx)("DueDate"))
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' Every ProdCsgn row in range is rewritten in this pass, even when all of
                        ' its totals are zero.
                        EditRec(rs)
                        rs.Fields("BkOrdQty").Value = bkOrdQty
                        rs.Fields("BkOrdVal").Value = bkOrdVal
                        rs.Fields("CustOrdQty").Value = custOrdQty
                        rs.Fields("CustOrdVal").Value = custOrdVal
                        rs.Fields("SuppOrdQty").Value = suppOrdQty
                        rs.Fields("SuppOrdVal").Value = suppOrdVal
                        rs.Fields("JCOrdQty").Value = jcOrdQty
                        rs.Fields("JCOrdVal").Value = jcOrdVal
                        ' SuppOrdDate is written only when a due date was found; otherwise it
                        ' stays null from the reset.
                        If suppOrdDate > DateTime.MinValue Then
                            rs.Fields("SuppOrdDate").Value = suppOrdDate
                        End If
                        UpdateRec(rs)
                        rs.MoveNext()
                        recCount += 1
                    Loop
                End If

                ' In the second pass, JC transactions are read separately and added onto the JC
                ' totals the first pass stored, reusing the same ProdCsgn recordset from its first
                ' row.
                If activated999 Then
                    sqlStmt = "Select Part,FromArea,TrnType,Ord,Supp,Price,Nett,FOB,EnteredFrom,Status  from pbo.Stktrans"
                Else
                    sqlStmt = "Select Part,FromArea,TrnType,Ord,Supp,Price,Nett,FOB,EnteredFrom,Status  from pbs.Stktrans"
                End If
                sqlStmt = sqlStmt & " where part >='" & Replace(startPart, "'", "''") & "' and part <= '" & Replace(toPart, "'", "''") & "'"
                sqlStmt &= " and (id like 'JC*')"
                sqlStmt &= " order by part,fromarea"
                transactionTable = GetPBSData(sqlStmt, "prodgrph", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)

                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    jcView = New DataView(transactionTable)
                    jcView.Sort = "Part"
                    jcindx = 0
                    Do While Not rs.EOF
                        currPart = Trim(rs.Fields("Part").Value & "")
                        ' Starting from the stored values keeps the suspended CO amounts that the
                        ' first pass put into the JC totals.
                        jcOrdQty = Val(rs.Fields("JCOrdQty").Value & "")
                        jcOrdVal = Val(rs.Fields("JCOrdVal").Value & "")
                        jcindx = jcView.Find(currPart)
                        If jcindx >= 0 Then
                            For indx = jcindx To jcView.Count - 1
                                If Trim(jcView(indx)("Part") & "") <> currPart Then
                                    Exit For
                                End If
                                If Trim(jcView(indx)("FromArea") & "") = Trim(rs.Fields("Area").Value & "") Then
                                    If Trim(jcView(indx)("TrnType") & "") = "JC" Then
                                        ' Rows entered from WI always count. Other JC rows count
                                        ' only when the industry style is not MECH and the Status
                                        ' is KC or BC.
                                        If Trim(jcView(indx)("EnteredFrom") & "") = "WI" Then
                                            jcOrdQty += Val(jcView(indx)("Ord") & "")
                                            jcOrdVal += Val(jcView(indx)("Ord") & "") * Val(jcView(indx)("Price") & "")
                                        Else
                                            If indstyl <> "MECH" Then
                                                If Trim(jcView(indx)("Status") & "") = "KC" Or Trim(jcView(indx)("Status") & "") = "BC" Then
                                                    jcOrdQty += Val(jcView(indx)("Ord") & "")
                                                    jcOrdVal += Val(jcView(indx)("Ord") & "") * Val(jcView(indx)("Price") & "")
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' A row is written back only when its JC quantity changed.
                        If Val(rs.Fields("JCOrdQty").Value & "") <> jcOrdQty Then
                            EditRec(rs)
                            rs.Fields("JCOrdQty").Value = jcOrdQty
                            rs.Fields("JCOrdVal").Value = jcOrdVal
                            UpdateRec(rs)
                        End If
                        rs.MoveNext()
                        recCount += 1
                    Loop
                End If
                rs.Close()
                db.Close()
                sw.Stop()
                ' An empty return tells the caller that no batches remain; otherwise toPart marks
                ' where this batch ended.
                If lastBatch Then toPart = ""
                GenerateProductAreaOrders = toPart
            Catch exc As Exception
                ex = exc
                ' Both DAO objects are passed to CloseQuietly before the error is logged under
                ' this method's name and returned with a leading "!".
                CloseQuietly(db, rs)
                PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
                GenerateProductAreaOrders = "!" & ex.Message
            End Try
        End If
    End Function
End Class
