' Sets up the control under test and checks its shell behaviour. ShellFixture points
' GlobalSettings at four fresh temporary folders and places the layouts. It then docks a
' PeachAppCtrl on a shown form and records the sender of every AppEvent, in order, into Events.
' xUnit builds one fixture per test class that declares it and disposes it afterwards. ShellTests
' drives tabs, zoom, cache and floating windows through processFunction or through protected click
' handlers invoked by reflection, then reads the control's fields, the store folder and the
' recorded events.
Imports System.IO
Imports VeldaLor

Namespace VeldaLorTests
    ' PeachAppCtrl placed on a form as the host places it (its folders made and its layouts placed beforehand, as the host does).
    Public Class ShellFixture
        Implements IDisposable

        Public ReadOnly Host As New Form
        Public ReadOnly App As PeachAppCtrl
        Public ReadOnly Events As New List(Of String)

        Public Sub New()
            ' A GUID-named folder keeps each fixture's files apart. All four settings are assigned
            ' and created before placeLayouts runs and the control is built.
            Dim dir As String = Path.Combine(Path.GetTempPath(), "veldalor-shell-" & Guid.NewGuid.ToString("N"))
            GlobalSettings.storeFolder = dir & "/PBSFiles"
            GlobalSettings.exportFolder = dir & "/Export"
            GlobalSettings.uploadFolder = dir & "/Upload"
            GlobalSettings.chromeCacheLocation = dir & "/PBSCache"
            For Each folder In {GlobalSettings.storeFolder, GlobalSettings.exportFolder, GlobalSettings.uploadFolder, GlobalSettings.chromeCacheLocation}
                Directory.CreateDirectory(folder)
            Next
            VeldaLorHost.HostForm.placeLayouts()
            App = New PeachAppCtrl With {.Dock = DockStyle.Fill}
            ' Only the sender, converted to a string, is kept; the event arguments are dropped.
            AddHandler App.AppEvent, Sub(s, e) Events.Add(CStr(s))
            Host.Controls.Add(App)
            ' Showing the form gives the control a window before any test runs.
            Host.Show()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing the form also disposes the control it holds.
            Host.Dispose()
        End Sub
    End Class

    ' The v12 shell's jobs, through the control's bridge (processFunction) or its own buttons.
    <Collection("VeldaLor screens")>
    Public Class ShellTests
        Implements IClassFixture(Of ShellFixture)

        Private ReadOnly app As PeachAppCtrl
        Private ReadOnly events As List(Of String)

        Public Sub New(fixture As ShellFixture)
            app = fixture.App
            events = fixture.Events
        End Sub

        <Fact>
        Public Sub StartRaisesCaption()
            ' events(0) is the first event raised since the fixture was built, so this holds
            ' whichever test runs first.
            Assert.StartsWith("VeldaLor:caption:Peach Online - V12", events(0))
        End Sub

        <Fact>
        Public Sub TabsOpenRenameAndClose()
            ' OnMouseClick is protected, so reflection invokes it to stand for a left click on the
            ' new-tab label.
            GetType(Control).GetMethod("OnMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(app.lblNewTab, {New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0)})
            Assert.True(app.Panel2.Visible)
            ' The caption's first three characters are kept to compare against after renaming.
            Dim prefix As String = Mid(app.lblTab2.Text, 1, 3)
            app.processFunction("settablabel", "Parts & Stock")
            ' A label reads & as a mnemonic marker, so the caption is expected with it doubled.
            Assert.Equal(prefix & "Parts && Stock", app.lblTab2.Text)
            app.processFunction("tabstatus", "True~2")
            Assert.False(app.Panel2.Visible)
        End Sub

        <Fact>
        Public Sub PreviewTabGivesWayToTheWebTab()
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(app.lblTab5, {EventArgs.Empty})
            Assert.True(app.pnlPreview.Visible)
            GetType(Control).GetMethod("OnMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(app.lblTab1, {New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0)})
            Assert.False(app.pnlPreview.Visible)
        End Sub

        <Fact>
        Public Sub ZoomSizeIsSaved()
            ' Zoom step 6 is expected to be saved as 125 in pbszoom.ini.
            app.processFunction("zoomsize", "6")
            Assert.Equal("125", File.ReadAllText(GlobalSettings.storeFolder & "\pbszoom.ini").Trim())
        End Sub

        <Fact>
        Public Sub ClearCacheEmptiesCacheFolder()
            File.WriteAllText(GlobalSettings.chromeCacheLocation & "/page.cache", "x")
            Assert.Equal("True", app.processFunction("clearv12cache", ""))
            Assert.Empty(Directory.GetFiles(GlobalSettings.chromeCacheLocation))
        End Sub

        <Fact>
        Public Sub SilentCacheClearReloadsOncePerFlag()
            ' Removed first so this flag counts as new. A second call with the same flag answers
            ' False.
            File.Delete(GlobalSettings.storeFolder & "\clearedCache.ini")
            Assert.Equal("True", app.processFunction("clearcontaintercachesilent", "20261214"))
            Assert.Contains("VeldaLor:repair:Reload Required", events)
            Assert.Equal("False", app.processFunction("clearcontaintercachesilent", "20261214"))
        End Sub

        <Fact>
        Public Sub FloatingTabOpensWindowAndShowsItsPage()
            ' The button is clicked while a window with no control focused is open; the page then loads in the browser's own time.
            Using idle As New Form
                idle.Show()
                GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(app.lblNewFloatingTab, {EventArgs.Empty})
            End Using
            Dim tab As FloatingTab = Application.OpenForms.Cast(Of Form).SelectMany(Function(f) f.Controls.OfType(Of FloatingTab)).Single()
            ' Waits up to about ten seconds for the page to hide the modal panel. The state is
            ' read and the window closed before the assert, so a failure does not leave the window
            ' open.
            For i As Integer = 1 To 100
                If Not tab.pnlModal.Visible Then Exit For
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Next
            Dim covered As Boolean = tab.pnlModal.Visible
            tab.FindForm().Close()
            Assert.False(covered)
        End Sub
    End Class
End Namespace
