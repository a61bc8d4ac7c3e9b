' Posts general-ledger transactions to an Access database through DAO. A caller sets dbLocation,
' dxTransaction and transactionType, then calls ProcessTransaction. That method decodes the
' escaped transaction text into rows and moves the current directory to the database folder.
' UpdateGLTransaction then opens the shared recordsets, sends the work to the payments, receipts
' or journals routine and closes the recordsets again. Progress and failures go out through
' Status, which raises StatusChanged. Failure messages start with "!".
Imports System.IO
Imports System.Data.OleDb

Partial Class UpdateGL
    ''' <summary>Fired when the status of the update has changed, providing its current status.</summary>
    Public Event StatusChanged As StatusChangedEventHandler

    Private pbsO() As String
    ''' <summary>
    ''' Rows of the first table in the decoded transaction. ProcessTransaction fills this before it
    ''' calls UpdateGLTransaction, so the rows outlive that method.
    ''' </summary>
    Private stkO() As String

    Private _dbLocation, _dxTransaction, _Status As String
    Private _PostingUID As Double
    Private _TransactionID As String
    Private _TransactionType As String
    Private strSQL As String = ""
    Private Activated999 As Boolean
    ''' <summary>
    ''' One engine per instance. The constructor applies any tuning options to this engine before
    ''' any database is opened through it.
    ''' </summary>
    Private DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine

    Private Pbsdb, Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Private GLTrack As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CustSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private SuppSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private GLGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private GLTypeSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLDivision As String = ""
    Dim ExchangeRate As Single = 1


    Dim cnt As Integer = 0

    Private dbPwd As String = "DB_PASSWORD_PLACEHOLDER"
    Dim GLUpdateStock As Boolean
    Dim lastDate As String = ""
    Dim pmtMethod As String = ""
    Dim pmtType As String = ""
    Dim GSTRate As Single = 0
    Dim GST As Double = 0

    Dim w As StringWriter ' need this to write out errors
    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim sqlInsertFields As String = ""
    Dim UpdatedRecords As Integer
    Dim recordsetsOpened As Boolean = False
    Private s As String
    Dim sSQL As String = ""

    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property

    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property

    Public Property transactionType() As String
        Get
            Return _TransactionType
        End Get
        Set(ByVal value As String)
            _TransactionType = value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event is raised before the new value is stored, so a handler that reads Status
            ' still sees the previous text. Assigning the same text twice raises nothing.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property

    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property

    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    Public Sub New()
        ' Engine tuning is applied only when DBVersion12.ini exists in the application folder and
        ' DBNoSettings.ini does not.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") _
                And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then SetACERegistryOverrideOptions()
    End Sub

    ''' <summary>
    ''' Reads only the first line of DBSettings.ini as comma-separated key:value pairs with
    ''' case-insensitive keys. For example, "dbMaxBufferSize:8192,dbMaxLocksPerFile:20000" sets the
    ''' buffer to 8192 and max locks to 20000. With no file, the buffer stays 4096, implicit commit
    ''' sync stays "yes" and max locks is left unchanged.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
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

            Dim jtxt = "4096", jstr = "", jtyp = "yes"

            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim str1 As String = "", line1() As String, i As Integer
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As New StreamReader(fs) : str1 = sr.ReadLine : sr.Close : End Using
                End Using
                ' An empty file or a blank first line skips parsing, and the defaults above are
                ' applied.
                If str1 > "" Then
                    i = 0
                    line1 = str1.Split(",")
                    For i = 0 To line1.Length - 1
                        ' Pairs without a colon are ignored. Text after a second colon is dropped.
                        If line1(i).Split(":").Length >= 2 Then
                            If LCase(line1(i).Split(":")(0)) = "dbmaxbuffersize" Then jtxt = Trim(line1(i).Split(":")(1))
                            If LCase(line1(i).Split(":")(0)) = "dbmaxlocksperfile" Then jstr = Trim(line1(i).Split(":")(1))
                            If LCase(line1(i).Split(":")(0)) = "dbimplicitcommitsync" Then jtyp = Trim(line1(i).Split(":")(1))
                        End If
                    Next
                End If
            End If
            ' Any value other than "yes" or "no" leaves implicit commit sync unchanged.
            If jtyp = "yes" Or jtyp = "no" Then DBEngine.SetOption(dbImplicitCommitSync, jtyp)
            If jtxt > "" Then DBEngine.SetOption(dbMaxBufferSize, Val(jtxt))
            ' Max locks is set only above 9500. A missing or non-numeric entry gives Val of 0, so
            ' it is skipped.
            If Val(jstr) > 9500 Then DBEngine.SetOption(dbMaxLocksPerFile, Val(jstr))
        Catch ex As Exception
            ' Failures are logged and swallowed, so construction still completes with whatever
            ' options were already set.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub

    Public Sub ProcessTransaction()
        Dim pbsO() As String
        Dim myTrn As String
        Dim dbPath As String
        Try
            myTrn = _dxTransaction
            ' Forces Australian culture for the rest of this thread, so culture-dependent date and
            ' number conversions do not depend on machine settings. The previous culture is not
            ' restored.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-AU")
            ' The caller's directory is saved here and restored on both the success and the error
            ' path.
            dbPath = CurDir()
            ChDir(dbLocation)
            ' ChDir alone does not switch drives. When the path starts with a drive letter such as
            ' "D:", the drive is changed too.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            If myTrn > "" Then
                ' Escape sequences are turned into the PBS separators before splitting. For
                ' example, "a~_b~|c~_d" becomes two rows of two columns. Only the first table,
                ' pbsO(0), is used.
                myTrn = myTrn.Replace("^", "&")
                myTrn = myTrn.Replace("~~", PBS.splitTables)
                myTrn = myTrn.Replace("~_", PBS.splitColumns)
                myTrn = myTrn.Replace("~|", PBS.splitRows)
                pbsO = myTrn.Split(PBS.splitTables)
                stkO = pbsO(0).Split(PBS.splitRows)
                UpdateGLTransaction()
            Else ' We have an empty transaction
                Status = "Empty dxTransaction ..."
            End If
            If Mid(dbPath, 2, 1) = ":" Then ChDrive(Mid(dbPath, 1, 1))
            ChDir(dbPath)

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
            Try
                If Mid(dbPath, 2, 1) = ":" Then ChDrive(Mid(dbPath, 1, 1))
                ChDir(dbPath)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The recordsets must be open before GLDate is read and before any update routine runs. A
    ''' transactionType other than GLP, GLR or GLJ runs no routine but still closes the recordsets
    ''' and reports "Completed...".
    ''' </summary>
    Private Sub UpdateGLTransaction()
        Dim opened As Boolean = False
        Try

            If Not OpenRecordsets(dbLocation, False) Then
                Throw New Exception("Error-Closing Recordsets " & errorMessage)
            End If
            opened = True

            ' Sets the posting date from the info recordset, so it depends on OpenRecordsets
            ' having succeeded.
            PBSDateDT = GLInfoSet.Fields("GLDate").Value

            If _TransactionType = "GLP" Then
                Status = "Updating GL Payments..."
                If Not UpdateGLPayments(1, "") Then
                    Throw New Exception("Error-GL Payments " & errorMessage)
                End If
            End If
            If _TransactionType = "GLR" Then
                Status = "Updating GL Receipts..."
                If Not UpdateGLReceipts(1, "") Then
                    Throw New Exception("Error-GL Receipts " & errorMessage)
                End If
            End If
            If _TransactionType = "GLJ" Then
                Status = "Updating GL Journals..."
                If Not UpdateGLJournals(1, "") Then
                    Throw New Exception("Error-GL Journals " & errorMessage)
                End If
            End If
            ' The flag is cleared before closing, so a failed close is not attempted a second time
            ' in the Catch block.
            opened = False
            If Not closeRecordSets(False) Then
                Throw New Exception("Error-Closing Recordsets " & errorMessage)
            End If

            Status = "Completed..."

        Catch ex As Exception
            If opened Then closeRecordSets(False)
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to GLPostTrn. A result starting with "!" is treated as a failure: it is logged and
    ''' put into Status. The same message is returned either way, so the caller must check the "!"
    ''' prefix itself.
    ''' </summary>
    Public Function GLPost(ByVal dbLocation As String, Optional ByVal trnID As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal dontPostGraph As Boolean = False) As String
        Try
            Dim result As String = ""

            result = GLPostTrn(dbLocation, trnID, maxRecords, 1, False)

            If Mid(result, 1, 1) = "!" Then
                Throw New Exception(result)
            End If
            Return result
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
            Return ex.Message
        End Try
    End Function

End Class
