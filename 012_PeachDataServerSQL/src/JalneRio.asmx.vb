' Builds a supplier fill-order listing as one delimited string from a DAO-opened PBS.Mdb Access
' database. The method first gathers part and unit-order pairs from up to three filtered order
' queries (CO, BO, JC), each enabled by an option in orderO. It sorts them by part and either
' merges duplicates or keeps them with a running total of earlier orders. It then looks up each
' part's stock, either product-wide or for one warehouse area, and works out how much to order.
' Each part that still needs ordering becomes a "~_"-joined record, and the records are joined
' with "~|" behind a header record of field names.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Data
Imports Microsoft.Office.Interop.Access


Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Returns the header plus at most 1000 part records, or "!" followed by the error message on
    ''' any failure. Every recordset and the database are opened and closed inside this one call.
    ''' </summary>
    Private Function GenerateFillOrders(orderO() As String, WHArea As String, DBLocation As String) As String
        Dim picPath As String
        Dim sResult As String = ""
        Dim dbBO As DAO.Database = Nothing
        Try
            Dim orderRS As DAO.Recordset
            Dim productRS As DAO.Recordset
            Dim prodCsgnRS As DAO.Recordset
            Dim busInfoRS As DAO.Recordset
            Dim infoRS As DAO.Recordset
            Dim pBSInfoRS As DAO.Recordset
            Dim prodAltRS As DAO.Recordset
            Dim filterdata As String

            ' Picture files are looked for as "<part>.jpg" in a pics folder under the application
            ' base directory.
            picPath = AppDomain.CurrentDomain.BaseDirectory & "pics\"
            ' Normalises DBLocation into a folder path ending in a backslash. "." becomes the base
            ' directory, and a blank value becomes c:\pbsvb.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            ' A "./" prefix is taken relative to the base directory and its slashes are flipped,
            ' so "./data/x" becomes the base directory plus "data\x".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A non-empty value with no backslash is treated as dotted. "srv.share" becomes
            ' "srv\share", and "abc" (no dot) becomes "\abc".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ' Opened non-exclusive and read-only. The password comes from dbPwd, which this method
            ' does not set.
            dbBO = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            infoRS = dbBO.OpenRecordset("Info")
            pBSInfoRS = dbBO.OpenRecordset("PBSInfo")
            busInfoRS = dbBO.OpenRecordset("BusInfo")
            productRS = dbBO.OpenRecordset("Product")
            ' Seek only works on table recordsets with an Index set, so each looked-up table gets
            ' its key index here: Part for Product, Part plus area for ProdCsgn, and part plus
            ' supplier for ProdAlt.
            productRS.Index = "Part"
            prodCsgnRS = dbBO.OpenRecordset("ProdCsgn")
            prodCsgnRS.Index = "Part"
            prodAltRS = dbBO.OpenRecordset("ProdAlt")
            prodAltRS.Index = "ProdSupp"

            ' Slot 0 holds the header and slots 1 to 1000 hold part records, which is why the loop
            ' below stops after 1000 records.
            Dim ResultSetArray(1000) As Object

            ' These names double as the header and as the field order of every record. The same
            ' array is then reused as the row buffer, so any index not reassigned per row keeps
            ' its header text.
            Dim resultSet() As Object = {"recordcount", "part", "refpart", "descr", "grpcode", "prefsupp", "location", "instkqty", "available", "localinstkqty", "localavailable", "weight", "packsize", "volume", "picturefile", "notes", "markup", "minlvlqty", "maxlvlqty", "suppordqty", "custordqty", "bkordqty", "price1", "price2", "price3", "price4", "price5", "price6", "avecost", "lastcost", "currcost", "taxcode", "pricelvl", "salqtymtd", "salqtyytd", "salqtyly", "avesale", "lpurdate", "supppart", "suppfob", "suppcost", "unitqty", "orderqty", "uid", "barcode", "subgroup", "areaqtyavailable", "areadetails", "deposit", "useqtymtd", "useqtyytd", "useqtyly", "fixprice", "duty"}
            ResultSetArray(0) = String.Join("~_", resultSet)

            ' Collects one row per order line from all enabled sources before any grouping.
            Dim dtcustord As New DataTable
            dtcustord.Columns.Add("Part", Type.GetType("System.String"))
            dtcustord.Columns.Add("UnitOrders", Type.GetType("System.Single"))


            Dim SuppCode As String = ""
            ' The supplier code is later used with the part number to seek the ProdAlt row.
            SuppCode = getO(orderO, 1, "SuppCode")
            'Check the Cust Ord File
            If fnTrue(getO(orderO, 1, "FillCO")) Then
                ' The filter text from GenerateOrderFilter is turned by setDBOpenString into the
                ' SQL source passed to OpenRecordset. The same three steps repeat for the BO and
                ' JC sources.
                filterdata = GenerateOrderFilter(orderO, WHArea, "CO")
                filterdata = setDBOpenString(filterdata, DBLocation)
                orderRS = dbBO.OpenRecordset(filterdata)
                If orderRS.RecordCount > 0 Then
                    orderRS.MoveFirst()
                    Do Until orderRS.EOF
                        ' Appending "" turns a Null field into an empty string, and Val of that
                        ' gives 0, so missing quantities count as zero.
                        dtcustord.Rows.Add(Trim(orderRS.Fields("Part").Value & ""), Val(orderRS.Fields("UnitOrders").Value & ""))
                        orderRS.MoveNext()
                    Loop
                End If
                orderRS.Close()
            End If

            'Check the BO file
            If fnTrue(getO(orderO, 1, "FillBO")) Then
                ' Back-order lines are added to the same table, so a part can appear once per
                ' source.
                filterdata = GenerateOrderFilter(orderO, WHArea, "BO")
                filterdata = setDBOpenString(filterdata, DBLocation)
                orderRS = dbBO.OpenRecordset(filterdata)
                If orderRS.RecordCount > 0 Then
                    orderRS.MoveFirst()
                    Do Until orderRS.EOF
                        dtcustord.Rows.Add(Trim(orderRS.Fields("Part").Value & ""), Val(orderRS.Fields("UnitOrders").Value & ""))

                        orderRS.MoveNext()
                    Loop
                End If
                orderRS.Close()
            End If

            'check JC File
            If fnTrue(getO(orderO, 1, "FillJC")) Then
                ' Job lines are added to the same table as well; all three sources are grouped
                ' together below.
                filterdata = GenerateOrderFilter(orderO, WHArea, "JC")
                filterdata = setDBOpenString(filterdata, DBLocation)
                orderRS = dbBO.OpenRecordset(filterdata)
                If orderRS.RecordCount > 0 Then
                    orderRS.MoveFirst()
                    Do Until orderRS.EOF
                        dtcustord.Rows.Add(Trim(orderRS.Fields("Part").Value & ""), Val(orderRS.Fields("UnitOrders").Value & ""))
                        orderRS.MoveNext()
                    Loop
                End If
                orderRS.Close()
            End If

            ' Sorting by Part puts duplicate parts next to each other, which the grouping loop
            ' below relies on.
            Dim custview As DataView = dtcustord.DefaultView
            custview.Sort = "Part"
            Dim dtnewcustord As New DataTable
            Dim qtyorderedtype As Single = 0

            ' With ConsolidateOrders set, duplicates are merged. Otherwise each line is kept, and
            ' AppliedQty records how many units earlier lines of the same part already ordered.
            Dim consolidate As Boolean = fnTrue(getO(orderO, 1, "ConsolidateOrders"))
            Dim adjustStk As Boolean = fnTrue(getO(orderO, 1, "AdjustStock"))

            dtnewcustord.Columns.Add("Part", Type.GetType("System.String"))
            dtnewcustord.Columns.Add("UnitOrders", Type.GetType("System.Single"))
            dtnewcustord.Columns.Add("AppliedQty", Type.GetType("System.Single"))

            Dim kk As Integer = 0
            Dim tmpcustcount As Integer = 0
            Dim tmppart As String = ""
            ' tmpcustcount always equals the row count of dtnewcustord, so Rows(tmpcustcount - 1)
            ' is the last row added. QtyOrderedType and qtyorderedtype name the same variable.
            For kk = 0 To custview.Count - 1
                ' A part that differs from the previous row starts a new group with AppliedQty 0.
                ' The first row always does, because tmppart starts empty.
                If custview(kk)("Part") <> tmppart Then  'New Part
                    QtyOrderedType = 0
                    dtnewcustord.Rows.Add(custview(kk)("Part"), custview(kk)("UnitOrders"), QtyOrderedType)
                    tmpcustcount = tmpcustcount + 1
                Else 'Second or more entry of same part
                    ' Consolidated example: lines A 5 and A 3 become a single row, A 8 with
                    ' AppliedQty 0.
                    If consolidate Then
                        dtnewcustord.Rows(tmpcustcount - 1)("UnitOrders") += custview(kk)("UnitOrders")
                    Else
                        ' Split example: lines A 5, A 3 and A 2 become A 5 with AppliedQty 0, A 3
                        ' with AppliedQty 5, and A 2 with AppliedQty 8.
                        QtyOrderedType = QtyOrderedType + dtnewcustord.Rows(tmpcustcount - 1)("UnitOrders")
                        dtnewcustord.Rows.Add(custview(kk)("Part"), custview(kk)("UnitOrders"), QtyOrderedType)
                        tmpcustcount = tmpcustcount + 1
                    End If
                End If
                tmppart = custview(kk)("Part")
            Next kk

            Dim custordview As DataView = dtnewcustord.DefaultView

            Dim sw As Stopwatch = New Stopwatch()
            sw.Start()

            Dim OrderQty As Double = 0
            Dim lngCount As Integer = 0
            Dim InStkQty As Double = 0
            Dim MinLVLQty As Double = 0
            Dim AppliedQty As Integer = 0

            ' An empty order set skips the loop and returns only the header record.
            If custordview.Count > 0 Then
                For kk = 0 To custordview.Count - 1 ' for each part do...

                    ' Parts missing from Product are silently dropped from the output.
                    productRS.Seek("=", custordview(kk)("Part"))
                    OrderQty = custordview(kk)("UnitOrders")
                    If productRS.NoMatch = False Then

                        ' A named area other than CONSOLIDATED or ALL uses that area's ProdCsgn
                        ' stock. An area with no row counts as zero stock and zero minimum level.
                        If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                            prodCsgnRS.Seek("=", productRS.Fields("Part").Value & "", WHArea)
                            If prodCsgnRS.NoMatch = False Then
                                InStkQty = Val(prodCsgnRS.Fields("InStkQty").Value & "")
                                MinLVLQty = Val(prodCsgnRS.Fields("MinLvlQty").Value & "")
                            Else
                                InStkQty = 0
                                MinLVLQty = 0
                            End If
                        Else
                            InStkQty = Val(productRS.Fields("InStkQty").Value & "")
                            MinLVLQty = Val(productRS.Fields("MinLvlQty").Value & "")
                        End If
                        ' Unless AdjustNegStk is set, negative stock is treated as zero, so it
                        ' never increases the order quantity.
                        If fnTrue(getO(orderO, 1, "AdjustNegStk")) = False Then ' if no neg stock then reset instk qty
                            If InStkQty < 0 Then InStkQty = 0
                        End If

                        If fnTrue(getO(orderO, 1, "AdjustStock")) Then 'reset orderqty appliedqty cutoff and if neg stock then reset
                            ' Stock is used up by earlier lines of the same part first. With stock
                            ' 6 and lines A 5 (AppliedQty 0) and A 3 (AppliedQty 5): the first
                            ' gives 6, so OrderQty is -1 and the line is skipped; the second gives
                            ' 1, so OrderQty is 2. AppliedQty is an Integer, so fractional stock
                            ' is rounded.
                            AppliedQty = InStkQty - custordview(kk)("appliedQty")
                            If AppliedQty < 0 Then AppliedQty = 0
                            OrderQty = custordview(kk)("UnitOrders") - AppliedQty
                        End If
                        ' With OnlyMinLvl set, parts that have no minimum level are never ordered.
                        If fnTrue(getO(orderO, 1, "OnlyMinLvl")) Then
                            If MinLVLQty = 0 Then
                                OrderQty = 0
                            End If
                        End If
                        If OrderQty > 0 Then  ' if number ordered is greater then 0 then add the order to the string array
                            ' The 1000-record limit ends the whole loop, so any remaining parts
                            ' are left out without warning.
                            If lngCount > 999 Then Exit For
                            lngCount = lngCount + 1
                            resultSet(0) = lngCount
                            resultSet(1) = Trim(productRS.Fields("Part").Value & "")
                            resultSet(2) = Trim(productRS.Fields("OEM").Value & "")
                            resultSet(3) = fnPad(productRS.Fields("Descr").Value & "")
                            resultSet(4) = fnPad(productRS.Fields("GrpCode").Value & "")
                            resultSet(5) = fnPad(productRS.Fields("PrefSupp").Value & "")
                            resultSet(6) = fnPad(productRS.Fields("Location").Value & "")
                            resultSet(7) = formatN1(Val(productRS.Fields("InStkQty").Value & ""))
                            ' Available is stock minus customer orders minus job orders, for
                            ' example 10 - 3 - 2 = 5.
                            resultSet(8) = formatN1(Val(productRS.Fields("InStkQty").Value & "") - Val(productRS.Fields("CustOrdQty").Value & "") - Val(productRS.Fields("JCOrdQty").Value & ""))
                            ' The local columns repeat the stock lookup for the area. A missing
                            ' area row makes every local and level column 0.
                            If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                                prodCsgnRS.Seek("=", productRS.Fields("Part").Value & "", WHArea)
                                If prodCsgnRS.NoMatch = False Then
                                    resultSet(9) = formatN1(Val(prodCsgnRS.Fields("Instkqty").Value & ""))
                                    resultSet(10) = formatN1(Val(prodCsgnRS.Fields("Instkqty").Value & "") - Val(prodCsgnRS.Fields("CustOrdQty").Value & "") - Val(prodCsgnRS.Fields("JCOrdQty").Value & ""))
                                    resultSet(17) = Val(prodCsgnRS.Fields("MinLvlQty").Value & "")
                                    resultSet(18) = Val(prodCsgnRS.Fields("MaxLvlQty").Value & "")
                                    resultSet(19) = Val(prodCsgnRS.Fields("SuppOrdQty").Value & "")
                                    resultSet(20) = Val(prodCsgnRS.Fields("CustOrdQty").Value & "")
                                    resultSet(21) = Val(prodCsgnRS.Fields("BkOrdQty").Value & "")
                                    resultSet(33) = Format(Val(prodCsgnRS.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                    resultSet(34) = Format(Val(prodCsgnRS.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                    resultSet(35) = Format(Val(prodCsgnRS.Fields("SalQtyLY").Value & ""), "#####.#0")
                                    resultSet(49) = Format(Val(prodCsgnRS.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                    resultSet(50) = Format(Val(prodCsgnRS.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                    resultSet(51) = Format(Val(prodCsgnRS.Fields("UseQtyLY").Value & ""), "#####.#0")
                                    resultSet(36) = Format(Val(prodCsgnRS.Fields("AveSale").Value & ""), "#####.#0")
                                Else
                                    resultSet(9) = 0
                                    resultSet(10) = 0
                                    resultSet(17) = 0
                                    resultSet(18) = 0
                                    resultSet(19) = 0
                                    resultSet(20) = 0
                                    resultSet(21) = 0
                                    resultSet(33) = 0
                                    resultSet(34) = 0
                                    resultSet(35) = 0
                                    resultSet(49) = 0
                                    resultSet(50) = 0
                                    resultSet(51) = 0
                                    resultSet(36) = 0
                                End If
                            Else
                                ' With no specific area, the local columns show the product-wide
                                ' figures.
                                resultSet(9) = formatN1(Val(productRS.Fields("InStkQty").Value & ""))
                                resultSet(10) = formatN1(Val(productRS.Fields("InStkQty").Value & "") - Val(productRS.Fields("CustOrdQty").Value & "") - Val(productRS.Fields("JCOrdQty").Value & ""))
                                resultSet(17) = Val(productRS.Fields("MinLvlQty").Value & "")
                                resultSet(18) = Val(productRS.Fields("MaxLvlQty").Value & "")
                                resultSet(19) = Val(productRS.Fields("SuppOrdQty").Value & "")
                                resultSet(20) = Val(productRS.Fields("CustOrdQty").Value & "")
                                resultSet(21) = Val(productRS.Fields("BkOrdQty").Value & "")
                                resultSet(33) = Format(Val(productRS.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                resultSet(34) = Format(Val(productRS.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                resultSet(35) = Format(Val(productRS.Fields("SalQtyLY").Value & ""), "#####.#0")
                                resultSet(49) = Format(Val(productRS.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                resultSet(50) = Format(Val(productRS.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                resultSet(51) = Format(Val(productRS.Fields("UseQtyLY").Value & ""), "#####.#0")
                                resultSet(36) = Format(Val(productRS.Fields("AveSale").Value & ""), "#####.#0") 'Add AveSale
                            End If
                            resultSet(11) = productRS.Fields("Weight").Value & ""
                            resultSet(12) = productRS.Fields("PackSize").Value & ""
                            resultSet(13) = productRS.Fields("Volume").Value & ""

                            ' The picture column is filled only when the jpg actually exists on
                            ' disk; otherwise it is empty.
                            If File.Exists(picPath & Trim(productRS.Fields("Part").Value & "") & ".jpg") Then
                                resultSet(14) = Trim(productRS.Fields("Part").Value & "") & ".jpg"
                            Else
                                resultSet(14) = ""
                            End If
                            resultSet(15) = ""
                            resultSet(16) = Trim(productRS.Fields("Markup").Value & "")
                            resultSet(22) = Val(productRS.Fields("Price1").Value & "")
                            resultSet(23) = Val(productRS.Fields("Price2").Value & "")
                            resultSet(24) = Val(productRS.Fields("Price3").Value & "")
                            resultSet(25) = Val(productRS.Fields("Price4").Value & "")
                            resultSet(26) = Val(productRS.Fields("Price5").Value & "")
                            resultSet(27) = Val(productRS.Fields("Price6").Value & "")
                            resultSet(28) = Val(productRS.Fields("AveCost").Value & "")
                            resultSet(29) = Val(productRS.Fields("LastCost").Value & "")
                            resultSet(30) = Val(productRS.Fields("CurrCost").Value & "")
                            resultSet(31) = productRS.Fields("TaxCode").Value & ""
                            resultSet(32) = productRS.Fields("PriceLvl").Value & ""
                            resultSet(37) = productRS.Fields("LPurDate").Value & ""
                            ' The lookup uses the trimmed part number with the SuppCode option.
                            ' With no match, the supplier part falls back to the own part number
                            ' and both cost fields are left blank.
                            prodAltRS.Seek("=", Trim(productRS.Fields("Part").Value & ""), SuppCode)
                            If prodAltRS.NoMatch = False Then
                                resultSet(38) = Trim(prodAltRS.Fields("SuppPart").Value & "")
                                resultSet(39) = Val(prodAltRS.Fields("SuppFOB").Value & "")
                                resultSet(40) = Val(prodAltRS.Fields("SuppCost").Value & "")
                            Else
                                resultSet(38) = Trim(productRS.Fields("Part").Value & "")
                                resultSet(39) = ""
                                resultSet(40) = ""
                            End If
                            resultSet(41) = Trim(productRS.Fields("UnitQty").Value & "")
                            resultSet(42) = OrderQty
                            resultSet(43) = Val(productRS.Fields("UID").Value & "")
                            resultSet(44) = Trim(productRS.Fields("Barcode").Value & "")
                            resultSet(45) = Trim(productRS.Fields("SubGroup").Value & "")
                            resultSet(48) = Trim(productRS.Fields("Deposit").Value & "") 'Add Deposit
                            resultSet(53) = Trim(productRS.Fields("Duty").Value & "") 'Adding Duty

                            ' createAreaQty and createAreaDetails are given the open product and
                            ' area recordsets for the current part.
                            resultSet(46) = createAreaQty(WHArea, productRS, prodCsgnRS)
                            resultSet(47) = createAreaDetails(WHArea, productRS, prodCsgnRS)

                            ' The record goes into slot lngCount, which counts from 1, so the
                            ' header in slot 0 is never overwritten.
                            ResultSetArray(lngCount) = String.Join("~_", resultSet)

                        End If
                    End If
                Next kk
            End If

            sw.Stop()
            'Smaller Array
            ReDim Preserve ResultSetArray(lngCount)
            ' The array is trimmed to the header plus the filled records before joining, so no
            ' empty trailing records appear.
            sResult = String.Join("~|", ResultSetArray)


            ' Closes every recordset opened above, then the database. Recordsets still open when
            ' an error occurs are not closed here.
            infoRS.Close()
            pBSInfoRS.Close()
            busInfoRS.Close()
            productRS.Close()
            prodCsgnRS.Close()
            prodAltRS.Close()
            dbBO.Close()

            GenerateFillOrders = sResult

        Catch ex As Exception
            ' Logs under the class name and method name, then returns the message marked by a
            ' leading "!" so callers can tell it apart from data.
            LogError(Me.[GetType]().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            GenerateFillOrders = "!" + ex.Message
            ' dbBO may still be Nothing if opening the database was what failed.
            closeDB(dbBO)
        End Try

    End Function

End Class
