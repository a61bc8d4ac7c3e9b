' Gives the rest of the program one set of functions for database, file and server work. Most of
' them pack their arguments, in a fixed order and ending with Nothing, into an Object array and
' hand it to the matching ...Obj method of one shared PeachOnlineServer instance. Several take a
' remote server address; when one is given, they build an ampersand-separated post string, pass it
' through GlobalSettings.fnKey and send it with GetServerDataObj or GetServerDataDXObj instead.
' The rest converts between DataTable or DataSet objects and DX text, where "~|" separates rows,
' "~_" separates fields and "~~" separates tables, and adds small value parsers and two
' asynchronous web file transfers. Option Compare Text makes every = and > on strings here
' case-insensitive, which affects the "localhost" tests and the non-empty checks.
Option Compare Text

Imports PeachOnlineServer

Module NetObj

    ''' <summary>
    ''' Created once with the module and shared by every wrapper below, so all local calls go
    ''' through the same server object.
    ''' </summary>
    Dim pbsServer As New PeachOnlineServer.PeachOnlineServer()
    ''' <summary>
    ''' Holds the message of the last exception caught by the DX converters; each failure overwrites
    ''' it.
    ''' </summary>
    Dim errorMessage As String = ""

    ''' <summary>
    ''' Prepares text for the post strings built below, where "&amp;" would split a name=value pair:
    ''' "&amp;" becomes "^" and "&lt;" becomes "`", so "a&lt;b &amp; c" comes back as "a`b ^ c".
    ''' Callers apply it before choosing local or remote, so the local server call also receives the
    ''' substituted text.
    ''' </summary>
    Public Function fnWeb(s As String) As String
        ' Concatenating with "" turns a Nothing argument into an empty string, so the Replace
        ' calls cannot throw.
        s = s + ""
        s = s.Replace("&", "^")
        s = s.Replace("<", "`")
        Return s
    End Function

    Public Function GenerateProductShipDates(dbLocation As String, maxRecords As Integer, FromPart As String) As String
        ' The order of the array is the order in which the server method reads its arguments. The
        ' trailing Nothing matches the last entry of the other arrays in this module.
        Dim keys() As Object = {dbLocation, maxRecords, FromPart, Nothing}
        Return pbsServer.GenerateProductShipDatesObj(keys)
    End Function


    Public Function GetProductDetailsDX(dx As String, WHArea As String, CustCode As String, SuppCode As String, DBLocation As String, RebateYN As Boolean, Optional ProductFields As String = "", Optional PricingDate As String = "", Optional FuturePricing As Boolean = False, Optional AltSuppCode As String = "") As String
        Dim keys() As Object = {dx, WHArea, CustCode, SuppCode, DBLocation, RebateYN, ProductFields, PricingDate, FuturePricing, AltSuppCode, Nothing}
        Return pbsServer.GetProductDetailsDXObj(keys)
    End Function

    Public Function GetPBSData(SrchSQL As String, SrchTbl As String, DBLocation As String, Optional db As String = "", Optional maxRecords As Integer = 0, Optional TypedData As Boolean = False,
                               Optional RemoteServerIP As String = "", Optional pageField As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As DataSet
        Dim keys() As Object = {SrchSQL, SrchTbl, DBLocation, db, maxRecords, TypedData, RemoteServerIP, pageField, ownerLock, key, Nothing}
        Return pbsServer.GetPBSDataObj(keys)
    End Function

    Public Function GetXDS(ds As DataSet, db As String, TableName As String, Index1 As String, Index2 As String) As DataSet
        Dim keys() As Object = {ds, db, TableName, Index1, Index2, Nothing}
        Return pbsServer.GetXDSObj(keys)
    End Function

    ''' <summary>
    ''' The parameters have no declared type, so any value is accepted and placed in the array as it
    ''' is.
    ''' </summary>
    Public Function getHashArray(foldername, filename, bufferLen) As String
        Dim keys() As Object = {foldername, filename, bufferLen, Nothing}
        Return pbsServer.getHashArrayOBJ(keys)
    End Function

    ''' <summary>
    ''' The $ and # type characters declare foldername and filename as String and startPos and
    ''' bufferLen as Double.
    ''' </summary>
    Public Function getbinarydata(foldername$, filename$, startPos#, bufferLen#, Optional compressData As Boolean = False) As Byte()
        Dim keys() As Object = {foldername, filename, startPos, bufferLen, compressData, Nothing}
        Return pbsServer.getBinaryDataOBJ(keys)
    End Function

    Public Function DecompressByteArrayData(data As Byte()) As Byte()
        Dim keys() As Object = {data, Nothing}
        Return pbsServer.DecompressByteArrayDataObj(keys)
    End Function

    ''' <summary>
    ''' Returns a DataSet either from the local server object or, when a remote address is given,
    ''' from the server at RemoteServerIP.
    ''' </summary>
    Public Function GetPBSDataDS(SrchSQL As String, DBLocation As String, Optional db As String = "", Optional maxRecords As Integer = 0, Optional TypedData As Boolean = False,
                                 Optional RemoteServerIP As String = "", Optional pageField As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As DataSet

        ' Escaped before the key array is built, so both the local and the remote path carry the
        ' substituted SQL.
        SrchSQL = fnWeb(SrchSQL)

        Dim keys() As Object = {SrchSQL, DBLocation, db, maxRecords, TypedData, RemoteServerIP, pageField, ownerLock, key, Nothing}

        ' An empty address or "localhost", in any letter case because of Option Compare Text,
        ' means the query runs through the local server object.
        If RemoteServerIP = "" Or RemoteServerIP = "localhost" Then
            Return pbsServer.GetPBSDataDSObj(keys)
        Else
            ' Builds the request from the same arguments as name=value pairs. f names the remote
            ' function, and Boolean values appear as True or False.
            Dim postdata = "f=getpbsdatadx&sql=" & SrchSQL & "&lcn=" & DBLocation & "&db=" & db & "&maxrec=" & maxRecords & "&typData=" & TypedData & "&serverIP=" & "&pagefield=" & pageField & "&ownerlock=" & ownerLock
            ' The remote call takes only the server address and the post string after
            ' GlobalSettings.fnKey has processed it.
            keys = {RemoteServerIP, GlobalSettings.fnKey(postdata), Nothing}
            Dim ds As DataSet
            ds = pbsServer.GetServerDataObj(keys)
            Return ds
        End If
    End Function

    ''' <summary>
    ''' Uses the same local or remote routing as GetPBSDataDS but returns text, and the SQL is not
    ''' passed through fnWeb first.
    ''' </summary>
    Public Function GetFieldsDX(SrchSQL As String, DBLocation As String, db As String, Optional RemoteServerIP As String = "") As String

        Dim keys() As Object = {SrchSQL, DBLocation, db, Nothing}

        If RemoteServerIP = "" Or RemoteServerIP = "localhost" Then
            Return pbsServer.GetFieldsDXObj(keys)
        Else
            Dim postdata = "f=GetFieldsDX&sql=" + SrchSQL + "&lcn=" + DBLocation + "&db=" + db
            keys = {RemoteServerIP, GlobalSettings.fnKey(postdata), Nothing}
            Dim dx As String
            dx = pbsServer.GetServerDataDXObj(keys)
            Return dx
        End If
    End Function


    Public Function GetSTAFunction(param As String) As String
        Dim keys() As Object = {param, Nothing}
        Return pbsServer.getSTAFunctionOBJ(keys)
    End Function

    ''' <summary>
    ''' This is the only wrapper that takes no argument array.
    ''' </summary>
    Public Function getsqlserveractive() As Boolean
        Return pbsServer.GetSQLServerActiveOBJ()
    End Function

    Public Function getsqlserverdbname(dbLocation As String) As String
        Dim keys() As Object = {dbLocation, Nothing}
        Return pbsServer.GetSQLServerDBNameOBJ(keys)
    End Function

    Public Function getsqlserverdatapath(db As String) As String
        Dim keys() As Object = {db, Nothing}
        Return pbsServer.GetSQLServerDataPathOBJ(keys)
    End Function

    Public Function BackupSQLServerDB(dbName As String, DBLcn As String, ToDBLcn As String) As String
        Dim keys() As Object = {dbName, DBLcn, ToDBLcn, Nothing}
        Return pbsServer.BackupSQLServerDBOBJ(keys)
    End Function

    Public Function RestoreSQLServerDB(dbName As String, RestoreDBName As String, BackupDBLcn As String, RestoreDBLcn As String) As String
        Dim keys() As Object = {dbName, RestoreDBName, BackupDBLcn, RestoreDBLcn, Nothing}
        Return pbsServer.RestoreSQLServerDBOBJ(keys)
    End Function

    Public Function SetNewPeriod(dbLocation As String) As String
        Dim keys() As Object = {dbLocation, Nothing}
        Return pbsServer.SetNewPeriodOBJ(keys)
    End Function

    Public Function updatev12Licence(dbLocation As String, pincode As String) As String
        Dim keys() As Object = {dbLocation, pincode, Nothing}
        Return pbsServer.updatev12licenceOBJ(keys)
    End Function

    Public Function UpdateInfoField(dbLocation As String, infoTable As String, fieldName As String, value As String) As String
        Dim keys() As Object = {dbLocation, infoTable, fieldName, value, Nothing}
        Return pbsServer.UpdateInfoFieldOBJ(keys)
    End Function

    ''' <summary>
    ''' OverwriteYN and MoveYN are passed through unchanged; copyDBrecords below calls this with
    ''' OverwriteYN set to True.
    ''' </summary>
    Public Function copyFile(dbLocation As String, FromFile As String, ToFile As String, OverwriteYN As Boolean, Optional MoveYN As Boolean = False) As String
        Dim keys() As Object = {dbLocation, FromFile, ToFile, OverwriteYN, MoveYN, Nothing}
        Return pbsServer.copyfileOBJ(keys)
    End Function

    Public Function copyFilesWithFallBack(param As String) As String
        Dim keys() As Object = {param, Nothing}
        Return pbsServer.copyfileswithfallbackOBJ(keys)
    End Function

    ''' <summary>
    ''' Lets a caller send its own post string to any server. The string goes through
    ''' GlobalSettings.fnKey exactly as in the routed functions above.
    ''' </summary>
    Public Function GetServerData(ServerURL As String, postdata As String) As Data.DataSet
        Dim keys() As Object = {ServerURL, GlobalSettings.fnKey(postdata), Nothing}
        Dim ds As Data.DataSet
        ds = pbsServer.GetServerDataObj(keys)
        Return ds
    End Function

    ''' <summary>
    ''' This is the text counterpart of GetServerData and uses the same server call as the remote
    ''' branches that return DX strings.
    ''' </summary>
    Public Function GetServerDataDX(ServerURL As String, postdata As String) As String
        Dim keys() As Object = {ServerURL, GlobalSettings.fnKey(postdata), Nothing}
        Dim result As String = pbsServer.GetServerDataDXObj(keys)
        Return result
    End Function

    ''' <summary>
    ''' Always goes to the local server object. The second slot of the array holds an empty string
    ''' where GetPBSData places SrchTbl.
    ''' </summary>
    Public Function GetPBSDataDX(SrchSQL As String, DBLocation As String, db As String, Optional maxRecords As Integer = 0, Optional TypedData As Boolean = False, Optional remoteServerIP As String = "", Optional pageField As String = "",
                                 Optional ownerLock As Boolean = False, Optional key As String = "") As String
        Dim errorMessage As String = ""
        Dim keys() As Object = {SrchSQL, "", DBLocation, db, maxRecords, TypedData, pageField, ownerLock, key, Nothing}
        Return pbsServer.GetPBSDataDXObj(keys)
    End Function

    Public Function GetCustomerPricingDT(dtProduct As DataTable, DBLocation As String, CustCode As String, RebateYN As Boolean, PromoYN As Boolean, Optional F8Only As Boolean = False, Optional ServerIP As String = "", Optional showqtypriceYN As Boolean = False,
                                         Optional PricingDate As String = "", Optional FuturePricing As Boolean = False) As DataTable
        Dim keys() As Object = {dtProduct, DBLocation, CustCode, RebateYN, PromoYN, F8Only, ServerIP, showqtypriceYN, PricingDate, FuturePricing, Nothing}
        Return pbsServer.GetCustomerPricingDTObj(keys)
    End Function

    Public Function GetProductPriceDS(SrchSQL As String, SrchTbl As String, DBLocation As String, CustCode As String, SearchRecords As Integer) As DataSet
        Dim keys() As Object = {SrchSQL, SrchTbl, DBLocation, CustCode, SearchRecords, Nothing}
        Return pbsServer.GetProductPriceDSObj(keys)
    End Function

    Public Function GetFileData(folderName As String, fileName As String) As String
        Dim keys() As Object = {folderName, fileName, Nothing}
        Return pbsServer.GetFileDataOBJ(keys)
    End Function

    Public Function GetFileListDX(folderName As String, fileName As String, Optional showproperties As Boolean = True) As String
        Dim keys() As Object = {folderName, fileName, showproperties, Nothing}
        Return pbsServer.GetFileListDXOBJ(keys)
    End Function

    Public Function CreateGLOB(DBLocation As String, FromDate As String) As String
        Dim keys() As Object = {DBLocation, FromDate, Nothing}
        Return pbsServer.createGLOBObj(keys)
    End Function

    Public Function UpdateGLBalance(DBLocation As String, GLCode As String) As String
        Dim keys() As Object = {DBLocation, GLCode, Nothing}
        Return pbsServer.updateGLBalanceObj(keys)
    End Function

    Public Function UpdateGLPost(DBLocation As String) As String
        Dim keys() As Object = {DBLocation, Nothing}
        Return pbsServer.updateGLPostObj(keys)
    End Function

    Public Function CreatePBSTables(fromdb As String, todb As String) As String
        Dim keys() As Object = {fromdb, todb, Nothing}
        Return pbsServer.CreatePBSTablesOBJ(keys)
    End Function

    Public Function LockDatabase(DBLocation As String, lockStatus As String, lockReason As String, lockSeconds As Integer) As String
        Dim keys() As Object = {DBLocation, lockStatus, lockReason, lockSeconds, Nothing}
        Return pbsServer.lockDataBaseOBJ(keys)
    End Function

    Public Function UnLockDatabase(DBLocation As String) As String
        Dim keys() As Object = {DBLocation, Nothing}
        Return pbsServer.UnlockDataBaseOBJ(keys)
    End Function

    Public Function InitialiseDatabases(DBLocation As String, Optional dbVersion As Integer = 32) As String
        Dim keys() As Object = {DBLocation, dbVersion, Nothing}
        Return pbsServer.InitialiseDatabasesOBJ(keys)
    End Function

    Public Function RepairDataBase(DBLocation As String, db As String) As String
        Dim keys() As Object = {DBLocation, db, Nothing}
        Return pbsServer.RepairDataBaseOBJ(keys)
    End Function

    ''' <summary>
    ''' Unlike GetPBSDataDS, only an empty RemoteServerIP counts as local here, so "localhost" is
    ''' sent through the remote path.
    ''' </summary>
    Public Function UpdateSQL(strSQL As String, dbLocation As String, db As String, Optional RemoteServerIP As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As String

        strSQL = fnWeb(strSQL)

        Dim keys() As Object = {strSQL, dbLocation, db, RemoteServerIP, ownerLock, key, Nothing}

        If RemoteServerIP = "" Then
            Return pbsServer.UpdateSQLObj(keys)
        Else
            ' The remote request carries the function name updatesql, the escaped SQL, the
            ' location, the database and ownerLock; the serverip pair is sent with no value.
            Dim postdata = "f=updatesql&sql=" & strSQL & "&lcn=" & dbLocation & "&db=" & db & "&serverip=" & "&ownerlock=" & ownerLock
            keys = {RemoteServerIP, GlobalSettings.fnKey(postdata), Nothing}
            Dim dx As String
            dx = pbsServer.GetServerDataDXObj(keys)
            Return dx
        End If
    End Function

    ''' <summary>
    ''' Escapes dx, then either updates through the local server object or forwards every argument
    ''' by position to the remote server.
    ''' </summary>
    Public Function UpdatePbsDataDX(dx As String, dxTable As String, dbLocation As String, db As String, Optional remoteServerIP As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As String

        dx = fnWeb(dx)

        Dim keys() As Object = {dx, dxTable, dbLocation, db, remoteServerIP, ownerLock, key, Nothing}

        If remoteServerIP = "" Then
            Return pbsServer.UpdatePbsDataDXObj(keys)
        Else
            Dim postdata As String
            ' Slot 4 holds remoteServerIP; clearing it before the join keeps the address out of
            ' the forwarded arguments.
            keys(4) = ""
            ' Each array slot becomes one positional s= value in array order, and the trailing
            ' Nothing adds a final empty s=. For example, dx "a", table "T", location "L", db "D",
            ' ownerLock False and key "" give f=updatepbsdatadx&s=a&s=T&s=L&s=D&s=&s=False&s=&s=.
            postdata = "f=updatepbsdatadx&s=" + String.Join("&s=", keys)
            keys = {remoteServerIP, GlobalSettings.fnKey(postdata), Nothing}
            dx = pbsServer.GetServerDataDXObj(keys)
            Return dx
        End If

    End Function

    Public Function UpdateTransactionDX(dx As String, TrnType As String, dbLocation As String) As String
        ' Applies the same two replacements as fnWeb inline, but without the Nothing-to-empty
        ' step, so dx must not be Nothing.
        Dim keys() As Object = {dx.Replace("&", "^").Replace("<", "`"), TrnType, dbLocation, Nothing}
        Return pbsServer.UpdateTransactionDXobj(keys)
    End Function

    Public Function prsupdatereportdx(dxArray As String, tbl As String, DBLocation As String, db As String) As String
        Dim keys() As Object = {dxArray, tbl, DBLocation, db, Nothing}
        Return pbsServer.prsUpdateReportDXobj(keys)
    End Function

    ''' <summary>
    ''' Escapes the filter and sends the same argument array to the local or the remote server.
    ''' </summary>
    Public Function GetUIDArrayDX(dbLocation As String, tableName As String, maxItems As Integer, Optional filterSQL As String = "", Optional showRecordCount As Boolean = False, Optional remoteServerIP As String = "") As String

        filterSQL = fnWeb(filterSQL)

        Dim keys() As Object = {dbLocation, tableName, maxItems, filterSQL, showRecordCount, Nothing}

        If remoteServerIP = "" Then
            Return pbsServer.GetUIDArrayDXObj(keys)
        Else
            Dim postdata As String
            ' Uses the same positional s= format as UpdatePbsDataDX. This array has no address
            ' slot, so nothing needs clearing first.
            postdata = "f=getuidarray&s=" + String.Join("&s=", keys)
            keys = {remoteServerIP, GlobalSettings.fnKey(postdata), Nothing}
            Dim dx = pbsServer.GetServerDataDXObj(keys)
            Return dx
        End If

    End Function

    Public Function UpdateKeyValues(dbLocation As String, db As String, dxTable As String, dxSearchField As String, dxSearchValue As String, dxField As String, dxValue As String, Optional remoteServerIP As String = "") As String

        ' Only the two values are escaped; the table and field names go out as given.
        dxSearchValue = fnWeb(dxSearchValue)
        dxValue = fnWeb(dxValue)

        ' The array has eight slots and only 0 to 6 are filled, so the last one stays Nothing like
        ' the trailing entry of the other arrays.
        Dim keys(7) As Object
        ' An empty db falls back to pbs.mdb for both the local array and the remote post string.
        If db = "" Then db = "pbs.mdb"
        keys(0) = dbLocation
        keys(1) = db
        keys(2) = dxTable
        keys(3) = dxSearchField
        keys(4) = dxSearchValue
        keys(5) = dxField
        keys(6) = dxValue

        If remoteServerIP = "" Then
            Return pbsServer.UpdateKeyValuesObj(keys)
        Else
            Dim postdata = "f=updatekeyvalues&lcn=" + dbLocation + "&db=" + db + "&dxtable=" + dxTable + "&dxsearchfield=" + dxSearchField + "&dxsearchvalue=" + dxSearchValue + "&dxfield=" + dxField + "&dxvalue=" + dxValue
            keys = {remoteServerIP, GlobalSettings.fnKey(postdata), Nothing}
            Dim dx As String
            dx = pbsServer.GetServerDataDXObj(keys)
            Return dx
        End If

    End Function

    Public Function CopyRemoteFile(WebURI As String, folderName As String, extractToFolder As String) As String
        Dim keys() As Object = {WebURI, folderName, extractToFolder, Nothing}
        Return pbsServer.CopyRemoteFileObj(keys)
    End Function

    ''' <summary>
    ''' Rebuilds a DataTable of String columns from DX text. Row 0 holds the column names after a
    ''' leading field, and every later row holds its values after a leading field, which is skipped
    ''' in both. For example, "2~_Code~_Name~|1~_A~_Alpha" gives columns Code and Name and one row
    ''' with A and Alpha.
    ''' </summary>
    Public Function CreateDataTableFromDX(dx As String) As DataTable
        Dim dt As New DataTable("dt")
        Dim delRec As String = Chr(149)
        Dim delField As String = Chr(151)
        Dim delRow As String = Chr(155)
        ' Each two-character delimiter becomes one character so that Split can use it as a single
        ' separator. Table separators are converted too, although this function does not split on
        ' them.
        dx = dx.Replace("~~", delRec)
        dx = dx.Replace("~_", delField)
        dx = dx.Replace("~|", delRow)

        Dim rows() As String = dx.Split(delRow)
        Dim fields() As String = rows(0).Split(delField)
        Dim ctr As Integer = 0

        ' Index 0 of the header is skipped, and empty names create no column, so a trailing
        ' separator adds nothing.
        For f As Integer = 1 To fields.Length - 1
            If fields(f) > "" Then
                dt.Columns.Add(fields(f), Type.GetType("System.String"))
                ctr += 1
            End If
        Next

        ' Only the row loop is inside Try. An exception from adding the columns reaches the
        ' caller, while a failure while filling rows returns the rows read so far.
        Try
            Dim recs() As String
            Dim r As Integer
            For i As Integer = 1 To rows.Length - 1
                recs = rows(i).Split(delField)
                Dim dr As DataRow
                dr = dt.NewRow
                For r = 1 To recs.Length - 1
                    ' Values are matched to columns by the header name at the same position. A row
                    ' with more fields than the header makes fields(r) fail and sends the loop to
                    ' the error path.
                    If fields(r) > "" Then
                        dr(fields(r)) = Trim(recs(r) & "")
                    End If
                Next
                dt.Rows.Add(dr)
            Next
            Return dt

        Catch ex As Exception
            ' On failure the table is still returned, with the rows added so far and a name made
            ' of "!" and at most 100 characters of the message, which marks the result as an
            ' error.
            errorMessage = ex.Message
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            Return dt
        End Try

    End Function

    ''' <summary>
    ''' Works like CreateDataTableFromDX, but row 1 holds a type code for each column and the data
    ''' starts at row 2. Code 1 gives a Boolean column, 2 to 7 Double and 8 DateTime; anything else,
    ''' including text that Val reads as 0, gives String.
    ''' </summary>
    Public Function CreateTypedDataTableFromDX(dx As String) As DataTable
        Dim dt As New DataTable("dt")
        ' Everything, including the column setup, is inside Try here. A DX with only a header row
        ' therefore fails on rows(1) and returns an empty table whose name starts with "!".
        Try

            Dim delRec As String = Chr(149)
            Dim delField As String = Chr(151)
            Dim delRow As String = Chr(155)
            dx = dx.Replace("~~", delRec)
            dx = dx.Replace("~_", delField)
            dx = dx.Replace("~|", delRow)

            Dim rows() As String = dx.Split(delRow)
            Dim fields() As String = rows(0).Split(delField)
            Dim types() As String = rows(1).Split(delField)
            ' Every header position from 1 gets a column, so column i-1 matches field i and the
            ' rows can be filled by position.
            For i As Integer = 1 To fields.Length - 1

                If Val(types(i)) = 1 Then
                    dt.Columns.Add(fields(i), Type.GetType("System.Boolean"))
                ElseIf Val(types(i)) = 2 Or Val(types(i)) = 3 Or Val(types(i)) = 4 Or Val(types(i)) = 5 Or Val(types(i)) = 6 Or Val(types(i)) = 7 Then
                    dt.Columns.Add(fields(i), Type.GetType("System.Double"))
                ElseIf Val(types(i)) = 8 Then
                    dt.Columns.Add(fields(i), Type.GetType("System.DateTime"))
                Else
                    dt.Columns.Add(fields(i), Type.GetType("System.String"))
                End If

            Next

            Dim recs() As String
            Dim r As Integer
            Dim dr As DataRow
            For i As Integer = 2 To rows.Length - 1
                recs = rows(i).Split(delField)
                dr = dt.NewRow
                For r = 1 To recs.Length - 1
                    If Val(types(r)) = 1 Then
                        ' fnTrue decides the Boolean value, so "yes", "t" or "-1" become True and
                        ' anything else becomes False.
                        dr(r - 1) = fnTrue(recs(r))
                    ElseIf Val(types(r)) = 2 Or Val(types(r)) = 3 Or Val(types(r)) = 4 Or Val(types(r)) = 5 Or Val(types(r)) = 6 Or Val(types(r)) = 7 Then
                        ' A blank numeric field is left as DBNull instead of being stored as 0.
                        If Trim(recs(r)) = "" Then Continue For
                        ' Val reads only the leading number, so "12.5kg" stores 12.5.
                        dr(r - 1) = Val(recs(r))
                    ElseIf Val(types(r)) = 8 Then
                        ' Text that is not a date leaves the field as DBNull instead of throwing.
                        If IsDate(recs(r)) Then
                            dr(r - 1) = Convert.ToDateTime(recs(r))
                        End If
                    Else
                        dr(r - 1) = Trim(recs(r))
                    End If
                Next
                dt.Rows.Add(dr)
            Next
            Return dt

        Catch ex As Exception
            errorMessage = ex.Message
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            Return dt
        End Try

    End Function

    ''' <summary>
    ''' Writes DX with no leading count or row-number field: row 0 holds only the column names and
    ''' each later row only its values, so the names start at index 0. A table with columns Code and
    ''' Name and one row with A and Alpha gives "Code~_Name~|A~_Alpha".
    ''' </summary>
    Public Function CreateDXFromDataTableWithOutRecCount(dt As DataTable) As String
        Try
            Dim ColArray() As String
            Dim rowArray() As String
            Dim tempText As String = ""
            ' Sized for one header slot plus one slot per data row.
            ReDim rowArray(dt.Rows.Count)
            ReDim ColArray(dt.Columns.Count - 1)
            Dim nRow, nCol, numRows, numCols As Integer
            nRow = 0
            nCol = 0
            numRows = dt.Rows.Count
            numCols = dt.Columns.Count
            For nCol = 0 To numCols - 1
                ColArray(nCol) = dt.Columns(nCol).ColumnName
            Next
            rowArray(nRow) = String.Join("~_", ColArray)
            For nRow = 0 To numRows - 1
                For nCol = 0 To numCols - 1
                    ' A "~" inside a value becomes "-" so it cannot be read back as part of a
                    ' delimiter, and the concatenation turns DBNull into empty text.
                    ColArray(nCol) = (dt.Rows(nRow)(nCol) & "").Replace("~", "-")
                Next
                rowArray(nRow + 1) = String.Join("~_", ColArray)
            Next
            tempText = String.Join("~|", rowArray)
            Return tempText
        Catch ex As Exception
            errorMessage = ex.Message
            ' Errors come back as text starting with "!" instead of as an exception.
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Writes the DX read by CreateDataTableFromDX: the first header field is a count and the first
    ''' field of each data row is its 1-based number. Two rows under columns Code and Name give
    ''' "2~_Code~_Name~|1~_A~_Alpha~|2~_B~_Beta".
    ''' </summary>
    Public Function CreateDXFromDataTable(dt As DataTable, Optional rowDataCount As Double = 0) As String
        Try
            Dim ColArray() As String
            Dim rowArray() As String
            Dim tempText As String
            ReDim rowArray(dt.Rows.Count)
            ' Sized for the leading field plus one slot per column.
            ReDim ColArray(dt.Columns.Count)
            Dim nRow, nCol, numRows, numCols As Integer
            nRow = 0
            nCol = 0
            numRows = dt.Rows.Count
            numCols = dt.Columns.Count

            ' A nonzero rowDataCount replaces the real row count in the header; for example, 250
            ' writes "250" whatever dt.Rows.Count is. The assignment converts the Double to text.
            If rowDataCount = 0 Then
                ' Str puts a leading space before a positive number, which Trim removes: Str(3) is
                ' " 3".
                ColArray(0) = Trim(Str(dt.Rows.Count))
            Else
                ColArray(0) = rowDataCount
            End If

            For nCol = 0 To numCols - 1
                ColArray(nCol + 1) = dt.Columns(nCol).ColumnName
            Next
            rowArray(nRow) = String.Join("~_", ColArray)

            For nRow = 0 To numRows - 1
                ' Overwrites the count slot with this row's number, starting at 1.
                ColArray(0) = Trim(Str(nRow + 1))
                For nCol = 0 To numCols - 1
                    ColArray(nCol + 1) = (dt.Rows(nRow)(nCol) & "").Replace("~", "-")
                Next
                rowArray(nRow + 1) = String.Join("~_", ColArray)
            Next

            tempText = String.Join("~|", rowArray)
            Return tempText

        Catch ex As Exception
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Encodes each table as CreateDXFromDataTable does with no rowDataCount and joins the tables
    ''' with "~~" in collection order. Table names are not written.
    ''' </summary>
    Public Function CreateDXFromDataSet(ds As DataSet) As String

        Try
            Dim i As Integer
            Dim r As Integer
            Dim c As Integer
            Dim temp As String
            Dim v As String = ""
            Dim numRows As Integer
            Dim numcols As Integer

            For i = 0 To ds.Tables.Count - 1

                temp = ""

                Dim dt As DataTable
                dt = ds.Tables(i)
                Dim rows(dt.Rows.Count) As String
                Dim cols(dt.Columns.Count) As String
                r = 0
                c = 0
                numRows = dt.Rows.Count
                numcols = dt.Columns.Count
                cols(0) = Trim(Str(dt.Rows.Count))
                For c = 0 To numcols - 1
                    cols(c + 1) = dt.Columns(c).ColumnName
                Next
                rows(r) = String.Join("~_", cols)

                For r = 0 To numRows - 1
                    cols(0) = Trim(Str(r + 1))
                    For c = 0 To numcols - 1
                        cols(c + 1) = (dt.Rows(r)(c) & "").Replace("~", "-")
                    Next
                    rows(r + 1) = String.Join("~_", cols)
                Next

                temp = String.Join("~|", rows)
                ' A separator is added only once v holds text, so it falls between tables and
                ' never at the start. Each encoded table has at least its count field, so an empty
                ' table still keeps its place.
                If v > "" Then v = v & "~~"
                v = v & temp

            Next

            ' A DataSet with no tables gives an empty string.
            Return v

        Catch ex As Exception
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Reverses CreateDXFromDataSet: each "~~" part becomes a DataTable of String columns, read
    ''' like CreateDataTableFromDX and added to the set in order.
    ''' </summary>
    Public Function CreateDataSetFromDX(dx As String) As DataSet
        Dim ds As New DataSet
        Try

            Dim delRec As String = Chr(149)
            Dim delField As String = Chr(151)
            Dim delRow As String = Chr(155)
            dx = dx.Replace("~~", delRec)
            dx = dx.Replace("~_", delField)
            dx = dx.Replace("~|", delRow)

            Dim tables() As String = dx.Split(delRec)

            For t As Integer = 0 To tables.Length - 1
                Dim table As String = tables(t)
                Dim dt As New DataTable


                Dim rows() As String = table.Split(delRow)
                Dim fields() As String = rows(0).Split(delField)

                ' Unlike CreateDataTableFromDX, header fields are not filtered here, and the
                ' column setup is inside Try, so a duplicate name also ends in the error path.
                For i As Integer = 1 To fields.Length - 1
                    dt.Columns.Add(fields(i), Type.GetType("System.String"))
                Next

                Dim recs() As String
                Dim r As Integer
                Dim dr As DataRow
                For i As Integer = 1 To rows.Length - 1
                    recs = rows(i).Split(delField)
                    dr = dt.NewRow
                    For r = 1 To recs.Length - 1
                        dr(fields(r)) = Trim(recs(r) & "")
                    Next
                    dt.Rows.Add(dr)
                Next
                ds.Tables.Add(dt)
            Next
            Return ds

        Catch ex As Exception
            errorMessage = ex.Message
            ' Tables finished before the failure stay in the returned set, whose name then starts
            ' with "!" followed by up to 100 characters of the message.
            ds.DataSetName = "!" & Mid(errorMessage, 1, 100)
            Return ds
        End Try
    End Function

    Public Function insertMultiTableData(dbLocation As String, fromDB As String, toDB As String, NewTable As String) As String
        Dim keys() As Object = {dbLocation, fromDB, toDB, NewTable, Nothing}
        Return pbsServer.insertMultiTableDataObj(keys)
    End Function

    Public Function insertUIDTableData(dbLocation As String, fromDB As String, toDB As String, tablename As String, whereSQL As String, fromUID As String,
                                       ToUID As String, createTable As Boolean) As String
        Dim keys() As Object = {dbLocation, fromDB, toDB, tablename, whereSQL, fromUID, ToUID, createTable, Nothing}
        Return pbsServer.insertUIDTableDataObj(keys)
    End Function

    ''' <summary>
    ''' Parses a money-style string. "$1,234.50" loses "$" and "," and gives 1234.5, an empty string
    ''' gives 0, and Val stops at the first character it cannot read, so "12abc" gives 12.
    ''' </summary>
    Public Function fnVal(ByVal v As String) As Double
        If IsDBNull(v) Then Return 0
        If v = "" Then Return 0
        v = v.Replace("$", "").Replace(",", "")
        Return Val(v)
    End Function

    ''' <summary>
    ''' Boolean values pass through unchanged. Anything else is trimmed text that is True only for
    ''' -1 or for "true", "t", "y" or "yes" in any letter case, so "1", "no" and Nothing all give
    ''' False.
    ''' </summary>
    Public Function fnTrue(ByVal value) As Boolean
        If TypeOf value Is Boolean Then Return value
        value = Trim(value & "")
        Return Val(value) = -1 Or LCase(value) = "true" Or LCase(value) = "t" Or LCase(value) = "y" Or LCase(value) = "yes"
    End Function

    ''' <summary>
    ''' The table names of a field list (first column of the DX rows, each once), joined by "/".
    ''' </summary>
    Public Function ParseFieldList(dx As String) As String
        ' A DX starting with "!" is an error message and is raised as an exception.
        If Mid(dx, 1, 1) = "!" Then Throw New Exception(dx)
        Dim tables As New List(Of String)
        ' row(0) is the first named column, which comes from field 1 of each DX row because
        ' CreateDataTableFromDX skips field 0.
        For Each row As DataRow In CreateDataTableFromDX(dx).Rows
            Dim t As String = Trim(row(0) & "")
            ' List.Contains compares case-sensitively, so "Stock" and "stock" are both kept, in
            ' first-seen order; tables a, b, a give "a/b".
            If t > "" And Not tables.Contains(t) Then tables.Add(t)
        Next
        Return String.Join("/", tables)
    End Function

    ''' <summary>
    ''' Copies the records of fromDB into a new database named fileName beside toDB.
    ''' </summary>
    Public Function copyDBrecords(drive As String, fromDB As String, toDB As String, fileName As String) As String
        ' The target is toDB's folder plus fileName: toDB "D:\data\pbs.mdb" with fileName
        ' "new.mdb" gives "D:\data\new.mdb". drive goes in as copyFile's dbLocation, and
        ' overwriting is on.
        Return copyFile(drive, fromDB, IO.Path.GetDirectoryName(toDB) & "\" & fileName, True)
    End Function

    ''' <summary>
    ''' Sends a local file to remoteFolder on the web host (f=uploadfile, the bytes as base64).
    ''' </summary>
    Public Async Function POSTFTPFileDX(serverIP As String, localFile As String, remoteFolder As String, fileName As String, uploadURL As String) As Task(Of String)
        ' The whole file is read into memory and sent as one base64 string inside the post data.
        Dim data As String = Convert.ToBase64String(IO.File.ReadAllBytes(localFile))
        ' Using disposes the client when the upload finishes or throws.
        Using wc As New WTWebClient
            Dim result As String = Await wc.UploadStringTaskAsync(uploadURL, GlobalSettings.fnKey("f=uploadfile&pd=" & remoteFolder & "&fn=" & fileName & "&data=" & data))
            ' A reply starting with "!" is error text and is raised as an exception; any other
            ' reply is returned as it is.
            If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Fetches remoteFolder\fileName from the web host (f=downloadfile, base64) into localFile.
    ''' </summary>
    Public Async Function GETFTPFileDX(serverIP As String, remoteFolder As String, fileName As String, localFile As String, downloadURL As String) As Task(Of String)
        Using wc As New WTWebClient
            ' The download is also a POST of processed post data, and the reply is the file's
            ' bytes as base64.
            Dim result As String = Await wc.UploadStringTaskAsync(downloadURL, GlobalSettings.fnKey("f=downloadfile&pd=" & remoteFolder & "&fn=" & fileName))
            If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
            ' File.WriteAllBytes creates localFile or replaces an existing one. Invalid base64
            ' throws FormatException before anything is written.
            IO.File.WriteAllBytes(localFile, Convert.FromBase64String(result))
            Return "Success:"
        End Using
    End Function

End Module
