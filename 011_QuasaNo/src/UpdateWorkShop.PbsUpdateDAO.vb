' Builds and saves one header record in PbsSet for an invoice, credit note, quote or job card
' (InvType "I", "C", "Q" or "J"), from the line rows in stkO, the header row 1 of pbsO and totals
' held in class fields. It first sums each line's Nett into eight tax buckets, then opens PbsSet
' for edit (when RecalledID is set) or for a new record, and finds the customer in Custset,
' creating one only when _PostingUID is positive. Most header values are copied from pbsO, trimmed
' and cut to each column's Size. Several columns (Reference, Area, Message, SalesMan, RefNote) are
' written more than once, so the last write wins. Businfoset's LastUID is saved before PbsSet; any
' failure is logged, put in PBS.errorMessage and returned as False.
Partial Class UpdateWorkShop
    Private Function PbsUpdateDAO() As Boolean
        Try
            Dim taxAamount As Double = 0
            Dim taxBamount As Double = 0
            Dim taxCamount As Double = 0
            Dim taxDamount As Double = 0
            Dim taxEamount As Double = 0
            Dim taxFamount As Double = 0 'TOTAL
            Dim taxGamount As Double = 0
            Dim taxHamount As Double = 0

            Dim TaxCode As String
            Dim Subt As Double

            Dim myStr1 As String
            ' Sign for every money column written below: a credit note ("C") stores negative
            ' amounts, so a Total of 110 is saved as -110.
            Dim multiply As Integer = 1

            If InvType = "C" Then
                multiply = -1
            End If

            ' Row 0 of stkO is never read; rows 1 to Length-1 are the lines, so an stkO of length
            ' 1 leaves every bucket at 0.
            For line As Integer = 1 To stkO.Length - 1 'nb line start its position 1 not 0
                TaxCode = Trim(PBS.getO(stkO, line, "TaxCode"))
                ' Val gives 0 for a blank or non-numeric Nett, so such a line adds nothing.
                Subt = Val(PBS.getO(stkO, line, "Nett"))

                ' Codes outside the "A" to "H" range, including a blank code (which sorts below
                ' "A"), are counted under G; a longer code such as "AB" sorts inside the range but
                ' matches none of the eight tests below, so its Nett is not summed.
                If TaxCode < "A" Or TaxCode > "H" Then
                    TaxCode = "G"
                End If
                If TaxCode = "A" Then taxAamount += Subt 'bug 1222
                If TaxCode = "B" Then taxBamount += Subt
                If TaxCode = "C" Then taxCamount += Subt
                If TaxCode = "D" Then taxDamount += Subt
                If TaxCode = "E" Then taxEamount += Subt
                If TaxCode = "F" Then taxFamount += Subt
                If TaxCode = "G" Then taxGamount += Subt
                If TaxCode = "H" Then taxHamount += Subt
            Next line

            ' An EXEMPT tax number replaces the line sums: the whole Val(Total) goes to bucket F
            ' and the other seven are cleared.
            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then ' Exempt entire Invoice
                'Tax amount should go to TaxF. TaxF is total tax.
                taxFamount = Val(Total)
                taxAamount = 0
                taxBamount = 0
                taxCamount = 0
                taxDamount = 0
                taxEamount = 0
                taxGamount = 0
                taxHamount = 0
            End If


            ' A non-empty RecalledID means the record already exists and is edited in place; Seek
            ' must land on it or the method stops before anything is written.
            If RecalledID > "" Then
                PbsSet.Seek("=", RecalledID)
                If PbsSet.NoMatch Then
                    Throw New Exception("Retrieved Transaction not found:" & RecalledID)
                End If
                If EditRec(PbsSet) = False Then
                    Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                End If
            Else
                If AddNewRec(PbsSet) = False Then
                    Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                End If
            End If

            ' Custset is positioned here, and the later Terms, Phone, Fax, GLCode, RptCode and ABN
            ' reads depend on this seek.
            Custset.Seek("=", Trim(PBS.getO(pbsO, 1, "BillTo")))
            ' Only a positive _PostingUID allows a missing customer to be created; otherwise a
            ' missing BillTo fails at the check below.
            If _PostingUID > 0 Then
                If Custset.NoMatch Then
                    Custset.AddNew()
                    Custset.Fields("CustCode").Value = Trim(PBS.getO(pbsO, 1, "BillTo"))
                    Custset.Fields("BillTo").Value = Trim(PBS.getO(pbsO, 1, "BillTo"))
                    If PBS.getO(pbsO, 1, "Name") > "" Then Custset.Fields("Name").Value = PBS.getO(pbsO, 1, "Name")
                    If PBS.getO(pbsO, 1, "Address1") > "" Then Custset.Fields("Address1").Value = PBS.getO(pbsO, 1, "Address1")
                    If PBS.getO(pbsO, 1, "Address2") > "" Then Custset.Fields("Address2").Value = PBS.getO(pbsO, 1, "Address2")
                    If PBS.getO(pbsO, 1, "Address3") > "" Then Custset.Fields("Address3").Value = PBS.getO(pbsO, 1, "Address3")
                    ' A customer created here gets RptCode "X", which also feeds the COD and Area
                    ' tests further down.
                    Custset.Fields("RptCode").Value = "X"
                    Custset.Update()
                    ' Seek again so Custset points at the new row and NoMatch turns False.
                    Custset.Seek("=", Trim(PBS.getO(pbsO, 1, "BillTo")))
                End If
            End If

            If Custset.NoMatch Then
                Throw New Exception("Customer " & Trim(PBS.getO(pbsO, 1, "BillTo")) & " not Found...")
            End If
            ' CustCode comes from pbsO's CustCode, not from BillTo, and Left cuts it to the column
            ' width.
            PbsSet.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), PbsSet.Fields("CustCode").Size)
            ' From here on a blank pbsO value skips the write, so on a recalled record the stored
            ' value is kept rather than cleared.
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
            ' Dates are written as text in dd/MMM/yyyy form, e.g. 05/Mar/2024 style, not as date
            ' values.
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            If Trim(PBS.getO(pbsO, 1, "Courier")) > "" Then PbsSet.Fields("Courier").Value = Left(Trim(PBS.getO(pbsO, 1, "Courier")), PbsSet.Fields("Courier").Size)
            If Trim(PBS.getO(pbsO, 1, "ConNote")) > "" Then PbsSet.Fields("ConNote").Value = Left(Trim(PBS.getO(pbsO, 1, "ConNote")), PbsSet.Fields("ConNote").Size)
            If Trim(PBS.getO(pbsO, 1, "Cartons")) > "" Then PbsSet.Fields("Cartons").Value = Left(Trim(PBS.getO(pbsO, 1, "Cartons")), PbsSet.Fields("Cartons").Size)
            If Trim(PBS.getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "Weight")) > "" Then PbsSet.Fields("Weight").Value = Left(Trim(PBS.getO(pbsO, 1, "Weight")), PbsSet.Fields("Weight").Size)
            ' Reference may be overwritten three more times below: by SalesMan, by BankReference
            ' for cheques, and by pbsO's Reference, in that order.
            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)

            ' When the setting is on, a non-blank SalesMan replaces the Reference just written.
            If Pbsinfoset.Fields("EnforceInvoiceSalesperson").Value = True Then
                If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then
                    PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsSet.Fields("Reference").Size)
                End If
            End If
            ' The Id prefix follows InvType; for any other InvType no Id is set here and the Id
            ' already in the record is what PostingID and _TransactionID receive.
            If InvType = "I" Or InvType = "C" Then PbsSet.Fields("Id").Value = "IE" & Trim(InvoiceNo)
            If InvType = "Q" Then PbsSet.Fields("Id").Value = "QT" & Trim(InvoiceNo)
            If InvType = "J" Then PbsSet.Fields("Id").Value = "JC" & Trim(InvoiceNo)
            PostingID = PbsSet.Fields("Id").Value 'iim v5.37
            _TransactionID = PbsSet.Fields("Id").Value

            If trnSource > "" Then PbsSet.Fields("Source").Value = trnSource


            ' Message is written again after the tax columns with the same rule, so that later
            ' write is the one saved.
            If Trim(Note) > "" Then
                PbsSet.Fields("Message").Value = Left(Note & "", PbsSet.Fields("Message").Size) ''iim v5.2 Note variable now common to PbsUpdate
            Else
                PbsSet.Fields("Message").Value = DBNull.Value
            End If

            ' The & "" turns a DBNull column into an empty string so Trim and Left do not fail;
            ' Phone is stored in Ship and Fax in Arrival.
            If Trim(Custset.Fields("Terms").Value & "") > "" Then PbsSet.Fields("Note1").Value = Left(Custset.Fields("Terms").Value & "", PbsSet.Fields("Note1").Size)
            If Trim(Custset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PbsSet.Fields("Ship").Size)
            If Trim(Custset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("Arrival").Value = Left(Custset.Fields("Fax").Value & "", PbsSet.Fields("Arrival").Size)

            ' Invoices and credits keep the number in Invno and take PackSlip from pbsO; quotes
            ' and job cards store their number in PackSlip instead.
            If InvType = "I" Or InvType = "C" Then
                PbsSet.Fields("Invno").Value = InvoiceNo
                If Trim(PBS.getO(pbsO, 1, "PackSlip")) > "" Then PbsSet.Fields("PackSlip").Value = Left(Trim(PBS.getO(pbsO, 1, "PackSlip")), PbsSet.Fields("PackSlip").Size)
            Else
                PbsSet.Fields("PackSlip").Value = InvoiceNo
            End If
            If InvType = "I" Or InvType = "C" Then PbsSet.Fields("TrnType").Value = "IE"
            If InvType = "Q" Then PbsSet.Fields("TrnType").Value = "QT"
            If InvType = "J" Then PbsSet.Fields("TrnType").Value = "JC"

            ' A customer with a GLCode is marked internal and treated as fully paid: InvPaid
            ' becomes Total, so Unpaid below works out to 0.
            If Trim(Custset.Fields("GLCode").Value & "") > "" Then
                PbsSet.Fields("Internal").Value = True '2799int
                InvPaid = Total
            Else
                PbsSet.Fields("Internal").Value = False
            End If

            If Trim(PBS.getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then ' Exempt entire Invoice
                'Tax amount should go to TaxF. TaxF is total tax.
                SalesTax = 0
            End If


            If InvType = "J" Then
                PbsSet.Fields("JobNo").Value = InvoiceNo
            End If
            ' A plain invoice takes JobNo from pbsO's ID when given, while a job card uses its own
            ' number.
            If InvType = "I" Then  'iim v4.76
                If Trim(PBS.getO(pbsO, 1, "ID")) > "" Then  'iim v4.76
                    PbsSet.Fields("JobNo").Value = Trim(PBS.getO(pbsO, 1, "ID"))  'iim v4.76
                End If
            End If

            ' Subtotal covers parts and labour only; freight is kept apart, while its tax is part
            ' of SalesTax and GST, which both get the same sum.
            PbsSet.Fields("Subtotal").Value = (partSubtotal + laboursubtotal) * multiply
            PbsSet.Fields("SalesTax").Value = (partSalestax + laboursalestax + freightSalestax) * multiply
            PbsSet.Fields("GST").Value = (partSalestax + laboursalestax + freightSalestax) * multiply

            PbsSet.Fields("Freight").Value = freightSubtotal * multiply
            PbsSet.Fields("Labour").Value = laboursubtotal * multiply
            PbsSet.Fields("Parts").Value = partSubtotal * multiply

            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Trim(PBS.getO(pbsO, 1, "GLCode"))
            If Trim(PBS.getO(pbsO, 1, "CurrentDept")) > "" Then PbsSet.Fields("DeptCode").Value = Trim(PBS.getO(pbsO, 1, "CurrentDept"))
            PbsSet.Fields("Total").Value = Val(Total) * multiply
            ' Unpaid is Total less paid, both signed: a credit note with Total 50 and InvPaid 20
            ' gives Paid -20 and Unpaid -50 - (-20) = -30. Quotes and job cards store zeros.
            If InvType = "I" Or InvType = "C" Then
                PbsSet.Fields("Paid").Value = InvPaid * multiply
                PbsSet.Fields("Received").Value = InvPaid * multiply
                PbsSet.Fields("Unpaid").Value = Val(Total) * multiply - InvPaid * multiply
            Else
                PbsSet.Fields("Paid").Value = 0
                PbsSet.Fields("Received").Value = 0
                PbsSet.Fields("Unpaid").Value = 0
            End If
            PbsSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Profit").Value = InvProfit * multiply
            PbsSet.Fields("COGS").Value = COGS * multiply
            PbsSet.Fields("NSCOGS").Value = NSCOGS * multiply
            PbsSet.Fields("RetailTax").Value = RetailTax * multiply 'iim v4.6L            

            ' The text EntryDate is checked, but EntryDateDT is what is written; without a valid
            ' EntryDate the posting date is used.
            If IsDate(EntryDate) Then
                PbsSet.Fields("EntryDate").Value = EntryDateDT.ToString("dd/MMM/yyyy")
            Else
                PbsSet.Fields("EntryDate").Value = PBSDateDT.ToString("dd/MMM/yyyy") 'v4.58
            End If
            If COReference > "" Then PbsSet.Fields("COReference").Value = COReference

            ' Each tax bucket takes the credit sign; for an EXEMPT invoice only TaxF is non-zero.
            PbsSet.Fields("TaxA").Value = taxAamount * multiply
            PbsSet.Fields("TaxB").Value = taxBamount * multiply
            PbsSet.Fields("TaxC").Value = taxCamount * multiply
            PbsSet.Fields("TaxD").Value = taxDamount * multiply
            PbsSet.Fields("TaxE").Value = taxEamount * multiply
            PbsSet.Fields("TaxF").Value = taxFamount * multiply
            PbsSet.Fields("TaxG").Value = taxGamount * multiply
            PbsSet.Fields("TaxH").Value = taxHamount * multiply
            PbsSet.Fields("Status").Value = InvType

            If Note > "" Then
                PbsSet.Fields("Message").Value = Trim(Left(Note & "", PbsSet.Fields("Message").Size)) ''iim v5.2 Note variable now common to PbsUpdate
            Else
                PbsSet.Fields("Message").Value = DBNull.Value
            End If

            ' A payment method the PBS check rejects forces Paymethod 9, which is shown as
            ' "Account" below.
            If Not PBS.isPaymentValid(PBS.getO(pbsO, 1, "Paymethod"), "") Then
                Paymethod = 9
            End If

            ' Cheque details are stored only for Paymethod 8; BankReference overwrites Reference,
            ' which the next statement may overwrite again.
            If Paymethod = 8 Then 'CHQ
                If Trim(PBS.getO(pbsO, 1, "Drawer")) > "" Then PbsSet.Fields("Drawer").Value = Left(Trim(PBS.getO(pbsO, 1, "Drawer")), PbsSet.Fields("Drawer").Size)
                If Trim(PBS.getO(pbsO, 1, "Bank")) > "" Then PbsSet.Fields("Bank").Value = Left(Trim(PBS.getO(pbsO, 1, "Bank")), PbsSet.Fields("Bank").Size)
                If Trim(PBS.getO(pbsO, 1, "Branch")) > "" Then PbsSet.Fields("Branch").Value = Left(Trim(PBS.getO(pbsO, 1, "Branch")), PbsSet.Fields("Branch").Size)
                If Trim(PBS.getO(pbsO, 1, "BankReference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "BankReference")), PbsSet.Fields("Reference").Size)
            End If
            'Reference of the Payment Card. "American Express, 123456789012345"
            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)

            ' Any method other than account marks Disputed "I" and the posting date as Lastpaid;
            ' AllowCashDisc of 0 then forces Disputed to "N" whatever the method.
            If Paymethod <> 9 Then
                PbsSet.Fields("Disputed").Value = "I"
                PbsSet.Fields("Lastpaid").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            End If
            If AllowCashDisc = 0 Then
                PbsSet.Fields("Disputed").Value = "N"
            End If

            PbsSet.Fields("Rounding").Value = RoundingAmount

            ' Paymethod 0 takes its label from the first letter of pbsO's PayMethod; otherwise
            ' fixed labels apply, e.g. Paymethod 3 falls in 2 to 6 and gives "Card".
            If Paymethod = 0 Then
                PbsSet.Fields("RefNote").Value = PBS.getPaymentName(Left(Trim(PBS.getO(pbsO, 1, "PayMethod")), 1))
            Else
                If Paymethod = 9 Then PbsSet.Fields("RefNote").Value = "Account"
                If Paymethod = 8 Then PbsSet.Fields("RefNote").Value = "Cheque"
                If Paymethod = 1 Then PbsSet.Fields("RefNote").Value = "Cash"
                If Paymethod = 7 Then PbsSet.Fields("RefNote").Value = "Direct"
                If Paymethod > 1 And Paymethod < 7 Then PbsSet.Fields("RefNote").Value = "Card"
            End If

            ' "COD" or "C.O.D." anywhere in the customer's Terms or RptCode overrides the RefNote
            ' chosen above.
            If InStr(Custset.Fields("Terms").Value & "", "COD") > 0 Or InStr(Custset.Fields("Terms").Value & "", "C.O.D.") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "COD") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "C.O.D.") > 0 Then PbsSet.Fields("RefNote").Value = "COD"

            PbsSet.Fields("PmtMethod").Value = Left(Trim(PBS.getO(pbsO, 1, "PayMethod")), 1)

            ' Tendered and Change also take the credit sign.
            PbsSet.Fields("Tendered").Value = Tendered * multiply
            PbsSet.Fields("Change").Value = Change * multiply

            ' These five values come straight from pbsO through PBS.fnVal and are not
            ' sign-adjusted.
            PbsSet.Fields("CashDiscRate").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))
            PbsSet.Fields("CashDiscAmount").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount"))
            PbsSet.Fields("CommRate").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CommRate"))
            PbsSet.Fields("CommAmount").Value = PBS.fnVal(PBS.getO(pbsO, 1, "CommAmount"))
            PbsSet.Fields("PayDays").Value = PBS.fnVal(PBS.getO(pbsO, 1, "PayDays"))

            PbsSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            PbsSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            'WorkShop V2
            If Trim(PBS.getO(pbsO, 1, "InvoicedBy")) > "" Then PbsSet.Fields("InvoicedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "InvoicedBy")), PbsSet.Fields("InvoicedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "CheckedBy")) > "" Then PbsSet.Fields("CheckedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "CheckedBy")), PbsSet.Fields("CheckedBy").Size)
            PbsSet.Fields("Items").Value = Items
            PbsSet.Fields("Pbstime").Value = Now
            ' ShiftNo stored is one more than the Infoset value; a blank Infoset ShiftNo gives 1.
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1

            ' Discount notes are built only when both a rate and pay days are positive. The format
            ' "$####0.#0" shows two decimals, so a rounded amount of 12.3 with rate 2.5 gives
            ' Note4 "A 2.5% discount of $12.30 applies if paid by " plus PayDate, cut to the
            ' column size.
            If PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate")) > 0 And PBS.fnVal(PBS.getO(pbsO, 1, "PayDays")) > 0 Then
                PbsSet.Fields("Note4").Value = "A " & Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) &
                "% discount of " & Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " "
                ' Note4 is first written without the Left cut, then read back here, joined with
                ' the PayDate text and cut to size.
                myStr1 = PbsSet.Fields("Note4").Value & "applies if paid by " & PBS.getO(pbsO, 1, "PayDate") & "."
                PbsSet.Fields("Note4").Value = Left(myStr1, PbsSet.Fields("Note4").Size)
                PbsSet.Fields("Note3").Value = Trim(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscRate"))) & "% disc-" &
                Format(PBS.Rounding(PBS.fnVal(PBS.getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " Due " & PBS.getO(pbsO, 1, "PayDate")
            End If

            ' Area rules run in order and the last that applies wins: consignment list, then
            ' CsgnWH for the "PX" industry style, then the customer's RptCode when CutYN is on.
            If Trim(CsgnList) > "" Then
                PbsSet.Fields("Area").Value = Trim(CsgnList)
            End If
            If UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) = "PX" Then
                PbsSet.Fields("Area").Value = CsgnWH
            End If

            If Infoset.Fields("CutYN").Value = True And Trim(Custset.Fields("RptCode").Value & "") > "" Then
                PbsSet.Fields("Area").Value = Custset.Fields("RptCode").Value & ""
            End If

            If Trim(Custset.Fields("Terms").Value & "") > "" Then PbsSet.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", PbsSet.Fields("Terms").Size)

            ' The user ID is cut using the "UserId" spelling of the column name.
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser & "", PbsSet.Fields("UserId").Size)
            If Trim(PBS.getO(pbsO, 1, "COUserID")) > "" Then PbsSet.Fields("OrderUserID").Value = Left(Trim(PBS.getO(pbsO, 1, "COUserID")) & "", PbsSet.Fields("OrderUserID").Size)

            ' GLStatus "PBS" is set only for invoices and credit notes when GL sales posting is
            ' on; otherwise the column is left untouched.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And (InvType = "I" Or InvType = "C") Then
                PbsSet.Fields("GLStatus").Value = "PBS"
            End If
            PbsSet.Fields("EnteredFrom").Value = "WI"

            ' BatchNo is given only to new records, so a recalled record keeps its first batch.
            If RecalledID = "" Then
                PbsSet.Fields("BatchNo").Value = recBatchNo
            End If
            If Trim(Custset.Fields("ABN").Value & "") > "" Then PbsSet.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", PbsSet.Fields("ABN").Size))

            ' A non-blank AuthCode replaces the SalesMan written earlier and is cut to the
            ' column size.
            If Trim(PBS.getO(pbsO, 1, "AuthCode")) > "" Then PbsSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "AuthCode")), PbsSet.Fields("SalesMan").Size)

            ' Mechanic codes and hours are stored as trimmed text cut to the column width, in four
            ' fixed pairs.
            If Trim(PBS.getO(pbsO, 1, "MechCode1")) > "" Then PbsSet.Fields("Mech1").Value = Left(Trim(PBS.getO(pbsO, 1, "MechCode1")), PbsSet.Fields("Mech1").Size)
            If Trim(PBS.getO(pbsO, 1, "MechHours1")) > "" Then PbsSet.Fields("MechHr1").Value = Left(Trim(PBS.getO(pbsO, 1, "MechHours1")), PbsSet.Fields("MechHr1").Size)
            If Trim(PBS.getO(pbsO, 1, "MechCode2")) > "" Then PbsSet.Fields("Mech2").Value = Left(Trim(PBS.getO(pbsO, 1, "MechCode2")), PbsSet.Fields("Mech2").Size)
            If Trim(PBS.getO(pbsO, 1, "MechHours2")) > "" Then PbsSet.Fields("MechHr2").Value = Left(Trim(PBS.getO(pbsO, 1, "MechHours2")), PbsSet.Fields("MechHr2").Size)
            If Trim(PBS.getO(pbsO, 1, "MechCode3")) > "" Then PbsSet.Fields("Mech3").Value = Left(Trim(PBS.getO(pbsO, 1, "MechCode3")), PbsSet.Fields("Mech3").Size)
            If Trim(PBS.getO(pbsO, 1, "MechHours3")) > "" Then PbsSet.Fields("MechHr3").Value = Left(Trim(PBS.getO(pbsO, 1, "MechHours3")), PbsSet.Fields("MechHr3").Size)
            If Trim(PBS.getO(pbsO, 1, "MechCode4")) > "" Then PbsSet.Fields("Mech4").Value = Left(Trim(PBS.getO(pbsO, 1, "MechCode4")), PbsSet.Fields("Mech4").Size)
            If Trim(PBS.getO(pbsO, 1, "MechHours4")) > "" Then PbsSet.Fields("MechHr4").Value = Left(Trim(PBS.getO(pbsO, 1, "MechHours4")), PbsSet.Fields("MechHr4").Size)
            If Trim(PBS.getO(pbsO, 1, "Kilometers")) > "" Then PbsSet.Fields("Kilometers").Value = Left(Trim(PBS.getO(pbsO, 1, "Kilometers")), PbsSet.Fields("Kilometers").Size)


            ' Unlike most fields, a blank JobStatus or JobSummary clears the stored value to
            ' DBNull.
            If Trim(PBS.getO(pbsO, 1, "JobStatus")) > "" Then PbsSet.Fields("JobStatus").Value = Left(Trim(PBS.getO(pbsO, 1, "JobStatus")), PbsSet.Fields("JobStatus").Size) Else PbsSet.Fields("JobStatus").Value = DBNull.Value
            If Trim(PBS.getO(pbsO, 1, "JobSummary")) > "" Then PbsSet.Fields("JobDescription").Value = Left(Trim(PBS.getO(pbsO, 1, "JobSummary")), PbsSet.Fields("JobDescription").Size) Else PbsSet.Fields("JobDescription").Value = DBNull.Value
            If Trim(PBS.getO(pbsO, 1, "EstimatedHrs")) > "" Then PbsSet.Fields("JobHours").Value = Left(Trim(PBS.getO(pbsO, 1, "EstimatedHrs")), PbsSet.Fields("JobHours").Size)

            ' The print flags are set only when pbsO has a value, using PBS.fnTrue to turn the
            ' text into a flag.
            If Trim(PBS.getO(pbsO, 1, "PrintPartNumber")) > "" Then PbsSet.Fields("WSPrintParts").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintPartNumber"))
            If Trim(PBS.getO(pbsO, 1, "PrintPartQty")) > "" Then PbsSet.Fields("WSPrintPartQty").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintPartQty"))
            If Trim(PBS.getO(pbsO, 1, "PrintLabHours")) > "" Then PbsSet.Fields("WSPrintLabHours").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintLabHours"))
            If Trim(PBS.getO(pbsO, 1, "PrintLineTotals")) > "" Then PbsSet.Fields("WSPrintLineTotals").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintLineTotals"))
            If Trim(PBS.getO(pbsO, 1, "PrintServiceNote")) > "" Then PbsSet.Fields("WSPrintServiceNotes").Value = PBS.fnTrue(PBS.getO(pbsO, 1, "PrintServiceNote"))

            ' Businfoset gets LastUID from PbsSet's UID as it stands before PbsSet is saved, and
            ' is saved first; if the PbsSet update then fails, the BusInfo change has already been
            ' written.
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            Businfoset.Fields("LastUID").Value = Val(PbsSet.Fields("UID").Value & "")

            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)

            ' Only this update saves the header; every throw before it leaves the method without
            ' reaching it.
            If UpdateRec(PbsSet) = False Then
                Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            End If

            Return True
        Catch ex As Exception
            ' Log the error and keep its message.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' Callers read PBS.errorMessage after a False return to show the reason.
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
