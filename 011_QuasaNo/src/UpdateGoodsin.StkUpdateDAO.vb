' Posts a received goods-in document to stock. Each line of stkO whose part exists in Prodset
' updates the product's quantity, average, last and current cost, prices and purchase totals. It
' then updates the consignment area record, the monthly purchase history, the alternate-supplier
' record, the matching supplier order line and a GI transaction row in GIStkSet. Header values
' come from row 1 of pbsO, and the flags Recall, GITfr, KitMfg, CsgnYN and DontUpdateSupplier
' decide which of these steps run. When Recall is "R" a line replaces an earlier receipt, so
' quantities and values are posted as differences from the stored GI row. The class-level totals
' are reset and then built up for the caller; a failed record operation throws, is logged and
' makes the function return False.
Partial Friend Class UpdateGoodsin
    ' STOCK UPDATE FOR CENTRAL...ALTSUPPs
    Private Function StkUpdateDAO() As Boolean
        Dim p As Integer
        Dim d As Double = 0.0#, Ln As Integer, co As Single
        ' pb keeps the consignment area as it was when the method started; it keys the area's
        ' monthly history and the WHQty lookup further down.
        Dim pb As String = CsgnList
        ' qty first holds the line's PreTax unit price and, once freight is added, the landed unit
        ' cost. PCost and PVal hold the quantity and value of an earlier receipt being replaced on
        ' a recall, and are zero otherwise. LCost and b hold the product's average cost and stock
        ' quantity before this line.
        Dim PCost As Single, LCost As Single, qty As Double, dt As Date, dd As Date, f As Double, Nett As Double
        Dim j As Integer, Inst As Single, PVal As Double
        Dim x As Single, b As Single, frt As Double
        ' Area-level counterparts of LCost, b and x, used to recompute the consignment record's
        ' own average cost.
        Dim csgnCost As Single, csgnQty As Single, csgnNewQty As Single, csgnF As Double, soQty As Single
        Dim sr As String, SQLx As String, altPart As String, sChar As String

        ' These class-level totals are reset once per call and built up across all lines for the
        ' caller to read afterwards; when ReCostItem is set, NegVariance is instead overwritten
        ' per line.
        NSCogs = 0.0#
        NegVariance = 0.0#
        TotalFloorPlanCost = 0.0#
        DeleteSOParts = ""
        Items = 0
        ' Any exception from here is caught below, including those thrown after a failed EditRec,
        ' AddNewRec or UpdateRec. Records already written for earlier lines are not undone by this
        ' method.
        Try
            ' STK
            For Ln = 1 To stkO.Length - 1
                ' The loop starts at index 1, so element 0 of stkO is never processed. dd (the
                ' ship date written to GI rows) and dt (the last commit date) are reset to the
                ' processing date for each line.
                dd = PBSDateDT
                dt = PBSDateDT
                ' Comparing with twenty spaces skips lines whose part is empty or all spaces. A
                ' line whose part is not found in Prodset is skipped with no GI row written.
                If getO(stkO, Ln, "Part") > Space(20) Then
                    SQLx = getO(stkO, Ln, "Part")
                    d = 0.0
                    Prodset.Seek("=", SQLx)
                    If Not Prodset.NoMatch Then
                        'part and supplier
                        If Trim(SQLx) > "" Then
                            ' Builds a comma-separated list of every matched part, so parts A1
                            ' then B2 give "A1,B2". No duplicate check is made, so a part that is
                            ' on two lines appears twice.
                            If DeleteSOParts > "" Then DeleteSOParts &= ","
                            DeleteSOParts &= Trim(SQLx)
                        End If
                        ' co is the supplied quantity. Items counts only lines with more than 0.01
                        ' supplied, so zero or negative lines are not counted.
                        co = Val(getO(stkO, Ln, "Supp"))
                        If co > 0.01 Then Items += 1
                        Nett = Val(getO(stkO, Ln, "Nett"))
                        If EditRec(Prodset) = False Then
                            Throw (New System.Exception("Error StkUpdate " & errorMessage))
                        End If

                        ' qty holds the PreTax unit price, not a quantity. It later gains the
                        ' per-unit freight and is then used as the landed unit cost.
                        qty = Val(getO(stkO, Ln, "PreTax"))
                        frt = 0.0#
                        PCost = 0.0#
                        PVal = 0.0#
                        ' On a recall, the earlier GI row found by UID supplies PCost (its
                        ' supplied quantity) and PVal (that quantity times its stored price), and
                        ' later postings use co - PCost and Nett - PVal. A line first received as
                        ' 4 at 6 and now as 6 adds 2 to stock and Nett - 24 to value.
                        If Recall = "R" Then
                            If Val(getO(stkO, Ln, "UID")) > 0 Then
                                GIStkSet.Seek("=", Val(getO(stkO, Ln, "UID")))
                                If Not GIStkSet.NoMatch Then
                                    PCost = Val(GIStkSet.Fields("Supp").Value & "")
                                    PVal = Val(GIStkSet.Fields("Supp").Value & "") * Val(GIStkSet.Fields("Price").Value & "")
                                    ' The ship date for the rewritten GI row defaults to the
                                    ' stored due date. It is replaced by the stored ship date only
                                    ' when that is a valid date after 2010.
                                    dd = GIStkSet.Fields("DueDate").Value
                                    If IsDate(GIStkSet.Fields("ShipDate").Value) Then
                                        If Year(GIStkSet.Fields("ShipDate").Value) > 2010 Then
                                            dd = GIStkSet.Fields("ShipDate").Value
                                        End If
                                    End If
                                    ' With ShowSODate set, a recall clears the product's supplier
                                    ' order date.
                                    If Businfoset.Fields("ShowSODate").Value = True Then
                                        Prodset.Fields("SuppordDate").Value = DBNull.Value
                                    End If
                                End If
                            End If
                        End If
                        ' LCost and b capture the product's cost and quantity before this line,
                        ' and both feed the average cost and negative-stock variance below. Inst
                        ' adds only the change in supplied quantity.
                        LCost = Val(Prodset.Fields("AveCost").Value & "")
                        b = Val(Prodset.Fields("InStkQty").Value & "")
                        Inst = b + (co - PCost)
                        Prodset.Fields("InstkQty").Value = Inst
                        ' Last supplier, last purchase date and last invoice are set only for
                        ' positive receipts that are not kit manufacture; the invoice number is
                        ' cut to the field's size.
                        If co > 0 And KitMfg = 0 Then
                            Prodset.Fields("LastSupp").Value = SupplierCode
                            Prodset.Fields("LPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            Prodset.Fields("LastGIInvoice").Value = Mid(getO(pbsO, 1, "InvNo"), 1, Prodset.Fields("LastGIInvoice").Size)
                        End If
                        ' The first purchase date is written only while the field holds no valid
                        ' date, so it is set once.
                        If Not IsDate(Prodset.Fields("FPurDate").Value) Then
                            Prodset.Fields("FpurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        End If
                        ' The header flag accepts "1" or "true" in any letter case.
                        If getO(pbsO, 1, "UpdatePrefSupp") = "1" Or LCase(getO(pbsO, 1, "UpdatePrefSupp")) = "true" Then
                            Prodset.Fields("PrefSupp").Value = SupplierCode
                        End If
                        ' Cost, pricing and purchase totals are skipped for transfers (GITfr = 1)
                        ' and kit manufacture. The stock quantity above and the consignment,
                        ' location and GI steps below still run.
                        If GITfr <> 1 And KitMfg = 0 Then
                            If Not DontUpdateSupplier Then
                                ' For zero-stock items the value change is added to NSCogs,
                                ' because no stock value is kept for them.
                                If Prodset.Fields("ZeroStock").Value = True Then NSCogs += Nett - PVal
                                ' Qrec is passed the difference from any earlier receipt rather
                                ' than the full line, so a recall does not double-count month and
                                ' year purchase totals.
                                Qrec(Prodset, "PurQtyMtd", "", co - PCost)
                                Qrec(Prodset, "PurQtyYtd", "", co - PCost)
                                Qrec(Prodset, "PurValMtd", "", Nett - PVal)
                                Qrec(Prodset, "PurValYtd", "", Nett - PVal)
                            End If
                            ' AllocQty receives the LastCost value held before this receipt
                            ' overwrites it a few lines down.
                            If co > 0 Then Prodset.Fields("AllocQty").Value = Val(Prodset.Fields("LastCost").Value & "")
                            ' Freight is spread per unit, so freight of 20 on 10 supplied gives 2
                            ' per unit. With nothing supplied no freight is added, which also
                            ' avoids dividing by zero.
                            If co > 0 Then
                                frt = Val(getO(stkO, Ln, "Freight")) / co
                            Else
                                frt = 0.0
                            End If
                            ' LastCost gets the landed cost (price plus per-unit freight), while
                            ' CurrCost below gets the price without freight.
                            If co > 0 Then Prodset.Fields("LastCost").Value = qty + frt
                            ' Current cost changes only for an allowed supplier: any supplier
                            ' unless CurrCostOnlyPrefSupp is set, otherwise the preferred supplier
                            ' or when no preferred supplier is set. With MarkupHigherOnly set, it
                            ' also changes only when the new price is higher.
                            If UpdateCurrentCost And co > 0 Then
                                If Businfoset.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(Trim(Prodset.Fields("PrefSupp").Value & "")) = SupplierCode Or Trim(Prodset.Fields("PrefSupp").Value & "") = "" Then
                                    If qty > Val(Prodset.Fields("CurrCost").Value & "") Or Pbsinfoset.Fields("MarkupHigherOnly").Value = False Then
                                        Prodset.Fields("CurrCost").Value = qty
                                    End If
                                End If
                            End If
                            qty += frt
                            ' x is the new stock quantity written above, which is b plus the
                            ' change in supplied quantity.
                            x = Val(Prodset.Fields("InStkQty").Value & "")
                            ' Without ReCostItem, stock that was negative before the receipt adds
                            ' b × (new cost − old average) to the running NegVariance. For
                            ' example, b = -3, old cost 5 and new cost 8 give -9.
                            If Businfoset.Fields("ReCostItem").Value = False Then
                                If b < 0 Then
                                    d = b * (qty - LCost)
                                    NegVariance += d
                                End If
                            End If
                            ' The new cost replaces the average outright when there was no prior
                            ' cost or when the before or after quantity is below one. This keeps
                            ' negative or tiny stock from skewing the weighted average.
                            If LCost = 0.0# Or b < 1 Or x < 1 Then
                                Prodset.Fields("AveCost").Value = qty
                            Else
                                ' Weighted average: 10 in stock at 5 plus 10 supplied at 8, over a
                                ' new quantity of 20, gives (50 + 80) / 20 = 6.5.
                                If PCost = 0.0# Then       'PCost = supp qty
                                    Prodset.Fields("AveCost").Value = (b * LCost + co * qty) / x
                                Else
                                    ' On a recall, the earlier receipt's value is first removed
                                    ' from the old stock value. With b = 10 at 5, PVal = 24, co =
                                    ' 6 at 7 and x = 12, the result is (50 − 24 + 42) / 12 ≈ 5.67.
                                    f = b * LCost - PVal
                                    Prodset.Fields("AveCost").Value = (f + co * qty) / x
                                End If
                            End If
                            ' AllocVal takes the level-1 or level-2 sell price held before the
                            ' line's prices overwrite them.
                            If Infoset.Fields("PriceLvl2").Value = False Then Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price1").Value & "") Else Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price2").Value & "")
                            ' PriceUpdated is stamped only when Price1, Price2 or Price3 changes.
                            ' A change to Price4 to Price6 alone does not stamp it, though all six
                            ' are overwritten.
                            If Val(Prodset.Fields("Price1").Value & "") <> Val(getO(stkO, Ln, "Price1")) Or Val(Prodset.Fields("Price2").Value & "") <> Val(getO(stkO, Ln, "Price2")) Or Val(Prodset.Fields("Price3").Value & "") <> Val(getO(stkO, Ln, "Price3")) Then
                                Prodset.Fields("PriceUpdated").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            End If
                            Prodset.Fields("Price1").Value = Val(getO(stkO, Ln, "Price1"))
                            Prodset.Fields("Price2").Value = Val(getO(stkO, Ln, "Price2"))
                            Prodset.Fields("Price3").Value = Val(getO(stkO, Ln, "Price3"))
                            Prodset.Fields("Price4").Value = Val(getO(stkO, Ln, "Price4"))
                            Prodset.Fields("Price5").Value = Val(getO(stkO, Ln, "Price5"))
                            Prodset.Fields("Price6").Value = Val(getO(stkO, Ln, "Price6"))
                            'Markup
                            If Trim(getO(stkO, Ln, "MU")) > "" Then Prodset.Fields("Markup").Value = Trim(getO(stkO, Ln, "MU"))
                        End If

                        ' For consignment stock, the area record keyed by part and CsgnList is
                        ' edited, or created with its key fields when missing. It gets the same
                        ' purchase and quantity changes as the product.
                        If CsgnYN Then
                            CsgnSet.Seek("=", SQLx, CsgnList)
                            If CsgnSet.NoMatch = False Then
                                If EditRec(CsgnSet) = False Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            Else
                                If AddNewRec(CsgnSet) = False Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                                CsgnSet.Fields("Part").Value = SQLx
                                CsgnSet.Fields("Area").Value = CsgnList
                            End If
                            ' The area's cost and quantity are read before Qrec changes InStkQty,
                            ' so csgnQty is the quantity before and csgnNewQty, read afterwards,
                            ' is the quantity after.
                            csgnCost = Val(CsgnSet.Fields("AveCost").Value & "")
                            csgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                            Qrec(CsgnSet, "PurQtyMtd", "", co - PCost)
                            Qrec(CsgnSet, "PurQtyYtd", "", co - PCost)
                            Qrec(CsgnSet, "PurValMtd", "", Nett - PVal)
                            Qrec(CsgnSet, "PurValYtd", "", Nett - PVal)
                            Qrec(CsgnSet, "InStkQty", "", co - PCost)
                            If co > 0 Then
                                ' qty already includes freight here when the cost branch above
                                ' ran; for a transfer or kit manufacture it is the bare PreTax
                                ' price.
                                CsgnSet.Fields("CurrCost").Value = qty
                                CsgnSet.Fields("LastCost").Value = qty
                                csgnNewQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                ' Uses the same averaging rules as the product, applied to the
                                ' area's own cost and quantities.
                                If csgnCost = 0.0# Or csgnQty < 1 Or csgnNewQty < 1 Then
                                    CsgnSet.Fields("AveCost").Value = qty
                                Else
                                    If PCost = 0.0# Then       'PCost = supp qty
                                        CsgnSet.Fields("AveCost").Value = (csgnQty * csgnCost + co * qty) / csgnNewQty
                                    Else
                                        csgnF = csgnQty * csgnCost - PVal
                                        CsgnSet.Fields("AveCost").Value = (csgnF + co * qty) / csgnNewQty
                                    End If
                                End If
                            End If
                            ' The area's stock value uses the product's average cost, not the
                            ' area's own AveCost computed just above.
                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            ' Zero-stock items keep no area quantity, value or cost.
                            If Prodset.Fields("ZeroStock").Value = True Then
                                CsgnSet.Fields("InStkVal").Value = 0
                                CsgnSet.Fields("InStkQty").Value = 0
                                CsgnSet.Fields("LocalQty").Value = 0
                                CsgnSet.Fields("LocalVal").Value = 0
                                CsgnSet.Fields("AveCost").Value = 0
                                CsgnSet.Fields("LastCost").Value = 0
                            End If
                            CsgnSet.Fields("LPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            If Not IsDate(CsgnSet.Fields("FPurDate").Value) Then CsgnSet.Fields("FPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            ' With SyncLocationQty, blank locations default to "TBA" and the
                            ' quantity change is posted through updateLcnDAO. The line's own
                            ' location wins; otherwise the product's location is used when the
                            ' area is the warehouse CsgnWH, else the area's location.
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                Dim l As String = Trim(getO(stkO, Ln, "Location"))
                                If l = "" Then
                                    If CsgnList = CsgnWH Then l = Trim(Prodset.Fields("Location").Value & "") Else l = Trim(CsgnSet.Fields("Location").Value & "")
                                End If
                                If Not updateLcnDAO(SQLx, Trim(CsgnList), l, co - PCost) Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            End If
                            If UpdateRec(CsgnSet) = False Then
                                Throw (New System.Exception("Error StkUpdate " & errorMessage))
                            End If
                            ' Repositions CsgnSet on the warehouse record of this part. The
                            ' product's InStkQty is then replaced by the all-area total from
                            ' getInStkQtyDAO, overriding the b-plus-change value, although the
                            ' average cost was already computed from that earlier value.
                            CsgnSet.Seek("=", SQLx, CsgnWH)
                            ' GET ESTIMATED INSTK FOR UPDATING PGroup Qty
                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(SQLx, "ALL", CsgnYN)
                        Else
                            ' Without consignment, the location change is posted with an empty
                            ' area, and the location falls back to the product's own.
                            If Businfoset.Fields("SyncLocationQty").Value = True Then        'LOCATION TRANS FOR CENTRAL
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                Dim l As String = Trim(getO(stkO, Ln, "Location"))
                                If l = "" Then l = Trim(Prodset.Fields("Location").Value & "")
                                If Not updateLcnDAO(SQLx, "", l, co - PCost) Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            End If
                        End If
                        ' Stock value is recomputed from the final quantity and average cost.
                        ' Zero-stock items then have their quantity, value and local fields
                        ' cleared but keep their costs.
                        Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        If Prodset.Fields("ZeroStock").Value = True Then
                            Prodset.Fields("InStkVal").Value = 0
                            Prodset.Fields("InStkQty").Value = 0
                            Prodset.Fields("LocalQty").Value = 0
                            Prodset.Fields("LocalVal").Value = 0
                        End If
                        ' Active is only ever set to True here, never cleared.
                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                        Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        ' recBatchNo is the value current before this line. On a recall the GI
                        ' step below may replace it with the stored row's batch number, and that
                        ' value then also carries into later lines.
                        Prodset.Fields("BatchNo").Value = recBatchNo
                        If UpdateRec(Prodset) = False Then
                            Throw (New System.Exception("Error StkUpdate " & errorMessage))
                        End If
                        ' Recall "E" reduces the linked sales order. When Ord is set it uses
                        ' ordered less back-ordered (Ord 10, BOrd 3 gives 7), otherwise the
                        ' supplied quantity, and a negative result is clamped to zero.
                        If Recall = "E" Then
                            If Val(getO(stkO, Ln, "UID")) > 0 Then
                                soQty = co
                                If Val(getO(stkO, Ln, "Ord")) > 0 Then soQty = Val(getO(stkO, Ln, "Ord")) - Val(getO(stkO, Ln, "BOrd"))
                                If soQty < 0 Then soQty = 0.0#
                                If Not SOReduceDAO(Val(getO(stkO, Ln, "UID")), soQty) Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            End If
                        End If
                        ' Monthly purchase history is keyed by part and by the year and month of
                        ' the due date. Mth and Yr are class fields, so they hold the last line's
                        ' period after the loop. Only GITfr = 0 qualifies here, unlike the GITfr
                        ' <> 1 test on costs.
                        If GITfr = 0 And KitMfg = 0 And Not DontUpdateSupplier Then              'GI transfer - do not update supplier details
                            'PGROUP
                            Mth = Month(DueDateDT)
                            Yr = Year(DueDateDT)
                            PGrphSet.Seek("=", SQLx, Yr, Mth)
                            If PGrphSet.NoMatch = False Then
                                If EditRec(PGrphSet) = False Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            Else
                                If AddNewRec(PGrphSet) = False Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                                PGrphSet.Fields("Part").Value = SQLx
                                PGrphSet.Fields("Year").Value = Yr
                                PGrphSet.Fields("Month").Value = Mth
                            End If
                            Qrec(PGrphSet, "PurchQty", "", co - PCost)
                            Qrec(PGrphSet, "PurchVal", "", Nett - PVal)
                            If UpdateRec(PGrphSet) = False Then
                                Throw (New System.Exception("Error StkUpdate " & errorMessage))
                            End If
                            ' The area's monthly history uses pb, the consignment area captured at
                            ' the start of the method.
                            If CsgnYN Then
                                CsgnGrphSet.Seek("=", SQLx, pb, Yr, Mth)
                                If CsgnGrphSet.NoMatch = False Then
                                    If EditRec(CsgnGrphSet) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                Else
                                    If AddNewRec(CsgnGrphSet) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                    CsgnGrphSet.Fields("Part").Value = SQLx
                                    CsgnGrphSet.Fields("Area").Value = pb
                                    CsgnGrphSet.Fields("Year").Value = Yr
                                    CsgnGrphSet.Fields("Month").Value = Mth
                                End If
                                Qrec(CsgnGrphSet, "PurchQty", "", co - PCost)
                                Qrec(CsgnGrphSet, "PurchVal", "", Nett - PVal)
                                If UpdateRec(CsgnGrphSet) = False Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            End If
                        End If                                                    'GITfr
                        ' Alternate-supplier data is kept per part and supplier; a new record
                        ' takes the line's part as SuppProd and the supplier code cut to field
                        ' size. SuppCost changes only for a positive PreTax price, and SuppFOB as
                        ' well when UpdateCurrentCost is set.
                        If GITfr = 0 And Val(getO(stkO, Ln, "Supp")) > 0 And Not DontUpdateSupplier Then              'ALTSUPP
                            If Val(getO(stkO, Ln, "Supp")) > 0 Then
                                altPart = Prodset.Fields("Part").Value & ""
                                Altset.Seek("=", altPart, SupplierCode)
                                If Altset.NoMatch = False Then
                                    If EditRec(Altset) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                Else
                                    If AddNewRec(Altset) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                    Altset.Fields("SuppProd").Value = getO(stkO, Ln, "Part")
                                    Altset.Fields("SuppCode").Value = Mid(SupplierCode, 1, Altset.Fields("SuppCode").Size)
                                End If
                                If getO(stkO, Ln, "SuppPart") > "" Then Altset.Fields("SuppPart").Value = getO(stkO, Ln, "SuppPart")
                                If Val(getO(stkO, Ln, "PreTax")) > 0 Then
                                    Altset.Fields("SuppCost").Value = Val(getO(stkO, Ln, "PreTax"))
                                    If UpdateCurrentCost Then
                                        Altset.Fields("SuppFOB").Value = Val(getO(stkO, Ln, "PreTax"))
                                    End If
                                End If
                                If getO(pbsO, 1, "InvNo") > "" Then Altset.Fields("SuppInv").Value = Mid(getO(pbsO, 1, "InvNo"), 1, Altset.Fields("SuppInv").Size)
                                Altset.Fields("SuppDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                If UpdateRec(Altset) = False Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            End If
                        End If
                        ' Only an existing supplier-order line keyed by supplier, order number and
                        ' part is marked as supplied; nothing is created when it is missing. The
                        ' whole step needs an invoice number.
                        If Trim(getO(pbsO, 1, "InvNo")) > "" Then
                            SOInvSet.Seek("=", SupplierCode, getO(pbsO, 1, "OrderNo"), getO(stkO, Ln, "Part"))
                            If SOInvSet.NoMatch = False Then
                                If EditRec(SOInvSet) = False Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                                If getO(pbsO, 1, "InvNo") > "" Then SOInvSet.Fields("InvoiceNumber").Value = getO(pbsO, 1, "InvNo")
                                SOInvSet.Fields("DateSupplied").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                SOInvSet.Fields("QtySupplied").Value = Val(getO(stkO, Ln, "Supp"))
                                SOInvSet.Fields("PriceSupplied").Value = Val(getO(stkO, Ln, "PreTax"))
                                SOInvSet.Fields("Status").Value = "GI"
                                If UpdateRec(SOInvSet) = False Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            End If
                        End If
                        ' A GI row is written when anything was supplied or ordered, or when the
                        ' line links to an earlier record. On a recall with a UID, the stored GI
                        ' row is edited in place and its batch number taken over. A UID that no
                        ' longer matches, and every other case, adds a new row.
                        If Val(getO(stkO, Ln, "Supp")) <> 0 Or Val(getO(stkO, Ln, "Ord")) <> 0 Or Val(getO(stkO, Ln, "UID")) > 0 Then 'Traceback to GI
                            If Recall = "R" And Val(getO(stkO, Ln, "UID")) > 0 Then
                                GIStkSet.Seek("=", Val(getO(stkO, Ln, "UID")))
                                If GIStkSet.NoMatch = False Then
                                    If EditRec(GIStkSet) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                    recBatchNo = Val(GIStkSet.Fields("BatchNo").Value & "")
                                Else
                                    If AddNewRec(GIStkSet) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                End If
                            Else
                                If AddNewRec(GIStkSet) = False Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            End If
                            ' The ID groups all rows of a receipt by batch number, so batch 125
                            ' gives "GI125".
                            GIStkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
                            If getO(pbsO, 1, "InvNo") > "" Then GIStkSet.Fields("InvNo").Value = Mid(getO(pbsO, 1, "InvNo") & "", 1, GIStkSet.Fields("InvNo").Size)
                            GIStkSet.Fields("Reference").Value = SupplierCode
                            GIStkSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            GIStkSet.Fields("ShipDate").Value = dd.ToString("dd/MMM/yyyy")
                            GIStkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            If getO(pbsO, 1, "OrderNo") > "" Then GIStkSet.Fields("OrderNo").Value = Mid(getO(pbsO, 1, "OrderNo"), 1, GIStkSet.Fields("OrderNo").Size)
                            GIStkSet.Fields("TrnType").Value = "GI"
                            If getO(stkO, Ln, "Part") > "" Then GIStkSet.Fields("Part").Value = Trim(getO(stkO, Ln, "Part"))
                            If getO(stkO, Ln, "Desc") > "" Then GIStkSet.Fields("Desc").Value = Trim(Mid(getO(stkO, Ln, "Desc"), 1, GIStkSet.Fields("Desc").Size))
                            GIStkSet.Fields("Ord").Value = Val(getO(stkO, Ln, "Ord"))
                            GIStkSet.Fields("Supp").Value = Val(getO(stkO, Ln, "Supp"))
                            GIStkSet.Fields("BkOrd").Value = Val(getO(stkO, Ln, "BOrd"))
                            ' Price stores qty, which is the landed cost when freight was applied,
                            ' while PreTaxPrice keeps the line's bare price. CommitVal and
                            ' CommitQty hold the changes against any earlier receipt.
                            GIStkSet.Fields("Price").Value = qty
                            GIStkSet.Fields("PreTaxPrice").Value = Val(getO(stkO, Ln, "PreTax"))
                            GIStkSet.Fields("SalesTax").Value = Val(getO(stkO, Ln, "SalesTax"))
                            GIStkSet.Fields("GST").Value = Val(getO(stkO, Ln, "SalesTax"))
                            GIStkSet.Fields("Nett").Value = Val(getO(stkO, Ln, "Nett"))
                            GIStkSet.Fields("CommitVal").Value = Val(getO(stkO, Ln, "Nett")) - PVal
                            GIStkSet.Fields("CommitQty").Value = Val(getO(stkO, Ln, "Supp")) - PCost
                            ' GrpCode and Location are copied from the product, cut to the GI
                            ' field sizes.
                            If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then GIStkSet.Fields("Grpcode").Value = Mid(Prodset.Fields("GrpCode").Value & "", 1, GIStkSet.Fields("Grpcode").Size)
                            If Trim(Prodset.Fields("Location").Value & "") > "" Then GIStkSet.Fields("Location").Value = Mid(Prodset.Fields("Location").Value & "", 1, GIStkSet.Fields("Location").Size)
                            If Recall > "" Then GIStkSet.Fields("Status").Value = Recall
                            ' Floor-plan cost adds the line's full Nett, not the change, and only
                            ' for items flagged Sample, Air and Sea together.
                            If Prodset.Fields("Sample").Value = True And Prodset.Fields("Air").Value = True And Prodset.Fields("Sea").Value = True Then
                                TotalFloorPlanCost += Val(getO(stkO, Ln, "Nett"))
                            End If
                            ' Location is chosen in rising priority: the product's, then a
                            ' non-warehouse consignment area's, then the line's own. Each one
                            ' overwrites the previous when it is non-blank.
                            If CsgnList > "" And CsgnList <> CsgnWH Then
                                CsgnSet.Seek("=", Trim(getO(stkO, Ln, "Part")), CsgnList)
                                If CsgnSet.NoMatch = False Then
                                    If Trim(CsgnSet.Fields("Location").Value & "") > "" Then GIStkSet.Fields("Location").Value = Mid(Trim(CsgnSet.Fields("Location").Value & ""), 1, GIStkSet.Fields("Location").Size)
                                End If
                            End If
                            If getO(stkO, Ln, "Location") > "" Then GIStkSet.Fields("Location").Value = Mid(getO(stkO, Ln, "Location"), 1, GIStkSet.Fields("Location").Size)
                            If getO(stkO, Ln, "PackSlip") > "" Then GIStkSet.Fields("PackSlip").Value = Trim(getO(stkO, Ln, "PackSlip"))
                            If getO(stkO, Ln, "PKSize") > "" Then GIStkSet.Fields("PackSize").Value = Mid(getO(stkO, Ln, "PkSize"), 1, GIStkSet.Fields("PackSize").Size)
                            If getO(stkO, Ln, "Reference") > "" Then GIStkSet.Fields("LaybyRef").Value = Mid(getO(stkO, Ln, "Reference"), 1, GIStkSet.Fields("LaybyRef").Size)
                            'GET PRODSET
                            GIStkSet.Fields("Instkqty").Value = getInStkQtyDAO(getO(stkO, Ln, "Part"), "ALL", CsgnYN)
                            ' WHQty is the part's quantity in area pb, read after this line's
                            ' updates, next to the all-area total above.
                            GIStkSet.Fields("WHQty").Value = getInStkQtyDAO(getO(stkO, Ln, "Part"), pb, CsgnYN)
                            If getO(stkO, Ln, "SuppPart") > "" Then GIStkSet.Fields("SuppPart").Value = getO(stkO, Ln, "SuppPart")
                            If Val(getO(stkO, Ln, "Freight")) <> 0.0# Then GIStkSet.Fields("Freight").Value = Val(getO(stkO, Ln, "Freight"))
                            ' Lne keeps the line's index in stkO.
                            GIStkSet.Fields("Lne").Value = Ln
                            GIStkSet.Fields("KitUpdated").Value = True
                            If PBSUser > "" Then GIStkSet.Fields("UserID").Value = Mid(PBSUser, 1, GIStkSet.Fields("UserID").Size)
                            GIStkSet.Fields("PartsLabour").Value = "P"
                            GIStkSet.Fields("BatchNo").Value = recBatchNo
                            ' LastComDate comes from the linked stock order's LastComDate when
                            ' that order is found and the date is not null; otherwise it is the
                            ' processing date.
                            dt = PBSDateDT
                            If Val(getO(stkO, Ln, "UID")) > 0 Then   'traceback to SO
                                StkOrderSet.Seek("=", Val(getO(stkO, Ln, "UID")))
                                If StkOrderSet.NoMatch = False Then
                                    If Not IsDBNull(StkOrderSet.Fields("LastComDate").Value) Then
                                        dt = StkOrderSet.Fields("LastComDate").Value
                                    End If
                                End If
                            End If
                            GIStkSet.Fields("LastComDate").Value = dt
                            ' FromArea is the consignment area for consignment receipts and the
                            ' warehouse area CsgnWH otherwise, each written only when non-blank.
                            If CsgnYN Then
                                If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                            Else
                                If CsgnWH > "" Then GIStkSet.Fields("FromArea").Value = CsgnWH
                            End If

                            ' SerialNo holds the first serial followed by "+" when there are
                            ' several, so "A1,B2" gives "A1+"; otherwise it holds the whole text.
                            ' SerialNumbers keeps the full list, and both are cut to field size.
                            sr = Trim(getO(stkO, Ln, "SerialNo"))
                            If sr > "" Then
                                p = InStr(sr, ",")
                                If p > 0 Then GIStkSet.Fields("SerialNo").Value = Left(Mid(sr, 1, p - 1) & "+", GIStkSet.Fields("SerialNo").Size) Else GIStkSet.Fields("SerialNo").Value = Left(sr, GIStkSet.Fields("SerialNo").Size) 'no comma

                                GIStkSet.Fields("SerialNumbers").Value = Left(sr, GIStkSet.Fields("SerialNumbers").Size)
                                Dim serialNumbersRecordSet As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset("SerialNumbers")
                                Dim singleSerialNumber As String = ""
                                ' Splits the list on commas and writes one SerialNumbers record
                                ' per serial with part, supplier, purchase date, invoice and order
                                ' number. The final character is appended before the last record
                                ' is written, so "A1,B2" writes A1 then B2. Spaces after commas
                                ' are kept.
                                For j = 1 To Len(sr)
                                    sChar = Mid(sr, j, 1)
                                    If sChar = "," Or j = Len(sr) Then
                                        If j = Len(sr) Then 'last char
                                            singleSerialNumber &= sChar
                                        End If
                                        AddNewRec(serialNumbersRecordSet)
                                        serialNumbersRecordSet.Fields("SerialNumber").Value = singleSerialNumber
                                        serialNumbersRecordSet.Fields("Part").Value = Trim(getO(stkO, Ln, "Part"))
                                        serialNumbersRecordSet.Fields("SuppCode").Value = SupplierCode
                                        serialNumbersRecordSet.Fields("PurchaseDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                        serialNumbersRecordSet.Fields("PurchaseInvoice").Value = getO(pbsO, 1, "InvNo")
                                        serialNumbersRecordSet.Fields("Reference").Value = getO(pbsO, 1, "OrderNo")
                                        UpdateRec(serialNumbersRecordSet)
                                        singleSerialNumber = ""
                                    Else
                                        singleSerialNumber &= sChar
                                    End If
                                Next
                                ' The serial-number recordset is opened once per line and closed
                                ' here.
                                serialNumbersRecordSet.Close()
                            End If
                            If UpdateRec(GIStkSet) = False Then
                                Throw (New System.Exception("Error StkUpdate " & errorMessage))
                            End If
                            ' With ReCostItem, NegVariance is reset for each line. It is set only
                            ' when stock was negative before and is zero or more after, both costs
                            ' are non-zero, the item is not zero-stock and it has sales this year
                            ' or last year.
                            If Businfoset.Fields("ReCostItem").Value = True Then
                                NegVariance = 0.0#
                                If b < 0 And x >= 0.0# And LCost <> 0.0# And qty <> 0.0# And Prodset.Fields("ZeroStock").Value = False Then
                                    If Val(Prodset.Fields("SalQtyYtd").Value & "") + Val(Prodset.Fields("SalQtyLY").Value & "") > 0.0# Then
                                        d = b * (qty - LCost)
                                        NegVariance = d
                                    End If
                                End If
                                ' A variance of at least 0.05 either way posts two stocktake rows
                                ' whose values sum to it: the negative quantity moved out at the
                                ' old cost and back in at the new cost. With b = -3, old cost 5
                                ' and new cost 8, the rows are 3 at 5 (15) and -3 at 8 (-24),
                                ' netting -9.
                                If Math.Abs(NegVariance) >= 0.05 Then
                                    If AddNewRec(GIStkSet) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                    ' The ID uses the new row's own UID, read straight after
                                    ' AddNewRec.
                                    GIStkSet.Fields("ID").Value = "ST" & Trim(GIStkSet.Fields("UID").Value & "")
                                    GIStkSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                    GIStkSet.Fields("ShipDate").Value = dd.ToString("dd/MMM/yyyy")
                                    GIStkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    GIStkSet.Fields("OrderNo").Value = "NegStk Var"
                                    If getO(pbsO, 1, "InvNo") > "" Then GIStkSet.Fields("InvNo").Value = Mid(getO(pbsO, 1, "InvNo") & "", 1, GIStkSet.Fields("InvNo").Size)
                                    GIStkSet.Fields("Reference").Value = "STOCKTAKE"
                                    ' When GLSalesYN is set and GLCashBasis is not, the reference
                                    ' becomes "STOCKTAKE+" and the row gets GLStatus "PBS".
                                    If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("GLCashBasis").Value = False Then GIStkSet.Fields("Reference").Value = "STOCKTAKE+" : GIStkSet.Fields("GLStatus").Value = "PBS"
                                    GIStkSet.Fields("BatchNo").Value = recBatchNo
                                    GIStkSet.Fields("TrnType").Value = "ST"
                                    If getO(stkO, Ln, "Part") > "" Then GIStkSet.Fields("Part").Value = Trim(getO(stkO, Ln, "Part"))
                                    If getO(stkO, Ln, "Desc") > "" Then GIStkSet.Fields("Desc").Value = Trim(Mid(getO(stkO, Ln, "Desc"), 1, GIStkSet.Fields("Desc").Size))
                                    GIStkSet.Fields("Ord").Value = b * -1
                                    GIStkSet.Fields("Supp").Value = b * -1
                                    GIStkSet.Fields("Price").Value = LCost
                                    GIStkSet.Fields("Nett").Value = Val(GIStkSet.Fields("Price").Value & "") * b * -1
                                    GIStkSet.Fields("CommitVal").Value = Val(GIStkSet.Fields("Price").Value & "") * b * -1
                                    GIStkSet.Fields("CommitQty").Value = b * -1
                                    GIStkSet.Fields("Source").Value = "v12"
                                    GIStkSet.Fields("PartsLabour").Value = "P"
                                    GIStkSet.Fields("RefNote").Value = "NegStkVar:" & SupplierCode
                                    If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                                    If UpdateRec(GIStkSet) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                    ' Second row: the same header fields, with quantity b and the
                                    ' new landed cost as price.
                                    If AddNewRec(GIStkSet) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                    GIStkSet.Fields("ID").Value = "ST" & Trim(GIStkSet.Fields("UID").Value & "")
                                    GIStkSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                    GIStkSet.Fields("ShipDate").Value = dd.ToString("dd/MMM/yyyy")
                                    GIStkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    GIStkSet.Fields("OrderNo").Value = "NegStk Var"
                                    If getO(pbsO, 1, "InvNo") > "" Then GIStkSet.Fields("InvNo").Value = Mid(getO(pbsO, 1, "InvNo") & "", 1, GIStkSet.Fields("InvNo").Size)
                                    GIStkSet.Fields("Reference").Value = "STOCKTAKE"
                                    If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("GLCashBasis").Value = False Then GIStkSet.Fields("Reference").Value = "STOCKTAKE+" : GIStkSet.Fields("GLStatus").Value = "PBS"
                                    GIStkSet.Fields("BatchNo").Value = recBatchNo
                                    GIStkSet.Fields("TrnType").Value = "ST"
                                    If getO(stkO, Ln, "Part") > "" Then GIStkSet.Fields("Part").Value = Trim(getO(stkO, Ln, "Part"))
                                    If getO(stkO, Ln, "Desc") > "" Then GIStkSet.Fields("Desc").Value = Trim(Mid(getO(stkO, Ln, "Desc"), 1, GIStkSet.Fields("Desc").Size))
                                    GIStkSet.Fields("Ord").Value = b
                                    GIStkSet.Fields("Supp").Value = b
                                    GIStkSet.Fields("Price").Value = qty
                                    GIStkSet.Fields("Nett").Value = Val(GIStkSet.Fields("Price").Value & "") * b
                                    GIStkSet.Fields("CommitVal").Value = Val(GIStkSet.Fields("Price").Value & "") * b
                                    GIStkSet.Fields("CommitQty").Value = b
                                    GIStkSet.Fields("Source").Value = "v12"
                                    GIStkSet.Fields("PartsLabour").Value = "P"
                                    GIStkSet.Fields("RefNote").Value = "NegStkVar:" & SupplierCode
                                    If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                                    If UpdateRec(GIStkSet) = False Then
                                        Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                    End If
                                End If
                            End If
                            ' With job-card tracking on and a positive supplied quantity, stktrans
                            ' rows for this part whose ID is "JC" or "CO" followed by the pack
                            ' slip are set to status "R". The JC rows come from Pbsdb and the CO
                            ' rows from Pbodb, and single quotes in the pack slip and part are
                            ' doubled for the SQL text.
                            If Pbsinfoset.Fields("GIJCActiveTracking").Value = True Then
                                If Val(getO(stkO, Ln, "Supp")) >= Val(getO(stkO, Ln, "Supp")) And Val(getO(stkO, Ln, "Supp")) > 0 Then
                                    Dim JbcdSet As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset("Select * from stktrans where id = 'JC" & Replace(Trim(getO(stkO, Ln, "PackSlip")), "'", "''") & "' and Part = '" & Replace(Trim(getO(stkO, Ln, "Part")), "'", "''") & "'")
                                    If JbcdSet.RecordCount > 0 Then
                                        If EditRec(JbcdSet) = False Then
                                            Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                        End If
                                        JbcdSet.Fields("Status").Value = "R"
                                        If UpdateRec(JbcdSet) = False Then
                                            Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                        End If
                                    End If
                                    'Update COMIT
                                    JbcdSet = Pbodb.OpenRecordset("Select * from stktrans where id = 'CO" & Replace(Trim(getO(stkO, Ln, "PackSlip")), "'", "''") & "' and Part = '" & Replace(Trim(getO(stkO, Ln, "Part")), "'", "''") & "'")
                                    If JbcdSet.RecordCount > 0 Then
                                        If EditRec(JbcdSet) = False Then
                                            Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                        End If
                                        JbcdSet.Fields("Status").Value = "R"
                                        If UpdateRec(JbcdSet) = False Then
                                            Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                        End If
                                    End If
                                    JbcdSet.Close()
                                End If

                            End If
                        End If
                        ' When AveVehicleCosts is enabled, parts whose code starts with "MCN-"
                        ' have AveVehiclesCostDAO run for them.
                        If Businfoset.Fields("AveVehicleCosts").Value = True Then
                            If Mid(Prodset.Fields("Part").Value & "", 1, 4) = "MCN-" Then
                                If Not AveVehiclesCostDAO(Prodset.Fields("Part").Value) Then
                                    Throw (New System.Exception("Error StkUpdate " & errorMessage))
                                End If
                            End If
                        End If
                    End If                      'part
                End If                      'Part
            Next
            ' end STK
            StkUpdateDAO = True
        Catch ex As Exception
            ' The log entry names the class and this method, and errorMessage keeps the exception
            ' text for the caller.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            StkUpdateDAO = False
        End Try
    End Function
End Class
