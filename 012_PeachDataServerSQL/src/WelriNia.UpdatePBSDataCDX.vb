' Writes batches of packed row data into Access database files, and also refreshes a stored
' working date, compacts or repairs a database and manages a lock file. UpdatePBSDataCDX decodes
' the packed text into table blocks, each with a header row of field names and then data rows. It
' checks every name against the OLE DB schema through isTableName and isColumnName, then runs one
' Insert, Update or Delete per row. UpdateReportDX does the same job for a single table through a
' DAO recordset inside one transaction, and updateRemotePbsDataDX posts the arguments to a server
' page instead. Every public routine returns "Success", a date or other text, or "!" followed by
' the error message.
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Text

Partial Public Class WelriNia

    ''' <summary>
    ''' Each block of dx pairs by position with a table name in dxTable. If dxTable names fewer
    ''' tables than dx has blocks, the out-of-range index throws, the catch runs and the call
    ''' returns "!" plus the message.
    ''' </summary>
    Friend Function UpdatePBSDataCDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal remoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False) As String
        Dim j As Integer = 0
        Dim y As Integer = 0
        Dim s As Integer = 0
        Dim b As Integer = 0
        Dim cmd As String = ""
        Dim cmd1 As String = ""
        Dim cmd2 As String = ""
        Dim t1 As String = dxTable & "||" & dx

        ' The caret and backtick in the payload stand for "&" and "<". They are restored before
        ' any decoding.
        dx = dx.Replace("^", "&").Replace("`", "<") 'added for issue 2353 for exchange between 3.0.9 and 3.1.0
        Dim t() As String
        Dim u() As String
        Dim w() As String
        Dim x() As String
        Dim e() As String
        Dim v As String
        ' The two-character tokens "~~" (block or table separator), "~_" (field separator) and
        ' "~|" (row separator) are turned into single characters so each level can be split on one
        ' character.
        Dim cdxSplit As String = Chr(149)
        Dim cdxRowSplit As String = Chr(151)
        Dim cdxRowEndSplit As String = Chr(155)

        dxTable = dxTable.Replace("~~", cdxSplit)
        dx = dx.Replace("~~", cdxSplit)
        dx = dx.Replace("~_", cdxRowSplit)
        dx = dx.Replace("~|", cdxRowEndSplit)
        t = dxTable.Split(cdxSplit)
        w = dx.Split(cdxSplit)
        Dim updateStr As String = ""
        Dim SQLstr As String = ""
        ' Folder normalisation: "./data/sub" becomes the application base folder plus "data\sub\".
        ' "a.b", which has no backslash, becomes "a\b\". "abc" becomes "\abc\". An empty value
        ' falls back to "c:\pbsvb\". The result always ends in a backslash because db is appended
        ' directly.
        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory 'changed to appDomain because httpContext.Current is nothing
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            '' If dbLocation does not contain "\" but contains "." then instr will be 0 so:
            'if dbLocation does not contain "." then add "\" at the beginning.
            'then replace "." if exists with "\"
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If

        Dim SQLCmd As New OleDbCommand
        Dim myConnection As OleDbConnection = Nothing
        Try
            Dim locked As Boolean = False
            Dim SQLDa As OleDbDataAdapter
            Dim ds As DataSet
            Dim c As Integer
            Dim strFields As String = ""
            Dim ce As Integer
            Dim fldType As Type
            Dim myConnStr As String
            ' The data source is the folder followed by db, so db must be a bare file name.
            myConnStr = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & dbLocation & db & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"
            myConnection = New OleDbConnection(myConnStr)
            myConnection.Open()
            ' In each block, u(0) is the header row of field names and u(1) onward are data rows.
            For b = 0 To w.Length - 1
                u = w(b).Split(cdxRowEndSplit)
                s = 0
                e = u(0).Split(cdxRowSplit)
                s = e.Length 'get no of fields
                ' ReDim x(s) makes s+1 slots, and only slots 0 to s-1 are filled from the header.
                ReDim x(s)
                strFields = ""
                For y = 0 To s - 1
                    x(y) = e(y)
                    If strFields > "" Then strFields = strFields & ","
                    strFields = strFields & x(y)
                Next
                ' Table and field names are checked before they are placed into SQL text. Any
                ' unknown name throws and ends the whole call, but statements already run for
                ' earlier rows stay applied because no transaction is used.
                If Not isTableName(myConnection, t(b)) Then Throw New Exception("Unknown table " & t(b))
                For y = 0 To s - 1
                    If Not isColumnName(myConnection, t(b), x(y)) Then Throw New Exception("Unknown field " & x(y) & " in " & t(b))
                Next
                ce = u.GetUpperBound(0)
                ' The one-row select is used only to learn each column's data type and MaxLength.
                ' It lists the fields in header order, so column y of the dataset lines up with
                ' x(y) and e(y).
                SQLstr = "Select top 1 " & strFields & " from " & t(b)
                SQLDa = New OleDbDataAdapter(SQLstr, myConnection)
                ds = New DataSet
                SQLDa.Fill(ds, t(b))
                SQLDa.Dispose()


                Dim startf As Integer = 0
                ' If the first header entry is a positive number, column 0 is skipped and the key
                ' is read from e(1). For example, a header of "1", "uid", "name" gives startf = 1.
                ' isColumnName accepts integer names, which lets such a header pass validation.
                If Val(x(0)) > 0 Then startf = 1
                For j = 1 To ce
                    cmd1 = ""
                    cmd2 = ""
                    cmd = ""
                    e = u(j).Split(cdxRowSplit)
                    s = e.GetUpperBound(0) + 1
                    ' A trailing "~|" leaves an empty final row, and that empty row ends the
                    ' block.
                    If u(j) = "" Then Exit For
                    For y = startf To s - 1
                        v = LCase(x(y))
                        Dim strVal As String = ""
                        ' uid and recordcount are never written as columns. The key only appears
                        ' in the where clause.
                        If v <> "uid" And v <> "recordcount" Then
                            fldType = ds.Tables(0).Columns(y).DataType
                            ' For strings, quotes are doubled, then the text is cut to MaxLength
                            ' and trimmed, and an empty value becomes NULL. With MaxLength 5,
                            ' "O'Brien" becomes "O''Brien", then "O''Br", and is sent as 'O''Br'.
                            If fldType = Type.GetType("System.String") Then
                                If e(y) > "" Then
                                    strVal = e(y).Replace("'", "''")
                                    If ds.Tables(0).Columns(y).MaxLength > 0 Then
                                        strVal = "'" & Trim(Left(strVal, ds.Tables(0).Columns(y).MaxLength)) & "'"
                                    Else
                                        strVal = "'" & Trim(strVal) & "'"
                                    End If
                                Else
                                    strVal = "NULL"
                                End If
                            ElseIf fldType = Type.GetType("System.Double") Or fldType = Type.GetType("System.Int16") Or fldType = Type.GetType("System.Int32") Or fldType = Type.GetType("System.Int64") Or fldType = Type.GetType("System.Single") Or fldType = Type.GetType("System.Decimal") Then
                                ' Numbers go through Val and Str, and Trim removes the leading
                                ' space Str adds to positive values. "12abc" becomes 12, and
                                ' non-numeric text becomes 0.
                                strVal = Trim(Str(Val(e(y) & "")))
                            ElseIf fldType = Type.GetType("System.DateTime") Then
                                If e(y) > "" Then
                                    If (IsDate(e(y))) Then
                                        strVal = "#" & e(y) & "#"
                                    Else
                                        ' A non-empty text that is not a date drops the column
                                        ' from this row entirely. An update then leaves the stored
                                        ' value alone, and an insert uses the column default.
                                        Continue For
                                    End If
                                Else
                                    strVal = "NULL"
                                End If

                            ElseIf fldType = Type.GetType("System.Boolean") Then
                                ' True is written when the text is "true" in any case or the
                                ' number -1. Anything else, including empty text, writes false.
                                If LCase(e(y)) = "true" Or Val(e(y)) = -1 Then
                                    strVal = "true"
                                Else
                                    strVal = "false"
                                End If
                            End If

                            ' The key value in e(startf) chooses the statement. 0 or non-numeric
                            ' builds the insert column and value lists, a positive value builds
                            ' the set list for an update, and a negative value means delete.
                            If Val(e(startf)) = 0 Then 'added to exclude update when uid is entered where  "Insert Into" is change to "Update" for existing records.
                                If cmd1 > "" Then
                                    cmd1 = cmd1 & ","
                                    cmd2 = cmd2 & ","
                                End If
                                cmd1 = cmd1 & "[" & v & "]"
                                cmd2 = cmd2 & strVal
                            End If
                            If Val(e(startf)) > 0 Then
                                If cmd > "" Then cmd = cmd & ","
                                cmd = cmd & "[" & v & "]" & "=" & strVal
                            End If
                        End If
                    Next
                    updateStr = ""
                    ' The delete uses the key value as given, so a key of -15 runs "where uid =
                    ' -15". Tables whose name contains "info" are never deleted from.
                    If Val(e(startf)) < 0 Then
                        If InStr(LCase(t(b)), "info") = 0 Then
                            updateStr = "Delete from " & t(b) & " where uid = " & Val(e(startf))
                        End If
                    Else
                        ' Tables whose name contains "info" only ever get an Update with no where
                        ' clause, so it applies to every row, and they never get an Insert.
                        If InStr(LCase(t(b)), "info") > 0 Then
                            updateStr = "Update " & t(b) & " set  " & cmd
                        Else
                            Dim dsPrefix As String = "" 'Handling Remote Database Unlocking
                            If (LCase(t(b)) = "pbstrans" Or LCase(t(b)) = "stktrans") And LCase(db) = "pbs.mdb" And locked = True Then dsPrefix = "pbo."
                            If Val(e(startf)) > 0 Then
                                updateStr = "Update " & dsPrefix & t(b) & " set  " & cmd & " where uid = " & Val(e(startf))
                            Else
                                updateStr = "Insert Into " & dsPrefix & t(b) & "(" & cmd1 & ") VALUES (" & cmd2 & ")"
                            End If
                        End If
                    End If
                    If updateStr > "" Then
                        SQLCmd.Connection = myConnection
                        ' Each statement is passed through PBS.setDBOpenString with the folder
                        ' before it runs. The affected-row count in c is not checked.
                        updateStr = PBS.setDBOpenString(updateStr, dbLocation)
                        SQLCmd.CommandText = updateStr
                        c = SQLCmd.ExecuteNonQuery()
                    End If
                Next

            Next
            SQLCmd.Dispose()
            myConnection.Close()
            ' Callers test the first character for "!" to tell failure from success.
            Return Trim("Success")
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            SQLCmd.Dispose()
            If myConnection IsNot Nothing Then myConnection.Close()
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads the full table list from the connection schema on every call, and matches names
    ''' without regard to case.
    ''' </summary>
    Private Function isTableName(ByVal conn As OleDbConnection, ByVal name As String) As Boolean
        Dim tbl As DataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)
        For Each r As DataRow In tbl.Rows
            If String.Equals(CStr(r("TABLE_NAME")), name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Integer names count as valid without any lookup. The schema restriction array is catalog,
    ''' schema, table, column, so only columns of the given table are searched.
    ''' </summary>
    Private Function isColumnName(ByVal conn As OleDbConnection, ByVal table As String, ByVal name As String) As Boolean
        Dim n As Integer
        If Integer.TryParse(name, n) Then Return True
        Dim tbl As DataTable = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, table, Nothing})
        For Each r As DataRow In tbl.Rows
            If String.Equals(CStr(r("COLUMN_NAME")), name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' dx holds one table's rows: row 0 is the header of field names, and the first field of each
    ''' later row is the UID key used for the seek.
    ''' </summary>
    Friend Function UpdateReportDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String
        Dim trans As Integer = 0
        dx = dx.Replace("^", "&").Replace("`", "<") 'added for issue 2353 for exchange between 3.0.9 and 3.1.0
        Dim rst As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim i As Integer
        Dim y As Integer
        Dim b As Integer
        Dim a As String
        Dim t() As String
        Dim u() As String
        Dim w As Integer
        Dim x() As String
        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database
        Dim cdxSplit As String = Chr(149)
        Dim cdxRowSplit As String = Chr(151)
        Dim cdxRowEndSplit As String = Chr(155)
        dx = dx.Replace("~~", cdxSplit)
        dx = dx.Replace("~_", cdxRowSplit)
        dx = dx.Replace("~|", cdxRowEndSplit)
        t = dx.Split(cdxRowEndSplit)
        w = 0
        u = t(0).Split(cdxRowSplit)
        w = u.GetUpperBound(0)
        ReDim x(w)
        For y = 0 To w
            x(y) = u(y)
        Next
        ' b is the index of the last row, so the loop below runs over data rows 1 to b.
        b = t.GetUpperBound(0)

        If dbLocation = "." Then dbLocation = AppDomain.CurrentDomain.BaseDirectory
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            '' If dbLocation does not contain "\" but contains "." then instr will be 0 so:
            'if dbLocation does not contain "." then add "\" at the beginning.
            'then replace "." if exists with "\"
            If InStr(dbLocation, ".") = 0 Then dbLocation = "\" & dbLocation
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then
            dbLocation = dbLocation & "\"
        End If

        'issue#255 during import changed read only to read/write
        If InStr(LCase(dbLocation), "\reports\") > 0 Then dbLocation = setDBLcn(dbLocation)

        ' The database opens outside the Try, so a failure here propagates to the caller instead
        ' of coming back as "!" text. The Seek below needs the recordset's "UID" index to be set
        ' first.
        db1 = DBEngine.OpenDatabase(dbLocation & db, False, False, ";pwd=" & dbPwd)
        rst = db1.OpenRecordset(dxTable)
        rst.Index = "UID"

        Try
            ' trans = -1 marks an open transaction, so the catch rolls back only when one was
            ' begun. Either every row is committed or none is.
            DBEngine.BeginTrans()
            trans = -1
            For i = 1 To b

                u = t(i).Split(cdxRowSplit) 'split Record data into field data

                w = u.GetUpperBound(0)
                ' A row with fewer than two fields, such as the empty text after a trailing
                ' separator, ends the loop.
                If u.Length < 2 Then Exit For
                rst.Seek("=", Val(u(0)))
                ' When the key is found the record is edited, otherwise a new record is added. The
                ' fields are then set by header position, so a row with more fields than the
                ' header throws and the transaction is rolled back.
                If (Not rst.NoMatch) Then
                    If EditRec(rst) = False Then Throw New Exception("Error-Edit " & rst.Name & "-" & PBS.errorMessage)
                Else
                    If AddNewRec(rst) = False Then Throw New Exception("Error-AddNew " & rst.Name & "-" & PBS.errorMessage)
                End If
                For y = 0 To w
                    a = LCase(x(y))
                    If a <> "uid" And a <> "recordcount" Then
                        If rst.Fields(a).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbText Then
                            If u(y) > "" Then
                                ' Text is cut to the field's defined size and trimmed. Memo values
                                ' below are stored uncut.
                                rst.Fields(a).Value = Trim(Left(u(y), rst.Fields(a).Size) & "")
                            Else
                                rst.Fields(a).Value = System.DBNull.Value
                            End If
                        ElseIf rst.Fields(a).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbMemo Then
                            If u(y) > "" Then
                                rst.Fields(a).Value = u(y)
                            Else
                                rst.Fields(a).Value = System.DBNull.Value
                            End If
                        ElseIf rst.Fields(a).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbInteger Or rst.Fields(a).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbLong Or rst.Fields(a).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbCurrency Or rst.Fields(a).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbSingle Or rst.Fields(a).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDouble Then
                            ' Numeric fields take Val of the text, so "3.5kg" stores 3.5 and empty
                            ' text stores 0.
                            rst.Fields(a).Value = Val(u(y) & "")
                        ElseIf rst.Fields(a).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbDate Then
                            ' A value that is not a date leaves the field untouched, so a new
                            ' record keeps the field default.
                            If IsDate(u(y)) Then
                                rst.Fields(a).Value = u(y)
                            End If
                        ElseIf rst.Fields(a).Type = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbBoolean Then
                            If LCase(u(y)) = "true" Or Val(u(y)) = -1 Then
                                ' Booleans are stored as -1 or 0, using the same true test as the
                                ' OLE DB path.
                                rst.Fields(a).Value = -1
                            Else
                                rst.Fields(a).Value = 0
                            End If
                        Else
                            If u(y) > "" Then
                                rst.Fields(a).Value = u(y)
                            Else
                                rst.Fields(a).Value = System.DBNull.Value
                            End If
                        End If
                    End If
                Next
                ' UpdateRec commits the edit or the addition for this row before the next Seek.
                If UpdateRec(rst) = False Then Throw New Exception("Error-Update " & rst.Name & "-" & PBS.errorMessage)
            Next
            DBEngine.CommitTrans(0)
            trans = 0
            rst.Close()
            db1.Close()
            Return Trim("Success")
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            If trans = -1 Then
                DBEngine.Rollback()
            End If
            closeRS(rst)
            closeDB(db1)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' If serverIP already contains "aspx" it is used as the full page address, otherwise the
    ''' server page path is appended. setProtocol is applied in both cases.
    ''' </summary>
    Friend Function updateRemotePbsDataDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, ByVal serverIP As String, Optional ByVal ownerLock As Boolean = False) As String
        Try
            Dim URL As String
            Dim remoteCmd As String
            If InStr(LCase(serverIP), "aspx") > 0 Then
                URL = setProtocol(serverIP)
            Else
                URL = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
            End If


            Dim responsebody As String = ""
            remoteCmd = "f=updatepbsdatadx&dx=" & dx & "&dxTable=" & dxTable & "&dbLocation=" & dbLocation & "&db=" & db & "&serverip="
            remoteCmd = remoteCmd & "&ownerLock = " & ownerLock
            ' The form body is passed through fnPOLKey before sending. The response text is
            ' returned as is, so the remote "Success" or "!" message reaches the caller unchanged.
            remoteCmd = fnPOLKey(remoteCmd)
            Using client As New WebClient
                ' Setting the proxy to Nothing makes the request go directly to the server without
                ' any configured proxy.
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim requestBytes As Byte() = Encoding.UTF8.GetBytes(remoteCmd)
                Dim responseBytes As Byte() = client.UploadData(New Uri(URL), "POST", requestBytes)
                responsebody = Encoding.UTF8.GetString(responseBytes)
                Return responsebody
            End Using


        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' The Info table's first PbsDate is moved to today only when it falls in the current month and
    ''' year. Stored day 3 of this month becomes today, while a date from an earlier month is kept
    ''' and returned unchanged. dbLocation must not end in a backslash because "\pbs.mdb" is
    ''' appended.
    ''' </summary>
    Friend Function refreshPbsDate(ByVal dbLocation As String) As String
        If PBS.isSQLConnection(dbLocation, "") Then
            Return refreshPbsDateSQL(dbLocation)
        Else
            Dim db1 As Microsoft.Office.Interop.Access.Dao.Database = Nothing
            Dim rst1 As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
            Try
                Dim dbS As String


                Dim s As DateTime = Now.Date
                Dim ed As DateTime
                dbS = "\pbs.mdb"
                db1 = DBEngine.OpenDatabase(dbLocation & dbS, False, False, ";pwd=" & dbPwd)

                rst1 = db1.OpenRecordset("Info")
                rst1.MoveFirst()
                ed = CDate(rst1.Fields("PbsDate").Value)
                If ed <> s Then
                    If Month(ed) = Month(s) And Year(ed) = Year(s) Then
                        rst1.MoveFirst()
                        ed = CDate(rst1.Fields("PbsDate").Value)
                        If EditRec(rst1) = False Then Throw New Exception("Error-Edit " & rst1.Name & "-" & PBS.errorMessage)
                        rst1.Fields("PbsDate").Value = s
                        ed = s
                        If UpdateRec(rst1) = False Then Throw New Exception("Error-Update " & rst1.Name & "-" & PBS.errorMessage)
                    End If


                End If
                rst1.Close()
                db1.Close()
                ' Returns the date that is in effect after the check, as day/month/year.
                Return ed.ToString("dd/MM/yyyy")
            Catch ex As Exception
                PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
                closeRS(rst1)
                closeDB(db1)
                Return "!" & ex.Message
            End Try
        End If
    End Function

    ''' <summary>
    ''' Works like the Access version against an SQL source. getData reports failure by naming the
    ''' dataset with a leading "!", and UpdateData returns -1 on failure.
    ''' </summary>
    Friend Function refreshPbsDateSQL(ByVal dbLocation As String) As String

        Try

            Dim s As DateTime = Now.Date
            Dim ed As DateTime

            sqldb.open(dbLocation, "")
            Dim ds As System.Data.DataSet = sqldb.getData("Select pbsdate from info", "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
            ed = CDate(ds.Tables(0).Rows(0).Item("PbsDate"))
            If ed <> s Then
                If Month(ed) = Month(s) And Year(ed) = Year(s) Then
                    ' The new date is written as text in dd/MMM/yyyy form, with the month as
                    ' letters.
                    If sqldb.UpdateData("Update Info set PBSDate = '" & s.ToString("dd/MMM/yyyy") & "'") = -1 Then Throw New Exception(PBS.errorSQLMessage)
                    ed = s
                End If
            End If

            sqldb.close()

            Return ed.ToString("dd/MM/yyyy")
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' AccessDB caches the detected version, and 0 means it has not been detected yet. For version
    ''' 12 the file is compacted into a "compact" subfolder and then copied over the original. Any
    ''' earlier copy is deleted first because compacting needs a destination that does not exist.
    ''' Other versions use the engine's repair call.
    ''' </summary>
    Friend Function RepairDatabase(ByVal dbLocation As String, ByVal db As String) As String
        Try
            If AccessDB = 0 Then AccessDB = accessVersion()
            If AccessDB = 12 Then
                'fix for Access 2007
                'create directory "compact" under the output folder (bin)
                'if it already exists then delete the file if exits.
                'copy the compressed file from Compact directory to the target directory.
                If Not Directory.Exists(dbLocation & "\compact") Then
                    Directory.CreateDirectory(dbLocation & "\compact")
                End If
                If File.Exists(dbLocation & "\compact\" & db) Then File.Delete(dbLocation & "\compact\" & db)
                DBEngine.CompactDatabase(dbLocation & "\" & db, dbLocation & "\compact\" & db)
                File.Copy(dbLocation & "\compact\" & db, dbLocation & "\" & db, True)

            Else
                DBEngine.RepairDatabase(dbLocation & "\" & db)
            End If
            Return "Success"
        Catch ex As Exception
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Path handling differs from the update methods: every "./" is replaced by the base folder,
    ''' and a location with no backslash becomes the base folder itself. Only "LOCKREAD" maps to a
    ''' read lock, and every other status is treated as a write lock.
    ''' </summary>
    Friend Function lockDatabase(ByVal DBLocation As String, lockStatus As String, lockReason As String, lockSeconds As Integer) As String
        Dim Err As String

        Try
            Dim t As String
            Dim lockTerm As String
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If InStr(DBLocation, "\") = 0 Then DBLocation = AppDomain.CurrentDomain.BaseDirectory
            If lockStatus = "LOCKREAD" Then
                lockTerm = "READ"
            Else
                lockTerm = "WRITE"
            End If
            ' The status check and the file write happen together under one lock on the class
            ' type, so two calls in this process cannot both pass the check before either file is
            ' written.
            SyncLock GetType(WelriNia)
            t = getLockStatus(DBLocation, lockTerm, lockReason)
            If Mid(t, 1, 1) = "!" Then Throw New Exception(t)

            ' FileMode.Create replaces any existing lock file. The text is
            ' status_reason_start_end, where the end time is now plus lockSeconds, so 60 gives an
            ' end time one minute after the start.
            Using fs As New FileStream(DBLocation + "\Lock.PBS", FileMode.Create, FileAccess.Write, FileShare.ReadWrite)

                Dim sw As New StreamWriter(fs)
                Dim s As String
                Dim e As String
                s = DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss")
                e = DateAdd(DateInterval.Second, lockSeconds, Now).ToString("dd/MMM/yyyy HH:mm:ss")
                Err = lockStatus + "_" + lockReason + "_" + s + "_" + e
                sw.Write(Err)
                sw.Flush()
                sw.Close()
            End Using
            End SyncLock
            Return "Success"
        Catch ex As Exception
            Dim a As String = "!" & ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return a
        End Try
    End Function

    ''' <summary>
    ''' Deletes the lock file whoever wrote it. A missing file still returns "Success".
    ''' </summary>
    Friend Function unlockDatabase(ByVal DBLocation As String) As String
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If InStr(DBLocation, "\") = 0 Then DBLocation = AppDomain.CurrentDomain.BaseDirectory

            If System.IO.File.Exists(DBLocation + "\Lock.PBS") Then
                System.IO.File.Delete(DBLocation + "\Lock.PBS")
            End If
            Return "Success"
        Catch ex As Exception
            Dim a As String = "!" & ex.Message
            PBS.LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return a
        End Try
    End Function

End Class
