' Works out the next number in one of four counter series (invoice, credit, pack slip, quote),
' chosen by the letter I, C, O or Q, and returns it with the business prefix in front. When a
' consignment area is set and consignment numbering is switched on, the counters come from that
' area's CsgnArea row, falling back to the shared Info row for any series the area has not seeded.
' In every other case the counters come from the Info row. Passing -1 as UpdateCounter commits the
' number: the counter and a batch number are increased and written back, and the number may be
' replaced by one carried in _TransactionID. Any other value only previews the next number.
' Infoset, Businfoset and Pbsdb must already be open on their current rows, because they are read
' and edited in place; the batch number is handed back through the class field recBatchNo.
Imports System.Math
Imports PeachDataServerSQL.UpdateSubs
Imports System.Web.HttpUtility
Imports System.Exception
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Reporting.WebForms
Imports Microsoft.Office.Interop.Word

Partial Friend Class UpdatePOS

    ''' <summary>
    ''' QOI picks the series and UpdateCounter picks commit (-1) or preview (anything else). The
    ''' result is the Info prefix followed by the number; when nothing is picked, that number is 0.
    ''' </summary>
    Function NextNumberSeries(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        ' dbl keeps its default of 0 when QOI matches none of the four letters or the area row is
        ' not found, so the caller then gets the prefix followed by "0".
        Dim dbl As Double
        ' Holds the number parsed from _TransactionID for whichever series is active, not only
        ' invoices.
        Dim NewInvoiceNUmber As Double

        '*****new Nov 2017
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            '10/10/2017 -do not remove parentheses
            Dim areaRS As Access.Dao.Recordset
            ' Reached only when CsgnIE is non-empty and the business flag is True. The recordset
            ' is opened before the Try, so the Finally closes it only once it has been opened.
            areaRS = Pbsdb.OpenRecordset("CsgnArea")
            Try
            ' Seek works only after an index is chosen, so Index must be set first; the row is
            ' looked up by its Area key equal to CsgnIE.
            areaRS.Index = "Area"
            areaRS.Seek("=", CsgnIE)
            ' When there is no match, the code falls to the Else at the end and returns the number
            ' 0 without touching any counter.
            If areaRS.NoMatch = False Then
                ' -1 is the only value that writes; every other value takes the read-only preview
                ' path further down.
                If UpdateCounter = -1 Then
                    ' Each letter is tested with its own If, so any other QOI value skips all four
                    ' blocks and nothing is written in this branch.
                    If QOI = "I" Then
                        ' The area's own series is used only while its counter is positive; a
                        ' blank or zero counter sends the call to the Info row. Because the area
                        ' counter is increased only when it is already positive, an area series
                        ' never starts from zero here.
                        If Val(areaRS.Fields("InvoiceNo").Value & "") > 0 Then
                            If EditRec(areaRS) = False Then Throw New Exception("Error EditRec CsgnArea - " & errorMessage) ' RecLock not possible
                            ' The counter is increased and then read back, so dbl is the stored
                            ' new value. Appending "" before Val lets a blank field count as 0.
                            areaRS.Fields("InvoiceNo").Value = Val(areaRS.Fields("InvoiceNo").Value & "") + 1
                            dbl = Val(areaRS.Fields("InvoiceNo").Value & "")
                            'Change 06/06/2016
                            recBatchNo = Val(areaRS.Fields("Batchno").Value & "") + 1
                            ' recBatchNo is a class field, so the caller sees the new batch number
                            ' after the call. The area's single Batchno advances for whichever of
                            ' the four series is committed.
                            areaRS.Fields("Batchno").Value = recBatchNo
                            ' Both tests must hold for the transaction number to be considered.
                            ' VB's And evaluates both sides even when the first is False.
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    ' Mid takes up to ten characters starting at the third, and
                                    ' Val reads the leading number from them. For example,
                                    ' "AB00001050" gives "00001050" and so 1050; "AB1050X9" also
                                    ' gives 1050, because Val stops at the X.
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    ' When a prefix exists, every occurrence of it is removed from
                                    ' the slice before parsing. With prefix "INV", "ABINV1050"
                                    ' gives "INV1050", which becomes "1050" and then 1050.
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                ' The number carried in the transaction is taken only when the two
                                ' are within 99 of each other; the counter keeps the higher of the two.
                                ' With the counter just raised to 1001, a transaction number of
                                ' 1050 stores and returns 1050, while 1200 is ignored and 1001
                                ' stays.
                                If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                                    ' When the transaction number is lower, the stored counter
                                    ' drops back to its value before the increase. With the
                                    ' counter raised to 1001, transaction number 995 stores
                                    ' Max(995, 1000) = 1000 and returns 995.
                                    areaRS.Fields("InvoiceNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                                    dbl = NewInvoiceNUmber
                                End If
                            End If
                            ' If the write fails, the exception skips the return, but the Finally
                            ' below still closes areaRS.
                            If UpdateRec(areaRS) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage) 'Rollback in case of error
                        Else
                            ' The area has no invoice series, so the same steps run against the
                            ' Info row, whose batch field is Recbatchno rather than Batchno.
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage) ' RecLock not possible
                            Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                            dbl = Val(Infoset.Fields("InvoiceNo").Value & "")
                            'Change 06/06/2016
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                                    Infoset.Fields("InvoiceNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                                    dbl = NewInvoiceNUmber
                                End If
                            End If
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage) 'Rollback in case of error
                        End If
                    End If
                    ' The credit series follows the invoice steps with CreditNo in place of
                    ' InvoiceNo. It advances the same batch counter as the other series.
                    If QOI = "C" Then
                        If Val(areaRS.Fields("CreditNo").Value & "") > 0 Then
                            If EditRec(areaRS) = False Then Throw New Exception("Error EditRec CsgnArea - " & errorMessage) ' RecLock not possible
                            areaRS.Fields("CreditNo").Value = Val(areaRS.Fields("CreditNo").Value & "") + 1
                            dbl = Val(areaRS.Fields("CreditNo").Value & "")
                            'Change 06/06/2016
                            recBatchNo = Val(areaRS.Fields("Batchno").Value & "") + 1
                            areaRS.Fields("Batchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                                    areaRS.Fields("CreditNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                                    dbl = NewInvoiceNUmber
                                End If
                            End If
                            If UpdateRec(areaRS) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage) 'Rollback in case of error
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage) ' RecLock not possible
                            Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                            dbl = Val(Infoset.Fields("CreditNo").Value & "")
                            'Change 06/06/2016
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                                    Infoset.Fields("CreditNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                                    dbl = NewInvoiceNUmber
                                End If
                            End If
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage) 'Rollback in case of error
                        End If
                    End If
                    ' The pack slip series follows the same steps using PackSlipNo.
                    If QOI = "O" Then
                        If Val(areaRS.Fields("PackSlipNo").Value & "") > 0 Then
                            If EditRec(areaRS) = False Then Throw New Exception("Error EditRec CsgnArea - " & errorMessage) ' RecLock not possible
                            areaRS.Fields("PackSlipNo").Value = Val(areaRS.Fields("PackSlipNo").Value & "") + 1
                            dbl = Val(areaRS.Fields("PackSlipNo").Value & "")
                            'Change 06/06/2016
                            recBatchNo = Val(areaRS.Fields("Batchno").Value & "") + 1
                            areaRS.Fields("Batchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                                    areaRS.Fields("PackSlipNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                                    dbl = NewInvoiceNUmber
                                End If
                            End If
                            If UpdateRec(areaRS) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage) 'Rollback in case of error
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage) ' RecLock not possible
                            Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                            dbl = Val(Infoset.Fields("PackSlipNo").Value & "")
                            'Change 06/06/2016
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                                    Infoset.Fields("PackSlipNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                                    dbl = NewInvoiceNUmber
                                End If
                            End If
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage) 'Rollback in case of error
                        End If
                    End If
                    ' The quote series follows the same steps using QuoteNo, including the
                    ' transaction-number override.
                    If QOI = "Q" Then
                        If Val(areaRS.Fields("QuoteNo").Value & "") > 0 Then
                            If EditRec(areaRS) = False Then Throw New Exception("Error EditRec CsgnArea - " & errorMessage) ' RecLock not possible
                            areaRS.Fields("QuoteNo").Value = Val(areaRS.Fields("QuoteNo").Value & "") + 1
                            dbl = Val(areaRS.Fields("QuoteNo").Value & "")
                            'Change 06/06/2016
                            recBatchNo = Val(areaRS.Fields("Batchno").Value & "") + 1
                            areaRS.Fields("Batchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                                    areaRS.Fields("QuoteNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                                    dbl = NewInvoiceNUmber
                                End If
                            End If
                            If UpdateRec(areaRS) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage) 'Rollback in case of error
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage) ' RecLock not possible
                            Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                            dbl = Val(Infoset.Fields("QuoteNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                                    Infoset.Fields("QuoteNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                                    dbl = NewInvoiceNUmber
                                End If
                            End If
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage) 'Rollback in case of error
                        End If
                    End If
                Else
                    ' The preview computes the number the next commit would give, leaving both
                    ' rows unchanged. It ignores _TransactionID, so a commit can still return a
                    ' different number. recBatchNo is set here as well.
                    If QOI = "I" Then
                        If Val(areaRS.Fields("InvoiceNo").Value & "") > 0 Then
                            dbl = Val(areaRS.Fields("InvoiceNo").Value & "") + 1
                            recBatchNo = Val(areaRS.Fields("Batchno").Value & "") + 1
                        Else
                            ' DAO matches field names without regard to case, so RecBatchno here
                            ' reads the same field as Recbatchno above.
                            dbl = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                    If QOI = "C" Then
                        If Val(areaRS.Fields("CreditNo").Value & "") > 0 Then
                            dbl = Val(areaRS.Fields("CreditNo").Value & "") + 1
                            recBatchNo = Val(areaRS.Fields("Batchno").Value & "") + 1
                        Else
                            dbl = Val(Infoset.Fields("CreditNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                    If QOI = "O" Then
                        If Val(areaRS.Fields("PackSlipNo").Value & "") > 0 Then
                            dbl = Val(areaRS.Fields("PackSlipNo").Value & "") + 1
                            recBatchNo = Val(areaRS.Fields("Batchno").Value & "") + 1
                        Else
                            dbl = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                    If QOI = "Q" Then
                        If Val(areaRS.Fields("QuoteNo").Value & "") > 0 Then
                            dbl = Val(areaRS.Fields("QuoteNo").Value & "") + 1
                            recBatchNo = Val(areaRS.Fields("Batchno").Value & "") + 1
                        Else
                            dbl = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                End If
            Else
                ' No area row: no counter or batch number changes, and recBatchNo keeps its
                ' previous value.
                dbl = 0
            End If
            Finally
                ' Runs on every exit from the Try, including the exceptions thrown by EditRec and
                ' UpdateRec.
                areaRS.Close()
            End Try
        Else
            ' This path is used when no consignment area is given or consignment numbering is off;
            ' only the Info row is involved.
            If UpdateCounter = -1 Then
                ' The edit starts before QOI is checked, so the record is edited and written back
                ' even when QOI matches no series.
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage) ' RecLock not possible
                If QOI = "I" Then
                    ' The counter is increased first, so the transaction check below compares
                    ' against the new value.
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    dbl = Val(Infoset.Fields("InvoiceNo").Value & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                        Else
                            NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                        End If
                        If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                            Infoset.Fields("InvoiceNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                            dbl = NewInvoiceNUmber
                        End If
                    End If
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    dbl = Val(Infoset.Fields("CreditNo").Value & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                        Else
                            NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                        End If
                        If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                            Infoset.Fields("CreditNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                            dbl = NewInvoiceNUmber
                        End If
                    End If
                End If
                If QOI = "O" Then
                    Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    dbl = Val(Infoset.Fields("PackSlipNo").Value & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                        Else
                            NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                        End If
                        If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                            Infoset.Fields("PackSlipNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                            dbl = NewInvoiceNUmber
                        End If
                    End If
                End If
                ' In this branch, the quote's transaction override is applied after the batch step
                ' (below) and not here. The result is the same, because the batch number does not
                ' depend on it.
                If QOI = "Q" Then
                    Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                    dbl = Val(Infoset.Fields("QuoteNo").Value & "")
                End If
                'Batch no
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                ' The quote override follows the same 99-range rule as the other series, applied
                ' to QuoteNo.
                If QOI = "Q" And _PostingUID > 0 And _TransactionID > "" Then
                    If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                        NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10))
                    Else
                        NewInvoiceNUmber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                    End If
                    If (Math.Abs(NewInvoiceNUmber - dbl)) < 100 Then
                        Infoset.Fields("QuoteNo").Value = Math.Max(NewInvoiceNUmber, dbl - 1)
                        dbl = NewInvoiceNUmber
                    End If
                End If
                ' A single write saves the counter and the batch number together.
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage) 'Rollback in case of error
            Else
                ' This preview leaves recBatchNo untouched, unlike the consignment preview, so it
                ' keeps whatever an earlier call set.
                If QOI = "I" Then
                    dbl = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                End If
                If QOI = "C" Then
                    dbl = Val(Infoset.Fields("CreditNo").Value & "") + 1
                End If
                If QOI = "O" Then
                    dbl = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                End If
                If QOI = "Q" Then
                    dbl = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                End If
            End If
        End If
        ' Str puts a leading space before a positive number and Trim removes it, so prefix "INV"
        ' with 1050 returns "INV1050", and a blank prefix returns "1050". The prefix is added even
        ' when the number is 0.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(dbl))
    End Function


End Class
