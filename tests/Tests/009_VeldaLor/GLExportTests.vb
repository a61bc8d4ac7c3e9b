' Runs the GL export screens (GLMYOB, GLQuickBooks, GLXero) against made-up stores and reads the
' files they write. Each screen is a user control placed on a host form, which fires its load, and
' its export button is then clicked. Exported and ExportedTo fill in the folder, the date range
' and the GL codes, tick the named boxes and close message boxes from a timer. Postings and
' Trading seed rows inside the exported month and a month before it. Most tests check that rows
' from inside the month are exported and those from before it are not.
Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' GL export to MYOB, QuickBooks and Xero files from their screens (as GLExport places them), on made-up postings.
    <Collection("VeldaLor screens")>
    Public Class GLExportTests
        <Fact>
        Public Sub MyobJournalsListTheMonthsInvoices()
            ' The saved GLMYOB_Options row is an underscore-separated string that this screen
            ' loads. The test sets only the export folder on the screen, so the period and GL
            ' codes come from this row. Invoice 1001 balances at 110 debit against 100 plus 10
            ' credit.
            Dim store As String = ReportServiceHost.NewStore(
                "insert into UserList (username, field, [Value]) values ('GLMYOB_Settings', 'GLMYOB_Options', '01/03/2026_31/03/2026_False_False_False_9-9999_False_1-1300_5-1000__False_False_False_False__False_False_False_True')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '4-1000', 0, 100, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '1-1200', 110, 0, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '2-1310', 0, 10, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE0990', #20/Feb/2026#, 'Invoice 990', '4-1000', 0, 50, 'IE')")
            Dim folder As String = Path.Combine(Path.GetTempPath(), "myob-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(folder)
            ' Each screen takes a tilde command naming the export kind and the store; the trailing
            ' part is left empty.
            Using host As New Form, screen As New GLMYOB("glexport~myob~" & store & "~")
                host.Controls.Add(screen)
                ' Showing the host makes the user control load, and with it the saved options,
                ' before any fields are set.
                host.Show()
                screen.txtExportFolder.Text = folder
                ' The export runs inside the click; the Using block then disposes the screen and
                ' its host before the file is read.
                screen.btnExportTrans.PerformClick()
            End Using
            Dim journals As String = File.ReadAllText(folder & "/Jrnls.txt")
            Assert.Contains("Invoice 1001", journals)
            ' Invoice 990 falls in the month before the range, so its absence shows the date
            ' filter at work.
            Assert.DoesNotContain("Invoice 990", journals)
        End Sub

        ' A shipment journal (CI) on the import clearing account, purchase journals included: its clearing row is exported once,
        ' beside its reversal on the replacement account.
        <Fact>
        Public Sub MyobJournalsExportTheImportClearingRowOnce()
            ' Sets the import clearing control account to 2-1500; the saved options carry a
            ' different options string for this case.
            Dim store As String = ReportServiceHost.NewStore(
                "update GLInfo set ImportClearingCtrl = '2-1500'",
                "insert into UserList (username, field, [Value]) values ('GLMYOB_Settings', 'GLMYOB_Options', '01/03/2026_31/03/2026_False_False_True_9-9999_False_1-1300_5-1000__False_False_False_False_2-1600_False_False_False_True')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('CI7', #06/Mar/2026#, 'Shipment 7', '1-1300', 110, 0, 'CI')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('CI7', #06/Mar/2026#, 'Shipment 7', '2-1500', 0, 110, 'CI')")
            Dim folder As String = Path.Combine(Path.GetTempPath(), "myob-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(folder)
            Using host As New Form, screen As New GLMYOB("glexport~myob~" & store & "~")
                host.Controls.Add(screen)
                host.Show()
                screen.txtExportFolder.Text = folder
                screen.btnExportTrans.PerformClick()
            End Using
            Dim journals() As String = File.ReadAllLines(folder & "/Jrnls.txt")
            ' The account codes are matched between tabs, so a code that appears inside another
            ' field is not counted; Assert.Single fails on zero matches or on two.
            Assert.Single(journals, Function(l) l.Contains(vbTab & "2-1500" & vbTab))
            Assert.Single(journals, Function(l) l.Contains(vbTab & "2-1600" & vbTab))
        End Sub

        ' The export folder of a screen's run for March 2026 (as GLExport places it), its GL codes typed in and the named boxes ticked;
        ' message boxes answered.
        Private Shared Function Exported(screen As UserControl, ParamArray ticks() As String) As String
            ' Each run gets a new temporary folder, so files from earlier runs cannot satisfy the
            ' checks.
            Return ExportedTo(Path.Combine(Path.GetTempPath(), "gl-" & Guid.NewGuid.ToString("N")), screen, ticks)
        End Function

        Private Shared Function ExportedTo(folder As String, screen As UserControl, ParamArray ticks() As String) As String
            Directory.CreateDirectory(folder)
            Dim answer As New Timer With {.Interval = 300}
            ' Runs on the UI thread while the click's export runs, closing every open form whose
            ' type is named MessageBoxForm so that no message box blocks the run.
            AddHandler answer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList().ForEach(Sub(f) f.Close())
            answer.Start()
            Using host As New Form
                host.Controls.Add(screen)
                host.Show()
                ' Finds the control by name at any depth; indexing the result throws when the name
                ' is absent, so a misspelt tick name fails the test.
                Dim field = Function(name As String) screen.Controls.Find(name, True)(0)
                field("txtExportFolder").Text = folder
                ' The range is the whole month, from the first day to the 31st, set straight on
                ' the pickers rather than taken from saved options.
                CType(field("dateFrom"), DateTimePicker).Value = #3/1/2026# : CType(field("dateTo"), DateTimePicker).Value = #3/31/2026#
                field("txtGLRounding").Text = "9-9999" : field("txtSOH").Text = "1-1300" : field("txtCloseStk").Text = "5-1000"
                ' Setting Checked late-bound lets the same list tick check boxes and radio buttons
                ' alike.
                For Each name In ticks : CallByName(field(name), "Checked", CallType.Let, True) : Next
                CType(field("btnExportTrans"), Button).PerformClick()
            End Using
            answer.Stop()
            ' The trailing slash lets callers append a file name directly.
            Return folder & "/"
        End Function

        ''' <summary>
        ''' One balanced invoice of 100 inside the month and one of 50 before it; the GLedger names
        ''' are there for formats that write account names.
        ''' </summary>
        Private Shared Function Postings() As String
            Return ReportServiceHost.NewStore(
                "insert into GLedger (GLCode, Name) values ('4-1000', 'Sales')", "insert into GLedger (GLCode, Name) values ('1-1200', 'Debtors')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '4-1000', 0, 100, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '1-1200', 100, 0, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE0990', #20/Feb/2026#, 'Invoice 990', '4-1000', 0, 50, 'IE')")
        End Function

        <Fact>
        Public Sub QuickBooksJournalsListTheMonthsInvoices()
            Dim journals As String = File.ReadAllText(Exported(New GLQuickBooks("glexport~quickbooks~" & Postings() & "~")) & "Jrnls.iif")
            Assert.Contains("Invoice 1001", journals)
            Assert.DoesNotContain("Invoice 990", journals)
        End Sub

        ' A journal whose credits pass its debits by 2 cents: the rounding line debits the 2 cents to the rounding account.
        <Fact>
        Public Sub QuickBooksOnlineRoundingLineDebitsTheShortfall()
            Dim store As String = ReportServiceHost.NewStore(
                "insert into GLedger (GLCode, Name) values ('4-1000', 'Sales')", "insert into GLedger (GLCode, Name) values ('1-1200', 'Debtors')",
                "insert into GLedger (GLCode, Name) values ('9-9999', 'Rounding')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '4-1000', 0, 100, 'IE')",
                "insert into GLTrn (ID, DueDate, Reference, GLCode, Debit, Credit, TrnType) values ('IE1001', #05/Mar/2026#, 'Invoice 1001', '1-1200', 99.98, 0, 'IE')")
            ' Ticking radVCloud makes the screen write CSV files instead of the default format.
            Dim lines() As String = File.ReadAllLines(Exported(New GLQuickBooks("glexport~quickbooks~" & store & "~"), "radVCloud") & "Jrnls.csv")
            ' AccountName, Debits, Credits
            Assert.Equal({"Rounding", "0.02", ""}, lines.Single(Function(l) l.Contains("## Rounding Jrnl")).Split(","c).Skip(4).Take(3))
        End Sub

        <Fact>
        Public Sub XeroJournalsListTheMonthsInvoices()
            ' The Xero journal file's name carries the run day, formatted as dd/MMM/yy with its
            ' slashes removed, followed by "_1".
            Dim journals As String = File.ReadAllText(Exported(New GLXero("glexport~xero~" & Postings() & "~")) & "Jrnls_" & Replace(Format(Now, "dd/MMM/yy"), "/", "") & "_1.csv")
            Assert.Contains("Invoice 1001", journals)
            Assert.DoesNotContain("Invoice 990", journals)
        End Sub

        ' A store with a supplier, a customer, and a supplier invoice (GI) and a sale (IE) in March and in February, in pbo.mdb (the
        ' template's store is split).
        Private Shared Function Trading() As String
            Dim store As String = ReportServiceHost.NewStore(
                "insert into Supplier (SuppCode, Name, GSTEligible, Terms) values ('ACME', 'Acme Parts', true, '30 EOM')",
                "insert into Customer (CustCode, Name) values ('BOB', 'Bob Smith')")
            Dim trn As String = "insert into Pbstrans (ID, Name, SuppCode, CustCode, InvNo, DueDate, GLStatus, Glcode, Subtotal, GST, Total) values "
            ' The transactions go into pbo.mdb. Each party has one row inside the month and one
            ' before it: GI1 and GI2 for the supplier, IE3 and IE4 for the customer.
            ReportServiceHost.Exec(store & "/pbo.mdb", trn & "('GI1', 'Acme Parts', 'ACME', '', 'INV-M1', #10/Mar/2026#, 'pbs', '5-1000', 100, 10, 110)",
                                   trn & "('GI2', 'Acme Parts', 'ACME', '', 'INV-F2', #10/Feb/2026#, 'pbs', '5-1000', 50, 5, 55)",
                                   trn & "('IE3', 'Bob Smith', '', 'BOB', 'INV-S3', #11/Mar/2026#, 'pbs', '4-1000', 200, 20, 220)",
                                   trn & "('IE4', 'Bob Smith', '', 'BOB', 'INV-S4', #11/Feb/2026#, 'pbs', '4-1000', 80, 8, 88)")
            Return store
        End Function

        <Fact>
        Public Sub MyobSupplierAndItemPurchaseFilesHoldTheMonthsRows()
            ' Ticks the supplier export, item purchases and the V2020 format in one run, so both
            ' files come from the same export.
            Dim folder As String = Exported(New GLMYOB("glexport~myob~" & Trading() & "~"), "chkExportSuppliers", "radExportGIItems", "radV2020")
            Assert.Contains("Acme Parts", File.ReadAllText(folder & "Suppliers.txt"))
            Dim items As String = File.ReadAllText(folder & "ItemPur.txt")
            ' A column named "Account#" has to appear between tabs in the file's header.
            Assert.Contains(vbTab & "Account#" & vbTab, items)
            Assert.Contains("INV-M1", items)
            Assert.DoesNotContain("INV-F2", items)
        End Sub

        <Fact>
        Public Sub MyobServicePurchaseFileHoldsTheMonthsRows()
            Dim items As String = File.ReadAllText(Exported(New GLMYOB("glexport~myob~" & Trading() & "~"), "radExportGIServices") & "ItemPur.txt")
            Assert.Contains("INV-M1", items)
            Assert.DoesNotContain("INV-F2", items)
        End Sub

        <Fact>
        Public Sub QuickBooksPurchaseFileHoldsTheMonthsRows()
            ' Without radVCloud this is the default variant, which writes an .iif purchase file.
            Dim purchases As String = File.ReadAllText(Exported(New GLQuickBooks("glexport~quickbooks~" & Trading() & "~"), "chkExportGIServices") & "Purchases.iif")
            Assert.Contains("INV-M1", purchases)
            Assert.DoesNotContain("INV-F2", purchases)
        End Sub

        <Fact>
        Public Sub QuickBooksOnlinePurchaseAndSalesFilesHoldTheMonthsRows()
            Dim folder As String = Exported(New GLQuickBooks("glexport~quickbooks~" & Trading() & "~"), "radVCloud", "chkExportGIServices", "chkExportIESales")
            Dim purchases As String = File.ReadAllText(folder & "Purchases.csv"), sales As String = File.ReadAllText(folder & "Sales.csv")
            Assert.Contains("INV-M1", purchases)
            Assert.DoesNotContain("INV-F2", purchases)
            Assert.Contains("INV-S3", sales)
            Assert.DoesNotContain("INV-S4", sales)
        End Sub

        ' Sales.csv held open by another program: the run writes no sales file, so its invoices stay for the next run.
        <Fact>
        Public Sub QuickBooksOnlineSalesStayForTheNextRunWhenSalesFileIsLocked()
            Dim store As String = Trading()
            Dim folder As String = Path.Combine(Path.GetTempPath(), "gl-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(folder)
            ' FileShare.None keeps the export from opening Sales.csv until this stream is closed
            ' at the end of the Using block.
            Using open As New FileStream(folder & "/Sales.csv", FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                ExportedTo(folder, New GLQuickBooks("glexport~quickbooks~" & store & "~"), "radVCloud", "chkExportIESales")
            End Using
            ' The second run, after the lock is released, must still contain INV-S3. This shows
            ' the failed first run did not mark the invoice as exported.
            Dim sales As String = File.ReadAllText(ExportedTo(folder, New GLQuickBooks("glexport~quickbooks~" & store & "~"), "radVCloud", "chkExportIESales") & "Sales.csv")
            Assert.Contains("INV-S3", sales)
        End Sub

        ' Sales invoices ticked under QB 2014, which has no sales file: its invoices stay for a later QB Cloud run.
        <Fact>
        Public Sub QuickBooksSalesStayForTheNextRunWhenExportedWithoutQBCloud()
            Dim store As String = Trading()
            Dim folder As String = Exported(New GLQuickBooks("glexport~quickbooks~" & store & "~"), "chkExportIESales")
            ' The non-cloud variant writes no sales file even with sales ticked.
            Assert.False(File.Exists(folder & "Sales.csv"))
            Dim sales As String = File.ReadAllText(Exported(New GLQuickBooks("glexport~quickbooks~" & store & "~"), "radVCloud", "chkExportIESales") & "Sales.csv")
            ' INV-S3 still exports on the later cloud run, so the first run left it unmarked.
            Assert.Contains("INV-S3", sales)
        End Sub

        ' A supplier name with a comma stays in its column, and the amount in the amount column.
        <Fact>
        Public Sub XeroPurchaseFileKeepsACommaInTheSupplierName()
            Dim store As String = Trading()
            ReportServiceHost.Exec(store & "/pbo.mdb", "update Pbstrans set Name = 'Acme Parts, Pty' where ID = 'GI1'")
            ' TextFieldParser keeps a quoted field with a comma in it as one field, so a name in
            ' its own column shows that the export quoted it.
            Using csv As New FileIO.TextFieldParser(Exported(New GLXero("glexport~xero~" & store & "~"), "chkExportGIServices") & "Purchases.csv")
                csv.SetDelimiters(",")
                Dim header() As String = csv.ReadFields(), row() As String = csv.ReadFields()
                Assert.Equal("Acme Parts, Pty", row(Array.IndexOf(header, "*ContactName")))
                ' GI1's subtotal of 100 is expected here, not its total of 110 with GST.
                Assert.Equal("100", row(Array.IndexOf(header, "*UnitAmount")))
            End Using
        End Sub

        <Fact>
        Public Sub XeroPurchaseFileHoldsTheMonthsRows()
            Dim purchases As String = File.ReadAllText(Exported(New GLXero("glexport~xero~" & Trading() & "~"), "chkExportGIServices") & "Purchases.csv")
            Assert.Contains("INV-M1", purchases)
            Assert.DoesNotContain("INV-F2", purchases)
        End Sub
    End Class
End Namespace
