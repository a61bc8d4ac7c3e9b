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

        ' The month's journals file of a QuickBooks or Xero screen (as GLExport places them), its GL codes typed in; message boxes answered.
        Private Shared Function ExportedJournals(screen As UserControl, fileName As String) As String
            Dim folder As String = Path.Combine(Path.GetTempPath(), "gl-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(folder)
            Dim answer As New Timer With {.Interval = 300}
            AddHandler answer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList().ForEach(Sub(f) f.Close())
            answer.Start()
            Using host As New Form
                host.Controls.Add(screen)
                host.Show()
                Dim field = Function(name As String) screen.Controls.Find(name, True)(0)
                field("txtExportFolder").Text = folder
                CType(field("dateFrom"), DateTimePicker).Value = #3/1/2026# : CType(field("dateTo"), DateTimePicker).Value = #3/31/2026#
                field("txtGLRounding").Text = "9-9999" : field("txtSOH").Text = "1-1300" : field("txtCloseStk").Text = "5-1000"
                CType(field("btnExportTrans"), Button).PerformClick()
            End Using
            answer.Stop()
            Return File.ReadAllText(folder & "\" & fileName)
        End Function

        Private Shared Function Postings() As String
            Return ReportServiceHost.NewStore(
                "insert into GLedger (GLCode, Name) values ('4-1000', 'Sales')", "insert into GLedger (GLCode, Name) values ('1-1200', 'Debtors')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '4-1000', 0, 100, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '1-1200', 100, 0, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE0990', #20/Feb/2026#, 'Invoice 990', '4-1000', 0, 50, 'IE')")
        End Function

        <Fact>
        Public Sub QuickBooksJournalsListTheMonthsInvoices()
            Dim journals As String = ExportedJournals(New GLQuickBooks("glexport~quickbooks~" & Postings() & "~"), "Jrnls.iif")
            Assert.Contains("Invoice 1001", journals)
            Assert.DoesNotContain("Invoice 990", journals)
        End Sub

        <Fact>
        Public Sub XeroJournalsListTheMonthsInvoices()
            Dim journals As String = ExportedJournals(New GLXero("glexport~xero~" & Postings() & "~"), "Jrnls_" & Replace(Format(Now, "dd/MMM/yy"), "/", "") & "_1.csv")
            Assert.Contains("Invoice 1001", journals)
            Assert.DoesNotContain("Invoice 990", journals)
        End Sub
    End Class
End Namespace
