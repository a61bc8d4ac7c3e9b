' Posts the stock effects of goods-in rows that are kits, working through open DAO recordsets that
' the rest of UpdateGoodsin shares. For each row in stkO whose part is found in KitInvSet and
' Prodset, the components listed in the Kit table are charged out: they get usage (and optionally
' sales), less stock, location and area changes, monthly usage graphs and a KM stock transaction.
' After that, the kit part itself gets the new quantity through its location and a weighted
' average cost built from the summed component costs. So the component loop must finish before the
' kit part is costed. Any failure is logged, copied into errorMessage and returned as False.
Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access
Imports System.Math
Partial Class UpdateGoodsin
#Region " Update Kits DAO"
    '##### Updates Stock qtys for kits in DAO table 
    Private Function UpdateKitsDAO() As Boolean
        ' These are declared outside the Try so that the Finally block can still close a recordset
        ' or query left open when an exception is thrown partway through a row.
        Dim CsgnRst As Dao.Recordset = Nothing
        Dim KitQry As Dao.QueryDef = Nothing
        Try
            Dim PSupp As Single
            Dim LineCst As Double
            Dim Subs As Integer
            Dim StkBal As Double
            Dim StkCost As Single
            Dim Csgn As String
            Dim NewStkQty As Single
            ' TotAvCst sums, for one stkO row, the average cost of each component times its
            ' quantity per kit, giving the cost of one kit used later for the kit part's costs.
            Dim KitAvCst, TotAvCst As Double
            Dim OldEx As Double
            Dim OldStk As Double
            Dim Part As String
            Dim KPart As String
            Dim KQty As Single
            Dim UseSign As Integer
            Dim CsgnQty As Single
            Dim CsgnLoc As String
            Dim PKitPart As String
            Dim StockQty As Single
            Dim Mysql As String
            Dim i As Integer
            Dim CsgnAvCst, CsgnStkQty, CsgnNewQty As Double
            TotAvCst = 0
            ' Rows are read from index 1 up to Length-1 through getO, so any entry at index 0 is
            ' never processed here.
            For Subs = 1 To stkO.Length - 1
                PKitPart = getO(stkO, Subs, "Part")
                ' The kit cost is reset for each row, so one kit's component costs never carry
                ' into the next kit.
                TotAvCst = 0
                ' Every row uses the same area, CsgnList, for its area, location and transaction
                ' updates.
                Csgn = CsgnList
                Part = Trim(getO(stkO, Subs, "Part"))
                PSupp = Val(getO(stkO, Subs, "Supp"))
                ' A blank row location is filled from the part or area record the first time it is
                ' needed and then kept for the rest of this row, so later components and the kit
                ' part reuse that location.
                CsgnLoc = Trim(getO(stkO, Subs, "Location"))
                ' This is a string comparison against twenty spaces, so a blank part fails it, and
                ' rows with zero supplied quantity are skipped entirely.
                If Trim(Part) > Space(20) And PSupp <> 0 Then
                    ' Try to find the Product on the Parts File
                    KitInvSet.Seek("=", Part)
                    ' Only parts found in KitInvSet are treated as kits. Seek works only if each
                    ' table recordset was opened with a matching index before this method is
                    ' called.
                    If Not KitInvSet.NoMatch Then
                        ' this stock is a KIT, we can offer sales and usage adjustments
                        ' Process the kit sale order - reduce stock by contents of kit
                        Prodset.Seek("=", Part)
                        ' The kit must also exist on the product file before any component is
                        ' touched.
                        If Not Prodset.NoMatch Then
                            ' Process part exists - OK to continue
                            'Scan kit files to update mtd and qty                      
                            If PSupp <> 0 Then
                                ' The kit code is passed as a query parameter rather than joined
                                ' into the SQL text, so a part number containing quotes cannot
                                ' break the statement.
                                Mysql = "PARAMETERS pKitCode Text ( 255 ); SELECT * FROM Kit Where KitCode = pKitCode"
                                KitQry = Pbsdb.CreateQueryDef("", Mysql)
                                KitQry.Parameters("pKitCode").Value = Part
                                CsgnRst = KitQry.OpenRecordset()
                                ' In DAO, RecordCount is only reliable once the recordset has
                                ' moved to its last row, so it moves last and then back to first
                                ' before the count drives the loop.
                                If CsgnRst.RecordCount > 0 Then
                                    CsgnRst.MoveLast()
                                    CsgnRst.MoveFirst()
                                    ' The loop counts up to RecordCount and advances with MoveNext
                                    ' at the bottom, including for components that are skipped.
                                    For i = 1 To CsgnRst.RecordCount
                                        ' UseSign is fixed at 1 here, so every component movement
                                        ' is KQty*PSupp. For example, 2 per kit with 5 kits
                                        ' supplied gives 10 units of usage and 10 units out of
                                        ' stock.
                                        UseSign = 1
                                        KPart = Trim(CsgnRst.Fields("KitPart").Value & "")
                                        KQty = Val(CsgnRst.Fields("KitQty").Value & "")
                                        'since the stock part is xx and the UseSign is +ve for sales so Part Use should be =-(PKitQty*part comp qty 
                                        Prodset.Seek("=", KPart)
                                        ' A component missing from the product file, or with a
                                        ' blank code, is skipped with no usage, stock or
                                        ' transaction written.
                                        If Not Prodset.NoMatch And KPart > Space(20) Then
                                            ' EditRec must succeed before any field is assigned.
                                            ' On failure the shared errorMessage is added to the
                                            ' thrown text so that the Catch logs it.
                                            If EditRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            StockQty = Val(Prodset.Fields("InStkQty").Value & "")
                                            CsgnQty = 0
                                            Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") + KQty * PSupp * UseSign
                                            Prodset.Fields("UseQtyYtd").Value = Val(Prodset.Fields("UseQtyYtd").Value & "") + KQty * PSupp * UseSign
                                            ' When the business setting says sales include usage,
                                            ' the same component quantity is also added to the
                                            ' month and year sales totals.
                                            If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                Prodset.Fields("SalQtyMtd").Value = Val(Prodset.Fields("SalQtyMtd").Value & "") + KQty * PSupp * UseSign
                                                Prodset.Fields("SalQtyYtd").Value = Val(Prodset.Fields("SalQtyYtd").Value & "") + KQty * PSupp * UseSign
                                            End If
                                            CsgnQty = Val(Prodset.Fields("InstkQty").Value & "")
                                            ' In consignment mode, stock is held per part and area
                                            ' in CsgnSet, and the product's total is rebuilt from
                                            ' the areas afterwards rather than reduced directly.
                                            If CsgnYN And Csgn <> "" Then
                                                ' The area record is found or created. A new record
                                                ' gets only its Part and Area keys, and its
                                                ' quantities start from whatever the new row holds,
                                                ' read through Val with "" appended so that Null
                                                ' counts as 0.
                                                CsgnSet.Seek("=", KPart, Csgn)
                                                If Not CsgnSet.NoMatch Then
                                                    If EditRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                Else
                                                    If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                    ' new area record
                                                    CsgnSet.Fields("Part").Value = KPart
                                                    CsgnSet.Fields("Area").Value = Csgn
                                                End If
                                                CsgnSet.Fields("UseQtyMtd").Value = Val(CsgnSet.Fields("UseQtyMtd").Value & "") + KQty * PSupp * UseSign
                                                CsgnSet.Fields("UseQtyYtd").Value = Val(CsgnSet.Fields("UseQtyYtd").Value & "") + KQty * PSupp * UseSign
                                                If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                    CsgnSet.Fields("SalQtyMtd").Value = Val(CsgnSet.Fields("SalQtyMtd").Value & "") + KQty * PSupp * UseSign
                                                    CsgnSet.Fields("SalQtyYtd").Value = Val(CsgnSet.Fields("SalQtyYtd").Value & "") + KQty * PSupp * UseSign
                                                End If
                                                ' This test holds for either value of ZeroStock, so
                                                ' the area stock reduction runs for any part whose
                                                ' flag has a value.
                                                If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                                    CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - KQty * PSupp * UseSign
                                                End If
                                                StkBal = Val(CsgnSet.Fields("InStkQty").Value & "")
                                                ' The area stock value is the new area quantity
                                                ' times the product-level average cost.
                                                CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                        'With more than one WH on goodsout sage automatically withdraws the part from one WH only, this is to facilitate svicing orders from a WH without 
                                                        'actually knowingfrom which WH to withdraw from 
                                                        If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                        ' When the row gave no location, the warehouse area
                                                        ' takes the product's location and any other area
                                                        ' takes the area record's location. Either may
                                                        ' already have been defaulted to TBA just above.
                                                        If CsgnLoc = "" Then
                                                            If Csgn = CsgnWH Then
                                                                CsgnLoc = Trim(Prodset.Fields("Location").Value & "")
                                                            Else
                                                                CsgnLoc = Trim(CsgnSet.Fields("Location").Value & "")
                                                            End If
                                                        End If
                                                        ' The location is reduced by the component amount,
                                                        ' the same negative figure that was taken off the
                                                        ' area stock.
                                                        rc = updateLcnDAO(KPart, Csgn, CsgnLoc, -KQty * PSupp * UseSign)
                                                        If rc = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                    End If
                                                End If
                                                ' The area record is saved before getInStkQtyDAO
                                                ' runs below, so that the recomputed total includes
                                                ' this change.
                                                If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                ' Now update the warehouse
                                                CsgnSet.Seek("=", KPart, CsgnWH)
                                                If Not CsgnSet.NoMatch Then
                                                    CsgnQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                                Else
                                                    CsgnQty = 0
                                                End If
                                                PKitPart = KPart
                                                ' The product's stock is replaced by the total
                                                ' across all areas from getInStkQtyDAO rather than
                                                ' being reduced by hand.
                                                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(PKitPart, "ALL", CsgnYN)
                                            Else
                                                ' Without consignment, the location is changed with
                                                ' an empty area and the product stock is reduced
                                                ' directly.
                                                If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                        If CsgnLoc = "" Then CsgnLoc = Trim(Prodset.Fields("Location").Value & "")
                                                        rc = updateLcnDAO(KPart, "", CsgnLoc, -KQty * PSupp * UseSign)
                                                        If rc = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                    End If
                                                End If
                                                ' With 3 in stock and 10 charged out, this leaves
                                                ' -7; no floor at zero is applied.
                                                If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("InStkqty").Value & "") - KQty * PSupp * UseSign
                                                CsgnQty = Val(Prodset.Fields("InstkQty").Value & "")
                                            End If
                                            ' Stock value is recomputed after either branch from
                                            ' the final quantity and the unchanged component
                                            ' average cost.
                                            Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                            ' If Active/In-Active flagged parts only, then we can set this part as active if ot was In-Active when we come to edit it
                                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                            ' LineCst is the cost of the components in one kit,
                                            ' not multiplied by PSupp. For example, an average
                                            ' cost of 2.50 times 2 per kit gives 5.00.
                                            LineCst = Val(Prodset.Fields("AveCost").Value & "") * KQty
                                            '6/8/2010
                                            If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                                ' If another component costs 1.00 with 3 per kit,
                                                ' TotAvCst becomes 5.00 + 3.00 = 8.00, the unit cost
                                                ' later given to the kit part.
                                                TotAvCst += LineCst
                                            End If
                                            StockQty = Val(Prodset.Fields("InStkQty").Value & "")
                                            ' The product must be saved before the graph and
                                            ' transaction updates, because the transaction reads
                                            ' stock back through getInStkQtyDAO.
                                            If UpdateRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)

                                            '*********
                                            ' Update usage and sales
                                            '*********
                                            Mth = Month(DueDateDT)
                                            ' Usage is grouped by the month and year of DueDateDT,
                                            ' not by the current date.
                                            Yr = Year(DueDateDT)
                                            PKitPart = KPart
                                            ' The monthly usage record is found or created by
                                            ' part, year and month, and the component amount is
                                            ' added to its UsageQty.
                                            PGrphSet.Seek("=", PKitPart, Yr, Mth)
                                            If Not PGrphSet.NoMatch Then
                                                If EditRec(PGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            Else
                                                If AddNewRec(PGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                'New Availabilty record
                                                PGrphSet.Fields("Part").Value = PKitPart
                                                PGrphSet.Fields("Year").Value = Yr
                                                PGrphSet.Fields("Month").Value = Mth
                                            End If
                                            PGrphSet.Fields("UsageQty").Value = Val(PGrphSet.Fields("UsageQty").Value & "") + KQty * PSupp * UseSign
                                            If UpdateRec(PGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            'Scan the area usage graph
                                            If CsgnYN Then
                                                ' The area usage graph is keyed on CsgnList and runs
                                                ' whenever CsgnYN is set, even when the area is
                                                ' blank and the area stock branch above was skipped.
                                                CsgnGrphSet.Seek("=", PKitPart, CsgnList, Yr, Mth)
                                                If Not CsgnGrphSet.NoMatch Then
                                                    If EditRec(CsgnGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                Else
                                                    If AddNewRec(CsgnGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                    ' we have new area detail record
                                                    CsgnGrphSet.Fields("Part").Value = PKitPart
                                                    CsgnGrphSet.Fields("Area").Value = CsgnList
                                                    CsgnGrphSet.Fields("Year").Value = Yr
                                                    CsgnGrphSet.Fields("Month").Value = Mth
                                                End If
                                                CsgnGrphSet.Fields("UsageQty").Value = Val(CsgnGrphSet.Fields("UsageQty").Value & "") + KQty * PSupp * UseSign
                                                If UpdateRec(CsgnGrphSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                            ' A KM transaction is written for each component
                                            ' unless kit transactions are switched off in
                                            ' Pbsinfoset.
                                            If Pbsinfoset.Fields("SupressKitTrn").Value = False Then
                                                If AddNewRec(GIStkSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                ' The ID is KM followed by the invoice number from
                                                ' the first pbsO row, so every component line of
                                                ' every kit in this batch shares the same ID.
                                                Qtrn(GIStkSet, "ID", "KM" & Trim(getO(pbsO, 1, "InvNo")))
                                                Qtrn(GIStkSet, "Reference", Trim(getO(pbsO, 1, "SuppCode")))
                                                Qtrn(GIStkSet, "OrderNo", Trim(getO(pbsO, 1, "OrderNumber")))
                                                Qtrn(GIStkSet, "InvNo", getO(pbsO, 1, "InvNo"))
                                                Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                                Qtrn(GIStkSet, "TrnType", "KM")
                                                Qtrn(GIStkSet, "Part", KPart)
                                                ' Supp holds the quantity as a negative movement,
                                                ' matching the stock reduction. Cost is the per-kit
                                                ' LineCst.
                                                Qtrn(GIStkSet, "Supp", -KQty * PSupp * UseSign)
                                                Qtrn(GIStkSet, "Cost", LineCst)
                                                ' Both quantities are read after the product and
                                                ' area records were saved, so they show the balances
                                                ' after this movement.
                                                Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(KPart, "ALL", CsgnYN))
                                                Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(KPart, Csgn, CsgnYN))
                                                Qtrn(GIStkSet, "BatchNo", recBatchNo)
                                                Qtrn(GIStkSet, "EnteredFrom", "GI")
                                                Qtrn(GIStkSet, "Source", "v12")
                                                ' FromArea is set only when Infoset has consignment
                                                ' turned on, which is a separate flag from CsgnYN
                                                ' used elsewhere here.
                                                If Infoset.Fields("CsgnYN").Value = True Then
                                                    Qtrn(GIStkSet, "FromArea", Trim(CsgnList))
                                                End If
                                                If UpdateRec(GIStkSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                        End If
                                        ' MoveNext is outside the match test, so a skipped
                                        ' component still advances the loop.
                                        CsgnRst.MoveNext()
                                    Next
                                End If
                                'process the stock part
                                'NOW COMPLETE THE DEALINGS WITH THE SALES PART USING KITQTY=1
                                UseSign = 1
                                ' The kit part is handled once per row after all its components,
                                ' as a receipt of PSupp units costed at TotAvCst.
                                Prodset.Seek("=", Part)
                                If Not Prodset.NoMatch Then
                                    CsgnQty = 0
                                    StockQty = Val(Prodset.Fields("InStkQty").Value & "")
                                    ' This test holds for either value of ZeroStock, so the kit
                                    ' part is edited whenever its flag has a value.
                                    If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                        If EditRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                        'Find out if the area relationship exists and update it
                                        OldStk = Val(Prodset.Fields("AveCost").Value & "")
                                        StkCost = Val(Prodset.Fields("InStkQty").Value & "")
                                        NewStkQty = StkCost + PSupp * UseSign
                                        KitAvCst = TotAvCst
                                        Prodset.Fields("LastCost").Value = TotAvCst
                                        If Pbsinfoset.Fields("POS").Value = True Then
                                            Prodset.Fields("CurrCost").Value = TotAvCst
                                        End If
                                        ' Average cost is reset to the kit cost when there is no
                                        ' previous cost, when stock is 1 or less, or when the new
                                        ' quantity is below 1. This keeps the weighted formula
                                        ' from using a tiny or negative divisor.
                                        If OldStk = 0 Or StkCost <= 1 Or NewStkQty < 1 Then
                                            Prodset.Fields("AveCost").Value = TotAvCst
                                        Else
                                            ' For example, 10 in stock at 7.00 plus 5 kits at 8.00
                                            ' gives (70 + 40) / 15 = 7.33.
                                            Prodset.Fields("AveCost").Value = ((StkCost * OldStk) + (PSupp * UseSign * TotAvCst)) / (NewStkQty)
                                        End If
                                        Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        CsgnQty = Val(Prodset.Fields("InStkQty").Value & "")
                                        ' In consignment mode the area record gets its own average
                                        ' cost from its own quantity, using the same reset rules
                                        ' as the product.
                                        If CsgnYN And Csgn <> "" Then
                                            CsgnSet.Seek("=", Part, Csgn)
                                            If Not CsgnSet.NoMatch Then
                                                If EditRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            Else
                                                '16/08/2010
                                                If AddNewRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                                ' new area record
                                                CsgnSet.Fields("Part").Value = Part
                                                CsgnSet.Fields("Area").Value = Csgn
                                            End If
                                            CsgnAvCst = Val(CsgnSet.Fields("AveCost").Value & "")
                                            CsgnStkQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            CsgnNewQty = CsgnStkQty + PSupp * UseSign
                                            KitAvCst = TotAvCst
                                            If Pbsinfoset.Fields("POS").Value = True Then
                                                CsgnSet.Fields("CurrCost").Value = TotAvCst
                                            End If
                                            CsgnSet.Fields("LastCost").Value = TotAvCst
                                            If CsgnAvCst = 0 Or CsgnStkQty <= 1 Or CsgnNewQty < 1 Then
                                                CsgnSet.Fields("AveCost").Value = TotAvCst
                                            Else
                                                CsgnSet.Fields("AveCost").Value = ((CsgnStkQty * CsgnAvCst) + (PSupp * UseSign * TotAvCst)) / (CsgnNewQty)
                                            End If
                                            StkBal = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            ' The area value uses the product's newly set average
                                            ' cost, not the area's own AveCost set just above.
                                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                If CsgnLoc = "" Then
                                                    If Csgn = CsgnWH Then
                                                        CsgnLoc = Trim(Prodset.Fields("Location").Value & "")
                                                    Else
                                                        CsgnLoc = Trim(CsgnSet.Fields("Location").Value & "")
                                                    End If
                                                End If
                                                ' The kit part's location is increased by PSupp, the
                                                ' opposite sign to the amounts charged to
                                                ' components.
                                                rc = updateLcnDAO(Part, Csgn, CsgnLoc, PSupp * UseSign)
                                                If rc = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                            If UpdateRec(CsgnSet) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            ' Now update the warehouse
                                            CsgnSet.Seek("=", Part, CsgnWH)
                                            If Not CsgnSet.NoMatch Then
                                                CsgnQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                            Else
                                                CsgnQty = 0
                                            End If
                                            PKitPart = Part
                                            ' As for components, the kit's product stock is
                                            ' rebuilt from all areas after the area record has
                                            ' been saved.
                                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(PKitPart, "ALL", CsgnYN)
                                        Else
                                            ' Without consignment, only the location receives the
                                            ' kit quantity here, using the row location or the
                                            ' product location.
                                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                                If CsgnLoc = "" Then CsgnLoc = Trim(Prodset.Fields("Location").Value & "")
                                                rc = updateLcnDAO(Part, "", CsgnLoc, PSupp * UseSign)
                                                If rc = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                            End If
                                            CsgnQty = Val(Prodset.Fields("InstkQty").Value & "")
                                        End If
                                        ' If Active/In-Active flagged parts only, then we can set this part as active if it was In-Active when we come to edit it
                                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                        OldEx = Val(Prodset.Fields("AveCost").Value & "")
                                        StockQty = Val(Prodset.Fields("InStkQty").Value & "")
                                        ' The kit part is saved last. If a failure comes after
                                        ' earlier UpdateRec calls, this method does not roll those
                                        ' records back.
                                        If UpdateRec(Prodset) = False Then Throw New System.Exception("Error UpdateKits " & errorMessage)
                                    End If
                                End If
                                ' The kit query and its recordset are closed and cleared for each
                                ' row, so that the next kit opens fresh ones and the Finally block
                                ' does not close them twice.
                                CsgnRst.Close()
                                CsgnRst = Nothing
                                KitQry.Close()
                                KitQry = Nothing
                            End If
                        End If
                    End If
                End If
            Next Subs
            ' True is returned only after every row has been processed without an exception.
            Return True
        Catch ex As Exception
            ' The log entry names this class and method. Callers read the cause from errorMessage
            ' after a False result.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        Finally
            ' This runs on both success and failure. After a normal finish both objects are
            ' already Nothing, so it matters mainly when an exception left them open.
            closeRS(CsgnRst)
            If KitQry IsNot Nothing Then KitQry.Close()
        End Try
    End Function

#End Region
End Class
