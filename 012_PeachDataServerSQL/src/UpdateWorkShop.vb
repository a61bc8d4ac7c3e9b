' Applies one encoded workshop transaction to the data store. A caller sets dbLocation and
' dxTransaction, then calls ProcessTransaction. ProcessTransaction decodes the text into two row
' arrays, pbsO from the first table and stkO from the second, and hands control to the SQL or the
' DAO update routine depending on the connection. Progress and failures reach listeners through
' Status, which raises StatusChanged. checkUIDS reconciles each stock line's uid against records
' in the open DAO database, and writeD collects generated statements in the shared writer w.
Imports PeachDataClass
Imports System.IO
Imports Microsoft.Office.Interop.Access.Dao
Partial Friend Class UpdateWorkShop
    Public Event StatusChanged(ByVal status As String)
    ''' <summary>
    ''' DAO engine held per instance; the constructor can tune its options before anything else uses
    ''' it.
    ''' </summary>
    Private DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    Private _dbLocation As String
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(value As String)
            _dbLocation = value
        End Set
    End Property
    ''' <summary>
    ''' Encoded transaction text read by ProcessTransaction: ^ stands for &amp;, ` for &lt;, and the
    ''' markers ~~, ~_ and ~| separate tables, columns and rows.
    ''' </summary>
    Private _dxTransaction As String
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
        Set(ByVal value As String)
            ' The event fires only when the text actually changes, so setting the same message
            ' twice notifies listeners once.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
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

    Private _TransactionID As String
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
        End Set
    End Property


    Private trnID As String
    Dim UpdatedRecords As Integer
    ''' <summary>
    ''' Target of writeD; if it has not been assigned, the write throws inside writeD's Try and
    ''' writeD returns False.
    ''' </summary>
    Private w As StringWriter
    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim sqlInsertFields As String = ""
    Dim sSQL As String = ""
    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim EntryDateDT As DateTime
    Dim PayDateDT As DateTime
    Dim ServiceDueDT As DateTime
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False
    Dim s As String
    Dim c As String
    ''' <summary>
    ''' Open DAO database used by checkUIDS, which also needs COrderSet already open on an index
    ''' whose key it can seek by uid alone.
    ''' </summary>
    Private Pbodb As Database
    Private Pbsinfoset As Recordset
    Private Businfoset As Recordset
    Private PGrphSet As Recordset
    Private CsgnGrphSet As Recordset
    Private CustGrpGrphSet As Recordset
    Private LcnSet As Recordset
    Private StkSet As Recordset
    Private PbsSet As Recordset
    Private PboSet As Recordset
    Private Custset As Recordset
    Private CGrphset As Recordset
    Private KitInvset As Recordset
    Private InvPmtSet As Recordset
    Private PrceSet As Recordset
    Private COInvSet As Recordset
    Private BOSet As Recordset
    Private VehicleSet As Recordset
    Private MechanicSet As Recordset
    Private COrderSet As Recordset
    Dim DBBeginTrans As Integer
    Dim Mth As Integer
    Dim Yr As Integer
    Dim PbsDate As String
    Dim CsgnIE As String
    Dim CsgnTo As String
    Dim Recall As String
    Dim Account As Integer
    Dim BackOrders As Integer
    Dim Scan As Integer
    Dim TrackSerialNumbers As Boolean
    Dim DontUpdateSupplier As Integer
    Dim UpdateCurrentCost As Integer
    Dim rc As Integer
    Dim SubTotal As Double
    Dim Freight As Double
    Dim Total As Double
    Dim COGS As Double
    Dim NSCOGS As Double
    Dim Labour As Double
    Dim RoundingAmount As Double
    Dim laboursubtotal As Double
    Dim laboursalestax As Double
    Dim labourTotal As Double
    Dim partSubtotal As Double
    Dim partSalestax As Double
    Dim partTotal As Double
    Dim freightSubtotal As Double
    Dim freightSalestax As Double
    Dim freightTotal As Double
    Dim InvPaid As Double
    Dim Invcost As Double
    Dim InvProfit As Double
    Dim InvLabour As Double
    Dim InvParts As Double
    Dim CashDiscRate As Double
    Dim CashDiscAmount As Double
    Dim Commrate As Double
    Dim CommAmount As Double
    Dim Tendered As Double
    Dim Change As Double
    Dim PrimaryGSTRate As Single
    Dim PayDays As Integer
    Dim COQT As String
    Dim PayDate As String
    Dim CurrArea As String
    Dim KitUpdating As Integer
    Dim Items As Integer
    Dim Paymethod As Integer
    Dim AllowCashDisc As Integer
    Dim BackOrderYN As Integer
    Dim DontJump As Integer
    Dim Jobactivated As Integer
    Dim ApplyInvoiceNo As String
    Dim LastRODate As String
    Dim LastROInvoice As String
    Dim CsgnQty As Single
    Dim EntryDate As String
    Dim COReference As String
    Dim SalesTaxInc As Single
    Dim RoundTo As Single
    Dim Note As String
    Dim PostingID As String
    Dim InterCompanyStatus As String = ""
    Dim multiLocationLine As String = ""
    Dim Activated999 As Boolean = False
    Dim RecalledID As String
    Public Sub New()
        ' The DAO engine tuning runs only when DBVersion12.ini exists in the application's base
        ' directory; only the file's presence matters, and its contents are not read.
        trnSource = "v12"
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory + "DBVersion12.ini") Then SetACERegistryOverrideOptions()
    End Sub

    ''' <summary>
    ''' Overrides settings on this DBEngine instance through SetOption; the local variables name
    ''' each option id, and the trailing comments record the value being set.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Dim DAO_DB_EXCLUSIVE_ASYNC_DELAY As Integer = 60
        Dim DAO_DB_SHARED_ASYNC_DELAY As Integer = 61
        Dim DAO_DB_FLUSH_TRANSACTION_TIMEOUT As Integer = 66 ' //500 (ms)

        Dim DAO_DB_USER_COMMIT_SYNC As Integer = 58 'yes
        Dim DAO_DB_IMPLICIT_COMMIT_SYNC As Integer = 59  'yes
        Dim DAO_DB_LOCK_RETRY As Integer = 57 ' //20
        Dim DAO_DB_PAGE_TIMEOUT As Integer = 6 '  ' //5000
        Dim DAO_DB_MAX_LOCKS_PER_FILE As Integer = 62 ' //9500
        Dim DAO_DB_LOCK_DELAY As Integer = 63 ' //100
        Dim DAO_DB_RECYCLE_LVS As Integer = 65 '//0
        Dim DAO_DB_MAX_BUFFER_SIZE As Integer = 8 '//16384

        ' Generally if the disk stored the file on is fast enough the
        ' OS disk caching will run rings around any setting we make here
        DBEngine.SetOption(DAO_DB_EXCLUSIVE_ASYNC_DELAY, 2000)
        DBEngine.SetOption(DAO_DB_SHARED_ASYNC_DELAY, 0)
        DBEngine.SetOption(DAO_DB_FLUSH_TRANSACTION_TIMEOUT, 500)
        ' The two commit-sync options take the string "yes" rather than a number.
        DBEngine.SetOption(DAO_DB_USER_COMMIT_SYNC, "yes")
        DBEngine.SetOption(DAO_DB_IMPLICIT_COMMIT_SYNC, "yes")
        DBEngine.SetOption(DAO_DB_LOCK_RETRY, 20)
        DBEngine.SetOption(DAO_DB_PAGE_TIMEOUT, 5000)
        DBEngine.SetOption(DAO_DB_MAX_LOCKS_PER_FILE, 9500)
        DBEngine.SetOption(DAO_DB_LOCK_DELAY, 100)
        DBEngine.SetOption(DAO_DB_RECYCLE_LVS, 0)
        DBEngine.SetOption(DAO_DB_MAX_BUFFER_SIZE, 16384)
    End Sub
    ''' <summary>
    ''' Appends one statement, terminated by ";", to w and reports success. Text containing "update"
    ''' or "delete" is refused unless it also contains "where" or "info". Matching is by lowercase
    ''' substring anywhere in the text, so "DELETE FROM stktrans" returns False and writes nothing,
    ''' while "UPDATE businfo SET x=1" passes without a where clause. The refusal is thrown and
    ''' caught inside, so callers only ever see False.
    ''' </summary>
    Private Function writeD(sql As String) As Boolean
        Try
            If ((InStr(LCase(sql), "update") > 0) Or (InStr(LCase(sql), "delete") > 0)) And (InStr(LCase(sql), "info") = 0) And (InStr(LCase(sql), "where") = 0) Then Throw New Exception("Where statement missing in Update Command ...")
            w.WriteLine(sql & ";")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub ProcessTransaction()
        Try
            Dim Trn As String = _dxTransaction
            ' VB compares Nothing as equal to "", so an unset transaction also takes the Else
            ' branch.
            If Trn > "" Then
                ' Escaped characters are restored before the two-character markers are turned into
                ' PBS's separator characters.
                Trn = Trn.Replace("^", "&").Replace("`", "<")
                Trn = Trn.Replace("~~", PBS.splitTables)
                Trn = Trn.Replace("~_", PBS.splitColumns)
                Trn = Trn.Replace("~|", PBS.splitRows)
                ' Each table is split into rows. A transaction with only one table makes SQL(1)
                ' throw, which the Catch reports as a Status starting with "!".
                Dim SQL() As String = Trn.Split(PBS.splitTables)
                pbsO = SQL(0).Split(PBS.splitRows)
                stkO = SQL(1).Split(PBS.splitRows)
                ' The connection string picks the path: a SQL connection goes to UpdateWTSQL, and
                ' anything else goes to the DAO route.
                If PBS.isSQLConnection(dbLocation, "") Then
                    UpdateWTSQL()
                Else
                    UpdateWTDAO()
                End If
            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            ' Errors are logged with the class and method name, then surfaced to listeners through
            ' Status, prefixed with "!".
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Status = "!" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the uids on stkO can be used, rewriting them in place. Row 0 holds the
    ''' column names and rows 1 onward hold the data; each idline has the form id:month:line. A row
    ''' keeps its uid when COrderSet holds that uid with the same id, line and part. Otherwise its
    ''' uid is replaced by the one Stktrans holds for that id, month and line, or set to 0 when
    ''' there is none.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        Dim blnOk As Boolean = True
        If stkO.Length = 0 Then Return True 'no stock orders so nothing more to check
        ' Only row 1 is tested: if its uid is zero, the lines are taken as carrying no uids and
        ' nothing is checked.
        If Val(PBS.getO(stkO, 1, "uid")) = 0 Then Return True 'does not have uids
        ' Without an idline column there is nothing to verify against, so every data row's uid is
        ' cleared to 0.
        If InStr(LCase(stkO(0)), "idline") = 0 Then
            For i As Integer = 1 To stkO.Length - 1
                PBS.putO(stkO, i, "uid", 0)
            Next
            Return True
        End If
        Dim compUID As Double
        Dim comp As String
        Dim cID As String = ""
        Dim cMonth As String = ""
        Dim zLine As Integer = 0
        ' Opened before the Try, so a failure here propagates to the caller instead of returning
        ' False.
        Dim stockSet As Recordset = Pbodb.OpenRecordset("Stktrans")
        stockSet.Index = "IDLine"
        Try
            For i As Integer = 1 To stkO.Length - 1
                comp = Trim(PBS.getO(stkO, i, "idline"))
                ' Rows whose idline has fewer than three colon-separated parts are left untouched.
                ' For "A1:03:2", cID is "A1", cMonth is "03" and zLine is 2.
                If comp.Split(":").Length > 2 Then
                    compUID = Val(PBS.getO(stkO, i, "uid"))
                    If compUID > 0 Then
                        cID = comp.Split(":")(0)
                        cMonth = Trim(comp.Split(":")(1))
                        zLine = Val(comp.Split(":")(2))
                        If Trim(cID) > "" And zLine > 0 Then
                            ' Looks up COrderSet by uid to see whether that uid is already
                            ' allocated.
                            COrderSet.Seek("=", compUID)
                            If COrderSet.NoMatch Then
                                ' A blank month part is sought as a Null month in the IDLine
                                ' index, so "A1::2" matches a Stktrans row whose month is Null.
                                If cMonth = "" Then
                                    stockSet.Seek("=", cID, DBNull.Value, zLine)
                                Else
                                    stockSet.Seek("=", cID, cMonth, zLine)
                                End If
                                If stockSet.NoMatch Then
                                    PBS.putO(stkO, i, "uid", 0)
                                    ' Exit For stops at the first line with no Stktrans match,
                                    ' leaving later rows unchecked; the function still returns
                                    ' True.
                                    Exit For
                                Else
                                    PBS.putO(stkO, i, "uid", Val(stockSet.Fields("uid").Value & ""))
                                End If
                            Else
                                ' The uid counts as belonging to this line only when id, line
                                ' number and trimmed part all agree; any mismatch sends the row to
                                ' the same Stktrans lookup.
                                If COrderSet.Fields("id").Value <> cID Or Not (Val(COrderSet.Fields("lne").Value & "") = zLine) Or (Trim(COrderSet.Fields("part").Value & "") <> Trim(PBS.getO(stkO, i, "part"))) Then
                                    'record is allocated but its doesnt match - find other one or give the uit hell if it does not exist 
                                    If cMonth = "" Then
                                        stockSet.Seek("=", cID, DBNull.Value, zLine)
                                    Else
                                        stockSet.Seek("=", cID, cMonth, zLine)
                                    End If
                                    If stockSet.NoMatch Then
                                        PBS.putO(stkO, i, "uid", 0)
                                        Exit For
                                    Else
                                        PBS.putO(stkO, i, "uid", Val(stockSet.Fields("uid").Value & ""))
                                    End If
                                Else
                                    'record allocated to the transaction - all good - do noithing 
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are logged and copied to PBS.errorMessage. The result becomes False, but rows
            ' already rewritten keep their new uids.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            blnOk = False
        End Try
        ' Reached on both the success and the error path, because the Catch does not return.
        stockSet.Close()
        Return blnOk
    End Function
End Class
