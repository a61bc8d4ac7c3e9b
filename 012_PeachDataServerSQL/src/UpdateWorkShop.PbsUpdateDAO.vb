' Builds and saves one transaction header record in PbsSet for an invoice, credit note, quote or
' job card, using the header row of pbsO, the line rows of stkO and totals already held on the
' class. It first sums line Nett values into eight tax buckets, A to H. It then puts PbsSet either
' on the recalled record for editing or on a new record, and makes sure the bill-to customer is
' found in Custset. Next it copies header, customer, money, payment and workshop fields into the
' record, with money turned negative for credit notes. It saves Businfoset's LastUID and then
' commits PbsSet, returning True, or logs the error, sets PBS.errorMessage and returns False.
Imports GemBox.Spreadsheet
Imports System.IO.Compression

Partial Class UpdateWorkShop
    ''' <summary>
    ''' Reads only class-level state: InvType, InvoiceNo, RecalledID, the pbsO and stkO arrays, the
    ''' running totals, and the recordsets PbsSet, Custset, Infoset, Pbsinfoset and Businfoset.
    ''' These must be filled and open before the call. Any thrown exception, including a failed seek
    ''' or save, is caught below and turned into a False result.
    ''' </summary>
    Private Function PbsUpdateDAO() As Boolean
        Try
            ' One running total per tax code. They are filled from the line Nett values and
            ' written unchanged, apart from the sign, into TaxA to TaxH near the end.
            Dim AmountA As Double = 0
            Dim AmountB As Double = 0
            Dim AmountC As Double = 0
            Dim AmountD As Double = 0
            Dim AmountE As Double = 0
            Dim AmountF As Double = 0
            Dim AmountG As Double = 0
            Dim AmountH As Double = 0
            Dim ln As Double
            ' Multiplier applied to every money field written below. For a credit note (InvType
            ' "C") a Total of "100" is stored as -100, so credit notes are saved as negative
            ' amounts.
            Dim Factor As Integer = 1
            If InvType = "C" Then Factor = -1
            ' Line rows are read from index 1 to Length-1, so element 0 of stkO is never summed.
            ' An array with a single element adds nothing.
            For a = 1 To stkO.Length - 1
                Dim tcode As String = Trim(PBS.getO(stkO, a, "TaxCode"))
                ln = Val(PBS.getO(stkO, a, "Nett"))
                ' This is a string range test, not a set test. An empty code falls below "A" and
                ' goes to G. A two-letter code such as "AB" sorts between "A" and "H", so it is
                ' not remapped, and because it matches none of the single-letter checks below, its
                ' Nett is not added to any bucket.
                If tcode < "A" Or tcode > "H" Then tcode = "G"
                If tcode = "A" Then AmountA += ln
                If tcode = "B" Then AmountB += ln
                If tcode = "C" Then AmountC += ln
                If tcode = "D" Then AmountD += ln
                If tcode = "E" Then AmountE += ln
                If tcode = "F" Then AmountF += ln
                If tcode = "G" Then AmountG += ln
                If tcode = "H" Then AmountH += ln
            Next
            ' For a tax-exempt customer the line split is thrown away and the whole Total goes
            ' into bucket F. For example, Total "250" gives TaxF 250 and every other bucket 0.
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then
                AmountF = Val(Total)
                AmountA = 0
                AmountB = 0
                AmountC = 0
                AmountD = 0
                AmountE = 0
                AmountG = 0
                AmountH = 0
            End If
            ' A non-empty RecalledID means an existing transaction is being re-saved. It is
            ' located by index and opened for edit, and if it is missing the method throws instead
            ' of adding a duplicate. Otherwise a new record is started.
            If RecalledID > "" Then
                PbsSet.Seek("=", RecalledID)
                If PbsSet.NoMatch Then Throw New Exception("Retrieved Transaction not found:" & RecalledID)
                If EditRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            Else
                If AddNewRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            End If
            ' The customer is looked up by BillTo, not CustCode. Custset stays on this row, and
            ' its Terms, Phone, Fax, RptCode, GLCode and ABN are read further down.
            Custset.Seek("=", Trim(PBS.getO(pbsO, 1, "BillTo")))
            ' A missing customer is created only when _PostingUID is positive. The new row gets
            ' CustCode and BillTo both set to the BillTo value and RptCode "X". It is then sought
            ' again so that Custset points at the new row.
            If _PostingUID > 0 Then
                If Custset.NoMatch Then
                    Custset.AddNew()
                    Custset.Fields("CustCode").Value = Trim(PBS.getO(pbsO, 1, "BillTo"))
                    Custset.Fields("BillTo").Value = Trim(PBS.getO(pbsO, 1, "BillTo"))
                    If PBS.getO(pbsO, 1, "Name") > "" Then Custset.Fields("Name").Value = PBS.getO(pbsO, 1, "Name")
                    If PBS.getO(pbsO, 1, "Address1") > "" Then Custset.Fields("Address1").Value = PBS.getO(pbsO, 1, "Address1")
                    If PBS.getO(pbsO, 1, "Address2") > "" Then Custset.Fields("Address2").Value = PBS.getO(pbsO, 1, "Address2")
                    If PBS.getO(pbsO, 1, "Address3") > "" Then Custset.Fields("Address3").Value = PBS.getO(pbsO, 1, "Address3")
                    Custset.Fields("RptCode").Value = "X"
                    Custset.Update()
                    Custset.Seek("=", Trim(PBS.getO(pbsO, 1, "BillTo")))
                End If
            End If
            ' This is reached with NoMatch still set when the customer was not found and was not
            ' auto-created. The message quotes CustCode even though the seek used BillTo.
            If Custset.NoMatch Then
                Throw New Exception("Customer " & Trim(PBS.getO(pbsO, 1, "CustCode")) & " not Found...")
            End If
            ' From here on, each header value is trimmed and cut to the column's Size before it is
            ' stored. Blank inputs are skipped, so on a recalled record the previous value is
            ' kept. CustCode is the exception and is always written.
            PbsSet.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), PbsSet.Fields("CustCode").Size)
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "BillTo")), PbsSet.Fields("BillTo").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            If Trim(PBS.getO(pbsO, 1, "DelNme")) > "" Then PbsSet.Fields("DelNme").Value = Left(Trim(PBS.getO(pbsO, 1, "DelNme")), PbsSet.Fields("DelNme").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd1")) > "" Then PbsSet.Fields("DelAd1").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd1")), PbsSet.Fields("DelAd1").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd2")) > "" Then PbsSet.Fields("DelAd2").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd2")), PbsSet.Fields("DelAd2").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd3")) > "" Then PbsSet.Fields("DelAd3").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd3")), PbsSet.Fields("DelAd3").Size)
            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Left(Trim(PBS.getO(pbsO, 1, "OrderNo")), PbsSet.Fields("OrderNo").Size)
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) > "" Then PbsSet.Fields("TaxNumber").Value = Left(Trim(PBS.getO(pbsO, 1, "TaxNumber")), PbsSet.Fields("TaxNumber").Size)
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsSet.Fields("SalesMan").Size)
            ' Dates are stored as text in dd/MMM/yyyy form. The month abbreviation comes from the
            ' current culture.
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            If Trim(PBS.getO(pbsO, 1, "Courier")) > "" Then PbsSet.Fields("Courier").Value = Left(Trim(PBS.getO(pbsO, 1, "Courier")), PbsSet.Fields("Courier").Size)
            If Trim(PBS.getO(pbsO, 1, "ConNote")) > "" Then PbsSet.Fields("ConNote").Value = Left(Trim(PBS.getO(pbsO, 1, "ConNote")), PbsSet.Fields("ConNote").Size)
            If Trim(PBS.getO(pbsO, 1, "Cartons")) > "" Then PbsSet.Fields("Cartons").Value = Left(Trim(PBS.getO(pbsO, 1, "Cartons")), PbsSet.Fields("Cartons").Size)
            If Trim(PBS.getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "Weight")) > "" Then PbsSet.Fields("Weight").Value = Left(Trim(PBS.getO(pbsO, 1, "Weight")), PbsSet.Fields("Weight").Size)
            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            ' When salesperson enforcement is on, Reference is replaced by the salesman code. It
            ' can still be replaced again by the cheque BankReference or by the header Reference
            ' further down, and the last non-blank one wins.
            If Pbsinfoset.Fields("EnforceInvoiceSalesperson").Value = True Then
                If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsSet.Fields("Reference").Size)
            End If
            ' Invoices and credit notes share the "IE" prefix. For any other InvType, Id is left
            ' unchanged, so PostingID and _TransactionID get whatever the record already held.
            If InvType = "I" Or InvType = "C" Then PbsSet.Fields("Id").Value = "IE" & Trim(InvoiceNo)
            If InvType = "Q" Then PbsSet.Fields("Id").Value = "QT" & Trim(InvoiceNo)
            If InvType = "J" Then PbsSet.Fields("Id").Value = "JC" & Trim(InvoiceNo)
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            If trnSource > "" Then PbsSet.Fields("Source").Value = trnSource
            ' Customer columns are joined with "" so that a DBNull value becomes an empty string
            ' before Trim and Left.
            If Trim(Note) > "" Then PbsSet.Fields("Message").Value = Left(Note, PbsSet.Fields("Message").Size)
            ' Customer Terms, Phone and Fax are copied into Note1, Ship and Arrival, but only when
            ' they are non-blank.
            If Trim(Custset.Fields("Terms").Value & "") > "" Then PbsSet.Fields("Note1").Value = Left(Custset.Fields("Terms").Value & "", PbsSet.Fields("Note1").Size)
            If Trim(Custset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PbsSet.Fields("Ship").Size)
            If Trim(Custset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("Arrival").Value = Left(Custset.Fields("Fax").Value & "", PbsSet.Fields("Arrival").Size)
            ' Invoices and credit notes keep the number in Invno and take PackSlip from the
            ' header. Quotes and job cards store the number in PackSlip instead.
            If InvType = "I" Or InvType = "C" Then
                PbsSet.Fields("Invno").Value = InvoiceNo
                If Trim(PBS.getO(pbsO, 1, "PackSlip")) > "" Then PbsSet.Fields("PackSlip").Value = Left(Trim(PBS.getO(pbsO, 1, "PackSlip")), PbsSet.Fields("PackSlip").Size)
            Else
                PbsSet.Fields("PackSlip").Value = InvoiceNo
            End If
            If InvType = "I" Or InvType = "C" Then PbsSet.Fields("TrnType").Value = "IE"
            If InvType = "Q" Then PbsSet.Fields("TrnType").Value = "QT"
            If InvType = "J" Then PbsSet.Fields("TrnType").Value = "JC"
            ' A job card for a customer that has a GLCode is flagged Internal.
            If InvType = "J" And Trim(Custset.Fields("GLCode").Value & "") > "" Then PbsSet.Fields("Internal").Value = True
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then SalesTax = 0
            If InvType = "J" Then PbsSet.Fields("JobNo").Value = InvoiceNo
            If InvType = "I" Then
                If Trim(PBS.getO(pbsO, 1, "ID")) > "" Then PbsSet.Fields("JobNo").Value = Trim(PBS.getO(pbsO, 1, "ID"))
            End If
            ' Subtotal is parts plus labour, and freight is stored on its own. SalesTax and GST
            ' both receive the same combined tax figure.
            PbsSet.Fields("Subtotal").Value = (partSubtotal + laboursubtotal) * Factor
            PbsSet.Fields("SalesTax").Value = (partSalestax + laboursalestax) * Factor
            PbsSet.Fields("GST").Value = (partSalestax + laboursalestax) * Factor
            PbsSet.Fields("Freight").Value = (freightSubtotal * Factor)
            PbsSet.Fields("Labour").Value = (laboursubtotal * Factor)
            PbsSet.Fields("Parts").Value = (partSubtotal * Factor)
            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Trim(PBS.getO(pbsO, 1, "GLCode"))
            If Trim(PBS.getO(pbsO, 1, "CurrentDept")) > "" Then PbsSet.Fields("DeptCode").Value = Trim(PBS.getO(pbsO, 1, "CurrentDept"))
            ' Total is a string parsed with Val, which stops at the first character it cannot
            ' read. For example, "1,250.00" parses as 1.
            PbsSet.Fields("Total").Value = Val(Total) * Factor
            ' Only invoices and credit notes carry payment amounts. For example, a credit with
            ' Total 100 and InvPaid 20 stores Paid -20, Received -20 and Unpaid -80. Quotes and
            ' job cards get zero in all three.
            If InvType = "I" Or InvType = "C" Then   'If nominated paid
                PbsSet.Fields("Paid").Value = (InvPaid * Factor)
                PbsSet.Fields("Received").Value = InvPaid * Factor
                PbsSet.Fields("Unpaid").Value = (Val(Total) * Factor) - (InvPaid * Factor)
            Else
                PbsSet.Fields("Paid").Value = 0
                PbsSet.Fields("Received").Value = 0
                PbsSet.Fields("Unpaid").Value = 0
            End If
            PbsSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Profit").Value = InvProfit * Factor
            PbsSet.Fields("COGS").Value = COGS * Factor
            PbsSet.Fields("NSCOGS").Value = NSCOGS * Factor
            PbsSet.Fields("RetailTax").Value = RetailTax * Factor
            ' If EntryDate does not parse as a date, the posting date is used for EntryDate
            ' instead.
            If IsDate(EntryDate) Then PbsSet.Fields("EntryDate").Value = EntryDateDT.ToString("dd/MMM/yyyy") Else PbsSet.Fields("EntryDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            If COReference > "" Then PbsSet.Fields("COReference").Value = COReference
            PbsSet.Fields("TaxA").Value = AmountA * Factor
            PbsSet.Fields("TaxB").Value = AmountB * Factor
            PbsSet.Fields("TaxC").Value = AmountC * Factor
            PbsSet.Fields("TaxD").Value = AmountD * Factor
            PbsSet.Fields("TaxE").Value = AmountE * Factor
            PbsSet.Fields("TaxF").Value = AmountF * Factor
            PbsSet.Fields("TaxG").Value = AmountG * Factor
            PbsSet.Fields("TaxH").Value = AmountH * Factor
            PbsSet.Fields("Status").Value = InvType
            ' This overwrites the Message set earlier, trimming after the cut to Size. Because the
            ' test is on Note without Trim, a Note of only spaces stores an empty Message here.
            If Note > "" Then PbsSet.Fields("Message").Value = Trim(Left(Note, PbsSet.Fields("Message").Size))
            ' Any pay method outside 1 to 9 is treated as 9, which the RefNote mapping below
            ' labels "Account".
            If Paymethod < 1 Or Paymethod > 9 Then Paymethod = 9 'Added 23 Aug 2009 (prev def is 1)
            ' Bank details are stored only for pay method 8, which is labelled "Cheque" below.
            If Paymethod = 8 Then
                If Trim(PBS.getO(pbsO, 1, "Drawer")) > "" Then PbsSet.Fields("Drawer").Value = Left(Trim(PBS.getO(pbsO, 1, "Drawer")), PbsSet.Fields("Drawer").Size)
                If Trim(PBS.getO(pbsO, 1, "Bank")) > "" Then PbsSet.Fields("Bank").Value = Left(Trim(PBS.getO(pbsO, 1, "Bank")), PbsSet.Fields("Bank").Size)
                If Trim(PBS.getO(pbsO, 1, "Branch")) > "" Then PbsSet.Fields("Branch").Value = Left(Trim(PBS.getO(pbsO, 1, "Branch")), PbsSet.Fields("Branch").Size)
                If Trim(PBS.getO(pbsO, 1, "BankReference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "BankReference")), PbsSet.Fields("Reference").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)
            ' Every method other than account marks the transaction as paid: Disputed is set to
            ' "I" and the posting date is stored as Lastpaid.
            If Paymethod <> 9 Then
                PbsSet.Fields("Disputed").Value = "I"    'Paid invoice.. applying to unpaid Items
                PbsSet.Fields("Lastpaid").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            End If
            ' Runs after the paid flag above, so when AllowCashDisc is 0, Disputed ends as "N"
            ' even for a paid transaction.
            If AllowCashDisc = 0 Then  'disable cash discount awarded
                PbsSet.Fields("Disputed").Value = "N" 'Disputed off so no temp cashdisc rate on rep
            End If
            PbsSet.Fields("Rounding").Value = RoundingAmount
            ' RefNote mapping: 1 is Cash, 2 to 6 is Card, 7 is Direct, 8 is Cheque and 9 is
            ' Account.
            If Paymethod = 9 Then PbsSet.Fields("RefNote").Value = "Account"
            If Paymethod = 8 Then PbsSet.Fields("RefNote").Value = "Cheque"
            If Paymethod = 1 Then PbsSet.Fields("RefNote").Value = "Cash"
            If Paymethod = 7 Then PbsSet.Fields("RefNote").Value = "Direct" 'Added 10 Aug 
            If (Paymethod > 1 And Paymethod < 7) Then PbsSet.Fields("RefNote").Value = "Card"
            ' A customer whose Terms or RptCode contains "COD" or "C.O.D." gets RefNote "COD".
            ' This replaces whichever label the pay method gave.
            If InStr(Custset.Fields("Terms").Value & "", "COD") > 0 Or InStr(Custset.Fields("Terms").Value & "", "C.O.D.") > 0 Or (InStr(Custset.Fields("RptCode").Value & "", "COD") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "C.O.D.") > 0) Then
                PbsSet.Fields("RefNote").Value = "COD"
            End If
            ' Stores the pay method after it has been moved into the 1 to 9 range.
            PbsSet.Fields("PmtMethod").Value = Paymethod  'add for reprinting demand note header
            PbsSet.Fields("Tendered").Value = Tendered * Factor
            PbsSet.Fields("Change").Value = Change * Factor
            PbsSet.Fields("CashDiscRate").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))
            PbsSet.Fields("CashDiscAmount").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount"))
            PbsSet.Fields("CommRate").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CommRate"))
            PbsSet.Fields("CommAmount").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CommAmount"))
            PbsSet.Fields("PayDays").Value = PBS.fnVal(PBS.getO(pbsO, 1, "PayDays"))

            ' Period and year come from the current Infoset row and are stored as text.
            PbsSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            PbsSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            If Trim(PBS.getO(pbsO, 1, "InvoicedBy")) > "" Then PbsSet.Fields("InvoicedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "InvoicedBy")), PbsSet.Fields("InvoicedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "CheckedBy")) > "" Then PbsSet.Fields("CheckedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "CheckedBy")), PbsSet.Fields("CheckedBy").Size)
            PbsSet.Fields("Items").Value = Items
            PbsSet.Fields("Pbstime").Value = Now()
            ' ShiftNo is one more than the Infoset value. A blank value reads as 0 through Val,
            ' which gives 1.
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            ' The discount notes are written only when both the rate and the pay days are
            ' positive. For example, rate 2.5 with a rounded amount of 12.3 gives Note4 "A 2.5%
            ' discount of $12.30 applies if paid by " followed by the PayDate text. Note4 is cut
            ' to Size only after the second part is added.
            If PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate")) > 0 And PBS.fnVal(PBS.getO(pbsO, 1, "PayDays")) > 0 Then
                PbsSet.Fields("Note4").Value = "A " & Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) & "% discount of " & Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " "
                PbsSet.Fields("Note4").Value = Left(PbsSet.Fields("Note4").Value & "applies if paid by " & PBS.getO(pbsO, 1, "PayDate") & ".", PbsSet.Fields("Note4").Size)
                PbsSet.Fields("Note3").Value = Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) & "% disc-" & Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " Due " & PBS.getO(pbsO, 1, "PayDate")
            End If
            ' Area is set up to three times, and the last applicable rule wins. The order is the
            ' consignment list, then the PX industry style warehouse, then the customer RptCode
            ' when CutYN is on.
            If Trim(CsgnList) > "" Then
                PbsSet.Fields("Area").Value = Trim(CsgnList)
            End If
            If UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) = "PX" Then PbsSet.Fields("Area").Value = CsgnWH
            If Infoset.Fields("CutYN").Value = True And Trim(Custset.Fields("RptCode").Value & "") > "" Then
                'replace commission rep with custcode for pbscutqty
                PbsSet.Fields("Area").Value = Custset.Fields("RptCode").Value & ""
            End If
            If Trim(Custset.Fields("Terms").Value & "") > "" Then PbsSet.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", PbsSet.Fields("Terms").Size)
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserId").Size)
            If Trim(PBS.getO(pbsO, 1, "COUserID")) > "" Then PbsSet.Fields("OrderUserID").Value = Left(Trim(PBS.getO(pbsO, 1, "COUserID")), PbsSet.Fields("OrderUserID").Size)
            ' A GL status of "PBS" is stamped only on invoices and credit notes, and only when GL
            ' sales posting is enabled.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And (InvType = "I" Or InvType = "C") Then PbsSet.Fields("GLStatus").Value = "PBS"
            PbsSet.Fields("EnteredFrom").Value = "WI" 'Parent screen source
            PbsSet.Fields("BatchNo").Value = recBatchNo
            If Trim(Custset.Fields("ABN").Value & "") > "" Then
                PbsSet.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", PbsSet.Fields("ABN").Size))
            End If
            ' A non-blank AuthCode replaces the SalesMan value written earlier. It is not cut to
            ' the column Size.
            If Trim(PBS.getO(pbsO, 1, "AuthCode")) > "" Then PbsSet.Fields("SalesMan").Value = Trim(PBS.getO(pbsO, 1, "AuthCode"))
            ' Workshop fields hold mechanic codes and hours, kilometres, job status, description
            ' and estimated hours. Each is stored as trimmed text cut to its column Size, and is
            ' written only when non-blank.
            If Trim(PBS.getO(pbsO, 1, "MechCode1")) > "" Then PbsSet.Fields("Mech1").Value = Left(Trim(PBS.getO(pbsO, 1, "MechCode1")), PbsSet.Fields("Mech1").Size)
            If Trim(PBS.getO(pbsO, 1, "MechHours1")) > "" Then PbsSet.Fields("MechHr1").Value = Left(Trim(PBS.getO(pbsO, 1, "MechHours1")), PbsSet.Fields("MechHr1").Size)
            If Trim(PBS.getO(pbsO, 1, "MechCode2")) > "" Then PbsSet.Fields("Mech2").Value = Left(Trim(PBS.getO(pbsO, 1, "MechCode2")), PbsSet.Fields("Mech2").Size)
            If Trim(PBS.getO(pbsO, 1, "MechHours2")) > "" Then PbsSet.Fields("MechHr2").Value = Left(Trim(PBS.getO(pbsO, 1, "MechHours2")), PbsSet.Fields("MechHr2").Size)
            If Trim(PBS.getO(pbsO, 1, "MechCode3")) > "" Then PbsSet.Fields("Mech3").Value = Left(Trim(PBS.getO(pbsO, 1, "MechCode3")), PbsSet.Fields("Mech3").Size)
            If Trim(PBS.getO(pbsO, 1, "MechHours3")) > "" Then PbsSet.Fields("MechHr3").Value = Left(Trim(PBS.getO(pbsO, 1, "MechHours3")), PbsSet.Fields("MechHr3").Size)
            If Trim(PBS.getO(pbsO, 1, "MechCode4")) > "" Then PbsSet.Fields("Mech4").Value = Left(Trim(PBS.getO(pbsO, 1, "MechCode4")), PbsSet.Fields("Mech4").Size)
            If Trim(PBS.getO(pbsO, 1, "MechHours4")) > "" Then PbsSet.Fields("MechHr4").Value = Left(Trim(PBS.getO(pbsO, 1, "MechHours4")), PbsSet.Fields("MechHr4").Size)
            If Trim(PBS.getO(pbsO, 1, "Kilometers")) > "" Then PbsSet.Fields("Kilometers").Value = Left(Trim(PBS.getO(pbsO, 1, "Kilometers")), PbsSet.Fields("Kilometers").Size)
            If Trim(PBS.getO(pbsO, 1, "JobStatus")) > "" Then PbsSet.Fields("JobStatus").Value = Left(Trim(PBS.getO(pbsO, 1, "JobStatus")), PbsSet.Fields("JobStatus").Size)
            If Trim(PBS.getO(pbsO, 1, "JobSummary")) > "" Then PbsSet.Fields("JobDescription").Value = Left(Trim(PBS.getO(pbsO, 1, "JobSummary")), PbsSet.Fields("JobDescription").Size)
            If Trim(PBS.getO(pbsO, 1, "EstimatedHrs")) > "" Then PbsSet.Fields("JobHours").Value = Left(Trim(PBS.getO(pbsO, 1, "EstimatedHrs")), PbsSet.Fields("JobHours").Size)
            ' Print options are set only when the header supplies a value. Otherwise the record
            ' keeps its previous or default setting.
            If Trim(PBS.getO(pbsO, 1, "PrintPartNumber")) > "" Then PbsSet.Fields("WSPrintParts").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintPartNumber"))
            If Trim(PBS.getO(pbsO, 1, "PrintPartQty")) > "" Then PbsSet.Fields("WSPrintPartQty").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintPartQty"))
            If Trim(PBS.getO(pbsO, 1, "PrintLabHours")) > "" Then PbsSet.Fields("WSPrintLabHours").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintLabHours"))
            If Trim(PBS.getO(pbsO, 1, "PrintLineTotals")) > "" Then PbsSet.Fields("WSPrintLineTotals").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintLineTotals"))
            If Trim(PBS.getO(pbsO, 1, "PrintServiceNote")) > "" Then PbsSet.Fields("WSPrintServiceNotes").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintServiceNote"))
            ' Businfoset is edited and saved before PbsSet is committed, so LastUID takes the UID
            ' of the pending record. If the final PbsSet save fails, Businfoset has already been
            ' saved.
            EditRec(Businfoset)
            Businfoset.Fields("LastUID").Value = Val(PbsSet.Fields("UID").Value & "")
            UpdateRec(Businfoset)
            If UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            Return True
        Catch ex As Exception
            ' The log entry names the class and this method. PBS.errorMessage carries the same
            ' text back to the caller, which sees only the False result.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
