' Posts kit manufacture for a point-of-sale document. For each sold line whose part is a kit, it
' uses up the kit's component parts from stock and adds the built kits back into the kit's own
' stock, at a cost rolled up from the components. Component and kit records in Prodset, area
' records in CsgnSet, monthly usage in PGrphSet and CsgnGrphSet, and the Stktrans log held in bf
' are all changed through EditRec, AddNewRec and UpdateRec, and each failure of these is turned
' into an exception. The components must be handled before the kit, because their average costs
' are summed into CurrCost, which then becomes the kit's current, last and averaged cost. Any
' exception is logged, its text is kept in errorMessage, the open recordsets are closed and False
' is returned.
Imports Microsoft.Office.Interop.Access
Imports CommonCode
Imports System.Data.OleDb

Partial Friend Class UpdatePOS
    ''' <summary>
    ''' Returns True when the loop finishes, or when it stops early at the consignment check, and
    ''' False after a logged error, with the reason left in errorMessage.
    ''' </summary>
    Private Function UpdateKits() As Boolean

        ' Both recordsets start as Nothing so the Catch block can pass them to closeRS however far
        ' the method got before failing.
        Dim kitrs As Dao.Recordset = Nothing
        Dim bf As Dao.Recordset = Nothing

        Try

            ' CurrCost builds the cost of one kit as the sum of each component's AveCost times its
            ' KitQty; CostDif holds one component's share of that sum.
            Dim CurrCost, AveCost, CostDif As Double
            Dim part, position, psuppCode, fromarea As String
            Dim pos, k, mfrInd As Integer
            Dim psupp As Single
            Dim currQty, availQty, whQty As Single
            Dim updaterc As Boolean
            Dim currMfr As Single
            Dim sql As String
            Dim partAveCost, newCost As Double
            Dim partQty, newQty As Single
            Dim areaAveCost, areaQty, areaNewQty As Double

            ' The transaction log comes from Pbsdb or Pbodb depending on Activated999, but the kit
            ' definitions at the SELECT below are always read from Pbsdb.
            If Not Activated999 Then
                bf = Pbsdb.OpenRecordset("Stktrans")
            Else
                bf = Pbodb.OpenRecordset("Stktrans")
            End If

            ' The table-type Stktrans recordset is given its UID index; the log rows below are
            ' only added, never looked up.
            bf.Index = "UID"

            CurrCost = 0
            ' Walks rows 1 to Length-1 of stkO, so slot 0 is never visited.
            For pos = 1 To stkO.Length - 1

                position = getO(stkO, pos, "Part")
                ' Reset for every line so one kit's component costs never carry into the next kit.
                CurrCost = 0

                ' InvType "X" takes its source area from CsgnIEFrom, and every other type takes it
                ' from CsgnList. fromarea drives the area stock and location updates, while the
                ' usage graphs and the log rows below use CsgnList itself.
                If InvType = "X" Then
                    fromarea = CsgnIEFrom
                Else
                    fromarea = CsgnList
                End If

                part = Trim(getO(stkO, pos, "Part"))
                ' Val turns blank or non-numeric text into 0, and the test below then skips that
                ' line.
                psupp = Val(getO(stkO, pos, "Supp"))

                ' Works as a non-blank test: an empty trimmed part sorts below twenty spaces,
                ' while a part that starts with a printable character sorts above them.
                If Trim(part) > Space(20) And psupp <> 0 Then

                    If CsgnYN Then
                        ' If kits may not be taken from consignment and the area is not CsgnWH,
                        ' the method returns success at once, so no later line in stkO is
                        ' processed at all.
                        If Infoset.Fields("KitFromCsgn").Value = False And UCase(fromarea) <> UCase(CsgnWH) Then
                            bf.Close()
                            Return True 'Kit Not Availble for consignment
                        End If
                    End If

                    ' Only parts found in KitInvset are treated as kits; every other line passes
                    ' through with nothing changed.
                    KitInvset.Seek("=", part)

                    If Not KitInvset.NoMatch Then 'a Kit must be loaded

                        'does it have a supplier part ?
                        Prodset.Seek("=", part)
                        ' The kit must also have its own product record; without one, neither the
                        ' components nor the kit are touched.
                        If Prodset.NoMatch = False Then

                            ' check if stock level is reached
                            If Pbsinfoset.Fields("KitCheckStockLvl").Value = True Then

                                'if entered available qty incl consignment is > the sold qty 
                                'then don't deduct additional stock (to remove double dipping)
                                'else deduct the diff from Ave Cost

                                availQty = Val(Prodset("instkqty").Value & "") + psupp

                                ' In consignment mode the available quantity comes from the area
                                ' record for this kit, and is 0 when the area has no record.
                                If CsgnYN Then

                                    'add the consignment qty for this area
                                    CsgnSet.Seek("=", part, fromarea)
                                    If Not CsgnSet.NoMatch Then
                                        availQty = Val(CsgnSet.Fields("instkqty").Value & "") + psupp
                                    Else
                                        availQty = 0
                                    End If

                                End If

                                ' Clamped so that a deeply negative stock can never make removestk
                                ' larger than the quantity sold.
                                If availQty < 0 Then availQty = 0

                                Dim removestk As Single = 0

                                ' Since availQty already includes psupp, only a negative stock
                                ' triggers a build. With psupp 5 and InStkQty -3, availQty is 2
                                ' and removestk is 3. With InStkQty 2, availQty is 7 and nothing
                                ' is built. With InStkQty -9, availQty is clamped to 0 and all 5
                                ' are built.
                                If psupp > availQty Then
                                    removestk = psupp - availQty
                                End If

                                ' From here on psupp is the number of kits to build; when it is 0
                                ' the test below skips the kit entirely, including the kit's own
                                ' stock update.
                                psupp = removestk

                            End If

                            ' Manual kits, and lines where the stock check left nothing to build,
                            ' are not exploded into components.
                            If Prodset("KitManual").Value = False And psupp <> 0 Then

                                ' Single quotes in the kit code are doubled so the code cannot end
                                ' the SQL string literal early.
                                sql = "SELECT * FROM Kit Where KitCode = '" & Replace(part, "'", "''") & "'"

                                kitrs = Pbsdb.OpenRecordset(sql)

                                If kitrs.RecordCount > 0 Then

                                    ' For a DAO dynaset, RecordCount is only complete after
                                    ' MoveLast, so the loop below gets the full component count;
                                    ' MoveFirst then rewinds to the first row.
                                    kitrs.MoveLast()
                                    kitrs.MoveFirst()

                                    ' Counts through the rows by k, and each pass moves the cursor
                                    ' forward at MoveNext at the end of the body.
                                    For k = 1 To kitrs.RecordCount

                                        ' Remove or adds depending if this is a invoice or creditnote
                                        mfrInd = 1
                                        ' Credit notes reverse every quantity movement by
                                        ' multiplying with -1.
                                        If InvType = "C" Then mfrInd = -1

                                        psuppCode = Trim(kitrs.Fields("KitPart").Value & "")
                                        CostDif = 0

                                        ' KitQty is the number of this component used per kit;
                                        ' multiplied by psupp it gives the quantity used up on
                                        ' this line.
                                        currMfr = Val(kitrs.Fields("KitQty").Value & "")

                                        Prodset.Seek("=", psuppCode)
                                        ' A component with no product record, or a blank code,
                                        ' skips the stock and cost update. Its usage graph and log
                                        ' row are still written, with CostDif left at 0.
                                        If Prodset.NoMatch = False And psuppCode > Space(20) Then
                                            ' Seeking the component moves Prodset away from the
                                            ' kit, which is why the kit is looked up again after
                                            ' this loop ends.
                                            updaterc = EditRec(Prodset)
                                            If updaterc = False Then
                                                Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If

                                            currQty = Val(Prodset("InStkQty").Value & "")

                                            whQty = 0
                                            If Prodset("ZeroStock").Value = False Or Prodset("ZeroStock").Value = True Then

                                                ' Usage moves by KitQty × kits × sign. For example,
                                                ' KitQty 2 and 3 kits adds 6 on an invoice and
                                                ' subtracts 6 on a credit note.
                                                Prodset("UseQtyMtd").Value = Val(Prodset("UseQtyMtd").Value & "") + currMfr * psupp * mfrInd
                                                Prodset("UseQtyYtd").Value = Val(Prodset("UseQtyYtd").Value & "") + currMfr * psupp * mfrInd

                                                ' When the business counts usage as sales, the same
                                                ' quantity is also added to the sales totals.
                                                If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                    Prodset("SalQtyMtd").Value = Val(Prodset("SalQtyMtd").Value & "") + currMfr * psupp * mfrInd
                                                    Prodset("SalQtyYtd").Value = Val(Prodset("SalQtyYtd").Value & "") + currMfr * psupp * mfrInd
                                                End If

                                                whQty = Val(Prodset("InstkQty").Value & "")

                                                'add Csgn Qty to Total if needed
                                                If CsgnYN And fromarea <> "" Then

                                                    CsgnSet.Seek("=", psuppCode, fromarea)
                                                    If Not CsgnSet.NoMatch Then
                                                        updaterc = EditRec(CsgnSet)
                                                        If updaterc = False Then
                                                            Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                        End If
                                                    Else
                                                        ' A missing area record is created for this
                                                        ' component and area, so its usage and stock start
                                                        ' from blank fields.
                                                        updaterc = AddNewRec(CsgnSet)
                                                        If updaterc = False Then
                                                            Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                        End If
                                                        CsgnSet.Fields("Part").Value = psuppCode
                                                        CsgnSet.Fields("Area").Value = fromarea
                                                    End If

                                                    CsgnSet.Fields("UseQtyMtd").Value = Val(CsgnSet.Fields("UseQtyMtd").Value & "") + currMfr * psupp * mfrInd
                                                    CsgnSet.Fields("UseQtyYtd").Value = Val(CsgnSet.Fields("UseQtyYtd").Value & "") + currMfr * psupp * mfrInd

                                                    If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                        CsgnSet.Fields("SalQtyMtd").Value = Val(CsgnSet.Fields("SalQtyMtd").Value & "") + currMfr * psupp * mfrInd
                                                        CsgnSet.Fields("SalQtyYtd").Value = Val(CsgnSet.Fields("SalQtyYtd").Value & "") + currMfr * psupp * mfrInd
                                                    End If

                                                    ' Area stock falls by the used quantity, or rises on
                                                    ' a credit note.
                                                    CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - currMfr * psupp * mfrInd
                                                    ' CsgnQty keeps the area's new quantity, which the
                                                    ' log row below writes as WHQty.
                                                    CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                                    ' The area's stock value uses the product-level
                                                    ' AveCost, not an area cost.
                                                    CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset("AveCost").Value & "")

                                                    'change location if needed
                                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                        ' A blank location becomes "TBA" so updateLcnDAO
                                                        ' always has a location to post against.
                                                        If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                        If Trim(Prodset("Location").Value & "") = "" Then
                                                            Prodset("Location").Value = "TBA"
                                                        End If
                                                        'Dont check current location against prodset here as
                                                        'EditProcessing would have caught this if required for capture
                                                        'there would be no difference when multiple versions appear in JN
                                                        If fromarea = CsgnWH Then
                                                            ' For the warehouse area the product's location is
                                                            ' used, and for any other area the area record's own
                                                            ' location is used. The quantity is negated because
                                                            ' the component leaves stock.
                                                            rc = updateLcnDAO(psuppCode, fromarea, Trim(Prodset("Location").Value & ""), -(currMfr * psupp * mfrInd))
                                                        Else
                                                            rc = updateLcnDAO(psuppCode, fromarea, Trim(CsgnSet.Fields("Location").Value & ""), -(currMfr * psupp * mfrInd))
                                                        End If
                                                    End If

                                                    ' The area record is saved before the product total
                                                    ' is set below.
                                                    updaterc = UpdateRec(CsgnSet)
                                                    If updaterc = False Then
                                                        Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                    End If

                                                    'put the WH qty back in for global
                                                    CsgnSet.Seek("=", psuppCode, CsgnWH)
                                                    ' whQty is set to the warehouse area's quantity, or
                                                    ' to 0 when that area has no record for the
                                                    ' component.
                                                    If Not CsgnSet.NoMatch Then
                                                        whQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                                    Else
                                                        whQty = 0
                                                    End If

                                                    'Get the Total number for global
                                                    position = psuppCode
                                                    ' The product's InStkQty is not reduced here
                                                    ' directly; it is replaced by what getInStkQtyDAO
                                                    ' returns for this part across "ALL".
                                                    Prodset("InStkQty").Value = getInStkQtyDAO(position, "ALL", CsgnYN)

                                                Else

                                                    ' Without consignment, only the product-level
                                                    ' location is adjusted, and the area is passed as an
                                                    ' empty string.
                                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                        If Trim(Prodset("Location").Value & "") = "" Then
                                                            Prodset("Location").Value = "TBA"
                                                        End If
                                                        'Dont check current location against prodset here as
                                                        'EditProcessing would have caught this if required for capture
                                                        'there would be no difference when multiple versions appear in JN
                                                        rc = updateLcnDAO(psuppCode, "", Trim(Prodset("Location").Value & ""), -(currMfr * psupp * mfrInd))
                                                    End If

                                                    ' Without consignment, the product quantity itself
                                                    ' is reduced by the used quantity.
                                                    Prodset("Instkqty").Value = Val(Prodset("InStkqty").Value & "") - currMfr * psupp * mfrInd
                                                    whQty = Val(Prodset("InstkQty").Value & "")

                                                End If

                                                ' The stock value is recalculated from the updated
                                                ' quantity and the unchanged AveCost.
                                                Prodset("InstkVal").Value = Val(Prodset("InStkqty").Value & "") * Val(Prodset("AveCost").Value & "")

                                                ' When only active parts are used, a component that
                                                ' gets used is marked active again.
                                                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset("Active").Value = True

                                                ' For example, AveCost 2.50 with KitQty 2 gives
                                                ' CostDif 5.00; adding a second component at 1.00 ×
                                                ' 3 brings CurrCost to 8.00 for one kit.
                                                CostDif = Val(Prodset("AveCost").Value & "") * currMfr
                                                CurrCost = CurrCost + CostDif

                                                ' currQty records the component's quantity after the
                                                ' change, for the log row.
                                                currQty = Val(Prodset("InStkQty").Value & "")

                                                updaterc = UpdateRec(Prodset)
                                                If updaterc = False Then
                                                    Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                End If

                                            End If

                                        End If

                                        'Groups for kit parts
                                        Mth = Month(DueDateDT)
                                        ' Usage graphs are bucketed by the month and year of
                                        ' DueDateDT.
                                        Yr = Year(DueDateDT)
                                        position = psuppCode
                                        PGrphSet.Seek("=", position, Yr, Mth)
                                        ' The row for this part, year and month is edited if it
                                        ' exists, or created with its keys filled in.
                                        If PGrphSet.NoMatch = False Then
                                            updaterc = EditRec(PGrphSet)
                                            If updaterc = False Then
                                                Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                        Else
                                            updaterc = AddNewRec(PGrphSet)
                                            If updaterc = False Then
                                                Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                            PGrphSet("Part").Value = position
                                            PGrphSet("Year").Value = Yr
                                            PGrphSet("Month").Value = Mth
                                        End If
                                        ' Usage is added whether or not the component was found in
                                        ' Prodset above.
                                        PGrphSet("UsageQty").Value = Val(PGrphSet("UsageQty").Value & "") + currMfr * psupp * mfrInd
                                        updaterc = UpdateRec(PGrphSet)
                                        If updaterc = False Then
                                            Throw New System.Exception("Error UpdateKits " & errorMessage)
                                        End If

                                        'check if consignment
                                        If CsgnYN Then
                                            ' The consignment graph is keyed on CsgnList, not on
                                            ' fromarea, so an "X" document still posts its usage
                                            ' under CsgnList.
                                            CsgnGrphSet.Seek("=", position, CsgnList, Yr, Mth)
                                            If CsgnGrphSet.NoMatch = False Then
                                                updaterc = EditRec(CsgnGrphSet)
                                                If updaterc = False Then
                                                    Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                End If
                                            Else
                                                updaterc = AddNewRec(CsgnGrphSet)
                                                If updaterc = False Then
                                                    Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                End If
                                                CsgnGrphSet("Part").Value = position
                                                CsgnGrphSet("Area").Value = CsgnList
                                                CsgnGrphSet("Year").Value = Yr
                                                CsgnGrphSet("Month").Value = Mth
                                            End If
                                            CsgnGrphSet("UsageQty").Value = Val(CsgnGrphSet("UsageQty").Value & "") + currMfr * psupp * mfrInd
                                            updaterc = UpdateRec(CsgnGrphSet)
                                            If updaterc = False Then
                                                Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                        End If

                                        ' Unless kit transactions are suppressed, each component
                                        ' gets its own "KM" log row with status "KC".
                                        If Pbsinfoset.Fields("SupressKitTrn").Value = False Then ' need to update the parts for the kit
                                            updaterc = AddNewRec(bf)
                                            If updaterc = False Then
                                                Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                            ' Every row from one document shares the ID "KM" plus
                                            ' the invoice number, so UID is not unique per row.
                                            Qtrn(bf, "ID", "KM" & Trim(InvoiceNo))
                                            Qtrn(bf, "Reference", Trim(getO(pbsO, 1, "CustCode")))
                                            Qtrn(bf, "OrderNo", Trim(getO(pbsO, 1, "OrderNo")))
                                            Qtrn(bf, "InvNo", InvoiceNo)
                                            Qtrn(bf, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                            Qtrn(bf, "TrnType", "KM")
                                            Qtrn(bf, "Part", psuppCode)
                                            Qtrn(bf, "SuppPart", part)
                                            Qtrn(bf, "Status", "KC")
                                            ' Supp is logged as the negative of the used quantity,
                                            ' so an invoice shows components leaving stock.
                                            Qtrn(bf, "Supp", -(currMfr * psupp * mfrInd))
                                            ' Cost is this component's cost per kit, not per unit
                                            ' and not for the whole line.
                                            Qtrn(bf, "Cost", CostDif)
                                            Qtrn(bf, "InStkQty", currQty)
                                            ' WHQty logs CsgnQty as it was last set, which is the
                                            ' area quantity from the consignment branch.
                                            Qtrn(bf, "WHQty", CsgnQty)

                                            Qtrn(bf, "BatchNo", recBatchNo)

                                            Qtrn(bf, "EnteredFrom", "POS")
                                            Qtrn(bf, "Source", "v12")

                                            If Infoset.Fields("CsgnYN").Value = True Then
                                                Qtrn(bf, "FromArea", Trim(CsgnList))
                                            End If


                                            updaterc = UpdateRec(bf)
                                            If updaterc = False Then
                                                Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                        End If

                                        ' Moves to the next component row; the loop itself counts
                                        ' by k and never tests EOF.
                                        kitrs.MoveNext()
                                    Next

                                End If

                                ' After the components are done, the recordset is closed and
                                ' cleared so the error handler no longer sees it as open.
                                kitrs.Close()
                                kitrs = Nothing

                                ' The sign is worked out again here because the component loop may
                                ' not have run at all when the kit has no rows.
                                mfrInd = 1
                                If InvType = "C" Then mfrInd = -1

                                ' Prodset is sought again to return to the kit, since the
                                ' component updates moved it; CurrCost is 0 when no component was
                                ' costed.
                                Prodset.Seek("=", part)
                                If Prodset.NoMatch = False Then
                                    whQty = 0
                                    currQty = Val(Prodset("InStkQty").Value & "")

                                    ' This block applies the built kits to the kit's own stock and
                                    ' cost.
                                    If Prodset("ZeroStock").Value = False Or Prodset("ZeroStock").Value = True Then
                                        updaterc = EditRec(Prodset)
                                        If updaterc = False Then
                                            Throw New System.Exception("Error UpdateKits " & errorMessage)
                                        End If

                                        partAveCost = Val(Prodset("AveCost").Value & "")
                                        partQty = Val(Prodset("InStkQty").Value & "")
                                        ' Built kits are added to the kit's stock on an invoice
                                        ' and taken off on a credit note.
                                        newQty = partQty + psupp * mfrInd
                                        newCost = CurrCost

                                        ' Current and last cost both become the rolled-up
                                        ' component cost of one kit.
                                        Prodset("CurrCost").Value = CurrCost
                                        Prodset("LastCost").Value = CurrCost

                                        ' A zero average, a stock of 1 or less, or a new quantity
                                        ' below 1 resets AveCost to CurrCost. Otherwise the costs
                                        ' are blended: with 4 in stock at 7.00 and 2 built at
                                        ' 8.00, AveCost becomes (28 + 16) / 6, about 7.33.
                                        If partAveCost = 0 Or partQty <= 1 Or newQty < 1 Then
                                            Prodset("AveCost").Value = CurrCost
                                        Else
                                            Prodset("AveCost").Value = (partQty * partAveCost + psupp * mfrInd * CurrCost) / newQty
                                        End If

                                        ' The stock value is set from the quantity before the
                                        ' built kits are added and the new AveCost.
                                        Prodset("InstkVal").Value = Val(Prodset("InStkqty").Value & "") * Val(Prodset("AveCost").Value & "")
                                        whQty = Val(Prodset("InStkQty").Value & "")

                                        'add Csgn Qty to Total if needed
                                        If CsgnYN And fromarea <> "" Then

                                            ' In consignment mode the built kits go into the kit's
                                            ' record for fromarea, which is created if missing.
                                            CsgnSet.Seek("=", part, fromarea)
                                            If Not CsgnSet.NoMatch Then
                                                updaterc = EditRec(CsgnSet)
                                                If updaterc = False Then
                                                    Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                End If
                                            Else
                                                updaterc = AddNewRec(CsgnSet)
                                                If updaterc = False Then
                                                    Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                End If
                                                CsgnSet.Fields("Part").Value = part
                                                CsgnSet.Fields("Area").Value = fromarea
                                            End If


                                            areaAveCost = Val(CsgnSet.Fields("AveCost").Value & "")
                                            areaQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            areaNewQty = areaQty + psupp * mfrInd
                                            newCost = CurrCost
                                            CsgnSet.Fields("CurrCost").Value = CurrCost
                                            CsgnSet.Fields("LastCost").Value = CurrCost

                                            ' The area's average uses the same rule as the product
                                            ' average, but with the area's own cost and quantity.
                                            If areaAveCost = 0 Or areaQty <= 1 Or areaNewQty < 1 Then
                                                CsgnSet.Fields("AveCost").Value = CurrCost
                                            Else
                                                CsgnSet.Fields("AveCost").Value = (areaQty * areaAveCost + psupp * mfrInd * CurrCost) / areaNewQty
                                            End If


                                            ' Area stock rises by the kits built, or falls on a
                                            ' credit note.
                                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + psupp * mfrInd
                                            CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")

                                            ' The area's value uses the product AveCost that was
                                            ' just recalculated above.
                                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset("AveCost").Value & "")

                                            'change location if needed
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                If Trim(Prodset("Location").Value & "") = "" Then
                                                    Prodset("Location").Value = "TBA"
                                                End If
                                                'Dont check current location against prodset here as
                                                'EditProcessing would have caught this if required for capture
                                                'there would be no difference when multiple versions appear in JN
                                                If fromarea = CsgnWH Then
                                                    ' The location quantity here is positive, the
                                                    ' opposite sign of the component postings, because
                                                    ' kits enter stock.
                                                    rc = updateLcnDAO(part, fromarea, Trim(Prodset("Location").Value & ""), psupp * mfrInd)
                                                Else
                                                    rc = updateLcnDAO(part, fromarea, Trim(CsgnSet.Fields("Location").Value & ""), psupp * mfrInd)
                                                End If

                                            End If

                                            ' The area record is saved before the warehouse lookup
                                            ' and the product recount.
                                            updaterc = UpdateRec(CsgnSet)
                                            If updaterc = False Then
                                                Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If

                                            'put the WH qty back in for global
                                            CsgnSet.Seek("=", part, CsgnWH)
                                            ' whQty is set to the warehouse area's quantity for
                                            ' the kit, or to 0 when there is no such record.
                                            If Not CsgnSet.NoMatch Then
                                                whQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                            Else
                                                whQty = 0
                                            End If

                                            'Get the Total number for global
                                            position = part
                                            ' As with the components, the kit's InStkQty is
                                            ' replaced by the getInStkQtyDAO value rather than
                                            ' increased here.
                                            Prodset("InStkQty").Value = getInStkQtyDAO(position, "ALL", CsgnYN)

                                        Else

                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(Prodset("Location").Value & "") = "" Then
                                                    Prodset("Location").Value = "TBA"
                                                End If
                                                'Dont check current location against prodset here as
                                                'EditProcessing would have caught this if required for capture
                                                'there would be no difference when multiple versions appear in JN
                                                rc = updateLcnDAO(part, "", Trim(Prodset("Location").Value & ""), psupp * mfrInd)
                                            End If

                                            ' Without consignment, the built kits are added
                                            ' straight to the product quantity.
                                            Prodset("Instkqty").Value = Val(Prodset("Instkqty").Value & "") + psupp * mfrInd

                                            whQty = Val(Prodset("InstkQty").Value & "")

                                        End If

                                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset("Active").Value = True

                                        ' The kit's final AveCost and quantity are kept for its
                                        ' log row.
                                        AveCost = Val(Prodset("AveCost").Value & "")
                                        currQty = Val(Prodset("InStkQty").Value & "")

                                        ' The kit record is saved only after all its cost and
                                        ' stock fields are set.
                                        updaterc = UpdateRec(Prodset)
                                        If updaterc = False Then
                                            Throw New System.Exception("Error UpdateKits " & errorMessage)
                                        End If

                                    End If

                                    ' The kit's own log row uses status "K" and is written even
                                    ' when the kit has no component rows.
                                    If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                        updaterc = AddNewRec(bf)
                                        If updaterc = False Then
                                            Throw New System.Exception("Error UpdateKits " & errorMessage)
                                        End If
                                        ' Str puts a leading space before a positive number, and
                                        ' Trim removes it so the ID matches "KM" plus the invoice
                                        ' number.
                                        Qtrn(bf, "ID", "KM" & Trim(Str(InvoiceNo)))
                                        Qtrn(bf, "Reference", Trim(getO(pbsO, 1, "CustCode")))
                                        Qtrn(bf, "OrderNo", Trim(getO(pbsO, 1, "OrderNo")))
                                        Qtrn(bf, "InvNo", InvoiceNo)
                                        Qtrn(bf, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                        Qtrn(bf, "TrnType", "KM")
                                        Qtrn(bf, "Part", part)
                                        Qtrn(bf, "Status", "K")
                                        ' Unlike the component rows, Supp here is positive on an
                                        ' invoice because kits are added to stock.
                                        Qtrn(bf, "Supp", psupp * mfrInd)
                                        ' Cost is the kit's new average cost, not CurrCost.
                                        Qtrn(bf, "Cost", AveCost)
                                        Qtrn(bf, "InStkQty", currQty)
                                        Qtrn(bf, "WHQty", CsgnQty)

                                        Qtrn(bf, "BatchNo", recBatchNo)

                                        Qtrn(bf, "EnteredFrom", "POS")
                                        Qtrn(bf, "Source", "v12")

                                        If Infoset.Fields("CsgnYN").Value = True Then
                                            Qtrn(bf, "FromArea", Trim(CsgnList))
                                        End If


                                        ' Saves the kit total row; an error here stops the method
                                        ' with the component and kit records already saved.
                                        updaterc = UpdateRec(bf) ' Kit Total
                                        If updaterc = False Then
                                            Throw New System.Exception("Error UpdateKits " & errorMessage)
                                        End If
                                    End If

                                End If

                            End If
                        End If
                    End If
                End If
            Next pos

            ' Reached after every line is processed, including when no line held a kit; bf is
            ' closed and success returned.
            bf.Close()
            Return True

        Catch ex As Exception
            ' The error is logged under the class and method name, and its message is kept in
            ' errorMessage for the caller.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            ' Both recordsets are closed; records already saved by UpdateRec earlier in the run
            ' are left as they are by this handler.
            closeRS(kitrs)
            closeRS(bf)
            Return False
        End Try

    End Function


End Class
