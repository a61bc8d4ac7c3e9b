' Writes the invoice header row in Pbstrans for the current document. It loads the customer
' record, sums profit and counts lines in TrnList, and splits the line Nett values into tax
' buckets A to H. It then inserts a row under an ID built from the invoice type and number, unless
' recalling, and fills that row with one Update built from pbsO, the customer fields and
' class-level totals. Amounts are negated for credits through PosNeg. When a credit is applied to
' an invoice, the amount is also moved between the two Pbstrans rows and recorded in InvPmt.
Partial Friend Class UpdateWorkShop

    Private Function PbsUpdateSQL() As Boolean
        Try
            Dim Taxa, TaxB, TaxC, TaxD, TaxE, TaxF, TaxG, TaxH As Double
            Dim SQ, itms, sl As String
            Dim CustomerDS As New DataSet
            ' Every later read of Phone, Terms, Fax, GLCode, ID, RptCode and ABN uses row 0, so an
            ' unknown customer code stops the method here, before anything is written.
            CustomerDS = PBS.getD("select CustCode,BillTo,Phone,Fax,GLCode,ID,RptCode,Terms,ABN from Customer where CustCode='" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "'", dbLocation)
            If CustomerDS.Tables(0).Rows.Count = 0 Then Throw New Exception("Customer " & Trim(PBS.getO(pbsO, 1, "CustCode")) & " not Found...")
            ' Profit and line count come from the TrnList rows stored under trnID, not from stkO.
            ' isnull makes a line with no profit count as 0 in the sum.
            s = "Select sum(isnull(trnlist.profit,0)) from TrnList where ID = '" & trnID & "'"
            InvProfit = Val(PBS.getD(s, dbLocation).Tables(0).Rows(0).Item(0))
            s = "Select count(Lne) from TrnList where ID = '" & trnID & "'"
            Items = Val(PBS.getD(s, dbLocation).Tables(0).Rows(0).Item(0))
            Taxa = 0
            TaxB = 0
            TaxC = 0
            TaxD = 0
            TaxE = 0
            TaxF = 0
            TaxG = 0
            TaxH = 0
            Dim PosNeg As Integer = 1
            ' Every money amount written to the header is multiplied by PosNeg, so a credit with
            ' Total 50 is stored with Total -50.
            If InvType = "C" Then PosNeg = -1
            Dim ThisNett As Double
            ' Starts at 1, so entry 0 of stkO is skipped, as in StkUpdateDAO. CDbl throws on a
            ' non-numeric Nett, which ends in the Catch.
            For Ln As Integer = 1 To stkO.Length - 1
                SQ = Trim(PBS.getO(stkO, Ln, "TaxCode"))
                ThisNett = CDbl(Trim(PBS.getO(stkO, Ln, "Nett")))
                ' The range test is a string comparison. A blank code sorts before "A" and a code
                ' such as "L" sorts after "H", so both are counted in bucket G.
                If SQ < "A" Or SQ > "H" Then SQ = "G"
                If SQ = "A" Then Taxa += ThisNett
                If SQ = "B" Then TaxB += ThisNett
                If SQ = "C" Then TaxC += ThisNett
                If SQ = "D" Then TaxD += ThisNett
                If SQ = "E" Then TaxE += ThisNett
                If SQ = "F" Then TaxF += ThisNett
                If SQ = "G" Then TaxG += ThisNett
                If SQ = "H" Then TaxH += ThisNett
            Next
            ' For an EXEMPT customer the whole invoice Total goes to bucket F and the line split
            ' above is discarded.
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then
                TaxF = Val(Total)
                Taxa = 0
                TaxB = 0
                TaxC = 0
                TaxD = 0
                TaxE = 0
                TaxG = 0
                TaxH = 0
            End If
            'New Invoice =======================================
            Dim tid As String
            tid = ""
            If InvType = "I" Or InvType = "C" Then tid = "IE" & Trim(InvoiceNo)
            If InvType = "T" Then tid = "TI" & Trim(InvoiceNo)
            If InvType = "X" Then tid = "CG" & Trim(InvoiceNo)
            _TransactionID = tid
            ' With Recall = "R" no row is inserted, so the Update below must find an existing row.
            ' Otherwise a row holding only the ID is inserted first, to give the Update a target.
            If Recall = "R" Then
            Else
                s = "Insert into Pbstrans (ID) Values ('" & tid & "')"
                If writeD(s) = False Then Throw New Exception("Pbstrans Update:" & PBS.errorMessage)
            End If
            itms = ""
            itms = "Update Pbstrans Set "
            sl = ""
            sl = sl & " CustCode =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "CustCode"))
            sl = sl & ",BillTo =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "BillTo"))
            sl = sl & ",Name =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "Name"))
            sl = sl & ",Address1 =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "Address1"))
            sl = sl & ",Address2 =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "Address2"))
            sl = sl & ",Address3 =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "Address3"))
            sl = sl & ",DelNme =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "DelNme"))
            sl = sl & ",DelAd1 =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "DelAd1"))
            sl = sl & ",DelAd2 =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "DelAd2"))
            sl = sl & ",DelAd3 =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "DelAd3"))
            sl = sl & ",PackSlip =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "PackSlip"))
            ' Only the first 10 characters of TaxNumber are stored.
            sl = sl & ",TaxNumber =" & PBS.sqlDlm(Mid(PBS.getO(pbsO, 1, "TaxNumber"), 1, 10))
            sl = sl & ",SalesMan =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "SalesMan"))
            sl = sl & ",DueDate =" & PBS.sqlDlm(DueDateDT.ToString(PBS.dateFormat))
            sl = sl & ",Courier =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "Courier"))
            sl = sl & ",ConNote =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "ConNote"))
            sl = sl & ",Cartons =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "Cartons"))
            sl = sl & ",OrderNo =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "OrderNo"))
            sl = sl & ",Weight =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "Weight"))
            ' BatchID is written only when one is supplied, so a recalled row keeps its existing
            ' value.
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then
                sl = sl & ",BatchID =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "BatchID"))
            End If
            ' When EnforceInvoiceSalesperson is on, Reference holds the salesperson code instead
            ' of the typed reference.
            If PbsinfoDS.Tables(0).Rows(0).Item("EnforceInvoiceSalesperson") = True Then
                sl = sl & ",Reference =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "SalesMan")) 'UPD
            Else
                sl = sl & ",Reference =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "Reference")) 'UPD
            End If
            ' Ship holds the first 20 characters of the customer's phone, and Note1 holds the
            ' customer's terms.
            sl = sl & ",Ship =" & PBS.sqlDlm(Mid(CustomerDS.Tables(0).Rows(0).Item("Phone") & "", 1, 20))
            sl = sl & ",Message =" & PBS.sqlDlm(Note)
            sl = sl & ",Note1 =" & PBS.sqlDlm(CustomerDS.Tables(0).Rows(0).Item("Terms") & "")
            sl = sl & ",InvNo ='" & Trim(InvoiceNo) & "'"
            If InvType = "I" Or InvType = "C" Then sl = sl & ",TrnType ='IE'"
            If InvType = "T" Then sl = sl & ",TrnType ='TI'"
            ' A T document for a customer with a GLCode is also flagged Internal.
            If InvType = "T" And Trim(CustomerDS.Tables(0).Rows(0).Item("GLCode") & "") > "" Then sl = sl & ",Internal = 1"
            If InvType = "X" Then sl = sl & ",TrnType ='CG'"
            ' SalesTax is a class-level value, so zeroing it for EXEMPT customers affects both
            ' SalesTax and GST here and any later reader.
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then SalesTax = 0
            sl = sl & ",SubTotal=" & Val(SubTotal) * PosNeg
            sl = sl & ",SalesTax=" & Val(SalesTax) * PosNeg 'Tax extension
            sl = sl & ",GST=" & Val(SalesTax) * PosNeg 'UPD
            sl = sl & ",Freight=" & Val(Freight) * PosNeg
            ' InvLabour comes from StkUpdateDAO. For example, SubTotal 200 and InvLabour 50 store
            ' Parts 150, with Labour increased by 50.
            sl = sl & ",Labour=" & (Val(Labour) + InvLabour) * PosNeg 'Wrkshop Update
            sl = sl & ",Parts=" & (Val(SubTotal) - InvLabour) * PosNeg 'Wrkshop Update
            sl = sl & ",GLCode='" & Replace(Trim(PBS.getO(pbsO, 1, "GLCode")), "'", "''") & "'"
            sl = sl & ",DeptCode='" & Replace(Trim(PBS.getO(pbsO, 1, "CurrentDept")), "'", "''") & "'"
            sl = sl & ",Total=" & Val(Total) * PosNeg
            sl = sl & ",Paid=" & InvPaid * PosNeg
            sl = sl & ",Received =" & InvPaid * PosNeg
            ' Unpaid is the signed Total less the signed payment. A credit of 100 with nothing
            ' paid stores -100.
            sl = sl & ",Unpaid=" & Val(Total) * PosNeg - InvPaid * PosNeg
            sl = sl & ",Date='" & PBSDateDT.ToString(PBS.dateFormat) & "'"
            sl = sl & ",Profit=" & InvProfit * PosNeg 'Wrkshop Update
            sl = sl & ",COGS=" & COGS * PosNeg
            sl = sl & ",NSCOGS=" & NSCOGS * PosNeg
            sl = sl & ",RetailTax=" & RetailTax * PosNeg
            'Use Entry date
            'Check if EntryDateDT is valid and not empty
            If IsDate(EntryDateDT) Then
                sl = sl & ",EntryDate='" & EntryDateDT.ToString(PBS.dateFormat) & "'"
            Else
                sl = sl & ",EntryDate='" & PBSDateDT.ToString(PBS.dateFormat) & "'"
            End If
            sl = sl & ",COReference =" & PBS.sqlDlm(COReference)
            sl = sl & ",TaxA = " & Taxa * PosNeg   'Coll tax 
            sl = sl & ",TaxB = " & TaxB * PosNeg   'Coll tax 
            sl = sl & ",TaxC = " & TaxC * PosNeg   'Coll tax 
            sl = sl & ",TaxD = " & TaxD * PosNeg   'Coll tax 
            sl = sl & ",TaxE = " & TaxE * PosNeg   'Coll tax 
            sl = sl & ",TaxF = " & TaxF * PosNeg   'Coll tax 
            sl = sl & ",TaxG = " & TaxG * PosNeg   'Coll tax 
            sl = sl & ",TaxH = " & TaxH * PosNeg
            sl = sl & ",Status = '" & InvType & "'"
            ' Any method outside 1 to 9 is treated as 9, which is the account case that adds no
            ' Disputed or LastPaid.
            If Paymethod < 1 Or Paymethod > 9 Then Paymethod = 9
            ' Method 8 adds the cheque's drawer, bank, branch and bank reference.
            If Paymethod = 8 Then
                sl = sl & ",Drawer = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "Drawer"))
                sl = sl & ",Bank = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "Bank"))
                sl = sl & ",Branch = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "Branch"))
                sl = sl & ",Reference =" & PBS.sqlDlm(PBS.getO(pbsO, 1, "BankReference"))
            End If
            If Paymethod <> 9 Then
                sl = sl & ",Disputed ='I'"
                sl = sl & ",LastPaid='" & PBSDateDT.ToString(PBS.dateFormat) & "'"
            End If
            If AllowCashDisc = 0 Then sl = sl & ",Disputed ='N'"
            sl = sl & ",Arrival ='" & Replace(Mid(Trim(CustomerDS.Tables(0).Rows(0).Item("Fax") & ""), 1, 10), "'", "''") & "'"
            sl = sl & ",JobStatus ='" & Trim(CustomerDS.Tables(0).Rows(0).Item("ID") & "") & "'"
            ' RefNote follows the method: 1 is Cash, 2 to 6 are Card, 7 is Direct, 8 is Cheque and
            ' 9 is Account. COD text in the customer's Terms or Fax adds a COD RefNote as well.
            If Paymethod = 9 Then sl = sl & ",RefNote ='Account'"
            If Paymethod = 8 Then sl = sl & ",RefNote ='Cheque'"
            If Paymethod = 1 Then sl = sl & ",RefNote ='Cash'"
            If Paymethod = 7 Then sl = sl & ",RefNote ='Direct'"
            If Paymethod > 1 And Paymethod < 7 Then sl = sl & ",RefNote ='Card'"
            If InStr(Trim(CustomerDS.Tables(0).Rows(0).Item("Terms") & ""), "COD") > 0 Or
            InStr(Trim(CustomerDS.Tables(0).Rows(0).Item("Fax") & ""), "C.O.D.") > 0 Or
            InStr(Trim(CustomerDS.Tables(0).Rows(0).Item("Fax") & ""), "COD") > 0 Or
            InStr(Trim(CustomerDS.Tables(0).Rows(0).Item("Fax") & ""), "C.O.D.") > 0 Then sl = sl & ",RefNote ='COD'"
            sl = sl & ",PmtMethod =" & Paymethod
            sl = sl & ",Tendered =" & Tendered * PosNeg
            ' Change is bracketed because it is a reserved word in T-SQL.
            sl = sl & ",[Change] =" & Change * PosNeg
            sl = sl & ",Rounding =" & RoundingAmount * PosNeg
            sl = sl & ",CashDiscRate =" & PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))
            sl = sl & ",CashDiscAmount =" & PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount"))
            sl = sl & ",CommRate =" & PBS.fnVal(PBS.getO(pbsO, 1, "CommRate"))
            sl = sl & ",CommAmount =" & PBS.fnVal(PBS.getO(pbsO, 1, "CommAmount"))
            sl = sl & ",PayDays =" & PBS.fnVal(PBS.getO(pbsO, 1, "PayDays"))
            If IsDate(PayDateDT) Then sl = sl & ",PayDate='" & PayDateDT.ToString(PBS.dateFormat) & "'"
            ' Period and Year come from the current InfoDS settings row, not from the invoice
            ' date.
            sl = sl & ",[Period]=" & Val(InfoDS.Tables(0).Rows(0).Item("PeriodNo") & "")
            sl = sl & ",[Year]=" & Val(InfoDS.Tables(0).Rows(0).Item("YearNo") & "")
            sl = sl & ",InvoicedBy = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "InvoicedBy"))
            sl = sl & ",PackedBy = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "PackedBy"))
            sl = sl & ",CheckedBy = " & PBS.sqlDlm(PBS.getO(pbsO, 1, "CheckedBy"))
            'Wrkshop Update
            sl = sl & ",Items =" & Items
            'Wrkshop Update
            sl = sl & ",PbsTime = GETDATE()"
            ' Source is set only when trnSource is non-empty.
            If trnSource > "" Then sl = sl & ",Source =  'v12'"
            ' The notes are added only when both the rate and the amount are above 0. The format
            ' shows at least one whole digit and two decimals, so 12.3 appears as $12.30.
            If PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate")) > 0 And PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")) > 0 Then
                Dim cr As String = "A " & Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) & "% discount of " & Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " "
                cr = cr & "applies if paid by " & PBS.getO(pbsO, 1, "PayDate") & "."
                sl = sl & ",Note4='" & Replace(cr, "'", "''") & "'"
                sl = sl & ",Note3='" & Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) & "% disc-" & Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " Due " & Replace(PBS.getO(pbsO, 1, "PayDate"), "'", "''") & "'"
            End If
            ' For transfers, for the PX industry style and for CutYn customers with a report code,
            ' further Area values are added below.
            sl = sl & ",Area='" & Trim(CsgnList) & "'"
            If InvType = "X" Then
                sl = sl & ",Area='" & CsgnFrom
                sl = sl & ",ToArea='" & Trim(CsgnList)
                ' For transfers, a pair of areas reported as transit also adds ToArea TRNST.
                If isTransitAreaSQL(CsgnFrom, CsgnList) = True Then
                    sl = sl & ",TOArea='TRNST'"
                End If
            End If
            If UCase(PbsinfoDS.Tables(0).Rows(0).Item("IndustryStyle") & "") = "PX" Then
                sl = sl & ",Area='" & CsgnWH
            End If
            If (InfoDS.Tables(0).Rows(0).Item("CutYn") = True) And (Trim(CustomerDS.Tables(0).Rows(0).Item("RptCode") & "") > "") Then
                sl = sl & ",Area='" & Trim(CustomerDS.Tables(0).Rows(0).Item("RptCode") & "") & "'"
            End If
            'INV116.1
            sl = sl & ",Terms=" & PBS.sqlDlm(CustomerDS.Tables(0).Rows(0).Item("Terms") & "")
            sl = sl & ",UserID=" & PBS.sqlDlm(PBSUser)
            sl = sl & ",OrderUserID=" & PBS.sqlDlm(PBS.getO(pbsO, 1, "COUserID"))
            ' GLStatus is marked only when the GLSalesYN setting is on.
            If PbsinfoDS.Tables(0).Rows(0).Item("GLSalesYN") = True Then sl = sl & ",GLStatus='PBS'"
            sl = sl & ",EnteredFrom='IE'"
            sl = sl & ",BatchNo=" & recBatchNo
            sl = sl & ",ABN=" & PBS.sqlDlm(CustomerDS.Tables(0).Rows(0).Item("ABN") & "")
            ' A non-blank AuthCode adds its trimmed value as SalesMan.
            If Trim(PBS.getO(pbsO, 1, "AuthCode")) > "" Then sl = sl & ",SalesMan='" & Replace(Trim(PBS.getO(pbsO, 1, "AuthCode")), "'", "''") & "'"
            sl = PBS.fieldDlm(sl)
            ' ShiftNo is appended after PBS.fieldDlm, so that call never sees the subquery. It
            ' stores one more than info's Shiftno, and 1 when that value is null.
            sl = sl & ",ShiftNo = ISNULL((Select Shiftno From info),0) + 1"
            itms = itms & sl & " where ID ='" & tid & "'"
            If writeD(itms) = False Then Throw New Exception("Pbstrans Update:" & PBS.errorMessage)
            ' Applies a credit to an earlier invoice. The invoice row must be IE plus
            ' ApplyInvoiceNo and belong to the same customer, or nothing is moved to it.
            If InvType = "C" And ApplyInvoiceNo > "" Then
                Dim IncDS As New DataSet
                IncDS = PBS.getD("Select ID, DueDate, InvNo from Pbstrans where ID='IE" & Replace(Trim(ApplyInvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "'", dbLocation)
                Dim IExistsDS As DataSet
                If IncDS.Tables(0).Rows.Count > 0 Then
                    itms = "Update Pbstrans Set"
                    sl = ""
                    ' Total is added here without PosNeg. A credit of 40 against an invoice with
                    ' Unpaid 100 leaves that invoice with Unpaid 60.
                    sl = sl & " Paid = Paid + " & Val(Total)
                    sl = sl & ",UnPaid = UnPaid - " & Val(Total)
                    sl = sl & ",TrnDate ='" & DueDateDT.ToString(PBS.dateFormat) & "'"
                    itms = itms & sl & " where ID='IE" & Replace(Trim(ApplyInvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                    If writeD(itms) = False Then Throw New Exception("Pbstrans Update:" & PBS.errorMessage)
                    'InvPmt
                    c = "Insert Into InvPmt"
                    ' The InvPmt row records the application: ChequeNo is APPLY, Reference is CR
                    ' plus the credit number, and ApplyDate is the invoice's due date.
                    c = c & " (TrnDate,ApplyDate,CustSupp,Reference,Amount,ChequeNo,InvNo,Batch) Values ("
                    c = c & "'" & DueDateDT.ToString(PBS.dateFormat) & "'"
                    c = c & ",'" & CDate(IncDS.Tables(0).Rows(0).Item("DueDate")).ToString(PBS.dateFormat) & "'"
                    c = c & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "BillTo")), "'", "''") & "'"
                    c = c & ",'CR" & Trim(InvoiceNo) & "'"
                    c = c & "," & Val(Total) & ""
                    c = c & ",'APPLY'"
                    c = c & ",'" & Replace(Trim(IncDS.Tables(0).Rows(0).Item("InvNo") & ""), "'", "''") & "'"
                    c = c & "," & recBatchNo
                    c = c & ")"
                    If writeD(c) = False Then Throw New Exception("Pbstrans Update:" & PBS.errorMessage)
                End If
                ' The credit's own row also uses the IE prefix. Its header stored Paid 0 and
                ' Unpaid -40 for a credit of 40, and this step changes them to Paid -40 and Unpaid
                ' 0.
                IExistsDS = New DataSet
                IExistsDS = PBS.getD("Select ID, DueDate, InvNo from Pbstrans where ID='IE" & Trim(InvoiceNo) & "' and CustCode ='" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "'", dbLocation)
                If IExistsDS.Tables(0).Rows.Count > 0 Then
                    c = "Update Pbstrans Set"
                    c = c & " Paid = Paid - " & Val(Total)
                    c = c & ",UnPaid = UnPaid + " & Val(Total)
                    c = c & ",TrnDate ='" & DueDateDT.ToString(PBS.dateFormat) & "'"
                    c = c & " where ID='IE" & Trim(InvoiceNo) & "' and CustCode ='" & Replace(Trim(PBS.getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                    If writeD(c) = False Then Throw New Exception("Pbstrans Update:" & PBS.errorMessage)
                    'InvPmt
                    c = "Insert Into InvPmt"
                    c = c & " (TrnDate,ApplyDate,CustSupp,Reference,Amount,ChequeNo,InvNo,Batch) Values ("
                    c = c & "'" & DueDateDT.ToString(PBS.dateFormat) & "'"
                    c = c & ",'" & CDate(IExistsDS.Tables(0).Rows(0).Item("DueDate")).ToString(PBS.dateFormat) & "'"
                    c = c & ",'" & Replace(Trim(PBS.getO(pbsO, 1, "BillTo")), "'", "''") & "'"
                    c = c & ",'CR" & Trim(InvoiceNo) & "'"
                    ' The matching InvPmt amount is negative, so the two application rows net to
                    ' zero.
                    c = c & "," & -Val(Total) & ""
                    c = c & ",'APPLY'"
                    c = c & ",'" & Replace(Trim(IExistsDS.Tables(0).Rows(0).Item("InvNo") & ""), "'", "''") & "'"
                    c = c & "," & recBatchNo
                    c = c & ")"
                    If writeD(c) = False Then Throw New Exception("Pbstrans Update:" & PBS.errorMessage)
                End If
                ' lastuid is set to the highest Pbstrans uid present after all the writes above.
                s = "update businfo set lastuid=(Select top 1 uid from pbstrans order by uid desc)"
                If writeD(s) = False Then Throw New Exception("Pbstrans Update:" & PBS.errorMessage)
            End If
            Return True
        Catch ex As Exception
            ' Statements that already ran are not undone. The caller gets False and reads the text
            ' from PBS.errorMessage.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
