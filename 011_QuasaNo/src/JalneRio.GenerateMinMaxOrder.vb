' Builds a proposed supplier order as delimited text. It selects one supplier's products from an
' Access database opened read-only and works out an order quantity for each from stock, min/max
' levels and optional order adjustments. It emits one row per product needing an order. Figures
' come from the Product row for a consolidated view, or from the ProdCsgn row for a named
' warehouse area. Each row is assembled in the reused hdrS buffer and joined with "~_" into s; s
' is then joined with "~|" into the result, whose first entry is the column header.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.OleDb

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns the header plus at most 1000 product rows, or text starting with "!" when the lock
    ''' check or any later step fails. The options in orderO are read through getO.
    ''' </summary>
    Private Function GenerateMinMaxOrder(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String

        Dim sRet As String = ""
        Dim ls As String
        Dim dbs As Database = Nothing
        Try
            ls = getLockStatus(DBLocation, "READ", "")
            If Mid(ls, 1, 1) = "!" Then
                Return ls
            End If

            ' Pictures are looked up in a pics folder under the application base directory, named
            ' after the part with a .jpg extension.
            Dim picPath As String
            picPath = AppDomain.CurrentDomain.BaseDirectory & "pics\"
            ' Path normalisation turns "." into the base directory and "./a/b" into the base
            ' directory plus "a\b". A name with no backslash has its dots turned into backslashes,
            ' or gains a leading backslash if it has no dot. An empty value falls back to the
            ' default, and a trailing backslash is ensured.
            If DBLocation = "." Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If
            ' The third argument opens the database read-only.
            dbs = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            Dim infoRs As Recordset
            Dim PBSInfoRs As Recordset
            Dim BusInfoRs As Recordset
            infoRs = dbs.OpenRecordset("Info")
            PBSInfoRs = dbs.OpenRecordset("PBSInfo")
            BusInfoRs = dbs.OpenRecordset("BusInfo")

            Dim productRs As Recordset
            ' ProdCsgn, indexed on Part, holds per-area figures and is sought with part and area.
            ' ProdAlt, indexed on ProdSupp, supplies the supplier's own part number and costs and
            ' is sought with part and supplier code. Both indexes must be set before Seek is used.
            productRs = dbs.OpenRecordset("ProdCsgn")
            productRs.Index = "Part"

            Dim supplierRs As Recordset
            supplierRs = dbs.OpenRecordset("ProdAlt")
            supplierRs.Index = "ProdSupp"

            ' hdrS has 54 slots, indexes 0 to 53, one per column. s has room for the header at 0
            ' plus 1000 data rows.
            Dim hdrS(53) As Object
            Dim s(1000) As Object

            ' These names fix the field order of every row. Adding a column means adding a name
            ' here and an assignment at the same index in the row loop.
            hdrS(0) = "recordcount"
            hdrS(1) = "part"
            hdrS(2) = "refpart"
            hdrS(3) = "descr"
            hdrS(4) = "grpcode"
            hdrS(5) = "prefsupp"
            hdrS(6) = "location"
            hdrS(7) = "instkqty"
            hdrS(8) = "available"

            hdrS(9) = "localinstkqty"
            hdrS(10) = "localavailable"
            hdrS(11) = "weight"
            hdrS(12) = "packsize"
            hdrS(13) = "volume"
            hdrS(14) = "picturefile"
            hdrS(15) = "notes"
            hdrS(16) = "markup"
            hdrS(17) = "minlvlqty"
            hdrS(18) = "maxlvlqty"

            hdrS(19) = "suppordqty"
            hdrS(20) = "custordqty"
            hdrS(21) = "bkordqty"
            hdrS(22) = "price1"
            hdrS(23) = "price2"
            hdrS(24) = "price3"
            hdrS(25) = "price4"
            hdrS(26) = "price5"
            hdrS(27) = "price6"
            hdrS(28) = "avecost"

            hdrS(29) = "lastcost"
            hdrS(30) = "currcost"
            hdrS(31) = "taxcode"
            hdrS(32) = "pricelvl"
            hdrS(33) = "salqtymtd"
            hdrS(34) = "salqtyytd"
            hdrS(35) = "salqtyly"
            hdrS(36) = "avesale"
            hdrS(37) = "lpurdate"
            hdrS(38) = "supppart"

            hdrS(39) = "suppfob"
            hdrS(40) = "suppcost"
            hdrS(41) = "unitqty"
            hdrS(42) = "orderqty"
            hdrS(43) = "uid"
            hdrS(44) = "barcode"
            hdrS(45) = "subgroup"
            hdrS(46) = "areaqtyavailable"
            hdrS(47) = "areadetails"
            hdrS(48) = "deposit"

            hdrS(49) = "useqtymtd"
            hdrS(50) = "useqtyytd"
            hdrS(51) = "useqtyly"
            hdrS(52) = "fixprice"
            hdrS(53) = "duty"

            ' The header is built before the query so that s(0) exists even when nothing matches.
            s(0) = String.Join("~_", hdrS)

            Dim supp, sSQL As String
            supp = ""
            supp = getO(orderO, 1, "SuppCode")

            sSQL = ""
            ' The supplier code is matched against PrefSupp, or against PrefSupp2 when
            ' SecondarySupplier is set. Single quotes are doubled in every user value spliced into
            ' the SQL.
            If Not fnTrue(getO(orderO, 1, "SecondarySupplier")) Then
                sSQL = "Select * from Product where PrefSupp='" & Replace(supp, "'", "''") & "'"
            Else
                sSQL = "Select * from Product where PrefSupp2='" & Replace(supp, "'", "''") & "'"
            End If

            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeGrpCode")) Then
                    sSQL = sSQL & " and GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    sSQL = sSQL & " and GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If
            ' Under SQL comparison rules a null GrpCode does not satisfy <> 'ZZ', so the isnull
            ' test keeps products that have no group code.
            If fnTrue(getO(orderO, 1, "ExcludeZZ")) Then
                sSQL = sSQL & " and (grpcode <>'ZZ' or isnull(grpcode)=true) "
            End If
            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeSubGroup")) Then
                    sSQL = sSQL & " and SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    sSQL = sSQL & " and SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If

            If Trim(getO(orderO, 1, "Brand")) > "" Then
                sSQL = sSQL & " and Brand = '" & Replace(Trim(getO(orderO, 1, "Brand")), "'", "''") & "'"
            End If

            If Trim(getO(orderO, 1, "Category")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeCategory")) Then
                    sSQL = sSQL & " and Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    sSQL = sSQL & " and Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If

            ' When ToLocation is given, Location becomes an inclusive text range. For example,
            ' "A1" to "B9" takes any location that sorts between them.
            If Trim(getO(orderO, 1, "Location")) > "" Then
                If Trim(getO(orderO, 1, "ToLocation")) = "" Then
                    sSQL = sSQL & " and Location = '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                Else
                    sSQL = sSQL & " and Location >= '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                    sSQL = sSQL & " and Location <= '" & Replace(Trim(getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                End If
            End If

            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then
                sSQL = sSQL & " and active = true  "
            End If

            If fnTrue(getO(orderO, 1, "Air")) Then
                sSQL = sSQL & " and Air = true  "
            End If

            If fnTrue(getO(orderO, 1, "Sea")) Then
                sSQL = sSQL & " and Sea = true  "
            End If

            sSQL = sSQL & " Order by Part"
            sSQL = setDBOpenString(sSQL, DBLocation)
            Dim productListRs As Recordset
            productListRs = dbs.OpenRecordset(sSQL)
            Dim inStk, minLvl, maxLvl, CustOrdQty, BkOrdQty, supOrdQty, qty As Double
            inStk = 0.0
            minLvl = 0.0
            maxLvl = 0.0
            CustOrdQty = 0.0
            BkOrdQty = 0.0
            qty = 0.0
            supOrdQty = 0.0
            Dim cnt As Integer
            cnt = 0
            Dim mybenchmark As New Stopwatch()
            mybenchmark.Start()
            ' The header's first field is replaced by the number of matching products. It is set
            ' again after MoveLast because DAO gives the full count only once the last record has
            ' been reached. This count can exceed the rows returned, since products with no
            ' quantity and products past the row cap are left out.
            hdrS(0) = productListRs.RecordCount
            s(0) = String.Join("~_", hdrS)
            If (productListRs.RecordCount > 0) Then
                productListRs.MoveLast(0)
                productListRs.MoveFirst()
                hdrS(0) = productListRs.RecordCount
                s(0) = String.Join("~_", hdrS)
                Do While Not productListRs.EOF
                    ' qty is reset for each product so that a quantity from the previous product
                    ' never carries over.
                    qty = 0.0
                    ' A blank, CONSOLIDATED or ALL area (case-insensitive) uses the Product
                    ' totals. Any other value uses that area's ProdCsgn row, with every figure
                    ' zero when the area has no row. In both cases JCOrdQty is added to customer
                    ' orders.
                    If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
                        inStk = Val(productListRs.Fields("InStkQty").Value & "")
                        minLvl = Val(productListRs.Fields("MinLvlQty").Value & "")
                        maxLvl = Val(productListRs.Fields("MaxLvlQty").Value & "")
                        CustOrdQty = Val(productListRs.Fields("CustOrdQty").Value & "") + Val(productListRs.Fields("JCOrdQty").Value & "")
                        BkOrdQty = Val(productListRs.Fields("BkOrdQty").Value & "")
                        supOrdQty = Val(productListRs.Fields("SuppOrdQty").Value & "")
                    Else
                        productRs.Seek("=", Trim(productListRs.Fields("Part").Value & ""), WHArea)
                        If Not productRs.NoMatch Then

                            inStk = Val(productRs.Fields("InStkQty").Value & "")
                            minLvl = Val(productRs.Fields("MinLvlQty").Value & "")
                            maxLvl = Val(productRs.Fields("MaxLvlQty").Value & "")
                            CustOrdQty = Val(productRs.Fields("CustOrdQty").Value & "") + Val(productRs.Fields("JCOrdQty").Value & "")
                            BkOrdQty = Val(productRs.Fields("BkOrdQty").Value & "")
                            supOrdQty = Val(productRs.Fields("SuppOrdQty").Value & "")
                        Else
                            inStk = 0.0
                            minLvl = 0.0
                            maxLvl = 0.0
                            CustOrdQty = 0.0
                            BkOrdQty = 0.0
                            supOrdQty = 0.0
                        End If
                    End If

                    ' Back, customer and supplier orders count only when their Adjust option is on
                    ' and the value is not negative; otherwise they are treated as zero. Negative
                    ' stock is kept only when AdjustNegStk is set, and is zeroed otherwise.
                    If BkOrdQty < 0.0 Or Not fnTrue(getO(orderO, 1, "AdjustBO")) Then
                        BkOrdQty = 0.0
                    End If

                    If CustOrdQty < 0.0 Or Not fnTrue(getO(orderO, 1, "AdjustCO")) Then
                        CustOrdQty = 0.0
                    End If

                    If supOrdQty < 0.0 Or Not fnTrue(getO(orderO, 1, "AdjustSO")) Then
                        supOrdQty = 0.0
                    End If

                    If inStk < 0.0 Then
                        If Not fnTrue(getO(orderO, 1, "AdjustNegStk")) Then
                            inStk = 0.0
                        End If
                    End If

                    ' AllCsgnAreas replaces the area stock with the Product total. Because this
                    ' happens after the negative-stock check, a negative total is kept as it is.
                    If fnTrue(getO(orderO, 1, "AllCsgnAreas")) Then
                        inStk = Val(productListRs.Fields("InStkQty").Value & "")
                    End If

                    ' belowMin raises the trigger by one so that stock equal to the level also
                    ' orders. With minLvl 5 and inStk 5, the test 5 < 5 fails but 5 < 6 passes.
                    Dim belowMin As Single = 0.0
                    If fnTrue(getO(orderO, 1, "BelowEqualMinLvl")) Then
                        belowMin = 1.0
                    Else
                        belowMin = 0.0
                    End If

                    ' GenerateType 1 triggers on the min level plus customer and back orders, and
                    ' GenerateType 2 triggers on the max level plus the same orders. Negative
                    ' stock, when it survives the earlier check, triggers in both. Any other
                    ' GenerateType leaves qty at 0, so no rows are produced.
                    If fnVal(getO(orderO, 1, "GenerateType")) = 1 Then

                        If ((minLvl + CustOrdQty + BkOrdQty) > 0 And inStk < minLvl + CustOrdQty + BkOrdQty + belowMin) Or inStk < 0 Then

                            ' The quantity fills up to the chosen level after netting stock,
                            ' customer and back orders, and stock already on order. If both
                            ' UpToMin and UpToMax are set, UpToMax wins because it is evaluated
                            ' last. Example: maxLvl 20, inStk 6, CustOrd 2, BkOrd 1, supOrd 4
                            ' gives 20 - (6 - 2 - 1 + 4) = 13.
                            If fnTrue(getO(orderO, 1, "UpToMin")) Then
                                qty = minLvl - (inStk - CustOrdQty - BkOrdQty + supOrdQty)
                            End If
                            If fnTrue(getO(orderO, 1, "UpToMax")) Then
                                qty = maxLvl - (inStk - CustOrdQty - BkOrdQty + supOrdQty)
                            End If

                        End If
                    End If


                    If fnVal(getO(orderO, 1, "GenerateType")) = 2 Then

                        If ((maxLvl + CustOrdQty + BkOrdQty) > 0 And inStk < maxLvl + CustOrdQty + BkOrdQty + belowMin) Or inStk < 0 Then

                            If fnTrue(getO(orderO, 1, "UpToMin")) Then
                                qty = minLvl - (inStk - CustOrdQty - BkOrdQty + supOrdQty)
                            End If
                            If fnTrue(getO(orderO, 1, "UpToMax")) Then
                                qty = maxLvl - (inStk - CustOrdQty - BkOrdQty + supOrdQty)
                            End If

                        End If
                    End If

                    ' With OnlyMinLvl, products whose min level for the chosen view is zero are
                    ' not ordered.
                    If fnTrue(getO(orderO, 1, "OnlyMinLvl")) And minLvl = 0 Then
                        qty = 0
                    End If

                    ' The trigger ignores supplier orders, but the quantity subtracts them. A
                    ' triggered product can therefore still end up with qty of zero or less, and
                    ' it is then left out.
                    If qty > 0.0 Then
                        ' cnt reaches at most 1000, filling s(1) to s(1000). The next qualifying
                        ' product jumps to endPart and the rest of the list is not read.
                        If cnt > 999 Then
                            GoTo endPart
                        End If
                        cnt = cnt + 1
                        ' In data rows, field 0 is the row's sequence number, not a count.
                        hdrS(0) = cnt
                        hdrS(1) = Trim(productListRs.Fields("Part").Value & "")
                        hdrS(2) = Trim(productListRs.Fields("OEM").Value & "")
                        hdrS(3) = fnPad(productListRs.Fields("Descr").Value & "")
                        hdrS(4) = fnPad(productListRs.Fields("GrpCode").Value & "")
                        hdrS(5) = fnPad(productListRs.Fields("PrefSupp").Value & "")
                        hdrS(6) = fnPad(productListRs.Fields("Location").Value & "")
                        ' Columns 7 and 8 always show the Product totals, where available means
                        ' stock less customer orders and JCOrdQty. "#####0" formats as a whole
                        ' number.
                        hdrS(7) = Format(Val(productListRs.Fields("InStkQty").Value & ""), "#####0")

                        hdrS(8) = Format(Val(productListRs.Fields("InStkQty").Value & "") - Val(productListRs.Fields("CustOrdQty").Value & "") - Val(productListRs.Fields("JCOrdQty").Value & ""), "#####0")

                        ' For a named area, columns 9, 10, 17 to 21, 33 to 36 and 49 to 51 come
                        ' from the area row, or are zeros when the area has no row. Otherwise they
                        ' come from the Product row. "#####.#0" formats with two decimals.
                        If Trim(WHArea) > "" And Not (UCase(Trim(WHArea)) = "CONSOLIDATED") And Not (UCase(Trim(WHArea)) = "ALL") Then
                            productRs.Seek("=", productListRs.Fields("Part").Value & "", WHArea)
                            If Not productRs.NoMatch Then
                                hdrS(9) = Format(Val(productRs.Fields("Instkqty").Value & ""), "#####0")
                                hdrS(10) = Format(Val(productRs.Fields("Instkqty").Value & "") - Val(productRs.Fields("CustOrdQty").Value & "") - Val(productRs.Fields("JCOrdQty").Value & ""), "#####0")
                                hdrS(17) = Val(productRs.Fields("MinLvlQty").Value & "")
                                hdrS(18) = Val(productRs.Fields("MaxLvlQty").Value & "")
                                hdrS(19) = Val(productRs.Fields("SuppOrdQty").Value & "")
                                hdrS(20) = Val(productRs.Fields("CustOrdQty").Value & "")
                                hdrS(21) = Val(productRs.Fields("BkOrdQty").Value & "")

                                hdrS(33) = Format(Val(productRs.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                hdrS(34) = Format(Val(productRs.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                hdrS(35) = Format(Val(productRs.Fields("SalQtyLY").Value & ""), "#####.#0")

                                hdrS(49) = Format(Val(productRs.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                hdrS(50) = Format(Val(productRs.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                hdrS(51) = Format(Val(productRs.Fields("UseQtyLY").Value & ""), "#####.#0")

                                hdrS(36) = Format(Val(productRs.Fields("AveSale").Value & ""), "#####.#0")
                            Else
                                hdrS(9) = 0
                                hdrS(10) = 0
                                hdrS(17) = 0
                                hdrS(18) = 0
                                hdrS(19) = 0
                                hdrS(20) = 0
                                hdrS(21) = 0
                                hdrS(33) = 0
                                hdrS(34) = 0
                                hdrS(35) = 0
                                hdrS(49) = 0
                                hdrS(50) = 0
                                hdrS(51) = 0
                                hdrS(36) = 0
                            End If
                        Else
                            hdrS(9) = Format(Val(productListRs.Fields("InStkQty").Value & ""), "#####0")

                            hdrS(10) = Format(Val(productListRs.Fields("InStkQty").Value & "") - Val(productListRs.Fields("CustOrdQty").Value & "") - Val(productListRs.Fields("JCOrdQty").Value & ""), "#####0")
                            hdrS(17) = Val(productListRs.Fields("MinLvlQty").Value & "")
                            hdrS(18) = Val(productListRs.Fields("MaxLvlQty").Value & "")
                            hdrS(19) = Val(productListRs.Fields("SuppOrdQty").Value & "")
                            hdrS(20) = Val(productListRs.Fields("CustOrdQty").Value & "")
                            hdrS(21) = Val(productListRs.Fields("BkOrdQty").Value & "")

                            hdrS(33) = Format(Val(productListRs.Fields("SalQtyMtd").Value & ""), "#####.#0")
                            hdrS(34) = Format(Val(productListRs.Fields("SalQtyYtd").Value & ""), "#####.#0")
                            hdrS(35) = Format(Val(productListRs.Fields("SalQtyLY").Value & ""), "#####.#0")

                            hdrS(49) = Format(Val(productListRs.Fields("UseQtyMtd").Value & ""), "#####.#0")
                            hdrS(50) = Format(Val(productListRs.Fields("UseQtyYtd").Value & ""), "#####.#0")
                            hdrS(51) = Format(Val(productListRs.Fields("UseQtyLY").Value & ""), "#####.#0")

                            hdrS(36) = Format(Val(productListRs.Fields("AveSale").Value & ""), "#####.#0")

                        End If

                        hdrS(11) = productListRs.Fields("Weight").Value & ""
                        hdrS(12) = productListRs.Fields("PackSize").Value & ""
                        hdrS(13) = productListRs.Fields("Volume").Value & ""

                        ' The picture column names the file only when it exists; otherwise it is
                        ' empty.
                        If File.Exists(picPath & Trim(productListRs.Fields("Part").Value & "") & ".jpg") Then
                            hdrS(14) = Trim(productListRs.Fields("Part").Value & "") & ".jpg"
                        Else
                            hdrS(14) = ""
                        End If

                        hdrS(15) = Trim(productListRs.Fields("Notes").Value & "")
                        hdrS(16) = Trim(productListRs.Fields("Markup").Value & "")
                        hdrS(52) = productListRs.Fields("FixPrice").Value

                        hdrS(22) = Val(productListRs.Fields("Price1").Value & "")
                        hdrS(23) = Val(productListRs.Fields("Price2").Value & "")
                        hdrS(24) = Val(productListRs.Fields("Price3").Value & "")
                        hdrS(25) = Val(productListRs.Fields("Price4").Value & "")
                        hdrS(26) = Val(productListRs.Fields("Price5").Value & "")
                        hdrS(27) = Val(productListRs.Fields("Price6").Value & "")
                        hdrS(28) = Val(productListRs.Fields("AveCost").Value & "")
                        hdrS(29) = Val(productListRs.Fields("LastCost").Value & "")
                        hdrS(30) = Val(productListRs.Fields("CurrCost").Value & "")
                        hdrS(31) = productListRs.Fields("TaxCode").Value & ""
                        hdrS(32) = productListRs.Fields("PriceLvl").Value & ""

                        hdrS(37) = productListRs.Fields("LPurDate").Value & ""

                        ' The supplier's part number and costs for supp come from ProdAlt. Without
                        ' a match, the product's own part number is used and both costs are left
                        ' blank.
                        supplierRs.Seek("=", Trim(productListRs.Fields("Part").Value & ""), supp)
                        If Not supplierRs.NoMatch Then
                            hdrS(38) = Trim(supplierRs.Fields("SuppPart").Value & "")
                            hdrS(39) = Val(supplierRs.Fields("SuppFOB").Value & "")
                            hdrS(40) = Val(supplierRs.Fields("SuppCost").Value & "")
                        Else
                            hdrS(38) = Trim(productListRs.Fields("Part").Value & "")
                            hdrS(39) = ""
                            hdrS(40) = ""
                        End If

                        hdrS(41) = Trim(productListRs.Fields("UnitQty").Value & "")

                        hdrS(42) = qty

                        hdrS(43) = Val(productListRs.Fields("UID").Value & "")
                        hdrS(44) = Trim(productListRs.Fields("Barcode").Value & "")
                        hdrS(45) = Trim(productListRs.Fields("SubGroup").Value & "")
                        hdrS(48) = Trim(productListRs.Fields("Deposit").Value & "")
                        hdrS(53) = Trim(productListRs.Fields("Duty").Value & "")

                        ' The area quantity and area detail columns come from createAreaQty and
                        ' createAreaDetails, each given the area and both recordsets.
                        hdrS(46) = createAreaQty(WHArea, productListRs, productRs)
                        hdrS(47) = createAreaDetails(WHArea, productListRs, productRs)

                        ' All 54 fields are assigned above for every row, so reusing hdrS leaves
                        ' nothing over from the previous row.
                        s(cnt) = String.Join("~_", hdrS)
                    End If

                    productListRs.MoveNext()
                Loop
endPart:
            End If
            mybenchmark.Stop()

            ' ReDim Preserve trims s to the header plus cnt rows so the join has no empty trailing
            ' entries. With cnt 3, s(0) to s(3) give four entries separated by three "~|".
            ReDim Preserve s(cnt)
            sRet = String.Join("~|", s)

            infoRs.Close()
            PBSInfoRs.Close()
            BusInfoRs.Close()
            productRs.Close()
            supplierRs.Close()
            productListRs.Close()
            dbs.Close()

            GenerateMinMaxOrder = sRet
        Catch ex As Exception
            ' The error is logged and the database closed. The message is returned with the "!"
            ' prefix that callers test for.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            closeDB(dbs)
            GenerateMinMaxOrder = "!" & ex.Message
        End Try
    End Function

End Class
