' Runs a small database access layer for one program: each SQL string is written in one common
' dialect, with # date literals, * wildcards, true/false, iif, top and pbs./pbo. prefixes, and is
' rewritten for MySQL, SQL Server or an OLE DB source before it runs. getSQLConnectionString reads
' the first line of SQLConnection.ini, or picks an Access file by name, and returns a
' "kind#connection" string; getD and UpdateD split off the kind and dispatch on it. That lookup
' also sets the shared isMYSQL, isSQLServer and isOLEDB flags, which dateFmt, NtoZ and fieldDlm
' read later, so it has to run before them. The rest are helpers for logging with retries,
' delimited-string tables, rounding, value parsing, quoting and payment codes.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Threading


Module PBS

    'Global Variables
    Public errorMessage As String
    ''' <summary>
    ''' These are single-character separators for tables flattened into strings; getO and putO split
    ''' the header and rows on splitColumns, so a value that itself holds that character would shift
    ''' every later column.
    ''' </summary>
    Public splitTables As String = Chr(149)
    Public splitColumns As String = Chr(151)
    Public splitRows As String = Chr(155)
    ''' <summary>
    ''' setDBOpenString inserts this into inline database references, and LogError masks the same
    ''' "PWD=" text in messages, so both rely on this one value.
    ''' </summary>
    Public dbPwd As String = "<db-password>"
    ''' <summary>
    ''' getSQLConnectionString switches this to year-first when it finds a MySQL connection; dateFmt
    ''' uses its own fixed formats and does not read this field.
    ''' </summary>
    Public dateFormat As String = "dd/MMM/yyyy"
    ''' <summary>
    ''' These flags are only ever set to True here, by getSQLConnectionString or isSQLConnection,
    ''' and nothing in this module resets them, so they show which backend has been detected; before
    ''' either call all are False.
    ''' </summary>
    Public isMYSQL As Boolean = false
    Public isSQLServer As Boolean = false
    Public isOLEDB As Boolean = false
    Public isAccessOleDB As Boolean = false
    ''' <summary>
    ''' When True, the OLE DB paths drop pbo. and pbs. prefixes so every table resolves in one file,
    ''' and getSQLConnectionString keeps the file named in the ini line rather than substituting the
    ''' db argument.
    ''' </summary>
    Public OleDBSingleDB As Boolean = True
    Public cmdSep As String = ";"
    '--------------------------------------------------------
    Friend Function readFile(filename As String) As String
        ' A missing file yields an empty string instead of an error; otherwise the whole file is
        ' read in one call.
        Dim strResponse As String = ""
        If (System.IO.File.Exists(filename)) Then
            Dim Mainstream As System.IO.StreamReader = System.IO.File.OpenText(filename)
            strResponse = Mainstream.ReadToEnd()
            Mainstream.Close()
        End If
        Return strResponse
    End Function
    Friend Function dateFmt(ByVal dtDate As Date) As String
        ' The branches are checked in order OLE DB, SQL Server, MySQL: OLE DB gets a #-delimited
        ' literal, SQL Server a quoted day-month-name-year text and MySQL a quoted year/month/day
        ' text. If no flag is set yet, a text starting with "!" comes back and would end up inside
        ' the SQL.
        If isOLEDB Then
            Return "#" & dtDate.ToString("dd/MMM/yyyy") & "#"
        ElseIf isSQLServer Then
            Return "'" & dtDate.ToString("dd/MMM/yyyy") & "'"
        ElseIf isMYSQL Then
            Return "'" & dtDate.ToString("yyyy/MM/dd") & "'"
        End If
        Return "!Date Format (dateFmt) Not Found"

    End Function
    Friend Function getD(strSQL As String, DBLocation As String, Optional db As String = "") _
                         As DataSet
        ' The connection text has the form "kind#connection". The first piece picks the backend,
        ' and only the text between the first and second "#" is passed on as the connection
        ' string.
        Dim SQLConnectionString As String = getSQLConnectionString(DBLocation, db)
        If (SQLConnectionString.Split("#")(0) = "mysql") Then
            Return getmySqlD(strSQL, SQLConnectionString.Split("#")(1))
        ElseIf (SQLConnectionString.Split("#")(0) = "sqlserver") Then
            Return getSQLServerD(strSQL, SQLConnectionString.Split("#")(1))
        ElseIf (SQLConnectionString.Split("#")(0) = "oledb") Then
            Return getOledbD(strSQL, SQLConnectionString.Split("#")(1))
        End If
        ' An empty, "!Invalid…" or "!exception" connection result lands here; the dataset has no
        ' tables and its name starts with "!", the error marker this module also uses in other
        ' results.
        Dim rtnDS As New DataSet
        rtnDS.DataSetName = "!No Connection Specified"
        Return rtnDS
    End Function
    ' Replaces what the pattern matches (in any case) in SQL text, leaving quoted literals as they are.
    Friend Function replaceOutsideQuotes(strSQL As String, pattern As String, replacement As String) As String
        ' At each position the regex tries a whole single-quoted literal first, so text inside
        ' quotes is matched as one unit and returned unchanged; only a match of the pattern itself
        ' is swapped. The pattern is a regular expression, so callers must escape special
        ' characters, as the "\r\n" caller does.
        Return Regex.Replace(strSQL, "'[^']*'|" & pattern, Function(m) If(m.Value.StartsWith("'"), m.Value, replacement), RegexOptions.IgnoreCase)
    End Function
    Friend Function getOledbD(strSQL As String, SQLConnectionString As String) As DataSet
        Dim rtnDS As New DataSet
        ' This replaces every occurrence of "true" and "false" in any case outside quoted text,
        ' including those inside longer words.
        strSQL = replaceOutsideQuotes(strSQL, "true", "1")
        strSQL = replaceOutsideQuotes(strSQL, "false", "0")
        ' Access-style * wildcards at the start or end of a quoted literal become %, e.g. like
        ' '*ab*' becomes like '%ab%'; a * in the middle of a literal is left alone.
        strSQL = strSQL.Replace("*'", "%'")
        strSQL = strSQL.Replace("'*", "'%")
        ' String.Replace is case-sensitive, so only lower-case "first(" is turned into min(;
        ' "First(" passes through as written.
        strSQL = strSQL.Replace("first(", "min(")

        If OleDBSingleDB Then
            ' Replace with start 1, count -1 and vbTextCompare removes every occurrence, in any
            ' case, of the schema prefix, so "PBS.Customer" becomes "Customer".
            strSQL = Replace(strSQL, "pbo.", "", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, "pbs.", "", 1, -1, vbTextCompare)
        End If
        strSQL = Replace(strSQL, "peachrpt.", "", 1, -1, vbTextCompare)
        ' Reserved words are bracketed only in the listed comma, dot, space and alias contexts,
        ' e.g. "t.current," becomes "t.[current],"; the same word in any other position, such as
        ' right before FROM, is left as written.
        strSQL = Replace(strSQL, ".current,", ".[current],", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ".current ", ".[current] ", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ",current,", ",[current],", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ", current,", ", [current],", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, " as current,", " as [current],", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ",value,", ",[value],", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ", value,", ", [value],", 1, -1, vbTextCompare)
        ' From here on the replacements are case-sensitive, so "Desc" or "GROUP" in other casing
        ' is not bracketed, and "by group" at the very end of the text, with no comma after it, is
        ' not caught.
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
        ' Unwraps table names written in parentheses, so "from (customer)" becomes "from
        ' customer".
        strSQL = strSQL.Replace("(customer)", "customer")
        strSQL = strSQL.Replace("(product)", "product")
        strSQL = strSQL.Replace("(supplier)", "supplier")
        strSQL = strSQL.Replace("(pbstrans)", "pbstrans")
        strSQL = strSQL.Replace("(stktrans)", "stktrans")
        ' Collapses a doubled report prefix so "MyRpt.MyRpt" and "MyRpt.tmpRpt" refer to the table
        ' directly.
        strSQL = strSQL.Replace("MyRpt.MyRpt", "MyRpt")
        strSQL = strSQL.Replace("MyRpt.tmpRpt", "tmpRpt")
        strSQL = strSQL.Replace("ucase(", "upper(")


        Try
            Dim cmds() As String
            Dim cmdNdx As Integer
            Dim cmdText As String = strSQL
            ' "~~" separates statements in one call. It is first mapped to Chr(179) and the text
            ' is split on that character, so a literal Chr(179) already in the SQL also acts as a
            ' separator.
            cmdText = cmdText.Replace("~~", Chr(179))
            cmds = cmdText.Split(Chr(179))
            cmdNdx = 0
            Using DBMYSQLConnection As New OleDbConnection(SQLConnectionString)
                DBMYSQLConnection.Open()
                For Each cmd As String In cmds
                    ' Blank pieces, such as a trailing "~~", are skipped and do not advance
                    ' cmdNdx, so the result tables are named Items1, Items2, … with no gaps.
                    If Trim(cmd) > "" Then
                        Using cmmd As New OleDbCommand(Trim(cmd), DBMYSQLConnection)
                            Using da As New OleDbDataAdapter(cmmd)
                                Dim dt As New DataSet
                                cmdNdx = cmdNdx + 1
                                ' Each statement fills a fresh DataSet, and its table is copied
                                ' into rtnDS because a DataTable can belong to only one DataSet at
                                ' a time.
                                da.Fill(dt, "Items" & Trim(Str(cmdNdx)))
                                rtnDS.Tables.Add(dt.Tables(0).Copy)
                                ' The name is set only once a table has been added; if every piece
                                ' was blank, the dataset keeps the framework's default name and
                                ' has no tables.
                                rtnDS.DataSetName = "PBSData"
                            End Using
                        End Using
                    End If
                Next
                DBMYSQLConnection.Close()
            End Using

            Return rtnDS
        Catch ex As Exception
            ' Any failure on any statement discards the tables gathered so far. The full SQL is
            ' logged, and a new exception carrying "getD:", the message and the rewritten SQL is
            ' raised to the caller.
            rtnDS.DataSetName = "!" & Mid(ex.Message, 1, 250)
            LogError("function getD: strSQL= " & strSQL, ex.Message)
            Throw New Exception("getD:" & ex.Message & ":" & strSQL)
        End Try

    End Function
    ''' <summary>
    ''' Follows the same flow as getOledbD: a fixed chain of text rewrites for SQL Server syntax,
    ''' then "~~"-separated statements each filled into an ItemsN table on one connection, with
    ''' failures logged and rethrown.
    ''' </summary>
    Friend Function getSQLServerD(strSQL As String, SQLConnectionString As String) As DataSet
        Dim rtnDS As New DataSet
        strSQL = replaceOutsideQuotes(strSQL, "true", "1")
        strSQL = replaceOutsideQuotes(strSQL, "false", "0")
        strSQL = strSQL.Replace("*'", "%'")
        strSQL = strSQL.Replace("'*", "'%")
        ' Only lower-case "datevalue" is detected. For datevalue(#X#), removing the word leaves
        ' (#X#), "(#" becomes a quote giving 'X#), and "#)" becomes a quote giving 'X', a plain
        ' quoted literal.
        If InStr(strSQL, "datevalue", vbBinaryCompare) > 0 Then
            strSQL = strSQL.Replace("datevalue", "")
            strSQL = strSQL.Replace("(#", "'")
            strSQL = strSQL.Replace("#)", "'")
        End If
        ' Every remaining "#" outside string literals becomes a quote.
        strSQL = replaceOutsideQuotes(strSQL, "#", "'")
        ' The case-sensitive chain below matches the OLE DB path. Here pbo. and pbs. are always
        ' removed, because no single-database option applies to SQL Server.
        strSQL = strSQL.Replace("first(", "min(")
        strSQL = Replace(strSQL, "pbo.", "", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, "pbs.", "", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ".current,", ".[current],", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ".current ", ".[current] ", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ",current,", ",[current],", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ", current,", ", [current],", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, " as current,", " as [current],", 1, -1, vbTextCompare)
        ' Converts the Access idiom of forcing a number from text into an explicit decimal
        ' conversion; only this exact spelling, in any case, is matched.
        strSQL = Replace(strSQL, "val(qtyprice & '')", "convert(decimal, qtyprice)", 1, -1, vbTextCompare)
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
            Dim cmds() As String
            Dim cmdNdx As Integer
            Dim cmdText As String = strSQL
            cmdText = cmdText.Replace("~~", Chr(179))
            cmds = cmdText.Split(Chr(179))
            cmdNdx = 0
            Using DBMYSQLConnection As New SqlClient.SqlConnection(SQLConnectionString)
                DBMYSQLConnection.Open()
                For Each cmd As String In cmds
                    If Trim(cmd) > "" Then
                        Using cmmd As New SqlCommand(Trim(cmd), DBMYSQLConnection)
                            Using da As New SqlClient.SqlDataAdapter(cmmd)
                                Dim dt As New DataSet
                                cmdNdx = cmdNdx + 1
                                da.Fill(dt, "Items" & Trim(Str(cmdNdx)))
                                rtnDS.Tables.Add(dt.Tables(0).Copy)
                                rtnDS.DataSetName = "PBSData"
                            End Using
                        End Using
                    End If
                Next
                DBMYSQLConnection.Close()
            End Using

            Return rtnDS
        Catch ex As Exception
            rtnDS.DataSetName = "!" & Mid(ex.Message, 1, 250)
            LogError("function getD: strSQL= " & strSQL, ex.Message)
            Throw New Exception("getD:" & ex.Message & ":" & strSQL)
        End Try

    End Function
    ''' <summary>
    ''' Rewrites the common dialect for MySQL: quoting, functions, dates and TOP are translated in a
    ''' fixed order before the text is split on "~~".
    ''' </summary>
    Friend Function getmySqlD(strSQL As String, SQLConnectionString As String) As DataSet
        Dim rtnDS As New DataSet
        strSQL = replaceOutsideQuotes(strSQL, "true", "1")
        strSQL = replaceOutsideQuotes(strSQL, "false", "0")
        strSQL = strSQL.Replace("*'", "%'")
        strSQL = strSQL.Replace("'*", "'%")
        ' isnull( becomes ifnull( in any case, and square-bracket identifiers become back-quoted,
        ' the MySQL identifier quote.
        strSQL = Replace(strSQL, "isnull(", "ifnull(", 1, -1, vbTextCompare)
        strSQL = strSQL.Replace("[", "`")
        strSQL = strSQL.Replace("]", "`")
        ' This replace is case-sensitive and not limited to whole words, so every lower-case "iif"
        ' becomes "if".
        strSQL = strSQL.Replace("iif", "if")
        ' mySQLDate has to run while the # delimiters are still present, since it finds dates by
        ' splitting on "#"; afterwards every remaining # becomes a single quote.
        If InStr(strSQL, "#", vbBinaryCompare) > 0 Then strSQL = mySQLDate(strSQL)
        If InStr(strSQL, "datevalue", vbBinaryCompare) > 0 Then
            strSQL = strSQL.Replace("datevalue", "")
            strSQL = strSQL.Replace("(#", "'")
            strSQL = strSQL.Replace("#)", "'")
        End If
        strSQL = strSQL.Replace("#", "'")
        strSQL = strSQL.Replace("first(", "min(")
        ' Two passes shrink a run of up to four spaces to one, e.g. four spaces become two and
        ' then one, which lets the " count (" patterns below match.
        strSQL = strSQL.Replace("  ", " ")
        strSQL = strSQL.Replace("  ", " ")
        strSQL = strSQL.Replace("[", "`")
        strSQL = strSQL.Replace("]", "`")
        strSQL = strSQL.Replace(" count (", " count(")
        strSQL = strSQL.Replace(" Count (", " count(")
        strSQL = Replace(strSQL, "pbo.", "", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, "pbs.", "", 1, -1, vbTextCompare)
        ' The same reserved-word contexts as the other paths are used, but wrapped in back quotes
        ' for MySQL.
        strSQL = Replace(strSQL, ".current,", ".`current`,", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ".current ", ".`current` ", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ",current,", ",`current`,", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, ", current,", ", `current`,", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, " as current,", " as `current`,", 1, -1, vbTextCompare)
        strSQL = Replace(strSQL, "val(qtyprice & '')", "cast(qtyprice as decimal)", 1, -1, vbTextCompare)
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

        Dim iTop As String = ""
        ' Only lower-case " top " is found, and the limit is taken as the third space-separated
        ' word: "select top 10 * from t" gives iTop = "10", the text becomes "select * from t",
        ' and " LIMIT 10" is appended at the very end.
        If InStr(strSQL, " top ", vbBinaryCompare) > 0 Then
            Dim sql() As String = strSQL.Split(" "c)
            iTop = sql(2)
            strSQL = Replace(strSQL, " top " & iTop, "", 1, -1, vbTextCompare)
            strSQL = strSQL & " LIMIT " & iTop
        End If
        Try
            Dim cmds() As String
            Dim cmdNdx As Integer
            Dim cmdText As String = strSQL
            cmdText = cmdText.Replace("~~", Chr(179))
            cmds = cmdText.Split(Chr(179))
            cmdNdx = 0
            Return rtnDS
        Catch ex As Exception
            rtnDS.DataSetName = "!" & Mid(ex.Message, 1, 250)
            LogError("function getD: strSQL= " & strSQL, ex.Message)
            Throw New Exception("getD:" & ex.Message & ":" & strSQL)
        End Try

    End Function
    ''' <summary>
    ''' Opens a separate OLE DB connection from the connection text of getSQLConnectionString and
    ''' returns the named schema collection. The restriction array has four slots; only the third is
    ''' filled, with tableName when given, so every other slot is unrestricted.
    ''' </summary>
    Friend Function getOLEDBSchema(ByVal dbLocation As String, db As String, collectionname As String, tableName As String) As DataTable
        Dim SQLConnectionString As String
        SQLConnectionString = getSQLConnectionString(dbLocation, db)
        Dim connString As String = SQLConnectionString.Split("#"c)(1)
        Using cn As New System.Data.OleDb.OleDbConnection(connString)

            'Pass limiter values for Schema.
            Dim x As String()
            cn.Open()
            If tableName > "" Then
                x = New String() {Nothing, Nothing, tableName, Nothing}
            Else : x = New String() {Nothing, Nothing, Nothing, Nothing}
            End If
            Dim schemaTable As DataTable = cn.GetSchema(collectionname, x)
            cn.Close()
            Return schemaTable
        End Using

    End Function
    ''' <summary>
    ''' Splits the text on "#", so date literals land at odd positions. Any piece with exactly two
    ''' "/" is parsed by CDate under the current culture and rewritten as yyyy/MM/dd, and then the
    ''' pieces are joined back with "#", so the delimiters stay in place.
    ''' </summary>
    Public Function mySQLDate(ByVal sDate As String) As String

        Dim dates() As String
        dates = sDate.Split("#"c)
        ' loop thru each of the dates and if they contain "/" then convert them
        Dim i As Integer
        Dim dt As Date
        For i = 0 To dates.Length - 1
            If dates(i).Split("/"c).Length = 3 Then
                dt = CDate(dates(i))
                dates(i) = Format(dt, "yyyy/MM/dd")
            End If
        Next
        sDate = Join(dates, "#")
        Return sDate
    End Function
    ''' <summary>
    ''' Uses the same "kind#connection" dispatch as getD. When no backend matches, the message is
    ''' stored in errorMessage, logged, and -1 is returned instead of an exception being raised.
    ''' </summary>
    Friend Function UpdateD(strSQL As String, DBLocation As String, Optional db As String = "") As Integer
        Dim SQLConnectionString As String = getSQLConnectionString(DBLocation, db)
        If (SQLConnectionString.Split("#"c)(0) = "mysql") Then
            Return UpdateMySQLD(strSQL, SQLConnectionString.Split("#"c)(1))
        ElseIf (SQLConnectionString.Split("#"c)(0) = "sqlserver") Then
            Return UpdateSQLServerD(strSQL, SQLConnectionString.Split("#"c)(1))
        ElseIf (SQLConnectionString.Split("#"c)(0) = "oledb") Then  'OLEDB Connection string
            Return UpdateOLEDBD(strSQL, SQLConnectionString.Split("#"c)(1))
        End If
        errorMessage = "!No Connection Specified"
        LogError("Function UpdateD: sql=" & strSQL, errorMessage)
        Return -1
    End Function
    ''' <summary>
    ''' Returns the affected-row count of the last statement run, or -1 after any failure, which is
    ''' also stored in errorMessage and logged.
    ''' </summary>
    Friend Function UpdateOLEDBD(ByVal strSQL As String, ByVal SQLConnectionString As String) As Integer
        Dim rtn As Integer
        Try
            strSQL = strSQL.Replace("*'", "%'")
            strSQL = strSQL.Replace("'*", "'%")
            strSQL = strSQL.Replace("first(", "min(")

            If OleDBSingleDB Then
                strSQL = Replace(strSQL, "pbo.", "", 1, -1, vbTextCompare)
                strSQL = Replace(strSQL, "pbs.", "", 1, -1, vbTextCompare)
            End If
            strSQL = Replace(strSQL, ".current,", ".[current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ".current ", ".[current] ", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ",current,", ",[current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ", current,", ", [current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, " as current,", " as [current],", 1, -1, vbTextCompare)
            ' The word boundary brackets ",value" only when a whole word follows, so ",valueDate"
            ' is left as written.
            strSQL = Regex.Replace(strSQL, ",value\b", ",[value]", RegexOptions.IgnoreCase)
            strSQL = Replace(strSQL, ", value,", ", [value],", 1, -1, vbTextCompare)
            ' Translates the SQL Server current-time function into the Access one;
            ' UpdateSQLServerD does the reverse.
            strSQL = Replace(strSQL, "GETDATE()", "NOW()", 1, -1, vbTextCompare)
            strSQL = strSQL.Replace(" primary,", " [primary], ")      'field name is a reserved word
            Dim cmds() As String
            Dim cmdText As String = strSQL
            cmdText = cmdText.Replace("~~", Chr(179))
            ' Besides "~~", this path also splits on ";"; a line break is a space, so a statement may
            ' run over several lines. A ";" or line break inside a quoted value is kept. Blank
            ' pieces are skipped.
            cmdText = replaceOutsideQuotes(cmdText, ";", Chr(179))
            ' The pattern is a regex, so "\r\n" matches a CR LF pair; a bare LF is not turned into
            ' a space.
            cmdText = replaceOutsideQuotes(cmdText, "\r\n", " ")
            cmds = cmdText.Split(Chr(179))
            Using DBMYSQLConnection As New OleDbConnection(SQLConnectionString)
                DBMYSQLConnection.Open()
                For Each cmd As String In cmds
                    If Trim(cmd) > "" Then
                        Using cmmd As New OleDbCommand(Trim(cmd), DBMYSQLConnection)
                            Try
                                ' rtn is overwritten on each statement, so with several statements
                                ' only the last count is returned.
                                rtn = cmmd.ExecuteNonQuery()
                            Catch e As Exception
                                ' A failing statement that contains "drop table" is ignored and
                                ' the loop goes on, so dropping a table that does not exist does
                                ' not stop the batch; any other failure ends the loop.
                                If (InStr(LCase(cmd), "drop table") > 0) Then
                                Else
                                    Throw New Exception(e.Message)
                                End If
                            End Try
                        End Using
                    End If
                Next
                DBMYSQLConnection.Close()
            End Using
            Return rtn
        Catch ex As Exception
            errorMessage = ex.Message
            LogError("Function UpdateD: sql=" & strSQL, ex.Message)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Applies rewrites like the OLE DB update path but for SQL Server, then runs each "~~" piece
    ''' on one connection. Any failure stops the remaining pieces and returns -1.
    ''' </summary>
    Friend Function UpdateSQLServerD(ByVal strSQL As String, ByVal SQLConnectionString As String) As Integer
        Dim rtn As Integer
        Try
            strSQL = strSQL.Replace("*'", "%'")
            strSQL = strSQL.Replace("'*", "'%")
            strSQL = strSQL.Replace("first(", "min(")
            strSQL = Replace(strSQL, "pbo.", "", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, "pbs.", "", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ".current,", ".[current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ".current ", ".[current] ", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ",current,", ",[current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ", current,", ", [current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, " as current,", " as [current],", 1, -1, vbTextCompare)
            ' Both regexes bracket "value" as a whole word after a comma, with or without a space.
            strSQL = Regex.Replace(strSQL, ",value\b", ",[value]", RegexOptions.IgnoreCase)
            strSQL = Regex.Replace(strSQL, ", value\b", ", [value]", RegexOptions.IgnoreCase)
            strSQL = Replace(strSQL, "NOW()", "GETDATE()", 1, -1, vbTextCompare)
            strSQL = strSQL.Replace(" primary,", " [primary], ")      'field name is a reserved word
            Dim cmds() As String
            Dim cmdText As String = strSQL
            cmdText = cmdText.Replace("~~", Chr(179))
            cmds = cmdText.Split(Chr(179))

            Using DBMYSQLConnection As New SqlClient.SqlConnection(SQLConnectionString)
                DBMYSQLConnection.Open()
                For Each cmd As String In cmds
                    If Trim(cmd) > "" Then
                        Using cmmd As New SqlCommand(Trim(cmd), DBMYSQLConnection)
                            ' As in the OLE DB path, rtn holds the count of the last statement
                            ' only.
                            rtn = cmmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
                DBMYSQLConnection.Close()
            End Using
            Return rtn
        Catch ex As Exception
            errorMessage = ex.Message
            LogError("Function UpdateD: sql=" & strSQL, ex.Message)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Applies MySQL-style rewrites, isnull to ifnull and bracket to back quote, to update text and
    ''' splits it on "~~", with failures logged and -1 returned.
    ''' </summary>
    Friend Function UpdateMySQLD(ByVal strSQL As String, ByVal SQLConnectionString As String) As Integer

        Try
            strSQL = Replace(strSQL, "isnull(", "ifnull(", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, "[", "`", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, "]", "`", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, "'", "`", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, "GETDATE()", "NOW()", 1, -1, vbTextCompare)
            strSQL = strSQL.Replace("*'", "%'")
            strSQL = strSQL.Replace("'*", "'%")
            strSQL = strSQL.Replace("first(", "min(")
            strSQL = Replace(strSQL, "pbo.", "", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, "pbs.", "", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ".current,", ".[current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ".current ", ".[current] ", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ",current,", ",[current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ", current,", ", [current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, " as current,", " as [current],", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ",value", ",[value]", 1, -1, vbTextCompare)
            strSQL = Replace(strSQL, ", value", ", [value]", 1, -1, vbTextCompare)
            Dim cmds() As String
            Dim cmdText As String = strSQL
            cmdText = cmdText.Replace("~~", Chr(179))
            cmds = cmdText.Split(Chr(179))
            Dim rtn As Integer
            Return rtn
        Catch ex As Exception
            errorMessage = ex.Message
            LogError("Function UpdateD: sql=" & strSQL, ex.Message)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Wraps a column or expression so nulls read as zero, e.g. "qty" gives "IIF(qty is not
    ''' null,qty,0)" for OLE DB and "ISNull(qty,0)" otherwise, depending on the shared isOLEDB flag.
    ''' </summary>
    Friend Function NtoZ(ByVal strValue As Object) As String
        If isOLEDB Then
            Return "IIF(" & strValue & " is not null," & strValue & ",0)"
        Else
            Return "ISNull(" & strValue & ",0)"
        End If

    End Function
    ''' <summary>
    ''' Appends one line to a month-named log under the Logs folder, retrying when the file is busy.
    ''' The result is always True, whether or not the line was written.
    ''' </summary>
    Friend Function LogTransactionRetry(callerFunction As String, errMsg As String)
        Dim icount As Integer = 0
        While True
            icount = icount + 1
            ' At most 20 attempts are made, 50 ms apart, so a locked file delays the caller by
            ' about one second before the line is dropped.
            If icount > 20 Then Exit While
            Try
                Dim sPath As String = System.AppDomain.CurrentDomain.BaseDirectory & "Logs\"
                Dim errLogFile As String
                If Not System.IO.Directory.Exists(sPath) Then System.IO.Directory.CreateDirectory(sPath)
                ' The MMMyy stamp starts a new file each month, e.g. a name like
                ' TransRetry_Jan24.log.
                errLogFile = sPath & "TransRetry_" & Now().ToString("MMMyy") & ".log"
                ' FileShare.Read lets other readers open the file; a second writer fails to open
                ' it, lands in the Catch and retries after the sleep.
                Using ioStream As New System.IO.FileStream(errLogFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read) 'allow for multiple processes write errors
                    Dim sw As New System.IO.StreamWriter(ioStream)
                    sw.WriteLine(Now().ToString("dd/MMM/yyyy:HH:mm:ss.fff") & " : " & callerFunction & " : " & errMsg)
                    sw.Flush()
                    sw.Close()
                    Exit While
                End Using
            Catch ex As Exception
                Thread.Sleep(50)
            End Try
        End While

        Return True
    End Function
    ''' <summary>
    ''' Appends to POLError.log in the application folder with the same 20-try, 50 ms retry loop and
    ''' always returns True.
    ''' </summary>
    Friend Function LogError(callerFunction As String, errMsg As String)
        Dim icount As Integer = 0
        While True
            icount = icount + 1
            If icount > 20 Then Exit While
            Try
                ' Replaces the exact "PWD=" plus password text with asterisks, so a connection
                ' string quoted in an exception message is not written out in full.
                errMsg = errMsg.Replace("PWD=" & dbPwd, "PWD=******")
                Using ioStream As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & _
                                    "POLError.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read) 'allow for multiple processes write errors
                    Dim sw As New System.IO.StreamWriter(ioStream)
                    sw.WriteLine(Now().ToString("dd/MMM/yyyy:hh:mm:ss") & " : " & callerFunction & " : " & errMsg)
                    sw.Flush()
                    sw.Close()
                    Exit While
                End Using
            Catch ex As Exception
                Thread.Sleep(50)
            End Try
        End While

        Return True
    End Function
    ''' <summary>
    ''' Writes a single line to POLTrack.log with no retry. On failure it returns False and leaves
    ''' the message, prefixed with "!", in errorMessage; note the message comes before the caller
    ''' name here.
    ''' </summary>
    Friend Function logTrack(callerFunction As String, errMsg As String)
        Try
            Dim ioStream As System.IO.FileStream
            ioStream = New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & _
                                "POLTrack.log", IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite) 'allow for multiple processes write errors

            Dim sw As New System.IO.StreamWriter(ioStream)
            sw.WriteLine(Now().ToString("dd/MMM/yyyy:hh:mm") & " : " & errMsg & " : " & callerFunction)
            sw.Close()
            ioStream.Close()
            Return True
        Catch ex As Exception
            errorMessage = "!" & ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads one cell from a flattened table in which tbl(0) is the header row and each element is
    ''' a row joined with splitColumns. The column is found by case-insensitive name, and "" comes
    ''' back for an unknown column or a row shorter than the header.
    ''' </summary>
    Friend Function getO(tbl() As String, rw As Integer, ByVal fld As String) As String
        Dim i As Integer = 0
        Dim row() As String
        Dim tst As New Stopwatch
        fld = LCase(fld)
        Dim cols() As String = LCase(tbl(0)).Split(splitColumns)
        i = Array.IndexOf(cols, fld)
        If i > -1 Then
            row = tbl(rw).Split(splitColumns)
            If i < row.Length Then
                Return row(i)
            Else
                Return ""
            End If
        Else : Return ""
        End If


    End Function
    ''' <summary>
    ''' Writes one cell in place. The column is found by case-insensitive name as in getO, the row
    ''' is split, changed and joined again into tbl(rw), so the caller's array sees the change. It
    ''' returns False only when the column name is not in the header.
    ''' </summary>
    Friend Function putO(tbl() As String, rw As Integer, fld As String, ByVal Value As String) As Boolean
        Dim i As Integer = 0
        Dim row() As String
        fld = LCase(fld)
        Dim cols() As String = LCase(tbl(0)).Split(splitColumns)
        i = Array.IndexOf(cols, fld)
        If i > -1 Then
            row = tbl(rw).Split(splitColumns)
            row(i) = Value
            tbl(rw) = String.Join(splitColumns, row)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Rounds the absolute value by the rule picked from RoundTo and then restores the sign, e.g.
    ''' -2.33 to 0.05 gives -2.35. Values beyond ±9,999,999 are returned unchanged.
    ''' </summary>
    Friend Function Rounding(ByVal temp As Double, ByVal RoundTo As Single) As Double
        Dim tsign As Integer
        If temp > 9999999 Or temp < -9999999 Then
            Rounding = temp
            Exit Function
        End If
        Rounding = temp
        tsign = 1
        If temp < 0 Then tsign = -1
        temp = Math.Abs(temp)
        ' RoundTo 0.01 rounds half up to cents: 2.345 becomes Int(234.5 + 0.5) / 100 = 2.35.
        If Int(RoundTo * 100) / 100 = 0.01 Then temp = Int((temp + 0.005) * 100) / 100 * tsign
        ' RoundTo 0.055 is checked first and always rounds up to the next 0.05: 2.31 gives
        ' Int(46.2 + 0.99) / 20 = 47/20 = 2.35, while 2.30 gives Int(46.99) = 46, which stays
        ' 2.30.
        If Int(RoundTo * 1000) / 1000 = 0.055 Then
            temp = Int(temp * 20 + 0.99) / 20 * tsign
        ElseIf Int(RoundTo * 100) / 100 = 0.05 Then
            temp = Int((temp + 0.025) * 20) / 20 * tsign
        End If
        ' RoundTo 0.1 rounds half up to one decimal: 2.35 gives Int(24) / 10 = 2.4.
        If Int(RoundTo * 100) / 100 = 0.1 Then temp = Int((temp + 0.05) * 10) / 10 * tsign
        Rounding = temp
        Exit Function

    End Function
    ''' <summary>
    ''' Reports whether SQLConnection.ini exists and, if it does, sets the backend flags from its
    ''' first line ("3306" means MySQL, "master" means SQL Server, "oledb" means OLE DB) without
    ''' building a connection string or clearing flags set earlier.
    ''' </summary>
    Friend Function isSQLConnection(DBLocation As String, Optional db As String = "") As Boolean


        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
            ' do build connection string, use ini file
            Dim strSQLinfo As String = ""
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
                Using IO As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                    Using Mainstream As New System.IO.StreamReader(IO)
                        strSQLinfo = Mainstream.ReadLine()
                    End Using
                End Using
                strSQLinfo = LCase(strSQLinfo)
                If InStr(strSQLinfo, "3306") > 0 Then isMYSQL = True
                If InStr(strSQLinfo, "master") > 0 Then isSQLServer = True
                If InStr(strSQLinfo, "oledb") > 0 Then isOLEDB = True
            End If
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Builds "kind#connection" for getD, UpdateD and getOLEDBSchema. It returns "" when there is
    ''' no ini file, "!Invalid Connection String" for an unknown ini line and "!" plus the message
    ''' on an exception.
    ''' </summary>
    Friend Function getSQLConnectionString(DBLocation As String, Optional db As String = "") As String

        Dim SQLConnectionString As String
        Dim strSQLinfo As String = ""
        Dim sDB As String = ""
        ' A location starting "./" is made relative to the application folder: "./data/x" becomes
        ' the base directory followed by data\x.
        If Left(DBLocation, 2) = "./" Then
            DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
            DBLocation = DBLocation.Replace("/", "\")
        End If
        db = LCase(db)
        Try
            ' These three Access files never use the ini file. The folder passes through setDBLcn,
            ' and the provider template's folder and file name are replaced, e.g. db "pbz.mdb"
            ' gives Data Source=<folder>\pbz.mdb.
            If db = "peachrpt.mdb" Or db = "pbz.mdb" Or db = "myrptz.mdb" Then       'get connection to peachrpt database
                DBLocation = setDBLcn(LCase(DBLocation))   'chg connection if version 12 pbs being used
                strSQLinfo = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=c:\pbsvb\pbs.mdb;Persist Security Info=False;"
                strSQLinfo = strSQLinfo.Replace("c:\pbsvb", DBLocation)
                strSQLinfo = strSQLinfo.Replace("pbs.mdb", db)
                isAccessOleDB = True
                Return "oledb#" & strSQLinfo
            End If
            ' Only the first line of the ini is read and lower-cased, and its contents decide the
            ' backend in the order MySQL, SQL Server, OLE DB.
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
                ' do build connection string, use ini file
                Using IO As New System.IO.FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                    Using Mainstream As New System.IO.StreamReader(IO)
                        strSQLinfo = Mainstream.ReadLine()
                    End Using
                End Using
                strSQLinfo = LCase(strSQLinfo)
                ' A MySQL line has its spaces removed and its "database=pbs" replaced with the
                ' lower-cased location from the seventh character on, e.g. a location "abcdefshop"
                ' gives database=shop.
                If InStr(strSQLinfo, "3306") > 0 Then
                    strSQLinfo = strSQLinfo.Replace(" ", "").Replace(" ", "")
                    sDB = LCase(Mid(DBLocation, 7, Len(DBLocation) - 6))
                    strSQLinfo = Replace(strSQLinfo, "database=pbs", "database=" & sDB, 1, -1, vbTextCompare)
                    dateFormat = "yyyy/MM/dd"
                    isMYSQL = True
                    Return "mysql#" & strSQLinfo
                End If
                ' Every "master" in the line, in any case, is replaced with "PBS", so the SQL
                ' Server connection opens that database.
                If InStr(strSQLinfo, "master") > 0 Then        'if connecting to multiple databases at the same time via odbc 
                    sDB = "PBS"
                    strSQLinfo = Replace(strSQLinfo, "master", sDB, 1, -1, vbTextCompare)
                    isSQLServer = True
                    Return "sqlserver#" & strSQLinfo
                End If
                ' The "c:\pbsvb" folder in the template becomes DBLocation; the file name changes
                ' to db only when OleDBSingleDB is False and db is not blank.
                If InStr(strSQLinfo, "oledb") > 0 Then
                    strSQLinfo = strSQLinfo.Replace("c:\pbsvb", DBLocation)          'OleDB sharepath = dblocation-- userdatabase replaces below. 
                    If Trim(db) > "" Then
                        If Not OleDBSingleDB Then strSQLinfo = strSQLinfo.Replace("pbs.mdb", db)
                    End If
                    isOLEDB = True
                    Return "oledb#" & strSQLinfo
                End If

                Return "!Invalid Connection String"
            End If
            Return ""
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the in-stock quantity for a part as a Single, or 0 when no row is found. Apostrophes
    ''' in the part and area are doubled before being placed inside the quoted SQL values.
    ''' </summary>
    Public Function getInStkQtySQL(CGPart As String, Area As String, CsgnYN As Boolean, DBLocation As String) As Single

        Dim ds As New DataSet
        Dim i As Integer
        Dim InStkQty As Single = 0
        ' Without the consignment option the quantity comes straight from the Product row; with
        ' it, ProdCsgn is read either for all areas or for one named area, and a blank Area
        ' returns 0.
        If Not CsgnYN Then
            'Consignment field not set-- old PBS software
            ds = getD("Select InStkQty from Product  where Part='" & Replace(CGPart, "'", "''") _
                        & "'", DBLocation)
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                InStkQty = CSng(ds.Tables(0).Rows(0)("InStkQty"))
            End If
        ElseIf Area = "ALL" Then
            'this caters for both consignment and non consignemnt retrieval of stock by area-- this includes 
            'non-consigned stock which will have stkcode=1 (Host area) 
            ds = getD("Select InStkQty,Area from ProdCsgn  where Part='" & Replace(CGPart, "'", "''") _
                    & "' and Area Not Like '*#*'", DBLocation)
            ' The SQL pattern '*#*' is rewritten to '%#%' by the backend paths, and rows whose
            ' Area contains "#" are also skipped here in code, so the sum leaves them out whatever
            ' the backend makes of that pattern.
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    If InStr(ds.Tables(0).Rows(i)("Area"), "#") = 0 Then
                        InStkQty = InStkQty + ds.Tables(0).Rows(i)("InStkQty")
                    End If
                Next i
            End If
        ElseIf Area > "" Then
            ' For a single area only the first matching row is used; any further rows for the same
            ' part and area are ignored.
            ds = getD("Select InStkQty,Area from ProdCsgn  where Part='" & Replace(CGPart, "'", "''") _
                   & "' and Area = '" & Replace(Area, "'", "''") & "'", DBLocation)
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                InStkQty = CSng(ds.Tables(0).Rows(0)("InStkQty"))
            End If
        End If
        Return InStkQty

    End Function
    ''' <summary>
    ''' Title-cases words through StrConv, e.g. "ABC def" becomes "Abc Def".
    ''' </summary>
    Public Function fnULCase(ByVal v As String) As String

        Return StrConv(v, VbStrConv.ProperCase)

    End Function
    ''' <summary>
    ''' Val reads only the leading number and ignores the rest, so "12abc" gives 12 and "abc" gives
    ''' 0.
    ''' </summary>
    Public Function xVal(ByVal v As String) As Double
        If IsDBNull(v) Then Return 0
        Return Val(v & "")
    End Function
    ''' <summary>
    ''' Converts any value to text and trims it; the caller gets a String whatever type was passed
    ''' in.
    ''' </summary>
    Public Function xTrim(ByVal s) As String
        s = Trim(s.ToString & "")
        Return s
    End Function
    ''' <summary>
    ''' True for a numeric -1 or the words true, yes or y in any case; unlike fnTrue, "1" and "t"
    ''' count as False here.
    ''' </summary>
    Public Function xTrue(ByVal s) As Boolean
        s = Trim(s & "")
        If xVal(s) = -1 Or LCase(s) = "true" Or LCase(s) = "yes" Or LCase(s) = "y" Then Return True
        Return False
    End Function

    ' value functions
    Public Function fnVal(ByVal v As String) As Double
        ' Strips "$" and thousands commas before parsing, so "$1,234.50" gives 1234.5 and an empty
        ' string gives 0.
        If IsDBNull(v) Then Return 0
        If v = "" Then Return 0
        v = v.Replace("$", "").Replace(",", "")
        Return Val(v)
    End Function

    ''' <summary>
    ''' A real Boolean is returned as it is; otherwise -1, 1, true, t, y or yes in any case count as
    ''' True, and any other value as False.
    ''' </summary>
    Public Function fnTrue(ByVal value) As Boolean
        If IsDBNull(value) Then Return False
        If TypeOf value Is Boolean Then Return CBool(value)
        If Val(value) = -1 Or Val(value) = 1 Or LCase(value) = "true" Or LCase(value) = "t" Or LCase(value) = "y" Or LCase(value) = "yes" Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Trim is applied to v with the closing quote already attached, so only leading spaces go: "
    ''' ab " becomes 'ab '. Embedded quotes are not doubled; sqlDlm does that.
    ''' </summary>
    Public Function fnDlm(ByVal v As String) As String
        Return "'" & Trim(v + "'")
    End Function
    ''' <summary>
    ''' Normalises a "field=value" list for an UPDATE: spaces and any existing [ ] or back quotes
    ''' are removed from the whole text, then each name left of "=" is quoted for the current
    ''' backend, e.g. "a = 1, b=2" becomes "[a]=1,[b]=2".
    ''' </summary>
    Public Function fieldDlm(sqlFields As String) As String
        sqlFields = sqlFields.Replace(" ", "").Replace("[", "").Replace("]", "").Replace("`", "")
        Dim fields() As String = sqlFields.Split(","c)
        Dim i As Integer = 0
        Dim tkns() As String
        Dim fld As String
        For Each fld In fields
            tkns = fld.Split("="c)
            If isMYSQL Then
                tkns(0) = "`" & tkns(0) & "`"
            Else
                tkns(0) = "[" & tkns(0) & "]"
            End If

            fld = Join(tkns, "=")
            fields(i) = fld
            i += 1
        Next
        sqlFields = Join(fields, ",")
        Return sqlFields
    End Function
    ''' <summary>
    ''' Doubles embedded apostrophes and quotes the result, e.g. "it's" becomes 'it''s'; as in
    ''' fnDlm, only leading spaces are trimmed.
    ''' </summary>
    Public Function sqlDlm(ByVal v As String) As String

        Return "'" & Trim(v.Replace("'", "''") & "'")

    End Function

    ''' <summary>
    ''' Wraps text in double quotes after turning any inner double quote into ' and any backslash
    ''' into |, e.g. ab"c\d becomes "ab'c|d"; fnQL does the same but lower-cases the text too.
    ''' </summary>
    Public Function fnQ(ByVal v As String) As String
        v = Trim(v)
        v = v.Replace("""", "'").Replace("\", "|")
        Return """" & v & """"
    End Function
    Public Function fnQL(ByVal v As String) As String
        v = Trim(v)
        v = v.Replace("""", "'").Replace("\", "|")
        Return """" & LCase(v) & """"
    End Function

    ''' <summary>
    ''' Rewrites database prefixes such as pbs., pbo., pbsref., peachrpt., myrpt., pbstrn. and
    ''' pbst20NN. into Access inline external-database references
    ''' "[;PWD=…;DATABASE=&lt;folder&gt;\file.mdb].", so one query can join tables across several
    ''' files.
    ''' </summary>
    Public Function setDBOpenString(strSql As String, DBLocation As String) As String

        Dim strTemp As String
        Dim strDBName As String
        Dim ndx As Integer
        ' change required for generating reports including data across all version 12 databases
        '   if this phrase is found in the sql, then retain the current database path ---- report will handle the cross database. 
        ' ie.. properties.left = (Select last(trading_name) as Dairy from pbs in c:\pbsvb\pbs.mdb
        If InStr(LCase(strSql).Replace("goods in", "goods-in"), " in ", vbBinaryCompare) > 0 And InStr(strSql, ":\", vbBinaryCompare) > 0 Then
            Return strSql
        End If

        ' Ensures the folder ends in "\" so the file name can be appended directly.
        If Not Right(DBLocation, 1) = "\" Then DBLocation &= "\"

        'because of cross database joins
        If InStr(LCase(strSql), "pbs.", vbBinaryCompare) > 0 And InStr(LCase(strSql), "\pbs.", vbBinaryCompare) = 0 Then
            ' Each prefix is rewritten only if no "\prefix." is already present, so running the
            ' text through a second time does not wrap a reference that has already been expanded.
            strSql = Replace(strSql, _
                           "pbs.", _
                           "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "pbs.mdb]." _
                                       , 1, -1, vbTextCompare)
        End If

        'because of cross database joins
        If InStr(LCase(strSql), "pbo.", vbBinaryCompare) > 0 And InStr(LCase(strSql), "\pbo.", vbBinaryCompare) = 0 Then
            strSql = Replace(strSql, _
                           "pbo.", _
                           "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "pbo.mdb]." _
                                       , 1, -1, vbTextCompare)
        End If

        'because of cross database joins
        If InStr(LCase(strSql), "pbsref.", vbBinaryCompare) > 0 And InStr(LCase(strSql), "\pbsref.", vbBinaryCompare) = 0 Then
            strSql = Replace(strSql, _
                           "pbsref.", _
                           "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "pbsref.mdb]." _
                                       , 1, -1, vbTextCompare)
        End If

        'because of cross database joins
        If InStr(LCase(strSql), "peachrpt.", vbBinaryCompare) > 0 And InStr(LCase(strSql), "\peachrpt.", vbBinaryCompare) = 0 Then
            strSql = Replace(strSql, _
                           "peachrpt.", _
                           "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "peachrpt.mdb]." _
                                       , 1, -1, vbTextCompare)
        End If

        'because of cross database joins
        If InStr(LCase(strSql), "myrpt.", vbBinaryCompare) > 0 And InStr(LCase(strSql), "\myrpt.", vbBinaryCompare) = 0 Then
            strSql = Replace(strSql, _
                           "myrpt.", _
                           "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "myrpt.mdb]." _
                                       , 1, -1, vbTextCompare)
        End If

        'because of cross database joins
        If InStr(LCase(strSql), "pbstrn.", vbBinaryCompare) > 0 And InStr(LCase(strSql), "\pbstrn.", vbBinaryCompare) = 0 Then
            strSql = Replace(strSql, _
                           "pbstrn.", _
                           "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & "pbstrn.mdb]." _
                                       , 1, -1, vbTextCompare)
        End If


        'because of cross database joins   ( handles pbst**** eg pbst2009)
        If InStr(LCase(strSql), "pbst20", vbBinaryCompare) > 0 And InStr(LCase(strSql), "\pbst20", vbBinaryCompare) = 0 Then
            ' Only the first "pbst20" found sets the name: the four characters after "pbst" form
            ' it, e.g. "pbst2009." gives pbst2009. That name is replaced everywhere, but, unlike
            ' the other prefixes, no ".mdb" is added, and other years in the same text are left as
            ' written.
            ndx = InStr(LCase(strSql), "pbst20", vbBinaryCompare)
            If ndx > 0 Then
                strTemp = Mid(strSql, ndx + 4, 4)
                strDBName = "pbst" & strTemp
                strSql = Replace(strSql, _
                           strDBName & "." _
                                       , "[;PWD=" & dbPwd & ";DATABASE=" & DBLocation & strDBName & "]." _
                                       , 1, -1, vbTextCompare)
            End If
        End If
        Return strSql

    End Function
    ''' <summary>
    ''' When DBVersion12.ini exists, a path without "\12" gets "\12\" appended and a doubled
    ''' backslash collapsed: "c:\data" becomes "c:\data\12\", and "c:\data\" also ends as
    ''' "c:\data\12\".
    ''' </summary>
    Public Function setDBLcn(strValue As String) As String
        If accessVersion() = 12 Then                 'active database is 12 style
            If InStr(strValue, "\12", vbBinaryCompare) = 0 Then
                'active database is old style- add /12 path
                strValue = strValue & "\12\"
                strValue = strValue.Replace("\\12\", "\12\")
            End If
        End If
        Return strValue
    End Function
    ''' <summary>
    ''' The version depends only on whether the marker file exists in the application folder: 12 if
    ''' it does, otherwise 2.
    ''' </summary>
    Private Function accessVersion() As Integer
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then Return 12
        Return 2
    End Function
    ''' <summary>
    ''' Builds "code:name" pairs for every code not excluded, e.g. "1:Cash,2:EFTPos,…"; if every
    ''' code is excluded, the single empty code gives ":".
    ''' </summary>
    Friend Function getAllPaymentTypes(Optional excludeList As String = "") As String
        Dim pmts() As String
        Dim list As New List(Of String)

        Dim codeList As String = PBS.getPaymentCodes(excludeList)
        pmts = codeList.Split(","c)
        For i As Integer = 0 To pmts.Count - 1
            list.Add(pmts(i) & ":" & PBS.getPaymentName(pmts(i)))
        Next

        Return String.Join(",", list)

    End Function
    Friend Function getPaymentCodes(Optional excludeList As String = "") As String

        ' Exclusions are matched exactly and are case-sensitive after splitting on commas, so
        ' spaces count: "1, 2" excludes "1" but not "2".
        Dim excL() As String = excludeList.Split(","c)
        Dim pl() As String = "1,2,3,4,5,6,7,8,9,S,A,P,Z,G,H,L,O,X,Y".Split(","c)
        Dim pml As New List(Of String)

        For i As Integer = 0 To pl.Length - 1
            If Not excL.Contains(pl(i)) Then pml.Add(pl(i))
        Next

        Return String.Join(",", pml)
    End Function

    ''' <summary>
    ''' The input is trimmed and upper-cased before matching, so "s" finds the Split name; an
    ''' unknown code returns "".
    ''' </summary>
    Friend Function getPaymentName(pmt As String) As String

        pmt = UCase(Trim(pmt))
        If pmt = "1" Then Return "Cash"
        If pmt = "2" Then Return "EFTPos"
        If pmt = "3" Then Return "Bankcard"
        If pmt = "4" Then Return "Mastercard"
        If pmt = "5" Then Return "Visa"
        If pmt = "6" Then Return "Amex"
        If pmt = "7" Then Return "Direct"
        If pmt = "8" Then Return "Cheque"
        If pmt = "9" Then Return "Account"
        If pmt = "S" Then Return "Split"
        If pmt = "A" Then Return "AfterPay"
        If pmt = "P" Then Return "PayPal"
        If pmt = "Z" Then Return "ZipPay"
        If pmt = "G" Then Return "GiftCard"
        If pmt = "H" Then Return "HummPay"
        If pmt = "L" Then Return "LatitudePay"
        If pmt = "O" Then Return "OpenPay"
        If pmt = "X" Then Return "LayBuy"
        If pmt = "Y" Then Return "ShopifyPay"


        Return ""

    End Function

    ''' <summary>
    ''' The match here is exact and case-sensitive without trimming, so "s" or " 1" is not valid
    ''' even though getPaymentName would accept them.
    ''' </summary>
    Friend Function isPaymentValid(pmt As String, Optional excludeList As String = "") As Boolean

        Dim codeList As String = PBS.getPaymentCodes(excludeList)
        Dim pmts() As String = codeList.Split(","c)

        Return pmts.Contains(pmt)

    End Function

    ''' <summary>
    ''' Keeps upper-cased characters in the range "0" to "Z", which drops spaces and punctuation
    ''' such as "-" and "/": "ab-12/c" becomes "AB12C".
    ''' </summary>
    Friend Function getCompressedPart(part As String) As String
        If xTrim(part) = "" Then Return "'"                 'to avoid product not found errors
        Dim s As String = ""
        Dim newPart As String = ""
        Dim ln As Integer = Len(part)
        For i As Integer = 1 To ln
            s = UCase(Mid(part, i, 1))
            If s >= "0" And s <= "Z" Then newPart = newPart & s
        Next
        Return newPart
    End Function
    ''' <summary>
    ''' Keeps only the digits, so "a1-2b3" becomes "123"; a blank input gives the same apostrophe as
    ''' getCompressedPart.
    ''' </summary>
    Friend Function getNumericString(str As String) As String
        If xTrim(str) = "" Then Return "'"                 'to avoid product not found errors
        Dim s As String = ""
        Dim nstr As String = ""
        Dim ln As Integer = Len(str)
        For i As Integer = 1 To ln
            s = UCase(Mid(str, i, 1))
            If s >= "0" And s <= "9" Then nstr = nstr & s
        Next
        Return nstr
    End Function
    ''' <summary>
    ''' Keeps only the letters, upper-cased, so "a1-2b3" becomes "AB"; a blank input gives an
    ''' apostrophe.
    ''' </summary>
    Friend Function getAlphaString(str As String) As String
        If xTrim(str) = "" Then Return "'"                 'to avoid product not found errors
        Dim s As String = ""
        Dim nstr As String = ""
        Dim ln As Integer = Len(str)
        For i As Integer = 1 To ln
            s = UCase(Mid(str, i, 1))
            If s >= "A" And s <= "Z" Then nstr = nstr & s
        Next
        Return nstr
    End Function

End Module
