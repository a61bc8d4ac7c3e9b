Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' Claims pre-authorisation, authorisation and posting (Capricorn as the bridge's weldarenprocess opens it, CapricornPost as
    ' weldarenpostprocess opens it) against the WeldaRen stand-in.
    <Collection("VeldaLor screens")>
    Public Class ClaimsTests
        Implements IClassFixture(Of ShellFixture)

        Private ReadOnly app As PeachAppCtrl

        Public Sub New(fixture As ShellFixture)
            app = fixture.App
        End Sub

        ' A store with customer C1 and, when asked, this month's invoice IE100 (two lines and freight) billed to it; the claims
        ' service address in pbs2cap.ini.
        Private Function NewStore(withInvoice As Boolean) As String
            Dim store As String = ReportServiceHost.NewStore("insert into Customer (CustCode, Name, ID) values ('C1', 'Jo Smith', 'M123')")
            If withInvoice Then ReportServiceHost.Exec(store & "/pbs.mdb", "update BusInfo set Activated999 = False",
                "insert into Pbstrans (ID, CustCode, Billto, TrnType, Total, DueDate, Salesman, Freight, OrderNo, Name, Area) values ('IE100', 'C1', 'C1', 'IE', 67, Date(), 'AB', 10, 'PO7', 'Jo Smith', 'A1')",
                "insert into Stktrans (ID, Part, [Desc], Supp, TaxPrice) values ('IE100', 'P-1', 'Filter', 2, 22)", "insert into Stktrans (ID, Part, [Desc], Supp, TaxPrice) values ('IE100', 'P-2', 'Belt', 1, 12)")
            File.WriteAllText(store & "/pbs2cap.ini", "http://" & WebHost.Address & "/weldaren/WeldaRenViaWS.asmx" & vbCrLf & "SUP9")
            app.processFunction("storetoken", WebHost.ServerToken())
            Return store
        End Function

        ' A claims service, named in the store's pbs2cap.ini, that approves every claim but answers a posting with postReply,
        ' or, if Nothing, fails it (the server answers 503).
        Private Function FailingPostService(store As String, Optional postReply As String = Nothing) As Net.HttpListener
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start() : Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port : probe.Stop()
            Dim service As New Net.HttpListener
            service.Prefixes.Add("http://127.0.0.1:" & port & "/")
            service.Start()
            File.WriteAllText(store & "/pbs2cap.ini", "http://127.0.0.1:" & port & "/WeldaRenViaWS.asmx" & vbCrLf & "SUP9")
            Threading.Tasks.Task.Run(Sub()
                                         Do While service.IsListening
                                             Dim c = service.GetContext()
                                             Dim body As String = New StreamReader(c.Request.InputStream).ReadToEnd()
                                             Dim reply As String = If(body.Contains("<PreAuth "), "<PreAuthResponse xmlns=""http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/""><PreAuthResult>true</PreAuthResult></PreAuthResponse>",
                                                 If(body.Contains("<PostDoc "), "<PostDocResponse xmlns=""http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/""><PostDocResult>" & postReply & "</PostDocResult></PostDocResponse>",
                                                 "<AuthRequestResponse xmlns=""http://ag1.example/WeldaRenServices/WeldaRenViaWS/ns/""><AuthRequestResult>1</AuthRequestResult><strRtn>&lt;AuthCode&gt;Global=WR9&lt;/AuthCode&gt;</strRtn></AuthRequestResponse>"))
                                             If body.Contains("<PostDoc ") AndAlso postReply Is Nothing Then
                                                 c.Response.StatusCode = 503
                                             Else
                                                 c.Response.ContentType = "text/xml; charset=utf-8"
                                                 Dim bytes = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & reply & "</soap:Body></soap:Envelope>")
                                                 c.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                             End If
                                             c.Response.Close()
                                         Loop
                                     End Sub)
            Return service
        End Function

        Private Function JobDescription(store As String) As String
            Dim db = New Microsoft.Office.Interop.Access.Dao.DBEngine().OpenDatabase(store & "/pbs.mdb")
            Dim rs = db.OpenRecordset("select JobDescription from Pbstrans where ID = 'IE100'")
            JobDescription = rs.Fields(0).Value & ""
            db.Close()
        End Function

        <Fact>
        Public Sub PreAuthorisationIsApproved()
            Dim store As String = NewStore(False)
            Using claim As New Capricorn
                claim.readCommand({"weldarenprocess", store, "False", WebHost.Address, "C1", "0", ""})
                claim.ShowDialog()
                Assert.Equal("Approved", claim.returnResults)
            End Using
        End Sub

        ' The store's server can't be reached, so its reply is an error, not the service address: the setup tab asks for it.
        <Fact>
        Public Sub UnreadServiceAddressOpensTheSetupTab()
            Dim store As String = NewStore(False)
            Using d As New Dialogs(), claim As New Capricorn
                claim.readCommand({"weldarenprocess", store, "False", "127.0.0.1:9", "C1", "0", ""})
                claim.Show()
                Assert.True(Dialogs.Until(Function() d.Texts.Count > 0))
                Assert.Equal({"Enter both, Web Address and CAP SupplierID..."}, d.Texts)
                Assert.Equal(1, CType(claim.Controls(0), VeldaLor.WeldaRen).TabControl1.SelectedIndex)
            End Using
        End Sub

        ' Call type 1: the invoice is authorised, the auth code kept on the transaction and the invoice with all its lines posted.
        <Fact>
        Public Sub InvoiceIsAuthorisedAndPosted()
            Dim store As String = NewStore(True)
            Using d As New Dialogs()
                Assert.Equal("Approved", app.processFunction("weldarenprocess", store & "~False~" & WebHost.Address & "~IE100~1~") & String.Concat(d.Texts))
            End Using
            Assert.Matches("^WeldaRenAuth=WR\d+$", JobDescription(store))
        End Sub

        ' A member without an ID is refused: the screen closes on the error and nothing is kept.
        <Fact>
        Public Sub RefusedAuthorisationKeepsNothing()
            Dim store As String = NewStore(True)
            ReportServiceHost.Exec(store & "/pbs.mdb", "update Customer set ID = ''")
            Using d As New Dialogs()
                Assert.Equal("Error AuthRequestCall", app.processFunction("weldarenprocess", store & "~False~" & WebHost.Address & "~IE100~1~") & String.Concat(d.Texts))
            End Using
            Assert.Equal("", JobDescription(store))
        End Sub

        ' The posting screen lists bill-to C1's unprocessed invoices of the month; Submit authorises and posts them.
        <Fact>
        Public Sub InvoicesArePosted()
            Dim store As String = NewStore(True)
            Using d As New Dialogs(), post As New CapricornPost
                post.readCommand({"weldarenpostprocess", store, "False", WebHost.Address, "C1"})
                post.Show()
                Dim panel As CapricornPostPanel = post.Controls(0)
                Assert.True(Dialogs.Until(Function() panel.dgInv.Rows.Count = 1), String.Join("|", d.Texts))
                panel.btnSubmit.PerformClick()
                Assert.Equal({"Completed... 1 of  1"}, d.Texts)
                Assert.Equal("Sent..", panel.dgInv.Rows(0).Cells("Status").Value)
            End Using
            Assert.Matches("^WeldaRenAuth=WR\d+$", JobDescription(store))
        End Sub

        ' Call type 1, the invoice authorised but its posting refused with a text, answered empty or failed: the screen shows
        ' it declined; the auth is kept.
        <Theory>
        <InlineData("Service busy")>
        <InlineData("")>
        <InlineData(Nothing)>
        Public Sub FailedPostingIsShownDeclined(postReply As String)
            Dim store As String = NewStore(True)
            Using service = FailingPostService(store, postReply), d As New Dialogs(), claim As New Capricorn
                claim.readCommand({"weldarenprocess", store, "False", WebHost.Address, "IE100", "1", ""})
                claim.Show()
                Dim screen = CType(claim.Controls(0), VeldaLor.WeldaRen)
                Assert.True(Dialogs.Until(Function() screen.lblStatus.Text = "Declined"), screen.lblStatus.Text)
            End Using
            Assert.Matches("^WeldaRenAuth=WR9$", JobDescription(store))
        End Sub

        ' The posting screen with the same service: the failure shows on the invoice's row and the run completes.
        <Fact>
        Public Sub FailedPostingShowsOnTheInvoice()
            Dim store As String = NewStore(True)
            Using service = FailingPostService(store), d As New Dialogs(), post As New CapricornPost
                post.readCommand({"weldarenpostprocess", store, "False", WebHost.Address, "C1"})
                post.Show()
                Dim panel As CapricornPostPanel = post.Controls(0)
                Assert.True(Dialogs.Until(Function() panel.dgInv.Rows.Count = 1), String.Join("|", d.Texts))
                panel.btnSubmit.PerformClick()
                Assert.Equal({"Completed... 0 of  1"}, d.Texts)
                Assert.StartsWith("!", CStr(panel.dgInv.Rows(0).Cells("Status").Value))
            End Using
        End Sub
    End Class
End Namespace
