' Posts a supplier consignment receipt: each stock line in stkO updates the product,
' supplier-consignment and (when CsgnYN is set) consignment-area records, then writes a goods-in
' row, all through record sets and settings held on the class. Header values such as SuppCode,
' InvNo and OrderNo come from row 1 of pbsO. On a recall ("R") the quantity and value already held
' on the referenced goods-in row are subtracted, so only the difference is posted. Each product is
' opened for edit first and saved only after the consignment and location work, and the goods-in
' row is written last. NSCogs and NegVariance are class-level totals reset at the start of each
' run.
Partial Friend Class UpdateSupplierCsgn

    ''' <summary>
    ''' Returns True once every line is posted. Any failed seek-edit-add-update step throws; the
    ''' catch logs it, copies the message to PBS.errorMessage and returns False, with earlier lines
    ''' already saved. The Seek calls need the record sets open on indexes matching their key lists.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean

        'UPDATEITEMS

        Dim NewQty As Single, NewStkQty As Single, CurrQty As Single, WHInStk As Single
        Dim i As Integer, SuppliedQty As Single, UnivQty As Single, LastCost As Double, LineFreight As Double
        Dim AveCost As Single
        Dim TotalPrice As Double, UnivTotal As Double
        Dim tStr As String, tLoc As String, GoodCsgn As Boolean
        Dim CommitVal As Double = 0

        ' Keeps the starting CsgnList, which is later used to read the area quantity stored in the
        ' goods-in WHQty field.
        tStr = CsgnList
        GoodCsgn = True


        ' NegVariance builds up across all lines in this call; each line adds its own CommitVal
        ' when stock was negative before the receipt.
        NSCogs = 0
        NegVariance = 0



        Try
            ' The loop starts at index 1, so entry 0 of stkO is never posted.
            For i = 1 To stkO.Length - 1
                ' This is a string comparison, so a part that is empty or only spaces sorts below
                ' Space(20) and the line is skipped.
                If PBS.getO(stkO, i, "Part") > Space(20) Then

                    'Set Part & AveCost
                    tLoc = PBS.getO(stkO, i, "Part")

                    ' Reset for each line so the goods-in row stores only this line's
                    ' negative-stock variance.
                    CommitVal = 0

                    'Check there is a valid entry
                    Prodset.Seek("=", tLoc)
                    ' A part missing from Prodset is skipped entirely: no stock change and no
                    ' goods-in row.
                    If Prodset.NoMatch = False Then

                        SuppliedQty = Val(PBS.getO(stkO, i, "Supp"))
                        TotalPrice = Val(PBS.getO(stkO, i, "Nett"))
                        ' Prodset stays in edit mode through the rest of the line and is saved
                        ' once, after the consignment and location updates.
                        If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        ' Per-unit pre-tax cost. Freight is added to it later, but only in the
                        ' cost-update branch.
                        LastCost = Val(PBS.getO(stkO, i, "PreTax"))
                        LineFreight = 0
                        UnivQty = 0
                        UnivTotal = 0


                        ' Backs out the quantity on the recalled goods-in row. For example, an
                        ' earlier posting of 10 re-posted as 12 gives a net of 12 - 10 = +2 for
                        ' every stock and consignment figure below.
                        If Recall = "R" Then
                            If Val(PBS.getO(stkO, i, "UID")) > 0 Then
                                GIStkSet.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                                If GIStkSet.NoMatch = False Then
                                    UnivQty = Val(GIStkSet.Fields("Supp").Value & "")
                                    UnivTotal = Val(GIStkSet.Fields("Supp").Value & "") * Val(GIStkSet.Fields("Price").Value & "")

                                    ' When ShowSODate is on, a recall also clears the product's
                                    ' supplier order date.
                                    If Businfoset.Fields("ShowSODate").Value = True Then
                                        Prodset.Fields("SuppordDate").Value = DBNull.Value
                                    End If
                                End If
                            End If
                        End If

                        AveCost = Val(Prodset.Fields("AveCost").Value & "")

                        ' NewQty keeps the stock level from before this receipt. The
                        ' negative-stock and average-cost checks below rely on it.
                        NewQty = Val(Prodset.Fields("InStkQty").Value & "")

                        NewStkQty = NewQty + (SuppliedQty - UnivQty)

                        Prodset.Fields("InstkQty").Value = NewStkQty
                        Prodset.Fields("SuppCsgnQty").Value = Val(Prodset.Fields("SuppCsgnQty").Value & "") + (SuppliedQty - UnivQty)

                        'update supplier csgn qty
                        suppcsgnset.Seek("=", tLoc, DBNull.Value, Trim(PBS.getO(pbsO, 1, "SuppCode")))
                        If suppcsgnset.NoMatch Then
                            If AddNewRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)
                            suppcsgnset.Fields("Part").Value = tLoc
                            suppcsgnset.Fields("CsgnArea").Value = DBNull.Value
                            suppcsgnset.Fields("SuppCode").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
                        Else
                            If EditRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)
                        End If

                        suppcsgnset.Fields("InStkQty").Value = Val(suppcsgnset.Fields("InStkQty").Value & "") + (SuppliedQty - UnivQty)
                        ' The value is added at LastCost as it stands now, without freight. The
                        ' area-level row later in this method may use the cost after freight.
                        suppcsgnset.Fields("InStkVal").Value = Val(suppcsgnset.Fields("InStkVal").Value & "") + ((SuppliedQty - UnivQty) * LastCost)
                        If UpdateRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)


                        If SuppliedQty > 0 And KitMfg = 0 Then

                        End If
                        If Not IsDate(Prodset.Fields("FPurDate").Value) Then

                        End If
                        ' Saved before PrefSupp is overwritten so the current-cost test below can
                        ' still see the earlier preferred supplier.
                        Dim OldPrefSupp As String = Trim(Prodset.Fields("PrefSupp").Value & "")
                        Prodset.Fields("PrefSupp").Value = SupplierCode


                        ' Cost, average and price updates run only when GITfr is not 1 and KitMfg
                        ' is 0. Otherwise LastCost stays without freight for the rest of the line.
                        If GITfr <> 1 And KitMfg = 0 Then

                            If SuppliedQty > 0 Then
                                ' AllocQty receives the product's last cost from before this
                                ' receipt, since LastCost is overwritten just below.
                                Prodset.Fields("AllocQty").Value = Val(Prodset.Fields("LastCost").Value & "")
                            End If

                            ' Freight is spread over the units received. For example, Freight 30
                            ' over 10 units gives 3 per unit. The guard avoids dividing by zero
                            ' when nothing was supplied.
                            If SuppliedQty > 0 Then
                                'MUST BE SURE TO ENTER FREIGHT FIRST FOR KIT AND BULK ITEMS
                                LineFreight = Val(PBS.getO(stkO, i, "Freight")) / SuppliedQty
                            Else
                                LineFreight = 0
                            End If

                            If SuppliedQty > 0 Then
                                Prodset.Fields("LastCost").Value = LastCost + LineFreight

                            End If

                            ' CurrCost is set from the cost without freight; LastCost on the
                            ' product includes freight.
                            If UpdateCurrentCost = True And SuppliedQty > 0 Then

                                ' This test reads the product's earlier preferred supplier, saved
                                ' before PrefSupp was set to SupplierCode above.
                                If Businfoset.Fields("CurrCostOnlyPrefSupp").Value = False _
                                Or UCase(OldPrefSupp) = SupplierCode _
                                Or OldPrefSupp = "" _
                            Then

                                    'NEED TO KEEP TRACK OF HIGHER COSTS
                                    If LastCost > Val(Prodset.Fields("CurrCost").Value & "") Or Pbsinfoset.Fields("MarkupHigherOnly").Value = False Then
                                        Prodset.Fields("CurrCost").Value = LastCost
                                    End If

                                End If

                            End If

                            'Current Average Cost
                            LastCost = LastCost + LineFreight

                            ' Read back after the receipt was added, so CurrQty equals NewStkQty.
                            CurrQty = Val(Prodset.Fields("InStkQty").Value & "")

                            If NewQty < 0 Then
                                ' LastCost now includes freight. For example, with stock at -4
                                ' before the receipt, a cost of 12 and an average of 10, CommitVal
                                ' is -4 × (12 - 10) = -8.
                                CommitVal = (NewQty * (LastCost - AveCost))
                                NegVariance = NegVariance + CommitVal
                            End If

                            ' The average is reset to the new cost when there is no average yet or
                            ' stock was below 1 before or after the receipt. Otherwise the stored
                            ' average is kept.
                            If AveCost = 0 Or NewQty < 1 Or CurrQty < 1 Then
                                Prodset.Fields("AveCost").Value = LastCost
                            Else

                            End If

                            ' AllocVal keeps the selling price from before the new prices are
                            ' written: Price2 when PriceLvl2 is set, otherwise Price1.
                            If Infoset.Fields("PriceLvl2").Value = False Then
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price1").Value & "")
                            Else
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price2").Value & "")
                            End If

                            ' Only a change in Price1 to Price3 stamps PriceUpdated. Changes in
                            ' Price4 to Price6 are written without stamping it.
                            If Val(Prodset.Fields("Price1").Value & "") <> Val(PBS.getO(stkO, i, "Price1")) _
                            Or Val(Prodset.Fields("Price2").Value & "") <> Val(PBS.getO(stkO, i, "Price2")) _
                            Or Val(Prodset.Fields("Price3").Value & "") <> Val(PBS.getO(stkO, i, "Price3")) Then
                                Prodset.Fields("PriceUpdated").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            End If

                            Prodset.Fields("Price1").Value = Val(PBS.getO(stkO, i, "Price1"))
                            Prodset.Fields("Price2").Value = Val(PBS.getO(stkO, i, "Price2"))
                            Prodset.Fields("Price3").Value = Val(PBS.getO(stkO, i, "Price3"))
                            Prodset.Fields("Price4").Value = Val(PBS.getO(stkO, i, "Price4"))
                            Prodset.Fields("Price5").Value = Val(PBS.getO(stkO, i, "Price5"))
                            Prodset.Fields("Price6").Value = Val(PBS.getO(stkO, i, "Price6"))

                            ' Markup is overwritten only when the line carries a non-blank MU.
                            If Trim(PBS.getO(stkO, i, "MU")) > "" Then Prodset.Fields("Markup").Value = Trim(PBS.getO(stkO, i, "MU"))

                        End If

                        ' Repeats the stock posting for the consignment area CsgnList, keyed by
                        ' part and area. A missing area row is created.
                        If CsgnYN Then

                            CsgnSet.Seek("=", tLoc, CsgnList)
                            If CsgnSet.NoMatch = False Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Else
                                If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                                CsgnSet.Fields("Part").Value = tLoc
                                CsgnSet.Fields("Area").Value = CsgnList
                            End If

                            Dim Average As Single
                            Dim tCurrentQty As Single

                            ' Both values are read before the quantity is added, so they hold the
                            ' area's figures from before the receipt.
                            Average = Val(CsgnSet.Fields("AveCost").Value & "")
                            tCurrentQty = Val(CsgnSet.Fields("InStkQty").Value & "")

                            ' The net quantity goes to Qrec for the area's InStkQty. The tPrevQty
                            ' read below happens after this call.
                            Qrec(CsgnSet, "InStkQty", "", SuppliedQty - UnivQty)

                            CsgnSet.Fields("SuppCsgnQty").Value = Val(CsgnSet.Fields("SuppCsgnQty").Value & "") + (SuppliedQty - UnivQty)

                            'update supplier csgn qty
                            suppcsgnset.Seek("=", tLoc, CsgnList, Trim(PBS.getO(pbsO, 1, "SuppCode")))
                            ' This is the area-level supplier-consignment row, keyed by CsgnList
                            ' instead of the null area used for the product-level row.
                            If suppcsgnset.NoMatch Then
                                If AddNewRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)
                                suppcsgnset.Fields("Part").Value = tLoc
                                suppcsgnset.Fields("CsgnArea").Value = CsgnList
                                suppcsgnset.Fields("SuppCode").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
                            Else
                                If EditRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)
                            End If

                            suppcsgnset.Fields("InStkQty").Value = Val(suppcsgnset.Fields("InStkQty").Value & "") + (SuppliedQty - UnivQty)
                            ' Here LastCost includes per-unit freight when the cost-update branch
                            ' ran.
                            suppcsgnset.Fields("InStkVal").Value = Val(suppcsgnset.Fields("InStkVal").Value & "") + ((SuppliedQty - UnivQty) * LastCost)
                            If UpdateRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)

                            If SuppliedQty > 0 Then
                                CsgnSet.Fields("CurrCost").Value = LastCost
                                CsgnSet.Fields("LastCost").Value = LastCost
                                'Current Average Cost
                                Dim tPrevQty As Single
                                tPrevQty = Val(CsgnSet.Fields("InStkQty").Value & "")

                                ' Same reset rule as the product average, applied to the area's
                                ' own figures.
                                If Average = 0 Or tCurrentQty < 1 Or tPrevQty < 1 Then
                                    CsgnSet.Fields("AveCost").Value = LastCost
                                Else

                                End If
                            End If

                            ' The area value uses the product's average cost, not the area's.
                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                            Dim Total As Single

                            Total = Val(CsgnSet.Fields("InStkqty").Value & "")

                            'FORMSIMPLE
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                ' Blank locations default to "TBA" so updateLcnDAO always receives
                                ' a location name.
                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                    CsgnSet.Fields("Location").Value = "TBA"
                                End If
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                    Prodset.Fields("Location").Value = "TBA"
                                End If

                                'Adjust the location qty in line with the adjustment the total
                                If CsgnList = CsgnWH Then
                                    ' The warehouse area is posted to the product's location;
                                    ' other areas use their own location.
                                    If Not updateLcnDAO(tLoc, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), SuppliedQty - UnivQty) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                Else
                                    If Not updateLcnDAO(tLoc, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), SuppliedQty - UnivQty) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If

                            End If

                            ' Saved before the next Seek moves CsgnSet to the warehouse row.
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                            CsgnSet.Seek("=", tLoc, CsgnWH)
                            If CsgnSet.NoMatch = False Then
                                WHInStk = Val(CsgnSet.Fields("InStkqty").Value & "")
                            Else
                                WHInStk = 0
                            End If

                            ' Replaces the product total set earlier with the sum over all areas
                            ' from getInStkQtyDAO.
                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(tLoc, "ALL", CsgnYN)
                        Else

                            ' Without consignment areas, the location quantity is posted with an
                            ' empty area against the product's location.
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then
                                    Prodset.Fields("Location").Value = "TBA"
                                End If

                                If Not updateLcnDAO(tLoc, "", Trim(Prodset.Fields("Location").Value & ""), SuppliedQty - UnivQty) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                            WHInStk = Val(Prodset.Fields("InStkQty").Value & "")

                        End If
                        '*********************************************

                        Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        ' With ActivePartsOnly on, receiving stock marks the product active.
                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then
                            Prodset.Fields("Active").Value = True
                        End If

                        ' Dates are stored as dd/MMM/yyyy text.
                        Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        Prodset.Fields("BatchNo").Value = recBatchNo

                        ' The single save of every product change made for this line.
                        If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                        'GIStkSet
                        If Val(PBS.getO(stkO, i, "Supp")) <> 0 Or Val(PBS.getO(stkO, i, "Ord")) <> 0 Or Val(PBS.getO(stkO, i, "UID")) > 0 Then
                            'SB0837 - create new GoodsIn record even if UID > 0
                            If Recall = "R" And Val(PBS.getO(stkO, i, "UID")) > 0 Then
                                ' On a recall, the existing goods-in row is edited and its batch
                                ' number is copied into the class-level recBatchNo. Later lines in
                                ' the same call then use that batch for both product and goods-in
                                ' rows.
                                GIStkSet.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                                If GIStkSet.NoMatch = False Then
                                    If EditRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    recBatchNo = Val(GIStkSet.Fields("BatchNo").Value & "")
                                Else
                                    ' A recalled UID with no matching row falls back to a new
                                    ' goods-in row.
                                    If AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            Else
                                If AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If

                            ' Str puts a leading space before a positive number, which Trim
                            ' removes. For example, batch 57 gives "SC57".
                            GIStkSet.Fields("ID").Value = "SC" & Trim(Str(recBatchNo))
                            ' Mid$ cuts text to the field's declared Size so the update isn't
                            ' rejected for length.
                            If PBS.getO(pbsO, 1, "InvNo") > "" Then GIStkSet.Fields("InvNo").Value = Mid$(PBS.getO(pbsO, 1, "InvNo"), 1, GIStkSet.Fields("InvNo").Size)

                            GIStkSet.Fields("Reference").Value = SupplierCode
                            GIStkSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            GIStkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                            If PBS.getO(pbsO, 1, "OrderNo") > "" Then GIStkSet.Fields("OrderNo").Value = Mid$(PBS.getO(pbsO, 1, "OrderNo"), 1, GIStkSet.Fields("OrderNo").Size)

                            GIStkSet.Fields("TrnType").Value = "SC"

                            If PBS.getO(stkO, i, "Part") > "" Then GIStkSet.Fields("Part").Value = Trim(PBS.getO(stkO, i, "Part"))

                            If PBS.getO(stkO, i, "Desc") > "" Then _
                            GIStkSet.Fields("Desc").Value = Trim(Mid$(PBS.getO(stkO, i, "Desc"), 1, GIStkSet.Fields("Desc").Size))

                            GIStkSet.Fields("Ord").Value = Val(PBS.getO(stkO, i, "Ord"))
                            GIStkSet.Fields("Supp").Value = Val(PBS.getO(stkO, i, "Supp"))
                            GIStkSet.Fields("BkOrd").Value = Val(PBS.getO(stkO, i, "BOrd"))

                            ' Price is the cost after freight when the cost-update branch ran;
                            ' PreTaxPrice is the raw line cost.
                            GIStkSet.Fields("Price").Value = LastCost
                            GIStkSet.Fields("PreTaxPrice").Value = Val(PBS.getO(stkO, i, "PreTax"))
                            GIStkSet.Fields("SalesTax").Value = Val(PBS.getO(stkO, i, "SalesTax"))
                            ' SalesTax and GST both receive the line's SalesTax value.
                            GIStkSet.Fields("GST").Value = Val(PBS.getO(stkO, i, "SalesTax"))
                            GIStkSet.Fields("Nett").Value = Val(PBS.getO(stkO, i, "Nett"))

                            ' Non-zero only when the product had negative stock before this
                            ' receipt.
                            GIStkSet.Fields("CommitVal").Value = CommitVal

                            If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then GIStkSet.Fields("Grpcode").Value = Mid$(Prodset.Fields("GrpCode").Value & "", 1, GIStkSet.Fields("Grpcode").Size)

                            If Trim(Prodset.Fields("Location").Value & "") > "" Then
                                GIStkSet.Fields("Location").Value = Mid$(Prodset.Fields("Location").Value & "", 1, GIStkSet.Fields("Location").Size)
                            End If

                            ' For an area other than the warehouse, that area's own location, if
                            ' set, replaces the product location.
                            If CsgnList > "" And CsgnList <> CsgnWH Then
                                CsgnSet.Seek("=", Trim(PBS.getO(stkO, i, "Part")), CsgnList)
                                If CsgnSet.NoMatch = False Then
                                    If Trim(CsgnSet.Fields("Location").Value & "") > "" Then GIStkSet.Fields("Location").Value = Mid$(Trim(CsgnSet.Fields("Location").Value & ""), 1, GIStkSet.Fields("Location").Size)
                                Else
                                End If
                            End If

                            If PBS.getO(stkO, i, "PackSlip") > "" Then _
                            GIStkSet.Fields("PackSlip").Value = Trim(PBS.getO(stkO, i, "PackSlip"))

                            If PBS.getO(stkO, i, "PKSize") > "" Then _
                            GIStkSet.Fields("PackSize").Value = Mid$(PBS.getO(stkO, i, "PkSize"), 1, GIStkSet.Fields("PackSize").Size)
                            If PBS.getO(stkO, i, "Reference") > "" Then _
                            GIStkSet.Fields("LaybyRef").Value = Mid(PBS.getO(stkO, i, "Reference"), 1, GIStkSet.Fields("LaybyRef").Size)

                            ' Both figures are read after the product and area saves above, so
                            ' they include this receipt.
                            GIStkSet.Fields("Instkqty").Value = getInStkQtyDAO(PBS.getO(stkO, i, "Part"), "ALL", CsgnYN)
                            GIStkSet.Fields("WHQty").Value = getInStkQtyDAO(PBS.getO(stkO, i, "Part"), tStr, CsgnYN)

                            If PBS.getO(stkO, i, "SuppPart") > "" Then _
                            GIStkSet.Fields("SuppPart").Value = PBS.getO(stkO, i, "SuppPart")
                            If Val(PBS.getO(stkO, i, "Freight")) <> 0 Then _
                            GIStkSet.Fields("Freight").Value = Val(PBS.getO(stkO, i, "Freight"))

                            ' Lne records this line's position in stkO.
                            GIStkSet.Fields("Lne").Value = i
                            GIStkSet.Fields("KitUpdated").Value = True

                            If PBSUser > "" Then GIStkSet.Fields("UserID").Value = Mid$(PBSUser, 1, GIStkSet.Fields("UserID").Size)
                            GIStkSet.Fields("PartsLabour").Value = "P"

                            GIStkSet.Fields("BatchNo").Value = recBatchNo

                            ' FromArea is the consignment area when CsgnYN is set, otherwise the
                            ' warehouse.
                            If CsgnYN Then
                                If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                            Else
                                If CsgnWH > "" Then GIStkSet.Fields("FromArea").Value = CsgnWH
                            End If

                            If UpdateRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                        End If 'GoodsIn not null

                    End If 'Valid Part Entry

                End If 'itm>null
            Next

            'UPDATEITEMS

            Return True
        Catch ex As Exception
            ' Records the class and method name with the message, and leaves the message in
            ' PBS.errorMessage for the caller.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

End Class
