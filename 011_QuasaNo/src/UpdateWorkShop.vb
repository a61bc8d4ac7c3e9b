' Takes the packed transaction text in dxTransaction, restores its escaped characters and
' separators, and splits it into two row arrays, pbsO and stkO, which UpdateWTDAO then applies
' through the Access DAO engine. Constructing the class configures that engine first, from
' defaults or from the first line of DBSettings.ini, but only when DBVersion12.ini exists and
' DBNoSettings.ini does not. Progress and failures are reported through Status, whose setter
' raises StatusChanged. checkUIDS reconciles the uid values of stock rows against the COrderSet
' and Stktrans recordsets held in class fields, so Pbodb and COrderSet must be open before it
' runs.
Imports System
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports QuasaNo.PBS
Imports Microsoft.Office.Interop
Imports System.Data.OleDb
Imports IWshRuntimeLibrary
Imports System.Runtime


Partial Friend Class UpdateWorkShop
    ''' <summary>
    ''' Handlers receive the new status text as the argument.
    ''' </summary>
    Public Event StatusChanged As StatusChangedEventHandler
    ' now raise the Status changed even :)
    Private _Status As String
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            ' The event is raised before _Status is stored, so a handler that reads Status still
            ' sees the old text. VB compares Nothing and "" as equal, so assigning "" to a fresh
            ' instance raises nothing.
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
    End Property

    Public Property dbLocation As String
    Public Property dxTransaction As String
    Public Property PostingUID As Double
    Public Property TransactionID As String

    ''' <summary>
    ''' Field initializers run before the body of Sub New, so the engine already exists when the
    ''' constructor sets its options.
    ''' </summary>
    Dim DBEngine As Microsoft.Office.Interop.Access.Dao.DBEngine = New Microsoft.Office.Interop.Access.Dao.DBEngine()


#Region "Variables"
    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim sqlInsertFields As String = ""
    Dim sSQL As String = ""
    ''' <summary>
    ''' Row 0 of each array is read as a header: checkUIDS searches stkO(0) for idline and loops
    ''' from row 1, rewriting uid values in stkO through putO.
    ''' </summary>
    Dim pbsO As String()
    Dim stkO As String()

    Dim CustomerDisc As String
    Dim CRefPrice As Double
    Dim PBSDateDT, DueDateDT, EntryDateDT, PayDateDT, ServiceDueDT As DateTime


    Dim PbsinfoDS As DataSet = New DataSet
    Dim InfoDS As DataSet = New DataSet
    Dim BusinfoDS As DataSet = New DataSet
    Dim CustomerEmail As String = ""
    Dim dbOpen As Boolean = False

    Dim s As String
    Dim c As String


    Dim Pbsdb As Microsoft.Office.Interop.Access.Dao.Database   ' DAO Databse pulled from Enging
    ''' <summary>
    ''' checkUIDS opens Stktrans from this database, so it must be open before that call.
    ''' </summary>
    Dim Pbodb As Microsoft.Office.Interop.Access.Dao.Database
    Dim Infoset As Microsoft.Office.Interop.Access.Dao.Recordset ' DAO Recordset 
    Dim Pbsinfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Businfoset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Prodset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim PGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CustGrpGrphSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim LcnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim StkSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim PbsSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim PboSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim Custset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CGrphset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim KitInvset As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim InvPmtSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim PrceSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim COInvSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim BOSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim VehicleSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim MechanicSet As Microsoft.Office.Interop.Access.Dao.Recordset
    ''' <summary>
    ''' checkUIDS seeks this recordset by a single uid value, so it must already be open with an
    ''' index keyed on that value.
    ''' </summary>
    Dim COrderSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim CsgnAreaSet As Microsoft.Office.Interop.Access.Dao.Recordset
    Dim DBBeginTrans As Integer


    Dim Mth, Yr As Integer
    Dim PbsDate, CsgnWH, CsgnIE, CsgnFrom, CsgnTo, CsgnList, Recall, PBSUser As String
    Dim Account, BackOrders, Scan As Integer

    Dim CsgnYN As Boolean


    Dim TrackSerialNumbers As Boolean
    Dim DontUpdateSupplier, UpdateCurrentCost As Integer
    Dim rc As Integer
    Dim recBatchNo As Double

    Dim InvoiceNo As String
    Dim SubTotal, Freight, SalesTax, Total, COGS, NSCOGS, Labour, RoundingAmount As Double
    Dim laboursubtotal, laboursalestax, labourTotal As Double
    Dim partSubtotal, partSalestax, partTotal As Double
    Dim freightSubtotal, freightSalestax, freightTotal As Double
    Dim totalHoursCharged As Double

    Dim InvPaid, Invcost, InvProfit, InvLabour, InvParts As Double
    Dim CashDiscRate As Double
    Dim CashDiscAmount As Double
    Dim Commrate As Double
    Dim CommAmount As Double
    Dim Tendered As Double
    Dim Change As Double

    Dim PrimaryGSTRate As Single
    Dim PayDays As Integer

    Dim COQT, PayDate As String
    Dim RetailTax As Single
    Dim CurrArea As String
    Dim KitUpdating As Integer
    Dim PromoLine, Items, Paymethod, AllowCashDisc, BackOrderYN, DontJump, Jobactivated, GSTInvPrice As Integer
    Dim ApplyInvoiceNo, InvType As String
    Dim LastRODate As String
    Dim LastROInvoice As String
    Dim CsgnQty As Single
    Dim EntryDate, COReference As String
    Dim SalesTaxInc As Single
    Dim RoundTo As Single
    Dim Note As String
    Dim PostingID As String
    Dim InterCompanyStatus As String = ""
    Dim multiLocationLine As String = ""
    Private Activated999 As Boolean = False

    Private RecalledID As String


    Dim trnSource As String = "v12"


#End Region

    Sub New()
        ' search for the marker files in the application folder
        Const dbSupportedInfoFile As String = "DBVersion12.ini" ' this file must exist.
        Const dbNoSettingsFile As String = "DBNoSettings.ini" ' this file must NOT exist

        ' the engine options must come into effect right away. So launch it here!
        If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & dbSupportedInfoFile) And Not System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & dbNoSettingsFile) Then
            SetACERegistryOverrideOptions()
        End If

    End Sub

    Private Sub SetACERegistryOverrideOptions()
        ' ~~~~~~~~~~ sets the DAO engine options.
        ' the defaults below are replaced by the values of the override file (DBSettings.ini), if it exists:
        ' its first line holds comma separated key:value pairs.
        Try
            Const dbSettingsOverrideFile As String = "DBSettings.ini"
            ' These numbers are passed to DBEngine.SetOption as option identifiers; only
            ' IsImplicitCommitSync, IsMaxBufferSize and IsMaxLocksPerFile are sent below.
            Dim IsUserCommitSync As Integer = 58
            Dim IsImplicitCommitSync As Integer = 59
            Dim IsExclusiveAsyncDelay As Integer = 60
            Dim IsSharedAsyncDelay As Integer = 61
            Dim IsLockRetry As Integer = 57
            Dim IsMaxLocksPerFile As Integer = 62
            Dim IsLockDelay As Integer = 63
            Dim IsRecycleLVs As Integer = 65
            Dim IsPageTimeout As Integer = 6
            Dim IsFlushTransactionTimeout As Integer = 66

            Dim IsMaxBufferSize As Integer = 8
            Dim max_Buffer_Size As String = "4096"
            Dim max_Locks_perFile As String = "" ' "9500" is standard


            Dim TransFerVariableValue As String = "yes" ' or no


            If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & dbSettingsOverrideFile) Then
                Dim line As String = ""
                Using filein As FileStream = New FileStream(AppDomain.CurrentDomain.BaseDirectory & dbSettingsOverrideFile,
                                                            FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using buffer = New System.IO.StreamReader(filein)
                        ' Only the first line is read. An empty file gives Nothing, which VB
                        ' compares equal to "", so the test below skips parsing.
                        line = buffer.ReadLine
                        buffer.Close()
                    End Using
                End Using
                If line > "" Then
                    Dim lineOarray As String() = line.Split(",")
                    Dim i As Integer = 0
                    ' Example: "dbmaxbuffersize:8192,dbmaxlocksperfile:20000" sets max_Buffer_Size
                    ' to "8192" and max_Locks_perFile to "20000". Keys are lower-cased but not
                    ' trimmed, so a pair with a space before its key matches nothing, and only the
                    ' text between the first and second colon is taken as the value.
                    For i = 0 To lineOarray.Length - 1
                        If lineOarray(i).Split(":").Length >= 2 Then
                            If LCase(lineOarray(i).Split(":")(0)) = "dbmaxbuffersize" Then max_Buffer_Size = Trim(lineOarray(i).Split(":")(1))
                            If LCase(lineOarray(i).Split(":")(0)) = "dbmaxlocksperfile" Then max_Locks_perFile = Trim(lineOarray(i).Split(":")(1))
                            If LCase(lineOarray(i).Split(":")(0)) = "dbimplicitcommitsync" Then TransFerVariableValue = Trim(lineOarray(i).Split(":")(1))
                        End If
                    Next
                End If
            End If
            ' Only exactly "yes" or "no" is applied; any other text leaves the option unset, and
            ' with no override the default "yes" is sent.
            If TransFerVariableValue = "yes" Or TransFerVariableValue = "no" Then
                DBEngine.SetOption(IsImplicitCommitSync, TransFerVariableValue)
            End If
            If max_Buffer_Size > "" Then
                DBEngine.SetOption(IsMaxBufferSize, Val(max_Buffer_Size))
            End If
            ' An empty or non-numeric value gives Val = 0, so the lock limit is only changed for
            ' values above 9500, e.g. 20000.
            If Val(max_Locks_perFile) > 9500 Then
                DBEngine.SetOption(IsMaxLocksPerFile, Val(max_Locks_perFile))
            End If

        Catch ex As Exception
            ' The failure is only logged; options already set stay in effect and construction
            ' continues.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

        End Try


    End Sub

    Public Sub ProcessTransaction()
        Dim s As String() ' to parse out the pbs and stk data from the dxTransaction ()
        Try

            Dim s0 As String = _dxTransaction

            ' Nothing and "" both fail this test and just set the status message.
            If s0 > "" Then
                ' The two-character markers are replaced after ^ and `, in this order, so "~~_"
                ' becomes a table separator followed by "_", not "~" plus a column separator.
                s0 = s0.Replace("^", "&").Replace("`", "<")
                s0 = s0.Replace("~~", splitTables)
                s0 = s0.Replace("~_", splitColumns)
                s0 = s0.Replace("~|", splitRows)
                s = s0.Split(splitTables)
                pbsO = s(0).Split(splitRows)
                ' Text without a table separator leaves s with one element; s(1) then throws, and
                ' the catch below logs and reports it.
                stkO = s(1).Split(splitRows)

                UpdateWTDAO()
            Else
                Status = "Empty dxTransaction ..."
            End If


        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' A leading "!" marks the status as an error message.
            Status = "!" + ex.Message

        End Try


    End Sub

    Private trnID As String
    Private UpdatedRecords As Integer

    Private w As System.IO.StringWriter


#Region "COrder routines"
    ''' <summary>
    ''' For each stock row, the uid is checked against COrderSet; when it is missing or points at a
    ''' record whose id, lne or part differ, it is looked up again in Stktrans through the IDLine
    ''' index. Returns False only when an exception is caught.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        Dim ok As Boolean = True
        If stkO.Length = 0 Then Return True
        ' Row 1's uid being 0 (or non-numeric) is taken to mean there is nothing to reconcile.
        If Val(getO(stkO, 1, "uid")) = 0 Then Return True

        ' InStr returns 0 when idline is absent, and 0 equals False, so without an idline column
        ' every row's uid is zeroed.
        If InStr(LCase(stkO(0)), "idline") = False Then
            For i = 1 To stkO.Length - 1
                putO(stkO, i, "uid", 0)
            Next
            Return True
        End If

        Dim CoID As String = ""
        Dim CoLine As String = ""
        Dim CoLne As Integer = 0
        Dim recSl As Microsoft.Office.Interop.Access.Dao.Recordset
        ' Opened outside the Try, so a failure here reaches the caller without being logged.
        recSl = Pbodb.OpenRecordset("Stktrans")
        recSl.Index = "IDLine"

        Try

            For i = 1 To stkO.Length - 1
                Dim CSIDLine As String = Trim(getO(stkO, i, "idline"))
                ' idline must hold at least three colon-separated parts, id:line:lne; e.g.
                ' "CO12::3" gives id CO12, an empty line and lne 3.
                If CSIDLine.Split(":").Length > 2 Then

                    Dim Cuid = Val(getO(stkO, i, "uid"))
                    If Cuid > 0 Then
                        CoID = CSIDLine.Split(":")(0)
                        CoLine = Trim(CSIDLine.Split(":")(1))
                        CoLne = Val(CSIDLine.Split(":")(2)) ' yes , this is the criteria for the mathc
                        If Trim(CoID) > "" And CoLne > 0 Then
                            ' A uid with no order record falls back to the id/line/lne lookup.
                            COrderSet.Seek("=", Cuid)
                            If COrderSet.NoMatch Then
                                If CoLine = "" Then
                                    ' An empty line part is sought as a Null key field.
                                    recSl.Seek("=", CoID, DBNull.Value, CoLne)
                                Else
                                    recSl.Seek("=", CoID, CoLine, CoLne)
                                End If
                                If recSl.NoMatch Then
                                    putO(stkO, i, "uid", 0) ' missing criteria
                                    ' The first row with no match gets uid 0 and ends the loop, so
                                    ' later rows keep their incoming uid.
                                    Exit For
                                Else
                                    putO(stkO, i, "uid", Val(recSl.Fields("uid").Value & ""))
                                End If

                            Else
                                ' A record found by uid but differing in id, lne or part is
                                ' treated as a different line and resolved again by id/line/lne.
                                If COrderSet.Fields("id").Value <> CoID _
                                 Or Not (Val(COrderSet.Fields("lne").Value & "") = CoLne) _
                                 Or Not Trim(CStr(COrderSet.Fields("part").Value & "")) = Trim(getO(stkO, i, "part")) Then
                                    If CoLine = "" Then
                                        recSl.Seek("=", CoID, DBNull.Value, CoLne)
                                    Else
                                        recSl.Seek("=", CoID, CoLine, CoLne)
                                    End If
                                    If recSl.NoMatch Then
                                        putO(stkO, i, "uid", 0) ' missing criteria
                                        Exit For
                                    Else
                                        putO(stkO, i, "uid", Val(recSl.Fields("uid").Value & ""))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The message is kept in errorMessage so the caller can report it after receiving
            ' False.
            errorMessage = ex.Message
            ok = False
        End Try

        ' Reached after both success and a caught exception, so the Stktrans recordset is closed
        ' in both cases.
        recSl.Close()
        Return ok
    End Function
#End Region
End Class
