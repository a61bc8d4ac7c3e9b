Imports Microsoft.Office.Interop

Partial Friend Class UpdateCustomerOrder


    Private Function StkUpdateDAO() As Boolean
        ' Quantity supplied on the line, taken from the "Supp" column; it drives COGS, profit and
        ' the COInvSet QtyOrdered value, while OrderQty drives the committed-order counters.
        Dim PartToOrder As Single
        Dim BkOrds As Single
        Dim LnRec As Integer
        Dim InstockQty As Single
        ' Bin location returned by updateLcnDAO; when set, it overrides every other location
        ' written to the StkOrderSet row at the end of the line.
        Dim LocationX As String = ""
        InvProfit = 0.0
        COGS = 0.0
        NSCOGS = 0.0
        Dim tNewSerial As String
        Dim IsAStockItem As Boolean
        Dim Part As String
        Dim OrderQty As Single
        Dim LineNett As Double
        Dim RefPrice As Double
        Dim ExtendedCost As Double
        Dim DiscountedPrice As Double
        Dim ExtendedCostValue As Double
        Dim watch As Stopwatch
        Dim newSerialNo As String
        Dim temp As String
        Dim xpos As Integer
        Dim recpos As Integer
        Dim lensn As Integer
        ' Opened only for lines that carry serial numbers while serial tracking is switched on,
        ' and closed again after that line's serials are written.
        Dim SerialSet As Access.Dao.Recordset
        Try

            Dim chgarea As String
            ' Both branches give CsgnList, so chgarea starts as the current list area whether or
            ' not this is a transfer.
            chgarea = If(CsgnFrom = "", CsgnList, CsgnList)


            Dim i As Integer
            ' The totals are reset again here so they hold only this run's lines, summed inside
            ' the loop.
            InvProfit = 0.0
            watch = Stopwatch.StartNew()
            ' Index 0 of stkO is skipped, so line data starts at row 1; getO reads a named column
            ' of row i.
            For i = 1 To stkO.Length - 1
                Part = Trim(getO(stkO, i, "Part"))
                OrderQty = Val(getO(stkO, i, "Ord"))
                PartToOrder = Val(getO(stkO, i, "Supp"))
                BkOrds = Val(getO(stkO, i, "BOrd"))
                RefPrice = Val(getO(stkO, i, "RefPrice"))
                DiscountedPrice = Val(getO(stkO, i, "Price"))
                ExtendedCost = Val(getO(stkO, i, "UnitCost"))
                LineNett = Val(getO(stkO, i, "Nett"))
                ' Line profit is the margin per unit times the supplied quantity, for example
                ' price 12.50, unit cost 8.00 and Supp 4 give (12.50 - 8.00) * 4 = 18.00.
                ExtendedCostValue = (DiscountedPrice - ExtendedCost) * PartToOrder
                LnRec = CInt(Val(getO(stkO, i, "Lne")))
                LocationX = ""
                IsAStockItem = False
                ' Part is already trimmed, so it compares above twenty spaces when it is non-empty
                ' and starts with a character sorting above a space; blank lines skip all stock
                ' updates but still reach the COInvSet and StkOrderSet writes below.
                If Part > Space(20) Then
                    'check if product exists on product file
                    If Businfoset.Fields("ReCostItem").Value = True Then
                        Prodset.Seek("=", Part)
                        If Not Prodset.NoMatch Then
                            If Val(Prodset.Fields("InStkQty").Value & "") = 0 And Prodset.Fields("ZeroStock").Value = False Then
                                If Val(getO(stkO, i, "UnitCost")) > 0 Then
                                    EditRec(Prodset)

                                    Prodset.Fields("AveCost").Value = Val(getO(stkO, i, "UnitCost"))
                                    UpdateRec(Prodset)
                                End If ' val unitcost
                            End If ' iff instock = 0
                        End If ' prodset.nomatch
                    End If ' reset cost
                    ' Items counts the lines that carry a part code, whether or not the part
                    ' exists on the product file.
                    Items = Items + 1


                    ' Committed-order counters change only for orders; quotes and consignment
                    ' transfers (CsgnFrom set) go straight to the transaction write.
                    If QOType = "O" And CsgnFrom = "" Then
                        ' A line with a saved UID that was not pulled in from a quote already has
                        ' a commitment on file, so its stored row is loaded to compare against the
                        ' new values.
                        If RetrievedFromQuote = 0 And Val(getO(stkO, i, "UID")) > 0 Then
                            StkOrderSet.Seek("=", Val(getO(stkO, i, "UID")))

                            If StkOrderSet.NoMatch Then
                                Throw New System.Exception("Order not found with UID " & Val(getO(stkO, i, "UID")))
                            End If
                            ' trnSource is taken only from the first line's stored row and is then
                            ' stamped on every row this run writes.
                            If i = 1 Then
                                If Trim(StkOrderSet.Fields("Source").Value & "") > "" Then
                                    trnSource = Trim(StkOrderSet.Fields("Source").Value & "")
                                End If
                            End If

                            ' With bin allocation on, the stored location is kept as the default
                            ' and is replaced only when updateLcnDAO returns a new one below.
                            If fnTrue(getO(pbsO, 1, "AllocateBinLocations")) Then LocationX = Trim(StkOrderSet.Fields("Location").Value & "")

                            ' The old commitment is reversed and the new one applied when the
                            ' part, quantity, price or area has changed, or when the stored row is
                            ' a back order; an unchanged line leaves the stock counters exactly as
                            ' they are.
                            If Part <> Trim(StkOrderSet.Fields("Part").Value & "") Or OrderQty <> Val(StkOrderSet.Fields("Ord").Value & "") Or DiscountedPrice <> Val(StkOrderSet.Fields("Price").Value & "") Or Trim(StkOrderSet.Fields("Trntype").Value & "") = "BO" Or CsgnList <> Trim(StkOrderSet.Fields("FromArea").Value & "") Then

                                ' The reversal targets the part stored on the row, which differs
                                ' from Part when the line's part code was changed.
                                Dim xPart As String = Trim(StkOrderSet.Fields("Part").Value & "")


                                ' for existing issue and new location

                                chgarea = CsgnList
                                ' The old commitment is undone in the area it was first made in,
                                ' falling back to the current list area when the row has none.
                                If Trim(StkOrderSet.Fields("FromArea").Value & "") > "" Then chgarea = Trim(StkOrderSet.Fields("FromArea").Value & "")

                                Prodset.Seek("=", xPart)
                                If Not Prodset.NoMatch Then

                                    InstockQty = Val(Prodset.Fields("InStkQty").Value & "")

                                    If CsgnYN Then
                                        CsgnSet.Seek("=", xPart, CsgnWH)
                                        If Not CsgnSet.NoMatch Then
                                            InstockQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                        Else
                                            InstockQty = 0
                                        End If
                                    End If


                                    ' EditRec, UpdateRec and AddNewRec report failure by returning
                                    ' False and leaving the reason in errorMessage, which is
                                    ' rethrown here so the catch block ends the whole run.
                                    If EditRec(Prodset) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If

                                    ' A stored customer order is reversed from the job-card
                                    ' counters when it was suspended, or from the customer-order
                                    ' counters otherwise, for example old Ord 5 at price 10 takes
                                    ' 5 off the quantity and 50 off the value.
                                    If StkOrderSet.Fields("Trntype").Value & "" = "CO" Then
                                        If StkOrderSet.Fields("Suspended").Value = True Then
                                            Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & "")
                                        Else
                                            Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & "")
                                        End If
                                    End If


                                    ' A stored back order is reversed by its back-order quantity
                                    ' rather than its ordered quantity.
                                    If StkOrderSet.Fields("Trntype").Value & "" = "BO" Then
                                        Prodset.Fields("BkOrdQty").Value = Val(Prodset.Fields("BkOrdQty").Value & "") - Val(StkOrderSet.Fields("BkOrd").Value & "")
                                        Prodset.Fields("BkOrdVal").Value = Val(Prodset.Fields("BkOrdVal").Value & "") - Val(StkOrderSet.Fields("Price").Value & "") * Val(StkOrderSet.Fields("BkOrd").Value & "")
                                    End If

                                    ' When location quantities are kept in step, a product without
                                    ' a location is given "TBA", and without consignment the bin
                                    ' quantity is released by passing the old quantity as a
                                    ' negative together with the old bin.
                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                        If Not CsgnYN Then
                                            If fnTrue(getO(pbsO, 1, "AllocateBinLocations")) Then LocationX = updateLcnDAO(Part, "", Trim(Prodset.Fields("Location").Value & ""), (-Val(StkOrderSet.Fields("Ord").Value & "")), Trim(StkOrderSet.Fields("Location").Value & ""))
                                        End If


                                    End If


                                    ' The date is stored as dd/MMM/yyyy text built from PBSDateDT.
                                    Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                                    If UpdateRec(Prodset) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If


                                    ' The consignment record for the original area gets the same
                                    ' reversal; blank cost fields on it are first filled from the
                                    ' product so the area row is not left without a cost.
                                    If CsgnYN Then
                                        CsgnSet.Seek("=", xPart, chgarea)
                                        If Not CsgnSet.NoMatch Then
                                            If EditRec(CsgnSet) = False Then
                                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                                            End If


                                            If Val(CsgnSet.Fields("AveCost").Value & "") = 0 And Val(Prodset.Fields("AveCost").Value & "") > 0 Then
                                                CsgnSet.Fields("AveCost").Value = Val(Prodset.Fields("AveCost").Value & "")
                                            End If
                                            If Val(CsgnSet.Fields("LastCost").Value & "") = 0 And Val(Prodset.Fields("LastCost").Value & "") > 0 Then
                                                CsgnSet.Fields("LastCost").Value = Val(Prodset.Fields("LastCost").Value & "")
                                            End If
                                            If Val(CsgnSet.Fields("CurrCost").Value & "") = 0 And Val(Prodset.Fields("CurrCost").Value & "") > 0 Then
                                                CsgnSet.Fields("CurrCost").Value = Val(Prodset.Fields("CurrCost").Value & "")
                                            End If

                                            ' Unlike the product record, this reversal goes to the
                                            ' customer-order counters whether or not the row was
                                            ' suspended.
                                            If StkOrderSet.Fields("Trntype").Value & "" = "CO" Then

                                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("Ord").Value & "")
                                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                                        ' An empty area location copies the product location
                                                        ' only when the list area is the warehouse area; any
                                                        ' other area gets "TBA".
                                                        If CsgnList = CsgnWH And Trim(Prodset.Fields("Location").Value & "") > "" Then
                                                            CsgnSet.Fields("Location").Value = Trim(Prodset.Fields("Location").Value & "")
                                                        Else
                                                            CsgnSet.Fields("Location").Value = "TBA"
                                                        End If
                                                    End If
                                                    If fnTrue(getO(pbsO, 1, "AllocateBinLocations")) Then LocationX = updateLcnDAO(Part, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), (-Val(StkOrderSet.Fields("Ord").Value & "")), Trim(StkOrderSet.Fields("Location").Value & ""))
                                                End If


                                            End If

                                            If StkOrderSet.Fields("Trntype").Value & "" = "BO" Then
                                                CsgnSet.Fields("BkOrdQty").Value = Val(CsgnSet.Fields("BkOrdQty").Value & "") - Val(StkOrderSet.Fields("BkOrd").Value & "")
                                                CsgnSet.Fields("BkOrdVal").Value = Val(CsgnSet.Fields("BkOrdVal").Value & "") - Val(StkOrderSet.Fields("price").Value & "") * Val(StkOrderSet.Fields("BkOrd").Value & "")

                                            End If

                                            ' If no consignment row exists for the old part and
                                            ' area, nothing is reversed at area level and the
                                            ' method goes on.
                                            If UpdateRec(CsgnSet) = False Then
                                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                                            End If
                                        End If
                                    End If
                                End If

                                ' The new commitment goes to the current list area, even when the
                                ' old one was undone in the row's stored FromArea.
                                chgarea = CsgnList

                                Prodset.Seek("=", Part) ' >>> MUST seek on the location WH, not Area
                                If Not Prodset.NoMatch Then
                                    IsAStockItem = True
                                    ' COGS adds supplied quantity times unit cost, for example
                                    ' Supp 3 at 4.20 adds 12.60; NSCOGS takes the same amount for
                                    ' products flagged ZeroStock.
                                    COGS = COGS + PartToOrder * ExtendedCost

                                    If Prodset.Fields("ZeroStock").Value = True Then NSCOGS = NSCOGS + PartToOrder * ExtendedCost

                                    InstockQty = Val(Prodset.Fields("InStkQty").Value & "")

                                    If CsgnYN Then
                                        CsgnSet.Seek("=", Part, CsgnWH)
                                        If Not CsgnSet.NoMatch Then
                                            InstockQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                        Else
                                            InstockQty = 0
                                        End If
                                    End If

                                    If EditRec(Prodset) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If

                                    ' The Suspended flag is read from the stored row, which
                                    ' StkOrderSet is still positioned on, so a suspended line
                                    ' stays on the job-card counters after it is changed.
                                    If StkOrderSet.Fields("Suspended").Value = True Then
                                        Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") + OrderQty
                                        Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") + DiscountedPrice * OrderQty
                                    Else
                                        Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") + OrderQty
                                        Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") + DiscountedPrice * OrderQty
                                    End If

                                    ' The bin allocation adds the new ordered quantity with no
                                    ' prior bin, mirroring the negative release made during the
                                    ' reversal.
                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                        If Not CsgnYN Then
                                            If fnTrue(getO(pbsO, 1, "AllocateBinLocations")) Then LocationX = updateLcnDAO(Part, "", Trim(Prodset.Fields("Location").Value & ""), OrderQty, "")
                                        End If

                                    End If

                                    Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                                    If UpdateRec(Prodset) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If

                                    ' A missing consignment row for the part and current area is
                                    ' created here, keyed by the product's part code and the area,
                                    ' before the new committed quantity is added to it.
                                    If CsgnYN Then
                                        CsgnSet.Seek("=", Part, chgarea)
                                        If Not CsgnSet.NoMatch Then
                                            If EditRec(CsgnSet) = False Then
                                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                                            End If

                                        Else
                                            If AddNewRec(CsgnSet) = False Then
                                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                                            End If

                                            CsgnSet.Fields("Part").Value = Trim(Prodset.Fields("Part").Value & "")
                                            CsgnSet.Fields("Area").Value = chgarea
                                        End If
                                        CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") + OrderQty
                                        CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") + DiscountedPrice * OrderQty
                                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                                            If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                                If CsgnList = CsgnWH And Trim(Prodset.Fields("Location").Value & "") > "" Then
                                                    CsgnSet.Fields("Location").Value = Trim(Prodset.Fields("Location").Value & "")
                                                Else
                                                    CsgnSet.Fields("Location").Value = "TBA"
                                                End If
                                            End If
                                            If fnTrue(getO(pbsO, 1, "AllocateBinLocations")) Then LocationX = updateLcnDAO(Part, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), OrderQty, "")
                                        End If

                                        If UpdateRec(CsgnSet) = False Then
                                            Throw New System.Exception("Error StkUpdate " & errorMessage)
                                        End If
                                    End If

                                End If ' prodset.nomatch
                            End If
                        Else 'stkordersset not matched (UID = 0)

                            ' New lines, and lines brought over from a quote, have no earlier
                            ' commitment, so they are only added to the counters.
                            chgarea = CsgnList 'or CsgnWH

                            Prodset.Seek("=", Part) 'do not seek for area so CO/BO against WH
                            If Not Prodset.NoMatch Then
                                IsAStockItem = True
                                ' The cost totals work as in the edited-line path: supplied
                                ' quantity times unit cost, with ZeroStock products also counted
                                ' in NSCOGS.
                                COGS = COGS + PartToOrder * ExtendedCost

                                If Prodset.Fields("ZeroStock").Value = True Then NSCOGS = NSCOGS + PartToOrder * ExtendedCost

                                InstockQty = Val(Prodset.Fields("InStkQty").Value & "")

                                If CsgnYN Then
                                    CsgnSet.Seek("=", Part, CsgnWH)
                                    If Not CsgnSet.NoMatch Then
                                        InstockQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                    Else
                                        InstockQty = 0
                                    End If
                                End If

                                If EditRec(Prodset) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If

                                ' This path always writes to the customer-order counters, because
                                ' a new line carries no suspended flag yet.
                                Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") + OrderQty
                                Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") + OrderQty * DiscountedPrice
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    If Not CsgnYN Then
                                        If fnTrue(getO(pbsO, 1, "AllocateBinLocations")) Then LocationX = updateLcnDAO(Part, "", Trim(Prodset.Fields("Location").Value & ""), OrderQty, "")
                                    End If

                                End If

                                Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True


                                If UpdateRec(Prodset) = False Then
                                    Throw New System.Exception("Error StkUpdate " & errorMessage)
                                End If

                                ' Creates the area record if needed and adds the new quantity and
                                ' value, the same steps as the edited-line path.
                                If CsgnYN Then
                                    CsgnSet.Seek("=", Part, chgarea)
                                    If Not CsgnSet.NoMatch Then
                                        If EditRec(CsgnSet) = False Then
                                            Throw New System.Exception("Error StkUpdate " & errorMessage)
                                        End If
                                    Else
                                        If AddNewRec(CsgnSet) = False Then
                                            Throw New System.Exception("Error StkUpdate " & errorMessage)
                                        End If

                                        CsgnSet.Fields("Part").Value = Trim(Prodset.Fields("Part").Value & "")
                                        CsgnSet.Fields("Area").Value = chgarea
                                    End If

                                    CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") + OrderQty
                                    CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") + DiscountedPrice * OrderQty
                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                        If Trim(CsgnSet.Fields("Location").Value & "") = "" Then
                                            If CsgnList = CsgnWH And Trim(Prodset.Fields("Location").Value & "") > "" Then
                                                CsgnSet.Fields("Location").Value = Trim(Prodset.Fields("Location").Value & "")
                                            Else
                                                CsgnSet.Fields("Location").Value = "TBA"
                                            End If
                                        End If
                                        If fnTrue(getO(pbsO, 1, "AllocateBinLocations")) Then LocationX = updateLcnDAO(Part, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), OrderQty, "")
                                    End If


                                    If UpdateRec(CsgnSet) = False Then
                                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                                    End If

                                End If
                            End If


                        End If
                    End If
                Else
                    IsAStockItem = False

                End If ' if part > then
                If QOType = "O" Then
                    If QOType = "O" Then

                        ' COInvSet holds one row per customer, pack slip and part, so a second
                        ' line with the same part on the same slip edits the row the first one
                        ' wrote and overwrites its quantity, price and line number.
                        COInvSet.Seek("=", CustomerCode, Trim(PackSlipNo), Part)
                        If Not COInvSet.NoMatch Then
                            If EditRec(COInvSet) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If
                        Else
                            If AddNewRec(COInvSet) = False Then
                                Throw New System.Exception("Error StkUpdate " & errorMessage)
                            End If
                        End If

                        COInvSet.Fields("CustCode").Value = CustomerCode
                        If Trim(PackSlipNo) > "" Then COInvSet.Fields("PackSlip").Value = Trim(PackSlipNo)
                        If Trim(OrderNo) > "" Then COInvSet.Fields("OrderNumber").Value = OrderNo
                        If Part > "" Then COInvSet.Fields("Part").Value = Part
                        ' Text is cut with Left to the field's Size so that a long value is
                        ' truncated instead of failing the update.
                        If Trim(getO(stkO, i, "Desc")) > "" Then COInvSet.Fields("Description").Value = Left(Trim(getO(stkO, i, "Desc")), COInvSet.Fields("Description").Size)
                        ' CustomerPart first takes the line's PackSlip column and is then replaced
                        ' by RefPart when that is present.
                        If Trim(getO(stkO, i, "PackSlip")) > "" Then COInvSet.Fields("CustomerPart").Value = Trim(getO(stkO, i, "PackSlip"))
                        COInvSet.Fields("DateOrdered").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        ' QtyOrdered records the supplied quantity, not the ordered quantity used
                        ' for the committed counters.
                        COInvSet.Fields("QtyOrdered").Value = PartToOrder
                        COInvSet.Fields("PriceOrdered").Value = DiscountedPrice
                        ' Lne here is the loop position i, whereas the StkOrderSet row uses the
                        ' line's own "Lne" value.
                        COInvSet.Fields("Lne").Value = i
                        If Trim(getO(stkO, i, "RefPart")) > "" Then COInvSet.Fields("CustomerPart").Value = Left(Trim(getO(stkO, i, "RefPart")), COInvSet.Fields("CustomerPart").Size)
                        COInvSet.Fields("Status").Value = "CO"


                        If UpdateRec(COInvSet) = False Then
                            Throw New System.Exception("Error StkUpdate " & errorMessage)
                        End If
                    End If
                End If

                ' A line described as "Deleted" that already has a saved row has that row removed;
                ' the COInvSet write above has still run for it.
                If Trim(getO(stkO, i, "Desc")) = "Deleted" And Val(getO(stkO, i, "UID")) > 0 Then
                    StkOrderSet.Seek("=", Val(getO(stkO, i, "UID")))
                    If StkOrderSet.NoMatch Then
                        Throw New System.Exception("Order not found with UID " & Val(getO(stkO, i, "UID")))
                    End If
                    If DeleteRec(StkOrderSet) = False Then
                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                    End If

                Else
                    ' A saved line is edited in place, and any other line gets a new StkOrderSet
                    ' row, which is filled by the shared field writes below.
                    If Val(getO(stkO, i, "UID")) > 0 Then 'Modify
                        StkOrderSet.Seek("=", Val(getO(stkO, i, "UID")))
                        If StkOrderSet.NoMatch Then
                            Throw New System.Exception("Order not found with UID " & Val(getO(stkO, i, "UID")))
                        End If
                        If EditRec(StkOrderSet) = False Then
                            Throw New System.Exception("Error StkUpdate " & errorMessage)
                        End If

                    Else

                        If AddNewRec(StkOrderSet) = False Then
                            Throw New System.Exception("Error StkUpdate " & errorMessage)
                        End If

                    End If
                    ' Row IDs combine the "CO" or "QT" prefix with the trimmed pack slip number,
                    ' so every line of one document shares the same ID.
                    If QOType = "O" Then
                        StkOrderSet.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                        StkOrderSet.Fields("TrnType").Value = "CO"
                    Else
                        StkOrderSet.Fields("ID").Value = "QT" & Trim(PackSlipNo)
                        StkOrderSet.Fields("TrnType").Value = "QT"
                    End If
                    StkOrderSet.Fields("SelectYN").Value = False
                    StkOrderSet.Fields("Reference").Value = CustomerCode

                    If OrderNo > "" Then
                        StkOrderSet.Fields("OrderNo").Value = Left(OrderNo, StkOrderSet.Fields("OrderNo").Size)
                    End If
                    StkOrderSet.Fields("PackSlip").Value = Left(PackSlipNo & "", StkOrderSet.Fields("PackSlip").Size)
                    ' DueDate is written only when the field is empty, so editing a row keeps the
                    ' due date it was first given.
                    If IsDBNull(StkOrderSet.Fields("DueDate").Value) Then StkOrderSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    StkOrderSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    If PBSUser > "" Then StkOrderSet.Fields("UserID").Value = Left(PBSUser, StkOrderSet.Fields("UserID").Size)
                    StkOrderSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    If Trim(getO(pbsO, 1, "SalesMan")) > "" Then StkOrderSet.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), StkOrderSet.Fields("SalesMan").Size)
                    If Part > "" Then StkOrderSet.Fields("Part").Value = Left(Part, StkOrderSet.Fields("Part").Size)


                    If Trim(getO(stkO, i, "Desc")) > "" Then StkOrderSet.Fields("Desc").Value = Left(Trim(getO(stkO, i, "Desc")), StkOrderSet.Fields("Desc").Size)
                    If Trim(getO(stkO, i, "TaxCode")) > "" Then StkOrderSet.Fields("TaxCode").Value = Left(Trim(getO(stkO, i, "TaxCode")) & "", StkOrderSet.Fields("TaxCode").Size)

                    StkOrderSet.Fields("Ord").Value = OrderQty
                    StkOrderSet.Fields("Supp").Value = PartToOrder
                    StkOrderSet.Fields("BkOrd").Value = BkOrds
                    StkOrderSet.Fields("BatchNo").Value = recBatchNo
                    StkOrderSet.Fields("RefPrice").Value = RefPrice

                    If Trim(getO(stkO, i, "Disc")) > "" Then StkOrderSet.Fields("Disc").Value = Left(Trim(getO(stkO, i, "Disc")), StkOrderSet.Fields("Disc").Size)

                    StkOrderSet.Fields("Price").Value = DiscountedPrice
                    StkOrderSet.Fields("InvPrice").Value = DiscountedPrice
                    StkOrderSet.Fields("Nett").Value = LineNett
                    StkOrderSet.Fields("PartsLabour").Value = "P"
                    If RefNote > "" Then
                        StkOrderSet.Fields("RefNote").Value = Left(RefNote, StkOrderSet.Fields("RefNote").Size)
                    End If
                    ' FOB is the line nett plus its sales tax, for example nett 100 and tax 15
                    ' give 115.
                    StkOrderSet.Fields("FOB").Value = LineNett + Val(getO(stkO, i, "SalesTax"))
                    StkOrderSet.Fields("Status").Value = "O"

                    StkOrderSet.Fields("Cost").Value = Val(getO(stkO, i, "UnitCost"))
                    If Trim(getO(stkO, i, "PromoNote")) > "" Then
                        StkOrderSet.Fields("PromoLine").Value = True
                        StkOrderSet.Fields("PromoNote").Value = Left(Trim(getO(stkO, i, "PromoNote")), StkOrderSet.Fields("PromoNote").Size)
                    End If
                    StkOrderSet.Fields("RetailTax").Value = Val(getO(stkO, i, "RetailTax"))
                    ' Profit is summed into InvProfit for every line that is written, including
                    ' quotes and lines without a part code.
                    StkOrderSet.Fields("Profit").Value = ExtendedCostValue
                    InvProfit = InvProfit + ExtendedCostValue
                    ' A customer part number overrides any RefNote written just above.
                    If Trim(getO(stkO, i, "customerPart")) > "" Then StkOrderSet.Fields("RefNote").Value = Left(Trim(getO(stkO, i, "customerPart")), StkOrderSet.Fields("RefNote").Size)
                    StkOrderSet.Fields("DutyRate").Value = Val(getO(stkO, i, "Weight"))

                    ' FromArea normally takes the list area; for a transfer it takes the source
                    ' area instead and ToArea takes the list area.
                    If CsgnList > "" Then
                        StkOrderSet.Fields("FromArea").Value = Left(CsgnList, StkOrderSet.Fields("FromArea").Size)
                    End If
                    If CsgnFrom > "" Then
                        StkOrderSet.Fields("FromArea").Value = Left(CsgnFrom, StkOrderSet.Fields("FromArea").Size)
                        StkOrderSet.Fields("ToArea").Value = Left(CsgnList, StkOrderSet.Fields("ToArea").Size)
                    End If

                    StkOrderSet.Fields("EnteredFrom").Value = "CO"

                    If trnSource > "" Then StkOrderSet.Fields("Source").Value = trnSource

                    StkOrderSet.Fields("Lne").Value = LnRec


                    ' When prices exclude tax, PreTaxPrice is the line price and TaxPrice adds the
                    ' per-unit tax, for example price 20, quantity 4 and SalesTax 12 give TaxPrice
                    ' 20 + 12 / 4 = 23.
                    If GSTIncPrice = False Then
                        StkOrderSet.Fields("PreTaxPrice").Value = DiscountedPrice
                    Else
                        ' When prices include tax, TaxPrice is the line price and the per-unit tax
                        ' is taken off for PreTaxPrice, for example price 23, quantity 4 and tax
                        ' 12 give 20; GST-exempt customers and zero quantities keep the full price
                        ' and leave GST unset.
                        StkOrderSet.Fields("PreTaxPrice").Value = DiscountedPrice

                        If OrderQty <> 0 Then
                            If Custset.Fields("GSTExempt").Value = False Then
                                StkOrderSet.Fields("PreTaxPrice").Value = DiscountedPrice - (Val(getO(stkO, i, "SalesTax")) / OrderQty)
                                StkOrderSet.Fields("GST").Value = Val(getO(stkO, i, "SalesTax"))
                            End If
                        End If
                    End If


                    If GSTIncPrice = False Then
                        ' A zero quantity skips TaxPrice so that no division by zero occurs; the
                        ' field then keeps whatever it already held.
                        If OrderQty <> 0 Then StkOrderSet.Fields("TaxPrice").Value = DiscountedPrice + (Val(getO(stkO, i, "SalesTax")) / OrderQty)
                    Else
                        StkOrderSet.Fields("TaxPrice").Value = DiscountedPrice
                    End If

                    ' TaxpcDAO turns the line's tax code into the percentage text stored with the
                    ' row.
                    StkOrderSet.Fields("TaxPerc").Value = Left(TaxpcDAO(Trim(getO(stkO, i, "TaxCode"))), StkOrderSet.Fields("TaxPerc").Size)

                    ' The Status column packs three values: characters 1 to 2 are the status, 3 to
                    ' 12 the lay-by reference and 13 to 22 the lay-by order. For example "OKREF1"
                    ' gives status "OK" and LaybyRef "REF1" and leaves LaybyOrd unchanged, because
                    ' a segment is written only when it compares above a single space.
                    If Mid(Trim(getO(stkO, i, "Status")), 1, 2) > " " Then StkOrderSet.Fields("Status").Value = Mid(Trim(getO(stkO, i, "Status")), 1, 2)
                    If Mid(Trim(getO(stkO, i, "Status")), 3, 10) > " " Then StkOrderSet.Fields("LaybyRef").Value = Mid(Trim(getO(stkO, i, "Status")), 3, 10)
                    If Mid(Trim(getO(stkO, i, "Status")), 13, 10) > " " Then StkOrderSet.Fields("LaybyOrd").Value = Mid(Trim(getO(stkO, i, "Status")), 13, 10)


                    If Trim(getO(stkO, i, "StoreID")) > "" Then StkOrderSet.Fields("StoreID").Value = Left(Trim(getO(stkO, i, "StoreID")), StkOrderSet.Fields("StoreID").Size)
                    If Trim(getO(stkO, i, "PalletQty")) > "" Then StkOrderSet.Fields("PalletQty").Value = Left(Trim(getO(stkO, i, "PalletQty")), StkOrderSet.Fields("PalletQty").Size)
                    If Trim(getO(stkO, i, "BoxQty")) > "" Then StkOrderSet.Fields("BoxQty").Value = Left(Trim(getO(stkO, i, "BoxQty")), StkOrderSet.Fields("BoxQty").Size)
                    If Trim(getO(stkO, i, "PieceQty")) > "" Then StkOrderSet.Fields("PieceQty").Value = Left(Trim(getO(stkO, i, "PieceQty")), StkOrderSet.Fields("PieceQty").Size)
                    ' A comma-separated list keeps its first serial plus "+" in SerialNo, for
                    ' example "A1,A2,A3" gives "A1+", while SerialNumbers holds the whole list cut
                    ' to the field size.
                    newSerialNo = Trim(getO(stkO, i, "SerialNo"))
                    If newSerialNo > "" Then
                        recpos = InStr(newSerialNo, ",")

                        lensn = newSerialNo.Length
                        If recpos > 0 Then
                            StkOrderSet.Fields("SerialNo").Value = Left(Mid(newSerialNo, 1, recpos - 1) & "+", StkOrderSet.Fields("SerialNo").Size)
                        Else
                            StkOrderSet.Fields("SerialNo").Value = Left(newSerialNo, StkOrderSet.Fields("SerialNo").Size)
                        End If
                        StkOrderSet.Fields("SerialNumbers").Value = Left(newSerialNo, StkOrderSet.Fields("SerialNumbers").Size)

                        ' With serial tracking on, the list is split on commas and one
                        ' SerialNumbers record is written for each piece. For "A1,A2", the comma
                        ' at position 3 writes "A1", and the last character is appended before
                        ' writing "A2".
                        If Businfoset.Fields("TrackSerialNumbers").Value = True Then
                            SerialSet = Pbsdb.OpenRecordset("SerialNumbers")
                            tNewSerial = ""
                            recpos = 0
                            For xpos = 1 To lensn
                                temp = Mid(newSerialNo, xpos, 1)
                                If temp = "," Or xpos = lensn Then
                                    If xpos = lensn Then tNewSerial = tNewSerial & temp
                                    recpos = recpos + 1
                                    AddNewRec(SerialSet)
                                    SerialSet.Fields("SerialNumber").Value = tNewSerial
                                    SerialSet.Fields("Part").Value = Trim(getO(stkO, i, "Part"))
                                    ' The customer, reference and invoice on serial records come
                                    ' from the first pbsO row rather than from CustomerCode,
                                    ' OrderNo and PackSlipNo.
                                    SerialSet.Fields("CustCode").Value = getO(pbsO, 1, "CustCode")
                                    SerialSet.Fields("SaleDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                    SerialSet.Fields("Reference").Value = getO(pbsO, 1, "OrderNo")
                                    SerialSet.Fields("SaleInvoice").Value = getO(pbsO, 1, "PackSlipNo")
                                    UpdateRec(SerialSet)
                                    tNewSerial = ""
                                Else
                                    tNewSerial = tNewSerial & temp
                                End If
                            Next xpos
                            SerialSet.Close()
                        End If
                    End If


                    StkOrderSet.Fields("StockOrder").Value = StockOrder

                    ' The row's location is taken first from the product record, then from the
                    ' consignment area if that has one, and falls back to the product location
                    ' when the area is the warehouse and its location is blank or "TBA". A bin
                    ' returned earlier by updateLcnDAO overrides all of these.
                    If Part > "" Then
                        Prodset.Seek("=", Part)
                        If Not Prodset.NoMatch Then
                            If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Prodset.Fields("Location").Value & "", StkOrderSet.Fields("Location").Size)

                            If Trim(Prodset.Fields("PackSize").Value & "") > "" Then StkOrderSet.Fields("AltPart").Value = Left(Prodset.Fields("PackSize").Value & "", StkOrderSet.Fields("AltPart").Size)

                            If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then StkOrderSet.Fields("GrpCode").Value = Left(Prodset.Fields("GrpCode").Value & "", StkOrderSet.Fields("GrpCode").Size)
                            If Trim(Prodset.Fields("SubGroup").Value & "") > "" Then StkOrderSet.Fields("SubGroup").Value = Left(Prodset.Fields("SubGroup").Value & "", StkOrderSet.Fields("SubGroup").Size)
                            If Trim(Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3)) > "" Then StkOrderSet.Fields("PackSize").Value = Left(Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3), StkOrderSet.Fields("PackSize").Size)

                            If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(Prodset.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                            If CsgnYN Then
                                ' By this point chgarea equals CsgnList on every path, because the
                                ' edited-line path resets it after the reversal.
                                CsgnSet.Seek("=", Part, chgarea)
                                If Not CsgnSet.NoMatch Then
                                    If Trim(CsgnSet.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(CsgnSet.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                                    If chgarea = CsgnWH And (Trim(CsgnSet.Fields("Location").Value & "") = "" Or Trim(CsgnSet.Fields("Location").Value & "") = "TBA") Then
                                        If Trim(Prodset.Fields("Location").Value & "") > "" Then StkOrderSet.Fields("Location").Value = Left(Trim(Prodset.Fields("Location").Value & ""), StkOrderSet.Fields("Location").Size)
                                    End If
                                End If
                            End If

                            If LocationX > "" Then StkOrderSet.Fields("Location").Value = Left(LocationX, StkOrderSet.Fields("Location").Size)

                            ' InStkQty stores stock across all areas and WHQty stores stock for
                            ' the current area, both looked up by getInStkQtyDAO when the row is
                            ' saved.
                            StkOrderSet.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)
                            StkOrderSet.Fields("WHQty").Value = getInStkQtyDAO(Part, chgarea, CsgnYN)

                        End If
                    End If
                    ' The row is saved last, after all fields, including the stock snapshot, have
                    ' been set on the edited or new record.
                    If UpdateRec(StkOrderSet) = False Then
                        Throw New System.Exception("Error StkUpdate " & errorMessage)
                    End If
                End If


            Next

            watch.Stop()
            Return True
        Catch ex As System.Exception
            ' The log entry names the class and this method; because each failure throws, lines
            ' before the failing one keep their writes and the lines after it are not processed.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try


    End Function

End Class
