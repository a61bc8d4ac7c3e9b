' Converts and posts point-of-sale documents. It deletes a quote's rows, reposts an order, writes
' a deposit receipt and backs out ordered quantities on product records. For a recalled order with
' a pack slip, UpdateOrder deletes the old "CO" header and calls ProdReverse to undo the old
' totals and delete the old stock lines. It then calls StkUpdate and Pbsupdate to repost the
' order. Each function returns False on failure and leaves the exception text in errorMessage, so
' callers must check the result before going on. They share the class members QuoteNo, PackSlipNo,
' recBatchNo, pbsO, Prodset and CsgnSet.
Imports Microsoft.Office.Interop

Partial Class UpdatePOS

    ''' <summary>
    ''' Deletes the quote's header rows in Pbstrans and its line rows in Stktrans, keyed by "QT"
    ''' plus the trimmed QuoteNo. Single quotes are doubled so the number fits inside the SQL
    ''' literal, so Q'7 becomes 'QTQ''7'. The two deletes run separately, so if the second fails the
    ''' header is already gone, and False is returned without logging.
    ''' </summary>
    Private Function DeleteQuote() As Boolean
        Try
            Dim sqlStr As String = "Delete * from Pbstrans where ID ='" & "QT" & Replace(Trim$(QuoteNo), "'", "''") & "'"
            Pbodb.Execute(sqlStr)

            sqlStr = "Delete * from Stktrans where ID ='" & "QT" & Replace(Trim$(QuoteNo), "'", "''") & "'"
            Pbodb.Execute(sqlStr)

            DeleteQuote = True

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Private Function UpdateOrder() As Boolean
        Try
            Dim Stkrs As Access.Dao.Recordset, rs As Access.Dao.Recordset
            Dim sqlStr As String
            Dim ONum As Integer

            If Recall = "" And Val(getO(pbsO, 1, "Deposit")) = 0 Then

            End If

            ' Marks the current document type as an order before any of the posting below runs.
            QOIType = "O"

            ' Recall > "" is true for any non-empty recall value. The existing order header is
            ' then found through the ID index as "CO" plus the pack slip number.
            If Recall > "" And Trim$(getO(pbsO, 1, "PackSlipNo")) > "" Then
                rs = Pbodb.OpenRecordset("Pbstrans")
                rs.Index = "ID"
                rs.Seek("=", "CO" & Trim$(PackSlipNo))
                If rs.NoMatch = False Then

                    ' The old batch number and Suspended flag are read before the header row is
                    ' deleted. The flag, held in ONum, tells ProdReverse whether to reverse the
                    ' CustOrd totals (0) or the JCOrd totals (any other value).
                    recBatchNo = Val(rs.Fields("BatchNo").Value & "")
                    ONum = rs.Fields("Suspended").Value
                    ' The header is deleted before the reversal, so if ProdReverse fails the
                    ' header is already removed while the stock lines may remain.
                    Pbodb.Execute("Delete * from Pbstrans where ID ='" & "CO" & Replace(Trim$(PackSlipNo), "'", "''") & "'")
                    If ProdReverse(ONum) = False Then Throw New Exception("Error-ProdReverse " & errorMessage)
                End If
                rs.Close()
            Else
                ' New orders, and recalls without a pack slip, go through InfoUpdate instead of
                ' the reversal path.
                InfoUpdate()
            End If


            ' Stock lines are posted before the header, and either failure aborts with the PBS
            ' error text.
            If StkUpdate() = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
            If Pbsupdate() = False Then Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)

            ' After posting, a CO header with no stock lines of positive Ord is deleted, so an
            ' order with nothing outstanding leaves no header row.
            sqlStr = "Select * from stktrans where ID ='" & "CO" & Replace(Trim$(PackSlipNo), "'", "''") & "' and Ord>0 "
            Stkrs = Pbodb.CreateDynaset(sqlStr)
            If Stkrs.RecordCount = 0 Then
                Pbodb.Execute("Delete * from Pbstrans where ID ='" & "CO" & Replace(Trim$(PackSlipNo), "'", "''") & "'")
            Else
            End If
            Stkrs.Close()

            Return True

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one Pbstrans row of type "CR" recording the deposit payment. It writes to Pbsdb when
    ''' Activated999 is False and to Pbodb otherwise. The number comes from NextBatchNo(-1): batch
    ''' 1234 gives ID "CR1234", with Trim$ removing the leading space Str adds to positive numbers.
    ''' </summary>
    Private Function UpdateReceipt() As Boolean
        Dim rs As Access.Dao.Recordset = Nothing
        Try

            If Activated999 = False Then
                rs = Pbsdb.OpenRecordset("Pbstrans")
            Else
                rs = Pbodb.OpenRecordset("Pbstrans")
            End If
            rs.Index = "ID"

            If AddNewRec(rs) = False Then Throw New Exception("Error AddnewReceipt " & errorMessage)
            recBatchNo = NextBatchNo(-1)

            rs.Fields("CustCode").Value = Trim$(getO(pbsO, 1, "CustCode"))
            rs.Fields("Billto").Value = Trim$(getO(pbsO, 1, "BillTo"))
            ' Text values are cut to the column's Size with Left$ so an over-long entry cannot
            ' make the write fail.
            If Trim$(getO(pbsO, 1, "DelNme")) > "" Then rs.Fields("Name").Value = Left$(Trim$(getO(pbsO, 1, "DelNme")), rs.Fields("Name").Size)
            rs.Fields("Received").Value = Val(getO(pbsO, 1, "DepositPayment"))
            ' Dates are written as text in dd/MMM/yyyy form.
            rs.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            rs.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            rs.Fields("Pbstime").Value = Now
            rs.Fields("ID").Value = "CR" & Trim$(Str(recBatchNo))
            rs.Fields("TrnType").Value = "CR"
            ' The whole deposit goes to the current bucket, and the 30, 60 and 90 buckets are
            ' zeroed.
            rs.Fields("Apply0").Value = Val(getO(pbsO, 1, "DepositPayment"))
            rs.Fields("Apply30").Value = 0
            rs.Fields("Apply60").Value = 0
            rs.Fields("Apply90").Value = 0
            rs.Fields("BatchNo").Value = recBatchNo

            rs.Fields("PmtMethod").Value = Left$(Trim$(getO(pbsO, 1, "PayMethod")), 1)
            ' Bank details are copied only when the payment method code starts with "8", and each
            ' one only if it is non-empty.
            If Left$(Trim$(getO(pbsO, 1, "PayMethod")), 1) = "8" Then
                If Trim$(getO(pbsO, 1, "Drawer")) > "" Then rs.Fields("Drawer").Value = Left$(Trim$(getO(pbsO, 1, "Drawer")), rs.Fields("Drawer").Size)
                If Trim$(getO(pbsO, 1, "Bank")) > "" Then rs.Fields("Bank").Value = Left$(Trim$(getO(pbsO, 1, "Bank")), rs.Fields("Bank").Size)
                If Trim$(getO(pbsO, 1, "Branch")) > "" Then rs.Fields("Branch").Value = Left$(Trim$(getO(pbsO, 1, "Branch")), rs.Fields("Branch").Size)
                If Trim$(getO(pbsO, 1, "Bankreference")) > "" Then rs.Fields("Reference").Value = Left$(Trim$(getO(pbsO, 1, "Bankreference")), rs.Fields("Reference").Size)
            End If

            rs.Fields("PackSlip").Value = PackSlipNo
            ' When no bank reference was set, the pack slip number serves as the reference.
            If Trim$(rs.Fields("Reference").Value & "") = "" Then rs.Fields("Reference").Value = PackSlipNo
            rs.Fields("EnteredFrom").Value = "POS"
            rs.Fields("Source").Value = "v12"

            ' GLStatus is set to "PBS" only when GLSalesYN is True and NoReceiptIntegration is
            ' False.
            If (Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False) Then rs.Fields("GLStatus").Value = "PBS"

            rs.Fields("Tendered").Value = Val(Tendered)
            rs.Fields("Change").Value = Val(Change)

            rs.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            rs.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            rs.Fields("UserID").Value = Left$(PBSUser, rs.Fields("UserID").Size)
            rs.Fields("Area").Value = CsgnIE

            If UpdateRec(rs) = False Then Throw New Exception("Error UpdateReceipt " & errorMessage)

            Return True

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        Finally
            ' closeRS runs on success and failure alike.
            closeRS(rs)
        End Try
    End Function
    ''' <summary>
    ''' For each stock line, finds the part in Prodset and subtracts Ord and Ord*Price from its
    ''' order totals, then recalculates LocalVal. When CsgnYN is set, the same subtraction is made
    ''' on the area record in CsgnSet. Each stock line is deleted afterwards. For example, Ord 3 at
    ''' Price 12.50 lowers the quantity by 3 and the value by 37.50.
    ''' </summary>
    Private Function ProdReverse(Suspended As Integer) As Boolean
        'to cancel prodution
        Dim rs As Access.Dao.Recordset = Nothing
        Try
            Dim RSQL As String = ""
            If Trim(getO(pbsO, 1, "QuoteNo")) > "" Then RSQL = "SELECT * FROM stktrans " &
                " WHERE ID = 'QT" & Replace(Trim(QuoteNo), "'", "''") & "'" & " Order By UID"
            ' The pack slip check comes second, so when both numbers are present the CO lines are
            ' the ones reversed.
            If Trim(getO(pbsO, 1, "PackSlipNo")) > "" Then RSQL = "SELECT * FROM stktrans" &
                " WHERE ID = 'CO" & Replace(Trim(PackSlipNo), "'", "''") & "'" & " Order By UID"

            rs = Pbodb.OpenRecordset(RSQL)
            If rs.RecordCount > 0 Then
                While rs.EOF = False
                    Prodset.Seek("=", Trim(rs.Fields("Part").Value & ""))
                    If Prodset.NoMatch = False Then
                        If EditRec(Prodset) = False Then Throw New Exception("Error ProdReverse " & errorMessage)
                        If Suspended = 0 Then
                            Prodset("CustOrdQty").Value = Val(Prodset("CustOrdQty").Value & "") - Val(rs.Fields("Ord").Value & "")
                            Prodset("CustOrdVal").Value = Val(Prodset("CustOrdVal").Value & "") - Val(rs.Fields("Ord").Value & "") * Val(rs.Fields("Price").Value & "")
                        Else
                            Prodset("JCOrdQty").Value = Val(Prodset("JCOrdQty").Value & "") - Val(rs.Fields("Ord").Value & "")
                            Prodset("JCOrdVal").Value = Val(Prodset("JCOrdVal").Value & "") - Val(rs.Fields("Ord").Value & "") * Val(rs.Fields("Price").Value & "")
                        End If
                        ' LocalVal is rebuilt from LocalQty times AveCost, so 10 at 4.20 gives
                        ' 42.00.
                        Prodset("LocalVal").Value = (Val(Prodset("LocalQty").Value & "") * Val(Prodset("AveCost").Value & ""))
                        If CsgnYN = True Then

                            ' The area record is keyed by part and CsgnIE. A missing one is
                            ' created with blank totals, which Val reads as 0, so reversing Ord 3
                            ' leaves CustOrdQty at -3.
                            CsgnSet.Seek("=", Trim(rs.Fields("Part").Value & ""), CsgnIE)
                            If CsgnSet.NoMatch = False Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error ProdReverse " & errorMessage)
                            Else
                                If AddNewRec(CsgnSet) = False Then Throw New Exception("Error ProdReverse " & errorMessage)
                                CsgnSet.Fields("Part").Value = Trim(rs.Fields("Part").Value & "")
                                CsgnSet.Fields("Area").Value = CsgnIE
                            End If
                            If Suspended = 0 Then
                                CsgnSet.Fields("CustOrdQty").Value = Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(rs.Fields("Ord").Value & "")
                                CsgnSet.Fields("CustOrdVal").Value = Val(CsgnSet.Fields("CustOrdVal").Value & "") - Val(rs.Fields("Ord").Value & "") * Val(rs.Fields("Price").Value & "")
                            Else
                                CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - Val(rs.Fields("Ord").Value & "")
                                CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - Val(rs.Fields("Ord").Value & "") * Val(rs.Fields("Price").Value & "")
                            End If
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error ProdReverse " & errorMessage)

                        End If

                        ' Prodset's edit stays pending until this point, after the area record has
                        ' been saved.
                        If UpdateRec(Prodset) = False Then Throw New Exception("Error ProdReverse " & errorMessage)

                    End If

                    ' The stock line is deleted even when its part was not found, so unknown parts
                    ' are removed without changing any totals.
                    If DeleteRec(rs) = False Then Throw New Exception("Error ProdReverse " & errorMessage)

                    rs.MoveNext()
                End While
            End If

            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        Finally
            closeRS(rs)
        End Try
    End Function
End Class
