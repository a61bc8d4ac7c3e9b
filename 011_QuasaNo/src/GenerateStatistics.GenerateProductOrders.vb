' Recomputes the order totals stored on Product rows (back orders, customer orders, supplier
' orders and job-card orders) for one batch of parts, and returns the upper part of that batch so
' the next call can continue from it. Settings come from one row of the info tables. When no upper
' bound is given, the batch is chosen by walking the Product table's Part index from fromItem for
' about maxRecords rows. On the first batch (empty fromItem), aged and orphaned order rows in
' stktrans and pbstrans are purged. The order fields in the part range are then zeroed and rebuilt
' in two passes over one Product recordset: BO/CO/SO lines first, then JC lines added to the
' job-card totals. An empty return marks the final batch, and a return starting with "!" carries
' an error message.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports GemBox
Imports GemBox.Spreadsheet

Partial Public Class GenerateStatistics
    ''' <summary>
    ''' The part bounds arrive with ^ standing for &amp; and ` standing for &lt;, and are mapped
    ''' back before use. maxRecords only matters when toItem is empty. currDate, when non-empty,
    ''' replaces the stored system date.
    ''' </summary>
    Public Function GenerateProductOrders(ByVal dbLocation As String, ByVal NewPeriodYN As Boolean, Optional ByVal fromItem As String = "", Optional ByVal toItem As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal currDate As String = "") As String
        ' A true NewPeriodYN returns an empty string at once, which callers read the same way as a
        ' finished run.
        If NewPeriodYN Then Return ""
        Dim assetClass As String = ""
        Dim TranNo As Integer = 0
        Dim voucher As String = ""
        Dim sql As String = ""
        Dim part As String = ""
        Dim playOnceYN As Boolean = False
        Dim activated999YN As Boolean
        Dim CsgnYN As Boolean = False
        Dim connectYN As Boolean = False
        Dim FromWhseYN As Boolean = False
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")
        ' Declared outside the Try so the Catch block can still close it after a failure part way
        ' through.
        Dim db_pbs1 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim s As New Stopwatch
            s.Start()
            ' The query cross-joins info, pbsinfo and businfo and reads only Rows(0). If it
            ' returns no rows, the exception is caught below and comes back as a "!" message.
            Dim dr As DataRow = GetPBSData("Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,YearEndMth,BOMonths,COMonths,SOMonths,IndustryStyle from info,pbsinfo,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            Dim pbsDate As Date = CDate(dr("PbsDate"))
            If NewPeriodYN Then
                pbsDate = DateAdd(DateInterval.Month, 1, pbsDate)
                pbsDate = CDate(pbsDate.ToString("01/MMM/yyyy"))
            End If
            ' Comparing a String with > "" is a non-empty test. A bad date returns a "!" message,
            ' the same prefix the Catch block uses.
            If currDate > "" Then
                If IsDate(currDate) Then
                    pbsDate = CDate(currDate)
                Else
                    Return "! Incorrect date format: " & currDate
                End If
            End If
            activated999YN = CBool(dr("Activated999"))
            CsgnYN = CBool(dr("CsgnYN"))
            connectYN = CBool(dr("ConsolidateMinMax"))
            FromWhseYN = CBool(dr("SalesIncludeUsage"))
            Dim industryStyle As String = Trim(dr("industryStyle") & "")
            Dim yearEndMth As Integer = 6
            ' The year-end month falls back to 6 when the stored value is blank, zero or negative.
            If Val(dr("YearEndMth") & "") > 0 Then yearEndMth = Val(dr("YearEndMth") & "")
            ' Periods are counted as year*12+month, so months in different years can be compared
            ' and subtracted as plain integers.
            Dim currSsPeriod As Integer = Year(pbsDate) * 12 + Month(pbsDate)
            Dim currSsEndPeriod As Integer = currSsPeriod

            Dim endPeriod As Integer
            Dim startPeriod As Integer
            Dim ssStartPeriod As Integer
            Dim ssEndPeriod As Integer
            ' Example: with yearEndMth 6 and pbsDate in month 3, the year end has not passed yet.
            ' endPeriod becomes (year-1)*12+7, the period of the month after last year's end.
            ' ssStartPeriod to ssEndPeriod then cover the twelve periods before it.
            If Month(pbsDate) > yearEndMth Then
                endPeriod = Year(pbsDate) * 12 + (yearEndMth + 1)
                startPeriod = currSsEndPeriod
                ssStartPeriod = endPeriod - 12
                ssEndPeriod = endPeriod - 1
            Else
                endPeriod = (Year(pbsDate) - 1) * 12 + (yearEndMth + 1)
                startPeriod = currSsEndPeriod
                ssStartPeriod = endPeriod - 12
                ssEndPeriod = endPeriod - 1
            End If

            ' An empty toItem means this call picks its own batch from the Product table rather
            ' than using a caller-supplied range.
            If toItem = "" Then
                Dim db_pbs As Microsoft.Office.Interop.Access.Dao.Database = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
                Dim rs_pbs As Access.Dao.Recordset = db_pbs.OpenTable("Product")
                With rs_pbs
                    'Products
                    .Index = "Part"
                    ' Seek ">=" lands on fromItem or the next part after it. Landing exactly on
                    ' fromItem means it was the previous batch's last part, so the cursor steps
                    ' past it. MoveLast keeps a current record if that step runs off the end, and
                    ' in that case part equals fromItem again.
                    If fromItem > "" Then
                        .Seek(">=", fromItem)
                        If fromItem = rs_pbs.Fields("Part").Value & "" Then
                            If Not .EOF Then .MoveNext()
                            If .EOF Then .MoveLast()
                        End If
                        part = rs_pbs.Fields("Part").Value & ""
                    Else
                        .MoveFirst()
                        part = rs_pbs.Fields("Part").Value & ""
                    End If
                    Dim i As Integer = 0
                    ' toItem is left at the last part visited. The loop exits once i exceeds
                    ' maxRecords, after that row has already set toItem. With maxRecords 100 and
                    ' enough products, the range from part to toItem spans 101 parts. With only 40
                    ' products left, i ends at 40 and the batch ends the run.
                    While Not .EOF
                        toItem = rs_pbs.Fields("Part").Value & ""
                        i += 1
                        If i > maxRecords Then
                            Exit While
                        End If
                        rs_pbs.MoveNext()
                    End While
                    rs_pbs.Close()
                    db_pbs.Close()
                    ' Fewer products than maxRecords, or a batch that only repeats fromItem (the
                    ' last product), means the table ran out in this batch. playOnceYN then makes
                    ' the function return an empty string to end the run.
                    If i < maxRecords OrElse toItem = fromItem Then
                        playOnceYN = True
                    Else
                        playOnceYN = False
                    End If
                End With
            Else
                ' A caller-supplied range is used unchanged, and playOnceYN stays False.
                part = fromItem
                toItem = toItem
            End If

            Dim boMonths As Integer = 0
            Dim coMonths As Integer = 0
            Dim soMonths As Integer = 0
            ' Purging runs only when fromItem is empty, that is, on the first batch of a run.
            If fromItem = "" Then
                boMonths = Val(dr("BOMonths") & "")
                coMonths = Val(dr("COMonths") & "")
                soMonths = Val(dr("SOMonths") & "")
                If boMonths > 0 Then
                    'Back orders
                    Dim boDate As Date = DateAdd(DateInterval.Month, (boMonths + 1) * -1, pbsDate)
                    sql = "Delete * from pbo.stktrans where id like 'BO*' and stktrans.duedate <=#" & boDate.ToString("dd/MMM/yyyy") & "#"
                    If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                        Return PBS.errorMessage
                    End If
                End If
                If coMonths > 0 Then
                    'Customer orders
                    Dim coDate As Date = DateAdd(DateInterval.Month, (coMonths + 1) * -1, pbsDate)
                    ' Old customer-order lines are kept if they are suspended or were entered from
                    ' POS.
                    sql = "Delete * from pbo.stktrans where id like 'CO*' and stktrans.duedate <=#" & coDate.ToString("dd/MMM/yyyy") & "# and suspended=false and enteredfrom<>'POS'"
                    If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                        Return PBS.errorMessage
                    End If
                End If
                If soMonths > 0 Then
                    'Supplier orders
                    Dim soDate As Date = DateAdd(DateInterval.Month, (soMonths + 1) * -1, pbsDate)
                    sql = "Delete * from pbo.stktrans where id like 'SO*' and stktrans.duedate <=#" & soDate.ToString("dd/MMM/yyyy") & "#"
                    If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                        Return PBS.errorMessage
                    End If
                End If
                ' Orphaned lines are removed in two steps. Stock lines whose id has no matching
                ' pbstrans row are first flagged with reference 'DELETE' through the left join.
                ' Flagged CO lines are then deleted, and the same is repeated for SO.
                sql = "update pbo.stktrans left join pbo.pbstrans on pbstrans.id=stktrans.id set stktrans.reference ='DELETE' where  stktrans.id like 'CO*' and isnull(pbstrans.id)"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "Delete * from stktrans where stktrans.reference ='DELETE' and stktrans.id like 'CO*'"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "update pbo.stktrans left join pbo.pbstrans on pbstrans.id=stktrans.id set stktrans.reference ='DELETE' where  stktrans.id like 'SO*' and isnull(pbstrans.id)"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "Delete * from stktrans where stktrans.reference ='DELETE' and stktrans.id like 'SO*'"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    Return PBS.errorMessage
                End If
                ' This reverses the direction: pbstrans CO headers with no remaining stktrans line
                ' are flagged in custcode and SO headers in suppcode, then deleted. Any step that
                ' does not return "Success" aborts with PBS.errorMessage.
                sql = "update pbo.pbstrans left join pbo.stktrans on stktrans.id=pbstrans.id set pbstrans.custcode ='DELETE' where  pbstrans.id like 'CO*' and isnull(stktrans.id)"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "Delete * from pbstrans where pbstrans.custcode ='DELETE' and pbstrans.id like 'CO*'"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "update pbo.pbstrans left join pbo.stktrans on stktrans.id=pbstrans.id set pbstrans.suppcode ='DELETE' where  pbstrans.id like 'SO*' and isnull(stktrans.id)"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    Return PBS.errorMessage
                End If
                sql = "Delete * from pbstrans where pbstrans.suppcode ='DELETE' and pbstrans.id like 'SO*'"
                If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                    Return PBS.errorMessage
                End If
            End If
            'Init dataset fields
            sql = "update product set custordqty=0,custordval=0,suppordqty=0,suppordval=0,bkordqty=0,bkordval=0,jcordqty=0,jcordval=0,supporddate=null"
            ' Clearing SuppOrdDate to null matters because the first pass writes that field only
            ' for parts that have a supplier order with a positive quantity.
            sql &= " where part >='" & part.Replace("'", "''") & "' and part <='" & toItem.Replace("'", "''") & "'"
            If UpdateSQL(sql, dbLocation, "pbs.mdb", "", True, "") <> "Success" Then
                Return PBS.errorMessage
            End If

            Dim ssLoopGap As Integer = 0
            Dim ssCount As Integer = 0
            Dim custCode As String = ""
            Dim i4 As Integer = 0
            Dim recordCount As Integer = 0
            Dim custOrdQty As Double = 0
            Dim custOrdVal As Double = 0
            Dim suppOrdQty As Double = 0
            Dim suppOrdVal As Double = 0
            Dim bkOrdQty As Double = 0
            Dim bkOrdVal As Double = 0
            Dim jcOrdQty As Double = 0.0
            Dim jcOrdVal As Double = 0.0
            Dim aveCost As Double = 0.0
            Dim lastCost As Double = 0.0
            Dim suppOrdDate As Date = Nothing

            s.Start()
            Dim xPart As String = "Part"
            xPart &= ",CustOrdQty,CustOrdVal,SuppOrdQty,SuppOrdVal,BkOrdQty,BkOrdVal,JCOrdQty,JCOrdVal,AveCost,LastCost,SuppOrdDate"
            ' This one recordset, ordered by part, is edited by both passes below and rewound
            ' between them.
            sql = "Select " & xPart & " from Product where part >='" & part.Replace("'", "''") & "' and part <= '" & toItem.Replace("'", "''") & "' order by part"


            db_pbs1 = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)
            Dim rsProduct As Access.Dao.Recordset = db_pbs1.OpenRecordset(sql)
            If activated999YN Then
                sql = "Select Part,TrnType,Ord,Supp,Price,Nett,suspended,bkOrd,duedate from pbo.Stktrans"
            Else
                sql = "Select Part,TrnType,Ord,Supp,Price,Nett,suspended,bkOrd,duedate from pbo.Stktrans"
            End If
            Dim xOrdPart As String = part
            ' An empty lower bound becomes "." in the stock-line queries, while the Product query
            ' above still uses the empty string.
            If xOrdPart = "" Then xOrdPart = "."
            Dim dt3 As DataTable
            sql &= " where part >='" & xOrdPart.Replace("'", "''") & "' and part <= '" & toItem.Replace("'", "''") & "'"
            ' Only BO, CO and SO lines are loaded here. JC lines are read for the second pass.
            sql &= " and (id like 'BO*' or id like 'CO*' or id like 'SO*')"
            sql &= " order by part"

            ' All order lines in the range are loaded into memory once. The DataView sorted by
            ' Part keeps each part's lines together. Find gives the position of a row with that
            ' Part, and the For loop walks forward until Part changes.
            dt3 = GetPBSData(sql, "prodgrph", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
            If rsProduct.RecordCount > 0 Then
                'Now get the columns
                rsProduct.MoveFirst()
                Dim dv1 As New DataView(dt3)
                With dv1
                    .Sort = "Part"
                End With
                Dim i3 As Integer = 0
                While Not rsProduct.EOF
                    part = Trim(rsProduct.Fields("Part").Value & "")
                    aveCost = Val(rsProduct.Fields("AveCost").Value & "")
                    lastCost = Val(rsProduct.Fields("LastCost").Value & "")
                    'Cust/Deliv
                    custOrdQty = 0
                    custOrdVal = 0
                    suppOrdQty = 0
                    suppOrdVal = 0
                    bkOrdQty = 0
                    bkOrdVal = 0
                    jcOrdQty = 0
                    jcOrdVal = 0
                    suppOrdDate = Nothing
                    i3 = dv1.Find(part)
                    If i3 >= 0 Then
                        For i4 = i3 To dv1.Count - 1
                            If Trim(dv1(i4)("Part") & "") <> part Then Exit For

                            If Trim(dv1(i4)("TrnType") & "") = "BO" Then
                                'Backorders
                                bkOrdQty = bkOrdQty + Val(dv1(i4)("BkOrd") & "")
                                bkOrdVal = bkOrdVal + Val(dv1(i4)("BkOrd") & "") * Val(dv1(i4)("Price") & "")
                            End If

                            If Trim(dv1(i4)("TrnType") & "") = "CO" Then
                                'cuctomer orders
                                If PBS.fnTrue(dv1(i4)("Suspended")) Then
                                    jcOrdQty = jcOrdQty + Val(dv1(i4)("Ord") & "")
                                    jcOrdVal = jcOrdVal + Val(dv1(i4)("Ord") & "") * Val(dv1(i4)("Price") & "")
                                Else
                                    custOrdQty = custOrdQty + Val(dv1(i4)("Ord") & "")
                                    custOrdVal = custOrdVal + Val(dv1(i4)("Ord") & "") * Val(dv1(i4)("Price") & "")
                                End If
                            End If

                            If Trim(dv1(i4)("TrnType") & "") = "SO" Then
                                'supplier
                                suppOrdQty = suppOrdQty + Val(dv1(i4)("Ord") & "")
                                ' Supplier orders are valued at the product's LastCost, not the
                                ' line price. Example: Ord 5 with lastCost 12 adds 60 to
                                ' suppOrdVal.
                                suppOrdVal = suppOrdVal + Val(dv1(i4)("Ord") & "") * lastCost
                                If Val(dv1(i4)("Ord") & "") > 0 Then
                                    ' A date equal to Nothing (the minimum date) means no due date
                                    ' has been found yet. The earliest due date among SO lines
                                    ' with a positive quantity wins.
                                    If suppOrdDate = Nothing Then
                                        suppOrdDate = dv1(i4)("DueDate")
                                    Else
                                        If dv1(i4)("DueDate") < suppOrdDate Then
                                            suppOrdDate = dv1(i4)("DueDate")
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' All eight totals are written for every product in the range, even when no
                    ' order lines were found.
                    EditRec(rsProduct)
                    rsProduct.Fields("BkOrdQty").Value = bkOrdQty
                    rsProduct.Fields("BkOrdVal").Value = bkOrdVal
                    rsProduct.Fields("CustOrdQty").Value = custOrdQty
                    rsProduct.Fields("CustOrdVal").Value = custOrdVal
                    rsProduct.Fields("SuppOrdQty").Value = suppOrdQty
                    rsProduct.Fields("SuppOrdVal").Value = suppOrdVal
                    rsProduct.Fields("JCOrdQty").Value = jcOrdQty
                    rsProduct.Fields("JCOrdVal").Value = jcOrdVal
                    ' The date is set only when one was found. Otherwise the null from the reset
                    ' above remains.
                    If suppOrdDate > Nothing Then
                        rsProduct.Fields("SuppOrdDate").Value = suppOrdDate
                    End If
                    UpdateRec(rsProduct)
                    rsProduct.MoveNext()
                    recordCount += 1
                    If recordCount Mod 100 = 0 Then
                        recordCount = recordCount
                    End If
                End While
            End If
            ' The second pass loads only JC lines for the same part range and adds them to the
            ' job-card totals.
            If activated999YN Then
                sql = "Select Part,TrnType,Ord,Supp,Price,Nett,FOB,EnteredFrom,Status from pbo.Stktrans"
            Else
                sql = "Select Part,TrnType,Ord,Supp,Price,Nett,FOB,EnteredFrom,Status from pbs.Stktrans"
            End If
            sql &= " where part >='" & xOrdPart.Replace("'", "''") & "' and part <= '" & toItem.Replace("'", "''") & "'"
            sql &= " and (id like 'JC*' )"
            sql &= " order by part"

            dt3 = GetPBSData(sql, "prodgrph", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)

            If rsProduct.RecordCount > 0 Then
                'Now get the columns
                rsProduct.MoveFirst()
                Dim dv1 As New DataView(dt3)
                With dv1
                    .Sort = "Part"
                End With
                Dim i3 As Integer = 0
                While Not rsProduct.EOF
                    part = Trim(rsProduct.Fields("Part").Value & "")
                    ' The pass starts from the job-card figures the first pass just stored, which
                    ' hold the suspended customer orders, and adds JC lines on top.
                    jcOrdQty = Val(rsProduct.Fields("JCOrdQty").Value & "")
                    jcOrdVal = Val(rsProduct.Fields("JCOrdVal").Value & "")
                    i3 = dv1.Find(part)
                    If i3 >= 0 Then
                        For i4 = i3 To dv1.Count - 1
                            If Trim(dv1(i4)("Part") & "") <> part Then Exit For
                            If Trim(dv1(i4)("TrnType") & "") = "JC" Then
                                ' Lines entered from WI always count. Other JC lines count only
                                ' when industryStyle is not MECH and Status is KC or BC.
                                If Trim(dv1(i4)("EnteredFrom") & "") = "WI" Then
                                    jcOrdQty = jcOrdQty + Val(dv1(i4)("Ord") & "")
                                    jcOrdVal = jcOrdVal + Val(dv1(i4)("Ord") & "") * Val(dv1(i4)("Price") & "")
                                Else
                                    If industryStyle <> "MECH" Then
                                        If Trim(dv1(i4)("Status") & "") = "KC" Or Trim(dv1(i4)("Status") & "") = "BC" Then
                                            jcOrdQty = jcOrdQty + Val(dv1(i4)("Ord") & "")
                                            jcOrdVal = jcOrdVal + Val(dv1(i4)("Ord") & "") * Val(dv1(i4)("Price") & "")
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' The record is edited only when the recomputed quantity differs from the
                    ' stored one.
                    If Val(rsProduct.Fields("JCOrdQty").Value & "") <> jcOrdQty Then
                        EditRec(rsProduct)
                        rsProduct.Fields("JCOrdQty").Value = jcOrdQty
                        rsProduct.Fields("JCOrdVal").Value = jcOrdVal
                        UpdateRec(rsProduct)
                    End If
                    rsProduct.MoveNext()
                    recordCount += 1
                    If recordCount Mod 100 = 0 Then
                        recordCount = recordCount
                    End If
                End While
            End If
            rsProduct.Close()
            db_pbs1.Close()
            s.Stop()
            ' playOnceYN turns the result into an empty string so the run ends. Otherwise the
            ' returned part becomes the next fromItem, which the Seek above steps past.
            If playOnceYN Then toItem = ""
            Return toItem
        Catch ex As Exception
            ' Errors are logged under the method name, the second DAO database is closed, and the
            ' message is returned with a "!" prefix.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            CloseQuietly(db_pbs1)
            Return "!" & ex.Message
        End Try
    End Function
End Class
