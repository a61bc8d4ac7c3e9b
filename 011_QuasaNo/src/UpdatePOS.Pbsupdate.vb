' Records one point-of-sale document (an invoice, credit, customer order, quote or suspended
' order) as a single new row in the PbsTrans table. It gathers values from the order header held
' in pbsO, the line items in stkO, the customer row found in Custset and class-level totals such
' as SubTotal, SalesTax, Total and InvPaid. It writes them into the new row and commits it. When a
' credit is applied to an earlier invoice, it also moves the amount between the two invoices and
' logs both moves as payment rows. Every failure is turned into an exception, logged, copied into
' errorMessage and returned as False.
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Class UpdatePOS

    Private Function Pbsupdate() As Boolean
        Dim DB As DAO.Recordset = Nothing
        Try
            If QOIType = "I" Or QOIType = "C" Then
                If Activated999 = False Then
                    DB = Pbsdb.OpenRecordset("PbsTrans")
                Else
                    DB = Pbodb.OpenRecordset("PbsTrans")
                End If
            Else
                DB = Pbodb.OpenRecordset("PbsTrans")
            End If
            DB.Index = "ID"

            'open recordset and update fields
            Dim TaxA As Double = 0
            Dim TaxB As Double = 0
            Dim TaxC As Double = 0
            Dim TaxD As Double = 0
            Dim tE As Double = 0
            Dim Taxf As Double = 0
            Dim Taxg As Double = 0
            Dim taxh As Double = 0
            Dim InvoiceTotal As Double
            Dim Prior As Double
            Dim Prepayments As Double
            Dim TheDeposit2 As Double
            Dim TheDeposit As Double
            Dim F As Integer
            Dim TC As String = ""

            ' Recup is the sign multiplier for every stored amount: 1 for normal sales and -1 when
            ' InvType is "C", so credits are saved as negative figures.
            Dim Recup As Integer = 1

            If InvType = "C" Then Recup = -1


            ' Positions Custset on the customer named in the header. The rest of the method reads
            ' that current row for the name, address, terms, tax exemption, ABN and commission
            ' rate, so the exception must stop the method before any of those reads.
            Custset.Seek("=", Trim(getO(pbsO, 1, "CustCode")))
            If Custset.NoMatch = True Then Throw New Exception("Customer Not Found.")
            ' Val turns a missing or non-numeric header value into 0, so absent payment fields
            ' count as zero. Note that InvoiceTotal holds the PrepayApplied value, not the order
            ' total.
            InvoiceTotal = Val(getO(pbsO, 1, "PrepayApplied"))
            Prior = Val(getO(pbsO, 1, "PriorPayments"))
            Prepayments = Val(getO(pbsO, 1, "PrePayments"))
            TheDeposit2 = Val(getO(pbsO, 1, "DepositPayment"))
            TheDeposit = Val(getO(pbsO, 1, "Deposit"))
            Dim PackLabour = Val(getO(pbsO, 1, "PackLabour"))
            Dim POSLabour = Val(getO(pbsO, 1, "POSLabour"))
            Dim LocalTotal = Val(getO(pbsO, 1, "OrderTotal"))

            ' Item rows start at index 1, so entry 0 of stkO is not treated as a line. An empty or
            ' one-element array gives all-zero tax buckets.
            For F = 1 To stkO.Length - 1
                TC = Trim(getO(stkO, F, "TaxCode"))
                ' CDbl throws on a blank or non-numeric Nett, which aborts the whole update
                ' through the Catch block.
                Dim Nett = CDbl(Trim(getO(stkO, F, "Nett")))
                ' The test is a string comparison, so a blank code ("" < "A") or a code such as
                ' "Z" is remapped to bucket G. The eight If tests then add each line's Nett to the
                ' bucket matching its letter.
                If TC < "A" Or TC > "H" Then
                    TC = "G"
                End If
                If TC = "A" Then TaxA += Nett
                If TC = "B" Then TaxB += Nett
                If TC = "C" Then TaxC = TaxC + Nett
                If TC = "D" Then TaxD = TaxD + Nett
                If TC = "E" Then tE = tE + Nett
                If TC = "F" Then Taxf = Taxf + Nett
                If TC = "G" Then Taxg = Taxg + Nett
                If TC = "H" Then taxh = taxh + Nett

            Next


            ' For a tax-exempt customer, the per-line split is discarded and the whole document
            ' Total is booked under bucket F, with every other bucket zeroed.
            If Custset.Fields("GSTExempt").Value = True Then
                Taxf = Val(Total)
                TaxA = 0
                TaxB = 0
                TaxC = 0
                TaxD = 0
                tE = 0
                Taxg = 0
                taxh = 0
            End If


            ' AddNewRec starts a pending new row on DB. All the field assignments below stay
            ' uncommitted until UpdateRec near the end of the method.
            If AddNewRec(DB) = False Then Throw New Exception("Error PBSUpdate " & errorMessage)

            ' Each text value is cut with Left to the column's defined Size, so an overlong input
            ' is truncated rather than rejected by the database.
            DB.Fields("CustCode").Value = Left(Trim(getO(pbsO, 1, "CustCode")), DB.Fields("CustCode").Size)
            If Trim(getO(pbsO, 1, "BillTo")) > "" Then DB.Fields("BillTo").Value = Left(Trim(getO(pbsO, 1, "BillTo")), DB.Fields("BillTo").Size)
            If Trim(getO(pbsO, 1, "Name")) > "" Then DB.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "Name")), DB.Fields("Name").Size)


            ' This runs after the header Name, so a non-blank customer-master name replaces the
            ' name typed on the order.
            If Trim(Custset.Fields("Name").Value & "") > "" Then DB.Fields("Name").Value = Left(Trim(Custset.Fields("Name").Value & ""), DB.Fields("Name").Size)
            If Trim(Custset.Fields("Address1").Value & "") > "" Then DB.Fields("Address1").Value = Left(Trim(Custset.Fields("Address1").Value & ""), DB.Fields("Address1").Size)
            If Trim(Custset.Fields("Address2").Value & "") > "" Then DB.Fields("Address2").Value = Left(Trim(Custset.Fields("Address2").Value & ""), DB.Fields("Address2").Size)
            ' The postcode is appended to the third address line after two spaces, and the
            ' combined text is truncated as a whole. A long Address3 can therefore lose part or
            ' all of the postcode.
            If Trim(Custset.Fields("Address3").Value & "") > "" Then DB.Fields("Address3").Value = Left(Trim(Custset.Fields("Address3").Value & "") & "  " & Trim(Custset.Fields("PCode").Value & ""), DB.Fields("Address3").Size)


            If Trim(getO(pbsO, 1, "DelNme")) > "" Then DB.Fields("DelNme").Value = Left(Trim(getO(pbsO, 1, "DelNme")), DB.Fields("DelNme").Size)
            If Trim(getO(pbsO, 1, "DelAd1")) > "" Then DB.Fields("DelAd1").Value = Left(Trim(getO(pbsO, 1, "DelAd1")), DB.Fields("DelAd1").Size)
            If Trim(getO(pbsO, 1, "DelAd2")) > "" Then DB.Fields("DelAd2").Value = Left(Trim(getO(pbsO, 1, "DelAd2")), DB.Fields("DelAd2").Size)
            If Trim(getO(pbsO, 1, "DelAd3")) > "" Then DB.Fields("DelAd3").Value = Left(Trim(getO(pbsO, 1, "DelAd3")), DB.Fields("DelAd3").Size)
            If Trim(getO(pbsO, 1, "Reference")) > "" Then DB.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "Reference")), DB.Fields("Reference").Size)
            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then DB.Fields("OrderNo").Value = Left(Trim(getO(pbsO, 1, "OrderNo")), DB.Fields("OrderNo").Size)
            If Trim(getO(pbsO, 1, "Ship")) > "" Then DB.Fields("Ship").Value = Left(Trim(getO(pbsO, 1, "Ship")), DB.Fields("Ship").Size)
            DB.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            ' The entry date is used only when EntryDate parses as a date. Otherwise the posting
            ' date is stored instead.
            If IsDate(EntryDate) Then DB.Fields("EntryDate").Value = EntryDateDt.ToString("dd/MMM/yyyy") Else DB.Fields("EntryDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")

            If Trim(Note) > "" Then DB.Fields("Message").Value = Left(Note & "", DB.Fields("Message").Size)
            If Trim(Custset.Fields("Terms").Value & "") > "" Then DB.Fields("Note1").Value = Left(Custset.Fields("Terms").Value & "", DB.Fields("Note1").Size)
            If Trim(Custset.Fields("Terms").Value & "") > "" Then DB.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", DB.Fields("Terms").Size)

            If Trim(getO(pbsO, 1, "BatchID")) > "" Then DB.Fields("BatchID").Value = Left(Trim(getO(pbsO, 1, "BatchID")), DB.Fields("BatchID").Size)
            If Trim(getO(pbsO, 1, "Courier")) > "" Then DB.Fields("Courier").Value = Left(Trim(getO(pbsO, 1, "Courier")), DB.Fields("Courier").Size)
            If Trim(getO(pbsO, 1, "ConNote")) > "" Then DB.Fields("ConNote").Value = Left(Trim(getO(pbsO, 1, "ConNote")), DB.Fields("ConNote").Size)
            If Trim(getO(pbsO, 1, "Cartons")) > "" Then DB.Fields("Cartons").Value = Left(Trim(getO(pbsO, 1, "Cartons")), DB.Fields("Cartons").Size)
            If Trim(getO(pbsO, 1, "Weight")) > "" Then DB.Fields("Weight").Value = Left(Trim(getO(pbsO, 1, "Weight")), DB.Fields("Weight").Size)
            If Trim(getO(pbsO, 1, "InvoicedBy")) > "" Then DB.Fields("InvoicedBy").Value = Left(Trim(getO(pbsO, 1, "InvoicedBy")), DB.Fields("InvoicedBy").Size)
            If Trim(getO(pbsO, 1, "PackedBy")) > "" Then DB.Fields("PackedBy").Value = Left(Trim(getO(pbsO, 1, "PackedBy")), DB.Fields("PackedBy").Size)
            If Trim(getO(pbsO, 1, "CheckedBy")) > "" Then DB.Fields("CheckedBy").Value = Left(Trim(getO(pbsO, 1, "CheckedBy")), DB.Fields("CheckedBy").Size)
            If Custset.Fields("GSTExempt").Value = True Then DB.Fields("TaxNumber").Value = "EXEMPT"
            ' Only the first character of PayMethod is used. Val gives 0 for a letter as well as
            ' for "0", so both cases get their label from getPaymentName. The digits 2 to 6 are
            ' all labelled "Card".
            Paymethod = Val(Left(Trim(getO(pbsO, 1, "PayMethod")), 1))
            If Paymethod = 0 Then
                DB.Fields("RefNote").Value = getPaymentName(Left(Trim(getO(pbsO, 1, "PayMethod")), 1))
            ElseIf Paymethod = 9 Then
                DB.Fields("RefNote").Value = "Account"
            ElseIf Paymethod = 8 Then
                DB.Fields("RefNote").Value = "Cheque"
            ElseIf Paymethod = 1 Then
                DB.Fields("RefNote").Value = "Cash"
            ElseIf Paymethod = 7 Then
                DB.Fields("RefNote").Value = "Direct"
            ElseIf Paymethod > 1 And Paymethod < 7 Then
                DB.Fields("RefNote").Value = "Card"
            End If
            ' This test runs after the payment-method labels, so "COD" or "C.O.D." in the
            ' customer's terms or report code overrides whatever RefNote was set above.
            If InStr(Custset.Fields("Terms").Value & "", "COD") > 0 Or InStr(Custset.Fields("Terms").Value & "", "C.O.D.") > 0 _
                    Or (InStr(Custset.Fields("RptCode").Value & "", "COD") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "C.O.D.") > 0) Then _
                    DB.Fields("RefNote").Value = "COD"

            ' The document type picks the ID prefix and the number column: IE with InvoiceNo for
            ' invoices and credits, CO with PackSlipNo for orders and suspended orders, QT with
            ' QuoteNo for quotes. An unlisted type leaves ID unset.
            If QOIType = "I" Or QOIType = "C" Then
                DB.Fields("ID").Value = "IE" & Trim(InvoiceNo)
                DB.Fields("Invno").Value = InvoiceNo
                DB.Fields("TrnType").Value = "IE"
                EditRec(Businfoset)
                ' The UID of the pending new row is copied to Businfoset.LastUID and committed at
                ' once, before the transaction row itself is saved. A Null UID is stored as 0.
                Businfoset.Fields("LastUID").Value = Val(DB.Fields("UID").Value & "")
                If UpdateRec(Businfoset) = False Then Throw New Exception("Error PBSUpdate " & errorMessage)
            ElseIf QOIType = "O" Then
                DB.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                DB.Fields("PackSlip").Value = PackSlipNo
                DB.Fields("TrnType").Value = "CO"
                DB.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                ' A lay-by weeks setting above 0.01 pushes an order's ship date forward by that
                ' many weeks. For example, LayByWks 4 gives the due date plus 28 days. The IsDate
                ' test on a Date value always passes.
                If Val(Infoset.Fields("LayByWks").Value & "") > 0.01 Then
                    Dim RecDate = DueDateDT
                    If IsDate(RecDate) = True Then RecDate = DateAdd("ww", Val(Infoset.Fields("LayByWks").Value & ""), RecDate) : DB.Fields("ShipDate").Value = RecDate
                End If

            ElseIf QOIType = "Q" Then
                DB.Fields("ID").Value = "QT" & Trim(QuoteNo)
                DB.Fields("PackSlip").Value = QuoteNo
                DB.Fields("TrnType").Value = "QT"
            ElseIf QOIType = "S" Then
                DB.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                DB.Fields("PackSlip").Value = PackSlipNo
                DB.Fields("TrnType").Value = "CO"
                ' A suspended document is stored as an ordinary CO order with the Suspended flag
                ' set.
                DB.Fields("Suspended").Value = True
            End If

            PostingID = DB.Fields("Id").Value

            ' _TransactionID collects the IDs posted in this session. The first ID is always kept.
            ' A later ID is appended after "~" only when it is a CO record that already has
            ' stktrans lines with Ord above 0.
            If _TransactionID = "" Then
                _TransactionID = DB.Fields("Id").Value
            ElseIf Mid(DB.Fields("Id").Value & "", 1, 2) = "CO" Then
                Dim x = "Select * from stktrans where ID = '" & Replace(DB.Fields("Id").Value & "", "'", "''") & "' and Ord>0 "
                Dim DBS = Pbodb.CreateDynaset(x)
                If DBS.RecordCount > 0 Then
                    _TransactionID = _TransactionID & "~" & DB.Fields("Id").Value
                End If
                DBS.Close()
            End If
            Freight = Val(getO(pbsO, 1, "Freight"))
            Dim P8 As Double = Val(Freight)
            Dim TExcST As Double = 0
            ' Freight is split into its ex-tax amount (P8) and its tax (TExcST) unless the
            ' customer is exempt. With the rate at 15 and tax-inclusive prices, freight 115 gives
            ' P8 = 115 / 1.15 = 100 and TExcST = 15. With exclusive prices, freight 100 gives P8 =
            ' 100 and TExcST = 15. CalcSalesTax becomes SalesTax plus that freight tax.
            If Freight <> 0 And Custset.Fields("GSTExempt").Value = False Then
                If Pbsinfoset.Fields("GstIncPrice").Value = True Then
                    P8 = Val(Freight) / ((100 + PrimaryGSTRate) / 100)
                    TExcST = Val(Freight) / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
                    CalcSalesTax = SalesTax + TExcST
                Else

                    P8 = Val(Freight)
                    TExcST = Val(Freight) * PrimaryGSTRate / 100
                    CalcSalesTax = SalesTax + TExcST
                End If
            End If
            ' Orders store their amounts unsigned and work out Paid from the deposit figures.
            ' Every other type stores signed amounts based on InvPaid.
            If QOIType = "O" Then
                DB.Fields("Total").Value = Val(getO(pbsO, 1, "OrderTotal"))
                DB.Fields("SalesTax").Value = Val(SalesTax)
                DB.Fields("GST").Value = Val(SalesTax)
                DB.Fields("Freight").Value = P8
                Dim P As Double
                ' When PrepayApplied is positive, it is taken off the prior payments plus the
                ' deposit paid now. Otherwise Paid is just that sum.
                If InvoiceTotal > 0 Then
                    DB.Fields("Paid").Value = Prior + TheDeposit2 - InvoiceTotal
                Else
                    DB.Fields("Paid").Value = (Prior + TheDeposit2)
                End If
                ' A negative Deposit on an order with a positive value replaces Paid with the part
                ' of the deposit above the order value, never below 0. For example, Deposit -120
                ' with SubTotal 100 and SalesTax 15 gives P = 120 - 115 = 5.
                If (Val(SubTotal) + Val(SalesTax) > 0) And Val(TheDeposit) < 0 Then P = -Val(TheDeposit) - (Val(SubTotal) + Val(SalesTax)) : If P < 0 Then P = 0
                If (Val(SubTotal) + Val(SalesTax) > 0) And Val(TheDeposit) < 0 Then DB.Fields("Paid").Value = P

                ' Unpaid is the header OrderTotal minus the Paid just stored. The & "" makes a
                ' Null Paid read as 0.
                DB.Fields("Unpaid").Value = Val(LocalTotal) - Val(DB.Fields("Paid").Value & "")

            Else

                ' Every amount is multiplied by Recup, so a credit with SubTotal 50 is stored as
                ' -50.
                DB.Fields("Subtotal").Value = Val(SubTotal) * Recup
                DB.Fields("Rounding").Value = Val(getO(pbsO, 1, "Rounding")) * Recup
                DB.Fields("SalesTax").Value = Val(SalesTax) * Recup
                DB.Fields("GST").Value = Val(SalesTax) * Recup
                DB.Fields("Freight").Value = P8 * Recup
                DB.Fields("Total").Value = Val(Total) * Recup
                If Trim(getO(pbsO, 1, "PayMethod")) > "" Then DB.Fields("PmtMethod").Value = Left(Trim(getO(pbsO, 1, "PayMethod")), 1)
                ' Cheque details are recorded only for pay method 8. A non-blank BankReference
                ' overwrites the Reference taken from the header.
                If Left(Trim(getO(pbsO, 1, "PayMethod")), 1) = "8" Then
                    If Trim(getO(pbsO, 1, "Drawer")) > "" Then DB.Fields("Drawer").Value = Left(Trim(getO(pbsO, 1, "Drawer")), DB.Fields("Drawer").Size)
                    If Trim(getO(pbsO, 1, "Bank")) > "" Then DB.Fields("Bank").Value = Left(Trim(getO(pbsO, 1, "Bank")), DB.Fields("Bank").Size)
                    If Trim(getO(pbsO, 1, "Branch")) > "" Then DB.Fields("Branch").Value = Left(Trim(getO(pbsO, 1, "Branch")), DB.Fields("Branch").Size)
                    If Trim(getO(pbsO, 1, "BankReference")) > "" Then DB.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "BankReference")), DB.Fields("Reference").Size)
                End If


                DB.Fields("Received").Value = InvPaid * Recup
                DB.Fields("Paid").Value = InvPaid * Recup
                ' Total is already signed at this point, so for a credit with Total 30 and InvPaid
                ' 0, Unpaid is stored as -30.
                DB.Fields("Unpaid").Value = Val(DB.Fields("Total").Value & "") - (InvPaid * Recup)

            End If
            If Trim(getO(pbsO, 1, "SalesMan")) > "" Then DB.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), DB.Fields("SalesMan").Size)
            DB.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            DB.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            DB.Fields("PayDays").Value = PBS.fnVal(PBS.getO(pbsO, 1, "PayDays"))
            ' A Date compared with Nothing is compared with the minimum date, so Paydate is
            ' written only when PayDateDT has been given a value.
            If PayDateDT > Nothing Then DB.Fields("Paydate").Value = PayDateDT.ToString("dd/MMM/yyyy")

            DB.Fields("Profit").Value = InvProfit * Recup
            DB.Fields("COGS").Value = COGS * Recup
            DB.Fields("NSCOGS").Value = NSCOGS * Recup
            DB.Fields("TaxA").Value = TaxA * Recup
            DB.Fields("TaxB").Value = TaxB * Recup
            DB.Fields("TaxC").Value = TaxC * Recup
            DB.Fields("TaxD").Value = TaxD * Recup
            DB.Fields("TaxE").Value = tE * Recup
            DB.Fields("TaxF").Value = Taxf * Recup
            DB.Fields("TaxG").Value = Taxg * Recup
            DB.Fields("TaxH").Value = taxh * Recup
            If InvoiceTotal > 0 Then DB.Fields("PriorPayments").Value = InvoiceTotal Else DB.Fields("PriorPayments").Value = Prior * Recup
            DB.Fields("Tendered").Value = Val(Tendered) * Recup
            DB.Fields("Change").Value = Val(Change) * Recup
            Dim Progress = (Val(DB.Fields("Total").Value & "") - Val(DB.Fields("Paid").Value & "")) * Recup
            DB.Fields("Batchno").Value = recBatchNo
            ' Labour is stored without tax by dividing by 1 plus the primary rate. With rate 15,
            ' labour of 23 gives 20, which then takes the sign of Recup.
            DB.Fields("Labour").Value = (PackLabour + POSLabour) / ((100 + PrimaryGSTRate) / 100) * Recup
            ' Labour has already been signed, so multiplying it by Recup again restores its
            ' positive size before the result is signed once more. For a sale with SubTotal 100,
            ' Labour 20 and Prepayments 0, Parts is 80. For a credit, the stored Labour is -20,
            ' which becomes 20, so Parts is (100 - 20) * -1 = -80.
            DB.Fields("Parts").Value = (Val(SubTotal) - Val(DB.Fields("Labour").Value & "") * Recup - Prepayments) * Recup

            ' Under the POSPD industry style, the header PrePayments value is stored unchanged.
            ' Every other style reuses the same rule as PriorPayments.
            If UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) <> "POSPD" Then
                If InvoiceTotal > 0 Then DB.Fields("Prepayments").Value = InvoiceTotal Else DB.Fields("Prepayments").Value = Prior * Recup
            Else
                DB.Fields("Prepayments").Value = Prepayments
            End If


            DB.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            DB.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            DB.Fields("Items").Value = Items
            If Trim(getO(pbsO, 1, "GLCode")) > "" Then DB.Fields("GLCode").Value = Trim(getO(pbsO, 1, "GLCode"))
            If Trim(getO(pbsO, 1, "CurrentDept")) > "" Then DB.Fields("DeptCode").Value = Trim(getO(pbsO, 1, "CurrentDept"))
            DB.Fields("Pbstime").Value = Now()
            If CsgnIE > "" Then DB.Fields("Area").Value = CsgnIE
            If PBSUser > "" Then DB.Fields("UserID").Value = Left(PBSUser & "", DB.Fields("UserId").Size)
            If Trim(getO(pbsO, 1, "COUserID")) > "" Then DB.Fields("OrderUserID").Value = Left(Trim(getO(pbsO, 1, "COUserID")), DB.Fields("OrderUserID").Size)
            If Pbsinfoset.Fields("GLSalesYN").Value = True Then DB.Fields("GLStatus").Value = "PBS"
            DB.Fields("EnteredFrom").Value = "POS"
            DB.Fields("Source").Value = "v12"
            If Trim(Custset.Fields("ABN").Value & "") > "" Then DB.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", DB.Fields("ABN").Size))
            ' The shift number stored is one more than the value currently in Infoset.
            DB.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If Recup = -1 Then DB.Fields("Status").Value = "C"
            DB.Fields("CommRate").Value = Val(Custset.Fields("Commrate").Value & "")
            ' A non-blank AuthCode replaces the salesman written earlier, because this assignment
            ' comes later.
            If Trim(getO(pbsO, 1, "AuthCode")) > "" Then DB.Fields("SalesMan").Value = Trim(getO(pbsO, 1, "AuthCode"))

            ' Commits the new row. Everything below works on other records and relies on this row
            ' already being saved.
            If UpdateRec(DB) = False Then Throw New Exception("Error PBSUpdate " & errorMessage)


            ' A credit that names an invoice to apply to is offset against that invoice, which
            ' must belong to the same customer. The lookup uses doubled quotes in the SQL text,
            ' and Activated999 picks the PBO or PBS prefix.
            If InvType = "C" And ApplyInvoiceNo > "" Then
                Dim InvoiceFound As Boolean = False
                Dim InvoiceFoundIE As Boolean = False

                Dim X As String
                If Activated999 = True Then
                    X = "Select * from PBO.Pbstrans where ID='IE" & Replace(Trim(ApplyInvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                Else
                    X = "Select * from PBS.Pbstrans where ID='IE" & Replace(Trim(ApplyInvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                End If
                X = setDBOpenString(X, dbLocation)
                Dim DBX As DAO.Recordset = Pbsdb.OpenRecordset(X)
                If DBX.RecordCount > 0 Then
                    DBX.MoveFirst()
                    If EditRec(DBX) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
                    ' The original invoice gains the credit amount as paid. With Total 30, an
                    ' invoice showing Unpaid 100 drops to 70. A payment row for +30 records the
                    ' move.
                    DBX.Fields("Paid").Value = Val(DBX.Fields("Paid").Value & "") + Val(Total)
                    DBX.Fields("Unpaid").Value = Val(DBX.Fields("Unpaid").Value & "") - Val(Total)
                    DBX.Fields("Disputed").Value = "C"

                    If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                    InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    InvPmtSet.Fields("ApplyDate").Value = DBX.Fields("DueDate").Value & ""
                    InvPmtSet.Fields("CustSupp").Value = Trim(getO(pbsO, 1, "BillTo"))
                    InvPmtSet.Fields("Reference").Value = "CR" & Trim(InvoiceNo)
                    InvPmtSet.Fields("Amount").Value = Val(Total)
                    InvPmtSet.Fields("ChequeNo").Value = "APPLY"
                    InvPmtSet.Fields("Invno").Value = Trim(DBX.Fields("Invno").Value & "")
                    InvPmtSet.Fields("Batch").Value = recBatchNo
                    If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)

                    If UpdateRec(DBX) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                    InvoiceFound = True
                End If
                DBX.Close()
                If InvoiceFound = True Then
                    If Activated999 = True Then
                        X = "Select * from PBO.Pbstrans where ID='IE" & Replace(Trim(InvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                    Else
                        X = "Select * from PBS.Pbstrans where ID='IE" & Replace(Trim(InvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                    End If
                    X = setDBOpenString(X, dbLocation)
                    DBX = Pbsdb.OpenRecordset(X)
                    If DBX.RecordCount > 0 Then
                        DBX.MoveFirst()
                        If EditRec(DBX) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
                        ' The credit's balance moves the opposite way by the same amount. Its
                        ' stored Unpaid of -30 becomes 0, and a matching -30 payment row keeps the
                        ' two entries in balance.
                        DBX.Fields("Paid").Value = Val(DBX.Fields("Paid").Value & "") - Val(Total)
                        DBX.Fields("Unpaid").Value = Val(DBX.Fields("Unpaid").Value & "") + Val(Total)
                        DBX.Fields("Disputed").Value = "C"

                        If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                        InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        InvPmtSet.Fields("ApplyDate").Value = DBX.Fields("DueDate").Value & ""
                        InvPmtSet.Fields("CustSupp").Value = Trim(getO(pbsO, 1, "BillTo"))
                        InvPmtSet.Fields("Reference").Value = "CR" & Trim(InvoiceNo)
                        InvPmtSet.Fields("Amount").Value = Val(Total) * -1
                        InvPmtSet.Fields("ChequeNo").Value = "APPLY"
                        InvPmtSet.Fields("Invno").Value = Trim(DBX.Fields("Invno").Value & "")
                        InvPmtSet.Fields("Batch").Value = recBatchNo
                        If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)

                        If UpdateRec(DBX) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                        InvoiceFoundIE = True
                    End If
                    DBX.Close()
                End If
            End If

            DB.Close()
            Pbsupdate = True
        Catch ex As Exception
            ' The Catch block logs the failure, leaves the message in errorMessage for the caller,
            ' releases DB through closeRS and reports False.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            closeRS(DB)
            Pbsupdate = False
        End Try
    End Function

End Class
