' Wraps one shared PeachOnlineServer object so callers can query and update databases, files and
' pricing through typed calls. It also converts between DataTable or DataSet objects and a
' tilde-delimited text format. Each wrapper packs its parameters into a positional Object array
' for the matching ...Obj method. Several SQL and update calls also have a remote path: they
' encode text with fnWeb, build an &-separated request string, sign it with fnKey and send it
' through GetServerDataObj or GetServerDataDXObj. The converters separate records with ~|, fields
' with ~_ and tables with ~~, and signal failure with a leading "!".
Option Strict Off

Imports System.Data.OleDb
Imports System.Globalization
Imports System.Threading

Module NetObj
    ''' <summary>
    ''' Follows the checksum in every key addKey builds, so it ends each signed remote request; it
    ''' is empty until set from outside, since it is Public.
    ''' </summary>
    Public mToken As String = ""
    ''' <summary>
    ''' A single instance serves every wrapper in the module, for both local calls and remote
    ''' requests.
    ''' </summary>
    Dim pbsServer As New PeachOnlineServer.PeachOnlineServer


    ''' <summary>
    ''' Holds the message of the last exception caught by the DX conversion functions; each catch
    ''' overwrites it.
    ''' </summary>
    Private errorMessage As String = ""

    ''' <summary>
    ''' Returns the request followed by its key; a request that already contains "&amp;key=" comes
    ''' back unchanged, because addKey then returns "".
    ''' </summary>
    Public Function fnKey(strParam As String) As String
        Return strParam & addKey(strParam)
    End Function

    ''' <summary>
    ''' Checksum: sums the character code of each of the first 300 characters times the square of
    ''' its 1-based position. For "ab" that is 97*1*1 + 98*2*2 = 489.
    ''' </summary>
    Public Function addKey(strParam As String) As String
        Dim keyParam As Double
        Dim tmpI As Integer
        Dim len0 As Integer = Len(strParam)
        For tmpI = 1 To len0
            ' Characters past position 300 are still looped over but add nothing.
            If tmpI <= 300 Then keyParam = keyParam + Asc(Mid(strParam, tmpI, 1)) * tmpI * tmpI
        Next tmpI
        ' Mod binds tighter than +, so this is (sum Mod 10000000) + 90000000: always an
        ' eight-digit value from 90000000 to 99999999. For "ab" it is 90000489.
        keyParam = keyParam Mod 10000000 + 90000000
        ' The check ignores case, so a request that is already signed is not signed a second time.
        If InStr(LCase(strParam), "&key=") = 0 Then
            ' Str puts a space before a positive number and Trim removes it, giving
            ' "&key=90000489" followed by mToken.
            Return "&key=" & Trim(Str(keyParam)) & mToken
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Encodes text before it goes into an &amp;-separated request: &amp; becomes ^ and &lt;
    ''' becomes `, so "a&amp;b&lt;c" becomes "a^b`c".
    ''' </summary>
    Public Function fnWeb(s As String) As String
        ' Concatenating "" turns Nothing into an empty string, so the Replace calls cannot fail on
        ' a null reference.
        s = s & ""
        s = s.Replace("&", "^")
        s = s.Replace("<", "`")
        Return s
    End Function
    ''' <summary>
    ''' Local-only query: parameters are passed through unencoded, and the array index of each value
    ''' is what GetPBSDataObj reads.
    ''' </summary>
    Public Function GetPBSData(SrchSQL As String, SrchTbl As String, DBLocation As String, Optional db As String = "", Optional maxRecords As Integer = 0, Optional TypedData As Boolean = False, Optional RemoteServerIP As String = "", Optional pageField As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As DataSet
        Dim args(10) As Object
        args(0) = SrchSQL
        args(1) = SrchTbl
        args(2) = DBLocation
        args(3) = db
        args(4) = maxRecords
        args(5) = TypedData
        args(6) = RemoteServerIP
        args(7) = pageField
        args(8) = ownerLock
        args(9) = key
        Return pbsServer.GetPBSDataObj(args)
    End Function

    ''' <summary>
    ''' Passes the dataset and the table and index names straight to GetXDSObj, with no encoding and
    ''' no remote path.
    ''' </summary>
    Public Function GetXDS(ds As DataSet, db As String, TableName As String, Index1 As String, Index2 As String) As DataSet
        Dim args(5) As Object
        args(0) = ds
        args(1) = db
        args(2) = TableName
        args(3) = Index1
        args(4) = Index2
        Return pbsServer.GetXDSObj(args)
    End Function
    ''' <summary>
    ''' Like GetPBSData but without a table name, and with a remote path.
    ''' </summary>
    Public Function GetPBSDataDS(SrchSQL As String, DBLocation As String, Optional db As String = "", Optional maxRecords As Integer = 0, Optional TypedData As Boolean = False, Optional RemoteServerIP As String = "", Optional pageField As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As DataSet
        Dim webUrl As String
        ' The SQL is encoded before the branch, so the local GetPBSDataDSObj also receives ^ and `
        ' in place of & and <.
        SrchSQL = fnWeb(SrchSQL)
        Dim args(9) As Object
        args(0) = SrchSQL
        args(1) = DBLocation
        args(2) = db
        args(3) = maxRecords
        args(4) = TypedData
        args(5) = RemoteServerIP
        args(6) = pageField
        args(7) = ownerLock
        args(8) = key
        ' Here both "" and "localhost" count as local; UpdateSQL and the other update helpers
        ' treat only "" as local.
        If RemoteServerIP = "" Or RemoteServerIP = "localhost" Then
            Return pbsServer.GetPBSDataDSObj(args)
        Else
            ' Booleans concatenate as text, e.g. "&typData=False", and serverIP is sent empty.
            ' Only the SQL is encoded; DBLocation, db and pageField go in raw, so an & in them
            ' would split the request.
            webUrl = "f=getpbsdatadx&sql=" & SrchSQL & "&lcn=" & DBLocation & "&db=" & db & "&maxrec=" & maxRecords & "&typData=" & TypedData & "&serverIP=&pagefield=" & pageField & "&ownerlock=" & ownerLock
            ReDim args(2)
            args(0) = RemoteServerIP
            ' The signed request goes to the remote address through GetServerDataObj, which
            ' returns the reply as a DataSet.
            args(1) = fnKey(webUrl)
            Return pbsServer.GetServerDataObj(args)
        End If

    End Function

  
    ''' <summary>
    ''' Sets the current thread's culture to en-AU; the setting stays on the thread after return and
    ''' affects later date and number handling there.
    ''' </summary>
    Public Function GetServerData(ServerURL As String, postdata As String) As DataSet
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Dim args(2) As Object
        args(0) = ServerURL
        args(1) = postdata
        Return pbsServer.GetServerDataObj(args)
    End Function
    ''' <summary>
    ''' Same request as GetServerData, but it returns the raw string reply and leaves the thread
    ''' culture unchanged.
    ''' </summary>
    Public Function GetServerDataDX(ServerURL As String, postdata As String) As String
        Dim args(2) As Object
        args(0) = ServerURL
        args(1) = postdata
        Return pbsServer.GetServerDataDXObj(args)
    End Function
    ''' <summary>
    ''' Local-only query that returns a string; SrchSQL is not encoded here.
    ''' </summary>
    Public Function GetPBSDataDX(SrchSQL As String, SrchTbl As String, DBLocation As String, Optional db As String = "", Optional maxRecords As Integer = 0, Optional TypedData As Boolean = False, Optional pageField As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As String
        Dim args(9) As Object
        args(0) = SrchSQL
        args(1) = SrchTbl
        args(2) = DBLocation
        args(3) = db
        args(4) = maxRecords
        args(5) = TypedData
        args(6) = pageField
        args(7) = ownerLock
        args(8) = key
        Return pbsServer.GetPBSDataDXObj(args)
    End Function

    ''' <summary>
    ''' Forwards the product table and pricing flags to GetCustomerPricingDTObj unchanged.
    ''' </summary>
    Public Function GetCustomerPricingDT(dtProduct As DataTable, DBLocation As String, CustCode As String, RebateYN As Boolean, PromoYN As Boolean, Optional F8Only As Boolean = False, Optional ServerIP As String = "", Optional showqtypriceYN As Boolean = False, Optional PricingDate As String = "", Optional FuturePricing As Boolean = False) As DataTable
        Dim args(10) As Object
        args(0) = dtProduct
        args(1) = DBLocation
        args(2) = CustCode
        args(3) = RebateYN
        args(4) = PromoYN
        args(5) = F8Only
        args(6) = ServerIP
        args(7) = showqtypriceYN
        args(8) = PricingDate
        args(9) = FuturePricing
        Return pbsServer.GetCustomerPricingDTObj(args)
    End Function

    ''' <summary>
    ''' Local-only, with no encoding of SrchSQL.
    ''' </summary>
    Public Function GetProductPriceDS(SrchSQL As String, SrchTbl As String, DBLocation As String, CustCode As String, SearchRecords As Integer) As DataSet
        Dim args(5) As Object
        args(0) = SrchSQL
        args(1) = SrchTbl
        args(2) = DBLocation
        args(3) = CustCode
        args(4) = SearchRecords
        Return pbsServer.GetProductPriceDSObj(args)
    End Function

    Public Function GetFileData(folderName As String, fileName As String) As String
        Dim args(2) As Object
        args(0) = folderName
        args(1) = fileName
        Return pbsServer.GetFileDataOBJ(args)
    End Function
    ''' <summary>
    ''' showproperties defaults to True; both file helpers forward their arguments unchanged.
    ''' </summary>
    Public Function GetFileListDX(folderName As String, fileName As String, Optional showproperties As Boolean = True) As String
        Dim args(3) As Object
        args(0) = folderName
        args(1) = fileName
        args(2) = showproperties
        Return pbsServer.GetFileListDXOBJ(args)
    End Function
    ''' <summary>
    ''' CreateGLOB, UpdateGLBalance and UpdateGLPost each forward their arguments to the matching
    ''' server method and return its string result, with no remote path.
    ''' </summary>
    Public Function CreateGLOB(DBLocation As String, FromDate As String) As String
        Dim args(2) As Object
        args(0) = DBLocation
        args(1) = FromDate
        Return pbsServer.createGLOBObj(args)
    End Function
    Public Function UpdateGLBalance(DBLocation As String, GLCode As String) As String
        Dim args(2) As Object
        args(0) = DBLocation
        args(1) = GLCode
        Return pbsServer.updateGLBalanceObj(args)
    End Function
    Public Function UpdateGLPost(DBLocation As String) As String
        Dim args(1) As Object
        args(0) = DBLocation
        Return pbsServer.updateGLPostObj(args)
    End Function

    ''' <summary>
    ''' Runs a modifying statement locally, or through a signed remote request when RemoteServerIP
    ''' is not empty.
    ''' </summary>
    Public Function UpdateSQL(strSQL As String, dbLocation As String, db As String, Optional RemoteServerIP As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As String
        Dim webUrl As String
        strSQL = fnWeb(strSQL)
        Dim args(6) As Object
        args(0) = strSQL
        args(1) = dbLocation
        args(2) = db
        args(3) = RemoteServerIP
        args(4) = ownerLock
        args(5) = key
        If RemoteServerIP = "" Then
            Return pbsServer.UpdateSQLObj(args)
        Else
            ' Unlike GetPBSDataDS, the remote request goes through GetServerDataDXObj, so the
            ' reply comes back as a string.
            webUrl = "f=updatesql&sql=" & strSQL & "&lcn=" & dbLocation & "&db=" & db & "&serverip=&ownerlock=" & ownerLock
            ReDim args(2)
            args(0) = RemoteServerIP
            args(1) = fnKey(webUrl)
            Return pbsServer.GetServerDataDXObj(args)
        End If

    End Function


    ''' <summary>
    ''' Sends DX text and a target table, either locally or as a signed remote request.
    ''' </summary>
    Public Function UpdatePbsDataDX(dx As String, dxTable As String, dbLocation As String, db As String, Optional remoteServerIP As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As String
        Dim webUrl As String
        dx = fnWeb(dx)
        Dim args(7) As Object
        args(0) = dx
        args(1) = dxTable
        args(2) = dbLocation
        args(3) = db
        args(4) = remoteServerIP
        args(5) = ownerLock
        args(6) = key
        If remoteServerIP = "" Then
            Return pbsServer.UpdatePbsDataDXObj(args)
        Else
            ' Clearing the address before the join sends an empty server value in the remote
            ' request.
            args(4) = ""
            ' String.Join writes every array slot in order as an s= value. args has eight slots
            ' and the eighth is never set, so the result is
            ' "f=updatepbsdatadx&s=<dx>&s=<table>&s=<lcn>&s=<db>&s=&s=False&s=<key>&s=".
            webUrl = "f=updatepbsdatadx&s=" & String.Join("&s=", args)
            ReDim args(2)
            args(0) = remoteServerIP
            args(1) = fnKey(webUrl)
            Return pbsServer.GetServerDataDXObj(args)
        End If
    End Function
    ''' <summary>
    ''' Applies the same encoding as fnWeb inline, but calls Replace directly on dx, so dx must not
    ''' be Nothing.
    ''' </summary>
    Public Function UpdateTransactionDX(dx As String, TrnType As String, dbLocation As String) As String
        Dim args(3) As Object
        args(0) = dx.Replace("&", "^").Replace("<", "`")
        args(1) = TrnType
        args(2) = dbLocation
        Return pbsServer.UpdateTransactionDXobj(args)
    End Function
    ''' <summary>
    ''' The DX text is forwarded without encoding, and there is no remote path.
    ''' </summary>
    Public Function prsupdatereportdx(dxArray As String, tbl As String, DBLocation As String, db As String) As String
        Dim args(4) As Object
        args(0) = dxArray
        args(1) = tbl
        args(2) = DBLocation
        args(3) = db
        Return pbsServer.prsUpdateReportDXobj(args)
    End Function

    ''' <summary>
    ''' Forwards the URI and both folder names unchanged.
    ''' </summary>
    Public Function CopyRemoteFile(WebURI As String, folderName As String, extractToFolder As String) As String
        Dim args(3) As Object
        args(0) = WebURI
        args(1) = folderName
        args(2) = extractToFolder
        Return pbsServer.CopyRemoteFileObj(args)
    End Function

    ''' <summary>
    ''' Only the search value and the new value are encoded, so table and field names must not
    ''' contain &amp; or &lt;.
    ''' </summary>
    Public Function UpdateKeyValues(dbLocation As String, db As String, dxTable As String, dxSearchField As String, dxSearchValue As String, dxField As String, dxValue As String, Optional remoteServerIP As String = "") As String
        Dim webUrl As String
        dxSearchValue = fnWeb(dxSearchValue)
        dxValue = fnWeb(dxValue)
        Dim args(7) As Object
        ' The default database name applies on both the local and the remote path.
        If db = "" Then db = "pbs.mdb"
        args(0) = dbLocation
        args(1) = db
        args(2) = dxTable
        args(3) = dxSearchField
        args(4) = dxSearchValue
        args(5) = dxField
        args(6) = dxValue
        If remoteServerIP = "" Then
            Return pbsServer.UpdateKeyValuesObj(args)
        Else
            webUrl = "f=updatekeyvalues&lcn=" & dbLocation & "&db=" & db & "&dxtable=" & dxTable & "&dxsearchfield=" & dxSearchField & "&dxsearchvalue=" & dxSearchValue & "&dxfield=" & dxField & "&dxvalue=" & dxValue
            ReDim args(2)
            args(0) = remoteServerIP
            args(1) = fnKey(webUrl)
            Return pbsServer.GetServerDataDXObj(args)
        End If
    End Function

    Public Function GetUIDArrayDX(dbLocation As String, tableName As String, maxItems As Integer, Optional filterSQL As String = "", Optional showRecordCount As Boolean = False, Optional remoteServerIP As String = "") As String
        Dim webUrl As String
        filterSQL = fnWeb(filterSQL)
        Dim args(4) As Object
        args(0) = dbLocation
        args(1) = tableName
        args(2) = maxItems
        args(3) = filterSQL
        args(4) = showRecordCount
        If remoteServerIP = "" Then
            Return pbsServer.GetUIDArrayDXObj(args)
        Else
            ' All five slots are set, so the request reads
            ' "f=getuidarray&s=<lcn>&s=<table>&s=<maxItems>&s=<filter>&s=<showRecordCount>", with
            ' no trailing empty value.
            webUrl = "f=getuidarray&s=" & String.Join("&s=", args)
            ReDim args(2)
            args(0) = remoteServerIP
            args(1) = fnKey(webUrl)
            Return pbsServer.GetServerDataDXObj(args)
        End If
    End Function
    ''' <summary>
    ''' Both part numbers are encoded; mergeYN is passed as text, not as a Boolean.
    ''' </summary>
    Public Function changePartNumber(partFrom As String, partTo As String, mergeYN As String, DBLocation As String, Optional remoteServerIP As String = "", Optional ownerLock As Boolean = False, Optional key As String = "") As String
        Dim webUrl As String
        partFrom = fnWeb(partFrom)
        partTo = fnWeb(partTo)
        Dim args(7) As Object
        args(0) = partFrom
        args(1) = partTo
        args(2) = mergeYN
        args(3) = DBLocation
        args(4) = remoteServerIP
        args(5) = ownerLock
        args(6) = key
        If remoteServerIP = "" Then
            Return pbsServer.changePartNumberObj(args)
        Else
            ' As in UpdatePbsDataDX, the address slot is cleared before the join, and the eighth
            ' slot joins as an empty trailing value.
            args(4) = ""
            webUrl = "f=changePartNumber&s=" & String.Join("&s=", args)
            ReDim args(2)
            args(0) = remoteServerIP
            args(1) = fnKey(webUrl)
            Return pbsServer.GetServerDataDXObj(args)
        End If


    End Function
    ''' <summary>
    ''' Parses the format that CreateDXFromDataTable writes into a table of all-String columns.
    ''' Record 0 is the header, and field 0 of each record (a count or a row number) is skipped. For
    ''' example, "2~_Code~_Name~|1~_A1~_Widget" gives columns Code and Name with one row (A1,
    ''' Widget).
    ''' </summary>
    Public Function CreateDataTableFromDX(dx As String) As DataTable
        Dim dxRecord() As String
        Dim dxField() As String
        Dim dxTitle() As String
        Dim tableData As New DataTable("dt")
        Dim vRecord, vTitle As String
        Dim vPipe As String
        Dim colField, colRecord, colCount As Integer
        vTitle = "~~"
        vRecord = "~_"
        vPipe = "~|"
        dxRecord = dx.Split(New String() {vPipe}, StringSplitOptions.None)
        dxTitle = dxRecord(0).Split(New String() {vRecord}, StringSplitOptions.None)
        colCount = 0
        For colField = 1 To (dxTitle.Length - 1)
            ' A blank column name gets no column, and its value is skipped in every row.
            If dxTitle(colField) > "" Then
                ' A duplicate column name throws here, outside the Try, so that exception reaches
                ' the caller.
                tableData.Columns.Add(dxTitle(colField), Type.GetType("System.String"))
                colCount = colCount + 1
            End If
        Next
        Try
            For colRecord = 1 To (dxRecord.Length - 1)
                dxField = dxRecord(colRecord).Split(New String() {vRecord}, StringSplitOptions.None)
                Dim rowData As DataRow
                rowData = tableData.NewRow()
                ' Fields are matched to header names by position; a record with more fields than
                ' the header throws IndexOutOfRangeException, which is caught below.
                For colField = 1 To (dxField.Length - 1)
                    If dxTitle(colField) > "" Then
                        ' Appending "" guards against Nothing, and Trim removes surrounding
                        ' spaces.
                        rowData(dxTitle(colField)) = Trim(dxField(colField) & "")
                    End If

                Next
                tableData.Rows.Add(rowData)
            Next
            Return tableData
        Catch ex As Exception
            errorMessage = ex.Message
            ' Failure is signalled by setting TableName to "!" plus the first 100 characters of
            ' the message; rows added before the failure stay in the table.
            tableData.TableName = "!" & Mid(errorMessage, 1, 100)
            Return tableData
        End Try
    End Function
    ''' <summary>
    ''' Typed variant: record 1 holds a numeric type code for each column, and data starts at record
    ''' 2.
    ''' </summary>
    Public Function CreateTypedDataTableFromDX(dx As String) As DataTable
        ' The en-AU culture stays set on the thread, and IsDate and Convert.ToDateTime below parse
        ' dates with it.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
        Dim dxRecord() As String
        Dim dxField() As String
        Dim dxTitle() As String
        Dim dxFieldType() As String
        Dim tableData As New DataTable("dt")
        Dim vRecord, vTitle As String
        Dim vPipe As String
        Dim colField, colRecord As Integer

        Try
            vTitle = Chr(149)
            vRecord = Chr(151)
            vPipe = Chr(155)
            ' Each two-character marker becomes a single character so that Split can split on one
            ' character; the input must not already contain those three characters.
            dx = dx.Replace("~~", vTitle)
            dx = dx.Replace("~_", vRecord)
            dx = dx.Replace("~|", vPipe)
            dxRecord = dx.Split(vPipe)
            dxTitle = dxRecord(0).Split(vRecord)
            dxFieldType = dxRecord(1).Split(vRecord)


            For colField = 1 To (dxTitle.Length - 1)
                ' Code 1 gives Boolean, 2 to 7 give Double, 8 gives DateTime, and anything else
                ' gives String, including a blank code, which Val reads as 0.
                If Val(dxFieldType(colField)) = 1 Then
                    tableData.Columns.Add(dxTitle(colField), Type.GetType("System.Boolean"))
                ElseIf Val(dxFieldType(colField)) = 2 Or Val(dxFieldType(colField)) = 3 Or Val(dxFieldType(colField)) = 4 Or Val(dxFieldType(colField)) = 5 Or Val(dxFieldType(colField)) = 6 Or Val(dxFieldType(colField)) = 7 Then
                    tableData.Columns.Add(dxTitle(colField), Type.GetType("System.Double"))
                ElseIf Val(dxFieldType(colField)) = 8 Then
                    tableData.Columns.Add(dxTitle(colField), Type.GetType("System.DateTime"))
                Else
                    tableData.Columns.Add(dxTitle(colField), Type.GetType("System.String"))
                End If
            Next
            For colRecord = 2 To (dxRecord.Length - 1)
                dxField = dxRecord(colRecord).Split(vRecord)
                Dim rowData As DataRow
                rowData = tableData.NewRow()
                ' Values are stored by position (colField - 1) rather than by column name.
                For colField = 1 To (dxField.Length - 1)
                    If Val(dxFieldType(colField)) = 1 Then
                        rowData(colField - 1) = fnTrue(dxField(colField))
                    ElseIf Val(dxFieldType(colField)) = 2 Or Val(dxFieldType(colField)) = 3 Or Val(dxFieldType(colField)) = 4 Or Val(dxFieldType(colField)) = 5 Or Val(dxFieldType(colField)) = 6 Or Val(dxFieldType(colField)) = 7 Then
                        ' A blank numeric field stays DBNull rather than becoming 0.
                        If Trim(dxField(colField)) = "" Then
                        Else
                            ' Val reads the leading number with "." as the decimal point in any
                            ' culture: "12.5kg" gives 12.5 and "abc" gives 0.
                            rowData(colField - 1) = Val(dxField(colField))
                        End If

                    ElseIf Val(dxFieldType(colField)) = 8 Then
                        ' A date that cannot be parsed stays DBNull.
                        If IsDate(dxField(colField)) Then
                            rowData(colField - 1) = Convert.ToDateTime(dxField(colField))
                        End If
                    Else
                        rowData(colField - 1) = Trim(dxField(colField))
                    End If
                Next
                tableData.Rows.Add(rowData)
            Next
            Return tableData
        Catch ex As Exception
            errorMessage = ex.Message
            tableData.TableName = "!" & Mid(errorMessage, 1, 100)
            Return tableData
        End Try
    End Function
    ''' <summary>
    ''' Writes a table in the format that CreateDataTableFromDX reads. Columns Code and Name with
    ''' one row (A1, Widget) give "1~_Code~_Name~|1~_A1~_Widget".
    ''' </summary>
    Public Function CreateDXFromDataTable(dt As DataTable, Optional rowDataCount As Double = 0) As String
        Dim rowField() As String
        Dim rowValue() As String
        Dim vPipe As String
        Dim row, rowMax, col, colCount As Integer
        Try
            ' There is one record slot per row plus one for the header, and one field slot per
            ' column plus a leading count or row number.
            ReDim rowField(dt.Rows.Count)
            ReDim rowValue(dt.Columns.Count)
            row = 0
            col = 0
            rowMax = dt.Rows.Count
            colCount = dt.Columns.Count
            ' A non-zero rowDataCount replaces the real row count in the header's first field;
            ' with Option Strict Off, the Double converts to text, so 250 becomes "250".
            If rowDataCount = 0 Then
                rowValue(0) = Trim(Str(dt.Rows.Count))
            Else
                rowValue(0) = rowDataCount
            End If
            For col = 0 To (colCount - 1)
                rowValue(col + 1) = dt.Columns(col).ColumnName
            Next
            rowField(row) = Join(rowValue, "~_")
            For row = 0 To (rowMax - 1)
                rowValue(0) = Trim(Str(row + 1))
                For col = 0 To (colCount - 1)
                    ' DBNull & "" gives "". Replacing "~" with "-" stops a value from forming a
                    ' separator, so "a~b" is written as "a-b"; column names are not replaced.
                    rowValue(col + 1) = (dt.Rows(row).Item(col) & "").Replace("~", "-")
                Next
                rowField(row + 1) = Join(rowValue, "~_")
            Next
            vPipe = Join(rowField, "~|")
            Return vPipe
        Catch ex As Exception
            errorMessage = ex.Message
            ' Failure is signalled by a leading "!" before the message.
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Serializes each table as CreateDXFromDataTable does and joins the tables with "~~". No
    ''' DataSet or table names are written, and an empty DataSet gives "".
    ''' </summary>
    Public Function CreateDXFromDataSet(ds As DataSet) As String
        Dim rowField() As String
        Dim rowValue() As String
        Dim vPipe, vTemp As String
        Dim ii, row, rowMax, col, colCount As Integer
        Dim dt As DataTable
        Try
            vTemp = ""
            For ii = 0 To ds.Tables.Count - 1
                vPipe = ""
                dt = ds.Tables(ii)
                ReDim rowField(dt.Rows.Count)
                ReDim rowValue(dt.Columns.Count)
                row = 0
                col = 0
                rowMax = dt.Rows.Count
                colCount = dt.Columns.Count
                ' Header field 0 here is always the real row count.
                rowValue(0) = Trim(Str(dt.Rows.Count))
                For col = 0 To (colCount - 1)
                    rowValue(col + 1) = dt.Columns(col).ColumnName
                Next
                rowField(row) = Join(rowValue, "~_")
                For row = 0 To (rowMax - 1)
                    rowValue(0) = Trim(Str(row + 1))
                    For col = 0 To (colCount - 1)
                        rowValue(col + 1) = (dt.Rows(row).Item(col) & "").Replace("~", "-")
                    Next
                    rowField(row + 1) = Join(rowValue, "~_")
                Next
                vPipe = Join(rowField, "~|")
                ' The separator goes only between tables, never before the first one.
                If vTemp > "" Then vTemp = vTemp & "~~"
                vTemp = vTemp & vPipe
            Next
            Return vTemp
        Catch ex As Exception
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reverses CreateDXFromDataSet: it splits on tables first, then on records, then on fields,
    ''' and builds unnamed tables of String columns. A string holding a single table gives a DataSet
    ''' with one table.
    ''' </summary>
    Public Function CreateDataSetFromDX(dx As String) As DataSet
        Dim ds As New DataSet()
        Dim dxTable() As String
        Dim dxRecord() As String
        Dim dxField() As String
        Dim dxTitle() As String
        Dim vTitle, vTable As String
        Dim vRecord As String
        Dim vPipe As String
        Dim colField, colRecord, tbl As Integer
        Try
            vTitle = Chr(149)
            vRecord = Chr(151)
            vPipe = Chr(155)
            dx = dx.Replace("~~", vTitle)
            dx = dx.Replace("~_", vRecord)
            dx = dx.Replace("~|", vPipe)
            dxTable = dx.Split(vTitle)
            For tbl = 0 To (dxTable.Length - 1)
                vTable = dxTable(tbl)
                Dim dt As New DataTable()
                dxRecord = vTable.Split(vPipe)
                dxTitle = dxRecord(0).Split(vRecord)
                ' Unlike CreateDataTableFromDX, blank column names are not skipped here.
                ' Everything sits inside the Try, so any failure sets DataSetName to "!" plus the
                ' message, and tables already added stay.
                For colField = 1 To (dxTitle.Length - 1)
                    dt.Columns.Add(dxTitle(colField), Type.GetType("System.String"))
                Next
                For colRecord = 1 To (dxRecord.Length - 1)
                    dxField = dxRecord(colRecord).Split(vRecord)
                    Dim rowData As DataRow
                    rowData = dt.NewRow()
                    For colField = 1 To (dxField.Length - 1)
                        rowData(dxTitle(colField)) = Trim(dxField(colField) & "")
                    Next
                    dt.Rows.Add(rowData)
                Next
                ds.Tables.Add(dt)
            Next
            Return ds
        Catch ex As Exception
            errorMessage = ex.Message
            ds.DataSetName = "!" + Mid(errorMessage, 1, 100)
            Return ds
        End Try
    End Function
    ''' <summary>
    ''' Removes "$" and "," and then applies Val: "$1,234.50" gives 1234.5 and "abc" gives 0.
    ''' </summary>
    Public Function fnVal(v As String) As Double
        If IsDBNull(v) Then Return 0
        ' In VB, Nothing compares equal to "", so Nothing also returns 0.
        If v = "" Then Return 0
        v = v.Replace("$", "").Replace(",", "")
        Return Val(v)
    End Function

    ''' <summary>
    ''' A real Boolean is returned as it is; any other value is tested as trimmed text.
    ''' </summary>
    Public Function fnTrue(value As Object) As Boolean
        If TypeOf (value) Is Boolean Then
            Return CBool(value)
        End If
        value = Trim(value & "")
        ' True for -1, or for "true", "t", "y" or "yes" in any case. "1" gives False because Val
        ' returns 1, not -1, and Nothing or DBNull become "" and give False.
        Return Val(value) = -1 Or LCase(value) = "true" Or LCase(value) = "t" Or LCase(value) = "y" Or LCase(value) = "yes"
    End Function

End Module
