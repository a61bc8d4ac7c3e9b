' Works out a customer-specific unit price for one part by scanning the customer price rules in
' dvCustPrce against the part row, the company settings and the customer row passed in. Each rule
' row that is inside its date window, belongs to the customer and matches the part's group,
' subgroup or part code yields a base price (a price column, a fixed net price or a cost), which
' is then adjusted by a discount or markup. Every positive result is also recorded in
' QtyPriceList, kept in ascending order of break quantity. CustomerPLvl and CustomerDisc are
' updated along the way, so callers read those members after the call as well as the return value.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Math
Imports System.Web
Imports GemBox.Spreadsheet
Imports System.IO.Compression



Partial Public Class WelriNia

    ''' <summary>
    ''' Returns the price from the last qualifying rule row whose break quantity is met by CQty (or
    ''' is 1 or less), or 0 when no row qualifies. dtInfo, dtPBSInfo and dtCustomer must each have a
    ''' first row, and dvCustPrce must hold at least cRows rows.
    ''' </summary>
    Private Function getCustomerPriceArrayDR(ByVal CustomerCode As String, ByVal PriceLvl As String, ByVal Cprice As Double, ByVal dtInfo As DataTable,
                                           ByVal dr As DataRowView, ByVal dtCustomer As DataTable, ByVal dtPBSInfo As DataTable, ByVal dtBUSInfo As DataTable, ByVal dvCustPrce As DataView, ByVal CQty As Integer, ByVal cRows As Integer, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double 'Returns customer Price  Must match Activx 
        ' Column positions within each dvCustPrce row; every rule lookup below reads cells by
        ' these indexes.
        Dim GPCC As Integer = 0
        Dim GPGPC As Integer = 1
        Dim GPSGC As Integer = 2
        Dim GPPLC As Integer = 3
        Dim GPDPC As Integer = 4
        Dim GPBPC As Integer = 5
        Dim GPB1C As Integer = 6
        Dim GPB2C As Integer = 7
        Dim GPPQC As Integer = 8
        Dim GPFDC As Integer = 9
        Dim GPTDC As Integer = 10
        Dim GPDIC As Integer = 11 'Extra Fields not usually used
        Dim lItemPrice As Double = 0
        Dim SupCustDiscPrice As Double = 0
        Dim watch As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch()
        watch.Start()  'for testing time
        Dim NextPriceLevel, SubGroupCode, GroupCode, PricePass, SbName, NextGP As String
        Dim NextDP, TProceed As Double
        Dim CustomerDP As String = ""
        Dim CustomerBP As String = ""
        PricePass = Mid(dtCustomer.Rows(0).Item("PriceLVL") & "", 1, 1)
        ' The grouping key compared with rule rows is checked in this order: the part's PriceLvl
        ' if that setting is on, else its preferred supplier if pricing by supplier, else its
        ' group code.
        If dtInfo.Rows(0).Item("PriceLvl") = True Then
            GroupCode = Trim(dr.Item("PriceLvl") & "")
        Else
            If dtPBSInfo.Rows(0).Item("PriceBySupplier") = True Then
                GroupCode = Trim(dr.Item("PrefSupp") & "")
            Else
                GroupCode = Trim(dr.Item("GrpCode") & "")
            End If
        End If
        SubGroupCode = Trim(dr.Item("SubGroup") & "")

        TProceed = 0
        Dim skipThisRow As Boolean = False
        ' Rules are judged against the company date unless PricingDate parses as a date.
        Dim StartDT As Date = CDate(dtInfo.Rows(0).Item("pbsdate"))
        If IsDate(PricingDate) Then
            StartDT = CDate(PricingDate)
        End If
        Dim CustStd, CustEndD As Date
        Dim CustCode As String
        Dim PriceCode As String = Trim(dr.Item("Part") & "")

        Dim CustomerPrice1 As Double = Val((dr.Item("Price1") & ""))
        Dim CustomerCost As Double = Val((dr.Item("CurrCost") & ""))
        Dim Custok As Boolean = False
        SupCustDiscPrice = 0
        ' The flag, price and discount text are reset for each row. PricePass and NextDP are not
        ' reset, but every path that sets Custok also sets both of them within the same row.
        For i As Integer = 0 To cRows - 1
            lItemPrice = 0
            Custok = False
            skipThisRow = False 'reset to false
            TProceed = 0
            CustomerDP = ""
            ' A row is skipped if its GPTDC date is before StartDT or its GPFDC date is after it,
            ' so it applies only for GPFDC <= StartDT <= GPTDC. A cell that is not a date sets no
            ' bound.
            If IsDate(dvCustPrce.Item(i)(GPTDC)) Then
                CustStd = dvCustPrce.Item(i)(GPTDC)
                If DateDiff("d", StartDT, CustStd) < 0 Then
                    skipThisRow = True
                End If
            End If
            If IsDate(dvCustPrce.Item(i)(GPFDC)) Then
                CustEndD = dvCustPrce.Item(i)(GPFDC)
                If DateDiff("d", StartDT, CustEndD) > 0 Then
                    skipThisRow = True
                End If
            End If
            ' The row's customer can sit in either the main code column or the GPDIC column.
            If Not skipThisRow And (Trim(dvCustPrce.Item(i)(GPCC) & "") = CustomerCode Or Trim(dvCustPrce.Item(i)(GPDIC) & "") = CustomerCode) Then
                'This gets discount %'s

                If Trim(dvCustPrce.Item(i)(GPGPC) & "") > "" And Trim(dvCustPrce.Item(i)(GPPLC) & "") > "" And (Trim(dvCustPrce.Item(i)(GPGPC) & "") = Trim(GroupCode) Or Trim(dvCustPrce.Item(i)(GPGPC) & "") = "*") Then
                    ' Group rule with a price level: the group must match or be "*", and a blank
                    ' subgroup matches every subgroup.
                    If Trim(dvCustPrce.Item(i)(GPSGC) & "") = "" Or Trim(dvCustPrce.Item(i)(GPSGC) & "") = Trim(SubGroupCode) Then
                        Custok = True
                        TProceed = CustomerPrice1
                        ' The level's first character picks the price column and the following
                        ' characters are the discount percent, so "B10" gives PricePass "B" and
                        ' NextDP 10. When the first character is a digit above zero the whole text
                        ' is the percent, so "15" gives NextDP 15.
                        PricePass = Mid(dvCustPrce.Item(i)(GPPLC) & "", 1, 1)
                        NextDP = Val(Mid(dvCustPrce.Item(i)(GPPLC) & "", 2, 6))
                        If Val(Mid(dvCustPrce.Item(i)(GPPLC) & "", 1, 1)) > 0 Then
                            NextDP = Val(Mid(dvCustPrce.Item(i)(GPPLC) & "", 1, 6))
                        End If
                        CustomerDP = NextDP
                        CustomerBP = Trim(dvCustPrce.Item(i)(GPPQC) & "")
                        CustomerPLvl = Trim(dvCustPrce.Item(i)(GPPLC))
                    End If
                End If
                ' Group rule with a fixed net price in GPDPC, used without any discount.
                If Trim(dvCustPrce.Item(i)(GPGPC) & "") > "" And Val(dvCustPrce.Item(i)(GPDPC) & "") > 0 And (Trim(dvCustPrce.Item(i)(GPGPC) & "") = Trim(GroupCode) Or Trim(dvCustPrce.Item(i)(GPGPC) & "") = "*") Then
                    If Trim(dvCustPrce.Item(i)(GPSGC) & "") = "" Or Trim(dvCustPrce.Item(i)(GPSGC) & "") = SubGroupCode Then
                        ' The net price wins only if it is lower than the running TProceed, which
                        ' is Price1 if a level matched on this row and 0 otherwise.
                        If TProceed = 0 Or Val(dvCustPrce.Item(i)(GPDPC) & "") < TProceed Then
                            Custok = True
                            TProceed = Val(dvCustPrce.Item(i)(GPDPC) & "")
                            PricePass = ""
                            NextDP = 0
                            CustomerDP = 0
                            CustomerBP = Trim(dvCustPrce.Item(i)(GPPQC) & "")
                        End If
                    End If
                End If
                ' Part-specific rule: it is applied after the group rules, so on the same row it
                ' overrides them without any lowest-price check.
                If Trim(dvCustPrce.Item(i)(GPBPC) & "") > "" And Trim(dvCustPrce.Item(i)(GPBPC) & "") = PriceCode Then
                    If Trim(dvCustPrce.Item(i)(GPPLC) & "") > "" Then
                        Custok = True
                        TProceed = CustomerPrice1
                        PricePass = Mid(dvCustPrce.Item(i)(GPPLC) & "", 1, 1)
                        NextDP = Val(Mid(dvCustPrce.Item(i)(GPPLC) & "", 2, 6))
                        If Val(Mid(dvCustPrce.Item(i)(GPPLC) & "", 1, 1)) > 0 Then
                            NextDP = Val(Mid(dvCustPrce.Item(i)(GPPLC) & "", 1, 6))
                        End If
                        CustomerDP = NextDP
                        CustomerPLvl = Trim(dvCustPrce.Item(i)(GPPLC))
                    End If
                    ' A positive GPB1C is a fixed price for the part and wins over the level on
                    ' this row.
                    If Val(dvCustPrce.Item(i)(GPB1C) & "") > 0 Then
                        Custok = True
                        TProceed = Val(dvCustPrce.Item(i)(GPB1C) & "")
                        PricePass = ""
                        NextDP = 0
                        CustomerDP = 0
                    End If
                    CustomerBP = Trim(dvCustPrce.Item(i)(GPPQC) & "")
                End If

                ' A letter A to F swaps the base to Price1 to Price6. Other passes keep TProceed
                ' as set above: the net price for "" and Price1 for a digit.
                If Custok Then
                    If PricePass = "A" Then
                        TProceed = Val(dr.Item("Price1") & "")
                    End If
                    If PricePass = "B" Then
                        TProceed = Val(dr.Item("Price2") & "")
                    End If
                    If PricePass = "C" Then
                        TProceed = Val(dr.Item("Price3") & "")
                    End If
                    If PricePass = "D" Then
                        TProceed = Val(dr.Item("Price4") & "")
                    End If
                    If PricePass = "E" Then
                        TProceed = Val(dr.Item("Price5") & "")
                    End If
                    If PricePass = "F" Then
                        TProceed = Val(dr.Item("Price6") & "")
                    End If
                    ' Future prices apply only when StartDT falls on or after FutStartDT
                    ' within the same calendar month and year.
                    If FuturePricing And PricingDate > "" Then
                        If Not IsDBNull(dr.Item("FutStartDT")) Then
                            If IsDate(dr.Item("FutStartDT")) Then
                                Dim PriceDT As Date
                                PriceDT = StartDT
                                If (PriceDT >= dr.Item("FutStartDT") And Month(PriceDT) = Month(dr.Item("FutStartDT")) And Year(PriceDT) = Year(dr.Item("FutStartDT"))) Then
                                    ' Any other non-empty pass, such as a digit, uses Future1. For
                                    ' "X" this base is later replaced by the cost calculation, so
                                    ' only FutCost matters there. A zero or missing future price
                                    ' leaves the current base in place.
                                    If PricePass <> "" And (PricePass < "A" Or PricePass > "F") And Val(dr.Item("Future1") & "") > 0 Then
                                        TProceed = Val(dr.Item("Future1") & "")
                                    End If
                                    If PricePass = "A" And Val(dr.Item("Future1") & "") > 0 Then
                                        TProceed = Val(dr.Item("Future1") & "")
                                    End If
                                    If PricePass = "B" And Val(dr.Item("Future2") & "") > 0 Then
                                        TProceed = Val(dr.Item("Future2") & "")
                                    End If
                                    If PricePass = "C" And Val(dr.Item("Future3") & "") > 0 Then
                                        TProceed = Val(dr.Item("Future3") & "")
                                    End If
                                    If PricePass = "D" And Val(dr.Item("Future4") & "") > 0 Then
                                        TProceed = Val(dr.Item("Future4") & "")
                                    End If
                                    If PricePass = "E" And Val(dr.Item("Future5") & "") > 0 Then
                                        TProceed = Val(dr.Item("Future5") & "")
                                    End If
                                    If PricePass = "F" And Val(dr.Item("Future6") & "") > 0 Then
                                        TProceed = Val(dr.Item("Future6") & "")
                                    End If
                                    If PricePass = "X" And Val(dr.Item("FutCost") & "") > 0 Then
                                        CustomerCost = Val(dr.Item("FutCost") & "")
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Discount off the base: a base of 50 with NextDP 10 gives 45.
                    lItemPrice = TProceed * (100 - NextDP) / 100
                    CustomerDP = NextDP
                    ' Cost-plus pass: NextDP becomes a markup on cost. Current cost is used if it
                    ' is at least LastCost or the CurrentCostAsBase setting is on, else LastCost;
                    ' for example, a cost of 20 with "X25" gives 25.
                    If PricePass = "X" Then
                        If (CustomerCost >= Val(dr.Item("LastCost") & "") Or dtPBSInfo.Rows(0).Item("CurrentCostAsBase") = True) Then
                            lItemPrice = CustomerCost * (100 + NextDP) / 100
                        Else
                            lItemPrice = Val(dr.Item("LastCost") & "") * (100 + NextDP) / 100
                        End If
                        ' With BaseCost on, current cost is always the base and the result is
                        ' capped at Price4. Price4 is also used when the markup gives 0, and
                        ' CustomerDP is cleared because no discount applies.
                        If dtInfo.Rows(0).Item("BaseCost") = True Then
                            lItemPrice = CustomerCost * (100 + NextDP) / 100
                            If Val(dr.Item("Price4") & "") < lItemPrice Or lItemPrice = 0 Then
                                lItemPrice = Val(dr.Item("Price4") & "")
                            End If
                            CustomerDP = ""
                        End If
                    End If
                        ' Average-cost markup.
                        If PricePass = "V" Then
                            lItemPrice = Val(dr.Item("AveCost") & "") * (100 + NextDP) / 100
                            CustomerDP = ""
                        End If
                        ' "L" and "M" both mark up the last cost.
                        If PricePass = "L" Or PricePass = "M" Then
                            lItemPrice = Val(dr.Item("LastCost") & "") * (100 + NextDP) / 100
                            CustomerDP = ""
                        End If
                        ' Tax is added only to the cost-based passes. Passes A to F and numeric
                        ' passes use the price columns as they stand.
                        If dtPBSInfo.Rows(0).Item("GSTIncPrice") = True Then  'Charge GST on Price
                            If Not CBool(Trim(UCase(dtCustomer.Rows(0).Item("GSTExempt")))) Then
                                If PricePass = "X" Or PricePass = "V" Or PricePass = "L" Or PricePass = "M" Then
                                    Dim CustPC As Double = TaxPCDR(dr.Item("TaxCode") & "", dtPBSInfo)
                                    lItemPrice *= (100 + CustPC) / 100
                                End If
                            End If
                        End If
                    ' Zero or negative results are neither recorded nor returned.
                    If lItemPrice > 0 Then
                        Dim PriceIndex As Integer = 0
                        Dim tfound As Boolean = False
                        Dim tempDQty As Single = Val(dvCustPrce.Item(i)(GPB2C) & "")
                        Dim tprice As Double = lItemPrice
                        ' Inserts before the first larger quantity so the list stays sorted by
                        ' quantity, or overwrites price and status at an equal quantity. For
                        ' example, with entries at 1 and 10, a break of 5 goes in at index 1.
                        For PriceIndex = 0 To QtyPriceList.Count - 1
                            If tempDQty < QtyPriceList(PriceIndex).qty Then
                                QtyPriceList.Insert(PriceIndex, (New qpList(tempDQty, tprice, QtyPriceStatus)))
                                tfound = True
                                Exit For
                            ElseIf tempDQty = QtyPriceList(PriceIndex).qty Then
                                QtyPriceList(PriceIndex).qty = tempDQty
                                QtyPriceList(PriceIndex).price = tprice
                                QtyPriceList(PriceIndex).status = QtyPriceStatus
                                tfound = True
                                Exit For
                            End If
                        Next
                        ' A break quantity above every entry is appended at the end, and an empty
                        ' list also lands here.
                        If Not tfound Then
                            QtyPriceList.Insert(QtyPriceList.Count, (New qpList(tempDQty, tprice, QtyPriceStatus)))
                        End If
                        ' The returned price is the last qualifying row in view order, not the
                        ' lowest one. A break of 1 or less always qualifies.
                        If CQty >= Val(dvCustPrce.Item(i)(GPB2C) & "") Or Val(dvCustPrce.Item(i)(GPB2C) & "") <= 1 Then
                            SupCustDiscPrice = lItemPrice
                            ' CustomerDisc records the discount only for pass "A", a numeric pass
                            ' or when PrntRetail is off, and only when NextDP is positive.
                            If (PricePass = "A" Or Val(PricePass) > 0 Or dtInfo.Rows(0).Item("PrntRetail") = False) And NextDP > 0 Then
                                CustomerDisc = NextDP
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Stays 0 when no rule produced a positive price that met its break quantity.
        Return SupCustDiscPrice

    End Function


End Class
