' Takes a packed transaction string and unescapes it into two row tables. The first becomes pbsO
' and the second becomes stkO, and both are then passed to UpdateInvoiceDAO. Progress and errors
' are reported through the Status property and its change event. The constructor can first tune
' the Access database engine from settings files in the application folder. checkUIDS reconciles
' the uid on each stock line against the customer-order and Stktrans tables, so it needs Pbodb and
' COrderSet opened beforehand and stkO already filled by ProcessTransaction.
Imports QuasaNo.PBS
Imports System.IO
Imports GemBox
Imports GemBox.Spreadsheet
Imports System.Data.OleDb

Partial Friend Class UpdateInvoice
    ''' <summary>
    ''' DAO engine owned by this object; the option overrides read in SetACERegistryOverrideOptions
    ''' are applied to this instance.
    ''' </summary>
    Private DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine

    Public Event StatusChanged As StatusChangedEventHandler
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
            ' VB string comparison treats Nothing as equal to "", so a first empty status raises
            ' no event. The event fires before the field is updated, so a handler that reads
            ' Status still sees the previous text.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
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


    Private UpdatedRecords As Integer

    Private w As IO.StringWriter
    Private sqlUpdate As String = "", sqlFields As String = "", sqlInsertFields As String = "", sSQL As String = ""
    ''' <summary>
    ''' Row arrays filled by ProcessTransaction: pbsO from the first table and stkO from the second.
    ''' checkUIDS reads row 0 of stkO as a header row and rows 1 onward as data.
    ''' </summary>
    Private pbsO As String(), stkO As String()
    Private CustomerDisc As String
    Private CRefPrice As Double
    Private PBSDateDT, DueDateDT, EntryDateDT, PayDateDT As DateTime
    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False
    Dim s, c As String


    Private Pbsdb, Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Private Infoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private Prodset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private PGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CsgnGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CustGrpGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private LcnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private StkSet, PbsSet, PboSet, Custset, CGrphset, Altset, KitInvset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private CsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset, Markupset As Microsoft.Office.Interop.Access.Dao.Recordset, Grpset As Microsoft.Office.Interop.Access.Dao.Recordset
    Private InvPmtSet, PrceSet, COInvSet, BOSet, CustCsgnSet, COrderSet, CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Private DBBeginTrans As Integer

    Private Mth, Yr As Integer
    Private PbsDate, CsgnWH, CsgnIE, CsgnFrom, CsgnTo, CsgnList, Recall, PBSUser As String
    Private Account, BackOrders, Scan As Integer
    Private CsgnYN, TrackSerialNumbers As Boolean
    Private DontUpdateSupplier, UpdateCurrentCost As Integer
    Private rc As Integer

    Private recBatchNo As Double
    Private InvoiceNo As String
    Private Freight As Double
    Private SalesTax As Double
    Private PartSalesTax As Double
    Private LabourSalesTax As Double
    Private Total As Double
    Private COGS As Double
    Private NSCOGS As Double
    Private Labour As Double
    Private FreightSalesTax As Double
    Private RoundingAmount As Double
    Private InvPaid As Double
    Private Invcost As Double
    Private InvProfit As Double
    Private InvLabour As Double
    Private InvParts As Double
    Private CashDiscRate As Double
    Private CashDiscAmount As Double
    Private Commrate As Double
    Private CommAmount As Double
    Private Tendered As Double
    Private Change As Double
    Private PrimaryGSTRate As Single
    Private PayDays As Integer, COQT, PayDate As String   'Supposed to hold the "Ready Date" for serviced jobs
    Private RetailTax As Single, CurrArea As String
    Private KitUpdating, PromoLine, Items, Paymethod, AllowCashDisc, BackOrderYN, DontJump, Jobactivated, GSTInvPrice As Integer
    Private ApplyInvoiceNo, InvType, LastRODate, LastROInvoice As String
    Private CsgnQty As Single, EntryDate, COReference As String
    Private SalesTaxInc, RoundTo As Single
    Private Note As String

    Private PostingID As String
    Private InterCompanyStatus As String = ""

    Private multiLocationLine As String = ""


    Dim Activated999 As Boolean = False
    Dim TotalFloorPlanCost As Double = 0

    Private trnSource As String = "v12"

    Public Sub New()
        ' Overrides are applied only when DBVersion12.ini is present and DBNoSettings.ini is
        ' absent in the application folder; otherwise the engine keeps its own defaults.
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    Private Sub SetACERegistryOverrideOptions()
        Try
            'Check for an INI file for the database - it defines overrides to be set in the registry.

            Dim nDBExclusiveAsyncDelay As Integer = 60
            ' Of these DAO option identifiers, only the buffer size, locks-per-file and
            ' implicit-commit-sync ones are passed to SetOption below.
            Dim nDBSharedAsyncDelay As Integer = 61
            Dim nDBFlushTransactionTimeout As Integer = 66

            Dim nDBUserCommitSync As Integer = 58
            Dim nDBImplicitCommitSync As Integer = 59
            Dim nDBLockRetry As Integer = 57
            Dim nDBPageTimeout As Integer = 6
            Dim nDBMaxLocksPerFile As Integer = 62
            Dim nDBLockDelay As Integer = 63

            Dim nDBRecycleLVs As Integer = 65
            Dim nDBMaxBufferSize As Integer = 8

            ' These defaults apply when DBSettings.ini is missing or does not name a key: buffer
            ' size 4096, no locks-per-file change, and implicit commit sync "yes".
            Dim DBMaxBufferSize As String = "4096"
            Dim DBMaxLocksPerFile As String = ""
            Dim DbImplicitCommitSync As String = "yes"


            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim strOverrides As String = ""

                Using fs As FileStream = New FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As StreamReader = New StreamReader(fs)
                        ' Only the first line is read, as comma-separated key:value pairs. For
                        ' example, "DBMaxBufferSize:8192,dbmaxlocksperfile:20000" sets the buffer
                        ' to 8192 and the lock limit to 20000; an empty file yields Nothing and
                        ' skips parsing.
                        strOverrides = sr.ReadLine
                        sr.Close()
                    End Using
                End Using

                If strOverrides > "" Then
                    For Each strOverride In strOverrides.Split(",")
                        ' Pairs without a colon are ignored, and anything after a second colon is
                        ' dropped. Keys are lowercased but not trimmed, so a space after a comma
                        ' stops a key from matching, while values are trimmed. Unknown keys are
                        ' skipped.
                        If strOverride.Split(":").Length >= 2 Then
                            If LCase(strOverride.Split(":")(0)) = "dbmaxbuffersize" Then
                                DBMaxBufferSize = Trim(strOverride.Split(":")(1))
                            End If

                            If LCase(strOverride.Split(":")(0)) = "dbmaxlocksperfile" Then
                                DBMaxLocksPerFile = Trim(strOverride.Split(":")(1))
                            End If

                            If LCase(strOverride.Split(":")(0)) = "dbimplicitcommitsync" Then
                                DbImplicitCommitSync = Trim(strOverride.Split(":")(1))
                            End If

                        End If
                    Next
                End If
            End If

            ' The value must be exactly lowercase "yes" or "no"; anything else leaves the engine
            ' setting unchanged.
            If (DbImplicitCommitSync = "yes" Or DbImplicitCommitSync = "no") Then
                DBEngine.SetOption(nDBImplicitCommitSync, DbImplicitCommitSync)
            End If
            If DBMaxBufferSize > "" Then
                ' Val reads only the leading number, so "8192kb" gives 8192.
                DBEngine.SetOption(nDBMaxBufferSize, Val(DBMaxBufferSize))
            End If
            ' Lock limits of 9500 or below are not applied, including the empty default, which Val
            ' turns into 0.
            If Val(DBMaxLocksPerFile) > 9500 Then
                DBEngine.SetOption(nDBMaxLocksPerFile, Val(DBMaxLocksPerFile))
            End If

        Catch ex As Exception
            ' Failures are logged and swallowed, so construction completes with whatever options
            ' were set before the error.
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub
    Public Sub ProcessTransaction()
        Dim tmpO() As String

        Try

            Dim tmp As String = _dxTransaction
            If tmp > "" Then
                ' The transaction text escapes & as ^ and < as `.
                tmp = tmp.Replace("^", "&").Replace("`", "<")
                ' The two-character separators are replaced in this order, so "~~|" becomes a
                ' table break followed by a literal | rather than a row break.
                tmp = tmp.Replace("~~", PBS.splitTables)
                tmp = tmp.Replace("~_", PBS.splitColumns)
                tmp = tmp.Replace("~|", PBS.splitRows)

                ' Only the first two tables are used. A string with a single table makes tmpO(1)
                ' throw, and that error is caught below and reported through Status.
                tmpO = tmp.Split(PBS.splitTables)

                pbsO = tmpO(0).Split(splitRows)
                stkO = tmpO(1).Split(splitRows)

                UpdateInvoiceDAO()

            Else
                ' Nothing and "" both count as empty here, because VB compares Nothing as "".
                Status = "Empty dxTransaction ..."
            End If
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' The error text reaches StatusChanged listeners prefixed with !, which sets it apart
            ' from ordinary progress messages.
            Status = "!" & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Returns False only when an exception occurs during reconciliation. Corrections are written
    ''' back into stkO in place through putO, and a row whose line cannot be found gets uid 0.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        checkUIDS = True
        If stkO.Length = 0 Then Return True
        ' If the first data row carries no uid (0 or non-numeric), the whole table is accepted
        ' unchanged and later rows are not examined.
        If Val(getO(stkO, 1, "uid")) = 0 Then Return True

        ' Without an idline column in the header row, uids cannot be verified, so every data row's
        ' uid is cleared to 0.
        If InStr(LCase(stkO(0)), LCase("idline")) = 0 Then
            For i As Integer = 1 To stkO.Length - 1
                putO(stkO, i, "uid", 0)
            Next
            Return True
        Else
            'Check the "UID"'s first : IDLine like "CORD:S00038304.5:96" case the UID is encoded in the StkTrans line.
            Dim idl, doid, subl As String
            Dim lne As Integer
            Dim cuid As Double

            doid = ""
            subl = ""

            lne = 0

            ' This local StkSet shadows the class field of the same name and is closed at the end.
            ' Its IDLine index is searched on id, sub-line and line number.
            Dim StkSet As Microsoft.Office.Interop.Access.Dao.Recordset = Me.Pbodb.OpenRecordset("Stktrans")
            StkSet.Index = "IDLine"

            Try
                For i As Integer = 1 To stkO.Length - 1
                    idl = Trim(getO(stkO, i, "idline"))
                    ' For example, "INV:A1:3" gives doid "INV", subl "A1" and lne 3, while
                    ' "INV::3" gives an empty subl that is sought as a Null sub-line. Rows with
                    ' fewer than three tokens, a zero uid, a blank id or a line number of 0 are
                    ' left untouched.
                    If idl.Split(":").Length > 2 Then
                        cuid = Val(getO(stkO, i, "uid"))
                        If cuid > 0 Then 'This means that the transaction comes from the newware and must have the UID encoded in the stktrans location line.
                            doid = idl.Split(":")(0)
                            subl = Trim(idl.Split(":")(1))
                            lne = Val(idl.Split(":")(2))
                            If Trim(doid) > "" And lne > 0 Then
                                'The tokens from the idline seem to have been extracted correctly.
                                '... check if we can find the records of that line and check the part nos 
                                COrderSet.Seek("=", cuid)
                                ' COrderSet is a class field that must already be open with an
                                ' index it can seek by uid. No match means the uid on the line is
                                ' stale, so the line is located again in Stktrans by its idline
                                ' tokens.
                                If COrderSet.NoMatch Then
                                    'The uid seems to have been updated in Stktrans before updating this table.
                                    If subl = "" Then
                                        StkSet.Seek("=", doid, System.DBNull.Value, lne)
                                    Else
                                        StkSet.Seek("=", doid, subl, lne)
                                    End If
                                    If StkSet.NoMatch Then
                                        ' When the line is not found in Stktrans, its uid is
                                        ' cleared and the loop stops, so any later rows keep their
                                        ' uids unchecked.
                                        putO(stkO, i, "uid", 0)
                                        Exit For
                                    End If
                                    '... correct the uid ...
                                    putO(stkO, i, "uid", Val(StkSet.Fields("uid").Value & ""))
                                Else
                                    ' A uid that points at a different order id, line number or
                                    ' part is handled like a missing one and re-resolved through
                                    ' Stktrans.
                                    If COrderSet.Fields("id").Value <> doid Or Val(COrderSet.Fields("lne").Value & "") <> lne Or Trim(COrderSet.Fields("part").Value & "") <> Trim(getO(stkO, i, "part")) Then 'Something is wrong here
                                        'The identifiers do not match ... locate the proper record
                                        If subl = "" Then
                                            StkSet.Seek("=", doid, System.DBNull.Value, lne)
                                        Else
                                            StkSet.Seek("=", doid, subl, lne)
                                        End If
                                        If StkSet.NoMatch Then
                                            putO(stkO, i, "uid", 0)
                                            Exit For
                                        End If
                                        '... correct the uid ...
                                        putO(stkO, i, "uid", Val(StkSet.Fields("uid").Value & ""))
                                    Else 'Everything seems to be consistent
                                        'Nothing to do.
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
                ' errorMessage is shared with the rest of the class, and the local recordset below
                ' is still closed after a failure.
                errorMessage = ex.Message
                checkUIDS = False
            End Try
            StkSet.Close()
        End If
    End Function

End Class
