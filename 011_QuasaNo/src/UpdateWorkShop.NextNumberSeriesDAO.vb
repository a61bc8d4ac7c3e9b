' Hands out the next invoice, credit, quote or job number, reading and advancing counters held on
' shared recordsets: a per-area record in CsgnAreaSet when area numbering is on, otherwise the
' Infoset record. NextNumberSeriesDAO refreshes CsgnFrom, chooses between the two stores, seeks
' the area record by CsgnList (or CsgnFrom for "X"), and then either increments and saves a
' counter or only computes its next value. On a saving call tied to a posting (a positive
' _PostingUID and a non-empty _TransactionID), the number parsed from the transaction ID can
' replace the counter's value when the two are close. Besides the prefixed string it returns, the
' function leaves the chosen batch number in the shared recBatchNo field. Infoset and Businfoset
' are read and edited where they stand, so they must already be on the intended record before the
' call.
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms

Partial Friend Class UpdateWorkShop

#Region "Custom Queries"

    ''' <summary>
    ''' Returns the business prefix followed by the next number in the series chosen by QOI: "I" for
    ''' invoice, "C" for credit, "Q" for quote and "J" for job. UpdateCounter -1 increments and
    ''' saves the counter; any other value only previews the next number and writes nothing.
    ''' recBatchNo is set as a side effect whenever a counter is picked.
    ''' </summary>
    Function NextNumberSeriesDAO(QOI As String, UpdateCounter As Integer) As String
        ' Double because Val returns Double and the realignment compares these values directly.
        Dim snumber, snumberi As Double
        ' snumberi is only read after it has been reassigned from the transaction ID, so this zero
        ' never reaches a comparison; it only marks the value as unset on calls without a posting.
        snumberi = 0
        ' CsgnFrom is a class field, so this refresh happens on every call, in both modes, before
        ' any seek; only the "X" lookup below reads it here, and the new value stays in place for
        ' the rest of the class.
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
        ' Area numbering applies only when a consignment list is set and the business has
        ' CsgnInvoiceNumbers on; otherwise Infoset's counters are used. And does not
        ' short-circuit, so the business flag is read even when CsgnList is empty.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' The seek runs for every QOI, not just the four counter letters, so the area record
            ' is repositioned even on calls that end up changing nothing.
            Select Case QOI
                ' "X" looks up the CsgnFrom area instead of CsgnList. It matches none of the
                ' counter cases below, so no counter changes.
                Case "X"
                    CsgnAreaSet.Seek("=", CsgnFrom)
                Case Else
                    ' Every other letter, including I, C, Q and J, looks up the area named by
                    ' CsgnList, which the test above has already required to be non-empty.
                    CsgnAreaSet.Seek("=", CsgnList)
            End Select
            ' Every later CsgnAreaSet field read in this branch comes from the record this seek
            ' landed on.
            If CsgnAreaSet.NoMatch = False Then
                ' Only -1 writes to the records. The preview branch below picks the same counter
                ' but does no realignment with the transaction number.
                If UpdateCounter = -1 Then
                    Select Case QOI
                        ' The area's own InvoiceNo is used only when it reads as a positive
                        ' number; zero, empty or non-numeric text sends the call to the Infoset
                        ' counter in the Else branch, even though an area record matched.
                        Case "I"
                            ' Invoice Numbers.
                            If Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") > 0 Then
                                ' A failure here throws before any field of the area record is
                                ' assigned.
                                If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                                CsgnAreaSet.Fields("InvoiceNo").Value = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                                ' Reading the field back after the increment makes snumber equal
                                ' the stored value, e.g. a stored 500 becomes 501 in both.
                                snumber = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "")
                                ' This path advances the area's own Batchno, even when the number
                                ' is later realigned. Infoset's Recbatchno is left unchanged.
                                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                                CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                                ' Without a posting, the plain increment from above is both stored
                                ' and returned.
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    ' Prefix is trimmed before the test, so a prefix made only of
                                    ' spaces counts as empty and the ID slice is parsed unchanged.
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        ' Skip the first two characters of the transaction ID and
                                        ' read at most the next ten. Val reads leading digits
                                        ' only, so a non-numeric remainder yields 0, which is
                                        ' adopted only while the incremented counter is below 100.
                                        snumberi = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        ' Every occurrence of the business prefix is removed
                                        ' before Val, so a prefixed ID still parses. Example:
                                        ' prefix "AB" and ID "XXAB001234" give "AB001234", then
                                        ' "001234", then 1234.
                                        snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    ' Adopt the transaction's number only when it lies within 100
                                    ' of the freshly incremented value; the stored counter keeps
                                    ' the higher of it and its old value. Example: a counter of
                                    ' 500 gives 501; a transaction number of 498 returns 498 and
                                    ' keeps 500, while 650 is ignored and 501 is kept.
                                    If Math.Abs(snumberi - snumber) < 100 Then
                                        ' Math.Max with snumber - 1 stores a higher transaction
                                        ' number as the new counter and otherwise puts back the
                                        ' value from before this call's increment. Example:
                                        ' counter 500 and transaction number 520 store 520 and
                                        ' return 520, so the next call gives 521.
                                        CsgnAreaSet.Fields("InvoiceNo").Value = Math.Max(snumberi, snumber - 1)
                                        ' The transaction's number is returned even when it is
                                        ' below the counter. Example: counter 40 and an ID slice
                                        ' that parses to 0 give 41, then store 40 and return 0, so
                                        ' the result ends in "0".
                                        snumber = snumberi
                                    End If
                                End If
                                ' One UpdateRec saves the incremented or realigned counter
                                ' together with the new Batchno, so both reach the area record in
                                ' the same save.
                                If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                            Else
                                ' Failures to edit or save the main record throw, with
                                ' PBS.errorMessage attached.
                                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                                ' Fallback for an area whose InvoiceNo is not positive: the
                                ' Infoset counter is advanced instead, under the same realignment
                                ' rules as the area path.
                                Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                                snumber = Val(Infoset.Fields("InvoiceNo").Value & "")
                                ' Here the batch number comes from Infoset.Recbatchno, and the
                                ' matched area's Batchno stays as it was.
                                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                                Infoset.Fields("Recbatchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        snumberi = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    ' Unlike the non-area branch further down, there is no
                                    ' separate equality test; an equal value gives Max(n, n - 1) =
                                    ' n, so the field is still left as incremented.
                                    If Math.Abs(snumberi - snumber) < 100 Then
                                        Infoset.Fields("InvoiceNo").Value = Math.Max(snumberi, snumber - 1)
                                        snumber = snumberi
                                    End If
                                End If
                                ' Infoset's counter and Recbatchno are saved together; the area
                                ' record was never opened for edit on this path.
                                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                            End If
                    End Select
                    ' Each series sits in its own Select; QOI holds one value, so at most one of
                    ' the four blocks runs, and a letter outside I, C, Q and J runs none, editing
                    ' nothing and leaving snumber at 0.
                    Select Case QOI
                        ' Credit numbering follows the invoice block step for step, with CreditNo
                        ' in place of InvoiceNo and the same positive-counter test choosing area
                        ' or Infoset.
                        Case "C"
                            ' Credit Numbers.
                            If Val(CsgnAreaSet.Fields("CreditNo").Value & "") > 0 Then
                                If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                                CsgnAreaSet.Fields("CreditNo").Value = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                                snumber = Val(CsgnAreaSet.Fields("CreditNo").Value & "")
                                ' The area's single Batchno is advanced by credit calls too, so
                                ' invoice, credit, quote and job numbers taken from one area share
                                ' one batch sequence.
                                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                                CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        ' Example without a prefix: an ID of "XX000012" gives the
                                        ' slice "000012" and Val 12.
                                        snumberi = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    ' Example: a credit counter of 7 becomes 8; with a transaction
                                    ' number of 12 the gap is 4, so Max(12, 7) stores 12 and 12 is
                                    ' returned.
                                    If Math.Abs(snumberi - snumber) < 100 Then
                                        CsgnAreaSet.Fields("CreditNo").Value = Math.Max(snumberi, snumber - 1)
                                        snumber = snumberi
                                    End If
                                End If
                                If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                            Else
                                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                                ' Infoset fallback for credits, used when the area's CreditNo is
                                ' zero, empty or non-numeric.
                                Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                                snumber = Val(Infoset.Fields("CreditNo").Value & "")
                                ' Infoset.Recbatchno is advanced by every series that falls back
                                ' to Infoset, as well as by the non-area branch below.
                                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                                Infoset.Fields("Recbatchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        snumberi = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(snumberi - snumber) < 100 Then
                                        Infoset.Fields("CreditNo").Value = Math.Max(snumberi, snumber - 1)
                                        snumber = snumberi
                                    End If
                                End If
                                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                            End If
                    End Select
                    Select Case QOI
                        ' Quote numbering repeats the pattern on QuoteNo; the area path is taken
                        ' only when that area's QuoteNo is positive, so one area can mix area-held
                        ' and Infoset-held series.
                        Case "Q"
                            ' Quote Numbers.
                            If Val(CsgnAreaSet.Fields("QuoteNo").Value & "") > 0 Then
                                If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                                CsgnAreaSet.Fields("QuoteNo").Value = Val(CsgnAreaSet.Fields("QuoteNo").Value & "") + 1
                                snumber = Val(CsgnAreaSet.Fields("QuoteNo").Value & "")
                                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                                ' Batchno is written before realignment, so it advances by one
                                ' even when the quote counter is rolled back.
                                CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        snumberi = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        ' String.Replace is case-sensitive, so a prefix in a
                                        ' different letter case is not stripped and Val stops at
                                        ' the first letter it meets. Example: prefix "AB" and
                                        ' slice "ab0012" give 0.
                                        snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    ' The test is a strict less-than, so a gap of exactly 100 is
                                    ' ignored. Example: counter 199 gives 200, and a transaction
                                    ' number of 300 is not adopted.
                                    If Math.Abs(snumberi - snumber) < 100 Then
                                        CsgnAreaSet.Fields("QuoteNo").Value = Math.Max(snumberi, snumber - 1)
                                        snumber = snumberi
                                    End If
                                End If
                                ' The area save covers QuoteNo and Batchno in one call.
                                If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                            Else
                                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                                Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                                snumber = Val(Infoset.Fields("QuoteNo").Value & "")
                                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                                Infoset.Fields("Recbatchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        snumberi = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(snumberi - snumber) < 100 Then
                                        Infoset.Fields("QuoteNo").Value = Math.Max(snumberi, snumber - 1)
                                        snumber = snumberi
                                    End If
                                End If
                                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                            End If
                    End Select
                    Select Case QOI
                        ' Job numbering is the last of four matching series blocks; a change to
                        ' the realignment rule has to be repeated in each of them, in both the
                        ' area and Infoset paths.
                        Case "J"
                            ' Job Numbers.
                            If Val(CsgnAreaSet.Fields("JobNo").Value & "") > 0 Then
                                If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                                CsgnAreaSet.Fields("JobNo").Value = Val(CsgnAreaSet.Fields("JobNo").Value & "") + 1
                                snumber = Val(CsgnAreaSet.Fields("JobNo").Value & "")
                                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                                CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        snumberi = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(snumberi - snumber) < 100 Then
                                        ' Any adopted value within the window replaces the area's
                                        ' JobNo only if it exceeds the pre-call counter; otherwise
                                        ' the pre-call value is restored.
                                        CsgnAreaSet.Fields("JobNo").Value = Math.Max(snumberi, snumber - 1)
                                        snumber = snumberi
                                    End If
                                End If
                                If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                            Else
                                ' This Infoset edit is reached only when the area's JobNo is not
                                ' positive; the area record is left untouched.
                                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                                Infoset.Fields("JobNo").Value = Val(Infoset.Fields("JobNo").Value & "") + 1
                                snumber = Val(Infoset.Fields("JobNo").Value & "")
                                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                                Infoset.Fields("Recbatchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        snumberi = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(snumberi - snumber) < 100 Then
                                        Infoset.Fields("JobNo").Value = Math.Max(snumberi, snumber - 1)
                                        snumber = snumberi
                                    End If
                                End If
                                ' As in the other fallbacks, a failed save throws with
                                ' PBS.errorMessage, after the fields were assigned.
                                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                            End If
                    End Select
                Else
                    ' Preview: computes the number the next saving call would start from, before
                    ' any realignment, and leaves every record unedited.
                    Select Case QOI
                        Case "I"
                            ' Uses the same positive test as the saving path, so a preview and the
                            ' following save read the same counter.
                            If Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") > 0 Then
                                ' Only the plain increment is computed; a later save tied to a
                                ' posting may realign and return a different number.
                                snumber = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                                ' recBatchNo is still assigned, so the shared field changes in
                                ' preview even though no record is written.
                                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            Else
                                ' Falls back to Infoset's InvoiceNo, matching the saving path's
                                ' Else branch.
                                snumber = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                                recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                            End If
                    End Select
                    Select Case QOI
                        Case "C"
                            If Val(CsgnAreaSet.Fields("CreditNo").Value & "") > 0 Then
                                snumber = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            Else
                                snumber = Val(Infoset.Fields("CreditNo").Value & "") + 1
                                recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                            End If
                    End Select
                    Select Case QOI
                        Case "Q"
                            If Val(CsgnAreaSet.Fields("QuoteNo").Value & "") > 0 Then
                                snumber = Val(CsgnAreaSet.Fields("QuoteNo").Value & "") + 1
                                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            Else
                                snumber = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                                recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                            End If
                    End Select
                    ' With an unrecognised QOI in preview, none of these blocks runs, so
                    ' recBatchNo keeps its earlier value and the result ends in 0.
                    Select Case QOI
                        Case "J"
                            If Val(CsgnAreaSet.Fields("JobNo").Value & "") > 0 Then
                                snumber = Val(CsgnAreaSet.Fields("JobNo").Value & "") + 1
                                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            Else
                                snumber = Val(Infoset.Fields("JobNo").Value & "") + 1
                                recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                            End If
                    End Select
                End If
            Else
                ' No consignment area record matches, so no counter is touched, Infoset is not
                ' used as a fallback, and recBatchNo keeps whatever value it already had.
                snumber = 0
            End If
        Else
            ' Counters here live only on the Infoset record, whatever CsgnAreaSet holds, and the
            ' batch number comes from Infoset.Recbatchno in both the saving and preview paths.
            If UpdateCounter = -1 Then
                ' The record is opened for edit before the series is chosen, so an unrecognised
                ' QOI still saves Infoset with only Recbatchno advanced.
                If EditRec(Infoset) = False Then Throw New Exception("Error Info EditRec-" & PBS.errorMessage)
                Select Case QOI
                    ' Same increment and realignment as the area branch, but the field is changed
                    ' inside the single EditRec opened above and saved once, after Recbatchno.
                    Case "I"
                        Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                        snumber = Val(Infoset.Fields("InvoiceNo").Value & "")
                        If _PostingUID > 0 And _TransactionID > "" Then
                            If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                snumberi = Val(Mid(_TransactionID, 3, 10))
                            Else
                                snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                            End If
                            ' Equal values leave the field as incremented.
                            If snumberi <> snumber Then
                                ' Example: InvoiceNo 1200 becomes 1201; a transaction number of
                                ' 1150 lies 51 away, so Max(1150, 1200) stores 1200 back and 1150
                                ' is returned.
                                If Math.Abs(snumberi - snumber) < 100 Then
                                    Infoset.Fields("InvoiceNo").Value = Math.Max(snumberi, snumber - 1)
                                    snumber = snumberi
                                End If
                            End If
                        End If
                End Select
                Select Case QOI
                    Case "C"
                        ' Credit counterpart of the invoice block; its equality guard and 100-wide
                        ' window are identical.
                        Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                        snumber = Val(Infoset.Fields("CreditNo").Value & "")
                        If _PostingUID > 0 And _TransactionID > "" Then
                            If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                snumberi = Val(Mid(_TransactionID, 3, 10))
                            Else
                                snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                            End If
                            If snumberi <> snumber Then
                                If Math.Abs(snumberi - snumber) < 100 Then
                                    Infoset.Fields("CreditNo").Value = Math.Max(snumberi, snumber - 1)
                                    snumber = snumberi
                                End If
                            End If
                        End If
                End Select
                Select Case QOI
                    Case "Q"
                        Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                        snumber = Val(Infoset.Fields("QuoteNo").Value & "")
                        If _PostingUID > 0 And _TransactionID > "" Then
                            If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                snumberi = Val(Mid(_TransactionID, 3, 10))
                            Else
                                snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                            End If
                            If snumberi <> snumber Then
                                If Math.Abs(snumberi - snumber) < 100 Then
                                    ' A higher transaction number becomes the stored QuoteNo.
                                    ' Example: counter 60 becomes 61, a transaction number of 90
                                    ' is 29 away, so 90 is stored and returned.
                                    Infoset.Fields("QuoteNo").Value = Math.Max(snumberi, snumber - 1)
                                    snumber = snumberi
                                End If
                            End If
                        End If
                End Select
                Select Case QOI
                    Case "J"
                        ' Job counterpart; like the others it edits the already-open Infoset
                        ' record without its own EditRec.
                        Infoset.Fields("JobNo").Value = Val(Infoset.Fields("JobNo").Value & "") + 1
                        snumber = Val(Infoset.Fields("JobNo").Value & "")
                        If _PostingUID > 0 And _TransactionID > "" Then
                            If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                snumberi = Val(Mid(_TransactionID, 3, 10))
                            Else
                                snumberi = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                            End If
                            If snumberi <> snumber Then
                                If Math.Abs(snumberi - snumber) < 100 Then
                                    Infoset.Fields("JobNo").Value = Math.Max(snumberi, snumber - 1)
                                    snumber = snumberi
                                End If
                            End If
                        End If
                End Select
                ' Recbatchno advances once per saving call, whichever series was used.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                ' recBatchNo is set from Infoset even for an unrecognised QOI, and written in the
                ' same save as the counter.
                Infoset.Fields("Recbatchno").Value = recBatchNo
                ' A single UpdateRec commits whichever counter changed together with Recbatchno.
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            Else
                ' Preview reads Infoset only; no seek result or area counter is consulted in this
                ' branch.
                Select Case QOI
                    Case "I"
                        ' No realignment in preview, so with a posting pending the saved number
                        ' can differ from this one.
                        snumber = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                End Select
                Select Case QOI
                    Case "C"
                        snumber = Val(Infoset.Fields("CreditNo").Value & "") + 1
                End Select
                Select Case QOI
                    Case "Q"
                        snumber = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                End Select
                Select Case QOI
                    Case "J"
                        snumber = Val(Infoset.Fields("JobNo").Value & "") + 1
                End Select
                ' Unlike the area preview, recBatchNo is assigned here for every QOI, recognised
                ' or not.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            End If
        End If
        ' Str puts a leading space before a non-negative number, hence the Trim. Example: prefix
        ' "INV" and 1043 return "INV1043". When no counter was picked, because the area did not
        ' match or QOI is outside I, C, Q and J, the result ends in 0.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(snumber))
    End Function


#End Region

End Class
