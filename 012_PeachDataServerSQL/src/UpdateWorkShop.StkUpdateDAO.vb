' Posts the stock rows of the current document held in stkO to the product, consignment-area and
' monthly graph tables, and accumulates document-level totals in class fields. For each part row
' it first works out tax, ex-tax value and profit from the row's own figures, then, depending on
' InvType, re-costs against the product record and writes sales, stock and profit movements. A
' job-type document ("J") only posts to the JCOrd fields. Every row, part or not, is then handed
' to TrnUpdateDAO. Any failure is logged, leaves its text in errorMessage and makes the function
' return False; Missing.Value from this import pads the unused Seek key arguments.
Imports System.Reflection

Partial Friend Class UpdateWorkShop

    ''' <summary>
    ''' Returns True only when every row has been posted. It expects stkO and pbsO to be filled,
    ''' InvType, GSTInvPrice and the date fields set, and the recordsets open. Prodset's index is
    ''' set here because the loop seeks on it.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Try
            ' Sign multiplier applied to every posted quantity and value, so a credit ("C")
            ' reverses the movements an invoice makes.
            Dim plus As Integer = 1
            ' These totals accumulate across all rows of this call, so they are reset first; a
            ' second call never adds onto an earlier document's figures.
            InvProfit = 0
            COGS = 0
            NSCOGS = 0
            RetailTax = 0
            InvLabour = 0
            InvParts = 0
            partSalestax = 0

            Dim rpSynced As Boolean
            If InvType = "C" Then plus = -1  'credits are negatives
            ' The Prodset.Seek calls below pass only the part code as the key, which matches this
            ' index.
            Prodset.Index = "Part"
            Items = 0

            ' Rows start at index 1, so element 0 is never processed. An array with zero or one
            ' element skips the loop, leaving every total at zero and returning True.
            For o As Integer = 1 To stkO.Length - 1
                Dim pLab As String = getO(stkO, o, "PartsLabour")
                If pLab = "P" Then
                    Dim aPart As String = getO(stkO, o, "Part")
                    rpSynced = False
                    ' Val turns blank or non-numeric text into 0, so a missing field gives a zero
                    ' quantity, cost or value rather than an error.
                    Dim rpQty As Single = Val(getO(stkO, o, "Supp"))
                    Dim rpNewQty As Single = Val(getO(stkO, o, "Bord"))
                    Dim rpCost As Double = Val(getO(stkO, o, "UnitCost"))
                    Dim rpUseRate As Double = Val(getO(stkO, o, "Price"))
                    Dim rpValue As Double = Val(getO(stkO, o, "Nett"))
                    Dim rpPCost As Double
                    Dim rpProfitVal As Double
                    Dim rpTaxValue As Double
                    Dim rpTaxPc As Double
                    ' Tax rate, as a percentage, for the row's tax code.
                    rpTaxPc = TaxpcDAO(getO(stkO, o, "TaxCode"))
                    ' When GSTInvPrice is 0, Nett is ex-tax and tax is added on top: Nett 100 at
                    ' 10% gives tax 10 and an ex-tax value of 100. Otherwise Nett includes tax and
                    ' tax is extracted: Nett 110 at 10% gives 110 / 1.1 * 0.1 = 10 and an ex-tax
                    ' value of 100.
                    If GSTInvPrice = 0 Then
                        rpTaxValue = rpValue * rpTaxPc / 100
                        ' A bill-to marked EXEMPT in the header row pays no tax, whatever the
                        ' row's tax code.
                        If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then rpTaxValue = 0
                        ' Provisional profit from the row's own cost. It is written back to the
                        ' row now, so rows that never reach the product lookup still carry a
                        ' profit figure.
                        rpProfitVal = rpQty * (rpUseRate - rpCost)
                        putO(stkO, o, "Profit", CStr(rpProfitVal))
                        rpPCost = rpValue 'ExTax
                    Else
                        rpTaxValue = rpValue / ((100 + rpTaxPc) / 100) * rpTaxPc / 100
                        If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then rpTaxValue = 0
                        ' In tax-inclusive pricing the extracted tax is taken off profit, because
                        ' the price it is based on includes tax.
                        rpProfitVal = rpQty * (rpUseRate - rpCost) - rpTaxValue
                        putO(stkO, o, "Profit", CStr(rpProfitVal))
                        rpPCost = rpValue - rpTaxValue  'ExTax
                    End If
                    ' Sales tax is summed for every part row, including those with a blank part
                    ' code and those of any document type.
                    partSalestax = partSalestax + rpTaxValue
                    Dim typedDueDate As String = Trim(getO(pbsO, 1, "DueDate"))
                    ' A string compares greater than 20 spaces only when it holds a character
                    ' above a space, so blank or empty part codes skip all stock posting.
                    If aPart > Space(20) Then
                        If InvType = "I" Or InvType = "C" Then  'Invoice
                            ' Item count covers only invoice and credit lines with a quantity
                            ' above 0.01, so zero-quantity lines are not counted.
                            If rpQty > 0.01 Then Items += 1
                            'update the part total qty sold monthtodate and yeartodate
                            'update the part as sold
                            If aPart > Space(20) Or getO(stkO, o, "Desc") > Space(100) Then 'if the part is not blank Or if there is some item description
                                ' Retail tax is summed as Single, so the running total is narrowed
                                ' on every addition.
                                RetailTax = CSng(RetailTax + Val(getO(stkO, o, "RetailTax")))
                                'split between labour and parts
                                If aPart <= Space(20) Or getO(stkO, o, "TaxCode") = "L" Then 'labour
                                    InvLabour = InvLabour + rpValue
                                Else
                                    InvParts = InvParts + rpValue
                                End If
                            End If

                            Dim rpFound As Boolean = False
                            ' Exact-match seek on the part code. The Missing.Value arguments fill
                            ' the remaining key positions the Seek call accepts.
                            Prodset.Seek("=", aPart, Missing.Value, Missing.Value, Missing.Value,
                                         Missing.Value, Missing.Value, Missing.Value,
                                         Missing.Value, Missing.Value, Missing.Value,
                                         Missing.Value, Missing.Value, Missing.Value)
                            ' Only parts that exist in the product table are re-costed and posted.
                            ' A part code that is not found adds nothing to stock, COGS or the
                            ' graphs.
                            If Prodset.NoMatch = False And aPart > Space(20) Then
                                rpSynced = True
                                ' A failed edit throws, so processing stops at this row and the
                                ' Catch below returns False.
                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                ' Re-costing: on an invoice with ReCostItem on, if the product has
                                ' no stock on hand, the line's unit cost becomes the product's new
                                ' average cost, provided it is above 0.
                                If InvType = "I" And Businfoset.Fields("ReCostItem").Value = True And Val(Prodset.Fields("InStkQty").Value & "") = 0 And rpQty > 0 Then
                                    If Val(getO(stkO, o, "UnitCost")) > 0 Then Prodset.Fields("AveCost").Value = Val(getO(stkO, o, "UnitCost"))
                                End If
                                ' A credit tied to an original line, through a UID above 0 or a
                                ' non-blank ApplyUID, keeps the cost on the line rather than the
                                ' product's average.
                                If InvType = "C" And Val(getO(stkO, o, "UnitCost")) > 0 And (Val(getO(stkO, o, "UID")) > 0 Or Trim(getO(stkO, o, "ApplyUID")) > "") Then
                                    rpCost = Val(getO(stkO, o, "UnitCost"))
                                Else
                                    'credit
                                    If Val(Prodset.Fields("AveCost").Value & "") <> 0 And Prodset.Fields("ZeroStock").Value = False Then
                                        ' When more is sold than is on hand, the cost blends the
                                        ' line cost for the shortfall with the average cost for
                                        ' the stock on hand. Example: qty 10, on hand 4, line cost
                                        ' 5, average 6 gives (6*5 + 4*6) / 10 = 5.4. A negative
                                        ' on-hand figure counts as 0, so the whole quantity takes
                                        ' the line cost.
                                        If Businfoset.Fields("ReCostItem").Value = True And rpQty > 0 And rpQty > Val(Prodset.Fields("InStkQty").Value & "") Then
                                            Dim oldLev As Single = Val(Prodset.Fields("InStkQty").Value & "")
                                            If oldLev < 0 Then oldLev = 0
                                            rpCost = (rpQty - oldLev) * rpCost + oldLev * Val(Prodset.Fields("AveCost").Value & "")
                                            rpCost = rpCost / rpQty
                                        Else
                                            ' Otherwise the product's average cost replaces the
                                            ' line cost. This branch is skipped when the average
                                            ' cost is 0 or the product is ZeroStock, which keeps
                                            ' the line's own cost.
                                            rpCost = Val(Prodset.Fields("AveCost").Value & "")
                                        End If
                                        ' The cost is written back to the row, so the consignment
                                        ' profit below and TrnUpdateDAO see the re-costed figure.
                                        putO(stkO, o, "UnitCost", CStr(rpCost))
                                    End If
                                End If
                                If InvType = "C" And ApplyInvoiceNo > "" Then
                                End If
                                ' A row with no tax code takes the product's code. The tax already
                                ' calculated above still used the blank code.
                                If getO(stkO, o, "TaxCode") = "" Then putO(stkO, o, "TaxCode", Trim(Prodset.Fields("TaxCode").Value & ""))
                                'add on the retail tax
                                'Retail tax or 3d tax is part of the cost price not the sell price
                                If rpQty <> 0 Then rpCost = rpCost + Val(getO(stkO, o, "RetailTax")) / rpQty

                                ' Profit is recalculated with the adjusted cost and written back,
                                ' replacing the provisional figure.
                                If GSTInvPrice = 0 Then
                                    rpProfitVal = rpQty * (rpUseRate - rpCost)  'cost is includes retail tax baseketc all cost inc nett extax
                                    putO(stkO, o, "Profit", CStr(rpProfitVal))
                                    rpPCost = rpValue 'ExTax
                                Else
                                    rpProfitVal = rpQty * (rpUseRate - rpCost) - rpTaxValue
                                    putO(stkO, o, "Profit", CStr(rpProfitVal))
                                    rpPCost = rpValue - rpTaxValue  'ExTax
                                End If


                                ' Cost of goods totals are not multiplied by plus, so a credit
                                ' adds to them just as an invoice does. ZeroStock products are
                                ' also summed separately in NSCOGS.
                                If Prodset.Fields("ZeroStock").Value = True Then NSCOGS = NSCOGS + rpQty * rpCost
                                COGS = COGS + rpQty * rpCost
                                'then work out posting of debits nd credits
                                Dim rpSaleNN As Single = Val(Prodset.Fields("InStkQty").Value & "")
                                ' Consignment path: the area record is keyed by part and CsgnList
                                ' and is created when none exists.
                                If CsgnYN Then
                                    CsgnSet.Seek("=", aPart, CsgnList, Missing.Value, Missing.Value,
                                            Missing.Value, Missing.Value, Missing.Value,
                                            Missing.Value, Missing.Value, Missing.Value,
                                            Missing.Value, Missing.Value)
                                    If CsgnSet.NoMatch Then
                                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        CsgnSet.Fields("Part").Value = aPart
                                        CsgnSet.Fields("Area").Value = CsgnList
                                    Else
                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If
                                    ' Each figure is passed to Qrec with the sign from plus. The
                                    ' percentage block below reads back the updated Sal/Pft
                                    ' fields.
                                    Qrec(CsgnSet, "SalQtyMtd", "", rpQty * plus)
                                    Qrec(CsgnSet, "SalQtyYtd", "", rpQty * plus)
                                    Qrec(CsgnSet, "SalValMtd", "", rpPCost * plus)
                                    Qrec(CsgnSet, "SalValYtd", "", rpPCost * plus)
                                    ' Area profit starts from the row's re-costed unit cost and
                                    ' the product-level profit.
                                    Dim rpPAveCost As Double = Val(getO(stkO, o, "UnitCost"))
                                    Dim rpPProfitVal As Double = rpProfitVal
                                    ' With CsgnLocalCosts on, an area average cost above 0.005
                                    ' replaces the row cost in the area's own profit only. The
                                    ' product and graph postings keep rpProfitVal.
                                    If Businfoset.Fields("CsgnLocalCosts").Value = True Then
                                        If Val(CsgnSet.Fields("AveCost").Value & "") > 0.005 Then rpPAveCost = Val(CsgnSet.Fields("AveCost").Value & "")
                                        If GSTInvPrice = 0 Then
                                            rpPProfitVal = rpQty * (rpUseRate - rpPAveCost)
                                        Else
                                            rpPProfitVal = rpQty * (rpUseRate - rpPAveCost) - rpTaxValue
                                        End If
                                    End If
                                    Qrec(CsgnSet, "PftValMtd", "", rpPProfitVal * plus)
                                    Qrec(CsgnSet, "PftValYtd", "", rpPProfitVal * plus)



                                    ' Dates are stored as dd/MMM/yyyy text. The first-sale date is
                                    ' written only while the field does not hold a valid date.
                                    CsgnSet.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    If IsDate(CsgnSet.Fields("FSaleDate").Value) = False Then CsgnSet.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    'change CSGN
                                    Qrec(CsgnSet, "InStkQty", "", -rpQty * plus)
                                    ' An area with no average, last or current cost inherits each
                                    ' one from the product when the product's value is positive.
                                    If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                    If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                    If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                    ' Stock value uses the product's average cost, while LocalVal
                                    ' below uses the area's own average cost.
                                    CsgnSet.Fields("InStkVal").Value = Val(CsgnSet.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                    CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                    ' Local quantity is stock on hand less quantity committed to
                                    ' customer orders.
                                    CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "")
                                    CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")
                                    CsgnSet.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                                    If IsDate(CsgnSet.Fields("FSaleDate").Value) = False Then CsgnSet.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    'update percentages
                                    Dim rpDiv As Double = Val(CsgnSet.Fields("SalValMtd").Value & "")
                                    Dim rpNum As Double = Val(CsgnSet.Fields("PftValMtd").Value & "")
                                    Dim rpPc As Double = 0
                                    ' A margin percent of 0 is stored when sales are 0, avoiding a
                                    ' divide by zero. Example: profit 25 on sales 100 gives 25.
                                    If rpDiv <> 0 Then rpPc = rpNum * 100 / rpDiv
                                    CsgnSet.Fields("PftPcMtd").Value = rpPc
                                    rpDiv = Val(CsgnSet.Fields("SalValYtd").Value & "")
                                    rpNum = Val(CsgnSet.Fields("PftValYtd").Value & "")
                                    rpPc = 0
                                    If rpDiv <> 0 Then rpPc = rpNum * 100 / rpDiv
                                    CsgnSet.Fields("PftPcYtd").Value = rpPc
                                    ' With SyncLocationQty on, blank locations become "TBA" before
                                    ' the location quantity is moved. When CsgnIE equals CsgnWH
                                    ' the product's location is used; otherwise the area's
                                    ' location is used.
                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                        If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                        If CsgnIE = CsgnWH Then
                                            rc = CInt(updateLcnDAO(aPart, CsgnIE, Trim(Prodset.Fields("Location").Value & ""), -rpQty * plus))
                                        Else
                                            rc = CInt(updateLcnDAO(aPart, CsgnIE, Trim(CsgnSet.Fields("Location").Value & ""), -rpQty * plus))
                                        End If
                                    End If
                                    ' The area record must be saved here, because the next Seek
                                    ' moves CsgnSet to the warehouse record and would abandon the
                                    ' edit.
                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    'get Actual In stock for this same area
                                    'is usually zero cause all stock is centrally located in CSGN 1 
                                    CsgnSet.Seek("=", aPart, CsgnWH, Missing.Value, Missing.Value,
                                             Missing.Value, Missing.Value, Missing.Value,
                                             Missing.Value, Missing.Value, Missing.Value,
                                             Missing.Value, Missing.Value)
                                    ' The warehouse area's on-hand quantity feeds the product's
                                    ' LocalQty; it is 0 when no such record exists.
                                    If CsgnSet.NoMatch = False Then rpSaleNN = Val(CsgnSet.Fields("InStkqty").Value & "") Else rpSaleNN = 0
                                    ' With consignment the product's stock is recalculated over
                                    ' all areas by getInStkQtyDAO rather than decremented
                                    ' directly.
                                    Prodset.Fields("InStkQty").Value = getInStkQtyDAO(aPart, "ALL", CsgnYN)
                                Else
                                    ' Without consignment stock is decremented in place: on hand
                                    ' 10, invoice qty 3 gives 7, and a credit of 3 gives 13.
                                    Prodset.Fields("InStkQty").Value = Val(Prodset.Fields("InStkQty").Value & "") - rpQty * plus
                                    rpSaleNN = Val(Prodset.Fields("InStkQty").Value & "")
                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                        rc = CInt(updateLcnDAO(aPart, "", Trim(Prodset.Fields("Location").Value & ""), -rpQty * plus))
                                    End If

                                End If
                                ' Value fields are derived from the updated quantity and the
                                ' possibly re-costed average cost.
                                Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                Prodset.Fields("LocalQty").Value = rpSaleNN - Val(Prodset.Fields("CustOrdQty").Value & "")
                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                If IsDate(Prodset.Fields("FSaleDate").Value) = False Then Prodset.Fields("FSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                                ' Usage and sales quantities move with the same sign as the stock
                                ' change above, but in the opposite direction.
                                Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + rpQty * plus
                                Prodset.Fields("LSaleDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                Qrec(Prodset, "SalQtyMtd", "", rpQty * plus)
                                Qrec(Prodset, "SalQtyYtd", "", rpQty * plus)


                                ' Sales value is the ex-tax figure rpPCost, so tax never inflates
                                ' sales totals or the margin percent.
                                Qrec(Prodset, "SalValMtd", "", rpPCost * plus)
                                Qrec(Prodset, "SalValYtd", "", rpPCost * plus)
                                Qrec(Prodset, "PftValMtd", "", rpProfitVal * plus)
                                Qrec(Prodset, "PftValYtd", "", rpProfitVal * plus)
                                Dim rpDiv2 As Double = Val(Prodset.Fields("SalValMtd").Value & "")
                                Dim rpNum2 As Double = Val(Prodset.Fields("PftValMtd").Value & "")
                                Dim rpPc2 As Double = 0
                                ' Same divide-by-zero guard as the area margins, applied to the
                                ' product's month-to-date and year-to-date figures.
                                If rpDiv2 <> 0 Then rpPc2 = rpNum2 * 100 / rpDiv2
                                Prodset.Fields("PftPcMtd").Value = rpPc2
                                rpDiv2 = Val(Prodset.Fields("SalValYtd").Value & "")
                                rpNum2 = Val(Prodset.Fields("PftValYtd").Value & "")
                                rpPc2 = 0
                                If rpDiv2 <> 0 Then rpPc2 = rpNum2 * 100 / rpDiv2
                                Prodset.Fields("PftPcYtd").Value = rpPc2

                                ' When ActivePartsOnly is set, a part that is sold is marked
                                ' active.
                                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then
                                    Prodset.Fields("Active").Value = True
                                End If
                                Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                Prodset.Fields("BatchNo").Value = recBatchNo
                                ' The product must be saved before the graph seeks below. A failed
                                ' save stops processing with the row's stock change unsaved.
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                'update groups
                                Mth = DueDateDT.Month
                                Yr = DueDateDT.Year
                                ' The monthly part graph is keyed by part, year and month of
                                ' DueDateDT, not PBSDateDT, so sales are bucketed by due date. A
                                ' missing month record is created with its keys.
                                PGrphSet.Seek("=", aPart, Yr, Mth,
                                              Missing.Value, Missing.Value, Missing.Value, Missing.Value,
                                              Missing.Value, Missing.Value, Missing.Value,
                                              Missing.Value)
                                If PGrphSet.NoMatch Then
                                    If AddNewRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    PGrphSet.Fields("Part").Value = aPart
                                    PGrphSet.Fields("Year").Value = Yr
                                    PGrphSet.Fields("Month").Value = Mth
                                Else
                                    If EditRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                                Qrec(PGrphSet, "SalesQty", "", rpQty * plus)
                                Qrec(PGrphSet, "SalesVal", "", rpPCost * plus)
                                Qrec(PGrphSet, "ProfitVal", "", rpProfitVal * plus)
                                If UpdateRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                ' The area graph repeats the monthly posting with the consignment
                                ' area added to the key.
                                If CsgnYN Then
                                    'update groups
                                    Mth = DueDateDT.Month
                                    Yr = DueDateDT.Year
                                    CsgnGrphSet.Seek("=", aPart, CsgnList, Yr, Mth,
                                                     Missing.Value, Missing.Value, Missing.Value,
                                                     Missing.Value, Missing.Value,
                                                     Missing.Value, Missing.Value)
                                    If CsgnGrphSet.NoMatch Then
                                        If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        CsgnGrphSet.Fields("Part").Value = aPart
                                        CsgnGrphSet.Fields("Area").Value = CsgnList
                                        CsgnGrphSet.Fields("Year").Value = Yr
                                        CsgnGrphSet.Fields("Month").Value = Mth
                                    Else
                                        If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If
                                    Qrec(CsgnGrphSet, "SalesQty", "", rpQty * plus)
                                    Qrec(CsgnGrphSet, "SalesVal", "", rpPCost * plus)
                                    Qrec(CsgnGrphSet, "ProfitVal", "", rpProfitVal * plus)
                                    If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                                Mth = DueDateDT.Month
                                Yr = DueDateDT.Year
                                Dim rpGrpCode As String
                                rpGrpCode = Trim(Prodset.Fields("GrpCode").Value & "")
                                ' A blank group code sorts below "0" and is stored as "BLANK", as
                                ' are codes whose first character sorts below "0".
                                If rpGrpCode < "0" Then rpGrpCode = "BLANK"
                                ' The customer-group graph is keyed by the header row's bill-to
                                ' code, product group, year and month. Trans receives the signed
                                ' quantity.
                                CustGrpGrphSet.Seek("=", Trim(getO(pbsO, 1, "BillTo")), rpGrpCode, Yr, Mth,
                                                    Missing.Value, Missing.Value, Missing.Value, Missing.Value,
                                                    Missing.Value, Missing.Value, Missing.Value,
                                                    Missing.Value)
                                If CustGrpGrphSet.NoMatch Then
                                    If AddNewRec(CustGrpGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    CustGrpGrphSet.Fields("CustCode").Value = Trim(getO(pbsO, 1, "BillTo"))
                                    CustGrpGrphSet.Fields("GrpCode").Value = rpGrpCode
                                    CustGrpGrphSet.Fields("Year").Value = Yr
                                    CustGrpGrphSet.Fields("Month").Value = Mth
                                Else
                                    If EditRec(CustGrpGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                                Qrec(CustGrpGrphSet, "Trans", "", rpQty * plus)
                                Qrec(CustGrpGrphSet, "SalesVal", "", rpPCost * plus)
                                Qrec(CustGrpGrphSet, "ProfitVal", "", rpProfitVal * plus)
                                If UpdateRec(CustGrpGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If
                        End If

                        ' For document type "J", only the JCOrd quantity and value are posted.
                        ' Stock on hand, sales history and the graphs are left untouched.
                        If InvType = "J" Then
                            Prodset.Seek("=", aPart, Missing.Value, Missing.Value,
                                          Missing.Value, Missing.Value, Missing.Value, Missing.Value,
                                          Missing.Value, Missing.Value, Missing.Value,
                                          Missing.Value, Missing.Value)
                            ' The NoMatch result of this seek is read again when cost of goods is
                            ' accumulated below.
                            If Prodset.NoMatch = False And aPart > Space(20) Then
                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Qrec(Prodset, "JCOrdQty", "", rpQty * plus)
                                Qrec(Prodset, "JCOrdVal", "", rpPCost * plus)

                                Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If

                            If CsgnYN Then
                                CsgnSet.Seek("=", aPart, CsgnList, Missing.Value, Missing.Value,
                                        Missing.Value, Missing.Value, Missing.Value,
                                        Missing.Value, Missing.Value, Missing.Value,
                                        Missing.Value, Missing.Value)
                                If CsgnSet.NoMatch Then
                                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    CsgnSet.Fields("Part").Value = aPart
                                    CsgnSet.Fields("Area").Value = CsgnList
                                Else
                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                                Qrec(CsgnSet, "JCOrdQty", "", rpQty * plus)
                                Qrec(CsgnSet, "JCOrdVal", "", rpPCost * plus)
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If
                            ' Cost is never re-costed in this path, so the profit here uses the
                            ' row's own unit cost.
                            If GSTInvPrice = 0 Then
                                rpProfitVal = rpQty * (rpUseRate - rpCost)
                                putO(stkO, o, "Profit", CStr(rpProfitVal))
                                rpPCost = rpValue 'ExTax
                            Else
                                rpProfitVal = rpQty * (rpUseRate - rpCost) - rpTaxValue
                                putO(stkO, o, "Profit", CStr(rpProfitVal))
                                rpPCost = rpValue - rpTaxValue  'ExTax
                            End If


                            ' ZeroStock is read only when the product was found. COGS is added
                            ' even for parts not in the product table.
                            If Prodset.NoMatch = False AndAlso Prodset.Fields("ZeroStock").Value = True Then NSCOGS = NSCOGS + rpQty * rpCost
                            COGS = COGS + rpQty * rpCost

                        End If
                    End If
                    ' Profit is summed for every part row, using whichever profit was last worked
                    ' out. That is the provisional one when the product was not found or the
                    ' document type posts no stock.
                    InvProfit = InvProfit + rpProfitVal
                End If

                ' Transaction type code passed on for this row: "QT" when InvType is "Q", "JC"
                ' when it is "J", and "IE" for any other type.
                Dim ckWoTypePN As String = "IE"
                If InvType = "Q" Then ckWoTypePN = "QT"
                If InvType = "J" Then ckWoTypePN = "JC"
                ' The sync flag is reset here for each row. It is True for any part row with a
                ' non-blank code, whether or not the product was found, and False for every other
                ' row.
                If pLab = "P" Then
                    If getO(stkO, o, "Part") > Space(20) Then
                        rpSynced = True
                    Else
                        rpSynced = False
                    End If
                Else
                    rpSynced = False
                End If
                ' Every row, including labour and non-part rows, is passed to TrnUpdateDAO. A
                ' False result stops the loop.
                If Not TrnUpdateDAO(StkSet, o, ckWoTypePN, rpSynced) Then Throw New Exception("Error-TrnUpdate " & errorMessage)
            Next

            ' Only profit and COGS are rounded to 0.01. The other totals keep full precision.
            InvProfit = Rounding(InvProfit, 0.01)
            COGS = Rounding(COGS, 0.01)
            Return True
        Catch ex As Exception
            ' Any failure, including the exceptions thrown above, ends processing at the current
            ' row. It is logged with the class and method name, and its text is kept in
            ' errorMessage for the caller.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
