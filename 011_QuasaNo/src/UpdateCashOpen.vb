' Posts one customer cash receipt into DAO (Access) databases. ProcessTransaction splits the
' caller's delimited string into header rows (pbsO) and line rows (stkO), then PostCashOpen opens
' the databases and validates dates and duplicates. It then wraps CashOpenUpdate and the
' posting-UID counter in a single DBEngine transaction. CashOpenUpdate applies each line to the
' invoice it names, writes InvPmt allocation rows and the CR receipt row, creates credit notes or
' prepayment journals for lines without a UID, and recomputes the customer's aged balances. All
' methods share the recordsets that OpenRecordsets puts in class fields. Progress and errors go to
' Status, with errors prefixed by "!".
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

Class UpdateCashOpen
    ''' <summary>
    ''' Both databases are opened through this one engine, and PostCashOpen calls BeginTrans,
    ''' CommitTrans and Rollback on it, so writes to PBS.Mdb and PBO.Mdb are committed or rolled
    ''' back together.
    ''' </summary>
    Private DBEngine As DAO.DBEngine = New Dao.DBEngine
    Private _dbLocation As String
    Private _dxTransaction As String
    ''' <summary>
    ''' Header table rows after splitting; every read uses row 1 through PBS.getO with a column
    ''' name.
    ''' </summary>
    Private pbsO() As String
    ''' <summary>
    ''' Line table rows; the loops over it start at index 1, so row 0 is never treated as a receipt
    ''' line.
    ''' </summary>
    Private stkO() As String
    Private PostingID As String
    Private _TransactionID As String
    ''' <summary>
    ''' Zero means a new posting that takes the next LastPostingUID; a positive value means the
    ''' caller is re-posting with a known UID, which switches on checkUIDS and date forcing in
    ''' PostCashOpen.
    ''' </summary>
    Private _PostingUID As Double
    Private DueDateDT As Date
    Private PbsDateDT As Date
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim PrimaryGSTRate As Single
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False
    Private Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database
    Private Infoset As DAO.Recordset
    Private Pbsinfoset As DAO.Recordset
    Private Businfoset As DAO.Recordset
    Private InvPmtSet As DAO.Recordset
    Private CustSet As DAO.Recordset
    Private pbsset As DAO.Recordset
    Private StkSet As DAO.Recordset
    Private CGrphSet As DAO.Recordset
    Private GLInfoSet As DAO.Recordset
    Private GLSet As DAO.Recordset
    Private csgnareaset As DAO.Recordset
    ''' <summary>
    ''' Non-zero only while a DBEngine transaction is open, so the catch in PostCashOpen knows
    ''' whether Rollback is needed; assigning True stores -1.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnIE As String
    Private PBSUser As String
    Private CsgnYN As Boolean
    Private recBatchNo As Double
    Private InvoiceNo As Double
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets; when True, PbsTrans and Stktrans are opened from
    ''' PBO.Mdb and the SQL text uses the pbo table qualifier instead of pbs.
    ''' </summary>
    Private Activated999 As Boolean = False
    '---------------------------------------------------------------------
    '  Database location and transaction data
    '---------------------------------------------------------------------
    Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Property dxTransaction As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    '---------------------------------------------------------------------
    '  Status of Transaction
    '---------------------------------------------------------------------
    Public Event StatusChanged(ByVal value As String) 'Raise about changes to the status
    Private _Status As String
    Property Status As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event fires before the field is stored, so a handler that reads Status still
            ' sees the old value; setting the same text twice raises only once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    '---------------------------------------------------------------------
    '  TransactionID
    '---------------------------------------------------------------------
    Property TransactionID As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
    ''' <summary>
    ''' When True, PostCashOpen skips the check that the server date equals the menu date, allowing
    ''' a receipt to be posted for another period.
    ''' </summary>
    Private _PriorPeriod As Boolean
    Property PriorPeriod As Boolean
        Get
            Return _PriorPeriod
        End Get
        Set(ByVal value As Boolean)
            _PriorPeriod = value
        End Set
    End Property
    Sub New()
        ' Engine options are overridden only when DBVersion12.ini is present in the application
        ' folder and DBNoSettings.ini is absent; this must happen here, before any database is
        ' opened.
        If (IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini")) Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    ''' <summary>
    ''' Sets engine tuning options from DBSettings.ini, with defaults of buffer size 4096, implicit
    ''' commit sync "yes" and no lock-count change; any error is logged and swallowed so
    ''' construction still succeeds.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            Dim DB_EXCLUSIVE_ASYNC_DELAY As Integer = 60
            Dim DB_SHARED_ASYNC_DELAY As Integer = 61
            Dim DB_FLUSH_TRANSACTION_TIMEOUT As Integer = 66
            Dim DB_USER_COMMIT_SYNC As Integer = 58
            Dim DB_IMPLICIT_COMMIT_SYNC As Integer = 59
            Dim DB_LOCK_RETRY As Integer = 57
            Dim DB_PAGE_TIMEOUT As Integer = 6
            Dim DB_MAX_LOCKS_PER_FILE As Integer = 62
            Dim DB_LOCK_DELAY As Integer = 63
            Dim DB_RECYCLE_LVS As Integer = 65
            Dim DB_MAX_BUFFER_SIZE As Integer = 8
            Dim maxBufferSize As String = "4096"
            Dim maxLocksPerFile As String = ""
            Dim implicitCommitSync As String = "yes"
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim dbSettingsContents As String = ""
                ' Only the first line of DBSettings.ini is read; FileShare.Read lets other
                ' processes keep reading the file while it is open.
                Using fs As System.IO.FileStream = New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                    Using file As System.IO.StreamReader = New System.IO.StreamReader(fs)
                        dbSettingsContents = file.ReadLine
                        file.Close()
                    End Using
                End Using
                ' The line holds comma-separated key:value pairs, with case-insensitive keys and
                ' trimmed values. For example "dbMaxBufferSize:8192,dbMaxLocksPerFile:20000"
                ' yields "8192" and "20000". Keys are not trimmed, so a space after a comma stops
                ' that key from matching. Pairs without a colon are ignored, and only the text
                ' after the first colon is used.
                If dbSettingsContents > "" Then
                    Dim p As Integer = 0
                    Dim pArray() As String = dbSettingsContents.Split(",")
                    For p = 0 To pArray.Length - 1
                        If pArray(p).Split(":").Length >= 2 Then
                            If LCase(pArray(p).Split(":")(0)) = "dbmaxbuffersize" Then
                                maxBufferSize = Trim(pArray(p).Split(":")(1))
                            End If
                            If LCase(pArray(p).Split(":")(0)) = "dbmaxlocksperfile" Then
                                maxLocksPerFile = Trim(pArray(p).Split(":")(1))
                            End If
                            If LCase(pArray(p).Split(":")(0)) = "dbimplicitcommitsync" Then
                                implicitCommitSync = Trim(pArray(p).Split(":")(1))
                            End If
                        End If
                    Next
                End If
            End If
            ' The value is applied only when it is exactly "yes" or "no" (case-sensitive);
            ' anything else leaves the engine's own setting.
            If implicitCommitSync = "yes" Or implicitCommitSync = "no" Then
                DBEngine.SetOption(DB_IMPLICIT_COMMIT_SYNC, implicitCommitSync)
            End If
            ' Val turns a non-numeric value into 0; an empty value from the file skips the call.
            If maxBufferSize > "" Then
                DBEngine.SetOption(DB_MAX_BUFFER_SIZE, Val(maxBufferSize))
            End If
            ' maxLocksPerFile defaults to empty, so Val gives 0 and the option is set only when
            ' the file supplies a number above 9500.
            If Val(maxLocksPerFile) > 9500 Then
                DBEngine.SetOption(DB_MAX_LOCKS_PER_FILE, Val(maxLocksPerFile))
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The caller sets dbLocation, dxTransaction and optionally PostingUID and PriorPeriod, calls
    ''' this, then reads Status (and TransactionID, PostingUID) for the outcome. The current
    ''' directory is moved to dbLocation for the duration and restored on both success and failure.
    ''' </summary>
    Public Sub ProcessTransaction() ' This process the class and is to be called externally
        Dim CD As String = CurDir()
        Try
            Dim TheseTables() As String
            Dim dxTranLocal As String = _dxTransaction
            ChDir(dbLocation) 'First change to the drive/directory
            ' ChDir does not switch the current drive, so for a path such as "D:\Data" the drive
            ' letter is also selected with ChDrive; UNC paths skip this step.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            '--------------------------------------------------------------
            ' Replace crazy Symbols with a single char so that the
            ' simple Split commands can be used.
            '--------------------------------------------------------------
            If dxTranLocal > "" Then
                ' The escape pairs are mapped onto the single-character separators from PBS so
                ' that String.Split with one Char works. "~~" is replaced before "~_" and "~|", so
                ' a run like "~~_" becomes a table separator followed by "_".
                dxTranLocal = dxTranLocal.Replace("^", "&")
                dxTranLocal = dxTranLocal.Replace("~~", PBS.splitTables)
                dxTranLocal = dxTranLocal.Replace("~_", PBS.splitColumns)
                dxTranLocal = dxTranLocal.Replace("~|", PBS.splitRows)
                'this is get the files from the string
                TheseTables = dxTranLocal.Split(CType(PBS.splitTables, Char))
                'this is to get the columns from the file 
                pbsO = TheseTables(0).Split(CType(PBS.splitRows, Char))
                ' At least two tables are required; input without a table separator makes
                ' TheseTables(1) throw, and the catch below reports it through Status.
                stkO = TheseTables(1).Split(CType(PBS.splitRows, Char))

                PostCashOpen()
            Else
                ' Empty input is not an error: nothing is opened or written, and the directory is
                ' still restored below.
                Status = "Empty dxTransaction ..."
            End If
            If Mid(CD, 2, 1) = ":" Then ChDrive(Mid(CD, 1, 1))
            ChDir(CD)
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
            ' The directory restore in the error path has its own Try so a failure there cannot
            ' replace the original error already placed in Status.
            Try
                If Mid(CD, 2, 1) = ":" Then ChDrive(Mid(CD, 1, 1))
                ChDir(CD)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' The order of steps is fixed. It opens the recordsets, verifies line UIDs on re-posting,
    ''' reads header values, settles DueDateDT and PbsDateDT, and runs the date and duplicate checks
    ''' outside any transaction. It then runs CashOpenUpdate and the BusInfo counter inside one
    ''' transaction, commits, and finally triggers GL posting. Every failure ends in the catch,
    ''' which rolls back if needed, closes recordsets and sets Status to "!" plus the message.
    ''' </summary>
    Private Sub PostCashOpen()
        Try
            ' Cleared first so that a failure before BeginTrans does not try to roll back a
            ' transaction that was never started.
            DBBeginTrans = 0
            OpenRecordsets()

            ' On re-posting the line UIDs may be stale; checkUIDS can rewrite them in stkO, and
            ' the receipt is refused if any line cannot be matched.
            If _PostingUID > 0 Then
                If Not checkUIDS() Then
                    Throw New System.Exception("Retrieved transaction ID not found...")
                End If
            End If

            CsgnIE = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' The field text ("True"/"False") is converted implicitly to Boolean; a value that is
            ' not a boolean string throws and aborts the receipt.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            '------------------------------------------------------------------------------------------
            'SA Use the system date rather than due date. Due date will be used to create the statement
            ' only. ie No need to check for future dated.
            'NZ needable to back cash opened
            '-------------------------------------------------------------------------------------------------
            PbsDateDT = Infoset.Fields("PBSDate").Value
            ' DueDateDT is chosen from the header DueDate if it is a valid date, otherwise the
            ' header Date, otherwise Info.PBSDate. For example, a blank DueDate with a valid Date
            ' uses Date.
            If Not IsDate(PBS.getO(pbsO, 1, "DueDate")) Then
                If IsDate(PBS.getO(pbsO, 1, "Date")) Then
                    DueDateDT = PBS.getO(pbsO, 1, "Date")
                Else
                    DueDateDT = Infoset.Fields("PBSDate").Value
                End If
            Else
                'Changed to allow split payments in the same month
                DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            End If
            ' A re-posted receipt is dated on its due date rather than the server date, so
            ' regenerated postings keep their own period.
            If _PostingUID > 0 Then
                PbsDateDT = DueDateDT
            End If
            ' For new postings, the server date from Info must equal the menu date sent in the
            ' header unless PriorPeriod is set; any mismatch aborts before anything is written.
            If _PostingUID = 0 And IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) And Not PriorPeriod Then
                Dim SingularEmpire As Date = PBS.getO(pbsO, 1, "PbsDate") ' SA want to only update transactions for the current period
                If PbsDateDT <> SingularEmpire Then Throw New System.Exception("Server Date: " & PbsDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & SingularEmpire.ToString("dd/MMM/yyyy"))
            End If
            ' This duplicate guard fetches the newest CR row for the same customer and due date.
            ' The receipt is rejected only when its header BatchID is textually greater than "0"
            ' and equals that row's BatchID, so a blank or "0" BatchID never triggers it.
            If _PostingUID = 0 Then
                Dim strSQL As String
                Dim Pbstransset As DAO.Recordset
                If Activated999 Then
                    strSQL = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                    ' Apostrophes in the customer code are doubled so the value stays inside its
                    ' SQL string literal.
                    strSQL = strSQL & "and CustCode ='" & Replace(PBS.getO(pbsO, 1, "CustCode"), "'", "''") & "' and trntype = 'CR' order By UID Desc"
                Else
                    strSQL = "Select top 1 CustCode,PackSlip,OrderNo,Total,PbsTime,BatchID from PBS.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                    strSQL = strSQL & "and CustCode ='" & Replace(PBS.getO(pbsO, 1, "CustCode"), "'", "''") & "' and trntype = 'CR' order By UID Desc"
                End If
                ' The query runs on Pbsdb in both branches; only the table qualifier in the SQL
                ' text differs with Activated999.
                Pbstransset = Pbsdb.OpenRecordset(strSQL)
                If Pbstransset.RecordCount > 0 Then
                    If Trim(Pbstransset.Fields("CustCode").Value & "") = Trim(PBS.getO(pbsO, 1, "CustCode")) Then
                        If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(Pbstransset.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then Throw New System.Exception("Duplicate: This Customer Receipt has already processed so it was not updated again. If this continues to happen please advise Brightleaf Support...")
                        End If
                    End If
                End If
                Pbstransset.Close()
            End If
            ' The transaction starts only after all read-only checks, so every write from
            ' CashOpenUpdate through the BusInfo counter is committed or rolled back as one unit.
            DBEngine.BeginTrans()
            ' True stored in this Integer becomes -1; the check in the catch compares it with True
            ' again and matches.
            DBBeginTrans = True
            Status = "Updating Receipt..."
            If Not CashOpenUpdate() Then Throw New System.Exception("Error-CashOpenUpdate " & PBS.errorMessage)
            Status = "Finalising Update ..."
            EditRec(Businfoset)
            ' For a new posting with LastPostingUID 41, the counter becomes 42 and _PostingUID is
            ' set to 42. For a re-posting with UID 50 the counter is raised to 50, while UID 30
            ' leaves it at 41.
            If _PostingUID = 0 Then ' If 0 then use next UID in sequence. Otherwise over write UID from regeneration of original transactions
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New System.Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)
            Status = "Finalising Update ..."
            ' The flag is cleared before CommitTrans, so an exception thrown by the commit itself
            ' does not lead to a Rollback call.
            DBBeginTrans = 0
            DBEngine.CommitTrans()
            ' This bit of code decides whether to flag transactions for GL update
            Dim blnGLLoad As Boolean = False
            ' The GL switch is read after commit, outside the transaction, from the first GLInfo
            ' row only; an empty table leaves GL posting off.
            Dim rsTranType As DAO.Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If rsTranType.RecordCount > 0 Then
                rsTranType.MoveFirst()
                blnGLLoad = CBool(rsTranType.Fields("GLDirectUpdate").Value)
            End If
            rsTranType.Close()
            ' All recordsets and both databases are released before UpdateGL runs, so this
            ' instance holds nothing open during GL posting.
            If Not CloseRecordsets() Then Throw New System.Exception("Error-Closing Recordsets " & PBS.errorMessage)
            If blnGLLoad Then
                Dim objUpdateGL As New UpdateGL
                objUpdateGL.dbLocation = dbLocation
                Dim GLResult As String = ""
                ' CashOpenUpdate builds _TransactionID as the CR id, then appends "~" plus each
                ' credit-note id and "~" plus each journal id marked with "*". For example
                ' "CR123~IE45~JN123*" posts CR123 and IE45 and skips the journal; Status reflects
                ' only the result of the last part posted.
                If _TransactionID.Split("~").Length <= 1 Then
                    GLResult = objUpdateGL.GLPost(dbLocation, _TransactionID, 0, False)
                Else 'must be an iwb if the transaction id value contains a split character ~
                    For i As Integer = 0 To _TransactionID.Split("~").Length - 1
                        If InStr(_TransactionID.Split("~")(i), "*") = 0 Then
                            GLResult = objUpdateGL.GLPost(dbLocation, _TransactionID.Split("~")(i), 0, False)
                        End If
                    Next
                End If
                ' A leading "!" from GLPost marks a GL error, but the receipt itself is already
                ' committed, so Status still begins with "Completed:".
                If Mid(GLResult, 1, 1) = "!" Then
                    Status = "Completed:" & GLResult
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " : " & _dxTransaction)
            ' Rollback runs only if BeginTrans was reached; the recordsets are then closed and
            ' Status carries the message with a "!" prefix.
            If DBBeginTrans = True Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Opens both databases shared, read-write and with the PBS password. Tables are opened by
    ''' name, which gives table-type recordsets, because Index and Seek are used throughout.
    ''' Activated999 must be read before choosing which database supplies PbsTrans and Stktrans. Any
    ''' failure here throws to PostCashOpen's catch.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Activated999 = Businfoset.Fields("Activated999").Value
        If Not Activated999 Then
            pbsset = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            pbsset = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        CustSet = Pbsdb.OpenRecordset("Customer")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        GLSet = Pbsdb.OpenRecordset("Gledger")
        ' Every Seek elsewhere depends on these index names. For example, CGrphSet.Seek passes
        ' customer, year and month, so its "CustCode" index must cover those three fields in that
        ' order.
        csgnareaset.Index = "Area"
        pbsset.Index = "UID"
        StkSet.Index = "UID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        CGrphSet.Index = "CustCode"
        GLSet.Index = "GLCode"
        ' Info, PBSInfo and BusInfo are read as single-row settings tables, so they are positioned
        ' on their first record and later reads and edits use that row.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub
    ''' <summary>
    ''' Closes every recordset and both databases, carrying on past any Close that fails.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            closeRS(Infoset)
            closeRS(Pbsinfoset)
            closeRS(Businfoset)
            closeRS(CustSet)
            closeRS(pbsset)
            closeRS(StkSet)
            closeRS(InvPmtSet)
            closeRS(CGrphSet)
            closeRS(csgnareaset)
            closeRS(GLInfoSet)
            closeRS(GLSet)
            ' closeRS and closeDB swallow their own exceptions, including those from recordsets
            ' still Nothing after a partial OpenRecordsets, so every close is attempted and this
            ' function normally returns True.
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For each line with both a UID and an ID, this checks that the UID still points to a PbsTrans
    ''' row with the same customer and ID. Otherwise it searches by ID, and then by "JN" plus the ID
    ''' from its third character. It writes the found UID back into stkO and returns False at the
    ''' first line it cannot resolve.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        Dim i As Integer
        Dim tStk As String = ""
        Dim tStkUID As Double
        Dim tSkipID As String
        checkUIDS = True
        '--------------------------------------------------------------------------------------------------
        'This will check that the remittance uids have not been reused by another part of accounting
        ' Typically when onto cash posts are reversed and need to be redone
        '---------------------------------------------------------------------------------------------------
        Dim PbstransSet As DAO.Recordset
        ' A second recordset is used so it can seek on the "ID" index while pbsset keeps its "UID"
        ' index for CashOpenUpdate.
        If Activated999 Then
            PbstransSet = Pbodb.OpenRecordset("Pbstrans")
        Else
            PbstransSet = Pbsdb.OpenRecordset("Pbstrans")
        End If
        PbstransSet.Index = "ID"
        Try
            For i = 1 To stkO.Length - 1
                tStkUID = Val(PBS.getO(stkO, i, "uid"))
                tStk = Trim(PBS.getO(stkO, i, "id"))
                If tStk = "IE97480" Then tSkipID = ""
                ' Lines with no UID or no ID are credit or prepayment lines and are not checked.
                If tStkUID > 0 And Trim(tStk) > "" Then ' Only check this if there is a stockcode
                    Dim MatchFound As Boolean = False
                    pbsset.Seek("=", tStkUID)
                    If Not pbsset.NoMatch Then
                        ' A line matches only when both BillTo equals the header CustCode and the
                        ' stored ID equals the line ID, after trimming.
                        If Trim(pbsset.Fields("BillTo").Value & "") = Trim(PBS.getO(pbsO, 1, "CustCode")) And Trim(pbsset.Fields("ID").Value & "") = Trim(PBS.getO(stkO, i, "ID")) Then
                            MatchFound = True
                        End If
                    End If
                    If Not MatchFound Then ' Dont bother looking if there is already a match
                        PbstransSet.Seek("=", tStk)
                        If PbstransSet.NoMatch Then
                            ' For example, ID "IE1234" not found by ID is then sought as "JN1234";
                            ' Mid takes up to ten characters from position 3.
                            PbstransSet.Seek("=", "JN" & Mid(tStk, 3, 10))
                        End If
                        If PbstransSet.NoMatch Then ' not found by either ID or prepayment invoice number
                            checkUIDS = False
                            Exit For ' Matching Reference not found so exit
                        ElseIf Trim(PbstransSet.Fields("BillTo").Value & "") = Trim(PBS.getO(pbsO, 1, "CustCode")) And Trim(PbstransSet.Fields("ID").Value & "") = Trim(PBS.getO(stkO, i, "ID")) Then
                            ' The corrected UID is written back into stkO so that CashOpenUpdate
                            ' later seeks the current row rather than the stale one.
                            PBS.putO(stkO, i, "uid", Val(PbstransSet.Fields("uid").Value & "")) ' Replace UID with the (potentially) modified UID
                        Else ' No Matching Transaction was found or modified slightly
                            checkUIDS = False
                            Exit For ' No Matching Base Transaction so exit
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            checkUIDS = False
        End Try
        ' The lookup recordset is closed on both the success and error paths; an error opening it
        ' occurs before the Try and propagates to PostCashOpen.
        PbstransSet.Close()
    End Function

    ''' <summary>
    ''' Returns True when every write succeeds; on any error it logs, stores the message in
    ''' PBS.errorMessage and returns False, so PostCashOpen throws and rolls back. There are four
    ''' phases: apply line amounts to invoices, write the CustGrph total and the CR receipt row,
    ''' create credit notes or prepayment journals for lines without a UID, and recompute the
    ''' customer's aged balances from all unpaid items.
    ''' </summary>
    Private Function CashOpenUpdate() As Boolean
        Try
            Dim i As Integer
            Dim CustomerCode As String = Trim(PBS.getO(pbsO, 1, "CustCode"))
            Dim CurrPeriod As Double = 0
            Dim Total30 As Double = 0
            Dim Total60 As Double = 0
            Dim Total90 As Double = 0
            Dim Duetotals As Double = 0
            Dim Total120 As Double = 0
            Dim Apply0 As Double = 0
            Dim Apply30 As Double = 0
            Dim Apply60 As Double = 0
            Dim Apply90 As Double = 0
            Dim Apply As Double
            Dim DueDate As Date
            Dim DueDate30 As Date
            Dim TrnType As String
            Dim ReceiptAmount As Double
            Dim Discount As Double  'Total Discount for Customer
            Dim Total0 As Double
            Dim iDueMonths As Double   'number of months since the invoice was due
            Dim iPbsDateMonths As Double   'number of months in the cash opening date
            Dim RM As String
            Dim dbCRec As DAO.Recordset
            '----------------------------------------------------------------------------------------------
            ' Get next Unique receipt number. Also, for a duplicate transaction ADDNEWREC will fail
            '----------------------------------------------------------------------------------------------
            recBatchNo = NextBatchNo(-1)

            Discount = Val(PBS.getO(pbsO, 1, "Discount"))   'This should be the quoted discount
            ' For example, Received 95 and Discount 5 give ReceiptAmount 100, the amount to be
            ' taken off invoices.
            ReceiptAmount = Val(PBS.getO(pbsO, 1, "Received")) + Val(PBS.getO(pbsO, 1, "Discount"))   ' So ReceiptAmount in terms of the discount, is really the amount that should be off the invoices.
            DueDate = Infoset.Fields("PBSDate").Value
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            For i = 1 To stkO.Length - 1
                ' Lines with UID 0 are not posted in this loop; the second loop, after the receipt
                ' row is saved, turns them into credit notes or prepayment journals.
                If Val(PBS.getO(stkO, i, "UID")) = 0 Then ' No  UID then Customer Credit in dateortramount area
                    If Val(PBS.getO(stkO, i, "Amount")) <> 0 Then ' The part of the receipt amount that is Customer Credit
                        Total0 = Val(PBS.getO(stkO, i, "Amount")) - Val(PBS.getO(stkO, i, "Apply")) ' This is the prepayment amount not applied
                        DueDate30 = DueDateDT
                    Else
                        Total0 = Val(PBS.getO(stkO, i, "Amount")) - Val(PBS.getO(stkO, i, "Apply")) ' This section deals with negative invoices in the receipt screen, where less is paid than the invoice value
                        DueDate30 = DueDateDT
                    End If
                    ' This bit deals with the prepayment (CustReduce) if it is partially applied
                Else
                    Dim TotID As Double
                    TotID = Val(PBS.getO(stkO, i, "UID"))
                    ' A UID that no longer exists aborts the whole receipt, and the outer
                    ' transaction is rolled back.
                    pbsset.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                    If pbsset.NoMatch Then
                        Throw New System.Exception("UID - " & Trim(TotID) & " Not Found.")
                    End If
                    Apply = Val(PBS.getO(stkO, i, "Apply")) ' Amount of invoice covered by receipt
                    ' A line with zero Apply leaves its invoice untouched and writes no InvPmt
                    ' row.
                    If Apply <> 0 Then 'This stops future dated transactions from updating the prepayment. This ensures that the older several months transactions get paid off. First
                        If EditRec(pbsset) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
                        ' For example, Total 110, Paid 40 and Apply 70 give Paid 110 and UnPaid 0.
                        pbsset.Fields("Paid").Value = Val(pbsset.Fields("Paid").Value & "") + Apply
                        pbsset.Fields("UnPaid").Value = Val(pbsset.Fields("Total").Value & "") - Val(pbsset.Fields("Paid").Value & "")
                        ' A receipt with no cash that only applies credits keeps the invoice's
                        ' LastPaid date and marks it Disputed "C".
                        If ReceiptAmount <> 0 Then
                            pbsset.Fields("LastPaid").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        Else ' Dont change the LastPaid date if zero Cash Received
                            pbsset.Fields("Disputed").Value = "C"
                        End If
                        '-------------------------------------------------------------------------------------------------------------
                        'Now get proportion of discount that applies to this invoice and apply it
                        '-------------------------------------------------------------------------------------------------------------
                        If Discount <> 0 And ReceiptAmount <> 0 Then
                            ' The discount is shared in proportion to Apply. For example, Discount
                            ' 5, ReceiptAmount 100 and Apply 60 add 3 to this invoice's Discount.
                            Dim Disc As Double = Discount * (Apply / ReceiptAmount) ' This is the discount on this invoice
                            pbsset.Fields("Discount").Value = Val(pbsset.Fields("Discount").Value & "") + Disc
                        End If
                        DueDate30 = pbsset.Fields("DueDate").Value & ""
                        'NZ changed to calculate relative to the cash opening date, not due date
                        iDueMonths = Year(DueDate30) * 12 + Month(DueDate30)
                        iPbsDateMonths = Year(PbsDateDT) * 12 + Month(PbsDateDT)
                        TrnType = "F"
                        If iDueMonths = iPbsDateMonths Then TrnType = "C"
                        If iDueMonths = (iPbsDateMonths - 1) Then TrnType = "T"
                        If iDueMonths = (iPbsDateMonths - 2) Then TrnType = "S"
                        If iDueMonths <= (iPbsDateMonths - 3) Then TrnType = "N"
                        If iDueMonths <= (iPbsDateMonths - 4) Then TrnType = "O"

                        If TrnType = "C" Then Apply0 = Apply0 + Apply
                        If TrnType = "T" Then Apply30 = Apply30 + Apply
                        If TrnType = "S" Then Apply60 = Apply60 + Apply
                        If TrnType = "N" Or TrnType = "O" Then Apply90 = Apply90 + Apply
                        If TrnType = "F" Then Apply0 = Apply0 + Apply
                        ' This module does not handle Customer Credits correctly, so it now falls out as a future payment. This means it can fall into the
                        ' 90 day slot which is wrong. It has been fixed in CashOpen & Maint Post
                        '--------------------------------------------------------------------------------------------------
                        ' Open InvPmt record and add this receipt
                        '-------------------------------------------------------------------------------------------------
                        If AddNewRec(InvPmtSet) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
                        InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        Dim ApplyDueDate As Date = pbsset.Fields("DueDate").Value
                        InvPmtSet.Fields("ApplyDate").Value = ApplyDueDate.ToString("dd/MMM/yyyy")
                        InvPmtSet.Fields("CustSupp").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
                        InvPmtSet.Fields("Reference").Value = "CR" & Trim(PBS.getO(pbsO, 1, "Reference"))
                        Dim tGST As Double
                        ' GST is apportioned by the share of the invoice paid. For example, GST
                        ' 10, Total 110 and Apply 55 give 5; a zero Total gives 0 instead of
                        ' dividing by zero.
                        If Val(pbsset.Fields("Total").Value & "") <> 0 Then
                            tGST = (Val(pbsset.Fields("GST").Value & "") * Apply) / Val(pbsset.Fields("Total").Value & "")
                        Else
                            tGST = 0
                        End If
                        InvPmtSet.Fields("Amount").Value = Apply
                        If Trim(pbsset.Fields("InvNo").Value & "") > "" Then InvPmtSet.Fields("Invno").Value = Trim(pbsset.Fields("InvNo").Value & "")
                        InvPmtSet.Fields("GST").Value = tGST
                        If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then InvPmtSet.Fields("ChequeNo").Value = Trim(PBS.getO(pbsO, 1, "Reference"))
                        InvPmtSet.Fields("Batch").Value = recBatchNo 'Used to link back to Pbstrans
                        If Trim(PBS.getO(pbsO, 1, "BankAccount")) > "" Then InvPmtSet.Fields("GLCode").Value = Trim(PBS.getO(pbsO, 1, "BankAccount"))
                        If UpdateRec(InvPmtSet) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
                        '-------------------------------------------
                        ' Close InvPmtSet record
                        '-------------------------------------------
                        If UpdateRec(pbsset) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
                    End If
                End If
            Next
            '---------------------------------------------------------------------------------------------------------------
            ' Work out which bucket to put the monies into
            '---------------------------------------------------------------------------------------------------------------
            Yr = Year(DueDateDT)
            Mth = Month(DueDateDT)
            CGrphSet.Seek("=", CustomerCode, Yr, Mth)
            If Not CGrphSet.NoMatch Then
                If EditRec(CGrphSet) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
            Else
                AddNewRec(CGrphSet)
                CGrphSet.Fields("CustCode").Value = CustomerCode
                CGrphSet.Fields("Year").Value = Yr
                CGrphSet.Fields("Month").Value = Mth
            End If
            CGrphSet.Fields("RcptVal").Value = Val(CGrphSet.Fields("RcptVal").Value & "") + Val(PBS.getO(pbsO, 1, "Received"))
            If UpdateRec(CGrphSet) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
            '---------------------------------------------------------------------------------------------------------------
            ' Add transaction to pbstrans
            '---------------------------------------------------------------------------------------------------------------
            If AddNewRec(pbsset) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
            If Trim(PBS.getO(pbsO, 1, "CustCode")) > "" Then pbsset.Fields("CustCode").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then
                pbsset.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), pbsset.Fields("Name").Size)
            End If
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then pbsset.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), pbsset.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then pbsset.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), pbsset.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then pbsset.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), pbsset.Fields("Address3").Size)
            pbsset.Fields("Received").Value = Val(PBS.getO(pbsO, 1, "Received"))
            ' GST inside the discount is Discount*rate/(100+rate). At rate 15, a discount of 11.50
            ' gives GST 1.50 and a stored Discount of 10.00. A GST-exempt customer keeps all of it
            ' as Discount. A rate of 0 makes the divisor infinite in floating point, so GST is 0.
            If Val(PBS.getO(pbsO, 1, "Discount")) = 0 Then
                pbsset.Fields("Discount").Value = 0
            Else
                Dim ZeroRateGST As Double = 0
                CustSet.Seek("=", CustomerCode)
                If CustSet.NoMatch Then Throw New System.Exception("ErrorUpdate No Matching Customer Code: " & CustomerCode)
                If CustSet.Fields("GSTExempt").Value = True Then
                    ZeroRateGST = 0
                Else
                    ZeroRateGST = Val(PBS.getO(pbsO, 1, "Discount")) / ((PrimaryGSTRate + 100) / PrimaryGSTRate)
                End If
                ZeroRateGST = Math.Round(ZeroRateGST, 2)
                pbsset.Fields("GST").Value = ZeroRateGST
                pbsset.Fields("SalesTax").Value = ZeroRateGST
                pbsset.Fields("Discount").Value = Val(PBS.getO(pbsO, 1, "Discount")) - ZeroRateGST
                If PBS.getO(pbsO, 1, "DiscountRebate") > "" Then pbsset.Fields("OrderNo").Value = PBS.getO(pbsO, 1, "DiscountRebate")
            End If
            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then pbsset.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), pbsset.Fields("Reference").Size)
            If Trim(PBS.getO(pbsO, 1, "Drawer")) > "" Then pbsset.Fields("Drawer").Value = Left(Trim(PBS.getO(pbsO, 1, "Drawer")), pbsset.Fields("Drawer").Size)
            If Trim(PBS.getO(pbsO, 1, "Bank")) > "" Then pbsset.Fields("Bank").Value = Left(Trim(PBS.getO(pbsO, 1, "Bank")), pbsset.Fields("Bank").Size)
            If Trim(PBS.getO(pbsO, 1, "Branch")) > "" Then pbsset.Fields("Branch").Value = Left(Trim(PBS.getO(pbsO, 1, "Branch")), pbsset.Fields("Branch").Size)
            ' A BSB or account number that sorts above "000" overwrites the Bank and Branch values
            ' just set from the header.
            If Trim(PBS.getO(pbsO, 1, "BSBNo")) > "000" Then pbsset.Fields("Bank").Value = Left(Trim(PBS.getO(pbsO, 1, "BSBNo")), pbsset.Fields("Bank").Size)
            If Trim(PBS.getO(pbsO, 1, "AcctNo")) > "000" Then pbsset.Fields("Branch").Value = Left(Trim(PBS.getO(pbsO, 1, "AcctNo")), pbsset.Fields("Branch").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then pbsset.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), pbsset.Fields("BatchID").Size) ' This is the customer's Batch ID
            If Trim(PBS.getO(pbsO, 1, "Message")) > "" Then pbsset.Fields("Message").Value = Left(Trim(PBS.getO(pbsO, 1, "Message")), pbsset.Fields("Message").Size)
            If Pbsinfoset.Fields("ReceiptSM").Value = True Then ' If Salesman is being recorded on receipts
                ' Left keeps the text up to and including the space before " -", so "JS - Name"
                ' stores "JS "; without " -" the position is 0 and an empty string is stored. A
                ' header SalesMan further down replaces it.
                Dim spPos As Integer = InStr(Trim(PBS.getO(pbsO, 1, "SPList")), " -")
                If Trim(PBS.getO(pbsO, 1, "SPList")) > "" Then pbsset.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SPList")), spPos)
            End If
            pbsset.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            If CsgnIE > "" Then pbsset.Fields("Area").Value = CsgnIE
            pbsset.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")  'Today
            pbsset.Fields("Pbstime").Value = Now()
            pbsset.Fields("Billto").Value = CustomerCode
            ' Str puts a leading space before positive numbers, which Trim removes, so batch 1234
            ' gives "CR1234"; the credit notes and journals created below append their ids to this
            ' value.
            pbsset.Fields("ID").Value = "CR" & Trim(Str(recBatchNo))
            PostingID = pbsset.Fields("Id").Value
            _TransactionID = pbsset.Fields("Id").Value
            pbsset.Fields("TrnType").Value = "CR"
            ' The buckets hold only the amounts applied to invoices in the first loop.
            pbsset.Fields("Apply0").Value = Apply0
            pbsset.Fields("Apply30").Value = Apply30
            pbsset.Fields("Apply60").Value = Apply60
            pbsset.Fields("Apply90").Value = Apply90
            pbsset.Fields("BatchNo").Value = recBatchNo 'Used to link back to InvPmt
            pbsset.Fields("PmtMethod").Value = Left(Trim(PBS.getO(pbsO, 1, "PmtType")), 1)
            pbsset.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            pbsset.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then pbsset.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), pbsset.Fields("SalesMan").Size)

            ' The shift number is Info.ShiftNo plus one; Info itself is not incremented here.
            pbsset.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then pbsset.Fields("UserID").Value = Left(PBSUser, pbsset.Fields("UserID").Size)
            pbsset.Fields("Enteredfrom").Value = "CR"
            pbsset.Fields("Source").Value = "v12"
            If Trim(PBS.getO(pbsO, 1, "BankAccount")) > "" Then pbsset.Fields("GLCtrl").Value = Trim(PBS.getO(pbsO, 1, "BankAccount"))
            If Trim(PBS.getO(pbsO, 1, "ExternalGUID")) > "" Then pbsset.Fields("Note1").Value = Trim(PBS.getO(pbsO, 1, "ExternalGUID"))
            If Trim(PBS.getO(pbsO, 1, "ExportBatchID")) > "" Then pbsset.Fields("StockID").Value = Trim(PBS.getO(pbsO, 1, "ExportBatchID")) ' Used to identify the batch when exporting data to the GL
            ' With consignment active, the customer's market code selects a consignment area whose
            ' GLDiv overwrites the tail of the control account. For example, CustCtrl "1200-00"
            ' with GLDiv "01" becomes "1200-01". The result is stored only if that code exists in
            ' Gledger.
            If CsgnYN Then ' If Consignment is active
                CustSet.Seek("=", CustomerCode)
                If Trim(CustSet.Fields("MktCode").Value & "") > "" Then
                    ' A local recordset is used so that the class field's current position, which
                    ' NextBatchNo and NextNumberSeriesDAO rely on, is not moved.
                    Dim csgnareaset As DAO.Recordset = Pbsdb.OpenRecordset("CsgnArea")
                    csgnareaset.Index = "Area"
                    csgnareaset.Seek("=", Trim(CustSet.Fields("MktCode").Value & ""))
                    If Not csgnareaset.NoMatch Then
                        Dim tBusGLAccount As String = Trim(GLInfoSet.Fields("CustCtrl").Value & "")
                        Dim tCSAreaGLDiv As String = Trim(csgnareaset.Fields("GLDiv").Value & "")
                        If Len(tCSAreaGLDiv) > 0 And Len(tBusGLAccount) > 3 Then
                            Mid(tBusGLAccount, Len(tBusGLAccount) - Len(tCSAreaGLDiv) + 1, Len(tCSAreaGLDiv)) = tCSAreaGLDiv
                        End If
                        GLSet.Seek("=", tBusGLAccount)
                        If Not GLSet.NoMatch Then
                            tBusGLAccount = GLSet.Fields("GLCode").Value & ""
                            pbsset.Fields("GLCode").Value = tBusGLAccount
                            pbsset.Fields("GLStatus").Value = "PBS"
                        End If
                    End If
                    csgnareaset.Close()
                End If
            End If
            ' A receipt with no cash that only applies credits is labelled "Apply", replacing any
            ' header Reference.
            If ReceiptAmount = 0 Then pbsset.Fields("Reference").Value = "Apply"
            ' GLStatus may already be "PBS" from the consignment branch; this sets it when GL
            ' sales integration is on and receipt integration is not disabled.
            If (Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False) Then pbsset.Fields("GLStatus").Value = "PBS" ' PBS 62188 Hide G/L update
            If PBS.fnTrue(PBS.getO(pbsO, 1, "PriorPeriodCR")) Then pbsset.Fields("Reason").Value = "PriorPeriodCR" ' PBS 62188 Hide G/L update
            If UpdateRec(pbsset) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
            ' This loop runs after the CR row is saved, so _TransactionID already starts with the
            ' CR id. A line with a non-zero Amount becomes a credit note for Amount with Apply
            ' already paid; a zero Amount becomes a prepayment journal for Apply.
            For i = 1 To stkO.Length - 1
                If Val(PBS.getO(stkO, i, "UID")) = 0 Then ' No  UID then Customer Credit in dateortramount area
                    If Val(PBS.getO(stkO, i, "Amount")) <> 0 Then ' The part of the receipt amount that is Customer Credit
                        If Not createCreditNote(Val(PBS.getO(stkO, i, "Amount")), Val(PBS.getO(stkO, i, "Apply"))) Then Throw New System.Exception(PBS.errorMessage)
                    Else
                        If Not createPrePayJnl(Val(PBS.getO(stkO, i, "Apply"))) Then Throw New System.Exception(PBS.errorMessage)
                    End If
                End If
            Next

            ' The aged balances are rebuilt from every unpaid IE, TI or JN row of the customer,
            ' including rows written earlier in this same transaction, using the same month
            ' buckets as above. For example, 50 unpaid due this month and 30 due four months
            ' earlier give Current 50, NinetyDays 30, 120Days 30, ActualNinetyDays 0 and Total 80.
            RM = ""
            If Activated999 Then
                RM = "Select custcode,billto,duedate,total,unpaid from pbo.pbstrans "
            Else
                RM = "Select custcode,billto,duedate,total,unpaid from pbs.pbstrans "
            End If
            RM = RM & " where billto ='" & Replace(CustomerCode, "'", "''") & "'"
            ' Like with "*" is the Jet wildcard form that DAO queries accept.
            RM = RM & " and unpaid <>0 and (ID like 'IE*' or id like 'TI*' or id like 'JN*')"
            RM = RM & " order by billto"
            dbCRec = Pbsdb.OpenRecordset(RM)
            If dbCRec.RecordCount > 0 Then
                dbCRec.MoveFirst()
                Do While Not dbCRec.EOF
                    Total0 = Val(dbCRec.Fields("UnPaid").Value & "")
                    DueDate30 = dbCRec.Fields("DueDate").Value & ""
                    'NZ changed to calculate relative to the cash opening date, not due date
                    iDueMonths = Year(DueDate30) * 12 + Month(DueDate30)
                    iPbsDateMonths = Year(PbsDateDT) * 12 + Month(PbsDateDT)
                    TrnType = "F"
                    If iDueMonths = iPbsDateMonths Then TrnType = "C"
                    If iDueMonths = (iPbsDateMonths - 1) Then TrnType = "T"
                    If iDueMonths = (iPbsDateMonths - 2) Then TrnType = "S"
                    If iDueMonths <= (iPbsDateMonths - 3) Then TrnType = "N"
                    If iDueMonths <= (iPbsDateMonths - 4) Then TrnType = "O"

                    If TrnType = "C" Then
                        CurrPeriod = CurrPeriod + Total0
                        Apply0 = Apply0 + Apply
                    End If
                    If TrnType = "T" Then
                        Total30 = Total30 + Total0
                        Apply30 = Apply30 + Apply
                    End If
                    If TrnType = "S" Then
                        Total60 = Total60 + Total0
                        Apply60 = Apply60 + Apply
                    End If
                    If TrnType = "N" Or TrnType = "O" Then
                        Total90 = Total90 + Total0
                        Apply90 = Apply90 + Apply
                    End If
                    ' The O bucket is counted in both Total90 and Total120; ActualNinetyDays below
                    ' subtracts Total120 to leave only the N part.
                    If TrnType = "O" Then Total120 = Total120 + Total0
                    If TrnType = "F" Then
                        Duetotals = Duetotals + Total0
                        Apply0 = Apply0 + Apply
                    End If
                    dbCRec.MoveNext()
                Loop
            End If
            dbCRec.Close()
            CustSet.Seek("=", CustomerCode)
            If CustSet.NoMatch Then Throw New System.Exception("ErrorUpdate No Matching Customer Code: " & CustomerCode)
            If EditRec(CustSet) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
            ' The balances are overwritten, not incremented, since they were just rebuilt in full;
            ' Total excludes Future.
            CustSet.Fields("Current").Value = CurrPeriod
            CustSet.Fields("ThirtyDays").Value = Total30
            CustSet.Fields("SixtyDays").Value = Total60
            CustSet.Fields("NinetyDays").Value = Total90
            CustSet.Fields("ActualNinetyDays").Value = Total90 - Total120
            CustSet.Fields("120Days").Value = Total120
            CustSet.Fields("Total").Value = CurrPeriod + Total30 + Total60 + Total90
            CustSet.Fields("Future").Value = Duetotals
            CustSet.Fields("LastPdDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            ' LastPdAmt includes the discount, while RecMtd and RecYtd add cash received only.
            CustSet.Fields("LastPdAmt").Value = Val(PBS.getO(pbsO, 1, "Received")) + Val(PBS.getO(pbsO, 1, "Discount"))
            CustSet.Fields("RecMtd").Value = Val(CustSet.Fields("RecMtd").Value & "") + Val(PBS.getO(pbsO, 1, "Received"))
            CustSet.Fields("RecYtd").Value = Val(CustSet.Fields("RecYtd").Value & "") + Val(PBS.getO(pbsO, 1, "Received"))
            If Trim(PBS.getO(pbsO, 1, "Bank")) > "" Then CustSet.Fields("Bank").Value = Left(Trim(PBS.getO(pbsO, 1, "Bank")), CustSet.Fields("Bank").Size)
            If Trim(PBS.getO(pbsO, 1, "Branch")) > "" Then CustSet.Fields("Branch").Value = Left(Trim(PBS.getO(pbsO, 1, "Branch")), CustSet.Fields("Branch").Size)
            If Trim(PBS.getO(pbsO, 1, "BSBNo")) > "" Then CustSet.Fields("BSBNo").Value = Left(Trim(PBS.getO(pbsO, 1, "BSBNo")), CustSet.Fields("BSBNo").Size)
            If Trim(PBS.getO(pbsO, 1, "AcctNo")) > "" Then CustSet.Fields("AcctNo").Value = Left(Trim(PBS.getO(pbsO, 1, "AcctNo")), CustSet.Fields("AcctNo").Size)
            If Trim(PBS.getO(pbsO, 1, "Drawer")) > "" Then CustSet.Fields("Drawer").Value = Left(Trim(PBS.getO(pbsO, 1, "Drawer")), CustSet.Fields("Drawer").Size)
            CustSet.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            CustSet.Fields("BatchNo").Value = recBatchNo
            'If a cash post is being done into the pv/py system elsewhere for a prior period, then system must update the balance b/fwd
            If PBS.fnTrue(PBS.getO(pbsO, 1, "PriorPeriodCR")) And (DateDiff(DateInterval.Month, DueDateDT, PbsDateDT) = 1) Then
                CustSet.Fields("OpenBal").Value = Val(CustSet.Fields("OpenBal").Value & "") - ReceiptAmount
            End If
            If UpdateRec(CustSet) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds an IE credit note to PbsTrans for a customer-credit line, an InvPmt row for the applied
    ''' part and a "Discount Allowed" Stktrans line. It takes the next credit number, which is
    ''' saved, and uses the header, PrimaryGSTRate and recBatchNo prepared by CashOpenUpdate. On
    ''' failure it returns False with PBS.errorMessage prefixed by "!".
    ''' </summary>
    Public Function createCreditNote(ByVal CreditAmount As Double, ByVal ApplyAmount As Double) As Boolean
        Dim InvNumber As String = ""
        Dim InvAmount As Double = 0
        'See if a reduce credit note should be generated. If so, then create it, setup the appropriate 
        ' accounting columns taking the cash figures off accounts receivable and adding to discount allowed
        Try
            CustSet.Seek("=", Trim(PBS.getO(pbsO, 1, "CustCode")))
            If CustSet.NoMatch Then Throw New System.Exception("ErrorUpdate No Matching Customer Code: " & Trim(PBS.getO(pbsO, 1, "CustCode")))
            InvNumber = NextNumberSeriesDAO("C", -1)
            If AddNewRec(pbsset) = False Then Throw New System.Exception("Error AddNew Pbstrans Creating Credit Note " & PBS.errorMessage)
            pbsset.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), pbsset.Fields("CustCode").Size)
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then pbsset.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "BillTo")), pbsset.Fields("BillTo").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then pbsset.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), pbsset.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then pbsset.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), pbsset.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then pbsset.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), pbsset.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then pbsset.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), pbsset.Fields("Address3").Size)
            pbsset.Fields("SalesMan").Value = Left("Disc", pbsset.Fields("SalesMan").Size)
            pbsset.Fields("Billto").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
            ' The number already carries the BusInfo prefix; the id is appended with "~" to
            ' _TransactionID, so PostCashOpen sends it to GL posting.
            pbsset.Fields("ID").Value = "IE" & Trim(InvNumber)
            PostingID = PostingID & "~" & pbsset.Fields("Id").Value
            _TransactionID = _TransactionID & "~" & pbsset.Fields("Id").Value
            pbsset.Fields("InvNo").Value = Trim(InvNumber)
            pbsset.Fields("TrnType").Value = "IE"
            If Trim(GLInfoSet.Fields("DiscAllCtrl").Value & "") > "" Then
                pbsset.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscAllCtrl").Value & "")
            End If
            pbsset.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            pbsset.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            If Trim(PBS.getO(pbsO, 1, "CsgnIE")) > "" Then pbsset.Fields("Area").Value = PBS.getO(pbsO, 1, "CsgnIE")
            If CustSet.Fields("GSTExempt").Value = False Then
                ' The GST portion is CreditAmount*rate/(100+rate): 115 at rate 15 gives GST 15 and
                ' TaxG 100. An exempt customer has the whole amount in TaxF.
                pbsset.Fields("GST").Value = CreditAmount / ((PrimaryGSTRate + 100) / PrimaryGSTRate)
                pbsset.Fields("SalesTax").Value = CreditAmount / ((PrimaryGSTRate + 100) / PrimaryGSTRate)
                pbsset.Fields("TaxF").Value = 0
                pbsset.Fields("TaxG").Value = CreditAmount - Val(pbsset.Fields("GST").Value & "")
            Else
                pbsset.Fields("GST").Value = 0
                pbsset.Fields("SalesTax").Value = 0
                pbsset.Fields("TaxF").Value = CreditAmount
                pbsset.Fields("TaxG").Value = 0
            End If
            pbsset.Fields("Labour").Value = 0
            pbsset.Fields("Parts").Value = CreditAmount - Val(pbsset.Fields("GST").Value & "")
            pbsset.Fields("SubTotal").Value = CreditAmount - Val(pbsset.Fields("GST").Value & "")
            pbsset.Fields("Total").Value = CreditAmount
            ' For example, a 115 credit with 40 applied leaves 75 unpaid.
            pbsset.Fields("Unpaid").Value = CreditAmount - ApplyAmount
            pbsset.Fields("PmtMethod").Value = 9
            pbsset.Fields("Profit").Value = CreditAmount - Val(pbsset.Fields("GST").Value & "")
            pbsset.Fields("Paid").Value = ApplyAmount
            pbsset.Fields("TaxB").Value = 0
            pbsset.Fields("TaxC").Value = 0
            pbsset.Fields("TaxD").Value = 0
            pbsset.Fields("TaxE").Value = 0
            If CustSet.Fields("GSTExempt").Value = False Then pbsset.Fields("TaxF").Value = 0
            pbsset.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then pbsset.Fields("UserID").Value = Left(PBSUser, pbsset.Fields("UserID").Size)
            pbsset.Fields("Enteredfrom").Value = "CR"
            pbsset.Fields("Source").Value = "v12"
            If CsgnIE > "" Then pbsset.Fields("Area").Value = CsgnIE
            pbsset.Fields("BatchNo").Value = recBatchNo 'Used to link back to InvPmt
            If (Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False) Then pbsset.Fields("GLStatus").Value = "PBS" ' PBS 62188 Hide G/L update
            If AddNewRec(InvPmtSet) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
            InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            ' ApplyDate is the credit note's own due date, which is DueDateDT.
            Dim DueDate As Date = pbsset.Fields("DueDate").Value
            InvPmtSet.Fields("ApplyDate").Value = DueDate.ToString("dd/MMM/yyyy")
            InvPmtSet.Fields("CustSupp").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
            InvPmtSet.Fields("Reference").Value = "CR" & Trim(PBS.getO(pbsO, 1, "Reference"))
            Dim tGST As Double
            If Val(pbsset.Fields("Total").Value & "") <> 0 Then
                tGST = (Val(pbsset.Fields("GST").Value & "") * ApplyAmount) / Val(pbsset.Fields("Total").Value & "")
            Else
                tGST = 0
            End If
            InvPmtSet.Fields("Amount").Value = ApplyAmount
            If Trim(pbsset.Fields("InvNo").Value & "") > "" Then InvPmtSet.Fields("Invno").Value = Trim(pbsset.Fields("InvNo").Value & "")
            InvPmtSet.Fields("GST").Value = tGST
            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then InvPmtSet.Fields("ChequeNo").Value = Trim(PBS.getO(pbsO, 1, "Reference"))
            InvPmtSet.Fields("Batch").Value = recBatchNo 'Used to link back to Pbstrans
            If Trim(PBS.getO(pbsO, 1, "BankAccount")) > "" Then InvPmtSet.Fields("GLCode").Value = Trim(PBS.getO(pbsO, 1, "BankAccount"))
            If UpdateRec(InvPmtSet) = False Then Throw New System.Exception("ErrorUpdate " & PBS.errorMessage)
            If UpdateRec(pbsset) = False Then Throw New System.Exception("Error Update Pbstrans Creating Credit Note " & PBS.errorMessage)
            If AddNewRec(StkSet) = False Then Throw New System.Exception("Error Addnew Stktrans Creating Credit Note " & PBS.errorMessage)
            StkSet.Fields("Duedate").Value = DueDateDT
            StkSet.Fields("Reference").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
            StkSet.Fields("ID").Value = "IE" & Trim(InvNumber)
            StkSet.Fields("InvNo").Value = Trim(InvNumber)
            StkSet.Fields("TrnType").Value = "IE"
            StkSet.Fields("FromArea").Value = CsgnIE
            StkSet.Fields("EnteredFrom").Value = "CR"
            StkSet.Fields("Source").Value = "v12"
            StkSet.Fields("Supp").Value = 1
            ' This uses the header Discount, not CreditAmount: -D*100/(100+rate), so D 11.50 at
            ' rate 15 gives -10.00.
            StkSet.Fields("Price").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((PrimaryGSTRate + 100) / PrimaryGSTRate)
            StkSet.Fields("Nett").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((PrimaryGSTRate + 100) / PrimaryGSTRate)
            StkSet.Fields("Desc").Value = "Discount Allowed"
            If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)
            If UpdateRec(StkSet) = False Then Throw New System.Exception("Error Stktrans Creating Credit Note" & PBS.errorMessage)
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Records an unapplied prepayment as a JN row with zero totals, Paid equal to ApplyAmount and
    ''' Unpaid equal to its negative; for example, 20 gives Paid 20 and Unpaid -20. Its id is
    ''' appended to _TransactionID with "*", so PostCashOpen skips it for GL posting.
    ''' </summary>
    Public Function createPrePayJnl(ByVal ApplyAmount As Double) As Boolean
        Dim JrnlNumber As Double
        'See if a reduce credit note should be generated. If so, then create it, setup the appropriate 
        ' accounting columns taking the cash figures off accounts receivable and adding to discount allowed
        Try
            ' The journal counter in Info is raised inside the outer transaction, so a later
            ' failure rolls it back too.
            If EditRec(Infoset) = False Then Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
            Infoset.Fields("JrnlNo").Value = Val(Infoset.Fields("JrnlNo").Value & "") + 1
            JrnlNumber = Val(Infoset.Fields("JrnlNo").Value & "")
            If UpdateRec(Infoset) = False Then Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
            If AddNewRec(pbsset) = False Then Throw New System.Exception("Error Addnew Pbstrans Creating Prepayment " & PBS.errorMessage)
            pbsset.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), pbsset.Fields("CustCode").Size)
            If Trim(PBS.getO(pbsO, 1, "CustCode")) > "" Then pbsset.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), pbsset.Fields("BillTo").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then pbsset.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), pbsset.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then pbsset.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), pbsset.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then pbsset.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), pbsset.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then pbsset.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), pbsset.Fields("Address3").Size)
            ' The journal id reuses the receipt batch number, so "JN1234" pairs with "CR1234";
            ' checkUIDS relies on this "JN" form when it falls back on an id.
            pbsset.Fields("ID").Value = "JN" & Trim(Str(recBatchNo))
            PostingID = PostingID & "~" & pbsset.Fields("Id").Value
            _TransactionID = _TransactionID & "~" & pbsset.Fields("Id").Value & "*"
            pbsset.Fields("InvNo").Value = recBatchNo
            pbsset.Fields("Reference").Value = "Prepay"
            pbsset.Fields("JrnlNo").Value = JrnlNumber
            pbsset.Fields("TrnType").Value = "JN"
            pbsset.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            ' Unlike the credit note, the journal is due on the posting date, which places it in
            ' the current month bucket of the aging above.
            pbsset.Fields("DueDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            pbsset.Fields("Area").Value = CsgnIE
            pbsset.Fields("GST").Value = 0
            pbsset.Fields("SalesTax").Value = 0
            pbsset.Fields("Parts").Value = 0
            pbsset.Fields("Labour").Value = 0
            pbsset.Fields("SubTotal").Value = 0
            pbsset.Fields("Total").Value = 0
            pbsset.Fields("Unpaid").Value = ApplyAmount * -1
            pbsset.Fields("Paid").Value = ApplyAmount
            pbsset.Fields("TaxB").Value = 0
            pbsset.Fields("TaxC").Value = 0
            pbsset.Fields("TaxD").Value = 0
            pbsset.Fields("TaxE").Value = 0
            pbsset.Fields("TaxF").Value = 0
            pbsset.Fields("TaxG").Value = 0
            pbsset.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then pbsset.Fields("UserID").Value = Left(PBSUser, pbsset.Fields("UserID").Size)
            pbsset.Fields("Enteredfrom").Value = "CR"
            pbsset.Fields("Source").Value = "v12"
            pbsset.Fields("BatchNo").Value = recBatchNo 'Used to link back to InvPmt
            If (Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False) Then
            End If
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then pbsset.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), pbsset.Fields("SalesMan").Size)
            If UpdateRec(pbsset) = False Then Throw New System.Exception("Error Update Pbstrans Creating Prepayment " & PBS.errorMessage)
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the next receipt batch number and also leaves it in recBatchNo. When consignment
    ''' numbering is on and CsgnIE names an existing area, the area's Batchno is used if positive,
    ''' otherwise Info.RecBatchno. An unknown area yields 0. Otherwise Info.RecBatchno plus one is
    ''' used, so 500 gives 501. Passing -1 saves the new value; anything else only reads it.
    ''' </summary>
    Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        '--------------------------------------------------------------------------------------
        'Contingency - if the counter numbers are screwed up
        '--------------------------------------------------------------------------------------
        recBatchNo = 0
        ' CsgnIE must already be set from the header, which PostCashOpen does before calling
        ' CashOpenUpdate.
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnIE)
            If Not csgnareaset.NoMatch Then
                If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                Else
                    recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                End If
                If UpdateCounter = -1 Then
                    If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then
                        EditRec(csgnareaset)
                        ' The value is read again after EditRec so the increment is based on the
                        ' record as locked for editing.
                        recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                        csgnareaset.Fields("Batchno").Value = recBatchNo
                        UpdateRec(csgnareaset)
                    Else
                        ' attempt to merge new csgnarea into consignment system
                        If EditRec(Infoset) = False Then Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
                        recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                        Infoset.Fields("Recbatchno").Value = recBatchNo
                        If UpdateRec(Infoset) = False Then Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
                    End If
                End If
            Else
                recBatchNo = 0
            End If
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
            End If
        End If
        Return CLng(recBatchNo)
    End Function
    ''' <summary>
    ''' Returns the BusInfo prefix followed by the next number in the series chosen by QOI: "I" for
    ''' invoices, "C" for credits, "X" for transfers; any other letter gives 0. With -1 the counter
    ''' is saved, so prefix "A" and CreditNo 77 give "A78". The consignment branch also stamps the
    ''' area's Batchno with the current recBatchNo.
    ''' </summary>
    Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        Dim InvoiceNo As Double
        If CsgnIE > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            If (QOI) = "X" Then
                csgnareaset.Seek("=", CsgnIE)
            Else
                csgnareaset.Seek("=", CsgnIE)
            End If
            If Not csgnareaset.NoMatch Then
                If UpdateCounter = -1 Then
                    EditRec(csgnareaset)
                    If (QOI) = "I" Then
                        csgnareaset.Fields("InvoiceNo").Value = Val(csgnareaset.Fields("InvoiceNo").Value & "") + 1
                        InvoiceNo = Val(csgnareaset.Fields("InvoiceNo").Value & "")
                    End If
                    If (QOI) = "C" Then
                        csgnareaset.Fields("CreditNo").Value = Val(csgnareaset.Fields("CreditNo").Value & "") + 1
                        InvoiceNo = Val(csgnareaset.Fields("CreditNo").Value & "")
                    End If
                    If (QOI) = "X" Then
                        csgnareaset.Fields("TransferNo").Value = Val(csgnareaset.Fields("TransferNo").Value & "") + 1
                        InvoiceNo = Val(csgnareaset.Fields("TransferNo").Value & "")
                    End If
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)
                Else
                    If (QOI) = "I" Then
                        InvoiceNo = Val(csgnareaset.Fields("InvoiceNo").Value & "") + 1
                    End If
                    If (QOI) = "C" Then
                        InvoiceNo = Val(csgnareaset.Fields("CreditNo").Value & "") + 1
                    End If
                    If (QOI) = "X" Then
                        InvoiceNo = Val(csgnareaset.Fields("TransferNo").Value & "") + 1
                    End If
                End If
            Else
                ' An unknown consignment area yields number 0, so the result is the prefix
                ' followed by "0".
                InvoiceNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
                If (QOI) = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    InvoiceNo = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If (QOI) = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    InvoiceNo = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If (QOI) = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    InvoiceNo = Val(Infoset.Fields("TransferNo").Value & "")
                End If
                If UpdateRec(Infoset) = False Then Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
            Else
                If (QOI) = "I" Then
                    InvoiceNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                End If
                If (QOI) = "C" Then
                    InvoiceNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                End If
                If (QOI) = "X" Then
                    InvoiceNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
                End If
            End If
        End If
        NextNumberSeriesDAO = Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(InvoiceNo))
    End Function
    ''' <summary>
    ''' Returns the PBSInfo rate for tax codes "A" to "H"; any other code gives 0. The Single is
    ''' converted to text by the String return type.
    ''' </summary>
    Function TaxpcDAO(ByVal Cde As String) As String
        Dim Rate As Single = 0
        '------------------------------------------------------------------------------------
        'This returns the tax percentage for the various SPR rates
        '------------------------------------------------------------------------------------
        If Cde = "A" Then
            Rate = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        End If
        If Cde = "B" Then
            Rate = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        End If
        If Cde = "C" Then
            Rate = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        End If
        If Cde = "D" Then
            Rate = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        End If
        If Cde = "E" Then
            Rate = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        End If
        If Cde = "F" Then
            Rate = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        End If
        If Cde = "G" Then
            Rate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        End If
        If Cde = "H" Then
            Rate = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        End If
        Return Rate
    End Function
    '----------------------------------------------------------
    'Record Handling Functions
    '----------------------------------------------------------
    Private Function UpdateRec(ByRef tbl As DAO.Recordset)
        ' Tries Update up to five times (Retry 0 to 4), pausing with Delay and DBEngine.Idle after
        ' each of the first four failures. After the fifth failure it returns False with the
        ' message in PBS.errorMessage, which is cleared on entry so callers see only this call's
        ' error.
        Dim Retry As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Update()
                Return True
            Catch ex As Exception
                If Retry > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            Retry += 1
        Loop
    End Function
    Private Function AddNewRec(ByRef tbl As DAO.Recordset)
        ' Same retry pattern as UpdateRec, for AddNew: five attempts, then False with the message
        ' in PBS.errorMessage.
        Dim Retry As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If Retry > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            Retry += 1
        Loop
    End Function
    Private Function EditRec(ByRef tbl As DAO.Recordset)
        ' Same retry pattern for Edit; a row locked by another user gets five attempts before the
        ' caller throws.
        Dim Retry As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If Retry > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            Retry += 1
        Loop
    End Function
    Private Function DeleteRec(ByRef tbl As DAO.Recordset)
        ' Same retry pattern for Delete: five attempts, then False with the message in
        ' PBS.errorMessage.
        Dim Retry As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If Retry > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            Retry += 1
        Loop
    End Function
    Private Sub Delay()
        ' wait(1) gives a pause of about 1.1 seconds between retries.
        wait(1)
        Dim ttime As Integer = Now.TimeOfDay.TotalSeconds
        Do While ttime = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub
    Private Sub wait(ByVal seconds As Integer)
        Dim iFor As Integer
        ' The loop runs from 0 to seconds*10 inclusive, so wait(1) makes 11 sleeps of 100 ms.
        For iFor = 0 To seconds * 10
            Threading.Thread.Sleep(1000 / 10)
        Next iFor
    End Sub
    '----------------------------------------
    'Close recordset
    '----------------------------------------
    Private Function closeRS(ByVal rs As DAO.Recordset) As Boolean
        ' Any error, including a recordset that is Nothing because opening failed, is ignored and
        ' True is returned, so CloseRecordsets always continues to the next close.
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Function closeDB(ByVal db As DAO.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
End Class
