' Page helpers that query Access databases over OLE DB and return the rows as delimited text, log
' user lookups, read files whole or in byte slices, and check a lock file. GetUserCDX works out
' the database path and connection string, fills a DataSet, passes the first row to UserLog, and
' flattens the table into text. getMobileUserCDX calls GetUserCDX against pbsusers.mdb and parses
' that text with CreateDataTableFromDX. It then gets per-user data in-process or by a form POST to
' another server, and builds a JSON-style string from it. Failures come back as text or bytes
' starting with "!" instead of as exceptions, and getMobileUserCDX tests the first character of
' each reply for it.
Imports System.Data.OleDb
Imports System.IO
Imports System.Reflection
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports System.Text
Imports System.Web
Imports System.Net
Imports System.Data.SqlClient

Namespace PeachOnlineServer
Partial Public Class PeachOnlineServer
    Inherits System.Web.UI.Page

#Region "Requests"
    Friend Function GetUserCDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal userCookie As String = "", Optional ByVal userMeth As String = "", Optional userSessionTime As String = "") As String
        Dim ds As New DataSet
        Dim path As String = AppDomain.CurrentDomain.BaseDirectory
        Try
            Dim myCommand As New OleDbCommand
            ' A location starting with "./" is taken relative to the application base directory,
            ' and its forward slashes become backslashes; with base "C:\app\", "./data/x" becomes
            ' "C:\app\data\x".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = path & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "/" Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = path
            End If
            ' Each "^" becomes "&" and each "`" becomes "<" in the location, the file name and the
            ' SQL alike, so text that arrives with those substitutions is restored before use.
            DBLocation = DBLocation.Replace("^", "&")
            DBLocation = DBLocation.Replace("`", "<")

            db = db.Replace("^", "&")
            db = db.Replace("`", "<")

            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")


            ' For the two user databases the passed location is replaced by the lower-cased base
            ' directory with "beta" or "test" removed. If both words occur, the "test" branch wins
            ' and starts again from the base directory, so "beta" stays in the path.
            If LCase(db) = "pbsusers.mdb" Or LCase(db) = "polusers.mdb" Then
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "beta") > 0 Then
                    DBLocation = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("beta", "")
                End If
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "test") > 0 Then
                    DBLocation = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("test", "")
                End If
            End If

            ' A trailing backslash is added so the file name can be appended directly.
            If Not Right(DBLocation, 1) = "\" Then
                DBLocation = DBLocation & "\"
            End If

            Dim F_ConString As String

            ' The JET 4.0 provider is the default, opened in read mode. The ACE 12.0 provider is
            ' used when a DBVersion12.ini file exists in the base directory, and only the file's
            ' existence matters.
            F_ConString = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;Mode = Read;"
            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
                F_ConString = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;Mode = Read;"
            End If
            Dim F_OleDbConnection As New OleDbConnection(F_ConString)

            Dim recid As String = ""
            Dim n As Integer = 0

            Dim SQL As String = strSQL
            Dim F_OleDbDataAdapter As New OleDbDataAdapter(SQL, F_OleDbConnection)

            ' Fill opens and closes the connection itself. The table is named "tbl" but is read
            ' back below as Tables(0).
            F_OleDbDataAdapter.Fill(ds, "tbl")

            ' When the query returns rows, only the first row is logged through UserLog, along
            ' with the cookie, method and session time passed in.
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    recid = UserLog(ds.Tables(0).Rows(0), userCookie, userMeth, userSessionTime)
                End If
            End If


            F_OleDbDataAdapter.Dispose()
            F_OleDbConnection.Dispose()

            ' colArr has one more slot than there are columns, and slot 0 holds the row count on
            ' every line. With columns Id and Name and one row (7, Ann), the result is
            ' "1~_Id~_Name~|1~_7~_Ann". A null field becomes "" through the & "" concatenation,
            ' and with no rows only the header line "0~_Id~_Name" is returned.
            Dim c As Integer = ds.Tables(0).Columns.Count
            Dim r As Integer = ds.Tables(0).Rows.Count

            Dim colArr(c) As String
            Dim rowArr(r) As String
            If n > 0 Then
                colArr(0) = n
            Else
                colArr(0) = r
            End If
            For j As Integer = 0 To c - 1
                colArr(j + 1) = ds.Tables(0).Columns(j).ColumnName
            Next
            rowArr(0) = String.Join("~_", colArr)
            For i As Integer = 0 To r - 1
                For j As Integer = 0 To c - 1
                    colArr(j + 1) = ds.Tables(0).Rows(i)(j) & ""
                Next
                rowArr(i + 1) = String.Join("~_", colArr)
            Next
            Dim listString As String = String.Join("~|", rowArr)
            ds.Clear()
            Return listString
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    Friend Function getMobileUserCDX(ByVal username As String, ByVal pwd As String, Optional userType As String = "") As String
        Dim msgErr As String = "!Error Validating"
        Dim msgInvalid As String = "!Invalid Username and Password"
        ' A user name without "_" or a blank password is rejected before any database access.
        ' userType defaults to MOB and is then upper-cased.
        If InStr(username, "_") = 0 Then Return msgInvalid
        If Trim(pwd) = "" Then Return msgInvalid
        If userType = "" Then userType = "MOB"
        userType = UCase(userType)
        Try
            Dim serverIP As String = "", dbLoc As String = ""
            ' The account prefix before the first "_" is looked up with "_ADMIN" appended, so
            ' "acme_bob" finds "acme_ADMIN". Single quotes are doubled for the SQL literal.
            Dim tempUsername As String = username.Split("_")(0) & "_ADMIN"
            Dim strSQL As String = "Select * from Users where UserName ='" & tempUsername.Replace("'", "''") & "'"
            Dim tblData As DataTable
            Dim ssl As Boolean = False
            Dim pdaBeta As Boolean = False
            Dim result As String = ""
            Dim listUri As String
            Dim postData As String
            Dim aryByte As Byte()
            Dim aryByteText As Byte()
            Dim dtRes As DataTable
            Dim dtList As List(Of String)

            ' "MobileCDX" fills the cookie argument, so it appears in the cookie column of the
            ' UserLog line.
            result = GetUserCDX(strSQL, "./", "pbsusers.mdb", "MobileCDX")
            If Mid(result, 1, 1) = "!" Then
                Return msgErr & ". ErrA: " & result
            End If

            ' A reply that parses to no rows is treated as invalid credentials. Otherwise the
            ' server address, data path, SSL flag and PDABeta flag all come from the first row.
            If result > "" Then


                tblData = New DataTable
                tblData = CreateDataTableFromDX(result)
                If tblData.Rows.Count = 0 Then
                    Return msgInvalid & " [Err0]"
                End If
                serverIP = xTrim(tblData.Rows(0)("ExternalServerIP"))
                dbLoc = xTrim(tblData.Rows(0)("DataPath"))
                ssl = xTrue(tblData.Rows(0)("SSL"))
                pdaBeta = xTrue(tblData.Rows(0)("PDABeta"))

            End If

            Dim apiKey As String = ""
            Dim logoData As String = ""

            listUri = ""
            ' "localhost" means the user data is fetched in-process through QuasaNo.JalneRio. Both
            ' branches of the accessVersion check make the same call.
            If serverIP = "localhost" Then
                Dim ppData As QuasaNo.JalneRio
                If accessVersion() = 12 Then
                    ppData = New QuasaNo.JalneRio
                    result = ppData.getMobileUserPDX(dbLoc, username, pwd, userType)
                Else
                    Dim dbData As New QuasaNo.JalneRio
                    result = dbData.getMobileUserPDX(dbLoc, username, pwd, userType)
                End If
            Else
                ' For any other server the same function is requested by a form POST to that
                ' server's peachonlineserver.aspx, over https when SSL is set. No proxy is used,
                ' and both request and reply are ASCII-encoded. A transport failure returns the
                ' ErrB message.
                listUri = "http://" & serverIP & "/peachonline/peachonlineserver.aspx"
                If ssl Then
                    listUri = "https://" & serverIP & "/peachonline/peachonlineserver.aspx"
                End If
                postData = "f=getMobileUserPDX&dblcn=" & dbLoc & "&u=" & username & "&pwd=" & pwd & "&userType=" & userType
                Try
                    Using client As New WebClient()
                        client.Proxy = Nothing
                        client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                        aryByte = ASCIIEncoding.ASCII.GetBytes(postData)
                        aryByteText = client.UploadData(New Uri(listUri), "POST", aryByte)
                        result = ASCIIEncoding.ASCII.GetString(aryByteText)
                    End Using
                Catch ex As Exception
                    Return msgErr & ". ErrB: " & ex.Message
                End Try

            End If
            ' A reply that is empty or starts with "!" is passed straight back to the caller.
            If Mid(result, 1, 1) = "!" Or result = "" Then
                Return result
            End If

            apiKey = ""
            logoData = ""

            ' "~~" is first replaced by the single-character separator from Chr(149), so that the
            ' split can work on one character. The reply "K~~L~~T" gives apiKey K, logoData L and
            ' table text T. Without "~~", the key and logo stay empty and the whole reply is read
            ' as the table.
            Dim sv As String = Chr(149)
            If InStr(result, "~~") > 0 Then
                result = result.Replace("~~", sv)
                apiKey = result.Split(sv)(0)
                logoData = result.Split(sv)(1)
                result = result.Split(sv)(2)
            End If
            listUri = "http://"
            If ssl Then
                listUri = "https://"
            End If
            dtList = New List(Of String)
            ' The object text is built by hand: the first entry opens the brace, and the final
            ' Join appends the closing one. The serverurl value reuses the scheme chosen from the
            ' SSL flag.
            dtList.Add("{" & fnQ("apikey") & ":" & fnQ(apiKey))
            dtList.Add(fnQ("serverurl") & ":" & fnQ(listUri & serverIP))
            dtList.Add(fnQ("logodate") & ":" & fnQ(logoData))
            dtList.Add(fnQ("pdabeta") & ":" & fnQ(pdaBeta))
            dtRes = New DataTable
            dtRes = CreateDataTableFromDX(result)
            ' MOB gives options as an array of field/value objects taken from the Field and Value
            ' columns. POL serializes each row as a column-name-to-value dictionary, and
            ' MaxJsonLength is raised so large tables still serialize. The "[{" and "}]"
            ' replacement then turns the one-row list [{"a":"1"}] into the object {"a":"1"}. PDA
            ' gets an empty object, and any other type adds no options key.
            If userType = "MOB" Then
                Dim y As New List(Of String)
                For Each t As DataRow In dtRes.Rows
                    y.Add("{" & fnQ("field") & ":" & fnQ(xTrim(t("Field"))) & "," & fnQ("value") & ":" & fnQ(xTrim(t("Value"))) & "}")
                Next
                dtList.Add(fnQ("options") & ":[" & String.Join(",", y) & "]")
            End If
            If userType = "POL" Then
                Dim ser As New JavaScriptSerializer
                ser.MaxJsonLength = 999999999
                Dim packageUsage As String = ""
                dtRes.TableName = "options"
                packageUsage = ser.Serialize((From t As DataRow In dtRes.Rows Select dtRes.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) xTrim(t(col)))))    'List of Dictionary
                dtList.Add(fnQ("options") & ":" & packageUsage.Replace("[{", "{").Replace("}]", "}"))
            End If
            If userType = "PDA" Then
                dtList.Add(fnQ("options") & ": {}")
            End If
            Dim listString As String = String.Join(",", dtList) & "}"
            Return listString
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!getMobileUserCDX: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Appends one comma-separated line to UserLog.txt in the base directory, with fields in this
    ''' order: time, method, cookie, userIP, user name, a fixed mask, customer name, name and
    ''' session time. Commas in the two name fields become spaces so the column count holds.
    ''' FileShare.ReadWrite lets other handles keep the file open. The row must have UserName,
    ''' CustomerName and Name columns, or the error path returns "!".
    ''' </summary>
    Friend Function UserLog(ByVal dr As DataRow, Optional ByVal userCookie As String = "", Optional ByVal meth As String = "", Optional sessionTime As String = "") As String

        Try
            Using fs As New FileStream(AppDomain.CurrentDomain.BaseDirectory & "UserLog.txt", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Using sw As New StreamWriter(fs)
            Dim lst As New List(Of String)
            Dim listString As String
            Dim comma As String
            comma = ","

            lst.Add(Now.ToString("dd/MMM/yyyy HH:mm:ss"))
            lst.Add(meth)
            lst.Add(userCookie)
            lst.Add(userIP)
            lst.Add(Trim(dr("UserName") & ""))
            lst.Add("*****")
            lst.Add(Trim(dr("CustomerName") & "").Replace(comma, " "))
            lst.Add(Trim(dr("Name") & "").Replace(comma, " "))
            lst.Add(sessionTime)

            listString = String.Join(comma, lst)

            sw.WriteLine(listString)
            sw.Flush()
            sw.Close()
            fs.Close()
            End Using
            End Using
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    Friend Function getFileData(ByVal folderName As String, ByVal fileName As String) As String
        Try
            ' Every "./" in the folder is replaced, not only a leading one. A missing file returns
            ' "", which is distinct from the "!" error reply.
            folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)

            If File.Exists(folderName & "/" & fileName) Then
                Dim fileData As String = File.ReadAllText(folderName & "/" & fileName)

                Return fileData
            Else
                Return ""
            End If
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    Public Function GetFileDataOBJ(ByVal s() As Object) As String
        ' Uses the first two array elements as the folder and the file name.
        Return getFileData(s(0), s(1))
    End Function

    ''' <summary>
    ''' Reads up to bufferLen bytes from startPos. For a 100-byte file with startPos 90 and
    ''' bufferLen 20, Read returns 10 and the array is trimmed to 10 bytes. When compressing, the
    ''' array is trimmed before compression so the unused tail is not compressed, and s becomes the
    ''' compressed length. A read of 0 bytes, such as after seeking past the end, returns "!No
    ''' Data".
    ''' </summary>
    Friend Function getbinarydata(ByVal foldername As String, ByVal filename As String, ByVal startPos As Double, ByVal bufferLen As Double, Optional ByVal compressData As Boolean = False) As Byte()
        Try
            foldername = foldername.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            If File.Exists(foldername & "/" & filename) Then
                Dim fs As New FileStream(foldername & "/" & filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim br() As Byte
                Dim s As Double
                Using fs
                    ReDim br((bufferLen - 1))
                    fs.Seek(startPos, SeekOrigin.Begin)
                    s = fs.Read(br, 0, bufferLen)
                    If compressData Then
                        If s < bufferLen Then
                            ReDim Preserve br(s - 1)
                        End If
                        br = CompressByteArrayData(br)
                        s = br.Length
                    End If
                    fs.Close()
                    fs.Dispose()
                End Using
                If s > 0 Then
                    ReDim Preserve br(s - 1)
                    Return br
                Else
                    br = System.Text.ASCIIEncoding.ASCII.GetBytes("!No Data")
                    Return br
                End If
            End If
            Dim brErr() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes("!File not found")
            Return brErr
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)

            Dim brErr() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes("!" & ex.Message)
            Return brErr
        End Try
    End Function


    Friend Function getLockStatus(ByVal DBLocation As String, ByVal DBMode As String, Optional ByVal lockReason As String = "") As String

        Dim message As String = ""
        Dim ReadWrite As String = ""
        Dim Ref1 As String = ""
        Dim Ref2 As String = ""
        Try

            ' Every "./" is replaced by the base directory and then every "/" becomes "\", but
            ' only when the location starts with "./".
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If


            If File.Exists(DBLocation & "\Lock.PBS") Then
                Dim fs As New FileStream(DBLocation & "\Lock.PBS", FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
                Using fs
                    Dim sr As New StreamReader(fs)
                    message = sr.ReadLine
                    sr.Close()
                    If Len(message) > 0 Then
                        ' The first line is split on "_" into mode, holder reference, start time
                        ' and last time, and fewer than four parts means no lock applies. Refs are
                        ' the text after ":". For the line "LOCKWRITE_X:7_..." and the lockReason
                        ' "Y:7", both refs are "7", so the caller already holds the lock and gets
                        ' Success.
                        If message.Split("_").Length > 3 Then
                            ReadWrite = UCase(message.Split("_")(0))
                            Ref2 = UCase(message.Split("_")(1))
                            If Ref2.Split(":").Length > 1 Then Ref2 = Ref2.Split(":")(1)
                            If lockReason > "" Then
                                If lockReason.Split(":").Length > 1 Then Ref1 = UCase(lockReason.Split(":")(1))
                            End If

                            If Ref2 > "" And Ref1 > "" Then
                                'Return Success if ref1 & Ref2 are for Same Lock
                                If Ref2 = Ref1 Then Return "Success"
                            End If


                            ' LOCKREAD blocks every mode, while LOCKWRITE blocks only when DBMode
                            ' is exactly "WRITE", compared with case. DateDiff counts minute
                            ' boundaries crossed since the last time. When that count is above
                            ' zero the lock is treated as stale: it is deleted, a failed delete is
                            ' ignored, and Success is returned. Otherwise the thrown message is
                            ' returned with "!".
                            If ReadWrite = "LOCKREAD" Or (ReadWrite = "LOCKWRITE" And DBMode = "WRITE") Then
                                Dim serverLock As String = message.Split("_")(1)
                                Dim lockStartTime, lockNowTime As Date
                                lockStartTime = CDate(message.Split("_")(2))
                                lockNowTime = CDate(message.Split("_")(3))
                                If DateDiff(DateInterval.Minute, lockNowTime, Now) > 0 Then
                                    Try
                                        File.Delete(DBLocation & "\Lock.PBS")
                                    Catch ex As Exception

                                    End Try
                                    Return "Success"
                                End If
                                Throw New Exception("Server Lock: " & serverLock & vbCrLf & "Lock Start:" & lockStartTime & " Finish:" & lockNowTime & vbCrLf & "Please wait until process is finished or lock time has exipired (or Click 'Unlock DB') and try again...")
                            End If
                        End If
                    End If
                End Using
            End If
            Return "Success"
        Catch ex As Exception
            Dim msg As String = "!" & ex.Message
            LogError("DataAccess : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return msg
        End Try
    End Function

#End Region

End Class
End Namespace
