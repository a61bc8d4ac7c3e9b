' Runs SQL updates and selects against Access databases through DAO or OLE DB, or forwards them
' over HTTP POST to a remote server page. The local write paths check a write lock unless the
' caller owns it. They then turn the caller's escape sequences back into real characters,
' normalise the folder into a full path with a trailing backslash, and execute each command after
' splitting on a separator character. The DAO update also increments BusInfo.LastPostingUID and
' appends a post-log line. The read paths either copy a DAO recordset into a DataTable or parse
' text from GetPBSDataDX into one. Exceptions caught here come back in-band as a string or
' DataSetName starting with "!" followed by the message.
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Math
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WebForms
Imports System.Web.Services
Imports GemBox.Spreadsheet
Imports System.Runtime.InteropServices.Marshal
Imports System.Net
Imports System.Xml.Serialization

Partial Public Class JalneRio

    ''' <summary>
    ''' Executes one or more action queries through DAO and returns "Success" or "!" plus the error
    ''' text. Several statements arrive in one string joined by "~|", which becomes the separator
    ''' the split below uses. A non-local RemoteServerIP hands the whole call to updateRemoteSQL, so
    ''' the lock check and the local path normalisation are skipped for remote targets.
    ''' </summary>
    Friend Function UpdateSQLDX(ByVal sqlExec As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String

        ' Both the single and the doubled backslash spelling of that share folder are mapped to
        ' one fixed drive folder before any other normalisation runs.
        If InStr(LCase(dbLocation), "peach\peachacc") > 0 Or InStr(LCase(dbLocation), "peach\\peachacc") > 0 Then
            dbLocation = "p:\peachacc"
        End If

        ' "> """ means non-empty, and any address containing "localhost" is handled locally rather
        ' than sent over HTTP.
        If RemoteServerIP > "" And InStr(LCase(RemoteServerIP), "localhost") = 0 Then
            Return updateRemoteSQL(sqlExec, dbLocation, db, RemoteServerIP, ownerLock, key)
        End If

        ' A caller that already holds the lock passes ownerLock True to skip this check; a status
        ' starting with "!" aborts before the database is opened and is returned unchanged.
        If Not ownerLock Then
            Dim lkStat As String = getLockStatus(dbLocation, "WRITE", "")
            If Mid(lkStat, 1, 1) = "!" Then
                errorMessage = lkStat
                Return lkStat
            End If
        End If

        Dim strSep As String
        Dim CHR10 As String
        Dim RESULT As String
        strSep = Chr(149)
        RESULT = Chr(151)
        CHR10 = Chr(155)

        ' Callers encode characters that would break a form-encoded transport: "^" stands for "&",
        ' "`" for "<", and "~~", "~_" and "~|" stand for the three separator characters defined
        ' above.
        sqlExec = sqlExec.Replace("^", "&").Replace("`", "<")
        sqlExec = sqlExec.Replace("~~", strSep)
        sqlExec = sqlExec.Replace("~_", RESULT)
        sqlExec = sqlExec.Replace("~|", CHR10)

        ' "." means the application base folder, and "./x/y" becomes the base folder followed by
        ' "x\y".
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If

        ' A name with no backslash is treated as a dotted path: "data.co1" becomes "data\co1",
        ' while a name with no dot, such as "co1", gets a leading backslash and becomes "\co1";
        ' both then end with "\" from the step below.
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" + dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If

        ' Empty falls back to the default folder, and the trailing backslash is enforced so that
        ' dbLocation + db forms a complete file path.
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation + "\"
        End If

        ' Locations under a reports folder are remapped through setDBLcn before opening.
        If InStr(LCase(dbLocation), "\reports\") > 0 Then
            dbLocation = setDBLcn(dbLocation)
        End If

        Dim dbSpec As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Try
            Dim StartTime As Double
            Dim stopwatch As New System.Diagnostics.Stopwatch()
            stopwatch.Start()

            ' The database is opened shared (exclusive False) and writable (read-only False),
            ' using the instance password.
            dbSpec = Me.DBEngine.OpenDatabase(dbLocation + db, False, False, ";pwd=" & Me.dbPwd)

            ' Each statement passes through setDBOpenString with the folder and is executed in
            ' turn. No transaction is opened here, so statements that ran before a failing one
            ' stay applied.
            Dim commands() As String = sqlExec.Split(CChar(CHR10))

            For Each sqlCmd As String In commands
                sqlCmd = setDBOpenString(sqlCmd, dbLocation)
                dbSpec.Execute(sqlCmd)
            Next
            ' After all statements succeed, LastPostingUID is incremented through EditRec and
            ' UpdateRec. A null or empty value reads as 0 through Val(value & ""), so the first
            ' posting stores 1. The new value is kept in StartTime for the log line.
            StartTime = 0
            rs = dbSpec.OpenRecordset("Select LastPostingUID from BusInfo")
            Me.EditRec(rs)
            rs.Fields("LastPostingUID").Value = Val(rs.Fields("LastPostingUID").Value & "") + 1
            StartTime = CDbl(rs.Fields("LastPostingUID").Value)
            Me.UpdateRec(rs)
            rs.Close()

            dbSpec.Close()

            ' No log line is written while processingPBSPostLog is set. For counter 42, Str gives
            ' " 42" and RSet pads it to ten characters. The line is the timestamp, "FNX", that
            ' padded number, "FX" padded to ten, then a query-string record of the
            ' already-unescaped call, with CR and LF removed so the entry stays on one line.
            If Not processingPBSPostLog Then
                Dim strRHS As String = RSet(Str(StartTime), 10)
                Dim fn As String = LSet("FX", 10)
                Dim strLog As String = "f=updatesqldx&sqlexec=" + sqlExec + "& dblocation=" + dbLocation + "&db=" + db
                Dim strPBSPostLog As String = Now.ToString("dd/MM/yyyy HH:mm") + " " + "FNX" + " " + strRHS + " " + fn + " " + strLog.Replace(vbCr, "").Replace(vbLf, "")
                Me.updatePBSPostLog(dbLocation, strPBSPostLog)
            End If

            stopwatch.Stop()

            UpdateSQLDX = Trim("Success")

        Catch ex As Exception
            Call LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & ":" & sqlExec)
            errorMessage = "!" & ex.Message
            ' Cleanup runs in its own Try so that a failure while closing cannot replace the
            ' original error message that is returned.
            Try
                closeRS(rs)
                closeDB(dbSpec)
            Catch exLogError As Exception
            End Try
            UpdateSQLDX = "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Uses the same lock check, unescaping and folder normalisation as UpdateSQLDX, but runs the
    ''' statements over an OLE DB connection. It has no remote redirect, no reports remap, no
    ''' posting counter and no log entry.
    ''' </summary>
    Friend Function UpdateOLEDBSQL(ByVal sqlExec As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String

        If Not ownerLock Then
            Dim lkStat As String = getLockStatus(dbLocation, "WRITE", "")
            If Mid(lkStat, 1, 1) = "!" Then
                errorMessage = lkStat
                Return lkStat
            End If
        End If

        Dim strSep As String
        Dim CHR10 As String
        Dim RESULT As String
        strSep = Chr(149)
        RESULT = Chr(151)
        CHR10 = Chr(155)

        sqlExec = sqlExec.Replace("^", "&").Replace("`", "<")
        sqlExec = sqlExec.Replace("~~", strSep)
        sqlExec = sqlExec.Replace("~_", RESULT)
        sqlExec = sqlExec.Replace("~|", CHR10)

        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If

        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" + dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If

        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation + "\"
        End If

        Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim Conn As System.Data.OleDb.OleDbConnection = Nothing

        Try

            ' The JET 4.0 provider is the default; if dbVersion12.ini exists in the application
            ' base folder, the ACE 12.0 provider is used instead.
            Dim connectString As String = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & dbLocation & "\" & db & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;Mode = ReadWrite;"
            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "dbVersion12.ini") Then
                connectString = "Provider=Microsoft.ACE.OLEDB.12.0;data source=" & dbLocation & db & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER;Mode = ReadWrite;"
            End If
            Conn = New System.Data.OleDb.OleDbConnection(connectString)
            cmd.Connection = Conn
            Conn.Open()

            ' All statements share one open connection, and the first exception ends the loop, so
            ' later statements do not run.
            Dim commands() As String = sqlExec.Split(CChar(CHR10))

            For Each sqlCmd As String In commands
                sqlCmd = setDBOpenString(sqlCmd, dbLocation)
                cmd.CommandText = sqlCmd
                Dim recAffected As Integer = cmd.ExecuteNonQuery()
            Next

            Conn.Close()
            Conn.Dispose()

            Return Trim("Success")

        Catch ex As Exception
            Call LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = "!" & ex.Message
            Try
                If Conn IsNot Nothing Then Conn.Dispose()
                cmd.Dispose()
            Catch exLogError As Exception
            End Try
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Posts an update to the remote server page with f=updatesql and returns the response body
    ''' verbatim, so the server's own "Success" or "!" text reaches the caller unchanged. A local
    ''' "!" message is returned only when the request itself throws.
    ''' </summary>
    Friend Function updateRemoteSQL(ByVal updSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal ServerIP As String, Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String

        Try
            Dim targetURL As String

            targetURL = setProtocol(ServerIP) + "/peachonline/peachonlineserver.aspx"
            Dim html As String = ""

            Dim parameters As String = "f=updatesql&" _
                & "sql=" & updSQL & "&" _
                & "lcn=" & DBLocation & "&" _
                & "db=" & db & "&" _
                & "serverip=" & "&" _
                & "ownerLock=" & ownerLock.ToString
            ' The assembled parameters go through fnPOLKey, then each "%" in the result is
            ' replaced by character 30 before posting.
            parameters = fnPOLKey(parameters).Replace("%", Chr(30))

            Using client As New System.Net.WebClient

                ' With Proxy set to Nothing the request goes direct. The body is encoded as ASCII,
                ' so any non-ASCII character in the SQL is sent as "?".
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(parameters)
                Dim result As Byte() = client.UploadData(New Uri(targetURL), "POST", data)
                html = System.Text.Encoding.ASCII.GetString(result)
                Return html

            End Using
        Catch ex As Exception
            Call LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Posts an update statement and a follow-up select together with f=insertdatasql to the same
    ''' remote page and returns the raw response. Unlike updateRemoteSQL, it sends no serverip or
    ''' ownerLock field.
    ''' </summary>
    Friend Function insertRemoteDataSQL(ByVal updSQL As String, ByVal getSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal ServerIP As String) As String

        Try
            Dim targetURL As String

            targetURL = setProtocol(ServerIP) + "/peachonline/peachonlineserver.aspx"
            Dim html As String = ""

            Dim parameters As String = "f=insertdatasql&" _
                & "updsql=" & updSQL & "&" _
                & "getsql=" & getSQL & "&" _
                & "lcn=" & DBLocation & "&" _
                & "db=" & db
            parameters = fnPOLKey(parameters).Replace("%", Chr(30))

            Using client As New System.Net.WebClient

                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(parameters)
                Dim result As Byte() = client.UploadData(New Uri(targetURL), "POST", data)
                html = System.Text.Encoding.ASCII.GetString(result)
                Return html

            End Using
        Catch ex As Exception
            Call LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Runs a select through DAO read-only and copies the rows into a DataSet holding one table
    ''' named SrchTbl; the DataSet itself is named "dsPBS" plus the record count. On error,
    ''' DataSetName becomes "!" plus up to 250 characters of the message, and the partly built set
    ''' is returned.
    ''' </summary>
    Friend Function GetPBSData(ByVal strSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, Optional ByVal db As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet

        Dim mydata As New DataSet
        Dim recordsSet As New System.Object
        Dim qdf As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Dim rsData As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

        Try
            Dim dt As DataTable

            Dim intRow As Integer, fld As Integer

            Dim i As Integer
            Dim TblNm As String

            ' DBLocation is lowercased, so the matching below ignores case. A known database file
            ' name inside the path overrides db and is stripped out: "C:\Co1\PBO.mdb" gives the
            ' folder "c:\co1" and the file "PBO.mdb".
            TblNm = "pbs.mdb"
            If db > "" Then
                TblNm = db
            End If
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If InStr(DBLocation, "\pbs.mdb") > 0 Then
                TblNm = "PBS.mdb"
                DBLocation = DBLocation.Replace("\pbs.mdb", "")
            End If
            If InStr(DBLocation, "\pbo.mdb") > 0 Then
                TblNm = "PBO.mdb"
                DBLocation = DBLocation.Replace("\pbo.mdb", "")
            End If
            If InStr(DBLocation, "\pbsref.mdb") > 0 Then
                TblNm = "PBSRef.mdb"
                DBLocation = DBLocation.Replace("\pbsref.mdb", "")
            End If
            If InStr(DBLocation, "\pbsprint.mdb") > 0 Then
                TblNm = "PBSPrint.mdb"
                DBLocation = DBLocation.Replace("\pbsprint.mdb", "")
            End If
            If InStr(DBLocation, "\peachrpt.mdb") > 0 Then
                TblNm = "peachrpt.mdb"
                DBLocation = DBLocation.Replace("\peachrpt.mdb", "")
            End If

            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                ' This is the same dot-to-backslash conversion as in UpdateSQLDX, done one
                ' character at a time with Mid assignment.
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation = DBLocation + "\"
            End If
            If InStr(LCase(DBLocation), "\reports\") > 0 Then
                DBLocation = setDBLcn(DBLocation)
            End If
            ' The third argument True opens the database read-only.
            qdf = Me.DBEngine.OpenDatabase(DBLocation + TblNm, False, True, ";pwd=" & Me.dbPwd)

            ' For PBS.mdb queries touching pbstrans or stktrans, the BusInfo.Activated999 flag
            ' decides whether sql999 rewrites the SQL. Any failure while reading the flag is
            ' swallowed, and the query then runs unchanged.
            If LCase(TblNm) = "pbs.mdb" And (InStr(LCase(strSQL), "pbstrans") > 0 Or InStr(LCase(strSQL), "stktrans") > 0) Then
                Try
                    Dim qd999 As Microsoft.Office.Interop.Access.Dao.Recordset
                    Dim act999 As Boolean
                    qd999 = qdf.OpenRecordset("Select Activated999 from BusInfo")
                    act999 = CBool(qd999.Fields("Activated999").Value)
                    closeRS(qd999)
                    If act999 Then
                        strSQL = sql999(strSQL)
                    End If
                Catch ex As Exception
                End Try
            End If

            strSQL = setDBOpenString(strSQL, DBLocation)

            rsData = qdf.OpenRecordset(strSQL)

            ' DAO's RecordCount counts only the rows visited so far, so MoveLast followed by
            ' MoveFirst makes it the full count before it is used for the set name and GetRows.
            If rsData.RecordCount > 0 Then
                rsData.MoveLast(0)
                rsData.MoveFirst()
            End If
            Dim sName As String = "dsPBS" & rsData.RecordCount.ToString

            mydata = New DataSet(sName)

            dt = New DataTable(SrchTbl)

            Dim fieldName As String
            Dim fType As Integer
            Dim col As DataColumn
            ' DAO field types not matched below keep a String column, so their values are stored
            ' through that String column when rows are added.
            For Each fl As Microsoft.Office.Interop.Access.Dao.Field In rsData.Fields
                fType = fl.Type
                fieldName = fl.Name
                col = New DataColumn(fieldName)

                col.DataType = System.Type.GetType("System.String")
                If rsData.Fields(fieldName).Type = 8 Then
                    col.DataType = System.Type.GetType("System.DateTime")
                ElseIf rsData.Fields(fieldName).Type = 4 Or rsData.Fields(fieldName).Type = 5 Or rsData.Fields(fieldName).Type = 7 Then
                    col.DataType = System.Type.GetType("System.Double")
                ElseIf rsData.Fields(fieldName).Type = 6 Then
                    col.DataType = System.Type.GetType("System.Single")
                ElseIf rsData.Fields(fieldName).Type = 3 Then
                    col.DataType = System.Type.GetType("System.Int32")
                ElseIf rsData.Fields(fieldName).Type = 1 Then
                    col.DataType = System.Type.GetType("System.Boolean")
                End If

                col.ColumnName = fieldName
                dt.Columns.Add(col)
            Next
            mydata.Tables.Add(dt)

            Dim rowCount As Integer = rsData.RecordCount
            Dim ubFields As Integer
            ubFields = rsData.Fields.Count

            intRow = 0
            Dim nrow As DataRow
            Dim stopwatch As New System.Diagnostics.Stopwatch()
            stopwatch.Start()

            If rowCount > 0 Then
                ' GetRows returns an array indexed (field, row). Columns were added in Fields
                ' order, so the same fld index addresses both. With zero rows the table keeps its
                ' columns and has no rows.
                recordsSet = rsData.GetRows(rowCount)
                For intRow = 0 To rowCount - 1
                    nrow = dt.NewRow
                    For fld = 0 To ubFields - 1
                        nrow(fld) = recordsSet(fld, intRow)
                    Next 'fld
                    dt.Rows.Add(nrow)
                Next 'nRow
            Else
            End If
            stopwatch.Stop()

            closeRS(rsData)
            closeDB(qdf)

            Return mydata
        Catch ex As Exception
            Dim errorTxt As String = ex.Message
            Call LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & strSQL)
            mydata.DataSetName = "!" & Mid(errorTxt, 1, 250)
            closeRS(rsData)
            closeDB(qdf)
            Return mydata
        End Try

    End Function

    ''' <summary>
    ''' For a non-local remoteServerIP, the query goes to getServerData with "&amp;" and "&lt;"
    ''' re-encoded as "^" and "`", the reverse of the unescaping the update paths do, so the SQL
    ''' survives the form-encoded request; key is appended only when non-empty. Locally, text from
    ''' GetPBSDataDX is parsed into a table.
    ''' </summary>
    Friend Function GetPBSDataDS(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet

        Dim oData As New DataSet

        Try
            If remoteServerIP > "" And InStr(LCase(remoteServerIP), "localhost") = 0 Then
                oData = getServerData(remoteServerIP, "f=getpbsdatadx&sql=" & sqlCmd.Replace("&", "^").Replace("<", "`") & "&lcn=" & DBLocation & "&db=" & db & "&maxrecs=" & Trim(Str(maxRecords)) & "&typeData=" & CStr(TypedData) & "&serverip=" & "&pageField=" & pageField & "&ownerlock=" & ownerLock.ToString & If(key > "", "&key=" & key, ""))
                Return oData
            End If

            Dim txt As String

            txt = GetPBSDataDX(sqlCmd, DBLocation, db, maxRecords, TypedData, remoteServerIP, pageField, ownerLock, key)

            ' A leading "!" from GetPBSDataDX is turned into an exception, so the catch reports it
            ' through DataSetName like any other failure.
            If Mid(txt, 1, 1) = "!" Then
                Throw New Exception(txt)
            End If

            Dim dt As New DataTable

            ' Text containing "|datatype" is parsed into typed columns; any other text becomes an
            ' untyped table.
            If InStr(LCase(txt), "|datatype") = 0 Then
                dt = CreateDataTableFromDX(txt)
            Else
                dt = CreateTypedDataTableFromDX(txt)
            End If
            ' A numeric table name such as "25" gives fnVal 25 and becomes "Data:25"; any name
            ' with fnVal 0 or less, including "0", is replaced by "Data".
            If fnVal(dt.TableName) > 0 Then
                dt.TableName = "Data:" & dt.TableName
            Else
                dt.TableName = "Data"
            End If
            oData.Tables.Add(dt)

            Return oData

        Catch ex As Exception
            oData.DataSetName = "!" & Mid(ex.Message, 1, 250)
            Call LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & sqlCmd)
            Return oData
        End Try

    End Function

End Class
