' Posts an imported goods-in (GI) document into two Access databases through DAO.
' ProcessTransaction decodes _dxTransaction into header rows (pbsO) and stock-line rows (stkO),
' and p drives the posting. p opens the shared recordsets, rechecks line UIDs and rejects wrong
' menu dates and duplicate batches. Then, inside one DBEngine transaction, it allocates a batch
' number and runs StkUpdate, Pbsupdate, RefreshShipDatesDAO and SuppUpdate in that order, raises
' the posting counter and commits. Class-level recordsets, their indexes and fields such as
' recBatchNo, CsgnList and DueDateDT are set by p and OpenRecordsets and read by every step, so no
' step can run alone. Progress and failures surface through Status, where a leading "!" marks an
' error, and every write goes through the retrying EditRec, AddNewRec, UpdateRec and DeleteRec
' helpers.
Imports System.Xml.XPath
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.Mail
Imports System.IO
Imports System.Math
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports GemBox.Spreadsheet
Imports system.text.regularexpressions.matchcollection

Friend Class UpdateGoodsImport

#Region "Install Info"
    ''' <summary>
    ''' Raised by the Status setter only when the new text differs from the stored one, so repeating
    ''' the same status message produces no second event.
    ''' </summary>
    Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' One DAO engine serves OpenDatabase, BeginTrans, CommitTrans, Rollback, SetOption and Idle.
    ''' The transaction started in p therefore covers writes to both PBS.Mdb and PBO.Mdb.
    ''' </summary>
    Dim DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    ''' <summary>
    ''' Folder holding the databases. OpenRecordsets appends "\PBS.Mdb" and "\PBO.Mdb" to it, and
    ''' the same value is passed to PBS.setDBOpenString and to UpdateGL.
    ''' </summary>
    Public Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Private _dbLocation As String

#End Region

#Region "Begin"

    ''' <summary>
    ''' Callers read this after ProcessTransaction: "Completed..." or "Completed:" plus a GL message
    ''' on success, and text starting with "!" on failure.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' RaiseEvent runs before _Status is assigned, so a handler that reads Status during
            ' the event still sees the previous text.
            If value <> _Status Then
                ' only when changed
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Private _Status As String

    ''' <summary>
    ''' Encoded document consumed by ProcessTransaction. An empty value stops processing, and Status
    ''' becomes "Empty dxTransaction ...".
    ''' </summary>
    Public Property dxTransaction As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property

    ''' <summary>
    ''' Set by Pbsupdate to the new GI header ID and later passed to UpdateGL.GLPost when
    ''' GLDirectUpdate is on.
    ''' </summary>
    Public Property TransactionID As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property

    ''' <summary>
    ''' 0 marks a new posting: p runs the menu-date and duplicate checks and takes the next
    ''' LastPostingUID from BusInfo. A positive value marks a resubmitted posting: its line UIDs are
    ''' rechecked by checkUIDS, and it only raises LastPostingUID when it is larger.
    ''' </summary>
    Public Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property


    Private _dxTransaction As String
    Private _PostingUID As Double
    Private _TransactionID As String
    ''' <summary>
    ''' Header rows. Row 0 names the columns, and row 1 is the only header row read through
    ''' PBS.getO.
    ''' </summary>
    Private pbsO() As String
    ''' <summary>
    ''' Stock-line rows. Row 0 holds the column names, so every loop over lines runs from 1 to
    ''' Length-1, and the row index doubles as the line number stored in Stktrans.Lne.
    ''' </summary>
    Private stkO() As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""

    Private dbOpen As Boolean = False
    Private Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Private Pbodb As Microsoft.Office.Interop.Access.Dao.Database

    Private Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Prodset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private PGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CsgnGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private GIStkSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private PbsSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private PboSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Suppset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private SGrphset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Altset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private InvPmtSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private SOInvSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private StkOrderSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private GLInfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private csgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset

    ''' <summary>
    ''' Holds -1 only between DBEngine.BeginTrans and the assignment just before CommitTrans. p's
    ''' error handler rolls back only while it is -1.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnGI As String
    Private CsgnList As String
    Private Recall As String
    Private PBSUSer As String
    Private DelDocket As Integer
    Private KitMfg As Integer
    Private GITfr As Integer
    Private BackOrders As Integer
    Private CsgnYN As Boolean
    Private DontUpdateSupplier As Boolean
    Private UpdateCurrentCost As Boolean
    Private rc As Boolean
    ''' <summary>
    ''' Allocated by NextBatchNo during InfoUpdate. It is stamped into the GI header ID, into every
    ''' GI stock row and into the BatchNo of each product, supplier and payment record touched.
    ''' </summary>
    Private recBatchNo As Double
    Private PostingID As String
    Private PbsDateDT As Date
    Private DueDateDT As Date
    Private GLDateDT As Date
    ''' <summary>
    ''' Comma-joined codes of the document's parts that exist in Product, built by StkUpdate and
    ''' handed to RefreshShipDatesDAO so their supplier-order dates are recomputed.
    ''' </summary>
    Dim DeleteSOParts As String = ""
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets. When true, GI headers and lines go to PBO instead of
    ''' PBS, and the SQL in p and RefreshShipDatesDAO reads the PBO tables to match.
    ''' </summary>
    Dim Activated999 As Boolean = False

#End Region

#Region "Process Transaction"
    Public Sub New()
        ' DAO engine options are applied only when DBVersion12.ini exists beside the executable
        ' and DBNoSettings.ini does not.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    Private Sub SetACERegistryOverrideOptions()
        Try

            ' These locals hold DAO SetOption option numbers under readable names. Only
            ' ImplicitCommitSync, FldMaxBufferSize and DBMaxLocksPerFile are passed to SetOption
            ' below.
            Dim ExclusiveAsyncDelay As Integer = 60
            Dim SharedAsyncDelay As Integer = 61
            Dim FlushTransactionTimeout As Integer = 66
            Dim UserCommitSync As Integer = 58
            Dim ImplicitCommitSync As Integer = 59
            Dim LockRetry As Integer = 57
            Dim PageTimeout As Integer = 6
            Dim DBMaxLocksPerFile As Integer = 62
            Dim LockDelay As Integer = 63
            Dim RecycleLVs As Integer = 65


            ' The defaults matter: FldMaxBufferSizeStr "4096" and MaxTransSizeStr "yes" are
            ' applied even when DBSettings.ini is absent. MaxLocksPerFile stays blank unless the
            ' file sets it.
            Dim FldMaxBufferSize As Integer = 8
            Dim FldMaxBufferSizeStr As String = "4096"
            Dim MaxLocksPerFile As String = ""
            Dim MaxTransSizeStr As String = "yes"

            Dim dbset As String = ""
            ' Only the first line is read, as comma-separated key:value pairs with
            ' case-insensitive keys, e.g. "dbmaxbuffersize:8192,dbmaxlocksperfile:20000". Items
            ' without a colon and unknown keys are skipped, and later duplicates overwrite earlier
            ' ones.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                dbset = ""
                Using stream As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using reader As New StreamReader(stream)
                        dbset = reader.ReadLine() ' string
                        reader.Close()
                    End Using
                End Using
                If dbset > "" Then
                    Dim i As Integer = 0
                    Dim DBItems() As String = dbset.Split(",")
                    For i = 0 To DBItems.Length - 1
                        If DBItems(i).Split(":").Length >= 2 Then
                            If LCase((DBItems(i).Split(":"))(0)) = "dbmaxbuffersize" Then FldMaxBufferSizeStr = Trim((DBItems(i).Split(":"))(1))
                            If LCase((DBItems(i).Split(":"))(0)) = "dbmaxlocksperfile" Then MaxLocksPerFile = Trim((DBItems(i).Split(":"))(1))
                            If LCase((DBItems(i).Split(":"))(0)) = "dbimplicitcommitsync" Then MaxTransSizeStr = Trim((DBItems(i).Split(":"))(1))
                        End If
                    Next
                End If
            End If

            ' The commit-sync value must be exactly "yes" or "no" after trimming. Any other
            ' spelling, "Yes" included, leaves the engine option unchanged.
            If MaxTransSizeStr = "yes" Or MaxTransSizeStr = "no" Then DBEngine.SetOption(ImplicitCommitSync, (MaxTransSizeStr))
            If FldMaxBufferSizeStr > "" Then DBEngine.SetOption(FldMaxBufferSize, Val(FldMaxBufferSizeStr))
            ' The lock limit is only applied above 9500. For example, "20000" is passed to
            ' SetOption, while "9000", blank or non-numeric text is ignored.
            If Val(MaxLocksPerFile) > 9500 Then DBEngine.SetOption(DBMaxLocksPerFile, Val(MaxLocksPerFile))

        Catch ex As Exception
            ' Failures while reading the file or setting options are logged and swallowed, so
            ' construction never fails because of engine settings.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
        End Try
    End Sub
    Public Sub ProcessTransaction()
        Dim pbsA() As String
        Try
            Dim dxTrx As String = _dxTransaction
            If dxTrx > "" Then
                ' "^" becomes "&", and each two-character escape becomes the matching PBS
                ' separator before splitting. The first table gives header rows and the second
                ' gives stock rows. Text with fewer than two tables throws on pbsA(1), and the
                ' catch reports it as a "!" Status.
                dxTrx = dxTrx.Replace("^", "&")
                dxTrx = dxTrx.Replace("~~", PBS.splitTables)
                dxTrx = dxTrx.Replace("~_", PBS.splitColumns)
                dxTrx = dxTrx.Replace("~|", PBS.splitRows)
                pbsA = dxTrx.Split(PBS.splitTables)
                pbsO = pbsA(0).Split(PBS.splitRows)
                stkO = pbsA(1).Split(PBS.splitRows)
                ' p catches its own errors and reports them through Status, so this handler only
                ' sees decoding failures.
                Call p()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Re-resolves the PBO Stktrans UID of each resubmitted line. idline holds "ID:type:line", e.g.
    ''' "SO45:P:3". When the sent UID no longer exists, or now belongs to a different ID or line,
    ''' the UID is looked up again through the IDLine index on that triple. If a line cannot be
    ''' resolved, its UID is set to 0 and the scan ends there.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        Dim i As Integer
        ' If the header row has no idline column, every line's UID is zeroed, so SOReduce and the
        ' LastComDate lookup are skipped for all lines.
        If InStr(LCase(stkO(0)), "idline") = 0 Then
            ' UIDS ALREADY CHECKED
            For i = 1 To stkO.Length - 1
                Call PBS.putO(stkO, i, "uid", 0)
            Next
            Return True
        End If
        Dim rc As Boolean = True
        Dim StkLine As String
        Dim UID As Double
        Dim oTxt As String = ""
        Dim otype As String = ""
        Dim TIndex As Integer = 0
        Dim getUID As Microsoft.Office.Interop.Access.Dao.Recordset
        ' A separate recordset on PBO Stktrans lets the triple be sought without moving
        ' StkOrderSet, which stays on its UID index.
        getUID = Pbodb.OpenRecordset("Stktrans")
        getUID.Index = "IDLine"
        Try
            For i = 1 To stkO.Length - 1
                UID = Val(PBS.getO(stkO, i, "uid"))
                If UID > 0 Then
                    StkLine = Trim(PBS.getO(stkO, i, "idline"))
                    ' An idline with fewer than three ":"-separated parts throws here. The catch
                    ' turns that into a False return, which p reports as "Retrieved transaction ID
                    ' not found...".
                    oTxt = (StkLine.Split(":"))(0)
                    otype = (StkLine.Split(":"))(1)
                    TIndex = CInt(Val((StkLine.Split(":"))(2)))
                    ' Only lines of type "P" or "L" with a non-blank ID and a positive line number
                    ' are rechecked. Lines with UID 0 or other types keep the UID they were sent
                    ' with.
                    If Trim(oTxt) > "" And TIndex > 0 And (otype = "P" Or otype = "L") Then
                        StkOrderSet.Seek("=", UID)
                        If StkOrderSet.NoMatch Then
                            getUID.Seek("=", oTxt, otype, TIndex)
                            If getUID.NoMatch Then
                                Call PBS.putO(stkO, i, "uid", 0)
                                Exit For
                            End If
                            Call PBS.putO(stkO, i, "uid", Val(getUID.Fields("uid").Value & ""))
                        Else
                            If StkOrderSet.Fields("id").Value <> oTxt Or Val(StkOrderSet.Fields("lne").Value & "") <> TIndex Then
                                getUID.Seek("=", oTxt, otype, TIndex)
                                If getUID.NoMatch Then
                                    Call PBS.putO(stkO, i, "uid", 0)
                                    Exit For
                                End If
                                Call PBS.putO(stkO, i, "uid", Val(getUID.Fields("uid").Value & ""))
                            End If
                        End If
                    End If
                End If
            Next i
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            rc = False
        End Try
        ' getUID is opened before the Try, so it is closed on both the success and the error path.
        getUID.Close()
        Return rc
    End Function

    ''' <summary>
    ''' Runs the whole posting. Any failing step throws, and the handler rolls back if a transaction
    ''' is open, closes every recordset and sets Status to "!" plus the message. OpenRecordsets must
    ''' come first, because checkUIDS and every later step seek through its recordsets.
    ''' </summary>
    Private Sub p()
        Dim result As Boolean
        Try
            ' Make changes to
            ' PbsInfo File
            DBBeginTrans = 0
            OpenRecordsets()

            If _PostingUID > 0 Then
                result = checkUIDS()
                If Not result Then Throw New Exception("Retrieved transaction ID not found...")
            End If

            ' Header settings copied into fields that StkUpdate, Pbsupdate, SOReduce and
            ' NextBatchNo read later. CsgnList is the consignment area receiving the goods.
            CsgnList = PBS.getO(pbsO, 1, "CsgnList")
            Recall = PBS.getO(pbsO, 1, "Recall")
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            CsgnGI = Trim(PBS.getO(pbsO, 1, "CsgnGI"))

            ' The Info row supplies the warehouse area, the system date and the consignment
            ' switch. GLDateDT keeps its default when GLInfo.GLDate is not a date.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = (Infoset.Fields("CsgnYn").Value & "")
            PbsDateDT = Infoset.Fields("PbsDate").Value
            ' The header DueDate must convert to a Date. A blank or invalid value throws here,
            ' before any write.
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            If IsDate(GLInfoset.Fields("GLDate").Value) Then GLDateDT = GLInfoset.Fields("GLDate").Value

            ' Checked only for new postings, and only when both dates parse. A mismatch between
            ' the server's PbsDate and the menu's PbsDate stops the posting before the transaction
            ' begins.
            If _PostingUID = 0 And IsDate(PBS.getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                Dim SvrDate As Date = PBS.getO(pbsO, 1, "PbsDate")
                If PbsDateDT <> SvrDate Then
                    Throw New Exception("Server Date: " & PbsDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & SvrDate.ToString("dd/MMM/yyyy"))
                End If
            End If
            ' Duplicate guard for new postings: the newest GI for the same supplier and due date
            ' is fetched, and posting stops only when its BatchID equals this document's.
            If _PostingUID = 0 Then

                Dim sql As String
                If Activated999 Then
                    sql = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                Else
                    sql = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from PBS.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                End If
                sql = sql & "and SuppCode ='" & Replace(PBS.getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'GI' order By UID Desc"

                sql = PBS.setDBOpenString(sql, dbLocation)
                Dim SOCheck As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset(sql)
                If SOCheck.RecordCount > 0 Then
                    If Trim(SOCheck.Fields("SuppCode").Value & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                        ' BatchID is compared as text, so a blank or "0" BatchID skips the
                        ' duplicate check.
                        If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(SOCheck.Fields("BatchID").Value & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                                Throw New Exception("Duplicate: This Goods In has already processed so it was not updated again. If this continues to happen please advise Contoso Systems...")
                            End If
                        End If
                    End If
                End If
                SOCheck.Close()
            End If

            ' One transaction covers the steps below, and their order matters. InfoUpdate
            ' allocates recBatchNo, which StkUpdate and Pbsupdate stamp into their rows.
            ' RefreshShipDatesDAO uses DeleteSOParts from StkUpdate and must see the orders
            ' already reduced by SOReduce. SuppUpdate uses the batch number as well.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Info..."
            result = InfoUpdate()
            If Not result Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)

            Status = "Updating Products..."
            result = StkUpdate()
            If Not result Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

            Status = "Updating Transaction..."
            result = Pbsupdate()
            If Not result Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

            Status = "Updating Ship Dates..."
            ' DeleteSOParts lists the parts whose ship dates are recomputed. The empty first
            ' argument means no parts are collected from an existing transaction ID.
            result = RefreshShipDatesDAO("", DeleteSOParts)

            If Not result Then Throw New Exception("Error-RefreshShipDatesDAO " & PBS.errorMessage)

            Status = "Updating Supplier..."
            result = SuppUpdate()
            If Not result Then Throw New Exception("Error-SuppUpdate " & PBS.errorMessage)

            Status = "Finalising Update ..."
            ' Example: with LastPostingUID 41, a new posting stores 42, and _PostingUID becomes
            ' 42. A resubmitted posting 45 raises the stored value to 45, while a resubmitted 30
            ' leaves it at 41.
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)

            Status = "Finalising Update ..."
            ' Cleared before CommitTrans so that a later failure, including one after the commit,
            ' never attempts a rollback.
            DBBeginTrans = 0

            DBEngine.CommitTrans()


            ' Recall "E" cleanup runs after the commit, outside the transaction. It deletes the
            ' Stktrans rows SOReduce relabelled "XX", then removes each of this supplier's SO
            ' headers in PBO that no longer has Stktrans lines. Errors here are swallowed and do
            ' not change Status.
            If Recall = "E" Then
                Try
                    Pbodb.Execute("Delete from Stktrans where ID = 'XX'")
                Catch ex As Exception
                    'it doesnt ndo anything if nothing is returned - nothing to execute
                End Try


                ' The LEFT join with count(stktrans.uid) yields 0 Lines for SO headers whose lines
                ' are all gone, and only those headers are deleted.
                Dim sql As String = "select pbstrans.id, count(stktrans.uid) as Lines from pbstrans LEFT join stktrans on pbstrans.id = stktrans.id where pbstrans.suppcode = '" & Replace(Trim(PBS.getO(pbsO, 1, "SuppCode")), "'", "''") & "' and Pbstrans.TrnType='SO' group by pbstrans.id"
                Dim q As Microsoft.Office.Interop.Access.Dao.Recordset
                q = Pbodb.OpenRecordset(sql)

                ' PboSet gets its ID index here because OpenRecordsets leaves it unset. Pbsupdate
                ' sets the same index before its own seek.
                PboSet.Index = "ID"
                Try
                    If q.RecordCount > 0 Then
                        q.MoveFirst()
                        Do Until q.EOF
                            If Val(q.Fields("Lines").Value & "") = 0 Then
                                PboSet.Seek("=", Trim(q.Fields("ID").Value & ""))
                                If Not PboSet.NoMatch Then DeleteRec(PboSet)

                            End If
                            q.MoveNext()
                        Loop
                    End If
                Catch ex As Exception
                    'it doesnt ndo anything if nothing is returned - nothing to execute
                End Try

                q.Close()
            End If

            ' GLDirectUpdate is read after the commit. When it is true, the posting is passed to
            ' UpdateGL with the ID set by Pbsupdate, and only after every recordset and database
            ' here has been closed.
            Dim GLDirectUpdate As Boolean = False
            Dim GLPost As Microsoft.Office.Interop.Access.Dao.Recordset
            GLPost = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If GLPost.RecordCount > 0 Then
                GLPost.MoveFirst()
                GLDirectUpdate = GLPost.Fields("GLDirectUpdate").Value
            End If
            GLPost.Close()

            result = CloseRecordsets()
            If Not result Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)

            If GLDirectUpdate Then
                Dim GLU As New UpdateGL()
                GLU.dbLocation = dbLocation
                Dim GLResult As String = GLU.GLPost(dbLocation, _TransactionID, 0, False)
                ' A GL result starting with "!" still counts as completed, with the GL message
                ' appended, because the stock posting is already committed at this point.
                If Mid(GLResult, 1, 1) = "!" Then
                    Status = "Completed:" & GLResult
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If
            ' END OF Process
        Catch ex As Exception
            ' The raw encoded transaction is logged with the message so the failed document can be
            ' inspected. Rollback happens only while DBBeginTrans is -1.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " : " & _dxTransaction)
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Opens both databases with PBS.dbPwd and every table recordset the posting uses, then sets
    ''' the indexes that later Seek calls rely on. The Info, PBSInfo and BusInfo recordsets are
    ''' moved to their first row, which every step reads as the settings row.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        csgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        csgnAreaSet.Index = "Area"

        ' Read before PbsSet and GIStkSet are opened, because it decides which database holds the
        ' GI header and lines.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Not Activated999 Then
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
        ' StkOrderSet is the PBO Stktrans table keyed by UID. It is the source of the supplier
        ' order lines that checkUIDS, SOReduce and the LastComDate lookup seek into.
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
        InvPmtSet.Index = "Reference"

        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
        ' GLInfo is opened without MoveFirst, and p reads GLDate from whatever row DAO opens on.
        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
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
            closeRS(PbsSet)
            closeRS(GIStkSet)
            closeRS(Suppset)
            closeRS(PGrphSet)
            closeRS(CsgnSet)
            closeRS(CsgnGrphSet)
            closeRS(SGrphset)
            closeRS(Altset)
            closeRS(csgnAreaSet)
            closeRS(StkOrderSet)
            closeRS(GLInfoset)
            closeRS(PboSet)
            closeRS(InvPmtSet)
            closeRS(SOInvSet)
            closeDB(Pbsdb)
            closeDB(Pbodb)

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

#Region "Subs"

    ''' <summary>
    ''' Allocates the next batch number and saves the incremented counter (UpdateCounter -1). A
    ''' failure comes back as False with PBS.errorMessage set, and p then aborts the transaction.
    ''' </summary>
    Private Function InfoUpdate() As Boolean
        Try
            recBatchNo = NextBatchNo(-1)
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function


    Public Function SuppUpdate() As Boolean
        Try
            ' The net amount posted to supplier balances is Total less Duty, AgentCost, Insurance
            ' and Freight, e.g. 1000 - 50 - 20 - 10 - 20 = 900.
            Dim skipPer As Double = Val(PBS.getO(pbsO, 1, "Total")) - Val(PBS.getO(pbsO, 1, "Duty")) - Val(PBS.getO(pbsO, 1, "AgentCost")) - Val(PBS.getO(pbsO, 1, "Insurance")) - Val(PBS.getO(pbsO, 1, "Freight"))
            Dim SuppCode As String = PBS.getO(pbsO, 1, "SuppCode")
            Suppset.Seek("=", SuppCode)

            ' An unknown supplier is skipped here. Pbsupdate, which runs earlier, has already
            ' failed the posting in that case.
            If Not Suppset.NoMatch Then
                If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                ' FOB totals always go to the supplier named on the document, not to its bill-to
                ' account.
                Suppset.Fields("FOBValMtd").Value = Val(Suppset.Fields("FOBValMtd").Value & "") + Val(PBS.getO(pbsO, 1, "FOBTotal"))
                Suppset.Fields("FOBValYtd").Value = Val(Suppset.Fields("FOBValYtd").Value & "") + Val(PBS.getO(pbsO, 1, "FOBTotal"))
                Suppset.Fields("LastModified").Value = DueDateDT.ToString("dd/MMM/yyyy")
                Suppset.Fields("BatchNo").Value = recBatchNo
                If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)

                ' With GL import on, the ageing buckets belong to the billing account. This is the
                ' supplier's own Billto if set, otherwise the supplier itself, and a non-blank
                ' header BillTo overrides both.
                If Pbsinfoset.Fields("GLImportGI").Value = True Then
                    If Trim(Suppset.Fields("Billto").Value & "") > "" Then
                        Suppset.Seek("=", Suppset.Fields("Billto").Value & "")
                    Else
                        Suppset.Seek("=", SuppCode)
                    End If
                    If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then Suppset.Seek("=", Trim(PBS.getO(pbsO, 1, "BillTo")))
                    If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    ' Months are counted as Year*12+Month so ageing works across year ends. For
                    ' example, a due month 11 against current month 1 of the next year differs by
                    ' 2 and lands in "S" (SixtyDays). A due month later than the current one is
                    ' "F", which goes to Future and is left out of Total.
                    Dim InvMth As Long = Year(DueDateDT) * 12 + Month(DueDateDT)
                    Dim CurrentMth As Long = Year(PbsDateDT) * 12 + Month(PbsDateDT)

                    Dim InvStatus As String = "F"
                    If InvMth = CurrentMth Then InvStatus = "C"
                    If InvMth = CurrentMth - 1 Then InvStatus = "T"
                    If InvMth = CurrentMth - 2 Then InvStatus = "S"
                    If InvMth <= CurrentMth - 3 Then InvStatus = "N"

                    If InvStatus = "C" Then Suppset.Fields("Current").Value = Val(Suppset.Fields("Current").Value & "") + skipPer
                    If InvStatus = "T" Then Suppset.Fields("ThirtyDays").Value = Val(Suppset.Fields("ThirtyDays").Value & "") + skipPer
                    If InvStatus = "S" Then Suppset.Fields("SixtyDays").Value = Val(Suppset.Fields("SixtyDays").Value & "") + skipPer
                    If InvStatus = "N" Then Suppset.Fields("NinetyDays").Value = Val(Suppset.Fields("NinetyDays").Value & "") + skipPer
                    If InvStatus = "F" Then Suppset.Fields("Future").Value = Val(Suppset.Fields("Future").Value & "") + skipPer
                    If InvStatus <> "F" Then Suppset.Fields("Total").Value = Val(Suppset.Fields("Total").Value & "") + skipPer
                    Suppset.Fields("PurValMtd").Value = Val(Suppset.Fields("PurValMtd").Value & "") + skipPer
                    Suppset.Fields("PurValYtd").Value = Val(Suppset.Fields("PurValYtd").Value & "") + skipPer
                    Suppset.Fields("LastModified").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    ' With GL on, the same net amount is aged again into the GL buckets, measured
                    ' against GLDateDT instead of the system date, so the two sets of buckets can
                    ' fall into different periods.
                    If Infoset.Fields("GLYN").Value = True Then
                        If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                        InvMth = Year(DueDateDT) * 12 + Month(DueDateDT)
                        CurrentMth = Year(GLDateDT) * 12 + Month(GLDateDT)

                        InvStatus = "F"
                        If InvMth = CurrentMth Then InvStatus = "C"
                        If InvMth = CurrentMth - 1 Then InvStatus = "T"
                        If InvMth = CurrentMth - 2 Then InvStatus = "S"
                        If InvMth <= CurrentMth - 3 Then InvStatus = "N"

                        If InvStatus = "C" Then Suppset.Fields("GLCurrent").Value = Val(Suppset.Fields("GLCurrent").Value & "") + skipPer
                        If InvStatus = "T" Then Suppset.Fields("GL30Days").Value = Val(Suppset.Fields("GL30Days").Value & "") + skipPer
                        If InvStatus = "S" Then Suppset.Fields("GL60Days").Value = Val(Suppset.Fields("GL60Days").Value & "") + skipPer
                        If InvStatus = "N" Then Suppset.Fields("GL90Days").Value = Val(Suppset.Fields("GL90Days").Value & "") + skipPer
                        If InvStatus = "F" Then Suppset.Fields("GLInvFuture").Value = Val(Suppset.Fields("GLInvFuture").Value & "") + skipPer
                        If InvStatus <> "F" Then Suppset.Fields("GLTotal").Value = Val(Suppset.Fields("GLTotal").Value & "") + skipPer
                        If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    End If

                    ' Graph figures go to the document's supplier again, in the row for the due
                    ' date's year and month, which is created when missing.
                    Suppset.Seek("=", SuppCode)
                    Mth = DateAndTime.Month(DueDateDT)
                    Yr = DateAndTime.Year(DueDateDT)
                    SGrphset.Seek("=", SuppCode, Yr, Mth)
                    If Not SGrphset.NoMatch Then
                        If EditRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    Else
                        If AddNewRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                        SGrphset.Fields("SuppCode").Value = SuppCode
                        SGrphset.Fields("Year").Value = Yr
                        SGrphset.Fields("Month").Value = Mth
                    End If
                    SGrphset.Fields("PurchFOB").Value = Val(SGrphset.Fields("PurchFOB").Value & "") + Val(PBS.getO(pbsO, 1, "FOBTotal"))
                    ' This block only runs when GLImportGI is set, so PurchVal is always added
                    ' here alongside PurchFOB.
                    If Pbsinfoset.Fields("GLImportGI").Value = True Then SGrphset.Fields("PurchVal").Value = Val(SGrphset.Fields("PurchVal").Value & "") + skipPer
                    If UpdateRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the GI header row and, under GL import, the matching supplier invoice in InvPmt. The
    ''' supplier must exist or the posting fails. The header ID built here becomes PostingID and
    ''' TransactionID.
    ''' </summary>
    Private Function Pbsupdate() As Boolean
        Try
            Dim SuppCode As String = PBS.getO(pbsO, 1, "SuppCode")
            ' BackOrders is re-read as an integer so that the recall test below uses the header
            ' value.
            BackOrders = CInt(Val(PBS.getO(pbsO, 1, "BackOrders")))
            Dim total As Double = Val(PBS.getO(pbsO, 1, "Total"))

            Suppset.Seek("=", SuppCode)
            If Suppset.NoMatch Then Throw New Exception("Error PbsUpdate Supplier: " & SuppCode & " not Found")
            ' A recall without back orders removes the SO header "SO"+OrderNo from PBO. Its lines
            ' were already cleared per line by SOReduce during StkUpdate.
            If Recall > "" And BackOrders = 0 Then
                If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then
                    PboSet.Index = "ID"
                    PboSet.Seek("=", "SO" & Trim(PBS.getO(pbsO, 1, "OrderNo")))
                    If Not PboSet.NoMatch Then
                        If DeleteRec(PboSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                    End If
                End If
            End If
            If AddNewRec(PbsSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

            ' BillTo precedence: the document's supplier, then the supplier record's BillTo, then
            ' a header BillTo cut to the field size.
            PbsSet.Fields("SuppCode").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            PbsSet.Fields("BillTo").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            If Trim(Suppset.Fields("BillTo").Value & "") > "" Then PbsSet.Fields("Billto").Value = Trim(Suppset.Fields("BillTo").Value & "")
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Mid(Trim(PBS.getO(pbsO, 1, "BillTo")), 1, PbsSet.Fields("BillTo").Size)
            ' Text fields are set only when non-blank and are cut to the field's Size, so
            ' over-long input does not make UpdateRec fail.
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Mid(Trim(PBS.getO(pbsO, 1, "Name")), 1, PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address1")), 1, PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address2")), 1, PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Mid(Trim(PBS.getO(pbsO, 1, "Address3")), 1, PbsSet.Fields("Address3").Size)
            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "OrderNo")), 1, PbsSet.Fields("OrderNo").Size)
            If Trim(PBS.getO(pbsO, 1, "InvNo")) > "" Then PbsSet.Fields("InvNo").Value = Mid(Trim(PBS.getO(pbsO, 1, "InvNo")), 1, PbsSet.Fields("InvNo").Size)
            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Mid(Trim(PBS.getO(pbsO, 1, "Reference")), 1, PbsSet.Fields("Reference").Size)
            If Trim(PBS.getO(pbsO, 1, "EnterBy")) > "" Then PbsSet.Fields("EnterBy").Value = Mid(Trim(PBS.getO(pbsO, 1, "EnterBy")), 1, PbsSet.Fields("EnterBy").Size)
            If Trim(PBS.getO(pbsO, 1, "Message")) > "" Then PbsSet.Fields("Message").Value = Mid(Trim(PBS.getO(pbsO, 1, "Message")), 1, PbsSet.Fields("Message").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)


            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("ExRate").Value = Val(PBS.getO(pbsO, 1, "ExRate"))
            PbsSet.Fields("Duty").Value = Val(PBS.getO(pbsO, 1, "Duty"))
            PbsSet.Fields("AgentCost").Value = Val(PBS.getO(pbsO, 1, "AgentCost"))
            PbsSet.Fields("Insurance").Value = Val(PBS.getO(pbsO, 1, "Insurance"))
            PbsSet.Fields("Freight").Value = Val(PBS.getO(pbsO, 1, "Freight"))

            ' The header ID is "GI" plus the batch number, with Str's leading space trimmed. For
            ' example, batch 121 gives "GI121", and the same ID is put on every GI stock row.
            PbsSet.Fields("Id").Value = "GI" & Trim(Str(recBatchNo))
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("TrnType").Value = "GI"
            ' Under GL import, Total, SubTotal and Unpaid hold the net amount, and an unpaid
            ' invoice of that amount is raised in InvPmt. Otherwise the full Total is recorded as
            ' already paid.
            If Pbsinfoset.Fields("GLImportGI").Value = True Then
                'if the invoice is mulit supplier then the inv value will just be for the orders from the same supplier
                PbsSet.Fields("Unpaid").Value = total - Val(PBS.getO(pbsO, 1, "Duty")) - Val(PBS.getO(pbsO, 1, "AgentCost")) - Val(PBS.getO(pbsO, 1, "Insurance")) - Val(PBS.getO(pbsO, 1, "Freight"))
                PbsSet.Fields("Paid").Value = 0
                PbsSet.Fields("Total").Value = total - Val(PBS.getO(pbsO, 1, "Duty")) - Val(PBS.getO(pbsO, 1, "AgentCost")) - Val(PBS.getO(pbsO, 1, "Insurance")) - Val(PBS.getO(pbsO, 1, "Freight"))
                PbsSet.Fields("SubTotal").Value = total - Val(PBS.getO(pbsO, 1, "Duty")) - Val(PBS.getO(pbsO, 1, "AgentCost")) - Val(PBS.getO(pbsO, 1, "Insurance")) - Val(PBS.getO(pbsO, 1, "Freight"))
                'Create InvPmt record
                If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("ApplyDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("CustSupp").Value = Trim(Suppset.Fields("SuppCode").Value & "")
                ' CustSupp follows the same precedence as the header BillTo: supplier code, then
                ' the supplier's BillTo, then the header BillTo.
                If Trim(Suppset.Fields("BillTo").Value & "") > "" Then InvPmtSet.Fields("CustSupp").Value = Trim(Suppset.Fields("BillTo").Value & "")

                'if BillTo was defined in the GI then the raised invoice must use it.
                If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then InvPmtSet.Fields("CustSupp").Value = PBS.getO(pbsO, 1, "BillTo")

                ' The reference is "GI" + supplier + "-" + document reference, truncated to the
                ' field. For example, supplier "ABC" with reference "INV9" gives "GIABC-INV9".
                InvPmtSet.Fields("Reference").Value = Left("GI" & SuppCode & "-" & Trim(PBS.getO(pbsO, 1, "Reference")), InvPmtSet.Fields("Reference").Size)
                InvPmtSet.Fields("Amount").Value = total - Val(PBS.getO(pbsO, 1, "Duty")) - Val(PBS.getO(pbsO, 1, "AgentCost")) - Val(PBS.getO(pbsO, 1, "Insurance")) - Val(PBS.getO(pbsO, 1, "Freight"))
                If Trim(PBS.getO(pbsO, 1, "Invno")) > "" Then InvPmtSet.Fields("Invno").Value = Left(PBS.getO(pbsO, 1, "Invno"), InvPmtSet.Fields("InvNo").Size)
                InvPmtSet.Fields("GST").Value = 0
                InvPmtSet.Fields("Batch").Value = recBatchNo
                If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)

            Else
                PbsSet.Fields("Unpaid").Value = 0
                PbsSet.Fields("Paid").Value = Val(total)
                PbsSet.Fields("Total").Value = Val(total)
                PbsSet.Fields("SubTotal").Value = Val(total)
            End If
            PbsSet.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now()
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            ' The supplier's phone, fax and account number are copied into the three delivery
            ' address lines when present.
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("DelAd1").Value = Suppset.Fields("Phone").Value & ""
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("DelAd2").Value = Suppset.Fields("Fax").Value & ""
            If Trim(Suppset.Fields("Account").Value & "") > "" Then PbsSet.Fields("DelAd3").Value = Suppset.Fields("Account").Value & ""
            PbsSet.Fields("BatchNo").Value = recBatchNo
            PbsSet.Fields("DontPost").Value = True
            PbsSet.Fields("FileStatus").Value = "Y"
            PbsSet.Fields("EnteredFrom").Value = "GIM"
            PbsSet.Fields("Source").Value = "v12"
            PbsSet.Fields("BatchNo").Value = recBatchNo

            ' The header is released to the GL (DontPost False, GLStatus "PBS") only when both GL
            ' and GL import are switched on.
            If (Infoset.Fields("GLYN").Value = True) And (Pbsinfoset.Fields("GLImportGI").Value = True) Then
                PbsSet.Fields("GLStatus").Value = "PBS"
                PbsSet.Fields("filestatus").Value = "Y"
                PbsSet.Fields("DontPost").Value = False
            End If
            ' With consignment and a receiving area, Area records that area and Arrival records
            ' the warehouse. Otherwise Area is the warehouse.
            If CsgnYN And CsgnList > "" Then
                PbsSet.Fields("Area").Value = CsgnList
                PbsSet.Fields("Arrival").Value = CsgnWH
            Else
                PbsSet.Fields("Area").Value = CsgnWH
            End If
            If Trim(PBS.getO(pbsO, 1, "AuthCode")) > "" Then PbsSet.Fields("SalesMan").Value = Trim(PBS.getO(pbsO, 1, "AuthCode"))
            If UpdateRec(PbsSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each stock line with a part code, this updates the product and its area row, location
    ''' quantity, supplier order, graphs and supplier alternative, then writes one GI Stktrans row.
    ''' "Supp" is the quantity received, "Price" the unit cost and "Nett" the line value. The first
    ''' failing write throws, and the function returns False.
    ''' </summary>
    Private Function StkUpdate() As Boolean
        Dim OrderQty As Single
        Dim ordered As Single
        Dim OrdVal As Double

        Dim nett As Double
        Dim mcost As Single
        Dim MCost1 As Double
        Dim Mstk As Single
        Dim lineOK As Boolean
        Dim CurrCost As Double
        Dim oCurrCost As Double
        Dim InStkQty As Single
        Dim InStkVal As Double
        Dim CsgnLineMoveQty As Single
        Dim areaList As String = CsgnList
        lineOK = True
        Dim LineQty As Single
        Dim Supp As String = Trim(PBS.getO(pbsO, 1, "SuppCode"))
        Dim sdate As String = Trim(PBS.getO(pbsO, 1, "DueDate"))
        Dim sql As String

        Dim ddate As Date = sdate
        ' Rebuilt on every run so that only this document's parts get their ship dates refreshed.
        DeleteSOParts = ""

        Try
            Dim pbsdat As Date = PbsDateDT
            For Ent = 1 To stkO.Length - 1
                Dim prod As String = PBS.getO(stkO, Ent, "Part")
                ' String comparison: an empty part, or one of at most 20 spaces, does not sort
                ' above Space(20), so the whole line, including its GI row, is skipped.
                If prod > Space(20) Then
                    Dim oSupp As Single = Val(PBS.getO(stkO, Ent, "Supp"))
                    Dim rprice As Double = Val(PBS.getO(stkO, Ent, "Price"))
                    Dim FobPrice As Double = Val(PBS.getO(stkO, Ent, "FOB"))
                    Dim Duty As Double = Val(PBS.getO(stkO, Ent, "Duty"))
                    Dim Sprice As Double = Val(PBS.getO(stkO, Ent, "Nett"))
                    Prodset.Seek("=", prod)
                    ' Only parts found in Product get stock, cost, order and graph updates. The
                    ' SOInv update and the GI row further down are still written for unknown
                    ' parts.
                    If Not Prodset.NoMatch Then
                        'delete all SO's if BackOrders are = 0 - to allow linking of SO's to Item (UID)
                        If Trim(prod) > "" Then
                            If DeleteSOParts > "" Then DeleteSOParts = DeleteSOParts & ","
                            DeleteSOParts = DeleteSOParts & Trim(prod)
                        End If
                        ' A zero quantity leaves product stock, cost and value untouched. The
                        ' order, graph and GI records below are still processed.
                        If oSupp <> 0 Then
                            If EditRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            Dim origAveCost As Single = Val(Prodset.Fields("AveCost").Value & "")
                            MCost1 = Val(Prodset.Fields("LastCost").Value & "")
                            Dim origInStk As Single = Val(Prodset.Fields("InStkQty").Value & "")
                            Qrec(Prodset, "InStkQty", "", oSupp)
                            InStkQty = Val(Prodset.Fields("Instkqty").Value & "")
                            Qrec(Prodset, "PurQtyMtd", "", oSupp)
                            Qrec(Prodset, "PurQtyYtd", "", oSupp)
                            Qrec(Prodset, "PurValMtd", "", Sprice)
                            Qrec(Prodset, "PurValYtd", "", Sprice)
                            Prodset.Fields("LastSupp").Value = Trim(Supp)
                            Prodset.Fields("LPurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            If Not IsDate(Prodset.Fields("FPurDate").Value & "") Then Prodset.Fields("FpurDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            ' A non-zero price moves the old LastCost and Price3 into AllocQty and
                            ' AllocVal. Only a positive quantity replaces LastCost, so returns
                            ' keep the existing cost.
                            If rprice <> 0 Then
                                Prodset.Fields("AllocQty").Value = Val(Prodset.Fields("LastCost").Value & "")
                                Prodset.Fields("AllocVal").Value = Val(Prodset.Fields("Price3").Value & "")
                                If oSupp > 0 Then Prodset.Fields("LastCost").Value = rprice
                            End If
                            Prodset.Fields("Duty").Value = Duty
                            If Val(PBS.getO(pbsO, 1, "RePrice")) = 1 Then
                                Prodset.Fields("Price1").Value = Val(PBS.getO(stkO, Ent, "Price1"))
                                Prodset.Fields("Price2").Value = Val(PBS.getO(stkO, Ent, "Price2"))
                                Prodset.Fields("Price3").Value = Val(PBS.getO(stkO, Ent, "Price3"))
                                Prodset.Fields("Price4").Value = Val(PBS.getO(stkO, Ent, "Price4"))
                                Prodset.Fields("Price5").Value = Val(PBS.getO(stkO, Ent, "Price5"))
                                Prodset.Fields("Price6").Value = Val(PBS.getO(stkO, Ent, "Price6"))
                            End If
                            ' The FOB price becomes CurrCost only when neither BaseCost nor POS is
                            ' set and the quantity is positive.
                            If Infoset.Fields("BaseCost").Value = False And Pbsinfoset.Fields("POS").Value = False And oSupp > 0 Then
                                If FobPrice <> 0 Then Prodset.Fields("CurrCost").Value = FobPrice
                            End If
                            ' Weighted average example: 10 in stock at 5, receiving 20 at 8, gives
                            ' 30 in stock and (10*5 + 20*8)/30 = 7. The new price is taken as-is
                            ' when the old average is 0, the old stock is 1 or less, or the new
                            ' stock is below 1.
                            If rprice <> 0 Then
                                oCurrCost = rprice
                                Mstk = Val(Prodset.Fields("InStkQty").Value & "")
                                'Work out Weighted Average Cost
                                'Average Cost is computed (Original Instock QTY * Average Cost) + (Supp * Cost) / (Original Instock QTY + Supplier Qty)
                                If origAveCost = 0 Or origInStk <= 1 Or Mstk < 1 Then
                                    Prodset.Fields("AveCost").Value = oCurrCost
                                Else
                                    Prodset.Fields("AveCost").Value = ((origInStk * origAveCost) + (oSupp * oCurrCost)) / Mstk
                                End If
                            End If
                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            ' With consignment, the area row for CsgnList is created when missing
                            ' and gets the same quantity, value and average-cost treatment, using
                            ' the area's own previous average and stock.
                            If CsgnYN Then
                                CsgnSet.Seek("=", prod, CsgnList)
                                If Not CsgnSet.NoMatch Then
                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                Else
                                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                    CsgnSet.Fields("Part").Value = prod
                                    CsgnSet.Fields("Area").Value = CsgnList
                                End If
                                mcost = Val(CsgnSet.Fields("AveCost").Value & "")
                                Mstk = Val(CsgnSet.Fields("InStkQty").Value & "")
                                Qrec(CsgnSet, "PurQtyMtd", "", oSupp)
                                Qrec(CsgnSet, "PurQtyYtd", "", oSupp)
                                Qrec(CsgnSet, "PurValMtd", "", Sprice)
                                Qrec(CsgnSet, "PurValYtd", "", Sprice)

                                Qrec(CsgnSet, "InStkQty", "", oSupp)
                                If rprice <> 0 Then
                                    oCurrCost = rprice
                                    CsgnSet.Fields("CurrCost").Value = oCurrCost
                                    CsgnSet.Fields("LastCost").Value = oCurrCost
                                    Dim iStk As Single = Val(CsgnSet.Fields("InStkQty").Value & "")
                                    If mcost = 0 Or Mstk <= 1 Or iStk < 1 Then
                                        CsgnSet.Fields("AveCost").Value = oCurrCost
                                    Else
                                        CsgnSet.Fields("AveCost").Value = ((Mstk * mcost) + (oSupp * oCurrCost)) / iStk
                                    End If
                                End If
                                ' Area stock and local values are priced with the product's
                                ' AveCost, not the area's own average computed just above.
                                CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                ' Local quantity is stock less customer and job-card commitments.
                                ' For example, 30 in stock with 4 and 6 committed gives 20.
                                CsgnSet.Fields("LocalQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") - Val(CsgnSet.Fields("CustOrdQty").Value & "") - Val(CsgnSet.Fields("JCOrdQty").Value & "")
                                CsgnSet.Fields("LocalVal").Value = Val(CsgnSet.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                                CsgnSet.Fields("LPurDate").Value = DueDateDT
                                If Not IsDate(CsgnSet.Fields("FPurDate").Value) Then CsgnSet.Fields("FPurDate").Value = sdate
                                CsgnLineMoveQty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                ' With SyncLocationQty on, blank locations become "TBA" so the
                                ' ProdLcn row always has a location. The warehouse area uses the
                                ' product's location, and other areas use the area row's location.
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    If CsgnList = CsgnWH Then
                                        rc = updateLcnDAO(prod, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), oSupp)
                                    Else
                                        rc = updateLcnDAO(prod, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), oSupp)
                                    End If
                                    If Not rc Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                End If
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                CsgnSet.Seek("=", prod, CsgnWH)
                                Dim qty As Single
                                If CsgnSet.NoMatch = False Then
                                    qty = Val(CsgnSet.Fields("InStkqty").Value & "")
                                Else
                                    qty = 0
                                End If
                                ' Product stock becomes the sum over counted areas. Because CsgnYN
                                ' is true here, getInStkQtyDAO moves only CsgnSet and csgnAreaSet,
                                ' leaving Prodset on the record being edited.
                                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(prod, "ALL", CsgnYN)
                                InStkQty = qty
                            Else
                                ' Without consignment, the location row is keyed with an empty
                                ' area, and local quantity is derived from product stock.
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                                    rc = updateLcnDAO(prod, "", Trim(Prodset.Fields("Location").Value & ""), oSupp)
                                    If Not rc Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                End If
                                Prodset.Fields("LocalQty").Value = Val(Prodset.Fields("InStkQty").Value & "") - Val(Prodset.Fields("CustOrdQty").Value & "") - Val(Prodset.Fields("JCOrdQty").Value & "")
                                InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
                            End If


                            Prodset.Fields("LocalVal").Value = Val(Prodset.Fields("LocalQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                            ' Products flagged ZeroStock never carry stock or cost, so every value
                            ' computed above is reset to 0 before saving.
                            If Prodset.Fields("ZeroStock").Value = True Then
                                Prodset.Fields("InStkVal").Value = 0
                                Prodset.Fields("InStkQty").Value = 0
                                Prodset.Fields("LocalQty").Value = 0
                                Prodset.Fields("LocalVal").Value = 0
                                Prodset.Fields("AveCost").Value = 0
                                Prodset.Fields("LastCost").Value = 0
                            End If
                            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
                            Prodset.Fields("LastModified").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            Prodset.Fields("BatchNo").Value = recBatchNo
                            If UpdateRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                        End If

                        ' A line linked to a supplier order line reduces that order. SOReduce
                        ' edits Prodset in place, so Prodset must still be positioned on this
                        ' part.
                        If Val(PBS.getO(stkO, Ent, "UID")) > 0 Then
                            Dim ReturnLine As Integer = Ent
                            If Not SOReduce(prod, oSupp, rprice, LineQty, Trim(PBS.getO(stkO, Ent, "OrderNo")), Val(PBS.getO(stkO, Ent, "UID")), ReturnLine) Then
                                Throw New Exception(PBS.errorMessage)
                            End If
                            ' The order date is cleared here. RefreshShipDatesDAO later sets it
                            ' again from any remaining open orders, because this part is in
                            ' DeleteSOParts.
                            If Businfoset.Fields("ShowSODate").Value = True Then
                                'if the part is not on a SO then Null the SuppOrdDate Field as well.
                                Prodset.Seek("=", prod)
                                If Not Prodset.NoMatch Then
                                    If EditRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                    Prodset.Fields("SuppordDate").Value = System.DBNull.Value
                                    If UpdateRec(Prodset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                End If
                            End If
                        End If


                        Mth = Month(DueDateDT)
                        Yr = Year(DueDateDT)
                        ' The product graph row for the due date's year and month is created when
                        ' missing, then accumulates quantity and value.
                        PGrphSet.Seek("=", prod, Yr, Mth)
                        If Not PGrphSet.NoMatch Then
                            If EditRec(PGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                        Else
                            If AddNewRec(PGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            PGrphSet.Fields("Part").Value = prod
                            PGrphSet.Fields("Year").Value = Yr
                            PGrphSet.Fields("Month").Value = Mth
                        End If
                        Qrec(PGrphSet, "PurchQty", "", oSupp)
                        Qrec(PGrphSet, "PurchVal", "", Sprice)

                        If UpdateRec(PGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                        ' With consignment, the area graph row is keyed on the receiving area
                        ' (CsgnList) as well as part, year and month.
                        If CsgnYN Then
                            CsgnGrphSet.Seek("=", prod, areaList, Yr, Mth)
                            If Not CsgnGrphSet.NoMatch Then
                                If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            Else
                                If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                CsgnGrphSet.Fields("Part").Value = prod
                                CsgnGrphSet.Fields("Area").Value = areaList
                                CsgnGrphSet.Fields("Year").Value = Yr
                                CsgnGrphSet.Fields("Month").Value = Mth
                            End If
                            Qrec(CsgnGrphSet, "PurchQty", "", oSupp - ordered)
                            Qrec(CsgnGrphSet, "PurchVal", "", Sprice - OrdVal)
                            If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                        End If

                        ' The supplier alternative is only touched for positive quantities. An
                        ' existing row is overwritten only with positive cost and FOB, while a new
                        ' row takes them as-is.
                        If oSupp > 0 Then
                            Altset.Seek("=", prod, Supp)
                            If Not Altset.NoMatch Then
                                If EditRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                If rprice > 0 Then Altset.Fields("SuppCost").Value = rprice
                                If FobPrice > 0 Then Altset.Fields("SuppFOB").Value = FobPrice
                                If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then Altset.Fields("SuppInv").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), Altset.Fields("SuppInv").Size)
                                Altset.Fields("SuppDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                If UpdateRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            Else
                                If AddNewRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                Altset.Fields("SuppProd").Value = prod
                                Altset.Fields("SuppCode").Value = Supp
                                Altset.Fields("SuppCost").Value = rprice
                                Altset.Fields("SuppFOB").Value = FobPrice
                                If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then Altset.Fields("SuppInv").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), Altset.Fields("SuppInv").Size)
                                Altset.Fields("SuppDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                If UpdateRec(Altset) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            End If

                        End If
                    End If

                    ' The SOInv row is matched on supplier, header order number and part. When
                    ' found, it is marked supplied with status "GIMP" and this document's
                    ' reference, quantity and price.
                    If Trim(Trim(PBS.getO(pbsO, 1, "OrderNo"))) > "" Then
                        SOInvSet.Seek("=", Supp, Trim(PBS.getO(pbsO, 1, "OrderNo")), Trim(prod))
                        If Not SOInvSet.NoMatch Then
                            If EditRec(SOInvSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                            SOInvSet.Fields("InvoiceNumber").Value = Trim(PBS.getO(pbsO, 1, "Reference"))
                            SOInvSet.Fields("DateSupplied").Value = DueDateDT.ToString("dd/MMM/yyyy")
                            SOInvSet.Fields("QtySupplied").Value = oSupp
                            SOInvSet.Fields("PriceSupplied").Value = rprice
                            SOInvSet.Fields("Status").Value = "GIMP"

                            If UpdateRec(SOInvSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)

                        End If
                    End If
                    ' Every processed line gets a GI Stktrans row under the header's ID, with Lne
                    ' set to the line's row index.
                    If AddNewRec(GIStkSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                    GIStkSet.Fields("TrnType").Value = "GI"
                    GIStkSet.Fields("Reference").Value = Supp
                    ' The line's own reference is used as InvNo when it sorts after "0" as text.
                    ' Otherwise the header Reference is used.
                    If Trim(PBS.getO(stkO, Ent, "Reference") & "") > "0" Then
                        GIStkSet.Fields("InvNo").Value = Trim(Left(PBS.getO(stkO, Ent, "Reference"), GIStkSet.Fields("InvNo").Size))
                    Else
                        GIStkSet.Fields("InvNo").Value = Trim(Left(Trim(PBS.getO(pbsO, 1, "Reference")) & "", GIStkSet.Fields("InvNo").Size))
                    End If
                    GIStkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
                    GIStkSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    GIStkSet.Fields("ShipDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                    GIStkSet.Fields("Part").Value = Trim(prod)
                    If Trim(PBS.getO(stkO, Ent, "Desc")) > "" Then GIStkSet.Fields("Desc").Value = Trim(Left(PBS.getO(stkO, Ent, "Desc"), GIStkSet.Fields("Desc").Size))
                    If Trim(PBS.getO(stkO, Ent, "OrderNo")) > "" Then GIStkSet.Fields("OrderNo").Value = Left(PBS.getO(stkO, Ent, "OrderNo"), GIStkSet.Fields("OrderNo").Size)
                    GIStkSet.Fields("Supp").Value = oSupp
                    GIStkSet.Fields("FOB").Value = FobPrice
                    GIStkSet.Fields("DutyRate").Value = Duty
                    GIStkSet.Fields("Price").Value = rprice
                    GIStkSet.Fields("Nett").Value = Sprice
                    GIStkSet.Fields("CommitVal").Value = Sprice
                    GIStkSet.Fields("CommitQty").Value = oSupp
                    GIStkSet.Fields("Lne").Value = Ent

                    ' Stock after posting: the total over counted areas and the receiving area's
                    ' quantity. Without consignment, both calls return the product's InStkQty.
                    GIStkSet.Fields("Instkqty").Value = getInStkQtyDAO(prod, "ALL", CsgnYN)
                    GIStkSet.Fields("WHQty").Value = getInStkQtyDAO(prod, areaList, CsgnYN)
                    If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then GIStkSet.Fields("Grpcode").Value = Left(Prodset.Fields("GrpCode").Value & "", GIStkSet.Fields("Grpcode").Size)
                    If Trim(Prodset.Fields("Location").Value & "") > "" Then GIStkSet.Fields("Location").Value = Left(Prodset.Fields("Location").Value & "", GIStkSet.Fields("Location").Size)
                    If CsgnYN And CsgnList > "" Then
                        GIStkSet.Fields("FromArea").Value = CsgnList
                        GIStkSet.Fields("ToArea").Value = CsgnGI
                    End If
                    GIStkSet.Fields("EnteredFrom").Value = "GIM"
                    GIStkSet.Fields("Source").Value = "v12"
                    GIStkSet.Fields("BatchNo").Value = recBatchNo
                    ' LastComDate is copied from the linked supplier order line when it has one.
                    ' Otherwise the system date is used.
                    Dim lcdate As Date = PbsDateDT
                    If Val(PBS.getO(stkO, Ent, "UID")) > 0 Then
                        StkOrderSet.Seek("=", Val(PBS.getO(stkO, Ent, "UID")))
                        If Not StkOrderSet.NoMatch Then
                            If Not IsDBNull(StkOrderSet.Fields("LastComDate").Value) Then
                                lcdate = StkOrderSet.Fields("LastComDate").Value
                            End If
                        End If
                    End If


                    GIStkSet.Fields("LastComDate").Value = lcdate
                    Dim LnNo As Integer
                    Dim SerialNumbers As String = Trim(PBS.getO(stkO, Ent, "SerialNo"))
                    ' Serials are comma-separated. For example, "A1,B2,C3" stores "A1+" in
                    ' SerialNo, the full text in SerialNumbers, and three SerialNumbers table rows
                    ' "A1", "B2" and "C3". A single serial is stored without "+".
                    If SerialNumbers > "" Then
                        LnNo = InStr(SerialNumbers, ",")
                        If LnNo > 0 Then
                            GIStkSet.Fields("SerialNo").Value = Left(Mid(SerialNumbers, 1, LnNo - 1) & "+", GIStkSet.Fields("SerialNo").Size)
                        Else
                            GIStkSet.Fields("SerialNo").Value = Left(SerialNumbers, GIStkSet.Fields("SerialNo").Size)
                        End If
                        GIStkSet.Fields("SerialNumbers").Value = Left(SerialNumbers, GIStkSet.Fields("SerialNumbers").Size)
                        Dim RSsn As Microsoft.Office.Interop.Access.Dao.Recordset
                        RSsn = Pbsdb.OpenTable("SerialNumbers")
                        Dim i As Integer
                        Dim txtchar As String
                        Dim Txt As String = ""
                        LnNo = 0
                        For i = 1 To Len(SerialNumbers)
                            txtchar = Mid(SerialNumbers, i, 1)
                            ' A comma closes the current serial. On the last character, that
                            ' character is appended first, then the serial is written.
                            If txtchar = "," Or i = Len(SerialNumbers) Then
                                If i = Len(SerialNumbers) Then Txt = Txt & txtchar
                                LnNo = LnNo + 1
                                If AddNewRec(RSsn) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                RSsn.Fields("SerialNumber").Value = Txt
                                RSsn.Fields("Part").Value = Trim(PBS.getO(stkO, Ent, "Part"))
                                RSsn.Fields("SuppCode").Value = PBS.getO(pbsO, 1, "SuppCode")
                                RSsn.Fields("PurchaseDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                                RSsn.Fields("PurchaseInvoice").Value = PBS.getO(pbsO, 1, "InvNo")
                                RSsn.Fields("Reference").Value = PBS.getO(pbsO, 1, "OrderNo")
                                If UpdateRec(RSsn) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                                Txt = ""

                            Else
                                Txt = Txt & txtchar
                            End If
                        Next
                        RSsn.Close()
                    End If
                    If UpdateRec(GIStkSet) = False Then Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
                End If

            Next
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets each listed part's SuppOrdDate to the earliest DueDate among its open PBO supplier
    ''' order lines (ID like 'SO*' and Ord &gt; 0), or to Null when there are none. It then does the
    ''' same for the part's CsgnList area row, matching FromArea. Parts come from the Stktrans rows
    ''' of ID plus partList, and p passes only partList.
    ''' </summary>
    Private Function RefreshShipDatesDAO(ID As String, Optional partList As String = "") As Boolean
        Try
            Dim parts As String = ""
            Dim dt As DataTable
            Dim dv As DataView
            Dim rw As DataRowView
            Dim i As Integer
            Dim DueDate As Date
            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
            ' With a non-blank ID, its stock line parts are collected from PBO or PBS according to
            ' Activated999, and blank parts are skipped.
            If Trim(ID) > "" Then
                Dim DSql As String = "'"
                If Activated999 Then
                    DSql = "Select Part from pbo.stktrans where ID ='" & Replace(ID, "'", "''") & "'"
                Else
                    DSql = "Select Part from pbs.stktrans where ID ='" & Replace(ID, "'", "''") & "'"
                End If
                DSql = PBS.setDBOpenString(DSql, dbLocation)
                Dim pt As Microsoft.Office.Interop.Access.Dao.Recordset
                pt = Pbsdb.OpenRecordset(DSql)
                If pt.RecordCount > 0 Then
                    pt.MoveFirst()
                    Do Until pt.EOF
                        If Trim(pt.Fields("Part").Value & "") > "" Then
                            If parts > "" Then parts = parts & ","
                            parts = parts & Trim(pt.Fields("Part").Value & "")
                        End If
                        pt.MoveNext()
                    Loop
                End If
                pt.Close()
            End If
            If partList > "" Then
                If parts > "" Then parts = parts & ","
                parts = parts & partList
            End If
            ' All open supplier order lines are loaded once into a DataTable and searched in
            ' memory for each part. Lines zeroed by SOReduce fall outside this filter.
            rs = Pbodb.OpenRecordset("Select Part,FromArea,DueDate,ShipDate,Ord,ID from Stktrans where ID like 'SO*'  and Ord > 0 order by Part,DueDate")
            dt = CreateDataTableFromRecordset(rs, "stktrans")
            rs.Close()

            dv = dt.DefaultView
            i = 0
            DueDate = Nothing

            If Trim(parts) > "" Then
                Dim part() As String = Trim(parts).Split(",")
                If part.Length > 0 Then
                    ' FindRows searches on the view's Sort columns, so the sort must be set to
                    ' Part before searching by part alone.
                    dv.Sort = "Part"
                    'Get overall SO for 
                    For j As Integer = 0 To part.Length - 1
                        DueDate = Nothing
                        Dim rows() As DataRowView = dv.FindRows(part(j))
                        If rows.Length > 0 Then
                            For i = 0 To rows.Length - 1
                                ' A Date set to Nothing holds the type's minimum value, which
                                ' serves as "no date found yet". Each later row replaces it only
                                ' with an earlier due date.
                                If DueDate = Nothing Then
                                    DueDate = rows(i).Row("DueDate")
                                ElseIf rows(i).Row("DueDate") < DueDate Then
                                    DueDate = rows(i).Row("DueDate")
                                End If
                            Next
                        End If
                        Prodset.Seek("=", Trim(part(j)))
                        If Not Prodset.NoMatch Then
                            If EditRec(Prodset) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                            If DueDate = Nothing Then Prodset.Fields("SuppOrdDate").Value = System.DBNull.Value Else Prodset.Fields("SuppOrdDate").Value = DueDate
                            If UpdateRec(Prodset) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)

                        End If
                    Next
                    'loop for CsgnList SOs
                    If CsgnList > "" Then
                        ' The sort is switched to two columns so that FindRows can match part and
                        ' area together.
                        dv.Sort = "Part,FromArea"
                        For j As Integer = 0 To part.Length - 1
                            DueDate = Nothing
                            Dim rows() As DataRowView = dv.FindRows(New Object() {part(j), CsgnList})
                            If rows.Length > 0 Then
                                For i = 0 To rows.Length - 1
                                    If DueDate = Nothing Then
                                        DueDate = rows(i).Row("DueDate")
                                    ElseIf rows(i).Row("DueDate") < DueDate Then
                                        DueDate = rows(i).Row("DueDate")
                                    End If
                                Next
                            End If
                            CsgnSet.Seek("=", Trim(part(j) & ""), CsgnList)
                            If Not CsgnSet.NoMatch Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                                If DueDate = Nothing Then CsgnSet.Fields("SuppOrdDate").Value = System.DBNull.Value Else CsgnSet.Fields("SuppOrdDate").Value = DueDate
                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                            End If
                        Next
                    End If

                End If
            End If
            Return True
        Catch ex As Exception
            ' The message is prefixed with "!", and p wraps it again in its own exception text.
            PBS.errorMessage = "!" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reduces the PBO supplier order line with the given UID by the quantity received, then lowers
    ''' the product's (and the area's) SuppOrdQty by the same amount. A UID that is not found
    ''' changes nothing and still returns True.
    ''' </summary>
    Private Function SOReduce(PartNumber As String, Qty As Single, Price As Double, applied As Single, Orderno As String, UID As Double, Lne As Integer) As Boolean
        Dim areaList As String = CsgnList
        Dim SOqty As Single
        Try

            StkOrderSet.Seek("=", UID)
            If Not StkOrderSet.NoMatch Then
                ' With no back orders, the order line is cleared completely, whatever quantity
                ' arrived, and the whole outstanding quantity is taken off the product.
                If Val(PBS.getO(pbsO, 1, "Backorders")) = 0 Then   ' Because Qty >= applied this will just clear the order out
                    SOqty = Val(StkOrderSet.Fields("Ord").Value & "")
                    If EditRec(StkOrderSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                    StkOrderSet.Fields("Ord").Value = 0
                    StkOrderSet.Fields("Supp").Value = 0
                    StkOrderSet.Fields("Nett").Value = 0
                    ' "XX" takes the line out of RefreshShipDatesDAO's 'SO*' filter and marks it
                    ' for deletion by the Recall "E" cleanup in p.
                    StkOrderSet.Fields("ID").Value = "XX"       'Force Delete
                    StkOrderSet.Fields("TrnType").Value = "XX"
                    If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                Else
                    If EditRec(StkOrderSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                    ' The reduction is the smaller of ordered and received, and never below 0. For
                    ' example, 10 ordered and 4 received leaves 6 outstanding. With 3 ordered and
                    ' 5 received, 3 is taken, and the line becomes "XX".
                    If Val(StkOrderSet.Fields("Ord").Value & "") >= Qty Then
                        SOqty = Qty
                    Else
                        SOqty = Val(StkOrderSet.Fields("Ord").Value & "")
                        If SOqty < 0 Then SOqty = 0
                    End If
                    StkOrderSet.Fields("Ord").Value = Val(StkOrderSet.Fields("Ord").Value & "") - SOqty
                    StkOrderSet.Fields("Nett").Value = Val(StkOrderSet.Fields("Ord").Value & "") * Val(StkOrderSet.Fields("Price").Value & "")
                    StkOrderSet.Fields("Supp").Value = 0
                    If Val(StkOrderSet.Fields("Ord").Value & "") = 0 Then
                        StkOrderSet.Fields("ID").Value = "XX"       'Force Delete
                        StkOrderSet.Fields("TrnType").Value = "XX"
                    End If
                    If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                End If
            End If

            ' Prodset is edited where it stands, so the caller must leave it on PartNumber.
            ' StkUpdate does this by seeking or updating the part just before the call.
            If SOqty > 0 Then
                If EditRec(Prodset) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - SOqty
                ' The order value is recomputed from LastCost, which StkUpdate may have just
                ' replaced with this document's price.
                Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                If UpdateRec(Prodset) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                If CsgnYN And CsgnList > "" Then
                    CsgnSet.Seek("=", PartNumber, areaList)
                    If Not CsgnSet.NoMatch Then
                        If EditRec(CsgnSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                        CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - SOqty
                        CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error-PbsUpdate " & PBS.errorMessage)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With BackOrders not equal to 1, it zeroes every open line of order "SO"+OrderNo. It also
    ''' takes each line's original outstanding quantity off the product's and the area's supplier
    ''' order totals. An OrderNo whose Val is not positive returns True with no change.
    ''' </summary>
    Private Function DeleteBackOrders() As Boolean
        If BackOrders = 1 Then
            Return True
        End If
        Dim areaList As String = CsgnList
        Dim hasBackOrders As Boolean = False
        Dim OrigSOqty As Single
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim SOsql As String
        Try

            'Pull back the SO order before recall and remvoe from GI - there are no backorders
            'NOTE: all the backorders will be picked up in in first aquire invoice GRV. There is no seperate backorder invoice.

            If Val(PBS.getO(pbsO, 1, "OrderNo")) > 0 Then
                SOsql = "SELECT * FROM stktrans WHERE ID = 'SO" & Replace(Trim(PBS.getO(pbsO, 1, "OrderNo")), "'", "''") & "' and Ord > 0 "
                rs = Pbodb.OpenRecordset(SOsql)
                If rs.RecordCount > 0 Then hasBackOrders = True
            Else
                Return True
            End If


            If hasBackOrders Then
                rs.MoveFirst()
                Do Until rs.EOF
                    ' The original quantity is captured before the line is zeroed, because the
                    ' product and area totals are reduced by it afterwards.
                    OrigSOqty = Val(rs.Fields("Ord").Value & "")
                    If EditRec(rs) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                    rs.Fields("Ord").Value = 0
                    rs.Fields("Nett").Value = 0
                    rs.Fields("Supp").Value = 0
                    If UpdateRec(rs) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)

                    Prodset.Seek("=", rs.Fields("Part").Value & "")
                    If Not Prodset.NoMatch Then
                        If EditRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        Prodset.Fields("SuppOrdQty").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") - OrigSOqty
                        Prodset.Fields("SuppOrdVal").Value = Val(Prodset.Fields("SuppOrdQty").Value & "") * Val(Prodset.Fields("LastCost").Value & "")
                        If UpdateRec(Prodset) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                    End If
                    If CsgnYN Then
                        CsgnSet.Seek("=", rs.Fields("Part").Value & "", areaList)
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - OrigSOqty
                            ' The area value is recomputed from the area row's own LastCost.
                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") * Val(CsgnSet.Fields("LastCost").Value & "")
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error-DeleteBackOrders " & PBS.errorMessage)
                        End If
                    End If

                    rs.MoveNext()
                Loop
            End If
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the next batch number and also stores it in recBatchNo. With UpdateCounter -1, the
    ''' counter it came from is incremented and saved, and any other value only previews it.
    ''' </summary>
    Public Function NextBatchNo(UpdateCounter As Integer) As Long
        ' With per-area numbering, the receiving area's counter is used when it is positive, e.g.
        ' 120 becomes 121 and is saved in CsgnArea. An area counter of 0 falls back to
        ' Info.RecBatchno+1, and an area missing from CsgnArea yields 0 with nothing saved.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnAreaSet.Seek("=", CsgnList)
            If Not csgnAreaSet.NoMatch Then
                If Val(csgnAreaSet.Fields("Batchno").Value & "") > 0 Then
                    recBatchNo = Val(csgnAreaSet.Fields("Batchno").Value & "") + 1
                Else
                    recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                End If
                If UpdateCounter = -1 Then
                    If Val(csgnAreaSet.Fields("Batchno").Value & "") > 0 Then
                        If EditRec(csgnAreaSet) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                        ' The value is re-read inside Edit so that the saved number is based on
                        ' the locked record.
                        recBatchNo = Val(csgnAreaSet.Fields("Batchno").Value & "") + 1
                        csgnAreaSet.Fields("Batchno").Value = recBatchNo
                        If UpdateRec(csgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                    Else
                        If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                        recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                        Infoset.Fields("Recbatchno").Value = recBatchNo
                        If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                    End If
                End If
            Else
                recBatchNo = 0
            End If
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            End If
        End If
        Return recBatchNo
    End Function

    'Loop through all appliedIDNums, loop around stock lines find UID match
    'If UID matches then get appliedID
    Public Function MatchOrders(ID As String) As Boolean

        ' Clears every line's UID, then walks the open supplier order lines in DueDate order. It
        ' restricts them to the document's supplier unless MultiSupplierGI is set. Each order line
        ' is given to the first still-unmatched stock line with the same StoredPart and OrderNo,
        ' so earlier-due orders are claimed first and no line gets two orders.
        Dim Ent As Integer
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim SQL As String
        Try
            For i = 1 To stkO.Length - 1
                Call PBS.putO(stkO, i, "UID", "0")
            Next

            If Businfoset.Fields("MultiSupplierGI").Value = True Then
                SQL = "SELECT * From Stktrans where Trntype ='SO' and Ord>0  Order By DueDate"
            Else
                SQL = "SELECT * From Stktrans where Trntype ='SO' and Ord>0 and Reference = '" & Replace(Trim(PBS.getO(pbsO, 1, "SuppCode")), "'", "''") & "'  Order By DueDate"

            End If
            rs = Pbodb.OpenRecordset(SQL)
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                Do Until rs.EOF
                    For Ent = 1 To stkO.Length - 1
                        If Trim(PBS.getO(stkO, Ent, "StoredPart")) = Trim(rs.Fields("Part").Value & "") And Trim(PBS.getO(stkO, Ent, "OrderNo")) = Trim(rs.Fields("OrderNo").Value & "") And Val(PBS.getO(stkO, Ent, "UID")) = 0 Then
                            Call PBS.putO(stkO, Ent, "UID", Trim(Val(rs.Fields("UID").Value & "")))
                            Exit For
                        End If
                    Next
                    rs.MoveNext()
                Loop

            End If
            rs.Close()
            Return True
        Catch ex As Exception
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Rounds to a .50 or .90 price ending. The cents are truncated first, then anything above 50
    ''' becomes .90, and anything else becomes .50. For example, 12.34 gives 12.50, 12.50 stays
    ''' 12.50, 12.75 gives 12.90 and 12.00 gives 12.50.
    ''' </summary>
    Public Function Round5090(ByVal temp As Double)
        Dim right As Integer
        Dim cleft As Integer
        Dim Answer As Double

        cleft = Int(temp)
        right = Int((temp - Int(temp)) * 100)

        If right > 50 Then
            right = 90
        Else
            right = 50
        End If
        Answer = cleft + (right / 100)
        Return (Answer)
    End Function

    ''' <summary>
    ''' Without consignment, returns the product's InStkQty and leaves Prodset on that part. With
    ''' consignment, "ALL" sums the part's area rows, skipping areas containing "#", areas marked
    ''' Exclude and areas missing from CsgnArea. Any other area reads the ProdCsgn row of that part
    ''' and area, or 0 when there is none. An empty area returns 0. CsgnSet and csgnAreaSet are left moved.
    ''' </summary>
    Public Function getInStkQtyDAO(CGPart As String, Area As String, CsgnYN As Boolean) As Single
        Dim qty As Single = 0
        If Not CsgnYN Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then
                qty = Val(Prodset.Fields("InstkQty").Value & "")
            End If
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking at or after (part, Null) lands on the part's first area row. The loop
                ' then walks rows while the part code still matches.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then ' add if zone not a hashed section 
                            csgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not csgnAreaSet.NoMatch Then
                                If csgnAreaSet.Fields("Exclude").Value = False Then
                                    qty = qty + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If
            Else
                If Area > "" Then
                    CsgnSet.Seek("=", CGPart, Area)
                    If Not CsgnSet.NoMatch Then
                        qty = Val(CsgnSet.Fields("InStkQty").Value & "")
                    End If
                End If
            End If
        End If
        Return qty
    End Function

    ''' <summary>
    ''' Adds qty to the ProdLcn row for part, area and location, creating the row when missing. A
    ''' blank location is a no-op that returns True.
    ''' </summary>
    Public Function updateLcnDAO(Part As String, Area As String, lcn As String, qty As Single) As Boolean
        Dim crs As Microsoft.Office.Interop.Access.Dao.Recordset
        Try
            If Trim(lcn) = "" Then
                Return True
            End If
            ' ProdLcn is opened and closed on every call, so this works while the caller holds
            ' Prodset or CsgnSet in edit mode.
            crs = Pbsdb.OpenRecordset("ProdLcn")
            crs.Index = "Part"
            crs.Seek("=", Part, Area, lcn)
            ' Rows without an area may be stored with a Null area, so an empty-area miss is
            ' retried with Null before a new row is added.
            If crs.NoMatch And Area = "" Then
                crs.Seek("=", Part, DBNull.Value, lcn)
            End If
            If Not crs.NoMatch Then
                If EditRec(crs) = False Then Throw New Exception(PBS.errorMessage)
            Else
                If AddNewRec(crs) = False Then Throw New Exception(PBS.errorMessage)
                crs.Fields("Part").Value = Part
                crs.Fields("CsgnArea").Value = Area
                crs.Fields("Location").Value = lcn
            End If
            crs.Fields("InStkQty").Value = Val(crs.Fields("InStkQty").Value & "") + qty
            crs.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            If UpdateRec(crs) = False Then Throw New Exception(PBS.errorMessage)
            crs.Close()
            Return True
        Catch ex As Exception
            closeRS(crs)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function


#End Region

#Region "Functions"
    ''' <summary>
    ''' Retries a failing Update with a pause and DBEngine.Idle between tries. Starting at i = 0, it
    ''' makes five attempts with four pauses before returning False with the last error in
    ''' PBS.errorMessage. AddNewRec, EditRec and DeleteRec below follow the same pattern.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        While True
            Try
                tbl.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular, False)
                Return True
            Catch ex As Exception
                If i <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            i = i + 1
        End While
    End Function

    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        While True
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If i <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            i = i + 1
        End While
    End Function

    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        While True
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If i <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            i = i + 1
        End While
    End Function

    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        While True
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If i <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            i = i + 1
        End While
    End Function

    ''' <summary>
    ''' Pauses after a failed write so that a lock held by another user can clear before the next
    ''' attempt.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim t As Integer = DateAndTime.Now.TimeOfDay.TotalSeconds
        While t = DateAndTime.Now.TimeOfDay.TotalSeconds
        End While
    End Sub
#End Region
    Private Sub wait(ByVal seconds As Integer)
        ' The loop runs from 0 to seconds*10 inclusive, so wait(1) sleeps eleven times for 100 ms,
        ' about 1.1 seconds.
        For i As Integer = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub


#Region "OLE DB functions"

    ''' <summary>
    ''' Close errors, such as an unset or already-closed recordset, are swallowed, and True is
    ''' always returned.
    ''' </summary>
    Private Function closeRS(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    Private Function closeDB(ByVal db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fields whose Type is 10 get the trimmed value cut to the field's Size, or Null when blank.
    ''' Other fields take the text as given.
    ''' </summary>
    Private Sub Qtrn(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset, fld As String, Tvalue As String)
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
    ''' Adds qty to a numeric field, treating Null or empty as 0. For example, a Null field with qty
    ''' 5 becomes 5.
    ''' </summary>
    Private Sub Qrec(tbl As Microsoft.Office.Interop.Access.Dao.Recordset, fld As String, SrchFor As String, qty As Double)
        tbl.Fields(fld).Value = Val(tbl.Fields(fld).Value & "") + qty

    End Sub
#End Region

#Region "datatables"

    ''' <summary>
    ''' Copies a DAO recordset into a DataTable. Text maps to String, Date to DateTime, Long,
    ''' Currency, Single and Double to Double, and Boolean to Boolean, while any other field type
    ''' becomes a String column. An empty recordset returns the columns with no rows.
    ''' </summary>
    Friend Function CreateDataTableFromRecordset(rs As Microsoft.Office.Interop.Access.Dao.Recordset, tblName As String) As DataTable

        Dim dt As New DataTable(tblName)
        Dim dr As DataRow

        Dim cls As DataColumn
        Dim stpw As New Stopwatch
        stpw.Start()
        Dim fld As Object
        For Each fld In rs.Fields
            Dim fldType As Integer = fld.Type
            Dim fldName As String = fld.Name
            cls = New DataColumn(fldName)
            cls.DataType = System.Type.GetType("System.String")
            If fldType = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbText Then
                cls.DataType = System.Type.GetType("System.String")
            ElseIf fldType = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Then
                cls.DataType = System.Type.GetType("System.DateTime")
            ElseIf fldType = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbLong Or fldType = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbCurrency Or fldType = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbSingle Or fldType = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDouble Then
                cls.DataType = System.Type.GetType("System.Double")
            ElseIf fldType = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbBoolean Then
                cls.DataType = System.Type.GetType("System.Boolean")
            End If
            cls.ColumnName = fldName
            dt.Columns.Add(cls)
        Next
        fld = Nothing
        With rs
            If .RecordCount > 0 Then
                ' MoveLast makes DAO's RecordCount the full row total before GetRows is asked for
                ' that many rows.
                .MoveLast()
                .MoveFirst()
                Dim nrows As Object = New Object
                Dim iRows As Integer = .RecordCount
                Dim iFlds As Integer = .Fields.Count
                If iRows > 0 Then
                    .MoveFirst()
                    ' GetRows returns a field-by-row array, which is why the copy reads nrows(f,
                    ' r).
                    nrows = .GetRows(iRows)
                    For r = 0 To iRows - 1
                        dr = dt.NewRow
                        For f = 0 To iFlds - 1
                            dr(f) = nrows(f, r)
                        Next
                        dt.Rows.Add(dr)
                    Next
                Else
                End If
            End If
        End With
        stpw.Stop()
        Return dt
    End Function

#End Region

End Class
