' Posts the stock side of a document held in the stkO rows: for each row it works out sales tax,
' profit and cost of goods, then updates product, consignment, location and monthly graph records
' and hands the row to TrnUpdateDAO. StkUpdateDAO works through state shared with the rest of
' UpdateWorkShop. That state includes InvType, GSTInvPrice, CsgnYN, the open record sets and the
' header row in pbsO. It also includes the totals left in InvProfit, COGS, NSCOGS, RetailTax,
' InvLabour, InvParts, partSalestax, Items and totalHoursCharged. Each record set is written in
' EditRec or AddNewRec, then field changes, then UpdateRec order, and a failed step throws to one
' handler that logs it, sets errorMessage and returns False.
Partial Friend Class UpdateWorkShop

    ''' <summary>
    ''' Returns True only after every row has been processed; rows already written before a failure
    ''' stay written, since nothing here reverses them.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Try
            Dim pqty As Single, part, partlabourorother As String, partbo As Single
            Dim applypart As Boolean, univatamt, universaltaxpc As Double, partgt, partnet, unitcost, partprice, profit As Double, cost As Single
            Dim einvqty As Single, uforn As Double, DueDate, sstr As String, Item As Integer, unetvalue As Double, UnitCostMultiplier As Integer
            Dim dR, dP, bigdec As Double
            ' Per-document totals start from zero here, while totalHoursCharged is only added to,
            ' so it carries whatever value it held before the call.
            InvProfit = 0
            COGS = 0
            NSCOGS = 0
            RetailTax = 0
            InvLabour = 0
            InvParts = 0
            partSalestax = 0
            ' Credits (InvType C) reverse the sign of every quantity and value posted, so stock
            ' goes back up and sales totals go down; e.g. 3 units credited post -3 sales and add 3
            ' to InStkQty.
            UnitCostMultiplier = 1
            If InvType = "C" Then UnitCostMultiplier = -1
            ' The Part index must be active for the Seek calls on part codes below.
            Prodset.Index = "Part"
            Items = 0
            ' Rows start at 1, so element 0 of stkO is never posted.
            For Item = 1 To stkO.Length - 1
                partlabourorother = PBS.getO(stkO, Item, "PartsLabour") 'P;Part L:Labour
                If partlabourorother = "L" Then
                    ' Labour rows only add their Supp quantity to the hours total; they skip all
                    ' stock and tax work.
                    totalHoursCharged = totalHoursCharged + Val(PBS.getO(stkO, Item, "Supp"))
                End If
                If partlabourorother = "P" Then
                    ' Val turns blank or non-numeric fields into 0, so a missing quantity or price
                    ' gives zero profit rather than an error.
                    part = PBS.getO(stkO, Item, "Part") : applypart = False : sstr = PBS.getO(stkO, Item, "Supp") : pqty = Val(sstr) : sstr = PBS.getO(stkO, Item, "Bord") : partbo = Val(sstr) : sstr = PBS.getO(stkO, Item, "UnitCost") : unitcost = Val(sstr) : sstr = PBS.getO(stkO, Item, "Price") : partprice = Val(sstr) : sstr = PBS.getO(stkO, Item, "Nett") : partnet = Val(sstr)
                    ' TaxpcDAO maps the row's tax code to a percentage string; CDbl throws if that
                    ' string is not numeric, which ends the whole update through the handler.
                    sstr = TaxpcDAO(PBS.getO(stkO, Item, "TaxCode"))
                    universaltaxpc = CDbl(sstr)
                    ' With GSTInvPrice zero, Nett excludes tax, so tax is added on top: Nett 100
                    ' at 15 gives 15 tax, and the sales value partgt stays 100.
                    If GSTInvPrice = 0 Then
                        univatamt = partnet * universaltaxpc / 100
                        ' An EXEMPT tax number on the header row zeroes the tax amount for the
                        ' row, though the rate read above is kept.
                        If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then
                            univatamt = 0
                        End If
                        ' First profit estimate from the row's own unit cost, e.g. 2 units at
                        ' price 50 and cost 30 give 40; matched stock parts recompute it further
                        ' down.
                        profit = pqty * (partprice - unitcost)
                        PBS.putO(stkO, Item, "Profit", profit)
                        partgt = partnet
                    Else
                        ' Tax-inclusive prices: the tax is taken back out of Nett, so Nett 115 at
                        ' 15 gives 115 / 1.15 * 0.15 = 15 tax and partgt 100; profit is reduced by
                        ' the same tax.
                        univatamt = partnet / ((100 + universaltaxpc) / 100) * universaltaxpc / 100
                        If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then
                            univatamt = 0
                        End If
                        profit = pqty * (partprice - unitcost) - univatamt
                        PBS.putO(stkO, Item, "Profit", profit)
                        partgt = partnet - univatamt
                    End If
                    ' Tax is totalled for every part row, including rows whose part code is blank.
                    partSalestax = partSalestax + univatamt
                    DueDate = Trim(PBS.getO(pbsO, 1, "DueDate"))
                    ' Blank or all-space part codes fail this comparison, so such rows get no
                    ' stock, graph or COGS updates, yet their profit still reaches InvProfit.
                    If part > Space(20) Then
                        If InvType = "I" Or InvType = "C" Then
                            ' Items counts only rows with a quantity above 0.01, so zero and
                            ' negative quantities are left out.
                            If pqty > 0.01 Then Items = Items + 1
                            If part > Space(20) Or PBS.getO(stkO, Item, "Desc") > Space(100) Then
                                RetailTax = RetailTax + Val(PBS.getO(stkO, Item, "RetailTax")) 'retailtax only valid on records with stock part no or description 27/10/2004
                                ' Inside this branch part has already passed the blank test, so a
                                ' row goes to InvLabour only when its TaxCode is L; all others go
                                ' to InvParts, both at their Nett value.
                                If part <= Space(20) Or PBS.getO(stkO, Item, "TaxCode") = "L" Then
                                    InvLabour = InvLabour + partnet
                                Else
                                    InvParts = InvParts + partnet
                                End If
                            End If
                            applypart = False
                            Prodset.Seek("=", part)
                            ' The applypart value set here is overwritten before TrnUpdateDAO is
                            ' called, so it does not reach that call.
                            If Not Prodset.NoMatch And part > Space(20) Then
                                applypart = True
                                If EditRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                ' Invoicing a part with no stock on hand while recosting is on
                                ' takes the row's positive unit cost as the new average cost,
                                ' before the cost selection below reads AveCost.
                                If InvType = "I" And Businfoset.Fields("ReCostItem").Value = True And Val(Prodset.Fields("InStkQty").Value & "") = 0 And pqty > 0 Then 'borrowing from ghost location
                                    If Val(PBS.getO(stkO, Item, "UnitCost")) > 0 Then Prodset.Fields("AveCost").Value = Val(PBS.getO(stkO, Item, "UnitCost"))
                                End If
                                ' Credits tied to a UID or ApplyUID keep the unit cost on the row
                                ' instead of the product's average cost.
                                If InvType = "C" And Val(PBS.getO(stkO, Item, "UnitCost")) > 0 And _
                                (Val(PBS.getO(stkO, Item, "UID")) > 0 Or Trim(PBS.getO(stkO, Item, "ApplyUID")) > "") Then
                                    unitcost = Val(PBS.getO(stkO, Item, "UnitCost"))
                                ElseIf Not Val(Prodset.Fields("AveCost").Value & "") = 0 And Prodset.Fields("ZeroStock").Value = False Then
                                    ' Selling more than is in stock with recosting on blends the
                                    ' costs: stock on hand at AveCost and the shortfall at the
                                    ' row's cost. Example: 10 sold, 4 in stock, row cost 12,
                                    ' AveCost 10 gives (6*12 + 4*10)/10 = 11.2.
                                    If Businfoset.Fields("ReCostItem").Value = True And pqty > 0 And pqty > Val(Prodset.Fields("InStkQty").Value & "") Then
                                        cost = Val(Prodset.Fields("InStkQty").Value & "")
                                        ' Negative stock counts as none, so the whole quantity
                                        ' takes the row's cost.
                                        If cost < 0 Then cost = 0
                                        unitcost = ((pqty - cost) * unitcost + cost * Val(Prodset.Fields("AveCost").Value & "")) / pqty
                                    Else
                                        unitcost = Val(Prodset.Fields("AveCost").Value & "")
                                    End If
                                    ' The chosen cost is written back to the row before retail tax
                                    ' is added, so the stored UnitCost excludes it.
                                    PBS.putO(stkO, Item, "UnitCost", unitcost)
                                End If
                                If PBS.getO(stkO, Item, "TaxCode") = "" Then PBS.putO(stkO, Item, "TaxCode", Trim(Prodset.Fields("TaxCode").Value & ""))
                                ' Retail tax is spread over the units for costing: RetailTax 6 on
                                ' 3 units adds 2 to each unit cost; with a zero quantity it is
                                ' left out to avoid dividing by zero.
                                If pqty <> 0 Then unitcost = unitcost + Val(PBS.getO(stkO, Item, "RetailTax")) / pqty
                                'recalc Profit in case change to AveCost
                                If GSTInvPrice = 0 Then
                                    ' This replaces the first estimate stored on the row, now
                                    ' including retail tax per unit and any recosting.
                                    profit = pqty * (partprice - unitcost)
                                    PBS.putO(stkO, Item, "Profit", profit)
                                    partgt = partnet
                                Else
                                    profit = pqty * (partprice - unitcost) - univatamt
                                    PBS.putO(stkO, Item, "Profit", profit)
                                    partgt = partnet - univatamt
                                End If
                                ' NSCOGS takes only ZeroStock products while COGS takes every
                                ' matched part; neither applies UnitCostMultiplier.
                                If Prodset.Fields("ZeroStock").Value = True Then NSCOGS = NSCOGS + pqty * unitcost
                                COGS = COGS + pqty * unitcost
                                ' einvqty starts as the product's stock before this row; the
                                ' branches below replace it when stock moves, and it feeds
                                ' LocalQty.
                                einvqty = Val(Prodset.Fields("InStkQty").Value & "")
                                If CsgnYN = True Then
                                    ' The consignment record is keyed by part and CsgnList; a
                                    ' missing one is created with those two keys filled before
                                    ' posting.
                                    CsgnSet.Seek("=", part, CsgnList)
                                    If Not CsgnSet.NoMatch Then
                                        If EditRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                        CsgnSet.Fields("Part").Value = part
                                        CsgnSet.Fields("Area").Value = CsgnList
                                    End If
                                    ' Sales quantities and values go in with the credit sign
                                    ' applied, the same as on the product record.
                                    Qrec(CsgnSet, "SalQtyMtd", "", pqty * UnitCostMultiplier)
                                    Qrec(CsgnSet, "SalQtyYtd", "", pqty * UnitCostMultiplier)
                                    Qrec(CsgnSet, "SalValMtd", "", partgt * UnitCostMultiplier)
                                    Qrec(CsgnSet, "SalValYtd", "", partgt * UnitCostMultiplier)
                                    ' Consignment profit starts as the product profit; with
                                    ' CsgnLocalCosts on, it is recomputed from the consignment's
                                    ' own AveCost when that is above 0.005, otherwise from the
                                    ' row's stored UnitCost, which excludes retail tax.
                                    unetvalue = Val(PBS.getO(stkO, Item, "UnitCost"))
                                    uforn = profit
                                    If Businfoset.Fields("CsgnLocalCosts").Value = True Then
                                        If Val(CsgnSet.Fields("AveCost").Value & "") > 0.005 Then unetvalue = Val(CsgnSet.Fields("AveCost").Value & "")
                                        If GSTInvPrice = 0 Then
                                            uforn = pqty * (partprice - unetvalue)
                                        Else
                                            uforn = pqty * (partprice - unetvalue) - univatamt
                                        End If
                                    End If
                                    Qrec(CsgnSet, "PftValMtd", "", uforn * UnitCostMultiplier)
                                    Qrec(CsgnSet, "PftValYtd", "", uforn * UnitCostMultiplier)
                                    CsgnSet.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    If IsDate(CsgnSet.Fields("FSaleDate").Value) = False Then CsgnSet.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    If Prodset.Fields("ZeroStock").Value = False Then
                                        ' ZeroStock products never change the consignment
                                        ' quantity.
                                        Qrec(CsgnSet, "InStkQty", "", -(pqty * UnitCostMultiplier))
                                    End If
                                    ' Cost fields left at zero on the consignment record are
                                    ' seeded from the product, so a new record starts with the
                                    ' product's costs.
                                    If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                    If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                    If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                    ' InStkVal uses the product's AveCost, while LocalVal below
                                    ' uses the consignment's own AveCost.
                                    CsgnSet.Fields("InStkVal").Value = Val(CsgnSet.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                    CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                    CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                    CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                    CsgnSet.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    If IsDate(CsgnSet.Fields("FSaleDate").Value) = False Then CsgnSet.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    ' Margin percentages are rebuilt from the running totals:
                                    ' sales 200 and profit 50 give 25; a zero sales total stores 0
                                    ' instead of dividing.
                                    dR = Val(CsgnSet.Fields("SalValMtd").Value & "")
                                    dP = Val(CsgnSet.Fields("PftValMtd").Value & "")
                                    bigdec = 0
                                    If Not dR = 0 Then
                                        bigdec = dP * 100 / dR
                                    End If
                                    CsgnSet.Fields("PftPcMtd").Value = bigdec
                                    dR = Val(CsgnSet.Fields("SalValYtd").Value & "")
                                    dP = Val(CsgnSet.Fields("PftValYtd").Value & "")
                                    bigdec = 0
                                    If Not dR = 0 Then
                                        bigdec = dP * 100 / dR
                                    End If
                                    CsgnSet.Fields("PftPcYtd").Value = bigdec
                                    If Prodset.Fields("ZeroStock").Value = False Then 'update csgn location qty
                                        If Businfoset.Fields("SyncLocationQty").Value = True Then 'NOTE creates duplicate location records in csgn file when uses qty sync
                                            ' Blank locations are filled with TBA on both records
                                            ' before the location quantity is moved.
                                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                            If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                            ' When CsgnIE equals CsgnWH the product's location is
                                            ' used, otherwise the consignment record's; the result
                                            ' in rc is not examined here.
                                            If CsgnIE = CsgnWH Then
                                                rc = updateLcnDAO(part, CsgnIE, Trim(Prodset.Fields("Location").Value & ""), -pqty * UnitCostMultiplier)
                                            Else
                                                rc = updateLcnDAO(part, CsgnIE, Trim(CsgnSet.Fields("Location").Value & ""), -pqty * UnitCostMultiplier)
                                            End If
                                        End If
                                    End If
                                    ' The consignment record must be saved before the next Seek,
                                    ' which moves to the CsgnWH record.
                                    If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    CsgnSet.Seek("=", part, CsgnWH)
                                    If Not CsgnSet.NoMatch Then
                                        ' einvqty becomes the CsgnWH record's quantity, or 0 if
                                        ' none exists, so the product's LocalQty reflects that
                                        ' location only.
                                        einvqty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                    Else
                                        einvqty = 0
                                    End If
                                    ' Product InStkQty is rebuilt across all locations by
                                    ' getInStkQtyDAO rather than decremented here.
                                    Prodset.Fields("InStkQty").Value = getInStkQtyDAO(part, "ALL", CsgnYN) 'correct qty to prevent corruption by errors in LCN usage CSgn validated fix 21/9/2004
                                Else
                                    If Prodset.Fields("ZeroStock").Value = False Then 'update global InStkQty
                                        ' Without consignment, product stock is reduced in place:
                                        ' selling 3 of 10 leaves 7, crediting 3 leaves 13.
                                        Prodset.Fields("InStkQty").Value = Val(Prodset.Fields("InStkQty").Value & "") - pqty * UnitCostMultiplier
                                        einvqty = Val(Prodset.Fields("InStkQty").Value & "")
                                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                                            If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                            ' The location update is passed an empty area code in
                                            ' this path.
                                            rc = updateLcnDAO(part, "", Trim(Prodset.Fields("Location").Value & ""), -pqty * UnitCostMultiplier)
                                        End If
                                    End If
                                End If
                                Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                ' LocalQty is einvqty less customer orders; for ZeroStock products
                                ' without consignment einvqty is the stock read before the row.
                                Prodset.Fields("LocalQty").Value = einvqty - Val(Prodset.Fields("CustOrdQty").Value & "")
                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                ' FSaleDate is written only when it holds no valid date, so it
                                ' keeps the first sale; LSaleDate is overwritten every time.
                                If IsDate(Prodset.Fields("FSaleDate").Value) = False Then Prodset.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + pqty * UnitCostMultiplier
                                Prodset.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                Qrec(Prodset, "SalQtyMtd", "", pqty * UnitCostMultiplier)
                                Qrec(Prodset, "SalQtyYtd", "", pqty * UnitCostMultiplier)
                                Qrec(Prodset, "SalValMtd", "", partgt * UnitCostMultiplier)
                                Qrec(Prodset, "SalValYtd", "", partgt * UnitCostMultiplier)
                                ' Profit figures use profit as recomputed with the final unit
                                ' cost.
                                Qrec(Prodset, "PftValMtd", "", profit * UnitCostMultiplier)
                                Qrec(Prodset, "PftValYtd", "", profit * UnitCostMultiplier)

                                dR = Val(Prodset.Fields("SalValMtd").Value & "")
                                dP = Val(Prodset.Fields("PftValMtd").Value & "")
                                bigdec = 0
                                If Not dR = 0 Then
                                    bigdec = dP * 100 / dR
                                End If
                                Prodset.Fields("PftPcMtd").Value = bigdec
                                dR = Val(Prodset.Fields("SalValYtd").Value & "")
                                dP = Val(Prodset.Fields("PftValYtd").Value & "")
                                bigdec = 0
                                If Not dR = 0 Then
                                    bigdec = dP * 100 / dR
                                End If
                                Prodset.Fields("PftPcYtd").Value = bigdec

                                ' With the ActivePartsOnly setting on, any part sold here is
                                ' marked active.
                                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                ' The product is stamped with recBatchNo and saved before graph
                                ' records are touched, so a graph failure leaves the product
                                ' change in place.
                                Prodset.Fields("BatchNo").Value = recBatchNo
                                If UpdateRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                ' Monthly graphs are bucketed by the month and year of DueDateDT,
                                ' not of PBSDateDT used for sale dates.
                                Mth = Month(DueDateDT)
                                Yr = Year(DueDateDT)
                                ' Graph rows are keyed by part, year and month; a missing month is
                                ' created with its keys and then accumulated like an existing one.
                                PGrphSet.Seek("=", part, Yr, Mth)
                                If Not PGrphSet.NoMatch Then
                                    If EditRec(PGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                Else
                                    If AddNewRec(PGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    PGrphSet.Fields("Part").Value = part
                                    PGrphSet.Fields("Year").Value = Yr
                                    PGrphSet.Fields("Month").Value = Mth
                                End If
                                Qrec(PGrphSet, "SalesQty", "", pqty * UnitCostMultiplier)
                                Qrec(PGrphSet, "SalesVal", "", partgt * UnitCostMultiplier)
                                Qrec(PGrphSet, "ProfitVal", "", profit * UnitCostMultiplier)
                                If UpdateRec(PGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                If CsgnYN = True Then
                                    Mth = Month(DueDateDT)
                                    Yr = Year(DueDateDT)
                                    ' The consignment graph adds CsgnList to the key, matching the
                                    ' consignment record.
                                    CsgnGrphSet.Seek("=", part, CsgnList, Yr, Mth)
                                    If Not CsgnGrphSet.NoMatch Then
                                        If EditRec(CsgnGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If AddNewRec(CsgnGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                        CsgnGrphSet.Fields("Part").Value = part
                                        CsgnGrphSet.Fields("Area").Value = CsgnList
                                        CsgnGrphSet.Fields("Year").Value = Yr
                                        CsgnGrphSet.Fields("Month").Value = Mth
                                    End If
                                    Qrec(CsgnGrphSet, "SalesQty", "", pqty * UnitCostMultiplier)
                                    Qrec(CsgnGrphSet, "SalesVal", "", partgt * UnitCostMultiplier)
                                    Qrec(CsgnGrphSet, "ProfitVal", "", profit * UnitCostMultiplier)
                                    If UpdateRec(CsgnGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If
                                Mth = Month(DueDateDT)
                                Yr = Year(DueDateDT)
                                Dim grpcode As String
                                grpcode = Trim(Prodset.Fields("GrpCode").Value & "")
                                ' An empty group code, or one that sorts below "0", is filed under
                                ' BLANK so every customer sale lands in a group.
                                If grpcode < "0" Then grpcode = "BLANK"
                                'cust grp graph stuff here......................
                                CustGrpGrphSet.Seek("=", Trim(PBS.getO(pbsO, 1, "BillTo")), grpcode, Yr, Mth)
                                ' Keyed by the trimmed BillTo from the header row plus group, year
                                ' and month, so all parts of one customer and group share a
                                ' monthly row; Trans takes the signed quantity.
                                If Not CustGrpGrphSet.NoMatch Then
                                    If EditRec(CustGrpGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                Else
                                    If AddNewRec(CustGrpGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    CustGrpGrphSet.Fields("CustCode").Value = Trim(PBS.getO(pbsO, 1, "BillTo"))
                                    CustGrpGrphSet.Fields("GrpCode").Value = grpcode
                                    CustGrpGrphSet.Fields("Year").Value = Yr
                                    CustGrpGrphSet.Fields("Month").Value = Mth
                                End If
                                Qrec(CustGrpGrphSet, "Trans", "", pqty * UnitCostMultiplier)
                                Qrec(CustGrpGrphSet, "SalesVal", "", partgt * UnitCostMultiplier)
                                Qrec(CustGrpGrphSet, "ProfitVal", "", profit * UnitCostMultiplier)
                                If UpdateRec(CustGrpGrphSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If
                        End If

                        ' Job documents move no stock: they only add to job order quantity and
                        ' value on the product and consignment records.
                        If InvType = "J" Then
                            Prodset.Seek("=", part)
                            If Not Prodset.NoMatch And part > Space(20) Then
                                If EditRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                Qrec(Prodset, "JCOrdQty", "", pqty * UnitCostMultiplier)
                                Qrec(Prodset, "JCOrdVal", "", partgt * UnitCostMultiplier)
                                Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                If UpdateRec(Prodset) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If
                            If CsgnYN = True Then
                                CsgnSet.Seek("=", part, CsgnList)
                                If Not CsgnSet.NoMatch Then
                                    If EditRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                Else
                                    If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    CsgnSet.Fields("Part").Value = part
                                    CsgnSet.Fields("Area").Value = CsgnList
                                End If
                                Qrec(CsgnSet, "JCOrdQty", "", pqty * UnitCostMultiplier)
                                Qrec(CsgnSet, "JCOrdVal", "", partgt * UnitCostMultiplier)
                                If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If
                            ' Profit here uses the row's unit cost as read, without recosting or
                            ' retail tax.
                            If GSTInvPrice = 0 Then
                                profit = pqty * (partprice - unitcost)
                                PBS.putO(stkO, Item, "Profit", profit)
                                partgt = partnet
                            Else
                                profit = pqty * (partprice - unitcost) - univatamt
                                PBS.putO(stkO, Item, "Profit", profit)
                                partgt = partnet - univatamt
                            End If
                            ' NoMatch still reflects the Seek on the part above, and AndAlso keeps
                            ' ZeroStock from being read when no product was found; COGS takes the
                            ' row either way.
                            If Not Prodset.NoMatch AndAlso Prodset.Fields("ZeroStock").Value = True Then NSCOGS = NSCOGS + pqty * unitcost
                            COGS = COGS + pqty * unitcost
                        End If
                    End If
                    ' Every part row adds to InvProfit, including blank-part rows and rows of
                    ' types other than I, C and J, such as Q, which only reach this point and
                    ' TrnUpdateDAO.
                    InvProfit = InvProfit + profit
                End If
                Dim Morei As String
                ' The transaction kind passed on is QT for Q, JC for J and IE for everything else,
                ' credits included.
                Morei = "IE"
                If InvType = "Q" Then Morei = "QT"
                If InvType = "J" Then Morei = "JC"
                ' applypart is rebuilt from the part code alone, so a non-blank part counts even
                ' if no product record matched.
                If partlabourorother = "P" Then
                    If PBS.getO(stkO, Item, "Part") > Space(20) Then
                        applypart = True
                    Else
                        applypart = False
                    End If
                Else
                    applypart = False
                End If
                ' Every row, labour and other rows included, is passed to TrnUpdateDAO after its
                ' stock effects are posted.
                If TrnUpdateDAO(StkSet, Item, Morei, applypart) = False Then Throw New System.Exception("Error-TrnUpdate " & errorMessage)
            Next Item
            ' Only InvProfit and COGS are rounded to cents; the other totals keep full precision.
            InvProfit = Rounding(InvProfit, 0.01)
            COGS = Rounding(COGS, 0.01)
            StkUpdateDAO = True
        Catch ex As Exception
            ' Logs class and method name with the message and leaves it in errorMessage for the
            ' caller; the earlier row updates are not undone.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
