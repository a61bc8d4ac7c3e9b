' Runs a caller-supplied query against a user database through OLE DB, records the login of the
' first returned user in UserLog.txt, and returns the rows as delimited text. GetUserCDX resolves
' and decodes the location, picks the Jet or ACE provider, fills a DataSet and serializes it. It
' calls UserLog for the first row only. Both methods report failures as "!" plus the exception
' message instead of throwing.
Option Explicit On
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.SqlClient
Partial Public Class JalneRio
    Inherits System.Web.Services.WebService


    Friend Function GetUserCDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String) As String ' Gets the user info for logging in 
        Dim da As OleDbDataAdapter
        Dim strResult As String
        Dim tables As DataSet = New DataSet
        Dim conn As OleDbConnection
        Dim i, j, n As Integer
        Dim session As Integer
        Dim sql As String
        Dim LocalPath As String = AppDomain.CurrentDomain.BaseDirectory
        Try
            Dim Cmd As OleDbCommand = New OleDbCommand

            ' A "./" prefix is resolved against the application folder, and its slashes are turned
            ' into backslashes one character at a time.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = LocalPath & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For i = 1 To Len(DBLocation) Step 1
                    If Mid(DBLocation, i, 1) = "/" Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = LocalPath
            End If

            DBLocation = DBLocation.Replace("^", "&")
            DBLocation = DBLocation.Replace("`", "<")
            db = db.Replace("^", "&")
            db = db.Replace("`", "<")
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")
            ' For the two user databases, an application path containing "beta" or "test" is
            ' lowercased with that word removed, so those deployments read the user file of the
            ' main deployment. For example, c:\sites\appbeta\ becomes c:\sites\app\. When both
            ' words occur, the test rule runs last and its result is kept.
            If LCase(db) = "pbsusers.mdb" Or LCase(db) = "polusers.mdb" Then
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "beta") > 0 Then
                    DBLocation = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("beta", "")
                End If
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "test") > 0 Then
                    DBLocation = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("test", "")
                End If
            End If


            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            Dim passWord As String
            passWord = "Provider=Microsoft.JET.OLEDB.4.0;data source=" + DBLocation + db + ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            ' If dbVersion12.ini exists, the ACE 12.0 provider replaces Jet 4.0; both connection
            ' strings open the file in read mode.
            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "dbVersion12.ini") Then
                passWord = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" + DBLocation + db + ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            End If

            conn = New OleDbConnection(passWord)
            Dim SessionCookie As String = ""
            Dim pos = session
            sql = strSQL
            da = New OleDbDataAdapter(sql, conn)
            da.Fill(tables, "tbl")
            ' Only the first row is logged, and a failure inside UserLog does not stop the query
            ' result from being returned.
            If tables.Tables.Count > 0 Then
                If tables.Tables(0).Rows.Count > 0 Then
                    SessionCookie = UserLog(tables.Tables(0).Rows(0))
                End If
            End If


            da.Dispose()
            conn.Dispose()



            Dim col, row As Integer
            col = tables.Tables(0).Columns.Count
            row = tables.Tables(0).Rows.Count
            ' st1 has col+1 slots: slot 0 carries the row count on every line, followed by one
            ' slot per column. Example: columns Name and UserName with one row give
            ' "1~_Name~_UserName~|1~_a~_b". CreateDataSetFromDX skips slot 0, so it reads this
            ' format back.
            Dim st1(col), st2(row) As String
            If pos > 0 Then
                st1(0) = pos
            Else
                st1(0) = row
            End If

            For j = 0 To col - 1
                st1(j + 1) = tables.Tables(0).Columns(j).ColumnName
            Next
            st2(0) = Join(st1, "~_")

            For n = 0 To row - 1
                For j = 0 To col - 1
                    st1(j + 1) = tables.Tables(0).Rows(n)(j) & ""
                Next
                st2(n + 1) = Join(st1, "~_")
            Next
            strResult = Join(st2, "~|")
            tables.Clear()
            GetUserCDX = strResult
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            GetUserCDX = "!" & ex.Message
        End Try
    End Function
    '********************************************************************************
    '* Name:                UserLog
    '* Inputs:              System.Data.DataRow
    '* Returns:             string
    '* Description:         Logs user login details to file in AppDomain.CurrentDomain.BaseDirectory 
    '********************************************************************************/
    Friend Function UserLog(dr As DataRow) As String
        Dim Result As String
        Try
            Dim delim As String = ","
            ' Append mode with ReadWrite sharing lets concurrent logins write to the same file.
            ' Each login is one comma-separated line: name, user name, a masked field, customer
            ' name, date, and time on a 12-hour clock.
            Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "UserLog.txt", FileMode.Append, IO.FileAccess.Write, FileShare.ReadWrite)
            Using w As StreamWriter = New StreamWriter(fs)
            Dim str As String = ""
            str = str & dr.Item("Name") & delim
            str = str & dr.Item("UserName") & delim
            str = str & "****" & delim
            str = str & dr.Item("CustomerName") & delim
            str = str & Now.ToString("dd/MMM/yyyy") & delim
            str = str & Now.ToString("hh:mm")
            w.WriteLine(str)
            w.Flush()
            w.Close()
            fs.Close()
            End Using
            End Using

            ' Any failure, including a missing Name, UserName or CustomerName column, is logged
            ' and returned as "!" text rather than thrown.
            Result = "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & Reflection.MethodInfo.GetCurrentMethod().Name, ex.Message)
            Result = "!" & ex.Message
        End Try
        Return Result
    End Function

End Class
