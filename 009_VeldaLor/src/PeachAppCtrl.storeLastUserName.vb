' Keeps the last signed-in user name in a one-line file under the store folder, records a block of
' machine and session details for a user, and drives a five-tab strip on this user control. The
' user details go to a dated local log and then to a server in two requests, a full text block and
' a pipe-delimited summary row. activateTab sets activeTab, which each MouseLeave handler reads to
' choose the background it restores after hover, and which logUserAnalysis reports. Option Compare
' Text makes string comparisons here, such as folder > "" and the "!" reply check,
' case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Security.AccessControl
Imports DotNetBrowser
Imports System.Net.Http
Imports System.Drawing.Printing

Partial Public Class PeachAppCtrl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Written into the user analysis as the "PeachApp dll ver" value.
    ''' </summary>
    Private dllVersionForJS As String
    ''' <summary>
    ''' Written into the user analysis as the "PeachApp 32Bit" value, becoming "True" or "False".
    ''' </summary>
    Private peachApp32Mode As Boolean

    ''' <summary>
    ''' The FileStream is opened outside the Try, so a missing store folder throws to the caller
    ''' instead of returning False. Returns False only when WriteLine itself throws, and True after
    ''' both streams are closed.
    ''' </summary>
    Function storeLastUserName(ByVal lastUser As String) As Boolean
        Dim dataPath As String = GlobalSettings.storeFolder + "\lastuser.ini"
        ' FileMode.Create truncates any existing file, so the file only ever holds the latest
        ' name, which getLastUserName reads back as its first line.
        Dim fsDataFile As New FileStream(dataPath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim srDataFile As New StreamWriter(fsDataFile)
        Try
            srDataFile.WriteLine(lastUser)
        Catch ex As Exception
            Return False
        End Try
        srDataFile.Close()
        fsDataFile.Close()
        Return True
    End Function

    ''' <summary>
    ''' Ignores tabColour and returns False.
    ''' </summary>
    Public Function setTabMenuBackgroundColour(tabColour As String) As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Returns "" when the file does not exist. For an existing but empty file, ReadLine returns
    ''' Nothing, so the result is Nothing rather than "".
    ''' </summary>
    Public Function getLastUserName() As String
        Dim lastUser As String = ""
        Dim dataPath As String = GlobalSettings.storeFolder + "\lastuser.ini"
        If File.Exists(dataPath) Then
            Dim fsDataFile As New FileStream(dataPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim srDataFile As New StreamReader(fsDataFile)
            Try
                lastUser = srDataFile.ReadLine()
            Catch ex As Exception
                Return ""
            End Try
            srDataFile.Close()
            fsDataFile.Close()
        End If
        Return lastUser
    End Function

    ''' <summary>
    ''' params must hold at least four entries: user name at 1, server at 2 and remote base path at
    ''' 3. Returns the last server reply, which starts with "!" on a failed upload, or "" if the
    ''' method fails before its first request. Errors in both Try blocks are swallowed.
    ''' </summary>
    Public Function logUserAnalysis(ByVal params() As String) As String
        Dim ret As String = ""
        Dim lines As New List(Of String)
        Dim sw As FileStream
        Dim w As StreamWriter, i As Integer
        Dim headings As New List(Of String)
        Dim details As New List(Of String)
        ' These reads are outside any Try, so a shorter array throws IndexOutOfRangeException to
        ' the caller.
        Dim uname As String = params(1), server As String = params(2), path As String = params(3)
        Dim spacing As Integer
        ' Each heading plus ":" is padded to 20 characters, so "Ram:" is followed by 16 spaces
        ' before its value.
        spacing = 20
        Dim headersForDataTable As String = ""
        Dim detailsForDataTable As String = ""
        Try
            headings.Add("Time")
            headings.Add("Browser Tab")
            headings.Add("Username")
            headings.Add("Machine")
            headings.Add("O/S Name")
            headings.Add("O/S Version")
            headings.Add("O/S 64Bit")
            headings.Add("Processors")
            headings.Add("Ram")
            headings.Add("PeachApp Folder")
            headings.Add("PeachApp 32Bit")
            headings.Add("PeachApp dll ver")
            headings.Add("V12 URL")
            headings.Add("ZoomLevel")
            headings.Add("Number of Screens")
            For i = 0 To System.Windows.Forms.Screen.AllScreens.Length - 1
                headings.Add("Screen (" & (i + 1) & ")")
            Next

            ' 12-hour clock with an AM/PM designator.
            details.Add(Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
            details.Add(Me.activeTab)
            details.Add(uname)
            details.Add(Environment.MachineName)
            details.Add(My.Computer.Info.OSFullName)
            details.Add(My.Computer.Info.OSVersion)
            ' The Boolean is converted implicitly to "True" or "False" to fit the List(Of String).
            ' The same applies to the other non-string values added below.
            details.Add(Environment.Is64BitOperatingSystem)
            details.Add(CStr(Environment.ProcessorCount) + " CPU")
            ' Bytes divided by 1048576 give MiB, and dividing by 1000 gives rough GB. For example,
            ' 17179869184 bytes gives 16384 MiB, then 16.384, which CInt rounds to 16, giving
            ' "16GB".
            details.Add(CStr(CInt(My.Computer.Info.TotalPhysicalMemory / 1048576 / 1000)) & "GB")
            details.Add(Application.StartupPath)
            details.Add(peachApp32Mode)
            details.Add(dllVersionForJS)
            details.Add(GlobalSettings.PBSv12URL)
            details.Add(priorZoomMode)

            details.Add(System.Windows.Forms.Screen.AllScreens.Length)
            For i = 0 To System.Windows.Forms.Screen.AllScreens.Length - 1
                details.Add(Trim(System.Windows.Forms.Screen.AllScreens(i).ToString))
            Next

            ' The separator marks where each appended block starts in the daily log.
            lines.Add("-----------------------------------------------------------------------------------------------------------------------------------------------------------------")
            For i = 0 To headings.Count - 1
                ' If any step above throws, the empty Catch leaves lines and the table strings
                ' empty or partly built, and the method still writes and sends whatever is there.
                lines.Add((headings.Item(i) & ":").PadRight(spacing) & details.Item(i))
            Next
            headersForDataTable = String.Join("|", headings)
            detailsForDataTable = String.Join("|", details)
        Catch ex As Exception

        End Try

        Dim filePath As String, lcnFilePath As String, shortFileName As String, fileName As String
        Dim fullFilePath As String
        Dim fullContent As String
        Dim httpStr As String
        Dim fileNameUsage As String
        Dim fileNamePrefix As String


        Try
            fileName = uname.Replace("\", "-").Replace("/", "-").Replace("?", "-").Replace(":", "-").Replace("\", "-")
            filePath = GlobalSettings.storeFolder + "\Users\Logs"
            ' One local log per user per day, named from the sanitised name plus a yyyyMMdd stamp.
            fullFilePath = filePath + "\" + fileName + "_" + Format(Now, "yyyyMMdd") + ".log"
            lcnFilePath = path + "\Users\Logs"
            ' Takes the text before the first underscore, so "ab_cd" gives "ab". The summary file
            ' is named per month, and MMM yields the culture's abbreviated month name.
            fileNamePrefix = fileName.Split("_"c)(0)
            fileNameUsage = fileNamePrefix + "_" + Format(Now, "yyyyMMM") + ".log"


            If Not System.IO.Directory.Exists(filePath) Then System.IO.Directory.CreateDirectory(filePath)

            ' FileMode.Append creates the file if needed and adds to its end. FileShare.Read lets
            ' other readers open the log while it is being written.
            sw = New FileStream(fullFilePath, FileMode.Append, FileAccess.Write, FileShare.Read)
            Try

                w = New StreamWriter(sw)
                For i = 0 To lines.Count - 1
                    w.WriteLine(lines.Item(i))
                Next
                w.Flush()
                w.Close()
            Finally
                ' Disposes the stream even if the writer throws. When w.Close has already closed
                ' it, disposing again has no further effect.
                If sw IsNot Nothing Then sw.Dispose()
            End Try

            ' The remote file uses the same name as the local daily log, under the server-side
            ' path\Users\Logs.
            shortFileName = IO.Path.GetFileName(fullFilePath)
            fullContent = String.Join(vbCr, lines)
            ' "&" separates the fields of httpStr, so it and "<" are swapped for "^" and "`"
            ' before the content is embedded.
            fullContent = fullContent.Replace("&", "^").Replace("<", "`")
            ' The request string goes through GlobalSettings.fnKey before NetObj.GetServerDataDX
            ' sends it to the server.
            httpStr = "f=updateFileData&lcn=" + lcnFilePath + "&fle=" + shortFileName + "&str=" + fullContent + "&appendyn=" + CStr(True)
            ret = NetObj.GetServerDataDX(server, GlobalSettings.fnKey(httpStr))
            ' A reply starting with "!" counts as failure. The throw jumps to the outer Catch, so
            ' the summary upload is skipped when the full upload fails.
            If Mid(ret, 1, 1) = "!" Then
                Throw New System.Exception("Failed saving UserAnalysis File on remote server")
            End If
            'add to a UserAnalysis Summary file.

            shortFileName = fileNameUsage
            ' The table strings get the same escaping as the full content, since they are embedded
            ' the same way.
            headersForDataTable = headersForDataTable.Replace("&", "^").Replace("<", "`")
            detailsForDataTable = detailsForDataTable.Replace("&", "^").Replace("<", "`")

            ' The header row and the detail row are sent as separate fields with appendyn True, so
            ' each call adds one row to the monthly summary file.
            httpStr = "f=updateFileDataDelimited&lcn=" + lcnFilePath + "&fle=" + shortFileName + "&header=" + headersForDataTable + "&details=" + detailsForDataTable + "&appendyn=" + CStr(True)
            ret = NetObj.GetServerDataDX(server, GlobalSettings.fnKey(httpStr))
            If Mid(ret, 1, 1) = "!" Then
                Throw New System.Exception("Failed saving UserAnalysis Summary File on remote server")
            End If

        Catch ex As Exception

        End Try
        ' On a summary failure, ret still holds that "!" reply, because the Catch does not reset
        ' it.
        Return ret
    End Function
    ''' <summary>
    ''' Starts appStart.exe from the application folder, or from a fixed debug path in devMode,
    ''' passing the argument "10". It then waits up to two seconds.
    ''' </summary>
    Public Sub closePeachAppStartAppStart()
        Dim psi As New ProcessStartInfo()
        Dim appName As String, params As String
        appName = Trim(Application.StartupPath & "\appStart.exe")
        If GlobalSettings.devMode = True Then
            appName = "C:\PBS\appStart\bin\Debug\appStart.exe"
        End If

        ' The integer 10 is converted implicitly to the string "10".
        params = 10
        With psi
            .FileName = appName.Trim()
            .WindowStyle = ProcessWindowStyle.Normal
            .Arguments = params.Trim()
        End With
        Dim p As New Process
        Try
            p = Process.Start(psi)
            ' WaitForExit(2000) returns after at most two seconds whether or not the process has
            ' exited. The method does not check which happened.
            p.WaitForExit(2000)
        Catch ex As Exception
            ' Start failures are shown to the user with a leading "!" and are not rethrown.
            MsgBox("!" & ex.Message)

        End Try
        Exit Sub
    End Sub

    ''' <summary>
    ''' Each branch sets activeTab, highlights one header panel, dims the other labels and shows the
    ''' matching content panel. A tbNum outside 1–5 changes nothing except lastKeyData. Tab 5 is
    ''' highlighted with MidBlue_Grid_Header rather than tabDeepBlue, which its MouseLeave handler
    ''' must match. Tabs 1–4 get a default "n. Sign In" caption when blank.
    ''' </summary>
    Private Sub activateTab(ByVal tbNum As Integer, Optional ByVal forceReload As Boolean = False)
        ' Clears any stored key so a key press made before the switch is not applied to the newly
        ' shown tab.
        lastKeyData = Keys.None
        If tbNum = 1 Then
            activeTab = 1
            Panel1.BackgroundImage = My.Resources.tabDeepBlue
            Panel2.BackgroundImage = My.Resources.Black_Grid_Header
            Panel3.BackgroundImage = My.Resources.Black_Grid_Header
            Panel4.BackgroundImage = My.Resources.Black_Grid_Header
            Panel5.BackgroundImage = My.Resources.Black_Grid_Header
            picTabClose5.Image = My.Resources.delete_16
            lblTab1.ForeColor = Color.WhiteSmoke
            lblTab2.ForeColor = Color.Gainsboro
            lblTab3.ForeColor = Color.Gainsboro
            lblTab4.ForeColor = Color.Gainsboro
            lblTab5.ForeColor = Color.Gainsboro
            ChangeVisibility(pnlWebPage1, True)
            ChangeVisibility(pnlWebPage2, False)
            ChangeVisibility(pnlWebPage3, False)
            ChangeVisibility(pnlWebPage4, False)
            ChangeVisibility(pnlPreview, False)
            If lblTab1.Text = "" Then
                lblTab1.Text = "1. Sign In"
            End If
        End If
        If tbNum = 2 Then
            activeTab = 2
            Panel1.BackgroundImage = My.Resources.Black_Grid_Header
            Panel2.BackgroundImage = My.Resources.tabDeepBlue
            Panel3.BackgroundImage = My.Resources.Black_Grid_Header
            Panel4.BackgroundImage = My.Resources.Black_Grid_Header
            Panel5.BackgroundImage = My.Resources.Black_Grid_Header
            picTabClose5.Image = My.Resources.delete_16
            lblTab1.ForeColor = Color.Gainsboro
            lblTab2.ForeColor = Color.WhiteSmoke
            lblTab3.ForeColor = Color.Gainsboro
            lblTab4.ForeColor = Color.Gainsboro
            lblTab5.ForeColor = Color.Gainsboro
            ChangeVisibility(pnlWebPage1, False)
            ChangeVisibility(pnlWebPage2, True)
            ChangeVisibility(pnlWebPage3, False)
            ChangeVisibility(pnlWebPage4, False)
            ChangeVisibility(pnlPreview, False)
            If lblTab2.Text = "" Then
                lblTab2.Text = "2. Sign In"
            End If
        End If
        If tbNum = 3 Then
            activeTab = 3
            Panel1.BackgroundImage = My.Resources.Black_Grid_Header
            Panel2.BackgroundImage = My.Resources.Black_Grid_Header
            Panel3.BackgroundImage = My.Resources.tabDeepBlue
            Panel4.BackgroundImage = My.Resources.Black_Grid_Header
            Panel5.BackgroundImage = My.Resources.Black_Grid_Header
            lblTab1.ForeColor = Color.Gainsboro
            lblTab2.ForeColor = Color.Gainsboro
            lblTab3.ForeColor = Color.WhiteSmoke
            lblTab4.ForeColor = Color.Gainsboro
            lblTab5.ForeColor = Color.Gainsboro
            ChangeVisibility(pnlWebPage1, False)
            ChangeVisibility(pnlWebPage2, False)
            ChangeVisibility(pnlWebPage3, True)
            ChangeVisibility(pnlWebPage4, False)
            ChangeVisibility(pnlPreview, False)
            If lblTab3.Text = "" Then
                lblTab3.Text = "3. Sign In"
            End If
        End If
        If tbNum = 4 Then
            activeTab = 4
            Panel1.BackgroundImage = My.Resources.Black_Grid_Header
            Panel2.BackgroundImage = My.Resources.Black_Grid_Header
            Panel3.BackgroundImage = My.Resources.Black_Grid_Header
            Panel4.BackgroundImage = My.Resources.tabDeepBlue
            Panel5.BackgroundImage = My.Resources.Black_Grid_Header
            ' Only tab 4 shows the grey navigate icon on picTabClose5. Tabs 1, 2 and 5 set the
            ' delete icon, and tab 3 leaves whichever icon was last set.
            picTabClose5.Image = My.Resources.navigate_gray_16
            lblTab1.ForeColor = Color.Gainsboro
            lblTab2.ForeColor = Color.Gainsboro
            lblTab3.ForeColor = Color.Gainsboro
            lblTab4.ForeColor = Color.WhiteSmoke
            lblTab5.ForeColor = Color.Gainsboro
            ChangeVisibility(pnlWebPage1, False)
            ChangeVisibility(pnlWebPage2, False)
            ChangeVisibility(pnlWebPage3, False)
            ChangeVisibility(pnlWebPage4, True)
            ChangeVisibility(pnlPreview, False)
            If lblTab4.Text = "" Then
                lblTab4.Text = "4. Sign In"
            End If
        End If
        If tbNum = 5 Then
            activeTab = 5
            Panel1.BackgroundImage = My.Resources.Black_Grid_Header
            Panel2.BackgroundImage = My.Resources.Black_Grid_Header
            Panel3.BackgroundImage = My.Resources.Black_Grid_Header
            Panel4.BackgroundImage = My.Resources.Black_Grid_Header
            Panel5.BackgroundImage = My.Resources.MidBlue_Grid_Header
            picTabClose5.Image = My.Resources.delete_16
            lblTab1.ForeColor = Color.Gainsboro
            lblTab2.ForeColor = Color.Gainsboro
            lblTab3.ForeColor = Color.Gainsboro
            lblTab3.ForeColor = Color.Gainsboro
            lblTab4.ForeColor = Color.Gainsboro
            lblTab5.ForeColor = Color.WhiteSmoke
            ChangeVisibility(pnlWebPage1, False)
            ChangeVisibility(pnlWebPage2, False)
            ChangeVisibility(pnlWebPage3, False)
            ChangeVisibility(pnlWebPage4, False)
            ' Tab 5 shows the preview panel rather than a web page panel and gets no default
            ' caption.
            ChangeVisibility(pnlPreview, True)
        End If

    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        showCpuStats()
    End Sub
    Private Sub showCpuStats()
    End Sub
    Private Sub lblTab1_Click(sender As Object, e As EventArgs) Handles lblTab1.MouseClick
        activateTab(1)
    End Sub
    Private Sub lblTab2_Click(sender As Object, e As EventArgs) Handles lblTab2.MouseClick
        activateTab(2)
    End Sub

    Private Sub lblTab3_Click(sender As Object, e As EventArgs) Handles lblTab3.MouseClick
        activateTab(3)
    End Sub
    Private Sub lblTab4_Click(sender As Object, e As EventArgs) Handles lblTab4.MouseClick
        activateTab(4)
    End Sub
    Private Sub lblTab5_Click(sender As Object, e As EventArgs) Handles lblTab5.Click
        activateTab(5)
    End Sub
    ''' <summary>
    ''' The tooltip is refreshed on each hover, so it always shows the label's current text,
    ''' including long titles the label may cut off.
    ''' </summary>
    Private Sub lblTab1_MouseEnter(sender As Object, e As EventArgs) Handles lblTab1.MouseEnter
        Panel1.BackgroundImage = My.Resources.MidBlue_Grid_Header
        toolTip1.SetToolTip(lblTab1, lblTab1.Text)
    End Sub
    ''' <summary>
    ''' Restores the highlight according to activeTab, so this choice must stay in step with the
    ''' images that activateTab sets.
    ''' </summary>
    Private Sub lblTab1_MouseLeave(sender As Object, e As EventArgs) Handles lblTab1.MouseLeave
        If activeTab = 1 Then
            Panel1.BackgroundImage = My.Resources.tabDeepBlue
        Else
            Panel1.BackgroundImage = My.Resources.Black_Grid_Header
        End If
    End Sub

    Private Sub lblTab2_MouseEnter(sender As Object, e As EventArgs) Handles lblTab2.MouseEnter
        Panel2.BackgroundImage = My.Resources.MidBlue_Grid_Header
        toolTip1.SetToolTip(lblTab2, lblTab2.Text)
    End Sub
    Private Sub lblTab2_MouseLeave(sender As Object, e As EventArgs) Handles lblTab2.MouseLeave
        If activeTab = 2 Then
            Panel2.BackgroundImage = My.Resources.tabDeepBlue
        Else
            Panel2.BackgroundImage = My.Resources.Black_Grid_Header
        End If
    End Sub

    Private Sub lblTab3_MouseEnter(sender As Object, e As EventArgs) Handles lblTab3.MouseEnter
        Panel3.BackgroundImage = My.Resources.MidBlue_Grid_Header
        toolTip1.SetToolTip(lblTab3, lblTab3.Text)
    End Sub
    Private Sub lblTab3_MouseLeave(sender As Object, e As EventArgs) Handles lblTab3.MouseLeave
        If activeTab = 3 Then
            Panel3.BackgroundImage = My.Resources.tabDeepBlue
        Else
            Panel3.BackgroundImage = My.Resources.Black_Grid_Header
        End If
    End Sub

    Private Sub lblTab4_MouseEnter(sender As Object, e As EventArgs) Handles lblTab4.MouseEnter
        Panel4.BackgroundImage = My.Resources.MidBlue_Grid_Header
        toolTip1.SetToolTip(lblTab4, lblTab4.Text)
    End Sub
    Private Sub lblTab4_MouseLeave(sender As Object, e As EventArgs) Handles lblTab4.MouseLeave
        If activeTab = 4 Then
            Panel4.BackgroundImage = My.Resources.tabDeepBlue
        Else
            Panel4.BackgroundImage = My.Resources.Black_Grid_Header
        End If
    End Sub
    Private Sub lblTab5_MouseEnter(sender As Object, e As EventArgs) Handles lblTab5.MouseEnter
        Panel5.BackgroundImage = My.Resources.MidBlue_Grid_Header
        toolTip1.SetToolTip(lblTab5, lblTab5.Text)
    End Sub
    ''' <summary>
    ''' Tab 5's active colour is the same as its hover colour, so leaving it while active shows no
    ''' visual change.
    ''' </summary>
    Private Sub lblTab5_MouseLeave(sender As Object, e As EventArgs) Handles lblTab5.MouseLeave
        If activeTab = 5 Then
            Panel5.BackgroundImage = My.Resources.MidBlue_Grid_Header
        Else
            Panel5.BackgroundImage = My.Resources.Black_Grid_Header
        End If
    End Sub
    ''' <summary>
    ''' Grows by 2 pixels on enter, and MouseLeave shrinks by the same amount. The two handlers must
    ''' stay balanced or the image size drifts.
    ''' </summary>
    Private Sub imgSetup_MouseEnter(sender As Object, e As EventArgs) Handles imgSetup.MouseEnter
        imgSetup.Width += 2
        imgSetup.Height += 2
    End Sub
    Private Sub imgSetup_MouseLeave(sender As Object, e As EventArgs) Handles imgSetup.MouseLeave
        imgSetup.Width -= 2
        imgSetup.Height -= 2
    End Sub

    ''' <summary>
    ''' Does nothing for an empty value or an existing folder. The first attempt creates the folder
    ''' with a rule granting the current user Modify rights. If that throws, the error is shown and
    ''' a plain CreateDirectory is tried. After a successful first attempt, the second block's
    ''' Exists check exits at once.
    ''' </summary>
    Public Sub checkExportDirectories(ByVal folder As Object)
        Try
            If folder > "" Then
                If System.IO.Directory.Exists(folder) Then
                    Exit Sub
                End If

                Dim sUserName As String = Environment.UserName
                Dim dirInfo As New System.IO.DirectoryInfo(folder)
                Dim dirSec As New DirectorySecurity
                ' ContainerInherit with ObjectInherit and PropagationFlags.None applies the rule
                ' to the folder, its subfolders and its files.
                dirSec.AddAccessRule(New FileSystemAccessRule(sUserName, FileSystemRights.Modify, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
                System.IO.Directory.CreateDirectory(folder, dirSec)

            End If
        Catch ex As Exception
            MsgBox("Error Creating Folder Attempt #1: {" & folder & "}" & ex.Message)
        End Try
        Try
            If folder > "" Then
                If System.IO.Directory.Exists(folder) Then
                    Exit Sub
                End If
                System.IO.Directory.CreateDirectory(folder)
            End If
        Catch ex As Exception
            MsgBox("Error Creating Folder Attempt #2: {" & folder & "}" & ex.Message)
        End Try
    End Sub


#Region "                        Options - Go Dark,Go White "
    ''' <summary>
    ''' Clicking the new-tab label calls addNewTab.
    ''' </summary>
    Private Sub pnlNewTab_MouseClick(sender As Object, e As MouseEventArgs) Handles lblNewTab.MouseClick
        Me.addNewTab()
    End Sub

#End Region

End Class
