' Reverses and removes a branch stock transfer from Access databases through DAO.
' ProcessTransaction moves the working directory to dbLocation, passes the id in dxTransaction to
' the SQL or DAO routine (chosen by isSQLConnection), and then restores the directory. The DAO
' routine opens the shared recordsets and starts an engine transaction. It then undoes each stock
' line's effect on consignment quantities, deletes the lines and the transfer header, advances the
' BusInfo posting counter and commits. Callers follow progress through Status and its
' StatusChanged event, where failures start with "!", and record edits retry after a pause.
Imports System.Data.OleDb
Imports System.IO
Imports Microsoft.Office.Interop

Friend Class DeleteBranchTransfer
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' One engine per instance. The constructor sets its options, and it opens both databases and
    ''' owns the transaction that DeleteBranchTransferDAO begins, commits or rolls back.
    ''' </summary>
    Private DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    Private Dim trnID As String = "", sqlUpdate As String = "", sqlFields As String = ""
    Dim memory_stream As New MemoryStream
    Dim stream_writer As New StreamWriter(memory_stream)
    Dim sSQL As String = ""
    Dim UpdatedRecords As Boolean = False
    Private Dim _dbLocation As String
    Private Dim _dxTransaction As String
    Private Dim _Status As String
    Private Dim _PostingUID As Double
    Private Dim _TransactionID As String
    Private Dim pbsO() As String
    Private Dim stkO() As String
    Private Dim PBSDateDT, DueDateDT, EntryDateDT, PayDateDT As Date
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim CustomerDS As New DataSet
    Dim s, c, CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Private Dim dbOpen As Boolean = False
    Private Dim Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Private Dim Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    ''' <summary>
    ''' Opened together by OpenRecordsets, shared by the delete routine, and closed together by
    ''' CloseRecordsets.
    ''' </summary>
    Private Dim Infoset, Pbsinfoset, Businfoset, Prodset, CsgnSet, PbsSet, StkSet, CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Holds -1 only between BeginTrans and the point just before CommitTrans, so the catch block
    ''' rolls back only a transaction that is still open.
    ''' </summary>
    Private Dim DBBeginTrans As Integer
    Private Dim Mth, Yr As Integer
    Private Dim PbsDate, FromArea, ToArea, TransferStatus, PBSUser, DueDate As String
    Private Dim OrderNo, Reference, SalesMan, Note As String
    Private Dim GSTIncPrice As Boolean
    Private Dim recBatchNo, ToBatchNo As Double
    Private Dim TransferNo As String
    Private Dim SubTotal, Freight, SalesTax, Total As Double
    Private Dim CsgnQty As Single
    Private Dim PrimaryGSTRate As Single
    Private Dim PostingID As String
    Private Dim Items As Integer
    ''' <summary>
    ''' Read from BusInfo in OpenRecordsets, so it is valid only after that call. True means
    ''' transfer headers and lines live in PBO.Mdb instead of PBS.Mdb.
    ''' </summary>
    Private Dim Activated999 As Boolean = False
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
    ''' <summary>
    ''' Callers read the "!" prefix as failure and the other values as progress text.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event fires before the new value is stored and only when the value changes, so
            ' setting the same message twice raises it once.
            If Not value = _Status Then
                RaiseEvent StatusChanged(value)
            End If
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

    ''' <summary>
    ''' Engine options are applied only when DBVersion12.ini exists and DBNoSettings.ini does not,
    ''' both in the application base directory.
    ''' </summary>
    Public Sub New()
        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            ' must set options before creating any access objects
            SetACERegistryOverrideOptions()
        End If
    End Sub
    Private Sub SetACERegistryOverrideOptions()
        Try
            ' Each local holds the DAO SetOption identifier named by the variable; only the
            ' implicit-sync, buffer-size and locks-per-file options are passed to SetOption below.
            Dim _ExclusiveAsyncDelay As Integer = 60
            Dim _SharedAsyncDelay As Integer = 61
            Dim _FlushTransTimeout As Integer = 66
            Dim _UserCommitSync As Integer = 58
            Dim _ImplcitSync As Integer = 59
            Dim _LockRetry As Integer = 57
            Dim _PageTimeout As Integer = 6
            Dim _MaxLocksPerFile As Integer = 62
            Dim _LockDelay As Integer = 63
            Dim _RecycleLVs As Integer = 65
            Dim _MaxBufferSize As Integer = 8
            Dim _MaxBuff As String = "4096"
            Dim _MaxLcks As String = ""
            Dim _ImplSync As String = "yes"

            ' Only the first line of DBSettings.ini is read, as comma-separated key:value pairs,
            ' for example "dbmaxbuffersize:8192,dbimplicitcommitsync:no", which gives _MaxBuff
            ' "8192" and _ImplSync "no".
            If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim tmpString As String = ""
                Using inifile As New FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using rdr As New StreamReader(inifile)
                        tmpString = rdr.ReadLine()
                        rdr.Close()
                    End Using
                End Using

                ' An empty file makes ReadLine return Nothing, which compares as an empty string,
                ' so the defaults stay.
                If tmpString > "" Then
                    Dim i As Integer = 0
                    Dim strSplit As String() = tmpString.Split(",")
                    For i = 0 To strSplit.Length - 1
                        If strSplit(i).Split(":").Length >= 2 Then
                            ' Keys are lower-cased but not trimmed, so a space after a comma stops
                            ' that key from matching; values are trimmed.
                            If LCase(strSplit(i).Split(":")(0)) = "dbmaxbuffersize" Then _MaxBuff = Trim(strSplit(i).Split(":")(1))
                            If LCase(strSplit(i).Split(":")(0)) = "dbmaxlocksperfile" Then _MaxLcks = Trim(strSplit(i).Split(":")(1))
                            If LCase(strSplit(i).Split(":")(0)) = "dbimplicitcommitsync" Then _ImplSync = Trim(strSplit(i).Split(":")(1))
                        End If
                    Next
                End If
            End If
            ' Implicit commit sync is set only for exactly "yes" or "no", which includes the
            ' default "yes".
            If _ImplSync = "yes" Or _ImplSync = "no" Then DBEngine.SetOption(_ImplcitSync, _ImplSync)
            ' The buffer size default of "4096" is applied unless the file sets the value to
            ' empty.
            If _MaxBuff > "" Then DBEngine.SetOption(_MaxBufferSize, Val(_MaxBuff))
            ' Val of an empty or non-numeric value is 0, so the lock limit changes only when the
            ' file gives a number above 9500.
            If Val(_MaxLcks) > 9500 Then DBEngine.SetOption(_MaxLocksPerFile, Val(_MaxLcks))  ' between 1-1073741823 (default 9500)
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The working directory and drive are changed to dbLocation for the call and are restored on
    ''' both the normal and the error path.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim CurDirname As String = CurDir()
        Try
            Dim dxT As String = _dxTransaction
            ChDir(dbLocation)
            ' A path such as "D:\Data" has ":" as its second character, so the drive "D" is also
            ' selected; UNC and relative paths skip this.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            If dxT > "" Then
                If isSQLConnection(dbLocation, "") Then
                    DeleteBranchTransferSQL(dxT)
                Else
                    DeleteBranchTransferDAO(dxT)
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
            If Mid(CurDirname, 2, 1) = ":" Then ChDrive(Mid(CurDirname, 1, 1))
            ChDir(CurDirname)
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
            ' Restoring the directory after an error must not raise a second error, so any failure
            ' here is ignored.
            Try
                If Mid(CurDirname, 2, 1) = ":" Then ChDrive(Mid(CurDirname, 1, 1))
                ChDir(CurDirname)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Runs in one engine transaction: if any seek, edit, update or delete fails, the exception
    ''' rolls back every change made so far and sets Status to the message.
    ''' </summary>
    Private Sub DeleteBranchTransferDAO(ByVal dxID As Object)
        Try
            Dim Rs As Microsoft.Office.Interop.Access.Dao.Recordset
            DBBeginTrans = False
            ' OpenRecordsets runs before BeginTrans and also sets Activated999, which the query
            ' below depends on.
            OpenRecordsets()
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Deleting Branch Transfer..."
            ' PbsSet is indexed on ID, so this positions the header that is deleted at the end; an
            ' unknown id aborts before any stock is touched.
            PbsSet.Seek("=", dxID)
            If PbsSet.NoMatch Then
                Throw New Exception("Error Matching ID:" & dxID)
            End If
            Dim StkPart As String = ""
            Dim StkQty As Double = 0
            Dim StkOut As String = ""
            Dim StkIn As String = ""
            Dim StkStatus As String = ""
            Dim StkSupp As Single = 0
            Dim StkAPart As String = ""
            Dim s As String
            If Activated999 Then
                ' Single quotes in the id are doubled so it stays one SQL string literal; the
                ' query then goes through setDBOpenString with dbLocation before it is opened.
                s = "Select * from PBO.Stktrans where ID = '" & Replace(CStr(dxID), "'", "''") & "'"
            Else
                s = "Select * from PBS.Stktrans where ID = '" & Replace(CStr(dxID), "'", "''") & "'"
            End If
            s = setDBOpenString(s, dbLocation)
            Rs = Pbsdb.OpenRecordset(s)
            ' If the transfer has no stock lines, only the header is deleted and the counter
            ' updated.
            If Rs.RecordCount > 0 Then
                Rs.MoveFirst()
                While Not Rs.EOF
                    StkPart = Trim(Rs.Fields.Item("Part").Value & "")
                    StkOut = Trim(Rs.Fields.Item("FromArea").Value & "")
                    StkIn = Trim(Rs.Fields.Item("ToArea").Value & "")
                    ' Only the first letter of the status matters: "R" and "T" lines change
                    ' quantities, while other lines are still deleted after an edit and update
                    ' that change nothing.
                    StkStatus = Mid(UCase(Trim(Rs.Fields.Item("Status").Value & "")), 1, 1)
                    StkSupp = Val(Rs.Fields.Item("Supp").Value & "")
                    StkAPart = Trim(Rs.Fields.Item("AltPart").Value & "")
                    Prodset.Seek("=", StkPart)
                    If Prodset.NoMatch Then
                        Throw New Exception("Error StkUpdate Part:" & StkPart & " Not Found")
                    End If
                    ' CsgnSet's "Part" index is sought with part and area, so this finds the
                    ' source area's consignment row; if there is no row, that area is skipped.
                    CsgnSet.Seek("=", StkPart, StkOut)
                    If Not CsgnSet.NoMatch Then
                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        If StkStatus = "R" Then
                            ' Undoes the reserve by the supplied quantity valued at the product's
                            ' current AveCost.
                            CsgnSet.Fields.Item("JCOrdQty").Value = Val(CsgnSet.Fields.Item("JCOrdQty").Value & "") - StkSupp
                            CsgnSet.Fields.Item("JCOrdVal").Value = Val(CsgnSet.Fields.Item("JCOrdVal").Value & "") - (Val(Prodset.Fields.Item("AveCost").Value & "") * StkSupp)
                        End If
                        If StkStatus = "T" Then
                            ' Worked example: with StkSupp 5, InStkQty 10 and AveCost 2.5, the
                            ' source area becomes 15 with value 37.5. The value is recomputed from
                            ' the whole quantity, not adjusted by the difference.
                            CsgnSet.Fields.Item("InStkQty").Value = Val(CsgnSet.Fields.Item("InStkQty").Value & "") + StkSupp
                            CsgnSet.Fields.Item("InStkVal").Value = (CsgnSet.Fields.Item("InStkQty").Value * Val(Prodset.Fields.Item("AveCost").Value & ""))
                        End If
                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    End If
                    If StkStatus = "T" Then
                        ' A transferred line also left stock in the "TRNST" area, so the same
                        ' quantity is taken back out there; in the example above, 5 in transit
                        ' drops to 0 with value 0.
                        CsgnSet.Seek("=", StkPart, "TRNST")
                        If Not CsgnSet.NoMatch Then
                            If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                            CsgnSet.Fields.Item("InStkQty").Value = Val(CsgnSet.Fields.Item("InStkQty").Value & "") - StkSupp
                            CsgnSet.Fields.Item("InStkVal").Value = (CsgnSet.Fields.Item("InStkQty").Value * Val(Prodset.Fields.Item("AveCost").Value & ""))
                            If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        End If
                    End If
                    ' Re-seeking moves CsgnSet off the rows already updated, so each area row is
                    ' edited and updated before the next seek.
                    CsgnSet.Seek("=", StkPart, StkIn)

                    If Not CsgnSet.NoMatch Then
                        If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                        If StkStatus = "R" Then
                            ' Supplier-order quantities at the destination are reduced only when
                            ' the line's AltPart equals its Part. "R" and "T" lines are treated
                            ' the same way here.
                            If StkAPart = StkPart Then
                                CsgnSet.Fields.Item("SuppOrdQty").Value = Val(CsgnSet.Fields.Item("SuppOrdQty").Value & "") - StkSupp
                                CsgnSet.Fields.Item("SuppOrdVal").Value = Val(CsgnSet.Fields.Item("SuppOrdVal").Value & "") - (Val(Prodset.Fields.Item("AveCost").Value & "") * StkSupp)
                            End If
                        End If
                        If StkStatus = "T" Then
                            If StkAPart = StkPart Then
                                CsgnSet.Fields.Item("SuppOrdQty").Value = Val(CsgnSet.Fields.Item("SuppOrdQty").Value & "") - StkSupp
                                CsgnSet.Fields.Item("SuppOrdVal").Value = Val(CsgnSet.Fields.Item("SuppOrdVal").Value & "") - (Val(Prodset.Fields.Item("AveCost").Value & "") * StkSupp)
                            End If
                        End If
                        If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    End If
                    ' Each stock line is deleted only after its consignment changes succeed, then
                    ' the loop moves past the deleted row.
                    If DeleteRec(Rs) = False Then Throw New Exception("Error StkUpdate " & errorMessage)
                    Rs.MoveNext()
                End While
            End If
            Rs.Close()
            If DeleteRec(PbsSet) = False Then Throw New Exception("Error Deleting Transfer " & errorMessage)
            _TransactionID = dxID
            ' Callers then see the id with a "Delete~_" prefix, for example "TR100" becomes
            ' "Delete~_TR100".
            _dxTransaction = "Delete~_" & dxID
            Status = "Finalising Update ..."
            If EditRec(Businfoset) = False Then Throw New Exception("Error Updating BusInfo " & errorMessage)
            ' When no UID was given, the stored LastPostingUID is incremented and taken, for
            ' example 41 becomes 42. A given UID is kept and only raises the stored value: 50 over
            ' 41 stores 50, while 30 leaves 41.
            If _PostingUID = 0 Then
                Businfoset.Fields.Item("LastPostingUID").Value = Val(Businfoset.Fields.Item("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields.Item("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields.Item("LastPostingUID").Value & "") Then Businfoset.Fields.Item("LastPostingUID").Value = _PostingUID
            End If

            If UpdateRec(Businfoset) = False Then Throw New Exception("Error Updating BusInfo " & errorMessage)
            Status = "Finalising Update ..."
            ' Cleared before the commit, so a failure during CommitTrans does not call Rollback.
            DBBeginTrans = 0
            DBEngine.CommitTrans(0)
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            ' Also runs after a partial OpenRecordsets. Failures while closing are caught inside
            ' CloseRecordsets, which still closes both databases.
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub
    Private Sub DeleteBranchTransferSQL(ByVal dxID As Object)
    End Sub

    Private Sub OpenRecordsets()
        ' Both databases are opened shared and writable with the password in dbPwd.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Prodset = Pbsdb.OpenRecordset("Product")
        CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        Activated999 = Businfoset.Fields.Item("Activated999").Value
        ' Transfer headers and stock lines come from PBO.Mdb when Activated999 is set; product,
        ' consignment and info tables always come from PBS.Mdb.
        If Not Activated999 Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        ' Seek needs an index on table recordsets, so these must be set before the delete
        ' routine's Seek calls.
        CsgnAreaSet.Index = "Area"
        Prodset.Index = "Part"
        CsgnSet.Index = "Part"
        PbsSet.Index = "ID"
        StkSet.Index = "ID"
        ' Moves each info table to its first record, which the BusInfo edit in the delete routine
        ' then changes.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub
    Private Function CloseRecordsets() As Boolean
        ' Closing stops at the first failure, the databases are still closed, and errorMessage
        ' holds its reason.
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            Prodset.Close()
            CsgnSet.Close()
            PbsSet.Close()
            StkSet.Close()
            CsgnAreaSet.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            ' closeDB ignores its own errors, so both databases are tried even when the first
            ' close fails.
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Five attempts in all: each failure before the fifth waits through Delay and lets
    ''' DBEngine.Idle run. The fifth failure returns False with errorMessage set, and callers turn
    ''' that into an exception. AddNewRec, EditRec and DeleteRec follow the same pattern.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim cnt As Integer = 0

        errorMessage = ""
        While (True)
            Try
                tbl.Update(1, False)
                Return True
            Catch ex As Exception
                If cnt > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            cnt += 1
        End While
    End Function
    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim cnt As Integer = 0

        errorMessage = ""
        While (True)
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If cnt > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            cnt += 1
        End While
    End Function
    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim cnt As Integer = 0

        errorMessage = ""
        While (True)
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If cnt > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            cnt += 1
        End While
    End Function
    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim cnt As Integer = 0

        errorMessage = ""
        While (True)
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If cnt > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            cnt += 1
        End While
    End Function
    ''' <summary>
    ''' Each call pauses for at least the time in wait(1).
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim secs As Integer = Now.TimeOfDay.TotalSeconds
        While secs = Now.TimeOfDay.TotalSeconds

        End While
    End Sub

    Private Sub wait(ByVal seconds As Integer)
        ' The loop runs from 0 to seconds*10 inclusive, so wait(1) sleeps 11 times 100 ms, about
        ' 1.1 seconds.
        For index As Integer = 0 To seconds * 10
            Threading.Thread.Sleep(100)
        Next
    End Sub
    ''' <summary>
    ''' Any error from Close is ignored and True is always returned; closeDB does the same for
    ''' databases.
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
End Class
