' Month-end rollover of part stock figures: sets opening quantity and value from current stock and
' records a per-month stock snapshot, in prodgrph per part or in csgngrph per part and area, for
' the month of the system date or of an override date. Each function handles one batch of parts in
' part order and returns the batch's last part, or an empty string once the batch reaches the end,
' so a caller can loop by passing the returned part back as fromItem; errors come back as a string
' beginning "!" or as PBS.errorMessage. The two SQL variants choose the batch with a TOP query on
' product and then run three statements through UpdateSQL: opening values, missing snapshot rows,
' snapshot quantities. The DAO variant walks Product by its Part index to choose the batch, then
' updates ProdCsgn row by row and finds or adds CsgnGrph records by Seek. All three take the date
' and year-end settings from the first row of info joined with businfo via GetPBSData.
Imports Microsoft.Office.Interop

Partial Public Class GenerateStatistics


    ''' <summary>
    ''' Sets opening quantity and value for a batch of products and snapshots their nonzero stock
    ''' into prodgrph for the month of PBSdate. Returns the last part handled as the next fromItem,
    ''' an empty string after the final batch, or an error string.
    ''' </summary>
    Public Function GenerateProductEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean _
                                       , Optional fromItem As String = "" _
                                       , Optional toItem As String = "" _
                                       , Optional maxRecords As Integer = 0 _
                                       , Optional currDate As String = "") As String

        Try


            Dim dbCmd As String = ""
            Dim SQLCmd As String = ""
            Dim fromPrd As String = ""
            Dim toPrd As String = ""

            Dim Stk999YN As Boolean = False
            Dim CsgnYN As Boolean = False
            Dim ConsolidateYN As Boolean = False
            Dim IncludeUsageSalesYN As Boolean = False

            Dim dr As System.Data.DataRow
            Dim dtPrd As System.Data.DataTable
            Dim PBSdate As Date

            Dim EOM As Integer

            Dim prdStart, prdEnd, prevPrdStart As Integer
            Dim currprd, cnt As Integer

            Dim sw, sw2 As Stopwatch
            sw = New Stopwatch
            sw.Start()

            dbCmd = "" : SQLCmd = "" : fromPrd = "" : toPrd = ""
            Dim bTruncated As Boolean = False

            ' Any result other than "Success" ends the run with PBS.errorMessage before any
            ' product is touched.
            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then Return PBS.errorMessage


            ' Only the first row of this query is used; it supplies the system date and the
            ' year-end settings.
            dr = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo",
                            "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            PBSdate = CDate(dr("PbsDate"))
            ' A non-empty currDate that parses as a date replaces the system date, so snapshots
            ' are filed under its month and year; one that does not parse returns an error string
            ' starting with "!" before any update.
            If currDate > "" Then If IsDate(currDate) Then PBSdate = CDate(currDate) Else Return "! Incorrect date format: " & currDate

            Stk999YN = CBool(dr("Activated999"))
            CsgnYN = CBool(dr("CsgnYN"))
            ConsolidateYN = CBool(dr("ConsolidateMinMax"))
            IncludeUsageSalesYN = CBool(dr("SalesIncludeUsage"))

            sw2 = New Stopwatch
            sw2.Start()

            ' One row more than maxRecords is read to show whether parts remain beyond this batch.
            ' maxRecords 0 takes every part; when no part follows fromItem, the batch ends at it.
            SQLCmd = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & fromItem.Replace("'", "''") & "' order by part"
            dtPrd = GetPBSData(SQLCmd, "Product", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            ' The range below starts at fromItem itself (>=), so the part that ended the previous
            ' batch is handled again; the statements leave it with the same values and add no
            ' second snapshot row.
            fromPrd = fromItem

            ' Example with maxRecords 100: 101 rows come back, so the batch ends at the 100th part
            ' (index Count - 2), which is returned for the next call. With 60 rows the batch ends
            ' at the last one and bTruncated is set, which makes the function return an empty
            ' string.
            If maxRecords > 0 AndAlso dtPrd.Rows.Count > maxRecords Then
                toPrd = dtPrd.Rows(dtPrd.Rows.Count - 2)("Part")
                bTruncated = False
            Else
                If dtPrd.Rows.Count > 0 Then toPrd = dtPrd.Rows(dtPrd.Rows.Count - 1)("Part") Else toPrd = fromItem
                bTruncated = True
            End If
            sw2.Stop()

            EOM = 6 'define June YE as default
            If Val(dr("YearEndMth") & "") > 0 Then EOM = Val(dr("YearEndMth") & "")

            currprd = Year(PBSdate) * 12 + Month(PBSdate)

            prdEnd = currprd
            If Month(PBSdate) > EOM Then
                prdStart = Year(PBSdate) * 12 + (EOM + 1)
                cnt = prdEnd
                prevPrdStart = prdStart - 12
                prdEnd = prdStart - 1
            Else
                prdStart = (Year(PBSdate) - 1) * 12 + (EOM + 1)
                cnt = prdEnd
                prevPrdStart = prdStart - 12
                prdEnd = prdStart - 1
            End If

            ' Nulls count as 0: instkqty 5 and avecost 2.5 give openqty 5 and openval 12.5, and a
            ' null instkqty gives 0 and 0.
            dbCmd = "update product set openqty= iif(isnull(instkqty),0,instkqty), openval = iif(isnull(instkqty),0,instkqty) * iif(isnull(avecost),0,avecost)"
            dbCmd = dbCmd & " where part >='" & fromPrd.Replace("'", "''") & "' and part <='" & toPrd.Replace("'", "''") & "'"

            If UpdateSQL(dbCmd, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then Return PBS.errorMessage


            ' The left join with the isnull test inserts a row only for parts in range with
            ' nonzero stock that have no prodgrph row for this month and year yet, so running a
            ' batch again adds no duplicates.
            dbCmd = "insert into prodgrph select product.part as part," & Month(PBSdate) & " as [month], " & Year(PBSdate) & " as [year]"
            dbCmd = dbCmd & " from product left join prodgrph on (product.part = prodgrph.part"
            dbCmd = dbCmd & " and prodgrph.[month]=" & Month(PBSdate) & " and prodgrph.[year] = " & Year(PBSdate) & " )"
            dbCmd = dbCmd & " where isnull(prodgrph.part) "
            dbCmd = dbCmd & " and product.part >='" & fromPrd.Replace("'", "''") & "' and product.part <='" & toPrd.Replace("'", "''") & "'"
            dbCmd = dbCmd & " and product.instkqty<>0 and not isnull(product.instkqty)"

            If UpdateSQL(dbCmd, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then Return PBS.errorMessage


            ' Runs after the insert so rows just created also receive the quantity; existing rows
            ' for the month are overwritten with current stock, while parts now at zero keep what
            ' they had.
            dbCmd = "Update prodgrph inner join product on  (product.part=prodgrph.part"
            dbCmd = dbCmd & " and prodgrph.[month]=" & Month(PBSdate) & " and prodgrph.[year] = " & Year(PBSdate) & ")"
            dbCmd = dbCmd & " set prodgrph.instkqty = product.instkqty where (not isnull(product.instkqty) and product.instkqty <>0)"
            dbCmd = dbCmd & " and product.part >='" & fromPrd.Replace("'", "''") & "' and product.part <='" & toPrd.Replace("'", "''") & "'"

            If UpdateSQL(dbCmd, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then Return PBS.errorMessage

            sw.Stop()

            ' An empty return tells the caller no parts remain; otherwise toPrd becomes the next
            ' fromItem.
            If bTruncated Then toPrd = ""
            Return toPrd

        Catch ex As Exception
            ' Exceptions are logged under the method name and returned as "!" plus the message
            ' rather than thrown.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' DAO variant for consignment stock: with no toItem it picks the batch by walking Product,
    ''' then sets OpenQty and OpenVal on each ProdCsgn row in range and records nonzero InStkQty in
    ''' CsgnGrph per part and area for the month of PBSdate. Returns the batch's last part, an empty
    ''' string after the final batch, or "!" plus an error message.
    ''' </summary>
    Public Function GenerateProdCsgnEOM(ByVal dbLocation As String _
                                       , ByVal NewPeriodYN As Boolean _
                                       , Optional fromItem As String = "" _
                                       , Optional toItem As String = "" _
                                       , Optional maxRecords As Integer = 0 _
                                       , Optional currDate As String = "") As String

        Dim dbCmd As String = ""
        Dim SQLCmd As String = ""
        Dim fromPrd As String = ""
        Dim toPrd As String = ""

        Dim Stk999YN As Boolean = False
        Dim CsgnYN As Boolean = False
        Dim ConsolidateYN As Boolean = False
        Dim IncludeUsageSalesYN As Boolean = False
        Dim bTruncated As Boolean = False

        Dim dr As System.Data.DataRow
        Dim PBSdate As Date
        Dim rsCsgn, rsCgp As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim db As Microsoft.Office.Interop.Access.Dao.Database

        Dim currYear As Integer
        Dim EOM As Integer
        Dim currPeriod As Integer
        Dim currCnt As Integer

        Dim prdStart, prdEnd, prevPrdStart As Integer
        Dim currprd, cnt As Integer

        Dim sw As Stopwatch
        sw = New Stopwatch
        sw.Start()

        ' Each "^" in the item keys becomes "&" and each "`" becomes "<" before they are compared
        ' with stored part codes.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")


        currCnt = 0
        Try

            dr = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo",
                            "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            PBSdate = CDate(dr("PbsDate"))
            If currDate > "" Then If IsDate(currDate) Then PBSdate = CDate(currDate) Else Return "! Incorrect date format: " & currDate

            ' Month and year of the effective date key the CsgnGrph records written below.
            currPeriod = Month(PBSdate)
            currYear = Year(PBSdate)

            Stk999YN = CBool(dr("Activated999"))
            CsgnYN = CBool(dr("CsgnYN"))
            ConsolidateYN = CBool(dr("ConsolidateMinMax"))
            IncludeUsageSalesYN = CBool(dr("SalesIncludeUsage"))


            ' Without toItem the batch bounds come from Product in Part index order; with toItem
            ' the given range is used as is and bTruncated stays False, so toItem is what gets
            ' returned.
            If toItem = "" Then
                db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
                rsCsgn = db.OpenTable("Product")
                rsCsgn.Index = "Part"
                If fromItem > "" Then
                    rsCsgn.Seek(">=", fromItem)
                    ' When fromItem exists it ended the previous batch, so the walk starts one
                    ' part later; if that runs past the end, the cursor goes back to the last
                    ' part.
                    If fromItem = rsCsgn.Fields("Part").Value & "" Then
                        If Not rsCsgn.EOF Then rsCsgn.MoveNext()
                        If rsCsgn.EOF Then rsCsgn.MoveLast(0)
                    End If
                    fromPrd = rsCsgn.Fields("Part").Value & ""
                Else
                    rsCsgn.MoveFirst()
                    fromPrd = rsCsgn.Fields("Part").Value & ""
                End If

                cnt = 0
                ' The loop reads at most maxRecords + 1 parts because it exits only once cnt
                ' exceeds maxRecords: maxRecords 100 gives a batch of 101 parts, maxRecords 0 a
                ' batch of one.
                While Not rsCsgn.EOF
                    toPrd = rsCsgn.Fields("Part").Value & ""
                    cnt += 1
                    rsCsgn.MoveNext()
                    If cnt > maxRecords Then Exit While
                End While
                ' EOF is captured before the recordset is closed, since it decides whether this is
                ' the final batch.
                bTruncated = rsCsgn.EOF
                rsCsgn.Close()
                db.Close()
                ' The batch is the last when the walk reached the end of the table, or on a short
                ' count.
                If bTruncated Or cnt < maxRecords Then bTruncated = True Else bTruncated = False
            Else
                fromPrd = fromItem
                toPrd = toItem
            End If


            EOM = 6 'define June YE as default
            If Val(dr("YearEndMth") & "") > 0 Then EOM = Val(dr("YearEndMth") & "")

            currprd = Year(PBSdate) * 12 + Month(PBSdate)

            prdEnd = currprd

            If Month(PBSdate) > EOM Then
                prdStart = Year(PBSdate) * 12 + (EOM + 1)
                cnt = prdEnd

                prevPrdStart = prdStart - 12
                prdEnd = prdStart - 1
            Else
                prdStart = (Year(PBSdate) - 1) * 12 + (EOM + 1)
                cnt = prdEnd

                prevPrdStart = prdStart - 12
                prdEnd = prdStart - 1
            End If

            db = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)

            'For sysng. we don't want grph. records to be  created for zero stock parts. We can get stats when required in the product enquiry
            'section. 
            SQLCmd = "Select Part, area,instkqty,instkval,openqty,openval from ProdCsgn where part >='" & fromPrd.Replace("'", "''") & "' and part <= '" & toPrd.Replace("'", "''") & "' order by part,area"
            ' Rows arrive in part then area order, with the range inclusive at both ends.
            rsCsgn = db.OpenRecordset(SQLCmd)
            ' CsgnGrph is opened as a table so Seek can be used on its Part index.
            rsCgp = db.OpenRecordset("CsgnGrph")
            rsCgp.Index = "Part"      'Part+Area+Month+Year

            currCnt = 0
            ' A nonzero RecordCount means the range holds at least one ProdCsgn row; an empty
            ' range goes straight to closing.
            If rsCsgn.RecordCount > 0 Then
                rsCsgn.MoveFirst()
                While Not rsCsgn.EOF

                    ' Only nonzero stock creates or updates a CsgnGrph record; a null InStkQty
                    ' reads as 0 through Val.
                    If Val(rsCsgn.Fields("InStkQty").Value & "") <> 0 Then
                        ' Seek takes part, area, year and month in that order; NoMatch decides
                        ' between adding a record with its key fields set and editing the existing
                        ' one.
                        rsCgp.Seek("=", rsCsgn.Fields("Part").Value & "", rsCsgn.Fields("Area").Value & "", currYear, currPeriod)
                        If rsCgp.NoMatch = True Then
                            AddNewRec(rsCgp)
                            rsCgp.Fields("Part").Value = rsCsgn.Fields("Part").Value & ""
                            rsCgp.Fields("Area").Value = rsCsgn.Fields("Area").Value & ""
                            rsCgp.Fields("month").Value = currPeriod
                            rsCgp.Fields("year").Value = currYear
                        Else
                            EditRec(rsCgp)
                        End If
                        ' The quantity is written in both cases, so an existing record for this
                        ' month is overwritten with current stock.
                        rsCgp.Fields("InStkQty").Value = Val(rsCsgn.Fields("InStkQty").Value & "")
                        UpdateRec(rsCgp)
                    End If


                    ' Every row in range, zero stock included, gets OpenQty and OpenVal copied
                    ' from InStkQty and InStkVal; this takes the stored InStkVal, whereas the SQL
                    ' variant multiplies by avecost.
                    EditRec(rsCsgn)
                    rsCsgn.Fields("OpenQty").Value = Val(rsCsgn.Fields("InStkQty").Value & "")
                    rsCsgn.Fields("OpenVal").Value = Val(rsCsgn.Fields("InStkVal").Value & "")
                    UpdateRec(rsCsgn)

                    rsCsgn.MoveNext()
                    currCnt += 1
                    If currCnt Mod 100 = 0 Then currCnt = currCnt
                End While
            End If

            rsCsgn.Close()
            rsCgp.Close()
            db.Close()
            sw.Stop()

            ' Returns toPrd for the next call unless the walk reached the end of Product.
            If bTruncated Then toPrd = ""
            Return toPrd

        Catch ex As Exception
            ' CloseQuietly receives the DAO objects before the error is logged and returned as "!"
            ' plus the message.
            CloseQuietly(db, rsCsgn, rsCgp)
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Set-based counterpart of GenerateProdCsgnEOM: chooses the batch from product as
    ''' GenerateProductEOMSQL does, then applies that part range to every prodcsgn row, one per part
    ''' and area. Returns the batch's last part, an empty string after the final batch, or an error
    ''' string.
    ''' </summary>
    Public Function GenerateProdCsgnEOMSQL(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean _
                                       , Optional fromItem As String = "" _
                                       , Optional toItem As String = "" _
                                       , Optional maxRecords As Integer = 0 _
                                       , Optional currDate As String = "") As String

        Try

            Dim dbCmd As String = ""
            Dim SQLCmd As String = ""
            Dim fromPrd As String = ""
            Dim toPrd As String = ""

            Dim Stk999YN As Boolean = False
            Dim CsgnYN As Boolean = False
            Dim ConsolidateYN As Boolean = False
            Dim IncludeUsageSalesYN As Boolean = False

            Dim dr As System.Data.DataRow
            Dim dtPrd As System.Data.DataTable
            Dim PBSdate As Date

            Dim EOM As Integer

            Dim prdStart, prdEnd, prevPrdStart As Integer
            Dim currprd, cnt As Integer

            Dim sw, sw2 As Stopwatch
            sw = New Stopwatch
            sw.Start()

            dbCmd = "" : SQLCmd = "" : fromPrd = "" : toPrd = ""
            Dim bTruncated As Boolean = False

            If copytmpFile(dbLocation, "pbzsql.mdb", "pbssql.mdb") <> "Success" Then Return PBS.errorMessage


            dr = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth from info,businfo",
                            "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            PBSdate = CDate(dr("PbsDate"))
            If currDate > "" Then If IsDate(currDate) Then PBSdate = CDate(currDate) Else Return "! Incorrect date format: " & currDate

            Stk999YN = CBool(dr("Activated999"))
            CsgnYN = CBool(dr("CsgnYN"))
            ConsolidateYN = CBool(dr("ConsolidateMinMax"))
            IncludeUsageSalesYN = CBool(dr("SalesIncludeUsage"))

            sw2 = New Stopwatch
            sw2.Start()

            SQLCmd = "select " & If(maxRecords > 0, "top " & Str(maxRecords + 1), "") & " part from product where part > '" & fromItem.Replace("'", "''") & "' order by part"
            dtPrd = GetPBSData(SQLCmd, "Product", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            fromPrd = fromItem

            ' Same batching as the product variant: with maxRecords 50 and 51 rows back, the batch
            ' ends at the 50th part and more remain; fewer rows mean this is the final batch.
            If maxRecords > 0 AndAlso dtPrd.Rows.Count > maxRecords Then
                toPrd = dtPrd.Rows(dtPrd.Rows.Count - 2)("Part")
                bTruncated = False
            Else
                If dtPrd.Rows.Count > 0 Then toPrd = dtPrd.Rows(dtPrd.Rows.Count - 1)("Part") Else toPrd = fromItem
                bTruncated = True
            End If
            sw2.Stop()

            EOM = 6 'define June YE as default
            If Val(dr("YearEndMth") & "") > 0 Then EOM = Val(dr("YearEndMth") & "")

            currprd = Year(PBSdate) * 12 + Month(PBSdate)

            prdEnd = currprd
            If Month(PBSdate) > EOM Then
                prdStart = Year(PBSdate) * 12 + (EOM + 1)
                cnt = prdEnd
                prevPrdStart = prdStart - 12
                prdEnd = prdStart - 1
            Else
                prdStart = (Year(PBSdate) - 1) * 12 + (EOM + 1)
                cnt = prdEnd
                prevPrdStart = prdStart - 12
                prdEnd = prdStart - 1
            End If

            ' Opening value is instkqty times the row's own avecost with nulls as 0, so 4 at 3.0
            ' gives openval 12.
            dbCmd = "update prodcsgn set openqty= iif(isnull(instkqty),0,instkqty), openval = iif(isnull(instkqty),0,instkqty) * iif(isnull(avecost),0,avecost)"
            dbCmd = dbCmd & " where part >='" & fromPrd.Replace("'", "''") & "' and part <='" & toPrd.Replace("'", "''") & "'"

            If UpdateSQL(dbCmd, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then Return PBS.errorMessage


            ' Snapshot rows are keyed by part, area, month and year; the left join with
            ' isnull(csgngrph.part) adds only missing keys for rows with nonzero stock, so reruns
            ' do not duplicate.
            dbCmd = "insert into csgngrph select prodcsgn.part as part, prodcsgn.area as area," & Month(PBSdate) & " as [month], " & Year(PBSdate) & " as [year]"
            dbCmd = dbCmd & " from prodcsgn left join csgngrph on (csgngrph.part = prodcsgn.part and csgngrph.area = prodcsgn.area"
            dbCmd = dbCmd & " and csgngrph.[month]=" & Month(PBSdate) & " and csgngrph.[year] = " & Year(PBSdate) & " )"
            dbCmd = dbCmd & " where isnull(csgngrph.part) "
            dbCmd = dbCmd & " and prodcsgn.part >='" & fromPrd.Replace("'", "''") & "' and prodcsgn.part <='" & toPrd.Replace("'", "''") & "'"
            dbCmd = dbCmd & " and prodcsgn.instkqty<>0 and not isnull(prodcsgn.instkqty)"

            If UpdateSQL(dbCmd, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then Return PBS.errorMessage


            ' Runs after the insert so both new and existing rows for the month hold current
            ' stock; rows now at zero stock are left as they were.
            dbCmd = "Update csgngrph inner join prodcsgn on  (csgngrph.part = prodcsgn.part and csgngrph.area = prodcsgn.area"
            dbCmd = dbCmd & " and csgngrph.[month]=" & Month(PBSdate) & " and csgngrph.[year] = " & Year(PBSdate) & ")"
            dbCmd = dbCmd & " set csgngrph.instkqty = prodcsgn.instkqty where (not isnull(prodcsgn.instkqty) and prodcsgn.instkqty <>0)"
            dbCmd = dbCmd & " and prodcsgn.part >='" & fromPrd.Replace("'", "''") & "' and prodcsgn.part <='" & toPrd.Replace("'", "''") & "'"

            If UpdateSQL(dbCmd, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then Return PBS.errorMessage

            sw.Stop()

            ' An empty return marks the final batch; otherwise toPrd is passed back as fromItem.
            If bTruncated Then toPrd = ""
            Return toPrd

        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function


End Class
