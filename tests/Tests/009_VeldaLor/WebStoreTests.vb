' Tests the web-store screen end to end. Each test seeds a store, opens the screen through the
' app's openpbs2web function and points its FTP fields at a TLS pyftpdlib server that the
' constructor starts on the loopback address. It then clicks export or import buttons and checks
' either the files under the FTP root or the rows written to the store's database. The constructor
' has to create the certificate, start the server and wait for its port before any screen is
' opened. Dispose kills the server and restores the validation callback, working folder and thread
' culture that the setup and the screen changed.
Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' Web-store export and order import from the Pbs2Web screen (as the bridge's openpbs2web opens it), against a local FTP
    ' server: Debian's python3-pyftpdlib with TLS (the order download asks for it), its self-made certificate trusted here as the shop's.
    <Collection("VeldaLor screens")>
    Public Class WebStoreTests
        Implements IClassFixture(Of ShellFixture), IDisposable

        ''' <summary>
        ''' Shared controller from the fixture; every screen in these tests is opened through its
        ''' processFunction.
        ''' </summary>
        Private ReadOnly app As PeachAppCtrl
        ''' <summary>
        ''' One folder per class instance under the temp path, so certificates, FTP files and
        ''' exports of separate runs never share a path.
        ''' </summary>
        Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "webstore-" & Guid.NewGuid.ToString("N"))
        ''' <summary>
        ''' Root folder the single FTP user is given. The screen's uploads land here, and order
        ''' files are planted under its orders subfolder for download.
        ''' </summary>
        Private ReadOnly ftpRoot As String = work & "/ftp"
        ''' <summary>
        ''' PEACH_PORT plus 41, or 8080 + 41 = 8121 when the variable is unset, so the FTP server
        ''' sits at a fixed offset from the web host's port. CInt throws if the variable is not
        ''' numeric.
        ''' </summary>
        Private ReadOnly ftpPort As Integer = CInt(If(Environment.GetEnvironmentVariable("PEACH_PORT"), "8080")) + 41
        Private ReadOnly ftp As Process
        ''' <summary>
        ''' The working folder and culture are read when the instance is built, before the
        ''' constructor or the screen change them, so Dispose can put both back.
        ''' </summary>
        Private ReadOnly startFolder As String = Environment.CurrentDirectory
        Private ReadOnly culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        Public Sub New(fixture As ShellFixture)
            app = fixture.App
            ' Creating the orders subfolder also creates work and ftpRoot. openssl then has a
            ' folder to write the pem files into, and the server starts with an orders directory
            ' already present.
            Directory.CreateDirectory(ftpRoot & "/orders")
            ' The screen makes its default C:\WEBExport folders on start: here in the work folder, as in the program's own.
            Environment.CurrentDirectory = work
            ' Makes a one-day self-signed certificate whose subject is the loopback address.
            ' -nodes leaves the key unencrypted so the server can load it without a passphrase.
            ' WaitForExit guarantees both pem files exist before they are read below.
            Process.Start(New ProcessStartInfo("openssl", "req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=127.0.0.1 -keyout " & work & "/key.pem -out " & work & "/cert.pem") With {
                          .UseShellExecute = False, .RedirectStandardError = True}).WaitForExit()
            ' Loads the certificate just written so its hash can be compared in the callback.
            Dim cert = Security.Cryptography.X509Certificates.X509Certificate.CreateFromCertFile(work & "/cert.pem")
            ' Replaces the process-wide validation callback. A server certificate is accepted
            ' exactly when its hash string equals this one's, whatever policy errors are reported,
            ' which lets the TLS FTP session accept the self-signed certificate.
            Net.ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) c.GetCertHashString() = cert.GetCertHashString()
            ' Inline pyftpdlib script. argv carries the port, the root folder, the certificate and
            ' the key in that order. The one user gets all of elradfmw on the root, and
            ' TLS_FTPHandler serves on the loopback interface only.
            ftp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-c ""import sys;from pyftpdlib import authorizers as a,handlers as h,servers as s;u=a.DummyAuthorizer();" &
                  "u.add_user('shop','pw',sys.argv[2],perm='elradfmw');H=h.TLS_FTPHandler;H.certfile=sys.argv[3];H.keyfile=sys.argv[4];H.authorizer=u;" &
                  "s.FTPServer(('127.0.0.1',int(sys.argv[1])),H).serve_forever()"" " & ftpPort & " " & ftpRoot & " " & work & "/cert.pem " & work & "/key.pem") With {
                  .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
            ' Polls up to 50 times, 100 ms apart, for about five seconds in all, until a TCP
            ' connect succeeds. If the server never listens, the loop just ends and the tests fail
            ' later at the FTP step.
            For i As Integer = 1 To 50
                Try
                    ' Connecting and closing at once is the readiness probe; nothing is sent to
                    ' the server.
                    Using New Net.Sockets.TcpClient("127.0.0.1", ftpPort) : End Using
                    Exit For
                Catch ex As Net.Sockets.SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            ' Gives the app the web host's token before any screen is opened.
            app.processFunction("storetoken", WebHost.ServerToken())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kill is followed by WaitForExit so the fixed port is free before the next instance
            ' starts its own server on it.
            ftp.Kill() : ftp.WaitForExit()
            ' Nothing clears this callback on its own, so it is reset here to Nothing.
            Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
            Environment.CurrentDirectory = startFolder
            Threading.Thread.CurrentThread.CurrentCulture = culture ' the screen sets en-AU for its thread
        End Sub

        ' The screen as the bridge opens it for the store, once its start is done, with the shop's FTP login typed in.
        Private Function OpenScreen(store As String) As Pbs2WebNew
            ' The argument joins the store folder and the web host address with ~.
            app.processFunction("openpbs2web", store & "~" & WebHost.Address)
            ' Takes the last Pbs2WebNew hosted in any open form. Because every test closes its
            ' screen's form, this is the one just opened. Last throws if none was found.
            Dim screen = Application.OpenForms.Cast(Of Form).SelectMany(Function(f) f.Controls.OfType(Of Pbs2WebNew)).Last()
            ' Pumps messages until Timer1 stops. Without DoEvents a WinForms timer cannot tick on
            ' this thread, so the loop would never end. There is no timeout.
            Do While screen.Timer1.Enabled : Application.DoEvents() : Loop
            ' Replaces whatever FTP address the screen loaded with the local server's port.
            screen.txtFTPAddress.Text = "ftp://127.0.0.1:" & ftpPort
            screen.txtFTPUsername.Text = "shop" : screen.txtFTPPwd.Text = "pw"
            Return screen
        End Function

        <Fact>
        Public Sub ProductsAndCustomersReachTheFtpFolder()
            ' Two products and one customer give the export files known lines to look for.
            Dim store As String = ReportServiceHost.NewStore(
                "insert into Product (Part, Descr, InStkQty, Price1) values ('P1', 'Oil filter', 4, 12.5)",
                "insert into Product (Part, Descr, InStkQty, Price1) values ('P2', 'Brake pad', 2, 40)",
                "insert into Customer (CustCode, Name) values ('C1', 'Jo Smith')")
            Dim screen = OpenScreen(store)
            screen.TabControl1.SelectedTab = screen.TabPage2
            ' Both exports go under the per-instance work folder instead of the screen's default.
            screen.txtProdExportLocation.Text = work & "/product"
            screen.txtCustExportLocation.Text = work & "/customer"
            screen.btnExportProducts.PerformClick()
            screen.btnExportCustomers.PerformClick()
            ' The Dialogs scope wraps only the upload click and is disposed right after it.
            Using New Dialogs() : screen.btnSend2FTP.PerformClick() : End Using
            ' Closing the host form keeps OpenScreen's Last() from finding this screen in a later
            ' test.
            screen.FindForm().Close()
            ' The uploads are named Product.txt and Customer.txt at the FTP root, whatever the
            ' local export paths. Each check matches the part and description at the start of a
            ' comma-separated line.
            Assert.Contains("P1,Oil filter,", File.ReadAllText(ftpRoot & "/Product.txt"))
            Assert.Contains("P2,Brake pad,", File.ReadAllText(ftpRoot & "/Product.txt"))
            ' The empty second field means the customer line has a blank column between the code
            ' and the name.
            Assert.Contains("C1,,Jo Smith,", File.ReadAllText(ftpRoot & "/Customer.txt"))
        End Sub

        <Fact>
        Public Sub NetoOrderOnFtpBecomesInvoice()
            ' Web prices include GST at 10%; the store's own prices don't.
            Dim store As String = ReportServiceHost.NewStore("insert into Product (Part, Descr, InStkQty, Price1) values ('BRK-10', 'Brake pad', 4, 60)", "update PBSInfo set GSTIncPrice = False, TaxRateG = 10")
            ' The shop's order file, fields quoted and parted by |, as the download expects it.
            Dim line = Function(l As String) """" & l.Replace("|", """|""") & """"
            ' Fields shared by both order lines: order N1001, today's date as dd/MM/yyyy, the
            ' buyer, and the same billing and delivery address. The trailing bar lets the item
            ' fields follow directly.
            Dim order As String = "N1001|T1|" & Format(Today, "dd/MM/yyyy") & "|jsmith|Jo Smith|jo@example.com|1 Main St||Perth|WA|6000|Australia|1 Main St||Perth|WA|6000|Australia|"
            ' Header of 27 column names, then two item lines, each quoted field by field. Both
            ' lines carry freight 8 and the GST flag Y; the prices are 66 for one item and 16.50
            ' each for two of the other.
            File.WriteAllLines(ftpRoot & "/orders/PEACH_ORDER_00.csv", {
                line("OrderID|TransactionID|OrderCreatedDate|BuyerID|BuyerName|BuyerEmail|Address1|Address2|City|StateOrProvince|PostalCode|Country|DelAddress1|" &
                     "DelAddress2|DelCity|DelStateOrProvince|DelPostalCode|DelCountry|ItemId|ItemName|FreightCharge|Quantity|Price|Cost|PaymentMethod|Shipping|GSTEligible"),
                line(order & "BRK-10|Brake pad|8|1|66|30|Visa|Australia Post|Y"), line(order & "FLT-22|Oil filter|8|2|16.50|6|Visa|Australia Post|Y")})
            Dim screen = OpenScreen(store)
            ' Picks the order definition by its display text in the combo.
            screen.cboOrderDef.SelectedItem = "Neto"
            ' Local folder the downloaded orders are saved into. CreateDirectory returns it and
            ' FullName makes the path absolute.
            screen.txtOrderImportLocation.Text = Directory.CreateDirectory(work & "/orders").FullName
            Using New Dialogs() : screen.btnImportOrders.PerformClick() : End Using
            screen.FindForm().Close()
            ' An empty FTP orders folder shows that the import removed the remote file after
            ' fetching it.
            Assert.Empty(Directory.GetFiles(ftpRoot & "/orders"))
            ' Reads the invoice straight from the store's pbo.mdb through DAO.
            Dim db = New Microsoft.Office.Interop.Access.Dao.DBEngine().OpenDatabase(store & "/pbo.mdb")
            ' Joins each invoice header to its stock lines by ID. Every joined row carries the
            ' header's Total, so both parts show the same figure.
            Dim rs = db.OpenRecordset("select Stktrans.Part, Pbstrans.Total from Pbstrans inner join Stktrans on Pbstrans.ID = Stktrans.ID where Pbstrans.OrderNo = 'N1001' order by Stktrans.Part")
            Dim lines As New List(Of String)
            Do Until rs.EOF
                lines.Add(rs.Fields("Part").Value & " " & rs.Fields("Total").Value)
                rs.MoveNext()
            Loop
            ' Closing the database releases pbo.mdb before the store is touched again.
            db.Close()
            ' Freight 8 is on both order lines but counted once: 66 + 33 + 8 = 107.
            Assert.Equal({"BRK-10 107", "FLT-22 107"}, lines) ' 66 + 2 x 16.50 + freight 8, GST included
        End Sub
        ' An eBay sales export, fields parted by |, dropped in the orders folder as the shop saves it; returns the folder.
        Private Function ImportEbayOrder(store As String) As String
            ' Returns an absolute path under the per-instance work folder, so callers can find the
            ' files the import writes next to the order.
            Dim orders As String = Directory.CreateDirectory(work & "/ebay").FullName
            ' 34 empty fields; CopyTo fills the first 22 from values, and the last 12 stay empty
            ' so the line has the full column count.
            Dim fields As String() = Enumerable.Repeat("", 34).ToArray()
            ' Money fields carry a currency prefix. 66 for the item, 11 for freight and 77 as the
            ' total match the check in the GST-inclusive test.
            Dim values As String() = {"E501", "jsmith", "Jo Smith", "0400111222", "jo@example.com", "1 Main St", "", "Perth", "WA", "6000", "Australia",
                                      "1234", "BRK-10", "T1", "Brake pad", "1", "AU $66.00", "AU $11.00", "", "", "AU $77.00", "PayPal"}
            values.CopyTo(fields, 0)
            ' The header names only three columns while the data line has 34 fields joined with
            ' bars.
            File.WriteAllLines(orders & "/ebay1.txt", {"Sales Record Number|User Id|Buyer Fullname", String.Join("|", fields)})
            Dim screen = OpenScreen(store)
            screen.cboOrderDef.SelectedItem = "eBay"
            screen.txtOrderImportLocation.Text = orders
            Using New Dialogs() : screen.btnImportOrders.PerformClick() : End Using
            screen.FindForm().Close()
            Return orders
        End Function

        <Fact>
        Public Sub EbayOrderWithGstInPricesKeepsItsTotal()
            ' The store's price of 66 already includes GST, like the web price, so the import
            ' should add no tax on top.
            Dim store As String = ReportServiceHost.NewStore("insert into Product (Part, Descr, InStkQty, Price1) values ('BRK-10', 'Brake pad', 4, 66)", "update PBSInfo set GSTIncPrice = True, TaxRateG = 10")
            ImportEbayOrder(store)
            Dim db = New Microsoft.Office.Interop.Access.Dao.DBEngine().OpenDatabase(store & "/pbo.mdb")
            Dim rs = db.OpenRecordset("select Total from Pbstrans where OrderNo = 'E501'")
            ' Total is read into a Double and compared exactly against 77.0.
            Dim total As Double = rs.Fields("Total").Value
            db.Close()
            Assert.Equal(77.0, total) ' 66 + freight 11, GST included in both
        End Sub

        ' A shop's order file (fields quoted or not, parted by commas or bars; at the positions of order ID, customer, part,
        ' quantity and price) for a taxable customer of a store whose prices, as the shop's, exclude GST.
        <Theory>
        <InlineData("4WDWeb", """", ",", 25, 7, 11, 13, 16)>
        <InlineData("TBWeb", "", "|", 29, 7, 11, 13, 15)>
        <InlineData("OAPWeb", "", "|", 34, 7, 11, 13, 15)>
        <InlineData("Magento", """", ",", 28, 10, 3, 9, 6)>
        Public Sub WebOrderWithPricesExGstGetsItsGst(orderDef As String, q As String, sep As String, count As Integer, cust As Integer, part As Integer, qty As Integer, price As Integer)
            ' Prices exclude GST at 10 percent and customer JSMITH exists, so the import should
            ' add 10 percent to the order.
            Dim store As String = ReportServiceHost.NewStore("insert into Product (Part, Descr, InStkQty, Price1) values ('BRK-10', 'Brake pad', 4, 60)",
                "insert into Customer (CustCode, Name) values ('JSMITH', 'Jo Smith')", "update PBSInfo set GSTIncPrice = False, TaxRateG = 10")
            ' Each order definition gets its own import folder under work, named after it.
            Dim orders As String = Directory.CreateDirectory(work & "/" & orderDef).FullName
            ' count is the format's column total: 25, 29, 34 or 28 in the rows above.
            Dim fields As String() = Enumerable.Repeat("", count).ToArray()
            ' Field 0 is the order ID and field 6 the country in every format. The description
            ' goes in the column after the part, hence part + 1. The assignments run in order, so
            ' in the last data row, whose price index is 6, the price replaces the country.
            fields(0) = "W100" : fields(6) = "Australia" : fields(cust) = "JSMITH" : fields(part) = "BRK-10" : fields(part + 1) = "Brake pad"
            fields(qty) = "2" : fields(price) = "60"
            ' Wraps the join separator and both ends in q. Quoted rows come out as "a","b" and
            ' bare ones as a|b, on one CRLF-ended line with no header.
            File.WriteAllText(orders & "/order1.csv", q & String.Join(q & sep & q, fields) & q & vbCrLf)
            Dim screen = OpenScreen(store)
            screen.cboOrderDef.SelectedItem = orderDef
            screen.txtOrderImportLocation.Text = orders
            Using New Dialogs() : screen.btnImportOrders.PerformClick() : End Using
            screen.FindForm().Close()
            ' Single fails unless the import produced exactly one order row.
            Dim order = StoreData.Rows(store & "/pbo.mdb", "select SubTotal, SalesTax, Total from Pbstrans where OrderNo = 'W100'")
            ' String.Join lists the row's values in select order: SubTotal, SalesTax, Total.
            Assert.Equal("120 12 132", String.Join(" ", order.Single())) ' 2 x 60, GST 10% on top
        End Sub

        <Fact>
        Public Sub EbayOrderFillsTheFastwayColumns()
            ' No GST settings are changed here; only the shipping export written beside the order
            ' is checked.
            Dim store As String = ReportServiceHost.NewStore("insert into Product (Part, Descr, InStkQty, Price1) values ('BRK-10', 'Brake pad', 4, 60)")
            Dim orders As String = ImportEbayOrder(store)
            ' rows(0) is the export's header, so rows(1) is the order's line.
            Dim rows As String() = File.ReadAllLines(orders & "\Exports\FastWays.csv")
            ' Account_Number .. Suburb, City N/A, Postcode, Phone, Mobile, Email_Address, Special_Instructions_1 ..
            Assert.Equal("JO SMITH,1 MAIN ST,,PERTH,WA,6000,0400111222,,jo@example.com,AU", String.Join(",", rows(1).Split(","c).Skip(2).Take(10)))
        End Sub
    End Class
End Namespace
