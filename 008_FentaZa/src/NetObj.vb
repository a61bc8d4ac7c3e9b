' Wraps every call to a single shared PeachOnlineServer object by packing arguments into
' positional Object arrays, and converts between DataTable/DataSet objects and a delimited text
' format called dx. For remote targets, several wrappers escape their payload with fnWeb, build a
' query-style postdata string, append a checksum with fnKey, and send it through GetServerDataObj
' or GetServerDataDXObj; otherwise the local server method gets the array directly. In dx, "~|"
' separates rows, "~_" separates fields, "~~" separates tables, and field 0 of each row holds a
' count or row number rather than data. The conversion routines report failure by prefixing a
' table, dataset or result string with "!" and storing the message in errorMessage. Option Compare
' Text makes the string comparisons here case-insensitive, such as the "localhost" test.
Option Compare Text
Imports System.Security.Cryptography
Imports System.text
Imports System.Web.HttpUtility

Module NetObj
    ''' <summary>
    ''' Public token appended after the numeric checksum in every key addKey produces; it starts
    ''' empty, so the key is digits only until it is assigned.
    ''' </summary>
    Public mToken As String = ""
    ''' <summary>
    ''' One server instance shared by all wrappers in the module, so every local and remote call
    ''' goes through it.
    ''' </summary>
    Private pbsServer As New PeachOnlineServer.PeachOnlineServer
    ''' <summary>
    ''' Holds the message of the last exception caught by the dx conversion routines; nothing else
    ''' writes it.
    ''' </summary>
    Private errorMessage As String = ""

    ''' <summary>
    ''' Returns the input with the checksum appended, or the input unchanged when it already
    ''' contains "&amp;key=".
    ''' </summary>
    Public Function fnKey(ByVal strParam As String) As String
        Return strParam & addKey(strParam)
    End Function

    Public Function addKey(ByVal strParam As String) As String
        Dim ky, i As Integer
        Dim dKey As Double
        ky = Len(strParam)
        ' Weighted sum of character codes, each multiplied by the square of its 1-based position,
        ' over at most the first 300 characters; e.g. "ab" gives 97*1 + 98*4 = 489.
        For i = 1 To ky
            If i > 300 Then Exit For
            dKey += (Asc(Mid(strParam, i, 1)) * i * i)
        Next
        ' Folds the sum into the range 90000000 to 99999999, so 489 becomes 90000489; Str adds a
        ' leading space for positive numbers, which Trim removes below.
        dKey = dKey Mod 10000000 + 90000000

        ' Skips adding a second key when one is already present, which lets fnKey be applied to
        ' the same string twice.
        If InStr(LCase(strParam), "&key=", CompareMethod.Text) = 0 Then
            Return "&key=" & Trim(Str(dKey)) & mToken
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Turns Nothing into "" via the concatenation, then swaps "&amp;" for "^" and "&lt;" for "`",
    ''' so "a&lt;b&amp;c" becomes "a`b^c"; an escaped value can then sit inside an &amp;-separated
    ''' postdata field without splitting it, and cannot contain "&amp;key=".
    ''' </summary>
    Public Function fnWeb(s As String) As String
        s = s & ""
        s = s.Replace("&", "^")
        s = s.Replace("<", "`")
        Return s
    End Function

    ''' <summary>
    ''' Pure pass-through: the server reads arguments by position, so the slot order here must match
    ''' GetPBSDataObj.
    ''' </summary>
    Public Function GetPBSData(ByVal SrchSQL As String,
                               ByVal SrchTbl As String,
                               ByVal DBLocation As String,
                               Optional ByVal db As String = "",
                               Optional ByVal maxRecords As Integer = 0,
                               Optional TypedData As Boolean = False,
                               Optional RemoteServerIP As String = "",
                               Optional ByVal pageField As String = "",
                               Optional ByVal ownerLock As Boolean = False,
                               Optional ByVal key As String = "") As DataSet
        Dim p(10) As Object
        p(0) = SrchSQL
        p(1) = SrchTbl
        p(2) = DBLocation
        p(3) = db
        p(4) = maxRecords
        p(5) = TypedData
        p(6) = RemoteServerIP
        p(7) = pageField
        p(8) = ownerLock
        p(9) = key
        Return pbsServer.GetPBSDataObj(p)
    End Function

    Public Function GetXDS(ByVal ds As DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As DataSet
        Dim p(5) As Object
        p(0) = ds
        p(1) = db
        p(2) = TableName
        p(3) = Index1
        p(4) = Index2
        Return pbsServer.GetXDSObj(p)
    End Function

    ''' <summary>
    ''' SQL is escaped before branching, so the local server also receives the escaped text. The
    ''' call stays local for an empty address or "localhost" in any case; otherwise the request goes
    ''' to the remote server as postdata.
    ''' </summary>
    Public Function GetPBSDataDS(ByVal SrchSQL As String,
                               ByVal DBLocation As String,
                               Optional ByVal db As String = "",
                               Optional ByVal maxRecords As Integer = 0,
                               Optional TypedData As Boolean = False,
                               Optional RemoteServerIP As String = "",
                               Optional ByVal pageField As String = "",
                               Optional ByVal ownerLock As Boolean = False,
                               Optional ByVal key As String = "") As DataSet
        SrchSQL = fnWeb(SrchSQL)
        Dim p(9) As Object
        p(0) = SrchSQL
        p(1) = DBLocation
        p(2) = db
        p(3) = maxRecords
        p(4) = TypedData
        p(5) = RemoteServerIP
        p(6) = pageField
        p(7) = ownerLock
        p(8) = key
        If RemoteServerIP = "" Or RemoteServerIP = "localhost" Then
            Return pbsServer.GetPBSDataDSObj(p)
        End If
        Dim postdata As String
        ' Booleans render as "True"/"False" here; serverIP is sent empty so the receiving server
        ' handles the query itself, and the key argument is not forwarded on this path.
        postdata = "f=getpbsdatadx&sql=" & SrchSQL & "&lcn=" & DBLocation & "&db=" & db & "&maxrec=" & maxRecords &
            "&typData=" & TypedData & "&serverIP=&pagefield=" & pageField & "&ownerlock=" & ownerLock
        ' ReDim without Preserve discards the local argument array; the new three-slot array
        ' carries only the address and the keyed postdata.
        ReDim p(2)
        p(0) = RemoteServerIP
        p(1) = fnKey(postdata)
        Return pbsServer.GetServerDataObj(p)
    End Function

    ''' <summary>
    ''' Sets the calling thread's culture to en-AU before the call and leaves it set, which affects
    ''' later number and date formatting and parsing on that thread.
    ''' </summary>
    Public Function GetServerData(ByVal ServerURL As String, ByVal postdata As String) As DataSet
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        Dim p(2) As Object
        p(0) = ServerURL
        p(1) = postdata
        Return pbsServer.GetServerDataObj(p)
    End Function

    ''' <summary>
    ''' Same as GetServerData but returns the server's raw string response instead of a DataSet, and
    ''' leaves the thread culture untouched.
    ''' </summary>
    Public Function GetServerDataDX(ByVal ServerURL As String, ByVal postdata As String) As String
        Dim p(2) As Object
        p(0) = ServerURL
        p(1) = postdata
        Return pbsServer.GetServerDataDXObj(p)
    End Function

    ''' <summary>
    ''' Unlike GetPBSData there is no remote-address slot, so pageField, ownerLock and key sit one
    ''' position earlier in the array.
    ''' </summary>
    Public Function GetPBSDataDX(ByVal SrchSQL As String,
                               ByVal SrchTbl As String,
                               ByVal DBLocation As String,
                               Optional ByVal db As String = "",
                               Optional ByVal maxRecords As Integer = 0,
                               Optional TypedData As Boolean = False,
                               Optional ByVal pageField As String = "",
                               Optional ByVal ownerLock As Boolean = False,
                               Optional ByVal key As String = "") As String
        Dim p(9) As Object
        p(0) = SrchSQL
        p(1) = SrchTbl
        p(2) = DBLocation
        p(3) = db
        p(4) = maxRecords
        p(5) = TypedData
        p(6) = pageField
        p(7) = ownerLock
        p(8) = key
        Return pbsServer.GetPBSDataDXObj(p)
    End Function

    Public Function GetCustomerPricingDT(ByVal dtProduct As DataTable,
                                         ByVal DBLocation As String,
                                         ByVal CustCode As String,
                                         ByVal RebateYN As Boolean,
                                         ByVal PromoYN As Boolean,
                                         Optional ByVal F8Only As Boolean = False,
                                         Optional ByVal ServerIP As String = "",
                                         Optional ByVal showqtypriceYN As Boolean = False,
                                         Optional ByVal PricingDate As String = "",
                                         Optional ByVal FuturePricing As Boolean = False
                                         ) As DataTable
        Dim p(10) As Object
        p(0) = dtProduct
        p(1) = DBLocation
        p(2) = CustCode
        p(3) = RebateYN
        p(4) = PromoYN
        p(5) = F8Only
        p(6) = ServerIP
        p(7) = showqtypriceYN
        p(8) = PricingDate
        p(9) = FuturePricing
        Return pbsServer.GetCustomerPricingDTObj(p)
    End Function

    Public Function GetProductPriceDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer) As DataSet
        Dim p(5) As Object
        p(0) = SrchSQL
        p(1) = SrchTbl
        p(2) = DBLocation
        p(3) = CustCode
        p(4) = SearchRecords
        Return pbsServer.GetProductPriceDSObj(p)
    End Function

    Public Function GetFileData(ByVal folderName As String, ByVal fileName As String) As String
        Dim p(2) As Object
        p(0) = folderName
        p(1) = fileName
        Return pbsServer.GetFileDataOBJ(p)
    End Function

    Public Function GetFileListDX(ByVal folderName As String, ByVal fileName As String, Optional showproperties As Boolean = True) As String
        Dim p(3) As Object
        p(0) = folderName
        p(1) = fileName
        p(2) = showproperties
        Return pbsServer.GetFileListDXOBJ(p)
    End Function

    Public Function CreateGLOB(ByVal DBLocation As String, ByVal FromDate As String) As String
        Dim p(2) As Object
        p(0) = DBLocation
        p(1) = FromDate
        Return pbsServer.createGLOBObj(p)
    End Function

    Public Function UpdateGLBalance(ByVal DBLocation As String, ByVal GLCode As String) As String
        Dim p(2) As Object
        p(0) = DBLocation
        p(1) = GLCode
        Return pbsServer.updateGLBalanceObj(p)
    End Function

    Public Function UpdateGLPost(ByVal DBLocation As String) As String
        Dim p(1) As Object
        p(0) = DBLocation
        Return pbsServer.updateGLPostObj(p)
    End Function

    ''' <summary>
    ''' Only an empty address stays local here; unlike GetPBSDataDS, "localhost" is sent as a remote
    ''' request.
    ''' </summary>
    Function UpdateSQL(ByVal strSQL As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        strSQL = fnWeb(strSQL)
        Dim p(6) As Object
        p(0) = strSQL
        p(1) = dbLocation
        p(2) = db
        p(3) = RemoteServerIP
        p(4) = ownerLock
        p(5) = key
        If RemoteServerIP = "" Then
            Return pbsServer.UpdateSQLObj(p)
        End If
        Dim postdata As String
        postdata = "f=updatesql&sql=" & strSQL & "&lcn=" & dbLocation & "&db=" & db & "&serverip=&ownerlock=" & ownerLock
        ReDim p(2)
        p(0) = RemoteServerIP
        p(1) = fnKey(postdata)
        Return pbsServer.GetServerDataDXObj(p)
    End Function

    ''' <summary>
    ''' Escapes the dx payload, then either calls the server directly or forwards the same arguments
    ''' by position to a remote server.
    ''' </summary>
    Function UpdatePbsDataDX(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal remoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        dx = fnWeb(dx)
        Dim p(7) As Object
        p(0) = dx
        p(1) = dxTable
        p(2) = dbLocation
        p(3) = db
        p(4) = remoteServerIP
        p(5) = ownerLock
        p(6) = key
        If remoteServerIP = "" Then Return pbsServer.UpdatePbsDataDXObj(p)
        Dim postdata As String
        ' Clears the remote address so the receiving server runs the update locally instead of
        ' forwarding it again.
        p(4) = ""
        ' Every slot becomes an "s=" field in order, so {dx, tbl, lcn, db, "", False, key} gives
        ' "f=updatepbsdatadx&s=dx&s=tbl&s=lcn&s=db&s=&s=False&s=key", followed by an empty field
        ' for the unused eighth slot.
        postdata = "f=updatepbsdatadx&s=" & String.Join("&s=", p)
        ReDim p(2)
        p(0) = remoteServerIP
        p(1) = fnKey(postdata)
        Return pbsServer.GetServerDataDXObj(p)
    End Function

    Function UpdateTransactionDX(ByVal dx As String, ByVal TrnType As String, ByVal dbLocation As String) As String
        Dim p(3) As Object
        ' Applies the same two substitutions as fnWeb inline before passing the transaction text
        ' on.
        p(0) = dx.Replace("&", "^").Replace("<", "`")
        p(1) = TrnType
        p(2) = dbLocation
        Return pbsServer.UpdateTransactionDXobj(p)
    End Function

    ''' <summary>
    ''' Passes dxArray on as given, without the fnWeb escaping used by the other update wrappers.
    ''' </summary>
    Function prsupdatereportdx(ByVal dxArray As String, ByVal tbl As String, ByVal DBLocation As String, ByVal db As String) As String
        Dim p(4) As Object
        p(0) = dxArray
        p(1) = tbl
        p(2) = DBLocation
        p(3) = db
        Return pbsServer.prsUpdateReportDXobj(p)
    End Function

    Public Function CopyRemoteFile(ByVal WebURI As String, ByVal folderName As String, ByVal extractToFolder As String) As String
        Dim p(3) As Object
        p(0) = WebURI
        p(1) = folderName
        p(2) = extractToFolder
        Return pbsServer.CopyRemoteFileObj(p)
    End Function

    ''' <summary>
    ''' Both values are escaped, but the table and field names are sent as given. An empty db
    ''' defaults to "pbs.mdb" for both the local and remote paths.
    ''' </summary>
    Function UpdateKeyValues(ByVal dbLocation As String, ByVal db As String, ByVal dxTable As String, ByVal dxSearchField As String, ByVal dxSearchValue As String, ByVal dxField As String, ByVal dxValue As String, Optional ByVal remoteServerIP As String = "") As String
        dxSearchValue = fnWeb(dxSearchValue)
        dxValue = fnWeb(dxValue)
        Dim p(7) As Object
        If db = "" Then db = "pbs.mdb"
        p(0) = dbLocation
        p(1) = db
        p(2) = dxTable
        p(3) = dxSearchField
        p(4) = dxSearchValue
        p(5) = dxField
        p(6) = dxValue
        If remoteServerIP = "" Then Return pbsServer.UpdateKeyValuesObj(p)
        Dim postdata As String
        postdata = "f=updatekeyvalues&lcn=" & dbLocation & "&db=" & db & "&dxtable=" & dxTable &
            "&dxsearchfield=" & dxSearchField & "&dxsearchvalue=" & dxSearchValue &
            "&dxfield=" & dxField & "&dxvalue=" & dxValue
        ReDim p(2)
        p(0) = remoteServerIP
        p(1) = fnKey(postdata)
        Return pbsServer.GetServerDataDXObj(p)
    End Function

    Function GetUIDArrayDX(ByVal dbLocation As String, ByVal tableName As String, ByVal maxItems As Integer, Optional ByVal filterSQL As String = "", Optional ByVal showRecordCount As Boolean = False, Optional ByVal remoteServerIP As String = "") As String
        filterSQL = fnWeb(filterSQL)
        Dim p(4) As Object
        p(0) = dbLocation
        p(1) = tableName
        p(2) = maxItems
        p(3) = filterSQL
        p(4) = showRecordCount
        If remoteServerIP = "" Then Return pbsServer.GetUIDArrayDXObj(p)
        Dim postdata As String
        ' All five slots are used, so the remote request carries exactly five positional "s="
        ' fields: location, table, max items, filter and record-count flag.
        postdata = "f=getuidarray&s=" & String.Join("&s=", p)
        ReDim p(2)
        p(0) = remoteServerIP
        p(1) = fnKey(postdata)
        Return pbsServer.GetServerDataDXObj(p)
    End Function

    ''' <summary>
    ''' Parses untyped dx into a table of String columns. Chunk 0 is the header, and its field 0 (a
    ''' count) is skipped; each later chunk is one row whose field 0 (a row number) is skipped.
    ''' Values are matched to columns by header name.
    ''' </summary>
    Function CreateDataTableFromDX(ByVal dx As String) As DataTable
        Dim dt As New DataTable("dt"), lIX, a As Integer, r, ad, fldName As String()
        Dim sDel, srDel, srowDiv As String, rpt As Integer, dr As DataRow
        sDel = "~~"
        srowDiv = "~_"
        srDel = "~|"

        r = dx.Split(New String() {srDel}, StringSplitOptions.None)
        fldName = r(0).Split(New String() {srowDiv}, StringSplitOptions.None)
        rpt = 0
        For lIX = 1 To fldName.Length - 1
            ' Blank header names get no column, and the matching field in every row is dropped.
            If fldName(lIX) > "" Then
                ' Column creation runs before the Try, so a duplicate or rejected name throws to
                ' the caller instead of producing a "!" table.
                dt.Columns.Add(fldName(lIX), Type.GetType("System.String"))
                rpt += 1
            End If
        Next

        Try
            For a = 1 To r.Length - 1
                ad = r(a).Split(New String() {srowDiv}, StringSplitOptions.None)
                dr = dt.NewRow()
                ' A row with more fields than the header raises IndexOutOfRange; it is caught, and
                ' the rows already added are returned under a "!" name.
                For lIX = 1 To ad.Length - 1
                    If fldName(lIX) > "" Then
                        dr(fldName(lIX)) = Trim(ad(lIX) & "")
                    End If
                Next
                dt.Rows.Add(dr)
            Next

            Return dt
        Catch ex As Exception
            errorMessage = ex.Message
            ' Signals failure through the table name: "!" plus at most 100 characters of the
            ' message. Callers must check the name because the table itself may be partly filled.
            dt.TableName = "!" & Mid(errorMessage, 1, 100)
            Return dt
        End Try
    End Function

    ''' <summary>
    ''' Parses typed dx, where chunk 1 holds a type code for each header field and data rows start
    ''' at chunk 2. Input with fewer than two chunks fails at ftyp and comes back as an empty "!"
    ''' table.
    ''' </summary>
    Function CreateTypedDataTableFromDX(ByVal dx As String) As DataTable
        ' Fixing en-AU here makes the IsDate and Convert.ToDateTime calls below read dates
        ' day-first; the culture stays set on the thread afterwards.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        Dim dt As New DataTable("dt"), lIX, a As Integer, r, ad, ftyp, fldName As String()
        Dim sDel, srDel, srowDiv As String, dr As DataRow
        Try
            sDel = "~~"
            srowDiv = "~_"
            srDel = "~|"

            r = dx.Split(New String() {srDel}, StringSplitOptions.None)
            fldName = r(0).Split(New String() {srowDiv}, StringSplitOptions.None)
            ftyp = r(1).Split(New String() {srowDiv}, StringSplitOptions.None)

            For lIX = 1 To fldName.Length - 1
                ' Code 1 maps to Boolean, 2 to 7 to Double, 8 to DateTime, and anything else,
                ' including blank or non-numeric codes, to String.
                If Val(ftyp(lIX)) = 1 Then
                    dt.Columns.Add(fldName(lIX), Type.GetType("System.Boolean"))
                ElseIf (Val(ftyp(lIX)) = 2) Or (Val(ftyp(lIX)) = 3) Or (Val(ftyp(lIX)) = 4) Or (Val(ftyp(lIX)) = 5) Or (Val(ftyp(lIX)) = 6) Or (Val(ftyp(lIX)) = 7) Then
                    dt.Columns.Add(fldName(lIX), Type.GetType("System.Double"))
                ElseIf Val(ftyp(lIX)) = 8 Then
                    dt.Columns.Add(fldName(lIX), Type.GetType("System.DateTime"))
                Else
                    dt.Columns.Add(fldName(lIX), Type.GetType("System.String"))
                End If
            Next

            For a = 2 To r.Length - 1
                ad = r(a).Split(New String() {srowDiv}, StringSplitOptions.None)
                dr = dt.NewRow()
                ' Values are stored by position (field n goes to column n-1), not by name, so
                ' every header field must have produced a column.
                For lIX = 1 To ad.Length - 1
                    If Val(ftyp(lIX)) = 1 Then
                        dr(lIX - 1) = fnTrue(ad(lIX)) 'Boolean
                    ElseIf (Val(ftyp(lIX)) = 2) Or (Val(ftyp(lIX)) = 3) Or (Val(ftyp(lIX)) = 4) Or (Val(ftyp(lIX)) = 5) Or (Val(ftyp(lIX)) = 6) Or (Val(ftyp(lIX)) = 7) Then
                        ' A blank numeric field leaves the cell DBNull rather than zero.
                        If Trim(ad(lIX)) = "" Then Continue For
                        dr(lIX - 1) = Val(ad(lIX))
                    ElseIf Val(ftyp(lIX)) = 8 Then
                        ' Unparseable dates also stay DBNull instead of raising an error.
                        If IsDate(ad(lIX)) Then dr(lIX - 1) = Convert.ToDateTime(ad(lIX))
                    Else
                        dr(lIX - 1) = Trim(ad(lIX)) 'String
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
    ''' Builds untyped dx, the reverse of CreateDataTableFromDX. A one-row table with columns A and
    ''' B holding x and 5 yields "1~_A~_B~|1~_x~_5". There is no type row, so the result suits
    ''' CreateDataTableFromDX rather than the typed parser.
    ''' </summary>
    Function CreateDXFromDataTable(ByVal dt As DataTable, Optional ByVal rowDataCount As Double = 0) As String
        Try
            Dim dArray(dt.Rows.Count), fArray(dt.Columns.Count), dx As String, i, j, r, c As Integer
            i = 0
            j = 0
            r = dt.Rows.Count
            c = dt.Columns.Count
            ' A nonzero rowDataCount replaces the real row count in header field 0, letting a
            ' caller report a total larger than the rows actually sent.
            If rowDataCount = 0 Then
                fArray(0) = Trim(Str(dt.Rows.Count))
            Else
                fArray(0) = rowDataCount
            End If
            For j = 0 To c - 1
                fArray(j + 1) = dt.Columns(j).ColumnName
            Next
            dArray(i) = Join(fArray, "~_")
            For i = 0 To r - 1
                fArray(0) = Trim(Str(i + 1))
                For j = 0 To c - 1
                    ' DBNull becomes "", and every "~" becomes "-" so data can never contain a
                    ' delimiter; values take the current culture's string format.
                    fArray(j + 1) = (dt.Rows(i)(j) & "").Replace("~", "-")
                Next
                dArray(i + 1) = Join(fArray, "~_")
            Next
            dx = Join(dArray, "~|")
            Return dx
        Catch ex As Exception
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Encodes each table exactly as CreateDXFromDataTable does (always with the real row count)
    ''' and joins the tables with "~~"; a DataSet with no tables yields "".
    ''' </summary>
    Function CreateDXFromDataSet(ByVal ds As DataSet) As String
        Try
            Dim dArray(), fArray(), dx As String, i, j, r, c As Integer, dt As DataTable, dsdx As String
            Dim t As Integer
            dsdx = ""
            For t = 0 To ds.Tables.Count - 1
                dx = ""
                dt = ds.Tables(t)
                ReDim dArray(dt.Rows.Count)
                ReDim fArray(dt.Columns.Count)
                i = 0
                j = 0
                r = dt.Rows.Count
                c = dt.Columns.Count
                fArray(0) = Trim(Str(dt.Rows.Count))
                For j = 0 To c - 1
                    fArray(j + 1) = dt.Columns(j).ColumnName
                Next
                dArray(i) = Join(fArray, "~_")
                For i = 0 To r - 1
                    fArray(0) = Trim(Str(i + 1))
                    For j = 0 To c - 1
                        fArray(j + 1) = (dt.Rows(i)(j) & "").Replace("~", "-")
                    Next
                    dArray(i + 1) = Join(fArray, "~_")
                Next
                dx = Join(dArray, "~|")
                If dsdx > "" Then dsdx += "~~"
                dsdx += dx
            Next
            Return dsdx
        Catch ex As Exception
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Splits on "~~" into tables, then parses each one like CreateDataTableFromDX, except that
    ''' blank header names still get a column and tables keep default names. An empty string yields
    ''' one table with no columns.
    ''' </summary>
    Function CreateDataSetFromDX(ByVal dx As String) As DataSet
        Dim ds As New DataSet, lIX As Integer, r As Integer, fld, fldName, fldV As String(), sTab As String
        Dim sDel, srDel, srowDiv As String, dt As DataTable, tabDx As String(), dr As DataRow, sr As Integer
        Try
            sDel = "~~"
            srowDiv = "~_"
            srDel = "~|"

            tabDx = dx.Split(New String() {sDel}, StringSplitOptions.None)
            For sr = 0 To tabDx.Length - 1
                sTab = tabDx(sr)
                dt = New DataTable
                fld = sTab.Split(New String() {srDel}, StringSplitOptions.None)
                fldName = fld(0).Split(New String() {srowDiv}, StringSplitOptions.None)
                For lIX = 1 To fldName.Length - 1
                    dt.Columns.Add(fldName(lIX), Type.GetType("System.String"))
                Next
                For r = 1 To fld.Length - 1
                    fldV = fld(r).Split(New String() {srowDiv}, StringSplitOptions.None)
                    dr = dt.NewRow()
                    For lIX = 1 To fldV.Length - 1
                        dr(fldName(lIX)) = Trim(fldV(lIX) & "") 'String
                    Next
                    dt.Rows.Add(dr)
                Next
                ds.Tables.Add(dt)
            Next
            Return ds
        Catch ex As Exception
            errorMessage = ex.Message
            ' Failure is flagged on the DataSet name, and the tables parsed before the error
            ' remain in the set.
            ds.DataSetName = "!" & Mid(errorMessage, 1, 100)
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Removes "$" and "," before Val, so "$1,234.50" gives 1234.5; Nothing or "" gives 0, and Val
    ''' reads only the leading number, so "12abc" gives 12 and text gives 0.
    ''' </summary>
    Function fnVal(ByVal v As String) As Double
        If IsDBNull(v) Then Return 0
        If v = "" Then Return 0
        v = v.Replace("$", "").Replace(",", "")
        Return Val(v)
    End Function

    ''' <summary>
    ''' Boolean values pass through unchanged. Anything else is trimmed text that is True only for a
    ''' numeric -1 or for "true", "t", "y" or "yes" in any case, so "1", Nothing and DBNull are
    ''' False.
    ''' </summary>
    Function fnTrue(ByVal value As Object) As Boolean
        If TypeOf value Is Boolean Then
            Return value
        End If
        value = Trim(value & "")
        If Val(value) = -1 Or LCase(value) = "true" Or LCase(value) = "t" Or LCase(value) = "y" Or LCase(value) = "yes" Then
            Return True
        End If
        Return False
    End Function

End Module
