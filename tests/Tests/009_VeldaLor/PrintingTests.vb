Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' Printing and export jobs through the bridge, on made-up store data; printers are the PdfPrint stand-in (PDFPRINT_OUT).
    <Collection("VeldaLor screens")>
    Public Class PrintingTests
        Implements IClassFixture(Of ShellFixture)

        Private ReadOnly app As PeachAppCtrl
        Private ReadOnly printed As String = Path.Combine(Path.GetTempPath(), "veldalor-print-" & Guid.NewGuid.ToString("N"))
        Private ReadOnly store As String = ReportServiceHost.NewStore(
            "update Info set Name='Acme Parts', PbsDate=#10/Mar/2026#, PeriodNo=3, YearNo=2026",
            "insert into Customer (CustCode, Name, Total, [Current]) values ('C1', 'Jo Smith', 150, 150)",
            "insert into Pbstrans (ID, CustCode, Billto, DueDate, InvNo, Total, UnPaid) values ('IE1', 'C1', 'C1', #05/Mar/2026#, '1001', 150, 150)",
            "insert into Product (Part, Descr, InStkQty, Price1) values ('P1', 'Oil filter', 4, 12.5)",
            "insert into Product (Part, Descr, InStkQty, Price1) values ('P2', 'Brake pad', 2, 40)")

        Public Sub New(fixture As ShellFixture)
            app = fixture.App
            Environment.SetEnvironmentVariable("PDFPRINT_OUT", printed)
        End Sub

        Private Function PrintedText(printer As String) As String
            For i As Integer = 1 To 100
                If Directory.Exists(Path.Combine(printed, printer)) AndAlso Directory.GetFiles(Path.Combine(printed, printer)).Length > 0 Then Exit For
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Next
            Assert.True(Directory.Exists(Path.Combine(printed, printer)), app.lblStatus.Text)
            Return String.Concat(Directory.GetFiles(Path.Combine(printed, printer)).Select(Function(f) File.ReadAllText(f)))
        End Function

        ' Message boxes answered as a user closes them; their texts kept.
        Private ReadOnly boxes As New List(Of String)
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
            WebHost.EnsureStarted()
            Using c As New Net.WebClient
                app.processFunction("storetoken", c.UploadString("http://" & WebHost.Address & "/peachonline/peachonlineserver.aspx", "f=getservertoken"))
            End Using
        End Sub

        <Fact>
        Public Sub StatementPrintsCustomerRows()
            File.Copy(ReportServiceHost.Root & "/008_FentaZa/src/site/Reports/c_stmt.rdl", GlobalSettings.storeFolder & "\c_stmt.rdl", True)
            Dim r As String = app.processFunction("statement", "Office~c_stmt.rdl~C1~**Print Statement**~" & store & "~False~True~False~False~~~~~Jo Smith~~~~~~~0~False~~~False~")
            Assert.Equal("Success", r)
            Dim pdf As String = PrintedText("Office")
            Assert.Contains("Jo Smith", pdf)
            Assert.Contains("Closing Balance |  |  |  | 150.00", pdf)
        End Sub

        <Fact>
        Public Sub LabelsPrintProductRows()
            File.Copy(ReportServiceHost.Root & "/013_PeachOnlineServer/src/site/PeachReports/Product.rdl", GlobalSettings.storeFolder & "\Product.rdl", True)
            SignIn()
            Assert.Equal("", app.processFunction("printlabel", store & "~product~Labels~Product.rdl~P1^2|P2^1~False~False~30^100^203~" & WebHost.Address))
            Dim pdf As String = PrintedText("Labels")
            Assert.Contains("P1 | Oil filter", pdf)
            Assert.Contains("P2 | Brake pad", pdf)
        End Sub

        <Fact>
        Public Sub CheckRdlFilesDownloadsNewLayouts()
            Dim reports As String = Path.Combine(Path.GetTempPath(), "veldalor-rdl-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(reports)
            File.WriteAllText(reports & "/Docket.rdl", "<Report>docket</Report>")
            File.WriteAllText(reports & "/P_Own.rdl", "<Report>own</Report>")
            File.Delete(GlobalSettings.storeFolder & "\Docket.rdl")
            SignIn()
            ' As on the program's UI thread, the downloads' replies come back through its message loop.
            Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            Dim answer As Timer = AnswerBoxes()
            app.processFunction("checkrdlfiles", WebHost.Address & "~~" & reports)
            For i As Integer = 1 To 100
                If File.Exists(GlobalSettings.storeFolder & "\Docket.rdl") Then Exit For
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Next
            answer.Stop()
            Assert.True(File.Exists(GlobalSettings.storeFolder & "\Docket.rdl"), String.Join(" / ", boxes))
            Assert.Equal("<Report>docket</Report>", File.ReadAllText(GlobalSettings.storeFolder & "\Docket.rdl"))
            Assert.False(File.Exists(GlobalSettings.storeFolder & "\P_Own.rdl"))
        End Sub

        <Fact>
        Public Sub CashDrawerOpensOnPosPrinter()
            Dim reports As String = AppDomain.CurrentDomain.BaseDirectory & "reports"
            Directory.CreateDirectory(reports)
            File.Copy(store & "/reports/peachrpt.mdb", reports & "/peachrpt.mdb", True)
            ReportServiceHost.Exec(reports & "/peachrpt.mdb", "insert into Store ([desc], ReportText) values ('CD', '1_Drawer|1_Open')")
            File.Copy(ReportServiceHost.Root & "/008_FentaZa/src/site/Reports/cashdrawer.rdl", GlobalSettings.storeFolder & "\cashdrawer.rdl", True)
            File.WriteAllText(GlobalSettings.storeFolder & "\pbsprint.ini", "POS|Receipt|Till")
            Assert.Equal("Success", app.processFunction("opencashdrawer", "~cashdrawer.rdl"))
            File.Delete(GlobalSettings.storeFolder & "\pbsprint.ini")
            Assert.Contains("Open", PrintedText("Till"))
        End Sub

        <Fact>
        Public Sub CollectionsDiaryListsDueCustomers()
            ReportServiceHost.Exec(store & "/pbs.mdb", "insert into Collect (collcust, colldate, collnote, collaction, colldone) values ('C1', #01/Mar/2026#, 'Call about invoice 1001', #12/Mar/2026#, False)")
            File.Delete(GlobalSettings.exportFolder & "\diary.pdf")
            File.Copy(ReportServiceHost.Root & "/008_FentaZa/src/site/Reports/colldiary.rdl", GlobalSettings.storeFolder & "\colldiary.rdl", True)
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
            ReportServiceHost.Exec(store & "/pbs.mdb", "update GLInfo set ABABankcode = 'NAB', ABABank = '083-001', ABABranch = '123456789', ABAUserID = '301500', ABAUserName = 'Acme Parts', ABADescription = 'SUPPLIERS', ABARemitter = 'ACME'")
            File.Copy(store & "/pbs.mdb", store & "/velvatix.mdb", True)
            File.Delete(GlobalSettings.exportFolder & "/pay.aba")
            SignIn()
            Dim payments As String = "1^_SuppBSB^_SuppBranch^_SuppAmount^_SuppPayee^_ChequeNo^|1^_062-000^_12345678^_150.25^_Supplies Ltd^_CHQ1"
            Assert.Equal("Success~" & GlobalSettings.exportFolder & "/pay.aba", app.processFunction("generateaba", payments & "~07/03/2026~150.25~false~pay.aba~" & WebHost.Address & "~" & store & "~"))
            Dim lines As String() = File.ReadAllLines(GlobalSettings.exportFolder & "/pay.aba")
            Assert.StartsWith("1062-000012345678 500000015025Supplies Ltd", lines(1))
        End Sub

        <Fact>
        Public Sub CsvExportHoldsTheTransactionRows()
            ' The store's BusInfo.Activated999 puts the transaction lines in pbo.mdb.
            ReportServiceHost.Exec(store & "/pbs.mdb", "insert into CSVDEF (CustCode, csvLayout, csvHeader, csvSep, IncludeHeader) values ('C1', 'part,ord,price', 'Part,Qty,Price', ',', True)")
            ReportServiceHost.Exec(store & "/pbo.mdb", "insert into Stktrans (ID, Lne, Part, Ord, Price) values ('IE1', 1, 'P1', 3, 12.5)")
            File.Delete(GlobalSettings.exportFolder & "\IE1.csv")
            Assert.Equal("", app.processFunction("exporttranstocsv", "IE1~C1~" & store & "~"))
            Assert.Equal("Part,Qty,Price" & vbCrLf & "P1,3,12.5", File.ReadAllText(GlobalSettings.exportFolder & "\IE1.csv"))
        End Sub

        <Fact>
        Public Sub EmailReportArrivesAtTheMailServer()
            Dim port As String = CStr(ReportServiceHost.SmtpPort)
            ReportServiceHost.Stub("SmtpSink", CInt(port), ReportServiceHost.MailFolder)
            Dim subject As String = Guid.NewGuid.ToString("N")
            Assert.Equal("Success", app.processFunction("emailreport", "msgonly~x~buyer@client.local~~~sales@store.local~Acme Parts~127.0.0.1~user~pwd~false~Your parts are in~~" & subject & "~~" & port & "~false~~~~"))
            Dim mail As String = ""
            For i As Integer = 1 To 50
                mail = Directory.GetFiles(ReportServiceHost.MailFolder, "*.eml").Select(AddressOf File.ReadAllText).FirstOrDefault(Function(m) m.Contains(subject))
                If mail IsNot Nothing Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Contains("Your parts are in", mail)
        End Sub

        <Fact>
        Public Sub SmsIsSentThroughTheGateway()
            ReportServiceHost.Stub("SmsServer", ReportServiceHost.SmtpPort + 5)
            Dim sms As String = "sendsms~http://127.0.0.1:" & ReportServiceHost.SmtpPort + 5 & "~sms_user~sms_key~0400000001~d~ACME~Your parts are in~c~~u1"
            Assert.Contains("0400000001:SUCCESS", app.processFunction("sendsms", ReportServiceHost.Alpha(sms)))
        End Sub
    End Class
End Namespace
