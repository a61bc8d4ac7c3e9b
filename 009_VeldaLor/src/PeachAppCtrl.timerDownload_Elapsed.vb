' Keeps a local copy of a server-side post log up to date and manages the control's embedded
' browsers. A timer handler asks the server for the active database's date and name, builds a
' folder path from them, and reads the local log to find the last record number. It then requests
' up to 100 newer records and appends them to that log. Other members remove and dispose the main
' browser, call page JavaScript, convert zoom values, and open extra maximized windows that each
' host their own browser. Floating windows share BrowserContext and get tags such as "F1" and "F2"
' so page script can identify them.
Option Compare Text

Imports System.Drawing.Printing
Imports System.Web.Services.Protocols
Imports DotNetBrowser.WinForms
Imports RalreNor.TransferWindow.ActionCenter
Imports System.IO
Imports System.Threading
Imports VeldaLor.DownloadManager
Imports System.Text
Imports DotNetBrowser
Imports DotNetBrowser.Events
Imports DotNetBrowser.DOM
Imports DotNetBrowser.DOM.Events
Imports System.Timers
Imports RalreNor
Imports VeldaLor.Tyro
Imports System.Collections.Generic
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.Devices
Imports FentaZa.My
Imports FentaZa.My.Resources

Partial Public Class PeachAppCtrl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Each call to NewFloatingTab overwrites these fields, so they point only at the most recently
    ''' opened floating browser.
    ''' </summary>
    Public browserViewFloat As WinFormsBrowserView
    Public BrowserFloat As Browser

    Private Sub timerDownload_Elapsed(sender As Object, e As ElapsedEventArgs) Handles timerDownload.Elapsed
        Try
            Dim PostFolder As String = Application.StartupPath + "\PBSPost"

            ' Stopping first keeps the timer from firing again while this download is still
            ' running. Every path that succeeds restarts the timer at the end.
            timerDownload.Stop()

            Dim spreadsheet As System.Data.DataSet = NetObj.GetPBSDataDS("Select PbsDate, Name from Info", activeDataPath, "pbs.mdb", 0, True, activeServerURL, "", False, "")
            ' A DataSetName starting with "!" marks a failed query. Throwing sends control to the
            ' Catch block, which leaves the timer stopped.
            If Mid(spreadsheet.DataSetName, 1, 1) = "!" Then
                Throw New Exception(spreadsheet.DataSetName)
            End If

            Dim curPbsDB As System.Data.DataTable = spreadsheet.Tables(0)

            Dim curPbsDate As Date = curPbsDB.Rows(0).Item("PbsDate")

            Dim ourDB As String = activeDataPath.Replace(":", " ").Replace(" ", " ").Replace("\", "").Replace("/", "")
            ourDB += " " & LCase(Trim(curPbsDB.Rows(0).Item("Name") & ""))
            ourDB = System.Text.RegularExpressions.Regex.Replace(ourDB, "[^a-zA-Z0-9 ]", "").Replace(" ", "_")

            Dim Month As String = "January,February,March,April,May,June,July,August,September,October,November,December"
            Dim tmpMonth As Integer = DateAndTime.Month(curPbsDate)
            ' Month numbers start at 1 and the array starts at 0, so March (3) gives index 2,
            ' which is "March".
            Dim curPbsMonth As String = Month.Split(","c)(tmpMonth - 1)

            Dim curPbsYear As String = DateAndTime.Year(curPbsDate)

            If Not Directory.Exists(PostFolder) Then
                Directory.CreateDirectory(PostFolder)
            End If

            If Not Directory.Exists(PostFolder + "\" + ourDB) Then
                Directory.CreateDirectory(PostFolder + "\" + ourDB)
            End If

            If Not Directory.Exists(PostFolder & "\" & ourDB & "\" & curPbsYear) Then
                Directory.CreateDirectory(PostFolder & "\" & ourDB & "\" & curPbsYear)
            End If

            If Not Directory.Exists(PostFolder & "\" & ourDB & "\" & curPbsYear & "\" & curPbsMonth) Then
                Directory.CreateDirectory(PostFolder & "\" & ourDB & "\" & curPbsYear & "\" & curPbsMonth)
            End If

            ' The log is read up to its end. The last line whose characters 22–31 parse to a
            ' positive number sets lastLine, so the next request starts just after the newest
            ' stored record.
            Dim lastLine As Double = 0
            If File.Exists(PostFolder & "\" & ourDB & "\" & curPbsYear & "\" & curPbsMonth & "\PbsPost.log") Then
                Dim objReader As StreamReader = File.OpenText(PostFolder & "\" & ourDB & "\" & curPbsYear & "\" & curPbsMonth & "\PbsPost.log")
                While objReader.Peek >= 0
                    Dim s As String = objReader.ReadLine
                    If Val(Mid(s, 22, 10)) > 0 Then
                        lastLine = Val(Mid(s, 22, 10))
                    End If
                End While
                objReader.Close()
            End If

            Dim lines() As String

            Dim query As String = "f=getpbspostdata&folderName=" & activeDataPath & "&fileName=pbspost.log&fromuid=" & Str(lastLine + 1) & "&maxrecords=100"

            Dim result As String = NetObj.GetServerDataDX(activeServerURL, query)

            ' Each CRLF is replaced with one marker character so that Split can break the response
            ' on a single char.
            result = result.Replace(vbCrLf, Chr(&HBA))
            lines = result.Split(Chr(&HBA))

            Dim i As Integer

            If result > "" AndAlso lines.Length > 0 Then
                ' The file is opened in Append mode so earlier records stay in place.
                ' FileShare.ReadWrite lets other readers open the log while it is being written.
                Using outFile As New FileStream(PostFolder & "\" & ourDB & "\" & curPbsYear & "\" & curPbsMonth & "\PbsPost.log", FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Dim sw As New StreamWriter(outFile)

                    For i = 0 To lines.Length - 1
                        sw.WriteLine(lines(i))
                    Next

                    sw.Flush()
                    sw.Close()
                End Using
            End If

            ' After the For loop, i equals lines.Length, or 0 if nothing was written. A batch of
            ' 100 or more lines suggests more records are waiting, so the next poll comes in 10 s.
            ' Otherwise it comes in 5 minutes.
            If i >= 100 Then
                timerDownload.Interval = 10000
            Else
                timerDownload.Interval = 5 * 60 * 1000
            End If

            timerDownload.Start()

        Catch ex As Exception
            timerDownload.Stop()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Takes the main browser view off its panel, takes this control off its parent form and
    ''' disposes it, then disposes both browsers. It returns False and shows a message box if any
    ''' step throws.
    ''' </summary>
    Public Function disposeBrowser() As Boolean
        Try
            pnlWebPage1.Controls.Remove(browserView1)
            Me.ParentForm.Controls.Remove(Me)
            Me.Dispose()

            browserView1.Browser.Dispose()
            Browser1.Dispose()
            Return True
        Catch ex As Exception
            MsgBox("disposeBrowser: " + ex.Message)
            Return False
        End Try
    End Function

    Public Function saveWidgetView() As Boolean
        Try
            ' Any exception thrown by the JavaScript call is turned into a False return.
            invokeJSFunction("saveWidgetView", "")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function openSignIn() As Boolean
        ' The value returned by the script is not used. The function returns True unless
        ' ExecuteJavaScriptAndReturnValue throws.
        Dim ivj As JSValue = Browser1.ExecuteJavaScriptAndReturnValue("openSignIn()")
        Return True
    End Function

    Public Delegate Sub ChangePBSLabelTextDelegate(ctrl As RalreNor.PBSLabel, text As String)

    Private Sub Display()
        If Me.InvokeRequired Then
            ' Removing a control has to happen on the UI thread, so calls from other threads go
            ' through Invoke.
            Me.Invoke(Sub() pnlWebPage1.Controls.Remove(browserView1))
        Else
            pnlWebPage1.Controls.Remove(browserView1)
        End If
    End Sub

    Public Function getHostServerURLFromJS() As String
        Dim wsl As JSValue
        wsl = Browser1.ExecuteJavaScriptAndReturnValue("getWebServiceLocation()")
        ' When the page gives back a location, it is stored in GlobalSettings and "" is returned.
        ' When it gives back no location, the text "null" is returned instead.
        If wsl.ToString <> "null" Then
            GlobalSettings.browser1WebServerLocation = wsl.ToString
            Return ""
        Else
            Return wsl.ToString
        End If
    End Function

    Private Sub lblCPU_Click(sender As Object, e As EventArgs) Handles lblCPU.Click

        Dim msgText = "You are running on a secondary server used for emergency procedures." + vbCrLf + _
        "This server should only be used temporarily." + vbCrLf + vbCrLf + _
        "You can change this via the Options screen, go there now ..?"

        Dim userChoice As MsgBoxResult = MsgBox(msgText, MsgBoxStyle.YesNo, "WebServer...")

        If userChoice = MsgBoxResult.Yes Then
            ' After the Options dialog closes, the CPU settings are read again and the server URL
            ' is rebuilt so the new choice takes effect.
            ctrlPanelAction.options()
            ctrlPanelAction.ShowDialog()
            readSettingsCPU()

            GlobalSettings.PBSv12URL = getPBSV12URL()

            pnlMenu.Width = 2016
        End If

    End Sub

    Public Function ZoomPercentageToZoomLevel(zoomPercentage As Double) As Double
        Dim result As Double
        ' Gives the power of 1.2 that equals the percentage. For example, 144% →
        ' log(1.44)/log(1.2) = 2, and 100% → 0.
        result = Math.Log(zoomPercentage / 100) / Math.Log(1.2)
        Return result
    End Function

    Dim newFloatingTabNumber As Integer

    Private Sub lblNewFloatingTab_Click(sender As Object, e As EventArgs) Handles lblNewFloatingTab.Click

        ' If any open form's active control has "FloatingTab" in its text (case-insensitive), that
        ' form is focused instead of opening another one.
        For Each frm As Form In Application.OpenForms
            If frm.ActiveControl Is Nothing Then Continue For
            Dim s As String = frm.ActiveControl.ToString
            If InStr(s, "FloatingTab", CompareMethod.Text) > 0 Then
                frm.Focus()
                Return
            End If
        Next

        NewFloatingTab()
    End Sub

    Public Sub NewFloatingTab()
        Try

            Dim myFloatFrom As New Form
            Dim myFloatingTab As New FloatingTab("")

            myFloatFrom.WindowState = FormWindowState.Maximized
            myFloatFrom.MinimumSize = New Size(800, 800)
            myFloatFrom.Controls.Add(myFloatingTab)
            myFloatingTab.Dock = DockStyle.Fill

            ' The counter only goes up and is never reset, so every window's tag is unique for the
            ' life of this control.
            newFloatingTabNumber = newFloatingTabNumber + 1

            BrowserFloat = BrowserFactory.Create(BrowserContext)
            browserViewFloat = New WinFormsBrowserView(BrowserFloat)
            browserViewFloat.Dock = DockStyle.Fill
            myFloatingTab.Controls.Add(browserViewFloat)
            myFloatFrom.Icon = My.Resources.Peach_icon
            myFloatFrom.Text = "Peach V12"
            myFloatFrom.FormBorderStyle = FormBorderStyle.Sizable

            myFloatFrom.Tag = "F" & newFloatingTabNumber.ToString

            ' The lambda uses this call's local form and tab, so each window's handler sees its
            ' own objects even after the Float fields are replaced. Only main-frame loads are
            ' handled; sub-frame loads are ignored.
            AddHandler browserViewFloat.Browser.FinishLoadingFrameEvent,
                Sub(sender1 As Object, e1 As FinishLoadingEventArgs)
                    If e1.IsMainFrame Then
                        OnPageLoaded(e1)
                        myFloatingTab.pageReady()
                        invokeJSFunctionOnSpecificTab(CStr(myFloatFrom.Tag), "setVBContainterID", CStr(myFloatFrom.Tag))
                    End If
                End Sub
            AddHandler browserViewFloat.KeyDown, AddressOf OnBrowserKeyDown

            ' closeFloatingTabEventFunction runs when the window closes, so it can clean up that
            ' window's tab.
            AddHandler myFloatFrom.FormClosed, AddressOf closeFloatingTabEventFunction

            browserViewFloat.Browser.LoadURL(GlobalSettings.PBSv12URL)
            myFloatFrom.Show()
            myFloatFrom.BringToFront()
        Catch ex As Exception
            ' Errors are caught here and not shown to the user.
            Dim msg As String = ex.Message
        End Try

    End Sub

End Class

''' <summary>
''' EventArgs subclass that carries one string in Data.
''' </summary>
Public Class evArgs
    Inherits EventArgs
    Public Data As String

    Public Sub New(ByVal strData As String)
        Data = strData
    End Sub
End Class
