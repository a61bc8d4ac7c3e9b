' Builds a reorder list for one supplier from invoiced sales held in the Access PBS.Mdb database.
' The database folder is resolved first. A grouped query then totals the units sold per part over
' stock transactions, narrowed by the options read from orderO. Each summed part is then looked up
' by index in Product, ProdCsgn and ProdAlt to derive an order quantity and fill a 54-field row.
' Fields are joined with "~_" and records with "~|", with the header names as record 0. Failures
' are returned as text starting with "!".
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.Web.Script.Services
Imports System.Web.UI.WebControls


Partial Public Class JalneRio


    ''' <summary>
    ''' orderO is only read through getO(orderO, 1, key), and WHArea is treated as "no area" when it
    ''' is blank, "CONSOLIDATED" or "ALL" (case-insensitive); any other value narrows both the sales
    ''' query and the stock figures to that area.
    ''' </summary>
    Private Function GenerateReplaceSales(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim DBO As String = ""
        ' Declared outside the Try so the Catch can hand it to closeDB even when opening or
        ' querying fails part-way.
        Dim dbs As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try




            ' A status beginning with "!" is passed back unchanged, so callers see the same error
            ' convention as the Catch block below.
            Dim LockStatus As String = getLockStatus(DBLocation, "READ", "")
            If Mid(LockStatus, 1, 1) = "!" Then Return LockStatus
            Dim filepath As String
            Dim rsInfo As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsPBS As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsBus As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsProd As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsProdCsgn As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsProdAlt As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsDtl As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim sw2 As System.Diagnostics.Stopwatch

            ' Picture folder under the application base; a row's picture file is reported only if
            ' a matching .jpg exists here.
            filepath = AppDomain.CurrentDomain.BaseDirectory & "pics\"
            ' Normalisation of DBLocation, e.g. "./data/shop" becomes BaseDirectory & "data\shop",
            ' a bare "branch" becomes "\branch", "x.y" becomes "x\y", and an empty value falls
            ' back to c:\pbsvb; a trailing backslash is then ensured.
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Not Right(DBLocation, 1) = "\" Then DBLocation = DBLocation & "\"
            ' Opened non-exclusive and read-only with the shared password; nothing in this method
            ' writes to the database.
            dbs = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)
            rsInfo = dbs.OpenRecordset("Info")
            rsPBS = dbs.OpenRecordset("PBSInfo")
            rsBus = dbs.OpenRecordset("BusInfo")
            ' Table recordsets need an Index before Seek can be used; Product and ProdCsgn are
            ' sought by "Part", ProdCsgn with the area as the second key.
            rsProd = dbs.OpenRecordset("Product")
            rsProd.Index = "Part"
            rsProdCsgn = dbs.OpenRecordset("ProdCsgn")
            rsProdCsgn.Index = "Part"
            ' The ProdSupp index is sought with the part plus the supplier code, giving that
            ' supplier's own part number and costs.
            rsProdAlt = dbs.OpenRecordset("ProdAlt")
            rsProdAlt.Index = "ProdSupp"

            ' Slot 0 holds the header and slots 1 to 1000 hold rows, matching the 1000-row cap
            ' enforced in the loop.
            Dim ProdO(1000) As Object
            ' The same 54-slot buffer first carries the header names and is then overwritten in
            ' full for every output row, so each slot must be reassigned per row to avoid leaking
            ' the previous part's values.
            Dim ProdHO(53) As Object
            ProdHO(0) = "recordcount"
            ProdHO(1) = "part"
            ProdHO(2) = "refpart"
            ProdHO(3) = "descr"
            ProdHO(4) = "grpcode"
            ProdHO(5) = "prefsupp"
            ProdHO(6) = "location"
            ProdHO(7) = "instkqty"
            ProdHO(8) = "available"
            ProdHO(9) = "localinstkqty"
            ProdHO(10) = "localavailable"
            ProdHO(11) = "weight"
            ProdHO(12) = "packsize"
            ProdHO(13) = "volume"
            ProdHO(14) = "picturefile"
            ProdHO(15) = "notes"
            ProdHO(16) = "markup"
            ProdHO(17) = "minlvlqty"
            ProdHO(18) = "maxlvlqty"
            ProdHO(19) = "suppordqty"
            ProdHO(20) = "custordqty"
            ProdHO(21) = "bkordqty"
            ProdHO(22) = "price1"
            ProdHO(23) = "price2"
            ProdHO(24) = "price3"
            ProdHO(25) = "price4"
            ProdHO(26) = "price5"
            ProdHO(27) = "price6"
            ProdHO(28) = "avecost"
            ProdHO(29) = "lastcost"
            ProdHO(30) = "currcost"
            ProdHO(31) = "taxcode"
            ProdHO(32) = "pricelvl"
            ProdHO(33) = "salqtymtd"
            ProdHO(34) = "salqtyytd"
            ProdHO(35) = "salqtyly"
            ProdHO(36) = "avesale"
            ProdHO(37) = "lpurdate"
            ProdHO(38) = "supppart"
            ProdHO(39) = "suppfob"
            ProdHO(40) = "suppcost"
            ProdHO(41) = "unitqty"
            ProdHO(42) = "orderqty"
            ProdHO(43) = "uid"
            ProdHO(44) = "barcode"
            ProdHO(45) = "subgroup"
            ProdHO(46) = "areaqtyavailable"
            ProdHO(47) = "areadetails"
            ProdHO(48) = "deposit"
            ProdHO(49) = "useqtymtd"
            ProdHO(50) = "useqtyytd"
            ProdHO(51) = "useqtyly"
            ProdHO(52) = "fixprice"
            ProdHO(53) = "duty"
            ProdO(0) = String.Join("~_", ProdHO)

            ' This flag only chooses whether stktrans is read with the pbo or the pbs prefix; the
            ' rest of the query is identical.
            Dim activated As Boolean = rsBus.Fields("Activated999").Value

            Dim SuppCode As String = ""
            SuppCode = getO(orderO, 1, "SuppCode")

            Dim sqlstr As String = ""
            ' Units sold per part are the sum of stktrans.supp, joined to Product so the product
            ' filters below can be applied.
            If activated Then sqlstr = "Select stktrans.part, sum(stktrans.supp) as unitSales from pbo.stktrans inner join product on product.part = stktrans.part " Else sqlstr = "Select stktrans.part, sum(stktrans.supp) as unitSales from pbs.stktrans inner join product on product.part = stktrans.part "



            ' When no valid FromDate is given, "where 1=1" is emitted so every later filter can
            ' start with " and" regardless of which ones apply.
            If IsDate(getO(orderO, 1, "FromDate")) Then sqlstr = sqlstr & " where  stktrans.duedate >= #" & Format(CDate(getO(orderO, 1, "FromDate")), "yyyy-MM-dd") & "#" Else sqlstr = sqlstr & " where 1=1"

            If IsDate(getO(orderO, 1, "ToDate")) Then sqlstr = sqlstr & " and stktrans.duedate <= #" & Format(CDate(getO(orderO, 1, "ToDate")), "yyyy-MM-dd") & "#"


            ' Invoice bounds are compared as text against ids prefixed with "IE", e.g. FromInvoice
            ' "1000" gives id >= 'IE1000'; the comparison is lexicographic, not numeric.
            If Trim(getO(orderO, 1, "FromInvoice")) > "" Then sqlstr = sqlstr & " and stktrans.id >= 'IE" & Replace(getO(orderO, 1, "FromInvoice"), "'", "''") & "'"

            If Trim(getO(orderO, 1, "ToInvoice")) > "" Then sqlstr = sqlstr & " and stktrans.id <= 'IE" & Replace(getO(orderO, 1, "ToInvoice"), "'", "''") & "'"

            ' Only transactions whose id starts with IE are counted, whatever range was supplied.
            sqlstr = sqlstr & " and stktrans.ID Like 'IE*' "

            ' SecondarySupplier switches the supplier match from PrefSupp to PrefSupp2; exactly
            ' one of the two is always applied.
            If Not fnTrue(getO(orderO, 1, "SecondarySupplier")) Then
                sqlstr = sqlstr & " and Product.PrefSupp='" & Replace(SuppCode, "'", "''") & "'"
            Else
                sqlstr = sqlstr & " and Product.PrefSupp2='" & Replace(SuppCode, "'", "''") & "'"
            End If

            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeGrpCode")) Then
                    sqlstr = sqlstr & " and Product.GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    sqlstr = sqlstr & " and Product.GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If
            ' The null test keeps products with no group code, which a plain <> 'ZZ' comparison
            ' would drop.
            If fnTrue(getO(orderO, 1, "ExcludeZZ")) = True Then
                sqlstr = sqlstr & " and (product.grpcode <>'ZZ' or isnull(product.grpcode)=true) "
            End If
            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeSubGroup")) Then
                    sqlstr = sqlstr & " and Product.SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    sqlstr = sqlstr & " and  Product.SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If
            If Trim(getO(orderO, 1, "Brand")) > "" Then sqlstr = sqlstr & " and Product.Brand = '" & Replace(Trim(getO(orderO, 1, "Brand")), "'", "''") & "'"
            If Trim(getO(orderO, 1, "Category")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeCategory")) Then
                    sqlstr = sqlstr & " and  Product.Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    sqlstr = sqlstr & " and  Product.Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If
            ' A Location alone matches exactly; with ToLocation as well it becomes an inclusive
            ' text range.
            If Trim(getO(orderO, 1, "Location")) > "" Then
                If Trim(getO(orderO, 1, "ToLocation")) = "" Then
                    sqlstr = sqlstr & " and  Product.Location = '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                Else
                    sqlstr = sqlstr & " and  Product.Location >= '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                    sqlstr = sqlstr & " and Product. Location <= '" & Replace(Trim(getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                End If
            End If

            ' The same area test is repeated in the loop so the sales filter and the stock lookups
            ' always refer to the same area.
            If Trim(WHArea) > "" And Not UCase(Trim(WHArea)) = "CONSOLIDATED" And Not UCase(Trim(WHArea)) = "ALL" Then
                sqlstr = sqlstr & " and  Stktrans.FromArea = '" & Replace(WHArea, "'", "''") & "'"
            End If
            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then sqlstr = sqlstr & " and  Product.Active = true  "
            If fnTrue(getO(orderO, 1, "Air")) Then sqlstr = sqlstr & " and Product.Air = true  "
            If fnTrue(getO(orderO, 1, "Sea")) Then sqlstr = sqlstr & " and Product.Sea = true  "

            ' One row per part, so each part is looked up and emitted at most once.
            sqlstr = sqlstr & " GROUP BY Stktrans.Part"

            sqlstr = setDBOpenString(sqlstr, DBLocation)
            rsDtl = dbs.OpenRecordset(sqlstr)
            sw2 = New System.Diagnostics.Stopwatch
            sw2.Start()
            Dim qty As Double = 0
            Dim loopcnt As Integer = 0
            Dim instkqty As Double = 0
            Dim minlvlqty As Integer = 0
            ' MoveLast followed by MoveFirst forces the whole result to be read before the loop
            ' walks it from the start.
            If rsDtl.RecordCount > 0 Then
                rsDtl.MoveLast()
                rsDtl.MoveFirst()
                Do While Not rsDtl.EOF
                    ' Parts summed in the sales query but no longer found in Product are skipped
                    ' silently.
                    rsProd.Seek("=", rsDtl.Fields("Part").Value & "")
                    If Not rsProd.NoMatch Then
                        ' The order quantity starts as the total units sold in the period and may
                        ' be reduced by the options that follow.
                        qty = Val(rsDtl.Fields("unitSales").Value & "")

                        ' Stock and minimum level come from the area's ProdCsgn row when an area
                        ' applies; a part with no row there counts as zero stock and zero minimum.
                        minlvlqty = Val(rsProd.Fields("MinLvlQty").Value & "")
                        If Trim(WHArea) > "" And Not UCase(Trim(WHArea)) = "CONSOLIDATED" And Not UCase(Trim(WHArea)) = "ALL" Then
                            rsProdCsgn.Seek("=", rsProd.Fields("Part").Value & "", WHArea)
                            If Not rsProdCsgn.NoMatch Then
                                instkqty = Val(rsProdCsgn.Fields("InStkQty").Value & "")
                                minlvlqty = Val(rsProdCsgn.Fields("MinLvlQty").Value & "")
                            Else
                                instkqty = 0
                                minlvlqty = 0
                            End If
                        Else
                            instkqty = Val(rsProd.Fields("InStkQty").Value & "")
                        End If
                        ' Unless AdjustNegStk is set, negative stock is treated as zero, e.g.
                        ' sales 10 and stock -3 give an order of 10 rather than 13 under
                        ' AdjustStock.
                        If Not fnTrue(getO(orderO, 1, "AdjustNegStk")) Then

                            If instkqty < 0 Then
                                instkqty = 0
                            End If
                        End If
                        ' AdjustStock orders only the shortfall, e.g. sales 12 and stock 5 give 7,
                        ' while stock 15 gives -3 and the part is dropped.
                        If fnTrue(getO(orderO, 1, "AdjustStock")) Then qty = Val(rsDtl.Fields("unitSales").Value & "") - instkqty
                        ' OnlyMinLvl drops parts with no minimum level in the chosen scope by
                        ' zeroing their quantity.
                        If fnTrue(getO(orderO, 1, "OnlyMinLvl")) Then
                            If minlvlqty = 0 Then qty = 0
                        End If


                        ' Only positive quantities become rows.
                        If qty > 0 Then

                            ' The loop stops at the first qualifying part beyond 1000 rows, so
                            ' later parts in the grouped result are never reported.
                            If loopcnt > 999 Then Exit Do
                            loopcnt = loopcnt + 1


                            ProdHO(0) = loopcnt
                            ProdHO(1) = Trim(rsProd.Fields("Part").Value & "")
                            ProdHO(2) = Trim(rsProd.Fields("OEM").Value & "")
                            ProdHO(3) = fnPad(rsProd.Fields("Descr").Value & "")
                            ProdHO(4) = fnPad(rsProd.Fields("GrpCode").Value & "")
                            ProdHO(5) = fnPad(rsProd.Fields("PrefSupp").Value & "")
                            ProdHO(6) = fnPad(rsProd.Fields("Location").Value & "")

                            ' Slots 7 and 8 always show product-wide stock, with available meaning
                            ' stock less customer and JC orders, e.g. 20 - 4 - 1 = 15.
                            ProdHO(7) = formatN1(Val(rsProd.Fields("InStkQty").Value & ""))

                            ProdHO(8) = formatN1(Val(rsProd.Fields("InStkQty").Value & "") - Val(rsProd.Fields("CustOrdQty").Value & "") - Val(rsProd.Fields("JCOrdQty").Value & ""))


                            ' The local stock, level, order and sales slots follow the area row
                            ' when an area applies; otherwise they repeat the product-wide
                            ' figures.
                            If Trim(WHArea) > "" And Not UCase(Trim(WHArea)) = "CONSOLIDATED" And Not UCase(Trim(WHArea)) = "ALL" Then
                                rsProdCsgn.Seek("=", rsProd.Fields("Part").Value & "", WHArea)

                                If Not rsProdCsgn.NoMatch Then
                                    ProdHO(9) = formatN1(Val(rsProdCsgn.Fields("Instkqty").Value & ""))
                                    ProdHO(10) = formatN1(Val(rsProdCsgn.Fields("Instkqty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "") - Val(rsProdCsgn.Fields("JCOrdQty").Value & ""))
                                    ProdHO(17) = Val(rsProdCsgn.Fields("MinLvlQty").Value & "")
                                    ProdHO(18) = Val(rsProdCsgn.Fields("MaxLvlQty").Value & "")
                                    ProdHO(19) = Val(rsProdCsgn.Fields("SuppOrdQty").Value & "")
                                    ProdHO(20) = Val(rsProdCsgn.Fields("CustOrdQty").Value & "")
                                    ProdHO(21) = Val(rsProdCsgn.Fields("BkOrdQty").Value & "")
                                    ProdHO(33) = Format(Val(rsProdCsgn.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                    ProdHO(34) = Format(Val(rsProdCsgn.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                    ProdHO(35) = Format(Val(rsProdCsgn.Fields("SalQtyLY").Value & ""), "#####.#0")
                                    ProdHO(49) = Format(Val(rsProdCsgn.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                    ProdHO(50) = Format(Val(rsProdCsgn.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                    ProdHO(51) = Format(Val(rsProdCsgn.Fields("UseQtyLY").Value & ""), "#####.#0")
                                    ProdHO(36) = Format(Val(rsProdCsgn.Fields("AveSale").Value & ""), "#####.#0")
                                Else
                                    ' No ProdCsgn row for this area means all area-specific
                                    ' figures are reported as zero.
                                    ProdHO(9) = 0
                                    ProdHO(10) = 0
                                    ProdHO(17) = 0
                                    ProdHO(18) = 0
                                    ProdHO(19) = 0
                                    ProdHO(20) = 0
                                    ProdHO(21) = 0
                                    ProdHO(33) = 0
                                    ProdHO(34) = 0
                                    ProdHO(35) = 0
                                    ProdHO(49) = 0
                                    ProdHO(50) = 0
                                    ProdHO(51) = 0
                                    ProdHO(36) = 0
                                End If
                            Else
                                ProdHO(9) = formatN1(Val(rsProd.Fields("InStkQty").Value & ""))
                                ProdHO(10) = formatN1(Val(rsProd.Fields("InStkQty").Value & "") - Val(rsProd.Fields("CustOrdQty").Value & "") - Val(rsProd.Fields("JCOrdQty").Value & ""))
                                ProdHO(17) = Val(rsProd.Fields("MinLvlQty").Value & "")
                                ProdHO(18) = Val(rsProd.Fields("MaxLvlQty").Value & "")
                                ProdHO(19) = Val(rsProd.Fields("SuppOrdQty").Value & "")
                                ProdHO(20) = Val(rsProd.Fields("CustOrdQty").Value & "")
                                ProdHO(21) = Val(rsProd.Fields("BkOrdQty").Value & "")
                                ProdHO(33) = Format(Val(rsProd.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                ProdHO(34) = Format(Val(rsProd.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                ProdHO(35) = Format(Val(rsProd.Fields("SalQtyLY").Value & ""), "#####.#0")
                                ProdHO(49) = Format(Val(rsProd.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                ProdHO(50) = Format(Val(rsProd.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                ProdHO(51) = Format(Val(rsProd.Fields("UseQtyLY").Value & ""), "#####.#0")
                                ProdHO(36) = Format(Val(rsProd.Fields("AveSale").Value & ""), "#####.#0")
                            End If
                            ProdHO(11) = rsProd.Fields("Weight").Value & ""
                            ProdHO(12) = rsProd.Fields("PackSize").Value & ""
                            ProdHO(13) = rsProd.Fields("Volume").Value & ""
                            ' Only a .jpg named after the trimmed part number is looked for;
                            ' otherwise the picture field is empty.
                            If File.Exists(filepath & Trim(rsProd.Fields("Part").Value & "") & ".jpg") Then
                                ProdHO(14) = Trim(rsProd.Fields("Part").Value & "") & ".jpg"
                            Else
                                ProdHO(14) = ""
                            End If

                            ' Notes are always sent empty in this list.
                            ProdHO(15) = ""
                            ProdHO(16) = Trim(rsProd.Fields("Markup").Value & "")
                            ProdHO(52) = rsProd.Fields("FixPrice").Value
                            ProdHO(22) = Val(rsProd.Fields("Price1").Value & "")
                            ProdHO(23) = Val(rsProd.Fields("Price2").Value & "")
                            ProdHO(24) = Val(rsProd.Fields("Price3").Value & "")
                            ProdHO(25) = Val(rsProd.Fields("Price4").Value & "")
                            ProdHO(26) = Val(rsProd.Fields("Price5").Value & "")
                            ProdHO(27) = Val(rsProd.Fields("Price6").Value & "")
                            ProdHO(28) = Val(rsProd.Fields("AveCost").Value & "")
                            ProdHO(29) = Val(rsProd.Fields("LastCost").Value & "")
                            ProdHO(30) = Val(rsProd.Fields("CurrCost").Value & "")
                            ProdHO(31) = rsProd.Fields("TaxCode").Value & ""
                            ProdHO(32) = rsProd.Fields("PriceLvl").Value & ""

                            ProdHO(37) = rsProd.Fields("LPurDate").Value & ""

                            ' When the supplier has its own entry for this part, its part number
                            ' and FOB/cost are used; otherwise the internal part number is
                            ' repeated and both costs are left blank.
                            rsProdAlt.Seek("=", Trim(rsProd.Fields("Part").Value & ""), SuppCode)
                            If Not rsProdAlt.NoMatch Then
                                ProdHO(38) = Trim(rsProdAlt.Fields("SuppPart").Value & "")
                                ProdHO(39) = Val(rsProdAlt.Fields("SuppFOB").Value & "")
                                ProdHO(40) = Val(rsProdAlt.Fields("SuppCost").Value & "")
                            Else
                                ProdHO(38) = Trim(rsProd.Fields("Part").Value & "")
                                ProdHO(39) = ""
                                ProdHO(40) = ""

                            End If

                            ProdHO(41) = Trim(rsProd.Fields("UnitQty").Value & "")
                            ' The order quantity computed above, after stock and minimum-level
                            ' adjustments.
                            ProdHO(42) = qty
                            ProdHO(43) = Val(rsProd.Fields("UID").Value & "")
                            ProdHO(44) = Trim(rsProd.Fields("Barcode").Value & "")
                            ProdHO(45) = Trim(rsProd.Fields("SubGroup").Value & "")
                            ProdHO(48) = Trim(rsProd.Fields("Deposit").Value & "")
                            ProdHO(53) = Trim(rsProd.Fields("Duty").Value & "")
                            ' Both area fields are produced by helpers from the area setting and
                            ' the Product and ProdCsgn recordsets.
                            ProdHO(46) = createAreaQty(WHArea, rsProd, rsProdCsgn)
                            ProdHO(47) = createAreaDetails(WHArea, rsProd, rsProdCsgn)

                            ' Rows are stored at loopcnt, so they fill slots 1, 2, 3 and so on in
                            ' query order with no gaps.
                            ProdO(loopcnt) = String.Join("~_", ProdHO)


                        End If
                    End If
                    rsDtl.MoveNext()
                Loop

            End If

            sw2.Stop()

            ' Trims the array to the header plus filled rows, e.g. three rows keep slots 0 to 3,
            ' so the join adds no empty trailing records.
            ReDim Preserve ProdO(loopcnt)
            DBO = String.Join("~|", ProdO)







            ' Every recordset is closed before the database.
            rsInfo.Close()
            rsPBS.Close()
            rsBus.Close()

            rsProd.Close()
            rsProdCsgn.Close()
            rsProdAlt.Close()
            rsDtl.Close()
            dbs.Close()
            Return DBO
        Catch ex As Exception
            ' Logs the failure with class and method name and returns the message prefixed with
            ' "!", matching the lock-status error form.
            closeDB(dbs)
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function


End Class
