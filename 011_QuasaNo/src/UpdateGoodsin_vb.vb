' Applies a goods-in transaction, passed as one delimited string, to an Access database through
' DAO. The constructor may first set ACE engine options on the shared DBEngine from settings files
' in the application folder. ProcessTransaction unescapes dxTransaction, splits it into a header
' table (pbsO) and a stock-line table (stkO), then calls UpdateGoodsInDAO. checkUIDS checks each
' stock line's uid against StkOrderSet and the Stktrans table, and checks that a recall's UID
' matches its supplier. Failures go to LogError and to Status or errorMessage.
Imports System.IO
Imports System.Data.Odbc
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateGoodsin

#Region "Public Variables and Properties"
    Public Event StatusChanged As StatusChangedEventHandler
    Public Property dbLocation As String
    Public Property dxTransaction As String
    Private _Status As String
    ''' <summary>
    ''' StatusChanged fires only when the value differs, and it fires before _Status is stored, so a
    ''' handler that reads Status during the event still sees the old text.
    ''' </summary>
    Public Property Status As String
        Set(value As String)
            If value <> _Status Then
                RaiseEvent StatusChanged(value)
            End If
            _Status = value
        End Set
        Get
            Return _Status
        End Get
    End Property

    Public Property TransactionID As String
    Public Property PostingUID As Double
    Public Property PriorPeriod As Boolean
#End Region

#Region "Private Variables"

    Dim w As StringWriter
    Dim trnID As String
    Dim UpdatedRecords As Integer

    'speed up SQL processing in collecting Fields and values
    Dim sqlUpdate As String = ""
    Dim sqlFields As String = ""
    Dim sqlInsertFields As String = ""

    ''' <summary>
    ''' Row 0 is searched for the idline field name and checkUIDS reads data rows from 1, so row 0
    ''' holds the field names and rows 1 onward hold values read and written through getO and putO.
    ''' </summary>
    Dim stkO() As String    'holds the fields of StkTrans

    'Transaction variables
    Dim EntryDateDT As DateTime
    Dim PayDateDT As DateTime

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

    ''' <summary>
    ''' Engine options set in the constructor apply to this instance, which the rest of the class
    ''' uses.
    ''' </summary>
    Dim DBEngine As New Microsoft.Office.Interop.Access.Dao.DBEngine


    Dim CsgnIE As String
    Dim CsgnIEFrom As String
    Dim AuthCode As String
    Dim rc As Boolean
    Dim GSTIncPrice As Boolean
    Dim RoundTo As Single
    Dim PrimaryGSTRate As Single
    Dim DeleteSOParts As String = ""

#End Region

#Region "Public Methods"
    Public Sub New()
        ' Both file checks always run because And does not short-circuit. Options are applied only
        ' when DBVersion12.ini exists and DBNoSettings.ini does not.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions() 'Set override Options from file in ApplicationPath 
        End If
    End Sub

    Private Activated999 As Boolean = False

    ''' <summary>
    ''' Only the first line of DBSettings.ini is read, as comma-separated key:value pairs with
    ''' case-insensitive keys. For example, "dbmaxbuffersize:8192,dbmaxlocksperfile:20000" sets
    ''' mpagesBuffer to "8192" and maxTableOpts to "20000". The integer constants are passed as
    ''' option ids to DBEngine.SetOption.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            'Make sure we are up to date with default settings.
            Dim ace_exclusiveasyncdelay As Integer = 60
            Dim ace_sharedasyncdelay As Integer = 61
            Dim ace_flushtransactiontimeout As Integer = 66 ' For 2016-2019 performance
            Dim ace_usercommitsync As Integer = 58 'Default = 1 (enabled)
            Dim ace_implicitcommitsync As Integer = 59 'Bulk Transaction Mode Default = "-1" (yes)
            Dim ace_lockretry As Integer = 57
            Dim ace_pagetimeout As Integer = 6
            Dim ace_maxlocksperfile As Integer = 62 ' Default = 9500
            Dim ace_lockdelay As Integer = 63
            Dim ace_recyclelvs As Integer = 65
            Dim ace_maxbuffersize As Integer = 8 ' Default buffer sizing 19 (4096 + 8192 +19)= 8MB

            Dim mpagesBuffer As String = "4096"
            Dim maxTableOpts As String = ""
            Dim ImplicitCommitSync As String = "yes"     '"Default = "yes"

            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                Dim iniLine As String = ""
                Using SettingsFS As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using SettingsSR As New StreamReader(SettingsFS)
                        iniLine = SettingsSR.ReadLine
                        SettingsSR.Close()
                    End Using
                End Using
                ' An empty file makes ReadLine return Nothing, and that compares equal to "", so
                ' parsing is skipped and the defaults stay.
                If iniLine > "" Then
                    Dim SettingArray() As String
                    Dim sr As Integer = 0
                    SettingArray = iniLine.Split(","c)
                    For sr = 0 To SettingArray.Length - 1
                        ' Pairs without a colon are skipped and anything after a second colon is
                        ' ignored. Keys are not trimmed, so a space before a key stops it from
                        ' matching.
                        If SettingArray(sr).Split(":"c).Length >= 2 Then
                            If LCase(SettingArray(sr).Split(":"c)(0)) = "dbmaxbuffersize" Then mpagesBuffer = Trim(SettingArray(sr).Split(":"c)(1))
                            If LCase(SettingArray(sr).Split(":"c)(0)) = "dbmaxlocksperfile" Then maxTableOpts = Trim(SettingArray(sr).Split(":"c)(1))
                            ' This value keeps its case. Only the exact text "yes" or "no" is
                            ' later passed to SetOption, and any other value leaves the engine
                            ' default alone.
                            If LCase(SettingArray(sr).Split(":"c)(0)) = "dbimplicitcommitsync" Then ImplicitCommitSync = Trim(SettingArray(sr).Split(":"c)(1))
                        End If
                    Next
                End If
            End If

            'Set Concurrency for new transaction model
            If ImplicitCommitSync = "yes" Or ImplicitCommitSync = "no" Then DBEngine.SetOption(ace_implicitcommitsync, ImplicitCommitSync)

            ' The buffer option is set on each run because the default is "4096". A non-numeric
            ' setting becomes Val = 0 and is passed as 0.
            If mpagesBuffer > "" Then DBEngine.SetOption(ace_maxbuffersize, Val(mpagesBuffer))
            ' The lock count is set only above 9500, so "8000" or an unset value (Val("") = 0) is
            ' skipped and "20000" is applied.
            If Val(maxTableOpts) > 9500 Then DBEngine.SetOption(ace_maxlocksperfile, Val(maxTableOpts)) 'must have been set to higher value

        Catch ex As Exception
            ' Errors are logged and swallowed, so construction still succeeds with whatever
            ' options were already set.
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' "^" and "`" are restored first, then the two-character escapes become the table, column and
    ''' row separators. This order stops a restored character from being split as a separator.
    ''' </summary>
    Public Sub ProcessTransaction()
        Try
            Dim Sdxtransaction As String
            Sdxtransaction = dxTransaction
            ' Nothing or "" sets a status message, and pbsO and stkO keep their earlier contents.
            If Sdxtransaction > "" Then
                Sdxtransaction = Sdxtransaction.Replace("^", "&").Replace("`", "<")
                Sdxtransaction = Sdxtransaction.Replace("~~", splitTables)
                Sdxtransaction = Sdxtransaction.Replace("~_", splitColumns)
                Sdxtransaction = Sdxtransaction.Replace("~|", splitRows)
                ' The local array s hides the field of the same name. A string without a table
                ' separator has no s(1), and the resulting exception is reported through Status.
                Dim s() As String = Sdxtransaction.Split(CChar(splitTables))
                pbsO = s(0).Split(CChar(splitRows))
                stkO = s(1).Split(CChar(splitRows))
                UpdateGoodsInDAO()
            Else
                Status = "Empty dxTransaction ..."
            End If

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The leading "!" marks the status text as an error, the same form checkUIDS uses for
            ' errorMessage.
            Status = "!" + ex.Message
        End Try
    End Sub
#End Region

#Region "Private Methods & Functions"
    ''' <summary>
    ''' Returns True without looking at Stktrans when the first data row's uid is zero. When the
    ''' header has no idline field it also returns True, after zeroing every row's uid. Otherwise it
    ''' returns False only when an exception is caught, and errorMessage then holds the reason.
    ''' </summary>
    Private Function checkUIDS() As Boolean
        If stkO.Length = 0 Then Return True
        If Val(getO(stkO, 1, "uid")) = 0 Then Return True
        If InStr(LCase(stkO(0)), "idline") = 0 Then
            For i As Integer = 1 To stkO.Length - 1 : putO(stkO, i, "uid", CStr(0)) : Next
            Return True
        End If
        ' check to see if uid and ID field the sameor if IDline has been changed
        ' only update different instores with changed lines
        Dim checkPass As Boolean = True
        Dim key As String
        Dim sInStrID As String = ""
        Dim sSubID As String = ""
        Dim fuid As Integer = 0
        Dim isRSAvailable As Double
        Dim StkTransRS As Recordset
        ' The recordset is opened outside the Try, so a failure here goes to the caller. Once
        ' open, it is closed after the Try whether or not the checks passed.
        StkTransRS = Pbodb.OpenRecordset("Stktrans")
        StkTransRS.Index = "IDLine"
        Try
            For i As Integer = 1 To stkO.Length - 1
                key = Trim(getO(stkO, i, "idline"))
                ' idline has the form id:sub:line. For example, "A1::4" gives sInStrID "A1", an
                ' empty sSubID (sought as DBNull) and fuid 4. Keys with fewer than three parts are
                ' left unchanged.
                If key.Split(":"c).Length > 2 Then
                    isRSAvailable = Val(getO(stkO, i, "uid"))
                    If isRSAvailable > 0 Then
                        sInStrID = key.Split(":"c)(0)
                        sSubID = Trim(key.Split(":"c)(1))
                        fuid = CInt(Val(key.Split(":"c)(2)))
                        If Trim(sInStrID) > "" And fuid > 0 Then
                            ' The stored uid is trusted only when it finds an order line whose id,
                            ' lne and part all match this row. Otherwise the uid is taken again
                            ' from Stktrans by id, sub and line.
                            StkOrderSet.Seek("=", isRSAvailable)
                            If StkOrderSet.NoMatch Then ' if Orderlines exists do Strktrans Uids else remove all uid
                                If sSubID = "" Then
                                    StkTransRS.Seek("=", sInStrID, DBNull.Value, fuid)
                                Else
                                    StkTransRS.Seek("=", sInStrID, sSubID, fuid)
                                End If
                                If StkTransRS.NoMatch Then
                                    putO(stkO, i, "uid", CStr(0)) ' Clear uid for StkOrder insert new.
                                    ' Exit For leaves every later row with its incoming uid once
                                    ' one line has no Stktrans record.
                                    Exit For
                                End If
                                putO(stkO, i, "uid", CStr(Val(StkTransRS.Fields("uid").Value & "")))
                            ElseIf StkOrderSet.Fields("id").Value <> sInStrID _
                                   Or Not (Val(StkOrderSet.Fields("lne").Value & "") = fuid) _
                                   Or Not (Trim(StkOrderSet.Fields("part").Value & "") = Trim(getO(stkO, i, "part"))) Then
                                ' allow for account change on Sales invoice must check against SO line part,lne to check
                                ' Should we allow for account change in Sales orders with same uid at old code.
                                If sSubID = "" Then
                                    StkTransRS.Seek("=", sInStrID, DBNull.Value, fuid)
                                Else
                                    StkTransRS.Seek("=", sInStrID, sSubID, fuid)
                                End If
                                If StkTransRS.NoMatch Then
                                    putO(stkO, i, "uid", CStr(0)) ' Clear uid for StkOrder insert new.
                                    Exit For
                                End If
                                putO(stkO, i, "uid", CStr(Val(StkTransRS.Fields("uid").Value & "")))
                            Else
                                ' uid exists and sales order record portion are OK pass through unchanged.
                            End If
                        End If
                    End If
                End If

            Next
            ' A recall ("R" with UID > 0) needs an existing PbsSet record with that UID and the
            ' same SuppCode. Failing either condition throws, and the Catch turns that into a
            ' False result.
            If Trim(getO(pbsO, 1, "Recall")) = "R" And Val(getO(pbsO, 1, "UID")) > 0 Then
                ' This switches PbsSet to the UID index, and the change stays after this method
                ' returns.
                PbsSet.Index = "UID"
                PbsSet.Seek("=", Trim(getO(pbsO, 1, "UID")))
                If Not PbsSet.NoMatch Then
                    If Trim(PbsSet.Fields("SuppCode").Value & "") <> Trim(getO(pbsO, 1, "SuppCode")) Then
                        errorMessage = "!Recalled Goods Incorrect UID ..." : Throw New Exception(errorMessage)
                    End If
                Else
                    errorMessage = "!Recalled Goods Incorrect UID ..." : Throw New Exception(errorMessage)
                End If
            End If

        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            ' A False result tells the caller to stop, and errorMessage keeps the exception text
            ' for its Status.
            checkPass = False
        End Try
        StkTransRS.Close()
        Return checkPass
    End Function


#End Region

End Class
