Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop

Partial Friend Class UpdatePOS
    ''' <summary>
    ''' Callers must check the Boolean result, because exceptions never leave this method. It reads
    ''' Custset, Infoset, Pbsinfoset and Businfoset, and it expects pbsO and stkO to be loaded
    ''' before it is called.
    ''' </summary>
    Private Function Pbsupdate() As Boolean
        ' Declared outside the Try so that the Catch block can close the recordset when a later
        ' step fails.
        Dim Pbsset As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try

            Dim SalesTaxA, SalesTaxB, SalesTaxC, SalesTaxD, SalesTaxE As Double
            Dim SalesTaxF, SalesTaxG, SalesTaxH As Double
            Dim Prepaid As Double
            Dim PriorPayments As Double
            Dim DepositPayment As Double
            Dim PBSTotal As Double
            Dim Prepayments As Double
            Dim Deposit As Double
            Dim PackLabour, POSLabour As Double
            Dim Nett As Double
            Dim i As Integer

            ' Invoices and credits go to Pbsdb unless Activated999 is set. Every other document
            ' type is written to Pbodb.
            If QOIType = "I" Or QOIType = "C" Then
                If Not Activated999 Then
                    Pbsset = Me.Pbsdb.OpenRecordset("PbsTrans")
                Else
                    Pbsset = Me.Pbodb.OpenRecordset("PbsTrans")
                End If
            Else
                Pbsset = Me.Pbodb.OpenRecordset("PbsTrans")
            End If
            Pbsset.Index = "ID"

            SalesTaxA = 0
            SalesTaxB = 0
            SalesTaxC = 0
            SalesTaxD = 0
            SalesTaxE = 0
            SalesTaxF = 0
            SalesTaxG = 0
            SalesTaxH = 0
            ' Sign multiplies the money fields below so that a credit (InvType "C") is stored as
            ' negative amounts. For example, a credit with Total 110 stores -110.
            Dim Sign As Integer = 1
            If InvType = "C" Then
                Sign = -1
            End If
            ' Seek positions Custset on the customer row that later steps read for name, address,
            ' terms, ABN and exemption. If NoMatch is set, the method stops before any row is
            ' added.
            Custset.Seek("=", Trim(PBS.getO(pbsO, 1, "CustCode")))
            If Custset.NoMatch Then
                Throw New Exception("Customer Not Found.")
            End If
            ' Val returns 0 for blank or non-numeric text, so missing header values count as zero.
            Prepaid = Val(PBS.getO(pbsO, 1, "PrepayApplied"))
            PriorPayments = Val(PBS.getO(pbsO, 1, "PriorPayments"))
            Prepayments = Val(PBS.getO(pbsO, 1, "PrePayments"))
            DepositPayment = Val(PBS.getO(pbsO, 1, "DepositPayment"))
            Deposit = Val(PBS.getO(pbsO, 1, "Deposit"))
            PackLabour = Val(PBS.getO(pbsO, 1, "PackLabour"))
            POSLabour = Val(PBS.getO(pbsO, 1, "POSLabour"))
            PBSTotal = Val(PBS.getO(pbsO, 1, "OrderTotal"))
            ' The loop starts at index 1, so it sums rows 1 to Length-1 and never reads index 0 of
            ' stkO.
            For i = 1 To stkO.Length - 1
                Dim Taxcode As String = Trim(PBS.getO(stkO, i, "TaxCode"))
                ' The trimmed text is converted to Double implicitly. Unlike Val, this conversion
                ' raises an exception on blank or non-numeric text, and the method then returns
                ' False through the Catch.
                Nett = Trim(PBS.getO(stkO, i, "Nett"))
                ' Blank codes and codes outside A to H are counted in bucket G. For example, lines
                ' coded A 50, blank 20 and Z 5 give TaxA 50 and TaxG 25.
                If Taxcode < "A" Or Taxcode > "H" Then Taxcode = "G"
                If Taxcode = "A" Then SalesTaxA = SalesTaxA + Nett
                If Taxcode = "B" Then SalesTaxB = SalesTaxB + Nett
                If Taxcode = "C" Then SalesTaxC = SalesTaxC + Nett
                If Taxcode = "D" Then SalesTaxD = SalesTaxD + Nett
                If Taxcode = "E" Then SalesTaxE = SalesTaxE + Nett
                If Taxcode = "F" Then SalesTaxF = SalesTaxF + Nett
                If Taxcode = "G" Then SalesTaxG = SalesTaxG + Nett
                If Taxcode = "H" Then SalesTaxH = SalesTaxH + Nett
            Next
            ' For a GST-exempt customer, the line sums are discarded and the whole document Total
            ' goes into bucket F. All other buckets are cleared.
            If Custset.Fields("GSTExempt").Value = True Then
                SalesTaxF = Val(Total)
                SalesTaxA = 0
                SalesTaxB = 0
                SalesTaxC = 0
                SalesTaxD = 0
                SalesTaxE = 0
                SalesTaxG = 0
                SalesTaxH = 0
            End If
            ' Starts a new row. Everything up to UpdateRec fills in its fields.
            If AddNewRec(Pbsset) = False Then
                Throw New Exception("Error PBSUpdate " & PBS.errorMessage)
            End If
            ' Text fields are cut with Left to the column's Size, so long input is truncated
            ' rather than rejected.
            Pbsset.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), Pbsset.Fields("CustCode").Size)
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then Pbsset.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "BillTo")), Pbsset.Fields("BillTo").Size)

            ' The document's own name is written first and is then replaced by the customer master
            ' name when that is not blank, so the master name takes precedence.
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then Pbsset.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), Pbsset.Fields("Name").Size)
            If Trim(Custset.Fields("Name").Value & "") > "" Then Pbsset.Fields("Name").Value = Left(Trim(Custset.Fields("Name").Value & ""), Pbsset.Fields("Name").Size)
            If Trim(Custset.Fields("Address1").Value & "") > "" Then Pbsset.Fields("Address1").Value = Left(Trim(Custset.Fields("Address1").Value & ""), Pbsset.Fields("Address1").Size)
            If Trim(Custset.Fields("Address2").Value & "") > "" Then Pbsset.Fields("Address2").Value = Left(Trim(Custset.Fields("Address2").Value & ""), Pbsset.Fields("Address2").Size)
            ' The postcode is appended after two spaces in the same column, and the combined text
            ' is truncated as one value.
            If Trim(Custset.Fields("Address3").Value & "") > "" Then Pbsset.Fields("Address3").Value = Left(Trim(Custset.Fields("Address3").Value & "") & "  " & Trim(Custset.Fields("PCode").Value & ""), Pbsset.Fields("Address3").Size)
            If Trim(PBS.getO(pbsO, 1, "DelNme")) > "" Then Pbsset.Fields("DelNme").Value = Left(Trim(PBS.getO(pbsO, 1, "DelNme")), Pbsset.Fields("DelNme").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd1")) > "" Then Pbsset.Fields("DelAd1").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd1")), Pbsset.Fields("DelAd1").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd2")) > "" Then Pbsset.Fields("DelAd2").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd2")), Pbsset.Fields("DelAd2").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd3")) > "" Then Pbsset.Fields("DelAd3").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd3")), Pbsset.Fields("DelAd3").Size)

            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then Pbsset.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), Pbsset.Fields("Reference").Size)
            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then Pbsset.Fields("OrderNo").Value = Left(Trim(PBS.getO(pbsO, 1, "OrderNo")), Pbsset.Fields("OrderNo").Size)
            If Trim(PBS.getO(pbsO, 1, "Ship")) > "" Then Pbsset.Fields("Ship").Value = Left(Trim(PBS.getO(pbsO, 1, "Ship")), Pbsset.Fields("Ship").Size)
            ' Dates are written as day/month-name/year text. ShipDate may be overwritten below for
            ' lay-by orders.
            Pbsset.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            ' When EntryDate does not parse as a date, the posting date is used instead.
            If IsDate(EntryDate) Then
                Pbsset.Fields("EntryDate").Value = EntryDateDt.ToString("dd/MMM/yyyy")
            Else
                Pbsset.Fields("EntryDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            End If
            ' The customer's terms fill both Note1 and Terms.
            If Trim(Custset.Fields("Terms").Value & "") > "" Then Pbsset.Fields("Note1").Value = Left(Custset.Fields("Terms").Value & "", Pbsset.Fields("Note1").Size)
            If Trim(Custset.Fields("Terms").Value & "") > "" Then Pbsset.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", Pbsset.Fields("Terms").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then Pbsset.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), Pbsset.Fields("BatchID").Size)
            If Trim(PBS.getO(pbsO, 1, "Courier")) > "" Then Pbsset.Fields("Courier").Value = Left(Trim(PBS.getO(pbsO, 1, "Courier")), Pbsset.Fields("Courier").Size)
            If Trim(PBS.getO(pbsO, 1, "ConNote")) > "" Then Pbsset.Fields("ConNote").Value = Left(Trim(PBS.getO(pbsO, 1, "ConNote")), Pbsset.Fields("ConNote").Size)
            If Trim(PBS.getO(pbsO, 1, "Cartons")) > "" Then Pbsset.Fields("Cartons").Value = Left(Trim(PBS.getO(pbsO, 1, "Cartons")), Pbsset.Fields("Cartons").Size)
            If Trim(PBS.getO(pbsO, 1, "Weight")) > "" Then Pbsset.Fields("Weight").Value = Left(Trim(PBS.getO(pbsO, 1, "Weight")), Pbsset.Fields("Weight").Size)
            If Trim(PBS.getO(pbsO, 1, "InvoicedBy")) > "" Then Pbsset.Fields("InvoicedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "InvoicedBy")), Pbsset.Fields("InvoicedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "PackedBy")) > "" Then Pbsset.Fields("PackedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "PackedBy")), Pbsset.Fields("PackedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "CheckedBy")) > "" Then Pbsset.Fields("CheckedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "CheckedBy")), Pbsset.Fields("CheckedBy").Size)
            ' Only the first character of PayMethod is used, so "85" gives 8 (Cheque). Codes 2 to
            ' 6 map to Card, while 0 or a non-digit leaves RefNote unset.
            Paymethod = Val(Left(Trim(PBS.getO(pbsO, 1, "PayMethod")), 1))
            If Paymethod = 9 Then Pbsset.Fields("RefNote").Value = "Account"
            If Paymethod = 8 Then Pbsset.Fields("RefNote").Value = "Cheque"
            If Paymethod = 1 Then Pbsset.Fields("RefNote").Value = "Cash"
            If Paymethod = 7 Then Pbsset.Fields("RefNote").Value = "Direct"
            If Paymethod > 1 And Paymethod < 7 Then Pbsset.Fields("RefNote").Value = "Card"
            ' COD found in either the terms or the report code overrides whatever RefNote the
            ' payment method set.
            If InStr(Custset.Fields("Terms").Value & "", "COD") > 0 Or InStr(Custset.Fields("Terms").Value & "", "C.O.D.") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "COD") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "C.O.D.") > 0 Then Pbsset.Fields("RefNote").Value = "COD"
            ' The ID prefix and TrnType follow QOIType. A type other than I, C, O, Q or S leaves
            ' ID and TrnType unset, and PostingID then takes that empty value.
            If QOIType = "I" Or QOIType = "C" Then
                Pbsset.Fields("ID").Value = "IE" & Trim(InvoiceNo)
                Pbsset.Fields("Invno").Value = InvoiceNo
                Pbsset.Fields("TrnType").Value = "IE"
                ' The new row's UID is written to Businfoset as LastUID and saved here, before the
                ' transaction row itself is saved. A later failure therefore leaves this change in
                ' place.
                EditRec(Businfoset)
                Businfoset.Fields("LastUID").Value = Val(Pbsset.Fields("UID").Value & "")
                If UpdateRec(Businfoset) = False Then
                    Throw New Exception("Error PBSUpdate " & PBS.errorMessage)
                End If
            Else
                If QOIType = "O" Then
                    Pbsset.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                    Pbsset.Fields("PackSlip").Value = PackSlipNo
                    Pbsset.Fields("TrnType").Value = "CO"
                    ' When Infoset has a lay-by week count, ShipDate becomes the due date plus
                    ' that many weeks; for example, 4 weeks moves it 28 days later. This value is
                    ' stored as a Date, not as the formatted text used elsewhere.
                    If Val(Infoset.Fields("LayByWks").Value & "") > 0.01 Then
                        Dim Ddt As Date = DueDateDT
                        If IsDate(Ddt) Then
                            Ddt = DateAdd("ww", Val(Infoset.Fields("LayByWks").Value & ""), Ddt)
                            Pbsset.Fields("ShipDate").Value = Ddt
                        End If
                    Else
                        Pbsset.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    End If
                Else
                    If QOIType = "Q" Then
                        Pbsset.Fields("ID").Value = "QT" & Trim(QuoteNo)
                        Pbsset.Fields("PackSlip").Value = QuoteNo
                        Pbsset.Fields("TrnType").Value = "QT"
                    Else
                        If QOIType = "S" Then
                            Pbsset.Fields("ID").Value = "CO" & Trim(PackSlipNo)
                            Pbsset.Fields("PackSlip").Value = PackSlipNo
                            Pbsset.Fields("TrnType").Value = "CO"
                            Pbsset.Fields("Suspended").Value = True
                        End If
                    End If
                End If
            End If
            PostingID = Pbsset.Fields("Id").Value
            ' _TransactionID holds IDs joined by "~". The first call stores the ID. A later CO row
            ' is appended only if stktrans has rows with that ID and Ord above zero, so "IE1001"
            ' would become "IE1001~CO55".
            If _TransactionID = "" Then
                _TransactionID = Pbsset.Fields("Id").Value
            Else
                Dim stkstr As String
                If Mid(Pbsset.Fields("Id").Value & "", 1, 2) = "CO" Then
                    ' Single quotes in the ID are doubled so that the value stays inside the SQL
                    ' string literal.
                    stkstr = "Select * from stktrans where ID = '" & Replace(Pbsset.Fields("Id").Value & "", "'", "''") & "' and Ord>0 "
                    Dim Stkest As Microsoft.Office.Interop.Access.Dao.Recordset
                    Stkest = Me.Pbodb.CreateDynaset(stkstr)
                    If Stkest.RecordCount > 0 Then _TransactionID = _TransactionID & "~" & Pbsset.Fields("Id").Value
                    Stkest.Close()
                End If
            End If
            ' GST is split out of freight only when freight is positive and the customer is not
            ' exempt. Otherwise the full amount is kept as net, and CalcSalesTax is left
            ' unchanged.
            Freight = Val(PBS.getO(pbsO, 1, "Freight"))
            Dim FrtNett As Double = Val(Freight)
            Dim FrtTax As Double = 0.0
            If Freight > 0 And Custset.Fields("GSTExempt").Value = False Then
                ' With GST-inclusive prices, the tax is divided back out: Freight 11 at
                ' PrimaryGSTRate 10 gives FrtNett 11 / 1.1 = 10 and FrtTax 1. With exclusive
                ' prices, 11 stays as the net amount and FrtTax is 1.1.
                If Pbsinfoset.Fields("GstIncPrice").Value = True Then
                    FrtNett = Val(Freight) / ((100 + (PrimaryGSTRate)) / 100)
                    FrtTax = Val(Freight) / ((100 + (PrimaryGSTRate)) / 100) * PrimaryGSTRate / 100.0
                    ' CalcSalesTax holds sales tax plus freight tax, but the SalesTax and GST
                    ' fields written below use SalesTax alone.
                    CalcSalesTax = SalesTax + FrtTax
                Else
                    FrtNett = Val(Freight)
                    FrtTax = Val(Freight) * PrimaryGSTRate / 100.0
                    CalcSalesTax = SalesTax + FrtTax
                End If
            End If
            ' Orders store unsigned amounts and work out Paid from earlier payments. Every other
            ' type stores signed invoice amounts and takes Paid from InvPaid.
            If QOIType = "O" Then
                Pbsset.Fields("Total").Value = Val(PBS.getO(pbsO, 1, "OrderTotal"))
                Pbsset.Fields("SalesTax").Value = Val(SalesTax)
                Pbsset.Fields("GST").Value = Val(SalesTax)
                Pbsset.Fields("Freight").Value = FrtNett
                ' A positive Prepaid, which has already been applied, is subtracted from prior
                ' payments plus the deposit payment.
                If Prepaid > 0.0 Then
                    Pbsset.Fields("Paid").Value = PriorPayments + DepositPayment - Prepaid
                Else
                    Pbsset.Fields("Paid").Value = PriorPayments + DepositPayment
                End If
                ' A negative Deposit on a positive order replaces Paid with the amount by which
                ' the deposit exceeds subtotal plus tax, floored at zero. For example, Deposit
                ' -150 with SubTotal 100 and SalesTax 10 gives Paid 40, while Deposit -80 gives 0.
                If Val(SubTotal) + Val(SalesTax) > 0.0 And Val(Deposit) < 0.0 Then
                    Dim IPaid As Double = -Val(Deposit) - (Val(SubTotal) + Val(SalesTax))
                    If IPaid < 0.0 Then IPaid = 0.0
                    Pbsset.Fields("Paid").Value = IPaid
                End If
                ' Unpaid is worked out from the order total, not from the Total field, although
                ' for orders the two hold the same OrderTotal value.
                Pbsset.Fields("Unpaid").Value = Val(PBSTotal) - Val(Pbsset.Fields("Paid").Value & "")
            Else
                Pbsset.Fields("Subtotal").Value = Val(SubTotal) * Sign
                Pbsset.Fields("Rounding").Value = Val(PBS.getO(pbsO, 1, "Rounding")) * Sign
                Pbsset.Fields("SalesTax").Value = Val(SalesTax) * Sign
                Pbsset.Fields("GST").Value = Val(SalesTax) * Sign
                Pbsset.Fields("Freight").Value = FrtNett * Sign
                Pbsset.Fields("Total").Value = Val(Total) * Sign

                If Trim(PBS.getO(pbsO, 1, "PayMethod")) > "" Then Pbsset.Fields("PmtMethod").Value = Left(Trim(PBS.getO(pbsO, 1, "PayMethod")), 1)
                ' Cheque details are kept only for method 8. BankReference replaces the Reference
                ' value copied from the order.
                If Left(Trim(PBS.getO(pbsO, 1, "PayMethod")), 1) = "8" Then
                    If Trim(PBS.getO(pbsO, 1, "Drawer")) > "" Then Pbsset.Fields("Drawer").Value = Left(Trim(PBS.getO(pbsO, 1, "Drawer")), Pbsset.Fields("Drawer").Size)
                    If Trim(PBS.getO(pbsO, 1, "Bank")) > "" Then Pbsset.Fields("Bank").Value = Left(Trim(PBS.getO(pbsO, 1, "Bank")), Pbsset.Fields("Bank").Size)
                    If Trim(PBS.getO(pbsO, 1, "Branch")) > "" Then Pbsset.Fields("Branch").Value = Left(Trim(PBS.getO(pbsO, 1, "Branch")), Pbsset.Fields("Branch").Size)
                    If Trim(PBS.getO(pbsO, 1, "BankReference")) > "" Then Pbsset.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "BankReference")), Pbsset.Fields("Reference").Size)
                End If
                Pbsset.Fields("Received").Value = InvPaid * Sign
                Pbsset.Fields("Paid").Value = InvPaid * Sign
                ' Total has already been signed, so an invoice of 110 with InvPaid 60 leaves
                ' Unpaid 50, and the same figures on a credit leave -50.
                Pbsset.Fields("Unpaid").Value = Val(Pbsset.Fields("Total").Value & "") - (InvPaid * Sign)
            End If
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then Pbsset.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), Pbsset.Fields("SalesMan").Size)
            Pbsset.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            Pbsset.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            Pbsset.Fields("PayDays").Value = PBS.fnVal(PBS.getO(pbsO, 1, "PayDays"))
            If IsDate(PayDateDT) Then Pbsset.Fields("Paydate").Value = PayDateDT.ToString("dd/MMM/yyyy")
            Pbsset.Fields("Profit").Value = InvProfit * Sign
            Pbsset.Fields("COGS").Value = COGS * Sign
            Pbsset.Fields("NSCOGS").Value = NSCOGS * Sign
            Pbsset.Fields("TaxA").Value = SalesTaxA * Sign
            Pbsset.Fields("TaxB").Value = SalesTaxB * Sign
            Pbsset.Fields("TaxC").Value = SalesTaxC * Sign
            Pbsset.Fields("TaxD").Value = SalesTaxD * Sign
            Pbsset.Fields("TaxE").Value = SalesTaxE * Sign
            Pbsset.Fields("TaxF").Value = SalesTaxF * Sign
            Pbsset.Fields("TaxG").Value = SalesTaxG * Sign
            Pbsset.Fields("TaxH").Value = SalesTaxH * Sign
            ' A positive Prepaid is stored without Sign, while the PriorPayments fallback is
            ' signed.
            If Prepaid > 0.0 Then
                Pbsset.Fields("PriorPayments").Value = Prepaid
            Else
                Pbsset.Fields("PriorPayments").Value = PriorPayments * Sign
            End If
            Pbsset.Fields("Tendered").Value = Val(Tendered) * Sign
            Pbsset.Fields("Change").Value = Val(Change) * Sign
            Dim UnpTot As Double = (Val(Pbsset.Fields("Total").Value & "") - Val(Pbsset.Fields("Paid").Value & "")) * Sign
            Pbsset.Fields("Batchno").Value = recBatchNo
            ' Labour is stored excluding GST: pack plus POS labour of 55 at rate 10 gives 55 / 1.1
            ' = 50.
            Pbsset.Fields("Labour").Value = ((PackLabour + POSLabour) / ((100 + (PrimaryGSTRate)) / 100)) * Sign
            ' Parts reads back the Labour value just written, so Labour must be set first. On an
            ' invoice with SubTotal 200, Labour 50 and Prepayments 0, Parts is 150.
            Pbsset.Fields("Parts").Value = ((Val(SubTotal) - Val(Pbsset.Fields("Labour").Value & "") - Prepayments) * Sign)
            ' Outside the POSPD industry style, Prepayments follows the same rule as
            ' PriorPayments. Under POSPD it stores the header's PrePayments value unsigned.
            If UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) <> "POSPD" Then
                If Prepaid > 0.0 Then
                    Pbsset.Fields("Prepayments").Value = Prepaid
                Else
                    Pbsset.Fields("Prepayments").Value = PriorPayments * Sign
                End If
            Else
                Pbsset.Fields("Prepayments").Value = Prepayments
            End If
            Pbsset.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            Pbsset.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            Pbsset.Fields("Items").Value = Items
            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then Pbsset.Fields("GLCode").Value = Trim(PBS.getO(pbsO, 1, "GLCode"))
            If Trim(PBS.getO(pbsO, 1, "CurrentDept")) > "" Then Pbsset.Fields("DeptCode").Value = Trim(PBS.getO(pbsO, 1, "CurrentDept"))
            Pbsset.Fields("Pbstime").Value = Now
            If CsgnIE > "" Then Pbsset.Fields("Area").Value = CsgnIE
            If PBSUser > "" Then Pbsset.Fields("UserID").Value = Left((PBSUser & ""), Pbsset.Fields("UserId").Size)
            If Trim(PBS.getO(pbsO, 1, "COUserID")) > "" Then Pbsset.Fields("OrderUserID").Value = Left(Trim(PBS.getO(pbsO, 1, "COUserID")), Pbsset.Fields("OrderUserID").Size)
            If Pbsinfoset.Fields("GLSalesYN").Value = True Then Pbsset.Fields("GLStatus").Value = "PBS"
            Pbsset.Fields("EnteredFrom").Value = "POS"
            Pbsset.Fields("Source").Value = "v12"
            If Trim(Custset.Fields("ABN").Value & "") > "" Then Pbsset.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", Pbsset.Fields("ABN").Size))
            ' The stored shift number is one past Infoset's current ShiftNo.
            Pbsset.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If Sign = -1 Then
                Pbsset.Fields("Status").Value = "C"
            End If
            Pbsset.Fields("CommRate").Value = Val(Custset.Fields("Commrate").Value & "")
            ' When AuthCode is present, it replaces the SalesMan value written earlier.
            If Trim(PBS.getO(pbsO, 1, "AuthCode")) > "" Then Pbsset.Fields("SalesMan").Value = Trim(PBS.getO(pbsO, 1, "AuthCode"))

            ' The new row is committed only here. An exception at any earlier step skips this
            ' save.
            If UpdateRec(Pbsset) = False Then
                Throw New Exception("Error PBSUpdate " & PBS.errorMessage)
            End If
            Pbsset.Close()

            Return True

        Catch ex As Exception
            ' Logs the error under the class and method name, keeps the message for callers, and
            ' closes the recordset if it was opened.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            closeRS(Pbsset)
            Return False

        End Try

    End Function
End Class
