' Posts one point-of-sale transaction into the PBS and PBO Access databases through DAO. Post
' opens every recordset, loads header values from row 1 of pbsO and settings from the Info,
' PBSInfo and BusInfo tables, and rejects a menu date mismatch or a repeated batch. It then runs
' the update steps chosen by QOIType inside one DBEngine transaction. Each step returns False and
' sets errorMessage on failure, and Post turns that into an exception, so the catch block rolls
' back, closes the recordsets and reports through Status with a leading "!". OpenRecordsets must
' run before any step, because the steps share the module-level recordsets it opens, indexes and
' positions.
Imports System.Reflection
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports System.Text.RegularExpressions

Partial Friend Class UpdatePOS

    ''' <summary>
    ''' Nothing is returned: the caller reads Status, which ends as "Completed...", as "Completed:"
    ''' plus the GL result when that result starts with "!", or as "!" plus the error message.
    ''' </summary>
    Private Sub Post()
        Try
            ' DBBeginTrans tells the catch block whether a rollback is due: 0 here, -1 right after
            ' BeginTrans, and 0 again just before CommitTrans.
            DBBeginTrans = 0
            OpenRecordsets()
            ' A non-zero _PostingUID marks a re-post of an existing transaction, and checkUIDS
            ' must accept it before anything is read or written.
            If _PostingUID > 0 Then
                If Not checkUIDS() Then Throw New Exception("Retrieved transaction ID not found...")
            End If
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            CsgnIE = getO(pbsO, 1, "CsgnIE")
            CsgnIEFrom = getO(pbsO, 1, "CsgnIE")
            CsgnList = getO(pbsO, 1, "CsgnList")
            PBSUser = getO(pbsO, 1, "UserID")
            Recall = getO(pbsO, 1, "Recall")
            Account = Val(getO(pbsO, 1, "Account"))
            BackOrders = Val(getO(pbsO, 1, "BackOrders"))
            Scan = Val(getO(pbsO, 1, "Scan"))
            QOIType = Trim(getO(pbsO, 1, "QOIType"))

            DueDateDT = getO(pbsO, 1, "DueDate")
            PbsDateDT = Infoset.Fields("PBSDate").Value
            ' EntryDateDt falls back to the server's PBSDate when the header's PbsDate is missing
            ' or not a date.
            If IsDate(getO(pbsO, 1, "PbsDate")) Then EntryDateDt = getO(pbsO, 1, "PbsDate") Else EntryDateDt = PbsDateDT
            InvoiceNo = Trim(getO(pbsO, 1, "InvoiceNo"))
            QuoteNo = Trim(getO(pbsO, 1, "QuoteNo"))
            PackSlipNo = Trim(getO(pbsO, 1, "PackSlipNo"))

            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            GSTIncPrice = Pbsinfoset.Fields("GSTIncPrice").Value

            SubTotal = Val(getO(pbsO, 1, "SubTotal"))
            Freight = Val(getO(pbsO, 1, "Freight"))
            SalesTax = Val(getO(pbsO, 1, "SalesTax"))
            Total = Val(getO(pbsO, 1, "Total"))
            FreightSalesTax = Val(getO(pbsO, 1, "FreightSalesTax"))
            InvPaid = Val(getO(pbsO, 1, "InvPaid"))
            Tendered = Val(getO(pbsO, 1, "Tendered"))
            Change = Val(getO(pbsO, 1, "Change"))

            Note = Trim(getO(pbsO, 1, "Note"))
            EntryDate = Trim(getO(pbsO, 1, "EntryDate")) 'used in CStat only
            COReference = Trim(getO(pbsO, 1, "COReference"))
            InvType = Trim(getO(pbsO, 1, "InvType"))
            ' PayDateDT stays Nothing when PayDate is blank or not a valid date.
            If IsDate(getO(pbsO, 1, "PayDate")) Then PayDateDT = getO(pbsO, 1, "PayDate") Else PayDateDT = Nothing

            RoundTo = Val(Infoset.Fields("RoundTo").Value & "") ' 0.05
            ApplyInvoiceNo = Trim(getO(pbsO, 1, "ApplyInvoiceNo"))

            ' New postings only: a menu date that differs from the server's PBSDate, even by one
            ' day, throws here before the transaction starts, so nothing is written.
            If _PostingUID = 0 And IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                Dim PbsDT As Date = getO(pbsO, 1, "PbsDate")
                If PbsDateDT <> PbsDT Then Throw New Exception("Server Date: " & PbsDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & PbsDT.ToString("dd/MMM/yyyy"))
            End If
            ' Duplicate guard for new postings: it takes the newest IE row for the same due date
            ' and customer, from PBO or PBS Pbstrans as Activated999 selects. It refuses the post
            ' when that row's BatchID equals the incoming one.
            If _PostingUID = 0 Then
                Dim strSQL As String
                If Activated999 Then
                    strSQL = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                Else
                    strSQL = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBS.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                End If
                strSQL &= "and CustCode ='" & Replace(getO(pbsO, 1, "CustCode"), "'", "''") & "' and trntype = 'IE' order By UID Desc"
                strSQL = setDBOpenString(strSQL, dbLocation)
                Dim rst3 As Access.Dao.Recordset = Pbsdb.OpenRecordset(strSQL)
                If rst3.RecordCount > 0 Then
                    If Trim(rst3.Fields("CustCode").Value & "") = Trim(getO(pbsO, 1, "CustCode")) Then
                        ' This is a string comparison, so a blank BatchID fails it and skips the
                        ' duplicate check.
                        If Trim(getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(rst3.Fields("BatchID").Value & "") = Trim(getO(pbsO, 1, "BatchID")) Then
                                Throw New Exception("Duplicate: This Invoice has already processed so it was not updated again. If this continues to happen please advise Bluegate Systems...")
                            End If
                        End If
                    End If
                End If
                rst3.Close()
            End If

            Dim CheckBOrders As Boolean = False
            Dim SuppliedTotal As Double = 0
            ' Rows of stkO are read from index 1. The loop totals the supplied quantities and
            ' flags any back-ordered line, and both results steer the invoice and order branches
            ' below.
            For x = 1 To stkO.Length - 1
                If fnVal(getO(stkO, x, "Bord")) > 0 Then CheckBOrders = True
                SuppliedTotal += fnVal(getO(stkO, x, "supp"))
            Next

            ' Every write from here to CommitTrans belongs to one DAO workspace transaction that
            ' spans both open databases.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            If QOIType = "I" Or QOIType = "C" Then
                ' An invoice with a zero subtotal, nothing supplied, and either an order total of
                ' at least 0.05 or a back-ordered line is a pure order. For example, subtotal 0,
                ' supplied 0 and OrderTotal 12.50 skip these updates, and only the order branch
                ' below records it.
                If Not (QOIType = "I" And Val(SubTotal) = 0 And SuppliedTotal = 0 And (Val(getO(pbsO, 1, "OrderTotal")) >= 0.05 Or CheckBOrders)) Then

                    'Order Recall/Quote/PayOrder/Delivery Slip /Staff sales Update 
                    '----------------------------------------------------------
                    Status = "Updating Info..."
                    If Not InfoUpdate() Then Throw New Exception("Error-InfoUpdate " & errorMessage)

                    Status = "Updating Products..."
                    If Not StkUpdate() Then Throw New Exception("Error-StkUpdate " & errorMessage)

                    Status = "Updating Customers..."
                    If Not CustomerUpdate() Then Throw New Exception("Error-CustUpdate " & errorMessage)

                    Status = "Updating Transactions..."
                    If Not Pbsupdate() Then Throw New Exception("Error-PBSUpdate " & errorMessage)

                    Status = "Updating Kits..."
                    ' Kit updates run only when AutoKit is set, although Status shows the kit
                    ' message either way.
                    If Infoset.Fields("AutoKit").Value = True Then
                        If Not UpdateKits() Then Throw New Exception("Error-UpdateKits " & errorMessage)
                    End If
                End If
            End If
            If QOIType = "I" Or QOIType = "C" Then
                ' The order branch needs order posting enabled in PBSInfo or a recalled sale.
                ' Unlike the test above, the total check here uses the absolute value, so an
                ' OrderTotal of -0.10 qualifies here.
                If Pbsinfoset.Fields("POSOrders").Value = True Or Recall > "" Then
                    If Recall = "E" Or Math.Abs(Val(getO(pbsO, 1, "OrderTotal"))) >= 0.05 Or CheckBOrders Then
                        ' With a quote number, the quote is deleted first. UpdateOrder then runs
                        ' only if the total or back orders still qualify, so a recall that passed
                        ' only on Recall "E" just removes the quote.
                        If Trim(getO(pbsO, 1, "QuoteNo")) > "" Then 'Still holding simply for correct displaying receipt string 
                            Status = "Deleting Quote..."
                            If Not DeleteQuote() Then Throw New Exception("Error DeleteQuote " & errorMessage)
                            If Math.Abs(Val(getO(pbsO, 1, "OrderTotal"))) >= 0.05 Or CheckBOrders Then
                                Status = "Updating Order ..."
                                If Not UpdateOrder() Then Throw New Exception("Error UpdateOrder " & errorMessage)
                            End If
                        Else
                            Status = "Updating Order ..."
                            If Not UpdateOrder() Then Throw New Exception("Error UpdateOrder " & errorMessage)
                        End If

                        ' Any non-zero deposit, positive or negative, also records a receipt.
                        If Val(getO(pbsO, 1, "DepositPayment")) <> 0 Then
                            If Not UpdateReceipt() Then Throw New Exception("Error UpdateReceipt " & errorMessage)
                        End If
                    End If
                End If
            End If

            ' On a stock sale recall, the old PBO Pbstrans rows are deleted by ID: a quote ("QT"
            ' plus number) draws a new packing slip number through InfoUpdate, and a packing slip
            ' ("CO" plus number) has its product movements reversed. A recall with neither number
            ' draws no new number.
            If QOIType = "S" Then 'Stocksale
                If Recall > "" Then
                    If Trim(QuoteNo) > "" Then
                        Pbodb.Execute("Delete * from Pbstrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")
                        If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & errorMessage)
                    End If
                    If Trim(PackSlipNo) > "" Then
                        Pbodb.Execute("Delete * from Pbstrans where ID ='CO" & Replace(Trim(PackSlipNo), "'", "''") & "'")
                        If Not ProdReverse(-1) Then Throw New Exception("Error ProdReverse " & errorMessage)
                    End If
                Else
                    If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & errorMessage)
                End If
                If Not StkUpdate() Then Throw New Exception("Error StkUpdate " & errorMessage)
                If Not Pbsupdate() Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If

            ' A recalled quote keeps its existing QuoteNo and has its old rows removed from both
            ' Pbstrans and Stktrans before they are written again. Only a new quote draws a
            ' number.
            If QOIType = "Q" Then
                'RESTORE the Booking Stock so that they will appear in Popular items.
                If Recall > "" Then
                    Pbodb.Execute("Delete * from Pbstrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")
                    Pbodb.Execute("Delete * from Stktrans where ID ='QT" & Replace(Trim(QuoteNo), "'", "''") & "'")
                Else
                    If Not InfoUpdate() Then Throw New Exception("Error InfoUpdate " & errorMessage)
                End If
                If Not StkUpdate() Then Throw New Exception("Error StkUpdate " & errorMessage)
                If Not Pbsupdate() Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If

            Status = "Finalising Update ..."
            EditRec(Businfoset)
            ' A new posting takes the next UID, for example LastPostingUID 41 becomes 42. A
            ' re-post writes its own UID back only when it is higher. Both happen inside the
            ' transaction, so a rollback undoes them.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            UpdateRec(Businfoset)

            Status = "Finalising Update ..."
            ' From here on the posting is committed, so a failure in the GL lookup or in closing
            ' is reported with "!" but does not undo the posted data.
            DBBeginTrans = 0
            DBEngine.CommitTrans()
            Dim DoUpdateGL As Boolean = False
            ' GLDirectUpdate is read from the first GLInfo row; an empty GLInfo table means no GL
            ' posting.
            Dim rstGLI As Access.Dao.Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If rstGLI.RecordCount > 0 Then rstGLI.MoveFirst() : DoUpdateGL = rstGLI.Fields("GLDirectUpdate").Value
            rstGLI.Close()

            ' The recordsets and both databases are closed before GL posting. UpdateGL receives
            ' only the folder path and _TransactionID, not these recordsets.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)

            If DoUpdateGL Then
                Dim U As UpdateGL = New UpdateGL
                U.dbLocation = dbLocation
                Dim GLResult As String = U.GLPost(dbLocation, _TransactionID, 0, False)
                ' A GL failure is signalled by a leading "!" and is appended to "Completed:", so
                ' the caller sees both that the sale committed and what the GL step reported.
                If Mid(GLResult, 1, 1) = "!" Then
                    Status = "Completed:" & GLResult
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If
        Catch ex As Exception
            ' The log entry includes _dxTransaction for tracing. The rollback happens only while
            ' the transaction is open, which keeps a post-commit failure from trying to roll back.
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message & " : " & _dxTransaction)
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Both databases are opened from dbLocation with the shared password dbPwd, not exclusive and
    ''' not read-only. A failure here reaches Post's catch before any transaction has begun.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        ' Activated999 is read once here and later selects PBO or PBS for the duplicate lookup.
        Activated999 = Businfoset.Fields("Activated999").Value

        Custset = Pbsdb.OpenRecordset("Customer")
        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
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
        ' Setting Index works only on table-type recordsets, which DAO opens by default for a
        ' plain local table name as used above.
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

        ' The three settings tables are left on their first row because Post and the update steps
        ' read their fields directly without moving.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
    End Sub
    ''' <summary>
    ''' The first failing Close stops the remaining recordset closes, and both databases are then
    ''' closed. The error is returned through
    ''' errorMessage rather than thrown.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Prodset.Close()
            Custset.Close()
            PGrphSet.Close()
            CustGrpGrphSet.close()
            CsgnSet.Close()
            CsgnGrphSet.Close()
            CGrphset.Close()
            Altset.Close()
            Markupset.Close()
            PrceSet.Close()
            GLInfoset.Close()
            CsgnAreaSet.Close()
            Grpset.Close()
            InvPmtSet.Close()
            COInvSet.Close()
            BOSet.Close()
            KitInvset.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try
    End Function
    Private Function InfoUpdate() As Boolean
        Try
            Infoset.MoveFirst()
            If QOIType = "O" Or QOIType = "S" Then PackSlipNo = NextNumberSeries("O", -1)
            If QOIType = "Q" Then QuoteNo = NextNumberSeries("Q", -1)
            If QOIType = "I" Then InvoiceNo = NextNumberSeries("I", -1)
            If QOIType = "C" Then InvoiceNo = NextNumberSeries("C", -1)
            ' Infoset is put back on its first row so later readers of its fields find the single
            ' settings row wherever NextNumberSeries left it.
            Infoset.MoveFirst()
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
