' Builds report data sets and streams finished reports into the HTTP response. The collection
' functions split a "~"-delimited parameter string. They read the company info row and the open
' collection notes either from a local database through NetObj.GetPBSData or from a remote server
' through NetObj.GetServerData, and return tables named "info" and "customer".
' prs_openCollectionsReport binds those tables to an RDL report and writes a PDF, while
' prs_openCalendarReport takes a stored calendar request from getCalendarReportDS and writes an
' xlsx workbook. Errors are passed back as a DataSetName or return string starting with "!", which
' each caller checks before using the result.
Option Compare Text
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml


Imports FentaZa.PeachReportService

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Expects params as "start~end~reporttxt~lcn~server". An empty server field reads the local
    ''' database at lcn instead of calling a remote server.
    ''' </summary>
    Public Function getCollectDiaryDS(ByVal params As String) As DataSet
        Dim rds As New DataSet
        Dim wrd As String = params
        Dim xstDate As String
        Dim xendDate As String
        Dim reporttxt As String
        Dim arr As String()
        Dim rec() As Char = {"~"}
        arr = wrd.Split(rec)
        xstDate = arr(0)
        xendDate = arr(1)
        reporttxt = arr(2)
        Dim lcn As String = arr(3)
        Dim srvr As String = arr(4)
        Try
            ' Any "#" is stripped because the dates are wrapped in # literal delimiters below, so
            ' "#1/2/2020#" becomes "1/2/2020".
            xstDate = Replace(xstDate, "#", "")
            xendDate = Replace(xendDate, "#", "")
            ' Both values must parse as dates before they are placed into the SQL text.
            If Not IsDate(xstDate) OrElse Not IsDate(xendDate) Then Throw New Exception("Invalid date range...")
            Dim sqlStr As String = ""
            Dim dt As DataTable
            'first the info table
            sqlStr = "select name, pbsdate, '' as reporttxt from info"
            ' Option Compare Text makes this and the other string comparisons in this file
            ' case-insensitive.
            If srvr = "" Then
                dt = NetObj.GetPBSData(sqlStr, "info", lcn, "", 0, False, "", "", False, "").Tables(0)
            Else
                ' The remote call carries the SQL and location as query-string fields against
                ' pbs.mdb, and its first table is used just like the local result.
                Dim params1 As String = "f=getpbsdatadx&sql=" & sqlStr & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(srvr, params1).Tables(0)
            End If
            If dt.Rows.Count = 0 Then Throw New Exception("Fail getting Company info...")
            ' The query selects reporttxt as an empty literal, which gives this slot for the
            ' caller's text to reach the report header through the info row.
            dt.Rows(0).Item("reporttxt") = reporttxt
            Dim ds As New DataSet
            sqlStr = "select customer.custcode, customer.name, customer.phone, customer.fax, customer.contact1, customer.contact2, "
            sqlStr &= "collect.colldate, collect.collnote, collect.collaction "
            sqlStr &= "from customer left join collect on customer.custcode = collect.collcust "
            ' Because the where clause tests collect columns, customers with no matching collect
            ' row drop out despite the left join.
            sqlStr &= "where collect.collcust > '.' and collect.colldone = false "
            ' Both ends of the action-date range are inclusive.
            sqlStr &= "and (collect.collaction >= #" & xstDate & "# and collect.collaction <= #" & xendDate & "#) "
            sqlStr &= "order by customer.custcode, collect.collaction asc"
            If srvr = "" Then
                ds = NetObj.GetPBSData(sqlStr, "customer", lcn, "", 0, False, "", "", False, "")
            Else
                Dim params1 As String = "f=getpbsdatadx&sql=" & sqlStr & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(srvr, params1)
            End If
            If ds.Tables.Count = 0 Then Throw New Exception("Failed getting Collection notes...")
            ' Tables are copied because a DataTable that already belongs to one DataSet cannot be
            ' added to another.
            rds.Tables.Add(dt.Copy)
            rds.Tables(0).TableName = "info"
            rds.Tables.Add(ds.Tables(0).Copy)
            rds.Tables(1).TableName = "customer"

            getCollectDiaryDS = rds
            Exit Function
        Catch ex As Exception
            ' On failure the tables are left out and the message goes into DataSetName with a
            ' leading "!", which callers test.
            rds.DataSetName = "!" & ex.Message.ToString
            getCollectDiaryDS = rds
        End Try
    End Function
    ''' <summary>
    ''' Loads Reports/collreport.rdl from the application base directory, fills it from
    ''' getCollectReportDS, renders a PDF and writes it to the response, returning "Success" or "!"
    ''' plus the error.
    ''' </summary>
    Private Function prs_openCollectionsReport(ByVal params As String) As String
        Dim Res As String
        Dim Warning As Microsoft.Reporting.WebForms.Warning()
        Dim streams As String()
        Dim mimeType As String
        Dim encoding As String
        Dim extension As String
        Dim deviceInfo As String
        Dim bytes As Byte()
        Try
            Warning = Nothing
            streams = Nothing
            mimeType = Nothing
            encoding = Nothing
            extension = Nothing
            deviceInfo = Nothing
            bytes = Nothing
            Dim CurPath As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim LocalReport As New Microsoft.Reporting.WebForms.LocalReport()
            Dim xmldoc As New XmlDocument()
            Dim reportDir As String = "collreport.rdl"
            xmldoc.Load(CurPath & "Reports/" & reportDir)
            ' The loaded XML is turned back into UTF-8 bytes so that LoadReportDefinition can read
            ' it from a stream, since ReportPath is cleared.
            Dim bytesXML As Byte() = System.Text.Encoding.UTF8.GetBytes(xmldoc.OuterXml)
            Dim streamXML As New System.IO.MemoryStream(bytesXML)
            Dim DirPath As String = ""

            LocalReport.ReportPath = String.Empty
            LocalReport.DisplayName = "Collections Report"

            LocalReport.LoadReportDefinition(streamXML)
            LocalReport.Refresh()

            Dim ds As New DataSet

            ds = getCollectReportDS(params)
            ' A "!" data set name is raised so that the outer Catch returns it with a second "!"
            ' in front.
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
            For k As Integer = 0 To ds.Tables.Count - 1
                ' Each data source is registered under its table name, so "info" and "customer"
                ' must match the data set names defined in the report.
                Dim RptDs As New Microsoft.Reporting.WebForms.ReportDataSource(ds.Tables(k).TableName, ds.Tables(k))
                LocalReport.DataSources.Add(RptDs)
            Next
            deviceInfo = Nothing
            ' Rendering as "PDF" returns the whole file as bytes and fills the mime type,
            ' encoding, extension, streams and warnings as output parameters.
            bytes = LocalReport.Render("PDF", deviceInfo, mimeType, encoding, extension, streams, Warning)

            Try


                ' Clearing both content and headers first leaves only the PDF and the headers set
                ' below in the response.
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=CollectionsReport.pdf")
                Response.AddHeader("Content-Length", bytes.Length)
                Response.BinaryWrite(bytes)
            Catch ex As Exception
                Return "!" & ex.Message.ToString
            End Try
        Catch ex As Exception
            Res = "!" & ex.Message.ToString
            Return Res
        End Try
        Return "Success"
    End Function
    ''' <summary>
    ''' Expects params as "type~reporttxt~lcn~server"; the type is lowercased and chooses the extra
    ''' filter below.
    ''' </summary>
    Public Function getCollectReportDS(ByVal params As String) As DataSet
        Dim rds As New DataSet
        Dim wrd As String = params
        Dim rptType As String
        Dim reporttxt As String
        Dim arr As String()
        Dim rec() As Char = {"~"}
        arr = wrd.Split(rec)
        rptType = LCase(arr(0))
        reporttxt = arr(1)
        Dim lcn As String = arr(2)
        Dim srvr As String = arr(3)
        Try
            Dim sqlStr As String = ""
            Dim dt As DataTable
            'first the info table
            sqlStr = "select name, pbsdate, '' as reporttxt from info"
            If srvr = "" Then
                dt = NetObj.GetPBSData(sqlStr, "info", lcn, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim params1 As String = "f=getpbsdatadx&sql=" & sqlStr & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(srvr, params1).Tables(0)
            End If
            If dt.Rows.Count = 0 Then Throw New Exception("Fail getting Company info...")
            dt.Rows(0).Item("reporttxt") = reporttxt
            Dim ds As New DataSet
            Dim filt As String = ""
            ' Each check overwrites filt, so the last match wins. "60" adds sixtydays > 0, and a
            ' date string matches collaction to that exact day. Any unrecognised type adds no
            ' filter.
            If rptType = "all" Then filt = " and customer.total > 0 "
            If rptType = "60" Then filt = " and customer.sixtydays > 0 "
            If rptType = "90" Then filt = " and customer.ninetydays > 0 "
            ' The brackets are needed because this column name starts with a digit.
            If rptType = "120" Then filt = " and customer.[120days] > 0 "
            If IsDate(rptType) Then filt = " and collect.collaction =#" & rptType & "# "
            ' For "CustCode:O'Neil" the code becomes "o''neil", lowercased and with the quote
            ' doubled for the SQL literal.
            If InStr(LCase(rptType), "custcode:") > 0 Then
                filt = " and customer.custcode = '" & LCase(rptType).Replace("custcode:", "").Replace("'", "''") & "' "
            End If
            sqlStr = "select customer.custcode, customer.name, customer.phone, customer.fax, customer.contact1, customer.contact2, "
            sqlStr &= "collect.colldate, collect.collnote, collect.collaction, customer.address1, customer.address2, customer.address3, "
            sqlStr &= "customer.pcode, customer.internet, customer.salesman, customer.terms, customer.crdlmt, customer.lsale, "
            sqlStr &= "customer.lastpdamt, customer.lastpddate, customer.recytd, customer.recmtd, customer.openbal, "
            sqlStr &= "customer.[current], customer.thirtydays, customer.sixtydays, customer.ninetydays, customer.total  "
            sqlStr &= "from customer left join collect on customer.custcode = collect.collcust "
            sqlStr &= "where collect.collcust > '.' and collect.colldone = false "
            ' filt always begins with " and", so it extends the fixed where conditions; an empty
            ' filt leaves them unchanged.
            sqlStr &= " " & filt
            sqlStr &= " order by customer.custcode, collect.collaction asc"
            If srvr = "" Then
                ds = NetObj.GetPBSData(sqlStr, "customer", lcn, "", 0, False, "", "", False, "")
            Else
                Dim params1 As String = "f=getpbsdatadx&sql=" & sqlStr & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(srvr, params1)
            End If
            If ds.Tables.Count = 0 Then Throw New Exception("Failed getting Collection notes...")
            rds.Tables.Add(dt.Copy)
            rds.Tables(0).TableName = "info"
            rds.Tables.Add(ds.Tables(0).Copy)
            rds.Tables(1).TableName = "customer"

            getCollectReportDS = rds
            Exit Function
        Catch ex As Exception
            rds.DataSetName = "!" & ex.Message.ToString
            getCollectReportDS = rds
        End Try
    End Function
    ''' <summary>
    ''' Passes params straight to getCalendarReportDS, exports its EventData table with the Info
    ''' row's header fields, and writes the workbook as an xlsx download.
    ''' </summary>
    Private Function prs_openCalendarReport(ByVal params() As String) As String
        Try
            Dim rptDs As New DataSet
            rptDs = getCalendarReportDS(params)
            ' Here a "!" result is returned as it is, with no exception and no second prefix.
            If Mid(rptDs.DataSetName, 1, 1) = "!" Then
                Return rptDs.DataSetName
            End If

            Dim dtItems As New DataTable
            Dim dtInfo As New DataTable
            dtItems = rptDs.Tables("EventData")
            dtInfo = rptDs.Tables("Info")
            Dim xres As String
            Dim rptName As String = xTrim(dtInfo.Rows(0).Item("rptName"))
            Dim xname As String = xTrim(dtInfo.Rows(0).Item("name"))
            Dim pbsdate As String = xTrim(dtInfo.Rows(0).Item("pbsDate"))
            Dim rptFilter As String = xTrim(dtInfo.Rows(0).Item("rptFilter"))
            Dim isIE As Boolean = False

            Dim xitm As New Xitem
            xitm = GenXLRpt.exportDStoXLS(dtItems, rptName, xname, pbsdate, rptFilter, 2) 'dateformatcode = 1 for date and 2 for date-time
            xres = ""
            xres = xitm.xResult
            If Mid(xres, 1, 1) = "!" Then Return xres
            ' isIE is set to False above and never changed, so the xlsx branch is the one that
            ' runs.
            If isIE Then


            Else
                Dim response2 As String = Nothing
                Dim bytes As Byte() = Nothing
                ' The workbook is saved into memory, and ToArray copies the bytes out before the
                ' stream is disposed.
                Using stream As System.IO.MemoryStream = New System.IO.MemoryStream()
                    xitm.xEF.Save(stream, GemBox.Spreadsheet.SaveOptions.XlsxDefault)
                    bytes = stream.ToArray
                    stream.Flush()
                    stream.Close()
                End Using
                response2 = Nothing


                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
                Response.AddHeader("Content-Disposition", "inline; filename=Document.xlsx")
                Response.AddHeader("Content-Length", bytes.Length)
                Response.BinaryWrite(bytes)
                ' Flush sends the bytes and Close ends the response, so nothing written later
                ' reaches the client.
                Response.Flush()
                Response.Close()

            End If



        Catch ex As Exception
            Return "!" & ex.Message.ToString
        End Try
        Return "Success"
    End Function
    ''' <summary>
    ''' params holds type, user ID and lcn. An empty user ID reads the local peachrpt.mdb; otherwise
    ''' the user ID is passed to GetServerData and GetServerDataDX as the server to call.
    ''' </summary>
    Public Function getCalendarReportDS(ByVal params() As String) As DataSet
        Dim rds As New DataSet
        Dim rptType As String
        Dim arr As String()
        arr = params
        rptType = LCase(arr(0))
        Dim userID As String = arr(1)
        Dim lcn As String = arr(2)
        Try
            Dim sqlStr As String = ""
            Dim dt As DataTable
            'first the RptDetail
            sqlStr = "Select top 1 * from PeachRpt.Store "
            sqlStr &= " order by uid desc"
            If userID = "" Then
                dt = NetObj.GetPBSData(sqlStr, "RptDetail", "./reports/peachrpt.mdb", "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim params3 As String = "f=getpbsdatadx&sql=" & sqlStr & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(userID, params3).Tables(0)
            End If
            If dt.Rows.Count = 0 Then Throw New Exception("Cannot find all information to generate report...")
            ' Every row with a uid up to the one just read is deleted, so the request is used
            ' once: if the newest uid is 42, rows with uid 42 and below are removed and a repeat
            ' call fails with the message above.
            If userID = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store where uid <= " & dt.Rows(0)("uid"), "./reports", "peachrpt.mdb", "", False, "")
            Else
                Dim params4 As String = "f=updatesql&sql=Delete * from PeachRpt.Store where uid <= " & dt.Rows(0)("uid") & "&lcn=./reports&db=peachrpt.mdb"
                Dim str As String = NetObj.GetServerDataDX(userID, params4)
            End If
            Dim rptTxt As String = dt.Rows(0).Item("ReportText")
            Dim dbName As String = rptTxt
            ' ReportText holds Base64 of UTF-8 text whose fields are separated by "~~" or "~~~".
            Dim breakString As Byte() = Convert.FromBase64String(dbName)
            dbName = System.Text.Encoding.UTF8.GetString(breakString)
            Dim delim As String = Chr(149)
            ' "~~~" must be replaced before "~~": in the reverse order "a~~~b" would become a, the
            ' delimiter, then "~b" instead of a, the delimiter, then b.
            dbName = dbName.Replace("~~~", delim)
            dbName = dbName.Replace("~~", delim)
            Dim arrVars As String() = dbName.Split(delim)

            ' At least eight fields are needed: header, name, date, filter, the IE flag and three
            ' SQL statements.
            Dim rptHeader As String = arrVars(0)
            Dim rptName As String = arrVars(1)
            Dim pbsdate As String = arrVars(2)
            Dim rptFilter As String = arrVars(3)
            Dim isIE As String = arrVars(4)
            Dim eventsSQL As String = arrVars(5)
            Dim marketingSQL As String = arrVars(6)
            Dim jobsSQL As String = arrVars(7)
            Dim eventTable As New DataTable
            Dim marketingTable As New DataTable
            Dim jcTable As New DataTable
            Dim infoTable As New DataTable
            ' This single-row table carries the header fields that prs_openCalendarReport reads
            ' back by column name.
            infoTable.Columns.Add("rptName")
            infoTable.Columns.Add("name")
            infoTable.Columns.Add("pbsDate")
            infoTable.Columns.Add("rptFilter")
            infoTable.Columns.Add("isIE")
            Dim myInfo As DataRow = infoTable.NewRow
            myInfo("rptName") = rptHeader
            myInfo("name") = rptName
            myInfo("pbsDate") = pbsdate
            myInfo("rptFilter") = rptFilter
            myInfo("isIE") = isIE
            infoTable.Rows.Add(myInfo)

            ' A blank statement is skipped and leaves a table with no rows, so its merge loop
            ' below adds nothing.
            If Trim(eventsSQL) > "" Then
                If userID = "" Then
                    eventTable = NetObj.GetPBSData(eventsSQL, "tblEvents", lcn, "", 0, False, "", "", False, "").Tables(0)
                Else
                    ' The remote request sends maxrec=0 here, where the collection queries send it
                    ' empty.
                    Dim params2 As String = "f=getpbsdatadx&sql=" & eventsSQL & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=0" & "&typData=true" & "&serverIP="
                    params2 &= "&pagefield=&ownerlock=false"
                    eventTable = NetObj.GetServerData(userID, params2).Tables(0)

                End If
            End If
            If Trim(marketingSQL) > "" Then
                If userID = "" Then
                    marketingTable = NetObj.GetPBSData(marketingSQL, "tblMkt", lcn, "", 0, False, "", "", False, "").Tables(0)
                Else
                    Dim params2 As String = "f=getpbsdatadx&sql=" & marketingSQL & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=0" & "&typData=true" & "&serverIP="
                    params2 &= "&pagefield=&ownerlock=false"
                    marketingTable = NetObj.GetServerData(userID, params2).Tables(0)
                End If
            End If
            If Trim(jobsSQL) > "" Then
                If userID = "" Then
                    jcTable = NetObj.GetPBSData(jobsSQL, "tblJC", lcn, "", 0, False, "", "", False, "").Tables(0)
                Else
                    Dim params2 As String = "f=getpbsdatadx&sql=" & jobsSQL & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=0" & "&typData=true" & "&serverIP="
                    params2 &= "&pagefield=&ownerlock=false"
                    jcTable = NetObj.GetServerData(userID, params2).Tables(0)
                End If
            End If
            ' All three sources are merged into one typed table. Job cards put rego into CustCode
            ' and leave Username blank, and EventType records the source.
            Dim eventData As New DataTable
            eventData.Columns.Add("EventDate", GetType(Date))
            eventData.Columns.Add("Summary", GetType(String))
            eventData.Columns.Add("Detail", GetType(String))
            eventData.Columns.Add("CustCode", GetType(String))
            eventData.Columns.Add("Username", GetType(String))
            eventData.Columns.Add("EventType", GetType(String))
            For i As Integer = 0 To eventTable.Rows.Count - 1
                Dim myrow As DataRow = eventData.NewRow
                ' A value that cannot be converted to the Date column raises an exception, which
                ' the Catch returns as a "!" data set name.
                myrow("EventDate") = xTrim(eventTable.Rows(i).Item("taskdate"))
                myrow("Summary") = xTrim(eventTable.Rows(i).Item("tasksumm"))
                myrow("Detail") = xTrim(eventTable.Rows(i).Item("taskdetail"))
                myRow("CustCode") = ""
                myrow("Username") = xTrim(eventTable.Rows(i).Item("username"))
                myRow("EventType") = "Event"
                eventData.Rows.Add(myrow)
            Next
            For i As Integer = 0 To marketingTable.Rows.Count - 1
                Dim myrow As DataRow = eventData.NewRow
                myrow("EventDate") = xTrim(marketingTable.Rows(i).Item("taskdate"))
                myrow("Summary") = xTrim(marketingTable.Rows(i).Item("tasksumm"))
                myrow("Detail") = xTrim(marketingTable.Rows(i).Item("taskdetail"))
                myRow("CustCode") = xTrim(marketingTable.Rows(i).Item("custcode"))
                myRow("Username") = xTrim(marketingTable.Rows(i).Item("username"))
                myRow("EventType") = "Marketing"
                eventData.Rows.Add(myrow)
            Next
            For i As Integer = 0 To jcTable.Rows.Count - 1
                Dim myrow As DataRow = eventData.NewRow
                myrow("EventDate") = xTrim(jcTable.Rows(i).Item("taskdate"))
                myrow("Summary") = xTrim(jcTable.Rows(i).Item("tasksumm"))
                myrow("Detail") = xTrim(jcTable.Rows(i).Item("taskdetail"))
                myRow("CustCode") = xTrim(jcTable.Rows(i).Item("rego"))
                myRow("Username") = ""
                myRow("EventType") = "JobCard"
                eventData.Rows.Add(myrow)
            Next

            ' Callers find these tables by name, "EventData" and "Info", rather than by position.
            rds.Tables.Add(eventData.Copy)
            rds.Tables(0).TableName = "EventData"
            rds.Tables.Add(infoTable.Copy)
            rds.Tables(1).TableName = "Info"

            getCalendarReportDS = rds
            Exit Function
        Catch ex As Exception
            rds.DataSetName = "!" & ex.Message.ToString
            getCalendarReportDS = rds
        End Try
    End Function

End Class
