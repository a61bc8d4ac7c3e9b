' Provides Access database access for the server, both locally and by forwarding to a remote
' server. UpdateOLEDBSQL runs a batch of write statements through Jet OLE DB. updateRemoteSQL and
' insertRemoteDataSQL send the request as a form POST to a remote page and return its reply text.
' GetPBSData reads one query through DAO into a DataSet. GetPBSDataDX runs a delimited list of
' queries, can count rows first, and joins the text results. The local methods share the client
' escape sequences, the folder-resolution rules and the convention that a reply starting with "!"
' is an error.
Imports System
Imports System.Data
Imports System.Math
Imports System.Text
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Diagnostics
Imports System.Security.Permissions
Imports System.Security
Imports System.IO.Compression
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio


    '*******************   UpdateOLEDBSQL     *****************
    '******************************************************
    '******************************************************
    Friend Function UpdateOLEDBSQL(ByVal sqlExec As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        'some sql  processing strings:
        Dim sGo As String
        Dim sDelim As String
        Dim sDelimIF As String

        ' Unless the caller already holds the lock, a WRITE lock status is requested first. A
        ' reply starting with "!" is stored in PBS.errorMessage and returned, and no statement
        ' runs.
        If Not ownerLock Then
            Dim locked = getLockStatus(dbLocation, "WRITE", "")
            If Mid$(locked, 1, 1) = "!" Then
                PBS.errorMessage = locked
                Return locked
            End If
        End If

        ' These delimiter characters match the ones GetPBSDataDX builds. Here only sGo is used to
        ' split the batch into statements.
        sDelim = Chr(149)
        sDelimIF = Chr(151)
        sGo = Chr(155)

        ' "^" becomes "&" and "`" becomes "<". Unlike GetPBSDataDX, a lone "~" is not turned into
        ' "=" in this method.
        sqlExec = sqlExec.Replace("^", "&").Replace("`", "<")   'reconstruct quotes and ampersands
        ' The two-character tilde escapes stand for the delimiters, so "a~|b" later runs as two
        ' statements, a and b.
        sqlExec = sqlExec.Replace("~~", sDelim)
        sqlExec = sqlExec.Replace("~_", sDelimIF)
        sqlExec = sqlExec.Replace("~|", sGo)

        'create the database path and name
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        ' A location of "./x/y" becomes the site base directory plus "x\y".
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        ' A bare name with no backslash turns its dots into folders, so "data.shop" becomes
        ' "data\shop" and "shop" becomes "\shop".
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If

        ' An empty location falls back to c:\pbsvb, and a trailing backslash is always added.
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"

        Dim cn As OleDb.OleDbConnection
        Dim cm As New OleDb.OleDbCommand
        Dim sConnection As String
        Dim nn As Integer

        Try

            'now create the database object:
            sConnection = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & dbLocation & "\" & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;Mode = ReadWrite;"
            ' One connection is opened and shared by every statement in the batch.
            cn = New OleDb.OleDbConnection(sConnection)
            cm.Connection = cn

            cn.Open()
            ' Statements run in order through setDBOpenString and ExecuteNonQuery with no
            ' transaction. A failure partway leaves the earlier statements applied and the later
            ' ones unrun.
            Dim sSql() As String = sqlExec.Split(sGo)
            For Each s In sSql
                s = PBS.setDBOpenString(s, dbLocation)
                cm.CommandText = s
                nn = cm.ExecuteNonQuery
            Next
            cn.Close()
            cn.Dispose()
            ' Success is the literal "Success". Callers tell it from a failure by the leading "!".
            Return Trim("Success")
        Catch ex As Exception
            ' The failure is logged under the method name and stored with a "!" prefix. Disposal
            ' sits in its own Try so that an error there, such as cn never being assigned, cannot
            ' hide the original message.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = "!" & ex.Message
            Try
                cm.Dispose()
                cn.Dispose()
            Catch ex2 As Exception
            End Try
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Forwards an update to a remote server and returns the reply text unchanged, so a remote "!"
    ''' error passes straight through.
    ''' </summary>
    Friend Function updateRemoteSQL(ByVal updSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal ServerIP As String, Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        Try
            Dim resultStr As String
            Dim remoteStr As String
            Dim protocolStr As String = setProtocol(ServerIP) & "/peachonline/peachonlineserver.aspx"

            remoteStr = ""
            ' The request is a url-encoded form body whose fields are named f, sql, lcn, db,
            ' serverip and ownerLock.
            resultStr = "f=updatesql&sql=" & updSQL & "&lcn=" & DBLocation & "&db=" & db & "&serverip=" & "&ownerLock=" & ownerLock.ToString
            ' fnPOLKey transforms the whole body, then every "%" it contains is replaced with
            ' Chr(30) before sending.
            resultStr = fnPOLKey(resultStr).Replace("%", Chr(30))

            ' Setting Proxy to Nothing sends the request directly. ASCII encoding turns any
            ' non-ASCII character in the body into "?".
            Using wClient As New Net.WebClient
                wClient.Proxy = Nothing
                wClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim byteArray As Byte() = System.Text.Encoding.ASCII.GetBytes(resultStr)

                ' UploadData blocks until the remote page answers. Network or HTTP errors land in
                ' the Catch below.
                Dim byteresult As Byte() = wClient.UploadData(New Uri(protocolStr), "POST", byteArray)
                remoteStr = Text.Encoding.ASCII.GetString(byteresult)
                Return remoteStr
            End Using
        Catch ex As Exception
            ' Here PBS.errorMessage gets the bare message, while the return value carries the "!"
            ' prefix.
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return ("!" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same transport as updateRemoteSQL but with f=insertdatasql, and sends both the
    ''' update and the read SQL with no lock flag.
    ''' </summary>
    Friend Function insertRemoteDataSQL(ByVal updSQL As String, ByVal getSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal ServerIP As String) As String
        Try
            Dim resultStr As String
            Dim remoteStr As String
            Dim protocolStr As String = setProtocol(ServerIP) & "/peachonline/peachonlineserver.aspx"

            remoteStr = ""


            resultStr = "f=insertdatasql&updsql=" & updSQL & "&getsql=" & getSQL & "&lcn=" & DBLocation & "&db=" & db
            resultStr = fnPOLKey(resultStr).Replace("%", Chr(30))

            Using wClient As New Net.WebClient
                wClient.Proxy = Nothing
                wClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim byteArray As Byte() = System.Text.Encoding.ASCII.GetBytes(resultStr)

                Dim byteresult As Byte() = wClient.UploadData(New Uri(protocolStr), "POST", byteArray)
                remoteStr = Text.Encoding.ASCII.GetString(byteresult)

                Return remoteStr

            End Using
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            PBS.errorMessage = ex.Message
            Return ("!" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet named "dsPBS" plus the row count, holding one table named SrchTbl. A
    ''' failure does not throw; it comes back in DataSetName as "!" plus the message.
    ''' </summary>
    Friend Function GetPBSData(ByVal strSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, Optional ByVal db As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet
        Dim ds As New DataSet
        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database
        Dim rsTemp As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim I As Integer, J As Integer, iDefCol As Integer
        Dim EOF As Integer
        Dim tempTable As Object = New Object
        Dim cdString As String
        Dim dbFile As String
        Dim I2 As Integer
        Dim J2 As Integer
        Dim dtData As DataTable
        Dim drDataRow As DataRow


        Try
            ' The file defaults to pbs.mdb, and a non-empty db overrides it.
            dbFile = "pbs.mdb"
            If db > "" Then dbFile = db

            ' Lowercasing first lets the file-name checks below match any case. The Replace swaps
            ' every "./" in the string, not just the leading one.
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' A location that contains one of five known file names has that name removed and uses
            ' it as dbFile with fixed capitalisation, overriding db. For example,
            ' "c:\data\pbo.mdb" gives "c:\data" and PBO.mdb.
            If InStr(DBLocation, "\pbs.mdb") > 0 Then
                dbFile = "PBS.mdb"
                DBLocation = DBLocation.Replace("\pbs.mdb", "")
            End If
            If InStr(DBLocation, "\pbo.mdb") > 0 Then
                dbFile = "PBO.mdb"
                DBLocation = DBLocation.Replace("\pbo.mdb", "")
            End If
            If InStr(DBLocation, "\pbsref.mdb") > 0 Then
                dbFile = "PBSRef.mdb"
                DBLocation = DBLocation.Replace("\pbsref.mdb", "")
            End If
            If InStr(DBLocation, "\pbsprint.mdb") > 0 Then
                dbFile = "PBSPrint.mdb"
                DBLocation = DBLocation.Replace("\pbsprint.mdb", "")
            End If
            If InStr(DBLocation, "\peachrpt.mdb") > 0 Then
                dbFile = "peachrpt.mdb"
                DBLocation = DBLocation.Replace("\peachrpt.mdb", "")
            End If

            ' This is the same bare-name rule as the other methods, converting dots to backslashes
            ' one character at a time.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For I = 1 To Len(DBLocation)
                    If Mid$(DBLocation, I, 1) = "." Then Mid$(DBLocation, I, 1) = "\"
                Next I
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            ' Locations containing a "\reports\" folder are remapped by setDBLcn.
            If InStr(LCase(DBLocation), "\reports\") > 0 Then DBLocation = setDBLcn(DBLocation)
            '20120126 - changed below to check if porting from pbs...
            db1 = DBEngine.OpenDatabase(DBLocation & dbFile, False, True, ";pwd=" & dbPwd)

            ' For pbs.mdb queries whose text contains pbstrans or stktrans anywhere, the BusInfo
            ' Activated999 flag decides whether sql999 rewrites the query. Any error reading the
            ' flag leaves the query unchanged.
            If LCase(dbFile) = "pbs.mdb" And (InStr(LCase(strSQL), "pbstrans") > 0 Or InStr(LCase(strSQL), "stktrans") > 0) Then
                Try
                    Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset("Select Activated999 from BusInfo")
                    Dim swOn999 As Boolean = rs.Fields("Activated999").Value
                    closeRS(rs)
                    If swOn999 Then strSQL = sql999(strSQL)
                Catch ex As Exception
                    'some problems opening the column
                End Try
            End If

            strSQL = PBS.setDBOpenString(strSQL, DBLocation)
            rsTemp = db1.OpenRecordset(strSQL)

            ' DAO's RecordCount is exact only after visiting the last row. MoveLast then MoveFirst
            ' makes it complete before it names the DataSet and sizes GetRows.
            If rsTemp.RecordCount > 0 Then
                rsTemp.MoveLast(0)
                rsTemp.MoveFirst()
            End If

            ' For example, 12 rows give a DataSet named "dsPBS12".
            cdString = "dsPBS" & (rsTemp.RecordCount.ToString)
            ds = New DataSet(cdString)
            dtData = New DataTable(SrchTbl)

            'Add Columns to Dataset DataTable
            For Each fld As Microsoft.Office.Interop.Access.Dao.Field In rsTemp.Fields
                ' Field type 8 maps to DateTime, 3 through 7 map to Double, and 1 maps to Boolean.
                ' Every other type stays String.
                Dim fieldtyp As Integer = fld.Type
                Dim fieldName As String = fld.Name
                Dim dcCol As New DataColumn(fieldName)
                dcCol.DataType = System.Type.GetType("System.String")
                If rsTemp.Fields(fieldName).Type = 8 Then dcCol.DataType = System.Type.GetType("System.DateTime")
                If rsTemp.Fields(fieldName).Type = 4 Or rsTemp.Fields(fieldName).Type = 5 Or rsTemp.Fields(fieldName).Type = 6 Or rsTemp.Fields(fieldName).Type = 7 Then dcCol.DataType = System.Type.GetType("System.Double")
                If rsTemp.Fields(fieldName).Type = 3 Then dcCol.DataType = System.Type.GetType("System.Double")
                If rsTemp.Fields(fieldName).Type = 1 Then dcCol.DataType = System.Type.GetType("System.Boolean")
                dcCol.ColumnName = fieldName
                dtData.Columns.Add(dcCol)
            Next

            ds.Tables.Add(dtData)

            ' GetRows returns a two-dimensional array indexed by field and then by row, which is
            ' why cells are read as tempTable(column, row).
            EOF = rsTemp.RecordCount
            iDefCol = rsTemp.Fields.Count
            J = 0
            ' With zero rows, the table keeps its columns and has no rows.
            If EOF > 0 Then
                tempTable = rsTemp.GetRows(EOF)

                For I2 = 0 To EOF - 1 'Rows
                    drDataRow = dtData.NewRow

                    For J2 = 0 To iDefCol - 1 ' Columns
                        drDataRow(J2) = tempTable(J2, I2)
                    Next
                    dtData.Rows.Add(drDataRow)
                Next
            Else
            End If

            closeRS(rsTemp)
            closeDB(db1)
            Return ds

        Catch ex As Exception
            ' The SQL is logged with the message, and DataSetName carries at most 250 characters
            ' of it. ds may already hold the table and some rows, so callers must check the name
            ' first.
            Dim msg As String = ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & strSQL)
            ds.DataSetName = "!" & Mid(msg, 1, 250)
            closeRS(rsTemp)
            closeDB(db1)
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Returns text: each query's result is joined with "~~", or the whole reply is "!" plus a
    ''' message on failure.
    ''' </summary>
    Friend Function GetPBSDataDX(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        Dim sw As Stopwatch = New Stopwatch
        Dim sw2 As Stopwatch = New Stopwatch
        sw.Start()
        sw2.Start()
        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database
        Dim rsTemp As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim I As Integer
        Dim resultStr As String
        Dim DXString As String
        Dim strArray() As String, pageArray() As String
        Dim selectedSQL As String
        Dim sGo As String, sDelim As String, sDelimIF As String
        Dim countSQL As String
        Dim copyField As String
        Dim pivotSQL As String

        ' Any location under peach\peachacc, written with one or two backslashes, is replaced by
        ' p:\peachacc.
        If InStr(LCase(DBLocation), "peach\peachacc") > 0 Or InStr(LCase(DBLocation), "peach\\peachacc") > 0 Then
            DBLocation = "p:\peachacc"
        End If

        'first, if there is a remote IP Address, then asynch call the remote
        If remoteServerIP > "" Then
            ' With a remote IP, the whole request is handed to getRemotePbsDataDX before any lock
            ' check or parsing.
            Return getRemotePbsDataDX(sqlCmd, DBLocation, db, remoteServerIP, maxRecords, TypedData, pageField, ownerLock, key)
        End If

        ' A READ lock reply starting with "!" is returned as is. Unlike the update path,
        ' PBS.errorMessage is not set here.
        If Not ownerLock Then
            Dim locked = getLockStatus(DBLocation, "READ", "")
            If Mid$(locked, 1, 1) = "!" Then Return locked
        End If

        'prepare and parse the delimited sql code into an array

        sDelim = Chr(149)
        sDelimIF = Chr(151)
        sGo = Chr(155)

        sqlCmd = sqlCmd.Replace("~~", sDelim)          'maintain tilda tilda for a true tilda in the client...
        sqlCmd = sqlCmd.Replace("~_", sDelimIF)
        sqlCmd = sqlCmd.Replace("~|", sGo)
        pageField = pageField.Replace("~~", sDelim)
        ' pageField is split the same way, so its Nth entry goes with the Nth query.
        strArray = sqlCmd.Split(sDelim)
        pageArray = pageField.Split(sDelim)

        Dim spO As Stopwatch = New Stopwatch
        spO.Start()

        Try
            'create the database path and name
            If DBLocation = "." Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                DBLocation = DBLocation.Replace(".", "\")
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            If InStr(LCase(DBLocation), "\reports\") > 0 Then DBLocation = setDBLcn(DBLocation)
            'now create the database object:

            sw2.Stop()

            ' The db file name is used as given. The known-file stripping from GetPBSData is not
            ' applied here.
            db1 = DBEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
            spO.Stop()

            Dim swOn999 As Boolean = False
            ' The Activated999 flag is read once and applied to both the count queries and the
            ' data queries.
            If LCase(db) = "pbs.mdb" And (InStr(LCase(sqlCmd), "pbstrans") > 0 Or InStr(LCase(sqlCmd), "stktrans") > 0) Then
                Try
                    Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = db1.OpenRecordset("Select Activated999 from BusInfo")
                    swOn999 = rs.Fields("Activated999").Value
                    closeRS(rs)
                Catch ex As Exception
                    'some problems opening the column
                End Try
            End If

            Dim countStr As String = ""
            Dim c2 As Integer

            Dim spC As Stopwatch = New Stopwatch
            Dim spQry As Stopwatch = New Stopwatch
            spQry.Start()

            For I = 0 To strArray.Length - 1
                countSQL = ""
                countStr = ""
                selectedSQL = strArray(I)
                ' A "~" left after the pair replacements stands for "=", so "where a~1" becomes
                ' "where a=1".
                selectedSQL = selectedSQL.Replace("^", "&").Replace("`", "<").Replace("~", "=")   'reconstruct quotes and ampersands
                ' Rows are counted first only when maxRecords is positive or the query uses " top
                ' ".
                If maxRecords > 0 Or InStr(LCase(selectedSQL), " top ") > 0 Then
                    spQry.Start()
                    ' For a plain column list, the column names are extracted. "Select Part,
                    ' Price1 from Product" cuts to "Select Part, Price1 f", which splits into
                    ' "Select Part" and " Price1 f", trims to "Part" and "Price1", and joins as
                    ' "Part,Price1".
                    If InStr(selectedSQL, ",") > 0 And InStr(selectedSQL, ".") = 0 And InStr(LCase(selectedSQL), "sum") = 0 And InStr(LCase(selectedSQL), "count") = 0 And InStr(LCase(selectedSQL), "transform") = 0 Then
                        Dim II As Integer = InStr(LCase(selectedSQL), " from ") + 1
                        Dim newSql As String = Mid(selectedSQL, 1, II)
                        newSql = newSql.Replace(" ,", ",")
                        Dim csArray() As String = newSql.Split(",")

                        Dim cleanstr As String = csArray(0)
                        Dim [cstr] As Integer = 0
                        Dim cmax As Integer = csArray.Length
                        Dim endcstr As Integer
                        Dim cn As Integer
                        For cn = 1 To Len(cleanstr)
                            If Mid(cleanstr, cn, 1) = " " Then
                                [cstr] = cn
                            End If
                        Next
                        csArray(0) = Mid(cleanstr, [cstr], Len(cleanstr) - [cstr] + 1)

                        cleanstr = Trim(csArray(cmax - 1))
                        endcstr = 0
                        For cn = 1 To Len(cleanstr)
                            If Mid(cleanstr, cn, 1) = " " Then
                                endcstr = cn
                                Exit For
                            End If
                        Next
                        csArray(cmax - 1) = Mid(cleanstr, 1, endcstr)
                        countStr = String.Join(",", csArray)
                        countStr = countStr.Replace(" ", "")
                    End If

                    ' The count query keeps the text from "from" up to just before "order by", or
                    ' "pivot" when there is no order by. "Select Part from Product order by Part"
                    ' gives "Select Count (*) from Product".
                    Dim i2 As Integer = InStr(LCase(selectedSQL), " from ") + 1
                    Dim j2 As Integer = InStr(LCase(selectedSQL), "order by")
                    If j2 = 0 Then j2 = InStr(LCase(selectedSQL), "pivot")

                    If j2 > 0 Then
                        countSQL = "Select Count (*) " & Mid(selectedSQL, i2, j2 - i2 - 1)
                    Else
                        countSQL = "Select Count (*) " & Mid(selectedSQL, i2, Len(selectedSQL) - i2 + 1)
                    End If

                    If swOn999 Then countSQL = sql999(countSQL)

                    countSQL = PBS.setDBOpenString(countSQL, DBLocation)
                    ' A failed open is retried once after Delay. A second failure is rethrown with
                    ' only its message and aborts the whole batch.
                    Try
                        rsTemp = db1.OpenRecordset(countSQL)
                    Catch ex As Exception
                        Delay()
                        Try
                            rsTemp = db1.OpenRecordset(countSQL)
                        Catch exa As Exception
                            Throw New Exception(exa.Message)
                        End Try
                    End Try
                    c2 = 0
                    ' c2 holds the count from the first column, and is 0 when counting was
                    ' skipped.
                    If rsTemp.RecordCount > 0 Then c2 = rsTemp.Fields(0).Value
                    closeRS(rsTemp)
                Else
                    c2 = 0
                End If
                spQry.Stop()
                spC.Start()
                If swOn999 Then selectedSQL = sql999(selectedSQL)
                selectedSQL = PBS.setDBOpenString(selectedSQL, DBLocation)
                Try
                    rsTemp = db1.OpenRecordset(selectedSQL)
                Catch ex As Exception
                    Delay()
                    Try
                        rsTemp = db1.OpenRecordset(selectedSQL)
                    Catch excp As Exception
                        Throw New Exception(excp.Message)
                    End Try
                End Try
                ' A missing page-name entry for this query leaves pgname empty instead of failing.
                Dim pgname As String = ""
                If pageField > "" Then 'this section is only called when using a page break...specific for Lien Reports...
                    If Not pageArray.Length <= I Then     'added 20120723 due to a bug
                        pgname = pageArray(I)
                    End If
                End If
                ' Any " as " in the final SQL clears the column list, so aliased queries pass
                ' none.
                If InStr(LCase(selectedSQL), " as ") > 0 Then countStr = ""
                ' TypedData chooses the typed builder. Both builders receive the same recordset,
                ' count, column list, limit and page name.
                If Not TypedData Then
                    resultStr = CreateDXFromRecordset(rsTemp, c2, countStr, maxRecords, pgname)
                Else
                    resultStr = CreateTypedDXFromRecordset(rsTemp, c2, countStr, maxRecords, pgname)
                End If
                ' Results are joined with "~~", the same separator the client used between
                ' queries.
                If I = 0 Then DXString += resultStr Else DXString = DXString & "~~" & resultStr

                closeRS(rsTemp)
            Next
            spC.Stop()
            closeDB(db1)
            sw.Stop()
            GetPBSDataDX = DXString

        Catch ex As Exception
            ' On any failure the earlier results are discarded, the whole sqlCmd is logged and
            ' only "!" plus the message is returned.
            Dim msg As String = "!" & ex.Message
            closeRS(rsTemp)
            closeDB(db1)
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & sqlCmd)
            GetPBSDataDX = msg
            Exit Function
        End Try

    End Function

End Class
