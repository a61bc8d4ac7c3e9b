' Hosts up to three extra browser tabs (Panel2 to Panel4) beside Panel1, handles the toolbar
' actions around them, and answers calls from web pages. addNewTab reveals the next hidden panel
' and gives it a browser that loads GlobalSettings.PBSv12URL. The tab lists listTabs and listLcn
' are index-matched, so panel N in listTabs takes the x position at the same index in listLcn, and
' both addNewTab and alignTabInOrder rebuild the layout from them. Other handlers open exported
' PDF and spreadsheet files, show setup and import dialogs, keep zoom, window and URL values in
' ini files under GlobalSettings.storeFolder, and pass page calls to WebPageCall. Option Compare
' Text makes the string = and InStr checks here ignore case.
Option Compare Text

Imports Microsoft.Win32
Imports System.IO
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Partial Public Class PeachAppCtrl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Views for tabs 2 to 4; each pairs with the Browser field of the same number and is placed
    ''' inside pnlWebPage of that number when addNewTab first reveals the panel.
    ''' </summary>
    Dim browserView2 As DotNetBrowser.WinForms.WinFormsBrowserView
    Dim browserView3 As DotNetBrowser.WinForms.WinFormsBrowserView
    Dim browserView4 As DotNetBrowser.WinForms.WinFormsBrowserView

    Dim Browser2 As DotNetBrowser.Browser
    Dim Browser3 As DotNetBrowser.Browser
    Dim Browser4 As DotNetBrowser.Browser

    ''' <summary>
    ''' Passed to BrowserFactory.Create for every tab that addNewTab builds, so all tabs share this
    ''' one context; it has to be assigned before the first new tab is added.
    ''' </summary>
    Public BrowserContext As DotNetBrowser.BrowserContext

    ''' <summary>
    ''' Checks Panel2, then Panel3, then Panel4 and opens only the first hidden one; when all three
    ''' are visible no tab is added and only the layout block runs.
    ''' </summary>
    Public Sub addNewTab()
        ' The buttons stay hidden while the tabs change and are shown again once they are moved
        ' past the last tab.
        pnlNewTabButtons.Visible = False
        Application.DoEvents()

        If Panel2.Visible = False Then
            Panel2.Width = Panel1.Width
            Panel2.Visible = True
            listTabs.Add(Panel2)
            ' After Add, Count - 1 is the new panel's index, so with only Panel1 listed Panel2
            ' becomes item 1 and takes listLcn(1); listLcn must hold at least as many entries as
            ' listTabs.
            listTabs.Item(listTabs.Count - 1).Location = New Point(listLcn.Item(listTabs.Count - 1), Panel1.Top)
            Application.DoEvents()

            Browser2 = DotNetBrowser.BrowserFactory.Create(BrowserContext)
            browserView2 = New DotNetBrowser.WinForms.WinFormsBrowserView(Browser2)
            browserView2.Dock = DockStyle.Fill

            pnlWebPage2.Controls.Add(browserView2)

            ' The handler is attached before LoadURL so that it also sees the first page the tab
            ' loads.
            AddHandler browserView2.Browser.FinishLoadingFrameEvent, AddressOf Browser2_FinishLoadingFrameEvent

            browserView2.Browser.LoadURL(GlobalSettings.PBSv12URL)
            activateTab(2, False)
        ElseIf Panel3.Visible = False Then
            Panel3.Width = Panel1.Width
            Panel3.Visible = True
            listTabs.Add(Panel3)
            listTabs.Item(listTabs.Count - 1).Location = New Point(listLcn.Item(listTabs.Count - 1), Panel1.Top)
            Application.DoEvents()

            Browser3 = DotNetBrowser.BrowserFactory.Create(BrowserContext)
            browserView3 = New DotNetBrowser.WinForms.WinFormsBrowserView(Browser3)
            browserView3.Dock = DockStyle.Fill

            pnlWebPage3.Controls.Add(browserView3)

            AddHandler browserView3.Browser.FinishLoadingFrameEvent, AddressOf Browser3_FinishLoadingFrameEvent

            browserView3.Browser.LoadURL(GlobalSettings.PBSv12URL)
            activateTab(3, False)
        ElseIf Panel4.Visible = False Then
            Panel4.Width = Panel1.Width
            Panel4.Visible = True
            listTabs.Add(Panel4)
            listTabs.Item(listTabs.Count - 1).Location = New Point(listLcn.Item(listTabs.Count - 1), Panel1.Top)
            Application.DoEvents()

            Browser4 = DotNetBrowser.BrowserFactory.Create(BrowserContext)
            browserView4 = New DotNetBrowser.WinForms.WinFormsBrowserView(Browser4)
            browserView4.Dock = DockStyle.Fill

            pnlWebPage4.Controls.Add(browserView4)

            AddHandler browserView4.Browser.FinishLoadingFrameEvent, AddressOf Browser4_FinishLoadingFrameEvent

            browserView4.Browser.LoadURL(GlobalSettings.PBSv12URL)
            activateTab(4, False)
        End If

#Region "Set Tab Position"
        ' Four is Panel1 plus the three extra panels, so the new-tab panel shows only while a slot
        ' is free.
        pnlNewTab.Visible = False
        If listTabs.Count < 4 Then pnlNewTab.Visible = True

        ' Each pass overwrites the button position, so it ends 5 pixels past the right edge of the
        ' last tab; a last tab at X 300 with width 150 puts the buttons at X 455.
        For I = 0 To listTabs.Count - 1
            Dim x1 As Integer = listLcn.Item(I)
            pnlNewTabButtons.Location = New Point(listTabs.Item(I).Width + listTabs.Item(I).Location.X + 5, pnlNewTabButtons.Location.Y)
        Next
        pnlNewTabButtons.Visible = True

        ' With the new-tab panel showing, the floating-tab button sits 41 pixels to its right;
        ' otherwise it takes position 0.
        If pnlNewTab.Visible = True Then
            pnlNewTab.Location = New Point(0, 0)
            pnlNewFloatingTab.Location = New Point(41, 0)
        Else
            pnlNewTab.Location = New Point(0, 0)
            pnlNewFloatingTab.Location = New Point(0, 0)
        End If
#End Region

        Application.DoEvents()
    End Sub

    Private Sub picTabClose1_Click(sender As Object, e As EventArgs) Handles picTabClose1.Click

    End Sub

    ''' <summary>
    ''' Each close handler first activates its own tab, then passes the same number to closeWebPage.
    ''' </summary>
    Private Sub picTabClose2_Click(sender As Object, e As EventArgs) Handles picTabClose2.Click
        activateTab(2, False)
        closeWebPage(2)
    End Sub

    Private Sub picTabClose3_Click(sender As Object, e As EventArgs) Handles picTabClose3.Click
        activateTab(3, False)
        closeWebPage(3)
    End Sub

    Private Sub picTabClose4_Click(sender As Object, e As EventArgs) Handles picTabClose4.Click
        activateTab(4, False)
        closeWebPage(4)
    End Sub

    Private Sub picTabClose5_Click(sender As Object, e As EventArgs) Handles picTabClose5.Click
        activateTab(5, False)
        closeWebPage(5)
    End Sub

    ''' <summary>
    ''' Re-packs the tabs: each listTabs entry moves to the listLcn slot of its index, headers are
    ''' renumbered, the buttons follow the last tab, and a tab is activated again.
    ''' </summary>
    Public Sub alignTabInOrder()
        ' With one tab or none the tabs keep their positions, but renumbering and reactivation
        ' still run.
        If listTabs.Count > 1 Then
            For I = 0 To listTabs.Count - 1
                Dim x1 As Integer = listLcn.Item(I)
                listTabs.Item(I).Location = New Point(x1, 4)
            Next
        End If

        Application.DoEvents()

#Region "Set Tab Position"
        pnlNewTab.Visible = False
        If listTabs.Count < 4 Then pnlNewTab.Visible = True


        For I = 0 To listTabs.Count - 1
            Dim x1 As Integer = listLcn.Item(I)
            pnlNewTabButtons.Location = New Point(listTabs.Item(I).Width + listTabs.Item(I).Location.X + 5, pnlNewTabButtons.Location.Y)

            ' Controls(1) of each tab keeps its text from the third character on behind the new
            ' number, so "3.Sales" at index 1 becomes "2.Sales"; every tab must have at least two
            ' child controls and a two-character prefix.
            listTabs.Item(I).Controls(1).Text = I + 1 & "." & Mid(listTabs.Item(I).Controls(1).Text, 3, 100)
        Next
        pnlNewTabButtons.Visible = True

        Application.DoEvents()

        If pnlNewTab.Visible = True Then
            pnlNewTab.Location = New Point(0, 0)
            pnlNewFloatingTab.Location = New Point(41, 0)
        Else
            pnlNewTab.Location = New Point(0, 0)
            pnlNewFloatingTab.Location = New Point(0, 0)
        End If

#End Region
        Application.DoEvents()

        ' The choice goes by which panels are visible, taking the highest-numbered one, not by
        ' position in listTabs.
        If Panel4.Visible = True Then
            activateTab(4, False)
        ElseIf Panel3.Visible = True Then
            activateTab(3, False)

        ElseIf Panel2.Visible = True Then
            activateTab(2, False)

        Else
            activateTab(1, False)
        End If

        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The close icons switch to the delete image under the mouse and back to the gray image when
    ''' it leaves.
    ''' </summary>
    Private Sub picTabClose1_MouseEnter(sender As Object, e As EventArgs) Handles picTabClose1.MouseEnter
        picTabClose1.Image = My.Resources.delete_16
    End Sub

    Private Sub picTabClose1_MouseLeave(sender As Object, e As EventArgs) Handles picTabClose1.MouseLeave
        picTabClose1.Image = My.Resources.navigate_gray_16
    End Sub

    Private Sub picTabClose2_MouseEnter(sender As Object, e As EventArgs) Handles picTabClose2.MouseEnter
        picTabClose2.Image = My.Resources.delete_16
    End Sub

    Private Sub picTabClose2_MouseLeave(sender As Object, e As EventArgs) Handles picTabClose2.MouseLeave
        picTabClose2.Image = My.Resources.navigate_gray_16
    End Sub

    Private Sub picTabClose3_MouseEnter(sender As Object, e As EventArgs) Handles picTabClose3.MouseEnter
        picTabClose3.Image = My.Resources.delete_16
    End Sub

    Private Sub picTabClose3_MouseLeave(sender As Object, e As EventArgs) Handles picTabClose3.MouseLeave
        picTabClose3.Image = My.Resources.navigate_gray_16
    End Sub

    Private Sub picTabClose4_MouseEnter(sender As Object, e As EventArgs) Handles picTabClose4.MouseEnter
        picTabClose4.Image = My.Resources.delete_16
    End Sub

    Private Sub picTabClose4_MouseLeave(sender As Object, e As EventArgs) Handles picTabClose4.MouseLeave
        picTabClose4.Image = My.Resources.navigate_gray_16
    End Sub

    Private Sub picTabClose5_MouseEnter(sender As Object, e As EventArgs) Handles picTabClose5.MouseEnter

    End Sub

    Private Sub picTabClose5_MouseLeave(sender As Object, e As EventArgs) Handles picTabClose5.MouseLeave

    End Sub

#Region "Add New Tab"
    ''' <summary>
    ''' Each new-tab label shows its bright image under the mouse and its dim image otherwise.
    ''' </summary>
    Private Sub lblNewTab_MouseEnter(sender As Object, e As EventArgs) Handles lblNewTab.MouseEnter
        lblNewTab.Image = My.Resources.element_new
    End Sub

    Private Sub lblNewTab_MouseLeave(sender As Object, e As EventArgs) Handles lblNewTab.MouseLeave
        lblNewTab.Image = My.Resources.element_new_16_inactive
    End Sub

    Private Sub lblNewFloatingTab_MouseEnter(sender As Object, e As EventArgs) Handles lblNewFloatingTab.MouseEnter
        lblNewFloatingTab.Image = My.Resources.element_copy_16
    End Sub

    Private Sub lblNewFloatingTab_MouseLeave(sender As Object, e As EventArgs) Handles lblNewFloatingTab.MouseLeave
        lblNewFloatingTab.Image = My.Resources.element_copy_dim_16
    End Sub
#End Region

    ''' <summary>
    ''' Returns the file text, "" when the file is missing, or "!" plus the exception message on any
    ''' failure, so callers tell errors apart by the leading "!".
    ''' </summary>
    Function getFileData(ByVal folderName As String, ByVal fileName As String) As String
        Dim functionReturnValue As String

        Try
            Dim curName As String = System.AppDomain.CurrentDomain.BaseDirectory
            ' Every "./" is replaced by the program's base directory, so "./data" becomes that
            ' directory followed by "data".
            folderName = folderName.Replace("./", curName)

            If File.Exists(folderName _
            & "\" & fileName) = True Then
                Dim stringTest As String
                stringTest = File.ReadAllText _
               (folderName & "\" & fileName)
                functionReturnValue = stringTest
            Else
                functionReturnValue = ""
            End If
        Catch ex As Exception
            functionReturnValue = "!" & ex.Message
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Builds the path as getFileData does, but has no Try, so a failure goes to the caller; the
    ''' return type is undeclared, so the result comes back as Object.
    ''' </summary>
    Function getFileDate(ByVal folderName As String, ByVal fileName As String)

        Dim curName As String = System.AppDomain.CurrentDomain.BaseDirectory
        folderName = folderName.Replace("./", curName)
        Dim returnDate As String = File.GetLastWriteTime(folderName _
                                                         & "\" & fileName).ToString("yyyy/MM/dd HH:mm")
        Return returnDate
    End Function

    ''' <summary>
    ''' options prepares the dialog before the modal ShowDialog; after it closes the URL is read
    ''' again, so tabs opened later load the new address while open tabs keep theirs.
    ''' </summary>
    Sub imgSetup_Click(sender As Object, e As EventArgs) Handles imgSetup.Click
        ctrlPanelAction.options()
        ctrlPanelAction.ShowDialog()
        readSettingsCPU()

        GlobalSettings.PBSv12URL = getPBSV12URL()

        pnlMenu.Width = 2016


    End Sub

    ''' <summary>
    ''' The factor is DpiX over 96; at 144 DPI it is 1.5, so a form 1050 pixels high counts as 700
    ''' and is maximised because that is below 800.
    ''' </summary>
    Private Sub ScaleForm(ByVal WindowsForm As System.Windows.Forms.Form)

        Using G As System.Drawing.Graphics = WindowsForm.CreateGraphics
            Dim factorX As Single = 1 'Default Value for 100% screen resolution
            Dim factorY As Single = 1 'Default Value for 100% screen resolution
            If G.DpiX > 96 Then
                factorX = G.DpiX / 96
            End If 'Increase Factor if higher resolution
            Dim screenWidth As Integer = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width / factorX)
            Dim screenHeight As Integer = CInt(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height / factorX)
            Dim normalHeight As Integer = CInt(WindowsForm.Height / factorX)
            Dim normalWidth As Integer = CInt(WindowsForm.Width / factorX)
            If normalHeight < 800 Then WindowsForm.WindowState = FormWindowState.Maximized
            If Not WindowsForm.AutoScaleDimensions = WindowsForm.CurrentAutoScaleDimensions Then 'Only do this if we have to
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Hiding lblCPU is also what lets storeActiveURL write its file, since it writes only while
    ''' the label is hidden.
    ''' </summary>
    Private Sub readSettingsCPU()
        lblCPU.Visible = False
        Timer1.Enabled = False
    End Sub

    ''' <summary>
    ''' The built-in viewer is used only when the DLL in the startup folder reports exactly the
    ''' expected version string; otherwise the user is offered an update.
    ''' </summary>
    Sub checkWhichPreviewMethodToUse()
        Dim dllVer As String
        Dim oMsg As String, iReply As MsgBoxResult
        Dim pathname As String = Application.StartupPath & "/PdfPrintingNet.dll"


        If File.Exists(pathname) = True Then
            Dim fileVer As FileVersionInfo
            fileVer = FileVersionInfo.GetVersionInfo(pathname)
            dllVer = fileVer.FileVersion

            If dllVer = "4.7.7.0" Then
                displayPDFViaViewer()
                Exit Sub
            End If
        End If

        oMsg = "There is a new version for " _
                 & "Viewing PDF documents and other " _
                 & "improvements under the bonnet." & vbCrLf & vbCrLf _
                 & "Download now...?"
        iReply = MsgBox(oMsg, MsgBoxStyle.YesNo, "New Document Viewer...")
        ' On Yes the options dialog opens for the download and the PDF is not shown; on No it
        ' opens in the system's default handler.
        If iReply = MsgBoxResult.Yes Then
            ctrlPanelAction.options()
            MsgBox("Click 'Download PeachApp Update' in top right corner " _
                   & "to start the process...")
            ctrlPanelAction.ShowDialog()
        Else
            displayPDFViaSystemDefault()
        End If
    End Sub

    Private Sub displayPDFViaViewer()
        Try

            Dim pdfForm As New Form
            pdfForm.WindowState = FormWindowState.Maximized

            ' Spaces in the folder and file name become "~" so that the single space left splits
            ' the two parts; folder "C:\My Exports" and file "Report 1.pdf" give "C:\My~Exports
            ' Report~1.pdf".
            Dim param As String = Trim(GlobalSettings.exportFolder).Replace(" ", "~") _
                                  & " " & GlobalSettings.PDFFileName.Replace(" ", "~")


            Dim RptView As New RptView(param)

            pdfForm.AutoScaleMode = AutoScaleMode.None
            pdfForm.AutoSize = True

            pdfForm.Controls.Add(RptView)

            RptView.Dock = DockStyle.Fill
            RptView.PdfViewer1.Dock = DockStyle.Fill


            ' Show is modeless, so this method returns while the viewer form stays open.
            pdfForm.Show()
            pdfForm.BringToFront()

        Catch ex As Exception
            displayPDFViaSystemDefault()
            Exit Sub
        End Try

    End Sub

    Sub displayPDFViaSystemDefault()
        Try
            Dim dfltpath As String
            dfltpath = GlobalSettings.exportFolder & "\" & GlobalSettings.PDFFileName
            ' Process.Start with a document path opens it with the program tied to its file type;
            ' errors come back as a message starting with "!".
            Process.Start(dfltpath)
        Catch ex As Exception
            MsgBox("!" & ex.Message)
        End Try
    End Sub

    Private Sub displayPDF()
        Exit Sub
    End Sub

    Private Sub displayXLS()
        Dim psi = New ProcessStartInfo
        Dim myFile = Trim(GlobalSettings.exportFolder & "\" & GlobalSettings.XLSFileName)
        With psi
            .WindowStyle = ProcessWindowStyle.Maximized
            .Arguments = "/r " & Chr(34) & myFile.Trim & Chr(34)
        End With
        Dim p As New Process
        Try
            Me.Focus()
            ' The file opens through its file type; the inner Try lets a failed wait or activation
            ' pass silently once the file has been started.
            p = Process.Start(myFile)
            Try
                ' Waits at most 2000 ms, then brings that process's window forward by its id.
                p.WaitForExit(2000)
                AppActivate(p.Id)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' A start failure whose message contains "file specified" is reported as no installed
            ' spreadsheet program; other failures show their message.
            If InStr(LCase(ex.Message), "file specified") > 0 Then
                MsgBox("!Can't find an installed version of Excel...")

            Else
                MsgBox("!" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first line as height:width:top:left; "600:800:10:20" sets Height 600, Width 800,
    ''' Top 10 and Left 20.
    ''' </summary>
    Function getScreenSetings() As Boolean
        Dim settingsFile As String = GlobalSettings.storeFolder & "\pbsscreen.ini"
        Dim sLine As String
        If File.Exists(settingsFile) = True Then
            Dim logFileStream As New FileStream(settingsFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim sr As New StreamReader(logFileStream)
            Try
                sLine = sr.ReadLine
                ' Lines with fewer than four fields, or whose first field is "Maximised" in any
                ' case, leave the size unchanged; Val turns a non-numeric field into 0.
                If sLine.Split(CChar(":")).Length > 3 Then
                    If sLine.Split(CChar(":"))(0) <> ("Maximised") Then

                        Me.Height = Val(sLine.Split(CChar(":"))(0))
                        Me.Width = Val(sLine.Split(CChar(":"))(1))
                        Me.Top = Val(sLine.Split(CChar(":"))(2))
                        Me.Left = Val(sLine.Split(CChar(":"))(3))
                    End If
                End If
            Catch ex As Exception
            End Try

            sr.Close()
            logFileStream.Close()
        End If

        Return True
    End Function

    Function saveScreenSettings() As Boolean
        Dim pathname As String = GlobalSettings.storeFolder & "\pbsscreen.ini"
        ' FileMode.Create makes a new file or empties an existing one.
        Dim logFileStream As New FileStream(pathname, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim sw As New StreamWriter(logFileStream)
        Try

        Catch ex As Exception
            Return False
        End Try
        sw.Close()
        logFileStream.Close()
        Return True
    End Function

    ''' <summary>
    ''' Reads a zoom percentage from the first line; a missing file or a zero, blank or non-numeric
    ''' value leaves the zoom as it is.
    ''' </summary>
    Function getZoomSetings() As Boolean
        Dim settingsFile As String = GlobalSettings.storeFolder & "\pbszoom.ini"
        Dim sLine As String
        Dim zlvl As Double = 0
        If File.Exists(settingsFile) = True Then
            Dim logFileStream As New FileStream(settingsFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim sr As New StreamReader(logFileStream)
            Try
                sLine = sr.ReadLine
                zlvl = Val(sLine)
            Catch ex As Exception

            End Try
            sr.Close()
            logFileStream.Close()
        End If
        If zlvl > 0 Then
            ' The stored value is a percentage, so it is converted by ZoomPercentageToZoomLevel
            ' before being applied.
            setZoomLevel(ZoomPercentageToZoomLevel(zlvl))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Replaces pbszoom.ini with the single line that getZoomSetings reads back.
    ''' </summary>
    Function saveZoomSettings(zoomLvl As Double) As Boolean
        Dim pathname As String = GlobalSettings.storeFolder & "\pbszoom.ini"
        Dim logFileStream As New FileStream(pathname, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim sw As New StreamWriter(logFileStream)
        Try
            sw.WriteLine(zoomLvl)
        Catch ex As Exception
            Return False
        End Try
        sw.Close()
        logFileStream.Close()
        Return True
    End Function

    ''' <summary>
    ''' Overwrites v12url.ini with the given address only while lblCPU is hidden; it returns True
    ''' also when nothing is written.
    ''' </summary>
    Function storeActiveURL(activeurl As String) As Boolean
        If lblCPU.Visible = False Then
            Dim pathname As String = GlobalSettings.storeFolder & "\v12url.ini"
            Dim logFileStream As New FileStream(pathname, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim sw As New StreamWriter(logFileStream)
            Try
                sw.WriteLine(activeurl)
            Catch ex As Exception
                Return False
            End Try
            sw.Close()
            logFileStream.Close()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Both PDF entry points go through the same version check before a viewer is picked.
    ''' </summary>
    Sub imgPDF_Click(sender As Object, e As EventArgs) Handles imgPDF.Click
        checkWhichPreviewMethodToUse()
    End Sub

    Sub altDisplayPDFFunction()
        checkWhichPreviewMethodToUse()
    End Sub

    Sub imgXLS_Click(sender As Object, e As EventArgs) Handles imgXLS.Click
        displayXLS()
    End Sub

    ''' <summary>
    ''' Shows the full status text in a box, then calls closeVBMessage.
    ''' </summary>
    Private Sub pnlStatus_Click(sender As Object, e As EventArgs) Handles pnlStatus.Click
        Dim InformationMsg As String
        InformationMsg = lblStatus.Text
        MsgBox(InformationMsg)
        closeVBMessage()
    End Sub

    Sub imgGLExport_Click(sender As Object, e As EventArgs) Handles imgGLExport.Click
        ' The export dialog gets the current command array, runs modally, and is disposed once it
        ' closes.
        Dim glCalls As New GLExport

        glCalls.readCommand(GlobalSettings.strFct)
        glCalls.ShowDialog()
        glCalls.Dispose()
    End Sub

    Sub imgPBSImport_Click(sender As Object, e As EventArgs) Handles imgPBSImport.Click
        Dim pnlImport As PBSImportPanel

        Dim lastForm As String = ""

        pnlImport = New PBSImportPanel

        ' If an open form's active control names the import panel (case ignored under Option
        ' Compare Text), that form gets focus and no second panel opens.
        For Each ff As Form In Application.OpenForms

            Dim frmFocus As Form = ff
            If frmFocus.ActiveControl Is Nothing Then Continue For
            lastForm = frmFocus.ActiveControl.ToString

            If InStr(lastForm, "pbsimport") > 0 Then
                Application.OpenForms.Item(ff.Name).Focus()
                Exit Sub
            End If
        Next

        ' The new import panel is shown modeless, so it can stay open beside this control.
        Dim pnlImp As New PBSImportPanel

        pnlImp.readCommand(GlobalSettings.strFct)
        pnlImp.Show()
    End Sub

    Sub imgControlPanel_Click(sender As Object, e As EventArgs) Handles imgControlPanel.Click
        Dim setupCtrl As New CtrlPanel
        AddHandler setupCtrl.CtrlPanelEvents, AddressOf ctrlPanelEvent

        ' Element 3 of strFct picks the setup routine, so the array needs at least four items;
        ' with no match the dialog still opens without setup.
        If LCase(GlobalSettings.strFct(3)) = "optimise" Then
            setupCtrl.optimise(GlobalSettings.strFct)
        End If

        If LCase(GlobalSettings.strFct(3)) = "options" Then
            setupCtrl.options()
        End If
        If LCase(GlobalSettings.strFct(3)) = "genstats" Then
            setupCtrl.genstats((GlobalSettings.strFct))
        End If
        If LCase(GlobalSettings.strFct(3)) = "eom" Then
            setupCtrl.eom((GlobalSettings.strFct))
        End If
        If LCase(GlobalSettings.strFct(3)) = "backuptoworkstation" Then
            setupCtrl.workstationbackup((GlobalSettings.strFct))
        End If
        If LCase(GlobalSettings.strFct(3)) = "remotefilemanager" Then
            setupCtrl.remotefilemgr((GlobalSettings.strFct))
        End If


        setupCtrl.ShowDialog()
        setupCtrl.Dispose()
    End Sub

    ''' <summary>
    ''' Handles jsNetBridge calls from pages by joining name and parameters with "~" and passing
    ''' them, with the browser id, to WebPageCall.
    ''' </summary>
    Function processFunction(fnName As String, fnParams As String, Optional browserID As String = "") Handles jsNetBridge.jsBridgeEvent

        Dim pbsFunctionCall As String = fnName & "~" & fnParams
        Dim bridgeMessage As String = ""

        Try

            bridgeMessage = WebPageCall(pbsFunctionCall, browserID)

        Catch ex As Exception
            Dim sMessage = ex.Message

            ' An error about a channel already closed is passed over without a message, so the
            ' reply stays "".
            If InStr(LCase(sMessage), "channel is already closed") > 0 Then
                Exit Try
            End If

            MsgBox("Bridge Message: " & sMessage)
        End Try

        ' The reply is stored globally as well as returned, so it is empty whenever WebPageCall
        ' failed.
        GlobalSettings.vbReturnString = bridgeMessage

        Return bridgeMessage
    End Function


End Class
