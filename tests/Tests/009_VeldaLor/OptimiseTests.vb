Imports VeldaLor

Namespace VeldaLorTests
    ' The control panel's Optimise screen on a made-up data folder, through the local web host.
    <Collection("VeldaLor screens")>
    Public Class OptimiseTests
        Implements IClassFixture(Of ShellFixture)

        Private ReadOnly app As PeachAppCtrl

        Public Sub New(fixture As ShellFixture)
            app = fixture.App
        End Sub

        ' The view placed on a form for the data folder, signed in and connected to the web host.
        Private Function Connected(dir As String) As Optimise
            app.processFunction("storetoken", WebHost.ServerToken())
            Dim opt As New Optimise With {.serverIP = WebHost.Address, .DBLocation = dir}
            Dim f As New Form With {.ClientSize = opt.Size}
            f.Controls.Add(opt)
            f.Show()
            opt.btnConnect.PerformClick()
            Return opt
        End Function

        <Fact>
        Public Sub Rebuild_KeepsProductsFilesOldHistoryAndUnlocks()
            Dim dir As String = DataFolder.Make()
            DataFolder.Exec(dir & "/pbs.mdb", "UPDATE Info SET PbsDate = #15/Jun/2024#", "UPDATE BusInfo SET Activated999 = False", "INSERT INTO Product (Part, Descr) VALUES ('P1', 'Part')",
                            "INSERT INTO GLTrn (GLCode, DueDate) VALUES ('G1', #01/Jan/2024#)", "INSERT INTO Pbstrans (ID, TrnType, DueDate, Unpaid) VALUES ('IE1', 'IE', #10/Mar/2020#, 0)",
                            "INSERT INTO Pbstrans (ID, TrnType, DueDate, Unpaid) VALUES ('IE2', 'IE', #10/Mar/2024#, 0)")
            Dim opt As Optimise = Connected(dir)
            Assert.Equal("", opt.lblStatus.Text)
            opt.cmbFileHistory.SelectedIndex = 4 ' File 24+ Month History: before 15/Jun/2022
            opt.txtPassWord.Text = "pbsadmin"
            ' The analysis step reads the workstation's c:\pbsvb\optimise\ of the current folder, laid out as README says: here the store's folder.
            Dim start As String = Environment.CurrentDirectory
            Environment.CurrentDirectory = dir
            IO.Directory.CreateDirectory("c:\pbsvb\optimise\")
            ' and the server's C:\PBSVB (old files: the store's before the rebuild) and C:\PBSVB\OPTIMISE (new: the store's files)
            Dim server As String = If(Environment.GetEnvironmentVariable("PEACH_RUN"), ReportServiceHost.Root & "/run/web") & "/sites/peachonline/C:/PBSVB"
            IO.Directory.CreateDirectory(server & "/OPTIMISE")
            For Each db In {"PBS.MDB", "PBO.MDB"}
                IO.File.Copy(dir & "/" & db.ToLower(), server & "/" & db, True)
                IO.File.Delete(server & "/OPTIMISE/" & db)
                Process.Start("ln", "-s " & dir & "/" & db.ToLower() & " " & server & "/OPTIMISE/" & db).WaitForExit()
            Next
            Try
                Using d As New Dialogs()
                    opt.cmdRebuild.PerformClick()
                    ' the view ends on "Completed..." and its Close button once the rebuild and its analysis step are done; an error comes as a second box
                    Dialogs.Until(Function() opt.cmdRebuild.Text = "Close" OrElse d.Texts.Count > 1, 120)
                    Assert.True(opt.lblStatus.Text = "Completed..." And opt.cmdRebuild.Text = "Close", opt.lblStatus.Text & String.Join("|", d.Texts))
                End Using
            Finally
                Environment.CurrentDirectory = start
            End Try
            ' the analysis file: each table's old and new row counts
            Assert.Matches("(?m)^Pbstrans\s+Pbstrans\s+2\s+1\s", IO.File.ReadAllText(dir & "/C:\PBSVB\OPTIMISE\OptimiseAnalysis.csv"))
            Assert.Equal("P1", CStr(StoreData.Rows(dir & "/pbs.mdb", "SELECT Part FROM Product")(0)(0)))
            Assert.Equal("G1", CStr(StoreData.Rows(dir & "/pbs.mdb", "SELECT GLCode FROM GLTrn")(0)(0)))
            Assert.Equal({"IE2"}, StoreData.Rows(dir & "/pbs.mdb", "SELECT ID FROM Pbstrans").Select(Function(r) CStr(r(0))))
            Assert.Equal("IE1", CStr(StoreData.Rows(dir & "/Pbst2020.mdb", "SELECT ID FROM Pbstrans")(0)(0)))
            Assert.False(IO.File.Exists(dir & "\Lock.PBS"))
            opt.ParentForm.Dispose()
        End Sub

        <Fact>
        Public Sub ReIndex_KeepsRowsAndUnlocks()
            Dim dir As String = DataFolder.Make()
            DataFolder.Exec(dir & "/pbs.mdb", "UPDATE Info SET PbsDate = #15/Jun/2024#", "UPDATE BusInfo SET Activated999 = False", "INSERT INTO Product (Part, Descr) VALUES ('P1', 'Part')")
            DataFolder.Exec(dir & "/pbo.mdb", "INSERT INTO Pbstrans (ID, TrnType, DueDate, Unpaid) VALUES ('IE1', 'IE', #10/Mar/2024#, 0)")
            Dim opt As Optimise = Connected(dir)
            opt.txtPassWord.Text = "pbsadmin"
            Using d As New Dialogs()
                opt.cmdReIndex.PerformClick()
                ' a re-index ends with the Close button (no analysis file); an error comes as a second box
                Dialogs.Until(Function() opt.cmdRebuild.Text = "Close" OrElse d.Texts.Count > 1, 120)
                Assert.True(opt.cmdRebuild.Text = "Close", opt.lblStatus.Text & String.Join("|", d.Texts))
            End Using
            Assert.Equal("P1", CStr(StoreData.Rows(dir & "/pbs.mdb", "SELECT Part FROM Product")(0)(0)))
            Assert.Equal("IE1", CStr(StoreData.Rows(dir & "/pbo.mdb", "SELECT ID FROM Pbstrans")(0)(0)))
            Assert.False(IO.File.Exists(dir & "\Lock.PBS"))
            opt.ParentForm.Dispose()
        End Sub
    End Class
End Namespace
