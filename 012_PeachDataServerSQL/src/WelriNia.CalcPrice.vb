' Computes one customer's unit price for a product from DAO recordsets. The ps row supplies six
' level prices and the costs, custset holds the customer's settings, and Infoset, pbsinfoset and
' businfoset hold the switches. The price-level code picks a level price, which current-month
' future prices may replace. The method then takes a fixed price, a discounted level price or a
' marked-up cost, may add GST, and lets quantity breaks lower the result. Besides returning the
' price, it writes shared members (CRefPrice, basePrice, CustomerPLvl, CustomerDisc, QtyPriceList,
' QtyPriceLevels, QtyPriceStatus) that callers can read afterwards.
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class WelriNia

    ''' <summary>
    ''' The incoming Cprice value is discarded and the result is always computed fresh. PriceLvl is
    ''' a letter level followed by a percentage, such as "B10", or a bare number, such as "15",
    ''' meaning a percentage off the default price.
    ''' </summary>
    Private Function CalcPrice(ByVal PriceLvl As String, ByVal Cprice As Double, ByVal Infoset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal ps As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal custset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal businfoset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal PricingQty As Single, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double
        Dim timerCalcPrice = Stopwatch.StartNew

        Dim cds As String
        Dim cpl As String
        Dim pdisc As Double
        Dim price1 As Double
        Dim price2 As Double
        Dim price3 As Double
        Dim price4 As Double
        Dim price5 As Double
        Dim price6 As Double
        Dim cost As Double
        Dim lp As Double
        Dim tax As Double

        cds = ""

        ' Appending "" before Val turns a null field into 0, so an empty price column reads as
        ' zero rather than failing.
        price1 = Val(ps.Fields("Price1").Value & "")
        price2 = Val(ps.Fields("Price2").Value & "")
        price3 = Val(ps.Fields("Price3").Value & "")
        price4 = Val(ps.Fields("Price4").Value & "")
        price5 = Val(ps.Fields("Price5").Value & "")
        price6 = Val(ps.Fields("Price6").Value & "")
        cost = Val(ps.Fields("CurrCost").Value & "")
        ' QtyPriceList is emptied on every call, so it only ever holds the quantity breaks of the
        ' product just priced.
        QtyPriceList.Clear()

        Cprice = 0
        cpl = Mid$(PriceLvl, 1, 1)
        ' For "B10", cpl is "B" and pdisc is 10. For "15", the leading digit makes Val positive,
        ' so pdisc becomes 15, cds keeps "15", and cpl stays "1", which matches no letter, so the
        ' default price1 is used. A leading "0" fails the test and the percentage is read from the
        ' second character on.
        pdisc = Val(Mid$(PriceLvl, 2, 6))
        If Val(Mid$(PriceLvl, 1, 1)) > 0 Then
            pdisc = Val(Mid$(PriceLvl, 1, 6))
            cds = Trim$(Mid$(PriceLvl, 1, 6))
        End If

        '*****************
        ' Pricing for Customers
        '*****************

        lp = Val(ps.Fields("Price1").Value & "")
        cpl = UCase(cpl)
        If cpl = "A" Then lp = price1
        If cpl = "B" Then lp = price2
        If cpl = "C" Then lp = price3
        If cpl = "D" Then lp = price4
        If cpl = "E" Then lp = price5
        If cpl = "F" Then lp = price6
        ' This test reads the raw PriceLvl and is case-sensitive. It lets "CD" customers get the
        ' higher of price3 and price4, and it is not repeated after future prices are applied.
        If Mid$(PriceLvl, 1, 2) = "CD" And price4 > price3 Then lp = price4

        ' PricingDate > "" simply means a non-empty date was passed.
        If FuturePricing And PricingDate > "" Then
            If Not IsDBNull(ps.Fields("FutStartDT").Value) Then
                If IsDate(ps.Fields("FutStartDT").Value) Then
                    Dim cutoff As Date
                    ' An unparseable PricingDate falls back to the PbsDate setting.
                    cutoff = If(IsDate(PricingDate), CDate(PricingDate), CDate(Infoset.Fields("PbsDate").Value))
                    ' Future prices apply only from their start date to the end of that same
                    ' calendar month. A start on the 10th with a cutoff on the 20th applies, but a
                    ' cutoff in the next month does not.
                    If cutoff >= ps.Fields("FutStartDT").Value And Month(cutoff) = Month(CDate(ps.Fields("FutStartDT").Value)) And Year(cutoff) = Year(CDate(ps.Fields("FutStartDT").Value)) Then
                        ' Only positive future values replace current ones, so a blank future
                        ' column keeps the current price or cost.
                        If Val(ps.Fields("Future1").Value & "") > 0 Then price1 = Val(ps.Fields("Future1").Value & "")
                        If Val(ps.Fields("Future2").Value & "") > 0 Then price2 = Val(ps.Fields("Future2").Value & "")
                        If Val(ps.Fields("Future3").Value & "") > 0 Then price3 = Val(ps.Fields("Future3").Value & "")
                        If Val(ps.Fields("Future4").Value & "") > 0 Then price4 = Val(ps.Fields("Future4").Value & "")
                        If Val(ps.Fields("Future5").Value & "") > 0 Then price5 = Val(ps.Fields("Future5").Value & "")
                        If Val(ps.Fields("Future6").Value & "") > 0 Then price6 = Val(ps.Fields("Future6").Value & "")
                        If Val(ps.Fields("FutCost").Value & "") > 0 Then cost = Val(ps.Fields("FutCost").Value & "")
                        If (cpl < "A" Or cpl > "F") And Val(ps.Fields("Future1").Value & "") > 0 Then lp = Val(ps.Fields("Future1").Value & "")
                        If cpl = "A" And Val(ps.Fields("Future1").Value & "") > 0 Then lp = Val(ps.Fields("Future1").Value & "")
                        If cpl = "B" And Val(ps.Fields("Future2").Value & "") > 0 Then lp = Val(ps.Fields("Future2").Value & "")
                        If cpl = "C" And Val(ps.Fields("Future3").Value & "") > 0 Then lp = Val(ps.Fields("Future3").Value & "")
                        If cpl = "D" And Val(ps.Fields("Future4").Value & "") > 0 Then lp = Val(ps.Fields("Future4").Value & "")
                        If cpl = "E" And Val(ps.Fields("Future5").Value & "") > 0 Then lp = Val(ps.Fields("Future5").Value & "")
                        If cpl = "F" And Val(ps.Fields("Future6").Value & "") > 0 Then lp = Val(ps.Fields("Future6").Value & "")
                    End If
                End If
            End If
        End If
        timerCalcPrice.Stop()

        '  fix prices
        If ps.Fields("Fixprice").Value = True And custset.Fields("OverRideF8").Value = False Then
            CRefPrice = price1
            If Infoset.Fields("PriceLvl2").Value = False Then
                CRefPrice = price1
                Cprice = price1
            Else
                CRefPrice = price2
                Cprice = price2
            End If
            If cpl = "A" Then Cprice = price1
            If cpl = "B" Then Cprice = price2

            If businfoset.Fields("FixedPriceUsePriceLvl").Value = True Then
                If cpl = "C" Then Cprice = price3
                If cpl = "D" Then Cprice = price4
                If cpl = "E" Then Cprice = price5
                If cpl = "F" Then Cprice = price6
            End If

            If cpl >= "A" And cpl <= "F" Then
                CustomerPLvl = cpl
                cds = ""
                CustomerDisc = cpl
            Else
                CustomerPLvl = ""
                cds = ""
                CustomerDisc = ""
            End If
        Else
            '                 no fixed price set
            If Infoset.Fields("PrntRetail").Value = True Or cpl > "F" Then
                CRefPrice = price1
                If pbsinfoset.Fields("RefpriceB").Value = True And Left(custset.Fields("PriceLvl").Value & "", 1) <> "A" Then CRefPrice = price2
            Else
                CRefPrice = lp
            End If
            ' For a letter level this is a discount, so with lp 50 and "B10" the price is 50 * 90
            ' / 100 = 45. The cost-based levels below overwrite it with a markup instead.
            Cprice = lp * (100 - pdisc) / 100
            If cpl = "X" Then
                ' With "X20", a cost of 10 and a LastCost of 8, the current cost is used, giving
                ' 12. A higher LastCost is used instead unless CurrentCostAsBase forces the
                ' current cost.
                If (cost >= Val(ps.Fields("LastCost").Value & "")) Or (pbsinfoset.Fields("CurrentCostAsBase").Value = True) Then
                    Cprice = cost * (100 + pdisc) / 100
                Else
                    Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + pdisc) / 100
                End If
                If Infoset.Fields("BaseCost").Value = True Then
                    Cprice = cost * (100 + pdisc) / 100
                    ' Under BaseCost, the marked-up cost is replaced by price4 when it is zero or
                    ' exceeds price4 or price5.
                    If price4 < Cprice Or price5 < Cprice Or Cprice = 0 Then
                        Cprice = price4
                    End If
                End If
                cds = ""
            End If
            If cpl = "V" Then
                Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + pdisc) / 100
                cds = ""
            End If
            If cpl = "L" Or cpl = "M" Then
                Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + pdisc) / 100
                cds = ""
            End If
            If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                ' The customer's exemption text is trimmed, uppercased and converted to Boolean.
                ' Only the cost-based levels get GST added, since in this mode the level prices
                ' already include it.
                If Not Trim(UCase(custset.Fields("GSTExempt").Value)) Then
                    ' need to add GST to prices
                    If cpl = "X" Or cpl = "V" Or cpl = "L" Or cpl = "M" Then
                        tax = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                        Cprice *= (100 + tax) / 100
                    End If
                End If
            End If
        End If
        ' basePrice records the price before any quantity break can lower it.
        basePrice = Rounding(Cprice, 0.01)

        If Infoset.Fields("QtyPrice").Value = True Then
            QtyPriceStatus = ""
            QtyPriceStatus = "0"
            Dim xQtyPrice As Double

            xQtyPrice = Cprice
            If Val(ps.Fields("pqty1").Value & "") >= 1 Then
                ' Quantity breaks reuse the price1 to price6 columns as the break prices, after
                ' any future-price replacement, and only quantities of at least 1 are listed.
                QtyPriceList.Insert(QtyPriceList.Count, New qpList(CSng(Val(ps.Fields("pqty1").Value & "")), price1, QtyPriceStatus))
            End If
            If Val(ps.Fields("pqty2").Value & "") >= 1 Then
                QtyPriceList.Insert(QtyPriceList.Count, New qpList(CSng(Val(ps.Fields("pqty2").Value & "")), price2, QtyPriceStatus))
            End If
            If Val(ps.Fields("pqty3").Value & "") >= 1 Then
                QtyPriceList.Insert(QtyPriceList.Count, New qpList(CSng(Val(ps.Fields("pqty3").Value & "")), price3, QtyPriceStatus))
            End If
            If Val(ps.Fields("pqty4").Value & "") >= 1 Then
                QtyPriceList.Insert(QtyPriceList.Count, New qpList(CSng(Val(ps.Fields("pqty4").Value & "")), price4, QtyPriceStatus))
            End If
            If Val(ps.Fields("pqty5").Value & "") >= 1 Then
                QtyPriceList.Insert(QtyPriceList.Count, New qpList(CSng(Val(ps.Fields("pqty5").Value & "")), price5, QtyPriceStatus))
            End If
            If Val(ps.Fields("pqty6").Value & "") >= 1 Then
                QtyPriceList.Insert(QtyPriceList.Count, New qpList(CSng(Val(ps.Fields("pqty6").Value & "")), price6, QtyPriceStatus))
            End If

            If Val(ps.Fields("pqty1").Value & "") >= 1 Then
                ' QtyPriceLevels is appended to, not reset here, as "qty:price," pairs with three
                ' decimals. The first tier is included from 1, the others only above 1.
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty1").Value & "")) & ":" & Format(price1, "f3") & ","
            End If
            If Val(ps.Fields("pqty2").Value & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty2").Value & "")) & ":" & Format(price2, "f3") & ","
            End If
            If Val(ps.Fields("pqty3").Value & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty3").Value & "")) & ":" & Format(price3, "f3") & ","
            End If
            If Val(ps.Fields("pqty4").Value & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty4").Value & "")) & ":" & Format(price4, "f3") & ","
            End If
            If Val(ps.Fields("pqty5").Value & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty5").Value & "")) & ":" & Format(price5, "f3") & ","
            End If
            If Val(ps.Fields("pqty6").Value & "") > 1 Then
                QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty6").Value & "")) & ":" & Format(price6, "f3") & ","
            End If

            ' Each later qualifying tier overrides the earlier one, so the last tier whose
            ' quantity is reached wins. With pqty1 10, pqty2 50 and PricingQty 60, price2 is
            ' chosen.
            If PricingQty >= Val(ps.Fields("pqty1").Value & "") And Val(ps.Fields("PQty1").Value & "") >= 0.01 Then xQtyPrice = price1
            If PricingQty >= Val(ps.Fields("pqty2").Value & "") And Val(ps.Fields("PQty2").Value & "") >= 0.01 Then xQtyPrice = price2
            If PricingQty >= Val(ps.Fields("pqty3").Value & "") And Val(ps.Fields("pqty3").Value & "") >= 0.01 Then xQtyPrice = price3
            If PricingQty >= Val(ps.Fields("pqty4").Value & "") And Val(ps.Fields("pqty4").Value & "") >= 0.01 Then xQtyPrice = price4
            If PricingQty >= Val(ps.Fields("pqty5").Value & "") And Val(ps.Fields("pqty5").Value & "") >= 0.01 Then xQtyPrice = price5
            If PricingQty >= Val(ps.Fields("pqty6").Value & "") And Val(ps.Fields("pqty6").Value & "") >= 0.01 Then xQtyPrice = price6

            ' assume Qty price is same or lower than base price
            If xQtyPrice > 0 And xQtyPrice < Cprice Then Cprice = xQtyPrice
        End If

        ' These run on every path, so they replace the values set in the fixed-price branch.
        ' CustomerPLvl receives the whole PriceLvl string.
        CustomerDisc = cds
        CustomerPLvl = PriceLvl

        ' When PriceDecimal is set, the price is returned without this 0.01 rounding.
        If pbsinfoset.Fields("PriceDecimal").Value = False Then
            Cprice = Rounding(Cprice, 0.01)
        End If

        timerCalcPrice.Stop()

        Return Cprice

    End Function

End Class
