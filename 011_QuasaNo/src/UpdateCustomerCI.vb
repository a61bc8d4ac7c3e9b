' Posts one customer invoice, received as an encoded text payload, into Access databases through
' DAO. ProcessTransaction decodes the payload into the pbsO rows and calls
' UpdateBatchCustomerInvoice. That method opens the recordsets and checks the posting date. Inside
' one DBEngine transaction it then writes the PbsTrans invoice, updates the customer's sales,
' graph and aging figures, and advances BusInfo's LastPostingUID before committing. Progress and
' results are reported through Status, where a leading "!" marks failure. Recordsets live in class
' fields, so OpenRecordsets must run before any helper and CloseRecordsets runs on both success
' and failure.
Imports Microsoft.Office.Interop.Access
Imports System.IO

Class UpdateCustomerCI
    ''' <summary>
    ''' Raised by the Status setter only when the text actually changes, so a listener sees each
    ''' distinct progress step once.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)
    ''' <summary>
    ''' One engine instance for the object's lifetime; the option overrides, the transaction and
    ''' both opened databases all go through it, so the transaction covers both files.
    ''' </summary>
    Private DBEngine As Dao.DBEngine = New Dao.DBEngine
    Private _dbLocation As String
    Private _dxTransaction As String
    Private _Status As String
    ''' <summary>
    ''' Zero means a new posting that takes the next LastPostingUID. A positive value is treated as
    ''' a repost: it dates the invoice by its due date and can raise LastPostingUID to match.
    ''' </summary>
    Private _PostingUID As Double
    Private _TransactionID As String

    ''' <summary>
    ''' Rows of the first table in the decoded payload. Every field lookup in this class reads row
    ''' index 1 of it through getO.
    ''' </summary>
    Private pbsO() As String
    Private stkO() As String

    Private DueDateDT As Date
    Private PbsDateDT As Date
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False
    Private Pbsdb As Dao.Database
    Private Pbodb As Dao.Database
    Private Infoset As Dao.Recordset
    Private Pbsinfoset As Dao.Recordset
    Private Businfoset As Dao.Recordset
    Private GLInfoSet As Dao.Recordset
    Private InvPmtSet As Dao.Recordset
    Private CustSet As Dao.Recordset
    Private CashSet As Dao.Recordset
    Private PbsSet As Dao.Recordset
    Private CGrphSet As Dao.Recordset
    Private StkSet As Dao.Recordset
    Private CsgnAreaSet As Dao.Recordset
    ''' <summary>
    ''' Holds True (-1) once BeginTrans has run and False (0) after commit, so the error handler
    ''' rolls back only an open transaction.
    ''' </summary>
    Dim DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer

    Dim PbsDate As String
    Private CsgnWH As String
    Private CsgnIEGI As String
    Private CsgnList As String
    Private CsgnFrom As String
    Private PBSUser As String
    Private CsgnYN As Boolean
    ''' <summary>
    ''' Set by NextNumberSeriesDAO when a counter is advanced, then stamped on the invoice and the
    ''' customer rows so they share one batch.
    ''' </summary>
    Private recBatchNo As Double
    Dim InvoiceNo As String
    Private CreditNo As String

    Dim PrimaryGSTRate As Double
    Dim GSTIncPrice As Double
    Dim PostingID As String
    ''' <summary>
    ''' Read from BusInfo on open; when True, PbsTrans and Stktrans come from PBO.Mdb instead of
    ''' PBS.Mdb.
    ''' </summary>
    Private Activated999 As Boolean = False

    Public Sub New()
        ' The engine options are overridden only when DBVersion12.ini is present and
        ' DBNoSettings.ini is absent beside the executable; otherwise engine defaults stand.
        If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") = False Then SetACERegistryOverrideOptions()


    End Sub

    ''' <summary>
    ''' Applies engine tuning options before any database is opened, with defaults that
    ''' DBSettings.ini can override.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            ' Option identifiers handed to DBEngine.SetOption; only three of them are used below.
            Dim DBExclusiveAsyncDelay As Integer = 60
            Dim DBSharedAsyncDelay As Integer = 61
            Dim DBFlushTransactionTimeout As Integer = 66
            Dim DBUserCommitSync As Integer = 58
            Dim dbImplicitCommitSync As Integer = 59
            Dim dbLockRetry As Integer = 57
            Dim dbPageTimeout As Integer = 6
            Dim DBMaxLocksPerFile As Integer = 62
            Dim DBLockDelay As Integer = 63
            Dim DBRecycleLVs As Integer = 65
            Dim dbMaxBufferSize As Integer = 8
            Dim strdbMaxBufferSize As String = "4096"
            Dim strdbMaxLocksPerFile As String = ""
            Dim strdbImplicitCommitSync As String = "yes"

            ' Only the first line of DBSettings.ini is read. It holds comma-separated key:value
            ' pairs, for example "dbMaxBufferSize:8192,dbMaxLocksPerFile:20000". Keys match
            ' case-insensitively, and entries without a colon or with unknown keys are ignored.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim Setting As String = ""
                Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)

                    ' Now create StreamReader.
                    Using sReader As StreamReader = New StreamReader(fs)

                        ' Read a line.
                        Setting = sReader.ReadLine

                        ' Close the StreamReader.
                        sReader.Close()
                    End Using
                End Using
                If Setting > "" Then
                    For I As Integer = 0 To Setting.Split(",").Length - 1
                        If Setting.Split(",")(I).Split(":").Length >= 2 Then
                            If LCase(Setting.Split(",")(I).Split(":")(0)) = "dbmaxbuffersize" Then strdbMaxBufferSize = Trim(Setting.Split(",")(I).Split(":")(1))
                            If LCase(Setting.Split(",")(I).Split(":")(0)) = "dbmaxlocksperfile" Then strdbMaxLocksPerFile = Trim(Setting.Split(",")(I).Split(":")(1))
                            If LCase(Setting.Split(",")(I).Split(":")(0)) = "dbimplicitcommitsync" Then strdbImplicitCommitSync = Trim(Setting.Split(",")(I).Split(":")(1))
                        End If
                    Next
                End If
            End If
            ' The value must be exactly "yes" or "no" in lower case; anything else leaves the
            ' engine setting untouched.
            If strdbImplicitCommitSync = "yes" Or strdbImplicitCommitSync = "no" Then DBEngine.SetOption(dbImplicitCommitSync, strdbImplicitCommitSync)
            ' The buffer size default is 4096, so this option is set on every run unless the file
            ' supplies an empty value.
            If strdbMaxBufferSize > "" Then DBEngine.SetOption(dbMaxBufferSize, Val(strdbMaxBufferSize))
            ' Locks per file is applied only above 9500. The default empty string gives Val 0, so
            ' without a file entry this option is never set.
            If Val(strdbMaxLocksPerFile) > 9500 Then DBEngine.SetOption(DBMaxLocksPerFile, Val(strdbMaxLocksPerFile))
        Catch Ex As Exception
            ' Failures are logged and swallowed, so a bad settings file never stops construction.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, Ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Folder that holds PBS.Mdb and PBO.Mdb; ProcessTransaction also makes it the current
    ''' directory for the duration of the post.
    ''' </summary>
    Property dbLocation As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Encoded payload: "^" stands for "&amp;", and "~~", "~_" and "~|" mark table, column and row
    ''' breaks.
    ''' </summary>
    Property dxTransaction As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property

    ''' <summary>
    ''' The event fires before the field is stored, so a handler reading Status still sees the
    ''' previous value.
    ''' </summary>
    Property Status As String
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

    ''' <summary>
    ''' After a successful post this holds the new PbsTrans ID ("IE" plus the invoice number), which
    ''' is passed to the GL posting.
    ''' </summary>
    Property TransactionID As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property

    Property PostingUID As Double
        Get
            Return _PostingUID
        End Get
        Set(ByVal value As Double)
            _PostingUID = value
        End Set
    End Property

    ''' <summary>
    ''' Entry point: decodes the payload, posts it, and restores the caller's working directory and
    ''' drive whether or not the post succeeds.
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim PrevDir As String = CurDir()
        Try
            Dim dxTables() As String
            Dim tempTrans As String = _dxTransaction

            ChDir(dbLocation)
            ' ChDir does not change the current drive, so for a path like "D:\Data" the drive
            ' letter is switched as well.
            If Mid(dbLocation, 2, 1) = ":" Then ChDrive(Mid(dbLocation, 1, 1))
            If tempTrans > "" Then
                ' The escape sequences are replaced with the separator values before splitting, so
                ' payload text cannot clash with the separators themselves.
                tempTrans = tempTrans.Replace("^", "&")
                tempTrans = tempTrans.Replace("~~", splitTables)
                tempTrans = tempTrans.Replace("~_", splitColumns)
                tempTrans = tempTrans.Replace("~|", splitRows)
                dxTables = tempTrans.Split(splitTables)
                pbsO = dxTables(0).Split(splitRows)
                UpdateBatchCustomerInvoice()
            Else
                ' An empty payload is reported through Status only; no database is opened.
                Status = "Empty dxTransaction ..."

            End If
            If Mid(PrevDir, 2, 1) = ":" Then ChDrive(Mid(PrevDir, 1, 1))
            ChDir(PrevDir)
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The "!" prefix is how callers tell a failure from a progress message.
            Status = "!" & ex.Message
            ' Directory restoration is retried on the error path but its own failure is ignored,
            ' so the original error message stays in Status.
            Try
                If Mid(PrevDir, 2, 1) = ":" Then ChDrive(Mid(PrevDir, 1, 1))
                ChDir(PrevDir)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Runs the whole post: open, validate, transactional writes, commit, then an optional GL post.
    ''' Any exception rolls back, closes everything and leaves "!" plus the message in Status.
    ''' </summary>
    Private Sub UpdateBatchCustomerInvoice()
        Try
            DBBeginTrans = 0

            OpenRecordsets()
            ' These reads happen before the transaction; Info is expected to hold one row,
            ' positioned by OpenRecordsets.
            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = Infoset.Fields("CsgnYn").Value & ""
            PbsDateDT = Infoset.Fields("PbsDate").Value
            If _PostingUID > 0 Then PbsDateDT = DueDateDT
            ' DueDate overrides Date when both are supplied in the payload.
            If getO(pbsO, 1, "Date") > "" Then DueDateDT = getO(pbsO, 1, "Date")
            If getO(pbsO, 1, "DueDate") > "" Then DueDateDT = getO(pbsO, 1, "DueDate")
            ' For a new posting, a payload PbsDate must equal the server's Info PbsDate. A
            ' mismatch aborts before any write, so an invoice is never posted under a stale date.
            If _PostingUID = 0 And IsDate(getO(pbsO, 1, "PbsDate")) And IsDate(PbsDateDT) Then
                Dim dxDate As Date
                dxDate = getO(pbsO, 1, "PbsDate")
                If PbsDateDT <> dxDate Then
                    Throw New Exception("Server Date: " & PbsDateDT.ToString("dd/MMM/yyyy") & " is different to the Menu Date: " & dxDate.ToString("dd/MMM/yyyy"))
                End If
            End If


            ' Everything from the invoice number increment to the BusInfo update runs inside this
            ' transaction, so a rollback also undoes the number and batch counters advanced by
            ' NextNumberSeriesDAO.
            DBEngine.BeginTrans()
            DBBeginTrans = True
            Status = "Updating  Invoice..."
            If BatchCustomerInvoiceUpdate() = False Then Throw New Exception("Error-BatchCustomerInvoiceUpdate " & PBS.errorMessage)

            Status = "Updating Customers..."

            If CustomerUpdateDAO() = False Then Throw New Exception("Error-CustUpdate " & PBS.errorMessage)


            Status = "Finalising Update ..."
            EditRec(Businfoset)
            ' A new posting takes the next LastPostingUID. A repost writes its own UID back as
            ' LastPostingUID when it is higher.
            If _PostingUID = 0 Then
                ' Example: LastPostingUID 57 becomes 58, and 58 is kept in _PostingUID.
                Businfoset.Fields("LastPostingUID").Value = Val(Businfoset.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = Businfoset.Fields("LastPostingUID").Value
            Else
                ' A repost never lowers the counter. A UID of 40 against a stored 57 leaves 57; a
                ' UID of 60 raises it to 60.
                If _PostingUID > Val(Businfoset.Fields("LastPostingUID").Value & "") Then Businfoset.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(Businfoset) = False Then Throw New Exception("Error UpdateRec BusInfo - " & errorMessage)
            Status = "Finalising Update ..."
            DBBeginTrans = False
            DBEngine.CommitTrans()
            ' GLDirectUpdate is read after commit, so a GL posting failure cannot undo the invoice
            ' already committed.
            Dim SetCommitPostDB As Boolean = False
            Dim YN As Dao.Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from GLInfo")
            If YN.RecordCount > 0 Then
                YN.MoveFirst()
                SetCommitPostDB = YN.Fields("GLDirectUpdate").Value
            End If
            YN.Close()

            ' The recordsets are closed before UpdateGL runs, so the GL posting opens its own
            ' connections to the same files.
            If CloseRecordsets() = False Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)
            If SetCommitPostDB Then
                Dim GL As New UpdateGL
                GL.dbLocation = dbLocation
                Dim Errmsg As String = GL.GLPost(dbLocation, _TransactionID, 0, False)
                ' A GL result starting with "!" is appended to the Completed status rather than
                ' treated as a failure of this post.
                If Mid(Errmsg, 1, 1) = "!" Then
                    Status = "Completed:" & Errmsg

                Else
                    Status = "Completed..."

                End If
            Else
                Status = "Completed..."
            End If

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " : " & _dxTransaction)
            ' Rollback runs only when the transaction was actually started; failures during
            ' opening or the date check have nothing to undo.
            If DBBeginTrans = True Then DBEngine.Rollback()
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Opens both databases with the shared password and positions the single-row settings tables
    ''' on their first record. Seek later depends on the Index values set here, which need
    ''' table-type recordsets.
    ''' </summary>
    Private Sub OpenRecordsets()
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        ' Must be read before PbsSet and StkSet are opened, because it decides which database
        ' supplies them.
        Activated999 = Businfoset.Fields("Activated999").Value
        If Activated999 = False Then
            PbsSet = Pbsdb.OpenRecordset("PbsTrans")
            StkSet = Pbsdb.OpenRecordset("Stktrans")
        Else
            PbsSet = Pbodb.OpenRecordset("PbsTrans")
            StkSet = Pbodb.OpenRecordset("Stktrans")

        End If
        GLInfoSet = Pbsdb.OpenRecordset("GLInfo")
        CustSet = Pbsdb.OpenRecordset("Customer")
        ' Always opened from PBS.Mdb, even when PbsSet comes from PBO.Mdb.
        CashSet = Pbsdb.OpenRecordset("Pbstrans")
        InvPmtSet = Pbsdb.OpenRecordset("InvPmt")
        CGrphSet = Pbsdb.OpenRecordset("CustGrph")
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
        CsgnAreaSet.Index = "Area"
        CashSet.Index = "ID"
        PbsSet.Index = "ID"
        StkSet.Index = "ID"
        CustSet.Index = "CustCode"
        InvPmtSet.Index = "Reference"
        CGrphSet.Index = "CustCode"
        ' MoveFirst raises an error on an empty table, so a missing settings row fails the post
        ' before the transaction begins.
        Infoset.MoveFirst()
        GLInfoSet.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()
    End Sub
    ''' <summary>
    ''' Each recordset and database is closed in turn; one that is missing or already closed is skipped.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean
        Try
            closeRS(Infoset)
            closeRS(Pbsinfoset)
            closeRS(Businfoset)
            closeRS(GLInfoSet)
            closeRS(CustSet)
            closeRS(InvPmtSet)
            closeRS(CashSet)
            closeRS(CGrphSet)
            closeRS(PbsSet)
            closeRS(StkSet)
            closeRS(CsgnAreaSet)
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return True
        Catch Ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, Ex.Message)
            errorMessage = Ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds and saves the PbsTrans invoice row from payload row 1. It returns False with
    ''' errorMessage set instead of throwing, and the caller turns that into an exception.
    ''' </summary>
    Private Function BatchCustomerInvoiceUpdate() As Boolean
        Try
            If getO(pbsO, 1, "Date") > "" Then DueDateDT = getO(pbsO, 1, "Date")
            If getO(pbsO, 1, "DueDate") > "" Then DueDateDT = getO(pbsO, 1, "DueDate")
            PbsDateDT = Infoset.Fields("PBSDate").Value
            ' On a repost the invoice's transaction date becomes the payload's Date/DueDate
            ' instead of the server date.
            If _PostingUID > 0 Then PbsDateDT = DueDateDT
            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)

            ' The three consignment fields all start from "CsgnIE"; NextNumberSeriesDAO later
            ' replaces CsgnFrom with the payload's "CsgnFrom".
            CsgnIEGI = getO(pbsO, 1, "CsgnIE")

            CsgnList = getO(pbsO, 1, "CsgnIE")
            CsgnFrom = getO(pbsO, 1, "CsgnIE")
            PBSUser = getO(pbsO, 1, "PBSUser")
            ' Passing -1 compares equal to True inside NextNumberSeriesDAO, so the counters are
            ' advanced and saved rather than just previewed.
            Dim newNo As String = NextNumberSeriesDAO("I", -1)
            'Create Sales Transaction
            AddNewRec(PbsSet)
            ' Text values are trimmed and cut to the column's Size so an over-long payload value
            ' does not make Update fail.
            PbsSet.Fields("CustCode").Value = Left(Trim(getO(pbsO, 1, "CustCode")), PbsSet.Fields("CustCode").Size)
            If Trim(getO(pbsO, 1, "BillTo")) > "" Then PbsSet.Fields("BillTo").Value = Left(Trim(getO(pbsO, 1, "BillTo")), PbsSet.Fields("BillTo").Size)
            If Trim(getO(pbsO, 1, "Name")) > "" Then PbsSet.Fields("Name").Value = Left(Trim(getO(pbsO, 1, "Name")), PbsSet.Fields("Name").Size)
            If Trim(getO(pbsO, 1, "Address1")) > "" Then PbsSet.Fields("Address1").Value = Left(Trim(getO(pbsO, 1, "Address1")), PbsSet.Fields("Address1").Size)
            If Trim(getO(pbsO, 1, "Address2")) > "" Then PbsSet.Fields("Address2").Value = Left(Trim(getO(pbsO, 1, "Address2")), PbsSet.Fields("Address2").Size)
            If Trim(getO(pbsO, 1, "Address3")) > "" Then PbsSet.Fields("Address3").Value = Left(Trim(getO(pbsO, 1, "Address3")), PbsSet.Fields("Address3").Size)
            If Trim(getO(pbsO, 1, "GLCode")) > "" Then PbsSet.Fields("GLCode").Value = Left(Trim(getO(pbsO, 1, "GLCode")), PbsSet.Fields("GLCode").Size)
            ' The ID and InvNo come from the same number, for example prefix "A" with number 42
            ' giving InvNo "A42" and ID "IEA42".
            PbsSet.Fields("ID").Value = "IE" & Trim(newNo)
            PostingID = PbsSet.Fields("Id").Value
            _TransactionID = PbsSet.Fields("Id").Value
            PbsSet.Fields("InvNo").Value = newNo
            PbsSet.Fields("TrnType").Value = "IE"
            PbsSet.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
            PbsSet.Fields("Pbstime").Value = Now()

            If Trim(getO(pbsO, 1, "OrderNo")) > "" Then PbsSet.Fields("OrderNo").Value = Left(Trim(getO(pbsO, 1, "OrderNo")), PbsSet.Fields("OrderNo").Size)
            If Trim(getO(pbsO, 1, "Reference")) > "" Then PbsSet.Fields("Reference").Value = Left(Trim(getO(pbsO, 1, "Reference")), PbsSet.Fields("Reference").Size)
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser & "", PbsSet.Fields("UserId").Size)
            PbsSet.Fields("Area").Value = CsgnIEGI
            PbsSet.Fields("Parts").Value = Val(getO(pbsO, 1, "Parts"))
            PbsSet.Fields("Labour").Value = Val(getO(pbsO, 1, "Labour"))
            PbsSet.Fields("SubTotal").Value = Val(getO(pbsO, 1, "SubTotal"))
            ' Val returns 0 for the text "EXEMPT", so an exempt invoice records zero in both tax
            ' columns.
            PbsSet.Fields("SalesTax").Value = Val(getO(pbsO, 1, "GST"))
            PbsSet.Fields("GST").Value = Val(getO(pbsO, 1, "GST"))
            PbsSet.Fields("Freight").Value = Val(getO(pbsO, 1, "Freight"))
            PbsSet.Fields("Total").Value = Val(getO(pbsO, 1, "Total"))
            ' A new invoice starts fully unpaid: Unpaid equals Total and Paid is 0.
            PbsSet.Fields("Unpaid").Value = Val(getO(pbsO, 1, "Total"))
            PbsSet.Fields("Profit").Value = Val(getO(pbsO, 1, "Profit"))
            PbsSet.Fields("Paid").Value = 0
            PbsSet.Fields("PmtMethod").Value = 9
            PbsSet.Fields("TaxB").Value = 0
            PbsSet.Fields("TaxC").Value = 0
            PbsSet.Fields("TaxD").Value = 0
            PbsSet.Fields("TaxE").Value = 0
            PbsSet.Fields("TaxF").Value = Val(getO(pbsO, 1, "GSTFree"))
            PbsSet.Fields("TaxG").Value = Val(getO(pbsO, 1, "Parts"))
            ' Exempt invoices move Parts into the tax-free bucket. With Parts 100 and GSTFree 20,
            ' TaxF 20 and TaxG 100 become TaxF 120 and TaxG 0.
            If UCase(Trim(getO(pbsO, 1, "GST"))) = "EXEMPT" Then
                PbsSet.Fields("TaxF").Value = Val(getO(pbsO, 1, "GSTFree")) + Val(getO(pbsO, 1, "Parts"))
                PbsSet.Fields("TaxG").Value = 0
                PbsSet.Fields("TaxNumber").Value = "EXEMPT"
            End If
            ' The invoice is stamped with the shift after the one stored in Info; Info itself is
            ' not changed here.
            PbsSet.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            If PBSUser > "" Then PbsSet.Fields("UserID").Value = Left(PBSUser, PbsSet.Fields("UserID").Size)
            PbsSet.Fields("Enteredfrom").Value = "BCI"
            PbsSet.Fields("Source").Value = "v12"
            PbsSet.Fields("BatchNo").Value = recBatchNo
            PbsSet.Fields("Period").Value = Val(Infoset.Fields("PeriodNo").Value & "")
            PbsSet.Fields("Year").Value = Val(Infoset.Fields("YearNo").Value & "")
            If Trim(getO(pbsO, 1, "Note")) > "" Then PbsSet.Fields("Message").Value = Left(Trim(getO(pbsO, 1, "Note")), PbsSet.Fields("Message").Size)
            If Trim(getO(pbsO, 1, "SalesMan")) > "" Then PbsSet.Fields("SalesMan").Value = Left(Trim(getO(pbsO, 1, "SalesMan")), PbsSet.Fields("SalesMan").Size)

            If UpdateRec(PbsSet) = False Then Throw New Exception("Error UpdateRec PbsTrans - " & errorMessage)
            Return True
        Catch Ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, Ex.Message)
            errorMessage = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the invoice to the customer file. Sales, profit and transaction totals go to the
    ''' CustCode customer and its monthly graph row; the amount owed goes to the BillTo account's
    ''' aging buckets. A customer code with no match is skipped without error.
    ''' </summary>
    Function CustomerUpdateDAO() As Boolean
        Try
            Dim CustTrans As Integer
            Dim CustV As Double
            Dim CustNo As String
            Dim DueDate As String
            Dim Profit As Double
            Dim BillTo As String
            Dim Total As Double

            ' CustTrans acts as a sign multiplier fixed at 1 here, and Profit is fixed at 0, so
            ' profit totals only gain 0.
            CustTrans = 1
            Total = Val(getO(pbsO, 1, "Total"))
            CustV = Val(getO(pbsO, 1, "SubTotal"))
            Profit = 0
            DueDate = Trim(getO(pbsO, 1, "DueDate"))
            ' Dates become month indices (year × 12 + month), so months can be compared and
            ' subtracted across year ends.
            Dim M2 As String = (Year(DueDateDT) * 12) + Month(DueDateDT)
            Dim M1 As String = (Year(PbsDateDT) * 12) + Month(PbsDateDT)

            CustSet.Index = "CustCode"
            CustNo = Trim(getO(pbsO, 1, "CustCode"))
            BillTo = Trim(getO(pbsO, 1, "BillTo"))
            CustSet.Seek("=", CustNo)
            If CustSet.NoMatch = False Then
                EditRec(CustSet)
                ' Sales figures are added only when the due month is not after the posting month.
                ' Month-to-date is added only when the two months match; a later due month leaves
                ' every sales total unchanged.
                If M2 <= M1 Then
                    If M2 = M1 Then
                        CustSet.Fields("SalValMtd").Value = Val(CustSet.Fields("SalValMtd").Value & "") + (Val(CustV) * CustTrans)
                        CustSet.Fields("PftValMtd").Value = Val(CustSet.Fields("PftValMtd").Value & "") + (Profit * CustTrans)
                        CustSet.Fields("TransMtd").Value = Val(CustSet.Fields("TransMtd").Value & "") + 1
                    Else
                        CustSet.Fields("SalValMtd").Value = Val(CustSet.Fields("SalValMtd").Value & "")
                        CustSet.Fields("PftValMtd").Value = Val(CustSet.Fields("PftValMtd").Value & "")
                        CustSet.Fields("TransMtd").Value = Val(CustSet.Fields("TransMtd").Value & "")
                    End If
                    CustSet.Fields("SalValYtd").Value = Val(CustSet.Fields("SalValYtd").Value & "") + (Val(CustV) * CustTrans)
                    CustSet.Fields("PftValYtd").Value = Val(CustSet.Fields("PftValYtd").Value & "") + (Profit * CustTrans)
                    CustSet.Fields("TransYtd").Value = Val(CustSet.Fields("TransYtd").Value & "") + 1

                    Dim Sales As Double = Val(CustSet.Fields("SalValMtd").Value)
                    Dim Prof As Double = Val(CustSet.Fields("PftValMtd").Value)
                    Dim Pc As Double = 0
                    ' Profit percentage is recalculated from running totals, for example sales 200
                    ' and profit 50 giving 25. Zero sales give 0 instead of dividing by zero.
                    If Sales <> 0 Then Pc = Prof * 100 / Sales
                    CustSet.Fields("PftPcMtd").Value = Pc

                    Sales = Val(CustSet.Fields("SalValYtd").Value)
                    Prof = Val(CustSet.Fields("PftValYtd").Value)
                    Pc = 0
                    If Sales <> 0 Then Pc = Prof * 100 / Sales
                    CustSet.Fields("PftPcYtd").Value = Pc

                End If
                CustSet.Fields("LSale").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                ' The first-sale date is filled only when the existing value is not a valid date,
                ' so later invoices keep the original.
                If IsDate(CustSet.Fields("FSale").Value & "") = False Then CustSet.Fields("Fsale").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                CustSet.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")

                CustSet.Fields("BatchNo").Value = recBatchNo
                UpdateRec(CustSet)

                Yr = Year(DueDateDT) : Mth = Month(DueDateDT)
                ' Graph rows are keyed by customer, year and month of the due date. A missing row
                ' is created with those key fields, and its totals start from blank values read as
                ' 0.
                CGrphSet.Seek("=", CustNo, Yr, Mth)
                If CGrphSet.NoMatch = False Then
                    EditRec(CGrphSet)
                Else
                    AddNewRec(CGrphSet)
                    CGrphSet.Fields("CustCode").Value = CustNo
                    CGrphSet.Fields("Year").Value = Yr
                    CGrphSet.Fields("Month").Value = Mth
                End If
                CGrphSet.Fields("SalesVal").Value = Val(CGrphSet.Fields("SalesVal").Value & "") + (Val(CustV) * CustTrans)
                CGrphSet.Fields("ProfitVal").Value = Val(CGrphSet.Fields("ProfitVal").Value & "") + (Profit * CustTrans)
                CGrphSet.Fields("Trans").Value = Val(CGrphSet.Fields("Trans").Value & "") + 1

                UpdateRec(CGrphSet)

            End If
            'Debiting the Account
            If BillTo <= Space(10) Then BillTo = CustNo
            ' The same recordset is searched again, so this edit starts from the current stored
            ' row, including any sales figures just saved when BillTo equals CustNo.
            CustSet.Seek("=", BillTo)
            If CustSet.NoMatch = False Then
                EditRec(CustSet)
                ' The full Total is added to the balance and to exactly one aging bucket by months
                ' between due and posting month. With M1 24003, M2 24001 goes to SixtyDays, and
                ' any M2 above 24003 goes to Future.
                CustSet.Fields("Total").Value = Val(CustSet.Fields("Total").Value & "") + Total
                If M2 = M1 Then CustSet.Fields("Current").Value = Val(CustSet.Fields("Current").Value & "") + Total
                If M2 = (M1 - 1) Then CustSet.Fields("ThirtyDays").Value = Val(CustSet.Fields("ThirtyDays").Value & "") + Total
                If M2 = (M1 - 2) Then CustSet.Fields("SixtyDays").Value = Val(CustSet.Fields("SixtyDays").Value & "") + Total
                If M2 <= (M1 - 3) Then CustSet.Fields("NinetyDays").Value = Val(CustSet.Fields("NinetyDays").Value & "") + Total
                If M2 > M1 Then CustSet.Fields("Future").Value = Val(CustSet.Fields("Future").Value & "") + Total
                CustSet.Fields("LastModified").Value = PbsDateDT.ToString("dd/MMM/yyyy")
                CustSet.Fields("BatchNo").Value = recBatchNo
                If UpdateRec(CustSet) = False Then Throw New Exception("Error UpdateRec Customer - " & errorMessage)
            End If
            Return True
        Catch Ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, Ex.Message)
            errorMessage = Ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up the rate for tax codes A to H from PBSInfo. Any other code returns 0, and the
    ''' Single result is returned as text.
    ''' </summary>
    Function Taxpc(ByVal Cde As String) As String
        Dim Rate As Single = 0
        If Cde = "A" Then Rate = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then Rate = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then Rate = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then Rate = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then Rate = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then Rate = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then Rate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then Rate = Val(Pbsinfoset.Fields("TaxRateH").Value & "")

        Return Rate
    End Function


    ''' <summary>
    ''' Produces the next document number for QOI "I", "C" or "X", with the BusInfo prefix in front.
    ''' When UpdateCounter equals True (-1) it advances and saves the counter and recBatchNo; any
    ''' other value only previews the next number.
    ''' </summary>
    Function NextNumberSeriesDAO(ByVal QOI As String, ByVal UpdateCounter As Integer) As String

        CsgnFrom = getO(pbsO, 1, "CsgnFrom")
        Dim CurrentNo As Double
        ' Consignment numbering applies only when a consignment list is present and BusInfo
        ' enables per-area invoice numbers; otherwise the Info counters are used.
        If CsgnList > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then

            CsgnAreaSet.Seek("=", CsgnList)
            If CsgnAreaSet.NoMatch = False Then
                If UpdateCounter = True Then
                    If QOI = "I" Then
                        ' An area whose own invoice counter is 0 or blank falls back to the shared
                        ' Info counter and batch number.
                        If Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") > 0 Then
                            EditRec(CsgnAreaSet) : CsgnAreaSet.Fields("InvoiceNo").Value = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1
                            CurrentNo = Val(CsgnAreaSet.Fields("InvoiceNo").Value & "")

                            recBatchNo = (Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1)
                            CsgnAreaSet.Fields("Batchno").Value = recBatchNo

                            UpdateRec(CsgnAreaSet)
                        Else

                            If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                            Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                            CurrentNo = Val(Infoset.Fields("InvoiceNo").Value & "")

                            recBatchNo = (Val(Infoset.Fields("Recbatchno").Value & "") + 1)
                            Infoset.Fields("Recbatchno").Value = recBatchNo

                            If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                        End If
                    End If
                Else
                    ' A preview of an "I" number adds one to the area counter without saving it.
                    If QOI = "I" Then CurrentNo = (Val(CsgnAreaSet.Fields("InvoiceNo").Value & "") + 1) 'First time
                End If
            Else
                ' An unknown area gives number 0, so the result is just the prefix followed by
                ' "0". In this branch, codes other than "I" also leave CurrentNo at 0.
                CurrentNo = 0
            End If
        Else
            If UpdateCounter = True Then
                If EditRec(Infoset) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)


                If QOI = "I" Then
                    Infoset.Fields("InvoiceNo").Value = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                    CurrentNo = Val(Infoset.Fields("InvoiceNo").Value & "")
                End If
                If QOI = "C" Then
                    Infoset.Fields("CreditNo").Value = Val(Infoset.Fields("CreditNo").Value & "") + 1
                    CurrentNo = Val(Infoset.Fields("CreditNo").Value & "")
                End If
                If QOI = "X" Then
                    Infoset.Fields("TransferNo").Value = Val(Infoset.Fields("TransferNo").Value & "") + 1
                    CurrentNo = Val(Infoset.Fields("TransferNo").Value & "")
                End If

                ' On this path the batch number advances for every code, so each counter update
                ' also starts a new batch.
                recBatchNo = (Val(Infoset.Fields("Recbatchno").Value & "") + 1)
                Infoset.Fields("Recbatchno").Value = recBatchNo

                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
            Else
                ' A preview adds one to the stored counter, for example InvoiceNo 41 previews 42,
                ' and nothing is written.
                If QOI = "I" Then CurrentNo = Val(Infoset.Fields("InvoiceNo").Value & "") + 1
                If QOI = "C" Then CurrentNo = Val(Infoset.Fields("CreditNo").Value & "") + 1
                If QOI = "X" Then CurrentNo = Val(Infoset.Fields("TransferNo").Value & "") + 1
            End If
        End If
        ' Str puts a leading space before positive numbers, which Trim removes, so prefix "A" and
        ' 42 give "A42".
        Return Trim(Businfoset.Fields("Prefix").Value & "") & Trim(Str(CurrentNo))
    End Function

    ''' <summary>
    ''' Retries Update after lock-type failures. Attempts at loopCount 0 to 3 are followed by a
    ''' pause and engine idle, so there are five tries before it returns False with errorMessage
    ''' set.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Dao.Recordset)
        Dim loopCount As Integer = 0
        PBS.errorMessage = ""
Ploop:
        Try
            tbl.Update()
            Return True
        Catch ex As Exception
            If loopCount <= 3 Then
                Delay()
                DBEngine.Idle()

            Else
                errorMessage = ex.Message
                Return False
            End If
        End Try
        loopCount = loopCount + 1
        GoTo Ploop
    End Function

    ''' <summary>
    ''' Same retry pattern as UpdateRec, applied to AddNew.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Dao.Recordset)
        Dim loopCount As Integer = 0
        PBS.errorMessage = ""
ALoop:
        Try
            tbl.AddNew()
            Return True
        Catch ex As Exception
            If loopCount <= 3 Then
                Delay()
                DBEngine.Idle()

            Else
                errorMessage = ex.Message
                Return False
            End If
        End Try
        loopCount = loopCount + 1
        GoTo ALoop
    End Function


    ''' <summary>
    ''' Same retry pattern as UpdateRec, applied to Edit; callers that ignore the return value
    ''' continue even when the edit never started.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Dao.Recordset)
        Dim loopCount As Integer = 0
        PBS.errorMessage = ""
eloop:
        Try
            tbl.Edit()
            Return True
        Catch ex As Exception
            If loopCount <= 3 Then
                Delay()
                DBEngine.Idle()

            Else
                errorMessage = ex.Message
                Return False
            End If
        End Try
        loopCount = loopCount + 1
        GoTo eloop
    End Function
    ''' <summary>
    ''' Same retry pattern as UpdateRec, applied to Delete.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Dao.Recordset)
        Dim loopCount As Integer = 0
        PBS.errorMessage = ""
dloop:
        Try
            tbl.Delete()
            Return True
        Catch ex As Exception
            If loopCount <= 3 Then
                Delay()
                DBEngine.Idle()

            Else
                errorMessage = ex.Message
                Return False
            End If
        End Try
        loopCount = loopCount + 1
        GoTo dloop
    End Function
    ''' <summary>
    ''' Pauses about a second through wait, then spins until the current time-of-day seconds differ
    ''' from the value captured.
    ''' </summary>
    Private Sub Delay()
        Dim x As Integer
        wait(1)
        x = Now.TimeOfDay.TotalSeconds
        Do Until x <> Now.TimeOfDay.TotalSeconds
        Loop

    End Sub

    Private Sub wait(ByVal seconds As Integer)

        ' Pauses for a certain number of seconds

        Dim l, ll As Integer

        ' The loop runs from 0 to ll inclusive, so wait(1) sleeps eleven times 100 ms, about 1.1
        ' seconds.
        ll = seconds * 10

        For l = 0 To ll
            System.Threading.Thread.Sleep(100) ' Sleeps for 100 milliseconds
        Next l

    End Sub
    ''' <summary>
    ''' Errors from closing, such as a recordset that was never opened, are swallowed, and the
    ''' result is always True.
    ''' </summary>
    Private Function closeRS(ByVal rs As Dao.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Like closeRS, it ignores close errors and always returns True.
    ''' </summary>
    Private Function closeDB(ByVal db As Dao.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception

        End Try
        Return True
    End Function

End Class
