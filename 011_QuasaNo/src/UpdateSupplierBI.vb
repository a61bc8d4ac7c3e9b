' Posts a batch of supplier invoices from an encoded transaction string into DAO (Access)
' databases, ages each amount into the supplier's balance buckets, and then optionally hands the
' result to a general-ledger post. The caller sets dbLocation and dxTransaction, optionally
' PostingUID, then calls ProcessTransaction. ProcessTransaction decodes the string into the header
' rows (pbsO) and line rows (stkO) and calls UpdateSupplierBIDAO. That method opens every
' recordset, runs SupplierBIUpdate inside one DBEngine transaction, stamps the posting UID and
' commits. All methods share the class-level recordsets, the batch number and errorMessage, so
' OpenRecordsets must run before any of them. Progress and failures are reported only through
' Status, where a leading "!" marks an error.
Imports System.IO

Friend Class UpdateSupplierBI
    ''' <summary>
    ''' Raised from the Status setter before the new value is stored, so a handler that reads Status
    ''' still sees the previous text.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' A single engine instance for the object; SetOption, BeginTrans, CommitTrans, Rollback and
    ''' Idle all go through it, so the transaction covers both opened databases.
    ''' </summary>
    Dim DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine   '3.6

    Private _dbLocation As String
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property

    Private _dxTransaction As String
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property

    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event fires only on a change; setting the same message twice in a row raises it
            ' once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Private _TransactionID As String
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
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
    ''' Decoded rows of the transaction; header values are always read from row 1 of pbsO, and the
    ''' line loop walks stkO from index 1.
    ''' </summary>
    Private pbsO() As String
    Private stkO() As String
    ''' <summary>
    ''' Kept at class level, so a line that has neither Date nor DueDate reuses the due date of the
    ''' previous line.
    ''' </summary>
    Private DueDateDT As Date
    Private PbsDateDT As Date
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private PrimaryGSTRate As Single
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False
    Private Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Private Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Private Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private InvPmtSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private SuppSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CashSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private PbsSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private SGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private GLInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private csgnareaset As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' -1 only while a DBEngine transaction is open; the error handler uses it to decide whether
    ''' Rollback is valid.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnGI As String
    Private CsgnList As String
    Private PBSUser As String
    Private CsgnYN As Boolean
    Private recBatchNo As Double
    Private InvoiceNo As Double
    Private PostingID As String
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets; it selects whether PbsTrans and Stktrans are opened
    ''' from PBO.Mdb or PBS.Mdb.
    ''' </summary>
    Private Activated999 As Boolean = False
    Private trn999DB As String = ""  'Which db does the Default Transfer entries live in
    Public Sub New()
        ' The engine options are tuned only when DBVersion12.ini exists beside the executable and
        ' DBNoSettings.ini does not.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then SetACERegistryOverrideOptions()
    End Sub
    Private Sub SetACERegistryOverrideOptions()
        ' The local integers are DAO SetOption identifiers; only ImplicitCommitSync, MaxBufferSize
        ' and MaxLocksPerFile are applied below, the rest are declared only.
        Try
            Dim ExclusiveAsyncDelay As Integer = 60
            Dim SharedAsyncDelay As Integer = 61
            Dim FlushTransactionTimeout As Integer = 66
            Dim UserCommitSync As Integer = 58
            Dim ImplicitCommitSync As Integer = 59
            Dim LockRetry As Integer = 57
            Dim PageTimeout As Integer = 6
            Dim MaxLocksPerFile As Integer = 62
            Dim LockDelay As Integer = 63
            Dim RecycleLVs As Integer = 65
            Dim MaxBufferSize As Integer = 8
            ' Defaults used when DBSettings.ini is absent or lacks a key: buffer 4096, implicit
            ' commit sync "yes", and no lock override.
            Dim DBBuffer As String = "4096"
            Dim DBLocks As String = ""
            Dim DBCommit As String = "yes"
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim linein As String = ""
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As New StreamReader(fs)
                        ' Only the first line of DBSettings.ini is read; it holds comma-separated
                        ' key:value pairs, e.g. "dbmaxbuffersize:8192,dbmaxlocksperfile:20000".
                        linein = sr.ReadLine()
                        sr.Close()
                    End Using
                End Using
                If linein > "" Then
                    Dim ln As Integer = 0
                    Dim Values() As String = linein.Split(",")
                    For ln = 0 To Values.Length - 1
                        ' Pairs without a colon are ignored; keys are only lowercased, not
                        ' trimmed, so a space before a key stops it matching, while values are
                        ' trimmed.
                        If Values(ln).Split(":").Length >= 2 Then
                            If LCase(Values(ln).Split(":")(0)) = "dbmaxbuffersize" Then DBBuffer = Trim(Values(ln).Split(":")(1))
                            If LCase(Values(ln).Split(":")(0)) = "dbmaxlocksperfile" Then DBLocks = Trim(Values(ln).Split(":")(1))
                            If LCase(Values(ln).Split(":")(0)) = "dbimplicitcommitsync" Then DBCommit = Trim(Values(ln).Split(":")(1))
                        End If
                    Next
                End If
            End If
            ' Only the exact lowercase strings "yes" or "no" are passed; any other value leaves
            ' the engine default in place.
            If DBCommit = "yes" Or DBCommit = "no" Then DBEngine.SetOption(ImplicitCommitSync, DBCommit)
            If DBBuffer > "" Then DBEngine.SetOption(MaxBufferSize, Val(DBBuffer))
            ' The lock limit is applied only above 9500; a smaller or non-numeric value (Val gives
            ' 0) leaves the engine setting alone.
            If Val(DBLocks) > 9500 Then DBEngine.SetOption(MaxLocksPerFile, Val(DBLocks))
        Catch ex As Exception
            ' Option failures are logged and swallowed, so construction never fails because of the
            ' settings file.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub
    Public Sub ProcessTransaction()
        ' The current directory is saved so it can be restored on both the success path and the
        ' error path.
        Dim curpath As String = FileSystem.CurDir()
        Try
            Dim pstr As String = _dxTransaction
            FileSystem.ChDir(dbLocation)
            ' ChDir on another drive only sets that drive's directory, so ChDrive is needed to
            ' make dbLocation the active folder when it starts with a drive letter.
            If Mid(dbLocation, 2, 1) = ":" Then FileSystem.ChDrive(Mid(dbLocation, 1, 1))
            If pstr > "" Then
                ' Decoding: "^" stands for "&", and the three "~" pairs become the table, column
                ' and row separators, in this order, before splitting.
                pstr = pstr.Replace("^", "&")
                pstr = pstr.Replace("~~", splitTables)
                pstr = pstr.Replace("~_", splitColumns)
                pstr = pstr.Replace("~|", splitRows)
                ' Table 0 holds the header rows and table 1 the invoice lines; a string with no
                ' table separator makes tableSplit(1) throw, which ends in the catch with a "!"
                ' status.
                Dim tableSplit() As String = pstr.Split(splitTables)
                pbsO = tableSplit(0).Split(splitRows)
                stkO = tableSplit(1).Split(splitRows)
                UpdateSupplierBIDAO()
            Else
                Status = "Empty dxTransaction ..."
            End If
            If Mid(curpath, 2, 1) = ":" Then FileSystem.ChDrive(Mid(curpath, 1, 1))
            FileSystem.ChDir(curpath)
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
            Try
                If Mid(curpath, 2, 1) = ":" Then FileSystem.ChDrive(Mid(curpath, 1, 1))
                FileSystem.ChDir(curpath)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Runs the whole posting: loads settings, checks the date, updates inside one transaction,
    ''' commits, then decides on GL posting from GLInfo.
    ''' </summary>
    Private Sub UpdateSupplierBIDAO()
        Try
            ' Reset before anything can throw, so an error raised by OpenRecordsets or the date
            ' check does not call Rollback with no transaction open.
            DBBeginTrans = 0
            OpenRecordsets()
            CsgnGI = getO(pbsO, 1, "CsgnGI")
            PBSUser = getO(pbsO, 1, "PbsUser")
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Infoset.Fields("PbsDate").Value
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            PbsDateDT = Infoset.Fields("PbsDate").Value
            ' The date check runs only for a new posting (PostingUID 0) and only when the header
            ' date parses; a repost with a given UID skips it.
            If _PostingUID = 0 And IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                Dim MenuDate As Date = CDate(getO(pbsO, 1, "PbsDate"))
                If PbsDateDT <> MenuDate Then Throw New Exception("Server Date: " & PbsDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & MenuDate.ToString("dd/MMM/yyyy"))
            End If
            DBEngine.BeginTrans()
            ' Set right after BeginTrans so every later failure up to the commit is rolled back in
            ' the catch.
            DBBeginTrans = -1
            Status = "Updating Payment..."
            ' All supplier, history, transaction and payment rows are written here; a False return
            ' aborts and rolls back the whole batch.
            If Not SupplierBIUpdate() Then
                Throw New Exception("Error-Supplier Batch Invoice Update " & errorMessage)
            End If
            If EditRec(Businfoset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
            ' A fresh posting takes the next LastPostingUID (17 becomes 18) and keeps it in
            ' PostingUID. A repost writes a higher given UID back as the last one.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If

            If UpdateRec(Businfoset) = False Then Throw New Exception("ErrorUpdate " & errorMessage)

            Status = "Finalising Update ..."
            ' Cleared before CommitTrans so a failure during or after the commit does not attempt
            ' a Rollback of a finished transaction.
            DBBeginTrans = 0
            DBEngine.CommitTrans()

            'now go and check if we are doing GL or not

            Dim GLY As Boolean = False

            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
            'see if we need to process Account Payable posting
            rs = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                GLY = rs.Fields("GLDirectUpdate").Value
            End If
            rs.Close()

            ' The recordsets and both databases are closed before the GL post runs, and the GL
            ' object is given only the folder and the transaction ID.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)

            If GLY = True Then
                Dim GL As New UpdateGL
                GL.dbLocation = dbLocation
                Dim GLMess As String = GL.GLPost(dbLocation, _TransactionID, 0, False)
                ' A GL message starting with "!" is appended to the status, so the status reads
                ' "Completed:" followed by that message.
                If Mid(GLMess, 1, 1) = "!" Then
                    Status = "Completed:" & GLMess
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            ' Closing runs even after a rollback, and the status keeps the "!" prefix that callers
            ' use to detect failure.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Opens both databases with the shared password and every recordset the update uses; the Index
    ''' assignments below are required before any Seek on those sets.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        ' This BusInfo flag routes the transaction tables: True uses PBO.Mdb, False uses PBS.Mdb.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = True Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If
        If Activated999 = False Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            CashSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            CashSet = Pbodb.OpenRecordset("Stktrans")
        End If
        SuppSet = Pbsdb.OpenRecordset("Supplier")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SGrphSet = Pbsdb.OpenRecordset("SuppGrph")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        ' Seek order depends on these indexes: CsgnArea by area, Stktrans by UID, PbsTrans by ID,
        ' Supplier and SuppGrph by supplier code (SuppGrph also by year and month), InvPmt by
        ' reference.
        csgnareaset.Index = "Area"
        CashSet.Index = "UID"
        PbsSet.Index = "ID"
        SuppSet.Index = "SuppCode"
        InvPmtSet.Index = "Reference"
        SGrphSet.Index = "SuppCode"
        ' Info, PBSInfo and BusInfo are read as single settings rows, so each is positioned on its
        ' first record.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub
    ''' <summary>
    ''' Closes in a fixed order; if any close throws, the rest are skipped, but both databases are
    ''' still closed through closeDB, which ignores its own errors.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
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
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Posts each non-empty line of stkO and returns False with errorMessage set on the first
    ''' failure, leaving the rollback to the caller.
    ''' </summary>
    Private Function SupplierBIUpdate() As Boolean 'SuppCode()
        Try
            Dim Term As String
            Dim SuppCode As String = Trim(getO(pbsO, 1, "SuppCode"))
            Dim BillTo As String
            ' A blank BillTo falls back to the supplier code, so the same supplier then receives
            ' both the purchase totals and the aged balance.
            If Trim(getO(pbsO, 1, "BillTo")) > "" Then
                BillTo = Trim(getO(pbsO, 1, "BillTo"))
            Else
                BillTo = Trim(getO(pbsO, 1, "SuppCode"))
            End If
            ' One batch number is taken per call (-1 equals True in the comparison, so the counter
            ' is advanced and saved); every line shares it and the "GI" ID built from it.
            recBatchNo = NextBatchNo(-1)
            PbsDateDT = Infoset.Fields("PBSDate").Value
            Dim value As Double
            Dim gst As Double
            Dim netValue As Double
            Dim dueMth As Double
            Dim sysMth As Double
            For cnt = 1 To stkO.Length - 1
                ' A line is skipped only when its amount is zero and its invoice number is blank;
                ' a zero-amount line with an invoice number is still posted.
                If Val(getO(stkO, cnt, "Amount")) <> 0 Or Trim(getO(stkO, cnt, "InvNo")) > "" Then
                    If Val(getO(stkO, cnt, "UID")) = 0 Then
                        If AddNewRec(CashSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    Else
                        ' A non-zero UID must exist in Stktrans, otherwise the whole batch fails
                        ' with "Not Found".
                        CashSet.Seek("=", Val(getO(stkO, cnt, "UID")))
                        If CashSet.NoMatch Then Throw New Exception("UID - " & Trim(getO(stkO, cnt, "UID")) & " Not Found.")
                    End If
                    SuppSet.Seek("=", SuppCode)
                    If SuppSet.NoMatch = True Then Throw New Exception("Supplier - " & SuppCode & " Not Found.")
                    ' DueDate wins over Date when both are given.
                    If getO(stkO, cnt, "Date") > "" Then DueDateDT = getO(stkO, cnt, "Date")
                    If getO(stkO, cnt, "DueDate") > "" Then DueDateDT = getO(stkO, cnt, "DueDate")
                    value = Val(getO(stkO, cnt, "Amount"))
                    gst = Rounding(Val(getO(stkO, cnt, "GST")), 0.01)
                    ' Amount includes tax: Amount 110 with GST 10 gives netValue 100; supplier
                    ' purchase totals and history use 100, while the aged balance and Total use
                    ' 110.
                    netValue = value - gst
                    ' Months are counted as year*12+month, so the gap works across year ends;
                    ' sysMth is the due month and dueMth the processing-date month.
                    sysMth = (Year(DueDateDT) * 12) + Month(DueDateDT)
                    dueMth = (Year(PbsDateDT) * 12) + Month(PbsDateDT)
                    Term = "F"
                    ' Ageing by month gap: equal is C, one month earlier is T, two is S, three or
                    ' more is N, and four or more overrides to O; a due month after the processing
                    ' month stays F.
                    If sysMth = dueMth Then Term = "C"
                    If sysMth = dueMth - 1 Then Term = "T"
                    If sysMth = dueMth - 2 Then Term = "S"
                    If sysMth <= dueMth - 3 Then Term = "N"
                    If sysMth <= dueMth - 4 Then Term = "O"
                    If EditRec(SuppSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    ' Month-to-date purchases grow only for the current month; year-to-date grows
                    ' for every term except a future one.
                    If Term = "C" Then SuppSet.Fields("PurValMtd").Value = Val(SuppSet.Fields("PurValMtd").Value & "") + netValue
                    If Not Term = "F" Then SuppSet.Fields("PurValYtd").Value = Val(SuppSet.Fields("PurValYtd").Value & "") + netValue
                    If UpdateRec(SuppSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    'now the billto supp
                    SuppSet.Seek("=", BillTo)
                    If SuppSet.NoMatch = True Then Throw New Exception("BillTo - " & BillTo & " Not Found.")
                    If EditRec(SuppSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    ' The O term matches no bucket line, so amounts four or more months old reach
                    ' only Total.
                    If Term = "C" Then SuppSet.Fields("Current").Value = Val(SuppSet.Fields("Current").Value & "") + value
                    If Term = "T" Then SuppSet.Fields("ThirtyDays").Value = Val(SuppSet.Fields("ThirtyDays").Value & "") + value
                    If Term = "S" Then SuppSet.Fields("SixtyDays").Value = Val(SuppSet.Fields("SixtyDays").Value & "") + value
                    If Term = "N" Then SuppSet.Fields("NinetyDays").Value = Val(SuppSet.Fields("NinetyDays").Value & "") + value
                    If Term = "F" Then SuppSet.Fields("Future").Value = Val(SuppSet.Fields("Future").Value & "") + value
                    If Not Term = "F" Then SuppSet.Fields("Total").Value = Val(SuppSet.Fields("Total").Value & "") + value
                    ' GL ageing uses the GL date instead and has no O term, so anything three or
                    ' more months old goes to GL90Days; this is skipped when GLDate is not a valid
                    ' date.
                    If IsDate(GLInfoSet.Fields("GLDate").Value) Then
                        Dim GLDate As Date = GLInfoSet.Fields("GLDate").Value
                        sysMth = (Year(DueDateDT) * 12) + Month(DueDateDT)
                        dueMth = (Year(GLDate) * 12) + Month(GLDate)
                        Term = "F"
                        If sysMth = dueMth Then Term = "C"
                        If sysMth = dueMth - 1 Then Term = "T"
                        If sysMth = dueMth - 2 Then Term = "S"
                        If sysMth <= dueMth - 3 Then Term = "N"
                        If Term = "C" Then SuppSet.Fields("GLCurrent").Value = Val(SuppSet.Fields("GLCurrent").Value & "") + value
                        If Term = "T" Then SuppSet.Fields("GL30Days").Value = Val(SuppSet.Fields("GL30Days").Value & "") + value
                        If Term = "S" Then SuppSet.Fields("GL60Days").Value = Val(SuppSet.Fields("GL60Days").Value & "") + value
                        If Term = "N" Then SuppSet.Fields("GL90Days").Value = Val(SuppSet.Fields("GL90Days").Value & "") + value
                        If Term = "F" Then SuppSet.Fields("GLInvFuture").Value = Val(SuppSet.Fields("GLInvFuture").Value & "") + value
                        If Not Term = "F" Then SuppSet.Fields("GLTotal").Value = Val(SuppSet.Fields("GLTotal").Value & "") + value
                    End If
                    If UpdateRec(SuppSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    Yr = Year(DueDateDT)
                    Mth = Month(DueDateDT)
                    ' Monthly purchase history is keyed by supplier, due year and due month; a
                    ' missing row is created with its key fields before the net value is added.
                    SGrphSet.Seek("=", SuppCode, Yr, Mth)
                    If SGrphSet.NoMatch = False Then
                        If EditRec(SGrphSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    Else
                        If AddNewRec(SGrphSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                        SGrphSet.Fields("SuppCode").Value = SuppCode
                        SGrphSet.Fields("Year").Value = Yr
                        SGrphSet.Fields("Month").Value = Mth
                    End If
                    SGrphSet.Fields("PurchVal").Value = Val(SGrphSet.Fields("PurchVal").Value & "") + netValue
                    If UpdateRec(SGrphSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    If AddNewRec(PbsSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    PbsSet.Fields("SuppCode").Value = SuppCode
                    PbsSet.Fields("Billto").Value = BillTo
                    ' Text fields are cut to the column size with Left so a long value cannot make
                    ' the Update fail; blank header values leave the field unset.
                    If Trim(getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
                    If Trim(getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
                    If Trim(getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
                    If Trim(getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
                    ' A new invoice starts fully unpaid: UnPaid equals Total and Paid is 0.
                    PbsSet.Fields("Total").Value = value
                    PbsSet.Fields("UnPaid").Value = value
                    PbsSet.Fields("GST").Value = gst
                    PbsSet.Fields("SubTotal").Value = value - gst
                    PbsSet.Fields("Paid").Value = 0
                    PbsSet.Fields("Freight").Value = 0
                    If Trim(getO(stkO, cnt, "Details")) > "" Then PbsSet.Fields("Message").Value = Left(Trim(getO(stkO, cnt, "Details")), PbsSet.Fields("Message").Size) '*v12
                    If Trim(getO(stkO, cnt, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Left(Trim(getO(stkO, cnt, "GLCode")), PbsSet.Fields("GLCode").Size) '*VL3.5
                    If Trim(getO(stkO, cnt, "InvNo")) > "" Then PbsSet.Fields("InvNo").Value = Left(Trim(getO(stkO, cnt, "InvNo")), PbsSet.Fields("InvNo").Size) '*VL3.5
                    ' DueDate and Date are written as "dd/MMM/yyyy" text, not as date values.
                    PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy") '*VL3.5 - changed "DueDate" to "DueDateDt"
                    PbsSet.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                    PbsSet.Fields("Pbstime").Value = Now() '*VL3.5 "PbsDateDt.TimeOfDay" to "Now()"

                    PbsSet.Fields("ID").Value = "GI" & Trim(recBatchNo)
                    PostingID = PbsSet.Fields("Id").Value
                    ' TransactionID ends as the batch ID; all lines share it, and it is what the
                    ' GL post receives.
                    _TransactionID = PbsSet.Fields("Id").Value
                    PbsSet.Fields("TrnType").Value = "GI"
                    PbsSet.Fields("BatchNo").Value = recBatchNo
                    PbsSet.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
                    PbsSet.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
                    If CsgnGI > "" Then PbsSet.Fields("Area").Value = CsgnGI
                    If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size) '*VL3.5
                    PbsSet.Fields("Enteredfrom").Value = "BCI" '*VL3.5
                    PbsSet.Fields("Source").Value = "v12"
                    ' GLStatus is stamped "PBS" only when the GLYN flag in Info is True.
                    If Infoset.Fields("GLYN").Value = True Then PbsSet.Fields("GLStatus").Value = "PBS"
                    If UpdateRec(PbsSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    If AddNewRec(InvPmtSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                    InvPmtSet.Fields("TrnDate").Value = DueDateDT
                    InvPmtSet.Fields("ApplyDate").Value = DueDateDT
                    ' The payment reference is "BI" + BillTo + "-" + invoice number, e.g.
                    ' "BIABC-1001"; a blank invoice number leaves a trailing dash.
                    InvPmtSet.Fields("Reference").Value = "BI" & Trim(BillTo) & "-" & Trim(getO(stkO, cnt, "InvNo"))
                    InvPmtSet.Fields("Amount").Value = value
                    If Trim(getO(stkO, cnt, "InvNo")) > "" Then InvPmtSet.Fields("Invno").Value = Trim(getO(stkO, cnt, "InvNo"))
                    InvPmtSet.Fields("GST").Value = gst '*v12
                    InvPmtSet.Fields("Batch").Value = recBatchNo '*v12
                    If Trim(getO(stkO, cnt, "GLCode")) > "" Then InvPmtSet.Fields("GLCode").Value = Trim(getO(stkO, cnt, "GLCode")) '*v12
                    If UpdateRec(InvPmtSet) = False Then Throw New Exception("ErrorUpdate " & errorMessage)
                End If
            Next
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the next batch number, using a per-area counter when the header area is set and
    ''' BusInfo enables area invoice numbers; the counter is written back only when UpdateCounter
    ''' equals True (-1).
    ''' </summary>
    Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        recBatchNo = 0
        If CsgnGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            'add area
            csgnareaset.Seek("=", CsgnGI)
            ' An area whose counter is zero or empty falls back to the Info counter, e.g. area
            ' Batchno 41 gives 42, but 0 gives Info RecBatchno + 1.
            If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
            Else
                recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
            End If
            If UpdateCounter = True Then
                If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then
                    If EditRec(csgnareaset) = False Then Throw New Exception("Error EditRec CsgnArea - " & errorMessage)
                    ' The value is re-read after Edit so the number stored and returned is based
                    ' on the record as locked for the edit.
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    If UpdateRec(csgnareaset) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & errorMessage)
                Else
                    If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                    recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                    Infoset.Fields("Recbatchno").Value = recBatchNo
                    If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                End If
            End If
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = True Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
            End If
        End If
        Return recBatchNo
    End Function
    ''' <summary>
    ''' Maps a tax code A to H to its rate field in PBSInfo; any other code gives 0, and the Single
    ''' result is returned converted to a string.
    ''' </summary>
    Function Taxpc(ByVal Cde As String) As String
        Dim Rte As Single = 0.0
        If Cde = "A" Then Rte = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then Rte = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then Rte = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then Rte = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then Rte = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then Rte = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then Rte = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then Rte = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        Return Rte
    End Function
    ''' <summary>
    ''' Saves the pending edit with a regular, non-forced update, retrying on lock errors: attempts
    ''' at trycount 0 to 3 wait and retry, the fifth failure sets errorMessage and returns False.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim trycount As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Update(1, False)
                Return True
            Catch ex As Exception
                If trycount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            trycount = trycount + 1
        End While
    End Function
    ''' <summary>
    ''' Same five-attempt retry as UpdateRec, applied to starting a new record.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim trycount As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If trycount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            trycount = trycount + 1
        End While
    End Function
    ''' <summary>
    ''' Same five-attempt retry, applied to locking the current record for edit.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim trycount As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If trycount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            trycount = trycount + 1
        End While
    End Function
    ''' <summary>
    ''' Same five-attempt retry, applied to deleting the current record.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim trycount As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If trycount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            trycount = trycount + 1
        End While
    End Function
    ''' <summary>
    ''' Pauses about 1.1 seconds through wait, then spins on the clock before the caller calls
    ''' DBEngine.Idle and retries.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim lasttime As Integer = Now.TimeOfDay.TotalSeconds
        Do Until lasttime <> Now.TimeOfDay.TotalSeconds
        Loop

    End Sub
    Private Sub wait(ByVal seconds As Integer)
        ' The loop runs seconds*10+1 times, so wait(1) sleeps 11 times 100 ms.
        For i As Integer = 0 To seconds * 10
            Threading.Thread.Sleep(100)
        Next

    End Sub
    ''' <summary>
    ''' Ignores any close error and always returns True, so it can be used on sets that may already
    ''' be closed.
    ''' </summary>
    Private Function closeRS(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same as closeRS for databases; used on the error path in CloseRecordsets, where either
    ''' database may already be closed.
    ''' </summary>
    Private Function closeDB(ByVal db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function
End Class
