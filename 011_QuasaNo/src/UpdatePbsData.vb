' Applies a batch of inserts, edits and deletes to Access tables in pbs.mdb through DAO, with the
' batch encoded as one delimited string, and then records a posting number in BusInfo. A caller
' sets dbLocation, dxTransaction and optionally PostingUID, then calls ProcessTransaction. The
' result arrives in Status, and through StatusChanged, as "Success" or as "!" followed by the
' error text. The constructor may first tune DAO engine options from ini files beside the
' executable. All table changes and the BusInfo update run inside one DBEngine transaction, and
' every record operation goes through retry helpers that wait and idle the engine between
' attempts.
Imports System.IO

Class UpdatePbsData

    Private dbOpen As Boolean = False
    ''' <summary>
    ''' The constructor creates one DAO engine per instance; its options and its transaction are
    ''' shared by every call on this instance.
    ''' </summary>
    Private DBEngine As Microsoft.Office.Interop.Access.Dao.DBEngine
    Public Event StatusChanged(value As String)
    Public Property dbLocation As String
    Public Property dxTransaction As String
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            ' The event fires before the new value is stored and only when the value differs, so a
            ' handler reading Status still sees the old value, and setting the same result twice
            ' raises nothing.
            If value <> _Status Then RaiseEvent StatusChanged(value)
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' When this is zero, UpdatePBSDataDX takes the next LastPostingUID from BusInfo and writes it
    ''' back here; otherwise this value goes into BusInfo only if it is higher.
    ''' </summary>
    Public Property PostingUID As Double
    Dim _Status As String
    Private _TransactionID As String
    Public Property TransactionID As String
        Get
            Return _TransactionID
        End Get
        Set(value As String)
            _TransactionID = value
        End Set
    End Property
    Private dataO() As String
    Public Sub New()
        DBEngine = New Microsoft.Office.Interop.Access.Dao.DBEngine
        ' Engine options are changed only when DBVersion12.ini exists beside the executable and
        ' DBNoSettings.ini does not; otherwise DAO keeps its defaults.
        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") And Not File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBNoSettings.ini") Then
            SetACERegistryOverrideOptions()
        End If
    End Sub

    ''' <summary>
    ''' Starts from defaults, lets the first line of DBSettings.ini override them, and applies three
    ''' engine options; any error is logged and the constructor still completes.
    ''' </summary>
    Private Sub SetACERegistryOverrideOptions()
        Try
            Dim dbExclusiveAsyncDelay As Integer = 60
            Dim dbSharedAsyncDelay As Integer = 61
            Dim dbFlushTransactionTimeout As Integer = 66
            Dim dbUserCommitSync As Integer = 58
            Dim dbImplicitCommitSync As Integer = 59
            Dim dbLockRetry As Integer = 57
            Dim dbPageTimeout As Integer = 6
            Dim dbMaxLocksPerFile As Integer = 62
            Dim dbLockDelay As Integer = 63
            Dim dbRecycleLVs As Integer = 65
            Dim dbMaxBufferSize As Integer = 8
            Dim dbBuffSz As String = "4096"
            Dim dbMaxLocksTMP As String = ""
            Dim dbImplicitCommitSyncTMP As String = "yes"

            Dim tmpStr As String
            ' --Reading from config file for speed (64k buffer is quicker through teamdrive but slower normally)
            If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini") Then
                tmpStr = ""
                Using KSVStream As New FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "DBSettings.ini", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Using KSVInput As New IO.StreamReader(KSVStream)
                        ' Only the first line is read; it holds comma-separated key:value pairs
                        ' such as "dbMaxBufferSize:65536,dbMaxLocksPerFile:20000", and keys are
                        ' matched case-insensitively.
                        tmpStr = KSVInput.ReadLine
                        KSVInput.Close()
                    End Using
                End Using
                ' A missing or blank first line keeps the defaults: buffer 4096, implicit commit
                ' "yes" and no lock override. Implicit commit is applied later only for the exact
                ' lower-case text yes or no.
                If tmpStr > "" Then
                    Dim i As Integer = 0
                    Dim DBOptions As String() = tmpStr.Split(",")
                    For i = 0 To DBOptions.Length - 1
                        ' A pair without a colon is skipped, and when a key repeats, its last
                        ' occurrence wins.
                        If DBOptions(i).Split(":").Length >= 2 Then
                            If (LCase(DBOptions(i).Split(":")(0)) = "dbmaxbuffersize") Then
                                dbBuffSz = Trim(DBOptions(i).Split(":")(1))
                            End If
                            If (LCase(DBOptions(i).Split(":")(0)) = "dbmaxlocksperfile") Then
                                dbMaxLocksTMP = Trim(DBOptions(i).Split(":")(1))
                            End If
                            If (LCase(DBOptions(i).Split(":")(0)) = "dbimplicitcommitsync") Then
                                dbImplicitCommitSyncTMP = Trim(DBOptions(i).Split(":")(1))
                            End If
                        End If
                    Next
                End If
            End If

            'end of load from config file
            ' dbImplicitCommitSync.  This value is ignored as it is set by pbs.mdb. Setting this value greatly improves performance, but settings it to TRUE comes with a
            ' certain amount of data loss, especially if the system crashes.
            If dbImplicitCommitSyncTMP = "yes" Or dbImplicitCommitSyncTMP = "no" Then DBEngine.SetOption(dbImplicitCommitSync, dbImplicitCommitSyncTMP)
            ' dbMaxBufferSize.  This is the size in bytes for the transaction log. If this amount is used between a begintrans and committrans an implicit committrans occurs.
            If dbBuffSz > "" Then DBEngine.SetOption(dbMaxBufferSize, Val(dbBuffSz))
            ' Val of an empty or non-numeric setting is 0, so the lock limit changes only for a
            ' configured value above 9500, such as 20000.
            If Val(dbMaxLocksTMP) > 9500 Then DBEngine.SetOption(dbMaxLocksPerFile, Val(dbMaxLocksTMP))
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Expects dxTransaction as table names, then "||", then data; the "||" is swapped for a single
    ''' separator character so that one Split can divide the two parts.
    ''' </summary>
    Public Sub ProcessTransaction()
        Try
            Dim xD As String = Chr(156)
            Dim dxNew As String = _dxTransaction.Replace("||", xD)
            Dim table As String = dxNew.Split(xD)(0)
            ' A string with no "||" splits into only one part, so index 1 throws, and the catch
            ' reports "!" plus the message through Status.
            Dim dx As String = dxNew.Split(xD)(1)
            Status = UpdatePBSDataDX(dx, table, _dbLocation, "pbs.mdb")
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Status = "!" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Table names and data blocks are both separated by "~~" and matched by position. Inside a
    ''' block, "~|" separates rows and "~_" separates values. The first row names the fields. Each
    ''' later row starts with a UID: a negative UID deletes that record, a positive one edits it,
    ''' and zero or non-numeric text adds a new record.
    ''' </summary>
    Private Function UpdatePBSDataDX(dx As String, dxTable As String, dbLocation As String, db As String) As String
        Dim dxOrig As String
        Dim looper As Integer = 0
        dxOrig = dx
        ' These replacements run before any splitting, so a backtick or caret in the incoming data
        ' always reaches the table as "<" or "&".
        dx = dx.Replace("`", "<")
        dx = dx.Replace("^", "&")
        Dim xD As String = Chr(149)
        Dim xT As String = Chr(151)
        Dim xR As String = Chr(155)
        dxTable = dxTable.Replace("~~", xD)
        dx = dx.Replace("~~", xD)
        dx = dx.Replace("~_", xT)
        dx = dx.Replace("~|", xR)
        Dim tables = dxTable.Split(xD)
        Dim aValues = dx.Split(xD)
        Dim aVal As String()
        Dim tbl As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim d As Microsoft.Office.Interop.Access.Dao.Database
        Dim k As Integer
        Dim c As Integer
        Dim shortD() As String
        Dim fieldName As String
        Dim bInfoRecords As Microsoft.Office.Interop.Access.Dao.Recordset

        ' A location of "./sub/dir" becomes the executable's folder plus "sub\dir".
        If dbLocation = "." Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        ' A location with no backslash is treated as dotted: "data" becomes "\data\" and
        ' "srv.share" becomes "srv\share\". An empty location falls back to c:\pbsvb.
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"
        Try
            d = DBEngine.OpenDatabase((dbLocation & db), False, False, ";pwd=" & QuasaNo.PBS.dbPwd)
            DBEngine.BeginTrans()
            ' This marks that BeginTrans has run, so the catch rolls back only when a transaction
            ' exists; a failure inside OpenDatabase skips the rollback.
            looper = -1
            For c = 0 To aValues.Length - 1
                shortD = aValues(c).Split(xR)
                Dim OrigLength As Integer = 0
                Dim aVal1 As String() = shortD(0).Split(xT)
                OrigLength = aVal1.Length
                ' The header copy gets one slot more than the number of header names.
                ReDim aVal(OrigLength)
                For k = 0 To OrigLength - 1
                    aVal(k) = aVal1(k)
                Next
                Dim newLength As Integer = shortD.GetUpperBound(0)
                tbl = d.OpenRecordset(tables(c), , , )
                ' Seek needs the UID index, so a table without one fails here and the whole batch
                ' rolls back.
                tbl.Index = "UID"
                For j = 1 To newLength
                    aVal1 = shortD(j).Split(xT)
                    OrigLength = aVal1.GetUpperBound(0) + 1
                    ' A row with fewer than two values ends this table's block, and any later rows
                    ' in that block are not applied.
                    If aVal1.Length < 2 Then
                        Exit For
                    ElseIf Val(aVal1(0)) < 0 Then
                        ' For example, "-15" seeks UID 15 and deletes it. A missing UID is skipped
                        ' silently here, while an edit of a missing UID throws.
                        tbl.Seek("=", Val(aVal1(0)) * -1)
                        If Not tbl.NoMatch Then
                            If DeleteRec(tbl) = False Then Throw New Exception("Error-Deleting " & tbl.Name & "-" & errorMessage)
                        End If
                    Else
                        If Val(aVal1(0)) > 0 Then
                            tbl.Seek("=", Val(aVal1(0)))
                            If Not tbl.NoMatch Then
                                If EditRec(tbl) = False Then Throw New Exception("Error-Edit " & tbl.Name & "-" & errorMessage)
                            Else
                                Throw New Exception("Error Updating: " & tbl.Name & "-UID:" & Trim(Str(aVal1(0))) & " not found...")
                            End If
                        Else
                            If AddNewRec(tbl) = False Then Throw New Exception("Error-AddNew " & tbl.Name & "-" & errorMessage)
                        End If
                        ' Values pair with header names by position, and the loop runs over this
                        ' row's own value count.
                        For k = 0 To OrigLength - 1
                            fieldName = LCase(aVal(k))
                            Select Case fieldName
                                Case "uid", "recordcount" 'Do nothing these are used only for processing or passbacks (No actual field values)
                                Case Else
                                    ' Type 10 values are cut to the field's Size and then trimmed;
                                    ' an empty value stores Null.
                                    If tbl.Fields(fieldName).Type = 10 Then
                                        If aVal1(k) > "" Then
                                            tbl.Fields(fieldName).Value = Trim(Left(aVal1(k), tbl.Fields(fieldName).Size) & "")
                                        Else
                                            tbl.Fields(fieldName).Value = DBNull.Value
                                        End If
                                    ElseIf tbl.Fields(fieldName).Type = 4 Or tbl.Fields(fieldName).Type = 5 Or tbl.Fields(fieldName).Type = 6 Or tbl.Fields(fieldName).Type = 7 Then 'Long 4, Currency 5, Single 6, Double 7  Default no value
                                        tbl.Fields(fieldName).Value = Val(aVal1(k) & "")
                                    ElseIf tbl.Fields(fieldName).Type = 8 Then ' Date/Time 'Date type field new logic
                                        ' A value that is not a date leaves the field unchanged.
                                        If IsDate(aVal1(k)) Then tbl.Fields(fieldName).Value = aVal1(k)
                                    ElseIf tbl.Fields(fieldName).Type = 1 Then 'Boolean 'Yes/No field  value same as number
                                        ' "TRUE" in any case, or "-1", stores -1; anything else,
                                        ' including "1" or "yes", stores 0.
                                        If LCase(aVal1(k)) = "true" Or Val(aVal1(k)) = -1 Then
                                            tbl.Fields(fieldName).Value = -1
                                        Else
                                            tbl.Fields(fieldName).Value = 0
                                        End If
                                    Else
                                        tbl.Fields(fieldName).Value = aVal1(k)
                                    End If
                            End Select
                        Next
                        If UpdateRec(tbl) = False Then Throw New Exception("Error-Update " & tbl.Name & "-" & errorMessage)
                    End If
                Next
                tbl.Close()
            Next c

            ' EditRec edits whichever BusInfo record the recordset is positioned on after opening.
            bInfoRecords = d.OpenRecordset("BusInfo", , ,)

            If EditRec(bInfoRecords) = False Then Throw New Exception("Error-Edit " & bInfoRecords.Name & "-" & errorMessage)
            If _PostingUID = 0 Then
                ' For example, LastPostingUID 41 with PostingUID 0 becomes 42, and PostingUID also
                ' becomes 42. With a PostingUID of 50 it would rise to 50, while a PostingUID of
                ' 30 leaves it at 41.
                bInfoRecords.Fields("LastPostingUID").Value = Val(bInfoRecords.Fields("LastPostingUID").Value & "") + 1
                _PostingUID = bInfoRecords.Fields("LastPostingUID").Value
            Else
                If _PostingUID > Val(bInfoRecords.Fields("LastPostingUID").Value & "") Then bInfoRecords.Fields("LastPostingUID").Value = _PostingUID
            End If
            If UpdateRec(bInfoRecords) = False Then Throw New Exception("Error-Update " & bInfoRecords.Name & "-" & errorMessage)

            bInfoRecords.Close()

            ' One commit covers every table change and the BusInfo update, so nothing from the
            ' batch persists if any earlier step throws.
            DBEngine.CommitTrans(0)
            d.Close()
            UpdatePBSDataDX = Trim("Success")
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " : " & _dxTransaction)
            ' closeRS and closeDB swallow their own exceptions, so cleanup continues even for a
            ' recordset or database that was never opened.
            closeRS(bInfoRecords)
            closeRS(tbl)
            If looper = -1 Then DBEngine.Rollback()
            closeDB(d)
            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' A failure with TryCount 0 to 3 waits and idles the engine before retrying. The fifth failure
    ''' puts its message in errorMessage and returns False, so there are at most five attempts and
    ''' four waits.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim TryCount As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Update()
                Return True
            Catch ex As Exception
                If TryCount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If
                ' Ignore this error
            End Try
            TryCount = TryCount + 1
        Loop
    End Function
    ''' <summary>
    ''' Uses the same five-attempt retry as UpdateRec; callers turn False into an exception that
    ''' rolls back the batch.
    ''' </summary>
    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim TryCount As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If TryCount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If
                ' Ignore this error
            End Try
            TryCount = TryCount + 1
        Loop
    End Function
    ''' <summary>
    ''' Uses the same retry pattern; the caller has already positioned the recordset with Seek or by
    ''' opening it.
    ''' </summary>
    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim TryCount As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If TryCount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If
                ' Ignore this error
            End Try
            TryCount = TryCount + 1
        Loop
    End Function
    ''' <summary>
    ''' Uses the same retry pattern, applied only after Seek has found the UID.
    ''' </summary>
    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim TryCount As Integer = 0
        errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If TryCount > 3 Then
                    errorMessage = ex.Message
                    Return False
                Else
                    Call Delay()
                    DBEngine.Idle()
                End If
                ' Ignore this error
            End Try
            TryCount = TryCount + 1
        Loop
    End Function

    ''' <summary>
    ''' After sleeping, this spins until the time of day, converted to whole seconds, changes, which
    ''' adds up to about one more second to each wait.
    ''' </summary>
    Private Sub Delay()
        Call wait(1)
        Dim currentTime As Integer = Now.TimeOfDay.TotalSeconds
        Do While currentTime = Now.TimeOfDay.TotalSeconds

        Loop
    End Sub


    Private Sub wait(ByVal seconds As Integer)
        ' The bound is inclusive, so seconds = 1 gives 11 sleeps of 100 ms, about 1.1 seconds.
        For i As Integer = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub


    ''' <summary>
    ''' Returns True whether or not Close succeeded, so callers cannot tell the two cases apart.
    ''' </summary>
    Private Function closeRS(rs As Microsoft.Office.Interop.Access.Dao.Recordset) As Boolean
        Try
            rs.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function


    Private Function closeDB(db As Microsoft.Office.Interop.Access.Dao.Database) As Boolean
        Try
            db.Close()
        Catch ex As Exception
        End Try
        Return True
    End Function
End Class
