' Validates MOB, POL and PDA logins against an Access user settings database, then returns a
' "~~"-joined package of a connection UID, a logo cache-busting suffix and the user's options as
' delimited data. Also counts posting-log entries after the last posting UID, normalises database
' folder paths, flattens an Excel worksheet into "~|"/"~_" delimited text, and wraps a
' single-record lookup so it takes and returns that delimited form. Failures are signalled by
' strings starting with "!". Lower-level data calls report errors the same way through
' DataSetName, which each caller checks before touching tables.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    REM: ---------------------------------------------------------------------------------------------------------
    <WebMethod(Description:="Validate Mobile App User against User Settings Table")>
    Friend Function getMobileUserPDX(ByVal DBLocation As String, ByVal username As String, ByVal pwd As String, ByVal userType As String) As String
        ' An empty userType falls back to "MOB", and the next step upper-cases it, so lower-case
        ' "mob", "pol" and "pda" also match the branches below.
        If userType = "" Then userType = "MOB"

        userType = UCase(userType)

        REM: --> Error messages.
        Dim errStr0 As String = "!Error Validating: "
        ' Each returned message starts with "!", which lets callers tell an error from the "~~"
        ' success package.
        Dim errStr1a As String = "!Invalid Username and Password"
        Dim errStr1b As String = "!Mobile Access not allowed"
        Dim errStr1c As String = "!Mobile Access not allowed for User"
        Dim errStr2 As String = "!PDA Access not allowed"
        Dim errStr3a As String = "!PeachOnline Mobile Access not allowed"
        Dim errStr3b As String = "!PeachOnline Mobile Access not allowed for User"
        Dim errStr3c As String = "!PeachOnline Mobile Access disabled for User"

        REM: --> Test Parameters.
        If Trim(username) = "" Then Return errStr1a
        ' Blank or whitespace-only credentials are rejected before any database call is made.
        If Trim(pwd) = "" Then Return errStr1a

        Try
            REM: ---------------------------------------------------------------------------------------------------------
            REM: --> Setup vars...
            Dim dbName As String = "pbs.mdb"
            Dim sql As String
            Dim mydataSet As New DataSet
            Dim myDataSet2 As New DataSet

            REM: ---------------------------------------------------------------------------------------------------------
            REM: --> Try to get User Data...
            sql = ""
            ' One query pulls three kinds of rows: the user's password row, every global
            ' option_allow* row (using the Access * wildcard), and the user's mobile_access row.
            ' Single quotes are doubled so the input stays inside the string literals.
            sql = "Select * from Userlist where "
            sql &= "(UserName ='" & username.Replace("'", "''") & "' and value ='" & pwd.Replace("'", "''") & "' and field ='password')"
            sql &= " or "
            sql &= "(UserName ='V12Global' and field like 'option_allow*')"
            sql &= " or "
            sql &= "(UserName ='" & username.Replace("'", "''") & "' and field='mobile_access')"
            mydataSet = GetPBSDataDS(sql, DBLocation, dbName, 0, True, "", "", False, "")
            ' GetPBSDataDS reports failure through a DataSetName starting with "!", so this is
            ' checked before Tables(0) is read.
            If Mid(mydataSet.DataSetName, 1, 1) = "!" Then Return "!Error getting data: [ER000]"

            REM: ---------------------------------------------------------------------------------------------------------
            REM: --> Process Data...
            Dim rw As DataRow
            Dim userValid As Boolean = False
            Dim allowMobileAccess As Boolean = False
            Dim mobAccessAllowed As Boolean = False
            Dim pdaAccessAllowed As Boolean = False
            Dim polAccessAllowed As Boolean = False
            Dim i As Integer = 0
            ' Each row is classified by Username and field. The flags start False, so any missing
            ' setting row denies that kind of access. If a row kind repeats, the last one read
            ' wins.
            For i = 0 To mydataSet.Tables(0).Rows.Count - 1
                rw = mydataSet.Tables(0).Rows(i)
                ' Username and password are compared case-insensitively here, in addition to the
                ' match already made by the query.
                If UCase(xTrim(rw("Username"))) = UCase(username) And UCase(xTrim(rw("field"))) = "PASSWORD" Then
                    If UCase(xTrim(rw("Value"))) = UCase(pwd) Then userValid = True
                End If

                If UCase(xTrim(rw("Username"))) = UCase("V12GLOBAL") And UCase(xTrim(rw("field"))) = "OPTION_ALLOWMOBILEACCESS" Then
                    allowMobileAccess = xTrue(rw("Value"))
                End If

                If UCase(xTrim(rw("Username"))) = UCase("V12GLOBAL") And UCase(xTrim(rw("field"))) = "OPTION_ALLOWPDAACCESS" Then
                    pdaAccessAllowed = xTrue(rw("Value"))
                End If

                If UCase(xTrim(rw("Username"))) = UCase("V12GLOBAL") And UCase(xTrim(rw("field"))) = "OPTION_ALLOWMOBPOLACCESS" Then
                    polAccessAllowed = xTrue(rw("Value"))
                End If

                If UCase(xTrim(rw("Username"))) = UCase(username) And UCase(xTrim(rw("field"))) = "MOBILE_ACCESS" Then
                    mobAccessAllowed = xTrue(rw("Value"))
                End If
            Next

            REM: ---------------------------------------------------------------------------------------------------------
            REM: --> validate user with allow Access.
            If userType = "MOB" Then
                If userValid = False Then Return errStr1a
                If allowMobileAccess = False Then Return errStr1b
                If mobAccessAllowed = False Then Return errStr1c

                REM: -----------------------------------------------------------------------
                REM: --> Get Mobile Profiles data for user if exists...
                sql = "Select field, value from useropt where username ='" & username.Replace("'", "''") & "' and value ='true' order by field"
                myDataSet2 = GetPBSDataDS(sql, DBLocation, dbName, 0, True, "", "", False, "")
                If Mid(myDataSet2.DataSetName, 1, 1) = "!" Then Return errStr0 & "[ER-M140]"

            End If

            REM: ---------------------------------------------------------------------------------------------------------
            REM: --> validate user with allow Access.
            If userType = "POL" Then
                ' POL does not use the Userlist password row. After the global switch, the
                ' credentials are matched against polusers: no row means an invalid login,
                ' MobileAccess must be true and DisableAccess must not be.
                If polAccessAllowed = False Then Return errStr3a

                REM: -----------------------------------------------------------------------
                REM: --> Get POL user data if exists...
                sql = "Select top 1 * from polusers where username ='" & username.Replace("'", "''") & "' and password = '" & pwd.Replace("'", "''") & "'"
                myDataSet2 = GetPBSDataDS(sql, DBLocation, dbName, 0, True, "", "", False, "")
                If Mid(myDataSet2.DataSetName, 1, 1) = "!" Then Return errStr0 & "[ER-P140]"
                If myDataSet2.Tables(0).Rows.Count = 0 Then Return errStr1a
                If Not xTrue(myDataSet2.Tables(0).Rows(0).Item("MobileAccess")) Then Return errStr3b
                If xTrue(myDataSet2.Tables(0).Rows(0).Item("DisableAccess")) Then Return errStr3c

            End If

            REM: ---------------------------------------------------------------------------------------------------------
            REM: --> validate user with allow Access.
            If userType = "PDA" Then
                ' PDA needs only valid credentials and the global PDA switch, and it returns no
                ' option data.
                If userValid = False Then Return errStr1a
                If pdaAccessAllowed = False Then Return errStr2
            End If

            Dim fileName As String
            Dim pathArr() As String
            Dim UIDStr As String = ""

            REM: --> If Path not found....
            fileName = DBLocation & "/PeachAPI/PeachAPIConn.txt"
            ' Doubled backslashes in the location are collapsed before the path is passed to
            ' File.Exists.
            fileName = fileName.Replace("\\", "\")
            If Not File.Exists(fileName) Then Return errStr0 & "[ER150]"

            REM: --> Load Paths data from file to List...
            Dim pdLst As New List(Of String)
            ' The file is opened with ReadWrite sharing so it can be read while another process
            ' holds it open.
            Dim fs As New FileStream(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim sr As New StreamReader(fs)
            Try
                While sr.Peek > 0
                    pdLst.Add(sr.ReadLine)
                End While
            Catch ex As Exception
                Return errStr0 & "[ER160]"
            End Try
            sr.Close()
            fs.Close()

            REM: --> Check for DB exist in Path...
            UIDStr = ""
            ' Each "UID|location" line is matched on its second field, ignoring case. For example,
            ' "U42|D:\Data\Co1" with DBLocation "d:\data\co1" gives UIDStr "U42". Lines without
            ' "|" are skipped, and the first match wins.
            For i = 0 To pdLst.Count - 1
                If InStr(pdLst.Item(i), "|") > 0 Then
                    pathArr = pdLst.Item(i).Split("|")
                    If pathArr.Count > 0 Then
                        If UCase(pathArr(1)) = UCase(DBLocation) Then
                            UIDStr = pathArr(0)
                            Exit For
                        End If
                    End If
                End If
            Next
            ' No matching line means this database has no registered UID, so the login fails even
            ' with valid credentials.
            If UIDStr = "" Then Return errStr0 & "[ER107]"

            REM: --> get company key and logo...
            Dim tmpArr() As String = username.Split("_")
            ' The company key is the part of the username before the first underscore, so
            ' "co1_user" gives "co1"; a name with no underscore is used whole.
            Dim cKey As String = tmpArr(0)

            Dim logoStr As String = "MobileLogo_" & cKey & ".png"
            Dim testLocation As String = DBLocation
            ' Test systems look up the logo under the folder without that segment, so
            ' "d:\db\co1\testsystem" becomes "d:\db\co1". The whole path is lower-cased when this
            ' applies.
            If InStr(testLocation, "\testsystem") > 0 Then testLocation = LCase(testLocation).Replace("\testsystem", "")
            Dim imgName As String = testLocation & "/peachonline/logos/" & logoStr
            Dim imgUrl As String = ""
            If File.Exists(imgName) Then
                Dim mfi As New FileInfo(imgName)
                ' The file's last write time, as 14 digits, becomes a query string, so a replaced
                ' logo gets a new URL. With no logo file, imgUrl stays empty.
                imgUrl = "?v=" & Format(mfi.LastWriteTime, "yyyyMMddHHmmss")
                REM: --> if changes to image updated, we must update URL so browser does not cache.
            End If

            REM: -----------------------------------------------------------------------
            REM: --> get xml data from dataset...
            Dim xmlData As String = ""
            ' MOB serialises the useropt rows and POL the single polusers row, while PDA leaves
            ' xmlData empty.
            If userType = "MOB" Then
                xmlData = CreateDXFromDataSet(myDataSet2)
            End If
            If userType = "PDA" Then
                REM: --> do nothing for PDA.....
                xmlData = ""
            End If
            If userType = "POL" Then
                xmlData = CreateDXFromDataSet(myDataSet2)
            End If

            REM: --> Package values together.
            Dim mobData As String = ""
            ' The reply is "UID~~imgUrl~~xmlData". Empty parts still keep their separators, so
            ' callers can always split it into three fields.
            mobData = UIDStr & "~~" & imgUrl & "~~" & xmlData

            Return mobData
        Catch ex As Exception
            ' Any unexpected error is logged and returned with the "!" prefix, like the checked
            ' failures.
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!getMobileUserPDX: " & ex.Message
        End Try
    End Function
    REM: ---------------------------------------------------------------------------------------------------------
    REM: ---------------------------------------------------------------------------------------------------------
    REM: ---------------------------------------------------------------------------------------------------------
    <WebMethod(Description:="get log data from pbspost.log file - log file analysis")>
    Friend Function checkLogFile(ByVal dbLocation As String) As String
        REM: --> read and analyze log file...
        Dim dt1 As DateTime
        ' Counts log lines whose posting UID is past the database's last posting UID, and checks
        ' that the first such line is dated within 7 days of the database date.
        Dim psbData As DataSet
        Dim lastpostuid As Double = 0
        Dim thisPostUid As Double = 0
        Dim pastEmpty As Boolean = False
        Dim bIsopen As Boolean = False
        Dim pbsDate As Date = Nothing
        Dim LogDate As String = ""
        Dim typeCode As String = ""
        Dim options As String = ""
        Dim operation As String = ""
        Dim logInfo As String = ""
        Dim errCnt As Double = 0
        Dim tranNo As String
        Dim logLine As String

        REM: ---------------------------------------------------------------------------------------------------------
        REM: --> get database and lastpostuid
        psbData = GetPBSDataDS("Select Name, PbsDate,LastPostingUID from Info,Businfo", dbLocation, "pbs.mdb", 0, True, "", "", False, "")
        ' The Info/Businfo query supplies the database date and the last posting UID. An error
        ' DataSetName is passed straight back to the caller.
        If Mid(psbData.DataSetName, 1, 1) = "!" Then Return psbData.DataSetName

        REM: ---------------------------------------------------------------------------------------------------------
        REM: --> check for log file exists in location.
        If Not File.Exists(dbLocation & "\pbspost.log") Then Return (dbLocation & "\PBSPost.Log not found...")

        pbsDate = psbData.Tables(0).Rows(0)("PbsDate")
        ' One is added so the scan starts at the first UID after the last posted one. A null
        ' LastPostingUID becomes "", Val gives 0, and the scan starts at 1. For example, 500 means
        ' lines with UID 501 and above are counted.
        lastpostuid = Val(psbData.Tables(0).Rows(0)("LastPostingUID") & "") + 1

        REM: ---------------------------------------------------------------------------------------------------------
        REM: --> loop through PBSPost.log file and get exceptions...
        Dim sr As StreamReader = Nothing
        Try
            sr = File.OpenText(dbLocation & "\PBSPost.log")
            bIsopen = True
            While sr.Peek() >= 0
                logLine = sr.ReadLine()
                pastEmpty = False
                ' Log lines use fixed columns: date in 1-16, type in 18-20, UID in 22-31,
                ' operation in 33-43 and options from 44. Val reads the leading number of the UID
                ' field and gives 0 if there is none, so such lines are never counted.
                thisPostUid = Val(Mid(logLine, 22, 10))
                If thisPostUid >= lastpostuid Then
                    Dim sw As New Stopwatch
                    sw.Start()

                    REM: --> Tran Read.  Get data from tran line.
                    LogDate = Trim(Mid(logLine, 1, 16))
                    typeCode = Trim(Mid(logLine, 18, 3))
                    tranNo = thisPostUid
                    operation = Trim(Mid(logLine, 33, 11))
                    options = Trim(Mid(logLine, 44, Len(logLine) - 43))

                    REM: --> here save first 43 chars for output compare as they may change with options...
                    logInfo = Mid(logLine, 1, 43)

                    REM: --> adjust old logging errors that are missing the ":" after the tranNo.
                    If Mid(typeCode, 1, 1) = ":" Then
                        ' A type field starting with ":" marks the older layout noted above; the
                        ' type code is then read from the first two characters of the operation
                        ' field.
                        pastEmpty = True
                        typeCode = Mid(operation, 1, 2)
                    End If

                    REM: --> Get counters for information on firstline...
                    errCnt += 1
                    ' Only the first counted line is date-checked. Its LogDate, converted to
                    ' DateTime, is also the date returned at the end.
                    If errCnt = 1 Then
                        REM: --> check for date out of sync with database
                        dt1 = LogDate
                        ' The first entry's date must be within 7 days either side of PbsDate. For
                        ' example, a PbsDate 10 days after the entry gives 10 > 7, and the scan
                        ' stops with an error.
                        If DateDiff(DateInterval.Day, dt1, pbsDate) > 7 Or
                            DateDiff(DateInterval.Day, dt1, pbsDate) < -7 Then
                            REM: --> Exit here as logfile is out of sync with database...
                            sr.Close()
                            Return "!Log File Transaction date is more than 7 days different than Database date... "
                        End If
                    End If
                End If
            End While
            sr.Close()
            ' Str adds a leading space to non-negative numbers, so the result looks like " 3,"
            ' followed by the date. With no counted lines the count is 0 and dt1 keeps its default
            ' value.
            Return Str(errCnt) & "," & dt1.ToString("dd/MMM/yyyy hhh:mm")
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' bIsopen guards the close, so a failure before the file was opened does not touch a
            ' reader that was never created.
            If bIsopen Then sr.Close()
            Return "!" & ex.Message
        End Try
    End Function

    REM: ----------------------------------------------------------------------------------------------------------------------------
    REM: ----------------------------------------------------------------------------------------------------------------------------
    REM: ----------------------------------------------------------------------------------------------------------------------------
    REM: -------------------------------------- Private functions -----------------------------------------------------------------
    REM: ----------------------------------------------------------------------------------------------------------------------------
    Private Function setDBLocation(ByVal dbLocation As String) As String
        REM: --> find current location.
        If Left(dbLocation, 2) = "./" Then
            ' The rules apply in order. For example, "./data" becomes the application base folder
            ' plus "data" with forward slashes turned into backslashes, and an empty value becomes
            ' the base folder itself.
            dbLocation = dbLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation = "" Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        ' A value with no backslash is treated as dotted form, so "co1" becomes "\co1\" and
        ' "srv.co1" becomes "srv\co1\".
        If InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        ' Every result ends with a backslash so a file name can be appended directly.
        If Not Right(dbLocation, 1) = "\" Then dbLocation &= "\"
        Return dbLocation
    End Function

    REM: ---------------------------------------------------------------------------------------------------------
    REM: ---------------------------------------------------------------------------------------------------------
    REM: ---------------------------------------------------------------------------------------------------------
    REM: --> Functions for Spreadsheets.
    Friend Function readExcelFileDX(ByVal fileName As String, Optional ByVal sheetName As String = "") As String
        REM: --> read in fileName rows to delimited text -------------------------------------------------
        SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY")
        ' Flattens one worksheet into text, with cells joined by "~_" and rows by "~|". It reads
        ' the first sheet when sheetName is empty and otherwise the named one.
        Dim dxData As String = ""

        Dim doc As ExcelFile = Nothing
        Dim rowData As String = ""
        Try
            doc = ExcelFile.Load(fileName)
            Dim worksheet As ExcelWorksheet
            If sheetName = "" Then
                worksheet = doc.Worksheets(0)
            Else
                worksheet = doc.Worksheets(sheetName)
            End If

            ' Only allocated cells are visited, so the cell count can differ from row to row; rows
            ' are not padded to a common width.
            For Each row As ExcelRow In worksheet.Rows
                rowData = ""
                Dim firstCell As Boolean = True
                REM: --> Read cell value with automatic conversion.
                For Each cell As ExcelCell In row.AllocatedCells
                    If Not firstCell Then rowData &= "~_"
                    firstCell = False
                    ' Null cells still add their "~_" separator, which keeps later cells in
                    ' position. For example, "x", an empty cell and "y" give "x~_~_y".
                    If Not cell.ValueType = CellValueType.Null Then
                        rowData &= cell.Value
                    Else
                        rowData &= ""
                    End If
                Next

                ' While dxData is still empty no "~|" is added, so rows at the top that yield
                ' empty text leave no trace and the first non-empty row starts the output.
                If dxData > "" Then dxData &= "~|"
                dxData &= rowData
            Next
            Return dxData
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' Load and sheet-lookup errors are logged and returned with the "!" prefix.
            Return "!" & ex.Message
        End Try
    End Function

    REM: ---------------------------------------------------------------------------------------------------------
    REM: ---------------------------------------------------------------------------------------------------------
    REM: ---------------------------------------------------------------------------------------------------------
    REM: -------------------------------------- xData: XML Interfaces for other functions.  --------------------------------------------
    REM: ---------------------------------------------------------------------------------------------------------
    <WebMethod(Description:="GET: gets one index from any MS Access.")>
    Friend Function GetXDX(ByVal dxData As String, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As String
        REM: --> Convert dxData to DataSet
        Dim ds As New DataSet
        ' The delimited text becomes a DataSet for GetXDS, which looks up TableName by the given
        ' index values, and the result is converted back into the same delimited form.
        ds = CreateDataSetFromDX(dxData)
        REM: ----------------------------------------------------------------------------------
        Dim ds2 As DataSet = GetXDS(ds, db, TableName, Index1, Index2)
        Dim dx2 As String = CreateDXFromDataSet(ds2)
        Return dx2
    End Function
End Class
