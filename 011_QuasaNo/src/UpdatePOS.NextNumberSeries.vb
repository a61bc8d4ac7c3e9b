' Works out the next number in one of four document series and returns it with the business prefix
' in front. The series are "I", "C", "O" and "Q", kept in the InvoiceNo, CreditNo, PackSlipNo and
' QuoteNo counters. When Businfoset has consignment numbering switched on and CsgnIE names an
' area, the counters come from that area's CsgnArea row; the Infoset counters are used instead
' when the area's counter is zero or blank, and in every call where consignment numbering is off.
' An UpdateCounter of -1 reserves the number: EditRec opens the record, the counter and a batch
' counter are raised, a number carried in _TransactionID may be adopted, and UpdateRec saves the
' record, with a failed edit or save raised as an exception. Any other UpdateCounter only previews
' the next number and writes nothing back, while the batch number reached is left in the
' class-level recBatchNo.
Partial Class UpdatePOS

    ''' <summary>
    ''' QOI picks the series. A letter that matches none of the four leaves RecNo at 0, so the
    ''' result is the prefix followed by "0". UpdateCounter must be exactly -1 for counters to be
    ''' written.
    ''' </summary>
    Public Function NextNumberSeries(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        ' Held as a Double because Val returns a Double and the adopted transaction number is one
        ' too. Str turns it back into text at the end.
        Dim RecNo As Double

            ' Both conditions are needed for area numbering: a non-empty CsgnIE and the
            ' CsgnInvoiceNumbers flag. If either fails, the Infoset branch at the bottom handles
            ' every case.
            If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
                Dim Csgnrs As Microsoft.Office.Interop.Access.Dao.Recordset
                ' Opened afresh on each call and closed in the Finally below, so no area recordset
                ' stays open after the call returns.
                Csgnrs = Pbsdb.OpenRecordset("CsgnArea")
                Try
                ' Seek only searches once an index is chosen. The row is found by its Area key
                ' being equal to CsgnIE.
                Csgnrs.Index = "Area"
                Csgnrs.Seek("=", CsgnIE)
                ' When no area row matches, every counter branch is skipped and RecNo is set to 0
                ' below. The caller then gets the prefix with "0" and no counter moves.
                If Csgnrs.NoMatch = False Then
                    ' Reserve path for an area: the chosen counter is raised and saved. The Else
                    ' further down only previews.
                    If UpdateCounter = -1 Then
                        If QOI = "I" Then

                            ' A zero or blank area counter means the area has no series of its
                            ' own, so the Infoset counter is used instead. Appending "" lets Val
                            ' read a blank field as 0.
                            If Val(Csgnrs.Fields("InvoiceNo").Value & "") > 0 Then
                                EditRec(Csgnrs)
                                ' The row keeps the number just handed out, not the next free one.
                                ' The preview branch relies on this when it adds 1 to the stored
                                ' value.
                                Csgnrs.Fields("InvoiceNo").Value = Val(Csgnrs.Fields("InvoiceNo").Value & "") + 1
                                RecNo = Val(Csgnrs.Fields("InvoiceNo").Value & "")
                                ' The area's batch counter moves with every area number reserved.
                                ' The new value is stored both in the row and in recBatchNo.
                                recBatchNo = Val(Csgnrs.Fields("Batchno").Value & "") + 1
                                Csgnrs.Fields("Batchno").Value = recBatchNo
                                ' Adopts the number carried by an incoming transaction if it lies
                                ' within 100 of the number just reserved. Mid skips the first two
                                ' characters and takes up to ten, then the prefix is removed
                                ' before Val. Example: prefix "INV", counter 1041 becomes 1042,
                                ' transaction "P1INV1050" gives 1050. The difference is 8, so the
                                ' counter is set to 1050 and "INV1050" is returned. Because the
                                ' test uses Abs, a lower number within range is also returned, but
                                ' the counter keeps its old value.
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    Dim AA As Double
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        ' Val reads leading digits, skipping spaces, and stops at
                                        ' the first character it cannot use. Trailing text after
                                        ' the number is therefore ignored.
                                        AA = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(AA - RecNo) < 100 Then
                                        Csgnrs.Fields("InvoiceNo").Value = Math.Max(AA, RecNo - 1)
                                        RecNo = AA
                                    End If
                                End If
                                ' Saved only after every field change is made. If the save fails,
                                ' the exception passes through the Finally, which still closes the
                                ' recordset.
                                If UpdateRec(Csgnrs) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                            Else
                                ' Fallback when the area has no invoice series: the global
                                ' InvoiceNo and Recbatchno in Infoset are raised instead. The same
                                ' edit, adopt and save steps apply.
                                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                                Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1

                                RecNo = Val(Infoset.Fields("InvoiceNo").Value & "")
                                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                                Infoset.Fields("Recbatchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    Dim AA As Double
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        AA = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    ' A gap of exactly 100 or more is not adopted; for example, a
                                    ' new counter of 1042 against a transaction number of 1142
                                    ' keeps 1042. A transaction id with no digits gives 0, which
                                    ' is adopted only when the counter is below 100.
                                    If Math.Abs(AA - RecNo) < 100 Then
                                        Infoset.Fields("InvoiceNo").Value = Math.Max(AA, RecNo - 1)
                                        RecNo = AA
                                    End If
                                End If

                                ' Infoset is saved here while the area row was never edited, so
                                ' only the global counter moves for this reservation.
                                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                            End If
                        End If
                        ' Credit notes follow the invoice steps using CreditNo. They share the
                        ' area Batchno, or the Infoset Recbatchno, with the other series.
                        If QOI = "C" Then
                            If Val(Csgnrs.Fields("CreditNo").Value & "") > 0 Then
                                EditRec(Csgnrs)
                                Csgnrs.Fields("CreditNo").Value = Val(Csgnrs.Fields("CreditNo").Value & "") + 1

                                RecNo = Val(Csgnrs.Fields("CreditNo").Value & "")
                                recBatchNo = Val(Csgnrs.Fields("Batchno").Value & "") + 1
                                Csgnrs.Fields("Batchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    Dim AA As Double
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        AA = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(AA - RecNo) < 100 Then
                                        Csgnrs.Fields("CreditNo").Value = Math.Max(AA, RecNo - 1)
                                        RecNo = AA
                                    End If
                                End If


                                ' Same save-and-raise rule as for area invoices.
                                If UpdateRec(Csgnrs) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)

                            Else
                                ' Fallback to the global CreditNo when the area's credit counter
                                ' is zero or blank.
                                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                                Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                                RecNo = Val(Infoset.Fields("CreditNo").Value & "")
                                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                                Infoset.Fields("Recbatchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    Dim AA As Double
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        AA = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(AA - RecNo) < 100 Then
                                        Infoset.Fields("CreditNo").Value = Math.Max(AA, RecNo - 1)
                                        RecNo = AA
                                    End If
                                End If
                                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                            End If
                        End If
                        ' Packing slips follow the same steps using the PackSlipNo counter.
                        If QOI = "O" Then
                            If Val(Csgnrs.Fields("PackSlipNo").Value & "") > 0 Then
                                EditRec(Csgnrs)
                                Csgnrs.Fields("PackSlipNo").Value = Val(Csgnrs.Fields("PackSlipNo").Value & "") + 1

                                RecNo = Val(Csgnrs.Fields("PackSlipNo").Value & "")
                                recBatchNo = Val(Csgnrs.Fields("Batchno").Value & "") + 1
                                Csgnrs.Fields("Batchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    Dim AA As Double
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        AA = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(AA - RecNo) < 100 Then
                                        Csgnrs.Fields("PackSlipNo").Value = Math.Max(AA, RecNo - 1)
                                        RecNo = AA
                                    End If
                                End If


                                If UpdateRec(Csgnrs) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)

                            Else
                                ' Fallback to the global PackSlipNo when the area's packing slip
                                ' counter is zero or blank.
                                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                                Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1

                                RecNo = Val(Infoset.Fields("PackSlipNo").Value & "")
                                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                                Infoset.Fields("Recbatchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    Dim AA As Double
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        AA = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(AA - RecNo) < 100 Then
                                        Infoset.Fields("PackSlipNo").Value = Math.Max(AA, RecNo - 1)
                                        RecNo = AA
                                    End If
                                End If
                                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                            End If
                        End If
                        ' Quotes follow the same steps using the QuoteNo counter.
                        If QOI = "Q" Then
                            If Val(Csgnrs.Fields("QuoteNo").Value & "") > 0 Then
                                EditRec(Csgnrs)
                                Csgnrs.Fields("QuoteNo").Value = Val(Csgnrs.Fields("QuoteNo").Value & "") + 1

                                RecNo = Val(Csgnrs.Fields("QuoteNo").Value & "")
                                recBatchNo = Val(Csgnrs.Fields("Batchno").Value & "") + 1
                                Csgnrs.Fields("Batchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    Dim AA As Double
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        AA = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(AA - RecNo) < 100 Then
                                        Csgnrs.Fields("QuoteNo").Value = Math.Max(AA, RecNo - 1)
                                        RecNo = AA
                                    End If
                                End If
                                If UpdateRec(Csgnrs) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                            Else
                                ' Fallback to the global QuoteNo when the area's quote counter is
                                ' zero or blank.
                                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                                Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                                RecNo = Val(Infoset.Fields("QuoteNo").Value & "")
                                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                                Infoset.Fields("Recbatchno").Value = recBatchNo
                                If _PostingUID > 0 And _TransactionID > "" Then
                                    Dim AA As Double
                                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                        AA = Val(Mid(_TransactionID, 3, 10))
                                    Else
                                        AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                    End If
                                    If Math.Abs(AA - RecNo) < 100 Then
                                        Infoset.Fields("QuoteNo").Value = Math.Max(AA, RecNo - 1)
                                        RecNo = AA
                                    End If
                                End If
                                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                            End If
                        End If
                    Else
                        ' Preview for an area: nothing is edited or saved and no transaction
                        ' number is adopted. The next number is the stored counter plus 1, so a
                        ' stored InvoiceNo of 1041 previews as 1042.
                        If QOI = "I" Then
                            If Val(Csgnrs.Fields("InvoiceNo").Value & "") > 0 Then

                                RecNo = Val(Csgnrs.Fields("InvoiceNo").Value & "") + 1
                                ' Even a preview sets recBatchNo, to the batch number a
                                ' reservation would reach. It reads the area Batchno here or the
                                ' Infoset RecBatchno in the fallback.
                                recBatchNo = Val(Csgnrs.Fields("Batchno").Value & "") + 1
                            Else

                                RecNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                                recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1


                            End If
                        End If
                        If QOI = "C" Then
                            If Val(Csgnrs.Fields("CreditNo").Value & "") > 0 Then

                                RecNo = Val(Csgnrs.Fields("CreditNo").Value & "") + 1
                                recBatchNo = Val(Csgnrs.Fields("Batchno").Value & "") + 1
                            Else

                                RecNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                                recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1


                            End If
                        End If
                        If QOI = "O" Then
                            If Val(Csgnrs.Fields("PackSlipNo").Value & "") > 0 Then

                                RecNo = Val(Csgnrs.Fields("PackSlipNo").Value & "") + 1
                                recBatchNo = Val(Csgnrs.Fields("Batchno").Value & "") + 1
                            Else

                                RecNo = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                                recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1


                            End If
                        End If
                        If QOI = "Q" Then
                            If Val(Csgnrs.Fields("QuoteNo").Value & "") > 0 Then

                                RecNo = Val(Csgnrs.Fields("QuoteNo").Value & "") + 1
                                recBatchNo = Val(Csgnrs.Fields("Batchno").Value & "") + 1
                            Else

                                RecNo = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                                recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1


                            End If
                        End If
                    End If
                Else
                    ' No area row matched CsgnIE, so the returned number is 0 whether the call
                    ' reserves or previews.
                    RecNo = 0
                End If
                Finally
                    ' Runs on every exit from the Try, including exceptions from UpdateRec or
                    ' EditRec, so the area recordset never stays open.
                    Csgnrs.Close()
                End Try
            Else
                ' Non-consignment path, where all four counters and the batch counter live on the
                ' single Infoset record.
                If UpdateCounter = -1 Then
                    ' Infoset is put into edit mode once, before any field is written. All of this
                    ' branch's changes then go out in the one UpdateRec at its end.
                    If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                    If QOI = "I" Then
                        Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                        RecNo = Val(Infoset.Fields("InvoiceNo").Value & "")


                        ' Same adoption rule as in the area branches, applied to the global
                        ' InvoiceNo.
                        If _PostingUID > 0 And _TransactionID > "" Then
                            Dim AA As Double
                            If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                AA = Val(Mid(_TransactionID, 3, 10))
                            Else
                                AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                            End If
                            If Math.Abs(AA - RecNo) < 100 Then
                                Infoset.Fields("InvoiceNo").Value = Math.Max(AA, RecNo - 1)
                                RecNo = AA
                            End If
                        End If

                    End If
                    ' Credit notes raise the global CreditNo and may adopt the transaction number
                    ' in the same way.
                    If QOI = "C" Then
                        Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                        RecNo = Val(Infoset.Fields("CreditNo").Value & "")

                        If _PostingUID > 0 And _TransactionID > "" Then
                            Dim AA As Double
                            If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                AA = Val(Mid(_TransactionID, 3, 10))
                            Else
                                AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                            End If
                            If Math.Abs(AA - RecNo) < 100 Then
                                Infoset.Fields("CreditNo").Value = Math.Max(AA, RecNo - 1)
                                RecNo = AA
                            End If
                        End If

                    End If
                    ' Packing slips raise the global PackSlipNo and may adopt the transaction
                    ' number in the same way.
                    If QOI = "O" Then
                        Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                        RecNo = Val(Infoset.Fields("PackSlipNo").Value & "")

                        If _PostingUID > 0 And _TransactionID > "" Then
                            Dim AA As Double
                            If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                AA = Val(Mid(_TransactionID, 3, 10))
                            Else
                                AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                            End If
                            If Math.Abs(AA - RecNo) < 100 Then
                                Infoset.Fields("PackSlipNo").Value = Math.Max(AA, RecNo - 1)
                                RecNo = AA
                            End If
                        End If

                    End If
                    ' Quotes are raised here, but their transaction check waits until after the
                    ' batch step below. The outcome is the same because the batch step does not
                    ' read RecNo.
                    If QOI = "Q" Then
                        Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                        RecNo = Val(Infoset.Fields("QuoteNo").Value & "")
                    End If
                    ' Recbatchno moves on every reservation in this branch, whatever QOI is, even
                    ' a letter that matches no series.
                    recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                    Infoset.Fields("Recbatchno").Value = recBatchNo
                    ' The extra QOI test limits this block to quotes, since the other three kinds
                    ' already ran their own check above.
                    If _PostingUID > 0 And _TransactionID > "" And QOI = "Q" Then
                        Dim AA As Double
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            AA = Val(Mid(_TransactionID, 3, 10))
                        Else
                            AA = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                        End If
                        If Math.Abs(AA - RecNo) < 100 Then
                            Infoset.Fields("QuoteNo").Value = Math.Max(AA, RecNo - 1)
                            RecNo = AA
                        End If
                    End If
                    ' One save covers the counter, any adopted number and the batch counter. A
                    ' failure is raised with the message from PBS.
                    If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                Else
                    ' Preview without consignment numbering: the stored counter plus 1 is
                    ' returned, and recBatchNo is left as it was, unlike in the area preview.
                    If QOI = "I" Then

                        RecNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    End If
                    If QOI = "C" Then

                        RecNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    End If
                    If QOI = "O" Then
                        RecNo = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    End If
                    If QOI = "Q" Then
                        RecNo = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                    End If
                End If

            End If
        ' Str puts a space before a non-negative number, so both parts are trimmed. With prefix
        ' "INV" and RecNo 1042 the result is "INV1042". A number with a fraction, for example 12.5
        ' read by Val from a transaction id, keeps its decimals in the text.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(RecNo))
    End Function

End Class
