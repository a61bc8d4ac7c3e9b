' Applies one branch-to-branch stock transfer to Access databases through DAO. The transfer
' arrives as escaped, delimited text in dxTransaction, and the databases live in the folder named
' by dbLocation. ProcessTransaction unescapes the text and splits it into a header table (pbsO)
' and a line table (stkO). UpdateBranchTransferDAO then opens every recordset, reads the header
' values into fields, and inside one DBEngine transaction runs InfoUpdateDAO, StkUpdateDAO,
' PbsupdateDAO and StkDeleteRowsDAO in that order, then raises the posting counter and commits.
' The steps share state through class fields such as TransferNo, recBatchNo, TransferStatus and
' the open recordsets. A failing step returns False with PBS.errorMessage set, and the caller
' turns that into an exception, a rollback and a Status beginning with "!".
Imports System.IO
Imports DAO = Microsoft.Office.Interop.Access.Dao

''' <summary>
''' All per-run state, including the open DAO databases and recordsets, lives in instance fields
''' that every step reads and writes, so two runs on the same instance at the same time would share
''' them.
''' </summary>
Class UpdateBranchTransfer

    ''' <summary>
    ''' Raised only when Status is set to text different from the current value, and before the new
    ''' value is stored, so a handler that reads Status still sees the previous text.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)

    ''' <summary>
    ''' One DAO engine per instance. The constructor's SetOption calls act on it before any database
    ''' is opened, and its BeginTrans, CommitTrans and Rollback wrap the writes made to both
    ''' databases opened from it.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine
    Dim _dbLocation As String
    Dim _dxTransaction As String
    Dim _Status As String
    ''' <summary>
    ''' Zero means a new posting UID is drawn from BusInfo.LastPostingUID at the end of the update;
    ''' a non-zero value is kept and only raises the stored counter when it is larger.
    ''' </summary>
    Dim _PostingUID As Double
    Dim _TransactionID As String
    Dim trnID As String = ""
    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim memory_stream As New MemoryStream()
    Dim stream_writer As New StreamWriter(memory_stream)
    Dim sSQL As String = ""
    Dim UpdatedRecords As Boolean = False
    ''' <summary>
    ''' Rows of the header table after splitting on PBS.splitRows; every read in this class goes
    ''' through PBS.getO with row index 1.
    ''' </summary>
    Dim pbsO() As String
    ''' <summary>
    ''' Rows of the line table; StkUpdateDAO walks indexes 1 to Length - 1, and InfoUpdateDAO and
    ''' PbsupdateDAO read the idline of row 1 to find an existing transaction.
    ''' </summary>
    Dim stkO() As String
    ''' <summary>
    ''' PBSDateDT and DueDateDT are filled by implicit text-to-Date conversion in
    ''' UpdateBranchTransferDAO and written back to the tables as dd/MMM/yyyy text.
    ''' </summary>
    Dim PBSDateDT, DueDateDT, EntryDateDT, PayDateDT As Date
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim CustomerDS As New DataSet
    Dim s, c, CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False
    ''' <summary>
    ''' Pbsdb (PBS.Mdb) supplies the settings, product, consignment, area and location tables; Pbodb
    ''' (PBO.Mdb) supplies PbsTrans and Stktrans only when BusInfo.Activated999 is True.
    ''' </summary>
    Private Pbsdb As DAO.Database
    Private Pbodb As DAO.Database
    Private Infoset As DAO.Recordset
    Private Pbsinfoset As DAO.Recordset
    Private Businfoset As DAO.Recordset
    Private Prodset As DAO.Recordset
    Private CsgnSet As DAO.Recordset
    ''' <summary>
    ''' PbsSet is indexed on ID and StkSet on UID (see OpenRecordsets), so their Seek calls match a
    ''' transaction ID string and a numeric stock line UID.
    ''' </summary>
    Private PbsSet As DAO.Recordset
    Private StkSet As DAO.Recordset
    Private LcnSet As DAO.Recordset
    Private CsgnAreaSet As DAO.Recordset
    ''' <summary>
    ''' Set to -1 while a DBEngine transaction is open and to 0 otherwise; the catch block in
    ''' UpdateBranchTransferDAO rolls back only when it is -1.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Dim Mth, Yr As Integer
    ''' <summary>
    ''' TransferStatus holds the first letter, upper-cased, of the header Status. StkUpdateDAO books
    ''' new quantities only for R, T and F; with any other letter, lines are still saved and old
    ''' bookings of edited lines are still reversed.
    ''' </summary>
    Dim PbsDate, FromArea, ToArea, TransferStatus, PBSUser, DueDate, CsgnWH As String
    Dim OrderNo, Reference As String
    Dim SalesMan, Note As String
    Dim GSTIncPrice As Boolean
    ''' <summary>
    ''' Batch number written to the transaction row and the BT stock rows; NextNumberSeriesDAO sets
    ''' it for a new transfer and NextBatchNo(FromArea) sets it for an edited one.
    ''' </summary>
    Dim recBatchNo, ToBatchNo As Double
    ''' <summary>
    ''' BusInfo.Prefix followed by the transfer counter; the ID of the transaction row and of the BT
    ''' stock rows is "BT" followed by this value.
    ''' </summary>
    Dim TransferNo As String
    Dim SubTotal, Freight, SalesTax, Total As Double
    Dim CsgnQty As Single
    Dim PrimaryGSTRate As Single
    ''' <summary>
    ''' PostingID and TransactionID are both taken from the saved PbsTrans row's Id in PbsupdateDAO.
    ''' </summary>
    Dim PostingID As String

    ''' <summary>
    ''' Incremented once for each stock line whose part passes the blank check in StkUpdateDAO.
    ''' </summary>
    Dim Items As Integer
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets; decides which database supplies PbsTrans and Stktrans.
    ''' </summary>
    Dim Activated999 As Boolean = False

    ''' <summary>
    ''' Folder that must hold PBS.Mdb and PBO.Mdb; ProcessTransaction also makes it the current
    ''' directory, and the current drive when it starts with a drive letter, while the update runs.
    ''' </summary>
    Public Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set(value As String)
            _dbLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Escaped payload: "^" stands for "&amp;", and the pairs "~~", "~_" and "~|" stand for the PBS
    ''' table, column and row separators; ProcessTransaction restores them before splitting.
    ''' </summary>
    Public Property dxTransaction As String
        Get
            Return _dxTransaction
        End Get
        Set(value As String)
            _dxTransaction = value
        End Set
    End Property

    ''' <summary>
    ''' Callers learn the outcome from this text: "Completed..." after a successful commit, "Empty
    ''' dxTransaction ..." when there is nothing to do, or "!" followed by an error message on
    ''' failure.
    ''' </summary>
    Public Property Status As String
        Set(value As String)
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
        Get
            Return _Status
        End Get
    End Property

    ''' <summary>
    ''' After a run, holds the Id of the saved transaction row, which is "BT" followed by
    ''' TransferNo.
    ''' </summary>
    Public Property TransactionID As String
        Get
            Return _TransactionID
        End Get
        Set(value As String)
            _TransactionID = value
        End Set
    End Property

    ''' <summary>
    ''' A value preset by the caller is kept and used; when left at zero, a successful run stores
    ''' the newly allocated number here.
    ''' </summary>
    Public Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(value As Double)
            _PostingUID = value
        End Set
    End Property

    ''' <summary>
    ''' Engine options are applied only when DBVersion12.ini exists in the application folder and
    ''' DBNoSettings.ini does not; in every other case the engine keeps its own defaults.
    ''' </summary>
    Public Sub New()
        If (File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "DBVersion12.ini") And Not File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "DBNoSettings.ini") = True) Then
            SetACERegistryOverrideOptions()
        End If

    End Sub

    ''' <summary>
    ''' Sets engine options from defaults and from DBSettings.ini. This has to happen before
    ''' OpenDatabase on this engine, which is why the constructor calls it. Any exception is logged
    ''' and swallowed, so options set before the failure stay in effect.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            ' Read DBSettings.ini for custom settings and set the database engine options before opening any databases
            'Defaults
            Dim dbExclusiveAsyncDelay As Integer = 60
            ' Each Integer here is an option id passed to DBEngine.SetOption; the three String
            ' values below pair with dbMaxBufferSize, dbMaxLocksPerFile and dbImplicitCommitSync,
            ' and DBSettings.ini may override them.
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
            Dim dbMaxBufferSizeValue As String = "4096"
            Dim dbMaxLocksPerFileValue As String = ""
            Dim dbImplicitCommitSyncValue As String = "yes"
            ' Only the first line of DBSettings.ini is read. It holds comma-separated name:value
            ' pairs; names are matched case-insensitively but are not trimmed, so
            ' "dbMaxBufferSize:8192,dbMaxLocksPerFile:20000" sets both values, whereas a space
            ' after the comma stops the second name from matching.
            If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "DBSettings.ini") = True Then
                Dim strdbSettings As String = ""
                Using applicationstream As New FileStream(System.AppDomain.CurrentDomain.BaseDirectory + "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using bufferedReader As New StreamReader(applicationstream)
                        strdbSettings = bufferedReader.ReadLine()
                        bufferedReader.Close()
                    End Using
                End Using
                ' A blank first line leaves every default unchanged.
                If strdbSettings > "" Then
                    Dim iSettings As Integer = 0
                    For Each sSettingsValue As String In strdbSettings.Split(",")
                        ' Entries without a colon are skipped and unknown names are ignored; when
                        ' a name appears twice, the later value wins because it overwrites the
                        ' earlier one.
                        If sSettingsValue.Split(":").Length >= 2 Then
                            If LCase(sSettingsValue.Split(":")(0)) = "dbmaxbuffersize" Then
                                dbMaxBufferSizeValue = Trim(sSettingsValue.Split(":")(1))
                            End If
                            If LCase(sSettingsValue.Split(":")(0)) = "dbmaxlocksperfile" Then
                                dbMaxLocksPerFileValue = Trim(sSettingsValue.Split(":")(1))
                            End If
                            If LCase(sSettingsValue.Split(":")(0)) = "dbimplicitcommitsync" Then
                                dbImplicitCommitSyncValue = Trim(sSettingsValue.Split(":")(1))
                            End If
                        End If
                        iSettings = iSettings + 1
                    Next
                End If
            End If

            ' The check is case-sensitive, so only exactly "yes" or "no" reaches SetOption; "Yes"
            ' from the file leaves the engine's own setting in place.
            If dbImplicitCommitSyncValue = "yes" Or dbImplicitCommitSyncValue = "no" Then
                DBEngine.SetOption(dbImplicitCommitSync, dbImplicitCommitSyncValue)
            End If

            ' Val reads the leading number of the text, e.g. "8192KB" gives 8192, while text
            ' without a leading number gives 0.
            If dbMaxBufferSizeValue > "" Then
                DBEngine.SetOption(dbMaxBufferSize, Val(dbMaxBufferSizeValue))
            End If
            ' The lock limit is applied only above 9500, e.g. 9000 leaves the engine default while
            ' 20000 is set.
            If Val(dbMaxLocksPerFileValue) > 9500 Then
                DBEngine.SetOption(dbMaxLocksPerFile, Val(dbMaxLocksPerFileValue))
            End If

        Catch ex As Exception
            ' Logged only; the constructor still completes, and databases opened later use
            ' whatever options were set before the exception.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Entry point for one transaction. It saves the current directory, switches to dbLocation,
    ''' parses the payload, runs the update and restores the directory on both the success path and
    ''' the failure path. Errors reach the caller through Status with a leading "!".
    ''' </summary>
    Public Sub ProcessTransaction()
        ' CurDir includes the drive, e.g. "C:\App", so both the drive and the folder can be
        ' restored afterwards.
        Dim CurPath As String = CurDir()
        Try
            Dim ss() As String
            Dim dxTr As String = _dxTransaction
            ChDir(dbLocation)
            ' For a dbLocation such as "D:\Data", the current drive is also switched to "D".
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            If dxTr > "" Then
                ' "^" becomes "&" first, then each escape pair becomes its separator, e.g.
                ' "A^B~_C" turns into "A&B", the column separator and "C".
                dxTr = dxTr.Replace("^", "&")
                dxTr = dxTr.Replace("~~", PBS.splitTables)
                dxTr = dxTr.Replace("~_", PBS.splitColumns)
                dxTr = dxTr.Replace("~|", PBS.splitRows)

                ' ss(0) is the header table and ss(1) the line table; a payload with only one
                ' table fails at ss(1) with an index error, which the catch below reports in
                ' Status.
                ss = dxTr.Split(PBS.splitTables)
                ' Perform Update

                pbsO = ss(0).Split(PBS.splitRows)
                stkO = ss(1).Split(PBS.splitRows)

                ' UpdateBranchTransferDAO catches its own step failures, rolls back and reports
                ' through Status, so the directory is still restored below after a failed update.
                UpdateBranchTransferDAO()
            Else
                ' For an empty payload nothing is opened or written.
                Status = "Empty dxTransaction ..."
            End If
            ' Drive first, then folder, matching the order used when switching to dbLocation.
            If Mid(CurPath, 2, 1) = ":" Then ChDrive(Mid(CurPath, 1, 1))
            ChDir(CurPath)


        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' A leading "!" marks failure for callers that watch Status.
            Status = "!" & ex.Message
            ' Restoring the directory is best effort; any error here is swallowed so that the
            ' original message stays in Status.
            Try
                If Mid(CurPath, 2, 1) = ":" Then ChDrive(Mid(CurPath, 1, 1))
                ChDir(CurPath)
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Runs the whole update as one DAO transaction. Header values are read before BeginTrans.
    ''' After it, Info counters, stock lines, the transaction row, deleted lines and finally the
    ''' posting counter are written, and CommitTrans makes them permanent together. Any step
    ''' returning False throws, which rolls back everything written since BeginTrans and closes the
    ''' recordsets.
    ''' </summary>
    Private Sub UpdateBranchTransferDAO()
        Try

            ' Reset before opening, so that a failure in OpenRecordsets or in header parsing is
            ' not followed by a Rollback with no open transaction.
            DBBeginTrans = 0
            OpenRecordsets()
            ' Header values come from row 1 of pbsO by column name and are trimmed.
            FromArea = Trim(PBS.getO(pbsO, 1, "FromArea"))
            ToArea = Trim(PBS.getO(pbsO, 1, "ToArea"))
            ' Only the first letter is kept, e.g. "transit" becomes "T".
            TransferStatus = Mid(UCase(Trim(PBS.getO(pbsO, 1, "Status"))), 1, 1)
            ' The posting date comes from the Info record, not from the payload.
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' Implicit conversion from text: an empty or unparsable PbsDate, or header DueDate
            ' below, throws here, before the transaction starts, so nothing is rolled back.
            PBSDateDT = Trim(Infoset.Fields("PbsDate").Value & "")
            OrderNo = Trim(PBS.getO(pbsO, 1, "OrderNo"))
            SalesMan = Trim(PBS.getO(pbsO, 1, "SalesMan"))
            DueDate = Trim(PBS.getO(pbsO, 1, "DueDate"))
            DueDateDT = Trim(PBS.getO(pbsO, 1, "DueDate"))
            Reference = Trim(PBS.getO(pbsO, 1, "Reference"))
            OrderNo = Trim(PBS.getO(pbsO, 1, "OrderNo"))
            PBSUser = Trim(PBS.getO(pbsO, 1, "UserID"))
            GSTIncPrice = Pbsinfoset.Fields("GSTIncPrice").Value
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            ' CsgnWH names the warehouse area whose blank consignment locations fall back to the
            ' product's own Location in StkUpdateDAO.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            'Get transaction info
            DBEngine.BeginTrans()
            ' Set immediately after BeginTrans, so that any later throw triggers the rollback in
            ' the catch block.
            DBBeginTrans = -1
            Status = "Updating Info..."
            ' InfoUpdateDAO must come first: it sets TransferNo and recBatchNo, which StkUpdateDAO
            ' and PbsupdateDAO write into every row.
            If Not InfoUpdateDAO() Then
                Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)
            End If

            Status = "Updating Products..."
            ' Stock lines are saved before the transaction row; PbsupdateDAO still locates an
            ' existing row by the idline of stkO row 1.
            If Not StkUpdateDAO() Then
                Throw New Exception("Error-StkUpdate " & PBS.errorMessage)
            End If
            Status = "Updating Transactions..."
            If Not PbsupdateDAO() Then
                Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)
            End If
            ' Lines listed in DeletedRows are reversed and removed after the remaining lines have
            ' been saved.
            If Not StkDeleteRowsDAO() Then
                Throw New Exception("Error-StkDeleteRows " & PBS.errorMessage)
            End If

            Status = "Finalising Update ..."



            ' BusInfo is changed last, so the posting counter rises only when every earlier step
            ' has succeeded.
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            ' E.g. a stored LastPostingUID of 500 with no preset UID gives 501, and 501 is saved.
            ' A preset UID of 600 raises the counter to 600, while a preset UID of 450 leaves it
            ' at 500.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If

            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)
            ' Commits every edit, addition and deletion made through this engine since BeginTrans,
            ' in both databases, then clears the flag so no rollback can follow.
            DBEngine.CommitTrans(0)
            DBBeginTrans = 0

            ' A close failure still throws, but DBBeginTrans is already 0, so the committed data
            ' stays and only Status reports the error.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            Status = "Completed..."

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' Rollback discards all writes since BeginTrans, including the counter increments made
            ' by NextNumberSeriesDAO and NextBatchNo.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Reverses the consignment bookings of each stock line whose UID appears in the header's
    ''' comma-separated DeletedRows, then deletes that row. For "101,0,abc,205", only 101 and 205
    ''' are processed, because Val gives 0 for the other two. UIDs missing from Stktrans are skipped
    ''' without error. The reversal matches the undo half of StkUpdateDAO.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean
        Dim sb() As String
        Dim SuppPart, FromA, ToA, sStatus As String
        Dim Supp As Double
        Dim AltPart As String
        Try
            If Trim(PBS.getO(pbsO, 1, "DeletedRows")) > "" Then
                sb = Trim(PBS.getO(pbsO, 1, "DeletedRows")).Split(",")
                If sb.Length > 0 Then
                    For i As Integer = 0 To sb.Length - 1
                        If Val(sb(i)) > 0 Then
                            ' StkSet is indexed on UID, so this finds the stored line by its
                            ' numeric UID.
                            StkSet.Seek("=", Val(sb(i)))
                            If StkSet.NoMatch = False Then
                                If StkSet.NoMatch Then Throw New Exception("Deleted Line not found with UID " & Val(sb(i)))
                                ' Remove Stock Row
                                SuppPart = Trim(StkSet.Fields("Part").Value & "")
                                FromA = Trim(StkSet.Fields("FromArea").Value & "")
                                ToA = Trim(StkSet.Fields("ToArea").Value & "")
                                sStatus = Mid(UCase(Trim(StkSet.Fields("Status").Value & "")), 1, 1)
                                ' Supp is the quantity booked on the stored row; every value below
                                ' is adjusted at the product's current AveCost.
                                Supp = Val(StkSet.Fields("Supp").Value & "")
                                AltPart = Trim(StkSet.Fields("AltPart").Value & "")
                                Prodset.Seek("=", SuppPart)
                                If Prodset.NoMatch Then Throw New Exception("Error StkUpdate Part:" & SuppPart & " Not Found")
                                ' Source area. An R line lowers JCOrdQty and JCOrdVal. A T line
                                ' puts its quantity back into InStkQty only when the transfer is
                                ' still T, and InStkVal is then recomputed: InStkQty 8 plus 2, at
                                ' AveCost 5, gives 10 and 50.
                                CsgnSet.Seek("=", SuppPart, FromA)
                                If CsgnSet.NoMatch = False Then
                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                                    If sStatus = "R" Then
                                        CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - Supp
                                        CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - Val(Prodset.Fields("AveCost").Value & "") * Supp
                                    End If
                                    If sStatus = "T" And TransferStatus = "T" Then
                                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Supp
                                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                                    End If
                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                                ' In transit
                                ' Remove In Transit Cosign
                                If sStatus = "T" Then
                                    ' In-transit stock is held in the "TRNST" area record of the
                                    ' part, so a T line's quantity is taken out of it; nothing
                                    ' happens if the part has no TRNST record.
                                    CsgnSet.Seek("=", SuppPart, "TRNST")
                                    If CsgnSet.NoMatch = False Then
                                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Supp

                                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    End If
                                End If
                                ' To Area
                                CsgnSet.Seek("=", SuppPart, ToA)
                                ' Destination area. For R and T lines, the incoming SuppOrdQty and
                                ' SuppOrdVal drop by the line's quantity, but only when the row's
                                ' AltPart equals its Part.
                                If CsgnSet.NoMatch = False Then
                                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    If sStatus = "R" Then
                                        If AltPart = SuppPart Then
                                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - Supp
                                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - Val(Prodset.Fields("AveCost").Value & "") * Supp
                                        End If
                                    End If
                                    If sStatus = "T" Then
                                        If AltPart = SuppPart Then
                                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - Supp
                                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - Val(Prodset.Fields("AveCost").Value & "") * Supp
                                        End If
                                    End If

                                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If

                                ' Remove Stock Row
                                DeleteRec(StkSet)

                            End If
                        End If
                    Next
                End If
            End If
            ' Also reached when DeletedRows is blank, so a transfer with no deletions succeeds.
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Opens both databases non-exclusive and read-write with the password from PBS.dbPwd, and sets
    ''' the indexes every later Seek relies on. Product is sought by part, ProdCsgn by part and
    ''' area, ProdLcn through its "Part" index by part, area and location, CsgnArea by area,
    ''' PbsTrans by ID and Stktrans by UID. Exceptions propagate to UpdateBranchTransferDAO.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(Me.dbLocation + "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(Me.dbLocation + "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")

        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        ' Read before PbsSet and StkSet are opened, because it decides which database they come
        ' from.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = False Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        LcnSet = Pbsdb.OpenRecordset("ProdLcn")
        LcnSet.Index = "Part"
        CsgnAreaSet.Index = "Area"
        Prodset.Index = "Part"
        CsgnSet.Index = "Part"
        PbsSet.Index = "ID"
        StkSet.Index = "UID"

        ' Only the first record of Info, PBSInfo and BusInfo is read or changed anywhere in this
        ' class.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub
    ''' <summary>
    ''' The first close that fails stops the remaining closes, except that both databases are
    ''' still closed, and returns False.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try

            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Prodset.Close()
            CsgnSet.Close()
            PbsSet.Close()
            StkSet.Close()
            CsgnAreaSet.Close()
            LcnSet.Close()

            Pbsdb.Close()
            Pbodb.Close()

            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            ' closeDB swallows its own errors, so the second database is still closed even if the
            ' first is already closed or the failing close came from it.
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Chooses the transfer number. A header UID of 0 means a new transfer: NextNumberSeriesDAO
    ''' increments and saves the counter and also sets recBatchNo. Otherwise the existing PbsTrans
    ''' row is found through stkO row 1, its InvNo is reused, and a fresh batch number is still
    ''' drawn for FromArea.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        Dim sDetails() As String
        Dim sID As String
        Try
            Infoset.MoveFirst()

            'Get transaction info

            ' Check for new transfer no
            If Val(PBS.getO(pbsO, 1, "UID")) = 0 Or stkO.Length < 1 Then
                ' UpdateCounter -1 makes the new number and batch number permanent inside the open
                ' transaction.
                TransferNo = NextNumberSeriesDAO("B", -1)
            Else
                ' idline holds colon-separated parts, and the first part is the PbsTrans ID to
                ' edit.
                sDetails = Trim(PBS.getO(stkO, 1, "idline")).Split(":")
                sID = sDetails(0)
                ' PbsSet is indexed on ID, so sID must equal the stored ID exactly, such as "BT"
                ' followed by the transfer number.
                PbsSet.Seek("=", sID)
                If PbsSet.NoMatch Then
                    PBS.errorMessage = "ID: " & sID & " not found..."
                    Throw New Exception(PBS.errorMessage)
                End If

                TransferNo = Trim(PbsSet.Fields("InvNo").Value & "")
                ' An edited transfer keeps its number but receives a new batch number, and the
                ' counter for FromArea (or Info) is incremented.
                recBatchNo = NextBatchNo(FromArea, -1)
            End If

            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try


    End Function


    Private Function InfoUpdateSQL() As Boolean

        Try
            Dim dtb As DataTable
            Dim UID As Double
            If Val(PBS.getO(pbsO, 1, "UID")) = 0 Then
                TransferNo = NextNumberSeriesSQL("B", -1)
            Else
                UID = Val(PBS.getO(pbsO, 1, "uid"))
                dtb = PBS.getD("Select BatchNo,InvNo from Pbstrans where UID = " & UID, dbLocation, "").Tables(0)
                If dtb.Rows.Count > 0 Then
                    recBatchNo = Val(dtb.Rows(0).Item("BatchNo").Value & "")
                    TransferNo = Trim(dtb.Rows(0).Item("InvNo").Value & "")
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the transaction header row. When the header UID is positive and line rows exist, it
    ''' edits the row found through the idline ID; otherwise it adds a row. Optional header fields
    ''' overwrite stored values only when non-blank, so an edit sending an empty Name keeps the
    ''' stored Name. Text is cut to the column's Size: a 40-character name in a 30-character column
    ''' keeps its first 30.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean
        Dim sDetails() As String
        Dim sID As String
        Try
            ' Get Transfer No
            If Val(PBS.getO(pbsO, 1, "UID")) > 0 And stkO.Length > 0 Then
                ' The same idline lookup as InfoUpdateDAO, so both steps work on the same row.
                sDetails = Trim(PBS.getO(stkO, 1, "idline")).Split(":")
                sID = sDetails(0)
                PbsSet.Seek("=", sID)
                If PbsSet.NoMatch Then
                    PBS.errorMessage = "ID: " & sID & " not found..."
                    Throw New Exception(PBS.errorMessage)
                End If
                If EditRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            Else
                If AddNewRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            End If

            ' ID, TrnType and InvNo are rewritten even when editing, keeping the ID equal to "BT"
            ' followed by TransferNo.
            PbsSet.Fields("ID").Value = "BT" & Trim(TransferNo)
            PbsSet.Fields("TrnType").Value = "BT"
            PbsSet.Fields("InvNo").Value = Trim(TransferNo)
            ' Left with the field's Size keeps the status within the column width.
            PbsSet.Fields("Status").Value = Left(TransferStatus, PbsSet.Fields("Status").Size)
            PbsSet.Fields("Area").Value = FromArea
            PbsSet.Fields("ToArea").Value = ToArea
            PbsSet.Fields("BatchNo").Value = recBatchNo
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            If Trim(PBS.getO(pbsO, 1, "DelNme")) > "" Then PbsSet.Fields("DelNme").Value = Left(Trim(PBS.getO(pbsO, 1, "DelNme")), PbsSet.Fields("DelNme").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd1")) > "" Then PbsSet.Fields("DelAd1").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd1")), PbsSet.Fields("DelAd1").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd2")) > "" Then PbsSet.Fields("DelAd2").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd2")), PbsSet.Fields("DelAd2").Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd3")) > "" Then PbsSet.Fields("DelAd3").Value = Left(Trim(PBS.getO(pbsO, 1, "DelAd3")), PbsSet.Fields("DelAd3").Size)
            If Trim(PBS.getO(pbsO, 1, "Courier")) > "" Then PbsSet.Fields("Courier").Value = Left(Trim(PBS.getO(pbsO, 1, "Courier")), PbsSet.Fields("Courier").Size)
            If Trim(PBS.getO(pbsO, 1, "ConNote")) > "" Then PbsSet.Fields("ConNote").Value = Left(Trim(PBS.getO(pbsO, 1, "ConNote")), PbsSet.Fields("ConNote").Size)
            If Trim(PBS.getO(pbsO, 1, "Cartons")) > "" Then PbsSet.Fields("Cartons").Value = Left(Trim(PBS.getO(pbsO, 1, "Cartons")), PbsSet.Fields("Cartons").Size)
            If Trim(PBS.getO(pbsO, 1, "PackedBy")) > "" Then PbsSet.Fields("PackedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "PackedBy")), PbsSet.Fields("PackedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "CheckedBy")) > "" Then PbsSet.Fields("CheckedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "CheckedBy")), PbsSet.Fields("CheckedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "InvoicedBy")) > "" Then PbsSet.Fields("InvoicedBy").Value = Left(Trim(PBS.getO(pbsO, 1, "InvoicedBy")), PbsSet.Fields("InvoicedBy").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            If Trim(PBS.getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Left(Trim(PBS.getO(pbsO, 1, "OrderNo")), PbsSet.Fields("OrderNo").Size)
            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)
            ' Dates are stored as day/month-abbreviation/year text; MMM uses the month
            ' abbreviation of the current culture.
            PbsSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            ' Pbstime records the moment of this run, while Date carries the posting date from
            ' Info.
            PbsSet.Fields("Pbstime").Value = Now
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsSet.Fields("SalesMan").Size)
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            If Trim(PBS.getO(pbsO, 1, "UserID")) > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            If Trim(PBS.getO(pbsO, 1, "Message")) > "" Then PbsSet.Fields("Message").Value = Left(Trim(PBS.getO(pbsO, 1, "Message") & ""), PbsSet.Fields("Message").Size)
            PbsSet.Fields("EnteredFrom").Value = "BT"
            ' The stock rows written by StkUpdateDAO carry the same EnteredFrom and Source values.
            PbsSet.Fields("Source").Value = "v12"
            ' Val takes the leading number, e.g. "12.50abc" stores 12.5.
            If Trim(PBS.getO(pbsO, 1, "OtherCost")) > "" Then PbsSet.Fields("OtherCost").Value = Val(PBS.getO(pbsO, 1, "OtherCost"))

            ' Read while the record is still current, before UpdateRec; after Update on an added
            ' record, DAO returns to the record that was current before AddNew.
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            If UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function


    Private Function PbsupdateSQL() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Saves each line of stkO from index 1. For an existing line, it first reverses the stored
    ''' row's bookings and then books the new quantity for TransferStatus. R raises JCOrdQty at
    ''' FromArea and SuppOrdQty at ToArea. T moves stock from FromArea into TRNST. F moves it
    ''' straight from FromArea to ToArea. Each line's BT stock row is then written, and for F a BF
    ''' receipt row is added.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Dim OldPart As String
        Dim SuppPart As String
        Dim Supp As Single
        Dim Lne As Integer
        Dim bfind As Boolean
        Dim bno As Double

        Try
            ' Starts at 1, so stkO(0) is never processed as a line, and an stkO with one element
            ' saves no lines.
            For i As Integer = 1 To stkO.Length - 1
                SuppPart = Trim(PBS.getO(stkO, i, "Part"))
                ' Val takes the leading number, e.g. "3 pcs" gives 3.
                Supp = Val(PBS.getO(stkO, i, "Qty"))
                Lne = Val(PBS.getO(stkO, i, "Lne"))
                bfind = False
                ' String comparison against twenty spaces: because SuppPart is trimmed, any part
                ' whose first character sorts above a space passes, and an empty part is skipped
                ' without touching any table.
                If SuppPart > Space(20) Then
                    Items = Items + 1
                    Dim FromA, ToA, sStatus, AltPart As String
                    Dim Idline As String
                    Dim filename As String
                    Dim Folder As String
                    Dim Ref As Single
                    Dim Loc As String
                    Dim ToLoc As String
                    Dim ovr As Integer
                    FromA = ""
                    ToA = ""
                    sStatus = ""
                    Ref = 0
                    AltPart = ""
                    Loc = ""
                    ToLoc = ""
                    Idline = ""
                    filename = ""
                    Folder = ""
                    ovr = 0
                    ' Existing line: the stored row, not the payload, supplies the old part,
                    ' areas, status and quantity that are undone.
                    If Val(PBS.getO(stkO, i, "UID")) > 0 Then
                        Idline = Trim(PBS.getO(stkO, i, "idline"))
                        ' idline must have at least three colon-separated parts here, e.g.
                        ' "X:Y:1"; fewer raises an index error that rolls back the whole update.
                        filename = Idline.Split(":")(0)
                        Folder = Idline.Split(":")(1)
                        ovr = Val(Idline.Split(":")(2))
                        StkSet.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                        If StkSet.NoMatch = True Then Throw New Exception("Line not found with UID: " & Val(PBS.getO(stkO, i, "UID")))
                        OldPart = Trim(StkSet.Fields("Part").Value & "")
                        FromA = Trim(StkSet.Fields("FromArea").Value & "")
                        ToA = Trim(StkSet.Fields("ToArea").Value & "")
                        sStatus = Mid(UCase(Trim(StkSet.Fields("Status").Value & "")), 1, 1)
                        Ref = Val(StkSet.Fields("Supp").Value & "")
                        AltPart = Trim(StkSet.Fields("AltPart").Value & "")

                        ' Undo works on the old part, so a line changed from part A to part B
                        ' reverses A's bookings before B is booked below.
                        Prodset.Seek("=", OldPart)
                        If Prodset.NoMatch Then Throw New Exception("Error StkUpdate Part:" & OldPart & " Not Found")
                        CsgnSet.Seek("=", OldPart, FromA)
                        If CsgnSet.NoMatch = False Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            If sStatus = "R" Then
                                CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") - Ref
                                CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") - Val(Prodset.Fields("AveCost").Value & "") * Ref
                            End If
                            ' Stock goes back to the source only when the old line and the new
                            ' status are both T. An old T line saved now as F keeps its quantity
                            ' out of FromArea, and the F branch below does not deduct it a second
                            ' time.
                            If sStatus = "T" And TransferStatus = "T" Then
                                CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Ref
                                CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                                ' When BusInfo.SyncLocationQty is True, the ProdLcn row for part,
                                ' area and location changes by the same quantity, with "TBA" used
                                ' for a blank location. The row is created if missing. The same
                                ' pattern repeats for every InStkQty change below.
                                If Businfoset.Fields("SyncLocationQty").Value = True Then
                                    Dim Lcn As String = Trim(CsgnSet.Fields("Location").Value & "")
                                    If Lcn = "" Then Lcn = "TBA"
                                    LcnSet.Seek("=", OldPart, FromA, Lcn)
                                    If LcnSet.NoMatch = False Then
                                        EditRec(LcnSet)
                                    Else
                                        AddNewRec(LcnSet)
                                        LcnSet.Fields("Part").Value = OldPart
                                        LcnSet.Fields("CsgnArea").Value = FromA
                                        LcnSet.Fields("Location").Value = Lcn
                                    End If
                                    LcnSet.Fields("InStkQty").Value = Val(LcnSet.Fields("InStkQty").Value & "") + Ref
                                    LcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
                                    UpdateRec(LcnSet)
                                End If
                            End If
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                        ' In transit
                        If sStatus = "T" Then
                            ' Removes the old in-transit quantity; the step is skipped when the
                            ' part has no TRNST record.
                            CsgnSet.Seek("=", OldPart, "TRNST")
                            If CsgnSet.NoMatch = False Then
                                If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                                CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Ref
                                CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")

                                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                        End If
                        ' To Area
                        CsgnSet.Seek("=", OldPart, ToA)
                        ' Destination undo: SuppOrdQty and SuppOrdVal drop for old R and T lines,
                        ' only when AltPart equals the old part.
                        If CsgnSet.NoMatch = False Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            If sStatus = "R" Then
                                If AltPart = OldPart Then
                                    CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - Ref
                                    CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - Val(Prodset.Fields("AveCost").Value & "") * Ref
                                End If
                            End If
                            If sStatus = "T" Then
                                If AltPart = OldPart Then
                                    CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") - Ref
                                    CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") - Val(Prodset.Fields("AveCost").Value & "") * Ref
                                End If
                            End If

                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    End If

                    ' The new part must exist in Product; AveCost from this record prices every
                    ' value booked below for the line.
                    Prodset.Seek("=", SuppPart)
                    If Prodset.NoMatch Then Throw New Exception("Error StkUpdate Part:" & SuppPart & " Not Found")

                    ' The source consignment record is created when missing, so the booking always
                    ' has a record to land on.
                    CsgnSet.Seek("=", SuppPart, FromArea)
                    If CsgnSet.NoMatch = False Then
                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    Else
                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        CsgnSet.Fields("Part").Value = SuppPart
                        CsgnSet.Fields("Area").Value = FromArea
                    End If

                    ' Reservation at the source: Supp 3 at AveCost 12.5 raises JCOrdQty by 3 and
                    ' JCOrdVal by 37.5.
                    If TransferStatus = "R" Then
                        CsgnSet.Fields("JCOrdQty").Value = Val(CsgnSet.Fields("JCOrdQty").Value & "") + Supp
                        CsgnSet.Fields("JCOrdVal").Value = Val(CsgnSet.Fields("JCOrdVal").Value & "") + Val(Prodset.Fields("AveCost").Value & "") * Supp
                    End If


                    ' Sent in transit: InStkQty 10, Supp 4 and AveCost 2.5 leave 6 on hand and
                    ' InStkVal 15.
                    If TransferStatus = "T" Then
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Supp
                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                            Dim Lcn As String = Trim(CsgnSet.Fields("Location").Value & "")
                            If Lcn = "" Then Lcn = "TBA"
                            LcnSet.Seek("=", SuppPart, FromArea, Lcn)
                            If LcnSet.NoMatch = False Then
                                EditRec(LcnSet)
                            Else
                                AddNewRec(LcnSet)
                                LcnSet.Fields("Part").Value = SuppPart
                                LcnSet.Fields("CsgnArea").Value = FromArea
                                LcnSet.Fields("Location").Value = Lcn
                            End If
                            LcnSet.Fields("InStkQty").Value = Val(LcnSet.Fields("InStkQty").Value & "") - Supp
                            LcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
                            UpdateRec(LcnSet)

                        End If
                    End If
                    If TransferStatus = "F" Then
                        ' Finished transfer: the source is reduced for new lines and for edited
                        ' lines that were not already T, because a T line's quantity left FromArea
                        ' when it was sent.
                        If Val(PBS.getO(stkO, i, "UID")) = 0 Or (Val(PBS.getO(stkO, i, "UID")) > 0 And sStatus <> "T") Then
                            CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") - Supp
                            CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")

                            If Businfoset.Fields("SyncLocationQty").Value = True Then
                                Dim Lcn As String = Trim(CsgnSet.Fields("Location").Value & "")
                                If Lcn = "" Then Lcn = "TBA"
                                LcnSet.Seek("=", SuppPart, FromArea, Lcn)
                                If LcnSet.NoMatch = False Then
                                    EditRec(LcnSet)
                                Else
                                    AddNewRec(LcnSet)
                                    LcnSet.Fields("Part").Value = SuppPart
                                    LcnSet.Fields("CsgnArea").Value = FromArea
                                    LcnSet.Fields("Location").Value = Lcn
                                End If
                                LcnSet.Fields("InStkQty").Value = Val(LcnSet.Fields("InStkQty").Value & "") - Supp
                                LcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
                                UpdateRec(LcnSet)

                            End If
                        End If
                    End If
                    ' The source location goes onto the stock row; when the record has none and
                    ' FromArea is the CsgnWH warehouse, the product's Location is used instead.
                    Loc = Trim(CsgnSet.Fields("Location").Value & "")
                    If Loc = "" And FromArea = CsgnWH And Trim(Prodset.Fields("Location").Value & "") > "" Then
                        Loc = Trim(Prodset.Fields("Location").Value & "")
                    End If

                    ' Saved before the next Seek on CsgnSet, because moving off a record with a
                    ' pending edit would drop the edit.
                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    ' See if Transfer In Transit
                    If TransferStatus = "T" Then
                        ' T adds the quantity to the part's TRNST record, created if missing,
                        ' balancing the deduction from FromArea.
                        CsgnSet.Seek("=", SuppPart, "TRNST")
                        If CsgnSet.NoMatch = False Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        Else
                            If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            CsgnSet.Fields("Part").Value = SuppPart
                            CsgnSet.Fields("Area").Value = "TRNST"
                        End If
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Supp
                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)

                    End If

                    ' The destination consignment record is created when missing, in the same way
                    ' as the source record.
                    CsgnSet.Seek("=", SuppPart, ToArea)
                    If CsgnSet.NoMatch = False Then
                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    Else
                        If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        CsgnSet.Fields("Part").Value = SuppPart
                        CsgnSet.Fields("Area").Value = ToArea
                    End If

                    If TransferStatus = "R" Then
                        CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") + Supp
                        CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") + Val(Prodset.Fields("AveCost").Value & "") * Supp
                    End If

                    ' For T, the destination's incoming SuppOrdQty rises only when AltPart equals
                    ' the new part. AltPart is filled only for existing lines, so a new T line
                    ' leaves SuppOrdQty unchanged.
                    If TransferStatus = "T" Then
                        If AltPart = SuppPart Then
                            CsgnSet.Fields("SuppOrdQty").Value = Val(CsgnSet.Fields("SuppOrdQty").Value & "") + Supp
                            CsgnSet.Fields("SuppOrdVal").Value = Val(CsgnSet.Fields("SuppOrdVal").Value & "") + Val(Prodset.Fields("AveCost").Value & "") * Supp
                        End If
                    End If
                    ' F adds the quantity to the destination's stock on hand and recomputes
                    ' InStkVal at AveCost.
                    If TransferStatus = "F" Then
                        CsgnSet.Fields("InStkQty").Value = Val(CsgnSet.Fields("InStkQty").Value & "") + Supp
                        CsgnSet.Fields("InStkVal").Value = CsgnSet.Fields("InStkQty").Value * Val(Prodset.Fields("AveCost").Value & "")
                        If Businfoset.Fields("SyncLocationQty").Value = True Then
                            Dim Lcn As String = Trim(CsgnSet.Fields("Location").Value & "")
                            If Lcn = "" Then Lcn = "TBA"
                            LcnSet.Seek("=", SuppPart, ToArea, Lcn)
                            If LcnSet.NoMatch = False Then
                                EditRec(LcnSet)
                            Else
                                AddNewRec(LcnSet)
                                LcnSet.Fields("Part").Value = SuppPart
                                LcnSet.Fields("CsgnArea").Value = ToArea
                                LcnSet.Fields("Location").Value = Lcn
                            End If
                            LcnSet.Fields("InStkQty").Value = Val(LcnSet.Fields("InStkQty").Value & "") + Supp
                            LcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
                            UpdateRec(LcnSet)

                        End If
                    End If
                    ' Same fallback rule for the destination location, which is stored in the
                    ' stock row's RefNote.
                    ToLoc = Trim(CsgnSet.Fields("Location").Value & "")
                    If ToLoc = "" And ToArea = CsgnWH And Trim(Prodset.Fields("Location").Value & "") > "" Then
                        ToLoc = Trim(Prodset.Fields("Location").Value & "")
                    End If
                    If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    ' Create Stock Row

                    If Val(PBS.getO(stkO, i, "UID")) > 0 Then
                        ' The stored line is looked up again before it is edited or replaced.
                        StkSet.Seek("=", Val(PBS.getO(stkO, i, "UID")))
                        If StkSet.NoMatch Then Throw New Exception("Line not found with UID: " & Val(PBS.getO(stkO, i, "UID")))
                        ' A line that was a reservation and is now T or F is replaced, with its
                        ' row deleted and a new row added. Every other existing line is edited in
                        ' place.
                        If sStatus = "R" And TransferStatus <> "R" Then
                            If DeleteRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            If AddNewRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        Else
                            If EditRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    Else
                        If AddNewRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    End If
                    StkSet.Fields("ID").Value = "BT" & Trim(TransferNo)
                    StkSet.Fields("TrnType").Value = "BT"
                    StkSet.Fields("BatchNo").Value = recBatchNo
                    StkSet.Fields("Status").Value = TransferStatus
                    StkSet.Fields("FromArea").Value = FromArea
                    StkSet.Fields("ToArea").Value = ToArea
                    ' AltPart records the part on rows that are or were R; the undo steps compare
                    ' it with Part before changing SuppOrdQty.
                    If TransferStatus = "R" Or sStatus = "R" Then
                        StkSet.Fields("AltPart").Value = Trim(SuppPart)
                    End If

                    If SuppPart > "" Then StkSet.Fields("Part").Value = Left(SuppPart, StkSet.Fields("Part").Size)
                    If Trim(PBS.getO(stkO, i, "Desc")) > "" Then StkSet.Fields("Desc").Value = Left(Trim(PBS.getO(stkO, i, "Desc")), StkSet.Fields("Desc").Size)
                    StkSet.Fields("Ord").Value = Supp
                    StkSet.Fields("Supp").Value = Supp
                    StkSet.Fields("InvNo").Value = TransferNo
                    StkSet.Fields("Reference").Value = "Transfer"
                    If OrderNo > "" Then StkSet.Fields("OrderNo").Value = Left(OrderNo, StkSet.Fields("OrderNo").Size)
                    ' DueDate and ShipDate are filled only when empty, so edits keep the stored
                    ' dates. DueDate takes PbsDate, and ShipDate takes the header DueDate.
                    If IsDBNull(StkSet.Fields("DueDate").Value) Then StkSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    If IsDBNull(StkSet.Fields("ShipDate").Value) Then StkSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                    If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)
                    StkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then StkSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), StkSet.Fields("SalesMan").Size)
                    ' Lines are valued at the product's current AveCost, e.g. AveCost 2.5 and Supp
                    ' 4 give Price 2.5 and Nett 10.
                    StkSet.Fields("Price").Value = Val(Prodset.Fields("AveCost").Value & "")
                    StkSet.Fields("Nett").Value = Val(Prodset.Fields("AveCost").Value & "") * Supp
                    If Trim(PBS.getO(stkO, i, "CustPrice")) > "" Then StkSet.Fields("RefPrice").Value = Val(PBS.getO(stkO, i, "CustPrice"))
                    StkSet.Fields("EnteredFrom").Value = "BT"
                    StkSet.Fields("Source").Value = "v12"
                    StkSet.Fields("Lne").Value = Lne
                    ' Stock snapshot after this line's booking: Instkqty totals all counted areas
                    ' and WHQty covers FromArea. An edited line saved as F keeps its stored
                    ' snapshot.
                    If TransferStatus <> "F" Or (TransferStatus = "F" And Val(PBS.getO(stkO, i, "UID")) = 0) Then
                        StkSet.Fields("Instkqty").Value = getInStkQtyDAO(PBS.getO(stkO, i, "Part"), "ALL", True)
                        StkSet.Fields("WHQty").Value = getInStkQtyDAO(PBS.getO(stkO, i, "Part"), FromArea, True) ' Returns value as a Single.
                    End If
                    If OrderNo > "" Then StkSet.Fields("OrderNo").Value = Left(OrderNo, StkSet.Fields("OrderNo").Size)
                    If Loc > "" Then StkSet.Fields("Location").Value = Left(Loc, StkSet.Fields("Location").Size)
                    If ToLoc > "" Then StkSet.Fields("RefNote").Value = Left(ToLoc, StkSet.Fields("RefNote").Size)
                    ' OrderStatus keeps the previous status letter of an edited line, e.g. a line
                    ' moved from R to F stores OrderStatus "R".
                    If sStatus > "" Then StkSet.Fields("OrderStatus").Value = Mid(sStatus, 1, 1)
                    If UpdateRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    ' For Status = F Create a Receipt Stock Row

                    If TransferStatus = "F" Then
                        ' For F a receipt row is added with ID "BF" followed by TransferNo, both
                        ' areas set to ToArea, its own batch number and a destination stock
                        ' snapshot. This happens on every save of an F transfer, edits included.
                        If AddNewRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        StkSet.Fields("ID").Value = "BF" & Trim(TransferNo)
                        StkSet.Fields("TrnType").Value = "BF"
                        ' Draws and saves the next batch number for ToArea, or for Info.Recbatchno
                        ' when per-area numbering is off.
                        bno = NextBatchNo(ToArea, -1)
                        StkSet.Fields("BatchNo").Value = bno
                        StkSet.Fields("Status").Value = TransferStatus
                        StkSet.Fields("FromArea").Value = ToArea
                        StkSet.Fields("ToArea").Value = ToArea
                        If SuppPart > "" Then StkSet.Fields("Part").Value = Left(SuppPart, StkSet.Fields("Part").Size)
                        If Trim(PBS.getO(stkO, i, "Desc")) > "" Then StkSet.Fields("Desc").Value = Left(Trim(PBS.getO(stkO, i, "Desc")), StkSet.Fields("Desc").Size)
                        StkSet.Fields("Ord").Value = Supp
                        StkSet.Fields("Supp").Value = Supp
                        StkSet.Fields("InvNo").Value = TransferNo
                        StkSet.Fields("Reference").Value = "Transfer"
                        If OrderNo > "" Then StkSet.Fields("OrderNo").Value = Left(OrderNo, StkSet.Fields("OrderNo").Size)
                        StkSet.Fields("DueDate").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        StkSet.Fields("ShipDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                        If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)
                        StkSet.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                        If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then StkSet.Fields("SalesMan").Value = Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), StkSet.Fields("SalesMan").Size)
                        StkSet.Fields("Price").Value = Val(Prodset.Fields("AveCost").Value & "")
                        StkSet.Fields("Nett").Value = Val(Prodset.Fields("AveCost").Value & "") * Supp
                        If Trim(PBS.getO(stkO, i, "CustPrice")) > "" Then StkSet.Fields("RefPrice").Value = Val(PBS.getO(stkO, i, "CustPrice"))
                        StkSet.Fields("EnteredFrom").Value = "BT"
                        StkSet.Fields("Source").Value = "v12"
                        StkSet.Fields("Lne").Value = Lne
                        StkSet.Fields("Instkqty").Value = getInStkQtyDAO(PBS.getO(stkO, i, "Part"), "ALL", True)
                        StkSet.Fields("WHQty").Value = getInStkQtyDAO(PBS.getO(stkO, i, "Part"), ToArea, True) ' Returns value as a Single.
                        If sStatus > "" Then StkSet.Fields("OrderStatus").Value = Mid(sStatus, 1, 1)
                        If UpdateRec(StkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)


                    End If

                End If
            Next
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    Private Function TransferUpdateSQL() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Returns BusInfo.Prefix followed by the next transfer number. With CsgnInvoiceNumbers True,
    ''' the counter is the CsgnArea TransferNo of FromArea, or of ToArea when FromArea is blank.
    ''' With it False, or when that area's TransferNo is not positive, Info.TransferNo is used.
    ''' UpdateCounter -1 saves the incremented number and also raises and saves recBatchNo; any
    ''' other value returns number + 1 without writing.
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        Dim nextNo As Double
        If Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            If FromArea > "" Then
                CsgnAreaSet.Seek("=", FromArea)
            Else
                CsgnAreaSet.Seek("=", ToArea)
            End If
            ' An area without a CsgnArea row gives number 0, so the result is the prefix followed
            ' by "0".
            If CsgnAreaSet.NoMatch = False Then
                If UpdateCounter = -1 Then
                    ' When the area's TransferNo is zero or less, the shared Info counters supply
                    ' both the transfer number and recBatchNo.
                    If Val(CsgnAreaSet.Fields("TransferNo").Value & "") > 0 Then
                        If EditRec(CsgnAreaSet) = False Then Throw New Exception("Error EditRec CsgnArea  - " & PBS.errorMessage)
                        CsgnAreaSet.Fields("TransferNo").Value = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                        nextNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "")
                        recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                        CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                        If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea  - " & PBS.errorMessage)
                    Else
                        If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                        Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                        nextNo = Val(Infoset.Fields("TransferNo").Value & "")
                        recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                        Infoset.Fields("Recbatchno").Value = recBatchNo
                        If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                    End If
                Else
                    If Val(CsgnAreaSet.Fields("TransferNo").Value & "") > 0 Then
                        nextNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                    Else
                        nextNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    End If

                End If

            Else
                nextNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                nextNo = Val(Infoset.Fields("TransferNo").Value & "")
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            Else
                nextNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If

        End If
        ' Str puts a leading space before non-negative numbers, which Trim removes, so prefix "BR"
        ' and 42 give "BR42".
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(nextNo))
    End Function

    ''' <summary>
    ''' Returns the stored batch counter + 1 and saves it when UpdateCounter is -1. With a non-blank
    ''' area and CsgnInvoiceNumbers True, the area's CsgnArea Batchno is used, and a missing area
    ''' row returns 0 without saving. Otherwise Info.Recbatchno is used. A stored Batchno of 77
    ''' returns 78 and stores 78.
    ''' </summary>
    Public Function NextBatchNo(ByVal area As String, ByVal UpdateCounter As Integer) As Long
        Dim lngNextBatchNo As Double = 0
        If area > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            CsgnAreaSet.Seek("=", area)
            If CsgnAreaSet.NoMatch = False Then
                lngNextBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    EditRec(CsgnAreaSet)
                    CsgnAreaSet.Fields("Batchno").Value = lngNextBatchNo
                    UpdateRec(CsgnAreaSet)
                End If
            Else
                lngNextBatchNo = 0
            End If
        Else
            lngNextBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                Infoset.Fields("Recbatchno").Value = lngNextBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)

            End If

        End If
        Return lngNextBatchNo
    End Function
    Public Function NextNumberSeriesSQL(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        Dim nextNo As Double
        Dim dsc As New DataSet
        Dim sArea As String = Replace(FromArea, "'", "''")

        If BusinfoDS.Tables(0).Rows(0).Item("CsgnInvoiceNumbers") <> False Then
            dsc = PBS.getD("Select * from CsgnArea where Area = '" & sArea & "'", dbLocation, "")
            If dsc.Tables(0).Rows.Count > 0 Then
                If UpdateCounter = -1 Then
                    PBS.UpdateD("Update CsgnArea set TransferNo=TransferNo + 1,BatchNo=BatchNo + 1 where Area = '" & sArea & "'", dbLocation, "")
                    nextNo = Val(PBS.getD("Select TransferNo from CsgnArea where Area = '" & sArea & "'", dbLocation, "").Tables(0).Rows(0).Item("TransferNo"))
                    recBatchNo = Val(PBS.getD("Select BatchNo from CsgnArea where Area = '" & sArea & "'", dbLocation, "").Tables(0).Rows(0).Item("BatchNo"))
                Else
                    nextNo = Val(PBS.getD("Select TransferNo from CsgnArea where Area = '" & sArea & "'", dbLocation, "").Tables(0).Rows(0).Item("TransferNo")) + 1
                End If

            Else
                nextNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                PBS.UpdateD("Update Info set TransferNo=TransferNo + 1,RecBatchNo=RecBatchNo + 1", dbLocation, "")
                nextNo = Val(PBS.getD("Select TransferNo from Info", dbLocation, "").Tables(0).Rows(0).Item("TransferNo"))
                recBatchNo = Val(PBS.getD("Select RecBatchNo from Info", dbLocation, "").Tables(0).Rows(0).Item("RecBatchNo"))
            Else
                nextNo = Val(PBS.getD("Select TransferNo from Info", dbLocation, "").Tables(0).Rows(0).Item("TransferNo")) + 1
            End If

        End If
        Return Trim(PBS.getD("Select Prefix from BusInfo", dbLocation, "").Tables(0).Rows(0).Item("Prefix") & "") & Trim(Str(nextNo))

    End Function


    Public Function TaxpcDAO(ByVal Cde As String) As String
        Dim Taxrate As Single = 0
        If Cde = "A" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then Taxrate = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        Return Taxrate
    End Function
    Public Function TaxPCSQL(ByVal Cde As String) As String
        Dim Taxrate As Single = 0
        If Cde = "A" Then Taxrate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateA") & "")
        If Cde = "B" Then Taxrate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateB") & "")
        If Cde = "C" Then Taxrate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateC") & "")
        If Cde = "D" Then Taxrate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateD") & "")
        If Cde = "E" Then Taxrate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateE") & "")
        If Cde = "F" Then Taxrate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateF") & "")
        If Cde = "G" Then Taxrate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateG") & "")
        If Cde = "H" Then Taxrate = Val(PbsinfoDS.Tables(0).Rows(0).Item("TaxRateH") & "")
        Return Taxrate
    End Function
    ''' <summary>
    ''' With CsgnYN False, returns Product.InStkQty for the part. With CsgnYN True and Area "ALL" in
    ''' any case, it sums the InStkQty of the part's consignment rows. Otherwise it returns one
    ''' area's InStkQty, or 0 when the area is blank or not found. The CsgnSet and CsgnAreaSet
    ''' positions move, so callers must not rely on them afterwards.
    ''' </summary>
    Public Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        Dim getInstkQty As Single = 0

        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Prodset.NoMatch = False Then
                getInstkQty = Val(Prodset.Fields("InStkQty").Value & "")
            End If

        Else

            If UCase(Area) = "ALL" Then ' Get All Area's
                ' Seek ">=" with Null as the area key positions at or after the part's first
                ' consignment entry; the loop then walks forward until Part changes or the end of
                ' file is reached.
                CsgnSet.Seek(">=", CGPart, DBNull.Value)
                If CsgnSet.NoMatch = False Then
                    Do While Trim("" & CsgnSet.Fields("Part").Value) = Trim(CGPart)
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            CsgnAreaSet.Seek("=", CsgnSet.Fields("Area").Value)
                            If CsgnAreaSet.NoMatch = False Then
                                ' Areas containing "#", or lacking a CsgnArea row, or whose
                                ' CsgnArea row has Exclude True are left out. With area A at 5, an
                                ' excluded area B at 3 and area "X#" at 2, the sum is 5.
                                If CsgnAreaSet.Fields("Exclude").Value = False Then getInstkQty = getInstkQty + Val(CsgnSet.Fields("InStkQty").Value & "")
                            End If
                        End If
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If
            Else
                If Area > "" Then
                    CsgnSet.Seek("=", CGPart, Area)
                    If CsgnSet.NoMatch = False Then
                        getInstkQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                    End If
                End If

            End If
        End If
        Return getInstkQty
    End Function


    ''' <summary>
    ''' Tries Update up to five times. After each of the first four failures (i = 0 to 3), it pauses
    ''' through Delay and DBEngine.Idle. The fifth failure stores the exception message in
    ''' PBS.errorMessage and returns False. PBS.errorMessage is cleared first, so after a success it
    ''' is empty.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As DAO.Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Update()
                Return True
            Catch ex As Exception
                If i <= 3 Then
                    Delay()
                    ' DBEngine.Idle lets the engine finish pending background work, such as
                    ' releasing read locks, before the next attempt.
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            i = i + 1
        Loop
    End Function
    ''' <summary>
    ''' Same five-attempt retry and error reporting as UpdateRec, around AddNew.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As DAO.Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        Do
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
        Loop
    End Function

    ''' <summary>
    ''' Same five-attempt retry and error reporting as UpdateRec, around Edit.
    ''' </summary>
    Private Function EditRec(ByRef tbl As DAO.Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        Do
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
        Loop
    End Function

    ''' <summary>
    ''' Same five-attempt retry and error reporting as UpdateRec, around Delete of the current
    ''' record.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As DAO.Recordset)
        Dim i As Integer = 0
        PBS.errorMessage = ""
        Do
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
        Loop
    End Function


    ''' <summary>
    ''' Blocks the calling thread; most of the pause comes from wait(1), which sleeps about 1.1
    ''' seconds.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim TimeNow As Integer = Now.TimeOfDay.TotalSeconds
        Do While TimeNow = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub

    ''' <summary>
    ''' The loop bound is inclusive, so seconds = 1 runs 11 sleeps of 100 ms (1.1 s), and seconds =
    ''' 0 still sleeps 100 ms.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        For i As Integer = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    Private Function closeRS(ByVal rs As DAO.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Any error from Close is ignored, for example on a database that is already closed or was
    ''' never opened; the result is always True.
    ''' </summary>
    Private Function closeDB(ByVal db As DAO.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function
End Class
