' Builds 24-month rolling statistics in pbs.mdb: ProdStat is filled per part from prodgrph, and
' CsgnStat per part and area from csgngrph. Both functions work in batches of parts. When no upper
' bound is given, they walk the Product table's Part index from fromItem to pick a range. They
' zero the range's u, x, s and p columns, then copy each history row into slot 1 to 24 by its
' month distance from the period date. The result is the last part handled, an empty string once
' Product is exhausted, or error text.
Imports Microsoft.Office.Interop.Access

Partial Public Class GenerateStatistics
    Public Function GenerateProdStat24(dbLocation As String, ByVal NewPeriodYN As Boolean, _
                                 Optional ByVal fromItem As String = "", _
                                Optional ByVal toItem As String = "", _
                                 Optional maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim timeOut As Boolean
        Dim returnValue, result As String
        Dim db As Dao.Database = Nothing
        Dim rstr As Dao.Recordset = Nothing
        Dim transCount As Integer = 0
        Dim sql As String
        Dim pbsValue As Boolean
        Dim pbsRow As DataRow
        Dim csgnYN, consolidateMinMax, salesIncludeUsage As Boolean
        Dim priPart, secPart As String
        Dim maxString As String = ""
        sql = ""
        result = ""
        priPart = ""
        secPart = ""
        timeOut = False
        csgnYN = False
        consolidateMinMax = False
        salesIncludeUsage = False

        ' Maps ^ to & and ` to < in both bounds before they are compared with or sought as part
        ' keys.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")


        Try

            Dim sw As New Stopwatch

            sw.Start()

            'Need to get some values from the Pbs database
            pbsRow = GetPBSData("Select pbsdate, activated999, csgnYN, ConsolidateMinMax, SalesIncludeUsage from info, businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            ' The period date comes from the first row of the info/businfo query; with NewPeriodYN
            ' it moves one month forward.
            Dim dbdate As Date = pbsRow("PbsDate")
            If NewPeriodYN Then
                dbdate = DateAdd(DateInterval.Month, 1, dbdate)
                ' The day is formatted as a literal 01 and the string is converted back to a Date,
                ' so the period moves to the first of that month, read under the current culture.
                dbdate = dbdate.ToString("01/MMM/yyyy")
            End If

            pbsValue = pbsRow("Activated999")
            csgnYN = pbsRow("CsgnYN")
            consolidateMinMax = pbsRow("ConsolidateMinMax")
            salesIncludeUsage = pbsRow("SalesIncludeUsage")


            ' Without toItem the batch range is chosen here from Product's Part index; with toItem
            ' the caller's bounds are used as given.
            If toItem = "" Then
                db = dbEngine.OpenDatabase(dbLocation + "\pbs.mdb", False, False, ";pwd=" + PBS.dbPwd)
                Dim rstr1 As Dao.Recordset
                rstr1 = db.OpenTable("Product")
                rstr1.Index = "Part"
                If fromItem > "" Then
                    rstr1.Seek(">=", fromItem)
                    ' A fromItem equal to an existing part is treated as the last part of the
                    ' previous batch, so the range starts just after it. If that was the final
                    ' part, MoveLast returns to it.
                    If fromItem = rstr1.Fields("Part").Value & "" Then
                        If Not rstr1.EOF Then rstr1.MoveNext()
                        If rstr1.EOF Then rstr1.MoveLast()
                    End If
                    priPart = rstr1.Fields("Part").Value & ""
                Else
                    rstr1.MoveFirst()
                    priPart = rstr1.Fields("Part").Value & ""
                End If
                ' The count check comes after secPart is set, so a batch spans maxRecords+1 parts.
                ' With maxRecords 3, parts 1 to 3 are read and moved past, part 4 sets secPart and
                ' count reaches 4, and the loop exits. With maxRecords 0 the batch is the single
                ' part priPart.
                Dim count As Integer = 0
                While Not rstr1.EOF
                    secPart = rstr1.Fields("Part").Value & ""
                    count = count + 1
                    If count > maxRecords Then
                        Exit While
                    End If
                    rstr1.MoveNext()
                End While
                ' Steps past secPart so atEnd is true only when no part follows the batch.
                If Not rstr1.EOF Then rstr1.MoveNext()
                Dim atEnd As Boolean = rstr1.EOF

                rstr1.Close()
                db.Close()
                ' When no part follows the batch, the end of Product was reached. That
                ' later makes the return value empty, which tells the caller to stop.
                If atEnd Then
                    timeOut = True
                Else
                    timeOut = False
                End If
            Else
                ' Explicit bounds leave timeOut False, so the call returns toItem.
                priPart = fromItem
                secPart = toItem
            End If

            db = dbEngine.OpenDatabase(dbLocation + "\pbs.mdb", False, False, ";pwd=" + PBS.dbPwd)

            Dim rstr05 As Dao.Recordset
            ' A table-type recordset on ProdStat is needed for Seek on the Part index in the loop
            ' below.
            rstr = db.OpenRecordset("ProdStat")
            rstr.Index = "Part"

            ' Only the first batch, with no fromItem, runs these deletes on ProdStat and prodgrph
            ' before any rows are rebuilt.
            If fromItem = "" Then
                sql = "Delete * from ProdStat where part like '\*'"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    returnValue = PBS.errorMessage
                    Exit Try
                End If
                sql = "Delete * from prodgrph where part like '\*'"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    returnValue = PBS.errorMessage
                    Exit Try
                End If

            End If
            ' Zeroes all 96 slot columns for parts in priPart..secPart, so months with no history
            ' row end at 0 rather than keeping old figures.
            sql = "update ProdStat set "
            sql = sql + " u1=0,u2=0,u3=0,u4=0,u5=0,u6=0,u7=0,u8=0,u9=0,u10=0,u11=0,u12=0"
            sql = sql + ",u13=0,u14=0,u15=0,u16=0,u17=0,u18=0,u19=0,u20=0,u21=0,u22=0,u23=0,u24=0"
            sql = sql + ",x1=0,x2=0,x3=0,x4=0,x5=0,x6=0,x7=0,x8=0,x9=0,x10=0,x11=0,x12=0"
            sql = sql + ",x13=0,x14=0,x15=0,x16=0,x17=0,x18=0,x19=0,x20=0,x21=0,x22=0,x23=0,x24=0"
            sql = sql + ",s1=0,s2=0,s3=0,s4=0,s5=0,s6=0,s7=0,s8=0,s9=0,s10=0,s11=0,s12=0"
            sql = sql + ",s13=0,s14=0,s15=0,s16=0,s17=0,s18=0,s19=0,s20=0,s21=0,s22=0,s23=0,s24=0"
            sql = sql + ",p1=0,p2=0,p3=0,p4=0,p5=0,p6=0,p7=0,p8=0,p9=0,p10=0,p11=0,p12=0"
            sql = sql + ",p13=0,p14=0,p15=0,p16=0,p17=0,p18=0,p19=0,p20=0,p21=0,p22=0,p23=0,p24=0"

            sql = sql + " where  ProdStat.part >='" & priPart.Replace("'", "''") & "' and ProdStat.part <='" & secPart.Replace("'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                returnValue = PBS.errorMessage
                Exit Try
            End If

            Dim dt05 As Date
            Dim month05, year05 As Integer

            ' The window base is 24 months before the period date. For a March 2024 period,
            ' month05=3 and year05=2022.
            dt05 = DateAdd(DateInterval.Month, -24, dbdate)
            month05 = Month(dt05)
            year05 = Year(dt05)
            Dim sql05 As String = ""
            Dim monthCount, PrdStatCBR As Integer

            monthCount = 0 : PrdStatCBR = 0

            sql05 = "select  product.part,prodgrph.salesqty,prodgrph.salesval,prodgrph.usageqty,prodgrph.profitval,month,year "
            sql05 = sql05 & " from product inner Join prodgrph On product.part = prodgrph.part"
            sql05 = sql05 & " where product.part >='" & priPart.Replace("'", "''") & "' and product.part <= '" & secPart.Replace("'", "''") & "'"

            ' The filter keeps rows from the base month onward, but the base month itself gives
            ' ofs 0, and months after the period give ofs above 24. Both are skipped by the range
            ' check below.
            sql05 = sql05 & " and  ((prodgrph.year=" & year05 & " and prodgrph.month >= " & month05 & ") Or prodgrph.year>" & year05 & ")"
            ' Rows where both quantities are null are left out.
            sql05 = sql05 & " and (SalesQty is not null or UsageQty is not null)"
            sql05 = sql05 & " order by product.part "
            rstr05 = db.OpenRecordset(sql05)
            If rstr05.RecordCount > 0 Then
                rstr05.MoveFirst()
                Dim ofs As Integer

                While Not rstr05.EOF
                    ' Each history row updates the matching ProdStat row; a part with no row yet
                    ' gets a new one with Part set before the slot fields are written.
                    rstr.Seek("=", rstr05.Fields("Part").Value & "")
                    If Not rstr.NoMatch Then
                        EditRec(rstr)
                    Else
                        AddNewRec(rstr)
                        rstr.Fields("Part").Value = rstr05.Fields("Part").Value & ""
                    End If
                    monthCount = Val(rstr05.Fields("Month").Value & "")
                    PrdStatCBR = Val(rstr05.Fields("Year").Value & "")
                    ' Months count from the base. With base March 2022, April 2022 gives
                    ' 24268-24267=1 and March 2024 gives 24291-24267=24, so slot 24 is the period
                    ' month.
                    ofs = monthCount + (PrdStatCBR * 12) - (month05 + (year05 * 12))
                    If ofs >= 1 And ofs <= 24 Then

                        ' The appended apostrophe makes a null field read as "'", which Val turns
                        ' into 0; for numbers Val stops reading at the apostrophe.
                        rstr.Fields("u" & Trim(Str(ofs))).Value = Val(rstr05.Fields("SalesQty").Value & "'")
                        rstr.Fields("s" & Trim(Str(ofs))).Value = Val(rstr05.Fields("SalesVal").Value & "'")
                        rstr.Fields("p" & Trim(Str(ofs))).Value = Val(rstr05.Fields("ProfitVal").Value & "'")
                        rstr.Fields("x" & Trim(Str(ofs))).Value = Val(rstr05.Fields("UsageQty").Value & "'")
                    End If
                    ' The record is saved for every history row, including new ones whose month
                    ' fell outside 1 to 24.
                    UpdateRec(rstr)

                    rstr05.MoveNext()
                End While
                rstr05.Close()
            End If
            rstr.Close()
            rstr = Nothing


            db.Close()
            db = Nothing

            sw.Stop()
            ' An exhausted Product table turns the result into an empty string. Otherwise secPart
            ' is returned, and passing it back as fromItem resumes after it through the skip at
            ' the seek above.
            If timeOut Then
                secPart = ""
            End If

            returnValue = secPart

        Catch ex As Exception
            ' Any exception is logged under this method's name and returned as "!" plus its
            ' message, so callers can tell it from a part key.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            returnValue = "!" & ex.Message
        Finally
            ' On the normal path db and rstr were already closed and set to Nothing; after an Exit
            ' Try or exception, whichever handles are still set are passed here.
            CloseQuietly(db, rstr)
        End Try
        Return returnValue
    End Function
    ''' <summary>
    ''' Consignment variant of GenerateProdStat24, with the same batching, zeroing, window and
    ''' return rules. CsgnStat rows are keyed by part and area, and the figures come from csgngrph
    ''' joined to prodcsgn. The result is held in errMessage on every path.
    ''' </summary>
    Public Function GenerateCsgnStat24(dbLocation As String, ByVal NewPeriodYN As Boolean, _
                                 Optional ByVal fromItem As String = "", _
                                Optional ByVal toItem As String = "", _
                                 Optional maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        Dim timeOut As Boolean
        Dim result, errMessage As String
        Dim db As Dao.Database = Nothing
        Dim rstr As Dao.Recordset = Nothing
        Dim transCount As Integer = 0
        Dim sql As String
        Dim pbsValue As Boolean
        Dim pbsRow As DataRow
        Dim csgnYN, consolidateMinMax, salesIncludeUsage As Boolean
        Dim priPart, secPart As String
        Dim maxString As String = ""
        sql = ""
        result = ""
        priPart = ""
        secPart = ""
        timeOut = False
        csgnYN = False
        consolidateMinMax = False
        salesIncludeUsage = False

        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")


        Try

            Dim sw As New Stopwatch
            sw.Start()

            'Need to get some values from the Pbs database
            pbsRow = GetPBSData("Select pbsdate, activated999, csgnYN, ConsolidateMinMax, SalesIncludeUsage from info, businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)

            Dim dbdate As Date = pbsRow("PbsDate")
            If NewPeriodYN Then
                dbdate = DateAdd(DateInterval.Month, 1, dbdate)
                dbdate = dbdate.ToString("01/MMM/yyyy")
            End If

            pbsValue = pbsRow("Activated999")
            csgnYN = pbsRow("CsgnYN")
            consolidateMinMax = pbsRow("ConsolidateMinMax")
            salesIncludeUsage = pbsRow("SalesIncludeUsage")


            ' Batches are still chosen from Product part keys, so a batch may contain parts that
            ' have no consignment rows.
            If toItem = "" Then
                db = dbEngine.OpenDatabase(dbLocation + "\pbs.mdb", False, False, ";pwd=" + PBS.dbPwd)
                Dim rstr1 As Dao.Recordset
                rstr1 = db.OpenTable("Product")
                rstr1.Index = "Part"
                If fromItem > "" Then
                    rstr1.Seek(">=", fromItem)
                    If fromItem = rstr1.Fields("Part").Value & "" Then
                        If Not rstr1.EOF Then rstr1.MoveNext()
                        If rstr1.EOF Then rstr1.MoveLast()
                    End If
                    priPart = rstr1.Fields("Part").Value & ""
                Else
                    rstr1.MoveFirst()
                    priPart = rstr1.Fields("Part").Value & ""
                End If
                Dim count As Integer = 0
                While Not rstr1.EOF
                    secPart = rstr1.Fields("Part").Value & ""
                    count = count + 1
                    If count > maxRecords Then
                        Exit While
                    End If
                    rstr1.MoveNext()
                End While
                If Not rstr1.EOF Then rstr1.MoveNext()
                Dim atEnd As Boolean = rstr1.EOF

                rstr1.Close()
                db.Close()
                If atEnd Then
                    timeOut = True
                Else
                    timeOut = False
                End If
            Else
                priPart = fromItem
                secPart = toItem
            End If

            db = dbEngine.OpenDatabase(dbLocation + "\pbs.mdb", False, False, ";pwd=" + PBS.dbPwd)

            Dim rstr05 As Dao.Recordset
            ' Seek below passes part and area, so the Part index on CsgnStat is used with both of
            ' them as its keys.
            rstr = db.OpenRecordset("CsgnStat")
            rstr.Index = "Part"

            ' Only the first batch, with no fromItem, runs these deletes on CsgnStat and csgngrph.
            If fromItem = "" Then
                sql = "Delete * from CsgnStat where part like '\*'"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    errMessage = PBS.errorMessage
                    Exit Try
                End If
                sql = "Delete * from csgngrph where part like '\*'"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    errMessage = PBS.errorMessage
                    Exit Try
                End If

            End If
            sql = "update CsgnStat set "
            sql = sql + " u1=0,u2=0,u3=0,u4=0,u5=0,u6=0,u7=0,u8=0,u9=0,u10=0,u11=0,u12=0"
            sql = sql + ",u13=0,u14=0,u15=0,u16=0,u17=0,u18=0,u19=0,u20=0,u21=0,u22=0,u23=0,u24=0"
            sql = sql + ",x1=0,x2=0,x3=0,x4=0,x5=0,x6=0,x7=0,x8=0,x9=0,x10=0,x11=0,x12=0"
            sql = sql + ",x13=0,x14=0,x15=0,x16=0,x17=0,x18=0,x19=0,x20=0,x21=0,x22=0,x23=0,x24=0"
            sql = sql + ",s1=0,s2=0,s3=0,s4=0,s5=0,s6=0,s7=0,s8=0,s9=0,s10=0,s11=0,s12=0"
            sql = sql + ",s13=0,s14=0,s15=0,s16=0,s17=0,s18=0,s19=0,s20=0,s21=0,s22=0,s23=0,s24=0"
            sql = sql + ",p1=0,p2=0,p3=0,p4=0,p5=0,p6=0,p7=0,p8=0,p9=0,p10=0,p11=0,p12=0"
            sql = sql + ",p13=0,p14=0,p15=0,p16=0,p17=0,p18=0,p19=0,p20=0,p21=0,p22=0,p23=0,p24=0"
            sql = sql + " where  CsgnStat.part >='" & priPart.Replace("'", "''") & "' and CsgnStat.part <='" & secPart.Replace("'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                errMessage = PBS.errorMessage
                Exit Try
            End If

            Dim dt05 As Date
            Dim month05, year05 As Integer


            ' Same window as the product version: slot 1 is 23 months before the period month and
            ' slot 24 is the period month itself.
            dt05 = DateAdd(DateInterval.Month, -24, dbdate)
            month05 = Month(dt05)
            year05 = Year(dt05)
            Dim sql05 As String = ""
            Dim monthCount, PrdStatCBR As Integer

            monthCount = 0 : PrdStatCBR = 0

            sql05 = "select  prodcsgn.part,prodcsgn.area,csgngrph.salesqty,csgngrph.salesval,csgngrph.usageqty,csgngrph.profitval,month,year "
            ' The join matches on both part and area, so each consignment area's history lands on
            ' its own CsgnStat row.
            sql05 = sql05 & " from prodcsgn inner Join csgngrph  on (prodcsgn.part = csgngrph.part and prodcsgn.area=csgngrph.area)"
            sql05 = sql05 & " where prodcsgn.part >='" & priPart.Replace("'", "''") & "' and prodcsgn.part <= '" & secPart.Replace("'", "''") & "'"

            sql05 = sql05 & " and  ((csgngrph.year=" & year05 & " and csgngrph.month >= " & month05 & ") Or csgngrph.year>" & year05 & ")"
            sql05 = sql05 & " and (SalesQty is not null or UsageQty is not null)"
            sql05 = sql05 & " order by prodcsgn.part "

            rstr05 = db.OpenRecordset(sql05)
            If rstr05.RecordCount > 0 Then
                rstr05.MoveFirst()
                Dim ofs As Integer

                While Not rstr05.EOF
                    ' A missing part/area pair gets a new CsgnStat row with both key fields set
                    ' before the slots are written.
                    rstr.Seek("=", rstr05.Fields("Part").Value & "", rstr05.Fields("Area").Value & "")
                    If Not rstr.NoMatch Then
                        EditRec(rstr)
                    Else
                        AddNewRec(rstr)
                        rstr.Fields("Part").Value = rstr05.Fields("Part").Value & ""
                        rstr.Fields("Area").Value = rstr05.Fields("Area").Value & ""

                    End If
                    monthCount = Val(rstr05.Fields("Month").Value & "")
                    PrdStatCBR = Val(rstr05.Fields("Year").Value & "")
                    ' Same month arithmetic as the product version; out-of-window rows are still
                    ' saved by UpdateRec without slot values.
                    ofs = monthCount + (PrdStatCBR * 12) - (month05 + (year05 * 12))
                    If ofs >= 1 And ofs <= 24 Then

                        rstr.Fields("u" & Trim(Str(ofs))).Value = Val(rstr05.Fields("SalesQty").Value & "'")
                        rstr.Fields("s" & Trim(Str(ofs))).Value = Val(rstr05.Fields("SalesVal").Value & "'")
                        rstr.Fields("p" & Trim(Str(ofs))).Value = Val(rstr05.Fields("ProfitVal").Value & "'")
                        rstr.Fields("x" & Trim(Str(ofs))).Value = Val(rstr05.Fields("UsageQty").Value & "'")
                    End If
                    UpdateRec(rstr)

                    rstr05.MoveNext()
                End While
                rstr05.Close()
            End If
            rstr.Close()
            rstr = Nothing


            db.Close()
            db = Nothing
            sw.Stop()
            If timeOut Then
                secPart = ""
            End If

            ' Returns the last part of the batch, or an empty string when Product has no part
            ' after it.
            errMessage = secPart

        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Exceptions come back prefixed with "!"; failed SQL steps return PBS.errorMessage
            ' without the prefix.
            errMessage = "!" & ex.Message
        Finally
            CloseQuietly(db, rstr)
        End Try
        Return errMessage
    End Function
End Class
