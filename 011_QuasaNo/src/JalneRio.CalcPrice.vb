' Works out one product's unit selling price for one customer from DAO recordsets: ps supplies the
' six level prices, costs, future prices and quantity breaks, while Infoset, custset, pbsinfoset
' and businfoset supply flags that choose the path. The price level code selects a level price, a
' percentage off it, or a markup on cost, unless the product is fixed-price and the customer does
' not override that. Besides returning the price, CalcPrice writes class members (CRefPrice,
' basePrice, CustomerDisc, CustomerPLvl, QtyPriceList, QtyPriceStatus, QtyPriceLevels) that
' callers read afterwards. Quantity breaks can only lower the price, and the final rounding to
' cents depends on a setting.
Imports System.Math
Imports System.Collections
Imports System.Web.Services

Imports Microsoft.Office.Interop.Access
Imports System.Data.OleDb
Imports System.Drawing.Color
Imports System.Drawing.Printing
Imports GemBox.Spreadsheet

Partial Public Class JalneRio

    Private Function CalcPrice(ByVal PriceLvl As String, ByVal Cprice As Double, ByVal Infoset As Dao.Recordset, ByVal ps As Dao.Recordset, ByVal custset As Dao.Recordset, ByVal pbsinfoset As Dao.Recordset, ByVal businfoset As Dao.Recordset, ByVal PricingQty As Single, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double

        Dim stopWatch As New Stopwatch()
        stopWatch.Start()

        Dim Pprice1 As Double
        Dim Pprice2 As Double
        Dim Pprice3 As Double
        Dim Pprice4 As Double
        Dim Pprice5 As Double
        Dim Pprice6 As Double
        Dim NewCost As Double
        Dim NewdiscA As Double
        Dim NewdiscB As Double
        Dim NewdiscC As Double
        Dim NewdiscD As Double
        Dim NewdiscE As Double
        Dim NewdiscF As Double

        Dim FutureStart As Date

        Dim ctemp As String
        ctemp = ""

        ' Appending "" before Val turns an empty or null field into 0 instead of raising an error,
        ' so a missing price reads as zero.
        Pprice1 = Val(ps.Fields("Price1").Value & "")
        Pprice2 = Val(ps.Fields("Price2").Value & "")
        Pprice3 = Val(ps.Fields("Price3").Value & "")
        Pprice4 = Val(ps.Fields("Price4").Value & "")
        Pprice5 = Val(ps.Fields("Price5").Value & "")
        Pprice6 = Val(ps.Fields("Price6").Value & "")
        NewCost = Val(ps.Fields("CurrCost").Value & "")
        Dim tempPercent As Double
        Dim tempPriceLevel As String

        ' The incoming Cprice is discarded; being ByVal, the caller's variable is untouched and
        ' the result comes only through the return value.
        QtyPriceList.Clear()
        Cprice = 0
        ' The first character is the level and the following characters are a percentage, so "B10"
        ' gives level B and 10. A code starting with a nonzero digit is read whole as a
        ' percentage, so "15" gives 15 and is kept in ctemp.
        tempPriceLevel = Mid(PriceLvl, 1, 1)
        tempPercent = Val(Mid(PriceLvl, 2, 6))
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            tempPercent = Val(Mid(PriceLvl, 1, 6))
            ctemp = Trim(Mid(PriceLvl, 1, 6))
        End If

        ' NewdiscA is the list price the discount is taken from. It defaults to Price1, which also
        ' covers numeric and cost-based codes.
        NewdiscA = Val(ps.Fields("Price1").Value & "")
        tempPriceLevel = UCase(tempPriceLevel)
        If tempPriceLevel = "A" Then NewdiscA = Pprice1
        If tempPriceLevel = "B" Then NewdiscA = Pprice2
        If tempPriceLevel = "C" Then NewdiscA = Pprice3
        If tempPriceLevel = "D" Then NewdiscA = Pprice4
        If tempPriceLevel = "E" Then NewdiscA = Pprice5
        If tempPriceLevel = "F" Then NewdiscA = Pprice6
        ' For a code starting "CD", the level is C and the percentage reads as 0. Price4 is used
        ' only when it is higher than Price3.
        If Mid(PriceLvl, 1, 2) = "CD" And Pprice4 > Pprice3 Then
            NewdiscA = Pprice4
        End If
        ' Future prices apply only when requested with a pricing date and the product has a valid
        ' FutStartDT. An unparsable PricingDate falls back to Infoset's PbsDate.
        If FuturePricing And PricingDate > "" Then

            If IsDBNull(ps("FutStartDT").Value) = False Then

                If IsDate(ps.Fields("FutStartDT").Value) = True Then

                    FutureStart = If(IsDate(PricingDate), CDate(PricingDate), CDate(Infoset.Fields("PbsDate").Value))


                    ' The date must be on or after the future start and in the same calendar month
                    ' and year. A date in a later month keeps the current prices.
                    If FutureStart >= ps("FutStartDT").Value And Month(FutureStart) = Month(ps("FutStartDT").Value) And Year(FutureStart) = Year(ps("FutStartDT").Value) Then

                        If Val(ps.Fields("Future1").Value & "") > 0 Then Pprice1 = Val(ps.Fields("Future1").Value & "")
                        If Val(ps.Fields("Future2").Value & "") > 0 Then Pprice2 = Val(ps.Fields("Future2").Value & "")
                        If Val(ps.Fields("Future3").Value & "") > 0 Then Pprice3 = Val(ps.Fields("Future3").Value & "")
                        If Val(ps.Fields("Future4").Value & "") > 0 Then Pprice4 = Val(ps.Fields("Future4").Value & "")
                        If Val(ps.Fields("Future5").Value & "") > 0 Then Pprice5 = Val(ps.Fields("Future5").Value & "")
                        If Val(ps.Fields("Future6").Value & "") > 0 Then Pprice6 = Val(ps.Fields("Future6").Value & "")
                        If Val(ps.Fields("FutCost").Value & "") > 0 Then NewCost = Val(ps.Fields("FutCost").Value & "")

                        ' Only future values above zero replace the current ones. Codes outside
                        ' B..F, including A, digits and cost codes, take Future1 as their base.
                        If Not (tempPriceLevel >= "B" And tempPriceLevel <= "F") And Val(ps.Fields("Future1").Value & "") > 0 Then NewdiscA = Val(ps.Fields("Future1").Value & "")

                        If tempPriceLevel = "A" And Val(ps.Fields("Future1").Value & "") > 0 Then NewdiscA = Val(ps.Fields("Future1").Value & "")
                        If tempPriceLevel = "B" And Val(ps.Fields("Future2").Value & "") > 0 Then NewdiscA = Val(ps.Fields("Future2").Value & "")
                        If tempPriceLevel = "C" And Val(ps.Fields("Future3").Value & "") > 0 Then NewdiscA = Val(ps.Fields("Future3").Value & "")
                        If tempPriceLevel = "D" And Val(ps.Fields("Future4").Value & "") > 0 Then NewdiscA = Val(ps.Fields("Future4").Value & "")
                        If tempPriceLevel = "E" And Val(ps.Fields("Future5").Value & "") > 0 Then NewdiscA = Val(ps.Fields("Future5").Value & "")
                        If tempPriceLevel = "F" And Val(ps.Fields("Future6").Value & "") > 0 Then NewdiscA = Val(ps.Fields("Future6").Value & "")

                    End If
                End If
            End If
        End If

        stopWatch.Stop()

        ' Fixed-price products ignore the discount percentage and the cost markups. Price1 is
        ' used, or Price2 when Infoset's PriceLvl2 is set.
        If ps.Fields("Fixprice").Value = True And custset.Fields("OverRideF8").Value = False Then
            CRefPrice = Pprice1
            If Infoset.Fields("PriceLvl2").Value = False Then
                CRefPrice = CDbl(Pprice1)
                Cprice = CDbl(Pprice1)
            Else
                CRefPrice = CDbl(Pprice2)
                Cprice = CDbl(Pprice2)
            End If

            If tempPriceLevel = "A" Then Cprice = CDbl(Pprice1)
            If tempPriceLevel = "B" Then Cprice = CDbl(Pprice2)


            ' Levels A and B always pick their own column. C to F do so only when the business
            ' setting allows it; otherwise they keep the Price1/Price2 default.
            If businfoset.Fields("FixedPriceUsePriceLvl").Value = True Then
                If tempPriceLevel = "C" Then Cprice = CDbl(Pprice3)
                If tempPriceLevel = "D" Then Cprice = CDbl(Pprice4)
                If tempPriceLevel = "E" Then Cprice = CDbl(Pprice5)
                If tempPriceLevel = "F" Then Cprice = CDbl(Pprice6)

            End If

            If tempPriceLevel >= "A" And tempPriceLevel <= "F" Then
                CustomerPLvl = tempPriceLevel
                ctemp = ""
                CustomerDisc = tempPriceLevel
            Else
                CustomerPLvl = ""
                ctemp = ""
                CustomerDisc = ""
            End If
        Else
            ' Level letters after F (such as X, V, L, M) and the PrntRetail flag make the
            ' reference price Price1. It becomes Price2 under RefpriceB when the customer's own
            ' level is not A.
            If Infoset.Fields("PrntRetail").Value = True Or tempPriceLevel > "F" Then

                CRefPrice = CDbl(Pprice1)

                If pbsinfoset.Fields("RefpriceB").Value = True And Not Left("" & custset.Fields("PriceLvl").Value, 1) = "A" Then
                    CRefPrice = CDbl(Pprice2)
                End If
            Else
                CRefPrice = CDbl(NewdiscA)

            End If

            ' For example, level B with Price2 = 20 and code "B10" gives 20 * 90 / 100 = 18. The
            ' cost-based levels below replace this value.
            Cprice = NewdiscA * (100 - tempPercent) / 100
            If tempPriceLevel = "X" Then

                ' X marks up cost. The current cost is used unless it is below LastCost and
                ' CurrentCostAsBase is off. With cost 10 and "X20", the price is 12.
                If NewCost >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                    Cprice = NewCost * (100 + tempPercent) / 100
                Else
                    Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + tempPercent) / 100
                End If


                ' Under BaseCost, the markup is always on current cost, and Price4 caps it. With
                ' cost 10, "X20" and Price4 = 11, the price drops from 12 to 11. A zero result
                ' also falls back to Price4.
                If Infoset.Fields("BaseCost").Value = True Then
                    Cprice = NewCost * (100 + tempPercent) / 100
                    If Pprice4 < Cprice Or Pprice5 < Cprice Or Cprice = 0 Then
                        Cprice = Pprice4
                    End If

                End If
                ctemp = ""
            End If

            ' V marks up AveCost, and L and M mark up LastCost, by the same percentage.
            If tempPriceLevel = "V" Then
                Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + tempPercent) / 100
                ctemp = ""
            End If
            If tempPriceLevel = "L" Or tempPriceLevel = "M" Then
                Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + tempPercent) / 100
                ctemp = ""
            End If
            ' When prices include GST, only the cost-based levels have tax added (level prices are
            ' taken as already tax-inclusive), and only for customers not flagged GSTExempt.
            If pbsinfoset.Fields("GSTIncPrice").Value = True Then

                If Trim(UCase(custset.Fields("GSTExempt").Value)) = False Then
                    If tempPriceLevel = "X" Or tempPriceLevel = "V" Or tempPriceLevel = "L" Or tempPriceLevel = "M" Then
                        Dim nn As Double
                        nn = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                        Cprice *= (100 + nn) / 100

                    End If
                End If
            End If


        End If
        ' basePrice keeps the price before any quantity break, rounded to cents.
        basePrice = Rounding(Cprice, 0.01)


        If Infoset.Fields("QtyPrice").Value = True Then
            Dim copying As Double
            Dim idx As Integer

            Dim nprice As Double
            QtyPriceStatus = ""
            QtyPriceStatus = "0"
            nprice = Cprice
            ' Each quantity tier with a break of at least 1 is appended to QtyPriceList in tier
            ' order, reusing the same Price1..6 columns as the price levels.
            If Val(ps.Fields("pqty1").Value & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(ps.Fields("pqty1").Value & ""), Pprice1, QtyPriceStatus))
            If Val(ps.Fields("pqty2").Value & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(ps.Fields("pqty2").Value & ""), Pprice2, QtyPriceStatus))
            If Val(ps.Fields("pqty3").Value & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(ps.Fields("pqty3").Value & ""), Pprice3, QtyPriceStatus))
            If Val(ps.Fields("pqty4").Value & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(ps.Fields("pqty4").Value & ""), Pprice4, QtyPriceStatus))
            If Val(ps.Fields("pqty5").Value & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(ps.Fields("pqty5").Value & ""), Pprice5, QtyPriceStatus))
            If Val(ps.Fields("pqty6").Value & "") >= 1 Then QtyPriceList.Insert(QtyPriceList.Count, New qpList(Val(ps.Fields("pqty6").Value & ""), Pprice6, QtyPriceStatus))
            ' This text is appended to whatever QtyPriceLevels already holds, as "qty:price," with
            ' four decimals. It is not reset here.
            If Val(ps.Fields("pqty1").Value & "") >= 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty1").Value & "")) & ":" & Format(Pprice1, "f4") & ","
            If Val(ps.Fields("pqty2").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty2").Value & "")) & ":" & Format(Pprice2, "f4") & ","
            If Val(ps.Fields("pqty3").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty3").Value & "")) & ":" & Format(Pprice3, "f4") & ","
            If Val(ps.Fields("pqty4").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty4").Value & "")) & ":" & Format(Pprice4, "f4") & ","
            If Val(ps.Fields("pqty5").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty5").Value & "")) & ":" & Format(Pprice5, "f4") & ","
            If Val(ps.Fields("pqty6").Value & "") > 1 Then QtyPriceLevels = QtyPriceLevels & Trim(Val(ps.Fields("pqty6").Value & "")) & ":" & Format(Pprice6, "f4") & ","
            Dim finprice As Double
            finprice = nprice
            ' Later tiers overwrite earlier ones, so the last tier whose break the quantity
            ' reaches wins. With breaks 10 and 50 at 9 and 8, a quantity of 60 gives 8. A break
            ' left at 0 never matches.
            If PricingQty >= Val(ps.Fields("pqty1").Value & "") And Val(ps.Fields("PQty1").Value & "") >= 0.01 Then finprice = Pprice1
            If PricingQty >= Val(ps.Fields("pqty2").Value & "") And Val(ps.Fields("PQty2").Value & "") >= 0.01 Then finprice = Pprice2
            If PricingQty >= Val(ps.Fields("pqty3").Value & "") And Val(ps.Fields("pqty3").Value & "") >= 0.01 Then finprice = Pprice3
            If PricingQty >= Val(ps.Fields("pqty4").Value & "") And Val(ps.Fields("pqty4").Value & "") >= 0.01 Then finprice = Pprice4
            If PricingQty >= Val(ps.Fields("pqty5").Value & "") And Val(ps.Fields("pqty5").Value & "") >= 0.01 Then finprice = Pprice5
            If PricingQty >= Val(ps.Fields("pqty6").Value & "") And Val(ps.Fields("pqty6").Value & "") >= 0.01 Then finprice = Pprice6
            ' A tier price replaces the computed price only if it is positive and lower, so
            ' quantity breaks can never raise a price.
            If finprice > 0 And finprice < Cprice Then Cprice = finprice

        End If
        ' These assignments come after the fixed-price branch's and so determine what callers see.
        CustomerDisc = ctemp
        CustomerPLvl = PriceLvl
        ' When PriceDecimal is on, the price is returned unrounded, with full precision, for
        ' example from a percentage discount.
        If pbsinfoset.Fields("PriceDecimal").Value = False Then


            Cprice = Rounding(Cprice, 0.01)

        End If

        stopWatch.Stop()

        Return Cprice

    End Function

End Class
