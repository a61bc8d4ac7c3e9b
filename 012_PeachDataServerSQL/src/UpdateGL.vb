' Applies general-ledger transactions to an Access database through DAO, working from a delimited
' transaction string. The caller sets dbLocation, dxTransaction and transactionType, then calls
' ProcessTransaction. ProcessTransaction moves the working directory to the database folder, turns
' escape pairs into the PBS separators, and keeps the first table's rows in stkO. It then hands
' off to UpdateGLTransaction, which opens the recordsets, reads the ledger date, runs the
' payments, receipts or journals update for the type code, and closes the recordsets. Progress and
' errors go out through Status, whose error texts start with "!"; GLPost follows the same "!"
' convention around GLPostTrn.
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Partial Friend Class UpdateGL
    'Status event
    Public Event StatusChanged As StatusChangedEventHandler

    'Purchase ops
    Private pbsO() As String
    ''' <summary>
    ''' Row strings of the first table in the transaction block, filled by ProcessTransaction before
    ''' UpdateGLTransaction runs.
    ''' </summary>
    Private stkO() As String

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

    Private _TransactionType As String
    Public Property transactionType() As String
        Get
            Return _TransactionType
        End Get
        Set(ByVal value As String)
            _TransactionType = value
        End Set
    End Property

    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event is raised only when the text changes, and before the field is stored, so a
            ' handler that reads Status still sees the previous text. Setting the same message
            ' twice raises the event once.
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

    Dim strSQL As String = ""
    Dim DBBeginTrans As Boolean
    Dim Activated999 As Boolean

    ''' <summary>
    ''' One engine per instance; the constructor may apply option overrides to it before any other
    ''' member runs.
    ''' </summary>
    Dim DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    Dim Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Dim Pbodb As Microsoft.Office.Interop.Access.Dao.Database

    Dim Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CustSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim SuppSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim PbsSet As Microsoft.Office.Interop.Access.Dao.Recordset

    Dim GLInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLTrnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLTypeSet As Microsoft.Office.Interop.Access.Dao.Recordset

    Dim GLCTRLInfoSet As Microsoft.Office.Interop.Access.Dao.Recordset

    Dim GLDivision As String = ""
    Dim ExchangeRate As Single = 1.0

    Dim cnt As Integer = 0
    ''' <summary>
    ''' Read from PBS.dbPwd when the instance is created.
    ''' </summary>
    Dim dbPwd As String = PBS.dbPwd
    Dim GLUpdateStock As Boolean
    Dim lastDate As String = ""
    Dim GLBatchNo As Double
    Dim PBSDateDT As Date
    Dim pmtMethod As String = ""
    Dim pmtType As Integer = 0
    Dim GSTRate As Single = 0
    Dim GST As Double = 0

    Dim w As System.IO.StringWriter

    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim sqlInsertFields As String = ""
    Dim UpdatedRecords As Integer
    Dim recordsetsOpened As Boolean = False

    ''' <summary>
    ''' The overrides are applied only when DBVersion12.ini exists in the application base
    ''' directory; the file's contents are not read.
    ''' </summary>
    Sub New()
        'Check to force the DB (Access dbase) drivers to write data directly to Disk and not Buffer in memory
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then SetACERegistryOverrideOptions()
    End Sub

    ''' <summary>
    ''' Each option number is paired below with its _Custom value in a call to DBEngine.SetOption.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Dim VbDBEngExclusiveAsyncDelay = 60
        Dim VbDBEngExclusiveAsyncDelay_Default = 0
        Dim VbDBEngExclusiveAsyncDelay_Custom = 2000
        Dim VbDBEngSharedAsyncDelay = 61
        Dim VbDBEngSharedAsyncDelay_Default = 0
        Dim VbDBEngSharedAsyncDelay_Custom = 0
        Dim VbDBEngFlushTransactionTimeout = 66
        Dim VbDBEngFlushTransactionTimeout_Default = 100
        Dim VbDBEngFlushTransactionTimeout_Custom = 500
        Dim VbDBEngUserCommitSync = 58
        Dim VbDBEngUserCommitSync_Default = "no"
        Dim VbDBEngUserCommitSync_Custom = "yes"
        Dim VbDBEngImplicitCommitSync = 59
        Dim VbDBEngImplicitCommitSync_Default = "no"
        Dim VbDBEngImplicitCommitSync_Custom = "yes"
        Dim VbDBEngLockRetry = 57
        Dim VbDBEngLockRetry_Default = 20
        Dim VbDBEngLockRetry_Custom = 20
        Dim VbDBEngPageTimeout = 6
        Dim VbDBEngPageTimeout_Default = 20
        Dim VbDBEngPageTimeout_Custom = 5000
        Dim VbDBEngMaxLocksPerFile = 62
        Dim VbDBEngMaxLocksPerFile_Default = 1500
        Dim VbDBEngMaxLocksPerFile_Custom = 9500
        Dim VbDBEngLockDelay = 63
        Dim VbDBEngLockDelay_Default = 100
        Dim VbDBEngLockDelay_Custom = 100
        Dim VbDBEngRecycleLVs = 65
        Dim VbDBEngRecycleLVs_Default = 100
        Dim VbDBEngRecycleLVs_Custom = 0
        Dim VbDBEngMaxBufferSize = 8
        Dim VbDBEngMaxBufferSize_Default = 2048
        Dim VbDBEngMaxBufferSize_Custom = 16384

        DBEngine.SetOption(VbDBEngExclusiveAsyncDelay, VbDBEngExclusiveAsyncDelay_Custom)
        DBEngine.SetOption(VbDBEngSharedAsyncDelay, VbDBEngSharedAsyncDelay_Custom)
        DBEngine.SetOption(VbDBEngFlushTransactionTimeout, VbDBEngFlushTransactionTimeout_Custom)
        DBEngine.SetOption(VbDBEngUserCommitSync, VbDBEngUserCommitSync_Custom)
        DBEngine.SetOption(VbDBEngImplicitCommitSync, VbDBEngImplicitCommitSync_Custom)
        DBEngine.SetOption(VbDBEngLockRetry, VbDBEngLockRetry_Custom)
        DBEngine.SetOption(VbDBEngPageTimeout, VbDBEngPageTimeout_Custom)
        DBEngine.SetOption(VbDBEngMaxLocksPerFile, VbDBEngMaxLocksPerFile_Custom)
        DBEngine.SetOption(VbDBEngLockDelay, VbDBEngLockDelay_Custom)
        DBEngine.SetOption(VbDBEngRecycleLVs, VbDBEngRecycleLVs_Custom)
        DBEngine.SetOption(VbDBEngMaxBufferSize, VbDBEngMaxBufferSize_Custom)
    End Sub

    Public Sub ProcessTransaction()
        Try
            Dim trnLines As String = _dxTransaction

            ' Sets Australian formats for culture-sensitive conversions on this thread; the
            ' setting stays on the thread after the method returns.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-AU")
            Dim sTables() As String

            'Save the current Dir
            Dim ThisDir = CurDir()
            ' ChDir comes first and ChDrive then makes that drive current, so relative paths
            ' resolve inside the database folder. For "D:\Data", Mid gives ":" and the drive
            ' switches to D; for "\\srv\share", position 2 is "\", so no drive change is made.
            ChDir(dbLocation)
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1)) 'If the dblocation includes a Drive letter...change to UNC - test
            ' Any non-empty string passes; Nothing counts as empty in this comparison and takes
            ' the Else branch.
            If trnLines > "" Then
                ' "^" becomes "&", then the two-character escapes become the PBS separators. For
                ' example, "A~_B~|C~_D" becomes two rows of two columns each.
                trnLines = trnLines.Replace("^", "&")
                trnLines = trnLines.Replace("~~", PBS.splitTables)
                trnLines = trnLines.Replace("~_", PBS.splitColumns)
                trnLines = trnLines.Replace("~|", PBS.splitRows)

                ' Only sTables(0) is used here; its rows go into stkO for the GL update.
                sTables = trnLines.Split(PBS.splitTables) 'Split the transaction block into Tables
                stkO = sTables(0).Split(PBS.splitRows)
                If PBS.isSQLConnection(dbLocation, "") Then
                    UpdateGLTransaction()
                Else
                    UpdateGLTransaction()
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If

            'Reset current directory
            If Mid(ThisDir, 2, 1) = ":" Then ChDrive(Mid(ThisDir, 1, 1)) 'If the saved directory includes a Drive letter...change back to it
            ' Restores the drive and directory saved in ThisDir, checking for a drive letter as
            ' was done for dbLocation.
            ChDir(ThisDir)

        Catch ex As Exception
            ' Failures are logged with the class and method name and reported through Status with
            ' a "!" prefix; they are not rethrown to the caller.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
        End Try

    End Sub

    Private Sub UpdateGLTransaction()
        ' rsOpen tells the Catch whether it must close the recordsets. It is cleared before the
        ' normal close, so a failing close is not attempted a second time in the Catch.
        Dim rsOpen As Boolean = False

        Try
            If Not OpenRecordsets(dbLocation, False) Then Throw New Exception("Error-Closing Recordsets " & errorMessage)
            rsOpen = True
            ' The ledger date comes from the current GLInfoSet record and must be read after
            ' OpenRecordsets succeeds.
            PBSDateDT = GLInfoSet.Fields("GLDate").Value
            ' Each type code is tested separately. A code other than GLP, GLR or GLJ runs no
            ' update but still closes the recordsets and reports "Completed...". Each updater
            ' returns False on failure, and its errorMessage goes into the thrown exception.
            If _TransactionType = "GLP" Then
                Status = "Updating GL Payments..."
                If Not UpdateGLPayments(1, "") Then Throw New Exception("Error-GL Payments " & errorMessage)
            End If

            If _TransactionType = "GLR" Then
                Status = "Updating GL Receipts..."
                If Not UpdateGLReceipts(1, "") Then Throw New Exception("Error-GL Receipts " & errorMessage)
            End If

            If _TransactionType = "GLJ" Then
                Status = "Updating GL Journals..."
                If Not UpdateGLJournals(1, "") Then Throw New Exception("Error-GL Journals " & errorMessage)
            End If

            rsOpen = False
            If Not closeRecordSets(False) Then Throw New Exception("Error-Closing Recordsets " & errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            If rsOpen Then closeRecordSets(False)
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Runs GLPostTrn with maxRecords, a fixed 1 and False, and returns its text. A result starting
    ''' with "!" is treated as failure: it is logged, Status gets a second "!", and the message is
    ''' returned. For example, "!Locked" sets Status to "!!Locked" and returns "!Locked".
    ''' </summary>
    Function GLPost(ByVal dbLocation As String, Optional ByVal trnID As String = "", Optional maxRecords As Integer = 0, Optional dontPostGraph As Boolean = False) As String

        Try
            Dim PostResult As String = ""

            PostResult = GLPostTrn(dbLocation, trnID, maxRecords, 1, False)

            If Mid(PostResult, 1, 1) = "!" Then Throw New Exception(PostResult)

            Return PostResult

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
            Return ex.Message
        End Try

    End Function


    Private s As String
    Dim sSQL As String = ""
End Class
