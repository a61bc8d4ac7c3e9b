' Resolves each product line of an encoded batch to a product in an Access PBS.Mdb database and
' writes back the matched part, description, cost, stock and, when a customer code is given, a
' customer-specific price, then returns the batch re-encoded. Control runs from a lock check and
' input unescaping, through normalising the database path and opening the settings and lookup
' recordsets, into one pass over the rows. For each row, a chain of lookups finds a product, then
' stock, pricing and kit availability are filled in. CustSpecialPriceOverPQty, CustomerDisc,
' CustomerPLvl, QtyPriceLevels, CRefPrice and dbPwd are not declared in the function, and it
' assigns or reads them as it runs.
Imports System.Web.Services
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' dxPA is decoded into a table, filled row by row and encoded again as the return value.
    ''' maxPA, when positive, caps the last row index processed. Rows past that cap are returned
    ''' unchanged.
    ''' </summary>
    Friend Function GetProductPADX(ByVal dxPA As String, ByVal WHArea As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal DBLocation As String, ByVal RebateYN As Boolean, Optional ByVal ShowZZPrice As Boolean = False, Optional maxPA As Integer = 0) As String
        Dim SinglePrice As Double, Part As String, Part2 As String, oBarCode As String, Brand As String, AAPI As String, Supplier As String, SuppCodeX As String, NewPrice As Single
        Dim db As Database
        Dim rsInfo As Recordset, rsBusInfo As Recordset, rsProduct As Recordset, rsAlt As Recordset, rsKit As Recordset, rsCust As Recordset, rsCsgn As Recordset, rsProdCsgn As Recordset
        Dim WhArea2 As String
        Dim CsgnYN As Boolean, rsProdPrice As Recordset, rsTemp As DataTable, rsQty As Recordset, CrossREf As String
        Dim rsUserList As Recordset
        Dim rsSeek As Recordset, rsCustPrice As Recordset, PromoDiscount As Double, RetPrice As Double, TRet As String, rsPPQty As Recordset, Priority2 As Boolean, TRet2 As Double
        Dim AltYN As Boolean, KitOk As Boolean, KitAva As Double, KitAvaOd As Double, KitQtyMe As Double, rsKitPart As Recordset, PriceLvl As String, NewPriceX As Double, rowCount As Integer
        Dim SpecPriceYN As Boolean, SpecPrice As Double
        Dim lckstat As String
        Dim NewRetPrice As Double, rsReturn As Recordset
        Dim sSQL As String, rsX As Recordset, PriceLevel As String, RetPriceReplace As Double
        Dim maxcount As Integer
        Dim ds As DataSet, lblShowRetailWhenBlankPromp As String, showretailblankpriceee As Boolean
        Dim dt As DataTable
        Dim PicsPath As String
        Dim SFromINQ As String, TMessage As String, MessageF As Boolean
        Dim fQtyPrice As Single

        ' A lock status beginning with "!" is returned to the caller as the result, before any
        ' database is opened.
        lckstat = getLockStatus(DBLocation, "READ", "")
        If Mid(lckstat, 1, 1) = "!" Then
            Return lckstat
        End If
        ' The four inputs have "^" turned back into "&" and "`" into "<", so "A^B" becomes "A&B".
        ' WHArea is not unescaped.
        CustCode = CustCode.Replace("^", "&").Replace("`", "<")
        SuppCode = SuppCode.Replace("^", "&").Replace("`", "<")
        dxPA = dxPA.Replace("^", "&").Replace("`", "<")
        DBLocation = DBLocation.Replace("^", "&").Replace("`", "<")

        dt = New DataTable
        ' The loop reads Part, SKU, BarCode, Brand, Supplier and AAPI and writes InStkQty,
        ' RefPrice, Price, Cost and Available without checking for them, so the input must carry
        ' those columns. Only Descr is added when absent.
        dt = CreateDataTableFromDX(dxPA)
        If dt.Columns.Contains("Descr") = False Then
            dt.Columns.Add("Descr", Type.GetType("System.String"))
        End If
        WhArea2 = ""

        rsTemp = New DataTable
        PicsPath = AppDomain.CurrentDomain.BaseDirectory() + "pics\"
        ds = New DataSet
        ' A leading "./" is made relative to the application folder, so "./data" becomes
        ' BaseDirectory + "data" with every "/" turned into "\".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = AppDomain.CurrentDomain.BaseDirectory() + Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        ' A location with no backslash is treated as dotted: "shop" becomes "\shop" and "c.shop"
        ' becomes "c\shop". An empty location falls back to c:\pbsvb.
        If DBLocation > " " And InStr(DBLocation, "\") = 0 Then
            If InStr(DBLocation, ".") = 0 Then
                DBLocation = "\" + DBLocation
            End If
            DBLocation = DBLocation.Replace(".", "\")
        End If
        If DBLocation = "" Then DBLocation = "c:\pbsvb"

        ' The database is opened before the Try, shared and read-only. A failure here propagates
        ' with nothing to clean up.
        db = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" + dbPwd)
        Try

        ' Info, PBSInfo and BusInfo are used as settings read from their first record and are
        ' passed to the pricing helpers below.
        rsInfo = db.OpenRecordset("Select * From Info")

        rsQty = db.OpenRecordset("Select * From PBSInfo")

        rsBusInfo = db.OpenRecordset("Select * From BusInfo")


        ' Product, ProdAlt and ProdCsgn are opened as tables so Index and Seek can be used. Each
        ' lookup below sets the Index before seeking, because earlier steps leave a different one
        ' active.
        rsProduct = db.OpenRecordset("Product")
        rsProduct.Index = "Part"

        rsAlt = db.OpenRecordset("ProdAlt")
        rsAlt.Index = "SupPart"


        rsProdCsgn = db.OpenRecordset("ProdCsgn")
        rsProdCsgn.Index = "Part"

        ' WhArea2 is the consignment warehouse from Info, replaced by WHArea when that is longer
        ' than one character. Only the kit availability step uses it.
        WhArea2 = Trim(rsInfo.Fields("CsgnWH").Value & "")

        If Len(Trim(WHArea)) > 1 Then
            WhArea2 = WHArea
        End If

        CsgnYN = Trim(rsInfo.Fields("CsgnYN").Value)

        ' The option is reset to False first, so a missing userlist row leaves it False. It is
        ' only read when a customer code is present.
        If Trim(CustCode) > "" Then
            CustSpecialPriceOverPQty = False
            rsUserList = db.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
            If rsUserList.RecordCount > 0 Then
                CustSpecialPriceOverPQty = fnTrue(rsUserList.Fields("Value").Value & "")
            End If
            rsUserList.Close()
        End If

        CrossREf = ""
        SuppCodeX = ""

        ' maxcount is the last index processed. With 10 rows and maxPA 3, indexes 0 to 3 run. With
        ' maxPA 0 or 9 or more, all rows run. An empty table gives -1 and the loop is skipped.
        maxcount = dt.Rows.Count - 1

        If maxPA > 0 And maxPA < maxcount Then maxcount = maxPA

        For rowCount = 0 To maxcount
            CrossREf = ""
            Part = Trim(dt.Rows(rowCount)("Part"))
            Part2 = Trim(dt.Rows(rowCount)("SKU"))
            oBarCode = Trim(dt.Rows(rowCount)("BarCode"))
            Brand = Trim(dt.Rows(rowCount)("Brand"))
            Supplier = Trim(dt.Rows(rowCount)("Supplier"))

            AAPI = Trim(dt.Rows(rowCount)("AAPI"))
            ' CProductUID is reset for every row. Each following lookup runs only while it is
            ' still 0, so the first lookup that finds a product wins.
            Dim CProductUID As Double
            CProductUID = 0
            If CProductUID = 0 Then
                ' The SupPart seek only tests that the AAPI code exists. The join then also
                ' requires SuppCode '#AAPI', so a seek hit can still leave the UID at 0.
                If Len(AAPI) >= 3 Then
                    rsAlt.Index = "SupPart"
                    rsAlt.Seek("=", AAPI)
                    If rsAlt.NoMatch = False Then
                        Dim AAPISQL As String
                        AAPISQL = ""
                        AAPISQL = "Select Product.UID, SuppProd, SuppPart,SuppBCode from ProdAlt inner join product on product.part=prodalt.suppprod where prodalt.supppart = '" + AAPI.Replace("'", "''") + "' and prodalt.SuppCode ='#AAPI'"
                        Dim rsAAPI2 As Recordset

                        rsAAPI2 = db.OpenRecordset(AAPISQL)
                        If rsAAPI2.RecordCount > 0 Then
                            rsAAPI2.MoveFirst()
                            CProductUID = Val(rsAAPI2.Fields("UID").Value & "")
                        End If
                        rsAAPI2.Close()
                    End If
                End If
            End If

            If CProductUID = 0 Then
                ' Barcodes shorter than 10 characters skip this lookup.
                If Len(oBarCode) >= 10 Then
                    rsProduct.Index = "BarCode"
                    rsProduct.Seek("=", oBarCode)
                    If rsProduct.NoMatch = False Then
                        ' Brand rule, repeated below: a product brand of at least 3 characters
                        ' must match the row's Brand on its first three letters, ignoring case, so
                        ' "Bosch" matches "BOSCH GmbH". A shorter product brand accepts any row.
                        ' An empty row Brand never matches a 3-letter product brand.
                        If Len(Trim(rsProduct.Fields("Brand").Value & "")) >= 3 Then
                            If LCase(Mid(Trim(rsProduct.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                CProductUID = Val(rsProduct.Fields("UID").Value & "")
                            End If
                        Else
                            CProductUID = Val(rsProduct.Fields("UID").Value & "")
                        End If
                    End If
                End If
            End If

            If CProductUID = 0 Then
                ' The SKU is looked up through the OEM index of Product.
                If Len(Part2) >= 3 Then
                    rsProduct.Index = "OEM"
                    rsProduct.Seek("=", Part2)
                    If rsProduct.NoMatch = False Then
                        If Len(Trim(rsProduct.Fields("Brand").Value & "")) >= 3 Then
                            If LCase(Mid(Trim(rsProduct.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                CProductUID = Val(rsProduct.Fields("UID").Value & "")
                            End If
                        Else
                            CProductUID = Val(rsProduct.Fields("UID").Value & "")
                        End If
                    End If
                End If
            End If

            If CProductUID = 0 Then
                ' The Part and compressed-part lookups need a row Brand of at least 3 characters,
                ' unlike the barcode and SKU lookups.
                If Len(Trim(Part)) >= 2 And Len(Brand) >= 3 Then
                    rsProduct.Index = "Part"
                    rsProduct.Seek("=", Part)
                    If rsProduct.NoMatch = False Then
                        If Len(Trim(rsProduct.Fields("Brand").Value & "")) >= 3 Then
                            If LCase(Mid(Trim(rsProduct.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                CProductUID = Val(rsProduct.Fields("UID").Value & "")
                            End If
                        Else
                            CProductUID = Val(rsProduct.Fields("UID").Value & "")
                        End If
                    End If
                End If
            End If

            If CProductUID = 0 Then
                If Len(Trim(Part)) >= 2 And Len(Brand) >= 3 Then
                    rsProduct.Index = "CompressedPart"
                    Dim p As String
                    ' Spaces, hyphens and dots are stripped, so "AB-12.3 4" is sought as "AB1234"
                    ' in the CompressedPart index.
                    p = Part.Replace(" ", "").Replace("-", "").Replace(".", "")
                    rsProduct.Seek("=", p)
                    If rsProduct.NoMatch = False Then
                        If Len(Trim(rsProduct.Fields("Brand").Value & "")) >= 3 Then
                            If LCase(Mid(Trim(rsProduct.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                CProductUID = Val(rsProduct.Fields("UID").Value & "")
                            End If
                        Else
                            CProductUID = Val(rsProduct.Fields("UID").Value & "")
                        End If
                    End If
                End If
            End If


            ' The SuppBCode seek runs whatever the barcode length, and the 10-character test comes
            ' after it. Only the first active ProdAlt row returned is checked against the brand
            ' rule.
            If CProductUID = 0 Then
                rsAlt.Index = "SuppBCode"
                rsAlt.Seek("=", oBarCode)
                If rsAlt.NoMatch = False Then
                    If Len(Trim(oBarCode)) >= 10 Then

                        Dim sww As String
                        sww = "Select Product.UID, SuppProd, SuppPart,SuppBCode,Product.Brand from ProdAlt inner join product on product.part=prodalt.suppprod where prodalt.suppbcode = '" + oBarCode.Replace("'", "''") + "' and prodalt.Active ='*'"
                        Dim rsb As Recordset
                        rsb = db.OpenRecordset(sww)
                        If rsb.RecordCount > 0 Then
                            rsb.MoveFirst()

                            If Len(Trim(rsb.Fields("Brand").Value & "")) >= 3 Then

                                If LCase(Mid(Trim(rsb.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                    CProductUID = Val(rsb.Fields("UID").Value & "")
                                    ' Setting CrossREf marks this as a match through a supplier
                                    ' alternate. It changes the Part written out below.
                                    CrossREf = Trim(rsb.Fields("SuppProd").Value)
                                End If

                            Else

                                CProductUID = Val(rsb.Fields("UID").Value & "")
                                CrossREf = Trim(rsb.Fields("SuppProd").Value)
                            End If
                        End If
                        rsb.Close()
                    End If
                End If
            End If

            ' Every active ProdAlt row for this supplier part is tried in turn until one passes
            ' the brand rule, unlike the barcode case, which stops at the first row.
            If CProductUID = 0 Then
                If Len(Trim(Part)) >= 2 Then
                    rsAlt.Index = "SupPart"
                    rsAlt.Seek("=", Part)
                    If rsAlt.NoMatch = False Then

                        Dim sw As String
                        sw = "Select Product.UID, SuppProd, SuppPart,Product.Brand,Product.Descr from ProdAlt inner join product on product.part=prodalt.suppprod where prodalt.supppart = '" + Part.Replace("'", "''") + "' and prodalt.active ='*'"
                        Dim rs As Recordset
                        rs = db.OpenRecordset(sw)
                        If rs.RecordCount > 0 Then
                            rs.MoveFirst()
                            Do While rs.EOF = False
                                If Len(Trim(rs.Fields("Brand").Value & "")) >= 3 Then
                                    If LCase(Mid(Trim(rs.Fields("Brand").Value & ""), 1, 3)) = LCase(Mid(Trim(Brand), 1, 3)) Then
                                        CProductUID = Val(rs.Fields("UID").Value & "")
                                        CrossREf = Trim(rs.Fields("SuppProd").Value)
                                    End If
                                Else
                                    CProductUID = Val(rs.Fields("UID").Value & "")
                                    CrossREf = Trim(rs.Fields("SuppProd").Value)

                                End If

                                If CProductUID > 0 Then
                                    Exit Do
                                End If
                                rs.MoveNext()
                            Loop

                        End If
                        rs.Close()
                    End If
                End If
            End If
            ' InStkQty is cleared first, so rows with no matching product come back with an empty
            ' stock field.
            dt.Rows(rowCount)("InStkQty") = ""
            If CProductUID > 0 Then
                rsProduct.Index = "UID"
                rsProduct.Seek("=", CProductUID)
                If rsProduct.NoMatch = False Then
                    dt.Rows(rowCount)("Part") = rsProduct.Fields("Part").Value & ""
                    ' A cross-reference match writes the alternate's product code prefixed with
                    ' "*", so a CrossREf of "XYZ" becomes "*XYZ".
                    If CrossREf > "" Then dt.Rows(rowCount)("Part") = "*" + CrossREf
                    dt.Rows(rowCount)("Descr") = rsProduct.Fields("Descr").Value & ""
                    ' Price1 and a price of 0 are the defaults. They are replaced only when
                    ' customer pricing runs below.
                    dt.Rows(rowCount)("RefPrice") = Val(rsProduct.Fields("Price1").Value & "")
                    dt.Rows(rowCount)("Price") = 0
                    dt.Rows(rowCount)("Cost") = Val(rsProduct.Fields("LastCost").Value & "")
                    ' With consignment on and a specific warehouse, Available is that warehouse's
                    ' stock, or 0 when the part has no row there. Otherwise it is the product's
                    ' total stock.
                    If CsgnYN = True And WHArea > "" And UCase(WHArea) <> "ALL" Then
                        rsProdCsgn.Seek("=", rsProduct.Fields("Part").Value & "", WHArea)
                        If rsProdCsgn.NoMatch = False Then
                            dt.Rows(rowCount)("Available") = Val(rsProdCsgn.Fields("InStkQty").Value & "")
                        Else
                            dt.Rows(rowCount)("Available") = 0
                        End If
                    Else
                        dt.Rows(rowCount)("InStkQty") = Val(rsProduct.Fields("InStkQty").Value & "")
                        dt.Rows(rowCount)("Available") = Val(rsProduct.Fields("InStkQty").Value & "")
                    End If

                    If CsgnYN = True Then
                        Dim QpartInStk As Double, QpartLocs As String
                        QpartInStk = 0
                        QpartLocs = ""
                        ' Seeking ">=" with a Null area lands on the first ProdCsgn row for the
                        ' part. The loop lists every area until the part changes or EOF. Because
                        ' Str pads non-negative numbers with a space, areas N with 5 and S with 2
                        ' give "N: 5,S: 2".
                        rsProdCsgn.Seek(">=", Trim(rsProduct.Fields("Part").Value & ""), DBNull.Value)
                        If rsProdCsgn.NoMatch = False Then
                            Do While Trim(rsProdCsgn.Fields("Part").Value & "") = Trim(rsProduct.Fields("Part").Value & "")
                                If QpartLocs > "" Then
                                    QpartLocs = QpartLocs + ","
                                End If
                                QpartLocs = QpartLocs + Trim(rsProdCsgn.Fields("Area").Value & "") + ":" + Str(Val(rsProdCsgn.Fields("InStkQty").Value & ""))
                                QpartInStk = QpartInStk + Val(rsProdCsgn.Fields("InStkQty").Value & "")
                                rsProdCsgn.MoveNext()
                                If rsProdCsgn.EOF = True Then Exit Do
                            Loop
                        End If
                        dt.Rows(rowCount)("InStkQty") = QpartLocs
                    Else
                        dt.Rows(rowCount)("InStkQty") = Val(rsProduct.Fields("InStkQty").Value & "")
                    End If

                    ' These three values are cleared for each matched row, whether or not a
                    ' customer is priced.
                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    If CustCode > "" Then
                        ' An unknown customer code leaves the defaults set above.
                        rsCust = db.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2,PromoAS, Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,PrimarySupplierPriceF,EnforcePriceF,Cycle from Customer where Custcode = '" + CustCode.Replace("'", "''") + "'")
                        If rsCust.EOF = False Then

                        ' CRefPrice and SinglePrice both start from Price1 before CalcPrice
                        ' adjusts the selling price for the customer's price level.
                        CRefPrice = Val(rsProduct.Fields("Price1").Value & "")
                        SinglePrice = Val(rsProduct.Fields("Price1").Value & "")

                        CustomerDisc = ""
                        CustomerPLvl = ""
                        QtyPriceLevels = ""

                        SinglePrice = CalcPrice(rsCust.Fields("PriceLvl").Value & "", SinglePrice, rsInfo, rsProduct, rsCust, rsQty, rsBusInfo, fQtyPrice, "", False)

                        ' When PriceLastInvoiced is set, the newest IE transaction for this
                        ' customer and part with a DueDate less than three months before
                        ' Info.PbsDate replaces both the reference and selling price.
                        If rsCust.Fields("PriceLastInvoiced").Value = True Then
                            Dim SqlPriceLastInvoiced As String, RsPriceLast As Recordset
                            SqlPriceLastInvoiced = "Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" + Replace(Trim(rsCust.Fields("CustCode").Value & ""), "'", "''") + "' and Part ='" & Replace(rsProduct.Fields("Part").Value & "", "'", "''") & "'  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, rsInfo.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc "
                            RsPriceLast = db.OpenRecordset(SqlPriceLastInvoiced)
                            If RsPriceLast.RecordCount > 0 Then
                                CRefPrice = Val(RsPriceLast.Fields("RefPrice").Value & "")
                                SinglePrice = Val(RsPriceLast.Fields("Price").Value & "")
                            End If
                            RsPriceLast.Close()
                        End If

                        ' The group key used to match CustPrce rows is the product PriceLvl if
                        ' Info.PriceLvl is set, otherwise PrefSupp if PBSInfo.PriceBySupplier is
                        ' set, otherwise GrpCode.
                        If rsInfo.Fields("PriceLvl").Value = True Then
                            PriceLvl = Trim(rsProduct.Fields("PriceLvl").Value & "")
                        Else
                            If rsQty.Fields("PriceBySupplier").Value = True Then
                                PriceLvl = Trim(rsProduct.Fields("PrefSupp").Value & "")
                            Else
                                PriceLvl = Trim(rsProduct.Fields("GrpCode").Value & "")
                            End If
                        End If

                        Dim custcode2 As String
                        ' The query selects rows owned by the customer, its PriceAs and PriceAs2
                        ' customers or its PromoAS promo code. They must also match the part, the
                        ' group key, the brand, or group '*' with the product's subgroup. A
                        ' subgroup containing "|" skips that last test.
                        custcode2 = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
                        custcode2 = custcode2 + "WHERE ((CustCode = '" + Replace(Trim(rsCust.Fields("Custcode").Value & ""), "'", "''") + "'"

                        If Trim(rsCust.Fields("PriceAs").Value & "") > "" Then
                            custcode2 = custcode2 + " or CustCode = '" & Replace(rsCust.Fields("PriceAs").Value & "", "'", "''") & "'"
                        End If
                        If Trim(rsCust.Fields("PriceAs2").Value & "") > "" Then
                            custcode2 = custcode2 + " or CustCode = '" & Replace(rsCust.Fields("PriceAs2").Value & "", "'", "''") & "'"
                        End If

                        If Trim(rsCust.Fields("PromoAS").Value & "") > "" Then
                            custcode2 = custcode2 + " or PromoCode = '" & Replace(rsCust.Fields("PromoAS").Value & "", "'", "''") & "'"
                        End If
                        custcode2 = custcode2 + ")"

                        custcode2 = custcode2 + " and (Part = '" + Replace(Trim(rsProduct.Fields("Part").Value & ""), "'", "''") + "'"
                        If PriceLvl > "" Then
                            custcode2 = custcode2 + " or Group = '" + Replace(PriceLvl, "'", "''") + "'"
                        End If
                        If Trim(rsProduct.Fields("Brand").Value & "") > "" Then
                            custcode2 = custcode2 + " or Brand = '" + Replace(Trim(rsProduct.Fields("Brand").Value & ""), "'", "''") + "'"
                        End If
                        If Trim(rsProduct.Fields("SubGroup").Value & "") > "" And InStr(Trim(rsProduct.Fields("SubGroup").Value & ""), "|") = 0 Then
                            custcode2 = custcode2 + " or (Group = '*' and subgroup='" + Replace(Trim(rsProduct.Fields("SubGroup").Value & ""), "'", "''") + "')"
                        End If
                        custcode2 = custcode2 + "))"

                        ' The ordering, ending with a numeric QtyPrice, fixes the order in which
                        ' SpecPriceArray receives the rows.
                        custcode2 = custcode2 + " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"


                        rsCustPrice = db.OpenRecordset(custcode2)


                        Dim Rate As String, TotalRecs As Integer, SpecPrice2 As Double
                        Dim Rows As Object

                        SpecPrice2 = 0
                        If rsCustPrice.RecordCount > 0 Then
                            ' MoveLast makes RecordCount the full count before GetRows reads every
                            ' row into an array. A result of 0 from SpecPriceArray keeps the
                            ' current price.
                            rsCustPrice.MoveLast(0)
                            rsCustPrice.MoveFirst()

                            TotalRecs = rsCustPrice.RecordCount
                            Rows = New Object
                            If TotalRecs > 0 Then

                                Rows = rsCustPrice.GetRows(TotalRecs)
                                SpecPrice2 = SpecPriceArray(rsCust.Fields("PriceLvl").Value & "", SinglePrice, rsInfo, rsProduct, rsCust, rsQty, rsBusInfo, Rows, fQtyPrice, TotalRecs, "", False)
                                If SpecPrice2 <> 0 Then
                                    SinglePrice = SpecPrice2
                                End If

                            End If

                        End If
                        rsCustPrice.Close()

                        Dim Promo As String, ProDisc As Double, ProUsed As Boolean

                        ' The promo column is picked from the first letter of the customer's price
                        ' level. G to K map to A and use Promo1, as do letters outside A to F, so
                        ' "H" gives Promo1 and "C" gives Promo3.
                        Promo = UCase(Mid(Trim(rsCust.Fields("PriceLvl").Value & ""), 1, 1))
                        ProDisc = 0
                        ProUsed = False
                        ' Promotions apply only when the customer allows them, both product dates
                        ' parse, and PbsDate falls inside the window, inclusive at both ends.
                        ' Outside the window ProDisc stays 0.
                        If rsCust.Fields("NoPromo").Value = False And IsDate(rsProduct.Fields("ProstDate").Value & "") And IsDate(rsProduct.Fields("ProFinDate").Value & "") Then
                            Dim StrtDate As Date, FinDate As Date, sysD As Date
                            StrtDate = rsProduct.Fields("ProstDate").Value
                            FinDate = rsProduct.Fields("ProFinDate").Value
                            sysD = CDate(rsInfo.Fields("PbsDate").Value & "")

                            If sysD >= StrtDate And sysD <= FinDate Then
                                If Promo > "F" And Promo < "L" Then Promo = "A"
                                ProDisc = Val(rsProduct.Fields("Promo1").Value & "")
                                If Promo = "A" Then ProDisc = Val(rsProduct.Fields("Promo1").Value & "")
                                If Promo = "B" Then ProDisc = Val(rsProduct.Fields("Promo2").Value & "")
                                If Promo = "C" Then ProDisc = Val(rsProduct.Fields("Promo3").Value & "")
                                If Promo = "D" Then ProDisc = Val(rsProduct.Fields("Promo4").Value & "")
                                If Promo = "E" Then ProDisc = Val(rsProduct.Fields("Promo5").Value & "")
                                If Promo = "F" Then ProDisc = Val(rsProduct.Fields("Promo6").Value & "")

                                ' With PrimarySupplierPriceF, a positive Promo6 and PriceFRetail,
                                ' Promo6 is used regardless of level. A positive Price6 also
                                ' becomes the reference price.
                                If rsCust.Fields("PrimarySupplierPriceF").Value = True And Val(rsProduct.Fields("Promo6").Value & "") > 0 And rsProduct.Fields("PriceFRetail").Value = True Then

                                    ProDisc = Val(rsProduct.Fields("Promo6").Value & "")
                                    If Val(rsProduct.Fields("Price6").Value & "") > 0 Then CRefPrice = Val(rsProduct.Fields("Price6").Value & "")

                                End If

                            End If

                            ' A promo replaces the price only when positive and lower: a current
                            ' price of 12.00 and a promo of 10.50 gives 10.50, while a promo of 13
                            ' is ignored.
                            If ProDisc > 0 And ProDisc < SinglePrice Then
                                ProUsed = True
                                SinglePrice = ProDisc
                                CustomerDisc = ""
                            End If

                        End If

                        If rsCust.Fields("PrimarySupplierPriceF").Value = True And Val(rsProduct.Fields("Price6").Value & "") > 0 And rsProduct.Fields("PriceFRetail").Value = True Then

                            If rsInfo.Fields("PrntRetail").Value = True Then CRefPrice = Val(rsProduct.Fields("Price6").Value & "")

                            ' Price6 replaces the price either when no promo or special price
                            ' applied and the customer level is blank or "A", or when
                            ' EnforcePriceF is set and either no promo applied or Price6 is lower.
                            If (ProUsed = False And SpecPrice2 = 0 And (Trim(rsCust.Fields("PriceLvl").Value & "") = "" Or Trim(rsCust.Fields("PriceLvl").Value & "") = "A")) Or (rsCust.Fields("EnforcePriceF").Value = True And (ProUsed = False Or Val(rsProduct.Fields("Price6").Value & "") < SinglePrice)) Then
                                CRefPrice = Val(rsProduct.Fields("Price6").Value & "")
                                SinglePrice = Val(rsProduct.Fields("Price6").Value & "")
                                CustomerDisc = ""
                                CustomerPLvl = ""
                            End If

                        End If

                        ' The rebate is a percentage taken off both prices and rounded to 0.01, so
                        ' 20.00 with a rebate of 5 gives 19.00. It is skipped for product price
                        ' level "N".
                        If RebateYN = True And Val(rsCust.Fields("Rebate").Value & "") <> 0 And Trim(rsProduct.Fields("PriceLvl").Value & "") <> "N" Then
                            SinglePrice = (SinglePrice * (100 - Val(rsCust.Fields("Rebate").Value & ""))) / 100
                            SinglePrice = Rounding(SinglePrice, 0.01)
                            CRefPrice = (CRefPrice * (100 - Val(rsCust.Fields("Rebate").Value & ""))) / 100
                            CRefPrice = Rounding(CRefPrice, 0.01)
                        End If

                        ' Group ZZ products are priced at 0.001 unless the caller passes
                        ' ShowZZPrice.
                        If ShowZZPrice = False Then
                            If Trim(rsProduct.Fields("GrpCode").Value & "") = "ZZ" Then
                                CRefPrice = 0.001
                                SinglePrice = 0.001

                            End If
                        End If

                        ' The reference price is never left below the selling price: a reference
                        ' of 9.00 with a price of 9.50 is raised to 9.50.
                        If CRefPrice < SinglePrice Then CRefPrice = SinglePrice
                        rsCust.Close()

                        dt.Rows(rowCount)("RefPrice") = CRefPrice
                        dt.Rows(rowCount)("Price") = SinglePrice
                        Else
                            rsCust.Close()
                        End If

                    End If


                    Priority2 = False

                    ' Products with PrefSupp or PrefSupp2 equal to "PACK", ignoring case, get
                    ' availability computed from their kit components.
                    If UCase(rsProduct.Fields("PrefSupp").Value & "") = "PACK" Or UCase(rsProduct.Fields("PrefSupp2").Value & "") = "PACK" Then
                        Priority2 = True
                    End If


                    If Priority2 = True Then

                        Dim TRet3 As Double, TRet4 As Double, ChildQtyA As Double, ChildQtyB As Double
                        TRet3 = 0
                        TRet4 = 0
                        ' -1 marks that no component has been seen yet, so the first component
                        ' always sets the minimum.
                        ChildQtyA = -1
                        ChildQtyB = -1
                        KitQtyMe = 0
                        ' The KitQty filter of at least .001 keeps the divisions below away from
                        ' zero.
                        rsKit = db.OpenRecordset("Select * from Kit where KitCode ='" + Replace(fnPad(rsProduct.Fields("Part").Value & ""), "'", "''") + "' and KitQty >=.001")
                        If rsKit.RecordCount > 0 Then
                            rsKit.MoveFirst()
                            ' The Index is set back to Part because the component seek below is by
                            ' part code. The seeks move rsProduct off the matched product, which
                            ' is not read again for this row.
                            rsProduct.Index = "Part"
                            Do While rsKit.EOF = False
                                KitQtyMe = Val(rsKit.Fields("KitQty").Value)
                                TRet3 = 0
                                TRet4 = 0
                                ' The component lookup uses WhArea2, which can be the Info
                                ' default, while the row's own Available above used WHArea.
                                If CsgnYN = True And WhArea2 > "" And UCase(WhArea2) <> "ALL" Then
                                    rsProdCsgn.Seek("=", rsKit.Fields("KitPart").Value & "", WhArea2)
                                    If rsProdCsgn.NoMatch = False Then
                                        ' TRet3 is the number of kits the component's stock covers
                                        ' and TRet4 the number after customer and JC orders. Both
                                        ' use Int and are floored at 0.
                                        TRet3 = Int(Val(rsProdCsgn.Fields("Instkqty").Value & "") / KitQtyMe)
                                        TRet4 = Int((Val(rsProdCsgn.Fields("Instkqty").Value & "") - Val(rsProdCsgn.Fields("CustOrdQty").Value & "") - Val(rsProdCsgn.Fields("JCOrdQty").Value & "")) / KitQtyMe)
                                    End If
                                Else
                                    rsProduct.Seek("=", rsKit.Fields("KitPart").Value & "")
                                    If rsProduct.NoMatch = False Then
                                        TRet3 = Int(Val(rsProduct.Fields("Instkqty").Value & "") / KitQtyMe)
                                        TRet4 = Int((Val(rsProduct.Fields("Instkqty").Value & "") - Val(rsProduct.Fields("CustOrdQty").Value & "") - Val(rsProduct.Fields("JCOrdQty").Value & "")) / KitQtyMe)

                                    End If
                                End If

                                If TRet3 < 0 Then TRet3 = 0
                                If TRet4 < 0 Then TRet4 = 0

                                ' The kit count is the minimum over components. Component A with
                                ' stock 10 and KitQty 2 gives 5, B with stock 7 and KitQty 3 gives
                                ' 2, so 2 kits.
                                If TRet3 <= ChildQtyA Or ChildQtyA = -1 Then ChildQtyA = TRet3
                                If TRet4 <= ChildQtyB Or ChildQtyB = -1 Then ChildQtyB = TRet4
                                rsKit.MoveNext()
                            Loop
                            ' Kit availability only raises Available, and it is written as a whole
                            ' number with no decimals.
                            If ChildQtyB > Val(dt.Rows(rowCount)("Available")) Then
                                dt.Rows(rowCount)("Available") = Format(ChildQtyB, "#####0")
                            End If
                        End If
                        rsKit.Close()
                    End If
                End If
            End If
        Next

        rsInfo.Close()
        rsQty.Close()
        rsBusInfo.Close()
        rsProduct.Close()
        rsAlt.Close()
        rsProdCsgn.Close()
        db.Close()
        Catch
            db.Close()
            Throw
        End Try

        ' Every row of the table is encoded, including rows that were not matched or lay beyond
        ' maxPA.
        sSQL = CreateDXFromDataTable(dt, 0)

        Return sSQL

    End Function


End Class
