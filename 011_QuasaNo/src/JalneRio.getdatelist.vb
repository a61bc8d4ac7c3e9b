' Data-access helpers that open password-protected Access databases through DAO or OleDb and
' return their results as strings, with a leading "!" marking a failure so callers can test the
' first character. getdatelist turns a query's date column into a comma-separated list of boundary
' dates. getDBversion reads a database property, and Getv12User serialises user rows with "~_"
' between fields and "~|" between rows. verifyv12User checks that pbs.mdb and pbo.mdb exist before
' handing off to verifyUser, which can sync an admin password into userlist and then issues a
' token from getToken on a match. The POL functions check POLUsers in pbs.mdb, and VerifyPOLUser
' falls back to a remote server when there is no local match.
Imports System.IO
Imports System.Data
Imports System.Math
Imports System.IO.Compression
Imports GemBox.Spreadsheet

Partial Public Class JalneRio

    ''' <summary>
    ''' Walks the rows in query order and emits a date each time at least maxItems rows have passed
    ''' since the last emitted date and the date has changed, so the list marks page-like
    ''' boundaries. Example with maxItems=2 and dates A,A,B,B,C: the list starts at A; at row 2 j is
    ''' 2 but the date is still A; at row 3 B is appended and j resets; at row 5 C is appended. The
    ''' final date C equals lastdate, so the result is "A,B,C".
    ''' </summary>
    Friend Function getdatelist(ByVal db As String, ByVal strSQL As String, ByVal maxItems As Integer) As String
        Dim DB1 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Try
            DB1 = DBEngine.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            Dim result As String
            ' The SQL arrives with "^" standing for "&" and "`" standing for "<"; both are
            ' restored before the query runs.
            strSQL = strSQL.Replace("^", "&").Replace("`", "<")
            rs = DB1.OpenRecordset(strSQL)
            Dim n As Double, j As Double, str As String, lastdate As String
            Dim dtField As String = "DueDate"
            ' The date column is chosen from the SQL text: DueDate by default, TrnDate if the text
            ' mentions trndate, and DateOrdered if it mentions dateordered; when both appear the
            ' later test wins.
            If InStr(LCase(strSQL), "trndate") > 0 Then dtField = "TrnDate"
            If InStr(LCase(strSQL), "dateordered") > 0 Then dtField = "DateOrdered"

            result = ""
            n = 0
            j = 0
            lastdate = ""
            str = ""
            Dim eof As Boolean = False
            ' DAO RecordCount is above zero for any non-empty recordset even before the recordset
            ' is fully populated, so it serves only as an emptiness test here.
            If rs.RecordCount > 0 Then
                rs.MoveFirst()
                ' Leading rows whose date field is not a date are skipped; if no row holds a date,
                ' the function returns an empty string.
                If Not IsDate(rs.Fields(dtField).Value) Then
                    Do Until rs.EOF
                        If IsDate(rs.Fields(dtField).Value) Then Exit Do
                        rs.MoveNext()
                    Loop
                    If rs.EOF Then
                        rs.Close()
                        DB1.Close()
                        Return ""
                    End If
                End If
                ' The first valid date always opens the list and seeds lastdate; dates are
                ' compared as formatted dd/MMM/yyyy strings, so times of day are ignored.
                result = Format(rs.Fields(dtField).Value, "dd/MMM/yyyy")
                lastdate = Format(rs.Fields(dtField).Value, "dd/MMM/yyyy")
                Do Until rs.EOF
                    n = n + 1
                    j = j + 1
                    ' j counts rows since the last emitted date and resets only when a date is
                    ' added, so a run of one date longer than maxItems still yields a single
                    ' entry; with maxItems of zero or less, every change of date is emitted.
                    If j >= maxItems Then
                        If Format(rs.Fields(dtField).Value, "dd/MMM/yyyy") <> lastdate Then
                            result = result & "," & Format(rs.Fields(dtField).Value, "dd/MMM/yyyy")
                            lastdate = Format(rs.Fields(dtField).Value, "dd/MMM/yyyy")
                            j = 0
                        End If
                    End If
                    rs.MoveNext()
                Loop
                ' The date on the final row is appended when it differs from the last emitted one,
                ' so the list closes on the recordset's final date.
                rs.MoveLast(0)
                str = Format(rs.Fields(dtField).Value, "dd/MMM/yyyy")
                If lastdate > "" Then
                    If str <> lastdate Then result = result & "," & str
                End If
                ' A single-entry list is padded with the final date, which then equals the first,
                ' so a non-empty result has at least two entries.
                If result > "" Then
                    Dim xArr() As String = result.Split(",")
                    If xArr.Length = 1 Then result = result & "," & str
                End If
            Else
                result = ""
            End If
            rs.Close()
            DB1.Close()

            Return result
        Catch ex As Exception
            ' closeRS and closeDB are used here because the recordset or the database may still be
            ' Nothing when the error occurs.
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            closeRS(rs)
            closeDB(DB1)
            Return "!getDateList:" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the value of the first database property whose name contains "version", matched
    ''' case-insensitively; an empty value or no such property gives "!getDBVersion: Version Not
    ''' Found", and an open or read error gives "!getDBVersion: " with the message.
    ''' </summary>
    Friend Function getDBversion(ByVal dbLocation As String, ByVal db As String) As String
        getDBversion = ""
        Try
            Dim DB1 As Microsoft.Office.Interop.Access.Dao.Database = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)
            For Each prp In DB1.Properties
                If InStr(LCase(prp.Name), "version") > 0 Then
                    getDBversion = prp.Value
                    Exit For
                End If
            Next
            DB1.Close()
            If getDBversion > "" Then
                Return getDBversion
            Else
                Return "!getDBVersion: Version Not Found"
            End If


        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!getDBVersion: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Looks up the account's admin record in the user database and returns it serialised. The
    ''' first line holds the row count followed by the column names; each later line holds one row,
    ''' with fields joined by "~_" and lines by "~|". The name looked up is always the part before
    ''' the first "_" plus "_ADMIN", so "X_bob" looks up "X_ADMIN" by name only; the password is
    ''' matched only when the second segment is "admin". A username without "_" makes the Split
    ''' throw, and the caller gets "!" plus the message.
    ''' </summary>
    Friend Function Getv12User(ByVal username As String, ByVal password As String, ByVal internalServer As Boolean, ByVal ssl As Boolean, Optional ByVal standbyServer As Boolean = False) As String
        Dim pbsPath As String = ""
        Dim pbsApp As String = "./"
        Dim pbsData As String = "pbsusers.mdb"
        Dim sql As String = ""

        Dim i As Integer, j As Integer, x As Integer
        Dim fldName() As String, s As String()
        Dim servername2 As String
        Dim result As String


        Dim usr As String = username.Split("_")(0) & "_ADMIN"
        Dim serverIP As String = ""
        Dim dataPath As String = ""
        Dim drs As DataSet = New DataSet

        Dim myDirectory As String = AppDomain.CurrentDomain.BaseDirectory




        Try

            Dim xcmd As New OleDb.OleDbCommand
            ' pbsApp starts as "./", so it resolves to the application's base directory, with any
            ' forward slashes turned into backslashes.
            If Left(pbsApp, 2) = "./" Then
                pbsApp = myDirectory & Mid(pbsApp, 3, Len(pbsApp) - 2)
                For x = 1 To Len(pbsApp)
                    If Mid(pbsApp, x, 1) = "/" Then Mid(pbsApp, x, 1) = "\"
                Next
            End If
            If pbsApp = "" Then pbsApp = myDirectory
            ' When the base directory path contains v12beta or v12test, the user database is read
            ' from the same lower-cased path with that segment replaced by v12.
            If LCase(pbsData) = "v12users.mdb" Or LCase(pbsData) = "pbsusers.mdb" Then
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "v12beta") > 0 Then pbsApp = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("v12beta", "v12")
                If InStr(LCase(AppDomain.CurrentDomain.BaseDirectory), "v12test") > 0 Then pbsApp = LCase(AppDomain.CurrentDomain.BaseDirectory).Replace("v12test", "v12")
            End If

            If Right(pbsApp, 1) <> "\" Then pbsApp = pbsApp & "\"
            servername2 = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & pbsApp & pbsData & ";Jet OLEDB:Database Password=<database-password>;Mode = Read;"
            ' The presence of dbVersion12.ini in the base directory switches the provider from Jet
            ' 4.0 to ACE 12.0; both connection strings open the file in read mode.
            If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "dbVersion12.ini") Then servername2 = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" & pbsApp & pbsData & ";Jet OLEDB:Database Password=<database-password>;Mode = Read;"
            Dim pbsConn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection(servername2)

            pbsPath = ""
            dataPath = ""
            result = ""
            j = 0
            If LCase(username).Split("_")(1) = "admin" Then
                sql = "Select * from Users where Username = '" & Replace(usr, "'", "''") & "' and password = '" & Replace(password, "'", "''") & "'"
            Else
                sql = "Select * from Users where Username = '" & Replace(usr, "'", "''") & "'"
            End If
            ' The data adapter opens and closes the connection itself during Fill, so no explicit
            ' Open is needed.
            Dim da As New OleDb.OleDbDataAdapter(sql, pbsConn)
            da.Fill(drs, "tbl")
            da.Dispose()
            pbsConn.Dispose()

            Dim iCol As Integer = drs.Tables(0).Columns.Count
            Dim iRow As Integer = drs.Tables(0).Rows.Count


            ' When no row matches, the catch block turns this exception into "!Invalid Username
            ' and Password".
            If iRow = 0 Then
                Throw New System.Exception("Invalid Username and Password")
            End If
            ' Both arrays get one extra slot: fldName(0) holds the row count, because j is still 0
            ' here, and s(0) holds the header line.
            ReDim fldName(iCol)
            ReDim s(iRow)
            Dim isBeta As Boolean = False
            Dim isDev As Boolean = False
            Dim betaServerFolder As String = System.IO.Directory.GetParent(pbsApp).FullName & "\beta"
            Dim devServerFolder As String = System.IO.Directory.GetParent(pbsApp).FullName & "\dev"
            ' isBeta and isDev are set when the beta or dev folder beside the user-database folder
            ' does not exist; in that case every row reports its Beta or Dev column as false.
            If (Not System.IO.Directory.Exists(betaServerFolder)) Then
                isBeta = True
            End If
            If (Not System.IO.Directory.Exists(devServerFolder)) Then
                isDev = True
            End If


            ' The Users table must contain Beta and Dev columns; otherwise reading the Ordinal
            ' fails and the caller gets "!" plus the message.
            Dim betaCol As Integer = drs.Tables(0).Columns("Beta").Ordinal
            Dim devCol As Integer = drs.Tables(0).Columns("Dev").Ordinal

            If j > 0 Then fldName(0) = j Else fldName(0) = iRow
            For i = 0 To iCol - 1
                fldName(i + 1) = drs.Tables(0).Columns(i).ColumnName
            Next
            s(0) = String.Join("~_", fldName)
            For j = 0 To iRow - 1

                For i = 0 To iCol - 1
                    ' Null values become empty strings through concatenation with "", and any
                    ' column named password is masked with asterisks.
                    fldName(i + 1) = drs.Tables(0).Rows(j).Item(i) & ""

                    If isBeta Then
                        If i = betaCol Then fldName(i + 1) = "false"
                    End If

                    If isDev Then
                        If i = devCol Then fldName(i + 1) = "False"
                    End If

                    If LCase(drs.Tables(0).Columns(i).ColumnName) = "password" Then
                        fldName(i + 1) = "******"
                    End If

                Next i
                s(j + 1) = String.Join("~_", fldName)

            Next j
            If fnTrue(internalServer) Then
                serverIP = drs.Tables(0).Rows(0).Item("InternalServerIP")
            Else
                serverIP = drs.Tables(0).Rows(0).Item("ExternalServerIP")
            End If
            ' The standby flag replaces the internal or external address with the matching standby
            ' column, always read from the first row.
            If standbyServer = True Then
                If fnTrue(internalServer) Then
                    serverIP = drs.Tables(0).Rows(0).Item("StandbyInternalServerIP")
                Else
                    serverIP = drs.Tables(0).Rows(0).Item("StandbyExternalServerIP")
                End If
            End If


            dataPath = drs.Tables(0).Rows(0).Item("DataPath")
            If fnTrue(ssl) Then
                pbsPath = "https://" & serverIP & "/peachonline/peachonlineserver.aspx"
            Else
                pbsPath = "http://" & serverIP & "/peachonline/peachonlineserver.aspx"
            End If

            result = String.Join("~|", s)

            drs.Clear()
            Return result
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' If either pbs.mdb or pbo.mdb is missing, recoverDatabases runs and the caller gets either
    ''' its error or a message asking the user to sign in again; otherwise verifyUser runs with
    ''' changeAdminUser set.
    ''' </summary>
    Friend Function verifyv12User(ByVal dbLocation As String, ByVal db As String, ByVal user As String, ByVal pwd As String) As String
        If (Not System.IO.File.Exists(dbLocation & "/pbs.mdb")) Or (Not System.IO.File.Exists(dbLocation & "/pbo.mdb")) Then
            Dim res As String = Me.recoverDatabases(dbLocation)
            If Mid(res, 1, 1) = "!" Then Return res
            Return "!Database recovered from incompleted optimise. Please sign in again and advise Contoso Support."
        End If


        Dim server1 As String = verifyUser(dbLocation, db, user, pwd, True)
        Return server1
    End Function

    ''' <summary>
    ''' A lock status starting with "!" aborts before any database is opened. With changeAdminUser
    ''' set, a name whose second "_" segment is "admin", and credentials that Getv12User accepts,
    ''' the userlist password row is created or overwritten with pwd, so the check that follows
    ''' passes. The result is a token from getToken on a match and an error string starting with "!"
    ''' otherwise.
    ''' </summary>
    Friend Function verifyUser(ByVal dbLocation As String, ByVal db As String, ByVal user As String, ByVal pwd As String, Optional ByVal changeAdminUser As Boolean = False) As String

        Dim lock As String = getLockStatus(dbLocation, "READ", "")
        If Mid(lock, 1, 1) = "!" Then Return lock


        Dim server As String = ""
        Dim r As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim sql As String
        Dim DB1 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            DB1 = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)
            ' AndAlso keeps the Split and the Getv12User call from running unless changeAdminUser
            ' is true; with it true, a user name without "_" makes the Split throw and the caller
            ' gets "!verifyUser: " plus the message.
            If changeAdminUser = True AndAlso LCase(user).Split("_")(1) = "admin" AndAlso Mid(Getv12User(user, pwd, False, False), 1, 1) <> "!" Then
                Dim dbuser As String
                r = DB1.OpenRecordset("Select * from userlist where username ='" & Replace(user, "'", "''") & "' and field = 'password' ")
                dbuser = ""
                If r.RecordCount = 0 Then
                    AddNewRec(r)
                    r.Fields("username").Value = user
                    r.Fields("field").Value = "password"
                    r.Fields("value").Value = pwd
                    UpdateRec(r)
                Else
                    r.MoveFirst()
                    dbuser = r.Fields("value").Value & ""
                    ' The stored value is trimmed before the comparison, so trailing spaces in
                    ' userlist do not force a rewrite.
                    If Trim(dbuser) <> pwd Then
                        EditRec(r)
                        r.Fields("value").Value = pwd
                        UpdateRec(r)
                    End If
                End If
                r.Close()
            End If


            r = DB1.OpenRecordset("Select * from userlist where username ='" & Replace(user, "'", "''") & "' and field = 'password' and value ='" & Replace(pwd, "'", "''") & "'")
            If r.RecordCount > 0 Then
                server = getToken()
            Else
                server = "!Invalid Username and password ..."
            End If

            r.Close()
            DB1.Close()
            Return server
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            closeRS(r)
            closeDB(DB1)
            Return "!verifyUser: " & ex.Message
        End Try


    End Function

    ''' <summary>
    ''' After the same read-lock check as verifyUser, returns the POLUsers rows from pbs.mdb that
    ''' match both name and password, in whatever string form GetPDX produces.
    ''' </summary>
    Friend Function GetPOLUser(ByVal username As String, ByVal pwd As String, ByVal dbLocation As String) As String
        Dim result As String
        Dim lock As String = getLockStatus(dbLocation, "READ", "")
        If Mid(lock, 1, 1) = "!" Then Return lock


        Dim sql As String
        Try
            sql = "Select * from POLUsers where UserName ='" & Replace(username, "'", "''") & "' and Password ='" & Replace(pwd, "'", "''") & "'"

            result = GetPDX(sql, dbLocation, "pbs.mdb")
            Return result
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!GetPOLUser: " & ex.Message
        End Try


    End Function

    ''' <summary>
    ''' A local POLUsers match yields a token, and when the table has UID and LastLoginDate columns
    ''' and UID is positive, the login time is stamped through UpdatePDX. With no local match, the
    ''' credentials are posted to the POL web server. A reply starting with "!" is passed back, a
    ''' reply with rows yields a token, a reply without rows gives "!User Not found", and an empty
    ''' reply makes the function return an empty string.
    ''' </summary>
    Friend Function VerifyPOLUser(ByVal username As String, ByVal pwd As String, ByVal dbLocation As String, ByVal POLWebServer As String) As String
        Dim lock As String = getLockStatus(dbLocation, "READ", "")
        If Mid(lock, 1, 1) = "!" Then Return lock


        Dim server As String = ""
        Dim sql As String
        Dim dt As DataTable
        Try
            sql = "Select * from POLUsers where UserName ='" & Replace(username, "'", "''") & "' and Password ='" & Replace(pwd, "'", "''") & "'"
            dt = GetPBSDataDS(sql, dbLocation, "pbs.mdb", 0, False, "", "", False, "").Tables(0)
            If dt.Rows.Count > 0 Then
                server = getToken()

                If dt.Columns.Contains("UID") And dt.Columns.Contains("LastLoginDate") Then
                    Dim uID As Integer = fnVal(dt.Rows(0)("UID") & "")
                    Dim res As String
                    If uID > 0 Then
                        ' The update record uses the dx layout: field names joined by "~_", then
                        ' "~|", then the UID and the current time formatted as dd/MMM/yyyy
                        ' HH:mm:ss.
                        Dim recUpdate As String = "UID~_LastLoginDate" & "~|" & uID & "~_" & Format(Now(), "dd/MMM/yyyy HH:mm:ss")
                        res = UpdatePDX(recUpdate, "POLUsers", dbLocation, "pbs.mdb")
                    End If

                End If

            Else
                Dim result As String = ""
                Dim pdx As String = ""
                Dim xmlWebServer As String = "http://" & POLWebServer & "/ipad/iPadServer.aspx"
                ' A server given as localhost with a port is addressed at its root rather than
                ' under /ipad.
                If InStr(LCase(POLWebServer), "localhost:") > 0 Then xmlWebServer = "http://" & POLWebServer & "/iPadServer.aspx"

                ' The values are URL-escaped because the body is form-encoded; both the request
                ' and the reply are handled as ASCII.
                Dim sPostData As String = "f=getpolusercdx&u=" & Uri.EscapeDataString(username) & "&pwd=" & Uri.EscapeDataString(pwd) & "&usercookie=VerifyPOLUser"
                Using client As New System.Net.WebClient
                    ' Clearing Proxy sends the request straight to the server, with no proxy.
                    client.Proxy = Nothing
                    client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                    Dim byteData() As Byte = System.Text.Encoding.ASCII.GetBytes(sPostData)
                    Dim byteResult() As Byte = client.UploadData(New Uri(xmlWebServer), "POST", byteData)
                    result = System.Text.Encoding.ASCII.GetString(byteResult)
                End Using
                If Mid(result, 1, 1) = "!" Then Return result
                If result > "" Then
                    Dim dt12 As New DataTable
                    dt12 = CreateDataTableFromDX(result)
                    If dt12.Rows.Count > 0 Then server = getToken() Else Return "!User Not found"
                End If

            End If

            Return server
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!VerifyPOLUser: " & ex.Message
        End Try


    End Function

End Class
