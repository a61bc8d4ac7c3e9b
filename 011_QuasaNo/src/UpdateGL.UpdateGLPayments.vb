' Posts cash payments and cash receipts from the line rows in stkO to the general ledger, all
' inside one DAO transaction. Each method first takes a batch number: it reuses the one stored on
' row 1 after undoing that batch, or it increments the GL info batch counter. For each usable line
' it then writes an account row, a bank row and, when GST applies, a GST control row, all sharing
' the batch, line number and a running TransID, and posts graph figures. It advances the last
' posting UID, commits, and only then passes the collected account list to GLBalance. Both methods
' report failure by returning False with errorMessage set, and they share the class fields
' DBBeginTrans, _PostingUID and _TransactionID.
Imports System.Xml.Serialization
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateGL


    ''' <summary>
    ''' Returns True once every row is committed and balances are refreshed, and False after logging
    ''' and rolling back on any failure. exrate scales every amount written, so each ledger figure
    ''' is the line amount times the rate.
    ''' </summary>
    Private Function UpdateGLPayments(exrate As Single, Optional ByVal trnid As String = "") As Boolean
        ' newtrnid counts ledger rows across the whole batch, not per line: two lines where only
        ' the first has GST get TransIDs 1, 2, 3 and then 4, 5.
        Dim newbid, newtrnid As Double
        Dim DueDate, Trndate As Date
        Dim linenum As Integer
        Dim Postings As String
        Dim cntrlGSTInput As String
        Dim ctrlBank As String

        Dim Amount, gst As Double
        Dim chqno As String
        Dim Presented As Boolean

        Dim AccCode As String
        Dim reference As String


        newtrnid = 0
        Postings = ""

        ' Set when any line's due date falls in a different month or year from the GL date, and
        ' passed on to GLBalance.
        Dim ToArchive As Boolean
        ToArchive = False

        'start the Transaction
        DBEngine.BeginTrans()
        ' The catch block reads this flag so that it rolls back only while the transaction is
        ' still open.
        DBBeginTrans = True

        Try
            ' A nonzero batch on row 1 means the lines were loaded from an existing batch; Val
            ' gives 0 for an empty or non-numeric value, which leads to a new batch.
            newbid = Val(PBS.getO(stkO, 1, "Batch"))
            cntrlGSTInput = Trim(GLInfoSet.Fields("GSTInputCtrl").Value & "")
            Trndate = CDate(GLInfoSet.Fields("GLDate").Value)


            ctrlBank = Trim(PBS.getO(stkO, 1, "BankAccount"))

            ' Either branch leaves newbid as the batch number stamped on every row below; undoing
            ' the old batch first stops its rows from being counted twice.
            If newbid > 0 Then
                If (GLPayUndo(exrate, newbid) = False) Then Throw New Exception("GLPayUndo:" & errorMessage)
            Else
                If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                ' With a stored Batchno of 41 the new batch is 42, and it is written back at once,
                ' so a rollback also restores 41.
                newbid = Val(GLInfoSet.Fields("Batchno").Value & "") + 1
                GLInfoSet.Fields("Batchno").Value = newbid
                If (UpdateRec(GLInfoSet) = False) Then Throw New Exception(errorMessage)
            End If

            ' Row 0 of stkO is never visited; lines run from index 1 to the last index, and row 1
            ' also supplies the batch number read earlier.
            For linenum = 1 To stkO.Length - 1
                chqno = Trim(PBS.getO(stkO, linenum, "GLID"))
                reference = Trim(PBS.getO(stkO, linenum, "Reference"))
                AccCode = Trim(PBS.getO(stkO, linenum, "GLCode"))
                ' CDate throws on an empty or unparseable due date, which rolls back the whole
                ' batch.
                DueDate = CDate(PBS.getO(stkO, linenum, "DueDate"))
                ' A due date in the month after the GL date differs in month, so ToArchive becomes
                ' True; the check runs before the skip test, so skipped lines can still set it.
                If (Month(DueDate) <> Month(Trndate)) Or (Year(DueDate) <> Year(Trndate)) Then
                    ToArchive = True 'we have posted a payment that will not be archived
                End If

                Amount = Val(PBS.getO(stkO, linenum, "Amount"))
                gst = Val(PBS.getO(stkO, linenum, "GST"))
                ctrlBank = Trim(PBS.getO(stkO, linenum, "BankAccount"))
                ' ctrlBank is re-read per line, so each line may post against its own bank
                ' account.
                Presented = PBS.fnTrue(PBS.getO(stkO, linenum, "Presented"))

                ' Lines with a zero amount or an empty account code write nothing; for strings, >
                ' "" holds for any non-empty value.
                If (Amount <> 0) And (AccCode > "") Then

                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    newtrnid += 1
                    GLTrnSet.Fields("Trntype").Value = "CP"
                    ' The cheque number is cut to 8 characters for both ID and ChqNo, so longer
                    ' GLIDs that share their first 8 characters produce the same ID.
                    GLTrnSet.Fields("ID").Value = "CP" & Left(chqno, 8)
                    GLTrnSet.Fields("Date").Value = Trndate
                    GLTrnSet.Fields("DueDate").Value = DueDate
                    GLTrnSet.Fields("GLCode").Value = AccCode
                    ' The reference is trimmed to the field's defined size so the write does not
                    ' exceed the column.
                    If (reference > "") Then GLTrnSet.Fields("Reference").Value = Left(reference, GLTrnSet.Fields("Reference").Size)
                    If chqno > "" Then GLTrnSet.Fields("ChqNo").Value = Left(chqno, 8)
                    GLTrnSet.Fields("BankCtrl").Value = ctrlBank
                    GLTrnSet.Fields("GSTInputCtrl").Value = Trim(cntrlGSTInput)
                    ' The account row carries the amount net of GST: Amount 110, gst 10, exrate
                    ' 1.5 gives a debit of 150 and a GST of 15.
                    GLTrnSet.Fields("Debit").Value = (Amount - gst) * exrate
                    GLTrnSet.Fields("GST").Value = gst * exrate
                    GLTrnSet.Fields("Presented").Value = Presented
                    GLTrnSet.Fields("Batch").Value = newbid
                    GLTrnSet.Fields("TransID").Value = newtrnid
                    GLTrnSet.Fields("Lne").Value = linenum
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("EnteredFrom").Value = "GLP"

                    If (UpdateRec(GLTrnSet) = False) Then Throw New Exception(errorMessage)

                    'Bank
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    ' AddNewRec starts a fresh row, so fields not set here, such as BankCtrl, keep
                    ' whatever defaults the new record has.
                    newtrnid += 1
                    GLTrnSet.Fields("Trntype").Value = "CP"
                    GLTrnSet.Fields("ID").Value = "CP" & Left(chqno, 8)
                    GLTrnSet.Fields("Date").Value = Trndate
                    GLTrnSet.Fields("DueDate").Value = DueDate
                    GLTrnSet.Fields("GLCode").Value = ctrlBank
                    If (reference > "") Then GLTrnSet.Fields("Reference").Value = Left(reference, GLTrnSet.Fields("Reference").Size)
                    If chqno > "" Then GLTrnSet.Fields("ChqNo").Value = Left(chqno, 8)
                    ' The bank row is credited the gross amount; in the example above 110 × 1.5 =
                    ' 165, which equals the 150 debit plus the 15 GST row.
                    GLTrnSet.Fields("Credit").Value = Amount * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Presented").Value = Presented
                    GLTrnSet.Fields("Batch").Value = newbid
                    ' GLFromCode links the bank and GST rows back to the line's account code.
                    GLTrnSet.Fields("GLFromCode").Value = AccCode
                    GLTrnSet.Fields("TransID").Value = newtrnid
                    GLTrnSet.Fields("Lne").Value = linenum
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("EnteredFrom").Value = "GLP"

                    If (UpdateRec(GLTrnSet) = False) Then Throw New Exception(errorMessage)


                    'Now allocate the GST entry if necessary.

                    If (Pbsinfoset.Fields("GSTActivated").Value = True) And (gst <> 0) Then
                        ' The GST row is written only when GST is switched on in Pbsinfoset and
                        ' the line has a nonzero GST amount.
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        newtrnid += 1
                        GLTrnSet.Fields("Trntype").Value = "CP"
                        If chqno > "" Then GLTrnSet.Fields("ID").Value = "CP" & Left(chqno, 8)
                        GLTrnSet.Fields("Date").Value = Trndate
                        GLTrnSet.Fields("DueDate").Value = DueDate
                        GLTrnSet.Fields("GLCode").Value = cntrlGSTInput
                        If (reference > "") Then GLTrnSet.Fields("Reference").Value = Left(reference, GLTrnSet.Fields("Reference").Size)
                        If chqno > "" Then GLTrnSet.Fields("ChqNo").Value = Left(chqno, 8)
                        GLTrnSet.Fields("Debit").Value = gst * exrate
                        GLTrnSet.Fields("GST").Value = 0
                        GLTrnSet.Fields("Presented").Value = Presented
                        GLTrnSet.Fields("Batch").Value = newbid
                        GLTrnSet.Fields("GLFromCode").Value = AccCode
                        GLTrnSet.Fields("TransID").Value = newtrnid
                        GLTrnSet.Fields("Lne").Value = linenum
                        GLTrnSet.Fields("ExchangeRate").Value = exrate
                        GLTrnSet.Fields("EnteredFrom").Value = "GLP"
                        If (UpdateRec(GLTrnSet) = False) Then Throw New Exception(errorMessage)

                    End If

                    ' Payments pass -1 for the account and GST postings and 0 for the bank
                    ' posting; receipts use the opposite values, following the sides that each row
                    ' is posted to.
                    PostGraph(AccCode, DueDate, "Pmt", (Amount - gst) * exrate, -1)

                    Postings = AddGLPost(Postings, AccCode)
                    Postings = AddGLPost(Postings, Trim(ctrlBank))

                    PostGraph(Trim(ctrlBank), DueDate, "Pmt", (Amount) * exrate, 0)

                    ' This runs even when GST is off or zero, in which case the amount passed is
                    ' gst × exrate, possibly 0.
                    PostGraph(Trim(cntrlGSTInput), DueDate, "Pmt", gst * exrate, -1)
                End If
            Next

            ' Each posted line's bank account is added in the loop. The GST control account is
            ' added once, after the loop, so GLBalance rebalances it along with each line's account.
            Postings = AddGLPost(Postings, Trim(ctrlBank))
            Postings = AddGLPost(Postings, Trim(cntrlGSTInput))

            'Update the LastPostingUID
            If EditRec(Businfoset) = False Then Throw New Exception(errorMessage)
            ' A zero _PostingUID takes LastPostingUID plus one and keeps it, so later calls on
            ' this instance reuse that UID.
            If _PostingUID = 0 Then
                ' With a stored LastPostingUID of 7 and _PostingUID of 0, both become 8.
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = CType(Businfoset.Fields("LastPostingUID").Value, Double)
            Else
                ' A _PostingUID of 10 against a stored 7 raises the stored value to 10; a
                ' _PostingUID of 5 leaves 7, so the stored value never goes down.
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception(errorMessage)

            ' Every row, batch counter and UID change above becomes permanent here as one unit.
            DBEngine.CommitTrans()
            ' Cleared before GLBalance so a later exception is logged and returns False without
            ' attempting a rollback of committed work.
            DBBeginTrans = False
            ' Balances are recalculated only for the accounts gathered in Postings, after the
            ' commit, so the recalculation sees the new rows.
            GLBalance(dbLocation, Postings, ToArchive)

            ' Str puts a leading space before a positive number, which Trim removes, so batch 42
            ' is stored as "42".
            _TransactionID = Trim(Str(newbid))

            Return True

        Catch ex As Exception

            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The rollback undoes the batch counter, any undo of the old batch and all rows
            ' written so far.
            If DBBeginTrans = True Then DBEngine.Rollback()
            errorMessage = ex.Message

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Mirrors UpdateGLPayments for receipts: the sides are swapped, so the account and GST payable
    ''' rows are credited and the bank row is debited, with CR types and GLR as the source.
    ''' </summary>
    Private Function UpdateGLReceipts(exrate As Single, Optional ByVal trnid As String = "") As Boolean
        Dim newbid, newtrnid As Double
        Dim Duedate, Trndate As Date
        Dim linenum As Integer
        Dim Postings As String
        Dim cntrlGSTPayable As String
        Dim ctrlBank As String

        Dim Amount, gst As Double
        Dim chqno As String
        Dim Presented As Boolean


        Dim AccCode As String
        Dim reference As String

        newtrnid = 0
        Postings = ""

        Dim ToArchive As Boolean
        ToArchive = False

        DBEngine.BeginTrans()
        DBBeginTrans = True

        Try
            ' A nonzero value here makes the method undo that batch before re-posting the lines
            ' under the same number.
            newbid = Val(PBS.getO(stkO, 1, "Batch")) 'Batch number if EDIT mode
            cntrlGSTPayable = Trim(GLInfoSet.Fields("GSTPayableCtrl").Value & "")
            Trndate = CDate(GLInfoSet.Fields("GLDate").Value)

            ctrlBank = Trim(PBS.getO(stkO, 1, "BankAccount"))

            If newbid > 0 Then
                ' GLRecUndo removes the receipt rows of the existing batch inside the same
                ' transaction, so a later failure restores them.
                If (GLRecUndo(exrate, newbid) = False) Then Throw New Exception("GLPayUndo:" & errorMessage)
            Else
                If EditRec(GLInfoSet) = False Then Throw New Exception(errorMessage)
                newbid = Val(GLInfoSet.Fields("Batchno").Value & "") + 1
                GLInfoSet.Fields("Batchno").Value = newbid
                If (UpdateRec(GLInfoSet) = False) Then Throw New Exception(errorMessage)
            End If

            ' Same line walk as in payments: index 0 is skipped and skipped lines still affect
            ' ToArchive.
            For linenum = 1 To stkO.Length - 1
                chqno = Trim(PBS.getO(stkO, linenum, "GLID"))
                reference = Trim(PBS.getO(stkO, linenum, "Reference"))
                AccCode = Trim(PBS.getO(stkO, linenum, "GLCode"))
                ' As in payments, an unparseable due date throws and rolls back the batch.
                Duedate = CDate(PBS.getO(stkO, linenum, "DueDate"))
                If (Month(Duedate) <> Month(Trndate)) Or (Year(Duedate) <> Year(Trndate)) Then
                    ToArchive = True 'we have posted a payment that will not be archived
                End If

                Amount = Val(PBS.getO(stkO, linenum, "Amount"))
                gst = Val(PBS.getO(stkO, linenum, "GST"))
                ctrlBank = Trim(PBS.getO(stkO, linenum, "BankAccount"))
                Presented = PBS.fnTrue(PBS.getO(stkO, linenum, "Presented"))

                If (Amount <> 0) And (AccCode > "") Then

                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    newtrnid += 1
                    GLTrnSet.Fields("Trntype").Value = "CR"
                    GLTrnSet.Fields("ID").Value = "CR" & Left(chqno, 8)
                    GLTrnSet.Fields("Date").Value = Trndate
                    GLTrnSet.Fields("DueDate").Value = Duedate
                    GLTrnSet.Fields("GLCode").Value = AccCode
                    If (reference > "") Then GLTrnSet.Fields("Reference").Value = Left(reference, GLTrnSet.Fields("Reference").Size)
                    If chqno > "" Then GLTrnSet.Fields("ChqNo").Value = Left(chqno, 8)
                    GLTrnSet.Fields("BankCtrl").Value = ctrlBank
                    GLTrnSet.Fields("GSTPayableCtrl").Value = Trim(cntrlGSTPayable)
                    ' Amount 110, gst 10, exrate 1.5 credits the account 150, while GST and
                    ' GSTRcpt both hold 15.
                    GLTrnSet.Fields("Credit").Value = (Amount - gst) * exrate
                    GLTrnSet.Fields("GST").Value = gst * exrate
                    GLTrnSet.Fields("GSTRcpt").Value = gst * exrate
                    GLTrnSet.Fields("Presented").Value = Presented
                    GLTrnSet.Fields("Batch").Value = newbid
                    GLTrnSet.Fields("TransID").Value = newtrnid
                    GLTrnSet.Fields("Lne").Value = linenum
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("EnteredFrom").Value = "GLR"
                    If (UpdateRec(GLTrnSet) = False) Then Throw New Exception(errorMessage)

                    'Bank
                    If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                    newtrnid += 1
                    GLTrnSet.Fields("Trntype").Value = "CR"
                    GLTrnSet.Fields("ID").Value = "CR" & Left(chqno, 8)
                    GLTrnSet.Fields("Date").Value = Trndate
                    GLTrnSet.Fields("DueDate").Value = Duedate
                    GLTrnSet.Fields("GLCode").Value = ctrlBank
                    If (reference > "") Then GLTrnSet.Fields("Reference").Value = Left(reference, GLTrnSet.Fields("Reference").Size)
                    If chqno > "" Then GLTrnSet.Fields("ChqNo").Value = Left(chqno, 8)
                    ' The bank is debited the gross 165, which equals the 150 account credit plus
                    ' the 15 GST payable credit.
                    GLTrnSet.Fields("Debit").Value = Amount * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Presented").Value = Presented
                    GLTrnSet.Fields("Batch").Value = newbid
                    GLTrnSet.Fields("GLFromCode").Value = AccCode
                    GLTrnSet.Fields("TransID").Value = newtrnid
                    GLTrnSet.Fields("Lne").Value = linenum
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("EnteredFrom").Value = "GLR"
                    If (UpdateRec(GLTrnSet) = False) Then Throw New Exception(errorMessage)

                    'Now allocate the GST entry if necessary.

                    If (Pbsinfoset.Fields("GSTActivated").Value = True) And (gst <> 0) Then
                        If AddNewRec(GLTrnSet) = False Then Throw New Exception(errorMessage)
                        newtrnid += 1
                        GLTrnSet.Fields("Trntype").Value = "CR"
                        If chqno > "" Then GLTrnSet.Fields("ID").Value = "CR" & Left(chqno, 8)
                        GLTrnSet.Fields("Date").Value = Trndate
                        GLTrnSet.Fields("DueDate").Value = Duedate
                        GLTrnSet.Fields("GLCode").Value = cntrlGSTPayable
                        If (reference > "") Then GLTrnSet.Fields("Reference").Value = Left(reference, GLTrnSet.Fields("Reference").Size)
                        If chqno > "" Then GLTrnSet.Fields("ChqNo").Value = Left(chqno, 8)
                        ' Only this row posts the GST to the payable control account; the account
                        ' row records the same figure in its GST and GSTRcpt fields.
                        GLTrnSet.Fields("Credit").Value = gst * exrate
                        GLTrnSet.Fields("GST").Value = 0
                        GLTrnSet.Fields("Presented").Value = Presented
                        GLTrnSet.Fields("Batch").Value = newbid
                        GLTrnSet.Fields("GLFromCode").Value = AccCode
                        GLTrnSet.Fields("TransID").Value = newtrnid
                        GLTrnSet.Fields("Lne").Value = linenum
                        GLTrnSet.Fields("ExchangeRate").Value = exrate
                        GLTrnSet.Fields("EnteredFrom").Value = "GLR"
                        If (UpdateRec(GLTrnSet) = False) Then Throw New Exception(errorMessage)

                    End If

                    ' Receipts pass 0 for the account and GST postings and -1 for the bank, the
                    ' opposite of payments.
                    PostGraph(AccCode, Duedate, "Rcpt", (Amount - gst) * exrate, 0)

                    Postings = AddGLPost(Postings, AccCode)
                    Postings = AddGLPost(Postings, Trim(ctrlBank))

                    PostGraph(Trim(ctrlBank), Duedate, "Rcpt", (Amount) * exrate, -1)

                    PostGraph(Trim(cntrlGSTPayable), Duedate, "Rcpt", gst * exrate, 0)
                End If
            Next

            ' The bank account added here is the one from the last line read, and the GST payable
            ' control is included so GLBalance recalculates it too.
            Postings = AddGLPost(Postings, Trim(ctrlBank))
            Postings = AddGLPost(Postings, Trim(cntrlGSTPayable))

            'Update the LastPostingUID
            If EditRec(Businfoset) = False Then Throw New Exception(errorMessage)
            ' Shares the same UID rule as payments, so a payment and a receipt posted through one
            ' instance get the same posting UID.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = CType(Businfoset.Fields("LastPostingUID").Value, Double)
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception(errorMessage)


            ' Nothing is permanent until this commit; GLBalance below runs outside the
            ' transaction.
            DBEngine.CommitTrans()
            DBBeginTrans = False
            GLBalance(dbLocation, Postings, ToArchive)

            ' Records the batch number that was used, whether new or reused from row 1.
            _TransactionID = Trim(Str(newbid))

            Return True

        Catch ex As Exception

            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' On any failure the batch counter change, the undo and all new rows are discarded
            ' together.
            If DBBeginTrans = True Then DBEngine.Rollback()
            errorMessage = ex.Message

            Return False

        End Try
    End Function


End Class
