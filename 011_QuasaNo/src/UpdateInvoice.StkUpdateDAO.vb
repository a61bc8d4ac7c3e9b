' Posts an invoice's stock lines to the product, consignment-area, monthly graph, customer-order
' and packing-slip tables through DAO recordsets, and builds invoice totals in shared fields that
' the caller reads afterwards. StkUpdateDAO walks the line rows of stkO and takes header values
' such as CustCode, TaxNumber and AdjustStock from row 1 of pbsO. A line whose part code sorts
' above twenty spaces is looked up in Prodset, re-costed, taxed and profited, and then written to
' stock, sales and graph records. Any other line is added to InvLabour. Each line is then recorded
' through TrnUpdateDAO. Any exception is logged, copied to errorMessage and turned into a False
' return.
Imports Microsoft.Office.Interop.Access.Dao
Partial Class UpdateInvoice
#Region "StkUpdate"
    ''' <summary>
    ''' Returns True once every line has been processed. Prodset, CsgnSet, CustCsgnSet, PGrphSet,
    ''' CsgnGrphSet, CustGrpGrphSet, COrderSet and COInvSet must already be open with indexes whose
    ''' key order matches the Seek calls below. Each Edit/AddNew helper must be called before its
    ''' record's fields are written, and each UpdateRec call commits that record. Records committed
    ''' before a later failure are not undone by anything in this method.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Try

            Dim PsSold As Single
            Dim Sup As Boolean
            Dim Pon As Single
            Dim Nett As Double
            Dim DueDate As String
            Dim recs As Integer
            Dim GpCode As String
            Dim PartAmount, GSTAmount As Double
            Dim Activate As Boolean
            Dim UnitCost As Double
            Dim UnitPrice As Double
            Dim Profit As Double
            Dim SalePrice As Double
            Dim trns As String
            Dim retTax As Double
            Dim StockQty As Single
            Dim sv, spc, pc As Double
            Dim rsSql As String

            ' recs is the sign multiplier for every quantity and value posted below: 1 for
            ' invoices and -1 for credits. For example, a credit of 3 units changes stock by -(3 *
            ' -1) = +3, and it changes sales counters by -3.
            recs = 1
            ' These totals are accumulated line by line across the loop, so they are zeroed at the
            ' start of each call rather than carried over from a previous invoice.
            InvProfit = 0
            COGS = 0
            NSCOGS = 0
            RetailTax = 0
            InvLabour = 0
            InvParts = 0
            PartSalesTax = 0
            TotalFloorPlanCost = 0
            If InvType = "C" Then recs = -1

            ' The index must be set before the Prodset.Seek calls below, which pass only the part
            ' code as the key.
            Prodset.Index = "Part"

            ' Items counts the lines that have a non-zero part code and a quantity above 0.01, so
            ' lines with a zero or negative quantity are not counted.
            Items = 0

            ' Line rows start at index 1, so index 0 of stkO is never read. An stkO with one
            ' element or none runs no iterations, and the method returns True with all totals at
            ' zero.
            For ind As Integer = 1 To stkO.Length - 1

                trns = PBS.getO(stkO, ind, "Part")
                Sup = False
                ' Val yields 0 for blank or non-numeric text, so a line with a missing quantity,
                ' cost or price computes as zero rather than failing.
                Pon = Val(PBS.getO(stkO, ind, "Supp"))
                PsSold = Val(PBS.getO(stkO, ind, "Bord"))
                UnitCost = Val(PBS.getO(stkO, ind, "UnitCost"))
                UnitPrice = Val(PBS.getO(stkO, ind, "Price"))
                Nett = Val(PBS.getO(stkO, ind, "Nett"))
                ' The value used here is a percentage, as the divisions by 100 below show. For
                ' example, 15 means 15%.
                GSTAmount = TaxpcDAO(PBS.getO(stkO, ind, "TaxCode"))
                multiLocationLine = ""
                PartAmount = 0
                Profit = 0
                retTax = 0
                DueDate = Trim(PBS.getO(pbsO, 1, "DueDate"))

                ' Blank or space-only part codes do not compare greater than twenty spaces. Such
                ' lines, for example tax or freight lines, skip all stock work and go to the
                ' labour branch.
                If trns > Space(20) Then
                    If Pon > 0.01 Then Items = Items + 1

                    ' When GSTInvPrice is 0, Nett excludes tax. With Nett 100 and 15%, retTax = 15
                    ' and PartAmount = 100.
                    If GSTInvPrice = 0 Then
                        retTax = Nett * GSTAmount / 100
                        If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then retTax = 0
                        ' This profit uses the line's own UnitCost. It stands only when the part
                        ' is not found in Prodset; otherwise it is recomputed after re-costing.
                        Profit = Pon * (UnitPrice - UnitCost)
                        PBS.putO(stkO, ind, "Profit", CStr(Profit))
                        PartAmount = Nett
                    Else
                        ' Here Nett includes tax, so the tax is backed out. With Nett 115 and 15%,
                        ' 115 / 1.15 * 0.15 = 15. Profit then also subtracts the tax, and
                        ' PartAmount becomes 100.
                        retTax = Nett / ((100 + GSTAmount) / 100) * GSTAmount / 100
                        If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then retTax = 0
                        Profit = Pon * (UnitPrice - UnitCost) - retTax
                        PBS.putO(stkO, ind, "Profit", CStr(Profit))
                        PartAmount = Nett - retTax
                    End If

                    ' RetailTax sums the line's stored RetailTax field, which is separate from the
                    ' computed retTax that feeds PartSalesTax.
                    RetailTax = RetailTax + Val(PBS.getO(stkO, ind, "RetailTax"))
                    PartSalesTax = PartSalesTax + retTax
                    ' InvParts takes the raw Nett, so for tax-inclusive pricing it still includes
                    ' the tax.
                    InvParts = InvParts + Nett

                    Activate = False

                    Prodset.Seek("=", trns)
                    If Not Prodset.NoMatch And trns > Space(20) Then

                        ' Sup records that the part exists. It is passed to TrnUpdateDAO for this
                        ' line and stays False for unmatched or blank parts.
                        Sup = True

                        ' The product record stays in edit mode through the re-costing and counter
                        ' updates below until the UpdateRec call that follows the profit
                        ' percentages.
                        If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        ' When ReCostItem is on, an invoice for a stocked part with nothing on
                        ' hand replaces AveCost with the line's cost, provided that cost is
                        ' positive. The product then carries the newest cost.
                        If InvType = "I" And Businfoset.Fields("ReCostItem").Value = True And Val(Prodset.Fields("InStkQty").Value & "") = 0 And Pon > 0 And Prodset.Fields("ZeroStock").Value = False Then
                            If Val(PBS.getO(stkO, ind, "UnitCost")) > 0 Then Prodset.Fields("AveCost").Value = Val(PBS.getO(stkO, ind, "UnitCost"))
                        End If
                        ' The credit case mirrors the invoice case, but it accepts any non-zero
                        ' quantity, because credit quantities may be entered with either sign.
                        If InvType = "C" And Businfoset.Fields("ReCostItem").Value = True And Val(Prodset.Fields("InStkQty").Value & "") = 0 And Pon <> 0 And Prodset.Fields("ZeroStock").Value = False Then
                            If Val(PBS.getO(stkO, ind, "UnitCost")) > 0 Then Prodset.Fields("AveCost").Value = Val(PBS.getO(stkO, ind, "UnitCost"))
                        End If

                        ' A credit linked to an earlier transaction (by UID or ApplyUID) keeps the
                        ' line's own cost, so returned stock is valued at the cost it went out at
                        ' rather than at the current average.
                        If InvType = "C" And Val(PBS.getO(stkO, ind, "UnitCost")) > 0 And (Val(PBS.getO(stkO, ind, "UID")) > 0 Or Trim(PBS.getO(stkO, ind, "ApplyUID")) > "") Then
                            UnitCost = Val(PBS.getO(stkO, ind, "UnitCost"))
                        ElseIf Not Val(Prodset.Fields("AveCost").Value & "") = 0 And Prodset.Fields("ZeroStock").Value = False Then
                            ' When the quantity exceeds stock on hand, the cost is blended. With 2
                            ' on hand at AveCost 10, selling 5 at a line cost of 12 gives (3*12 +
                            ' 2*10)/5 = 11.2. Negative stock is treated as 0, so the whole
                            ' quantity takes the line cost.
                            If Businfoset.Fields("ReCostItem").Value = True And Pon > 0 And Pon > Val(Prodset.Fields("InStkQty").Value & "") Then
                                Dim oldStk As Single = Val(Prodset.Fields("InStkQty").Value & "")
                                If oldStk < 0 Then oldStk = 0
                                UnitCost = ((Pon - oldStk) * UnitCost + oldStk * Val(Prodset.Fields("AveCost").Value & "")) / Pon
                            Else
                                UnitCost = Val(Prodset.Fields("AveCost").Value & "")
                            End If
                            ' The re-costed value is written back into stkO, so later reads of the
                            ' line's UnitCost, including the consignment profit below, use it. The
                            ' retail-tax share added next is not written back.
                            PBS.putO(stkO, ind, "UnitCost", CStr(UnitCost))
                        End If

                        If InvType = "C" And ApplyInvoiceNo > "" Then
                        End If

                        ' A line without a tax code takes the product's code, so later readers of
                        ' stkO see a filled value.
                        If PBS.getO(stkO, ind, "TaxCode") = "" Then PBS.putO(stkO, ind, "TaxCode", Trim(Prodset.Fields("TaxCode").Value & ""))

                        ' Retail tax is spread over the units as extra cost. A RetailTax of 6 on 3
                        ' units adds 2 per unit. A zero quantity skips this step, which avoids
                        ' dividing by zero.
                        If Not Pon = 0 Then UnitCost = UnitCost + Val(PBS.getO(stkO, ind, "RetailTax")) / Pon

                        'Calc Profit
                        If GSTInvPrice = 0 Then
                            ' Profit is recomputed with the adjusted cost, and the same retTax is
                            ' reused. This is the Profit posted to every sales counter and graph
                            ' below.
                            Profit = Pon * (UnitPrice - UnitCost)
                            PBS.putO(stkO, ind, "Profit", CStr(Profit))
                            PartAmount = Nett
                        Else
                            Profit = Pon * (UnitPrice - UnitCost) - retTax
                            PBS.putO(stkO, ind, "Profit", CStr(Profit))
                            PartAmount = Nett - retTax
                        End If

                        ' ZeroStock parts are excluded from the stock-adjust branch below. Their
                        ' cost is therefore added to COGS here, and also to NSCOGS, once each,
                        ' with no double count.
                        If Prodset.Fields("ZeroStock").Value = True Then
                            COGS = COGS + Pon * UnitCost
                            NSCOGS = NSCOGS + Pon * UnitCost
                        End If

                        ' Floor-plan cost accrues only when Sample, Air and Sea are all set on the
                        ' product.
                        If Prodset.Fields("Sample").Value = True And Prodset.Fields("Air").Value = True And Prodset.Fields("Sea").Value = True Then
                            TotalFloorPlanCost = TotalFloorPlanCost + Pon * UnitCost
                        End If

                        'Adjust Stock
                        If Val(PBS.getO(pbsO, 1, "AdjustStock")) = 1 And Prodset.Fields("ZeroStock").Value = False Then

                            ' An invoice (recs 1) passes a negative amount and a credit passes a
                            ' positive one. StockQty is read back afterwards for the LocalQty
                            ' calculation.
                            Qrec(Prodset, "InStkQty", "", -(Pon * recs))

                            COGS = COGS + Pon * UnitCost

                            StockQty = Val(Prodset.Fields("InStkQty").Value & "")

                            ' In consignment mode, each part has a row per area, keyed by part and
                            ' CsgnList. A missing row is created here with its key fields before
                            ' the counters are posted.
                            If CsgnYN = True Then
                                CsgnSet.Seek("=", trns, CsgnList)
                                If Not CsgnSet.NoMatch Then
                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Else
                                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                    CsgnSet.Fields("Part").Value = trns
                                    CsgnSet.Fields("Area").Value = CsgnList

                                End If

                                If InvType = "T" Then
                                    If Businfoset.Fields("TIUsage").Value = False Then
                                    Else

                                    End If
                                ElseIf InvType = "Z" Then
                                    ' For a type "Z" line, the quantity moves into the area's
                                    ' customer-consignment total and into a per-customer row keyed
                                    ' by part, area and customer. That row's value accrues at the
                                    ' adjusted UnitCost.
                                    CsgnSet.Fields("CustCsgnQty").Value = Val(CsgnSet.Fields("CustCsgnQty").Value & "") + Pon * recs
                                    CustCsgnSet.Seek("=", trns, CsgnList, Trim(PBS.getO(pbsO, 1, "CustCode")))
                                    If CustCsgnSet.NoMatch Then
                                        If AddNewRec(CustCsgnSet) = False Then Throw New Exception("Error CustCsgn " & errorMessage)

                                        CustCsgnSet.Fields("Part").Value = trns
                                        CustCsgnSet.Fields("CsgnArea").Value = CsgnList
                                        CustCsgnSet.Fields("CustCode").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
                                    Else
                                        If EditRec(CustCsgnSet) = False Then Throw New Exception("Error CustCsgn " & errorMessage)
                                    End If

                                    CustCsgnSet.Fields("InStkQty").Value = Val(CustCsgnSet.Fields("InStkQty").Value & "") + Pon * recs
                                    CustCsgnSet.Fields("InStkVal").Value = Val(CustCsgnSet.Fields("InStkVal").Value & "") + Pon * UnitCost * recs
                                    If UpdateRec(CustCsgnSet) = False Then Throw New Exception("Error CustCsgn " & errorMessage)


                                Else

                                    ' Other invoice types post area sales. Quantity, value and
                                    ' profit all carry the recs sign, so a credit reverses a sale.
                                    Qrec(CsgnSet, "SalQtyMtd", "", Pon * recs)
                                    Qrec(CsgnSet, "SalQtyYtd", "", Pon * recs)
                                    Qrec(CsgnSet, "SalValMtd", "", PartAmount * recs)
                                    Qrec(CsgnSet, "SalValYtd", "", PartAmount * recs)

                                    ' The area profit starts from the line's UnitCost as stored in
                                    ' stkO, without the retail-tax share. When CsgnLocalCosts is
                                    ' on and the area has an AveCost above 0.005, that cost is
                                    ' used instead. The profit is otherwise left as the
                                    ' product-level Profit.
                                    Dim unitCostCsgn As Double = Val(PBS.getO(stkO, ind, "UnitCost"))
                                    Dim lineProfitCsgn As Double = Profit
                                    If Businfoset.Fields("CsgnLocalCosts").Value = True Then
                                        'Use the Consignment Average Cost
                                        If Val(CsgnSet.Fields("AveCost").Value & "") > 0.005 Then unitCostCsgn = Val(CsgnSet.Fields("AveCost").Value & "")
                                        If GSTInvPrice = 0 Then
                                            lineProfitCsgn = Pon * (UnitPrice - unitCostCsgn)
                                        Else
                                            lineProfitCsgn = Pon * (UnitPrice - unitCostCsgn) - retTax
                                        End If
                                    End If

                                    Qrec(CsgnSet, "PftValMtd", "", lineProfitCsgn * recs)
                                    Qrec(CsgnSet, "PftValYtd", "", lineProfitCsgn * recs)

                                    CsgnSet.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    If Not IsDate((CsgnSet.Fields("FSaleDate").Value)) Then CsgnSet.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                                End If

                                ' Area stock moves with the same sign as the product stock moved
                                ' above.
                                Qrec(CsgnSet, "InStkQty", "", -(Pon * recs))
                                ' An area with zero costs inherits positive costs from the
                                ' product, so a newly created area row starts with usable costs.
                                If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")

                                ' The area's InStkVal is valued at the product AveCost. LocalVal
                                ' on the next lines uses the area's own AveCost.
                                CsgnSet.Fields("InStkVal").Value = Val(CsgnSet.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")

                                ' LocalQty is stock not reserved by customer orders. For example,
                                ' InStkQty 10 and CustOrdQty 3 give 7, which may be negative.
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                                CsgnSet.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                If Not IsDate((CsgnSet.Fields("FSaleDate").Value)) Then CsgnSet.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                                sv = Val(CsgnSet.Fields("SalValMtd").Value & "")
                                spc = Val(CsgnSet.Fields("PftValMtd").Value & "")
                                pc = 0
                                ' A margin of 0 is kept when there are no sales, which avoids
                                ' division by zero. Sales of 200 with profit of 50 give 25.
                                If Not sv = 0 Then pc = spc * 100 / sv
                                CsgnSet.Fields("PftPcMtd").Value = pc

                                sv = Val(CsgnSet.Fields("SalValYtd").Value & "")
                                spc = Val(CsgnSet.Fields("PftValYtd").Value & "")
                                pc = 0
                                If Not sv = 0 Then pc = spc * 100 / sv
                                CsgnSet.Fields("PftPcYtd").Value = pc
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                ' After the area row is committed, CsgnSet is repositioned on the
                                ' warehouse area. Its quantity, or 0 when there is no warehouse
                                ' row, becomes StockQty for the product's LocalQty. Later code
                                ' that needs the CsgnList row must seek it again.
                                CsgnSet.Seek("=", trns, CsgnWH)
                                If Not CsgnSet.NoMatch Then
                                    StockQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                Else
                                    StockQty = 0
                                End If

                                ' In consignment mode, the product's InStkQty is replaced by the
                                ' figure getInStkQtyDAO returns for all areas, overriding the
                                ' direct adjustment made above.
                                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(trns, "ALL", CsgnYN)
                            Else
                            End If

                            ' The value and local quantity are recomputed from the quantity just
                            ' settled. In consignment mode, StockQty here is the warehouse
                            ' quantity rather than the product total.
                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            Prodset.Fields("LocalQty").Value = StockQty - Val(Prodset.Fields("CustOrdQty").Value & "")
                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                        Else
                            ' Without a stock adjustment, StockQty is the current product
                            ' quantity. In consignment mode, it is replaced by the warehouse
                            ' quantity after the area's sales counters are posted.
                            StockQty = Val(Prodset.Fields("InStkQty").Value & "")
                            If CsgnYN = True Then
                                CsgnSet.Seek("=", trns, CsgnList)
                                If Not CsgnSet.NoMatch Then
                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Else
                                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                    CsgnSet.Fields("Part").Value = trns
                                    CsgnSet.Fields("Area").Value = CsgnList

                                End If
                                Qrec(CsgnSet, "SalQtyMtd", "", Pon * recs)
                                Qrec(CsgnSet, "SalQtyYtd", "", Pon * recs)
                                Qrec(CsgnSet, "SalValMtd", "", PartAmount * recs)
                                Qrec(CsgnSet, "SalValYtd", "", PartAmount * recs)
                                Qrec(CsgnSet, "PftValMtd", "", Profit * recs)
                                Qrec(CsgnSet, "PftValYtd", "", Profit * recs)
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                CsgnSet.Seek("=", trns, CsgnWH)
                                If Not CsgnSet.NoMatch Then
                                    StockQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                Else
                                    StockQty = 0
                                End If

                            End If
                        End If

                        ' FSaleDate is set only the first time. LSaleDate below is overwritten on
                        ' each sale.
                        If Not IsDate((Prodset.Fields("FSaleDate").Value)) Then Prodset.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        ' A transfer-type line either reverses purchases or adds to usage,
                        ' depending on TIUsage. For type "T" and "Z", the product's sales counters
                        ' are not touched.
                        If InvType = "T" Then
                            If Businfoset.Fields("TIUsage").Value = False Then
                                Prodset.Fields("PurQtyMtd").Value = Val(Prodset.Fields("PurQtyMtd").Value & "") - Pon * recs

                                Prodset.Fields("PurValMtd").Value = Prodset.Fields("PurValMtd").Value - Nett * recs

                            Else
                                Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + Pon * recs
                                Prodset.Fields("UseQtyYtd").Value = Prodset.Fields("UseQtyYtd").Value + (Pon * recs)
                            End If

                        ElseIf InvType = "Z" Then
                            Prodset.Fields("CustCsgnQty").Value = Val(Prodset.Fields("CustCsgnQty").Value & "") + Pon * recs
                            ' The product-level customer-consignment row uses a null area in its
                            ' key, which keeps it separate from the per-area rows written in
                            ' consignment mode.
                            CustCsgnSet.Seek("=", trns, DBNull.Value, Trim(PBS.getO(pbsO, 1, "CustCode")))
                            If CustCsgnSet.NoMatch Then
                                If AddNewRec(CustCsgnSet) = False Then Throw New Exception("Error CustCsgn " & errorMessage)

                                CustCsgnSet.Fields("Part").Value = trns
                                CustCsgnSet.Fields("CsgnArea").Value = DBNull.Value
                                CustCsgnSet.Fields("CustCode").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
                            Else
                                If EditRec(CustCsgnSet) = False Then Throw New Exception("Error CustCsgn " & errorMessage)
                            End If

                            CustCsgnSet.Fields("InStkQty").Value = Val(CustCsgnSet.Fields("InStkQty").Value & "") + Pon * recs
                            CustCsgnSet.Fields("InStkVal").Value = Val(CustCsgnSet.Fields("InStkVal").Value & "") + Pon * UnitCost * recs
                            If UpdateRec(CustCsgnSet) = False Then Throw New Exception("Error CustCsgn " & errorMessage)
                        Else
                            Prodset.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            Qrec(Prodset, "SalQtyMtd", "", Pon * recs)
                            Qrec(Prodset, "SalQtyYtd", "", Pon * recs)
                            Qrec(Prodset, "SalValMtd", "", PartAmount * recs)
                            Qrec(Prodset, "SalValYtd", "", PartAmount * recs)
                            Qrec(Prodset, "PftValMtd", "", Profit * recs)
                            Qrec(Prodset, "PftValYtd", "", Profit * recs)

                        End If

                        ' Margins are derived from the running totals after this line's posting,
                        ' so a zero sales value leaves the margin at 0.
                        sv = Val(Prodset.Fields("SalValMtd").Value & "")
                        spc = Val(Prodset.Fields("PftValMtd").Value & "")
                        pc = 0
                        If Not sv = 0 Then pc = spc * 100 / sv
                        Prodset.Fields("PftPcMtd").Value = pc

                        sv = Val(Prodset.Fields("SalValYtd").Value & "")
                        spc = Val(Prodset.Fields("PftValYtd").Value & "")
                        pc = 0
                        If Not sv = 0 Then pc = spc * 100 / sv
                        Prodset.Fields("PftPcYtd").Value = pc

                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then
                            Prodset.Fields("Active").Value = True
                        End If

                        Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        Prodset.Fields("BatchNo").Value = recBatchNo

                        ' This commits the product edit opened after the Seek. The customer-order
                        ' recall below has to call EditRec again before it can change Prodset.
                        If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        'Update Product Group Graph
                        Mth = Month(DueDateDT)
                        Yr = Year(DueDateDT)

                        ' Monthly graph rows are keyed by part, year and month of DueDateDT, and a
                        ' row is created when none matches.
                        PGrphSet.Seek("=", trns, Yr, Mth)
                        If Not PGrphSet.NoMatch Then
                            If EditRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        Else
                            If AddNewRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                            PGrphSet.Fields("Part").Value = trns
                            PGrphSet.Fields("Year").Value = Yr
                            PGrphSet.Fields("Month").Value = Mth
                        End If

                        ' Transfers use a fixed sign (-1 for purchases, +1 for usage) regardless
                        ' of recs. Type "Z" lines leave the graph counters unchanged, but the row
                        ' is still created or updated.
                        If InvType = "T" Then
                            If Businfoset.Fields("TIUsage").Value = False Then
                                Qrec(PGrphSet, "PurchQty", "", Pon * -1)
                                Qrec(PGrphSet, "PurchVal", "", Nett * -1)
                            Else
                                Qrec(PGrphSet, "UsageQty", "", Pon * 1)
                            End If

                        ElseIf InvType = "Z" Then

                        Else

                            Qrec(PGrphSet, "SalesQty", "", Pon * recs)
                            Qrec(PGrphSet, "SalesVal", "", PartAmount * recs)
                            Qrec(PGrphSet, "ProfitVal", "", Profit * recs)

                        End If

                        If UpdateRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        ' The per-area graph mirrors the product graph, keyed by part, CsgnList,
                        ' year and month.
                        If CsgnYN = True Then
                            'Update Consignment Product Group Graph
                            Mth = Month(DueDateDT)
                            Yr = Year(DueDateDT)

                            CsgnGrphSet.Seek("=", trns, CsgnList, Yr, Mth)
                            If Not CsgnGrphSet.NoMatch Then
                                If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            Else
                                If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                CsgnGrphSet.Fields("Part").Value = trns
                                CsgnGrphSet.Fields("Area").Value = CsgnList
                                CsgnGrphSet.Fields("Year").Value = Yr
                                CsgnGrphSet.Fields("Month").Value = Mth
                            End If

                            If InvType = "T" Then
                                If Businfoset.Fields("TIUsage").Value = False Then
                                    Qrec(CsgnGrphSet, "PurchQty", "", Pon * -1)
                                    Qrec(CsgnGrphSet, "PurchVal", "", Nett * -1)
                                Else
                                    Qrec(CsgnGrphSet, "UsageQty", "", Pon * 1)
                                End If
                            ElseIf InvType = "Z" Then

                            Else

                                Qrec(CsgnGrphSet, "SalesQty", "", Pon * recs)
                                Qrec(CsgnGrphSet, "SalesVal", "", PartAmount * recs)
                                Qrec(CsgnGrphSet, "ProfitVal", "", Profit * recs)

                            End If

                            If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        End If

                        'Update Customer Group Graph
                        Mth = Month(DueDateDT)
                        Yr = Year(DueDateDT)

                        ' The customer-group graph is keyed by customer, the product's group code,
                        ' year and month.
                        GpCode = Trim(Prodset.Fields("GrpCode").Value & "")
                        ' A group code that sorts below "0", including an empty one, is filed
                        ' under "BLANK".
                        If GpCode < "0" Then GpCode = "BLANK"

                        CustGrpGrphSet.Seek("=", Trim(PBS.getO(pbsO, 1, "CustCode")), GpCode, Yr, Mth)
                        If Not CustGrpGrphSet.NoMatch Then
                            If EditRec(CustGrpGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        Else
                            If AddNewRec(CustGrpGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                            CustGrpGrphSet.Fields("CustCode").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
                            CustGrpGrphSet.Fields("GrpCode").Value = GpCode
                            CustGrpGrphSet.Fields("Year").Value = Yr
                            CustGrpGrphSet.Fields("Month").Value = Mth

                        End If

                        ' The Trans field receives the signed quantity, not a count of lines.
                        Qrec(CustGrpGrphSet, "Trans", "", Pon * recs)
                        Qrec(CustGrpGrphSet, "SalesVal", "", PartAmount * recs)
                        Qrec(CustGrpGrphSet, "ProfitVal", "", Profit * recs)

                        If UpdateRec(CustGrpGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        ' A line that came from a customer order carries that order's UID. Only
                        ' back orders, customer orders and quotes are recalled here.
                        If (InvType = "I" Or InvType = "T" Or InvType = "Z") And Val(PBS.getO(stkO, ind, "UID")) > 0 Then

                            COrderSet.Seek("=", Val(PBS.getO(stkO, ind, "UID")))
                            If Not COrderSet.NoMatch Then
                                If COrderSet.Fields("Trntype").Value = "BO" Or COrderSet.Fields("Trntype").Value = "CO" Or COrderSet.Fields("Trntype").Value = "QT" Then

                                    ' The order's Source is taken only from the first line and
                                    ' only when it is non-blank, so later lines cannot change
                                    ' trnSource.
                                    If ind = 1 Then
                                        If Trim(COrderSet.Fields("Source").Value & "") > "" Then
                                            trnSource = Trim(COrderSet.Fields("Source").Value & "")
                                        End If
                                    End If

                                    ' The order's own price is used to release the order value, so
                                    ' the release matches what was originally reserved even if the
                                    ' invoice price differs.
                                    SalePrice = Val(COrderSet.Fields("Price").Value & "")

                                    If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    If CsgnYN = True Then
                                        ' The area reservation is released from the order's
                                        ' FromArea when one is set, otherwise from CsgnList. A
                                        ' missing area row aborts the whole update.
                                        Dim CsgnAreaL As String
                                        CsgnAreaL = CsgnList
                                        If Trim(COrderSet.Fields("FromArea").Value & "") > "" Then
                                            CsgnAreaL = Trim(COrderSet.Fields("FromArea").Value & "")
                                        End If

                                        CsgnSet.Seek("=", trns, CsgnAreaL)
                                        If CsgnSet.NoMatch Then
                                            Throw New Exception("Recalled Stktrans FromArea:" & CsgnAreaL & " Not found")
                                        End If
                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                    End If


                                    ' With BOSystem on, a CO order releases its full Ord quantity
                                    ' and value, and a BO order releases its BkOrd quantity and
                                    ' value. A QT order releases neither.
                                    If Infoset.Fields("BOSystem").Value = True Then
                                        If COrderSet.Fields("Trntype").Value & "" = "CO" Then
                                            Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (Val(COrderSet.Fields("Ord").Value & "") * SalePrice)
                                            If Infoset.Fields("COSupply").Value = True Then Prodset.Fields("CommitQty").Value = Val(Prodset.Fields("CommitQty").Value & "") - Val(COrderSet.Fields("Supp").Value & "")

                                            If CsgnYN = True Then
                                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "")
                                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - (Val(COrderSet.Fields("Ord").Value & "") * SalePrice)
                                            End If

                                        End If

                                        If COrderSet.Fields("Trntype").Value & "" = "BO" Then
                                            Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") - Val(COrderSet.Fields("BkOrd").Value & "")
                                            Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") - (Val(COrderSet.Fields("BkOrd").Value & "") * SalePrice)
                                            If CsgnYN = True Then
                                                CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") - Val(COrderSet.Fields("BkOrd").Value & "")
                                                CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") - (Val(COrderSet.Fields("BkOrd").Value & "") * SalePrice)
                                            End If

                                        End If

                                    Else
                                        ' Without BOSystem, the order quantity is released but
                                        ' PsSold stays reserved. With Ord 10, PsSold 4 and both
                                        ' prices 5, CustOrdQty falls by 6 and CustOrdVal by 30.
                                        Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "") + PsSold
                                        Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (Val(COrderSet.Fields("Ord").Value & "") * SalePrice) + (PsSold * UnitPrice)
                                        If CsgnYN = True Then
                                            CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "") + PsSold
                                            CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - (Val(COrderSet.Fields("Ord").Value & "") * SalePrice) + (PsSold * UnitPrice)

                                        End If

                                        ' CommitQty follows the same release-and-keep rule when
                                        ' COSupply is on. Otherwise it is reset to 0.
                                        If Infoset.Fields("COSupply").Value = True Then Prodset.Fields("CommitQty").Value = Val(Prodset.Fields("CommitQty").Value & "") - Val(COrderSet.Fields("Ord").Value & "") + PsSold Else Prodset.Fields("CommitQty").Value = 0
                                    End If

                                    ' Reservations are floored at zero so that over-supply never
                                    ' leaves negative order totals.
                                    If Val(Prodset.Fields("CustOrdQty").Value & "") < 0 Then Prodset.Fields("CustOrdQty").Value = 0
                                    If Val(Prodset.Fields("CustOrdVal").Value & "") < 0 Then Prodset.Fields("CustOrdVal").Value = 0

                                    If CsgnYN = True Then
                                        If Val(CsgnSet.Fields("CustOrdQty").Value & "") < 0 Then CsgnSet.Fields("CustOrdQty").Value = 0
                                        If Val(CsgnSet.Fields("CustOrdVal").Value & "") < 0 Then CsgnSet.Fields("CustOrdVal").Value = 0

                                        ' The area's local figures are refreshed after the
                                        ' release, with the value taken at the product's AveCost.
                                        CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                        CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                    End If

                                    If Val(Prodset.Fields("CommitQty").Value & "") < 0 Then Prodset.Fields("CommitQty").Value = 0

                                    ' StockQty is whichever quantity was settled earlier, the
                                    ' product's or the warehouse area's.
                                    Prodset.Fields("LocalQty").Value = StockQty - Val(Prodset.Fields("CustOrdQty").Value & "")
                                    Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                                    Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    Prodset.Fields("BatchNo").Value = recBatchNo
                                    ' When SyncLocationQty is on, a blank bin location becomes
                                    ' "TBA". The movement is then passed to updateLcnDAO with the
                                    ' order's location as the second location, and its result is
                                    ' kept in multiLocationLine.
                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"

                                        If CsgnYN = False Then
                                            multiLocationLine = updateLcnDAO(trns, "", Trim(Prodset.Fields("Location").Value & ""), Pon * recs, Trim(COrderSet.Fields("Location").Value & ""))
                                        Else
                                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                                ' An empty area location is copied from the product
                                                ' only for the warehouse area. Any other area gets
                                                ' "TBA".
                                                If CsgnList = CsgnWH And Trim(Prodset.Fields("Location").Value & "") > "" Then CsgnSet.Fields("Location").Value = Trim(Prodset.Fields("Location").Value & "") Else CsgnSet.Fields("Location").Value = "TBA"
                                            End If

                                            multiLocationLine = updateLcnDAO(trns, Trim(CsgnSet.Fields("Area").Value & ""), Trim(CsgnSet.Fields("Location").Value & ""), Pon * recs, Trim(COrderSet.Fields("Location").Value & ""))
                                        End If
                                    End If

                                    If CsgnYN = True Then
                                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If

                                    ' With BOSystem on, the recalled order row is always removed,
                                    ' and any shortfall becomes a new BO transaction below.
                                    ' Otherwise, the row is removed when nothing is short. If
                                    ' something is short, the row is rewritten as the outstanding
                                    ' PsSold at the invoice price and tagged with the invoice
                                    ' number.
                                    If Infoset.Fields("BOSystem").Value = True Then
                                        If DeleteRec(COrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If PsSold = 0 Then
                                            If DeleteRec(COrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        Else
                                            If EditRec(COrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                            COrderSet.Fields("Ord").Value = PsSold
                                            COrderSet.Fields("Nett").Value = PsSold * UnitPrice
                                            COrderSet.Fields("CutQty").Value = 0
                                            COrderSet.Fields("CommitQty").Value = 0
                                            COrderSet.Fields("Supp").Value = PsSold

                                            COrderSet.Fields("BkOrd").Value = 0
                                            COrderSet.Fields("SelectYN").Value = False

                                            COrderSet.Fields("RefNote").Value = Trim(InvoiceNo)

                                            If UpdateRec(COrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        End If

                                    End If

                                    ' This commits the second product edit made during the order
                                    ' recall.
                                    If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                End If
                            End If
                        Else
                            ' A line with no recalled order still syncs bin locations, but it
                            ' passes an empty second location to updateLcnDAO. Prodset and CsgnSet
                            ' are re-sought here because earlier steps may have repositioned them.
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                    Prodset.Seek("=", trns)
                                    EditRec(Prodset)
                                    Prodset.Fields("Location").Value = "TBA"
                                    UpdateRec(Prodset)
                                End If

                                If CsgnYN = False Then
                                    multiLocationLine = updateLcnDAO(trns, "", Trim(Prodset.Fields("Location").Value & ""), Pon * recs, "")
                                Else
                                    CsgnSet.Seek("=", trns, CsgnList)
                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                        EditRec(CsgnSet)
                                        If CsgnList = CsgnWH And Trim(Prodset.Fields("Location").Value & "") > "" Then CsgnSet.Fields("Location").Value = Trim(Prodset.Fields("Location").Value & "") Else CsgnSet.Fields("Location").Value = "TBA"
                                        UpdateRec(CsgnSet)
                                    End If
                                    multiLocationLine = updateLcnDAO(trns, Trim(CsgnSet.Fields("Area").Value & ""), Trim(CsgnSet.Fields("Location").Value & ""), Pon * recs, "")
                                End If
                            End If
                        End If

                        If Infoset.Fields("BOSystem").Value = True Then
                            ' With BOSystem on, the unsupplied quantity of an invoice or transfer
                            ' becomes a new back-order transaction through BOSet. The product's
                            ' and area's back-order totals then grow by it. PsSold 2 at UnitPrice
                            ' 7.5 adds 2 and 15.
                            If PsSold > 0 And (InvType = "I" Or InvType = "T") Then
                                If Not TrnUpdateDAO(BOSet, ind, "BO", Sup) Then Throw New Exception("Error TrnUpdate " & errorMessage)

                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                Qrec(Prodset, "BkOrdQty", "", PsSold * 1)
                                Qrec(Prodset, "BkOrdVal", "", PsSold * UnitPrice)
                                UpdateRec(Prodset)

                                If CsgnYN = True Then
                                    CsgnSet.Seek("=", trns, CsgnList)
                                    If Not CsgnSet.NoMatch Then
                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                        CsgnSet.Fields("Part").Value = trns
                                        CsgnSet.Fields("Area").Value = CsgnList

                                    End If

                                    CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") + PsSold
                                    CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") + (PsSold * UnitPrice)
                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                End If
                            End If

                        End If

                        ' When the header names a packing slip, the matching row for customer,
                        ' slip and part is stamped with the invoice details and status "IE". No
                        ' row is created when none matches.
                        If Trim(PBS.getO(pbsO, 1, "PackSlip")) > "" Then

                            COInvSet.Seek("=", Trim(PBS.getO(pbsO, 1, "CustCode")), Trim(PBS.getO(pbsO, 1, "PackSlip")), Trim(Prodset.Fields("Part").Value & ""))
                            If Not COInvSet.NoMatch Then
                                If EditRec(COInvSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                If Trim(PBS.getO(pbsO, 1, "OrderNumber")) > "" Then COInvSet.Fields("OrderNumber").Value = Trim(PBS.getO(pbsO, 1, "OrderNumber"))
                                COInvSet.Fields("InvoiceNumber").Value = InvoiceNo
                                COInvSet.Fields("DateSupplied").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                COInvSet.Fields("QtySupplied").Value = Pon
                                COInvSet.Fields("PriceSupplied").Value = UnitPrice
                                COInvSet.Fields("Status").Value = "IE"


                                If UpdateRec(COInvSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If


                        End If
                    End If

                Else
                    'Tax and Freight Parts etc
                    InvLabour = InvLabour + Nett

                    ' A non-part line that came from a customer order has its order row deleted
                    ' outright, with no stock or reservation change.
                    If Val(PBS.getO(stkO, ind, "UID")) > 0 Then
                        COrderSet.Seek("=", Val(PBS.getO(stkO, ind, "UID")))
                        If Not COrderSet.NoMatch Then
                            If DeleteRec(COrderSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If

                    End If
                End If

                ' Profit was reset to 0 at the top of the loop, so non-part lines add nothing to
                ' InvProfit.
                InvProfit = InvProfit + Profit

                ' Each line, including non-part lines, is recorded as a transaction. Type "T" is
                ' recorded as TI, "Z" as CC, and everything else as IE. Sup tells TrnUpdateDAO
                ' whether the part was found.
                If InvType = "T" Then
                    If Not TrnUpdateDAO(StkSet, ind, "TI", Sup) Then Throw New Exception("Error-TrnUpdate " & errorMessage)
                ElseIf InvType = "Z" Then
                    If Not TrnUpdateDAO(StkSet, ind, "CC", Sup) Then Throw New Exception("Error-TrnUpdate " & errorMessage)
                Else
                    If Not TrnUpdateDAO(StkSet, ind, "IE", Sup) Then Throw New Exception("Error-TrnUpdate " & errorMessage)
                End If

                If InvType = "C" Then


                    ' A credit line that names the transaction it reverses adds its quantity to
                    ' that transaction's RfcQty. A numeric ApplyUID matches by UID, and any other
                    ' value matches by the text ID. Single quotes are doubled inside the SQL
                    ' literals, and Activated999 picks the PBO or PBS schema.
                    If Trim(PBS.getO(stkO, ind, "ApplyUID")) > "" And trns > Space(20) Then

                        If Val(Trim(PBS.getO(stkO, ind, "ApplyUID"))) > 0 Then
                            If Activated999 Then
                                rsSql = "Select * from PBO.Stktrans where UID = " & CStr(Val(Trim(PBS.getO(stkO, ind, "ApplyUID")))) & " And Part = '" & Replace(trns, "'", "''") & "'"
                            Else
                                rsSql = "Select * from PBS.Stktrans where UID = " & CStr(Val(Trim(PBS.getO(stkO, ind, "ApplyUID")))) & " And Part = '" & Replace(trns, "'", "''") & "'"
                            End If
                        Else
                            If Activated999 Then
                                rsSql = "Select * from PBO.Stktrans where ID = '" & Replace(Trim(PBS.getO(stkO, ind, "ApplyUID")), "'", "''") & "' and Part = '" & Replace(trns, "'", "''") & "'"
                            Else
                                rsSql = "Select * from PBS.Stktrans where ID = '" & Replace(Trim(PBS.getO(stkO, ind, "ApplyUID")), "'", "''") & "' and Part = '" & Replace(trns, "'", "''") & "'"
                            End If
                        End If

                        ' The query text is passed through PBS.setDBOpenString with dbLocation
                        ' before Pbsdb opens it.
                        rsSql = PBS.setDBOpenString(rsSql, dbLocation)
                        Dim ApplySet = Pbsdb.OpenRecordset(rsSql)
                        ' Only the current record of the result is edited. With RfcQty 2 and a
                        ' credit of 3, the result is 5. The recordset is closed whether or not a
                        ' row matched.
                        If ApplySet.RecordCount > 0 Then
                            If EditRec(ApplySet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            ApplySet.Fields("RfcQty").Value = Val(ApplySet.Fields("rfcQty").Value & "") + Pon
                            If UpdateRec(ApplySet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If
                        ApplySet.Close()
                    End If

                End If


            Next


            ' Only InvProfit and COGS are rounded to 0.01 here. The other totals keep their
            ' unrounded sums.
            InvProfit = Rounding(InvProfit, 0.01F)
            COGS = Rounding(COGS, 0.01F)

            Return True
        Catch ex As Exception
            ' The log entry names the class and this method, and errorMessage carries the message
            ' back to the caller alongside the False result.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try

    End Function

#End Region


End Class
