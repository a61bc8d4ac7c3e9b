' Works out one customer's price for the item row dr by trying up to four customer-price lookups
' through getCustomerPriceArrayDR. The lookups run in a fixed order: PriceAS2, then PriceAS, then
' the customer's own CustCode, then PromoAS. Me.QtyPriceStatus is set before each call, and
' CustomerDisc is read after each call as that lookup's discount. It then prunes Me.QtyPriceList
' and writes the kept breaks into Me.QtyPriceLevels. Last, it may round the price, sets CRefPrice
' and copies the winning discount back to CustomerDisc.
Imports System.Data.SqlClient
Partial Public Class JalneRio

    ''' <summary>
    ''' Returns the best customer price, or 0 when no lookup gave a positive price or the lookups
    ''' were skipped. It also sets QtyPriceLevels, CRefPrice, CustomerDisc and QtyPriceStatus as
    ''' side effects.
    ''' </summary>
    Private Function SpecPriceArrayDR(ByVal PriceLvl As String, ByVal Cprice As Double, ByVal dtInfo As DataTable, ByVal dr As DataRowView, ByVal dtCustomer As DataTable, _
                            ByVal dtPBSINfo As DataTable, ByVal dtBUSInfo As DataTable, ByVal dvCustPrce As DataView, ByVal CQty As Integer, ByVal cRows As Integer, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double

        Const CONSTPriceDesc As Integer = 0
        Const CONSTItemCode As Integer = 1
        Const CONSTPriceLevel As Integer = 2
        Const CONSTPriceType As Integer = 3
        Const CONSTUOM As Integer = 4
        Const CONSTBreak1Qty As Integer = 5
        Const CONSTBreak1Price As Integer = 6
        Const CONSTBreak2Qty As Integer = 7
        Const CONSTBreak2Price As Integer = 8
        Const CONSTFromDate As Integer = 9
        Const CONSTToDate As Integer = 10
        Const CONSTDiscount As Integer = 11
        Const CONSTStatus As Integer = 12
        Dim CustomerPrice As Double
        Dim BestCustomerPrice As Double
        Dim CLevel As String
        Dim CDiscount As String
        Dim sw As New Stopwatch
        sw.Start()
        CustomerPrice = 0
        BestCustomerPrice = 0
        Dim SaleStartDate As Date
        Dim CLevelx
        SaleStartDate = dtInfo.Rows(0).Item("pbsdate")
        If IsDate(PricingDate) Then SaleStartDate = PricingDate
        CDiscount = ""
        CLevel = ""
        ' Lookups run only for items that are not fixed-price, unless the customer's OverRideF8
        ' flag is set; otherwise the result stays 0.
        If dr("Fixprice") = False Or dtCustomer.Rows(0).Item("OverRideF8") = True Then
            ' Order matters: each later non-promo lookup with a positive result replaces the
            ' earlier one, so CustCode beats PriceAS, which beats PriceAS2. Appending "" turns
            ' DBNull into an empty string before Trim.
            If Trim(dtCustomer.Rows(0).Item("PriceAS2") & "") > "" Then
                Me.QtyPriceStatus = "2"
                CustomerPrice = Me.getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("PriceAs2") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", Cprice, dtInfo, dr, dtCustomer, dtPBSINfo, dtBUSInfo, dvCustPrce, CQty, cRows, PricingDate, FuturePricing)
                If CustomerPrice > 0 Then
                    BestCustomerPrice = CustomerPrice
                    CDiscount = CustomerDisc
                End If
            End If

            ' PriceAS is skipped when it equals the customer's own code, which is looked up just
            ' below anyway.
            If Trim(dtCustomer.Rows(0).Item("PriceAS") & "") > "" And Not Trim(dtCustomer.Rows(0).Item("PriceAS") & "") = Trim(dtCustomer.Rows(0).Item("CustCode") & "") Then
                Me.QtyPriceStatus = "1"
                CustomerPrice = Me.getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("PriceAs") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", Cprice, dtInfo, dr, dtCustomer, dtPBSINfo, dtBUSInfo, dvCustPrce, CQty, cRows, PricingDate, FuturePricing)
                If CustomerPrice > 0 Then
                    BestCustomerPrice = CustomerPrice
                    CDiscount = CustomerDisc
                End If
            End If
            Me.QtyPriceStatus = "0"
            CustomerPrice = Me.getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("CustCode") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", Cprice, dtInfo, dr, dtCustomer, dtPBSINfo, dtBUSInfo, dvCustPrce, CQty, cRows, PricingDate, FuturePricing)

            If CustomerPrice > 0 Then
                BestCustomerPrice = CustomerPrice
                CDiscount = CustomerDisc
            End If

            ' The promo result wins only if it is positive and lower than the current best, or if
            ' there is no best yet. For example, best 10.00 and promo 9.50 gives 9.50, while a
            ' promo of 0 is ignored.
            If Trim(dtCustomer.Rows(0).Item("PromoAS") & "") > "" Then
                Me.QtyPriceStatus = "0"
                CustomerPrice = Me.getCustomerPriceArrayDR(dtCustomer.Rows(0).Item("PromoAS") & "", dtCustomer.Rows(0).Item("PriceLvl") & "", Cprice, dtInfo, dr, dtCustomer, dtPBSINfo, dtBUSInfo, dvCustPrce, CQty, cRows, PricingDate, FuturePricing)
                If CustomerPrice > 0 And (CustomerPrice < BestCustomerPrice Or BestCustomerPrice = 0) Then
                    BestCustomerPrice = CustomerPrice
                    CDiscount = CustomerDisc
                End If
            End If
        End If

        If Me.QtyPriceList.Count > 0 Then
            Dim previousPrice As Single = -1
            Dim BaseQty As qpList

            ' previousPrice ends as the qty of the last status "0" entry, or -1 if there is none.
            For Each BaseQty In Me.QtyPriceList
                If BaseQty.status = "0" Then previousPrice = BaseQty.qty
            Next
            For Each BaseQty In Me.QtyPriceList
                ' Any entry with status "1" or higher whose qty does not exceed that qty is marked
                ' "X". For example, an own-code qty of 10 drops a PriceAS break at qty 5.
                If BaseQty.status >= "1" Then
                    If BaseQty.qty <= previousPrice Then
                        BaseQty.status = "X"
                    End If
                End If

            Next
            Dim previouslvlPrice As Double = 0
            ' A kept entry must be strictly cheaper than the last kept one, so prices 5.00, 5.00,
            ' 4.80 drop the second 5.00. Only kept entries update previouslvlPrice.
            For Each BaseQty In Me.QtyPriceList
                If BaseQty.status <> "X" Then
                    If previouslvlPrice > 0 And BaseQty.price >= previouslvlPrice Then
                        BaseQty.status = "X"
                    Else
                        previouslvlPrice = BaseQty.price
                    End If
                End If

            Next
            If Me.QtyPriceList(0).qty = 0 And Me.QtyPriceList(0).status = "0" And previousPrice = 0 Then
                Me.QtyPriceLevels = ""
            Else
                ' When the first break starts above 1 and the order qty is at most 1, a qty 1
                ' entry at the best price is put first. For example, 12:4.5 with a best price of
                ' 5.0 gives "1:5.0000,12:4.5000". This added entry is not pruned.
                If Me.QtyPriceList(0).qty > 1 And CQty <= 1 And BestCustomerPrice > 0 Then
                    Me.QtyPriceList.Insert(0, New qpList(1, BestCustomerPrice, "0"))
                End If
                Me.QtyPriceLevels = ""
                For Each BaseQty In Me.QtyPriceList
                    ' The comma is added only for kept entries, so dropped entries leave no
                    ' empty field between commas.
                    If Me.QtyPriceLevels > "" And BaseQty.status <> "X" Then Me.QtyPriceLevels += ","
                    ' Str puts a leading space before positive numbers, which Trim removes, and
                    ' "f4" writes four decimals.
                    If BaseQty.status <> "X" Then Me.QtyPriceLevels += Trim(Str(BaseQty.qty)) + ":" + Format(BaseQty.price, "f4")
                Next
            End If
            ' A lone level at qty 0 is cleared. Val("") is also 0, so an empty string stays empty.
            If Me.QtyPriceLevels.Split(",").Length = 1 Then
                If Val(Me.QtyPriceLevels.Split(":")(0)) = 0 Then Me.QtyPriceLevels = ""
            End If
        End If
        Dim sPriceLvlType As String

        ' This reads the discount of the winning lookup.
        ' The winning discount is copied back to CustomerDisc at the end.
        sPriceLvlType = UCase(Mid(CDiscount, 1, 1))

        ' When PriceDecimal is off, Rounding is applied with a step of 0.01.
        If dtPBSINfo.Rows(0).Item("PriceDecimal") = False Then BestCustomerPrice = Rounding(BestCustomerPrice, 0.01)

        ' The comparison is a string comparison, so any discount type letter after "F" takes
        ' Price1 as the reference. Price2 is used instead when RefpriceB is set and the customer's
        ' level does not start with "A".
        If dtInfo.Rows(0).Item("PrntRetail") = True Or sPriceLvlType > "F" Then
            CRefPrice = Val(dr("Price1") & "")
            If dtPBSINfo.Rows(0).Item("RefpriceB") = True And Not Left(dtCustomer.Rows(0).Item("PriceLvl") & "", 1) = "A" Then
                CRefPrice = Val(dr("Price2") & "")
            End If
        End If

        ' A numeric CLevel is the reference price itself. Otherwise its letter picks a rule and
        ' the rest is a percent: "P" marks up the best price, "X" marks up cost, and "A" to "F"
        ' take that percent off Price1 to Price6. For example, "A10" with Price1 20 gives 18.
        If CLevel > "" Then
            Dim Mval

            If Val(CLevel) > 0 Then
                CRefPrice = Val(CLevel)
            Else
                CLevelx = Mid(CLevel, 1, 1)
                Mval = Val(Mid(CLevel, 2, 6))
                If CLevelx = "P" Then CRefPrice = BestCustomerPrice * (100 + Mval) / 100
                If CLevelx = "X" Then
                    ' And binds tighter than Or here, so CurrentCostAsBase alone is enough to
                    ' choose CurrCost.
                    If dtPBSINfo.Rows(0).Item("POS") = True And Val(dr("CurrCost") & "") >= Val(dr("LastCost") & "") Or dtPBSINfo.Rows(0).Item("CurrentCostAsBase") = True Then
                        CRefPrice = Val(dr("CurrCost") & "") * (100 + Mval) / 100
                    Else
                        CRefPrice = Val(dr("LastCost") & "") * (100 + Mval) / 100
                    End If
                End If
                If CLevelx = "A" Then CRefPrice = Val(dr("Price1") & "") * (100 - Mval) / 100
                If CLevelx = "B" Then CRefPrice = Val(dr("Price2") & "") * (100 - Mval) / 100
                If CLevelx = "C" Then CRefPrice = Val(dr("Price3") & "") * (100 - Mval) / 100
                If CLevelx = "D" Then CRefPrice = Val(dr("Price4") & "") * (100 - Mval) / 100
                If CLevelx = "E" Then CRefPrice = Val(dr("Price5") & "") * (100 - Mval) / 100
                If CLevelx = "F" Then CRefPrice = Val(dr("Price6") & "") * (100 - Mval) / 100
            End If
        End If

        CustomerDisc = CDiscount
        sw.Stop()
        Return BestCustomerPrice
    End Function

End Class
