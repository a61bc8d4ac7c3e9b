' Posts one discount transaction into Access databases through DAO, either as a customer credit
' (discount allowed) or as a supplier discount-received entry, and can then pass the posting to
' UpdateGL. A caller sets dbLocation and dxTransaction (and optionally PostingUID), listens to
' StatusChanged and calls ProcessTransaction, which decodes the delimited payload into row arrays
' and runs UpdateDiscount. UpdateDiscount opens every recordset, wraps the posting and the BusInfo
' posting-UID update in one engine transaction, commits, closes, and reports through Status, where
' a leading '!' marks failure. The posting methods share class-level fields such as recBatchNo and
' the consignment area strings, so the numbering calls must run before the values they set are
' written. Record writes go through wrappers that pause and retry on failure.
Imports System.IO
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Drawing
Imports Microsoft.Office.Interop.Access

''' <summary>
''' Recordsets, database handles and working values live in instance fields, and each run overwrites
''' them; ProcessTransaction is the entry point, and the constructor may tune engine options first.
''' </summary>
Friend Class UpdateDiscount
    ''' <summary>
    ''' Raised from the Status setter only when the text changes; it carries progress messages or
    ''' '!'-prefixed errors.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
#Region "Properties"
    ''' <summary>
    ''' The single engine whose transaction, options and Idle calls every method shares; the
    ''' databases opened from it take part in BeginTrans and CommitTrans.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine
    Private _dbLocation As String
    ''' <summary>
    ''' Folder that holds PBS.Mdb and PBO.Mdb; ProcessTransaction also makes it the current
    ''' directory and drive while it runs.
    ''' </summary>
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(value As String)
            _dbLocation = value
        End Set
    End Property

    Private _dxTransaction As String
    ''' <summary>
    ''' Encoded payload whose tables, rows and columns are separated by the escape pairs that
    ''' ProcessTransaction decodes; its first table feeds pbsO.
    ''' </summary>
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(value As String)
            _dxTransaction = value
        End Set
    End Property

    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(value As String)
            ' Compared before storing so a repeated message raises no event; the first value is
            ' compared against Nothing, which VB treats as an empty string.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property


    Private _TransactionID As String
    ''' <summary>
    ''' Overwritten during posting with the new PbsTrans ID, which UpdateDiscount then passes to
    ''' UpdateGL.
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
    ''' Zero asks UpdateDiscount to allocate the next BusInfo LastPostingUID; any other value is
    ''' kept and can raise the stored counter.
    ''' </summary>
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(value As Double)
            _PostingUID = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Row arrays split from the payload's first and second tables; getO(pbsO, 1, name) reads named
    ''' columns from them.
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String
    Dim DueDateDT As Date
    Dim PbsDateDT As Date
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False
    Dim Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database
    Dim Infoset As DAO.Recordset
    Dim Pbsinfoset As DAO.Recordset
    Dim Businfoset As DAO.Recordset
    Dim GLInfoSet As DAO.Recordset
    Dim InvPmtSet As DAO.Recordset
    Dim CustSet As DAO.Recordset
    Dim CashSet As DAO.Recordset
    Dim PbsSet As DAO.Recordset
    Dim CGrphSet As DAO.Recordset
    Dim StkSet As DAO.Recordset
    Dim CsgnAreaSet As DAO.Recordset
    ''' <summary>
    ''' Holds -1 while the engine transaction is open and 0 otherwise; the Catch in UpdateDiscount
    ''' rolls back only at -1.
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
    ''' <summary>
    ''' Batch number last allocated by NextBatchNo, or by NextNumberSeriesDAO when it advances a
    ''' counter; the posting methods copy it into BatchNo.
    ''' </summary>
    Dim recBatchNo As Double
    Dim InvoiceNo As String
    Dim CreditNo As String
    ''' <summary>
    ''' PBSInfo TaxRateG as a percentage, for example 15, used by both posting methods for the tax
    ''' split.
    ''' </summary>
    Dim PrimaryGSTRate As Double
    Dim GSTIncPrice As Double
    Dim PostingID As String
    ''' <summary>
    ''' Read from BusInfo; when true, PbsTrans and Stktrans are written to PBO.Mdb instead of
    ''' PBS.Mdb.
    ''' </summary>
    Dim Activated999 As Boolean = False


    ''' <summary>
    ''' Applies engine options through SetOption before any database is opened, using defaults that
    ''' the first line of DBSettings.ini in the application folder can override.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        ' Override the registry defaults of the database engine
        Try
            Const dbExclusiveAsyncDelay = 60         '(&H3C)
            Const dbSharedAsyncDelay = 61            '(&H3D)
            Const dbFlushTransactionTimeout = 66     '(&H42)
            Const dbUserCommitSync = 58              '(&H3A)
            Const dbImplicitCommitSync = 59          '(&H3B)
            Const dbLockRetry = 57                   '(&H39)
            Const dbPageTimeout = 6                  '(&H6)
            Const dbMaxLocksPerFile = 62             '(&H3E)
            Const dbLockDelay = 63                   '(&H3F)
            Const dbRecycleLVs = 65                  '(&H41)
            Const dbMaxBufferSize = 8                '(&H8)

            'now load from INI file if present
            '   In all cases default is...
            Dim lMaxBuffer As String = "4096"       'default, set to "" to not adjust
            Dim lMinLocks As String = ""            'default, only values above 9500 are applied
            Dim lImplicitCommitSynch As String = "yes"     'default, set to "" to not adjust
            'Examples
            'intended INI file parameters
            'set DBMaxLocksPerFile:9997
            'set DBMaxBufferSize:4096
            'set DBImplicitCommitSync:yes

            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim sText As String = ""
                ' Only the first line is read, so all settings must sit on it as comma-separated
                ' key:value pairs, for example dbmaxbuffersize:8192,dbmaxlocksperfile:12000.
                Using FS As New FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using SR As New StreamReader(FS)
                        sText = SR.ReadLine()
                        SR.Close()
                    End Using
                End Using
                If sText > "" Then
                    ' process
                    Dim iLoop As Integer = 0
                    For Each sSetting As String In sText.Split(",")
                        ' Pairs without a colon are skipped; the key is lowercased and matched
                        ' whole, and only the text between the first and second colon is taken,
                        ' trimmed.
                        If sSetting.Split(":").Length >= 2 Then
                            If LCase(sSetting.Split(":")(0)) = "dbmaxbuffersize" Then
                                lMaxBuffer = Trim(sSetting.Split(":")(1))
                            End If
                            If LCase(sSetting.Split(":")(0)) = "dbmaxlocksperfile" Then
                                lMinLocks = Trim(sSetting.Split(":")(1))
                            End If
                            If LCase(sSetting.Split(":")(0)) = "dbimplicitcommitsync" Then
                                lImplicitCommitSynch = Trim(sSetting.Split(":")(1))
                            End If
                        End If
                        iLoop = iLoop + 1
                    Next
                End If
            End If
            ' Applied only for exactly lowercase yes or no; any other value leaves the engine
            ' default in place.
            If lImplicitCommitSynch = "yes" Or lImplicitCommitSynch = "no" Then
                DBEngine.SetOption(dbImplicitCommitSync, lImplicitCommitSynch)
            End If
            ' Val turns non-numeric text into 0, so a value such as 'abc' would set the buffer
            ' size to 0.
            If lMaxBuffer > "" Then
                DBEngine.SetOption(dbMaxBufferSize, Val(lMaxBuffer))
            End If
            ' Values of 9500 or less, including the empty default, leave the lock limit alone; for
            ' example 9997 is applied and 9000 is ignored.
            If Val(lMinLocks) > 9500 Then
                DBEngine.SetOption(dbMaxLocksPerFile, Val(lMinLocks))
            End If
        Catch ex As Exception
            ' Failures are only logged, and the engine then runs on whatever options were already
            ' set.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tunes the engine only when DBVersion12.ini is present and DBNoSettings.ini is absent; And
    ''' evaluates both file checks.
    ''' </summary>
    Public Sub New()
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And
            Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()     ' ini file controls this
        End If
    End Sub

    ''' <summary>
    ''' Switches to the database folder, decodes dxTransaction into pbsO and stkO, runs
    ''' UpdateDiscount, then restores the previous directory. Results surface through Status rather
    ''' than a return value.
    ''' </summary>
    Public Sub ProcessTransaction()
        ' Saved so the working directory can be restored on both the success path and the failure
        ' path.
        Dim pCurDir As String = CurDir()
        Try
            ' Decode transaction Info
            Dim dxO() As String
            Dim dxLine As String

            dxLine = _dxTransaction

            ChDir(dbLocation)
            ' ChDir does not switch drives, so a drive-letter path such as D:\Data also needs
            ' ChDrive.
            If Mid(dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(dbLocation, 1, 1))
            End If

            ' Get data into Array
            If dxLine > "" Then
                ' Payload escapes are decoded before splitting: '^' becomes '&', and the three
                ' tilde pairs become the PBS table, column and row separators. For example,
                ' 'A~_B~|C~_D~~E' gives two tables, the first holding two rows.
                dxLine = dxLine.Replace("^", "&")
                dxLine = dxLine.Replace("~~", PBS.splitTables)
                dxLine = dxLine.Replace("~_", PBS.splitColumns)
                dxLine = dxLine.Replace("~|", PBS.splitRows)
                dxO = dxLine.Split(PBS.splitTables)
                pbsO = dxO(0).Split(PBS.splitRows)
                ' A payload with no second table makes dxO(1) throw; the Catch then reports it
                ' through Status with a '!' prefix.
                stkO = dxO(1).Split(PBS.splitRows)
                ' Processing Starts here
                UpdateDiscount()
            Else
                Status = "Empty dxTransaction ..."
            End If
            If Mid(pCurDir, 1, 2) = ":" Then
                ChDrive(Mid(pCurDir, 1, 1))
            End If
            ChDir(pCurDir)
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The '!' prefix is the failure marker, the same one UpdateDiscount tests on the GL
            ' status.
            Status = "!" & ex.Message
            ' The directory restore is tried again, and its own failure is ignored so the original
            ' error stays in Status.
            Try
                If Mid(pCurDir, 2, 1) = ":" Then ChDrive(Mid(pCurDir, 1, 1))
                ChDir(pCurDir)
            Catch
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Runs one posting: loads the configuration rows, opens a transaction, dispatches on
    ''' TransactionType, advances the posting UID, commits and closes everything, then optionally
    ''' posts to the general ledger outside the transaction.
    ''' </summary>
    Private Sub UpdateDiscount()
        Try
            ' Cleared first so an exception from OpenRecordsets never triggers a Rollback when no
            ' transaction is open.
            DBBeginTrans = 0
            OpenRecordsets()    ' open all the recordsets.

            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            ' The CsgnYn text is converted to Boolean; a Null field gives empty text that does not
            ' convert, which throws before the transaction starts.
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""

            ' Everything up to CommitTrans, including counter increments in Info or CsgnArea, is
            ' undone together by Rollback if a step fails.
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Discount..."
            ' if Supplier Discount then...
            If Trim(PBS.getO(pbsO, 1, "TransactionType")) = "SP" Then
                ' The posting methods return False instead of throwing, so the failure is rethrown
                ' here to reach the rollback.
                If Not SPDiscountUpdate() Then
                    Throw New System.Exception("Error-SPDiscountUpdate " & PBS.errorMessage)
                End If
            Else
                If Not CRDiscountUpdate() Then
                    Throw New System.Exception("Error-CRDiscountUpdate " & PBS.errorMessage)
                End If
            End If

            Status = "Finalising Update ..."
            ' now update BusInfo with the last posting UID
            EditRec(Businfoset)
            ' Example: a stored LastPostingUID of 41 with PostingUID 0 stores 42 and keeps 42.
            ' With PostingUID 50 the store becomes 50. With 30 it stays 41, and PostingUID remains
            ' 30.
            If _PostingUID = 0 Then
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New System.Exception("Error UpdateRec BusInfo - " & PBS.errorMessage)
            Status = "Finalising Update ..."
            ' Cleared before the commit so a failing CommitTrans is not followed by a Rollback
            ' call.
            DBBeginTrans = 0
            DBEngine.CommitTrans(0)
            Dim bGLUpdate As Boolean = False
            ' A local recordset that hides the GLInfoSet field; the field itself is closed later
            ' by CloseRecordsets.
            Dim GLInfoSet As DAO.Recordset
            GLInfoSet = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            ' With no GLInfo row, direct GL update stays off.
            If GLInfoSet.RecordCount > 0 Then
                GLInfoSet.MoveFirst()
                bGLUpdate = GLInfoSet.Fields("GLDirectUpdate").Value
            End If
            GLInfoSet.Close()
            ' Both databases are closed before GL posting, so UpdateGL runs after this class has
            ' released them.
            If Not CloseRecordsets() Then
                Throw New System.Exception("Error-Closing Recordsets " & PBS.errorMessage)
            End If
            If bGLUpdate Then
                Dim UGL As New UpdateGL
                UGL.dbLocation = dbLocation
                ' GLPost receives _TransactionID, which the posting method set to the new PbsTrans
                ' ID.
                Dim sGLStatus As String = UGL.GLPost(dbLocation, _TransactionID, 0, False)
                ' A GL failure does not fail the discount posting: its '!' text is appended after
                ' 'Completed:', so Status itself does not start with '!'.
                If Mid(sGLStatus, 1, 1) = "!" Then
                    Status = "Completed:" & sGLStatus
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " : " & _dxTransaction)
            ' Only a transaction opened above is rolled back; failures before BeginTrans, or after
            ' the flag is cleared, skip this.
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            ' Its result is ignored here because Status already carries the original error.
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try


    End Sub

    ''' <summary>
    ''' Opens both databases with the shared password, along with every recordset the posting
    ''' methods use, and gives table-type recordsets an Index so Seek can be called on them. Any
    ''' failure throws, and UpdateDiscount catches it before a transaction exists.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")

        CustSet = Pbsdb.OpenRecordset("Customer")
        ' CashSet always reads Pbstrans in PBS.Mdb, even when PbsSet comes from PBO.Mdb.
        CashSet = Pbsdb.OpenRecordset("Pbstrans")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")

        ' Must be read before choosing which database PbsSet and StkSet point to.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Not Activated999 Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")
        End If
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")

        CsgnAreaSet.Index = "Area"
        CashSet.Index = "ID"
        PbsSet.Index = "ID"
        StkSet.Index = "ID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        CGrphSet.Index = "CustCode"
        ' The configuration tables are used as single current rows; MoveFirst throws if a table is
        ' empty, stopping the run before any write.
        Infoset.MoveFirst()
        GLInfoSet.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub

    ''' <summary>
    ''' Closing stops at the first failure, and recordsets after it are left open, but both databases
    ''' are then closed. closeRS and closeDB swallow errors instead.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            CustSet.Close()
            CashSet.Close()
            InvPmtSet.Close()
            CGrphSet.Close()
            PbsSet.Close()
            StkSet.Close()
            CsgnAreaSet.Close()
            GLInfoSet.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Posts a customer discount as an IE credit: one PbsTrans header and one Stktrans line, both
    ''' keyed 'IE' plus the next credit number. Amounts are the payload Discount negated, with GST
    ''' split out unless the customer is GST exempt.
    ''' </summary>
    Private Function CRDiscountUpdate() As Boolean
        Try

            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            PbsDateDT = Infoset.Fields("PBSDate").Value
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)
            ' CsgnList must be set before NextNumberSeriesDAO, which chooses the consignment
            ' counter by it; that call then replaces CsgnFrom from the CsgnFrom column.
            CsgnIEGI = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnList = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnIE")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            ' True converts to -1, so the credit counter and the batch number in recBatchNo are
            ' both advanced and written inside the open transaction.
            CreditNo = NextNumberSeriesDAO("C", True)

            AddNewRec(PbsSet)

            PbsSet.Fields("CustCode").Value = Left(Trim(PBS.getO(pbsO, 1, "CustCode")), PbsSet.Fields("CustCode").Size)
            If Trim(PBS.getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Left(Trim(PBS.getO(pbsO, 1, "BillTo")), PbsSet.Fields("BillTo").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            ' Any non-blank SalesMan is replaced by the literal 'Disc', cut to the field size.
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("SalesMan").Value = Left("Disc", PbsSet.Fields("SalesMan").Size)
            If Trim(PBS.getO(pbsO, 1, "BatchID")) > "" Then PbsSet.Fields("BatchID").Value = Left(Trim(PBS.getO(pbsO, 1, "BatchID")), PbsSet.Fields("BatchID").Size)


            ' Written unconditionally, so BillTo always ends as the customer code whatever the
            ' BillTo column above held.
            PbsSet.Fields("Billto").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
            PbsSet.Fields("ID").Value = "IE" & Trim(CreditNo)
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("InvNo").Value = Trim(CreditNo)
            PbsSet.Fields("TrnType").Value = "IE"
            PbsSet.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscAllCtrl").Value & "")

            ' The header stores dates as dd/MMM/yyyy text, while the Stktrans line below receives
            ' the Date values directly.
            PbsSet.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now()
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Area").Value = PBS.getO(pbsO, 1, "CsgnIE")
            ' Seek positions CustSet on the customer whose GSTExempt flag decides the tax split
            ' here and on the Stktrans line.
            CustSet.Seek("=", Trim(PBS.getO(pbsO, 1, "CustCode")))
            If CustSet.Fields("GSTExempt").Value = False Then
                ' GST is the tax part of a tax-inclusive amount. Discount 115 at rate 15 gives
                ' -115 / (115/15) = -15 GST, and Parts, SubTotal and TaxG become -115 - (-15) =
                ' -100. At rate 0 the Double divisor is infinite and GST comes out as zero.
                PbsSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
                PbsSet.Fields("SalesTax").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
                PbsSet.Fields("Parts").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PbsSet.Fields("GST").Value & "")
                PbsSet.Fields("SubTotal").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PbsSet.Fields("GST").Value & "")
                PbsSet.Fields("TaxF").Value = 0
                PbsSet.Fields("TaxG").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PbsSet.Fields("GST").Value & "")
            Else
                ' Exempt customers carry the whole negated discount in TaxF with no GST, so 115
                ' gives -115 in each amount field.
                PbsSet.Fields("GST").Value = 0
                PbsSet.Fields("SalesTax").Value = 0
                PbsSet.Fields("Parts").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1
                PbsSet.Fields("SubTotal").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1
                PbsSet.Fields("TaxF").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1
                PbsSet.Fields("TaxG").Value = 0
            End If
            PbsSet.Fields("Total").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1
            PbsSet.Fields("Unpaid").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1
            PbsSet.Fields("PmtMethod").Value = 9
            ' Profit is reduced by the net-of-GST discount only when BusInfo enables it; otherwise
            ' the field keeps its default.
            If Businfoset.Fields("DiscountReducesProfit").Value = True Then
                PbsSet.Fields("Profit").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PbsSet.Fields("GST").Value & "")
            End If

            PbsSet.Fields("Paid").Value = 0
            PbsSet.Fields("TaxB").Value = 0
            PbsSet.Fields("TaxC").Value = 0
            PbsSet.Fields("TaxD").Value = 0
            PbsSet.Fields("TaxE").Value = 0
            ' ShiftNo is Info's value plus one, so 7 gives 8; the Info row itself is not changed
            ' here.
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("Enteredfrom").Value = "CR"
            PbsSet.Fields("Source").Value = "v12"
            PbsSet.Fields("Area").Value = CsgnList
            ' recBatchNo is whatever NextNumberSeriesDAO last set; if that call advanced no
            ' counter, the earlier value remains.
            PbsSet.Fields("BatchNo").Value = recBatchNo
            ' The row is marked for GL processing only when sales GL is on and receipt integration
            ' is not disabled.
            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then PbsSet.Fields("GLStatus").Value = "PBS"

            ' A failed header write throws here, so the method returns False and UpdateDiscount
            ' rolls back.
            If UpdateRec(PbsSet) = False Then Throw New System.Exception("Error UpdateRec PbsTrans - " & PBS.errorMessage)
            AddNewRec(StkSet)
            StkSet.Fields("Duedate").Value = DueDateDT
            StkSet.Fields("Reference").Value = Trim(PBS.getO(pbsO, 1, "CustCode"))
            StkSet.Fields("ID").Value = "IE" & Trim(CreditNo)
            StkSet.Fields("InvNo").Value = Trim(CreditNo)
            StkSet.Fields("TrnType").Value = "IE"
            StkSet.Fields("FromArea").Value = CsgnIEGI
            StkSet.Fields("EnteredFrom").Value = "CR"
            StkSet.Fields("Source").Value = "v12"
            StkSet.Fields("Supp").Value = 1
            If CustSet.Fields("GSTExempt").Value = False Then
                ' The stock line carries the amount net of GST, so 115 at 15% gives -100, while
                ' exempt customers get the full -115.
                StkSet.Fields("Price").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
                StkSet.Fields("Nett").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            Else
                StkSet.Fields("Price").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1
                StkSet.Fields("Nett").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1
            End If
            StkSet.Fields("Desc").Value = "Discount Allowed"
            If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)
            UpdateRec(StkSet)

            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Posts a supplier discount received as a GI entry keyed 'GI' plus the next batch number. It
    ''' writes a header and a Stktrans line like the customer path, but always splits out GST and
    ''' uses the DiscRecCtrl GL code.
    ''' </summary>
    Private Function SPDiscountUpdate() As Boolean
        Try

            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            PbsDateDT = Infoset.Fields("PBSDate").Value
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)
            CsgnIEGI = PBS.getO(pbsO, 1, "CsgnGI")
            CsgnList = PBS.getO(pbsO, 1, "CsgnGI")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnGI")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")
            ' True converts to -1, so the batch counter in CsgnArea or Info is advanced; CsgnIEGI
            ' must already hold the area, because NextBatchNo chooses the counter by it.
            recBatchNo = NextBatchNo(True)

            AddNewRec(PbsSet)

            PbsSet.Fields("SuppCode").Value = Left(Trim(PBS.getO(pbsO, 1, "SuppCode")), PbsSet.Fields("SuppCode").Size)
            If Trim(PBS.getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(PBS.getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(PBS.getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(PBS.getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(PBS.getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(PBS.getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(PBS.getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(PBS.getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            PbsSet.Fields("Billto").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            ' Str gives positive numbers a leading space, as in ' 42', so Trim yields 'GI42'.
            PbsSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("InvNo").Value = "Disc"
            PbsSet.Fields("TrnType").Value = "GI"
            PbsSet.Fields("GLCode").Value = Trim(GLInfoSet.Fields("DiscRecCtrl").Value & "")

            PbsSet.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")

            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Area").Value = PBS.getO(pbsO, 1, "CsgnGI")
            PbsSet.Fields("Arrival").Value = PBS.getO(pbsO, 1, "CsgnGI")

            ' Same tax-inclusive split as the customer path, but without an exemption check: 115
            ' at 15% gives GST -15 and SubTotal -100.
            PbsSet.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            PbsSet.Fields("SalesTax").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            PbsSet.Fields("SubTotal").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PbsSet.Fields("GST").Value & "")
            PbsSet.Fields("Total").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1
            PbsSet.Fields("Unpaid").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1
            PbsSet.Fields("PmtMethod").Value = 9
            If Businfoset.Fields("DiscountReducesProfit").Value = True Then
                PbsSet.Fields("Profit").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PbsSet.Fields("GST").Value & "")
            End If

            PbsSet.Fields("Paid").Value = 0
            PbsSet.Fields("TaxB").Value = 0
            PbsSet.Fields("TaxC").Value = 0
            PbsSet.Fields("TaxD").Value = 0
            PbsSet.Fields("TaxE").Value = 0
            PbsSet.Fields("TaxF").Value = 0
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("Enteredfrom").Value = "SP"
            PbsSet.Fields("Source").Value = "v12"
            PbsSet.Fields("Area").Value = CsgnList
            PbsSet.Fields("BatchNo").Value = recBatchNo
            ' GL marking here follows Info's GLYN flag rather than the PBSInfo flags used for
            ' credits.
            If Infoset.Fields("GLYN").Value = True Then PbsSet.Fields("GLStatus").Value = "PBS"

            UpdateRec(PbsSet)
            AddNewRec(StkSet)
            StkSet.Fields("Duedate").Value = DueDateDT
            StkSet.Fields("Reference").Value = Trim(PBS.getO(pbsO, 1, "SuppCode"))
            StkSet.Fields("ID").Value = "GI" & Trim(Str(recBatchNo))
            StkSet.Fields("InvNo").Value = "Disc"
            StkSet.Fields("TrnType").Value = "GI"
            StkSet.Fields("FromArea").Value = CsgnIEGI
            StkSet.Fields("EnteredFrom").Value = "SP"
            StkSet.Fields("Source").Value = "v12"
            StkSet.Fields("Supp").Value = 1
            StkSet.Fields("Price").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Nett").Value = Val(PBS.getO(pbsO, 1, "Discount")) * -1 - Val(PBS.getO(pbsO, 1, "Discount")) * -1 / ((100 + PrimaryGSTRate) / PrimaryGSTRate)
            StkSet.Fields("Desc").Value = "Discount Received"
            If PBSUser > "" Then StkSet.Fields("UserID").Value = Left(PBSUser, StkSet.Fields("UserID").Size)
            UpdateRec(StkSet)

            Return True

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns the next batch number and stores it when UpdateCounter is -1. Consignment numbering
    ''' uses the area's CsgnArea Batchno, otherwise Info's Recbatchno, so a stored 41 yields 42. The
    ''' value is also left in recBatchNo.
    ''' </summary>
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        recBatchNo = 0
        Dim CsgnSet As DAO.Recordset
        ' Both conditions must hold: CsgnIEGI is non-blank and BusInfo has consignment invoice
        ' numbering switched on.
        If CsgnIEGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            ' A separate recordset is used, so the current record of the CsgnAreaSet field is not
            ' moved.
            CsgnSet = Pbsdb.OpenRecordset("CsgnArea")
            CsgnSet.Index = "Area"
            CsgnSet.Seek("=", CsgnIEGI)
            If Not CsgnSet.NoMatch Then
                recBatchNo = Val(CsgnSet.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    EditRec(CsgnSet)
                    CsgnSet.Fields("Batchno").Value = recBatchNo
                    UpdateRec(CsgnSet)
                End If
            Else
                ' An unknown area yields 0 and nothing is written.
                recBatchNo = 0
            End If
            CsgnSet.Close()
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
            End If
        End If
        Return CLng(recBatchNo)
    End Function

    ''' <summary>
    ''' Maps a tax code letter from A to H to that PBSInfo rate, returned as text. Codes are
    ''' case-sensitive, and any other code gives '0'. Rates pass through Single, so 12.5 returns
    ''' '12.5'.
    ''' </summary>
    Public Function Taxpc(ByVal Cde As String) As String
        Dim Rate As Single = 0
        If Cde = "A" Then Rate = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then Rate = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then Rate = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then Rate = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then Rate = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then Rate = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then Rate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then Rate = Val(Pbsinfoset.Fields("TaxRateH").Value & "")
        Return CStr(Rate)
    End Function

    ''' <summary>
    ''' Returns the next invoice (I), credit (C) or transfer (X) number with BusInfo's Prefix in
    ''' front. With UpdateCounter -1 it increments and stores the counter and also advances the
    ''' batch number into recBatchNo; otherwise it only previews the next value. Consignment
    ''' numbering keeps the counters per CsgnArea row, otherwise in Info.
    ''' </summary>
    Public Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String
        ' Overwrites CsgnFrom from the payload before it is used for transfer lookups.
        CsgnFrom = PBS.getO(pbsO, 1, "CsgnFrom")
        Dim NextNo As Double
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            If QOI = "X" Then
                ' Transfers are numbered by their source area, while invoices and credits are
                ' numbered by CsgnList.
                CsgnAreaSet.Seek("=", CsgnFrom)
            Else
                CsgnAreaSet.Seek("=", CsgnList)
            End If
            If Not CsgnAreaSet.NoMatch Then
                If UpdateCounter = -1 Then
                    EditRec(CsgnAreaSet)
                    If QOI = "I" Then
                        CsgnAreaSet.Fields("InvoiceNo").Value = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                        NextNo = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "")
                    End If
                    If QOI = "C" Then
                        CsgnAreaSet.Fields("CreditNo").Value = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                        NextNo = Val(CsgnAreaSet.Fields("CreditNo").Value & "")
                    End If
                    If QOI = "X" Then
                        CsgnAreaSet.Fields("TransferNo").Value = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                        NextNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "")
                    End If
                    ' The batch number advances along with the counter, even for a code other than
                    ' I, C or X, which leaves NextNo at 0.
                    recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    If UpdateRec(CsgnAreaSet) = False Then Throw New System.Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                Else
                    If QOI = "I" Then NextNo = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                    If QOI = "C" Then NextNo = Val(CsgnAreaSet.Fields("CreditNo").Value & "") + 1
                    If QOI = "X" Then NextNo = Val(CsgnAreaSet.Fields("TransferNo").Value & "") + 1
                End If
            Else
                ' No matching area gives number 0, so the result is the prefix followed by '0'.
                NextNo = 0
            End If
        Else
            ' Without consignment numbering, the counters and the batch number live in the single
            ' Info row and change inside UpdateDiscount's transaction.
            If UpdateCounter = -1 Then
                If EditRec(Infoset) = False Then Throw New System.Exception("Error EditRec Info - " & PBS.errorMessage)
                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    NextNo = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    NextNo = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    NextNo = Val(Infoset.Fields("TransferNo").Value & "")
                End If
                recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New System.Exception("Error UpdateRec Info - " & PBS.errorMessage)
            Else
                If QOI = "I" Then NextNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then NextNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then NextNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If
        End If
        ' Prefix 'CR' with NextNo 42 gives 'CR42'; Str adds a leading space that Trim removes.
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(NextNo))
    End Function

    ''' <summary>
    ''' Calls Update up to five times. Each failure while RetryCount is 0 to 3 pauses through Delay
    ''' and calls DBEngine.Idle before the next try, and the fifth failure returns False with the
    ''' message in PBS.errorMessage. Success returns True, boxed as Object.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As DAO.Recordset) As Object
        Dim RetryCount As Integer = 0
        ' Cleared first so callers that build messages from it see only this call's error.
        PBS.errorMessage = ""
        Do
            Try
                tbl.Update()
                UpdateRec = True
                Exit Do
            Catch ex As Exception
                If Not RetryCount > 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    UpdateRec = False
                    Exit Do
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop
    End Function

    ''' <summary>
    ''' Same five-attempt retry pattern as UpdateRec, wrapped around AddNew.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As DAO.Recordset) As Object
        Dim RetryCount As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.AddNew()
                AddNewRec = True
                Exit Do
            Catch ex As Exception
                If Not RetryCount > 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    AddNewRec = False
                    Exit Do
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop
    End Function

    ''' <summary>
    ''' Same retry pattern wrapped around Edit, which is needed before changing an existing row.
    ''' </summary>
    Private Function EditRec(ByRef tbl As DAO.Recordset) As Object
        Dim RetryCount As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Edit()
                EditRec = True
                Exit Do
            Catch ex As Exception
                If Not RetryCount > 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    EditRec = False
                    Exit Do
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop
    End Function

    ''' <summary>
    ''' Same retry pattern wrapped around Delete.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As DAO.Recordset) As Object
        Dim RetryCount As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Delete()
                DeleteRec = True
                Exit Do
            Catch ex As Exception
                If Not RetryCount > 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    DeleteRec = False
                    Exit Do
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop
    End Function

    ''' <summary>
    ''' Pauses about 1.1 seconds through wait(1), then spins while the rounded start second still
    ''' equals the current time of day in seconds.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim StartSeconds As Integer = CInt(Now.TimeOfDay.TotalSeconds)
        Do While StartSeconds = Now.TimeOfDay.TotalSeconds
        Loop
    End Sub

    ''' <summary>
    ''' The loop runs seconds*10+1 times at 100 ms each, so wait(1) sleeps about 1.1 seconds and
    ''' wait(0) about 0.1.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)
        Dim iLoop As Integer
        For iLoop = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Closes a recordset, swallows any error and always reports True.
    ''' </summary>
    Private Function closeRS(ByVal rs As DAO.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Used on CloseRecordsets' failure path so that each database gets a close attempt even if
    ''' closing it throws.
    ''' </summary>
    Private Function closeDB(ByVal db As DAO.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
End Class
