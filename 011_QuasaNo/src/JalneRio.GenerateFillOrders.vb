' Builds a fill-order product list. It collects outstanding order quantities per part from
' customer orders, back orders and job orders, optionally nets them against stock on hand oldest
' order first, and returns one text row per part still needing to be ordered. Option flags and the
' supplier code are read from row 1 of orderO through getO, and the queries come from
' GenerateOrderFilter. The reply is a header row of field names followed by up to 1000 data rows,
' with fields joined by "~_" and rows by "~|". On failure it is "!" followed by the error text.
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' WHArea selects one area's stock from ProdCsgn; empty, CONSOLIDATED or ALL in any case uses
    ''' the totals on Product instead.
    ''' </summary>
    Private Function GenerateFillOrders(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim db As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' Product pictures are looked for in the pics folder under the application folder.
            Dim prapath As String = AppDomain.CurrentDomain.BaseDirectory + "pics\"
            ' The path rules match GenerateCOFromBO: "." and "./a/b" resolve under the application
            ' folder, and a bare name has its dots turned into backslashes. An empty value means
            ' c:\pbsvb, and a trailing backslash is added.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation += "\"
            Dim shOrderFetchString, productString As String
            Dim i, p As Integer

            ' The third argument True opens PBS.Mdb read-only.
            db = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" + dbPwd)

            Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Info")
            Dim rsPBSInfo As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("PBSInfo")
            Dim rsBusInfo As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("BusInfo")
            Dim rsSh As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsProdT As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Product") : rsProdT.Index = "Part"
            Dim rsProdCsgnT As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("ProdCsgn") : rsProdCsgnT.Index = "Part"
            ' ProdAlt is indexed by part plus supplier and supplies the supplier's own part number
            ' and costs.
            Dim rsProdAltT As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("ProdAlt") : rsProdAltT.Index = "ProdSupp"

            Dim consolidateOrders, adjustStock As Boolean

            Dim activated999 As Boolean = rsBusInfo.Fields("Activated999").Value

            ' values(0) is the header row and values(1..1000) are the data rows, which is where
            ' the 1000-row cap below comes from. valheaders first holds the 54 field names and is
            ' then reused as the buffer for each data row, so data fields follow this order.
            Dim values(1000) As Object
            Dim valheaders(53) As Object
            valheaders(0) = "recordcount"
            valheaders(1) = "part"
            valheaders(2) = "refpart"
            valheaders(3) = "descr"
            valheaders(4) = "grpcode"
            valheaders(5) = "prefsupp"
            valheaders(6) = "location"
            valheaders(7) = "instkqty"
            valheaders(8) = "available"
            valheaders(9) = "localinstkqty"
            valheaders(10) = "localavailable"
            valheaders(11) = "weight"
            valheaders(12) = "packsize"
            valheaders(13) = "volume"
            valheaders(14) = "picturefile"
            valheaders(15) = "notes"
            valheaders(16) = "markup"
            valheaders(17) = "minlvlqty"
            valheaders(18) = "maxlvlqty"
            valheaders(19) = "suppordqty"
            valheaders(20) = "custordqty"
            valheaders(21) = "bkordqty"
            valheaders(22) = "price1"
            valheaders(23) = "price2"
            valheaders(24) = "price3"
            valheaders(25) = "price4"
            valheaders(26) = "price5"
            valheaders(27) = "price6"
            valheaders(28) = "avecost"
            valheaders(29) = "lastcost"
            valheaders(30) = "currcost"
            valheaders(31) = "taxcode"
            valheaders(32) = "pricelvl"
            valheaders(33) = "salqtymtd"
            valheaders(34) = "salqtyytd"
            valheaders(35) = "salqtyly"
            valheaders(36) = "avesale"
            valheaders(37) = "lpurdate"
            valheaders(38) = "supppart"
            valheaders(39) = "suppfob"
            valheaders(40) = "suppcost"
            valheaders(41) = "unitqty"
            valheaders(42) = "orderqty"
            valheaders(43) = "uid"
            valheaders(44) = "barcode"
            valheaders(45) = "subgroup"
            valheaders(46) = "areaqtyavailable"
            valheaders(47) = "areadetails"
            valheaders(48) = "deposit"
            valheaders(49) = "useqtymtd"
            valheaders(50) = "useqtyytd"
            valheaders(51) = "useqtyly"
            valheaders(52) = "fixprice"
            valheaders(53) = "duty"
            values(0) = Join(valheaders, "~_")

            ' dtOrders gets one row per outstanding order line: the part and the quantity still on
            ' order.
            Dim dtOrders As New DataTable
            dtOrders.Columns.Add("Part", Type.GetType("System.String"))
            dtOrders.Columns.Add("UnitOrders", Type.GetType("System.Single"))

            Dim supplier As String = ""

            supplier = getO(orderO, 1, "SuppCode")

            ' Each of the CO, BO and JC sources is read only when its flag is set, and only the JC
            ' filter receives activated999.
            If fnTrue(getO(orderO, 1, "FillCO")) Then

                shOrderFetchString = GenerateOrderFilter(orderO, WHArea, "CO", False)
                shOrderFetchString = setDBOpenString(shOrderFetchString, DBLocation)
                rsSh = db.OpenRecordset(shOrderFetchString)
                If rsSh.RecordCount > 0 Then
                    rsSh.MoveFirst()
                    Do Until rsSh.EOF = True
                        ' Part is trimmed and the quantity goes through Val, so a null or
                        ' non-numeric quantity adds 0.
                        dtOrders.Rows.Add(New Object() {Trim(rsSh.Fields("Part").Value & ""), Val(rsSh.Fields("UnitOrders").Value & "")})
                        rsSh.MoveNext()
                    Loop
                End If

                ' Each source's recordset is closed before rsSh is reused for the next source.
                rsSh.Close()
            End If

            If fnTrue(getO(orderO, 1, "FillBO")) = True Then
                shOrderFetchString = GenerateOrderFilter(orderO, WHArea, "BO", False)
                shOrderFetchString = setDBOpenString(shOrderFetchString, DBLocation)
                rsSh = db.OpenRecordset(shOrderFetchString)
                If rsSh.RecordCount > 0 Then
                    rsSh.MoveFirst()
                    Do Until rsSh.EOF = True
                        dtOrders.Rows.Add(New Object() {Trim(rsSh.Fields("Part").Value & ""), Val(rsSh.Fields("UnitOrders").Value & "")})
                        rsSh.MoveNext()
                    Loop
                End If
                rsSh.Close()
            End If

            If fnTrue(getO(orderO, 1, "FillJC")) Then
                shOrderFetchString = GenerateOrderFilter(orderO, WHArea, "JC", activated999)
                shOrderFetchString = setDBOpenString(shOrderFetchString, DBLocation)
                rsSh = db.OpenRecordset(shOrderFetchString)
                If rsSh.RecordCount > 0 Then
                    rsSh.MoveFirst()
                    Do Until rsSh.EOF = True
                        dtOrders.Rows.Add(New Object() {Trim(rsSh.Fields("Part").Value & ""), Val(rsSh.Fields("UnitOrders").Value & "")})
                        rsSh.MoveNext()
                    Loop
                End If
                rsSh.Close()
            End If

            ' Sorting by part puts each part's orders next to each other, which the grouping loop
            ' below relies on.
            Dim vFilter As DataView = dtOrders.DefaultView
            vFilter.Sort = "Part"

            Dim fifoSortedTbl As New DataTable
            Dim fifoTotalN As Single = 0

            ' ConsolidateOrders merges all orders for a part into one row; otherwise every order
            ' keeps its own row.
            If fnTrue(getO(orderO, 1, "ConsolidateOrders")) Then consolidateOrders = True
            If fnTrue(getO(orderO, 1, "AdjustStock")) Then adjustStock = True

            fifoSortedTbl.Columns.Add("Part", Type.GetType("System.String"))
            fifoSortedTbl.Columns.Add("UnitOrders", Type.GetType("System.Single"))
            ' AppliedQty is the quantity ordered by the earlier rows of the same part, used to
            ' share stock out in row order.
            fifoSortedTbl.Columns.Add("AppliedQty", Type.GetType("System.Single"))

            i = 0 'counter for detail sorted table above
            p = 0 'counter for final table
            Dim tmPart As String = ""

            ' Take part A with orders 3, 5 and 2. Without consolidation the rows are (3, 0), (5,
            ' 3) and (2, 8) as UnitOrders and AppliedQty; with consolidation there is one row (10,
            ' 0). p counts the rows added, so Rows(p - 1) is the latest one.
            For i = 0 To vFilter.Count - 1
                If vFilter(i)("Part") <> tmPart Then
                    fifoTotalN = 0
                    fifoSortedTbl.Rows.Add(New Object() {vFilter(i)("Part"), vFilter(i)("UnitOrders"), fifoTotalN})
                    p += 1
                Else
                    If consolidateOrders = True Then
                        fifoSortedTbl.Rows(p - 1).Item("UnitOrders") += vFilter(i)("UnitOrders")
                    Else
                        fifoTotalN += fifoSortedTbl.Rows(p - 1).Item("UnitOrders")
                        fifoSortedTbl.Rows.Add(New Object() {vFilter(i)("Part"), vFilter(i)("UnitOrders"), fifoTotalN})
                        p += 1
                    End If
                End If
                tmPart = vFilter(i)("Part")
            Next


            Dim viewFifoFifoDetail As DataView = fifoSortedTbl.DefaultView
            Dim sw As New System.Diagnostics.Stopwatch
            sw.Start()

            Dim tmpQty As Double = 0
            Dim cnt As Integer = 0
            Dim fifoTotalNum As Double = 0
            Dim stockRem As Double = 0
            Dim stockUsed As Integer = 0

            If viewFifoFifoDetail.Count > 0 Then
                For i = 0 To viewFifoFifoDetail.Count - 1

                    rsProdT.Seek("=", viewFifoFifoDetail(i)("Part"))
                    tmpQty = viewFifoFifoDetail(i)("UnitOrders")
                    ' Rows whose part is no longer in Product produce no output.
                    If rsProdT.NoMatch = False Then
                        ' fetch local stock for area
                        If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                            ' With a chosen area, stock on hand and minimum level come from its
                            ' ProdCsgn record, or 0 when the area does not carry the part;
                            ' otherwise they come from the product totals.
                            rsProdCsgnT.Seek("=", rsProdT.Fields("Part").Value & "", WHArea)
                            If rsProdCsgnT.NoMatch = False Then
                                fifoTotalNum = Val(rsProdCsgnT.Fields("InStkQty").Value & "")
                                stockRem = Val(rsProdCsgnT.Fields("MinLvlQty").Value & "")
                            Else
                                fifoTotalNum = 0
                                stockRem = 0
                            End If
                        Else
                            fifoTotalNum = Val(rsProdT.Fields("InStkQty").Value & "")
                            stockRem = Val(rsProdT.Fields("MinLvlQty").Value & "")
                        End If

                        ' Negative stock counts as zero unless AdjustNegStk is set, in which case
                        ' it raises the quantity still to order.
                        If fnTrue(getO(orderO, 1, "AdjustNegStk")) = False Then
                            If fifoTotalNum < 0 Then fifoTotalNum = 0
                        End If


                        ' apply fifo to stock adjust order qty down if applied
                        If fnTrue(getO(orderO, 1, "AdjustStock")) Then
                            ' Earlier orders use up stock first: stockUsed is the stock left after
                            ' AppliedQty, at least 0, rounded to a whole number as an Integer.
                            ' With 6 in stock the example rows give 3 - 6 = -3 (not listed), 5 -
                            ' (6 - 3) = 2 and 2 - 0 = 2.
                            stockUsed = fifoTotalNum - viewFifoFifoDetail(i)("appliedQty")
                            If stockUsed < 0 Then stockUsed = 0
                            tmpQty = viewFifoFifoDetail(i)("UnitOrders") - stockUsed
                        End If

                        'adjust tmpQty to min - ADJUSTMENT
                        If fnTrue(getO(orderO, 1, "OnlyMinLvl")) Then
                            ' With OnlyMinLvl set, a part whose minimum level is zero gets a
                            ' quantity of 0 and is not listed.
                            If stockRem = 0 Then tmpQty = 0
                        End If


                        ' Only rows still short of stock become output rows, and the 1001st such
                        ' row ends the scan so values is never overrun.
                        If tmpQty > 0 Then
                            If cnt > 999 Then Exit For
                            cnt += 1

                            valheaders(0) = cnt
                            valheaders(1) = Trim(rsProdT.Fields("Part").Value & "")
                            valheaders(2) = Trim(rsProdT.Fields("OEM").Value & "")
                            valheaders(3) = fnPad(rsProdT.Fields("Descr").Value & "")
                            valheaders(4) = fnPad(rsProdT.Fields("GrpCode").Value & "")
                            valheaders(5) = fnPad(rsProdT.Fields("PrefSupp").Value & "")
                            valheaders(6) = fnPad(rsProdT.Fields("Location").Value & "")
                            valheaders(7) = formatN1(Val(rsProdT.Fields("InStkQty").Value & ""))
                            ' Available is stock less customer and job orders, so 10 in stock with
                            ' 3 and 2 on order gives 5.
                            valheaders(8) = formatN1(Val(rsProdT.Fields("InStkQty").Value & "") - Val(rsProdT.Fields("CustOrdQty").Value & "") - Val(rsProdT.Fields("JCOrdQty").Value & ""))

                            ' For a real area, the local columns and the level, order, sales and
                            ' usage figures come from ProdCsgn, or 0 when the area has no record;
                            ' otherwise they repeat the product totals.
                            If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then

                                rsProdCsgnT.Seek("=", rsProdT.Fields("Part").Value & "", WHArea)

                                If rsProdCsgnT.NoMatch = False Then
                                    valheaders(9) = formatN1(Val(rsProdCsgnT.Fields("Instkqty").Value & ""))
                                    valheaders(10) = formatN1(Val(rsProdCsgnT.Fields("Instkqty").Value & "") - Val(rsProdCsgnT.Fields("CustOrdQty").Value & "") - Val(rsProdCsgnT.Fields("JCOrdQty").Value & ""))
                                    valheaders(17) = Val(rsProdCsgnT.Fields("MinLvlQty").Value & "")
                                    valheaders(18) = Val(rsProdCsgnT.Fields("MaxLvlQty").Value & "")
                                    valheaders(19) = Val(rsProdCsgnT.Fields("SuppOrdQty").Value & "")
                                    valheaders(20) = Val(rsProdCsgnT.Fields("CustOrdQty").Value & "")
                                    valheaders(21) = Val(rsProdCsgnT.Fields("BkOrdQty").Value & "")

                                    'get imppartsalrat values for the area from proddcsgn
                                    valheaders(33) = Format(Val(rsProdCsgnT.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                    valheaders(34) = Format(Val(rsProdCsgnT.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                    valheaders(35) = Format(Val(rsProdCsgnT.Fields("SalQtyLY").Value & ""), "#####.#0")
                                    valheaders(49) = Format(Val(rsProdCsgnT.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                    valheaders(50) = Format(Val(rsProdCsgnT.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                    valheaders(51) = Format(Val(rsProdCsgnT.Fields("UseQtyLY").Value & ""), "#####.#0")
                                    valheaders(36) = Format(Val(rsProdCsgnT.Fields("AveSale").Value & ""), "#####.#0")
                                Else
                                    valheaders(9) = 0
                                    valheaders(10) = 0
                                    valheaders(17) = 0
                                    valheaders(18) = 0
                                    valheaders(19) = 0
                                    valheaders(20) = 0
                                    valheaders(21) = 0
                                    valheaders(33) = 0
                                    valheaders(34) = 0
                                    valheaders(35) = 0
                                    valheaders(49) = 0
                                    valheaders(50) = 0
                                    valheaders(51) = 0
                                    valheaders(36) = 0
                                End If
                            Else
                                valheaders(9) = formatN1(Val(rsProdT.Fields("InStkQty").Value & ""))
                                valheaders(10) = formatN1(Val(rsProdT.Fields("InStkQty").Value & "") - Val(rsProdT.Fields("CustOrdQty").Value & "") - Val(rsProdT.Fields("JCOrdQty").Value & ""))
                                valheaders(17) = Val(rsProdT.Fields("MinLvlQty").Value & "")
                                valheaders(18) = Val(rsProdT.Fields("MaxLvlQty").Value & "")
                                valheaders(19) = Val(rsProdT.Fields("SuppOrdQty").Value & "")
                                valheaders(20) = Val(rsProdT.Fields("CustOrdQty").Value & "")
                                valheaders(21) = Val(rsProdT.Fields("BkOrdQty").Value & "")

                                valheaders(33) = Format(Val(rsProdT.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                valheaders(34) = Format(Val(rsProdT.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                valheaders(35) = Format(Val(rsProdT.Fields("SalQtyLY").Value & ""), "#####.#0")
                                valheaders(49) = Format(Val(rsProdT.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                valheaders(50) = Format(Val(rsProdT.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                valheaders(51) = Format(Val(rsProdT.Fields("UseQtyLY").Value & ""), "#####.#0")

                                valheaders(36) = Format(Val(rsProdT.Fields("AveSale").Value & ""), "#####.#0")

                            End If


                            valheaders(11) = rsProdT.Fields("Weight").Value & ""
                            valheaders(12) = rsProdT.Fields("PackSize").Value & ""
                            valheaders(13) = rsProdT.Fields("Volume").Value & ""

                            ' The picture column holds just the file name, and only when
                            ' pics\<part>.jpg exists.
                            If System.IO.File.Exists(prapath + Trim(rsProdT.Fields("Part").Value & "") + ".jpg") Then
                                valheaders(14) = Trim(rsProdT.Fields("Part").Value & "") + ".jpg"
                            Else
                                valheaders(14) = ""
                            End If

                            valheaders(15) = ""
                            valheaders(16) = Trim(rsProdT.Fields("Markup").Value & "")
                            valheaders(22) = Val(rsProdT.Fields("Price1").Value & "")
                            valheaders(23) = Val(rsProdT.Fields("Price2").Value & "")
                            valheaders(24) = Val(rsProdT.Fields("Price3").Value & "")
                            valheaders(25) = Val(rsProdT.Fields("Price4").Value & "")
                            valheaders(26) = Val(rsProdT.Fields("Price5").Value & "")
                            valheaders(27) = Val(rsProdT.Fields("Price6").Value & "")
                            valheaders(28) = Val(rsProdT.Fields("AveCost").Value & "")
                            valheaders(29) = Val(rsProdT.Fields("LastCost").Value & "")
                            valheaders(30) = Val(rsProdT.Fields("CurrCost").Value & "")
                            valheaders(31) = rsProdT.Fields("TaxCode").Value & ""
                            valheaders(32) = rsProdT.Fields("PriceLvl").Value & ""

                            valheaders(37) = rsProdT.Fields("LPurDate").Value & ""


                            ' The SuppCode supplier picks the ProdAlt record. Without one, the
                            ' supplier part falls back to the product's own part number and FOB
                            ' and cost are left blank.
                            rsProdAltT.Seek("=", Trim(rsProdT.Fields("Part").Value & ""), supplier)
                            If rsProdAltT.NoMatch = False Then
                                valheaders(38) = Trim(rsProdAltT.Fields("SuppPart").Value & "")
                                valheaders(39) = Val(rsProdAltT.Fields("SuppFOB").Value & "")
                                valheaders(40) = Val(rsProdAltT.Fields("SuppCost").Value & "")
                            Else
                                valheaders(38) = Trim(rsProdT.Fields("Part").Value & "")
                                valheaders(39) = ""
                                valheaders(40) = ""
                            End If


                            valheaders(41) = Trim(rsProdT.Fields("UnitQty").Value & "") 'unitqty
                            ' orderqty is the quantity left after the stock and minimum-level
                            ' adjustments, not the raw order total.
                            valheaders(42) = tmpQty 'orderqty
                            valheaders(43) = Val(rsProdT.Fields("UID").Value & "")
                            valheaders(44) = Trim(rsProdT.Fields("Barcode").Value & "")
                            valheaders(45) = Trim(rsProdT.Fields("SubGroup").Value & "")
                            valheaders(48) = Trim(rsProdT.Fields("Deposit").Value & "")
                            valheaders(53) = Trim(rsProdT.Fields("Duty").Value & "")
                            ' The area quantity and area detail columns are built by createAreaQty
                            ' and createAreaDetails from the same product and area recordsets.
                            valheaders(46) = createAreaQty(WHArea, rsProdT, rsProdCsgnT)
                            valheaders(47) = createAreaDetails(WHArea, rsProdT, rsProdCsgnT)
                            ' Each row takes slot cnt, so rows are numbered from 1 and match their
                            ' recordcount column.
                            values(cnt) = Join(valheaders, "~_")
                        End If

                    End If
                Next
            End If
            sw.Stop()
            ' Cutting values back to cnt drops unused slots, so Join adds no empty rows; with no
            ' rows to list, the reply is just the header row.
            ReDim Preserve values(cnt)

            productString = Join(values, "~|")

            rsInfo.Close()
            rsPBSInfo.Close()
            rsBusInfo.Close()
            rsProdT.Close()
            rsProdCsgnT.Close()
            rsProdAltT.Close()
            db.Close()

            GenerateFillOrders = productString

        Catch ex As Exception
            ' On failure the error is logged, the reply becomes "!" plus the message, and the
            ' database is handed to closeDB.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            GenerateFillOrders = "!" + ex.Message
            closeDB(db)
        End Try
    End Function
End Class
