' UpdatePOS posts a POS transaction that arrives as one delimited string into Access databases
' through DAO. A caller sets dxTransaction, along with properties such as dbLocation, and then
' calls ProcessTransaction. ProcessTransaction turns the escape sequences into the PBS separators,
' splits the string into the pbsO and stkO row arrays, and hands control to Post. The constructor
' may tune this instance's DBEngine from ini files before any database is opened. checkUIDS
' rewrites the uid values in stkO against the Stktrans table in Pbodb. Failures are logged through
' PBS.LogError and reported through Status, which raises StatusChanged.
Partial Friend Class UpdatePOS

    Public Event StatusChanged As StatusChangedEventHandler

    ''' <summary>
    ''' Each instance owns its own engine, so the options set in the constructor affect only the
    ''' databases this instance opens.
    ''' </summary>
    Private DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    Private _dbLocation As String
    Private _dxTransaction As String
    Private _Status As String
    Private _PostingUID As Double
    Private _TransactionID As String = ""
    ''' <summary>
    ''' Rows of the first table in the transaction. stkO holds the second table. checkUIDS treats
    ''' element 0 of stkO as the header row and reads data rows from index 1 by column name.
    ''' </summary>
    Private pbsO() As String
    Private stkO() As String
    Private DueDateDT As Date
    Private PbsDateDT As Date
    Private EntryDateDt As Date
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False
    Private Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Private Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Private Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Prodset As Object
    Private PGrphSet As Object
    Private CsgnGrphSet As Object
    Private CustGrpGrphSet As Object
    Private Custset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CGrphset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Altset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private KitInvset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Markupset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Grpset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private InvPmtSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private PrceSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private COInvSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private BOSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private GLInfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private DBBeginTrans As Integer
    Private Mth As Integer
    Private Yr As Integer
    Private PbsDate As String
    Private CsgnWH As String
    Private CsgnIE As String
    Private CsgnIEFrom As String
    Private CsgnList As String
    Private Recall As String
    Private PBSUser As String
    Private ProductLocation As String
    Private Account As Integer
    Private BackOrders As Integer
    Private Scan As Integer
    Private CsgnYN As Boolean
    Private DontUpdateSupplier As Boolean
    Private UpdateCurrentCost As Boolean
    Private rc As Boolean
    Private recBatchNo As Double
    Private InvoiceNo As String
    Private PackSlipNo As String
    Private QuoteNo As String
    Private SubTotal As Decimal
    Private Freight As Decimal
    Private SalesTax As Decimal
    Private PartSalesTax As Decimal
    Private LabourSalesTax As Decimal
    Private CalcSalesTax As Decimal
    Private Total As Decimal
    Private COGS As Decimal
    Private NSCOGS As Decimal
    Private Labour As Decimal
    Private FreightSalesTax As Decimal
    Private InvPaid As Decimal
    Private Invcost As Decimal
    Private InvProfit As Decimal
    Private Invlabour As Decimal
    Private InvParts As Decimal
    Private CashDiscRate As Decimal
    Private CashDiscAmount As Decimal
    Private Commrate As Decimal
    Private CommAmount As Decimal
    Private Tendered As Decimal
    Private Change As Decimal
    Private PrimaryGSTRate As Single
    Private PayDays As Integer
    Private PayDate As String
    Private PayDateDT As Date
    Private RetailTax As Single
    Private CurrArea As String
    Private KitUpdating As Integer
    Private PromoLine As Integer
    Private Items As Integer
    Private Paymethod As Integer
    Private AllowCashDisc As Integer
    Private BackOrderYN As Integer
    Private DontJump As Integer
    Private Jobactivated As Integer
    Private GSTIncPrice As Boolean
    Private ApplyInvoiceNo As String
    Private InvType As String
    Private LastRODate As String
    Private LastROInvoice As String
    Private CsgnQty As Single
    Private EntryDate As String
    Private COReference As String
    Private SalesTaxInc As Single
    Private RoundTo As Single
    Private Note As String
    Private QOIType As String
    Private PostingID As String
    Private Activated999 As Boolean = False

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

    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal Value As String)
            ' The event is raised before the field is updated, so a handler that reads Status
            ' still sees the old value. _Status starts as Nothing, which VB compares equal to "",
            ' so assigning "" first raises nothing.
            If Value <> _Status Then RaiseEvent StatusChanged(Value)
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
        ' Engine options are applied only when DBVersion12.ini exists in the application folder
        ' and DBNoSettings.ini does not.
        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then SetACERegistryOverrideOptions()
    End Sub

    Private Sub SetACERegistryOverrideOptions()
        Try
            ' These are option identifiers passed to DBEngine.SetOption. Of them, only
            ' DBImplicitCommitSync, DBMaxBufferSize and DBMaxLocksPerFile are used below.
            Dim DBExclusiveAsyncDelay As Integer = 60
            Dim DBSharedAsyncDelay As Integer = 61
            Dim DBFlushTransactionTimeout As Integer = 66
            Dim DBUserCommitSync As Integer = 58
            Dim DBImplicitCommitSync As Integer = 59
            Dim DBLockRetry As Integer = 57
            Dim DBPageTimeout As Integer = 6
            Dim DBLockDelay As Integer = 63
            Dim DBMaxLocksPerFile As Integer = 62
            Dim DBRecycleLVs As Integer = 65
            Dim DBMaxBufferSize As Integer = 8


            ' These defaults apply when there is no DBSettings.ini. The buffer size of 4096 is
            ' still set, while max locks stays empty and is therefore never applied.
            Dim DBMaxBufferSizeSetting As String = "4096"
            Dim DBMaxLocksPerFileSetting As String = ""
            Dim DBImplicitTransactionSetting As String = "yes"
            ' After parsing, implicit commit is set only for exactly "yes" or "no", which is
            ' case-sensitive. Max locks is applied only above 9500, so 9000 is ignored and 20000
            ' is set.
            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                'read in the Database settings
                Dim lline As String = ""
                ' Only the first line of the file is read. Opening with FileShare.Read lets other
                ' processes keep reading the file at the same time.
                Using fs = New IO.FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Using sr = New IO.StreamReader(fs)
                        lline = sr.ReadLine()
                        sr.Close()
                    End Using
                End Using
                ' An empty file makes ReadLine return Nothing, which compares as "", so parsing is
                ' skipped and the defaults stand.
                If lline > "" Then
                    Dim I As Integer = 0
                    ' The expected format is comma-separated key:value pairs. For example,
                    ' "dbmaxbuffersize:8192,dbmaxlocksperfile:20000" yields "8192" and "20000".
                    ' Keys are lowercased but not trimmed, so a pair with a leading space is
                    ' ignored. Values are trimmed, and anything after a second colon is dropped.
                    Dim lines As String() = lline.Split(",")
                    For I = 0 To lines.Length - 1
                        If lines(I).Split(":").Length >= 2 Then
                            If LCase(lines(I).Split(":")(0)) = "dbmaxbuffersize" Then
                                DBMaxBufferSizeSetting = Trim(lines(I).Split(":")(1))
                            End If
                            If LCase(lines(I).Split(":")(0)) = "dbmaxlocksperfile" Then
                                DBMaxLocksPerFileSetting = Trim(lines(I).Split(":")(1))
                            End If
                            If LCase(lines(I).Split(":")(0)) = "dbimplicitcommitsync" Then
                                DBImplicitTransactionSetting = Trim(lines(I).Split(":")(1))
                            End If
                        End If
                    Next
                End If
            End If
            'Implicit transaction (yes or no) default=no
            If DBImplicitTransactionSetting = "yes" Or DBImplicitTransactionSetting = "no" Then DBEngine.SetOption(DBImplicitCommitSync, DBImplicitTransactionSetting)
            'buffer size
            If DBMaxBufferSizeSetting > "" Then DBEngine.SetOption(DBMaxBufferSize, Val(DBMaxBufferSizeSetting))
            'locking
            If Val(DBMaxLocksPerFileSetting) > 9500 Then DBEngine.SetOption(DBMaxLocksPerFile, Val(DBMaxLocksPerFileSetting))
        Catch ex As Exception
            ' Any failure while reading the file or setting an option is logged and swallowed, so
            ' construction continues with whatever options were already applied.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' On success Status is left to Post. On empty input, or on any exception including one
    ''' escaping Post, Status gets a message, and error messages start with "!".
    ''' </summary>
    Public Sub ProcessTransaction()
        Dim dxLines() As String
        Dim stmt As String
        Try
            stmt = _dxTransaction
            If stmt > "" Then
                ' "^" is restored to "&" first. Then the escape pairs "~~", "~_" and "~|" become
                ' the table, column and row separators that the split steps and PBS.getO rely on.
                stmt = stmt.Replace("^", "&")
                stmt = stmt.Replace("~~", PBS.splitTables)
                stmt = stmt.Replace("~_", PBS.splitColumns)
                stmt = stmt.Replace("~|", PBS.splitRows)
                ' The string must contain at least two tables. With only one, dxLines(1) throws,
                ' the Catch reports it and Post is never called.
                dxLines = stmt.Split(PBS.splitTables)
                pbsO = dxLines(0).Split(PBS.splitRows)
                stkO = dxLines(1).Split(PBS.splitRows)

                Post()
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' The result is False only when an exception occurs. As a side effect, the uid column of stkO
    ''' rows is corrected in place. Pbodb must already be open.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        Dim ok As Boolean = True
        ' When the stkO header has no idline column, nothing is checked and the result is True.
        ' The test is a case-insensitive substring match.
        If InStr(LCase(stkO(0)), "idline") = 0 Then Return ok
        Dim Idline As String
        Dim Ic As String = ""
        Dim pw As String = ""
        Dim uid As Double
        Dim lne As Integer = 0
        ' This recordset is opened outside the Try, so a failure here propagates to the caller
        ' instead of returning False.
        Dim IDLinerec As Microsoft.Office.Interop.Access.Dao.Recordset = Pbodb.OpenRecordset("Stktrans")
        ' The IDLine index is searched with three keys: id, the P/L flag and the line number. Seek
        ' needs a table-type recordset.
        IDLinerec.Index = "IDLine"
        Dim setrec As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try
            setrec = Pbodb.OpenRecordset("Stktrans")
            setrec.Index = "UID"
            For i As Integer = 1 To stkO.Length - 1
                ' Rows whose uid is zero, negative or non-numeric are left untouched.
                uid = Val(PBS.getO(stkO, i, "uid"))
                If uid > 0 Then
                    Idline = Trim(PBS.getO(stkO, i, "idline"))
                    ' idline is expected as "id:flag:line". For example, "A100:P:3" gives Ic
                    ' "A100", pw "P" and lne 3. With fewer than two colons, the indexing throws
                    ' and the function returns False.
                    Ic = Idline.Split(":")(0)
                    pw = Idline.Split(":")(1)
                    lne = CInt(Val(Idline.Split(":")(2)))
                    ' Only rows with a non-blank id, a positive line number and a flag of P or L
                    ' are reconciled.
                    If Trim(Ic) > "" And lne > 0 And (pw = "P" Or pw = "L") Then
                        setrec.Seek("=", uid)
                        ' The stored uid no longer exists, so the row is re-resolved by its id,
                        ' flag and line.
                        If setrec.NoMatch Then
                            IDLinerec.Seek("=", Ic, pw, lne)
                            If IDLinerec.NoMatch Then
                                ' When no matching row is found, the uid is zeroed and the loop
                                ' stops, so later rows are not checked.
                                PBS.putO(stkO, i, "uid", 0)
                                Exit For
                            Else
                                PBS.putO(stkO, i, "uid", Val(IDLinerec.Fields("uid").Value & ""))
                            End If
                        Else
                            ' The uid exists but points at a record whose id or line differs from
                            ' this row. It is re-resolved the same way, comparing only id and lne.
                            If setrec.Fields("id").Value <> Ic Or Not (Val(setrec.Fields("lne").Value & "") = lne) Then
                                IDLinerec.Seek("=", Ic, pw, lne)
                                If IDLinerec.NoMatch Then
                                    PBS.putO(stkO, i, "uid", 0)
                                    Exit For
                                Else
                                    PBS.putO(stkO, i, "uid", Val(IDLinerec.Fields("uid").Value & ""))
                                End If
                            End If
                        End If
                    End If
                End If

            Next
            ' Each exit path closes both recordsets. setrec is closed here on success and through
            ' closeRS on failure, and IDLinerec is closed after the Try.
            setrec.Close()
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' The message is also stored in PBS.errorMessage, so a caller can report why False
            ' came back.
            PBS.errorMessage = ex.Message
            ok = False
            closeRS(setrec)
        End Try
        IDLinerec.Close()
        Return ok
    End Function

End Class
