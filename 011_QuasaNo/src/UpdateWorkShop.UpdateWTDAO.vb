' Posts one workshop document from the posting data in pbsO into the PBS and PBO Access databases
' through DAO. UpdateWTDAO first calls OpenRecordsets, reads each posting value through getO and
' the settings from the Info, PBSInfo and BusInfo rows, then splits parts, labour and freight into
' pre-tax and GST amounts. Next it runs the date, duplicate and consignment-area checks, and after
' them opens one DBEngine transaction. Inside that transaction it numbers the document, runs the
' update helpers in a fixed order and advances LastPostingUID before committing. The outcome is
' reported only through Status, where a leading "!" marks failure, and recordsets are closed on
' both the success and the failure path.
Imports Microsoft.Office.Interop.Access.Dao


Partial Class UpdateWorkShop

    Private Sub UpdateWTDAO()
        Try
            ' The catch block rolls back only while this flag is -1. It is set right after
            ' BeginTrans and cleared just before CommitTrans.
            DBBeginTrans = 0 ' no transaction started yet

            DBEngine.Idle()
            ' Must run before any Fields or Seek call below, because every recordset and both
            ' databases used here are opened there.
            OpenRecordsets()
            ' Only a repost (a non-zero _PostingUID) is checked by checkUIDS. Its failure text,
            ' left in errorMessage, becomes the exception message.
            If _PostingUID > 0 Then
                If Not checkUIDS() Then
                    Throw New Exception(errorMessage)
                End If
            End If

            ' Appending "" turns a Null field into an empty string, so Val yields 0 instead of
            ' failing. The rate is a percentage, for example 10.
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            CsgnIE = getO(pbsO, 1, "CsgnList")
            CsgnList = getO(pbsO, 1, "CsgnList")
            Recall = getO(pbsO, 1, "Recall")
            Account = Val(getO(pbsO, 1, "Account"))
            BackOrders = Val(getO(pbsO, 1, "BackOrders"))
            Scan = Val(getO(pbsO, 1, "Scan"))
            PBSUser = getO(pbsO, 1, "PbsUser")
            Paymethod = Val(getO(pbsO, 1, "Paymethod"))
            ' The raw posted value is validated rather than the Val result. An invalid method is
            ' forced to 9.
            If Not isPaymentValid(getO(pbsO, 1, "Paymethod"), "") Then
                Paymethod = 9
            End If
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            AllowCashDisc = Val(getO(pbsO, 1, "AllowCashDisc"))
            GSTInvPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)
            SubTotal = Val(getO(pbsO, 1, "SubTotal"))
            Freight = Val(getO(pbsO, 1, "Freight"))
            Labour = Val(getO(pbsO, 1, "Labour"))
            SalesTax = Val(getO(pbsO, 1, "SalesTax"))
            Total = Val(getO(pbsO, 1, "Total"))
            Tendered = Val(getO(pbsO, 1, "Tendered"))
            Change = Val(getO(pbsO, 1, "Change"))
            RoundingAmount = 0

            ' Cash rounding applies only when the setting is on, Paymethod is 1 and something was
            ' tendered. Example: Total 10.03, Tendered 20, Change 10 gives RoundingAmount -0.03
            ' and Total 10.00.
            If Businfoset.Fields("POSRounding").Value = True Then
                If Paymethod = 1 And Tendered <> 0 Then
                    RoundingAmount = Tendered - Change - Total
                    Total = Tendered - Change
                End If
            End If
            freightSalestax = Val(getO(pbsO, 1, "FreightSalesTax"))
            InvPaid = Val(getO(pbsO, 1, "InvPaid"))
            Note = Trim(getO(pbsO, 1, "Note"))
            EntryDate = Trim(getO(pbsO, 1, "EntryDate"))
            DueDateDT = getO(pbsO, 1, "DueDate")
            ' ServiceDueDT is assigned only when a value is posted. Otherwise it keeps whatever it
            ' already held.
            If getO(pbsO, 1, "ServiceDue") > "" Then ServiceDueDT = getO(pbsO, 1, "ServiceDue")
            ' A blank entry date falls back to the due date.
            If getO(pbsO, 1, "EntryDate") > "" Then
                EntryDateDT = getO(pbsO, 1, "EntryDate")
            Else
                EntryDateDT = DueDateDT
            End If

            ' The Info date is compared with the posted menu date further down, and a repost
            ' replaces it with the due date.
            PBSDateDT = Infoset.Fields("PbsDate").Value

            Dim custGSTExempt As Boolean = False
            ' Seek depends on the CustCode index set in OpenRecordsets. An unknown customer is
            ' treated as not exempt.
            Custset.Seek("=", Trim(getO(pbsO, 1, "CustCode")))
            If Not Custset.NoMatch Then custGSTExempt = Custset.Fields("GSTExempt").Value

            partTotal = Val(getO(pbsO, 1, "SubTotal"))
            partSalestax = 0
            partSubtotal = partTotal
            ' The tax split uses the posting customer's exempt flag. A GST-exempt customer or
            ' a zero amount leaves subtotal equal to total with zero tax. Labour and freight below
            ' follow the same rule.
            If partSubtotal <> 0 And custGSTExempt = False Then
                ' Example at 10%: GST-inclusive 110 gives subtotal 110 / 1.1 = 100 and tax 10.
                ' Exclusive pricing of 100 keeps the subtotal at 100 and adds tax 10.
                If GSTInvPrice = True Then
                    partSubtotal = partTotal / ((100 + PrimaryGSTRate) / 100)
                    partSalestax = partTotal / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
                Else
                    partSubtotal = partTotal
                    partSalestax = partTotal * (PrimaryGSTRate / 100)
                End If
            End If

            ' Labour uses the same inclusive or exclusive split as parts.
            labourTotal = Val(getO(pbsO, 1, "Labour"))
            laboursalestax = 0
            laboursubtotal = labourTotal
            If laboursubtotal <> 0 And custGSTExempt = False Then
                If GSTInvPrice = True Then
                    laboursubtotal = labourTotal / ((100 + PrimaryGSTRate) / 100)
                    laboursalestax = labourTotal / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
                Else
                    laboursubtotal = labourTotal
                    laboursalestax = labourTotal * (PrimaryGSTRate / 100)
                End If
            End If

            freightTotal = Val(getO(pbsO, 1, "Freight"))
            ' This replaces the FreightSalesTax value read from the posting earlier with the
            ' calculated one.
            freightSalestax = 0
            freightSubtotal = freightTotal
            If freightSubtotal <> 0 And custGSTExempt = False Then
                If GSTInvPrice = True Then
                    freightSubtotal = freightTotal / ((100 + PrimaryGSTRate) / 100)
                    freightSalestax = freightTotal / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
                Else
                    freightSubtotal = freightTotal
                    freightSalestax = freightTotal * (PrimaryGSTRate / 100)
                End If
            End If

            ' A repost is dated by its due date instead of the server date.
            If _PostingUID > 0 Then
                PBSDateDT = DueDateDT
            End If

            ' A missing or unparseable pay date leaves PayDateDT empty rather than failing.
            If IsDate(getO(pbsO, 1, "PayDate")) Then
                PayDateDT = getO(pbsO, 1, "PayDate")
            Else
                PayDateDT = Nothing
            End If


            Note = Trim(getO(pbsO, 1, "Note"))
            COReference = Trim(getO(pbsO, 1, "COReference"))
            InvType = Trim(getO(pbsO, 1, "InvType"))
            RecalledID = Trim(getO(pbsO, 1, "ID"))

            RoundTo = Val(Infoset.Fields("RoundTo").Value & "")

            ' The posted consignment list becomes the source area. The destination is cleared.
            CsgnFrom = CsgnList
            CsgnTo = ""
            ApplyInvoiceNo = Trim(getO(pbsO, 1, "ApplyInvoiceNo"))

            Dim sw As New Stopwatch
            sw.Start()

            ' For a new posting, the menu date sent with it must equal the Info date. Otherwise
            ' the post stops before any transaction opens.
            If _PostingUID = 0 And IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                Dim PBSDateCheck As Date = getO(pbsO, 1, "PbsDate")
                If PBSDateDT <> PBSDateCheck Then
                    Throw New Exception("Server Date: " & PBSDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & PBSDateCheck.ToString("dd/MMM/yyyy"))
                End If
            End If
            ' Duplicate guard for new postings. It takes the newest IE row (highest UID) for the
            ' same customer and due date. If that row's BatchID equals the posted one, the post is
            ' rejected. A BatchID that does not compare greater than "0" as a string, such as
            ' blank or "0", skips the check.
            If _PostingUID = 0 Then
                Dim checkDup As Recordset
                Dim checkDupOpenString As String
                ' Activated999 selects whether the check reads the PBO or the PBS transaction
                ' table, matching the choice made for PbsSet in OpenRecordsets.
                If Activated999 Then
                    checkDupOpenString = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans where duedate = #" + DueDateDT.ToString("dd/MMM/yyyy") + "# "
                Else
                    checkDupOpenString = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBS.Pbstrans where duedate = #" + DueDateDT.ToString("dd/MMM/yyyy") + "# "
                End If
                ' Single quotes in the customer code are doubled so the SQL literal stays intact.
                checkDupOpenString += "and CustCode ='" + Replace(getO(pbsO, 1, "CustCode"), "'", "''") + "' and trntype = 'IE' order By UID Desc"
                checkDupOpenString = setDBOpenString(checkDupOpenString, dbLocation)
                checkDup = Pbsdb.OpenRecordset(checkDupOpenString)
                If checkDup.RecordCount > 0 Then
                    If Trim(checkDup.Fields("CustCode").Value & "") = Trim(getO(pbsO, 1, "CustCode")) Then
                        If Trim(getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(checkDup.Fields("BatchID").Value & "") = Trim(getO(pbsO, 1, "BatchID")) Then
                                checkDup.Close()
                                Throw New Exception("Duplicate: This Invoice has already processed so it was not updated again. If this continues to happen please advise Bramblewood Support...")
                            End If
                        End If
                    End If
                End If
                checkDup.Close()
            End If


            ' When consignment is on and an area is given, the area must exist in CsgnArea.
            ' Otherwise the post stops before the transaction.
            If CsgnYN And CsgnList > "" Then
                Dim checkExists As Recordset
                Dim checkExistsOpenString As String
                checkExistsOpenString = "Select Area from CsgnArea where Area = '" + Replace(CsgnList, "'", "''") + "'"
                checkExists = Pbsdb.OpenRecordset(checkExistsOpenString)
                If checkExists.RecordCount = 0 Then
                    checkExists.Close()
                    Throw New Exception("Area: " & CsgnList & " is not a valid Branch/Csgn Area...")
                End If
                checkExists.Close()
            End If


            ' update header info

            DBEngine.BeginTrans()
            ' From here on, any exception rolls back everything written through DBEngine.
            DBBeginTrans = -1

            ' Draws a number by InvType with argument 0. InfoUpdateDAO draws again with -1 and
            ' overwrites InvoiceNo. A type other than I, C, Q or J leaves InvoiceNo unchanged.
            If InvType = "I" Then
                InvoiceNo = NextNumberSeriesDAO("I", 0)
            End If
            If InvType = "C" Then
                InvoiceNo = NextNumberSeriesDAO("C", 0)
            End If
            If InvType = "Q" Then
                InvoiceNo = NextNumberSeriesDAO("Q", 0)
            End If
            If InvType = "J" Then
                InvoiceNo = NextNumberSeriesDAO("J", 0)
            End If

            Status = "Updating Info..."
            If Not InfoUpdateDAO() Then
                Throw New Exception("Error-InfoUpdate " + errorMessage)
            End If

            ' A non-empty RecalledID means an earlier document was recalled. Its effects are
            ' reversed before stock is updated again.
            If RecalledID > "" Then
                Status = "Reversing JC/QT..."
                If Not UndoJCQTDAO(RecalledID) Then
                    Throw New Exception("Error-Reverse JC/QT " + errorMessage)
                End If
            End If

            Status = "Updating Products..."
            If Not StkUpdateDAO() Then
                Throw New Exception("Error-StkUpdate " + errorMessage)
            End If

            If Not PbsUpdateDAO() Then
                Throw New Exception("Error-PBSUpdate " + errorMessage)
            End If

            If Not VehicleUpdateDAO() Then
                Throw New Exception("Error-VehicleUpdate " + errorMessage)
            End If

            If InvType = "I" Or InvType = "C" Then
                Status = "Updating Customers..."
                If Not CustomerUpdateDAO() Then
                    Throw New Exception("Error-CustUpdate " + errorMessage)
                End If
            End If

            If InvType = "I" Or InvType = "C" Then
                Status = "Updating Mech Performance ..."
                If Not MechPerfUpdateDAO() Then
                    Throw New Exception("Error-MechPerfUpdate " + errorMessage)
                End If
            End If

            Status = "Deleting Order ..."
            If RecalledID > "" Then
                ' The recalled record is deleted only when its first character differs from the
                ' new type. Example: a recalled "J…" posted as "I" is deleted, while a "Q…" saved
                ' again as "Q" is not.
                If InvType <> Mid(RecalledID, 1, 1) Then
                    If Not PbsDeleteDAO() Then
                        Throw New Exception("Error-PBSDelete " + errorMessage)
                    End If
                End If
            End If

            Status = "Finalising Update ..."
            ' BusInfo is edited inside the transaction, so the counter change below commits or
            ' rolls back with the rest.
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & errorMessage)
            ' A new posting takes LastPostingUID + 1. A repost writes its own UID back when higher. This
            ' happens inside the transaction, so a failure rolls the counter back too.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & errorMessage)

            DBBeginTrans = 0
            ' The commit also ends the rollback window, because the flag was cleared on the
            ' previous line.
            DBEngine.CommitTrans()

            Try
                ' Cleanup after the commit. Any error is swallowed so it cannot change the
                ' completed Status.
                Pbodb.Execute("Delete from Stktrans where ID = 'XX'")
            Catch ex As Exception

            End Try

            sw.Stop()

            Dim UpdateGLDirect As Boolean = False
            ' Only the first GLInfo row is read. With no rows, no GL posting is made.
            Dim ds As Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If ds.RecordCount > 0 Then
                ds.MoveFirst()
                UpdateGLDirect = ds.Fields("GLDirectUpdate").Value
            End If
            ds.Close()
            ' Recordsets are closed before GLPost runs. A close failure raises an exception, but
            ' the data is already committed, so nothing is rolled back.
            If Not CloseRecordsets() Then
                Throw New Exception("Error-Closing Recordsets " + errorMessage)
            End If

            If UpdateGLDirect Then
                Dim GLUpdate As New UpdateGL
                GLUpdate.dbLocation = dbLocation
                ' GL posting runs after the commit, so its failure cannot undo the workshop
                ' update. A result starting with "!" is appended to Status.
                Dim sts As String = GLUpdate.GLPost(dbLocation, _TransactionID, 0, False)
                If Mid(sts, 1, 1) = "!" Then
                    Status = "Completed:" + sts
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If
        Catch ex As Exception
            ' Logs the message together with _dxTransaction, rolls back only if a transaction is
            ' open, and closes the recordsets while ignoring their result. Status gets "!" plus
            ' the message.
            LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message + " : " + _dxTransaction)
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Opens PBS.Mdb and PBO.Mdb under dbLocation with dbPwd. Activated999, read from BusInfo,
    ''' decides which database supplies PbsSet and StkSet. Every Index assignment below is needed
    ''' before Seek is used on that recordset. BOSet and COrderSet open the same PBO Stktrans table
    ''' under different indexes.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation + "\PBS.Mdb", False, False, ";pwd=" + dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation + "\PBO.Mdb", False, False, ";pwd=" + dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        Activated999 = Businfoset.Fields("Activated999").Value
        If Not Activated999 Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        PbsSet.Index = "ID"
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CustGrpGrphSet = Pbsdb.OpenRecordset("CustGrp")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        CGrphset = Pbsdb.OpenRecordset("CustGrph")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        PrceSet = Pbsdb.OpenRecordset("CustPrce")
        COInvSet = Pbsdb.OpenRecordset("COInv")
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        BOSet = Pbodb.OpenRecordset("StkTrans")
        KitInvset = Pbsdb.OpenRecordset("Kit")
        COrderSet = Pbodb.OpenRecordset("Stktrans")
        COrderSet.Index = "UID"
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        CsgnAreaSet.Index = "Area"


        LcnSet = Pbsdb.OpenRecordset("ProdLcn")
        LcnSet.Index = "Part"

        VehicleSet = Pbsdb.OpenRecordset("Vehicle")
        VehicleSet.Index = "Rego"

        MechanicSet = Pbsdb.OpenRecordset("MechPerf")
        MechanicSet.Index = "Code"

        COInvSet.Index = "COPart"
        PrceSet.Index = "CustGrp"
        Prodset.Index = "Part"
        Custset.Index = "CustCode"
        StkSet.Index = "UID"
        PGrphSet.Index = "Part"
        CustGrpGrphSet.Index = "CustCode"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        CGrphset.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        BOSet.Index = "Part"
        KitInvset.Index = "KitCode"

        ' Later Fields reads on these three recordsets take their values from the first row.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub

    ''' <summary>
    ''' Closes the recordsets first and the two databases last. If anything throws, it logs, stores
    ''' the message in errorMessage and returns False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            ' Each close is attempted even if an earlier one fails.
            closeRS(Infoset)
            closeRS(Pbsinfoset)
            closeRS(Businfoset)
            closeRS(Prodset)
            closeRS(PbsSet)
            closeRS(StkSet)
            closeRS(Custset)
            closeRS(PGrphSet)
            closeRS(CustGrpGrphSet)
            closeRS(CsgnSet)
            closeRS(CsgnGrphSet)
            closeRS(CGrphset)
            closeRS(PrceSet)
            closeRS(PboSet)
            closeRS(InvPmtSet)
            closeRS(COInvSet)
            closeRS(BOSet)
            closeRS(KitInvset)
            closeRS(LcnSet)
            closeRS(COrderSet)
            closeRS(CsgnAreaSet)
            closeRS(VehicleSet)
            closeRS(MechanicSet)
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function InfoUpdateDAO() As Boolean

        Try
            Infoset.MoveFirst()

            If InvType = "I" Then
                InvoiceNo = NextNumberSeriesDAO("I", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If

            If InvType = "C" Then
                InvoiceNo = NextNumberSeriesDAO("C", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If
            If InvType = "Q" Then
                If RecalledID > "" Then
                    InvoiceNo = Trim(getO(pbsO, 1, "PackSlip"))
                Else
                    InvoiceNo = NextNumberSeriesDAO("Q", -1)
                End If
                trnID = "QT" & Trim(InvoiceNo)
            End If
            If InvType = "J" Then
                If RecalledID > "" Then
                    InvoiceNo = Trim(getO(pbsO, 1, "PackSlip"))
                Else
                    InvoiceNo = NextNumberSeriesDAO("J", -1)
                End If
                trnID = "JC" & Trim(InvoiceNo)
            End If

            Infoset.MoveFirst()

            Return True

        Catch ex As Exception
            LogError(Me.GetType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try

    End Function

End Class
