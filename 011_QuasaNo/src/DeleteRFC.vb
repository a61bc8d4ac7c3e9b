' Deletes an RFC transaction from Access databases through DAO and reverses its stock, sales-value
' and graph effects, with retrying record helpers and counters for batch and posting numbers.
' ProcessTransaction switches the working directory to dbLocation, then calls DeleteRFCDAO with
' the ID held in dxTransaction, and restores the directory afterwards. DeleteRFCDAO opens every
' recordset and starts a DBEngine transaction. StkDeleteDAO then undoes each Stktrans line through
' updateProduct, deletes those lines and the PbsTrans header, and the transaction is committed or
' rolled back after LastPostingUID is moved on. Progress and failures reach the caller through
' Status and its StatusChanged event, where a leading "!" marks an error. Fields such as CsgnList,
' DueDateDT, Mth, Yr and recBatchNo are shared state that one method sets and another reads, so
' the order of calls matters.
Imports System.Reflection
Imports System.Web.HttpServerUtility
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Services
Imports System.Data
Imports System.Data.SqlClient
Imports System.xml
Imports System.IO
Imports Microsoft.Office.Interop.Access
Imports System.Web.Mail
Imports GemBox.Spreadsheet
Imports System.IO.Compression
Imports Microsoft.Reporting.WebForms

''' <summary>
''' An instance keeps its DAO engine, open recordsets and working values in fields between calls, so
''' every method that touches a recordset depends on OpenRecordsets having run first.
''' </summary>
Class DeleteRFC
    ''' <summary>
    ''' Raised only from the Status setter, and only when the new text differs from the stored text.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' Each instance owns its own engine: the constructor sets its options, and DeleteRFCDAO calls
    ''' BeginTrans, CommitTrans or Rollback on it around the delete.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine
    ''' <summary>
    ''' Either the folder that holds PBS.Mdb and PBO.Mdb, or the word "sqlserver" in any letter
    ''' case. For "sqlserver", ProcessTransaction changes no directory and performs no delete.
    ''' </summary>
    Public Property dbLocation As String
    ''' <summary>
    ''' The ID of the Stktrans lines and PbsTrans header to remove; ProcessTransaction passes it to
    ''' DeleteRFCDAO unchanged, and an empty value only sets Status.
    ''' </summary>
    Public Property dxTransaction As String
    Private _Status As String
    ''' <summary>
    ''' The event fires before the value is stored, so handlers see the new text as their argument
    ''' while _Status still holds the old one. Setting "Finalising Update ..." twice in a row raises
    ''' the event once.
    ''' </summary>
    Public Property Status As String
        Set(ByVal value As String)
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
    ''' Filled by PbsupdateDAO from the ID written to the new or edited PbsTrans row.
    ''' </summary>
    Public Property TransactionID As String
    ''' <summary>
    ''' Zero asks DeleteRFCDAO to allocate the next LastPostingUID. A non-zero value is kept, and it
    ''' can only raise the stored counter.
    ''' </summary>
    Public Property PostingUID As Double

    Private UpdatedRecords As Integer
    ''' <summary>
    ''' Collects SQL text from writeD, one statement per line, each ending with ";".
    ''' </summary>
    Private w As System.IO.StringWriter
    Dim pbsO() As String, stkO() As String
    Dim PBSDateDT, DueDateDT, EntryDateDT, PayDateDT, GLDateDT As DateTime
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim GLInfoDS As New DataSet
    Dim SupplierDS As New DataSet
    Dim s, c, q As String, CustomerDisc As String, CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False


    Dim Pbsdb, Pbodb As DAO.Database
    Dim Infoset, Pbsinfoset, Businfoset, Prodset, PGrphSet, CsgnGrphSet, GIStkSet, PbsSet, PboSet, Suppset, SGrphset, Altset, CsgnSet, InvPmtSet, SOInvSet As DAO.Recordset
    Dim GLInfoset As DAO.Recordset
    Dim GLSet, GLTrnset, GLGrphset, GLTypeSet As DAO.Recordset

    Dim csgnareaset As DAO.Recordset
    ''' <summary>
    ''' Holds -1 only while a DBEngine transaction is open and 0 otherwise; the catch block in
    ''' DeleteRFCDAO rolls back only when it reads -1.
    ''' </summary>
    Dim DBBeginTrans As Integer
    '-------------- for Update posting ---------------------------
    Dim Mth, Yr As Integer, PbsDate, CsgnWH, CsgnGI, CsgnIE, CsgnIEFrom, CsgnList, CsgnFrom, Recall, PBSUser, DueDate, AuthCode, SupplierCode As String, DelDocket, KitMfg, GITfr, BackOrders As Integer
    Dim CsgnYN As Boolean, DontUpdateSupplier As Boolean, UpdateCurrentCost As Boolean, rc As Boolean, GSTIncPrice As Boolean
    Dim RoundTo As Single, PrimaryGSTRate As Single
    ''' <summary>
    ''' Last batch number produced by the counter methods, then stamped on Supplier, PbsTrans,
    ''' InvPmt and Product rows.
    ''' </summary>
    Dim recBatchNo As Double
    Dim NSCogs As Double
    Dim PostingID, RfcNo As String
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets. When True, PbsTrans and Stktrans come from PBO.Mdb
    ''' instead of PBS.Mdb, and StkDeleteDAO queries the matching database.
    ''' </summary>
    Dim Activated999 As Boolean = False
    ''' <summary>
    ''' Engine options are applied only when DBVersion12.ini exists in the application base
    ''' directory and DBNoSettings.ini does not.
    ''' </summary>
    Sub New()
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory + "DBVersion12.ini") And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory + "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    ''' <summary>
    ''' Reads optional overrides from DBSettings.ini and passes them to DBEngine.SetOption. It has
    ''' to run before any database is opened, because the constructor is the only caller.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        'To Avoid "Disk or network error" issue import
        Try
            ' Option identifiers handed to SetOption. Only three of them are used below: implicit
            ' commit sync, maximum buffer size and maximum locks per file.
            Dim dbExclusiveAsyncDelay As Integer = 60, dbSharedAsyncDelay As Integer = 61, dbFlushTransactionTimeout As Integer = 66, dbUserCommitSync As Integer = 58, dbImplicitCommitSync As Integer = 59, dbLockRetry As Integer = 57, dbPageTimeout As Integer = 6, dbMaxLocksPerFile As Integer = 62, dbLockDelay As Integer = 63, dbRecycleLVs As Integer = 65, dbMaxBufferSize As Integer = 8
            ' Defaults that apply when DBSettings.ini is missing or does not name a key: buffer
            ' size 4096, implicit commit sync "yes", and no lock override.
            Dim configData As String, MaxBufferSize As String = "4096", MaxLocksPerFile As String = "", DbsynchrComp As String = "yes"
            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory + "DBSettings.ini") = True Then
                configData = ""
                Using configFile As New System.IO.FileStream(AppDomain.CurrentDomain.BaseDirectory + "DBSettings.ini", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Using configReader As New System.IO.StreamReader(configFile)
                        ' Only the first line of the file is read, so every setting must sit on
                        ' that one line.
                        configData = configReader.ReadLine
                        configReader.Close()
                    End Using
                End Using
                ' An empty first line leaves the defaults in place, because "" > "" is False.
                If configData > "" Then
                    Dim configDataArray() As String, i As Integer
                    i = 0
                    ' Pairs are separated by commas and split at ":", with keys matched in any
                    ' case and values trimmed. For "dbMaxBufferSize:
                    ' 8192,DBMaxLocksPerFile:20000", MaxBufferSize becomes "8192" and
                    ' MaxLocksPerFile becomes "20000". Anything after a second ":" in a pair is
                    ' dropped.
                    configDataArray = configData.Split(",")
                    For i = 0 To configDataArray.Length - 1
                        ' Pairs without a ":" are skipped rather than raising an index error.
                        If configDataArray(i).Split(":").Length >= 2 Then
                            If LCase(configDataArray(i).Split(":")(0)) = "dbmaxbuffersize" Then MaxBufferSize = Trim(configDataArray(i).Split(":")(1))
                            If LCase(configDataArray(i).Split(":")(0)) = "dbmaxlocksperfile" Then MaxLocksPerFile = Trim(configDataArray(i).Split(":")(1))
                            If LCase(configDataArray(i).Split(":")(0)) = "dbimplicitcommitsync" Then DbsynchrComp = Trim(configDataArray(i).Split(":")(1))
                        End If
                    Next
                End If
            End If
            ' Only the exact lowercase values "yes" and "no" are applied; "Yes" or "1" leaves the
            ' engine setting untouched.
            If DbsynchrComp = "yes" Or DbsynchrComp = "no" Then DBEngine.SetOption(dbImplicitCommitSync, DbsynchrComp)
            ' Val turns non-numeric text into 0, which would still be passed on; a value set to
            ' blank in the file skips the call.
            If MaxBufferSize > "" Then DBEngine.SetOption(dbMaxBufferSize, Val(MaxBufferSize))
            ' for Windows 10 64-bit SetOption is rejecting value 9500 or above with the "Not a valid Value" & "Not a valid option" error messages
            'To Avoid "Too many locks" issue import
            If Val(MaxLocksPerFile) > 9500 Then DBEngine.SetOption(dbMaxLocksPerFile, Val(MaxLocksPerFile))
        Catch ex As Exception
            ' Any failure is logged and swallowed, so construction never fails because of these
            ' options.
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one delete for dxTransaction. Errors never escape: they are logged and turned into a
    ''' Status beginning with "!".
    ''' </summary>
    Public Sub ProcessTransaction()

        Dim dxAction As String
        Dim currentDir As String
        Try
            dxAction = _dxTransaction

            ' The process-wide current directory is saved so it can be put back on both the
            ' success and the failure paths.
            currentDir = CurDir()
            ' For a location such as "D:\Data", ChDir sets that drive's directory and ChDrive then
            ' makes D: the current drive. The drive test reads character 2, so UNC paths skip
            ' ChDrive.
            If LCase(dbLocation) <> "sqlserver" Then ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If
            If dxAction > "" Then
                ' The "sqlserver" branch is empty, so for SQL Server the call only restores the
                ' directory.
                If LCase(dbLocation) = "sqlserver" Then
                Else
                    DeleteRFCDAO(dxAction)
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
            ' The drive comes back before ChDir, so the saved path is applied on its own drive.
            If Mid(currentDir, 2, 1) = ":" Then
                ChDrive(Mid(currentDir, 1, 1))
            End If
            ChDir(currentDir)
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            Status = "!" + ex.Message
            ' The restore is repeated here because an exception may skip the one above. Its own
            ' errors are ignored so the "!" status set above survives.
            Try
                If Mid(currentDir, 2, 1) = ":" Then ChDrive(Mid(currentDir, 1, 1))
                ChDir(currentDir)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Order: open recordsets, read consignment settings, begin the transaction, delete the lines
    ''' and header, advance LastPostingUID, commit, close. Any thrown error rolls back only if the
    ''' transaction was begun.
    ''' </summary>
    Private Sub DeleteRFCDAO(ByVal rfcID)
        Try
            ' Cleared first so that a failure inside OpenRecordsets, before BeginTrans, does not
            ' trigger a rollback.
            DBBeginTrans = 0
            OpenRecordsets()
            ' The field is concatenated to text and then converted to Boolean, so the stored value
            ' must read as "True" or "False".
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            ' The transaction starts only after the recordsets are open, so opening them is not
            ' part of what a rollback undoes.
            DBEngine.BeginTrans()
            DBBeginTrans = -1

            Status = "Deleting RFC..."
            ' A False result carries its reason in errorMessage. The throw sends control to the
            ' catch, which rolls back every stock, graph and delete change.
            If StkDeleteDAO(rfcID) = False Then Throw New Exception("Error- StkDeleteDAO() " + errorMessage)

            Status = "Finalising Update ..."
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & errorMessage)
            ' Worked cases with a stored LastPostingUID of 41: a PostingUID of 0 stores 42 and
            ' adopts it; 50 stores 50; 30 leaves 41. The counter never goes down.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error Updating BusInfo " + errorMessage)
            Status = "Finalising Update ..."
            ' Reset before CommitTrans, so the catch block does not call Rollback for any failure
            ' raised after this point.
            DBBeginTrans = 0
            DBEngine.CommitTrans()
            ' Closing happens after the commit, so a close failure reports an error even though
            ' the data is already saved.
            If CloseRecordsets() = False Then Throw New Exception("Error-Closing Recordsets " + errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            ' CloseRecordsets is called even when OpenRecordsets failed partway. Its own catch
            ' then closes both databases and returns False.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" + ex.Message
        End Try
    End Sub

    Private Sub UpdateGoodsInSQL()

    End Sub

    ''' <summary>
    ''' Opens both databases and every table-type recordset, sets the index that each later Seek
    ''' relies on, and positions the three settings tables on their first row.
    ''' </summary>
    Private Sub OpenRecordsets()


        Pbsdb = DBEngine.OpenDatabase(dbLocation + "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation + "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        ' BusInfo has to be open before this read, because it decides which database supplies
        ' PbsSet and GIStkSet.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = False Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            GIStkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            GIStkSet = Pbodb.OpenRecordset("Stktrans")
        End If

        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
        CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
        SGrphset = Pbsdb.OpenRecordset("SuppGrph")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")
        ' PboSet always comes from PBO.Mdb, whatever Activated999 holds.
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")

        ' Seek on a table-type recordset needs an Index. PbsSet gets none here, because
        ' PbupdateDAO and StkDeleteDAO set it themselves just before seeking.
        csgnareaset.Index = "Area"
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
        ' Settings are read from the current row, so these tables are used through their first
        ' row. An empty table makes MoveFirst throw.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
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
    ''' The first Close that throws skips the later recordset closes, still closes both databases,
    ''' and returns False with the message in errorMessage.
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
            PboSet.Close()
            csgnareaset.Close()

            GLInfoset.Close()
            GLSet.Close()
            GLTrnset.Close()
            GLGrphset.Close()
            GLTypeSet.Close()

            Pbsdb.Close()
            Pbodb.Close()

            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            ' closeDB swallows its own errors, so both database closes are tried even after a
            ' recordset close fails.
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the prefix plus an RFC number. UpdateCounter -1 stores the incremented counters; any
    ''' other value only previews the next number. QOI "R" is the only code that produces a non-zero
    ''' number.
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        Dim LastRfcSeriesNo As Double
        ' Consignment numbering needs both a non-empty CsgnList and the BusInfo CsgnInvoiceNumbers
        ' flag; otherwise the shared counters in PBSInfo and Info are used.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnList)
            If Not csgnareaset.NoMatch Then
                If UpdateCounter = -1 Then
                    EditRec(csgnareaset)

                    ' The RFC and batch counters come from that area's CsgnArea row, so each area
                    ' keeps its own series.
                    If QOI = "R" Then
                        csgnareaset.Fields("RFCNo").Value = Val(csgnareaset.Fields("RFCNo").Value & "") + 1
                        LastRfcSeriesNo = Val(csgnareaset.Fields("RFCNo").Value & "")
                    End If
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)
                Else
                    ' Preview mode reads the counters and adds one without editing, so repeated
                    ' previews return the same number.
                    If QOI = "R" Then
                        LastRfcSeriesNo = Val(csgnareaset.Fields("RfcNo").Value & "") + 1
                    End If
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                End If
            Else
                ' An unknown area gives number 0, and recBatchNo keeps whatever value it had
                ' before.
                LastRfcSeriesNo = 0
            End If
        Else
            ' With the shared counters, a stored RfcNo of 17 becomes 18 and 18 is returned;
            ' Recbatchno also moves on by one.
            If UpdateCounter = -1 Then
                If QOI = "R" Then
                    EditRec(Pbsinfoset)
                    Pbsinfoset.Fields("RfcNo").Value = Val(Pbsinfoset.Fields("RfcNo").Value & "") + 1
                    LastRfcSeriesNo = Val(Pbsinfoset.Fields("RfcNo").Value & "")
                    UpdateRec(Pbsinfoset)
                End If

                ' Unlike the RfcNo edit above, a failure here throws, and the exception reaches
                ' the caller.
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " + errorMessage)
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " + errorMessage)
            Else
                If QOI = "R" Then
                    LastRfcSeriesNo = Val(Pbsinfoset.Fields("RfcNo").Value & "") + 1
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            End If
        End If
        ' With Prefix "AB" and a number of 18, Str gives " 18", Trim removes the leading space,
        ' and the result is "AB18".
        Return Trim(Businfoset.Fields("Prefix").Value & "") + Trim(Str(LastRfcSeriesNo))
    End Function

    ''' <summary>
    ''' With Recall "E" the existing RFCNo from pbsO is reused; otherwise a new number is taken and
    ''' the counters are committed.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        Try
            Infoset.MoveFirst()
            If Trim(getO(pbsO, 1, "Recall")) = "E" Then
                RfcNo = Trim(getO(pbsO, 1, "RFCNo"))
            Else
                RfcNo = NextNumberSeriesDAO("R", -1)
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' When DelDocket is 2 it returns straight away; otherwise it commits the next batch number
    ''' through NextBatchNoSQL.
    ''' </summary>
    Private Function InfoUpdateSQL() As Boolean
        Try
            If DelDocket = 2 Then Return True
            recBatchNo = NextBatchNoSQL(-1)
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Subtracts the document total from the supplier's purchase figures, from one ageing bucket on
    ''' the bill-to account, and from the supplier's monthly graph row. Suppliers flagged NoGL, and
    ''' documents whose InvNo starts with "RFC", are left untouched.
    ''' </summary>
    Public Function SupplierUpdateDAO() As Boolean
        Try
            If Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Then Return True
            Suppset.Seek("=", SupplierCode)
            If Not Suppset.NoMatch Then
                If Suppset.Fields("NoGL").Value = False Then
                    If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " + errorMessage)
                    ' Multiplying by -1 reverses the sign, so a Total of 100 lowers both PurValMtd
                    ' and PurValYtd by 100.
                    Suppset.Fields("PurValMtd").Value = Val(Suppset.Fields("PurValMtd").Value & "") + Val(getO(pbsO, 1, "Total")) * -1
                    Suppset.Fields("PurValYtd").Value = Val(Suppset.Fields("PurValYtd").Value & "") + Val(getO(pbsO, 1, "Total")) * -1
                    Suppset.Fields("LastModified").Value = PbsDate
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " + errorMessage)

                    ' The ageing update goes to the BillTo account when one is set. Suppset stays
                    ' on that row after this point.
                    If Trim(Suppset.Fields("Billto").Value & "") > "" Then
                        Suppset.Seek("=", Suppset.Fields("Billto").Value & "")
                    Else
                        Suppset.Seek("=", SupplierCode)
                    End If
                    If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " + errorMessage)
                    Dim age As String, l, d As Long
                    ' Months are counted as year*12+month. With a posting month of 5 and a due
                    ' month of 3 in the same year, d = l - 2 and the amount goes to SixtyDays. A
                    ' due month later than the posting month stays "F".
                    d = (Year(DueDateDT) * 12) + Month(DueDateDT)
                    l = (Year(PBSDateDT) * 12) + Month(PBSDateDT)
                    age = "F"
                    If d = l Then age = "C"                 'current
                    If d = l - 1 Then age = "T"             '30  days
                    If d = l - 2 Then age = "S"             '60  days
                    If d <= l - 3 Then age = "N"            '90+ days
                    If age = "C" Then Suppset.Fields("Current").Value = Val(Suppset.Fields("Current").Value & "") + Val(getO(pbsO, 1, "Total")) * -1
                    If age = "T" Then Suppset.Fields("ThirtyDays").Value = Val(Suppset.Fields("ThirtyDays").Value & "") + Val(getO(pbsO, 1, "Total")) * -1
                    If age = "S" Then Suppset.Fields("SixtyDays").Value = Val(Suppset.Fields("SixtyDays").Value & "") + Val(getO(pbsO, 1, "Total")) * -1
                    If age = "N" Then Suppset.Fields("NinetyDays").Value = Val(Suppset.Fields("NinetyDays").Value & "") + Val(getO(pbsO, 1, "Total")) * -1
                    If age = "F" Then Suppset.Fields("Future").Value = Val(Suppset.Fields("Future").Value & "") + Val(getO(pbsO, 1, "Total")) * -1
                    ' Future amounts are kept out of Total, so Total is the sum of the four
                    ' buckets from current to ninety-plus days.
                    If age <> "F" Then Suppset.Fields("Total").Value = Val(Suppset.Fields("Total").Value & "") + Val(getO(pbsO, 1, "Total")) * -1
                    Suppset.Fields("LastModified").Value = PbsDate
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " + errorMessage)


                    ' The due date is parsed from text by position: characters 7-10 give the year
                    ' and 4-5 the month, so DueDate must be laid out as dd/mm/yyyy.
                    Yr = Val(Mid(getO(pbsO, 1, "DueDate"), 7, 4))
                    Mth = Val(Mid(getO(pbsO, 1, "DueDate"), 4, 2))
                    ' The graph row is keyed by the supplier itself, not the bill-to account, and
                    ' is created with zero amounts when missing.
                    SGrphset.Seek("=", SupplierCode, Yr, Mth)
                    If Not SGrphset.NoMatch Then
                        If EditRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " + errorMessage)
                    Else
                        If AddNewRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " + errorMessage)
                        SGrphset.Fields("SuppCode").Value = SupplierCode
                        SGrphset.Fields("Year").Value = Yr
                        SGrphset.Fields("Month").Value = Mth
                    End If
                    SGrphset.Fields("PurchVal").Value = Val(SGrphset.Fields("PurchVal").Value & "") + Val(getO(pbsO, 1, "Total")) * -1
                    If UpdateRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " + errorMessage)
                End If
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    Function SuppUpdateSQL() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Writes the PbsTrans header for the document, either as a new row or by editing the row that
    ''' UID names when Recall is "E". For non-RFC invoices it also adds an InvPmt row. Amounts are
    ''' stored with their sign reversed.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean
        Try
            Suppset.Seek("=", SupplierCode)
            If Suppset.NoMatch Then Throw New Exception("Error PbsUpdate Supplier: " + SupplierCode + " not Found")
            ' Editing needs a positive UID. An unknown UID throws, so a missing original row is
            ' never silently replaced by a new one.
            If Recall = "E" And Val(getO(pbsO, 1, "UID")) > 0 Then
                PbsSet.Index = "UID"
                PbsSet.Seek("=", Trim(getO(pbsO, 1, "UID")))
                If Not PbsSet.NoMatch Then
                    If EditRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " + errorMessage)
                Else
                    Throw New Exception("Error PbsUpdate - with UID " + Trim(getO(pbsO, 1, "UID")) + " not found...")
                End If
            Else
                If AddNewRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " + errorMessage)
            End If

            '------------ Update Header to PbsTrans File from Info file record ----------
            PbsSet.Fields("SuppCode").Value = SupplierCode
            ' Text values are cut to the column's Size, so long names are shortened instead of
            ' failing the update. Blank inputs keep the row's existing value.
            If Trim(getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Mid(Trim(getO(pbsO, 1, "BillTo")), 1, PbsSet.Fields("BillTo").Size)
            If Trim(getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Mid(Trim(getO(pbsO, 1, "Name")), 1, PbsSet.Fields("Name").Size)
            If Trim(getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Mid(Trim(getO(pbsO, 1, "Address1")), 1, PbsSet.Fields("Address1").Size)
            If Trim(getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Mid(Trim(getO(pbsO, 1, "Address2")), 1, PbsSet.Fields("Address2").Size)
            If Trim(getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Mid(Trim(getO(pbsO, 1, "Address3")), 1, PbsSet.Fields("Address3").Size)
            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Mid(Trim(getO(pbsO, 1, "OrderNo")), 1, PbsSet.Fields("OrderNo").Size)
            If Trim(getO(pbsO, 1, "InvNo")) > "" Then PbsSet.Fields("InvNo").Value = Mid(Trim(getO(pbsO, 1, "InvNo")), 1, PbsSet.Fields("InvNo").Size)
            If Trim(getO(pbsO, 1, "EnterBy")) > "" Then PbsSet.Fields("EnterBy").Value = Mid(Trim(getO(pbsO, 1, "EnterBy")), 1, PbsSet.Fields("EnterBy").Size)
            If Trim(getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Mid(Trim(getO(pbsO, 1, "GLCode")), 1, PbsSet.Fields("GLCode").Size)
            If Trim(getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            If Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Then
                PbsSet.Fields("Suspended").Value = True
            Else
                PbsSet.Fields("Suspended").Value = False
            End If
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            ' The ID is "GIR" followed by RfcNo. It is also copied into PostingID and
            ' TransactionID for the caller.
            PbsSet.Fields("ID").Value = "GIR" + Trim(Str(RfcNo))
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("Trntype").Value = "GI"
            ' Every amount is negated, so a SubTotal of 80 is stored as -80.
            PbsSet.Fields("SubTotal").Value = Val(getO(pbsO, 1, "SubTotal")) * -1
            PbsSet.Fields("NSCOGS").Value = NSCogs
            PbsSet.Fields("Freight").Value = Val(getO(pbsO, 1, "Freight")) * -1
            PbsSet.Fields("SalesTax").Value = Val(getO(pbsO, 1, "SalesTax")) * -1
            PbsSet.Fields("GST").Value = Val(getO(pbsO, 1, "SalesTax")) * -1
            PbsSet.Fields("Total").Value = Val(getO(pbsO, 1, "Total")) * -1

            PbsSet.Fields("NoGL").Value = False          'default set NoGLtrn field to false
            PbsSet.Fields("filestatus").Value = "Y"

            ' For NoGL suppliers the whole amount is recorded as paid, with nothing left unpaid.
            If Suppset.Fields("NoGL").Value = False Then
                PbsSet.Fields("Unpaid").Value = Val(getO(pbsO, 1, "Total")) * -1
                PbsSet.Fields("Paid").Value = 0
            Else
                PbsSet.Fields("Unpaid").Value = 0
                PbsSet.Fields("Paid").Value = Val(getO(pbsO, 1, "Total")) * -1
                PbsSet.Fields("NoGL").Value = True 'just for SQL GLtrn Purpose only
            End If
            ' GLStatus is set only when Info has GLYN on and the supplier is not NoGL.
            If Infoset.Fields("GLYN").Value = True And Suppset.Fields("NoGL").Value = False Then

                PbsSet.Fields("GLStatus").Value = "PBS"
                PbsSet.Fields("filestatus").Value = "Y"
            End If
            PbsSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            '-------------- Suppliers Details to be included here ------
            PbsSet.Fields("Pbstime").Value = Now
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then PbsSet.Fields("DelAd1").Value = Mid(Suppset.Fields("Phone").Value & "", 1, PbsSet.Fields("DelAd1").Size)
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then PbsSet.Fields("DelAd2").Value = Mid(Suppset.Fields("Fax").Value & "", 1, PbsSet.Fields("DelAd2").Size)
            If Trim(Suppset.Fields("Account").Value & "") > "" Then PbsSet.Fields("DelAd3").Value = Mid(Suppset.Fields("Account").Value & "", 1, PbsSet.Fields("DelAd3").Size)
            PbsSet.Fields("BatchNo").Value = recBatchNo
            If Trim(getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Mid(getO(pbsO, 1, "GLCode"), 1, PbsSet.Fields("GLCode").Size)
            If Trim(PBSUser) > "" Then PbsSet.Fields("UserID").Value = Mid((PBSUser), 1, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("DontPost").Value = False
            If Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Then
                PbsSet.Fields("Suspended").Value = True
            Else
                PbsSet.Fields("Suspended").Value = False
            End If
            PbsSet.Fields("EnteredFrom").Value = "GI"
            If getO(pbsO, 1, "Reference") > "" Then PbsSet.Fields("Reference").Value = getO(pbsO, 1, "Reference")
            ' With consignment on, Area takes the row's CsgnList and Arrival the warehouse.
            ' Without it, Area takes the warehouse code.
            If CsgnYN = True Then
                If CsgnList > "" Then PbsSet.Fields("Area").Value = CsgnList
                If CsgnWH > "" Then PbsSet.Fields("Arrival").Value = CsgnWH
            Else
                If CsgnWH > "" Then PbsSet.Fields("Area").Value = CsgnWH
            End If

            PbsSet.Fields("GLUpdateStock").Value = True

            If UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " + errorMessage)
            ' InvNo values starting with "RFC" get no InvPmt row. The Reference is "GI" plus the
            ' supplier code, "-" and InvNo, cut to the column size.
            If Not Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Then
                If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " + errorMessage)
                InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("ApplyDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                If Trim(getO(pbsO, 1, "BillTo")) > "" Then
                    InvPmtSet.Fields("CustSupp").Value = getO(pbsO, 1, "BillTo")
                End If
                If Trim(getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Reference").Value = Mid("GI" + SupplierCode + "-" + Trim(getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Reference").Size)
                InvPmtSet.Fields("Amount").Value = Val(getO(pbsO, 1, "Total")) * -1
                If Trim(getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Invno").Value = Mid(Trim(getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Invno").Size)
                InvPmtSet.Fields("GST").Value = Val(getO(pbsO, 1, "SalesTax")) * -1
                InvPmtSet.Fields("Batch").Value = recBatchNo
                '-------------------------------------before last save new record to InvPmtSet Table 
                If Trim(getO(pbsO, 1, "GLCode")) > "" Then InvPmtSet.Fields("GLCode").Value = getO(pbsO, 1, "GLCode")
                If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " + errorMessage)
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function PbsupdateSQL() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Adds supplied and nett to the product's purchase totals and, when consignment is on, to its
    ''' area row; the monthly graphs follow. It has no Try, so errors reach the caller. A part that
    ''' is not found changes nothing and still returns True.
    ''' </summary>
    Private Function updateProduct(ByVal Part As String, ByVal supplied As Double, ByVal nett As Double, ByVal adjuststock As Boolean) As Boolean
        Prodset.Seek("=", Part)
        If Not Prodset.NoMatch Then
            If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " + errorMessage)

            ' With adjuststock False the stock quantity stays as it was, but InstkVal is still
            ' recomputed as quantity times AveCost.
            If adjuststock Then Prodset.Fields("InstkQty").Value = Val(Prodset.Fields("InstkQty").Value & "") + supplied
            Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
            Prodset.Fields("PurQtyMtd").Value = Val(Prodset.Fields("PurQtyMtd").Value & "") + supplied
            Prodset.Fields("PurQtyYtd").Value = Val(Prodset.Fields("PurQtyYtd").Value & "") + supplied
            Prodset.Fields("PurValMtd").Value = Val(Prodset.Fields("PurValMtd").Value & "") + nett
            Prodset.Fields("PurValYtd").Value = Val(Prodset.Fields("PurValYtd").Value & "") + nett

            ' CsgnList has to hold the area before this call; StkDeleteDAO sets it from each row's
            ' FromArea.
            If CsgnYN Then
                CsgnSet.Seek("=", Part, CsgnList)
                If Not CsgnSet.NoMatch Then
                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
                Else
                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
                    CsgnSet.Fields("Part").Value = Part
                    CsgnSet.Fields("Area").Value = CsgnList
                End If
                CsgnSet.Fields("PurQtyMtd").Value = Val(CsgnSet.Fields("PurQtyMtd").Value & "") + supplied
                CsgnSet.Fields("PurQtyYtd").Value = Val(CsgnSet.Fields("PurQtyYtd").Value & "") + supplied
                CsgnSet.Fields("PurValMtd").Value = Val(CsgnSet.Fields("PurValMtd").Value & "") + nett
                CsgnSet.Fields("PurValYtd").Value = Val(CsgnSet.Fields("PurValYtd").Value & "") + nett
                If adjuststock Then CsgnSet.Fields("InstkQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") + supplied
                CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")  'or Average Cost
                ' Location sync puts "TBA" in a blank location first, so updateLcnDAO, which
                ' ignores blank locations, still records the movement.
                If Businfoset.Fields("SyncLocationQty").Value = True Then
                    If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                    ' The main warehouse uses the product's own location; any other area uses the
                    ' location stored on its ProdCsgn row.
                    If CsgnList = CsgnWH Then
                        If updateLcnDAO(Part, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), supplied) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
                    Else
                        If updateLcnDAO(Part, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), supplied) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
                    End If
                End If
                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
                ' The area row is saved first, so the sum from getInStkQtyDAO includes the new
                ' quantity. That sum replaces the per-product adjustment made above and moves
                ' CsgnSet's cursor.
                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)
            Else
                If Businfoset.Fields("SyncLocationQty").Value = True Then
                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                    If updateLcnDAO(Part, "", Trim(Prodset.Fields("Location").Value & ""), supplied) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
                End If
            End If

            ' The value is recomputed after the quantity may have been replaced by the area total.
            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")  'or Average Cost

            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
            Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            Prodset.Fields("BatchNo").Value = recBatchNo
            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " + errorMessage)

            ' Graph rows are keyed by the year and month of DueDateDT, which the caller sets for
            ' each row before calling.
            Mth = Month(DueDateDT)
            Yr = Year(DueDateDT)
            PGrphSet.Seek("=", Part, Yr, Mth)
            If Not PGrphSet.NoMatch Then
                If EditRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
            Else
                If AddNewRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
                PGrphSet.Fields("Part").Value = Part
                PGrphSet.Fields("Year").Value = Yr
                PGrphSet.Fields("Month").Value = Mth
            End If
            Qrec(PGrphSet, "PurchQty", "", supplied)
            Qrec(PGrphSet, "PurchVal", "", nett)
            If UpdateRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
            ' The per-area graph row uses the same Yr and Mth, created with a zero start when
            ' missing.
            If CsgnYN Then
                ' Graph recording
                CsgnGrphSet.Seek("=", Part, CsgnList, Yr, Mth)
                If Not CsgnGrphSet.NoMatch Then
                    If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
                Else
                    If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
                    CsgnGrphSet.Fields("Part").Value = Part
                    CsgnGrphSet.Fields("Area").Value = CsgnList
                    CsgnGrphSet.Fields("Year").Value = Yr
                    CsgnGrphSet.Fields("Month").Value = Mth
                End If
                Qrec(CsgnGrphSet, "PurchQty", "", supplied)
                Qrec(CsgnGrphSet, "PurchVal", "", nett)
                If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Removes every Stktrans line with the given ID and undoes each line's effect on its product,
    ''' its area and the goods-in line it points to. Then it deletes the PbsTrans header with that
    ''' ID. The caller owns the transaction that makes this all or nothing.
    ''' </summary>
    Private Function StkDeleteDAO(ByVal rfcID As String) As Boolean
        Try
            Dim Supp As Single, Part As String, Price As Double, rs, rsD As DAO.Recordset, cmd As String, cmdD As String
            Dim adjuststock As Boolean
            ' Quotes are doubled, so an ID such as O'Brien stays inside the SQL string literal.
            If Activated999 = True Then
                cmd = "Select * from PBO.Stktrans where ID =  '" & Replace(rfcID, "'", "''") & "'"
            Else
                cmd = "Select * from PBS.Stktrans where ID =  '" & Replace(rfcID, "'", "''") & "'"
            End If
            cmd = setDBOpenString(cmd, dbLocation)
            rs = Pbsdb.OpenRecordset(cmd)
            ' MoveLast fetches every row before MoveFirst starts the walk from the top.
            If rs.RecordCount > 0 Then
                rs.MoveLast(0)
                rs.MoveFirst()
                Do Until rs.EOF
                    Part = Trim(rs.Fields("Part").Value & "")
                    Prodset.Seek("=", Part)
                    ' CsgnList and DueDateDT are class fields that updateProduct reads, so they
                    ' must be set from this row's FromArea and DueDate before that call.
                    CsgnList = Trim(rs.Fields("FromArea").Value & "")
                    DueDateDT = rs.Fields("DueDate").Value
                    If Not Prodset.NoMatch Then
                        Supp = Val(rs.Fields("Supp").Value & "")
                        ' Nett value is the row's quantity times its price. The stored Supp is
                        ' negative, so both are negated to undo the return: Supp -3 and Price 10
                        ' give supplied 3 and nett 30.
                        Price = Val(rs.Fields("Supp").Value & "") * Val(rs.Fields("Price").Value & "")
                        adjuststock = True
                        If Trim((rs.Fields("OrderNo").Value & "")) = "RFC*" Then
                            adjuststock = False
                        End If
                        ' Lines whose OrderNo matches the "RFC*" text go through with adjuststock
                        ' False, so their value and totals change but their stock quantity does
                        ' not.
                        updateProduct(Part, -Supp, -Price, adjuststock)
                        ' For a line with a packing slip, the returned quantity comes off RfcQty
                        ' on the goods-in line it was returned against (ID = PackSlip, same Part).
                        ' Any further matches are left unchanged.
                        If Trim(rs.Fields("PackSlip").Value & "") > "" Then
                            If Activated999 = True Then
                                cmdD = "Select * from PBO.Stktrans where ID = '" & Replace(Trim(rs.Fields("PackSlip").Value & ""), "'", "''") & "' and Part = '" & Replace(Trim(rs.Fields("Part").Value & ""), "'", "''") & "'"
                            Else
                                cmdD = "Select * from PBS.Stktrans where ID = '" & Replace(Trim(rs.Fields("PackSlip").Value & ""), "'", "''") & "' and Part = '" & Replace(Trim(rs.Fields("Part").Value & ""), "'", "''") & "'"
                            End If
                            cmdD = setDBOpenString(cmdD, dbLocation)
                            rsD = Pbsdb.OpenRecordset(cmdD)
                            ' Only the first matching goods-in line gets the adjustment.
                            If rsD.RecordCount > 0 Then
                                rsD.MoveLast(0)
                                rsD.MoveFirst()
                                If EditRec(rsD) = False Then Throw New Exception("Error StkDelete " + errorMessage)
                                rsD.Fields("RfcQty").Value = Val(rsD.Fields("rfcQty").Value & "") + Val(rs.Fields("Supp").Value & "")
                                If UpdateRec(rsD) = False Then Throw New Exception("Error StkDelete " + errorMessage)
                            End If
                            rsD.Close()
                        End If
                    End If
                    ' The line is deleted even when its part was not found, so no stock is
                    ' restored for an unknown part.
                    If DeleteRec(rs) = False Then Throw New Exception("Error StkDelete " + errorMessage)

                    rs.MoveNext()
                Loop
            End If
            rs.Close()


            ' PbsSet's index may have been set elsewhere, so it is switched to ID before this
            ' Seek. A missing header is not treated as an error.
            PbsSet.Index = "ID"
            PbsSet.Seek("=", rfcID)
            If Not PbsSet.NoMatch AndAlso DeleteRec(PbsSet) = False Then Throw New Exception("Error StkDelete " + errorMessage)
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function StkUpdateSQL() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returns the next batch number and leaves it in recBatchNo. UpdateCounter -1 also stores it:
    ''' a stored Recbatchno of 120 gives 121 and saves 121.
    ''' </summary>
    Public Function NextBatchNoDAO(ByVal UpdateCounter As Integer) As Long
        ' Consignment batches follow CsgnGI, not CsgnList, and need the CsgnInvoiceNumbers flag.
        If CsgnGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnGI)
            If Not csgnareaset.NoMatch Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    EditRec(csgnareaset)
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)
                End If

            Else
                ' An area missing from CsgnArea gives batch 0 and stores nothing.
                recBatchNo = 0
            End If
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " + errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " + errorMessage)
            End If
        End If
        Return recBatchNo
    End Function
    ''' <summary>
    ''' The batch counter is moved on in the database at once and then read back; writeD only
    ''' queues the LastPostingUID increment in w, which runs later, when that text is executed.
    ''' </summary>
    Public Function NextBatchNoSQL(ByVal UpdateCounter As Integer) As Long
        ' BusinfoDS must already hold at least one row, because Rows(0) is read without a check.
        If CsgnGI > "" And BusinfoDS.Tables(0).Rows(0).Item("CsgnInvoiceNumbers") = True Then
            Dim ds As New DataSet
            ' The CsgnArea row is first checked to exist, so the Rows(0) reads below always find a
            ' row.
            If getD("Select * from CsgnArea where Area = '" + Replace(CsgnGI, "'", "''") + "'", dbLocation, "").Tables(0).Rows.Count > 0 Then
                If UpdateCounter = -1 Then
                    UpdateD("Update CsgnArea set BatchNo=BatchNo + 1 where Area = '" + Replace(CsgnGI, "'", "''") + "'", dbLocation, "")
                    recBatchNo = Val(getD("Select BatchNo from CsgnArea where Area = '" + Replace(CsgnGI, "'", "''") + "'", dbLocation, "").Tables(0).Rows(0).Item("BatchNo"))
                Else
                    recBatchNo = Val(getD("Select BatchNo from CsgnArea where Area = '" + Replace(CsgnGI, "'", "''") + "'", dbLocation, "").Tables(0).Rows(0).Item("BatchNo")) + 1
                End If
            Else
                recBatchNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                UpdateD("Update Info set RecBatchNo=RecBatchNo + 1", dbLocation, "")
                writeD("Update BusInfo set LastPostingUID=LastPostingUID + 1")
                recBatchNo = Val(getD("Select RecBatchNo from Info", dbLocation, "").Tables(0).Rows(0).Item("RecBatchNo"))
            Else
                recBatchNo = Val(getD("Select RecBatchNo from Info", dbLocation, "").Tables(0).Rows(0).Item("RecBatchNo")) + 1
            End If
        End If
        Return recBatchNo
    End Function
    ''' <summary>
    ''' Returns stock on hand for a part. Without consignment it is the product's InStkQty; with
    ''' "ALL" it is the sum over eligible areas; with one area it is that area's quantity; an empty
    ''' Area gives 0. Prodset or CsgnSet is left on a different row.
    ''' </summary>
    Public Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        Dim qty As Single = 0
        If Not CsgnYN Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then qty = Val(Prodset.Fields("InStkQty").Value & "")
            Return qty
        End If

        If UCase(Area) = "ALL" Then
            ' Seeking from (part, Null) with ">=" lands on the first area row of the part; the
            ' loop stops at the first row of another part or at the end.
            CsgnSet.Seek(">=", CGPart, DBNull.Value)
            If Not CsgnSet.NoMatch Then
                While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                    ' Areas whose code contains "#", areas missing from CsgnArea and areas flagged
                    ' Exclude are left out. For area A with 5 units, B#2 with 3 and an excluded C
                    ' with 4, the result is 5.
                    If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                        csgnareaset.Seek("=", CsgnSet.Fields("Area").Value)
                        If Not csgnareaset.NoMatch Then
                            If csgnareaset.Fields("Exclude").Value = False Then qty = qty + Val(CsgnSet.Fields("InStkQty").Value & "")
                        End If
                    End If
                    CsgnSet.MoveNext()
                    If CsgnSet.EOF Then Exit While
                End While
            End If
        ElseIf Area > "" Then
            ' A part that has no row for this area gives 0.
            CsgnSet.Seek("=", CGPart, Area)
            If Not CsgnSet.NoMatch Then
                qty = Val(CsgnSet.Fields("InStkQty").Value & "")
            End If
        End If
        Return qty
    End Function
    ''' <summary>
    ''' Adds qty, which may be negative, to the ProdLcn row for part, area and location, creating
    ''' that row when it is missing. A blank location changes nothing and returns True.
    ''' </summary>
    Public Function updateLcnDAO(ByVal Part As String, ByVal Area As String, ByVal lcn As String, ByVal qty As Single) As Boolean
        Try
            If Trim(lcn) = "" Then
                Return True
            End If
            Dim lcnSet As DAO.Recordset
            lcnSet = Pbsdb.OpenRecordset("ProdLcn")
            lcnSet.Index = "Part"
            ' The Part index is searched with three key values (part, area, location), so the same
            ' part keeps a separate quantity per area and location.
            lcnSet.Seek("=", Part, Area, lcn)
            If Not lcnSet.NoMatch Then
                EditRec(lcnSet)
            Else
                AddNewRec(lcnSet)
                lcnSet.Fields("Part").Value = Part
                lcnSet.Fields("CsgnArea").Value = Area
                lcnSet.Fields("Location").Value = lcn
            End If
            ' A new row starts from a blank InStkQty, which Val reads as 0, so its quantity
            ' becomes qty.
            lcnSet.Fields("InStkQty").Value = Val(lcnSet.Fields("InStkQty").Value & "") + qty
            lcnSet.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            If UpdateRec(lcnSet) = False Then Throw New Exception("Error StkUpdate " + errorMessage)
            lcnSet.Close()

            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds the statement to w instead of running it, so it runs only when that text is executed
    ''' later.
    ''' </summary>
    Private Function writeD(ByVal sql As String) As Boolean
        Try
            ' An update or delete without "where" is refused unless its text contains "info"
            ' somewhere. "Update BusInfo set LastPostingUID=LastPostingUID + 1" is therefore
            ' accepted.
            If ((InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0) Then
                Throw New Exception("Where statement missing in Update Command ...")
            End If
            w.WriteLine(sql + ";")
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + MethodInfo.GetCurrentMethod().Name, ex.Message)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Retries Update when it throws, for example when another user holds a lock. Tries at counts 0
    ''' to 3 wait and call DBEngine.Idle; the try at count 4 gives up, so there are five tries in
    ''' all. errorMessage is cleared at the start, so it stays "" on success.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As DAO.Recordset)
        Dim NoAttempts As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Update()        'Check Out if another user has rohibited Endcolumn when adding record
                Return True
            Catch ex As Exception
                If NoAttempts > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            NoAttempts += 1
        Loop
    End Function
    ''' <summary>
    ''' Uses the same five-try retry and errorMessage rule as UpdateRec, here around AddNew.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As DAO.Recordset)
        Dim NoAttempts As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.AddNew()        'Check Out if another user has rohibited Endcolumn when adding record
                Return True
            Catch ex As Exception
                If NoAttempts > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            NoAttempts += 1
        Loop
    End Function
    ''' <summary>
    ''' Uses the same retry rule around Edit; callers must check the result before writing fields.
    ''' </summary>
    Private Function EditRec(ByRef tbl As DAO.Recordset)
        Dim NoAttempts As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Edit()        'Check Out if another user has rohibited Endcolumn when adding record
                Return True
            Catch ex As Exception
                If NoAttempts > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            NoAttempts += 1
        Loop
    End Function
    ''' <summary>
    ''' Uses the same retry rule around Delete, which removes the row the recordset is currently on.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As DAO.Recordset)
        Dim NoAttempts As Integer = 0

        errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If NoAttempts > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            NoAttempts += 1
        Loop
    End Function
    ''' <summary>
    ''' Sleeps through wait(1), then spins until the rounded seconds-of-day value changes. That adds
    ''' up to about one more second, so each pause lasts roughly one to two seconds.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim s1 As Integer
        s1 = Now.TimeOfDay.TotalSeconds
        Do While s1 = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub
    ''' <summary>
    ''' The loop runs seconds*10+1 times, so wait(1) sleeps 11 times 100 ms, about 1.1 seconds.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        Dim SecTot As Integer = 0

        For SecTot = 0 To seconds * 10
            Threading.Thread.Sleep(100)
        Next SecTot
    End Sub
    ''' <summary>
    ''' Close errors are ignored and the result is always True, so callers can use it on recordsets
    ''' that may already be closed.
    ''' </summary>
    Private Function closeRS(ByVal rs As DAO.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Like closeRS, it ignores any error and always returns True; CloseRecordsets relies on this
    ''' after a failure.
    ''' </summary>
    Private Function closeDB(ByVal db As DAO.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Text columns get the trimmed value cut to the column size, and blank text becomes Null. Left
    ''' runs before Trim, so for size 5 the text "  abcdefg" becomes "  abc" and then "abc". Other
    ''' column types get the text unchanged.
    ''' </summary>
    Private Sub Qtrn(ByRef tbl As DAO.Recordset, ByVal fld As String, ByVal Tvalue As String)
        If tbl.Fields(fld).Type = DAO.DataTypeEnum.dbText Then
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
    ''' Adds qty to the column, with a Null value read as 0, so a new graph row starts from zero.
    ''' </summary>
    Private Sub Qrec(ByVal tbl As DAO.Recordset, ByVal fld As String, ByVal SrchFor As String, ByVal qty As Double)
        tbl.Fields(fld).Value = Val(tbl.Fields(fld).Value & "") + qty
    End Sub
End Class
