' Decodes an encoded transaction string into header rows (pbsO) and stock-line rows (stkO), then
' runs either a SQL or a DAO update path, depending on what PBS.isSQLConnection reports for
' dbLocation. While ProcessTransaction runs, the current drive and directory are switched to
' dbLocation, and they are restored in its Finally block. Failures are logged and reported through
' Status with a leading "!", and each Status change raises StatusChanged. checkUIDS reconciles the
' uid of each stock line against Stktrans, using Pbodb, StkOrderSet and PbsSet, which must already
' be open.
Imports System.Data.SqlClient
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports System.Reflection
Imports GemBox.Spreadsheet
Imports System.IO

Partial Friend Class UpdateSupplierCsgn
    ''' <summary>
    ''' Raised from the Status setter, and only when the new value differs from the current one.
    ''' </summary>
    Public Event StatusChanged As StatusChangedEventHandler
    ''' <summary>
    ''' Engine options are overridden in the constructor only when DBVersion12.ini exists.
    ''' </summary>
    Dim DBEngine As New DAO.DBEngine
    Dim _dbLocation As String
    Dim _dxTransaction As String
    Dim _Status As String
    Dim _PostingUID As Double
    Dim _TransactionID As String
    Dim _PriorPeriod As Boolean

    Dim w As StringWriter
    Dim trnID As String

    Dim UpdatedRecords As Integer
    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim sqlInsertFields As String = ""
    ''' <summary>
    ''' Row 0 of stkO is searched for the column name "idline", and data rows are read from index 1,
    ''' so row 0 serves as the header row.
    ''' </summary>
    Dim pbsO() As String
    Dim stkO() As String


    Dim PBSDateDT As DateTime
    Dim DueDateDT As DateTime
    Dim EntryDateDT As DateTime
    Dim PayDateDT As DateTime
    Dim GLDateDT As DateTime
    Dim PbsinfoDS As New DataSet
    Dim InfoDS As New DataSet
    Dim BusinfoDS As New DataSet
    Dim GLInfoDS As New DataSet
    Dim SupplierDS As New DataSet

    Dim s As String
    Dim c As String
    Dim q As String
    Dim CustomerDisc As String
    Dim CRefPrice As Double

    Dim CustomerEmail As String = ""

    Dim dbOpen As Boolean = False
    Dim Pbsdb As DAO.Database
    Dim Pbodb As DAO.Database
    Dim Infoset As DAO.Recordset
    Dim Pbsinfoset As DAO.Recordset
    Dim Businfoset As DAO.Recordset
    Dim Prodset As DAO.Recordset
    Dim PGrphSet As DAO.Recordset
    Dim CsgnGrphSet As DAO.Recordset
    Dim GIStkSet As DAO.Recordset
    Dim KitInvSet As DAO.Recordset
    Dim PbsSet As DAO.Recordset
    Dim PboSet As DAO.Recordset
    Dim Suppset As DAO.Recordset
    Dim SGrphset As DAO.Recordset
    Dim Altset As DAO.Recordset
    Dim CsgnSet As DAO.Recordset
    Dim InvPmtSet As DAO.Recordset
    Dim SOInvSet As DAO.Recordset
    Dim StkOrderSet As DAO.Recordset
    Dim GLInfoset As DAO.Recordset
    Dim GLSet As DAO.Recordset
    Dim GLTrnset As DAO.Recordset
    Dim GLGrphset As DAO.Recordset
    Dim GLTypeSet As DAO.Recordset
    Dim csgnareaset As DAO.Recordset
    Dim suppcsgnset As DAO.Recordset

    Dim DBBeginTrans As Integer
    Dim Mth As Integer
    Dim Yr As Integer
    Dim PbsDate As String
    Dim CsgnWH As String
    Dim CsgnGI As String
    Dim CsgnIE As String
    Dim CsgnIEFrom As String
    Dim CsgnList As String
    Dim CsgnFrom As String
    Dim Recall As String
    Dim PBSUser As String
    Dim DueDate As String
    Dim AuthCode As String
    Dim SupplierCode As String
    Dim DelDocket As Integer
    Dim KitMfg As Integer
    Dim GITfr As Integer
    Dim BackOrders As Integer
    Dim CsgnYN As Boolean
    Dim DontUpdateSupplier As Boolean
    Dim UpdateCurrentCost As Boolean
    Dim rc As Boolean
    Dim GSTIncPrice As Boolean
    Dim RoundTo As Single
    Dim PrimaryGSTRate As Single
    Dim recBatchNo As Double
    Dim NSCogs As Double
    Dim PostingID As String
    Dim NegVariance As Double

    Dim Activated999 As Boolean = False
    Dim trn999DB As String = ""


    ' ---------------------------------------------

    Public Property dbLocation() As String
        Get
            dbLocation = _dbLocation
        End Get
        Set(ByVal Value As String)
            _dbLocation = Value
        End Set
    End Property
    Public Property dxTransaction() As String
        Get
            dxTransaction = _dxTransaction
        End Get
        Set(ByVal Value As String)
            _dxTransaction = Value
        End Set
    End Property

    Public Property Status() As String
        Get
            Status = _Status
        End Get
        Set(ByVal Value As String)
            ' The event fires before _Status is assigned, so a handler that reads Status during
            ' the event still sees the previous value; the new value arrives as the event
            ' argument.
            If Value <> _Status Then
                RaiseEvent StatusChanged(Value)
            End If
            _Status = Value
        End Set
    End Property
    Public Property TransactionID() As String
        Get
            TransactionID = _TransactionID
        End Get
        Set(ByVal Value As String)
            _TransactionID = Value
        End Set
    End Property
    Public Property PostingUID() As Double
        Get
            PostingUID = _PostingUID
        End Get
        Set(ByVal Value As Double)
            _PostingUID = Value
        End Set
    End Property
    Public Property PriorPeriod() As Boolean
        Get
            PriorPeriod = _PriorPeriod
        End Get
        Set(ByVal Value As Boolean)
            _PriorPeriod = Value
        End Set
    End Property

    ' ---------------------------------------------  CONSTRUCTOR
    Sub New()

        ' The path is the application base directory plus the file name; when the file is absent,
        ' the engine keeps its default options.
        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            SetACERegistryOverrideOptions()
        End If

    End Sub
    Private Sub SetACERegistryOverrideOptions()

        ' Each number is the option identifier handed to DBEngine.SetOption for the option named
        ' by its local variable.
        Dim JET_exclusive_async_delay As Integer = 60
        Dim JET_shared_async_delay As Integer = 61
        Dim JET_flush_transaction_timeout As Integer = 66
        Dim JET_user_commit_sync As Integer = 58
        Dim JET_implicit_commit_sync As Integer = 59
        Dim JET_lock_retry As Integer = 57
        Dim JET_page_timeout As Integer = 6
        Dim JET_max_locks_per_file As Integer = 62
        Dim JET_lock_delay As Integer = 63
        Dim JET_recycle_lvs As Integer = 65
        Dim JET_max_buffer_size As Integer = 8

        DBEngine.SetOption(JET_exclusive_async_delay, 2000)
        DBEngine.SetOption(JET_shared_async_delay, 0)
        DBEngine.SetOption(JET_flush_transaction_timeout, 500)
        DBEngine.SetOption(JET_user_commit_sync, "yes")
        DBEngine.SetOption(JET_implicit_commit_sync, "yes")
        DBEngine.SetOption(JET_lock_retry, 20)
        DBEngine.SetOption(JET_page_timeout, 5000)
        DBEngine.SetOption(JET_max_locks_per_file, 9500)
        DBEngine.SetOption(JET_lock_delay, 100)
        DBEngine.SetOption(JET_recycle_lvs, 0)
        DBEngine.SetOption(JET_max_buffer_size, 16384)
    End Sub
    ' ---------------------------------------------

    Public Sub ProcessTransaction()
        ' Saved before anything else so the Finally block can restore the caller's directory even
        ' if processing throws.
        Dim logO As String = CurDir()
        Try
            Dim pbsa As String = Me._dxTransaction
            Dim ainfo() As String
            ' ChDir alone does not change the current drive, so a path such as "D:\Data" also
            ' needs ChDrive("D"); paths without a drive letter in position 1, such as UNC paths,
            ' skip ChDrive.
            ChDir(Me.dbLocation)
            If Mid(Me.dbLocation, 2, 1) = ":" Then
                ChDrive(Mid(Me.dbLocation, 1, 1))
            End If

            ' Both an empty string and Nothing compare as not greater than "", so either one ends
            ' up in the Else branch.
            If pbsa > "" Then

                ' The single-character substitutions run before the two-character escapes are
                ' turned into the PBS separators, which are then used to split tables and rows.
                pbsa = pbsa.Replace("^", "&").Replace("`", "<")
                pbsa = pbsa.Replace("~~", PBS.splitTables)
                pbsa = pbsa.Replace("~_", PBS.splitColumns)
                pbsa = pbsa.Replace("~|", PBS.splitRows)
                ' Section 0 holds the header rows and section 1 the stock rows; a string with
                ' fewer than two sections throws here, and the Catch turns that into a "!" Status.
                ainfo = pbsa.Split(PBS.splitTables)
                pbsO = ainfo(0).Split(PBS.splitRows)
                stkO = ainfo(1).Split(PBS.splitRows)
                If PBS.isSQLConnection(Me.dbLocation, "") Then
                    UpdateSupplierCsgnSQL()
                Else
                    UpdateSupplierCsgnDAO()
                End If
            Else
                Me.Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            ' The log entry is tagged with class and method name; the "!" prefix lets listeners
            ' tell a failure from a progress message.
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            Me.Status = "!" & ex.Message
        Finally
            ' The drive is restored before ChDir so that ChDir applies to the original drive.
            If Mid(logO, 2, 1) = ":" Then
                ChDrive(Mid(logO, 1, 1))
            End If
            ChDir(logO)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True without checking when there are no stock rows, when row 1's uid is zero, or
    ''' when the header row has no idline column; only row 1 is tested for the uid shortcut.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        If stkO.Length = 0 Then Return True
        If Val(PBS.getO(stkO, 1, "uid")) = 0 Then Return True
        If InStr(LCase(stkO(0)), "idline") = 0 Then
            Return True
        End If

        Dim rowno As Integer
        Dim uid As Double
        Dim stxt As String
        Dim rc As Boolean = True
        Dim stkTran As DAO.Recordset
        Dim tranId As String = ""
        Dim partNo As String = ""
        Dim Line As Integer = 0

        ' Opened outside the Try, so a failure to open Stktrans propagates to the caller instead
        ' of returning False; seeks on IDLine use the key (id, part, line).
        stkTran = Pbodb.OpenRecordset("Stktrans")
        stkTran.Index = "IDLine"


        Try
            For rowno = 1 To stkO.Length - 1
                stxt = Trim(PBS.getO(stkO, rowno, "idline"))
                If stxt.Split(":").Length > 2 Then
                    uid = Val(PBS.getO(stkO, rowno, "uid"))
                    If uid > 0 Then
                        tranId = stxt.Split(":")(0)
                        partNo = Trim(stxt.Split(":")(1))
                        Line = Val(stxt.Split(":")(2))
                        If Trim(tranId) > "" And Line > 0 Then
                            ' The row's uid is looked up in StkOrderSet; if it is absent, or if it
                            ' belongs to a different id, line or part, it is replaced with the uid
                            ' of the Stktrans row matching idline, and otherwise it is kept.
                            StkOrderSet.Seek("=", uid)
                            If StkOrderSet.NoMatch Then
                                If partNo = "" Then
                                    ' An empty part is sought as Null, so a line without a part is
                                    ' matched on a Null part field.
                                    stkTran.Seek("=", tranId, DBNull.Value, Line)
                                Else
                                    stkTran.Seek("=", tranId, partNo, Line)
                                End If
                                If stkTran.NoMatch Then
                                    PBS.errorMessage = "Retrieved transaction ID: " & tranId & " Lne:" & Str(Line) & " not found..."
                                    Throw New Exception(PBS.errorMessage)
                                End If
                                ' Writes the resolved uid back into stkO so that later processing
                                ' of this row uses it.
                                PBS.putO(stkO, rowno, "uid", Val(stkTran.Fields("uid").Value & ""))
                            Else

                                ' A mismatch in any one of id, lne or part means the supplied uid
                                ' points at another transaction line.
                                If StkOrderSet.Fields("id").Value <> tranId Or
                                            Not Val(StkOrderSet.Fields("lne").Value & "") = Line _
                                        Or Trim(StkOrderSet.Fields("part").Value & "") <>
                                            Trim(PBS.getO(stkO, rowno, "part")) Then
                                    If partNo = "" Then
                                        stkTran.Seek("=", tranId, DBNull.Value, Line)
                                    Else
                                        stkTran.Seek("=", tranId, partNo, Line)
                                    End If
                                    If stkTran.NoMatch Then
                                        PBS.errorMessage = "Retrieved transaction ID: " & tranId & " Lne:" & Str(Line) & " not found..."
                                        Throw New Exception(PBS.errorMessage)
                                    End If
                                    PBS.putO(stkO, rowno, "uid", Val(stkTran.Fields("uid").Value & ""))
                                Else


                                End If
                            End If
                        End If
                    End If

                End If
            Next
            ' For a recall ("R") with a positive header UID, the PbsSet record with that UID must
            ' exist and carry the same SuppCode, or the check fails.
            If Trim(PBS.getO(pbsO, 1, "Recall")) = "R" And Val(PBS.getO(pbsO, 1, "UID")) > 0 Then
                ' Switching PbsSet to the UID index persists after this method, so later seeks on
                ' PbsSet use this index.
                PbsSet.Index = "UID"
                PbsSet.Seek("=", Trim(PBS.getO(pbsO, 1, "UID")))
                If Not PbsSet.NoMatch Then
                    If Trim(PbsSet.Fields("SuppCode").Value & "") <> Trim(PBS.getO(pbsO, 1, "SuppCode")) Then
                        PBS.errorMessage = "!Recalled Goods Incorrect UID ..."
                        Throw New Exception(PBS.errorMessage)
                    End If
                Else
                    PBS.errorMessage = "!Recalled Goods Incorrect UID ..."
                    Throw New Exception(PBS.errorMessage)
                End If
            End If

        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod.Name, ex.Message)
            PBS.errorMessage = ex.Message
            rc = False
        End Try

        stkTran.Close()
        Return rc
    End Function


End Class
