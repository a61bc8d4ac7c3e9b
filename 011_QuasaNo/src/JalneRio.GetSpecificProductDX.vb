' Looks up one product by its part code in the PBS.Mdb Access database and returns it as a
' delimited string: a header row of 78 field names, then a data row of stock, cost, pricing, kit
' and packing values for that part. A read-lock check runs first. The database path is then
' normalised, the settings and product tables are opened, and the product is sought on its Part
' index. When a customer code is given, the price passes through a fixed chain of steps, any of
' which may replace the working price: CalcPrice, last-invoiced price, customer price rows through
' SpecPriceArray, promotion, price F, rebate, markup and cycle price. Several pricing values are
' class-level members rather than locals (CustomerDisc, CustomerPLvl, QtyPriceLevels, basePrice,
' CRefPrice, ClearCustomerPLvl, CustSpecialPriceOverPQty); they are reset here and their final
' values are written into the output. Every failure comes back as a string starting with "!", the
' same marker getLockStatus uses.
Imports System.IO
Imports System.Reflection

Partial Public Class JalneRio

#Region "** OnlineBuy Products **"

    ''' <summary>
    ''' Fields within a row are joined by "~_" and the rows by "~|". WHArea selects a ProdCsgn area
    ''' row for the local quantities. CustCode switches on customer pricing, SuppCode adds supplier
    ''' part details and RebateYN lets the customer rebate apply. PricingQty, PricingDate and
    ''' FuturePricing are handed to the pricing helpers; PricingDate also sets the day on which the
    ''' promotion window is tested.
    ''' </summary>
    Friend Function GetSpecificProductDX(ByVal srchPart As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal CustCode As String, _
                                          ByVal SuppCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single, _
                                          Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As String


        '//********************************************************
        Dim ProdDB As Microsoft.Office.Interop.Access.Dao.Database
        Dim snpCustomer As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim snpStkTrans As Microsoft.Office.Interop.Access.Dao.Recordset

        Dim snpInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim snpPBSInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim snpBusinfo As Microsoft.Office.Interop.Access.Dao.Recordset

        Dim snpProduct As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim snpProdAlt As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim snpProdCsgn As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim snpProdPack As Microsoft.Office.Interop.Access.Dao.Recordset

        Dim snpCustPrce As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim snpTemp As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim iRows As Integer
        Dim i As Integer
        Dim specPrice As Double
        Dim strCustPriceSQL As String
        Dim sProdData As String

        Dim BusinessPrice As Double

        Dim dbLockStatus As String
        Dim Rows() As Object
        Dim sData() As Object
        Dim sSQL As String

        Dim sPriceLevel As String
        Dim CustomerGroupPricing As Boolean

        Dim PromoPrice As Double
        Dim PromoSelection As String
        Dim dPromoTillDate As Date
        Dim dPromoFromDate As Date
        Dim PromoPeriod As Date

        '//********************************************************

        Dim snpUserList As Microsoft.Office.Interop.Access.Dao.Recordset

        '//********************************************************

        Dim Data As Object
        Dim sContData As String

        ' The read-lock status is fetched before anything is opened. A status beginning with "!"
        ' is passed back unchanged as the whole result, so callers see lock refusals and errors in
        ' the same "!" form.
        dbLockStatus = getLockStatus(DBLocation, "READ", "")

        '//********************************************************

        If Mid(dbLockStatus, 1, 1) = "!" Then
            GetSpecificProductDX = dbLockStatus
        Else

            Dim myTimer As New Stopwatch()
            Dim Timer1 As New Stopwatch()
            Dim Timer2 As New Stopwatch()
            Dim Timer3 As New Stopwatch()

            myTimer.Start()
            Timer1.Start()
            Timer2.Start()
            Timer3.Start()

            strCustPriceSQL = ""
            sContData = ""
            specPrice = 0
            CustomerGroupPricing = False
            Dim picStr As String
            picStr = AppDomain.CurrentDomain.BaseDirectory & "pics\"
            sProdData = ""

            ' Undoes the caller's substitutions: "^" becomes "&" and "`" becomes "<", so a search
            ' for "AB^C" seeks part "AB&C". These lines run before the Try, so an exception here
            ' reaches the caller instead of becoming a "!" result.
            srchPart = srchPart.Replace("^", "&").Replace("`", "<")
            CustCode = CustCode.Replace("^", "&").Replace("`", "<")
            SuppCode = SuppCode.Replace("^", "&").Replace("`", "<")

            Try

                ' A "./" prefix means relative to the application base directory: "./data/shop"
                ' becomes the base directory followed by "data\shop".
                If Left(DBLocation, 2) = "./" Then
                    DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                    DBLocation = DBLocation.Replace("/", "\")
                End If
                ' A non-empty location with no backslash is read as a dotted path, with every "."
                ' replaced in place by "\", so "pbs.shop" becomes "pbs\shop". A name with no dot
                ' at all is first given a leading backslash, so "shop" becomes "\shop".
                If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                    If InStr(DBLocation, ".") = 0 Then
                        DBLocation = "\" & DBLocation
                    End If
                    For i = 1 To Len(DBLocation)
                        If Mid(DBLocation, i, 1) = "." Then
                            Mid(DBLocation, i, 1) = "\"
                        End If
                    Next
                End If
                ' An empty location falls back to the default folder.
                If DBLocation = "" Then
                    DBLocation = "c:\pbsvb"
                End If

                ' Opened non-exclusive and read-only, with the password from dbPwd in the connect
                ' string. The file is always PBS.Mdb inside the resolved folder.
                ProdDB = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)

                ' Info, PBSInfo and BusInfo are settings tables. Only the current record of each
                ' is read here, and the recordsets are passed whole to CalcPrice and
                ' SpecPriceArray.
                snpInfo = ProdDB.OpenRecordset("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2 from Info")
                snpPBSInfo = ProdDB.OpenRecordset("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo")
                snpBusinfo = ProdDB.OpenRecordset("Select UseLowestPriceAS,FixedPriceUsePriceLvl from BusInfo")
                ' Product, ProdCsgn and ProdPack are opened as table recordsets with an Index set,
                ' because DAO Seek works only that way. ProdCsgn's Part index is sought with both
                ' part and area, so it has at least two key fields.
                snpProduct = ProdDB.OpenRecordset("Product")
                snpProduct.Index = "Part"

                snpProdCsgn = ProdDB.OpenRecordset("ProdCsgn")
                snpProdCsgn.Index = "Part"
                snpProdPack = ProdDB.OpenRecordset("ProdPack")
                snpProdPack.Index = "Part"

                ' Rows has exactly two slots: the header in slot 0 and the product in slot 1.
                ' sData has 78 slots, numbered 0 to 77. A column's header name and its value must
                ' sit at the same index, so adding a column means widening the ReDim and filling
                ' both sections.
                ReDim Rows(1)
                ReDim sData(77)

                sData(0) = "1"
                sData(1) = "part"
                sData(2) = "refpart"
                sData(3) = "descr"
                sData(4) = "grpcode"
                sData(5) = "prefsupp"
                sData(6) = "location"
                sData(7) = "instkqty"
                sData(8) = "available"
                sData(9) = "localinstkqty"
                sData(10) = "localavailable"
                sData(11) = "weight"
                sData(12) = "packsize"
                sData(13) = "volume"
                sData(14) = "picturefile"
                sData(15) = "notes"
                sData(16) = "markup"
                sData(17) = "minlvlqty"
                sData(18) = "maxlvlqty"
                sData(19) = "suppordqty"
                sData(20) = "custordqty"
                sData(21) = "bkordqty"
                sData(22) = "price1"
                sData(23) = "price2"
                sData(24) = "price3"
                sData(25) = "price4"
                sData(26) = "price5"
                sData(27) = "price6"
                sData(28) = "avecost"
                sData(29) = "lastcost"
                sData(30) = "currcost"
                sData(31) = "fixprice"
                sData(32) = "pricelvl"
                sData(33) = "salqtymtd"
                sData(34) = "salqtyytd"
                sData(35) = "salqtyly"
                sData(36) = "avesale"
                sData(37) = "lpurdate"
                sData(38) = "supppart"
                sData(39) = "suppfob"
                sData(40) = "suppcost"
                sData(41) = "unitqty"
                sData(42) = "orderqty"
                sData(43) = "refprice"
                sData(44) = "price"
                sData(45) = "disc"
                sData(46) = "qtypricelevels"
                sData(47) = "barcode"
                sData(48) = "taxcode"
                sData(49) = "subgroup"
                sData(50) = "tag"
                sData(51) = "customerpart"
                sData(52) = "uid"
                sData(53) = "areaqtyavailable"
                sData(54) = "customerpricelevel"
                sData(55) = "zerostock"
                sData(56) = "areadetails"
                sData(57) = "deposit"
                sData(58) = "useqtymtd"
                sData(59) = "useqtyytd"
                sData(60) = "useqtyly"
                sData(61) = "duty"
                sData(62) = "kitparts"
                sData(63) = "kitmanual"
                sData(64) = "promoline"
                sData(65) = "baseprice"
                sData(66) = "packingdetails"
                sData(67) = "seriallist"
                sData(68) = "suppcsgnqty"
                sData(69) = "jcordqty"
                sData(70) = "altpartcount"
                sData(71) = "codefield"
                sData(72) = "unitsale"
                sData(73) = "m2perbox"
                sData(74) = "m2perpallet"
                sData(75) = "pcsperbox"
                sData(76) = "pcsperm2"
                sData(77) = "labline1"

                ' The header row is built first. Every slot is then cleared, so any column not
                ' filled below goes out as an empty string.
                Rows(0) = String.Join("~_", sData)
                For i = 0 To sData.Length - 1
                    sData(i) = ""
                Next

                ' Exact match on the Part index. On no match Rows(1) stays Nothing, which
                ' String.Join writes as empty, so the result is just the header followed by "~|".
                snpProduct.Seek("=", srchPart)
                If Not snpProduct.NoMatch Then
                    Timer1.Stop()
                    sData(0) = 1
                    sData(1) = Trim(snpProduct.Fields("Part").Value & "")
                    sData(2) = Trim(snpProduct.Fields("OEM").Value & "")
                    sData(3) = fnPad(snpProduct.Fields("Descr").Value & "")
                    sData(4) = fnPad(snpProduct.Fields("GrpCode").Value & "")
                    sData(5) = fnPad(snpProduct.Fields("PrefSupp").Value & "")
                    sData(6) = fnPad(snpProduct.Fields("Location").Value & "")
                    sData(7) = formatN1(Val(snpProduct.Fields("InStkQty").Value & ""))
                    ' Available stock is InStkQty less CustOrdQty and JCOrdQty: with 10, 3 and 2
                    ' it is 5.
                    sData(8) = formatN1(Val(snpProduct.Fields("InStkQty").Value & "") - Val(snpProduct.Fields("CustOrdQty").Value & "") - Val(snpProduct.Fields("JCOrdQty").Value & ""))
                    ' With an area, the local columns come from the ProdCsgn row for this part and
                    ' area. Without one, they repeat the product-wide figures.
                    If WHArea > "" Then
                        snpProdCsgn.Seek("=", snpProduct.Fields("Part").Value & "", WHArea)

                        If Not snpProdCsgn.NoMatch Then
                            sData(9) = formatN1(Val(snpProdCsgn.Fields("Instkqty").Value & ""))
                            sData(10) = formatN1(Val(snpProdCsgn.Fields("Instkqty").Value & "") - Val(snpProdCsgn.Fields("CustOrdQty").Value & "") - Val(snpProdCsgn.Fields("JCOrdQty").Value & ""))
                            sData(17) = formatN1(Val(snpProdCsgn.Fields("MinLvlQty").Value & ""))
                            sData(18) = formatN1(Val(snpProdCsgn.Fields("MaxLvlQty").Value & ""))
                            sData(19) = formatN1(Val(snpProdCsgn.Fields("SuppOrdQty").Value & ""))
                            sData(20) = formatN1(Val(snpProdCsgn.Fields("CustOrdQty").Value & ""))
                            sData(21) = formatN1(Val(snpProdCsgn.Fields("BkOrdQty").Value & ""))
                            sData(33) = formatN1(Val(snpProdCsgn.Fields("SalQtyMtd").Value & ""))
                            sData(34) = formatN1(Val(snpProdCsgn.Fields("SalQtyYtd").Value & ""))
                            sData(35) = formatN1(Val(snpProdCsgn.Fields("SalQtyLY").Value & ""))
                            sData(36) = formatN1(Val(snpProdCsgn.Fields("AveSale").Value & ""))
                            sData(58) = formatN1(Val(snpProdCsgn.Fields("UseQtyMtd").Value & ""))
                            sData(59) = formatN1(Val(snpProdCsgn.Fields("UseQtyYtd").Value & ""))
                            sData(60) = formatN1(Val(snpProdCsgn.Fields("UseQtyLY").Value & ""))
                            sData(68) = formatN1(Val(snpProdCsgn.Fields("SuppCSgnQty").Value & ""))
                            sData(69) = formatN1(Val(snpProdCsgn.Fields("JCOrdQty").Value & ""))
                        Else
                            sData(9) = 0
                            sData(10) = 0
                            sData(17) = 0
                            sData(18) = 0
                            sData(19) = 0
                            sData(20) = 0
                            sData(21) = 0

                        End If
                    Else
                        sData(9) = formatN1(Val(snpProduct.Fields("InStkQty").Value & ""))
                        sData(10) = formatN1(Val(snpProduct.Fields("InStkQty").Value & "") - Val(snpProduct.Fields("CustOrdQty").Value & "") - Val(snpProduct.Fields("JCOrdQty").Value & ""))
                        sData(17) = formatN1(Val(snpProduct.Fields("MinLvlQty").Value & ""))
                        sData(18) = formatN1(Val(snpProduct.Fields("MaxLvlQty").Value & ""))
                        sData(19) = formatN1(Val(snpProduct.Fields("SuppOrdQty").Value & ""))
                        sData(20) = formatN1(Val(snpProduct.Fields("CustOrdQty").Value & ""))
                        sData(21) = formatN1(Val(snpProduct.Fields("BkOrdQty").Value & ""))
                        sData(33) = formatN1(Val(snpProduct.Fields("SalQtyMtd").Value & ""))
                        sData(34) = formatN1(Val(snpProduct.Fields("SalQtyYtd").Value & ""))
                        sData(35) = formatN1(Val(snpProduct.Fields("SalQtyLY").Value & ""))
                        sData(58) = formatN1(Val(snpProduct.Fields("UseQtyMtd").Value & ""))
                        sData(59) = formatN1(Val(snpProduct.Fields("UseQtyYtd").Value & ""))
                        sData(60) = formatN1(Val(snpProduct.Fields("UseQtyLY").Value & ""))
                        sData(36) = formatN1(Val(snpProduct.Fields("AveSale").Value & ""))
                        sData(68) = formatN1(Val(snpProduct.Fields("SuppCsgnQty").Value & ""))
                        sData(69) = formatN1(Val(snpProduct.Fields("JCOrdQty").Value & ""))
                    End If
                    sData(11) = snpProduct.Fields("Weight").Value & ""
                    sData(12) = snpProduct.Fields("PackSize").Value & ""
                    sData(13) = snpProduct.Fields("Volume").Value & ""

                    ' The picture column gets the file name, not the path. It is filled only when
                    ' "<part>.jpg" exists in the pics folder under the application base directory.
                    If System.IO.File.Exists(picStr & Trim(snpProduct.Fields("Part").Value & "") & ".jpg") Then
                        sData(14) = Trim(snpProduct.Fields("Part").Value & "") & ".jpg"
                    Else
                        sData(14) = ""
                    End If

                    sData(15) = Trim(snpProduct.Fields("Notes").Value & "")
                    sData(16) = Trim(snpProduct.Fields("Markup").Value & "")
                    sData(22) = Val(snpProduct.Fields("Price1").Value & "")
                    sData(23) = Val(snpProduct.Fields("Price2").Value & "")
                    sData(24) = Val(snpProduct.Fields("Price3").Value & "")
                    sData(25) = Val(snpProduct.Fields("Price4").Value & "")
                    sData(26) = Val(snpProduct.Fields("Price5").Value & "")
                    sData(27) = Val(snpProduct.Fields("Price6").Value & "")
                    sData(28) = Val(snpProduct.Fields("AveCost").Value & "")
                    sData(29) = Val(snpProduct.Fields("LastCost").Value & "")
                    sData(30) = Val(snpProduct.Fields("CurrCost").Value & "")
                    ' FixPrice here, and KitManual below, are stored as the raw field value rather
                    ' than being appended to "". String.Join turns them into text from whatever
                    ' type the field holds.
                    sData(31) = snpProduct.Fields("FixPrice").Value
                    sData(32) = snpProduct.Fields("PriceLvl").Value & ""
                    sData(37) = snpProduct.Fields("LPurDate").Value & ""
                    sData(38) = ""
                    sData(39) = ""
                    sData(40) = ""
                    sData(41) = Trim(snpProduct.Fields("UnitQty").Value & "")
                    ' The orderqty column echoes the PricingQty argument.
                    sData(42) = PricingQty
                    ' Columns 43 to 46 are left empty here and are filled only in the customer
                    ' pricing block.
                    sData(43) = ""
                    sData(44) = ""
                    sData(45) = ""
                    sData(46) = ""
                    sData(47) = Trim(snpProduct.Fields("BarCode").Value & "")
                    sData(48) = Trim(snpProduct.Fields("TaxCode").Value & "")
                    sData(49) = Trim(snpProduct.Fields("SubGroup").Value & "")
                    sData(50) = Trim(snpProduct.Fields("Tag").Value & "")
                    sData(55) = snpProduct.Fields("ZeroStock").Value & ""
                    sData(57) = Trim(snpProduct.Fields("Deposit").Value & "")
                    sData(61) = Trim(snpProduct.Fields("Duty").Value & "")
                    sData(63) = snpProduct.Fields("KitManual").Value
                    sData(51) = ""
                    ' The customer's own part code is looked up only when PBSInfo.CustomerPart is
                    ' set, and the first matching CustPrce row wins. Single quotes in values are
                    ' doubled here and in every later query so the SQL string literals stay
                    ' intact.
                    If snpPBSInfo.Fields("CustomerPart").Value = True Then  'check for customer part
                        snpTemp = ProdDB.OpenRecordset("Select custpart from custprce where custcode ='" & Replace(CustCode, "'", "''") & "' and part ='" & Replace(Trim(snpProduct.Fields("Part").Value & ""), "'", "''") & "'")
                        If snpTemp.RecordCount > 0 Then
                            snpTemp.MoveFirst()
                            sData(51) = Trim(snpTemp.Fields("CustPart").Value & "")
                        End If
                        snpTemp.Close()
                    End If
                    sData(52) = Val(snpProduct.Fields("UID").Value & "")

                    ' The area quantity and area detail columns, and the packing details below,
                    ' are built by helper methods from the same product, ProdCsgn and ProdPack
                    ' recordsets.
                    sData(53) = createAreaQty(WHArea, snpProduct, snpProdCsgn)
                    sData(56) = createAreaDetails(WHArea, snpProduct, snpProdCsgn)

                    sData(66) = createpackingDetails(snpProdPack, Trim(snpProduct.Fields("Part").Value & ""))
                    sData(67) = "False"
                    If snpProduct.Fields("Tag").Value = True Then 'True = Messed with serial numbers on Transactions
                        ' The column stays "False" unless at least one serialnumbers row for this
                        ' part has a suppcode sorting after ".".
                        snpTemp = ProdDB.OpenRecordset("Select * from serialnumbers where part ='" & Replace(Trim(snpProduct.Fields("Part").Value & ""), "'", "''") & "' and suppcode >'.' ")
                        If snpTemp.RecordCount > 0 Then
                            sData(67) = "True"
                        End If
                        snpTemp.Close()
                    End If

                    ' nodes for altcount, codefield and Building Materials Barcode Entry info
                    Dim AltCount As Integer = 0
                    ' Counts the distinct supplier parts listed against this product in ProdAlt,
                    ' leaving out the product's own code. MoveLast comes before RecordCount
                    ' because a DAO query recordset counts only the records visited so far and may
                    ' otherwise report fewer.
                    snpTemp = ProdDB.OpenRecordset("Select distinct supppart from prodalt where suppprod ='" & Replace(Trim(snpProduct.Fields("Part").Value & ""), "'", "''") & "' and supppart <>'" & Replace(Trim(snpProduct.Fields("Part").Value & ""), "'", "''") & "' ")
                    If snpTemp.RecordCount > 0 Then
                        snpTemp.MoveLast()
                        snpTemp.MoveFirst()
                        AltCount = snpTemp.RecordCount
                    End If
                    snpTemp.Close()
                    sData(70) = AltCount
                    sData(71) = Trim(snpProduct.Fields("Codefield").Value & "")

                    sData(72) = Trim(snpProduct.Fields("UnitSale").Value & "")
                    sData(73) = Trim(snpProduct.Fields("M2PerBox").Value & "")
                    sData(74) = Trim(snpProduct.Fields("M2PerPallet").Value & "")
                    sData(75) = Trim(snpProduct.Fields("PcsPerBox").Value & "")
                    sData(76) = Trim(snpProduct.Fields("PcsPerM2").Value & "")
                    sData(77) = Trim(snpProduct.Fields("labline1").Value & "")
                    ' end Building Materials Barcode Entry nodes

                    If SuppCode > "" Then  'Check for alt supplier part
                        ' ProdAlt is opened as a table with the ProdSupp index and sought by part
                        ' and SuppCode. On a match the supplier part, FOB and cost are filled. On
                        ' no match supppart falls back to the product's own code, and FOB and cost
                        ' stay empty.
                        snpProdAlt = ProdDB.OpenRecordset("ProdAlt")
                        snpProdAlt.Index = "ProdSupp"
                        snpProdAlt.Seek("=", Trim(snpProduct.Fields("Part").Value & ""), SuppCode)
                        If Not snpProdAlt.NoMatch Then
                            sData(38) = Trim(snpProdAlt.Fields("SuppPart").Value & "")
                            sData(39) = Val(snpProdAlt.Fields("SuppFOB").Value & "")
                            sData(40) = Val(snpProdAlt.Fields("SuppCost").Value & "")
                        Else
                            sData(38) = Trim(snpProduct.Fields("Part").Value & "")
                        End If
                        snpProdAlt.Close()
                    End If

                    ' These class-level values are cleared even when no customer is given. They
                    ' are cleared again inside the customer block before pricing starts.
                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    ' Customer pricing block. Without a customer code, columns 43 to 46, 54, 64
                    ' and 65 stay empty.
                    If CustCode > "" Then
                        Timer2.Stop()

                        basePrice = 0.0

                        BusinessPrice = 0
                        ' The Customer row is read without checking that it exists. For an unknown
                        ' code the first field read has no current record, so the Catch returns
                        ' "!" with the error message.
                        snpCustomer = ProdDB.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2,PromoAS, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,Cycle,PrimarySupplierPriceF,EnforcePriceF from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")
                        ' The reference price and the working price both start from Price1.
                        ' CalcPrice then derives the working price from the customer's PriceLvl.
                        CRefPrice = Val(snpProduct.Fields("Price1").Value & "")
                        BusinessPrice = Val(snpProduct.Fields("Price1").Value & "")
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        ClearCustomerPLvl = False
                        BusinessPrice = CalcPrice(snpCustomer.Fields("PriceLvl").Value & "", BusinessPrice, snpInfo, snpProduct, snpCustomer, snpPBSInfo, snpBusinfo, PricingQty, PricingDate, FuturePricing)
                        ' With PriceLastInvoiced set, the newest IE transaction for this customer
                        ' and part that is dated after a point three months before Info.PbsDate
                        ' overrides both prices. It takes precedence over the CalcPrice result.
                        If snpCustomer.Fields("PriceLastInvoiced").Value = True Then
                            snpStkTrans = ProdDB.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Trim(snpCustomer.Fields("CustCode").Value & "") & "' and Part ='" & Replace(snpProduct.Fields("Part").Value & "", "'", "''") & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, snpInfo.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")
                            If snpStkTrans.RecordCount > 0 Then
                                CRefPrice = Val(snpStkTrans.Fields("RefPrice").Value & "")
                                BusinessPrice = Val(snpStkTrans.Fields("Price").Value & "")
                            End If
                            snpStkTrans.Close()
                        End If
                        CustSpecialPriceOverPQty = False
                        ' The option is taken from the first userlist row with that field name and
                        ' read through PBS.fnTrue. It stays False when no such row exists.
                        snpUserList = ProdDB.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
                        If snpUserList.RecordCount > 0 Then
                            CustSpecialPriceOverPQty = PBS.fnTrue(snpUserList.Fields("Value").Value & "")
                        End If
                        snpUserList.Close()
                        ' Chooses the group key used to match CustPrce rows. It is the product's
                        ' PriceLvl when Info.PriceLvl is on, otherwise the preferred supplier when
                        ' PBSInfo.PriceBySupplier is on, otherwise the group code.
                        If snpInfo.Fields("PriceLvl").Value = True Then
                            sPriceLevel = Trim(snpProduct.Fields("PriceLvl").Value & "")
                        Else
                            If snpPBSInfo.Fields("PriceBySupplier").Value = True Then
                                sPriceLevel = Trim(snpProduct.Fields("PrefSupp").Value & "")
                            Else
                                sPriceLevel = Trim(snpProduct.Fields("GrpCode").Value & "")
                            End If
                        End If
                        ' Selects rows whose CustCode is the customer, its PriceAs code or its
                        ' PriceAs2 code, or whose PromoCode is its PromoAS. The rows must also
                        ' apply to this product by Part, by Group equal to the key above, by
                        ' Brand, or by the "*" group with a matching subgroup. Blank optional
                        ' values add no clause. Example: customer C1 with PriceAs C2 and product
                        ' P9 with key G gives (CustCode='C1' or CustCode='C2') and (Part='P9' or
                        ' Group='G').
                        strCustPriceSQL = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
                        strCustPriceSQL = strCustPriceSQL & "WHERE ((CustCode = '" & Replace(Trim(snpCustomer.Fields("Custcode").Value & ""), "'", "''") & "'"
                        If Trim(snpCustomer.Fields("PriceAs").Value & "") > "" Then
                            strCustPriceSQL = strCustPriceSQL & " or CustCode = '" & Replace(snpCustomer.Fields("PriceAs").Value & "", "'", "''") & "'"
                        End If
                        If Trim(snpCustomer.Fields("PriceAs2").Value & "") > "" Then
                            strCustPriceSQL = strCustPriceSQL & " or CustCode = '" & Replace(snpCustomer.Fields("PriceAs2").Value & "", "'", "''") & "'"
                        End If
                        If Trim(snpCustomer.Fields("PromoAS").Value & "") > "" Then
                            strCustPriceSQL = strCustPriceSQL & " or PromoCode = '" & Replace(snpCustomer.Fields("PromoAS").Value & "", "'", "''") & "'"
                        End If
                        strCustPriceSQL = strCustPriceSQL & ")"
                        strCustPriceSQL = strCustPriceSQL & " and (Part = '" & Replace(Trim(snpProduct.Fields("Part").Value & ""), "'", "''") & "'"
                        If sPriceLevel > "" Then
                            strCustPriceSQL = strCustPriceSQL & " or Group = '" & Replace(sPriceLevel, "'", "''") & "'"
                        End If
                        If Trim(snpProduct.Fields("Brand").Value & "") > "" Then
                            strCustPriceSQL = strCustPriceSQL & " or Brand = '" & Replace(Trim(snpProduct.Fields("Brand").Value & ""), "'", "''") & "'"
                        End If
                        ' A subgroup containing "|" adds no wildcard-subgroup clause.
                        If Trim(snpProduct.Fields("SubGroup").Value & "") > "" And InStr(Trim(snpProduct.Fields("SubGroup").Value & ""), "|") = 0 Then
                            strCustPriceSQL = strCustPriceSQL & " or (Group = '*' and subgroup='" & Replace(Trim(snpProduct.Fields("SubGroup").Value & ""), "'", "''") & "')"
                        End If
                        strCustPriceSQL = strCustPriceSQL & "))"

                        ' Rows come back grouped by Part, Group, SubGroup and Brand. Within each
                        ' group they are sorted by QtyPrice as a number, so quantity breaks
                        ' ascend; a blank QtyPrice sorts as 0.
                        strCustPriceSQL = strCustPriceSQL & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"

                        snpCustPrce = ProdDB.OpenRecordset(strCustPriceSQL)
                        Timer3.Stop()
                        iRows = 0
                        ' After MoveLast gives the full count, all matching rows are copied into
                        ' an array with GetRows and handed to SpecPriceArray with that count. A
                        ' non-zero result replaces the working price; zero leaves it unchanged.
                        If snpCustPrce.RecordCount > 0 Then
                            snpCustPrce.MoveLast()
                            snpCustPrce.MoveFirst()

                            iRows = snpCustPrce.RecordCount
                            Data = New Object
                            If iRows > 0 Then
                                Data = snpCustPrce.GetRows(iRows)
                                specPrice = SpecPriceArray(snpCustomer.Fields("PriceLvl").Value & "", BusinessPrice, snpInfo, snpProduct, snpCustomer, snpPBSInfo,
                                snpBusinfo, Data, PricingQty, iRows, PricingDate, FuturePricing)
                                If specPrice <> 0 Then
                                    BusinessPrice = specPrice
                                End If
                            End If
                        End If
                        snpCustPrce.Close()



                        ' The promotion tier is the upper-cased first letter of the customer's
                        ' PriceLvl.
                        PromoSelection = UCase(Mid(Trim(snpCustomer.Fields("PriceLvl").Value & ""), 1, 1))
                        PromoPrice = 0
                        ' Promotions are considered only when the customer's NoPromo is False and
                        ' both of the product's promotion dates are valid dates.
                        If snpCustomer.Fields("NoPromo").Value = False And IsDate(snpProduct.Fields("ProstDate").Value & "") And IsDate(snpProduct.Fields("ProFinDate").Value & "") Then
                            dPromoFromDate = snpProduct.Fields("ProstDate").Value
                            dPromoTillDate = snpProduct.Fields("ProFinDate").Value

                            ' The window is tested against Info.PbsDate, or against PricingDate
                            ' when it is a valid date. Both ends of the window are inclusive.
                            PromoPeriod = snpInfo.Fields("PbsDate").Value & ""
                            If IsDate(PricingDate) Then
                                PromoPeriod = CDate(PricingDate)
                            End If

                            If PromoPeriod >= dPromoFromDate And PromoPeriod <= dPromoTillDate Then
                                ' Letters G to K map to A. A to F pick Promo1 to Promo6, and any
                                ' other letter, blank included, keeps Promo1. Example: PriceLvl
                                ' "h" becomes "A" and takes Promo1, while "c" takes Promo3.
                                If PromoSelection > "F" And PromoSelection < "L" Then PromoSelection = "A"
                                PromoPrice = Val(snpProduct.Fields("Promo1").Value & "")
                                If PromoSelection = "A" Then PromoPrice = Val(snpProduct.Fields("Promo1").Value & "")
                                If PromoSelection = "B" Then PromoPrice = Val(snpProduct.Fields("Promo2").Value & "")
                                If PromoSelection = "C" Then PromoPrice = Val(snpProduct.Fields("Promo3").Value & "")
                                If PromoSelection = "D" Then PromoPrice = Val(snpProduct.Fields("Promo4").Value & "")
                                If PromoSelection = "E" Then PromoPrice = Val(snpProduct.Fields("Promo5").Value & "")
                                If PromoSelection = "F" Then PromoPrice = Val(snpProduct.Fields("Promo6").Value & "")

                                ' A price-F customer takes Promo6 whatever its tier, when the
                                ' product has PriceFRetail set and Promo6 is positive. Its
                                ' reference price moves to Price6 when Price6 is positive.
                                If snpCustomer.Fields("PrimarySupplierPriceF").Value = True And (Val(snpProduct.Fields("Promo6").Value & "") > 0) And snpProduct.Fields("PriceFRetail").Value = True Then
                                    PromoPrice = Val(snpProduct.Fields("Promo6").Value & "")
                                    If Val(snpProduct.Fields("Price6").Value & "") > 0 Then CRefPrice = Val(snpProduct.Fields("Price6").Value & "")
                                End If
                            End If
                            ' A promotion is used only when it is positive and below the current
                            ' working price. Working 12.00 with promo 10.50 gives 10.50 and marks
                            ' the promoline column; a promo of 13.00 is ignored.
                            If PromoPrice > 0 And PromoPrice < BusinessPrice Then
                                CustomerGroupPricing = True
                                BusinessPrice = PromoPrice
                                basePrice = PromoPrice
                                CustomerDisc = ""
                            End If
                        End If
                        ' Price F applies only when the customer has PrimarySupplierPriceF set,
                        ' the product has PriceFRetail set and Price6 is positive. PrntRetail
                        ' alone only moves the reference price.
                        If snpCustomer.Fields("PrimarySupplierPriceF").Value = True And (Val(snpProduct.Fields("Price6").Value & "") > 0) And snpProduct.Fields("PriceFRetail").Value = True Then
                            If snpInfo.Fields("PrntRetail").Value = True Then CRefPrice = Val(snpProduct.Fields("Price6").Value & "")
                            ' Price6 replaces every price in two cases. The first is when no
                            ' promotion applied, no special price was found and the customer's
                            ' PriceLvl is blank or "A". The second is when EnforcePriceF is set
                            ' and either no promotion applied or Price6 is lower. Example: with
                            ' EnforcePriceF and a 10.50 promo, Price6 11.00 leaves 10.50, while
                            ' Price6 9.00 gives 9.00.
                            If (Not CustomerGroupPricing And specPrice = 0 And (Trim(snpCustomer.Fields("PriceLvl").Value & "") = "" Or Trim(snpCustomer.Fields("PriceLvl").Value & "") = "A")) Or _
                                (snpCustomer.Fields("EnforcePriceF").Value = True And (Not CustomerGroupPricing Or Val(snpProduct.Fields("Price6").Value & "") < BusinessPrice)) Then
                                CRefPrice = Val(snpProduct.Fields("Price6").Value & "")
                                BusinessPrice = Val(snpProduct.Fields("Price6").Value & "")
                                basePrice = BusinessPrice
                                CustomerDisc = ""
                                CustomerPLvl = ""
                            End If
                        End If
                        ' The customer's Rebate percentage comes off the working, base and
                        ' reference prices, each passed through Rounding with a 0.01 step. It is
                        ' skipped for products whose PriceLvl is "N". Example: 50.00 with Rebate
                        ' 10 gives 50 × 90 / 100 = 45.
                        If RebateYN And Val(snpCustomer.Fields("Rebate").Value & "") <> 0 And Trim(snpProduct.Fields("PriceLvl").Value & "") <> "N" Then
                            BusinessPrice = BusinessPrice * (100 - Val(snpCustomer.Fields("Rebate").Value & "")) / 100
                            BusinessPrice = Rounding(BusinessPrice, 0.01)
                            basePrice = basePrice * (100 - Val(snpCustomer.Fields("Rebate").Value & "")) / 100
                            basePrice = Rounding(basePrice, 0.01)
                            CRefPrice = CRefPrice * (100 - Val(snpCustomer.Fields("Rebate").Value & "")) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If
                        ' Markup is added only for products with PriceLvl "N" or "Y", and only
                        ' when a POLData folder exists under the database folder. It applies to
                        ' the working and base prices but not the reference price. Example: 45
                        ' with Markup 20 gives 54.
                        If Val(snpProduct.Fields("Markup").Value & "") <> 0 And (Trim(snpProduct.Fields("PriceLvl").Value & "") = "N" Or Trim(snpProduct.Fields("PriceLvl").Value & "") = "Y") Then
                            Dim dataDir As New DirectoryInfo(DBLocation & "\POLData")
                            If dataDir.Exists Then
                                BusinessPrice = BusinessPrice * (100 + Val(snpProduct.Fields("Markup").Value & "")) / 100
                                BusinessPrice = Rounding(BusinessPrice, 0.01)
                                basePrice = basePrice * (100 + Val(snpProduct.Fields("Markup").Value & "")) / 100
                                basePrice = Rounding(basePrice, 0.01)
                            End If
                        End If
                        ' When POLData exists, a customer with Cycle 1 or 2 takes the product's
                        ' Future1 or Future2 price, if positive. It replaces the working price
                        ' outright after every earlier step, the rebate included, and leaves
                        ' basePrice as it was.
                        If Val(snpProduct.Fields("Future1").Value & "") > 0 Or Val(snpProduct.Fields("Future2").Value & "") > 0 Then
                            Dim dataDir As New DirectoryInfo(DBLocation & "\POLData")
                            If dataDir.Exists Then
                                If Val(snpCustomer.Fields("Cycle").Value & "") = 1 And Val(snpProduct.Fields("Future1").Value & "") > 0 Then BusinessPrice = Val(snpProduct.Fields("Future1").Value & "")
                                If Val(snpCustomer.Fields("Cycle").Value & "") = 2 And Val(snpProduct.Fields("Future2").Value & "") > 0 Then BusinessPrice = Val(snpProduct.Fields("Future2").Value & "")
                            End If
                        End If
                        ' On output the reference price is never below the working price; after
                        ' the markup example it is raised to 54.
                        If CRefPrice < BusinessPrice Then CRefPrice = BusinessPrice
                        ' ClearCustomerPLvl is reset to False before CalcPrice. If it is True by
                        ' this point, the customerpricelevel column goes out empty.
                        If ClearCustomerPLvl = True Then CustomerPLvl = ""
                        ' basePrice starts each customer pass at 0 and goes out as 0 unless a
                        ' promotion, price F or a pricing helper sets it.
                        sData(43) = CRefPrice
                        sData(44) = BusinessPrice
                        sData(45) = CustomerDisc
                        sData(46) = QtyPriceLevels
                        sData(54) = CustomerPLvl
                        sData(64) = CustomerGroupPricing
                        sData(65) = basePrice
                        snpCustomer.Close()

                    End If

                    sSQL = ""
                    ' Lists kit components as part:qty pairs, separated by commas in KitPart
                    ' order, for example "A1:2,B7:1". The list is empty for a product with no Kit
                    ' rows; sSQL serves only as a text buffer here.
                    snpTemp = ProdDB.OpenRecordset("Select KitPart,KitQty from Kit where KitCode ='" & Replace(Trim(snpProduct.Fields("Part").Value & ""), "'", "''") & "' Order by KitPart")
                    If snpTemp.RecordCount > 0 Then
                        snpTemp.MoveFirst()
                        While Not snpTemp.EOF
                            If sSQL > "" Then sSQL = sSQL & ","
                            sSQL = sSQL & snpTemp.Fields("KitPart").Value & ":" & snpTemp.Fields("KitQty").Value
                            snpTemp.MoveNext()

                        End While
                    End If
                    snpTemp.Close()
                    sData(62) = sSQL   '--> KitParts = Kit Part and required Quantities

                    ' The data row uses the same "~_" separator as the header, so its columns line
                    ' up by position.
                    Rows(1) = String.Join("~_", sData)

                End If

                sProdData = String.Join("~|", Rows)

                ' The shared recordsets and the database are closed only on this success path. The
                ' lookup recordsets were each closed where they were opened.
                snpInfo.Close()
                snpPBSInfo.Close()
                snpBusinfo.Close()
                snpProdCsgn.Close()
                snpProdPack.Close()
                snpProduct.Close()

                ProdDB.Close()
                myTimer.Stop()

                GetSpecificProductDX = sProdData

            Catch ex As Exception
                ' The error is logged under the class and method name, with the searched part
                ' appended to the message. The caller gets "!" plus the message. ProdDB is handed
                ' to closeDB even when the failure came before it was opened.
                PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message & " " & srchPart)
                GetSpecificProductDX = "!" & ex.Message
                closeDB(ProdDB)

            End Try

        End If

    End Function

#End Region

End Class
