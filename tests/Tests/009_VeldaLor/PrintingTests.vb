' Drives the control's printing and export jobs by passing tilde-separated argument strings to
' processFunction, then checks the files, printed output or viewer text they produce. xUnit builds
' a new instance for each test, so every test gets its own print folder (published through
' PDFPRINT_OUT in the constructor), a fresh store from ReportServiceHost.NewStore and an empty
' list of message box texts. The control itself comes from the shared ShellFixture. Jobs that talk
' to the web host call SignIn first, and jobs that may raise message boxes run between AnswerBoxes
' and stopping its timer. PrintedText and the polling loops call DoEvents, because the timer and
' the downloads' replies only progress while Windows Forms messages are processed.
Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' Printing and export jobs through the bridge, on made-up store data; printers are the PdfPrint stand-in (PDFPRINT_OUT).
    <Collection("VeldaLor screens")>
    Public Class PrintingTests
        Implements IClassFixture(Of ShellFixture)

        Private ReadOnly app As PeachAppCtrl
        ''' <summary>
        ''' Unique for each test instance, so output left by earlier tests cannot reach PrintedText;
        ''' each printer's output is read from a subfolder named after that printer.
        ''' </summary>
        Private ReadOnly printed As String = Path.Combine(Path.GetTempPath(), "veldalor-print-" & Guid.NewGuid.ToString("N"))
        ''' <summary>
        ''' Built anew for each test; the returned string is used as a folder holding pbs.mdb and
        ''' pbo.mdb, which tests extend with ReportServiceHost.Exec. The customer's total of 150 is
        ''' what the statement's closing balance of 150.00 reflects.
        ''' </summary>
        Private ReadOnly store As String = ReportServiceHost.NewStore(
            "update Info set Name='Acme Parts', PbsDate=#10/Mar/2026#, PeriodNo=3, YearNo=2026",
            "insert into Customer (CustCode, Name, Total, [Current]) values ('C1', 'Jo Smith', 150, 150)",
            "insert into Pbstrans (ID, CustCode, Billto, DueDate, InvNo, Total, UnPaid) values ('IE1', 'C1', 'C1', #05/Mar/2026#, '1001', 150, 150)",
            "insert into Product (Part, Descr, InStkQty, Price1) values ('P1', 'Oil filter', 4, 12.5)",
            "insert into Product (Part, Descr, InStkQty, Price1) values ('P2', 'Brake pad', 2, 40)")

        Public Sub New(fixture As ShellFixture)
            app = fixture.App
            ' Set in every constructor because the variable belongs to the whole process: it must
            ' point at this test's folder, not the previous test's.
            Environment.SetEnvironmentVariable("PDFPRINT_OUT", printed)
        End Sub

        ' Waits for the printer's files and for the print job to end (its status cleared), so no job outlives the test.
        Private Function PrintedText(printer As String) As String
            ' Polls for up to 100 × 100 ms, about ten seconds. It stops early only when the
            ' printer's folder holds at least one file and the status label is empty, and DoEvents
            ' lets the control's message loop run between checks.
            For i As Integer = 1 To 100
                If Directory.Exists(Path.Combine(printed, printer)) AndAlso Directory.GetFiles(Path.Combine(printed, printer)).Length > 0 AndAlso app.lblStatus.Text = "" Then Exit For
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Next
            ' The status label's text becomes the failure message, showing where a job stopped if
            ' nothing was printed.
            Assert.True(Directory.Exists(Path.Combine(printed, printer)), app.lblStatus.Text)
            ' Every file in the printer folder is read and joined in the order GetFiles returns
            ' them, so asserts look for fragments rather than whole documents.
            Return String.Concat(Directory.GetFiles(Path.Combine(printed, printer)).Select(Function(f) File.ReadAllText(f)))
        End Function

        ' Message boxes answered as a user closes them; their texts kept.
        Private ReadOnly boxes As New List(Of String)
        ''' <summary>
        ''' A Windows Forms timer ticks on the UI thread, so it also fires inside a message box's
        ''' modal loop. Every 300 ms it adds the joined texts of each open MessageBoxForm's controls
        ''' to boxes and closes that form. Callers stop the returned timer once the job has
        ''' returned.
        ''' </summary>
        Private Function AnswerBoxes() As Timer
            Dim answer As New Timer With {.Interval = 300}
            AddHandler answer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList().ForEach(Sub(f)
                                                                                                                                               boxes.Add(String.Concat(f.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                                                                                                                                               f.Close()
                                                                                                                                           End Sub)
            answer.Start()
            Return answer
        End Function

        ' As the v12 page does after sign-in: the server's token goes to the control through the bridge.
        Private Sub SignIn()
            app.processFunction("storetoken", WebHost.ServerToken())
        End Sub

        <Fact>
        Public Sub StatementPrintsCustomerRows()
            Dim answer As Timer = AnswerBoxes()
            ' The first field names the printer, so output is expected under the Office subfolder;
            ' the store's folder goes in the fifth field.
            Dim r As String = app.processFunction("statement", "Office~c_stmt.rdl~C1~**Print Statement**~" & store & "~False~True~False~False~~~~~Jo Smith~~~~~~~0~False~~~False~")
            answer.Stop()
            Assert.Equal("Success", r)
            Dim pdf As String = PrintedText("Office")
            Assert.Contains("Jo Smith", pdf)
            ' Fields in the printed text are separated by " | ", with empty cells between the
            ' label and the amount.
            Assert.Contains("Closing Balance |  |  |  | 150.00", pdf)
        End Sub

        ' No printer named: the statement goes to the default printer.
        <Fact>
        Public Sub StatementPrintsOnTheDefaultPrinter()
            Dim answer As Timer = AnswerBoxes()
            Dim r As String = app.processFunction("statement", "~c_stmt.rdl~C1~**Print Statement**~" & store & "~False~True~False~False~~~~~Jo Smith~~~~~~~0~False~~~False~")
            answer.Stop()
            Assert.Equal("Success", r)
            ' With the first field empty, the output is expected in the folder named default.
            Assert.Contains("Jo Smith", PrintedText("default"))
        End Sub

        <Fact>
        Public Sub LabelsPrintProductRows()
            SignIn()
            ' This job answers an empty string on success rather than Success. The parts field
            ' takes part^number items joined by |.
            Assert.Equal("", app.processFunction("printlabel", store & "~product~Labels~Product.rdl~P1^2|P2^1~False~False~30^100^203~" & WebHost.Address))
            Dim pdf As String = PrintedText("Labels")
            Assert.Contains("P1 | Oil filter", pdf)
            Assert.Contains("P2 | Brake pad", pdf)
        End Sub

        <Fact>
        Public Sub CheckRdlFilesDownloadsNewLayouts()
            ' A fresh source folder holds one ordinary layout and one whose name starts with P_.
            Dim reports As String = Path.Combine(Path.GetTempPath(), "veldalor-rdl-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(reports)
            File.WriteAllText(reports & "/Docket.rdl", "<Report>docket</Report>")
            File.WriteAllText(reports & "/P_Own.rdl", "<Report>own</Report>")
            ' Removed first, so finding it afterwards can only come from the download.
            File.Delete(GlobalSettings.storeFolder & "\Docket.rdl")
            SignIn()
            ' As on the program's UI thread, the downloads' replies come back through its message loop.
            Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            Dim answer As Timer = AnswerBoxes()
            app.processFunction("checkrdlfiles", WebHost.Address & "~~" & reports)
            ' Polls for about ten seconds. DoEvents runs the continuations posted through the
            ' synchronization context set above.
            For i As Integer = 1 To 100
                If File.Exists(GlobalSettings.storeFolder & "\Docket.rdl") Then Exit For
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Next
            answer.Stop()
            ' The failure message lists any message box texts collected meanwhile, joined by " /
            ' ".
            Assert.True(File.Exists(GlobalSettings.storeFolder & "\Docket.rdl"), String.Join(" / ", boxes))
            Assert.Equal("<Report>docket</Report>", File.ReadAllText(GlobalSettings.storeFolder & "\Docket.rdl"))
            ' The layout with the P_ prefix is expected to stay out of the store folder.
            Assert.False(File.Exists(GlobalSettings.storeFolder & "\P_Own.rdl"))
        End Sub

        ' As the v12 page keeps the till's snapshot: through the server's RPC page (013), in its report database.
        Private Sub StoreSnapshot(desc As String, reportText As String)
            SignIn()
            ' Goes straight to the server's page rather than through processFunction. The SQL is
            ' built by concatenation, so desc and reportText must not contain single quotes, which
            ' would end the literals.
            Assert.Equal("Success", NetObj.GetServerDataDX(WebHost.Address, "f=updatesql&sql=insert into Store ([desc], ReportText) values ('" & desc & "', '" & reportText & "')&lcn=./reports&db=peachrpt.mdb"))
        End Sub

        <Fact>
        Public Sub CashDrawerOpensOnPosPrinter()
            StoreSnapshot("CD", "1_Drawer|1_Open")
            ' The print settings file exists only around the call and is deleted before waiting,
            ' so later tests do not inherit it. The drawer output is expected in the Till folder.
            File.WriteAllText(GlobalSettings.storeFolder & "\pbsprint.ini", "POS|Receipt|Till")
            Assert.Equal("Success", app.processFunction("opencashdrawer", WebHost.Address & "~cashdrawer.rdl"))
            File.Delete(GlobalSettings.storeFolder & "\pbsprint.ini")
            Assert.Contains("Open", PrintedText("Till"))
        End Sub

        <Fact>
        Public Sub CollectionsDiaryListsDueCustomers()
            ' The note is not done, and its action date falls inside the range passed below, so
            ' the diary should list it.
            ReportServiceHost.Exec(store & "/pbs.mdb", "insert into Collect (collcust, colldate, collnote, collaction, colldone) values ('C1', #01/Mar/2026#, 'Call about invoice 1001', #12/Mar/2026#, False)")
            ' Deleted first, so an older export cannot satisfy the assert.
            File.Delete(GlobalSettings.exportFolder & "\diary.pdf")
            ' The viewer's update question that follows the preview is answered No.
            Dim answer As Timer = AnswerBoxes()
            Assert.Equal("Success", app.processFunction("opencollectiondiary", "diary~2026-03-01~2026-03-31~Due in March~" & store & "~"))
            answer.Stop()
            Dim pdf As String = File.ReadAllText(GlobalSettings.exportFolder & "\diary.pdf")
            Assert.Contains("Jo Smith", pdf)
            Assert.Contains("Call about invoice 1001", pdf)
        End Sub

        <Fact>
        Public Sub AbaFileHoldsThePayments()
            ' Bank details for the ABA file, read from the store's GLInfo row.
            ReportServiceHost.Exec(store & "/pbs.mdb", "update GLInfo set ABABankcode = 'NAB', ABABank = '083-001', ABABranch = '123456789', ABAUserID = '301500', ABAUserName = 'Acme Parts', ABADescription = 'SUPPLIERS', ABARemitter = 'ACME'")
            File.Delete(GlobalSettings.exportFolder & "/pay.aba")
            SignIn()
            ' Fields are separated by ^_ and rows by ^|. The first row names the fields and the
            ' second holds one payment of 150.25.
            Dim payments As String = "1^_SuppBSB^_SuppBranch^_SuppAmount^_SuppPayee^_ChequeNo^|1^_062-000^_12345678^_150.25^_Supplies Ltd^_CHQ1"
            ' On success the job answers Success, then a tilde, then the written file's path.
            Assert.Equal("Success~" & GlobalSettings.exportFolder & "/pay.aba", app.processFunction("generateaba", payments & "~07/03/2026~150.25~false~pay.aba~" & WebHost.Address & "~" & store & "~"))
            Dim lines As String() = File.ReadAllLines(GlobalSettings.exportFolder & "/pay.aba")
            ' lines(1) is the record after the file's first line. The amount 150.25 appears there
            ' as 0000015025: ten digits without the point.
            Assert.StartsWith("1062-000012345678 500000015025Supplies Ltd", lines(1))
        End Sub

        <Fact>
        Public Sub CsvExportHoldsTheTransactionRows()
            ' The store's BusInfo.Activated999 puts the transaction lines in pbo.mdb.
            ReportServiceHost.Exec(store & "/pbs.mdb", "insert into CSVDEF (CustCode, csvLayout, csvHeader, csvSep, IncludeHeader) values ('C1', 'part,ord,price', 'Part,Qty,Price', ',', True)")
            ReportServiceHost.Exec(store & "/pbo.mdb", "insert into Stktrans (ID, Lne, Part, Ord, Price) values ('IE1', 1, 'P1', 3, 12.5)")
            File.Delete(GlobalSettings.exportFolder & "\IE1.csv")
            Assert.Equal("", app.processFunction("exporttranstocsv", "IE1~C1~" & store & "~"))
            ' The layout part,ord,price maps the Stktrans row to P1,3,12.5 under the configured
            ' header, with no line break after the last row.
            Assert.Equal("Part,Qty,Price" & vbCrLf & "P1,3,12.5", File.ReadAllText(GlobalSettings.exportFolder & "\IE1.csv"))
        End Sub

        <Fact>
        Public Sub EmailReportArrivesAtTheMailServer()
            Dim port As Integer = ReportServiceHost.SmtpPort
            ' The stub is expected to write each received mail as an .eml file into MailFolder on
            ' the port given to the job below.
            ReportServiceHost.Stub("SmtpSink", port, ReportServiceHost.MailFolder)
            ' A random subject lets the poll pick this test's mail out of any others in the shared
            ' folder.
            Dim subject As String = Guid.NewGuid.ToString("N")
            Assert.Equal("Success", app.processFunction("emailreport", "msgonly~x~buyer@client.local~~~sales@store.local~Acme Parts~127.0.0.1~user~pwd~false~Your parts are in~~" & subject & "~~" & port & "~false~~~~"))
            Dim mail As String = ""
            ' Up to 50 × 100 ms, about five seconds. The mail is found by its subject, not by file
            ' name.
            For i As Integer = 1 To 50
                mail = Directory.GetFiles(ReportServiceHost.MailFolder, "*.eml").Select(AddressOf File.ReadAllText).FirstOrDefault(Function(m) m.Contains(subject))
                If mail IsNot Nothing Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Contains("Your parts are in", mail)
        End Sub

        <Fact>
        Public Sub SmsIsSentThroughTheGateway()
            ReportServiceHost.Stub("SmsServer", ReportServiceHost.StubPort + 5)
            Dim sms As String = "sendsms~http://127.0.0.1:" & ReportServiceHost.StubPort + 5 & "~sms_user~sms_key~0400000001~d~ACME~Your parts are in~c~~u1"
            ' The whole command string, including its own sendsms prefix, goes through
            ' ReportServiceHost.Alpha before reaching the bridge. The reply should hold the
            ' recipient number followed by :SUCCESS.
            Assert.Contains("0400000001:SUCCESS", app.processFunction("sendsms", ReportServiceHost.Alpha(sms)))
        End Sub

        ' Invoice IE1 of the store and its line, where its BusInfo.Activated999 keeps the transactions: pbo.mdb.
        Private Sub InvoiceInPbo()
            ' Adds invoice IE1, with TrnType and PmtMethod set, and one stock line to pbo.mdb.
            ReportServiceHost.Exec(store & "/pbo.mdb", "insert into Pbstrans (ID, CustCode, Billto, DueDate, InvNo, Total, UnPaid, TrnType, PmtMethod) values ('IE1', 'C1', 'C1', #05/Mar/2026#, '1001', 150, 150, 'IE', '1')",
                                   "insert into Stktrans (ID, Lne, Part, Supp, PreTaxPrice) values ('IE1', 1, 'P1', 12, 12.5)")
        End Sub

        ' The cells of a workbook's first sheet, row by row.
        Private Shared Function Cells(file As String) As String
            Dim ws = GemBox.Spreadsheet.ExcelFile.Load(file).Worksheets.Item(0)
            ' Reads a fixed block of 20 rows by 6 columns and joins every cell with |, turning
            ' empty cells into empty strings. Neighbouring cells in a row read as P2|Brake pad,
            ' and anything outside that block is not seen.
            Return String.Join("|", Enumerable.Range(0, 20).SelectMany(Function(r) Enumerable.Range(0, 6).Select(Function(k) CStr(ws.Cells(r, k).Value & ""))))
        End Function

        <Fact>
        Public Sub PrintTransPrintsTheInvoiceAndItsCustomer()
            InvoiceInPbo()
            SignIn()
            ' The sixth field names the Office printer, so output is read from that folder.
            Assert.Equal("", app.processFunction("printtrans", "Office copy~" & store & "~IE1~invoice~False~Office~1~" & WebHost.Address))
            Dim pdf As String = PrintedText("Office")
            Assert.Contains("C1 | Jo Smith", pdf)
            ' The line's Supp value 12 and price 12.5 come from InvoiceInPbo.
            Assert.Contains("IE1 | P1 | 12 | 12.5", pdf)
        End Sub

        <Fact>
        Public Sub PrintTransPreviewShowsThePdfInTheViewer()
            InvoiceInPbo()
            ' The viewer library stands beside the program; under test the program is the test runner.
            Dim viewerDll As String = Application.StartupPath & "/PdfPrintingNet.dll"
            ' Only a copy made here is deleted in Finally, so a library already beside the runner
            ' is left as it was.
            Dim copied As Boolean = Not File.Exists(viewerDll)
            If copied Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PdfPrintingNet.dll"), viewerDll)
            Dim answer As Timer = AnswerBoxes()
            Try
                SignIn()
                ' With the fifth field True and no printer named, the result is looked for in an
                ' open viewer rather than a printer folder.
                Assert.Equal("", app.processFunction("printtrans", "~" & store & "~IE1~invoice.rdl~True~~1~" & WebHost.Address))
                Assert.Empty(boxes)
                ' Last takes the most recently listed RptView when several forms hold one.
                Dim viewer As RptView = Application.OpenForms.Cast(Of Form).SelectMany(Function(f) f.Controls.OfType(Of RptView)).Last()
                ' Closed before the assert, so a failing assert does not leave the viewer window
                ' open.
                viewer.ParentForm.Close()
                Assert.Contains("C1 | Jo Smith", viewer.PdfViewer1.Text)
            Finally
                answer.Stop()
                If copied Then File.Delete(viewerDll)
            End Try
        End Sub

        <Fact>
        Public Sub CreateRdlPdfWritesTheTransactionIntoTheExportFolder()
            InvoiceInPbo()
            Dim answer As Timer = AnswerBoxes()
            ' The job answers with the path of the PDF it wrote, named after the transaction ID.
            Assert.Equal(GlobalSettings.exportFolder & "/IE1.pdf", app.processFunction("createrdlpdf", "invoice.rdl~IE1~C1~" & store & "~~"))
            answer.Stop()
            Assert.Contains("IE1 | 1001 | ", File.ReadAllText(GlobalSettings.exportFolder & "/IE1.pdf"))
        End Sub

        <Fact>
        Public Sub CartonLabelsPrintOneLabelACarton()
            InvoiceInPbo()
            SignIn()
            ' The 2 in the fifth field is the carton count, giving two labels whose fragments read
            ' 1 of 2 and 2 of 2.
            Assert.Equal("", app.processFunction("printcartonlabel", store & "~Cartons~cartonlabel.rdl~IE1~2~" & WebHost.Address))
            Dim pdf As String = PrintedText("Cartons")
            Assert.Contains(" | 1 | 2", pdf)
            Assert.Contains(" | 2 | 2", pdf)
        End Sub

        ' A carton layout that sorts its rows: the transaction's filter goes before the ORDER BY.
        <Fact>
        Public Sub CartonLabelsPrintFromASortedLayout()
            InvoiceInPbo()
            ' The copy's query gains an ORDER BY. The < closing the match ties it to the end of
            ' the query text in the layout's XML, so only that spot changes.
            File.WriteAllText(GlobalSettings.storeFolder & "\cartonsorted.rdl", File.ReadAllText(GlobalSettings.storeFolder & "\cartonlabel.rdl").Replace("from pbstrans<", "from pbstrans order by id<"))
            SignIn()
            Assert.Equal("", app.processFunction("printcartonlabel", store & "~Cartons~cartonsorted.rdl~IE1~2~" & WebHost.Address))
            ' Reaching the second of two labels shows the transaction's filter still combines with
            ' the sorted query.
            Assert.Contains(" | 2 | 2", PrintedText("Cartons"))
        End Sub

        <Fact>
        Public Sub PrintReportPreviewsTheFilteredRows()
            InvoiceInPbo()
            Dim answer As Timer = AnswerBoxes()
            ' The second field is a WHERE clause for the layout's query. The return value is not
            ' checked; the result is read from the PrintReport form the job leaves open.
            app.processFunction("printreport", "salesreport.rdl~ where pbstrans.id = 'IE1'~" & store & "~1~~~false~false~")
            answer.Stop()
            Assert.Empty(boxes)
            Dim viewer As PrintReport = Application.OpenForms.OfType(Of PrintReport).Last()
            Dim rv = viewer.Controls.OfType(Of Microsoft.Reporting.WinForms.ReportViewer).Single()
            ' The viewer's local report is rendered again as PDF and decoded as code page 1252, so
            ' the assert can search its text.
            Dim pdf As String = Text.Encoding.GetEncoding(1252).GetString(rv.LocalReport.Render("PDF", "", Nothing, Nothing, Nothing, Nothing, Nothing))
            ' Closed before the assert, so a failure does not leave the form open.
            viewer.Close()
            Assert.Contains("IE1 | C1", pdf)
        End Sub

        <Fact>
        Public Sub PrintXlsReportExportsTheRowsToAWorkbook()
            File.Delete(GlobalSettings.exportFolder & "\Stock.xlsx")
            Dim answer As Timer = AnswerBoxes()
            ' The workbook is expected in the export folder as Stock.xlsx, deleted beforehand so
            ' an old file cannot pass.
            Assert.Equal("", app.processFunction("printxlsreport", "false~x|Stock~select part, descr from product~" & store & "~2~~~false~false~~false~false~false~false~false~Stock~~"))
            answer.Stop()
            Assert.Contains("P2|Brake pad", Cells(GlobalSettings.exportFolder & "\Stock.xlsx"))
        End Sub

        ' A file of the report's name in the working folder is not the export's, and stays.
        <Fact>
        Public Sub PrintXlsReportLeavesTheWorkingFolderAlone()
            ' A relative path, so the file sits in the process's current working folder.
            File.WriteAllText("Stock.xls", "kept")
            Dim answer As Timer = AnswerBoxes()
            Try
                Assert.Equal("", app.processFunction("printxlsreport", "false~x|Stock~select part, descr from product~" & store & "~2~~~false~false~~false~false~false~false~false~Stock~~"))
                Assert.True(File.Exists("Stock.xls"))
            Finally
                answer.Stop()
                ' Removed in Finally so the file does not outlive a failed assert.
                File.Delete("Stock.xls")
            End Try
        End Sub

        <Fact>
        Public Sub SqlOutputExportsTheQueryToAWorkbook()
            ' Stores the report pin code; the call below passes the same code at the end of its
            ' last field.
            ReportServiceHost.Exec(store & "/pbs.mdb", "insert into UserList (username, field, [value]) values ('V12Global', 'option_reportpincode', '1234')")
            File.Delete(GlobalSettings.exportFolder & "\Customers.xlsx")
            Dim answer As Timer = AnswerBoxes()
            ' The return value is not checked; the workbook's contents are.
            app.processFunction("sql_output", "x|Customers~select custcode, name from customer~" & store & "~false~2~@AcmeParts@1234")
            answer.Stop()
            Assert.Contains("C1|Jo Smith", Cells(GlobalSettings.exportFolder & "\Customers.xlsx"))
        End Sub

        <Fact>
        Public Sub MobileReportListsTheMonthsInvoices()
            InvoiceInPbo()
            ' A second stock line whose DueDate falls within the requested range of the report
            ' below.
            ReportServiceHost.Exec(store & "/pbo.mdb", "insert into Stktrans (ID, Part, Supp, PreTaxPrice, DueDate, TrnType) values ('IE1', 'P1', 2, 12.5, #05/Mar/2026#, 'IE')")
            File.Delete(GlobalSettings.exportFolder & "\Customer Invoices Parts Sold.xls")
            Dim answer As Timer = AnswerBoxes()
            ' The return value is not checked; the exported workbook's first sheet is searched for
            ' IE1.
            app.processFunction("mobilereport", "1~2026-03-01~2026-03-31~~false~" & WebHost.Address & "~" & store)
            answer.Stop()
            Assert.Contains("IE1", Cells(GlobalSettings.exportFolder & "\Customer Invoices Parts Sold.xls"))
        End Sub

        <Fact>
        Public Sub TradingAndPosSummariesPreviewTheTillsSnapshot()
            Dim answer As Timer = AnswerBoxes()
            ' Each snapshot is stored just before the job that reads it, and the timer runs across
            ' both jobs.
            StoreSnapshot("TS", "info_ReportTxt|x_Trading day?!stats_sales_gp|x_1500_300!graph_dtemth_dteyr_value|x_3_2026_1500")
            Assert.Equal("Success", app.processFunction("printtradingsummary", WebHost.Address & "~Sales by month~t_trdsum.rdl"))
            StoreSnapshot("PS", "info_ReportTxt|x_POS day!stats_sales_pmtArray|x_120_C;Cash;100;20;120")
            Assert.Equal("Success", app.processFunction("printpossummary", WebHost.Address & "~possum.rdl"))
            answer.Stop()
            ' Each job writes a PDF named after its layout into the export folder.
            Assert.Contains("(Trading day)", File.ReadAllText(GlobalSettings.exportFolder & "\t_trdsum.pdf"))
            Assert.Contains("Cash | 100 | 20 | 120", File.ReadAllText(GlobalSettings.exportFolder & "\possum.pdf"))
        End Sub

        <Fact>
        Public Sub CollectionsReportListsTheOpenNotes()
            ReportServiceHost.Exec(store & "/pbs.mdb", "insert into Collect (collcust, colldate, collnote, collaction, colldone) values ('C1', #01/Mar/2026#, 'Promised to pay Friday', #12/Mar/2026#, False)")
            ' Deleted first, so an older export cannot satisfy the assert.
            File.Delete(GlobalSettings.exportFolder & "\overdue.pdf")
            Dim answer As Timer = AnswerBoxes()
            Assert.Equal("Success", app.processFunction("opencollectionsreport", "overdue~all~Overdue accounts~" & store & "~"))
            answer.Stop()
            Assert.Contains("Promised to pay Friday", File.ReadAllText(GlobalSettings.exportFolder & "\overdue.pdf"))
        End Sub

        <Fact>
        Public Sub UploadStoresTheFileOnTheReportService()
            Dim name As String = Guid.NewGuid.ToString("N") & ".txt"
            ' The upload is expected in an Upload folder beside the test assembly, not in the
            ' fixture's upload folder.
            Dim upload As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Upload")
            Directory.CreateDirectory(upload)
            ' The payload is the file name, then ;base64, then the content encoded from UTF-8
            ' bytes.
            Assert.Equal("Success", app.processFunction("copyfilestream", name & ";base64," & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("stock take"))))
            Assert.Equal("stock take", File.ReadAllText(Path.Combine(upload, name)))
            File.Delete(Path.Combine(upload, name))
        End Sub

        ' The check replaces files in the program folder (Application.StartupPath, the running program's folder). Under the
        ' test runner that is the runner's own folder, so the test runs itself again in a copy of the runner placed in a
        ' program folder of its own, where the check fetches version 12.5 from the web host's peachonline site.
        <Fact>
        Public Sub VersionCheckUpdatesTheProgramFolder()
            ' Set only for the child run. When it is missing, this is the outer run, which
            ' launches the child and checks its result.
            Dim program As String = Environment.GetEnvironmentVariable("PEACHAPP_PROGRAM")
            If program Is Nothing Then
                program = Path.Combine(Path.GetTempPath(), "peachapp-" & Guid.NewGuid.ToString("N"))
                Directory.CreateDirectory(program)
                ' Every file of the runner's folder is copied, so the child's
                ' Application.StartupPath is this copy, which the update may overwrite.
                For Each f In Directory.GetFiles(Application.StartupPath) : File.Copy(f, Path.Combine(program, Path.GetFileName(f))) : Next
                ' Runs only this test under Mono. -noshadow makes the runner load assemblies from
                ' where they are instead of shadow copies.
                Dim psi As New ProcessStartInfo("mono", program & "/xunit.console.exe " & GetType(PrintingTests).Assembly.Location & " -noshadow -method " & GetType(PrintingTests).FullName & ".VersionCheckUpdatesTheProgramFolder") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                psi.EnvironmentVariables("PEACHAPP_PROGRAM") = program
                Dim output As New Text.StringBuilder
                Using child As Process = Process.Start(psi)
                    ' Output arrives on another thread, hence the lock around the shared builder.
                    AddHandler child.OutputDataReceived, Sub(o, e)
                                                             SyncLock output
                                                                 output.AppendLine(e.Data)
                                                             End SyncLock
                                                         End Sub
                    child.BeginOutputReadLine()
                    ' Mono may stay in its timer thread after the runner has printed its totals.
                    For i As Integer = 1 To 1200
                        ' Up to 1200 × 100 ms, two minutes. Seeing Total: ends the wait even while
                        ' the child is still running.
                        If child.HasExited OrElse output.ToString.Contains("Total: ") Then Exit For
                        Threading.Thread.Sleep(100)
                    Next
                    If Not child.HasExited Then child.Kill()
                End Using
                File.Delete(program & "\v12Update.zip")
                ' The whole copy is removed, including anything the update left in it.
                Directory.Delete(program, True)
                ' Passes only if the child ran exactly one test with no errors or failures; the
                ' full output becomes the failure message.
                Assert.True(output.ToString.Contains("Total: 1, Errors: 0, Failed: 0"), output.ToString)
                Return
            End If
            ' PEACH_RUN, when set, replaces the web host's root as the site's base.
            Dim site As String = If(Environment.GetEnvironmentVariable("PEACH_RUN"), ReportServiceHost.Root & "/run/web") & "/sites/peachonline"
            SignIn()
            ' Both spellings are made because paths differ by case on a case-sensitive file
            ' system: the version file goes under v12Update and the zip under v12update.
            Directory.CreateDirectory(site & "/v12Update")
            Directory.CreateDirectory(site & "/v12update")
            File.WriteAllText(site & "/v12Update/Version.v12", "12.5")
            Using zip As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(site & "/v12update/v12Update.zip"))
                ' Each pair is an entry path and its text. The length passed to Write is the
                ' string's, which equals the ASCII byte count. The bin/ entry is expected at the
                ' program folder's root, as the ReportLayouts.dll assert shows.
                For Each entry In {({"v12update/Version.v12", "12.5"}), ({"bin/ReportLayouts.dll", "layouts"})}
                    zip.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(entry(0)))
                    zip.Write(Text.Encoding.ASCII.GetBytes(entry(1)), 0, entry(1).Length)
                Next
                ' The program itself, unchanged: it is left in place.
                zip.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry("app/xunit.console.exe"))
                Dim exe As Byte() = File.ReadAllBytes(program & "/xunit.console.exe")
                zip.Write(exe, 0, exe.Length)
            End Using
            Directory.CreateDirectory(program & "/v12update")
            ' The installed version is set to 12.4, below the site's 12.5, so the check finds an
            ' update.
            File.WriteAllText(program & "/v12update/Version.v12", "12.4")
            Dim answer As Timer = AnswerBoxes()
            Assert.Equal("", app.processFunction("checkv12version", WebHost.Address))
            answer.Stop()
            Assert.Equal("12.5", File.ReadAllText(program & "/v12update/Version.v12"))
            Assert.Equal("layouts", File.ReadAllText(program & "/ReportLayouts.dll"))
            ' No message box may appear during the update.
            Assert.Empty(boxes)
        End Sub
    End Class
End Namespace
