' Posts a point-of-sale cash-out, received as one encoded dxTransaction string, into the Access
' databases under dbLocation through DAO. ProcessTransaction decodes the string into rows and
' hands them to ProcessRemoteUpdate, which opens the databases and shared recordsets, starts a
' transaction, and writes either the EFTPOS or the expense form of the cash-out. It then advances
' the batch and posting counters, commits, and may post to the general ledger afterwards. Progress
' and errors are reported through Status, and error messages begin with "!". Every record edit
' goes through retry helpers that wait between attempts.
Imports Microsoft.Office.Interop

Class UpdateCashOut

    ''' <summary>
    ''' Raised from the Status setter only when the new text differs from the current text.
    ''' </summary>
    Public Event StatusChanged(ByVal value As String)

    Private DBEngine As Microsoft.Office.Interop.Access.Dao.DBEngine

    ''' <summary>
    ''' Engine options are overridden only when DBVersion12.ini is present in the application folder
    ''' and DBNoSettings.ini is absent.
    ''' </summary>
    Sub New()
        DBEngine = New Microsoft.Office.Interop.Access.Dao.DBEngine
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") = True And System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") = False Then
            SetACERegistryOverrideOptions()
        End If
    End Sub

    Private _dbLocation As String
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
    ''' Encoded transaction text that ProcessTransaction decodes into pbsO; an empty value only sets
    ''' an "Empty dxTransaction" status.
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
    ''' <summary>
    ''' Setting the same text twice raises no second event; an initial empty string compares equal
    ''' to the unset value, so it raises none either.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(value As String)
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property

    Private _TransactionID As String
    ''' <summary>
    ''' Filled by the posting methods with the "CR" ID they write, and passed to UpdateGL.GLPost.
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
    ''' When zero, ProcessRemoteUpdate takes the next BusInfo.LastPostingUID; otherwise the given
    ''' value is kept and the stored counter is raised to it if it is larger.
    ''' </summary>
    Public Property PostingUID() As Double
        Get
            Return _PostingUID
        End Get
        Set(value As Double)
            _PostingUID = value
        End Set
    End Property

    ''' <summary>
    ''' Rows of the first table in dxTransaction; the posting methods read only row 1 of it.
    ''' </summary>
    Private pbsO() As String
    Private stkO() As String
    Private DueDateDT As Date
    Private PbsDateDT As Date
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False
    Private Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Private Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Private Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' Holds -1 only between BeginTrans and CommitTrans, so the error handler rolls back only a
    ''' transaction that is still open.
    ''' </summary>
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate, CsgnWH As String
    Private CsgnIEGI As String
    Private CsgnList As String
    Private CsgnFrom As String
    Private PBSUser As String
    Private CsgnYN As Boolean
    Private recBatchNo As Double
    Private InvoiceNo, CreditNo As String
    Private PrimaryGSTRate As Double
    Private GSTIncPrice As Double
    Private PostingID As String
    ''' <summary>
    ''' Read from BusInfo when the recordsets open; when True, PbsTrans rows go to PBO.Mdb instead
    ''' of PBS.Mdb.
    ''' </summary>
    Private Activated999 As Boolean = False


    Private Sub SetACERegistryOverrideOptions()

        Try

            Dim dbExclusiveAsyncDelay As Integer = 60
            Dim dbSharedAsyncDelay As Integer = 61         'Not used in Access
            Dim dbFlushTransactionTimeout As Integer = 66  'Not used in Access
            Dim dbUserCommitSync As Integer = 58           'Not used in Access
            Dim dbImplicitCommitSync As Integer = 59
            Dim dbLockRetry As Integer = 57                'Not used in Access
            Dim dbPageTimeout As Integer = 6               'Not used in Access
            Dim dbMaxBufferSize As Integer = 8
            Dim dbMaxLocksPerFile As Integer = 62
            Dim dbLockDelay As Integer = 63
            Dim dbRecycleLVs As Integer = 65               'Not used in Access

            Dim ACECacheSize As String = "4096"
            Dim ACEMaxLocksPerFile As String = ""
            Dim ACEDBSetOptionValue As String = "yes"
            Dim fs As System.IO.FileStream
            Dim sr As System.IO.StreamReader
            Dim registrylocation As String

            ' Only the first line of DBSettings.ini is read, as comma-separated key:value pairs
            ' with case-insensitive keys; for example
            ' "dbMaxBufferSize:8192,dbImplicitCommitSync:no" sets a cache of 8192 and commit sync
            ' "no".
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") = True Then
                registrylocation = ""
                fs = New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                Using (fs)
                    sr = New System.IO.StreamReader(fs)
                    Using (sr)
                        registrylocation = sr.ReadLine()
                        sr.Close()
                    End Using
                End Using
                If registrylocation > "" Then
                    Dim i As Integer = 0
                    Dim settingsArray() As String = registrylocation.Split(",")
                    For i = 0 To settingsArray.Length - 1
                        'ACE Cache Size
                        If settingsArray(i).Split(":").Length >= 2 Then
                            If LCase(settingsArray(i).Split(":")(0)) = "dbmaxbuffersize" Then ACECacheSize = Trim(settingsArray(i).Split(":")(1))
                            If LCase(settingsArray(i).Split(":")(0)) = "dbmaxlocksperfile" Then ACEMaxLocksPerFile = Trim(settingsArray(i).Split(":")(1))
                            If LCase(settingsArray(i).Split(":")(0)) = "dbimplicitcommitsync" Then ACEDBSetOptionValue = Trim(settingsArray(i).Split(":")(1))
                        End If
                    Next

                End If
            End If

            ' The implicit commit option is applied only for the exact values "yes" or "no", so
            ' any other text leaves the engine default in place.
            If ACEDBSetOptionValue = "yes" Or ACEDBSetOptionValue = "no" Then DBEngine.SetOption(dbImplicitCommitSync, ACEDBSetOptionValue)   ' no makes it slower for transaction
            If ACECacheSize > "" Then DBEngine.SetOption(dbMaxBufferSize, Val(ACECacheSize))
            ' Lock limits of 9500 or less, or non-numeric text, which Val turns into 0, are never
            ' applied.
            If Val(ACEMaxLocksPerFile) > 9500 Then DBEngine.SetOption(dbMaxLocksPerFile, Val(ACEMaxLocksPerFile))  'Shouldn't need to set for Access

        Catch ex As Exception
            ' Failures are only logged, so the engine keeps whatever options were set before the
            ' error.
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)

        End Try

    End Sub

    Public Sub ProcessTransaction()

        Dim CurDir As String
        Try
            Dim StkArray() As String
            Dim tmpLocation As String

            tmpLocation = _dxTransaction
            ' The working directory and drive are switched to dbLocation for the update and
            ' restored afterwards on both the success path and the error path.
            CurDir = FileSystem.CurDir
            FileSystem.ChDir(dbLocation)
            ' A drive letter is taken from the path only when its second character is a colon, so
            ' UNC paths change the directory without changing the drive.
            If Mid(dbLocation, 2, 1) = ":" Then
                FileSystem.ChDrive(Mid(dbLocation, 1, 1))
            End If

            If tmpLocation > "" Then
                ' The escape pairs are expanded into PBS's split strings before splitting; "^"
                ' becomes "&", and "~~", "~_" and "~|" become the table, column and row
                ' separators.
                tmpLocation = tmpLocation.Replace("^", "&")
                tmpLocation = tmpLocation.Replace("~~", PBS.splitTables)
                tmpLocation = tmpLocation.Replace("~_", PBS.splitColumns)
                tmpLocation = tmpLocation.Replace("~|", PBS.splitRows)
                StkArray = tmpLocation.Split(PBS.splitTables)
                pbsO = StkArray(0).Split(PBS.splitRows)
                ProcessRemoteUpdate()
            Else
                Status = "Empty dxTransaction ..."
            End If
            If Mid(CurDir, 2, 1) = ":" Then
                FileSystem.ChDrive(Mid(CurDir, 1, 1))
            End If
            FileSystem.ChDir(CurDir)
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
            Try
                ' Errors while restoring the directory are swallowed so that the original error
                ' stays in Status.
                If Mid(CurDir, 2, 1) = ":" Then FileSystem.ChDrive(Mid(CurDir, 1, 1))
                FileSystem.ChDir(CurDir)
            Catch
            End Try
        End Try


    End Sub

    Private Sub ProcessRemoteUpdate()

        Try
            ' Cleared before opening so that a failure in OpenRecordsets does not trigger a
            ' rollback of a transaction that was never begun.
            DBBeginTrans = 0
            OpenRecordsets()

            CsgnWH = Trim(Infoset.Fields("CsgnWH").Value & "")
            PbsDate = Trim(Infoset.Fields("PbsDate").Value & "")
            CsgnYN = CBool(Infoset.Fields("CsgnYn").Value & "")

            'Begin Transaction on PBS
            DBEngine.BeginTrans()
            DBBeginTrans = -1
            Status = "Updating Cash Out..."

            ' A "Type" of "cashout", compared trimmed and case-insensitively, selects the two-row
            ' EFTPOS posting; any other value posts a single expense row.
            If LCase(Trim(PBS.getO(pbsO, 1, "Type"))) = "cashout" Then
                If UpdateCashOutEftPOS() = False Then Throw New Exception("Error-CRCashOut " & PBS.errorMessage)
            Else
                If UpdateCashOutExpense() = False Then Throw New Exception("Error-CRCashOutExpense " & PBS.errorMessage)
            End If

            'SET PostingID
            Status = "Finalising Update ..."
            EditRec(Businfoset)
            ' With a stored LastPostingUID of 100, a zero _PostingUID becomes 101 and is stored; a
            ' supplied 105 raises the store to 105; a supplied 90 leaves the store at 100.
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

            ' GLDirectUpdate is read after the commit, so a GL posting failure cannot undo the
            ' cash-out; its result only changes the final Status text.
            Dim DoGL As Boolean = False
            Dim GLTrans As Microsoft.Office.Interop.Access.Dao.Recordset = Pbsdb.OpenRecordset("Select GLDirectUpdate from " & _
                                                                                               "GLInfo")
            If GLTrans.RecordCount > 0 Then
                GLTrans.MoveFirst()
                DoGL = GLTrans.Fields("GLDirectUpdate").Value
            End If
            GLTrans.Close()

            If CloseRecordsets() = False Then Throw New Exception("Error-Closing Recordsets " & PBS.errorMessage)

            If DoGL Then
                'post to GL
                Dim GL As New UpdateGL
                GL.dbLocation = dbLocation
                Dim GLP As String = GL.GLPost(dbLocation, _TransactionID, 0, False)
                ' GLPost signals an error with a leading "!", which is appended to the completed
                ' status instead of replacing it.
                If Mid(GLP, 1, 1) = "!" Then
                    Status = "Completed:" & GLP
                Else
                    Status = "Completed..."
                End If
            Else
                Status = "Completed..."
            End If

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message & " : " & _dxTransaction)
            ' The rollback runs before CloseRecordsets so that no uncommitted edits are pending
            ' when the databases close.
            If DBBeginTrans = -1 Then
                DBEngine.Rollback()
            End If
            CloseRecordsets()
            Status = "!" & ex.Message
        End Try

    End Sub


    Private Sub OpenRecordsets()

        ' Both databases are opened shared and writable with the PBS.dbPwd password; PBO.Mdb is
        ' used only for PbsTrans when Activated999 is set.
        Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & PBS.dbPwd)
        Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & PBS.dbPwd)

        Infoset = Pbsdb.OpenRecordset("Info")
        Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
        Businfoset = Pbsdb.OpenRecordset("BusInfo")
        ' Activated999 is read before MoveFirst, which relies on the freshly opened BusInfo
        ' recordset already being on its first record.
        Activated999 = Businfoset.Fields("Activated999").Value
        CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")

        ' Seeking needs a table-type recordset with an index, so the "Area" index is set here for
        ' lookups by area code.
        CsgnAreaSet.Index = "Area"

        Infoset.MoveFirst()
        Pbsinfoset.MoveFirst()
        Businfoset.MoveFirst()

    End Sub

    ''' <summary>
    ''' Closing stops at the first failure, leaving the later recordsets open but still closing both
    ''' databases, and returns False with PBS.errorMessage set.
    ''' </summary>
    Private Function CloseRecordsets() As Boolean

        Try
            Infoset.Close()
            Pbsinfoset.Close()
            Businfoset.Close()
            CsgnAreaSet.Close()
            Pbsdb.Close()
            Pbodb.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            closeDB(Pbsdb)
            closeDB(Pbodb)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes two PbsTrans "CR" rows that share one batch number and ID: a cash row with Received
    ''' negated and PmtMethod "1", then a row with the positive amount whose PmtMethod is the first
    ''' character of PmtType; a Received of 50 gives -50 and +50. Returns False with
    ''' PBS.errorMessage set on any failure.
    ''' </summary>
    Private Function UpdateCashOutEftPOS() As Boolean

        Try

            Dim PbsTrans As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim DotPos As Integer
            If Activated999 = False Then
                PbsTrans = Pbsdb.OpenRecordset("PbsTrans")
            Else
                PbsTrans = Pbodb.OpenRecordset("PbsTrans")
            End If
            ' Assigning the text to a Date throws if it cannot be parsed, which makes the method
            ' return False and the caller roll back.
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            PbsDateDT = Infoset.Fields("PBSDate").Value

            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)
            CsgnIEGI = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnList = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnIE")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")

            ' Passing -1 also stores the incremented counter, inside the caller's open
            ' transaction.
            recBatchNo = NextBatchNo(-1)
            AddNewRec(PbsTrans)
            PbsTrans.Fields("CustCode").Value = Infoset.Fields("CashCust").Value & ""
            PbsTrans.Fields("Billto").Value = Infoset.Fields("CashCust").Value & ""
            PbsTrans.Fields("Reference").Value = "Cash Out"
            ' Str gives a leading space for positive numbers, so Trim is needed; batch 42 becomes
            ' "CR42".
            PbsTrans.Fields("ID").Value = "CR" & Trim(Str(recBatchNo))
            _TransactionID = PbsTrans.Fields("Id").Value
            PbsTrans.Fields("TrnType").Value = "CR"
            ' Dates are stored as text with the day, the abbreviated month name and a four-digit
            ' year.
            PbsTrans.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            PbsTrans.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            If CsgnIEGI > "" Then PbsTrans.Fields("Area").Value = CsgnIEGI
            If Trim(PBS.getO(pbsO, 1, "SPList")) > "" Then
                ' The salesman code is the text up to the first " -"; "JS - Name" gives InStr 3,
                ' so Left keeps "JS ". Without " -", DotPos is 0 and the field is set to an empty
                ' string.
                DotPos = InStr(Trim(PBS.getO(pbsO, 1, "SPList")), " -")
                PbsTrans.Fields("SalesMan").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "SPList")), DotPos)
            End If
            PbsTrans.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            PbsTrans.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            ' Free-text inputs are cut to the field's defined Size so that the update does not
            ' fail on overlong values.
            If PBSUser > "" Then PbsTrans.Fields("UserID").Value = Microsoft.VisualBasic.Left(PBSUser, PbsTrans.Fields("UserID").Size)
            PbsTrans.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            PbsTrans.Fields("Name").Value = "Cash Out"
            ' An explicit SalesMan value, when present, overrides the one taken from SPList on
            ' this first row only.
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsTrans.Fields("SalesMan").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsTrans.Fields("SalesMan").Size)
            PbsTrans.Fields("Received").Value = Val(PBS.getO(pbsO, 1, "Received")) * -1
            PbsTrans.Fields("Apply0").Value = Val(PBS.getO(pbsO, 1, "Received")) * -1
            PbsTrans.Fields("Apply30").Value = 0
            PbsTrans.Fields("Apply60").Value = 0
            PbsTrans.Fields("Apply90").Value = 0

            PbsTrans.Fields("BatchNo").Value = recBatchNo
            PbsTrans.Fields("PmtMethod").Value = "1"
            ' A numeric PmtType of 8 marks the payment as a cheque; every other type is recorded
            ' as EFTPOS.
            If Val(PBS.getO(pbsO, 1, "PmtType")) = 8 Then
                PbsTrans.Fields("Reference").Value = "CashChq"
            Else
                PbsTrans.Fields("Reference").Value = "CashEftPos"
            End If
            If Trim(PBS.getO(pbsO, 1, "Note")) > "" Then PbsTrans.Fields("Note1").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "Note")), PbsTrans.Fields("Note1").Size)

            PbsTrans.Fields("EnteredFrom").Value = "POS"
            PbsTrans.Fields("Source").Value = "v12"

            If UpdateRec(PbsTrans) = False Then Throw New Exception("Error UpdateRec PbsTrans - " & PBS.errorMessage)

            ' The second row repeats the header fields but leaves Reference unset until the
            ' PmtType branch below.
            AddNewRec(PbsTrans)
            PbsTrans.Fields("CustCode").Value = Infoset.Fields("CashCust").Value & ""
            PbsTrans.Fields("Billto").Value = Infoset.Fields("CashCust").Value & ""
            PbsTrans.Fields("ID").Value = "CR" & Trim(Str(recBatchNo))
            PbsTrans.Fields("TrnType").Value = "CR"
            PbsTrans.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            PbsTrans.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            If CsgnIEGI > "" Then PbsTrans.Fields("Area").Value = CsgnIEGI
            If Trim(PBS.getO(pbsO, 1, "SPList")) > "" Then
                DotPos = InStr(Trim(PBS.getO(pbsO, 1, "SPList")), " -")
                PbsTrans.Fields("SalesMan").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "SPList")), DotPos)
            End If
            PbsTrans.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            PbsTrans.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            If PBSUser > "" Then PbsTrans.Fields("UserID").Value = Microsoft.VisualBasic.Left(PBSUser, PbsTrans.Fields("UserID").Size)
            PbsTrans.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            PbsTrans.Fields("Name").Value = "Cash Out"

            PbsTrans.Fields("Received").Value = Val(PBS.getO(pbsO, 1, "Received"))
            PbsTrans.Fields("Apply0").Value = Val(PBS.getO(pbsO, 1, "Received"))
            PbsTrans.Fields("Apply30").Value = 0
            PbsTrans.Fields("Apply60").Value = 0
            PbsTrans.Fields("Apply90").Value = 0

            PbsTrans.Fields("BatchNo").Value = recBatchNo
            ' Only the first character of PmtType is kept, so a two-digit type such as "12" is
            ' stored as "1".
            PbsTrans.Fields("PmtMethod").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "PmtType")), 1)
            If Val(PBS.getO(pbsO, 1, "PmtType")) = 8 Then
                PbsTrans.Fields("Reference").Value = "CashChq"
            Else
                PbsTrans.Fields("Reference").Value = "CashEftPos"
            End If

            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then PbsTrans.Fields("GLCode").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "GLCode")), PbsTrans.Fields("GLCode").Size)
            If Trim(PBS.getO(pbsO, 1, "Drawer")) > "" Then PbsTrans.Fields("Drawer").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "Drawer")), PbsTrans.Fields("Drawer").Size)
            If Trim(PBS.getO(pbsO, 1, "Bank")) > "" Then PbsTrans.Fields("Bank").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "Bank")), PbsTrans.Fields("Bank").Size)
            If Trim(PBS.getO(pbsO, 1, "Branch")) > "" Then PbsTrans.Fields("Branch").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "Branch")), PbsTrans.Fields("Branch").Size)
            If Trim(PBS.getO(pbsO, 1, "Note")) > "" Then PbsTrans.Fields("Note1").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "Note")), PbsTrans.Fields("Note1").Size)

            PbsTrans.Fields("EnteredFrom").Value = "POS"
            PbsTrans.Fields("Source").Value = "v12"

            If UpdateRec(PbsTrans) = False Then Throw New Exception("Error UpdateRec PbsTrans - " & PBS.errorMessage)

            PbsTrans.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes a single PbsTrans "CR" row with both Received and GST negated, then closes the
    ''' recordset. Returns False with PBS.errorMessage set on failure.
    ''' </summary>
    Private Function UpdateCashOutExpense() As Boolean

        Try

            Dim PbsTrans As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim DotPos As Integer
            DueDateDT = PBS.getO(pbsO, 1, "DueDate")
            PbsDateDT = Infoset.Fields("PBSDate").Value

            PrimaryGSTRate = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
            GSTIncPrice = Val(Pbsinfoset.Fields("GSTIncPrice").Value)
            CsgnIEGI = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnList = PBS.getO(pbsO, 1, "CsgnIE")
            CsgnFrom = PBS.getO(pbsO, 1, "CsgnIE")
            PBSUser = PBS.getO(pbsO, 1, "PBSUser")

            ' The batch number here is taken before the target recordset is opened, unlike in
            ' UpdateCashOutEftPOS; the caller's transaction covers both orders.
            recBatchNo = NextBatchNo(-1)
            If Activated999 = False Then
                PbsTrans = Pbsdb.OpenRecordset("PbsTrans")
            Else
                PbsTrans = Pbodb.OpenRecordset("PbsTrans")
            End If
            AddNewRec(PbsTrans)
            PbsTrans.Fields("CustCode").Value = Infoset.Fields("CashCust").Value & ""
            PbsTrans.Fields("Billto").Value = Infoset.Fields("CashCust").Value & ""
            PbsTrans.Fields("Reference").Value = "Cash Out"
            PbsTrans.Fields("ID").Value = "CR" & Trim(Str(recBatchNo))
            _TransactionID = PbsTrans.Fields("Id").Value
            PbsTrans.Fields("TrnType").Value = "CR"
            PbsTrans.Fields("Date").Value = PbsDateDT.ToString("dd/MMM/yyyy")
            PbsTrans.Fields("DueDate").Value = DueDateDT.ToString("dd/MMM/yyyy")

            If CsgnIEGI > "" Then PbsTrans.Fields("Area").Value = CsgnIEGI
            If Trim(PBS.getO(pbsO, 1, "SPList")) > "" Then
                DotPos = InStr(Trim(PBS.getO(pbsO, 1, "SPList")), " -")
                PbsTrans.Fields("SalesMan").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "SPList")), DotPos)
            End If
            PbsTrans.Fields("Period").Value = Infoset.Fields("PeriodNo").Value & ""
            PbsTrans.Fields("Year").Value = Infoset.Fields("YearNo").Value & ""
            If PBSUser > "" Then PbsTrans.Fields("UserID").Value = Microsoft.VisualBasic.Left(PBSUser, PbsTrans.Fields("UserID").Size)
            PbsTrans.Fields("ShiftNo").Value = Val(Infoset.Fields("ShiftNo").Value & "") + 1
            PbsTrans.Fields("Name").Value = "Cash Out"
            If Trim(PBS.getO(pbsO, 1, "SalesMan")) > "" Then PbsTrans.Fields("SalesMan").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "SalesMan")), PbsTrans.Fields("SalesMan").Size)

            PbsTrans.Fields("Received").Value = Val(PBS.getO(pbsO, 1, "Received")) * -1
            PbsTrans.Fields("GST").Value = Val(PBS.getO(pbsO, 1, "GST")) * -1

            PbsTrans.Fields("Apply0").Value = Val(PBS.getO(pbsO, 1, "Received")) * -1
            PbsTrans.Fields("Apply30").Value = 0
            PbsTrans.Fields("Apply60").Value = 0
            PbsTrans.Fields("Apply90").Value = 0

            PbsTrans.Fields("BatchNo").Value = recBatchNo
            PbsTrans.Fields("PmtMethod").Value = "1"
            ' Replaces the "Cash Out" reference set above with the same value, so expense rows
            ' always carry "Cash Out".
            PbsTrans.Fields("Reference").Value = "Cash Out"

            If Trim(PBS.getO(pbsO, 1, "GLCode")) > "" Then PbsTrans.Fields("GLCode").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "GLCode")), PbsTrans.Fields("GLCode").Size)
            If Trim(PBS.getO(pbsO, 1, "Note")) > "" Then PbsTrans.Fields("Note1").Value = Microsoft.VisualBasic.Left(Trim(PBS.getO(pbsO, 1, "Note")), PbsTrans.Fields("Note1").Size)

            PbsTrans.Fields("EnteredFrom").Value = "POS"
            PbsTrans.Fields("Source").Value = "v12"
            'GL Integration
            If Pbsinfoset.Fields("GLSalesYN").Value = True And Pbsinfoset.Fields("NoReceiptIntegration").Value = False Then PbsTrans.Fields("GLStatus").Value = "PBS"

            If UpdateRec(PbsTrans) = False Then Throw New Exception("Error UpdateRec PbsTrans - " & PBS.errorMessage)

            PbsTrans.Close()
            Return True
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the next receipt batch number, from the matching CsgnArea row when an area is set
    ''' and BusInfo.CsgnInvoiceNumbers is True, otherwise from Info.Recbatchno. Only an
    ''' UpdateCounter of -1 stores the new value, so any other argument just previews it; for
    ''' example, a stored 41 returns 42.
    ''' </summary>
    Public Function NextBatchNo(ByVal UpdateCounter As Integer) As Long
        ' This local recordset hides the class field of the same name, so the shared CsgnAreaSet
        ' opened in OpenRecordsets is left untouched.
        Dim CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset

        recBatchNo = 0
        If CsgnIEGI > "" And Businfoset.Fields("CsgnInvoiceNumbers").Value = True Then
            CsgnAreaSet = Pbsdb.OpenRecordset("CsgnArea")
            CsgnAreaSet.Index = "Area"
            CsgnAreaSet.Seek("=", CsgnIEGI)
            ' An area code with no CsgnArea row yields 0 and updates no counter, which gives the
            ' ID "CR0".
            If CsgnAreaSet.NoMatch = False Then
                recBatchNo = Val(CsgnAreaSet.Fields("Batchno").Value & "") + 1
                If UpdateCounter = -1 Then
                    EditRec(CsgnAreaSet)
                    CsgnAreaSet.Fields("Batchno").Value = recBatchNo
                    If UpdateRec(CsgnAreaSet) = False Then Throw New Exception("Error UpdateRec CsgnArea - " & PBS.errorMessage)
                End If
            Else
                recBatchNo = 0
            End If
            CsgnAreaSet.Close()
        Else
            recBatchNo = Val(Infoset.Fields("Recbatchno").Value & "") + 1
            If UpdateCounter = -1 Then
                EditRec(Infoset)
                Infoset.Fields("Recbatchno").Value = recBatchNo
                If UpdateRec(Infoset) = False Then Throw New Exception("Error UpdateRec Info - " & PBS.errorMessage)
            End If
        End If

        Return recBatchNo

    End Function

    ''' <summary>
    ''' Returns the rate for tax codes "A" to "H", matched case-sensitively, converted from Single
    ''' to text; any other code gives "0".
    ''' </summary>
    Public Function Taxpc(ByVal Cde As String) As String

        Dim TaxPercent As Single = 0

        If Cde = "A" Then TaxPercent = Val(Pbsinfoset.Fields("TaxRateA").Value & "")
        If Cde = "B" Then TaxPercent = Val(Pbsinfoset.Fields("TaxRateB").Value & "")
        If Cde = "C" Then TaxPercent = Val(Pbsinfoset.Fields("TaxRateC").Value & "")
        If Cde = "D" Then TaxPercent = Val(Pbsinfoset.Fields("TaxRateD").Value & "")
        If Cde = "E" Then TaxPercent = Val(Pbsinfoset.Fields("TaxRateE").Value & "")
        If Cde = "F" Then TaxPercent = Val(Pbsinfoset.Fields("TaxRateF").Value & "")
        If Cde = "G" Then TaxPercent = Val(Pbsinfoset.Fields("TaxRateG").Value & "")
        If Cde = "H" Then TaxPercent = Val(Pbsinfoset.Fields("TaxRateH").Value & "")

        Return TaxPercent

    End Function

    ''' <summary>
    ''' Up to five Update attempts are made with a pause after each of the first four failures,
    ''' RetryCount 0 through 3; only the fifth failure returns False with the message in
    ''' PBS.errorMessage.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)

        Dim RetryCount As Integer = 0
        ' The message is cleared on entry so that callers never see an error left from an earlier
        ' call.
        PBS.errorMessage = ""

        Do
            Try
                tbl.Update(Microsoft.Office.Interop.Access.Dao.UpdateTypeEnum.dbUpdateRegular)
                Return True
            Catch ex As Exception
                If RetryCount <= 3 Then
                    Delay()
                    ' Idle lets the engine finish pending work and release read locks before the
                    ' next attempt.
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop

    End Function

    ''' <summary>
    ''' Follows the same five-attempt pattern as UpdateRec, around AddNew.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)

        Dim RetryCount As Integer = 0
        PBS.errorMessage = ""

        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If RetryCount <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop

    End Function

    ''' <summary>
    ''' Follows the same five-attempt pattern around Edit; callers here ignore its result, so a
    ''' failed Edit shows up only at the following Update.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)

        Dim RetryCount As Integer = 0
        PBS.errorMessage = ""

        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If RetryCount <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop

    End Function

    ''' <summary>
    ''' Follows the same retry pattern around Delete.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)

        Dim RetryCount As Integer = 0
        PBS.errorMessage = ""

        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If RetryCount <= 3 Then
                    Delay()
                    DBEngine.Idle()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            RetryCount = RetryCount + 1
        Loop

    End Function

    ''' <summary>
    ''' Pauses about 1.1 seconds through wait, then busy-loops while the whole-second value of the
    ''' time of day stays unchanged, blocking the calling thread throughout.
    ''' </summary>
    Private Sub Delay()

        wait(1)
        'synchronous delay
        Dim dtime As Integer = Now.TimeOfDay.TotalSeconds
        While dtime = Now.TimeOfDay.TotalSeconds

        End While

    End Sub

    Private Sub wait(ByVal seconds As Integer)

        ' The inclusive loop runs seconds*10+1 times, so wait(1) sleeps 11 × 100 ms.
        For i As Integer = 0 To seconds * 10 Step 1
            System.Threading.Thread.Sleep(100)
        Next

    End Sub

    ''' <summary>
    ''' Closing errors are swallowed and True is always returned, so the helper is usable on
    ''' recordsets that may already be closed.
    ''' </summary>
    Private Function closeRS(ByVal rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean

        Try
            rs.Close()
        Catch ex As Exception
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Used on the CloseRecordsets error path, where the databases must still be closed even though
    ''' an earlier Close threw.
    ''' </summary>
    Private Function closeDB(ByVal db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean

        Try
            db.Close()
        Catch ex As Exception
        End Try

        Return True

    End Function

End Class
