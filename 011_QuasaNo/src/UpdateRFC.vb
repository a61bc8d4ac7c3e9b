' Posts a goods-in document with negated quantities and amounts into the DAO databases PBS.Mdb and
' PBO.Mdb, or deletes such a document when the payload starts with "RFX:". ProcessTransaction
' switches to dbLocation, decodes dxTransaction into a header table (pbsO) and a stock-line table
' (stkO), and passes control to UpdateRFCDAO. UpdateRFCDAO opens the recordsets and takes the
' document number and batch counters. It then writes stock lines, the PbsTrans header, deleted-row
' reversals, supplier balances and the BusInfo posting UID inside one engine transaction. The
' steps share state through class fields filled in that order, such as RfcNo, recBatchNo, the
' dates and area codes, and the indexed recordsets that Seek relies on. A failing step throws, the
' work is rolled back and Status gets a message starting with "!"; success ends in "Completed..."
' and, when GLInfo asks for it, an UpdateGL posting.
Imports Microsoft.Office.Interop.Access.Dao
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports System.IO
Imports System.Reflection

''' <summary>
''' Fields below carry state between the steps of one run. OpenRecordsets must have run before any
''' method that touches a recordset, including the public NextNumberSeriesDAO, NextBatchNoDAO,
''' getInStkQtyDAO and updateLcnDAO, and CloseRecordsets ends that window.
''' </summary>
Friend Class UpdateRFC
    ''' <summary>
    ''' Raised from the Status setter only when the new text differs from the current one, so
    ''' repeating a message does not notify listeners twice.
    ''' </summary>
    Friend Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' One engine per object: the options set in the constructor apply to it, and its BeginTrans,
    ''' CommitTrans and Rollback cover both databases that OpenRecordsets opens through it.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine
    Dim _dbLocation As String
    ''' <summary>
    ''' Folder holding PBS.Mdb and PBO.Mdb. ProcessTransaction also makes it the current directory,
    ''' so the bare trn999DB file name used in SQL IN clauses points into this folder. A value whose
    ''' second character is a colon also switches the current drive.
    ''' </summary>
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Dim _dxTransaction As String
    ''' <summary>
    ''' Encoded payload read by ProcessTransaction: either "RFX:" followed by a document ID to
    ''' delete, or tables and rows joined by escape pairs that ProcessTransaction turns into the
    ''' splitTables, splitColumns and splitRows separators. deleteRFC overwrites it with "Delete~_"
    ''' plus the deleted ID.
    ''' </summary>
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set

    End Property
    Dim _Status As String
    ''' <summary>
    ''' Progress text for the caller. Failure messages start with "!", and a finished run sets
    ''' "Completed..." or "Completed:" followed by the GL result.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    Dim _PostingUID As Double
    ''' <summary>
    ''' Zero marks a new posting: UpdateRFCDAO and deleteRFC then take BusInfo.LastPostingUID plus
    ''' one and store it here. A positive value set by the caller for a reposting makes UpdateRFCDAO
    ''' run checkUIDS first, and it raises LastPostingUID when it is higher.
    ''' </summary>
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property
    Dim _TransactionID As String
    ''' <summary>
    ''' Holds the PbsTrans ID written by PbsupdateDAO ("GIR" plus RfcNo) or the ID removed by
    ''' deleteRFC, and is the ID that UpdateRFCDAO hands to UpdateGL.GLPost.
    ''' </summary>
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property
    Dim UpdatedRecords As Integer
    Dim DBBeginTrans As Integer
    Dim rc As Boolean
    ''' <summary>
    ''' Header table from the payload; getO reads a named column of row 1. stkO holds one stock line
    ''' per row from 1 upward, and checkUIDS looks for the column name idline in row 0, so row 0
    ''' carries the column names.
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String
    Dim w As StringWriter
    Dim Mth As Integer, Yr As Integer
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
    Dim SupplierCode As String
    Dim GSTIncPrice As Boolean
    Dim RoundTo As Single
    Dim PrimaryGSTRate As Single
    ''' <summary>
    ''' PBSDateDT is the posting date from Info.PbsDate and DueDateDT the payload due date. Both are
    ''' written as dd/MMM/yyyy text and decide supplier ageing and the month of graph rows. GLDateDT
    ''' is filled only when GLInfo.GLDate holds a valid date.
    ''' </summary>
    Dim PBSDateDT As Date, DueDateDT As Date, EntryDateDT As Date, PayDateDT As Date, GLDateDT As Date
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim GLInfoDS As New DataSet
    Dim SupplierDS As New DataSet
    Dim s As String, c As String, q As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False
    Dim Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database
    Dim Infoset As DAO.Recordset
    Dim Pbsinfoset As DAO.Recordset
    Dim Businfoset As DAO.Recordset
    Dim Prodset As DAO.Recordset
    Dim PGrphSet As DAO.Recordset
    Dim CsgnGrphSet As DAO.Recordset
    Dim GIStkSet As DAO.Recordset
    Dim PbsSet As DAO.Recordset
    Dim PboSet As DAO.Recordset
    Dim Suppset As DAO.Recordset
    Dim SGrphset As DAO.Recordset
    Dim Altset As DAO.Recordset
    Dim CsgnSet As DAO.Recordset
    Dim InvPmtSet As DAO.Recordset
    Dim SOInvSet As DAO.Recordset
    Dim GLInfoset As DAO.Recordset
    Dim csgnareaset As DAO.Recordset
    Dim NSCogs As Double
    Dim PostingID As String
    ''' <summary>
    ''' Document number: the payload RFCNo when Recall is "E", otherwise the counter value from
    ''' NextNumberSeriesDAO. StkUpdateDAO and StkDeleteRowsDAO fill it from an existing stock row
    ''' only while it is still empty. It forms the ID "GIR" &amp; RfcNo on both the header and the
    ''' lines.
    ''' </summary>
    Dim RfcNo As String
    ''' <summary>
    ''' Batch number stamped on header, stock, supplier and product rows of the run.
    ''' NextNumberSeriesDAO sets it from a counter. StkUpdateDAO replaces it with the stored BatchNo
    ''' when it edits an existing line, and the later steps then reuse that value.
    ''' </summary>
    Dim recBatchNo As Double
    Dim DelDocket As Integer
    Dim KitMfg As Integer
    Dim GITfr As Integer
    Dim BackOrders As Integer
    Dim Note As String = ""
    ''' <summary>
    ''' Read from Info.CsgnYn. When True, stock is also tracked per area in ProdCsgn and CsgnGrph
    ''' under CsgnList, and the product quantity becomes the sum of the area quantities.
    ''' </summary>
    Dim CsgnYN As Boolean
    Dim DontUpdateSupplier As Boolean
    Dim UpdateCurrentCost As Boolean
    ''' <summary>
    ''' Engine options are applied only when DBVersion12.ini exists in the application base
    ''' directory and DBNoSettings.ini does not; otherwise the engine keeps its defaults.
    ''' </summary>
    Public Sub New()
        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    ''' <summary>
    ''' Sets engine options by the numeric ids held in the locals below. The values are fixed except
    ''' the buffer size and lock limit, which DBSettings.ini may override. Any exception is logged
    ''' and swallowed, so construction does not fail here, but options after the failing call are
    ''' left unset.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            Dim _DBEngineExclusiveAsyncDelay As Integer = 60
            Dim _DBEngineSharedAsyncDelay As Integer = 61
            Dim _DBEngineFlushTransactionTimeout As Integer = 66
            Dim _DBEngineUserCommitSync As Integer = 58
            Dim _DBEngineImplicitCommitSync As Integer = 59
            Dim _DBEngineLockRetry As Integer = 57
            Dim _DBEnginePageTimeout As Integer = 6
            Dim _DBEngineMaxLocksPerFile As Integer = 62
            Dim _DBEngineLockDelay As Integer = 63
            Dim _DBEngineRecycleLVs As Integer = 65
            Dim _DBEngineMaxBufferSize As Integer = 8
            Dim BufferSize As Integer = 16384
            Dim maxlocksperfile As Integer = 9500
            ' The default buffer size is 16384 on a 64-bit OS. On a 32-bit OS it is 0, which makes
            ' the guarded SetOption below skip that option unless DBSettings.ini gives a positive
            ' value.
            If System.Environment.Is64BitOperatingSystem Then
                BufferSize = 16384
            Else
                BufferSize = 0
            End If
            'Check if parameters exist for the settings
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim txt As String = readFile(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini")
                If txt > "" Then
                    Dim txtls() As String, i As Integer = 0
                    txtls = txt.Split(",")
                    For i = 0 To txtls.Length - 1
                        If txtls(i).Split(":").Length >= 2 Then
                            If LCase(txtls(i).Split(":")(0)) = "dbmaxbuffersize" Then
                                BufferSize = Val(txtls(i).Split(":")(1))
                            End If
                            If LCase(txtls(i).Split(":")(0)) = "dbmaxlocksperfile" Then
                                maxlocksperfile = Val(txtls(i).Split(":")(1))
                            End If

                        End If

                    Next
                End If
            End If

            DBEngine.SetOption(_DBEngineExclusiveAsyncDelay, 2000)
            DBEngine.SetOption(_DBEngineSharedAsyncDelay, 0)
            DBEngine.SetOption(_DBEngineFlushTransactionTimeout, 500)
            DBEngine.SetOption(_DBEngineUserCommitSync, "yes")
            DBEngine.SetOption(_DBEngineImplicitCommitSync, "yes")
            DBEngine.SetOption(_DBEngineLockRetry, 20)
            DBEngine.SetOption(_DBEnginePageTimeout, 5000)
            DBEngine.SetOption(_DBEngineLockDelay, 100)
            DBEngine.SetOption(_DBEngineRecycleLVs, 0)
            ' A zero or negative value leaves the engine's own setting for that option in place.
            If BufferSize > 0 Then DBEngine.SetOption(_DBEngineMaxBufferSize, BufferSize)
            If maxlocksperfile > 0 Then DBEngine.SetOption(_DBEngineMaxLocksPerFile, maxlocksperfile)
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Entry point. It saves the current directory, switches directory and drive to dbLocation for
    ''' the run, and restores both afterwards, also on failure. Errors are logged and reported
    ''' through Status with a leading "!" rather than thrown to the caller.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim dxo() As String
        ' Decoding works on a copy, so the dxTransaction property keeps the raw payload that
        ' UpdateRFCDAO writes to the log on failure.
        Dim dxTrn As String = _dxTransaction
        Dim cwd As String = CurDir()
        Try
            ChDir(dbLocation)
            ' Only drive-letter paths switch drive: "D:\Data" gives ChDrive("D"), while a UNC path
            ' is left to ChDir alone.
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If
            If dxTrn > "" Then
                ' An "RFX:" payload deletes a document instead of posting one. Mid takes up to ten
                ' characters after the prefix as the ID, so "RFX:GIR123" passes "GIR123" and
                ' characters past the tenth are dropped.
                If Mid(dxTrn, 1, 4) = "RFX:" Then
                    deleteRFC(Mid(dxTrn, 5, 10))
                Else
                    ' Decoding order matters: "^" becomes "&" first, then each two-character
                    ' escape becomes its separator, and the result splits into tables. Table 0 is
                    ' the header (pbsO) and table 1 the stock lines (stkO). A payload without a
                    ' second table fails at dxo(1) and ends with an "!" Status.
                    dxTrn = dxTrn.Replace("^", "&")
                    dxTrn = dxTrn.Replace("~~", splitTables)
                    dxTrn = dxTrn.Replace("~_", splitColumns)
                    dxTrn = dxTrn.Replace("~|", splitRows)
                    dxo = dxTrn.Split(splitTables)
                    pbsO = dxo(0).Split(splitRows)
                    stkO = dxo(1).Split(splitRows)
                    If LCase(dbLocation) = "sqlserver" Then
                    Else
                        ' All DAO work, including the transaction, happens inside UpdateRFCDAO.
                        UpdateRFCDAO()
                    End If
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
            ' The drive is restored before the directory, so ChDir applies to the drive that was
            ' current on entry.
            If Mid(cwd, 2, 1) = ":" Then
                ChDrive(Mid(cwd, 1, 1))
            End If
            ChDir(cwd)
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            Status = "!" + ex.Message
            ' After a failure the directory is restored on a best-effort basis. Errors here are
            ' ignored so that Status keeps the original message.
            Try
                If Mid(cwd, 2, 1) = ":" Then ChDrive(Mid(cwd, 1, 1))
                ChDir(cwd)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Points the uid column of each stock line at its current Stktrans row before a reposting. An
    ''' idline value has the form id:type:line, so "GIR55:P:2" gives uidl "GIR55", uidt "P" and uidn
    ''' 2. If GIStkSet still has the line's uid with the same id and line, the uid stands; otherwise
    ''' the IDLine index of Stktrans in PBO.Mdb is searched and its uid copied in. Returns False
    ''' only on an exception, which UpdateRFCDAO turns into an abort before the transaction starts.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        Dim i As Integer, s As String, uidl As String = "", uidt As String = "", uidn As Integer = 0, riddx As Double
        Dim riorsr As Boolean = True
        Dim rso As Recordset
        ' A payload without an idline column needs no remapping.
        If InStr(LCase(stkO(0)), "idline") = 0 Then Return True
        rso = Pbodb.OpenRecordset("Stktrans")
        rso.Index = "IDLine"
        Try
            For i = 1 To stkO.Length - 1
                ' Lines without a positive uid are new lines and are left alone.
                riddx = Val(getO(stkO, i, "uid"))
                If riddx > 0 Then
                    s = Trim(getO(stkO, i, "idline"))
                    ' An idline with fewer than three colon-separated parts throws here, and the
                    ' catch turns that into a False result.
                    uidl = s.Split(":")(0)
                    uidt = s.Split(":")(1)
                    uidn = Val(s.Split(":")(2))
                    ' Only type P or L with a non-blank id and a positive line number is looked
                    ' up; other idline values keep their uid.
                    If Trim(uidl) > "" And uidn > 0 And (uidt = "P" Or uidt = "L") Then
                        GIStkSet.Seek("=", riddx)
                        If GIStkSet.NoMatch Then
                            rso.Seek("=", uidl, uidt, uidn)
                            If rso.NoMatch Then
                                ' A uid of 0 makes StkUpdateDAO add this line as a new row. Exit
                                ' For then ends the pass, so the lines after this one keep the uid
                                ' they arrived with.
                                putO(stkO, i, "uid", 0)
                                Exit For
                            Else
                                putO(stkO, i, "uid", Val(rso.Fields("uid").Value & ""))
                            End If
                        Else
                            ' The uid exists but belongs to another document or line number, so
                            ' the idline key decides which row is meant.
                            If GIStkSet.Fields("id").Value <> uidl Or Not Val(GIStkSet.Fields("lne").Value & "") = uidn Then
                                rso.Seek("=", uidl, uidt, uidn)
                                If rso.NoMatch Then
                                    putO(stkO, i, "uid", 0)
                                    Exit For
                                Else
                                    putO(stkO, i, "uid", Val(rso.Fields("uid").Value & ""))
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            riorsr = False
        End Try
        ' Closed after the Try, so the recordset is released whether or not the loop failed.
        rso.Close()
        Return riorsr
    End Function
    ''' <summary>
    ''' Runs one posting. Header values and dates are read before BeginTrans, so a bad date or a
    ''' missing row fails with nothing to undo. The write steps then run in a fixed order inside one
    ''' transaction, and each signals failure by returning False, which is turned into an exception.
    ''' The catch rolls back only when DBBeginTrans is -1, closes the recordsets, and puts "!" plus
    ''' the message into Status.
    ''' </summary>
    Private Sub UpdateRFCDAO()
        Dim rc As Boolean
        Try
            DBBeginTrans = 0
            OpenRecordsets()
            If _PostingUID > 0 Then
                If Not checkUIDS() Then Throw New Exception("Retrieved transaction ID not found...")
            End If
            ' CsgnList, the area used for stock and numbering, comes from the header, while the
            ' main warehouse code CsgnWH comes from Info.
            CsgnList = getO(pbsO, 1, "CsgnList")
            PBSUser = getO(pbsO, 1, "PBSUser")
            Recall = getO(pbsO, 1, "Recall")
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' Info.PbsDate and the payload DueDate are converted implicitly to Date, so a non-date
            ' value throws here, before any write.
            PBSDateDT = Infoset.Fields("PbsDate").Value
            DueDateDT = getO(pbsO, 1, "DueDate")
            If IsDate(GLInfoset.Fields("GLDate").Value) Then
                GLDateDT = GLInfoset.Fields("GLDate").Value
            End If
            ' The text of Info.CsgnYn is converted to Boolean, so an empty or non-Boolean value
            ' throws before the transaction starts.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            SupplierCode = Trim(getO(pbsO, 1, "SuppCode"))
            Note = Trim(getO(pbsO, 1, "Note"))
            ' From here until CommitTrans, all writes through this engine form one unit, and a
            ' failure in any step below rolls them all back.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Info..."
            ' The order is required. InfoUpdateDAO sets RfcNo and recBatchNo. StkUpdateDAO may
            ' then swap in a stored line's batch and fill an empty RfcNo. PbsupdateDAO writes both
            ' onto the header and sets _TransactionID, and StkDeleteRowsDAO and SupplierUpdateDAO
            ' stamp the same batch.
            If Not InfoUpdateDAO() Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)
            Status = "Updating Products..."
            If Not StkUpdateDAO() Then Throw New Exception("Error- StkUpdateDAO() " & PBS.errorMessage)
            Status = "Updating Transactions..."
            If Not PbsupdateDAO() Then Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)
            If Not StkDeleteRowsDAO() Then Throw New Exception("Error-StkDeleteRows " & PBS.errorMessage)
            Status = "Updating Supplier..."
            If Not SupplierUpdateDAO() Then Throw New Exception("ErrorSupplierUpdate " & PBS.errorMessage)
            Status = "Finalising Update ..."
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            ' A new posting takes the next LastPostingUID. A reposting writes its own UID back
            ' into LastPostingUID only when that is higher than the stored counter.
            If _PostingUID = 0 Then
                ' Worked example: a stored LastPostingUID of 41 gives 42 for a new posting. A
                ' reposting with UID 50 against a stored 45 raises the counter to 50, while UID 40
                ' leaves it at 45.
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)
            Status = "Finalising Update ..."
            ' The flag is cleared before CommitTrans, so a failure in the GL steps after the
            ' commit does not call Rollback on work that is already committed.
            DBBeginTrans = 0
            DBEngine.CommitTrans()
            rc = False
            ' Whether to post to the GL is decided after the commit, from the first GLInfo row; an
            ' empty GLInfo table means no posting. The value goes into the method-local rc, which
            ' hides the field of the same name.
            Dim gro As Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If gro.RecordCount > 0 Then
                gro.MoveFirst()
                rc = gro.Fields("GLDirectUpdate").Value
            End If
            gro.Close()
            ' Recordsets and both databases are closed before UpdateGL runs, and UpdateGL receives
            ' only dbLocation and the transaction ID.
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            If rc Then
                Dim uglo As New UpdateGL
                uglo.dbLocation = dbLocation
                Dim glrc As String = uglo.GLPost(dbLocation, _TransactionID, 0, False)
                ' The stock and supplier changes are already committed here, so a GL result
                ' starting with "!" is only added to the Completed status and is not rolled back.
                If Mid(glrc, 1, 1) = "!" Then
                    Status = "Completed:" & glrc
                Else
                    Status = "Completed..."
                End If

            Else
                Status = "Completed..."
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" + ex.Message
        End Try
    End Sub
    Private Sub UpdateGoodsInSQL()
    End Sub

    ''' <summary>
    ''' Opens PBS.Mdb and PBO.Mdb with dbPwd as password, together with every table recordset the
    ''' run uses. BusInfo.Activated999 decides which file holds PbsTrans and Stktrans, and trn999DB
    ''' records the same choice as a file name for SQL run through Pbsdb with an IN clause. Each
    ''' Index set here is what later Seek calls rely on, and Seek arguments follow the index keys:
    ''' CsgnSet by part then area, PGrphSet by part, year and month.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 Then
            trn999DB = "PBO.MDB"
        Else
            trn999DB = "PBS.MDB"
        End If
        If Not Activated999 Then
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
        ' PboSet always points at PbsTrans in PBO.Mdb, whatever Activated999 holds.
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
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
        ' Info, PBSInfo and BusInfo are read from their first record for the whole run.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
        ' GLInfoset gets no MoveFirst, so UpdateRFCDAO reads GLDate from the record the recordset
        ' is on after opening.
        GLInfoset = Pbsdb.OpenRecordset("GLInfo")
    End Sub
    ''' <summary>
    ''' Closes the recordsets, then both databases. The first failure stops the sequence and leaves
    ''' later objects open; it is logged and False is returned. UpdateRFCDAO and deleteRFC treat
    ''' False as an error on the success path and ignore it on the error path.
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
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns BusInfo.Prefix followed by the next document number. UpdateCounter -1 increments and
    ''' saves the counters and sets recBatchNo; any other value only computes the next values
    ''' without writing. With a CsgnList and BusInfo.CsgnInvoiceNumbers on, the area's own RFCNo and
    ''' Batchno are used when its RFCNo is above zero, otherwise PBSInfo.RFCNo and Info.Recbatchno.
    ''' Example: Prefix "R" and PBSInfo RfcNo 17 with -1 store 18 and return "R18".
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        Dim issueNumber As Double
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnList)
            If Not csgnareaset.NoMatch Then
                If UpdateCounter = -1 Then
                    ' In the area branch only QOI "R" produces a number. Other codes leave the
                    ' number at 0 and recBatchNo unchanged.
                    If QOI = "R" Then
                        ' An area whose RFCNo is 0 or blank falls back to the global counters,
                        ' even though area numbering is switched on.
                        If Val(csgnareaset.Fields("RFCNo").Value & "") > 0 Then
                            EditRec(csgnareaset)
                            csgnareaset.Fields("RFCNo").Value = Val(csgnareaset.Fields("RFCNo").Value & "") + 1
                            issueNumber = Val(csgnareaset.Fields("RFCNo").Value & "")
                            recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                            csgnareaset.Fields("Batchno").Value = recBatchNo
                            UpdateRec(csgnareaset)
                        Else
                            EditRec(Pbsinfoset)
                            Pbsinfoset.Fields("RFCNo").Value = Val(Pbsinfoset.Fields("RFCNo").Value & "") + 1
                            issueNumber = Val(Pbsinfoset.Fields("RFCNo").Value & "")
                            UpdateRec(Pbsinfoset)
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                            Infoset.Fields("Recbatchno").Value = recBatchNo
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                        End If

                    End If
                Else
                    If QOI = "R" Then
                        If Val(csgnareaset.Fields("RFCNo").Value & "") > 0 Then
                            issueNumber = Val(csgnareaset.Fields("RFCNo").Value & "") + 1
                            recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                        Else
                            issueNumber = Val(Pbsinfoset.Fields("RFCNo").Value & "") + 1
                            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                        End If
                    End If
                End If
            Else
                ' An area code without a CsgnArea row gives number 0, so the result is the prefix
                ' followed by "0", and recBatchNo keeps its previous value.
                issueNumber = 0
            End If
        Else
            ' For the global counters with -1, the RfcNo counter moves only for QOI "R", while
            ' Recbatchno moves for every code.
            If UpdateCounter = -1 Then
                If QOI = "R" Then
                    If EditRec(Pbsinfoset) = False Then Throw New Exception("Error EditRec PBSInfo - " & PBS.errorMessage)
                    Pbsinfoset.Fields("RfcNo").Value = Val(Pbsinfoset.Fields("RfcNo").Value & "") + 1
                    issueNumber = Val(Pbsinfoset.Fields("RfcNo").Value & "")
                    If UpdateRec(Pbsinfoset) = False Then Throw New Exception("Error UpdateRec PBSInfo - " & PBS.errorMessage)
                End If
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            Else
                If QOI = "R" Then
                    issueNumber = Val(Pbsinfoset.Fields("RfcNo").Value & "") + 1
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            End If
        End If
        Dim pfx As String = Trim(Businfoset.Fields("Prefix").Value & "")
        ' Str puts a leading space before a non-negative number (" 18"), which Trim removes before
        ' the prefix is joined.
        Dim no As String = Trim(Str(issueNumber))
        Return pfx & no
    End Function
    ''' <summary>
    ''' Sets RfcNo for the run. Recall "E" reuses the number carried in the payload, so no counter
    ''' is used and recBatchNo is not set here. Any other value takes fresh counters through
    ''' NextNumberSeriesDAO with UpdateCounter -1. Exceptions, including those thrown by
    ''' NextNumberSeriesDAO, become a False result with PBS.errorMessage set.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        Try
            Infoset.MoveFirst()
            If Trim(getO(pbsO, 1, "Recall")) = "E" Then
                RfcNo = Trim(getO(pbsO, 1, "RFCNo") & "")
            Else
                RfcNo = NextNumberSeriesDAO("R", -1)
            End If
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Books the document against the supplier. It returns True without changes when InvNo starts
    ''' with "RFC", when SupplierCode has no Supplier row, or when that supplier has NoGL set.
    ''' Otherwise the negated payload Total is added to the supplier's month and year purchase
    ''' values, to one ageing bucket of the bill-to account, and to the SuppGrph row for the due
    ''' month. Example: a Total of 115 adds -115 to each.
    ''' </summary>
    Public Function SupplierUpdateDAO() As Boolean
        Dim Interval As String, PbsInt As Long, DueInt As Long
        Try
            If Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Then Return True
            Suppset.Seek("=", SupplierCode)
            If Not Suppset.NoMatch Then
                If Suppset.Fields("NoGL").Value = False Then
                    If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    Suppset.Fields("PurValMtd").Value = Val(Suppset.Fields("PurValMtd").Value & "") + (Val(getO(pbsO, 1, "Total")) * -1)
                    Suppset.Fields("PurValYtd").Value = Val(Suppset.Fields("PurValYtd").Value & "") + (Val(getO(pbsO, 1, "Total")) * -1)
                    Suppset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)


                    ' The ageing update goes to the Billto account when one is set, otherwise back
                    ' to the same supplier. The purchase-value edit above has already been saved,
                    ' so this is a second, separate edit.
                    If Trim(Suppset.Fields("Billto").Value & "") > "" Then
                        Suppset.Seek("=", Suppset.Fields("Billto").Value & "")
                    Else
                        Suppset.Seek("=", SupplierCode)
                    End If
                    If EditRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    ' Both values count months from year zero: PbsInt comes from the due date and
                    ' DueInt from the posting date. Due in the posting month gives C, one month
                    ' earlier T, two months earlier S, three or more earlier N, and any later
                    ' month F. Example: posting in March 2024 is 24291 and a due date in January
                    ' 2024 is 24289, which is DueInt - 2, so S (SixtyDays).
                    PbsInt = (Year(DueDateDT) * 12) + Month(DueDateDT)
                    DueInt = (Year(PBSDateDT) * 12) + Month(PBSDateDT)
                    Interval = "F"
                    If PbsInt = DueInt Then Interval = "C"
                    If PbsInt = DueInt - 1 Then Interval = "T"
                    If PbsInt = DueInt - 2 Then Interval = "S"
                    If PbsInt <= DueInt - 3 Then Interval = "N"
                    If Interval = "C" Then Suppset.Fields("Current").Value = Val(Suppset.Fields("Current").Value & "") + (Val(getO(pbsO, 1, "Total")) * -1)
                    If Interval = "T" Then Suppset.Fields("ThirtyDays").Value = Val(Suppset.Fields("ThirtyDays").Value & "") + (Val(getO(pbsO, 1, "Total")) * -1)
                    If Interval = "S" Then Suppset.Fields("SixtyDays").Value = Val(Suppset.Fields("SixtyDays").Value & "") + (Val(getO(pbsO, 1, "Total")) * -1)
                    If Interval = "N" Then Suppset.Fields("NinetyDays").Value = Val(Suppset.Fields("NinetyDays").Value & "") + (Val(getO(pbsO, 1, "Total")) * -1)
                    If Interval = "F" Then Suppset.Fields("Future").Value = Val(Suppset.Fields("Future").Value & "") + (Val(getO(pbsO, 1, "Total")) * -1)
                    ' Amounts aged as Future stay out of the supplier Total; every other bucket
                    ' also adds to it.
                    If Not Interval = "F" Then Suppset.Fields("Total").Value = Val(Suppset.Fields("Total").Value & "") + (Val(getO(pbsO, 1, "Total")) * -1)
                    Suppset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
                    Suppset.Fields("BatchNo").Value = recBatchNo
                    If UpdateRec(Suppset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)


                    ' Year and month come from fixed positions of the raw DueDate text, which fits
                    ' dd/mm/yyyy: "15/04/2024" gives Yr 2024 and Mth 4. The product graphs in
                    ' updateProduct take them from DueDateDT instead. Mth and Yr are class fields
                    ' that updateProduct also overwrites.
                    Yr = Val(Mid(getO(pbsO, 1, "DueDate"), 7, 4))
                    Mth = Val(Mid(getO(pbsO, 1, "DueDate"), 4, 2))
                    ' SuppGrph is keyed on the ordering supplier, not the bill-to account. A
                    ' missing supplier/year/month row is created, and Val treats its blank
                    ' PurchVal as 0.
                    SGrphset.Seek("=", SupplierCode, Yr, Mth)
                    If Not SGrphset.NoMatch Then
                        If EditRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                    Else
                        If AddNewRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                        SGrphset.Fields("SuppCode").Value = SupplierCode
                        SGrphset.Fields("Year").Value = Yr
                        SGrphset.Fields("Month").Value = Mth
                    End If
                    SGrphset.Fields("PurchVal").Value = Val(SGrphset.Fields("PurchVal").Value & "") + (Val(getO(pbsO, 1, "Total")) * -1)
                    If UpdateRec(SGrphset) = False Then Throw New Exception("Error SuppUpdate " & PBS.errorMessage)
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Public Function SuppUpdateSQL() As Boolean

        Return True
    End Function
    ''' <summary>
    ''' Writes the PbsTrans header. Recall "E" with a positive header UID edits the existing row
    ''' found through the UID index and throws if there is none; otherwise a new row is added.
    ''' Payload text fields are trimmed, cut to the field size, and written only when non-blank, so
    ''' an edited header keeps its old values for blank inputs. Amounts are stored negated. An
    ''' InvPmt row follows unless the invoice is RFC-prefixed and PBSInfo.RFCFinaliseImmediately is
    ''' off.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean
        'Update the Transaction files with the header of the incoming GI
        Try

            ' The supplier must exist. Suppset stays on it so that NoGL, Phone, Fax and Account
            ' can be read further down.
            Suppset.Seek("=", SupplierCode)
            If Suppset.NoMatch Then Throw New Exception("Error PbsUpdate Supplier: " & SupplierCode & " not Found")


            If Recall = "E" And Val(getO(pbsO, 1, "UID")) > 0 Then
                ' OpenRecordsets sets no index on PbsSet, so the UID index is chosen here before
                ' the Seek.
                PbsSet.Index = "UID"
                PbsSet.Seek("=", Trim(getO(pbsO, 1, "UID")))
                If Not PbsSet.NoMatch Then
                    If EditRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " & PBS.errorMessage)
                Else
                    Throw New Exception("Error PbsUpdate - with UID " & Trim(getO(pbsO, 1, "UID")) & " not found...")
                End If
            Else
                If AddNewRec(PbsSet) = False Then Throw New Exception("!Error PbsUpdate " & PBS.errorMessage)
            End If

            PbsSet.Fields("SuppCode").Value = SupplierCode

            If Trim(getO(pbsO, 1, "BillTo")) > "" Then
                PbsSet.Fields("BillTo").Value = Mid(Trim(getO(pbsO, 1, "BillTo")), 1, PbsSet.Fields("BillTo").Size)
            End If
            If Trim(getO(pbsO, 1, "Name")) > "" Then
                PbsSet.Fields("Name").Value = Mid(Trim(getO(pbsO, 1, "Name")), 1, PbsSet.Fields("Name").Size)
            End If
            If Trim(getO(pbsO, 1, "Address1")) > "" Then
                PbsSet.Fields("Address1").Value = Mid(Trim(getO(pbsO, 1, "Address1")), 1, PbsSet.Fields("Address1").Size)
            End If
            If Trim(getO(pbsO, 1, "Address2")) > "" Then
                PbsSet.Fields("Address2").Value = Mid(Trim(getO(pbsO, 1, "Address2")), 1, PbsSet.Fields("Address2").Size)
            End If
            If Trim(getO(pbsO, 1, "Address3")) > "" Then
                PbsSet.Fields("Address3").Value = Mid(Trim(getO(pbsO, 1, "Address3")), 1, PbsSet.Fields("Address3").Size)
            End If
            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then
                PbsSet.Fields("OrderNo").Value = Mid(Trim(getO(pbsO, 1, "OrderNo")), 1, PbsSet.Fields("OrderNo").Size)
            End If
            If Trim(getO(pbsO, 1, "InvNo")) > "" Then
                PbsSet.Fields("InvNo").Value = Mid(Trim(getO(pbsO, 1, "InvNo")), 1, PbsSet.Fields("InvNo").Size)
            End If
            If Trim(getO(pbsO, 1, "Reference")) > "" Then
                PbsSet.Fields("Reference").Value = Mid(Trim(getO(pbsO, 1, "Reference")), 1, PbsSet.Fields("Reference").Size)
            End If
            If Trim(getO(pbsO, 1, "EnterBy")) > "" Then
                PbsSet.Fields("EnterBy").Value = Mid(Trim(getO(pbsO, 1, "EnterBy")), 1, PbsSet.Fields("EnterBy").Size)
            End If
            If Trim(getO(pbsO, 1, "GLCode")) > "" Then
                PbsSet.Fields("GLCode").Value = Mid(Trim(getO(pbsO, 1, "GLCode")), 1, PbsSet.Fields("GLCode").Size)
            End If
            If Trim(getO(pbsO, 1, "BatchID")) > "" Then
                PbsSet.Fields("BatchID").Value = Left(Trim(getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)
            End If
            If Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" And Pbsinfoset.Fields("RFCFInaliseImmediately").Value = False Then
                PbsSet.Fields("Suspended").Value = True
            Else
                PbsSet.Fields("Suspended").Value = False
            End If
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            ' The ID is "GIR" plus RfcNo, cut to the ID field size; RfcNo "R18" gives "GIRR18".
            ' PostingID and _TransactionID are read back from the field, so they carry the cut
            ' value, which matches the ID StkUpdateDAO wrote on each line.
            PbsSet.Fields("ID").Value = Mid(Trim("GIR" & RfcNo), 1, PbsSet.Fields("ID").Size)
            PbsSet.Fields("RFCNo").Value = RfcNo
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("Trntype").Value = "GI"
            ' Payload amounts are positive and stored negated, so a SubTotal of 100 is saved as
            ' -100. SalesTax fills both SalesTax and GST.
            PbsSet.Fields("SubTotal").Value = (Val(getO(pbsO, 1, "SubTotal")) * -1)
            PbsSet.Fields("NSCOGS").Value = NSCogs
            PbsSet.Fields("Freight").Value = (Val(getO(pbsO, 1, "Freight")) * -1)
            PbsSet.Fields("SalesTax").Value = (Val(getO(pbsO, 1, "SalesTax")) * -1)
            PbsSet.Fields("GST").Value = (Val(getO(pbsO, 1, "SalesTax")) * -1)
            PbsSet.Fields("Total").Value = (Val(getO(pbsO, 1, "Total")) * -1)
            PbsSet.Fields("NoGL").Value = False
            PbsSet.Fields("filestatus").Value = "Y"
            ' For a supplier with NoGL, the whole amount is recorded as paid and the NoGL flag is
            ' set; otherwise the amount is left unpaid.
            If Suppset.Fields("NoGL").Value = False Then
                PbsSet.Fields("Unpaid").Value = (Val(getO(pbsO, 1, "Total")) * -1)
                PbsSet.Fields("Paid").Value = 0
            Else
                PbsSet.Fields("Unpaid").Value = 0
                PbsSet.Fields("Paid").Value = (Val(getO(pbsO, 1, "Total")) * -1)
                PbsSet.Fields("NoGL").Value = True
            End If
            ' The header is marked for the GL only when GL is on in Info, the supplier allows GL,
            ' and the invoice is either not RFC-prefixed or finalised at once by PBSInfo.
            If Infoset.Fields("GLYN").Value = True And Suppset.Fields("NoGL").Value = False And _
                            (Not Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Or Pbsinfoset.Fields("RFCFinaliseImmediately").Value = True) Then
                PbsSet.Fields("GLStatus").Value = "PBS"
                PbsSet.Fields("filestatus").Value = "Y"
                PbsSet.Fields("GLUpdateStock").Value = True
            End If
            PbsSet.Fields("Date").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now
            ' The supplier's phone, fax and account number are copied into the delivery address
            ' fields DelAd1 to DelAd3 when present.
            If Trim(Suppset.Fields("Phone").Value & "") > "" Then
                PbsSet.Fields("DelAd1").Value = Mid(Suppset.Fields("Phone").Value & "", 1, PbsSet.Fields("DelAd1").Size)
            End If
            If Trim(Suppset.Fields("Fax").Value & "") > "" Then
                PbsSet.Fields("DelAd2").Value = Mid(Suppset.Fields("Fax").Value & "", 1, PbsSet.Fields("DelAd2").Size)
            End If
            If Trim(Suppset.Fields("Account").Value & "") > "" Then
                PbsSet.Fields("DelAd3").Value = Mid(Suppset.Fields("Account").Value & "", 1, PbsSet.Fields("DelAd3").Size)
            End If
            PbsSet.Fields("BatchNo").Value = recBatchNo
            If Trim(getO(pbsO, 1, "GLCode")) > "" Then
                PbsSet.Fields("GLCode").Value = Mid(getO(pbsO, 1, "GLCode"), 1, PbsSet.Fields("GLCode").Size)
            End If
            If Trim(PBSUser) > "" Then
                PbsSet.Fields("UserID").Value = Mid(PBSUser, 1, PbsSet.Fields("UserID").Size)
            End If
            PbsSet.Fields("DontPost").Value = False
            ' This later assignment is the one that is saved: any InvNo starting with "RFC" leaves
            ' the header suspended, whatever RFCFinaliseImmediately holds.
            If Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Then
                PbsSet.Fields("Suspended").Value = True
            Else
                PbsSet.Fields("Suspended").Value = False
            End If
            If Trim(Note) > "" Then
                PbsSet.Fields("Message").Value = Left(Note & "", PbsSet.Fields("Message").Size)
            End If
            PbsSet.Fields("EnteredFrom").Value = "RFC"
            PbsSet.Fields("Source").Value = "v12"
            If getO(pbsO, 1, "Reference") > "" Then
                PbsSet.Fields("Reference").Value = getO(pbsO, 1, "Reference")
            End If
            ' With areas in use, Area holds the document's area (CsgnList) and Arrival the main
            ' warehouse. Without areas, Area holds the warehouse code.
            If CsgnYN = True Then
                If CsgnList > "" Then PbsSet.Fields("Area").Value = CsgnList
                If CsgnWH > "" Then PbsSet.Fields("Arrival").Value = CsgnWH
            Else
                If CsgnWH > "" Then PbsSet.Fields("Area").Value = CsgnWH
            End If
            If UpdateRec(PbsSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            ' The InvPmt row uses the same RFC test as the GL marking, but without the GLYN and
            ' NoGL checks. Its Reference is "GI", the supplier code, "-" and the invoice number,
            ' so supplier S01 and invoice 77 give "GIS01-77", cut to the field size.
            If Not Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Or Pbsinfoset.Fields("RFCFInaliseImmediately").Value = True Then
                If AddNewRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
                InvPmtSet.Fields("TrnDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                InvPmtSet.Fields("ApplyDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
                If Trim(getO(pbsO, 1, "BillTo")) > "" Then InvPmtSet.Fields("CustSupp").Value = getO(pbsO, 1, "BillTo")
                If Trim(getO(pbsO, 1, "InvNo")) > "" Then
                    InvPmtSet.Fields("Reference").Value = Mid("GI" & SupplierCode & "-" & Trim(getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Reference").Size)
                End If
                InvPmtSet.Fields("Amount").Value = (Val(getO(pbsO, 1, "Total")) * -1)
                If Trim(getO(pbsO, 1, "InvNo")) > "" Then InvPmtSet.Fields("Invno").Value = Mid(Trim(getO(pbsO, 1, "InvNo")), 1, InvPmtSet.Fields("Invno").Size)
                InvPmtSet.Fields("GST").Value = (Val(getO(pbsO, 1, "SalesTax")) * -1)
                InvPmtSet.Fields("Batch").Value = recBatchNo
                If Trim(getO(pbsO, 1, "GLCode")) > "" Then InvPmtSet.Fields("GLCode").Value = getO(pbsO, 1, "GLCode")
                If UpdateRec(InvPmtSet) = False Then Throw New Exception("Error PbsUpdate " & PBS.errorMessage)
            End If
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    Private Function PbsupdateSQL() As Boolean

        Return True
    End Function
    ''' <summary>
    ''' Adds a signed quantity and value to a product and its related tables. Callers pass negative
    ''' amounts to take goods out and positive amounts to put them back. Stock quantity and average
    ''' cost change only when adjustStock is True and the product is not ZeroStock; purchase totals
    ''' and monthly graphs change in every case. A part without a Product row is skipped. Failures
    ''' throw to the caller's Try; otherwise True is returned.
    ''' </summary>
    Private Function updateProduct(ByVal Part As String _
                                   , ByVal supplied As Double _
                                    , ByVal nett As Double _
                                    , ByVal adjustStock As Boolean _
                                    ) As Boolean
        Dim avecost As Double = 0, priorstkqty As Double = 0, priorstkcost As Double = 0, newstkqty As Double = 0
        Prodset.Seek("=", Part)
        If Not Prodset.NoMatch Then
            If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
            If adjustStock = True And Prodset.Fields("ZeroStock").Value = False Then
                priorstkqty = Val(Prodset.Fields("InstkQty").Value & "")
                priorstkcost = Val(Prodset.Fields("AveCost").Value & "")
                newstkqty = Val(Prodset.Fields("InStkQty").Value & "") + supplied
                avecost = Val(Prodset.Fields("AveCost").Value & "")
                ' avecost becomes the line's unit cost: nett -12 over supplied -2 gives 6. With
                ' supplied 0 the stored AveCost is kept.
                If Not supplied = 0 Then avecost = nett / supplied
                Prodset.Fields("InstkQty").Value = Val(Prodset.Fields("InstkQty").Value & "") + supplied
                ' The cost is blended when the product had at least 1 on hand with a cost and
                ' still has at least 1. Otherwise the line cost is taken only when there was no
                ' cost or the new quantity is exactly 0, and in the remaining cases AveCost stays.
                ' Example: 10 on hand at 5, remove 2 at 6: (10*5 + (-2)*6) / 8 = 4.75.
                If priorstkcost = 0 Or priorstkqty < 1 Or newstkqty < 1 Then
                    If priorstkcost = 0 Or newstkqty = 0 Then
                        Prodset.Fields("AveCost").Value = avecost
                    End If
                Else
                    Prodset.Fields("AveCost").Value = ((priorstkqty * priorstkcost) + (supplied * avecost)) / newstkqty
                End If
            End If
            ' Stock value is recomputed here and again after the area branches, because the area
            ' branch replaces InStkQty.
            Prodset.Fields("InstkVal").Value = Val(Prodset.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
            Prodset.Fields("PurQtyMtd").Value = Val(Prodset.Fields("PurQtyMtd").Value & "") + supplied
            Prodset.Fields("PurQtyYtd").Value = Val(Prodset.Fields("PurQtyYtd").Value & "") + supplied
            Prodset.Fields("PurValMtd").Value = Val(Prodset.Fields("PurValMtd").Value & "") + nett
            Prodset.Fields("PurValYtd").Value = Val(Prodset.Fields("PurValYtd").Value & "") + nett
            ' With area tracking, the ProdCsgn row for this part and CsgnList is edited or
            ' created. It gets the same purchase totals and, under the same stock rule, its own
            ' quantity change.
            If CsgnYN = True Then
                CsgnSet.Seek("=", Part, CsgnList)
                If Not CsgnSet.NoMatch Then
                    If EditRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                Else
                    If AddNewRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    CsgnSet.Fields("Part").Value = Part
                    CsgnSet.Fields("Area").Value = CsgnList
                End If
                CsgnSet.Fields("PurQtyMtd").Value = Val(CsgnSet.Fields("PurQtyMtd").Value & "") + supplied
                CsgnSet.Fields("PurQtyYtd").Value = Val(CsgnSet.Fields("PurQtyYtd").Value & "") + supplied
                CsgnSet.Fields("PurValMtd").Value = Val(CsgnSet.Fields("PurValMtd").Value & "") + nett
                CsgnSet.Fields("PurValYtd").Value = Val(CsgnSet.Fields("PurValYtd").Value & "") + nett
                If adjustStock = True And Prodset.Fields("ZeroStock").Value = False Then CsgnSet.Fields("InstkQty").Value = Val(CsgnSet.Fields("InstkQty").Value & "") + supplied
                CsgnSet.Fields("InstkVal").Value = Val(CsgnSet.Fields("InStkqty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
                ' With SyncLocationQty on, the quantity also moves in ProdLcn. Blank locations are
                ' set to "TBA" first, so updateLcnDAO receives a non-blank location. Stock in the
                ' main warehouse area goes to the product's location, and stock in other areas to
                ' the area's own location.
                If Businfoset.Fields("SyncLocationQty").Value = True Then
                    If adjustStock = True And Prodset.Fields("ZeroStock").Value = False Then
                        If Trim(CsgnSet.Fields("Location").Value & "") = "" Then CsgnSet.Fields("Location").Value = "TBA"
                        If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                        If CsgnList = CsgnWH Then
                            If Not updateLcnDAO(Part, Trim(CsgnList), Trim(Prodset.Fields("Location").Value & ""), supplied) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        Else
                            If Not updateLcnDAO(Part, Trim(CsgnList), Trim(CsgnSet.Fields("Location").Value & ""), supplied) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    End If
                End If
                If UpdateRec(CsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                ' The product quantity becomes the sum of all included area rows rather than a
                ' simple increment. CsgnYN is True in this branch, so getInStkQtyDAO only walks
                ' CsgnSet and Prodset stays on the record being edited; CsgnSet was already saved
                ' above.
                Prodset.Fields("InStkQty").Value = getInStkQtyDAO(Part, "ALL", CsgnYN)
            Else
                If Businfoset.Fields("SyncLocationQty").Value = True Then
                    If Trim(Prodset.Fields("Location").Value & "") = "" Then Prodset.Fields("Location").Value = "TBA"
                    If Not updateLcnDAO(Part, "", Trim(Prodset.Fields("Location").Value & ""), supplied) Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                End If
            End If
            Prodset.Fields("InStkVal").Value = Val(Prodset.Fields("InStkQty").Value & "") * Val(Prodset.Fields("AveCost").Value & "")
            If Pbsinfoset.Fields("ActivePartsOnly").Value = True Then Prodset.Fields("Active").Value = True
            Prodset.Fields("LastModified").Value = PBSDateDT.ToString("dd/MMM/yyyy")
            Prodset.Fields("BatchNo").Value = recBatchNo
            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
            ' Monthly graphs use the due date's month: a due date of 15 Apr 2024 updates the
            ' 2024/4 row for the part and, with areas, the part/area row.
            Mth = Month(DueDateDT)
            Yr = Year(DueDateDT)
            PGrphSet.Seek("=", Part, Yr, Mth)
            If Not PGrphSet.NoMatch Then
                If EditRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
            Else
                If AddNewRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                PGrphSet.Fields("Part").Value = Part
                PGrphSet.Fields("Year").Value = Yr
                PGrphSet.Fields("Month").Value = Mth
            End If
            Qrec(PGrphSet, "PurchQty", "", supplied)
            Qrec(PGrphSet, "PurchVal", "", nett)
            If UpdateRec(PGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
            If CsgnYN = True Then
                CsgnGrphSet.Seek("=", Part, CsgnList, Yr, Mth)
                If Not CsgnGrphSet.NoMatch Then
                    If EditRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                Else
                    If AddNewRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    CsgnGrphSet.Fields("Part").Value = Part
                    CsgnGrphSet.Fields("Area").Value = CsgnList
                    CsgnGrphSet.Fields("Year").Value = Yr
                    CsgnGrphSet.Fields("Month").Value = Mth
                End If
                Qrec(CsgnGrphSet, "PurchQty", "", supplied)
                Qrec(CsgnGrphSet, "PurchVal", "", nett)
                If UpdateRec(CsgnGrphSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
            End If
        End If
        Return True

    End Function
    ''' <summary>
    ''' Set just before each updateProduct call to decide whether that call moves stock quantity and
    ''' average cost.
    ''' </summary>
    Dim adjustRFCStock As Boolean
    ''' <summary>
    ''' Activated999 is read from BusInfo in OpenRecordsets. trn999DB is the file name that SQL
    ''' statements put in their IN clause to reach the PbsTrans and Stktrans tables chosen there.
    ''' </summary>
    Dim Activated999 As Boolean = False, trn999DB As String = ""
    ''' <summary>
    ''' Writes each stock line of the payload as a GI row in Stktrans and moves product stock for
    ''' it. A line with a positive UID whose row still exists is either taken over from another
    ''' document (header UID 0) or has its old effect reversed before the new one is applied (header
    ''' UID positive). The line is then saved as a new or edited row with negated quantities. A
    ''' source line named by ApplyID has its RfcQty raised by the new quantity.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Dim snn As Integer
        Dim wpart As String, wsupp As Single, wnett As Double
        Dim vd, qd As Double, ssn As String
        Dim riorsr As Boolean = False, wdt As Date
        Dim dxid As String = ""
        Dim stmt As String, serialnos() As String, i As Integer, dxstktrans4refused As DAO.Recordset
        Dim sn4refused As String
        Try
            For i = 1 To stkO.Length - 1
                wdt = PBSDateDT
                qd = 0
                vd = 0
                riorsr = False
                ' A line counts when Part or Desc sorts above twenty spaces, as any value with a
                ' non-space character does, or when it carries a UID. Other lines are skipped
                ' entirely.
                If getO(stkO, i, "Part") > Space(20) Or getO(stkO, i, "Desc") > Space(20) Or Val(getO(stkO, i, "UID")) > 0 Then
                    If getO(stkO, i, "Part") > Space(20) Then
                        wpart = getO(stkO, i, "Part")
                        Prodset.Seek("=", wpart)
                        If Not Prodset.NoMatch Then
                            wsupp = Val(getO(stkO, i, "Supp"))
                            wnett = Val(getO(stkO, i, "Nett"))
                            If Val(getO(stkO, i, "UID")) > 0 Then
                                GIStkSet.Seek("=", Val(getO(stkO, i, "UID")))
                                If Not GIStkSet.NoMatch Then
                                    If Val(getO(pbsO, 1, "UID")) = 0 Then
                                        'Whole document needs to be deleted. Keep reference to ID, the delete the document
                                        dxid = Trim(GIStkSet.Fields("ID").Value & "")
                                        ' riorsr marks the line as taken over. Its stock effect
                                        ' stays as it was, so the later updateProduct call and the
                                        ' CommitVal/CommitQty fields are skipped for it. The old
                                        ' row's PackSlip carries over as ApplyID. A row marked
                                        ' "RFC" keeps its own date: its ShipDate when that is a
                                        ' date in a year after 2010, otherwise its DueDate.
                                        riorsr = True
                                        putO(stkO, i, "ApplyID", GIStkSet.Fields("PackSlip").Value & "")
                                        If Trim(GIStkSet.Fields("OrderNo").Value & "") = "RFC" Then
                                            wdt = GIStkSet.Fields("DueDate").Value
                                            If IsDate(GIStkSet.Fields("ShipDate").Value) Then
                                                If Year(GIStkSet.Fields("ShipDate").Value) > 2010 Then
                                                    wdt = GIStkSet.Fields("ShipDate").Value
                                                End If
                                            End If
                                        End If
                                        DeleteRec(GIStkSet)
                                        ' After the row is removed, the old document's header is
                                        ' deleted as well when no other Stktrans rows remain under
                                        ' its ID.
                                        stmt = "Select * from Stktrans in " & trn999DB & " where ID  = '" & sqlText(dxid) & "'"
                                        Dim rsd As DAO.Recordset = Pbsdb.OpenRecordset(stmt)
                                        If rsd.RecordCount = 0 Then
                                            stmt = "Select * from Pbstrans in " & trn999DB & " where ID  = '" & sqlText(dxid) & "'"
                                            Dim rse As DAO.Recordset = Pbsdb.OpenRecordset(stmt)
                                            If rse.RecordCount > 0 Then
                                                rse.MoveFirst()
                                                DeleteRec(rse)
                                            End If
                                            rse.Close()
                                        End If
                                        rsd.Close()
                                    Else
                                        ' On the edit path the stored row's effect is undone
                                        ' first. Stored Supp is negative, so negating it returns
                                        ' goods: Supp -3 at Price 4 gives wsupp -3 and wnett -12,
                                        ' and updateProduct receives +3 and +12. Rows marked
                                        ' "RFC*" never moved stock, so they are reversed without
                                        ' stock, and vd and qd stay 0.
                                        If RfcNo = "" Then RfcNo = Trim(GIStkSet.Fields("RFCNo").Value & "")
                                        wsupp = Val(GIStkSet.Fields("Supp").Value & "")
                                        wnett = (Val(GIStkSet.Fields("Supp").Value & "")) * (Val(GIStkSet.Fields("Price").Value & ""))
                                        If Trim(GIStkSet.Fields("OrderNo").Value & "") = "RFC*" Then
                                            adjustRFCStock = False
                                            wdt = PBSDateDT
                                        Else
                                            adjustRFCStock = True
                                            wdt = GIStkSet.Fields("DueDate").Value
                                            If IsDate(GIStkSet.Fields("ShipDate").Value) Then
                                                If Year(GIStkSet.Fields("ShipDate").Value) > 2010 Then
                                                    wdt = GIStkSet.Fields("ShipDate").Value
                                                End If
                                            End If
                                            vd = wnett
                                            qd = wsupp
                                        End If
                                        updateProduct(Trim(GIStkSet.Fields("Part").Value & ""), wsupp * -1, wnett * -1, adjustRFCStock)
                                        ' The source line this row was returned against has its
                                        ' RfcQty lowered by the stored quantity, so RfcQty 5 with
                                        ' a stored Supp of -3 becomes 2.
                                        If Trim(GIStkSet.Fields("PackSlip").Value & "") > "" Then
                                            stmt = "Select * from Stktrans in " & trn999DB & " where ID  = '" & sqlText(Trim(GIStkSet.Fields("PackSlip").Value & "")) & "' and Part = '" & sqlText(Trim(GIStkSet.Fields("Part").Value & "")) & "'"
                                            Dim rsd As DAO.Recordset = Pbsdb.OpenRecordset(stmt)
                                            If rsd.RecordCount > 0 Then
                                                rsd.MoveLast(0)
                                                rsd.MoveFirst()
                                                EditRec(rsd)
                                                rsd.Fields("RfcQty").Value = Val(rsd.Fields("rfcQty").Value & "") + Val(GIStkSet.Fields("Supp").Value & "")
                                                UpdateRec(rsd)
                                            End If
                                            rsd.Close()
                                        End If
                                    End If
                                End If
                            End If
                            ' The payload values are now applied, and the header's AdjustStock
                            ' flag decides whether this line moves stock. Continuing the example,
                            ' a new Supp of 5 and Nett of 20 give updateProduct -5 and -20.
                            wpart = getO(stkO, i, "Part")
                            wsupp = Val(getO(stkO, i, "Supp"))
                            wnett = Val(getO(stkO, i, "Nett"))
                            If fnTrue(getO(pbsO, 1, "AdjustStock")) = True Then
                                adjustRFCStock = True
                            Else
                                adjustRFCStock = False
                            End If
                            If Not riorsr Then
                                updateProduct(wpart, wsupp * -1, wnett * -1, adjustRFCStock)
                                If adjustRFCStock = True Then
                                End If
                            End If
                        End If
                    End If
                    ' An existing row is reused only when both the line and the header carry a
                    ' positive UID; every other line becomes a new row. Reuse also copies the
                    ' row's stored BatchNo into recBatchNo, so an edited document keeps its batch
                    ' for this write and the later ones.
                    If Val(getO(stkO, i, "UID")) > 0 And Val(getO(pbsO, 1, "UID")) > 0 Then
                        GIStkSet.Seek("=", Val(getO(stkO, i, "UID")))
                        If Not GIStkSet.NoMatch Then
                            If EditRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            recBatchNo = Val(GIStkSet.Fields("BatchNo").Value & "")
                        Else
                            If AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    Else
                        If AddNewRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    End If
                    ' Lines get the same "GIR" & RfcNo ID as the header, and Reference holds the
                    ' supplier code that StkDeleteRowsDAO checks.
                    GIStkSet.Fields("ID").Value() = Mid(Trim("GIR" & RfcNo), 1, GIStkSet.Fields("ID").Size)
                    GIStkSet.Fields("RFCNo").Value() = RfcNo
                    If getO(pbsO, 1, "InvNo") > "" Then
                        GIStkSet.Fields("InvNo").Value() = Mid(getO(pbsO, 1, "InvNo") & "", 1, GIStkSet.Fields("InvNo").Size)
                    End If
                    GIStkSet.Fields("Reference").Value() = SupplierCode
                    GIStkSet.Fields("DueDate").Value() = DueDateDT.ToString("dd/MMM/yyyy")
                    GIStkSet.Fields("Shipdate").Value = wdt.ToString("dd/MMM/yyyy")
                    If getO(pbsO, 1, "OrderNo") > "" Then
                        GIStkSet.Fields("OrderNo").Value() = Mid(getO(pbsO, 1, "OrderNo"), 1, GIStkSet.Fields("OrderNo").Size)
                    End If
                    GIStkSet.Fields("TrnType").Value() = "GI"
                    ' Whatever OrderNo the payload gave, the saved value ends as "RFC" for
                    ' stock-adjusting lines or "RFC*" otherwise. The reversals here and in
                    ' deleteRFC read this marker.
                    If fnTrue(getO(pbsO, 1, "AdjustStock")) = True Then
                        GIStkSet.Fields("OrderNo").Value() = "RFC"
                    Else
                        GIStkSet.Fields("OrderNo").Value() = "RFC*"
                    End If

                    If getO(stkO, i, "Part") > "" Then GIStkSet.Fields("Part").Value() = Trim(getO(stkO, i, "Part"))
                    If getO(stkO, i, "Desc") > "" Then GIStkSet.Fields("Desc").Value() = Trim(Mid(getO(stkO, i, "Desc"), 1, GIStkSet.Fields("Desc").Size))
                    ' Stored quantities and amounts are negated payload values, while Price keeps
                    ' the positive unit cost that reversals multiply by Supp.
                    GIStkSet.Fields("Ord").Value() = Val(getO(stkO, i, "Ord")) * -1
                    GIStkSet.Fields("Supp").Value() = Val(getO(stkO, i, "Supp")) * -1
                    GIStkSet.Fields("Price").Value() = Val(getO(stkO, i, "Cost"))
                    GIStkSet.Fields("SalesTax").Value() = (Val(getO(stkO, i, "SalesTax")) * -1)
                    GIStkSet.Fields("GST").Value() = (Val(getO(stkO, i, "SalesTax")) * -1)
                    GIStkSet.Fields("Nett").Value() = (Val(getO(stkO, i, "Nett")) * -1)
                    If Not riorsr Then
                        ' CommitVal and CommitQty are the payload amounts plus vd and qd (the stored,
                        ' negative amounts), negated.
                        ' vd and qd are non-zero only when a stock-adjusting line was reversed
                        ' above.
                        GIStkSet.Fields("CommitVal").Value() = ((Val(getO(stkO, i, "Nett"))) + vd) * -1
                        ' With the earlier example (new 5 and 20, stored -3 and -12), CommitQty is
                        ' -(5 - 3) = -2 and CommitVal is -(20 - 12) = -8.
                        GIStkSet.Fields("CommitQty").Value() = ((Val(getO(stkO, i, "Supp"))) + qd) * -1
                    End If
                    If Not Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Then
                    End If
                    If Trim(getO(stkO, i, "Part")) > "" Then
                        If Trim(Prodset.Fields("GrpCode").Value & "") > "" Then
                            GIStkSet.Fields("Grpcode").Value() = Mid(Prodset.Fields("GrpCode").Value & "", 1, GIStkSet.Fields("Grpcode").Size)
                        End If
                        If Trim(Prodset.Fields("Location").Value & "") > "" Then
                            GIStkSet.Fields("Location").Value() = Mid(Prodset.Fields("Location").Value & "", 1, GIStkSet.Fields("Location").Size)
                        End If
                        ' For an area other than the main warehouse, the area's own location
                        ' replaces the product location when it has one.
                        If CsgnList > "" And Not CsgnList = CsgnWH Then
                            CsgnSet.Seek("=", Trim(getO(stkO, i, "Part")), CsgnList)
                            If Not CsgnSet.NoMatch Then
                                If Trim(CsgnSet.Fields("Location").Value & "") > "" Then
                                    GIStkSet.Fields("Location").Value() = Mid(Trim(CsgnSet.Fields("Location").Value & ""), 1, GIStkSet.Fields("Location").Size)
                                End If
                            Else

                            End If
                        End If
                        ' Stock snapshots taken after the product update: InStkQty is the total
                        ' over the included areas (or the product quantity without areas), and
                        ' WHQty is the quantity in CsgnList.
                        GIStkSet.Fields("Instkqty").Value = getInStkQtyDAO(getO(stkO, i, "Part"), "ALL", CsgnYN)
                        GIStkSet.Fields("WHQty").Value = getInStkQtyDAO(getO(stkO, i, "Part"), CsgnList, CsgnYN)
                        If getO(stkO, i, "SuppPart") > "" Then
                            GIStkSet.Fields("SuppPart").Value = getO(stkO, i, "SuppPart")
                        End If
                        If Not Val(getO(stkO, i, "Freight")) = 0 Then
                            GIStkSet.Fields("Freight").Value = Val(getO(stkO, i, "Freight"))
                        End If
                    End If

                    If getO(stkO, i, "PKSize") > "" Then
                        GIStkSet.Fields("PackSize").Value = Mid(getO(stkO, i, "PkSize"), 1, GIStkSet.Fields("PackSize").Size)
                    End If
                    If getO(stkO, i, "Reference") > "" Then
                        GIStkSet.Fields("LaybyRef").Value = Mid(getO(stkO, i, "Reference"), 1, GIStkSet.Fields("LaybyRef").Size)
                    End If
                    If getO(stkO, i, "ApplyID") > "" Then
                        GIStkSet.Fields("PackSlip").Value = Mid(getO(stkO, i, "ApplyID"), 1, GIStkSet.Fields("PackSlip").Size)
                    End If
                    ' Lne is the payload row number, so line numbers follow payload order;
                    ' checkUIDS matches the line part of idline against this field.
                    GIStkSet.Fields("Lne").Value = i
                    GIStkSet.Fields("KitUpdated").Value = True
                    If PBSUser > "" Then
                        GIStkSet.Fields("UserID").Value = Mid(PBSUser, 1, GIStkSet.Fields("UserID").Size)
                    End If
                    GIStkSet.Fields("PartsLabour").Value = "P"
                    GIStkSet.Fields("EnteredFrom").Value = "RFC"
                    GIStkSet.Fields("Source").Value = "v12"
                    GIStkSet.Fields("BatchNo").Value = recBatchNo
                    If CsgnYN = True Then
                        If CsgnList > "" Then GIStkSet.Fields("FromArea").Value = CsgnList
                    Else
                        If CsgnWH > "" Then GIStkSet.Fields("FromArea").Value = CsgnWH
                    End If
                    ' With several serials, SerialNo holds the first one followed by "+", so
                    ' "A1,A2,A3" stores "A1+", while SerialNumbers keeps the whole list.
                    ssn = Trim(getO(stkO, i, "SerialNo"))
                    If ssn > "" Then
                        snn = InStr(ssn, ",")
                        If snn > 0 Then
                            GIStkSet.Fields("SerialNo").Value() = Left((Mid(ssn, 1, snn - 1) & "+"), GIStkSet.Fields("SerialNo").Size)
                        Else
                            GIStkSet.Fields("SerialNo").Value() = Left(ssn, GIStkSet.Fields("SerialNo").Size)
                        End If
                        GIStkSet.Fields("SerialNumbers").Value() = Left(ssn, GIStkSet.Fields("SerialNumbers").Size)
                        ' Unless the invoice starts with "RFC", one SerialNumbers record per
                        ' listed serial is removed for this part and supplier. Serials without a
                        ' record are passed over.
                        If Not Mid(getO(pbsO, 1, "InvNo"), 1, 3) = "RFC" Then
                            sn4refused = ""
                            serialnos = ssn.Split(",")
                            For snn = 0 To serialnos.Length - 1
                                sn4refused = "Select * from SerialNumbers where Part = '" & sqlText(Trim(getO(stkO, i, "Part")))
                                sn4refused = sn4refused & "' and SuppCode ='" & sqlText(Trim(getO(pbsO, 1, "SuppCode"))) & "'"
                                sn4refused = sn4refused & " and SerialNumber ='" & sqlText(serialnos(snn)) & "'"
                                dxstktrans4refused = Pbsdb.OpenRecordset(sn4refused)
                                If dxstktrans4refused.RecordCount > 0 Then
                                    dxstktrans4refused.MoveFirst()
                                    DeleteRec(dxstktrans4refused)
                                End If
                                dxstktrans4refused.Close()
                            Next
                        End If
                    End If

                    If UpdateRec(GIStkSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    ' The source line named by ApplyID has RfcQty raised by the new positive
                    ' quantity. Together with the reversal above, a line changed from 3 to 5 nets
                    ' +2.
                    If Trim(getO(stkO, i, "ApplyID")) > "" And Trim(getO(stkO, i, "Part")) > "" Then
                        stmt = "Select * from Stktrans in " & trn999DB & " where id = '" & sqlText(Trim(getO(stkO, i, "ApplyID"))) _
                                                    & "' and part = '" & sqlText(Trim(getO(stkO, i, "Part"))) & "'"
                        Dim dxstktrans4rfc As DAO.Recordset = Pbsdb.OpenRecordset(stmt)
                        If dxstktrans4rfc.RecordCount > 0 Then
                            dxstktrans4rfc.MoveFirst()
                            EditRec(dxstktrans4rfc)
                            dxstktrans4rfc.Fields("RfcQty").Value = Val(dxstktrans4rfc.Fields("rfcQty").Value & "") + wsupp
                            UpdateRec(dxstktrans4rfc)
                        End If
                        dxstktrans4rfc.Close()
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes stock lines listed in the header's DeletedRows as comma-separated UIDs, so "12,15"
    ''' targets rows 12 and 15. A row is processed only when it exists, has TrnType GI and its
    ''' Reference equals the payload SuppCode; others are skipped silently. Each removal first
    ''' returns its stock through updateProduct, using the header's AdjustStock flag rather than the
    ''' row's own marker, and lowers the source line's RfcQty by the stored quantity.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean
        Dim wsupp As Single, wnett As Double
        Dim CL As String
        Dim stmt As String, i As Integer
        If CsgnFrom = "" Then CL = CsgnList Else CL = CsgnList
        Try
            If Trim(getO(pbsO, 1, "DeletedRows")) > "" Then
                Dim sd() As String = Trim(getO(pbsO, 1, "DeletedRows")).Split(",")
                If sd.Length > 0 Then
                    For i = 0 To sd.Length - 1
                        ' Entries that Val reads as 0 or less, such as blanks, are ignored.
                        If Val(sd(i)) > 0 Then
                            GIStkSet.Seek("=", Val(sd(i)))
                            If Not GIStkSet.NoMatch Then
                                If Trim(GIStkSet.Fields("TrnType").Value & "") = "GI" Then
                                    If Trim(GIStkSet.Fields("Reference").Value & "") = Trim(getO(pbsO, 1, "SuppCode")) Then
                                        If Not GIStkSet.NoMatch Then
                                            If RfcNo = "" Then RfcNo = Trim(GIStkSet.Fields("RFCNo").Value & "")
                                            wsupp = Val(GIStkSet.Fields("Supp").Value & "")
                                            wnett = (Val(GIStkSet.Fields("Supp").Value & "")) * (Val(GIStkSet.Fields("Price").Value & ""))
                                            If fnTrue(getO(pbsO, 1, "AdjustStock")) = True Then
                                                adjustRFCStock = True
                                            Else
                                                adjustRFCStock = False
                                            End If
                                            updateProduct(Trim(GIStkSet.Fields("Part").Value & ""), wsupp * -1, wnett * -1, adjustRFCStock)
                                            If Trim(GIStkSet.Fields("PackSlip").Value & "") > "" Then
                                                stmt = "Select * from Stktrans in " & trn999DB & " where ID  = '" & sqlText(Trim(GIStkSet.Fields("PackSlip").Value & "")) & "' and Part = '" & sqlText(Trim(GIStkSet.Fields("Part").Value & "")) & "'"
                                                Dim rsd As DAO.Recordset = Pbsdb.OpenRecordset(stmt)
                                                If rsd.RecordCount > 0 Then
                                                    rsd.MoveLast(0)
                                                    rsd.MoveFirst()
                                                    EditRec(rsd)
                                                    rsd.Fields("RfcQty").Value = Val(rsd.Fields("rfcQty").Value & "") + Val(GIStkSet.Fields("Supp").Value & "")
                                                    UpdateRec(rsd)
                                                End If
                                                rsd.Close()
                                            End If
                                        End If
                                        If DeleteRec(GIStkSet) = False Then Throw New Exception("Error StkDeleteRows " & PBS.errorMessage)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes a whole document by ID. Opening the recordsets and BeginTrans happen before the Try,
    ''' so failures there propagate to ProcessTransaction's handler. Each Stktrans row puts its
    ''' stock back with the stored amounts negated, taking its area, due date and supplier from the
    ''' row so that updateProduct posts to the right area and month, and lowers its source line's
    ''' RfcQty. The PbsTrans header is then deleted by SQL. The posting UID is handled as in
    ''' UpdateRFCDAO, but no supplier balance or GL posting is touched.
    ''' </summary>
    Private Sub deleteRFC(ByVal dxID As String)
        DBBeginTrans = 0
        OpenRecordsets()
        PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
        PBSDateDT = Infoset.Fields("PbsDate").Value
        CsgnYN = Infoset.Fields("CsgnYn").Value & ""
        CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
        DBEngine.BeginTrans()
        DBBeginTrans = -1

        Try
            Dim wpart As String, wsupp As Single, wnett As Single
            Dim stmt As String
            stmt = "Select * from Stktrans in " & trn999DB & " where ID = '" & sqlText(dxID) & "'"
            Dim rsto As DAO.Recordset = Pbsdb.OpenRecordset(stmt)
            If rsto.RecordCount > 0 Then
                rsto.MoveFirst()
                Do Until rsto.EOF
                    ' Rows without a part are deleted without any stock change.
                    If rsto.Fields("Part").Value & "" > Space(20) Then
                        wpart = rsto.Fields("Part").Value & ""
                        ' Stored Supp and Nett are negative, so negating them returns goods: Supp
                        ' -3 and Nett -12 restore 3 units worth 12. Rows marked "RFC*" never moved
                        ' stock and are restored without it.
                        wsupp = -Val(rsto.Fields("Supp").Value & "")
                        wnett = -Val(rsto.Fields("Nett").Value & "")
                        CsgnList = Trim(rsto.Fields("FromArea").Value & "")
                        DueDateDT = rsto.Fields("DueDate").Value & ""
                        SupplierCode = Trim(rsto.Fields("Reference").Value & "")
                        If rsto.Fields("OrderNo").Value & "" = "RFC*" Then adjustRFCStock = False Else adjustRFCStock = True
                        updateProduct(wpart, wsupp, wnett, adjustRFCStock)
                        stmt = "Select * from Stktrans in " & trn999DB & " where Id = '" & sqlText(rsto.Fields("packslip").Value) & "' and Part = '" & sqlText(rsto.Fields("Part").Value) & "'"
                        Dim rsd As DAO.Recordset = Pbsdb.CreateDynaset(stmt)
                        If rsd.RecordCount > 0 Then
                            EditRec(rsd)
                            ' RfcQty minus the negated stored quantity equals RfcQty plus Supp, so
                            ' 5 with Supp -3 becomes 2.
                            rsd.Fields("RfcQty").Value = Val(rsd.Fields("rfcQty").Value & "") - (Val(rsto.Fields("Supp").Value & "") * -1)
                            UpdateRec(rsd)
                        End If
                        rsd.Close()
                    End If
                    ' Deleting the current row and then calling MoveNext walks the whole result
                    ' set.
                    DeleteRec(rsto)
                    rsto.MoveNext()
                Loop
                stmt = "Delete * from PBStrans in " & trn999DB & " where ID = '" & sqlText(dxID) & "'"
                Pbsdb.Execute(stmt)
            End If
            _TransactionID = dxID
            _dxTransaction = "Delete~_" & dxID
            Status = "Finalising Update ..."
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)
            Status = "Finalising Update ..."
            DBBeginTrans = 0
            DBEngine.CommitTrans()
            If Not CloseRecordsets() Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" + ex.Message
        End Try
    End Sub
    Private Function StkUpdateSQL() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returns the next batch number and, with UpdateCounter -1, stores it: Info.Recbatchno 240
    ''' gives 241. When CsgnGI names an area and BusInfo.CsgnInvoiceNumbers is on, that area's
    ''' Batchno is used instead, and an unknown area gives 0. The result is also left in recBatchNo.
    ''' </summary>
    Public Function NextBatchNoDAO(ByVal UpdateCounter As Integer) As Long
        If CsgnGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            csgnareaset.Seek("=", CsgnGI)
            If Not csgnareaset.NoMatch Then
                recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    EditRec(csgnareaset)
                    recBatchNo = Val(csgnareaset.Fields("Batchno").Value & "") + 1
                    csgnareaset.Fields("Batchno").Value = recBatchNo
                    UpdateRec(csgnareaset)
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
    ''' <summary>
    ''' Without areas, the product's InStkQty is returned, which moves Prodset to that part. With
    ''' "ALL", the part's ProdCsgn rows are summed, skipping area codes that contain "#", areas
    ''' without a CsgnArea row and areas marked Exclude: A 4, B# 2 and an excluded C 3 give 4. A
    ''' named area returns that row's quantity, and a blank area gives 0. CsgnSet and csgnareaset
    ''' are left moved.
    ''' </summary>
    Public Function getInStkQtyDAO(ByVal CGPart As String, ByVal Area As String, ByVal CsgnYN As Boolean) As Single
        'Get the Total Inventory available for a part within Customer Groups
        Dim InStkQty As Single = 0
        If CsgnYN = False Then
            Prodset.Seek("=", CGPart)
            If Not Prodset.NoMatch Then
                InStkQty = Val(Prodset.Fields("InStkQty").Value & "")
            End If
        Else
            If UCase(Area) = "ALL" Then
                ' Seeking >= the part with a Null second key lands on the first area row for the
                ' part. The loop ends when the part changes or the recordset runs out.
                CsgnSet.Seek(">=", CGPart, System.DBNull.Value)
                If Not CsgnSet.NoMatch Then
                    Do While Trim(CsgnSet.Fields("Part").Value & "") = Trim(CGPart)
                        'Check that the csgnarea is to be included in Allocation calcs
                        If InStr(CsgnSet.Fields("Area").Value, "#") = 0 Then
                            csgnareaset.Seek("=", CsgnSet.Fields("Area").Value)
                            If Not csgnareaset.NoMatch Then
                                If csgnareaset.Fields("Exclude").Value = False Then
                                    InStkQty = InStkQty + Val(CsgnSet.Fields("InStkQty").Value & "")
                                End If
                            End If
                        End If
                        CsgnSet.MoveNext()
                        If CsgnSet.EOF Then Exit Do
                    Loop
                End If
            ElseIf Area > "" Then
                'Stock for only one area
                CsgnSet.Seek("=", CGPart, Area)
                If Not CsgnSet.NoMatch Then
                    InStkQty = Val(CsgnSet.Fields("InStkQty").Value & "")
                End If
            End If
        End If
        Return InStkQty
    End Function
    ''' <summary>
    ''' Adds qty to the ProdLcn row for the part, area and location, creating the row when missing;
    ''' a blank location does nothing. For a blank area, a row whose area is Null is also accepted.
    ''' LastUpdated takes today's date, not the posting date. The recordset is opened on each call.
    ''' </summary>
    Public Function updateLcnDAO(ByVal Part As String, _
                                 ByVal Area As String, _
                                 ByVal lcn As String, _
                                 ByVal qty As Single) As Boolean
        'Update the ProdLcn table for stock movement
        Try
            If Trim(lcn) = "" Then Return True
            Dim CLS As DAO.Recordset = Pbsdb.OpenRecordset("ProdLcn")
            'Try first to locate it with the specified CsgnArea
            CLS.Index = "Part"
            CLS.Seek("=", Part, Area, lcn)
            If CLS.NoMatch And Area = "" Then CLS.Seek("=", Part, System.DBNull.Value, lcn)
            If Not CLS.NoMatch Then
                If EditRec(CLS) = False Then Throw New Exception("Error UpdateLcn " & PBS.errorMessage)
            Else
                If AddNewRec(CLS) = False Then Throw New Exception("Error UpdateLcn " & PBS.errorMessage)
                CLS.Fields("Part").Value = Part
                CLS.Fields("CsgnArea").Value = Area
                CLS.Fields("Location").Value = lcn
            End If
            CLS.Fields("InStkQty").Value = Val(CLS.Fields("InStkQty").Value & "") + qty
            CLS.Fields("LastUpdated").Value = Now.Date.ToString("dd/MMM/yyyy")
            If UpdateRec(CLS) = False Then Throw New Exception("Error UpdateLcn " & PBS.errorMessage)
            CLS.Close()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the pending edit with up to five attempts. Each failure before the fifth waits through
    ''' Delay and lets the engine idle, and the fifth failure returns False with the message in
    ''' PBS.errorMessage. AddNewRec, EditRec and DeleteRec follow the same pattern and clear
    ''' PBS.errorMessage at the start. With no As clause, the result is an Object holding a Boolean.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Recordset)
        Dim retries As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                Return True
            Catch ex As Exception
                If retries > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False

                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            retries = retries + 1
        Loop
    End Function
    ''' <summary>
    ''' Same five-attempt loop as UpdateRec, around AddNew.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Recordset)
        Dim retries As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If retries > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            retries = retries + 1
        Loop
    End Function
    ''' <summary>
    ''' Same five-attempt loop as UpdateRec, around Edit.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Recordset)
        Dim retries As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If retries > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            retries = retries + 1
        Loop
    End Function
    ''' <summary>
    ''' Same five-attempt loop as UpdateRec, around Delete.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Recordset)
        Dim retries As Integer = 0
        PBS.errorMessage = ""
        Do While True
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If retries > 3 Then
                    PBS.errorMessage = ex.Message
                    Return False
                Else
                    Delay()
                    DBEngine.Idle()
                End If
            End Try
            retries = retries + 1
        Loop
    End Function
    ''' <summary>
    ''' Pauses about 1.1 seconds through wait(1) before a retry.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim s As Integer = Now.TimeOfDay.TotalSeconds
        Do While s = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub
    ''' <summary>
    ''' Sleeps seconds*10+1 times for 100 ms, so wait(1) lasts about 1.1 s and wait(0) about 0.1 s.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        Dim i As Integer = 0
        For i = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub
    ''' <summary>
    ''' Closes a recordset, ignores any error, and returns True in every case.
    ''' </summary>
    Private Function closeRS(ByVal rs As Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Closes a database, ignores any error, and returns True in every case.
    ''' </summary>
    Private Function closeDB(ByVal db As Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Writes a string to a field. Text fields get the trimmed value cut to the field size, or Null
    ''' when blank; other field types receive the string as it is for DAO to convert.
    ''' </summary>
    Private Sub Qtrn(ByRef tbl As Recordset, ByVal fld As String, ByVal Tvalue As String)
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
    ''' Adds qty to a numeric field, with Val treating Null or blank as 0.
    ''' </summary>
    Private Sub Qrec(ByVal tbl As Recordset, ByVal fld As String, ByVal SrchFor As String, ByVal qty As Double)
        tbl.Fields(fld).Value = Val(tbl.Fields(fld).Value & "") + qty
    End Sub
    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal: it's becomes it''s.
    ''' </summary>
    Private Function sqlText(ByVal value As Object) As String
        Return Replace(value & "", "'", "''")
    End Function
End Class
