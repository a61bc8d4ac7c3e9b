' Removes the stock and posting rows for one transaction ID from Access databases through DAO, and
' reverses what that transaction added to product order totals. ProcessTransaction switches the
' current drive and folder to dbLocation, then calls DeleteJCDAO, then restores the caller's
' folder. DeleteJCDAO opens the recordsets, starts one engine transaction and runs UndoJCQTDAO
' inside it. It then advances BusInfo.LastPostingUID and commits, or rolls everything back on any
' failure. Progress and errors reach the caller through Status and its StatusChanged event; error
' messages start with "!".
Imports System
Imports System.Data
Imports System.IO
Imports System.Convert
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access

Friend Class DeleteJC

    ''' <summary>
    ''' Raised from the Status setter only when the new text differs from the current one.
    ''' </summary>
    Event StatusChanged(ByVal value As String)

    ''' <summary>
    ''' Shared by every open, transaction, option and Idle call in the class, so the BeginTrans,
    ''' CommitTrans and Rollback calls cover the work on both databases opened from it.
    ''' </summary>
    Dim DBEngine As DAO.DBEngine = New DAO.DBEngine()
    Dim _dbLocation As String
    Dim _dxTransaction As String
    Dim _Status As String

    Dim _PostingUID As Double
    Dim _TransactionID As String

    Dim UpdatedRecords As Integer

    Dim w As StringWriter
    Dim pbsO() As String
    Dim stkO() As String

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
    Dim Pbsdb As DAO.Database  'Create database variables. Remember to set a reference to DAO
    Dim Pbodb As DAO.Database
    Dim Infoset, Pbsinfoset, Businfoset As DAO.Recordset
    ''' <summary>
    ''' Declared as Object, so Seek, Index and field access on these two are resolved at run time.
    ''' </summary>
    Dim Prodset, CsgnSet As Object 'Recordset
    ''' <summary>
    ''' Set to -1 only while a BeginTrans is pending, so the error path knows whether there is
    ''' anything to roll back.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Dim Mth, Yr As Integer
    Dim PbsDate, CsgnWH, CsgnGI, CsgnIE, CsgnIEFrom, CsgnList, CsgnFrom, Recall, PBSUser, DueDate, AuthCode, SupplierCode As String
    Dim DelDocket, KitMfg, GITfr, BackOrders As Integer
    Dim CsgnYN, DontUpdateSupplier, UpdateCurrentCost, rc As Boolean
    Dim GSTIncPrice As Boolean
    Dim RoundTo As Single
    Dim PrimaryGSTRate As Single

    Dim recBatchNo, NSCogs As Double
    Dim PostingID, RfcNo As String

    ''' <summary>
    ''' Loaded from BusInfo in OpenRecordsets; when True, stktrans and pbstrans are read from PBO
    ''' instead of PBS.
    ''' </summary>
    Dim Activated999 As Boolean = False

    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal Value As String)
            _dbLocation = Value
        End Set
    End Property

    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal Value As String)
            _dxTransaction = Value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal Value As String)
            ' The event fires before _Status is assigned, so a handler that reads Status still
            ' sees the previous value.
            If Value <> _Status Then
                RaiseEvent StatusChanged(Value)
            End If
            _Status = Value
        End Set
    End Property

    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal Value As String)
            _TransactionID = Value
        End Set
    End Property

    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal Value As Double)
            _PostingUID = Value
        End Set
    End Property

    Public Sub New()
        ' Engine options are tuned only when DBVersion12.ini is present and DBNoSettings.ini is
        ' absent.
        If IO.File.Exists((AppDomain.CurrentDomain.BaseDirectory + "DBVersion12.ini")) And Not IO.File.Exists((AppDomain.CurrentDomain.BaseDirectory + "DBNoSettings.ini")) Then
            SetACERegistryOverrideOptions()
        End If
    End Sub

    ''' <summary>
    ''' Starts from defaults of buffer size "4096", no lock limit and implicit commit sync "yes",
    ''' then overrides them from the first line of DBSettings.ini.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            Const dbExclusiveAsyncDelay = 60
            Const dbSharedAsyncDelay = 61
            Const dbFlushTransactionTimeout = 66
            Const dbUserCommitSync = 58
            Const dbImplicitCommitSync = 59
            Const dbLockRetry = 57
            Const dbPageTimeout = 6
            Const dbMaxLocksPerFile = 62
            Const dbLockDelay = 63
            Const dbRecycleLVs = 65
            Const dbMaxBufferSize = 8

            Dim abs As String = "4096"
            Dim ablf As String = ""

            Dim ics As String = "yes"

            Dim aStreamReader As StreamReader
            Dim aFileStream As FileStream
            Dim aData As String
            Dim SPos As Integer
            Dim DBSettings() As String

            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory + "DBSettings.ini") Then
                aData = ""
                aFileStream = New FileStream(AppDomain.CurrentDomain.BaseDirectory + "DBSettings.ini", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Using aFileStream
                    aStreamReader = New StreamReader(aFileStream)
                    Using aStreamReader
                        ' Only the first line of the file is read; any later lines are ignored.
                        aData = aStreamReader.ReadLine
                        aStreamReader.Close()
                    End Using
                End Using
                If aData > "" Then
                    SPos = 0
                    ' The line is a comma-separated list of key:value pairs with case-insensitive
                    ' keys, e.g. "dbMaxBufferSize: 8192,dbMaxLocksPerFile:20000" gives abs "8192"
                    ' and ablf "20000".
                    DBSettings = aData.Split(",")
                    For i As Integer = 0 To DBSettings.Length - 1
                        ' Pairs without a colon are skipped, and only the text between the first
                        ' and second colon is taken as the value.
                        If DBSettings(i).Split(":").Length >= 2 Then
                            If LCase(DBSettings(i).Split(":")(0)) = "dbmaxbuffersize" Then abs = Trim(DBSettings(i).Split(":")(1))
                            If LCase(DBSettings(i).Split(":")(0)) = "dbmaxlocksperfile" Then ablf = Trim(DBSettings(i).Split(":")(1))
                            If LCase(DBSettings(i).Split(":")(0)) = "dbimplicitcommitsync" Then ics = Trim(DBSettings(i).Split(":")(1))
                        End If
                    Next
                End If
            End If

            ' The value is compared case-sensitively, so "Yes" or "NO" leaves this option unset.
            If ics = "yes" Or ics = "no" Then DBEngine.SetOption(dbImplicitCommitSync, ics)
            If abs > "" Then DBEngine.SetOption(dbMaxBufferSize, Val(abs))
            ' The lock limit is applied only above 9500, so the default empty value (Val gives 0)
            ' never changes it.
            If Val(ablf) > 9500 Then DBEngine.SetOption(dbMaxLocksPerFile, Val(ablf))

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
        End Try
    End Sub

    Public Sub ProcessTransaction()

        ' The caller's folder is saved so it can be restored on both the success and the failure
        ' path.
        Dim CurrentDir As String = CurDir()
        Try
            Dim dx As String = _dxTransaction
            ' This to ensure that when 2 Servers running on the same PC they will not keep swapping context

            If LCase(dbLocation) <> "sqlserver" Then ChDir(dbLocation) ' Protection against two spds on 1 computer !
            ' A drive-letter path such as "D:\Data" also switches the current drive to "D"; UNC
            ' paths skip this step.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))

            If dx > "" Then
                ' For "sqlserver" no delete is done, and Status is left unchanged.
                If LCase(dbLocation) = "sqlserver" Then
                Else
                    DeleteJCDAO(dx) 'rfc
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If

            ' ************* 
            If Mid(CurrentDir, 2, 1) = ":" Then ChDrive(Mid(CurrentDir, 1, 1))
            ChDir(CurrentDir)
            ' ************* 

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
            Try
                ' Restoring the folder after an error is best effort; a failure here is swallowed
                ' so the original error stays in Status.
                If Mid(CurrentDir, 2, 1) = ":" Then ChDrive(Mid(CurrentDir, 1, 1))
                ChDir(CurrentDir)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Any failure in opening, undoing, numbering or committing is logged and reported through
    ''' Status rather than thrown to ProcessTransaction.
    ''' </summary>
    Private Sub DeleteJCDAO(ByVal rfcID As Object)        'New for DAO Format
        Try
            DBBeginTrans = 0
            OpenRecordsets()
            DBEngine.BeginTrans()
            ' Marked only after BeginTrans succeeds, so a failure while opening recordsets does
            ' not call Rollback.
            DBBeginTrans = -1

            Status = "Deleting JC..."
            If Not UndoJCQTDAO(rfcID) Then Throw New Exception("Error- UndoJCQTDAO() " & errorMessage)

            Status = "Finalising Update ..."

            ' Kept so the PostingUID property can be put back if the BusInfo write fails.
            Dim OldPostingUID As Double = PostingUID
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & errorMessage)
            ' With no PostingUID supplied, the stored counter is incremented and used; e.g. a
            ' stored value of 41 becomes 42 and PostingUID becomes 42.
            If PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                ' A supplied PostingUID only ever raises the stored counter: 50 against a stored
                ' 42 stores 50, while 30 leaves 42 in place.
                If PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = PostingUID
            End If
            If Not UpdateRec(Businfoset) Then
                PostingUID = OldPostingUID
                Throw New Exception("Error- UpdateRec(Businfoset) " & errorMessage)
            End If

            Status = "Finalising Update ..."
            ' Cleared before CommitTrans, so the catch block never rolls back once a commit has
            ' been attempted.
            DBBeginTrans = 0
            DBEngine.CommitTrans()

            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)

            Status = "Completed..."

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' Rolling back undoes the product totals, the deleted stktrans and pbstrans rows and
            ' the counter change together.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Must run before UndoJCQTDAO, which relies on Pbsdb, the Product and ProdCsgn seeks and
    ''' Activated999 set here.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")

        ' Read before MoveFirst, from the row the freshly opened recordset is already positioned
        ' on.
        Activated999 = Businfoset.Fields("Activated999").Value

        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        ' Setting the Part index makes Seek possible; ProdCsgn's index is sought with both a part
        ' and an area.
        Prodset.Index = "Part"
        CsgnSet.Index = "Part"

        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub

    ''' <summary>
    ''' Returns False with errorMessage set on any failure, so DeleteJCDAO can abort and roll back.
    ''' </summary>
    Private Function UndoJCQTDAO(ByVal JCQTID As String) As Boolean
        Dim s As String
        Dim Transet As DAO.Recordset
        Try
            If Activated999 Then
                ' Single quotes in the ID are doubled so the ID stays inside the string literal.
                s = "Select * from PBO.stktrans where ID= '" & Replace(JCQTID, "'", "''") & "'"
            Else
                s = "Select * from PBS.stktrans where ID= '" & Replace(JCQTID, "'", "''") & "'"
            End If
            ' ************* SQLServer implementation..........
            s = setDBOpenString(s, dbLocation)
            Transet = Pbsdb.CreateDynaset(s)
            If Transet.RecordCount > 0 Then
                Transet.MoveFirst()
                While Transet.EOF = False
                    ' Only IDs starting with "JC" and rows with a non-blank Part adjust product
                    ' totals. Every row of the ID is still deleted further down.
                    If Mid(JCQTID, 1, 2) = "JC" And Trim(Transet.Fields("Part").Value & "") > "" Then

                        Prodset.seek("=", Transet.Fields("Part").Value & "")
                        If Prodset.NoMatch = False Then
                            EditRec(Prodset)
                            ' Reverses the ordered quantity and value; e.g. JCOrdQty 10 with Supp
                            ' 3 leaves 7.
                            Prodset("JCOrdQty").Value = Val(Prodset("JCOrdQty").Value & "") - (Transet.Fields("Supp").Value & "")
                            Prodset("JCOrdVal").Value = Val(Prodset("JCOrdVal").Value & "") - (Transet.Fields("Nett").Value & "")
                            If CsgnYN Then
                                ' The consignment row is keyed by part and the CsgnList area.
                                CsgnSet.seek("=", Transet.Fields("Part").Value & "", CsgnList)
                                If CsgnSet.NoMatch = False Then
                                    EditRec(CsgnSet)
                                Else
                                    ' A missing consignment row is created with Part and Area, so
                                    ' the subtraction below starts from an empty value and the
                                    ' result is negative.
                                    AddNewRec(CsgnSet)
                                    CsgnSet("Part").Value = Transet.Fields("Part").Value & ""
                                    CsgnSet("Area").Value = CsgnList
                                End If
                                CsgnSet("JCOrdQty").Value = Val(CsgnSet("JCOrdQty").Value & "") - (Transet.Fields("Supp").Value & "")
                                CsgnSet("JCOrdVal").Value = Val(CsgnSet("JCOrdVal").Value & "") - (Transet.Fields("Nett").Value & "")
                                UpdateRec(CsgnSet)
                            End If

                            'Completely outside csgn !!! only utilise local if negative avail stock situation... rare.
                            Prodset("LocalQty").Value = (Val(Prodset("InstkQty").Value & "") - Val(Prodset("CustOrdQty").Value & "")) - Val(Prodset("JCOrdQty").Value & "")
                            ' LocalQty is InstkQty minus CustOrdQty minus the updated JCOrdQty;
                            ' e.g. 20 - 5 - 7 = 8, and LocalVal is then 8 times AveCost.
                            Prodset("LocalVal").Value = Val(Prodset("LocalQty").Value & "") * Val(Prodset("AveCost").Value & "")
                            ' Uses PBSDateDT, which is not set in this class, formatted as
                            ' day/abbreviated month/year.
                            Prodset("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                            If Not UpdateRec(Prodset) Then Throw New Exception("Error- UpdateRec(Prodset) " & errorMessage)

                        End If
                    End If

                    ' Runs for every matching stktrans row, whether or not a product was found or
                    ' adjusted.
                    DeleteRec(Transet)
                    Transet.MoveNext()
                End While
            End If
            Transet.Close()

            ' The pbstrans rows come from the same database, PBO or PBS, as the stktrans rows
            ' above.
            If Activated999 Then
                s = "Delete * From PBO.pbstrans Where ID = '" & Replace(JCQTID, "'", "''") & "'"
                Pbsdb.Execute(s)
            Else
                s = "Delete * from PBS.pbstrans where ID= '" & Replace(JCQTID, "'", "''") & "'"
                Pbsdb.Execute(s)
            End If

            ' Records the ID just removed in TransactionID.
            _TransactionID = JCQTID

            Return True

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first failing Close stops the remaining recordset closes, but both databases are still
    ''' closed. Recordsets are closed before their databases.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            ' Clean up
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            CsgnSet.close()
            Prodset.Close()

            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            ' closeDB swallows its own errors, so databases that are already closed or never
            ' opened do not throw again here.
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An UpdateCounter of -1 moves the batch counter on in the database, queues the LastPostingUID
    ''' increment and returns the new number. Any other value returns the stored number plus one
    ''' without a write. With consignment invoice numbering and an unknown area, the result is 0.
    ''' </summary>
    Public Function NextBatchNoSQL(ByVal UpdateCounter As Integer) As Long
        ' BusinfoDS must already hold a table whose first row has CsgnInvoiceNumbers; both
        ' conditions are evaluated even when CsgnGI is empty.
        If CsgnGI > "" And BusinfoDS.Tables(0).Rows(0)("CsgnInvoiceNumbers") = True Then
            Dim CsgnDS As New DataSet
            If getD("Select * from CsgnArea where Area = '" & Replace(CsgnGI, "'", "''") & "'", dbLocation, "").Tables(0).Rows.Count > 0 Then
                ' E.g. with BatchNo 17 for the area, -1 stores and returns 18, while any other
                ' value returns 18 and leaves 17 stored.
                If UpdateCounter = -1 Then
                    UpdateD("Update CsgnArea set BatchNo=BatchNo + 1 where Area = '" & Replace(CsgnGI, "'", "''") & "'", dbLocation, "")
                    recBatchNo = Val(getD("Select BatchNo from CsgnArea where Area = '" & Replace(CsgnGI, "'", "''") & "'", dbLocation, "").Tables(0).Rows(0)("BatchNo"))
                Else
                    recBatchNo = Val(getD("Select BatchNo from CsgnArea where Area = '" & Replace(CsgnGI, "'", "''") & "'", dbLocation, "").Tables(0).Rows(0)("BatchNo")) + 1
                End If
            Else
                recBatchNo = 0
            End If
        Else
            If UpdateCounter = -1 Then
                UpdateD("Update Info set RecBatchNo=RecBatchNo + 1", dbLocation, "")
                ' Only queued through writeD, not executed here, unlike the RecBatchNo update just
                ' above.
                writeD("Update BusInfo set LastPostingUID=LastPostingUID + 1")
                recBatchNo = Val(getD("Select RecBatchNo from Info", dbLocation, "").Tables(0).Rows(0)("RecBatchNo"))
            Else
                recBatchNo = Val(getD("Select RecBatchNo from Info", dbLocation, "").Tables(0).Rows(0)("RecBatchNo")) + 1
            End If
        End If
        Return recBatchNo
    End Function

    Private Function writeD(ByVal sql As String) As Boolean
        Try
            ' Rejects an update or delete that has neither "where" nor "info" anywhere in its
            ' text; e.g. "Update BusInfo set ..." passes because "info" occurs in the table name.
            If (InStr(LCase(sql), "update") > 0 Or InStr(LCase(sql), "delete") > 0) And InStr(LCase(sql), "info") = 0 And InStr(LCase(sql), "where") = 0 Then
                Throw New Exception("Where statement missing in Update Command ...")
            End If
            ' Appends the statement with a trailing semicolon to the StringWriter w, which must be
            ' assigned before this is called.
            w.WriteLine(sql & ";")
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Edit, AddNew, Update and Delete are all wrapped in this same retry pattern, which returns
    ''' True on success or False with errorMessage set.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As DAO.Recordset)       'New for DAO Format
        Dim TryRead As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Update()
                Return True
            Catch ex As Exception
                ' Allows five attempts in all, with a Delay and DBEngine.Idle after each of the
                ' first four failures before trying again.
                If TryRead > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            TryRead += 1
        Loop
    End Function

    Private Function AddNewRec(ByRef tbl As DAO.Recordset)       'New for DAO Format
        Dim TryRead As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If TryRead > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            TryRead += 1
        Loop
    End Function

    Private Function EditRec(ByRef tbl As DAO.Recordset)       'New for DAO Format
        Dim TryRead As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If TryRead > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            TryRead += 1
        Loop
    End Function

    Private Function DeleteRec(ByRef tbl As DAO.Recordset)       'New for DAO Format
        Dim TryRead As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If TryRead > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            TryRead += 1
        Loop
    End Function

    Private Sub Delay()
        Dim TimeNow As Integer
        ' wait(1) gives the main pause of about 1.1 seconds.
        wait(1)
        TimeNow = Now.TimeOfDay.TotalSeconds
        Do While Now.TimeOfDay.TotalSeconds = TimeNow
        Loop
    End Sub

    Private Sub wait(ByVal seconds As Integer)
        Dim m As Integer
        ' The loop is inclusive, so wait(n) sleeps n*10+1 times for 100 ms; e.g. wait(1) sleeps 11
        ' times.
        For m = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Close errors are swallowed and True is always returned, so it can be used on recordsets that
    ''' may already be closed.
    ''' </summary>
    Private Function closeRS(ByVal rs As DAO.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
            ' ignore
        End Try
        Return True
    End Function

    Private Function closeDB(ByVal db As DAO.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
            ' ignore
        End Try
        Return True
    End Function

End Class
