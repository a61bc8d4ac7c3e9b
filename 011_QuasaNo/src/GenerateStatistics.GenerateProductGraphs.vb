' Rebuilds the per-part monthly statistics in the ProdGrph table of pbs.mdb for the 24 months
' ending with the month of the system date held in the info tables. GenerateProductGraphs first
' settles a part range, either given explicitly or walked from the Product table in batches of
' maxRecords. For each month it then loads that range's unsuspended stock transactions, zeroes the
' month's existing ProdGrph rows and writes fresh sales, usage, profit and purchase totals for
' each part. A caller can page through all products by passing the returned string back as
' fromItem until it comes back empty; a leading "!" marks an error message instead.
Partial Public Class GenerateStatistics


#Region "Product Graph Update"
    ''' <summary>
    ''' dbLocation is the folder holding pbs.mdb. With toItem empty, the batch starts at the first
    ''' part after fromItem, or at the first part when fromItem is empty; otherwise exactly fromItem
    ''' to toItem inclusive is processed.
    ''' </summary>
    Function GenerateProductGraphs(dbLocation As String, Optional fromItem As String = "", Optional toItem As String = "", Optional maxRecords As Integer = 0, Optional fromDate As String = "") As String
        Dim dbPBscripts As String = ""
        Dim tableSQL As String = ""
        Dim firstPart As String = ""
        Dim lastPart As String = ""
        Dim gotData As Boolean = False
        Dim moreData As Boolean = False
        Dim recordCount As Integer = 0
        Dim rs3SQL As String = ""

        Dim sw As New Stopwatch
        sw.Start()

        ' The characters "^" and "`" in the part keys are mapped back to "&" and "<" before any
        ' lookup or SQL uses them.
        fromItem = fromItem.Replace("^", "&").Replace("`", "<")
        toItem = toItem.Replace("^", "&").Replace("`", "<")

        Dim pbsDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' Only the first row is read; an empty result throws here and ends in the Catch, which
            ' returns "!" plus the message.
            Dim pbsdefaults As DataRow = GetPBSData("Select pbsdate, activated999,CsgnYN,IndustryStyle ,TIUsage from info,pbsinfo,businfo", "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0).Rows(0)
            Dim pbsDate As Date = pbsdefaults.Item("PbsDate")
            Dim usePboScript As Boolean = pbsdefaults.Item("Activated999")
            Dim industryType$ = Trim$(pbsdefaults.Item("IndustryStyle") & "")
            Dim tiUsage As Boolean = pbsdefaults.Item("TIUsage")

            ' This DAO connection stays open for the whole run, serving the ProdGrph recordset and
            ' the zeroing updates, and is closed on success and in the Catch.
            pbsDB = dbEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & PBS.dbPwd)


            If toItem = "" Then     'No specific item specified, generate for everything in a given range
                '
                'Check to see if we have a range of products
                '
                Dim tb3 As Microsoft.Office.Interop.Access.Dao.Recordset = pbsDB.OpenTable("Product")
                tb3.Index = "Part"
                If fromItem > "" Then
                    ' Seek positions on the first part not below fromItem. Landing exactly on
                    ' fromItem steps one past it, so the part returned by the previous batch is
                    ' not processed twice; if that step runs off the end, MoveLast keeps the last
                    ' part as the start.
                    tb3.Seek(">=", fromItem)
                    If fromItem = tb3.Fields("Part").Value & "" Then
                        If Not tb3.EOF Then tb3.MoveNext()
                        If tb3.EOF Then tb3.MoveLast()
                    End If
                    firstPart = tb3.Fields("Part").Value & ""
                Else
                    tb3.MoveFirst()
                    firstPart = tb3.Fields("Part").Value & ""
                End If

                Dim tempRecCount%
                tempRecCount = 0
                ' The loop reads one record past maxRecords before stopping, so a batch spans
                ' maxRecords + 1 parts: with maxRecords = 100 it stops on the 101st part, which
                ' becomes lastPart. With maxRecords = 0 only the first part is taken.
                Do While Not tb3.EOF
                    lastPart = tb3.Fields("Part").Value & ""
                    tempRecCount += 1
                    If tempRecCount > maxRecords Then Exit Do
                    tb3.MoveNext()
                Loop
                tb3.Close()
                ' moreData is True only when the table ran out before maxRecords parts were
                ' counted; it then clears the returned value at the end, signalling that no
                ' further batch is needed.
                If tempRecCount < maxRecords Then
                    moreData = True
                Else
                    moreData = False
                End If
            Else
                firstPart = fromItem
                lastPart = toItem
            End If
            '
            'Obtain the list of parts we are to process
            '
            Dim parts As DataTable
            Dim selection As Object = New Object
            Dim cProdIndex As Integer = 0, cLine As Integer = 0
            Dim part$ = ""
            Dim part2$ = ""
            Dim tindex As Integer = 0
            Dim salesQty As Double = 0, tiUsageQty As Double = 0, purchQty As Double = 0, salesVal As Double = 0, purchVal As Double = 0, net_Profit As Double = 0
            Dim stockValue As Double = 0
            Dim cAnalCode As Integer = 0, cPrice As Integer = 0, taxType As Integer = 0
            Dim indx%, indx2%
            Dim STT As DataTable
            Dim sttView As DataView

            ' Quotes are doubled because the part keys are concatenated into SQL string literals
            ' below.
            Dim firstPartSql$ = firstPart.Replace("'", "''")
            Dim lastPartSql$ = lastPart.Replace("'", "''")

            sw.Start()

            Dim tb As Microsoft.Office.Interop.Access.Dao.Recordset = pbsDB.OpenRecordset("ProdGrph")
            ' The Seek below passes part, year and month, so this index is expected to key on
            ' those three fields.
            tb.Index = "part"

            tableSQL = "Select product.part from product"
            tableSQL &= " where product.part >= '" & firstPartSql & "' and product.part <= '" & lastPartSql & "'"
            tableSQL &= " order by product.part"
            parts = GetPBSData(tableSQL, "Stktrans", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
            '
            'Now, for each part, get the supplier and grn information for the period
            '

            Dim n As Integer = 0
            Dim fromPeriod As Date
            Dim strng As String
            Dim month2%, year2%

            n = 1

            ' n runs from 1 to 24, giving offsets of -23 to 0 months from pbsDate. With pbsDate in
            ' March 2024, the first pass covers April 2022 and the last covers March 2024.
            Do While n < 25

                fromPeriod = DateAdd(DateInterval.Month, -24 + n, pbsDate)  'get last 2 years

                ' Rebuilding the date from day 1, the month name and the year snaps fromPeriod to
                ' the first of its month.
                Dim fromDate2$ = "01/" & MonthName(Month(fromPeriod)) & "/" & Year(fromPeriod)
                fromPeriod = CDate(fromDate2)

                ' Adding one month and then subtracting one day gives the month's last day, for
                ' example 29/Feb/2024 for February 2024.
                Dim toPeriod2 As Date = DateAdd(DateInterval.Month, 1, fromPeriod)
                toPeriod2 = DateAdd(DateInterval.Day, -1, toPeriod2)
                Dim toDate2 As String = toPeriod2.ToString("dd/MMM/yyyy")
                month2 = Month(fromPeriod)
                year2 = Year(fromPeriod)

                '
                'Obtain the batch of data 
                '
                If usePboScript Then
                    tableSQL = "Select part,reference,duedate,trntype,ord,supp,price,pretaxprice,nett,profit,cost,enteredfrom from pbo.stktrans "
                Else
                    tableSQL = "Select part,reference,duedate,trntype,ord,supp,price,pretaxprice,nett,profit,cost,enteredfrom from pbs.stktrans "
                End If
                tableSQL &= " where part >='" & firstPartSql & "' and part <= '" & lastPartSql & "'"
                tableSQL &= " and duedate>=#" & fromDate2 & "# and duedate <=#" & toDate2 & "#"
                tableSQL &= " and suspended=false"

                STT = GetPBSData(tableSQL, "Stktrans", dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
                '
                'Now, calculate everything we need for the part
                '
                Dim str1$ = "Update ProdGrph set SalesQty=0,UsageQty=0,SalesVal=0,ProfitVal=0,PurchQty=0,PurchVal=0"
                str1 &= " where ProdGrph.year=" & year2 & " And ProdGrph.month=" & month2
                str1 &= " and part >='" & firstPartSql & "' and part <= '" & lastPartSql & "'"
                pbsDB.Execute(str1)
                ' Sorting on Part is required for Find and keeps each part's transactions
                ' together, so the inner loop can walk forward from the found row until the part
                ' changes.
                sttView = New DataView(STT)
                sttView.Sort = "Part"

                'using index set to part order, we now cycle through all
                '
                indx = 0
                indx2 = 0
                For indx2 = 0 To parts.Rows.Count - 1
                    part = Trim(parts.Rows(indx2).Item("part") & "")
                    salesVal = 0
                    net_Profit = 0
                    salesQty = 0
                    purchQty = 0
                    purchVal = 0
                    tiUsageQty = 0

                    '
                    'Next we need to obtain all transactions for the period concerned for this part
                    '
                    indx = sttView.Find(part)
                    If indx >= 0 Then
                        For tindex = indx To sttView.Count - 1
                            If Trim(sttView(tindex).Item("Part") & "") <> part Then Exit For
                            If part = "97079" Then strng = ""
                            '
                            'calculate number of sales and net sales values
                            '
                            If Trim(sttView(tindex).Item("TrnType") & "") = "IE" Then
                                salesQty += Val(sttView(tindex).Item("Supp") & "")
                                salesVal += Val(sttView(tindex).Item("PreTaxPrice") & "") * Val(sttView(tindex).Item("Supp") & "")
                                net_Profit += Val(sttView(tindex).Item("Profit") & "")
                            End If
                            '
                            'calculate number
                            '
                            If Trim(sttView(tindex).Item("TrnType") & "") = "GI" Then
                                purchQty += Val(sttView(tindex).Item("Supp") & "")
                                purchVal += Val(sttView(tindex).Item("PreTaxPrice") & "") * Val(sttView(tindex).Item("Supp") & "")
                            End If

                            ' KM transactions entered from KM or GI add to usage; KM transactions
                            ' entered from anywhere else subtract from it.
                            If Trim(sttView(tindex).Item("TrnType") & "") = "KM" Then
                                If Trim(sttView(tindex).Item("EnteredFrom") & "") = "KM" Or Trim(sttView(tindex).Item("EnteredFrom") & "") = "GI" Then
                                    tiUsageQty += Val(sttView(tindex).Item("Supp") & "")
                                Else
                                    tiUsageQty += Val(sttView(tindex).Item("Supp") & "") * -1
                                End If
                            End If

                            ' Only for the MECH industry style, compared case-insensitively, do JC
                            ' transactions entered from KMF count as usage, and they use their Ord
                            ' quantity rather than Supp.
                            If Trim(sttView(tindex).Item("TrnType") & "") = "JC" Then
                                If UCase(industryType) = "MECH" And Trim(sttView(tindex).Item("EnteredFrom") & "") = "KMF" Then
                                    tiUsageQty += Val(sttView(tindex).Item("Ord") & "")
                                End If
                            End If

                            ' The TIUsage setting decides where TI quantities go. When it is off,
                            ' they reduce purchase quantity and value; when it is on, they reduce
                            ' usage instead.
                            If Trim(sttView(tindex).Item("TrnType") & "") = "TI" Then
                                If Not tiUsage Then
                                    purchQty += Val(sttView(tindex).Item("Supp") & "") * -1
                                    purchVal += Val(sttView(tindex).Item("PreTaxPrice") & "") * Val(sttView(tindex).Item("Supp") & "") * -1
                                Else
                                    tiUsageQty += Val(sttView(tindex).Item("Supp") & "") * -1
                                End If
                            End If

                        Next
                    End If

                    'we now have everything we need for this part,
                    'get the product graph record and update it
                    '
                    If indx >= 0 Then   ' only process for a part number that we have found
                        ' A missing (part, year, month) row is created with its key fields set,
                        ' and an existing one is edited. In both cases the six totals are
                        ' overwritten, not added to.
                        tb.Seek("=", part, year2, month2)
                        If tb.NoMatch Then
                            AddNewRec(tb)
                            tb.Fields("part").Value = part
                            tb.Fields("Year").Value = year2
                            tb.Fields("Month").Value = month2
                        Else
                            EditRec(tb)
                        End If

                        tb.Fields("SalesQty").Value = salesQty
                        tb.Fields("UsageQty").Value = tiUsageQty
                        tb.Fields("SalesVal").Value = salesVal
                        tb.Fields("ProfitVal").Value = net_Profit
                        tb.Fields("PurchQty").Value = purchQty
                        tb.Fields("PurchVal").Value = purchVal

                        UpdateRec(tb)
                    End If
                Next
                n += 1
            Loop
            tb.Close()

            pbsDB.Close()

            sw.Stop()
            sw.Stop()
            ' An empty return means the Product table was exhausted; otherwise lastPart is where
            ' the next batch should resume.
            If moreData Then lastPart = ""
            GenerateProductGraphs = lastPart
            Exit Function
        Catch e As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            ' Closing the database also closes any recordsets still open on it.
            CloseQuietly(pbsDB)
            ' The leading "!" marks the result as an error message rather than a part key.
            GenerateProductGraphs = "!" & e.Message

        End Try

    End Function
#End Region

End Class
