' Works out one customer's price for the product in the ps recordset by scanning a two-dimensional
' array of customer price rules rather than querying a price table. Each row is first filtered by
' its start and end dates against the pricing date, then by customer code or customer group. Up to
' four matching tests (brand, group with a price level, group with a fixed price, exact part) can
' each set a base price and a discount or markup. Later tests within a row overwrite earlier ones.
' The resulting level then picks a list price, a future price or a cost-plus calculation, with GST
' added for cost-based levels.
Partial Friend Class RennezaData

    ''' <summary>
    ''' custprceset is read as custprceset(column, row) for rows 0 to cRows - 1, with the column
    ''' order fixed by the C10 index variables below. The result is the computed price of the last
    ''' matching row, or 0 when cRows is 0 or no row applies. Recordset fields are read from the
    ''' current record only; none of the recordsets is moved here.
    ''' </summary>
    Private Function getCustomerPriceArray_MethB(ByVal CustomerCode As String, ByVal PriceLvl As String, ByVal Cprice As Double, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal businfoset As DAO.Recordset, ByVal custprceset As Object, CQty As Integer, cRows As Integer, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double

        '19 May 2010 = Function to use array to hold price list rather than having to keep going back and forth to the Price List table
        ' and just switch on and off as required

        Dim Cost As Double
        Dim ApplyPriceLvl As String
        Dim ApplyPrice As Double
        Dim ApplyDelMeth As String
        Dim ApplyCPL As String
        Dim C10CustomerCodeX As Integer
        Dim C10GrpCodeX As Integer
        Dim C10SubGroupX As Integer
        Dim C10PriceLvlX As Integer
        Dim C10PriceX As Integer
        Dim C10PartX As Integer
        Dim C10PartPriceX As Integer
        Dim C10QtyX As Integer
        Dim C10DelMethX As Integer
        Dim C10StartDateX As Integer
        Dim C10EndDateX As Integer
        Dim C10CustGroupX As Integer
        Dim C10BrandX As Integer
        Dim MinPrice As Double
        Dim ApplyPart As Boolean
        Dim UseCPL As String
        Dim ApplyGrp As String
        Dim Pprice As Double
        Dim ApplyDiscount As Double
        Dim Brand As String
        Dim Part As String
        Dim Price As Double
        Dim ApplyFutureDate As Date
        Dim ApplyFromDate As Date
        Dim ApplyPriceDate As Date
        Dim FutureDate As Date
        Dim ApplyStartDate As Boolean
        Dim TaxP As Double

        ' Column positions in each custprceset row. Every array lookup below goes through these,
        ' so they must match the layout the caller uses to fill the array.
        C10CustomerCodeX = 0
        C10GrpCodeX = 1
        C10SubGroupX = 2
        C10PriceLvlX = 3
        C10PriceX = 4
        C10PartX = 5
        C10PartPriceX = 6
        C10QtyX = 7
        C10DelMethX = 8
        C10StartDateX = 9
        C10EndDateX = 10
        C10CustGroupX = 11
        C10BrandX = 12
        MinPrice = 0
        Price = 0
        ApplyDiscount = 0
        ApplyCPL = ""
        ApplyDelMeth = ""
        ApplyPriceLvl = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)
        ' Note we have to check PriceLvl as Boolean and PrefSupp and GrpCode
        If Infoset.Fields("PriceLvl").Value = True Then
            UseCPL = Trim(ps.Fields("PriceLvl").Value & "")
        Else
            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                UseCPL = Trim(ps.Fields("PrefSupp").Value & "")
            Else
                UseCPL = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If
        ApplyGrp = Trim(ps.Fields("SubGroup").Value & "")
        Brand = Trim(ps.Fields("Brand").Value & "")
        ApplyPrice = 0
        ApplyStartDate = False
        ' The system's pricing date is the default; a valid PricingDate argument replaces it, so
        ' rows can be tested against a future date.
        ApplyPriceDate = Infoset.Fields("pbsdate").Value
        ' We may want to do a price calc on a future date
        If IsDate(PricingDate) Then
            ApplyPriceDate = PricingDate
        End If
        Part = Trim(ps.Fields("Part").Value & "")
        Pprice = Val(ps.Fields("Price1").Value & "")
        Cost = Val(ps.Fields("CurrCost").Value & "")
        ApplyPart = False
        Price = 0
        ' MinPrice is reset for every row; Price keeps the result of the last row that matched,
        ' or 0 if no row matched.
        For rown As Integer = 0 To cRows - 1
            MinPrice = 0
            ApplyPart = False
            ApplyStartDate = False
            ApplyPrice = 0
            ApplyCPL = ""

            ' ApplyStartDate marks the row as out of its date window. An end date earlier than the
            ' pricing date excludes it, but an end date on the same day still applies. Blank or
            ' invalid dates leave that side of the window open.
            If IsDate(custprceset(C10EndDateX, rown) & "") Then
                ApplyFutureDate = custprceset(C10EndDateX, rown)
                If DateDiff("d", ApplyPriceDate, ApplyFutureDate) < 0 Then
                    ApplyStartDate = True
                End If
            End If
            If IsDate(custprceset(C10StartDateX, rown) & "") Then
                ApplyFromDate = custprceset(C10StartDateX, rown)
                If DateDiff("d", ApplyPriceDate, ApplyFromDate) > 0 Then
                    ApplyStartDate = True
                End If
            End If
            ' A row applies when its customer code or its customer group column equals
            ' CustomerCode. Both are compared trimmed and case-sensitive.
            If Not ApplyStartDate And (Trim(custprceset(C10CustomerCodeX, rown) & "") = CustomerCode Or Trim(custprceset(C10CustGroupX, rown) & "") = CustomerCode) Then
                ' Brand rule: the row must name this product's brand and carry a price level or a
                ' positive price. A blank or "*" group and subgroup act as wildcards here.
                If Trim(custprceset(C10BrandX, rown) & "") > "" And (Trim(custprceset(C10PriceLvlX, rown) & "") > "" Or Val(custprceset(C10PriceX, rown) & "") > 0) And Trim(custprceset(C10BrandX, rown) & "") = Trim(Brand) Then
                    If (Trim(custprceset(C10GrpCodeX, rown) & "") = "" Or Trim(custprceset(C10GrpCodeX, rown) & "") = "*" Or Trim(custprceset(C10GrpCodeX, rown) & "") = Trim(UseCPL)) And (Trim(custprceset(C10SubGroupX, rown) & "") = "" Or Trim(custprceset(C10SubGroupX, rown) & "") = "*" Or Trim(custprceset(C10SubGroupX, rown) & "") = Trim(ApplyGrp)) Then
                        ' The price level text is a letter followed by a discount, so "B10" gives
                        ' level B with 10. If it starts with a digit, the whole text up to six
                        ' characters is the discount, so "15" gives 15. The level then becomes
                        ' "1", which selects no price column and leaves Price1 as the base.
                        If Trim(custprceset(C10PriceLvlX, rown) & "") > "" Then
                            ApplyPart = True
                            ApplyPrice = Pprice
                            ApplyPriceLvl = Mid(custprceset(C10PriceLvlX, rown) & "", 1, 1)
                            ApplyDiscount = Val(Mid(custprceset(C10PriceLvlX, rown) & "", 2, 6))
                            If Val(Mid(custprceset(C10PriceLvlX, rown) & "", 1, 1)) > 0 Then
                                ApplyDiscount = Val(Mid(custprceset(C10PriceLvlX, rown) & "", 1, 6))
                            End If
                            ApplyDelMeth = Trim(custprceset(C10DelMethX, rown) & "")
                        End If
                        ' A positive fixed price is assigned after the level, so when a row has
                        ' both, the fixed price wins and the discount is cleared.
                        If Val(custprceset(C10PriceX, rown) & "") > 0 Then
                            ApplyPart = True
                            ApplyPrice = Val(custprceset(C10PriceX, rown) & "")
                            ApplyPriceLvl = ""
                            ApplyDiscount = 0
                            ApplyDelMeth = Trim(custprceset(C10DelMethX, rown) & "")
                        End If
                    End If
                End If
                ' Group rule with a price level: the row's group must equal UseCPL or be "*". The
                ' subgroup must be blank or equal the product subgroup; unlike the brand rule, "*"
                ' is not a wildcard subgroup here.
                If Trim(custprceset(C10GrpCodeX, rown) & "") > "" And Trim(custprceset(C10PriceLvlX, rown) & "") > "" And (Trim(custprceset(C10GrpCodeX, rown) & "") = Trim(UseCPL) Or Trim(custprceset(C10GrpCodeX, rown) & "") = "*") Then
                    If Trim(custprceset(C10SubGroupX, rown) & "") = "" Or Trim(custprceset(C10SubGroupX, rown) & "") = Trim(ApplyGrp) Then
                        ApplyPart = True
                        ApplyPrice = Pprice
                        ApplyPriceLvl = Mid(custprceset(C10PriceLvlX, rown) & "", 1, 1)
                        ApplyDiscount = Val(Mid(custprceset(C10PriceLvlX, rown) & "", 2, 6))
                        If Val(Mid(custprceset(C10PriceLvlX, rown) & "", 1, 1)) > 0 Then
                            ApplyDiscount = Val(Mid(custprceset(C10PriceLvlX, rown) & "", 1, 6))
                        End If
                        ApplyDelMeth = Trim(custprceset(C10DelMethX, rown) & "")
                    End If
                End If
                ' Group rule with a fixed price, using the same group and subgroup matching as the
                ' rule above; it runs later, so its price replaces a level set by that rule.
                If Trim(custprceset(C10GrpCodeX, rown) & "") > "" And Val(custprceset(C10PriceX, rown) & "") > 0 And (Trim(custprceset(C10GrpCodeX, rown) & "") = Trim(UseCPL) Or Trim(custprceset(C10GrpCodeX, rown) & "") = "*") Then
                    If Trim(custprceset(C10SubGroupX, rown) & "") = "" Or Trim(custprceset(C10SubGroupX, rown) & "") = ApplyGrp Then
                        ApplyPart = True
                        ApplyPrice = Val(custprceset(C10PriceX, rown) & "")
                        ApplyPriceLvl = ""
                        ApplyDiscount = 0
                        ApplyDelMeth = Trim(custprceset(C10DelMethX, rown) & "")
                    End If
                End If
                ' Part rule: an exact part match runs last, so it overrides any brand or group
                ' result from the same row. A positive part price overrides the row's price level.
                If Trim(custprceset(C10PartX, rown) & "") > "" And Trim(custprceset(C10PartX, rown) & "") = Part Then
                    If Trim(custprceset(C10PriceLvlX, rown) & "") > "" Then
                        ApplyPart = True
                        ApplyPrice = Pprice
                        ApplyPriceLvl = Mid(custprceset(C10PriceLvlX, rown) & "", 1, 1)
                        ApplyDiscount = Val(Mid(custprceset(C10PriceLvlX, rown) & "", 2, 6))
                        If Val(Mid(custprceset(C10PriceLvlX, rown) & "", 1, 1)) > 0 Then
                            ApplyDiscount = Val(Mid(custprceset(C10PriceLvlX, rown) & "", 1, 6))
                        End If
                    End If
                    If Val(custprceset(C10PartPriceX, rown) & "") > 0 Then
                        ApplyPart = True
                        ApplyPrice = Val(custprceset(C10PartPriceX, rown) & "")
                        ApplyPriceLvl = ""
                        ApplyDiscount = 0
                    End If
                    ApplyDelMeth = Trim(custprceset(C10DelMethX, rown) & "")
                End If

                ' ApplyPart is set only by a matching rule, and every such rule also sets
                ' ApplyPriceLvl, so the level used below always comes from this row.
                If ApplyPart Then
                    If ApplyPriceLvl = "A" Then
                        ApplyPrice = Val(ps.Fields("Price1").Value & "")
                    End If
                    If ApplyPriceLvl = "B" Then
                        ApplyPrice = Val(ps.Fields("Price2").Value & "")
                    End If
                    If ApplyPriceLvl = "C" Then
                        ApplyPrice = Val(ps.Fields("Price3").Value & "")
                    End If
                    If ApplyPriceLvl = "D" Then
                        ApplyPrice = Val(ps.Fields("Price4").Value & "")
                    End If
                    If ApplyPriceLvl = "E" Then
                        ApplyPrice = Val(ps.Fields("Price5").Value & "")
                    End If
                    If ApplyPriceLvl = "F" Then
                        ApplyPrice = Val(ps.Fields("Price6").Value & "")
                    End If
                    ' Check that current backs arent future ... or has expired 
                    If FuturePricing And PricingDate > "" Then
                        If Not IsDBNull(ps.Fields("FutStartDT").Value) Then
                            If IsDate(ps.Fields("FutStartDT").Value) Then
                                FutureDate = PricingDate
                                ' The future price applies only when the pricing date is on or
                                ' after FutStartDT and falls in the same month and year. A pricing
                                ' date in the following month does not use it.
                                If FutureDate >= ps.Fields("FutStartDT").Value And Month(FutureDate) = Month(ps.Fields("FutStartDT").Value) And Year(FutureDate) = Year(ps.Fields("FutStartDT").Value) Then
                                    'Future dated price is here so apply
                                    If ApplyPriceLvl = "A" And Val(ps.Fields("Future1").Value & "") > 0 Then
                                        ApplyPrice = Val(ps.Fields("Future1").Value & "")
                                    End If
                                    If ApplyPriceLvl = "B" And Val(ps.Fields("Future2").Value & "") > 0 Then
                                        ApplyPrice = Val(ps.Fields("Future2").Value & "")
                                    End If
                                    If ApplyPriceLvl = "C" And Val(ps.Fields("Future3").Value & "") > 0 Then
                                        ApplyPrice = Val(ps.Fields("Future3").Value & "")
                                    End If
                                    If ApplyPriceLvl = "D" And Val(ps.Fields("Future4").Value & "") > 0 Then
                                        ApplyPrice = Val(ps.Fields("Future4").Value & "")
                                    End If
                                    If ApplyPriceLvl = "E" And Val(ps.Fields("Future5").Value & "") > 0 Then
                                        ApplyPrice = Val(ps.Fields("Future5").Value & "")
                                    End If
                                    If ApplyPriceLvl = "F" And Val(ps.Fields("Future6").Value & "") > 0 Then
                                        ApplyPrice = Val(ps.Fields("Future6").Value & "")
                                    End If
                                    ' Level X swaps in the future cost instead of a future sell
                                    ' price; a zero future price or cost keeps the current value.
                                    If ApplyPriceLvl = "X" And Val(ps.Fields("FutCost").Value & "") > 0 Then
                                        Cost = Val(ps.Fields("FutCost").Value & "")
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Letter levels are discounted, for example Price2 of 50 with "B10" gives 50 *
                    ' 90 / 100 = 45. The cost-based levels below replace this result with a markup
                    ' instead.
                    MinPrice = ApplyPrice * (100 - ApplyDiscount) / 100
                    If ApplyPriceLvl = "X" Then
                        ' Level X marks up the higher of current cost and last cost, unless
                        ' CurrentCostAsBase forces current cost. For example, cost 10, last cost
                        ' 12 and "X20" give 12 * 120 / 100 = 14.4.
                        If Cost >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                            MinPrice = Cost * (100 + ApplyDiscount) / 100
                        Else
                            MinPrice = Val(ps.Fields("LastCost").Value & "") * (100 + ApplyDiscount) / 100
                        End If
                        ' With BaseCost set, current cost plus markup is used. It is then replaced
                        ' by Price4 whenever Price4 is lower or the markup result is zero.
                        If Infoset.Fields("BaseCost").Value = True Then
                            MinPrice = Cost * (100 + ApplyDiscount) / 100
                            If Val(ps.Fields("Price4").Value & "") < MinPrice Or MinPrice = 0 Then
                                MinPrice = Val(ps.Fields("Price4").Value & "")
                            End If
                        End If
                        ApplyCPL = ""
                    End If
                    ' Level V marks up average cost by the discount figure, for example average
                    ' cost 8 with "V25" gives 10.
                    If ApplyPriceLvl = "V" Then ' average
                        MinPrice = Val(ps.Fields("AveCost").Value & "") * (100 + ApplyDiscount) / 100
                        ApplyCPL = ""
                    End If
                    ' Levels L and M both mark up last cost the same way.
                    If ApplyPriceLvl = "L" Or ApplyPriceLvl = "M" Then
                        MinPrice = Val(ps.Fields("LastCost").Value & "") * (100 + ApplyDiscount) / 100
                        ApplyCPL = ""
                    End If
                    ' When prices include GST and the customer's GSTExempt value converts to
                    ' False, tax is added only to the cost-based levels X, V, L and M. Price-list
                    ' and fixed prices are returned as they stand.
                    If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                        If Not CBool(Trim(UCase(custset.Fields("GSTExempt").Value))) Then
                            ' Add GST for people not exempt 
                            If ApplyPriceLvl = "X" Or ApplyPriceLvl = "V" Or ApplyPriceLvl = "L" Or ApplyPriceLvl = "M" Then
                                ' TaxP is a percentage, so a rate of 15 turns 14.4 into 14.4 * 115
                                ' / 100 = 16.56.
                                TaxP = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                                MinPrice = MinPrice * ((100 + TaxP) / 100)
                            End If
                        End If
                    End If
                    ' Each matching row overwrites Price, so when several rows match, the later
                    ' row in the array takes precedence.
                    Price = MinPrice
                End If
            End If
        Next
        getCustomerPriceArray_MethB = Price

    End Function
End Class
