' Turns the kit lines of a document into stock movements: each line in stkO that names a kit and
' qualifies gets its components consumed and the kit itself added to stock. For every qualifying
' line, the kit's component rows are read from the Kit table, and each found component has its
' usage, sales, stock, local quantity and value changed, its monthly usage graph rows bumped, and
' optionally a "KM" stock transaction written. The summed component cost then sets the kit's new
' current, last and average cost, its stock is raised, and a matching "KM" transaction is written
' for the kit. Product, consignment-area, graph and stock recordsets are shared with the rest of
' the partial class and must be open and positioned by seeks before each edit. Any failed edit,
' add or update throws, and the outer handler turns it into a False result with the message in
' PBS.errorMessage.
Imports System.Data.SqlClient
Partial Class UpdateWorkShop

    ''' <summary>
    ''' Returns True when every qualifying line was processed, or when the consignment check at the
    ''' top of a line ends the run early; returns False after logging when any step throws.
    ''' </summary>
    Private Function UpdateKitsDAO() As Boolean
        Try
            ' Quantities are Single and money values are Double; KitBuildSupp starts as the number
            ' of kits on the line and may be cut down to the shortfall when stock levels are
            ' checked.
            Dim KitBuildQty, KitBuildSupp, Qty, LocalQty, InStkQty, WHPartQty, KitInStkQty, tempQty As Single
            Dim StkValueChange As Double = 0
            Dim ValueChange, KitCost, StkAveCost, KitValueChange As Double
            Dim Wh, KitPart, Part, PrtMsg As String

            'Kitmast records
            Dim i, Mult As Integer
            Dim KitQtyOk As Boolean
            ' Rows are read from index 1 up to Length - 1, so element 0 of stkO is never
            ' processed.
            For i = 1 To stkO.Length - 1
                Part = PBS.getO(stkO, i, "Part")
                ' StkValueChange is reset per line because it accumulates the cost of one unit of
                ' this kit from its components and is then used as the kit's new cost.
                StkValueChange = 0

                'Check if any sub is a kit, 
                If InvType = "X" Then Wh = CsgnFrom Else Wh = CsgnList
                KitPart = Trim(PBS.getO(stkO, i, "Part"))
                KitBuildSupp = Val(PBS.getO(stkO, i, "Supp"))
                ' When KitBuildPrompt is on, a line marked BuildKit = "N" is left alone, so
                ' neither the components nor the kit stock change for it.
                KitQtyOk = True
                If Businfoset.Fields("KitBuildPrompt").Value = True Then
                    If PBS.getO(stkO, i, "BuildKit") = "N" Then KitQtyOk = False
                End If
                ' The comparison against twenty spaces acts as a non-blank test on the kit code; a
                ' zero supply quantity also skips the line.
                If Trim(KitPart) > Space(20) And KitBuildSupp <> 0 And KitQtyOk = True Then


                    ' Under consignment, if kits may not be built from consignment areas and the
                    ' working area is not the consignment warehouse, the function returns True at
                    ' once, which ends the whole loop, so lines after this one get no kit
                    ' processing either.
                    If CsgnYN = True Then
                        'Dont update kit structure if from is not csgn 
                        'If in WH , from Wh (Invoicing only, Xfer does its own stk )
                        If Infoset.Fields("KitFromCsgn").Value = False And UCase(Wh) <> UCase(CsgnWH) Then
                            UpdateKitsDAO = True
                            Exit Function
                        End If
                    End If
                    ' Only parts present both in KitInvset and in Prodset go on to kit building.
                    KitInvset.Seek("=", KitPart)
                    If Not KitInvset.NoMatch Then ' probably dont need this
                        Prodset.Seek("=", KitPart)
                        If Not Prodset.NoMatch Then
                            'Kit stk qty is record level so no need to recalc
                            If Pbsinfoset.Fields("KitCheckStockLvl").Value = True Then
                                InStkQty = Val(Prodset.Fields("instkqty").Value & "")
                                ' Under consignment the stock checked is the kit's stock in area
                                ' Wh; a missing area record counts as none in stock.
                                If CsgnYN Then
                                    CsgnSet.Seek("=", KitPart, Wh)
                                    If Not CsgnSet.NoMatch Then
                                        InStkQty = Val(CsgnSet.Fields("instkqty").Value & "")
                                    Else
                                        InStkQty = 0
                                    End If
                                End If
                                ' Negative stock is treated as zero, so the whole supply quantity
                                ' is built.
                                If InStkQty < 0 Then InStkQty = 0
                                'Work out useable qty that will be used.
                                LocalQty = 0
                                If KitBuildSupp > InStkQty Then
                                    LocalQty = KitBuildSupp - InStkQty
                                End If
                                KitBuildSupp = LocalQty
                            End If

                            ' Kits flagged KitManual are never exploded here, and neither
                            ' components nor the kit itself are touched.
                            If Prodset.Fields("KitManual").Value = False And KitBuildSupp <> 0 Then


                                Dim stmt As String
                                Dim ktset As Microsoft.Office.Interop.Access.Dao.Recordset
                                ' Single quotes in the kit code are doubled so the code can sit
                                ' inside the SQL string literal.
                                stmt = "SELECT * FROM Kit Where KitCode = '" & Replace(KitPart, "'", "''") & "'"
                                ktset = Pbsdb.OpenRecordset(stmt)
                                Try
                                If ktset.RecordCount > 0 Then
                                    ' MoveLast then MoveFirst makes the DAO recordset fully
                                    ' populated before walking it from the first row.
                                    ktset.MoveLast()
                                    ktset.MoveFirst()
                                    Do While ktset.EOF = False
                                        Mult = 1
                                        ' Credits ("C") reverse every movement: with 2 per kit and
                                        ' 3 kits, usage goes +6 and stock -6 normally, but usage
                                        ' -6 and stock +6 on a credit.
                                        If InvType = "C" Then Mult = -1
                                        PrtMsg = Trim(ktset.Fields("KitPart").Value & "")
                                        KitBuildQty = Val(ktset.Fields("KitQty").Value & "")
                                        ' Prodset is repositioned onto each component here, which
                                        ' is why the kit part is sought again after the loop.
                                        Prodset.Seek("=", PrtMsg)
                                        If PrtMsg > Space(20) And Not Prodset.NoMatch Then
                                            ' The component record is put in edit mode before any
                                            ' field is read or changed, so all changes below are
                                            ' saved by the one UpdateRec further down.
                                            If EditRec(Prodset) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            Qty = Val(Prodset.Fields("InStkQty").Value & "")
                                            WHPartQty = 0
                                            If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                                ' Month and year usage grow by per-kit quantity
                                                ' times kits built, signed by Mult.
                                                Prodset.Fields("UseQtyMtd").Value = Val(Prodset.Fields("UseQtyMtd").Value & "") _
                                                + (KitBuildQty * KitBuildSupp * Mult)
                                                Prodset.Fields("UseQtyYtd").Value = Val(Prodset.Fields("UseQtyYtd").Value & "") _
                                                + (KitBuildQty * KitBuildSupp * Mult)
                                                ' With SalesIncludeUsage on, component consumption
                                                ' also counts as sales in the month and year totals.
                                                If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                    Prodset.Fields("SalQtyMtd").Value = Val(Prodset.Fields("SalQtyMtd").Value & "") _
                                                    + (KitBuildQty * KitBuildSupp * Mult)
                                                    Prodset.Fields("SalQtyYtd").Value = Val(Prodset.Fields("SalQtyYtd").Value & "") _
                                                    + (KitBuildQty * KitBuildSupp * Mult)
                                                End If

                                                ' LocalQty and LocalVal here use stock before the
                                                ' build and include job-card orders; both are
                                                ' overwritten further down once the new stock figure
                                                ' is known.
                                                Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InstkQty").Value & "") _
                                                   - Val(Prodset.Fields("CustOrdQty").Value & "") _
                                                - Val(Prodset.Fields("JCOrdQty").Value & "")
                                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                WHPartQty = Val(Prodset.Fields("InstkQty").Value & "")

                                                '''' Update InStkQty
                                                If CsgnYN And Wh <> "" Then
                                                    CsgnSet.Seek("=", PrtMsg, Wh)
                                                    If Not CsgnSet.NoMatch Then
                                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    Else
                                                        ' A component with no record in the area gets a new
                                                        ' one keyed by part and area, starting from empty
                                                        ' fields.
                                                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                        CsgnSet.Fields("Part").Value = PrtMsg
                                                        CsgnSet.Fields("Area").Value = Wh
                                                    End If
                                                    CsgnSet.Fields("UseQtyMtd").Value = Val(CsgnSet.Fields("UseQtyMtd").Value & "") _
                                                                 + (KitBuildQty * KitBuildSupp * Mult)
                                                    CsgnSet.Fields("UseQtyYtd").Value = Val(CsgnSet.Fields("UseQtyYtd").Value & "") _
                                                              + (KitBuildQty * KitBuildSupp * Mult)
                                                    If Businfoset.Fields("SalesIncludeUsage").Value = True Then
                                                        CsgnSet.Fields("SalQtyMtd").Value = Val(CsgnSet.Fields("SalQtyMtd").Value & "") _
                                                              + (KitBuildQty * KitBuildSupp * Mult)
                                                        CsgnSet.Fields("SalQtyYtd").Value = Val(CsgnSet.Fields("SalQtyYtd").Value & "") _
                                                                  + (KitBuildQty * KitBuildSupp * Mult)
                                                    End If


                                                    ' Area stock falls by the same signed quantity that
                                                    ' usage rose by.
                                                    CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - KitBuildQty * KitBuildSupp * Mult
                                                    'InStk In Csgn area
                                                    CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                                    ' Area stock value is priced at the product's
                                                    ' average cost, not an area cost.
                                                    CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                                                    CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") _
                                              - Val(CsgnSet.Fields("CustOrdQty").Value & "") _
                                                    - Val(CsgnSet.Fields("JCOrdQty").Value & "")

                                                    CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                    If UpdateRec(CsgnSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If


                                                    ' After saving the Wh record the seek moves to the
                                                    ' consignment warehouse record so WHPartQty reflects
                                                    ' that warehouse's stock; with no such record it is
                                                    ' 0.
                                                    CsgnSet.Seek("=", PrtMsg, CsgnWH)
                                                    'Note there are two Part:Whse indexes, Part and PartWh
                                                    'If they are changed they are different. AlsoLocalValue is maint for CsgnWH 
                                                    ' if recs are not edited using this routine.
                                                    If Not CsgnSet.NoMatch Then
                                                        WHPartQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                                    Else
                                                        WHPartQty = 0
                                                    End If
                                                    '''' End Update InStkQty
                                                    Part = PrtMsg
                                                    ' The product total comes from getInStkQtyDAO for
                                                    ' "ALL" areas, so it follows the area record that
                                                    ' was just saved.
                                                    Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)

                                                Else
                                                    ' Without consignment, the product stock itself is
                                                    ' reduced and becomes the warehouse quantity.
                                                    Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("InStkqty").Value & "") - (KitBuildQty * KitBuildSupp * Mult)
                                                    WHPartQty = Val(Prodset.Fields("InstkQty").Value & "")
                                                End If

                                                ' LocalQty is the warehouse stock less customer
                                                ' orders only; job-card orders are not deducted in
                                                ' this assignment.
                                                Prodset.Fields("LocalQty").Value = WHPartQty - Val(Prodset.Fields("CustOrdQty").Value & "")
                                                Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True

                                                ' ValueChange is the cost of this component in one
                                                ' kit: average cost 5 and 2 per kit gives 10; over
                                                ' components costing 10 and 3 the kit's
                                                ' StkValueChange becomes 13.
                                                ValueChange = Val(Prodset.Fields("AveCost").Value & "") * KitBuildQty
                                                'Needs updating for each locn in ave cost
                                                If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then StkValueChange += ValueChange
                                                ' Qty holds the component's stock after the change
                                                ' and is written as InStkQty on its stock
                                                ' transaction.
                                                Qty = Val(Prodset.Fields("InStkQty").Value & "")
                                                ' LastModified is stored as a dd/MMM/yyyy text date
                                                ' from PBSDateDT.
                                                Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                                If UpdateRec(Prodset) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If

                                            End If
                                            'Part usage graph
                                            Mth = Month(DueDateDT)
                                            Yr = Year(DueDateDT)
                                            Part = PrtMsg
                                            ' A missing graph row for this part, year and month is
                                            ' created so usage can be added to it.
                                            PGrphSet.Seek("=", Part, Yr, Mth)
                                            If Not PGrphSet.NoMatch Then
                                                If EditRec(PGrphSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            Else
                                                If AddNewRec(PGrphSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                                PGrphSet.Fields("Part").Value = Part
                                                PGrphSet.Fields("Year").Value = Yr
                                                PGrphSet.Fields("Month").Value = Mth
                                            End If
                                            ' Graph usage rises by the same signed quantity as the
                                            ' product usage above.
                                            PGrphSet.Fields("UsageQty").Value = Val(PGrphSet.Fields("UsageQty").Value & "") + (KitBuildQty * KitBuildSupp * Mult)
                                            If UpdateRec(PGrphSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            If CsgnYN Then
                                                ' The consignment graph is keyed by CsgnList even on
                                                ' transfers, where the stock itself came from
                                                ' CsgnFrom.
                                                CsgnGrphSet.Seek("=", Part, CsgnList, Yr, Mth)

                                                If Not CsgnGrphSet.NoMatch Then
                                                    If EditRec(CsgnGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                Else
                                                    If AddNewRec(CsgnGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                    CsgnGrphSet.Fields("Part").Value = Part
                                                    CsgnGrphSet.Fields("Area").Value = CsgnList
                                                    CsgnGrphSet.Fields("Year").Value = Yr
                                                    CsgnGrphSet.Fields("Month").Value = Mth
                                                End If
                                                CsgnGrphSet.Fields("UsageQty").Value = Val(CsgnGrphSet.Fields("UsageQty").Value & "") + (KitBuildQty * KitBuildSupp * Mult)
                                                If UpdateRec(CsgnGrphSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            End If
                                            ' Stktrans for kit
                                            If Pbsinfoset.Fields("SupressKitTrn").Value = False Then


                                                If AddNewRec(StkSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                                Qtrn(StkSet, "ID", "KM" & Trim(InvoiceNo))
                                                Qtrn(StkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                                Qtrn(StkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNo")))
                                                Qtrn(StkSet, "InvNo", InvoiceNo)
                                                Qtrn(StkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))

                                                Qtrn(StkSet, "TrnType", "KM")
                                                Qtrn(StkSet, "Part", PrtMsg)
                                                ' Supp is negated so a component consumption shows
                                                ' as an outflow: 2 per kit and 3 kits gives -6, or
                                                ' +6 on a credit.
                                                Qtrn(StkSet, "Supp", -KitBuildQty * KitBuildSupp * Mult)
                                                ' Cost records the per-kit component cost, not the
                                                ' cost of the whole quantity consumed.
                                                Qtrn(StkSet, "Cost", ValueChange)
                                                Qtrn(StkSet, "InStkQty", Qty)
                                                Qtrn(StkSet, "WHQty", CsgnQty)
                                                Qtrn(StkSet, "BatchNo", recBatchNo)
                                                Qtrn(StkSet, "EnteredFrom", "IE")
                                                Qtrn(StkSet, "Source", trnSource)

                                                ' The transaction areas depend on the stored CsgnYN
                                                ' setting in Infoset; a transfer overwrites FromArea
                                                ' with CsgnFrom and adds CsgnList as the
                                                ' destination.
                                                If Infoset.Fields("CsgnYN").Value = True Then
                                                    Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                                    If InvType = "X" Then Qtrn(StkSet, "FromArea", Trim(CsgnFrom)) : Qtrn(StkSet, "ToArea", Trim(CsgnList))
                                                End If
                                                If UpdateRec(StkSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            End If
                                        End If
                                        ktset.MoveNext()
                                    Loop
                                End If
                                Finally
                                ' The kit recordset is closed even when a component update throws,
                                ' before the exception reaches the outer handler.
                                ktset.Close()
                                End Try
                                ' Update kit part
                                Mult = 1
                                If InvType = "C" Then Mult = -1
                                ' The seek back to the kit part is needed because the component
                                ' loop left Prodset on the last component.
                                Prodset.Seek("=", KitPart)
                                If Not Prodset.NoMatch Then
                                    WHPartQty = 0
                                    ' Qty is read before editing, but is replaced by the new stock
                                    ' figure before the kit transaction uses it.
                                    Qty = Val(Prodset.Fields("InStkQty").Value & "")
                                    If Prodset.Fields("ZeroStock").Value = False Or Prodset.Fields("ZeroStock").Value = True Then
                                        If EditRec(Prodset) = False Then
                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                        StkAveCost = Val(Prodset.Fields("AveCost").Value & "")
                                        KitInStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                                        ' tempQty is the kit stock after the build, used as the
                                        ' divisor of the weighted average cost.
                                        tempQty = KitInStkQty + (KitBuildSupp * Mult)
                                        KitValueChange = StkValueChange
                                        ' Current and last cost become the summed component cost
                                        ' of one kit.
                                        Prodset.Fields("CurrCost").Value = StkValueChange
                                        Prodset.Fields("LastCost").Value = StkValueChange
                                        ' Average cost is the plain component cost when there is
                                        ' no prior cost or too little stock; otherwise it is
                                        ' weighted: 4 in stock at 10 plus 2 built at 13 gives (40
                                        ' + 26) / 6 = 11.
                                        If StkAveCost = 0 Or KitInStkQty <= 1 Or tempQty < 1 Then
                                            Prodset.Fields("AveCost").Value = StkValueChange
                                        Else
                                            Prodset.Fields("AveCost").Value = (KitInStkQty * StkAveCost + KitBuildSupp * Mult * StkValueChange) / tempQty
                                        End If
                                        Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        WHPartQty = Val(Prodset.Fields("InstkQty").Value & "")
                                        ' Under consignment the kit's record in area Wh is edited
                                        ' or created, and its own average cost is blended the same
                                        ' way from the area stock and cost.
                                        If CsgnYN And Wh <> "" Then
                                            CsgnSet.Seek("=", KitPart, Wh)
                                            If Not CsgnSet.NoMatch Then
                                                If EditRec(CsgnSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            Else
                                                If AddNewRec(CsgnSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                                CsgnSet.Fields("Part").Value = KitPart
                                                CsgnSet.Fields("Area").Value = Wh
                                            End If
                                            Dim CsgnStkAveCost, CsgnInStkQty, CsgnTempQty As Double
                                            CsgnStkAveCost = Val(CsgnSet.Fields("AveCost").Value & "")
                                            CsgnInStkQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            CsgnTempQty = CsgnInStkQty + (KitBuildSupp * Mult)
                                            KitValueChange = StkValueChange
                                            CsgnSet.Fields("CurrCost").Value = StkValueChange
                                            CsgnSet.Fields("LastCost").Value = StkValueChange
                                            If CsgnStkAveCost = 0 Or CsgnInStkQty <= 1 Or CsgnTempQty < 1 Then
                                                CsgnSet.Fields("AveCost").Value = StkValueChange
                                            Else
                                                CsgnSet.Fields("AveCost").Value = (CsgnInStkQty * CsgnStkAveCost + KitBuildSupp * Mult * StkValueChange) / CsgnTempQty
                                            End If
                                            ' Area stock of the kit rises by the number built,
                                            ' signed by Mult.
                                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + (KitBuildSupp * Mult)
                                            'instk in csgn area
                                            CsgnQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            ' Area stock value uses the product's new average
                                            ' cost, while area local value below uses the area's
                                            ' own average cost.
                                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                                            CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") _
                                               - Val(CsgnSet.Fields("CustOrdQty").Value & "") _
                                               - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                            CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(CsgnSet.Fields("AveCost").Value & "")

                                            If UpdateRec(CsgnSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            ' The seek moves to the consignment warehouse record
                                            ' so the kit's local quantity is based on that
                                            ' warehouse's stock.
                                            CsgnSet.Seek("=", KitPart, CsgnWH)
                                            If Not CsgnSet.NoMatch Then
                                                WHPartQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                            Else
                                                WHPartQty = 0
                                            End If
                                            Part = KitPart
                                            ' The kit's total stock is rebuilt from the area
                                            ' records through getInStkQtyDAO, as for the
                                            ' components.
                                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)
                                        Else
                                            ' Without consignment the kit's stock is raised
                                            ' directly by the number built.
                                            Prodset.Fields("Instkqty").Value = Val(Prodset.Fields("Instkqty").Value & "") + (KitBuildSupp * Mult)
                                            WHPartQty = Val(Prodset.Fields("InstkQty").Value & "")
                                        End If

                                        Prodset.Fields("LocalQty").Value = WHPartQty - Val(Prodset.Fields("CustOrdQty").Value & "")
                                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                                        ' KitCost is the new average cost and becomes the Cost on
                                        ' the kit's stock transaction.
                                        KitCost = Val(Prodset.Fields("AveCost").Value & "")
                                        Qty = Val(Prodset.Fields("InStkQty").Value & "")
                                        Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                        If UpdateRec(Prodset) = False Then
                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                    End If
                                    ' The kit transaction is written whenever the kit part is
                                    ' found and transactions are not suppressed, using the Qty and
                                    ' CsgnQty left by the update above.
                                    If Pbsinfoset.Fields("SupressKitTrn").Value = False Then

                                        If AddNewRec(StkSet) = False Then
                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                        Qtrn(StkSet, "ID", "KM" & Trim(InvoiceNo))
                                        Qtrn(StkSet, "Reference", Trim(PBS.getO(pbsO, 1, "CustCode")))
                                        Qtrn(StkSet, "OrderNo", Trim(PBS.getO(pbsO, 1, "OrderNo")))
                                        Qtrn(StkSet, "InvNo", InvoiceNo)
                                        Qtrn(StkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))

                                        Qtrn(StkSet, "TrnType", "KM")
                                        Qtrn(StkSet, "Part", KitPart)
                                        ' Supp is positive for the kit, the mirror of the negative
                                        ' component entries: 3 kits built gives +3, or -3 on a
                                        ' credit.
                                        Qtrn(StkSet, "Supp", +KitBuildSupp * Mult)
                                        Qtrn(StkSet, "Cost", KitCost)
                                        Qtrn(StkSet, "InStkQty", Qty)
                                        Qtrn(StkSet, "WHQty", CsgnQty)
                                        Qtrn(StkSet, "BatchNo", recBatchNo)
                                        Qtrn(StkSet, "EnteredFrom", "IE")
                                        Qtrn(StkSet, "Source", trnSource)

                                        If Infoset.Fields("CsgnYN").Value = True Then
                                            Qtrn(StkSet, "FromArea", Trim(CsgnList))
                                            If InvType = "X" Then Qtrn(StkSet, "FromArea", Trim(CsgnFrom)) : Qtrn(StkSet, "ToArea", Trim(CsgnList))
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

            ' Reached only when every line was processed without an exception.
            UpdateKitsDAO = True
        Catch ex As Exception
            ' The log entry names the class and this method; the message is kept in
            ' PBS.errorMessage for the caller, which sees only the False result.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            UpdateKitsDAO = False
        End Try
    End Function

End Class
