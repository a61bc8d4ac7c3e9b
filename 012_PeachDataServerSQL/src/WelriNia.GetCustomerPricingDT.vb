' Computes a customer's selling price for each row of a caller's product table and writes the
' results back into that same table object. It opens the database, prepares the temporary part
' list and resolves product UIDs, then reads the store settings, the customer record and the
' customer's special-price rows. For each row it copies price, cost and classification fields from
' Product and then refines a running price in stages: Price1, then CalcPriceDR, then special
' prices through SpecPriceArrayDR, then an in-date promo, then a rebate percentage. Errors are not
' thrown to the caller; they come back as a TableName starting with "!". The instance fields
' sqldb, CustSpecialPriceOverPQty, CustomerDisc and QtyPriceLevels are changed here, so calls on
' the same instance share that state.
Imports GemBox.Spreadsheet
Imports System.Security.Cryptography
Imports System.Data.SqlClient

Partial Public Class WelriNia

    ''' <summary>
    ''' Returns the same DataTable that was passed in, with columns added and filled. The dtProduct
    ''' rows are matched to fetched product rows by position, through the ProductLne lookup in the
    ''' loop.
    ''' </summary>
    Friend Function GetCustomerPricingDT(ByVal dtProduct As DataTable, ByVal DBLocation As String, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PromoYN As Boolean, Optional F8Only As Boolean = False, Optional ByVal ServerIP As String = "", Optional showqtypriceYN As Boolean = False, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As DataTable
        Dim SQL As String = ""
        Try
            ' Opens the shared sqldb connection. The not-found exit, the success path and the
            ' catch each close it again.
            If Not sqldb.open(DBLocation, "") Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            ' The queries below read the #tmpdb_ProductList columns ProductPart, ProductUID and
            ' ProductLne, so this call has to succeed before them. Its failure text comes from
            ' PBS.errorMessage.
            If Not CreateTempProductList(dtProduct) Then
                Throw New Exception(PBS.errorMessage)
            End If

            Dim i As Integer = 0

            'Get UID
            Dim SQLText As String = ""
            ' Sets ProductUID for temp rows whose part equals a Product.Part. Rows with an empty
            ' part or a UID already set are left alone, so an unknown part keeps UID 0 and is
            ' dropped by the ProductUID > 0 filter below.
            SQLText = "Update #tmpdb_ProductList set #tmpdb_ProductList.ProductUID=Product.UID"
            SQLText &= " from #tmpdb_ProductList inner Join Product on Product.Part = #tmpdb_ProductList.ProductPart"
            SQLText &= " where #tmpdb_ProductList.ProductPart>'' and #tmpdb_ProductList.ProductUID=0"
            If Not sqldb.UpdateData(SQLText) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            ' The settings tables are read once per call and handed to the pricing helpers. Later
            ' code takes Rows(0) of Info and PBSInfo, so each must hold a row; otherwise the
            ' resulting error ends in the catch.
            SQL = "Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2,CsgnYN, CsgnWH from Info"
            Dim dsInfo As DataTable = sqldb.getData(SQL, "").Tables(0)

            SQL = "Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo"
            Dim dsPbsInfo As DataTable = sqldb.getData(SQL, "").Tables(0)

            SQL = "Select UseLowestPriceAS,FixedPriceUsePriceLvl,ShowSODate from BusInfo"
            Dim dsBusInfo As DataTable = sqldb.getData(SQL, "").Tables(0)

            Dim dtProduct2 As datatable
            Dim SQLPart As String = ""
            ' ProductPart and ProductLne come from the temp list and the rest from Product. With
            ' the ProductUID > 0 filter, only parts resolved above come back.
            SQLPart &= "product.part,ProductPart, ProductLne, price1,price2,price3,price4,price5,price6,avecost,lastcost,currcost"
            SQLPart &= ", grpcode,subgroup,pricelvl,taxcode,fixprice,brand,prefsupp"
            SQLPart &= ", pqty1,pqty2,pqty3,pqty4,pqty5,pqty6,promo1,promo2,promo3,promo4,promo5,promo6,prostdate,profindate"
            SQLPart &= ", future1,future2,future3,future4,future5,future6,futstartdt,futcost"
            SQL = "Select " & SQLPart & " from #tmpdb_ProductList left join Product on #tmpdb_ProductList.ProductUID=Product.UID"
            SQL &= " where #tmpdb_ProductList.ProductUID > 0"
            SQL &= " order by #tmpdb_ProductList.ProductLne"

            dtProduct2 = sqldb.getData(SQL, "").Tables(0)

            ' Apostrophes in the code are doubled so the quoted literal stays intact. PriceAs,
            ' PriceAs2 and PromoAS from this row widen the special-price query further down.
            SQL = "Select CustCode, PriceLvl, PriceAs, PriceAs2,PromoAS, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,PrimarySupplierPriceF,EnforcePriceF from Customer where Custcode = '" & (CustCode & "").Replace("'", "''") & "'"
            Dim dtCust As DataTable = sqldb.getData(SQL, "").Tables(0)

            ' An unknown customer returns before any output column is added. It is flagged with a
            ' TableName starting with "!", the same marker the catch uses, so callers can test the
            ' first character for both cases.
            If dtCust.Rows.Count = 0 Then
                dtProduct.TableName = "! Customer not found"
                sqldb.close()
                Return dtProduct
            End If
            ' This class-level flag is reset on every call and then set from the userlist option
            ' if that row exists. PBS.fnTrue turns the stored text into the Boolean.
            CustSpecialPriceOverPQty = False
            SQL = "Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'"
            Dim dtUserlist As DataTable = sqldb.getData(SQL, "").Tables(0)
            If dtUserlist.Rows.Count > 0 Then
                CustSpecialPriceOverPQty = PBS.fnTrue(dtUserlist.Rows(0)("Value") & "")
            End If

            Dim PriceLvlMark As Integer = 0
            ' Output columns are added only when missing, so a table already filled by an earlier
            ' call can be passed again without a duplicate-column error. Existing columns keep
            ' their existing types.
            If Not dtProduct.Columns.Contains("CustomerPrice") Then
                dtProduct.Columns.Add("CustomerPrice", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("F8Price") Then
                dtProduct.Columns.Add("F8Price", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("F8Found") Then
                dtProduct.Columns.Add("F8Found", Type.GetType("System.Boolean"))
            End If
            If Not dtProduct.Columns.Contains("Price1") Then
                dtProduct.Columns.Add("Price1", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("Price1") Then
                dtProduct.Columns.Add("Price1", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("Price2") Then
                dtProduct.Columns.Add("Price2", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("Price3") Then
                dtProduct.Columns.Add("Price3", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("Price4") Then
                dtProduct.Columns.Add("Price4", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("Price5") Then
                dtProduct.Columns.Add("Price5", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("Price6") Then
                dtProduct.Columns.Add("Price6", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("AveCost") Then
                dtProduct.Columns.Add("AveCost", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("LastCost") Then
                dtProduct.Columns.Add("LastCost", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("CurrCost") Then
                dtProduct.Columns.Add("CurrCost", Type.GetType("System.Double"))
            End If

            If Not dtProduct.Columns.Contains("TaxCode") Then
                dtProduct.Columns.Add("TaxCode", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("GrpCode") Then
                dtProduct.Columns.Add("GrpCode", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("SubGroup") Then
                dtProduct.Columns.Add("SubGroup", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("PriceLvl") Then
                dtProduct.Columns.Add("PriceLvl", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("FixPrice") Then
                dtProduct.Columns.Add("FixPrice", Type.GetType("System.Boolean"))
            End If
            If Not dtProduct.Columns.Contains("PQty1") Then
                dtProduct.Columns.Add("PQty1", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("PQty2") Then
                dtProduct.Columns.Add("PQty2", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("PQty3") Then
                dtProduct.Columns.Add("PQty3", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("PQty4") Then
                dtProduct.Columns.Add("PQty4", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("PQty5") Then
                dtProduct.Columns.Add("PQty5", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("PQty6") Then
                dtProduct.Columns.Add("PQty6", Type.GetType("System.Double"))
            End If

            If Not dtProduct.Columns.Contains("F8PriceLevels") Then
                dtProduct.Columns.Add("F8PriceLevels", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("PricingLevels") Then
                dtProduct.Columns.Add("PricingLevels", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("CustomerPart") Then
                dtProduct.Columns.Add("CustomerPart", Type.GetType("System.String"))
            End If

            If Not dtProduct.Columns.Contains("Brand") Then
                dtProduct.Columns.Add("Brand", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("PrefSupp") Then
                dtProduct.Columns.Add("PrefSupp", Type.GetType("System.String"))
            End If
            ' Promo columns exist only when PromoYN is set. The copy and promo steps in the loop
            ' check the same flag, so they never touch absent columns.
            If PromoYN Then
                If Not dtProduct.Columns.Contains("Promo1") Then
                    dtProduct.Columns.Add("Promo1", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Promo2") Then
                    dtProduct.Columns.Add("Promo2", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Promo3") Then
                    dtProduct.Columns.Add("Promo3", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Promo4") Then
                    dtProduct.Columns.Add("Promo4", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Promo5") Then
                    dtProduct.Columns.Add("Promo5", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Promo6") Then
                    dtProduct.Columns.Add("Promo6", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("ProStDate") Then
                    dtProduct.Columns.Add("ProStDate", Type.GetType("System.DateTime"))
                End If
                If Not dtProduct.Columns.Contains("ProFinDate") Then
                    dtProduct.Columns.Add("ProFinDate", Type.GetType("System.DateTime"))
                End If

            End If
            ' Future-price columns follow the same rule under FuturePricing, matching the gated
            ' copy in the loop.
            If FuturePricing Then
                If Not dtProduct.Columns.Contains("FutStartDT") Then
                    dtProduct.Columns.Add("FutStartDT", Type.GetType("System.DateTime"))
                End If
                If Not dtProduct.Columns.Contains("Future1") Then
                    dtProduct.Columns.Add("Future1", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Future2") Then
                    dtProduct.Columns.Add("Future2", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Future3") Then
                    dtProduct.Columns.Add("Future3", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Future4") Then
                    dtProduct.Columns.Add("Future4", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Future5") Then
                    dtProduct.Columns.Add("Future5", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("Future6") Then
                    dtProduct.Columns.Add("Future6", Type.GetType("System.Double"))
                End If
                If Not dtProduct.Columns.Contains("FutCost") Then
                    dtProduct.Columns.Add("FutCost", Type.GetType("System.Double"))
                End If
            End If
            ' Gathers special-price rows for the customer's own code, for up to two PriceAs codes,
            ' and for rows whose PromoCode equals PromoAS. Blank codes are left out of the OR
            ' list. Example: customer C1 with PriceAs C9 and PromoAS P2 gives CustCode='C1' or
            ' CustCode='C9' or PromoCode='P2'.
            SQL = "SELECT CustCode,[Group],SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand,Note,CustPart FROM CustPrce "
            SQL &= "WHERE (CustCode = '" & Replace(Trim(dtCust.Rows(0)("CustCode") & ""), "'", "''") & "'"
            If Trim(dtCust.Rows(0)("PriceAs") & "") <> "" Then
                SQL &= " or CustCode = '" & Replace(Trim(dtCust.Rows(0)("PriceAs") & ""), "'", "''") & "'"
            End If
            If Trim(dtCust.Rows(0)("PriceAs2") & "") <> "" Then
                SQL &= " or CustCode = '" & Replace(Trim(dtCust.Rows(0)("PriceAs2") & ""), "'", "''") & "'"
            End If
            If Trim(dtCust.Rows(0)("PromoAs") & "") <> "" Then
                SQL &= " or PromoCode = '" & Replace(Trim(dtCust.Rows(0)("PromoAS") & ""), "'", "''") & "'"
            End If
            SQL &= ")"

            ' Rows come back grouped by part, group, subgroup and brand, and then by QtyPrice as a
            ' number. The unsorted dv2 keeps this order when filtered, so each key's quantity
            ' breaks reach SpecPriceArrayDR in ascending order.
            SQL &= " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"
            Dim dtCustPrce As DataTable = sqldb.getData(SQL, "").Tables(0)
            ' dv2 is the view whose RowFilter is rewritten per product and then passed to
            ' SpecPriceArrayDR.
            Dim dv2 As DataView = dtCustPrce.DefaultView
            ' Each lookup view sits on its own copy of the table, so its single-column sort is
            ' independent of dv2's filter. Find on these views only answers whether any row has
            ' the key (an index or -1); the matching rows are read later through dv2.
            Dim dv2Prt As DataView = dtCustPrce.copy.DefaultView
            dv2Prt.Sort = "Part"
            Dim dv2Grp As DataView = dtCustPrce.copy.DefaultView
            dv2Grp.Sort = "Group"
            Dim dv2Sub As DataView = dtCustPrce.copy.DefaultView
            dv2Sub.Sort = "SubGroup"
            Dim dv2Brand As DataView = dtCustPrce.copy.DefaultView
            dv2Brand.Sort = "Brand"

            Dim PriceRet As Double
            Dim PrefPrice1 As Double = 0
            Dim BestPriceLvl As String = ""
            Dim CustPart As String = ""
            ' dvPrt is sorted on ProductLne so that Find(i) can locate the fetched product for
            ' dtProduct row i. This relies on ProductLne holding each row's zero-based position in
            ' dtProduct.
            Dim dvPrt As DataView = dtProduct2.DefaultView
            dvPrt.Sort = "ProductLne"
            Dim drFoundPrt As Integer = -1
            For i = 0 To dtProduct.Rows.Count - 1
                ' A row with a blank Part, or whose line number has no resolved product, is
                ' skipped entirely and keeps whatever output values it already had.
                If Trim(dtProduct.Rows(i)("Part") & "") > "" Then
                    drFoundPrt = dvPrt.Find(i)
                    If drFoundPrt > -1 Then
                        ' Checks that the line-number match is really the same part. On a
                        ' mismatch, the else branch writes a zero price and blank extras instead
                        ' of another product's values.
                        If Trim(dtProduct.Rows(i)("Part") & "") = Trim(dvPrt(drFoundPrt)("ProductPart") & "") Then
                            ' These instance fields and locals are cleared for each row so a
                            ' previous product's values cannot carry over. Whatever QtyPriceLevels
                            ' holds after the pricing steps is written to PricingLevels.
                            CustomerDisc = ""
                            QtyPriceLevels = ""
                            BestPriceLvl = ""
                            CustPart = ""
                            ' QtySwitchMark starts at 1 for each row and is handed to both pricing
                            ' helpers.
                            Dim QtySwitchMark As Single = 1
                            PriceRet = 0
                            PrefPrice1 = 0

                            ' Fields are written through DefaultView(i) but read back through
                            ' Rows(i). These are the same row only while dtProduct's default view
                            ' has no sort or filter.
                            Dim dr As DataRowView = dtProduct.DefaultView(i)
                            ' Numeric fields pass through Val, so DBNull or blank text becomes 0
                            ' instead of raising an error. Text fields are trimmed.
                            dr("Price1") = Val(dvPrt(drFoundPrt)("Price1") & "")
                            dr("Price2") = Val(dvPrt(drFoundPrt)("Price2") & "")
                            dr("Price3") = Val(dvPrt(drFoundPrt)("Price3") & "")
                            dr("Price4") = Val(dvPrt(drFoundPrt)("Price4") & "")
                            dr("Price5") = Val(dvPrt(drFoundPrt)("Price5") & "")
                            dr("Price6") = Val(dvPrt(drFoundPrt)("Price6") & "")
                            dr("AveCost") = Val(dvPrt(drFoundPrt)("AveCost") & "")
                            dr("LastCost") = Val(dvPrt(drFoundPrt)("LastCost") & "")
                            dr("CurrCost") = Val(dvPrt(drFoundPrt)("CurrCost") & "")
                            dr("GrpCode") = Trim(dvPrt(drFoundPrt)("GrpCode") & "")
                            dr("SubGroup") = Trim(dvPrt(drFoundPrt)("SubGroup") & "")
                            dr("PriceLvl") = Trim(dvPrt(drFoundPrt)("PriceLvl") & "")
                            dr("TaxCode") = Trim(dvPrt(drFoundPrt)("TaxCode") & "")
                            ' FixPrice is copied raw, so a DBNull in Product stays DBNull here.
                            dr("FixPrice") = dvPrt(drFoundPrt)("FixPrice")
                            dr("Brand") = Trim(dvPrt(drFoundPrt)("Brand") & "")
                            dr("PrefSupp") = Trim(dvPrt(drFoundPrt)("PrefSupp") & "")
                            dr("PQty1") = Val(dvPrt(drFoundPrt)("PQty1") & "")
                            dr("PQty2") = Val(dvPrt(drFoundPrt)("PQty2") & "")
                            dr("PQty3") = Val(dvPrt(drFoundPrt)("PQty3") & "")
                            dr("PQty4") = Val(dvPrt(drFoundPrt)("PQty4") & "")
                            dr("PQty5") = Val(dvPrt(drFoundPrt)("PQty5") & "")
                            dr("PQty6") = Val(dvPrt(drFoundPrt)("PQty6") & "")
                            If PromoYN Then
                                dr("Promo1") = Val(dvPrt(drFoundPrt)("Promo1") & "")
                                dr("Promo2") = Val(dvPrt(drFoundPrt)("Promo2") & "")
                                dr("Promo3") = Val(dvPrt(drFoundPrt)("Promo3") & "")
                                dr("Promo4") = Val(dvPrt(drFoundPrt)("Promo4") & "")
                                dr("Promo5") = Val(dvPrt(drFoundPrt)("Promo5") & "")
                                dr("Promo6") = Val(dvPrt(drFoundPrt)("Promo6") & "")
                                dr("ProStDate") = dvPrt(drFoundPrt)("ProStDate")
                                dr("ProFinDate") = dvPrt(drFoundPrt)("ProFinDate")
                            End If

                            If FuturePricing Then
                                dr("Future1") = Val(dvPrt(drFoundPrt)("Future1") & "")
                                dr("Future2") = Val(dvPrt(drFoundPrt)("Future2") & "")
                                dr("Future3") = Val(dvPrt(drFoundPrt)("Future3") & "")
                                dr("Future4") = Val(dvPrt(drFoundPrt)("Future4") & "")
                                dr("Future5") = Val(dvPrt(drFoundPrt)("Future5") & "")
                                dr("Future6") = Val(dvPrt(drFoundPrt)("Future6") & "")
                                dr("FutCost") = Val(dvPrt(drFoundPrt)("FutCost") & "")
                                dr("FutStartDt") = dvPrt(drFoundPrt)("FutStartDT")
                            End If
                            ' The running price starts at the product's Price1. Later stages may
                            ' replace it in this order: matrix, special price, promo, rebate.
                            PriceRet = Val(dtProduct.Rows(i)("Price1") & "")

                            'Stuff like promos and f8 will set the best price.
                            Dim CP As New Stopwatch
                            CP.Start()
                            Dim newMatrixBestPrice As Double = 0
                            ' CalcPriceDR receives the customer's price level, the running price
                            ' and this row. A result of 0 means no change; any other value becomes
                            ' the new price.
                            newMatrixBestPrice = CalcPriceDR(dtCust.Rows(0)("PriceLvl") & "", PriceRet, dsInfo, dr, dtCust, dsPbsInfo, dsBusInfo, QtySwitchMark, PricingDate, FuturePricing)
                            If newMatrixBestPrice <> 0 Then PriceRet = newMatrixBestPrice
                            CP.Stop()
                            'Spec price will set PrefPrice1 and BestPriceLvl
                            If dv2.Count > 0 Then
                                'start SpecPriceArr
                                Dim CP0 As New Stopwatch
                                CP0.Start()
                                Dim drFound3 As Integer = -1
                                Dim drFound4 As Integer = -1
                                Dim drFound5 As Integer = -1
                                Dim drFound6 As Integer = -1
                                ' Find on the Part-sorted copy only tells whether any
                                ' special-price row exists for this part.
                                drFound3 = dv2Prt.Find(dr("Part") & "")
                                ' Chooses the key to look up in CustPrce.Group. It is the
                                ' product's price level when Info.PriceLvl is on, otherwise the
                                ' preferred supplier when PBSInfo.PriceBySupplier is on, otherwise
                                ' the product group code. Example: with both flags off, a product
                                ' in group HW matches CustPrce rows whose Group is HW.
                                If dsInfo.Rows(0)("PriceLvl") = True Then
                                    BestPriceLvl = Trim(dr("PriceLvl") & "")
                                ElseIf dsPbsInfo.Rows(0)("PriceBySupplier") = True Then
                                    BestPriceLvl = Trim(dr("PrefSupp") & "")
                                Else
                                    BestPriceLvl = Trim(dr("GrpCode") & "")
                                End If

                                ' Blank keys are never searched, so a product with a blank group,
                                ' subgroup or brand cannot match CustPrce rows that have that key
                                ' blank.
                                If BestPriceLvl > "" Then
                                    drFound4 = dv2Grp.Find(BestPriceLvl)
                                End If

                                If Trim(dr("SubGroup") & "") > "" Then
                                    drFound5 = dv2Sub.Find(dr("SubGroup") & "")
                                End If
                                If Trim(dr("Brand") & "") > "" Then
                                    drFound6 = dv2Brand.Find(dr("Brand") & "")
                                End If
                                CP0.Stop()
                                ' Only keys that actually have rows go into the filter. Example:
                                ' if part and brand are found but group and subgroup are not, the
                                ' filter is "part = 'X' or brand = 'Y'".
                                If drFound3 >= 0 Or drFound4 >= 0 Or drFound5 >= 0 Or drFound6 >= 0 Then
                                    Dim CP1 As New Stopwatch
                                    CP1.Start()
                                    Dim Part As String = ""

                                    If drFound3 >= 0 Then
                                        If Part > "" Then
                                            Part &= " or "
                                        End If
                                        Part &= "part = '" & Replace(dr("Part") & "", "'", "''") & "'"
                                    End If
                                    If drFound4 >= 0 Then
                                        If Part > "" Then
                                            Part &= " or "
                                        End If
                                        Part &= "group = '" & Replace(BestPriceLvl, "'", "''") & "'"
                                    End If
                                    If drFound5 >= 0 Then
                                        If Part > "" Then
                                            Part &= " or "
                                        End If
                                        Part &= "subgroup = '" & Replace(dr("SubGroup") & "", "'", "''") & "'"
                                    End If
                                    If drFound6 >= 0 Then
                                        If Part > "" Then
                                            Part &= " or "
                                        End If
                                        Part &= "brand = '" & Replace(dr("brand") & "", "'", "''") & "'"
                                    End If
                                    If Part > "" Then
                                        dv2.RowFilter = Part
                                        If dv2.Count > 0 Then
                                            'get the original price and then compare 
                                            PrefPrice1 = SpecPriceArrayDR(dtCust.Rows(0)("PriceLvl") & "", PriceRet, dsInfo, dr, dtCust, dsPbsInfo, dsBusInfo, dv2, QtySwitchMark, dv2.Count, PricingDate, FuturePricing)

                                            If PrefPrice1 <> 0 Then
                                                PriceRet = PrefPrice1
                                            End If
                                        End If

                                        ' Narrows the filter to the part's own rows to pick a
                                        ' customer part code. When several rows carry one, the
                                        ' last in dv2 order wins.
                                        If drFound3 >= 0 Then
                                            dv2.RowFilter = "part = '" & Replace(dr("Part") & "", "'", "''") & "'"
                                            For ii = 0 To dv2.Count - 1
                                                If Trim(dv2(ii)("CustPart") & "") > "" Then
                                                    CustPart = Trim(dv2(ii)("CustPart") & "")
                                                End If
                                            Next
                                        End If
                                    End If
                                    CP1.Stop()
                                End If
                            End If


                            If PromoYN Then
                                ' Only the first letter of the customer's price level, uppercased,
                                ' picks a promo column.
                                Dim LvlOnly As String = UCase(Mid(Trim(dtCust.Rows(0)("PriceLvl") & ""), 1, 1))
                                Dim PromoPrice As Double = 0
                                ' The promo step is skipped when the customer has NoPromo set or
                                ' when either promo date on the row is not a valid date.
                                If dtCust.Rows(0)("NoPromo") = False And IsDate(dtProduct.Rows(i)("ProstDate") & "") And IsDate(dtProduct.Rows(i)("ProFinDate") & "") Then

                                    Dim PST As Date = dtProduct.Rows(i)("ProstDate")
                                    Dim PFN As Date = dtProduct.Rows(i)("ProFinDate")
                                    ' The reference date is Info.PbsDate unless a valid
                                    ' PricingDate was supplied. The range check includes both the
                                    ' start and finish dates.
                                    Dim PBSDate As Date = dsInfo.Rows(0)("PbsDate") & ""
                                    If IsDate(PricingDate) Then PBSDate = PricingDate
                                    If PBSDate >= PST And PBSDate <= PFN Then

                                        ' Letters G through K fall back to level A. Example: level
                                        ' "h" becomes "H", then "A", so Promo1 is used. B to F
                                        ' pick Promo2 to Promo6, and any other letter keeps the
                                        ' Promo1 default set just below.
                                        If LvlOnly > "F" And LvlOnly < "L" Then
                                            LvlOnly = "A"
                                        End If
                                        PromoPrice = Val(dtProduct.Rows(i)("Promo1") & "")
                                        If LvlOnly = "A" Then PromoPrice = Val(dtProduct.Rows(i)("Promo1") & "")
                                        If LvlOnly = "B" Then PromoPrice = Val(dtProduct.Rows(i)("Promo2") & "")
                                        If LvlOnly = "C" Then PromoPrice = Val(dtProduct.Rows(i)("Promo3") & "")
                                        If LvlOnly = "D" Then PromoPrice = Val(dtProduct.Rows(i)("Promo4") & "")
                                        If LvlOnly = "E" Then PromoPrice = Val(dtProduct.Rows(i)("Promo5") & "")
                                        If LvlOnly = "F" Then PromoPrice = Val(dtProduct.Rows(i)("Promo6") & "")
                                    End If

                                    ' A promo wins only if it is positive and strictly below the
                                    ' running price. A date outside the range leaves PromoPrice at
                                    ' 0, so it never applies. When the promo wins, CustomerDisc is
                                    ' cleared.
                                    If PromoPrice > 0 And PromoPrice < PriceRet Then
                                        PriceRet = PromoPrice
                                        CustomerDisc = ""
                                    End If
                                End If

                            End If

                            ' The rebate applies after every other stage, to all products except
                            ' those whose PriceLvl is exactly "N". Example: a price of 20.00 with
                            ' Rebate 5 gives 20 × 95 / 100 = 19.00, which Rounding then brings to
                            ' the 0.01 step.
                            If RebateYN And Val(dtCust.Rows(0)("Rebate") & "") <> 0 And Trim(dtProduct.Rows(i)("PriceLvl") & "") <> "N" Then
                                PriceRet = PriceRet * (100 - Val(dtCust.Rows(0)("Rebate") & "")) / 100
                                PriceRet = Rounding(PriceRet, 0.01)
                            End If
                        Else
                            ' On a part mismatch for the line, the outputs are zeroed instead of
                            ' being left from the previous row.
                            PriceRet = 0
                            CustPart = ""
                            PrefPrice1 = 0
                            QtyPriceLevels = ""
                        End If
                        ' Outputs are written for every found line, whether the part matched or
                        ' not. F8Price holds the special-price result, or 0 when none applied.
                        dtProduct.Rows(i)("CustomerPrice") = PriceRet
                        dtProduct.Rows(i)("PricingLevels") = QtyPriceLevels
                        dtProduct.Rows(i)("F8Price") = PrefPrice1
                        dtProduct.Rows(i)("CustomerPart") = CustPart
                    End If
                End If
            Next

            ' The success path closes the connection and returns the same table object with its
            ' TableName unchanged.
            sqldb.close()

            Return dtProduct

        Catch ex As Exception
            ' The error is logged with the class and method name. It is then reported through
            ' TableName as "!" plus at most 200 characters of the message, so the caller receives
            ' the partly filled table instead of an exception.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Dim ExceptionMsg As String = ex.Message
            ' The connection is closed only if open, because the failure may have come from
            ' opening it.
            If sqldb.isOpen Then sqldb.close()
            dtProduct.TableName = "!" & Mid(ExceptionMsg, 1, 200)
            Return dtProduct
        End Try
    End Function

End Class
