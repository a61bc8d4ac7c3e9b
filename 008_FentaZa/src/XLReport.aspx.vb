' Builds a spreadsheet report from one encoded query-string value and returns it as XLSX, PDF or
' XPS, or emails it. Page_Load hands off to PrepareReport, which decodes the value with alphaX,
' splits it on '~' and copies the fields into page-level variables chosen by the report type in
' the first field. PrepareReport then runs one generate* function on a separate STA thread, waits
' for it, and reads the result from the shared xlThreadResult field. An xResult starting with '!'
' marks a failure, which is written back as text. A timing line goes to PbsPerf.Log only when that
' file already exists in the application folder.
Option Compare Text

Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers

Imports System.IO.Compression
Imports System.Web.Script.Serialization 'For JSON 
Imports System.Threading
Imports System.Net.Sockets
Imports GemBox.Spreadsheet


Partial Public Class XLReport
    Inherits System.Web.UI.Page

    ' Remote PBS server...
    Dim getReportDataFromRemoteServerForDevelopmentUseOnly As Boolean = False

    ''' <summary>
    ''' PrepareReport fills these fields from the decoded request and the generate* functions read
    ''' them on the worker thread. Apart from rsSplit, they are the only way values reach that
    ''' thread.
    ''' </summary>
    Dim SQLOnly As Boolean
    Dim RptName As String = ""
    Dim rpttype As String = ""
    Dim WhereSQL As String = ""
    ''' <summary>
    ''' The default 2 means XLSX. Only generateXLReport overwrites this field, from field 4 of the
    ''' split request.
    ''' </summary>
    Dim RptFormat As Integer = 2
    Dim DBLocation As String = ""
    Dim GrpByFld As String = ""
    Dim GrpFld2 As String = ""
    Dim summ1 As Boolean = False
    Dim summ2 As Boolean = False
    Dim summaryonly As Boolean = False
    Dim rptExtraOptions As String = ""
    Dim Outline As Boolean = False
    Dim showAverages As Boolean = False
    Dim showPercOfTotal As Boolean = False
    Dim PrintPreview As Boolean = False
    Dim isIE As Boolean = False
    Dim ServerIP As String = ""
    Dim FormName As String = ""

    Dim OrderBySQL As String = ""

    ' Email
    Dim eEmailTo As String = ""
    ''' <summary>
    ''' These and eEmailTo are set only when a general report request has more than 18 fields. That
    ''' also sets EmailReportYN, so the document is mailed instead of streamed.
    ''' </summary>
    Dim eEmailCC As String = ""
    Dim eEmailBcc As String = ""
    Dim eReplyEmail As String = ""
    Dim eDisplayName As String = ""
    Dim eOutgoingMail As String = ""
    Dim eUsername As String = ""
    Dim ePassword As String = ""
    Dim eReadReceipt As String = ""
    Dim eBody As String = ""
    Dim eRptName As String = ""
    Dim eSubject As String = ""
    Dim ePortNo As Integer = 0
    Dim eTLSAuth As Boolean = False
    Dim eTLSMode As String = ""
    Dim stmtYN As Boolean = False
    Dim EmailReportYN As Boolean = False
    Dim sqlquery As String = ""
    ''' <summary>
    ''' For MOBILEREPORT requests this holds the whole decoded request string, not a single field.
    ''' </summary>
    Dim MobileReportParams As String = ""

    ''' <summary>
    ''' Written by whichever generate* function runs on the worker thread. PrepareReport reads it
    ''' only after Join, once that thread has finished.
    ''' </summary>
    Dim xlThreadResult As Xitem

    Dim userIP As String = ""

    Public Sub New()
        ' en-AU culture on the request thread decides, for example, the month abbreviation in the
        ' dd/MMM/yyyy timestamp of the performance log.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
    End Sub

    Private Sub Page_Unload(sender As Object, e As System.EventArgs) Handles Me.Unload
        Dim s As String = ""
    End Sub

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Keeps at most 15 characters, the length of the longest dotted IPv4 address, so longer
        ' IPv6 addresses are cut.
        userIP = Mid(Context.Request.UserHostAddress, 1, 15)
        PrepareReport()
    End Sub

    Sub PrepareReport()

        Dim pResult As String = ""
        Dim xRptType = ""

        Dim r As New Xitem
        ' This local shadows the RptFormat field. Assignments below set only the local, which
        ' picks the output format, while the worker functions use the field.
        Dim RptFormat As Integer = 0
        Dim EmailFrom As String = ""

        EmailReportYN = False

        ' next checks if we have valid query string or catch the URL for direct report...

        If Request.QueryString.Count > 0 Then

            Dim QueryParams As String()
            ' Only the first query-string value is used, whatever its key. alphaX turns its digit
            ' pairs back into text, and '~' separates the fields.
            QueryParams = alphaX(Request.QueryString(0)).Split("~")
            xRptType = QueryParams.GetValue(0)

            If UCase(xRptType) = "SQL_OUTPUT" Then
                'rpttype~sqlquery~dblocation~iswin~dbtype~reportformat~ServerIP

                RptName = QueryParams.GetValue(1)
                sqlquery = QueryParams.GetValue(2)
                DBLocation = QueryParams.GetValue(3)
                isIE = xTrue(QueryParams.GetValue(4))
                RptFormat = 2
                ' Fields 5 and 6 are optional. With six fields the format comes from field 5, and
                ' with seven the server also comes from field 6. A non-numeric format gives Val 0,
                ' which is XPS.
                If QueryParams.Length >= 6 Then
                    RptFormat = Val(QueryParams(5))
                    If QueryParams.Length >= 7 Then ServerIP = QueryParams(6)
                End If

            ElseIf UCase(xRptType) = "MOBILEREPORT" Then
                ' The mobile generator gets the complete decoded string and parses it itself. Only
                ' field 8 is read here.
                MobileReportParams = alphaX(Request.QueryString(0))
                RptFormat = 2
                isIE = xTrue(QueryParams.GetValue(8))


            ElseIf UCase(xRptType) = "STRING_OUTPUT" Then
                Dim stringData As String
                stringData = alphaX(Request.QueryString(0))
                RptFormat = 2
                isIE = xTrue(QueryParams.GetValue(4))
                ServerIP = (QueryParams(6))
            Else

                ' General layout: 0 SQL-only flag, 1 name, 2 WHERE clause, 3 database location, 4
                ' format, 5 and 6 grouping fields, 7 summary flag, 9 extra options, 10 to 14
                ' flags, 15 form name, 16 server, 17 ORDER BY. Field 8 is not read and summ2 stays
                ' False.
                SQLOnly = QueryParams.GetValue(0)
                RptName = QueryParams.GetValue(1)
                WhereSQL = QueryParams.GetValue(2)
                ' Maps backtick to '<' and caret to '&' in the WHERE text, so 'qty ` 5 ^ x'
                ' becomes 'qty < 5 & x'.
                WhereSQL = WhereSQL.Replace("`", "<").Replace("^", "&")
                DBLocation = QueryParams.GetValue(3)
                RptFormat = QueryParams.GetValue(4)
                GrpByFld = QueryParams.GetValue(5)
                GrpFld2 = QueryParams.GetValue(6)

                summ1 = xTrue(QueryParams.GetValue(7))
                summ2 = False
                rptExtraOptions = QueryParams.GetValue(9)
                Outline = xTrue(QueryParams.GetValue(10))
                showAverages = xTrue(QueryParams.GetValue(11))
                showPercOfTotal = xTrue(QueryParams.GetValue(12))
                PrintPreview = xTrue(QueryParams.GetValue(13))
                isIE = xTrue(QueryParams.GetValue(14))
                FormName = QueryParams.GetValue(15)

                ServerIP = QueryParams.GetValue(16)

                OrderBySQL = QueryParams.GetValue(17)

                If summ1 = True Then
                    summaryonly = True
                End If

                ' More than 18 fields switches to email delivery. This block reads up to index 33,
                ' so such a request is expected to carry 34 fields.
                If QueryParams.Count > 18 Then
                    eEmailTo = QueryParams.GetValue(18)
                    eEmailCC = QueryParams.GetValue(19)
                    eEmailBcc = QueryParams.GetValue(20)
                    eReplyEmail = QueryParams.GetValue(21)
                    eDisplayName = QueryParams.GetValue(22)
                    eOutgoingMail = QueryParams.GetValue(23)
                    eUsername = QueryParams.GetValue(24)
                    ePassword = QueryParams.GetValue(25)
                    eReadReceipt = QueryParams.GetValue(26)
                    eBody = QueryParams.GetValue(27)
                    eRptName = QueryParams.GetValue(28)
                    eSubject = QueryParams.GetValue(29)
                    ePortNo = Val(QueryParams.GetValue(30))
                    ' Uses CBool rather than xTrue, so this field must be text CBool accepts, such
                    ' as True, False or a number.
                    eTLSAuth = CBool(QueryParams.GetValue(31))
                    EmailFrom = QueryParams.GetValue(32)
                    eTLSMode = QueryParams.GetValue(33)
                    stmtYN = False
                    EmailReportYN = True
                End If

            End If

        End If

        ' Other HTTP methods skip report generation entirely.
        If (Request.HttpMethod = "GET" Or Request.HttpMethod = "POST") Then

            Dim rs As String
            Dim rsSplit() As String
            If Request.QueryString.Count > 0 Then
                rs = Request.QueryString(0)
                ' Same decoded fields as QueryParams; this array is what the worker thread
                ' receives.
                rsSplit = alphaX(rs).Split("~") 'Report String Split
            Else
                'sample query string to test the report
                rs = "false~product performance~where (product.instkqty > 1000) ~c:\pbsvb~0~~~false~false~~false~false~false~false~false"
                ' With no query string the parsing above was skipped, so only rsSplit comes from
                ' this sample. The second assignment replaces the first, and neither is decoded
                ' with alphaX.
                rs = "false~product performance~where (product.instkqty > 1000) ~c:\pbsvb~0~~~false~false~~false~false~false~false~false~reports@sample.example~~~reports@sample.example~Sam Carter~mail.iinet.net.au~~~false~Hi - Please find document attached... {crlf}{crlf}{crlf}Regards, {crlf}{crlf}Sam Carter~Product Performance.pdf"
                rsSplit = rs.Split("~")

            End If

            Dim th As Thread

            ' Same type test as the parsing above. Any other first field, including the sample's,
            ' uses generateXLReport.
            If UCase(xRptType) = "SQL_OUTPUT" Then
                th = New Thread(AddressOf generateSQLOutputToXLS)
            ElseIf UCase(xRptType) = "MOBILEREPORT" Then
                th = New Thread(AddressOf generateMobileReportToXLS)

            ElseIf UCase(xRptType) = "STRING_OUTPUT" Then
                th = New Thread(AddressOf generateStringDataToXLS)
            Else
                th = New Thread(AddressOf generateXLReport)
            End If

            ' The worker runs in a single-threaded apartment. A new thread does not take the
            ' culture the constructor set on the request thread, so the culture is set on it too.
            th.SetApartmentState(ApartmentState.STA)
            ' next line preserves the thread culture in the new thread
            th.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            ' Run the sub on its own thread
            ' and wait for result
            ' rsSplit might or might not be generated from the current request...
            ' either way send it to Thread pool for processing...
            Dim execTimer As New Stopwatch
            execTimer.Start()

            ' rsSplit goes in as the thread's single argument. Thread discards the function's
            ' return value, so the result travels through xlThreadResult. Join blocks the request,
            ' so the stopwatch measures the whole generation.
            th.Start(rsSplit)
            th.Join()
            r = xlThreadResult

            execTimer.Stop()

            ' Logging is switched on simply by the presence of PbsPerf.Log in the application
            ' folder.
            If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log") Then
                Dim ID As String = ""
                Dim xData As String = ""
                ' The error text, and for non-email requests the raw encoded request, are logged
                ' only on failure. Successful entries leave both columns empty.
                If Mid(r.xResult, 1, 1) = "!" Then
                    ID = r.xResult
                    ' the request of an emailed report carries the mail password
                    If Not EmailReportYN Then
                        xData = Request.QueryString(0)
                    End If
                End If
                ' Seconds are elapsed milliseconds divided by 1000, so 1250 ms is logged as 1.25.
                ' Field 1 of the request follows 'xlreport:'.
                Dim PBSPerfLogEntry As String = Now().ToString("dd/MMM/yyyy HH:mm:ss") & ", " & execTimer.ElapsedMilliseconds / 1000.0 & ", " & userIP & ", " & "xlreport:" & rsSplit.GetValue(1) & ", " & ID & ", " & xData
                Call updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", PBSPerfLogEntry)
            End If

            ' Success path: the workbook in r.xEF is either streamed to the client or mailed.
            If Mid(r.xResult, 1, 1) <> "!" Then

                ' Local format 0 gives XPS and 1 gives PDF. 2 or any other value stays XLS, which
                ' is saved as XLSX.
                Dim reportFormatExt As String = "XLS"
                If RptFormat = 0 Then reportFormatExt = "XPS"
                If RptFormat = 1 Then reportFormatExt = "PDF"
                If RptFormat = 2 Then reportFormatExt = "XLS"

                ' A name like 'type|Sales' yields the type 'type' and the name 'Sales'.
                If InStr(RptName, "|", CompareMethod.Text) > 0 Then
                    xRptType = RptName.Split("|")(0)
                    RptName = RptName.Split("|")(1)
                End If

                ' Falls back to the active worksheet's name, then to the current tick count, so
                ' the download always has a file name.
                If RptName = "" Then RptName = r.xEF.Worksheets.ActiveWorksheet.Name
                If RptName = "" Then RptName = Now.Ticks

                If Not EmailReportYN Then

                    Response.ClearContent()
                    Response.ClearHeaders()

                    If UCase(reportFormatExt) = "PDF" Then
                        ' For isIE the workbook is saved straight into the Response with spaces
                        ' removed from the name. Other clients take the buffered branch below.
                        If isIE Then
                            Response.ContentType = "application/pdf"
                            If isIE Then
                                Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".pdf")
                            End If

                            r.xEF.Save(Response, Trim(RptName).Replace(" ", "") + ".pdf")
                        Else

                            ' The whole PDF is rendered into memory first so a Content-Length
                            ' header can be sent before the bytes. The response is then flushed
                            ' and closed.
                            Dim fileName As String = Nothing
                            Dim bytes As Byte() = Nothing

                            Using memory As New MemoryStream()
                                r.xEF.Save(memory, SaveOptions.PdfDefault)
                                bytes = memory.ToArray()
                                memory.Flush()
                                memory.Close()
                            End Using
                            fileName = Nothing

                            Response.ClearContent()
                            Response.ClearHeaders()

                            Response.ContentType = "application/pdf"
                            Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".pdf")
                            Response.AddHeader("Content-Length", CStr(bytes.Length))
                            Response.BinaryWrite(bytes)
                            Response.Flush()
                            Response.Close()
                        End If
                    End If
                    If UCase(reportFormatExt) = "XLS" Then
                        If isIE Then
                            Response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
                            If isIE Then
                                Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".xlsx")
                            End If
                            r.xEF.Save(Response, Trim(RptName).Replace(" ", "") + ".xlsx", SaveOptions.XlsxDefault)
                        Else

                            ' Same buffered approach as the PDF branch, here for XLSX with an
                            ' explicit Content-Length.
                            Dim fileName As String = Nothing
                            Dim bytes As Byte() = Nothing
                            Using memory As New MemoryStream()
                                r.xEF.Save(memory, SaveOptions.XlsxDefault)
                                bytes = memory.ToArray()
                                memory.Flush()
                                memory.Close()
                            End Using
                            fileName = Nothing

                            Response.ClearContent()
                            Response.ClearHeaders()

                            Response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
                            Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".xlsx")
                            Response.AddHeader("Content-Length", CStr(bytes.Length))
                            Response.BinaryWrite(bytes)
                            Response.Flush()
                            Response.Close()

                        End If

                    End If
                    ' XPS is saved straight to the Response for every client. Only isIE adds the
                    ' inline disposition header.
                    If reportFormatExt = "XPS" Then
                        Response.ContentType = "application/vnd.ms-xpsdocument"
                        If isIE Then
                            Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".xps")
                        End If
                        r.xEF.Save(Response, Trim(RptName).Replace(" ", "") + ".xps")
                    End If
                Else 'email

                    'generate the email to be sent and do the job in here before returning back the result

                    Dim bytes As Byte() = Nothing
                    ' reportFormatExt is always PDF, XLS or XPS at this point, so bytes is set
                    ' before mailing.
                    Using memory As New MemoryStream()
                        If UCase(reportFormatExt) = "PDF" Then
                            r.xEF.Save(memory, SaveOptions.PdfDefault)
                            bytes = memory.ToArray()

                        ElseIf UCase(reportFormatExt) = "XLS" Then
                            r.xEF.Save(memory, SaveOptions.XlsxDefault)
                            bytes = memory.ToArray()
                        ElseIf UCase(reportFormatExt) = "XPS" Then
                            r.xEF.Save(memory, SaveOptions.XpsDefault)
                            bytes = memory.ToArray()
                        End If
                    End Using

                    ' emailReportBytes takes a list of attachments, here a single document. Its
                    ' returned text becomes the response body sent back to the caller.
                    Dim pRS As New PeachReportService

                    Dim p_filedata As New List(Of Byte())
                    p_filedata.Add(bytes)
                    pResult = pRS.emailReportBytes(p_filedata, eEmailTo, eEmailCC, eEmailBcc, eReplyEmail, eDisplayName, eOutgoingMail, _
                                                   eUsername, ePassword, eReadReceipt, eBody, eRptName, eSubject, RptFormat, _
                                                   ePortNo, eTLSAuth, eTLSMode, False, EmailFrom, ServerIP)

                    Response.Write(pResult)

                End If
            Else
                'failed to generate report / return errors..
                pResult = r.xResult
                Response.ClearContent()
                Response.ClearHeaders()

                ' Only this exact error text shows the empty-report page. Every other error is
                ' returned as plain text.
                If pResult = "!No Data to View..." Then
                    ' Makes sure reportEmpty.aspx exists in the application folder before its
                    ' content is written out as the response.
                    crerateEmptyReportASPX()
                    Response.ContentType = "html"
                    Response.AddHeader("Access-Control-Allow-Origin", "*") ' needed for the Angular CORS call
                    Response.Clear()
                    Response.WriteFile(".\reportempty.aspx")
                    divXLS.Visible = False
                    ' Response.End stops further page processing, so the page's own markup is not
                    ' appended.
                    Response.End()

                Else
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*") ' needed for the Angular CORS call
                    Response.Clear()
                    Response.Write(pResult)
                    Response.End()
                End If
            End If
        End If

    End Sub

    Function generateXLReport(rsSplit As String()) As String

        Dim xlGenerator As New GenerateXLReport


        If getReportDataFromRemoteServerForDevelopmentUseOnly = False Then
            If ServerIP > "" Then
                If InStr(ServerIP, "@", CompareMethod.Text) > 0 Then
                    Me.ServerIP = ("@" & ServerIP.Split("@")(1) & "@" & ServerIP.Split("@")(2))
                End If
            End If
        End If

        FormName = ""
        ' Sets the format field from request field 4, e.g. '1' gives PDF. Non-numeric text gives
        ' 0.
        RptFormat = Int(Val(rsSplit(4)))

        xlThreadResult = xlGenerator.GenerateXLData(SQLOnly, RptName, WhereSQL, DBLocation, RptFormat, GrpByFld, GrpFld2, summ1, summ2, rptExtraOptions, Outline, showAverages, showPercOfTotal, PrintPreview, isIE, FormName, ServerIP, OrderBySQL)

        Return xlThreadResult.xResult
    End Function
    Function generateSQLOutputToXLS(rsSplit As String()) As String
        Dim xlGenerator As New GenerateXLReport
        If getReportDataFromRemoteServerForDevelopmentUseOnly = False Then
            If ServerIP > "" Then
                If InStr(ServerIP, "@", CompareMethod.Text) > 0 Then
                    Me.ServerIP = ("@" & ServerIP.Split("@")(1) & "@" & ServerIP.Split("@")(2))
                End If
            End If
        End If

        FormName = ""
        ' Passes the field RptFormat, which keeps its default 2 here, and a fixed database file
        ' name.
        xlThreadResult = xlGenerator.GenerateSQLOutput(RptName, sqlquery, DBLocation, isIE, RptFormat, ServerIP, "pbs.mdb", "", False)

        Return xlThreadResult.xResult
    End Function
    Function generateMobileReportToXLS(rsSplit As String()) As String
        Dim xlGenerator As New GenerateXLReport
        ' Mobile reports clear the server address before generating.
        Me.ServerIP = ""
        FormName = ""
        xlThreadResult = xlGenerator.generateMobileReport(MobileReportParams)
        Return xlThreadResult.xResult
    End Function

    Function generateStringDataToXLS(rsSplit As String()) As String

        Dim stringData As String
        Dim xlGenerator As New GenerateXLReport

        If getReportDataFromRemoteServerForDevelopmentUseOnly = False Then
            If ServerIP > "" Then
                If InStr(ServerIP, "@", CompareMethod.Text) > 0 Then
                    Me.ServerIP = ("@" & ServerIP.Split("@")(1) & "@" & ServerIP.Split("@")(2))
                End If
            End If
        End If

        FormName = ""
        ' Rejoins the decoded fields with carriage returns, so each '~'-separated field becomes
        ' one line of the string data.
        stringData = String.Join(vbCr, rsSplit) ' -> since the last elem has ~ separators.
        xlThreadResult = xlGenerator.buildStringDataIntoDS(stringData)

        Return xlThreadResult.xResult
    End Function

    ''' <summary>
    ''' Each two-digit pair becomes one character: '27' gives Val('127') = 127, minus 70 = 57, which
    ''' is Chr(57), the digit '9'. Pairs 00 to 99 cover codes 30 to 129, and the input is expected
    ''' to have an even length.
    ''' </summary>
    Function alphaX(ByVal s As String) As String
        Dim p_addon As Integer
        Dim acounter As Integer
        alphaX = ""
        For acounter = 1 To Len(s) Step 2
            p_addon = Val("1" + Mid(s, acounter, 2)) - 70
            alphaX = alphaX & Chr(p_addon)
        Next acounter
    End Function

    ''' <summary>
    ''' Case-insensitive after trimming: empty, '0', 'no' and 'false' give False. Any other text,
    ''' such as 'yes', '1' or 'maybe', gives True.
    ''' </summary>
    Function xTrue(s) As Boolean
        s = Trim(s & "")
        s = LCase(s)
        If s = "" Then
            xTrue = False
        ElseIf s = "0" Then
            xTrue = False
        ElseIf s = "no" Then
            xTrue = False
        ElseIf s = "false" Then
            xTrue = False
        Else : xTrue = True
        End If
    End Function

    ''' <summary>
    ''' Appending "" turns Nothing into an empty string before trimming. Any conversion error
    ''' returns "".
    ''' </summary>
    Public Function xTrim(s As Object) As String

        Try
            s = Trim(s & "")
            Return s
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Val reads only a leading number, so '12abc' gives 12 and 'abc' gives 0. A conversion error
    ''' returns 0.
    ''' </summary>
    Public Function xVal(s As Object) As Double

        Try
            s = Val(s & "")
            Return s
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Appends one line, retrying up to 20 times with 50 ms pauses, about one second in all, when
    ''' the file is locked. It returns True even if every try fails.
    ''' </summary>
    Private Function updatePBSPerfLog(ByVal logFile As String, ByVal dxData As String) As Boolean
        Dim nTry As Integer = 0

        For nTry = 1 To 20
            Try
                ' FileShare.Read lets readers open the log while it is written, but a concurrent
                ' writer's open fails and takes the retry path.
                Using fStream As FileStream = New FileStream(logFile, FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim sw As New StreamWriter(fStream)
                    sw.WriteLine(dxData)
                    sw.Flush()
                    sw.Close()
                    ' Exit For leaves the retry loop after this successful write. The Using block
                    ' still disposes the stream.
                    Exit For

                End Using
            Catch ex As Exception
                Thread.Sleep(50)
            End Try

        Next

        Return True

    End Function

    ''' <summary>
    ''' Writes a fixed 'No Data to View' page into the application folder. An existing file is kept
    ''' unchanged, and False is returned only if writing fails.
    ''' </summary>
    Private Function crerateEmptyReportASPX() As Boolean
        Dim reportEmptyPage As String = AppDomain.CurrentDomain.BaseDirectory & "reportEmpty.aspx"
        If IO.File.Exists(reportEmptyPage) Then
            Return True
        End If
        'create the file anyway...
        Dim aspxLines As New List(Of String)
        aspxLines.Add("<!DOCTYPE html>")
        aspxLines.Add("<html xmlns='http://www.w3.org/1999/xhtml'>")
        aspxLines.Add("<head id='hdrReportEmpty' runat='server'>")
        aspxLines.Add("<meta http-equiv='X-UA-Compatible' content='IE=edge' />")
        aspxLines.Add("<title>No Data to View</title>")
        aspxLines.Add("<link type='text/css' href='peachonlinestyle.css' rel='StyleSheet' />")
        aspxLines.Add("</head>")
        aspxLines.Add("<body style='background-color: transparent;'>")
        aspxLines.Add("<form id='fraNoData' runat='server' autocomplete='off' autocapitalize='off'")
        aspxLines.Add("autocorrect='off' spellcheck='false'>")
        aspxLines.Add("<div id='divPage' style='position: absolute; width: 799px; height: 579px; border: 1px solid silver; background-color: transparent;")
        aspxLines.Add("left: 25%; top: 14%; margin-left: -100px; margin-top: -50px;'>")
        aspxLines.Add("<div style='position: absolute; width: 774px; height: 10px; top: 48px; left: 20px; border-radius: 4px; font-size: 40pt; font-family: Arial;")
        aspxLines.Add("z-index: 1; color: #878686;'>")
        aspxLines.Add("No Data to View")
        aspxLines.Add("</div>")
        aspxLines.Add("<div style='position: absolute; background-color: #878686; width: 720px; height: 2px; top: 108px; left: 23px; z-index: 1;'>")
        aspxLines.Add("</div>")
        aspxLines.Add("<img alt='picture' src='images/ReportsMenu.png' style='position: absolute; height: 549px; width: 770px; top: 17px; left: 13px;' />")
        aspxLines.Add("</div>")
        aspxLines.Add("</form>")
        aspxLines.Add("</body>")
        aspxLines.Add("</html>")
        Dim streamer As StreamWriter
        Try

            ' FileMode.Create overwrites any partial file, and each list entry is written as one
            ' line.
            Using aStream As FileStream = New FileStream(reportEmptyPage, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                streamer = New StreamWriter(aStream)
                For nIndex As Integer = 0 To aspxLines.Count - 1
                    streamer.WriteLine(aspxLines.Item(nIndex))
                Next

                streamer.Flush()
                streamer.Close()
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function


End Class
