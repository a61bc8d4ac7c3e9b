' Serves reports as PDF or Excel responses, building each report from a report definition file
' plus data fetched through GetPBSData. Page_Load runs ShowRemotePDF on a separate thread and
' waits for it, timing the whole render. ShowRemotePDF reads encoded query-string values, decodes
' them with xS, and turns them into a filter that is appended to every data command in the report.
' On failure the worker stores an error text in rptResult, which Page_Load reads after the thread
' ends to build an optional performance log line. getBytePDF repeats the same pipeline but returns
' the PDF bytes, which EmailOrder attaches to a mail message.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Web.UI
Imports Microsoft.Reporting.WebForms       ' required Microsoft.ReportViewer.WebForms 
Imports System.Threading

Namespace DraleRex
''' <summary>
''' Each request handled by this page builds its own report objects, so the only state shared
''' between methods is the two fields below.
''' </summary>
Public Class Reports
    Inherits System.Web.UI.Page

    ' ***** POL Server
    Dim userIP As String = ""
    ''' <summary>
    ''' Written by the worker thread in ShowRemotePDF or getBytePDF and read by Page_Load only after
    ''' Join returns, so no other synchronisation is needed; a leading "!" marks a failed render.
    ''' </summary>
    Dim rptResult As String = ""
    ' *****
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '   Reports Server for POL usage. Class will deliver most reports in a pdf format
        '   Usages:
        '       call with the report name and a SQL statement passed into the report
        '       the pdf document will be presented as a response 

        Dim T As Thread


        ' Reports are produced only on postback; a plain first request gets the empty page.
        If IsPostBack Then
            ' The client address is cut to 15 characters, which is the longest a dotted IPv4
            ' address can be.
            userIP = (Mid(Context.Request.UserHostAddress, 1, 15))
            rptResult = ""
            ' The stopwatch wraps thread start and Join, so the time logged covers data fetch,
            ' rendering and writing the response.
            Dim swatchMain As New Stopwatch
            swatchMain.Start()

            T = New Thread(AddressOf Me.ShowRemotePDF)
            ' The apartment state has to be set before Start; setting it on a thread that is
            ' already running throws.
            T.SetApartmentState(ApartmentState.STA)

            T.Start()
            ' Join blocks the request until the report has been written, so the response is
            ' complete before the log code below runs.
            T.Join()
            swatchMain.Stop()
            ' Logging failures are swallowed so that they can never change a response that has
            ' already been sent.
            Try
                ' Performance logging is switched on simply by the log file existing in the
                ' application folder.
                If IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log") Then
                    Dim L As String
                    Dim Q As String = ""
                    Dim R As String = ""
                    ' Slow renders are flagged: at 1500 ms Q becomes "*" and R holds the decoded
                    ' report name and filter value.
                    If swatchMain.ElapsedMilliseconds > 1000 Then
                        Q = "*"
                        R = xS(Request.QueryString(0)) & " " & xS(Request.QueryString(1))
                    End If

                    ' An error overrides the slow marker, so Q then carries the "!" message set by
                    ' the worker.
                    If Mid(rptResult, 1, 1) = "!" Then
                        Q = rptResult
                        R = xS(Request.QueryString(0)) & " " & xS(Request.QueryString(1))

                    End If

                    ' Produces lines such as "timestamp,1500,ip,rpt:name,*,name value"; the "hh"
                    ' pattern writes a 12-hour clock.
                    L = Now.ToString("dd/MM/yyyy hh:mm:ss") & "," & swatchMain.ElapsedMilliseconds & "," & userIP & ",rpt:" & xS(Request.QueryString(0)) & "," & Q & "," & R
                    updatePBSPerfLog(System.AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", L)
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Picks a value from marker files in the application folder, checked in priority order: 256,
    ''' 128, 64, 12, and 2 when none exist.
    ''' </summary>
    Private Function accessVersion() As Integer
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "SQLServer.ini") Then
            Return 256
        End If
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "MySQL.ini") Then
            Return 128
        End If
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "AccessSQL.ini") Then
            Return 64
        End If
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "DBVersion12.ini") Then
            Return 12
        End If
        Return 2
    End Function

    ''' <summary>
    ''' Renders the requested report and writes it straight to the response, then closes it; errors
    ''' are reported to the client as text starting with "!".
    ''' </summary>
    Public Sub ShowRemotePDF()

        Dim Warnings() As Warning = Nothing
        Dim StreamIds() As String = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing
        Dim Device As String = Nothing
        Dim localReport As New Microsoft.Reporting.WebForms.LocalReport()
        Dim xlsfile As String = ""
        Dim rptName As String
        Dim abspath As String
        Dim sql As String
        Dim rptFmt As String
        Dim sheetName As String = "Customer"
        abspath = System.AppDomain.CurrentDomain.BaseDirectory

        ' Query values are read by position, not by name: 0 is the report name, 1 is an ID or a
        ' full where clause, and 2 is the value passed to GetPBSData as DBLocation.
        If Request.QueryString.Count > 1 Then
            rptName = xS(Request.QueryString(0))
            xlsfile = xS(Request.QueryString(1))
            ' A value without "where" is taken as a transaction ID; doubling quotes turns O'Neil
            ' into 'O''Neil' so it stays one SQL literal.
            If InStr(LCase(xlsfile), "where") = 0 Then
                sql = "where Pbstrans.ID='" & Replace(xlsfile, "'", "''") & "'"
            Else
                sql = xlsfile
            End If
            ' A missing third value falls through to the default location set below.
            If Request.QueryString.Count > 2 Then rptFmt = xS(Request.QueryString(2)) Else rptFmt = ""
            ' The backorders report filters on Reference instead of the transaction ID, replacing
            ' any filter built above.
            If LCase(rptName) = "backorders" Then
                sql = " where Reference = '" & Replace(xlsfile, "'", "''") & "'"
            End If
        Else
            rptName = "POLInvoice"
            sql = " where Pbstrans.ID='CO3593'"
            sql = " where Pbstrans.ID='IE2318980'"
            rptFmt = "c:\pbsvb"
        End If

        ' Both "p" and an empty value map to the same default location name.
        If rptFmt = "p" Or rptFmt = "" Then rptFmt = "c:\Pbsvb" ' default screen format name

        ' When the second value is XLS or PDF, a fixed spreadsheet is produced instead of a
        ' report, and no data is read.
        If UCase(xlsfile) = "XLS" Or UCase(xlsfile) = "PDF" Then


            GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY")
            Dim excelFile As New GemBox.Spreadsheet.ExcelFile()
            Dim sheet As GemBox.Spreadsheet.ExcelWorksheet = excelFile.Worksheets.Add("Report")
            Dim hf As GemBox.Spreadsheet.SheetHeaderFooter = sheet.HeadersFooters

            ' Fills 8 columns by 1001 rows; each cell holds col*100+row, so row 5 of column 2
            ' shows 205.
            For col As Integer = 0 To 7
                For row As Integer = 0 To 1000
                    Dim cell As GemBox.Spreadsheet.ExcelCell = sheet.Cells(row, col)

                    ' Even rows get a solid fill, giving alternating shaded bands.
                    If row Mod 2 = 0 Then

                        cell.Style.Font.Name = "Arial"
                        cell.Style.FillPattern.SetSolid(System.Drawing.Color.WhiteSmoke)

                    Else
                        cell.Style.Font.Name = "Arial"
                    End If
                    cell.Value = (col * 100) + row

                    cell.Style.Borders.SetBorders(GemBox.Spreadsheet.MultipleBorders.Outside, System.Drawing.Color.FromArgb(&HFC, &H1, &H1), GemBox.Spreadsheet.LineStyle.Thin)

                Next row
            Next col

            '1 export will display the page header as the first row
            sheet.NamedRanges.SetPrintTitles(sheet.Rows(0), 1)
            ' Prints in landscape, centred, and scaled so the full width fits on one page.
            sheet.ViewOptions.ShowGridLines = True
            sheet.PrintOptions.PrintGridlines = True
            sheet.PrintOptions.Portrait = False  ' set landscape
            sheet.PrintOptions.HorizontalCentered = True
            sheet.PrintOptions.FitWorksheetWidthToPages = 1


            ' Prepare headers and footers.

            ' First page header/footer

            hf.FirstPage.Header.LeftSection.Append(" This is first page! ")
            hf.DefaultPage.Header.CenterSection.Append(GemBox.Spreadsheet.HeaderFooterFieldType.Date)
            hf.FirstPage.Footer.CenterSection.Append("Page ").Append(GemBox.Spreadsheet.HeaderFooterFieldType.PageNumber).Append(" of ").Append(GemBox.Spreadsheet.HeaderFooterFieldType.NumberOfPages)

            ' Default header/footer
            hf.DefaultPage.Footer.CenterSection.Append("Page ").Append(GemBox.Spreadsheet.HeaderFooterFieldType.PageNumber).Append(" of ").Append(GemBox.Spreadsheet.HeaderFooterFieldType.NumberOfPages)

            ' Save document as XLSX,XLS,CSV,PDF,HTML,TXT format based on file extension supplied
            Response.ClearContent()
            Response.ClearHeaders()

            Dim asFile As Boolean = False
            If UCase(xlsfile) = "PDF" Then
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=test.pdf")
            Else
                Response.ContentType = "application/vnd.ms-excel"
            End If
            Response.BufferOutput = True

            ' The output format follows the extension of the file name given to Save, so this
            ' choice must agree with the content type set above.
            If UCase(xlsfile) = "PDF" Then
                excelFile.Save(Response, "Test.pdf")
            Else
                excelFile.Save(Response, "Test.xls")
            End If
            Response.Flush()
            Response.Close()

        Else
            ' Normal path: the report definition drives the data queries, and each query result is
            ' bound back to the report.
            Try
                Dim strLoadReportsPath As String
                strLoadReportsPath = System.AppDomain.CurrentDomain.BaseDirectory

                ' set up a dataset 
                Dim rptLocal As New Microsoft.Reporting.WebForms.LocalReport()
                ' The same .rdl file is used twice, as the report layout and as XML read below to
                ' find its data commands.
                rptLocal.ReportPath = strLoadReportsPath & "PeachReports/" & rptName & ".rdl"
                Dim rpt4Data As New XmlDocument()
                rpt4Data.Load(strLoadReportsPath & "PeachReports/" & rptName & ".rdl")
                ' Each CommandText element holds one dataset query; every one of them is run and
                ' bound.
                Dim commandList As XmlNodeList = rpt4Data.GetElementsByTagName("CommandText")

                For Each cmSQL In commandList
                    Dim sql2 As String = cmSQL.innerXML
                    Dim frompos, sp2 As Integer
                    Dim PNAME As String
                    ' The table name is taken from the text after " from ".
                    frompos = InStr(LCase(sql2), " from ")
                    ' Mid starts at the space after "from", so "SELECT * FROM pbo.PbsTrans WHERE
                    ' x" gives "pbo.pbstrans where" here, then "pbo.pbstrans" after the cut below
                    ' and "pbstrans" after prefix removal.
                    PNAME = LCase(Trim(Mid(sql2, frompos + 5, 20)))
                    sp2 = InStr(PNAME, " ")
                    If sp2 > 0 Then PNAME = Mid(PNAME, 1, sp2 - 1)
                    PNAME = PNAME.Replace("(pbo.", "")
                    PNAME = PNAME.Replace("(pbs.", "")
                    PNAME = PNAME.Replace("pbo.", "")
                    PNAME = PNAME.Replace("pbs.", "")
                    PNAME = PNAME.Replace("(", "")
                    ' Tables whose names contain "info" keep their query unchanged; all others get
                    ' the request filter appended.
                    If InStr(LCase(PNAME), "info") = 0 Then sql2 = cmSQL.innerXML & " " & sql
                    ' InnerXml keeps XML escapes, so they are undone here; &amp; is replaced last
                    ' so that "&amp;lt;" ends as "&lt;" rather than "<".
                    sql2 = sql2.Replace("&gt;", ">").Replace("&lt;", "<").Replace("&amp;", "&")
                    ' The extracted table name is also the name the data source is registered
                    ' under, so the report's dataset must be named the same way.
                    Dim ds As DataSet = GetPBSData(sql2, PNAME, rptFmt, "")

                    'fullName as it appears in xml , 
                    rptLocal.DataSources.Add(New ReportDataSource(PNAME, ds.Tables(0)))
                Next

                Select Case "PDF"
                    Case "PDF"
                        ' first export the local report to the response as a pdf document
                        Device = Nothing
                        ' Render returns the whole document as one byte array and fills the mime
                        ' type, encoding, extension, stream and warning outputs.
                        Dim bytes As Byte() = rptLocal.Render("PDF", Device, mimeType, encoding, extension,
                                         StreamIds, Warnings)

                        Response.ClearContent()
                        Response.ClearHeaders()
                        ' if we want to display it on screen ir download it as a file - POL doesnt want that

                        Response.ContentType = "application/pdf"
                        Response.AddHeader("Content-Disposition", "inline; filename=test.pdf")
                        ' A Content-Length matching the byte count lets the client know when the
                        ' whole PDF has arrived.
                        Response.AddHeader("Content-Length", bytes.Length)
                        Response.BinaryWrite(bytes)
                        Response.Flush()
                        Response.Close()
                        ' end of pdf export record
                    Case "XLS"
                        Device = "<DeviceInfo><SimplePageHeaders>True</SimplePageHeaders></DeviceInfo>"

                        Dim bytes As Byte() = rptLocal.Render("Excel", Device, mimeType, encoding, extension,
                                         StreamIds, Warnings)

                        Response.ClearContent()
                        Response.ClearHeaders()
                        ' if we want to display it on screen ir download it as a file - POL doesnt want that
                        Response.ContentType = "application/vnd.ms-excel"

                        Response.AddHeader("Content-Disposition", "inline; filename=test.xls")
                        Response.AddHeader("Content-Length", bytes.Length)
                        Response.BinaryWrite(bytes)
                        Response.Flush()
                        Response.Close()

                End Select
            Catch ex As Exception
                ' The caller name is built from the page type and this method, giving lines like
                ' "Reports : ShowRemotePDF".
                LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
                Dim errno As String
                errno = ex.Message
                ' Page_Load reads this after Join and writes the message into the performance log.
                rptResult = "!" & ex.Message
                Response.ClearContent()
                Response.ClearHeaders()
                Response.Write("!Error in Report: " & errno)
                Response.Flush()
                Response.Close()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Sends a message with the PDF from getBytePDF attached; any failure, including in the render,
    ''' is only logged.
    ''' </summary>
    Public Sub EmailOrder()

        Dim mMail As New System.Net.Mail.MailMessage("orders@company.example", "orders@company.example", "Testing", "This is a test mail")

        Dim sPOPpwd As String = "YOUR-SMTP-PASSWORD"
        Dim sMailuser As String = " mailuser@company.example"

        Try

            Dim client As New System.Net.Mail.SmtpClient()
            Dim ajsAuth As New System.Net.NetworkCredential(sMailuser, sPOPpwd)
            client.Host = " smtp.company.example"
            client.UseDefaultCredentials = False
            client.Credentials = ajsAuth
            'In the reports everything is stored as byte thats the reason for using memory stream byte

            Dim mstreamPDF As New MemoryStream(getBytePDF)
            ' The attachment is read from the stream's current position, so it is moved back to
            ' the start first.
            mstreamPDF.Seek(0, SeekOrigin.Begin)

            'Creating the PDF and attaching it
            Dim attach As New System.Net.Mail.Attachment(mstreamPDF, "Order.pdf")


            mMail.Attachments.Add(attach)
            client.Send(mMail)


        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Same report pipeline as ShowRemotePDF but returns the PDF bytes instead of writing a
    ''' response; the result is Nothing when rendering fails.
    ''' </summary>
    Public Function getBytePDF() As Byte()

        Dim Warnings() As Warning = Nothing
        Dim StreamIds() As String = Nothing
        Dim mimeType As String = Nothing
        Dim encoding As String = Nothing
        Dim extension As String = Nothing
        Dim Device As String = Nothing
        Dim localReport As New Microsoft.Reporting.WebForms.LocalReport()
        Dim xlsfile As String
        Dim rptName As String
        Dim abspath As String
        Dim sql As String
        Dim rptFmt As String
        Dim sheetName As String = "Customer"
        Dim rtnByteArray() As Byte = Nothing
        abspath = System.AppDomain.CurrentDomain.BaseDirectory

        ' Query values are read by position, as in ShowRemotePDF, but the backorders case is not
        ' handled here.
        If Request.QueryString.Count > 1 Then
            rptName = xS(Request.QueryString(0))
            xlsfile = xS(Request.QueryString(1))

            If InStr(LCase(xlsfile), "where") = 0 Then
                sql = "where Pbstrans.ID='" & Replace(xlsfile, "'", "''") & "'"
            Else
                sql = xlsfile
            End If
            If Request.QueryString.Count > 2 Then rptFmt = xS(Request.QueryString(2)) Else rptFmt = ""

        Else
            rptName = "POLInvoice"
            sql = " where Pbstrans.ID='CO3593'"
            xlsfile = "IE299777"
            rptFmt = "c:\pepliv"
            sql = ""
        End If

        ' Both "p" and an empty value map to the default location name.
        If rptFmt = "p" Or rptFmt = "" Then rptFmt = "c:\Pbsvb" ' default screen format name

        Try

            Dim strLoadReportsPath As String = System.AppDomain.CurrentDomain.BaseDirectory

            ' set up a dataset 
            Dim rptLocal As New Microsoft.Reporting.WebForms.LocalReport()
            ' The .rdl is used both as the layout and as XML to read its data commands.
            rptLocal.ReportPath = strLoadReportsPath & "PeachReports/" & rptName & ".rdl"
            Dim rpt4Data As New XmlDocument()
            rpt4Data.Load(strLoadReportsPath & "PeachReports/" & rptName & ".rdl")
            Dim commandList As XmlNodeList = rpt4Data.GetElementsByTagName("CommandText")

            ' Unlike ShowRemotePDF, a leading "(" is not stripped from the table name here, so
            ' "(tablename" stays as it is.
            For Each cmSQL In commandList
                Dim sql2 As String = cmSQL.innerXML
                Dim frompos, sp2 As Integer
                Dim PNAME As String
                frompos = InStr(LCase(sql2), " from ")
                PNAME = LCase(Trim(Mid(sql2, frompos + 5, 20)))
                sp2 = InStr(PNAME, " ")
                If sp2 > 0 Then PNAME = Mid(PNAME, 1, sp2 - 1)
                PNAME = PNAME.Replace("(pbo.", "")
                PNAME = PNAME.Replace("(pbs.", "")
                PNAME = PNAME.Replace("pbo.", "")
                PNAME = PNAME.Replace("pbs.", "")
                ' Tables with "info" in their name keep their query unchanged; the others get the
                ' filter appended.
                If InStr(LCase(PNAME), "info") = 0 Then sql2 = cmSQL.innerXML & " " & sql
                sql2 = sql2.Replace("&gt;", ">").Replace("&lt;", "<").Replace("&amp;", "&")

                Dim ds As DataSet = GetPBSData(sql2, PNAME, rptFmt, "")

                'fullName as it appears in xml , 
                rptLocal.DataSources.Add(New ReportDataSource(PNAME, ds.Tables(0)))
            Next

            Device = "<DeviceInfo><SimplePageHeaders>True</SimplePageHeaders></DeviceInfo>"

            ' Rendered with no device settings, so the Device value set above does not reach the
            ' renderer.
            Dim bytes As Byte() = rptLocal.Render("PDF", Nothing, mimeType, encoding, extension,
                             StreamIds, Warnings)
            rtnByteArray = bytes

        Catch ex As Exception

            rptResult = "!" & ex.Message
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            ' rtnByteArray is still Nothing at this point, so callers must expect Nothing on
            ' failure.
            Return rtnByteArray
        End Try

        Return rtnByteArray


    End Function

    ''' <summary>
    ''' Passes every argument unchanged to JalneRio.GetPBSData and returns the DataSet it gives
    ''' back; callers above use only its first table.
    ''' </summary>
    Friend Function GetPBSData(ByVal strSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String,
                                      Optional ByVal db As String = "", Optional ByVal maxRecords As Integer = 0, Optional ByVal TypedData As Boolean = False, Optional ByVal remoteServerIP As String = "", Optional ByVal pageField As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet
        ' accessVersion is read on each call, so the marker files are checked again for every
        ' query.
        If accessVersion() = 12 Then
            Dim poData As New QuasaNo.JalneRio
            Return poData.GetPBSData(strSQL, SrchTbl, DBLocation, db, maxRecords, TypedData, remoteServerIP, pageField, ownerLock,
                                     key)
        Else
            Dim poData As New QuasaNo.JalneRio
            Return poData.GetPBSData(strSQL, SrchTbl, DBLocation, db, maxRecords, TypedData, remoteServerIP, pageField, ownerLock,
                                     key)
        End If
    End Function

    ''' <summary>
    ''' Qualifies pbstrans and stktrans table references with the pbo schema, without regard to
    ''' case.
    ''' </summary>
    Public Function sql999(sql As String) As String
        ' Start 1 and count -1 replace every match, and CompareMethod.Text makes "FROM PbsTrans"
        ' match "from pbstrans" too.
        sql = Replace(sql, "pbs.pbstrans", "pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "from pbstrans", "from pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join pbstrans", "join pbo.pbstrans", 1, -1, CompareMethod.Text)
        ' The trailing space limits the match to the whole table name, so a longer name starting
        ' with pbstrans is left alone.
        sql = Replace(sql, "(pbstrans ", "(pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( pbstrans ", "( pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "pbs.stktrans", "pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "from stktrans", "from pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join stktrans", "join pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "(stktrans ", "(pbo.stktrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( stktrans ", "( pbo.stktrans ", 1, -1, CompareMethod.Text)
        Return sql
    End Function

    ''' <summary>
    ''' Turns each pair of digits into one character: the pair is prefixed with "1", read as a
    ''' number and reduced by 70.
    ''' </summary>
    Public Function xS(ByVal s As String) As String
        Dim i, A As Integer
        Dim R As String

        R = ""
        ' Steps two characters at a time; an empty input gives an empty result.
        For i = 1 To Len(s) Step 2
            ' For the pair "35", Val("135") is 135, minus 70 gives 65, the character code of "A".
            A = Val("1" & Mid(s, i, 2)) - 70
            R += Chr(A)
        Next
        Return R

    End Function

    ''' <summary>
    ''' Appends a key to strParam, made from a checksum of its characters followed by a time value;
    ''' input that already has "&amp;key" is returned unchanged.
    ''' </summary>
    Private Function fnPOLKey(ByVal strParam As String) As String
        '   Calculate a unique key based on name - or similar values so that it will always be the same
        '   This key will be handeled by POL on the URL of the image on their store
        '
        Dim base As Integer = Len(strParam)
        Dim strResult As String
        Dim nTotal As Double, nCtr As Integer
        For nCtr = 1 To base
            ' Each character code is weighted by the square of its position, and only the first
            ' 300 characters count; "AB" gives 65*1 + 66*4 = 329.
            If nCtr <= 300 Then nTotal += Asc(Mid(strParam, nCtr, 1)) * nCtr * nCtr
        Next
        ' Keeps the total in 90000000 to 99999999, so 329 becomes 90000329 and the checksum always
        ' has eight digits.
        nTotal = ((nTotal Mod 10000000) + 90000000)

        ' The check is case-insensitive, so "&KEY" also counts as an existing key.
        If InStr(LCase(strParam), "&key") > 0 Then
            Return strParam
        Else
            ' The file time's first digit is replaced with "O", separating the time part from the
            ' eight-digit checksum.
            strResult = Now.ToFileTime
            Mid(strResult, 1, 1) = "O"
            Return strParam & "&key=" & Trim(Str(nTotal)) & strResult
        End If

    End Function
    ''' <summary>
    ''' Waits through wait(1), then spins on the current time of day.
    ''' </summary>
    Private Sub Delay()
        Dim A As Integer
        wait(1)
        A = Now.TimeOfDay.TotalSeconds
        Do While A = Now.TimeOfDay.TotalSeconds
        Loop

    End Sub

    ''' <summary>
    ''' The loop runs seconds*10+1 times at 100 ms each, so wait(1) sleeps about 1.1 seconds.
    ''' </summary>
    Private Sub wait(ByVal seconds As Integer)

        For i As Integer = 0 To seconds * 10
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' Appends one line to the given file, retrying while another process holds it; it returns True
    ''' whether or not the write succeeded.
    ''' </summary>
    Private Function updatePBSPerfLog(ByVal logFile As String, ByVal dxData As String) As Boolean
        Dim attemptCount As Integer = 0
        While True
            ' by default if it fails this function will be called 20 times - assuming fileshare is in use
            attemptCount += 1
            ' At most 20 attempts, with 50 ms between failures, caps the retry wait at about one
            ' second.
            If attemptCount > 20 Then Exit While
            Try
                ' Append mode creates the file when needed and writes at its end; FileShare.Read
                ' lets others read it during the write.
                Using fs As New FileStream(logFile, FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim entryWrite As New StreamWriter(fs)
                    entryWrite.WriteLine(dxData)
                    entryWrite.Flush()
                    entryWrite.Close()
                    Exit While
                End Using
            Catch ex As Exception
                ' A failed open is treated as a passing lock, and the loop retries after a short
                ' pause.
                Threading.Thread.Sleep(50)
            End Try
        End While
        ' True is returned even when all 20 attempts failed, so the result cannot show whether the
        ' line was written.
        Return True

    End Function
    ''' <summary>
    ''' Appends a timestamped error line to POLError.log in the application folder, using the same
    ''' retry rules as updatePBSPerfLog.
    ''' </summary>
    Friend Function LogError(ByVal callerFunction As String, ByVal errMsg As String)

        Dim attemptCount As Integer = 0

        While True
            ' by default if it fails this function will be called 20 times - assuming fileshare is in use
            attemptCount += 1
            If attemptCount > 20 Then Exit While
            Try
                ' Append mode creates the file on first use; FileShare.Read lets others read the
                ' log while it is being written.
                Using fs As New FileStream(System.AppDomain.CurrentDomain.BaseDirectory & "POLError.log", FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim entryWrite As New StreamWriter(fs)
                    ' Lines look like "timestamp : Reports : ShowRemotePDF : message", with the
                    ' month written as a short name.
                    entryWrite.WriteLine(Now.ToString("dd/MMM/yyyy:hh:mm:ss") & " : " & callerFunction & " : " & errMsg)
                    entryWrite.Flush()
                    entryWrite.Close()
                    Exit While
                End Using
            Catch ex As Exception
                ' A failed open is treated as a temporary lock, and the loop tries again after 50
                ' ms, up to 20 attempts in all.
                Threading.Thread.Sleep(50)
                ' If FileAccess is temp unavailable then wait for a while
            End Try
        End While
        Return True
    End Function


End Class
End Namespace
