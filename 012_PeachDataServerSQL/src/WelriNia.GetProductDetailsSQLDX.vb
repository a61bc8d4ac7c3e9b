' Looks up a delimited list of requested products in SQL Server and returns the same list with a
' header row and one filled-in detail row per item. Each request line is loaded into the temporary
' table #tmpdb_PartList and matched to a Product UID through a fixed chain of lookups. Everything
' needed is then bulk-loaded: system settings, the customer and its special prices, and per-line
' product, warehouse, supplier, serial, customer-part and kit rows. A single loop walks the
' request lines and fills a 71-slot result array plus any extra requested field names. Customer
' lines then go through a pricing pipeline: base level price, special price, promotion, Price6
' rule, rebate, then markup.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Math
Imports System.Web
Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio
    ''' <summary>
    ''' Takes dx as items separated by "~|", with fields inside an item separated by "~_". Returns
    ''' the same shape: item 0 is the header of column names, and each later item holds the values
    ''' for the request line at that position. Any exception is logged and returned as "! " followed
    ''' by its message instead of data. The optional ProductFields list adds named columns after the
    ''' fixed 70; pricingDate, if it parses as a date, replaces the system date for promotion
    ''' checks.
    ''' </summary>
    Friend Function GetProductDetailsSQLDX(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal DBLocation As String, ByVal RebateYN As Boolean, Optional ByVal ProductFields As String = "", Optional ByVal pricingDate As String = "", Optional ByVal altSuppCode As String = "") As String
        Dim dtBaseDetails As New DataTable
        Dim dtPBSInfo As New DataTable
        Dim dtBusInfo As New DataTable
        Dim dtSpecPrice As DataView
        Dim dtCustDetails As New DataTable
        Dim dtCustSpec As New DataTable
        Dim dtCustDetails1 As New DataTable
        Dim dts As String, ds As DataSet
        Dim dtPartList, dtProducts As DataTable, dvProducts As DataView, dtCsgnProductAreaDetails, dtCsgnProducts As DataTable, dvCsgnProducts As DataView
        Dim dtCsgnProductColumnDetails As DataTable, dvCsgnProductColumnDetails As DataView, dvProductsCsgn As DataView
        Dim dtAltSuppCodeProducts As DataTable, dvAltSuppCodeProducts As DataView
        Dim dtKitDetails As DataTable, dvKitDetails As DataView
        Dim dtProductSerial As DataTable, dvProductSerial As DataView
        Dim dtCustomerPart As DataTable, dvCustomerPart As DataView
        Dim dtProductPacks As DataTable, dvProductPacks As DataView
        Dim sPartG As String, sRefPartG As String, sResults As String
        Dim LPrice As Double, Price As Double, DefaultQty As Double, PBSPriceLevel As String, DisplayPBSPriceLevel As String
        Dim CPriceLevel As String, SpecPriceYN As Boolean, blnCsgn As Boolean
        Dim i As Integer, PriceDec As Integer, dblTemp As Double
        Dim strCsgnWH As String = "", strDescriptor As String
        Dim MaxFieldCount As Integer
        Dim AddFieldCount As Integer
        Dim dtTotalKitCost As New DataTable
        Dim ProductFieldsArray() As String
        Dim dblPrice As Double, dblQtyPrice As Double, dblRefPrice As Double, dtSpecPrice2 As New DataTable
        Dim dblPrice2 As Double, dblQtyPrice2 As Double, dblRefPrice2 As Double
        Dim dblPrice3 As Double, dblQtyPrice3 As Double, dblRefPrice3 As Double
        Dim strAssemblyType As String
        Dim strPriceFixed As String, strPriceFixedLvl As String
        Dim dblTempPrice As Double, dblTempQtyPrice As Double, dblTempRefPrice As Double, dblTempdisc As Double
        Dim dblRefPriceG As Double = 0, dblPriceG As Double, blnAdditionalQtyLevelsG As Boolean
        Dim strPriceField As String
        ' Field positions inside one request item: 0 is the part, 1 the value echoed back as
        ' refpart, 2 the quantity, and 3 optional extra details that are passed straight through
        ' to "columndetails".
        Dim QtyCol As Integer = 1, PartCol As Integer = 0, QtyCountCol As Integer = 2, additionalDetailsCol As Integer = 3
        Dim dtAreaDetails As DataTable, dtAreaStr As String
        Dim dtAreaQty As DataTable, dtAreaQtyStr As String
        ' Turns every ^, ` and ~ in the customer code into &, < and = before it is used in any
        ' query or comparison.
        CustCode = CustCode.Replace("^", "&").Replace("`", "<").Replace("~", "=")
        Try
            Dim mRefPrice As Double
            Dim NoPromo As Boolean, sStr As String
            Dim dtProductOptions As New DataTable, PriceLast As String
            Dim dtBaseSpecs As DataTable
            Dim imageStr As String
            Dim imagePath As String
            ' Product pictures are looked for as <Part>.jpg in the pics folder under the
            ' application base directory; only the file name is returned to the caller.
            imagePath = AppDomain.CurrentDomain.BaseDirectory & "pics\"
            Dim dsCsgnProductColumnDetails As New DataSet
            Dim PriceLineLooping As Integer
            Dim spTimer As New Stopwatch
            spTimer.Start()

            ' Opens the connection first, because #tmpdb_PartList is a temporary table and exists
            ' only within this connection; every later query depends on it.
            sqldb.open(DBLocation, "")

            'Create temporary part list table
            If Not CreatePartTempList(dx) Then Throw New Exception(PBS.errorMessage)

            'Get Product UID for each product
            Dim strSQLupdate As String = ""
            ' UID resolution runs as a chain of updates. Each one only touches rows whose
            ' ProductUID is still 0, so the first route that matches wins: Part, then RefPart,
            ' then Barcode, then CompressedPart. For example, a line whose Part and RefPart match
            ' nothing but whose barcode matches a product gets that product's UID at this barcode
            ' step.
            strSQLupdate = "Update #tmpdb_PartList set #tmpdb_PartList.ProductUID=Product.UID"
            strSQLupdate &= " from #tmpdb_PartList inner Join Product on Product.Part = #tmpdb_PartList.Part"
            strSQLupdate &= " where #tmpdb_PartList.Part>'' and #tmpdb_PartList.ProductUID=0"
            If Not sqldb.UpdateData(strSQLupdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            ' Second route: the reference part is tried only for lines the Part match left
            ' unresolved.
            strSQLupdate = "Update #tmpdb_PartList set #tmpdb_PartList.ProductUID=Product.UID"
            strSQLupdate &= " from #tmpdb_PartList inner Join Product on Product.Part = #tmpdb_PartList.RefPart"
            strSQLupdate &= " where #tmpdb_PartList.RefPart>'' and #tmpdb_PartList.ProductUID=0"
            If Not sqldb.UpdateData(strSQLupdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            ' Third route: barcode, skipped for blank barcodes by the > '' test so an empty value
            ' cannot match products with empty barcodes.
            strSQLupdate = "Update #tmpdb_PartList set #tmpdb_PartList.ProductUID=Product.UID"
            strSQLupdate &= " from #tmpdb_PartList inner Join Product on Product.Barcode = #tmpdb_PartList.BarCode"
            strSQLupdate &= " where #tmpdb_PartList.BarCode>'' and #tmpdb_PartList.ProductUID=0"
            If Not sqldb.UpdateData(strSQLupdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            ' Fourth route: the compressed form of the part code.
            strSQLupdate = "Update #tmpdb_PartList set #tmpdb_PartList.ProductUID=Product.UID"
            strSQLupdate &= " from #tmpdb_PartList inner Join Product on Product.CompressedPart = #tmpdb_PartList.CompressedPart"
            strSQLupdate &= " where #tmpdb_PartList.CompressedPart>'' and #tmpdb_PartList.ProductUID=0"
            If Not sqldb.UpdateData(strSQLupdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            'to find alt suppCode product part
            strSQLupdate = "Update #tmpdb_PartList set #tmpdb_PartList.ProductUID=Product.UID, #tmpdb_PartList.AltPart = #tmpdb_PartList.Part"
            ' Last two routes treat the entered code as a supplier's part number in ProdAlt and
            ' map it to our product. AltPart records which entered value matched, so a line
            ' resolved here can be told apart from a direct match.
            strSQLupdate &= " from #tmpdb_PartList inner Join ProdAlt on ProdAlt.SuppPart = #tmpdb_PartList.Part"
            strSQLupdate &= " inner Join Product on Product.Part = ProdAlt.SuppProd"
            strSQLupdate &= " where #tmpdb_PartList.Part>'' and #tmpdb_PartList.ProductUID=0"
            If Not sqldb.UpdateData(strSQLupdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            ' Same supplier-part lookup using RefPart, again limited to lines that are still
            ' unresolved.
            strSQLupdate = "Update #tmpdb_PartList set #tmpdb_PartList.ProductUID=Product.UID, #tmpdb_PartList.AltPart = #tmpdb_PartList.RefPart"
            strSQLupdate &= " from #tmpdb_PartList inner Join ProdAlt on ProdAlt.SuppPart = #tmpdb_PartList.RefPart"
            strSQLupdate &= " inner Join Product on Product.Part = ProdAlt.SuppProd"
            strSQLupdate &= " where #tmpdb_PartList.RefPart>'' and #tmpdb_PartList.ProductUID=0"
            If Not sqldb.UpdateData(strSQLupdate) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            'Get System Info(Info table and others)
            dtBaseDetails = sqldb.getData("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2,CsgnYN, CsgnWH from Info", "").Tables(0)
            dtPBSInfo = sqldb.getData("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo", "").Tables(0)
            dtBusInfo = sqldb.getData("Select UseLowestPriceAS,FixedPriceUsePriceLvl,ShowSODate from BusInfo", "").Tables(0)
            ' Consignment settings come from Info.
            blnCsgn = dtBaseDetails.Rows(0)("CsgnYN")  'CsgnYN
            strCsgnWH = Trim(dtBaseDetails.Rows(0)("CsgnWH") & "")  'CsgnWH
            ' A warehouse area passed in overrides the configured consignment warehouse, but only
            ' when it is longer than one character after trimming.
            If Len(Trim(WHArea)) > 1 Then strCsgnWH = WHArea

            'Get the customer details
            If CustCode > "" Then

                sStr = ""
                ' Loads the customer record. Apostrophes are doubled so the code stays inside the
                ' SQL literal. If no row comes back, all customer pricing below is skipped.
                sStr = "Select CustCode, PriceLvl, PriceAs, PriceAs2, PromoAs,Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,PrimarySupplierPriceF,EnforcePriceF from Customer where Custcode = '" & CustCode.Replace("'", "''") & "'"
                dtCustDetails = sqldb.getData(sStr, "").Tables(0)

                'Get the SpecPriceTable(CustDetail)
                If dtCustDetails.Rows.Count > 0 Then
                    ' Special-price rows apply when they belong to the customer itself, to up to
                    ' two "price as" customers, or to the customer's promotion code; the OR terms
                    ' are added only for fields that are not blank.
                    sStr = "SELECT CustCode,[Group],SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,CustPart FROM CustPrce "
                    sStr &= "WHERE (CustCode = '" & Replace(Trim(dtCustDetails.Rows(0)("Custcode") & ""), "'", "''") & "'"
                    If Trim(dtCustDetails.Rows(0)("PriceAs") & "") > "" Then sStr &= " or CustCode = '" & Replace(dtCustDetails.Rows(0)("PriceAs") & "", "'", "''") & "'"
                    If Trim(dtCustDetails.Rows(0)("PriceAs2") & "") > "" Then sStr &= " or CustCode = '" & Replace(dtCustDetails.Rows(0)("PriceAs2") & "", "'", "''") & "'"
                    If Trim(dtCustDetails.Rows(0)("PromoAs") & "") > "" Then sStr &= " or PromoCode = '" & Replace(Trim(dtCustDetails.Rows(0)("PromoAS") & ""), "'", "''") & "'"
                    sStr &= ")"
                    ' Sorted by part, group and subgroup, then numerically by quantity price, so
                    ' quantity break rows come out in ascending quantity order.
                    sStr &= " ORDER BY  Part, [Group] ASC, SubGroup, val(qtyprice & '') ASC"
                    dtCustSpec = sqldb.getData(sStr, "").Tables(0)
                    PriceLineLooping = dtCustSpec.Rows.Count
                    dblRefPriceG = 0
                    ' dtSpecPrice is a view over these rows. It is only assigned here, so it is
                    ' valid exactly when a customer row exists; the pricing block checks the same
                    ' condition before using it.
                    dtSpecPrice = dtCustSpec.DefaultView
                End If

            End If
            'End Customer Price Level
            'Begin Collectioning and looping product details to display

            'Get All Products from the PartList's Part or RefPart or Barcode using product UID
            dts = "Select * from #tmpdb_PartList Order By Lne"
            ' Request lines in Lne order. Row i of this table is paired with item i+1 of dx in the
            ' main loop, so the loop relies on Lne order matching the order of items in dx.
            dtPartList = sqldb.getData(dts, "").Tables(0)

            ' Each detail query carries Lne as PartListLne. The views below are sorted on it so
            ' DataView.Find can jump from a loop index to that line's row without further queries.
            Dim cols As String = "#tmpdb_PartList.ProductUID,#tmpdb_PartList.Lne as PartListLne,#tmpdb_PartList.Part as PartListPart,#tmpdb_PartList.RefPart as PartListRefPart,"
            cols &= " Product.Part, Product.Uid, Oem , Descr, Grpcode, Subgroup, Prefsupp, Location, Product.Barcode, PriceLVL, Tag, Deposit, Duty,KitManual, Active, "
            cols &= " InStkQty,CustOrdQty,BkOrdQty,SuppOrdQty,JCOrdQty,MinLvlQty, MaxLvlQty, MarkUp, UnitQty, TaxCode, ZeroStock, "
            cols &= " Notes, Weight, Packsize, Volume, Picturefile, Price1,Price2, Price3, Price4, Price5, Price6, AveCost, LastCost, CurrCost, "
            cols &= " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,"
            cols &= " SalQtyMtd, SalQtyYtd, SalQtyLY,UseQtyMtd,UseQtyYtd,UseQtyLY, AveSale, FPurDate, LPurDate,FSaleDate, LSaleDate,PriceFRetail,SuppCsgnQty,Hidden "
            ' Only lines with a resolved UID (ProductUID > 0) appear here; unresolved lines are
            ' reported as "Not Found" in the loop.
            dts = "Select " & cols & " from #tmpdb_PartList inner join Product on Product.UID = #tmpdb_PartList.ProductUID"
            dts &= " where #tmpdb_PartList.ProductUID > 0 order by #tmpdb_PartList.Lne"
            dtProducts = sqldb.getData(dts, "").Tables(0)
            dvProducts = dtProducts.DefaultView()
            ' Find on this view takes the line number (i + 1) and returns the row index, or -1 if
            ' the line has no product row.
            dvProducts.Sort = "PartListLne"

            'to get Produc Csgn based itemcode & WareHouse
            If WHArea > "" Then
                ' Stock figures for the requested warehouse area only, one row per resolved line
                ' that has a ProdCsgn record in that area.
                cols = "#tmpdb_PartList.ProductUID,#tmpdb_PartList.Lne As PartListLne,#tmpdb_PartList.Part As PartListPart,#tmpdb_PartList.RefPart As PartListRefPart,"
                cols &= "ProdCsgn.Part,ProdCsgn.Area, ProdCsgn.InStkQty,ProdCsgn.CustOrdQty,ProdCsgn.BkOrdQty,ProdCsgn.SuppOrdQty,ProdCsgn.JCOrdQty,ProdCsgn.MinLvlQty, "
                cols &= "ProdCsgn.MaxLvlQty,ProdCsgn.SalQtyMtd,ProdCsgn.SalQtyYtd,ProdCsgn.SalQtyLY,ProdCsgn.UseQtyMtd,ProdCsgn.UseQtyYtd,ProdCsgn.UseQtyLY,"
                cols &= "ProdCsgn.AveSale, ProdCsgn.SuppCsgnQty,ProdCsgn.FPurDate,ProdCsgn.LPurDate,ProdCsgn.FSaleDate,ProdCsgn.LSaleDate,ProdCsgn.Location "
                dts = "Select " & cols & " from #tmpdb_PartList inner join Product on Product.UID = #tmpdb_PartList.ProductUID"
                ' The area is quoted with doubled apostrophes inside the join condition, so
                ' products without a record in this area simply have no row.
                dts &= " inner join ProdCsgn on (Product.Part = ProdCsgn.Part And ProdCsgn.Area = '" & WHArea.Replace("'", "''") & "')"
                dts &= " where #tmpdb_PartList.ProductUID > 0 order by #tmpdb_PartList.Lne"
                dtCsgnProducts = sqldb.getData(dts, "").Tables(0)
                dvCsgnProducts = dtCsgnProducts.DefaultView()
                dvCsgnProducts.Sort = "PartListLne"
            End If

            'to get the avail & areaQtyAvail
            If WHArea > "" Then
                'to collect the area qty & availability per PartList based on ProductUID
                cols = "#tmpdb_PartList.ProductUID,#tmpdb_PartList.Lne As PartListLne,#tmpdb_PartList.Part As PartListPart,#tmpdb_PartList.RefPart As PartListRefPart,"
                ' Quantities for every area of each product, ordered by line and area; the loop
                ' filters this by part to build the per-area availability text.
                cols &= "ProdCsgn.Part,ProdCsgn.Area, ProdCsgn.InStkQty,ProdCsgn.CustOrdQty,ProdCsgn.BkOrdQty,ProdCsgn.SuppOrdQty,ProdCsgn.JCOrdQty,ProdCsgn.MinLvlQty, "
                cols &= "ProdCsgn.MaxLvlQty"
                dts = "Select " & cols & " from #tmpdb_PartList inner join Product on Product.UID = #tmpdb_PartList.ProductUID"
                dts &= " inner join ProdCsgn on Product.Part = ProdCsgn.Part"
                dts &= " where #tmpdb_PartList.ProductUID > 0 order by #tmpdb_PartList.Lne,ProdCsgn.Area"
                dtCsgnProductAreaDetails = sqldb.getData(dts, "").Tables(0)
                dvProductsCsgn = dtCsgnProducts.DefaultView()
                dvProductsCsgn.Sort = "PartListLne"
            End If

            'to find a products supplier based ON suppcode, part, primary=yes
            If SuppCode > "" Then
                ' Supplier cost data for the given supplier code, used to fill supppart, suppfob
                ' and suppcost.
                cols = "#tmpdb_PartList.ProductUID,#tmpdb_PartList.Lne As PartListLne,#tmpdb_PartList.Part As PartListPart,#tmpdb_PartList.RefPart As PartListRefPart,"
                cols &= "ProdAlt.SuppPart,ProdAlt.SuppCost,ProdAlt.SuppFOB"
                dts = "Select " & cols & " from #tmpdb_PartList inner join Product on Product.UID = #tmpdb_PartList.ProductUID"
                dts &= " inner join ProdAlt on (Product.Part = ProdAlt.SuppProd And ProdAlt.SuppCode = '" & SuppCode.Replace("'", "''") & "')"
                dts &= " where #tmpdb_PartList.ProductUID > 0 order by #tmpdb_PartList.Lne"
                dtAltSuppCodeProducts = sqldb.getData(dts, "").Tables(0)
                dvAltSuppCodeProducts = dtAltSuppCodeProducts.DefaultView()
                dvAltSuppCodeProducts.Sort = "PartListLne"
            End If

            'Get Product pack info using the product UID
            cols = "#tmpdb_PartList.ProductUID,#tmpdb_PartList.Lne As PartListLne,#tmpdb_PartList.Part As PartListPart,#tmpdb_PartList.RefPart As PartListRefPart,"
            cols &= "ProdPack.*"
            dts = "Select " & cols & " from #tmpdb_PartList inner join Product on Product.UID = #tmpdb_PartList.ProductUID"
            dts &= " inner join ProdPack on (Product.Part = ProdPack.Part)"
            dts &= " where #tmpdb_PartList.ProductUID > 0 order by #tmpdb_PartList.Lne"
            dtProductPacks = sqldb.getData(dts, "").Tables(0)
            dvProductPacks = dtProductPacks.DefaultView()
            dvProductPacks.Sort = "PartListLne"

            'Get Product serial info using the product UID
            cols = "#tmpdb_PartList.ProductUID,#tmpdb_PartList.Lne As PartListLne,#tmpdb_PartList.Part As PartListPart,#tmpdb_PartList.RefPart As PartListRefPart,"
            ' Serial numbers per line; the loop only checks whether at least one exists for a
            ' tagged product.
            cols &= "SerialNumbers.Part,SerialNumbers.SerialNumber"
            dts = "Select " & cols & " from #tmpdb_PartList inner join Product on Product.UID = #tmpdb_PartList.ProductUID"
            dts &= " inner join SerialNumbers on (Product.Part = SerialNumbers.Part)"
            dts &= " where #tmpdb_PartList.ProductUID > 0 order by #tmpdb_PartList.Lne"
            dtProductSerial = sqldb.getData(dts, "").Tables(0)
            dvProductSerial = dtProductSerial.DefaultView()
            dvProductSerial.Sort = "PartListLne"

            'if customerPart = yes in pbsinfo, Get Customer Part
            If dtPBSInfo.Rows(0)("CustomerPart") = True Then
                ' Loaded only when PBSInfo.CustomerPart is set, and the loop checks the same flag
                ' before calling Find on this view, so the view is never touched unassigned.
                cols = "#tmpdb_PartList.ProductUID,#tmpdb_PartList.Lne As PartListLne,#tmpdb_PartList.Part As PartListPart,#tmpdb_PartList.RefPart As PartListRefPart,"
                cols &= "CustPrce.CustPart"
                dts = "Select " & cols & " from #tmpdb_PartList inner join Product on Product.UID = #tmpdb_PartList.ProductUID"
                dts &= " inner join CustPrce on (Product.Part = CustPrce.Part and CustPrce.CustCode = '" & CustCode.Replace("'", "''") & "')"
                dts &= " where #tmpdb_PartList.ProductUID > 0 order by #tmpdb_PartList.Lne"
                dtCustomerPart = sqldb.getData(dts, "").Tables(0)
                dvCustomerPart = dtCustomerPart.DefaultView()
                dvCustomerPart.Sort = "PartListLne"
            End If

            'Get Product Kit info using the product UID
            cols = "#tmpdb_PartList.ProductUID,#tmpdb_PartList.Lne As PartListLne,#tmpdb_PartList.Part As PartListPart,#tmpdb_PartList.RefPart As PartListRefPart,"
            ' Kit components: products whose part is a KitCode, with each component part and
            ' quantity.
            cols &= "Kit.KitCode,Kit.KitPart,Kit.KitQty"
            dts = "Select " & cols & " from #tmpdb_PartList inner join Product on Product.UID = #tmpdb_PartList.ProductUID"
            dts &= " inner join Kit on (Product.Part = Kit.KitCode)"
            dts &= " where #tmpdb_PartList.ProductUID > 0 order by #tmpdb_PartList.Lne,Kit.KitPart"
            dtKitDetails = sqldb.getData(dts, "").Tables(0)
            dvKitDetails = dtKitDetails.DefaultView()
            dvKitDetails.Sort = "PartListLne"

            spTimer.Stop()
            Dim spTimer1 As New Stopwatch
            spTimer1.Start()

            'declare all variables
            Dim tmp() As String, Ln() As String
            ' The two-character markers are swapped for single characters so String.Split, which
            ' here takes one separator character, can cut on them.
            Dim ChrBlock As String = Chr(149).ToString
            Dim ChrSubItem As String = Chr(151).ToString
            Dim ChrItem As String = Chr(155).ToString

            'return result list of product keep into retResults array
            dx = dx.Replace("~~", ChrBlock)  '149
            dx = dx.Replace("~_", ChrSubItem)  '151
            dx = dx.Replace("~|", ChrItem)  '155
            ' tmp(0) is the part before the first item separator and is replaced by the header
            ' row; items 1..n are the request lines.
            tmp = dx.Split(ChrItem)

            ' Slots 1 to 70 are fixed column names; extra requested fields start at slot 71. For
            ' example, ProductFields "a,b" gives AddFieldCount 2 and names in slots 71 and 72.
            MaxFieldCount = 70
            If ProductFields = "" Then
                AddFieldCount = 0
            Else
                AddFieldCount = ProductFields.Split(",").Length
                ProductFieldsArray = ProductFields.Split(",")
            End If

            ' VB array bounds are inclusive, so this has MaxFieldCount + AddFieldCount + 1 slots,
            ' index 0 included.
            Dim retResults(MaxFieldCount + AddFieldCount) As Object
            ' Slot 0 of the header holds the number of request items, which is the upper bound of
            ' tmp.
            retResults(0) = UBound(tmp)
            retResults(1) = "part"
            retResults(2) = "refpart"
            retResults(3) = "descr"
            retResults(4) = "grpcode"
            retResults(5) = "prefsupp"
            retResults(6) = "location"
            retResults(7) = "instkqty"
            retResults(8) = "available"
            retResults(9) = "localinstkqty"
            retResults(10) = "localavailable"
            retResults(11) = "weight"
            retResults(12) = "packsize"
            retResults(13) = "volume"
            retResults(14) = "picturefile"
            retResults(15) = "notes"
            retResults(16) = "markup"
            retResults(17) = "minlvlqty"
            retResults(18) = "maxlvlqty"
            retResults(19) = "suppordqty"
            retResults(20) = "custordqty"
            retResults(21) = "bkordqty"
            retResults(22) = "price1"
            retResults(23) = "price2"
            retResults(24) = "price3"
            retResults(25) = "price4"
            retResults(26) = "price5"
            retResults(27) = "price6"

            retResults(28) = "avecost"
            retResults(29) = "lastcost"
            retResults(30) = "currcost"
            retResults(31) = "taxcode"
            retResults(32) = "pricelvl"
            retResults(33) = "salqtymtd"
            retResults(34) = "salqtyytd"
            retResults(35) = "salqtyly"
            retResults(36) = "avesale"

            retResults(37) = "lpurdate"
            retResults(38) = "supppart"
            retResults(39) = "suppfob"
            retResults(40) = "suppcost"
            retResults(41) = "unitqty"
            retResults(42) = "orderqty"
            retResults(43) = "refprice"
            retResults(44) = "price"
            retResults(45) = "disc"
            retResults(46) = "qtypricelevels"
            retResults(47) = "barcode"
            retResults(48) = "active"
            retResults(49) = "subgroup"
            retResults(50) = "tag"
            retResults(51) = "customerpart"
            retResults(52) = "uid" '0.6.0.8 add

            '3.0.5.7 Start
            retResults(53) = "areaqtyavailable"

            '3.0.5.8 Start
            retResults(54) = "customerpricelevel"
            retResults(55) = "zerostock"

            '3.0.5.8 End
            retResults(56) = "areadetails"
            '3.0.5.7 End

            '3.0.5.8 Start
            retResults(57) = "deposit"
            '3.0.5.8 End
            retResults(58) = "columndetails"

            '3.0.5.9 Start
            retResults(59) = "useqtymtd"
            retResults(60) = "useqtyytd"
            retResults(61) = "useqtyly"
            '3.0.5.9 End

            '3.5.7.2 Start
            retResults(62) = "fixprice"
            retResults(63) = "duty"
            '3.5.7.2 End

            retResults(64) = "kitparts"

            retResults(65) = "kitmanual"

            '3.8.5.4 Start
            retResults(66) = "baseprice"
            '3.8.5.4 End

            '3.8.5.15
            retResults(67) = "seriallist"  '3.8.5.15

            '3.8.5.9
            retResults(68) = "suppcsgnqty"  '3.8.5.9

            '3.8.5.14
            retResults(69) = "altsuppcodepart"

            '3.8.5.20
            retResults(70) = "hidden"

            'Begin Creating fields format
            If AddFieldCount > 0 Then
                For FieldCount As Integer = 0 To AddFieldCount - 1
                    ' Extra field names are appended after slot 70 in the order given; in the data
                    ' rows these slots are cleared for each line and not filled later.
                    retResults((MaxFieldCount + FieldCount + 1)) = ProductFieldsArray(FieldCount)
                Next
            End If

            ' The header is joined with the text marker "~_" directly, so it needs no conversion
            ' back.
            tmp(0) = String.Join("~_", retResults)

            'End Manipulating the fields 
            'Begin Creating Result Table
            For i = 0 To dtPartList.Rows.Count - 1

                ' Fields of the current request item; the item must have at least three fields,
                ' because the quantity is read from index 2 on both the found and not-found paths.
                Ln = tmp(i + 1).Split(ChrSubItem)
                sPartG = Ln(PartCol)
                sRefPartG = Ln(QtyCol)

                Dim tmpSStr As String = ""

                ' Clears every slot except slot 0 so no value from the previous line leaks into
                ' this one.
                For cCount As Integer = 1 To (retResults.GetUpperBound(0))
                    retResults(cCount) = ""
                Next cCount

                ' A fourth field, when present, is returned unchanged as "columndetails".
                If Ln.GetUpperBound(0) >= additionalDetailsCol Then
                    retResults(58) = Ln(additionalDetailsCol)
                Else
                    retResults(58) = ""
                End If

                ' A UID still at 0 after the lookup chain means no route matched this line.
                Dim retProductUID As Double = dtPartList.Rows(i)("ProductUID")
                ' Unmatched lines echo the entered part, refpart and quantity, set the description
                ' to "Not Found" and set available to "X" so the caller can flag them.
                If retProductUID = 0 Then
                    'No such product: skip the product line
                    retResults(42) = Ln(QtyCountCol) 'pass the qty to change (not checked below)
                    retResults(1) = Ln(PartCol)
                    retResults(2) = Ln(QtyCol)
                    retResults(3) = "Not Found"
                    retResults(8) = "X"
                Else
                    'Found: fill in the product details
                    Dim intRowIndex As Integer = dvProducts.Find(Str(i + 1))
                    ' -1 means this line has no product row.
                    If intRowIndex > -1 Then
                        Dim thisDV As DataRowView = dvProducts(intRowIndex)

                        ' Val reads the leading number of the quantity field, so blank or
                        ' non-numeric text gives 0.
                        Dim CQty As Single = Val(Ln(2))

                        ' Slot 0 is set to 1 for a line that was found.
                        retResults(0) = 1
                        retResults(1) = Trim(thisDV("Part") & "")
                        retResults(2) = Trim(thisDV("OEM") & "")
                        retResults(3) = fnPad(thisDV("Descr") & "")
                        retResults(4) = fnPad(thisDV("GrpCode") & "")
                        retResults(5) = fnPad(thisDV("PrefSupp") & "")
                        retResults(6) = fnPad(thisDV("Location") & "")
                        retResults(7) = formatN1(Val(thisDV("InStkQty") & ""))
                        ' Available is stock minus customer orders minus job orders: InStk 10,
                        ' CustOrd 3, JCOrd 2 gives 5.
                        retResults(8) = formatN1(Val(thisDV("InStkQty") & "") - Val(thisDV("CustOrdQty") & "") - Val(thisDV("JCOrdQty") & ""))
                        If WHArea > "" Then
                            'only applies for multi-warehouse database
                            Dim intRowIndexCsgn As Integer = dvCsgnProducts.Find(Str(i + 1))
                            Dim dvAreaQty As DataView
                            ' Local figures come from the warehouse-area row; in this branch the
                            ' min/max, order and sales slots hold area values, not product-wide
                            ' ones.
                            If intRowIndexCsgn > -1 Then
                                Dim thisDVCsgn As DataRowView = dvCsgnProducts(intRowIndexCsgn)
                                retResults(9) = formatN1(Val(thisDVCsgn("Instkqty") & ""))
                                retResults(10) = formatN1(Val(thisDVCsgn("Instkqty") & "") - Val(thisDVCsgn("CustOrdQty") & "") - Val(thisDVCsgn("JCOrdQty") & ""))
                                retResults(17) = formatN1(Val(thisDVCsgn("MinLvlQty") & ""))
                                retResults(18) = formatN1(Val(thisDVCsgn("MaxLvlQty") & ""))
                                retResults(19) = formatN1(Val(thisDVCsgn("SuppOrdQty") & ""))
                                retResults(20) = formatN1(Val(thisDVCsgn("CustOrdQty") & ""))
                                retResults(21) = formatN1(Val(thisDVCsgn("BkOrdQty") & ""))
                                retResults(33) = formatN1(Val(thisDVCsgn("SalQtyMtd") & ""))
                                retResults(34) = formatN1(Val(thisDVCsgn("SalQtyYtd") & ""))
                                retResults(35) = formatN1(Val(thisDVCsgn("SalQtyLY") & ""))
                                retResults(36) = formatN1(Val(thisDVCsgn("AveSale") & ""))

                                retResults(59) = formatN1(Val(thisDVCsgn("UseQtyMtd") & ""))
                                retResults(60) = formatN1(Val(thisDVCsgn("UseQtyYtd") & ""))
                                retResults(61) = formatN1(Val(thisDVCsgn("UseQtyLY") & ""))

                                ' Builds the area details text from the product row and its area
                                ' row.
                                retResults(56) = createAreaDetailsSQL(WHArea, thisDV, DBLocation, thisDVCsgn) 'for 3.0.5.7
                            Else
                                ' No stock record in the area means the local figures are 0. The
                                ' sales and usage slots are not filled here, so they keep the
                                ' empty string from the clearing loop.
                                retResults(9) = 0
                                retResults(10) = 0
                                retResults(17) = 0
                                retResults(18) = 0
                                retResults(19) = 0
                                retResults(20) = 0
                                retResults(21) = 0
                                retResults(56) = ""  'for 3.0.5.7
                            End If
                            ' Narrows the all-areas table to this product's rows by part. The
                            ' RowFilter stays set on the shared default view until the next line
                            ' replaces it.
                            dvAreaQty = dtCsgnProductAreaDetails.DefaultView
                            dvAreaQty.RowFilter = "Part = '" & Trim(thisDV("Part") & "").Replace("'", "''") & "'"
                            If dvAreaQty.Count > 0 Then
                                retResults(53) = createAreaQtySQL(WHArea, thisDV, DBLocation, dvAreaQty)
                            Else
                                retResults(53) = ""
                            End If
                        Else
                            ' Without a warehouse area the local figures equal the product-wide
                            ' ones.
                            retResults(9) = formatN1(Val(thisDV("InStkQty") & ""))
                            retResults(10) = formatN1(Val(thisDV("InStkQty") & "") - Val(thisDV("CustOrdQty") & "") - Val(thisDV("JCOrdQty") & ""))
                            retResults(17) = formatN1(Val(thisDV("MinLvlQty") & ""))
                            retResults(18) = formatN1(Val(thisDV("MaxLvlQty") & ""))
                            retResults(19) = formatN1(Val(thisDV("SuppOrdQty") & ""))
                            retResults(20) = formatN1(Val(thisDV("CustOrdQty") & ""))
                            retResults(21) = formatN1(Val(thisDV("BkOrdQty") & ""))
                            retResults(33) = formatN1(Val(thisDV("SalQtyMtd") & ""))
                            retResults(34) = formatN1(Val(thisDV("SalQtyYtd") & ""))
                            retResults(35) = formatN1(Val(thisDV("SalQtyLY") & ""))
                            retResults(36) = formatN1(Val(thisDV("AveSale") & ""))

                            retResults(59) = formatN1(Val(thisDV("UseQtyMtd") & ""))
                            retResults(60) = formatN1(Val(thisDV("UseQtyYtd") & ""))
                            retResults(61) = formatN1(Val(thisDV("UseQtyLY") & ""))

                            ' Without a warehouse area the area availability text is built without
                            ' an area view; Nothing is passed in place of one.
                            retResults(53) = createAreaQtySQL(WHArea, thisDV, DBLocation, Nothing)
                        End If

                        retResults(11) = thisDV("Weight") & ""
                        retResults(12) = thisDV("PackSize") & ""
                        retResults(13) = thisDV("Volume") & ""

                        retResults(62) = thisDV("FixPrice") & ""

                        '4.5.0.3 Start PBS-301
                        If System.IO.File.Exists(imagePath & Trim(thisDV("Part") & "") & ".jpg") Then
                            ' The picture column holds the file name only when the file exists on
                            ' disk at this moment; otherwise it is empty.
                            retResults(14) = Trim(thisDV("Part") & "") & ".jpg"
                        Else
                            retResults(14) = ""
                        End If

                        retResults(15) = Trim(thisDV("Notes") & "")
                        retResults(16) = Trim(thisDV("Markup") & "")
                        ' Val turns null or blank prices into 0 instead of raising an error.
                        retResults(22) = Val(thisDV("Price1") & "")
                        retResults(23) = Val(thisDV("Price2") & "")
                        retResults(24) = Val(thisDV("Price3") & "")
                        retResults(25) = Val(thisDV("Price4") & "")
                        retResults(26) = Val(thisDV("Price5") & "")
                        retResults(27) = Val(thisDV("Price6") & "")
                        retResults(28) = Val(thisDV("AveCost") & "")
                        retResults(29) = Val(thisDV("LastCost") & "")
                        retResults(30) = Val(thisDV("CurrCost") & "")
                        retResults(31) = thisDV("TaxCode") & ""
                        retResults(32) = thisDV("PriceLvl") & ""
                        retResults(37) = thisDV("LPurDate") & ""
                        retResults(38) = ""
                        retResults(39) = ""
                        retResults(40) = ""
                        retResults(41) = Trim(thisDV("UnitQty") & "")
                        retResults(42) = CQty
                        retResults(43) = ""
                        retResults(44) = ""
                        retResults(45) = ""
                        retResults(46) = ""
                        retResults(47) = Trim(thisDV("BarCode") & "")
                        retResults(48) = thisDV("Active")
                        retResults(49) = Trim(thisDV("SubGroup") & "")
                        retResults(50) = Trim(thisDV("Tag") & "")
                        retResults(55) = thisDV("ZeroStock") & ""
                        retResults(57) = Trim(thisDV("Deposit") & "")
                        retResults(63) = Trim(thisDV("Duty") & "")
                        retResults(65) = thisDV("KitManual") & "" 'Imported From Product
                        retResults(68) = thisDV("SuppCsgnQty") & ""
                        retResults(69) = tmpSStr
                        retResults(70) = thisDV("Hidden")

                        'customerPart
                        retResults(51) = ""
                        ' The customer's own part code is shown only when the feature flag is set
                        ' and a CustPrce row for this customer and part exists.
                        If dtPBSInfo.Rows(0)("CustomerPart") = True Then
                            Dim intRowIndexCustPart As Integer = dvCustomerPart.Find(Str(i + 1))
                            If intRowIndexCustPart > -1 Then retResults(51) = Trim((dvCustomerPart(intRowIndexCustPart)("CustPart") & ""))
                        End If

                        'UID
                        retResults(52) = Val(thisDV("UID") & "")

                        'seriallist
                        retResults(67) = "False"
                        ' "True" only for tagged products with at least one serial number row;
                        ' untagged products always report "False".
                        If thisDV("Tag") = True Then
                            Dim intRowIndexSerial As Integer = dvProductSerial.Find(Str(i + 1))
                            If intRowIndexSerial > -1 Then retResults(67) = "True"
                        End If

                        'Get any kit info
                        Dim kitDetails As String = ""
                        ' Components are collected from the found row onward while KitCode still
                        ' equals this product's part, giving text such as "BOLT:4,NUT:4".
                        Dim intRowIndexKit As Integer = dvKitDetails.Find(Str(i + 1))
                        If intRowIndexKit > -1 Then
                            For intCount As Integer = intRowIndexKit To dvKitDetails.Count - 1
                                ' Stops at the first row for a different kit, since rows from the
                                ' next line follow in the sorted view.
                                If dvKitDetails(intCount)("KitCode") <> thisDV.Item("Part") Then Exit For
                                If kitDetails > "" Then kitDetails = kitDetails & ","
                                kitDetails = kitDetails & dvKitDetails(intCount)("KitPart") & ":" & dvKitDetails(intCount)("KitQty")
                            Next
                        End If


                        retResults(64) = kitDetails


                        'End Kit Info

                        'Begin Calculating Price 
                        If SuppCode > "" Then
                            'Find any suppCode product part
                            Dim intRowIndexAlt As Integer = dvAltSuppCodeProducts.Find(Str(i + 1))
                            ' With a supplier code, the supplier's part, FOB and cost are shown
                            ' with at least one decimal place, for example 12.5 becomes "12.50".
                            If intRowIndexAlt > -1 Then
                                retResults(38) = Trim(dvAltSuppCodeProducts(intRowIndexAlt)("SuppPart") & "")
                                retResults(39) = Format(Val(dvAltSuppCodeProducts(intRowIndexAlt)("SuppFOB") & ""), "#####.#0")
                                retResults(40) = Format(Val(dvAltSuppCodeProducts(intRowIndexAlt)("SuppCost") & ""), "#####.#0")

                            Else
                                ' No ProdAlt row for this supplier: the product's own part is
                                ' shown as the supplier part, and FOB and cost stay empty.
                                retResults(38) = Trim(thisDV("Part") & "") 'there is no supplier product for the selected
                            End If
                        End If

                        ' These are not locals, so they are reset per line before any pricing;
                        ' otherwise a discount, level or quantity-break text from an earlier line
                        ' could reach slots 45, 46 and 54.
                        CustomerDisc = "" : CustomerPLvl = "" : QtyPriceLevels = ""
                        If CustCode > "" And dtCustDetails.Rows.Count > 0 Then

                            ' Pricing starts from Price1 as both the reference and selling price;
                            ' each later step may lower or replace LPrice.
                            PriceLineLooping = 0 : basePrice = 0 : LPrice = 0
                            CRefPrice = Val(thisDV("Price1") & "")
                            LPrice = Val(thisDV("Price1") & "")

                            'Initialize for using later adding to the product Result
                            CustomerDisc = "" : CustomerPLvl = "" : QtyPriceLevels = ""

                            ' First step: the price for the customer's price level, with the
                            ' current quantity, replaces the Price1 start value.
                            LPrice = CalcPriceDR(dtCustDetails.Rows(0)("PriceLvl") & "", LPrice, dtBaseDetails, thisDV, dtCustDetails, dtPBSInfo, dtBusInfo, CQty, "", False)

                            'IF the price permanent => want to get most special price & the lowest
                            Dim TPLvl As String
                            Dim PromoPrice As Double
                            Dim FlagPromoPrice As Boolean

                            ' Second step: special prices, only when the customer has any
                            ' special-price rows.
                            If dtSpecPrice.Count > 0 Then
                                Dim fnDv As String = ""
                                ' Group special prices are matched on one product key, chosen in
                                ' this order: the product price level if Info.PriceLvl is set,
                                ' else the preferred supplier if pricing by supplier, else the
                                ' product group.
                                If dtBaseDetails.Rows(0)("PriceLvl") = True Then
                                    fnDv = Trim(thisDV("PriceLvl") & "")
                                ElseIf dtPBSInfo.Rows(0)("PriceBySupplier") = True Then
                                    fnDv = Trim(thisDV("PrefSupp") & "")
                                Else
                                    fnDv = Trim(thisDV("GrpCode") & "")
                                End If

                                If fnDv > "" Then
                                    ' Keeps rows for this exact part, for the chosen group key, or
                                    ' for the wildcard group "*". The filter replaces the previous
                                    ' line's filter on the same view.
                                    dtSpecPrice.RowFilter = "(Part = '" & Trim(thisDV("Part") & "").Replace("'", "''") & "' or Group='" & fnDv.Replace("'", "''") & "'  or Group= '*' ) "
                                Else
                                    dtSpecPrice.RowFilter = "Part = '" & Trim(thisDV("Part") & "").Replace("'", "''") & "'  or Group= '*' "
                                End If

                                ' A nonzero result means a special price applied; it replaces
                                ' LPrice and also blocks the Price6 rule below for customers on
                                ' level blank or "A".
                                dblRefPriceG = SpecPriceArrayDR(dtCustDetails.Rows(0)("PriceLvl") & "", LPrice, dtBaseDetails, thisDV, dtCustDetails, dtPBSInfo, dtBusInfo, dtSpecPrice, CQty, dtSpecPrice.Count, "", False)

                                If dblRefPriceG <> 0 Then
                                    LPrice = dblRefPriceG 'the max value above refprice
                                End If
                            End If

                            ' The first letter of the customer's price level, uppercased, chooses
                            ' which promotion column applies.
                            TPLvl = UCase(Mid(dtCustDetails.Rows(0)("PriceLvl") & "", 1, 1))
                            PromoPrice = 0 : FlagPromoPrice = False
                            ' Promotion applies only when the customer allows promotions and both
                            ' product promotion dates parse as dates.
                            If (dtCustDetails.Rows(0)("NoPromo") = False) And (IsDate(thisDV("ProstDate") & "")) And (IsDate(thisDV("ProFinDate") & "")) Then
                                'If the pricing date is within the promo dates get the promo1...6 per letter
                                Dim pStDate As Date = thisDV("ProstDate")
                                Dim pFinDate As Date = thisDV("ProFinDate")
                                Dim pbsDate As Date = dtBaseDetails.Rows(0)("pbsdate")
                                ' The pricing date parameter, when valid, replaces the system
                                ' date; the test is inclusive at both ends.
                                If IsDate(pricingDate) Then pbsDate = pricingDate

                                If pbsDate >= pStDate And pbsDate <= pFinDate Then
                                    ' Letters G to K use the level-A promotion: "H" becomes "A"
                                    ' and reads Promo1.
                                    If TPLvl > "F" And TPLvl < "L" Then
                                        TPLvl = "A"
                                    End If

                                    ' Promo1 is the default, so blank or unlisted letters (L
                                    ' onward) also read Promo1.
                                    PromoPrice = Val(thisDV("Promo1") & "")
                                    If TPLvl = "A" Then PromoPrice = Val(thisDV("Promo1") & "")
                                    If TPLvl = "B" Then PromoPrice = Val(thisDV("Promo2") & "")
                                    If TPLvl = "C" Then PromoPrice = Val(thisDV("Promo3") & "")
                                    If TPLvl = "D" Then PromoPrice = Val(thisDV("Promo4") & "")
                                    If TPLvl = "E" Then PromoPrice = Val(thisDV("Promo5") & "")
                                    If TPLvl = "F" Then PromoPrice = Val(thisDV("Promo6") & "")
                                End If

                                ' A promotion only wins if it is positive and below the price so
                                ' far: Promo1 8.50 against LPrice 9.00 gives 8.50; a 0 or higher
                                ' promo is ignored.
                                If PromoPrice > 0 And PromoPrice < LPrice Then
                                    FlagPromoPrice = True
                                    LPrice = PromoPrice
                                    basePrice = PromoPrice
                                    CustomerDisc = ""  'no use as customerdisc will replace by group specprice later
                                End If
                            End If
                            ' The Price6 rule needs the customer flag, a positive Price6 and the
                            ' product's PriceFRetail flag together.
                            If dtCustDetails.Rows(0)("PrimarySupplierPriceF") = True And Val(thisDV("Price6") & "") > 0 And thisDV("PriceFRetail") = True Then
                                If dtBaseDetails.Rows(0)("PrntRetail") = True Then CRefPrice = Val(thisDV("Price6") & "")
                                ' Price6 becomes the selling price either for a plain customer (no
                                ' promotion, no special price, level blank or "A"), or when the
                                ' customer enforces it and there is no promotion or Price6 is
                                ' cheaper. In that case base price, discount and level text are
                                ' cleared.
                                If (FlagPromoPrice = False And dblRefPriceG = 0 And (Trim(dtCustDetails.Rows(0)("PriceLvl") & "") = "" Or Trim(dtCustDetails.Rows(0)("PriceLvl") & "") = "A")) Or (dtCustDetails.Rows(0)("EnforcePriceF") = True And (FlagPromoPrice = False Or Val(thisDV("Price6") & "") < LPrice)) Then
                                    'under "special condition" => reference only
                                    CRefPrice = Val(thisDV("Price6") & "")
                                    LPrice = Val(thisDV("Price6") & "")
                                    basePrice = 0
                                    CustomerDisc = ""
                                    CustomerPLvl = ""
                                End If
                            End If

                            'now check the rebate
                            If RebateYN Then
                                ' The rebate is a percentage taken off all three prices and
                                ' skipped for products on level "N": rebate 5 on 20.00 gives 20 *
                                ' 95 / 100 = 19.00.
                                If ((Val(dtCustDetails.Rows(0)("Rebate") & "")) <> 0 And (Trim(thisDV("PriceLvl") & "")) <> "N") Then
                                    LPrice = LPrice * (100 - Val(dtCustDetails.Rows(0)("Rebate") & "")) / 100
                                    LPrice = Rounding(LPrice, 0.01)
                                    basePrice = basePrice * (100 - Val(dtCustDetails.Rows(0)("Rebate") & "")) / 100
                                    basePrice = Rounding(basePrice, 0.01)
                                    CRefPrice = CRefPrice * (100 - Val(dtCustDetails.Rows(0)("Rebate") & "")) / 100
                                    CRefPrice = Rounding(CRefPrice, 0.01)
                                End If
                            End If

                            'MarkUp Price
                            If (Val(thisDV("Markup") & "") <> 0) And ((Trim(thisDV("PriceLvl") & "") = "N") Or (Trim(thisDV("PriceLvl") & "") = "Y")) Then
                                Dim DirInfo As DirectoryInfo
                                Dim strImportPath As String

                                ' Markup is applied only if a POLData folder exists under the
                                ' database location; otherwise products on level N or Y keep the
                                ' unmarked price.
                                strImportPath = DBLocation & "\POLData"
                                DirInfo = New DirectoryInfo(strImportPath)
                                If DirInfo.Exists Then
                                    ' Markup is added as a percentage: 10 on 19.00 gives 20.90
                                    ' after rounding to 0.01.
                                    LPrice = LPrice * (100 + Val(thisDV("Markup") & "")) / 100
                                    LPrice = Rounding(LPrice, 0.01)
                                    basePrice = LPrice * (100 + Val(thisDV("Markup") & "")) / 100
                                    basePrice = Rounding(LPrice, 0.01)
                                End If
                            End If
                            'Show Price now same as price
                            If CRefPrice < LPrice Then CRefPrice = LPrice

                            ' The reference price shown is never below the selling price.
                            If CRefPrice < LPrice Then CRefPrice = LPrice

                            ' Prices go out as text with two decimals; base price goes out
                            ' unformatted.
                            retResults(43) = Format(CRefPrice, "#####0.00")
                            retResults(44) = Format(LPrice, "#####0.00")
                            retResults(45) = CustomerDisc
                            retResults(46) = QtyPriceLevels
                            retResults(54) = CustomerPLvl
                            retResults(66) = basePrice
                        End If
                    End If
                End If

                'Finished building the string so need to assign it to the results array

                tmp(i + 1) = String.Join("~_", retResults)


            Next

            'End Outer Loop
            sqldb.close()

            spTimer1.Stop()


            ' Turns any single-character field separator left in the header back into the "~_"
            ' text marker.
            tmp(0) = tmp(0).Replace(ChrSubItem, "~_")
            ' Items are rejoined with "~|", so the reply has one item per request item plus the
            ' header.
            dx = String.Join("~|", tmp)
            'End get part sql

            GetProductDetailsSQLDX = dx

        Catch ex As Exception
            ' Any failure, including a bad temp-table build or an index error from a short request
            ' item, is logged with the class and method name. The connection is closed on this
            ' path as well.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            sqldb.close()
            ' The leading "! " marks the reply as an error message rather than product data.
            GetProductDetailsSQLDX = "! " & ex.Message
        End Try
    End Function


End Class
