' Works out the selling price of one stock item for one customer. Inputs are the item record (ps),
' the customer (custset), two settings records (Infoset, pbsinfoset), the customer's special-price
' rows (custprceset) and the quantity. The customer's rows are read in two passes, group rules
' first and then part rules, so a part rule applies last and overrides a group rule. The function
' sets the members CRefPrice, specialPrice, promoLine and CustomerDisc as side results, and
' returns the price as a Double.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports PeachOnlineServer

Partial Friend Class RennezaData

    Private Function SpecPrice(ByVal PriceLvl As String, ByVal Cprice As String, ByVal Infoset As DAO.Recordset, ByVal ps As DAO.Recordset, ByVal custset As DAO.Recordset, ByVal pbsinfoset As DAO.Recordset, ByVal custprceset As DAO.Recordset, ByVal CQty As Integer) As Double
        Dim SpecRefPr As String
        Dim CustomerDisc As String = ""
        Dim EndDate As Date
        Dim PastEndDate As Boolean

        SpecRefPr = ""
        ' A fixed-price item skips every rule and returns the passed-in price, converted from
        ' String.
        If ps.Fields("Fixprice").Value = True Then
            Return Cprice
        End If

        ' Temp starts as the first letter of the customer's own price level. If no row changes it,
        ' that letter still selects the promo column further down.
        Dim Temp As String = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)
        Dim PRiceGroup As String
        Dim pbsdate As Date
        ' The key that rows match against in "Group" is the item's PriceLvl when that setting is
        ' on. Otherwise it is the preferred supplier when pricing is by supplier, and otherwise
        ' the group code.
        If Infoset.Fields("PriceLvl").Value = True Then
            PRiceGroup = Trim(ps.Fields("PriceLvl").Value & "")
        Else
            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                PRiceGroup = Trim(ps.Fields("PrefSupp").Value & "")

            Else
                PRiceGroup = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If
        Dim Subgroup As String = Trim(ps.Fields("SubGroup").Value & "")

        Dim GroupPrice As Double
        Dim GrpDisc As Double
        Dim PromoPrice As Double

        GroupPrice = 0
        PastEndDate = False
        pbsdate = Infoset.Fields("pbsdate").Value()

        ' The first pass covers group-level rows. In the second pass, rows whose Part matches
        ' overwrite whatever the first pass produced.
        If custprceset.RecordCount > 0 Then
            custprceset.MoveFirst()
            While custprceset.EOF = False
                ' A row is skipped when its end date falls before pbsdate or its start date falls
                ' after it. Both ends count as valid, since a DateDiff of 0 passes.
                PastEndDate = False
                If IsDate(custprceset.Fields("EndDate").Value) Then
                    EndDate = custprceset.Fields("EndDate").Value
                    Dim temp2 As Long = DateDiff("d", pbsdate, EndDate)
                    If temp2 < 0 Then
                        PastEndDate = True
                    End If
                End If
                If IsDate(custprceset.Fields("StartDate").Value) Then
                    Dim Startdate As Date = custprceset.Fields("StartDate").Value
                    Dim temp2 As Long = DateDiff("d", pbsdate, Startdate)
                    If temp2 > 0 Then
                        PastEndDate = True
                    End If
                End If
                ' QtyPrice is a quantity break. A blank or 1 applies to any quantity, and a value
                ' of 10 applies only when CQty is 10 or more.
                If PastEndDate = False AndAlso (CQty >= Val(custprceset.Fields("QtyPrice").Value & "") Or Val(custprceset.Fields("QtyPrice").Value & "") <= 1) Then
                    ' A Disc code such as "B10" gives Temp "B" and GrpDisc 10, meaning 10% off the
                    ' Price2 column later. A code that starts with a digit, such as "15", reads
                    ' the whole code as the percentage, 15, applied to Price1.
                    If Trim(custprceset.Fields("Group").Value & "") > "" And Trim(custprceset.Fields("Disc").Value & "") > "" And Trim(custprceset.Fields("Group").Value & "") = Trim(PRiceGroup) AndAlso (Trim(custprceset.Fields("SubGroup").Value & "") = "" Or Trim(custprceset.Fields("SubGroup").Value & "") = Trim(Subgroup)) Then

                        GroupPrice = Val(ps.Fields("Price1").Value & "")
                        Temp = Mid(custprceset.Fields("Disc").Value & "", 1, 1)
                        GrpDisc = Val(Mid(custprceset.Fields("Disc").Value & "", 2, 5))
                        If Val(Mid(custprceset.Fields("Disc").Value & "", 1, 1)) > 0 Then
                            GrpDisc = Val(Mid(custprceset.Fields("Disc").Value & "", 1, 5))
                        End If
                        CustomerDisc = GrpDisc
                        SpecRefPr = Trim(custprceset.Fields("RefPrice").Value & "")
                    End If
                    ' A fixed GrpPrice is taken when no price is set yet, or when it is below the
                    ' current GroupPrice. Clearing Temp and the discount makes this fixed value
                    ' pass unchanged through the column lookup below.
                    If (Trim(custprceset.Fields("Group").Value & "") > "") And Val(custprceset.Fields("GrpPrice").Value & "") > 0 And Trim(custprceset.Fields("Group").Value & "") = PRiceGroup AndAlso (Trim(custprceset.Fields("SubGroup").Value & "") = "" Or Trim(custprceset.Fields("SubGroup").Value & "") = Subgroup) AndAlso (GroupPrice = 0 Or Val(custprceset.Fields("GrpPrice").Value & "") < GroupPrice) Then
                        GroupPrice = Val(custprceset.Fields("GrpPrice").Value & "")
                        Temp = ""
                        GrpDisc = 0
                        CustomerDisc = 0
                        SpecRefPr = Trim(custprceset.Fields("RefPrice").Value & "")
                    End If

                End If
                custprceset.MoveNext()
            End While
            custprceset.MoveFirst()
            While custprceset.EOF = False
                PastEndDate = False
                If IsDate(custprceset.Fields("EndDate").Value) Then
                    EndDate = custprceset.Fields("EndDate").Value
                    Dim temp2 As Long = DateDiff("d", pbsdate, EndDate)
                    If temp2 < 0 Then
                        PastEndDate = True
                    End If
                End If
                If IsDate(custprceset.Fields("StartDate").Value) Then
                    Dim Startdate As Date = custprceset.Fields("StartDate").Value
                    Dim temp2 As Long = DateDiff("d", pbsdate, Startdate)
                    If temp2 > 0 Then
                        PastEndDate = True
                    End If
                End If
                ' Only rows with a non-blank Part equal to this item's Part are considered here.
                If PastEndDate = False AndAlso (CQty >= Val(custprceset.Fields("QtyPrice").Value & "") Or Val(custprceset.Fields("QtyPrice").Value & "") <= 1) AndAlso (Trim(custprceset.Fields("Part").Value & "") > "" And Trim(custprceset.Fields("Part").Value & "") = Trim(ps.Fields("Part").Value & "")) Then
                    If Trim(custprceset.Fields("Disc").Value & "") > "" Then
                        GroupPrice = Val(ps.Fields("Price1").Value & "")
                        Temp = Mid(custprceset.Fields("Disc").Value & "", 1, 1)
                        GrpDisc = Val(Mid(custprceset.Fields("Disc").Value & "", 2, 5))
                        If Val(Mid(custprceset.Fields("Disc").Value & "", 1, 1)) > 0 Then
                            GrpDisc = Val(Mid(custprceset.Fields("Disc").Value & "", 1, 5))
                        End If
                        CustomerDisc = GrpDisc
                    End If

                    ' Within one row, a positive fixed Price overrides that row's Disc code.
                    If (Val(custprceset.Fields("Price").Value & "")) > 0 Then
                        GroupPrice = Val(custprceset.Fields("Price").Value & "")
                        Temp = ""
                        GrpDisc = 0
                        CustomerDisc = 0
                    End If
                    ' RefPrice is copied even when blank, so a matching part row can clear a
                    ' reference code set by a group row.
                    SpecRefPr = Trim(custprceset.Fields("RefPrice").Value & "")
                End If
                custprceset.MoveNext()
            End While
            ' This block runs only when some row produced a price. Rows that matched nothing still
            ' leave GroupPrice at 0.
            If GroupPrice > 0 Then
                ' For example, with Price2 = 50 and Disc "B10", the price is 50 * 90 / 100 = 45.
                If Temp = "A" Then GroupPrice = Val(ps.Fields("Price1").Value & "")
                If Temp = "B" Then GroupPrice = Val(ps.Fields("Price2").Value & "")
                If Temp = "C" Then GroupPrice = Val(ps.Fields("Price3").Value & "")
                If Temp = "D" Then GroupPrice = Val(ps.Fields("Price4").Value & "")
                If Temp = "E" Then GroupPrice = Val(ps.Fields("Price5").Value & "")
                If Temp = "F" Then GroupPrice = Val(ps.Fields("Price6").Value & "")
                Cprice = GroupPrice * (100 - GrpDisc) / 100
                CustomerDisc = GrpDisc

                ' An "X" code is a markup on cost. With CurrCost 20, LastCost 18 and "X25", the
                ' price is 20 * 125 / 100 = 25.
                If Temp = "X" Then
                    If Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + GrpDisc) / 100
                    Else
                        Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + GrpDisc) / 100
                    End If
                    ' With BaseCost on, the current cost is always used, and the result is capped
                    ' at Price4. Price4 is also used when the cost gives 0.
                    If Infoset.Fields("BaseCost").Value = True Then
                        Cprice = Val(ps.Fields("CurrCost").Value & "") * (100 + GrpDisc) / 100
                        If Val(ps.Fields("Price4").Value & "") < Cprice Or Cprice = 0 Then
                            Cprice = Val(ps.Fields("Price4").Value & "")
                        End If
                    End If
                    ' Cost-plus codes are markups, so no customer discount is reported.
                    CustomerDisc = ""
                End If
                If Temp = "V" Then
                    Cprice = Val(ps.Fields("AveCost").Value & "") * (100 + GrpDisc) / 100
                    CustomerDisc = ""
                End If
                If Temp = "L" Or Temp = "M" Then
                    Cprice = Val(ps.Fields("LastCost").Value & "") * (100 + GrpDisc) / 100
                    CustomerDisc = ""
                End If
                ' Tax is added only to the cost-based results, and only for customers who are not
                ' exempt. Prices from the letter columns are left as they are. TaxPC's result is
                ' used as a percentage.
                If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                    Dim ExemptOK As Boolean = Trim(UCase(custset.Fields("GSTExempt").Value))
                    If ExemptOK = False Then
                        If Temp = "X" Or Temp = "V" Or Temp = "L" Or Temp = "M" Then
                            Dim TaxRate As Double = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                            Cprice = Cprice * ((100 + TaxRate) / 100)
                        End If
                    End If
                End If
                ' Prices are rounded to 0.01 when decimal pricing is off.
                If pbsinfoset.Fields("PriceDecimal").Value = False Then
                    Cprice = Rounding(Cprice, 0.01)
                End If
                ' The reference price is retail Price1, or Price2 for customers whose level is not
                ' "A" when RefpriceB is set. Otherwise it is the undiscounted base GroupPrice.
                If Infoset.Fields("PrntRetail").Value = True Then
                    CRefPrice = Val(ps.Fields("Price1").Value & "")
                    If pbsinfoset.Fields("RefpriceB").Value = True And Not Left((custset.Fields("PriceLvl").Value & ""), 1) = "A" Then
                        CRefPrice = Val(ps.Fields("Price2").Value & "")
                    End If
                Else
                    CRefPrice = GroupPrice
                End If
            End If
            ' This flag is set whenever the customer has any price rows, even if none of them
            ' matched.
            specialPrice = True
        End If
        ' A row's RefPrice overrides CRefPrice. A numeric value is used as it is. A code such as
        ' "A5" gives Price1 less 5%, so 100 becomes 95. "P" is a percentage above the final price,
        ' and "X" is a markup on cost.
        If SpecRefPr > "" Then
            If Val(SpecRefPr) > 0 Then
                CRefPrice = Val(SpecRefPr)
            Else
                Dim RefLvl As String
                Dim RefDisc As Double
                RefLvl = Mid(SpecRefPr, 1, 1)


                RefDisc = Val(Mid(SpecRefPr, 2, 5))
                If RefLvl = "P" Then CRefPrice = Cprice * (100 + RefDisc) / 100
                If RefLvl = "X" Then
                    If pbsinfoset.Fields("POS").Value = True And Val(ps.Fields("CurrCost").Value & "") >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                        CRefPrice = Val(ps.Fields("CurrCost").Value & "") * (100 + RefDisc) / 100
                    Else
                        CRefPrice = Val(ps.Fields("LastCost").Value & "") * (100 + RefDisc) / 100
                    End If
                End If
                If RefLvl = "A" Then CRefPrice = Val(ps.Fields("Price1").Value & "") * (100 - RefDisc) / 100
                If RefLvl = "B" Then CRefPrice = Val(ps.Fields("Price2").Value & "") * (100 - RefDisc) / 100
                If RefLvl = "C" Then CRefPrice = Val(ps.Fields("Price3").Value & "") * (100 - RefDisc) / 100
                If RefLvl = "D" Then CRefPrice = Val(ps.Fields("Price4").Value & "") * (100 - RefDisc) / 100
                If RefLvl = "E" Then CRefPrice = Val(ps.Fields("Price5").Value & "") * (100 - RefDisc) / 100
                If RefLvl = "F" Then CRefPrice = Val(ps.Fields("Price6").Value & "") * (100 - RefDisc) / 100
            End If
        End If
        PromoPrice = 0
        ' Promotions are skipped for customers flagged NoPromo and for items without both promo
        ' dates. The date range includes both ends.
        If custset.Fields("NoPromo").Value = False And IsDate(ps.Fields("ProstDate").Value & "") And IsDate(ps.Fields("ProFinDate").Value & "") Then
            Dim Prostdate As Date = ps.Fields("ProstDate").Value
            Dim Profindate As Date = ps.Fields("ProFinDate").Value
            If pbsdate >= Prostdate And pbsdate <= Profindate Then
                ' Single letters from G to K fall back to column A. Any other Temp keeps the
                ' Promo1 default set on the next line.
                If Temp > "F" And Temp < "L" Then Temp = "A"
                PromoPrice = Val(ps.Fields("Promo1").Value & "")
                If Temp = "A" Then PromoPrice = Val(ps.Fields("Promo1").Value & "")
                If Temp = "B" Then PromoPrice = Val(ps.Fields("Promo2").Value & "")
                If Temp = "C" Then PromoPrice = Val(ps.Fields("Promo3").Value & "")
                If Temp = "D" Then PromoPrice = Val(ps.Fields("Promo4").Value & "")
                If Temp = "E" Then PromoPrice = Val(ps.Fields("Promo5").Value & "")
                If Temp = "F" Then PromoPrice = Val(ps.Fields("Promo6").Value & "")
            End If
            ' A promo replaces the price only when it is positive and cheaper. Outside the promo
            ' dates PromoPrice stays 0, so nothing changes.
            If PromoPrice > 0 And PromoPrice < Cprice Then
                Cprice = PromoPrice
                CustomerDisc = ""
                promoLine = True
            End If
        End If
        ' The local CustomerDisc holds the discount percentage as text, or blank when no discount
        ' applies, and is copied to the member here.
        Me.CustomerDisc = CustomerDisc
        Return Cprice
    End Function

End Class
