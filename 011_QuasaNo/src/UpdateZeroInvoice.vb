' Records a zero-value journal transaction ("JN") in Access databases through DAO, using a
' delimited text payload. ProcessTransaction decodes dxTransaction into the pbsO and stkO rows,
' makes dbLocation the current directory and calls ZeroInvoiceProcess. ZeroInvoiceProcess opens
' the shared recordset fields, begins a DBEngine transaction and calls ZeroInvoiceUpdate, which
' advances the batch and journal counters and adds the PbsTrans row. It then advances
' BusInfo.LastPostingUID, commits, and may hand the new TransactionID to UpdateGL. Progress and
' failures go out through Status, where failures start with "!". The EditRec, AddNewRec and
' UpdateRec helpers retry locked records and leave their failure text in PBS.errorMessage.
Imports System.IO
Imports System.Data.OleDb

''' <summary>
''' To use it, set dbLocation and dxTransaction, optionally set PostingUID, subscribe to
''' StatusChanged, and call ProcessTransaction. TransactionID and PostingUID hold the assigned
''' values afterwards.
''' </summary>
Class UpdateZeroInvoice
#Region "Class Properties/Variables"
    Public Event StatusChanged(value As String)
    ''' <summary>
    ''' One engine per instance. The constructor applies its options and ZeroInvoiceProcess uses its
    ''' transactions, so the databases must be opened through this same engine for both to take
    ''' effect.
    ''' </summary>
    Dim DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    Private _dbLocation As String
    ''' <summary>
    ''' Folder that must contain PBS.Mdb and PBO.Mdb. ProcessTransaction also makes it the current
    ''' directory, and switches drive when the second character is ":".
    ''' </summary>
    Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(value As String)
            _dbLocation = value
        End Set
    End Property
    Private _dxTransaction As String
    ''' <summary>
    ''' Encoded payload. "^" is decoded to "&amp;", and "~~", "~_" and "~|" become the PBS table,
    ''' column and row separators. The first table feeds pbsO and the second feeds stkO. A payload
    ''' with no table separator makes p(1) throw, which ends in ProcessTransaction's catch with a
    ''' "!" status.
    ''' </summary>
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(value As String)
            _dxTransaction = value
        End Set
    End Property

    Dim _Status As String
    ''' <summary>
    ''' Text shown to listeners. Values that begin with "!" mark a failure, and UpdateGL failures
    ''' appear as "Completed:!...".
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(value As String)
            ' The event is raised before _Status is assigned. A handler that reads Status inside
            ' the event still sees the previous text, and assigning the same text twice raises the
            ' event only once.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Private _TransactionID As String
    ''' <summary>
    ''' Filled by ZeroInvoiceUpdate with the new PbsTrans ID, for example "JN58", and then passed to
    ''' GLPost.
    ''' </summary>
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(value As String)
            _TransactionID = value
        End Set
    End Property
    Private _PostingUID As Double
    ''' <summary>
    ''' Zero asks ZeroInvoiceProcess to take the next value from BusInfo.LastPostingUID. Example:
    ''' with LastPostingUID at 41, zero becomes 42 and 42 is stored. A caller value of 50 raises the
    ''' stored value to 50, and 30 leaves 41 in place.
    ''' </summary>
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(value As Double)
            _PostingUID = value
        End Set
    End Property


    ''' <summary>
    ''' Rows of the first decoded table. Every header value is read from row 1 through PBS.getO.
    ''' </summary>
    Dim pbsO() As String
    ''' <summary>
    ''' Rows of the second decoded table.
    ''' </summary>
    Dim stkO() As String
    Dim DueDateDT As Date
    Dim PbsDateDT As Date
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False

    Dim Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Dim Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Dim Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim InvPmtSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CustSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CashSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim PbsSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim StkSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' -1 only between BeginTrans and the point just before CommitTrans. The catch in
    ''' ZeroInvoiceProcess rolls back only in that state, so a failure after the commit never calls
    ''' Rollback.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Dim Mth As Integer
    Dim Yr As Integer
    Dim PbsDate As String
    Dim CsgnWH As String
    Dim CsgnIEGI As String
    Dim CsgnList As String
    Dim CsgnFrom As String
    Dim PBSUser As String
    Dim CsgnYN As Boolean
    Dim recBatchNo As Double
    Dim InvoiceNo As String
    Dim CreditNo As String
    Dim PrimaryGSTRate As Double
    Dim GSTIncPrice As Double
    Dim PostingID As String
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets. When True, PbsTrans and Stktrans are opened in PBO.Mdb
    ''' instead of PBS.Mdb, and trn999DB records which file was chosen.
    ''' </summary>
    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""
#End Region

    ''' <summary>
    ''' Engine options are applied only when DBVersion12.ini exists in the application folder and
    ''' DBNoSettings.ini does not. Both File.Exists checks always run because And does not
    ''' short-circuit.
    ''' </summary>
    Public Sub New()
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") _
            And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    ''' <summary>
    ''' Defaults are a buffer size of "4096", implicit commit sync "yes", and no locks-per-file
    ''' change. Any exception is logged and swallowed, so options already set stay in effect and
    ''' construction still succeeds.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            Dim dbExclusiveAsyncDelay As Integer = 60, dbSharedAsyncDelay As Integer = 61, dbFlushTransactionTimeout As Integer = 66,
                dbUserCommitSync As Integer = 58, dbImplicitCommitSync As Integer = 59, dbLockRetry As Integer = 57, dbPageTimeout As Integer = 6,
                dbMaxLocksPerFile As Integer = 62, dbLockDelay As Integer = 63, dbRecycleLVs As Integer = 65, dbMaxBufferSize As Integer = 8

            Dim MaxBufferSizeValue As String = "4096", DBLocksPerFile As String = "", dbImplicitCommitSync2 As String = "yes"
            ' Only the first line of DBSettings.ini is read. It holds comma-separated key:value
            ' pairs, for example "dbmaxlockSperfile:90000,dbmaxbuffersize:8192".
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim Settings As String = "" ' "DBMaxLocksPerFile:90000"
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As New StreamReader(fs)
                        ' ReadLine returns Nothing for an empty file. Nothing compares equal to
                        ' "", so the Settings > "" test skips parsing.
                        Settings = sr.ReadLine
                        sr.Close()
                    End Using
                End Using
                If Settings > "" Then
                    Dim i As Integer = 0

                    ' Keys are lower-cased but not trimmed, so a space after a comma stops that
                    ' pair from matching. Values are trimmed. Entries without a ":" are ignored,
                    ' and a repeated key keeps its last value.
                    Dim DbSettingsArr() As String = Settings.Split(",")

                    For i = 0 To DbSettingsArr.Length - 1
                        If DbSettingsArr(i).Split(":").Length >= 2 Then
                            If LCase(DbSettingsArr(i).Split(":")(0)) = "dbmaxbuffersize" Then
                                MaxBufferSizeValue = Trim(DbSettingsArr(i).Split(":")(1))
                            End If
                            If LCase(DbSettingsArr(i).Split(":")(0)) = "dbmaxlocksperfile" Then
                                DBLocksPerFile = Trim(DbSettingsArr(i).Split(":")(1))
                            End If
                            If LCase(DbSettingsArr(i).Split(":")(0)) = "dbimplicitcommitsync" Then
                                dbImplicitCommitSync2 = Trim(DbSettingsArr(i).Split(":")(1))
                            End If
                        End If
                    Next
                End If
            End If
            ' The comparison is case-sensitive: only the exact strings "yes" and "no" are passed
            ' on, and anything else leaves the engine default.
            If dbImplicitCommitSync2 = "yes" Or dbImplicitCommitSync2 = "no" Then
                DBEngine.SetOption(dbImplicitCommitSync, dbImplicitCommitSync2)
            End If
            If MaxBufferSizeValue > "" Then
                ' Val turns a non-numeric value into 0, and that 0 is still passed to SetOption.
                DBEngine.SetOption(dbMaxBufferSize, Val(MaxBufferSizeValue))
            End If

            ' An empty or small locks setting gives a Val of 9500 or less, so the option is left
            ' untouched. For example, "90000" is applied but "5000" is not.
            If Val(DBLocksPerFile) > 9500 Then

                DBEngine.SetOption(dbMaxLocksPerFile, Val(DBLocksPerFile))
            End If

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub
#Region "Transactions And Stock"
    ''' <summary>
    ''' Saves the current directory and restores it on both the normal and the failure path. ChDir
    ''' alone does not change drive, so ChDrive is also called whenever the path begins with a drive
    ''' letter. A UNC path skips ChDrive.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim p() As String
        Dim MyDir As String
        Try
            Dim DxData As String = _dxTransaction
            MyDir = CurDir()
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If
            If DxData > "" Then
                ' "^" is replaced before the two-character tokens are turned into separators.
                DxData = DxData.Replace("^", "&")
                DxData = DxData.Replace("~~", PBS.splitTables)
                DxData = DxData.Replace("~_", PBS.splitColumns)
                DxData = DxData.Replace("~|", PBS.splitRows)
                p = DxData.Split(CChar(PBS.splitTables))
                pbsO = p(0).Split(CChar(PBS.splitRows))
                stkO = p(1).Split(CChar(PBS.splitRows))
                ' ZeroInvoiceProcess reports its own errors through Status and does not rethrow,
                ' so the directory restore below still runs after a failed posting.
                ZeroInvoiceProcess()
            Else
                Status = "Empty dxTransaction ..."
            End If
            If Mid(MyDir, 2, 1) = ":" Then
                ChDrive(Mid(MyDir, 1, 1))
            End If
            ChDir(MyDir)
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
            ' Restore errors are swallowed so that the "!" status set just above stays the
            ' reported result.
            Try
                If Mid(MyDir, 2, 1) = ":" Then ChDrive(Mid(MyDir, 1, 1))
                ChDir(MyDir)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Order matters. Recordsets are opened before the transaction, the counters and rows are
    ''' written inside it, and the commit happens before the GL step. A GL failure therefore leaves
    ''' the posting committed and only changes the status text.
    ''' </summary>
    Private Sub ZeroInvoiceProcess()
        Try
            DBBeginTrans = 0
            OpenRecordsets()

            ' All three values come from the first Info record, positioned by OpenRecordsets.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' A Null CsgnYn becomes "", which cannot convert to Boolean. The resulting throw
            ' happens before BeginTrans, so nothing is rolled back.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""

            ' The transaction belongs to the engine's default workspace. It covers the Info
            ' counters, the PbsTrans row and the BusInfo change together, whichever database file
            ' each one lives in.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Updating Zero Invoice..."
            If Not ZeroInvoiceUpdate() Then
                Throw New Exception("Error-ZeroInvoiceUpdate " & PBS.errorMessage)
            End If
            Status = "Finalising Update ..."

            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            ' See PostingUID for the allocate-or-raise rule. LastPostingUID only ever moves upward
            ' here.
            If _PostingUID = 0 Then
                'auto increment 
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)
            ' This is the same text as before, so the Status setter raises no second event.
            Status = "Finalising Update ..."

            ' Cleared before committing so that a later failure does not try to roll back a
            ' transaction that has already ended.
            DBBeginTrans = 0
            DBEngine.CommitTrans()
            Dim GLDir As Boolean = False
            Dim InfoSet4 As Microsoft.Office.Interop.Access.Dao.Recordset
            ' GLInfo is re-read after the commit with its own recordset. An empty table leaves
            ' GLDir False, so no GL posting happens.
            InfoSet4 = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo", ,)
            If InfoSet4.RecordCount > 0 Then
                InfoSet4.MoveFirst()
                GLDir = InfoSet4.Fields("GLDirectUpdate").Value
            End If
            InfoSet4.Close()

            ' The recordsets and databases are closed before UpdateGL runs, which opens the files
            ' again itself.
            If Not CloseRecordsets() Then
                Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If
            If GLDir Then
                Dim GLP As New UpdateGL
                GLP.dbLocation = dbLocation
                Dim glsts As String = GLP.GLPost(dbLocation, _TransactionID, 0, False)
                ' GLPost signals failure with a leading "!", and that text is appended to the
                ' completed status.
                If Mid(glsts, 1, 1) = "!" Then
                    Status = "Completed:" & glsts
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."

            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            ' Rollback runs only while the transaction is open. CloseRecordsets stops at its first
            ' failed close, so closeDB is called on both databases again and its errors are
            ' ignored.
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            CloseRecordsets()
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Status = "!" & ex.Message
        End Try
    End Sub

#End Region
#Region "Database Operations"
    ''' <summary>
    ''' Both files are opened shared and read-write with the password from PBS.dbPwd. Table names
    ''' open table-type recordsets, which is why Index and Seek can be used. There is no error
    ''' handling here, so failures surface in ZeroInvoiceProcess before BeginTrans.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info", , )
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo", , )
        Businfoset = Pbsdb.OpenRecordset("BusInfo", , )
        ' The Activated999 value is read before MoveFirst. It comes from the current record just
        ' after opening.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If
        If Not Activated999 Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans", , )
            StkSet = Pbsdb.OpenRecordset("Stktrans", , )
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans", , )
            StkSet = Pbodb.OpenRecordset("Stktrans", , )
        End If
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo", , )
        CustSet = Pbsdb.OpenRecordset("Customer", , )
        ' CashSet always uses Pbstrans in PBS.Mdb, whatever Activated999 selects for PbsSet.
        CashSet = Pbsdb.OpenRecordset("Pbstrans", , )
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt", , )
        CGrphSet = Pbsdb.OpenRecordset("CustGrph", , )
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea", , )
        CsgnAreaSet.Index = "Area"
        CashSet.Index = "ID"
        PbsSet.Index = "ID"
        StkSet.Index = "ID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        CGrphSet.Index = "CustCode"

        ' The settings tables are expected to hold at least one record. MoveFirst on an empty
        ' table throws.
        Infoset.MoveFirst()
        GLInfoSet.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub

    ''' <summary>
    ''' The closes run in sequence and stop at the first exception. Later recordsets and the
    ''' databases stay open, and the function returns False with the message in PBS.errorMessage.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            GLInfoSet.Close()
            CustSet.Close()
            InvPmtSet.Close()
            CashSet.Close()
            CGrphSet.Close()
            PbsSet.Close()
            StkSet.Close()
            CsgnAreaSet.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "Customer Cash - Invoices"
    ''' <summary>
    ''' Runs inside ZeroInvoiceProcess's transaction. It first advances the batch counter, then
    ''' advances Info.JrnlNo, then adds one PbsTrans row whose amounts are all zero. On failure it
    ''' returns False and sets PBS.errorMessage, so the caller can roll back.
    ''' </summary>
    Private Function ZeroInvoiceUpdate() As Boolean
        Try
            Dim tmpdbl As Double
            DueDateDT = PBS.getO(pbsO, 1, "Date") ' this is the due date depending on payment terms
            PbsDateDT = Infoset.Fields("PBSDate").Value
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)
            ' CsgnIEGI must be set before NextBatchNo runs, because it decides between
            ' consignment-area numbering and Info numbering.
            CsgnIEGI = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnList = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnIE")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            ' -1 makes NextBatchNo store the new counter. For example, Info.Recbatchno 57 gives
            ' recBatchNo 58, and 58 is written back.
            recBatchNo = NextBatchNo(-1)
            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
            ' Example: JrnlNo 120 is stored as 121, and 121 goes to the new row's JrnlNo.
            Infoset.Fields("JrnlNo").Value = Val(Infoset.Fields("JrnlNo").Value & "") + 1
            tmpdbl = Val(Infoset.Fields("JrnlNo").Value & "")

            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)

            AddNewRec(PbsSet)
            ' CustCode is always written, even when empty. The other text fields are written only
            ' when non-empty, so blanks keep the table defaults. Left(..., Size) keeps each value
            ' within the field's length.
            PbsSet.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), PbsSet.Fields("CustCode").Size)
            If Trim(PBS.getO(pbsO, 1, "CustCode")) > "" Then PbsSet.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), PbsSet.Fields("BillTo").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            ' Str puts a leading space before positive numbers, and Trim removes it. A recBatchNo
            ' of 58 gives the ID "JN58", which also becomes PostingID and TransactionID.
            PbsSet.Fields("ID").Value = "JN" & Trim(Str(recBatchNo))
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("InvNo").Value = recBatchNo
            PbsSet.Fields("Reference").Value = "Prepay"
            PbsSet.Fields("JrnlNo").Value = tmpdbl
            PbsSet.Fields("TrnType").Value = "JN"
            ' Both dates come from Info.PBSDate, formatted as day, culture-specific abbreviated
            ' month name and four-digit year.
            PbsSet.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("DueDate").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now()
            PbsSet.Fields("Area").Value = CsgnIEGI
            PbsSet.Fields("GST").Value = 0
            PbsSet.Fields("SalesTax").Value = 0
            PbsSet.Fields("Parts").Value = 0
            PbsSet.Fields("SubTotal").Value = 0
            PbsSet.Fields("Total").Value = 0
            PbsSet.Fields("Unpaid").Value = 0
            PbsSet.Fields("Paid").Value = 0

            PbsSet.Fields("TaxB").Value = 0
            PbsSet.Fields("TaxC").Value = 0
            PbsSet.Fields("TaxD").Value = 0
            PbsSet.Fields("TaxE").Value = 0
            PbsSet.Fields("TaxF").Value = 0
            PbsSet.Fields("TaxG").Value = 0
            ' Uses the current shift plus one without changing Info.ShiftNo.
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1

            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)

            PbsSet.Fields("Enteredfrom").Value = "CR"
            PbsSet.Fields("Source").Value = "v12"
            PbsSet.Fields("BatchNo").Value = recBatchNo
            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then
            End If

            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsSet.Fields("SalesMan").Size)

            ' The row is saved only here. An exception before this point leaves the AddNew pending
            ' until the rollback.
            If UpdateRec(PbsSet) = False Then Throw New Exception("Error UpdateRec PbsTrans - " & PBS.errorMessage)
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "Library To Db Functions"
    ''' <summary>
    ''' Two counter sources exist. A matched consignment area uses its Batchno when CsgnIEGI is set
    ''' and BusInfo.CsgnInvoiceNumbers is True; otherwise Info.Recbatchno is used. An UpdateCounter
    ''' of -1 stores the incremented value, and any other value only previews it. The result is also
    ''' left in the recBatchNo field.
    ''' </summary>
    Function NextBatchNo(UpdateCounter As Integer) As Long
        recBatchNo = 0
        If CsgnIEGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' This local recordset hides the class-level CsgnAreaSet. It is opened and closed
            ' within this call.
            Dim CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset
            CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea", , )
            CsgnAreaSet.Index = "Area"
            CsgnAreaSet.Seek("=", CsgnIEGI)
            If CsgnAreaSet.NoMatch = False Then
                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    'Update Batchno
                    If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                End If
            Else
                ' An unknown area gives 0 and writes nothing, so the posting ID becomes "JN0".
                recBatchNo = 0
            End If
            CsgnAreaSet.Close()
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                'Update Batchno
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            End If
        End If
        Return recBatchNo
    End Function

    ''' <summary>
    ''' Codes are single upper-case letters "A" to "H" and are case-sensitive. Any other code
    ''' returns 0. The Single rate is converted to a String using the current culture.
    ''' </summary>
    Function Taxpc(Cde As String) As String
        'Get Current tax rate based on code 
        'Gets Current Rate 
        Dim tmpTax As Single = 0
        If Cde = "A" Then
            tmpTax = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        End If
        If Cde = "B" Then
            tmpTax = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        End If
        If Cde = "C" Then
            tmpTax = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        End If
        If Cde = "D" Then
            tmpTax = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        End If
        If Cde = "E" Then
            tmpTax = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        End If
        If Cde = "F" Then
            tmpTax = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        End If
        If Cde = "G" Then
            tmpTax = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        End If
        If Cde = "H" Then
            tmpTax = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        End If
        Return tmpTax
    End Function

    ''' <summary>
    ''' Returns BusInfo.Prefix followed by the next invoice ("I"), credit ("C") or transfer ("X")
    ''' number. Under consignment numbering, an area whose own counter is above 0 uses that counter
    ''' and its Batchno, and an area at 0 falls back to Info. It relies on the class-level
    ''' CsgnAreaSet being indexed on Area by OpenRecordsets.
    ''' </summary>
    Function NextNumberSeriesDAO(QOI As String, UpdateCounter As Integer) As String
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
        Dim tmpdbl As Double
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' Transfers are numbered from the source area, CsgnFrom, which is re-read from pbsO.
            ' Every other type uses CsgnList.
            If QOI = "X" Then
                CsgnAreaSet.Seek("=", CsgnFrom)
            Else
                CsgnAreaSet.Seek("=", CsgnList)
            End If
            If CsgnAreaSet.NoMatch = False Then
                If UpdateCounter = -1 Then
                    'Update Batchno
                    If QOI = "I" Then
                        ' Example: an area InvoiceNo of 99 with Prefix "INV" stores 100 and
                        ' returns "INV100", and the area Batchno also rises by one.
                        If Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") > 0 Then
                            EditRec(CsgnAreaSet)
                            CsgnAreaSet.Fields("InvoiceNo").Value = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                            tmpdbl = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "")
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            UpdateRec(CsgnAreaSet)
                        Else

                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                            Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                            tmpdbl = Val(Infoset.Fields("InvoiceNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                        End If
                    End If
                    If QOI = "C" Then
                        If Val(CsgnAreaSet.Fields("CreditNo").Value & "") > 0 Then
                            EditRec(CsgnAreaSet)
                            CsgnAreaSet.Fields("CreditNo").Value = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                            tmpdbl = Val(CsgnAreaSet.Fields("CreditNo").Value & "")
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            UpdateRec(CsgnAreaSet)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                            Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                            tmpdbl = Val(Infoset.Fields("CreditNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                        End If
                    End If
                    If QOI = "X" Then
                        'Update Batchno
                        If Val(CsgnAreaSet.Fields("TransferNo").Value & "") > 0 Then
                            EditRec(CsgnAreaSet)
                            CsgnAreaSet.Fields("TransferNo").Value = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                            tmpdbl = Val(CsgnAreaSet.Fields("TransferNo").Value & "")
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                            UpdateRec(CsgnAreaSet)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                            Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                            tmpdbl = Val(Infoset.Fields("TransferNo").Value & "")
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                        End If
                    End If

                Else
                    ' Preview path: the same choice of source, but nothing is written.
                    If QOI = "I" Then
                        If Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") > 0 Then
                            tmpdbl = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        Else
                            tmpdbl = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                    If QOI = "C" Then
                        If Val(CsgnAreaSet.Fields("CreditNo").Value & "") > 0 Then
                            tmpdbl = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        Else
                            tmpdbl = Val(Infoset.Fields("CreditNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                    If QOI = "X" Then
                        If Val(CsgnAreaSet.Fields("TransferNo").Value & "") > 0 Then
                            tmpdbl = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                            recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        Else
                            tmpdbl = Val(Infoset.Fields("TransferNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("RecBatchno").Value & "") + 1
                        End If
                    End If
                End If
            Else
                ' An area that is not found returns the prefix followed by "0", and no counter
                ' changes.
                tmpdbl = 0
            End If
        Else
            ' Non-consignment path. With -1, Recbatchno is incremented and stored even when QOI is
            ' not "I", "C" or "X", and in that case the number part is "0".
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    tmpdbl = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    tmpdbl = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    tmpdbl = Val(Infoset.Fields("TransferNo").Value & "")
                End If

                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            Else
                If QOI = "I" Then tmpdbl = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then tmpdbl = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then tmpdbl = Val(Infoset.Fields("TransferNo").Value & "") + 1
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            End If
        End If
        ' Str adds a leading space before positive numbers, and Trim removes it before the prefix
        ' is joined on.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(tmpdbl))
    End Function
#End Region
#Region "Database - General Functions"
    ''' <summary>
    ''' The first call plus up to four retries: a failure with y at 0 to 3 waits and retries, and
    ''' the fifth failure returns False. PBS.errorMessage is cleared first, so it holds text only
    ''' after a final failure. Callers compare the boxed Boolean result with False.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset) As Object
        Dim y As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Update(1, False)
                Return True
            Catch ex As Exception
                If y <= 3 Then
                    Delay()
                    ' Idle gives the engine time to finish pending work, such as releasing locks,
                    ' before the next attempt.
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            y += 1
        Loop
    End Function

    ''' <summary>
    ''' Uses the same five-attempt retry as UpdateRec. On success the recordset is left in add mode,
    ''' waiting for UpdateRec.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset) As Object
        Dim y As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If y <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            y += 1
        Loop
    End Function

    ''' <summary>
    ''' Uses the same five-attempt retry as UpdateRec and locks the current record for editing.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset) As Object
        Dim y As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If y <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            y += 1
        Loop
    End Function
    ''' <summary>
    ''' Uses the same five-attempt retry as UpdateRec and applies it to deleting the current record.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset) As Object
        Dim y As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If y <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            y += 1
        Loop
    End Function
    ''' <summary>
    ''' Pauses for about 1.1 seconds through wait(1), then loops while the rounded whole-second
    ''' value equals the current TotalSeconds.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim tmpSeconds As Integer = Now.TimeOfDay.TotalSeconds
        Do While tmpSeconds = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub
    Private Sub wait(ByVal seconds As Integer)
        ' The loop is inclusive, so wait(1) sleeps 11 times for 100 ms each, about 1.1 seconds,
        ' and wait(0) still sleeps once.
        For i As Integer = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub
    'Closes Recordsets
    Private Function closeRS(rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        ' Used where a recordset may already be closed. Errors are ignored, and the function
        ' always returns True.
        Try
            rs.Close()
        Catch ex As Exception
            'Maybe already closed
        End Try
        Return True
    End Function
    'Closes Databases
    Private Function closeDB(db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        ' Called on the failure path after CloseRecordsets, which may already have closed this
        ' database. Errors are ignored, and the function always returns True.
        Try
            db.Close()
        Catch ex As Exception
            'Maybe already closed
        End Try
        Return True
    End Function
#End Region

End Class
