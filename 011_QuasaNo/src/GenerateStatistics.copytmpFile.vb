' Gives GenerateStatistics its Access database plumbing: copying a file, running updates, reading
' query results into a DataSet, sending updates to a remote server, checking a lock file, and
' retrying recordset edits. UpdateSQL and GetPBSData both normalise dbLocation into a folder
' ending in "\" before opening the file through dbEngine, and each reports failure through
' PBS.errorMessage and a leading "!". UpdateSQL checks getLockStatus before writing unless
' ownerLock is set, or hands the work to updateRemoteSQL when a non-local server is named.
' GetPBSData rewrites transaction table names through sql999 when BusInfo.Activated999 is set.
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.IO
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports Microsoft.Reporting.WebForms
Imports System.Web.Services
Imports System.Net

Partial Public Class GenerateStatistics

    ''' <summary>
    ''' Callers test the result against "Success". On failure the bare message is returned, while
    ''' PBS.errorMessage gets the "!"-prefixed form.
    ''' </summary>
    Friend Function copytmpFile(ByVal dbLocation As String, ByVal fromFile As String, ByVal ToFile As String) As String
        Try
            ' The last argument True lets an existing target file be overwritten.
            File.Copy(dbLocation & "/" & fromFile, dbLocation & "/" & ToFile, True)
            Return "Success"
        Catch e As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            PBS.errorMessage = "!" & e.Message
            Return e.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns "Success", or "!" plus the message, or whatever the remote server answers when
    ''' RemoteServerIP names another machine.
    ''' </summary>
    Friend Function UpdateSQL(ByVal sqlExec As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        Dim pbsDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim char151 As String
        Dim char155 As String
        Dim char149 As String
        Dim lockStatus As String
        Dim sqlParts As String()
        Dim sw As Stopwatch
        Dim sqlLine As String

        ' Any location containing "peach\peachacc", with one or two backslashes, is replaced
        ' outright by that fixed drive path.
        If InStr(LCase(dbLocation), "peach\peachacc") > 0 Or InStr(LCase(dbLocation), "peach\\peachacc") > 0 Then dbLocation = "p:\peachacc"
        ' A RemoteServerIP containing "localhost" still runs locally.
        If RemoteServerIP > "" And InStr(LCase(RemoteServerIP), "localhost") = 0 Then
            Return updateRemoteSQL(sqlExec, dbLocation, db, RemoteServerIP, ownerLock, key)
        Else
            ' With ownerLock True the caller already holds the lock, so the lock file is not
            ' checked.
            If Not ownerLock Then
                lockStatus = getLockStatus(dbLocation, "WRITE", "")
                If Mid(lockStatus, 1, 1) = "!" Then
                    PBS.errorMessage = lockStatus
                    Return lockStatus
                End If
            End If
            char149 = Chr(149)
            char151 = Chr(151)
            char155 = Chr(155)
            ' After these replacements "~|" has become Chr(155), which the split below uses to run
            ' several statements from one string.
            sqlExec = sqlExec.Replace("^", "&").Replace("`", "<")
            sqlExec = sqlExec.Replace("~~", char149)
            sqlExec = sqlExec.Replace("~_", char151)
            sqlExec = sqlExec.Replace("~|", char155)
            ' The steps below turn dbLocation into a folder ending in "\": "." becomes the
            ' application base folder, "./data/x" becomes the base folder plus "data\x\", "a.b"
            ' becomes "a\b\", "data" becomes "\data\", and empty becomes "c:\pbsvb\".
            If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(dbLocation, 2) = "./" Then
                dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
                dbLocation = dbLocation.Replace("/", "\")
            End If
            If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
                If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
                dbLocation = dbLocation.Replace(".", "\")
            End If
            If dbLocation = "" Then dbLocation = "c:\pbsvb"
            If Not Right(dbLocation, 1) = "\" Then dbLocation &= "\"
            If InStr(LCase(dbLocation), "\reports\") > 0 Then dbLocation = setDBLcn(dbLocation)
            Try
                sw = New Stopwatch()
                sw.Start()
                ' The database is opened non-exclusive and writable, with the shared password
                ' appended to the connect string.
                pbsDB = dbEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & PBS.dbPwd)
                sqlParts = sqlExec.Split(CChar(char155))
                ' Statements run in order with no transaction shown, so a failure part way leaves
                ' the earlier statements applied.
                For Each sqlLine In sqlParts
                    sqlLine = PBS.setDBOpenString(sqlLine, dbLocation)
                    pbsDB.Execute(sqlLine)
                Next
                pbsDB.Close()
                sw.Stop()
                Return Trim("Success")
            Catch ex As Exception
                ' The full SQL text is logged with the error message.
                PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & ":" & sqlExec)
                PBS.errorMessage = "!" & ex.Message
                Try
                    ' Closing is attempted on failure too, and any error from the close is ignored
                    ' so the original message is returned.
                    If pbsDB IsNot Nothing Then pbsDB.Close()
                Catch ex2 As Exception
                End Try
                Return "!" & ex.Message
            End Try
        End If
    End Function

    ''' <summary>
    ''' Always returns a DataSet; on failure its DataSetName starts with "!" followed by up to 250
    ''' characters of the message.
    ''' </summary>
    Friend Function GetPBSData(ByVal strSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, Optional ByVal db As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet
        Dim colIdx As Integer
        Dim ds As DataSet = New DataSet()
        Dim dsName As String
        Dim rows As Object = New Object()
        Dim pbsDB As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim rowIdx As Integer
        Dim dbName As String
        Dim fld As Microsoft.Office.Interop.Access.Dao.Field
        Dim fieldCount As Integer
        Dim fldName As String
        Dim fldType As Integer
        Dim recCount As Integer
        Dim newRow As DataRow
        Dim tbl As System.Data.DataTable
        Dim charIdx As Integer
        Dim activated As Boolean
        Dim rsBus As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim col As DataColumn
        Dim errMsg As String

        Try
            dbName = "pbs.mdb"
            If db > "" Then dbName = db
            ' The location is lowercased first, so the InStr tests below match names in any case.
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' When the location names one of these database files, that name replaces db and is
            ' cut from the path, so "c:\x\pbo.mdb" opens "PBO.mdb" in "c:\x\".
            If InStr(DBLocation, "\pbs.mdb") > 0 Then
                dbName = "PBS.mdb"
                DBLocation = DBLocation.Replace("\pbs.mdb", "")
            End If
            If InStr(DBLocation, "\pbo.mdb") > 0 Then
                dbName = "PBO.mdb"
                DBLocation = DBLocation.Replace("\pbo.mdb", "")
            End If
            If InStr(DBLocation, "\pbsref.mdb") > 0 Then
                dbName = "PBSRef.mdb"
                DBLocation = DBLocation.Replace("\pbsref.mdb", "")
            End If
            If InStr(DBLocation, "\pbsprint.mdb") > 0 Then
                dbName = "PBSPrint.mdb"
                DBLocation = DBLocation.Replace("\pbsprint.mdb", "")
            End If
            If InStr(DBLocation, "\peachrpt.mdb") > 0 Then
                dbName = "peachrpt.mdb"
                DBLocation = DBLocation.Replace("\peachrpt.mdb", "")
            End If
            ' Same folder rules as UpdateSQL, except every "." is replaced character by character.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For charIdx = 1 To Len(DBLocation)
                    If Mid(DBLocation, charIdx, 1) = "." Then Mid(DBLocation, charIdx, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Not Right(DBLocation, 1) = "\" Then DBLocation &= "\"
            If InStr(LCase(DBLocation), "\reports\") > 0 Then DBLocation = setDBLcn(DBLocation)
            ' The third argument True opens the database read-only.
            pbsDB = dbEngine.OpenDatabase(DBLocation & dbName, False, True, ";pwd=" & PBS.dbPwd)
            ' Only queries against pbs.mdb that mention pbstrans or stktrans are rewritten, and
            ' only when BusInfo.Activated999 is true; any error reading that flag leaves the query
            ' unchanged.
            If LCase(dbName) = "pbs.mdb" And (InStr(LCase(strSQL), "pbstrans") > 0 Or InStr(LCase(strSQL), "stktrans") > 0) Then
                Try
                    rsBus = pbsDB.OpenRecordset("Select Activated999 from BusInfo")
                    activated = CBool(rsBus.Fields("Activated999").Value)
                    closeRS(rsBus)
                    If activated Then strSQL = sql999(strSQL)
                Catch ex As Exception
                End Try
            End If
            strSQL = PBS.setDBOpenString(strSQL, DBLocation)
            rs = pbsDB.OpenRecordset(strSQL)
            ' DAO counts only the records visited so far, so moving to the end makes RecordCount
            ' the full count before it is used for the name, the array and the loop.
            If rs.RecordCount > 0 Then
                rs.MoveLast()
                rs.MoveFirst()
            End If
            dsName = "dsPBS" & rs.RecordCount.ToString()
            ds = New DataSet(dsName)
            tbl = New System.Data.DataTable(SrchTbl)
            ' Field type code 8 becomes DateTime, codes 3 through 7 become Double, 1 becomes
            ' Boolean, and every other code stays String.
            For Each fld In rs.Fields
                fldType = fld.Type
                fldName = fld.Name
                col = New DataColumn(fldName)
                col.DataType = System.Type.GetType("System.String")
                If rs.Fields(fldName).Type = 8 Then
                    col.DataType = System.Type.GetType("System.DateTime")
                ElseIf rs.Fields(fldName).Type = 4 Or rs.Fields(fldName).Type = 5 Or rs.Fields(fldName).Type = 6 Or rs.Fields(fldName).Type = 7 Then
                    col.DataType = System.Type.GetType("System.Double")
                ElseIf rs.Fields(fldName).Type = 3 Then
                    col.DataType = System.Type.GetType("System.Double")
                ElseIf rs.Fields(fldName).Type = 1 Then
                    col.DataType = System.Type.GetType("System.Boolean")
                End If
                col.ColumnName = fldName
                tbl.Columns.Add(col)
            Next
            ds.Tables.Add(tbl)
            recCount = rs.RecordCount
            fieldCount = rs.Fields.Count
            If recCount > 0 Then
                ' GetRows returns a two-dimensional array indexed by field then row, hence
                ' rows(colIdx, rowIdx) below.
                rows = rs.GetRows(recCount)
                For rowIdx = 0 To recCount - 1
                    newRow = tbl.NewRow()
                    For colIdx = 0 To fieldCount - 1
                        newRow(colIdx) = rows(colIdx, rowIdx)
                    Next
                    tbl.Rows.Add(newRow)
                Next
            End If
            closeRS(rs)
            closeDB(pbsDB)
            Return ds
        Catch ex As Exception
            errMsg = ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & strSQL)
            CloseQuietly(pbsDB, rs)
            ds.DataSetName = "!" & Mid(errMsg, 1, 250)
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Sends the update as a form POST and returns the server's text reply unchanged, or "!" plus
    ''' the message on a local error.
    ''' </summary>
    Friend Function updateRemoteSQL(ByVal updSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal ServerIP As String, Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        Dim response As String
        Dim postData As String
        Dim url As String
        Dim postBytes As Byte()
        Dim responseBytes As Byte()
        Try
            url = "http://" & ServerIP & "/peachonline/peachonlineserver.aspx"
            response = ""
            ' Values are joined without URL encoding, and serverip is sent empty.
            postData = "f=updatesql&sql=" & updSQL & "&lcn=" & DBLocation & "&db=" & db & "&serverip=&ownerLock=" & ownerLock.ToString()
            ' fnPOLKey appends the key first; every "%" in the result is then replaced by Chr(30).
            postData = fnPOLKey(postData).Replace("%", Chr(30))
            Using client As New WebClient()
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                postBytes = System.Text.Encoding.ASCII.GetBytes(postData)
                responseBytes = client.UploadData(New Uri(url), "POST", postBytes)
                response = System.Text.Encoding.ASCII.GetString(responseBytes)
                Return response
            End Using
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds a checksum of the first 300 characters, each character code times its position
    ''' squared; for "ab" that is 97*1 + 98*4 = 489, which becomes 90000489.
    ''' </summary>
    Private Function fnPOLKey(ByVal strParam As String) As String
        Dim keySum As Double
        Dim paramLen As Integer = Len(strParam)
        Dim i As Integer
        Dim fileTime As String
        Dim timeNow As Date
        For i = 1 To paramLen
            If i <= 300 Then keySum += Asc(Mid(strParam, i, 1)) * i * i
        Next
        keySum = keySum Mod 10000000 + 90000000
        ' A string already carrying "&key" is returned as it is.
        If InStr(LCase(strParam), "&key") > 0 Then
            Return strParam
        Else
            timeNow = Now
            fileTime = CStr(timeNow.ToFileTime())
            ' The first digit of the current file time is replaced by the letter "O" before it is
            ' appended after the checksum.
            Mid(fileTime, 1, 1) = "O"
            Return strParam & "&key=" & Trim(Str(keySum)) & fileTime
        End If
    End Function

    ''' <summary>
    ''' Returns "Success" when there is no lock file, no readable lock, a lock owned by the caller,
    ''' or an expired lock; otherwise "!" and a message naming the holder and times.
    ''' </summary>
    Friend Function getLockStatus(ByVal DBLocation As String, ByVal DBMode As String, Optional ByVal lockReason As String = "") As String
        Dim reasonOwner As String
        Dim lockType As String
        Dim lockLine As String = ""
        lockType = ""
        Dim lockOwner As String = ""
        reasonOwner = ""
        Dim sr As StreamReader
        Dim lockFinish As Date
        Dim lockStart As Date
        Dim lockUser As String
        Dim errMsg As String
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If File.Exists(DBLocation & "\Lock.PBS") Then
                Using fs As New FileStream(DBLocation & "\Lock.PBS", FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
                    sr = New StreamReader(fs)
                    lockLine = sr.ReadLine()
                    sr.Close()
                    If Len(lockLine) > 0 Then
                        ' A lock line needs at least four "_"-separated parts: type, owner, start
                        ' and finish.
                        If lockLine.Split("_"c).Length > 3 Then
                            lockType = UCase(lockLine.Split("_"c)(0))
                            lockOwner = UCase(lockLine.Split("_"c)(1))
                            ' An owner written as "x:name" is compared by the part after the
                            ' colon, both here and in lockReason.
                            If lockOwner.Split(":"c).Length > 1 Then
                                lockOwner = lockOwner.Split(":"c)(1)
                            End If
                            If lockReason > "" Then
                                If lockReason.Split(":"c).Length > 1 Then
                                    reasonOwner = UCase(lockReason.Split(":"c)(1))
                                End If
                            End If
                            If lockOwner > "" And reasonOwner > "" Then
                                If lockOwner = reasonOwner Then
                                    Return "Success"
                                End If
                            End If
                            ' And binds tighter than Or, so a LOCKREAD lock blocks both modes
                            ' while LOCKWRITE blocks only WRITE.
                            If lockType = "LOCKREAD" Or lockType = "LOCKWRITE" And DBMode = "WRITE" Then
                                lockUser = lockLine.Split("_"c)(1)
                                lockStart = CDate(lockLine.Split("_"c)(2))
                                lockFinish = CDate(lockLine.Split("_"c)(3))
                                ' A finish time at least one minute boundary in the past counts as
                                ' expired; the file is deleted, and a failed delete still returns
                                ' "Success".
                                If DateDiff(DateInterval.Minute, lockFinish, Now) > 0 Then
                                    Try
                                        File.Delete(DBLocation & "\Lock.PBS")
                                    Catch ex As Exception
                                    End Try
                                    Return "Success"
                                End If
                                Throw New Exception("Server Lock: " & lockUser & vbCrLf & "Lock Start:" & CStr(lockStart) & " Finish:" & CStr(lockFinish) & vbCrLf & "Please wait until process is finished or lock time has exipired (or Click 'Unlock DB') and try again...")
                            End If
                        End If
                    End If
                End Using
            End If
            Return "Success"
        Catch ex As Exception
            errMsg = "!" & ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return errMsg
        End Try
    End Function

    ''' <summary>
    ''' Replacements ignore case but need the exact spacing shown, so "FROM StkTrans" is redirected
    ''' to pbo while "from  stktrans" with two spaces is not.
    ''' </summary>
    Friend Function sql999(ByVal sql As String) As String
        sql = Replace(sql, "pbs.pbstrans", "pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "from pbstrans", "from pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join pbstrans", "join pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "(pbstrans ", "(pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( pbstrans ", "( pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "pbs.stktrans", "pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "from stktrans", "from pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join stktrans", "join pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "(stktrans ", "(pbo.stktrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( stktrans ", "( pbo.stktrans ", 1, -1, CompareMethod.Text)
        Return sql
    End Function

    ''' <summary>
    ''' Each retry helper makes up to five attempts: tries 0 to 3 wait and retry, and the failure at
    ''' tries 4 stores the message and returns False.
    ''' </summary>
    Private Function UpdateRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset) As Object
        Dim tries As Integer = 0
        ' The message is cleared first so a later success leaves no stale error.
        PBS.errorMessage = ""
        Do
            Try
                tbl.Update()
                Return True
            Catch ex As Exception
                If Not tries > 3 Then
                    Delay()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            tries += 1
        Loop
    End Function

    Private Function AddNewRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset) As Object
        Dim tries As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.AddNew()
                Return True
            Catch ex As Exception
                If Not tries > 3 Then
                    Delay()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            tries += 1
        Loop
    End Function

    Private Function EditRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset) As Object
        Dim tries As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Edit()
                Return True
            Catch ex As Exception
                If Not tries > 3 Then
                    Delay()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            tries += 1
        Loop
    End Function

    Private Function DeleteRec(ByRef tbl As Microsoft.Office.Interop.Access.Dao.Recordset) As Object
        Dim tries As Integer = 0
        PBS.errorMessage = ""
        Do
            Try
                tbl.Delete()
                Return True
            Catch ex As Exception
                If Not tries > 3 Then
                    Delay()
                Else
                    PBS.errorMessage = ex.Message
                    Return False
                End If
            End Try
            tries += 1
        Loop
    End Function

    ''' <summary>
    ''' wait(1) sleeps about 1.1 seconds, then the loop spins while the rounded second-of-day still
    ''' matches.
    ''' </summary>
    Private Sub Delay()
        wait(1)
        Dim startSec As Integer = CInt(Now.TimeOfDay.TotalSeconds)
        While startSec = Now.TimeOfDay.TotalSeconds
        End While
    End Sub

    Private Sub wait(ByVal seconds As Integer)
        Dim i As Integer
        ' The loop runs seconds*10+1 times at 100 ms, so wait(1) sleeps for 11 slices.
        For i = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

End Class
