' Builds a supplier reorder list from the product database as one delimited string: fields are
' joined with "~_", rows with "~|", and row 0 holds the column names with the record count in its
' first field. The lock status is checked first, then the database path is normalised and the
' Access file is opened read-only. A Jet SQL filter on the Product table is assembled from the
' order options, and each matching product gets an order quantity from either product-wide or
' warehouse-area stock. The headers array is reused as the buffer for every data row, and any
' failure returns a message prefixed with "!".
Imports System.IO
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio

    ''' <summary>
    ''' orderO carries the order options, which are read through getO by name; WHArea picks one
    ''' consignment area, while an empty value, "CONSOLIDATED" or "ALL" means product-wide figures;
    ''' DBLocation is the folder that holds PBS.Mdb.
    ''' </summary>
    Private Function GenerateAllProductsOrder(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim DBR As String = ""
        Dim rs As DAO.Recordset, rsX As DAO.Recordset, rsY As DAO.Recordset, rsProdDet As DAO.Recordset
        Dim strPath As String
        Dim SuppOrdQty As Double  'On order qty based on PO QtyLeft.
        Dim cnt As Integer
        Dim rsPI As DAO.Recordset, rsBi As DAO.Recordset
        Dim db As DAO.Database
        Dim strSQL As String
        Try
            ' A lock result beginning with "!" is returned unchanged as the function's result,
            ' which is the same error convention the Catch block uses.
            GenerateAllProductsOrder = getLockStatus(DBLocation, "READ", "")
            If Mid(GenerateAllProductsOrder, 1, 1) = "!" Then Exit Function
            ' Product pictures are looked up in the pics folder under the application base
            ' directory when each row is built.
            strPath = AppDomain.CurrentDomain.BaseDirectory & "pics\"
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            ' A relative path such as "./data/shop" becomes the base directory plus "data/shop",
            ' and its slashes are then turned into backslashes, giving "data\shop" under the base
            ' directory.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A bare name with no backslash is treated as a dotted path: "shop" becomes "\shop",
            ' and "main.shop" becomes "main\shop".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The trailing backslash is added whatever form the path took above, so an empty
            ' location ends up as "c:\pbsvb\".
            If Not Right$(DBLocation, 1) = "\" Then DBLocation += "\"
            ' The database is opened non-exclusively and read-only, with the password passed in
            ' the connect string.
            db = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            ' rs, rsPI and rsBi are opened on the settings tables; only the current record of Info
            ' and PBSInfo is read, for the reorder flags used in the loop.
            rs = db.OpenRecordset("Info")
            rsPI = db.OpenRecordset("PBSInfo")
            rsBi = db.OpenRecordset("BusInfo")
            rsX = db.OpenRecordset("ProdCsgn")
            ' Seek on a table-type recordset needs an index set first; ProdCsgn is searched by
            ' part and area, and ProdAlt by part and supplier.
            rsX.Index = "Part"
            rsY = db.OpenRecordset("ProdAlt")
            rsY.Index = "ProdSupp"
            ' rows holds the header row at index 0 plus at most 1000 product rows at indexes 1 to
            ' 1000; the loop stops adding rows once that limit is reached.
            Dim rows(1000)
            Dim headers(53)
            headers(0) = "recordcount"
            headers(1) = "part"
            headers(2) = "refpart"
            headers(3) = "descr"
            headers(4) = "grpcode"
            headers(5) = "prefsupp"
            headers(6) = "location"
            headers(7) = "instkqty"
            headers(8) = "available"
            headers(9) = "localinstkqty"
            headers(10) = "localavailable"
            headers(11) = "weight"
            headers(12) = "packsize"
            headers(13) = "volume"
            headers(14) = "picturefile"
            headers(15) = "notes"
            headers(16) = "markup"
            headers(17) = "minlvlqty"
            headers(18) = "maxlvlqty"
            headers(19) = "suppordqty"
            headers(20) = "custordqty"
            headers(21) = "bkordqty"
            headers(22) = "price1"
            headers(23) = "price2"
            headers(24) = "price3"
            headers(25) = "price4"
            headers(26) = "price5"
            headers(27) = "price6"
            headers(28) = "avecost"
            headers(29) = "lastcost"
            headers(30) = "currcost"
            headers(31) = "taxcode"
            headers(32) = "pricelvl"
            headers(33) = "salqtymtd"
            headers(34) = "salqtyytd"
            headers(35) = "salqtyly"
            headers(36) = "avesale"
            headers(37) = "lpurdate"
            headers(38) = "supppart"
            headers(39) = "suppfob"
            headers(40) = "suppcost"
            headers(41) = "unitqty"
            headers(42) = "orderqty"
            headers(43) = "uid"
            headers(44) = "barcode"
            headers(45) = "subgroup"
            headers(46) = "areaqtyavailable"
            headers(47) = "areadetails"
            headers(48) = "deposit"
            headers(49) = "useqtymtd"
            headers(50) = "useqtyytd"
            headers(51) = "useqtyly"
            headers(52) = "fixprice"
            headers(53) = "duty"
            ' The header row is built here and rebuilt once the record count is known.
            rows(0) = String.Join("~_", headers)
            Dim tmpDefault As String = ""
            ' The supplier code sets the SQL filter and is also the key used to find the
            ' supplier's part number and costs in ProdAlt.
            tmpDefault = getO(orderO, 1, "SuppCode")

            strSQL = ""
            ' With the secondary-supplier option set, products are matched on PrefSupp2 rather
            ' than PrefSupp.
            If Not fnTrue(getO(orderO, 1, "SecondarySupplier")) Then
                ' Single quotes in each option value are doubled so that the value stays inside
                ' its Jet string literal.
                strSQL = "Select * from Product where PrefSupp='" + Replace(tmpDefault, "'", "''") + "'"
            Else
                strSQL = "Select * from Product where PrefSupp2='" + Replace(tmpDefault, "'", "''") + "'"
            End If

            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                ' The group, subgroup and category options each filter for equality, or for
                ' inequality when their matching Exclude option is set.
                If Not fnTrue(getO(orderO, 1, "ExcludeGrpCode")) Then
                    strSQL += " and GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    strSQL += " and GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If

            ' Products with a null group code are kept as well, because a plain <> test would drop
            ' null rows.
            If fnTrue(getO(orderO, 1, "ExcludeZZ")) Then strSQL += " and (grpcode <>'ZZ' or isnull(grpcode)=true) "

            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeSubGroup")) Then
                    strSQL += " and SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    strSQL += " and SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If

            If Trim(getO(orderO, 1, "Brand")) > "" Then
                strSQL += " and Brand = '" & Replace(Trim(getO(orderO, 1, "Brand")), "'", "''") & "'"
            End If

            If Trim(getO(orderO, 1, "Category")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeCategory")) Then
                    strSQL += " and Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    strSQL += " and Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If

            If Trim(getO(orderO, 1, "Location")) > "" Then
                ' Without a ToLocation the filter needs an exact location; with one it keeps an
                ' inclusive text range, so "A1" to "A9" keeps "A5" but also keeps "A10", since the
                ' comparison is by characters.
                If Trim(getO(orderO, 1, "ToLocation")) = "" Then
                    strSQL += " and Location = '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                Else
                    strSQL += " and Location >= '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                    strSQL += " and Location <= '" & Replace(Trim(getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                End If
            End If

            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then strSQL += " and active = true  "
            If fnTrue(getO(orderO, 1, "Air")) Then strSQL += " and Air = true  "
            If fnTrue(getO(orderO, 1, "Sea")) Then strSQL += " and Sea = true  "
            ' Ordering by Part makes the rows come out in part order.
            strSQL += " Order by Part"

            strSQL = setDBOpenString(strSQL, DBLocation)

            rsProdDet = db.OpenRecordset(strSQL)

            Dim oInStkQty As Double, OMinLvlQty As Double, OMaxLvlQty As Double, OCustOrdqty As Double, OBkOrdQty As Double, QOHQty As Double
            oInStkQty = 0 : OMinLvlQty = 0 : OMaxLvlQty = 0 : OCustOrdqty = 0 : OBkOrdQty = 0 : SuppOrdQty = 0 : QOHQty = 0
            cnt = 0
            Dim oTimer As New Stopwatch
            oTimer.Start()

            ' A DAO recordset reports only the records visited so far, so the count taken here is
            ' confirmed after MoveLast, and then the cursor goes back to the first record.
            headers(0) = rsProdDet.RecordCount
            rows(0) = String.Join("~_", headers)

            If rsProdDet.RecordCount > 0 Then
                rsProdDet.MoveLast()
                headers(0) = rsProdDet.RecordCount
                rows(0) = String.Join("~_", headers)
                rsProdDet.MoveFirst()
                Do While Not rsProdDet.EOF
                    ' For the consolidated case the order figures come from the Product row;
                    ' otherwise they come from that part's ProdCsgn row for the area, and they are
                    ' zero when the area row is missing.
                    If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
                        oInStkQty = Val(rsProdDet.Fields("InStkQty").Value & "")
                        OMinLvlQty = Val(rsProdDet.Fields("MinLvlQty").Value & "")
                        OMaxLvlQty = Val(rsProdDet.Fields("MaxLvlQty").Value & "")
                        ' Customer and job-card order quantities are added together and treated as
                        ' one demand figure.
                        OCustOrdqty = Val(rsProdDet.Fields("CustOrdQty").Value & "") + Val(rsProdDet.Fields("JCOrdQty").Value & "")
                        OBkOrdQty = Val(rsProdDet.Fields("BkOrdQty").Value & "")
                        SuppOrdQty = Val(rsProdDet.Fields("SuppOrdQty").Value & "")
                    Else
                        rsX.Seek("=", Trim(rsProdDet.Fields("Part").Value & ""), WHArea)
                        If Not rsX.NoMatch Then
                            oInStkQty = Val(rsX.Fields("InStkQty").Value & "")
                            OMinLvlQty = Val(rsX.Fields("MinLvlQty").Value & "")
                            OMaxLvlQty = Val(rsX.Fields("MaxLvlQty").Value & "")
                            OCustOrdqty = Val(rsX.Fields("CustOrdQty").Value & "") + Val(rsX.Fields("JCOrdQty").Value & "")
                            OBkOrdQty = Val(rsX.Fields("BkOrdQty").Value & "")
                            SuppOrdQty = Val(rsX.Fields("SuppOrdQty").Value & "")
                        Else
                            oInStkQty = 0 : OMinLvlQty = 0 : OMaxLvlQty = 0 '-- Above in Area 'cause Error in Area Group.
                            OCustOrdqty = 0 : OBkOrdQty = 0 : SuppOrdQty = 0
                        End If
                    End If
                    ' Back orders and customer orders count towards demand only when the Info
                    ' flags allow them, and negative values are dropped.
                    If OBkOrdQty < 0 Or rs.Fields("ROBkOrd").Value = False Then OBkOrdQty = 0
                    If OCustOrdqty < 0 Or rs.Fields("ROCustOrd").Value = False Then OCustOrdqty = 0
                    If SuppOrdQty < 0 Then SuppOrdQty = 0
                    ' Negative stock is kept only when PBSInfo's RONegative flag is set; otherwise
                    ' it is treated as zero.
                    If oInStkQty < 0 And rsPI.Fields("RONegative").Value = False Then oInStkQty = 0
                    ' With AllCsgnAreas set, the stock figure is the product-wide quantity even
                    ' when an area is chosen, while the levels and order quantities stay
                    ' area-based.
                    If fnTrue(getO(orderO, 1, "AllCsgnAreas")) Then oInStkQty = Val(rsProdDet.Fields("InStkQty").Value & "")
                    If fnTrue(getO(orderO, 1, "UpToMin")) Then
                        ' Example: min 10, stock 4, customer orders 3, back orders 2 and supplier
                        ' orders 5 give 10 - 4 + 3 + 2 - 5 = 6, or 7 when ROBelow is set.
                        QOHQty = OMinLvlQty - oInStkQty + OCustOrdqty + OBkOrdQty - SuppOrdQty  ':PO
                        If rs.Fields("ROBelow").Value = True Then QOHQty += 1
                    End If
                    ' UpToMax is tested after UpToMin, so when both options are set the
                    ' maximum-level figure replaces the minimum one.
                    If fnTrue(getO(orderO, 1, "UpToMax")) Then QOHQty = OMaxLvlQty - oInStkQty + OCustOrdqty + OBkOrdQty - SuppOrdQty   ':PO
                    ' OnlyMinLvl suggests nothing for products that have no minimum level.
                    If fnTrue(getO(orderO, 1, "OnlyMinLvl")) Then If OMinLvlQty = 0 Then QOHQty = 0
                    ' A negative result means enough stock is on hand or already ordered, so it is
                    ' shown as zero.
                    If QOHQty < 0 Then QOHQty = 0
                    If QOHQty >= 0 Then
                        ' The check runs before cnt is increased, so cnt reaches at most 1000, the
                        ' last index of rows.
                        If cnt > 999 Then
                            Exit Do '-- MaxArraySize.
                        Else
                            cnt = cnt + 1

                            ' Every one of the 54 header slots is written again for each row, in
                            ' one branch or the other, so no value carries over from the previous
                            ' product.
                            headers(0) = cnt
                            headers(1) = Trim(rsProdDet.Fields("Part").Value & "")
                            headers(2) = Trim(rsProdDet.Fields("OEM").Value & "")
                            ' Only the free-text columns go through fnPad; the part and reference
                            ' columns are trimmed instead.
                            headers(3) = fnPad(rsProdDet.Fields("Descr").Value & "")
                            headers(4) = fnPad(rsProdDet.Fields("GrpCode").Value & "")
                            headers(5) = fnPad(rsProdDet.Fields("PrefSupp").Value & "")
                            headers(6) = fnPad(rsProdDet.Fields("Location").Value & "")
                            headers(7) = Format(Val(rsProdDet.Fields("InStkQty").Value & ""), "#####0")
                            ' Available stock is stock less customer and job-card orders, so 20 -
                            ' 5 - 3 gives 12; "#####0" prints it as a whole number.
                            headers(8) = Format(Val(rsProdDet.Fields("InStkQty").Value & "") - Val(rsProdDet.Fields("CustOrdQty").Value & "") - Val(rsProdDet.Fields("JCOrdQty").Value & ""), "#####0")

                            ' For a specific area, the local columns come from the area's ProdCsgn
                            ' row; otherwise they repeat the product-wide figures.
                            If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                                rsX.Seek("=", rsProdDet.Fields("Part").Value & "", WHArea)
                                If Not rsX.NoMatch Then
                                    headers(9) = Format(Val(rsX.Fields("Instkqty").Value & ""), "#####0")
                                    headers(10) = Format(Val(rsX.Fields("Instkqty").Value & "") - Val(rsX.Fields("CustOrdQty").Value & "") - Val(rsX.Fields("JCOrdQty").Value & ""), "#####0")

                                    headers(17) = Val(rsX.Fields("MinLvlQty").Value & "")
                                    headers(18) = Val(rsX.Fields("MaxLvlQty").Value & "")
                                    headers(19) = Val(rsX.Fields("SuppOrdQty").Value & "")
                                    headers(20) = Val(rsX.Fields("CustOrdQty").Value & "")
                                    headers(21) = Val(rsX.Fields("BkOrdQty").Value & "")
                                    ' Sales, usage and average-sale figures use "#####.#0", which
                                    ' always prints two decimals.
                                    headers(33) = Format(Val(rsX.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                    headers(34) = Format(Val(rsX.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                    headers(35) = Format(Val(rsX.Fields("SalQtyLY").Value & ""), "#####.#0")
                                    headers(49) = Format(Val(rsX.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                    headers(50) = Format(Val(rsX.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                    headers(51) = Format(Val(rsX.Fields("UseQtyLY").Value & ""), "#####.#0")

                                    headers(36) = Format(Val(rsX.Fields("AveSale").Value & ""), "#####.#0")
                                Else
                                    ' With no area row, the local stock, level, order, sales and
                                    ' usage columns are shown as zero.
                                    headers(9) = 0
                                    headers(10) = 0
                                    headers(17) = 0
                                    headers(18) = 0
                                    headers(19) = 0
                                    headers(20) = 0
                                    headers(21) = 0
                                    headers(33) = 0
                                    headers(34) = 0
                                    headers(35) = 0
                                    headers(36) = 0
                                    headers(49) = 0
                                    headers(50) = 0
                                    headers(51) = 0
                                End If
                            Else
                                headers(9) = Format(Val(rsProdDet.Fields("InStkQty").Value & ""), "#####0")
                                headers(10) = Format(Val(rsProdDet.Fields("InStkQty").Value & "") - Val(rsProdDet.Fields("CustOrdQty").Value & "") - Val(rsProdDet.Fields("JCOrdQty").Value & ""), "#####0")

                                headers(17) = Val(rsProdDet.Fields("MinLvlQty").Value & "")
                                headers(18) = Val(rsProdDet.Fields("MaxLvlQty").Value & "")
                                headers(19) = Val(rsProdDet.Fields("SuppOrdQty").Value & "")       'On order qty based on PO QtyLeft
                                headers(20) = Val(rsProdDet.Fields("CustOrdQty").Value & "")
                                headers(21) = Val(rsProdDet.Fields("BkOrdQty").Value & "")
                                headers(33) = Format(Val(rsProdDet.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                headers(34) = Format(Val(rsProdDet.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                headers(35) = Format(Val(rsProdDet.Fields("SalQtyLY").Value & ""), "#####.#0")
                                headers(49) = Format(Val(rsProdDet.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                headers(50) = Format(Val(rsProdDet.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                headers(51) = Format(Val(rsProdDet.Fields("UseQtyLY").Value & ""), "#####.#0")

                                headers(36) = Format(Val(rsProdDet.Fields("AveSale").Value & ""), "#####.#0")
                            End If

                            headers(11) = rsProdDet.Fields("Weight").Value & ""
                            headers(12) = rsProdDet.Fields("PackSize").Value & ""
                            headers(13) = rsProdDet.Fields("Volume").Value & ""

                            ' The picture column is filled only when a JPEG named after the
                            ' trimmed part number exists in the pics folder.
                            If File.Exists(strPath + Trim(rsProdDet.Fields("Part").Value & "") + ".jpg") Then
                                headers(14) = Trim(rsProdDet.Fields("Part").Value & "") + ".jpg"
                            Else
                                headers(14) = ""
                            End If

                            headers(15) = Trim(rsProdDet.Fields("Notes").Value & "")
                            headers(16) = Trim(rsProdDet.Fields("Markup").Value & "")


                            headers(52) = rsProdDet.Fields("FixPrice").Value

                            headers(22) = Val(rsProdDet.Fields("Price1").Value & "")
                            headers(23) = Val(rsProdDet.Fields("Price2").Value & "")
                            headers(24) = Val(rsProdDet.Fields("Price3").Value & "")
                            headers(25) = Val(rsProdDet.Fields("Price4").Value & "")
                            headers(26) = Val(rsProdDet.Fields("Price5").Value & "")
                            headers(27) = Val(rsProdDet.Fields("Price6").Value & "")

                            headers(28) = Val(rsProdDet.Fields("AveCost").Value & "")
                            headers(29) = Val(rsProdDet.Fields("LastCost").Value & "")
                            headers(30) = Val(rsProdDet.Fields("CurrCost").Value & "")

                            headers(31) = rsProdDet.Fields("TaxCode").Value & ""
                            headers(32) = rsProdDet.Fields("PriceLvl").Value & ""

                            headers(37) = rsProdDet.Fields("LPurDate").Value & ""

                            ' The supplier part number, FOB and cost come from ProdAlt for the
                            ' selected supplier; without a match the product's own part number
                            ' stands in, and the cost columns are blank.
                            rsY.Seek("=", Trim(rsProdDet.Fields("Part").Value & ""), tmpDefault)
                            If Not rsY.NoMatch Then
                                headers(38) = Trim(rsY.Fields("SuppPart").Value & "")
                                headers(39) = Val(rsY.Fields("SuppFOB").Value & "")
                                headers(40) = Val(rsY.Fields("SuppCost").Value & "")
                            Else
                                headers(38) = Trim(rsProdDet.Fields("Part").Value & "")
                                headers(39) = ""
                                headers(40) = ""
                            End If

                            headers(41) = Trim(rsProdDet.Fields("UnitQty").Value & "")
                            ' The order quantity column carries the figure computed above for this
                            ' product.
                            headers(42) = QOHQty
                            headers(43) = Val(rsProdDet.Fields("UID").Value & "")
                            headers(44) = Trim(rsProdDet.Fields("Barcode").Value & "")
                            headers(45) = Trim(rsProdDet.Fields("SubGroup").Value & "")
                            headers(48) = Trim(rsProdDet.Fields("Deposit").Value & "")
                            headers(53) = Trim(rsProdDet.Fields("Duty").Value & "")
                            ' The area quantity and area detail columns come from the current
                            ' product and the ProdCsgn recordset.
                            headers(46) = createAreaQty(WHArea, rsProdDet, rsX)
                            headers(47) = createAreaDetails(WHArea, rsProdDet, rsX)
                            ' A row is stored at index cnt, so the data rows start at 1 and follow
                            ' the header row.
                            rows(cnt) = String.Join("~_", headers)
                        End If
                    End If
                    rsProdDet.MoveNext()
                Loop
            End If
            oTimer.Stop()
            ' Trimming to cnt keeps only the filled rows; with no matching products the result is
            ' just the header row.
            ReDim Preserve rows(cnt)
            DBR = String.Join("~|", rows)
            ' The normal path closes every recordset and then the database before it returns.
            rs.Close()
            rsPI.Close()
            rsBi.Close()
            rsX.Close()
            rsY.Close()
            rsProdDet.Close()
            db.Close()
            Return DBR
        Catch ex As Exception
            ' The error is logged under the class and method name, and the caller gets the message
            ' prefixed with "!".
            LogError(Me.GetType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' Closing the database also closes any recordsets still open on it.
            closeDB(db)
            Return "!" & ex.Message
        End Try
    End Function

End Class
