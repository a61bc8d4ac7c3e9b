' Posts one supplier payment into Access databases through DAO. Apply each line to an open
' transaction, write its allocation rows, add a payment header and any discount or prepayment
' rows, then rebuild the supplier's aged balances. A caller sets dbLocation, dxTransaction and
' optionally PostingUID, then calls ProcessTransaction. ProcessTransaction splits the packed
' string into the pbsO and stkO arrays and hands them to UpdatePmtOpen. UpdatePmtOpen opens every
' recordset, does all writes inside one DBEngine transaction, commits, closes the databases and
' may then run GL posting. Progress and the outcome are reported only through Status, where a
' leading "!" marks failure.
Imports System.IO
''' <summary>
''' An instance keeps its databases, recordsets, batch number and parsed arrays in fields. These are
''' filled and released within a single UpdatePmtOpen run, so the methods below depend on that
''' shared state being set up in order.
''' </summary>
Friend Class UpdatePmtOpen

    ''' <summary>
    ''' Raised only from the Status setter, and only when the new text differs from the current one,
    ''' so repeating the same status sends no second event.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    Private _dbLocation As String
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    ''' <summary>
    ''' Packed payment text that ProcessTransaction decodes. It must contain at least one table
    ''' separator, because both the first and the second part are read.
    ''' </summary>
    Private _dxTransaction As String
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    'Will raise an event if this property is changed...
    Private _Status As String
    ''' <summary>
    ''' The event fires before _Status is assigned, so a handler that reads Status inside
    ''' StatusChanged still sees the previous text. Failure messages set elsewhere always begin with
    ''' "!", which callers can test for.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' Filled during posting with the "SP" plus batch number id, then passed to GL posting after
    ''' the commit.
    ''' </summary>
    Private _TransactionID As String
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    ''' <summary>
    ''' Zero means a new posting. A value above zero marks a GL repost, which skips the duplicate
    ''' check, runs checkUIDS and uses the due date as the posting date. After a new posting it
    ''' holds the LastPostingUID just allocated.
    ''' </summary>
    Private _PostingUID As Double
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
    ''' <summary>
    ''' One engine per instance. Its SetOption calls, BeginTrans, CommitTrans and Rollback all act
    ''' on this object, so the journal transaction covers every database opened through it.
    ''' </summary>
    Private DBEngine As Microsoft.Office.Interop.Access.Dao.DBEngine = New Microsoft.Office.Interop.Access.Dao.DBEngine()
    ''' <summary>
    ''' pbsO and stkO hold the rows split from dxTransaction. Header values are always read from
    ''' pbsO row 1, and item loops over stkO start at index 1, so element 0 is never treated as an
    ''' item.
    ''' </summary>
    Private pbsO(), stkO() As String, DueDateDT, PbsDateDT As Date
    Private CustomerDisc As String, CRefPrice As Double
    'Added for New GST July 2000
    Private PrimaryGSTRate As Single
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False
    ''' <summary>
    ''' Pbsdb always holds PBS.Mdb and Pbodb holds PBO.Mdb. Both are opened together in
    ''' OpenRecordsets and closed together in CloseRecordsets.
    ''' </summary>
    Private Pbsdb, Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    ''' <summary>
    ''' PbsSet and CashSet are two cursors on the same PbsTrans table, kept on different indexes so
    ''' that adding rows does not disturb seeks by UID.
    ''' </summary>
    Private Infoset, Pbsinfoset, Businfoset, InvPmtSet, SuppSet, CashSet, PbsSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private SGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private GLInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private csgnareaset As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Set to -1 only while the journal transaction is open. The error handler in UpdatePmtOpen
    ''' rolls back only when it sees -1.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth, Yr As Integer
    Private PbsDate, CsgnWH, CsgnGI, CsgnList, PBSUser As String
    Private CsgnYN As Boolean
    ''' <summary>
    ''' recBatchNo is allocated once per payment by NextBatchNo. It is then stamped on the header,
    ''' allocation rows, paid transactions, credit notes and the supplier record.
    ''' </summary>
    Private recBatchNo As Double, InvoiceNo As Double, PostingID As String
    ''' <summary>
    ''' Read from BusInfo when the recordsets open. It decides whether PbsTrans is read from PBO.Mdb
    ''' or PBS.Mdb and which table prefix the SQL queries use.
    ''' </summary>
    Private Activated999 As Boolean = False
    Private trn999DB As String = ""

    ''' <summary>
    ''' Engine options are changed only when DBVersion12.ini exists in the application base
    ''' directory and DBNoSettings.ini does not. Otherwise the engine keeps its defaults.
    ''' </summary>
    Public Sub New()
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()
        End If

    End Sub
    ''' <summary>
    ''' Reads only the first line of DBSettings.ini as comma-separated name:value pairs with
    ''' case-insensitive names. For example "dbmaxbuffersize:8192,dbmaxlocksperfile:20000" sets the
    ''' buffer to 8192 and the lock limit to 20000. Names it does not recognise are ignored.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            Dim dbExclusiveAsyncDelay As Integer = 60
            Dim dbSharedAsyncDelay As Integer = 61
            Dim dbFlushTransactionTimeout As Integer = 66
            Dim dbUserCommitSync As Integer = 58
            Dim DBImplicitCommitSync As Integer = 59
            Dim DBLockRetry As Integer = 57
            Dim DBPageTimeout As Integer = 6
            Dim DBMaxLocksPerFile As Integer = 62
            Dim dbLockDelay As Integer = 63
            Dim DBRecycleLVs As Integer = 65
            Dim DBMaxBufferSize As Integer = 8

            ' Defaults used when the ini file is absent or omits a setting. The lock limit has no
            ' default, so it is left unset unless the file supplies one.
            Dim DBMaxBufferSizeValue As String = "4096"
            Dim DBMaxLocksPerFileValue As String = ""
            Dim DBImplicitCommitSyncValue As String = "yes"

            'read DBSettings.ini
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim OneRec As String = ""
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, _
                                                              FileAccess.Read, FileShare.Read)
                    Using sr As New StreamReader(fs)
                        OneRec = sr.ReadLine
                        sr.Close()
                    End Using
                End Using
                ' An empty file gives an empty or null line, which fails this test and leaves the
                ' defaults in place.
                If OneRec > "" Then
                    Dim kky As Integer = 0
                    Dim DBParm() As String = OneRec.Split(",")
                    For kky = 0 To DBParm.Length - 1
                        ' Pairs without a colon are skipped. Only the text before the first colon
                        ' and between the first and second colons is used, so "a:b:c" yields the
                        ' value "b".
                        If DBParm(kky).Split(":").Length >= 2 Then
                            If LCase(DBParm(kky).Split(":")(0)) = "dbmaxbuffersize" Then DBMaxBufferSizeValue = Trim(DBParm(kky).Split(":")(1))
                            If LCase(DBParm(kky).Split(":")(0)) = "dbmaxlocksperfile" Then DBMaxLocksPerFileValue = Trim(DBParm(kky).Split(":")(1))
                            If LCase(DBParm(kky).Split(":")(0)) = "dbimplicitcommitsync" Then DBImplicitCommitSyncValue = Trim(DBParm(kky).Split(":")(1))
                        End If
                    Next
                End If
            End If

            ' The match is case-sensitive after trimming, so only exactly "yes" or "no" is passed
            ' on and any other text leaves the engine setting alone.
            If DBImplicitCommitSyncValue = "yes" Or DBImplicitCommitSyncValue = "no" Then DBEngine.SetOption(DBImplicitCommitSync, DBImplicitCommitSyncValue)
            ' A non-numeric buffer value still passes the non-empty test, and Val turns it into 0
            ' before it is sent.
            If DBMaxBufferSizeValue > "" Then DBEngine.SetOption(DBMaxBufferSize, Val(DBMaxBufferSizeValue))
            ' The lock limit is applied only above 9500. The empty default gives Val 0, so nothing
            ' is set unless the file raises it.
            If Val(DBMaxLocksPerFileValue) > 9500 Then DBEngine.SetOption(DBMaxLocksPerFile, Val(DBMaxLocksPerFileValue))
        Catch ex As Exception
            ' Failures are logged and swallowed, so construction always completes even when
            ' options could not be applied.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The current directory is saved first and restored on both the success and error paths,
    ''' because the working directory is moved to dbLocation for the run. Errors end up in Status
    ''' with a "!" prefix rather than being thrown to the caller.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim tempOut As String = CurDir()
        Try
            Dim Transaction As String
            Dim tempArr() As String

            Transaction = _dxTransaction

            ChDir(dbLocation)
            ' A path such as "D:\Data" has a colon as its second character, so the drive is
            ' switched as well as the directory.
            If Mid$(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid$(dbLocation, 1, 1))
            End If

            If Transaction > "" Then
                ' The escape pairs are swapped for the separator characters PBS exposes before
                ' splitting, and "^" is turned back into "&". "~~" is replaced before the other
                ' "~" pairs.
                Transaction = Transaction.Replace("^", "&")
                Transaction = Transaction.Replace("~~", PBS.splitTables)
                Transaction = Transaction.Replace("~_", PBS.splitColumns)
                Transaction = Transaction.Replace("~|", PBS.splitRows)

                ' With no table separator, tempArr(1) does not exist. The resulting exception is
                ' caught below and reported as "!" plus its message.
                tempArr = Transaction.Split(CChar(PBS.splitTables))
                pbsO = tempArr(0).Split(CChar(PBS.splitRows))
                stkO = tempArr(1).Split(CChar(PBS.splitRows))

                ' UpdatePmtOpen catches its own errors and sets Status itself, so a failed payment
                ' does not reach the catch block here.
                Call UpdatePmtOpen()

            Else
                Status = "Empty dxTransaction ..."
            End If

            If Mid(tempOut, 1, 2) = ":" Then
                ChDrive(Mid(tempOut, 1, 1))
            End If
            ChDir(tempOut)


        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Status = "!" + ex.Message
            ' The directory restore in the error path swallows its own failure, so Status keeps
            ' the original error message.
            Try
                If Mid(tempOut, 2, 1) = ":" Then ChDrive(Mid(tempOut, 1, 1))
                ChDir(tempOut)
            Catch
            End Try

        End Try
    End Sub

    ''' <summary>
    ''' Drives one payment end to end. Open recordsets, check the repost ids or look for a
    ''' duplicate, derive the dates, then post and bump LastPostingUID inside one transaction and
    ''' commit. Finally read the GL mode, close everything and optionally post to GL. On any
    ''' exception it rolls back if the transaction is open, closes the recordsets and sets Status to
    ''' "!" plus the message.
    ''' </summary>
    Private Sub UpdatePmtOpen()
        Dim ArInvSet As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim DoGLUpdate As Boolean = False
        Try
            ' Cleared before anything opens, so an early failure never calls Rollback on a
            ' transaction that was not begun.
            DBBeginTrans = 0
            Call OpenRecordsets()
            'Check UID passed in and if > 0 then this is GL repost...
            If _PostingUID > 0 Then 'This is a GL Repost...
                ' checkUIDS may overwrite uid values in stkO with the uids currently stored for
                ' the same ids. PmtOpenUpdate later seeks by those corrected values.
                If checkUIDS() = False Then
                    Throw New Exception("Retrieved transaction ID not found...")
                End If
            End If

            ' CsgnGI must be set before PmtOpenUpdate runs, because NextBatchNo chooses between
            ' the area counter and the Info counter based on it.
            CsgnGI = PBS.getO(pbsO, 1, "CsgnGI")
            PBSUser = PBS.getO(pbsO, 1, "PbsUser")
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Infoset.Fields("PbsDate").Value
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            ' Only the primary tax rate is used for the discount and credit-note GST split in
            ' PmtOpenUpdate and createCreditNote.
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")  'Only  use primary GST rate for Discount calcs

            ' The due date falls back in order: the transaction's DueDate, then its Date, then the
            ' PBSDate from Info. A blank or invalid DueDate therefore never stops the posting.
            If Not IsDate(PBS.getO(pbsO, 1, "DueDate")) Then
                If IsDate(PBS.getO(pbsO, 1, "Date")) Then
                    DueDateDT = PBS.getO(pbsO, 1, "Date")
                Else
                    DueDateDT = Infoset.Fields("PBSDate").Value
                End If
            Else
                DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            End If
            'Set Posting Date - PBSDate
            PbsDateDT = Infoset.Fields("PBSDate").Value

            ' A repost is dated on the transaction's own due date rather than today's system date.
            ' PmtOpenUpdate repeats this rule when it resets PbsDateDT.
            If _PostingUID > 0 Then
                PbsDateDT = DueDateDT
            End If
            'Check if Transaction date is the same as transaction PbsDate 
            If _PostingUID = 0 And IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                Dim TrnDateDT As Date = PBS.getO(pbsO, 1, "PbsDate")
                If PbsDateDT <> TrnDateDT Then
                    Throw New Exception("Server Date: " & PbsDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & TrnDateDT.ToString("dd/MMM/yyyy"))
                End If
            End If

            ' Duplicate guard for new postings. It fetches the latest SP row for the same supplier
            ' and due date and refuses the payment only when the incoming BatchID is above "0" and
            ' equals the stored BatchID. The comparison is between strings, so a blank or "0"
            ' BatchID never counts as a duplicate.
            If _PostingUID = 0 Then
                Dim SelectStr As String
                ' The table prefix follows Activated999, matching where OpenRecordsets reads
                ' PbsTrans from.
                If Activated999 Then
                    SelectStr = "Select top 1 SuppCode,PbsTime,BatchID from PBO.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                    SelectStr &= "and SuppCode ='" & Replace(PBS.getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'SP' order By UID Desc"
                Else
                    SelectStr = "Select top 1 SuppCode,PbsTime,BatchID from PBS.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                    SelectStr &= "and SuppCode ='" & Replace(PBS.getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'SP' order By UID Desc"
                End If
                ArInvSet = Pbsdb.OpenRecordset(SelectStr)
                If ArInvSet.RecordCount > 0 Then
                    If Trim(ArInvSet("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                        If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(ArInvSet("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                                Throw New Exception("Duplicate: This Supplier Payment has already processed so it was not updated again. If this continues to happen please advise Bramblewood Support...")
                            End If
                        End If
                    End If
                End If
                ArInvSet.Close()
            End If 'If _PostingUID = 0 Then

            ' Everything from here to CommitTrans is one unit. The counter increments, the rows
            ' paid, the header, the credit notes and the supplier balances are either all kept or
            ' all rolled back.
            DBEngine.BeginTrans() 'Start Journal Transaction
            ' Set only after BeginTrans succeeds, so a failing BeginTrans is not followed by a
            ' Rollback.
            DBBeginTrans = -1
            Status = "Updating Payment..."
            If PmtOpenUpdate() = False Then
                Throw New Exception("Error-Payment Update " & PBS.errorMessage)
            End If

            ' Businfoset is still on its first record from OpenRecordsets, so this edits that same
            ' row.
            Call EditRec(Businfoset) 'Update Business Info Last Posting UID
            If _PostingUID = 0 Then
                ' A new posting takes the next LastPostingUID. A repost writes its own UID back when higher.
                ' Both happen inside the journal transaction.
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            Call UpdateRec(Businfoset)

            'And reset the flag, so as not to roll back the journal transaction.
            Status = "Finalising Update ..."
            ' Cleared before the commit, so an error raised later (reading the GL mode, closing,
            ' GL posting) does not try to roll back a transaction that is already committed.
            DBBeginTrans = 0
            DBEngine.CommitTrans(0) 'End Journal Transaction
            'Depending on Mode selected by user means GL can be updated directly

            Dim RS As Microsoft.Office.Interop.Access.Dao.Recordset
            ' Read after the commit with a separate query. The GL mode has no effect on what was
            ' committed above.
            RS = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If RS.RecordCount > 0 Then
                RS.MoveFirst()
                DoGLUpdate = RS.Fields("GLDirectUpdate").Value
            End If
            RS.Close()

            ' All databases are closed before GL posting, which is given dbLocation and opens its
            ' own connection.
            If CloseRecordsets() = False Then
                Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If

            If DoGLUpdate = True Then
                ' Runs only when GLDirectUpdate is set. A GL result starting with "!" is passed
                ' into Status after "Completed:", but the payment stays committed either way.
                Dim myGLUpdate As QuasaNo.UpdateGL = New QuasaNo.UpdateGL
                myGLUpdate.dbLocation = dbLocation
                Dim GlResult As String = myGLUpdate.GLPost(dbLocation, _TransactionID, 0, False)
                If Mid(GlResult, 1, 1) = "!" Then
                    Status = "Completed:" & GlResult

                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            ' A failure after the commit has DBBeginTrans at 0 and skips the rollback.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            ' Also runs after a partial open. Closing a recordset that was never opened throws
            ' inside CloseRecordsets, which then falls back to closeDB on both databases.
            Call CloseRecordsets()
            Status = "!" + ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Both databases are opened with the same password from PBS. The recordsets are opened by
    ''' table name and given an Index, because the later Seek calls need table-type recordsets on an
    ''' index.
    ''' </summary>
    Private Sub OpenRecordsets()
        'Open Databases and Activate Recordset
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        SuppSet = Pbsdb.OpenRecordset("Supplier")
        ' Must be read before PbsTrans is opened, because it decides which database supplies
        ' PbsSet and CashSet.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If

        ' Both cursors point at the same PbsTrans table. CashSet is used to find the existing
        ' transactions being paid, and PbsSet to add the header and credit-note rows.
        If Activated999 = False Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            CashSet = Pbsdb.OpenRecordset("PbsTrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            CashSet = Pbodb.OpenRecordset("PbsTrans")
        End If
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SGrphSet = Pbsdb.OpenRecordset("SuppGrph")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        'conditional/sorting
        csgnareaset.Index = "Area"
        CashSet.Index = "UID"
        PbsSet.Index = "ID"
        SuppSet.Index = "SuppCode"
        InvPmtSet.Index = "Reference"
        SGrphSet.Index = "SuppCode"

        ' The rest of the code reads Info, PBSInfo and BusInfo without moving, so their first
        ' records act as the single settings rows.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub
    ''' <summary>
    ''' Closes in a fixed order and stops at the first failure. It then makes a best-effort close of
    ''' both databases and returns False with PBS.errorMessage set.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            'CLOSE DATABASE
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            SuppSet.Close()
            InvPmtSet.Close()
            CashSet.Close()
            SGrphSet.Close()
            GLInfoSet.Close()
            PbsSet.Close()
            csgnareaset.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Used only for reposts. For each item with a uid above zero and a non-blank id, it keeps the
    ''' uid when the CashSet row for that uid has the same id. Otherwise it seeks the id and, if
    ''' that row belongs to the same supplier, writes its uid back into stkO. For example, item uid
    ''' 120 with id "GI55" stays 120 if row 120 has id "GI55", or becomes 130 if "GI55" is found at
    ''' uid 130. A missing id or a different supplier makes it return False.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        Dim stkIDSet As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim UID As Double
        Dim id As String = ""
        Dim J As Integer
        checkUIDS = True

        ' A separate recordset on PbsTrans with the ID index is needed, because CashSet must keep
        ' its UID index for PmtOpenUpdate.
        If Activated999 Then
            stkIDSet = Pbodb.OpenRecordset("Pbstrans")
        Else
            stkIDSet = Pbsdb.OpenRecordset("Pbstrans")
        End If
        stkIDSet.Index = "ID"
        Try
            ' Items with uid 0 are left alone here. They become credit notes later and have no
            ' existing row to check.
            For J = 1 To stkO.Length - 1
                UID = Val(PBS.getO(stkO, J, "uid"))
                id = Trim(PBS.getO(stkO, J, "id"))
                If UID > 0 Then
                    If Trim(id) > "" Then
                        CashSet.Seek("=", UID)
                        If CashSet.NoMatch Then
                            stkIDSet.Seek("=", id)
                            If stkIDSet.NoMatch Then
                                checkUIDS = False
                                Exit For
                            Else
                                If Trim(stkIDSet.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                                    PBS.putO(stkO, J, "uid", Val(stkIDSet.Fields("uid").Value & ""))
                                Else
                                    checkUIDS = False
                                    Exit For
                                End If
                            End If
                        Else
                            If Trim(CashSet.Fields("id").Value & "") <> id Then
                                stkIDSet.Seek("=", id)
                                If stkIDSet.NoMatch Then
                                    checkUIDS = False
                                    Exit For
                                Else
                                    If Trim(stkIDSet.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                                        PBS.putO(stkO, J, "uid", Val(stkIDSet.Fields("uid").Value & ""))
                                    Else
                                        checkUIDS = False
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            checkUIDS = False
        End Try
        ' Closed after the Try block, so the recordset is released whether the loop finished,
        ' exited early or threw.
        stkIDSet.Close()
    End Function
    ''' <summary>
    ''' Does the posting writes inside the caller's transaction. It returns False with
    ''' PBS.errorMessage set instead of throwing, and the caller turns that into a rollback. The
    ''' order is: allocate the batch number, apply the items that have UIDs, write the SP header,
    ''' add credit notes for items with UID 0, then rebuild the supplier's aged balances from
    ''' PbsTrans.
    ''' </summary>
    Private Function PmtOpenUpdate() As Boolean
        Dim Apply As Double
        Dim GLDue As Double
        Dim DueCurrent, Due30, Due60, Due90, Due120, DueFuture As Double
        Dim Pcurr, P30, P60, P90 As Double
        Dim GLCurrent, GL30Due, GL60Due, GL90Due, GLFuture As Double
        Dim Bill2Supp As String
        Dim ArInvSet As Microsoft.Office.Interop.Access.Dao.Recordset
        Try
            Bill2Supp = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            DueCurrent = 0 : Due30 = 0 : Due60 = 0 : Due90 = 0 : DueFuture = 0 : Due120 = 0
            Pcurr = 0 : P30 = 0 : P60 = 0 : P90 = 0
            GLCurrent = 0 : GL30Due = 0 : GL60Due = 0 : GL90Due = 0 : GLFuture = 0

            ' -1 writes the incremented counter back to the database, so the number is reserved
            ' within the same transaction and a rollback releases it.
            recBatchNo = NextBatchNo(-1)

            '================================ First handle the Supplier ==================================================
            Dim paydisc As Double = Val(PBS.getO(pbsO, 1, "Discount"))
            ' The full amount settled includes the discount. For example, Received 95 and Discount
            ' 5 give PmtRecd 100.
            Dim PmtRecd As Double = Val(PBS.getO(pbsO, 1, "Received")) + Val(PBS.getO(pbsO, 1, "Discount"))

            Dim InfoPbsDateDT As Date = Infoset.Fields("PBSDate").Value
            PbsDateDT = Infoset.Fields("PBSDate").Value
            If _PostingUID > 0 Then
                PbsDateDT = DueDateDT
            End If
            ' First pass over items that point to existing transactions. The credit-note pass for
            ' UID 0 items comes later, because createCreditNote moves CashSet onto the BatchNo
            ' index.
            For i As Integer = 1 To stkO.Length - 1
                If Val(PBS.getO(stkO, i, "UID")) = 0 Then
                    'creditnote Items are Prepayments / Credit Notes / Invoice Discounts
                    '==============================================================
                Else
                    CashSet.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                    If CashSet.NoMatch Then
                        Throw New Exception("UID - " & Trim(PBS.getO(stkO, i, "UID")) & " Not Found.")
                    Else
                        Apply = Val(PBS.getO(stkO, i, "Apply"))
                        ' Items with an Apply of zero are skipped entirely. No allocation row is
                        ' written and the transaction is not touched.
                        If Not Apply = 0 Then
                            If EditRec(CashSet) = False Then
                                Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                            End If
                            ' UnPaid is recomputed from Total rather than reduced. For example,
                            ' Total 200, Paid 50 and Apply 100 give Paid 150 and UnPaid 50.
                            CashSet.Fields("Paid").Value = Val(CashSet.Fields("Paid").Value & "") + Apply
                            CashSet.Fields("UnPaid").Value = Val(CashSet.Fields("Total").Value & "") - Val(CashSet.Fields("Paid").Value & "")
                            ' When money or discount was received, the payment details are stamped
                            ' on the row. When both are zero, the row only has credits applied to
                            ' it and is marked closed.
                            If Not PmtRecd = 0 Then
                                CashSet.Fields("LastPaid").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                CashSet.Fields("LastPDAmt").Value = Apply
                                ' Text is cut to the field's defined Size, so an over-long
                                ' reference is stored truncated rather than failing the update.
                                If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then CashSet.Fields("ChequeNo").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), CashSet.Fields("ChequeNo").Size)
                                CashSet.Fields("PmtBatch").Value = recBatchNo
                                If Trim(PBS.getO(pbsO, 1, "Note1")) > "" Then CashSet.Fields("Note1").Value = Left(Trim(PBS.getO(pbsO, 1, "Note1")), CashSet.Fields("Note1").Size)
                            Else
                                CashSet.Fields("Disputed").Value = "C" 'Change from O (Open) to C (Closed)  (for AddtlCredits...)
                            End If
                            If Not paydisc = 0 And Not PmtRecd = 0 Then
                                Dim DiscAmount As Double
                                'Add in portion of Discount for this 'Item'
                                DiscAmount = paydisc * (Apply / PmtRecd)
                                CashSet.Fields("Discount").Value = Val(CashSet.Fields("Discount").Value & "") + DiscAmount
                            End If
                            'Calc CL, PD30, PD60, PD90 , Future 
                            Dim tempdt As Date = CashSet.Fields("DueDate").Value & ""
                            ' Dates become month counts (year times 12 plus month), so the age is
                            ' a whole-month difference. Same month gives "C", one month earlier
                            ' "T", two "S", three "N", four or more "O", and a later due month
                            ' stays "F". The "O" test runs after "N", so it overrides it for older
                            ' months.
                            Dim TrnDue As Integer = (DateAndTime.Year(tempdt) * 12) + DateAndTime.Month(tempdt)
                            Dim RecDate As Integer = (DateAndTime.Year(PbsDateDT) * 12) + DateAndTime.Month(PbsDateDT)
                            Dim CloseCurBal As String = "F"
                            If TrnDue = RecDate Then CloseCurBal = "C"
                            If TrnDue = (RecDate - 1) Then CloseCurBal = "T"
                            If TrnDue = (RecDate - 2) Then CloseCurBal = "S"
                            If TrnDue <= (RecDate - 3) Then CloseCurBal = "N"
                            If TrnDue <= (RecDate - 4) Then CloseCurBal = "O"

                            ' Future and current items both go into Pcurr, and "N" and "O" both go
                            ' into P90, so the header has only four applied buckets.
                            If CloseCurBal = "C" Then Pcurr += Apply
                            If CloseCurBal = "T" Then P30 += Apply
                            If CloseCurBal = "S" Then P60 += Apply
                            If CloseCurBal = "N" Or CloseCurBal = "O" Then P90 += Apply
                            If CloseCurBal = "F" Then Pcurr += Apply

                            ' Adds one allocation row per item applied. It is dated on the
                            ' payment's due date and uses ApplyDate from the transaction's own due
                            ' date.
                            If AddNewRec(InvPmtSet) = False Then
                                Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                            End If

                            InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                            Dim payduedate As Date = CashSet.Fields("DueDate").Value
                            InvPmtSet.Fields("ApplyDate").Value = payduedate.ToString("dd/MMM/yyyy")

                            InvPmtSet.Fields("CustSupp").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
                            InvPmtSet.Fields("Reference").Value = "SP" & Trim(PBS.getO(pbsO, 1, "Reference"))

                            Dim GSTpartVal As Double
                            ' The GST share is in proportion to the amount applied. For example,
                            ' GST 20 on Total 220 with Apply 110 gives 10. A zero Total gives 0
                            ' instead of dividing by zero.
                            If (Not Val(CashSet.Fields("Total").Value & "") = 0) Then
                                GSTpartVal = (Val(CashSet.Fields("GST").Value & "") * Apply / Val(CashSet.Fields("Total").Value & ""))
                            Else
                                GSTpartVal = 0
                            End If

                            InvPmtSet.Fields("Amount").Value = Apply
                            If Not Trim(CashSet.Fields("InvNo").Value & "") = "" Then InvPmtSet.Fields("Invno").Value = Trim(CashSet.Fields("InvNo").Value & "")

                            InvPmtSet.Fields("GST").Value = GSTpartVal

                            If Not Trim(PBS.getO(pbsO, 1, "Reference")) = "" Then InvPmtSet.Fields("ChequeNo").Value = Trim(PBS.getO(pbsO, 1, "Reference"))
                            InvPmtSet.Fields("Batch").Value = recBatchNo
                            If Not Trim(CashSet.Fields("GLCode").Value & "") = "" Then InvPmtSet.Fields("GLCode").Value = Trim(CashSet.Fields("GLCode").Value & "")
                            If UpdateRec(InvPmtSet) = False Then
                                Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                            End If

                            ' The paid transaction is saved only after its allocation row. A
                            ' failure in either throws and the whole transaction is rolled back.
                            If UpdateRec(CashSet) = False Then
                                Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                            End If
                        End If
                    End If
                End If

            Next

            ' With no money and no discount, no header, monthly graph or SP row is written. Only
            ' the item rows and credit notes change.
            If Not PmtRecd = 0 Then 'If PmtRecd = 0 then We Only Updating CRedit Notes / Invoices, NOT PbsTrans...
                Yr = DateAndTime.Year(DueDateDT) : Mth = DateAndTime.Month(DueDateDT)
                ' The monthly graph row is keyed by supplier and the due date's year and month. It
                ' is created when missing, and only Received, not the discount, is added to
                ' PaidVal.
                SGrphSet.Seek("=", Bill2Supp, Yr, Mth)
                If Not SGrphSet.NoMatch Then
                    If EditRec(SGrphSet) = False Then
                        Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    End If
                Else
                    If AddNewRec(SGrphSet) = False Then
                        Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                    End If
                    SGrphSet.Fields("SuppCode").Value = Bill2Supp
                    SGrphSet.Fields("Year").Value = Yr
                    SGrphSet.Fields("Month").Value = Mth
                End If
                SGrphSet.Fields("PaidVal").Value = Val(SGrphSet.Fields("PaidVal").Value & "") + Val(PBS.getO(pbsO, 1, "Received"))
                If UpdateRec(SGrphSet) = False Then
                    Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                End If

                ' The SP header row for this payment. Its ID, set below, is the id GL posting
                ' later uses through TransactionID.
                If AddNewRec(PbsSet) = False Then
                    Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                End If

                PbsSet.Fields("SuppCode").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
                If Not Trim(PBS.getO(pbsO, 1, "Name")) = "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
                If Not Trim(PBS.getO(pbsO, 1, "Address1")) = "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
                If Not Trim(PBS.getO(pbsO, 1, "Address2")) = "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
                If Not Trim(PBS.getO(pbsO, 1, "Address3")) = "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
                PbsSet.Fields("Received").Value = Val(PBS.getO(pbsO, 1, "Received"))
                ' Even without a discount the supplier is sought. This checks the code exists and
                ' positions SuppSet for the bank fields copied further down.
                If Val(PBS.getO(pbsO, 1, "Discount")) = 0 Then
                    PbsSet.Fields("Discount").Value = 0
                    SuppSet.Seek("=", Bill2Supp)
                    If SuppSet.NoMatch Then
                        Throw New Exception("ErrorUpdate No Matching Supplier Code: " & Bill2Supp)
                    End If
                Else
                    Dim DiscGST As Double = 0
                    SuppSet.Seek("=", Bill2Supp)
                    If SuppSet.NoMatch Then
                        Throw New Exception("ErrorUpdate No Matching Supplier Code: " & Bill2Supp)
                    Else
                        ' Import suppliers and suppliers not eligible for GST get no GST taken out
                        ' of the discount.
                        If SuppSet.Fields("Import").Value = True Or SuppSet.Fields("GSTEligible").Value = False Then
                            DiscGST = 0
                        Else
                            ' The GST inside a GST-inclusive amount is Discount times rate divided
                            ' by (100 plus rate). For example, a discount of 11 at rate 10 gives
                            ' 1, and Discount is stored as 10. A rate of 0 makes the divisor
                            ' infinite, so the GST is 0.
                            DiscGST = Val(PBS.getO(pbsO, 1, "Discount")) / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
                        End If
                        DiscGST = Math.Round(DiscGST, 2)
                        PbsSet.Fields("GST").Value = DiscGST
                        PbsSet.Fields("SalesTax").Value = DiscGST
                        PbsSet.Fields("Discount").Value = Val(PBS.getO(pbsO, 1, "Discount")) - DiscGST

                    End If
                End If
                If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then
                    PbsSet.Fields("ChequeNo").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("ChequeNo").Size)
                End If
                If Trim(PBS.getO(pbsO, 1, "Note1")) > "" Then
                    PbsSet.Fields("Note1").Value = Left(Trim(PBS.getO(pbsO, 1, "Note1")), PbsSet.Fields("Note1").Size)
                End If
                If Pbsinfoset.Fields("ReceiptSM").Value = True Then
                    ' Keeps the text up to and including the space before " -". For example "ABC -
                    ' Name" gives "ABC ". When there is no " -", InStr returns 0 and the salesman
                    ' becomes blank.
                    Dim PosEmpCode As Integer = InStr(Trim(PBS.getO(pbsO, 1, "SPList")), " -") 'Pos of EMPCode (3 digits - initals of employee is padded with "-" for Sales Employees not having logged in
                    If Not Trim(PBS.getO(pbsO, 1, "SPList")) = "" Then PbsSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SPList")), PosEmpCode)
                End If
                PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

                If CsgnGI > "" Then PbsSet.Fields("Area").Value = CsgnGI
                PbsSet.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                PbsSet.Fields("Pbstime").Value = Now()
                PbsSet.Fields("Billto").Value = Bill2Supp

                ' Str puts a leading space before positive numbers, and Trim removes it, so batch
                ' 1234 gives "SP1234".
                PbsSet.Fields("ID").Value = "SP" & Trim(Str(recBatchNo))

                'Set the PostingID for Journal PROCESSING <before InvPmtSet updates as
                'InvPmtSet ID stamped with PbsSet.ID. GLPosting retrieves InvPmt based on  ID...
                PostingID = PbsSet.Fields("Id").Value
                ' Exposed so UpdatePmtOpen can pass it to GL posting after the commit.
                _TransactionID = PbsSet.Fields("Id").Value

                PbsSet.Fields("TrnType").Value = "SP"
                ' The applied totals by age bucket come from the first item loop.
                PbsSet.Fields("Apply0").Value = Pcurr
                PbsSet.Fields("Apply30").Value = P30
                PbsSet.Fields("Apply60").Value = P60
                PbsSet.Fields("Apply90").Value = P90
                PbsSet.Fields("BatchNo").Value = recBatchNo
                PbsSet.Fields("PmtBatch").Value = recBatchNo
                PbsSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
                If Not Trim(PBS.getO(pbsO, 1, "BankAccount")) = "" Then PbsSet.Fields("GLCtrl").Value = Trim(PBS.getO(pbsO, 1, "BankAccount"))
                If Not Trim(SuppSet.Fields("BSBNo").Value & "") = "" Then PbsSet.Fields("Bank").Value = Left(SuppSet.Fields("BSBNo").Value & "", PbsSet.Fields("Bank").Size)
                If Not Trim(SuppSet.Fields("AcctNo").Value & "") = "" Then PbsSet.Fields("Branch").Value = Left(SuppSet.Fields("AcctNo").Value & "", PbsSet.Fields("Branch").Size)

                If Not Trim(PBS.getO(pbsO, 1, "BatchID")) = "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
                If Not Trim(PBS.getO(pbsO, 1, "Message")) = "" Then PbsSet.Fields("Message").Value = Left(Trim(PBS.getO(pbsO, 1, "Message")), PbsSet.Fields("Message").Size)
                ' Only a Presented value of 1 marks the payment as presented. Any other numeric
                ' value stores False.
                If Trim(PBS.getO(pbsO, 1, "Presented")) = 1 Then
                    PbsSet.Fields("GLPresented").Value = True
                Else
                    PbsSet.Fields("GLPresented").Value = False
                End If
                If Not Trim(PBS.getO(pbsO, 1, "CsgnGI")) = "" Then PbsSet.Fields("Area").Value = Trim(PBS.getO(pbsO, 1, "CsgnGI"))

                PbsSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
                ' The shift is the Info shift number plus one. Info itself is not changed here.
                PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
                If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
                PbsSet.Fields("Enteredfrom").Value = "SP"
                PbsSet.Fields("Source").Value = "v12"

                'This is added for when the apply = 0 to not update the references 
                'This happens when willing to put a supplier  refund, credit note etc... 
                'That has not been updated previously
                If PmtRecd = 0 Then
                    PbsSet.Fields("Reference").Value = "Apply"
                End If

                ' Flags the header for GL processing only when GL is enabled in Info.
                If Infoset.Fields("GLYN").Value = True Then PbsSet.Fields("GLStatus").Value = "PBS"   'Added 26/12/2014 to mark PBS as QUOTE for GL Processing
                If UpdateRec(PbsSet) = False Then
                    Throw New Exception("ErrorUpdate " & PBS.errorMessage)
                End If

            End If

            '============ CREDIT NOTES are actually the 'Items' portion ... ==============================

            For i As Integer = 1 To stkO.Length - 1

                If Val(PBS.getO(stkO, i, "UID")) = 0 Then

                    ' A failed credit note aborts the payment with the message createCreditNote
                    ' left, which starts with "!".
                    If Not createCreditNote(Val(PBS.getO(stkO, i, "Amount")), Val(PBS.getO(stkO, i, "Apply"))) Then
                        Throw New Exception(PBS.errorMessage)
                    End If
                End If

            Next

            ' The balances are rebuilt from scratch over every unpaid GI row for this supplier
            ' that is not suspended or excluded from posting. This includes rows changed earlier
            ' in this same run.
            Dim accsql As String = ""
            If Activated999 Then
                accsql = "Select suppcode,billto,duedate,total,unpaid from pbo.pbstrans "
            Else
                accsql = "Select suppcode,billto,duedate,total,unpaid from pbs.pbstrans "
            End If
            accsql &= " where billto ='" & Replace(Bill2Supp, "'", "''") & "'"
            ' "GI*" is the Access wildcard form of LIKE, matching ids that begin with "GI".
            accsql &= " and unpaid <>0 and (ID like 'GI*' and suspended = false and dontpost = false)"
            accsql &= " order by billto"
            ArInvSet = Pbsdb.OpenRecordset(accsql)
            If ArInvSet.RecordCount > 0 Then
                ArInvSet.MoveFirst()
                While ArInvSet.EOF = False
                    ' Each row adds its UnPaid amount to the bucket chosen by the same
                    ' month-difference rule used for the items.
                    GLDue = Val(ArInvSet.Fields("UnPaid").Value & "")
                    Dim tempdt As Date = ArInvSet.Fields("DueDate").Value & ""
                    Dim TrnDue As Integer = (DateAndTime.Year(tempdt) * 12) + DateAndTime.Month(tempdt)
                    Dim RecDate As Integer = (DateAndTime.Year(PbsDateDT) * 12) + DateAndTime.Month(PbsDateDT)

                    Dim CloseCurBal As String = "F"
                    If TrnDue = RecDate Then CloseCurBal = "C"
                    If TrnDue = (RecDate - 1) Then CloseCurBal = "T"
                    If TrnDue = (RecDate - 2) Then CloseCurBal = "S"
                    If TrnDue <= (RecDate - 3) Then CloseCurBal = "N"
                    If TrnDue <= (RecDate - 4) Then CloseCurBal = "O"

                    ' Rows four or more months old count in both Due90 and Due120. So the 120-day
                    ' figure is a subset of the 90-day one, not an extra bucket.
                    If CloseCurBal = "C" Then DueCurrent += GLDue : Pcurr += Apply
                    If CloseCurBal = "T" Then Due30 += GLDue : P30 += Apply
                    If CloseCurBal = "S" Then Due60 += GLDue : P60 += Apply
                    If CloseCurBal = "N" Or CloseCurBal = "O" Then Due90 += GLDue : P90 += Apply
                    If CloseCurBal = "O" Then Due120 += GLDue
                    If CloseCurBal = "F" Then DueFuture += GLDue : Pcurr += Apply

                    ' The GL aging is measured against the GLDate on the first GLInfo record
                    ' rather than the posting date. It has no separate 120-day bucket, so
                    ' everything three or more months old goes to GL90Due.
                    If Infoset.Fields("GLYN").Value = True Then
                        'get last GL Date
                        Dim LastGLDate As Date = GLInfoSet.Fields("GLDate").Value
                        Dim GLDueM As Integer = (DateAndTime.Year(LastGLDate) * 12) + DateAndTime.Month(LastGLDate)

                        CloseCurBal = "F"
                        If TrnDue = GLDueM Then CloseCurBal = "C"
                        If TrnDue = (GLDueM - 1) Then CloseCurBal = "T"
                        If TrnDue = (GLDueM - 2) Then CloseCurBal = "S"
                        If TrnDue <= (GLDueM - 3) Then CloseCurBal = "N"

                        If CloseCurBal = "C" Then GLCurrent += GLDue
                        If CloseCurBal = "T" Then GL30Due += GLDue
                        If CloseCurBal = "S" Then GL60Due += GLDue
                        If CloseCurBal = "N" Then GL90Due += GLDue
                        If CloseCurBal = "F" Then GLFuture += GLDue
                    End If
                    ArInvSet.MoveNext()
                End While
            End If
            ArInvSet.Close()

            ' This seek is repeated because SuppSet was positioned above only when an SP header was
            ' written.
            SuppSet.Seek("=", Bill2Supp)
            If SuppSet.NoMatch Then
                Throw New Exception("ErrorUpdate No Matching Supplier Code: " & Bill2Supp)
            End If

            If EditRec(SuppSet) = False Then
                Throw New Exception("ErrorUpdate " & PBS.errorMessage)
            End If

            ' The Total excludes Future, and adding Due120 would double count because those
            ' amounts are already in Due90.
            SuppSet.Fields("Current").Value = DueCurrent
            SuppSet.Fields("ThirtyDays").Value = Due30
            SuppSet.Fields("SixtyDays").Value = Due60
            SuppSet.Fields("NinetyDays").Value = Due90
            SuppSet.Fields("Total").Value = DueCurrent + Due30 + Due60 + Due90
            SuppSet.Fields("120Days").Value = Due120
            SuppSet.Fields("Future").Value = DueFuture

            SuppSet.Fields("GLCurrent").Value = GLCurrent
            SuppSet.Fields("GL30Days").Value = GL30Due
            SuppSet.Fields("GL60Days").Value = GL60Due
            SuppSet.Fields("GL90Days").Value = GL90Due
            SuppSet.Fields("GLTotal").Value = GLCurrent + GL30Due + GL60Due + GL90Due
            SuppSet.Fields("GLInvFuture").Value = GLFuture

            ' The last-payment fields change only when cash was received. Credits applied alone
            ' leave them as they were.
            If Val(PBS.getO(pbsO, 1, "Received")) > 0 Then
                SuppSet.Fields("LastPdDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then
                    SuppSet.Fields("LastChqNo").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), SuppSet.Fields("LastChqNo").Size)
                End If
                ' The last paid amount includes the discount, matching PmtRecd, while PaidMtd and
                ' PaidYtd below add only Received.
                SuppSet.Fields("LastPdAmt").Value = Val(PBS.getO(pbsO, 1, "Received")) + Val(PBS.getO(pbsO, 1, "Discount"))

            End If

            SuppSet.Fields("PaidMtd").Value = Val(SuppSet.Fields("PaidMtd").Value & "") + Val(PBS.getO(pbsO, 1, "Received"))
            SuppSet.Fields("PaidYtd").Value = Val(SuppSet.Fields("PaidYtd").Value & "") + Val(PBS.getO(pbsO, 1, "Received"))
            ' PbsDate is the raw Info value read in UpdatePmtOpen, not the repost-adjusted
            ' PbsDateDT.
            SuppSet.Fields("LastModified").Value = PbsDate
            SuppSet.Fields("BatchNo").Value = recBatchNo
            If UpdateRec(SuppSet) = False Then
                Throw New Exception("ErrorUpdate " & PBS.errorMessage)
            End If

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one GI row for a discount (CreditAmount non-zero) or a prepayment (CreditAmount 0),
    ''' plus an allocation row for it. For example, CreditAmount 110 at rate 10 gives GST 10, Parts
    ''' and SubTotal 100, and Unpaid 110 minus ApplyAmount. A prepayment of 0 with ApplyAmount 50
    ''' gives Paid 50 and Unpaid -50. Errors are returned as False with "!" added to
    ''' PBS.errorMessage.
    ''' </summary>
    Public Function createCreditNote(ByVal CreditAmount As Double, ByVal ApplyAmount As Double) As Boolean
        Dim temp As Double = 0
        Try
            If AddNewRec(PbsSet) = False Then
                Throw New Exception("Error Creating Credit Note" & PBS.errorMessage)
            End If

            PbsSet.Fields("SuppCode").Value = Left(Trim(PBS.getO(pbsO, 1, "SuppCode")), PbsSet.Fields("SuppCode").Size)
            If Not Trim(PBS.getO(pbsO, 1, "BillTo")) = "" Then PbsSet.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "BillTo")), PbsSet.Fields("BillTo").Size)
            If Not Trim(PBS.getO(pbsO, 1, "Name")) = "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Not Trim(PBS.getO(pbsO, 1, "Address1")) = "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Not Trim(PBS.getO(pbsO, 1, "Address2")) = "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Not Trim(PBS.getO(pbsO, 1, "Address3")) = "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)


            PbsSet.Fields("SalesMan").Value = Left("Disc", PbsSet.Fields("SalesMan").Size)
            PbsSet.Fields("Billto").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))

            ' The ID is a fixed "GIDisc" or "GIPrePay" rather than a numbered one, so the batch
            ' number is what links these rows to the payment.
            If Not CreditAmount = 0 Then
                PbsSet.Fields("ID").Value = "GIDisc"
                PbsSet.Fields("InvNo").Value = "Disc"
            Else
                PbsSet.Fields("ID").Value = "GIPrePay"
                PbsSet.Fields("InvNo").Value = "PrePay"
            End If

            'Set the PostingID for Journal PROCESSING <before InvPmtSet updates as
            'InvPmtSet ID stamped with PbsSet.ID. GLPosting retrieves InvPmt based on  ID...
            PostingID = "SP" & Trim(Str(recBatchNo))
            _TransactionID = "SP" & Trim(Str(recBatchNo))
            PbsSet.Fields("TrnType").Value = "GI"
            ' Credit notes post to the discount control account from GLInfo, not to the paid
            ' transaction's GL code.
            PbsSet.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscAllCtrl").Value & "")

            PbsSet.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Area").Value = PBS.getO(pbsO, 1, "CsgnIE")
            PbsSet.Fields("GST").Value = CreditAmount / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            PbsSet.Fields("SalesTax").Value = CreditAmount / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            PbsSet.Fields("Parts").Value = CreditAmount - Val(PbsSet.Fields("GST").Value & "")
            PbsSet.Fields("SubTotal").Value = CreditAmount - Val(PbsSet.Fields("GST").Value & "")
            PbsSet.Fields("Total").Value = CreditAmount
            PbsSet.Fields("Unpaid").Value = (CreditAmount - ApplyAmount)
            PbsSet.Fields("PmtMethod").Value = 9
            ' Profit is reduced by the ex-GST amount only when the business setting asks for it.
            If Businfoset.Fields("DiscountReducesProfit").Value = True Then
                PbsSet.Fields("Profit").Value = CreditAmount - Val(PbsSet.Fields("GST").Value & "")
            End If
            PbsSet.Fields("Paid").Value = ApplyAmount
            PbsSet.Fields("TaxB").Value = 0
            PbsSet.Fields("TaxC").Value = 0
            PbsSet.Fields("TaxD").Value = 0
            PbsSet.Fields("TaxE").Value = 0
            PbsSet.Fields("TaxF").Value = 0
            PbsSet.Fields("TaxG").Value = (CreditAmount - Val(PbsSet.Fields("GST").Value & ""))

            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("Enteredfrom").Value = "SP"
            PbsSet.Fields("Source").Value = "v12"

            PbsSet.Fields("Area").Value = CsgnGI
            PbsSet.Fields("BatchNo").Value = recBatchNo
            ' Flagged for GL only when sales integration is on and receipt integration is not
            ' disabled.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
                PbsSet.Fields("GLStatus").Value = "PBS"   'Added 26/12/2014 to mark PBS as QUOTE for GL Processing
            End If
            If UpdateRec(PbsSet) = False Then
                Throw New Exception("Error Creating Credit Note" & PBS.errorMessage)
            End If

            ' This index change lasts for the rest of the run. It is why every UID seek on CashSet
            ' must happen before credit notes are created.
            CashSet.Index = "BatchNo"
            ' Finds a PbsTrans row with this payment's batch number. This can be the SP header or
            ' a GI row just added in this batch. Its due date, totals, invoice number and GL code
            ' feed the allocation row.
            CashSet.Seek("=", recBatchNo)
            If CashSet.NoMatch Then
                Throw New Exception("ErrorUpdate: BatchNo " & recBatchNo & " not found")
            End If

            If AddNewRec(InvPmtSet) = False Then
                Throw New Exception("ErrorUpdate " & PBS.errorMessage)
            End If

            InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            Dim payduedate As Date = CashSet.Fields("DueDate").Value
            InvPmtSet.Fields("ApplyDate").Value = payduedate.ToString("dd/MMM/yyyy")

            InvPmtSet.Fields("CustSupp").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            InvPmtSet.Fields("Reference").Value = "SP" & Trim(PBS.getO(pbsO, 1, "Reference"))

            Dim GSTpartVal As Double
            ' The GST share is in proportion to ApplyAmount over the found row's Total, with a
            ' zero Total giving 0, as in the item loop.
            If (Not Val(CashSet.Fields("Total").Value & "") = 0) Then
                GSTpartVal = (Val(CashSet.Fields("GST").Value & "") * ApplyAmount / Val(CashSet.Fields("Total").Value & ""))
            Else
                GSTpartVal = 0
            End If

            InvPmtSet.Fields("Amount").Value = ApplyAmount
            If Not Trim(CashSet.Fields("InvNo").Value & "") = "" Then InvPmtSet.Fields("Invno").Value = Trim(CashSet.Fields("InvNo").Value & "")

            InvPmtSet.Fields("GST").Value = GSTpartVal

            If Not Trim(PBS.getO(pbsO, 1, "Reference")) = "" Then InvPmtSet.Fields("ChequeNo").Value = Trim(PBS.getO(pbsO, 1, "Reference"))
            InvPmtSet.Fields("Batch").Value = recBatchNo
            If Not Trim(CashSet.Fields("GLCode").Value & "") = "" Then InvPmtSet.Fields("GLCode").Value = Trim(CashSet.Fields("GLCode").Value & "")
            If UpdateRec(InvPmtSet) = False Then
                Throw New Exception("ErrorUpdate " & PBS.errorMessage)
            End If
            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = "!" + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Two counters can supply the number. When CsgnGI is set and the business uses consignment
    ''' numbering, the area's own Batchno is used, or Info's RecBatchno when the area's is zero.
    ''' Otherwise Info's RecBatchno is used. Only an UpdateCounter of -1 writes the increment back;
    ''' any other value just previews the next number.
    ''' </summary>
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        recBatchNo = 0

        If CsgnGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnGI)
            ' An area code missing from CsgnArea gives batch number 0, and no counter is changed.
            If Not csgnareaset.NoMatch Then
                'New Invoice Number for CsgnGI (Area)
                If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                Else
                    recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                End If
                ' The value is re-read after Edit, so the stored counter moves by exactly one from
                ' what the record holds. For example, an area Batchno of 57 is stored as 58 and 58
                ' is used.
                If UpdateCounter = -1 Then
                    If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then
                        EditRec(csgnareaset)
                        recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                        csgnareaset.Fields("Batchno").Value = recBatchNo
                        UpdateRec(csgnareaset)
                    Else
                        If EditRec(Infoset) = False Then
                            Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                        End If
                        recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                        Infoset.Fields("Recbatchno").Value = recBatchNo
                        If UpdateRec(Infoset) = False Then
                            Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                        End If
                    End If
                End If
            Else
                'No Batch Number for this area
                recBatchNo = 0
            End If
        Else
            'Batch Numbers allocated here if Csgn Numbers turned off ...
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            ' For example, a RecBatchno of 300 becomes 301 in Info, and 301 is used for this
            ' payment.
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then
                    Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                End If
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then
                    Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                End If
            End If
        End If

        ' recBatchNo is a Double field. The result is also left there for callers that read the
        ' field rather than the return value.
        NextBatchNo = recBatchNo
    End Function

    ''' <summary>
    ''' Codes A to H map to the matching TaxRate field in PBSInfo. Any other code, including lower
    ''' case, yields 0. The Single rate is returned converted to text.
    ''' </summary>
    Public Function Taxpc(ByVal Cde As String) As String
        Dim Rate As Single = 0
        If Cde = "A" Then Rate = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then Rate = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then Rate = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then Rate = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then Rate = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then Rate = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then Rate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then Rate = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        Return Rate
    End Function

    ''' <summary>
    ''' Retries a failed Update with a pause and an engine Idle between tries. The fifth failure
    ''' returns False with the last message in PBS.errorMessage. There is no declared return type,
    ''' so callers compare the Object result with False.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ctr As Integer = 0
        ' Cleared first, so callers never report a message left over from an earlier call.
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.Update(1, False)
                Return True
            Catch ex As Exception
                ' ctr counts failures from 0. Tries at 0 to 3 pause and retry, and the try at 4
                ' gives up, for five attempts in total.
                If ctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If
            End Try
            ctr += 1
        Loop
    End Function
    ''' <summary>
    ''' Same retry rule as UpdateRec, applied to starting a new record.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ctr As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If ctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If
            End Try
            ctr += 1
        Loop
    End Function
    ''' <summary>
    ''' Same retry rule as UpdateRec, applied to putting the current record into edit mode.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ctr As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If ctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If
            End Try
            ctr += 1
        Loop
    End Function

    ''' <summary>
    ''' Same retry rule as UpdateRec, applied to deleting the current record.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ctr As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If ctr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If
            End Try
            ctr += 1
        Loop
    End Function

    ''' <summary>
    ''' Pauses about one second between retries, giving a competing lock time to clear.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim dTime As Integer = Now.TimeOfDay.TotalSeconds
        While dTime = Now.TimeOfDay.TotalSeconds
        End While
    End Sub

    ''' <summary>
    ''' The loop runs from 0 to seconds times 10 inclusive. One second gives 11 sleeps of 100 ms,
    ''' about 1.1 s.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        For i As Integer = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    Private Function closeRS(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Errors are ignored and it always returns True. CloseRecordsets uses it to release both
    ''' databases after a failed close.
    ''' </summary>
    Private Function closeDB(ByVal db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

End Class
