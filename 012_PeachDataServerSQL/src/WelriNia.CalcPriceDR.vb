' Works out the selling price for one stock row from the customer's price-level code. The
' calculation takes in future-dated prices, the fixed-price flag, cost-plus levels, GST inclusion
' and quantity breaks. Besides returning the price, CalcPriceDR writes class-level state for later
' use: CRefPrice, CustomerPLvl, CustomerDisc, basePrice, QtyPriceList and QtyPriceLevels. TaxPCDR
' supplies the tax percentage that CalcPriceDR adds for cost-based levels, and TaxPC gives the
' same rate from a DAO recordset. Every settings table is read at row 0 with no check, so each
' must hold at least one row.
Imports System.Data.OleDb
Imports GemBoxSS = GemBox.Spreadsheet
Imports Microsoft.Office.Interop
Imports System.IO.Compression

Partial Public Class WelriNia

    ''' <summary>
    ''' The incoming Cprice is discarded. Only the first row of dtInfo, dtCustomer, dtVELVATIXInfo
    ''' and dtBusInfo is read.
    ''' </summary>
    Private Function CalcPriceDR(ByVal PriceLvl As String, ByVal Cprice As Double, ByVal dtInfo As DataTable,
                                 ByVal dr As DataRowView, ByVal dtCustomer As DataTable, ByVal dtVELVATIXInfo As DataTable,
                                 ByVal dtBusInfo As DataTable, ByVal PricingQty As Single, Optional ByVal PricingDate As String = "",
                                 Optional ByVal FuturePricing As Boolean = False) As Double

        Dim CustPriceLvl As String
        Dim basePrice As Double
        Dim CustDisc As String = ""

        ' Appending "" turns a DBNull column into an empty string, which Val reads as 0, so
        ' missing prices become zero rather than throwing.
        Dim Price1 As Double = Val(dr.Item("Price1") & "")
        Dim Price2 As Double = Val(dr.Item("Price2") & "")
        Dim Price3 As Double = Val(dr.Item("Price3") & "")
        Dim Price4 As Double = Val(dr.Item("Price4") & "")
        Dim Price5 As Double = Val(dr.Item("Price5") & "")
        Dim Price6 As Double = Val(dr.Item("Price6") & "")
        Dim CurrCost As Double = Val(dr.Item("CurrCost") & "")

        'Initialise VL
        QtyPriceList.Clear()

        Cprice = 0

        ' PriceLvl packs a level letter and a percentage. For "B5", the level is "B" and CustDiscP
        ' is 5. A code that starts with a digit, such as "10", is taken whole as the percentage
        ' (10), and CustDisc keeps that text.
        CustPriceLvl = Mid(PriceLvl, 1, 1)
        Dim CustDiscP As Double = Val(Mid(PriceLvl, 2, 6))
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            CustDiscP = Val(Mid(PriceLvl, 1, 6))
            CustDisc = Trim(Mid(PriceLvl, 1, 6))
        End If

        ' This Price1 default is kept for any level outside A–F, such as a numeric discount code
        ' or the cost-based letters.
        basePrice = Val(dr.Item("Price1") & "")

        CustPriceLvl = UCase(CustPriceLvl)
        If CustPriceLvl = "A" Then basePrice = Price1
        If CustPriceLvl = "B" Then basePrice = Price2
        If CustPriceLvl = "C" Then basePrice = Price3
        If CustPriceLvl = "D" Then basePrice = Price4
        If CustPriceLvl = "E" Then basePrice = Price5
        If CustPriceLvl = "F" Then basePrice = Price6

        ' A "CD" code prices at level C but takes Price4 when it is higher.
        If Mid(PriceLvl, 1, 2) = "CD" And Price4 > Price3 Then basePrice = Price4

        ' Logic to determine whether to use Future Dated prices
        If FuturePricing = True And PricingDate > "" Then
            If Not IsDBNull(dr.Item("FutStartDT")) Then
                If IsDate(dr.Item("FutStartDT")) Then
                    ' PricingDate is read in the current culture; one that is not a date gives pbsdate.
                    Dim dtPricingDate As Date = If(IsDate(PricingDate), CDate(PricingDate), CDate(dtInfo.Rows(0).Item("PbsDate")))

                    ' Future prices apply only when the pricing date is on or after FutStartDT and
                    ' falls in the same calendar month and year. With a start of 15 March, a
                    ' pricing date of 20 March qualifies, but 2 April does not.
                    If (dtPricingDate >= dr.Item("FutStartDT")) And (Month(dtPricingDate) = Month(dr.Item("FutStartDT"))) And
                        (Year(dtPricingDate) = Year(dr.Item("FutStartDT"))) Then

                        If Val(dr.Item("Future1") & "") > 0 Then Price1 = Val(dr.Item("Future1") & "")
                        If Val(dr.Item("Future2") & "") > 0 Then Price2 = Val(dr.Item("Future2") & "")
                        If Val(dr.Item("Future3") & "") > 0 Then Price3 = Val(dr.Item("Future3") & "")
                        If Val(dr.Item("Future4") & "") > 0 Then Price4 = Val(dr.Item("Future4") & "")
                        If Val(dr.Item("Future5") & "") > 0 Then Price5 = Val(dr.Item("Future5") & "")
                        If Val(dr.Item("Future6") & "") > 0 Then Price6 = Val(dr.Item("Future6") & "")

                        If Val(dr.Item("FutCost") & "") > 0 Then CurrCost = Val(dr.Item("FutCost") & "")

                        ' These are string comparisons, so a digit code such as "1" sorts below
                        ' "A" and falls back to Future1. Zero or blank future columns leave the
                        ' current prices in place.
                        If (CustPriceLvl < "A" Or CustPriceLvl > "F") And Val(dr.Item("Future1") & "") > 0 Then basePrice = Val(dr.Item("Future1") & "")
                        If CustPriceLvl = "A" And Val(dr.Item("Future1") & "") > 0 Then basePrice = Val(dr.Item("Future1") & "")
                        If CustPriceLvl = "B" And Val(dr.Item("Future2") & "") > 0 Then basePrice = Val(dr.Item("Future2") & "")
                        If CustPriceLvl = "C" And Val(dr.Item("Future3") & "") > 0 Then basePrice = Val(dr.Item("Future3") & "")
                        If CustPriceLvl = "D" And Val(dr.Item("Future4") & "") > 0 Then basePrice = Val(dr.Item("Future4") & "")
                        If CustPriceLvl = "E" And Val(dr.Item("Future5") & "") > 0 Then basePrice = Val(dr.Item("Future5") & "")
                        If CustPriceLvl = "F" And Val(dr.Item("Future6") & "") > 0 Then basePrice = Val(dr.Item("Future6") & "")
                    End If
                End If
            End If
        End If

        ' Fixed-price items ignore the customer's discount percentage unless the customer has
        ' OverRideF8 set. Cprice and cprice are the same variable, because VB names are
        ' case-insensitive.
        If dr.Item("Fixprice") = True And dtCustomer.Rows(0).Item("OverRideF8") = False Then
            CRefPrice = Price1

            If dtInfo.Rows(0).Item("PriceLvl2") = False Then
                CRefPrice = Price1
                cprice = Price1
            Else
                CRefPrice = Price2
                cprice = Price2
            End If
            If CustPriceLvl = "A" Then cprice = Price1
            If CustPriceLvl = "B" Then cprice = Price2
            ' Without FixedPriceUsePriceLvl, only levels A and B move off the default set just
            ' above.
            If dtBusInfo.Rows(0).Item("FixedPriceUsePriceLvl") = True Then
                ' Now assume that the Use PriceLvl A - Price1, B - Price2 method is going
                ' to be the way as there may be some existing A and Bs that are set up that way.
                If CustPriceLvl = "C" Then cprice = Price3
                If CustPriceLvl = "D" Then cprice = Price4
                If CustPriceLvl = "E" Then cprice = Price5
                If CustPriceLvl = "F" Then cprice = Price6
            End If

            If CustPriceLvl >= "A" And CustPriceLvl <= "F" Then
                CustomerPLvl = CustPriceLvl
                CustDisc = ""
                CustomerDisc = CustPriceLvl
            Else
                CustomerPLvl = ""
                CustDisc = ""
                CustomerDisc = ""
            End If
        Else
            ' Because the letter has been uppercased, > "F" catches X, V, L, M and any other
            ' letter beyond F, but not digits.
            If dtInfo.Rows(0).Item("PrntRetail") = True Or CustPriceLvl > "F" Then
                CRefPrice = Price1
                If dtVELVATIXInfo.Rows(0).Item("RefpriceB") = True And
                        Left(dtCustomer.Rows(0).Item("PriceLvl") & "", 1) <> "A" Then CRefPrice = Price2
            Else
                CRefPrice = basePrice
            End If

            'Next selects price and applies customer discount.
            Cprice = basePrice * (100.0 - CustDiscP) / 100.0

            ' Adjust for Validate differences between Current and Future cost,..
            If CustPriceLvl = "X" Then
                ' For X, the percentage is a markup on cost instead. Current cost is used when it
                ' is at least LastCost, or when CurrentCostAsBase is set, but only while it is
                ' above zero. Cost 10 with "X25" gives 12.5.
                If (CurrCost >= Val(dr.Item("LastCost") & "") Or dtVELVATIXInfo.Rows(0).Item("CurrentCostAsBase") = True) And
                    CurrCost > 0 Then
                    Cprice = CurrCost * (100.0 + CustDiscP) / 100.0
                Else
                    Cprice = Val(dr.Item("LastCost") & "") * (100.0 + CustDiscP) / 100.0
                End If

                ' BaseCost forces current cost as the base. If Price4 or Price5 is below the
                ' marked-up cost, or the result is zero, Price4 is used instead.
                If dtInfo.Rows(0).Item("BaseCost") = True Then
                    Cprice = CurrCost * (100.0 + CustDiscP) / 100.0
                    If (Price4 < Cprice Or Price5 < Cprice) Or Cprice = 0 Then Cprice = Price4
                End If
                CustDisc = ""
            End If
            If CustPriceLvl = "V" Then
                ' V marks up the average cost. L and M, below, mark up the last cost in the same
                ' way.
                Cprice = Val(dr.Item("AveCost") & "") * (100.0 + CustDiscP) / 100.0
                CustDisc = ""
            End If

            If CustPriceLvl = "L" Or CustPriceLvl = "M" Then
                Cprice = Val(dr.Item("LastCost") & "") * (100.0 + CustDiscP) / 100.0
                CustDisc = ""
            End If

            If dtVELVATIXInfo.Rows(0).Item("GSTIncPrice") = True Then
                ' CBool on the column text throws an InvalidCastException if the text is neither a
                ' boolean nor a number.
                If Not CBool(Trim(UCase(dtCustomer.Rows(0).Item("GSTExempt")))) Then
                    If CustPriceLvl = "X" Or CustPriceLvl = "V" Or CustPriceLvl = "L" Or CustPriceLvl = "M" Then
                        ' Only the cost-based levels have tax added, since the level prices A–F
                        ' are used as they stand. A 15 percent rate turns 12.5 into 14.375.
                        Dim tempTaxCode As String = dr.Item("TaxCode") & ""
                        Dim TaxP As Double = TaxPCDR(tempTaxCode, dtVELVATIXInfo)
                        Cprice *= (100.0 + TaxP) / 100.0
                    End If
                End If
            End If

        End If

        ' Price Used for Sorting ? Not used for Sorting QtyPricing.
        Me.basePrice = Rounding(Cprice, 0.01)

        ' Quantity breaks are offered only when QtyPrice is set. The sort price stored just above
        ' is taken before any break is applied.
        If dtInfo.Rows(0).Item("QtyPrice") = True Then

            QtyPriceStatus = ""
            QtyPriceStatus = "0"

            Dim QPrice As Double = Cprice

            ' Each tier whose quantity is at least 1 is appended in order 1 to 6, paired with the
            ' same-numbered price.
            If Val(dr.Item("pqty1") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr.Item("pqty1") & ""), Price1, QtyPriceStatus))
            If Val(dr.Item("pqty2") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr.Item("pqty2") & ""), Price2, QtyPriceStatus))
            If Val(dr.Item("pqty3") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr.Item("pqty3") & ""), Price3, QtyPriceStatus))
            If Val(dr.Item("pqty4") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr.Item("pqty4") & ""), Price4, QtyPriceStatus))
            If Val(dr.Item("pqty5") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr.Item("pqty5") & ""), Price5, QtyPriceStatus))
            If Val(dr.Item("pqty6") & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(dr.Item("pqty6") & ""), Price6, QtyPriceStatus))

            ' QtyPriceLevels is not reset in this method, so each call appends "qty:price" pairs
            ' to whatever text it already held.
            If Val(dr.Item("pqty1") & "") >= 1 Then QtyPriceLevels = QtyPriceLevels &
                    Trim(Val(dr.Item("pqty1") & "")) & ":" & Format(Price1, "f3") & ","
            If Val(dr.Item("pqty2") & "") > 1 Then QtyPriceLevels = QtyPriceLevels &
                    Trim(Val(dr.Item("pqty2") & "")) & ":" & Format(Price2, "f3") & ","
            If Val(dr.Item("pqty3") & "") > 1 Then QtyPriceLevels = QtyPriceLevels &
                    Trim(Val(dr.Item("pqty3") & "")) & ":" & Format(Price3, "f3") & ","
            If Val(dr.Item("pqty4") & "") > 1 Then QtyPriceLevels = QtyPriceLevels &
                    Trim(Val(dr.Item("pqty4") & "")) & ":" & Format(Price4, "f3") & " , "
            If Val(dr.Item("pqty5") & "") > 1 Then QtyPriceLevels = QtyPriceLevels &
                    Trim(Val(dr.Item("pqty5") & "")) & ":" & Format(Price5, "f3") & " , "
            If Val(dr.Item("pqty6") & "") > 1 Then QtyPriceLevels = QtyPriceLevels &
                        Trim(Val(dr.Item("pqty6") & "")) & ":" & Format(Price6, "f3") & " , "

            ' Later tiers overwrite earlier ones, so with ascending thresholds the highest tier
            ' reached wins. With pqty1 = 10, pqty2 = 50 and a quantity of 60, Price2 is chosen.
            ' Tiers below 0.01 are skipped.
            If PricingQty >= Val(dr.Item("pqty1") & "") And
                    Val(dr.Item("PQty1") & "") >= 0.01 Then QPrice = Price1
            If PricingQty >= Val(dr.Item("pqty2") & "") And
                    Val(dr.Item("PQty2") & "") >= 0.01 Then QPrice = Price2
            If PricingQty >= Val(dr.Item("pqty3") & "") And
                    Val(dr.Item("pqty3") & "") >= 0.01 Then QPrice = Price3
            If PricingQty >= Val(dr.Item("pqty4") & "") And
                    Val(dr.Item("pqty4") & "") >= 0.01 Then QPrice = Price4
            If PricingQty >= Val(dr.Item("pqty5") & "") And
                    Val(dr.Item("pqty5") & "") >= 0.01 Then QPrice = Price5
            If PricingQty >= Val(dr.Item("pqty6") & "") And
                    Val(dr.Item("pqty6") & "") >= 0.01 Then QPrice = Price6

            ' A quantity price replaces the customer price only when it is positive and lower, so
            ' a break can never raise the price.
            If QPrice > 0 And QPrice < Cprice Then cprice = QPrice
        End If

        '******** Discount Processing At Price List Item Screen

        CustomerDisc = CustDisc
        ' These assignments replace the values set in the fixed-price branch. CustomerPLvl
        ' receives the full code, including its percentage.
        CustomerPLvl = PriceLvl

        '20110102 Changed to allow for D1OZ etc 
        If dtVELVATIXInfo.Rows(0).Item("PriceDecimal") = False Then
            ' When PriceDecimal is set, the price keeps its extra decimals. Otherwise it passes
            ' through Rounding with a step of 0.01.
            Cprice = Rounding(Cprice, 0.01)

        End If

        Return Cprice
    End Function

    ''' <summary>
    ''' The rate defaults to TaxRateG for any code, so "G" and unknown codes get the same
    ''' percentage. Only "F" returns 0.
    ''' </summary>
    Private Function TaxPC(ByVal TaxCode As String, ByVal VELVATIXInfoset As Microsoft.Office.Interop.Access.Dao.Recordset) As Double
        Dim TaxP As Double
        TaxP = Val(VELVATIXInfoset.Fields("TaxRateG").Value & "")     ' GST  RateN is NZTax
        If TaxCode = "F" Then TaxP = 0
        If TaxCode = "G" Then TaxP = Val(VELVATIXInfoset.Fields("TaxRateG").Value & "")     ' GST

        Return TaxP
    End Function
    ''' <summary>
    ''' This mirrors TaxPC but reads the rate from row 0 of the DataTable. It is the version
    ''' CalcPriceDR calls.
    ''' </summary>
    Private Function TaxPCDR(ByVal TaxCode As String, ByVal dtVELVATIXInfo As DataTable) As Double
        Dim TaxP As Double
        TaxP = Val(dtVELVATIXInfo.Rows(0).Item("TaxRateG") & "")     ' GST  RateN is NZTax
        If TaxCode = "F" Then TaxP = 0
        If TaxCode = "G" Then TaxP = Val(dtVELVATIXInfo.Rows(0).Item("TaxRateG") & "")    ' GST

        Return TaxP
    End Function

End Class
