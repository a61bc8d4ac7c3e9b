Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' GL export to MYOB from its screen (GLMYOB, as GLExport places it), on made-up postings in GLTrn.
    <Collection("VeldaLor screens")>
    Public Class GLExportTests
        <Fact>
        Public Sub MyobJournalsListTheMonthsInvoices()
            Dim store As String = ReportServiceHost.NewStore(
                "insert into UserList (username, field, [Value]) values ('GLMYOB_Settings', 'GLMYOB_Options', '01/03/2026_31/03/2026_False_False_False_9-9999_False_1-1300_5-1000__False_False_False_False__False_False_False_True')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '4-1000', 0, 100, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '1-1200', 110, 0, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '2-1310', 0, 10, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE0990', #20/Feb/2026#, 'Invoice 990', '4-1000', 0, 50, 'IE')")
            Dim folder As String = Path.Combine(Path.GetTempPath(), "myob-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(folder)
            Using host As New Form, screen As New GLMYOB("glexport~myob~" & store & "~")
                host.Controls.Add(screen)
                host.Show()
                screen.txtExportFolder.Text = folder
                screen.btnExportTrans.PerformClick()
            End Using
            Dim journals As String = File.ReadAllText(folder & "\Jrnls.txt")
            Assert.Contains("Invoice 1001", journals)
            Assert.DoesNotContain("Invoice 990", journals)
        End Sub
    End Class
End Namespace
