' Works out one customer's price for the product at the current record of ps by scanning the
' customer pricing rules held in custprceset, a two-dimensional array indexed by column and then
' row. Each row that is in date and names the customer can set a list price level with a
' percentage off, a cost-plus markup or a fixed price, either for the product's group or for the
' exact part. Each row that yields a positive price is also merged into the shared QtyPriceList by
' quantity, and may set basePrice, CustomerPLvl and CustomerDisc as it goes. The settings
' recordsets Infoset and pbsinfoset decide which product field acts as the group key, which cost
' is used as the base, and whether tax is added.
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop.Access
Imports System.Web.UI.WebControls

Imports CustomExtensions
Imports System.Web.UI


Partial Public Class WelriNia

#Region "Utilities"

#Region " PriceFile Updates  "
    ''' <summary>
    ''' Returns the price from the last qualifying row whose quantity break fits CQty, or 0 if no
    ''' row qualifies. It is not the lowest price found. PriceLvl and Cprice are not read here.
    ''' </summary>
    Private Function getCustomerPriceArray(CustomerCode As String, PriceLvl As String, Cprice As Double, Infoset As DAO.Recordset, ps As DAO.Recordset, custset As DAO.Recordset, pbsinfoset As DAO.Recordset, businfoset As DAO.Recordset, custprceset As Object, CQty As Integer, cRows As Integer, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As Double
        ' Column positions within custprceset; the array is read as custprceset(column, row).
        Dim CustCode As Integer = 0
        Dim cPtype As Integer = 1
        Dim CustDis As Integer = 2
        Dim cDisCode As Integer = 3
        Dim CustFixed As Integer = 4
        Dim CustPart As Integer = 5
        Dim CUstFPrice As Integer = 6
        Dim CustQty As Integer = 7
        Dim CustOff As Integer = 8
        Dim CustFDate As Integer = 9
        Dim CustTDate As Integer = 10
        Dim CustPriceLVL As Integer = 11
        Dim outPrice As Double = 0
        Dim DiscPrice As Double = 0
        Dim PLvl, cLvl, DLvl As String
        Dim SPC As Double = 0

        Dim dPPrice As Double
        Dim ARetail As String = ""
        Dim Off As String = ""

        ' Starts from the customer's own level letter; a matching discount-code row replaces it
        ' below.
        cLvl = Mid(custset.Fields("PriceLVL").Value & "", 1, 1)


        ' PLvl is the product key that a rule's cPtype column must equal, unless cPtype is "*":
        ' the price level, the preferred supplier or the group code, depending on settings.
        If Infoset.Fields("PriceLvl").Value = True Then
            PLvl = Trim(ps.Fields("PriceLvl").Value & "")
        Else
            If pbsinfoset.Fields("PriceBySupplier").Value = True Then
                PLvl = Trim(ps.Fields("PrefSupp").Value & "")
            Else
                PLvl = Trim(ps.Fields("GrpCode").Value & "")
            End If
        End If

        DLvl = Trim(ps.Fields("SubGroup").Value & "")
        DiscPrice = 0

        Dim DatePrice As Boolean = False
        ' Rules are dated against pbsdate unless PricingDate parses as a date.
        Dim CompareDate As DateTime = Infoset.Fields("pbsdate").Value

        If IsDate(PricingDate) Then
            CompareDate = PricingDate
        End If

        Dim stDate As DateTime
        Dim endDate As DateTime
        Dim tPart As String = Trim(ps.Fields("Part").Value & "")

        Dim listPrice As Double = Val(ps.Fields("Price1").Value & "")
        Dim costPrice As Double = Val(ps.Fields("CurrCost").Value & "")
        Dim uDisc As Boolean = False

        outPrice = 0

        ' Rows are handled in order, so later matching rows overwrite outPrice, basePrice and
        ' entries in the quantity list.
        For xx = 0 To cRows - 1

            ' Per-row state is reset so a row that doesn't match carries nothing over from the
            ' previous one.
            dPPrice = 0
            uDisc = False
            DatePrice = False
            DiscPrice = 0
            ARetail = ""

            ' A row is skipped when its end date is before CompareDate or its start date is after
            ' it; a blank or invalid date leaves that side open.
            If IsDate(custprceset(CustTDate, xx) & "") = True Then
                endDate = CType(custprceset(CustTDate, xx), Date)
                If DateDiff("d", CompareDate, endDate) < 0 Then DatePrice = True
            End If

            If IsDate(custprceset(CustFDate, xx) & "") = True Then
                stDate = CType(custprceset(CustFDate, xx), Date)
                If DateDiff("d", CompareDate, stDate) > 0 Then DatePrice = True
            End If

            ' A row applies if either its customer-code column or its price-level column equals
            ' CustomerCode.
            If DatePrice = False And _
               (Trim(CStr(custprceset(CustCode, xx) & "")) = CustomerCode Or _
                Trim(CStr(custprceset(CustPriceLVL, xx) & "")) = CustomerCode) Then
                ' Group discount-code rule: the type matches PLvl or "*", and the subgroup is
                ' blank or equals the product's SubGroup.
                If Trim(CStr(custprceset(cPtype, xx) & "")) <> "" And
                   Trim(CStr(custprceset(cDisCode, xx) & "")) <> "" And
                   (Trim(CStr(custprceset(cPtype, xx) & "")) = Trim(PLvl) Or
                   Trim(CStr(custprceset(cPtype, xx) & "")) = "*") Then
                    If Trim(CStr(custprceset(CustDis, xx) & "")) = "" Or
                        Trim(CStr(custprceset(CustDis, xx) & "")) = Trim(DLvl) Then
                        uDisc = True
                        DiscPrice = listPrice
                        ' The code splits into a level letter and a percentage. For example, "B10"
                        ' gives level B and 10 percent off, while "15" starts with a digit, so the
                        ' whole code is read and SPC is 15.
                        cLvl = Mid(custprceset(cDisCode, xx) & "", 1, 1)
                        SPC = Val(Mid(custprceset(cDisCode, xx) & "", 2, 6))
                        If Val(Mid(custprceset(cDisCode, xx) & "", 1, 1)) > 0 Then SPC = Val(Mid(custprceset(cDisCode, xx) & "", 1, 6))
                        Off = Trim(CStr(custprceset(CustOff, xx) & ""))
                        CustomerPLvl = Trim(CStr(custprceset(cDisCode, xx)))
                    End If
                End If
                ' Group fixed-price rule; on the same row it overrides a discount code, clearing
                ' the level and percentage.
                If Trim(CStr(custprceset(cPtype, xx) & "")) <> "" And Val(custprceset(CustFixed, xx) & "") > 0 And
                   (Trim(CStr(custprceset(cPtype, xx) & "")) = Trim(PLvl) Or
                    Trim(CStr(custprceset(cPtype, xx) & "")) = "*") Then
                    If Trim(CStr(custprceset(CustDis, xx) & "")) = "" Or
                      Trim(CStr(custprceset(CustDis, xx) & "")) = DLvl Then
                        uDisc = True
                        DiscPrice = Val(custprceset(CustFixed, xx) & "")
                        cLvl = ""
                        SPC = 0
                        Off = Trim(CStr(custprceset(CustOff, xx) & ""))
                    End If
                End If
                ' Part-specific rule, checked last so it overrides group rules on the same row;
                ' within it, a fixed price beats a discount code.
                If Trim(CStr(custprceset(CustPart, xx) & "")) <> "" And
                   Trim(CStr(custprceset(CustPart, xx) & "")) = tPart Then
                    ' check if its a normal part discount or a fixed price discount
                    If Trim(CStr(custprceset(cDisCode, xx) & "")) <> "" Then
                        uDisc = True
                        DiscPrice = listPrice
                        cLvl = Mid(custprceset(cDisCode, xx) & "", 1, 1)
                        SPC = Val(Mid(custprceset(cDisCode, xx) & "", 2, 6))
                        If Val(Mid(custprceset(cDisCode, xx) & "", 1, 1)) > 0 Then SPC = Val(Mid(custprceset(cDisCode, xx) & "", 1, 6))
                        CustomerPLvl = Trim(CStr(custprceset(cDisCode, xx)))
                    End If
                    If Val(custprceset(CUstFPrice, xx) & "") > 0 Then
                        uDisc = True
                        DiscPrice = Val(custprceset(CUstFPrice, xx) & "")
                        cLvl = ""
                        SPC = 0
                    End If
                    Off = Trim(CStr(custprceset(CustOff, xx) & ""))
                End If

                ' A letter from A to F switches the base to that list price. For a fixed price
                ' cLvl is "", so DiscPrice keeps the fixed amount.
                If uDisc Then
                    If cLvl = "A" Then DiscPrice = Val(ps.Fields("Price1").Value & "")
                    If cLvl = "B" Then DiscPrice = Val(ps.Fields("Price2").Value & "")
                    If cLvl = "C" Then DiscPrice = Val(ps.Fields("Price3").Value & "")
                    If cLvl = "D" Then DiscPrice = Val(ps.Fields("Price4").Value & "")
                    If cLvl = "E" Then DiscPrice = Val(ps.Fields("Price5").Value & "")
                    If cLvl = "F" Then DiscPrice = Val(ps.Fields("Price6").Value & "")
                    ' Future prices apply only on or after FutStartDT and within that same month
                    ' and year. Future1 is taken for a level outside A to F; a level's own
                    ' future price replaces the level price.
                    If FuturePricing And PricingDate > "" Then
                        If Not IsDBNull(ps.Fields("FutStartDT").Value) Then
                            If IsDate(ps.Fields("FutStartDT").Value) Then
                                Dim CompareDate1 As DateTime = CompareDate
                                ' With cLvl "" (a fixed price), "" < "A" holds, so a positive
                                ' Future1 also replaces a fixed price inside this window.
                                If (CompareDate1 >= ps.Fields("FutStartDT").Value And
                                        Month(CompareDate1) = Month(ps.Fields("FutStartDT").Value) And
                                    Year(CompareDate1) = Year(ps.Fields("FutStartDT").Value)) Then
                                    If (cLvl < "A" Or cLvl > "F") And Val(ps.Fields("Future1").Value & "") > 0 Then DiscPrice = Val(ps.Fields("Future1").Value & "")
                                    If cLvl = "A" And Val(ps.Fields("Future1").Value & "") > 0 Then DiscPrice = Val(ps.Fields("Future1").Value & "")
                                    If cLvl = "B" And Val(ps.Fields("Future2").Value & "") > 0 Then DiscPrice = Val(ps.Fields("Future2").Value & "")
                                    If cLvl = "C" And Val(ps.Fields("Future3").Value & "") > 0 Then DiscPrice = Val(ps.Fields("Future3").Value & "")
                                    If cLvl = "D" And Val(ps.Fields("Future4").Value & "") > 0 Then DiscPrice = Val(ps.Fields("Future4").Value & "")
                                    If cLvl = "E" And Val(ps.Fields("Future5").Value & "") > 0 Then DiscPrice = Val(ps.Fields("Future5").Value & "")
                                    If cLvl = "F" And Val(ps.Fields("Future6").Value & "") > 0 Then DiscPrice = Val(ps.Fields("Future6").Value & "")
                                    ' For cost-plus level X, a future cost replaces the current
                                    ' cost rather than a list price.
                                    If cLvl = "X" And Val(ps.Fields("FutCost").Value & "") > 0 Then costPrice = Val(ps.Fields("FutCost").Value & "")
                                End If
                            End If
                        End If
                    End If
                    ' Percentage off the chosen base. For example, a Price2 of 20 with SPC 10
                    ' gives 20 * 90 / 100 = 18; a fixed price has SPC 0 and stays unchanged.
                    dPPrice = DiscPrice * (100 - SPC) / 100
                    ' Level X turns SPC into a markup on cost. For example, with CurrCost 8,
                    ' LastCost 10 and SPC 25, the higher LastCost is used, giving 12.5, unless
                    ' CurrentCostAsBase forces the current cost.
                    If cLvl = "X" Then
                        If costPrice >= Val(ps.Fields("LastCost").Value & "") Or pbsinfoset.Fields("CurrentCostAsBase").Value = True Then
                            dPPrice = costPrice * (100 + SPC) / 100
                        Else
                            dPPrice = Val(ps.Fields("LastCost").Value & "") * (100 + SPC) / 100
                        End If
                        ' The BaseCost setting always marks up the current cost, then caps the
                        ' result at Price4; a zero result falls back to Price4.
                        If Infoset.Fields("BaseCost").Value = True Then
                            dPPrice = costPrice * (100 + SPC) / 100
                            If Val(ps.Fields("Price4").Value & "") < dPPrice Or dPPrice = 0 Then dPPrice = Val(ps.Fields("Price4").Value & "")
                        End If
                        ARetail = ""
                    End If
                    ' Level V marks up the average cost, and levels L and M mark up the last cost,
                    ' each by SPC percent.
                    If cLvl = "V" Then
                        dPPrice = Val(ps.Fields("AveCost").Value & "") * (100 + SPC) / 100
                        ARetail = ""
                    End If
                    If cLvl = "L" Or cLvl = "M" Then
                        dPPrice = Val(ps.Fields("LastCost").Value & "") * (100 + SPC) / 100
                        ARetail = ""
                    End If

                    ' When prices include GST, only the cost-based levels have tax added for a
                    ' non-exempt customer; list and fixed prices are left as they are.
                    If pbsinfoset.Fields("GSTIncPrice").Value = True Then
                        If Trim(UCase(custset.Fields("GSTExempt").Value)) = False Then
                            If cLvl = "X" Or cLvl = "V" Or cLvl = "L" Or cLvl = "M" Then
                                Dim taxRate As Double = TaxPC(ps.Fields("TaxCode").Value & "", pbsinfoset)
                                dPPrice *= (100 + taxRate) / 100
                            End If
                        End If
                    End If

                    ' Only positive prices enter the quantity list or set the returned price.
                    If dPPrice > 0 Then
                        Dim QtyPFound As Boolean = False
                        Dim QtyPIdx As Integer = 0
                        Dim PQty As Single = Val(custprceset(CustQty, xx) & "")
                        Dim PPrice As Double = dPPrice
                        ' Keeps QtyPriceList sorted by ascending quantity. For example, with
                        ' entries at 1 and 10, a row quantity of 5 is inserted at index 1; an
                        ' equal quantity overwrites that entry's price and status.
                        For QtyPIdx = 0 To QtyPriceList.Count - 1
                            If PQty < QtyPriceList(QtyPIdx).qty Then
                                QtyPriceList.Insert(QtyPIdx, New qpList(PQty, PPrice, QtyPriceStatus))
                                QtyPFound = True
                                Exit For
                            ElseIf PQty = QtyPriceList(QtyPIdx).qty Then
                                QtyPriceList(QtyPIdx).qty = PQty
                                QtyPriceList(QtyPIdx).price = PPrice
                                QtyPriceList(QtyPIdx).status = QtyPriceStatus
                                QtyPFound = True
                                Exit For
                            End If
                        Next
                        ' A quantity larger than every entry, or an empty list, appends at the
                        ' end.
                        If QtyPFound = False Then
                            QtyPriceList.Insert(QtyPriceList.Count, New qpList(PQty, PPrice, QtyPriceStatus))
                        End If

                        ' A blank quantity reads as 0, so rows with no quantity or quantity 1 set
                        ' basePrice.
                        If 1 >= Val(custprceset(CustQty, xx) & "") Or Val(custprceset(CustQty, xx) & "") <= 1 Then
                            basePrice = dPPrice
                        End If

                        ' The row sets the returned price when the ordered quantity CQty reaches
                        ' the row's break, or when the break is at most 1.
                        If CQty >= Val(custprceset(CustQty, xx) & "") Or Val(custprceset(CustQty, xx) & "") <= 1 Then
                            outPrice = dPPrice
                            ' The discount percentage is reported only for level A, a numeric
                            ' level, or when PrntRetail is off, and only if SPC is positive.
                            If (cLvl = "A" Or Val(CStr(cLvl)) > 0 Or Infoset.Fields("PrntRetail").Value = False) And SPC > 0 Then
                                CustomerDisc = SPC
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Returns 0 when no row priced the product for this quantity.
        getCustomerPriceArray = outPrice
    End Function

#End Region


#End Region

End Class
