' These routines run one batch of parts at a time, either the explicit fromItem..toItem range or a
' range chosen from maxRecords, and return the batch's last part so the caller can pass it back as
' fromItem. They return "" once the batch reaches the end of Product, and a "!"-prefixed message
' when an exception is caught. Each first reads the period date and flags from the Info/businfo
' row, moving it to the next month for NewPeriodYN or replacing it with currDate.
' GenerateProductAreaQty and GenerateProductAreaQtySQL both write summed consignment-area stock
' into Product, the first row by row through DAO recordsets and the second with set-based SQL
' through a temporary table. GenerateProdStat24SQL rebuilds the 24 monthly statistic buckets in
' prodstat from prodgrph.
Imports System.IO.Compression
Imports System.Text
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Sums each part's ProdCsgn quantities over areas whose CsgnArea row is not excluded and
    ''' writes them into Product through a DAO recordset. Min and max levels are written only when
    ''' ConsolidateMinMax is set.
    ''' </summary>
    Public Function GenerateProductAreaQty(dbLocation As String, NewPeriodYN As Boolean,
                                           Optional fromItem As String = "",
                                           Optional toItem As String = "",
                                           Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        Dim instkqtydecimals As Boolean
        Dim myProdRow As DataRow
        Dim activated999, csgnYN, consolidateMinMax As Boolean
        Dim pbsDate As DateTime
        Dim tmpTo, tmpFrom, bucket As Integer, fromPart As String = ""
        Dim pbsParam, csgnfld, recordCount As Integer
        Dim errMsg As String = ""
        Dim sql As String = ""
        Dim prodRead As String = ""
        Dim csgnRead As String = ""
        Dim toPart As String = ""
        recordCount = 0
        Dim SelectAll As Boolean = False
        Dim areaTotals As Boolean = False
        Dim minmaxTotals As Boolean = False
        Dim SalesIncludeUsage As Boolean = False
        Dim ProdCsgnMultiPartquery As String
        Try
            Dim sw As New Stopwatch()

            Dim sbs As StringBuilder
            sw.Start()
            ' Only the first row of the Info/businfo query is read, so the flags and the date come
            ' from that single row.
            myProdRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            pbsDate = myProdRow("PbsDate")

            ' For example, a PbsDate of 15 Mar 2024 is formatted as "01/Apr/2024" and converted
            ' back, so the period becomes the first day of the following month.
            If NewPeriodYN = True Then
                Dim dbDate As DateTime = DateAdd(DateInterval.Month, 1, pbsDate)
                pbsDate = dbDate.ToString("01/MMM/yyyy")
            End If
            ' A valid currDate overrides both the stored date and the NewPeriodYN shift. An
            ' invalid one returns before any database is opened or written.
            If currDate > "" Then
                If IsDate(currDate) = True Then
                    pbsDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            activated999 = myProdRow("Activated999")
            csgnYN = myProdRow("CsgnYN")
            consolidateMinMax = myProdRow("ConsolidateMinMax")
            SalesIncludeUsage = myProdRow("SalesIncludeUsage")
            Dim yearEndMth As Integer = 6
            ' A blank or zero YearEndMth keeps the default of 6.
            If Val(myProdRow("YearEndMth") & "") > 0 Then
                yearEndMth = Val(myProdRow("YearEndMth") & "")
            End If
            Dim pbsCurrentPeriod, pbsPeriodEnd As Integer
            ' Months are counted as year*12+month, so March 2024 gives 24291 and consecutive
            ' months differ by exactly 1.
            pbsCurrentPeriod = Year(pbsDate) * 12 + DateAndTime.Month(pbsDate)
            pbsPeriodEnd = pbsCurrentPeriod
            Dim startyear As Integer
            ' With yearEndMth 6 and a date in March 2024, month 3 is not after 6, so startyear =
            ' 2023*12+7 = 24283, pbsParam = 24271 and tmpTo = 24282. A date in August 2024 takes
            ' the first branch and gives 24295.
            If DateAndTime.Month(pbsDate) > yearEndMth Then
                startyear = Year(pbsDate) * 12 + (yearEndMth + 1)
                pbsPeriodEnd = pbsCurrentPeriod
                pbsParam = startyear - 12
                tmpTo = startyear - 1
            Else
                startyear = (Year(pbsDate) - 1) * 12 + (yearEndMth + 1)
                pbsPeriodEnd = pbsCurrentPeriod
                pbsParam = startyear - 12
                tmpTo = startyear - 1
            End If
            If toItem = "" Then
                Dim db As Database
                ' This path only chooses the batch range. The connection is closed before the
                ' update connection is opened.
                db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
                Dim count As Integer = 0
                Dim rs1 As Recordset = Nothing
                Try
                rs1 = db.OpenTable("Product")
                ' The Part index must be set before Seek can be called on the table-type
                ' recordset.
                rs1.Index = "Part"
                If fromItem > "" Then
                    rs1.Seek(">=", fromItem)
                    ' An exact match on fromItem is stepped past because that part ended the
                    ' previous batch, so each call resumes on the next part.
                    If fromItem = rs1.Fields("Part").Value & "" Then
                        If rs1.EOF = False Then rs1.MoveNext()
                        ' If stepping past fromItem runs off the end, the cursor returns to the
                        ' last part. That part becomes the whole range and is processed again.
                        If rs1.EOF = True Then rs1.MoveLast()
                    End If
                    fromPart = rs1.Fields("Part").Value & ""
                Else
                    rs1.MoveFirst()
                    fromPart = rs1.Fields("Part").Value & ""
                End If
                Do While rs1.EOF = False
                    toPart = rs1.Fields("Part").Value & ""
                    count = count + 1
                    ' toPart is taken before this test, so on exit it holds the part at position
                    ' maxRecords + 1. SelectAll is set when the walk reached the end of the table,
                    ' or when fewer than maxRecords parts were counted.
                    rs1.MoveNext()
                    ' With maxRecords 0, count reaches 1 on the first part and the loop exits, so
                    ' each call then covers a single part.
                    If count > maxRecords Then
                        Exit Do
                    End If
                Loop
                SelectAll = rs1.EOF
                Catch
                    CloseQuietly(db, rs1)
                    Throw
                End Try
                rs1.Close()
                db.Close()
                ' For example, with maxRecords 100 and 500 parts left, the loop stops with count
                ' 101 and EOF false. SelectAll stays False and toPart is the 101st part, which is
                ' the end of this batch and the fromItem of the next call.
                If SelectAll Or count < maxRecords Then
                    SelectAll = True
                Else
                    SelectAll = False
                End If
            Else
                fromPart = fromItem
                toPart = toItem
            End If
            Dim newdb As Database
            ' Updates go through a second connection opened after the range is known.
            newdb = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)

            sw.Stop()
            bucket = 0
            Dim totaliseWithinMth As Integer = 0
            Dim month As String = ""
            Dim yr As String = ""
            Dim j As Integer = 0
            Dim instkqty As Double = 0
            Dim minlvlqty As Double = 0
            Dim maxlvlqty As Double = 0
            Dim recordProcessed As Integer = 0
            sw.Start()
            Dim newquery As String = ""
            newquery = "Select Part,InStkQty,InStkVal,MinLvlQty,MinLvlVal,MaxLvlQty,MaxLvlVal,AveCost from Product "
            ' Both bounds are inclusive, and single quotes are doubled so part codes containing
            ' apostrophes keep the literal intact.
            newquery &= "where part >='" & Replace(fromPart, "'", "''") & "' and part <= '" & Replace(toPart, "'", "''") & "' order by part"

            Dim rs2 As Recordset = Nothing
            Try
            rs2 = newdb.OpenRecordset(newquery)

            'open area table
            newquery = "Select Part,prodCsgn.Area,InStkQty,MinLvlQty,MaxLvlQty from ProdCsgn inner Join CsgnArea on ProdCsgn.Area = CsgnArea.Area"
            ' Areas at or below '.' and excluded areas are left out of the sums.
            newquery &= " where part >='" & Replace(fromPart, "'", "''") & "' and part <= '" & Replace(toPart, "'", "''") & "' and ProdCsgn.Area >'.' and CsgnArea.Exclude=false"
            ' Rows whose three quantities are all zero would add nothing, so they are not loaded.
            newquery &= " and (instkqty<>0 or MinLvlQty<>0 or MaxLvlQty<>0)"
            newquery &= " order by part,ProdCsgn.Area"
            ' The area rows for the whole range are loaded once into memory instead of being
            ' queried per part.
            Dim csgnTbl As DataTable = GetPBSData(newquery, "prodcsgn", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)

            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
                ' Sorting on Part is what lets Find locate a part's area rows and lets them be
                ' read as one consecutive run.
                Dim view1 As New DataView(csgnTbl)
                view1.Sort = "Part"

                Dim idx As Integer = 0

                While rs2.EOF = False

                    prodRead = Trim(rs2.Fields("Part").Value & "")

                    ' The totals restart at zero for each product, so a part with no area rows
                    ' gets InStkQty 0 written back.
                    instkqty = 0
                    minlvlqty = 0
                    maxlvlqty = 0

                    'Area
                    idx = view1.Find(prodRead)
                    ' The scan walks forward from the found row and stops at the first row of a
                    ' different part. Both sides are trimmed before the comparison.
                    If idx >= 0 Then
                        For i As Integer = idx To view1.Count - 1
                            If Trim(view1.Item(i).Item("Part") & "") <> prodRead Then Exit For
                            instkqty = instkqty + Val(view1.Item(i).Item("InStkQty") & "")
                            minlvlqty = minlvlqty + Val(view1.Item(i).Item("MinLvlQty") & "")
                            maxlvlqty = maxlvlqty + Val(view1.Item(i).Item("MaxLvlQty") & "")
                        Next
                    End If
                    EditRec(rs2)
                    ' InStkQty is overwritten for every product in the range, whatever
                    ' ConsolidateMinMax holds.
                    rs2.Fields("InStkQty").Value = instkqty
                    If consolidateMinMax = True Then
                        rs2.Fields("MinLvlQty").Value = minlvlqty
                        rs2.Fields("MaxLvlQty").Value = maxlvlqty
                    End If
                    UpdateRec(rs2)
                    rs2.MoveNext()
                    recordProcessed = recordProcessed + 1

                End While
            End If
            Catch
                ' The database and recordset are closed before rethrowing, so the outer handler
                ' logs the error and returns "!" plus the message.
                CloseQuietly(newdb, rs2)
                Throw
            End Try
            rs2.Close()
            newdb.Close()

            sw.Stop()
            ' An empty return tells the caller that no batch follows.
            If SelectAll = True Then
                toPart = ""
            End If
            Return toPart
        Catch ex As Exception
            ' Errors are logged with the method name and returned as "!" followed by the message,
            ' never thrown to the caller.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function



    ''' <summary>
    ''' Does the same area consolidation with three SQL statements: reset Product, sum ProdCsgn per
    ''' part into [pbssql].tmpProduct, then copy the sums back.
    ''' </summary>
    Public Function GenerateProductAreaQtySQL(dbLocation As String, NewPeriodYN As Boolean,
                        Optional fromItem As String = "",
                        Optional toItem As String = "",
                        Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        Dim instkqtydecimals As Boolean
        Dim myProdRow As DataRow
        Dim activated999, csgnYN, consolidateMinMax As Boolean
        Dim pbsDate As DateTime
        Dim fromPart, tmpTo, tmpFrom, bucket As String
        Dim pbsParam, csgnfld, recordCount As Integer
        Dim errMsg As String = ""
        Dim sql As String = ""
        Dim prodRead As String = ""
        Dim csgnRead As String = ""
        Dim toPart As String = ""
        Dim SelectAll As Boolean = False
        Try
            fromPart = ""
            tmpFrom = ""
            tmpTo = ""
            toPart = ""
            SelectAll = False
            Dim sw As New Stopwatch()
            csgnYN = False
            consolidateMinMax = False
            sw.Start()
            ' The INSERT and UPDATE below refer to [pbssql].tmpProduct, so the pbssql.mdb copy has
            ' to succeed first. Failure returns PBS.errorMessage.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If
            myProdRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            pbsDate = myProdRow("PbsDate")

            If NewPeriodYN = True Then
                Dim dbDate As DateTime = DateAdd(DateInterval.Month, 1, pbsDate)
                pbsDate = dbDate.ToString("01/MMM/yyyy")
            End If
            If currDate > "" Then
                If IsDate(currDate) = True Then
                    pbsDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            activated999 = myProdRow("Activated999")
            csgnYN = myProdRow("CsgnYN")
            consolidateMinMax = myProdRow("ConsolidateMinMax")
            If toItem = "" Then
                ' Part > fromItem excludes fromItem, but fromPart is set to fromItem below, so the
                ' previous batch's last part falls inside this range again.
                Dim sql1 = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim rs1 As DataTable
                rs1 = GetPBSData(sql1, "Product", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                fromPart = fromItem
                ' maxRecords 0 takes every part; when no part follows fromItem, toPart is fromItem.
                If maxRecords > 0 AndAlso rs1.Rows.Count > maxRecords Then
                    ' For example, with maxRecords 100 and 101 rows returned, index 99 (the 100th
                    ' part after fromItem) ends the batch. The 101st row only shows that more
                    ' parts follow.
                    toPart = rs1.Rows(rs1.Rows.Count - 2)("Part")
                    SelectAll = False
                Else
                    If rs1.Rows.Count > 0 Then toPart = rs1.Rows(rs1.Rows.Count - 1)("Part") Else toPart = fromItem
                    SelectAll = True
                End If
            Else
                fromPart = fromItem
                toPart = toItem
            End If
            sw.Start()
            sql = "update product set instkqty = 0"
            ' The min/max levels and values are reset and summed only when CsgnYN and
            ' ConsolidateMinMax are both on; otherwise only InStkQty is reset and summed.
            If csgnYN = True And consolidateMinMax = True Then
                sql = sql & ",minlvlqty=0, maxlvlqty=0,minlvlval=0,maxlvlval=0"
            End If
            ' The reset runs first, so parts in the range with no qualifying area rows end at
            ' zero.
            sql = sql & " where part >='" & Replace(fromPart, "'", "''") & "' and part <='" & Replace(toPart, "'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If
            ' One row is inserted per part that has qualifying area rows. The area filter matches
            ' the one used by GenerateProductAreaQty.
            sql = "INSERT INTO [pbssql].tmpProduct SELECT part AS part, sum(prodcsgn.instkqty) AS instkqty"
            If csgnYN = True And consolidateMinMax = True Then
                sql = sql & ", sum(prodcsgn.minlvlqty) AS minlvlqty, sum(prodcsgn.maxlvlqty) AS maxlvlqty"
            End If

            sql = sql & " FROM prodcsgn inner join csgnarea on prodcsgn.area = csgnarea.area"
            sql = sql & " where prodcsgn.part >='" & Replace(fromPart, "'", "''") & "' and prodcsgn.part <='" & Replace(toPart, "'", "''") & "' and prodcsgn.area > '.' and csgnarea.exclude = false "
            sql = sql & " GROUP BY prodcsgn.part"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            sql = "UPDATE product INNER JOIN [pbssql].tmpProduct ON product.part=tmpProduct.part SET"
            ' Iif(isnull(...)) writes 0 wherever a summed column is null.
            sql = sql & " product.[instkqty]=iif(isnull(tmpProduct.[instkqty]),0,tmpProduct.[instkqty])"
            If csgnYN = True And consolidateMinMax = True Then
                sql = sql & ", product.[minlvlqty]=iif(isnull(tmpProduct.[minlvlqty]),0,tmpProduct.[minlvlqty])"
                sql = sql & ", product.[maxlvlqty]=iif(isnull(tmpProduct.[maxlvlqty]),0,tmpProduct.[maxlvlqty])"
                ' The min and max values are recomputed as quantity times Product.AveCost.
                sql = sql & ", product.minlvlval = tmpProduct.minlvlqty*product.avecost"
                sql = sql & ", product.maxlvlval = tmpProduct.maxlvlqty*product.avecost"
            End If
            sql = sql & " where product.part >='" & Replace(fromPart, "'", "''") & "' and product.part <='" & Replace(toPart, "'", "''") & "'"
            ' Parts whose summed stock is zero are skipped by this update and keep the zeros
            ' written by the reset, including min and max levels.
            sql = sql & " and tmpProduct.instkqty<>0"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If
            sw.Stop()
            ' An empty return means the range reached the last part.
            If SelectAll = True Then
                toPart = ""
            End If
            Return toPart
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the u, s, p and x buckets 1 to 24 in prodstat from prodgrph for one batch of parts.
    ''' It zeroes them, removes rows for parts no longer in Product, adds missing prodstat rows,
    ''' then fills the buckets.
    ''' </summary>
    Public Function GenerateProdStat24SQL(dbLocation As String, NewPeriodYN As Boolean,
                Optional fromItem As String = "",
                Optional toItem As String = "",
                Optional maxRecords As Integer = 0, Optional currDate As String = "") As String
        Dim instkqtydecimals As Boolean
        Dim myProdRow As DataRow
        Dim activated999, csgnYN, consolidateMinMax As Boolean
        Dim pbsDate As DateTime
        Dim fromPart, tmpTo, tmpFrom, bucket As String
        Dim pbsParam, csgnfld, recordCount As Integer
        Dim errMsg As String = ""
        Dim sql As String = ""
        Dim prodRead As String = ""
        Dim csgnRead As String = ""
        Dim toPart As String = ""
        Dim SelectAll As Boolean = False
        Dim SalesIncludeUsage As Boolean
        Try
            fromPart = ""
            tmpFrom = ""
            tmpTo = ""
            toPart = ""
            SelectAll = False
            Dim sw As New Stopwatch()
            csgnYN = False
            consolidateMinMax = False
            SalesIncludeUsage = False
            sw.Start()
            ' GenerateProdStat24SQL calls the same copy step as GenerateProductAreaQtySQL before
            ' doing any work, and returns PBS.errorMessage if the copy fails.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then
                Return PBS.errorMessage
            End If
            myProdRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            pbsDate = myProdRow("PbsDate")

            If NewPeriodYN = True Then
                Dim dbDate As DateTime = DateAdd(DateInterval.Month, 1, pbsDate)
                pbsDate = dbDate.ToString("01/MMM/yyyy")
            End If
            If currDate > "" Then
                If IsDate(currDate) = True Then
                    pbsDate = currDate
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            activated999 = myProdRow("Activated999")
            csgnYN = myProdRow("CsgnYN")
            consolidateMinMax = myProdRow("ConsolidateMinMax")
            SalesIncludeUsage = myProdRow("SalesIncludeUsage")

            If toItem = "" Then
                ' This batch range is chosen exactly as in GenerateProductAreaQtySQL.
                Dim sql1 = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & Replace(fromItem, "'", "''") & "' order by part"
                Dim rs1 As DataTable
                rs1 = GetPBSData(sql1, "Product", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                fromPart = fromItem
                If maxRecords > 0 AndAlso rs1.Rows.Count > maxRecords Then
                    toPart = rs1.Rows(rs1.Rows.Count - 2)("Part")
                    SelectAll = False
                Else
                    If rs1.Rows.Count > 0 Then toPart = rs1.Rows(rs1.Rows.Count - 1)("Part") Else toPart = fromItem
                    SelectAll = True
                End If
            Else
                fromPart = fromItem
                toPart = toItem
            End If
            Dim setstatsql = ""
            ' For i = 1 the fragment is "u1=0,s1=0,p1=0,x1=0", and the loop produces 96
            ' assignments in all.
            For i As Integer = 1 To 24
                If setstatsql > "" Then setstatsql = setstatsql & ","
                setstatsql = setstatsql & "u" & Trim(Str(i)) & "=0"
                setstatsql = setstatsql & ",s" & Trim(Str(i)) & "=0"
                setstatsql = setstatsql & ",p" & Trim(Str(i)) & "=0"
                setstatsql = setstatsql & ",x" & Trim(Str(i)) & "=0"
            Next
            ' Zeroing comes before the fill, so buckets whose month has no prodgrph row read zero
            ' afterwards.
            sql = "update prodstat set " & setstatsql
            sql = sql & " where part >='" & Replace(fromPart, "'", "''") & "' and part <='" & Replace(toPart, "'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If


            Dim yearEndMth As Integer = 6
            If Val(myProdRow("YearEndMth") & "") > 0 Then
                yearEndMth = Val(myProdRow("YearEndMth") & "")
            End If
            Dim pbsCurrentPeriod, pbsPeriodEnd As Integer
            pbsCurrentPeriod = Year(pbsDate) * 12 + Month(pbsDate)
            pbsPeriodEnd = pbsCurrentPeriod
            Dim bucket1 As Integer
            Dim startyear As Integer
            If Month(pbsDate) > yearEndMth Then
                startyear = Year(pbsDate) * 12 + (yearEndMth + 1)
                pbsPeriodEnd = pbsCurrentPeriod
                pbsParam = startyear - 12
                tmpTo = startyear - 1
            Else
                startyear = (Year(pbsDate) - 1) * 12 + (yearEndMth + 1)
                pbsPeriodEnd = pbsCurrentPeriod
                pbsParam = startyear - 12
                tmpTo = startyear - 1
            End If

            ' Graph and statistics rows for parts missing from Product are deleted within the
            ' range, so orphans outside the range are left for their own batch.
            sql = "delete prodgrph.* from prodgrph left join product on product.part = prodgrph.part where isnull(product.part) "
            sql = sql & " and prodgrph.part >='" & Replace(fromPart, "'", "''") & "' and prodgrph.part <='" & Replace(toPart, "'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If
            sql = "delete prodstat.* from prodstat left join product on product.part = prodstat.part where isnull(product.part) "
            sql = sql & " and prodstat.part >='" & Replace(fromPart, "'", "''") & "' and prodstat.part <='" & Replace(toPart, "'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            ' The insert supplies only the part column. It gives each graph part in the range a
            ' prodstat row for the inner join below to update.
            sql = "insert into prodstat select distinct prodgrph.part from prodgrph left join prodstat on prodstat.part = prodgrph.part where isnull(prodstat.part) "
            sql = sql & " and prodgrph.part >='" & Replace(fromPart, "'", "''") & "' and prodgrph.part <='" & Replace(toPart, "'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            setstatsql = ""
            For i As Integer = 1 To 24
                If setstatsql > "" Then setstatsql = setstatsql & ","
                ' For each bucket i, buildstatsql returns the assignment for prodstat column u, s,
                ' p or x from prodgrph salesqty, salesval, profitval or usageqty, relative to
                ' pbsCurrentPeriod and SalesIncludeUsage.
                setstatsql = setstatsql & buildstatsql(pbsCurrentPeriod, i, "prodstat", "u", "prodgrph", "salesqty", SalesIncludeUsage)
                setstatsql = setstatsql & "," & buildstatsql(pbsCurrentPeriod, i, "prodstat", "s", "prodgrph", "salesval", SalesIncludeUsage)
                setstatsql = setstatsql & "," & buildstatsql(pbsCurrentPeriod, i, "prodstat", "p", "prodgrph", "profitval", SalesIncludeUsage)
                setstatsql = setstatsql & "," & buildstatsql(pbsCurrentPeriod, i, "prodstat", "x", "prodgrph", "usageqty", SalesIncludeUsage)
            Next
            sql = "update prodstat inner join prodgrph on prodgrph.part=prodstat.part SET " & setstatsql
            ' Only graph rows from the last 24 months onward are joined. For March 2024, 24291-24
            ' = 24267, which is March 2022.
            sql = sql & " where( prodgrph.[month]+prodgrph.[year]*12)  >=" & pbsCurrentPeriod - 24
            sql = sql & " and prodgrph.part >='" & Replace(fromPart, "'", "''") & "' and prodgrph.part <='" & Replace(toPart, "'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If
            sw.Stop()
            ' As in the other routines, an empty return marks the final batch.
            If SelectAll = True Then
                toPart = ""
            End If
            Return toPart
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

End Class
