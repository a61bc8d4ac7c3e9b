' Posts a kit-building or job-card stock transaction into Access databases through DAO. Component
' parts are drawn down, or reserved as job-card on-order, and the finished kit part is added at an
' averaged cost. ProcessTransaction decodes the dxTransaction text into header rows (pbsO) and
' stock-line rows (stkO). UpdateKitMfgDAO then opens the class-level recordsets, checks the server
' date and, inside one DBEngine transaction, calls either UpdateKitsDAO, which expands each line's
' kit code through the Kit table, or StkUpdateDAO, where the header names the kit and the lines
' are its components. All methods share the open recordsets and the header values held in fields,
' so OpenRecordsets must run first, and a Seek in a helper moves the same cursors its callers use;
' progress and failure are reported through Status, where a leading "!" marks an error.
Imports GemBox.Spreadsheet
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao

Imports System.Data.SqlClient

''' <summary>
''' Callers set dbLocation and dxTransaction, and optionally PostingUID, then call
''' ProcessTransaction and read Status and TransactionID afterwards. Header values, counters and
''' recordsets live in fields between the private methods, so each step depends on what earlier
''' steps of the same call left there.
''' </summary>
Class UpdateKitMfg
    'all Global variables from PBO form must come here
    Public Event StatusChanged(ByVal value As String)

    Private _dbLocation As String
    ''' <summary>
    ''' Folder that holds PBS.Mdb and PBO.Mdb. ProcessTransaction also makes it the current
    ''' directory, and its drive the current drive, for the length of the posting, and it is handed
    ''' on to UpdateGL.
    ''' </summary>
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property

    Private _dxTransaction As String
    ''' <summary>
    ''' Encoded posting text. Escape sequences stand in for "&amp;", "&lt;" and the PBS split
    ''' separators; after decoding, the first table gives the header rows and the second the stock
    ''' lines. An empty value makes ProcessTransaction stop without opening any database.
    ''' </summary>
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
            ' String comparison treats an unset field as an empty string, so assigning "" first
            ' raises nothing. The event fires before the field is stored, so a handler that reads
            ' Status still sees the previous message.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Private _PostingUID As Double
    ''' <summary>
    ''' Zero asks UpdateKitMfgDAO to take the next number from BusInfo.LastPostingUID and store it
    ''' back here. A non-zero value is kept as given and also skips the server/menu date check.
    ''' After a successful posting it holds the number that was used.
    ''' </summary>
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    Private _TransactionID As String
    ''' <summary>
    ''' Filled by the posting branch with the direction code plus the batch or job number (for
    ''' example "KM" and batch 123 give "KM123"), or with the ID of a deleted job. UpdateKitMfgDAO
    ''' passes it to UpdateGL.GLPost after the commit.
    ''' </summary>
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property

    Dim w As System.IO.StringWriter
    Dim trnID As String
    Dim UpdatedRecords As Integer
    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim sqlInsertFields As String = ""
    ''' <summary>
    ''' Decoded rows of the payload. pbsO holds the header rows, read at index 1 through getO; stkO
    ''' holds the stock lines. Both posting loops read stkO from index 1 upward, so element 0 of
    ''' stkO is never posted.
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String

    ''' <summary>
    ''' Of these dates, PBSDateDT (the Info table's PbsDate) stamps LastModified on product rows.
    ''' DueDateDT (the header DueDate) picks the month and year of usage-graph rows and fills each
    ''' stock row's DueDate.
    ''' </summary>
    Dim PBSDateDT, DueDateDT, EntryDateDT, PayDateDT, GLDateDT As Date
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim GLInfoDS As New DataSet
    Dim SupplierDS As New DataSet

    Dim s, c, q As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""

    Dim dbOpen As Boolean = False
    ''' <summary>
    ''' One DAO engine per instance. The constructor's SetOption calls, BeginTrans, CommitTrans,
    ''' Rollback and Idle all go through it, and both databases are opened from it, so their changes
    ''' share the default workspace's transaction.
    ''' </summary>
    Dim DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine

    ''' <summary>
    ''' Opened by OpenRecordsets and closed by CloseRecordsets. Each is a shared cursor, so a Seek
    ''' in any helper changes which row the caller sees as current. A pending edit must be saved
    ''' with UpdateRec before another Seek on the same set.
    ''' </summary>
    Private Pbsdb, Pbodb As Database
    Private Infoset, Pbsinfoset, Businfoset, Prodset, PGrphSet, CsgnGrphSet, KitInvSet, GIStkSet, CsgnSet, csgnareaset As Recordset

    ''' <summary>
    ''' Holds -1 only between BeginTrans and the moment just before CommitTrans. The catch block in
    ''' UpdateKitMfgDAO rolls back only when it is -1, so a failure before the transaction starts or
    ''' after it commits does not call Rollback.
    ''' </summary>
    Dim DBBeginTrans As Integer

    Dim Mth, Yr As Integer
    Dim PbsDate As String
    Dim CsgnWH As String
    Dim CsgnGI As String
    Dim CsgnIE As String
    Dim CsgnIEFrom As String
    Dim CsgnList As String
    Dim CsgnFrom As String
    Dim Recall As String
    Dim PBSUser As String
    Dim DueDate As String
    Dim AuthCode As String
    Dim CustomerCode As String
    Dim DelDocket As Integer
    Dim KitMfg As Integer
    Dim GITfr As Integer
    Dim BackOrders As Integer
    Dim CsgnYN As Boolean
    Dim DontUpdateSupplier As Boolean
    Dim UpdateCurrentCost As Boolean
    ''' <summary>
    ''' Result of the last updateLcnDAO call. UpdateKitMfgDAO declares a local rc string for the GL
    ''' result, which hides this field inside that block.
    ''' </summary>
    Dim rc As Boolean
    Dim GSTIncPrice As Boolean
    Dim RoundTo As Single
    Dim PrimaryGSTRate As Single
    ''' <summary>
    ''' Batch number of the current posting. It is set by NextBatchNoDAO, by NextNumberSeriesDAO or
    ''' from an edited stock row, and is written to BatchNo of every stock row and into the IDs of
    ''' KM rows.
    ''' </summary>
    Dim recBatchNo As Double
    Dim NSCogs As Double
    Dim PostingID As String
    ''' <summary>
    ''' Job number for JC postings. It comes from the header JobNo, from the J number series, or
    ''' from characters 3 to 12 of an edited row's ID; when not empty it also fills each stock row's
    ''' InvNo.
    ''' </summary>
    Dim JobNo As String = ""
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets. When true, the Stktrans table and the ReverseJCDAO
    ''' queries use PBO.Mdb instead of PBS.Mdb, and trn999DB holds that file name for the Jet IN
    ''' clause.
    ''' </summary>
    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""

    ''' <summary>
    ''' Engine options are applied only when DBVersion12.ini exists beside the program and
    ''' DBNoSettings.ini does not; otherwise the engine keeps its defaults.
    ''' </summary>
    Public Sub New()
        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") = True And IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") = False Then
            SetACERegistryOverrideOptions()
        End If
    End Sub

    Private Sub SetACERegistryOverrideOptions()
        Try
            ' Option numbers are as named in the code. SetOption is called only with
            ' dbImplicitCommitSync, dbMaxBufferSize and dbMaxLocksPerFile, and only when their
            ' values pass the checks below.
            Dim dbExclusiveAsyncDelay As Integer = 60
            Dim dbSharedAsyncDelay As Integer = 61
            Dim dbFlushTransactionTimeout As Integer = 66
            Dim dbUserCommitSync As Integer = 58
            Dim dbImplicitCommitSync As Integer = 59
            Dim dbLockRetry As Integer = 57

            Dim dbPageTimeout As Integer = 6
            Dim dbMaxLocksPerFile As Integer = 62
            Dim dbLockDelay As Integer = 63
            Dim dbRecycleLVs As Integer = 65
            Dim dbMaxBufferSize As Integer = 8

            ' Defaults used when DBSettings.ini is absent or silent: a buffer size of 4096,
            ' implicit commit sync "yes", and no max-locks value, which leaves that option unset.
            Dim dbMaxBufferSizeVal As String = "4096"
            Dim dbMaxLocksPerFileVal As String = ""
            Dim dbImplicitCommitSyncVal As String = "yes"

            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim DBSettingsStr As String = ""
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As New StreamReader(fs)
                        ' Only the first line of DBSettings.ini is read; anything on later lines
                        ' has no effect.
                        DBSettingsStr = sr.ReadLine
                        sr.Close()
                    End Using
                End Using

                If DBSettingsStr > "" Then
                    Dim i As Integer = 0
                    ' The line is a comma-separated list of key:value pairs. Keys are matched
                    ' case-insensitively but are not trimmed, while values are. For example,
                    ' "dbMaxBufferSize:8192,dbMaxLocksPerFile: 20000" gives "8192" and "20000",
                    ' but a space after the comma would stop the second key matching.
                    Dim SettingsO() As String = DBSettingsStr.Split(",")
                    For i = 0 To SettingsO.Length - 1
                        ' Entries without a colon are skipped. With more than one colon, only the
                        ' text between the first and second colon counts, so
                        ' "dbmaxbuffersize:8192:x" yields "8192".
                        If SettingsO(i).Split(":").Length >= 2 Then
                            If LCase(SettingsO(i).Split(":")(0)) = "dbmaxbuffersize" Then
                                dbMaxBufferSizeVal = Trim(SettingsO(i).Split(":")(1))
                            End If
                            If LCase(SettingsO(i).Split(":")(0)) = "dbmaxlocksperfile" Then
                                dbMaxLocksPerFileVal = Trim(SettingsO(i).Split(":")(1))
                            End If
                            If LCase(SettingsO(i).Split(":")(0)) = "dbimplicitcommitsync" Then
                                dbImplicitCommitSyncVal = Trim(SettingsO(i).Split(":")(1))
                            End If
                        End If
                    Next
                End If
            End If

            ' Only the exact lower-case words pass, so "Yes" or "true" leaves the engine's own
            ' setting in place.
            If dbImplicitCommitSyncVal = "yes" Or dbImplicitCommitSyncVal = "no" Then
                Me.DBEngine.SetOption(dbImplicitCommitSync, dbImplicitCommitSyncVal)
            End If
            ' Any non-empty value goes through Val, so a non-numeric entry reaches SetOption as 0.
            If dbMaxBufferSizeVal > "" Then
                Me.DBEngine.SetOption(dbMaxBufferSize, Val(dbMaxBufferSizeVal))
            End If
            ' Values of 9500 or less, and the blank default, are ignored; for example, 20000 is
            ' applied but 9000 is not.
            If Val(dbMaxLocksPerFileVal) > 9500 Then
                Me.DBEngine.SetOption(dbMaxLocksPerFile, Val(dbMaxLocksPerFileVal))
            End If

        Catch ex As Exception
            ' A bad file or a rejected option is logged and swallowed. The constructor still
            ' returns, and options set before the failure stay in force.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
        End Try
    End Sub

    Public Sub ProcessTransaction()
        ' The current directory is saved so the Finally block can restore both drive and directory
        ' whatever happens.
        Dim currDir As String = CurDir()
        Try
            Dim dxO() As String
            Dim dxT As String = _dxTransaction

            ' ChDir alone does not switch the active drive, so for a path such as "D:\Data" the
            ' drive letter is also made current.
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If

            If dxT > "" Then
                ' Undoes the payload's escapes: "^" becomes "&", a backtick becomes "<", and the
                ' two-character tokens "~~", "~_" and "~|" become the table, column and row
                ' separators kept in PBS.
                dxT = dxT.Replace("^", "&").Replace("`", "<")
                dxT = dxT.Replace("~~", PBS.splitTables)
                dxT = dxT.Replace("~_", PBS.splitColumns)
                dxT = dxT.Replace("~|", PBS.splitRows)

                ' Table 0 holds the header and table 1 the stock lines. A payload with fewer than
                ' two tables makes the index throw, which the catch below reports as a Status
                ' beginning with "!".
                dxO = dxT.Split(PBS.splitTables)
                pbsO = dxO(0).Split(PBS.splitRows)
                stkO = dxO(1).Split(PBS.splitRows)
                ' UpdateKitMfgDAO catches its own errors and reports them through Status, so
                ' failures inside the posting do not reach the catch here.
                UpdateKitMfgDAO()
            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            Me.Status = "!" & ex.Message
        Finally
            ' The drive is switched back before ChDir so the restored directory applies on the
            ' drive that was active on entry.
            If Mid(currDir, 2, 1) = ":" Then
                ChDrive(Mid(currDir, 1, 1))
            End If
            ChDir(currDir)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one posting end to end: open recordsets, read header values, guard the date, post
    ''' inside a DAO transaction, advance the posting counter, commit, close, then optionally post
    ''' to the GL. Any failure is logged with the whole payload, rolled back if the transaction is
    ''' open, and turned into a Status starting with "!".
    ''' </summary>
    Private Sub UpdateKitMfgDAO()
        Try
            ' Cleared first so that a failure while opening recordsets or checking dates does not
            ' try to roll back a transaction that was never started.
            DBBeginTrans = 0

            ' Must come first, because every step below reads Infoset, Businfoset or the other
            ' recordsets it opens and positions.
            OpenRecordsets()

            CsgnList = getO(pbsO, 1, "CsgnList")
            PBSUser = getO(pbsO, 1, "PBSUser")

            ' Header and settings values are copied into fields here because the posting methods
            ' and counters read them without parameters. CsgnYN is converted from the Info table's
            ' CsgnYn text and DueDateDT from the header text; either conversion throws if the text
            ' does not fit, before any write.
            DelDocket = Val(getO(pbsO, 1, "DelDocket"))
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' PbsDate is read twice: as trimmed text into PbsDate and as a date into PBSDateDT,
            ' which later stamps LastModified on every edited product.
            PBSDateDT = Infoset.Fields("PbsDate").Value
            DueDateDT = getO(pbsO, 1, "DueDate")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            CustomerCode = Trim(getO(pbsO, 1, "CustCode"))

            ' Applies only to a new posting whose header carries a valid PbsDate. If the Info
            ' table's date differs from the menu's, the posting is refused before the transaction
            ' starts, so nothing is written. Postings with a PostingUID skip this check.
            If _PostingUID = 0 And IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) Then
                Dim LastPBSDateDT As Date = getO(pbsO, 1, "PbsDate")
                If PBSDateDT <> LastPBSDateDT Then
                    Throw New Exception("Server Date: " & PBSDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & LastPBSDateDT.ToString("dd/MMM/yyyy"))
                End If
            End If

            ' Everything from here to CommitTrans, including counter bumps made by NextBatchNoDAO
            ' and NextNumberSeriesDAO, is undone together by Rollback if any step throws.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Kits..."
            ' A blank header KitPart means each stock line names a kit code whose components come
            ' from the Kit table (UpdateKitsDAO). Otherwise the header names the kit and the stock
            ' lines are its components with per-kit quantities (StkUpdateDAO).
            If Trim(getO(pbsO, 1, "KitPart")) = "" Then
                If Not UpdateKitsDAO() Then
                    Throw New Exception("Error-UpdateKits " & PBS.errorMessage)
                End If
            Else
                If Not StkUpdateDAO() Then
                    Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                End If
            End If

            Status = "Finalising Update ..."
            If EditRec(Businfoset) = False Then
                Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            End If
            ' Allocates or reconciles the posting number. With LastPostingUID 41 and PostingUID 0,
            ' both become 42. A supplied PostingUID of 50 lifts LastPostingUID to 50, while 30
            ' leaves it at 41.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then
                Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)
            End If

            Status = "Finalising Update ..."
            DBBeginTrans = 0
            ' DBBeginTrans is cleared before committing so that an error after this point is not
            ' followed by a Rollback.
            DBEngine.CommitTrans(0)

            Dim runGLUpdate As Boolean = False
            ' Read after the commit but before CloseRecordsets, because that call closes Pbsdb,
            ' which this query uses. Only the first GLInfo row decides, and an empty table means
            ' no GL posting.
            Dim GLrs As Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo", , ,)
            If GLrs.RecordCount > 0 Then
                GLrs.MoveFirst()
                runGLUpdate = GLrs.Fields("GLDirectUpdate").Value
            End If
            GLrs.Close()

            If Not CloseRecordsets() Then
                Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If

            ' The GL posting runs after the databases are closed and outside the transaction, so a
            ' GL failure cannot undo the stock posting. A result starting with "!" is appended,
            ' giving for example "Completed:!message".
            If runGLUpdate Then
                Dim objGL As New UpdateGL
                Dim rc As String
                objGL.dbLocation = dbLocation
                rc = objGL.GLPost(dbLocation, _TransactionID, 0, False)
                If Mid(rc, 1, 1) = "!" Then
                    Status = "Completed:" & rc
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If


        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message & " : " & _dxTransaction)
            ' Rollback runs only while the transaction is open. CloseRecordsets then runs whether
            ' or not opening had finished, since closeRS and closeDB ignore sets that were never
            ' opened.
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    Private Sub OpenRecordsets()
        ' Both databases are opened with the same password from PBS.dbPwd. PBO.Mdb is read only
        ' for Stktrans when Activated999 is set.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", , , ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", , , ";pwd=" & PBS.dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info", , , )
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo", , , )
        Businfoset = Pbsdb.OpenRecordset("BusInfo", , , )

        ' BusInfo's Activated999 flag decides which file holds the Stktrans table for all reads,
        ' edits and deletes in this posting.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = True Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If

        If Activated999 = False Then
            GIStkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            GIStkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        Prodset = Pbsdb.OpenRecordset("Product", , , )
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph", , , )
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn", , , )
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph", , , )

        KitInvSet = Pbsdb.OpenRecordset("Kit", , , )

        csgnareaset = Pbsdb.OpenRecordset("CsgnArea", , , )
        ' Indexes are set before any Seek, and the key lists in later Seek calls follow them.
        ' Product is sought by Part, ProdGrph by Part, Year and Month, ProdCsgn by Part and Area,
        ' and CsgnGrph by Part, Area, Year and Month. Kit is sought by KitCode, Stktrans by UID
        ' and CsgnArea by Area.
        csgnareaset.Index = "Area"

        Prodset.Index = "Part"
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        KitInvSet.Index = "KitCode"
        GIStkSet.Index = "UID"

        ' Info, PBSInfo and BusInfo are read as single settings rows, so each is placed on its
        ' first record before any field is read.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub

    ''' <summary>
    ''' Each recordset and database is closed in turn. One that is unset or already closed is
    ''' skipped, and closing carries on with the rest.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            closeRS(Infoset)
            closeRS(Pbsinfoset)
            closeRS(Businfoset)
            closeRS(Prodset)
            closeRS(CsgnSet)
            closeRS(PGrphSet)
            closeRS(CsgnGrphSet)
            closeRS(GIStkSet)
            closeRS(KitInvSet)

            closeRS(csgnareaset)

            ' Databases are closed only after all their recordsets.
            closeDB(Pbsdb)
            closeDB(Pbodb)

            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reserves the next batch number and saves the counter. A failure is reported through the
    ''' False result and errorMessage rather than an exception.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        Try
            recBatchNo = NextBatchNoDAO(-1)

            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Posts a kit whose code is in the header KitPart and whose components are the stock lines. A
    ''' negative header UID deletes a whole job card. Otherwise the listed deleted rows are
    ''' reversed, each component is drawn down or reserved and gets a KC stock row, and the kit
    ''' itself is averaged in and gets a K stock row. On any failure it returns False with
    ''' errorMessage set, which UpdateKitMfgDAO turns into a rollback.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Dim OldCost As Double
        Dim OldQty, NewQty As Single
        Dim TranValue As Double
        Dim PartF As Double
        ' This multiplier stays at 1 throughout. Every component quantity below is KitPartQty ×
        ' KitQty × OrderQty, and the kit quantity is KitQty × OrderQty.
        Dim OrderQty As Integer = 1
        Dim lDirection As String = getO(pbsO, 1, "TransactionType")
        Dim SuppPart As String = Trim(getO(pbsO, 1, "KitPart"))
        Dim KitQty As Single = Val(getO(pbsO, 1, "KitQty"))
        Dim loc As String = ""
        Dim UID As Double
        Try
            ' A negative header UID is a delete request for the Stktrans row with the positive
            ' UID. For -57, row 57 is found and its ID must start with "JC"; DeleteJCDAO then
            ' removes every row carrying that ID, and the method returns with TransactionID set to
            ' it.
            UID = Val(getO(pbsO, 1, "UID"))
            If UID < 0 Then
                GIStkSet.Seek("=", UID * -1.0)
                If GIStkSet.NoMatch Then
                    Throw New Exception("UID not found : " & CStr(UID * -1.0))
                Else
                    Dim JCID As String = Trim(GIStkSet.Fields.Item("ID").Value & "")
                    If Mid(Trim(GIStkSet.Fields.Item("ID").Value & ""), 1, 2) <> "JC" Then
                        Throw New Exception("Cannot Delete ID :" & JCID)
                    End If
                    If Not DeleteJCDAO(JCID) Then
                        Throw New Exception("Error DeleteJC " & PBS.errorMessage)
                    End If
                    PostingID = "JCDELETE"
                    _TransactionID = JCID
                    Return True
                End If
            End If

            ' Rows the user removed are reversed and deleted before the lines are posted, so their
            ' reservations are gone before new ones are added.
            If Not JCDeleteRowsDAO() Then
                Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
            End If

            ' An existing posting reuses its job number and batch, so an ID of "JC000123" gives
            ' JobNo "000123". A new JC takes the next J series number and a new batch; a new KM
            ' takes only a batch number.
            If UID > 0 Then
                GIStkSet.Seek("=", UID)
                If GIStkSet.NoMatch Then
                    Throw New Exception("UID Not found :  " & UID)
                End If
                JobNo = Mid(Trim(GIStkSet.Fields.Item("ID").Value & ""), 3, 10)
                recBatchNo = Val(GIStkSet.Fields.Item("BatchNo").Value & "")
            ElseIf lDirection = "JC" Then
                JobNo = NextNumberSeriesDAO("J", -1)
                recBatchNo = NextBatchNoDAO(-1)
            ElseIf lDirection = "KM" Then
                recBatchNo = NextBatchNoDAO(-1)
            End If

            Dim stkLINE As Integer

            For stkLINE = 1 To stkO.Length - 1
                ' Comparing with twenty spaces skips empty or blank part codes; any code whose
                ' first character sorts above a space passes.
                If getO(stkO, stkLINE, "Part") > Space(20) Then
                    Dim CGPart As String = getO(stkO, stkLINE, "Part")
                    Dim KitPartQty As Single = Val(getO(stkO, stkLINE, "Qty"))

                    UID = Val(getO(stkO, stkLINE, "UID"))
                    ' Cleared for each line so a location found for an earlier line is not written
                    ' to this line's stock row.
                    loc = ""
                    ' For a line already posted as JC, the quantity stored on that line is taken
                    ' off the job-card on-order of the product and of its recorded area. The JC
                    ' branch below then adds the payload quantity.
                    If UID > 0 Then
                        GIStkSet.Seek("=", UID)
                        If GIStkSet.NoMatch = False Then
                            If GIStkSet.Fields.Item("TrnType").Value & "" = "JC" Then
                                Prodset.Seek("=", GIStkSet.Fields.Item("Part").Value & "")
                                If Prodset.NoMatch = False Then
                                    If EditRec(Prodset) = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                    Prodset.Fields.Item("JCOrdQty").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") - Val(GIStkSet.Fields.Item("Ord").Value & "")
                                    ' The value is recomputed from the new quantity rather than
                                    ' reduced. JCOrdQty 10 less an old Ord of 4 gives 6, and with
                                    ' AveCost 2.5 JCOrdVal becomes 15.
                                    Prodset.Fields.Item("JCOrdVal").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                    Prodset.Fields.Item("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                                    If UpdateRec(Prodset) = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If

                                    ' The area is adjusted only when consignment is on and the old
                                    ' row recorded a FromArea; a missing area row is left alone.
                                    If CsgnYN = True And Trim(GIStkSet.Fields.Item("FromArea").Value & "") > "" Then
                                        CsgnSet.Seek("=", GIStkSet.Fields.Item("Part").Value & "", GIStkSet.Fields.Item("FromArea").Value & "")
                                        If CsgnSet.NoMatch = False Then
                                            If EditRec(CsgnSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            CsgnSet.Fields.Item("JCOrdQty").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") - Val(GIStkSet.Fields.Item("Ord").Value & "")
                                            CsgnSet.Fields.Item("JCOrdVal").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                            If UpdateRec(CsgnSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    Prodset.Seek("=", CGPart)
                    ' A component missing from Product gets no stock updates and no stock row at
                    ' all.
                    If Prodset.NoMatch = False And CGPart > Space(20) Then
                        If EditRec(Prodset) = False Then
                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                        If lDirection = "KM" Then
                            ' Example: a component used 3 per kit on a build of 4 kits adds 12 to
                            ' month and year usage.
                            Prodset.Fields.Item("UseQtyMtd").Value = Val(Prodset.Fields.Item("UseQtyMtd").Value & "") + (KitPartQty * KitQty * OrderQty)
                            Prodset.Fields.Item("UseQtyYtd").Value = Val(Prodset.Fields.Item("UseQtyYtd").Value & "") + (KitPartQty * KitQty * OrderQty)
                            ' When BusInfo says sales include usage, the same quantity is also
                            ' added to sales.
                            If Businfoset.Fields.Item("SalesIncludeUsage").Value = True Then
                                Prodset.Fields.Item("SalQtyMtd").Value = Val(Prodset.Fields.Item("SalQtyMtd").Value & "") + (KitPartQty * KitQty * OrderQty)
                                Prodset.Fields.Item("SalQtyYtd").Value = Val(Prodset.Fields.Item("SalQtyYtd").Value & "") + (KitPartQty * KitQty * OrderQty)
                            End If
                        End If
                        If lDirection = "JC" Then
                            Prodset.Fields.Item("JCOrdQty").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") + (KitPartQty * KitQty * OrderQty)
                            Prodset.Fields.Item("JCOrdVal").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                        End If
                        ' Consignment path: the component's row for the chosen area is edited, or
                        ' created with just Part and Area when absent.
                        If CsgnYN = True And CsgnList <> "" Then
                            'CsgnList() is what the user Csgnmnt has chosen. CsgnWH is the Global Warehouse
                            'When the CsgmntList is given, Qty remove from GW and added to Csgnmnt List"
                            'We are adding to CsgnArea
                            CsgnSet.Seek("=", CGPart, CsgnList)
                            If CsgnSet.NoMatch = False Then
                                If EditRec(CsgnSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                            Else
                                If AddNewRec(CsgnSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                                CsgnSet.Fields.Item("Part").Value = CGPart
                                CsgnSet.Fields.Item("Area").Value = CsgnList
                            End If
                            If lDirection = "KM" Then
                                CsgnSet.Fields.Item("UseQtyMtd").Value = Val(CsgnSet.Fields.Item("UseQtyMtd").Value & "") + (KitPartQty * KitQty * OrderQty)
                                CsgnSet.Fields.Item("UseQtyYtd").Value = Val(CsgnSet.Fields.Item("UseQtyYtd").Value & "") + (KitPartQty * KitQty * OrderQty)
                                If Businfoset.Fields.Item("SalesIncludeUsage").Value = True Then
                                    CsgnSet.Fields.Item("SalQtyMtd").Value = Val(CsgnSet.Fields.Item("SalQtyMtd").Value & "") + (KitPartQty * KitQty * OrderQty)
                                    CsgnSet.Fields.Item("SalQtyYtd").Value = Val(CsgnSet.Fields.Item("SalQtyYtd").Value & "") + (KitPartQty * KitQty * OrderQty)
                                End If

                                ' The area's stock falls by the used quantity and is revalued at
                                ' the product's average cost: 20 on hand less 12 leaves 8, worth
                                ' 20 at 2.5.
                                CsgnSet.Fields.Item("InStkQty").Value = Val(CsgnSet.Fields.Item("InStkQty").Value & "") - (KitPartQty * KitQty * OrderQty)
                                CsgnSet.Fields.Item("InstkVal").Value = Val(CsgnSet.Fields.Item("InStkqty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")

                                ' With location sync on, blank locations are first set to "TBA" so
                                ' updateLcnDAO has a key. The global warehouse area uses the
                                ' Product location; any other area uses its own location.
                                If Businfoset.Fields.Item("SyncLocationQty").Value = True Then
                                    If Trim(CsgnSet.Fields.Item("Location").Value & "") = "" Then
                                        CsgnSet.Fields.Item("Location").Value = "TBA"
                                    End If
                                    If Trim(Prodset.Fields.Item("Location").Value & "") = "" Then
                                        Prodset.Fields.Item("Location").Value = "TBA"
                                    End If
                                    If CsgnList = CsgnWH Then
                                        rc = updateLcnDAO(CGPart, CsgnList, Trim(Prodset.Fields.Item("Location").Value & ""), -(KitPartQty * KitQty * OrderQty))
                                    Else
                                        rc = updateLcnDAO(CGPart, CsgnList, Trim(CsgnSet.Fields.Item("Location").Value & ""), -(KitPartQty * KitQty * OrderQty))
                                    End If
                                    If rc = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                End If
                            End If

                            If lDirection = "JC" Then
                                CsgnSet.Fields.Item("JCOrdQty").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") + (KitPartQty * KitQty * OrderQty)
                                CsgnSet.Fields.Item("JCOrdVal").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                            End If

                            ' Chooses the location stamped on this line's stock row, by the same
                            ' warehouse rule as the sync above.
                            If CsgnList = CsgnWH Then
                                loc = Trim(Prodset.Fields.Item("Location").Value & "")
                            Else
                                loc = Trim(CsgnSet.Fields.Item("Location").Value & "")
                            End If
                            ' The area row is saved before the product total is recomputed, so the
                            ' sum from getInStkQtyDAO already includes the new area quantity.
                            If UpdateRec(CsgnSet) = False Then
                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                            ' With consignment on, the product's stock is the sum over its areas
                            ' rather than a direct subtraction. This also runs for JC lines, where
                            ' the areas are unchanged.
                            Prodset.Fields.Item("InStkQty").Value = getInStkQtyDAO(CGPart, "ALL", CsgnYN)
                            Prodset.Fields.Item("InStkVal").Value = Val(Prodset.Fields.Item("InStkQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")

                        Else
                            ' Without consignment, only KM reduces product stock; a JC line
                            ' changes only the job-card reservation.
                            If lDirection = "KM" Then
                                Prodset.Fields.Item("Instkqty").Value = Val(Prodset.Fields.Item("InStkqty").Value & "") - (KitPartQty * KitQty * OrderQty)
                                If Businfoset.Fields.Item("SyncLocationQty").Value = True Then
                                    If Trim(Prodset.Fields.Item("Location").Value & "") = "" Then
                                        Prodset.Fields.Item("Location").Value = "TBA"
                                    End If
                                    rc = updateLcnDAO(CGPart, "", Trim(Prodset.Fields.Item("Location").Value & ""), -(KitPartQty * KitQty * OrderQty))
                                    If rc = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                End If
                                loc = Trim(Prodset.Fields.Item("Location").Value & "")
                            End If
                        End If
                        ' Revalues the product at average cost on every path, including JC lines
                        ' whose quantity did not change.
                        Prodset.Fields.Item("InstkVal").Value = Val(Prodset.Fields.Item("InStkqty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                        If Pbsinfoset.Fields.Item("ActivePartsOnly").Value = True Then
                            Prodset.Fields.Item("Active").Value = True
                        End If
                        ' The kit's unit cost is built from per-kit quantities only. A component
                        ' at 2.5 used 3 per kit adds 7.5 and one at 4 used once adds 4, so PartF
                        ' is 11.5 whatever the number of kits.
                        TranValue = Val(Prodset.Fields.Item("AveCost").Value & "") * KitPartQty
                        PartF = PartF + TranValue

                        Prodset.Fields.Item("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                        ' The product is saved before the usage graphs and the stock row, which
                        ' read its fields but do not edit it.
                        If UpdateRec(Prodset) = False Then
                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If

                        If lDirection = "KM" Then
                            ' KM usage is also recorded per month in the graph tables, keyed by
                            ' the month and year of the header DueDate; a missing month row is
                            ' created.
                            Mth = Month(DueDateDT)
                            Yr = Year(DueDateDT)

                            PGrphSet.Seek("=", CGPart, Yr, Mth)

                            If PGrphSet.NoMatch = False Then
                                If EditRec(PGrphSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                            Else
                                If AddNewRec(PGrphSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                                PGrphSet.Fields.Item("Part").Value = CGPart
                                PGrphSet.Fields.Item("Year").Value = Yr
                                PGrphSet.Fields.Item("Month").Value = Mth
                            End If
                            PGrphSet.Fields.Item("UsageQty").Value = Val(PGrphSet.Fields.Item("UsageQty").Value & "") + (KitPartQty * KitQty * OrderQty)
                            If UpdateRec(PGrphSet) = False Then
                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If

                            ' With consignment on, the area graph is also keyed by CsgnList.
                            If CsgnYN = True Then
                                CsgnGrphSet.Seek("=", CGPart, CsgnList, Yr, Mth)
                                If CsgnGrphSet.NoMatch = False Then
                                    If EditRec(CsgnGrphSet) = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                Else
                                    If AddNewRec(CsgnGrphSet) = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                    CsgnGrphSet.Fields.Item("Part").Value = CGPart
                                    CsgnGrphSet.Fields.Item("Area").Value = CsgnList
                                    CsgnGrphSet.Fields.Item("Year").Value = Yr
                                    CsgnGrphSet.Fields.Item("Month").Value = Mth
                                End If
                                CsgnGrphSet.Fields.Item("UsageQty").Value = Val(CsgnGrphSet.Fields.Item("UsageQty").Value & "") + (KitPartQty * KitQty * OrderQty)
                                If UpdateRec(CsgnGrphSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                            End If
                        End If

                        'stktrans
                        UID = Val(getO(stkO, stkLINE, "UID"))
                        If UID = 0 Then
                            If AddNewRec(GIStkSet) = False Then
                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                        Else
                            GIStkSet.Seek("=", UID)
                            If GIStkSet.NoMatch = True Then
                                Throw New Exception("UID not found : " & UID)
                            End If
                            If EditRec(GIStkSet) = False Then
                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                        End If

                        ' Str puts a leading space before a positive number, hence the Trim: batch
                        ' 123 gives the ID "KM123". A JC row gets "JC" plus the job number.
                        If lDirection = "KM" Then
                            Qtrn(GIStkSet, "ID", lDirection & Trim(Str(recBatchNo)))
                        Else
                            Qtrn(GIStkSet, "ID", lDirection & JobNo)
                        End If
                        Qtrn(GIStkSet, "Reference", Trim(getO(pbsO, 1, "CustCode")))
                        If Trim(getO(pbsO, 1, "OrderNo")) <> "" Then
                            Qtrn(GIStkSet, "OrderNo", Trim(getO(pbsO, 1, "OrderNo")))
                        End If
                        If Trim(getO(pbsO, 1, "SalesMan")) <> "" Then
                            Qtrn(GIStkSet, "SalesMan", Trim(getO(pbsO, 1, "SalesMan")))
                        End If
                        If JobNo <> "" Then
                            Qtrn(GIStkSet, "InvNo", JobNo)
                        End If

                        Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                        Qtrn(GIStkSet, "TrnType", lDirection)
                        ' Component rows are marked "KC" and the kit row "K". ReverseJCDAO later
                        ' selects KC and BC rows entered from "KM" when undoing a job.
                        Qtrn(GIStkSet, "Status", "KC")

                        Qtrn(GIStkSet, "Part", CGPart)
                        If Trim(Prodset.Fields("Descr").Value & "") > "" Then
                            Qtrn(GIStkSet, "Desc", Trim(Prodset.Fields("Descr").Value & ""))
                        End If
                        If loc > "" Then
                            Qtrn(GIStkSet, "Location", loc)
                        End If
                        Qtrn(GIStkSet, "SuppPart", SuppPart)
                        ' Ord always holds the total component quantity. Supp and Nett are filled
                        ' only for KM, with Nett being average cost × per-kit quantity × kit
                        ' count.
                        Qtrn(GIStkSet, "Ord", KitPartQty * KitQty * OrderQty)

                        If lDirection = "KM" Then
                            Qtrn(GIStkSet, "Supp", KitPartQty * KitQty * OrderQty)

                            Qtrn(GIStkSet, "Nett", Val(Prodset.Fields("AveCost").Value & "") * KitPartQty * KitQty)
                        End If

                        Qtrn(GIStkSet, "Price", Val(Prodset.Fields("AveCost").Value & ""))
                        ' These are snapshots taken after the update: InStkQty over all counted
                        ' areas, and WHQty for CsgnList. With consignment off, both are simply the
                        ' product's stock.
                        Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(CGPart, "ALL", CsgnYN))


                        Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(CGPart, CsgnList, CsgnYN))
                        Qtrn(GIStkSet, "BatchNo", recBatchNo)
                        Qtrn(GIStkSet, "EnteredFrom", "KM")
                        Qtrn(GIStkSet, "Source", "v12")

                        ' FromArea is first assigned directly when CsgnList is set. When the Info
                        ' flag is on, it is then written again through Qtrn, which stores Null for
                        ' a blank list.
                        If CsgnList > "" Then
                            GIStkSet.Fields("FromArea").Value = CsgnList
                        End If

                        If Infoset.Fields.Item("CsgnYN").Value = True Then
                            Qtrn(GIStkSet, "FromArea", Trim(CsgnList))
                        End If

                        If UpdateRec(GIStkSet) = False Then
                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                    End If
                End If
            Next


            ' Kit pass: the kit's stock rises by KitQty and its average cost blends in PartF.
            OrderQty = 1
            'Now do the Kit for the Kit Transaction
            Prodset.Seek("=", SuppPart)

            If Prodset.NoMatch = False Then
                If EditRec(Prodset) = False Then
                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                End If
                ' Moving average: 10 on hand at 11.0 plus 4 kits at 11.5 gives (110 + 46) / 14 ≈
                ' 11.14. When the old cost is 0, the old quantity is 1 or less, or the new
                ' quantity is below 1, the cost is reset to PartF.
                OldCost = Val(Prodset.Fields("AveCost").Value & "")
                OldQty = Val(Prodset.Fields("InStkQty").Value & "")
                NewQty = OldQty + (KitQty * OrderQty)
                ' LastCost, AveCost and stock change only for KM; a JC posting leaves the kit's
                ' cost and quantity as they were.
                If lDirection = "KM" Then
                    Prodset.Fields.Item("LastCost").Value = PartF
                    If OldCost = 0 Or OldQty <= 1 Or NewQty < 1 Then
                        Prodset.Fields.Item("AveCost").Value = PartF
                    Else
                        Prodset.Fields.Item("AveCost").Value = ((OldQty * OldCost) + (KitQty * OrderQty * PartF)) / NewQty
                    End If
                    Prodset.Fields.Item("InstkQty").Value = NewQty

                    Prodset.Fields.Item("InstkVal").Value = Val(Prodset.Fields.Item("InStkqty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                End If

                ' With consignment, the kit's area row follows the same average and quantity
                ' rules, but its value uses the product's freshly averaged cost.
                If CsgnYN = True And CsgnList <> "" Then
                    CsgnSet.Seek("=", SuppPart, CsgnList)
                    If CsgnSet.NoMatch = False Then
                        If EditRec(CsgnSet) = False Then
                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                    Else
                        If AddNewRec(CsgnSet) = False Then
                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                        CsgnSet.Fields.Item("Part").Value = SuppPart
                        CsgnSet.Fields.Item("Area").Value = CsgnList
                    End If
                    Dim CsgnOldCost, CsgnOldQty, CsgnNewQty As Double
                    CsgnOldCost = Val(CsgnSet.Fields("AveCost").Value & "")
                    CsgnOldQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                    CsgnNewQty = CsgnOldQty + (KitQty * OrderQty)
                    If lDirection = "KM" Then
                        CsgnSet.Fields.Item("LastCost").Value = PartF
                        If CsgnOldCost = 0 Or CsgnOldQty <= 1 Or CsgnNewQty < 1 Then
                            CsgnSet.Fields.Item("AveCost").Value = PartF
                        Else
                            CsgnSet.Fields.Item("AveCost").Value = ((CsgnOldQty * CsgnOldCost) + (KitQty * OrderQty * PartF)) / CsgnNewQty
                        End If
                        CsgnSet.Fields.Item("InStkQty").Value = CsgnNewQty
                        CsgnSet.Fields.Item("InstkVal").Value = Val(CsgnSet.Fields.Item("InStkqty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                        If Businfoset.Fields.Item("SyncLocationQty").Value = True Then
                            If Trim(CsgnSet.Fields.Item("Location").Value & "") = "" Then
                                CsgnSet.Fields.Item("Location").Value = "TBA"
                            End If
                            If Trim(Prodset.Fields.Item("Location").Value & "") = "" Then
                                Prodset.Fields.Item("Location").Value = "TBA"
                            End If
                            ' The kit's location gains the built quantity, a positive amount where
                            ' the components' location entries were negative.
                            If CsgnList = CsgnWH Then
                                rc = updateLcnDAO(SuppPart, CsgnList, Trim(Prodset.Fields.Item("Location").Value & ""), KitQty * OrderQty)
                            Else
                                rc = updateLcnDAO(SuppPart, CsgnList, Trim(CsgnSet.Fields.Item("Location").Value & ""), KitQty * OrderQty)
                            End If
                            If rc = False Then
                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                        End If
                    End If
                    If CsgnList = CsgnWH Then
                        loc = Trim(Prodset.Fields.Item("Location").Value & "")
                    Else
                        loc = Trim(CsgnSet.Fields.Item("Location").Value & "")
                    End If
                    If UpdateRec(CsgnSet) = False Then
                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                    End If
                    ' After the area row is saved, the product total is rebuilt from all counted
                    ' areas.
                    Prodset.Fields.Item("InStkQty").Value = getInStkQtyDAO(SuppPart, "ALL", CsgnYN)
                Else
                    ' Without consignment, the location sync for the kit runs only for KM.
                    If Businfoset.Fields.Item("SyncLocationQty").Value = True Then
                        If Trim(Prodset.Fields.Item("Location").Value & "") = "" Then
                            Prodset.Fields.Item("Location").Value = "TBA"
                        End If
                        If lDirection = "KM" Then
                            rc = updateLcnDAO(SuppPart, "", Trim(Prodset.Fields.Item("Location").Value & ""), KitQty * OrderQty)
                            If rc = False Then
                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                        End If
                    End If
                    loc = Trim(Prodset.Fields.Item("Location").Value & "")
                End If
                If Pbsinfoset.Fields.Item("ActivePartsOnly").Value = True Then
                    Prodset.Fields.Item("Active").Value = True
                End If
                Prodset.Fields.Item("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                If UpdateRec(Prodset) = False Then
                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                End If

            End If

            'stktrans for kit

            UID = Val(getO(pbsO, 1, "UID"))
            If UID = 0 Then
                If AddNewRec(GIStkSet) = False Then
                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                End If
            Else
                GIStkSet.Seek("=", UID)
                If GIStkSet.NoMatch = True Then
                    Throw New Exception("UID not found : " & UID)
                End If
                If EditRec(GIStkSet) = False Then
                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                End If
            End If

            If lDirection = "KM" Then
                Qtrn(GIStkSet, "ID", lDirection & Trim(Str(recBatchNo)))

            Else
                Qtrn(GIStkSet, "ID", lDirection & JobNo)
            End If
            Qtrn(GIStkSet, "Reference", Trim(getO(pbsO, 1, "CustCode")))
            If Trim(getO(pbsO, 1, "OrderNo")) <> "" Then
                Qtrn(GIStkSet, "OrderNo", Trim(getO(pbsO, 1, "OrderNo")))
            End If
            If Trim(getO(pbsO, 1, "SalesMan")) <> "" Then
                Qtrn(GIStkSet, "SalesMan", Trim(getO(pbsO, 1, "SalesMan")))
            End If
            If JobNo <> "" Then
                Qtrn(GIStkSet, "InvNo", JobNo)
            End If
            Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
            Qtrn(GIStkSet, "TrnType", lDirection)
            Qtrn(GIStkSet, "Status", "K")
            Qtrn(GIStkSet, "Part", SuppPart)
            If Trim(Prodset.Fields("Descr").Value & "") > "" Then
                Qtrn(GIStkSet, "Desc", Trim(Prodset.Fields("Descr").Value & ""))
            End If
            If loc > "" Then
                Qtrn(GIStkSet, "Location", loc)
            End If
            ' Ord and Supp carry the number of kits; Nett is PartF × kit count and Price is PartF
            ' per kit.
            Qtrn(GIStkSet, "Ord", KitQty * OrderQty)

            If lDirection = "KM" Then
                Qtrn(GIStkSet, "Supp", KitQty * OrderQty)
                Qtrn(GIStkSet, "Nett", PartF * KitQty * OrderQty)
            End If

            Qtrn(GIStkSet, "Price", PartF)
            Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(SuppPart, "ALL", CsgnYN))
            Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(SuppPart, CsgnList, CsgnYN))

            Qtrn(GIStkSet, "BatchNo", recBatchNo)
            Qtrn(GIStkSet, "EnteredFrom", "KM")
            Qtrn(GIStkSet, "Source", "v12")

            If CsgnList > "" Then
                Qtrn(GIStkSet, "FromArea", Trim(CsgnList))
            End If

            If UpdateRec(GIStkSet) = False Then
                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
            End If

            ' PostingID and TransactionID name the posting for GL use, in the same form as the
            ' stock row IDs.
            If lDirection = "KM" Then
                PostingID = lDirection & Trim(Str(recBatchNo))
                _TransactionID = lDirection & Trim(Str(recBatchNo))
            Else
                PostingID = lDirection & Trim(JobNo)
                _TransactionID = lDirection & Trim(JobNo)
            End If

            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts lines that each name a kit code and a number of kits. Components come from every Kit
    ''' row for that code; each is drawn down or reserved and gets a BC stock row, then the kit gets
    ''' a B stock row and an averaged cost. An existing job is reversed first by ReverseJCDAO, and
    ''' this method never edits an existing stock row.
    ''' </summary>
    Private Function UpdateKitsDAO() As Boolean
        Dim SuppPart As String
        Dim PartF As Double = 0
        Dim TranValue As Double
        Dim OrderQty As Integer
        Dim loc As String = ""
        Dim lDirection As String = Trim(getO(pbsO, 1, "TransactionType"))

        Try
            ' A header JobNo means the job is being re-posted. Its earlier KM-entered rows are
            ' reversed and deleted, the job number is kept and a fresh batch is taken.
            JobNo = Trim(getO(pbsO, 1, "JobNo") & "")
            If JobNo > "" Then
                If Not ReverseJCDAO("JC" & JobNo) Then
                    Throw New Exception("Error ReverseJC " & PBS.errorMessage)
                End If
                recBatchNo = NextBatchNoDAO(-1)
            Else
                If lDirection = "JC" Then
                    JobNo = NextNumberSeriesDAO("J", -1)
                    recBatchNo = NextBatchNoDAO(-1)
                ElseIf lDirection = "KM" Then
                    recBatchNo = NextBatchNoDAO(-1)
                End If
            End If

            Dim stkLINE As Integer
            For stkLINE = 1 To stkO.Length - 1
                Dim KitID As String
                KitID = getO(stkO, stkLINE, "Part")
                ' PartF restarts for each kit line so each kit's cost reflects only its own
                ' components.
                PartF = 0
                ' Every line draws from the header's CsgnList area.
                Dim KitFromArea As String = CsgnList
                SuppPart = Trim(getO(stkO, stkLINE, "Part"))
                Dim Qty As Single = Val(getO(stkO, stkLINE, "Qty"))
                ' Blank codes and zero quantities are skipped; negative quantities pass and are
                ' posted with their sign.
                If Trim(SuppPart) > Space(20) And Qty <> 0 Then
                    KitInvSet.Seek("=", SuppPart)
                    ' A code not in the Kit table, or not in Product, produces no updates and no
                    ' stock rows.
                    If KitInvSet.NoMatch = False Then 'If it is part of a kit, then process the kit
                        Prodset.Seek("=", SuppPart)
                        If Prodset.NoMatch = False Then
                            If Qty <> 0 Then
                                ' A parameterised query returns every component row for the code,
                                ' where the table recordset's Seek would reach only one.
                                Dim sqlstr As String = "PARAMETERS pKitCode Text ( 255 ); SELECT * FROM Kit Where KitCode = pKitCode"
                                Dim KitCodeQuery As QueryDef = Pbsdb.CreateQueryDef("", sqlstr)
                                KitCodeQuery.Parameters("pKitCode").Value = SuppPart
                                Dim KitCodeRecordset As Recordset = KitCodeQuery.OpenRecordset()
                                If KitCodeRecordset.RecordCount > 0 Then
                                    ' MoveLast fills the dynaset so RecordCount, which fixes the
                                    ' loop length, counts every component.
                                    KitCodeRecordset.MoveLast(0)
                                    KitCodeRecordset.MoveFirst()
                                    Dim i As Integer
                                    For i = 1 To KitCodeRecordset.RecordCount
                                        OrderQty = 1
                                        Dim KitPart As String = Trim(KitCodeRecordset.Fields("KitPart").Value & "")
                                        Dim KitQty As Single = Val(KitCodeRecordset.Fields("KitQty").Value & "")
                                        Dim UID As Double = Val(getO(stkO, stkLINE, "UID"))

                                        Prodset.Seek("=", KitPart)
                                        ' A component missing from Product is skipped, but the
                                        ' loop still moves to the next Kit row.
                                        If Prodset.NoMatch = False And KitPart > Space(20) Then
                                            If EditRec(Prodset) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            If lDirection = "KM" Then
                                                ' Example: 2 of a component per kit on 5 kits adds
                                                ' 10 to usage.
                                                Prodset.Fields.Item("UseQtyMtd").Value = Val(Prodset.Fields.Item("UseQtyMtd").Value & "") + (KitQty * Qty * OrderQty)
                                                Prodset.Fields.Item("UseQtyYtd").Value = Val(Prodset.Fields.Item("UseQtyYtd").Value & "") + (KitQty * Qty * OrderQty)
                                                If Businfoset.Fields.Item("SalesIncludeUsage").Value = True Then
                                                    Prodset.Fields.Item("SalQtyMtd").Value = Val(Prodset.Fields.Item("SalQtyMtd").Value & "") + (KitQty * Qty * OrderQty)
                                                    Prodset.Fields.Item("SalQtyYtd").Value = Val(Prodset.Fields.Item("SalQtyYtd").Value & "") + (KitQty * Qty * OrderQty)
                                                End If
                                            End If

                                            If lDirection = "JC" Then
                                                Prodset.Fields.Item("JCOrdQty").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") + (KitQty * Qty * OrderQty)
                                                Prodset.Fields.Item("JCOrdVal").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                            End If

                                            If CsgnYN = True And KitFromArea <> "" Then 'What if not from the CsgnList, we should still reduce this part because it is no longer in the Inventory. So CsgnArea reduce if more than one part.. Generally from Global Warehouse. There must be a rule here.
                                                CsgnSet.Seek("=", KitPart, KitFromArea)
                                                If CsgnSet.NoMatch = False Then
                                                    If EditRec(CsgnSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                Else
                                                    If AddNewRec(CsgnSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                    CsgnSet.Fields.Item("Part").Value = KitPart
                                                    CsgnSet.Fields.Item("Area").Value = KitFromArea
                                                End If
                                                If lDirection = "KM" Then
                                                    CsgnSet.Fields.Item("UseQtyMtd").Value = Val(CsgnSet.Fields.Item("UseQtyMtd").Value & "") + (KitQty * Qty * OrderQty)
                                                    CsgnSet.Fields.Item("UseQtyYtd").Value = Val(CsgnSet.Fields.Item("UseQtyYtd").Value & "") + (KitQty * Qty * OrderQty)
                                                    If Businfoset.Fields.Item("SalesIncludeUsage").Value = True Then
                                                        CsgnSet.Fields.Item("SalQtyMtd").Value = Val(CsgnSet.Fields.Item("SalQtyMtd").Value & "") + (KitQty * Qty * OrderQty)
                                                        CsgnSet.Fields.Item("SalQtyYtd").Value = Val(CsgnSet.Fields.Item("SalQtyYtd").Value & "") + (KitQty * Qty * OrderQty)
                                                    End If
                                                    ' Area stock and value follow the same rules as in
                                                    ' StkUpdateDAO: the stock is reduced by the used
                                                    ' quantity and revalued at the product's average
                                                    ' cost.
                                                    CsgnSet.Fields.Item("InStkQty").Value = Val(CsgnSet.Fields.Item("InStkQty").Value & "") - (KitQty * Qty * OrderQty)
                                                    CsgnSet.Fields.Item("InstkVal").Value = Val(CsgnSet.Fields.Item("InStkqty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                                    If Businfoset.Fields.Item("SyncLocationQty").Value = True Then
                                                        If Trim(CsgnSet.Fields.Item("Location").Value & "") = "" Then
                                                            CsgnSet.Fields.Item("Location").Value = "TBA"
                                                        End If
                                                        If Trim(Prodset.Fields.Item("Location").Value & "") = "" Then
                                                            Prodset.Fields.Item("Location").Value = "TBA"
                                                        End If
                                                        If KitFromArea = CsgnWH Then
                                                            rc = updateLcnDAO(KitPart, KitFromArea, Trim(Prodset.Fields.Item("Location").Value & ""), -(KitQty * Qty * OrderQty))
                                                        Else
                                                            rc = updateLcnDAO(KitPart, KitFromArea, Trim(CsgnSet.Fields.Item("Location").Value & ""), -(KitQty * Qty * OrderQty))
                                                        End If
                                                        If rc = False Then
                                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                        End If
                                                    End If
                                                End If
                                                If lDirection = "JC" Then
                                                    CsgnSet.Fields.Item("JCOrdQty").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") + (KitQty * Qty * OrderQty)
                                                    CsgnSet.Fields.Item("JCOrdVal").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                                End If
                                                If UpdateRec(CsgnSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If

                                                If KitFromArea = CsgnWH Then
                                                    loc = Trim(Prodset.Fields.Item("Location").Value & "")
                                                Else
                                                    loc = Trim(CsgnSet.Fields.Item("Location").Value & "")
                                                End If
                                                ' With consignment, only KM rebuilds the product's
                                                ' total from its areas; JC leaves it as it was.
                                                If lDirection = "KM" Then
                                                    Prodset.Fields.Item("InStkQty").Value = getInStkQtyDAO(KitPart, "ALL", CsgnYN)
                                                    Prodset.Fields.Item("InStkVal").Value = Val(Prodset.Fields.Item("InStkQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                                End If
                                            Else 'Not CsgnYN
                                                If lDirection = "KM" Then
                                                    If Businfoset.Fields.Item("SyncLocationQty").Value = True Then
                                                        If Trim(Prodset.Fields.Item("Location").Value & "") = "" Then
                                                            Prodset.Fields.Item("Location").Value = "TBA"
                                                        End If
                                                        rc = updateLcnDAO(KitPart, "", Trim(Prodset.Fields.Item("Location").Value & ""), -(KitQty * Qty * OrderQty))
                                                        If rc = False Then
                                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                        End If
                                                    End If
                                                    loc = Trim(Prodset.Fields.Item("Location").Value & "")
                                                    ' Without consignment, the product stock is reduced
                                                    ' directly after the location has been moved.
                                                    Prodset.Fields.Item("Instkqty").Value = Val(Prodset.Fields.Item("InStkqty").Value & "") - (KitQty * Qty * OrderQty)
                                                    Prodset.Fields.Item("InStkVal").Value = Val(Prodset.Fields.Item("InStkQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                                End If
                                            End If
                                            Prodset.Fields.Item("InstkVal").Value = Val(Prodset.Fields.Item("InStkqty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                            If Pbsinfoset.Fields.Item("ActivePartsOnly").Value = True Then
                                                Prodset.Fields.Item("Active").Value = True
                                            End If
                                            ' Per-kit cost: each component contributes average
                                            ' cost × per-kit quantity, independent of the number
                                            ' of kits built.
                                            TranValue = Val(Prodset.Fields.Item("AveCost").Value & "") * KitQty
                                            PartF = PartF + TranValue

                                            Prodset.Fields.Item("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                                            If UpdateRec(Prodset) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If

                                            If lDirection = "KM" Then
                                                Mth = Month(DueDateDT)
                                                Yr = Year(DueDateDT)

                                                ' KitID is reused to hold the component code for the
                                                ' graph keys.
                                                KitID = KitPart

                                                PGrphSet.Seek("=", KitID, Yr, Mth)
                                                If PGrphSet.NoMatch = False Then
                                                    If EditRec(PGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                Else
                                                    If AddNewRec(PGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                    PGrphSet.Fields.Item("Part").Value = KitID
                                                    PGrphSet.Fields.Item("Year").Value = Yr
                                                    PGrphSet.Fields.Item("Month").Value = Mth
                                                End If
                                                PGrphSet.Fields.Item("UsageQty").Value = Val(PGrphSet.Fields.Item("UsageQty").Value & "") + (KitQty * Qty * OrderQty)
                                                If UpdateRec(PGrphSet) = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If

                                                If CsgnYN = True Then
                                                    CsgnGrphSet.Seek("=", KitID, CsgnList, Yr, Mth)
                                                    If CsgnGrphSet.NoMatch = False Then
                                                        If EditRec(CsgnGrphSet) = False Then
                                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                        End If
                                                    Else
                                                        If AddNewRec(CsgnGrphSet) = False Then
                                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                        End If
                                                        CsgnGrphSet.Fields.Item("Part").Value = KitID
                                                        CsgnGrphSet.Fields.Item("Area").Value = CsgnList
                                                        CsgnGrphSet.Fields.Item("Year").Value = Yr
                                                        CsgnGrphSet.Fields.Item("Month").Value = Mth
                                                    End If
                                                    CsgnGrphSet.Fields.Item("UsageQty").Value = Val(CsgnGrphSet.Fields.Item("UsageQty").Value & "") + (KitQty * Qty * OrderQty)
                                                    If UpdateRec(CsgnGrphSet) = False Then
                                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                    End If
                                                End If
                                            End If
                                            'stktrans for KC

                                            If AddNewRec(GIStkSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            If lDirection = "KM" Then
                                                Qtrn(GIStkSet, "ID", lDirection & Trim(Str(recBatchNo)))
                                            Else
                                                Qtrn(GIStkSet, "ID", lDirection & JobNo)
                                            End If
                                            Qtrn(GIStkSet, "Reference", Trim(getO(pbsO, 1, "CustCode")))
                                            If Trim(getO(pbsO, 1, "OrderNo")) <> "" Then
                                                Qtrn(GIStkSet, "OrderNo", Trim(getO(pbsO, 1, "OrderNo")))
                                            End If
                                            If Trim(getO(pbsO, 1, "SalesMan")) <> "" Then
                                                Qtrn(GIStkSet, "SalesMan", Trim(getO(pbsO, 1, "SalesMan")))
                                            End If
                                            If JobNo <> "" Then
                                                Qtrn(GIStkSet, "InvNo", JobNo)
                                            End If
                                            Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                            Qtrn(GIStkSet, "TrnType", lDirection)
                                            Qtrn(GIStkSet, "Part", KitPart)
                                            If Trim(Prodset.Fields.Item("Descr").Value & "") > "" Then
                                                Qtrn(GIStkSet, "Desc", Trim(Prodset.Fields.Item("Descr").Value & ""))
                                            End If

                                            Qtrn(GIStkSet, "SuppPart", SuppPart)
                                            Qtrn(GIStkSet, "Ord", KitQty * Qty * OrderQty)

                                            If lDirection = "KM" Then
                                                Qtrn(GIStkSet, "Supp", KitQty * Qty * OrderQty)
                                                Qtrn(GIStkSet, "Nett", Val(Prodset.Fields.Item("AveCost").Value & "") * KitQty * Qty * OrderQty)
                                            End If
                                            Qtrn(GIStkSet, "Price", Val(Prodset.Fields.Item("AveCost").Value & ""))
                                            Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(KitPart, "ALL", CsgnYN))
                                            ' WHQty uses KitFromArea, which always equals CsgnList
                                            ' here.
                                            Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(KitPart, KitFromArea, CsgnYN))
                                            Qtrn(GIStkSet, "BatchNo", recBatchNo)
                                            If loc > "" Then
                                                Qtrn(GIStkSet, "Location", loc)
                                            End If
                                            Qtrn(GIStkSet, "Status", "BC")
                                            Qtrn(GIStkSet, "EnteredFrom", "KM")
                                            Qtrn(GIStkSet, "Source", "v12")

                                            If CsgnList > "" Then
                                                Qtrn(GIStkSet, "FromArea", Trim(CsgnList))
                                            End If

                                            If UpdateRec(GIStkSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                        End If

                                        ' MoveNext runs even for skipped components, so the
                                        ' fixed-count loop visits each Kit row once.
                                        KitCodeRecordset.MoveNext()
                                    Next
                                End If
                                'end of kit in kit

                                OrderQty = 1
                                'Now do the Kit for the Kit Transaction
                                Prodset.Seek("=", SuppPart)

                                If Prodset.NoMatch = False Then
                                    If EditRec(Prodset) = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                    Dim OldCost As Double
                                    Dim OldQty, NewQty As Single
                                    OldCost = Val(Prodset.Fields("AveCost").Value & "")
                                    OldQty = Val(Prodset.Fields("InStkQty").Value & "")
                                    ' Kit quantity rises by the line's kit count. 10 on hand at
                                    ' 11.0 plus 5 built at 11.5 gives (110 + 57.5) / 15 ≈ 11.17,
                                    ' with the same reset rules as in StkUpdateDAO.
                                    NewQty = OldQty + (Qty * OrderQty)
                                    If lDirection = "KM" Then
                                        Prodset.Fields.Item("LastCost").Value = PartF
                                        If OldCost = 0 Or OldQty <= 1 Or NewQty < 1 Then
                                            Prodset.Fields.Item("AveCost").Value = PartF
                                        Else
                                            Prodset.Fields.Item("AveCost").Value = ((OldQty * OldCost) + (Qty * OrderQty * PartF)) / NewQty
                                        End If
                                        Prodset.Fields.Item("InstkQty").Value = NewQty

                                        Prodset.Fields.Item("InstkVal").Value = Val(Prodset.Fields.Item("InStkqty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                    End If
                                    ' For JC, the area row is only found or created and then
                                    ' saved; its quantity and cost change only for KM.
                                    If CsgnYN = True And KitFromArea <> "" Then
                                        CsgnSet.Seek("=", SuppPart, KitFromArea)
                                        If CsgnSet.NoMatch = False Then
                                            If EditRec(CsgnSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                        Else
                                            If AddNewRec(CsgnSet) = False Then
                                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                            End If
                                            CsgnSet.Fields.Item("Part").Value = SuppPart
                                            CsgnSet.Fields.Item("Area").Value = KitFromArea
                                        End If
                                        If lDirection = "KM" Then
                                            Dim CsgnOldCost, CsgnOldQty, CsgnNewQty As Double
                                            CsgnOldCost = Val(CsgnSet.Fields("AveCost").Value & "")
                                            CsgnOldQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                                            CsgnNewQty = CsgnOldQty + (Qty * OrderQty)
                                            CsgnSet.Fields.Item("LastCost").Value = PartF
                                            If CsgnOldCost = 0 Or CsgnOldQty <= 1 Or CsgnNewQty < 1 Then
                                                CsgnSet.Fields.Item("AveCost").Value = PartF
                                            Else
                                                CsgnSet.Fields.Item("AveCost").Value = ((CsgnOldQty * CsgnOldCost) + (Qty * OrderQty * PartF)) / CsgnNewQty
                                            End If
                                            CsgnSet.Fields.Item("InStkQty").Value = CsgnNewQty
                                            CsgnSet.Fields.Item("InstkVal").Value = Val(CsgnSet.Fields.Item("InStkqty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                                            If Businfoset.Fields.Item("SyncLocationQty").Value = True Then
                                                If Trim(CsgnSet.Fields.Item("Location").Value & "") = "" Then
                                                    CsgnSet.Fields.Item("Location").Value = "TBA"
                                                End If
                                                If Trim(Prodset.Fields.Item("Location").Value & "") = "" Then
                                                    Prodset.Fields.Item("Location").Value = "TBA"
                                                End If
                                                If KitFromArea = CsgnWH Then
                                                    rc = updateLcnDAO(SuppPart, KitFromArea, Trim(Prodset.Fields.Item("Location").Value & ""), Qty * OrderQty)
                                                Else
                                                    rc = updateLcnDAO(SuppPart, KitFromArea, Trim(CsgnSet.Fields.Item("Location").Value & ""), Qty * OrderQty)
                                                End If
                                                If rc = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            End If
                                        End If
                                        If UpdateRec(CsgnSet) = False Then
                                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                        End If
                                        If KitFromArea = CsgnWH Then
                                            loc = Trim(Prodset.Fields.Item("Location").Value & "")
                                        Else
                                            loc = Trim(CsgnSet.Fields.Item("Location").Value & "")
                                        End If
                                        ' Product stock is rebuilt from the areas after the area
                                        ' save, for both directions.
                                        Prodset.Fields.Item("InStkQty").Value = getInStkQtyDAO(SuppPart, "ALL", CsgnYN)
                                    Else
                                        If lDirection = "KM" Then
                                            If Businfoset.Fields.Item("SyncLocationQty").Value = True Then
                                                If Trim(Prodset.Fields.Item("Location").Value & "") = "" Then
                                                    Prodset.Fields.Item("Location").Value = "TBA"
                                                End If
                                                rc = updateLcnDAO(SuppPart, "", Trim(Prodset.Fields.Item("Location").Value & ""), Qty * OrderQty)
                                                If rc = False Then
                                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                                End If
                                            End If
                                        End If
                                    End If
                                    If Pbsinfoset.Fields.Item("ActivePartsOnly").Value = True Then
                                        Prodset.Fields.Item("Active").Value = True
                                    End If
                                    ' The kit row's Location is taken from the product, whichever
                                    ' path ran above.
                                    loc = Trim(Prodset.Fields.Item("Location").Value & "")
                                    Prodset.Fields.Item("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                                    If UpdateRec(Prodset) = False Then
                                        Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                    End If
                                End If

                                ' Makes the kit's Product row current again before its description
                                ' is copied to the stock row. If the kit is not in Product at this
                                ' point, the posting fails.
                                Prodset.Seek("=", SuppPart)
                                If Prodset.NoMatch = True Then
                                    Throw New Exception("Product:" & SuppPart & " not found...")
                                End If

                                If AddNewRec(GIStkSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If

                                If lDirection = "KM" Then
                                    Qtrn(GIStkSet, "ID", lDirection & Trim(Str(recBatchNo)))
                                Else
                                    Qtrn(GIStkSet, "ID", lDirection & JobNo)
                                End If
                                Qtrn(GIStkSet, "Reference", Trim(getO(pbsO, 1, "CustCode")))
                                If Trim(getO(pbsO, 1, "OrderNo")) <> "" Then
                                    Qtrn(GIStkSet, "OrderNo", Trim(getO(pbsO, 1, "OrderNo")))
                                End If
                                If Trim(getO(pbsO, 1, "SalesMan")) <> "" Then
                                    Qtrn(GIStkSet, "SalesMan", Trim(getO(pbsO, 1, "SalesMan")))
                                End If
                                If JobNo <> "" Then
                                    Qtrn(GIStkSet, "InvNo", JobNo)
                                End If
                                Qtrn(GIStkSet, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
                                Qtrn(GIStkSet, "TrnType", lDirection)
                                ' The kit row is marked "B". Its Ord and Supp hold the number of
                                ' kits, and its Nett holds PartF × that number.
                                Qtrn(GIStkSet, "Status", "B")
                                Qtrn(GIStkSet, "Part", SuppPart)
                                If Trim(Prodset.Fields.Item("Descr").Value & "") > "" Then
                                    Qtrn(GIStkSet, "Desc", Trim(Prodset.Fields.Item("Descr").Value & ""))
                                End If

                                Qtrn(GIStkSet, "Ord", Qty * OrderQty)

                                If lDirection = "KM" Then
                                    Qtrn(GIStkSet, "Supp", Qty * OrderQty)
                                    Qtrn(GIStkSet, "Nett", PartF * Qty * OrderQty)
                                End If

                                Qtrn(GIStkSet, "Price", PartF)
                                Qtrn(GIStkSet, "InStkQty", getInStkQtyDAO(SuppPart, "ALL", CsgnYN))

                                Qtrn(GIStkSet, "WHQty", getInStkQtyDAO(SuppPart, CsgnList, CsgnYN))

                                Qtrn(GIStkSet, "BatchNo", recBatchNo)
                                If loc > "" Then
                                    Qtrn(GIStkSet, "Location", loc)
                                End If
                                Qtrn(GIStkSet, "EnteredFrom", "KM")
                                Qtrn(GIStkSet, "Source", "v12")

                                If CsgnList > "" Then
                                    Qtrn(GIStkSet, "FromArea", Trim(CsgnList))
                                End If

                                If UpdateRec(GIStkSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If

                                ' The component recordset is closed once the kit row is written.
                                KitCodeRecordset.Close()
                            End If
                        End If 'If Prodset.NoMatch = False Then
                    End If 'If KitInvSet.NoMatch = False Then 'If it is part of a kit, then process the kit
                End If 'If Trim(SuppPart) > Space(20) And Qty <> 0 Then
            Next   'stkLine

            ' The IDs use the current JobNo or batch, which is shared by all lines of this
            ' posting.
            If lDirection = "KM" Then
                PostingID = lDirection & Trim(Str(recBatchNo))
                _TransactionID = lDirection & Trim(Str(recBatchNo))
            Else
                PostingID = lDirection & Trim(JobNo)
                _TransactionID = lDirection & Trim(JobNo)
            End If

            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Undoes a job posted by this form. Each KC or BC row with the given ID takes its Ord off the
    ''' product's job-card reservation, and off the CsgnList area's. Then every row with that ID
    ''' entered from "KM" is deleted, the K and B kit rows included.
    ''' </summary>
    Private Function ReverseJCDAO(ByVal JCID As String) As Boolean
        Dim sqlstr As String
        Dim qd As QueryDef
        Dim rs As Recordset
        Dim SuppPart As String
        Dim quantity As Integer

        Try
            quantity = 1

            ' The IN clause points the query at the file named by trn999DB, so the rows are read
            ' from whichever database holds Stktrans.
            sqlstr = "PARAMETERS pJCID Text ( 255 ); Select * from Stktrans in " & trn999DB & " where ID = pJCID and (Status ='KC'  or status ='BC') and enteredfrom ='KM'"

            qd = Pbsdb.CreateQueryDef("", sqlstr)
            qd.Parameters("pJCID").Value = JCID
            rs = qd.OpenRecordset()

            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                While rs.EOF = False
                    Dim JCQty As Single = Val(rs.Fields.Item("Ord").Value & "")

                    Prodset.Seek("=", rs.Fields.Item("Part").Value & "")

                    'STKTrans is used to pull out the list of parts for JC
                    SuppPart = Trim(rs.Fields.Item("Part").Value & "")
                    Prodset.Seek("=", SuppPart)

                    ' Rows whose part is blank or missing from Product are skipped here, but they
                    ' are still deleted below.
                    If Prodset.NoMatch = False And SuppPart > Space(20) Then
                        If EditRec(Prodset) = False Then
                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                        ' Example: a reservation of 12 less a row's Ord of 5 leaves 7, revalued at
                        ' the current average cost.
                        Prodset.Fields.Item("JCOrdQty").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") - (JCQty * quantity)
                        Prodset.Fields.Item("JCOrdVal").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                        ' The area adjusted is the current CsgnList, not the row's FromArea, and a
                        ' missing area row is created.
                        If CsgnYN = True And CsgnList <> "" Then
                            CsgnSet.Seek("=", SuppPart, CsgnList)
                            If CsgnSet.NoMatch = False Then
                                If EditRec(CsgnSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                            Else
                                If AddNewRec(CsgnSet) = False Then
                                    Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                                End If
                                CsgnSet.Fields.Item("Part").Value = SuppPart
                                CsgnSet.Fields.Item("Area").Value = CsgnList
                            End If
                            CsgnSet.Fields.Item("JCOrdQty").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") - (JCQty * quantity)
                            CsgnSet.Fields.Item("JCOrdVal").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") * Val(Prodset.Fields.Item("AveCost").Value & "")
                            If UpdateRec(CsgnSet) = False Then
                                Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                            End If
                        End If
                        Prodset.Fields.Item("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        If UpdateRec(Prodset) = False Then
                            Throw New Exception("Error UpdateKits " & PBS.errorMessage)
                        End If
                    End If
                    rs.MoveNext()
                End While
            End If
            rs.Close()

            ' The delete runs after all reversals have been saved. A failure here returns False,
            ' the caller throws, and the whole transaction rolls back.
            qd = Pbsdb.CreateQueryDef("", "PARAMETERS pJCID Text ( 255 ); Delete * from stktrans in " & trn999DB & " where id = pJCID and enteredfrom = 'KM'")
            qd.Parameters("pJCID").Value = JCID
            qd.Execute()

            errorMessage = ""
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reverses stock rows the user removed from a job card. The header DeletedRows lists Stktrans
    ''' UIDs separated by commas; for "12, 15,x", rows 12 and 15 are handled and "x", worth 0 to
    ''' Val, is skipped.
    ''' </summary>
    Private Function JCDeleteRowsDAO() As Boolean
        Dim CsgnLocation As String
        Try
            Dim SplitRows() As String
            If Trim(getO(pbsO, 1, "DeletedRows")) > "" Then
                SplitRows = Trim(getO(pbsO, 1, "DeletedRows")).Split(",")
                If SplitRows.Length > 0 Then
                    For stkLINE As Integer = 0 To SplitRows.Length - 1
                        If Val(SplitRows(stkLINE)) > 0 Then
                            GIStkSet.Seek("=", Val(SplitRows(stkLINE)))
                            If GIStkSet.NoMatch = False Then

                                Dim CGPart As String = Trim(GIStkSet.Fields("Part").Value & "")

                                Prodset.Seek("=", CGPart)
                                CsgnLocation = CsgnList
                                ' The area is the row's FromArea when one is recorded, otherwise
                                ' the current CsgnList.
                                If Trim(GIStkSet.Fields("FromArea").Value & "") > "" Then
                                    CsgnLocation = Trim(GIStkSet.Fields("FromArea").Value & "")
                                End If

                                If Prodset.NoMatch = False Then
                                    If EditRec(Prodset) = False Then
                                        Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                    End If
                                    ' Unlike the reversal in StkUpdateDAO, the value here is
                                    ' reduced by price × quantity of the removed row: a value of
                                    ' 30 less 4 at 2.5 gives 20.
                                    Prodset.Fields.Item("JCOrdQty").Value = Val(Prodset.Fields.Item("JCOrdQty").Value & "") - Val(GIStkSet.Fields.Item("Ord").Value & "")
                                    Prodset.Fields.Item("JCOrdVal").Value = Val(Prodset.Fields.Item("JCOrdVal").Value & "") - (Val(GIStkSet.Fields.Item("price").Value & "") * Val(GIStkSet.Fields.Item("Ord").Value & ""))
                                    Prodset.Fields.Item("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                                    If UpdateRec(Prodset) = False Then
                                        Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                    End If
                                    If CsgnYN = True Then
                                        CsgnSet.Seek("=", CGPart, CsgnLocation)
                                        If CsgnSet.NoMatch = False Then
                                            If EditRec(CsgnSet) = False Then
                                                Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                            End If
                                            CsgnSet.Fields.Item("JCOrdQty").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") - Val(GIStkSet.Fields.Item("Ord").Value & "")
                                            CsgnSet.Fields.Item("JCOrdVal").Value = Val(CsgnSet.Fields.Item("JCOrdVal").Value & "") - (Val(GIStkSet.Fields.Item("price").Value & "") * Val(GIStkSet.Fields.Item("Ord").Value & ""))
                                            If UpdateRec(CsgnSet) = False Then
                                                Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                            End If
                                        End If
                                    End If
                                End If
                                ' The stock row is deleted even when its part is no longer in
                                ' Product.
                                DeleteRec(GIStkSet)
                            End If
                        End If
                    Next
                End If
            End If

            JCDeleteRowsDAO = True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes every stock row with the given job ID, whatever its status or source, from the
    ''' database that holds Stktrans. Before each delete, the row's Ord and price × Ord are taken
    ''' off the product and area reservations.
    ''' </summary>
    Private Function DeleteJCDAO(ByVal JobID As String) As Boolean
        Dim Rs As Recordset
        Dim qd As QueryDef
        Dim sqlstr As String = "PARAMETERS pJobID Text ( 255 ); Select * from stktrans where id = pJobID"
        Dim Location As String
        Try
            If Activated999 = False Then
                qd = Pbsdb.CreateQueryDef("", sqlstr)
            Else
                qd = Pbodb.CreateQueryDef("", sqlstr)
            End If
            ' The job ID is passed as a text parameter and matched against the stored ID exactly.
            qd.Parameters("pJobID").Value = JobID
            Rs = qd.OpenRecordset()
            If Rs.RecordCount > 0 Then
                Rs.MoveFirst()
                While Rs.EOF = False
                    Dim CGPart As String = Trim(Rs.Fields("Part").Value & "")

                    Prodset.Seek("=", CGPart)
                    Location = CsgnList
                    If Trim(Rs.Fields("FromArea").Value & "") > "" Then
                        Location = Trim(Rs.Fields("FromArea").Value & "")
                    End If
                    If Prodset.NoMatch = False Then
                        If EditRec(Prodset) = False Then
                            Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                        End If
                        Prodset.Fields("JCOrdQty").Value = Val(Prodset.Fields("JCOrdQty").Value & "") - Val(Rs.Fields("Ord").Value & "")
                        Prodset.Fields("JCOrdVal").Value = Val(Prodset.Fields("JCOrdVal").Value & "") - (Val(Rs.Fields("price").Value & "") * Val(Rs.Fields("Ord").Value & ""))
                        Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")

                        If UpdateRec(Prodset) = False Then
                            Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                        End If
                        If CsgnYN = True Then
                            CsgnSet.Seek("=", CGPart, Location)
                            If CsgnSet.NoMatch = False Then
                                If EditRec(CsgnSet) = False Then
                                    Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                End If
                                CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") - Val(Rs.Fields.Item("Ord").Value & "")
                                CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields.Item("JCOrdVal").Value & "") - (Val(Rs.Fields.Item("price").Value & "") * Val(Rs.Fields.Item("Ord").Value & ""))
                                If UpdateRec(CsgnSet) = False Then
                                    Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                                End If
                            End If
                        End If
                    End If 'No Match
                    ' Deleting through the query's recordset removes the row from the underlying
                    ' table; MoveNext then steps past it.
                    If DeleteRec(Rs) = False Then
                        Throw New Exception("Error JCDeleteRows " & PBS.errorMessage)
                    End If
                    Rs.MoveNext()
                End While
                Rs.Close()
            End If

            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the next batch number and, when UpdateCounter is -1, stores it; any other value only
    ''' previews. The counter lives in the CsgnGI area's CsgnArea row when CsgnGI is set and BusInfo
    ''' numbers per area, otherwise in Info.Recbatchno, where a stored 500 gives 501. An area that
    ''' is not found yields 0 and saves nothing.
    ''' </summary>
    Function NextBatchNoDAO(ByVal UpdateCounter As Integer) As Long
        If CsgnGI > "" And Businfoset.Fields.Item("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnGI)
            If csgnareaset.NoMatch = False Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1

                If UpdateCounter = -1 Then
                    EditRec(csgnareaset)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)
                End If
            Else
                recBatchNo = 0
            End If
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1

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
        Return recBatchNo
    End Function

    ''' <summary>
    ''' Returns the next number of the series picked by QOI ("I", "C", "X" or "J"), with BusInfo's
    ''' Prefix in front: Prefix "AB" and a stored JobNo of 41 give "AB42". When UpdateCounter is -1,
    ''' the number is saved and the batch counter in the same row is advanced too; otherwise both
    ''' are only previewed.
    ''' </summary>
    Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        CsgnFrom = getO(pbsO, 1, "CsgnList")
        Dim MaxNo As Double
        ' Per-area numbering applies when CsgnList is set and BusInfo enables it. A transfer ("X")
        ' uses the header's CsgnList read into CsgnFrom; the other series use CsgnList.
        If CsgnList > "" And Businfoset.Fields.Item("CsgnInvoiceNumbers").Value = True Then
            If QOI = "X" Then
                csgnareaset.Seek("=", CsgnFrom)
            Else
                csgnareaset.Seek("=", CsgnList)
            End If
            If csgnareaset.NoMatch = False Then
                If UpdateCounter = -1 Then
                    If EditRec(csgnareaset) = False Then
                        Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                    End If
                    If QOI = "I" Then
                        csgnareaset.Fields("InvoiceNo").Value = Val(csgnareaset.Fields("InvoiceNo").Value & "") + 1
                        MaxNo = Val(csgnareaset.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "C" Then
                        csgnareaset.Fields("CreditNo").Value = Val(csgnareaset.Fields("CreditNo").Value & "") + 1
                        MaxNo = Val(csgnareaset.Fields("CreditNo").Value & "")
                    End If
                    If QOI = "X" Then
                        csgnareaset.Fields("TransferNo").Value = Val(csgnareaset.Fields("TransferNo").Value & "") + 1
                        MaxNo = Val(csgnareaset.Fields("TransferNo").Value & "")
                    End If
                    If QOI = "J" Then 'JC
                        csgnareaset.Fields("JobNo").Value = Val(csgnareaset.Fields("JobNo").Value & "") + 1
                        MaxNo = Val(csgnareaset.Fields("JobNo").Value & "")
                    End If

                    ' The area's batch counter is advanced and saved together with the series
                    ' number, and recBatchNo takes the new value.
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                    csgnareaset.Fields("Batchno").Value = recBatchNo

                    If UpdateRec(csgnareaset) = False Then
                        Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                    End If
                Else
                    If QOI = "I" Then
                        MaxNo = Val(csgnareaset.Fields("InvoiceNo").Value & "") + 1
                    End If
                    If QOI = "C" Then
                        MaxNo = Val(csgnareaset.Fields("CreditNo").Value & "") + 1
                    End If
                    If QOI = "X" Then
                        MaxNo = Val(csgnareaset.Fields("TransferNo").Value & "") + 1
                    End If
                    If QOI = "J" Then
                        MaxNo = Val(csgnareaset.Fields("JobNo").Value & "") + 1
                    End If
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                End If
            Else
                ' An area that is not found gives number 0, so the result is the prefix followed
                ' by "0".
                MaxNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then
                    Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                End If

                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    MaxNo = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    MaxNo = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    MaxNo = Val(Infoset.Fields("TransferNo").Value & "")
                End If
                If QOI = "J" Then
                    Infoset.Fields("JobNo").Value = Val(Infoset.Fields("JobNo").Value & "") + 1
                    MaxNo = Val(Infoset.Fields("JobNo").Value & "")
                End If

                ' The batch counter moves with every saved number. With both counters in the Info
                ' row at 500, a new JC posting's call here stores 501, and the NextBatchNoDAO call
                ' that follows it stores 502.
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo

                If UpdateRec(Infoset) = False Then
                    Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                End If
            Else
                If QOI = "I" Then
                    MaxNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                End If
                If QOI = "C" Then
                    MaxNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                End If
                If QOI = "X" Then
                    MaxNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
                End If
                If QOI = "J" Then
                    MaxNo = Val(Infoset.Fields("JobNo").Value & "") + 1
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            End If
        End If
        ' Str adds a leading space to positive numbers, which Trim removes before the prefix is
        ' joined.
        Return (Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(MaxNo)))
    End Function

    ''' <summary>
    ''' Returns stock on hand for a part. With consignment off, it is the Product quantity whatever
    ''' Area says. With consignment on, "ALL" (any case) sums the part's area rows, any other
    ''' non-empty area returns that row alone, and a blank area returns 0. It seeks Prodset, CsgnSet
    ''' and csgnareaset, moving cursors the callers share.
    ''' </summary>
    Public Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        Dim lInstkQty As Single = 0

        If CsgnYN = False Then

            Prodset.Seek("=", CGPart)
            If Prodset.NoMatch = False Then
                lInstkQty = Val(Prodset.Fields.Item("InStkQty").Value & "")
            End If
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking ">=" with a Null area lands on the part's first area row. The loop then
                ' walks forward, comparing trimmed part codes, until the part changes or the table
                ' ends.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If CsgnSet.NoMatch = False Then
                    While Trim(CsgnSet.Fields.Item("Part").Value & "") = Trim(CGPart)
                        ' Areas with "#" in the name, areas missing from CsgnArea and areas
                        ' flagged Exclude are left out. For example, MAIN with 10, VAN#1 with 5
                        ' and an excluded SHOP with 3 total 10.
                        If InStr(CsgnSet.Fields.Item("Area").Value, "#") = 0 Then
                            csgnareaset.Seek("=", CsgnSet.Fields.Item("Area").Value)
                            If csgnareaset.NoMatch = False Then
                                If csgnareaset.Fields.Item("Exclude").Value = False Then
                                    lInstkQty = lInstkQty + Val(CsgnSet.Fields.Item("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        ' EOF is checked right after MoveNext, so the loop never reads fields past
                        ' the last row.
                        If CsgnSet.EOF Then Exit While
                    End While
                End If
            ElseIf Area > "" Then
                CsgnSet.Seek("=", CGPart, Area)
                If CsgnSet.NoMatch = False Then
                    lInstkQty = Val(CsgnSet.Fields.Item("InStkQty").Value & "")
                End If
            End If
        End If
        Return lInstkQty
    End Function

    ''' <summary>
    ''' Adds qty (negative to remove) to the ProdLcn row for the part, area and location, creating
    ''' the row if needed. A blank location changes nothing and still returns True; errors return
    ''' False with errorMessage set.
    ''' </summary>
    Public Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        Dim rs As Recordset
        Try
            If Trim(lcn) = "" Then
                Return True
            End If
            rs = Pbsdb.OpenRecordset("ProdLcn")
            rs.Index = "Part"

            rs.Seek("=", Part, Area, lcn)

            ' With no area given, a row stored with a Null CsgnArea is also accepted before a new
            ' row is added.
            If rs.NoMatch And Area = "" Then
                rs.Seek("=", Part, DBNull.Value, lcn)
            End If

            If rs.NoMatch = False Then
                If EditRec(rs) = False Then
                    Throw New Exception("Error UpdateLcn " & PBS.errorMessage)
                End If
            Else
                If AddNewRec(rs) = False Then
                    Throw New Exception("Error UpdateLcn " & PBS.errorMessage)
                End If
                rs.Fields("Part").Value = Part
                rs.Fields("CsgnArea").Value = Area
                rs.Fields("Location").Value = lcn
            End If
            rs.Fields("InStkQty").Value = Val(rs.Fields("InStkQty").Value & "") + qty
            ' LastUpdated uses the machine's date, unlike product rows, which take the Info
            ' table's PbsDate.
            rs.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            If UpdateRec(rs) = False Then
                Throw New Exception("Error UpdateLcn " & PBS.errorMessage)
            End If
            rs.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            closeRS(rs)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the tax code letters "A" to "H" to the matching TaxRate field of PBSInfo; any other
    ''' code gives 0. The Single rate is returned as text, so a rate of 12.5 comes back as "12.5".
    ''' </summary>
    Public Function TaxpcDAO(ByVal Cde As String) As String
        Dim TaxRate As Single = 0.0

        If Cde = "A" Then
            TaxRate = Val(Pbsinfoset.Fields.Item("TaxRateA").Value & "")
        End If
        If Cde = "B" Then
            TaxRate = Val(Pbsinfoset.Fields.Item("TaxRateB").Value & "")
        End If
        If Cde = "C" Then
            TaxRate = Val(Pbsinfoset.Fields.Item("TaxRateC").Value & "")
        End If
        If Cde = "D" Then
            TaxRate = Val(Pbsinfoset.Fields.Item("TaxRateD").Value & "")
        End If
        If Cde = "E" Then
            TaxRate = Val(Pbsinfoset.Fields.Item("TaxRateE").Value & "")
        End If
        If Cde = "F" Then
            TaxRate = Val(Pbsinfoset.Fields.Item("TaxRateF").Value & "")
        End If
        If Cde = "G" Then
            TaxRate = Val(Pbsinfoset.Fields.Item("TaxRateG").Value & "")
        End If
        If Cde = "H" Then
            TaxRate = Val(Pbsinfoset.Fields.Item("TaxRateH").Value & "")
        End If

        Return TaxRate
    End Function

    ''' <summary>
    ''' Uses the same letter-to-rate mapping, read from the first row of PbsinfoDS's first table.
    ''' That row must be filled before the call, or the lookup throws.
    ''' </summary>
    Public Function TaxPCSQL(ByVal Cde As String) As String
        Dim TaxRate As Single = 0.0

        If Cde = "A" Then
            TaxRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateA") & "")
        End If
        If Cde = "B" Then
            TaxRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateB") & "")
        End If
        If Cde = "C" Then
            TaxRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateC") & "")
        End If
        If Cde = "D" Then
            TaxRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateD") & "")
        End If
        If Cde = "E" Then
            TaxRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateE") & "")
        End If
        If Cde = "F" Then
            TaxRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateF") & "")
        End If
        If Cde = "G" Then
            TaxRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG") & "")
        End If
        If Cde = "H" Then
            TaxRate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateH") & "")
        End If

        Return TaxRate
    End Function

    ''' <summary>
    ''' Saves the pending edit or new record, retrying on any error. Attempts run while the counter
    ''' goes from 0 to 4: the first four failures each wait about a second and call DBEngine.Idle,
    ''' and a fifth failure returns False with errorMessage set. Success leaves errorMessage
    ''' cleared.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Recordset)
        Dim I As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Update(1, False)
                Return True
            Catch ex As Exception
                If I <= 3 Then
                    Delay()
                    ' Idle gives the engine a chance to finish pending background work before the
                    ' next attempt.
                    DBEngine.Idle()
                Else
                    errorMessage = ex.Message
                    Return False
                End If
            End Try
            I += 1
        End While
    End Function

    ''' <summary>
    ''' Starts a new record with the same five-attempt retry as UpdateRec. The record stays pending
    ''' until UpdateRec saves it.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Recordset)
        Dim I As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If I <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    errorMessage = ex.Message
                    Return False
                End If
            End Try
            I += 1
        End While
    End Function

    ''' <summary>
    ''' Puts the current record into edit mode, with up to five attempts in all as in UpdateRec. The
    ''' caller must save the changes with UpdateRec before moving to another record.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Recordset)
        Dim I As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If I <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    errorMessage = ex.Message
                    Return False
                End If
            End Try
            I += 1
        End While
    End Function

    ''' <summary>
    ''' Deletes the current record with the same retry pattern; the caller then moves off the
    ''' deleted row.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Recordset)
        Dim I As Integer = 0
        errorMessage = ""
        While True
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If I <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    errorMessage = ex.Message
                    Return False
                End If
            End Try
            I += 1
        End While
    End Function

    ''' <summary>
    ''' Pause used between retries; the call to wait(1) sleeps about 1.1 seconds.
    ''' </summary>
    Private Sub Delay()
        Dim StartTime As Integer

        wait(1)
        StartTime = Now.TimeOfDay.TotalSeconds
        While StartTime = Now.TimeOfDay.TotalSeconds
        End While
    End Sub

    ''' <summary>
    ''' Sleeps in 100 ms steps. The loop bound is inclusive, so wait(1) runs 11 steps (about 1.1 s)
    ''' and wait(0) runs one step.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        For r1 As Integer = 0 To seconds * 10
            Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Reports True in every case, so callers cannot tell whether the close worked. updateLcnDAO
    ''' relies on this to close a recordset that may never have opened.
    ''' </summary>
    Private Function closeRS(ByVal rs As Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Follows the same pattern for databases: any error, including one from an unopened database,
    ''' is ignored.
    ''' </summary>
    Private Function closeDB(ByVal db As Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes a value to a stock row field. For text fields (DAO type 10), the value is cut to the
    ''' field size, then trimmed, and a blank becomes Null: with size 10, "  ABCDEFGHIJKL" is cut to
    ''' "  ABCDEFGH" and stored as "ABCDEFGH". Other fields get the string and DAO converts it, so
    ''' numbers passed in arrive in their text form.
    ''' </summary>
    Private Sub Qtrn(ByRef tbl As Recordset, ByVal fld As String, ByVal Tvalue As String)
        If tbl.Fields(fld).Type = 10 Then
            If Trim(Tvalue) > "" Then
                tbl.Fields(fld).Value = Trim(Left(Tvalue, tbl.Fields(fld).Size))
            Else
                tbl.Fields(fld).Value = DBNull.Value
            End If
        Else
            tbl.Fields(fld).Value = Tvalue
        End If
    End Sub

    ''' <summary>
    ''' Adds qty to a numeric field of the current record, reading Null or empty as 0, so 5 plus 2.5
    ''' stores 7.5. The caller must have the record in edit or add mode.
    ''' </summary>
    Private Sub Qrec(ByVal tbl As Recordset, ByVal fld As String, ByVal SrchFor As String, ByVal qty As Double)
        tbl.Fields(fld).Value = Val(tbl.Fields(fld).Value & "") + qty
    End Sub

End Class
