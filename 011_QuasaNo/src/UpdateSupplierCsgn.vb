' Posts a supplier consignment receipt as an "SC" transaction into two Access databases through
' DAO, from a text payload holding one header table and one table of stock lines.
' ProcessTransaction decodes the payload into the pbsO and stkO row arrays. UpdateSupplierCsgnDAO
' then opens the recordsets, reconciles line UIDs on a repost, and blocks duplicates and date
' mismatches. Inside one DBEngine transaction it then runs the batch-number, stock, header,
' deleted-row, back-order and order-cleanup steps, in that order, and advances LastPostingUID. The
' class-level recordsets and their current positions are shared by every helper, so later steps
' depend on where earlier steps left them. Helpers report failure by returning False with the text
' in PBS.errorMessage, and the outcome reaches the caller through Status and its StatusChanged
' event.
Imports Microsoft.Office.Interop.Access.Dao
Imports GemBox.Spreadsheet

''' <summary>
''' An instance keeps state between calls: a new posting writes its allocated UID into _PostingUID,
''' so calling ProcessTransaction again on the same object takes the repost path unless PostingUID
''' is reset to 0 first.
''' </summary>
Class UpdateSupplierCsgn
    ''' <summary>
    ''' Raised from the Status setter, only when the new text differs from the current one, so
    ''' repeating the same message fires no second event.
    ''' </summary>
    Public Event StatusChanged(value As String)

    ''' <summary>
    ''' Each instance has its own engine, so SetOption calls made in the constructor act on this
    ''' engine before OpenRecordsets opens either database through it.
    ''' </summary>
    Private DBEngine As New DBEngine

    Private w As IO.StringWriter
    Private trnID As String
    Private UpdatedRecords As Integer
    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Private sqlInsertFields As String = ""
    ''' <summary>
    ''' Row 0 holds the column headings (checkUIDS searches stkO(0) for "idline"), and data rows
    ''' start at index 1. PBS.getO and PBS.putO read and write them by column name, so header values
    ''' are always fetched from row 1.
    ''' </summary>
    Private pbsO() As String
    ''' <summary>
    ''' The stock lines, one per element after the heading row. checkUIDS and PBS.putO can rewrite
    ''' their "uid" column in place before StkUpdateDAO reads them.
    ''' </summary>
    Private stkO() As String
    Private PBSDateDT As Date
    Private DueDateDT As Date
    Private EntryDateDT As Date
    Private PayDateDT As Date
    Private GLDateDT As Date
    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private GLInfoDS As New DataSet
    Private SupplierDS As New DataSet
    Private s As String
    Private c As String
    Private q As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False
    Private Pbsdb As Database
    Private Pbodb As Database
    Private Infoset As Recordset
    Private Pbsinfoset As Recordset
    Private Businfoset As Recordset
    Private Prodset As Recordset
    Private PGrphSet As Recordset
    Private CsgnGrphSet As Recordset
    Private GIStkSet As Recordset
    Private KitInvSet As Recordset
    Private PbsSet As Recordset
    Private PboSet As Recordset
    Private Suppset As Recordset
    Private SGrphset As Recordset
    Private Altset As Recordset
    Private CsgnSet As Recordset
    Private InvPmtSet As Recordset
    Private SOInvSet As Recordset
    Private StkOrderSet As Recordset
    Private GLInfoset As Recordset
    Private GLSet As Recordset
    Private GLTrnset As Recordset
    Private GLGrphset As Recordset
    Private GLTypeSet As Recordset
    Private csgnareaset As Recordset
    Private suppcsgnset As Recordset
    ''' <summary>
    ''' Holds -1 while the workspace transaction is open and 0 otherwise. The catch block in
    ''' UpdateSupplierCsgnDAO compares it with True, which Visual Basic converts to -1, so only an
    ''' open transaction is rolled back.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnGI As String
    Private CsgnIE As String
    Private CsgnIEFrom As String
    Private CsgnList As String
    Private CsgnFrom As String
    Private Recall As String
    Private PBSUser As String
    Private DueDate As String
    Private AuthCode As String
    Private SupplierCode As String
    Private DelDocket As Integer
    Private KitMfg As Integer
    Private GITfr As Integer
    Private BackOrders As Integer
    Private CsgnYN As Boolean
    Private DontUpdateSupplier As Boolean
    Private UpdateCurrentCost As Boolean
    Private rc As Boolean
    Private GSTIncPrice As Boolean
    Private RoundTo As Single
    Private PrimaryGSTRate As Single
    ''' <summary>
    ''' Batch number that forms the "SC" ID suffix. NextBatchNoDAO sets it, and StkUpdateDAO can
    ''' replace it on a recall edit. Because PbsupdateDAO runs after StkUpdateDAO, the header takes
    ''' whatever value the last processed line left here.
    ''' </summary>
    Private recBatchNo As Double
    Private NSCogs As Double
    Private PostingID As String
    ''' <summary>
    ''' Running total of the negative-stock cost variance across all lines in StkUpdateDAO.
    ''' PbsupdateDAO writes it to OtherCost, so it is only correct if the stock step has already
    ''' run.
    ''' </summary>
    Private NegVariance As Double
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets. When True, the transaction tables (PbsTrans, Stktrans)
    ''' are taken from PBO.Mdb instead of PBS.Mdb, and the JC release in DeleteBackOrdersDAO runs
    ''' against PBO.
    ''' </summary>
    Private Activated999 As Boolean = False
    ''' <summary>
    ''' Database file name used in SQL "in" clauses. It is a bare file name, so it resolves against
    ''' the current directory, which ProcessTransaction sets to dbLocation.
    ''' </summary>
    Private trn999DB As String = ""

    Private _dbLocation As String
    ''' <summary>
    ''' Folder that holds PBS.Mdb and PBO.Mdb. It is also made the current directory while a
    ''' transaction is processed, so relative "in" clauses find the right files.
    ''' </summary>
    Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set(value As String)
            _dbLocation = value
        End Set
    End Property

    Private _dxTransaction As String
    ''' <summary>
    ''' Encoded payload consumed by ProcessTransaction. UpdateSupplierCsgnDAO also writes it in full
    ''' into the error log when the posting fails.
    ''' </summary>
    Property dxTransaction As String
        Get
            Return _dxTransaction
        End Get
        Set(value As String)
            _dxTransaction = value
        End Set
    End Property

    Private _Status As String
    ''' <summary>
    ''' Progress text for the caller. Failures are reported as "!" followed by the message, and
    ''' success ends with "Completed...".
    ''' </summary>
    Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event is raised before the field is stored, so a handler that reads Status
            ' during StatusChanged still sees the previous text.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Private _TransactionID As String
    ''' <summary>
    ''' Filled by PbsupdateDAO with the header ID it writes, such as "SC1234", so the caller can
    ''' find the posted transaction.
    ''' </summary>
    Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    Private _PostingUID As Double
    ''' <summary>
    ''' Zero marks a new posting. A positive value marks a repost: it turns on checkUIDS, skips the
    ''' date and duplicate guards, and can raise LastPostingUID. A new posting replaces 0 with the
    ''' allocated UID.
    ''' </summary>
    Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
    Private _PriorPeriod As Boolean
    ''' <summary>
    ''' When True, the check that the payload's PbsDate matches the server's Info date is skipped
    ''' for a new posting.
    ''' </summary>
    Property PriorPeriod() As Boolean
        Get
            Return _PriorPeriod
        End Get
        Set(ByVal value As Boolean)
            _PriorPeriod = value
        End Set
    End Property

    ''' <summary>
    ''' Engine overrides apply only when DBVersion12.ini exists in the application base directory
    ''' and DBNoSettings.ini does not. Only existence is checked; neither file is read here.
    ''' </summary>
    Public Sub New()
        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()
        End If

    End Sub
    ''' <summary>
    ''' Starts from built-in defaults and optionally overrides three of them from DBSettings.ini.
    ''' The integer locals are option identifiers handed to DBEngine.SetOption. The settings applied
    ''' below use DBImplicitCommitSync, DBMaxBuffer and DBMaxLocksPerFile.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            Dim DBExclusiveAsyncDelay As Integer = 60
            Dim DBSharedAsyncDelay As Integer = 61
            Dim DBFlushTransactionTimeout As Integer = 66
            Dim DBUserCommitSync As Integer = 58
            Dim DBImplicitCommitSync As Integer = 59
            Dim DBLockRetry As Integer = 57
            Dim DBPageTimeout As Integer = 6
            Dim DBMaxLocksPerFile As Integer = 62
            Dim DBLockDelay As Integer = 63
            Dim DBRecycleLVs As Integer = 65
            Dim DBMaxBuffer As Integer = 8
            Dim DBMaxBufferSize As String = "4096"
            Dim DBMaxLocksPerFileSize As String = ""
            Dim DBImplicitCommitSynchronous As String = "yes"

            ' Only the first line of DBSettings.ini is read. It holds comma-separated key:value
            ' pairs, for example "dbmaxbuffersize:8192,dbimplicitcommitsync:no". Keys are compared
            ' in lower case, and unknown keys are ignored.
            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim KeyIn As String = ""
                Using fsLocal As New IO.FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Using srLocal As New IO.StreamReader(fsLocal)
                        KeyIn = srLocal.ReadLine
                        srLocal.Close()
                    End Using
                End Using
                ' An empty file makes ReadLine return Nothing, which compares as an empty string,
                ' so the defaults stand.
                If KeyIn > "" Then
                    Dim i As Integer = 0
                    ' A pair without a colon is skipped. Only the text between the first and
                    ' second colon is kept as the value, so "dbmaxbuffersize:8192:x" yields
                    ' "8192".
                    Dim splitStrings() As String = KeyIn.Split(",")
                    For i = 0 To splitStrings.Length - 1
                        If splitStrings(i).Split(":").Length >= 2 Then
                            If LCase(splitStrings(i).Split(":")(0)) = "dbmaxbuffersize" Then DBMaxBufferSize = Trim(splitStrings(i).Split(":")(1))
                            If LCase(splitStrings(i).Split(":")(0)) = "dbmaxlocksperfile" Then DBMaxLocksPerFileSize = Trim(splitStrings(i).Split(":")(1))
                            If LCase(splitStrings(i).Split(":")(0)) = "dbimplicitcommitsync" Then DBImplicitCommitSynchronous = Trim(splitStrings(i).Split(":")(1))
                        End If
                    Next i

                End If
            End If
            ' Only the exact lowercase text "yes" or "no" is passed to the engine. Any other
            ' value, such as "Yes", leaves the option unset rather than falling back to the
            ' default.
            If DBImplicitCommitSynchronous = "yes" Or DBImplicitCommitSynchronous = "no" Then DBEngine.SetOption(DBImplicitCommitSync, DBImplicitCommitSynchronous)
            ' The buffer size defaults to "4096" and is applied whenever the text is non-empty,
            ' after conversion with Val.
            If DBMaxBufferSize > "" Then DBEngine.SetOption(DBMaxBuffer, Val(DBMaxBufferSize))
            ' The lock limit is applied only above 9500. The default "" gives Val 0, so nothing is
            ' set unless the file supplies a value; "9000" is ignored and "20000" is applied.
            If Val(DBMaxLocksPerFileSize) > 9500 Then DBEngine.SetOption(DBMaxLocksPerFile, Val(DBMaxLocksPerFileSize))

        Catch ex As Exception
            ' Errors are logged and swallowed, so the constructor still completes. Options already
            ' set before the failure remain in effect on the engine.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Saves the current directory, switches to dbLocation for the duration of the posting, and
    ''' restores the directory in Finally, whatever the outcome.
    ''' </summary>
    Sub ProcessTransaction()
        Dim c As String = CurDir()
        Try
            Dim s As String = _dxTransaction
            ChDir(dbLocation)
            ' ChDir does not change the active drive, so for a path such as "D:\Data" the drive is
            ' switched as well. A UNC path has no colon in position 2 and skips this.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            If s > "" Then
                ' Undoes the payload's escaping. The single characters are replaced first and then
                ' the two-character markers become PBS's separators, so "A^B" arrives as "A&B".
                s = s.Replace("^", "&").Replace("`", "<")
                s = s.Replace("~~", PBS.splitTables)
                s = s.Replace("~_", PBS.splitColumns)
                s = s.Replace("~|", PBS.splitRows)
                ' Table 0 is the header and table 1 is the lines. A payload with no table
                ' separator has no element 1, so the index error is caught below and reported as
                ' "!" plus the message.
                Dim sTables() As String = s.Split(PBS.splitTables)
                pbsO = sTables(0).Split(PBS.splitRows)
                stkO = sTables(1).Split(PBS.splitRows)
                ' Posting errors are handled inside UpdateSupplierCsgnDAO and reported through
                ' Status, so the catch here mainly sees decoding failures.
                UpdateSupplierCsgnDAO()
            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
        Finally
            ' Drive first, then directory, mirroring the switch above so ChDir lands on the saved
            ' path.
            If Mid(c, 2, 1) = ":" Then ChDrive(Mid(c, 1, 1))
            ChDir(c)
        End Try
    End Sub
    ''' <summary>
    ''' Before a repost, makes sure each line's uid still points at its own Stktrans row in PBO. For
    ''' every line with a positive uid and an idline of at least three colon parts, a uid that is
    ''' missing or now belongs to another ID, line number or part is replaced with the uid found
    ''' through the IDLine index. Returns False with PBS.errorMessage set when a line cannot be
    ''' found or a recalled header UID fails the supplier check.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        If stkO.Length = 0 Then Return True
        ' Only row 1's uid is tested, so the whole check is skipped when the first line carries
        ' uid 0, even if later rows carry uids.
        If Val(PBS.getO(stkO, 1, "uid")) = 0 Then Return True
        If InStr(LCase(stkO(0)), "idline") = 0 Then Return True
        checkUIDS = True
        Dim i As Integer
        Dim v As String = ""
        Dim d As String = ""
        Dim l As Integer = 0
        ' Table-type recordset on PBO's Stktrans, needed for the composite IDLine index seek. It
        ' is closed after the Try block, whether or not the check failed.
        Dim RSPbstkset As Recordset = Pbodb.OpenRecordset("Stktrans")
        Dim id As String
        RSPbstkset.Index = "IDLine"
        Try
            For i = 1 To stkO.Length - 1
                id = Trim(PBS.getO(stkO, i, "idline"))
                ' The idline has the form ID:second-key:line. For example, "SO55::2" gives
                ' v="SO55", d="" and l=2. Values with fewer than three parts are left as they are.
                If id.Split(":").Length > 2 Then
                    Dim suid As Double = Val(PBS.getO(stkO, i, "uid"))
                    If suid > 0 Then
                        v = id.Split(":")(0)
                        d = Trim(id.Split(":")(1))
                        l = Val(id.Split(":")(2))
                        ' Lines with a blank ID or a zero or non-numeric line number keep their
                        ' uid unchanged.
                        If Trim(v) > "" And l > 0 Then
                            ' StkOrderSet has its UID index set in OpenRecordsets, which is why
                            ' UpdateSupplierCsgnDAO calls this method only after opening the
                            ' recordsets.
                            StkOrderSet.Seek("=", suid)
                            If StkOrderSet.NoMatch Then
                                ' An empty second key is sought as Null, matching rows whose
                                ' middle key field holds Null rather than an empty string.
                                If d = "" Then
                                    RSPbstkset.Seek("=", v, DBNull.Value, l)
                                Else
                                    RSPbstkset.Seek("=", v, d, l)
                                End If
                                If RSPbstkset.NoMatch Then
                                    PBS.errorMessage = "Retrieved transaction ID: " & v & " Lne:" & Str(l) & " not found..."
                                    Throw New Exception(PBS.errorMessage)
                                Else
                                    PBS.putO(stkO, i, "uid", Val(RSPbstkset.Fields("uid").Value & ""))
                                End If
                            ElseIf StkOrderSet.Fields("id").Value <> v Or Not Val(StkOrderSet.Fields("lne").Value & "") = l Or Not Trim(StkOrderSet.Fields("part").Value & "") = Trim(PBS.getO(stkO, i, "part")) Then
                                If d = "" Then
                                    RSPbstkset.Seek("=", v, DBNull.Value, l)
                                Else
                                    RSPbstkset.Seek("=", v, d, l)
                                End If
                                If RSPbstkset.NoMatch Then
                                    PBS.errorMessage = "Retrieved transaction ID: " & v & " Lne:" & Str(l) & " not found..."
                                    Throw New Exception(PBS.errorMessage)
                                Else
                                    PBS.putO(stkO, i, "uid", Val(RSPbstkset.Fields("uid").Value & ""))
                                End If
                            End If
                        End If
                    End If
                End If
            Next i
            ' For a recall ("R"), the header UID must exist in PbsSet and belong to the same
            ' supplier. Otherwise the repost is refused before anything is written.
            If Trim(PBS.getO(pbsO, 1, "Recall")) = "R" And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then
                ' This switches PbsSet to its UID index. PbsupdateDAO sets the same index again
                ' before its own seek, so the change is harmless there.
                PbsSet.Index = "UID"
                PbsSet.Seek("=", Trim(PBS.getO(pbsO, 1, "UID")))
                If Not PbsSet.NoMatch Then
                    If Not Trim(PbsSet.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                        PBS.errorMessage = "!Recalled Goods Incorrect UID ..."
                        Throw New Exception(PBS.errorMessage)
                    End If
                Else
                    PBS.errorMessage = "!Recalled Goods Incorrect UID ..."
                    Throw New Exception(PBS.errorMessage)
                End If
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' The catch block stores the message for the caller, which turns a False result into
            ' an exception before the transaction starts.
            PBS.errorMessage = ex.Message
            checkUIDS = False
        End Try
        RSPbstkset.Close()
    End Function
    ''' <summary>
    ''' Drives one posting from start to finish and owns the transaction. All reads that can reject
    ''' the posting happen before BeginTrans. Every step after it either returns True or throws,
    ''' which sends control to the rollback in the catch block.
    ''' </summary>
    Private Sub UpdateSupplierCsgnDAO()
        Try
            ' Reset so that a failure before BeginTrans does not trigger a rollback of a
            ' transaction that was never opened.
            DBBeginTrans = 0
            ' Must run first: checkUIDS, the Info and GLInfo reads, and every later step use the
            ' recordsets and indexes it prepares.
            OpenRecordsets()
            If _PostingUID > 0 Then
                If Not checkUIDS() Then
                    Throw New Exception(PBS.errorMessage)
                End If
            End If
            ' Header values are copied into fields here because the later step functions read them
            ' from there instead of from pbsO.
            CsgnGI = PBS.getO(pbsO, 1, "CsgnGI")
            CsgnList = PBS.getO(pbsO, 1, "CsgnList")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            DelDocket = Val(PBS.getO(pbsO, 1, "DelDocket"))
            Recall = PBS.getO(pbsO, 1, "Recall")
            KitMfg = Val(PBS.getO(pbsO, 1, "KitMfg"))
            GITfr = Val(PBS.getO(pbsO, 1, "GITfr"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            ' Forced True for every posting, so PbsupdateDAO always marks the header as Internal.
            DontUpdateSupplier = True
            ' Accepts "1" or "true" in any letter case. Any other text, including "yes", leaves
            ' current-cost updates off.
            If PBS.getO(pbsO, 1, "UpdateCurrentCost") = "1" Or LCase(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = "true" Then UpdateCurrentCost = True Else UpdateCurrentCost = False
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' Assigning a database Null to a Date fails here, so a missing Info PbsDate aborts the
            ' posting before any write.
            PBSDateDT = Infoset.Fields("PbsDate").Value
            ' The payload's DueDate text is converted to a Date. Text that does not parse as a
            ' date throws and ends the posting.
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            ' GLDateDT is replaced only when GLDate holds a date. Otherwise it keeps its previous
            ' value.
            If IsDate(GLInfoset.Fields("GLDate").Value) Then GLDateDT = GLInfoset.Fields("GLDate").Value


            ' The flag is converted through a string. A True field gives "True", but a Null field
            ' gives "", which does not convert to Boolean and throws.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            ' Applies only to new postings outside a prior period, and only when both dates parse.
            ' Server and menu dates that differ by even one day stop the posting, and the message
            ' shows both dates.
            If _PostingUID = 0 And IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PBSDateDT) And Not _PriorPeriod Then
                Dim MenuDate As Date = PBS.getO(pbsO, 1, "PbsDate")
                If PBSDateDT <> MenuDate Then
                    Throw New Exception("Server Date: " & PBSDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & MenuDate.ToString("dd/MMM/yyyy"))
                End If
            End If
            ' Duplicate guard, applied to new postings only. It takes the most recent SC row for
            ' this supplier and due date and rejects the receipt if that row has the same BatchID.
            ' The BatchID test is a string comparison: "" and "0" skip the guard, while "00" or
            ' "12" apply it.
            If _PostingUID = 0 Then
                Dim sSql As String
                ' Reads the most recent SC header from the file named by trn999DB. The due date is
                ' written as a #dd/MMM/yyyy# literal so the month name keeps day and month
                ' unambiguous.
                sSql = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from Pbstrans in " & trn999DB & " where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                sSql = sSql & "and SuppCode ='" & SqlQuote(PBS.getO(pbsO, 1, "SuppCode")) & "' and trntype = 'SC' order By UID Desc"
                Dim RSPbstrn As Recordset = Pbsdb.OpenRecordset(sSql)
                If RSPbstrn.RecordCount > 0 Then
                    If Trim(RSPbstrn.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                        If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(RSPbstrn.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                                Throw New Exception("Duplicate: This Goods In has already processed so it was not updated again. If this continues to happen please advise Northwind Systems...")
                            End If
                        End If
                    End If
                End If
                RSPbstrn.Close()
            End If
            ' From here until CommitTrans, all writes to both databases form one workspace
            ' transaction, because both databases were opened through this DBEngine.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Info..."
            ' The batch number is allocated first because the stock lines and the header both
            ' build their "SC" IDs from recBatchNo.
            If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)

            Status = "Updating Products..."
            ' Stock runs before the header because it accumulates NegVariance and can replace
            ' recBatchNo on a recall, and the header stores both values.
            If Not StkUpdateDAO() Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

            Status = "Updating Transaction..."
            If Not PbsupdateDAO() Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

            ' Removed order lines are processed after the header. Each one lowers the on-order
            ' totals of the products and areas that StkUpdateDAO may already have edited.
            If Not StkDeleteRowsDAO() Then Throw New Exception("Error-StkDeleteRows " & PBS.errorMessage)

            Status = "Updating BackOrders..."
            If Not DeleteBackOrdersDAO() Then Throw New Exception("Error-DeleteBackOrders() " & PBS.errorMessage)
            ' DeleteOrderDAO returns nothing. Any exception it raises still reaches the catch
            ' block and rolls everything back.
            DeleteOrderDAO()

            Status = "Finalising Update ..."
            ' A new posting increments LastPostingUID and takes the result as its UID. A repost
            ' raises the counter to its own UID only when that UID is higher.
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            If _PostingUID = 0 Then
                ' For example, a counter of 41 becomes 42 and the posting takes UID 42. A repost
                ' with UID 50 raises the counter to 50, while a repost with UID 30 leaves it at
                ' 42.
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            ElseIf _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then
                Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)

            Status = "Finalising Update ..."

            ' The flag is cleared before committing, so from here on the catch block does not call
            ' Rollback.
            DBBeginTrans = 0
            DBEngine.CommitTrans(0)
            ' Runs after the commit and outside the transaction. For "E" postings it deletes the
            ' Stktrans rows marked "XX" and any of the supplier's SO headers left with no lines.
            ' Errors in this cleanup are ignored.
            If Recall = "E" Then
                Try
                    Pbodb.Execute("Delete from Stktrans where ID = 'XX'")
                Catch ex As Exception

                End Try
                ' The LEFT join keeps headers that have no matching Stktrans rows and counts them
                ' as 0 Lines. Those are the headers deleted below.
                Dim sPbsSQL As String = "select pbstrans.id, count(stktrans.uid) as Lines from pbstrans LEFT join stktrans on pbstrans.id = stktrans.id where pbstrans.suppcode = '" & SqlQuote(SupplierCode) & "' and Pbstrans.TrnType='SO' group by pbstrans.id"
                Dim RSPbsSetForTest As Recordset = Pbodb.OpenRecordset(sPbsSQL)
                Try
                    ' PboSet is switched to its ID index so it can be sought by the order ID taken
                    ' from the query.
                    PboSet.Index = "ID"
                    If RSPbsSetForTest.RecordCount > 0 Then
                        RSPbsSetForTest.MoveFirst()
                        Do While Not RSPbsSetForTest.EOF
                            If Val(RSPbsSetForTest.Fields("Lines").Value & "") = 0 Then
                                PboSet.Seek("=", Trim(RSPbsSetForTest.Fields("ID").Value & ""))
                                If Not PboSet.NoMatch Then DeleteRec(PboSet)
                            End If
                            RSPbsSetForTest.MoveNext()
                        Loop
                    End If
                Catch ex As Exception

                End Try
                RSPbsSetForTest.Close()
            End If
            ' A close failure here reports an error status even though the posting has already
            ' been committed.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            Status = "Completed..."

        Catch ex As Exception
            ' The whole encoded payload is appended to the log entry, so a failed posting can be
            ' inspected and replayed.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            If DBBeginTrans = True Then DBEngine.Rollback()
            ' CloseRecordsets tolerates recordsets that were never opened: it logs its own
            ' exception and returns False, and the result is not checked here.
            Call CloseRecordsets()
            Status = "!" & ex.Message
        End Try

    End Sub
    ''' <summary>
    ''' Opens both databases shared and writable, using the password held in PBS.dbPwd, and opens
    ''' table-type recordsets so that Index and Seek can be used throughout. Recordsets opened later
    ''' in the class are only valid if this has completed first.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        ' Read before the transaction tables are opened, because it decides which database PbsSet
        ' and GIStkSet come from.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If
        If Not Activated999 Then
            ' Header and line recordsets follow Activated999. PboSet and StkOrderSet, opened
            ' below, always come from PBO.Mdb, where the supplier orders are held.
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            GIStkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            GIStkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        SGrphset = Pbsdb.OpenRecordset("SuppGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        KitInvSet = Pbsdb.OpenRecordset("Kit")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        suppcsgnset = Pbsdb.OpenRecordset("SuppCsgn")

        ' The index names set here decide the key order of every Seek below. For example,
        ' PartSuppCode is sought as part, area, supplier, and ProdCsgn's Part index as part, area.
        suppcsgnset.Index = "PartSuppCode"
        csgnareaset.Index = "Area"
        StkOrderSet.Index = "UID"
        SOInvSet.Index = "SOPart"
        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        GIStkSet.Index = "UID"
        PGrphSet.Index = "Part"
        CsgnGrphSet.Index = "Part"
        CsgnSet.Index = "Part"
        SGrphset.Index = "SuppCode"
        Altset.Index = "ProdSupp"
        KitInvSet.Index = "KitCode"
        InvPmtSet.Index = "Reference"
        ' The settings tables are read from their first row only, so each is positioned there once
        ' and then only read or edited in place.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
        ' The GL recordsets are opened and indexed alongside the rest. Among them, only GLInfoset
        ' is read during a posting.
        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
        GLSet = Pbsdb.OpenRecordset("Gledger")
        GLSet.Index = "GLCode"
        GLTrnset = Pbsdb.OpenRecordset("GlTrn")
        GLTrnset.Index = "ID"
        GLGrphset = Pbsdb.OpenRecordset("GlGrph")
        GLGrphset.Index = "GLCode"
        GLTypeSet = Pbsdb.OpenRecordset("GLType")
        GLTypeSet.Index = "GLType"
    End Sub
    ''' <summary>
    ''' Closes everything in a fixed order and stops at the first failure, but both databases are
    ''' always closed. It is also called from the catch block, so after a partial open it returns
    ''' False instead of throwing.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Suppset.Close()
            Prodset.Close()
            PbsSet.Close()
            GIStkSet.Close()
            PGrphSet.Close()
            CsgnGrphSet.Close()
            SGrphset.Close()
            Altset.Close()
            CsgnSet.Close()
            InvPmtSet.Close()
            SOInvSet.Close()
            PboSet.Close()
            StkOrderSet.Close()
            KitInvSet.Close()
            csgnareaset.Close()
            suppcsgnset.Close()
            GLInfoset.Close()
            GLSet.Close()
            GLTrnset.Close()
            GLGrphset.Close()
            GLTypeSet.Close()
            ' The databases are closed last, after every recordset that belongs to them. The
            ' Finally block closes them again through closeDB, which ignores the error on an
            ' already-closed or unopened database.
            Pbsdb.Close()
            Pbodb.Close()
            CloseRecordsets = True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        Finally
            closeDB(Pbsdb)
            closeDB(Pbodb)
        End Try
    End Function
    ''' <summary>
    ''' With DelDocket equal to 2, no counter is advanced and recBatchNo keeps whatever value it
    ''' already held. Any other value draws and saves the next number.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        Try
            If DelDocket <> 2 Then recBatchNo = NextBatchNoDAO(-1)
            InfoUpdateDAO = True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    Function SuppUpdateDAO() As Boolean
        Try
            SuppUpdateDAO = True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the SC header row. An "E" recall first deletes the matching SO header. An "R" recall
    ''' edits the existing header found by UID, and any other posting adds a new one. Optional
    ''' payload fields are copied only when non-blank and are cut to the column size. When DelDocket
    ''' is 0, a matching InvPmt row is added as well.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean

        Try
            ' Leaves Suppset on the supplier. The BillTo, Phone, Fax, Account, NoGL and KitMfg
            ' reads below all come from this record.
            Suppset.Seek("=", SupplierCode)
            If Suppset.NoMatch Then
                Throw New Exception("Error PbsUpdate Supplier: " & SupplierCode & " not Found")
            End If
            ' An "E" posting without back orders deletes the SO header whose ID is "SO" plus the
            ' order number, for example "SO778".
            If Recall = "E" And BackOrders = 0 Then
                If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
                    PboSet.Index = "ID"
                    PboSet.Seek("=", "SO" & Trim(PBS.getO(pbsO, 1, "OrderNo")))
                    If Not PboSet.NoMatch Then
                        If DeleteRec(PboSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                    End If
                End If
            End If
            ' A recall keeps its existing header row, but the ID is still overwritten below with
            ' "SC" and the current recBatchNo.
            If Recall = "R" And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then
                PbsSet.Index = "UID"
                PbsSet.Seek("=", Trim(PBS.getO(pbsO, 1, "UID")))
                If Not PbsSet.NoMatch Then
                    If EditRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " & PBS.errorMessage)
                Else
                    Throw New Exception("Error PbsUpdate - Del Dkt with UID " & Trim(PBS.getO(pbsO, 1, "UID")) & " not found...")
                End If
            Else
                If AddNewRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " & PBS.errorMessage)
            End If
            ' BillTo precedence: the payload's BillTo wins, then the supplier's BillTo, then the
            ' supplier code itself. Each assignment overwrites the one before it.
            PbsSet.Fields("SuppCode").Value = SupplierCode
            PbsSet.Fields("BillTo").Value = SupplierCode
            If Trim(Suppset.Fields("BillTo").Value & "") > "" Then PbsSet.Fields("Billto").Value = Trim(Suppset.Fields("BillTo").Value & "")
            ' Mid(…, 1, Size) truncates to the column width. A 40-character BillTo in a
            ' 30-character column keeps its first 30 characters.
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then _
            PbsSet.Fields("BillTo").Value = Mid(Trim(PBS.getO(pbsO, 1, "BillTo")), 1, PbsSet.Fields("BillTo").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then _
            PbsSet.Fields("Name").Value = Mid(Trim(PBS.getO(pbsO, 1, "Name")), 1, PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then _
            PbsSet.Fields("Address1").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address1")), 1, PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then _
            PbsSet.Fields("Address2").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address2")), 1, PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then _
            PbsSet.Fields("Address3").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address3")), 1, PbsSet.Fields("Address3").Size)
            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then _
            PbsSet.Fields("OrderNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "OrderNo")), 1, PbsSet.Fields("OrderNo").Size)
            If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then _
            PbsSet.Fields("InvNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "InvNo")), 1, PbsSet.Fields("InvNo").Size)
            If Trim(PBS.getO(pbsO, 1, "EnterBy")) > "" Then _
            PbsSet.Fields("EnterBy").Value = Mid(Trim(PBS.getO(pbsO, 1, "EnterBy")), 1, PbsSet.Fields("EnterBy").Size)
            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then _
            PbsSet.Fields("GLCode").Value = Mid(Trim(PBS.getO(pbsO, 1, "GLCode")), 1, PbsSet.Fields("GLCode").Size)
            If Trim(PBS.getO(pbsO, 1, "SOReference")) > "" Then _
            PbsSet.Fields("Reference").Value = Mid(Trim(PBS.getO(pbsO, 1, "SOReference")), 1, PbsSet.Fields("Reference").Size)
            ' Same truncation done with Left. Cartons and Weight are stored as the payload text,
            ' cut to the field size.
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            If Trim(PBS.getO(pbsO, 1, "Courier")) > "" Then PbsSet.Fields("Courier").Value = Left(Trim(PBS.getO(pbsO, 1, "Courier")), PbsSet.Fields("Courier").Size)
            If Trim(PBS.getO(pbsO, 1, "ConNote")) > "" Then PbsSet.Fields("ConNote").Value = Left(Trim(PBS.getO(pbsO, 1, "ConNote")), PbsSet.Fields("ConNote").Size)
            If Trim(PBS.getO(pbsO, 1, "Cartons")) > "" Then PbsSet.Fields("Cartons").Value = Left(Trim(PBS.getO(pbsO, 1, "Cartons")), PbsSet.Fields("Cartons").Size)
            If Trim(PBS.getO(pbsO, 1, "Weight")) > "" Then PbsSet.Fields("Weight").Value = Left(Trim(PBS.getO(pbsO, 1, "Weight")), PbsSet.Fields("Weight").Size)
            If Trim(PBS.getO(pbsO, 1, "InvoicedBy")) > "" Then _
            PbsSet.Fields("InvoicedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "InvoicedBy")), PbsSet.Fields("InvoicedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "PackedBy")) > "" Then _
            PbsSet.Fields("PackedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "CheckedBy")) > "" Then _
            PbsSet.Fields("CheckedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "CheckedBy")), PbsSet.Fields("CheckedBy").Size)
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            ' Str puts a leading space before positive numbers, which Trim removes, so batch 1234
            ' gives "SC1234".
            PbsSet.Fields("ID").Value = "SC" & Trim(Str(recBatchNo))
            PostingID = PbsSet.Fields("Id").Value

            ' Exposed through TransactionID so the caller can locate the header it just posted.
            _TransactionID = PbsSet.Fields("Id").Value

            PbsSet.Fields("Trntype").Value = "SC"
            PbsSet.Fields("SubTotal").Value = Val(PBS.getO(pbsO, 1, "SubTotal"))
            PbsSet.Fields("NSCOGS").Value = NSCogs
            PbsSet.Fields("Freight").Value = Val(PBS.getO(pbsO, 1, "Freight"))
            PbsSet.Fields("SalesTax").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
            PbsSet.Fields("GST").Value = 0
            PbsSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
            ' Total comes straight from the payload. It is not recomputed from SubTotal, Freight
            ' and SalesTax.
            PbsSet.Fields("Total").Value = Val(PBS.getO(pbsO, 1, "Total"))
            PbsSet.Fields("NoGL").Value = False
            PbsSet.Fields("Unpaid").Value = 0
            ' The header is recorded as fully settled: Paid equals Total and Unpaid is 0.
            PbsSet.Fields("Paid").Value = Val(PBS.getO(pbsO, 1, "Total"))

            PbsSet.Fields("NoGL").Value = True
            If DontUpdateSupplier Then PbsSet.Fields("Internal").Value = True
            PbsSet.Fields("date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now()
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("DelAd1").Value = Mid(Suppset.Fields("Phone").Value & "", 1, PbsSet.Fields("DelAd1").Size)
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("DelAd2").Value = Mid(Suppset.Fields("Fax").Value & "", 1, PbsSet.Fields("DelAd2").Size)
            If Trim(Suppset.Fields("Account").Value & "") > "" Then PbsSet.Fields("DelAd3").Value = Mid(Suppset.Fields("Account").Value & "", 1, PbsSet.Fields("DelAd3").Size)
            PbsSet.Fields("BatchNo").Value = recBatchNo
            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Mid(PBS.getO(pbsO, 1, "GLCode"), 1, PbsSet.Fields("GLCode").Size)
            If Trim(PBSUser) > "" Then PbsSet.Fields("UserID").Value = Mid(PBSUser, 1, PbsSet.Fields("UserID").Size)

            PbsSet.Fields("DontPost").Value = False
            PbsSet.Fields("Suspended").Value = False
            PbsSet.Fields("OtherCost").Value = NegVariance
            ' The header is kept out of posting when the supplier is flagged NoGL or KitMfg, or
            ' when InvNo is exactly "DEL DKT".
            If Suppset.Fields("nogl").Value = True Or Suppset.Fields("KitMfg").Value = True Or PBS.getO(pbsO, 1, "InvNo") = "DEL DKT" Then
                PbsSet.Fields("DontPost").Value = True
                PbsSet.Fields("filestatus").Value = "Y"
                PbsSet.Fields("Suspended").Value = True
            End If

            ' The filestatus assignment is unconditional, so every header ends with filestatus
            ' "Y", whichever branch above ran.
            PbsSet.Fields("filestatus").Value = "Y"
            PbsSet.Fields("EnteredFrom").Value = "SC"
            PbsSet.Fields("Source").Value = "v12"
            ' A non-blank payload Reference replaces the SOReference stored above, and it is
            ' written without truncation.
            If PBS.getO(pbsO, 1, "Reference") > "" Then PbsSet.Fields("Reference").Value = PBS.getO(pbsO, 1, "Reference")

            ' In consignment mode Area is the list area and Arrival is the consignment warehouse.
            ' Otherwise the warehouse goes into Area.
            If CsgnYN Then
                If CsgnList > "" Then PbsSet.Fields("Area").Value = CsgnList
                If CsgnWH > "" Then PbsSet.Fields("Arrival").Value = CsgnWH
            Else
                If CsgnWH > "" Then PbsSet.Fields("Area").Value = CsgnWH
            End If
            PbsSet.Fields("GLUpdateStock").Value = True
            If PBS.fnTrue(PBS.getO(pbsO, 1, "PriorPeriodGI")) Then
                PbsSet.Fields("Reason").Value = "PriorPeriodGI"
            End If
            If UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)

            ' Only a DelDocket value of 0 creates the payment row, so dockets of type 1 or 2 leave
            ' InvPmt untouched.
            If DelDocket = 0 Then
                If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("ApplyDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("CustSupp").Value = Trim(Suppset.Fields("SuppCode").Value & "")
                ' CustSupp follows the same precedence as BillTo on the header: the payload's
                ' BillTo, then the supplier's BillTo, then the supplier code.
                If Trim(Suppset.Fields("BillTo").Value & "") > "" Then InvPmtSet.Fields("CustSupp").Value = Trim(Suppset.Fields("BillTo").Value & "")
                If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then InvPmtSet.Fields("CustSupp").Value = PBS.getO(pbsO, 1, "BillTo")
                ' The reference has the form "SC" + supplier + "-" + InvNo. Supplier "ABC" with
                ' invoice "9001" gives "SCABC-9001", cut to the column size.
                If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Reference").Value = Mid("SC" & SupplierCode & "-" & Trim(PBS.getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Reference").Size)
                InvPmtSet.Fields("Amount").Value = Val(PBS.getO(pbsO, 1, "Total"))
                If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Invno").Value = Mid(Trim(PBS.getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Invno").Size)
                InvPmtSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "SalesTax"))
                InvPmtSet.Fields("Batch").Value = recBatchNo
                If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then InvPmtSet.Fields("GLCode").Value = PBS.getO(pbsO, 1, "GLCode")
                If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)


            End If

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies each payload line to stock. It adjusts product and supplier-consignment quantities
    ''' by the change in received quantity, and refreshes costs and sell prices unless the posting
    ''' is a transfer or kit build. In consignment mode it also updates the area rows and bin
    ''' locations, then writes or rewrites the Stktrans line. It returns False on the first failure.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Dim NewCurCost As Double
        Dim AveQty As Single
        Dim InStkQty As Single
        Dim PartAmount As Double = 0
        Dim CGPart As String
        Dim WHArea As String
        ' Remembered before the loop because WHQty on each written line reports the quantity held
        ' in the list area.
        WHArea = CsgnList
        StkUpdateDAO = True
        ' Both totals start from zero on each run, so a retried posting does not carry the
        ' previous run's variance forward.
        NSCogs = 0
        NegVariance = 0
        Try
            For tt = 1 To stkO.Length - 1
                ' A string comparison with 20 spaces: "ABC" sorts above it and is processed, while
                ' an empty part does not and the row is skipped.
                If PBS.getO(stkO, tt, "Part") > Space(20) Then
                    CGPart = PBS.getO(stkO, tt, "Part")
                    PartAmount = 0
                    ' Lines whose part is not in Product are skipped silently: no stock change and
                    ' no Stktrans row.
                    Prodset.Seek("=", CGPart)
                    If Not Prodset.NoMatch Then
                        ' Supp is the quantity received on this line, Nett its amount, and PreTax
                        ' the unit cost used as the new cost.
                        Dim suppadjust As Single = Val(PBS.getO(stkO, tt, "Supp"))
                        Dim suppamount As Double = Val(PBS.getO(stkO, tt, "Nett"))
                        If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        NewCurCost = Val(PBS.getO(stkO, tt, "PreTax"))
                        Dim trnFreight As Double = 0
                        Dim SuppOldQty As Single = 0
                        Dim SuppOldVal As Double = 0
                        ' On a recall the earlier received quantity is read back, so that only the
                        ' difference is applied. A line first received as 10 and now 12 adds 2.
                        If Recall = "R" Then
                            If Val(PBS.getO(stkO, tt, "UID")) > 0 Then
                                GIStkSet.Seek("=", Val(PBS.getO(stkO, tt, "UID")))
                                If Not GIStkSet.NoMatch Then
                                    SuppOldQty = Val(GIStkSet.Fields("Supp").Value & "")
                                    SuppOldVal = Val(GIStkSet.Fields("Supp").Value & "") * Val(GIStkSet.Fields("Price").Value & "")
                                    If Businfoset.Fields("ShowSODate").Value = True Then Prodset.Fields("SuppordDate").Value = System.DBNull.Value
                                End If
                            End If
                        End If
                        ' The average cost and quantity are captured before the product row is
                        ' changed. The variance and average-cost rules below compare against these
                        ' earlier values.
                        Dim CurAveCost As Single = Val(Prodset.Fields("AveCost").Value & "")
                        Dim CurrentQty As Single = Val(Prodset.Fields("InStkQty").Value & "")
                        ' For example, 8 in stock, 12 received and 10 previously received gives 8
                        ' + (12 - 10) = 10.
                        Dim itemCount As Single = CurrentQty + (suppadjust - SuppOldQty)
                        Prodset.Fields("InstkQty").Value = itemCount
                        Prodset.Fields("SuppCsgnQty").Value = Val(Prodset.Fields("SuppCsgnQty").Value & "") + (suppadjust - SuppOldQty)
                        ' The Null area selects the supplier's whole-of-stock row in SuppCsgn,
                        ' which is separate from the per-area row handled in consignment mode
                        ' below.
                        suppcsgnset.Seek("=", CGPart, DBNull.Value, Trim(PBS.getO(pbsO, 1, "SuppCode")))
                        If suppcsgnset.NoMatch Then
                            If AddNewRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)
                            suppcsgnset.Fields("Part").Value = CGPart
                            suppcsgnset.Fields("CsgnArea").Value = DBNull.Value
                            suppcsgnset.Fields("SuppCode").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
                        Else
                            If EditRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)
                        End If
                        ' Value moves by the quantity change times the unit cost before freight. A
                        ' change of 5 at 2.00 adds 10.00.
                        suppcsgnset.Fields("InStkQty").Value = Val(suppcsgnset.Fields("InStkQty").Value & "") + (suppadjust - SuppOldQty)
                        suppcsgnset.Fields("InStkVal").Value = Val(suppcsgnset.Fields("InStkVal").Value & "") + ((suppadjust - SuppOldQty) * NewCurCost)
                        If UpdateRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)
                        ' The old preferred supplier is captured before PrefSupp is overwritten,
                        ' because the current-cost rule further down needs the earlier value.
                        Dim OldPrefSupp As String = Trim(Prodset.Fields("PrefSupp").Value & "")
                        Prodset.Fields("PrefSupp").Value = SupplierCode

                        If Not GITfr = 1 And KitMfg = 0 Then
                            ' AllocQty receives the outgoing LastCost, so this line must stay
                            ' ahead of the LastCost assignment below.
                            If suppadjust > 0 Then Prodset.Fields("AllocQty").Value = Val(Prodset.Fields("LastCost").Value & "")
                            ' Freight is spread per unit received. Freight of 30 on 10 units gives
                            ' 3 per unit, so PreTax 20 gives a LastCost of 23.
                            If suppadjust > 0 Then trnFreight = Val(PBS.getO(stkO, tt, "Freight")) / suppadjust Else trnFreight = 0
                            If suppadjust > 0 Then Prodset.Fields("LastCost").Value = NewCurCost + trnFreight
                            If UpdateCurrentCost And suppadjust > 0 Then
                                ' This test reads the product's earlier preferred supplier, saved
                                ' before PrefSupp was set to SupplierCode above.
                                If Businfoset.Fields("CurrCostOnlyPrefSupp").Value = False Or UCase(OldPrefSupp) = SupplierCode Or OldPrefSupp = "" Then
                                    ' CurrCost uses the cost before freight. With MarkupHigherOnly
                                    ' set, it only ever rises: 25 replaces 20, but 18 does not.
                                    If NewCurCost > Val(Prodset.Fields("CurrCost").Value & "") Or Pbsinfoset.Fields("MarkupHigherOnly").Value = False Then Prodset.Fields("CurrCost").Value = NewCurCost
                                End If
                            End If

                            ' From here on NewCurCost includes freight. This freight-inclusive
                            ' value feeds AveCost, the consignment costs and the line Price.
                            NewCurCost = NewCurCost + trnFreight

                            ' Reads InStkQty after the change written above, so AveQty is the
                            ' quantity after this receipt.
                            AveQty = Val(Prodset.Fields("InStkQty").Value & "")
                            ' Stock that was negative is costed at the difference. With -4 on
                            ' hand, a new cost of 12 and an average cost of 10, -4 × 2 = -8 is
                            ' added to NegVariance and to this line's CommitVal.
                            If CurrentQty < 0 Then
                                PartAmount = CurrentQty * (NewCurCost - CurAveCost)
                                NegVariance = NegVariance + PartAmount
                            End If
                            ' Average cost is reset to the new cost only when there was no average
                            ' or the stock before or after is below 1. Receiving 5 at 12 onto 0
                            ' stock gives an average of 12, while receiving onto 20 in stock
                            ' leaves the average unchanged.
                            If CurAveCost = 0 Or CurrentQty < 1 Or AveQty < 1 Then
                                Prodset.Fields("AveCost").Value = NewCurCost
                            End If
                            ' AllocVal keeps the sell price from before the overwrite below:
                            ' Price1 normally, or Price2 when PriceLvl2 is set.
                            If Infoset.Fields("PriceLvl2").Value = False Then
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price1").Value & "")
                            Else
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price2").Value & "")
                            End If
                            ' PriceUpdated is stamped with the server date only when Price1,
                            ' Price2 or Price3 change. Changes confined to Price4 to Price6 leave
                            ' it alone.
                            If Not Val(Prodset.Fields("Price1").Value & "") = Val(PBS.getO(stkO, tt, "Price1")) Or Not Val(Prodset.Fields("Price2").Value & "") = Val(PBS.getO(stkO, tt, "Price2")) Or Not Val(Prodset.Fields("Price3").Value & "") = Val(PBS.getO(stkO, tt, "Price3")) Then
                                Prodset.Fields("PriceUpdated").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            End If
                            ' Every one of the six prices is overwritten from the line. A blank
                            ' value in the payload becomes 0 through Val.
                            Prodset.Fields("Price1").Value = Val(PBS.getO(stkO, tt, "Price1"))
                            Prodset.Fields("Price2").Value = Val(PBS.getO(stkO, tt, "Price2"))
                            Prodset.Fields("Price3").Value = Val(PBS.getO(stkO, tt, "Price3"))
                            Prodset.Fields("Price4").Value = Val(PBS.getO(stkO, tt, "Price4"))
                            Prodset.Fields("Price5").Value = Val(PBS.getO(stkO, tt, "Price5"))
                            Prodset.Fields("Price6").Value = Val(PBS.getO(stkO, tt, "Price6"))

                            If Trim(PBS.getO(stkO, tt, "MU")) > "" Then Prodset.Fields("Markup").Value = Trim(PBS.getO(stkO, tt, "MU"))
                        End If
                        ' In consignment mode the product's row in ProdCsgn for the list area is
                        ' updated, and created when missing.
                        If CsgnYN Then
                            CsgnSet.Seek("=", CGPart, CsgnList)
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Else
                                If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                CsgnSet.Fields("Part").Value = CGPart
                                CsgnSet.Fields("Area").Value = CsgnList
                            End If
                            ' Captured before the quantity change, for the same average-cost rule
                            ' used on the product.
                            Dim CurAveCost2 As Single = Val(CsgnSet.Fields("AveCost").Value & "")
                            Dim CurrentQty2 As Single = Val(CsgnSet.Fields("InstkQty").Value & "")
                            ' Qrec adds the quantity change to the area's InStkQty, with Null
                            ' counting as 0.
                            Qrec(CsgnSet, "InStkQty", "", suppadjust - SuppOldQty)
                            CsgnSet.Fields("SuppCsgnQty").Value = Val(CsgnSet.Fields("SuppCsgnQty").Value & "") + (suppadjust - SuppOldQty)

                            ' The supplier's per-area row. It receives the same quantity change as
                            ' the Null-area row above, so in consignment mode both rows move.
                            suppcsgnset.Seek("=", CGPart, CsgnList, Trim(PBS.getO(pbsO, 1, "SuppCode")))
                            If suppcsgnset.NoMatch Then
                                If AddNewRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)
                                suppcsgnset.Fields("Part").Value = CGPart
                                suppcsgnset.Fields("CsgnArea").Value = CsgnList
                                suppcsgnset.Fields("SuppCode").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
                            Else
                                If EditRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)
                            End If
                            suppcsgnset.Fields("InStkQty").Value = Val(suppcsgnset.Fields("InStkQty").Value & "") + (suppadjust - SuppOldQty)
                            suppcsgnset.Fields("InStkVal").Value = Val(suppcsgnset.Fields("InStkVal").Value & "") + ((suppadjust - SuppOldQty) * NewCurCost)
                            If UpdateRec(suppcsgnset) = False Then Throw New Exception("Error SuppCsgn " & PBS.errorMessage)


                            ' Only a positive receipt sets the area's costs. A return leaves
                            ' CurrCost, LastCost and AveCost as they were.
                            If suppadjust > 0 Then
                                CsgnSet.Fields("CurrCost").Value = NewCurCost
                                CsgnSet.Fields("LastCost").Value = NewCurCost
                                Dim currentCsgnQty As Single = Val(CsgnSet.Fields("InStkQty").Value & "")
                                If CurAveCost2 = 0 Or CurrentQty2 < 1 Or currentCsgnQty < 1 Then
                                    CsgnSet.Fields("AveCost").Value = NewCurCost
                                End If
                            End If
                            ' The area value uses the product's AveCost, not the area's own
                            ' AveCost.
                            CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")

                            Dim InStkQty2 As Single = Val(CsgnSet.Fields("InStkqty").Value & "")
                            ' With SyncLocationQty set, blank bins are named "TBA". The product's
                            ' bin is used when the list area is the warehouse, and the area's own
                            ' bin otherwise.
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                If CsgnList = CsgnWH Then
                                    If updateLcnDAO(CGPart, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), suppadjust - SuppOldQty) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                Else
                                    If updateLcnDAO(CGPart, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), suppadjust - SuppOldQty) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            End If
                            ' The area row is saved before the seeks below, because they move
                            ' CsgnSet away from the record being edited.
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                            CsgnSet.Seek("=", CGPart, CsgnWH)
                            If Not CsgnSet.NoMatch Then
                                InStkQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                            Else
                                InStkQty = 0
                            End If
                            ' In consignment mode the product total is recomputed from the area
                            ' rows, replacing the simple sum written earlier.
                            Prodset.Fields("InStkQty").Value = getInStkQtyDAO(CGPart, "ALL", CsgnYN)
                        Else
                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                If updateLcnDAO(CGPart, "", Trim(Prodset.Fields("Location").Value & ""), suppadjust - SuppOldQty) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                            InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                        End If
                        ' Stock value is the final quantity times AveCost, after either branch
                        ' above has settled the quantity.
                        Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                        If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                        Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        Prodset.Fields("BatchNo").Value = recBatchNo
                        If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                        ' A Stktrans row is written when the line received or ordered something,
                        ' or when it already has a UID (so a recall to zero is still recorded).
                        If Not Val(PBS.getO(stkO, tt, "Supp")) = 0 Or Not Val(PBS.getO(stkO, tt, "Ord")) = 0 Or Val(PBS.getO(stkO, tt, "UID")) > 0 Then

                            ' A recall with a known UID rewrites the original row. If that UID is
                            ' no longer present, a new row is added instead.
                            If Recall = "R" And Val(PBS.getO(stkO, tt, "UID")) > 0 Then
                                GIStkSet.Seek("=", Val(PBS.getO(stkO, tt, "UID")))
                                If Not GIStkSet.NoMatch Then
                                    If EditRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    ' The original row's batch number replaces recBatchNo. Because
                                    ' the field is class-level, later lines and the header written
                                    ' afterwards reuse it.
                                    recBatchNo = Val(GIStkSet.Fields("BatchNo").Value & "")
                                Else
                                    If AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            Else
                                If AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If

                            ' Every line of this posting shares the header's ID, for example
                            ' "SC1234".
                            GIStkSet.Fields("ID").Value = "SC" & Trim(Str(recBatchNo))
                            If PBS.getO(pbsO, 1, "InvNo") > "" Then GIStkSet.Fields("InvNo").Value = Mid(PBS.getO(pbsO, 1, "InvNo") & "", 1, GIStkSet.Fields("InvNo").Size)
                            GIStkSet.Fields("Reference").Value = SupplierCode
                            GIStkSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            GIStkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            If PBS.getO(pbsO, 1, "OrderNo") > "" Then GIStkSet.Fields("OrderNo").Value = Mid(PBS.getO(pbsO, 1, "OrderNo"), 1, GIStkSet.Fields("OrderNo").Size)
                            GIStkSet.Fields("TrnType").Value = "SC"
                            If PBS.getO(stkO, tt, "Part") > "" Then _
                            GIStkSet.Fields("Part").Value = Trim(PBS.getO(stkO, tt, "Part"))
                            If PBS.getO(stkO, tt, "Desc") > "" Then _
                            GIStkSet.Fields("Desc").Value = Trim(Mid(PBS.getO(stkO, tt, "Desc"), 1, GIStkSet.Fields("Desc").Size))
                            GIStkSet.Fields("Ord").Value = Val(PBS.getO(stkO, tt, "Ord"))
                            GIStkSet.Fields("Supp").Value = Val(PBS.getO(stkO, tt, "Supp"))
                            GIStkSet.Fields("BkOrd").Value = Val(PBS.getO(stkO, tt, "BOrd"))
                            ' Price holds the freight-inclusive cost when the cost block ran. For
                            ' transfers or kit builds it is the plain PreTax value.
                            GIStkSet.Fields("Price").Value = NewCurCost
                            GIStkSet.Fields("PreTaxPrice").Value = Val(PBS.getO(stkO, tt, "PreTax"))
                            GIStkSet.Fields("SalesTax").Value = Val(PBS.getO(stkO, tt, "SalesTax"))
                            GIStkSet.Fields("GST").Value = Val(PBS.getO(stkO, tt, "SalesTax"))
                            GIStkSet.Fields("Nett").Value = Val(PBS.getO(stkO, tt, "Nett"))
                            ' This line's share of the negative-stock variance, or 0 when stock
                            ' was not negative before the receipt.
                            GIStkSet.Fields("CommitVal").Value = PartAmount
                            If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then GIStkSet.Fields("Grpcode").Value = Mid(Prodset.Fields("GrpCode").Value & "", 1, GIStkSet.Fields("Grpcode").Size)
                            If Trim(Prodset.Fields("Location").Value & "") > "" _
                            Then GIStkSet.Fields("Location").Value = Mid(Prodset.Fields("Location").Value & "", 1, GIStkSet.Fields("Location").Size)
                            ' When the list area differs from the warehouse, that area's bin
                            ' replaces the product's bin on the line.
                            If CsgnList > "" And Not CsgnList = CsgnWH Then
                                CsgnSet.Seek("=", Trim(PBS.getO(stkO, tt, "Part")), CsgnList)
                                If Not CsgnSet.NoMatch Then
                                    If Trim(CsgnSet.Fields("Location").Value & "") > "" Then _
                                    GIStkSet.Fields("Location").Value = Mid(Trim(CsgnSet.Fields("Location").Value & ""), 1, GIStkSet.Fields("Location").Size)
                                End If
                            End If
                            If PBS.getO(stkO, tt, "PackSlip") > "" Then _
                            GIStkSet.Fields("PackSlip").Value = Trim(PBS.getO(stkO, tt, "PackSlip"))
                            If PBS.getO(stkO, tt, "PKSize") > "" Then _
                            GIStkSet.Fields("PackSize").Value = Mid(PBS.getO(stkO, tt, "PkSize"), 1, GIStkSet.Fields("PackSize").Size)

                            If PBS.getO(stkO, tt, "Reference") > "" Then GIStkSet.Fields("LaybyRef").Value = Mid(PBS.getO(stkO, tt, "Reference"), 1, GIStkSet.Fields("LaybyRef").Size)
                            ' Quantities are captured after the update: the total across eligible
                            ' areas, and the amount in the list area. getInStkQtyDAO moves CsgnSet
                            ' and Prodset but not GIStkSet, so the pending edit is safe.
                            GIStkSet.Fields("Instkqty").Value = getInStkQtyDAO(PBS.getO(stkO, tt, "Part"), "ALL", CsgnYN)
                            GIStkSet.Fields("WHQty").Value = getInStkQtyDAO(PBS.getO(stkO, tt, "Part"), WHArea, CsgnYN)
                            If PBS.getO(stkO, tt, "SuppPart") > "" Then GIStkSet.Fields("SuppPart").Value = PBS.getO(stkO, tt, "SuppPart")
                            If Not Val(PBS.getO(stkO, tt, "Freight")) = 0 Then GIStkSet.Fields("Freight").Value = Val(PBS.getO(stkO, tt, "Freight"))
                            ' Lne is the payload row index, so skipped rows leave gaps. For
                            ' example, if row 2 is skipped, the lines are numbered 1 and 3.
                            GIStkSet.Fields("Lne").Value = tt
                            GIStkSet.Fields("KitUpdated").Value = True
                            If PBSUser > "" Then _
                            GIStkSet.Fields("UserID").Value = Mid(PBSUser, 1, GIStkSet.Fields("UserID").Size)
                            GIStkSet.Fields("PartsLabour").Value = "P"
                            GIStkSet.Fields("BatchNo").Value = recBatchNo
                            If CsgnYN Then
                                If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                            Else
                                If CsgnWH > "" Then GIStkSet.Fields("FromArea").Value = CsgnWH
                            End If
                            If UpdateRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)


                        End If

                    End If
                End If
            Next tt
            StkUpdateDAO = True
            Exit Function

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reduces an order line by a quantity, capped at what is still on order, and lowers the
    ''' product's on-order quantity and value to match (and the area's in consignment mode). Prodset
    ''' must already be positioned on the line's part, because it is edited without a seek.
    ''' </summary>
    Private Function SOReduceDAO(UID As Double, ReduceQty As Single) As Boolean
        Dim suppcsgn As String

        Try
            suppcsgn = CsgnList
            StkOrderSet.Seek("=", UID)
            If Not StkOrderSet.NoMatch Then
                If EditRec(StkOrderSet) = False Then Throw New Exception("Error SOReduce " & PBS.errorMessage)
                ' For example, with 5 on order a request to reduce by 8 is capped at 5, which
                ' leaves 0.
                If ReduceQty > Val(StkOrderSet.Fields("Ord").Value & "") Then ReduceQty = Val(StkOrderSet.Fields("Ord").Value & "")
                StkOrderSet.Fields("Ord").Value = Val(StkOrderSet.Fields("Ord").Value & "") - ReduceQty
                StkOrderSet.Fields("Nett").Value = Val(StkOrderSet.Fields("Ord").Value & "") * Val(StkOrderSet.Fields("Price").Value & "")
                StkOrderSet.Fields("Supp").Value = Val(StkOrderSet.Fields("Ord").Value & "")
                ' A fully received line is relabelled "XX" instead of deleted. The "E" cleanup
                ' after commit deletes rows with that ID.
                If Val(StkOrderSet.Fields("Ord").Value & "") = 0 Then
                    StkOrderSet.Fields("ID").Value = "XX"
                    StkOrderSet.Fields("TrnType").Value = "XX"
                End If
                If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error SOReduce " & PBS.errorMessage)
                ' The product's on-order value is recomputed as the remaining quantity times
                ' LastCost.
                If EditRec(Prodset) = False Then Throw New Exception("Error SOReduce " & PBS.errorMessage)
                Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - ReduceQty
                Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                If UpdateRec(Prodset) = False Then Throw New Exception("Error SOReduce " & PBS.errorMessage)

                ' The area row is sought with the list area. If it is missing, only the product
                ' totals change.
                If CsgnYN Then
                    CsgnSet.Seek("=", Trim(StkOrderSet.Fields("Part").Value & ""), suppcsgn)
                    If Not CsgnSet.NoMatch Then
                        If EditRec(CsgnSet) = False Then Throw New Exception("Error SOReduce " & PBS.errorMessage)
                        CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - ReduceQty
                        CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error SOReduce " & PBS.errorMessage)
                    End If

                End If

            End If

            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Averages AveCost across vehicles that share the part's make and model. It finds the part's
    ''' vehicle, totals AveCost over every matching vehicle product with exactly 1 in stock, and
    ''' writes the mean back to each of them.
    ''' </summary>
    Private Function AveVehiclesCostDAO(Part As String) As Boolean
        Dim RSvehicle As Recordset = Nothing
        Try
            Dim Make As String
            Dim Model As String
            Dim VehQty As Integer
            Dim CurAve As Double
            Dim sSQL As String = "Select * from Vehicle where StockID ='" & SqlQuote(Part) & "'"
            RSvehicle = Pbsdb.OpenRecordset(sSQL)
            ' A part with no Vehicle row, or one with a blank make or model, returns True without
            ' changing anything.
            If RSvehicle.RecordCount > 0 Then
                Make = Trim(RSvehicle.Fields("Make").Value & "")
                Model = Trim(RSvehicle.Fields("Model").Value & "")
                CurAve = 0
                VehQty = 0
                If Make > "" And Model > "" Then
                    sSQL = "Select * from Vehicle where Make='" & SqlQuote(Make) & "' and Model='" & SqlQuote(Model) & "' and StockID >'0' Order By Rego"
                    closeRS(RSvehicle)
                    RSvehicle = Pbsdb.OpenRecordset(sSQL)
                    If RSvehicle.RecordCount > 0 Then
                        RSvehicle.MoveFirst()
                        Do While Not RSvehicle.EOF
                            Prodset.Seek("=", RSvehicle.Fields("StockID").Value & "")
                            If Not Prodset.NoMatch Then
                                ' Only products with exactly one unit in stock take part, both in
                                ' the total and in the rewrite.
                                If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                                    CurAve = CurAve + (Val(Prodset.Fields("AveCost").Value & "") * Val(Prodset.Fields("InStkQty").Value & ""))
                                    VehQty = VehQty + 1
                                End If
                            End If
                            RSvehicle.MoveNext()
                        Loop
                        ' At least two vehicles are needed. For example, three vehicles at 10000,
                        ' 12000 and 14000 all become 12000.
                        If CurAve > 0 And VehQty > 1 Then
                            RSvehicle.MoveFirst()
                            Do While Not RSvehicle.EOF
                                Prodset.Seek("=", RSvehicle.Fields("StockID").Value & "")
                                If Not Prodset.NoMatch Then
                                    If Val(Prodset.Fields("InStkQty").Value & "") = 1 Then
                                        If EditRec(Prodset) = False Then Throw New Exception("Error AveVehicleCosts " & PBS.errorMessage)
                                        Prodset.Fields("AveCost").Value = CurAve / VehQty
                                        If UpdateRec(Prodset) = False Then Throw New Exception("Error AveVehicleCosts " & PBS.errorMessage)
                                    End If
                                End If
                                RSvehicle.MoveNext()
                            Loop
                        End If
                    End If
                End If
            End If


            RSvehicle.Close()
            Return True
        Catch ex As Exception
            closeRS(RSvehicle)
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels the unreceived remainder of the supplier order. It zeroes Ord, Nett and Supp on the
    ''' order's open lines and takes the same quantities off the product's and area's on-order
    ''' totals. It then clears the order link from BO, CO and JC lines that point at this order and
    ''' supplier. It does nothing when back orders are kept.
    ''' </summary>
    Private Function DeleteBackOrdersDAO() As Boolean

        Dim BOord As Single
        Dim suppcsgn As String
        Dim RSSdb As Recordset = Nothing
        Try
            ' BackOrders = 1 keeps the remaining quantities on order.
            If BackOrders = 1 Then Return True
            suppcsgn = CsgnList
            ' Val of the order number must be positive, so "A12" gives 0 and the cancellation is
            ' skipped, while "12A" gives 12 and proceeds.
            If Val(PBS.getO(pbsO, 1, "OrderNo")) > 0 Then
                Dim sSql As String = "SELECT * FROM stktrans WHERE ID = 'SO" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "' and Ord > 0 "
                RSSdb = Pbodb.OpenRecordset(sSql)
                If RSSdb.RecordCount > 0 Then
                    RSSdb.MoveFirst()
                    Do Until RSSdb.EOF = True
                        ' The quantity is saved before Ord is zeroed, because the product and area
                        ' totals are reduced by it afterwards.
                        BOord = Val(RSSdb.Fields("Ord").Value & "")
                        If EditRec(RSSdb) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        RSSdb.Fields("Ord").Value = 0
                        RSSdb.Fields("Nett").Value = 0
                        RSSdb.Fields("Supp").Value = 0
                        If UpdateRec(RSSdb) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        Prodset.Seek("=", RSSdb.Fields("Part").Value & "")
                        If Not Prodset.NoMatch Then
                            If EditRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                            ' The on-order value follows the quantity: 20 on order less 5 gives
                            ' 15, times a LastCost of 4 gives 60.
                            Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - BOord
                            Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                            If UpdateRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        End If
                        If CsgnYN Then
                            CsgnSet.Seek("=", RSSdb.Fields("Part").Value & "", suppcsgn)
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                                CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - BOord
                                CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(CsgnSet.Fields("LastCost").Value & "")
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                            End If
                        End If
                        RSSdb.MoveNext()
                    Loop
                End If
                RSSdb.Close()
                ' BO and CO lines live in PBO.Mdb, JC lines in PBO.Mdb when Activated999 is set
                ' and in PBS.Mdb otherwise, hence the two statements.
                sSql = "Update stktrans set Status = null, LaybyOrd= null , LayByRef = null"
                sSql = sSql & " where (id like 'BO*' or id like 'CO*')"
                sSql = sSql & " and LaybyOrd= '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                sSql = sSql & " and LaybyRef= '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "'"
                sSql = sSql & " and Status = 'O*' "
                ' Runs inside the open transaction. A failure here returns False and rolls back
                ' the whole posting.
                Pbodb.Execute(sSql)
                sSql = "Update stktrans set Status = null, LaybyOrd= null , LayByRef = null"
                sSql = sSql & " where id like 'JC*'"
                sSql = sSql & " and LaybyOrd= '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                sSql = sSql & " and LaybyRef= '" & SqlQuote(Trim(PBS.getO(pbsO, 1, "SuppCode"))) & "'"
                sSql = sSql & " and Status = 'O*' "
                If Activated999 Then Pbodb.Execute(sSql) Else Pbsdb.Execute(sSql)
            End If


            Return True
        Catch ex As Exception
            closeRS(RSSdb)
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function UpdateKitsDAO() As Boolean
        Try
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Draws the next receipt batch number. When consignment invoice numbering is on and a list
    ''' area is set, the area's own counter in CsgnArea is used if it is above 0, and Info's
    ''' RecBatchno otherwise. Passing -1 saves the new value back; any other value only returns the
    ''' next number.
    ''' </summary>
    Function NextBatchNoDAO(ByVal UpdateCounter As Integer) As Long
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnList)
            If Not csgnareaset.NoMatch Then
                ' For example, an area counter of 500 yields 501. An area counter of 0 falls back
                ' to Info's counter.
                If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                Else
                    recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                End If
                ' The counter is re-read inside the edit, so the saved number comes from the
                ' locked record.
                If UpdateCounter = -1 Then
                    If Val(csgnareaset.Fields("Batchno").Value & "") > 0 Then
                        If EditRec(csgnareaset) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                        recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                        csgnareaset.Fields("Batchno").Value = recBatchNo
                        If UpdateRec(csgnareaset) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                    Else
                        If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                        recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        Infoset.Fields("RecBatchno").Value = recBatchNo
                        If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                    End If
                End If
            Else
                ' A list area that is missing from CsgnArea yields batch 0 and advances no
                ' counter, which gives an ID such as "SC0".
                recBatchNo = 0
            End If
        Else
            ' This is the path without consignment numbering: Info's RecBatchno plus one, for
            ' example 77 gives 78.
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            End If
        End If
        Return recBatchNo
    End Function
    ''' <summary>
    ''' Links payload lines to existing order or receipt rows by part. It first clears every line's
    ''' UID. It then walks the chosen Stktrans rows, and gives each row's UID to the first line with
    ''' the same StoredPart that has no UID yet, so each row fills at most one line.
    ''' </summary>
    Function MatchOrdersDAO(ByVal ID As String) As Boolean
        Dim i As Integer
        Try
            For i = 1 To stkO.Length - 1
                PBS.putO(stkO, i, "UID", "0")
            Next i
            Dim sSql As String
            Dim RSdb As Recordset
            ' The source of rows depends on the posting type: a recall of a docket reads the
            ' earlier GI batch, an "E" posting reads its SO lines, and otherwise either the single
            ' order or every SO line for the supplier is read, depending on GIReduceSO.
            If Recall = "R" And Val(PBS.getO(pbsO, 1, "DelDkt")) = 2 Then
                sSql = "SELECT * FROM stktrans in " & trn999DB & " WHERE ID = 'GI" & SqlQuote(Trim(PBS.getO(pbsO, 1, "RecBatchNo"))) & "' order by lne asc"
                RSdb = Pbsdb.OpenRecordset(sSql)
            ElseIf Recall = "E" Then
                sSql = "SELECT * FROM stktrans WHERE ID = 'SO" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "' order by lne asc"
                RSdb = Pbodb.OpenRecordset(sSql)
            ElseIf Pbsinfoset.Fields("GIReduceSO").Value = False Then
                If Val(Trim(PBS.getO(pbsO, 1, "OrderNo"))) > 0 Then
                    sSql = "SELECT * FROM stktrans WHERE ID = 'SO" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'"
                Else
                    Return True
                End If
                RSdb = Pbodb.OpenRecordset(sSql)
            Else
                sSql = "SELECT * FROM stktrans WHERE ID Like  'SO*' and Reference = '" & SqlQuote(SupplierCode) & "'"
                RSdb = Pbodb.OpenRecordset(sSql)
            End If
            If RSdb.RecordCount > 0 Then
                RSdb.MoveFirst()
                Do Until RSdb.EOF
                    For i = 1 To stkO.Length - 1
                        ' A line that already has a UID is skipped, so two order rows for the same
                        ' part fill two separate payload lines in row order.
                        If Trim(PBS.getO(stkO, i, "StoredPart")) = Trim(RSdb.Fields("Part").Value & "") And Val(PBS.getO(stkO, i, "UID")) = 0 Then
                            PBS.putO(stkO, i, "UID", Trim(Val(RSdb.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next
                    RSdb.MoveNext()
                Loop
            End If
            RSdb.Close()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes fully received lines of the payload's order from PBO, then deletes the order header
    ''' if no line with a positive Ord remains. It does nothing when the header has no order number.
    ''' </summary>
    Sub DeleteOrderDAO()
        If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
            ' Lines with ord 0 include those zeroed by DeleteBackOrdersDAO earlier in the same
            ' transaction.
            Pbodb.Execute("Delete * from Stktrans where ID='SO" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "' and ord=0 ")
            Dim sOrders As String = "Select * from Stktrans where ID='SO" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "' and ord>0 "
            Dim RSSrch As Recordset = Pbodb.CreateSnapshot(sOrders)
            If RSSrch.RecordCount = 0 Then
                Pbodb.Execute("Delete * from Pbstrans where ID='SO" & SqlQuote(Trim(PBS.getO(pbsO, 1, "OrderNo"))) & "'")
            End If
            RSSrch.Close()
        End If
    End Sub
    ''' <summary>
    ''' Returns the product quantity when not in consignment mode. With "ALL", it sums the part's
    ''' area rows, skipping areas whose name contains "#", areas flagged Exclude, and areas missing
    ''' from CsgnArea. With a named area, it seeks that area's row. Either way CsgnSet moves,
    ''' so callers must save CsgnSet edits first.
    ''' </summary>
    Function getInStkQtyDAO(CGPart As String, Area As String, CsgnYN As Boolean) As Single
        getInStkQtyDAO = 0
        If Not CsgnYN Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then
                getInStkQtyDAO = Val(Prodset.Fields("InStkQty").Value & "")
            End If
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking ">=" with a Null area lands on the part's first area row. The loop then
                ' walks forward until the part changes or the recordset ends.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        ' Area names containing "#" are skipped, so for example "#OLD" never adds
                        ' to the total.
                        If InStr(CsgnSet.Fields("Area").Value & "", "#") = 0 Then
                            csgnareaset.Seek("=", CsgnSet.Fields("Area").Value & "")
                            If Not csgnareaset.NoMatch Then
                                If csgnareaset.Fields("Exclude").Value = False Then getInStkQtyDAO = getInStkQtyDAO + Val(CsgnSet.Fields("InStkQty").Value & "")
                            End If
                        End If
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If
            ElseIf Area > "" Then
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then getInStkQtyDAO = Val(CsgnSet.Fields("InStkQty").Value & "")
            End If
        End If
    End Function
    ''' <summary>
    ''' Handles order lines the user removed on screen. Each listed UID that is an SO line for this
    ''' supplier is taken off the product's on-order quantity, value and SO counts (and the area's
    ''' in consignment mode), and is then deleted.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean

        Dim suppcsgn As String
        Dim v() As String
        Dim Part As String
        If CsgnFrom = "" Then suppcsgn = CsgnList Else suppcsgn = CsgnList
        Try
            If Trim(PBS.getO(pbsO, 1, "DeletedRows")) > "" Then
                ' DeletedRows is a comma list of Stktrans UIDs. In "101,0,abc,205" only 101 and
                ' 205 are processed.
                v = Trim(PBS.getO(pbsO, 1, "DeletedRows")).Split(",")
                If v.Length > 0 Then
                    For i = 0 To v.Length - 1
                        If Val(v(i)) > 0 Then
                            StkOrderSet.Seek("=", Val(v(i)))
                            If Not StkOrderSet.NoMatch Then
                                ' Rows are acted on only if they are SO lines whose Reference is
                                ' this supplier, so UIDs belonging to other suppliers or types are
                                ' ignored.
                                If Trim(StkOrderSet.Fields("TrnType").Value & "") = "SO" Then
                                    If Trim(StkOrderSet.Fields("Reference").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                                        Part = Trim(StkOrderSet.Fields("Part").Value & "")
                                        Prodset.Seek("=", Part)
                                        ' The line's own FromArea chooses which area row is
                                        ' reduced, falling back to the list area when it is blank.
                                        If Trim(StkOrderSet.Fields("FromArea").Value & "") > "" Then suppcsgn = Trim(StkOrderSet.Fields("FromArea").Value & "") Else suppcsgn = CsgnList
                                        If Not Prodset.NoMatch Then
                                            If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                            Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                            Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                                            ' The month-to-date and year-to-date SO counts drop by
                                            ' one per deleted line, whatever its quantity.
                                            Prodset.Fields("SOTrnMtd").Value = Val(Prodset.Fields("SOTrnMtd").Value & "") - 1
                                            Prodset.Fields("SOTrnYtd").Value = Val(Prodset.Fields("SOTrnYtd").Value & "") - 1
                                            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                        End If
                                        If CsgnYN Then

                                            CsgnSet.Seek("=", Part, suppcsgn)
                                            If Not CsgnSet.NoMatch Then
                                                If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                                CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - Val(StkOrderSet.Fields("Ord").Value & "")
                                                CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                            End If
                                        End If
                                        ' The row is deleted only after the totals are reduced,
                                        ' while StkOrderSet still points at it for the Ord and
                                        ' Part reads.
                                        If DeleteRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                                    End If
                                End If
                            End If
                        End If
                    Next i
                End If
            End If

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Adds a quantity to a part's bin row in ProdLcn, keyed by part, area and location, creating
    ''' the row when absent. A blank area is used outside consignment mode. Each call opens and
    ''' closes its own recordset.
    ''' </summary>
    Public Function updateLcnDAO(Part As String, Area As String, lcn As String, qty As Single) As Boolean
        Dim RSProdLcn As Recordset
        Try
            ' A blank location is treated as success with no change, so callers can pass it
            ' unchecked.
            If Trim(lcn) = "" Then updateLcnDAO = True : Exit Function
            RSProdLcn = Pbsdb.OpenRecordset("ProdLcn")
            RSProdLcn.Index = "Part"
            RSProdLcn.Seek("=", Part, Area, lcn)
            If Not RSProdLcn.NoMatch Then
                If EditRec(RSProdLcn) = False Then Throw New Exception("Error updateLcn " & PBS.errorMessage)
            Else
                If AddNewRec(RSProdLcn) = False Then Throw New Exception("Error updateLcn " & PBS.errorMessage)
                RSProdLcn.Fields("Part").Value = Part
                RSProdLcn.Fields("CsgnArea").Value = Area
                RSProdLcn.Fields("Location").Value = lcn
            End If
            ' Null counts as 0, so a new row that receives 6 starts at 6. A negative qty lowers
            ' the bin.
            RSProdLcn.Fields("InStkQty").Value = Val(RSProdLcn.Fields("InStkQty").Value & "") + qty
            ' The stamp uses the machine's date, not the server PbsDate used elsewhere in the
            ' posting.
            RSProdLcn.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            If UpdateRec(RSProdLcn) = False Then Throw New Exception("Error updateLcn " & PBS.errorMessage)
            RSProdLcn.Close()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Maps the tax codes "A" to "H" to the rates in PBSInfo. Codes are case-sensitive, and any
    ''' other code gives 0. The Single result is returned as text, so a rate of 15 comes back as
    ''' "15".
    ''' </summary>
    Public Function TaxpcDAO(ByVal Cde As String) As String
        Dim taxpc As Single = 0
        If Cde = "A" Then taxpc = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then taxpc = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then taxpc = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then taxpc = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then taxpc = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then taxpc = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then taxpc = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then taxpc = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        Return taxpc
    End Function
    ''' <summary>
    ''' The same mapping read from the first row of PbsinfoDS's first table. It throws if that
    ''' DataSet holds no table or row.
    ''' </summary>
    Public Function TaxPCSQL(ByVal Cde As String) As String
        Dim taxpc As Single = 0
        If Cde = "A" Then taxpc = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateA") & "")
        If Cde = "B" Then taxpc = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateB") & "")
        If Cde = "C" Then taxpc = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateC") & "")
        If Cde = "D" Then taxpc = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateD") & "")
        If Cde = "E" Then taxpc = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateE") & "")
        If Cde = "F" Then taxpc = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateF") & "")
        If Cde = "G" Then taxpc = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG") & "")
        If Cde = "H" Then taxpc = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateH") & "")
        Return taxpc
    End Function
    ''' <summary>
    ''' Up to five attempts. Cntr runs from 0 to 4, with a pause between failures, and only the
    ''' fifth failure returns False with the last message. The same pattern is used by AddNewRec,
    ''' EditRec and DeleteRec.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Recordset) As Object
        Dim Cntr As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Update(1, False)
                Return True
            Catch ex As Exception
                If Cntr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                ' Idle lets the engine release locks and refresh its view before the next attempt,
                ' which gives a lock held by another user time to clear.
                Delay()
                DBEngine.Idle()

            End Try
            Cntr += 1
        Loop
    End Function
    Private Function AddNewRec(ByRef tbl As Recordset) As Object
        Dim Cntr As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If Cntr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            Cntr += 1
        Loop
    End Function
    Private Function EditRec(ByRef tbl As Recordset) As Object
        Dim Cntr As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If Cntr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            Cntr += 1
        Loop
    End Function
    Private Function DeleteRec(ByRef tbl As Recordset) As Object
        Dim Cntr As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If Cntr > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                End If
                Delay()
                DBEngine.Idle()
            End Try
            Cntr += 1
        Loop
    End Function
    ''' <summary>
    ''' Pauses for a little over a second between retries, mostly through wait(1).
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim t As Integer = Now.TimeOfDay.TotalSeconds
        Do While t = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub
    Private Sub wait(ByVal seconds As Integer)
        Dim i As Integer
        ' The loop runs from 0 to seconds*10 inclusive, so wait(1) sleeps 11 times 100 ms, about
        ' 1.1 seconds.
        For i = 0 To seconds * 10
            System.Threading.Thread.Sleep(100) ' (10 = 1 second)
        Next
    End Sub
    ''' <summary>
    ''' Errors are swallowed so the method can be called from catch blocks on recordsets that may be
    ''' Nothing or already closed.
    ''' </summary>
    Private Function closeRS(rs As Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
    Private Function closeDB(db As Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' For fields of type 10, blank text is stored as Null and other text is trimmed and cut to the
    ''' field size. Fields of any other type take the value as given.
    ''' </summary>
    Private Sub Qtrn(ByRef tbl As Recordset, fld As String, Tvalue As String)
        If tbl.Fields(fld).Type = 10 Then
            If Trim(Tvalue) > "" Then
                tbl.Fields(fld).Value = Trim(Left(Tvalue, tbl.Fields(fld).Size))
            Else
                tbl.Fields(fld).Value = System.DBNull.Value
            End If
        Else
            tbl.Fields(fld).Value = Tvalue
        End If
    End Sub
    ''' <summary>
    ''' Adds qty to the field's numeric value, with Null counting as 0. SrchFor does not affect the
    ''' result.
    ''' </summary>
    Private Sub Qrec(ByVal tbl As Recordset, ByVal fld As String, ByVal SrchFor As String, ByVal qty As Double)
        tbl.Fields(fld).Value = Val(tbl.Fields(fld).Value & "") + qty
    End Sub
    ''' <summary>
    ''' Doubles single quotes for SQL literals, so "it's" becomes "it''s". Nothing becomes an empty
    ''' string.
    ''' </summary>
    Private Function SqlQuote(ByVal value As String) As String
        Return (value & "").Replace("'", "''")
    End Function
End Class
