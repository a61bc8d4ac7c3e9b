' Hands out the next invoice, credit or transfer number and reads some related invoice data
' through DAO recordsets. Numbers come from a per-area counter in CsgnAreaSet when consignment
' numbering is on and that counter is above zero, and otherwise from the general counter in
' Infoset; invoice and credit numbers can be moved to a nearby posted transaction number. Passing
' -1 as UpdateCounter commits the increments, and any other value only computes the number and
' writes nothing. Besides the returned text, the number routine sets the class field recBatchNo,
' and on failure the routines put the error text in errorMessage. The file also looks up tax rates
' by code and links stock transaction rows to the in-memory part lines held in stkO.
Imports QuasaNo.PBS
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Math
Imports System.Text.RegularExpressions

Partial Class UpdateInvoice
#Region "Global module variables"
#End Region 'Global module variables
    ''' <summary>
    ''' QOI selects the series ("I" invoice, "C" credit, "X" transfer); any other value leaves
    ''' InvNumber at 0, so the result is the prefix followed by "0". With UpdateCounter = -1, the
    ''' chosen counter and its batch number are raised and saved before returning, and a failed save
    ''' throws with errorMessage attached.
    ''' </summary>
    Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
#Region "Get next available order, invoice, credit or transfer number from file"
        ' Kept as Double because counters and transaction numbers are read with Val, and the
        ' result is formatted at the end with Str.
        Dim InvNumber As Double
        Dim NewNumber As Double = 0
        ' The source area is read from the first row of pbsO and is only used to locate the
        ' counter for transfers.
        CsgnFrom = getO(pbsO, 1, "CsgnFrom")
        ' Per-area numbering needs both a non-empty CsgnList and the business flag; otherwise only
        ' Infoset counters are used.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then 'test for sequential autonumber of documents - get next available number for selected document type
            ' Transfers draw their number from the area they leave, and invoices and credits from
            ' the selected area.
            If QOI = "X" Then
                CsgnAreaSet.Seek("=", CsgnFrom)
            Else
                CsgnAreaSet.Seek("=", CsgnList)
            End If

            ' An unknown area yields number 0 and leaves recBatchNo untouched.
            If CsgnAreaSet.NoMatch = False Then
                If UpdateCounter = -1 Then
                    If QOI = "I" Then
                        ' A zero or blank area counter means the area has no series of its own, so
                        ' the Infoset counter is used instead.
                        If Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") > 0 Then
                            EditRec(CsgnAreaSet)
                            CsgnAreaSet.Fields("InvoiceNo").Value = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                            InvNumber = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "")
                            ' The area's own Batchno, not Infoset's Recbatchno, is raised when the
                            ' area counter is used.
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    ' The first two characters of the transaction ID are skipped
                                    ' and up to ten are read. For example "XX1045" gives 1045, and
                                    ' with prefix "INV" the text "XXINV1045" becomes "1045" once
                                    ' the prefix is removed.
                                    NewNumber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewNumber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                ' The transaction number is adopted only when it is within 99 of
                                ' the incremented counter, in either direction. The counter keeps
                                ' the higher of it and its old value. For example, counter 1000 becomes 1001
                                ' and a transaction number of 1045 is used, so the next invoice is
                                ' 1046. A transaction number of 1200 is ignored and 1001 stands.
                                If Abs(NewNumber - InvNumber) < 100 Then
                                    ' When the transaction number is lower, the old counter value
                                    ' is restored. For example, with counter 1000 raised to 1001
                                    ' and a transaction number of 990, the counter stays at 1000
                                    ' and 990 is returned.
                                    CsgnAreaSet.Fields("InvoiceNo").Value = Math.Max(NewNumber, InvNumber - 1)
                                    InvNumber = NewNumber
                                End If
                            End If
                            If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage)
                        Else
                            ' In the fallback, Infoset's counter is locked for editing,
                            ' incremented and saved exactly as it would be without per-area
                            ' numbering.
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                            Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                            InvNumber = Val(Infoset.Fields("InvoiceNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewNumber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewNumber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                ' Follows the same within-99 rule as the area counter, applied to
                                ' Infoset's invoice counter.
                                If Abs(NewNumber - InvNumber) < 100 Then
                                    Infoset.Fields("InvoiceNo").Value = Math.Max(NewNumber, InvNumber - 1)
                                    InvNumber = NewNumber
                                End If
                            End If
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                        End If
                    End If
                    ' Credits repeat the invoice logic, using the CreditNo counters and the same
                    ' batch numbers.
                    If QOI = "C" Then
                        If Val(CsgnAreaSet.Fields("CreditNo").Value & "") > 0 Then
                            EditRec(CsgnAreaSet)
                            CsgnAreaSet.Fields("CreditNo").Value = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                            InvNumber = Val(CsgnAreaSet.Fields("CreditNo").Value & "")
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewNumber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewNumber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                If Abs(NewNumber - InvNumber) < 100 Then
                                    CsgnAreaSet.Fields("CreditNo").Value = Math.Max(NewNumber, InvNumber - 1)
                                    InvNumber = NewNumber
                                End If
                            End If
                            If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                            Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                            InvNumber = Val(Infoset.Fields("CreditNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                                    NewNumber = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    NewNumber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                                End If
                                If Abs(NewNumber - InvNumber) < 100 Then
                                    Infoset.Fields("CreditNo").Value = Math.Max(NewNumber, InvNumber - 1)
                                    InvNumber = NewNumber
                                End If
                            End If
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                        End If
                    End If
                    ' Transfers take the incremented counter as it is and never adopt a
                    ' transaction number.
                    If QOI = "X" Then
                        If Val(CsgnAreaSet.Fields("TransferNo").Value & "") > 0 Then
                            EditRec(CsgnAreaSet)
                            CsgnAreaSet.Fields("TransferNo").Value = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                            InvNumber = Val(CsgnAreaSet.Fields("TransferNo").Value & "")
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error Info EditRec-" & errorMessage)
                            Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                            InvNumber = Val(Infoset.Fields("TransferNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                        End If
                    End If
                Else
                    ' Preview path: the next number is computed as stored value + 1 and nothing is
                    ' saved, so two previews before a commit show the same number.
                    If QOI = "I" Then
                        If Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") > 0 Then
                            InvNumber = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1 'Batchno should not be updated as we use the recordbatchno to obtain the invoiceno in advice screen
                        Else
                            InvNumber = Val(Infoset.Fields("InvoiceNo").Value & "") + 1 'InvoiceNo from Infoset used as in advice screen InvNumber is used to find the InvoiceNo from recbatchno
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                    If QOI = "C" Then
                        If Val(CsgnAreaSet.Fields("CreditNo").Value & "") > 0 Then
                            InvNumber = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        Else
                            InvNumber = Val(Infoset.Fields("CreditNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                    If QOI = "X" Then
                        If Val(CsgnAreaSet.Fields("TransferNo").Value & "") > 0 Then
                            InvNumber = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        Else
                            InvNumber = Val(Infoset.Fields("TransferNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                End If
            Else
                ' Seek found no area record, so the result is the prefix followed by "0".
                InvNumber = 0
            End If
        Else
            ' Without per-area numbering, one EditRec/UpdateRec pair on Infoset covers whichever
            ' counter QOI selects, plus Recbatchno.
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error Info EditRec-" & errorMessage)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    InvNumber = Val(Infoset.Fields("InvoiceNo").Value & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            NewNumber = Val(Mid(_TransactionID, 3, 10))
                        Else
                            NewNumber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                        End If
                        ' Equal numbers need no change, because Max(N, N-1) would store N, which
                        ' the counter already holds.
                        If NewNumber <> InvNumber Then
                            If Abs(NewNumber - InvNumber) < 100 Then
                                Infoset.Fields("InvoiceNo").Value = Math.Max(NewNumber, InvNumber - 1)
                                InvNumber = NewNumber
                            End If
                        End If
                    End If
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    InvNumber = Val(Infoset.Fields("CreditNo").Value & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset.Fields("Prefix").Value & "") = "" Then
                            NewNumber = Val(Mid(_TransactionID, 3, 10))
                        Else
                            NewNumber = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset.Fields("Prefix").Value & ""), ""))
                        End If
                        If NewNumber <> InvNumber Then
                            If Abs(NewNumber - InvNumber) < 100 Then
                                Infoset.Fields("CreditNo").Value = Math.Max(NewNumber, InvNumber - 1)
                                InvNumber = NewNumber
                            End If
                        End If
                    End If
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    InvNumber = Val(Infoset.Fields("TransferNo").Value & "")
                End If
                ' Recbatchno is raised here even when QOI matches none of the three series.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
            Else
                ' Preview without per-area numbering also reads Infoset only and saves nothing.
                If QOI = "I" Then InvNumber = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then InvNumber = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then InvNumber = Val(Infoset.Fields("TransferNo").Value & "") + 1
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            End If
        End If

        ' Str puts a leading space before positive numbers, which Trim removes. For example,
        ' prefix "INV" and number 1046 give "INV1046".
        NextNumberSeriesDAO = Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(InvNumber))
#End Region 'Get next available order, invoice, credit or transfer number from file
    End Function
    ''' <summary>
    ''' Returns the rate stored for tax codes "A" to "H" in Pbsinfoset, read with Val; any other
    ''' code, or a blank rate, gives 0. The Single is returned as its string form.
    ''' </summary>
    Function TaxpcDAO(ByVal Cde As String) As String
        Dim f As Single = 0
        If Cde = "A" Then f = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then f = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then f = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then f = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then f = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then f = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then f = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then f = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        TaxpcDAO = f
    End Function

    ''' <summary>
    ''' Marks each part line in stkO with the UID of a stock transaction row saved under the given
    ''' ID. Returns True on success, and False with errorMessage set after any exception.
    ''' </summary>
    Function MatchOrdersDAO(ByVal ID As String) As Boolean
#Region "Match orders to specified QDoc"
        Try
            Dim Rdc As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim SQL As String

            Dim l As Integer

            ' Element 0 of stkO is skipped here and in the matching loop, so only lines from 1
            ' upward take part; every line starts unmatched with UID "0".
            For l = 1 To stkO.Length - 1
                putO(stkO, l, "UID", "0")
            Next
#Region "Do the matching"
            ' Single quotes in ID are doubled so the value stays inside the SQL literal, and
            ' ordering by lne pairs repeated parts in line order.
            SQL = "SELECT * FROM stktrans WHERE ID = '" & Replace(ID, "'", "''") & "' order by lne asc"
            Rdc = Pbodb.OpenRecordset(SQL)
            If Rdc.RecordCount > 0 Then
                Rdc.MoveFirst()
                While Rdc.EOF = False
                    For l = 1 To stkO.Length - 1
                        ' Each transaction row goes to the first line with the same trimmed part
                        ' whose UID is still 0, so a part repeated on three lines takes the first
                        ' three matching rows in lne order. A row with no free line is skipped,
                        ' and a row whose UID reads as 0 leaves its line open for the next row.
                        If Trim(getO(stkO, l, "StoredPart")) = Trim(Rdc.Fields("Part").Value & "") And Val(getO(stkO, l, "UID")) = 0 Then
                            putO(stkO, l, "UID", Trim(Val(Rdc.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next
                    Rdc.MoveNext()
                End While
            End If
            Rdc.Close()
#End Region 'Do the matching
            MatchOrdersDAO = True
        Catch ex As Exception
            ' The log entry names the class and this method, so the caller only needs to check the
            ' False result and errorMessage.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            MatchOrdersDAO = False
        End Try
#End Region 'Match orders to specified QDoc
    End Function
End Class
