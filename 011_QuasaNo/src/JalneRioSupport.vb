' Builds delimited text replies from the file system and from an Access database opened through
' DAO. There are three jobs: listing the files in a folder that match comma-separated names,
' counting the files that match a pattern, and gathering a customer record bundle. The customer
' method checks a read lock first and may apply a pending update. It then selects one customer or
' a page of customers. The first and last codes of that page set the bounds for the follow-up
' queries, and the first code also names the files to list from the Customer folder. Fields are
' separated by "~_", rows by "~|" and sections by "~~".
Imports System.IO
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.IO.Compression
Imports GemBox.Spreadsheet
Partial Public Class JalneRio

    ''' <summary>
    ''' Returns a header row holding the match count and the column names, then one row per matching
    ''' file. With diskdata set, a final row carries the drive space. Each comma-separated item has
    ''' its slashes stripped, so it is matched only as a name inside the folder. An item without a
    ''' dot matches any extension, so "ABC" becomes "ABC.*", while "ABC.pdf" matches exactly.
    ''' </summary>
    Friend Function GetFileListDX(folderLocation As String, itemName As String, Optional showProperties As Boolean = True, Optional diskdata As Boolean = False) As String
        Dim result As String = ""
        Try
            ' A location with no slash of either kind is treated as a folder under the application
            ' base directory, so "Customer" becomes BaseDirectory & "\Customer".
            If InStr(folderLocation.Replace("/", "\"), "\") = 0 Then folderLocation = System.AppDomain.CurrentDomain.BaseDirectory & "\" & folderLocation
            Dim dir As New IO.DirectoryInfo(folderLocation.Replace("\", "/"))
            Dim files As New List(Of IO.FileInfo)
            Dim items() As String = itemName.Replace("/", "").Replace("\", "").Split(","c)
            For Each item As String In items
                Dim found() As IO.FileInfo
                If InStr(item, ".") = 0 Then
                    found = dir.GetFiles(item & ".*")
                Else
                    found = dir.GetFiles(item)
                End If
                ' Matches are appended in item order. A file matched by two items is listed twice
                ' and counted twice in the header.
                files.AddRange(found)
            Next
            If showProperties Then
                result = Trim(Str(files.Count)) & "~_FileName~_FileSize~_LastModified~_LastDate"
            Else
                result = Trim(Str(files.Count)) & "~_FileName"
            End If
            Dim count As Integer = 0
            For Each fi As IO.FileInfo In files
                Dim fname As String = fi.Name
                ' The header has already been written, so result is never empty here and every
                ' file row is preceded by "~|".
                If result > "" Then result &= "~|"
                ' Null characters in names become spaces so they cannot break the delimited text.
                fname = fname.Replace(vbNullChar, " ")
                count += 1
                If showProperties Then
                    ' The last write time appears twice: once as a sortable yyyyMMddHHmmss stamp,
                    ' and once as day, abbreviated month and year.
                    result = result & Trim(Str(count)) & "~_" & fname & "~_" & fi.Length & "~_" & Format(fi.LastWriteTime, "yyyyMMddHHmmss") & "~_" & Format(fi.LastWriteTime, "dd/MMM/yyyy")
                Else
                    result = result & Trim(Str(count)) & "~_" & fname
                End If
            Next
            If diskdata Then
                ' The drive is taken from the root of the process current directory, not from
                ' folderLocation. The space figures can therefore describe a different drive than
                ' the listed folder.
                Dim rootPath As String = IO.Path.GetPathRoot(Environment.CurrentDirectory)
                Dim drive As New IO.DriveInfo(rootPath)
                Dim freeSpace As String = (drive.AvailableFreeSpace / 1048576000.0).ToString("###,###.#") & " GB"
                Dim totalSize As String = (drive.TotalSize / 1048576000.0).ToString("###,###.#") & " GB"
                If result > "" Then result &= "~|"
                If showProperties Then
                    ' The disk row reuses count, the number of the last file row (0 when nothing
                    ' matched). Under the name "diskdata" it places free and total space in the
                    ' size and modified columns.
                    result = result & Trim(Str(count)) & "~_diskdata~_" & freeSpace & "~_" & totalSize & "~_"
                Else
                    result = result & Trim(Str(count)) & "~_" & freeSpace
                End If
            End If
            Return result
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Try
                IO.Directory.CreateDirectory(folderLocation)
                Return result
            Catch ex2 As Exception
                Return ex2.Message
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of files in the folder matching itemName, or all files when itemName is
    ''' empty. Missing folders and errors return text starting with "!". Unlike the listing, the
    ''' pattern is used as given, so "ABC" matches only a file named exactly ABC.
    ''' </summary>
    Friend Function GetFileCount(folderLocation As String, itemName As String) As String
        Try
            If InStr(folderLocation.Replace("/", "\"), "\") = 0 Then folderLocation = System.AppDomain.CurrentDomain.BaseDirectory & "\" & folderLocation
            Dim dir As New IO.DirectoryInfo(folderLocation)
            Dim pattern As String = "*"
            If itemName.Length > 0 Then pattern = itemName
            If IO.Directory.Exists(folderLocation) Then
                Dim files() As String = IO.Directory.GetFiles(folderLocation, pattern)
                Return CStr(files.Length)
            End If
            Return "!" & folderLocation & " - Doesn't Exist"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example,
    ''' O'Brien becomes O''Brien. Nothing passes through unchanged.
    ''' </summary>
    Private Shared Function EscapeSqlText(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns eight sections joined by "~~": customer rows, graph history, prices, collection
    ''' notes, file list, and the contact, vehicle and user counts. navigate selects the customer
    ''' rows. Mode 0 takes the exact code. Mode 1 takes the first bufferRecords codes in ascending
    ''' order. Mode 2 takes the page below custcode in descending order. Mode 3 takes the page above
    ''' it in ascending order. Mode 4 takes the last page in descending order.
    ''' </summary>
    Friend Function GetCustomerDataDX(customercontrolfields As String, custcode As String, navigate As Integer, bufferRecords As Integer, DBLocation As String, db As String, dxUpdate As String, dxTable As String, Optional filterSQL As String = "") As String
        Dim sw As New System.Diagnostics.Stopwatch()
        sw.Start()
        ' If the lock status starts with "!", it is returned unchanged and nothing is read.
        Dim lockStatus As String = getLockStatus(DBLocation, "READ", "")
        If Mid(lockStatus, 1, 1) = "!" Then
            Return lockStatus
        Else
            ' A non-empty dxUpdate is applied before reading, so the returned data already
            ' reflects it. Any result other than "Success" stops the call and is returned as is.
            If dxUpdate > "" Then
                Dim updateResult As String = UpdatePDX(dxUpdate, dxTable, DBLocation, db)
                If Not (updateResult = "Success") Then
                    Return updateResult
                End If
            End If
            Dim csgnWH As String = ""
            Dim result As String = ""
            Dim controlFields As String = ""
            Dim firstCode As String = ""
            Dim lastCode As String = ""
            Dim sql As String = ""
            Dim customerData As String = ""
            Dim graphData As String = ""
            Dim priceData As String = ""
            Dim collectData As String = ""
            Dim contactsData As String = ""
            Dim vehicleData As String = ""
            Dim polUsersData As String = ""
            Dim csgnYN As Boolean
            Dim pbsDate As Date
            Dim fields As String
            ' "^" and "`" in the incoming code are replaced by "&" and "<" before it is used in
            ' queries.
            custcode = custcode.Replace("^", "&").Replace("`", "<")
            ' The placeholder expands to the standard customer column list. Any other text in
            ' customercontrolfields goes into the select clause verbatim.
            If InStr(customercontrolfields, "[customercontrolfields]") > 0 Then
                controlFields = "uid, custcode,billto,name,address1,address2,address3,pcode,notes,phone,mobile,fax,contact1,contact2,priceas,internet,salesman"
                controlFields &= ",rptcode,mktcode,area,cycle,commrate,pricelvl,courier,frtrate,delad1,delad2,delad3,delpcode,budget,crdlmt,terms,cashdisc"
                controlFields &= ",days,rebate,fee,id,glcode,bank,branch,drawer,bkord,requireordernumber,nofreight,financed,active,chkcredit,gstexempt"
                controlFields &= ",current,thirtydays,sixtydays,ninetydays,total,future,openbal,lastpddate,lastpdamt,salvalmtd,pftvalmtd,salvalytd,pftvalytd,salvally,pftvally"
                controlFields &= ",avesale,pftpcmtd,fsale,pftpcytd,lsale,pftpcly,recmtd,recytd, abn, acctno, bsbno, posdktonly, posinvonly, emailstmtyn, emailinvoiceyn"
                controlFields &= ", nopromo, pricedisk, overridef8, primarysupplierpricef, priceas2, nostatement, pricelastinvoiced,specfile,customertype, enforcepricef "
                controlFields &= ", accountsemail, salesemail, caryear,dob, carmake, carmodel, pin, weburl, emailinvbillto, hidden,rewards,loyaltypoints"
                customercontrolfields = customercontrolfields.Replace("[customercontrolfields]", " " & controlFields & " ")
            End If
            Dim dbs As Microsoft.Office.Interop.Access.Dao.Database = Nothing
            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
            Try
                ' Location rules: "." means the base directory, and "./sub/dir" becomes the base
                ' directory plus sub\dir. A value with no backslash gets its dots turned into
                ' backslashes, with a leading backslash if it has no dot, so "data" becomes
                ' "\data" and "a.b" becomes "a\b". An empty location defaults to c:\pbsvb.
                If DBLocation = "." Then DBLocation = System.AppDomain.CurrentDomain.BaseDirectory
                If Left(DBLocation, 2) = "./" Then
                    DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                    DBLocation = DBLocation.Replace("/", "\")
                End If
                If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                    If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                    DBLocation = DBLocation.Replace(".", "\")
                End If
                If DBLocation = "" Then DBLocation = "c:\pbsvb"
                If Not (Right(DBLocation, 1) = "\") Then DBLocation &= "\"
                ' The database is opened non-exclusive and read-only, using the dbPwd password.
                dbs = DBEngine.OpenDatabase(DBLocation & db, False, True, ";pwd=" & dbPwd)
                Dim infoRs As Microsoft.Office.Interop.Access.Dao.Recordset = dbs.OpenRecordset("Info")
                ' The Info date bounds the graph history below. For year Y, only rows from years
                ' Y-2 onward are read.
                pbsDate = CDate(infoRs.Fields("PbsDate").Value)
                csgnYN = CBool(infoRs.Fields("CsgnYN").Value)
                csgnWH = Trim(infoRs.Fields("CsgnWH").Value & "")
                infoRs.Close()
                ' The prefixed filter is appended to each paged where clause; mode 0 ignores it.
                If filterSQL > "" Then filterSQL = " and " & filterSQL
                If navigate = 0 Then
                    sql = "select " & customercontrolfields & " from customer where custcode= '" & EscapeSqlText(custcode) & "'"
                End If
                If navigate = 1 Then
                    ' The "> '.'" condition skips codes that sort at or before a dot, such as
                    ' empty codes.
                    sql = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode> '.'" & filterSQL & " order by custcode ASC"
                End If
                If navigate = 2 Then
                    ' Descending order makes the first record the nearest code below custcode.
                    ' This is why the range queries later swap first and last.
                    sql = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode  < '" & EscapeSqlText(custcode) & "'" & filterSQL & " order by custcode DESC"
                End If
                If navigate = 3 Then
                    sql = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode > '" & EscapeSqlText(custcode) & "'" & filterSQL & " order by custcode ASC"
                End If
                If navigate = 4 Then
                    sql = "select top " & Str(bufferRecords) & " " & customercontrolfields & " from customer where custcode> '.'" & filterSQL & " order by custcode DESC"
                End If
                rs = dbs.OpenRecordset(sql)
                Dim specFile As String = ""
                If rs.RecordCount > 0 Then
                    rs.MoveFirst()
                    specFile = Trim(rs.Fields("Specfile").Value & "")
                End If
                ' First and last codes are read, and MoveFirst leaves the cursor at the start so
                ' the whole page is converted next.
                If rs.RecordCount > 0 Then
                    rs.MoveLast()
                    lastCode = Trim(rs.Fields("CustCode").Value & "")
                    rs.MoveFirst()
                    firstCode = Trim(rs.Fields("CustCode").Value & "")
                End If
                customerData = CreateDXFromRecordset(rs, 0, "", 0, "")
                rs.Close()
                ' When no customer matched, firstCode stays empty, every dependent section stays
                ' an empty string, and only the file list is still requested.
                If firstCode > "" Then
                    Dim firstSql As String = EscapeSqlText(firstCode)
                    Dim lastSql As String = EscapeSqlText(lastCode)
                    fields = "custcode, year, month, salesval, profitval, rcptval, balance,trans "
                    ' The bounds are compared case-insensitively. A descending page swaps them, so
                    ' first "B10" and last "A05" give CustCode >= 'A05' and <= 'B10'. The range
                    ' covers every code between the bounds, including codes that filterSQL
                    ' excluded from the page.
                    If UCase(lastCode) = UCase(firstCode) Then
                        sql = "Select " & fields & " from CustGrph where CustCode = '" & firstSql & "'"
                    ElseIf UCase(lastCode) >= UCase(firstCode) Then
                        sql = "Select " & fields & " from CustGrph where CustCode >= '" & firstSql & "' and CustCode <= '" & lastSql & "'"
                    Else
                        sql = "Select " & fields & " from CustGrph where CustCode >= '" & lastSql & "' and CustCode <= '" & firstSql & "'"
                    End If
                    sql = sql & " and Year >= " & Trim(CStr(Year(pbsDate) - 2))
                    sql &= " Order By CustCode,Year DESC,Month DESC"
                    rs = dbs.OpenRecordset(sql)
                    graphData = CreateTypedDXFromRecordset(rs, 0, "", 0, "")
                    rs.Close()

                    ' The top 20 applies to the whole code range, not to each customer.
                    fields = "top 20 uid, custcode, part, group ,subgroup, price, disc, grpprice, qtyprice, custpart, startdate, enddate,refprice, barcode, note, brand "
                    If UCase(lastCode) = UCase(firstCode) Then
                        sql = "Select " & fields & " from CustPrce where CustCode = '" & firstSql & "'"
                    ElseIf UCase(lastCode) >= UCase(firstCode) Then
                        sql = "Select " & fields & " from CustPrce where CustCode >= '" & firstSql & "' and CustCode <= '" & lastSql & "'"
                    Else
                        sql = "Select " & fields & " from CustPrce where CustCode >= '" & lastSql & "' and CustCode <= '" & firstSql & "'"
                    End If
                    ' Val(QtyPrice & '') sorts quantity breaks numerically; appending '' first
                    ' turns Null into an empty string.
                    sql &= " order by part desc, val(QtyPrice & '') ASC, [group], subgroup"
                    rs = dbs.OpenRecordset(sql)
                    priceData = CreateTypedDXFromRecordset(rs, 0, "", 0, "")
                    rs.Close()

                    fields = "uid, collcust, collnote, colldate, collaction, colldone "
                    If UCase(lastCode) = UCase(firstCode) Then
                        sql = "Select " & fields & " from collect where collcust = '" & firstSql & "'"
                    ElseIf UCase(lastCode) >= UCase(firstCode) Then
                        sql = "Select " & fields & " from collect where collcust >= '" & firstSql & "' and collcust <= '" & lastSql & "'"
                    Else
                        sql = "Select " & fields & " from collect where collcust >= '" & lastSql & "' and collcust <= '" & firstSql & "'"
                    End If
                    sql &= " Order By CollCust, CollDate Desc"
                    rs = dbs.OpenRecordset(sql)
                    collectData = CreateTypedDXFromRecordset(rs, 0, "", 0, "")
                    rs.Close()

                    ' The lower and upper bounds are fixed once and shared by the three count
                    ' queries. Equal codes give identical bounds, which is the same as an equality
                    ' test.
                    Dim lowSql As String = If(UCase(lastCode) >= UCase(firstCode), firstSql, lastSql)
                    Dim highSql As String = If(UCase(lastCode) >= UCase(firstCode), lastSql, firstSql)
                    sql = "Select count(*) as contactsCount from Contacts where CustCode >= '" & lowSql & "' and CustCode <= '" & highSql & "'"
                    rs = dbs.OpenRecordset(sql)
                    contactsData = CreateTypedDXFromRecordset(rs, 0, "", 0, "")
                    rs.Close()

                    ' Vehicles are matched on BillTo rather than CustCode.
                    sql = "Select count(*) as vehicleCount from Vehicle where BillTo >= '" & lowSql & "' and BillTo <= '" & highSql & "'"
                    rs = dbs.OpenRecordset(sql)
                    vehicleData = CreateTypedDXFromRecordset(rs, 0, "", 0, "")
                    rs.Close()

                    sql = "Select count(*) as polUsersCount from PolUsers where CustCode >= '" & lowSql & "' and CustCode <= '" & highSql & "'"
                    rs = dbs.OpenRecordset(sql)
                    polUsersData = CreateTypedDXFromRecordset(rs, 0, "", 0, "")
                    rs.Close()
                End If
                sw.Stop()
                ' The database is closed before the file listing, which needs no database access.
                dbs.Close()
                Dim fileItems As String = firstCode
                ' Only the first customer's files are listed, even for a page of customers. For
                ' example, firstCode "C100" with specFile "terms.pdf" lists C100.* and terms.pdf.
                If specFile > "" Then fileItems = firstCode & "," & specFile
                Dim fileList As String = GetFileListDX(System.AppDomain.CurrentDomain.BaseDirectory & "\Customer", fileItems, True, False)
                ' The sections always appear in this order, with empty sections still separated by
                ' "~~".
                result = customerData & "~~" & graphData & "~~" & priceData & "~~" & collectData & "~~" & fileList & "~~" & contactsData & "~~" & vehicleData & "~~" & polUsersData
                Return result
            Catch ex As Exception
                ' The error is logged, any open recordset and database are closed, and the message
                ' is returned prefixed with "!".
                PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
                closeRS(rs)
                closeDB(dbs)
                Return "!" & ex.Message
            End Try
        End If
    End Function
End Class
