' Signs users in and checks their access against several stores. Getv12User reads the shared user
' database beside the application over OLE DB; verifyUser and verifyUserSQL check the per-company
' userlist table in Access through DAO or in SQL, picked by isSQLConnection, and verifyv12User
' first recovers missing Access database files. For "_admin" names, isv12AdminPassword checks the
' password against the shared list through Getv12User, and on success the company userlist row is
' created or synced before the normal check. POL and mobile checks follow the same pattern;
' passing checks return getToken(), and each failure is a string starting with "!".
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports System.IO
Imports System.Math


Partial Public Class WelriNia

#Region "Security"
    '=================================================================================================
    '18/01/2017 SYS-65 Change verifyUser to check the Admin password against the user file every time
    '28/03/14   == 2.8.11.1 == Initial Revision
    '           When Logging in as admin user, verify the username and password matches the userlist file

    Friend Function Getv12User(ByVal username As String, ByVal password As String, _
                               ByVal internalServer As Boolean, ByVal ssl As Boolean, _
                               Optional ByVal standbyServer As Boolean = False) As String

        ' The result is rows joined by "~|", with each row's values joined by "~_": the first row
        ' is the row count followed by the column names, then one row per record with the count
        ' repeated in front.
        Dim c As Integer
        Dim URL As String = ""
        Dim DBLocation As String = "./"
        Dim db As String = "pbsusers.mdb"
        Dim sql As String = ""
        ' The lookup targets the company's admin record: "acme_jane" becomes "acme_ADMIN". A
        ' username with no "_" makes the index 1 lookup below raise, so the call returns a "!"
        ' message.
        Dim userName1 As String = username.Split("_")(0) + "_ADMIN"
        Dim server As String = ""
        Dim datapath As String = ""

        Dim ds As New DataSet
        Dim dt As DataTable
        Dim r As Integer

        Dim newDataSet As String
        Dim serverpath As String = System.AppDomain.CurrentDomain.BaseDirectory
        Try
            Dim myCommand As New System.Data.OleDb.OleDbCommand
            Dim l As Integer

            ' DBLocation starts as "./", so it resolves to the application folder with forward
            ' slashes turned into backslashes.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = serverpath & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For l = 1 To Len(DBLocation)
                    If Mid(DBLocation, l, 1) = "/" Then
                        Mid(DBLocation, l, 1) = "\"
                    End If
                Next l
            End If
            If DBLocation = "" Then
                DBLocation = serverpath
            End If
            ' An install running from a path containing v12beta or v12test reads the user database
            ' from the matching v12 folder, so those installs share one user list; for example
            ' "c:\apps\v12beta\" becomes "c:\apps\v12\". The replaced path is lowercased.
            If LCase(db) = "v12users.mdb" Or LCase(db) = "pbsusers.mdb" Then
                If InStr(LCase(System.AppDomain.CurrentDomain.BaseDirectory), "v12beta") > 0 Then
                    DBLocation = LCase(System.AppDomain.CurrentDomain.BaseDirectory).Replace("v12beta", "v12")
                End If
                If InStr(LCase(System.AppDomain.CurrentDomain.BaseDirectory), "v12test") > 0 Then
                    DBLocation = LCase(System.AppDomain.CurrentDomain.BaseDirectory).Replace("v12test", "v12")
                End If
            End If
            ' db is appended directly to DBLocation, so the trailing backslash is needed.
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation & "\"
            End If

            Dim connection As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=" & "<db-password>" & ";Mode = Read;"

            Dim objConn As New System.Data.OleDb.OleDbConnection(connection)
            Dim datacount As Integer = 0

            ' Only a username whose part after the first "_" is "admin", in any case, has its
            ' password checked; for other users the query checks just that the company admin
            ' record exists.
            If LCase(username).Split("_")(1) = "admin" Then
                sql = "Select * from Users where Username = '" + Replace(userName1, "'", "''") + "' and password = '" + Replace(password, "'", "''") + "'"
            Else
                sql = "Select * from Users where Username = '" + Replace(userName1, "'", "''") + "'"
            End If
            Dim da As New System.Data.OleDb.OleDbDataAdapter(sql, objConn)
            da.Fill(ds, "tbl")
            da.Dispose()
            objConn.Dispose()

            Dim colCount As Integer
            colCount = ds.Tables(0).Columns.Count
            Dim rowCount As Integer
            Dim colvalue As String
            rowCount = ds.Tables(0).Rows.Count
            ' No matching record becomes the "Invalid Username and Password" message through the
            ' Catch.
            If rowCount = 0 Then Throw New System.Exception("Invalid Username and Password")

            Dim arr(colCount) As String
            Dim arr1(rowCount) As String
            Dim c1 As Integer
            Dim r1 As Integer
            Dim DontAllowBeta As Boolean = False
            Dim DontAllowDev As Boolean = False
            Dim betaPath As String
            Dim devPath As String
            Dim betaColumn As Integer
            Dim devColumn As Integer
            ' The beta and dev folders are looked for under the parent of DBLocation; when one is
            ' missing, that column is reported as false for every row.
            betaPath = System.IO.Directory.GetParent(DBLocation).FullName & "\beta"
            devPath = System.IO.Directory.GetParent(DBLocation).FullName & "\dev"
            If System.IO.Directory.Exists(betaPath) = False Then DontAllowBeta = True
            If System.IO.Directory.Exists(devPath) = False Then DontAllowDev = True

            ' Both columns must exist in Users; if either is absent this line raises and the call
            ' returns "!".
            betaColumn = ds.Tables(0).Columns.Item("Beta").Ordinal
            devColumn = ds.Tables(0).Columns.Item("Dev").Ordinal

            ' datacount is 0 here, so arr(0) is the row count. arr has one slot more than the
            ' columns and is reused for each row, so arr(0) keeps that count: columns A, B, C with
            ' one record give "1~_A~_B~_C~|1~_x~_y~_z".
            If datacount > 0 Then
                arr(0) = datacount
            Else
                arr(0) = rowCount
            End If
            For c = 0 To colCount - 1
                arr(c + 1) = ds.Tables(0).Columns(c).ColumnName
            Next c
            arr1(0) = String.Join("~_", arr)

            For r = 0 To rowCount - 1
                For c1 = 0 To colCount - 1
                    arr(c1 + 1) = ds.Tables(0).Rows(r).Item(c1) & ""
                    If DontAllowBeta = True Then
                        If c1 = betaColumn Then arr(c1 + 1) = "false"
                    End If
                    If DontAllowDev = True Then
                        If c1 = devColumn Then arr(c1 + 1) = "False"
                    End If
                    ' The stored password is replaced with asterisks so it does not appear in the
                    ' result.
                    If LCase(ds.Tables(0).Columns(c1).ColumnName) = "password" Then arr(c1 + 1) = "******"
                Next c1
                arr1(r + 1) = String.Join("~_", arr)
            Next r
            ' These first-row columns must exist; a missing one raises and the whole call returns
            ' "!".
            If fnTrue(internalServer) Then
                server = ds.Tables(0).Rows(0)("InternalServerIP")
            Else
                server = ds.Tables(0).Rows(0)("ExternalServerIP")
            End If
            If standbyServer Then
                If fnTrue(internalServer) Then
                    server = ds.Tables(0).Rows(0)("StandbyInternalServerIP")
                Else
                    server = ds.Tables(0).Rows(0)("StandbyExternalServerIP")
                End If
            End If
            datapath = ds.Tables(0).Rows(0)("DataPath")
            If fnTrue(ssl) Then
                URL = "https://" & server & "/peachonline/peachonlineserver.aspx"
            Else
                URL = "http://" & server & "/peachonline/peachonlineserver.aspx"
            End If
            newDataSet = String.Join("~|", arr1)
            ds.Clear()
            Return newDataSet
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' For an Access location, pbs.mdb and pbo.mdb must both be present; if either is missing,
    ''' recoverDatabases runs and the caller is told to sign in again without a token, even after a
    ''' successful recovery. Otherwise verifyUser runs with admin syncing enabled.
    ''' </summary>
    Friend Function verifyv12User(ByVal dbLocation As String, ByVal db As String, ByVal user As String, ByVal pwd As String) As String
        If isSQLConnection(dbLocation, "") = False And ((File.Exists(dbLocation & "\pbs.mdb") = False) Or File.Exists(dbLocation & "\pbo.mdb") = False) Then
            Dim ret As String = recoverDatabases(dbLocation)
            If Mid(ret, 1, 1) = "!" Then
                Return ret
            End If
            Return "!Database recovered from incompleted optimise. Please sign in again and advise Northwind Support."
        End If
        Return verifyUser(dbLocation, db, user, pwd, True)
    End Function

    ''' <summary>
    ''' SQL locations go to verifyUserSQL; others are checked in the Access userlist table through
    ''' DAO.
    ''' </summary>
    Friend Function verifyUser(ByVal dbLocation As String, ByVal db As String, ByVal user As String, ByVal pwd As String, _
                               Optional ByVal changeAdminUser As Boolean = False) As String
        If isSQLConnection(dbLocation, "") Then
            Return verifyUserSQL(dbLocation, db, user, pwd, changeAdminUser)
        End If
        Dim database As Microsoft.Office.Interop.Access.Dao.Database
        Dim RecordSet As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim returnval As String = ""
        Try
            database = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)
            ' AndAlso keeps isv12AdminPassword, which queries the shared user database, from
            ' running unless changeAdminUser is set and the name contains "_admin". When it
            ' passes, the company password row is created or set to pwd, so the check below
            ' succeeds and the company admin password follows the shared list.
            If (changeAdminUser And InStr(LCase(user), "_admin") > 0) AndAlso isv12AdminPassword(user, pwd) Then
                RecordSet = database.OpenRecordset("Select * from userlist where username ='" & Replace(user, "'", "''") & "' and field = 'password' ")
                If RecordSet.RecordCount = 0 Then
                    AddNewRec(RecordSet)
                    RecordSet.Fields("username").Value = user
                    RecordSet.Fields("field").Value = "password"
                    RecordSet.Fields("value").Value = pwd
                    UpdateRec(RecordSet)
                Else
                    RecordSet.MoveFirst()
                    ' The row is rewritten only when the trimmed stored value differs from pwd.
                    If Trim(RecordSet.Fields("value").Value & "") <> pwd Then
                        EditRec(RecordSet)
                        RecordSet.Fields("value").Value = pwd
                        UpdateRec(RecordSet)
                    End If
                End If

                RecordSet.Close()
            End If
            ' A user passes only when a userlist row for that name has field 'password' and value
            ' pwd.
            RecordSet = database.OpenRecordset("Select * from userlist where username ='" & Replace(user, "'", "''") & "' and field = 'password' and value ='" & Replace(pwd, "'", "''") & "'")
            If RecordSet.RecordCount > 0 Then
                returnval = getToken()
            Else  'Probably an attack
                returnval = "!Invalid Username and password ..."
            End If
            RecordSet.Close()
            database.Close()
            Return returnval
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(database)
            Return "!verifyUser: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Same flow as verifyUser against SQL: the admin sync inserts when no password row exists and
    ''' updates when the stored value differs, then the same final match decides the token.
    ''' </summary>
    Friend Function verifyUserSQL(ByVal dbLocation As String, ByVal db As String, ByVal user As String, ByVal pwd As String, _
                                  Optional ByVal changeAdminUser As Boolean = False) As String
        Dim returnval As String = ""
        Try
            sqldb.open(dbLocation, "")
            Dim ds As DataSet
            If (changeAdminUser And InStr(LCase(user), "_admin") > 0) AndAlso isv12AdminPassword(user, pwd) Then
                ds = sqldb.getData("Select * from userlist where username ='" & Replace(user, "'", "''") & "' and field = 'password' ", "")
                ' A "!" DataSetName from getData is raised so it ends in the Catch.
                If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
                If ds.Tables(0).Rows.Count = 0 Then
                    sqldb.UpdateData("insert into userlist (username, field,value) Values ( '" & Replace(user, "'", "''") & "','password','" & Replace(pwd, "'", "''") & "')")
                Else
                    If Trim(ds.Tables(0).Rows(0).Item("value") & "") <> pwd Then
                        sqldb.UpdateData("Update userlist set username='" & Replace(user, "'", "''") & "', field = 'password',value = '" & Replace(pwd, "'", "''") & "' where username ='" & Replace(user, "'", "''") & "' and field = 'password'")
                    End If
                End If
            End If
            ds = sqldb.getData("Select * from userlist where username ='" & Replace(user, "'", "''") & "' and field = 'password' and value ='" & Replace(pwd, "'", "''") & "'", "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
            If ds.Tables(0).Rows.Count > 0 Then
                returnval = getToken()
            Else  'Probably an attack
                returnval = "!Invalid Username and password ..."
            End If
            sqldb.close()
            Return returnval
        Catch ex As Exception
            If sqldb.isOpen Then sqldb.close()
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!verifyUser: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' True only for names whose second "_" part is "admin" and whose password matches the shared
    ''' admin record; "acme_admin" is checked as "acme_ADMIN" with pwd, and any "!" from Getv12User
    ''' counts as false.
    ''' </summary>
    Private Function isv12AdminPassword(ByVal user As String, ByVal pwd As String) As Boolean
        Dim parts As String() = LCase(user).Split("_"c)
        If parts.Length < 2 OrElse parts(1) <> "admin" Then Return False
        Return Mid(Getv12User(user, pwd, False, False), 1, 1) <> "!"
    End Function
#End Region

#Region "POL"
    '=================================================================================================
    '23/01/15   2.9.8.5 - Initial Revision
    Friend Function GetPOLUser(ByVal username As String, ByVal pwd As String, ByVal dbLocation As String) As String
        ' The lock check runs first and its "!" result is returned as is; otherwise the matching
        ' POLUsers rows come back as a DX string from GetPDX.
        Dim retval As String = getLockStatus(dbLocation, "READ", "")
        If Mid(retval, 1, 1) = "!" Then Return retval
        Try
            Dim sql As String = "Select * from POLUsers where UserName ='" & Replace(username, "'", "''") & "' and Password ='" & Replace(pwd, "'", "''") & "'"
            Dim dxString As String = GetPDX(sql, dbLocation, "pbs.mdb")
            Return dxString
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!GetPOLUser: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' POLUsers is checked locally first. Only when no local row matches are the credentials posted
    ''' to the POL web server, and a non-empty reply holding at least one row also earns a token. A
    ''' "!" reply is returned unchanged; any other case returns an empty string.
    ''' </summary>
    Friend Function VerifyPOLUser(ByVal username As String, ByVal pwd As String, ByVal dbLocation As String, ByVal POLWebServer As String) As String
        Dim rtnval As String = getLockStatus(dbLocation, "READ", "")
        If Mid(rtnval, 1, 1) = "!" Then Return rtnval
        rtnval = ""
        Try
            sqldb.open(dbLocation, "")
            Dim ds As DataSet
            Dim sql As String = "Select * from POLUsers where UserName ='" & Replace(username, "'", "''") & "' and Password ='" & Replace(pwd, "'", "''") & "'"
            ds = GetPBSDataDS(sql, dbLocation, "pbs.mdb", 0, False, "", "", False, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
            Dim dt As DataTable = ds.Tables(0)
            If dt.Rows.Count > 0 Then
                rtnval = getToken()
            Else  'Probably an attack
                Dim dx As String = ""
                Dim URL As String = ""
                URL = "http://" & POLWebServer & "/ipad/iPadServer.aspx"
                ' A localhost server is addressed without the /ipad folder.
                If InStr(LCase(POLWebServer), "localhost:") > 0 Then URL = "http://" & POLWebServer & "/iPadServer.aspx"

                ' Escaping keeps "&" or "=" inside a username or password from splitting the form
                ' fields.
                Dim strSend As String = "f=getpolusercdx&u=" & Uri.EscapeDataString(username) & "&pwd=" & Uri.EscapeDataString(pwd)
                Using client As New Net.WebClient
                    client.Proxy = Nothing

                    client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

                    ' After escaping the body is plain ASCII; the reply is also read as ASCII, so
                    ' any non-ASCII characters in it become "?".
                    Dim byteArray = Text.Encoding.ASCII.GetBytes(strSend)

                    ' Upload the specified resource to the URI.

                    Dim responseArrray = client.UploadData(New Uri(URL), "POST", byteArray)

                    ' Decode the response.

                    dx = System.Text.Encoding.ASCII.GetString(responseArrray)
                End Using
                ' The shared connection is closed here because this early return skips the close
                ' at the end.
                If Mid(dx, 1, 1) = "!" Then sqldb.close() : Return dx
                If dx > "" Then
                    Dim dt1 As New DataTable
                    dt1 = CreateDataTableFromDX(dx)
                    If dt1.Rows.Count > 0 Then
                        rtnval = getToken()
                    End If
                End If
            End If
            sqldb.close()
            Return rtnval
        Catch ex As Exception
            If sqldb.isOpen Then sqldb.close()
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!VerifyPOLUser: " & ex.Message
        End Try
    End Function
#End Region

#Region "Mobile Access"
    '=================================================================================================
    'Mobile Access
    '09/08/15   2.9.13.3
    Friend Function getMobileUserPDX(ByVal DBLocation As String, ByVal username As String, ByVal pwd As String) As String
        ' Checks stop at the first failure in this order: credentials, the V12Global
        ' option_allowmobileaccess row, the user's mobile_access row, then the user's enabled
        ' options and the connection file. Query errors return st1 with a code from ER101 to
        ' ER104, file problems ER105 to ER107.
        Dim st1 As String = "!Error Validating: "
        Dim st2 As String = "!Invalid Username and Password"
        Dim st3 As String = "!Mobile Access not allowed"
        Dim st4 As String = "!Mobile Access not allowed for User"

        If Trim(username) = "" Then Return st2
        If Trim(pwd) = "" Then Return st2

        Try
            Dim db As String = "pbs.mdb"
            Dim ds As New DataSet
            Dim sql As String = ""
            sql = "Select * from Userlist where UserName ='" & Replace(username, "'", "''") & "' and value ='" & Replace(pwd, "'", "''") & "' and field ='password'"
            ds = GetPBSDataDS(sql, DBLocation, db, 0, True, "", "", False, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then Return st1 & "[ER101]"
            If ds.Tables(0).Rows.Count = 0 Then Return st2

            sql = "Select * from Userlist where UserName ='V12Global' and field='option_allowmobileaccess'"
            ds = GetPBSDataDS(sql, DBLocation, db, 0, True, "", "", False, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then Return st1 & "[ER102]"
            If ds.Tables(0).Rows.Count = 0 Then Return st3
            ' A missing global row and a value xTrue rejects both deny access.
            If xTrue(ds.Tables(0).Rows(0)("Value")) = False Then Return st3

            sql = "Select * from Userlist where UserName ='" & Replace(username, "'", "''") & "' and field='mobile_access'"
            ds = GetPBSDataDS(sql, DBLocation, db, 0, True, "", "", False, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then Return st1 & "[ER103]"
            If ds.Tables(0).Rows.Count = 0 Then Return st4
            If xTrue(ds.Tables(0).Rows(0)("Value")) = False Then Return st4
            ' This result stays in ds and is what the method returns, so ds must not be reused
            ' after this point.
            sql = "Select field, value from useropt where username ='" & Replace(username, "'", "''") & "' and value ='true' order by field"
            ds = GetPBSDataDS(sql, DBLocation, db, 0, True, "", "", False, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then Return st1 & "[ER104]"

            Dim rline As String = ""
            Dim arr As String()

            ' Each line of the form "name|location" maps a backend name to a data location; the
            ' first line whose location equals DBLocation, ignoring case, gives backendName. For
            ' example "shop1|c:\data\shop1" matches "C:\Data\Shop1" and yields "shop1".
            Dim txtfile As String = DBLocation & "/PeachAPI/PeachAPIConn.txt"
            txtfile = txtfile.Replace("\\", "\")
            If Not File.Exists(txtfile) Then Return st1 & "[ER105]"
            Dim lines As New List(Of String)
            ' FileShare.ReadWrite lets the file be read while another process has it open for
            ' writing.
            Dim stream As New FileStream(txtfile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim reader As New StreamReader(stream)
            Try
                While reader.Peek() > 0
                    lines.Add(reader.ReadLine())
                End While
            Catch ex As Exception
                Return st1 & "[ER106]"
            End Try

            reader.Close()
            stream.Close()

            Dim backendName As String = ""
            Dim l As Integer = 0
            For l = 0 To lines.Count - 1
                ' The "|" check guarantees arr(1) exists.
                If InStr(lines(l), "|") > 0 Then
                    arr = lines(l).Split("|")
                    If arr.Count > 0 Then
                        If UCase(arr(1)) = UCase(DBLocation) Then
                            backendName = arr(0)
                            Exit For
                        End If
                    End If
                End If
            Next

            If backendName = "" Then Return st1 & "[ER107]"

            ' The logo name uses the part of the username before the first "_". A "\testsystem"
            ' segment is dropped, which also lowercases the path, so a test system uses the live
            ' logos folder.
            Dim rawUsername As String = username.Split("_")(0)
            Dim logo As String = "MobileLogo_" & rawUsername & ".png"
            Dim path As String = DBLocation
            If InStr(path, "\testsystem") > 0 Then path = LCase(path).Replace("\testsystem", "")

            path = path & "\peachonline\logos\" & logo
            Dim logoDate As String = ""
            If File.Exists(path) Then
                Dim f As New System.IO.FileInfo(path)
                ' The ?v= value changes whenever the logo file is rewritten, so clients can tell a
                ' new logo from a cached one; it stays empty when there is no logo.
                logoDate = "?v=" & Format(f.LastWriteTime, "yyyyMMddHHmmss")
            End If

            Dim rtnval As String = ""
            rtnval = CreateDXFromDataSet(ds)
            ' The result is backend name, logo version and the user's enabled options, joined by
            ' "~~".
            rtnval = backendName + "~~" + logoDate + "~~" + rtnval
            Return rtnval
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!getMobileUserPDX: " & ex.Message
        End Try
    End Function
#End Region

#Region "Log File"
    '=================================================================================================
    Friend Function checkLogFile(ByVal dbLocation As String) As String
        '03/12/14   2.8.10.2 Added ultility to check the log file 
        Dim lognumber As Double = 0
        ' LastPostingUID plus one is the first pending log number. Each line is fixed width: key
        ' in chars 1-16, account 18-20, log number 22-31, second date 33-43, description from 44.
        Dim dbLognumber As Double = 0
        Dim skiprec As Boolean = False
        Dim isOpen As Boolean = False
        Dim ds As DataSet
        Dim pbsdate As Date = Nothing
        Dim recdate As Date = Nothing
        Dim reckey As String = ""
        Dim recacc As String = ""
        Dim recdate2 As String = ""
        Dim recdesc As String = ""
        Dim rawstring As String = ""
        Dim recCount As Double = 0
        ' The first row of the Info, Businfo join supplies PbsDate and LastPostingUID; a "!" from
        ' the query is returned as is.
        ds = GetPBSDataDS("Select Name, PbsDate,LastPostingUID from Info,Businfo", dbLocation, "pbs.mdb", 0, True, "", "", False, "")
        If Mid(ds.DataSetName, 1, 1) = "!" Then Return ds.DataSetName
        If Not File.Exists(dbLocation & "\pbspost.log") Then Return dbLocation & "\PBSPost.Log not found..."
        pbsdate = ds.Tables(0).Rows(0)("PbsDate")
        ' & "" and Val turn a null or blank LastPostingUID into 0, so every line numbered 1 or
        ' more counts as pending.
        dbLognumber = Val(ds.Tables(0).Rows(0)("LastPostingUID") & "") + 1
        Dim objReader As System.IO.StreamReader = Nothing
        Try
            objReader = System.IO.File.OpenText(dbLocation & "\PBSPost.log")
            isOpen = True
            While objReader.Peek >= 0
                Dim line As String
                line = objReader.ReadLine
                skiprec = False
                lognumber = Val(Mid(line, 22, 10))
                If lognumber >= dbLognumber Then
                    Dim sw As Stopwatch = New Stopwatch
                    sw.Start()
                    reckey = Trim(Mid(line, 1, 16))
                    recacc = Trim(Mid(line, 18, 3))
                    recdate2 = lognumber
                    recdate2 = Trim(Mid(line, 33, 11))
                    recdesc = Trim(Mid(line, 44, Len(line) - 43))
                    rawstring = Mid(line, 1, 43)
                    ' A ":" in the account position takes the account from the first two
                    ' characters of the second date field instead.
                    If Mid(recacc, 1, 1) = ":" Then
                        skiprec = True
                        recacc = Mid(recdate2, 1, 2)
                    End If
                    recCount += 1
                    ' Only the first pending line's key is read as a date; if it is more than
                    ' seven days either side of PbsDate the check fails. A key eight days after
                    ' PbsDate gives a DateDiff of -8 and the "!" message.
                    If recCount = 1 Then
                        recdate = reckey
                        If DateDiff(DateInterval.Day, recdate, pbsdate) > 7 Or DateDiff(DateInterval.Day, recdate, pbsdate) < -7 Then
                            objReader.Close()
                            Return "!Log File Transaction date is more than 7 days different than Database date... "
                        End If
                    End If
                End If
            End While
            objReader.Close()
            ' Str gives a leading space for a positive count, so three pending lines return " 3,"
            ' then the first record's date; with none pending, recdate stays the default Date
            ' value.
            Return Str(recCount) & "," & recdate.ToString("dd/MMM/yyyy hh:mm")
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            If isOpen Then objReader.Close()
            Return "!" & ex.Message
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Normalises a location to end with a backslash: "./x" becomes the application folder plus x,
    ''' an empty value becomes the application folder, and a name with no backslash has dots turned
    ''' into backslashes, with a leading backslash added when it has no dot. For example "data"
    ''' gives "\data\" and "c.data" gives "c\data\".
    ''' </summary>
    Private Function setDBLocation(ByVal dbLocation As String) As String
        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation = "" Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory
        If InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If

        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If
        Return dbLocation
    End Function

End Class
