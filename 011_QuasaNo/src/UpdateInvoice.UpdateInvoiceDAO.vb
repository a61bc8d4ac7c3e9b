' Posts one order transaction of type I, T, X, Z or C, read from the pbsO values, into two Access
' databases through DAO. UpdateInvoiceDAO first opens the shared recordsets with OpenRecordsets
' and reads settings and totals. It then runs the duplicate, date and area checks. Inside one
' DBEngine transaction it takes the next number, runs the kit, stock, transaction, customer and
' delete steps, advances LastPostingUID and commits. After the commit it closes the recordsets and
' may post to the general ledger. Helpers signal failure by returning False with PBS.errorMessage
' set, and the outcome reaches the caller through Status, which starts with "!" on failure.
Imports System.Data.SqlClient

Imports Microsoft.Reporting.WebForms.LocalReport

Imports System.Math

Partial Class UpdateInvoice

    Private Sub UpdateInvoiceDAO()
        Try
            ' A value of 0 means no transaction is open, and the Catch block rolls back only when
            ' it holds -1.
            DBBeginTrans = 0
            DBEngine.Idle()

            OpenRecordsets()
            If _PostingUID > 0 Then
                If checkUIDS() = False Then
                    Throw New System.Exception(PBS.errorMessage)
                End If
            End If
            ' Appending "" turns a DBNull field into an empty string, and Val of that gives 0, so
            ' a missing rate reads as zero instead of throwing.
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            CsgnIE = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnList = PBS.getO(pbsO, 1, "CsgnList")
            Recall = PBS.getO(pbsO, 1, "Recall")
            Account = Val(PBS.getO(pbsO, 1, "Account"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            Scan = Val(PBS.getO(pbsO, 1, "Scan"))
            PBSUser = PBS.getO(pbsO, 1, "PbsUser")
            Paymethod = Val(PBS.getO(pbsO, 1, "Paymethod"))
            ' A pay method that PBS.isPaymentValid rejects is replaced with 9 rather than failing
            ' the posting.
            If PBS.isPaymentValid(PBS.getO(pbsO, 1, "Paymethod"), "") = False Then
                Paymethod = 9
            End If

            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""

            AllowCashDisc = Val(PBS.getO(pbsO, 1, "AllowCashDisc"))
            GSTInvPrice = Pbsinfoset.Fields("GSTIncPrice").Value
            SubTotal = Val(PBS.getO(pbsO, 1, "SubTotal"))
            Freight = Val(PBS.getO(pbsO, 1, "Freight"))
            SalesTax = Val(PBS.getO(pbsO, 1, "SalesTax"))
            Total = Val(PBS.getO(pbsO, 1, "Total"))
            Tendered = Val(PBS.getO(pbsO, 1, "Tendered"))
            Change = Val(PBS.getO(pbsO, 1, "Change"))
            RoundingAmount = 0
            ' With rounding on, the cash actually kept becomes the total. For example, Tendered
            ' 20, Change 2.35 and Total 17.63 give RoundingAmount 0.02 and a Total of 17.65.
            If Businfoset.Fields("POSRounding").Value = True Then
                If Paymethod = 1 And Tendered <> 0 Then
                    RoundingAmount = Tendered - Change - Total
                    Total = Tendered - Change
                End If
            End If
            FreightSalesTax = Val(PBS.getO(pbsO, 1, "FreightSalesTax"))
            InvPaid = Val(PBS.getO(pbsO, 1, "InvPaid"))
            Note = Trim(PBS.getO(pbsO, 1, "Note"))
            EntryDate = Trim(PBS.getO(pbsO, 1, "EntryDate"))
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            ' A blank entry date falls back to the due date, so EntryDateDT is always set.
            If PBS.getO(pbsO, 1, "EntryDate") > "" Then
                EntryDateDT = PBS.getO(pbsO, 1, "EntryDate")
            Else
                EntryDateDT = DueDateDT
            End If
            PBSDateDT = Infoset.Fields("PbsDate").Value
            ' A re-posting (a nonzero _PostingUID) dates itself by its due date instead of the
            ' server date, and the date check below applies only to new postings.
            If _PostingUID > 0 Then
                PBSDateDT = DueDateDT
            End If
            If IsDate(PBS.getO(pbsO, 1, "PayDate")) = True Then
                PayDateDT = PBS.getO(pbsO, 1, "PayDate")
            Else
                ' With no valid pay date, PayDateDT gets the Date default of midnight on day one,
                ' not a blank.
                PayDateDT = #12:00:00 AM#
            End If
            Note = Trim(PBS.getO(pbsO, 1, "Note"))
            COReference = Trim(PBS.getO(pbsO, 1, "COReference"))
            InvType = Trim(PBS.getO(pbsO, 1, "InvType"))
            ' A type X request is downgraded to T when consignment is turned off in Info.
            If InvType = "X" And CsgnYN = False Then
                InvType = "T"
            End If
            RoundTo = Val(Infoset.Fields("RoundTo").Value & "")
            If InvType = "X" Then
                CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
                CsgnTo = CsgnList
                ' When isTransitAreaDAO returns -1 (True) for this pair of areas, the stock is
                ' routed to the TRNST area instead of straight to CsgnList.
                If isTransitAreaDAO(CsgnFrom, CsgnList) = -1 Then
                    CsgnTo = "TRNST"
                End If
            Else
                CsgnFrom = CsgnList
                CsgnTo = ""
            End If
            ApplyInvoiceNo = Trim(PBS.getO(pbsO, 1, "ApplyInvoiceNo"))
            InterCompanyStatus = Trim(PBS.getO(pbsO, 1, "InterCompanyStatus"))
            Dim swU As New Stopwatch
            swU.Start()
            ' This guards against posting under a stale date. For example, if the server's PbsDate
            ' is 03/Jan and the menu sent 02/Jan, the posting stops before any write.
            If _PostingUID = 0 And IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                Dim newDate As Date = PBS.getO(pbsO, 1, "PbsDate")
                If PBSDateDT <> newDate Then
                    Throw New System.Exception("Server Date: " & PBSDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & newDate.ToString("dd/MMM/yyyy"))
                End If
            End If
            Dim swUID As New Stopwatch
            swUID.Start()
            ' The duplicate check takes the newest IE row for the same customer and due date. It
            ' rejects the posting only when a BatchID was supplied and matches that row's BatchID.
            If _PostingUID = 0 Then 'New Transaction but TransactionID already sent back to POS (if Orders > 2)
                Dim Sql As String
                If Activated999 = True Then
                    ' The table is queried in the PBO or PBS database depending on Activated999,
                    ' matching where OpenRecordsets points PbsSet. The #...# delimiters are Access
                    ' date literal syntax.
                    Sql = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                Else
                    Sql = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBS.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                End If
                Sql = Sql & "and CustCode ='" & Replace(PBS.getO(pbsO, 1, "CustCode") & "", "'", "''") & "' and trntype= 'IE' order By UID Desc"
                Sql = PBS.setDBOpenString(Sql, dbLocation)

                Dim TestSet As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset(Sql)
                If TestSet.RecordCount > 0 Then
                    If Trim(TestSet.Fields("CustCode").Value & "") = Trim(PBS.getO(pbsO, 1, "CustCode")) Then
                        If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(TestSet.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                                TestSet.Close()
                                Throw New System.Exception("Duplicate: This Invoice has already processed so it was not updated again. If this continues to happen please advise Fabrikam Support...")
                            End If
                        End If
                    End If
                End If
                TestSet.Close()
            End If
            swUID.Stop()

            ' The consignment area is validated before the transaction begins, so a bad area
            ' leaves nothing to roll back.
            If CsgnYN = True And CsgnList > "" Then
                Dim Sql As String = "Select Area from CsgnArea where Area = '" & Replace(CsgnList, "'", "''") & "'"
                Dim Test As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset(Sql)
                If Test.RecordCount = 0 Then
                    Test.Close()
                    Throw New System.Exception("Area: " & CsgnList & " is not a valid Branch/Csgn Area...")
                End If
                Test.Close()
            End If

            ' Every write from here to CommitTrans belongs to one transaction. Setting
            ' DBBeginTrans to -1 right after BeginTrans lets the Catch block undo a partly applied
            ' posting.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            ' A number is drawn here with 0 as the second argument. InfoUpdateDAO draws it again
            ' with -1, and that result replaces InvoiceNo and sets trnID.
            If InvType = "I" Or InvType = "T" Then
                InvoiceNo = NextNumberSeriesDAO("I", 0)
            End If
            If InvType = "X" Or InvType = "Z" Then
                InvoiceNo = NextNumberSeriesDAO("X", 0)
            End If
            If InvType = "C" Then
                InvoiceNo = NextNumberSeriesDAO("C", 0)
            End If
            ' Kits are processed before InfoUpdateDAO and the stock steps when the AutoKit setting
            ' is on.
            If Infoset.Fields("AutoKit").Value = True Then
                If UpdateKitsDAO() = False Then
                    Throw New System.Exception("Error-UpdateKits " & PBS.errorMessage)
                End If
            End If

            Status = "Updating Info..."
            If InfoUpdateDAO() = False Then
                Throw New System.Exception("Error-InfoUpdate " & PBS.errorMessage)
            End If
            ' Type X postings update consignment stock, while all other types update ordinary
            ' product stock.
            If InvType = "X" Then
                Status = "Updating Csgn Products..."
                If CsgnStkUpdateDAO() = False Then
                    Throw New System.Exception("Error-CsgnUpdate " & PBS.errorMessage)
                End If
            Else
                Status = "Updating Products..."
                If StkUpdateDAO() = False Then
                    Throw New System.Exception("Error-StkUpdate " & PBS.errorMessage)
                End If
            End If
            If PbsUpdateDAO() = False Then
                Throw New System.Exception("Error-PBSUpdate " & PBS.errorMessage)
            End If
            ' Types X and Z skip the customer update.
            If InvType <> "X" And InvType <> "Z" Then
                Status = "Updating Customers..."
                If CustomerUpdateDAO() = False Then
                    Throw New System.Exception("Error-CustUpdate " & PBS.errorMessage)
                End If
            End If
            ' The source order and its stock rows are removed inside the same transaction, so a
            ' failure here also undoes the stock and transaction writes.
            Status = "Deleting Order ..."
            If PbsDeleteDAO() = False Then
                Throw New System.Exception("Error-PBSDelete " & PBS.errorMessage)
            End If
            If StkDeleteRowsDAO() = False Then
                Throw New System.Exception("Error-StkDeleteRows " & PBS.errorMessage)
            End If
            Status = "Finalising Update ..."
            EditRec(Businfoset)
            ' New postings take the next LastPostingUID. For example, 41 becomes 42, and
            ' _PostingUID becomes 42. Re-postings write their own UID back when higher.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            UpdateRec(Businfoset)
            ' The flag is cleared before the commit, so an error raised from here on does not
            ' attempt a rollback.
            DBBeginTrans = 0
            DBEngine.CommitTrans(0)

            'Purge Archived Transactions
            Try
                ' This delete runs after the commit and any error it raises is swallowed, so the
                ' posting still completes.
                Pbodb.Execute("Delete from Stktrans where ID = 'XX'")

            Catch ex As Exception
            End Try

            swU.Stop()

            ' The GL setting is read from the first GLInfo row and stays False when the table is
            ' empty.
            Dim GLDirectUpdate As Boolean = False
            Dim GLSet As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If GLSet.RecordCount > 0 Then
                GLSet.MoveFirst()
                GLDirectUpdate = GLSet.Fields("GLDirectUpdate").Value
            End If
            GLSet.Close()

            If CloseRecordsets() = False Then
                Throw New System.Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If
            'This MUST work outside of the Transaction but after the Commit to avoid possible outside Recordset locking

            If GLDirectUpdate = True Then
                Dim xGL As New UpdateGL
                xGL.dbLocation = dbLocation
                Dim Result As String = xGL.GLPost(dbLocation, _TransactionID, 0, False)
                ' GLPost marks a failure with a leading "!", and that result is passed on inside
                ' Status while the invoice itself stays posted.
                If Mid(Result, 1, 1) = "!" Then
                    Status = "Completed:" & Result
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If

        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            ' A rollback happens only if BeginTrans ran and the commit was not reached.
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            ' CloseRecordsets catches its own errors, so a failure from a partly opened set does
            ' not escape this handler.
            CloseRecordsets()
            Status = "!" & ex.Message

        End Try
    End Sub
    ''' <summary>
    ''' The Activated999 setting in BusInfo decides whether PbsSet and StkSet open in PBS.Mdb or
    ''' PBO.Mdb. UpdateInvoiceDAO reads the same flag to pick the table in its duplicate query.
    ''' Setting Index on each table-type recordset fixes the key that a DAO Seek on it uses.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = False Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CustGrpGrphSet = Pbsdb.OpenRecordset("CustGrp")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        CGrphset = Pbsdb.OpenRecordset("CustGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        Markupset = Pbsdb.OpenRecordset("Markup")
        Grpset = Pbsdb.OpenRecordset("Group")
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
        CustCsgnSet = Pbsdb.OpenRecordset("CustCsgn")
        CustCsgnSet.Index = "PartCustCode"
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
        Altset.Index = "ProdSupp"
        Markupset.Index = "Code"
        Grpset.Index = "Code"
        InvPmtSet.Index = "Reference"
        BOSet.Index = "Part"
        KitInvset.Index = "KitCode"
        ' Each settings recordset is positioned on its first row, since the caller reads fields
        ' from the current row.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub
    ''' <summary>
    ''' The recordsets close in a fixed order, and the first failure skips the remaining closes. It
    ''' returns False with PBS.errorMessage set, letting UpdateInvoiceDAO raise an error or, inside
    ''' its Catch, ignore the result.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Prodset.Close()
            PbsSet.Close()
            StkSet.Close()
            Custset.Close()
            PGrphSet.Close()
            CustGrpGrphSet.Close()
            CsgnSet.Close()
            CsgnGrphSet.Close()
            CGrphset.Close()
            Altset.Close()
            Markupset.Close()
            PrceSet.Close()
            PboSet.Close()
            Grpset.Close()
            InvPmtSet.Close()
            COInvSet.Close()
            BOSet.Close()
            KitInvset.Close()
            LcnSet.Close()
            COrderSet.Close()
            CsgnAreaSet.Close()
            CustCsgnSet.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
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
            If InvType = "T" Then
                InvoiceNo = NextNumberSeriesDAO("I", -1)
                trnID = "TI" & Trim(InvoiceNo)
            End If
            If InvType = "Z" Then
                InvoiceNo = NextNumberSeriesDAO("X", -1)
                trnID = "CC" & Trim(InvoiceNo)
            End If
            If InvType = "X" Then
                InvoiceNo = NextNumberSeriesDAO("X", -1)
                trnID = "CG" & Trim(InvoiceNo)
            End If
            If InvType = "C" Then
                InvoiceNo = NextNumberSeriesDAO("C", -1)
                trnID = "IE" & Trim(InvoiceNo)
            End If
            Infoset.MoveFirst()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
