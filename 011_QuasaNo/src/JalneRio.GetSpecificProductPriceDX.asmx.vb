' Looks up one product's price for a customer in a DAO database file and returns it as delimited
' text: a header row, then a data row, joined by "~|", with fields in each row joined by "~_".
' GetSpecificProductPriceDX opens PBS.Mdb read-only and finds the product by its Part index. With
' a customer code it starts from Price1 and passes it in turn through CalcPrice, the last-invoiced
' price, SpecPriceArray over matching CustPrce rows, product promotions, the Price6 rules, the
' customer rebate and the markup. Pricing state lives in class-level fields (CRefPrice,
' CustomerDisc, CustomerPLvl, QtyPriceLevels, ClearCustomerPLvl, CustSpecialPriceOverPQty), which
' this method resets before the pricing calls and reads afterwards. Failures come back as text
' starting with "!".
Imports System.Net.Mail
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.IO
Imports System.IO.Compression
Imports System.Web.Services
Imports System.Web.Services.Protocols

Partial Public Class JalneRio

    Friend Function GetSpecificProductPriceDX(ByVal srchPart As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As String
        ' A lock status whose first character is "!" is an error and is returned unchanged, using
        ' the same "!" convention as the Catch block, so callers test only the first character.
        Dim LockStatus As String = getLockStatus(DBLocation, "READ", "")
        If Mid(LockStatus, 1, 1) = "!" Then Return LockStatus

        Dim SQLString As String = ""
        Dim Ret As String = ""

        Dim PicLoc As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
        Dim RecArray As String = ""

        ' Reverses an encoding in which "^" stands for "&" and "`" for "<", so the values match
        ' the stored part and customer codes.
        srchPart = srchPart.Replace("^", "&").Replace("`", "<")
        CustCode = CustCode.Replace("^", "&").Replace("`", "<")
        SuppCode = SuppCode.Replace("^", "&").Replace("`", "<")
        Dim db As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' Turns a path relative to the application folder into an absolute one, e.g.
            ' "./data/shop" becomes the base directory plus "data\shop".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A location with no backslash is read as a dotted name, e.g. "c.pbs" becomes "c\pbs".
            ' A name with no dot, such as "data", becomes "\data", which is rooted at the current
            ' drive.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" + DBLocation
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' The arguments open the file non-exclusive and read-only, so this lookup never writes
            ' to the database.
            db = DBEngine.OpenDatabase(DBLocation + "\PBS.Mdb", False, True, ";pwd=" + dbPwd)
            Dim InfoRs As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2 from Info")
            Dim PBSInfoRs As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo")
            Dim BusInfoRs As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Select UseLowestPriceAS,FixedPriceUsePriceLvl from BusInfo")

            ' These are table-type recordsets with the Part index set, which Seek needs for the
            ' exact-match lookup below.
            Dim ProductRs As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Product")
            ProductRs.Index = "Part"
            Dim PSRs As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("ProdCsgn")
            PSRs.Index = "Part"

            ' tmp holds two rows. tmp(0) is the header naming each column, and tmp(1) stays
            ' Nothing when the part isn't found, so the result is then just the header followed by
            ' "~|".
            Dim tmp(1) As Object
            Dim fieldList(7) As Object

            fieldList(0) = "1" 'section
            fieldList(1) = "part"
            fieldList(2) = "orderqty"
            fieldList(3) = "refprice"
            fieldList(4) = "price"
            fieldList(5) = "disc"
            fieldList(6) = "qtypricelevels"
            fieldList(7) = "customerpricelevel"
            tmp(0) = String.Join("~_", fieldList)

            ' The array is blanked after building the header, so a found product with no customer
            ' code still gives a data row of empty fields after the part.
            For i As Integer = 0 To fieldList.Length - 1
                fieldList(i) = ""
            Next i

            ProductRs.Seek("=", srchPart)

            If ProductRs.NoMatch = False Then

                fieldList(0) = 1 'section
                fieldList(1) = Trim(ProductRs.Fields("Part").Value & "")
                If PBSInfoRs.Fields("CustomerPart").Value = True Then
                    Dim CustPartRs As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Select custpart from custprce where custcode ='" & Replace(CustCode, "'", "''") & "' and part ='" & Replace(Trim(ProductRs.Fields("Part").Value & ""), "'", "''") & "'")
                    If CustPartRs.RecordCount > 0 Then
                        CustPartRs.MoveFirst()
                        ' The customer's own part code always goes at index 51. Growing the array
                        ' to 52 slots leaves indexes 8 to 50 as Nothing, which String.Join writes
                        ' as empty fields.
                        If UBound(fieldList) < 51 Then ReDim Preserve fieldList(51)
                        fieldList(51) = Trim(CustPartRs.Fields("CustPart").Value & "")
                    End If
                    CustPartRs.Close()
                End If
                ' These are class-level, so they are cleared before any pricing call to keep
                ' values from an earlier lookup out of this result.
                CustomerDisc = ""
                CustomerPLvl = ""
                QtyPriceLevels = ""
                If CustCode > "" Then
                    Dim CustRs As Microsoft.Office.Interop.Access.Dao.Recordset
                    Dim CustPriceRs As Microsoft.Office.Interop.Access.Dao.Recordset

                    Dim SpecPrice As Double = 0

                    CustRs = db.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2, PromoAS,Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,PrimarySupplierPriceF,EnforcePriceF from Customer where Custcode = '" & Replace(CustCode, "'", "''") & "'")

                    ' Price1 is the starting point for both the reference price and the selling
                    ' price. Each later step may replace or adjust them.
                    CRefPrice = Val(ProductRs.Fields("Price1").Value & "")
                    SpecPrice = Val(ProductRs.Fields("Price1").Value & "")

                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    ClearCustomerPLvl = False
                    SpecPrice = CalcPrice(CustRs.Fields("PriceLvl").Value & "", SpecPrice, InfoRs, ProductRs, CustRs, PBSInfoRs, BusInfoRs, PricingQty, PricingDate, FuturePricing)
                    ' When the customer is priced at last invoice, the newest "IE" stock
                    ' transaction for this customer and part within three months before PbsDate
                    ' replaces both prices, overriding the CalcPrice result.
                    If CustRs.Fields("PriceLastInvoiced").Value = True Then
                        Dim IERs As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Replace(Trim(CustRs.Fields("CustCode").Value & ""), "'", "''") & "' and Part ='" & Replace(ProductRs.Fields("Part").Value & "", "'", "''") & "'" _
                                                                                            & "  and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, InfoRs.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")

                        If IERs.RecordCount > 0 Then
                            CRefPrice = Val(IERs.Fields("RefPrice").Value & "")
                            SpecPrice = Val(IERs.Fields("Price").Value & "")
                        End If
                        IERs.Close()
                    End If

                    CustSpecialPriceOverPQty = False
                    ' An option row in userlist sets a class-level flag, which is False when the
                    ' row is missing. Nothing here reads it, but it is set before SpecPriceArray
                    ' runs.
                    CustPriceRs = db.OpenRecordset("Select top 1 [value] from userlist where field = 'option_CustSpecialPriceOverPQty'")
                    If CustPriceRs.RecordCount > 0 Then
                        CustSpecialPriceOverPQty = PBS.fnTrue(CustPriceRs.Fields("Value").Value & "")
                    End If
                    CustPriceRs.Close()

                    Dim Group As String
                    ' The group key used against CustPrce is the product's price level when
                    ' Info.PriceLvl is on, otherwise its preferred supplier when pricing is by
                    ' supplier, otherwise its group code.
                    If InfoRs.Fields("PriceLvl").Value = True Then
                        Group = Trim(ProductRs.Fields("PriceLvl").Value & "")
                    Else
                        If PBSInfoRs.Fields("PriceBySupplier").Value = True Then
                            Group = Trim(ProductRs.Fields("PrefSupp").Value & "")
                        Else
                            Group = Trim(ProductRs.Fields("GrpCode").Value & "")
                        End If
                    End If

                    ' Selects special-price rows for this customer, for its PriceAs and PriceAs2
                    ' customers, or for its promotion code, where the row names this part, the
                    ' group key, the brand, or a "*" group with this subgroup. For customer C1
                    ' priced as C2, part P and group G, the filter is ((CustCode='C1' or
                    ' CustCode='C2') and (Part='P' or Group='G')).
                    SQLString = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode,Brand FROM CustPrce "
                    SQLString = SQLString & "WHERE ((CustCode = '" & Replace(Trim(CustRs.Fields("Custcode").Value & ""), "'", "''") & "'"
                    If Trim(CustRs.Fields("PriceAs").Value & "") > "" Then SQLString = SQLString & " or CustCode = '" & Replace(CustRs.Fields("PriceAs").Value & "", "'", "''") & "'"
                    If Trim(CustRs.Fields("PriceAs2").Value & "") > "" Then SQLString = SQLString & " or CustCode = '" & Replace(CustRs.Fields("PriceAs2").Value & "", "'", "''") & "'"
                    If Trim(CustRs.Fields("PromoAS").Value & "") > "" Then SQLString = SQLString & " or PromoCode = '" & Replace(CustRs.Fields("PromoAS").Value & "", "'", "''") & "'"
                    SQLString = SQLString & ")"
                    SQLString = SQLString & " and (Part = '" & Replace(Trim(ProductRs.Fields("Part").Value & ""), "'", "''") & "'"
                    If Group > "" Then SQLString = SQLString & " or Group = '" & Replace(Group, "'", "''") & "'"
                    If Trim(ProductRs.Fields("Brand").Value & "") > "" Then SQLString = SQLString & " or Brand = '" & Replace(Trim(ProductRs.Fields("Brand").Value & ""), "'", "''") & "'"
                    ' A subgroup containing "|" is left out of the match entirely.
                    If Trim(ProductRs.Fields("SubGroup").Value & "") > "" And InStr(Trim(ProductRs.Fields("SubGroup").Value & ""), "|") = 0 Then SQLString = SQLString & " or (Group = '*' and subgroup='" & Replace(Trim(ProductRs.Fields("SubGroup").Value & ""), "'", "''") & "')"
                    SQLString = SQLString & "))"

                    ' Within each part, group, subgroup and brand, rows come in ascending numeric
                    ' QtyPrice order, so quantity breaks reach SpecPriceArray smallest first.
                    SQLString = SQLString & " ORDER BY  Part, [Group] ASC, SubGroup,Brand, val(QtyPrice & '') ASC"

                    CustPriceRs = db.OpenRecordset(SQLString)

                    Dim RowsCount As Integer = 0
                    Dim Rows As Object
                    Dim SpecialPrice As Double = 0
                    If CustPriceRs.RecordCount > 0 Then
                        ' DAO reports RecordCount only for records already visited, so moving to
                        ' the last record gives the full count before GetRows reads every row.
                        CustPriceRs.MoveLast(0)
                        CustPriceRs.MoveFirst()
                        RowsCount = CustPriceRs.RecordCount
                        Rows = New Object
                        If RowsCount > 0 Then
                            Rows = CustPriceRs.GetRows(RowsCount)
                            ' CInt rounds the quantity, e.g. 2.5 becomes 2. A result of zero means
                            ' no special price applied and leaves SpecPrice unchanged.
                            SpecialPrice = SpecPriceArray(CustRs.Fields("PriceLvl").Value & "", CStr(SpecPrice), InfoRs, ProductRs, CustRs, PBSInfoRs, BusInfoRs, Rows, CInt(PricingQty), RowsCount, PricingDate, FuturePricing)
                            If SpecialPrice <> 0 Then
                                SpecPrice = SpecialPrice
                            End If
                        End If
                    End If
                    CustPriceRs.Close()

                    ' Only the first letter of the customer's price level counts, upper-cased.
                    Dim PriceLevel As String = UCase(Mid(Trim(CustRs.Fields("PriceLvl").Value & ""), 1, 1))
                    Dim Disc As Double = 0
                    Dim PrimarySuppPriceF As Boolean = False
                    ' A promotion applies only when the customer allows promotions, both product
                    ' dates are valid, and the pricing date falls within them inclusive. The
                    ' pricing date is PricingDate when it parses as a date, otherwise PbsDate.
                    If CustRs.Fields("NoPromo").Value = False And IsDate(ProductRs.Fields("ProstDate").Value & "") = True And IsDate(ProductRs.Fields("ProFinDate").Value & "") = True Then
                        Dim PromoStDate As Date = ProductRs.Fields("ProstDate").Value
                        Dim PromoFinDate As Date = ProductRs.Fields("ProFinDate").Value
                        Dim NowDate As Date = InfoRs.Fields("PbsDate").Value & ""
                        If IsDate(PricingDate) Then NowDate = CDate(PricingDate)
                        If NowDate >= PromoStDate And NowDate <= PromoFinDate Then
                            ' Levels G to K are priced as A. Levels A to F pick Promo1 to Promo6,
                            ' and any other level keeps Promo1.
                            If PriceLevel > "F" And PriceLevel < "L" Then PriceLevel = "A"
                            Disc = Val(ProductRs.Fields("Promo1").Value & "")
                            If PriceLevel = "A" Then Disc = Val(ProductRs.Fields("Promo1").Value & "")
                            If PriceLevel = "B" Then Disc = Val(ProductRs.Fields("Promo2").Value & "")
                            If PriceLevel = "C" Then Disc = Val(ProductRs.Fields("Promo3").Value & "")
                            If PriceLevel = "D" Then Disc = Val(ProductRs.Fields("Promo4").Value & "")
                            If PriceLevel = "E" Then Disc = Val(ProductRs.Fields("Promo5").Value & "")
                            If PriceLevel = "F" Then Disc = Val(ProductRs.Fields("Promo6").Value & "")
                            ' A customer priced at primary-supplier level takes Promo6, and Price6
                            ' as the reference price, when the product is flagged for F retail
                            ' pricing.
                            If CustRs.Fields("PrimarySupplierPriceF").Value = True And Val(ProductRs.Fields("Promo6").Value & "") > 0 And ProductRs.Fields("PriceFRetail").Value = True Then
                                Disc = Val(ProductRs.Fields("Promo6").Value & "")
                                If Val(ProductRs.Fields("Price6").Value & "") > 0 Then
                                    CRefPrice = Val(ProductRs.Fields("Price6").Value & "")
                                End If
                            End If
                        End If
                        ' The promotion is used only when it is positive and lower than the
                        ' current price, e.g. 12.00 with Promo 10.50 becomes 10.50. A promotion
                        ' outside its dates leaves Disc at zero and changes nothing.
                        If Disc > 0 And Disc < SpecPrice Then
                            PrimarySuppPriceF = True
                            SpecPrice = Disc
                            CustomerDisc = ""
                        End If
                    End If

                    ' Price6 becomes the reference price when retail printing is on.
                    If CustRs.Fields("PrimarySupplierPriceF").Value = True And Val(ProductRs.Fields("Price6").Value & "") > 0 And ProductRs.Fields("PriceFRetail").Value = True Then
                        If InfoRs.Fields("PrntRetail").Value = True Then
                            CRefPrice = Val(ProductRs.Fields("Price6").Value & "")
                        End If
                        ' Price6 also becomes the selling price when neither a promotion nor a
                        ' special price applied and the level is blank or A, or when the customer
                        ' enforces F pricing and either no promotion applied or Price6 is lower.
                        If (PrimarySuppPriceF = False And SpecialPrice = 0 And (Trim(CustRs.Fields("PriceLvl").Value & "") = "" Or Trim(CustRs.Fields("PriceLvl").Value & "") = "A")) _
                            Or (CustRs.Fields("EnforcePriceF").Value = True And (PrimarySuppPriceF = False Or Val(ProductRs.Fields("Price6").Value & "") < SpecPrice)) Then

                            CRefPrice = Val(ProductRs.Fields("Price6").Value & "")
                            SpecPrice = Val(ProductRs.Fields("Price6").Value & "")
                            CustomerDisc = ""
                            CustomerPLvl = ""
                        End If
                    End If

                    ' The rebate is a percentage taken off both prices, except for products with
                    ' price level "N". For example, 20.00 with rebate 5 becomes 19.00.
                    If RebateYN = True And (Val(CustRs.Fields("Rebate").Value & "") <> 0 And Trim(ProductRs.Fields("PriceLvl").Value & "") <> "N") Then
                        SpecPrice = SpecPrice * (100 - Val(CustRs.Fields("Rebate").Value & "")) / 100
                        SpecPrice = Rounding(SpecPrice, 0.01)
                        CRefPrice = CRefPrice * (100 - Val(CustRs.Fields("Rebate").Value & "")) / 100
                        CRefPrice = Rounding(CRefPrice, 0.01)
                    End If

                    ' Markup raises only the selling price, and only for products at level N or Y
                    ' when a POLData folder exists beside the database. For example, 10.00 with
                    ' markup 15 becomes 11.50.
                    If Val(ProductRs.Fields("Markup").Value & "") <> 0 And (Trim(ProductRs.Fields("PriceLvl").Value & "") = "N" Or Trim(ProductRs.Fields("PriceLvl").Value & "") = "Y") Then
                        Dim dirTemp As New System.IO.DirectoryInfo(DBLocation & "\POLData")
                        If dirTemp.Exists Then
                            SpecPrice = SpecPrice * (100 + Val(ProductRs.Fields("Markup").Value & "")) / 100
                            SpecPrice = Rounding(SpecPrice, 0.01)
                        End If
                    End If
                    ' The reference price is never below the selling price, which the markup above
                    ' can otherwise cause.
                    If CRefPrice < SpecPrice Then CRefPrice = SpecPrice

                    If ClearCustomerPLvl = True Then CustomerPLvl = ""

                    ' Str puts a leading space before positive numbers, and Trim removes it.
                    fieldList(2) = Trim(Str(PricingQty))
                    fieldList(3) = CRefPrice
                    fieldList(4) = SpecPrice
                    fieldList(5) = CustomerDisc
                    fieldList(6) = QtyPriceLevels
                    fieldList(7) = CustomerPLvl

                    CustRs.Close()
                End If
                tmp(1) = String.Join("~_", fieldList)
            End If
            ' The two rows are joined into the single returned string.
            RecArray = String.Join("~|", tmp)
            InfoRs.Close()
            PBSInfoRs.Close()
            BusInfoRs.Close()
            PSRs.Close()
            ProductRs.Close()
            db.Close()
            Return RecArray

        Catch ex As Exception
            ' The log entry names the class and method and adds the searched part to the message.
            ' The caller then gets "!" plus the exception message.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & srchPart)
            closeDB(db)
            Return "!" & ex.Message
        End Try
    End Function
End Class
