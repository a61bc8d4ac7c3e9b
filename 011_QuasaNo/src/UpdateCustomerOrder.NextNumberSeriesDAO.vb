' Hands out the next pack-slip and quote numbers, and looks up tax rates and stock quantities for
' customer-order updates. It works on DAO recordsets held by the class (Infoset, Businfoset,
' CsgnAreaSet, CsgnSet, Prodset, Pbsinfoset). Those used with Seek must be table-type recordsets
' with an index set. Number allocation edits a counter record, saves it through UpdateRec, may
' adopt a number taken from the current posting transaction ID, and sets the class field
' recBatchNo. Several methods reposition the shared consignment recordsets with Seek, so callers
' should re-seek before relying on their current record.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Imports DAO = Microsoft.Office.Interop.Access.Dao


Partial Class UpdateCustomerOrder

    ''' <summary>
    ''' QOI selects the series: "O" uses the PackSlipNo counter, "Q" the QuoteNo counter, and any
    ''' other value leaves the number 0. Only UpdateCounter = -1 writes anything. Every other value
    ''' returns the stored counter plus one without editing a record, so two such calls can return
    ''' the same number. The result is the trimmed business prefix followed by the number; for
    ''' example, prefix "PS" and a new counter of 42 give "PS42".
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        Dim NextNumber As Double
        Dim newNo As Double
        ' Consignment numbering applies only when a consignment list is set and the business
        ' record enables consignment invoice numbers; otherwise only the Infoset counters are
        ' used.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            If CsgnFrom > "" Then
                ' The source area CsgnFrom takes precedence over CsgnList when finding the area's
                ' counter record.
                CsgnAreaSet.Seek("=", CsgnFrom)
            Else
                CsgnAreaSet.Seek("=", CsgnList)
            End If
            If Not CsgnAreaSet.NoMatch Then
                ' UpdateCounter = 0 means DO NOT INCREMENT INTERNAL COUNTERS; JUST UPDATE RECBATCHNO (IF POSTING DATA IS PRESENT)
                ' UpdateCounter = -1 means INCREMENT ALL COUNTERS, UPDATE RECBATCHNO (IF POSTING DATA IS PRESENT) AND GIVE A NEW (UNIQUE) NUMBER
                ' UpdateCounter = 1 means DO NOT INCREMENT INTERNAL COUNTERS; JUST UPDATE RECBATCHNO (IF POSTING DATA IS PRESENT) AND RETURN CURRENT COUNTER VALUES

                If UpdateCounter = -1 Then
                    If QOI = "O" Then
                        ' An area keeps its own series only while its PackSlipNo is positive; a
                        ' blank or zero counter falls back to the Infoset counter in the Else
                        ' branch.
                        If Val(CsgnAreaSet.Fields("PackSlipNo").Value & "") > 0 Then
                            ' A failed edit aborts the allocation by throwing with the text left
                            ' in PBS.errorMessage.
                            If EditRec(CsgnAreaSet) = False Then Throw New System.Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                            CsgnAreaSet.Fields("PackSlipNo").Value = Val(CsgnAreaSet.Fields("PackSlipNo").Value & "") + 1
                            NextNumber = Val(CsgnAreaSet.Fields("PackSlipNo").Value & "")
                            ' Area records keep their batch counter in Batchno, while Infoset uses
                            ' Recbatchno; recBatchNo is a class field, so the incremented value
                            ' stays on the instance after the call.
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo

                            If _PostingUID > 0 And _TransactionID > "" Then
                                ' Characters 3 to 12 of the transaction ID are read as the number.
                                ' Val stops at the first non-numeric character, so leftover
                                ' letters give 0 or a truncated value.
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    newNo = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    ' Replace removes every occurrence of the prefix within those
                                    ' characters before Val reads them.
                                    newNo = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If

                                'set the transaction id only if it is within 99 of our existing number
                                If Math.Abs(newNo - NextNumber) < 100 Then
                                    ' Worked example, with the counter just raised to 501. A
                                    ' transaction number of 520 is within 99, so the stored
                                    ' counter becomes Max(520, 500) = 520 and 520 is returned. A
                                    ' number of 480 stores Max(480, 500) = 500, so the counter
                                    ' never drops below its previous value, and 480 is returned. A
                                    ' number of 700 differs by 199 and is ignored, so 501 stands.
                                    CsgnAreaSet.Fields("PackSlipNo").Value = Math.Max(newNo, NextNumber - 1)
                                    NextNumber = newNo
                                End If
                                'end setting the transaction id in preference to next auto-number
                            End If


                            ' The save goes through UpdateRec, which retries several times before
                            ' reporting False.
                            If UpdateRec(CsgnAreaSet) = False Then Throw New System.Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                        Else
                            ' For areas without their own series, the Infoset counter and its
                            ' Recbatchno are advanced instead, so these numbers share one sequence
                            ' with non-consignment documents.
                            If EditRec(Infoset) = False Then Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
                            Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                            NextNumber = Val(Infoset.Fields("PackSlipNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo

                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    newNo = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    newNo = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If

                                'set the transaction id only if it is within 99 of our existing number
                                If Math.Abs(newNo - NextNumber) < 100 Then
                                    Infoset.Fields("PackSlipNo").Value = Math.Max(newNo, NextNumber - 1)
                                    NextNumber = newNo
                                End If
                                'end setting the transaction id in preference to next auto-number
                            End If

                            If UpdateRec(Infoset) = False Then Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
                        End If
                    End If

                    ' The quote branch repeats the pack-slip branch step for step on QuoteNo; keep
                    ' the two in step when changing either.
                    If QOI = "Q" Then
                        If Val(CsgnAreaSet.Fields("QuoteNo").Value & "") > 0 Then
                            If EditRec(CsgnAreaSet) = False Then Throw New System.Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                            CsgnAreaSet.Fields("QuoteNo").Value = Val(CsgnAreaSet.Fields("QuoteNo").Value & "") + 1
                            NextNumber = Val(CsgnAreaSet.Fields("QuoteNo").Value & "")
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo

                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    newNo = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    newNo = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                'set the transaction id only if it is within 99 of our existing number
                                If Math.Abs(newNo - NextNumber) < 100 Then
                                    CsgnAreaSet.Fields("QuoteNo").Value = Math.Max(newNo, NextNumber - 1)
                                    NextNumber = newNo
                                End If
                                'end setting the transaction id in preference to next auto-number
                            End If

                            If UpdateRec(CsgnAreaSet) = False Then Throw New System.Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                        Else
                            If EditRec(Infoset) = False Then Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
                            Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                            NextNumber = Val(Infoset.Fields("QuoteNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo

                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    newNo = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    newNo = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If

                                'set the transaction id only if it is within 99 of our existing number
                                If Math.Abs(newNo - NextNumber) < 100 Then
                                    Infoset.Fields("QuoteNo").Value = Math.Max(newNo, NextNumber - 1)
                                    NextNumber = newNo
                                End If
                                'end setting the transaction id in preference to next auto-number
                            End If

                            If UpdateRec(Infoset) = False Then Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
                        End If
                    End If

                Else
                    ' Read-only preview: the same area-or-Infoset choice as above, returning the
                    ' stored value plus one without editing, saving or touching recBatchNo.
                    If QOI = "O" Then
                        If Val(CsgnAreaSet.Fields("PackSlipNo").Value & "") > 0 Then
                            NextNumber = Val(CsgnAreaSet.Fields("PackSlipNo").Value & "") + 1
                        Else
                            NextNumber = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                        End If
                    End If
                    If QOI = "Q" Then
                        If Val(CsgnAreaSet.Fields("QuoteNo").Value & "") > 0 Then
                            NextNumber = Val(CsgnAreaSet.Fields("QuoteNo").Value & "") + 1
                        Else
                            NextNumber = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                        End If
                    End If
                End If
            Else
                ' An area that cannot be found yields number 0, so the result is the prefix
                ' followed by "0" and nothing is written.
                NextNumber = 0
            End If
        Else
            ' UpdateCounter = 0 means DO NOT INCREMENT INTERNAL COUNTERS; JUST UPDATE RECBATCHNO (IF POSTING DATA IS PRESENT)
            ' UpdateCounter = -1 means INCREMENT ALL COUNTERS, UPDATE RECBATCHNO (IF POSTING DATA IS PRESENT) AND GIVE A NEW (UNIQUE) NUMBER
            ' UpdateCounter = 1 means DO NOT INCREMENT INTERNAL COUNTERS; JUST UPDATE RECBATCHNO (IF POSTING DATA IS PRESENT) AND RETURN CURRENT COUNTER VALUES
            If UpdateCounter = -1 Then
                ' The edit is opened before the series is chosen. Even a QOI other than "O" or "Q"
                ' therefore advances Recbatchno and saves the record while returning number 0.
                If EditRec(Infoset) = False Then Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
                If QOI = "O" Then
                    Infoset.Fields("PackSlipNo").Value = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                    NextNumber = Val(Infoset.Fields("PackSlipNo").Value & "")

                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            newNo = Val(Mid(_TransactionID, 3, 10))
                        Else
                            newNo = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                        End If

                        'set the transaction id only if it is within 99 of our existing number
                        If Math.Abs(newNo - NextNumber) < 100 Then
                            Infoset.Fields("PackSlipNo").Value = Math.Max(newNo, NextNumber - 1)
                            NextNumber = newNo
                        End If
                        'end setting the transaction id in preference to next auto-number
                    End If
                End If

                If QOI = "Q" Then
                    Infoset.Fields("QuoteNo").Value = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                    NextNumber = Val(Infoset.Fields("QuoteNo").Value & "")

                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            newNo = Val(Mid(_TransactionID, 3, 10))
                        Else
                            newNo = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                        End If

                        'set the transaction id only if it is within 99 of our existing number
                        If Math.Abs(newNo - NextNumber) < 100 Then
                            Infoset.Fields("QuoteNo").Value = Math.Max(newNo, NextNumber - 1)
                            NextNumber = newNo
                        End If
                        'end setting the transaction id in preference to next auto-number
                    End If
                End If

                ' Here Recbatchno is advanced after the number is chosen and saved in the same
                ' update as the counter.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
            Else
                ' Preview only; nothing is edited or saved on this path.
                If QOI = "O" Then
                    NextNumber = Val(Infoset.Fields("PackSlipNo").Value & "") + 1
                End If
                If QOI = "Q" Then
                    NextNumber = Val(Infoset.Fields("QuoteNo").Value & "") + 1
                End If
            End If
        End If

        ' Str puts a leading space before positive numbers, which Trim removes; a DBNull prefix
        ' becomes an empty string through the & "" concatenation.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(NextNumber))
    End Function


    ''' <summary>
    ''' Maps codes "A" to "H" onto the matching TaxRate field of Pbsinfoset; any other code and a
    ''' blank field both give 0. The Single rate is returned converted to a string, so a stored 7.5
    ''' comes back as "7.5".
    ''' </summary>
    Public Function TaxpcDAO(ByVal Cde As String) As String
        ' get the tax rate for tax #Cde
        Dim Taxpc As Single = 0

        If Cde = "A" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then Taxpc = Val(Pbsinfoset.Fields("TaxRateH").Value & "")

        Return Taxpc
    End Function

    ''' <summary>
    ''' Returns True at once for a back order, without touching stkO. Otherwise every stkO row from
    ''' index 1 has its UID cleared. Each saved stktrans row for ID, in lne order, then claims the
    ''' first still-unclaimed stkO row with the same part. Two order rows for part X and two X
    ''' transactions therefore pair in line order. Transactions with no free matching row are
    ''' skipped.
    ''' </summary>
    Public Function MatchOrdersDAO(ByVal ID As String) As Boolean
        Try
            If Trim(PBS.getO(pbsO, 1, "PackSlip")) = "BackOrder" Then Return True

            ' Index 0 of stkO is skipped here and in the matching loop below.
            For s As Integer = 1 To stkO.Length - 1
                PBS.putO(stkO, s, "UID", "0")
            Next

            ' Single quotes in ID are doubled so the value stays inside the SQL string literal.
            Dim Sql As String = "SELECT * FROM stktrans WHERE ID = '" & Replace(ID, "'", "''") & "' order by lne asc"
            Dim tmptable As DAO.Recordset = Pbodb.CreateDynaset(Sql)

            ' A dynaset reports a nonzero RecordCount as soon as it has any row, so this guards
            ' only the empty case.
            If tmptable.RecordCount > 0 Then
                tmptable.MoveFirst()
                While Not tmptable.EOF
                    For s As Integer = 1 To stkO.Length - 1
                        If Trim(PBS.getO(stkO, s, "StoredPart")) = Trim(tmptable.Fields("Part").Value & "") And Val(PBS.getO(stkO, s, "UID")) = 0 Then
                            ' record UID of the matched stock transaction to avoid matching it twice
                            PBS.putO(stkO, s, "UID", Trim(Val(tmptable.Fields("UID").Value & "")))
                            ' Stopping at the first free row makes one transaction fill at most
                            ' one order row.
                            Exit For
                        End If
                    Next
                    tmptable.MoveNext()
                End While
            End If

            tmptable.Close()

        Catch ex As Exception
            ' On any error the method logs it with the class and method name, copies the message
            ' into PBS.errorMessage and returns False.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Returns the in-stock quantity of CGPart. When CsgnYN is False it comes from the product
    ''' record; otherwise it comes from consignment stock, for one area or summed over areas when
    ''' Area is "ALL" in any letter case. Missing records and an empty area give 0.
    ''' </summary>
    Public Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        Dim CGInStk As Single = 0
        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then CGInStk = Val(Prodset.Fields("InStkQty").Value & "")
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking >= (part, Null) lands on the first consignment row for the part; the
                ' loop walks rows while the part stays the same and stops at end of file.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' Areas whose code contains "#" are left out of the total.
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            ' This Seek moves CsgnAreaSet's current record, which
                            ' NextNumberSeriesDAO also reads. Areas with no CsgnAreaSet record or
                            ' with Exclude set are left out, so areas holding 5, 3 and an excluded
                            ' 4 total 8.
                            CsgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not CsgnAreaSet.NoMatch Then If CsgnAreaSet.Fields("Exclude").Value = False Then CGInStk = CGInStk + Val(CsgnSet.Fields("InStkQty").Value & "")
                        End If
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit While
                    End While
                End If
            Else
                If Area > "" Then
                    CsgnSet.Seek("=", CGPart, Area)
                    If Not CsgnSet.NoMatch Then CGInStk = Val(CsgnSet.Fields("InStkQty").Value & "")
                End If
            End If
        End If
        Return CGInStk
    End Function

    ''' <summary>
    ''' Saves the pending edit on tbl, pausing and retrying when Update throws. ErrX counts
    ''' failures; once it has reached 4, the fifth consecutive failure returns False with the
    ''' exception text in PBS.errorMessage. Success returns True.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ErrX As Integer = 0

        ' Cleared first so any message present afterwards comes from this call.
        PBS.errorMessage = ""

UpdateAgain:
        Try
            tbl.Update(1, False)
        Catch ex As Exception
            If ErrX > 3 Then
                PBS.errorMessage = ex.Message
                Return False
            End If
            ' Pausing and calling DBEngine.Idle gives the database engine time to finish pending
            ' work before the retry.
            Delay()
            DBEngine.Idle()
            ErrX = ErrX + 1
            GoTo UpdateAgain
        End Try

        Return True
    End Function

End Class
