' Members of module PBS that only 012's copy (012_PeachDataServerSQL/src/PBS.vb) held: the SQL edition's log,
' its developer flag and the fnDlm form that takes nullIfBlank. The rest of PBS is built from this part's PBS.vb.
Partial Module PBS
    Public errorSQLMessage As String = ""
    ' Developer Flag

    Public debugOnly As Boolean = True

    ''' <summary>
    ''' Each call appends one line to _POLSQL.log in the application's base folder, with the row
    ''' count and duration each right-aligned to five characters in front of the SQL text.
    ''' </summary>
    Friend Function LogSQL(ByVal strSQLCommand As String, ByVal rowsAffected As Long, ByVal swDuration As Integer) As Object
        'SQL Log method
        Dim retries As Integer = 0
RetrySQLLog:
        retries = retries + 1
        ' After 20 failed attempts the entry is dropped, and True is still returned.
        If retries > 20 Then Return True
        Try
            ' Any failure to open or write, such as another writer holding the file, jumps back to
            ' try again.
            Using logFile As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "_POLSQL.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                Dim logSW As New System.IO.StreamWriter(logFile)

                ' For example, 42 rows gives "   42". Values longer than five digits get no
                ' padding and are not cut.
                Dim sRA As String = Space(Math.Max(0, 5 - Len(Trim(Str(rowsAffected))))) & Trim(Str(rowsAffected))
                Dim sDR As String = Space(Math.Max(0, 5 - Len(Trim(Str(swDuration))))) & Trim(Str(swDuration))
                logSW.WriteLine("/*" & sRA & " ra" & sDR & " ms */  " & strSQLCommand)
                logSW.Flush()
                logSW.Close()
                Return True
            End Using
        Catch ex As Exception
            GoTo RetrySQLLog
        End Try
        Return True
    End Function
    Friend Function DeleteLOGSQL() As Object
        'Remove previous session's SQL Log 
        Try
            ' If one delete throws, the deletes after it are skipped.
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "_POLSQL.log") Then System.IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "_POLSQL.log")
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "POLError.log") Then System.IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "POLError.log")
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "PBSPerf.log") Then System.IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "PBSPerf.log")
        Catch ex As Exception
        End Try
        Return True
    End Function
    Public Function fnDlm(ByVal v As String, Optional nullIfBlank As Boolean = False) As String
        ' A blank value becomes an unquoted NULL only when nullIfBlank is set.
        If nullIfBlank And (v = "") Then
            Return "NULL"
        Else
            v = v.Replace("'", "''")
            ' Trim runs after the closing quote is added, so leading spaces are dropped but
            ' trailing ones stay: " ab " becomes 'ab '.
            Return "'" & Trim(v & "'")
        End If
    End Function
End Module
