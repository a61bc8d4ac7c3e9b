' Applies a customer order update, delivered as one encoded string, to Access databases through
' DAO. The constructor can tune this instance's DBEngine from ini files in the application folder
' before any database work. ProcessTransaction decodes dxTransaction into two row arrays: pbsO
' from the first table and stkO from the second. It then calls UpdateCustomerOrderDAO. checkUIDS
' repairs stale uid values in stkO against Stktrans, and it blanks Recall and ID in pbsO when no
' PboSet record has that ID. Progress and errors are reported through Status, whose changes raise
' StatusChanged.
Imports System.IO
Imports System.Web
Imports System.Math
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports System.Reflection
Imports System.Web.Mail.SmtpMail
Imports System.Web.Mail.MailMessage
Imports System.Web.Mail.MailAttachment
Imports System.Web.Mail.MailEncoding
Imports System.Web.Mail.MailFormat
Imports HtmlAgilityPack
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Imports System.Security.AccessControl

Partial Class UpdateCustomerOrder
    '----------------------------------------------------------------------------------------------------------------------------------
    Public Event StatusChanged As StatusChangedEventHandler
    ''' <summary>
    ''' Each instance owns its own engine object. The constructor applies
    ''' SetACERegistryOverrideOptions to it, so these options come before any database this instance
    ''' opens later.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine
    Private _dbLocation As String
    Private _dxTransaction As String
    Private _Status As String
    Private _PostingUID As Double
    Private _TransactionID As String
    Private trnID As String = ""
    Private sqlUpdate As String = ""
    Private sqlFields As String = ""
    Private w As IO.StringWriter
    Private memory_stream As New System.IO.MemoryStream
    Private sSQL As String = ""
    Private UpdatedRecords As Integer
    ''' <summary>
    ''' These hold the rows of the first and second decoded tables, filled by ProcessTransaction.
    ''' checkUIDS searches element 0 of stkO for idline and reads data from index 1 on, rewriting
    ''' uid values in place through putO.
    ''' </summary>
    Private pbsO() As String
    Private stkO() As String
    Private PBSDateDT, DueDateDT, EntryDateDT, PayDateDT As DateTime
    Private PbsinfoDS As New DataSet
    Private InfoDS As New DataSet
    Private BusinfoDS As New DataSet
    Private CustomerDS As New DataSet
    Private s, c, CustomerDisc As String
    Private CRefPrice As Double
    Private CustomerEmail As String = ""
    Private dbOpen As Boolean = False
    ''' <summary>
    ''' checkUIDS expects Pbodb, StkOrderSet and PboSet to be open already, with indexes that Seek
    ''' can use. It does not open them itself.
    ''' </summary>
    Dim Pbsdb, Pbodb As DAO.Database
    Dim Infoset, Pbsinfoset, Businfoset, Prodset, PboSet, Custset As DAO.Recordset
    Dim CsgnSet, COInvSet, StkOrderSet, CsgnAreaSet, lcnSet As DAO.Recordset
    Dim DBBeginTrans, Mth, Yr As Integer
    Dim PbsDate, CsgnWH, CsgnIE As String
    Dim CsgnFrom, CsgnTo, CsgnList, Recall As String
    Dim PBSUser, DueDate, AuthCode As String
    Dim CustomerCode, OrderNo, RefNote As String
    Dim OrderStatus, SalesMan As String
    Dim Account, BackOrders, Scan, StockOrder As Integer
    Dim CsgnYN, rc, GSTIncPrice As Boolean
    Dim recBatchNo As Double
    Dim PackSlipNo As String
    Dim SubTotal, Freight, SalesTax, PartSalesTax, LabourSalesTax As Double
    Dim Total, COGS, NSCOGS, Labour, FreightSalesTax, InvPaid, Invcost, InvProfit As Double
    Dim Invlabour, InvParts, CashDiscRate, CashDiscAmount, Commrate As Double
    Dim CommAmount, Tendered, Change As Double
    Dim PrimaryGSTRate As Single
    Dim PostingID As String
    Dim PayDays As Integer
    Dim QOType, PayDate As String
    Dim RetailTax As Single
    Dim CurrArea As String
    Dim KitUpdating, PromoLine, Items As Integer
    Dim Paymethod, AllowCashDisc, BackOrderYN, DontJump As Integer
    Dim Jobactivated, RetrievedFromQuote, RetrievedFromOrder As Integer
    Dim GSTInvPrice As Boolean
    Dim ApplyInvoiceNo, InvType, LastRODate, LastROInvoice As String
    Dim CsgnQty As Single, EntryDate, COReference As String
    Dim SalesTaxInc As Single, RoundTo As Single, Note As String, trnSource As String = "v12"
    '----------------------------------------------------------------------------------------------------------------------------------
    Public Property dbLocation() As String
        Get
            '----------------------------------------------------------------------------------------------------------------------------------
            Return _dbLocation
            '----------------------------------------------------------------------------------------------------------------------------------
        End Get
        Set(ByVal value As String)
            '----------------------------------------------------------------------------------------------------------------------------------
            _dbLocation = value
            '----------------------------------------------------------------------------------------------------------------------------------
        End Set
    End Property
    Public Property dxTransaction() As String
        Get
            '----------------------------------------------------------------------------------------------------------------------------------
            Return _dxTransaction
            '----------------------------------------------------------------------------------------------------------------------------------
        End Get
        Set(ByVal value As String)
            '----------------------------------------------------------------------------------------------------------------------------------
            _dxTransaction = value
            '----------------------------------------------------------------------------------------------------------------------------------
        End Set
    End Property
    Public Property Status() As String
        '----------------------------------------------------------------------------------------------------------------------------------
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            ' The event fires only on a real change, and it fires before _Status is assigned, so a
            ' handler that reads Status still sees the old value.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property
    '----------------------------------------------------------------------------------------------------------------------------------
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
    '----------------------------------------------------------------------------------------------------------------------------------
    Public Sub New()
        '----------------------------------------------------------------------------------------------------------------------------------
        If (IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini")) = True Then
            SetACERegistryOverrideOptions()
        End If
    End Sub
    Private Sub SetACERegistryOverrideOptions()
        Try
            ' Grab and Set some common registry options used for the MS JET DB Engine.
            ' http://support.microsoft.com/kb/146067/en-us

            Dim optExclusiveAsyncDelay As Integer = 60
            Dim optSharedAsyncDelay As Integer = 61
            Dim optFlushTransactionTimeout As Integer = 66
            Dim optUserCommitSync As Integer = 58
            Dim optImplicitCommitSync As Integer = 59
            Dim optLockRetry As Integer = 57
            Dim optPageTimeout As Integer = 6
            Dim optMaxLocksPerFile As Integer = 62
            Dim optLockDelay As Integer = 63
            Dim optRecycleLVs As Integer = 65
            Dim optMaxBufferSize As Integer = 8

            ' These defaults apply when DBSettings.ini is absent or does not name a key: a buffer
            ' size of 4096 and implicit commit sync on. The lock limit stays empty, which keeps it
            ' unset (see the 9500 check below).
            Dim dbMaxBufferSize As String = "4096"
            Dim dbMaxLocksPerFile As String = ""
            Dim dbImplicitCommitSync As String = "yes"
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim instr As String = ""
                Using stream As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using reader As New StreamReader(stream)
                        ' Only the first line is read. It holds comma-separated key:value pairs,
                        ' e.g. dbMaxBufferSize:8192,dbMaxLocksPerFile:20000.
                        instr = reader.ReadLine()
                        reader.Close()
                    End Using
                End Using
                If instr > "" Then
                    Dim records() As String = instr.Split(CChar(","))
                    Dim i As Integer = 0
                    For i = 0 To records.Length - 1
                        ' Keys are lowercased but not trimmed, so a space after a comma makes that
                        ' key match nothing; values are trimmed. Records without a colon are
                        ' skipped, and a later duplicate key overwrites an earlier one.
                        If records(i).Split(CChar(":")).Length >= 2 Then
                            If LCase(records(i).Split(CChar(":"))(0)) = "dbmaxbuffersize" Then
                                dbMaxBufferSize = Trim(records(i).Split(CChar(":"))(1))
                            End If
                            If LCase(records(i).Split(CChar(":"))(0)) = "dbmaxlocksperfile" Then
                                dbMaxLocksPerFile = Trim(records(i).Split(CChar(":"))(1))
                            End If
                            If LCase(records(i).Split(CChar(":"))(0)) = "dbimplicitcommitsync" Then
                                dbImplicitCommitSync = Trim(records(i).Split(CChar(":"))(1))
                            End If
                        End If
                    Next
                End If
            End If

            ' Implicit commit sync is passed only when the value is exactly yes or no in lower
            ' case. Any other spelling leaves the engine setting untouched.
            If dbImplicitCommitSync = "yes" Or dbImplicitCommitSync = "no" = True Then
                DBEngine.SetOption(optImplicitCommitSync, dbImplicitCommitSync)
            End If

            If dbMaxBufferSize > "" Then
                ' Val turns a non-numeric value into 0 and stops at the first non-digit, so 8192KB
                ' becomes 8192.
                DBEngine.SetOption(optMaxBufferSize, Val(dbMaxBufferSize))
            End If

            ' The lock limit is applied only above 9500. The empty default gives Val 0, so unless
            ' DBSettings.ini supplies a larger value the option is never set.
            If Val(dbMaxLocksPerFile) > 9500 Then
                DBEngine.SetOption(optMaxLocksPerFile, Val(dbMaxLocksPerFile))
            End If

        Catch ex As Exception
            ' A failure is logged and swallowed so construction still succeeds. Options set before
            ' the failure stay in effect.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try
    End Sub
    Public Sub ProcessTransaction()
        Try
            Dim Customers() As String
            ' Replacement order matters: ^ becomes & first, then the two-character escapes map to
            ' the separator strings, and CChar splits on only the first character of each
            ' separator. E.g. a~_b~|c~~d gives a first table with rows a<column>b and c, and a
            ' second table with the single row d.
            Dim trn As String = _dxTransaction
            If trn > "" Then
                trn = trn.Replace("^", "&")
                trn = trn.Replace("~~", splitTables)
                trn = trn.Replace("~_", splitColumns)
                trn = trn.Replace("~|", splitRows)
                Customers = trn.Split(CChar(splitTables))
                pbsO = Customers(0).Split(CChar(splitRows))
                ' A string with fewer than two tables makes Customers(1) throw. The Catch turns
                ' that into a Status beginning with !.
                stkO = Customers(1).Split(CChar(splitRows))
                UpdateCustomerOrderDAO()
            Else
                Status = "Empty dxTransaction ..."
                Exit Sub
            End If
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' The ! prefix lets StatusChanged listeners tell an error from progress text. The
            ' exception is not rethrown.
            Status = "!" & ex.Message
        End Try
    End Sub
    Private Function checkUIDS() As Boolean
        ' Nothing is checked, and True is returned, when stkO is empty, when the first data row
        ' has no uid, or when row 0 does not contain idline in any letter case.
        If stkO.Length = 0 Then Return True
        If Val(getO(stkO, 1, "uid")) = 0 Then
            Return True
        Else
            If InStr(LCase(stkO(0)), "idline") = 0 Then
                Return True
            End If
        End If

        Dim cntr As Integer
        checkUIDS = True
        Dim rid As String
        Dim ruid As Double
        Dim rqid As String = ""
        Dim rquid As String = ""
        Dim rlne As Integer = 0
        ' This is opened outside the Try, so a failure here propagates to the caller. The Close
        ' after the Try runs on both the normal path and the caught-error path.
        Dim idLineSet As DAO.Recordset = Pbodb.OpenRecordset("Stktrans")
        idLineSet.Index = "IDLine"

        Try
            For cntr = 1 To stkO.Length - 1
                rid = Trim(getO(stkO, cntr, "idline"))
                ' An idline value needs at least three colon-separated parts: id, uid text and
                ' line number. E.g. Q100:A:3 gives rqid Q100, rquid A and rlne 3, while Q100::3
                ' gives an empty rquid, which is looked up as Null.
                If rid.Split(CChar(":")).Length > 2 Then
                    ruid = Val(getO(stkO, cntr, "uid"))
                    If ruid > 0 Then
                        rqid = rid.Split(CChar(":"))(0)
                        rquid = Trim(rid.Split(CChar(":"))(1))
                        rlne = CInt(Val(rid.Split(CChar(":"))(2)))
                        If Trim(rqid) > "" And rlne > 0 Then
                            ' The row's own uid is tried first. If no StkOrderSet record has it,
                            ' the row is re-resolved by its idline key in Stktrans.
                            StkOrderSet.Seek("=", ruid)
                            If StkOrderSet.NoMatch Then
                                If rquid = "" Then
                                    idLineSet.Seek("=", rqid, DBNull.Value, rlne)
                                Else
                                    idLineSet.Seek("=", rqid, rquid, rlne)
                                End If
                                If idLineSet.NoMatch Then
                                    ' An idline with no Stktrans record zeroes the uid and ends
                                    ' the loop, so later rows keep their uids unchecked.
                                    putO(stkO, cntr, "uid", 0)
                                    Exit For
                                Else
                                    ' A found record replaces the row's uid with the stored one.
                                    putO(stkO, cntr, "uid", Val(idLineSet.Fields("uid").Value & ""))
                                End If
                            Else
                                ' The uid exists but belongs to a different record when the id,
                                ' line number or trimmed part differ. In that case the idline key
                                ' decides the uid, as in the branch above.
                                If (StkOrderSet.Fields("id").Value <> rqid Or
                                    Not (Val(StkOrderSet.Fields("lne").Value & "") = rlne) Or
                                   Not (Trim(StkOrderSet.Fields("part").Value & "") = Trim(getO(stkO, cntr, "part")))) Then
                                    If rquid = "" Then
                                        idLineSet.Seek("=", rqid, DBNull.Value, rlne)
                                    Else
                                        idLineSet.Seek("=", rqid, rquid, rlne)
                                    End If
                                    If idLineSet.NoMatch Then
                                        putO(stkO, cntr, "uid", 0)
                                        Exit For
                                    Else
                                        putO(stkO, cntr, "uid", Val(idLineSet.Fields("uid").Value & ""))
                                    End If
                                Else
                                    'OK
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' This applies only when Recall is E and an ID is given: if no PboSet record has that
            ' ID, both values are blanked in pbsO row 1.
            If Trim(getO(pbsO, 1, "Recall")) = "E" And Trim(getO(pbsO, 1, "ID")) > "" Then
                PboSet.Seek("=", Trim(getO(pbsO, 1, "ID")))
                If PboSet.NoMatch Then
                    putO(pbsO, 1, "ID", "")
                    putO(pbsO, 1, "Recall", "")
                End If
            End If
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' errorMessage carries the text to the caller and False signals the failure. True is
            ' returned in every other case, including when a uid was zeroed.
            errorMessage = ex.Message
            checkUIDS = False
        End Try
        idLineSet.Close()
    End Function
End Class
