' Works out one item's selling price for one customer from a price-level code such as "B10", whose
' first character picks a price tier or a cost basis and whose number is a percentage. Tier prices
' and costs come from the item record ps. For any date from FutStartDT to the end of that month,
' positive future prices and cost replace them. Fixed-price items bypass the percentage. Other
' items get a percentage discount off the tier price or a markup on cost, with tax added for
' cost-based types. Class members CRefPrice, CustomerDisc and PriceLevel3 are set as side effects.
Option Strict Off

Partial Friend Class RennezaData

    Private Function CalcPrice_MethB(ByVal PriceLvl As String, ByVal Cprice As Double, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal businfoset As DAO.Recordset, ByVal PricingQty As Single, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double
        Dim tSW As New Stopwatch
        tSW.Start()
        Dim DiscountCode As String = ""
        Dim RefPrice As Double
        Dim Price1 As Double
        Dim Price2 As Double
        Dim Price3 As Double
        Dim Price4 As Double
        Dim Price5 As Double
        Dim Price6 As Double
        Dim AveCost As Double
        Dim CalcPrice As Double
        Dim PriceComment As String
        Dim PriceLevel3 As String
        Dim DispPackMultipliers As ArrayList
        ' Appending "" before Val turns a null field into 0 rather than an error.
        Price1 = Val(ps.Fields("Price1").Value & "")
        Price2 = Val(ps.Fields("Price2").Value & "")
        Price3 = Val(ps.Fields("Price3").Value & "")
        Price4 = Val(ps.Fields("Price4").Value & "")
        Price5 = Val(ps.Fields("Price5").Value & "")
        Price6 = Val(ps.Fields("Price6").Value & "")
        AveCost = Val(ps.Fields("CurrCost").Value & "")

        '-------setup variables for calcpriceB
        Dim PTYPE As String
        Dim PLVL As Double

        CalcPrice = 0
        PriceComment = ""
        DispPackMultipliers = New ArrayList
        PriceLevel3 = ""
        DispPackMultipliers.Clear()
        Cprice = 0


        'in new pricing lvl stricture price lvl is in 1 position new price lvl
        PTYPE = Mid(PriceLvl, 1, 1)
        PLVL = Val(Mid(PriceLvl, 2, 6))

        'in new pricing lvl stricture price lvl is in 1 and 2 position-- cd has been added
        If Val(Mid(PriceLvl, 1, 1)) > 0 Then
            PLVL = Val(Mid(PriceLvl, 1, 6))
            DiscountCode = Trim(Mid(PriceLvl, 1, 6))
        End If

        RefPrice = Val(ps.Fields("Price1").Value & "")
        PTYPE = UCase(PTYPE)
        Select Case PTYPE
            Case "A"
                RefPrice = Price1
            Case "B"
                RefPrice = Price2
            Case "C"
                RefPrice = Price3
            Case "D"
                RefPrice = Price4
            Case "E"
                RefPrice = Price5
            Case "F"
                RefPrice = Price6
        End Select
        ' A "CD" level uses Price4 whenever it exceeds Price3, overriding the "C" tier choice just
        ' made.
        If (Mid(PriceLvl, 1, 2) = "CD") And Price4 > Price3 Then
            RefPrice = Price4
        End If
        ' A non-empty PricingDate is needed; it must parse as a date or CDate throws.
        If FuturePricing And PricingDate > "" Then
            If Not IsDBNull(ps.Fields("FutStartDT").Value) AndAlso IsDate(ps.Fields("FutStartDT").Value) Then
                Dim PDate As Date = CDate(PricingDate)
                ' Future prices count only from the start date to the end of that calendar month.
                ' With a start on the 10th, the 20th of the same month qualifies, while the 5th or
                ' any day of the next month does not.
                If PDate >= ps.Fields("FutStartDT").Value And Month(PDate) = Month(CDate(ps.Fields("FutStartDT").Value)) And Year(PDate) = Year(CDate(ps.Fields("FutStartDT").Value)) Then
                    If Val(ps.Fields("Future1").Value & "") > 0 Then
                        Price1 = Val(ps.Fields("Future1").Value & "")
                    End If
                    If Val(ps.Fields("Future2").Value & "") > 0 Then
                        Price2 = Val(ps.Fields("Future2").Value & "")
                    End If
                    If Val(ps.Fields("Future3").Value & "") > 0 Then
                        Price3 = Val(ps.Fields("Future3").Value & "")
                    End If
                    If Val(ps.Fields("Future4").Value & "") > 0 Then
                        Price4 = Val(ps.Fields("Future4").Value & "")
                    End If
                    If Val(ps.Fields("Future5").Value & "") > 0 Then
                        Price5 = Val(ps.Fields("Future5").Value & "")
                    End If
                    If Val(ps.Fields("Future6").Value & "") > 0 Then
                        Price6 = Val(ps.Fields("Future6").Value & "")
                    End If
                    If Val(ps.Fields("FutCost").Value & "") > 0 Then
                        AveCost = Val(ps.Fields("FutCost").Value & "")
                    End If
                    ' Future1 is the reference for types outside A to F. A positive future price
                    ' for the customer's own tier replaces the reference.
                    If (PTYPE < "A" Or PTYPE > "F") And Val(ps.Fields("Future1").Value & "") > 0 Then
                        RefPrice = Val(ps.Fields("Future1").Value & "")
                    End If
                    If PTYPE = "A" And Val(ps.Fields("Future1").Value & "") > 0 Then
                        RefPrice = Val(ps.Fields("Future1").Value & "")
                    End If
                    If PTYPE = "B" And Val(ps.Fields("Future2").Value & "") > 0 Then
                        RefPrice = Val(ps.Fields("Future2").Value & "")
                    End If
                    If PTYPE = "C" And Val(ps.Fields("Future3").Value & "") > 0 Then
                        RefPrice = Val(ps.Fields("Future3").Value & "")
                    End If
                    If PTYPE = "D" And Val(ps.Fields("Future4").Value & "") > 0 Then
                        RefPrice = Val(ps.Fields("Future4").Value & "")
                    End If
                    If PTYPE = "E" And Val(ps.Fields("Future5").Value & "") > 0 Then
                        RefPrice = Val(ps.Fields("Future5").Value & "")
                    End If
                    If PTYPE = "F" And Val(ps.Fields("Future6").Value & "") > 0 Then
                        RefPrice = Val(ps.Fields("Future6").Value & "")
                    End If
                    ' Repeated so that the "CD" comparison uses the future Price3 and Price4 when
                    ' those replaced the current ones.
                    If (Mid(PriceLvl, 1, 2) = "CD") And Price4 > Price3 Then
                        RefPrice = Price4
                    End If
                End If
            End If
        End If

        tSW.Stop()


        ' For fixed-price items PLVL is ignored. The price is Price1, or Price2 when PriceLvl2 is
        ' set, and A and B customers always get their own tier.
        If ps.Fields("Fixprice").Value = True And custset.Fields("OverRideF8").Value = False Then
            CRefPrice = Price1
            If Infoset.Fields("PriceLvl2").Value = False Then
                CRefPrice = Price1
                Cprice = Price1
            Else
                CRefPrice = Price2
                Cprice = Price2
            End If

            If PTYPE = "A" Then
                Cprice = Price1
            End If
            If PTYPE = "B" Then
                Cprice = Price2
            End If
            ' Only with this business setting do tiers C to F get their own fixed price instead of
            ' the Price1/Price2 default.
            If businfoset.Fields("FixedPriceUsePriceLvl").Value = True Then
                If PTYPE = "C" Then
                    Cprice = Price3
                End If
                If PTYPE = "D" Then
                    Cprice = Price4
                End If
                If PTYPE = "E" Then
                    Cprice = Price5
                End If
                If PTYPE = "F" Then
                    Cprice = Price6
                End If
            End If
            If PTYPE >= "A" And PTYPE <= "F" Then
                PriceLevel3 = PTYPE
                DiscountCode = ""
                CustomerDisc = PTYPE
            Else
                PriceLevel3 = ""
                DiscountCode = ""
                CustomerDisc = ""
            End If


        Else


            ' Letters after "F" (X, V, L, M and others) and retail printing show Price1 as the
            ' reference, or Price2 when RefpriceB is set and the customer's stored level does not
            ' start with "A".
            If Infoset.Fields("PrntRetail").Value = True Or PTYPE > "F" Then
                CRefPrice = Price1

                If pbsinfoset.Fields("RefpriceB").Value = True And Not Left(custset.Fields("PriceLvl").Value & "", 1) = "A" Then
                    CRefPrice = Price2
                End If
            Else

                CRefPrice = RefPrice
            End If
            ' Discount off the reference price; "B10" with Price2 = 50 gives 50 × 90 / 100 = 45.
            ' Cost-based types replace this below.
            Cprice = RefPrice * (100 - PLVL) / 100
            If PTYPE = "X" Then
                ' X is a markup on the higher of AveCost and LastCost, or on AveCost alone when
                ' CurrentCostAsBase is set. With AveCost 8, LastCost 10 and "X25": 10 × 125 / 100
                ' = 12.5.
                If AveCost >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                    Cprice = AveCost * (100 + PLVL) / 100
                Else
                    Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + PLVL) / 100
                End If
                ' With BaseCost set, the markup is on AveCost. Price4 is used instead when Price4
                ' or Price5 is below that result, or when the result is zero.
                If Infoset.Fields("BaseCost").Value = True Then
                    Cprice = AveCost * (100 + PLVL) / 100
                    If Price4 < Cprice Or Price5 < Cprice Or Cprice = 0 Then
                        Cprice = Price4
                    End If
                End If
                DiscountCode = ""
            End If
            If PTYPE = "V" Then
                ' V reads the AveCost field directly, not the CurrCost or future-cost value held
                ' in the AveCost variable.
                Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + PLVL) / 100
                DiscountCode = ""
            End If
            If PTYPE = "L" Or PTYPE = "M" Then
                Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + PLVL) / 100
                DiscountCode = ""
            End If
            If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                ' The GSTExempt text must convert with CBool ("TRUE", "FALSE" or a number), or
                ' this line throws.
                If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) Then
                    If PTYPE = "X" Or PTYPE = "V" Or PTYPE = "L" Or PTYPE = "M" Then
                        ' Tax is added only to cost-based prices.
                        Dim TaxPerc As Double = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                        Cprice *= (100 + TaxPerc) / 100
                    End If
                End If
            End If
        End If

        CalcPrice = Rounding(Cprice, 0.01)

        ' In the fixed-price branch DiscountCode is empty, so CustomerDisc ends up empty and
        ' PriceLevel3 ends up as the raw level code.
        CustomerDisc = DiscountCode
        PriceLevel3 = PriceLvl

        ' Rounding to 0.01 happens only when PriceDecimal is off; otherwise the unrounded result
        ' is returned.
        If pbsinfoset.Fields("PriceDecimal").Value = False Then
            Cprice = Rounding(Cprice, 0.01)
        End If

        tSW.Stop()
        CalcPrice_MethB = Cprice
    End Function
End Class
