' Looks up products for one customer and returns them as a single delimited string, priced for
' that customer, or a string starting with "!" on a lock, a missing customer or an error. Products
' are found by a caller-supplied WHERE fragment, alternate supplier parts by a second fragment
' through ProdAlt, or, when customer part numbers are enabled, by the customer's own part number
' mapped through CustPrce. The rows are merged, sorted by Part and capped at the requested count.
' Each row is then priced through the shared helpers CalcPriceDR and SpecPriceArrayDR, promotions
' and rebate are applied, and stock, picture and spec fields are written out. Rows are joined with
' "~|" and fields with "~_", and the first row holds the total match count followed by the column
' names.
Option Explicit On
Option Strict Off
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web.Services
Imports Microsoft.Reporting.WebForms

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' SrchProductSQL and SrchProdAltSQL are raw WHERE-clause fragments pasted into the queries;
    ''' WHArea selects warehouse stock; SearchRecords caps the rows returned (0 means 10); RebateYN
    ''' turns on the customer's rebate percentage; PricingQty is passed to the pricing helpers.
    ''' </summary>
    Friend Function GetProductPriceAltDX(ByVal SrchProductSQL As String, ByVal SrchProdAltSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single) As String
        Dim LockStatus As String
        ' A lock status beginning with "!" is passed back unchanged, so callers see the same "!"
        ' error convention used throughout this method.
        LockStatus = getLockStatus(DBLocation, "READ", "")
        If Mid(LockStatus, 1, 1) = "!" Then
            Return LockStatus
        End If

        Dim Timer1 As New Stopwatch()
        Dim Timer2 As New Stopwatch()
        Dim Timer3 As New Stopwatch()
        Dim Paramds As New DataSet
        Dim pbs As DataTable
        Dim pbssysdt As DataTable
        Dim pbsreg As DataTable
        Dim ProductDT As DataTable = Nothing
        Dim ProdAltDT As DataTable = Nothing
        Dim ProdCounts As DataTable
        Dim tempdt As DataTable
        Dim bindingData As DataTable = New DataTable
        Dim cust As DataTable
        Dim custprce As DataTable
        Dim csgnyn As Boolean = False

        Dim CsgnWHArea As String = ""
        Dim csgnshow As Boolean

        Dim reccount As Integer
        Dim reccount2 As Integer
        Dim loadrecs As Integer
        Dim rowpos As Integer

        Dim SQLstring As String
        Dim CustSQLString As String

        Dim CustCounts As Integer
        Dim ProdCounts1 As Integer
        Dim ProdCounts2 As Integer

        Dim OutPutString As String

        Dim AllowCustShow As Boolean

        Dim RowArray As String()
        Dim Columnarray As String()

        Dim colcount As Integer
        Dim rowcount As Integer

        Dim rowdv As DataView
        Dim schrows As Integer

        Dim drv As DataRowView
        Dim AllowShow As Boolean = False
        Dim AltOnlyFound As Boolean = False
        Dim SupplierPart As String = ""
        Dim SupplierOnly As String = ""
        Dim InternalPart As String = ""
        Dim AltSQLstring As String = ""
        Dim SuppTrytoConvert As Boolean
        Dim i As Integer
        Dim ProdCountTotal As Integer = 0

        Dim PricingPrice As Double
        Dim SpecialPrice As Double
        Dim PromoPrice As Double
        Dim PromoStartDate As Date
        Dim PromoEndDate As Date
        Dim TodaysDate As Date
        Dim PromoCode As String
        Dim PriceLvl As String

        Timer1.Start()
        Timer2.Start()
        ' The database is opened and the three settings tables are read before the Try, so an
        ' exception here reaches the caller rather than coming back as a "!" string.
        sqldb.open(DBLocation, "")


        ' Only row 0 of each settings table is read below: Info supplies the system date,
        ' price-level and consignment switches, PBSInfo the supplier-pricing and customer-part
        ' switches, and BusInfo the ShowSODate switch.
        pbs = sqldb.getData("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2,CsgnYN, CsgnWH from Info", "").Tables(0)
        pbssysdt = sqldb.getData("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo", "").Tables(0)
        pbsreg = sqldb.getData("Select UseLowestPriceAS,FixedPriceUsePriceLvl,ShowSODate from BusInfo", "").Tables(0)

        'get the warehouse options
        CsgnWHArea = Trim(pbs.Rows(0).Item("CsgnWH") & "")
        ' A WHArea of two or more characters replaces the default consignment warehouse from Info;
        ' a one-character WHArea leaves the default in place but still triggers the ProdCsgn
        ' lookups below, which only test WHArea > "".
        If Len(Trim(WHArea)) > 1 Then
            CsgnWHArea = WHArea
        End If
        ' CsgnYN is converted to Boolean through late binding, which Option Strict Off allows.
        csgnshow = Trim(pbs.Rows(0).Item("CsgnYN"))

        Try

            ' The fragments arrive with ^ in place of & and ` in place of <, and are turned back
            ' before being used in SQL.
            SrchProductSQL = SrchProductSQL.Replace("^", "&").Replace("`", "<")
            SrchProdAltSQL = SrchProdAltSQL.Replace("^", "&").Replace("`", "<")
            ' Val of 0 gives the default of 10 rows; any other value is used directly as the TOP
            ' count and as the output cap.
            If Val(SearchRecords) = 0 Then
                loadrecs = 10
            Else
                loadrecs = Val(SearchRecords)
            End If

            Dim ProductSQLstr As String = ""
            Dim ProductcountSQLstr As String = ""
            Dim ProductCounts As Integer = 0
            Dim ProdAltcountSQLstr As String = ""
            Dim ProdAltCounts As Integer = 0
            Dim CustomerPart As String = ""
            Dim SuppInternalPart As String = ""

            If pbssysdt.Rows(0).Item("CustomerPart") = True Then
                ' The customer part is the text between the first pair of single quotes, with *
                ' removed; for example "Part like 'AB12*'" gives "AB12". It must be longer than
                ' one character after trimming to be tried.
                If SrchProductSQL.Split("'"c).Length > 1 Then CustomerPart = SrchProductSQL.Split("'"c)(1).Replace("*", "")
                If Len(Trim(CustomerPart)) > 1 Then
                    ' This overwrites SrchProductSQL with a CustPrce-to-Product join, so the value
                    ' logged on error can be this query rather than the caller's fragment.
                    SrchProductSQL = "Select CustCode, CustPart, Product.Part as ProductPart from Custprce inner join Product on Product.Part = CustPrce.Part where CustCode ='" & Replace(CustCode, "'", "''") & "' and CustPart ='" & CustomerPart & "'"
                    ProdCounts = sqldb.getData(SrchProductSQL, "").Tables(0)
                    If ProdCounts.Rows.Count > 0 Then
                        SuppInternalPart = ProdCounts.Rows(0).Item("ProductPart") & ""
                        ' A match means the customer's part maps to exactly one internal part, so
                        ' only that product is loaded and AllowShow marks that the normal search
                        ' and the ProdAlt search are skipped.
                        If SuppInternalPart > "" Then
                            ProductSQLstr = "Select  top 1"
                            ProductSQLstr &= " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                            ProductSQLstr &= " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                            ProductSQLstr &= " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                            ProductSQLstr &= " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,SuppOrdQty,JCOrdQty,BarCode, Notes,  CurrCost,LastCost,AveCost,TaxCode, "
                            ProductSQLstr &= " markup,pricelvl,PackSize, PictureFile,Category,SuppOrdDate,Deposit,UnitSale, UnitQty,Brand,WebURL,0 as available,'' as specs,0 as ConsolidatedInStkQty"
                            ProductSQLstr &= " from Product"
                            ProductSQLstr &= " where Product.Part = '" & SuppInternalPart & "'"
                            AllowShow = True
                            ProductDT = sqldb.getData(ProductSQLstr, "").Tables(0)
                            'do the product counts from prodcsgn table
                            If WHArea > "" Then
                                ' Stock per consignment area for the single part is handed to
                                ' getProductAreaDetailsSQL along with the product table, and its
                                ' returned table replaces ProductDT.
                                ProductcountSQLstr = "Select ProdCsgn.Part,ProdCsgn.Area, ProdCsgn.InStkQty,ProdCsgn.CustOrdQty,ProdCsgn.BkOrdQty,ProdCsgn.SuppOrdQty,ProdCsgn.JCOrdQty,CsgnArea.DisableArea"
                                ProductcountSQLstr &= " from Product inner join ProdCsgn on ProdCsgn.Part = Product.Part inner join CsgnArea on Prodcsgn.Area = CsgnArea.Area"
                                ProductcountSQLstr &= " where Product.Part = '" & SuppInternalPart & "'"
                                ProdCounts = sqldb.getData(ProductcountSQLstr, "").Tables(0)
                                ProductDT = getProductAreaDetailsSQL(WHArea, ProductDT, ProdCounts, DBLocation)
                            End If

                            'get the product specs
                            ProductcountSQLstr = "Select Product.Part,ProdSpec.Specs"
                            ' Specs come from ProdSpec; the product query seeds an empty specs
                            ' column, which getProductSpecsSQL receives together with these rows.
                            ProductcountSQLstr &= " from Product inner join ProdSpec on ProdSpec.Part = Product.Part"
                            ProductcountSQLstr &= " where Product.Part = '" & SuppInternalPart & "'"
                            ProdCounts = sqldb.getData(ProductcountSQLstr, "").Tables(0)
                            ProductDT = getProductSpecsSQL(WHArea, ProductDT, ProdCounts, DBLocation)
                        End If
                    End If
                End If
            End If

            ' The count is taken over the full search, not the TOP-limited page, and becomes part
            ' of the header total.
            If AllowShow = False Then
                'search for product
                ProductcountSQLstr = "Select count(*)"
                ProductcountSQLstr &= " from Product"
                ProductcountSQLstr &= " Where " & SrchProductSQL
                ProdCounts = sqldb.getData(ProductcountSQLstr, "").Tables(0)
                If ProdCounts.Rows.Count > 0 Then
                    ProductCounts = ProdCounts.Rows(0).Item(0)
                Else
                    ProductCounts = 0
                End If
                ' Str returns a leading space for non-negative numbers, which SQL ignores here;
                ' ordering by Part makes the last loaded row the highest part number in the page.
                ProductSQLstr = "Select  top " & Str(loadrecs)
                ProductSQLstr &= " Part, OEM as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                ProductSQLstr &= " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                ProductSQLstr &= " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                ProductSQLstr &= " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,SuppOrdQty,JCOrdQty,BarCode, Notes,  CurrCost,LastCost,AveCost,TaxCode, "
                ProductSQLstr &= " markup,pricelvl,PackSize, PictureFile,Category,SuppOrdDate,Deposit,UnitSale, UnitQty,Brand,webURL,0 as available,'' as specs,0 as ConsolidatedInStkQty"
                ProductSQLstr &= " from Product"
                ProductSQLstr &= " Where " & SrchProductSQL
                ProductSQLstr &= " Order By Part "
                ProductDT = sqldb.getData(ProductSQLstr, "").Tables(0)
                If ProductDT.Rows.Count > 0 Then
                    rowpos = ProductDT.Rows.Count - 1
                    ' The last (highest) part loaded is used below to bound the ProdCsgn query to
                    ' the range actually on this page.
                    SupplierOnly = ProductDT.Rows(rowpos).Item("Part")
                    'Set data from warehouse for those in stock
                    If WHArea > "" Then
                        ' With no matches the area lookup is skipped entirely.
                        If ProductCounts > 0 Then
                            'only do the lookup if there are records to be reviewed
                            ProductcountSQLstr = "Select ProdCsgn.Part,ProdCsgn.Area, ProdCsgn.InStkQty,ProdCsgn.CustOrdQty,ProdCsgn.BkOrdQty,ProdCsgn.SuppOrdQty,ProdCsgn.JCOrdQty,CsgnArea.DisableArea"
                            ProductcountSQLstr &= " from Product inner join ProdCsgn on ProdCsgn.Part = Product.Part inner join CsgnArea on Prodcsgn.Area = CsgnArea.Area"
                            ' Bounding by Product.Part <= SupplierOnly keeps the area rows to
                            ' parts at or before the page's last part, e.g. page ending at "B200"
                            ' excludes ProdCsgn rows for "B300" onward.
                            ProductcountSQLstr &= " where " & SrchProductSQL & " and Product.Part <='" & SupplierOnly & "'"
                            ProductcountSQLstr &= " order By Product.Part"
                            ProdCounts = sqldb.getData(ProductcountSQLstr, "").Tables(0)
                            ProductDT = getProductAreaDetailsSQL(WHArea, ProductDT, ProdCounts, DBLocation)
                        End If
                    End If

                    'get the product specs
                    ProductcountSQLstr = "Select Product.Part,ProdSpec.Specs"
                    ProductcountSQLstr &= "  from Product inner join ProdSpec on ProdSpec.Part = Product.Part"
                    ' The specs query is not bounded by the last loaded part, so it can return
                    ' specs for parts beyond the page.
                    ProductcountSQLstr &= " where " & SrchProductSQL
                    ProductcountSQLstr &= " order By Product.Part"
                    ProdCounts = sqldb.getData(ProductcountSQLstr, "").Tables(0)
                    ProductDT = getProductSpecsSQL(WHArea, ProductDT, ProdCounts, DBLocation)
                End If
            End If


            ' get the prodalt products and add them to the prod table
            If AllowShow = False And SrchProdAltSQL > "" Then

                'search for product
                ProductcountSQLstr = "Select count (*)"
                ' Alternates are products joined through ProdAlt.SuppProd; the fragment is
                ' expected to filter on ProdAlt columns.
                ProductcountSQLstr &= " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd"
                ProductcountSQLstr &= " Where " & SrchProdAltSQL
                ProdCounts = sqldb.getData(ProductcountSQLstr, "").Tables(0)
                If ProdCounts.Rows.Count > 0 Then
                    ProdAltCounts = ProdCounts.Rows(0).Item(0)
                Else
                    ProdAltCounts = 0
                End If
                ' With no alternate matches, ProdAltDT stays Nothing and nothing is merged.
                If ProdAltCounts > 0 Then
                    ProductSQLstr = "Select  top " & Str(loadrecs)
                    ' For alternates RefPart is the supplier's part number rather than OEM; the
                    ' column list otherwise matches the product query so ImportRow below can copy
                    ' rows by column name.
                    ProductSQLstr &= " Part, SuppPart as RefPart, Descr, Price1,Price2,Price3,Price4,Price5,Price6, "
                    ProductSQLstr &= " PriceLvl, GrpCode, SubGroup, PrefSupp, PrefSupp2, Promo1,Promo2,Promo3,Promo4,Promo5,Promo6, Prostdate,ProFinDate,Future1,Future2,"
                    ProductSQLstr &= " PQty1,PQty2,PQty3,PQty4,PQty5,PQty6, FixPrice, "
                    ProductSQLstr &= " OEM, FixPrice,InStkQty, CustOrdQty,BkOrdQty,SuppOrdQty,JCOrdQty,BarCode, Notes, CurrCost,LastCost,AveCost,TaxCode, "
                    ProductSQLstr &= " markup,pricelvl,PackSize, PictureFile, Category, SuppOrdDate, Deposit,UnitSale, UnitQty, Brand,webURL,0 as available,'' as specs,0 as ConsolidatedInStkQty"
                    ProductSQLstr &= " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd "
                    ProductSQLstr &= " where " & SrchProdAltSQL
                    ProductSQLstr &= " Order By Part,SuppPart "
                    ProdAltDT = sqldb.getData(ProductSQLstr, "").Tables(0)
                    If ProdAltDT.Rows.Count > 0 Then
                        rowpos = ProdAltDT.Rows.Count - 1
                        ' Same page-bounding as the product search, taken from the last alternate
                        ' row.
                        SupplierOnly = ProdAltDT.Rows(rowpos).Item("Part")
                        'Set data from warehouse for those in stock
                        If WHArea > "" Then
                            ProductcountSQLstr = "Select ProdCsgn.Part,ProdCsgn.Area, ProdCsgn.InStkQty,ProdCsgn.CustOrdQty,ProdCsgn.BkOrdQty,ProdCsgn.SuppOrdQty,ProdCsgn.JCOrdQty,CsgnArea.DisableArea"
                            ProductcountSQLstr &= " from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd inner join ProdCsgn on ProdCsgn.Part = Product.Part  inner join CsgnArea on Prodcsgn.Area = CsgnArea.Area"
                            ' The area query joins through ProdAlt as well so it covers only parts
                            ' reached by the alternate search.
                            ProductcountSQLstr &= " where " & SrchProdAltSQL & " and Product.Part <='" & SupplierOnly & "'"
                            ProductcountSQLstr &= " order By Product.Part"
                            ProdCounts = sqldb.getData(ProductcountSQLstr, "").Tables(0)
                            ProdAltDT = getProductAreaDetailsSQL(WHArea, ProdAltDT, ProdCounts, DBLocation)
                        End If
                        'get the product specs
                        ProductcountSQLstr = "Select Product.Part,ProdSpec.Specs"
                        ' Alternate specs use the same join as the alternate search.
                        ProductcountSQLstr &= "  from Product inner Join ProdAlt on Product.Part = ProdAlt.SuppProd inner join ProdSpec on ProdSpec.Part = Product.Part"
                        ProductcountSQLstr &= " where " & SrchProdAltSQL
                        ProductcountSQLstr &= " order By Product.Part"
                        ProdCounts = sqldb.getData(ProductcountSQLstr, "").Tables(0)
                        ProdAltDT = getProductSpecsSQL(WHArea, ProdAltDT, ProdCounts, DBLocation)
                    End If
                    'add the prodalt records to the product list
                    For rowpos = 0 To ProdAltDT.Rows.Count - 1
                        ' Merged rows keep their own RefPart, so a part found both directly and as
                        ' an alternate appears twice with different reference numbers.
                        ProductDT.ImportRow(ProdAltDT.Rows(rowpos))
                    Next

                End If
            End If

            'sort on part
            rowdv = ProductDT.DefaultView
            ' Sorting the view, not the table, is what the output loop reads; the combined list
            ' can hold up to twice loadrecs rows before the cap below.
            rowdv.Sort = "Part"
            If AllowShow Then
                ' After the sort, item 0 is the single customer-part row, so RefPart shows the
                ' customer's number and OEM the internal part.
                rowdv.Item(0)("RefPart") = CustomerPart
                rowdv.Item(0)("OEM") = SuppInternalPart
            End If

            schrows = rowdv.Count
            ' Example: loadrecs 10, with 10 products and 6 alternates merged, gives 16 sorted rows
            ' of which only the first 10 by Part are output.
            If schrows > loadrecs Then
                schrows = loadrecs
            End If

            ' The customer is checked only after the product searches, so an unknown customer
            ' still costs those queries before "!Customer Not Found..." is returned.
            cust = sqldb.getData("Select * from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'", "").Tables(0)

            If cust.Rows.Count = 0 Then
                Return "!Customer Not Found..."
            End If

            'get the customers custprce
            CustSQLString = "SELECT CustCode,[Group],SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode FROM CustPrce "
            ' Special prices are collected for the customer, for up to two accounts it prices as
            ' (PriceAs, PriceAs2), and for any rows sharing its PromoAs code.
            CustSQLString = CustSQLString & "WHERE ((CustCode = '" & Replace(Trim(cust.Rows(0).Item("Custcode") & ""), "'", "''") & "'"
            If Trim(cust.Rows(0).Item("PriceAs") & "") > "" Then CustSQLString = CustSQLString & " or CustCode = '" & Replace(cust.Rows(0).Item("PriceAs") & "", "'", "''") & "'"
            If Trim(cust.Rows(0).Item("PriceAs2") & "") > "" Then CustSQLString = CustSQLString & " or CustCode = '" & Replace(cust.Rows(0).Item("PriceAs2") & "", "'", "''") & "'"
            If Trim(cust.Rows(0).Item("PromoAs") & "") > "" Then CustSQLString = CustSQLString & " or PromoCode = '" & Replace(Trim(cust.Rows(0).Item("PromoAS") & ""), "'", "''") & "'"
            CustSQLString = CustSQLString & "))"
            ' Ordering by part, group, subgroup and ascending numeric QtyPrice puts quantity
            ' breaks in rising order for SpecPriceArrayDR.
            CustSQLString = CustSQLString & " ORDER BY  Part, [Group] ASC, SubGroup, val(QtyPrice & '') ASC"
            custprce = sqldb.getData(CustSQLString, "CustPrce").Tables(0)
            CustCounts = custprce.Rows.Count

            ' The view is re-filtered per product in the loop, so only one DataTable of special
            ' prices is fetched for the whole result.
            Dim custview As DataView = custprce.DefaultView
            OutPutString = ""
            ReDim RowArray(0)
            ReDim Columnarray(38)
            ' The header's first field is the total of both search counts, not the number of rows
            ' returned; Trim drops the leading space that Str adds.
            Columnarray(0) = Trim(Str(ProductCounts + ProdAltCounts))
            Columnarray(1) = "Part"
            Columnarray(2) = "Descr"
            Columnarray(3) = "GrpCode"
            Columnarray(4) = "OEM"
            Columnarray(5) = "RefPart"
            Columnarray(6) = "RefPrice"
            Columnarray(7) = "BarCode"
            Columnarray(8) = "PriceExGst"
            Columnarray(9) = "PriceIncGst"
            Columnarray(10) = "InStkQty"
            Columnarray(11) = "Available"
            Columnarray(12) = "Status"
            Columnarray(13) = "Picture"
            Columnarray(14) = "Notes"
            Columnarray(15) = "RecordCount"
            Columnarray(16) = "AveCost"
            Columnarray(17) = "Price1"
            Columnarray(18) = "Price2"
            Columnarray(19) = "Price3"
            Columnarray(20) = "Price4"
            Columnarray(21) = "Price5"
            Columnarray(22) = "Price6"
            Columnarray(23) = "Disc"
            Columnarray(24) = "PackSize"
            Columnarray(25) = "PictureFile"
            Columnarray(26) = "QtyPriceLevels"
            Columnarray(27) = "CustOrdQty"
            Columnarray(28) = "BkOrdQty"
            Columnarray(29) = "ConsolidatedInStkQty"
            Columnarray(30) = "TaxCode"
            Columnarray(31) = "Category"
            Columnarray(32) = "SuppOrdDate"
            Columnarray(33) = "Deposit"
            Columnarray(34) = "UnitSale"
            Columnarray(35) = "UnitQty"
            Columnarray(36) = "Brand"
            Columnarray(37) = "WebUrl"


            ' The array has 39 slots, so every row ends with an empty trailing field after WebUrl;
            ' data rows reuse the same array, so their field 0 still carries the total count.
            RowArray(0) = String.Join("~_", Columnarray)

            'Output the results
            rowpos = 0
            rowcount = 0
            If schrows > 0 Then
                ' Runs once per output row up to schrows; AllowShow is forced True each pass, so
                ' no row is filtered out here.
                For rowpos = 0 To schrows - 1
                    'add the record if passes filters
                    AllowShow = True

                    If AllowShow Then
                        ' RowArray grows by one slot per row, with slot 0 already holding the
                        ' header.
                        rowcount = rowcount + 1
                        ReDim Preserve RowArray(rowcount)
                        If rowcount > loadrecs Then
                            Exit For
                        End If

                        drv = rowdv.Item(rowpos)
                        ' fnPad is applied to the text fields before they are joined with "~_".
                        Columnarray(1) = fnPad(drv("Part") & "")
                        Columnarray(2) = fnPad(drv("Descr") & "")
                        Columnarray(3) = fnPad(drv("GrpCode") & "")
                        Columnarray(4) = fnPad(drv("OEM") & "")
                        ' With ShowSODate on, the OEM column is replaced by the supplier order
                        ' date when the product has a valid one, e.g. "(S/O " followed by the
                        ' padded date and ")".
                        If pbsreg.Rows(0).Item("ShowSODate") = True Then
                            If IsDate(drv("SuppOrdDate") & "") Then
                                Columnarray(4) = "(S/O " & fnPad(drv("SuppOrdDate") & "") & ")"
                            End If
                        End If

                        Columnarray(5) = fnPad(drv("RefPart") & "")
                        Columnarray(6) = Format(Val(drv("Price1") & ""), "#####0.00")
                        Columnarray(7) = fnPad(drv("BarCode") & "")
                        ' CRefPrice, CustomerDisc, CustomerPLvl and QtyPriceLevels are class
                        ' members, reset here for each row so values from the previous product do
                        ' not carry over; what they hold after the pricing calls is what gets
                        ' written out.
                        CRefPrice = Val(drv("Price1") & "") 'need to set this to get refprice
                        PricingPrice = Val(drv("Price1") & "")
                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""
                        ' CalcPriceDR starts from Price1 and uses the customer's price level, the
                        ' settings rows, the product row and PricingQty to give the base customer
                        ' price.
                        PricingPrice = CalcPriceDR(cust.Rows(0).Item("PriceLvl") & "", PricingPrice, pbs, drv, cust, pbssysdt, pbsreg, PricingQty, "", False)
                        ' The group key for special prices is the product's PriceLvl when
                        ' Info.PriceLvl is on, otherwise the preferred supplier when
                        ' PriceBySupplier is on, otherwise the product group code.
                        If pbs.Rows(0).Item("PriceLvl") = True Then PriceLvl = Trim(drv("PriceLvl") & "") Else If pbssysdt.Rows(0).Item("PriceBySupplier") = True Then PriceLvl = Trim(drv("PrefSupp") & "") Else PriceLvl = Trim(drv("GrpCode") & "")
                        If PriceLvl > "" Then
                            ' Special-price rows apply if they name this part, this group key, or
                            ' the wildcard group "*"; quotes are doubled so part codes containing
                            ' ' do not break the filter.
                            custview.RowFilter = "(Part = '" & Trim(drv("Part") & "").Replace("'", "''") & "' or Group='" & PriceLvl.Replace("'", "''") & "'  or Group= '*' ) "
                        Else
                            custview.RowFilter = "Part = '" & Trim(drv("Part") & "").Replace("'", "''") & "'  or Group= '*' "
                        End If
                        If custview.Count > 0 Then
                            ' A nonzero special price replaces the base price; zero means no
                            ' special applied.
                            SpecialPrice = SpecPriceArrayDR(cust.Rows(0).Item("PriceLvl") & "", PricingPrice, pbs, drv, cust, pbssysdt, pbsreg, custview, PricingQty, custview.Count, "", False)
                            If SpecialPrice <> 0 Then PricingPrice = SpecialPrice
                        End If
                        'check if promo prices
                        PromoPrice = 0
                        ' Promotions are skipped for customers flagged NoPromo and for products
                        ' without both valid promotion dates.
                        If cust.Rows(0).Item("NoPromo") = False And IsDate(drv("ProstDate") & "") And IsDate(drv("ProFinDate") & "") Then
                            PromoStartDate = drv("ProstDate")
                            PromoEndDate = drv("ProFinDate")
                            TodaysDate = pbs.Rows(0).Item("pbsdate")
                            ' The promotion date is compared against Info's PbsDate, not the
                            ' machine clock, and the tier is taken from the first letter of the
                            ' customer's price level.
                            PromoCode = UCase(Mid(cust.Rows(0).Item("PriceLvl") & "", 1, 1))
                            If TodaysDate >= PromoStartDate And TodaysDate <= PromoEndDate Then
                                ' Levels G to K share tier A, so "h" becomes "H" and then "A" and
                                ' reads Promo1; A to F read Promo1 to Promo6, and any other letter
                                ' keeps the Promo1 default.
                                If PromoCode > "F" And PromoCode < "L" Then PromoCode = "A"
                                PromoPrice = Val(drv("Promo1") & "")
                                If PromoCode = "A" Then PromoPrice = Val(drv("Promo1") & "")
                                If PromoCode = "B" Then PromoPrice = Val(drv("Promo2") & "")
                                If PromoCode = "C" Then PromoPrice = Val(drv("Promo3") & "")
                                If PromoCode = "D" Then PromoPrice = Val(drv("Promo4") & "")
                                If PromoCode = "E" Then PromoPrice = Val(drv("Promo5") & "")
                                If PromoCode = "F" Then PromoPrice = Val(drv("Promo6") & "")
                            End If
                            ' A promotion only wins if positive and below the current price, e.g.
                            ' price 20.00 and Promo1 18.00 gives 18.00; the customer discount is
                            ' then cleared.
                            If PromoPrice > 0 And PromoPrice < PricingPrice Then
                                PricingPrice = PromoPrice
                                CustomerDisc = ""
                            End If
                        End If
                        ' Products with price level "N" are exempt from rebate; for example 50.00
                        ' with a 5 percent rebate becomes 47.50, rounded through Rounding with
                        ' step 0.01, and the reference price is reduced the same way.
                        If RebateYN = True And Val(cust.Rows(0).Item("Rebate") & "") <> 0 And Trim(drv("PriceLvl") & "") <> "N" Then
                            PricingPrice = PricingPrice * (100 - Val(cust.Rows(0).Item("Rebate") & "")) / 100
                            PricingPrice = Rounding(PricingPrice, 0.01)
                            CRefPrice = CRefPrice * (100 - Val(cust.Rows(0).Item("Rebate") & "")) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If
                        ' A reference price of zero stays out of the output, leaving Price1 from
                        ' above in RefPrice.
                        If CRefPrice < PricingPrice Then CRefPrice = PricingPrice 'make sure refprice is not less than price (bonus etc)
                        If CRefPrice > 0 Then
                            Columnarray(6) = Format(CRefPrice, "#####0.00")
                        End If
                        ' Both the ex-GST and inc-GST fields receive the same formatted figure.
                        Columnarray(8) = Format(PricingPrice, "#####0.00")
                        Columnarray(9) = Format(PricingPrice, "#####0.00")

                        Columnarray(10) = Val(drv("InStkQty") & "")
                        ' Available is stock less customer, back and job orders, e.g. 10 - 2 - 1 -
                        ' 0 = 7.
                        Columnarray(11) = Val(drv("InStkQty") & "") - Val(drv("CustOrdQty") & "") - Val(drv("BkOrdQty") & "") - Val(drv("JCOrdQty") & "")
                        Columnarray(27) = Val(drv("CustOrdQty") & "")
                        Columnarray(28) = Val(drv("BkOrdQty") & "")
                        Columnarray(29) = Val(drv("InStkQty") & "")
                        Columnarray(30) = fnPad(drv("TaxCode") & "")
                        Columnarray(31) = fnPad(drv("Category") & "")
                        Columnarray(32) = fnPad(drv("SuppOrdDate") & "")
                        Columnarray(33) = fnPad(drv("Deposit") & "")
                        Columnarray(34) = fnPad(drv("UnitSale") & "")
                        Columnarray(35) = fnPad(drv("UnitQty") & "")
                        Columnarray(36) = fnPad(drv("Brand") & "")
                        Columnarray(37) = fnPad(drv("WebUrl") & "")

                        'override the avail field based on warehouse record found above
                        If csgnshow = True And CsgnWHArea > "" And UCase(CsgnWHArea) <> "ALL" Then
                            ' When consignment display is on for a specific area (not "ALL"),
                            ' quantities are shown as whole numbers and Available leaves out back
                            ' orders, e.g. 10 - 2 - 0 = 8.
                            Columnarray(10) = Format(Val(drv("InStkQty") & ""), "#####0")
                            Columnarray(11) = Format(Val(drv("InStkQty") & "") - Val(drv("CustOrdQty") & "") - Val(drv("JCOrdQty") & ""), "#####0")
                            Columnarray(27) = Format(Val(drv("CustOrdQty") & ""), "#####0")
                        End If
                        If csgnshow = True Then
                            ' The consolidated quantity is seeded as 0 by the product queries, so
                            ' it is nonzero here only if the area helper filled it in.
                            Columnarray(29) = Val(drv("ConsolidatedInstkqty") & "")
                        Else
                            Columnarray(29) = Val(drv("InStkQty") & "")
                        End If
                        If Val(Columnarray(11)) < 1 Then
                            Columnarray(12) = "N"
                        Else
                            Columnarray(12) = "Y"
                        End If
                        Columnarray(12) = Val(drv("InStkQty") & "")
                        Dim PicturesFolder As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
                        ' Pictures are looked up in the pics folder under the application base
                        ' directory, first as Part.jpg and then as Part.png.
                        If File.Exists(PicturesFolder & Trim(drv("Part")) & ".jpg") Then
                            Columnarray(13) = "Y"
                            Columnarray(25) = Trim(drv("Part")) & ".jpg"
                        ElseIf File.Exists(PicturesFolder & Trim(drv("Part")) & ".png") Then
                            Columnarray(13) = "Y"
                            Columnarray(25) = Trim(drv("Part")) & ".png"
                        Else
                            Columnarray(13) = "N"
                            Columnarray(25) = ""
                        End If
                        ' The Notes column carries the specs text gathered from ProdSpec, not the
                        ' product's Notes field.
                        Columnarray(14) = Trim(drv("Specs") & "")
                        ' RecordCount is the number of rows shown, which differs from the header's
                        ' total match count.
                        Columnarray(15) = Str(Trim(schrows))
                        Columnarray(16) = Format(Val(drv("AveCost") & ""), "#####0.00")
                        Columnarray(17) = Format(Val(drv("Price1") & ""), "#####0.00")
                        Columnarray(18) = Format(Val(drv("Price2") & ""), "#####0.00")
                        Columnarray(19) = Format(Val(drv("Price3") & ""), "#####0.00")
                        Columnarray(20) = Format(Val(drv("Price4") & ""), "#####0.00")
                        Columnarray(21) = Format(Val(drv("Price5") & ""), "#####0.00")
                        Columnarray(22) = Format(Val(drv("Price6") & ""), "#####0.00")
                        ' A discount of "0" is sent as an empty field.
                        If CustomerDisc = "0" Then CustomerDisc = ""
                        Columnarray(23) = CustomerDisc
                        Columnarray(24) = Trim(drv("PackSize") & "")
                        ' An explicit PictureFile overrides the part-named image only if it sorts
                        ' after "." and the file exists; blank values and "." are ignored.
                        If Trim(drv("PictureFile") & "") > "." Then
                            If File.Exists(PicturesFolder & Trim(drv("PictureFile")) & "") Then
                                Columnarray(13) = "Y" 'override picture
                                Columnarray(25) = drv("PictureFile") & ""
                            End If
                        End If
                        ' QtyPriceLevels is whatever the pricing helpers left in the class member
                        ' for this product, or empty.
                        Columnarray(26) = QtyPriceLevels
                        ' Each product row is joined with the same "~_" separator as the header so
                        ' the caller can split all rows alike.
                        RowArray(rowcount) = String.Join("~_", Columnarray)
                    End If
                Next rowpos

            Else
                'no records
            End If

            Timer1.Stop()

            ' Rows are joined with "~|", so a result with no matches is just the header row.
            OutPutString = String.Join("~|", RowArray)
            Return OutPutString

        Catch ex As Exception
            ' Any failure inside the Try is logged with the method name and the search text, and
            ' returned as "!" followed by the message, matching the other error returns.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & SrchProductSQL)
            Return "!" & ex.Message
        End Try
    End Function

End Class
