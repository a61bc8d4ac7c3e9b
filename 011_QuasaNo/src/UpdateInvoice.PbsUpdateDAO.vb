' Writes one sales transaction record to PbsSet through DAO. It takes header values from row 1 of
' pbsO, line items from stkO, the customer from Custset, and settings from Pbsinfoset and Infoset.
' Line nett amounts are summed into eight tax-code buckets, and the customer is found, or created
' when _PostingUID is positive. PbsSet is then filled field by field, with amounts negated for
' credits. The new UID is copied into Businfoset before PbsSet is saved. A credit applied to an
' earlier invoice then adjusts both transactions and writes two InvPmtSet rows; any failure is
' logged, copied to errorMessage and returned as False.
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateInvoice
    ''' <summary>
    ''' Returns True only when every step reaches the end. The class-level values it reads, such as
    ''' InvType, Total, SubTotal, InvoiceNo and Paymethod, must be set before the call. It can also
    ''' change Freight, InvPaid, SalesTax, Paymethod, PostingID and _TransactionID as side effects.
    ''' </summary>
    Private Function PbsUpdateDAO() As Boolean

        Try

            Dim I As Integer

            Dim InvTax As Double
            Dim InvFreightnTax As Double

            Dim TaxA As Double = 0
            Dim TaxB As Double = 0
            Dim TaxC As Double = 0
            Dim TaxD As Double = 0
            Dim TaxE As Double = 0
            Dim TaxF As Double = 0
            Dim TaxG As Double = 0
            Dim TaxH As Double = 0

            Dim sign As Integer
            sign = 1

            Dim TaxCode As String
            Dim amt As Double

            ' Credits (InvType C) store every money field negated, e.g. a Total of "50" is written
            ' as -50.
            If InvType = "C" Then sign = -1

            ' Row 0 of stkO is skipped and rows 1 to the last are summed by tax code; an array
            ' with one element leaves all eight buckets at zero.
            For I = 1 To stkO.Length - 1
                TaxCode = Trim(getO(stkO, I, "TaxCode"))
                amt = Val(getO(stkO, I, "Nett"))
                ' Codes sorting before A or after H, including a blank code, are counted under G.
                ' A longer code such as "AB" sorts inside that range, so it is not remapped and
                ' matches none of the eight tests below.
                If TaxCode < "A" Or TaxCode > "H" Then TaxCode = "G"

                If TaxCode = "A" Then TaxA += amt
                If TaxCode = "B" Then TaxB += amt
                If TaxCode = "C" Then TaxC += amt
                If TaxCode = "D" Then TaxD += amt
                If TaxCode = "E" Then TaxE += amt
                If TaxCode = "F" Then TaxF += amt
                If TaxCode = "G" Then TaxG += amt
                If TaxCode = "H" Then TaxH += amt
            Next
            ' An EXEMPT tax number replaces the line tallies: the whole invoice Total goes into
            ' TaxF and the other seven buckets are zeroed, e.g. a Total of 220 gives TaxF 220.
            If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then
                TaxF = Val(Total)
                TaxA = 0
                TaxB = 0
                TaxC = 0
                TaxD = 0
                TaxE = 0
                TaxG = 0
                TaxH = 0
            End If

            ' Recall R edits the current PbsSet record instead of adding one, so any optional
            ' field below that is left blank keeps the value already stored.
            If Recall = "R" Then
                If EditRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
            Else
                If AddNewRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
            End If
            ' Custset must end up positioned on the customer, because later steps read its
            ' GSTExempt, Terms, Phone, Fax, ID, RptCode, GLCode and ABN from the current record.
            Custset.Seek("=", Trim(getO(pbsO, 1, "CustCode")))

            ' An unknown customer code can be created only when _PostingUID is positive; otherwise
            ' a missing customer ends the method at the NoMatch check below.
            If _PostingUID > 0 Then
                If Custset.NoMatch Then
                    Custset.AddNew()
                    Custset.Fields("CustCode").Value = Trim(getO(pbsO, 1, "CustCode"))
                    Custset.Fields("BillTo").Value = Trim(getO(pbsO, 1, "BillTo"))
                    If getO(pbsO, 1, "Name") > "" Then Custset.Fields("Name").Value = getO(pbsO, 1, "Name")
                    If getO(pbsO, 1, "Address1") > "" Then Custset.Fields("Address1").Value = getO(pbsO, 1, "Address1")
                    If getO(pbsO, 1, "Address2") > "" Then Custset.Fields("Address2").Value = getO(pbsO, 1, "Address2")
                    If getO(pbsO, 1, "Address3") > "" Then Custset.Fields("Address3").Value = getO(pbsO, 1, "Address3")
                    Custset.Fields("RptCode").Value = "X"

                    Custset.Update(1, False)
                    ' The seek is repeated because DAO does not move to the newly added row after
                    ' Update; a successful seek makes it current and clears NoMatch for the check
                    ' below.
                    Custset.Seek("=", Trim(getO(pbsO, 1, "CustCode")))
                End If
            End If

            If Custset.NoMatch Then Throw New Exception("Customer " & Trim(getO(pbsO, 1, "CustCode")) & " not Found...")

            ' For T transactions the bill-to account is looked up. If it has a GLCode, the whole
            ' Total counts as paid, so Unpaid is written as zero. Custset is then moved back to
            ' the customer so that later field reads use that record.
            If InvType = "T" Then
                Dim Costcode As String = Trim(getO(pbsO, 1, "CustCode"))
                Dim Billto As String = Trim(getO(pbsO, 1, "BillTo"))
                ' An empty trimmed BillTo sorts at or below ten spaces, so the lookup falls back
                ' to the customer code.
                If Billto <= Space(10) Then Billto = Costcode
                Custset.Seek("=", Billto)
                If Not Custset.NoMatch Then
                    If Trim(Custset.Fields("GLCode").Value & "") > "" Then
                        InvPaid = Val(Total)
                    End If
                End If
                Custset.Seek("=", Costcode)
            End If

            ' Val turns a blank or non-numeric Freight into 0, which skips the tax branch below.
            Freight = Val(getO(pbsO, 1, "Freight"))
            InvFreightnTax = Val(Freight)
            InvTax = 0

            ' Freight is reduced to an amount without tax only when GSTInvPrice is -1 and the
            ' customer is not GST exempt. With PrimaryGSTRate 10, a freight of 110 becomes 110 /
            ' 1.1 = 100; otherwise the stored freight equals the input.
            If Freight <> 0 And Custset.Fields("GSTExempt").Value = False Then
                If GSTInvPrice = -1 Then
                    InvFreightnTax = Val(Freight) / ((100 + PrimaryGSTRate) / 100)
                    InvTax = Val(Freight) / ((100 + PrimaryGSTRate) / 100) * PrimaryGSTRate / 100
                Else
                    InvFreightnTax = Val(Freight)
                    InvTax = Val(Freight) * ((100 + PrimaryGSTRate) / 100)
                End If
            End If

            ' Text values are trimmed and cut to the column's Size so that long input is truncated
            ' to fit. A blank optional value skips its assignment, leaving any existing value in
            ' place.
            PbsSet.Fields("CustCode").Value = Left(Trim(getO(pbsO, 1, "CustCode")), PbsSet.Fields("CustCode").Size)
            If Trim(getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Left(Trim(getO(pbsO, 1, "BillTo")), PbsSet.Fields("BillTo").Size)
            If Trim(getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            If Trim(getO(pbsO, 1, "DelNme")) > "" Then PbsSet.Fields("DelNme").Value = Left(Trim(getO(pbsO, 1, "DelNme")), PbsSet.Fields("DelNme").Size)
            If Trim(getO(pbsO, 1, "DelAd1")) > "" Then PbsSet.Fields("DelAd1").Value = Left(Trim(getO(pbsO, 1, "DelAd1")), PbsSet.Fields("DelAd1").Size)
            If Trim(getO(pbsO, 1, "DelAd2")) > "" Then PbsSet.Fields("DelAd2").Value = Left(Trim(getO(pbsO, 1, "DelAd2")), PbsSet.Fields("DelAd2").Size)
            If Trim(getO(pbsO, 1, "DelAd3")) > "" Then PbsSet.Fields("DelAd3").Value = Left(Trim(getO(pbsO, 1, "DelAd3")), PbsSet.Fields("DelAd3").Size)
            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Left(Trim(getO(pbsO, 1, "OrderNo")), PbsSet.Fields("OrderNo").Size)
            If Trim(getO(pbsO, 1, "PackSlip")) > "" Then PbsSet.Fields("PackSlip").Value = Left(Trim(getO(pbsO, 1, "PackSlip")), PbsSet.Fields("PackSlip").Size)
            If Trim(getO(pbsO, 1, "TaxNumber")) > "" Then PbsSet.Fields("TaxNumber").Value = Left(Trim(getO(pbsO, 1, "TaxNumber")), PbsSet.Fields("TaxNumber").Size)
            If Trim(getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), PbsSet.Fields("SalesMan").Size)
            ' Dates are stored as text in dd/MMM/yyyy form, with the month abbreviation taken from
            ' the current culture.
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            If Trim(getO(pbsO, 1, "Courier")) > "" Then PbsSet.Fields("Courier").Value = Left(Trim(getO(pbsO, 1, "Courier")), PbsSet.Fields("Courier").Size)
            If Trim(getO(pbsO, 1, "ConNote")) > "" Then PbsSet.Fields("ConNote").Value = Left(Trim(getO(pbsO, 1, "ConNote")), PbsSet.Fields("ConNote").Size)
            If Trim(getO(pbsO, 1, "Cartons")) > "" Then PbsSet.Fields("Cartons").Value = Left(Trim(getO(pbsO, 1, "Cartons")), PbsSet.Fields("Cartons").Size)
            If Trim(getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(getO(pbsO, 1, "Weight")) > "" Then PbsSet.Fields("Weight").Value = Left(Trim(getO(pbsO, 1, "Weight")), PbsSet.Fields("Weight").Size)
            ' Reference can be written four times: here, from SalesMan when
            ' EnforceInvoiceSalesperson is on, from BankReference for cheques, and again from
            ' Reference further down. A non-blank Reference input is therefore the final value.
            If Trim(getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)

            If Trim(getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            If Pbsinfoset.Fields("EnforceInvoiceSalesperson").Value = True Then
                If Trim(getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), PbsSet.Fields("Reference").Size)
            End If

            ' The Id is a two-letter prefix plus the trimmed invoice number, e.g. InvType C with
            ' InvoiceNo " 123" gives IE123. An InvType other than I, C, T, X or Z leaves Id
            ' unchanged, and PostingID and _TransactionID copy whatever Id then holds.
            If InvType = "I" Or InvType = "C" Then PbsSet.Fields("Id").Value = "IE" & Trim(InvoiceNo)
            If InvType = "T" Then PbsSet.Fields("Id").Value = "TI" & Trim(InvoiceNo)
            If InvType = "X" Then PbsSet.Fields("Id").Value = "CG" & Trim(InvoiceNo)
            If InvType = "Z" Then PbsSet.Fields("Id").Value = "CC" & Trim(InvoiceNo)
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value

            If trnSource > "" Then PbsSet.Fields("Source").Value = trnSource

            If Trim(Note) > "" Then PbsSet.Fields("Message").Value = Left(Note & "", PbsSet.Fields("Message").Size)
            ' The customer's Terms, Phone, Fax and ID are copied into Note1, Ship, Arrival and
            ' JobStatus respectively, each cut to its column size.
            If Trim(Custset.Fields("Terms").Value & "") > "" Then PbsSet.Fields("Note1").Value = Left(Custset.Fields("Terms").Value & "", PbsSet.Fields("Note1").Size)
            If Trim(Custset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("Ship").Value = Left(Custset.Fields("Phone").Value & "", PbsSet.Fields("Ship").Size)
            If Trim(Custset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("Arrival").Value = Left(Custset.Fields("Fax").Value & "", PbsSet.Fields("Arrival").Size)
            If Trim(Custset.Fields("ID").Value & "") > "" Then PbsSet.Fields("JobStatus").Value = Left(Custset.Fields("ID").Value & "", PbsSet.Fields("JobStatus").Size)
            PbsSet.Fields("Invno").Value = InvoiceNo
            If InvType = "I" Or InvType = "C" Then PbsSet.Fields("TrnType").Value = "IE"
            If InvType = "T" Then PbsSet.Fields("TrnType").Value = "TI"
            If InvType = "T" And Trim(Custset.Fields("GLCode").Value & "") > "" Then PbsSet.Fields("Internal").Value = True

            If InvType = "X" Then PbsSet.Fields("TrnType").Value = "CG"
            If InvType = "Z" Then PbsSet.Fields("TrnType").Value = "CC"

            ' EXEMPT also clears the class-level SalesTax, so the SalesTax and GST columns below
            ' are both written as zero.
            If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then SalesTax = 0

            PbsSet.Fields("Subtotal").Value = Val(SubTotal) * sign
            PbsSet.Fields("SalesTax").Value = Val(SalesTax) * sign
            PbsSet.Fields("GST").Value = Val(SalesTax) * sign
            PbsSet.Fields("Freight").Value = InvFreightnTax * sign

            ' Labour adds InvLabour to Labour, and Parts is SubTotal less InvLabour. For example,
            ' SubTotal 200, InvLabour 50 and Labour 0 give Labour 50 and Parts 150, negated for
            ' credits.
            PbsSet.Fields("Labour").Value = (Val(Labour) + InvLabour) * sign
            PbsSet.Fields("Parts").Value = (Val(SubTotal) - InvLabour) * sign
            If Trim(getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Trim(getO(pbsO, 1, "GLCode"))
            If Trim(getO(pbsO, 1, "CurrentDept")) > "" Then PbsSet.Fields("DeptCode").Value = Trim(getO(pbsO, 1, "CurrentDept"))
            PbsSet.Fields("Total").Value = Val(Total) * sign
            PbsSet.Fields("Paid").Value = InvPaid * sign
            PbsSet.Fields("Received").Value = InvPaid * sign
            ' Unpaid is Total less InvPaid, with the sign applied to both; a credit of 50 with
            ' nothing paid stores Paid 0 and Unpaid -50.
            PbsSet.Fields("Unpaid").Value = Val(Total) * sign - InvPaid * sign
            PbsSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Profit").Value = InvProfit * sign
            PbsSet.Fields("COGS").Value = COGS * sign
            PbsSet.Fields("NSCOGS").Value = NSCOGS * sign
            PbsSet.Fields("RetailTax").Value = RetailTax * sign
            ' EntryDate is used only when its text parses as a date; otherwise the transaction
            ' date fills the column.
            If IsDate(EntryDate) Then
                PbsSet.Fields("EntryDate").Value = EntryDateDT.ToString("dd/MMM/yyyy")
            Else
                PbsSet.Fields("EntryDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            End If

            If COReference > "" Then PbsSet.Fields("COReference").Value = COReference
            PbsSet.Fields("TaxA").Value = TaxA * sign
            PbsSet.Fields("TaxB").Value = TaxB * sign
            PbsSet.Fields("TaxC").Value = TaxC * sign
            PbsSet.Fields("TaxD").Value = TaxD * sign
            PbsSet.Fields("TaxE").Value = TaxE * sign
            PbsSet.Fields("TaxF").Value = TaxF * sign
            PbsSet.Fields("TaxG").Value = TaxG * sign
            PbsSet.Fields("TaxH").Value = TaxH * sign

            PbsSet.Fields("Status").Value = InvType
            If Note > "" Then PbsSet.Fields("Message").Value = Trim(Left(Note & "", PbsSet.Fields("Message").Size))

            ' An invalid PayMethod code forces Paymethod 9, which below yields RefNote Account and
            ' skips the Disputed and Lastpaid stamps.
            If Not isPaymentValid(getO(pbsO, 1, "Paymethod"), "") Then
                Paymethod = 9 ' Account only
            End If

            If Paymethod = 8 Then 'Cheque
                If Trim(getO(pbsO, 1, "Drawer")) > "" Then PbsSet.Fields("Drawer").Value = Left(Trim(getO(pbsO, 1, "Drawer")), PbsSet.Fields("Drawer").Size)
                If Trim(getO(pbsO, 1, "Bank")) > "" Then PbsSet.Fields("Bank").Value = Left(Trim(getO(pbsO, 1, "Bank")), PbsSet.Fields("Bank").Size)
                If Trim(getO(pbsO, 1, "Branch")) > "" Then PbsSet.Fields("Branch").Value = Left(Trim(getO(pbsO, 1, "Branch")), PbsSet.Fields("Branch").Size)
                If Trim(getO(pbsO, 1, "BankReference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "BankReference")), PbsSet.Fields("Reference").Size)
            End If

            If Trim(getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)

            If Paymethod <> 9 Then
                PbsSet.Fields("Disputed").Value = "I"
                PbsSet.Fields("Lastpaid").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            End If

            If AllowCashDisc = 0 Then
                PbsSet.Fields("Disputed").Value = "N"
            End If

            PbsSet.Fields("Rounding").Value = RoundingAmount

            ' RefNote follows Paymethod: 0 looks up the name of the first PayMethod character, 1
            ' gives Cash, 2 to 6 Card, 7 Direct, 8 Cheque and 9 Account. Any other value leaves
            ' RefNote untouched.
            If Paymethod = 0 Then
                PbsSet.Fields("RefNote").Value = getPaymentName(Left(Trim(getO(pbsO, 1, "PayMethod")), 1))
            ElseIf Paymethod = 9 Then
                PbsSet.Fields("RefNote").Value = "Account"
            ElseIf Paymethod = 8 Then
                PbsSet.Fields("RefNote").Value = "Cheque"
            ElseIf Paymethod = 1 Then
                PbsSet.Fields("RefNote").Value = "Cash"
            ElseIf Paymethod = 7 Then
                PbsSet.Fields("RefNote").Value = "Direct"
            ElseIf Paymethod > 1 And Paymethod < 7 Then
                PbsSet.Fields("RefNote").Value = "Card"
            End If

            ' COD or C.O.D. anywhere in the customer's Terms or RptCode replaces whichever RefNote
            ' was chosen above.
            If InStr(Custset.Fields("Terms").Value & "", "COD") > 0 Or InStr(Custset.Fields("Terms").Value & "", "C.O.D.") > 0 Or
               InStr(Custset.Fields("RptCode").Value & "", "COD") > 0 Or InStr(Custset.Fields("RptCode").Value & "", "C.O.D.") > 0 Then
                PbsSet.Fields("RefNote").Value = "COD"
            End If

            ' PmtMethod keeps only the first character of the raw PayMethod input, independent of
            ' any Paymethod value forced above.
            PbsSet.Fields("PmtMethod").Value = Left(Trim(getO(pbsO, 1, "PayMethod")), 1)
            PbsSet.Fields("Tendered").Value = Tendered * sign
            PbsSet.Fields("Change").Value = Change * sign
            PbsSet.Fields("CashDiscRate").Value = fnVal(getO(pbsO, 1, "CashDiscRate"))
            PbsSet.Fields("FloorPlanCost").Value = TotalFloorPlanCost
            PbsSet.Fields("CashDiscAmount").Value = fnVal(getO(pbsO, 1, "CashDiscAmount"))

            PbsSet.Fields("CommRate").Value = fnVal(getO(pbsO, 1, "CommRate"))
            PbsSet.Fields("CommAmount").Value = fnVal(getO(pbsO, 1, "CommAmount"))
            PbsSet.Fields("PayDays").Value = fnVal(getO(pbsO, 1, "PayDays"))

            If PayDateDT > DateTime.MinValue Then PbsSet.Fields("Paydate").Value = PayDateDT.ToString("dd/MMM/yyyy")

            ' Period and Year are copied as text from the current PeriodNo and YearNo in Infoset.
            PbsSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            PbsSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""

            If Trim(getO(pbsO, 1, "InvoicedBy")) > "" Then PbsSet.Fields("InvoicedBy").Value = Left(Trim(getO(pbsO, 1, "InvoicedBy")), PbsSet.Fields("InvoicedBy").Size)
            If Trim(getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(getO(pbsO, 1, "CheckedBy")) > "" Then PbsSet.Fields("CheckedBy").Value = Left(Trim(getO(pbsO, 1, "CheckedBy")), PbsSet.Fields("CheckedBy").Size)
            PbsSet.Fields("Items").Value = Items
            PbsSet.Fields("Pbstime").Value = Now()
            ' ShiftNo is one past the value held in Infoset; Infoset itself is not changed here.
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1

            ' Both discount notes are written only when rate and pay days are positive. With rate
            ' 2.5 and a rounded amount of 12.35, Note4 becomes "A 2.5% discount of $12.35 applies
            ' if paid by " plus the PayDate text, cut to size after the whole sentence is built.
            ' Note3 becomes "2.5% disc-$12.35 Due " plus the same text.
            If fnVal(getO(pbsO, 1, "CashDiscRate")) > 0 And fnVal(getO(pbsO, 1, "PayDays")) > 0 Then
                PbsSet.Fields("Note4").Value = "A " & Trim(fnVal(getO(pbsO, 1, "CashDiscRate"))) & "% discount of " & Format(Rounding(fnVal(getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " "
                Dim noteline3 As String = PbsSet.Fields("Note4").Value & "applies if paid by " & getO(pbsO, 1, "PayDate") & "."
                PbsSet.Fields("Note4").Value = Left(noteline3, PbsSet.Fields("Note4").Size)
                PbsSet.Fields("Note3").Value = Trim(fnVal(getO(pbsO, 1, "CashDiscRate"))) & "% disc-" & Format(Rounding(fnVal(getO(pbsO, 1, "CashDiscAmount")), RoundTo), "$####0.#0") & " Due " & getO(pbsO, 1, "PayDate")
            End If

            ' Area rules apply in rising priority, each later one overwriting the earlier:
            ' CsgnList, then CsgnFrom for X transfers, then CsgnWH for the PX industry style, then
            ' the customer RptCode when CutYN is on.
            If Trim(CsgnList) > "" Then PbsSet.Fields("Area").Value = Trim(CsgnList)

            ' For X transfers, ToArea is the destination list. It becomes TRNST when
            ' isTransitAreaDAO returns -1 and the destination's area record has UseTransitArea
            ' set.
            If InvType = "X" Then
                PbsSet.Fields("Area").Value = CsgnFrom
                PbsSet.Fields("ToArea").Value = Trim(CsgnList)
                If isTransitAreaDAO(CsgnFrom, CsgnList) = -1 Then
                    CsgnAreaSet.Seek("=", CsgnList)
                    If Not CsgnAreaSet.NoMatch Then If CsgnAreaSet.Fields("UseTransitArea").Value = True Then PbsSet.Fields("ToArea").Value = "TRNST"
                End If
            End If
            If UCase(Trim(Pbsinfoset.Fields("IndustryStyle").Value & "")) = "PX" Then
                PbsSet.Fields("Area").Value = CsgnWH
            End If

            If Infoset.Fields("CutYN").Value = True And Trim(Custset.Fields("RptCode").Value & "") > "" Then PbsSet.Fields("Area").Value = Custset.Fields("RptCode").Value & ""
            If Trim(Custset.Fields("Terms").Value & "") > "" Then PbsSet.Fields("Terms").Value = Left(Custset.Fields("Terms").Value & "", PbsSet.Fields("Terms").Size)
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser & "", PbsSet.Fields("UserId").Size)
            If Trim(getO(pbsO, 1, "COUserID")) > "" Then PbsSet.Fields("OrderUserID").Value = Left(Trim(getO(pbsO, 1, "COUserID")) & "", PbsSet.Fields("OrderUserID").Size)
            If Pbsinfoset.Fields("GLSalesYN").Value = True Then PbsSet.Fields("GLStatus").Value = "PBS"

            PbsSet.Fields("EnteredFrom").Value = "IE"

            PbsSet.Fields("BatchNo").Value = recBatchNo

            If Trim(Custset.Fields("ABN").Value & "") > "" Then PbsSet.Fields("ABN").Value = Trim(Left(Custset.Fields("ABN").Value & "", PbsSet.Fields("ABN").Size))

            ' A non-blank AuthCode replaces the SalesMan written earlier from the input.
            If Trim(getO(pbsO, 1, "AuthCode")) > "" Then
                PbsSet.Fields("SalesMan").Value = Trim(getO(pbsO, 1, "AuthCode"))
            End If

            If Trim(getO(pbsO, 1, "InterCompanyStatus")) > "" Then PbsSet.Fields("FileStatus").Value = Trim(getO(pbsO, 1, "InterCompanyStatus"))

            ' Businfoset.LastUID takes the UID of the pending PbsSet record, read before PbsSet
            ' itself is saved on the following step.
            EditRec(Businfoset)

            Businfoset.Fields("LastUID").Value = Val(PbsSet.Fields("UID").Value & "")
            UpdateRec(Businfoset)

            ' Saving PbsSet is the final write for ordinary transactions; a failure here throws
            ' into the catch block, which returns False.
            If UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)

            Dim pbsrec As Recordset
            Dim sql As String

            ' A credit with ApplyInvoiceNo is matched against the earlier invoice. An invoice at
            ' Paid 0 / Unpaid 100 and a credit of 30 end as Paid 30 / Unpaid 70 on the invoice.
            ' The credit, saved above at Paid 0 / Unpaid -30, ends at Paid -30 / Unpaid 0.
            If InvType = "C" And ApplyInvoiceNo > "" Then
                Dim Ok1 As Boolean = False
                Dim Ok2 As Boolean = False

                ' update original invoice being adjusted

                If Activated999 Then
                    ' Single quotes in the invoice number and customer code are doubled so they
                    ' stay inside the SQL literals, and Activated999 picks the PBO or PBS schema.
                    sql = "Select * from PBO.Pbstrans where ID='IE" & Replace(Trim(ApplyInvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                Else
                    sql = "Select * from PBS.Pbstrans where ID='IE" & Replace(Trim(ApplyInvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                End If

                sql = setDBOpenString(sql, dbLocation)
                pbsrec = Pbsdb.OpenRecordset(sql)

                ' Only the first matching row is changed. If the earlier invoice is not found,
                ' nothing is applied and the credit stays as saved above.
                If pbsrec.RecordCount > 0 Then
                    pbsrec.MoveFirst()
                    If EditRec(pbsrec) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
                    pbsrec.Fields("Paid").Value = Val(pbsrec.Fields("Paid").Value & "") + Val(Total)
                    pbsrec.Fields("Unpaid").Value = Val(pbsrec.Fields("Unpaid").Value & "") - Val(Total)
                    pbsrec.Fields("Disputed").Value = "C"

                    ' Each side gets its own InvPmtSet row with ChequeNo APPLY and Reference CR
                    ' plus the credit number. This row carries +Total against the earlier invoice;
                    ' the second carries -Total against the credit.
                    If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                    InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    InvPmtSet.Fields("ApplyDate").Value = pbsrec.Fields("DueDate").Value & ""
                    InvPmtSet.Fields("CustSupp").Value = Trim(getO(pbsO, 1, "BillTo"))
                    InvPmtSet.Fields("Reference").Value = "CR" & Trim(InvoiceNo)
                    InvPmtSet.Fields("Amount").Value = Val(Total)
                    InvPmtSet.Fields("ChequeNo").Value = "APPLY"
                    InvPmtSet.Fields("Invno").Value = Trim(pbsrec.Fields("Invno").Value & "")
                    InvPmtSet.Fields("Batch").Value = recBatchNo
                    If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                    ' The payment row is saved before the transaction record, and a failure of
                    ' either throws.
                    If UpdateRec(pbsrec) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                    Ok1 = True
                End If
                pbsrec.Close()

                ' now update credit invoice
                If Ok1 Then
                    ' Reached only after the earlier invoice was updated; the credit is found by
                    ' the IE prefix that C transactions were given above.
                    If Activated999 Then
                        sql = "Select * from PBO.Pbstrans where ID='IE" & Replace(Trim(InvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                    Else
                        sql = "Select * from PBS.Pbstrans where ID='IE" & Replace(Trim(InvoiceNo), "'", "''") & "' and CustCode ='" & Replace(Trim(getO(pbsO, 1, "CustCode")), "'", "''") & "'"
                    End If
                    sql = setDBOpenString(sql, dbLocation)
                    pbsrec = Pbsdb.OpenRecordset(sql)

                    If pbsrec.RecordCount > 0 Then
                        pbsrec.MoveFirst()
                        If EditRec(pbsrec) = False Then Throw New Exception("Error PbsUpdate " & errorMessage)
                        pbsrec.Fields("Paid").Value = Val(pbsrec.Fields("Paid").Value & "") - Val(Total)
                        pbsrec.Fields("Unpaid").Value = Val(pbsrec.Fields("Unpaid").Value & "") + Val(Total)
                        pbsrec.Fields("Disputed").Value = "C"

                        If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                        InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        InvPmtSet.Fields("ApplyDate").Value = pbsrec.Fields("DueDate").Value & ""
                        InvPmtSet.Fields("CustSupp").Value = Trim(getO(pbsO, 1, "BillTo"))
                        InvPmtSet.Fields("Reference").Value = "CR" & Trim(InvoiceNo)
                        InvPmtSet.Fields("Amount").Value = Val(Total) * -1
                        InvPmtSet.Fields("ChequeNo").Value = "APPLY"
                        InvPmtSet.Fields("Invno").Value = Trim(pbsrec.Fields("Invno").Value & "")
                        InvPmtSet.Fields("Batch").Value = recBatchNo
                        If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                        If UpdateRec(pbsrec) = False Then Throw New Exception("Error PbsUpdate:InvPmt " & errorMessage)
                        Ok2 = True
                    End If
                    pbsrec.Close()
                End If
            End If

            PbsUpdateDAO = True

        Catch ex As Exception
            ' The error is logged under the class and method name and kept in errorMessage for the
            ' caller, which receives False.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            PbsUpdateDAO = False
        End Try

    End Function

End Class
