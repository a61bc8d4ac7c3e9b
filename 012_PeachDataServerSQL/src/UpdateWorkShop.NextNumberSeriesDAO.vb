' Works out the next invoice, credit, quote or job number and returns it with Businfoset's Prefix
' in front. Numbers come from a branch row in CsgnAreaSet when CsgnList is set and Businfoset's
' CsgnInvoiceNumbers flag is on; otherwise they come from the row Infoset is on. A branch counter
' that is not above zero falls back to Infoset. With UpdateCounter -1 the counter and a batch
' number are raised and saved, and a posting's _TransactionID can pull the counter to the number
' it carries. recBatchNo and CsgnFrom are left set for the caller, and failed edits or saves throw
' out of the method, since it has no handler of its own.
Imports System.Math


Partial Friend Class UpdateWorkShop

#Region "internal functions"
    ''' <summary>
    ''' Returns the next number for QOI "I", "C", "Q" or "J" with the company prefix in front.
    ''' UpdateCounter = -1 commits the counter and batch number; any other value only previews
    ''' counter + 1 without writing. recBatchNo is set as a side effect in both modes.
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String

        ' Invmax is a Double because every counter is read through Val, and it is the only value
        ' turned into the returned text.
        Dim Invmax As Double
        ' TransX is only set and compared inside the tests on _PostingUID and _TransactionID, so
        ' its starting 0 never reaches a comparison.
        Dim TransX As Double = 0


        ' CsgnFrom is a shared field refreshed from the first pbsO row on every call, in commit
        ' and preview mode alike. Here only the "X" case uses it, to pick the branch row.
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")

        ' VB And does not short-circuit, so the Businfoset field is read even when CsgnList is
        ' empty. Branch counters are used only when a branch list is set and the company flag is
        ' on.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' "X" only changes which branch row is sought. No counter block below acts on "X", so
            ' Invmax stays 0 and the result is the prefix followed by "0".
            If QOI = "X" Then
                ' Seek works on CsgnAreaSet's current index, so that recordset must already be
                ' open with its index set. NoMatch below tells whether a row was found.
                CsgnAreaSet.Seek("=", CsgnFrom)  ' find Number based on the QOI
            Else
                ' Every letter other than "X" looks up the branch named in CsgnList.
                CsgnAreaSet.Seek("=", CsgnList)  ' find Number based on the QOI
            End If
            ' With no branch row found nothing is written and Invmax stays 0, so the caller gets
            ' the prefix plus "0".
            If CsgnAreaSet.NoMatch = False Then   ' only try getting a number if a company has been found
                ' Commit path: each counter is raised in the branch row when its value there is
                ' above zero. Otherwise the company-wide Infoset counter is raised, and so is
                ' Infoset's Recbatchno instead of the branch Batchno.
                If UpdateCounter = -1 Then
                    ' Example of the fallback: a branch InvoiceNo of 0 with an Infoset InvoiceNo
                    ' of 700 takes the Else path. Infoset becomes 701, its Recbatchno rises, and
                    ' the branch row is not edited at all.
                    If QOI = "I" Then
                        If Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") > 0 Then
                            ' The branch row is edited once. The counter, Batchno and any
                            ' alignment below are all saved together by the single UpdateRec at
                            ' the end of this block.
                            If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec Csgn - " & errorMessage)
                            CsgnAreaSet.Fields("InvoiceNo").Value = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                            Invmax = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "")
                            ' Batchno in the branch row is shared by all four number kinds, so it
                            ' rises on every committed invoice, credit, quote or job in that
                            ' branch.
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            ' Alignment runs only for a posting with a transaction id. Characters
                            ' 3 to 12 are taken and the company prefix is stripped, then Val reads
                            ' the leading digits. Val yields 0 when there are none.
                            If _PostingUID > 0 And _TransactionID > "" Then
                                ' Example: prefix "WS" and _TransactionID "ABWS1050" give a Mid
                                ' result of "WS1050". The Replace leaves "1050", so TransX is
                                ' 1050. With no prefix, the Mid result goes straight to Val.
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    TransX = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                                End If
                                ' The transaction number is taken only when the two are fewer than 100
                                ' apart, and the counter keeps the higher of it and its old value. Example: the counter becomes
                                ' 1001 and TransX is 1050, so 1050 is saved and returned. With
                                ' TransX 1101 the gap is exactly 100, so 1001 stays.
                                If Abs(TransX - Invmax) < 100 Then
                                    ' When TransX is below the new value, Math.Max stores Invmax -
                                    ' 1, which is the counter's value before this call, so the
                                    ' counter ends up unchanged. Example: the counter goes from
                                    ' 1000 to 1001 and TransX is 980, so 1000 is kept and 980 is
                                    ' returned.
                                    CsgnAreaSet.Fields("InvoiceNo").Value = Math.Max(TransX, Invmax - 1)
                                    ' Invmax takes the transaction's own number, which is returned.
                                    Invmax = TransX
                                End If
                            End If
                            ' If the save fails, the exception leaves the method, so that call
                            ' returns no number at all.
                            If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec Csgn - " & errorMessage)
                        Else
                            ' Infoset edits throw with errorMessage on failure, so a failed commit
                            ' never returns a number.
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                            ' Infoset fallback: the company counter is raised and its Recbatchno
                            ' is used in place of the branch Batchno, while the branch row stays
                            ' as it was.
                            Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                            Invmax = Val(Infoset.Fields("InvoiceNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    TransX = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                                End If
                                If Abs(TransX - Invmax) < 100 Then
                                    ' Same alignment as the branch path, applied here to Infoset's
                                    ' InvoiceNo.
                                    Infoset.Fields("InvoiceNo").Value = Math.Max(TransX, Invmax - 1)
                                    Invmax = TransX
                                End If
                            End If
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                        End If
                    End If

                    ' Credit notes follow the same steps as invoices, using CreditNo, with the
                    ' same fallback to Infoset when the branch CreditNo is not above zero. The
                    ' four QOI tests are separate Ifs, but only one can match a given letter.
                    If QOI = "C" Then
                        If Val(CsgnAreaSet.Fields("CreditNo").Value & "") > 0 Then
                            If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec Csgn - " & errorMessage)
                            CsgnAreaSet.Fields("CreditNo").Value = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                            ' The raised CreditNo is what the alignment test below compares
                            ' against.
                            Invmax = Val(CsgnAreaSet.Fields("CreditNo").Value & "")
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    TransX = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                                End If
                                If Abs(TransX - Invmax) < 100 Then
                                    ' Example: CreditNo goes from 40 to 41 and TransX is 45, so 45
                                    ' is stored and returned. With TransX 150 the gap is 109, so
                                    ' 41 stays.
                                    CsgnAreaSet.Fields("CreditNo").Value = Math.Max(TransX, Invmax - 1)
                                    Invmax = TransX
                                End If
                            End If
                            ' Saves CreditNo and the shared Batchno in one write.
                            If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec Csgn - " & errorMessage)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                            Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                            Invmax = Val(Infoset.Fields("CreditNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    TransX = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                                End If
                                If Abs(TransX - Invmax) < 100 Then
                                    Infoset.Fields("CreditNo").Value = Math.Max(TransX, Invmax - 1)
                                    Invmax = TransX
                                End If
                            End If
                            ' The Infoset save covers CreditNo and Recbatchno together.
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                        End If
                    End If

                    ' Quotes use QuoteNo with the same branch-first rule and the same shared
                    ' Batchno.
                    If QOI = "Q" Then
                        If Val(CsgnAreaSet.Fields("QuoteNo").Value & "") > 0 Then
                            If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec Csgn - " & errorMessage)
                            CsgnAreaSet.Fields("QuoteNo").Value = Val(CsgnAreaSet.Fields("QuoteNo").Value & "") + 1
                            Invmax = Val(CsgnAreaSet.Fields("QuoteNo").Value & "")
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    TransX = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                                End If
                                If Abs(TransX - Invmax) < 100 Then
                                    CsgnAreaSet.Fields("QuoteNo").Value = Math.Max(TransX, Invmax - 1)
                                    Invmax = TransX
                                End If
                            End If
                            ' Saves QuoteNo and Batchno in one write.
                            If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec Csgn - " & errorMessage)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                            Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                            Invmax = Val(Infoset.Fields("QuoteNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    TransX = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                                End If
                                If Abs(TransX - Invmax) < 100 Then
                                    Infoset.Fields("QuoteNo").Value = Math.Max(TransX, Invmax - 1)
                                    Invmax = TransX
                                End If
                            End If
                            ' The Infoset save covers QuoteNo and Recbatchno together.
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                        End If
                    End If

                    ' Job numbers use JobNo in the same way. This is the last letter handled, so
                    ' any other QOI leaves Invmax at 0 and writes nothing in the branch commit
                    ' path.
                    If QOI = "J" Then
                        If Val(CsgnAreaSet.Fields("JobNo").Value & "") > 0 Then
                            If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec Csgn - " & errorMessage)
                            CsgnAreaSet.Fields("JobNo").Value = Val(CsgnAreaSet.Fields("JobNo").Value & "") + 1
                            Invmax = Val(CsgnAreaSet.Fields("JobNo").Value & "")
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    TransX = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                                End If
                                If Abs(TransX - Invmax) < 100 Then
                                    CsgnAreaSet.Fields("JobNo").Value = Math.Max(TransX, Invmax - 1)
                                    Invmax = TransX
                                End If
                            End If
                            ' Saves JobNo and Batchno in one write.
                            If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec Csgn - " & errorMessage)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                            Infoset.Fields("JobNo").Value = Val(Infoset.Fields("JobNo").Value & "") + 1
                            Invmax = Val(Infoset.Fields("JobNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    TransX = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                                End If
                                If Abs(TransX - Invmax) < 100 Then
                                    Infoset.Fields("JobNo").Value = Math.Max(TransX, Invmax - 1)
                                    Invmax = TransX
                                End If
                            End If
                            ' The Infoset save covers JobNo and Recbatchno together.
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                        End If
                    End If


                Else
                    ' Preview in branch mode: the number and batch come from the same row a commit
                    ' would raise, but no EditRec or UpdateRec is called. Example: branch
                    ' InvoiceNo 1000 and Batchno 12 give 1001 and a recBatchNo of 13, and both
                    ' fields are left as they were.
                    If QOI = "I" Then
                        If Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") > 0 Then
                            Invmax = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        Else
                            ' The preview falls back to Infoset under the same test as the commit.
                            ' It shows counter + 1 only and does no alignment to _TransactionID,
                            ' so a later commit can return a different number.
                            Invmax = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If

                    If QOI = "C" Then
                        If Val(CsgnAreaSet.Fields("CreditNo").Value & "") > 0 Then
                            Invmax = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        Else
                            Invmax = Val(Infoset.Fields("CreditNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If

                    If QOI = "Q" Then
                        If Val(CsgnAreaSet.Fields("QuoteNo").Value & "") > 0 Then
                            Invmax = Val(CsgnAreaSet.Fields("QuoteNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        Else
                            Invmax = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If

                    If QOI = "J" Then
                        If Val(CsgnAreaSet.Fields("JobNo").Value & "") > 0 Then
                            Invmax = Val(CsgnAreaSet.Fields("JobNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        Else
                            Invmax = Val(Infoset.Fields("JobNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                End If
            Else
                ' recBatchNo is not set on this path, so it keeps whatever value an earlier call
                ' left in it.
                Invmax = 0
            End If
        Else
            ' Company-wide numbering: one EditRec covers the chosen counter and Recbatchno, and
            ' both are saved by the single UpdateRec. If QOI matches none of the four letters, the
            ' row is still edited and its Recbatchno raised, while Invmax stays 0.
            If UpdateCounter = -1 Then
                ' Infoset is the only row written on this path; CsgnAreaSet is neither sought nor
                ' read.
                If EditRec(Infoset) = False Then Throw New Exception("Error Info EditRec-" & errorMessage)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    Invmax = Val(Infoset.Fields("InvoiceNo").Value & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            TransX = Val(Mid(_TransactionID, 3, 10))
                        Else
                            TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                        End If
                        ' Equal values need no write, since the counter already holds Invmax.
                        If TransX <> Invmax Then
                            ' Same under-100 rule as the branch path. Example: the counter goes to
                            ' 500 and TransX is 560, so 560 is stored and returned.
                            If Abs(TransX - Invmax) < 100 Then
                                ' When TransX is below the counter, Math.Max keeps Invmax - 1, the
                                ' value before this call. Example: the counter goes from 500 to
                                ' 501 and TransX is 470, so 500 is stored and 470 is returned.
                                Infoset.Fields("InvoiceNo").Value = Math.Max(TransX, Invmax - 1)
                                Invmax = TransX
                            End If
                        End If
                    End If
                End If

                If QOI = "C" Then
                    ' Credit numbers take the same increment and alignment steps as invoices,
                    ' using CreditNo.
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    Invmax = Val(Infoset.Fields("CreditNo").Value & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            TransX = Val(Mid(_TransactionID, 3, 10))
                        Else
                            TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                        End If
                        If TransX <> Invmax Then
                            If Abs(TransX - Invmax) < 100 Then
                                Infoset.Fields("CreditNo").Value = Math.Max(TransX, Invmax - 1)
                                Invmax = TransX
                            End If
                        End If
                    End If
                End If

                If QOI = "Q" Then
                    ' Quotes take the same steps on QuoteNo.
                    Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                    Invmax = Val(Infoset.Fields("QuoteNo").Value & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            TransX = Val(Mid(_TransactionID, 3, 10))
                        Else
                            TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                        End If
                        If TransX <> Invmax Then
                            If Abs(TransX - Invmax) < 100 Then
                                Infoset.Fields("QuoteNo").Value = Math.Max(TransX, Invmax - 1)
                                Invmax = TransX
                            End If
                        End If
                    End If
                End If

                If QOI = "J" Then
                    ' Job cards take the same steps on JobNo.
                    Infoset.Fields("JobNo").Value = Val(Infoset.Fields("JobNo").Value & "") + 1
                    Invmax = Val(Infoset.Fields("JobNo").Value & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            TransX = Val(Mid(_TransactionID, 3, 10))
                        Else
                            TransX = CDbl(Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), "")))
                        End If
                        If TransX <> Invmax Then
                            If Abs(TransX - Invmax) < 100 Then
                                Infoset.Fields("JobNo").Value = Math.Max(TransX, Invmax - 1)
                                Invmax = TransX
                            End If
                        End If
                    End If
                End If
                ' The batch number rises once per committed number, whether or not alignment moved
                ' the counter.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                ' One save writes the raised counter, any alignment and Recbatchno. On failure the
                ' exception carries errorMessage and no number is returned.
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
            Else
                ' Preview only: counter + 1 is returned without saving, so two previews before a
                ' commit show the same number.
                If QOI = "I" Then
                    ' Each preview only reads Infoset, so it reflects the row Infoset is on,
                    ' including anything an earlier commit saved there.
                    Invmax = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                End If
                If QOI = "C" Then
                    Invmax = Val(Infoset.Fields("CreditNo").Value & "") + 1
                End If
                If QOI = "Q" Then
                    Invmax = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                End If
                If QOI = "J" Then
                    Invmax = Val(Infoset.Fields("JobNo").Value & "") + 1
                End If

                ' recBatchNo is set to the next batch number even though Recbatchno itself is not
                ' written, and a QOI the code does not know still gets this value.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1

            End If

        End If

        ' Str puts a leading space before positive numbers, which Trim removes. Example: prefix
        ' "WS" and Invmax 1050 give "WS1050".
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(Invmax))

    End Function
#End Region

End Class
