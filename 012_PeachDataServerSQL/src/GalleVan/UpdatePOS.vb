' Posts one point-of-sale document into the PBS.Mdb and PBO.Mdb Access databases through DAO. r
' reads header values from row 1 of pbsO and line values from stkO, and opens the shared
' recordsets through OpenRecordsets. It then runs the update helpers chosen by QOIType inside a
' single DBEngine transaction, advances the posting UID, commits, and can pass the result to
' UpdateGL. Every helper works on the recordset fields that OpenRecordsets fills, so that call
' must come first, and CloseRecordsets must follow on both success and failure. The outcome is
' reported through Status, which starts with "!" on error, while the failing helper's text is in
' errorMessage.
Imports PeachDataServerSQL
Namespace Global.GalleVan
Partial Friend Class UpdatePOS

    Private Sub r()
        Try


            ' Zero tells the Catch block that no transaction is open yet, so a failure before
            ' BeginTrans closes the recordsets without calling Rollback.
            DBBeginTrans = 0
            OpenRecordsets()
            ' A nonzero _PostingUID marks a reposting of a known transaction; checkUIDS must find
            ' it, or the posting stops before anything is written.
            If _PostingUID > 0 Then
                If Not checkUIDS() Then Throw New Exception("Retrieved transaction ID not found...")
            End If

            ' Appending vbNullString turns a Null field into "", which Val reads as 0 instead of
            ' raising an error.
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & vbNullString)

            CsgnIE = getO(pbsO, 1, "CsgnIE")
            CsgnIEFrom = getO(pbsO, 1, "CsgnIE")
            CsgnList = getO(pbsO, 1, "CsgnList")
            PBSUser = getO(pbsO, 1, "UserID")
            Recall = getO(pbsO, 1, "Recall")
            ' Val returns 0 for blank or non-numeric text, so a missing header value becomes 0 and
            ' CInt does not throw.
            Account = CInt(Val(getO(pbsO, 1, "Account")))
            BackOrders = CInt(Val(getO(pbsO, 1, "BackOrders")))
            Scan = CInt(Val(getO(pbsO, 1, "Scan")))
            QOIType = Trim(getO(pbsO, 1, "QOIType"))
            DueDateDT = getO(pbsO, 1, "DueDate")
            PbsDateDT = Infoset.Fields("PBSDate").Value
            ' The client's PbsDate is used when it parses as a date; otherwise the entry date
            ' falls back to the server date from Info.
            If IsDate(getO(pbsO, 1, "PbsDate")) Then
                EntryDateDt = getO(pbsO, 1, "PbsDate")
            Else
                EntryDateDt = PbsDateDT
            End If
            InvoiceNo = Trim(getO(pbsO, 1, "InvoiceNo"))
            QuoteNo = Trim(getO(pbsO, 1, "QuoteNo"))
            PackSlipNo = Trim(getO(pbsO, 1, "PackSlipNo"))
            CsgnWH = (Trim(Infoset.Fields("CsgnWH").Value & vbNullString))
            PbsDate = (Trim(Infoset.Fields("PbsDate").Value & vbNullString))
            CsgnYN = (Infoset.Fields("CsgnYn").Value & vbNullString)
            GSTIncPrice = (Pbsinfoset.Fields("GSTIncPrice").Value)
            SubTotal = Val(getO(pbsO, 1, "SubTotal"))
            Freight = CDec(Val(getO(pbsO, 1, "Freight")))
            SalesTax = CDec(Val(getO(pbsO, 1, "SalesTax")))
            Total = CDec(Val(getO(pbsO, 1, "Total")))
            FreightSalesTax = CDec(Val(getO(pbsO, 1, "FreightSalesTax")))
            InvPaid = CDec(Val(getO(pbsO, 1, "InvPaid")))
            Tendered = CDec(Val(getO(pbsO, 1, "Tendered")))
            Change = CDec(Val(getO(pbsO, 1, "Change")))
            Note = Trim(getO(pbsO, 1, "Note"))
            EntryDate = Trim(getO(pbsO, 1, "EntryDate"))
            COReference = Trim(getO(pbsO, 1, "COReference"))
            InvType = Trim(getO(pbsO, 1, "InvType"))
            ' PayDateDT is assigned only when a parsable date is present; otherwise it keeps
            ' whatever value it already held.
            If IsDate(getO(pbsO, 1, "PayDate")) Then
                PayDateDT = getO(pbsO, 1, "PayDate")
            End If
            RoundTo = Val(Infoset.Fields("RoundTo").Value & vbNullString)

            ' New postings only: the client and server dates must share both month and year. A
            ' client date at the end of February against a server date at the start of March
            ' throws, even though they are one day apart.
            If _PostingUID = 0 And (IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT)) Then
                Dim oDD As Date = getO(pbsO, 1, "PbsDate")
                If (Month(PbsDateDT) <> Month(oDD)) Or (Year(PbsDateDT) <> Year(oDD)) Then
                    Throw New Exception("Server Date:" & PbsDateDT.ToString("dd/MMM/yyyy") & " is in a different month to client date:" & oDD.ToString("dd/MMM/yyyy"))
                End If
            End If

            ' The duplicate guard applies only to new postings, because a reposting deliberately
            ' repeats an existing transaction.
            If _PostingUID = 0 Then
                Dim sSQL As String
                ' Activated999 selects the PBO or PBS owner prefix for the Pbstrans query. The
                ' query fetches only the newest IE row for this customer and due date.
                If Activated999 Then
                    sSQL = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                Else
                    sSQL = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBS.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                End If
                sSQL = sSQL & "and CustCode ='" & Replace(getO(pbsO, 1, "CustCode"), "'", "''") & "' and trntype = 'IE' order By UID Desc"
                sSQL = setDBOpenString(sSQL, dbLocation)
                Dim oRS As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset(sSQL)
                ' The posting counts as a duplicate only when that newest row has the same
                ' CustCode and the client sends a BatchID that equals the row's BatchID.
                If oRS.RecordCount > 0 Then
                    If Trim(oRS.Fields("CustCode").Value & vbNullString) = Trim(getO(pbsO, 1, "CustCode")) Then
                        ' This is a string comparison, so a blank BatchID or "0" skips the check
                        ' and any BatchID such as "5" is compared.
                        If Trim$(getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim$(oRS.Fields("BatchID").Value & vbNullString) = Trim(getO(pbsO, 1, "BatchID")) Then
                                Throw New Exception("Duplicate: This Invoice has already processed so it was not updated again. If this continues to happen please advise Fabrikam Systems...")
                            End If
                        End If
                    End If
                End If
                oRS.Close()
            End If

            ' ZeroLine becomes True if any stock line has a positive Bord value, and tSupp totals
            ' supp over all lines. Rows start at index 1, so element 0 of stkO is never read.
            Dim ZeroLine As Boolean = False        'can't put a stoppper in cause might be lift.
            Dim tSupp As Double = 0
            Dim intLine As Integer
            For intLine = 1 To stkO.Length - 1
                If fnVal(getO(stkO, intLine, "Bord")) > 0 Then ZeroLine = True
                tSupp = tSupp + fnVal(getO(stkO, intLine, "supp"))
            Next

            ' Every write from here until CommitTrans is atomic. Setting DBBeginTrans to -1
            ' immediately afterwards lets the Catch block roll the work back.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            If QOIType = "I" Or QOIType = "C" Then
                ' A zero-value invoice is skipped here when it has no supp quantity and either an
                ' order total of at least 0.05 or a Bord line. For example, SubTotal 0, tSupp 0
                ' and OrderTotal 12.00 skip these updates but still reach the order handling
                ' below. Credit notes never take this branch.
                If QOIType = "I" And Val(SubTotal) = 0 And tSupp = 0 And (Val(getO(pbsO, 1, "OrderTotal")) >= 0.05 Or ZeroLine = True) Then
                    'It's a freebie - if the order contains a 0.00 line the request it done explitly.
                    'So just leave 
                Else
                    Status = "Updating Info..."
                    ' InfoUpdate runs first because it assigns InvoiceNo, which the later helpers
                    ' write. Each helper returns False and leaves its reason in errorMessage,
                    ' which becomes the exception text.
                    If Not InfoUpdate() Then Throw New Exception("Error-InfoUpdate " & errorMessage)             'update customer master details
                    Status = "Updating Products..."
                    If Not StkUpdate() Then Throw New Exception("Error-StkUpdate " & errorMessage)               'update and Markup product stock when not serials
                    Status = "Updating Customers..."
                    If Not CustomerUpdate() Then Throw New Exception("Error-CustUpdate " & errorMessage)         'update CustMaster
                    Status = "Updating Transactions..."
                    If Not Pbsupdate() Then Throw New Exception("Error-PBSUpdate " & errorMessage)               'Update PBStrans
                    Status = "Updating Kits..."
                    If Infoset.Fields("AutoKit").Value = True Then
                        If Not UpdateKits() Then Throw New Exception("Error-UpdateKits " & errorMessage)
                    End If
                End If

                If (QOIType = "I" Or QOIType = "C") Then
                    ' Order handling happens only when POSOrders is set or the document was
                    ' recalled.
                    If Pbsinfoset.Fields("POSOrders").Value = True Or Recall > "" Then
                        ' A Recall of "E" always proceeds. Otherwise the order total must be at
                        ' least 0.05 in either sign, or a Bord line must exist, so an OrderTotal
                        ' of -0.03 with no Bord lines skips it.
                        If Recall = "E" Or (Math.Abs(Val(getO(pbsO, 1, "OrderTotal"))) >= 0.05 Or ZeroLine) Then
                            ' When a quote number is present, the quote is deleted first and an
                            ' order is written only if value remains. Without a quote number,
                            ' UpdateOrder always runs.
                            If Trim$(getO(pbsO, 1, "QuoteNo")) > vbNullString Then
                                Status = "Deleting Quote..."
                                If Not DeleteQuote() Then Throw New Exception("Error DeleteQuote " & errorMessage)    'delete any order
                                If Math.Abs(Val(getO(pbsO, 1, "OrderTotal"))) >= 0.05 Or ZeroLine Then   'Only generate an order if there is a total value to it.
                                    Status = "Updating Order ..."
                                    If Not UpdateOrder() Then Throw New Exception("Error UpdateOrder " & errorMessage)  'update customer order if there is value 
                                End If
                            Else                                                       'have a customer order selected
                                Status = "Updating Order ..."
                                If Not UpdateOrder() Then Throw New Exception("Error UpdateOrder " & errorMessage)  'update customer order if there is value 
                            End If
                            ' Any nonzero deposit, negative ones included, writes a receipt.
                            If Not Val(getO(pbsO, 1, "DepositPayment")) = 0 Then
                                If Not UpdateReceipt() Then Throw New Exception("Error UpdateReceipt " & errorMessage)   'update the receipt info.
                            End If
                        End If                                                      'if value > 0.05 update the order
                    End If
                End If                                                          'post orders if set in registry
            End If

            If QOIType = "S" Then
                ' A recalled packing slip removes its earlier QT and CO rows from PBO's Pbstrans
                ' and reverses the stock effect of the old slip before the new one is written. A
                ' fresh slip only draws the next packing slip number.
                If Recall > vbNullString Then                                         'remove the quote if recalled from trans file.
                    If Trim(QuoteNo) > vbNullString Then
                        Pbodb.Execute("Delete * from Pbstrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")
                        If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & errorMessage)        'update packslip no in Info table
                    End If
                    If Trim(PackSlipNo) > "" Then
                        Pbodb.Execute("Delete * from Pbstrans where ID ='CO" & Replace(Trim(PackSlipNo), "'", "''") & "'")
                        If Not ProdReverse(-1) Then Throw New Exception("Error ProdReverse " & errorMessage)            'remove the products bought
                    End If
                Else                                                        'normal package slip process
                    If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & errorMessage)        'update packslip no in Info table
                End If

                If Not StkUpdate() Then Throw New Exception("Error StkUpdate " & errorMessage)  'Update BO and DefSuppQty.
                If Not Pbsupdate() Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If
            If QOIType = "Q" Then
                ' A recalled quote deletes its old QT rows from both Pbstrans and Stktrans and
                ' keeps its existing QuoteNo. A new quote draws the next number from the Q series.
                If Recall > vbNullString Then                                         'remove the quote if recalled from trans file.
                    Pbodb.Execute("Delete * from Pbstrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")
                    Pbodb.Execute("Delete * from Stktrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")
                Else
                    If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & errorMessage)        'update packslip no in Info table
                End If
                If Not StkUpdate() Then Throw New Exception("Error StkUpdate " & errorMessage)  'Any transaction that updates stock can update BO and DefSupp qty.
                If Not Pbsupdate() Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If

            Status = "Finalising Update ..."

            'Update the UID number in BusInfo
            EditRec(Businfoset)
            ' This runs inside the transaction, so a failed posting does not use up a UID. For
            ' example, a counter of 41 gives this posting 42. A reposting writes its own UID into
            ' the counter when it is higher.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & vbNullString) + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            UpdateRec(Businfoset)

            Status = "Finalising Update ..."

            ' The flag is cleared before CommitTrans, so if the commit itself fails, the Catch
            ' block does not attempt a Rollback.
            DBBeginTrans = 0
            DBEngine.CommitTrans()

            'check if direct update then update GL.
            Dim FlagGLDirectUpdate As Boolean = False
            ' GLDirectUpdate is read after the commit through its own recordset. The GL step
            ' therefore runs outside the transaction, and a GL result starting with "!" only
            ' changes Status, leaving the posting committed.
            Dim mGLinfoset As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If mGLinfoset.RecordCount > 0 Then
                mGLinfoset.MoveFirst()
                FlagGLDirectUpdate = mGLinfoset.Fields("GLDirectUpdate").Value
            End If
            mGLinfoset.Close()

            ' Both databases are closed before UpdateGL runs, so that posting happens after this
            ' object has released them.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)

            If FlagGLDirectUpdate Then
                Dim GL As New UpdateGL
                GL.dbLocation = dbLocation
                Dim s As String = GL.GLPost(dbLocation, _TransactionID, 0, False)
                If Left(s, 1) = "!" Then
                    Status = "Completed:" & s
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If

        Catch ex As Exception
            ' The log entry includes _dxTransaction. Rollback happens only when the flag shows an
            ' open transaction, and CloseRecordsets' return value is ignored here because Status
            ' already carries the original error.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If

            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Opens both databases from dbLocation with the same password and opens each table without a
    ''' type argument. DAO opens local tables as table-type recordsets, which allows the Index
    ''' settings below that the helpers rely on. Nothing here catches errors, so a failure goes to
    ''' r's Catch with no transaction open.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        ' Activated999 is read from the current BusInfo row as soon as the table opens; it decides
        ' which owner prefix r uses in the duplicate query.
        Activated999 = Businfoset.Fields("Activated999").Value
        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")           'used in custcode
        CsgnAreaSet.Index = "Area"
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
        BOSet = Pbodb.OpenRecordset("StkTrans")
        KitInvset = Pbsdb.OpenRecordset("Kit")

        COInvSet.Index = "COPart"
        PrceSet.Index = "CustGrp"
        Prodset.Index = "Part"
        Custset.Index = "CustCode"
        PGrphSet.Index = "Part"
        CustGrpGrphSet.index = "CustCode"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        CGrphset.Index = "CustCode"
        Altset.Index = "ProdSupp"
        Markupset.Index = "Code"
        Grpset.Index = "Code"
        InvPmtSet.Index = "Reference"
        BOSet.Index = "Part"
        KitInvset.Index = "KitCode"
        ' The settings tables are used as single-row sources, so they are moved to their first
        ' row. An empty table raises an error here.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
        GLInfoset = Pbsdb.OpenRecordset("GLInfo")

    End Sub

    ''' <summary>
    ''' The first Close that fails stops the rest, though both databases are still closed; the caller gets False and errorMessage.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close() : Businfoset.Close() : Prodset.Close() : Custset.Close() : PGrphSet.Close() : CustGrpGrphSet.close() : CsgnSet.Close()
            CsgnGrphSet.Close() : CGrphset.Close() : Altset.Close() : Markupset.Close() : PrceSet.Close() : GLInfoset.Close() : CsgnAreaSet.Close() : Grpset.Close()
            InvPmtSet.Close()
            ' The databases are closed only after all of their recordsets are closed.
            COInvSet.Close() : BOSet.Close() : KitInvset.Close() : Pbsdb.Close() : Pbodb.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            ' closeDB is called on both databases whichever Close failed, so neither database is
            ' left open after a failure.
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try
    End Function

    Private Function InfoUpdate() As Boolean
        'update the customer master details in the Info table.
        Try
            ' Infoset is positioned on its first row before and after the numbering, so code that
            ' reads Info fields afterwards sees that same row.
            Infoset.MoveFirst()
            If (QOIType = "O" Or QOIType = "S") Then
                PackSlipNo = NextNumberSeries("O", -1)                          'set the next Packslip No
            End If
            If (QOIType = "Q") Then                                             'set the next Quote No
                QuoteNo = NextNumberSeries("Q", -1)
            End If
            If (QOIType = "I") Then                                             'set the next invoice No add one to in case a picking
                InvoiceNo = NextNumberSeries("I", -1)                           'slip was issued
            End If
            If (QOIType = "C") Then                                             'credit note.
                InvoiceNo = NextNumberSeries("C", -1)
            End If
            Infoset.MoveFirst()
            Return True
        Catch ex As Exception
            ' On failure, the exception text is logged and copied into errorMessage, and False is
            ' returned so that r can throw with it.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
End Namespace
