' Computes a unit sell price for one stock item from its price record ps, a customer price-level
' code and option flags held in the other recordsets. The code's first character either picks a
' list column (A to F mean Price1 to Price6) or a cost basis (X, V, L, M), and the characters
' after it are a percentage; a leading digit makes the whole code a percentage off Price1. Future
' prices replace current ones when a pricing date falls on or after FutStartDT in that same month
' and year. Fixed-price items skip percentages unless the customer overrides them. The method also
' assigns the class members CRefPrice and CustomerDisc.
Imports System
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Web.Security
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext
Imports System.Collections
Imports System.Web.Mail
Imports System.Diagnostics
Imports Microsoft.Office.Interop.Access.Dao

Partial Class RennezaData12
#Region " CalcPrice_MethB - Calculates the Price based on how the Price is calculated/ Fixed Price/ RefPrice/CustomerGroup/SaleAs "

    Private Function CalcPrice_MethB(ByVal PriceLvl As String, ByVal Cprice As Double, ByVal Infoset As Recordset, ByVal ps As Recordset, ByVal custset As Recordset,
    ByVal pbsinfoset As Recordset, ByVal businfoset As Recordset, ByVal PricingQty As Single, Optional ByVal PricingDate As String = "",
    Optional ByVal FuturePricing As Boolean = False) As Double

        Dim already As Double
        Dim Extradisc As String
        Dim price1 As Double
        Dim price2 As Double
        Dim price3 As Double
        Dim price4 As Double
        Dim price5 As Double
        Dim price6 As Double
        Dim price7 As Double
        Dim CCost As Double
        Dim Tstring As String
        Dim existingcreditprices As String
        Dim stp As Stopwatch = New Stopwatch
        stp.Start()

        Extradisc = ""
        ' price2 to price7 hold columns Price1 to Price6, one place off, while price1 becomes the
        ' chosen working price; appending "" before Val turns a null field into 0.
        price2 = Val(ps.Fields("Price1").Value & "")
        price3 = Val(ps.Fields("Price2").Value & "")
        price4 = Val(ps.Fields("Price3").Value & "")
        price5 = Val(ps.Fields("Price4").Value & "")
        price6 = Val(ps.Fields("Price5").Value & "")
        price7 = Val(ps.Fields("Price6").Value & "")
        CCost = Val(ps.Fields("CurrCost").Value & "")

        already = 0
        existingcreditprices = ""
        Dim descrlist As New ArrayList
        Tstring = ""
        descrlist.Clear()
        ' The incoming Cprice is passed ByVal and is discarded, so the caller's value never
        ' affects the result.
        Cprice = 0
        Dim pricelvl02 As String
        Dim Tempdisc As Double

        pricelvl02 = Mid(PriceLvl, 1, 1)
        ' For "B10", Mid from position 2 gives "10", a 10 percent figure.
        Tempdisc = Val(Mid(PriceLvl, 2, 6))
        ' A code starting with a digit, such as "15", is a pure discount: Tempdisc becomes 15, and
        ' pricelvl02 "1" matches no letter, so price1 stays Price1.
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            Tempdisc = Val(Mid(PriceLvl, 1, 6))
            Extradisc = Trim(Mid(PriceLvl, 1, 6))
        End If

        price1 = Val(ps.Fields("Price1").Value & "")
        pricelvl02 = UCase(pricelvl02)
        If pricelvl02 = "A" Then
            price1 = price2
        End If
        If pricelvl02 = "B" Then
            price1 = price3
        End If
        If pricelvl02 = "C" Then
            price1 = price4
        End If
        If pricelvl02 = "D" Then
            price1 = price5
        End If
        If pricelvl02 = "E" Then
            price1 = price6
        End If
        If pricelvl02 = "F" Then
            price1 = price7
        End If

        ' "CD" takes the higher of Price3 and Price4. This test is case-sensitive, unlike the
        ' uppercased letter checks, so "cd" acts as plain C.
        If Mid(PriceLvl, 1, 2) = "CD" And price5 > price4 Then
            price1 = price5
        End If

        If FuturePricing = True And PricingDate > "" Then
            If Not IsDBNull(ps.Fields("FutStartDT").Value) Then
                If IsDate(ps.Fields("FutStartDT").Value) Then
                    Dim PDate1 As Date = PricingDate
                    ' With FutStartDT on 10 March, a pricing date of 20 March uses future prices,
                    ' but 5 April or 5 March does not; only positive Future values replace current
                    ' ones.
                    If PDate1 >= ps.Fields("FutStartDT").Value And
                        Month(PDate1) = Month(ps.Fields("FutStartDT").Value) And Year(PDate1) = Year(ps.Fields("FutStartDT").Value) Then

                        If Val(ps.Fields("Future1").Value & "") > 0 Then price2 = Val(ps.Fields("Future1").Value & "")
                        If Val(ps.Fields("Future2").Value & "") > 0 Then price3 = Val(ps.Fields("Future2").Value & "")
                        If Val(ps.Fields("Future3").Value & "") > 0 Then price4 = Val(ps.Fields("Future3").Value & "")
                        If Val(ps.Fields("Future4").Value & "") > 0 Then price5 = Val(ps.Fields("Future4").Value & "")
                        If Val(ps.Fields("Future5").Value & "") > 0 Then price6 = Val(ps.Fields("Future5").Value & "")
                        If Val(ps.Fields("Future6").Value & "") > 0 Then price7 = Val(ps.Fields("Future6").Value & "")
                        If Val(ps.Fields("FutCost").Value & "") > 0 Then CCost = Val(ps.Fields("FutCost").Value & "")

                        ' Codes outside A to F (digits, X, V, L, M) take Future1 as their working
                        ' price.
                        If (pricelvl02 < "A" Or pricelvl02 > "F") And Val(ps.Fields("Future1").Value & "") > 0 Then price1 = Val(ps.Fields("Future1").Value & "")
                        If pricelvl02 = "A" And Val(ps.Fields("Future1").Value & "") > 0 Then price1 = Val(ps.Fields("Future1").Value & "")
                        If pricelvl02 = "B" And Val(ps.Fields("Future2").Value & "") > 0 Then price1 = Val(ps.Fields("Future2").Value & "")
                        If pricelvl02 = "C" And Val(ps.Fields("Future3").Value & "") > 0 Then price1 = Val(ps.Fields("Future3").Value & "")
                        If pricelvl02 = "D" And Val(ps.Fields("Future4").Value & "") > 0 Then price1 = Val(ps.Fields("Future4").Value & "")
                        If pricelvl02 = "E" And Val(ps.Fields("Future5").Value & "") > 0 Then price1 = Val(ps.Fields("Future5").Value & "")
                        If pricelvl02 = "F" And Val(ps.Fields("Future6").Value & "") > 0 Then price1 = Val(ps.Fields("Future6").Value & "")
                        ' The CD rule is applied again because price4 and price5 may now hold
                        ' future values.
                        If Mid(PriceLvl, 1, 2) = "CD" And price5 > price4 Then price1 = price5

                    End If
                End If
            End If
        End If


        stp.Stop()

        ' Fixed pricing applies only when the item is flagged fixed and the customer's OverRideF8
        ' is off; Tempdisc is never applied in this branch.
        If ps.Fields("Fixprice").Value = True And custset.Fields("OverRideF8").Value = False Then    'Fixed Pricing
            CRefPrice = price2

            ' The default and reference price is Price1, or Price2 when PriceLvl2 is set.
            If Infoset.Fields("PriceLvl2").Value = False Then
                CRefPrice = price2
                Cprice = price2
            Else
                CRefPrice = price3
                Cprice = price3
            End If

            If pricelvl02 = "A" Then
                Cprice = price2
            End If
            If pricelvl02 = "B" Then
                Cprice = price3
            End If

            ' Levels A and B are always honoured for fixed items, but C to F only when
            ' FixedPriceUsePriceLvl is set; otherwise they keep the default.
            If businfoset.Fields("FixedPriceUsePriceLvl").Value = True Then
                If pricelvl02 = "C" Then
                    Cprice = price4
                End If
                If pricelvl02 = "D" Then
                    Cprice = price5
                End If
                If pricelvl02 = "E" Then
                    Cprice = price6
                End If
                If pricelvl02 = "F" Then
                    Cprice = price7
                End If
            End If
            If pricelvl02 >= "A" And pricelvl02 <= "F" Then
                Tstring = pricelvl02
                Extradisc = ""
                CustomerDisc = pricelvl02
            Else
                Tstring = ""
                Extradisc = ""
                CustomerDisc = ""
            End If
        Else
            ' Letters after F, such as X, V, L and M, show the retail Price1 as reference.
            ' Digit-led codes sort before "A", so they fall to the else branch and use price1.
            If Infoset.Fields("PrntRetail").Value = True Or pricelvl02 > "F" Then
                CRefPrice = price2
                ' RefpriceB shows Price2 instead, unless the customer's stored level begins with
                ' A.
                If pbsinfoset.Fields("RefpriceB").Value = True And Not Left(custset.Fields("PriceLvl").Value & "", 1) = "A" Then
                    CRefPrice = price3
                End If
            Else
                CRefPrice = price1
            End If
            ' "B10" with Price2 of 50 gives 50 * 90 / 100 = 45. Cost-based letters overwrite this
            ' below.
            Cprice = price1 * (100 - Tempdisc) / 100

            If pricelvl02 = "X" Then
                ' X marks up the larger of current and last cost, unless CurrentCostAsBase forces
                ' current cost: "X20" on a cost of 10 gives 12.
                If CCost >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                    Cprice = CCost * (100 + Tempdisc) / 100
                Else
                    Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + Tempdisc) / 100
                End If

                If Infoset.Fields("BaseCost").Value = True Then
                    Cprice = CCost * (100 + Tempdisc) / 100
                    ' With BaseCost, a marked-up cost above Price4 or Price5, or a zero result,
                    ' falls back to Price4.
                    If price5 < Cprice Or price6 < Cprice Or Cprice = 0 Then Cprice = price5
                End If
                Extradisc = ""
            End If

            If pricelvl02 = "V" Then
                Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + Tempdisc) / 100
                Extradisc = ""
            End If

            If pricelvl02 = "L" Or pricelvl02 = "M" Then
                Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + Tempdisc) / 100
                Extradisc = ""
            End If

            If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                ' CBool on the field's text accepts "TRUE", "FALSE" or numeric strings; other text
                ' raises an error.
                If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) Then
                    ' Tax is added only to cost-based prices: a TaxPC result of 15 turns 12 into
                    ' 12 * 115 / 100 = 13.8.
                    If pricelvl02 = "X" Or pricelvl02 = "V" Or pricelvl02 = "L" Or pricelvl02 = "M" Then
                        Dim Taxp2 As Double
                        Taxp2 = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                        Cprice = Cprice * (100 + Taxp2) / 100
                    End If
                End If
            End If
        End If
        already = Rounding(Cprice, 0.01)

        ' CustomerDisc ends as the discount text of a digit-led code and is empty for every other
        ' code, overwriting the letter set in the fixed branch.
        CustomerDisc = Extradisc
        Tstring = PriceLvl
        ' Unless decimal pricing is enabled, the result is rounded to a step of 0.01 by Rounding.
        If pbsinfoset.Fields("PriceDecimal").Value = False Then
            Cprice = Rounding(Cprice, 0.01)
        End If

        stp.Stop()

        Return Cprice

    End Function
#End Region
End Class
