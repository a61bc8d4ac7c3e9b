' Builds a reorder suggestion for one supplier from the Access stock database and returns it as a
' single text block. The method opens PBS.Mdb read-only through DAO and selects the supplier's
' products using filters read from orderO with getO. For each product it works out how far the
' stock position falls below a minimum or maximum level, using either product totals or one
' warehouse area's ProdCsgn row. Each product with a positive order quantity becomes a "~_"-joined
' line of 54 fields, placed after a header line of field names, with at most 1000 lines. Lines are
' joined with "~|", and any failure comes back as text starting with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms
Imports System.IO
Imports System.Reflection
Imports GemBox.Spreadsheet

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Area mode applies when WHArea is anything other than empty, "CONSOLIDATED" or "ALL" in any
    ''' case. In area mode, stock, levels and open orders come from that area's ProdCsgn row instead
    ''' of the Product totals.
    ''' </summary>
    Private Function GenerateMinMaxOrder(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim returnstr As String = ""
        ' Declared before Try so the catch block can still pass it to closeDB when a failure
        ' happens after the database is opened.
        Dim PBS1DB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' The lock check gets the raw DBLocation, before the path rules below are applied. A
            ' result starting with "!" is returned unchanged, which matches the error prefix the
            ' catch block uses.
            Dim LockedStatus = getLockStatus(DBLocation, "READ", "")
            If Mid(LockedStatus, 1, 1) = "!" Then Return LockedStatus 'if it is locked then return the lock message
            Dim ProductPicDir As String = AppDomain.CurrentDomain.BaseDirectory & "pics\"
            ' Path rules: "." means the application base directory, and "./x/y" means x\y under
            ' it.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            ' Example: "./data/shop" keeps "data/shop" from the third character on, appends it to
            ' the base directory and turns the slashes into backslashes.
            If Left(DBLocation, 2) = "./" Then DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2) : DBLocation = DBLocation.Replace("/", "\")
            ' A bare name with no backslash becomes a path by turning dots into backslashes.
            ' Example: "srv.data" becomes "srv\data", while "data" has no dot and becomes "\data".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            ' An empty location falls back to c:\pbsvb, and the next step makes sure every
            ' location ends with a backslash.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Microsoft.VisualBasic.Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            Dim OpenString As String = DBLocation & "\PBS.Mdb"
            ' Opened shared (Options False) and read-only, with the password passed in the connect
            ' string.
            PBS1DB = Me.DBEngine.OpenDatabase(OpenString, False, True, ";pwd=" & dbPwd)

            Dim setupRst As Microsoft.Office.Interop.Access.Dao.Recordset = PBS1DB.OpenRecordset("Info")
            Dim PBSRst As Microsoft.Office.Interop.Access.Dao.Recordset = PBS1DB.OpenRecordset("PBSInfo")
            Dim BusRst As Microsoft.Office.Interop.Access.Dao.Recordset = PBS1DB.OpenRecordset("BusInfo")
            Dim Prodcsgn As Microsoft.Office.Interop.Access.Dao.Recordset = PBS1DB.OpenRecordset("ProdCsgn")
            ' The Seek calls below pass the part and then the area, and these are matched against
            ' this index's fields in that order.
            Prodcsgn.Index = "Part"
            Dim Prodalt As Microsoft.Office.Interop.Access.Dao.Recordset = PBS1DB.OpenRecordset("ProdAlt")
            ' The Seek below passes the part and then the supplier code, matched against this
            ' index's fields in that order.
            Prodalt.Index = "ProdSupp"
            'ini response data
            Dim response(1000) As Object
            ' One 54-slot array (0 to 53) first holds the header of field names and is then reused
            ' as the buffer for every product line. Each line rewrites all 54 slots, so no value
            ' carries over from one product to the next.
            Dim outputObjectNames(53) As Object
            outputObjectNames(0) = "recordcount"
            outputObjectNames(1) = "part"
            outputObjectNames(2) = "refpart"
            outputObjectNames(3) = "descr"
            outputObjectNames(4) = "grpcode"
            outputObjectNames(5) = "prefsupp"
            outputObjectNames(6) = "location"
            outputObjectNames(7) = "instkqty"
            outputObjectNames(8) = "available"
            outputObjectNames(9) = "localinstkqty"
            outputObjectNames(10) = "localavailable"
            outputObjectNames(11) = "weight"
            outputObjectNames(12) = "packsize"
            outputObjectNames(13) = "volume"
            outputObjectNames(14) = "picturefile"
            outputObjectNames(15) = "notes"
            outputObjectNames(16) = "markup"
            outputObjectNames(17) = "minlvlqty"
            outputObjectNames(18) = "maxlvlqty"
            outputObjectNames(19) = "suppordqty"
            outputObjectNames(20) = "custordqty"
            outputObjectNames(21) = "bkordqty"
            outputObjectNames(22) = "price1"
            outputObjectNames(23) = "price2"
            outputObjectNames(24) = "price3"
            outputObjectNames(25) = "price4"
            outputObjectNames(26) = "price5"
            outputObjectNames(27) = "price6"
            outputObjectNames(28) = "avecost"
            outputObjectNames(29) = "lastcost"
            outputObjectNames(30) = "currcost"
            outputObjectNames(31) = "taxcode"
            outputObjectNames(32) = "pricelvl"
            outputObjectNames(33) = "salqtymtd"
            outputObjectNames(34) = "salqtyytd"
            outputObjectNames(35) = "salqtyly"
            outputObjectNames(36) = "avesale"
            outputObjectNames(37) = "lpurdate"
            outputObjectNames(38) = "supppart"
            outputObjectNames(39) = "suppfob"
            outputObjectNames(40) = "suppcost"
            outputObjectNames(41) = "unitqty"
            outputObjectNames(42) = "orderqty"
            outputObjectNames(43) = "uid"
            outputObjectNames(44) = "barcode"
            outputObjectNames(45) = "subgroup"
            outputObjectNames(46) = "areaqtyavailable"
            outputObjectNames(47) = "areadetails"
            outputObjectNames(48) = "deposit"
            outputObjectNames(49) = "useqtymtd"
            outputObjectNames(50) = "useqtyytd"
            outputObjectNames(51) = "useqtyly"
            outputObjectNames(52) = "fixprice"
            outputObjectNames(53) = "duty"

            ' Slot 0 of response holds the header. The array has 1001 slots, so slots 1 to 1000
            ' can take at most 1000 order lines, which is where the cap below comes from.
            response(0) = String.Join("~_", outputObjectNames)

            Dim SupplierCode As String = ""
            ' SupplierCode is passed raw to the ProdAlt Seek and is quote-doubled only where it
            ' goes into SQL string literals.
            SupplierCode = getO(orderO, 1, "SuppCode")
            Dim sqlStr As String = ""

            ' Products are matched on PrefSupp, or on PrefSupp2 when SecondarySupplier is set.
            If fnTrue(getO(orderO, 1, "SecondarySupplier")) = False Then
                sqlStr = "Select * from Product where PrefSupp='" & Replace(SupplierCode, "'", "''") & "'"
            Else
                sqlStr = "Select * from Product where PrefSupp2='" & Replace(SupplierCode, "'", "''") & "'"
            End If

            ' A filter with a blank value is skipped. Otherwise its matching Exclude option
            ' switches the test from = to <>.
            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                If fnTrue(getO(orderO, 1, "ExcludeGrpCode")) = False Then
                    sqlStr &= " and GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    sqlStr &= " and GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If
            If fnTrue(getO(orderO, 1, "ExcludeZZ")) = True Then
                ' Rows with a null grpcode are kept by the isnull test, because a null compared
                ' with 'ZZ' does not evaluate as true.
                sqlStr &= " and (grpcode <>'ZZ' or isnull(grpcode)=true) "
            End If

            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                If fnTrue(getO(orderO, 1, "ExcludeSubGroup")) = False Then
                    sqlStr &= " and SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    sqlStr &= " and SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If
            If Trim(getO(orderO, 1, "Brand")) > "" Then
                sqlStr &= " and Brand = '" & Replace(Trim(getO(orderO, 1, "Brand")), "'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "Category")) > "" Then
                If fnTrue(getO(orderO, 1, "ExcludeCategory")) = False Then
                    sqlStr &= " and Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    sqlStr &= " and Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If

            If Trim(getO(orderO, 1, "Location")) > "" Then
                If Trim(getO(orderO, 1, "ToLocation")) = "" Then
                    sqlStr &= " and Location = '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                Else
                    ' Location and ToLocation together form an inclusive range compared as text,
                    ' so "A10" sorts before "A9".
                    sqlStr &= " and Location >= '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                    sqlStr &= " and Location <= '" & Replace(Trim(getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                End If
            End If
            If fnTrue(getO(orderO, 1, "ActiveOnly")) = True Then sqlStr &= " and active = true  "

            If fnTrue(getO(orderO, 1, "Air")) = True Then sqlStr &= " and Air = true  "
            If fnTrue(getO(orderO, 1, "Sea")) = True Then sqlStr &= " and Sea = true  "
            ' Ordering by Part makes the lines come out in part order, so when the 1000-line cap
            ' is hit it keeps the lowest part numbers.
            sqlStr &= " Order by Part"

            sqlStr = setDBOpenString(sqlStr, DBLocation)

            Dim Product As Microsoft.Office.Interop.Access.Dao.Recordset = PBS1DB.OpenRecordset(sqlStr)
            ' For each product: instk is stock, minlvl and maxlvl are the levels, LoOrdQty is
            ' customer plus job card orders, Spart is back orders, Spartrecq is supplier orders,
            ' and qty is the resulting order quantity.
            Dim instk, minlvl, maxlvl, Spartrecq, Spart, qty, LoOrdQty As Double
            Dim cnt As Integer = 0
            Dim sw3 As New Stopwatch

            sw3.Start()
            ' In DAO, RecordCount before MoveLast counts only the rows visited so far. The header
            ' is set here and corrected after MoveLast; for an empty result it stays 0.
            outputObjectNames(0) = Product.RecordCount
            response(0) = String.Join("~_", outputObjectNames)

            If Product.RecordCount > 0 Then
                ' MoveLast makes DAO count every row, and MoveFirst then returns to the start for
                ' the scan.
                Product.MoveLast(0)
                outputObjectNames(0) = Product.RecordCount
                response(0) = String.Join("~_", outputObjectNames)
                Product.MoveFirst()
                While Not Product.EOF = True
                    ' qty restarts at 0, so a product that meets no rule writes no line.
                    qty = 0
                    If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
                        instk = Val(Product.Fields("InStkQty").Value & "")
                        minlvl = Val(Product.Fields("MinLvlQty").Value & "")
                        maxlvl = Val(Product.Fields("MaxLvlQty").Value & "")
                        ' Job card orders are added into customer orders, so both follow the
                        ' AdjustCO option.
                        LoOrdQty = Val(Product.Fields("CustOrdQty").Value & "") + Val(Product.Fields("JCOrdQty").Value & "")
                        Spart = Val(Product.Fields("BkOrdQty").Value & "")

                        Spartrecq = Val(Product.Fields("SuppOrdQty").Value & "")
                    Else
                        ' In area mode this finds the ProdCsgn row for this part and area. With no
                        ' row every figure is 0, so the product can only be ordered when
                        ' AllCsgnAreas brings in a negative product total.
                        Prodcsgn.Seek("=", Trim(Product.Fields("Part").Value & ""), WHArea)
                        If Prodcsgn.NoMatch = False Then
                            instk = Val(Prodcsgn.Fields("InStkQty").Value & "")
                            minlvl = Val(Prodcsgn.Fields("MinLvlQty").Value & "")
                            maxlvl = Val(Prodcsgn.Fields("MaxLvlQty").Value & "")
                            LoOrdQty = Val(Prodcsgn.Fields("CustOrdQty").Value & "") + Val(Prodcsgn.Fields("JCOrdQty").Value & "")
                            Spart = Val(Prodcsgn.Fields("BkOrdQty").Value & "")
                            Spartrecq = Val(Prodcsgn.Fields("SuppOrdQty").Value & "")
                        Else
                            instk = 0
                            minlvl = 0
                            maxlvl = 0
                            LoOrdQty = 0
                            Spart = 0
                            Spartrecq = 0
                        End If
                    End If

                    ' Negative open quantities always count as 0. Back, customer and supplier
                    ' orders count only when their Adjust option is set.
                    If Spart < 0 Or fnTrue(getO(orderO, 1, "AdjustBO")) = False Then Spart = 0
                    If LoOrdQty < 0 Or fnTrue(getO(orderO, 1, "AdjustCO")) = False Then LoOrdQty = 0
                    If Spartrecq < 0 Or fnTrue(getO(orderO, 1, "AdjustSO")) = False Then Spartrecq = 0
                    ' Negative stock is kept only when AdjustNegStk is set; otherwise it becomes
                    ' 0.
                    If instk < 0 Then If fnTrue(getO(orderO, 1, "AdjustNegStk")) = False Then instk = 0
                    ' AllCsgnAreas replaces stock with the product total even in area mode. This
                    ' happens after the negative-stock rule, so the value can be negative again.
                    If fnTrue(getO(orderO, 1, "AllCsgnAreas")) = True Then
                        instk = Val(Product.Fields("InStkQty").Value & "")
                    End If

                    ' With BelowEqualMinLvl set, the trigger becomes instk < required + 1, so
                    ' stock equal to the requirement counts. Example: min 10, no open orders and
                    ' stock 10 gives 10 < 11, which triggers. UpToMin then gives 10 - 10 = 0 and
                    ' no line, while UpToMax with max 20 gives 10.
                    Dim BelowEqMin As Single = 0
                    If fnTrue(getO(orderO, 1, "BelowEqualMinLvl")) = True Then
                        BelowEqMin = 1
                    Else
                        BelowEqMin = 0
                    End If
                    ' Type 1 triggers on minlvl and type 2 on maxlvl. Any other GenerateType
                    ' leaves qty at 0.
                    If fnVal(getO(orderO, 1, "GenerateType")) = 1 Then
                        ' In VB, And binds tighter than Or, so negative stock triggers on its own
                        ' even when the levels are 0. The trigger ignores supplier orders but qty
                        ' subtracts them, so stock already on order can give qty <= 0 and drop the
                        ' line.
                        If minlvl + LoOrdQty + Spart > 0 And instk < minlvl + LoOrdQty + Spart + BelowEqMin Or instk < 0 Then
                            If fnTrue(getO(orderO, 1, "UpToMin")) = True Then
                                ' Example: stock 4, supplier orders 2 with AdjustSO, min 10, max
                                ' 20 and no other orders. The trigger is 4 < 11, UpToMin gives 10
                                ' - (4 + 2) = 4 and UpToMax gives 20 - 6 = 14. If both options are
                                ' set, UpToMax is applied last and wins.
                                qty = minlvl - (instk - LoOrdQty - Spart + Spartrecq)
                            End If
                            If fnTrue(getO(orderO, 1, "UpToMax")) = True Then
                                qty = maxlvl - (instk - LoOrdQty - Spart + Spartrecq)
                            End If
                        End If
                    End If
                    If fnVal(getO(orderO, 1, "GenerateType")) = 2 Then
                        ' Type 2 compares against maxlvl, so stock between min and max still
                        ' triggers. With UpToMin, stock at or above min then gives qty <= 0, and
                        ' the line is dropped.
                        If maxlvl + LoOrdQty + Spart > 0 And instk < maxlvl + LoOrdQty + Spart + BelowEqMin Or instk < 0 Then
                            If fnTrue(getO(orderO, 1, "UpToMin")) = True Then
                                qty = minlvl - (instk - LoOrdQty - Spart + Spartrecq)
                            End If
                            If fnTrue(getO(orderO, 1, "UpToMax")) = True Then
                                qty = maxlvl - (instk - LoOrdQty - Spart + Spartrecq)
                            End If
                        End If
                    End If

                    ' OnlyMinLvl drops products with no minimum level, whichever type produced the
                    ' quantity.
                    If fnTrue(getO(orderO, 1, "OnlyMinLvl")) = True And minlvl = 0 Then qty = 0
                    If qty > 0 Then


                        ' Once 1000 lines are filled, the next qualifying product jumps to exit1
                        ' and ends the scan, so later parts are never checked.
                        If cnt > 999 Then GoTo exit1
                        cnt = cnt + 1

                        ' Slot 0 now holds the line number rather than the record count.
                        outputObjectNames(0) = cnt
                        outputObjectNames(1) = Trim(Product.Fields("Part").Value & "")
                        outputObjectNames(2) = Trim(Product.Fields("OEM").Value & "")
                        outputObjectNames(3) = fnPad(Product.Fields("Descr").Value & "")
                        outputObjectNames(4) = fnPad(Product.Fields("GrpCode").Value & "")
                        outputObjectNames(5) = fnPad(Product.Fields("PrefSupp").Value & "")
                        outputObjectNames(6) = fnPad(Product.Fields("Location").Value & "")
                        ' Stock and available (stock minus customer and job card orders) always
                        ' come from Product totals. Slots 9 and 10 carry the area's figures in
                        ' area mode.
                        outputObjectNames(7) = Format(Val(Product.Fields("InStkQty").Value & ""), "#####0")
                        outputObjectNames(8) = Format(Val(Product.Fields("InStkQty").Value & "") - Val(Product.Fields("CustOrdQty").Value & "") - Val(Product.Fields("JCOrdQty").Value & ""), "#####0")
                        If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                            ' Seeks again for this area's own figures. With no area row, all of
                            ' these fields are set to 0.
                            Prodcsgn.Seek("=", Product.Fields("Part").Value & "", WHArea)
                            If Prodcsgn.NoMatch = False Then
                                outputObjectNames(9) = Format(Val(Prodcsgn.Fields("Instkqty").Value & ""), "#####0")
                                outputObjectNames(10) = Format(Val(Prodcsgn.Fields("Instkqty").Value & "") - Val(Prodcsgn.Fields("CustOrdQty").Value & "") - Val(Prodcsgn.Fields("JCOrdQty").Value & ""), "#####0")
                                outputObjectNames(17) = Val(Prodcsgn.Fields("MinLvlQty").Value & "")
                                outputObjectNames(18) = Val(Prodcsgn.Fields("MaxLvlQty").Value & "")
                                outputObjectNames(19) = Val(Prodcsgn.Fields("SuppOrdQty").Value & "")
                                outputObjectNames(20) = Val(Prodcsgn.Fields("CustOrdQty").Value & "")
                                outputObjectNames(21) = Val(Prodcsgn.Fields("BkOrdQty").Value & "")
                                outputObjectNames(33) = Format(Val(Prodcsgn.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                outputObjectNames(34) = Format(Val(Prodcsgn.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                outputObjectNames(35) = Format(Val(Prodcsgn.Fields("SalQtyLY").Value & ""), "#####.#0")
                                outputObjectNames(49) = Format(Val(Prodcsgn.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                outputObjectNames(50) = Format(Val(Prodcsgn.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                outputObjectNames(51) = Format(Val(Prodcsgn.Fields("UseQtyLY").Value & ""), "#####.#0")
                                outputObjectNames(36) = Format(Val(Prodcsgn.Fields("AveSale").Value & ""), "#####.#0")
                            Else
                                outputObjectNames(9) = 0
                                outputObjectNames(10) = 0
                                outputObjectNames(17) = 0
                                outputObjectNames(18) = 0
                                outputObjectNames(19) = 0
                                outputObjectNames(20) = 0
                                outputObjectNames(21) = 0
                                outputObjectNames(33) = 0
                                outputObjectNames(34) = 0
                                outputObjectNames(35) = 0
                                outputObjectNames(49) = 0
                                outputObjectNames(50) = 0
                                outputObjectNames(51) = 0
                                outputObjectNames(36) = 0
                            End If
                        Else
                            ' Outside area mode, the local slots repeat the Product totals.
                            outputObjectNames(9) = Format(Val(Product.Fields("InStkQty").Value & ""), "#####0")
                            outputObjectNames(10) = Format(Val(Product.Fields("InStkQty").Value & "") - Val(Product.Fields("CustOrdQty").Value & "") - Val(Product.Fields("JCOrdQty").Value & ""), "#####0")
                            outputObjectNames(17) = Val(Product.Fields("MinLvlQty").Value & "")
                            outputObjectNames(18) = Val(Product.Fields("MaxLvlQty").Value & "")
                            outputObjectNames(19) = Val(Product.Fields("SuppOrdQty").Value & "")
                            outputObjectNames(20) = Val(Product.Fields("CustOrdQty").Value & "")
                            outputObjectNames(21) = Val(Product.Fields("BkOrdQty").Value & "")
                            outputObjectNames(33) = Format(Val(Product.Fields("SalQtyMtd").Value & ""), "#####.#0")
                            outputObjectNames(34) = Format(Val(Product.Fields("SalQtyYtd").Value & ""), "#####.#0")
                            outputObjectNames(35) = Format(Val(Product.Fields("SalQtyLY").Value & ""), "#####.#0")
                            outputObjectNames(49) = Format(Val(Product.Fields("UseQtyMtd").Value & ""), "#####.#0")
                            outputObjectNames(50) = Format(Val(Product.Fields("UseQtyYtd").Value & ""), "#####.#0")
                            outputObjectNames(51) = Format(Val(Product.Fields("UseQtyLY").Value & ""), "#####.#0")
                            outputObjectNames(36) = Format(Val(Product.Fields("AveSale").Value & ""), "#####.#0")
                        End If
                        outputObjectNames(11) = Product.Fields("Weight").Value & ""
                        outputObjectNames(12) = Product.Fields("PackSize").Value & ""
                        outputObjectNames(13) = Product.Fields("Volume").Value & ""
                        ' Only the file name is sent, and only when "<Part>.jpg" exists in the
                        ' pics folder.
                        If File.Exists(ProductPicDir & Trim(Product.Fields("Part").Value & "") & ".jpg") = True Then

                            outputObjectNames(14) = Trim(Product.Fields("Part").Value & "") & ".jpg"
                        Else
                            outputObjectNames(14) = ""
                        End If
                        outputObjectNames(15) = Trim(Product.Fields("Notes").Value & "")
                        outputObjectNames(16) = Trim(Product.Fields("Markup").Value & "")
                        outputObjectNames(52) = Product.Fields("FixPrice").Value
                        outputObjectNames(22) = Val(Product.Fields("Price1").Value & "")
                        outputObjectNames(23) = Val(Product.Fields("Price2").Value & "")
                        outputObjectNames(24) = Val(Product.Fields("Price3").Value & "")
                        outputObjectNames(25) = Val(Product.Fields("Price4").Value & "")
                        outputObjectNames(26) = Val(Product.Fields("Price5").Value & "")
                        outputObjectNames(27) = Val(Product.Fields("Price6").Value & "")
                        outputObjectNames(28) = Val(Product.Fields("AveCost").Value & "")
                        outputObjectNames(29) = Val(Product.Fields("LastCost").Value & "")
                        outputObjectNames(30) = Val(Product.Fields("CurrCost").Value & "")
                        outputObjectNames(31) = Product.Fields("TaxCode").Value & ""
                        outputObjectNames(32) = Product.Fields("PriceLvl").Value & ""
                        outputObjectNames(37) = Product.Fields("LPurDate").Value & ""

                        ' ProdAlt is looked up by part and the raw supplier code. With no row, the
                        ' supplier part falls back to the product's own part, and FOB and cost are
                        ' left blank.
                        Prodalt.Seek("=", Trim(Product.Fields("Part").Value & ""), SupplierCode)
                        If Not Prodalt.NoMatch Then
                            outputObjectNames(38) = Trim(Prodalt.Fields("SuppPart").Value & "")
                            outputObjectNames(39) = Val(Prodalt.Fields("SuppFOB").Value & "")
                            outputObjectNames(40) = Val(Prodalt.Fields("SuppCost").Value & "")
                        Else
                            outputObjectNames(38) = Trim(Product.Fields("Part").Value & "")
                            outputObjectNames(39) = ""
                            outputObjectNames(40) = ""

                        End If
                        outputObjectNames(41) = Trim(Product.Fields("UnitQty").Value & "")
                        ' This is the quantity computed above, after the Adjust options, the
                        ' GenerateType rules and OnlyMinLvl.
                        outputObjectNames(42) = qty
                        outputObjectNames(43) = Val(Product.Fields("UID").Value & "")
                        outputObjectNames(44) = Trim(Product.Fields("Barcode").Value & "")
                        outputObjectNames(45) = Trim(Product.Fields("SubGroup").Value & "")
                        outputObjectNames(48) = Trim(Product.Fields("Deposit").Value & "")
                        outputObjectNames(53) = Trim(Product.Fields("Duty").Value & "")
                        ' Both area fields are built while Product is still on this part, and they
                        ' are given the area, the Product record and the ProdCsgn recordset.
                        outputObjectNames(46) = createAreaQty(WHArea, Product, Prodcsgn)
                        outputObjectNames(47) = createAreaDetails(WHArea, Product, Prodcsgn)
                        ' The line number cnt is also the response slot, so lines fill slots 1
                        ' upward with no gaps.
                        response(cnt) = String.Join("~_", outputObjectNames)
                    End If
                    Product.MoveNext()
                End While
            End If
' Reached both at the end of the scan and from the 1000-line cap.
exit1:
            sw3.Stop()
            ' Cuts response down to the header plus cnt lines, so the join adds no empty trailing
            ' items. With no lines, only the header remains.
            ReDim Preserve response(cnt)
            returnstr = String.Join("~|", response)
            ' The recordsets and the database are closed only on this path. On failure, the catch
            ' block closes the database through closeDB.
            setupRst.Close()
            PBSRst.Close()
            BusRst.Close()
            Prodcsgn.Close()
            Prodalt.Close()
            Product.Close()
            PBS1DB.Close()
            Return returnstr
        Catch ex As Exception

            ' Logs the class and method name with the message, then returns "!" plus the message,
            ' the same prefix the lock check uses.
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(PBS1DB)
            Return "!" & ex.Message
        End Try
    End Function

End Class
