' Shared helpers for a data layer that reaches Access through OLE DB, SQL Server or MySQL, with
' the backend picked from the first line of SQLConnection.ini in the application base folder.
' getSQLConnectionString reads that line, puts the caller's folder name into the database or
' catalog name, raises the module-wide isOLEDB, isSQLServer or isMYSQL flag, and returns the
' string prefixed with a backend tag and "#". dateFmt, NtoZ and fieldDlm read those flags, so a
' connection must be resolved before they build SQL. Result tables are string arrays whose row 0
' is the header, with fields joined by splitColumns, and getO and putO use them. Failures are
' reported as text starting with "!", which PBSEventArgs turns into DataSuccess = False.
Imports System.Data.OleDb
Imports System.Diagnostics.Stopwatch
Imports Microsoft.VisualBasic.Strings
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports System.IO.Compression
Imports System.IO

''' <summary>
''' Carries the outcome of one data call to event handlers; success is worked out from the reply
''' text, not passed in.
''' </summary>
Public Class PBSEventArgs
    Inherits EventArgs
    Public DataSuccess As Boolean
    Public Data As String
    Public DataFunction As String
    Public DataLength As Double
    Public DataDuration As Double

    Public Sub New(ByVal strData As String, ByVal strFunctionName As String, ByVal callDuration As Double)
        ' A reply is a failure only when its first character is "!"; an empty reply gives "" here
        ' and so counts as success.
        If Mid(strData, 1, 1) <> "!" Then
            DataSuccess = True
        Else
            DataSuccess = False
        End If
        Data = strData
        DataFunction = strFunctionName
        DataLength = Data.Length
        DataDuration = callDuration
    End Sub
End Class

Module PBS
    Public errorMessage As String = ""
    Public errorSQLMessage As String = ""
    ''' <summary>
    ''' Separator characters for flattened result sets; splitColumns is the one getO and putO split
    ''' header and rows on.
    ''' </summary>
    Public splitTables As String = Chr(149)     'List of tables
    Public splitColumns As String = Chr(151)    'List of columns
    Public splitRows As String = Chr(155)       'List of rows


    ''' <summary>
    ''' Inserted into every Access external-database reference that setDBOpenString builds.
    ''' </summary>
    Public dbPwd As String = "YOUR_DB_PASSWORD"
    ''' <summary>
    ''' getSQLConnectionString switches this to year-first for MySQL; dateFmt ignores it and uses
    ''' its own literal formats.
    ''' </summary>
    Public dateFormat As String = "dd/MMM/yyyy"
    ' OLE DB SPECIFICs

    Public isMYSQL As Boolean = False
    ''' <summary>
    ''' Set by isSQLConnection and getSQLConnectionString; nothing in this module resets them, so
    ''' once set they stay set for the process.
    ''' </summary>
    Public isSQLServer As Boolean = False
    Public isOLEDB As Boolean = False
    Public isAccessOleDB As Boolean = False

    ' Use for migration

    Public OleDBSingleDB As Boolean = True   ' Defines the entire access shall be in a single DB.MDB
    Public cmdSep As String = ";"        ' Lite = ";"  oleDB = "."

    ' Developer Flag

    Public debugOnly As Boolean = True


    'Common SQL Function
    Friend Function dateFmt(dtDate As Date) As String
        ' Checked in order, so OLE DB wins if several flags are set. For 5 April 2010 this gives
        ' "#05/Apr/2010#", "'05/Apr/2010'" for SQL Server or "'2010/04/05'" for MySQL; with no
        ' flag it returns a "!" message.
        If isOLEDB Then
            Return "#" & dtDate.ToString("dd/MMM/yyyy") & "#"
        Else
            If isSQLServer Then
                Return "'" & dtDate.ToString("dd/MMM/yyyy") & "'"
            Else
                If isMYSQL Then
                    Return "'" & dtDate.ToString("yyyy/MM/dd") & "'"
                Else
                    Return "!Date Format (dateFmt) Not Found"
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Opens the OLE DB connection held in the part after "#" of the resolved string; a result with
    ''' no "#" makes index 1 throw.
    ''' </summary>
    Friend Function getOLEDBSchema(ByVal dbLocation As String, ByVal db As String, ByVal collectionname As String, ByVal tableName As String) As DataTable
        Dim tb As DataTable
        Dim constr As String = getSQLConnectionString(dbLocation, db).Split("#")(1)
        Using conn As New System.Data.OleDb.OleDbConnection(constr)
            conn.Open()
            Dim paras As String()
            ' Any non-empty name restricts the schema query through the third restriction slot;
            ' Nothing compares equal to "" and falls to the unrestricted branch.
            If tableName > "" Then
                paras = {Nothing, Nothing, tableName, Nothing}
            Else
                ' Four Nothing entries mean no restriction, so the whole collection is returned.
                ReDim paras(3)
            End If

            tb = conn.GetSchema(collectionname, paras)
            conn.Close()
        End Using
        Return tb
    End Function

    'PBS.vb 5/Apr/2010


    Public Function mySQLDate(ByVal sDate As String) As String
        ' Splits on "#", the Access date delimiter; each piece with exactly two slashes is parsed
        ' with CDate and rewritten year-first. "d = #05/Apr/2010#" becomes "d = #2010/04/05#"; a
        ' two-slash piece that is not a date makes CDate throw.
        Dim strdates() As String = sDate.Split("#")
        For idx As Integer = 0 To strdates.Length - 1
            If strdates(idx).Split("/").Length = 3 Then
                Dim dtDate As DateTime = CDate(strdates(idx))
                strdates(idx) = Format(dtDate, "yyyy/MM/dd")
            End If
        Next
        sDate = Join(strdates, "#")
        Return sDate
    End Function

    ''' <summary>
    ''' Makes up to 20 append attempts 50 ms apart, then gives up quietly; FileShare.Read keeps out
    ''' other writers, so concurrent loggers fail and retry here.
    ''' </summary>
    Friend Function LogError(ByVal callerFunction As String, ByVal errMsg As String) As Object
        'Error Log method
        Dim i As Integer = 0
RetryError:
        i = i + 1
        If i > 20 Then
            Return True
        End If
        Try
            Using logFile As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "POLError.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                Dim sw As New System.IO.StreamWriter(logFile)
                ' hh is the 12-hour clock and no AM/PM marker is written.
                sw.WriteLine(Now.ToString("dd/MMM/yyyy:hh:mm:ss") & " : " & callerFunction & " : " & errMsg)
                sw.Flush()
                sw.Close()
                Return True
            End Using
        Catch ex As Exception
            Threading.Thread.Sleep(50)
            GoTo RetryError
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Each statement is prefixed with a SQL comment holding rows affected and milliseconds, so the
    ''' log stays runnable SQL; up to 20 attempts, with no pause between them.
    ''' </summary>
    Friend Function LogSQL(ByVal strSQLCommand As String, ByVal rowsAffected As Long, ByVal swDuration As Integer) As Object
        'SQL Log method
        Dim retries As Integer = 0
RetrySQLLog:
        retries = retries + 1
        If retries > 20 Then Return True
        Try
            Using logFile As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "_POLSQL.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
                Dim logSW As New System.IO.StreamWriter(logFile)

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
    ''' <summary>
    ''' A single Try covers all three deletes, so a locked file stops the deletes after it, and the
    ''' error is swallowed.
    ''' </summary>
    Friend Function DeleteLOGSQL() As Object
        'Remove previous session's SQL Log 
        Try
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "_POLSQL.log") Then System.IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "_POLSQL.log")
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "POLError.log") Then System.IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "POLError.log")
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "PBSPerf.log") Then System.IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "PBSPerf.log")
        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Makes one attempt only; on failure it records the message in errorSQLMessage with a "!"
    ''' prefix and returns False. FileShare.ReadWrite lets several writers share the file.
    ''' </summary>
    Friend Function logTrack(ByVal callerFunction As String, ByVal errMsg As String) As Object
        Try
            Dim logFile As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "POLTrack.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
            Dim sw As New System.IO.StreamWriter(logFile)
            sw.WriteLine(Now.ToString("dd/MMM/yyyy:hh:mm") & " : " & errMsg & " : " & callerFunction)
            sw.Close()
            logFile.Close()
            Return True
        Catch ex As Exception
            errorSQLMessage = "!" & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Field lookup is case-insensitive against the header row; rw indexes the array directly, so 1
    ''' is the first data row. With header "code" and "name" and row 1 "A1" and "Widget", getO(tbl,
    ''' 1, "NAME") returns "Widget". A missing field or a short row gives "".
    ''' </summary>
    Friend Function getO(ByVal tbl() As String, ByVal rw As Integer, ByVal fld As String) As String
        ' Gets the record 'tblShort row fld on Object'tbl
        ' tbl = Object created using FillArray
        ' rw = 1 based row (1 = first row,...)
        ' fld = fieldname

        Dim col() As String
        Dim colVal() As String
        Dim i As Integer = 0
        Dim swTimer As New Stopwatch

        fld = LCase(fld)
        col = LCase(tbl(0)).Split(splitColumns)  'Header
        i = Array.IndexOf(col, fld)
        If i > -1 Then
            colVal = tbl(rw).Split(splitColumns)
            If i < colVal.Length Then
                Return colVal(i)
            End If
        End If
        Return ""

    End Function
    ''' <summary>
    ''' Writes back into the caller's array, because the array itself is passed by reference value.
    ''' Unlike getO it does not check the row length, so a row with fewer fields than the header
    ''' throws.
    ''' </summary>
    Friend Function putO(ByVal tbl() As String, ByVal rw As Integer, ByVal fld As String, ByVal Value As String) As Boolean
        ' Set the value of record 'tblShort row fld on Object'tbl
        ' tbl = Object created using FillArray
        ' rw = 1 based row (1 = first row,...)
        ' fld = fieldname
        Dim col() As String
        Dim colVal() As String
        Dim i As Integer = 0
        fld = LCase(fld)
        col = LCase(tbl(0)).Split(splitColumns)
        i = Array.IndexOf(col, fld)
        If i > -1 Then
            colVal = tbl(rw).Split(splitColumns)
            colVal(i) = Value
            tbl(rw) = String.Join(splitColumns, colVal)
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Values beyond plus or minus 9999999 come back unchanged. Otherwise it rounds the magnitude
    ''' to steps of 0.01, 0.05 or 0.1, picked by truncating RoundTo, and then restores the sign.
    ''' </summary>
    Friend Function Rounding(ByVal temp As Double, ByVal RoundTo As Single) As Double

        Dim toSgn As Integer

        If temp > 9999999 Or temp < -9999999 Then
            Rounding = temp
            Exit Function
        End If
        Rounding = temp
        toSgn = 1
        If temp < 0 Then toSgn = -1
        temp = Math.Abs(temp)
        ' Rounds half up to cents: 1.234 gives Int(123.9) = 123, then 1.23.
        If Int(RoundTo * 100) / 100 = 0.01 Then temp = Int((temp + 0.005) * 100) / 100 * toSgn
        ' 1.23 with 0.05: Int(1.255 * 20) = 25, then 25 / 20 = 1.25.
        'Due to a bug in vb with passed values between 0.054 and 0.056
        If Int(RoundTo * 1000) / 1000 = 0.055 Then
            ' A step of 0.055 always rounds up to the next 0.05: 1.21 gives Int(24.2 + 0.99) = 25,
            ' then 25 / 20 = 1.25.
            temp = Int(temp * 20 + 0.99) / 20 * toSgn
        ElseIf Int(RoundTo * 100) / 100 = 0.05 Then
            temp = Int((temp + 0.025) * 20) / 20 * toSgn
        End If
        ' Tenths, half up: 1.24 gives Int(12.9) = 12, then 1.2.
        If Int(RoundTo * 100) / 100 = 0.1 Then temp = Int((temp + 0.05) * 10) / 10 * toSgn
        Rounding = temp

    End Function

    ''' <summary>
    ''' Detects the backend from substrings of the ini's first line: "3306" (the MySQL default
    ''' port), "data source" or "oledb". Several flags can be raised at once. It returns only
    ''' whether the ini exists.
    ''' </summary>
    Friend Function isSQLConnection(ByVal DBLocation As String, Optional db As String = "") As Boolean
        Dim a As String = ""
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
            Using fs As System.IO.FileStream = New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini", System.IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Using sr As New StreamReader(fs)
                    a = sr.ReadLine
                End Using
            End Using
            a = LCase(a)
            If InStr(a, "3306") > 0 Then isMYSQL = True
            If InStr(a, "data source") > 0 Then isSQLServer = True
            If InStr(a, "oledb") > 0 Then isOLEDB = True
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns "oledb#", "mysql#" or "sqlserver#" plus the connection string; "" when there is no
    ''' ini; or a "!" message.
    ''' </summary>
    Friend Function getSQLConnectionString(ByVal DBLocation As String, Optional db As String = "") As String
        Dim strCMD As String
        Dim ConString As String = ""

        ' A "./" path is taken relative to the base folder, with slashes turned into backslashes,
        ' so "./data/pbsvb" becomes the base folder plus "data\pbsvb".
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        Try
            ' ACCESS Connections
            If LCase(db) = "peachrpt.mdb" Or LCase(db) = "pbz.mdb" Or LCase(db) = "myrptz.mdb" Then
                DBLocation = setDBLcn(LCase(DBLocation))
                ' The literal placeholders "c:\pbsvb" and "pbs.mdb" are replaced with
                ' case-sensitive String.Replace.
                strCMD = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=c:\pbsvb\pbs.mdb;Persist Security Info=False;"
                strCMD = strCMD.Replace("c:\pbsvb", DBLocation)
                strCMD = strCMD.Replace("pbs.mdb", db)
                isAccessOleDB = True
                Return "oledb#" & strCMD
            End If

            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
                Using fs As System.IO.FileStream = New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini", System.IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Using sr As New StreamReader(fs)
                        strCMD = sr.ReadLine
                    End Using
                End Using

                ' OLE DB is checked first, so an ini line that also contains "data source" still
                ' resolves as OLE DB.
                If InStr(LCase(strCMD), "oledb") > 0 Then
                    strCMD = strCMD.Replace("c:\pbsvb", DBLocation)
                    'Add a working DB
                    If Trim(db) > "" Then
                        If Not OleDBSingleDB Then strCMD = strCMD.Replace("pbs.mdb", db)
                    End If

                    isOLEDB = True
                    Return "oledb#" & strCMD
                End If

                ' The last path segment becomes the database, with "pbsvb" replaced by "pbs"
                ' regardless of case: "d:\data\pbsvb2" turns "database=pbs" into "database=pbs2".
                ' A location with no backslash is used whole.
                If InStr(LCase(strCMD), "3306") > 0 Then
                    Dim svDB As String = DBLocation
                    If InStr(DBLocation, "\") > 0 Then
                        Dim strParts() As String = DBLocation.Split("\")
                        svDB = strParts(strParts.Length - 1)
                        svDB = replaceC(svDB, "pbsvb", "pbs")
                    End If
                    ' Removes the spaces around "=" so the case-insensitive replacement on the
                    ' next line can match.
                    strCMD = strCMD.Replace("database = ", "database=")
                    strCMD = replaceC(strCMD, "database=pbs", "database=" & svDB)
                    dateFormat = "yyyy/MM/dd"
                    isMYSQL = True
                    Return "mysql#" & strCMD
                End If

                ' SQL Connections
                If InStr(LCase(strCMD), "data source") > 0 Then
                    ' An empty location leaves the catalog from the ini unchanged; otherwise it is
                    ' renamed the same way as the MySQL database.
                    If DBLocation > "" Then
                        Dim svDB As String = DBLocation
                        If InStr(DBLocation, "\") > 0 Then
                            Dim strParts() As String = DBLocation.Split("\")
                            svDB = strParts(strParts.Length - 1)
                            svDB = replaceC(svDB, "pbsvb", "pbs")
                        End If
                        strCMD = strCMD.Replace("catalog = ", "catalog=")
                        strCMD = replaceC(strCMD, "catalog=pbs", "catalog=" & svDB)
                    End If
                    isSQLServer = True
                    Return "sqlserver#" & strCMD
                End If
                ' The ini exists but none of the three markers is found.
                Return "!Invalid Connection String"

            End If
            Return ""
        Catch ex As Exception
            Return "!" & ex.Message

        End Try
    End Function

    Public Function fnULCase(ByVal v As String) As String
        Return StrConv(v, vbProperCase)
    End Function
    ''' <summary>
    ''' Strips "$" and "," before Val, so "$1,234.50" gives 1234.5; Val reads only the leading
    ''' numeric part.
    ''' </summary>
    Public Function fnVal(ByVal v As String) As Double
        ' VB Val didn't recognise Money  (f,5550) = 0   correct is 5550
        If IsDBNull(v) Then Return 0
        If v = "" Then Return 0
        v = v.Replace("$", "").Replace(",", "")
        Return Val(v)
    End Function
    ''' <summary>
    ''' Accepts a Boolean as it is; otherwise 1, -1, "true", "t", "y" or "yes" in any case count as
    ''' true.
    ''' </summary>
    Public Function fnTrue(ByVal value) As Boolean
        If IsDBNull(value) Then Return False
        If TypeOf value Is Boolean Then Return value
        Return Val(value) = -1 Or Val(value) = 1 Or LCase(value) = "true" Or LCase(value) = "t" Or LCase(value) = "y" Or LCase(value) = "yes"
    End Function

    ''' <summary>
    ''' Doubles single quotes and wraps the value. Trim runs after the closing quote is added, so
    ''' only leading spaces go: " O'Brien " becomes "'O''Brien '". With nullIfBlank, "" becomes the
    ''' bare word NULL.
    ''' </summary>
    Public Function fnDlm(ByVal v As String, Optional nullIfBlank As Boolean = False) As String
        If nullIfBlank And (v = "") Then
            Return "NULL"
        Else
            v = v.Replace("'", "''")
            Return "'" & Trim(v & "'")
        End If
    End Function
    ''' <summary>
    ''' Removes every space, including spaces inside values, and wraps each name before "=" in
    ''' backticks for MySQL or brackets otherwise: "a = 'x', b = 'y z'" becomes "[a]='x',[b]='yz'".
    ''' </summary>
    Public Function fieldDlm(ByVal sqlFields As String) As String
        'ModelNbr = '44525' cases name = 'Metal cases'   ===>  `ModelNbr`='44525', `cases name`='Metal cases'
        sqlFields = sqlFields.Replace(" ", "").Replace("[", "").Replace("]", "").Replace("`", "")   '   ModelNbr='44525',cases_name='Metal cases'   ===>  ModelNbr='44525',cases_name='Metal cases'
        Dim fieldsvalue() As String = sqlFields.Split(",")
        Dim strFieldValuelist As String
        Dim fieldvalue() As String
        Dim idx As Integer = 0
        For Each strFieldValuelist In fieldsvalue
            fieldvalue = strFieldValuelist.Split("=")
            If isMYSQL Then
                fieldvalue(0) = "`" & fieldvalue(0) & "`"
            Else
                fieldvalue(0) = "[" & fieldvalue(0) & "]"
            End If
            strFieldValuelist = Join(fieldvalue, "=")
            fieldsvalue(idx) = strFieldValuelist
            idx = idx + 1
        Next
        sqlFields = Join(fieldsvalue, ",")
        Return sqlFields
    End Function

    Public Function sqlDlm(v As String) As String
        Return "'" & Trim(v.Replace("'", "''") & "'")
    End Function
    Public Function fnQ(ByVal v As String) As String
        Return ChrW(34) & Trim(v) & ChrW(34)
    End Function
    Public Function fnQL(ByVal v As String) As String
        Return ChrW(34) & LCase(Trim(v)) & ChrW(34)
    End Function

    ''' <summary>
    ''' Turns prefixes such as "pbs." into Access external references
    ''' "[;PWD=...;DATABASE=&lt;folder&gt;pbs.mdb]." so one query can span several .mdb files in
    ''' DBLocation.
    ''' </summary>
    Public Function setDBOpenString(ByVal strSql As String, ByVal DBLocation As String) As String

        ' A statement containing the word " in ", except inside "goods in", is returned unchanged.
        If InStr(LCase(strSql).Replace("goods in", "goods-in"), " in ") > 0 Then Return strSql
        ' TABLE DEFINITIONS

        If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"


        ' The check for "\pbs." stops a reference that was already expanded from being expanded
        ' again.
        If InStr(LCase(strSql), "pbs.") > 0 And InStr(LCase(strSql), "\pbs.") = 0 Then

            strSql = replaceC(strSql, "pbs.", "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "pbs.mdb].")
        End If
        If InStr(LCase(strSql), "pbo.") > 0 And InStr(LCase(strSql), "\pbo.") = 0 Then
            strSql = replaceC(strSql, "pbo.", "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "pbo.mdb].")
        End If
        If InStr(LCase(strSql), "pbsref.") > 0 And InStr(LCase(strSql), "\pbsref.") = 0 Then
            strSql = replaceC(strSql, "pbsref.", "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "pbsref.mdb].")
        End If
        If InStr(LCase(strSql), "peachrpt.") > 0 And InStr(LCase(strSql), "\peachrpt.") = 0 Then
            strSql = replaceC(strSql, "peachrpt.", "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "peachrpt.mdb].")
        End If


        If InStr(LCase(strSql), "myrpt.") > 0 And InStr(LCase(strSql), "\myrpt.") = 0 Then
            strSql = replaceC(strSql, "myrpt.", "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "myrpt.mdb].")
        End If


        If InStr(LCase(strSql), "pbstrn.") > 0 And InStr(LCase(strSql), "\pbstrn.") = 0 Then
            strSql = replaceC(strSql, "pbstrn.", "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "pbstrn.mdb].")
        End If

        'PBST2008
        If InStr(LCase(strSql), "pbst20") > 0 And InStr(LCase(strSql), "\pbst20") = 0 Then
            ' Reads the four characters after "pbst" as a year: "pbst2008.trans" points to the
            ' file named pbst2008 in the folder, with no .mdb extension added.
            Dim p As Integer = InStr(LCase(strSql), "pbst20")
            If p > 0 Then
                Dim year As String = Mid(strSql, p + 4, 4)
                Dim yearTable As String = "pbst" & year
                strSql = replaceC(strSql, yearTable & ".", "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & yearTable & "].")
            End If
        End If
        Return strSql
    End Function

    ''' <summary>
    ''' When DBVersion12.ini exists, appends a "\12\" subfolder once: both "c:\pbsvb" and
    ''' "c:\pbsvb\" become "c:\pbsvb\12\".
    ''' </summary>
    Public Function setDBLcn(ByVal strValue As String) As String
        If accessVersion() = 12 Then
            If InStr(strValue, "\12") = 0 Then
                strValue = strValue & "\12\"
                strValue = strValue.Replace("\\12\", "\12\")
            End If
        End If
        Return strValue
    End Function
    Private Function accessVersion() As Integer
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            Return 12
        Else
            Return 2
        End If
    End Function
    ''' <summary>
    ''' Replaces every match, starting at character 1 with count -1, and ignores case.
    ''' </summary>
    Public Function replaceC(ByVal strCMD As String, ByVal strFrom As String, ByVal strTO As String) As String
        Return Replace(strCMD, strFrom, strTO, 1, -1, vbTextCompare)
    End Function

    ''' <summary>
    ''' Builds SQL text that puts 0 in place of null: IIF under OLE DB, ISNull for the others.
    ''' </summary>
    Friend Function NtoZ(ByVal strValue As Object) As String
        If isOLEDB Then
            Return "IIF(" & strValue & " is not null," & strValue & ",0)"
        Else
            Return "ISNull(" & strValue & ",0)"
        End If
    End Function
    Public Function updateD(ByVal strSQL As String, ByVal DBLocation As String) As Integer
        Return -1
    End Function
    Public Function getD(ByVal strSQL As String, ByVal DBLocation As String) As DataSet
        Dim rs As New DataSet
        Return rs
    End Function

End Module
