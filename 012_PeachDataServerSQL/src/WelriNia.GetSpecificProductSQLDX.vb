' Looks up one product by part code and returns it as a two-line text table for a client: a header
' line of field names, then the matching data line. Both lines are built in one 69-slot RowData
' array. Stock figures come from the Product row, or from the ProdCsgn row when a warehouse area
' is given. Customer pricing runs only when a customer code is supplied: CalcPriceDR, the
' last-invoiced price, SpecPriceArrayDR over CustPrce rows, date-bounded promo prices, the price-F
' rule, rebate and markup are applied in that order. The class-level pricing fields are cleared
' first and copied into the row at the end.
Imports System.IO
Imports System.IO.Compression
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports System.Security.Cryptography.SymmetricAlgorithm
Imports System.Math
Imports GemBox.Spreadsheet


Partial Public Class WelriNia

    ''' <summary>
    ''' Fields within a line are joined with "~_" and the two lines with "~|". Any exception closes
    ''' the database and returns "!" followed by the message, so callers can tell an error from data
    ''' by its first character.
    ''' </summary>
    Friend Function GetSpecificProductSQLDX(ByVal srchPart As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single, Optional PricingDate As String = "") As String
        Dim PBSInfo As New DataTable
        Dim PBSInfo1 As New DataTable
        Dim PBSInfo3 As New DataTable
        Dim PBSInfo4 As New DataTable
        Dim ProdCSGN As New DataTable
        Dim ProdCsgn1 As New DataTable
        Dim ProdAlt As New DataTable
        Dim CustPrceCust As New DataTable
        Dim CustomerInfo As New DataTable
        Dim sqlStr As String = ""
        Dim cmdStr As String = ""
        Dim cmdLine As String = ""
        ' Product pictures are looked for in a "pics" folder under the application's base
        ' directory, named after the trimmed part code plus ".jpg".
        Dim BaseDirectory As String = AppDomain.CurrentDomain.BaseDirectory + "pics\"
        Dim returnStr As String = ""
        ' The customer code arrives with three characters swapped, and they are restored before
        ' any lookup: '^' becomes '&', '`' becomes '<' and '~' becomes '='. For example "A^B" is
        ' searched as "A&B".
        CustCode = CustCode.Replace("^", "&").Replace("`", "<").Replace("~", "=")
        Try
            ' The connection opened here is closed on both the success path and the error path, so
            ' every return leaves sqldb closed.
            sqldb.open(DBLocation, "")
            ' Each of these three settings tables is read with Rows(0) further down, so each is
            ' expected to hold at least one row.
            PBSInfo = sqldb.getData("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2 from Info", "").Tables(0)
            PBSInfo1 = sqldb.getData("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo", "").Tables(0)
            PBSInfo3 = sqldb.getData("Select UseLowestPriceAS,FixedPriceUsePriceLvl from BusInfo", "").Tables(0)
            ' NO_OF_FIELDS is the array's upper bound, not its length, so RowData has 69 slots (0
            ' to 68) and the header has 69 names.
            Const NO_OF_FIELDS = 68
            Dim ReturnData(1) As Object
            Dim RowData(NO_OF_FIELDS) As Object
            ' Slot positions are the contract with the client: header name i labels data value i.
            ' Slots 31 and 48 both carry the name "taxcode".
            RowData(0) = "1"
            RowData(1) = "part"
            RowData(2) = "refpart"
            RowData(3) = "descr"
            RowData(4) = "grpcode"
            RowData(5) = "prefsupp"
            RowData(6) = "location"
            RowData(7) = "instkqty"
            RowData(8) = "available"
            RowData(9) = "localinstkqty"
            RowData(10) = "localavailable"
            RowData(11) = "weight"
            RowData(12) = "packsize"
            RowData(13) = "volume"
            RowData(14) = "picturefile"
            RowData(15) = "notes"
            RowData(16) = "markup"
            RowData(17) = "minlvlqty"
            RowData(18) = "maxlvlqty"
            RowData(19) = "suppordqty"
            RowData(20) = "custordqty"
            RowData(21) = "bkordqty"
            RowData(22) = "price1"
            RowData(23) = "price2"
            RowData(24) = "price3"
            RowData(25) = "price4"
            RowData(26) = "price5"
            RowData(27) = "price6"
            RowData(28) = "avecost"
            RowData(29) = "lastcost"
            RowData(30) = "currcost"
            RowData(31) = "taxcode"
            RowData(32) = "pricelvl"
            RowData(33) = "salqtymtd"
            RowData(34) = "salqtyytd"
            RowData(35) = "salqtyly"
            RowData(36) = "avesale"
            RowData(37) = "lpurdate"
            RowData(38) = "supppart"
            RowData(39) = "suppfob"
            RowData(40) = "suppcost"
            RowData(41) = "unitqty"
            RowData(42) = "orderqty"
            RowData(43) = "refprice"
            RowData(44) = "price"
            RowData(45) = "disc"
            RowData(46) = "qtypricelevels"
            RowData(47) = "barcode"
            RowData(48) = "taxcode"
            RowData(49) = "subgroup"
            RowData(50) = "tag"
            RowData(51) = "customerpart"
            RowData(52) = "uid"
            RowData(53) = "areaqtyavailable"
            RowData(54) = "customerpricelevel"
            RowData(55) = "zerostock"
            RowData(56) = "areadetails"
            RowData(57) = "deposit"
            RowData(58) = "useqtymtd"
            RowData(59) = "useqtyytd"
            RowData(60) = "useqtyly"
            RowData(61) = "duty"
            RowData(62) = "kitparts"
            RowData(63) = "kitmanual"
            RowData(64) = "promoline"
            RowData(65) = "baseprice"
            RowData(66) = "packingdetails"
            RowData(67) = "seriallist"
            RowData(68) = "suppcsgnqty"
            ' The header line is captured before the array is reused, so it always goes out even
            ' when no product is found.
            ReturnData(0) = String.Join("~_", RowData)
            ' Every slot is blanked so the same array can hold the data line. If the part is
            ' missing, the data line is 69 empty values.
            For i = 0 To RowData.Length - 1
                RowData(i) = ""
            Next i
            sqlStr = ""
            sqlStr = sqlStr + " Select Part, Uid, Oem , Descr, Grpcode, Subgroup, Prefsupp, Location, Barcode, PriceLVL, Tag, Deposit, Duty,KitManual, "
            sqlStr = sqlStr + " InStkQty,CustOrdQty,BkOrdQty,SuppOrdQty,JCOrdQty,MinLvlQty, MaxLvlQty, MarkUp, UnitQty, TaxCode, ZeroStock, "
            sqlStr = sqlStr + " Notes, Weight, Packsize, Volume, Picturefile, Price1,Price2, Price3, Price4, Price5, Price6, AveCost, LastCost, CurrCost, "
            sqlStr = sqlStr + " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
            sqlStr = sqlStr + " SalQtyMtd, SalQtyYtd, SalQtyLY,UseQtyMtd,UseQtyYtd,UseQtyLY, AveSale, FPurDate, LPurDate,FSaleDate, LSaleDate,PriceFRetail,SuppCsgnQty "
            ' Single quotes in the part code are doubled so the code can sit inside the quoted SQL
            ' literal. The other lookups below use the same escaping.
            sqlStr = sqlStr + " from Product where Part ='" + Replace(srchPart, "'", "''") + "'"
            ProdCSGN = sqldb.getData(sqlStr, "").Tables(0).Copy
            If ProdCSGN.Rows.Count > 0 Then
                ' Only the first matching row is used if several products share the part code.
                With ProdCSGN.DefaultView(0)
                    RowData(0) = 1
                    RowData(1) = Trim(.Item("Part") & "")
                    RowData(2) = Trim(.Item("OEM") & "")
                    RowData(3) = fnPad(.Item("Descr") & "")
                    RowData(4) = fnPad(.Item("GrpCode") & "")
                    RowData(5) = fnPad(.Item("PrefSupp") & "")
                    RowData(6) = fnPad(.Item("Location") & "")
                    ' "#####0" rounds to a whole number, e.g. 7.6 becomes "8".
                    RowData(7) = Format(Val(.Item("InStkQty") & ""), "#####0")
                    ' Available stock is in-stock less customer and job orders, e.g. 50 - 12 - 3 =
                    ' 35.
                    RowData(8) = Format(Val(.Item("InStkQty") & "") - Val(.Item("CustOrdQty") & "") - Val(.Item("JCOrdQty") & ""), "#####0")
                    ' With a warehouse area given, the area's ProdCsgn row replaces the
                    ' product-wide quantities in slots 9, 10, 17-21, 33-36, 58-60 and 68. Slots 7
                    ' and 8 stay product-wide either way.
                    If WHArea > "" Then
                        cmdStr = "Select Part, InStkQty,CustOrdQty,BkOrdQty,SuppOrdQty,JCOrdQty,MinLvlQty, MaxLvlQty,SalQtyMtd,SalQtyYtd,SalQtyLY,UseQtyMtd,UseQtyYtd,UseQtyLY,AveSale,SuppCsgnQty "
                        cmdStr = cmdStr + "from ProdCsgn where Part ='" & Replace(.Item("Part") & "", "'", "''") & "' and Area ='" & Replace(WHArea, "'", "''") & "'"
                        ProdCsgn1 = sqldb.getData(cmdStr, "").Tables(0)
                        If ProdCsgn1.Rows.Count > 0 Then
                            RowData(9) = formatN1(Val(ProdCsgn1.Rows(0).Item("InStkQty") & ""))
                            RowData(10) = formatN1(Val(ProdCsgn1.Rows(0).Item("InStkQty") & "") - Val(ProdCsgn1.Rows(0).Item("CustOrdQty") & "") - Val(ProdCsgn1.Rows(0).Item("JCOrdQty") & ""))
                            RowData(17) = formatN1(Val(ProdCsgn1.Rows(0).Item("MinLvlQty") & ""))
                            RowData(18) = formatN1(Val(ProdCsgn1.Rows(0).Item("MaxLvlQty") & ""))
                            RowData(19) = formatN1(Val(ProdCsgn1.Rows(0).Item("SuppOrdQty") & ""))
                            RowData(20) = formatN1(Val(ProdCsgn1.Rows(0).Item("CustOrdQty") & ""))
                            RowData(21) = formatN1(Val(ProdCsgn1.Rows(0).Item("BkOrdQty") & ""))
                            RowData(33) = formatN1(Val(ProdCsgn1.Rows(0).Item("SalQtyMtd") & ""))
                            RowData(34) = formatN1(Val(ProdCsgn1.Rows(0).Item("SalQtyYtd") & ""))
                            RowData(35) = formatN1(Val(ProdCsgn1.Rows(0).Item("SalQtyLY") & ""))
                            RowData(36) = formatN1(Val(ProdCsgn1.Rows(0).Item("AveSale") & ""))
                            RowData(58) = formatN1(Val(ProdCsgn1.Rows(0).Item("UseQtyMtd") & ""))
                            RowData(59) = formatN1(Val(ProdCsgn1.Rows(0).Item("UseQtyYtd") & ""))
                            RowData(60) = formatN1(Val(ProdCsgn1.Rows(0).Item("UseQtyLY") & ""))
                            RowData(68) = formatN1(Val(ProdCsgn1.Rows(0).Item("SuppCsgnQty") & ""))
                        Else
                            ' When the area has no row, only slots 9, 10 and 17-21 are set to 0.
                            ' The sales, usage, average and consignment slots keep the empty value
                            ' from the reset.
                            RowData(9) = 0
                            RowData(10) = 0
                            RowData(17) = 0
                            RowData(18) = 0
                            RowData(19) = 0
                            RowData(20) = 0
                            RowData(21) = 0
                        End If
                    Else
                        RowData(9) = formatN1(Val(.Item("InStkQty") & ""))
                        RowData(10) = formatN1(Val(.Item("InStkQty") & "") - Val(.Item("CustOrdQty") & "") - Val(.Item("JCOrdQty") & ""))
                        RowData(17) = formatN1(Val(.Item("MinLvlQty") & ""))
                        RowData(18) = formatN1(Val(.Item("MaxLvlQty") & ""))
                        RowData(19) = formatN1(Val(.Item("SuppOrdQty") & ""))
                        RowData(20) = formatN1(Val(.Item("CustOrdQty") & ""))
                        RowData(21) = formatN1(Val(.Item("BkOrdQty") & ""))
                        RowData(33) = formatN1(Val(.Item("SalQtyMtd") & ""))
                        RowData(34) = formatN1(Val(.Item("SalQtyYtd") & ""))
                        RowData(35) = formatN1(Val(.Item("SalQtyLY") & ""))
                        RowData(58) = formatN1(Val(.Item("UseQtyMtd") & ""))
                        RowData(59) = formatN1(Val(.Item("UseQtyYtd") & ""))
                        RowData(60) = formatN1(Val(.Item("UseQtyLY") & ""))
                        RowData(36) = formatN1(Val(.Item("AveSale") & ""))
                        RowData(68) = formatN1(Val(.Item("SuppCsgnQty") & ""))
                    End If

                    RowData(11) = .Item("Weight") & ""
                    RowData(12) = .Item("PackSize") & ""
                    RowData(13) = .Item("Volume") & ""
                    ' Slot 14 holds just the file name, and only when that file actually exists on
                    ' disk.
                    If File.Exists(BaseDirectory + Trim(.Item("Part") & "") + ".jpg") Then
                        RowData(14) = Trim(.Item("Part") & "") + ".jpg"
                    Else
                        RowData(14) = ""
                    End If
                    RowData(15) = Trim(.Item("Notes") & "")
                    RowData(16) = Trim(.Item("Markup") & "")
                    ' "#####.#0" always shows two decimals, e.g. 12.5 becomes "12.50".
                    RowData(22) = Format(Val(.Item("Price1") & ""), "#####.#0")
                    RowData(23) = Format(Val(.Item("Price2") & ""), "#####.#0")
                    RowData(24) = Format(Val(.Item("Price3") & ""), "#####.#0")
                    RowData(25) = Format(Val(.Item("Price4") & ""), "#####.#0")
                    RowData(26) = Format(Val(.Item("Price5") & ""), "#####.#0")
                    RowData(27) = Format(Val(.Item("Price6") & ""), "#####.#0")
                    RowData(28) = Format(Val(.Item("AveCost") & ""), "#####.#0")
                    RowData(29) = Format(Val(.Item("LastCost") & ""), "#####.#0")
                    RowData(30) = Format(Val(.Item("CurrCost") & ""), "#####.#0")
                    RowData(31) = .Item("TaxCode") & ""
                    RowData(32) = .Item("PriceLvl") & ""
                    RowData(37) = .Item("LPurDate") & ""
                    ' Supplier and pricing slots start empty and are filled only by the supplier
                    ' and customer branches below.
                    RowData(38) = ""
                    RowData(39) = ""
                    RowData(40) = ""
                    RowData(41) = Trim(.Item("UnitQty") & "")
                    ' The requested pricing quantity is echoed back unchanged in orderqty.
                    RowData(42) = PricingQty
                    RowData(43) = ""
                    RowData(44) = ""
                    RowData(45) = ""
                    RowData(46) = ""
                    RowData(47) = Trim(.Item("BarCode") & "")
                    RowData(48) = Trim(.Item("TaxCode") & "")
                    RowData(49) = Trim(.Item("SubGroup") & "")
                    RowData(50) = Trim(.Item("Tag") & "")
                    RowData(55) = .Item("ZeroStock") & ""
                    RowData(57) = Trim(.Item("Deposit") & "")
                    RowData(61) = Trim(.Item("Duty") & "")
                    RowData(63) = Trim(.Item("KitManual") & "")
                    RowData(51) = ""

                    ' The customer's own part code is looked up only when the CustomerPart setting
                    ' is on. Otherwise slot 51 stays empty.
                    If PBSInfo1.Rows(0).Item("CustomerPart") = True Then
                        sqlStr = "Select custpart from custprce where custcode ='" + Replace(CustCode, "'", "''") + "' and part ='" + Replace(Trim(.Item("Part") & ""), "'", "''") + "'"
                        CustPrceCust = sqldb.getData(sqlStr, "").Tables(0).Copy
                        If CustPrceCust.Rows.Count > 0 Then
                            RowData(51) = Trim(CustPrceCust.Rows(0).Item("CustPart") & "")
                        End If
                    End If

                    RowData(52) = Val(.Item("UID") & "")
                    ' The two area helpers receive the same first product row and warehouse area.
                    ' Their text goes out as-is in slots 53 and 56.
                    RowData(53) = createAreaQtySQL(WHArea, ProdCSGN.DefaultView(0), DBLocation, Nothing)

                    RowData(56) = createAreaDetailsSQL(WHArea, ProdCSGN.DefaultView(0), DBLocation, Nothing)
                    RowData(66) = createpackingDetailsSQL(Trim(.Item("Part") & ""), DBLocation)
                    RowData(67) = "False"
                    ' Serial numbers are checked only for tagged products. Slot 67 becomes "True"
                    ' when at least one serialnumbers row for the part has a suppcode sorting
                    ' after '.'.
                    If .Item("Tag") = True Then
                        sqlStr = "Select * from serialnumbers where part ='" + Replace(Trim(.Item("Part") & ""), "'", "''") + "' and suppcode >'.' "
                        Dim dtSerial As DataTable = sqldb.getData(sqlStr, "").Tables(0).Copy
                        If dtSerial.Rows.Count > 0 Then
                            RowData(67) = "True"
                        End If
                    End If

                    ' With a supplier code, that supplier's part, FOB and cost come from ProdAlt.
                    ' If the supplier has no ProdAlt row, slot 38 falls back to the product's own
                    ' part code and slots 39-40 stay empty.
                    If SuppCode > "" Then
                        sqlStr = "Select SuppPart,SuppCost,SuppFOB from ProdAlt where SuppProd = '" + Replace(srchPart, "'", "''") + "' and SuppCode = '" + Replace(SuppCode, "'", "''") + "'"
                        ProdAlt = sqldb.getData(sqlStr, "").Tables(0).Copy
                        If ProdAlt.Rows.Count > 0 Then
                            RowData(38) = Trim(ProdAlt.Rows(0).Item("SuppPart") & "")
                            RowData(39) = Format(Val(ProdAlt.Rows(0).Item("SuppFOB") & ""), "#####.#0")
                            RowData(40) = Format(Val(ProdAlt.Rows(0).Item("SuppCost") & ""), "#####.#0")
                        Else
                            RowData(38) = Trim(.Item("Part") & "")
                        End If
                    End If

                    ' These class-level pricing values are cleared before any pricing call.
                    ' Whatever the pricing calls below leave in them is what reaches slots 45, 46
                    ' and 54.
                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    ' All customer pricing, and the kit list in slot 62, are produced only when a
                    ' customer code is given. Without one, those slots stay empty.
                    If CustCode > "" Then
                        Dim mDiv As Integer = 0
                        BasePrice = 0
                        Dim noPromoPrice As Double = 0
                        sqlStr = "Select CustCode, PriceLvl, PriceAs, PriceAs2,PromoAS, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,PrimarySupplierPriceF,EnforcePriceF from Customer where Custcode = '" + Replace(CustCode, "'", "''") + "'"
                        CustomerInfo = sqldb.getData(sqlStr, "").Tables(0).Copy
                        ' Both the reference price and the working price start from Price1. The
                        ' working price is then replaced by the customer-level price from
                        ' CalcPriceDR.
                        CRefPrice = Val(.Item("Price1") & "")
                        noPromoPrice = Val(.Item("Price1") & "")
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        noPromoPrice = CalcPriceDR(CustomerInfo.Rows(0).Item("PriceLvl") & "", noPromoPrice, PBSInfo, ProdCSGN.DefaultView(0), CustomerInfo, PBSInfo1, PBSInfo3, PricingQty, "", False)
                        If CustomerInfo.Rows(0).Item("PriceLastInvoiced") = True Then
                            ' With PriceLastInvoiced on, the most recent 'IE' stock transaction
                            ' for this customer and part is used. It must fall within the three
                            ' months before the system date in Info.PbsDate and is written as a
                            ' #-delimited date literal. Its RefPrice and Price override the
                            ' computed pair.
                            sqlStr = "Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" + Replace(Trim(CustomerInfo.Rows(0).Item("CustCode") & ""), "'", "''") + "' and Part ='" & Replace(.Item("Part") & "", "'", "''") & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, (PBSInfo.Rows(0).Item("PbsDate") & "")), "dd/MMM/yyyy") & "# Order By DueDate Desc "
                            Dim dtSTkTrans As DataTable = sqldb.getData(sqlStr, "").Tables(0).Copy
                            If dtSTkTrans.Rows.Count > 0 Then
                                CRefPrice = Val(dtSTkTrans.Rows(0).Item("RefPrice") & "")
                                noPromoPrice = Val(dtSTkTrans.Rows(0).Item("Price") & "")
                            End If
                        End If

                        If CustomerInfo.Rows.Count > 0 Then
                            Dim CustomerGroup As String
                            ' Special-price rows are matched on a group chosen by settings: the
                            ' product's PriceLvl when Info.PriceLvl is on, else the preferred
                            ' supplier when PriceBySupplier is on, else the product group code.
                            If PBSInfo.Rows(0).Item("PriceLvl") = True Then
                                CustomerGroup = Trim(.Item("PriceLvl") & "")
                            ElseIf PBSInfo1.Rows(0).Item("PriceBySupplier") = True Then
                                CustomerGroup = Trim(.Item("PrefSupp") & "")
                            Else
                                CustomerGroup = Trim(.Item("GrpCode") & "")
                            End If
                            sqlStr = "SELECT CustCode,[Group],SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode FROM CustPrce "
                            ' Rows count when they belong to the customer, the PriceAs or PriceAs2
                            ' customers, or the customer's promo code, and also match the part,
                            ' the chosen group, or the '*' group with the product's subgroup.
                            sqlStr = sqlStr + "WHERE ((CustCode = '" + Replace(Trim(CustomerInfo.Rows(0).Item("Custcode") & ""), "'", "''") + "'"
                            If Trim(CustomerInfo.Rows(0).Item("PriceAs") & "") > "" Then
                                sqlStr = sqlStr + " or CustCode = '" & Replace(CustomerInfo.Rows(0).Item("PriceAs") & "", "'", "''") & "'"
                            End If
                            If Trim(CustomerInfo.Rows(0).Item("PriceAs2") & "") > "" Then
                                sqlStr = sqlStr + " or CustCode = '" & Replace(CustomerInfo.Rows(0).Item("PriceAs2") & "", "'", "''") & "'"
                            End If
                            If Trim(CustomerInfo.Rows(0).Item("PromoAS") & "") > "" Then
                                sqlStr = sqlStr + " or PromoCode = '" + Replace(Trim(CustomerInfo.Rows(0).Item("PromoAS") & ""), "'", "''") + "'"
                            End If
                            sqlStr = sqlStr + ")"
                            sqlStr = sqlStr + " and (Part = '" + Replace(Trim(.Item("Part") & ""), "'", "''") + "'"
                            If CustomerGroup > "" Then sqlStr = sqlStr + " or [Group] = '" + Replace(CustomerGroup, "'", "''") + "'"
                            ' The subgroup clause is skipped when the subgroup contains '|'.
                            If Trim(.Item("SubGroup") & "") > "" And InStr(Trim(.Item("SubGroup") & ""), "|") = 0 Then sqlStr = sqlStr + " or (Group = '*' and subgroup='" + Replace(Trim(.Item("SubGroup") & ""), "'", "''") + "')"
                            sqlStr = sqlStr + "))"
                            ' Rows are ordered by part, group, subgroup, then quantity break as a
                            ' number, so "10" sorts after "5". SpecPriceArrayDR receives them in
                            ' this order.
                            sqlStr = sqlStr + " ORDER BY  Part, [Group] ASC, SubGroup, val(qtyprice & '') ASC"
                            CustPrceCust = sqldb.getData(sqlStr, "").Tables(0)
                            mDiv = CustPrceCust.Rows.Count
                            Dim mPrice As Double = 0
                            With CustPrceCust.DefaultView
                                If .Count > 0 Then
                                    ' A non-zero result from SpecPriceArrayDR replaces the working
                                    ' price. Zero leaves the CalcPriceDR or last-invoiced price in
                                    ' place.
                                    mPrice = SpecPriceArrayDR(CustomerInfo.Rows(0).Item("PriceLvl") & "", noPromoPrice, PBSInfo, ProdCSGN.DefaultView(0), CustomerInfo, PBSInfo1, PBSInfo3, CustPrceCust.DefaultView, PricingQty, .Count, "", False)
                                    If mPrice <> 0 Then
                                        noPromoPrice = mPrice
                                    End If
                                End If

                            End With
                            ' Only the first letter of the customer's price level, upper-cased,
                            ' picks the promo column.
                            Dim CustPLvl As String = UCase(Mid((CustomerInfo.Rows(0).Item("PriceLvl") & ""), 1, 1))
                            Dim idate As Date
                            Dim ddate As Date
                            Dim Fdate As Date
                            Dim fPromoPrice As Double = 0
                            Dim pricehit As Boolean = False
                            ' A promo applies only if the customer allows promos and both product
                            ' promo dates parse as dates.
                            If CustomerInfo.Rows(0).Item("NoPromo") = False And IsDate((.Item("ProstDate") & "")) And IsDate((.Item("ProFinDate") & "")) Then
                                idate = .Item("ProstDate")
                                ddate = .Item("ProFinDate")
                                Fdate = PBSInfo.Rows(0).Item("pbsdate")
                                ' A parseable PricingDate replaces the system date, so prices can
                                ' be quoted for another day.
                                If IsDate(PricingDate) Then
                                    Fdate = PricingDate
                                End If

                                ' The window is inclusive at both ends. Levels G to K sort
                                ' strictly between "F" and "L" and are treated as level A, e.g.
                                ' "H" uses Promo1. Any other letter outside A-F also falls back to
                                ' Promo1.
                                If Fdate >= idate And Fdate <= ddate Then
                                    If CustPLvl > "F" And CustPLvl < "L" Then
                                        CustPLvl = "A"
                                    End If
                                    fPromoPrice = Val(.Item("Promo1") & "")
                                    If CustPLvl = "A" Then
                                        fPromoPrice = Val(.Item("Promo1") & "")
                                    End If
                                    If CustPLvl = "B" Then
                                        fPromoPrice = Val(.Item("Promo2") & "")
                                    End If
                                    If CustPLvl = "C" Then
                                        fPromoPrice = Val(.Item("Promo3") & "")
                                    End If
                                    If CustPLvl = "D" Then
                                        fPromoPrice = Val(.Item("Promo4") & "")
                                    End If
                                    If CustPLvl = "E" Then
                                        fPromoPrice = Val(.Item("Promo5") & "")
                                    End If
                                    If CustPLvl = "F" Then
                                        fPromoPrice = Val(.Item("Promo6") & "")
                                    End If
                                End If
                                ' A promo wins only when it is positive and cheaper than the
                                ' current price. It then also becomes BasePrice, clears the
                                ' discount text, and marks pricehit, which is sent in slot 64.
                                If fPromoPrice > 0 And fPromoPrice < noPromoPrice Then
                                    pricehit = True
                                    noPromoPrice = fPromoPrice
                                    BasePrice = fPromoPrice
                                    CustomerDisc = ""
                                End If
                            End If

                            ' Price 6 is considered only when the customer has
                            ' PrimarySupplierPriceF, the product has PriceFRetail and Price6 is
                            ' positive. If PrntRetail is on, Price6 becomes the reference price.
                            If CustomerInfo.Rows(0).Item("PrimarySupplierPriceF") = True And Val(.Item("Price6") & "") > 0 And .Item("PriceFRetail") = True Then
                                If PBSInfo.Rows(0).Item("PrntRetail") = True Then
                                    CRefPrice = Val(.Item("Price6") & "")
                                End If
                                ' Price6 becomes the selling price in two cases. The first is when
                                ' no promo and no special price applied and the customer's level
                                ' is blank or "A". The second is when EnforcePriceF is on and
                                ' either no promo applied or Price6 is below the current price.
                                ' Both cases clear BasePrice, the discount and the level.
                                If ((pricehit = False And mPrice = 0) And (Trim(CustomerInfo.Rows(0).Item("PriceLvl") & "") = "" Or Trim(CustomerInfo.Rows(0).Item("PriceLvl") & "") = "A")) Or (CustomerInfo.Rows(0).Item("EnforcePriceF") = True And (pricehit = False Or Val(.Item("Price6") & "") < noPromoPrice)) Then
                                    CRefPrice = Val(.Item("Price6") & "")
                                    noPromoPrice = Val(.Item("Price6") & "")
                                    BasePrice = 0
                                    CustomerDisc = ""
                                    CustomerPLvl = ""
                                End If
                            End If

                            ' A rebate, applied only when RebateYN is set, scales each price down
                            ' by that percentage and rounds it to 0.01. Products with price level
                            ' "N" are excluded. For example, 20.00 with a 10 rebate gives 20 * 90
                            ' / 100 = 18.00.
                            If RebateYN = True And Val(CustomerInfo.Rows(0).Item("Rebate") & "") <> 0 And Trim(.Item("PriceLvl") & "") <> "N" Then
                                noPromoPrice = noPromoPrice * (100 - Val(CustomerInfo.Rows(0).Item("Rebate") & "")) / 100
                                noPromoPrice = Rounding(noPromoPrice, 0.01)
                                BasePrice = BasePrice * (100 - Val(CustomerInfo.Rows(0).Item("Rebate") & "")) / 100
                                BasePrice = Rounding(BasePrice, 0.01)
                                CRefPrice = CRefPrice * (100 - Val(CustomerInfo.Rows(0).Item("Rebate") & "")) / 100
                                CRefPrice = Rounding(CRefPrice, 0.01)
                            End If
                            ' Markup is added only for products whose price level is "N" or "Y",
                            ' and only when a POLData folder exists under the database location.
                            ' For example, 18.00 with a markup of 25 gives 22.50.
                            If Val(.Item("Markup") & "") <> 0 And (Trim(.Item("PriceLvl") & "") = "N" Or Trim(.Item("PriceLvl") & "") = "Y") Then
                                Dim di As New IO.DirectoryInfo(DBLocation & "\POLData")
                                If di.Exists = True Then
                                    noPromoPrice = noPromoPrice * (100 + Val(.Item("Markup") & "")) / 100
                                    noPromoPrice = Rounding(noPromoPrice, 0.01)
                                    BasePrice = noPromoPrice * (100 + Val(.Item("Markup") & "")) / 100
                                    BasePrice = Rounding(noPromoPrice, 0.01)
                                End If
                            End If
                            ' The reference price is raised to the selling price when it is lower,
                            ' so the reference price is never below the selling price.
                            If CRefPrice < noPromoPrice Then
                                CRefPrice = noPromoPrice
                            End If
                            If CRefPrice < noPromoPrice Then
                                CRefPrice = noPromoPrice
                            End If

                            RowData(43) = Format(CRefPrice, "#####0.00")
                            RowData(44) = Format(noPromoPrice, "#####0.00")
                            RowData(45) = CustomerDisc
                            RowData(46) = QtyPriceLevels
                            RowData(54) = CustomerPLvl
                            ' The Boolean pricehit and the numeric BasePrice go through
                            ' String.Join unformatted, so they appear as "True"/"False" and a
                            ' plain number.
                            RowData(64) = pricehit
                            RowData(65) = BasePrice
                        End If

                        Dim strKitDetails As String
                        strKitDetails = ""
                        ' Kit components are listed as "KitPart:KitQty" pairs joined by commas in
                        ' KitPart order, e.g. "A1:2,B7:1". A non-kit part gives an empty string.
                        sqlStr = "Select KitPart,KitQty from Kit where KitCode ='" + Replace(Trim(.Item("Part") & ""), "'", "''") + "' Order by KitPart"
                        Dim dtKit As DataTable = sqldb.getData(sqlStr, "").Tables(0)
                        Dim i As Integer = 0
                        If dtKit.Rows.Count > 0 Then
                            For i = 0 To dtKit.Rows.Count - 1
                                If strKitDetails > "" Then strKitDetails = strKitDetails + ","
                                strKitDetails = strKitDetails & dtKit.Rows(i).Item("KitPart") & ":" & dtKit.Rows(i).Item("KitQty")
                            Next
                        End If
                        RowData(62) = strKitDetails
                    End If
                End With
            End If

            sqldb.close()
            ' The data line is joined only after the connection is closed. ReturnData(0) already
            ' holds the header line.
            ReturnData(1) = String.Join("~_", RowData)
            returnStr = String.Join("~|", ReturnData)

            GetSpecificProductSQLDX = returnStr
        Catch e As Exception
            sqldb.close()
            GetSpecificProductSQLDX = "!" + e.Message
        End Try
    End Function


End Class
