' Hosts the web application inside a Chromium browser control and bridges it to desktop features.
' The constructor sets Chromium switches and debug flags before any browser exists, and Load then
' reads the version from a sibling control, prepares folders, chooses the server URL and creates
' the first browser. Every main-frame load puts the .NET bridge on the page's window and sets the
' zoom. Other methods send script and zoom to the tab picked by activeTab, and keep department,
' printer and cache-clear settings in small ini files under storeFolder. Cache clearing and failed
' browser creation end by raising AppEvent so the host reloads.
Option Compare Text

Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.Math

Imports PBS.BLL
Imports PBS.BLL.Data

Imports DotNetBrowser
Imports DotNetBrowser.Events
Imports DotNetBrowser.WinForms

Imports Microsoft.VisualBasic.DateAndTime


Partial Public Class PeachAppCtrl
    Inherits UserControl

    ''' <summary>
    ''' Panel whose events this control handles through WithEvents.
    ''' </summary>
    Private WithEvents ctrlPanelAction As New CtrlPanel

    ''' <summary>
    ''' Number (1 to 4) of the docked tab that invokeJSFunction and setZoomLevel act on; any other
    ''' value makes both do nothing to docked tabs.
    ''' </summary>
    Dim activeTab As Integer = 1
    Dim _skipPreviewKeyDown As Boolean = False
    Dim priorZoomMode As String = ""

    Private toolTip1 As New ToolTip()

    ''' <summary>
    ''' Left offsets for up to four tab headers, filled once in Load.
    ''' </summary>
    Dim listLcn As New List(Of Integer)
    ''' <summary>
    ''' Tab header panels in open order; the close loops compare its Count against tab numbers 4
    ''' down to 2, so only tabs present in this list get closed.
    ''' </summary>
    Dim listTabs As New List(Of Panel)
    Dim lastKeyData As Keys = Keys.None

    Public Sub New()
        MyBase.New()

        ' Chromium switches are global, so they must be set here, before Load creates the first
        ' browser; these two turn off overscroll history navigation and pinch zoom.
        Dim arguments(1) As String
        arguments(0) = "--overscroll-history-navigation=0"
        arguments(1) = "--disable-pinch"
        BrowserPreferences.SetChromiumSwitches(arguments)

        If System.Diagnostics.Debugger.IsAttached Then
            GlobalSettings.devMode = True
        End If

        ' Debug mode turns on when the executable path contains "_debug" or a _enableDebug.pbs
        ' file sits beside the executable; a debugger being attached sets devMode instead.
        If InStr(LCase(System.Windows.Forms.Application.ExecutablePath), "_debug", CompareMethod.Text) > 0 Or File.Exists(System.Windows.Forms.Application.StartupPath & "\_enableDebug.pbs") Then
            debugMode = True
        End If

        ' In either mode Chromium also opens a remote debugging port, whose URL Load can write to
        ' debug.pbs.
        If GlobalSettings.devMode Or debugMode Then
            ReDim arguments(0)
            arguments(0) = "--remote-debugging-port=9222"
            BrowserPreferences.SetChromiumSwitches(arguments)
        End If

        FloatingTab.SetProcessDPIAware()
        InitializeComponent()
    End Sub

    Private Sub PeachAppCtrl_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        Me.PreventFlicker()
        Me.readSettingsCPU()

        Dim dllVersionStr As String = ""

        Dim index As Integer = 0
        ' Me.Parent must already be set when Load runs. The first sibling whose ToString contains
        ' "veldalor" provides the version shown in the caption and kept for script; if none
        ' matches, the caption has no version.
        For i As Integer = index To Me.Parent.Controls.Count - 1
            If InStr(LCase(Me.Parent.Controls(i).ToString), "veldalor", CompareMethod.Text) > 0 Then
                dllVersionForJS = Me.Parent.Controls(i).ProductVersion.ToString
                dllVersionStr = " (v" & dllVersionForJS & ") "
                ' A product name containing "32Bit" sets the 32-bit flag; Option Compare Text
                ' makes the match ignore case despite the LCase.
                If InStr(LCase(Me.Parent.Controls(i).ProductName), "32Bit") > 0 Then
                    peachApp32Mode = True
                End If
                Exit For
            End If
        Next

        RaiseEvent AppEvent("VeldaLor:caption:Peach Online - V12 " & dllVersionStr, Nothing)

        Dim width As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim height As Integer = Screen.PrimaryScreen.Bounds.Height

        ' Each offset is a multiple of Panel1's width plus a gap that grows by 3 per tab; with a
        ' width of 100 the offsets are 5, 110, 213 and 316.
        listLcn.Add(5)
        listLcn.Add(Me.Panel1.Width * 1 + 5 + 5)
        listLcn.Add(Me.Panel1.Width * 2 + 5 + 8)
        listLcn.Add(Me.Panel1.Width * 3 + 5 + 11)

        listTabs.Add(Me.Panel1)

        Me.pnlNewTab.Visible = True
        Me.pnlNewTabButtons.Location = New System.Drawing.Point(Me.Panel1.Width + Me.Panel1.Location.X + 5, Me.pnlNewTabButtons.Location.Y)

        Me.pnlNewFloatingTab.Visible = True

        ' The folders must exist before deletePriorPDFExports lists exportFolder and before the
        ' browser context uses the Chromium cache folder.
        checkExportDirectories(storeFolder)
        checkExportDirectories(exportFolder)
        checkExportDirectories(uploadFolder)
        checkExportDirectories(chromeCacheLocation)

        Me.deletePriorPDFExports()

        Me.lblTab1.Cursor = Cursors.Hand
        Me.lblTab2.Cursor = Cursors.Hand
        Me.lblTab3.Cursor = Cursors.Hand
        Me.lblTab4.Cursor = Cursors.Hand
        Me.lblTab5.Cursor = Cursors.Hand

        Me.lblTab1.UseCompatibleTextRendering = True
        Me.lblTab2.UseCompatibleTextRendering = True
        Me.lblTab3.UseCompatibleTextRendering = True
        Me.lblTab4.UseCompatibleTextRendering = True

        ' Called before the browser is created, because choosing the URL can block while hosts are
        ' probed.
        GlobalSettings.PBSv12URL = Me.getPBSV12URL()

        Try
            ' One context, with its cache at chromeCacheLocation and proxy auto-detection, backs
            ' Browser1 and is the context whose cache the clear-cache methods empty.
            BrowserParams = New BrowserContextParams(GlobalSettings.chromeCacheLocation)
            BrowserParams.ProxyConfig = New AutoDetectProxyConfig()

            BrowserContext = New BrowserContext(BrowserParams)
            Browser1 = BrowserFactory.Create(BrowserContext)

            browserView1 = New WinFormsBrowserView(Browser1)
            browserView1.Dock = DockStyle.Fill
            Me.pnlWebPage1.Controls.Add(browserView1)

        Catch ex As Exception
            GlobalSettings.share_addToLogFile("Failed to create Browser")

            Dim temporaryFilesFolder As String = Environment.GetEnvironmentVariable("temp", EnvironmentVariableTarget.User)
            Dim dotnetbrowserTempPath As String = temporaryFilesFolder & "\dotnetbrowser-chromium"

            Dim errMessage As String = ex.Message
            ' When Chromium itself reports the failure, the user's dotnetbrowser-chromium temp
            ' folder is renamed with a day-month-year suffix and the host is asked to reload. The
            ' move is skipped if that day's name already exists, so this repair runs at most once
            ' per day.
            If InStr(errMessage, "Failed to create Browser") > 0 Then
                Dim newFolderName = dotnetbrowserTempPath & "_" & Format(Now, "dd/MMM/yyyy").Replace("/", "")
                Try
                    If Directory.Exists(dotnetbrowserTempPath) AndAlso Not Directory.Exists(newFolderName) Then
                        Directory.Move(dotnetbrowserTempPath, newFolderName)

                        GlobalSettings.share_addToLogFile("Failed to create Browser, but managed to delete chromium folder")
                        RaiseEvent AppEvent("VeldaLor:repair:Reload Required", Nothing)
                        Exit Sub
                    End If
                Catch ex2 As Exception
                    Dim errMessage2 As String = ex2.Message

                    GlobalSettings.share_addToLogFile("Failed to rename chromium folder: " & errMessage2)
                End Try
            End If

            ' Any other failure, or a failed rename, ends in a message box and leaves Load early:
            ' no page loads, no handlers are attached and printers are not read.
            errMessage = "Error Creating Browser: " & ex.Message
            If Not IsNothing(ex.InnerException) Then errMessage = errMessage & ". Addition Info: " & ex.InnerException.ToString
            GlobalSettings.share_addToLogFile(errMessage)
            errMessage = errMessage & vbNewLine & vbNewLine & "Consider the following actions:"
            errMessage = errMessage & vbNewLine & vbNewLine & "1. Try clearing " & temporaryFilesFolder & "\dotnetbrowser-chromium folder."
            errMessage = errMessage & vbNewLine & vbNewLine & "2. If problem persists, check MS Framework 4.5 (repair or install SDK)"
            MsgBox(errMessage)
            Exit Sub
        End Try

        ' Tab 1 attaches its load handler here; tabs 2 to 4 reach the same OnPageLoaded through
        ' their own handlers.
        AddHandler browserView1.Browser.FinishLoadingFrameEvent, Sub(s, ev) OnPageLoaded(ev)
        AddHandler browserView1.KeyDown, AddressOf OnBrowserKeyDown

        browserView1.Browser.LoadURL(GlobalSettings.PBSv12URL)

        If (GlobalSettings.devMode Or debugMode) Then debugURL = browserView1.Browser.GetRemoteDebuggingURL

        ' debug.pbs is only overwritten, never created: FileMode.Create truncates it to hold just
        ' the current remote debugging URL.
        If (GlobalSettings.devMode Or debugMode) And File.Exists(System.Windows.Forms.Application.StartupPath & "\debug.pbs") Then
            Dim fstr As New FileStream(System.Windows.Forms.Application.StartupPath & "\debug.pbs", FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim strm As New StreamWriter(fstr)
            strm.WriteLine(debugURL)
            strm.Close()
            fstr.Close()
        End If

        toolTip1.AutoPopDelay = 5000
        toolTip1.InitialDelay = 1000
        toolTip1.ReshowDelay = 500
        toolTip1.ShowAlways = True

        toolTip1.SetToolTip(Me.imgSetup, "Open Options ...")
        toolTip1.SetToolTip(Me.picTabClose1, "Close Tab ...")
        toolTip1.SetToolTip(Me.picTabClose2, "Close Tab ...")
        toolTip1.SetToolTip(Me.picTabClose3, "Close Tab ...")
        toolTip1.SetToolTip(Me.picTabClose4, "Close Tab ...")
        toolTip1.SetToolTip(Me.lblNewTab, "Open New Docked Tab ...")
        toolTip1.SetToolTip(Me.lblNewFloatingTab, "Open New UnDocked Tab ...")

        ' Fills PublicPrinterNames so it is ready before the page asks for printers.
        Me.ReadPrinterINIFile()

    End Sub

    ''' <summary>
    ''' Double buffering with all painting in WM_PAINT cuts flicker while tabs are moved and
    ''' redrawn.
    ''' </summary>
    Private Sub PreventFlicker()
        With Me
            .SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
            .SetStyle(ControlStyles.UserPaint, True)
            .SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            .UpdateStyles()
        End With
    End Sub

    ''' <summary>
    ''' Navigation replaces the page's window object, so the bridge has to be set again after every
    ''' main-frame load; frame loads are skipped so iframes do not get it.
    ''' </summary>
    Private Sub OnPageLoaded(ByVal e As FinishLoadingEventArgs)
        If e.IsMainFrame Then
            Dim jswindow As JSValue = e.Browser.ExecuteJavaScriptAndReturnValue("window")
            jswindow.AsObject.SetProperty("netBridge", jsNetBridge)

            ' Screens 800 pixels high or less get a fixed zoom of -0.5; larger screens use the
            ' saved zoom settings.
            If My.Computer.Screen.Bounds.Size.Height <= 800 Then
                e.Browser.ZoomLevel = -0.5
            Else
                getZoomSetings()
            End If
        End If
    End Sub
    Public Sub deletePriorPDFExports()

        ' The listing sits outside the Try, so a missing export folder raises to the caller; one
        ' delete that fails ends the loop quietly and leaves the rest of the files.
        Dim filePaths As String() = Directory.GetFiles(GlobalSettings.exportFolder)
        Try
            For Each File As String In filePaths
                System.IO.File.Delete(File)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Sub deleteOLDPBSCache()
        Try
            Dim old_peach_web_cache_folder As String = "C:\PBSCache"
            If Directory.Exists(old_peach_web_cache_folder) Then
                Directory.Delete(old_peach_web_cache_folder, True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Dev mode always returns the localhost URL, with no ini read and no probe.
    ''' </summary>
    Private Function getPBSV12URL() As String
        Dim webHost As String = ""

        If GlobalSettings.devMode Then
            webHost = "http://localhost/v12/mdimenu.aspx"
            Return webHost
        Else
            webHost = "http://" & GlobalSettings.getWebServerHost("A") & "/v12/mdimenu.aspx"

            ' If the first line of v12url.ini contains "v12" it replaces the host A URL. When the
            ' file exists, the result is lowercased and ".com.au/" becomes ".net.au/", even when
            ' the line was rejected.
            Dim v12WebURLIniFile As String = storeFolder & "\v12url.ini"
            If File.Exists(v12WebURLIniFile) Then
                Dim fstr As New FileStream(v12WebURLIniFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim strm As New StreamReader(fstr)

                Dim line As String = strm.ReadLine()
                If InStr(line, "v12") > 0 Then webHost = line
                strm.Close()
                fstr.Close()

                webHost = LCase(webHost).Replace(".com.au/", ".net.au/")
            End If

            lblCPU.Visible = False
            ' Host B is used only when the chosen URL does not answer and B does; if both fail the
            ' unreachable URL is still returned.
            If Not IsWebpageOnline(webHost) Then
                Dim webHostB As String = "http://" & GlobalSettings.getWebServerHost("B") & "/v12/mdimenu.aspx"
                If IsWebpageOnline(webHostB) Then
                    webHost = webHostB
                    lblCPU.Visible = True
                    lblCPU.Text = "WebHost-B"
                End If
            End If

            ' Also flags host B when the ini line already points at it, not only after a fallback.
            If InStr(LCase(webHost), GlobalSettings.getWebServerHost("B")) > 0 Then
                lblCPU.Visible = True
                lblCPU.Text = "WebHost-B"
            End If

            Return webHost
        End If
    End Function
    ''' <summary>
    ''' Sends HEAD requests with a 3 s timeout. After a failure with a retry count of 0 to 3 it
    ''' waits 11 × 100 ms and tries again, so there are at most five attempts; the worst case blocks
    ''' the caller for about 5 × 3 s + 4 × 1.1 s ≈ 19.4 s.
    ''' </summary>
    Private Shared Function IsWebpageOnline(ByVal URL As String) As Boolean
        Dim retryCnt As Integer = 0

Begin:
        Try
            Dim request As WebRequest = WebRequest.Create(URL)
            request.Timeout = 3000
            request.Method = "HEAD"
            Dim response As WebResponse = request.GetResponse
            response.Close()

        Catch ex As Exception
            If retryCnt <= 3 Then
                Dim i As Integer = 0
                Do
                    Thread.Sleep(100)
                    i += 1
                Loop Until i > 10
            Else
                Return False
            End If
            retryCnt += 1
            GoTo Begin
        End Try

        Return True
    End Function


    Public Sub OnBrowserKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    End Sub

    Private Sub PeachApp_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    End Sub

    ''' <summary>
    ''' Finds the URL again, so a host that has changed or recovered applies, then reloads every
    ''' docked tab whose panel is visible. It returns True, or False after showing the error.
    ''' </summary>
    Public Function reloadURL()
        Try
            Me.showVBMessage("Re-Loading Web Page(s) ...")

            GlobalSettings.PBSv12URL = Me.getPBSV12URL()
            If Me.pnlWebPage4.Visible Then
                Me.browserView4.Browser.LoadURL(GlobalSettings.PBSv12URL)
            End If

            If Me.pnlWebPage3.Visible Then
                Me.browserView3.Browser.LoadURL(GlobalSettings.PBSv12URL)
            End If

            If Me.pnlWebPage2.Visible Then
                Me.browserView2.Browser.LoadURL(GlobalSettings.PBSv12URL)
            End If

            If Me.pnlWebPage1.Visible Then
                Me.browserView1.Browser.LoadURL(GlobalSettings.PBSv12URL)
            End If

            Me.closeVBMessage()

            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs "name(args);" in the active docked tab, so ("saveWidgetView", "1") runs
    ''' "saveWidgetView(1);". If that call returns a function, the function is then invoked with
    ''' jsArgs as one string argument.
    ''' </summary>
    Public Function invokeJSFunction(ByVal jsFunctionName As String, Optional ByVal jsArgs As String = "")
        Dim jsScript As JSValue = Nothing
        Dim jsFunction As JSFunction
        Dim invokeResult As JSValue
        Dim JS As String = jsFunctionName & "(" & jsArgs & ");"

        Try
            If activeTab = 1 Then
                jsScript = browserView1.Browser.ExecuteJavaScriptAndReturnValue(JS)
            End If

            If activeTab = 2 Then
                jsScript = browserView2.Browser.ExecuteJavaScriptAndReturnValue(JS)
            End If

            If activeTab = 3 Then
                jsScript = browserView3.Browser.ExecuteJavaScriptAndReturnValue(JS)
            End If

            If activeTab = 4 Then
                jsScript = browserView4.Browser.ExecuteJavaScriptAndReturnValue(JS)
            End If

            If Not IsNothing(jsScript) Then
                If jsScript.IsFunction Then
                    jsFunction = jsScript.AsFunction
                    invokeResult = jsFunction.InvokeAndReturnValue(Nothing, jsArgs)
                    invokeResult.IsString()
                End If
            End If
            Return True

        Catch ex As Exception
            ' Errors from saveWidgetView are silent; any other failing function shows a message
            ' box. Both return False.
            If Not jsFunctionName = "saveWidgetView" Then MsgBox(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns "" when the call succeeds or does nothing, and "!" plus the message when it fails.
    ''' </summary>
    Public Function invokeJSFunctionOnSpecificTab(ByVal tabNo As String, ByVal jsFunctionName As String, Optional ByVal jsArgs As String = Nothing) As String
        Dim jsScript As JSValue = Nothing
        Dim JS As String = jsFunctionName & "(" & jsArgs & ");"

        ' A tab id longer than one character sends the script to the floating tab's browser.
        If tabNo.Length > 1 Then
            jsScript = browserViewFloat.Browser.ExecuteJavaScriptAndReturnValue(JS)
            Return ""
        End If

        Dim tab As Integer = NetObj.fnVal(tabNo)
        Try
            ' A docked tab gets the script only while its header panel is visible; for "2", Panel2
            ' must be showing before browserView2 is used.
            If tabNo = 1 And Panel1.Visible Then
                jsScript = browserView1.Browser.ExecuteJavaScriptAndReturnValue(JS)
            End If
            If tabNo = 2 And Panel2.Visible Then
                jsScript = browserView2.Browser.ExecuteJavaScriptAndReturnValue(JS)
            End If
            If tabNo = 3 And Panel3.Visible Then
                jsScript = browserView3.Browser.ExecuteJavaScriptAndReturnValue(JS)
            End If
            If tabNo = 4 And Panel4.Visible Then
                jsScript = browserView4.Browser.ExecuteJavaScriptAndReturnValue(JS)
            End If
            Return ""

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

    End Function

    Public Sub setZoomLevel(ByVal ZLevel As Single)
        ' A floating tab, if one has been opened, gets the same zoom as the active docked tab.
        If newFloatingTabNumber > 0 Then BrowserFloat.ZoomLevel = ZLevel

        If Me.activeTab = 1 Then
            Browser1.ZoomLevel = ZLevel
        End If

        If Me.activeTab = 2 Then
            Browser2.ZoomLevel = ZLevel
        End If

        If Me.activeTab = 3 Then
            Browser3.ZoomLevel = ZLevel
        End If

        If Me.activeTab = 4 Then
            Browser4.ZoomLevel = ZLevel
        End If
    End Sub

    ''' <summary>
    ''' Returns the file's first line, or "" when the file is absent or cannot be read; an empty
    ''' file gives Nothing from ReadLine.
    ''' </summary>
    Public Function ReadLocalDeptINIFile() As String
        Dim line As String = ""
        Dim LocalDeptIniFile As String = storeFolder & "\localdept.ini"
        If File.Exists(LocalDeptIniFile) Then
            'Read the contents of the file
            Dim fstr As New FileStream(LocalDeptIniFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim strm As New StreamReader(fstr)
            Try
                line = strm.ReadLine()
            Catch ex As Exception
                Return ""
            End Try
            strm.Close()
            fstr.Close()

        End If
        Return line
    End Function

    ''' <summary>
    ''' Overwrites localdept.ini with one line; the Boolean results reach callers as the strings
    ''' "True" and "False".
    ''' </summary>
    Public Function SaveLocalDeptINIFile(ByVal dept As String) As String
        'Write to the File

        Dim LocalDeptIniFile As String = storeFolder & "\localdept.ini"
        Dim fstr As New FileStream(LocalDeptIniFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim strm As New StreamWriter(fstr)
        Try
            strm.WriteLine(dept)
        Catch ex As Exception
            Return False
        End Try

        strm.Close()
        fstr.Close()

        Return True
    End Function

    ''' <summary>
    ''' Builds installed printers joined by "@", then "%" and the default printer, then "^" and the
    ''' ini lines joined by "@". For printers A and B, default B, and ini lines x|1 and y|2, the
    ''' result is "A@B%B^x|1@y|2".
    ''' </summary>
    Public Function ReadPrinterINIFile() As String
        PublicPrinterNames = Me.getInstalledPrinters()

        Dim PrinterIniFile As String = storeFolder & "\pbsprint.ini"
        If File.Exists(PrinterIniFile) Then
            'Read the contents of the file
            Dim fstr As New FileStream(PrinterIniFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim strm As New StreamReader(fstr)
            Try
                Dim str As String = ""
                ' Reads until Peek stops returning a positive value, which is -1 at the end of the
                ' file.
                While strm.Peek > 0
                    If str > "" Then str = str & "@"
                    str = str & strm.ReadLine()
                End While

                PublicPrinterNames = PublicPrinterNames & "^" & str
            Catch ex As Exception
                Return ""
            End Try
            strm.Close()
            fstr.Close()

        End If
        Return PublicPrinterNames
    End Function

    ''' <summary>
    ''' If listing the printers fails it returns "", and ReadPrinterINIFile then starts with "^".
    ''' </summary>
    Public Function getInstalledPrinters() As String
        Try
            Dim printerList As String = ""
            For Each item In Printing.PrinterSettings.InstalledPrinters
                If printerList > "" Then printerList = printerList & "@"
                printerList = printerList & item
            Next

            Dim defaultPrinter As New System.Drawing.Printing.PrinterSettings
            Dim defaultPrinterName As String = defaultPrinter.PrinterName
            printerList = printerList & "%" & defaultPrinterName

            Return printerList
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Does the opposite of the "^" part of ReadPrinterINIFile: each "@" segment is written as its
    ''' own line, with its "|" fields unchanged.
    ''' </summary>
    Public Function savePrinterInIFile(ByVal printerString As String) As Boolean
        Dim PrinterIniFile As String = storeFolder & "\pbsprint.ini"
        Dim fstr As New FileStream(PrinterIniFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim strm As New StreamWriter(fstr)

        Try
            Dim lineNo As String = ""
            Dim runnerNo As String = ""
            Dim menuname As String = ""
            For Each lineTokens In printerString.Split("@")
                strm.WriteLine(String.Join("|", lineTokens.Split("|")))
            Next
        Catch ex As Exception
            Return False
        End Try

        strm.Close()
        fstr.Close()

        Return True
    End Function

    ''' <summary>
    ''' Refuses to run while tab 2 is showing. The cache clear finishes asynchronously in
    ''' afterCacheClearedAction, which writes no marker for this manual call.
    ''' </summary>
    Public Function clearCache()
        Try
            If Me.Panel2.Visible Then
                MsgBox("As you have multiple tabs open,  close additional tabs and then Clear Cache.")
                Return False
            End If

            Me.showVBMessage("Deleting Cache ...")
            ' Lets the message paint before the cache clear starts.
            Application.DoEvents()

            Dim cacheStore As CacheStorage = Me.Browser1.CacheStorage
            cacheStore.ClearCache(AddressOf afterCacheClearedAction)
            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A non-empty stamp is stored in clearedCache.ini before the host is asked to reload, and that
    ''' reload ends this control's work.
    ''' </summary>
    Private Sub afterCacheClearedAction(Optional dateStamp As String = "")
        If dateStamp > "" Then
            Dim clearedCacheIniFile As String = storeFolder & "\clearedCache.ini"
            Dim fstr As New FileStream(clearedCacheIniFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim strm As New StreamWriter(fstr)

            Try
                strm.WriteLine(dateStamp)

            Catch ex As Exception
                'exit - prob Disk cache in use, or permissions
            End Try

            strm.Close()
            fstr.Close()
        End If

        Me.showVBMessage("Re-Loading Web Page ...")
        Application.DoEvents()
        RaiseEvent AppEvent("VeldaLor:repair:Reload Required", Nothing)
    End Sub

    ''' <summary>
    ''' Clears the cache only once for each flag value. With "v5" stored, a call with "v5" returns
    ''' False. With "v4" stored, a call with "v5" clears the cache and the callback records "v5".
    ''' </summary>
    Public Function clearCacheSilent(ByVal clearAsAtFlag As String) As Boolean
        Try
            Dim clearedCacheIniFile As String = storeFolder & "\clearedCache.ini"
            Dim lastClear As String = ""
            If File.Exists(clearedCacheIniFile) Then
                Dim fstr As New FileStream(clearedCacheIniFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim strm As New StreamReader(fstr)
                ' The stored line is lowercased, but the callback writes the flag as given; the
                ' comparison under Option Compare Text ignores case anyway.
                lastClear = LCase(strm.ReadLine())
                strm.Close()
                fstr.Close()
            End If

            If lastClear = clearAsAtFlag Then Return False
            Dim cacheStore As CacheStorage = Me.Browser1.CacheStorage
            cacheStore.ClearCache(Sub() afterCacheClearedAction(clearAsAtFlag))

            Return True

        Catch ex As Exception
            MsgBox("Error Code CC1: " & ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

End Class
