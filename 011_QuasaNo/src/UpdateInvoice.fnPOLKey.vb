' Converts tables to and from a flat text format and checks a folder's lock file before database
' work. In the text format, fields are joined by "~_" and rows by "~|". The header row carries a
' leading count followed by the column names, and each data row starts with its 1-based row
' number. The writer emits this format, and both readers take it apart by swapping the markers for
' single characters and splitting on them. Failures are logged and reported through a string or
' table name that starts with "!", rather than being thrown to the caller.
Imports System.IO
Imports System.Threading
Imports System.Globalization

Partial Class UpdateInvoice

    ''' <summary>
    ''' Builds a checksum from the first 300 characters: each character code is multiplied by the
    ''' square of its 1-based position and the products are summed. The sum is then folded into the
    ''' range 90000000 to 99999999. For "ab", 97*1 + 98*4 = 489, which gives 90000489.
    ''' </summary>
    Private Function fnPOLKey(ByVal strParam As String) As String
        Dim d1 As Double = Nothing
        Dim v_len = Len(strParam)
        Dim i As Integer
        For i = 1 To v_len
            If i <= 300 Then d1 = d1 + (Asc(Mid(strParam, i, 1)) * (i * i))
        Next
        d1 = d1 Mod 10000000 + 90000000

        ' A string that already contains "&key" in any letter case is returned unchanged, so
        ' calling the function twice never appends a second key.
        If InStr(LCase(strParam), "&key", CompareMethod.Binary) > 0 Then Return strParam
        Dim d2 = Now.ToFileTime
        Dim ft = CStr(d2)
        ' The first digit of the current file time is overwritten with "O", and the result follows
        ' the checksum digits directly after "&key=".
        Mid(ft, 1, 1) = "O"
        Return strParam & "&key=" & Trim(Str(d1)) & ft
    End Function


    Friend Function getLockStatus(DBLocation As String, DBMode As String, Optional lockReason As String = "") As String
        Dim lockStatusText As String = ""
        Dim lockAction As String = ""
        Dim lockSheet As String = ""
        Dim back As String
        Dim lockCallerID As String = ""
        Dim lockBegin As Date
        Dim lockComplete As Date
        Dim reason As String = ""
        Try
            ' Relative paths starting with "./" are resolved against the application's base folder
            ' and converted to backslash separators, so the lock file path below can be built with
            ' "\".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If File.Exists(DBLocation & "\Lock.PBS") Then
                Using fs = New FileStream(DBLocation & "\Lock.PBS", FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
                    Dim sr As New StreamReader(fs)
                    ' Only the first line is read. It must hold at least four underscore-separated
                    ' fields: action, caller or source, start time, and finish time.
                    lockStatusText = sr.ReadLine
                    sr.Close()
                    If Len(lockStatusText) > 0 Then
                        If lockStatusText.Split("_").Length > 3 Then
                            lockAction = UCase(lockStatusText.Split("_")(0))
                            lockSheet = UCase(lockStatusText.Split("_")(1))  ' text from reason string (pos 1)
                            ' When the second field contains a colon, only the text after the
                            ' first colon is kept as the sheet name.
                            If lockSheet.Split(":").Length > 1 Then lockSheet = lockSheet.Split(":")(1)  ' pos 1 - from source contains sheet name
                            If lockReason > "" Then
                                If lockReason.Split(":").Length > 1 Then reason = UCase(lockReason.Split(":")(1))  ' source reason text (used for invoice unlock check)
                            End If
                            ' When the caller's reason, taken after its colon and uppercased,
                            ' matches the locked sheet, the lock belongs to that same item and
                            ' access is allowed. For example, a lock field of "SRC:INV7" and a
                            ' reason of "x:inv7" both reduce to "INV7".
                            If lockSheet > "" And reason > "" Then   ' check invoice no. (if reason empty only check lock sheet -> reason)
                                If lockSheet = reason Then
                                    Return "Success"
                                End If
                            End If
                            ' A LOCKREAD lock blocks every mode, while a LOCKWRITE lock only
                            ' blocks callers asking for "WRITE". Any other action falls through to
                            ' "Success".
                            If lockAction = "LOCKREAD" Or (lockAction = "LOCKWRITE" And DBMode = "WRITE") Then
                                lockCallerID = lockStatusText.Split("_")(1)
                                ' The start and finish fields are turned into dates by implicit
                                ' conversion, so they must be in a form the current culture can
                                ' parse. Otherwise the Catch returns "!" with the conversion
                                ' message.
                                lockBegin = lockStatusText.Split("_")(2)
                                lockComplete = lockStatusText.Split("_")(3)
                                ' DateDiff in minutes counts minute boundaries crossed, so the
                                ' lock counts as expired once the clock has moved into a later
                                ' minute than the finish time.
                                If DateDiff(DateInterval.Minute, lockComplete, Now) > 0 Then
                                    ' lock has expired - delete and return success code
                                    Try
                                        File.Delete(DBLocation & "\Lock.PBS") ' tidy up possible orphaned lock
                                    Catch ex As Exception
                                    End Try
                                    Return "Success"
                                Else
                                    ' This exception is caught by the outer Catch below, so the
                                    ' caller receives "!" followed by this text rather than an
                                    ' exception.
                                    Throw New Exception("Server Lock: " & lockCallerID & vbCrLf & "Lock Start:" & lockBegin & " Finish:" & lockComplete & vbCrLf &
                                "Please wait until process is finished or lock time has exipired (or Click 'Unlock DB') and try again...")
                                End If
                            End If
                        End If
                    End If
                End Using
            End If
            Return "Success"
        Catch ex As Exception
            back = "!" & ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)   ' Error Logging
            Return back
        End Try
    End Function

    Friend Function CreateDXFromDataTable(dt As DataTable, Optional rowDataCount As Double = 0) As String
        Try
            Dim i As Integer
            Dim j As Integer
            Dim x() As String
            Dim z() As String
            Dim cc As Integer = 0
            Dim rc As Integer = 0
            Dim mrc As Integer = dt.Rows.Count
            Dim mcc As Integer = dt.Columns.Count
            ' The ReDim bounds are inclusive, so z has one slot for the header plus one per row,
            ' and x has one slot for the leading field plus one per column.
            ReDim z(dt.Rows.Count)
            ReDim x(dt.Columns.Count)
            If rowDataCount = 0 Then
                ' The header's leading field is the row count unless a non-zero rowDataCount is
                ' supplied. For example, columns A and B with one row (1, "x") produce
                ' "1~_A~_B~|1~_1~_x".
                x(0) = Trim(Str(dt.Rows.Count))
            Else
                x(0) = rowDataCount
            End If
            For j = 0 To mcc - 1 '-- get column headers
                x(j + 1) = dt.Columns(j).ColumnName
            Next
            z(cc) = String.Join("~_", x)
            For i = 0 To mrc - 1 '-- get row values
                x(0) = Trim(Str(cc + 1))
                For j = 0 To mcc - 1
                    ' Appending "" turns DBNull into an empty string. Values must not contain "~_"
                    ' or "~|", because the readers would split on them.
                    x(j + 1) = dt.Rows(cc).Item(j) & ""
                Next
                z(cc + 1) = String.Join("~_", x)
                cc = cc + 1
            Next
            Dim back = String.Join("~|", z)
            Return back
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)   ' Error Logging
            PBS.errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    Friend Function CreateDataTableFromDX(dx As String) As DataTable
        Dim i As Integer
        Dim rec() As String
        Dim col() As String
        Dim rowData() As String
        Dim tdt As New DataTable("dt")
        Dim sep1 As String = Chr(149)
        Dim sep2 As String = Chr(151)
        Dim sep3 As String = Chr(155)
        dx = dx.Replace("~~", sep1)
        dx = dx.Replace("~_", sep2)
        dx = dx.Replace("~|", sep3)
        ' After the markers become single characters, every part after the first is a data row and
        ' the first part is the header. An empty input yields a table with no columns and no rows.
        rowData = dx.Split(sep3)
        col = rowData(0).Split(sep2)
        Dim colcnt As Integer = 0
        ' Header fields with empty names are skipped, and all other columns are typed as String.
        ' This loop runs outside the Try, so a duplicate column name throws to the caller.
        For i = 1 To col.Length - 1 '-- first column is row number
            If col(i) > "" Then
                tdt.Columns.Add(col(i), Type.GetType("System.String"))
                colcnt += 1
            End If
        Next
        Try
            For j = 1 To rowData.Length - 1
                rec = rowData(j).Split(sep2)
                Dim nr As DataRow = tdt.NewRow
                For i = 1 To col.Length - 1 '-- first column is row number
                    ' A row with fewer fields than the header, including a trailing empty row,
                    ' throws here. The Catch then returns the partly filled table with its name
                    ' set to "!" plus the first 100 characters of the error.
                    If col(i) > "" Then nr.Item(col(i)) = Trim(rec(i) & "") '-- in reality should check what format: column format should make this irrelevant
                Next
                tdt.Rows.Add(nr)
            Next
            Return tdt
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)   ' Error Logging
            PBS.errorMessage = ex.Message
            tdt.TableName = "!" & Mid(PBS.errorMessage, 1, 100)
            Return tdt
        End Try
    End Function
    Friend Function CreateTypedDataTableFromDX(dx As String) As DataTable
        ' The thread culture is switched to en-AU before any date is parsed, and it stays that way
        ' on the thread after this function returns.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Dim i As Integer
        Dim rec() As String
        Dim col() As String
        Dim hdr() As String
        Dim rowData() As String
        Dim tdt As New DataTable("dt")
        Try
            Dim tv As Double = 0
            Dim sep1 As String = Chr(149)
            Dim sep2 As String = Chr(151)
            Dim sep3 As String = Chr(155)
            dx = dx.Replace("~~", sep1)
            dx = dx.Replace("~_", sep2)
            dx = dx.Replace("~|", sep3)
            rowData = dx.Split(sep3)
            hdr = rowData(0).Split(sep2)
            ' The second row holds a type code per column: 1 Boolean, 2 to 7 Double, 8 DateTime,
            ' anything else String.
            col = rowData(1).Split(sep2)
            If hdr.Length > 0 Then
                ' The header's leading field is kept and becomes the table name on success, so
                ' callers can read the count back from TableName.
                tv = PBS.fnVal(hdr(0))
            End If
            For i = 1 To hdr.Length - 1 '-- first column is empty
                ' Val reads only the leading number of the type code, so "3x" is treated as 3 and
                ' a non-numeric code falls through to String.
                If Val(col(i)) = 1 Then
                    tdt.Columns.Add(hdr(i), Type.GetType("System.Boolean"))
                Else
                    If Val(col(i)) = 2 Or Val(col(i)) = 3 Or Val(col(i)) = 4 Or Val(col(i)) = 5 Or Val(col(i)) = 6 Or Val(col(i)) = 7 Then '--added pkag also
                        tdt.Columns.Add(hdr(i), Type.GetType("System.Double"))
                    Else
                        If Val(col(i)) = 8 Then
                            tdt.Columns.Add(hdr(i), Type.GetType("System.DateTime"))
                        Else
                            tdt.Columns.Add(hdr(i), Type.GetType("System.String"))
                        End If
                    End If
                End If
            Next
            For j = 2 To rowData.Length - 1
                rec = rowData(j).Split(sep2)
                Dim nr As DataRow = tdt.NewRow
                ' Cells are placed by position (i - 1), not by name. Rows with fewer fields than
                ' the header leave the remaining cells as DBNull.
                For i = 1 To rec.Length - 1 '-- first column is row number
                    If Val(col(i)) = 1 Then
                        nr(i - 1) = PBS.fnTrue(rec(i))
                    Else
                        If Val(col(i)) = 2 Or Val(col(i)) = 3 Or Val(col(i)) = 4 Or Val(col(i)) = 5 Or Val(col(i)) = 6 Or Val(col(i)) = 7 Then
                            ' Empty numeric cells and text that is not a valid date are left
                            ' unset, which leaves them as DBNull rather than zero or a default
                            ' date.
                            If Trim(rec(i)) = "" Then
                            Else
                                nr(i - 1) = Val(rec(i))
                            End If
                        Else
                            If Val(col(i)) = 8 Then
                                If IsDate(rec(i)) Then
                                    nr(i - 1) = Convert.ToDateTime(rec(i))
                                End If
                            Else
                                nr(i - 1) = Trim(rec(i))
                            End If
                        End If
                    End If
                Next
                tdt.Rows.Add(nr)
            Next
            ' Any exception in the header, type row or data rows, such as a type row shorter than
            ' the header, ends at the Catch. There the table name becomes "!" plus the error text
            ' instead of the header value.
            tdt.TableName = Trim(Str(tv))
            Return tdt
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)   ' Error Logging
            PBS.errorMessage = ex.Message
            tdt.TableName = "!" & Mid(PBS.errorMessage, 1, 100)
            Return tdt
        End Try
    End Function

End Class
