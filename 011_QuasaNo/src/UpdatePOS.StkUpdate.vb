' Posts every line of a sales document to the stock database, using the header row in pbsO and the
' line rows in stkO, and sets the totals InvProfit, CalcSalesTax, COGS and NSCOGS. QOIType picks
' what each line changes: "I" and "C" move stock and add sales, profit and monthly statistics to
' the product, consignment-area, part-graph and customer-group records; "O" adds outstanding
' customer-order quantities; "S" adds JCOrdQty; "Q" changes no product fields. Every document type
' then writes a Stktrans row per line through TrnUpdate, except that "O" does so only for some
' lines. On a credit (InvType "C"), SignFac makes every signed amount negative, and each line can
' add its quantity to RfcQty on the original transaction it names. The shared recordsets (Custset,
' Prodset, CsgnSet and the graph sets) must already be open with their Seek indexes set before
' this runs.
Option Strict Off
Imports Microsoft.Office.Interop

Partial Friend Class UpdatePOS


    ''' <summary>
    ''' Returns True when every line is posted. On any failure it returns False and leaves the
    ''' reason in errorMessage. Records already saved before the failure stay saved, because nothing
    ''' here undoes them.
    ''' </summary>
    Private Function StkUpdate() As Boolean
        Dim sRecord As Access.Dao.Recordset = Nothing
        Dim rpSet As Access.Dao.Recordset = Nothing
        Try
            Dim Prod, Des, Disc, Pack As String
            Dim prodUID, Creditline As Boolean
            Dim BOrd As Single
            Dim Price, TaxPerc As Double
            Dim DCode, PValue, NBOrd, Pc As Single
            Dim UnitCost, Nett As Double
            Dim PftVal, QtyVal, TaxVal As Double
            Dim ShipDateStr, CustGrp As String
            Dim STc As Double
            Dim CSFac, CPFac As Integer
            Dim SignFac As Integer
            Dim pat As String
            If QOIType = "I" Or QOIType = "C" Then
                ' For invoices and credits, the transaction table comes from Pbsdb unless
                ' Activated999 is set. Every other document type always uses Pbodb.
                If Activated999 = False Then sRecord = Pbsdb.OpenRecordset("Stktrans") Else sRecord = Pbodb.OpenRecordset("Stktrans")
            Else
                sRecord = Pbodb.OpenRecordset("Stktrans")
            End If
            ' The UID index is set here, before the recordset is handed to TrnUpdate for each
            ' line.
            sRecord.Index = "UID"
            ' These totals are class-level and are rebuilt from zero on every call, so a second
            ' call does not add to the first.
            InvProfit = 0
            CalcSalesTax = 0
            COGS = 0
            NSCOGS = 0
            SignFac = 1
            ' SignFac multiplies every stock and sales movement, so a credit note reverses what an
            ' invoice would post.
            If InvType = "C" Then SignFac = -1


            ' The customer must exist, because its GSTExempt flag is read on every line below.
            Custset.Seek("=", Trim(getO(pbsO, 1, "CustCode")))
            If Custset.NoMatch = True Then Throw New Exception("Customer Not Found.")

            Prodset.Index = "Part"
            ' Rows are read from index 1 up to Length - 1, so the row at index 0 is never posted.
            For ti% = 1 To stkO.Length - 1
                Prod = getO(stkO, ti, "Part")
                Des = getO(stkO, ti, "Desc")
                Disc = getO(stkO, ti, "Disc")
                prodUID = False
                PValue = Val(getO(stkO, ti, "Ord"))
                Pc = Val(getO(stkO, ti, "Supp"))
                BOrd = Val(getO(stkO, ti, "BOrd"))
                UnitCost = Val(getO(stkO, ti, "UnitCost"))
                Price = Val(getO(stkO, ti, "Price"))
                Nett = Val(getO(stkO, ti, "Nett"))
                STc = TaxpcDAO(getO(stkO, ti, "TaxCode"))

                ' When prices exclude GST, tax is added on top of Nett. For example, Nett 100 at
                ' 10% gives TaxVal 10, QtyVal stays 100, and Pc 2, Price 50, UnitCost 30 gives a
                ' profit of 40.
                If GSTIncPrice = False Then
                    TaxVal = Nett * STc / 100
                    If Custset.Fields("GSTExempt").Value = True Then TaxVal = 0
                    PftVal = Pc * (Price - UnitCost)
                    putO(stkO, ti, "Profit", PftVal)
                    QtyVal = Nett
                Else
                    ' When prices include GST, the tax is taken out of Nett. For example, Nett 110
                    ' at 10% gives 110 / 1.1 * 0.1 = 10, so QtyVal is 100, and that tax is also
                    ' subtracted from the profit.
                    TaxVal = Nett / ((100 + STc) / 100) * STc / 100
                    If Custset.Fields("GSTExempt").Value = True Then TaxVal = 0
                    PftVal = Pc * (Price - UnitCost) - TaxVal
                    putO(stkO, ti, "Profit", PftVal)
                    QtyVal = Nett - TaxVal
                End If
                Price = Val(getO(stkO, ti, "Price"))
                Nett = Val(getO(stkO, ti, "Nett"))

                ShipDateStr = Trim(getO(pbsO, 1, "ShipDate"))

                ' Only a Disc of exactly "PD*" switches to RefPrice. Profit then subtracts TaxVal
                ' whatever the GST mode, and TaxVal is still the one computed from the line's
                ' Nett.
                If Disc = "PD*" Then
                    Price = Val(getO(stkO, ti, "RefPrice"))
                    PftVal = (Price - UnitCost) * Pc - TaxVal
                    Nett = Price * Pc
                End If

                ' Every line counts toward the document totals, including lines that the part
                ' check below skips.
                InvProfit += PftVal
                CalcSalesTax += TaxVal


                ' Blank part codes do not compare greater than 20 spaces, so they are skipped
                ' here. Lines whose description contains PREPAY or CASHOUT are skipped too. Such
                ' lines still reach TrnUpdate further down.
                If Prod > Space(20) And InStr(UCase(Des), "PREPAY") = 0 And InStr(UCase(Des), "CASHOUT") = 0 Then
                    Prod = Trim(Prod)

                    Prodset.Seek("=", Prod)

                    If Prodset.NoMatch = False Then
                        prodUID = True

                        ' The product record stays in edit mode through every branch below and is
                        ' saved once, by the UpdateRec on Prodset after the branches.
                        If EditRec(Prodset) = False Then
                            Throw New Exception("Error StkUpdate " & errorMessage)
                        End If

                        ' ProductLocation is class-level state. A non-blank consignment-area
                        ' location overrides it in the branches below.
                        ProductLocation = Trim(Prodset("Location").Value & "")

                        If QOIType = "I" Or QOIType = "C" Then
                            ' Only products that are not flagged Zerostock have their stock
                            ' quantities moved.
                            If Prodset("Zerostock").Value = False Then


                                ' Consignment stock is kept per part and area (CsgnIE). If no row
                                ' exists for the pair, one is added. Industry style "PX" bypasses
                                ' the area records and moves the product quantity directly.
                                If CsgnYN And UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) <> "PX" Then
                                    CsgnSet.Seek("=", Prod, CsgnIE)
                                    If CsgnSet.NoMatch = False Then
                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        CsgnSet.Fields("Part").Value = Prod
                                        CsgnSet.Fields("Area").Value = CsgnIE
                                    End If
                                    If Trim(CsgnSet.Fields("Location").Value & "") > "" Then ProductLocation = Trim(CsgnSet.Fields("Location").Value & "")
                                    Qrec(CsgnSet, "SalQtyMtd", "", Pc * SignFac)
                                    Qrec(CsgnSet, "SalValMtd", "", QtyVal * SignFac)
                                    Qrec(CsgnSet, "SalQtyYtd", "", Pc * SignFac)
                                    Qrec(CsgnSet, "SalValYtd", "", QtyVal * SignFac)
                                    Dim tempCost, tempProfit As Double
                                    tempCost = UnitCost
                                    tempProfit = PftVal
                                    ' With CsgnLocalCosts, the area's own average cost is used for
                                    ' area profit when it is above half a cent. For example, Pc 2,
                                    ' Price 50 and area AveCost 35 give 30 (before tax in
                                    ' GST-inclusive mode).
                                    If Businfoset.Fields("CsgnLocalCosts").Value = True Then
                                        If Val(CsgnSet.Fields("AveCost").Value & "") > 0.005 Then
                                            tempCost = Val(CsgnSet.Fields("AveCost").Value & "")
                                        End If
                                        If GSTIncPrice = False Then tempProfit = Pc * (Price - tempCost) Else tempProfit = (Pc * (Price - tempCost) - TaxVal)
                                    End If
                                    Qrec(CsgnSet, "PftValMtd", "", tempProfit * SignFac)
                                    Qrec(CsgnSet, "PftValYtd", "", tempProfit * SignFac)
                                    CsgnSet.Fields("LSaleDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                                    If Not IsDate(CsgnSet.Fields("FSaleDate").Value) Then CsgnSet.Fields("FSaleDate").Value = PbsDate
                                    ' A sale lowers the area stock by Pc, and a credit raises it
                                    ' by the same amount.
                                    Qrec(CsgnSet, "InStkQty", "", -(Pc * SignFac))
                                    NBOrd = Val(CsgnSet.Fields("InStkqty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                    CsgnQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                    'Holds the current csgn stk qty.
                                    'in the case above stock qty has been adjusted for SIV... so after updating we can get stk qty>
                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                        If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                        If Trim(Prodset("Location").Value & "") = "" Then Prodset("Location").Value = "TBA"
                                        If CsgnIE = CsgnWH Then
                                            rc = updateLcnDAO(Prod, CsgnIE, Trim(Prodset("Location").Value & ""), -(Pc * SignFac))
                                        Else
                                            rc = updateLcnDAO(Prod, CsgnIE, Trim(CsgnSet.Fields("Location").Value & ""), -(Pc * SignFac))
                                        End If
                                    End If
                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                                    ' This runs after the area record is saved, so the product's
                                    ' total across all areas is read from the updated rows.
                                    Prodset("InStkQty").Value = getInStkQtyDAO(Prod, "ALL", CsgnYN)
                                Else

                                    If Businfoset.Fields("SyncLocationQty").Value = True Then
                                        If Trim(Prodset("Location").Value & "") = "" Then Prodset("Location").Value = "TBA"
                                        rc = updateLcnDAO(Prod, "", Trim(Prodset("Location").Value & ""), -(Pc * SignFac))
                                    End If
                                    ' Without consignment areas, the product's own stock quantity
                                    ' is changed directly.
                                    Qrec(Prodset, "InStkQty", "", -Pc * SignFac)
                                End If

                                ' Stocked items are costed at the product's AveCost. Zerostock
                                ' items use the line's UnitCost and are also totalled separately
                                ' in NSCOGS.
                                COGS = COGS + Pc * Val(Prodset("AveCost").Value & "")
                            Else
                                COGS = COGS + Pc * UnitCost
                                NSCOGS = NSCOGS + Pc * UnitCost
                            End If
                            ' Stock value is recomputed from the new quantity and the current
                            ' average cost.
                            Prodset("InStkVal").Value = Val(Prodset("InStkQty").Value & "") * Val(Prodset("AveCost").Value & "")

                            Qrec(Prodset, "SalQtyMtd", "", Pc * SignFac)
                            Qrec(Prodset, "SalQtyYtd", "", Pc * SignFac)
                            Qrec(Prodset, "SalValMtd", "", QtyVal * SignFac)
                            Qrec(Prodset, "SalValYtd", "", QtyVal * SignFac)
                            Qrec(Prodset, "PftValMtd", "", PftVal * SignFac)
                            Qrec(Prodset, "PftValYtd", "", PftVal * SignFac)
                            Prodset("LSaleDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                            ' Val gives 0 for an empty or non-numeric value, so only a missing
                            ' first-sale date is filled in.
                            If Val(Prodset("FSaleDate").Value & "") = 0 Then Prodset("FSaleDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                            Dim TVMTD, TPMTD, p As Double
                            TVMTD = Val(Prodset("SalValMtd").Value)
                            TPMTD = Val(Prodset("PftValMtd").Value)
                            p = 0
                            ' Margin percentage is profit over sales. For example, SalValMtd 200
                            ' and PftValMtd 50 give 25. A zero sales value leaves it at 0 instead
                            ' of dividing by zero.
                            If TVMTD <> 0 Then p = TPMTD * 100 / TVMTD
                            Prodset("PftPcMtd").Value = p

                            TVMTD = Val(Prodset("SalValYtd").Value)
                            TPMTD = Val(Prodset("PftValYtd").Value)
                            p = 0
                            If TVMTD <> 0 Then p = TPMTD * 100 / TVMTD
                            Prodset("PftPcYtd").Value = p
                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset!Active.Value = True

                            ' When the invoice came from a packing slip, the matching
                            ' customer-order row (customer, slip, part) is marked supplied with
                            ' status "IE". If no row matches, nothing is added.
                            If Trim(getO(pbsO, 1, "PackSlip")) > "" Then

                                COInvSet.Seek("=", Trim(getO(pbsO, 1, "CustCode")), Trim(getO(pbsO, 1, "PackSlip")), Trim(Prodset("Part").Value & ""))
                                If COInvSet.NoMatch = False Then
                                    If EditRec(COInvSet) = False Then
                                        Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If
                                    If Trim(getO(pbsO, 1, "OrderNumber")) > "" Then COInvSet.Fields("OrderNumber").Value = Trim(getO(pbsO, 1, "OrderNumber"))
                                    COInvSet.Fields("InvoiceNumber").Value = InvoiceNo
                                    COInvSet.Fields("DateSupplied").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                    COInvSet.Fields("QtySupplied").Value = Pc
                                    COInvSet.Fields("PriceSupplied").Value = Price
                                    COInvSet.Fields("Status").Value = "IE"
                                    If UpdateRec(COInvSet) = False Then
                                        Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If
                                End If

                            End If
                        Else
                            ' An order adds the outstanding quantity, ordered minus supplied. For
                            ' example, ordered 5 and supplied 2 adds 3 to CustOrdQty and 3 * Price
                            ' to CustOrdVal. These amounts are not multiplied by SignFac.
                            If QOIType = "O" Then
                                If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset!Active.Value = True

                                Qrec(Prodset, "CustOrdQty", "", PValue - Pc)
                                Qrec(Prodset, "CustOrdVal", "", (PValue - Pc) * Price)

                                If CsgnYN = True Then
                                    CsgnSet.Seek("=", Prod, CsgnIE)
                                    If CsgnSet.NoMatch = False Then
                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    Else
                                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        CsgnSet.Fields("Part").Value = Prod
                                        CsgnSet.Fields("Area").Value = CsgnIE
                                    End If
                                    If Trim(CsgnSet.Fields("Location").Value & "") > "" Then ProductLocation = Trim(CsgnSet.Fields("Location").Value & "")
                                    CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") + PValue - Pc
                                    CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") + (PValue - Pc) * Price

                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                End If
                            Else
                                ' For "S" documents, the supplied quantity and value are added to
                                ' the job-card order fields, signed by SignFac, on the product
                                ' and, with consignment, on the area.
                                If QOIType = "S" Then
                                    If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset!Active.Value = True

                                    Qrec(Prodset, "JCOrdQty", "", Pc * SignFac)
                                    Qrec(Prodset, "JCOrdVal", "", Pc * Price * SignFac)
                                    If CsgnYN = True Then
                                        CsgnSet.Seek("=", Prod, CsgnIE)
                                        If CsgnSet.NoMatch = False Then
                                            If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                        Else
                                            If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                            CsgnSet.Fields("Part").Value = Prod
                                            CsgnSet.Fields("Area").Value = CsgnIE
                                        End If
                                        If Trim(CsgnSet.Fields("Location").Value & "") > "" Then ProductLocation = Trim(CsgnSet.Fields("Location").Value & "")
                                        CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") + Pc * SignFac
                                        CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") + Pc * Price * SignFac
                                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    End If

                                End If
                            End If
                        End If

                        If recBatchNo > 0 Then Prodset("BatchNo").Value = recBatchNo
                        Prodset("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                        ' Group codes that sort below "0", including an empty code, are stored as
                        ' "BLANK". The result is the key for the customer-group statistics below.
                        CustGrp = Trim(Prodset("GrpCode").Value & "")
                        If CustGrp < "0" Then CustGrp = "BLANK"
                        If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                        ' Monthly statistics are filed under the year and month of DueDateDT, not
                        ' the posting date. A missing row for a part, month or group is created
                        ' before the amounts are added.
                        If QOIType = "I" Or QOIType = "C" Then
                            Yr = Year(DueDateDT)
                            Mth = Month(DueDateDT)
                            'Comparer gives inconsistent results when string Space(24) has spaces at the end... will give diff position depending on single quote ' in name of string. 

                            PGrphSet.Seek("=", Prod, Yr, Mth)
                            If PGrphSet.NoMatch = False Then
                                If EditRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            Else
                                If AddNewRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                PGrphSet("Part").Value = Prod
                                PGrphSet("Year").Value = Yr
                                PGrphSet("Month").Value = Mth
                            End If
                            Qrec(PGrphSet, "SalesQty", "", Pc * SignFac)
                            Qrec(PGrphSet, "SalesVal", "", QtyVal * SignFac)
                            Qrec(PGrphSet, "ProfitVal", "", PftVal * SignFac)

                            If UpdateRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)

                            ' With consignment on, the same monthly figures are also kept for each
                            ' part and area.
                            If CsgnYN Then
                                Mth = Month(DueDateDT)
                                Yr = Year(DueDateDT)
                                CsgnGrphSet.Seek("=", Prod, CsgnIE, Yr, Mth)
                                If CsgnGrphSet.NoMatch = False Then
                                    If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                Else
                                    If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                    CsgnGrphSet("Part").Value = Prod
                                    CsgnGrphSet("Area").Value = CsgnIE
                                    CsgnGrphSet("Year").Value = Yr
                                    CsgnGrphSet("Month").Value = Mth
                                End If
                                Qrec(CsgnGrphSet, "SalesQty", "", Pc * SignFac)
                                Qrec(CsgnGrphSet, "SalesVal", "", QtyVal * SignFac)
                                Qrec(CsgnGrphSet, "ProfitVal", "", PftVal * SignFac)

                                If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            End If


                            ' Customer-group statistics are keyed by customer, product group, year
                            ' and month. "Trans" accumulates quantity, signed like the other
                            ' fields.
                            Mth = Month(DueDateDT)
                            Yr = Year(DueDateDT)
                            CustGrpGrphSet.Seek("=", Trim(getO(pbsO, 1, "CustCode")), CustGrp, Yr, Mth)
                            If CustGrpGrphSet.NoMatch = False Then
                                If EditRec(CustGrpGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            Else
                                If AddNewRec(CustGrpGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                                CustGrpGrphSet("CustCode").Value = Trim(getO(pbsO, 1, "CustCode"))
                                CustGrpGrphSet("GrpCode").Value = CustGrp
                                CustGrpGrphSet("Year").Value = Yr
                                CustGrpGrphSet("Month").Value = Mth
                            End If
                            Qrec(CustGrpGrphSet, "Trans", "", Pc * SignFac)
                            Qrec(CustGrpGrphSet, "SalesVal", "", QtyVal * SignFac)
                            Qrec(CustGrpGrphSet, "ProfitVal", "", PftVal * SignFac)

                            If UpdateRec(CustGrpGrphSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If
                    End If
                End If

                ' Transaction rows are written for every invoice or credit line, whether or not
                ' the part was found. prodUID tells TrnUpdate if it was.
                If QOIType = "I" Or QOIType = "C" Then
                    If TrnUpdate(sRecord, ti%, "IE", prodUID) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)
                End If
                ' And binds tighter than Or here. An order line is recorded when it has a
                ' back-order, or when it has zero quantities, a non-blank description and the
                ' order total is positive.
                If QOIType = "O" And (BOrd > 0 Or Pc = 0 And PValue = 0 And Val(getO(pbsO, 1, "OrderTotal")) > 0 And Des > Space(100)) Then
                    If TrnUpdate(sRecord, ti%, "CO", prodUID) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)
                End If
                If QOIType = "S" Then
                    If TrnUpdate(sRecord, ti%, "CO", prodUID) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)
                End If
                If QOIType = "Q" Then
                    If TrnUpdate(sRecord, ti%, "QT", prodUID) = False Then Throw New Exception("Error TrnUpdate " & errorMessage)
                End If
                ' On credits, ApplyUID names the sale being credited. A positive numeric value is
                ' matched on UID; anything else is matched as text on ID. Quotes are doubled so
                ' the value stays inside the SQL string.
                If InvType = "C" Then
                    If Trim(getO(stkO, ti, "ApplyUID")) > "" And Prod > Space(20) Then
                        If Val(Trim(getO(stkO, ti, "ApplyUID"))) > 0 Then
                            If Activated999 Then
                                pat = "Select * from PBO.Stktrans where UID = " & CStr(Val(Trim(getO(stkO, ti, "ApplyUID")))) & " and Part = '" & Replace(Prod, "'", "''") & "'"
                            Else
                                pat = "Select * from PBS.Stktrans where UID = " & CStr(Val(Trim(getO(stkO, ti, "ApplyUID")))) & " and Part = '" & Replace(Prod, "'", "''") & "'"
                            End If
                        Else
                            If Activated999 Then
                                pat = "Select * from PBO.Stktrans where ID = '" & Replace(Trim(getO(stkO, ti, "ApplyUID")), "'", "''") & "' and Part = '" & Replace(Prod, "'", "''") & "'"
                            Else
                                pat = "Select * from PBS.Stktrans where ID = '" & Replace(Trim(getO(stkO, ti, "ApplyUID")), "'", "''") & "' and Part = '" & Replace(Prod, "'", "''") & "'"
                            End If
                        End If

                        ' The query text is passed through setDBOpenString with dbLocation before
                        ' it is opened on Pbsdb.
                        pat = setDBOpenString(pat, dbLocation)
                        rpSet = Pbsdb.OpenRecordset(pat)
                        If rpSet.RecordCount > 0 Then
                            If EditRec(rpSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            ' RfcQty grows by the unsigned credited quantity, so repeated credits
                            ' against one sale add up on that row.
                            rpSet.Fields("RfcQty").Value = Val(rpSet.Fields("rfcQty").Value & "") + Pc
                            If UpdateRec(rpSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If
                        rpSet.Close()
                        rpSet = Nothing
                    End If
                End If

            Next ti%
            ' Totals are rounded to cents away from zero. For example, 12.345 becomes 12.35.
            InvProfit = Decimal.Round(InvProfit, 2, MidpointRounding.AwayFromZero)
            CalcSalesTax = Decimal.Round(CalcSalesTax, 2, MidpointRounding.AwayFromZero)
            sRecord.Close()
            Return True
        Catch ex As Exception
            ' On failure, the error is logged, errorMessage is set for the caller, and both local
            ' recordsets are closed through closeRS.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            closeRS(rpSet)
            closeRS(sRecord)
            Return False
        End Try
    End Function


End Class
