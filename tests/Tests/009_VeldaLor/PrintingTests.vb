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
    End Class
End Namespace
