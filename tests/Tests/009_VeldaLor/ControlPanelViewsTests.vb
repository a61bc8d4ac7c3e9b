' Drives the VeldaLor control panel's views on a made-up store and checks what each view saves or
' produces. A view opens either through the "controlpanel" bridge call or from the toolbar. Work
' starts a timer before the blocking open call. Once a CtrlPanel is visible, the timer checks the
' view's layout, runs the test's actions on it, then closes the dialog so the open call can
' return. An exception raised inside the timer is held and rethrown after the open call returns.
Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' The control panel's jobs as the v12 page opens them (bridge "controlpanel": server~data folder~view~user) or from the
    ' toolbar, on made-up store data through the web host; the modal dialog is worked by the user's clicks from a timer.
    <Collection("VeldaLor screens")>
    Public Class ControlPanelViewsTests
        Implements IClassFixture(Of ShellFixture)

        ''' <summary>
        ''' Shared through the fixture with the other test classes, so settings and events one test
        ''' leaves behind stay on this same app instance.
        ''' </summary>
        Private ReadOnly app As PeachAppCtrl
        ''' <summary>
        ''' Events collected by the fixture build up across tests, so tests count matches before and
        ''' after they act rather than expecting a fixed total.
        ''' </summary>
        Private ReadOnly events As List(Of String)
        ''' <summary>
        ''' xUnit builds a new instance of the class for each test, so every test gets its own store
        ''' folder seeded by these statements.
        ''' </summary>
        Private ReadOnly store As String = ReportServiceHost.NewStore(
            "update Info set Name='Acme Parts', PbsDate=#10/Mar/2026#",
            "insert into Customer (CustCode, Name, Total, [Current]) values ('C1', 'Jo Smith', 0, 0)",
            "insert into Supplier (SuppCode, Name) values ('S1', 'Parts Co')",
            "insert into Product (Part, Descr, InStkQty, Price1) values ('P1', 'Oil filter', 4, 12.5)")

        Public Sub New(fixture As ShellFixture)
            app = fixture.App
            events = fixture.Events
            ' The store keeps its transactions in pbo.mdb (BusInfo.Activated999).
            ReportServiceHost.Exec(store & "/pbo.mdb", "insert into Pbstrans (ID, CustCode, Billto, [Date], DueDate, InvNo, Total, UnPaid) values ('IE1', 'C1', 'C1', #05/Mar/2026#, #05/Mar/2026#, '1001', 150, 150)")
            ' Hands the app the web host's server token before any view talks to the host.
            app.processFunction("storetoken", WebHost.ServerToken())
        End Sub

        ' Opens the panel by the given action; once it shows, the user works the view (message boxes answered Yes), then it closes.
        Private Sub Work(Of T As Control)(open As Action, act As Action(Of T))
            ' The timer keeps ticking while the dialog stays open; this flag makes the test's
            ' actions run on the first tick that finds the panel and never again.
            Dim acted As Boolean = False
            ' Holds a failure from inside the timer so it can be rethrown on the test's own call
            ' stack once the open call has returned.
            Dim failed As Exception = Nothing
            ' A WinForms timer ticks on the UI thread while the modal dialog pumps messages, so
            ' the test's actions run while the open call is still blocked.
            Dim tick As New Timer With {.Interval = 200}
            AddHandler tick.Tick, Sub()
                                      ' Until a visible CtrlPanel exists, each tick returns and
                                      ' waits for the next one.
                                      Dim f = Application.OpenForms.OfType(Of CtrlPanel).FirstOrDefault(Function(x) x.Visible)
                                      If f Is Nothing OrElse acted Then Return
                                      acted = True
                                      Try
                                          ' First() throws if the panel holds no control of type
                                          ' T, which lands in failed and fails the test.
                                          Dim view As T = f.pnlCtrlPanel.Controls.OfType(Of T).First()
                                          ' what the screen shows: the whole view within its panel, the panel within the dialog
                                          Assert.True(f.pnlCtrlPanel.ClientRectangle.Contains(view.Bounds) And f.ClientRectangle.Contains(f.pnlCtrlPanel.Bounds), view.Bounds.ToString & f.pnlCtrlPanel.Bounds.ToString)
                                          act(view)
                                      Catch ex As Exception
                                          failed = ex
                                      End Try
                                      Dialogs.Until(Function() False, 1) ' the job's last calls to the screen
                                      ' While the dialog's Tag reads "Processing" it is left open;
                                      ' otherwise it is closed so the blocking open call returns.
                                      If f.Visible And f.Tag <> "Processing" Then f.Close()
                                  End Sub
            Using d As New Dialogs()
                tick.Start()
                ' Blocks until the dialog closes, which is why the timer must already be running.
                open()
                tick.Stop()
                ' The held failure is reported ahead of the acted check, so the test shows the
                ' real cause.
                If failed IsNot Nothing Then Throw failed
                ' Stays false only if no visible CtrlPanel ever appeared while the open call ran.
                Assert.True(acted)
            End Using
        End Sub

        ''' <summary>
        ''' Calls the protected OnClick through reflection. This raises Click on controls such as
        ''' labels and picture boxes, which have no PerformClick.
        ''' </summary>
        Private Shared Sub Click(c As Control)
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
        End Sub

        Private Sub Bridge(Of T As Control)(view As String, act As Action(Of T))
            ' The bridge command is four tilde-joined parts: the web host's address, the store
            ' folder, the view's name and the user.
            Work(Of T)(Sub() app.processFunction("controlpanel", WebHost.Address & "~" & store & "~" & view & "~joe"), act)
        End Sub

        <Fact>
        Public Sub OptionsPrinterAndCpuSettingAreSavedAndReadBack()
            ' Opens Options from the toolbar image rather than the bridge.
            Dim setup As Action = Sub() Click(app.imgSetup)
            Try
                Work(Of Options)(setup, Sub(opt)
                                            ' The third cell of the first row holds the printer;
                                            ' the getprinternames check below reads it back as the
                                            ' "IE|Customer Invoice" entry.
                                            opt.dgPrinters.Rows(0).Cells(2).Value = "Office"
                                            opt.chkShowCPU.Checked = True
                                            opt.btnSave.PerformClick()
                                        End Sub)
                Assert.Contains("IE|Customer Invoice|Office", app.processFunction("getprinternames", ""))
                ' A second open has to load the printer and CPU settings again from what the first
                ' save wrote.
                Work(Of Options)(setup, Sub(opt)
                                            Assert.True(opt.chkShowCPU.Checked)
                                            Assert.Equal(19, opt.dgPrinters.Rows.Count)
                                            opt.btnCancel.PerformClick()
                                        End Sub)
            Finally
                ' Removes the settings files in the store folder even when an assertion fails, so
                ' later tests start without a saved printer or CPU setting.
                File.Delete(GlobalSettings.storeFolder & "\pbsprint.ini")
                File.Delete(GlobalSettings.storeFolder & "\showcpu.ini")
            End Try
        End Sub

        <Fact>
        Public Sub OptionsOpenedFromTheBridgeClearsTheCache()
            ' Counts the reload events seen so far, because the shared event list already holds
            ' those from earlier tests.
            Dim reloads As Integer = events.Where(Function(e) e = "VeldaLor:repair:Reload Required").Count()
            Bridge(Of Options)("options", Sub(opt) Click(opt.lblClearCache))
            Assert.Equal(reloads + 1, events.Where(Function(e) e = "VeldaLor:repair:Reload Required").Count())
        End Sub

        <Fact>
        Public Sub GenerateStatisticsRecalculatesCustomerBalances()
            Dim status As String = ""
            Bridge(Of GenerateStats)("genstats", Sub(gs)
                                                     ' The Start button is disabled while the view loads,
                                                     ' so the test waits before clicking it.
                                                     Assert.True(Dialogs.Until(Function() gs.btnStart.Enabled))
                                                     gs.btnStart.PerformClick()
                                                     ' Either a finish text or an error status ends the
                                                     ' wait; "> """ is a string comparison that holds for
                                                     ' any non-empty text, with up to 120 given as the
                                                     ' wait.
                                                     Assert.True(Dialogs.Until(Function() gs.lblFinish.Text > "" Or gs.lblStatus.Text.StartsWith("Error"), 120))
                                                     status = gs.lblStatus.Text
                                                 End Sub)
            Assert.Equal("Completed...", status)
            ' The customer was seeded with a Total of 0, and its one transaction in pbo.mdb has
            ' 150 unpaid, so the recalculation should give 150.
            Assert.Equal(150.0, CDbl(StoreData.Rows(store & "/pbs.mdb", "select Total from Customer where CustCode='C1'")(0)(0)))
        End Sub

        <Fact>
        Public Sub NewPeriodRunsItsStagesAndTheLicenceRefreshIsRefused()
            Dim status As String = ""
            ReportServiceHost.Exec(store & "/pbs.mdb", "update BusInfo set PBSCustCode = 'ACME1'") ' so the refresh asks the licence server
            Bridge(Of NewPeriod)("eom", Sub(np)
                                            ' Waits until the backup folder list has an entry
                                            ' beyond the first one selected, as well as for Start
                                            ' to enable.
                                            Assert.True(Dialogs.Until(Function() np.btnStart.Enabled And np.cmbBackupFolder.SelectedIndex > 0))
                                            np.txtPassword.Text = "NEWPERIOD"
                                            ' Leaves the re-index stage out of this run.
                                            np.chkReIndexDB.Checked = False
                                            np.btnStart.PerformClick()
                                            Assert.True(Dialogs.Until(Function() np.lblFinish.Text > "" Or np.lblStatus.Text.StartsWith("Error"), 180))
                                            status = np.lblStatus.Text
                                        End Sub)
            Assert.Equal("New Period Completed...", status)
            ' The new period keeps a copy of pbs.mdb in a folder under the store named for the
            ' month, here "March".
            Assert.True(File.Exists(Path.Combine(store, "March", "pbs.mdb")))
        End Sub

        <Fact>
        Public Sub WorkstationBackupCopiesTheDatabases()
            ' A fresh temporary folder, so the one file found later can only come from this run.
            Dim folder As String = Path.Combine(Path.GetTempPath(), "wsbackup-" & Guid.NewGuid.ToString("N"))
            Dim status As String = ""
            Bridge(Of ClientFromServerCopy)("backuptoworkstation", Sub(w)
                                                                       w.localBackupFolder = folder ' (else the program's own folder)
                                                                       w.btnConnect.PerformClick()
                                                                       ' With the USB copy off, the backup goes only to the
                                                                       ' local folder set above.
                                                                       w.chkUSBCopy.Checked = False
                                                                       w.btnStart.PerformClick()
                                                                       Assert.True(Dialogs.Until(Function() w.lblFinish.Text > "" Or w.lblStatus.Text.StartsWith("Error"), 60))
                                                                       status = w.lblStatus.Text
                                                                   End Sub)
            Assert.Equal("Completed...", status)
            ' The copy is encrypted (.edb: its bytes reversed) unless the user may turn that off.
            Dim copy() As Byte = File.ReadAllBytes(Directory.GetFiles(folder, "pbs.edb", SearchOption.AllDirectories).Single())
            Array.Reverse(copy)
            Assert.Equal(File.ReadAllBytes(store & "/pbs.mdb"), copy)
        End Sub

        ' The transfers go to the settings FileUploadUrl/FileDownloadUrl as the program has them: the web host on its default port
        ' 8080 (in the test runner's application domain Mono reads no .config file for them); the dates come in the runner's en-AU.
        <Fact>
        Public Sub RemoteFileManagerUploadsAndDownloadsThroughTheWebHost()
            Dim local As String = Path.Combine(Path.GetTempPath(), "rfm-" & Guid.NewGuid.ToString("N"))
            ' PEACH_RUN, when set, names the web root; otherwise it is the run/web folder under
            ' ReportServiceHost.Root. Uploads to this remote folder land in its Customer folder.
            Dim served As String = If(Environment.GetEnvironmentVariable("PEACH_RUN"), ReportServiceHost.Root & "/run/web") & "/sites/peachonline/Customer"
            Directory.CreateDirectory(local)
            Directory.CreateDirectory(served)
            ' A unique file name keeps this file apart from any others in the served folder, so
            ' the Single lookup below finds exactly one row.
            Dim name As String = "spec-" & Guid.NewGuid.ToString("N") & ".txt"
            File.WriteAllText(Path.Combine(local, name), "torque 40Nm")
            Try
                Bridge(Of RemoteFileManager)("remotefilemanager", Sub(rfm)
                                                                      rfm.btnConnect.PerformClick()
                                                                      rfm.cmbRemoteFolder.SelectedItem = "Customer Specs & Attachments"
                                                                      rfm.lblLocalFolderPath.Text = local
                                                                      ' The local grid lists files only after a refresh,
                                                                      ' so the test clicks refresh once the path is set.
                                                                      Click(rfm.picRefreshLocal)
                                                                      ' The local folder was made fresh for this test, so
                                                                      ' its only row is the spec file.
                                                                      rfm.dgvLocalFiles.Rows(0).Cells("LocalFileSelected").Value = True
                                                                      rfm.btnUpload.PerformClick()
                                                                      Assert.True(Dialogs.Until(Function() File.Exists(Path.Combine(served, name))))
                                                                      ' Deleting the local copy means the file can only
                                                                      ' reappear through the download.
                                                                      File.Delete(Path.Combine(local, name))
                                                                      ' Setting SelectedItem to the value it already holds
                                                                      ' raises no change event, so the test first moves to
                                                                      ' another entry and then back, which reloads the
                                                                      ' remote list with the new upload.
                                                                      rfm.cmbRemoteFolder.SelectedIndex = 0
                                                                      rfm.cmbRemoteFolder.SelectedItem = "Customer Specs & Attachments"
                                                                      Dim row = rfm.dgvRemoteFiles.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("RemoteFileName").Value) = name)
                                                                      row.Cells("RemoteFileSelected").Value = True
                                                                      rfm.btnDownLoad.PerformClick()
                                                                      Assert.True(Dialogs.Until(Function() File.Exists(Path.Combine(local, name))))
                                                                  End Sub)
            Finally
                ' Removes the uploaded file from the served folder whatever the outcome; the local
                ' temporary folder is left in place.
                File.Delete(Path.Combine(served, name))
            End Try
            ' Checks the content after the download, so the file made a round trip intact.
            Assert.Equal("torque 40Nm", File.ReadAllText(Path.Combine(local, name)))
        End Sub
    End Class
End Namespace
