' Prices one product for one customer from the Access database PBS.Mdb and returns a two-row
' record. The header row and the data row are joined with "~_" between fields and "~|" between
' rows. The price starts at Price1 and then passes through these steps in order: CalcPrice for the
' customer's level, the last invoiced price, CustPrce special prices through SpecPriceArray, a
' date-bounded promotion, the Price6 rule, the customer rebate and the POLData markup. CalcPrice
' and SpecPriceArray report through the shared fields CustomerDisc, CustomerPLvl, QtyPriceLevels
' and CRefPrice, which are cleared before they run and read back afterwards.
Imports System.IO
Imports System.Web.Services
Imports PeachDataServerSQL.PBS
Imports System.IO.Compression
Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio


    ''' <summary>
    ''' WHArea and SuppCode are accepted but do not change the result. PricingQty, PricingDate and
    ''' FuturePricing are passed on to the pricing helpers.
    ''' </summary>
    Friend Function GetSpecificProductPriceDX(ByVal srchPart As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SuppCode As String, ByVal RebateYN As Boolean, ByVal PricingQty As Single, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As String

        Dim lStatus As String
        lStatus = getLockStatus(DBLocation, "READ", "")
        ' A lock status starting with "!" goes back unchanged before anything else is done.
        If Mid(lStatus, 1, 1) = "!" Then
            Return lStatus
        End If


        Dim Info As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim BusInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim PBSInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim Customer As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim Product As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim ProdCsgnB As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim SQL As String = ""
        Dim Location As String = System.AppDomain.CurrentDomain.BaseDirectory & "pics\"
        Dim ImplodeReturn As String = ""
        Dim plArray() As Object
        Dim prodArray() As Object


        ' Callers send & and < as ^ and `, and they are turned back here before the codes are used
        ' in any query.
        srchPart = srchPart.Replace("^", "&").Replace("`", "<")
        CustCode = CustCode.Replace("^", "&").Replace("`", "<")
        SuppCode = SuppCode.Replace("^", "&").Replace("`", "<")


        Try

            If Strings.Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location with no backslash is read as dot-separated folders. For example,
            ' "pbs.shop1" becomes "pbs\shop1". With no dot at all, a leading "\" is added, so
            ' "shop1" becomes "\shop1".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For I As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, I, 1) = "." Then Mid(DBLocation, I, 1) = "\"
                Next
            End If
            ' An empty location falls back to c:\pbsvb.
            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            db = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, True, ";pwd=" & dbPwd)


            ' Only the current record of Info, PBSInfo and BusInfo is read. These settings
            ' recordsets are handed to CalcPrice and SpecPriceArray.
            Info = db.OpenRecordset("Select PbsDate, PriceLvl, PrntRetail, BaseCost, QtyPrice, PriceLvl2 from Info")
            PBSInfo = db.OpenRecordset("Select TaxRateG, Pos, RefPriceB, GSTIncPrice, CurrentCostAsBase, PriceBySupplier, PriceDecimal,CustomerPart from PBSInfo")
            BusInfo = db.OpenRecordset("Select UseLowestPriceAS,FixedPriceUsePriceLvl from BusInfo")

            Product = db.OpenRecordset("Product")
            Product.Index = "Part"

            ProdCsgnB = db.OpenRecordset("ProdCsgn")
            ProdCsgnB.Index = "Part"

            ReDim plArray(1)
            ' The header names eight fields. The same array is then blanked and reused for the
            ' data row, so unset slots go out empty.
            prodArray = New Object() {"1", "part", "orderqty", "refprice", "price", "disc", "qtypricelevels", "customerpricelevel"}

            plArray(0) = String.Join("~_", prodArray)

            For k As Integer = 0 To prodArray.Length - 1
                prodArray(k) = ""
            Next

            ' The product must match the Part index exactly. When it does not, plArray(1) stays
            ' Nothing, String.Join writes it as an empty string, and the reply is the header
            ' followed by "~|".
            Product.Seek("=", srchPart)

            If Not Product.NoMatch Then


                prodArray(0) = 1
                prodArray(1) = Trim(Product.Fields("Part").Value & "")


                ' With CustomerPart on, the data row is grown to 52 slots, with the customer part
                ' in slot 51. Slots 8 to 50 stay empty, and the header keeps its eight names.
                If PBSInfo.Fields("CustomerPart").Value = True Then
                    Dim custpart As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Select custpart from custprce where custcode ='" & CustCode.Replace("'", "''") & "' and part ='" & Trim(Product.Fields("Part").Value & "").Replace("'", "''") & "'")
                    If custpart.RecordCount > 0 Then
                        custpart.MoveFirst()
                        If UBound(prodArray) < 51 Then ReDim Preserve prodArray(51)
                        prodArray(51) = Trim(custpart.Fields("CustPart").Value & "")
                    End If
                    custpart.Close()

                End If

                ' These class-level fields are cleared so values from an earlier call cannot reach
                ' this row.
                CustomerDisc = ""
                CustomerPLvl = ""
                QtyPriceLevels = ""

                ' Without a customer code, slots 2 to 7 (quantity and all prices) stay empty.
                If CustCode > "" Then

                    Dim DisPrice As Double = 0
                    ' An unknown CustCode gives an empty recordset. Reading its fields then fails,
                    ' and the call returns "!" with the error text.
                    Customer = db.OpenRecordset("Select CustCode, PriceLvl, PriceAs, PriceAs2, PromoAS,Rebate, GSTExempt, NoPromo, PriceLastInvoiced,OverRideF8,PrimarySupplierPriceF,EnforcePriceF from Customer where Custcode = '" & CustCode.Replace("'", "''") & "'")

                    CRefPrice = Val(Product.Fields("Price1").Value & "")
                    DisPrice = Val(Product.Fields("Price1").Value & "")

                    CustomerDisc = ""
                    CustomerPLvl = ""
                    QtyPriceLevels = ""
                    ' CalcPrice turns the Price1 starting value into the price for the customer's
                    ' level, with PricingQty and the pricing date.
                    DisPrice = CalcPrice(Customer.Fields("PriceLvl").Value & "", DisPrice, Info, Product, Customer, PBSInfo, BusInfo, PricingQty, PricingDate, FuturePricing)

                    ' With PriceLastInvoiced set, the newest IE transaction for this customer and
                    ' part dated after three months before PbsDate replaces both the reference and
                    ' the net price. The #...# date literal is Access SQL syntax.
                    If Customer.Fields("PriceLastInvoiced").Value = True Then
                        Dim LookupQuery As Microsoft.Office.Interop.Access.Dao.Recordset = db.OpenRecordset("Select top 1 Part,RefPrice,Price from Stktrans where Reference ='" & Trim(Customer.Fields("CustCode").Value & "").Replace("'", "''") & "' and Part ='" & CStr(Product.Fields("Part").Value & "").Replace("'", "''") & "' " & " and Trntype = 'IE' and DueDate>#" & Format(DateAdd("m", -3, Info.Fields("PbsDate").Value & ""), "dd/MMM/yyyy") & "# Order By DueDate Desc ")
                        If LookupQuery.RecordCount > 0 Then
                            CRefPrice = Val(LookupQuery.Fields("RefPrice").Value & "")
                            DisPrice = Val(LookupQuery.Fields("Price").Value & "")
                        End If
                        LookupQuery.Close()
                    End If

                    Dim NewPricelvl As String 'Ensure that we change the pricing lvl depending on the cust price as/supplier code.
                    ' The group used to match CustPrce rows comes from the product price level
                    ' when Info.PriceLvl is set, then from the preferred supplier when
                    ' PriceBySupplier is set, and otherwise from the group code.
                    If Info.Fields("PriceLvl").Value = True Then
                        NewPricelvl = Trim(Product.Fields("PriceLvl").Value & "")
                    ElseIf PBSInfo.Fields("PriceBySupplier").Value = True Then  'ADDS SUPPLIER
                        NewPricelvl = Trim(Product.Fields("PrefSupp").Value & "")
                    Else
                        NewPricelvl = Trim(Product.Fields("GrpCode").Value & "")
                    End If

                    ' The matching rows belong to this customer, its PriceAs or PriceAs2
                    ' customers, or its promo code. Each row must also name this part, the chosen
                    ' group, or group '*' with this subgroup. A subgroup containing "|" gets no
                    ' '*' match.
                    SQL = "SELECT CustCode,Group,SubGroup,Disc,GrpPrice,Part,Price,QtyPrice,RefPrice,StartDate,EndDate,PromoCode FROM CustPrce "
                    SQL = SQL & "WHERE ((CustCode = '" & Trim(Customer.Fields("Custcode").Value & "").Replace("'", "''") & "'"
                    If Trim(Customer.Fields("PriceAs").Value & "") > "" Then SQL = SQL & " or CustCode = '" & CStr(Customer.Fields("PriceAs").Value & "").Replace("'", "''") & "'"
                    If Trim(Customer.Fields("PriceAs2").Value & "") > "" Then SQL = SQL & " or CustCode = '" & CStr(Customer.Fields("PriceAs2").Value & "").Replace("'", "''") & "'"
                    If Trim(Customer.Fields("PromoAS").Value & "") > "" Then SQL = SQL & " or PromoCode = '" & CStr(Customer.Fields("PromoAS").Value & "").Replace("'", "''") & "'"
                    SQL = SQL & ")" 'subbrackets


                    SQL = SQL & " and (Part = '" & Trim(Product.Fields("Part").Value & "").Replace("'", "''") & "'"
                    If NewPricelvl > "" Then SQL = SQL & " or Group = '" & NewPricelvl.Replace("'", "''") & "'"
                    If Trim(Product.Fields("SubGroup").Value & "") > "" And InStr(Trim(Product.Fields("SubGroup").Value & ""), "|") = 0 Then SQL = SQL & " or (Group = '*' and subgroup='" & Trim(Product.Fields("SubGroup").Value & "").Replace("'", "''") & "')"
                    SQL = SQL & "))" 'subbrackets

                    ' Rows are sorted by part, group and subgroup, then by quantity break from
                    ' lowest to highest.
                    SQL = SQL & " ORDER BY  Part, [Group] ASC, SubGroup, val(QtyPrice & '') ASC"

                    Dim Customer2 As Microsoft.Office.Interop.Access.Dao.Recordset
                    Customer2 = db.OpenRecordset(SQL)

                    Dim cnt As Integer = 0
                    Dim listDisc As Double = 0
                    If Customer2.RecordCount > 0 Then
                        ' In DAO, RecordCount counts only the records visited so far. Moving to
                        ' the last record gives the full count, and the move back to the first
                        ' record lets GetRows read from the start.
                        Customer2.MoveLast(0)
                        Customer2.MoveFirst()
                        cnt = Customer2.RecordCount
                        Dim arr As Object = New Object
                        If cnt > 0 Then
                            arr = Customer2.GetRows(cnt)
                            ' GetRows hands SpecPriceArray a two-dimensional array of the matched
                            ' rows. Its result replaces the price only when it is nonzero.
                            listDisc = SpecPriceArray(Customer.Fields("PriceLvl").Value & "", DisPrice, Info, Product, Customer, PBSInfo, BusInfo, arr, PricingQty, cnt, PricingDate, FuturePricing)
                            If Not listDisc = 0 Then DisPrice = listDisc
                        End If
                    End If
                    Customer2.Close()

                    ' Only the first letter of the customer price level, in upper case, picks the
                    ' promo column.
                    Dim overPriceLvl As String = UCase(Mid(Trim(Customer.Fields("PriceLvl").Value & ""), 1, 1))
                    Dim PromoPrice As Double = 0
                    Dim BB2 As Boolean = False
                    ' A promotion is tried only when NoPromo is off and both product promo dates
                    ' parse. PricingDate is used when it parses, PbsDate otherwise, and both ends
                    ' of the range count as inside.
                    If Customer.Fields("NoPromo").Value = False And IsDate(Product.Fields("ProstDate").Value & "") And IsDate(Product.Fields("ProFinDate").Value & "") Then
                        Dim ProStDate As Date = Product.Fields("ProstDate").Value
                        Dim ProfinDate As Date = Product.Fields("ProFinDate").Value
                        Dim tdate As Date = Info.Fields("PbsDate").Value & ""
                        If IsDate(PricingDate) Then tdate = PricingDate
                        If tdate >= ProStDate And tdate <= ProfinDate Then
                            ' Levels G to K use Promo1. So do levels outside A to K, such as L or
                            ' a blank level, because Promo1 is assigned before the letter checks.
                            If overPriceLvl > "F" And overPriceLvl < "L" Then overPriceLvl = "A"
                            PromoPrice = Val(Product.Fields("Promo1").Value & "")
                            If overPriceLvl = "A" Then PromoPrice = Val(Product.Fields("Promo1").Value & "")
                            If overPriceLvl = "B" Then PromoPrice = Val(Product.Fields("Promo2").Value & "")
                            If overPriceLvl = "C" Then PromoPrice = Val(Product.Fields("Promo3").Value & "")
                            If overPriceLvl = "D" Then PromoPrice = Val(Product.Fields("Promo4").Value & "")
                            If overPriceLvl = "E" Then PromoPrice = Val(Product.Fields("Promo5").Value & "")
                            If overPriceLvl = "F" Then PromoPrice = Val(Product.Fields("Promo6").Value & "")
                        End If
                    End If

                    ' A promotion is taken only when it is positive and below the price so far.
                    ' For example, 12.00 with Promo2 at 9.50 gives 9.50 and sets BB2.
                    If PromoPrice > 0 And PromoPrice < DisPrice Then
                        BB2 = True
                        DisPrice = PromoPrice
                        'Just to make sure error is not throw because customer disc %
                        CustomerDisc = ""
                    End If

                    ' The Price6 rule needs PrimarySupplierPriceF on the customer, a Price6 above
                    ' zero, and PriceFRetail on the product. If PrntRetail is set, the reference
                    ' price becomes Price6 whatever the test below decides.
                    If Customer.Fields("PrimarySupplierPriceF").Value = True And Val(Product.Fields("Price6").Value & "") > 0 And Product.Fields("PriceFRetail").Value = True Then
                        If Info.Fields("PrntRetail").Value = True Then CRefPrice = Val(Product.Fields("Price6").Value & "")
                        ' And binds tighter than Or. Price6 is therefore used when no promotion
                        ' and no special price applied and the level is blank or "A". It is also
                        ' used when EnforcePriceF is set and either no promotion applied or Price6
                        ' is below the current price.
                        If Not BB2 And listDisc = 0 And (Trim(Customer.Fields("PriceLvl").Value & "") = "" Or Trim(Customer.Fields("PriceLvl").Value & "") = "A") Or (Customer.Fields("EnforcePriceF").Value = True And (Not BB2 Or Val(Product.Fields("Price6").Value & "") < DisPrice)) Then


                            CRefPrice = Val(Product.Fields("Price6").Value & "")
                            DisPrice = Val(Product.Fields("Price6").Value & "")
                            CustomerDisc = ""
                            CustomerPLvl = ""

                        End If
                    End If

                    ' The rebate is skipped for products with price level "N". For example, 20.00
                    ' with a rebate of 5 gives 19.00, rounded to cents, and the reference price
                    ' drops by the same percentage.
                    If RebateYN = True And Not Val(Customer.Fields("Rebate").Value & "") = 0 And Not Trim(Product.Fields("PriceLvl").Value & "") = "N" Then
                        DisPrice = DisPrice * (100 - (Val(Customer.Fields("Rebate").Value & ""))) / 100
                        DisPrice = Rounding(DisPrice, 0.01)
                        CRefPrice = CRefPrice * (100 - (Val(Customer.Fields("Rebate").Value & ""))) / 100
                        CRefPrice = Rounding(CRefPrice, 0.01)
                    End If

                    ' The markup is added only for price levels "N" or "Y", and only when a
                    ' POLData folder exists under DBLocation. For example, 19.00 with a markup of
                    ' 10 gives 20.90.
                    If Not Val(Product.Fields("Markup").Value & "") = 0 And (Trim(Product.Fields("PriceLvl").Value & "") = "N" Or Trim(Product.Fields("PriceLvl").Value & "") = "Y") Then
                        Dim di As New IO.DirectoryInfo(DBLocation & "\POLData")
                        If di.Exists Then
                            DisPrice = DisPrice * (100 + (Val(Product.Fields("Markup").Value & ""))) / 100
                            DisPrice = Rounding(DisPrice, 0.01)
                        End If
                    End If
                    ' The reference price is never returned below the net price.
                    If CRefPrice < DisPrice Then CRefPrice = DisPrice

                    ' Str puts a leading space before a positive number, and Trim removes it.
                    prodArray(2) = Trim(Str(PricingQty))
                    prodArray(3) = CRefPrice
                    prodArray(4) = DisPrice
                    prodArray(5) = CustomerDisc
                    prodArray(6) = QtyPriceLevels
                    prodArray(7) = CustomerPLvl

                    Customer.Close()

                End If

                plArray(1) = String.Join("~_", prodArray)

            End If

            ' On a match, the reply is the header and the data row joined by "~|".
            ImplodeReturn = String.Join("~|", plArray)

            Info.Close()
            PBSInfo.Close()
            BusInfo.Close()
            ProdCsgnB.Close()
            Product.Close()
            db.Close()

            Return ImplodeReturn

        Catch e As Exception
            ' The log entry carries the searched part number. Unlike GetRefProductPADX, the full
            ' message is returned after "!".
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, e.Message & " " & srchPart)
            closeRS(Customer)
            closeRS(Info)
            closeRS(PBSInfo)
            closeRS(BusInfo)
            closeRS(ProdCsgnB)
            closeRS(Product)
            closeDB(db)
            Return "!" & e.Message
        End Try

    End Function

End Class
