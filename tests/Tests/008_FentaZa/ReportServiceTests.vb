' 008: the report service's jobs over HTTP on the web host, as 009 calls them, on made-up store data.
Public Class ReportServiceTests
    ''' <summary>
    ''' Built once, when the class is first used, and shared by every test that names Store. Tests
    ''' that need other data (the leap day, branch transfers, reconciliation, customer stats) make
    ''' their own folder with NewStore. Files the tests write here, such as pay.aba, IE100.pdf, the
    ''' message log and mtdsales.rdl, all land in this one folder.
    ''' </summary>
    Private Shared ReadOnly Store As String = MakeStore()

    ' Store "Local Store" in March 2024 with trade customer T1 and its two unpaid invoices (transactions live in pbo.mdb).
    Private Shared Function MakeStore() As String
        ' The seeded values are the ones later assertions look for. T1's Total of 150 equals
        ' Current 100 plus ThirtyDays 50, matching invoices IE100 and IE101. The '1234' pin is the
        ' one the XLReport tests pass as right. P1's unit 'EA' and quantity '1' show up in the
        ' reorder PDF as "EA \(1\)". The Collect note is searched in the collections, diary and
        ' calendar output. The GLInfo values NAB, Local Store, 301500 and PAYROLL reappear in the
        ' ABA header line.
        Dim dir As String = ReportServiceHost.NewStore(
            "UPDATE Info SET Name = 'Local Store', Pbsdate = #15/Mar/2024#, PeriodNo = 3, YearNo = 2024",
            "INSERT INTO Customer (CustCode, Name, Total, [Current], ThirtyDays, SixtyDays, NinetyDays) VALUES ('T1', 'Trade One', 150, 100, 50, 0, 0)",
            "INSERT INTO UserList (username, field, [value]) VALUES ('V12Global', 'option_reportpincode', '1234')",
            "INSERT INTO Product (Part, Descr, Price1, UnitQty, UnitSale) VALUES ('P1', 'Widget', 12.5, '1', 'EA')",
            "INSERT INTO Collect (CollCust, CollDate, CollNote, CollAction, CollDone) VALUES ('T1', #01/Mar/2024#, 'Promised to pay Friday', #20/Mar/2024#, False)",
            "UPDATE GLInfo SET ABABankcode = 'NAB', ABABank = '083-001', ABABranch = '123456789', ABAUserID = '301500', ABAUserName = 'Local Store', ABADescription = 'PAYROLL', ABARemitter = 'LOCALSTORE'")
        ' IE100 (due 10/03/2024, unpaid 100) and IE101 (due 10/02/2024, unpaid 50) are the two CI
        ' rows, so the CI count is 2. IE102 has type IE and PmtMethod '1', and the mobile report
        ' test expects both IE102 and "Cash". The Stktrans line for IE100 has Supp 8, which the
        ' reorder test selects as its quantity.
        ReportServiceHost.Exec(dir & "/pbo.mdb",
            "INSERT INTO Pbstrans (ID, CustCode, Billto, DueDate, InvNo, Total, Paid, Unpaid, TrnType) VALUES ('IE100', 'T1', 'T1', #10/Mar/2024#, '100', 100, 0, 100, 'CI')",
            "INSERT INTO Pbstrans (ID, CustCode, Billto, DueDate, InvNo, Total, Paid, Unpaid, TrnType) VALUES ('IE101', 'T1', 'T1', #10/Feb/2024#, '101', 50, 0, 50, 'CI')",
            "INSERT INTO Stktrans (ID, Part, Supp, PreTaxPrice, DueDate) VALUES ('IE100', 'P1', 8, 12.5, #10/Mar/2024#)",
            "INSERT INTO Pbstrans (ID, CustCode, Billto, DueDate, InvNo, Total, PmtMethod, TrnType) VALUES ('IE102', 'T1', 'T1', #12/Mar/2024#, '102', 30, '1', 'IE')",
            "INSERT INTO Stktrans (ID, Part, Supp, PreTaxPrice, DueDate, TrnType) VALUES ('IE102', 'P1', 2, 12.5, #12/Mar/2024#, 'IE')")
        Return dir
    End Function

    ' The message the SMTP stand-in received (it keeps each as a file) that holds the text, or "".
    Private Shared Function MailWith(text As String) As String
        ' Polls up to 50 times with 100 ms between tries, about five seconds, because the sink
        ' writes the message after Post has returned. Each pass rereads every .eml file, so mail
        ' left by earlier tests is matched only if it holds the searched text. That is why callers
        ' search for a fresh GUID.
        For i As Integer = 1 To 50
            Dim found = IO.Directory.GetFiles(ReportServiceHost.MailFolder, "*.eml").Select(AddressOf IO.File.ReadAllText).FirstOrDefault(Function(m) m.Contains(text))
            If found IsNot Nothing Then Return found
            Threading.Thread.Sleep(100)
        Next
        ' An empty result makes the caller's Assert.Contains fail on a readable string rather than
        ' on Nothing.
        Return ""
    End Function

    ' The mail server on this run's port, or on bin/emailSettings.ini's 2525 for the mails that setting sends.
    Private Shared Function Smtp(Optional port As Integer = 0) As String
        ' A port of 0 means the run's own SmtpPort. Only the support-desk test passes 2525,
        ' because that mail's port comes from the settings file and not from the request.
        ReportServiceHost.Stub("SmtpSink", If(port = 0, ReportServiceHost.SmtpPort, port), ReportServiceHost.MailFolder)
        ' Format "N" gives 32 hex digits with no hyphens. Used as the subject, it makes this
        ' test's mail the only one MailWith can match in the shared mail folder.
        Return Guid.NewGuid.ToString("N")
    End Function

    ' A statement request for customer T1 with all unpaid invoices: report, then preview or not (no e-mail fields).
    Private Shared Function Statement(rdl As String, preview As Boolean) As String
        ' VB arrays take an upper bound, so this holds 26 slots (0 to 25). Slots left unset are
        ' Nothing, which String.Join writes as empty, so the joined text always has 25 tildes.
        Dim f(25) As String
        ' Slot 0 is the report name, slot 1 the customer and slot 3 the store folder. The
        ' remaining slots are fixed flags the statement function reads by position.
        f(0) = rdl : f(1) = "T1" : f(3) = Store : f(4) = "false" : f(5) = "true" : f(6) = "false" : f(7) = "false"
        ' Boolean.ToString gives "True" or "False", capitalised, unlike the lowercase literals in
        ' the other slots.
        f(20) = "false" : f(23) = "false" : f(25) = preview.ToString
        Return ReportServiceHost.Alpha(String.Join("~", f))
    End Function

    ' The report viewer page's PDF: opened, the page posts its form back on load (a browser runs the onload) and renders then.
    Private Shared Function ViewerPdf(request As String) As String
        ' One client serves both the GET of the page and the POST back, so both requests reach the
        ' same host.
        Using c As New Net.WebClient
            Dim url As String = ReportServiceHost.PageUrl("PeachReportServer.aspx?q=" & ReportServiceHost.Alpha(request))
            Dim page As String = c.DownloadString(url)
            ' Without the onload auto-submit the first response holds no PDF, so the test fails
            ' here first if the page changes.
            Assert.Contains("onload=""document.forms[0].submit()""", page)
            ' Takes the first form's action attribute and HTML-decodes it, since an & inside an
            ' attribute arrives as &amp;.
            Dim action As String = Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(page, "<form [^>]*action=""([^""]*)""").Groups(1).Value)
            ' Matches only hidden inputs whose attributes come in exactly the order type, name,
            ' id, value. Each value is HTML-decoded and then percent-escaped, giving the
            ' name=value&name=value body the postback needs.
            Dim fields As String = String.Join("&", Text.RegularExpressions.Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""").Cast(Of Text.RegularExpressions.Match).Select(Function(h) h.Groups(1).Value & "=" & Uri.EscapeDataString(Net.WebUtility.HtmlDecode(h.Groups(2).Value))))
            ' The content type must be set before UploadData, or the server does not read the body
            ' as form fields.
            c.Headers(Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            ' The action may be relative, so it is resolved against the page URL. The body is
            ' ASCII because every value is already escaped. The response is read as code page
            ' 1252, which maps every byte to one character, so PDF markers such as "%PDF" can be
            ' searched as text.
            Return Text.Encoding.GetEncoding(1252).GetString(c.UploadData(New Uri(New Uri(url), action), Text.Encoding.ASCII.GetBytes(fields)))
        End Using
    End Function

    <Fact>
    Public Sub GeneratePassword_FromText_IsTheDigitsOfItsCharacters()
        ' The same "210012" for "abcdef" is the expected answer in both GetWebData tests, which
        ' route this call through another request.
        Assert.Equal("210012", ReportServiceHost.Post("prs_generatepassword", "abcdef", "false"))
    End Sub

    <Fact>
    Public Sub UnknownFunction_GetsTheCodesOwnAnswer()
        ' An unknown name comes back as an ordinary answer text, not as an HTTP error.
        Assert.Equal("Function not found", ReportServiceHost.Post("prs_nosuchfunction", "x"))
    End Sub

    <Fact>
    Public Sub SaveAndConvertSpreadsheet_UploadsItAndListsItsRows()
        ' Builds an in-memory workbook: a header row of Part, Descr and Qty, then two data rows.
        Dim ef As New GemBox.Spreadsheet.ExcelFile
        Dim ws = ef.Worksheets.Add("Sheet1")
        ws.Cells(0, 0).Value = "Part" : ws.Cells(0, 1).Value = "Descr" : ws.Cells(0, 2).Value = "Qty"
        ws.Cells(1, 0).Value = "P1" : ws.Cells(1, 1).Value = "Widget" : ws.Cells(1, 2).Value = 4
        ws.Cells(2, 0).Value = "P2" : ws.Cells(2, 1).Value = "Gadget" : ws.Cells(2, 2).Value = 9
        Dim ms As New IO.MemoryStream
        ef.Save(ms, GemBox.Spreadsheet.SaveOptions.XlsxDefault)
        ' The payload is the file name, a semicolon, then a base64 data URL of the xlsx bytes.
        Dim dx As String = ReportServiceHost.Post("prs_saveandconvertxlsfiletodx", "stock.xlsx;data:application/octet-stream;base64," & Convert.ToBase64String(ms.ToArray))
        ' A leading "!" is how the service marks an error in these tests (see "!File:" and
        ' "!Validation Pin failed"). Passing dx as the message shows that error text when the
        ' check fails.
        Assert.False(dx.StartsWith("!"), dx)
        ' The header names come back each prefixed by "~_", the same row form the snapshot strings
        ' use ("x~_Part~_Descr").
        Assert.Contains("~_Part~_Descr~_Qty", dx)
        Assert.Contains("P1", dx) : Assert.Contains("P2", dx) : Assert.Contains("9", dx)
    End Sub

    <Fact>
    Public Sub SendEmail_MessageOnly_ArrivesAtTheMailServer()
        Dim subject As String = Smtp()
        Dim r As String = ReportServiceHost.Post("prs_sendemail", ReportServiceHost.Alpha(
            "msgonly~x~buyer@client.local~~~sales@store.local~Local Store~127.0.0.1~user~pwd~false~Your order is ready~~" & subject & "~~" & ReportServiceHost.SmtpPort & "~false~~~~"))
        Assert.Equal("Success", r)
        Dim m As String = MailWith("Subject: " & subject)
        Assert.Contains("To: buyer@client.local", m) : Assert.Contains("Your order is ready", m)
    End Sub

    <Fact>
    Public Sub EmailStatement_SendsTheCustomersStatementAsPdf()
        Dim subject As String = Smtp()
        ' Report c_stmt for T1 is sent with the attachment name Stmt_T1.pdf. Success is judged by
        ' that name appearing in the received mail's MIME headers.
        Dim r As String = ReportServiceHost.Post("prs_emailstatement", ReportServiceHost.Alpha(
            "c_stmt~T1~buyer@client.local~" & Store & "~false~true~false~false~~~sales@store.local~Local Store~127.0.0.1~u~p~false~Your statement~Stmt_T1.pdf~" & subject & "~" & ReportServiceHost.SmtpPort & "~false~~~false~~false"))
        Assert.Equal("Success", r)
        Assert.Contains("filename=Stmt_T1.pdf", MailWith("Subject: " & subject))
    End Sub

    <Fact>
    Public Sub EmailStatement_Preview_ReturnsThePdfWithTheUnpaidInvoices()
        ' With the preview flag True, the function answers with the PDF bytes and sends no mail,
        ' so PostBytes is used. The check finds T1's name and both unpaid invoice IDs.
        Dim pdf As String = Text.Encoding.GetEncoding(1252).GetString(ReportServiceHost.PostBytes("prs_emailstatement", Statement("c_stmt", True)))
        Assert.StartsWith("%PDF", pdf)
        Assert.Contains("Trade One", pdf)
        Assert.Contains("IE100", pdf) : Assert.Contains("IE101", pdf)
    End Sub

    <Fact>
    Public Sub EmailStatement_UnknownReport_GetsTheCodesOwnError()
        ' StartsWith rather than Equal, because text may follow the fixed part of the error.
        Dim r As String = ReportServiceHost.Post("prs_emailstatement", Statement("nosuchreport", False))
        Assert.StartsWith("!File: nosuchreport.rdl - doesn't exist", r)
    End Sub

    <Fact>
    Public Sub EmailStatement_PreviewOfAnUnknownReport_GetsTheCodesOwnError()
        ' The preview path reports the same missing-layout error as the send path.
        Assert.StartsWith("!File: nosuchreport.rdl - doesn't exist", ReportServiceHost.Post("prs_emailstatement", Statement("nosuchreport", True)))
    End Sub

    <Fact>
    Public Sub EmailSupportDesk_SendsTheMessageToTheHelpDesk()
        Dim subject As String = Smtp(2525)
        ' An empty answer is this function's success, unlike prs_sendemail's "Success". The
        ' subject line is fixed ("Support request"), so the GUID travels in the body and MailWith
        ' searches the whole message for it.
        Assert.Equal("", ReportServiceHost.Post("prs_emailsupportdesk", "Till 2 will not print " & subject))
        Dim m As String = MailWith(subject)
        Assert.Contains("To: helpdesk@store.local", m) : Assert.Contains("Subject: Support request", m)
    End Sub

    <Fact>
    Public Sub AddMessageToLogFile_AppendsTheLine()
        ' The arguments are joined by "^": store folder, message code, then text.
        Assert.Equal("", ReportServiceHost.Post("prs_addmessagetologfile", ReportServiceHost.Alpha(Store & "^E42^Printer offline, retry")))
        ' The comma inside the message text becomes "-" in the logged line. The code and the text
        ' are written as comma-separated fields of PBSv12Message.log in the store folder.
        Assert.Contains(",E42,Printer offline- retry", IO.File.ReadAllText(Store & "\PBSv12Message.log"))
    End Sub
    <Fact>
    Public Sub GetReportCount_CountsTheRowsOfTheReportsSql()
        ' The shared store holds one customer, T1, so the count is "1". Other tests add customers
        ' only to their own stores, which keeps this count stable.
        Assert.Equal("1", ReportServiceHost.Post("prs_getreportcountdx", ReportServiceHost.Alpha("true~Customers~select custcode from customer~" & Store & "~0~~~false~false~~false~false~false~false~false~~")))
    End Sub

    <Fact>
    Public Sub GetRDLReportCount_CountsTheRowsOfTheReportsDataSet()
        ' IE100 and IE101 are T1's CI rows. IE102 has type IE and is filtered out, so the count is
        ' 2.
        Assert.Equal("2", ReportServiceHost.Post("prs_getrdlreportcountdx", ReportServiceHost.Alpha("salesreport~ where pbstrans.custcode = 'T1' and pbstrans.trntype = 'CI'~" & Store & "~1~~~false~false~")))
    End Sub

    <Fact>
    Public Sub GenerateABAExport_WritesTheBankFileOfThePayments()
        ' Rows are split by "|" and fields by "~_", and the row after the leading item names the
        ' columns. The amounts 150.25 + 49.75 = 200.00 match the total passed as the third
        ' argument.
        Dim payments As String = "2~_SuppBSB~_SuppBranch~_SuppAmount~_SuppPayee~_ChequeNo~|1~_062-000~_12345678~_150.25~_Supplies Ltd~_CHQ1~|2~_063-111~_87654321~_49.75~_Parts Co~_"
        ' The answer is "Success~" followed by the written file's path, built from the folder and
        ' file name passed in.
        Assert.Equal("Success~" & Store & "/pay.aba", ReportServiceHost.Post("prs_generateabaexport", payments, "07/11/2024", "200.00", "false", "pay.aba", WebHost.Address, Store, Store))
        Dim lines As String() = IO.File.ReadAllLines(Store & "/pay.aba")
        ' One header record (type 0), one detail record (type 1) per payment, and one total record
        ' (type 7) make 4 lines.
        Assert.Equal(4, lines.Length)
        ' The header carries the store's GLInfo bank values and the date 07/11/2024 written as
        ' 071124 (day, month, two-digit year).
        Assert.StartsWith("0                 01NAB       Local Store               301500PAYROLL     071124", lines(0))
        ' The amount is in cents: 150.25 becomes 15025, zero-padded after the BSB, account and
        ' transaction code.
        Assert.StartsWith("1062-000012345678 500000015025Supplies Ltd", lines(1))
        ' The total record repeats 200.00 as 20000 cents, and 000002 is the count of detail
        ' records.
        Assert.StartsWith("7999-999            000000000000000200000000020000                        000002", lines(3))
    End Sub

    <Fact>
    Public Sub GetWebData_FetchesTheAddressFromThisHost()
        ' The first argument is a full URL that prs_getwebdata fetches, passing the other
        ' arguments along. Pointing it back at this host's generatepassword must give that
        ' function's own answer.
        Assert.Equal("210012", ReportServiceHost.Post("prs_getwebdata", ReportServiceHost.PageUrl("PeachReportService.aspx") & "?f=prs_generatepassword", "abcdef", "false"))
    End Sub

    <Fact>
    Public Sub GetWebData_AskedByQueryString_FetchesTheAddress()
        Using c As New Net.WebClient
            ' The same call made by GET, with the function in f and its arguments in p0, p1 and
            ' p2. p0 is escaped because it holds its own ? and =.
            Assert.Equal("210012", c.DownloadString(ReportServiceHost.PageUrl("PeachReportService.aspx") & "?f=prs_getwebdata&p0=" &
                Uri.EscapeDataString(ReportServiceHost.PageUrl("PeachReportService.aspx") & "?f=prs_generatepassword") & "&p1=abcdef&p2=false"))
        End Using
    End Sub

    <Fact>
    Public Sub XLReport_SqlOutput_ReturnsTheRowsAsAWorkbook_AndAWrongPinIsRefused()
        Using c As New Net.WebClient
            ' The pin is appended straight after "@LocalStore@". "1234" matches the
            ' option_reportpincode row seeded in UserList.
            Dim q As String = "SQL_OUTPUT~Customers~select custcode, name from customer~" & Store & "~false~2~@LocalStore@"
            Dim ef = GemBox.Spreadsheet.ExcelFile.Load(New IO.MemoryStream(c.DownloadData(ReportServiceHost.PageUrl("XLReport.aspx?q=" & ReportServiceHost.Alpha(q & "1234")))), GemBox.Spreadsheet.LoadOptions.XlsxDefault)
            Dim cells As New List(Of String)
            ' Reads column index 1 of the first 20 rows. Concatenating with "" turns an empty
            ' cell's Nothing into "".
            For r As Integer = 0 To 19
                cells.Add(CStr(ef.Worksheets.Item(0).Cells(r, 1).Value & ""))
            Next
            Assert.Contains("Trade One", cells)
            ' With any other pin the page answers with error text instead of a workbook.
            Assert.Equal("!Validation Pin failed", c.DownloadString(ReportServiceHost.PageUrl("XLReport.aspx?q=" & ReportServiceHost.Alpha(q & "9999"))))
        End Using
    End Sub
    <Fact>
    Public Sub CollectionsReportAndDiary_ListTheOpenCollectionNotesAsPdf()
        ' The PDF rows join fields with " | ", so T1's code and name appear as "T1 | Trade One"
        ' beside the seeded note.
        Dim report As String = Text.Encoding.GetEncoding(1252).GetString(ReportServiceHost.PostBytes("prs_opencollectionsreport", "all~Overdue accounts~" & Store & "~"))
        Assert.StartsWith("%PDF", report)
        Assert.Contains("T1 | Trade One", report) : Assert.Contains("Promised to pay Friday", report)
        ' The range 01/03/2024 to 31/03/2024 holds both the note's CollDate (01/03) and its
        ' CollAction (20/03).
        Dim diary As String = Text.Encoding.GetEncoding(1252).GetString(ReportServiceHost.PostBytes("prs_opencollectionsdiary", "01/03/2024~31/03/2024~Diary~" & Store & "~"))
        Assert.StartsWith("%PDF", diary)
        Assert.Contains("Promised to pay Friday", diary)
    End Sub
    <Fact>
    Public Sub CreateTransactionPdfFile_WritesTheInvoiceIntoTheFolder_AndRefusesATitleOutsideIt()
        ' The answer is the written PDF's path: the store folder given as the last field plus the
        ' transaction ID.
        Assert.Equal(Store & "/IE100.pdf", ReportServiceHost.Post("prs_createtransactionpdffile", "x~invoice~IE100~T1~" & Store & "~~" & Store))
        Dim pdf As String = Text.Encoding.GetEncoding(1252).GetString(IO.File.ReadAllBytes(Store & "/IE100.pdf"))
        ' The row shows the ID, total 100, due date in dd/MM/yyyy form, and unpaid 100.
        Assert.Contains("T1 | Trade One", pdf) : Assert.Contains("IE100 | 100 | 10/03/2024 | 100", pdf)
        ' A title holding "../" is answered with the error text, not with a path.
        Assert.Equal("!Invalid transaction title", ReportServiceHost.Post("prs_createtransactionpdffile", "x~invoice~../IE100~T1~" & Store & "~~" & Store))
    End Sub

    <Fact>
    Public Sub CustGenOrderPdf_ListsThePartsToReorder()
        ' The SQL returns the part and Supp AS qty, so P1's line gets quantity 8 from the IE100
        ' stock line.
        Dim pdf As String = Text.Encoding.GetEncoding(1252).GetString(ReportServiceHost.PostBytes("prs_custgenorderpdf",
            ReportServiceHost.Alpha("1 Month~" & Store & "~A~select part, supp as qty from stktrans where id = 'IE100'~")))
        Assert.StartsWith("%PDF", pdf)
        ' Inside a PDF literal string the parentheses are escaped with a backslash, so "(1)" is
        ' searched as "\(1\)".
        Assert.Contains("(P1  Widget    EA \(1\)  8  _________)", pdf)
    End Sub
    <Fact>
    Public Sub SendEmail_TransactionMode_MailsTheInvoicePdf()
        Dim subject As String = Smtp()
        ' Transaction mode takes the layout, transaction ID and customer, and mails that document
        ' under the name given, IE100.pdf.
        Assert.Equal("Success", ReportServiceHost.Post("prs_sendemail", ReportServiceHost.Alpha(
            "rdltrans~invoice~IE100~T1~1~" & Store & "~buyer@client.local~~~sales@store.local~Local Store~127.0.0.1~u~p~false~Your invoice~IE100.pdf~" & subject & "~false~" & ReportServiceHost.SmtpPort & "~false~~~")))
        Assert.Contains("filename=IE100.pdf", MailWith("Subject: " & subject))
    End Sub

    <Fact>
    Public Sub SendEmail_ReportMode_MailsOnePdfOfTheReportsRows()
        Dim subject As String = Smtp()
        Assert.Equal("Success", ReportServiceHost.Post("prs_sendemail", ReportServiceHost.Alpha(
            "rdlreport~salesreport~ where pbstrans.id in ('IE100', 'IE101')~" & Store & "~1~~~false~false~~buyer@client.local~~~sales@store.local~Local Store~127.0.0.1~u~p~false~Your report~Sales.pdf~" & subject & "~false~" & ReportServiceHost.SmtpPort & "~false~~~~")))
        Dim m As String = MailWith("Subject: " & subject)
        Assert.Contains("filename=Sales.pdf", m)
        ' From the filename header, skips to the blank line that ends the part's headers and cuts
        ' at the next "--" boundary. Base64 text has no "-", so the cut cannot fall inside the
        ' data.
        Dim b64 As String = m.Substring(m.IndexOf(vbCrLf & vbCrLf, m.IndexOf("filename=Sales.pdf"))).Split({"--"}, StringSplitOptions.None)(0)
        ' The CRLF line breaks of the MIME body are removed before decoding, leaving the PDF
        ' bytes.
        Dim pdf As String = Text.Encoding.GetEncoding(1252).GetString(Convert.FromBase64String(b64.Replace(vbCrLf, "")))
        Assert.StartsWith("%PDF", pdf) : Assert.Contains("(IE100 | T1", pdf) : Assert.Contains("(IE101 | T1", pdf)
    End Sub

    <Fact>
    Public Sub UploadFile_IsAttachedToTheNextEmail()
        Dim subject As String = Smtp()
        ' The upload must come first: the send that follows names floats.txt in its attachment
        ' field and expects it to be found.
        Assert.Equal("Success", ReportServiceHost.Post("prs_uploadfile", "floats.txt;data:text/plain;base64," & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("Till 1 float 200"))))
        Assert.Equal("Success", ReportServiceHost.Post("prs_sendemail", ReportServiceHost.Alpha(
            "msgonly~x~buyer@client.local~~~sales@store.local~Local Store~127.0.0.1~user~pwd~false~Floats attached~~" & subject & "~~" & ReportServiceHost.SmtpPort & "~false~~floats.txt~~")))
        Assert.Contains("filename=floats.txt", MailWith("Subject: " & subject))
    End Sub

    <Fact>
    Public Sub SendEmail_SpreadsheetMode_MailsTheReportWorkbook()
        Dim subject As String = Smtp()
        ' Spreadsheet mode with format 2 sends an xlsx, as Customers.xlsx.
        Assert.Equal("Success", ReportServiceHost.Post("prs_sendemail", ReportServiceHost.Alpha(
            "xlsreport~false~Customer List~select custcode, name from customer~" & Store & "~2~~~false~false~~false~false~false~false~false~~~~buyer@client.local~~~sales@store.local~Local Store~127.0.0.1~u~p~false~Your report~Customers.xlsx~" & subject & "~~" & ReportServiceHost.SmtpPort & "~false~~~~")))
        Assert.Contains("filename=Customers.xlsx", MailWith("Subject: " & subject))
    End Sub

    ' The Excel report page's answer to the customer list e-mailed in the format given (0 XPS, 1 PDF, 2 Excel), sorted by name.
    Private Shared Function EmailXLReport(format As Integer, file As String, subject As String) As String
        ' The page is fetched with a WebClient directly, so the host is started first.
        WebHost.EnsureStarted()
        Using c As New Net.WebClient
            ' The answer is the page's own text, and the callers expect it to start with
            ' "Success".
            Return c.DownloadString(ReportServiceHost.PageUrl("XLReport.aspx?q=" & ReportServiceHost.Alpha(
                "false~Customer List~select custcode, name from customer~" & Store & "~" & format & "~~~false~false~~false~false~false~false~false~~~order by name~buyer@client.local~~~sales@store.local~Local Store~127.0.0.1~u~p~false~Your report~" & file & "~" & subject & "~" & ReportServiceHost.SmtpPort & "~false~~")))
        End Using
    End Function

    ' Sorted by name, the page's report goes to the address given (its mail fields follow the order-by).
    <Fact>
    Public Sub ReportEmailedAsXps_GoesOutWithTheReportAttached()
        Dim subject As String = Smtp()
        ' The mail goes out through the XLReport page with format 0.
        Assert.StartsWith("Success", EmailXLReport(0, "Customers.xps", subject))
        Assert.Contains("filename=Customers.xps", MailWith("Subject: " & subject))
        ' A fresh GUID keeps the second MailWith from matching the mail the page just sent.
        subject = Smtp()
        ' The same XPS report is then sent through prs_sendemail's spreadsheet mode.
        Assert.Equal("Success", ReportServiceHost.Post("prs_sendemail", ReportServiceHost.Alpha(
            "xlsreport~false~Customer List~select custcode, name from customer~" & Store & "~0~~~false~false~~false~false~false~false~false~~~~buyer@client.local~~~sales@store.local~Local Store~127.0.0.1~u~p~false~Your report~Customers.xps~" & subject & "~~" & ReportServiceHost.SmtpPort & "~false~~~~")))
        Assert.Contains("filename=Customers.xps", MailWith("Subject: " & subject))
    End Sub
    <Fact>
    Public Sub UpdateReportDefinitions_WritesTheNamesIntoTheReportList()
        ' The names are joined by "~" and written into table MyRpt of myrpt.mdb in the store
        ' folder.
        Assert.Equal("Success", ReportServiceHost.Post("prs_updatereportdx", "Sales~Stock~Debtors", "MyRpt", Store, "myrpt.mdb"))
        ' Ordering by UID gives the rows in the order they were written. Only the first three are
        ' compared with the input order.
        Dim names = StoreData.Rows(Store & "/myrpt.mdb", "SELECT RptName FROM MyRpt ORDER BY UID")
        Assert.Equal({"Sales", "Stock", "Debtors"}, names.Take(3).Select(Function(r) CStr(r(0))).ToArray)
    End Sub

    <Fact>
    Public Sub ReportViewerPage_RendersTheSalesReportOfTheFilteredRowsAsPdf()
        ' The filter keeps IE101 alone: its due date appears as 10/02/2024 and IE100 must not
        ' appear anywhere.
        Dim pdf As String = ViewerPdf("salesreport~ where pbstrans.id = 'IE101'~" & Store & "~1~~~false~false~")
        Assert.StartsWith("%PDF", pdf)
        Assert.Contains("(IE101 | T1 | 10/02/2024", pdf) : Assert.DoesNotContain("IE100", pdf)
    End Sub

    ' A picture kept in the site's peachonline/pics folder is named in a product report and on a transaction document's lines.
    <Fact>
    Public Sub ReportViewerPage_ProductWithAPicture_NamesItsPicture()
        WebHost.EnsureStarted()
        ' If with two arguments returns the variable when it is set, and otherwise Root/run/web.
        Dim sites As String = If(Environment.GetEnvironmentVariable("PEACH_RUN"), ReportServiceHost.Root & "/run/web") & "/sites/"
        IO.Directory.CreateDirectory(sites & "peachonline/pics")
        ' The picture holds a single zero byte. The assertions check only that its path is named.
        IO.File.WriteAllBytes(sites & "peachonline/pics/P1.jpg", {0})
        ' Makes stockpics.rdl by swapping the sales layout's pbstrans query for a product query
        ' with an empty picfilename column. Replace changes nothing if the searched text is not
        ' found exactly.
        IO.File.WriteAllText(sites & "peachreport/Reports/stockpics.rdl", IO.File.ReadAllText(sites & "peachreport/Reports/salesreport.rdl").Replace(
            "<DataSet Name=""pbstrans""><Query><DataSourceName>pbs</DataSourceName><CommandText>select pbstrans.id, pbstrans.custcode, pbstrans.duedate, pbstrans.subtotal from pbstrans",
            "<DataSet Name=""product""><Query><DataSourceName>pbs</DataSourceName><CommandText>select product.part, '' as picfilename from product"))
        Assert.Contains("/peachonline/pics/P1.jpg", ViewerPdf("stockpics~~" & Store & "~1~~~false~false~"))
        ' The invoice copy keeps its stktrans query and only adds the empty picfilename column.
        IO.File.WriteAllText(sites & "peachreport/Reports/picinvoice.rdl", IO.File.ReadAllText(sites & "peachreport/Reports/invoice.rdl").Replace("pretaxprice from stktrans", "pretaxprice, '' as picfilename from stktrans"))
        ' A transaction request's fields come in the order layout, transaction ID, customer, 1,
        ' store folder.
        Assert.Contains("/peachonline/pics/P1.jpg", ViewerPdf("picinvoice~IE100~T1~1~" & Store))
    End Sub

    ' 009's print preview gets the data in its own process, from a layout the store keeps in its folder.
    <Fact>
    Public Sub ReportData_DateRangeTotalsThatCannotBeWorkedOut_AnswerTheError()
        ' This layout lives in the store's folder, not among the site's reports.
        Dim layout As String = Store & "\mtdsales.rdl"
        ' Adds calc_ columns to the sales query so the report code has to compute their values.
        IO.File.WriteAllText(layout, IO.File.ReadAllText(ReportServiceHost.Root & "/008_FentaZa/src/site/Reports/salesreport.rdl").Replace(" from pbstrans<", ", 0 as calc_gp, 0 as calc_subtotal_mtd_ty from pbstrans<"))
        ' Called in-process rather than over HTTP. A DataSetName starting with "!" is how the
        ' error comes back.
        Assert.StartsWith("!", New FentaZa.GenerateReport().qryDataset(False, layout, "", Store, 1, "", "", False, False, "", "").DataSetName)
    End Sub

    <Fact>
    Public Sub ReportData_LastYearsMonthAndYearTotals_TakeInTheLeapDay()
        ' A separate store whose date is 15/Feb/2025 with YearEndMth 2, so last year's figures
        ' reach back into 2024.
        Dim dir As String = ReportServiceHost.NewStore("UPDATE Info SET Name = 'Local Store', Pbsdate = #15/Feb/2025#, YearEndMth = 2")
        ' The one invoice falls on the leap day, 29/Feb/2024, with SubTotal 40.
        ReportServiceHost.Exec(dir & "/pbo.mdb", "INSERT INTO Pbstrans (ID, CustCode, DueDate, SubTotal) VALUES ('IE29', 'T1', #29/Feb/2024#, 40)")
        IO.File.WriteAllText(dir & "\lysales.rdl", IO.File.ReadAllText(ReportServiceHost.Root & "/008_FentaZa/src/site/Reports/salesreport.rdl").Replace(" from pbstrans<", ", 0 as calc_subtotal_mtd_ly, 0 as calc_subtotal_ytd_ly from pbstrans<"))
        Dim row As DataRow = New FentaZa.GenerateReport().qryDataset(False, dir & "\lysales.rdl", "", dir, 1, "", "", False, False, "", "").Tables("pbstrans").Rows(0)
        ' Val turns each value into a Double. Both last-year totals must equal 40, so the leap-day
        ' invoice counts toward each.
        Assert.Equal({40.0, 40.0}, {Val(row("calc_subtotal_mtd_ly")), Val(row("calc_subtotal_ytd_ly"))})
    End Sub

    <Fact>
    Public Sub XLReport_MobileReport_ListsTheMonthsInvoicesWithTheirPayment()
        Using c As New Net.WebClient
            ' Report type 1 for the range 01/03/2024 to 31/03/2024, which holds IE102 dated 12/03.
            Dim bytes As Byte() = c.DownloadData(ReportServiceHost.PageUrl("XLReport.aspx?q=" & ReportServiceHost.Alpha("MOBILEREPORT~1~01/03/2024~31/03/2024~~false~" & WebHost.Address & "~" & Store & "~false")))
            Dim ef = GemBox.Spreadsheet.ExcelFile.Load(New IO.MemoryStream(bytes), GemBox.Spreadsheet.LoadOptions.XlsxDefault)
            Dim cells As New List(Of String)
            ' Scans the first 20 rows by 10 columns, since only the cells' content is checked and
            ' not their place.
            For r As Integer = 0 To 19
                For k As Integer = 0 To 9
                    cells.Add(CStr(ef.Worksheets.Item(0).Cells(r, k).Value & ""))
                Next
            Next
            Assert.Contains("Customer Invoices Parts Sold", cells) : Assert.Contains("IE102", cells) : Assert.Contains("Cash", cells)
        End Using
    End Sub

    <Fact>
    Public Sub XLReport_BranchTransfersReport_ListsTheTransfersOfTheRange()
        ' Its own store, so the transfer row does not reach the shared store's reports.
        Dim dir As String = ReportServiceHost.NewStore("UPDATE Info SET Name = 'Local Store', Pbsdate = #15/Mar/2024#")
        ' Transfer BT200 moves 3 of P1 from A1 to B2 on 11/03/2024, inside the requested range.
        ReportServiceHost.Exec(dir & "/pbo.mdb", "INSERT INTO Stktrans (ID, Part, [Desc], Supp, FromArea, ToArea, DueDate, Status) VALUES ('BT200', 'P1', 'Widget', 3, 'A1', 'B2', #11/Mar/2024#, 'F')")
        WebHost.EnsureStarted()
        Using c As New Net.WebClient
            ' The same page with report type 5 over that range and this test's folder.
            Dim bytes As Byte() = c.DownloadData(ReportServiceHost.PageUrl("XLReport.aspx?q=" & ReportServiceHost.Alpha("MOBILEREPORT~5~01/03/2024~31/03/2024~~false~" & WebHost.Address & "~" & dir & "~false")))
            Dim ws = GemBox.Spreadsheet.ExcelFile.Load(New IO.MemoryStream(bytes), GemBox.Spreadsheet.LoadOptions.XlsxDefault).Worksheets.Item(0)
            Assert.Contains("Widget", From r In Enumerable.Range(0, 20) From k In Enumerable.Range(0, 10) Select CStr(ws.Cells(r, k).Value & ""))
        End Using
    End Sub

    <Fact>
    Public Sub XLReport_CustomerReconciliation_GivesTheVarianceOfACustomerWithoutCashSales()
        ' C1 has a Total of 150 and this store holds no transactions for it.
        Dim dir As String = ReportServiceHost.NewStore("UPDATE Info SET Name = 'Local Store', Pbsdate = #15/Mar/2024#",
            "INSERT INTO Customer (CustCode, Name, Total) VALUES ('C1', 'Cash One', 150)")
        WebHost.EnsureStarted()
        ' The formula_ columns come back null from SQL. The workbook must still hold -150, the
        ' negative of C1's total of 150.
        Dim sql As String = "select custcode as customercustcode, total as customertotal, null as formula_customeropenbal, null as formula_priorfwd, null as formula_invgenmtd," &
            " null as formula_recgenmtd, null as formula_cashsalemtd, null as formula_fwddated, null as formula_variance from customer"
        Using c As New Net.WebClient
            Dim bytes As Byte() = c.DownloadData(ReportServiceHost.PageUrl("XLReport.aspx?q=" & ReportServiceHost.Alpha("false~Customer Reconciliation~" & sql & "~" & dir & "~2~~~false~false~~false~false~false~false~false~~~")))
            Dim ws = GemBox.Spreadsheet.ExcelFile.Load(New IO.MemoryStream(bytes), GemBox.Spreadsheet.LoadOptions.XlsxDefault).Worksheets.Item(0)
            Assert.Contains("-150", From r In Enumerable.Range(0, 20) From k In Enumerable.Range(0, 10) Select CStr(ws.Cells(r, k).Value & ""))
        End Using
    End Sub

    <Fact>
    Public Sub XLReport_CustomerStatsSummary_ByTheSecondGroupFieldAlone_TotalsTheGroup()
        ' Both customers share salesman JO, with March 2024 sales of 100 and 50.
        Dim dir As String = ReportServiceHost.NewStore("UPDATE Info SET Name = 'Local Store', Pbsdate = #15/Mar/2024#",
            "INSERT INTO Customer (CustCode, Name, Salesman) VALUES ('C1', 'Cash One', 'JO')", "INSERT INTO Customer (CustCode, Name, Salesman) VALUES ('C2', 'Cash Two', 'JO')",
            "INSERT INTO CustGrph (CustCode, [Year], [Month], SalesVal) VALUES ('C1', 2024, 3, 100)", "INSERT INTO CustGrph (CustCode, [Year], [Month], SalesVal) VALUES ('C2', 2024, 3, 50)")
        WebHost.EnsureStarted()
        ' One row per salesman. The s24 column starts at 0, and the workbook must show the group's
        ' 100 + 50 = 150.
        Dim sql As String = "select first(customer.salesman) as customersalesman, 0 as s24 from customer where customer.custcode > '.' group by customer.salesman"
        Using c As New Net.WebClient
            ' customer.salesman is passed as the grouping field together with the following "true"
            ' flag.
            Dim bytes As Byte() = c.DownloadData(ReportServiceHost.PageUrl("XLReport.aspx?q=" & ReportServiceHost.Alpha("false~CustGrph Sales~" & sql & "~" & dir & "~2~~customer.salesman~true~false~~false~false~false~false~false~~~")))
            Dim ws = GemBox.Spreadsheet.ExcelFile.Load(New IO.MemoryStream(bytes), GemBox.Spreadsheet.LoadOptions.XlsxDefault).Worksheets.Item(0)
            Assert.Contains("150", From r In Enumerable.Range(0, 20) From k In Enumerable.Range(0, 10) Select CStr(ws.Cells(r, k).Value & ""))
        End Using
    End Sub

    <Fact>
    Public Sub XLReport_BulkEmailReport_AfterAWrongPin_TheRightPinStillGetsTheSnapshot()
        ' The snapshot holds a header row and one P1 row in the "~_" row form, base64-encoded.
        ReportServiceHost.Snapshot(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("x~_Part~_Descr~|x~_P1~_Widget")))
        Using c As New Net.WebClient
            Dim q As String = "STRING_OUTPUT~Bulk Email~1~" & Store & "~x~false~@LocalStore@"
            ' The wrong pin is tried first. The right pin afterwards must still find the same
            ' snapshot and return the workbook.
            Assert.Equal("!Validation Pin failed", c.DownloadString(ReportServiceHost.PageUrl("XLReport.aspx?q=" & ReportServiceHost.Alpha(q & "9999"))))
            Dim ws = GemBox.Spreadsheet.ExcelFile.Load(New IO.MemoryStream(c.DownloadData(ReportServiceHost.PageUrl("XLReport.aspx?q=" & ReportServiceHost.Alpha(q & "1234")))), GemBox.Spreadsheet.LoadOptions.XlsxDefault).Worksheets.Item(0)
            Assert.Contains("Widget", From r In Enumerable.Range(0, 20) From k In Enumerable.Range(0, 10) Select CStr(ws.Cells(r, k).Value & ""))
        End Using
    End Sub

    <Fact>
    Public Sub TillSummariesAndCashDrawer_RenderTheTillsSnapshotAsPdf()
        ' Sections are separated by "!". Each gives a name, then "|x_" and its values.
        ReportServiceHost.Snapshot("info_ReportTxt|x_Trading day?!stats_sales_gp|x_1500_300!graph_dtemth_dteyr_value|x_3_2024_1500")
        Assert.Contains("(Trading day)", Text.Encoding.GetEncoding(1252).GetString(ReportServiceHost.PostBytes("prs_printtradingsummary", "", "Sales by month", "t_trdsum.rdl")))
        ReportServiceHost.Snapshot("info_ReportTxt|x_POS day!stats_sales_pmtArray|x_120_C;Cash;100;20;120")
        Assert.Contains("Cash | 100 | 20 | 120", Text.Encoding.GetEncoding(1252).GetString(ReportServiceHost.PostBytes("prs_printpossummary", "", "possum.rdl")))
        ReportServiceHost.Snapshot("stats_docket_pmtArray|x_7_E;Eftpos;70")
        Assert.Contains("E | Eftpos | 70", Text.Encoding.GetEncoding(1252).GetString(ReportServiceHost.PostBytes("prs_printdktsummary", "", "dktsum.rdl")))
        ReportServiceHost.Snapshot("stats_till_float|x_1_200")
        Assert.Contains("(1 | 200)", Text.Encoding.GetEncoding(1252).GetString(ReportServiceHost.PostBytes("prs_opencashdrawer", "", "cashdrawer.rdl")))
        ' A second call without setting a new snapshot is answered with this error text instead of
        ' a PDF.
        Assert.Equal("!!Cannot find all information to generate report...", ReportServiceHost.Post("prs_opencashdrawer", "", "cashdrawer.rdl"))
    End Sub

    <Fact>
    Public Sub DocketSummary_PaymentListEndingInASeparator_ListsItsPayments()
        ' The same payment list as in the previous test, but ending in "@". The row must still be
        ' listed.
        ReportServiceHost.Snapshot("stats_docket_pmtArray|x_7_E;Eftpos;70@")
        Assert.Contains("E | Eftpos | 70", Text.Encoding.GetEncoding(1252).GetString(ReportServiceHost.PostBytes("prs_printdktsummary", "", "dktsum.rdl")))
    End Sub

    <Fact>
    Public Sub CalendarAndDxReports_ComeBackAsWorkbooksOfTheirRows()
        ' Loads the workbook from the bytes and returns the first 20 rows by 10 columns as text,
        ' with empty cells as "".
        Dim cells = Function(b As Byte())
                        Dim ws = GemBox.Spreadsheet.ExcelFile.Load(New IO.MemoryStream(b), GemBox.Spreadsheet.LoadOptions.XlsxDefault).Worksheets.Item(0)
                        Return (From r In Enumerable.Range(0, 20) From k In Enumerable.Range(0, 10) Select CStr(ws.Cells(r, k).Value & "")).ToList
                    End Function
        ' The "~~"-separated snapshot carries a title, store name, date and a SQL query over
        ' Collect that supplies the calendar's tasks.
        ReportServiceHost.Snapshot(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(
            "Calendar~~Local Store~~15/03/2024~~March~~false~~select CollAction as taskdate, CollNote as tasksumm, CollCust as taskdetail, CollCust as username from Collect~~ ~~ ")))
        ' The store folder is passed so the calendar's SQL runs against this store's Collect rows.
        Assert.Contains("Promised to pay Friday", cells(ReportServiceHost.PostBytes("prs_opencalendarreport", "", Store)))
        ReportServiceHost.Snapshot(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("Stock List~~Local Store~~15/03/2024~~All parts~~ ~~x~_Part~_Descr~|x~_P1~_Widget")))
        ' This snapshot carries the rows themselves ("x~_P1~_Widget"), so no folder is passed.
        Assert.Contains("Widget", cells(ReportServiceHost.PostBytes("prs_convertdxtodsandexportxls", "", "")))
    End Sub
End Class
