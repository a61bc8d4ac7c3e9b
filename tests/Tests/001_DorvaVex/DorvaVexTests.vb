' Drives the sync program's forms in-process and checks their text boxes and the store's
' databases. Each test makes a store with SyncStore.Make and may change its databases with
' DataFolder.Exec. Open then logs in through SyncStore.Login, which moves the current directory
' into the store's folder and leaves the main form as the project's default instance. Controls are
' clicked through the protected OnClick method, long jobs are awaited by polling a status text
' with Dialogs.Until, and message boxes raised inside a Dialogs scope are collected in its Texts.
' The default form instances and the current directory are shared, so the xUnit collection keeps
' these tests from running alongside the control-panel tests.
Imports System.Reflection

' 001: the sync program from its login form, against the sync server stand-in on the web host.
<Collection("001 and 003 forms")>
Public Class DorvaVexTests

    ''' <summary>
    ''' Control.OnClick is protected, so reflection is the only way to raise Click on controls
    ''' without PerformClick, such as PictureBox and RadioButton. The handler runs on the test
    ''' thread before this returns.
    ''' </summary>
    Private Shared Sub Click(c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ' Logs in to a new store and returns the main form (its first-start hint answered).
    Private Shared Function Open(dir As String) As DorvaVex.DorvaVex
        ' The scope answers any dialog the login raises, so a failed login cannot block the test
        ' waiting for a click.
        Using d As New Dialogs()
            SyncStore.Login(dir)
        End Using
        ' My.Forms returns the live instance, or builds a new one if the form was never opened or
        ' has been closed. A failed login therefore yields a form that is not visible, which the
        ' tests check through Visible.
        Return DorvaVex.My.MyProject.Forms.DorvaVex
    End Function

    <Fact>
    Public Sub Login_ConnectsAndOpensTheStore()
        Dim dir As String = SyncStore.Make()
        Dim f = Open(dir)
        Assert.True(f.Visible)
        ' The title joins the store code typed at login ("S1") with the Info name Make wrote
        ' ("Test Store"). The typed store name "store one" does not appear in it.
        Assert.Equal("S1 - Test Store", f.txtCompanyName.Text)
        ' Login sets the server location to the store's folder, so the server's statistics
        ' database sits beside the store's files.
        Assert.Equal("S1", CStr(StoreData.Rows(dir & "/bradezastats.mdb", "SELECT StoreCode FROM Customer")(0)(0)))
        f.Close()
    End Sub

    <Fact>
    Public Sub Login_WrongAccessPassword_IsRefused()
        Using d As New Dialogs()
            ' Unlike Open, this keeps the login form Login returns. A refused login leaves that
            ' form up and raises exactly one dialog.
            Dim l = SyncStore.Login(SyncStore.Make(), "wrong")
            Assert.Equal({"Bing Bong... wrong password..."}, d.Texts)
            Assert.True(l.Visible)
            l.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Login_StoreWithoutAPbzDate_OpensTheStore()
        Dim dir As String = SyncStore.Make()
        ' Make always writes a LastDate, so it is cleared here to reach the case with no date at
        ' all.
        DataFolder.Exec(dir & "/pbz.mdb", "UPDATE Info SET LastDate = NULL")
        Dim f = Open(dir)
        Assert.True(f.Visible)
        f.Close()
    End Sub

    <Fact>
    Public Sub FullSync_OptimisesAndDownloadsTheReferenceFile_AndImportsItsCoreParts()
        Dim dir As String = SyncStore.Make()
        ' The rebuild drops the store's own supplier's rows.
        DataFolder.Exec(dir & "/pbsref.mdb", "INSERT INTO RefPart (Part, MfgCode) VALUES ('OLD-1', 'AB')", "INSERT INTO RefPart (Part, MfgCode) VALUES ('ZZ-1', 'ZZ')")
        Dim f = Open(dir)
        Click(f.radFullSync)
        ' Choosing a full sync ticks the Optimise box by itself.
        Assert.True(f.chkOptimise.Checked)
        Using d As New Dialogs()
            ' Update only opens the terms panel. Nothing runs until the terms are ticked and the
            ' panel's Start button is clicked.
            Click(f.btnUpdate)
            Assert.True(f.pnlTerms.Visible)
            ' The terms panel's Start button lies inside the window as it opens.
            Dim start As Rectangle = f.RectangleToClient(f.btnTermsUpdate.RectangleToScreen(f.btnTermsUpdate.ClientRectangle))
            Assert.True(f.ClientRectangle.Contains(start), start.ToString & " outside " & f.ClientSize.ToString)
            f.chkTerms.Checked = True
            Click(f.btnTermsUpdate)
            ' A failed step puts "!" at the start of the status, so the wait ends on failure as
            ' well as on success, and a timeout reports whatever status was last shown.
            Assert.True(Dialogs.Until(Function() f.txtCurrentProcess.Text.Contains("Completed") Or f.txtCurrentProcess.Text.StartsWith("!"), 60), f.txtCurrentProcess.Text)
        End Using
        Assert.Equal(" Completed...", f.txtCurrentProcess.Text)
        ' OLD-1 is gone and exactly three rows carry the store's supplier code AB, all from the
        ' download.
        Assert.Equal(3, StoreData.Rows(dir & "/pbsref.mdb", "SELECT Part FROM RefPart WHERE MfgCode = 'AB'").Count)
        ' ZZ-1 belongs to another supplier, so it survives the rebuild.
        Assert.Equal(1, StoreData.Rows(dir & "/pbsref.mdb", "SELECT Part FROM RefPart WHERE Part = 'ZZ-1'").Count)
        Assert.True(IO.File.Exists(dir & "/Pbsref.cpy"))
        ' HOSE-10 comes from Make, and SPADE-1 and TAP-12 are imported as core parts.
        Assert.Equal({"HOSE-10", "SPADE-1", "TAP-12"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT Part FROM Product ORDER BY Part").Select(Function(r) CStr(r(0))))
        ' Update is enabled again once the sync ends, ready for the next run.
        Assert.True(f.btnUpdate.Enabled)
        ' The server's row for the store holds the sync's date and duration.
        Dim stats = StoreData.Rows(dir & "/bradezastats.mdb", "SELECT LastActualSyncDate, LastDuration FROM Customer")(0)
        Assert.Equal(Today, CDate(stats(0)))
        Assert.False(IsDBNull(stats(1)))
        f.Close()
    End Sub

    <Fact>
    Public Sub FullSync_StoreWithoutProducts_ImportsItsCoreParts()
        Dim dir As String = SyncStore.Make()
        ' With the Product table empty, the core-part import still has to add all three parts.
        DataFolder.Exec(dir & "/pbs.mdb", "DELETE FROM Product")
        Dim f = Open(dir)
        Click(f.radFullSync)
        Using d As New Dialogs()
            Click(f.btnUpdate)
            f.chkTerms.Checked = True
            Click(f.btnTermsUpdate)
            Assert.True(Dialogs.Until(Function() f.txtCurrentProcess.Text.Contains("Completed") Or f.txtCurrentProcess.Text.StartsWith("!"), 60), f.txtCurrentProcess.Text)
        End Using
        Assert.Equal({"HOSE-10", "SPADE-1", "TAP-12"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT Part FROM Product ORDER BY Part").Select(Function(r) CStr(r(0))))
        f.Close()
    End Sub

    <Fact>
    Public Sub FullSync_DownloadFails_ShowsTheErrorAndLetsTheUserTryAgain()
        Dim dir As String = SyncStore.Make()
        Dim f = Open(dir)
        ' The sync server stops answering after the login.
        DorvaVex.Share.HostIP = "127.0.0.1:1"
        Using d As New Dialogs()
            Click(f.btnUpdate)
            f.chkTerms.Checked = True
            Click(f.btnTermsUpdate)
            ' Only the failure prefix ends this wait, and the limit is 30 here rather than 60.
            Assert.True(Dialogs.Until(Function() f.txtCurrentProcess.Text.StartsWith("!"), 30), f.txtCurrentProcess.Text)
        End Using
        ' The error text names the stage that failed, here the download.
        Assert.StartsWith("!Downloading - ", f.txtCurrentProcess.Text)
        ' The button is back on, so the user can try again.
        Assert.True(f.btnUpdate.Enabled)
        f.Close()
    End Sub

    <Fact>
    Public Sub Optimise_ReferenceFileLacksATable_FailsAndLeavesTheFileClosed()
        Dim dir As String = SyncStore.Make()
        ' With one table missing, optimising the reference file has to fail.
        DataFolder.Exec(dir & "/pbsref.mdb", "DROP TABLE Category")
        Dim f = Open(dir)
        Using d As New Dialogs()
            ' The method is called directly, with no sync around it, and reports failure by
            ' returning False.
            Assert.False(f.optimiseRefFile())
        End Using
        ' The program's open files, as the system lists them.
        Dim p As Process = Process.Start(New ProcessStartInfo("ls", "-l /proc/" & Process.GetCurrentProcess.Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Each entry under /proc/<pid>/fd is a link to a file this process holds open. The file
        ' not appearing there shows its connection was closed even though optimising failed.
        Assert.DoesNotContain(dir & "/pbsref.mdb", p.StandardOutput.ReadToEnd(), StringComparison.OrdinalIgnoreCase)
        ' Standard output is read to the end before waiting. Waiting first could stall the child
        ' once the pipe's buffer is full.
        p.WaitForExit()
        f.Close()
    End Sub

    <Fact>
    Public Sub FullSync_ShortLineInTheReferenceFile_ContinuesWithTheNextLines()
        Dim dir As String = SyncStore.Make()
        ' The reference file as extracted from the download: its second line lacks the date field.
        IO.File.WriteAllLines(dir & "/PeachPro.txt", {"MfgCode|MfgName|GroupNo|SubGroup|Category|SubCategory|Part|BarCode|Descr|Brand|Supplier|SuppCode|BuyingGroupNo|BuyingGroupName|Cost|Price|MinLevel|MaxLevel|HSC|KitPart|UnitSize|PackSize|TBATS|DateUpdated",
                                                      "G1|GARDEN|G1|HOSE|HOSES|OEM100|HOSE-10|9300000000101|Garden hose 10m|Flora|AB SUPPLIES|AB|ABLOG|AB Logistics|12.50|24.95|1|4||||1|1",
                                                      "G1|GARDEN|G1|HOSE|FITTINGS|OEM101|TAP-12|9300000000118|Tap fitting 12mm|Flora|AB SUPPLIES|AB|ABLOG|AB Logistics|2.10|4.95|2|10||||1|1|01/03/2024"})
        Dim f = Open(dir)
        Using d As New Dialogs()
            ' ProcessUpdate works on the PeachPro.txt already in the folder, so no download takes
            ' place.
            f.ProcessUpdate(True)
            ' The HOSE-10 line has 23 fields against the header's 24, and the program asks whether
            ' to continue. The dialog scope answers that question.
            Assert.EndsWith(". Continue ?", d.Texts(0))
        End Using
        Assert.Equal(" Completed...", f.txtCurrentProcess.Text)
        ' Only TAP-12 arrives, because the short HOSE-10 line is skipped. Make adds no RefPart
        ' rows, so nothing else carries AB.
        Assert.Equal({"TAP-12"}, StoreData.Rows(dir & "/pbsref.mdb", "SELECT Part FROM RefPart WHERE MfgCode = 'AB'").Select(Function(r) CStr(r(0))))
        ' The SyncDate row takes TAP-12's date "01/03/2024", read day first as 1 March 2024.
        Assert.Equal(#3/1/2024#, CDate(StoreData.Rows(dir & "/pbsref.mdb", "SELECT DateUpdated FROM RefPart WHERE OEM = 'SyncDate'")(0)(0)))
        f.Close()
    End Sub

    <Fact>
    Public Sub Login_WithoutSyncAndSales_OpensOnlyReportsAndAdvanced()
        Dim dir As String = SyncStore.Make()
        ' Prepare has to run first so that the settings path on the next line resolves inside this
        ' store's folder, the new current directory.
        SyncStore.Prepare(dir)
        ' The login's saved settings, both jobs unticked.
        IO.File.WriteAllLines("\Pbsvb\ABSync\DorvaVexConnect.pbs", {dir, "AB", "S1", "Store One", WebHost.Address, dir, "False", "False", "absync"})
        Dim f = Open(dir)
        ' Exactly these two tabs remain, in this order. The two job tabs are removed from the
        ' control.
        Assert.Equal({f.TabPage2, f.TabPage4}, f.TabControl1.TabPages.Cast(Of TabPage)())
        f.Close()
        ' The removed tabs close with the form, not later on Mono's finalizer thread, which can't free their drawing.
        f.TabPage1.Dispose()
        f.TabPage3.Dispose()
    End Sub

    <Fact>
    Public Sub SendSales_TwoDaysArriveAtTheSyncServer()
        Dim dir As String = SyncStore.Make()
        ' Two sales, on 10 and 11 March, both inside the period chosen below.
        StoreData.AddSale(dir, "IE100", "10/Mar/2024", 1, "T1", 120, 45, 2, 50)
        StoreData.AddSale(dir, "IE101", "11/Mar/2024", 2, "CASH", 30, 10, 1, 25)
        Dim f = Open(dir)
        f.radReportPeriod.Checked = True
        ' The chosen period covers all of March 2024.
        f.pckFromDate.Value = #3/1/2024#
        f.pckToDate.Value = #3/31/2024#
        Click(f.btnSendSales)
        Assert.Contains(">>>> Completed Process...", f.txtStatus.Text)
        Dim sent = StoreData.Rows(dir & "/bradezastats.mdb", "SELECT InvNo, [Date] FROM DetailTrans ORDER BY InvNo")
        Assert.Equal({"IE100", "IE101"}, sent.Select(Function(r) CStr(r(0))))
        ' The first invoice's date, written "10/Mar/2024", reaches the server as 10 March.
        Assert.Equal(#3/10/2024#, CDate(sent(0)(1)))
        f.Close()
    End Sub

    <Fact>
    Public Sub Options_SavedOnCloseAndLoadedOnStart()
        Dim dir As String = SyncStore.Make()
        Dim f = Open(dir)
        ' The option starts ticked in a new store.
        Assert.True(f.chkPriceF.Checked)
        f.chkPriceF.Checked = False
        ' Closing the form is what saves the options.
        f.Close()
        ' The closed default form is replaced by a new instance, so the value can only come from
        ' what was saved.
        f = Open(dir)
        Assert.False(f.chkPriceF.Checked)
        f.Close()
    End Sub

    ' Clicks the control; once the dialog it opens is up, reads it and closes it.
    Private Shared Function Shown(Of T As Form)(c As Control, read As Func(Of T, String)) As String
        Dim seen As String = Nothing
        Dim tick As New Timer With {.Interval = 100}
        AddHandler tick.Tick, Sub()
                                  Dim dlg As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                  If dlg IsNot Nothing AndAlso dlg.Visible Then
                                      tick.Stop()
                                      seen = read(dlg)
                                      dlg.Close()
                                  End If
                              End Sub
        tick.Start()
        Click(c)
        tick.Stop()
        Return seen
    End Function

    <Fact>
    Public Sub PriceF_IsReachedFromItsButton_AndAboutShowsTheVersion()
        Dim f = Open(SyncStore.Make())
        Assert.Equal("Update", Shown(Of DorvaVex.PriceF)(f.btnAssignPriceF, Function(p) p.btnUpdatePriceFTick.Text))
        ' Clicking the picture opens the about box, which has to show Share.Version.
        Assert.Equal(DorvaVex.Share.Version, Shown(Of DorvaVex.AboutBox)(f.PictureBox1, Function(a) a.lblVersionDate.Text))
        f.Close()
    End Sub

    <Fact>
    Public Sub ServerSettings_UnlockOnlyWithTheTypedWord()
        ' The login form's default instance is shown without Prepare, because only the password
        ' box is used.
        Dim l As DorvaVex.Login = DorvaVex.My.MyProject.Forms.Login
        l.Show()
        ' A shorter word in lower case keeps the server settings locked.
        l.txtPwd.Text = "pbsadmi"
        Assert.False(l.gbServerSettings.Enabled)
        l.txtPwd.Text = "PBSADMIN"
        Assert.True(l.gbServerSettings.Enabled)
        l.Close()
    End Sub
    <Fact>
    Public Sub PickAStore_FillsTheLoginFromMultistoreIni()
        Dim dir As String = SyncStore.Make()
        SyncStore.Prepare(dir)
        ' Each line holds name|code|folder|supplier code. The supplier code keeps its case, as the
        ' check below shows.
        IO.File.WriteAllLines("C:\Pbsvb\ABSync\multistore.ini", {"North|N1|/srv/north|AB", "South|S2|" & dir & "|ab"})
        Dim l As DorvaVex.Login = DorvaVex.My.MyProject.Forms.Login
        l.Show()
        ' DoEvents lets the form's start-up work run, which reads the file and shows the store
        ' picker.
        Application.DoEvents()
        Assert.True(l.pnlMulti.Visible)
        l.cboMultiStore.SelectedIndex = 1
        Assert.Equal({"South", "S2", dir, "ab"}, {l.txtStoreName.Text, l.txtStoreCode.Text, l.txtMDBLocation.Text, l.txtSuppCode.Text})
        l.Close()
    End Sub
    <Fact>
    Public Sub PickAStore_BlankLineInMultistoreIni_FillsTheChosenStore()
        Dim dir As String = SyncStore.Make()
        SyncStore.Prepare(dir)
        ' A blank first line is followed by the one real store.
        IO.File.WriteAllLines("C:\Pbsvb\ABSync\multistore.ini", {"", "South|S2|" & dir & "|ab"})
        Dim l As DorvaVex.Login = DorvaVex.My.MyProject.Forms.Login
        l.Show()
        Application.DoEvents()
        ' Index 0 gives South, so the blank line adds no entry to the list.
        l.cboMultiStore.SelectedIndex = 0
        Assert.Equal({"South", "S2", dir, "ab"}, {l.txtStoreName.Text, l.txtStoreCode.Text, l.txtMDBLocation.Text, l.txtSuppCode.Text})
        l.Close()
    End Sub

    ' The sync server's parts file, made from the stand-in's schema in the folder the server location names, and its rows.
    Private Shared Sub PartsFile(dir As String, ParamArray sql As String())
        Process.Start(New ProcessStartInfo("sh", "-c ""sqlite3 '" & dir & "/bradezaparts.mdb' < '" & DataFolder.Root & "/stubs/SyncServer/bradezaparts.sql'""") With {.UseShellExecute = False}).WaitForExit()
        DataFolder.Exec(dir & "/bradezaparts.mdb", sql)
    End Sub

    <Fact>
    Public Sub ImportSuppliers_AddsOnlyTheSyncServersNewSuppliers()
        Dim dir As String = SyncStore.Make()
        ' The store already has AB under another name, and ZZ is new to it.
        PartsFile(dir, "INSERT INTO Supplier VALUES ('AB', 'Other Name', 'ON')", "INSERT INTO Supplier VALUES ('ZZ', 'Zed Tools', 'ZT')")
        Dim f = Open(dir)
        Using d As New Dialogs()
            Click(f.btnImportSuppliers)
        End Using
        ' AB keeps the store's name. ZZ is added with its name followed by the third column in
        ' brackets, for example "Zed Tools (ZT)".
        Assert.Equal({"AB Supplies", "Zed Tools (ZT)"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT Name FROM Supplier ORDER BY SuppCode").Select(Function(r) CStr(r(0))))
        f.Close()
    End Sub

    <Fact>
    Public Sub CatalogueOrderExport_WritesATabFile()
        Dim dir As String = SyncStore.Make()
        Dim f = Open(dir)
        Using d As New Dialogs()
            Click(f.btnCatOrdForm)
            ' The first dialog reports the export's completion.
            Assert.StartsWith("Catalogue Order Export Completed.", d.Texts(0))
        End Using
        ' The program's drive-letter path is read as a name inside the store's folder, the current
        ' directory that Prepare set.
        Dim lines As String() = IO.File.ReadAllLines(dir & "/C:\APCatalogExport\Catalogue Order Report.txt")
        Assert.Equal("SI" & vbTab & "Barcode" & vbTab & "SOH" & vbTab & "AvgMthSale", lines(0))
        ' The first data row starts with OEM100, HOSE-10's OEM from Make, so the SI column holds
        ' the OEM code.
        Assert.StartsWith("OEM100" & vbTab, lines(1))
        f.Close()
    End Sub
    <Fact>
    Public Sub PostDownloadedChangesOnly_AfterTheTypedWord()
        Dim dir As String = SyncStore.Make()
        ' A core reference row for TAP-12, which is not yet a product in the store.
        DataFolder.Exec(dir & "/pbsref.mdb", "INSERT INTO RefPart (MfgCode, OEM, Part, Profile, Status) VALUES ('AB', 'OEM101', 'TAP-12', 'CORE', 'STK')")
        Dim f = Open(dir)
        ' Typed supplies the word the program asks for, so the hidden process goes ahead.
        Using d As New Dialogs() With {.Typed = "skip"}
            ' The hidden entry sits behind a double-click, raised the same way Click raises
            ' OnClick.
            GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.PictureBox2, {EventArgs.Empty})
            Assert.StartsWith("This process will only post the changes", d.Texts(1))
        End Using
        Assert.Equal(" Completed...", f.txtCurrentProcess.Text)
        ' TAP-12 is posted as a product from the reference data alone, without any download.
        Assert.Equal({"HOSE-10", "TAP-12"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT Part FROM Product ORDER BY Part").Select(Function(r) CStr(r(0))))
        f.Close()
    End Sub
    <Fact>
    Public Sub ImportGroupsAndSubgroups_FromTheSyncServersParts()
        Dim dir As String = SyncStore.Make()
        ' g1 has a lower-case code. G2 has an empty subgroup. The Subgroup row supplies HOSE10
        ' with a discount letter.
        PartsFile(dir, "INSERT INTO Product VALUES ('g1', 'GARDEN', 'hose', 'HOSES')", "INSERT INTO Product VALUES ('G2', 'TOOLS', '', 'NONE')",
                  "INSERT INTO Subgroup VALUES ('HOSE10', 'Hoses', 'B')")
        Dim f = Open(dir)
        f.radGrpAndSubgroup.Checked = True
        f.chkMatrix.Checked = True
        Using d As New Dialogs()
            Click(f.btnImportGroups)
        End Using
        ' Only G1 arrives, its code upper-cased and its name changed from "GARDEN" to "Garden". G2
        ' brings no group.
        Assert.Equal({"G1|Garden"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT Code, Name FROM [Group]").Select(Function(r) r(0) & "|" & r(1)))
        Assert.Equal({"HOSE|Hoses"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT Code, Name FROM SubGroup").Select(Function(r) r(0) & "|" & r(1)))
        ' Because chkMatrix is ticked, the import also writes a price-matrix row for customer
        ' ABMATRIX.
        Assert.Equal({"HOSE10|HOSE|B"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT SubGroup, [Group], Disc FROM CustPrce WHERE CustCode = 'ABMATRIX'").Select(Function(r) r(0) & "|" & r(1) & "|" & r(2)))
        f.Close()
    End Sub
    <Fact>
    Public Sub ImportGroups_StoreWithoutProducts_StillImportsTheGroups()
        Dim dir As String = SyncStore.Make()
        ' Groups still have to arrive with no products in the store.
        DataFolder.Exec(dir & "/pbs.mdb", "DELETE FROM Product")
        PartsFile(dir, "INSERT INTO Product VALUES ('g1', 'GARDEN', 'hose', 'HOSES')")
        Dim f = Open(dir)
        f.radGrpAndSubgroup.Checked = True
        Using d As New Dialogs()
            Click(f.btnImportGroups)
        End Using
        Assert.Equal({"G1|Garden"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT Code, Name FROM [Group]").Select(Function(r) r(0) & "|" & r(1)))
        f.Close()
    End Sub
    ' Runs the report the option picks and returns what the viewer shows.
    Private Shared Function Report(f As DorvaVex.DorvaVex, opt As RadioButton) As String
        opt.Checked = True
        Using d As New Dialogs()
            Click(f.btnReport)
            Assert.Empty(d.Texts)
        End Using
        Return DorvaVex.My.MyProject.Forms.ViewRpt.ReportViewer1.Controls.OfType(Of TextBox)().First().Text
    End Function

    <Fact>
    Public Sub Reports_ShowTheirRowsInTheViewer()
        Dim dir As String = SyncStore.Make()
        ' Every product becomes core, and a ProdAlt row dated 1 March 2024 links HOSE-10 with
        ' HOSE-9.
        DataFolder.Exec(dir & "/pbs.mdb", "UPDATE Product SET Core = True", "INSERT INTO ProdAlt (SuppProd, SuppPart, SuppCode, LastModified) VALUES ('HOSE-10', 'HOSE-9', 'AB S/S', #01/Mar/2024#)")
        Dim f = Open(dir)
        ' The layouts sit beside the program; under test the program is the test runner.
        Dim layouts As String() = {"ABSyncResults.rdl", "ABSyncCoreStatus.rdl", "ABSyncSuperSession.rdl"}
        ' Only the missing layouts are copied, so the Finally block deletes just the files this
        ' test added.
        Dim copied = layouts.Where(Function(l) Not IO.File.Exists(Application.StartupPath & "/" & l)).ToList()
        For Each l In copied
            ' The layouts are copied from the test assembly's own folder.
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, l), Application.StartupPath & "/" & l)
        Next
        Try
            Assert.Contains(vbLf & "HOSE-10 | ", Report(f, f.optPrefSupp))
            ' Core lines added and removed: a union of the two halves.
            Dim shown As String = Report(f, f.optCoreAddRem)
            Assert.Contains(vbLf & "HOSE-10 | ", shown)
            Assert.Contains("| No Changes | ", shown)
            ' 1 January 2024 falls before the ProdAlt date of 1 March, so that row lies within the
            ' report's range.
            f.dtSuperseded.Value = #1/1/2024#
            Assert.Contains(vbLf & "HOSE-10 | HOSE-9 | ", Report(f, f.radSuperSession))
        Finally
            For Each l In copied
                IO.File.Delete(Application.StartupPath & "/" & l)
            Next
        End Try
        f.Close()
    End Sub

    <Fact>
    Public Sub UpdateDS_NullInAYesNoColumn_UpdatesTheRow()
        Dim dir As String = SyncStore.Make()
        Dim f = Open(dir)
        DataFolder.Exec(dir & "/bradezastats.mdb", "CREATE INDEX UID ON Customer (UID)")
        ' The table's name and columns match the server's Customer table. PeachPro is a Boolean
        ' column that gets a null value.
        Dim t As New DataTable("Customer")
        t.Columns.Add("UID", GetType(Double))
        t.Columns.Add("StoreName", GetType(String))
        t.Columns.Add("PeachPro", GetType(Boolean))
        ' The UID is read from the existing row so that the update lands on it, with DBNull in the
        ' yes/no column.
        t.Rows.Add(CDbl(StoreData.Rows(dir & "/bradezastats.mdb", "SELECT UID FROM Customer")(0)(0)), "Store Two", DBNull.Value)
        Dim ds As New DataSet
        ds.Tables.Add(t)
        ' UpdateDS reports its outcome as the text "Success".
        Assert.Equal("Success", f.UpdateDS(ds, dir & "/bradezastats.mdb"))
        Assert.Equal("Store Two", CStr(StoreData.Rows(dir & "/bradezastats.mdb", "SELECT StoreName FROM Customer")(0)(0)))
        f.Close()
    End Sub
End Class
