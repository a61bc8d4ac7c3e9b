' Places the control panel's views on plain forms and drives them against a data folder. Store
' makes the folder, copies its pbz.mdb to /pbsvb and sets the Info name and period date. Open puts
' the folder and server address in ControlPanel.share's shared fields before building the view.
' Tests that go through the web host start it and pass its address. Lock.PBS in the folder is
' checked to see whether a run left the database locked. The shared fields and forms put this
' class in the same xUnit collection as the sync tests, so the two never run at once.
Imports System.Reflection

' 003: the control panel's views placed on a form, on a data folder made from the schema.
<Collection("001 and 003 forms")>
Public Class ControlPanelTests

    ' The view as ControlPanel places it: the data folder and server handed on through share.
    Private Shared Function Open(Of T As {Control, New})(dir As String, Optional server As String = "") As T
        ControlPanel.share.share_dbLocation = dir
        ControlPanel.share.share_serverIP = server
        Dim v As New T
        Dim f As New Form With {.ClientSize = v.Size}
        f.Controls.Add(v)
        f.Show()
        Application.DoEvents()
        Return v
    End Function

    ''' <summary>
    ''' Raises the protected OnClick through reflection, the same as in the sync tests.
    ''' </summary>
    Private Shared Sub Click(c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ' The setup options read by getInfoFields: the SetupOpt rows of the template, copied to \pbsvb.
    Private Shared Function Store() As String
        Dim dir As String = DataFolder.Make()
        IO.Directory.CreateDirectory("/pbsvb")
        IO.File.Copy(dir & "/pbz.mdb", "/pbsvb/pbz.mdb", True)
        DataFolder.Exec(dir & "/pbs.mdb", "UPDATE Info SET Name = 'Old Name', PbsDate = #15/Jun/2024#, ConsolidateMinMax = False")
        Return dir
    End Function

    <Fact>
    Public Sub Options_EditedBusinessNameIsSavedAndReadsBack()
        Dim dir As String = Store()
        Dim opt = Open(Of ControlPanel.Options)(dir)
        ' The grid fills after the view appears, so the test waits for it.
        Assert.True(Dialogs.Until(Function() opt.dgOptions.Rows.Count > 0))
        ' Column 2 of row 0 holds the business name.
        Assert.Equal("Old Name", CStr(opt.dgOptions(2, 0).Value))
        ' Ticking Edit makes the grid's values editable.
        Click(opt.chkEdit)
        opt.dgOptions(2, 0).Value = "New Name"
        Using d As New Dialogs()
            opt.btnStart.PerformClick()
            ' The program asks for confirmation, which the scope answers, and then reports the
            ' update.
            Assert.Equal({"Update ALL Changes? ", "All changes have been updated...."}, d.Texts)
        End Using
        Assert.Equal("New Name", CStr(StoreData.Rows(dir & "/pbs.mdb", "SELECT Name FROM Info")(0)(0)))
        ' The grid shows the saved value after the update.
        Assert.Equal("New Name", CStr(opt.dgOptions(2, 0).Value))
    End Sub

    <Fact>
    Public Sub NewPeriod_WithoutTheTypedWord_IsRefused()
        Dim dir As String = Store()
        Dim np = Open(Of ControlPanel.NewPeriod)(dir)
        ' The backup folders fill in later. June is the month of the store's PbsDate.
        Assert.True(Dialogs.Until(Function() np.cmbBackupFolder.SelectedIndex > 0))
        Assert.Equal("June", np.cmbBackupFolder.Text)
        ' The word is one letter short, so nothing starts: the button stays on, there is no start
        ' label and no lock file is made.
        np.txtPwd.Text = "NEWPERIO"
        np.btnStart.PerformClick()
        Assert.True(np.btnStart.Enabled)
        Assert.Equal("", np.lblStart.Text)
        Assert.False(IO.File.Exists(dir & "\Lock.PBS"))
    End Sub

    <Fact>
    Public Sub NewPeriod_LocksRunsTheTickedStagesAndUnlocks()
        Dim dir As String = Store()
        DataFolder.Exec(dir & "/pbs.mdb", "INSERT INTO Customer (CustCode, Name) VALUES ('C1', 'One')", "INSERT INTO Supplier (SuppCode, Name) VALUES ('S1', 'One')", "INSERT INTO Product (Part, Descr) VALUES ('P1', 'Part')")
        Dim np = Open(Of ControlPanel.NewPeriod)(dir)
        Assert.True(Dialogs.Until(Function() np.cmbBackupFolder.SelectedIndex > 0))
        np.txtPwd.Text = "NEWPERIOD"
        ' Three stages are unticked, so customer statistics is the only ticked stage that runs.
        np.chkSupplierStatistics.Checked = False
        np.chkProductStatistics.Checked = False
        np.chkOrderStatistics.Checked = False
        Using d As New Dialogs()
            np.btnStart.PerformClick()
            ' The button is enabled again only when the run ends. The limit is 120, and a timeout
            ' reports the last status.
            Assert.True(Dialogs.Until(Function() np.btnStart.Enabled, 120), np.lblStatus.Text)
        End Using
        Assert.Equal("Completed...", np.lblStatus.Text)
        ' A stage that has run is unticked.
        Assert.False(np.chkCustomerStatistics.Checked)
        ' The lock made for the run is removed again.
        Assert.False(IO.File.Exists(dir & "\Lock.PBS"))
    End Sub

    <Fact>
    Public Sub Optimise_TypedWordsUnlockHiddenOptionsInOrder()
        Dim opt = Open(Of ControlPanel.Optimise)(Store())
        ' Given first, the undo word shows nothing.
        opt.txtPassWord.Text = "pbsundo999"
        Assert.False(opt.chkUNDO999.Visible)
        opt.txtPassWord.Text = "PBSADMIN999"
        Assert.True(opt.chk999.Visible)
        opt.chk999.Checked = True
        ' After the admin word has shown the 999 box and it is ticked, the undo word shows the
        ' undo box already ticked.
        opt.txtPassWord.Text = "pbsundo999"
        Assert.True(opt.chkUNDO999.Visible And opt.chkUNDO999.Checked)
    End Sub

    <Fact>
    Public Sub Statistics_RunInBatchesOfMaxItems()
        Dim dir As String = Store()
        DataFolder.Exec(dir & "/pbs.mdb", "INSERT INTO Customer (CustCode, Name) VALUES ('C1', 'One')", "INSERT INTO Customer (CustCode, Name) VALUES ('C2', 'Two')", "INSERT INTO Customer (CustCode, Name) VALUES ('C3', 'Three')")
        ' With three customers and maxItems 2, the work runs in two batches, 2 and then 1.
        Dim gs As New ControlPanel.GenStatsAsync With {.dbLocation = dir, .serverIP = "", .maxItems = 2}
        Dim events As New List(Of String)
        ' Spaces are stripped so the messages compare as compact keys.
        AddHandler gs.GenStatsEvent, Sub(s) events.Add(s.Replace(" ", ""))
        gs.generateCustomerStatistics()
        Assert.Equal("customerbalances:maximum:3", events(0))
        ' Each of the two batches reports an increment of 2, the batch limit, even though the last
        ' batch holds one customer. The final value message then sets the count to 3.
        Assert.Equal(2, events.Where(Function(e) e = "customerstatistics:increment:2").Count)
        Assert.Equal({"customerstatistics:value:3", "customerstatistics:completed:"}, events.Skip(events.Count - 2))
    End Sub
    <Fact>
    Public Sub Optimise_ConnectThroughTheWebHost_ShowsDatabaseFileSizes()
        WebHost.EnsureStarted()
        Dim dir As String = Store()
        Dim opt = Open(Of ControlPanel.Optimise)(dir, WebHost.Address)
        opt.txtDB.Text = dir
        opt.btnConnect.PerformClick()
        Assert.Equal("", opt.lblStatus.Text)
        ' The size is shown with group separators from the "##,###,###,###" format.
        Assert.Equal(New IO.FileInfo(dir & "/pbs.mdb").Length.ToString("##,###,###,###"), opt.txtPBSFileSize.Text)
        Assert.True(opt.cmdRebuild.Enabled)
    End Sub

    <Fact>
    Public Sub Optimise_Reconnect_After999IsUndone_LeavesItUnticked()
        WebHost.EnsureStarted()
        Dim dir As String = Store()
        ' The database starts with 999 active, so connecting ticks the box.
        DataFolder.Exec(dir & "/pbs.mdb", "UPDATE BusInfo SET OptimiseDB = True, Activated999 = True")
        Dim opt = Open(Of ControlPanel.Optimise)(dir, WebHost.Address)
        opt.txtDB.Text = dir
        opt.btnConnect.PerformClick()
        Assert.True(opt.chk999.Checked)
        DataFolder.Exec(dir & "/pbs.mdb", "UPDATE BusInfo SET Activated999 = False")
        ' Reconnecting must read the flag again from the database.
        opt.btnConnect.PerformClick()
        ' A ticked box would have a rebuild move this database to 9.99 again.
        Assert.False(opt.chk999.Checked)
    End Sub

    <Fact>
    Public Sub Host_SignsIn_SoStatisticsRunThroughTheWebHost()
        WebHost.EnsureStarted()
        Dim dir As String = Store()
        DataFolder.Exec(dir & "/pbs.mdb", "INSERT INTO Customer (CustCode, Name, Total) VALUES ('C1', 'One', 0)", "INSERT INTO Supplier (SuppCode, Name) VALUES ('S1', 'One')", "INSERT INTO Product (Part, Descr) VALUES ('P1', 'Part')")
        DataFolder.Exec(dir & "/pbo.mdb", "INSERT INTO Pbstrans (ID, CustCode, Billto, DueDate, InvNo, Total, UnPaid) VALUES ('IE1', 'C1', 'C1', #05/Jun/2024#, '1001', 150, 150)")
        VeldaLor.GlobalSettings.mToken = "" ' no one signed in before the host
        ' The host opens the GENSTATS view for this folder through the web host.
        Dim host As New ControlPanelHost.HostForm("GENSTATS", dir, WebHost.Address)
        host.Show()
        ' GenerateStats sits inside the ControlPanel's main panel on the host form.
        Dim gs = host.Controls.OfType(Of ControlPanel.ControlPanel)().First().pnlMain.Controls.OfType(Of VeldaLor.GenerateStats)().First()
        Using d As New Dialogs()
            ' Start is enabled only after the host has signed in. A timeout reports the status and
            ' any dialogs.
            Assert.True(Dialogs.Until(Function() gs.btnStart.Enabled), gs.lblStatus.Text & String.Join("|", d.Texts))
            gs.btnStart.PerformClick()
            ' The run ends when the finish label gets text or the status starts with "Error". The
            ' string comparison with "" is true for any non-empty text.
            Assert.True(Dialogs.Until(Function() gs.lblFinish.Text > "" Or gs.lblStatus.Text.StartsWith("Error"), 120))
        End Using
        Assert.Equal("Completed...", gs.lblStatus.Text)
        ' C1's Total goes from 0 to 150, the unpaid amount of its invoice in pbo.mdb.
        Assert.Equal(150.0, CDbl(StoreData.Rows(dir & "/pbs.mdb", "SELECT Total FROM Customer WHERE CustCode = 'C1'")(0)(0)))
    End Sub

    <Fact>
    Public Sub Optimise_Rebuild_KeepsProductsAndDropsGLHistoryOlderThanTheCutOff()
        WebHost.EnsureStarted()
        Dim dir As String = Store()
        DataFolder.Exec(dir & "/pbs.mdb", "INSERT INTO Product (Part, Descr) VALUES ('P1', 'Part')",
                        "INSERT INTO GLTrn (GLCode, DueDate) VALUES ('OLD', #01/Jan/2020#)", "INSERT INTO GLTrn (GLCode, DueDate) VALUES ('NEW', #01/Jan/2024#)")
        Dim opt = Open(Of ControlPanel.Optimise)(dir, WebHost.Address)
        opt.txtDB.Text = dir
        opt.btnConnect.PerformClick()
        ' With PbsDate 15/Jun/2024 the cut-off is 15/Jun/2021, so the 2020 GL row goes and the
        ' 2024 row stays.
        opt.cmbGLHistory.SelectedIndex = 3 ' 3 years before 15/Jun/2024
        opt.txtPassWord.Text = "pbsadmin"
        Using d As New Dialogs()
            opt.cmdRebuild.PerformClick()
            ' completed, then unlocked
            Assert.True(Dialogs.Until(Function() opt.lblStatus.Text = "Completed..." AndAlso Not IO.File.Exists(dir & "\Lock.PBS"), 120), opt.lblStatus.Text & String.Join("|", d.Texts))
            ' Exactly one dialog is raised during the rebuild.
            Assert.Equal(1, d.Texts.Count)
        End Using
        Assert.Equal("P1", CStr(StoreData.Rows(dir & "/pbs.mdb", "SELECT Part FROM Product")(0)(0)))
        Assert.Equal({"NEW"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT GLCode FROM GLTrn").Select(Function(r) CStr(r(0))))
    End Sub

    <Fact>
    Public Sub Optimise_RebuildOfOptimisedFiles_KeepsCreditsAndWorkshopAreas()
        WebHost.EnsureStarted()
        Dim dir As String = Store()
        ' an optimised store: its transactions go through CreatePbstrans; a credit entered from the ledger and a workshop invoice with a to-area
        DataFolder.Exec(dir & "/pbs.mdb", "UPDATE BusInfo SET OptimiseDB = True, Activated999 = False",
                        "INSERT INTO Pbstrans (ID, TrnType, DueDate, EnteredFrom) VALUES ('CG1', 'CG', #10/Mar/2024#, 'GL')",
                        "INSERT INTO Pbstrans (ID, TrnType, DueDate, EnteredFrom, ToArea) VALUES ('IE2', 'IE', #11/Mar/2024#, 'WS', 'North')")
        Dim opt = Open(Of ControlPanel.Optimise)(dir, WebHost.Address)
        opt.txtDB.Text = dir
        opt.btnConnect.PerformClick()
        opt.txtPassWord.Text = "pbsadmin"
        Using d As New Dialogs()
            opt.cmdRebuild.PerformClick()
            Assert.True(Dialogs.Until(Function() opt.lblStatus.Text = "Completed..." AndAlso Not IO.File.Exists(dir & "\Lock.PBS"), 120), opt.lblStatus.Text & String.Join("|", d.Texts))
        End Using
        ' CG1 has no area, so it reads as "CG1 ", with the space left by the join. IE2 keeps
        ' North.
        Assert.Equal({"CG1 ", "IE2 North"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT ID, ToArea FROM Pbstrans ORDER BY ID").Select(Function(r) r(0) & " " & r(1)))
    End Sub

    <Fact>
    Public Sub Optimise_RebuildWithoutAValidPassword_IsRefused()
        Dim dir As String = Store()
        Dim opt = Open(Of ControlPanel.Optimise)(dir)
        ' An unaccepted word.
        opt.txtPassWord.Text = "optimise"
        Using d As New Dialogs()
            ' The view is not connected, so the button is enabled by hand to reach the password
            ' check.
            opt.cmdRebuild.Enabled = True
            opt.cmdRebuild.PerformClick()
            Assert.Equal({"Please enter a valid password first ..."}, d.Texts)
        End Using
        Assert.False(IO.File.Exists(dir & "\Lock.PBS"))
    End Sub
    <Fact>
    Public Sub ControlPanel_OpensOnTheChosenView_AndSwitches()
        ' With the folder as the third "~"-separated field and eom as the fourth, the panel opens
        ' on NewPeriod.
        Dim cp As New ControlPanel.ControlPanel("x~~" & Store() & "~eom")
        Dim f As New Form With {.ClientSize = cp.Size}
        f.Controls.Add(cp) : f.Show() : Application.DoEvents()
        Assert.True(cp.pnlMain.Controls.OfType(Of ControlPanel.NewPeriod)().First().Visible)
        ' Switching views hides the old view and shows the new one. Both stay in the main panel.
        Click(cp.lblOptimiseDB)
        Assert.True(cp.pnlMain.Controls.OfType(Of ControlPanel.Optimise)().First().Visible)
        Assert.False(cp.pnlMain.Controls.OfType(Of ControlPanel.NewPeriod)().First().Visible)
    End Sub

    <Fact>
    Public Sub ControlPanel_CreatedWithTheDefaultEmptyParameters_OpensGenerateStats()
        ' With no arguments, the panel opens on GenerateStats.
        Dim cp As New ControlPanel.ControlPanel()
        Dim f As New Form With {.ClientSize = cp.Size}
        f.Controls.Add(cp) : f.Show() : Application.DoEvents()
        Assert.True(cp.pnlMain.Controls.OfType(Of VeldaLor.GenerateStats)().First().Visible)
        f.Dispose()
    End Sub

End Class
