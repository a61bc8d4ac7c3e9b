' Posts the stock effects of building kits for an invoice's lines: each eligible kitted line uses
' up component stock, adds the built kit to stock at a cost rolled up from its components, and
' writes usage statistics and stock transactions. Data flows from the stkO line array through the
' product set Prodset, the location records in CsgnSet when consignment is on, the monthly usage
' sets PGrphSet and CsgnGrphSet, and the transaction set StkSet. Prodset is shared, and the
' component loop moves it off the kit's row, so the kit row is sought again and updated only after
' every component is posted. That update uses the per-kit cost gathered in OldStkOPrice. For
' credit invoices QtyCol flips the sign of every quantity change. A failure is logged, stored in
' PBS.errorMessage and returned as False.
Partial Friend Class UpdateInvoice
    Private Function UpdateKitsDAO() As Boolean
        Dim i As Integer
        Dim InStkQty As Single, Part As String, whqty As Single
        Dim Lcn As String, SuppYN As Boolean
        Dim NewAveCost As Double
        Dim Str As String, kitpart As String, SuppPart As String
        Dim OldStkOPrice As Double
        Dim StkOQty As Single
        Dim StkOPrice As Double, KQty As Single
        Dim QtyCol As Integer
        Dim kittable As DataSet
        Dim sql As String, k As Integer
        Dim kitarray() As String, kr As DataRow
        Dim StkLvlQty As Single, ShortQty As Single
        Dim j As Integer, PrevLine As Integer, PrevQty As Integer
        Dim OldAveCost As Double, OldQty As Single, NewQty As Single
        Dim CsgnNewQty, CsgnOldQty, CsgnOldAveCost As Double
        Dim KitCost As Double

        Try
            ' /// Update Kitted Components ///
            OldStkOPrice = 0

            ' Each pass handles one invoice line of stkO, and PBS.getO reads a named field from
            ' line i. A line counts only if it has a non-blank part and a non-zero "Supp"
            ' quantity, and, when kit-build prompting is on, is not marked BuildKit "N".
            For i = 1 To stkO.Length - 1 'first line is records

                Part = PBS.getO(stkO, i, "Part")
                OldStkOPrice = 0

                ' Invoice type "X" takes stock from CsgnFrom, and every other type uses CsgnList.
                ' Lcn then picks the location record for stock checks, component deductions and
                ' the kit's own stock.
                If InvType = "X" Then
                    Lcn = CsgnFrom
                Else
                    Lcn = CsgnList
                End If

                SuppPart = Trim(PBS.getO(stkO, i, "Part"))
                ' This is the quantity of kits to build for the line. The stock-level check below
                ' may cut it down to the shortfall only.
                StkOQty = Val(PBS.getO(stkO, i, "Supp")) 'Orig Qty ordered
                SuppYN = True
                ' When KitBuildPrompt is set, the user could refuse the build for a line, which is
                ' stored as BuildKit "N", and that line is then skipped entirely.
                If Businfoset.Fields("KitBuildPrompt").Value = True Then
                    If PBS.getO(stkO, i, "BuildKit") = "N" Then SuppYN = False
                End If
                ' Trim(SuppPart) > Space(20) is a string comparison that an empty part fails, so
                ' blank part codes are skipped along with zero quantities.
                If (Trim(SuppPart) > Space(20) And StkOQty <> 0) And SuppYN = True Then

                    ' With consignment on, kits may be built away from the main warehouse CsgnWH
                    ' only if KitFromCsgn allows it. Otherwise the function returns True at once,
                    ' so this line and all later lines of stkO get no kit posting.
                    If CsgnYN Then If Infoset.Fields("KitFromCsgn").Value = False And UCase(Lcn) <> UCase(CsgnWH) Then Return True

                    ' Only parts found in the kit inventory set, and then in the product set, are
                    ' treated as kits.
                    KitInvset.Seek("=", SuppPart)
                    If KitInvset.NoMatch = False Then

                        Prodset.Seek("=", SuppPart)
                        If Prodset.NoMatch = False Then

                            If Pbsinfoset.Fields("KitCheckStockLvl").Value = True Then 'value only stkqty with lowest stockqty in whse

                                ' Stock on hand is the product total, or with consignment the
                                ' quantity at location Lcn. A missing location record counts as
                                ' zero stock.
                                StkLvlQty = Val(Prodset.Fields("instkqty").Value & "")
                                If CsgnYN Then
                                    CsgnSet.Seek("=", SuppPart, Lcn)
                                    If CsgnSet.NoMatch = False Then
                                        StkLvlQty = Val(CsgnSet.Fields("instkqty").Value & "")
                                    Else
                                        StkLvlQty = 0
                                    End If
                                End If

                                'if more than one supply take into account of first(s) stk qty
                                PrevLine = i - 1
                                ' The same kit may appear on several invoice lines. Quantities on
                                ' earlier lines with the same part are added to PrevQty, because
                                ' the stock on hand must cover those first.
                                PrevQty = 0
                                If PrevLine > 0 Then
                                    For j = 1 To PrevLine
                                        If PBS.getO(stkO, j, "Part") = Part Then PrevQty += Val(PBS.getO(stkO, j, "Supp"))
                                    Next
                                End If

                                If StkLvlQty < 0 Then StkLvlQty = 0
                                ShortQty = 0
                                If (StkOQty + PrevQty) > StkLvlQty Then ShortQty = StkOQty + PrevQty - StkLvlQty
                                StkOQty = ShortQty

                            End If

                            'Changes for kitted qty with manual invoice
                            '*******************************************
                            If Prodset.Fields("KitManual").Value = False And StkOQty <> 0 Then
                                ' Components are posted only for kits not flagged KitManual and
                                ' only while a build quantity is left. The kit's component list
                                ' comes from the Kit table, with single quotes in the part code
                                ' doubled for the SQL text.
                                k = 0

                                'get kit products
                                sql = "SELECT KitPart,KitQty FROM Kit Where KitCode = '" & Replace(SuppPart, "'", "''") & "'"
                                kittable = GetPBSDataDS(sql, dbLocation, "pbs.mdb", 0, True, "", "", False, "")
                                ' GetPBSDataDS reports failure through a DataSetName starting with
                                ' "!". That name is thrown as the message, so the catch returns
                                ' False.
                                If Mid(kittable.DataSetName, 1, 1) = "!" Then
                                    Throw New Exception(kittable.DataSetName)
                                End If

                                'load components to kittable
                                Str = PBS.getO(stkO, i, "KitParts")
                                ' A KitParts value holding ":" replaces the Kit table's rows with
                                ' the line's own component list, in the form part:qty,part:qty.
                                ' For example "A:2,B:1" gives rows A/2 and B/1. An entry without a
                                ' colon makes Split(":"c)(1) throw, and the function returns
                                ' False.
                                If InStr(Str, ":") > 0 Then
                                    kitarray = Str.Split(","c)
                                    If kitarray.Length > 0 Then
                                        kittable.Tables(0).Rows.Clear()
                                        For k = 0 To kitarray.Length - 1
                                            kr = kittable.Tables(0).NewRow
                                            kr("KitPart") = kitarray(k).Split(":"c)(0)
                                            kr("KitQty") = Val(kitarray(k).Split(":"c)(1))
                                            kittable.Tables(0).Rows.Add(kr)
                                        Next
                                    End If
                                End If

                                ' OldStkOPrice starts at zero for each line and collects the cost
                                ' of one kit as the sum of component AveCost times KitQty.
                                ' Example: A costs 4 with qty 2, B costs 10 with qty 1, so 8 + 10
                                ' = 18 per kit.
                                For k = 0 To kittable.Tables(0).Rows.Count - 1

                                    'always increment usage and sales qty irrespective of delivery status
                                    QtyCol = 1
                                    ' A credit invoice ("C") reverses every change. Components
                                    ' used become KQty * StkOQty * QtyCol: 2 per kit times 3 kits
                                    ' gives 6 taken from stock, or 6 returned on a credit.
                                    If InvType = "C" Then QtyCol = -1

                                    kitpart = Trim(kittable.Tables(0).Rows(k)("KitPart") & "")
                                    KQty = Val(kittable.Tables(0).Rows(k)("KitQty") & "")

                                    ' This Seek moves Prodset off the kit's row. That is why the
                                    ' kit's own record is sought again after this loop.
                                    Prodset.Seek("=", kitpart)

                                    ' An unknown or blank component skips only the stock and cost
                                    ' update. The monthly usage and the transaction below are
                                    ' still written for it.
                                    If kitpart > Space(20) And Prodset.NoMatch = False Then

                                        ' Usage, and sales too when SalesIncludeUsage is set, rise
                                        ' by the quantity consumed. LocalQty and LocalVal are
                                        ' refreshed here from the current stock before it changes.
                                        If EditRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                                        InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                        whqty = 0

                                        If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                            Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + (KQty * StkOQty * QtyCol)
                                            Prodset.Fields("UseQtyYtd").Value = Val(Prodset.Fields("UseQtyYtd").Value & "") + (KQty * StkOQty * QtyCol)
                                            If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                Prodset.Fields("SalQtyMtd").Value = Val(Prodset.Fields("SalQtyMtd").Value & "") + (KQty * StkOQty * QtyCol)
                                                Prodset.Fields("SalQtyYtd").Value = Val(Prodset.Fields("SalQtyYtd").Value & "") + (KQty * StkOQty * QtyCol)
                                            End If
                                            Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InstkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "") 'Upd local qty field
                                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Upd local value field
                                            whqty = Val(Prodset.Fields("InstkQty").Value & "")

                                            ' With consignment, the component is taken from
                                            ' location Lcn. A missing location record is created
                                            ' with its Part and Area keys before its usage, stock,
                                            ' values and local quantity are updated.
                                            If CsgnYN And Lcn <> "" Then 'Location
                                                CsgnSet.Seek("=", kitpart, Lcn)
                                                If CsgnSet.NoMatch = False Then
                                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                Else
                                                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    CsgnSet.Fields("Part").Value = kitpart
                                                    CsgnSet.Fields("Area").Value = Lcn
                                                End If

                                                CsgnSet.Fields("UseQtyMtd").Value = Val(CsgnSet.Fields("UseQtyMtd").Value & "") + (KQty * StkOQty * QtyCol)
                                                CsgnSet.Fields("UseQtyYtd").Value = Val(CsgnSet.Fields("UseQtyYtd").Value & "") + (KQty * StkOQty * QtyCol)
                                                If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                    CsgnSet.Fields("SalQtyMtd").Value = Val(CsgnSet.Fields("SalQtyMtd").Value & "") + (KQty * StkOQty * QtyCol)
                                                    CsgnSet.Fields("SalQtyYtd").Value = Val(CsgnSet.Fields("SalQtyYtd").Value & "") + (KQty * StkOQty * QtyCol)
                                                End If
                                                CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - (KQty * StkOQty * QtyCol)
                                                ' CsgnQty is shared with the transaction records and
                                                ' is written as their WHQty. Here it holds the
                                                ' location's stock after the deduction.
                                                CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                                ' Location values are priced at the product-level
                                                ' average cost.
                                                CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Upd total value field
                                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "") 'Upd local qty field
                                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Upd local value field

                                                ' When SyncLocationQty is on, blank bin locations
                                                ' become "TBA" before updateKitLcnDAO is called. At
                                                ' the main warehouse CsgnWH the product's bin is
                                                ' passed, and elsewhere the location record's bin.
                                                ' Component quantities are passed as positive
                                                ' amounts consumed.
                                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                    If Lcn = CsgnWH Then 'if location is Drum location
                                                        rc = updateKitLcnDAO(kitpart, Lcn, Trim(Prodset.Fields("Location").Value & ""), KQty * StkOQty * QtyCol)
                                                    Else
                                                        rc = updateKitLcnDAO(kitpart, Lcn, Trim(CsgnSet.Fields("Location").Value & ""), KQty * StkOQty * QtyCol)
                                                    End If
                                                End If
                                                ' The edited location row is saved before the Seek
                                                ' below moves CsgnSet to the warehouse row.
                                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                                                CsgnSet.Seek("=", kitpart, CsgnWH)
                                                ' The main-warehouse quantity, or 0 if there is no
                                                ' warehouse row, is what LocalQty is based on
                                                ' further down.
                                                If CsgnSet.NoMatch = False Then whqty = Val(CsgnSet.Fields("InStkqty").Value & "") Else whqty = 0

                                                Part = kitpart
                                                ' The product's total stock is worked out again by
                                                ' getInStkQtyDAO over all areas, not reduced
                                                ' directly.
                                                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)

                                            Else

                                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                    rc = updateKitLcnDAO(kitpart, "", Trim(Prodset.Fields("Location").Value & ""), KQty * StkOQty * QtyCol)
                                                End If

                                                'whse Stk Update
                                                Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("InStkqty").Value & "") - (KQty * StkOQty * QtyCol) 'Upd inst qty field
                                                ' Without consignment, the product's own stock is
                                                ' reduced by the quantity consumed, and that new
                                                ' figure feeds LocalQty.
                                                whqty = Val(Prodset.Fields("InstkQty").Value & "")

                                            End If

                                            ' LocalQty is warehouse stock less customer orders.
                                            ' Both values use the product's current average cost.
                                            Prodset.Fields("LocalQty").Value = whqty - Val(Prodset.Fields("CustOrdQty").Value & "") 'Upd local qty field
                                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Upd local value field
                                            Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Upd total value field
                                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                                            ' StkOPrice is this component's cost per kit. It is
                                            ' added into the kit's rolled-up cost and also written
                                            ' as the transaction's Cost.
                                            StkOPrice = Val(Prodset.Fields("AveCost").Value & "") * KQty 'UPdate total package value fields

                                            If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then OldStkOPrice = OldStkOPrice + StkOPrice
                                            ' The saved stock total is kept for the transaction's
                                            ' InStkQty field.
                                            InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                            If UpdateRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                                        End If

                                        ' Usage history is kept per part, year and month of the
                                        ' invoice due date. A missing month row is created with
                                        ' its keys, and UsageQty then grows by the quantity
                                        ' consumed.
                                        Mth = Month(DueDateDT)
                                        Yr = Year(DueDateDT)

                                        Part = kitpart
                                        PGrphSet.Seek("=", Part, Yr, Mth)
                                        If PGrphSet.NoMatch = False Then
                                            If EditRec(PGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        Else
                                            If AddNewRec(PGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            PGrphSet.Fields("Part").Value = Part : PGrphSet.Fields("Year").Value = Yr
                                            PGrphSet.Fields("Month").Value = Mth
                                        End If
                                        PGrphSet.Fields("UsageQty").Value = Val(PGrphSet.Fields("UsageQty").Value & "") + (KQty * StkOQty * QtyCol) 'Upd qty read field

                                        If UpdateRec(PGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                                        If CsgnYN Then 'locn usage updates
                                            ' Location usage is keyed on CsgnList, so for type "X"
                                            ' invoices it is recorded against the receiving area,
                                            ' not CsgnFrom where the stock was taken.
                                            CsgnGrphSet.Seek("=", Part, CsgnList, Yr, Mth)
                                            If CsgnGrphSet.NoMatch = False Then
                                                If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            Else
                                                If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                CsgnGrphSet.Fields("Part").Value = Part
                                                CsgnGrphSet.Fields("Area").Value = CsgnList
                                                CsgnGrphSet.Fields("Year").Value = Yr
                                                CsgnGrphSet.Fields("Month").Value = Mth
                                            End If
                                            CsgnGrphSet.Fields("UsageQty").Value = Val(CsgnGrphSet.Fields("UsageQty").Value & "") + (KQty * StkOQty * QtyCol) 'Upd qty read field
                                            If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If

                                        ' Unless suppressed, each component gets a "KM"
                                        ' transaction with status "KC". Its Supp is the negative
                                        ' of the quantity consumed, so a normal build logs stock
                                        ' going out.
                                        If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                            If AddNewRec(StkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            Qtrn(StkSet, "ID", "KM" & Trim(InvoiceNo))
                                            Qtrn(StkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                            Qtrn(StkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNo")))
                                            Qtrn(StkSet, "InvNo", InvoiceNo)
                                            Qtrn(StkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                            Qtrn(StkSet, "TrnType", "KM") 'Kit Manual Use
                                            Qtrn(StkSet, "Part", kitpart)
                                            Qtrn(StkSet, "SuppPart", SuppPart)
                                            Qtrn(StkSet, "Status", "KC")
                                            Qtrn(StkSet, "Supp", -KQty * StkOQty * QtyCol)
                                            Qtrn(StkSet, "Cost", StkOPrice)
                                            Qtrn(StkSet, "InStkQty", InStkQty)
                                            Qtrn(StkSet, "WHQty", CsgnQty)
                                            Qtrn(StkSet, "BatchNo", recBatchNo)
                                            Qtrn(StkSet, "EnteredFrom", "IE")
                                            Qtrn(StkSet, "Source", trnSource)
                                            ' With consignment set in Infoset, FromArea is
                                            ' CsgnList. For transfers ("X") it is CsgnFrom
                                            ' instead, and ToArea is CsgnList.
                                            If Infoset.Fields("CsgnYN").Value = True Then
                                                Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                                If InvType = "X" Then
                                                    Qtrn(StkSet, "FromArea", Trim(CsgnFrom))
                                                    Qtrn(StkSet, "ToArea", Trim(CsgnList))
                                                End If
                                            End If
                                            If UpdateRec(StkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If

                                    End If
                                Next

                                'Moved here to avoid conflict with record being used already
                                QtyCol = 1
                                ' QtyCol is set again here because the kit's own change also
                                ' follows the invoice sign. The kit row is sought again since the
                                ' component loop moved Prodset.
                                If InvType = "C" Then QtyCol = -1
                                Prodset.Seek("=", SuppPart)
                                If Prodset.NoMatch = False Then
                                    whqty = 0
                                    InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                    If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then

                                        If EditRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        ' Current and last cost become the rolled-up kit cost.
                                        ' Average cost is weighted by quantity unless the old
                                        ' average is 0, old stock is at most 1, or new stock is
                                        ' below 1; in those cases the kit cost is used directly,
                                        ' which also avoids dividing by zero. Example: 10 on hand
                                        ' at 15, plus 5 at 18, gives (150 + 90) / 15 = 16.
                                        OldAveCost = Val(Prodset.Fields("AveCost").Value & "")
                                        OldQty = Val(Prodset.Fields("InStkQty").Value & "")
                                        NewQty = OldQty + StkOQty * QtyCol
                                        NewAveCost = OldStkOPrice
                                        Prodset.Fields("CurrCost").Value = OldStkOPrice
                                        Prodset.Fields("LastCost").Value = OldStkOPrice
                                        If OldAveCost = 0 Or OldQty <= 1 Or NewQty < 1 Then
                                            Prodset.Fields("AveCost").Value = OldStkOPrice
                                        Else
                                            Prodset.Fields("AveCost").Value = (OldQty * OldAveCost + StkOQty * QtyCol * OldStkOPrice) / NewQty
                                        End If
                                        Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Upd total value field
                                        whqty = Val(Prodset.Fields("InStkQty").Value & "")

                                        ' With consignment, the built kits go into location Lcn. A
                                        ' missing location record is created, and the same
                                        ' weighted-average rule is applied to the location's own
                                        ' quantity and cost.
                                        If CsgnYN And Lcn <> "" Then 'Location
                                            CsgnSet.Seek("=", SuppPart, Lcn)
                                            If CsgnSet.NoMatch = False Then
                                                If EditRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            Else
                                                If AddNewRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                CsgnSet.Fields("Part").Value = SuppPart
                                                CsgnSet.Fields("Area").Value = Lcn
                                            End If

                                            CsgnOldAveCost = Val(CsgnSet.Fields("AveCost").Value & "")
                                            CsgnOldQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            CsgnNewQty = CsgnOldQty + StkOQty * QtyCol
                                            NewAveCost = OldStkOPrice
                                            CsgnSet.Fields("CurrCost").Value = OldStkOPrice
                                            CsgnSet.Fields("LastCost").Value = OldStkOPrice
                                            If CsgnOldAveCost = 0 Or CsgnOldQty <= 1 Or CsgnNewQty < 1 Then
                                                CsgnSet.Fields("AveCost").Value = OldStkOPrice
                                            Else
                                                CsgnSet.Fields("AveCost").Value = (CsgnOldQty * CsgnOldAveCost + StkOQty * QtyCol * OldStkOPrice) / CsgnNewQty
                                            End If

                                            ' Location stock rises by the built quantity, and
                                            ' CsgnQty keeps the result for the transaction's
                                            ' WHQty.
                                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + (StkOQty * QtyCol)
                                            CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Upd total value field
                                            CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "") 'Upd local qty field
                                            CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "") 'Upd local value field

                                            ' The kit's quantity is passed to updateKitLcnDAO
                                            ' negated, the opposite sign to the components,
                                            ' because its stock rises while theirs falls.
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                If Lcn = CsgnWH Then 'if location is Drum location
                                                    rc = updateKitLcnDAO(SuppPart, Lcn, Trim(Prodset.Fields("Location").Value & ""), -StkOQty * QtyCol)
                                                Else
                                                    rc = updateKitLcnDAO(SuppPart, Lcn, Trim(CsgnSet.Fields("Location").Value & ""), -StkOQty * QtyCol)
                                                End If
                                            End If

                                            ' The location row is saved before CsgnSet is moved to
                                            ' the warehouse row. The product total is then worked
                                            ' out again over all areas, as for components.
                                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                                            CsgnSet.Seek("=", SuppPart, CsgnWH)
                                            If CsgnSet.NoMatch = False Then whqty = Val(CsgnSet.Fields("InStkqty").Value & "") Else whqty = 0

                                            Part = SuppPart
                                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)

                                        Else

                                            ' Without consignment, the product's own stock rises
                                            ' by the built quantity, and bin locations are synced
                                            ' first when required.
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                rc = updateKitLcnDAO(SuppPart, "", Trim(Prodset.Fields("Location").Value & ""), -StkOQty * QtyCol)
                                            End If

                                            Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("Instkqty").Value & "") + (StkOQty * QtyCol) 'Upd inst qty field
                                            whqty = Val(Prodset.Fields("InstkQty").Value & "")

                                        End If

                                        ' LocalQty follows the same rule as for components:
                                        ' warehouse quantity less customer orders.
                                        Prodset.Fields("LocalQty").Value = whqty - Val(Prodset.Fields("CustOrdQty").Value & "") 'Upd local qty field
                                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "") 'Upd local value field

                                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                        ' KitCost and InStkQty are read before the row is saved,
                                        ' and the kit's transaction below uses them.
                                        KitCost = Val(Prodset.Fields("AveCost").Value & "") 'used for cost fld on stkO line below
                                        InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                        If UpdateRec(Prodset) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)

                                    End If

                                    ' The kit's own "KM" transaction uses status "K" and a
                                    ' positive Supp for kits built, costed at the new average. It
                                    ' is written even when the kit row was not found again.
                                    If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                        If AddNewRec(StkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        Qtrn(StkSet, "ID", "KM" & Trim(InvoiceNo))
                                        Qtrn(StkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                        Qtrn(StkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNo")))
                                        Qtrn(StkSet, "InvNo", InvoiceNo)
                                        Qtrn(StkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                        Qtrn(StkSet, "TrnType", "KM") 'Kit Manual Use
                                        Qtrn(StkSet, "Part", SuppPart)
                                        Qtrn(StkSet, "Status", "K")
                                        Qtrn(StkSet, "Supp", StkOQty * QtyCol)
                                        Qtrn(StkSet, "Cost", KitCost)
                                        Qtrn(StkSet, "InStkQty", InStkQty)
                                        Qtrn(StkSet, "WHQty", CsgnQty)
                                        Qtrn(StkSet, "BatchNo", recBatchNo)
                                        Qtrn(StkSet, "EnteredFrom", "IE")
                                        Qtrn(StkSet, "Source", trnSource)
                                        If Infoset.Fields("CsgnYN").Value = True Then
                                            Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                            If InvType = "X" Then
                                                Qtrn(StkSet, "FromArea", Trim(CsgnFrom))
                                                Qtrn(StkSet, "ToArea", Trim(CsgnList))
                                            End If
                                        End If
                                        If UpdateRec(StkSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            Next

            ' True is returned only after every line of stkO has been looked at, unless the
            ' consignment check above returned early.
            Return True

        Catch ex As Exception
            ' The error is logged with the class and method name. The message is kept in
            ' PBS.errorMessage for the caller, and rows saved before the failure are not reversed
            ' here.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

End Class
