' Posts a supplier order, received as one encoded text message, into two Access databases through
' DAO inside one DBEngine transaction. ProcessTransaction decodes dxTransaction into a header
' table (pbsO) and a lines table (stkO). UpdateSupplierOrderDAO then opens the recordsets, checks
' a repost's line UIDs or a new order's date and duplicate status, and runs the info, line,
' header, deleted-row, ship-date, supplier and posting-counter steps in a fixed order, rolling
' them back if any step returns False. The steps share state through class fields: the open
' recordsets, SupplierOrdNo, Items and DeleteSOParts. The caller learns the outcome only through
' Status and StatusChanged, where a leading "!" marks an error; recordset edits, additions and
' deletions go through the retry helpers at the end.
Imports Microsoft.VisualBasic.DateAndTime
Imports System.IO
Imports Microsoft.Office.Interop

Class UpdateSupplierOrder
    ''' <summary>
    ''' Raised by the Status setter only when the text differs from the current value, so each
    ''' progress step reaches listeners once. A failure arrives as a message that starts with "!".
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' One engine per instance. Both databases are opened through it, so its BeginTrans,
    ''' CommitTrans and Rollback cover the writes made to PBS.Mdb and PBO.Mdb alike. The options
    ''' chosen in the constructor are applied to this engine.
    ''' </summary>
    Private DBEngine As Microsoft.Office.Interop.Access.Dao.DBEngine = New Microsoft.Office.Interop.Access.Dao.DBEngine
    Private _dbLocation As String
    Private _dxTransaction As String
    Private _Status As String
    Private _PostingUID As Double
    Private _TransactionID As String

    ''' <summary>
    ''' Folder that holds PBS.Mdb and PBO.Mdb. OpenRecordsets appends "\PBS.Mdb" directly, so the
    ''' value is expected without a trailing backslash. It is also passed to PBS.setDBOpenString for
    ''' the duplicate-check query.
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
    ''' Encoded order message that ProcessTransaction decodes. It must be set before that call, and
    ''' it is written in full to the error log when UpdateSupplierOrderDAO fails.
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
    ''' The setter compares before storing. A fresh instance holds Nothing, which VB string
    ''' comparison treats as equal to "", so setting "" first raises nothing. Setting "Updating
    ''' Info..." raises the event, and setting it again does not.
    ''' </summary>
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' PbsupdateDAO sets this to the header ID ("SO" plus the order number) once the header is
    ''' written, so the caller can read it after ProcessTransaction. On a repost, a value already
    ''' present lets NextNumberSeriesDAO hand out the same order number again.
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
    ''' Zero marks a new posting. It gets the server-date and duplicate checks and, on commit, takes
    ''' the next BusInfo LastPostingUID, which is stored back here. A value above zero marks a
    ''' repost: checkUIDS runs, those checks are skipped, and a missing part is an error.
    ''' </summary>
    Public Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    Private trnID As String = ""
    Private Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Private Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Private Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Prodset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private PboSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Suppset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Altset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private ProdCsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private SOInvSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private StkOrderSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private csgnareaset As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Holds -1 (True) only between BeginTrans and the line before CommitTrans. The catch in
    ''' UpdateSupplierOrderDAO tests for -1 to decide whether Rollback is needed.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Private UpdatedRecords As Integer      'Number of records to update 
    Private w As StringWriter
    ''' <summary>
    ''' Decoded rows of the header table and the lines table. The code reads the header from pbsO
    ''' row 1 and the order lines from stkO rows 1 upward; checkUIDS searches row 0 for the text
    ''' "idline".
    ''' </summary>
    Private pbsO() As String, stkO() As String
    Private PBSDateDT As Date
    Private DueDateDT As Date
    Private EntryDateDT As Date
    Private PayDateDT As Date
    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private SupplierDS As New DataSet
    Private s As String, c As String
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    '**** Holding Variables of the Target Document 
    Private Mth As Integer, Yr As Integer
    Private PbsDate As String, DueDate As String, AuthCode As String, Account As Integer
    Private SupplierOrdNo As String, SupplierCode As String
    Private BackOrders As Integer, Scan As Integer, CsgnWH As String, CsgnIE As String, CsgnIEFrom As String
    Private CsgnQty As Single, CsgnYN As Boolean, DontUpdateSupplier As Boolean, UpdateCurrentCost As Boolean
    ''' <summary>
    ''' CsgnList is the consignment area the order is booked to. A non-empty CsgnFrom turns the
    ''' header into a transfer in PbsupdateDAO. Both come from the header row.
    ''' </summary>
    Private Recall As String, CsgnList As String, CsgnFrom As String, PBSUser As String
    Private rc As Boolean, dbOpen As Boolean = False
    Private SubTotal As Double, Freight As Double, SalesTax As Double, PartSalesTax As Double, LabourSalesTax As Double
    Private Total As Double, COGS As Double, NSCOGS As Double, Labour As Double, FreightSalesTax As Double, InvPaid As Double
    Private Invcost As Double, InvProfit As Double
    Private Invlabour As Double, InvParts As Double
    Private CashDiscRate As Double, CashDiscAmount As Double, Commrate As Double, CommAmount As Double, Tendered As Double
    Private Change As Double, PrimaryGSTRate As Single
    ''' <summary>
    ''' Set from the stored BatchNo of the first line on a recalled order, or from the batch counter
    ''' that NextNumberSeriesDAO advances.
    ''' </summary>
    Private recBatchNo As Double
    Private PayDays As Integer, COQT As String, PayDate As String, RetailTax As Single, CurrArea As String
    ''' <summary>
    ''' Items is reset and counted by StkUpdateDAO (lines ordering more than 0.01) and then written
    ''' to the header by PbsupdateDAO, which is why the line step runs first.
    ''' </summary>
    Private KitUpdating As Integer, PromoLine As Integer, Items As Integer, COReference As String
    Private Paymethod As Integer, AllowCashDisc As Integer, BackOrderYN As Integer, DontJump As Integer, Jobactivated As Integer, GSTIncPrice As Boolean
    Private ApplyInvoiceNo As String
    Private InvType As String
    Private LastRODate As String
    Private LastROInvoice As String
    Private EntryDate As String
    Private SalesTaxInc As Single    'Supplier Inc Tax
    Private RoundTo As Single
    Private Note As String
    ''' <summary>
    ''' Comma-separated parts whose SO rows StkDeleteRowsDAO removed. RefreshShipDatesDAO recomputes
    ''' their on-order dates even though they are no longer on the order.
    ''' </summary>
    Private DeleteSOParts As String = ""
    Private PostingID As String
    Public Sub New()
        ' VB's "=" binds tighter than "And", so the engine options are set only when
        ' DBVersion12.ini exists and DBNoSettings.ini does not, both looked up in the
        ' application's base folder.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") = False Then SetACERegistryOverrideOptions()
    End Sub
    ''' <summary>
    ''' Applies up to three DAO engine options. Built-in defaults are used unless the first line of
    ''' DBSettings.ini overrides them. Any failure is logged and swallowed, so construction never
    ''' fails here.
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

            Dim MaxBufferSize As String = "4096"
            Dim LDBLocks As String = ""
            Dim ImplicitCommitSync As String = "yes"

            ' Only the first line of the file is read. An empty file makes ReadLine return
            ' Nothing, which compares as not greater than "", so the defaults stay.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim currentLine As String = ""
                Using fs As FileStream = New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As StreamReader = New StreamReader(fs)
                        currentLine = sr.ReadLine
                        sr.Close()
                    End Using
                End Using
                If currentLine > "" Then
                    Dim ln As Integer = 0
                    ' The line is a comma list of name:value pairs, such as
                    ' "dbMaxBufferSize:8192,dbMaxLocksPerFile:20000". Names are compared in lower
                    ' case but are not trimmed, so a space after a comma stops that pair from
                    ' matching; values are trimmed. Pairs without a colon are ignored.
                    Dim Options() As String = currentLine.Split(",")
                    For ln = 0 To Options.Length - 1
                        If Options(ln).Split(":").Length >= 2 Then
                            If LCase(Options(ln).Split(":")(0)) = "dbmaxbuffersize" Then MaxBufferSize = Trim(Options(ln).Split(":")(1))
                            If LCase(Options(ln).Split(":")(0)) = "dbmaxlocksperfile" Then LDBLocks = Trim(Options(ln).Split(":")(1))
                            If LCase(Options(ln).Split(":")(0)) = "dbimplicitcommitsync" Then ImplicitCommitSync = Trim(Options(ln).Split(":")(1))
                        End If
                    Next
                End If
            End If

            ' ImplicitCommitSync is applied only when it is exactly "yes" or "no" in lower case.
            ' The buffer size is applied whenever it is non-empty, through Val, so a non-numeric
            ' entry becomes 0. The lock limit is applied only above 9500: with the example line,
            ' 20000 is set, while 9000 or an absent entry leaves the engine default.
            If ImplicitCommitSync = "yes" Or ImplicitCommitSync = "no" Then DBEngine.SetOption(dbImplicitCommitSync, ImplicitCommitSync)
            If MaxBufferSize > "" Then DBEngine.SetOption(dbMaxBufferSize, Val(MaxBufferSize))
            If Val(LDBLocks) > 9500 Then DBEngine.SetOption(dbMaxLocksPerFile, Val(LDBLocks))
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Entry point. It decodes the message and hands it to UpdateSupplierOrderDAO. An empty message
    ''' only sets Status. A message with fewer than two tables fails on Documents(1); that error is
    ''' logged and reported through Status with the "!" prefix.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim Documents() As String
        Dim sBody As String
        Try
            sBody = _dxTransaction
            If sBody > "" Then
                ' Escape pairs in the message become the PBS separators. "~~" is replaced before
                ' "~_" and "~|", so an input of "~~|" becomes a table separator followed by a
                ' literal "|".
                sBody = sBody.Replace("^", "&")
                sBody = sBody.Replace("~~", PBS.splitTables)
                sBody = sBody.Replace("~_", PBS.splitColumns)
                sBody = sBody.Replace("~|", PBS.splitRows)
                ' CChar keeps only the first character of each separator string, so the splits
                ' rely on single-character separators. Table 0 is the header and table 1 is the
                ' order lines; any further tables are ignored.
                Documents = sBody.Split(CChar(PBS.splitTables))
                pbsO = Documents(0).Split(CChar(PBS.splitRows))
                stkO = Documents(1).Split(CChar(PBS.splitRows))
                UpdateSupplierOrderDAO()
            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
        End Try

    End Sub
    ''' <summary>
    ''' Used on reposts to re-attach each incoming line to the StkTrans row it came from, by
    ''' rewriting the line's uid in stkO before StkUpdateDAO acts on it. It needs OpenRecordsets to
    ''' have run, because it seeks StkOrderSet on its UID index and PboSet on its ID index.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        ' Nothing is matched when there are no lines, when the first line carries no uid, or when
        ' row 0 has no idline column. In those cases the uids are used exactly as they arrived.
        If stkO.Length = 0 Then Return True
        If Val(PBS.getO(stkO, 1, "uid")) = 0 Then Return True
        If InStr(LCase(stkO(0)), "idline") = 0 Then Return True

        Dim Ok As Boolean = True
        Dim ID As String = ""
        Dim Rqno As String = ""
        Dim BatchNo As String = ""
        Dim BatchIDLine As String = ""
        Dim uid As Double
        Dim s() As String, ln As Integer, lne As Integer = 0
        Dim pbt As Microsoft.Office.Interop.Access.Dao.Recordset
        ' A second StkTrans table recordset on the IDLine index, kept separate from StkOrderSet so
        ' that seeks by ID, request number and line number do not move the UID cursor. It is
        ' closed after the loop whether or not matching failed.
        pbt = Pbodb.OpenRecordset("Stktrans")
        pbt.Index = "IDLine"

        Try
            'Match existing orders With stkO
            For ln = 1 To stkO.Length - 1
                'try to get a uid from the IdLine Field if we have one
                BatchIDLine = Trim(PBS.getO(stkO, ln, "idline"))
                ' An IdLine needs at least three colon-separated parts: ID, request number and
                ' line number. For "SO1234::3" the ID is "SO1234", the request number is blank and
                ' the line is 3. A blank request number is sought as Null, and lines with a blank
                ' ID or a line number of 0 are left unchanged.
                If BatchIDLine.Split(":").Length > 2 Then
                    uid = Val(PBS.getO(stkO, ln, "uid"))
                    If uid > 0 Then        'a uid has already been allocated so it's an update
                        ID = BatchIDLine.Split(":")(0)
                        Rqno = Trim(BatchIDLine.Split(":")(1))
                        lne = CInt(Val(BatchIDLine.Split(":")(2)))
                        If Trim(ID) > "" And lne > 0 Then
                            'do we already have this uid in the recordset ?
                            StkOrderSet.Seek("=", uid)
                            If StkOrderSet.NoMatch Then     'no match for existing UID
                                'look for a Match on ID + Rqno + Lne and put in correct UID instead of replacing
                                If Rqno = "" Then
                                    pbt.Seek("=", ID, System.DBNull.Value, lne)
                                Else
                                    pbt.Seek("=", ID, Rqno, lne)
                                End If
                                If pbt.NoMatch Then
                                    PBS.putO(stkO, ln, "uid", 0)
                                    ' An unmatched line gets UID 0 so it is added as new. Matching
                                    ' goes on with the next line.
                                    Continue For
                                Else   'found ID Line match
                                    PBS.putO(stkO, ln, "uid", Val(pbt!uid & ""))
                                End If
                            Else 'there is an existing uid
                                ' The stored UID still exists but belongs to a different order,
                                ' line number or part. The line is then re-matched by ID, request
                                ' number and line number exactly as for a missing UID, so it does
                                ' not overwrite an unrelated row.
                                If StkOrderSet!id <> ID Or Val(StkOrderSet!lne & "") <> lne Or Trim(StkOrderSet!part & "") <> Trim(PBS.getO(stkO, ln, "part")) Then
                                    If Rqno = "" Then
                                        pbt.Seek("=", ID, System.DBNull.Value, lne)
                                    Else
                                        pbt.Seek("=", ID, Rqno, lne)
                                    End If
                                    If pbt.NoMatch Then
                                        PBS.putO(stkO, ln, "uid", 0)
                                        Continue For
                                    Else
                                        PBS.putO(stkO, ln, "uid", Val(pbt!uid & ""))
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Next
            ' A header with Recall "E" whose ID is no longer in PbsTrans has its ID cleared and
            ' its Recall blanked. UpdateSupplierOrderDAO and InfoUpdateDAO read Recall afterwards,
            ' so the order is posted as new and gets a fresh order number.
            If Trim(PBS.getO(pbsO, 1, "Recall")) = "E" And Trim(PBS.getO(pbsO, 1, "ID")) > "" Then
                PboSet.Seek("=", Trim(PBS.getO(pbsO, 1, "ID")))
                If PboSet.NoMatch Then
                    PBS.putO(pbsO, 1, "ID", 0)
                    PBS.putO(pbsO, 1, "Recall", "")
                End If
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Ok = False
        End Try
        pbt.Close()
        Return Ok
    End Function
#Region "DAO"
    ''' <summary>
    ''' Runs the whole posting. It opens the recordsets, validates, loads header values into fields,
    ''' and then runs the step functions inside one transaction. Each step reports failure by
    ''' returning False with PBS.errorMessage set; the step's message is turned into an exception
    ''' here, so one catch logs it, rolls back and closes everything.
    ''' </summary>
    Private Sub UpdateSupplierOrderDAO()
        Dim mySql As String
        Dim prsTest As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim MenuDate As Date
        Dim rs1 As Microsoft.Office.Interop.Access.Dao.Recordset
        Try
            DBBeginTrans = 0
            OpenRecordsets()
            If _PostingUID > 0 Then
                ' checkUIDS must run before Recall and the other header values are read, because
                ' it can clear the header's Recall and ID.
                If Not checkUIDS() Then Throw New Exception(PBS.errorMessage)
            End If
            PrimaryGSTRate = Val(Pbsinfoset!TaxRateG & "")
            CsgnIE = Trim(PBS.getO(pbsO, 1, "CsgnIE"))
            CsgnIEFrom = Trim(PBS.getO(pbsO, 1, "CsgnIE"))
            CsgnList = Trim(PBS.getO(pbsO, 1, "CsgnList"))
            CsgnFrom = Trim(PBS.getO(pbsO, 1, "CsgnFrom"))
            Recall = Trim(PBS.getO(pbsO, 1, "Recall"))
            Account = Val(PBS.getO(pbsO, 1, "Account"))
            BackOrders = Val(PBS.getO(pbsO, 1, "BackOrders"))
            Scan = Val(PBS.getO(pbsO, 1, "Scan"))
            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            SupplierOrdNo = Trim(PBS.getO(pbsO, 1, "SupplierOrdNo"))

            CsgnWH = Trim(Infoset!CsgnWH & "")
            PbsDate = Trim(Infoset!PbsDate & "")
            CsgnYN = Infoset!CsgnYn & ""
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            GSTIncPrice = Pbsinfoset!GSTIncPrice
            SubTotal = Val(PBS.getO(pbsO, 1, "SubTotal"))
            Freight = Val(PBS.getO(pbsO, 1, "Freight"))
            SalesTax = Val(PBS.getO(pbsO, 1, "SalesTax"))
            Total = Val(PBS.getO(pbsO, 1, "Total"))
            FreightSalesTax = Val(PBS.getO(pbsO, 1, "FreightSalesTax"))

            SupplierCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            Note = Trim(PBS.getO(pbsO, 1, "Note"))
            EntryDate = Infoset!PbsDate
            DueDate = Trim(PBS.getO(pbsO, 1, "ShipDate"))
            EntryDateDT = CDate(Infoset!PbsDate)
            PBSDateDT = CDate(Trim(Infoset!PbsDate & ""))
            ' DueDateDT changes only when ShipDate parses as a date; otherwise it keeps whatever
            ' value the field already holds. The header's DueDate, ShipDate and each line's dates
            ' are all taken from it.
            If IsDate(Trim(PBS.getO(pbsO, 1, "ShipDate"))) Then
                DueDateDT = CDate(Trim(PBS.getO(pbsO, 1, "ShipDate")))
            End If
            COReference = Trim(PBS.getO(pbsO, 1, "COReference"))
            InvType = Trim(PBS.getO(pbsO, 1, "InvType"))
            ' New postings only. If the header's PbsDate differs from the Info table's PbsDate,
            ' for example by one day, the posting stops before any write with a message showing
            ' both dates.
            If _PostingUID = 0 And IsDate(PBS.getO(pbsO, 1, "PbsDate")) = True And IsDate(PBSDateDT) = True Then
                MenuDate = PBS.getO(pbsO, 1, "PbsDate")
                If PBSDateDT <> MenuDate Then Throw New Exception("Server Date: " & PBSDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & MenuDate.ToString("dd/MMM/yyyy"))
            End If

            ' Duplicate guard for new postings. The query takes the latest SO header (highest UID)
            ' for the same due date and supplier. If its BatchID equals the incoming one, the
            ' order is refused. A BatchID of "" or "0" is not greater than "0", so it skips the
            ' check.
            If _PostingUID = 0 Then  ' new transaction
                'Check if the batchID has already been posted...
                mySql = "Select top 1 SuppCode, PackSlip,OrderNo,Total,PbsTime,BatchID from PBO.Pbstrans where duedate = #" & DueDateDT.ToString("dd/MMM/yyyy") & "# "
                mySql &= "and SuppCode ='" & Replace(PBS.getO(pbsO, 1, "SuppCode"), "'", "''") & "' and trntype = 'SO' order By UID Desc"
                mySql = PBS.setDBOpenString(mySql, dbLocation)
                prsTest = Pbsdb.OpenRecordset(mySql)
                If prsTest.RecordCount > 0 Then
                    If Trim(prsTest!SuppCode & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                        If Trim(PBS.getO(pbsO, 1, "BatchID")) > "0" Then
                            If Trim(prsTest!BatchID & "") = Trim(PBS.getO(pbsO, 1, "BatchID")) Then
                                Throw New Exception("Duplicate: This Order has already processed so it was not updated again. If this continues to happen please advise Northgate Systems...")
                            End If
                        End If
                    End If
                End If
                prsTest.Close()
            End If


            ' Everything from the order-number allocation to the BusInfo counter is written inside
            ' this transaction, so a failure in any step leaves neither database changed.
            DBEngine.BeginTrans()
            ' Assigning True to this Integer stores -1, which is the value the catch tests before
            ' calling Rollback.
            DBBeginTrans = True
            DBEngine.Idle()
            Status = "Updating Info..."
            ' The order of steps matters. InfoUpdateDAO sets SupplierOrdNo, which later steps use
            ' in IDs. StkUpdateDAO counts Items before PbsupdateDAO writes them. StkDeleteRowsDAO
            ' fills DeleteSOParts before RefreshShipDatesDAO reads it.
            If InfoUpdateDAO() = False Then Throw New Exception("Error-InfoUpdate " & PBS.errorMessage)
            Status = "Updating Products..."
            If StkUpdateDAO() = False Then Throw New Exception("Error- StkUpdateDAO() " & PBS.errorMessage)
            Status = "Updating Transactions..."
            If PbsupdateDAO() = False Then Throw New Exception("Error-PBSUpdate " & PBS.errorMessage)
            Status = "Updating Deleted Rows..."
            If StkDeleteRowsDAO() = False Then Throw New Exception("Error-StkDeleteRows " & PBS.errorMessage)
            Status = "Updating Ship Dates..."
            ' Runs after the line and delete steps so that the earliest on-order dates are
            ' computed from the StkTrans rows as this posting left them.
            If RefreshShipDatesDAO("SO" & SupplierOrdNo, DeleteSOParts) = False Then Throw New Exception("Error-RefreshShipDatesDAO " & PBS.errorMessage)
            Status = "Updating Supplier..."
            If SupplierUpdateDAO() = False Then Throw New Exception("ErrorSupplierUpdate " & PBS.errorMessage)
            Status = "Finalising Update ..."
            If EditRec(Businfoset) = False Then Throw New Exception("Error EditRec BusInfo - " & PBS.errorMessage)
            ' A new posting takes the next LastPostingUID inside the same transaction. A repost
            ' writes its own UID back when it is higher.
            If _PostingUID = 0 Then
                ' For example, LastPostingUID 41 becomes 42, and 42 becomes this posting's UID,
                ' visible to the caller through PostingUID.
                Businfoset!LastPostingUID = Val(Businfoset!LastPostingUID & "") + 1
                _PostingUID = Businfoset!LastPostingUID
            Else
                If _PostingUID > Val(Businfoset!LastPostingUID & "") Then Businfoset!LastPostingUID = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)
            Status = "Finalising Update ..."
            ' Cleared before CommitTrans so that an error from here on is not followed by a
            ' Rollback of a transaction that has already been committed.
            DBBeginTrans = False
            DBEngine.CommitTrans()

            ' After commit, SO headers for this supplier that have no StkTrans lines are deleted.
            ' The LEFT JOIN gives such headers a count of 0, so an order whose lines were all
            ' removed, for example SO1250, loses its header. This runs outside the transaction,
            ' and errors in the loop are ignored.
            mySql = "select pbstrans.id, count(stktrans.uid) as Lines from pbstrans LEFT join stktrans on pbstrans.id = stktrans.id where pbstrans.suppcode = '" & Replace(SupplierCode, "'", "''") & "' and Pbstrans.TrnType ='SO' group by pbstrans.id"
            rs1 = Pbodb.OpenRecordset(mySql)
            Try
                PboSet.Index = "ID"
                If rs1.RecordCount > 0 Then
                    rs1.MoveFirst()
                    Do While Not rs1.EOF
                        If Val(rs1!Lines & "") = 0 Then
                            PboSet.Seek("=", Trim(rs1!id & ""))
                            If PboSet.NoMatch = False Then
                                DeleteRec(PboSet)
                            End If
                        End If
                        rs1.MoveNext()
                    Loop
                End If
            Catch ex As Exception

            End Try
            rs1.Close()

            If CloseRecordsets() = False Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            Status = "Completed..."
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            ' Rollback happens only while the transaction is open. A failure after commit, such as
            ' in the cleanup query or in closing, leaves the posted data in place and still
            ' reports "!" through Status.
            If DBBeginTrans = -1 Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Opens both databases with the shared password and a table-type recordset per table. Setting
    ''' Index is what makes each later Seek work, so callers must use the key order of these
    ''' indexes. An error here propagates to the caller's catch.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        Suppset = Pbsdb.OpenRecordset("Supplier")
        Prodset = Pbsdb.OpenRecordset("Product")
        Altset = Pbsdb.OpenRecordset("ProdAlt")
        ProdCsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
        SOInvSet = Pbsdb.OpenRecordset("SOInv")
        PboSet = Pbodb.OpenRecordset("PbsTrans")
        StkOrderSet = Pbodb.OpenRecordset("StkTrans")
        csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
        csgnareaset.Index = "Area"
        StkOrderSet.Index = "UID"
        PboSet.Index = "ID"
        SOInvSet.Index = "SOPart"
        Prodset.Index = "Part"
        Suppset.Index = "SuppCode"
        ProdCsgnSet.Index = "Part"
        Altset.Index = "ProdSupp"
        ' Info, PBSInfo and BusInfo are read as single-row settings tables; their first row is
        ' made current so that field reads and edits act on it.
        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub
    ''' <summary>
    ''' closeRS and closeDB swallow their own errors, so a recordset that failed to open, or one
    ''' already closed, does not stop the remaining closes. That is why it is safe to call this from
    ''' the catch after a partial open.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            closeRS(Infoset)
            closeRS(Pbsinfoset)
            closeRS(Businfoset)
            closeRS(Suppset)
            closeRS(Prodset)
            closeRS(Altset)
            closeRS(ProdCsgnSet)
            closeRS(SOInvSet)
            closeRS(PboSet)
            closeRS(StkOrderSet)
            closeRS(csgnareaset)
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A recalled order keeps its number. Only the batch number is read from the first line's
    ''' stored row. Any other order gets a new number from NextNumberSeriesDAO, which advances the
    ''' counters in Info or CsgnArea inside the open transaction.
    ''' </summary>
    Private Function InfoUpdateDAO() As Boolean
        'Update Info table
        Dim UID As Double
        Try
            Infoset.MoveFirst()
            If Trim(PBS.getO(pbsO, 1, "Recall")) > "" Then 'resupply
                If stkO.Length > 1 Then
                    UID = Val(PBS.getO(stkO, 1, "uid"))
                    If UID > 0 Then
                        StkOrderSet.Seek("=", UID)
                        If StkOrderSet.NoMatch = False Then
                            recBatchNo = Val(StkOrderSet!BatchNo & "")
                        End If
                    End If

                End If
            Else
                SupplierOrdNo = NextNumberSeriesDAO("O", -1)
                ' Returns the Info cursor to its first row after NextNumberSeriesDAO has edited
                ' it.
                Infoset.MoveFirst()
            End If
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records the last receiving date and invoice on the supplier, but only when the header
    ''' carries at least one of them; otherwise the supplier row is not touched. A supplier code
    ''' that is not found is not an error.
    ''' </summary>
    Function SupplierUpdateDAO() As Boolean
        Dim PBSDateDT As Date
        Try
            Suppset.Seek("=", SupplierCode)
            If Suppset.NoMatch = False Then
                If Trim(PBS.getO(pbsO, 1, "LastRODate")) > "" Or Trim(PBS.getO(pbsO, 1, "LastROInvoice")) > "" Then
                    If EditRec(Suppset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    If Trim(PBS.getO(pbsO, 1, "LastRODate")) > "" Then
                        ' This local PBSDateDT hides the class field of the same name. A
                        ' LastRODate that is not a date throws on this conversion, so the function
                        ' returns False and the posting rolls back.
                        PBSDateDT = PBS.getO(pbsO, 1, "LastRODate")
                        Suppset!LastRODate = PBSDateDT.ToString("dd/MMM/yyyy")
                    End If
                    If Trim(PBS.getO(pbsO, 1, "LastROInvoice")) > "" Then
                        Suppset!LastROInvoice = Trim(PBS.getO(pbsO, 1, "LastROInvoice"))
                    End If
                    If UpdateRec(Suppset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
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
    ''' Reverses and removes the StkTrans rows whose UIDs the header lists in DeletedRows, undoing
    ''' their on-order quantities on the product and, when consignment is on, on the area row.
    ''' Removed parts are collected in DeleteSOParts for RefreshShipDatesDAO.
    ''' </summary>
    Private Function StkDeleteRowsDAO() As Boolean
        Dim Rows() As String
        Dim Part As String
        Dim ln As Integer
        Dim mcsgnList As String
        Dim OrderFromArea As String
        If CsgnFrom = "" Then
            mcsgnList = CsgnList
        Else
            mcsgnList = CsgnList
        End If
        DeleteSOParts = ""
        Try
            If Trim(PBS.getO(pbsO, 1, "DeletedRows")) > "" Then
                ' DeletedRows is a comma list of StkTrans UIDs. Entries that are 0, non-numeric or
                ' not found are skipped without error.
                Rows = Trim(PBS.getO(pbsO, 1, "DeletedRows")).Split(",")
                If Rows.Length > 0 Then
                    For ln = 0 To Rows.Length - 1
                        If Val(Rows(ln)) > 0 Then
                            StkOrderSet.Seek("=", Val(Rows(ln)))
                            If StkOrderSet.NoMatch = False Then
                                If Trim(StkOrderSet!TrnType & "") = "SO" Then
                                    ' A row is removed only when it is an SO row raised against
                                    ' the same supplier code as this header, so a UID from another
                                    ' order or type cannot be deleted through this list.
                                    If Trim(StkOrderSet!Reference & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                                        If DeleteSOParts > "" Then DeleteSOParts &= ","
                                        DeleteSOParts &= Trim(StkOrderSet!Part & "")
                                        Part = Trim(StkOrderSet!Part & "")
                                        Prodset.Seek("=", Part)
                                        mcsgnList = CsgnList
                                        If Trim(StkOrderSet!FromArea & "") > "" Then
                                            mcsgnList = Trim(StkOrderSet!FromArea & "")
                                        End If
                                        If Prodset.NoMatch = False Then
                                            If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                            ' For example, a product on order for 10 with LastCost
                                            ' 2.50 and a deleted row of 4 becomes 6, with a value
                                            ' of 15. Its month and year SO counts each drop by
                                            ' one.
                                            Prodset!SuppOrdQty = Val(Prodset!SuppOrdQty & "") - Val(StkOrderSet!Ord & "")
                                            Prodset!SuppOrdVal = Val(Prodset!SuppOrdQty & "") * Val(Prodset!LastCost & "")
                                            Prodset!SOTrnMtd = Val(Prodset!SOTrnMtd & "") - 1
                                            Prodset!SOTrnYtd = Val(Prodset!SOTrnYtd & "") - 1
                                            Prodset!LastModified = PBSDateDT.ToString("dd/MMM/yyyy")
                                            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                        End If
                                        If CsgnYN = True Then
                                            ' The area row adjusted is the deleted line's own
                                            ' FromArea when it has one, otherwise the order's
                                            ' CsgnList. Its value is recomputed with the product's
                                            ' LastCost.
                                            ProdCsgnSet.Seek("=", Part, mcsgnList)
                                            If ProdCsgnSet.NoMatch = False Then
                                                If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                                ProdCsgnSet!SuppOrdQty = Val(ProdCsgnSet!SuppOrdQty & "") - Val(StkOrderSet!Ord & "")
                                                ProdCsgnSet!SuppOrdVal = Val(ProdCsgnSet!SuppOrdQty & "") * Val(Prodset!LastCost & "")
                                                If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                            End If
                                        End If
                                        ' The row is deleted last because its Part, Ord and
                                        ' FromArea are read by the adjustments above.
                                        If DeleteRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    End If
                                End If
                            End If
                        End If
                    Next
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
    ''' Writes the PbsTrans header. A recalled order edits its existing header by ID. If that ID is
    ''' missing, the function returns False with a message and no log entry. Any other order adds a
    ''' new header, whose ID and number come from SupplierOrdNo.
    ''' </summary>
    Private Function PbsupdateDAO() As Boolean
        Dim DueDate As Date
        Try
            'Update PBSTrans Table
            If Recall > "" And Trim(PBS.getO(pbsO, 1, "ID")) > "" Then
                PboSet.Seek("=", Trim(PBS.getO(pbsO, 1, "ID")))
                If PboSet.NoMatch Then
                    PBS.errorMessage = "No Matching ID: " & Trim(PBS.getO(pbsO, 1, "ID"))
                    Return False
                Else
                    If EditRec(PboSet) = False Then Throw New Exception("Error EditRec(PboSet) " & PBS.errorMessage)
                End If
            Else
                If AddNewRec(PboSet) = False Then Throw New Exception("Error AddNewRec(PboSet) " & PBS.errorMessage)
            End If

            ' BillTo is decided in three layers: the supplier code, then the supplier's own BillTo
            ' when it has one, then a non-blank BillTo from the header. Each text value is cut to
            ' the field's Size.
            PboSet!SuppCode = Left(SupplierCode, PboSet!SuppCode.Size)
            PboSet!BillTo = SupplierCode
            Suppset.Seek("=", SupplierCode)
            If Suppset.NoMatch = False Then
                If Trim(Suppset!BillTo & "") > "" Then PboSet!Billto = Trim(Suppset!BillTo & "")
            End If
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then PboSet!BillTo = Mid(Trim(PBS.getO(pbsO, 1, "BillTo")), 1, PboSet!BillTo.Size)
            ' Text fields are written only when the header supplies a non-blank value, so on a
            ' recalled order a blank value keeps what is already stored.
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PboSet!Name = Left(Trim(PBS.getO(pbsO, 1, "Name")), PboSet!Name.Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PboSet!Address1 = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PboSet!Address1.Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PboSet!Address2 = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PboSet!Address2.Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PboSet!Address3 = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PboSet!Address3.Size)
            If Trim(PBS.getO(pbsO, 1, "DelNme")) > "" Then PboSet!DelNme = Left(Trim(PBS.getO(pbsO, 1, "DelNme")), PboSet!DelNme.Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd1")) > "" Then PboSet!DelAd1 = Left(Trim(PBS.getO(pbsO, 1, "DelAd1")), PboSet!DelAd1.Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd2")) > "" Then PboSet!DelAd2 = Left(Trim(PBS.getO(pbsO, 1, "DelAd2")), PboSet!DelAd2.Size)
            If Trim(PBS.getO(pbsO, 1, "DelAd3")) > "" Then PboSet!DelAd3 = Left(Trim(PBS.getO(pbsO, 1, "DelAd3")), PboSet!DelAd3.Size)
            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then PboSet!Reference = Left(Trim(PBS.getO(pbsO, 1, "Reference")), PboSet!Reference.Size)
            If Trim(PBS.getO(pbsO, 1, "Ship")) > "" Then PboSet!Ship = Left(Trim(PBS.getO(pbsO, 1, "Ship")), PboSet!Ship.Size)
            If Trim(PBS.getO(pbsO, 1, "EnterBy")) > "" Then PboSet!EnterBy = Left(Trim(PBS.getO(pbsO, 1, "EnterBy")), PboSet!Enterby.Size)
            If Trim(PBS.getO(pbsO, 1, "Status")) > "" Then PboSet!OrderStatus = Left(Trim(PBS.getO(pbsO, 1, "Status")), PboSet!OrderStatus.Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PboSet!BatchID = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PboSet!BatchID.Size)
            ' A recalled order keeps its stored DueDate here; a new header takes DueDateDT.
            ' ShipDate is always refreshed.
            If Recall > "" And Trim(PBS.getO(pbsO, 1, "ID")) > "" Then
            Else
                PboSet!DueDate = DueDateDT
            End If
            PboSet!ShipDate = DueDateDT
            If PBSUser > "" Then PboSet!UserID = Left(PBSUser, PboSet!UserID.Size)
            PboSet!LastModified = PBSDateDT
            If Note > "" Then PboSet!Message = Left(Note & "", PboSet!Message.Size)
            PboSet!OrderNo = SupplierOrdNo
            ' ID is "SO" followed by the order number, such as "SO1241" or "SOA1241" with a
            ' prefix. It is copied to PostingID and TransactionID, so the caller and
            ' NextNumberSeriesDAO see the same value.
            PboSet!Id = "SO" + Trim(SupplierOrdNo)
            PostingID = PboSet!Id
            _TransactionID = PboSet!Id
            PboSet!TrnType = "SO"
            PboSet!SubTotal = Val(SubTotal)
            PboSet!GST = 0
            PboSet!GST = Val(SalesTax)
            PboSet!Total = Val(Total)
            ' Both statements after Then on this single line belong to the If. When Date is still
            ' Null, DueDate is also reset to the server date, replacing the DueDateDT written
            ' above for a new header.
            If IsDBNull(PboSet!Date) Then PboSet!Date = PBSDateDT : PboSet!duedate = PBSDateDT
            PboSet!Pbstime = Now()
            PboSet!Area = CsgnList
            PboSet!Items = Items
            ' A valid header DueDate overrides both earlier assignments, so it always wins when
            ' present.
            If Trim(PBS.getO(pbsO, 1, "DueDate")) > "" Then
                If IsDate(Trim(PBS.getO(pbsO, 1, "DueDate"))) Then PboSet!DueDate = Format(CDate(Trim(PBS.getO(pbsO, 1, "DueDate"))), "dd/MMM/yyyy")
            End If
            If Trim(CsgnList) > "" Then PboSet!Area = CsgnList
            PboSet!EnteredFrom = "SO"
            PboSet!Source = "v12"
            ' A transfer books the header to the source area, records the destination in ToArea
            ' and CustCode, and marks EnteredFrom as "TO" instead of "SO".
            If CsgnFrom > "" Then            'Transfer
                PboSet!Area = CsgnFrom
                PboSet!ToArea = CsgnList
                PboSet!EnteredFrom = "TO"
                PboSet!CustCode = CsgnList
            End If
            If AuthCode > "" Then PboSet!SalesMan = AuthCode
            If UpdateRec(PboSet) = False Then Throw New Exception("Error UpdateRec(PboSet) " & PBS.errorMessage)
            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Processes each order line. It adjusts product and consignment on-order totals, the supplier
    ''' order register (SOInv), the StkTrans order row, and the supplier's alternate-product row. It
    ''' then flags waiting CO, JC and BO lines for the part. A blank-part row with text is stored as
    ''' a text line only. Any failure throws to the catch and returns False.
    ''' </summary>
    Private Function StkUpdateDAO() As Boolean
        Dim ln As Integer
        Dim mcsgnList As String
        Dim OrderFromArea As String
        Dim Part As String
        Dim Ord As Single
        Dim UOM As String
        Dim ConvFactor As Single
        Dim SuppOrdQty As Double
        Dim QtyOrdered As Single
        Dim PriceOrdered As Double
        Dim price As Double
        Dim stkUpdated As Boolean
        Dim SuppPrice As Double
        Dim SuppPart As String
        Dim strsql As String
        Dim TodayStr As Date
        Try


            mcsgnList = CsgnList
            stkUpdated = False
            Dim i As Integer = -1
            Prodset.Index = "Part"
            Items = 0
            For ln = 1 To stkO.Length - 1
                Part = Trim(PBS.getO(stkO, ln, "Part"))
                UOM = Trim(PBS.getO(stkO, ln, "Desc"))
                SuppPart = PBS.getO(stkO, ln, "SuppPart")
                Ord = Val(PBS.getO(stkO, ln, "Ord"))
                SuppPrice = Val(PBS.getO(stkO, ln, "Price"))
                SuppOrdQty = Val(PBS.getO(stkO, ln, "Nett"))
                ' After Trim, any non-empty part compares above twenty spaces, so this separates
                ' product lines from blank-part rows.
                If Part > Space(20) Then
                    If Ord > 0.01 Then Items = Items + 1
                    ' A recalled line with a UID updates its existing row, which must exist.
                    ' Product totals are touched only if part, quantity, price, area or ship date
                    ' changed.
                    If Recall > "" And Val(PBS.getO(stkO, ln, "UID")) > 0 Then
                        StkOrderSet.Seek("=", Val(PBS.getO(stkO, ln, "UID")))
                        If StkOrderSet.NoMatch Then Throw New Exception("Order not found with UID " & Val(PBS.getO(stkO, ln, "UID")))
                        If Part <> Trim(StkOrderSet!Part & "") Or Ord <> Val(StkOrderSet!Ord & "") Or SuppPrice <> Val(StkOrderSet!Price & "") Or mcsgnList <> Trim(StkOrderSet!FromArea & "") Or StkOrderSet!ShipDate <> DueDateDT Then
                            ' OrderFromArea holds the stored row's old part here, so the old
                            ' quantity is taken off the part that was originally ordered, even
                            ' when the line now names another part.
                            OrderFromArea = Trim(StkOrderSet!Part & "")
                            mcsgnList = CsgnList
                            If Trim(StkOrderSet!FromArea & "") > "" Then mcsgnList = Trim(StkOrderSet!FromArea & "")
                            Prodset.Seek("=", OrderFromArea)
                            If Prodset.NoMatch = False Then
                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                ' Old quantity off, then new quantity on. For example, part X on
                                ' order for 20 with a row changing from 5 to 8 goes 20 to 15 to
                                ' 23. The SO counts drop by one and come back by one, leaving them
                                ' unchanged.
                                Prodset!SuppOrdQty = Val(Prodset!SuppOrdQty & "") - Val(StkOrderSet!Ord & "")
                                Prodset!SuppOrdVal = Val(Prodset!SuppOrdQty & "") * Val(Prodset!LastCost & "")
                                Prodset!SOTrnMtd = Val(Prodset!SOTrnMtd & "") - 1
                                Prodset!SOTrnYtd = Val(Prodset!SOTrnYtd & "") - 1
                                Prodset!LastModified = PBSDateDT.ToString("dd/MMM/yyyy")
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                            If CsgnYN = True Then
                                ProdCsgnSet.Seek("=", OrderFromArea, mcsgnList)
                                If ProdCsgnSet.NoMatch = False Then
                                    If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    ProdCsgnSet!SuppOrdQty = Val(ProdCsgnSet!SuppOrdQty & "") - Val(StkOrderSet!Ord & "")
                                    ProdCsgnSet!SuppOrdVal = Val(ProdCsgnSet!SuppOrdQty & "") * Val(Prodset!LastCost & "")
                                    If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                            End If
                            mcsgnList = CsgnList
                            Prodset.Seek("=", Part)
                            If Prodset.NoMatch = False Then
                                If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                Prodset!SuppOrdQty = Val(Prodset!SuppOrdQty & "") + Ord
                                Prodset!SuppOrdVal = Val(Prodset!SuppOrdQty & "") * Val(Prodset!LastCost & "")
                                Prodset!SuppOrdDate = DueDateDT
                                Prodset!LastModified = PBSDateDT.ToString("dd/MMM/yyyy")

                                ' When consignment is on and the part has no row for the area, one
                                ' is added. It starts from an empty on-order quantity that the
                                ' next lines fill in.
                                If CsgnYN = True Then
                                    ProdCsgnSet.Seek("=", Part, mcsgnList)
                                    If ProdCsgnSet.NoMatch = False Then
                                        If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                    Else
                                        AddNewRec(ProdCsgnSet)
                                        ProdCsgnSet!Part = Part
                                        ProdCsgnSet!Area = mcsgnList
                                    End If
                                    ProdCsgnSet!SuppOrdQty = Val(ProdCsgnSet!SuppOrdQty & "") + Ord
                                    ProdCsgnSet!SuppOrdVal = Val(ProdCsgnSet!SuppOrdQty & "") * Val(Prodset!LastCost & "")
                                    ProdCsgnSet!SuppOrdDate = DueDateDT
                                    If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                End If
                                Prodset!SOTrnMtd = Val(Prodset!SOTrnMtd & "") + 1
                                Prodset!SOTrnYtd = Val(Prodset!SOTrnYtd & "") + 1
                                ' With CodefieldasPart set, the supplier part becomes the
                                ' product's Codefield and the current cost always follows the
                                ' order price. Otherwise the cost changes only through the
                                ' preferred-supplier rule below.
                                If Pbsinfoset!CodefieldasPart = True Then
                                    If SuppPart > "" Then
                                        Prodset!Codefield = Left(SuppPart, Prodset!Codefield.Size)
                                    End If
                                    Prodset!CurrCost = SuppPrice
                                End If
                                ' Current cost follows the order price only when this supplier is
                                ' the product's preferred supplier, Info basecost is off, and the
                                ' header's UpdateCurrentCost is 1.
                                If Trim(Prodset!PrefSupp & "") = SupplierCode Then
                                    If Infoset!basecost = False Then
                                        If Val(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = 1 Then
                                            Prodset!CurrCost = SuppPrice
                                        End If
                                    End If
                                End If
                                If Pbsinfoset!ActivePartsOnly = True Then Prodset!Active = True
                                If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                        End If
                    Else    'new line
                        ' New lines always use the order's CsgnList area, because no stored row
                        ' supplies a FromArea.
                        mcsgnList = CsgnList
                        Prodset.Seek("=", Part)
                        If Prodset.NoMatch = False Then
                            If EditRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Prodset!SuppOrdQty = Val(Prodset!SuppOrdQty & "") + Ord
                            Prodset!SuppOrdVal = Val(Prodset!SuppOrdQty & "") * Val(Prodset!LastCost & "")
                            Prodset!SuppOrdDate = DueDateDT
                            Prodset!LastModified = PBSDateDT.ToString("dd/MMM/yyyy")
                            If CsgnYN = True Then
                                ProdCsgnSet.Seek("=", Part, mcsgnList)
                                If ProdCsgnSet.NoMatch = False Then
                                    If EditRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                                Else
                                    AddNewRec(ProdCsgnSet)
                                    ProdCsgnSet!Part = Part
                                    ProdCsgnSet!Area = mcsgnList
                                End If
                                ProdCsgnSet!SuppOrdQty = Val(ProdCsgnSet!SuppOrdQty & "") + Ord
                                ProdCsgnSet!SuppOrdVal = Val(ProdCsgnSet!SuppOrdQty & "") * Val(Prodset!LastCost & "")
                                ProdCsgnSet!SuppOrdDate = DueDateDT
                                If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            End If
                            Prodset!SOTrnMtd = Val(Prodset!SOTrnMtd & "") + 1
                            Prodset!SOTrnYtd = Val(Prodset!SOTrnYtd & "") + 1
                            If Pbsinfoset!CodefieldasPart = True Then
                                If SuppPart > "" Then
                                    Prodset!Codefield = Left(SuppPart, Prodset!Codefield.Size)
                                End If
                                Prodset!CurrCost = SuppPrice
                            End If
                            If Trim(Prodset!PrefSupp & "") = Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                                If Infoset!basecost = False Then
                                    If Val(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = 1 Then
                                        Prodset!CurrCost = SuppPrice
                                    End If
                                End If
                            End If
                            If Pbsinfoset!ActivePartsOnly = True Then Prodset!Active = True
                            If UpdateRec(Prodset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        Else
                            ' On a repost an unknown part stops the posting here. For a new
                            ' posting the seek below throws the same error.
                            If _PostingUID > 0 Then Throw New Exception("Part:" & Part & " not found...")
                        End If
                    End If

                    'update supplier products table 
                    Prodset.Seek("=", Part)
                    If Prodset.NoMatch Then Throw New Exception("Part:" & Part & " not found...")

                    ' The SOInv key is supplier, order number and part, so a part that appears on
                    ' two lines of one order shares a single row, and the later line's quantity,
                    ' price and line number replace the earlier ones.
                    SOInvSet.Seek("=", Trim(PBS.getO(pbsO, 1, "SuppCode")), Trim(SupplierOrdNo), Part)
                    If SOInvSet.NoMatch = False Then
                        If EditRec(SOInvSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    Else
                        If AddNewRec(SOInvSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                    End If
                    SOInvSet!SuppCode = Trim(PBS.getO(pbsO, 1, "SuppCode"))
                    SOInvSet!OrderNumber = Trim(SupplierOrdNo)
                    SOInvSet!Part = Part
                    If Trim(PBS.getO(stkO, ln, "Desc")) > "" Then SOInvSet!Description = Left(PBS.getO(stkO, ln, "Desc"), SOInvSet!Description.Size)
                    If SuppPart > "" Then SOInvSet!SupplierPart = SuppPart
                    ' DateOrdered is set only when the row has none, so recalling the order does
                    ' not move the original order date.
                    If IsDBNull(SOInvSet!DateOrdered) Then SOInvSet!DateOrdered = DueDateDT
                    SOInvSet!QtyOrdered = Ord
                    SOInvSet!PriceOrdered = SuppPrice
                    SOInvSet!Status = "SO"
                    SOInvSet!Lne = ln
                    If UpdateRec(SOInvSet) = False Then Throw New Exception("Error UpdateRec(SOInvSet) " & PBS.errorMessage)
                    'update Order File

                    If PBS.getO(stkO, ln, "Desc") = "Deleted" And Recall > "" And Val(PBS.getO(stkO, ln, "UID")) > 0 Then

                        StkOrderSet.Seek("=", Val(PBS.getO(stkO, ln, "UID")))
                        If StkOrderSet.NoMatch Then Throw New Exception("Order not found with UID " & Val(PBS.getO(stkO, ln, "UID")))
                        If DeleteRec(StkOrderSet) = False Then Throw New Exception("Error DeleteRec(StkOrderSet) " & PBS.errorMessage)
                    Else
                        'If we have reaccessed an existing Supplier Order then it may need to be updated, not added new.
                        '*************************************************************************************
                        If Recall > "" And Val(PBS.getO(stkO, ln, "UID")) > 0 Then
                            StkOrderSet.Seek("=", Val(PBS.getO(stkO, ln, "UID")))
                            If StkOrderSet.NoMatch Then Throw New Exception("Order not found with UID " & Val(PBS.getO(stkO, ln, "UID")))
                            If EditRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate: EditRec(StkOrderSet) " & PBS.errorMessage)
                            OrderFromArea = Trim(StkOrderSet!ShipDate & "")

                        Else
                            ' Lines without a usable UID become new StkTrans rows. Together with
                            ' checkUIDS and MatchOrdersDAO, the UID decides between rewriting and
                            ' adding.
                            If AddNewRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate: AddNewRec(StkOrderSet) " & PBS.errorMessage)
                            OrderFromArea = ""
                        End If

                        StkOrderSet!Id = "SO" + Trim(SupplierOrdNo)
                        StkOrderSet!Part = Part
                        StkOrderSet!Reference = Trim(PBS.getO(pbsO, 1, "SuppCode"))
                        If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then StkOrderSet!RefNote = Left(Trim(PBS.getO(pbsO, 1, "Reference")), StkOrderSet!RefNote.Size)
                        StkOrderSet!OrderNo = Trim(SupplierOrdNo)
                        If IsDBNull(StkOrderSet!DueDate) Then StkOrderSet!DueDate = PBSDateDT
                        If IsDBNull(StkOrderSet!LastComDate) Then StkOrderSet!LastComDate = PBSDateDT
                        StkOrderSet!shipdate = DueDateDT
                        StkOrderSet!DueDate = DueDateDT
                        StkOrderSet!LastModified = PBSDateDT
                        If PBSUser > "" Then StkOrderSet!UserID = Left(PBSUser, StkOrderSet!Userid.Size)
                        StkOrderSet!TrnType = "SO"
                        If SuppPart > "" Then StkOrderSet!SuppPart = Left(SuppPart, StkOrderSet!SuppPart.Size)
                        If Trim(PBS.getO(stkO, ln, "Desc")) > "" Then StkOrderSet!Desc = Left(Trim(PBS.getO(stkO, ln, "Desc")), StkOrderSet!Desc.Size)
                        StkOrderSet!Ord = Ord
                        StkOrderSet!Supp = Val(PBS.getO(stkO, ln, "supp"))
                        StkOrderSet!PreTaxPrice = SuppPrice
                        StkOrderSet!SalesTax = Val(PBS.getO(stkO, ln, "SalesTax"))
                        StkOrderSet!Price = SuppPrice
                        StkOrderSet!Fob = SuppPrice
                        StkOrderSet!Nett = Val(PBS.getO(stkO, ln, "Nett"))
                        If Trim(Prodset!GrpCode & "") > "" Then StkOrderSet!GrpCode = Left(Prodset!GrpCode & "", StkOrderSet!GrpCode.Size)
                        If Trim(Prodset!Location & "") > "" Then StkOrderSet!Location = Left(Prodset!Location & "", StkOrderSet!Location.Size)
                        ' The product's bin location is used unless the order is for a consignment
                        ' area other than the warehouse (CsgnWH) and that area's row has its own
                        ' location.
                        If CsgnList > "" And CsgnList <> CsgnWH Then
                            ProdCsgnSet.Seek("=", Part, CsgnList)
                            If ProdCsgnSet.NoMatch = False Then
                                If Trim(ProdCsgnSet!Location & "") > "" Then StkOrderSet!Location = Left(Trim(ProdCsgnSet!Location & ""), StkOrderSet!Location.Size)
                            End If
                        End If
                        If Trim(PBS.getO(stkO, ln, "PackSlip")) > "" Then StkOrderSet!PackSlip = Left(Trim(PBS.getO(stkO, ln, "PackSlip")), StkOrderSet!PackSlip.Size)
                        StkOrderSet!cutqty = Ord
                        StkOrderSet!RefPrice = SuppPrice
                        ' Prices and quantities are converted to packs when the factor is above 1.
                        ' With PackSize 12, a price of 1.50 and Ord 24, RefPrice becomes 18,
                        ' cutqty 2 and packsize "(12)". With ROUnitQty set, UnitQty 6 and PackSize
                        ' "CTN", RefPrice becomes 9, cutqty 4 and packsize "CTN (6)". A factor of
                        ' 1 or less keeps the unit price and quantity.
                        ConvFactor = Val(Prodset!PackSize & "")
                        UOM = "(" & ConvFactor & ")"
                        If Pbsinfoset!ROUnitQty = True Then
                            ConvFactor = Val(Prodset!UnitQty & "")
                            UOM = Trim(Prodset!packsize & "") & " (" & ConvFactor & ")"
                        End If

                        If ConvFactor > 1 Then
                            StkOrderSet!RefPrice = SuppPrice * ConvFactor
                            If UOM > "" Then StkOrderSet!packsize = Left(UOM, StkOrderSet!packsize.Size)
                            StkOrderSet!cutqty = Ord / ConvFactor
                        End If
                        'Update the alternate part if supll exists.
                        Altset.Seek("=", Part, SupplierCode)
                        If Altset.NoMatch = False Then
                            If Trim(Altset!SuppBCode & "") > "" Then
                                StkOrderSet!AltPart = Left(Altset!SuppBCode & "", StkOrderSet!AltPart.Size)
                            End If
                        End If
                        If CsgnList > "" Then StkOrderSet!FromArea = Left(CsgnList, StkOrderSet!FromArea.Size)
                        StkOrderSet!EnteredFrom = "SO"
                        StkOrderSet!Source = "v12"
                        StkOrderSet!Lne = ln
                        StkOrderSet!PartsLabour = "P"
                        If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate: UpdateRec(StkOrderSet)" & PBS.errorMessage)
                    End If
                    ' Products in subgroup "XX" are not linked to the supplier in ProdAlt. Any
                    ' other product gets its supplier row created, or updated.
                    If UCase(Trim(Prodset!SubGroup & "")) <> "XX" Then
                        'Update supplier in alt product file if exists
                        Altset.Seek("=", Part, SupplierCode)
                        If Altset.NoMatch = False Then
                            If EditRec(Altset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            ' An existing ProdAlt row takes the new price only when
                            ' UpdateCurrentCost is 1, while a new row always starts with the order
                            ' price.
                            If Val(PBS.getO(pbsO, 1, "UpdateCurrentCost")) = 1 Then Altset!SuppFob = SuppPrice
                            If SuppPart > "" Then Altset!SuppPart = Left(SuppPart, Altset!SuppPart.Size)
                            If UpdateRec(Altset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        Else
                            If AddNewRec(Altset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            Altset!SuppCode = Left(SupplierCode, Altset!SuppCode.Size)
                            Altset!SuppProd = Part
                            Altset!SuppFob = SuppPrice
                            If SuppPart > "" Then Altset!SuppPart = Left(SuppPart, Altset!SuppPart.Size)
                            If UpdateRec(Altset) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        End If
                    End If

                    'Update the CO transactions as processed - 

                    If Ord > 0 And InStr(Trim(PBS.getO(stkO, ln, "Reference")), "CO") > 0 Then
                        strsql = ""
                        strsql = "Update stktrans set status = 'O*', Laybyord= '" & Replace(SupplierOrdNo, "'", "''") & "' , "
                        strsql &= " LaybyRef = '" & Replace(SupplierCode, "'", "''") & "' where part = '" & Replace(Part, "'", "''") & "'"
                        strsql &= " and (isnull(status) or status <= 'O') and id like 'CO*'"

                        Pbodb.Execute(strsql)

                    End If
                    If Ord > 0 And InStr(Trim(PBS.getO(stkO, ln, "Reference")), "JC") > 0 Then
                        strsql = "Update stktrans set status = 'O*', Laybyord= '" & Replace(SupplierOrdNo, "'", "''") & "' , "
                        strsql &= " LaybyRef = '" & Replace(SupplierCode, "'", "''") & "' where part = '" & Replace(Part, "'", "''") & "'"
                        strsql &= " and (isnull(status) or status <= 'O') and id like 'JC*'"

                        ' This update runs where job card lines are kept: PBO.Mdb when Activated999
                        ' is set, else PBS.Mdb. All of them are inside the open DBEngine transaction.
                        If Businfoset!Activated999 = True Then Pbodb.Execute(strsql) Else Pbsdb.Execute(strsql)
                    End If
                    If Ord > 0 And InStr(Trim(PBS.getO(stkO, ln, "Reference")), "BO") > 0 Then
                        strsql = "Update stktrans set status = 'O*', Laybyord= '" & Replace(SupplierOrdNo, "'", "''") & "' , "
                        strsql &= " LaybyRef = '" & Replace(SupplierCode, "'", "''") & "' where part = '" & Replace(Part, "'", "''") & "'"
                        strsql &= " and (isnull(status) or status <= 'O') and id like 'BO*'"

                        Pbodb.Execute(strsql)
                    End If
                Else
                    ' For a blank-part row, a non-empty description makes it a text line. A row
                    ' with an existing UID is only re-saved; without one, or when that UID is gone,
                    ' a new SO row is filled in.
                    If UOM > Space(40) Then
                        If Val(PBS.getO(stkO, ln, "UID")) > 0 Then StkOrderSet.Seek("=", Val(PBS.getO(stkO, ln, "UID")))
                        If Val(PBS.getO(stkO, ln, "UID")) > 0 AndAlso StkOrderSet.NoMatch = False Then
                            If EditRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                        Else
                            If AddNewRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
                            StkOrderSet!Id = "SO" + Trim(SupplierOrdNo)
                            StkOrderSet!Part = Part
                            StkOrderSet!Reference = Trim(PBS.getO(pbsO, 1, "SuppCode"))
                            If Trim(PBS.getO(pbsO, 1, "Reference")) > "" Then StkOrderSet!RefNote = Left(Trim(PBS.getO(pbsO, 1, "Reference")), StkOrderSet!RefNote.Size)
                            StkOrderSet!OrderNo = Trim(SupplierOrdNo)
                            If IsDBNull(StkOrderSet!DueDate) Then StkOrderSet!DueDate = PBSDateDT.ToString("dd/MMM/yyyy")
                            StkOrderSet!TrnType = "SO"
                            If Trim(PBS.getO(stkO, ln, "Desc")) > "" Then StkOrderSet!Desc = Left(Trim(PBS.getO(stkO, ln, "Desc")), StkOrderSet!Desc.Size)
                            StkOrderSet!Ord = Ord
                            StkOrderSet!PreTaxPrice = SuppPrice
                            StkOrderSet!SalesTax = Val(PBS.getO(stkO, ln, "SalesTax"))
                            StkOrderSet!Price = SuppPrice
                            StkOrderSet!Fob = SuppPrice
                            StkOrderSet!Nett = Val(PBS.getO(stkO, ln, "Nett"))
                            If CsgnList > "" Then StkOrderSet!FromArea = Left(CsgnList, StkOrderSet!FromArea.Size)
                            StkOrderSet!EnteredFrom = "SO"
                            StkOrderSet!Source = "v12"
                            StkOrderSet!Lne = ln
                            StkOrderSet!PartsLabour = "P"

                        End If
                        If UpdateRec(StkOrderSet) = False Then Throw New Exception("Error StkUpdate " & PBS.errorMessage)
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
    ''' <summary>
    ''' Recomputes each affected part's SuppOrdDate as the earliest due date among all open SO rows
    ''' (Ord above 0) for that part. When CsgnList is set, it does the same for the part's row in
    ''' that area. A part with no open rows gets Null. Errors return False with a "!" message and no
    ''' log entry.
    ''' </summary>
    Private Function RefreshShipDatesDAO(ID As String, Optional ByVal partList As String = "") As Boolean
        Try
            Dim dv As DataView
            Dim dt As DataTable
            Dim part As String = ""
            Dim NewOrdDate As Date
            Dim ODate As Date
            Dim OrdRow As Integer = 0
            Dim Items() As String, i As Integer
            Dim OrdRows() As DataRowView
            Dim OrdRows2() As DataRowView
            Dim prsOrd As Microsoft.Office.Interop.Access.Dao.Recordset
            ' The affected parts are those now on this order's StkTrans rows, plus the deleted
            ' parts passed in partList. A part may appear twice, which only repeats the same
            ' update.
            If ID > "" Then
                prsOrd = Pbodb.OpenRecordset("Select Part from stktrans where ID ='" & Replace(ID, "'", "''") & "'")
                If prsOrd.RecordCount > 0 Then
                    prsOrd.MoveFirst()
                    Do While Not prsOrd.EOF


                        If Trim(prsOrd!Part & "") > "" Then
                            If part > "" Then part &= ","
                            part &= Trim(prsOrd!Part & "")
                        End If
                        prsOrd.MoveNext()
                    Loop
                End If
                prsOrd.Close()
            End If
            If partList > "" Then
                If part > "" Then part &= ","
                part &= partList
            End If
            ' Open SO rows for every order are loaded into memory at once, so each part's earliest
            ' date reflects all of its orders, not only this one.
            prsOrd = Pbodb.OpenRecordset("Select Part,FromArea,DueDate,ShipDate,Ord,ID from Stktrans where ID like 'SO*'  and Ord > 0 order by Part,DueDate")
            dt = CreateDataTableFromRecordset(prsOrd, "stktrans")
            prsOrd.Close()
            dv = dt.DefaultView
            OrdRow = 0
            ' For a Date, Nothing is its minimum value, which serves as the "no date found yet"
            ' marker in the comparisons below.
            ODate = Nothing
            If Trim(part) > "" Then
                Items = Trim(part).Split(",")
                If Items.Length > 0 Then
                    dv.Sort = "Part"
                    For i = 0 To Items.Length - 1
                        ODate = Nothing
                        ' FindRows needs the view sorted on Part first. If a part's rows are due
                        ' one, three and two days ahead, the earliest, one day ahead, is kept.
                        OrdRows = dv.FindRows(Items(i))
                        If OrdRows.Length > 0 Then
                            For OrdRow = 0 To OrdRows.Length - 1
                                If ODate = Nothing Then
                                    ODate = OrdRows(OrdRow).Row!duedate
                                Else
                                    If OrdRows(OrdRow).Row!duedate < ODate Then
                                        ODate = OrdRows(OrdRow).Row!duedate
                                    End If
                                End If
                            Next
                        End If
                        Prodset.Seek("=", Trim(Items(i)))
                        If Prodset.NoMatch = False Then
                            If EditRec(Prodset) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                            ' No open rows remain for the part, for example after its last line
                            ' was deleted, so its on-order date is cleared.
                            If ODate = Nothing Then
                                Prodset!SuppOrdDate = System.DBNull.Value
                            Else
                                Prodset!SuppOrdDate = ODate
                            End If
                            If UpdateRec(Prodset) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                        End If
                    Next

                    ' The view is re-sorted on Part and FromArea so that the two-value FindRows
                    ' can select only this area's rows for the consignment date.
                    If CsgnList > "" Then
                        dv.Sort = "Part,FromArea"
                        For i = 0 To Items.Length - 1
                            ODate = Nothing
                            OrdRows2 = dv.FindRows({Items(i), CsgnList})
                            If OrdRows2.Length > 0 Then
                                For OrdRow = 0 To OrdRows2.Length - 1
                                    If ODate = Nothing Then
                                        ODate = OrdRows2(OrdRow).Row!duedate
                                    Else
                                        If OrdRows2(OrdRow).Row!duedate < ODate Then
                                            ODate = OrdRows2(OrdRow).Row!duedate
                                        End If
                                    End If
                                Next
                            End If

                            'Update the combined Csgn file with the min date
                            ProdCsgnSet.Seek("=", Trim(Items(i) & ""), CsgnList)
                            If ProdCsgnSet.NoMatch = False Then
                                If EditRec(ProdCsgnSet) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                                If ODate = Nothing Then
                                    ProdCsgnSet!SuppOrdDate = System.DBNull.Value
                                Else
                                    ProdCsgnSet!SuppOrdDate = ODate
                                End If
                                If UpdateRec(ProdCsgnSet) = False Then Throw New Exception("Refresh Ship Dates " & PBS.errorMessage)
                            End If
                        Next
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            PBS.errorMessage = "!" & ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the next order number as Prefix followed by the number. With UpdateCounter -1 and
    ''' QOI "O" the counter is advanced; any other UpdateCounter only previews the next number
    ''' without writing. It needs the recordsets from OpenRecordsets. Per-area numbering is used
    ''' when CsgnList is set and BusInfo CsgnInvoiceNumbers is on.
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        Dim NextNo As Double, ThisNo As Double
        If CsgnList > "" And Businfoset!CsgnInvoiceNumbers = True Then
            csgnareaset.Seek("=", CsgnList)
            If csgnareaset.NoMatch = False Then
                If UpdateCounter = -1 Then
                    If QOI = "O" Then
                        ' An area whose own counter is 0 falls back to the shared Info counter and
                        ' batch number, so numbering works before the area has a series of its
                        ' own.
                        If Val(csgnareaset!SuppOrdNo & "") > 0 Then
                            If EditRec(csgnareaset) = False Then Throw New Exception("Error EditRec CsgnArea - " & PBS.errorMessage)
                            csgnareaset!SuppOrdNo = Val(csgnareaset!SuppOrdNo & "") + 1
                            NextNo = Val(csgnareaset!SuppOrdNo & "")
                            recBatchNo = Val(csgnareaset!Batchno & "") + 1
                            csgnareaset!Batchno = recBatchNo
                            ' On a repost, the number already in _TransactionID is reused when it
                            ' is within 100 of the counter. Example: counter 1240 gives 1241, and
                            ' TransactionID "SO1234" gives 1234; the difference is 7, so 1234 is
                            ' returned and the counter keeps the higher 1240.
                            If _PostingUID > 0 And _TransactionID > "" Then
                                ' Mid from position 3 skips the two-character "SO". With Prefix
                                ' "A", "SOA1234" becomes "A1234" and then 1234 once the prefix is
                                ' removed.
                                If Trim(Businfoset!Prefix & "") = "" Then
                                    ThisNo = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    ThisNo = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset!Prefix & ""), ""))
                                End If
                                If Math.Abs(ThisNo - NextNo) < 100 Then
                                    csgnareaset!SuppOrdNo = Math.Max(ThisNo, NextNo - 1)
                                    NextNo = ThisNo
                                End If
                            End If
                            If UpdateRec(csgnareaset) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                        Else
                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                            Infoset!SuppOrdNo = Val(Infoset!SuppOrdNo & "") + 1
                            NextNo = Val(Infoset!SuppOrdNo & "")
                            recBatchNo = Val(Infoset!Recbatchno & "") + 1
                            Infoset!Recbatchno = recBatchNo
                            If _PostingUID > 0 And _TransactionID > "" Then
                                If Trim(Businfoset!Prefix & "") = "" Then
                                    ThisNo = Val(Mid(_TransactionID, 3, 10))
                                Else
                                    ThisNo = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset!Prefix & ""), ""))
                                End If
                                If Math.Abs(ThisNo - NextNo) < 100 Then
                                    Infoset!SuppOrdNo = Math.Max(ThisNo, NextNo - 1)
                                    NextNo = ThisNo
                                End If
                            End If
                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
                        End If

                    End If
                Else
                    If Val(csgnareaset!SuppOrdNo & "") > 0 Then
                        NextNo = Val(csgnareaset!SuppOrdNo & "") + 1
                    Else
                        NextNo = Val(Infoset!SuppOrdNo & "") + 1
                    End If
                End If
            Else
                ' CsgnList names an area that has no CsgnArea row, so the number is 0 and the
                ' result is the prefix followed by "0".
                NextNo = 0
            End If
        Else
            ' Shared-counter mode. Info is edited for any QOI, but only "O" moves the order
            ' counter; another QOI leaves NextNo at 0 while still advancing the batch number.
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & PBS.errorMessage)
                If QOI = "O" Then
                    Infoset!SuppOrdNo = Val(Infoset!SuppOrdNo & "") + 1
                    NextNo = Val(Infoset!SuppOrdNo & "")
                    If _PostingUID > 0 And _TransactionID > "" Then
                        If Trim(Businfoset!Prefix & "") = "" Then
                            ThisNo = Val(Mid(_TransactionID, 3, 10))
                        Else
                            ThisNo = Val(Mid(_TransactionID, 3, 10).Replace(Trim(Businfoset!Prefix & ""), ""))
                        End If
                        ' Another example: counter 1240 with TransactionID "SO1250" gives NextNo
                        ' 1241 and ThisNo 1250, a difference of 9. The counter becomes Max(1250,
                        ' 1240) = 1250 and 1250 is returned. With "SO1500" the difference is 259,
                        ' so 1241 is used.
                        If Math.Abs(ThisNo - NextNo) < 100 Then
                            Infoset!SuppOrdNo = Math.Max(ThisNo, NextNo - 1)
                            NextNo = ThisNo
                        End If
                    End If
                End If
                recBatchNo = Val(Infoset!Recbatchno & "") + 1
                Infoset!Recbatchno = recBatchNo


                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            Else
                If QOI = "O" Then
                    NextNo = Val(Infoset!SuppOrdNo & "") + 1
                End If
            End If

        End If

        ' Str gives a positive number a leading space, which Trim removes. For example, 1241 with
        ' an empty prefix gives "1241", and with prefix "A" gives "A1241".
        Return Trim(Businfoset!Prefix & "") & Trim(Str(NextNo))

    End Function
    ''' <summary>
    ''' Maps tax code letters A to H to the matching PBSInfo rate. Any other code, including a
    ''' lower-case letter, returns 0. The Single rate is returned converted to a String, and
    ''' Pbsinfoset must be open.
    ''' </summary>
    Public Function TaxpcDAO(ByVal Cde As String) As String
        Dim taxrate As Single = 0
        If Cde = "A" Then taxrate = Val(Pbsinfoset!TaxRateA & "")
        If Cde = "B" Then taxrate = Val(Pbsinfoset!TaxRateB & "")
        If Cde = "C" Then taxrate = Val(Pbsinfoset!TaxRateC & "")
        If Cde = "D" Then taxrate = Val(Pbsinfoset!TaxRateD & "")
        If Cde = "E" Then taxrate = Val(Pbsinfoset!TaxRateE & "")
        If Cde = "F" Then taxrate = Val(Pbsinfoset!TaxRateF & "")
        If Cde = "G" Then taxrate = Val(Pbsinfoset!TaxRateG & "")
        If Cde = "H" Then taxrate = Val(Pbsinfoset!TaxRateH & "")
        Return taxrate
    End Function
    ''' <summary>
    ''' Rebuilds line UIDs by part instead of by IdLine. Every UID is first set to "0". Then each
    ''' stored row of the header's ID, taken in line-number order, is given to the first
    ''' still-unmatched line whose StoredPart equals the row's part. Two lines for part X therefore
    ''' take the UIDs of X's first and second stored rows in turn. Stored rows left over are
    ''' ignored.
    ''' </summary>
    Public Function MatchOrdersDAO(ByVal ID As String) As Boolean
        Dim prsOrd As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim mySql As String
        Dim i As Integer
        Try
            For i = 1 To stkO.Length - 1
                PBS.putO(stkO, i, "UID", "0")
            Next
            mySql = "SELECT * FROM stktrans WHERE ID = '" & Replace(Trim(PBS.getO(pbsO, 1, "ID")), "'", "''") & "'" & " order by lne asc"
            prsOrd = Pbodb.CreateDynaset(mySql)
            If prsOrd.RecordCount > 0 Then
                prsOrd.MoveFirst()
                Do While Not prsOrd.EOF
                    For i = 1 To stkO.Length - 1
                        If Trim(PBS.getO(stkO, i, "StoredPart")) = Trim(prsOrd!Part & "") And Val(PBS.getO(stkO, i, "UID")) = 0 Then
                            PBS.putO(stkO, i, "UID", Trim(Val(prsOrd!UID & "")))
                            Exit For
                        End If
                    Next
                    prsOrd.MoveNext()
                Loop

            End If
            prsOrd.Close()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function
#End Region
#Region "Common DAO Routines"
    ''' <summary>
    ''' The four record helpers share one retry pattern. Each clears PBS.errorMessage, then tries
    ''' the DAO call up to five times. Between tries it waits through Delay and calls DBEngine.Idle
    ''' so that locks held elsewhere can clear. The result is a Boolean returned as Object, which
    ''' callers test with "= False".
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ErrCount As Integer = 0
        PBS.errorMessage = ""
TryAgain:
        Try
            tbl.Update()
            Return True
        Catch ex As Exception
            ' ErrCount goes 0, 1, 2, 3 before the test fails, so there are four retries after the
            ' first attempt. After that the last error message is kept for the caller.
            If ErrCount <= 3 Then
                Delay()
                DBEngine.Idle()
                ErrCount += 1
                GoTo TryAgain
            Else
                PBS.errorMessage = ex.Message
                Return False
            End If

        End Try

    End Function
    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ErrCount As Integer = 0
        PBS.errorMessage = ""
TryAgain:
        Try
            tbl.AddNew()
            Return True
        Catch ex As Exception
            If ErrCount <= 3 Then
                Delay()
                DBEngine.Idle()
                ErrCount += 1
                GoTo TryAgain
            Else
                PBS.errorMessage = ex.Message
                Return False
            End If
        End Try

    End Function
    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ErrCount As Integer = 0
        PBS.errorMessage = ""
TryAgain:
        Try
            tbl.Edit()
            Return True
        Catch ex As Exception
            If ErrCount <= 3 Then
                Delay()
                DBEngine.Idle()
                ErrCount += 1
                GoTo TryAgain
            Else
                PBS.errorMessage = ex.Message
                Return False
            End If
        End Try
    End Function
    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim ErrCount As Integer = 0
        PBS.errorMessage = ""
TryAgain:
        Try
            tbl.Delete()
            Return True
        Catch ex As Exception
            If ErrCount <= 3 Then
                Delay()
                DBEngine.Idle()
                ErrCount += 1
                GoTo TryAgain
            Else
                PBS.errorMessage = ex.Message
                Return False
            End If
        End Try
    End Function
    ''' <summary>
    ''' Pauses after a failed DAO call. wait(1) gives about 1.1 seconds. The loop then spins only
    ''' while the fractional TotalSeconds exactly equals the whole number rounded into Time.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim Time As Integer
        Time = Now.TimeOfDay.TotalSeconds
        While Time = Now.TimeOfDay.TotalSeconds
        End While
    End Sub
    ''' <summary>
    ''' The loop runs from 0 to seconds × 10 inclusive, so one second gives eleven sleeps of 100 ms.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        Dim i As Integer
        For i = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub
    ''' <summary>
    ''' Errors from Close, including those on a recordset that is Nothing or already closed, are
    ''' swallowed, so the function reports True whatever happens.
    ''' </summary>
    Private Function closeRS(rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function
    Private Function closeDB(db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Copies a DAO recordset into a DataTable so that RefreshShipDatesDAO can sort it and search
    ''' it with a DataView. Columns are typed by DAO field type code: 8 becomes DateTime, 4 to 7
    ''' become Double, 1 becomes Boolean, and 10 and every other code become String.
    ''' </summary>
    Friend Function CreateDataTableFromRecordset(rs As Microsoft.Office.Interop.Access.Dao.Recordset, tblName As String) As DataTable
        Dim dt As New DataTable(tblName)
        Dim dr As DataRow
        Dim stopWatch As Stopwatch = New Stopwatch()
        stopWatch.Start()
        For Each fld In rs.Fields
            Dim fldtype As Integer = fld.Type
            Dim fldName As String = fld.Name
            Dim dc As New DataColumn(fldName)
            dc.DataType = Type.GetType("System.String")
            If fldtype = 10 Then
                dc.DataType = Type.GetType("System.String")
            ElseIf fldtype = 8 Then
                dc.DataType = Type.GetType("System.DateTime")
            ElseIf fldtype = 4 Or fldtype = 5 Or fldtype = 6 Or fldtype = 7 Then
                dc.DataType = Type.GetType("System.Double")
            ElseIf fldtype = 1 Then
                dc.DataType = Type.GetType("System.Boolean")
            End If
            dc.ColumnName = fldName
            dt.Columns.Add(dc)
        Next

        'Get everything in memory at once.
        With rs
            If .RecordCount > 0 Then
                ' MoveLast makes RecordCount the full row count before GetRows is asked for that
                ' many rows. The cursor then returns to the start so that GetRows reads from the
                ' first row.
                .MoveLast(0)
                .MoveFirst()
                Dim AllRows As New Object, lnRow As Integer
                Dim Rows As Integer = .RecordCount
                Dim Columns As Integer = .Fields.Count
                Dim col As Integer
                If Rows > 0 Then
                    .MoveFirst()
                    ' GetRows returns a two-dimensional array indexed as field then row, hence
                    ' AllRows(col, lnRow). Column positions match because the DataTable columns
                    ' were added in the recordset's field order.
                    AllRows = .GetRows(Rows)
                    For lnRow = 0 To Rows - 1
                        dr = dt.NewRow
                        For col = 0 To Columns - 1
                            dr(col) = AllRows(col, lnRow)
                        Next
                        dt.Rows.Add(dr)
                    Next
                End If
            End If
        End With
        stopWatch.Stop()
        Return dt
    End Function
#End Region
End Class
