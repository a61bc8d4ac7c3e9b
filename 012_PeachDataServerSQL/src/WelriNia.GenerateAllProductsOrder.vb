' Builds a reorder list for one supplier from the Product table of PBS.Mdb. It checks the lock
' status, reads filter options from orderO into a DAO query, then walks the matching products in
' part order. For each product it works out an order quantity from stock, minimum and maximum
' levels and outstanding orders. These come from the consolidated Product row, or from the
' ProdCsgn row for the warehouse area when one is named. Info and PBSInfo flags decide which
' outstanding quantities count. Each product becomes a 54-field "~_" row after a header of field
' names, rows are joined with "~|", output stops at 1000 products, and failures return "!" plus
' the message.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Drawing.Bitmap
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    Private Function GenerateAllProductsOrder(ByVal orderO() As String, ByVal WHArea As String, ByVal DBLocation As String) As String
        Dim rPartList As String = ""
        Dim picLoc As String
        Dim tempLock As String
        Dim dbs As Database
        Dim rsProduct As Recordset
        Dim rsProduct2 As Recordset
        Dim rsInfo As Recordset
        Dim rsBusInfos As Recordset
        Dim rsPBSInfo As Recordset
        Dim rsProdAlt As Recordset
        Dim InStkQty As Double = 0
        Dim BkOrdQty As Double = 0
        Dim CustOrdQty As Double = 0
        Dim SuppOrdQty As Double = 0
        Dim MaxLvlQty As Double = 0
        Dim MinLvlQty As Double = 0
        Dim OrderQty As Double = 0
        Dim RecCount As Integer = 0
        Try
            ' The lock check runs before any database is opened; a "!" result is returned
            ' unchanged.
            tempLock = getLockStatus(DBLocation, "READ", "")
            If Mid(tempLock, 1, 1) = "!" Then
                Return tempLock
            End If
            picLoc = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
            ' "." and "./" map to the app base directory, and dotted names turn into folders as in
            ' the listing functions. An empty location falls back to c:\pbsvb.
            If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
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
            ' Opens the database read-only and non-exclusively.
            dbs = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

            rsInfo = dbs.OpenRecordset("Info")
            rsPBSInfo = dbs.OpenRecordset("PBSInfo")
            rsBusInfos = dbs.OpenRecordset("BusInfo")
            ' Seek needs table-type recordsets with a current index. ProdCsgn is searched by part
            ' plus area, and ProdAlt by part plus supplier code.
            rsProduct2 = dbs.OpenRecordset("ProdCsgn")
            rsProduct2.Index = "Part"
            rsProdAlt = dbs.OpenRecordset("ProdAlt")
            rsProdAlt.Index = "ProdSupp"
            ' rpl holds the header in slot 0 and up to 1000 product rows. rp is one reused
            ' 54-field buffer whose header names fix each field's position.
            Dim rpl(1000) As Object
            Dim rp(53) As Object
            rp(0) = "recordcount"
            rp(1) = "part"
            rp(2) = "refpart"
            rp(3) = "descr"
            rp(4) = "grpcode"
            rp(5) = "prefsupp"
            rp(6) = "location"
            rp(7) = "instkqty"
            rp(8) = "available"
            rp(9) = "localinstkqty"
            rp(10) = "localavailable"
            rp(11) = "weight"
            rp(12) = "packsize"
            rp(13) = "volume"
            rp(14) = "picturefile"
            rp(15) = "notes"
            rp(16) = "markup"
            rp(17) = "minlvlqty"
            rp(18) = "maxlvlqty"
            rp(19) = "suppordqty"
            rp(20) = "custordqty"
            rp(21) = "bkordqty"
            rp(22) = "price1"
            rp(23) = "price2"
            rp(24) = "price3"
            rp(25) = "price4"
            rp(26) = "price5"
            rp(27) = "price6"
            rp(28) = "avecost"
            rp(29) = "lastcost"
            rp(30) = "currcost"
            rp(31) = "taxcode"
            rp(32) = "pricelvl"
            rp(33) = "salqtymtd"
            rp(34) = "salqtyytd"
            rp(35) = "salqtyly"
            rp(36) = "avesale"
            rp(37) = "lpurdate"
            rp(38) = "supppart"
            rp(39) = "suppfob"
            rp(40) = "suppcost"
            rp(41) = "unitqty"
            rp(42) = "orderqty"
            rp(43) = "uid"
            rp(44) = "barcode"
            rp(45) = "subgroup"
            rp(46) = "areaqtyavailable"
            rp(47) = "areadetails"
            rp(48) = "deposit"
            rp(49) = "useqtymtd"
            rp(50) = "useqtyytd"
            rp(51) = "useqtyly"
            rp(52) = "fixprice"
            rp(53) = "duty"
            rpl(0) = String.Join("~_", rp)
            Dim SuppCode As String = ""
            SuppCode = getO(orderO, 1, "SuppCode")

            Dim querystr As String = ""
            ' SecondarySupplier switches the match to PrefSupp2. Every literal has its single
            ' quotes doubled, so "O'Neil" becomes 'O''Neil'.
            If Not fnTrue(getO(orderO, 1, "SecondarySupplier")) Then
                querystr = "Select * from Product where PrefSupp='" & Replace(SuppCode, "'", "''") & "'"
            Else
                querystr = "Select * from Product where PrefSupp2='" & Replace(SuppCode, "'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "GrpCode")) > "" Then
                ' The group, subgroup and category filters each have an Exclude flag that turns
                ' equality into "<>". Brand has no exclude option.
                If Not fnTrue(getO(orderO, 1, "ExcludeGrpCode")) Then
                    querystr = querystr & " and GrpCode = '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    querystr = querystr & " and GrpCode <> '" & Replace(Trim(getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If
            If fnTrue(getO(orderO, 1, "ExcludeZZ")) Then
                ' The isnull test keeps products with no group, which "<>" alone would drop.
                querystr = querystr & " and (grpcode <>'ZZ' or isnull(grpcode)=true) "
            End If
            If Trim(getO(orderO, 1, "SubGroup")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeSubGroup")) Then
                    querystr = querystr & " and SubGroup = '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    querystr = querystr & " and SubGroup <> '" & Replace(Trim(getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If
            If Trim(getO(orderO, 1, "Brand")) > "" Then
                querystr = querystr & " and Brand = '" & Replace(Trim(getO(orderO, 1, "Brand")), "'", "''") & "'"
            End If
            If Trim(getO(orderO, 1, "Category")) > "" Then
                If Not fnTrue(getO(orderO, 1, "ExcludeCategory")) Then
                    querystr = querystr & " and Category = '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    querystr = querystr & " and Category <> '" & Replace(Trim(getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If
            If Trim(getO(orderO, 1, "Location")) > "" Then
                ' With ToLocation set, the filter becomes an inclusive, text-ordered range from
                ' Location to ToLocation.
                If Trim(getO(orderO, 1, "ToLocation")) = "" Then
                    querystr = querystr & " and Location = '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                Else
                    querystr = querystr & " and Location >= '" & Replace(Trim(getO(orderO, 1, "Location")), "'", "''") & "'"
                    querystr = querystr & " and Location <= '" & Replace(Trim(getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                End If
            End If
            If fnTrue(getO(orderO, 1, "ActiveOnly")) Then
                querystr = querystr & " and active = true  "
            End If
            If fnTrue(getO(orderO, 1, "Air")) Then
                querystr = querystr & " and Air = true  "
            End If
            If fnTrue(getO(orderO, 1, "Sea")) Then
                querystr = querystr & " and Sea = true  "
            End If

            querystr = querystr & " Order by Part"
            querystr = setDBOpenString(querystr, DBLocation)
            rsProduct = dbs.OpenRecordset(querystr)

            Dim StartMS = New Stopwatch
            StartMS.Start()
            ' DAO only counts rows it has visited, so MoveLast is needed to make RecordCount the
            ' full total before returning to the first row. This total replaces the "recordcount"
            ' label as the header's first field.
            rp(0) = rsProduct.RecordCount
            rpl(0) = String.Join("~_", rp)
            If rsProduct.RecordCount > 0 Then
                rsProduct.MoveLast(0)
                rp(0) = rsProduct.RecordCount
                rpl(0) = String.Join("~_", rp)
                rsProduct.MoveFirst()
                While Not rsProduct.EOF
                    ' A blank, CONSOLIDATED or ALL area reads the Product totals. Any other area
                    ' reads that part's ProdCsgn row, and a missing row zeroes every quantity.
                    If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
                        InStkQty = Val(rsProduct.Fields("InStkQty").Value & "")
                        MinLvlQty = Val(rsProduct.Fields("MinLvlQty").Value & "")
                        MaxLvlQty = Val(rsProduct.Fields("MaxLvlQty").Value & "")
                        CustOrdQty = Val(rsProduct.Fields("CustOrdQty").Value & "") + Val(rsProduct.Fields("JCOrdQty").Value & "")
                        BkOrdQty = Val(rsProduct.Fields("BkOrdQty").Value & "")
                        SuppOrdQty = Val(rsProduct.Fields("SuppOrdQty").Value & "")
                    Else
                        rsProduct2.Seek("=", Trim(rsProduct.Fields("Part").Value & ""), WHArea)
                        If Not rsProduct2.NoMatch Then
                            InStkQty = Val(rsProduct2.Fields("InStkQty").Value & "")
                            MinLvlQty = Val(rsProduct2.Fields("MinLvlQty").Value & "")
                            MaxLvlQty = Val(rsProduct2.Fields("MaxLvlQty").Value & "")
                            CustOrdQty = Val(rsProduct2.Fields("CustOrdQty").Value & "") + Val(rsProduct2.Fields("JCOrdQty").Value & "")
                            BkOrdQty = Val(rsProduct2.Fields("BkOrdQty").Value & "")
                            SuppOrdQty = Val(rsProduct2.Fields("SuppOrdQty").Value & "")
                        Else
                            InStkQty = 0
                            MinLvlQty = 0
                            MaxLvlQty = 0
                            CustOrdQty = 0
                            BkOrdQty = 0
                            SuppOrdQty = 0
                        End If
                    End If
                    ' Backorders and customer orders count only when the Info flags ROBkOrd and
                    ' ROCustOrd are set, and negatives become 0. Negative stock is kept only when
                    ' PBSInfo.RONegative is set.
                    If BkOrdQty < 0 Or rsInfo.Fields("ROBkOrd").Value = False Then
                        BkOrdQty = 0
                    End If
                    If CustOrdQty < 0 Or rsInfo.Fields("ROCustOrd").Value = False Then
                        CustOrdQty = 0
                    End If
                    If SuppOrdQty < 0 Then
                        SuppOrdQty = 0
                    End If
                    If InStkQty < 0 And rsPBSInfo.Fields("RONegative").Value = False Then
                        InStkQty = 0
                    End If
                    ' AllCsgnAreas replaces stock with the consolidated Product figure, while the
                    ' levels and outstanding orders stay area-specific.
                    If fnTrue(getO(orderO, 1, "AllCsgnAreas")) Then
                        InStkQty = Val(rsProduct.Fields("InStkQty").Value & "")
                    End If
                    If fnTrue(getO(orderO, 1, "UpToMin")) Then
                        ' Example: minimum 10, stock 4, customer 2, backorder 1, on supplier order
                        ' 3 gives 10-4+2+1-3 = 6, or 7 when Info.ROBelow is set. When UpToMax is
                        ' also set, the maximum-based result below replaces this one.
                        OrderQty = MinLvlQty - InStkQty + CustOrdQty + BkOrdQty - SuppOrdQty
                        If rsInfo.Fields("ROBelow").Value = True Then
                            OrderQty = OrderQty + 1
                        End If
                    End If
                    If fnTrue(getO(orderO, 1, "UpToMax")) Then
                        OrderQty = MaxLvlQty - InStkQty + CustOrdQty + BkOrdQty - SuppOrdQty
                    End If
                    If fnTrue(getO(orderO, 1, "OnlyMinLvl")) Then
                        ' OnlyMinLvl zeroes the quantity for products with no minimum level set.
                        If MinLvlQty = 0 Then
                            OrderQty = 0
                        End If
                    End If
                    ' After this clamp the test below always holds, so every matched product
                    ' becomes a row, including those with nothing to order.
                    If OrderQty < 0 Then OrderQty = 0


                    If OrderQty >= 0 Then


                        ' With 1000 rows written, the loop stops; slots 1 to 1000 fit the
                        ' 1001-slot rpl.
                        If RecCount > 999 Then
                            Exit While
                        End If
                        RecCount = RecCount + 1
                        rp(0) = RecCount
                        rp(1) = Trim(rsProduct.Fields("Part").Value & "")
                        rp(2) = Trim(rsProduct.Fields("OEM").Value & "")
                        rp(3) = fnPad(rsProduct.Fields("Descr").Value & "")
                        rp(4) = fnPad(rsProduct.Fields("GrpCode").Value & "")
                        rp(5) = fnPad(rsProduct.Fields("PrefSupp").Value & "")
                        rp(6) = fnPad(rsProduct.Fields("Location").Value & "")
                        ' Fields 7 and 8 always use Product totals, rounded to whole numbers.
                        ' Available is stock minus CustOrdQty minus JCOrdQty. Example: stock 12,
                        ' customer 3, JCOrdQty 1 gives "8".
                        rp(7) = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                        rp(8) = Format(Val(rsProduct.Fields("InStkQty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("JCOrdQty").Value & ""), "#####0")

                        ' For a named area, the local and per-area fields come from that area's
                        ' ProdCsgn row, or all become 0 when none exists. Otherwise they repeat
                        ' the Product values.
                        If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                            rsProduct2.Seek("=", rsProduct.Fields("Part").Value & "", WHArea)
                            If Not rsProduct2.NoMatch Then
                                rp(9) = Format(Val(rsProduct2.Fields("Instkqty").Value & ""), "#####0")
                                rp(10) = Format(Val(rsProduct2.Fields("Instkqty").Value & "") - Val(rsProduct2.Fields("CustOrdQty").Value & "") - Val(rsProduct2.Fields("JCOrdQty").Value & ""), "#####0")
                                rp(17) = Val(rsProduct2.Fields("MinLvlQty").Value & "")
                                rp(18) = Val(rsProduct2.Fields("MaxLvlQty").Value & "")
                                rp(19) = Val(rsProduct2.Fields("SuppOrdQty").Value & "")
                                rp(20) = Val(rsProduct2.Fields("CustOrdQty").Value & "")
                                rp(21) = Val(rsProduct2.Fields("BkOrdQty").Value & "")
                                rp(33) = Format(Val(rsProduct2.Fields("SalQtyMtd").Value & ""), "#####.#0")
                                rp(34) = Format(Val(rsProduct2.Fields("SalQtyYtd").Value & ""), "#####.#0")
                                rp(35) = Format(Val(rsProduct2.Fields("SalQtyLY").Value & ""), "#####.#0")
                                rp(49) = Format(Val(rsProduct2.Fields("UseQtyMtd").Value & ""), "#####.#0")
                                rp(50) = Format(Val(rsProduct2.Fields("UseQtyYtd").Value & ""), "#####.#0")
                                rp(51) = Format(Val(rsProduct2.Fields("UseQtyLY").Value & ""), "#####.#0")
                                rp(36) = Format(Val(rsProduct2.Fields("AveSale").Value & ""), "#####.#0")
                            Else
                                rp(9) = 0
                                rp(10) = 0
                                rp(17) = 0
                                rp(18) = 0
                                rp(19) = 0
                                rp(20) = 0
                                rp(21) = 0
                                rp(33) = 0
                                rp(34) = 0
                                rp(35) = 0
                                rp(49) = 0
                                rp(50) = 0
                                rp(51) = 0
                                rp(36) = 0
                            End If
                        Else
                            rp(9) = Format(Val(rsProduct.Fields("InStkQty").Value & ""), "#####0")
                            rp(10) = Format(Val(rsProduct.Fields("InStkQty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("JCOrdQty").Value & ""), "#####0")
                            rp(17) = Val(rsProduct.Fields("MinLvlQty").Value & "")
                            rp(18) = Val(rsProduct.Fields("MaxLvlQty").Value & "")
                            rp(19) = Val(rsProduct.Fields("SuppOrdQty").Value & "")
                            rp(20) = Val(rsProduct.Fields("CustOrdQty").Value & "")
                            rp(21) = Val(rsProduct.Fields("BkOrdQty").Value & "")
                            rp(33) = Format(Val(rsProduct.Fields("SalQtyMtd").Value & ""), "#####.#0")
                            rp(34) = Format(Val(rsProduct.Fields("SalQtyYtd").Value & ""), "#####.#0")
                            rp(35) = Format(Val(rsProduct.Fields("SalQtyLY").Value & ""), "#####.#0")
                            rp(49) = Format(Val(rsProduct.Fields("UseQtyMtd").Value & ""), "#####.#0")
                            rp(50) = Format(Val(rsProduct.Fields("UseQtyYtd").Value & ""), "#####.#0")
                            rp(51) = Format(Val(rsProduct.Fields("UseQtyLY").Value & ""), "#####.#0")
                            rp(36) = Format(Val(rsProduct.Fields("AveSale").Value & ""), "#####.#0")
                        End If
                        rp(11) = rsProduct.Fields("Weight").Value & ""
                        rp(12) = rsProduct.Fields("PackSize").Value & ""
                        rp(13) = rsProduct.Fields("Volume").Value & ""


                        ' A picture name is given only when pics\<part>.jpg exists under the app
                        ' base directory.
                        If System.IO.File.Exists(picLoc & Trim(rsProduct.Fields("Part").Value & "") & ".jpg") Then
                            rp(14) = Trim(rsProduct.Fields("Part").Value & "") & ".jpg"
                        Else
                            rp(14) = ""
                        End If


                        rp(15) = Trim(rsProduct.Fields("Notes").Value & "")
                        rp(16) = Trim(rsProduct.Fields("Markup").Value & "")

                        ' FixPrice is copied raw, without the "" conversion used for the other
                        ' fields.
                        rp(52) = rsProduct.Fields("FixPrice").Value
                        rp(22) = Val(rsProduct.Fields("Price1").Value & "")
                        rp(23) = Val(rsProduct.Fields("Price2").Value & "")
                        rp(24) = Val(rsProduct.Fields("Price3").Value & "")
                        rp(25) = Val(rsProduct.Fields("Price4").Value & "")
                        rp(26) = Val(rsProduct.Fields("Price5").Value & "")
                        rp(27) = Val(rsProduct.Fields("Price6").Value & "")

                        rp(28) = Val(rsProduct.Fields("AveCost").Value & "")
                        rp(29) = Val(rsProduct.Fields("LastCost").Value & "")
                        rp(30) = Val(rsProduct.Fields("CurrCost").Value & "")

                        rp(31) = rsProduct.Fields("TaxCode").Value & ""
                        rp(32) = rsProduct.Fields("PriceLvl").Value & ""

                        rp(37) = rsProduct.Fields("LPurDate").Value & ""
                        ' Supplier part number, FOB and cost come from ProdAlt for this part and
                        ' SuppCode. Without a match the product's own part number is used and FOB
                        ' and cost are blank.
                        rsProdAlt.Seek("=", Trim(rsProduct.Fields("Part").Value & ""), SuppCode)
                        If Not rsProdAlt.NoMatch Then
                            rp(38) = Trim(rsProdAlt.Fields("SuppPart").Value & "")
                            rp(39) = Val(rsProdAlt.Fields("SuppFOB").Value & "")
                            rp(40) = Val(rsProdAlt.Fields("SuppCost").Value & "")
                        Else
                            rp(38) = Trim(rsProduct.Fields("Part").Value & "")
                            rp(39) = ""
                            rp(40) = ""
                        End If
                        rp(41) = Trim(rsProduct.Fields("UnitQty").Value & "")
                        rp(42) = OrderQty
                        rp(43) = Val(rsProduct.Fields("UID").Value & "")
                        rp(44) = Trim(rsProduct.Fields("Barcode").Value & "")
                        rp(45) = Trim(rsProduct.Fields("SubGroup").Value & "")
                        rp(48) = Trim(rsProduct.Fields("Deposit").Value & "")
                        rp(53) = Trim(rsProduct.Fields("Duty").Value & "")
                        rp(46) = createAreaQty(WHArea, rsProduct, rsProduct2)
                        rp(47) = createAreaDetails(WHArea, rsProduct, rsProduct2)
                        ' The row goes into rpl at its running number, so row n sits in slot n
                        ' after the header.
                        rpl(RecCount) = String.Join("~_", rp)

                    End If
                    rsProduct.MoveNext()
                End While

            End If
            StartMS.Stop()
            ' Shrinks rpl to the header plus the written rows, so no trailing empty "~|" entries
            ' appear. When nothing matched, only the header is returned.
            ReDim Preserve rpl(RecCount)
            rPartList = String.Join("~|", rpl)
            rsInfo.Close()
            rsPBSInfo.Close()
            rsBusInfos.Close()
            rsProduct2.Close()
            rsProdAlt.Close()
            rsProduct.Close()
            dbs.Close()
            Return rPartList
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            ' The failure path closes the database through closeDB instead of the explicit closes
            ' above.
            closeDB(dbs)
            Return "!" & ex.Message
        End Try
    End Function
End Class
