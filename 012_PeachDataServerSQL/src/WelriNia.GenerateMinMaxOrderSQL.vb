' Builds a suggested supplier purchase order from min/max stock levels and returns it as one
' delimited string. The function reads the reorder settings first, then builds a product query for
' the chosen supplier from the order header in orderO. When a specific warehouse area is given, it
' also joins that area's ProdCsgn row so the area's quantities drive the calculation. For each
' product it works out an order quantity, and each product with a positive quantity becomes one
' record. The result has a header row of field names followed by up to 1000 records, with fields
' joined by "~_" and records by "~|".
Imports GemBox.Spreadsheet
Imports System.IO

Partial Public Class WelriNia


    ''' <summary>
    ''' Returns the delimited order text on success, or "!" followed by the exception message on
    ''' failure. In both cases sqldb is opened at the start and closed again before returning.
    ''' </summary>
    Private Function GenerateMinMaxOrderSQL(ByVal orderO As String(), ByVal WHArea As String, ByVal DBLocation As String) As String

        Dim dset As New DataSet
        Dim dsetRO As New DataSet
        Dim dsetRepArea As New DataSet
        Dim areadetails As New DataView
        Dim PicturePath As String
        Dim sql As String
        Dim returns As String = ""
        Dim sqlRO As String = ""
        Dim sqlProduct As String = ""
        Dim sqlArea As String = ""
        Dim suppcode As String
        ' Counts the records written so far, and doubles as the index of the next slot in retA,
        ' since slot 0 holds the header.
        Dim orderResp As Integer = 0

        ' The open call and the settings read sit outside the Try, so a failure here reaches the
        ' caller instead of coming back as a "!" string.
        sqldb.open(DBLocation, "")
        ' Only the first row of this result is read later, for the ROBkOrd, ROCustOrd, RONegative
        ' and ROBelow switches that shape the stock-position formula.
        sqlRO = "Select Name,ROBkOrd,ROCustOrd,RONegative,ROBelow,ROMinLvlRequired from Info,PbsInfo,Businfo"
        dsetRO = sqldb.getData(sqlRO, "")


        Try
            PicturePath = System.AppDomain.CurrentDomain.BaseDirectory() & "pics\"

            Dim retA(1000) As Object
            ' The 54 names (indices 0 to 53) define the field order of every record. The same
            ' array is reused as the buffer for each output record, so an index here must match
            ' the index written in the loop.
            Dim retAHead() As Object = {"recordcount", "part", "refpart", "descr", "grpcode", "prefsupp", "location", "instkqty", "available",
"localinstkqty", "localavailable", "weight", "packsize", "volume", "picturefile", "notes", "markup", "minlvlqty",
                    "maxlvlqty", "suppordqty", "custordqty", "bkordqty", "price1", "price2", "price3", "price4",
                    "price5", "price6", "avecost", "lastcost", "currcost", "taxcode", "pricelvl", "salqtymtd", "salqtyytd",
                    "salqtyly", "avesale", "lpurdate", "supppart", "suppfob", "suppcost", "unitqty", "orderqty", "uid",
                    "barcode", "subgroup", "areaqtyavailable", "areadetails", "deposit", "useqtymtd", "useqtyytd", "useqtyly",
                    "fixprice", "duty"}
            retA(0) = String.Join("~_", retAHead)

            ' Quotes are doubled so the supplier code can be embedded in the join and the WHERE
            ' clause as a SQL string literal.
            suppcode = Replace(PBS.getO(orderO, 1, "SuppCode"), "'", "''")

            sqlProduct = "Product.UID,Product.Part,Product.OEM,Product.Descr, Product.BarCode, PrefSupp,PrefSupp2,GrpCode,SubGroup,Category,Product.Location,Product.Active,Air,Sea,TaxCode, PriceLvl,Duty,Deposit"
            sqlProduct = sqlProduct & " ,Weight, PackSize, Volume,Notes,Markup,FixPrice,Price1,Price2,Price3,Price4,Price5,Price6,Product.AveCost,Product.LastCost,Product.CurrCost,Product.LPurDate,UnitQty"
            sqlProduct = sqlProduct & " ,Product.InStkQty, Product.MinLvlQty, Product.MaxLvlQty, Product.CustOrdQty, Product.SuppOrdQty,Product.JCOrdQty, Product.BkOrdQty"
            sqlProduct = sqlProduct & " ,Product.SalQtyMtd, Product.SalQtyYtd, Product.SalQtyLY, Product.UseQtyMtd, Product.UseQtyYtd,Product.UseQtyLY, Product.AveSale"
            sqlProduct = sqlProduct & " ,SuppPart, SuppProd, SuppCost, SuppFob"

            If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
            Else
                sqlProduct = sqlProduct & " ,ProdCsgn.InStkQty as ProdCsgnInStkQty, ProdCsgn.MinLvlQty as ProdCsgnMinLvlQty, ProdCsgn.MaxLvlQty as ProdCsgnMaxLvlQty"
                sqlProduct = sqlProduct & " ,ProdCsgn.CustOrdQty as ProdCsgnCustOrdQty, ProdCsgn.SuppOrdQty as ProdCsgnSuppOrdQty,ProdCsgn.JCOrdQty as ProdCsgnJCOrdQty, ProdCsgn.BkOrdQty as ProdCsgnBkOrdQty"
                sqlProduct = sqlProduct & " ,ProdCsgn.SalQtyMtd as ProdCsgnSalQtyMtd, ProdCsgn.SalQtyYtd as ProdCsgnSalQtyYtd, ProdCsgn.SalQtyLY as ProdCsgnSalQtyLY"
                sqlProduct = sqlProduct & " ,ProdCsgn.UseQtyMtd as ProdCsgnUseQtyMtd, ProdCsgn.UseQtyYtd as ProdCsgnUseQtyYtd,ProdCsgn.UseQtyLY as ProdCsgnUseQtyLY, ProdCsgn.AveSale as ProdCsgnAveSale"
            End If

            sql = "Select " & sqlProduct
            If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
                ' The ProdAlt join is limited to the chosen supplier, which supplies that
                ' supplier's part number, cost and FOB for each product.
                sql = sql & " from ( Product left join ProdAlt on (ProdAlt.SuppProd=Product.Part and ProdAlt.SuppCode ='" & suppcode & "' ) )"
            Else
                sql = sql & " from ( Product left join ProdAlt on (ProdAlt.SuppProd=Product.Part and ProdAlt.SuppCode ='" & suppcode & "' ) )"
                ' This is a left join, so a product with no row for the area is still returned,
                ' with null area columns that Val later turns into 0.
                sql = sql & " left join ProdCsgn on (ProdCsgn.Part = Product.Part and ProdCsgn.Area = '" & Replace(WHArea, "'", "''") & "') "
            End If

            Dim sqlWhere As String = ""

            ' A true SecondarySupplier flag matches the supplier against PrefSupp2 instead of
            ' PrefSupp.
            If PBS.fnTrue(PBS.getO(orderO, 1, "SecondarySupplier")) = False Then
                sqlWhere = sqlWhere & " where PrefSupp='" & suppcode & "'"
            Else
                sqlWhere = sqlWhere & " where PrefSupp2='" & suppcode & "'"
            End If
            ' Each optional filter below is added only when its header value is not blank. Its
            ' Exclude flag switches the test from = to <>.
            If Trim(PBS.getO(orderO, 1, "GrpCode")) > "" Then
                If PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeGrpCode")) = False Then
                    sqlWhere = sqlWhere & " and GrpCode = '" & Replace(Trim(PBS.getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                Else
                    sqlWhere = sqlWhere & " and GrpCode <> '" & Replace(Trim(PBS.getO(orderO, 1, "GrpCode")), "'", "''") & "'"
                End If
            End If

            ' The isnull test keeps products with no group code, which the <> comparison alone
            ' would drop.
            If PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeZZ")) Then sqlWhere = sqlWhere & " and (grpcode <>'ZZ' or isnull(grpcode)=true) "

            If Trim(PBS.getO(orderO, 1, "SubGroup")) > "" Then
                If PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeSubGroup")) = False Then
                    sqlWhere = sqlWhere & " and SubGroup = '" & Replace(Trim(PBS.getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                Else
                    sqlWhere = sqlWhere & " and SubGroup <> '" & Replace(Trim(PBS.getO(orderO, 1, "SubGroup")), "'", "''") & "'"
                End If
            End If

            If Trim(PBS.getO(orderO, 1, "Brand")) > "" Then
                sqlWhere = sqlWhere & " and Brand = '" & Replace(Trim(PBS.getO(orderO, 1, "Brand")), "'", "''") & "'"
            End If

            If Trim(PBS.getO(orderO, 1, "Category")) > "" Then
                If PBS.fnTrue(PBS.getO(orderO, 1, "ExcludeCategory")) = False Then
                    sqlWhere = sqlWhere & " and Category = '" & Replace(Trim(PBS.getO(orderO, 1, "Category")), "'", "''") & "'"
                Else
                    sqlWhere = sqlWhere & " and Category <> '" & Replace(Trim(PBS.getO(orderO, 1, "Category")), "'", "''") & "'"
                End If
            End If


            If Trim(PBS.getO(orderO, 1, "Location")) > "" Then
                ' With no ToLocation the match is exact; otherwise Location must fall in the
                ' inclusive string range from Location to ToLocation.
                If Trim(PBS.getO(orderO, 1, "ToLocation")) = "" Then
                    sqlWhere = sqlWhere & " and Location = '" & Replace(Trim(PBS.getO(orderO, 1, "Location")), "'", "''") & "'"
                Else
                    sqlWhere = sqlWhere & " and Location >= '" & Replace(Trim(PBS.getO(orderO, 1, "Location")), "'", "''") & "'"
                    sqlWhere = sqlWhere & " and Location <= '" & Replace(Trim(PBS.getO(orderO, 1, "ToLocation")), "'", "''") & "'"
                End If
            End If


            If PBS.fnTrue(PBS.getO(orderO, 1, "ActiveOnly")) Then
                sqlWhere = sqlWhere & " and active = true  "
            End If

            If PBS.fnTrue(PBS.getO(orderO, 1, "Air")) Then
                sqlWhere = sqlWhere & " and Air = true  "
            End If

            If PBS.fnTrue(PBS.getO(orderO, 1, "Sea")) Then
                sqlWhere = sqlWhere & " and Sea = true  "
            End If

            sql = sql & sqlWhere & " Order by Product.Part"
            dset = sqldb.getData(sql, "")


            If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
            Else
                sqlArea = "Select ProdCsgn.Part, ProdCsgn.Area,ProdCsgn.InStkQty, ProdCsgn.CustOrdQty, ProdCsgn.SuppOrdQty, ProdCsgn.BKordQty, ProdCsgn.JCOrdQty, ProdCsgn.InStkQty"
                sqlArea = sqlArea & " from ProdCsgn inner Join Product on ProdCsgn.Part = Product.Part"
                sqlArea = sqlArea & sqlWhere & " Order by ProdCsgn.Part"
                dsetRepArea = sqldb.getData(sqlArea, "")

                ' FindRows needs the view sorted on Part, which is why "Part" is given as the sort
                ' key here.
                areadetails = New System.Data.DataView(dsetRepArea.Tables(0), "", "Part", DataViewRowState.CurrentRows)
            End If

            Dim i As Integer = 0
            Dim InStkQty As Double = 0.0
            Dim MinLvlQty As Double = 0.0
            Dim MaxLvlQty As Double = 0.0
            Dim BKOrdQty As Double = 0.0
            Dim CustOrdQty As Double = 0.0
            Dim JCOrdQty As Double = 0.0
            Dim SuppOrdQty As Double = 0.0
            Dim OrderQty As Double = 0.0
            Dim recordCount As Integer = 0
            Dim lastPart As String = ""

            dim myTimer as New Stopwatch
            myTimer.Start()

            ' The header's recordcount slot is set to the number of products the query returned,
            ' not the number of records finally output.
            retAHead(0) = dset.Tables(0).Rows.Count
            retA(0) = String.Join("~_", retAHead)


            If dset.Tables(0).Rows.Count > 0 Then

                For i = 0 To dset.Tables(0).Rows.Count - 1
                    With dset.Tables(0).Rows(i)
                        If .Item("Part") <> lastPart Then
                            ' Reset per product so a quantity from the previous product cannot be
                            ' carried into this one.
                            OrderQty = 0
                            If WHArea = "" Or Trim(UCase(WHArea)) = "CONSOLIDATED" Or Trim(UCase(WHArea)) = "ALL" Then
                                InStkQty = Val(.Item("InStkQty") & "")
                                MinLvlQty = Val(.Item("MinLvlQty") & "")
                                MaxLvlQty = Val(.Item("MaxLvlQty") & "")
                                ' Job-card orders (JCOrdQty) are added into the customer-ordered
                                ' quantity before the ROCustOrd switch is applied.
                                CustOrdQty = Val(.Item("CustOrdQty") & "") + Val(.Item("JCOrdQty") & "")
                                BKOrdQty = Val(.Item("BkOrdQty") & "")
                                SuppOrdQty = Val(.Item("SuppOrdQty") & "")
                            Else
                                ' For a named area, the position is computed from the joined
                                ' ProdCsgn columns rather than the product totals.
                                InStkQty = Val(.Item("ProdCsgnInStkQty") & "")
                                MinLvlQty = Val(.Item("ProdCsgnMinLvlQty") & "")
                                MaxLvlQty = Val(.Item("ProdCsgnMaxLvlQty") & "")
                                CustOrdQty = Val(.Item("ProdCsgnCustOrdQty") & "") + Val(.Item("ProdCsgnJCOrdQty") & "")
                                BKOrdQty = Val(.Item("ProdCsgnBkOrdQty") & "")
                                SuppOrdQty = Val(.Item("ProdCsgnSuppOrdQty") & "")
                            End If

                            'RO Part Qty Available Options
                            If BKOrdQty < 0 Or dsetRO.Tables(0).Rows(0)("ROBkOrd") = False Then BKOrdQty = 0   'By Default this is ON - meaning we include BK ord qty
                            If CustOrdQty < 0 Or dsetRO.Tables(0).Rows(0)("ROCustOrd") = False Then CustOrdQty = 0   'By Default this is NOT CHECKED - meaning we do NOT include Cust ord qty
                            ' Negative back-order, customer-order and supplier-order quantities
                            ' are always clamped to 0, whatever the settings say.
                            If SuppOrdQty < 0 Then SuppOrdQty = 0   '(ALWAYS ON) - meaning we include Supp ord qty
                            If InStkQty < 0 And dsetRO.Tables(0).Rows(0)("RONegative") = False Then InStkQty = 0 '(By Default this is ON - meaning we DO show negative qty 
                            ' AllCsgnAreas swaps stock back to the product-wide total after the
                            ' negative check, so a negative total is kept as is.
                            If PBS.fnTrue(PBS.getO(orderO, 1, "AllCsgnAreas")) Then InStkQty = Val(.Item("InStkQty") & "")

                            ' With ROBelow set, Clause raises the trigger by one, so a position
                            ' equal to the minimum still triggers. Without it, the position must
                            ' be strictly below the minimum.
                            Dim Clause As Single = 0
                            If dsetRO.Tables(0).Rows(0)("ROBelow") = True Then 'this is default setting
                                Clause = 1
                            Else
                                Clause = 0
                            End If
                            ' GenerateType 1 triggers on the minimum level and 2 on the maximum;
                            ' any other value leaves OrderQty at 0. Position = InStk + CustOrd +
                            ' BkOrd - SuppOrd. Example: Min 10, Max 50, InStk 4, CustOrd 0, BkOrd
                            ' 2, SuppOrd 3 gives position 3. Since 3 < 10 + 1, UpToMin orders 10 -
                            ' 3 = 7 and UpToMax orders 50 - 3 = 47.
                            If PBS.fnVal(PBS.getO(orderO, 1, "GenerateType")) = 1 Then
                                If MinLvlQty > 0 And (InStkQty + CustOrdQty + BKOrdQty - SuppOrdQty < MinLvlQty + Clause) Then
                                    If PBS.fnTrue(PBS.getO(orderO, 1, "UpToMin")) Then
                                        OrderQty = MinLvlQty - (InStkQty + CustOrdQty + BKOrdQty - SuppOrdQty)
                                    End If
                                    ' UpToMax is checked after UpToMin, so it wins when both flags
                                    ' are set. When neither is set, no quantity is ordered.
                                    If PBS.fnTrue(PBS.getO(orderO, 1, "UpToMax")) Then
                                        OrderQty = MaxLvlQty - (InStkQty + CustOrdQty + BKOrdQty - SuppOrdQty)
                                    End If
                                End If
                            End If

                            If PBS.fnVal(PBS.getO(orderO, 1, "GenerateType")) = 2 Then
                                If MaxLvlQty > 0 And (InStkQty + CustOrdQty + BKOrdQty - SuppOrdQty < MaxLvlQty) Then
                                    If PBS.fnTrue(PBS.getO(orderO, 1, "UpToMin")) Then
                                        OrderQty = MinLvlQty - (InStkQty + CustOrdQty + BKOrdQty - SuppOrdQty)
                                    End If
                                    If PBS.fnTrue(PBS.getO(orderO, 1, "UpToMax")) Then
                                        OrderQty = MaxLvlQty - (InStkQty + CustOrdQty + BKOrdQty - SuppOrdQty)
                                    End If
                                End If
                            End If

                            ' OnlyMinLvl cancels the order for any product without a minimum
                            ' level, including type-2 orders driven by the maximum.
                            If PBS.fnTrue(PBS.getO(orderO, 1, "OnlyMinLvl")) Then
                                If MinLvlQty = 0 Then
                                    OrderQty = 0
                                End If
                            End If

                            ' Only products with a positive quantity are output. The count is
                            ' checked before incrementing, so the loop ends once 1000 records are
                            ' written.
                            If OrderQty > 0 Then
                                If orderResp > 999 Then Exit For
                                orderResp = orderResp + 1
                                ' Slot 0 becomes the record's 1-based sequence number, overwriting
                                ' the header's recordcount value in the reused buffer.
                                retAHead(0) = orderResp
                                retAHead(1) = Trim(.Item("Part") & "")
                                retAHead(2) = Trim(.Item("OEM") & "")
                                retAHead(3) = fnPad(.Item("Descr") & "")
                                retAHead(4) = fnPad(.Item("GrpCode") & "")
                                retAHead(5) = fnPad(.Item("PrefSupp") & "")
                                retAHead(6) = fnPad(.Item("Location") & "")
                                retAHead(7) = Format(Val(.Item("InStkQty") & ""), "#####0")
                                ' Available is stock minus customer and job-card orders, always
                                ' taken from the product totals. The area's own figure goes in
                                ' slots 9 and 10.
                                retAHead(8) = Format((Val(.Item("InStkQty") & "") - Val(.Item("CustOrdQty") & "") - Val(.Item("JCOrdQty") & "")), "#####0")

                                ' Slots 9, 10, 17 to 21, 33 to 36 and 49 to 51 come from the area
                                ' columns for a named area. Otherwise they repeat the product
                                ' totals.
                                If Trim(WHArea) > "" And UCase(Trim(WHArea)) <> "CONSOLIDATED" And UCase(Trim(WHArea)) <> "ALL" Then
                                    retAHead(9) = Format(Val(.Item("ProdCsgnInstkqty") & ""), "#####0")
                                    retAHead(10) = Format((Val(.Item("ProdCsgnInstkqty") & "") - Val(.Item("ProdCsgnCustOrdQty") & "") - Val(.Item("ProdCsgnJCOrdQty") & "")), "#####0")

                                    retAHead(17) = Val(.Item("ProdCsgnMinLvlQty") & "")
                                    retAHead(18) = Val(.Item("ProdCsgnMaxLvlQty") & "")
                                    retAHead(19) = Val(.Item("ProdCsgnSuppOrdQty") & "")
                                    retAHead(20) = Val(.Item("ProdCsgnCustOrdQty") & "")
                                    retAHead(21) = Val(.Item("ProdCsgnBkOrdQty") & "")

                                    retAHead(33) = Format(Val(.Item("ProdCsgnSalQtyMtd") & ""), "#####.#0")
                                    retAHead(34) = Format(Val(.Item("ProdCsgnSalQtyYtd") & ""), "#####.#0")
                                    retAHead(35) = Format(Val(.Item("ProdCsgnSalQtyLY") & ""), "#####.#0")
                                    retAHead(49) = Format(Val(.Item("ProdCsgnUseQtyMtd") & ""), "#####.#0")
                                    retAHead(50) = Format(Val(.Item("ProdCsgnUseQtyYtd") & ""), "#####.#0")
                                    retAHead(51) = Format(Val(.Item("ProdCsgnUseQtyLY") & ""), "#####.#0")
                                    retAHead(36) = Format(Val(.Item("ProdCsgnAveSale") & ""), "#####.#0")
                                Else
                                    retAHead(9) = Format(Val(.Item("InStkQty") & ""), "#####0")
                                    retAHead(10) = Format((Val(.Item("InStkQty") & "") - Val(.Item("CustOrdQty") & "") - Val(.Item("JCOrdQty") & "")), "#####0")

                                    retAHead(17) = Val(.Item("MinLvlQty") & "")
                                    retAHead(18) = Val(.Item("MaxLvlQty") & "")
                                    retAHead(19) = Val(.Item("SuppOrdQty") & "")
                                    retAHead(20) = Val(.Item("CustOrdQty") & "")
                                    retAHead(21) = Val(.Item("BkOrdQty") & "")

                                    retAHead(33) = Format(Val(.Item("SalQtyMtd") & ""), "#####.#0")
                                    retAHead(34) = Format(Val(.Item("SalQtyYtd") & ""), "#####.#0")
                                    retAHead(35) = Format(Val(.Item("SalQtyLY") & ""), "#####.#0")
                                    retAHead(49) = Format(Val(.Item("UseQtyMtd") & ""), "#####.#0")
                                    retAHead(50) = Format(Val(.Item("UseQtyYtd") & ""), "#####.#0")
                                    retAHead(51) = Format(Val(.Item("UseQtyLY") & ""), "#####.#0")
                                    retAHead(36) = Format(Val(.Item("AveSale") & ""), "#####.#0")

                                End If
                                retAHead(11) = .Item("Weight") & ""
                                retAHead(12) = .Item("PackSize") & ""
                                retAHead(13) = .Item("Volume") & ""
                                ' Only the file name is returned, and only when a JPEG named after
                                ' the part exists in the pics folder under the application base
                                ' directory.
                                If System.IO.File.Exists(PicturePath & Trim(.Item("Part") & "") & ".jpg") Then
                                    retAHead(14) = Trim(.Item("Part") & "") & ".jpg"
                                Else
                                    retAHead(14) = ""
                                End If
                                retAHead(15) = Trim(.Item("Notes") & "")
                                retAHead(16) = Trim(.Item("Markup") & "")
                                retAHead(52) = (.Item("FixPrice"))
                                retAHead(22) = Val(.Item("Price1") & "")
                                retAHead(23) = Val(.Item("Price2") & "")
                                retAHead(24) = Val(.Item("Price3") & "")
                                retAHead(25) = Val(.Item("Price4") & "")
                                retAHead(26) = Val(.Item("Price5") & "")
                                retAHead(27) = Val(.Item("Price6") & "")
                                retAHead(28) = Val(.Item("AveCost") & "")
                                retAHead(29) = Val(.Item("LastCost") & "")
                                retAHead(30) = Val(.Item("CurrCost") & "")
                                retAHead(31) = .Item("TaxCode") & ""
                                retAHead(32) = .Item("PriceLvl") & ""

                                retAHead(37) = .Item("LPurDate") & ""
                                retAHead(38) = Trim(.Item("SuppPart") & "")
                                retAHead(39) = Val(.Item("SuppFOB") & "")
                                retAHead(40) = Val(.Item("SuppCost") & "")
                                retAHead(41) = Trim(.Item("UnitQty") & "")
                                ' This is the quantity calculated above, not a stored field.
                                retAHead(42) = OrderQty
                                retAHead(43) = Val(.Item("UID") & "")
                                retAHead(44) = Trim(.Item("Barcode") & "")


                                retAHead(45) = Trim(.Item("SubGroup") & "")
                                retAHead(48) = Trim(.Item("Deposit") & "")
                                retAHead(53) = Trim(.Item("Duty") & "")

                                ' sqlArea is non-empty only when a named area was queried.
                                ' Otherwise createAreaQtyDRV gets an empty area and an unassigned
                                ' row array.
                                If sqlArea > "" Then
                                    retAHead(46) = createAreaQtyDRV(WHArea, dset.Tables(0).Rows(i), areadetails.FindRows(.Item("Part")))
                                Else
                                    Dim tmp As DataRowView()
                                    retAHead(46) = createAreaQtyDRV("", dset.Tables(0).Rows(i), tmp)
                                End If
                                ' Joining now captures this record's values before the buffer is
                                ' overwritten by the next product.
                                retA(orderResp) = String.Join("~_", retAHead)
                            End If

                        End If
                    End With
                Next
            End If
            myTimer.Stop()

            ' Trims the unused slots so the output holds just the header and the records written,
            ' for example 4 elements for 3 records.
            ReDim Preserve retA(orderResp)
            returns = String.Join("~|", retA)

            sqldb.close()

            GenerateMinMaxOrderSQL = returns

        Catch ex As Exception
            ' The error is logged with the class and method name, and the caller can detect the
            ' failure from the leading "!".
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            returns = "!" & ex.Message
            sqldb.close()

        End Try

        GenerateMinMaxOrderSQL = returns

    End Function


End Class
