' Runs SQL against Access databases through DAO and returns the rows either as a DataSet or as
' delimited "DX" text, fetched locally or by HTTP POST to a remote server. GetPBSDataDS is the
' entry point: a non-empty address without "localhost" goes to GetPBSData, which builds typed
' columns straight from the recordset, while every other call goes to GetPBSDataDX and its text is
' turned into a DataTable. GetPBSDataDX either forwards to getRemotePbsDataDX or opens the
' database itself, runs each "~~"-separated statement and joins the DX results. Both local readers
' normalise the folder path the same way and rewrite SQL through sql999 when BusInfo.Activated999
' is set. Failures are returned, not thrown: a leading "!" on the DataSetName or on the returned
' string carries the message.
Imports Microsoft.Office.Interop.Access.Dao

Partial Friend Class UpdateInvoice


    ''' <summary>
    ''' Callers must check DataSetName for a leading "!" because errors never propagate out of this
    ''' method.
    ''' </summary>
    Friend Function GetPBSDataDS(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet
        Dim dsPBS As New DataSet

        Try

            ' Any non-empty string compares greater than "". An address containing "localhost" in
            ' any letter case, such as "LocalHost:8080", takes the Else branch, where GetPBSDataDX
            ' still sends it on to getRemotePbsDataDX because it is non-empty.
            If remoteServerIP > "" And InStr(LCase(remoteServerIP), "localhost") = 0 Then
                ' The table is named "Data", the same name the other branch falls back to.
                dsPBS = GetPBSData(sqlCmd, "Data", DBLocation, db, maxRecords, TypedData, remoteServerIP, pageField, ownerLock, key)
            Else
                'Execute PBS SELECT SQL
                Dim sDX As String = GetPBSDataDX(sqlCmd, DBLocation, db, maxRecords, TypedData, remoteServerIP, pageField, ownerLock, key)
                ' A DX string beginning with "!" is an error message; throwing it sends it to the
                ' Catch below, which stores it in DataSetName.
                If Mid(sDX, 1, 1) = "!" Then Throw New Exception(sDX)

                'Convert DX to DT
                Dim dt As New DataTable
                ' The text "|datatype" anywhere in the DX, in any case, selects the typed
                ' converter; otherwise the untyped one builds the table.
                If InStr(LCase(sDX), "|datatype") = 0 Then dt = CreateDataTableFromDX(sDX) Else dt = CreateTypedDataTableFromDX(sDX)
                ' A converter table name that fnVal evaluates above zero is kept as a suffix, e.g.
                ' "12" gives "Data:12"; anything else gives plain "Data".
                If fnVal(dt.TableName) > 0 Then dt.TableName = "Data:" & dt.TableName Else dt.TableName = "Data"
                dsPBS.Tables.Add(dt)
            End If

            Return dsPBS

        Catch ex As Exception
            ' Mid keeps at most the first 250 characters of the message.
            dsPBS.DataSetName = "!" & Mid(ex.Message, 1, 250)
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & sqlCmd)
            Return dsPBS
        End Try
    End Function

    ''' <summary>
    ''' SrchTbl names the DataTable, and the DataSet is named "dsPBS" plus the row count, e.g. 42
    ''' rows give "dsPBS42".
    ''' </summary>
    Friend Function GetPBSData(ByVal strSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, Optional ByVal db As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet
        Dim fld As Field
        Dim fieldType As Integer
        Dim i As Integer
        Dim x As Integer
        Dim rst As Recordset
        Dim dbs As Database
        Dim n As String
        Dim dsName As String
        Dim DTable As DataTable
        Dim records As Integer
        Dim fields As Integer
        Dim FNo As Integer
        Dim v As Object = New Object
        Dim dsPBS As New DataSet

        Try
            ' The file name defaults to pbs.mdb unless db is given; a known file name inside
            ' DBLocation overrides both.
            n = "pbs.mdb"
            If (db > "") Then n = db

            ' Lowercasing the whole path lets the file-name checks below match regardless of how
            ' the caller capitalised them.
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' A known file name is moved from the path into n with its fixed capitalisation, e.g.
            ' "c:\data\pbsref.mdb" becomes folder "c:\data" and n "PBSRef.mdb"; "\pbs.mdb" does
            ' not match inside "\pbsref.mdb".
            If InStr(DBLocation, "\pbs.mdb") > 0 Then
                n = "PBS.mdb"
                DBLocation = DBLocation.Replace("\pbs.mdb", "")
            End If
            If InStr(DBLocation, "\pbo.mdb") > 0 Then
                n = "PBO.mdb"
                DBLocation = DBLocation.Replace("\pbo.mdb", "")
            End If
            If InStr(DBLocation, "\pbsref.mdb") > 0 Then
                n = "PBSRef.mdb"
                DBLocation = DBLocation.Replace("\pbsref.mdb", "")
            End If
            If InStr(DBLocation, "\pbsprint.mdb") > 0 Then
                n = "PBSPrint.mdb"
                DBLocation = DBLocation.Replace("\pbsprint.mdb", "")
            End If
            If InStr(DBLocation, "\peachrpt.mdb") > 0 Then
                n = "peachrpt.mdb"
                DBLocation = DBLocation.Replace("\peachrpt.mdb", "")
            End If
            ' A location without backslashes is read as dotted notation: every "." becomes "\", so
            ' "data.live" becomes "data\live", and a dotless "data" becomes "\data".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"
            ' The trailing backslash lets the file name be appended directly when opening.
            If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

            If InStr(LCase(DBLocation), "\reports\") > 0 Then DBLocation = setDBLcn(DBLocation)

            ' Opened shared (not exclusive) and read-only, with the password taken from dbPwd.
            dbs = DBEngine.OpenDatabase(DBLocation & n, False, True, ";pwd=" & dbPwd)

            'Check if 999 implementation
            If LCase(n) = "pbs.mdb" And (InStr(LCase(strSQL), "pbstrans") > 0 Or InStr(LCase(strSQL), "stktrans") > 0) Then
                Try
                    Dim rs As Recordset = dbs.OpenRecordset("Select Activated999 from BusInfo")
                    Dim is999 As Boolean = rs.Fields("Activated999").Value
                    closeRS(rs)
                    If is999 Then
                        strSQL = sql999(strSQL)
                    End If
                Catch ex1999 As Exception

                End Try
            End If

            ' Applied after the 999 rewrite, so it receives the final statement.
            strSQL = setDBOpenString(strSQL, DBLocation)
            rst = dbs.OpenRecordset(strSQL)
            ' DAO RecordCount only counts rows visited so far; moving to the last row makes it
            ' exact before it names the DataSet and sizes GetRows.
            If rst.RecordCount > 0 Then
                rst.MoveLast()
                rst.MoveFirst()
            End If

            dsName = "dsPBS" & rst.RecordCount.ToString
            dsPBS = New DataSet(dsName)
            DTable = New DataTable(SrchTbl)

            For Each fld In rst.Fields
                fieldType = fld.Type
                n = fld.Name

                Dim dc As DataColumn = New DataColumn(n)
                ' Text, memo and any DAO type not matched below stay String.
                dc.DataType = Type.GetType("System.String")

                If rst.Fields(n).Type = DataTypeEnum.dbDate Then
                    dc.DataType = Type.GetType("System.DateTime")

                ElseIf rst.Fields(n).Type = DataTypeEnum.dbLong Or rst.Fields(n).Type = DataTypeEnum.dbCurrency Or rst.Fields(n).Type = DataTypeEnum.dbSingle Or rst.Fields(n).Type = DataTypeEnum.dbDouble Then
                    dc.DataType = Type.GetType("System.Double")

                ElseIf rst.Fields(n).Type = DataTypeEnum.dbInteger Then
                    dc.DataType = Type.GetType("System.Double")

                ElseIf rst.Fields(n).Type = DataTypeEnum.dbBoolean Then
                    dc.DataType = Type.GetType("System.Boolean")

                End If
                dc.ColumnName = n
                DTable.Columns.Add(dc)

            Next

            dsPBS.Tables.Add(DTable)

            records = rst.RecordCount
            fields = rst.Fields.Count()
            FNo = 0
            If records > 0 Then

                ' GetRows returns a two-dimensional array indexed (field, row), which is why the
                ' copy reads v(x, i); passing RecordCount fetches every row in one call.
                v = rst.GetRows(records)
                For i = 0 To records - 1
                    Dim newRow As DataRow = DTable.NewRow()
                    For x = 0 To fields - 1
                        newRow(x) = v(x, i)
                    Next
                    DTable.Rows.Add(newRow)
                Next
            Else

            End If

            closeRS(rst)
            closeDB(dbs)


            Return dsPBS

        Catch generalException As Exception

            ' These can still be Nothing when the failure came before the database or recordset
            ' was opened.
            closeRS(rst)
            closeDB(dbs)
            Dim strError = generalException.Message
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, generalException.Message & " " & strSQL)
            ' The returned DataSet is whatever had been built so far, renamed to carry the error.
            dsPBS.DataSetName = "!" & Mid(strError, 1, 250)
            Return dsPBS
        End Try

    End Function

    ''' <summary>
    ''' Each statement is opened against one shared database connection and its DX output is
    ''' appended in order; any failure returns "!" plus the message instead of partial results.
    ''' </summary>
    Friend Function GetPBSDataDX(ByVal sqlCmd As String, ByVal DBLocation As String, ByVal db As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String

        'DB can be PBS.mdb, PBSRef.mdb, PBSPrint.mdb or a specific database
        Dim StartAt As New Stopwatch
        StartAt.Start()
        Dim OpenTime As New Stopwatch
        OpenTime.Start()
        Dim DXSet As String
        Dim recs As Integer
        Dim sqlItem As String
        Dim r As String

        ' Both single and doubled backslash spellings are matched, and either way the whole
        ' location is replaced.
        If InStr(LCase(DBLocation), "peach\peachacc") > 0 Or InStr(LCase(DBLocation), "peach\\peachacc") > 0 Then DBLocation = "p:\peachacc" 'over-ride peach installation for local db

        ' The remote path skips the lock check and all local path handling.
        If remoteServerIP > "" Then
            r = getRemotePbsDataDX(sqlCmd, DBLocation, db, remoteServerIP, maxRecords, TypedData, pageField, ownerLock, key)
        Else

            ' A "!" reply from getLockStatus is returned as is, before any database is opened.
            If Not ownerLock Then
                Dim err As String = getLockStatus(DBLocation, "READ", "")
                If Mid(err, 1, 1) = "!" Then
                    r = err
                    Return r
                End If
            End If

            Dim recs1 As String = ""
            Dim lst As String = ""
            Dim sum As String = ""

            ' These single characters stand in for the escape pairs. The pairs are replaced before
            ' splitting and before the later "~" to "=" step, so "~_" and "~|" survive as their
            ' own characters rather than becoming "=_" and "=|".
            Dim Csv As String = Chr(149) '0149
            Dim Tilda As String = Chr(151)
            Dim Pipe As String = Chr(155)

            sqlCmd = sqlCmd.Replace("~~", Csv)
            sqlCmd = sqlCmd.Replace("~_", Tilda)
            sqlCmd = sqlCmd.Replace("~|", Pipe)

            pageField = pageField.Replace("~~", Csv)
            ' "a~~b" yields two statements; pageField is split the same way so page field i pairs
            ' with statement i.
            Dim sqlCmds = sqlCmd.Split(Csv)
            Dim pageFields = pageField.Split(Csv)

            Dim OpenSW As New Stopwatch
            OpenSW.Start()
            Dim dbs As Database = Nothing
            Try
                ' "." alone means the application base directory itself.
                If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory

                If Left(DBLocation, 2) = "./" Then
                    ' "./x/y" becomes the base directory followed by "x\y".
                    DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                    DBLocation = DBLocation.Replace("/", "\")
                End If

                If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                    If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                    DBLocation = DBLocation.Replace(".", "\")
                End If

                If DBLocation = "" Then DBLocation = "c:\pbsvb"
                If Right(DBLocation, 1) <> "\" Then DBLocation = DBLocation & "\"

                If InStr(LCase(DBLocation), "\reports\") > 0 Then DBLocation = setDBLcn(DBLocation)

                OpenTime.Stop()


                ' Unlike GetPBSData, db is appended with no default file name and no extraction
                ' from the path.
                dbs = DBEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)

                OpenSW.Stop() 'open db timer

                'Check if 999 implementation
                Dim is999 As Boolean = False
                ' The flag is read once, tested against the whole unsplit command, and then
                ' applies to every statement and every count query.
                If LCase(db) = "pbs.mdb" And (InStr(LCase(sqlCmd), "pbstrans") > 0 Or InStr(LCase(sqlCmd), "stktrans") > 0) Then
                    Try
                        Dim rs As Recordset = dbs.OpenRecordset("Select Activated999 from BusInfo")
                        is999 = rs.Fields("Activated999").Value
                        closeRS(rs)
                    Catch ex1999 As Exception

                    End Try
                End If

                lst = ""
                Dim TSW As New Stopwatch
                Dim ZSW As New Stopwatch
                ZSW.Start()
                For SQLi = 0 To sqlCmds.Length - 1

                    sqlItem = ""
                    lst = ""
                    sqlItem = CStr(sqlCmds(SQLi))
                    ' Reverses the encoding getRemotePbsDataDX applies before posting ("&" to "^",
                    ' "<" to "`"), and turns "~" into "=".
                    sqlItem = sqlItem.Replace("^", "&").Replace("`", "<").Replace("~", "=")

                    ' Without maxRecords or a " top " clause no count query runs and recs stays 0.
                    If maxRecords > 0 Or InStr(LCase(sqlItem), " top ") > 0 Then 'Find the rec count
                        ZSW.Start()
                        ' For simple selects the column list is recovered as text. For "Select a,
                        ' b, c from T order by a", s is "Select a, b, c f", which splits into
                        ' "Select a", " b", " c f"; trimming the ends and removing spaces gives
                        ' "a,b,c".
                        If InStr(sqlItem, ",") > 0 And InStr(sqlItem, ".") = 0 And InStr(LCase(sqlItem), "sum") = 0 And InStr(LCase(sqlItem), "count") = 0 And InStr(LCase(sqlItem), "transform") = 0 Then
                            Dim f As Integer = InStr(LCase(sqlItem), " from ") + 1
                            Dim s As String = Mid(sqlItem, 1, f)
                            s = s.Replace(" ,", ",")
                            Dim cols() As String = s.Split(",")

                            Dim str As String = cols(0)
                            Dim ipx As Integer = 0
                            Dim k As Integer = cols.Length
                            For i = 1 To Len(str)
                                If Mid(str, i, 1) = " " Then ipx = i
                            Next
                            ' Keeps the text from the last space of the first piece, dropping
                            ' "Select" and any keyword before the first column.
                            cols(0) = Mid(str, ipx, Len(str) - ipx + 1)
                            Dim st As String = Trim(cols(k - 1))
                            Dim pe As Integer = 0
                            For i = 1 To Len(st)
                                If Mid(st, i, 1) = " " Then pe = i : Exit For
                            Next
                            ' Keeps the text up to the first space of the last piece, dropping the
                            ' "f" left over from "from".
                            cols(k - 1) = Mid(st, 1, pe)

                            lst = String.Join(",", cols)
                            lst = lst.Replace(" ", "")
                        End If


                        'Add the count field only
                        Dim ipq As Integer = InStr(LCase(sqlItem), " from ") + 1
                        ' The count covers the FROM clause up to ORDER BY, or PIVOT when there is
                        ' no ORDER BY. For "Select a from T order by a", ipq is 10 and frm is 17,
                        ' so Mid takes 6 characters, "from T".
                        Dim frm As Integer = InStr(LCase(sqlItem), "order by")
                        If frm = 0 Then
                            frm = InStr(LCase(sqlItem), "pivot")
                        End If
                        If frm > 0 Then
                            recs1 = "Select Count (*) " & Mid(sqlItem, ipq, frm - ipq - 1)
                        Else
                            recs1 = "Select Count (*) " & Mid(sqlItem, ipq, Len(sqlItem) - ipq + 1)
                        End If
                        If is999 Then recs1 = sql999(recs1)
                        recs1 = setDBOpenString(recs1, DBLocation)
                        Dim Trs As Recordset
                        ' A failed open is retried once after Delay(); a second failure is
                        ' rethrown with only its message and ends the whole call.
                        Try
                            Trs = dbs.OpenRecordset(recs1)
                        Catch tex As Exception
                            Delay()
                            Try
                                Trs = dbs.OpenRecordset(recs1)
                            Catch texa As Exception
                                Throw New Exception(texa.Message)
                            End Try
                        End Try
                        recs = 0
                        ' The first column of the count row becomes recs; an empty result leaves
                        ' 0.
                        If Trs.RecordCount > 0 Then recs = CInt(Trs.Fields(0).Value)
                        closeRS(Trs)

                    Else
                        recs = 0
                    End If

                    ZSW.Stop()
                    TSW.Start()

                    If is999 Then sqlItem = sql999(sqlItem)

                    sqlItem = setDBOpenString(sqlItem, DBLocation)
                    Dim rst As Recordset
                    Try
                        rst = dbs.OpenRecordset(sqlItem)
                    Catch ex As Exception
                        Delay()
                        Try
                            rst = dbs.OpenRecordset(sqlItem)
                        Catch exa As Exception
                            Throw New Exception(exa.Message)
                        End Try
                    End Try

                    Dim pageFldsItem As String = ""
                    ' Page fields are matched to statements by position; a missing entry gives "".
                    If pageField > "" Then
                        If pageFields.Length > SQLi Then
                            pageFldsItem = pageFields(SQLi)
                        End If
                    End If
                    ' Any " as " alias in the final statement discards the recovered column list.
                    If InStr(LCase(sqlItem), " as ") > 0 Then lst = ""
                    If Not TypedData Then
                        DXSet = CreateDXFromRecordset(rst, recs, lst, maxRecords, pageFldsItem)
                    Else
                        DXSet = CreateTypedDXFromRecordset(rst, recs, lst, maxRecords, pageFldsItem)
                    End If

                    ' Two statements producing A and B give "A~~B", the same separator used to
                    ' split the input.
                    If SQLi = 0 Then
                        sum = sum & DXSet
                    Else
                        sum = sum & "~~" & DXSet
                    End If

                    closeRS(rst)

                Next
                TSW.Stop()

                closeDB(dbs)
                StartAt.Stop()

                r = sum

            Catch ex As Exception
                ' A failure in any statement discards output already built for earlier ones.
                Dim strError As String = "!" & ex.Message
                closeDB(dbs)
                LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & " " & sqlCmd)
                r = strError
            End Try
        End If

        Return r

    End Function

    Friend Function getRemotePbsDataDX(ByVal strSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal ServerIP As String, Optional ByVal maxRecords As Integer = 0, Optional ByVal typedData As Boolean = False, Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        Try

            Dim sIP As String
            If InStr(LCase(ServerIP), "aspx") > 0 Then
                If InStr(ServerIP, "//") = 0 Then
                    sIP = "http://" & ServerIP
                Else
                    sIP = ServerIP
                End If
            Else
                sIP = "http://" & ServerIP & "/peachonline/peachonlineserver.aspx"
            End If

            Dim Result As String = ""
            ' Only "&" and "<" in the SQL are escaped, as "^" and "`"; the other values are
            ' inserted unencoded. serverip is always sent empty, typedData and ownerLock are sent
            ' as "True" or "False", and key is sent only when non-empty.
            Dim q = "f=getpbsdatadx&sql=" & strSQL.Replace("&", "^").Replace("<", "`") & "&lcn=" & DBLocation & "&db=" & db & "&maxrecs=" & Trim(Str(maxRecords)) & "&typeData=" & typedData & "&serverip=&pageField=" & pageField & "&ownerlock=" & ownerLock.ToString & If(key > "", "&key=" & key, "")
            q = fnPOLKey(q)

            Using client As New System.Net.WebClient

                ' With no proxy set, the request goes straight to the server and ignores any
                ' system proxy.
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim strPost As Byte() = System.Text.Encoding.UTF8.GetBytes(q)
                ' The body is posted as UTF-8 and the reply is decoded as UTF-8 and returned
                ' unchanged, so a server-side "!" error reaches the caller as is.
                Dim receipt As Byte() = client.UploadData(New Uri(sIP), "POST", strPost)
                Result = System.Text.Encoding.UTF8.GetString(receipt)

                Return Result

            End Using

        Catch generalException As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, generalException.Message & " " & strSQL)
            ' Transport failures use the same "!" prefix the local path uses.
            Return "!" & generalException.Message
        End Try
    End Function

End Class
