' Posts the stock effects of kit lines on an invoice or order held in the stkO rows. For each kit
' line it reads the component list from the Kit table and moves each component's stock by KitQty
' times the line quantity. It updates the product record, the optional consignment area record,
' the monthly usage graph and a KM transaction for each component. It then adds the built quantity
' to the kit part itself, with an average cost taken from the summed component costs. Prodset,
' CsgnSet and StkSet are shared cursors that are re-positioned by Seek between steps, so the order
' of seeks matters.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.DateAndTime
Partial Friend Class UpdateWorkShop

	''' <summary>
	''' Returns True when every line is processed, or when the consignment rule below stops early.
	''' Returns False after any failed edit, add or update, with the message left in
	''' PBS.errorMessage. Nothing here rolls back writes that were already made.
	''' </summary>
	Private Function UpdateKitsDAO() As Boolean
		
		'This procedure takes the qty of a Kit item and commits each kit component in
		'accordance with the quantity in the Kit definition file. All components are
		'updated to the stock file and transaction file. Sub-kits must not be defined
		'as they will not be extracted.
		Dim StkOQty As Single
		Dim SoldCost As Double
		Dim UpdPart As String, Temp As String
        Dim OldTotalVal As Double, PrevVal As Double
        ' InStkQty is only used for the stock-on-hand check. CurrInstk holds the quantity that is
        ' written to the transaction rows.
        Dim KitPart As String, KitQty As Single, InStkQty As Single, CurrInstk As Single
		' kitM is +1, or -1 for InvType "C", so every stock and usage movement below is reversed
		' for that type. TotalAveCost collects the cost of one kit from its components.
		Dim kitM As Integer, TotalAveCost As Double
		Dim OldInStkQty As Single, OldAveCost As Double, NewInStkQty As Single
		Dim CsgnOldInStkQty As Double, CsgnOldAveCost As Double, CsgnNewInStkQty As Double
        Dim UpdLocn As String
        ' BuildQty is how many kits must actually be built once stock already on hand is allowed
        ' for. NewComp is the quantity used to work out LocalQty.
        Dim NewComp As Single, BuildQty As Single
        Dim SQLExec As String
        ' An unnamed QueryDef is built with a parameter, so the kit code is passed as a value and
        ' is never spliced into the SQL text.
        Dim KitQry As Microsoft.Office.Interop.Access.Dao.QueryDef
        Dim KitRecs As Microsoft.Office.Interop.Access.Dao.Recordset
        Try
            TotalAveCost = 0
            ' Walks the stkO rows from index 1 up to the last row, so row 0 is never processed.
            For i As Integer = 1 To stkO.Length - 1
                UpdPart = PBS.getO(stkO, i, "Part")
                ' Reset for each line so that one kit's component cost never carries into the next
                ' kit's average cost.
                TotalAveCost = 0
                ' For InvType "X" the stock moves out of the CsgnFrom area; for every other type
                ' it moves out of CsgnList.
                If InvType = "X" Then
                    UpdLocn = CsgnFrom
                Else
                    UpdLocn = CsgnList
                End If
                Temp = Trim(PBS.getO(stkO, i, "Part"))
                ' Supp holds the line quantity. Val turns a blank or non-numeric value into 0, and
                ' a 0 makes the test below skip the line.
                StkOQty = Val(PBS.getO(stkO, i, "Supp"))
                Dim DoKits As Boolean = True
                ' When kit builds are prompted for, a line flagged BuildKit "N" is treated as an
                ' ordinary part, and its components are not touched.
                If Businfoset.Fields("KitBuildPrompt").Value = True Then
                    If PBS.getO(stkO, i, "BuildKit") = "N" Then DoKits = False
                End If

                ' The part code must sort above a run of twenty spaces, which excludes a blank
                ' code. A zero quantity or a declined build also skips the line.
                If Trim(Temp) > Space(20) And StkOQty <> 0 And DoKits Then
                    'This is a kit line - do kit commitments
                    'Call Kit Set to see if this part is a kit part.

                    If CsgnYN Then
                        ' With consignment on and KitFromCsgn off, a line whose area is not the
                        ' warehouse CsgnWH ends the whole method with True. Any later stkO rows
                        ' are then left unprocessed.
                        If Infoset.Fields("KitFromCsgn").Value = False And UCase(UpdLocn) <> UCase(CsgnWH) Then Return True
                    End If

                    'Process only kit parts
                    KitInvset.Seek("=", Temp)
                    If Not KitInvset.NoMatch Then
                        Prodset.Seek("=", Temp)
                        If Not Prodset.NoMatch Then
                            'Stock On Hand check
                            If Pbsinfoset.Fields("KitCheckStockLvl").Value = True Then
                                ' Appending "" means a Null field reads as 0 through Val instead
                                ' of raising an error.
                                InStkQty = Val(Prodset.Fields("instkqty").Value & "")
                                If CsgnYN Then
                                    CsgnSet.Seek("=", Temp, UpdLocn)
                                    ' In consignment mode, the stock checked is the stock in the
                                    ' line's area. A missing area record counts as no stock.
                                    If Not CsgnSet.NoMatch Then InStkQty = Val(CsgnSet.Fields("instkqty").Value & "") Else InStkQty = 0

                                End If
                                If InStkQty < 0 Then InStkQty = 0
                                BuildQty = 0
                                If StkOQty > InStkQty Then BuildQty = StkOQty - InStkQty
                                StkOQty = BuildQty
                            End If
                            ' Kits marked KitManual are built elsewhere, so only automatic kits
                            ' are exploded here.
                            If Prodset.Fields("KitManual").Value = False And StkOQty <> 0 Then

                                SQLExec = "PARAMETERS pKitCode Text ( 255 ); SELECT * FROM Kit Where KitCode = [pKitCode]"
                                KitQry = Pbsdb.CreateQueryDef("", SQLExec)
                                KitQry.Parameters("pKitCode").Value = Temp
                                KitRecs = KitQry.OpenRecordset()
                                ' The MoveLast and MoveFirst pair fills the DAO recordset and
                                ' returns to the first row before the EOF-driven loop starts.
                                If KitRecs.RecordCount > 0 Then
                                    KitRecs.MoveLast()
                                    KitRecs.MoveFirst()

                                    Do Until KitRecs.EOF

                                        kitM = 1
                                        If InvType = "C" Then kitM = -1
                                        ' Each Kit row names one component and how many of it go
                                        ' into a single kit. Sub-kits are not expanded further.
                                        KitPart = Trim(CStr(KitRecs.Fields("KitPart").Value & ""))

                                        KitQty = Val(KitRecs.Fields("KitQty").Value & "")
                                        Prodset.Seek("=", KitPart)
                                        ' Components with a blank code, or with no product record,
                                        ' post no stock, no graph entry and no transaction.
                                        If KitPart > Space(20) And Not Prodset.NoMatch Then
                                            If EditRec(Prodset) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If

                                            CurrInstk = Val(Prodset.Fields("InStkQty").Value & "")

                                            NewComp = 0

                                            'fudge to avoid limited kit item stock updates
                                            If (Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True) Then
                                                ' Usage grows by the component quantity consumed.
                                                ' For example, KitQty 2 × 6 kits × kitM 1 adds 12;
                                                ' for InvType "C" it subtracts 12.
                                                Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + (KitQty * StkOQty * kitM)
                                                Prodset.Fields("UseQtyYtd").Value = Val(Prodset.Fields("UseQtyYtd").Value & "") + (KitQty * StkOQty * kitM)
                                                ' When the business counts usage as sales, the same
                                                ' quantity is added to the sales totals as well.
                                                If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                    Prodset.Fields("SalQtyMtd").Value = Val(Prodset.Fields("SalQtyMtd").Value & "") + (KitQty * StkOQty * kitM)
                                                    Prodset.Fields("SalQtyYtd").Value = Val(Prodset.Fields("SalQtyYtd").Value & "") + (KitQty * StkOQty * kitM)
                                                End If
                                                Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InstkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")


                                                NewComp = Val(Prodset.Fields("InstkQty").Value & "")
                                                'Update Consignment Stock main
                                                If CsgnYN And UpdLocn <> "" Then
                                                    CsgnSet.Seek("=", KitPart, UpdLocn)
                                                    If Not CsgnSet.NoMatch Then
                                                        If EditRec(CsgnSet) = False Then
                                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                        End If
                                                    Else
                                                        ' A component with no record in this area gets a new
                                                        ' one, keyed by Part and Area, before the quantities
                                                        ' are changed.
                                                        If AddNewRec(CsgnSet) = False Then
                                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                        End If
                                                        CsgnSet.Fields("Part").Value = KitPart
                                                        CsgnSet.Fields("Area").Value = UpdLocn
                                                    End If
                                                    CsgnSet.Fields("UseQtyMtd").Value = Val(CsgnSet.Fields("UseQtyMtd").Value & "") + (KitQty * StkOQty * kitM)
                                                    CsgnSet.Fields("UseQtyYtd").Value = Val(CsgnSet.Fields("UseQtyYtd").Value & "") + (KitQty * StkOQty * kitM)
                                                    If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                        CsgnSet.Fields("SalQtyMtd").Value = Val(CsgnSet.Fields("SalQtyMtd").Value & "") + (KitQty * StkOQty * kitM)
                                                        CsgnSet.Fields("SalQtyYtd").Value = Val(CsgnSet.Fields("SalQtyYtd").Value & "") + (KitQty * StkOQty * kitM)
                                                    End If
                                                    ' Area stock falls by the consumed quantity, which
                                                    ' can take it below zero.
                                                    CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - (KitQty * StkOQty * kitM)

                                                    ' CsgnQty is a class-level value. It carries the
                                                    ' area's new stock into the WHQty field of the
                                                    ' transaction written further down.
                                                    CsgnQty = CSng(Val(CsgnSet.Fields("InStkQty").Value & "")) 'for cost calc
                                                    ' Area values are priced at the product's average
                                                    ' cost, not at the area's own AveCost.
                                                    CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                    CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                                    CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                    If UpdateRec(CsgnSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If

                                                    ' LocalQty on the product record is based on the
                                                    ' warehouse area's stock, not on the total. A
                                                    ' missing warehouse record gives 0.
                                                    CsgnSet.Seek("=", KitPart, CsgnWH)
                                                    If Not CsgnSet.NoMatch Then
                                                        NewComp = Val(CsgnSet.Fields("InStkqty").Value & "")
                                                    Else
                                                        NewComp = 0
                                                    End If
                                                    UpdPart = KitPart
                                                    ' The product total is not reduced directly in this
                                                    ' branch; it is replaced by the value that
                                                    ' getInStkQtyDAO returns for "ALL".
                                                    Prodset.Fields("InStkQty").Value = getInStkQtyDAO(UpdPart, "ALL", CsgnYN)

                                                Else
                                                    Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("InStkqty").Value & "") - (KitQty * StkOQty * kitM)
                                                    NewComp = Val(Prodset.Fields("InstkQty").Value & "")
                                                End If

                                                Prodset.Fields("LocalQty").Value = NewComp - Val(Prodset.Fields("CustOrdQty").Value & "")
                                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                                                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                                                ' SoldCost is the cost of the component in one kit.
                                                ' For example, AveCost 3 × KitQty 2 gives 6.
                                                SoldCost = Val(Prodset.Fields("AveCost").Value & "") * KitQty

                                                If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                                    ' Summed over all components, this gives the unit
                                                    ' cost of the kit. For example, 6 for one component
                                                    ' plus 5 for another gives 11.
                                                    TotalAveCost = TotalAveCost + SoldCost
                                                End If
                                                ' Read back after the move, so the transaction row
                                                ' records the stock level once the component has
                                                ' been consumed.
                                                CurrInstk = Val(Prodset.Fields("InStkQty").Value & "")

                                                ' The modified date is stored as text in
                                                ' day/month-name/year form.
                                                Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                                If UpdateRec(Prodset) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            End If

                                            'KIT QTY Transaction - For each Kit entry
                                            Mth = Month(DueDateDT)
                                            Yr = Year(DueDateDT)
                                            'CUST/JC PART
                                            UpdPart = KitPart
                                            ' Usage history is kept per part, year and month of
                                            ' DueDateDT. A month with no record gets a new one.
                                            PGrphSet.Seek("=", UpdPart, Yr, Mth)
                                            If Not PGrphSet.NoMatch Then
                                                If EditRec(PGrphSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            Else
                                                If AddNewRec(PGrphSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                                PGrphSet.Fields("Part").Value = UpdPart
                                                PGrphSet.Fields("Year").Value = Yr
                                                PGrphSet.Fields("Month").Value = Mth
                                            End If
                                            PGrphSet.Fields("UsageQty").Value = Val(PGrphSet.Fields("UsageQty").Value & "") + (KitQty * StkOQty * kitM)
                                            If UpdateRec(PGrphSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            'Update Consignment Stock for Entered From Qty & Values
                                            If CsgnYN Then
                                                ' Graph rows are always posted against CsgnList,
                                                ' even for InvType "X", where the stock itself moved
                                                ' out of CsgnFrom.
                                                CsgnGrphSet.Seek("=", UpdPart, CsgnList, Yr, Mth)
                                                If Not CsgnGrphSet.NoMatch Then
                                                    If EditRec(CsgnGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                Else
                                                    If AddNewRec(CsgnGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                    CsgnGrphSet.Fields("Part").Value = UpdPart
                                                    CsgnGrphSet.Fields("Area").Value = CsgnList
                                                    CsgnGrphSet.Fields("Year").Value = Yr
                                                    CsgnGrphSet.Fields("Month").Value = Mth
                                                End If
                                                CsgnGrphSet.Fields("UsageQty").Value = Val(CsgnGrphSet.Fields("UsageQty").Value & "") + (KitQty * StkOQty * kitM)
                                                If UpdateRec(CsgnGrphSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            End If

                                            ' When kit transactions are suppressed, stock and
                                            ' usage are still updated, but no KM rows are written.
                                            If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                                'KIT MATERIAL TRANSACTION FILE
                                                If AddNewRec(StkSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                                ' Component rows and the kit's own row share the ID
                                                ' "KM" plus the invoice number.
                                                Qtrn(StkSet, "ID", "KM" + Trim(InvoiceNo))
                                                Qtrn(StkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                                Qtrn(StkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNo")))
                                                Qtrn(StkSet, "InvNo", InvoiceNo)
                                                Qtrn(StkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                                Qtrn(StkSet, "TrnType", "KM")
                                                Qtrn(StkSet, "Part", KitPart)
                                                Qtrn(StkSet, "Supp", CStr(-KitQty * StkOQty * kitM))
                                                ' Cost is the cost per kit of this component, not
                                                ' multiplied by the number of kits built.
                                                Qtrn(StkSet, "Cost", CStr(SoldCost))
                                                Qtrn(StkSet, "InStkQty", CStr(CurrInstk))
                                                Qtrn(StkSet, "WHQty", CStr(CsgnQty))
                                                Qtrn(StkSet, "BatchNo", CStr(recBatchNo))
                                                Qtrn(StkSet, "EnteredFrom", "IE")
                                                Qtrn(StkSet, "Source", trnSource)
                                                If Infoset.Fields("CsgnYN").Value = True Then
                                                    ' FromArea defaults to CsgnList. For transfers
                                                    ' (InvType "X") it becomes CsgnFrom, and ToArea is
                                                    ' set to CsgnList.
                                                    Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                                    If InvType = "X" Then
                                                        Qtrn(StkSet, "FromArea", Trim(CsgnFrom))
                                                        Qtrn(StkSet, "ToArea", Trim(CsgnList))
                                                    End If
                                                End If

                                                If UpdateRec(StkSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            End If

                                        End If
                                        KitRecs.MoveNext()
                                    Loop
                                End If
                                ' The kit recordset is closed whether or not it returned any rows.
                                KitRecs.Close()
                                'end of SQL for KITS

                                'Update Kit sub-total part
                                kitM = 1
                                If InvType = "C" Then kitM = -1

                                ' Prodset has to be re-positioned here because the component loop
                                ' left it on the last component that was sought.
                                Prodset.Seek("=", Temp)

                                'Maintain Stock File entries
                                If Not Prodset.NoMatch Then
                                    'Put the calculated Ave cost of the kit components in the Cost fields to set the Part Ave.

                                    NewComp = 0
                                    CurrInstk = Val(Prodset.Fields("InStkQty").Value & "")
                                    If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                        If EditRec(Prodset) = False Then
                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If

                                        OldAveCost = Val(Prodset.Fields("AveCost").Value & "")
                                        OldInStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                        ' NewInStkQty is the quantity after the build, and it is
                                        ' used only to weight the average cost.
                                        NewInStkQty = OldInStkQty + StkOQty * kitM

                                        OldTotalVal = TotalAveCost
                                        Prodset.Fields("CurrCost").Value = TotalAveCost
                                        Prodset.Fields("LastCost").Value = TotalAveCost
                                        ' For a first or near-empty stock, the kit's average cost
                                        ' simply becomes the component cost. For example, if
                                        ' OldAveCost is 0, then AveCost becomes 11.
                                        If OldAveCost = 0 Or OldInStkQty <= 1 Or NewInStkQty < 1 Then
                                            Prodset.Fields("AveCost").Value = TotalAveCost
                                        Else
                                            ' Weighted average: with 4 on hand at 10 and 6 built
                                            ' at 11, the result is (40 + 66) / 10 = 10.6.
                                            Prodset.Fields("AveCost").Value = (((OldInStkQty * OldAveCost) + (StkOQty * kitM * TotalAveCost)) / (NewInStkQty))
                                        End If

                                        ' Stock value is priced from the product's InStkQty as it
                                        ' stands before the quantity change made below.
                                        Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        NewComp = Val(Prodset.Fields("InStkQty").Value & "")

                                        'Stock Group Control Update
                                        If CsgnYN And UpdLocn <> "" Then
                                            ' The kit's consignment record for the line's area is
                                            ' found, or created, in the same way as for the
                                            ' components.
                                            CsgnSet.Seek("=", Temp, UpdLocn)
                                            If Not CsgnSet.NoMatch Then
                                                If EditRec(CsgnSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            Else
                                                If AddNewRec(CsgnSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                                CsgnSet.Fields("Part").Value = Temp
                                                CsgnSet.Fields("Area").Value = UpdLocn
                                            End If

                                            CsgnOldAveCost = Val(CsgnSet.Fields("AveCost").Value & "")
                                            CsgnOldInStkQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            CsgnNewInStkQty = CsgnOldInStkQty + StkOQty * kitM

                                            OldTotalVal = TotalAveCost
                                            CsgnSet.Fields("CurrCost").Value = TotalAveCost
                                            CsgnSet.Fields("LastCost").Value = TotalAveCost
                                            ' The area's average cost follows the same rule as the
                                            ' product's, but uses the area's old quantity and old
                                            ' cost.
                                            If CsgnOldAveCost = 0 Or CsgnOldInStkQty <= 1 Or CsgnNewInStkQty < 1 Then
                                                CsgnSet.Fields("AveCost").Value = TotalAveCost
                                            Else

                                                CsgnSet.Fields("AveCost").Value = (((CsgnOldInStkQty * CsgnOldAveCost) + (StkOQty * kitM * TotalAveCost)) / (CsgnNewInStkQty))
                                            End If

                                            ' Area stock rises by the built quantity after the
                                            ' average cost has been worked out from the quantity
                                            ' held before.
                                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + (StkOQty * kitM)
                                            CsgnQty = CSng(Val(CsgnSet.Fields("InStkQty").Value & "")) 'for cost calc

                                            ' InstkVal uses the product's average cost, while
                                            ' LocalVal below uses the area's own AveCost.
                                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                            CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                            CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                                            If UpdateRec(CsgnSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            ' As with components, the product's LocalQty is based
                                            ' on the warehouse area's stock.
                                            CsgnSet.Seek("=", Temp, CsgnWH)
                                            If Not CsgnSet.NoMatch Then
                                                NewComp = Val(CsgnSet.Fields("InStkqty").Value & "")
                                            Else
                                                NewComp = 0
                                            End If
                                            UpdPart = Temp
                                            ' In consignment mode the kit's product total is set
                                            ' from getInStkQtyDAO rather than being increased
                                            ' directly.
                                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(UpdPart, "ALL", CsgnYN)
                                        Else
                                            'Update Main Stk quantity field
                                            Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("Instkqty").Value & "") + (StkOQty * kitM)
                                            NewComp = Val(Prodset.Fields("InstkQty").Value & "")
                                        End If
                                        ' LocalQty again subtracts only customer orders from
                                        ' NewComp.
                                        Prodset.Fields("LocalQty").Value = NewComp - Val(Prodset.Fields("CustOrdQty").Value & "")
                                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                                        ' PrevVal captures the updated average cost, which becomes
                                        ' the Cost on the kit's transaction row.
                                        PrevVal = Val(Prodset.Fields("AveCost").Value & "")
                                        CurrInstk = Val(Prodset.Fields("InStkQty").Value & "")

                                        Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                        If UpdateRec(Prodset) = False Then
                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                    End If

                                    If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                        'KIT TRANSACTION FILE
                                        If AddNewRec(StkSet) = False Then
                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                        Qtrn(StkSet, "ID", "KM" + Trim(InvoiceNo))
                                        Qtrn(StkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                        Qtrn(StkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNo")))
                                        Qtrn(StkSet, "InvNo", InvoiceNo)
                                        Qtrn(StkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                        Qtrn(StkSet, "TrnType", "KM")
                                        Qtrn(StkSet, "Part", Temp)
                                        ' A positive movement of the built quantity. It is
                                        ' negative for InvType "C" because kitM is -1.
                                        Qtrn(StkSet, "Supp", CStr(StkOQty * kitM))
                                        Qtrn(StkSet, "Cost", CStr(PrevVal))
                                        Qtrn(StkSet, "InStkQty", CStr(CurrInstk))
                                        Qtrn(StkSet, "WHQty", CStr(CsgnQty))
                                        Qtrn(StkSet, "BatchNo", CStr(recBatchNo))
                                        Qtrn(StkSet, "EnteredFrom", "IE")
                                        Qtrn(StkSet, "Source", trnSource)
                                        If Infoset.Fields("CsgnYN").Value = True Then
                                            Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                            If InvType = "X" Then
                                                Qtrn(StkSet, "FromArea", Trim(CsgnFrom))
                                                Qtrn(StkSet, "ToArea", Trim(CsgnList))
                                            End If
                                        End If

                                        If UpdateRec(StkSet) = False Then
                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next i
            ' Reached only after every stkO row has been processed without a failure.
            Return True
        Catch ex As Exception
            ' Any failure closes the kit recordset, logs the class and method name with the
            ' message, and saves the message in PBS.errorMessage for the caller.
            closeRS(KitRecs)
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            closeRS(KitRecs)
            Return False
        End Try

    End Function

End Class
