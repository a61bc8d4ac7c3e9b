' Works out the selling price of one stock item for one customer and records side results in
' class-level fields. SpecPrice starts from the price the caller passes in and applies matching
' customer special-price rows. Group rows are applied first, then part rows, so a matching part
' row overrides a group row. It then derives a reference price and lets a dated stock promotion
' undercut the result. Along with the returned price it sets CRefPrice, CustomerDisc, specialPrice
' and promoLine, which the caller reads afterwards.
Imports System.Data.OleDb
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Partial Class RennezaData12
    ''' <summary>
    ''' Cprice is the caller's default price and comes back unchanged when no rule applies. ps is
    ''' the stock item, custset the customer, custprceset that customer's special-price rows, and
    ''' Infoset and pbsinfoset hold settings flags. CQty is the ordered quantity, checked against
    ''' each row's quantity break.
    ''' </summary>
    Private Function SpecPrice(ByVal PriceLvl As String, ByVal Cprice As String, _
                           ByVal Infoset As Microsoft.Office.Interop.Access.Dao.Recordset, _
                           ByVal ps As Microsoft.Office.Interop.Access.Dao.Recordset, _
                           ByVal custset As Microsoft.Office.Interop.Access.Dao.Recordset, _
                           ByVal pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset, _
                           ByVal custprceset As Microsoft.Office.Interop.Access.Dao.Recordset, ByVal CQty As Integer) As Double
        ' Holds the discount reported through CustomerDisc: the percentage for a discount rule, 0
        ' for a fixed price, or empty for cost-based prices and promotions.
        Dim discText As String = ""
        Dim spStart, spEnd As Date
        Dim skipIt As Boolean
        Dim RefPriceDisc As String = ""
        ' A fixed-price item returns at once, so none of CustomerDisc, CRefPrice, specialPrice or
        ' promoLine is written on this path.
        If ps.Fields("Fixprice").Value = True Then Return Cprice
        Dim spPrice, CustDisc As Double
        ' Defaults to the customer's own price level letter; a matched Disc rule replaces it, and
        ' the promotion step below still uses it when no rule matched.
        Dim price1LVL As String = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)
        Dim PriceGrp As String
        ' The key that group rules are matched on comes from the item's PriceLvl field, its
        ' preferred supplier, or its group code, depending on which settings flags are on.
        If Infoset.Fields("PriceLvl").Value = True Then
            PriceGrp = Trim(ps.Fields("PriceLvl").Value & "")
        Else
            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                PriceGrp = Trim(ps.Fields("PrefSupp").Value & "")
            Else
                PriceGrp = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If
        Dim PriceSubGrp As String = Trim(ps.Fields("SubGroup").Value & "")

        Dim custdate As Date

        spPrice = 0
        skipIt = False
        ' Rule validity and the promotion window are both judged against this settings date, not
        ' the current clock.
        custdate = Infoset.Fields("pbsdate").Value
        ' Both passes walk every row, and a later matching row overwrites the result of an earlier
        ' one, so row order decides ties among rules of the same kind.
        If custprceset.RecordCount > 0 Then
            custprceset.MoveFirst()
            While Not custprceset.EOF
                skipIt = False
                ' A row is skipped when its end date is before the pricing date or its start date
                ' is after it; a row with a blank date has no limit on that side.
                If IsDate(custprceset.Fields("EndDate").Value) = True Then
                    spEnd = custprceset.Fields("EndDate").Value
                    If DateDiff("d", custdate, spEnd) < 0 Then
                        skipIt = True
                    End If
                End If
                If IsDate(custprceset.Fields("StartDate").Value) = True Then
                    spStart = custprceset.Fields("StartDate").Value
                    If DateDiff("d", custdate, spStart) > 0 Then
                        skipIt = True
                    End If
                End If

                If skipIt = False Then
                    ' A quantity break of 1 or less, or a blank one (Val gives 0), always passes;
                    ' otherwise the ordered quantity must reach it.
                    If CQty >= Val(custprceset.Fields("QtyPrice").Value & "") Or _
                        Val(custprceset.Fields("QtyPrice").Value & "") <= 1 Then
                        ' Group discount rule: the group must match, and the subgroup must be
                        ' blank on the rule or match the item's subgroup.
                        If Trim(custprceset.Fields("Group").Value & "") > "" And _
                        Trim(custprceset.Fields("Disc").Value & "") > "" And _
                            Trim(custprceset.Fields("Group").Value & "") = Trim(PriceGrp) AndAlso _
                            (Trim(custprceset.Fields("SubGroup").Value & "") = "" Or _
                            Trim(custprceset.Fields("SubGroup").Value & "") = Trim(PriceSubGrp)) Then
                            ' Disc is a level letter plus a percent, e.g. "B10" gives level B and
                            ' 10%. If it starts with a nonzero digit, the whole text is the
                            ' percent, e.g. "15" gives 15% on Price1.
                            spPrice = Val(ps.Fields("Price1").Value & "")
                            price1LVL = Mid(custprceset.Fields("Disc").Value & "", 1, 1)
                            CustDisc = Val(Mid(custprceset.Fields("Disc").Value & "", 2, 5))
                            If Val(Mid(custprceset.Fields("Disc").Value & "", 1, 1)) > 0 Then
                                CustDisc = Val(Mid(custprceset.Fields("Disc").Value & "", 1, 5))
                            End If
                            discText = CustDisc
                            RefPriceDisc = Trim(custprceset.Fields("RefPrice").Value & "")
                        End If
                        ' Group fixed-price rule; it only takes over when nothing was set yet or
                        ' its price is lower than the current spPrice. A later discount row in the
                        ' loop can still replace it.
                        If Trim(custprceset.Fields("Group").Value & "") > "" And _
                        Val(custprceset.Fields("GrpPrice").Value & "") > 0 And _
                                    Trim(custprceset.Fields("Group").Value & "") = PriceGrp AndAlso _
                                    (Trim(custprceset.Fields("SubGroup").Value & "") = "" Or _
                                    Trim(custprceset.Fields("SubGroup").Value & "") = PriceSubGrp) AndAlso _
                            (spPrice = 0 Or _
                            Val(custprceset.Fields("GrpPrice").Value & "") < spPrice) Then
                            spPrice = Val(custprceset.Fields("GrpPrice").Value & "")
                            price1LVL = ""
                            CustDisc = 0
                            discText = 0
                            RefPriceDisc = Trim(custprceset.Fields("RefPrice").Value & "")
                        End If
                    End If
                End If
                custprceset.MoveNext()
            End While
            ' Second pass over the same rows for rules tied to this exact part code; it runs after
            ' the group pass so part rules take precedence.
            custprceset.MoveFirst()
            While Not custprceset.EOF
                skipIt = False
                If IsDate(custprceset.Fields("EndDate").Value) = True Then
                    spEnd = custprceset.Fields("EndDate").Value
                    If DateDiff("d", custdate, spEnd) < 0 Then
                        skipIt = True
                    End If
                End If
                If IsDate(custprceset.Fields("StartDate").Value) = True Then
                    spStart = custprceset.Fields("StartDate").Value
                    If DateDiff("d", custdate, spStart) > 0 Then
                        skipIt = True
                    End If
                End If

                If skipIt = False Then
                    If CQty >= Val(custprceset.Fields("QtyPrice").Value & "") Or _
                                    Val(custprceset.Fields("QtyPrice").Value & "") <= 1 Then
                        If Trim(custprceset.Fields("Part").Value & "") > "" And _
                                    Trim(custprceset.Fields("Part").Value & "") = _
                                    Trim(ps.Fields("Part").Value & "") Then
                            If Trim(custprceset.Fields("Disc").Value & "") > "" Then
                                spPrice = Val(ps.Fields("Price1").Value & "")
                                price1LVL = Mid(custprceset.Fields("Disc").Value & "", 1, 1)
                                CustDisc = Val(Mid(custprceset.Fields("Disc").Value & "", 2, 5))
                                If Val(Mid(custprceset.Fields("Disc").Value & "", 1, 1)) > 0 Then
                                    CustDisc = Val(Mid(custprceset.Fields("Disc").Value & "", 1, 5))
                                End If
                                discText = CustDisc
                            End If

                            ' A positive fixed Price on the part row wins over a Disc on the same
                            ' row, since it runs second and clears the level and discount.
                            If Val(custprceset.Fields("Price").Value & "") > 0 Then
                                spPrice = Val(custprceset.Fields("Price").Value & "")
                                price1LVL = ""
                                CustDisc = 0
                                discText = 0
                            End If
                            ' Taken from every matching part row even when blank, so a part row
                            ' without RefPrice clears a reference price set by a group rule.
                            RefPriceDisc = Trim(custprceset.Fields("RefPrice").Value & "")

                        End If

                    End If
                End If
                custprceset.MoveNext()
            End While

            ' Nothing here runs unless some rule produced a positive price. A digit or blank level
            ' keeps spPrice as found, while A to F switch the base to that price column.
            If spPrice > 0 Then
                If price1LVL = "A" Then spPrice = Val(ps.Fields("Price1").Value & "")
                If price1LVL = "B" Then spPrice = Val(ps.Fields("Price2").Value & "")
                If price1LVL = "C" Then spPrice = Val(ps.Fields("Price3").Value & "")
                If price1LVL = "D" Then spPrice = Val(ps.Fields("Price4").Value & "")
                If price1LVL = "E" Then spPrice = Val(ps.Fields("Price5").Value & "")
                If price1LVL = "F" Then spPrice = Val(ps.Fields("Price6").Value & "")
                ' E.g. level B with Price2 = 20 and "B10" gives 20 * 90 / 100 = 18. A fixed price
                ' has CustDisc 0 and so passes through unchanged.
                Cprice = spPrice * (100 - CustDisc) / 100
                discText = CustDisc

                ' Level X prices as cost plus the percentage, using current cost when it is not
                ' below last cost or when the settings force current cost, and otherwise last
                ' cost.
                If price1LVL = "X" Then
                    If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or _
                    pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + CustDisc) / 100
                    Else
                        Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + CustDisc) / 100
                    End If
                    ' With BaseCost set, the markup is always on current cost and is capped at
                    ' Price4; Price4 is also used when the markup comes to 0.
                    If Infoset.Fields("BaseCost").Value = True Then
                        Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + CustDisc) / 100
                        If Val(ps.Fields("Price4").Value & "") < Cprice Or _
                        Cprice = 0 Then
                            Cprice = Val(ps.Fields("Price4").Value & "")
                        End If
                    End If

                    discText = ""
                End If
                ' V marks up average cost, while L and M mark up last cost; each cost-based level
                ' reports no discount text.
                If price1LVL = "V" Then
                    Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + CustDisc) / 100
                    discText = ""
                End If

                If price1LVL = "L" Or price1LVL = "M" Then
                    Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + CustDisc) / 100
                    discText = ""
                End If

                'get the gst exempt from the customer and incorporate if appropriate
                If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                    ' Only cost-based levels get tax added, since the price columns are taken as
                    ' already tax inclusive. The customer's GSTExempt value must convert through
                    ' CBool.
                    If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) AndAlso _
                        (price1LVL = "X" Or price1LVL = "V" Or price1LVL = "L" Or price1LVL = "M") Then
                        Dim taxpercent As Double = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                        Cprice = Cprice * ((100 + taxpercent) / 100)

                    End If
                End If
                ' Rounding to 0.01 is done by Rounding, which is only called when the settings do
                ' not allow extra price decimals.
                If pbsinfoset.Fields("PriceDecimal").Value = False Then
                    Cprice = Rounding(Cprice, 0.01)
                End If
                ' The reference price is the retail Price1, or Price2 when RefpriceB is on and the
                ' customer's level does not start with A.
                If Infoset.Fields("PrntRetail").Value = True Then
                    'determine whether print retail or price2, not both
                    CRefPrice = Val(ps.Fields("Price1").Value & "")
                    If pbsinfoset.Fields("RefpriceB").Value = True And _
                            Left(custset.Fields("PriceLvl").Value & "", 1) <> "A" Then
                        CRefPrice = Val(ps.Fields("Price2").Value & "")
                    End If
                Else
                    ' Without retail printing the reference is the base price before the discount,
                    ' e.g. 20 in the level B example above.
                    CRefPrice = spPrice
                End If
            End If
            ' Set whenever the customer has any special-price rows, even if none matched this
            ' item.
            specialPrice = True
        End If
        'now calculate refprice
        If RefPriceDisc > "" Then
            ' A numeric RefPrice is a literal reference price; otherwise its first character picks
            ' a base and the rest is a percentage.
            If Val(RefPriceDisc) > 0 Then
                CRefPrice = Val(RefPriceDisc)
            Else
                Dim adjPrice1 As Object
                Dim baseFld As Object
                baseFld = Mid(RefPriceDisc, 1, 1)
                adjPrice1 = Val(Mid(RefPriceDisc, 2, 5))
                ' P marks up the final price just worked out, e.g. Cprice 18 with "P10" gives
                ' 19.8.
                If baseFld = "P" Then
                    CRefPrice = (Cprice * (100 + adjPrice1)) / 100
                End If

                If baseFld = "X" Then
                    ' And binds tighter than Or here, so current cost is used when POS is on and
                    ' current cost is not below last cost, or whenever CurrentCostAsBase is on.
                    If pbsinfoset.Fields("POS").Value = True And (Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "")) Or _
                        pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        CRefPrice = (Val(ps.Fields("CurrCost").Value & "") * (100 + adjPrice1)) / 100
                    Else
                        CRefPrice = (Val(ps.Fields("LastCost").Value & "") * (100 + adjPrice1)) / 100
                    End If
                End If
                ' A to F take the percentage off that price column, e.g. Price1 = 50 with "A20"
                ' gives 40.
                If baseFld = "A" Then
                    CRefPrice = (Val(ps.Fields("Price1").Value & "") * (100 - adjPrice1)) / 100
                End If
                If baseFld = "B" Then
                    CRefPrice = (Val(ps.Fields("Price2").Value & "") * (100 - adjPrice1)) / 100
                End If
                If baseFld = "C" Then
                    CRefPrice = (Val(ps.Fields("Price3").Value & "") * (100 - adjPrice1)) / 100
                End If
                If baseFld = "D" Then
                    CRefPrice = (Val(ps.Fields("Price4").Value & "") * (100 - adjPrice1)) / 100
                End If
                If baseFld = "E" Then
                    CRefPrice = (Val(ps.Fields("Price5").Value & "") * (100 - adjPrice1)) / 100
                End If
                If baseFld = "F" Then
                    CRefPrice = (Val(ps.Fields("Price6").Value & "") * (100 - adjPrice1)) / 100
                End If
            End If
        End If
        '***********promotion maintenance 18.2.09*************************
        Dim price1disc As Double = 0
        Dim prostart, proEnd As Date

        ' A promotion needs the customer not opted out, both promotion dates valid on the item,
        ' and the pricing date inside that range inclusive.
        If custset.Fields("NoPromo").Value = False And _
            IsDate(ps.Fields("ProstDate").Value & "") = True And _
            IsDate(ps.Fields("ProFinDate").Value & "") = True Then
            prostart = ps.Fields("ProstDate").Value
            proEnd = ps.Fields("ProFinDate").Value
            If custdate >= prostart And custdate <= proEnd Then
                ' Levels sorting between F and L (such as G to K) fall back to column A. X, V, L
                ' and M keep the Promo1 default set on the next line.
                If price1LVL > "F" And price1LVL < "L" Then price1LVL = "A"
                price1disc = Val(ps.Fields("Promo1").Value & "") '** default to whether dont natch alpha
                If price1LVL = "A" Then
                    price1disc = Val(ps.Fields("Promo1").Value & "")
                End If

                If price1LVL = "B" Then
                    price1disc = Val(ps.Fields("Promo2").Value & "")
                End If

                If price1LVL = "C" Then
                    price1disc = Val(ps.Fields("Promo3").Value & "")
                End If

                If price1LVL = "D" Then
                    price1disc = Val(ps.Fields("Promo4").Value & "")
                End If

                If price1LVL = "E" Then
                    price1disc = Val(ps.Fields("Promo5").Value & "")
                End If

                If price1LVL = "F" Then
                    price1disc = Val(ps.Fields("Promo6").Value & "")
                End If
            End If


            ' The promotion price only replaces Cprice when it is positive and lower. A promotion
            ' outside its dates leaves price1disc at 0 and so has no effect.
            If price1disc > 0 And price1disc < Cprice Then
                Cprice = price1disc
                discText = ""
                promoLine = True
            End If
        End If

        ' CustomerDisc receives the discount text built above, and the function returns the final
        ' price converted to Double.
        CustomerDisc = discText
        SpecPrice = Cprice

    End Function
End Class
