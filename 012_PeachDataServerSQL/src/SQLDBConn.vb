' Wraps one database connection, either SQL Server or Access through OLE DB, and picks the
' provider from the first line of SQLConnection.ini, or from a fixed Access template for report
' databases. open builds a "kind#connection string" with getSQLConnectionString and opens the
' matching connection. getData and UpdateData then dispatch on that stored prefix to per-provider
' methods. Each provider method first rewrites Access-style SQL (wildcards, # dates, true/false,
' reserved column names) into the target dialect, then splits the text into separate statements.
' The SQL Server and OLE DB query paths return a DataSet with one table per statement; updates
' return False and leave the reason in ErrorMessage. Call open before any query, and close or
' Dispose afterwards.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Class SQLDBConn
    Implements IDisposable
    ''' <summary>
    ''' Typed as the common base so the same property can hold either a SqlConnection or an
    ''' OleDbConnection; the query and update methods pass it to provider-specific commands, so it
    ''' must match the prefix stored in strConn.
    ''' </summary>
    Public Property conn As Common.DbConnection      'database connection object

    ''' <summary>
    ''' Holds the provider prefix and the connection string joined by '#', for example
    ''' "sqlserver#Data Source=...", as returned by getSQLConnectionString; getData and UpdateData
    ''' read the part before the first '#' to pick a provider.
    ''' </summary>
    Public Property strConn As String = ""
    Public Property activeDB As String = ""   'name of database used by conn object to connect to dbServer
    Public Property activeDBDataPath As String = ""
    Public Property ErrorMessage As String = ""   'last error message logged
    ''' <summary>
    ''' Set only after a successful conn.Open and cleared by close; getData and UpdateData refuse to
    ''' run while it is False, and Dispose uses it to decide whether to close.
    ''' </summary>
    Public Property isOpen As Boolean = False
    Public Property maxInsertRows As Integer = 100         'Max number of records to insert a time
    Public Property testOnly As Boolean = False

    'ALL SQL CALLS SHOULD be routed via this module
    Public Sub New()
        ' When testOnly is True, SQL Server queries and updates turn "#tmpdb_" temp-table names
        ' into ordinary tmpdb_ tables and log every statement with its row count and elapsed time.
        testOnly = debugOnly      'this change the code to use the qa/test/tmpDB_pbs or tmpDB_PBSRPT database
    End Sub

    ''' <summary>
    ''' Returns True only when a SQL Server or OLE DB connection actually opened. Every other
    ''' outcome returns False with the reason in ErrorMessage, including the "!" messages from
    ''' getSQLConnectionString and exceptions thrown by Open.
    ''' </summary>
    Public Function open(DBLocation As String, Optional db As String = "") As Boolean
        Try
            strConn = getSQLConnectionString(DBLocation, db)
            ' A leading "!" is how getSQLConnectionString reports a bad or unreadable ini line, so
            ' the message is passed through unchanged. An empty result (no ini file) is not caught
            ' here and ends at the not-found message below.
            If Mid$(strConn, 1, 1) = "!" Then
                _errorMessage = strConn
                Return False
            End If
            If strConn.Split("#")(0) = "mysql" Then
            End If
            If strConn.Split("#")(0) = "sqlserver" Then
                conn = New Data.SqlClient.SqlConnection(strConn.Split("#")(1))
                conn.Open()
                ' activeDB is read back from the server after opening, so for SQL Server it
                ' reflects the catalog substituted from the folder name.
                _activeDB = conn.Database
                isOpen = True
                Return True
            End If
            If strConn.Split("#")(0) = "oledb" Then
                conn = New Data.OleDb.OleDbConnection(strConn.Split("#")(1))
                conn.Open()
                isOpen = True
                _activeDB = conn.Database
                Return True
            End If
            ' Reached for an empty string or for any prefix that did not open a connection above.
            _errorMessage = "Connection not found for :" & DBLocation & " " & db
            Return False
        Catch ex As Exception
            _errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the state that open set. If conn was never created, the failure happens inside the
    ''' Try, so the method returns False with the error text instead of throwing.
    ''' </summary>
    Public Function close() As Boolean
        Try
            conn.Close()
            isOpen = False
            _activeDB = ""
            _activeDBDataPath = ""
            Return True
        Catch ex As Exception
            _errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the "kind#connection string" for open from either a fixed Access template or the
    ''' first line of SQLConnection.ini. It returns "!message" on error and "" when the ini file is
    ''' absent, and sets the provider flags read elsewhere, such as isSQLServer, isMYSQL and
    ''' isOLEDB.
    ''' </summary>
    Friend Function getSQLConnectionString(DBLocation As String, Optional db As String = "") As String
        If DBLocation > "" Then
            DBLocation = Trim(DBLocation)
            ' Drops one trailing backslash so the later Split("\") yields the folder name as the
            ' last element rather than an empty string: "d:\data\shop1\" becomes "d:\data\shop1".
            If Mid$(DBLocation, Len(DBLocation), 1) = "\" Then
                DBLocation = Mid$(DBLocation, 1, Len(DBLocation) - 1)
            End If
        End If
        Dim myMessage As String
        Dim cs As String = ""

        ' A "./" prefix is relative to the application folder: "./data" becomes BaseDirectory &
        ' "data", and forward slashes are then turned into backslashes.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid$(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If

        Try
            ' Report databases always go to Access and never consult the ini file; a matching db
            ' name or any location containing "reports" selects this branch. The template's
            ' placeholder folder and file name are replaced by the setDBLcn result and by db.
            If LCase(db) = "peachrpt.mdb" Or LCase(db) = "pbz.mdb" Or LCase(db) = "myrptz.mdb" Or InStr(LCase(DBLocation), "reports") > 0 Then
                DBLocation = setDBLcn(LCase(DBLocation))
                myMessage = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=c:\pbsvb\pbs.mdb;Persist Security Info=False;"
                myMessage = myMessage.Replace("c:\pbsvb", DBLocation)
                myMessage = myMessage.Replace("pbs.mdb", db)
                isSQLServer = False
                isMYSQL = False
                isAccessOleDB = True
                cs = "oledb#" & myMessage
                Return cs
            End If

            ' Only the first line of the ini file is used. Opening with FileShare.ReadWrite lets
            ' the read succeed while another process has the file open for writing.
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
                Using io As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                    Using rdr As New System.IO.StreamReader(io)
                        myMessage = rdr.ReadLine
                    End Using
                End Using

                ' This test must come before the "data source" test, because an OLE DB string also
                ' contains "Data Source". The c:\pbsvb placeholder becomes the location, and
                ' pbs.mdb becomes db unless OleDBSingleDB keeps every caller on the one file.
                If InStr(LCase(myMessage), "oledb") > 0 Then
                    myMessage = myMessage.Replace("c:\pbsvb", DBLocation)
                    If Trim(db) > "" Then
                        If Not OleDBSingleDB Then myMessage = myMessage.Replace("pbs.mdb", db)
                    End If

                    isOLEDB = True
                    cs = "oledb#" & myMessage
                    Return cs
                End If

                ' A string mentioning port 3306 is taken as MySQL. The database name is the last
                ' folder of DBLocation, so "d:\data\shop1" gives "database=shop1"; "database = "
                ' is collapsed first so the case-insensitive replaceC can match "database=pbs".
                If InStr(LCase(myMessage), "3306") > 0 Then
                    Dim folder As String = DBLocation
                    If InStr(DBLocation, "\") > 0 Then
                        Dim parse() As String = DBLocation.Split("\")
                        folder = parse(parse.Length - 1)
                    End If
                    myMessage = myMessage.Replace("database = ", "database=")
                    myMessage = replaceC(myMessage, "database=pbs", "database=" & folder)
                    ' Also switches the shared PBS.dateFormat to year/month/day while MySQL is in
                    ' use.
                    PBS.dateFormat = "yyyy/MM/dd"
                    isMYSQL = True
                    cs = "mysql#" & myMessage
                    Return cs
                End If

                ' SQL Server: the default "catalog=master" is replaced by the folder name from
                ' DBLocation in the same way, so each data folder maps to a database of that name.
                ' With an empty DBLocation the catalog in the ini line is kept.
                If InStr(LCase(myMessage), "data source") > 0 Then
                    If DBLocation > "" Then
                        Dim folder As String = DBLocation
                        If InStr(DBLocation, "\") > 0 Then
                            Dim parse() As String = DBLocation.Split("\")
                            folder = parse(parse.Length - 1)
                        End If
                        myMessage = myMessage.Replace("catalog = ", "catalog=")
                        myMessage = replaceC(myMessage, "catalog=master", "catalog=" & folder)
                    End If
                    isSQLServer = True
                    cs = "sqlserver#" & myMessage
                    Return cs
                End If
                ' The ini line names none of the three recognised providers.
                Return "!Invalid Connection String"
            Else
                ' No ini file: open receives "" and reports the connection as not found.
                Return ""
            End If
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Routes a query to the provider method chosen by the prefix in strConn. Problems found here
    ''' come back as a DataSetName starting with "!", while the provider methods throw on SQL
    ''' errors, so callers need to handle both.
    ''' </summary>
    Public Function getData(strSQL As String, Optional strParameter As String = "") As DataSet
        Dim ds As New DataSet
        If Not isOpen Then
            ds.DataSetName = "!Connection not open ..."
        Else
            If _strConn.Split("#")(0) = "sqlserver" Then Return getSQLServerData(strSQL, strParameter)
            If _strConn.Split("#")(0) = "mysql" Then Return getmySqlData(strSQL, strParameter)
            If _strConn.Split("#")(0) = "oledb" Then Return getOledbData(strSQL, strParameter)
            ds.DataSetName = "!No Connection specified ..."
        End If
        Return ds
    End Function

    ''' <summary>
    ''' Rewrites Access-dialect SQL into T-SQL, then runs each "~~"-separated statement and adds its
    ''' first result table to the returned DataSet. The rewrites are plain text replacements, mostly
    ''' case-insensitive through replaceC; only the replaceOutsideQuotes steps leave quoted literals
    ''' alone.
    ''' </summary>
    Friend Function getSQLServerData(strSQL As String, Optional strParameter As String = "") As DataSet
        Dim sw As Stopwatch = New Stopwatch
        '#tmpdb_ identifies a temp table in the test database (tmpdb_pbs or tmpdb_pbsrpt) So they need to be directed to te right dbase==> to keep prod environment clean
        Dim ds As New DataSet
        Dim gSQL As String = strSQL
        If testOnly Then strSQL = replaceC(strSQL, "#tmpdb_", "tmpdb_")

        ' Booleans become bit literals only outside quoted text, so a string value 'true' is kept.
        strSQL = replaceOutsideQuotes(strSQL, "true", "1")
        strSQL = replaceOutsideQuotes(strSQL, "false", "0")
        ' Access uses * as the LIKE wildcard and T-SQL uses %. A lone '*' is parked as '^' so it
        ' survives the next two replacements and is restored afterwards: "like 'ab*'" becomes
        ' "like 'ab%'", while "= '*'" stays "= '*'".
        strSQL = strSQL.Replace("'*'", "'^'") '9/10/16 in case a user wants to do a find on a * ==> this can be tricky
        strSQL = strSQL.Replace("*'", "%'")
        strSQL = strSQL.Replace("'*", "'%")
        strSQL = strSQL.Replace("'^'", "'*'")
        ' Access date literals written as datevalue(#d#) lose the function name, and the "(#" and
        ' "#)" pairs become apostrophes, so the whole expression turns into 'd'.
        If InStr(LCase(strSQL), "datevalue") > 0 Then
            strSQL = replaceC(strSQL, "datevalue", "")
            strSQL = strSQL.Replace("(#", "'")
            strSQL = strSQL.Replace("#)", "'")
        End If
        ' Any remaining # outside quotes is an Access date delimiter and becomes an apostrophe.
        ' The whole step is skipped when the text contains "#tmp", so SQL Server temp-table names
        ' keep their #.
        If InStr(LCase(strSQL), "#tmpdb_TrnList") = 0 And InStr(LCase(strSQL), "#tmp") = 0 Then strSQL = replaceOutsideQuotes(strSQL, "#", "'")   'this is to protct #tmpdb_*** from being converted to normal SQL apostrope used to identify dates in MDB
        ' Access-only functions and keywords are mapped to SQL Server equivalents, and the "pbo."
        ' and "pbs." database prefixes are removed so names resolve in the connected catalog.
        strSQL = replaceC(strSQL, "first(", "min(")
        strSQL = replaceC(strSQL, "distinctrow", "distinct")
        strSQL = replaceC(strSQL, "pbo.", "")
        strSQL = replaceC(strSQL, "pbs.", "")
        ' Column names that are T-SQL reserved words (current, desc, group, primary) are bracketed
        ' only in the exact punctuation contexts listed, so "order by x desc" keeps its sort
        ' keyword.
        strSQL = replaceC(strSQL, ".current,", ".[current],")
        strSQL = replaceC(strSQL, ".current ", ".[current] ")
        strSQL = replaceC(strSQL, ",current,", ",[current],")
        strSQL = replaceC(strSQL, ", current,", ", [current],")
        strSQL = replaceC(strSQL, " as current,", " as [current],")
        strSQL = replaceC(strSQL, "val(qtyprice & '')", "convert(decimal, qtyprice)")
        strSQL = replaceC(strSQL, " primary ", " [primary] ")

        strSQL = replaceC(strSQL, ", desc,", ", [desc],")
        strSQL = replaceC(strSQL, ",desc,", ",[desc],")
        strSQL = replaceC(strSQL, ".desc,", ".[desc],")
        strSQL = replaceC(strSQL, ".desc ", ".[desc] ")
        strSQL = replaceC(strSQL, ".desc)", ".[desc])")

        strSQL = replaceC(strSQL, ", group,", ", [group],")
        strSQL = replaceC(strSQL, ",group,", ",[group],")
        strSQL = replaceC(strSQL, ".group,", ".[group],")
        strSQL = replaceC(strSQL, ".group ", ".[group] ")
        strSQL = replaceC(strSQL, ".group)", ".[group])")
        strSQL = replaceC(strSQL, "(group ", "([group] ")
        strSQL = replaceC(strSQL, "by group,", "by [group],")

        ' Parentheses around single table names are removed, and the MyRpt.MyRpt and MyRpt.tmpRpt
        ' qualifiers are reduced to the bare table name.
        strSQL = replaceC(strSQL, "(customer)", "customer")
        strSQL = replaceC(strSQL, "(product)", "product")
        strSQL = replaceC(strSQL, "(supplier)", "supplier")
        strSQL = replaceC(strSQL, "(pbstrans)", "pbstrans")
        strSQL = replaceC(strSQL, "(stktrans)", "stktrans")
        strSQL = replaceC(strSQL, "MyRpt.MyRpt", "MyRpt")
        strSQL = replaceC(strSQL, "MyRpt.tmpRpt", "tmpRpt")

        strSQL = replaceC(strSQL, "ucase(", "upper(")
        ' Comparisons with null become IS NOT NULL, since <> NULL never evaluates true under SQL
        ' Server's default ANSI_NULLS setting.
        strSQL = replaceC(strSQL, "<> null", "is not null")
        strSQL = replaceC(strSQL, "<>null", "is not null")

        Try
            Dim ss As String = strSQL
            ' Callers separate statements with "~~"; mapping it to Chr(179) and splitting on that
            ' character lets one call return several tables.
            ss = ss.Replace("~~", Chr(179))

            Dim arrSQL() As String = ss.Split(Chr(179))
            Dim objtypes As Integer = 0

            For Each sq As String In arrSQL
                If Trim(sq) > "" Then
                    Using cmd As New SqlClient.SqlCommand(Trim(sq), conn)
                        ' Tested on the untrimmed statement, so "sp_" must be the very first
                        ' characters with no leading spaces. Such procedures receive @srch as a
                        ' 20-character varchar from strParameter and @maxrec fixed at 100.
                        If Mid$(LCase(sq), 1, 3) = "sp_" Then 'Stored procedure has a parameter
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.Parameters.Add("@srch", SqlDbType.VarChar, 20).Value = strParameter : cmd.Parameters.Add("@maxrec", SqlDbType.Int).Value = 100
                        End If
                        If strParameter > "" Then
                        End If
                        Using sa As New SqlClient.SqlDataAdapter(cmd)
                            sw.Restart()
                            Dim Tds As New DataSet
                            ' objtypes counts only non-empty statements, so table names stay
                            ' consecutive (Items1, Items2) even when "~~" leaves blank pieces.
                            objtypes = objtypes + 1
                            sa.Fill(Tds, "Items" & Trim(Str(objtypes)))
                            ' Only the first table of each fill is copied into ds, so extra result
                            ' sets from one statement are dropped. Copy is needed because a
                            ' DataTable can belong to only one DataSet.
                            ds.Tables.Add(Tds.Tables(0).Copy)
                            ds.DataSetName = "PBSData"
                            sw.Stop()
                            Dim sLapse As String = Format(sw.ElapsedMilliseconds, "#,###,##0")
                            ' Logs the row count of the table just added, which is always the last
                            ' one in ds.
                            If testOnly Then Call LogSQL(sq, ds.Tables(ds.Tables.Count - 1).Rows.Count, sw.ElapsedMilliseconds)
                        End Using
                    End Using
                End If
            Next
            Return ds
        Catch ex As Exception
            ' The error is logged with the translated SQL and rethrown with a "getD:" prefix and
            ' that SQL, so the caller receives the exception rather than ds.
            ds.DataSetName = "!" & Mid$(ex.Message, 1, 250)
            Call LogError("function getD: strSQL= " & strSQL, ex.Message)
            Throw New Exception("getD:" & ex.Message & ":" & strSQL)
        End Try
    End Function

    ''' <summary>
    ''' Applies the MySQL rewrites: brackets to backticks, isnull to ifnull, iif to if, # dates
    ''' through mySQLDate, and TOP n to a trailing LIMIT n.
    ''' </summary>
    Friend Function getmySqlData(strSQL As String, Optional strParameter As String = "") As DataSet
        Dim ds As New DataSet
        strSQL = replaceOutsideQuotes(strSQL, "true", "1")
        strSQL = replaceOutsideQuotes(strSQL, "false", "0")
        strSQL = strSQL.Replace("*'", "%'")
        strSQL = strSQL.Replace("'*", "'%")
        strSQL = replaceC(strSQL, "isnull(", "ifnull(")
        strSQL = strSQL.Replace("[", "`")
        strSQL = strSQL.Replace("]", "`")
        ' Unlike replaceC, String.Replace is case-sensitive, so only lowercase "iif" and
        ' "datevalue" are converted on these lines.
        strSQL = strSQL.Replace("iif", "if")
        ' Dates in # delimiters are handed to mySQLDate first; any # still left outside "#tmp"
        ' names is then turned into an apostrophe below.
        If InStr(strSQL, "#") > 0 Then strSQL = mySQLDate(strSQL)
        If InStr(strSQL, "datevalue") > 0 Then
            strSQL = strSQL.Replace("datevalue", "")
            strSQL = strSQL.Replace("(#", "'")
            strSQL = strSQL.Replace("#)", "'")
        End If
        If InStr(LCase(strSQL), "#tmpdb_TrnList") = 0 And InStr(LCase(strSQL), "#tmp") = 0 Then strSQL = strSQL.Replace("#", "'")   'this is to protct #tmpdb_*** from being converted to normal SQL apostrope used to identify dates in MDB
        strSQL = strSQL.Replace("first(", "min(")
        ' Two passes collapse runs of up to four spaces into one, so the exact " count (" and "
        ' top " patterns further down can match.
        strSQL = strSQL.Replace("  ", " ")
        strSQL = strSQL.Replace("  ", " ")
        strSQL = strSQL.Replace("[", "`")
        strSQL = strSQL.Replace("]", "`")
        strSQL = strSQL.Replace(" count (", " count(")
        strSQL = strSQL.Replace(" Count (", " count(")
        strSQL = replaceC(strSQL, "pbo.", "")
        strSQL = replaceC(strSQL, "pbs.", "")
        strSQL = replaceC(strSQL, ".current,", ".`current`,")
        strSQL = replaceC(strSQL, ".current ", ".`current` ")
        strSQL = replaceC(strSQL, ",current,", ",`current`,")
        strSQL = replaceC(strSQL, ", current,", ", `current`,")
        strSQL = replaceC(strSQL, " as current,", " as `current`,")
        strSQL = replaceC(strSQL, "val(qtyprice & '')", "cast(qtyprice as decimal)")
        strSQL = strSQL.Replace(" primary,", " `primary`, ")

        strSQL = strSQL.Replace(", desc,", ", `desc`,")
        strSQL = strSQL.Replace(",desc,", ",`desc`,")
        strSQL = strSQL.Replace(".desc,", ".`desc`,")
        strSQL = strSQL.Replace(".desc ", ".`desc` ")
        strSQL = strSQL.Replace(".desc)", ".`desc`)")

        strSQL = strSQL.Replace(", group,", ", `group`,")
        strSQL = strSQL.Replace(",group,", ",`group`,")
        strSQL = strSQL.Replace(".group,", ".`group`,")
        strSQL = strSQL.Replace(".group ", ".`group` ")
        strSQL = strSQL.Replace(".group)", ".`group`)")
        strSQL = strSQL.Replace("by group,", "by `group`,")

        strSQL = strSQL.Replace("(customer)", "customer")
        strSQL = strSQL.Replace("(product)", "product")
        strSQL = strSQL.Replace("(supplier)", "supplier")
        strSQL = strSQL.Replace("(pbstrans)", "pbstrans")
        strSQL = strSQL.Replace("(stktrans)", "stktrans")
        strSQL = strSQL.Replace("MyRpt.MyRpt", "MyRpt")
        strSQL = strSQL.Replace("MyRpt.tmpRpt", "tmpRpt")

        strSQL = strSQL.Replace("ucase(", "upper(")
        Dim myRcds As String = ""
        ' Moves TOP to the end as LIMIT. The count is the third space-separated token, so the text
        ' must start "select top n": "select top 10 * from t" gives parse(2) = "10" and becomes
        ' "select * from t LIMIT 10".
        If InStr(strSQL, " top ") > 0 Then
            Dim parse() As String = strSQL.Split(" ")
            myRcds = parse(2)
            strSQL = replaceC(strSQL, " top " & myRcds, "")
            strSQL = strSQL & " LIMIT " & myRcds
        End If

        Try
            Dim ss As String = strSQL
            ss = ss.Replace("~~", Chr(179))

            Dim arrSQL() As String = ss.Split(Chr(179))
            Dim objtypes As Integer = 0

            For Each sq As String In arrSQL
                If Trim(sq) > "" Then
                End If
            Next

            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & Mid$(ex.Message, 1, 250)
            Call LogError("function getD: strSQL= " & strSQL, ex.Message)
            Throw New Exception("getD:" & ex.Message & ":" & strSQL)
        End Try
    End Function

    ''' <summary>
    ''' Prepares SQL for Access through OLE DB, adjusting only wildcards, booleans, first(),
    ''' database prefixes and reserved column names. It then fills one table per "~~"-separated
    ''' statement like getSQLServerData, but without stored-procedure parameters or timing.
    ''' </summary>
    Friend Function getOledbData(strSQL As String, Optional strParameter As String = "") As DataSet
        Dim ds As New DataSet
        strSQL = replaceOutsideQuotes(strSQL, "true", "1")
        strSQL = replaceOutsideQuotes(strSQL, "false", "0")
        strSQL = strSQL.Replace("*'", "%'")
        strSQL = strSQL.Replace("'*", "'%")
        strSQL = strSQL.Replace("first(", "min(")
        ' The pbo. and pbs. prefixes are stripped only in single-database mode; otherwise they are
        ' passed through to the provider unchanged.
        If OleDBSingleDB Then  '2/14/17 had to bypass since I alos need to run update queries in the SERVER config ==> I srevice only PBS data via DataServer 
            strSQL = replaceC(strSQL, "pbo.", "")
            strSQL = replaceC(strSQL, "pbs.", "")
        End If
        strSQL = replaceC(strSQL, "peachrpt.", "")
        strSQL = replaceC(strSQL, ".current,", ".[current],")
        strSQL = replaceC(strSQL, ".current ", ".[current] ")
        strSQL = replaceC(strSQL, ",current,", ",[current],")
        strSQL = replaceC(strSQL, ", current,", ", [current],")
        strSQL = replaceC(strSQL, " as current,", " as [current],")
        strSQL = replaceC(strSQL, ",value,", ",[value],")
        strSQL = replaceC(strSQL, ", value,", ", [value],")
        strSQL = strSQL.Replace(" primary,", " [primary], ")

        strSQL = strSQL.Replace(", desc,", ", [desc],")
        strSQL = strSQL.Replace(",desc,", ",[desc],")
        strSQL = strSQL.Replace(".desc,", ".[desc],")
        strSQL = strSQL.Replace(".desc ", ".[desc] ")
        strSQL = strSQL.Replace(".desc)", ".[desc])")

        strSQL = strSQL.Replace(", group,", ", [group],")
        strSQL = strSQL.Replace(",group,", ",[group],")
        strSQL = strSQL.Replace(".group,", ".[group],")
        strSQL = strSQL.Replace(".group ", ".[group] ")
        strSQL = strSQL.Replace(".group)", ".[group])")
        strSQL = strSQL.Replace("by group,", "by [group],")

        strSQL = strSQL.Replace("(customer)", "customer")
        strSQL = strSQL.Replace("(product)", "product")
        strSQL = strSQL.Replace("(supplier)", "supplier")
        strSQL = strSQL.Replace("(pbstrans)", "pbstrans")
        strSQL = strSQL.Replace("(stktrans)", "stktrans")
        strSQL = strSQL.Replace("MyRpt.MyRpt", "MyRpt")
        strSQL = strSQL.Replace("MyRpt.tmpRpt", "tmpRpt")

        strSQL = strSQL.Replace("ucase(", "upper(")

        Try
            Dim ss As String = strSQL
            ss = ss.Replace("~~", Chr(179))

            Dim arrSQL() As String = ss.Split(Chr(179))
            Dim objtypes As Integer = 0

            For Each sq As String In arrSQL
                If Trim(sq) > "" Then
                    Using cmd As New OleDbCommand(Trim(sq), conn)
                        Using sa As New OleDbDataAdapter(cmd)
                            Dim Tds As New DataSet
                            objtypes = objtypes + 1
                            sa.Fill(Tds, "Items" & Trim(Str(objtypes)))
                            ds.Tables.Add(Tds.Tables(0).Copy)
                            ds.DataSetName = "PBSData"
                        End Using
                    End Using
                End If
            Next

            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & Mid$(ex.Message, 1, 250)
            Call LogError("function getD: strSQL= " & strSQL, ex.Message)
            Throw New Exception("getD:" & ex.Message & ":" & strSQL)
        End Try
    End Function

    ''' <summary>
    ''' Runs action SQL through the provider named in strConn and returns True only when every
    ''' statement succeeded. Only the sqlserver and oledb prefixes reach an executor; any other
    ''' prefix, like a closed connection, is logged and returns False with a "!" message in
    ''' ErrorMessage.
    ''' </summary>
    Public Function UpdateData(strSQL As String) As Boolean
        If Not isOpen Then
            _errorMessage = "!No Connection Open"
            Call LogError("Function UpdateData: sql=" & strSQL, _errorMessage)
            Return False
        End If

        If _strConn.Split("#")(0) = "mysql" Then
        End If
        If _strConn.Split("#")(0) = "sqlserver" Then Return UpdateSQLServerData(strSQL)
        If _strConn.Split("#")(0) = "oledb" Then Return UpdateOLEDBData(strSQL)
        _errorMessage = "!No Connection Specified"
        Call LogError("Function UpdateData: sql=" & strSQL, _errorMessage)
        Return False
    End Function

    ''' <summary>
    ''' Statements may be separated by "~~" or by ";" outside quotes, and each is executed in order
    ''' with ExecuteNonQuery. A failure stops the batch and returns False with ErrorMessage set;
    ''' statements that already ran are not undone.
    ''' </summary>
    Friend Function UpdateOLEDBData(strSQL As String) As Boolean
        Try
            strSQL = strSQL.Replace("*'", "%'")
            strSQL = strSQL.Replace("'*", "'%")
            strSQL = strSQL.Replace("first(", "min(")
            If OleDBSingleDB Then  '2/14/17 had to bypass since I alos need to run update queries in the SERVER config ==> I srevice only PBS data via DataServer 
                strSQL = replaceC(strSQL, "pbo.", "")
                strSQL = replaceC(strSQL, "pbs.", "")
            End If
            strSQL = replaceC(strSQL, ".current,", ".[current],")
            strSQL = replaceC(strSQL, ".current ", ".[current] ")
            strSQL = replaceC(strSQL, ",current,", ",[current],")
            strSQL = replaceC(strSQL, ", current,", ", [current],")
            strSQL = replaceC(strSQL, " as current,", " as [current],")
            ' The regex brackets value after a comma only as a whole word, so a column such as
            ' ",valueDate" is left alone.
            strSQL = Regex.Replace(strSQL, ",value\b", ",[value]", RegexOptions.IgnoreCase)
            strSQL = replaceC(strSQL, ", value,", ", [value],")
            ' Access uses NOW() where SQL Server uses GETDATE(); UpdateSQLServerData does the
            ' reverse mapping.
            strSQL = replaceC(strSQL, "GETDATE()", "NOW()")
            strSQL = strSQL.Replace(" primary,", " [primary], ")

            Dim recs As Integer
            Dim ss As String = strSQL
            ss = ss.Replace("~~", Chr(179))
            ' Splitting on ";" only outside quotes keeps semicolons inside string values intact.
            ss = replaceOutsideQuotes(ss, ";", Chr(179))
            ss = replaceOutsideQuotes(ss, "\r\n", " ")

            Dim arrSQL() As String = ss.Split(Chr(179))

            For Each sq In arrSQL
                If Trim(sq) > "" Then
                    Using cmd As New OleDbCommand(Trim(sq), conn)
                        Try
                            recs = cmd.ExecuteNonQuery
                        Catch ex As Exception
                            ' A failing DROP TABLE is ignored, so dropping a table that may not
                            ' exist does not stop the batch; any other error aborts the remaining
                            ' statements.
                            If InStr(LCase(sq), "drop table") > 0 Then
                            Else
                                Throw New Exception(ex.Message)
                            End If
                        End Try
                    End Using
                End If
            Next
            Return True
        Catch ex As Exception
            _errorMessage = ex.Message
            Call LogError("Function UpdateD: sql=" & strSQL, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Translates Access-style action SQL to T-SQL and runs it as statements split on ";" followed
    ''' by a line break, each executed and timed separately. The first failing statement ends the
    ''' batch: its message is kept in ErrorMessage, logged with the full SQL, and False is returned.
    ''' </summary>
    Friend Function UpdateSQLServerData(strSQL As String) As Boolean
        Dim keepSQL As Boolean = True

        '#tmpdb_ identifies a temp table in the test database (tmpdb_pbs or tmpdb_pbsrpt) So they need to be directed to te right dbase==> to keep prod environment clean
        Try
            ' In test mode, explicit transaction commands return True without being sent, so later
            ' statements are not wrapped in a transaction. The match is against the whole string
            ' and ignores case.
            If testOnly Then
                strSQL = replaceC(strSQL, "#tmp", "tmp")
                If UCase(strSQL) = "BEGIN TRANSACTION" Then Return True
                If UCase(strSQL) = "COMMIT TRANSACTION" Then Return True
                If UCase(strSQL) = "ROLLBACK TRANSACTION" Then Return True
                strSQL = replaceC(strSQL, "#tmpdb_", "tmpdb_")
            End If

            strSQL = strSQL.Replace("'*'", "'^'") '9/10/16 in case a user wants to do a find on a * ==> this can be tricky
            strSQL = strSQL.Replace("*'", "%'")
            strSQL = strSQL.Replace("'*", "'%")
            strSQL = strSQL.Replace("'^'", "'*'")
            strSQL = strSQL.Replace("first(", "min(")
            ' Statements that mention a .mdf file keep their pbo. and pbs. prefixes; all others
            ' have them removed.
            If InStr(strSQL, ".mdf") = 0 Then  '2/14/17 had to bypass since I alos need to run update queries in the SERVER config ==> I srevice only PBS data via DataServer 
                strSQL = replaceC(strSQL, "pbo.", "")
                strSQL = replaceC(strSQL, "pbs.", "")
            End If
            ' Unlike the query path, booleans are replaced only directly after "=" or "= ", so
            ' other occurrences of true and false are left as written.
            strSQL = replaceC(strSQL, "=true", "=1")
            strSQL = replaceC(strSQL, "=false", "=0")
            strSQL = replaceC(strSQL, "= true", "= 1")
            strSQL = replaceC(strSQL, "= false", "= 0")
            strSQL = replaceC(strSQL, ".current,", ".[current],")
            strSQL = replaceC(strSQL, ".current ", ".[current] ")
            strSQL = replaceC(strSQL, ",current,", ",[current],")
            strSQL = replaceC(strSQL, ", current,", ", [current],")
            strSQL = replaceC(strSQL, " as current,", " as [current],")

            strSQL = replaceC(strSQL, ", desc,", ", [desc],")
            strSQL = replaceC(strSQL, ",desc,", ",[desc],")
            strSQL = replaceC(strSQL, ".desc,", ".[desc],")
            strSQL = replaceC(strSQL, ".desc ", ".[desc] ")
            strSQL = replaceC(strSQL, ".desc)", ".[desc])")

            strSQL = replaceC(strSQL, ", group,", ", [group],")
            strSQL = replaceC(strSQL, ",group,", ",[group],")
            strSQL = replaceC(strSQL, ".group,", ".[group],")
            strSQL = replaceC(strSQL, ".group ", ".[group] ")
            strSQL = replaceC(strSQL, ".group)", ".[group])")
            strSQL = replaceC(strSQL, "(group ", "([group] ")
            strSQL = replaceC(strSQL, "by group,", "by [group],")

            ' Whole-word regex, so ",value" and ", value" are bracketed but ",values" or ",valueX"
            ' are not.
            strSQL = Regex.Replace(strSQL, ",value\b", ",[value]", RegexOptions.IgnoreCase)
            strSQL = Regex.Replace(strSQL, ", value\b", ", [value]", RegexOptions.IgnoreCase)
            strSQL = replaceC(strSQL, "NOW()", "GETDATE()")
            strSQL = strSQL.Replace(" primary,", " [primary], ")

            If InStr(LCase(strSQL), "#tmpdb_TrnList") = 0 And InStr(LCase(strSQL), "#tmp") = 0 Then strSQL = replaceOutsideQuotes(strSQL, "#", "'")
            Dim ss As String = strSQL
            ' Only ";" followed by CRLF splits statements, so several statements on one line stay
            ' together and are sent as one command.
            If keepSQL Then ss = ss.Replace(";" & vbCrLf, ";" & Chr(179))
            Dim arrSQL() As String = ss.Split(Chr(179))
            Dim strResult(arrSQL.Length) As String      'this is a little larger since we add the total elapsed time at the end

            Dim recs As Integer
            Dim i As Integer = 0
            Dim tRows As Integer = 0
            Dim TimeLapse As Double = 0

            For Each sq In arrSQL
                If Trim(sq) > "" Then
                    sq = Trim(sq)
                    If Microsoft.VisualBasic.Right(sq, 1) <> ";" Then sq = sq & ";"    'needed to execute a batch of sql commands seperated by ";"
                    Dim sw As Stopwatch = New Stopwatch
                    sw.Start()
                    Using cmd As New SqlClient.SqlCommand(Trim(sq), conn)
                        Try
                            recs = cmd.ExecuteNonQuery
                        Catch ex As Exception
                            _errorMessage = ex.Message
                            Throw New Exception(_errorMessage)
                        End Try
                    End Using
                    sw.Stop()
                    If testOnly Then Call LogSQL(sq, recs, sw.ElapsedMilliseconds)
                    ' ExecuteNonQuery returns -1 for statements with no affected-row count, such
                    ' as DDL, so only positive counts go into the total.
                    If recs > 0 Then tRows = tRows + recs
                    TimeLapse = TimeLapse + sw.ElapsedMilliseconds
                    If keepSQL Then strResult(i) = "Rows:" & recs & " Duration: " & sw.ElapsedMilliseconds & " sql: " & arrSQL(i) Else strResult(i) = arrSQL(i)
                    i = i + 1
                End If
            Next
            strResult(arrSQL.Length) = "Rows: " & tRows & " Duration: " & TimeLapse & " Total"
            Return True
        Catch ex As Exception
            _errorMessage = ex.Message
            Call LogError("Function UpdateD: sql=" & strSQL, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies MySQL-oriented rewrites, such as isnull to ifnull and GETDATE() to NOW(), and splits
    ''' the text into statements on "~~".
    ''' </summary>
    Friend Function UpdateMySQLData(strSQL As String) As Boolean
        '#tmpdb_ identifies a temp table in the test database (tmpdb_pbs or tmpdb_pbsrpt) So they need to be directed to te right dbase==> to keep prod environment clean
        Try
            strSQL = replaceC(strSQL, "isnull(", "ifnull(")
            strSQL = replaceC(strSQL, "[", "`")
            strSQL = replaceC(strSQL, "]", "`")
            strSQL = replaceC(strSQL, "'", "`")
            strSQL = replaceC(strSQL, "GETDATE()", "NOW()")
            strSQL = strSQL.Replace("*'", "%'")
            strSQL = strSQL.Replace("'*", "'%")
            strSQL = strSQL.Replace("first(", "min(")
            strSQL = replaceC(strSQL, "pbo.", "")
            strSQL = replaceC(strSQL, "pbs.", "")
            strSQL = replaceC(strSQL, ".current,", ".[current],")
            strSQL = replaceC(strSQL, ".current ", ".[current] ")
            strSQL = replaceC(strSQL, ",current,", ",[current],")
            strSQL = replaceC(strSQL, ", current,", ", [current],")
            strSQL = replaceC(strSQL, " as current,", " as [current],")
            strSQL = replaceC(strSQL, ",value", ",[value]")
            strSQL = replaceC(strSQL, ", value", ", [value]")

            Dim ss As String = strSQL
            ss = ss.Replace("~~", Chr(179))

            Dim arrSQL() As String = ss.Split(Chr(179))

            For Each sq In arrSQL
                If Trim(sq) > "" Then
                End If
            Next
            Return True
        Catch ex As Exception
            _errorMessage = ex.Message
            Call LogError("Function UpdateD: sql=" & strSQL, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps a column or expression so nulls read as 0. With isOLEDB set, "qty" becomes "IIF(qty is
    ''' not null,qty,0)" for Access; otherwise it becomes "ISNull(qty,0)". The argument is
    ''' concatenated as text, so it must already be valid SQL.
    ''' </summary>
    Friend Function NtoZ(strValue As Object) As String
        If isOLEDB Then
            Return "IIF(" & strValue & " is not null," & strValue & ",0)"
        Else
            Return "ISNull(" & strValue & ",0)"
        End If
    End Function

    ''' <summary>
    ''' Replaces every occurrence case-insensitively through CompareMethod.Text: replaceC("from
    ''' PBS.customer", "pbs.", "") gives "from customer". The replacement text is inserted exactly
    ''' as given, so matched capitals are not preserved.
    ''' </summary>
    Function replaceC(strCMD As String, strFrom As String, strTO As String) As String
        Return Replace(strCMD, strFrom, strTO, , , CompareMethod.Text)
    End Function

    ''' <summary>
    ''' Closes only an open connection; close catches its own errors, so a failed close does not
    ''' raise from Dispose.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If isOpen Then close()
    End Sub
End Class
