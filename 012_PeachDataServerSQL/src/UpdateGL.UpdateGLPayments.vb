' Posts three kinds of general ledger batch from the rows held in stkO: payments, receipts and
' journals. Each function opens a database transaction and sets DBBeginTrans. It either reverses
' the batch named on row 1 through its undo function or takes the next batch number from
' GLInfoSet, then writes GLTrnSet entries for each row and passes the same amounts to PostGraph.
' It then moves the LastPostingUID counter in Businfoset and commits, and only after the commit
' hands the collected GL codes to GLBalance. On any exception the error is logged and copied to
' errorMessage, the function returns False, and no commit is made.
Option Strict Off
Option Explicit On

Imports System.Math
Imports Microsoft.Office.Interop

Imports PeachDataServerSQL.PBS

Partial Class UpdateGL

    ''' <summary>
    ''' Writes one cash payment batch in which every row that counts produces a net debit to its GL
    ''' code, a gross credit to the bank, and, when GST is active and nonzero, a GST debit to the
    ''' GST input control. Amounts from the rows are multiplied by exrate before they are stored and
    ''' graphed. The trnid argument is not read in this function.
    ''' </summary>
    Private Function UpdateGLPayments(ByVal exrate As Single, Optional ByVal trnid As String = "") As Boolean
        Dim PayId As String, Reference As String, GLCode As String, BankCode As String
        Dim amt As Double, GSTAmt As Double, Presented As Boolean, batch As Double, GSTCode As String, DueDate As Date, PostDate As Date
        Dim TransID As Double = 0
        Dim GLList As String = ""
        Dim LateCycle As Boolean = False
        DBEngine.BeginTrans()
        DBBeginTrans = True

        Try
            ' Row 1 carries the batch number for the whole set. A value above zero means the batch
            ' is being posted again, so the earlier entries are reversed first and the same number
            ' is reused. Otherwise Batchno is incremented, for example 41 becomes 42, and saved
            ' before any rows are written.
            batch = Val(getO(stkO, 1, "Batch"))
            GSTCode = Trim(GLInfoSet.Fields("GSTInputCtrl").Value & "")
            PostDate = GLInfoSet.Fields("GLDate").Value
            BankCode = Trim(getO(stkO, 1, "BankAccount"))
            If batch > 0 Then
                If Not GLPayUndo(exrate, batch) Then Throw New Exception("GLPayUndo:" & errorMessage)
            Else
                EditRec(GLInfoSet)
                batch = Val(GLInfoSet.Fields("Batchno").Value & "") + 1
                GLInfoSet.Fields("Batchno").Value = batch
                UpdateRec(GLInfoSet)
            End If
            ' Rows start at index 1, so whatever sits at index 0 of stkO is never posted.
            For i = 1 To stkO.Length - 1
                PayId = Trim(getO(stkO, i, "GLID"))
                Reference = Trim(getO(stkO, i, "Reference"))
                GLCode = Trim(getO(stkO, i, "GLCode"))
                DueDate = getO(stkO, i, "DueDate")
                ' LateCycle becomes True as soon as any row's due date falls in a different month
                ' or year than the GL date, such as a March due date against an April GL date.
                ' Once set, it stays True for the rest of the batch.
                If Month(DueDate) <> Month(PostDate) Or Year(DueDate) <> Year(PostDate) Then LateCycle = True
                amt = Val(getO(stkO, i, "Amount"))
                GSTAmt = Val(getO(stkO, i, "GST"))
                ' BankCode is taken again from every row, so after the loop it holds the bank
                ' account of the last row.
                BankCode = Trim(getO(stkO, i, "BankAccount"))
                Presented = fnTrue(getO(stkO, i, "Presented"))

                ' Rows with a zero amount or an empty GL code are skipped entirely. They get no
                ' entries and no graph postings, and they add nothing to GLList.
                If amt <> 0 And GLCode > "" Then
                    'Debit the GL with the non-Gst Amt
                    AddNewRec(GLTrnSet)
                    ' TransID keeps counting across the whole batch rather than restarting for
                    ' each row. A first row with GST uses 1, 2 and 3, and the next row starts at
                    ' 4. Lne keeps the row index, so every entry from one row shares the same Lne.
                    TransID += 1
                    GLTrnSet.Fields("Trntype").Value = "CP"
                    ' The ID is "CP" followed by at most the first 8 characters of the payment id.
                    ' ChqNo below uses the same 8-character cut.
                    GLTrnSet.Fields("ID").Value = "CP" & Left(PayId, 8)
                    GLTrnSet.Fields("Date").Value = PostDate
                    GLTrnSet.Fields("DueDate").Value = DueDate
                    GLTrnSet.Fields("GLCode").Value = GLCode
                    ' The reference is cut to the column's defined size so the write fits the
                    ' field.
                    If Reference > "" Then GLTrnSet.Fields("Reference").Value = Left(Reference, GLTrnSet.Fields("Reference").Size)
                    If PayId > "" Then GLTrnSet.Fields("ChqNo").Value = Left(PayId, 8)
                    GLTrnSet.Fields("BankCtrl").Value = BankCode
                    GLTrnSet.Fields("GSTInputCtrl").Value = Trim(GSTCode)
                    ' The GL side takes the amount without GST. For example, an amount of 115 with
                    ' GST of 15 at exrate 1 gives a GL debit of 100, a bank credit of 115 and a
                    ' GST debit of 15. At exrate 2 these become 200, 230 and 30.
                    GLTrnSet.Fields("Debit").Value = (amt - GSTAmt) * exrate
                    GLTrnSet.Fields("GST").Value = GSTAmt * exrate '21/8 this is a redundant item
                    GLTrnSet.Fields("Presented").Value = Presented
                    GLTrnSet.Fields("Batch").Value = batch
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("Lne").Value = i
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("EnteredFrom").Value = "GLP"
                    UpdateRec(GLTrnSet)

                    'Credit the Bank Account with the total amount
                    AddNewRec(GLTrnSet)
                    TransID += 1
                    GLTrnSet.Fields("Trntype").Value = "CP"
                    GLTrnSet.Fields("ID").Value = "CP" & Left(PayId, 8)
                    GLTrnSet.Fields("Date").Value = PostDate
                    GLTrnSet.Fields("DueDate").Value = DueDate
                    GLTrnSet.Fields("GLCode").Value = BankCode
                    If Reference > "" Then GLTrnSet.Fields("Reference").Value = Left(Reference, GLTrnSet.Fields("Reference").Size)
                    If PayId > "" Then GLTrnSet.Fields("ChqNo").Value = Left(PayId, 8)
                    ' The bank entry carries the gross amount and records the row's GL code in
                    ' GLFromCode.
                    GLTrnSet.Fields("Credit").Value = amt * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Presented").Value = Presented
                    GLTrnSet.Fields("Batch").Value = batch
                    GLTrnSet.Fields("GLFromCode").Value = GLCode
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("Lne").Value = i
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("EnteredFrom").Value = "GLP"
                    UpdateRec(GLTrnSet)

                    'Debit the GST account with the GST amount
                    If Pbsinfoset.Fields("GSTActivated").Value = True And GSTAmt <> 0 Then
                        AddNewRec(GLTrnSet)
                        TransID += 1
                        GLTrnSet.Fields("Trntype").Value = "CP"
                        If PayId > "" Then GLTrnSet.Fields("ID").Value = "CP" & Left(PayId, 8)
                        GLTrnSet.Fields("Date").Value = PostDate
                        GLTrnSet.Fields("DueDate").Value = DueDate
                        GLTrnSet.Fields("GLCode").Value = GSTCode
                        If Reference > "" Then GLTrnSet.Fields("Reference").Value = Left(Reference, GLTrnSet.Fields("Reference").Size)
                        If PayId > "" Then GLTrnSet.Fields("ChqNo").Value = Left(PayId, 8)
                        GLTrnSet.Fields("Debit").Value = GSTAmt * exrate
                        GLTrnSet.Fields("GST").Value = 0
                        GLTrnSet.Fields("Presented").Value = Presented
                        GLTrnSet.Fields("Batch").Value = batch
                        GLTrnSet.Fields("GLFromCode").Value = GLCode
                        GLTrnSet.Fields("TransID").Value = TransID
                        GLTrnSet.Fields("Lne").Value = i
                        GLTrnSet.Fields("ExchangeRate").Value = exrate
                        GLTrnSet.Fields("EnteredFrom").Value = "GLP"
                        UpdateRec(GLTrnSet)
                    End If
                    ' The GL and GST amounts are posted to the graph with -1 and the bank amount
                    ' with 0. The GST call on the following lines runs whether or not GST is
                    ' activated.
                    PostGraph(GLCode, DueDate, "Pmt", (amt - GSTAmt) * exrate, -1)
                    ' GLList collects each row's GL code through AddGLPost. The bank and GST codes
                    ' are added once, after the loop.
                    GLList = AddGLPost(GLList, GLCode)
                    PostGraph(Trim(BankCode), DueDate, "Pmt", amt * exrate, 0)
                    PostGraph(Trim(GSTCode), DueDate, "Pmt", GSTAmt * exrate, -1)
                End If
            Next
            GLList = AddGLPost(GLList, Trim(BankCode))
            GLList = AddGLPost(GLList, Trim(GSTCode))
            EditRec(Businfoset)
            ' A zero _PostingUID takes the next counter value, for example 57 becomes 58, and
            ' keeps it. A nonzero one only raises the stored counter when it is larger, so
            ' LastPostingUID never moves backwards.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            UpdateRec(Businfoset)
            ' GLBalance and the later steps run after the commit. If they throw, the catch returns
            ' False even though the entries are already saved.
            DBEngine.CommitTrans()
            DBBeginTrans = False

            'do all the graph and extfin work here..
            GLBalance(dbLocation, GLList, LateCycle)
            ' Str puts a leading space before a positive number, so Trim turns 42 into "42".
            _TransactionID = Trim(Str(batch))

            UpdateGLPayments = True
        Catch ex As Exception
            ' The class and method name are logged with the message. errorMessage holds the text
            ' for the caller, and an undo failure arrives here wrapped with its own errorMessage.
            LogError([GetType].Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirrors UpdateGLPayments with the sides swapped. The GL code is credited net, the bank is
    ''' debited gross, and the GST payable control is credited. Entries are typed "CR" and marked
    ''' "GLR", and GSTRcpt is also filled on the GL entry.
    ''' </summary>
    Private Function UpdateGLReceipts(ByVal exrate As Single, Optional ByVal trnid As String = "") As Boolean
        Dim PayId As String, Reference As String, GLCode As String, BankCode As String
        Dim amt As Double, GSTAmt As Double, Presented As Boolean, batch As Double, GSTCode As String, DueDate As Date, PostDate As Date
        Dim TransID As Double = 0
        Dim GLList As String = ""
        Dim LateCycle As Boolean = False
        DBEngine.BeginTrans()
        DBBeginTrans = True

        Try
            batch = Val(getO(stkO, 1, "Batch"))
            ' Receipts use the GST payable control, where payments use the input control.
            GSTCode = Trim(GLInfoSet.Fields("GSTPayableCtrl").Value & "")
            PostDate = GLInfoSet.Fields("GLDate").Value
            BankCode = Trim(getO(stkO, 1, "BankAccount"))
            If batch > 0 Then
                ' A re-posted receipt batch is reversed by GLRecUndo before the same batch number
                ' is reused.
                If Not GLRecUndo(exrate, batch) Then Throw New Exception("GLPayUndo:" & errorMessage)
            Else
                EditRec(GLInfoSet)
                batch = Val(GLInfoSet.Fields("Batchno").Value & "") + 1
                GLInfoSet.Fields("Batchno").Value = batch
                UpdateRec(GLInfoSet)
            End If
            For i = 1 To stkO.Length - 1
                PayId = Trim(getO(stkO, i, "GLID"))
                Reference = Trim(getO(stkO, i, "Reference"))
                GLCode = Trim(getO(stkO, i, "GLCode"))
                DueDate = getO(stkO, i, "DueDate")
                If Month(DueDate) <> Month(PostDate) Or Year(DueDate) <> Year(PostDate) Then LateCycle = True
                amt = Val(getO(stkO, i, "Amount"))
                GSTAmt = Val(getO(stkO, i, "GST"))
                BankCode = Trim(getO(stkO, i, "BankAccount"))
                Presented = fnTrue(getO(stkO, i, "Presented"))

                If amt <> 0 And GLCode > "" Then
                    'Credit the GL with the non-Gst Amt
                    AddNewRec(GLTrnSet)
                    TransID += 1
                    GLTrnSet.Fields("Trntype").Value = "CR"
                    GLTrnSet.Fields("ID").Value = "CR" & Left(PayId, 8)
                    GLTrnSet.Fields("Date").Value = PostDate
                    GLTrnSet.Fields("DueDate").Value = DueDate
                    GLTrnSet.Fields("GLCode").Value = GLCode
                    If Reference > "" Then GLTrnSet.Fields("Reference").Value = Left(Reference, GLTrnSet.Fields("Reference").Size)
                    If PayId > "" Then GLTrnSet.Fields("ChqNo").Value = Left(PayId, 8)
                    GLTrnSet.Fields("BankCtrl").Value = BankCode
                    GLTrnSet.Fields("GSTPayableCtrl").Value = Trim(GSTCode)
                    ' An amount of 115 with GST of 15 at exrate 1 gives a GL credit of 100, a bank
                    ' debit of 115 and a GST credit of 15.
                    GLTrnSet.Fields("Credit").Value = (amt - GSTAmt) * exrate
                    GLTrnSet.Fields("GST").Value = GSTAmt * exrate '21/8 this is a redundant item
                    ' The GST value is stored in both GST and GSTRcpt on the GL entry.
                    GLTrnSet.Fields("GSTRcpt").Value = GSTAmt * exrate
                    GLTrnSet.Fields("Presented").Value = Presented
                    GLTrnSet.Fields("Batch").Value = batch
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("Lne").Value = i
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("EnteredFrom").Value = "GLR"
                    UpdateRec(GLTrnSet)

                    'Debit the Bank Account with the total amount
                    AddNewRec(GLTrnSet)
                    TransID += 1
                    GLTrnSet.Fields("Trntype").Value = "CR"
                    GLTrnSet.Fields("ID").Value = "CR" & Left(PayId, 8)
                    GLTrnSet.Fields("Date").Value = PostDate
                    GLTrnSet.Fields("DueDate").Value = DueDate
                    GLTrnSet.Fields("GLCode").Value = BankCode
                    If Reference > "" Then GLTrnSet.Fields("Reference").Value = Left(Reference, GLTrnSet.Fields("Reference").Size)
                    If PayId > "" Then GLTrnSet.Fields("ChqNo").Value = Left(PayId, 8)
                    GLTrnSet.Fields("Debit").Value = amt * exrate
                    GLTrnSet.Fields("GST").Value = 0
                    GLTrnSet.Fields("Presented").Value = Presented
                    GLTrnSet.Fields("Batch").Value = batch
                    GLTrnSet.Fields("GLFromCode").Value = GLCode
                    GLTrnSet.Fields("TransID").Value = TransID
                    GLTrnSet.Fields("Lne").Value = i
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("EnteredFrom").Value = "GLR"
                    UpdateRec(GLTrnSet)

                    'Credit the GST account with the GST amount
                    If Pbsinfoset.Fields("GSTActivated").Value = True And GSTAmt <> 0 Then
                        AddNewRec(GLTrnSet)
                        TransID += 1
                        GLTrnSet.Fields("Trntype").Value = "CR"
                        If PayId > "" Then GLTrnSet.Fields("ID").Value = "CR" & Left(PayId, 8)
                        GLTrnSet.Fields("Date").Value = PostDate
                        GLTrnSet.Fields("DueDate").Value = DueDate
                        GLTrnSet.Fields("GLCode").Value = GSTCode
                        If Reference > "" Then GLTrnSet.Fields("Reference").Value = Left(Reference, GLTrnSet.Fields("Reference").Size)
                        If PayId > "" Then GLTrnSet.Fields("ChqNo").Value = Left(PayId, 8)
                        GLTrnSet.Fields("Credit").Value = GSTAmt * exrate
                        GLTrnSet.Fields("GST").Value = 0
                        GLTrnSet.Fields("Presented").Value = Presented
                        GLTrnSet.Fields("Batch").Value = batch
                        GLTrnSet.Fields("GLFromCode").Value = GLCode
                        GLTrnSet.Fields("TransID").Value = TransID
                        GLTrnSet.Fields("Lne").Value = i
                        GLTrnSet.Fields("ExchangeRate").Value = exrate
                        GLTrnSet.Fields("EnteredFrom").Value = "GLR"
                        UpdateRec(GLTrnSet)
                    End If

                    'update graph reg....
                    PostGraph(GLCode, DueDate, "Rcpt", (amt - GSTAmt) * exrate, 0)
                    GLList = AddGLPost(GLList, GLCode)
                    PostGraph(Trim(BankCode), DueDate, "Rcpt", amt * exrate, -1)
                    PostGraph(Trim(GSTCode), DueDate, "Rcpt", GSTAmt * exrate, 0)

                End If
            Next
            ' Only the last row's bank account and the GST payable code are added to GLList.
            GLList = AddGLPost(GLList, Trim(BankCode))
            GLList = AddGLPost(GLList, Trim(GSTCode))
            EditRec(Businfoset)
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            UpdateRec(Businfoset)
            DBEngine.CommitTrans()
            DBBeginTrans = False

            'do all the graph and extfin work here..
            GLBalance(dbLocation, GLList, LateCycle)

            _TransactionID = Trim(Str(batch))

            UpdateGLReceipts = True
        Catch ex As Exception
            LogError([GetType].Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Posts a journal batch with one entry per row. That entry holds both the row's debit and its
    ''' credit, with no bank or GST side. Before writing, each GL code and its account type must
    ''' exist, and a missing one throws and aborts the whole batch.
    ''' </summary>
    Private Function UpdateGLJournals(ByVal exrate As Single, Optional ByVal trnid As String = "") As Boolean
        Dim PayId As String, Reference As String, GLCode As String
        Dim debit As Double, credit As Double, batch As Double, DueDate As Date, PostDate As Date
        Dim LateCycle As Boolean = False
        Dim TransID As Double = 0
        Dim GLList As String = ""
        DBEngine.BeginTrans()
        DBBeginTrans = True

        Try
            batch = Val(getO(stkO, 1, "Batch"))
            PostDate = GLInfoSet.Fields("GLDate").Value
            If batch > 0 Then
                If Not GLJnlUndo(exrate, batch) Then Throw New Exception("GLPayUndo:" & errorMessage)
            Else
                EditRec(GLInfoSet)
                batch = Val(GLInfoSet.Fields("Batchno").Value & "") + 1
                GLInfoSet.Fields("Batchno").Value = batch
                ' GJBatch goes up only when a new journal batch is created, not when an existing
                ' one is re-posted.
                GLInfoSet.Fields("GJBatch").Value = Val(GLInfoSet.Fields("GJBatch").Value & "") + 1
                UpdateRec(GLInfoSet)
            End If

            For i = 1 To stkO.Length - 1
                PayId = Trim(getO(stkO, i, "GLID"))
                Reference = Trim(getO(stkO, i, "Reference"))
                GLCode = Trim(getO(stkO, i, "GLCode"))
                DueDate = getO(stkO, i, "DueDate")
                If Month(DueDate) <> Month(PostDate) Or Year(DueDate) <> Year(PostDate) Then LateCycle = True
                debit = Val(getO(stkO, i, "Debit"))
                credit = Val(getO(stkO, i, "Credit"))
                ' A row is posted when either side is nonzero and its GL code is not empty.
                If (debit <> 0 Or credit <> 0) And GLCode > "" Then

                    'confirm the account type exists...
                    GLSet.Seek("=", GLCode)
                    If GLSet.NoMatch Or GLCode = "" Then Throw New Exception("GLCode: " & GLCode & " not found...")
                    ' The account's Type value must also be present in GLTypeSet. Otherwise the
                    ' exception below ends the batch before this row is written.
                    GLTypeSet.Seek("=", GLSet.Fields("Type").Value & "")
                    If GLTypeSet.NoMatch Or Trim(GLSet.Fields("Type").Value & "") = "" Then Throw New Exception("GLCode: " & GLCode & " type not found...")

                    AddNewRec(GLTrnSet)
                    TransID += 1
                    GLTrnSet.Fields("Trntype").Value = "GJ"
                    GLTrnSet.Fields("ID").Value = "GJ" & Left(PayId, 8)
                    GLTrnSet.Fields("Date").Value = PostDate
                    GLTrnSet.Fields("DueDate").Value = DueDate
                    GLTrnSet.Fields("GLCode").Value = GLCode
                    ' Unlike payments and receipts, Reference is always written here, even when it
                    ' is empty.
                    GLTrnSet.Fields("Reference").Value = Left(Reference, GLTrnSet.Fields("Reference").Size)
                    GLTrnSet.Fields("Debit").Value = debit * exrate
                    GLTrnSet.Fields("Credit").Value = credit * exrate
                    GLTrnSet.Fields("Batch").Value = batch
                    GLTrnSet.Fields("ExchangeRate").Value = exrate
                    GLTrnSet.Fields("Lne").Value = i
                    GLTrnSet.Fields("EnteredFrom").Value = "GLJ"
                    UpdateRec(GLTrnSet)

                    ' The graph receives the net of debit minus credit. For example, a credit of
                    ' 50 at exrate 1 posts -50, and a debit of 80 at exrate 2 posts 160.
                    PostGraph(GLCode, DueDate, "Jnl", (debit - credit) * exrate, -1)
                    GLList = AddGLPost(GLList, GLCode)

                End If
            Next
            ' GLList holds only the row GL codes here, because journals touch no bank or GST
            ' accounts.
            EditRec(Businfoset)
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            UpdateRec(Businfoset)
            DBEngine.CommitTrans()
            DBBeginTrans = False

            'do all the graph and extfin work here..
            ' LateCycle was set in the loop when any row falls outside the month and year of the
            ' GL date, as payments and receipts do.
            GLBalance(dbLocation, GLList, LateCycle)
            ' The batch number becomes the transaction id once posting and balancing have both
            ' finished.
            _TransactionID = Trim(Str(batch))
            UpdateGLJournals = True
        Catch ex As Exception
            LogError([GetType].Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

End Class
