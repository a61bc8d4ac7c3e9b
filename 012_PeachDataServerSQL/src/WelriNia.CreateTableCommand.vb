' Reads Access databases through DAO and OLE DB and hands results back as delimited text, with
' fields joined by "~_" and rows or statements joined by "~|". CreateTableCommand reads an Access
' table's fields and indexes and turns them into a CREATE TABLE script followed by CREATE INDEX
' statements. The two folder-listing functions resolve a folder the same way and list its .mdb or
' .pdf files with sizes. GetCDX runs a query against a chosen database and returns the result
' table. GetPOLPartsDX fetches part rows, either by HTTP POST or locally, reshapes them and adds
' stock quantities. All except CreateTableCommand log failures and return "!" plus the message, so
' callers detect errors by the first character.
Imports System.IO
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Data

Partial Public Class WelriNia

#Region " SQL Functions "

    'Recordset check table
    Friend Function CreateTableCommand(ByVal Tbl As String, DBLocation As String, db As String) As String
        ' Opens the file non-exclusively and not read-only, with the password in the connect
        ' string. There is no Try here, so an open or lookup failure reaches the caller and the
        ' database stays open. The recordset on Tbl is opened only to enumerate its Fields.
        Dim dbs As Database = DBEngine.OpenDatabase(Path.Combine(DBLocation, db), False, False, ";pwd=" & dbPwd)
        Dim rs As Recordset
        Dim fld As Field
        Dim SQL As String = ""
        rs = dbs.OpenRecordset(Tbl)
        SQL = "CREATE TABLE IF Not EXISTS " & Tbl
        ' The uid column is always written first as the auto-increment key, so the loop below
        ' skips the source table's own uid field to avoid a duplicate.
        SQL = SQL & " (uid INTEGER Not NULL PRIMARY KEY AUTOINCREMENT, "
        For Each fld In rs.Fields
            ' Besides uid, a field named "120days" is dropped. Column names are lowercased. A
            ' field whose type matches none of the branches below produces no column at all.
            If LCase(fld.Name) <> "uid" And LCase(fld.Name) <> "120days" Then
                ' Text, memo and date map to TEXT. Integer, long and boolean map to INTEGER.
                ' Currency, single and double map to REAL. Every column ends with a comma.
                If fld.Type = DataTypeEnum.dbText Then
                    SQL = SQL & LCase(fld.Name) & " TEXT NULL,"
                ElseIf fld.Type = DataTypeEnum.dbInteger Or fld.Type = DataTypeEnum.dbLong Then ' Type = 3 or 4
                    SQL = SQL & LCase(fld.Name) & " INTEGER NULL,"
                ElseIf fld.Type = DataTypeEnum.dbCurrency Or fld.Type = DataTypeEnum.dbSingle Or fld.Type = DataTypeEnum.dbDouble Then ' Type = 5, 6 or 7
                    SQL = SQL & LCase(fld.Name) & " REAL NULL,"
                ElseIf fld.Type = DataTypeEnum.dbMemo Then ' memo field
                    SQL = SQL & LCase(fld.Name) & " TEXT NULL,"
                ElseIf fld.Type = DataTypeEnum.dbBoolean Then
                    SQL = SQL & LCase(fld.Name) & " INTEGER NULL,"
                ElseIf fld.Type = DataTypeEnum.dbDate Then ' Type = 8
                    SQL = SQL & LCase(fld.Name) & " TEXT NULL,"
                End If
            End If
        Next
        ' The closing Updated column takes up the comma left by the last field, and every
        ' generated table gets it whether or not the source has it.
        SQL = SQL & "Updated TEXT NULL );"
        ' Indexes come from the TableDefs definition rather than the recordset. Each one other
        ' than an index named "uid" becomes a separate statement after a "~|" separator, so
        ' callers must split on "~|" before executing. Index field names keep their original case,
        ' unlike the lowercased columns. Example: an index PartIdx on Part and Brand of table
        ' Product appends "~|CREATE INDEX PartIdx ON Product(Part,Brand)".
        For Each idx As Index In dbs.TableDefs.Item(Tbl).Indexes
            If LCase(idx.Name) <> "uid" Then
                SQL = SQL & "~|CREATE INDEX " & idx.Name
                Dim idxs = ""
                For Each fld In idx.Fields
                    ' The list is empty only before the first field, so commas go between names
                    ' and never lead.
                    If idxs > "" Then
                        idxs += ","
                    End If
                    idxs += fld.Name
                Next
                SQL = SQL & " ON " & Tbl & "(" & idxs & ")"
            End If
        Next
        rs.Close()
        dbs.Close()
        Return SQL
    End Function

    Private Function GetCatalogListDX(ByVal DBLocation As String) As String
        Try
            ' The folder is resolved in four steps. "./x/y" becomes the app base directory plus
            ' "x\y", and empty becomes the base directory. A value with no backslash has its dots
            ' turned into backslashes, e.g. "data.cat" gives "data\cat", while a bare name like
            ' "cat" gets a leading backslash first. Finally a trailing backslash is ensured.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation += "\"
            End If
            Dim DBStr As String
            Dim ObjStr As String = ""
            Dim di As DirectoryInfo = New DirectoryInfo(DBLocation)
            Dim aryFi() As FileInfo = di.GetFiles("*.mdb")
            DBStr = ""
            Dim fi As FileInfo
            Dim FileNameStr, ColDescrip As String
            Dim iPos, i As Integer
            i = 0
            ' The header row is fixed. Its first field is "1", not a file count.
            DBStr = "1~_Catalog~_Lines"
            For Each fi In aryFi
                FileNameStr = fi.Name
                ' icat.mdb is left out of the list.
                If LCase(FileNameStr) <> "icat.mdb" Then
                    iPos = InStr(FileNameStr, ".")
                    ' DBStr already holds the header, so a separator precedes every entry.
                    If DBStr > "" Then
                        DBStr += "~|"
                    End If
                    FileNameStr = FileNameStr.Replace(Chr(0), " ")
                    i += 1
                    ' Each entry has a running number, the name up to its first dot, and the size
                    ' in bytes. Trim removes the leading space Str puts before positive numbers.
                    ' Example: parts.mdb of 2048 bytes as the first entry gives
                    ' "~|1~_parts~_2048".
                    DBStr = DBStr & Trim(Str(i)) & "~_" & Mid(FileNameStr, 1, iPos - 1) & "~_" & fi.Length
                End If
            Next
            Return DBStr
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The "!" prefix marks an error result for the caller.
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Resolves the folder exactly as GetCatalogListDX does. It lists every *.pdf with no
    ''' exclusion, under the header "1~_pdfname~_size".
    ''' </summary>
    Private Function GetPDFListDX(ByVal DBLocation As String) As String
        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If DBLocation = "" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory
            End If
            If InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" & DBLocation
                End If
                DBLocation = DBLocation.Replace(".", "\")
            End If
            If Right(DBLocation, 1) <> "\" Then
                DBLocation += "\"
            End If
            Dim DBStr As String
            Dim ObjStr As String = ""
            Dim di As DirectoryInfo = New DirectoryInfo(DBLocation)
            Dim aryFi() As FileInfo = di.GetFiles("*.pdf")
            DBStr = ""
            Dim fi As FileInfo
            Dim FileNameStr, ColDescrip As String
            Dim iPos, i As Integer
            i = 0
            DBStr = "1~_pdfname~_size"
            For Each fi In aryFi
                FileNameStr = fi.Name
                iPos = InStr(FileNameStr, ".")
                If DBStr > "" Then
                    DBStr += "~|"
                End If
                FileNameStr = FileNameStr.Replace(Chr(0), " ")
                i += 1
                DBStr = DBStr & Trim(Str(i)) & "~_" & Mid(FileNameStr, 1, iPos - 1) & "~_" & fi.Length
            Next
            Return DBStr
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    Friend Function GetCDX(ByVal strSQL As String, DBLocation As String, ByVal db As String) As String
        Dim ds As New DataSet
        Dim strReturn As String
        Dim sAppName As String = AppDomain.CurrentDomain.BaseDirectory
        Try
            Dim cmdSQLExec As New OleDb.OleDbCommand
            Dim i As Integer
            Dim UseConnStr As String
            Dim conSQLExec As OleDb.OleDbConnection

            Dim UseSQLStr As String
            Dim daSQLExec As OleDb.OleDbDataAdapter
            Dim iCols, iRows, j, r As Integer
            Dim X() As String
            Dim Y() As String
            Dim InfoList As String

            ' Here "/" is swapped for "\" one character at a time, and an empty location falls
            ' back to the app base directory.
            If Left(DBLocation, 2) = "./" Then
                DBLocation = sAppName & Mid(DBLocation, 3, Len(DBLocation) - 2)
                For i = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "/" Then
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next
            End If
            If DBLocation = "" Then
                DBLocation = sAppName
            End If
            ' Incoming "^" becomes "&" and "`" becomes "<" in the location, the file name and the
            ' SQL. Only the SQL also turns "&gt;" into ">". Because "^" is replaced first, "^gt;"
            ' also ends up as ">". Example: "Qty `5" becomes "Qty <5".
            DBLocation = DBLocation.Replace("^", "&")
            DBLocation = DBLocation.Replace("`", "<")

            db = db.Replace("^", "&")
            db = db.Replace("`", "<")

            strSQL = strSQL.Replace("^", "&")
            strSQL = strSQL.Replace("`", "<")
            strSQL = strSQL.Replace("&gt;", ">")

            ' For these two user databases, an app base path containing "v12beta" or "v12test"
            ' replaces the passed location with the lowercased base path using "v12". If both
            ' appear, the second assignment wins.
            If LCase(db) = "v12users.mdb" Or LCase(db) = "pbsusers.mdb" Then
                If InStr(LCase(System.AppDomain.CurrentDomain.BaseDirectory), "v12beta") > 0 Then
                    DBLocation = LCase(System.AppDomain.CurrentDomain.BaseDirectory).Replace("v12beta", "v12")
                End If
                If InStr(LCase(System.AppDomain.CurrentDomain.BaseDirectory), "v12test") > 0 Then
                    DBLocation = LCase(System.AppDomain.CurrentDomain.BaseDirectory).Replace("v12test", "v12")
                End If
            End If
            ' The connection string joins location and file name directly, so the trailing
            ' backslash is required.
            If Right(DBLocation, 1) <> "\" Then
                DBLocation += "\"
            End If
            UseConnStr = "Provider=Microsoft.JET.OLEDB.4.0;data source=" & DBLocation & db & ";Jet OLEDB:Database Password=<DB_PASSWORD>;Mode = Read;"

            conSQLExec = New OleDb.OleDbConnection(UseConnStr)
            Dim iTop As Integer = 0
            UseSQLStr = strSQL
            daSQLExec = New OleDb.OleDbDataAdapter(UseSQLStr, conSQLExec)
            ' Fill opens and closes the connection itself; the table is named "tbl" but is read
            ' back as Tables(0).
            daSQLExec.Fill(ds, "tbl")
            daSQLExec.Dispose()
            conSQLExec.Dispose()
            iCols = ds.Tables(0).Columns.Count
            iRows = ds.Tables(0).Rows.Count
            ' X has one extra slot at index 0, and Y has one extra row for the header.
            ReDim X(iCols)
            ReDim Y(iRows)

            If iTop > 0 Then
                X(0) = iTop
            Else
                ' X(0) is never overwritten in the row loop, so the header and every data row
                ' begin with the row count.
                X(0) = iRows
            End If

            For i = 0 To iCols - 1
                X(i + 1) = ds.Tables(0).Columns(i).ColumnName
            Next
            Y(0) = String.Join("~_", X)
            For r = 0 To iRows - 1
                For i = 0 To iCols - 1
                    ' Appending "" turns DBNull values into empty strings. Example: columns Part
                    ' and Qty with one row ("A1", 5) give "1~_Part~_Qty~|1~_A1~_5".
                    X(i + 1) = ds.Tables(0).Rows(r).Item(i) & ""
                Next
                Y(r + 1) = String.Join("~_", X)
            Next

            strReturn = String.Join("~|", Y)
            ds.Clear()
            Return strReturn
        Catch ex As Exception
            'eventlog, pls change to your error handling
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try


    End Function

    Friend Function setProtocol(ByVal ServerIP As String) As String
        Dim Pro As String = "http://"
        If InStr(LCase(ServerIP), "http") = 1 Then Pro = ""
        Return Pro & ServerIP
    End Function

    Friend Function GetPOLPartsDX(ByVal strSQL As String, POLDBLocation As String, ByVal POLdb As String, ByVal POLServerIP As String, LocalDBLocation As String) As String
        Try
            Dim ServerName As String = setProtocol(POLServerIP) & "/peachonline/peachonlineserver.aspx"
            Dim dx As String
            Dim aryStatus() As String
            Dim i, ip As Integer
            Dim Response As String = ""
            ' This is a string comparison. An empty value or "." takes the local branch, and any
            ' path that sorts after ".", such as "c:\pbs" or "./data", takes the remote one.
            If LocalDBLocation > "." Then
                dx = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & POLDBLocation & "&db=" & POLdb
                dx += "&maxrecords=0&typeddata=false" & "&remoteserver=" & "&pagefield=" & "&ownerlock=" & "false"
                ' The form body passes through fnPOLKey before sending, and is then posted as
                ' UTF-8 with no proxy.
                dx = fnPOLKey(dx)
                Using wc As New System.Net.WebClient()
                    wc.Proxy = Nothing
                    wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                    Dim requestData As Byte() = System.Text.Encoding.UTF8.GetBytes(dx)
                    Dim responseData = wc.UploadData(New System.Uri(ServerName), "POST", requestData)
                    Response = System.Text.Encoding.UTF8.GetString(responseData)
                End Using
            Else
                Response = GetPBSDataDX(strSQL, POLDBLocation, POLdb, 0, False, "", "", False, "")
            End If
            Dim dt As New DataTable
            ' The response must carry Part, BarCode, SKU, Brand and MfgCode columns; a missing one
            ' throws and the caller gets "!" plus the message. MfgCode is copied into Supplier.
            ' The price, cost and quantity columns stay empty.
            dt = CreateDataTableFromDX(Response)
            Dim dtFinal As New DataTable
            Dim drowFinal As DataRow
            dtFinal.Columns.Add("Part")
            dtFinal.Columns.Add("BarCode")
            dtFinal.Columns.Add("SKU")
            dtFinal.Columns.Add("Brand")
            dtFinal.Columns.Add("Supplier")
            dtFinal.Columns.Add("RefPrice")
            dtFinal.Columns.Add("Price")
            dtFinal.Columns.Add("Cost")
            dtFinal.Columns.Add("InStkQty")
            dtFinal.Columns.Add("Available")
            dtFinal.Columns.Add("AAPI")
            i = 0
            For i = 0 To dt.Rows.Count - 1
                drowFinal = dtFinal.NewRow()
                drowFinal("Part") = dt.Rows(i).Item("Part")
                drowFinal("BarCode") = dt.Rows(i).Item("BarCode")
                drowFinal("SKU") = dt.Rows(i).Item("SKU")
                drowFinal("Brand") = dt.Rows(i).Item("Brand")
                drowFinal("Supplier") = dt.Rows(i).Item("MfgCode")
                drowFinal("AAPI") = ""
                dtFinal.Rows.Add(drowFinal)
            Next
            Dim pcDX, pcLast, pcPADX As String
            If LocalDBLocation > "." Then
                ' Only in the remote branch, the reshaped rows go to GetProductPADX against the
                ' local database. Its InStkQty values are copied into dt by row position, which
                ' relies on the same row count and order. The local branch returns dt without an
                ' InStkQty column.
                pcDX = CreateDXFromDataTable(dtFinal, 0)
                pcPADX = GetProductPADX(pcDX, "", "", "", LocalDBLocation, False, True, 0)
                dtFinal = CreateDataTableFromDX(pcPADX)
                dt.Columns.Add("InStkQty")
                For i = 0 To dt.Rows.Count - 1
                    dt.Rows(i).Item("InStkQty") = dtFinal.Rows(i).Item("InStkQty")
                Next
            End If
            ' Val reads the leading number from the first six characters and stops at the first
            ' non-numeric one, so "12~_Pa" yields 12. That number is passed to
            ' CreateDXFromDataTable.
            Dim LastPcs As Double = Val(Mid(Response, 1, 6))
            pcLast = CreateDXFromDataTable(dt, LastPcs)
            Return pcLast
        Catch ex As Exception
            PBS.LogError(Me.GetType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

#End Region

End Class
