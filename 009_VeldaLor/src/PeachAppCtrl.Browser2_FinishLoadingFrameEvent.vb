Option Compare Text

Imports DotNetBrowser
Imports DotNetBrowser.Events

Partial Public Class PeachAppCtrl

    Private components As System.ComponentModel.IContainer
    Private BrowserParams As BrowserContextParams
    Private debugMode As Boolean = False
    Private debugURL As String = ""

    ''' <summary>Runs a bridge job on the UI thread through Invoke.</summary>
    Public Delegate Sub ProcessCapricornPostProcess()

    ''' <summary>Tabs 2 to 4 get the bridge as tab 1 does when their page has loaded.</summary>
    Private Sub Browser2_FinishLoadingFrameEvent(sender As Object, e As FinishLoadingEventArgs)
        OnPageLoaded(e)
    End Sub
    Private Sub Browser3_FinishLoadingFrameEvent(sender As Object, e As FinishLoadingEventArgs)
        OnPageLoaded(e)
    End Sub
    Private Sub Browser4_FinishLoadingFrameEvent(sender As Object, e As FinishLoadingEventArgs)
        OnPageLoaded(e)
    End Sub

    Private Sub OpenPDFFileInIEBrowser()
        checkWhichPreviewMethodToUse()
    End Sub

    Private Sub OpenREFileInIEBrowser()
        displayXLS()
    End Sub

    Private Sub hideVersionAndUpdateProgress()
        closeVBMessage()
    End Sub

    ''' <summary>Closes the extra tabs, then asks the host to reload for the new version.</summary>
    Private Sub closeWPSC()
        For tabNo As Integer = 4 To 2 Step -1
            If listTabs.Count >= tabNo Then closeWebPage(tabNo)
        Next
        closeVBMessage()
        RaiseEvent AppEvent("VeldaLor:reload:Version Change", Nothing)
    End Sub

    Private Sub closeAllThenCloseVBMSGAndStartUpdate()
        For tabNo As Integer = 4 To 2 Step -1
            If listTabs.Count >= tabNo Then closeWebPage(tabNo)
        Next
        closeVBMessage()
        RaiseEvent AppEvent("VeldaLor:close:Update", Nothing)
    End Sub

    Private Sub closeFloatingTabEventFunction(sender As Object, e As FormClosedEventArgs)
        For Each view In CType(sender, Form).Controls.OfType(Of FloatingTab)().SelectMany(Function(t) t.Controls.OfType(Of WinForms.WinFormsBrowserView)())
            view.Browser.Dispose()
        Next
    End Sub

    ''' <summary>Claim posting: the CapricornPost screen with the bridge's command.</summary>
    Private Sub weldaRenPostProcess(commandArray() As String)
        Dim postModule As New CapricornPost
        postModule.readCommand(commandArray)
        postModule.ShowDialog()
        returnResults = postModule.returnResults
        postModule.Dispose()
    End Sub

End Class
