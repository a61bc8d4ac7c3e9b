' Removes quotes and posts point-of-sale orders and deposit receipts into the Pbstrans and
' Stktrans tables through DAO recordsets. UpdateOrder takes one of two paths. For a recalled order
' it removes the old order header and calls ProdReverse, which backs the order's ordered
' quantities out of product and consignment rows and deletes its stock lines. Otherwise it calls
' InfoUpdate. Either way it then runs StkUpdate and Pbsupdate. Each method signals failure by
' returning False and leaving the text in the shared errorMessage field. They also share QuoteNo,
' PackSlipNo, recBatchNo, Prodset and the pbsO values read through getO.
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdatePOS

    ''' <summary>
    ''' Deletes the header and stock lines keyed "QT" plus the trimmed QuoteNo. Single quotes are
    ''' doubled so the number stays inside the SQL literal. If the second delete fails, the first
    ''' has already run.
    ''' </summary>
    Private Function DeleteQuote() As Boolean
        Try
            Pbodb.Execute("Delete * from Pbstrans where ID ='QT" + Replace(Trim(QuoteNo), "'", "''") + "'")
            Pbodb.Execute("Delete * from Stktrans where ID ='QT" + Replace(Trim(QuoteNo), "'", "''") + "'")
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function UpdateOrder() As Boolean
        Dim InvoiceSet As Recordset
        Dim querystr As String
        Try
            ' Sets the shared type flag to "O" for the routines called below.
            QOIType = "O"
            ' A non-empty Recall together with a stored pack slip number means an existing order
            ' is being re-saved. Its old header and stock effect must be undone before StkUpdate
            ' and Pbsupdate write it again.
            If Recall > "" And Trim(getO(pbsO, 1, "PackSlipNo")) > "" Then
                Dim RecWorkSet As Recordset
                Dim Suspended As Integer
                RecWorkSet = Pbodb.OpenRecordset("Pbstrans")
                ' Seek on a table-type recordset only works after Index is set, so this line must
                ' come first.
                RecWorkSet.Index = "ID"
                RecWorkSet.Seek("=", "CO" + Trim(PackSlipNo))
                If Not RecWorkSet.NoMatch Then
                    ' The old batch number is kept in recBatchNo for the later updates; appending
                    ' "" before Val turns a Null field into 0.
                    recBatchNo = Val(RecWorkSet("BatchNo") & "")
                    ' Suspended is read before the header is deleted. ProdReverse uses it to
                    ' choose which ordered counters to reduce.
                    Suspended = RecWorkSet("Suspended")
                    Pbodb.Execute("Delete * from Pbstrans where ID ='CO" + Replace(Trim(PackSlipNo), "'", "''") + "'")
                    If Not ProdReverse(Suspended) Then Throw New Exception("Error-ProdReverse " & errorMessage)
                End If
                RecWorkSet.Close()
            Else
                InfoUpdate()
            End If

            ' StkUpdate and Pbsupdate run in this order. A False from either is turned into an
            ' exception, so the method logs the error and returns False.
            If Not StkUpdate() Then Throw New Exception("Error-StkUpdate " & errorMessage)
            If Not Pbsupdate() Then Throw New Exception("Error-PBSUpdate " & errorMessage)
            ' Looks for remaining stock lines that still have Ord > 0. If every line has Ord 0,
            ' the query returns no rows and the CO header is deleted.
            querystr = "Select * from " + "stktrans" + " where ID ='CO" + Replace(Trim(PackSlipNo), "'", "''") + "' " + "and Ord>0 "
            InvoiceSet = Pbodb.CreateDynaset(querystr)
            If InvoiceSet.RecordCount = 0 Then
                Pbodb.Execute("Delete * from Pbstrans where ID ='CO" + Replace(Trim(PackSlipNo), "'", "''") + "'")
            End If
            InvoiceSet.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one cash-receipt row for the order's deposit payment. It goes to Pbsdb, or to Pbodb
    ''' when Activated999 is set.
    ''' </summary>
    Private Function UpdateReceipt() As Boolean
        Dim RecWorkSet As Recordset = Nothing
        Try
            If Not Activated999 Then
                RecWorkSet = Pbsdb.OpenRecordset("Pbstrans")
            Else
                RecWorkSet = Pbodb.OpenRecordset("Pbstrans")
            End If
            RecWorkSet.Index = "ID"
            If AddNewRec(RecWorkSet) = False Then Throw New Exception("Error AddnewReceipt " & errorMessage)
            ' Takes a fresh batch number, which becomes both BatchNo and the ID. For example, 1234
            ' gives ID "CR1234"; Str adds a leading space for positive numbers, and Trim removes
            ' it.
            recBatchNo = NextBatchNo(-1)
            RecWorkSet.Fields("CustCode").Value = Trim(getO(pbsO, 1, "CustCode"))
            RecWorkSet.Fields("Billto").Value = Trim(getO(pbsO, 1, "BillTo"))
            ' Text is cut to the column's Size so an over-long name does not make the update fail.
            If Trim(getO(pbsO, 1, "DelNme")) > "" Then RecWorkSet.Fields("Name").Value = Microsoft.VisualBasic.Left(Trim(getO(pbsO, 1, "DelNme")), RecWorkSet.Fields("Name").Size)
            RecWorkSet.Fields("Received").Value = Val(getO(pbsO, 1, "DepositPayment"))
            ' Dates are stored as text in dd/MMM/yyyy form.
            RecWorkSet.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            RecWorkSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            RecWorkSet.Fields("Pbstime").Value = Now()
            RecWorkSet.Fields("ID").Value = "CR" + Trim(Str(recBatchNo))
            RecWorkSet.Fields("TrnType").Value = "CR"
            ' The full deposit goes into the current bucket, Apply0; the 30, 60 and 90 buckets are
            ' zeroed.
            RecWorkSet.Fields("Apply0").Value = Val(getO(pbsO, 1, "DepositPayment"))
            RecWorkSet.Fields("Apply30").Value = 0
            RecWorkSet.Fields("Apply60").Value = 0
            RecWorkSet.Fields("Apply90").Value = 0
            RecWorkSet.Fields("BatchNo").Value = recBatchNo
            RecWorkSet.Fields("PmtMethod").Value = Microsoft.VisualBasic.Left(Trim(getO(pbsO, 1, "PayMethod")), 1)
            ' Only when the first character of PayMethod is "8" are the drawer, bank, branch and
            ' bank reference copied.
            If Microsoft.VisualBasic.Left(Trim(getO(pbsO, 1, "PayMethod")), 1) = "8" Then
                If Trim(getO(pbsO, 1, "Drawer")) > "" Then RecWorkSet.Fields("Drawer").Value = Microsoft.VisualBasic.Left(Trim(getO(pbsO, 1, "Drawer")), RecWorkSet.Fields("Drawer").Size)
                If Trim(getO(pbsO, 1, "Bank")) > "" Then RecWorkSet.Fields("Bank").Value = Microsoft.VisualBasic.Left(Trim(getO(pbsO, 1, "Bank")), RecWorkSet.Fields("Bank").Size)
                If Trim(getO(pbsO, 1, "Branch")) > "" Then RecWorkSet.Fields("Branch").Value = Microsoft.VisualBasic.Left(Trim(getO(pbsO, 1, "Branch")), RecWorkSet.Fields("Branch").Size)
                If Trim(getO(pbsO, 1, "Bankreference")) > "" Then RecWorkSet.Fields("Reference").Value = Microsoft.VisualBasic.Left(Trim(getO(pbsO, 1, "Bankreference")), RecWorkSet.Fields("Reference").Size)
            End If
            RecWorkSet.Fields("PackSlip").Value = PackSlipNo
            ' When no bank reference was copied, the pack slip number becomes the reference.
            If Trim(RecWorkSet.Fields("Reference").Value & "") = "" Then RecWorkSet.Fields("Reference").Value = PackSlipNo
            RecWorkSet.Fields("EnteredFrom").Value = "POS"
            RecWorkSet.Fields("Source").Value = "v12"

            ' GLStatus is set only when both flags allow it; otherwise the field keeps its
            ' default.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
                RecWorkSet.Fields("GLStatus").Value = "PBS"
            End If
            RecWorkSet.Fields("Tendered").Value = Val(Tendered)
            RecWorkSet.Fields("Change").Value = Val(Change)
            RecWorkSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            RecWorkSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            RecWorkSet.Fields("UserID").Value = Microsoft.VisualBasic.Left(PBSUser, RecWorkSet.Fields("UserID").Size)
            RecWorkSet.Fields("Area").Value = CsgnIE
            If UpdateRec(RecWorkSet) = False Then Throw New Exception("Error UpdateReceipt " & errorMessage)
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        Finally
            ' Runs on success and failure alike. closeRS receives Nothing if the recordset was
            ' never opened.
            closeRS(RecWorkSet)
        End Try
    End Function
    ''' <summary>
    ''' Walks the order's stock lines in UID order. For each one it reduces the ordered quantity and
    ''' value on the product and, when consignment is on, on the consignment row. Then it deletes
    ''' the line.
    ''' </summary>
    Private Function ProdReverse(Suspended As Integer) As Boolean
        Dim RecWorkSet As Recordset = Nothing
        Try
            Dim querystr As String = ""
            If Trim(getO(pbsO, 1, "QuoteNo")) > "" Then
                querystr = "SELECT * FROM stktrans " + " WHERE ID = 'QT" & Replace(Trim(QuoteNo), "'", "''") & "' Order By UID"

            End If
            ' When both QuoteNo and PackSlipNo are present, this assignment wins, so the CO lines
            ' are used. With neither present, querystr stays empty, the open fails and False is
            ' returned.
            If Trim(getO(pbsO, 1, "PackSlipNo")) > "" Then
                querystr = "SELECT * FROM stktrans" + " WHERE ID = 'CO" & Replace(Trim(PackSlipNo), "'", "''") & "' Order By UID"
            End If
            RecWorkSet = Pbodb.OpenRecordset(querystr)
            If RecWorkSet.RecordCount > 0 Then
                While Not RecWorkSet.EOF

                    ' A part missing from Prodset is skipped, but its stock line is still deleted
                    ' below.
                    Prodset.Seek("=", Trim(RecWorkSet.Fields("Part").Value & ""))
                    If Prodset.NoMatch = False Then
                        If EditRec(Prodset) = False Then Throw New Exception("Error ProdReverse " & errorMessage)
                        ' Customer-order counters are reduced for unsuspended orders when the
                        ' customer is Active or BOSystem is on. Otherwise the JC counters are
                        ' reduced. For example, Ord 3 at Price 10 lowers the chosen quantity by 3
                        ' and the value by 30.
                        If Suspended = 0 And (Custset.Fields("Active").Value = True Or Infoset.Fields("BOSystem").Value = True) Then
                            Prodset.Fields("CustOrdQty").Value = Val(Prodset.Fields("CustOrdQty").Value & "") - Val(RecWorkSet.Fields("Ord").Value & "")
                            Prodset.Fields("CustOrdVal").Value = Val(Prodset.Fields("CustOrdVal").Value & "") - (Val(RecWorkSet.Fields("Ord").Value & "") * Val(RecWorkSet.Fields("Price").Value & ""))
                        Else
                            Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(RecWorkSet.Fields("Ord").Value & "")
                            Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - (Val(RecWorkSet.Fields("Ord").Value & "") * Val(RecWorkSet.Fields("Price").Value & ""))
                        End If
                        ' LocalVal is recomputed from LocalQty times AveCost rather than adjusted.
                        Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        If CsgnYN Then
                            ' The consignment row is keyed by part and area. A row that does not
                            ' exist is added, and its counters start from Null, so Val gives 0.
                            ' For example, Ord 3 then leaves CustOrdQty at -3.
                            CsgnSet.Seek("=", Trim(RecWorkSet.Fields("Part").Value & ""), CsgnIE)
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error ProdReverse " & errorMessage)
                            Else
                                If AddNewRec(CsgnSet) = False Then Throw New Exception("Error ProdReverse " & errorMessage)
                                CsgnSet.Fields("Part").Value = Trim(RecWorkSet.Fields("Part").Value & "")
                                CsgnSet.Fields("Area").Value = CsgnIE
                            End If
                            If Suspended = 0 And (Custset.Fields("Active").Value = True Or Infoset.Fields("BOSystem").Value = True) Then
                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(RecWorkSet.Fields("Ord").Value & "")
                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - (Val(RecWorkSet.Fields("Ord").Value & "") * Val(RecWorkSet.Fields("Price").Value & ""))
                            Else
                                CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - Val(RecWorkSet.Fields("Ord").Value & "")
                                CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - (Val(RecWorkSet.Fields("Ord").Value & "") * Val(RecWorkSet.Fields("Price").Value & ""))
                            End If
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error ProdReverse " & errorMessage)
                        End If
                        If UpdateRec(Prodset) = False Then Throw New Exception("Error ProdReverse " & errorMessage)
                    End If
                    ' The line is deleted before MoveNext advances to the next row.
                    If DeleteRec(RecWorkSet) = False Then Throw New Exception("Error ProdReverse " & errorMessage)
                    RecWorkSet.MoveNext()
                End While
            End If
            Return True

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        Finally
            closeRS(RecWorkSet)
        End Try
    End Function

End Class
