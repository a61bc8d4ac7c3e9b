' Decodes one serialized transaction string into two tables of delimited rows and passes them to
' PostTransaction, working against Access databases through a DAO engine created per instance. The
' constructor may tune that engine's options before any database is opened. Callers set
' dxTransaction, then call ProcessTransaction, and watch StatusChanged, which the Status setter
' raises on each change, including error text prefixed with "!". checkUIDS repairs the uid values
' in the stock rows against the Stktrans table before they are used.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Partial Friend Class UpdatePOS
    Public Event StatusChanged As StatusChangedEventHandler
    ''' <summary>
    ''' One engine per instance, so SetACERegistryOverrideOptions in the constructor affects only
    ''' the databases this object opens afterwards.
    ''' </summary>
    Dim DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine
    Private _dbLocation As String
    Public Property dbLocation() As String
        Get
            Return _dbLocation
        End Get
        Set(ByVal value As String)
            _dbLocation = value
        End Set
    End Property
    Private _dxTransaction As String
    Public Property dxTransaction() As String
        Get
            Return _dxTransaction
        End Get
        Set(ByVal value As String)
            _dxTransaction = value
        End Set
    End Property
    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' VB compares a Nothing string as empty, so setting "" on a fresh instance raises
            ' nothing, and repeating the current text never raises the event.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set

    End Property
    Private _TransactionID As String = ""
    Public Property TransactionID() As String
        Get
            Return _TransactionID
        End Get
        Set(ByVal value As String)
            _TransactionID = value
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
    ''' <summary>
    ''' Element 0 of each array is a header row; checkUIDS looks for column names in stkO(0) and
    ''' reads data from index 1 up.
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String
    Dim DueDateDT As Date
    Dim PbsDateDT As Date
    Dim EntryDateDt As Date
    Dim CustomerDisc As String
    Dim CRefPrice As Double 'custom price column on cgrph
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False
    Dim Pbsdb As Microsoft.Office.Interop.Access.Dao.Database
    Dim Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Dim Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Prodset As Object
    Dim PGrphSet As Object
    Dim CsgnGrphSet As Object
    Dim CustGrpGrphSet As Object
    Dim Custset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CGrphset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Altset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim KitInvset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Markupset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Grpset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim InvPmtSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim PrceSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim COInvSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim BOSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim GLInfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim DBBeginTrans As Integer
    Dim Mth As Integer
    Dim Yr As Integer
    Dim PbsDate As String
    Dim CsgnWH As String
    Dim CsgnIE As String
    Dim CsgnIEFrom As String
    Dim CsgnList As String
    Dim Recall As String
    Dim PBSUser As String
    Dim ProductLocation As String
    Dim Account As Integer
    Dim BackOrders As Integer
    Dim Scan As Integer
    Dim CsgnYN As Boolean
    Dim DontUpdateSupplier As Boolean
    Dim UpdateCurrentCost As Boolean
    Dim rc As Boolean
    Dim recBatchNo As Double
    Dim InvoiceNo As String
    Dim PackSlipNo As String
    Dim QuoteNo As String
    Dim SubTotal As Decimal
    Dim Freight As Decimal
    Dim SalesTax As Decimal
    Dim PartSalesTax As Decimal
    Dim LabourSalesTax As Decimal
    Dim CalcSalesTax As Decimal
    Dim Total As Decimal
    Dim COGS As Decimal
    Dim NSCOGS As Decimal
    Dim Labour As Decimal
    Dim FreightSalesTax As Decimal
    Dim InvPaid As Decimal
    Dim Invcost As Decimal
    Dim InvProfit As Decimal
    Dim Invlabour As Decimal
    Dim InvParts As Decimal
    Dim CashDiscRate As Decimal
    Dim CashDiscAmount As Decimal
    Dim Commrate As Decimal
    Dim CommAmount As Decimal
    Dim Tendered As Decimal
    Dim Change As Decimal
    Dim PrimaryGSTRate As Single
    Dim PayDays As Integer
    Dim PayDate As String
    Dim PayDateDT As Date
    Dim RetailTax As Single
    Dim CurrArea As String
    Dim KitUpdating As Integer
    Dim PromoLine As Integer
    Dim Items As Integer
    Dim Paymethod As Integer
    Dim AllowCashDisc As Integer
    Dim BackOrderYN As Integer
    Dim DontJump As Integer
    Dim Jobactivated As Integer
    Dim GSTIncPrice As Boolean
    Dim ApplyInvoiceNo As String
    Dim InvType As String
    Dim LastRODate As String
    Dim LastROInvoice As String
    Dim CsgnQty As Single
    Dim EntryDate As String
    Dim COReference As String
    Dim SalesTaxInc As Single
    Dim RoundTo As Single
    Dim Note As String
    Dim QOIType As String
    Dim PostingID As String
    Dim Activated999 As Boolean = False
    ''' <summary>
    ''' The engine overrides apply only when DBVersion12.ini sits in the application's base
    ''' directory; otherwise the DAO defaults stay in force.
    ''' </summary>
    Public Sub New()
        If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    Private Sub SetACERegistryOverrideOptions()
        ' The option ids are named by these constants so the SetOption calls below read by option
        ' rather than by bare number.
        Const dbExclusiveAsyncDelay As Integer = 60 'ms
        Const dbSharedAsyncDelay As Integer = 61 'ms
        Const dbFlushTransactionTimeout As Integer = 66
        Const dbUserCommitSync As Integer = 58
        Const dbImplicitCommitSync As Integer = 59
        Const dbLockRetry As Integer = 57
        Const dbPageTimeout As Integer = 6
        Const dbMaxLocksPerFile As Integer = 62
        Const dbLockDelay As Integer = 63
        Const dbRecycleLVs As Integer = 65
        Const dbMaxBufferSize As Integer = 8
        DBEngine.SetOption(dbExclusiveAsyncDelay, 2000)
        DBEngine.SetOption(dbSharedAsyncDelay, 0)
        DBEngine.SetOption(dbFlushTransactionTimeout, 500)
        DBEngine.SetOption(dbUserCommitSync, "yes")
        DBEngine.SetOption(dbImplicitCommitSync, "yes")
        DBEngine.SetOption(dbLockRetry, 20)
        DBEngine.SetOption(dbPageTimeout, 5000)
        DBEngine.SetOption(dbMaxLocksPerFile, 9500)
        DBEngine.SetOption(dbLockDelay, 100)
        DBEngine.SetOption(dbRecycleLVs, 0)
        ' 2048 * 2 * 2 * 2 evaluates to 16384.
        DBEngine.SetOption(dbMaxBufferSize, 2048 * 2 * 2 * 2) '<-- set to 16mb
    End Sub

    Public Sub ProcessTransaction()
        Try
            Dim Transaction As String = _dxTransaction
            ' A Nothing transaction also compares as empty here, so both cases end in the "Empty
            ' dxTransaction" status rather than an exception.
            If Transaction > "" Then


                ' Order matters: "~~" is replaced before "~_" and "~|", so "~~_" becomes a table
                ' separator followed by "_", not "~" followed by a column separator.
                Transaction = Transaction.Replace("^", "&")
                Transaction = Transaction.Replace("~~", PBS.splitTables)
                Transaction = Transaction.Replace("~_", PBS.splitColumns)
                Transaction = Transaction.Replace("~|", PBS.splitRows)


                Dim Tables() As String = Transaction.Split(PBS.splitTables)
                pbsO = Tables(0).Split(PBS.splitRows)
                ' With fewer than two tables, Tables(1) throws, and the Catch below reports the
                ' message through Status instead of posting.
                stkO = Tables(1).Split(PBS.splitRows)


                ' PostTransaction runs only after both pbsO and stkO have been filled from this
                ' transaction.
                PostTransaction()

            Else
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            ' Exceptions are logged and turned into a "!" status instead of being rethrown, so
            ' callers learn of failure only through Status and StatusChanged.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Returns True at once when the stock header has no "idline" column (case-insensitive).
    ''' Otherwise each row's uid is checked against Stktrans. For example, with uid 55 and idline
    ''' "A12:P:3", the row is kept if Stktrans row 55 has id A12 and lne 3. If not, the IDLine index
    ''' is searched for ("A12", "P", 3) and that row's uid is written back, or 0 if none is found.
    ''' Returns False only when an exception occurs.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        If InStr(LCase(stkO(0)), "idline") = 0 Then Return True
        Dim I As Integer
        Dim B As String
        Dim rV As Boolean = True
        Dim UID As Double
        Dim PbsGrph As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim id As String = ""
        Dim typpe As String = ""
        Dim lne As Integer = 0
        ' Opened outside the Try, so a failure here reaches the caller as an exception. It is
        ' closed after the Try, on both the success and the error path.
        PbsGrph = Pbodb.OpenRecordset("Stktrans")
        PbsGrph.Index = "IDLine"
        Dim stktrans As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try
            stktrans = Pbodb.OpenRecordset("Stktrans")
            stktrans.Index = "UID"
            For I = 1 To stkO.Length - 1
                ' Val yields 0 for a blank or non-numeric uid, so such rows are skipped unchecked.
                UID = Val(PBS.getO(stkO, I, "uid"))
                If UID > 0 Then
                    B = Trim(PBS.getO(stkO, I, "idline"))
                    ' idline must have at least three colon-separated parts; fewer makes the
                    ' indexing throw, which ends the check with False.
                    id = B.Split(":")(0)
                    typpe = B.Split(":")(1)
                    lne = Val(B.Split(":")(2))
                    ' Only types P and L are checked; a non-numeric line number becomes 0 and the
                    ' row is skipped.
                    If (Trim(id) > "" And lne > 0) And (typpe = "P" Or typpe = "L") Then
                        stktrans.Seek("=", UID)
                        If stktrans.NoMatch Then
                            PbsGrph.Seek("=", id, typpe, lne)
                            If PbsGrph.NoMatch Then
                                ' Scanning stops at the first row that cannot be matched, leaving
                                ' its uid at 0 while the function still returns True.
                                PBS.putO(stkO, I, "uid", 0)
                                Exit For
                            Else
                                PBS.putO(stkO, I, "uid", Val(PbsGrph.Fields("uid").Value & ""))
                            End If
                        Else
                            ' The uid exists, but it is re-resolved through IDLine when it points
                            ' at a different id or line than the row claims.
                            If stktrans.Fields("id").Value <> id Or Not Val(stktrans.Fields("lne").Value & "") = lne Then
                                PbsGrph.Seek("=", id, typpe, lne)
                                If PbsGrph.NoMatch Then
                                    PBS.putO(stkO, I, "uid", 0)
                                    Exit For
                                Else
                                    PBS.putO(stkO, I, "uid", Val(PbsGrph.Fields("uid").Value & ""))
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            stktrans.Close()
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            rV = False
            ' On error, stktrans may still be Nothing if opening it failed, so it is closed here
            ' through closeRS rather than directly.
            closeRS(stktrans)
        End Try
        PbsGrph.Close()
        Return rV
    End Function
End Class
