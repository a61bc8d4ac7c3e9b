' Maintains file-based Access databases and a lock file kept beside them, and flattens DAO
' recordsets into one delimited string. The repair and compact routines work through copies in
' "compact" and "repair" subfolders, and they pick their steps from the engine version cached in
' AccessDB. lockDatabase, getLockStatus and unlockDatabase share one Lock.PBS text file per
' database folder. lockDatabase asks getLockStatus before it writes that file, unlockDatabase
' deletes it, and getLockStatus also removes an expired one. On failure each method logs the error
' and returns the exception message prefixed with "!".
Imports Microsoft.Office.Interop
Imports GemBox.Spreadsheet
Imports QuasaNo.PBS
Imports System.Threading
Imports ReportSpace
Imports System.IO
Imports Microsoft.Reporting.WebForms
Imports System.Web.Services

Partial Public Class JalneRio

    ''' <summary>
    ''' Returns "Success" or "!" plus the error message, so callers test the first character.
    ''' </summary>
    Friend Function RepairDatabase(ByVal dbLocation As String, ByVal db As String) As String
        Try
            ' AccessDB is detected once and cached; 0 means it has not been looked up yet.
            If AccessDB = 0 Then AccessDB = accessVersion()
            ' For engine version 12 the database is compacted into a subfolder and then copied
            ' back, while other versions are repaired in place.
            If AccessDB = 12 Then
                If Not Directory.Exists(dbLocation & "/compact") Then Directory.CreateDirectory(dbLocation & "/compact")
                ' Any earlier compacted copy is removed first because the compact target must not
                ' already exist.
                If File.Exists(dbLocation & "/compact/" & db) Then File.Delete(dbLocation & "/compact/" & db)
                DBEngine.CompactDatabase(dbLocation & "\" & db, dbLocation & "\compact\" & db)
                ' Overwrites the live database with the compacted copy, which stays in the compact
                ' folder afterwards.
                File.Copy(dbLocation & "/compact/" & db, dbLocation & "/" & db, True)
            Else
                DBEngine.RepairDatabase(dbLocation & "\" & db)
            End If
            Return "Success"
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns "Success" or "!" plus the error message, like RepairDatabase.
    ''' </summary>
    Friend Function CompactReferenceDatabase(ByVal dbLocation As String, Optional ByVal db As String = "") As String
        Try
            ' An empty name falls back to the reference database file.
            If db = "" Then db = "PbsRef.mdb"
            If AccessDB = 0 Then AccessDB = accessVersion()
            If Not Directory.Exists(dbLocation & "\repair") Then Directory.CreateDirectory(dbLocation & "\repair")
            If File.Exists(dbLocation & "\repair\" & db) Then File.Delete(dbLocation & "\repair\" & db)
            If Not Directory.Exists(dbLocation & "\compact") Then Directory.CreateDirectory(dbLocation & "\compact")
            If File.Exists(dbLocation & "\compact\" & db) Then File.Delete(dbLocation & "\compact\" & db)
            ' All work is done on a copy in the repair folder, so a failed repair or compact
            ' leaves the original untouched until the final copy.
            File.Copy(dbLocation & "\" & db, dbLocation & "\repair\" & db, True)
            ' The extra repair pass runs only when the cached engine version is 2; every version
            ' is then compacted.
            If AccessDB = 2 Then DBEngine.RepairDatabase(dbLocation & "\repair\" & db)
            DBEngine.CompactDatabase(dbLocation & "\repair\" & db, dbLocation & "\compact\" & db)
            File.Copy(dbLocation & "\compact\" & db, dbLocation & "\" & db, True)
            Return "Success"
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Writes a lock file after getLockStatus confirms that the requested access is allowed.
    ''' </summary>
    Friend Function lockDatabase(ByVal DBLocation As String, ByVal lockStatus As String, ByVal lockReason As String, ByVal lockSeconds As Integer) As String
        Try
            ' Paths starting with "./" are resolved against the application base directory and
            ' switched to backslashes, the same way the other lock methods do it.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            Dim mode As String
            ' Any status other than LOCKREAD is checked as a WRITE request.
            If lockStatus = "LOCKREAD" Then mode = "READ" Else mode = "WRITE"
            ' Underscores are stripped because "_" separates the fields in the lock file and
            ' getLockStatus splits on it.
            lockReason = lockReason.Replace("_", "")
            ' The lock on the type serialises the check and the write among threads of this
            ' process, so two requests cannot both pass the check before either writes.
            SyncLock GetType(JalneRio)
            Dim lockAvailable As String = getLockStatus(DBLocation, mode, lockReason)
            ' A refusal from getLockStatus is rethrown, so it is logged and returned through the
            ' Catch below.
            If Mid(lockAvailable, 1, 1) = "!" Then Throw New Exception(lockAvailable)

            ' FileMode.Create truncates any existing file, so a lock that getLockStatus allowed
            ' (expired or with the same reason) is replaced outright.
            Using LockStream As New FileStream(DBLocation & "\Lock.PBS", FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                Dim LockWriter As New StreamWriter(LockStream)
                Dim lockStart As String = Date.Now.ToString("dd/MMM/yyyy HH:mm:ss")
                Dim lockFinish As String = DateAdd(DateInterval.Second, lockSeconds, Now()).ToString("dd/MMM/yyyy HH:mm:ss")
                ' For example, LOCKWRITE with reason "X:JOB" and 60 seconds gives
                ' "LOCKWRITE_X:JOB_start_finish", where finish is 60 seconds after start.
                Dim lockContents As String = lockStatus & "_" & lockReason & "_" & lockStart & "_" & lockFinish
                LockWriter.Write(lockContents)
                LockWriter.Flush()
                LockWriter.Close()
            End Using
            End SyncLock
            Return "Success"
        Catch ex As Exception
            Dim errString As String = "!" & ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return errString
        End Try
    End Function

    ''' <summary>
    ''' Deletes the lock file without checking its owner or expiry, so it clears any lock.
    ''' </summary>
    Friend Function unlockDatabase(ByVal DBLocation As String) As String
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If File.Exists(DBLocation & "\Lock.PBS") Then File.Delete(DBLocation & "\Lock.PBS")
            Return "Success"
        Catch ex As Exception
            Dim errString As String = "!" & ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return errString
        End Try
    End Function

    ''' <summary>
    ''' Returns "Success" when the caller may proceed and "!" plus a description of the holding lock
    ''' otherwise.
    ''' </summary>
    Friend Function getLockStatus(ByVal DBLocation As String, ByVal DBMode As String, Optional ByVal lockReason As String = "") As String
        Dim lockDetails As String = ""
        Dim lockstatus As String = ""
        Dim sessionLockReason As String = ""
        Dim lockReasonstring As String = ""
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If File.Exists(DBLocation & "\Lock.PBS") Then
                Using LockStream As New FileStream(DBLocation & "\Lock.PBS", FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
                    Dim LockReader As New StreamReader(LockStream)
                    lockDetails = LockReader.ReadLine()
                    LockReader.Close()
                    ' An empty file, or one with fewer than four "_" fields, is treated as no
                    ' lock.
                    If Len(lockDetails) > 0 Then
                        If lockDetails.Split(CChar("_")).Length > 3 Then
                            lockstatus = UCase(lockDetails.Split(CChar("_"))(0))
                            sessionLockReason = UCase(lockDetails.Split(CChar("_"))(1))
                            ' When the stored reason contains a colon, only the text after the
                            ' first colon is compared.
                            If sessionLockReason.Split(CChar(":")).Length > 1 Then sessionLockReason = sessionLockReason.Split(CChar(":"))(1)
                            If lockReason > "" Then
                                lockReason = lockReason.Replace("_", "")
                                ' A caller reason without a colon leaves lockReasonstring empty,
                                ' so it can never match a stored reason.
                                If lockReason.Split(CChar(":")).Length > 1 Then lockReasonstring = UCase(lockReason.Split(CChar(":"))(1))
                            End If

                            ' A matching reason lets the same holder pass its own lock, whatever
                            ' the mode.
                            If sessionLockReason > "" And lockReasonstring > "" Then
                                If sessionLockReason = lockReasonstring Then
                                    Return "Success"
                                End If
                            End If

                            ' And binds tighter than Or, so a LOCKREAD file blocks both READ and
                            ' WRITE requests, while a LOCKWRITE file blocks only WRITE requests.
                            If lockstatus = "LOCKREAD" Or lockstatus = "LOCKWRITE" And DBMode = "WRITE" Then
                                Dim serverLock As String = lockDetails.Split(CChar("_"))(1)
                                ' CDate parses with the current culture, so the times must parse
                                ' the way lockDatabase formatted them.
                                Dim startTime As Date = CDate(lockDetails.Split(CChar("_"))(2))
                                Dim finishTime As Date = CDate(lockDetails.Split(CChar("_"))(3))
                                ' DateDiff counts minute boundaries crossed. With a finish of
                                ' 10:05:30 the lock still holds at 10:05:59 (result 0) and counts
                                ' as expired at 10:06:01 (result 1).
                                If DateDiff(DateInterval.Minute, finishTime, Now) > 0 Then
                                    'Trying to write to location where write access is not available
                                    Try
                                        ' A failed delete is ignored and access is still granted.
                                        File.Delete(DBLocation & "\Lock.PBS")
                                    Catch ex As Exception

                                    End Try
                                    Return "Success"
                                Else
                                    ' The Catch below turns this into the "!"-prefixed return
                                    ' value.
                                    Throw New Exception("Server Lock: " & serverLock & vbCrLf & "Lock Start:" & startTime & " Finish:" & finishTime & vbCrLf & "Please wait until process is finished or lock time has exipired (or Click 'Unlock DB') and try again...")
                                End If
                            End If
                        End If
                    End If
                End Using
            End If
            Return "Success"
        Catch ex As Exception
            Dim errstring As String = "!" & ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return errstring
        End Try
    End Function

    ''' <summary>
    ''' Builds rows joined by "~|" with fields joined by "~_", and optionally adds "~%" and one
    ''' page-start value per page.
    ''' </summary>
    Friend Function CreateDXFromRecordset(ByVal rs As Access.Dao.Recordset, ByVal recordCount As Integer, ByVal headerString As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal pageField As String = "") As String
        Try
            ' Sets the culture for the whole thread. This fixes how dates convert to text in the
            ' value concatenation below, and the setting remains after the method returns.
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-AU")
            Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
            Dim itemCount As Integer
            Dim DXString As String
            Dim pageFieldvalues As String = ""
            Dim stpw As New Stopwatch
            If rs.RecordCount > 0 Then      'we must move to last record to get an accurate recordcount and then back to first
                rs.MoveLast()
                rs.MoveFirst()
            End If
            Dim totalRecords As Integer
            totalRecords = rs.RecordCount
            itemCount = totalRecords
            ' maxRecords caps how many rows are emitted, but the header count still reflects all
            ' records unless recordCount is given.
            If maxRecords > 0 And maxRecords < totalRecords Then itemCount = maxRecords

            Dim lc As Integer = rs.Fields.Count
            DXString = ""
            ' The array has lc+1 slots: slot 0 holds the count or row index, and slots 1 to lc
            ' hold the fields.
            Dim arr(lc) As String
            ' Slot 0 holds the header row, and slots 1 to itemCount hold the data rows.
            Dim temparr(itemCount) As String
            Dim headerArr(lc) As String
            Dim j As Integer = 0
            Dim i As Integer
            Dim c As Integer
            stpw.Start()
            If headerString = "" Then
                For Each fld In rs.Fields
                    j += 1
                    arr(j) = fld.Name
                Next
            Else
                headerString = headerString.Replace(" ", "")
                ' A header with more than lc names overruns arr and ends in the "!" return. With
                ' fewer names, the remaining slots join as empty text.
                headerArr = headerString.Split(CChar(","))
                For j = 0 To headerArr.Length - 1
                    arr(j + 1) = headerArr(j)
                Next
            End If
            If recordCount > 0 Then
                ' Str puts a leading space before positive numbers, and Trim removes it.
                arr(0) = Trim(Str(recordCount))
            Else
                arr(0) = Trim(Str(totalRecords))
            End If

            Dim pictureFileFld As Integer = -1
            Dim pictureFileIDFld As Integer = -1
            ' Finds a column named picturefile and then the first column named part, custcode or
            ' suppcode. The file name is built from that column's value.
            For c = 0 To arr.Length - 1
                If LCase(arr(c)) = "picturefile" Then
                    pictureFileFld = c
                    For i = 0 To arr.Length - 1
                        If LCase(arr(i)) = "part" Or LCase(arr(i)) = "custcode" Or LCase(arr(i)) = "suppcode" Then
                            pictureFileIDFld = i
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next

            temparr(0) = String.Join("~_", arr)

            If totalRecords > 0 Then
                c = 0
                ' GetRows returns values indexed as (field, row) and moves the cursor past the
                ' rows it read.
                Dim data As Object = rs.GetRows(itemCount)
                For r = 0 To itemCount - 1
                    i = 0
                    ' Slot 0 of each data row holds its zero-based position.
                    arr(i) = Trim(Str(r))
                    For c = 0 To lc - 1
                        i += 1
                        ' Concatenating with "" turns Null into empty text. Replacing "~" keeps
                        ' values from forming the "~_", "~|" or "~%" separators.
                        arr(i) = (data(c, r) & "").Replace("~", "-")
                        If InStr(CStr(data(c, r) & ""), "~") > 0 Then
                            If InStr(CStr(data(c, r) & ""), "~_") > 0 Then arr(i) = (data(c, r) & "").Replace("~", "-")
                            If InStr(CStr(data(c, r) & ""), "~|)_") > 0 Then arr(i) = (data(c, r) & "").Replace("~", "-")
                            If InStr(CStr(data(c, r) & ""), "~~)_") > 0 Then arr(i) = (data(c, r) & "").Replace("~", "-")
                        End If
                    Next

                    If pictureFileFld > -1 And pictureFileIDFld > -1 Then       'sort out the default picturefile if product has pictures
                        ' A .jpg in the pics folder is preferred over a .png. If neither exists,
                        ' the stored value is kept.
                        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(arr(pictureFileIDFld)) & ".jpg") Then
                            arr(pictureFileFld) = Trim(arr(pictureFileIDFld)) & ".jpg"
                        Else
                            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\pics\" & Trim(arr(pictureFileIDFld)) & ".png") Then
                                arr(pictureFileFld) = Trim(arr(pictureFileIDFld)) & ".png"
                            End If
                        End If
                    End If
                    temparr(r + 1) = String.Join("~_", arr)
                    If InStr(temparr(r + 1), Chr(149)) > 0 Then temparr(r + 1) = temparr(r + 1).Replace(Chr(149), "")        'remove Bullets which wreck JSON
                    If InStr(temparr(r + 1), Chr(151)) > 0 Then temparr(r + 1) = temparr(r + 1).Replace(Chr(151), "")
                    If InStr(temparr(r + 1), Chr(155)) > 0 Then temparr(r + 1) = temparr(r + 1).Replace(Chr(155), "")
                Next
                ' The cursor must be rewound because GetRows has already advanced it.
                If pageField > "" And maxRecords > 0 And rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    Dim n As Integer = 0
                    Dim p As Integer = 0
                    Do While Not rs.EOF
                        ' The value is taken at every maxRecords-th record. With 25 records and
                        ' maxRecords 10 it is read from records 0, 10 and 20, giving three page
                        ' values.
                        If n Mod maxRecords = 0 Then
                            If p > 0 Then pageFieldvalues += "~_"
                            pageFieldvalues &= rs.Fields(pageField).Value
                            p += 1
                        End If
                        n += 1
                        rs.MoveNext()
                    Loop
                End If
            End If
            ' For example, fields Name and Qty with rows A,5 and B,7 give
            ' "2~_Name~_Qty~|0~_A~_5~|1~_B~_7".
            DXString = String.Join("~|", temparr)
            If pageFieldvalues > "" Then DXString = DXString & "~%" & pageFieldvalues
            stpw.Stop()
            Return DXString
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The message is also kept in errorMessage for callers that read it after the call.
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

End Class
