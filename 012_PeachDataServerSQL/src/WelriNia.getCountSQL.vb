' Turns a SELECT statement into a row-count query, and runs a read-only query against an Access
' database file, returning the rows as delimited text. GetUserCDX works out the database folder
' and restores escaped characters in the query, folder and file name. It then fills a DataSet and
' passes the first row to UserLog before turning the table into text. UserLog appends one
' comma-separated line per call to UserLog.txt in the application base folder. GetUserCDX and
' UserLog both report failures through PBS.LogError and return the message prefixed with "!".
Imports System.Web
Imports System.IO
Imports System.Net.Mime.MediaTypeNames
Imports Microsoft.Reporting.WebForms
Imports System.Data.SqlClient
Imports PeachDataServerSQL.PBS
Imports System.IO.Compression
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Partial Public Class WelriNia
    ''' <summary>
    ''' Only the first "from " (case-insensitive) is used, and the text stops just before "order
    ''' by", or before "pivot" when there is no order by. For example, "select a from t order by a"
    ''' gives pos0=10 and pos2=17, so Mid takes 6 characters and the result is "Select Count (*)
    ''' from t".
    ''' </summary>
    Private Function getCountSQL(ByVal sql As String) As String
        Dim colNames As String
        Dim pos0 As String
        Dim pos2 As String
        Dim returnSQL As String = ""

        If InStr(sql, ",") > 0 And InStr(sql, ".") = 0 And InStr(LCase(sql), "sum") = 0 And InStr(LCase(sql), "count") = 0 And InStr(LCase(sql), " as ") = 0 Then
            pos0 = InStr(LCase(sql), "from ")
            Dim strColNames As String = Mid(sql, 1, pos0)
            Dim Arr As String() = strColNames.Split(","c)
            Dim idx1 As Integer = 0
            Dim lenFirst = Arr.Length
            Dim FirstCols As String = Arr(0)
            For j = 1 To Len(FirstCols)
                If (Mid(FirstCols, j, 1) = " ") Then
                    idx1 = j
                End If
            Next
            Arr(0) = Mid(FirstCols, idx1, Len(FirstCols) - idx1 + 1)
            Dim lastCols As String = Trim(Arr(lenFirst - 1))
            Dim idx2 As Integer = 0
            For j = 1 To Len(lastCols)
                If (Mid(lastCols, j, 1) = " ") Then
                    idx2 = j
                    Exit For
                End If
            Next
            Arr(lenFirst - 1) = Mid(lastCols, 1, idx2)
            colNames = String.Join(",", Arr)
            colNames = colNames.Replace(" ", "")
        End If

        ' A query with no "from " gives pos0 = 0, and Mid throws for a start of 0.
        pos0 = InStr(LCase(sql), "from ")
        pos2 = InStr(LCase(sql), "order by")
        If pos2 = 0 Then pos2 = InStr(LCase(sql), "pivot")

        If pos2 > 0 Then
            returnSQL = "Select Count (*) " & Mid(sql, pos0, pos2 - pos0 - 1)
        Else
            returnSQL = "Select Count (*) " & Mid(sql, pos0, Len(sql) - pos0 + 1)
        End If
        Return returnSQL
    End Function

    Friend Function GetUserCDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim ds As New DataSet
        Dim returnText As String
        Dim currentDirectory As String = System.AppDomain.CurrentDomain.BaseDirectory
        Try

            Dim cmm As New OleDb.OleDbCommand
            Dim idx As Integer
            ' A "./" path is taken relative to the base folder, with slashes turned into
            ' backslashes, so "./data/x" becomes the base folder followed by "data\x".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = currentDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For idx = 1 To Len(DBLocation)
                    If (Mid(DBLocation, idx, 1) = "/") Then Mid$(DBLocation, idx, 1) = "\"
                Next
            End If
            If DBLocation = "" Then DBLocation = currentDirectory
            ' In the incoming text "^" stands for "&" and "`" stands for "<"; they are restored
            ' before use.
            DBLocation = DBLocation.Replace("^", "&")
            DBLocation = DBLocation.Replace("`", "<")
            db = db.Replace("^", "&")
            db = db.Replace("`", "<")
            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")

            ' For the two user databases, any "beta" or "test" in the base folder is removed and
            ' the folder is lowercased. If the folder has both words, the "test" step runs last
            ' and keeps "beta".
            If LCase(db) = "pbsusers.mdb" Or LCase(db) = "polusers.mdb" Then
                If InStr(LCase(System.AppDomain.CurrentDomain.BaseDirectory), "beta") > 0 Then
                    DBLocation = LCase(System.AppDomain.CurrentDomain.BaseDirectory).Replace("beta", "")
                End If
                If InStr(LCase(System.AppDomain.CurrentDomain.BaseDirectory), "test") > 0 Then
                    DBLocation = LCase(System.AppDomain.CurrentDomain.BaseDirectory).Replace("test", "")
                End If
            End If
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"
            Dim cnStr As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = Read;"
            Dim cn As New OleDbConnection(cnStr)

            Dim filt As String = ""
            Dim recStart As Integer = 0
            Dim sql As String = strSQL
            Dim da As New OleDb.OleDbDataAdapter(sql, cn)
            da.Fill(ds, "tbl")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Only the first row is logged, and the result of UserLog does not change the
                    ' returned text.
                    filt = UserLog(ds.Tables(0).Rows(0))
                End If
            End If


            da.Dispose()
            cn.Dispose()

            ' Slot 0 of cols holds the row count in the header. Only slots 1 onward are
            ' overwritten, so every data row also starts with the count. For example, two rows of
            ' Name and Id give "2~_Name~_Id~|2~_a~_1~|2~_b~_2", and null values become empty text.
            Dim ncol As Integer = ds.Tables(0).Columns.Count
            Dim nrow As Integer = ds.Tables(0).Rows.Count
            Dim cols() As String = New String(ncol) {}
            Dim rows() As String = New String(nrow) {}
            If recStart > 0 Then
                cols(0) = recStart
            Else
                cols(0) = nrow
            End If
            For i = 0 To ncol - 1
                cols(i + 1) = ds.Tables(0).Columns(i).ColumnName
            Next i
            rows(0) = String.Join("~_", cols)
            For j = 0 To nrow - 1
                For i = 0 To ncol - 1
                    cols(i + 1) = ds.Tables(0).Rows(j).Item(i) & ""
                Next i
                rows(j + 1) = String.Join("~_", cols)
            Next j
            returnText = String.Join("~|", rows)
            ds.Clear()
            Return returnText
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    Friend Function UserLog(ByVal dr As DataRow) As String
        Try
            Dim del As String = ","
            ' Append mode adds each entry at the end of the file, and FileShare.ReadWrite lets
            ' other handles keep the file open meanwhile.
            Using fs As New FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "UserLog.txt", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Using m_streamWriter As New StreamWriter(fs)

            Dim logMessage As String = ""
            ' If the row lacks Name, UserName or CustomerName, this throws, and the catch returns
            ' "!" with the message.
            logMessage &= dr.Item("Name") & del
            logMessage &= dr.Item("UserName") & del
            logMessage &= "****" & del
            logMessage &= dr.Item("CustomerName") & del
            ' The date is written as dd/MMM/yyyy and the time as 12-hour hh:mm with no AM or PM
            ' marker.
            logMessage &= DateTime.Now.ToString("dd/MMM/yyyy") & del
            logMessage &= DateTime.Now.ToString("hh:mm")
            m_streamWriter.WriteLine(logMessage)
            m_streamWriter.Flush()
            m_streamWriter.Close()
            fs.Close()
            End Using
            End Using
            Return "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
End Class
