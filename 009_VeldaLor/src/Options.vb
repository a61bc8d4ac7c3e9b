' Lets the user pick a printer for each document type, turn the CPU display and image printing
' flags on or off, clear the cache and fetch an update, keeping each setting in a small text file.
' The caller must set iniFolder and then call DisplayPrinters. That fills the grid from the
' installed printers and the lines in pbsprint.ini, then reads showcpu.ini, and btnSave_Click
' writes both files back. The update runs asynchronously: PeachAppUpdateLink reads a download
' address and tries the signed-in web server first. On error, webClient_DownloadFileCompleted
' retries the cloud address once, coordinated through the shared startedCloudServerDownload and
' cancelDownload flags. Option Compare Text makes every "=" string comparison here
' case-insensitive.
Option Compare Text
Imports System.IO
Imports System.ComponentModel
Public Class Options
    ''' <summary>
    ''' Raised only with "clearcache" in this class, from lblClearCache_Click.
    ''' </summary>
    Public Event optionsEvent(Status As String)
    Dim dtSetupOpt As New DataTable
    Dim dv As DataView
    Dim dbLocation As String = "c:\Pbsvb"
    Dim ServerIP As String = ""
    Dim result As String = ""
    Private dataLoaded As Boolean = False

    Dim isDirty As Boolean = False
    Dim currentTab As String = ""
    Dim changeToTab As String = ""
    ''' <summary>
    ''' Entries are "code|description"; the code goes to column 0 and the description to column 1.
    ''' </summary>
    Dim printerList As New List(Of String)
    Dim systemPrinterNames As New List(Of String)
    ''' <summary>
    ''' Lines of pbsprint.ini, each written by saveStoredPrinters as "code|description|printer".
    ''' </summary>
    Dim storedPrinterNames As New List(Of String)
    Private _iniFolder As String
    ''' <summary>
    ''' Set by getInstalledPrinters and used by DisplayPrinters for any row with no usable stored
    ''' printer.
    ''' </summary>
    Dim DefaultPrinterName As String


    Dim openingURL As String
    Dim closingURL As String

    'webClient
    Dim downloadedFileName As String
    ''' <summary>
    ''' Whole text body of the download-address file. It serves as the fallback URL, and its last
    ''' path segment names the file to fetch.
    ''' </summary>
    Dim cloudServerFile As String = ""
    Dim clientServerFile As String = ""
    ''' <summary>
    ''' False on the first attempt, which goes to the signed-in server. It becomes True when falling
    ''' back to the cloud address, so a second failure is reported rather than retried.
    ''' </summary>
    Dim startedCloudServerDownload As Boolean = False
    ''' <summary>
    ''' Set by webClient_Cancel and acted on at the next progress event.
    ''' </summary>
    Dim cancelDownload As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        Dim sizeFactor As Single = 1.0F
        ' Widens the three printer columns in proportion when the grid width less 40 exceeds their
        ' total by more than 20%. Example: columns 100+150+200=450 in a 640 grid give
        ' 600/450≈1.33, so the widths become about 133, 200 and 267.
        Dim columnSpace As Single = dgPrinters.Columns(0).Width + dgPrinters.Columns(1).Width + dgPrinters.Columns(2).Width
        Dim gridSpace As Single = dgPrinters.Width - 40
        sizeFactor = gridSpace / columnSpace
        If sizeFactor > 1.2 Then
            dgPrinters.Columns(0).Width = dgPrinters.Columns(0).Width * sizeFactor
            dgPrinters.Columns(1).Width = dgPrinters.Columns(1).Width * sizeFactor
            dgPrinters.Columns(2).Width = dgPrinters.Columns(2).Width * sizeFactor
        End If

    End Sub

    ''' <summary>
    ''' Must be set before DisplayPrinters or btnSave_Click, because pbsprint.ini and showcpu.ini
    ''' paths are built from it.
    ''' </summary>
    Public Property iniFolder As String
        Get
            Return _iniFolder
        End Get
        Set(value As String)
            _iniFolder = value
        End Set
    End Property

    Private Sub Options_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Load only syncs the print-method check box; the grid is filled when the caller runs
        ' DisplayPrinters.
        togglePrintingCheckBox()
    End Sub

    Public Sub DisplayPrinters()
        ' On form lod/setup .. this is run ... not the on load in designer
        systemPrinterNames = getInstalledPrinters()
        storedPrinterNames = getStoredPrinters()
        printerList.Clear()
        dgPrinters.Rows.Clear()
        ' Rows are matched to stored lines by description (field 1), not by code, so renaming a
        ' description loses its stored printer.
        printerList.Add("IE|Customer Invoice")
        printerList.Add("POS|POS Docket")
        printerList.Add("CO|Customer Order")
        printerList.Add("QT|Customer Quote")
        printerList.Add("DG|Dangerous Goods")
        printerList.Add("DD|Delivery Docket")
        printerList.Add("DL|Carton Labels")
        printerList.Add("SO|Supplier Order")
        printerList.Add("BT|Branch Transfers")
        printerList.Add("GI|Goods Received")
        printerList.Add("CR|Customer Receipt Large")
        printerList.Add("CRD|Customer Receipt Docket")
        printerList.Add("SP|Supplier Payment")
        printerList.Add("STMT|Statements")
        printerList.Add("RPT|Reports")
        printerList.Add("JC|Job Card")
        printerList.Add("WI|Workshop Invoice")
        printerList.Add("PL|Product Label")
        printerList.Add("SL|Shelf Label")

        Dim i As Integer = 0
        For Each p As String In printerList
            dgPrinters.Rows.Add()
            dgPrinters.Rows(i).Cells(0).Value = p.Split("|")(0)
            dgPrinters.Rows(i).Cells(1).Value = p.Split("|")(1)
            ' Get a reference to the ComboBoxCell.
            Dim cb As DataGridViewComboBoxCell = CType(dgPrinters.Rows(i).Cells(2), DataGridViewComboBoxCell)
            cb.Items.Clear()
            cb.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
            For Each printer As String In systemPrinterNames
                cb.Items.Add(printer)
            Next

            'Set default printer ... initialise 
            Dim useDefault As Boolean = True
            ' The first stored line with at least three fields and the same description decides.
            ' If its printer is still installed it is selected, otherwise the default is used.
            ' Example: "POS|POS Docket|Receipt80" selects Receipt80 only if that printer still
            ' exists.
            For Each sp As String In storedPrinterNames
                If sp.Split("|").Length >= 3 Then
                    If sp.Split("|")(1) = p.Split("|")(1) Then
                        If systemPrinterNames.Contains(sp.Split("|")(2)) Then
                            cb.Value = sp.Split("|")(2)
                            useDefault = False
                        Else
                            useDefault = True
                        End If
                        Exit For
                    End If
                End If
            Next
            If useDefault Then cb.Value = DefaultPrinterName

            i = i + 1
        Next
        ' Read after the grid is built so the CPU check box reflects showcpu.ini each time the
        ' printers are displayed.
        readSettingsCPU()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        'Save settings to ini .. and close tab
        Me.saveStoredPrinters()
        storeSettingsCPU()
        Me.ParentForm.Hide()
    End Sub
    ''' <summary>
    ''' Returns names in InstalledPrinters order. On any exception it returns what was collected so
    ''' far, so with no printers at all the list is empty and DefaultPrinterName may keep that
    ''' message text.
    ''' </summary>
    Public Function getInstalledPrinters() As List(Of String)
        Dim printerNames As New List(Of String)
        Try
            Dim settings As New System.Drawing.Printing.PrinterSettings()
            DefaultPrinterName = settings.PrinterName
            For Each item In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                printerNames.Add(item)
            Next
            ' With no system default, the first installed printer becomes the default.
            If DefaultPrinterName = "Default printer is not set." Then
                DefaultPrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Item(0).ToString()
            End If
            Return printerNames
        Catch ex As Exception
            Return printerNames
        End Try

    End Function
    ''' <summary>
    ''' A missing file returns an empty list, so every row falls back to the default printer. Read
    ''' errors are swallowed and the lines read so far are returned.
    ''' </summary>
    Public Function getStoredPrinters() As List(Of String)
        ' pbsprint.ini
        Dim storedPrinterList As New List(Of String)
        Dim appPrintFile As String = iniFolder & "\pbsprint.ini"
        If File.Exists(appPrintFile) Then
            Dim fs As New FileStream(appPrintFile, FileMode.Open, System.IO.FileAccess.ReadWrite, FileShare.ReadWrite)
            Dim sr As New System.IO.StreamReader(fs)
            Try
                Dim val As String = ""
                ' Peek returns -1 at end of stream, which ends the loop.
                While sr.Peek > 0
                    val = sr.ReadLine
                    storedPrinterList.Add(val)
                End While
            Catch ex As Exception
            End Try
            sr.Close()
            fs.Close()
        End If
        Return storedPrinterList
    End Function
    ''' <summary>
    ''' FileMode.Create truncates, then one "code|description|printer" line is written per grid row
    ''' in grid order. It returns False if a write throws.
    ''' </summary>
    Public Function saveStoredPrinters() As Boolean
        Dim appPrintFile As String = iniFolder & "\pbsprint.ini"
        Dim fs As New FileStream(appPrintFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim sw As New StreamWriter(fs)
        Try
            Dim i As Integer = 0
            For i = 0 To dgPrinters.Rows.Count - 1
                sw.WriteLine(dgPrinters.Rows(i).Cells(0).Value & "|" & dgPrinters.Rows(i).Cells(1).Value & "|" & dgPrinters.Rows(i).Cells(2).Value)
            Next
        Catch ex As Exception
            fs.Close()
            Return False
        End Try
        sw.Close()
        fs.Close()
        Return True
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' The progress bar is visible only while a download runs, since it is shown by the
        ' progress handler and hidden on completion or cancel. Answering No keeps the form open.
        If prgStatus.Visible Then
            Dim s As String
            Dim rv As New DialogResult
            s = "Still Downloading.. Stop now...?"

            rv = MessageBox.Show(s, "Cancel Download", MessageBoxButtons.YesNo, MessageBoxIcon.Error, MessageBoxDefaultButton.Button2)
            If rv = DialogResult.Yes Then
                ' Only sets the flag and resets the display; CancelAsync happens in the next
                ' progress event.
                webClient_Cancel()
            Else
                Exit Sub
            End If
        End If

        me.ParentForm.Hide()
    End Sub

    Private Sub storeSettingsIni()
    End Sub
    ''' <summary>
    ''' Overwrites showcpu.ini with a single "Show" or "Hide" line.
    ''' </summary>
    Private Sub storeSettingsCPU()
        Dim settingsCPUFile As String
        settingsCPUFile = _iniFolder & "\" & "showcpu.ini"
        Dim fs As New FileStream(settingsCPUFile, FileMode.Create, FileAccess.Write, FileShare.Read)
        Dim sw As New StreamWriter(fs)
        Try
            If chkShowCPU.Checked Then
                sw.WriteLine("Show")
            Else
                sw.WriteLine("Hide")
            End If
        Catch ex As Exception
            MsgBox("Error Saving settings file: " & ex.Message)
        End Try
        sw.Close()
        fs.Close()
    End Sub
    Private Sub readSettingsIni()
    End Sub
    ''' <summary>
    ''' Starts unchecked, so a missing file, a read error or any first line other than "show" (in
    ''' any case) leaves the box off.
    ''' </summary>
    Private Sub readSettingsCPU()
        Dim settingsCPUFile As String
        Dim str As String
        chkShowCPU.Checked = False
        Try
            settingsCPUFile = _iniFolder & "\" & "showcpu.ini"
            If File.Exists(settingsCPUFile) Then
                Dim fs As New FileStream(settingsCPUFile, FileMode.Open, System.IO.FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim sr As New System.IO.StreamReader(fs)
                str = LCase(sr.ReadLine)
                If LCase(str) = "show" Then
                    chkShowCPU.Checked = True
                End If
                sr.Close()
                fs.Close()
            End If
        Catch ex As Exception
            '--ignore ...
        End Try
    End Sub

    Private Sub lblClearCache_Click(sender As Object, e As EventArgs) Handles lblClearCache.Click

        ' On Yes the status label is shown and painted through DoEvents before the event is
        ' raised. Timer1_Tick then hides the form 2 seconds later.
        Dim result As MsgBoxResult = MsgBox("Clear all cache? (This will close all open tabs.)", MsgBoxStyle.YesNo, "Confirm...")
        If result = MsgBoxResult.Yes Then
            lblStatus.Text = "Clearing Cache..."
            lblStatus.Visible = True
            Timer1.Interval = 2000
            Timer1.Enabled = True
            Application.DoEvents()
            RaiseEvent optionsEvent("clearcache")
        End If

    End Sub
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabled first so the timer fires only once per cache clear.
        Timer1.Enabled = False
        lblStatus.Visible = False
        Me.ParentForm.Hide()
    End Sub

    ''' <summary>
    ''' Having a handler stops the grid's default error dialog, for example when a cell value is not
    ''' in its combo-box items; the body does nothing.
    ''' </summary>
    Private Sub dgPrinters_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgPrinters.DataError
        Try

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub dgPrinters_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgPrinters.CellEnter
        Dim theDataGridView As DataGridView = CType(sender, DataGridView)
        ' On entering a combo-box cell, F4 is sent to open its drop-down, so one click picks a
        ' printer. The editor is recognised by its full type name.
        If Not theDataGridView(e.ColumnIndex, e.RowIndex).EditType Is Nothing Then
            If theDataGridView(e.ColumnIndex, e.RowIndex).EditType.ToString = _
                      "System.Windows.Forms.DataGridViewComboBoxEditingControl" Then
                System.Windows.Forms.SendKeys.Send("{F4}")
            End If
        End If
    End Sub

    Private Sub lblPeachAppUpdate_Click(sender As Object, e As EventArgs) Handles lblPeachAppUpdate.Click
        PeachAppUpdateLink()
    End Sub

    Public Sub PeachAppUpdateLink()

        ' Reset so each run tries the signed-in server first and is not cancelled at once.
        startedCloudServerDownload = False
        cancelDownload = False


        Dim slash As String = ""

        Dim webServerLocation = GlobalSettings.browser1WebServerLocation
        ' An empty server location means the user has not signed in.
        If webServerLocation = "" Then
            MsgBox("Sign-In first (Tab 1) to start the download ... ", MsgBoxStyle.Exclamation)
            Exit Sub
        End If


        'Try getting the online address of v12 up-to-date file
        Dim cloudServerUrl = "http://www.updates.example/v12setup/download_address.txt"
        ' Any failure reading the address aborts the update with a message.
        Try
            Using client As New System.Net.WebClient()
                Using reader As New StreamReader(client.OpenRead(cloudServerUrl))
                    cloudServerFile = reader.ReadToEnd
                End Using
            End Using
        Catch ex As Exception
            MsgBox("Error(ex1): " & ex.Message)
            lblStatus.Visible = False
            Application.DoEvents()
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        slash = "http://"
        If InStr(LCase(webServerLocation), "http") = 1 Then
            slash = ""
        End If

        clientServerFile = slash & webServerLocation & "/peachonline/v12update/" & Path.GetFileName(cloudServerFile)
        ' Both attempts end in the same file name, so the completion handler can find the saved
        ' file under downloadedFileName in the startup folder.
        downloadedFileName = Path.GetFileName(cloudServerFile)

        Me.downloadFileFromWebServer(clientServerFile)

    End Sub

    ''' <summary>
    ''' A new WebClient is made per attempt. It saves to the startup folder under the URL's last
    ''' segment and returns at once, with the result handled in webClient_DownloadFileCompleted. A
    ''' synchronous error such as a bad URI only resets the cursor.
    ''' </summary>
    Public Sub downloadFileFromWebServer(url As String)
        Try
            'setup progress bar and information to user while downloading
            Me.Cursor = Cursors.WaitCursor
            If startedCloudServerDownload Then
                lblStatus.Text = "Downloading (web) "
            Else
                lblStatus.Text = "Downloading (local) "
            End If
            lblStatus.Visible = True
            Application.DoEvents()


            Dim myWebClient As New System.Net.WebClient
            AddHandler myWebClient.DownloadProgressChanged, AddressOf webClient_ProgressChanged
            AddHandler myWebClient.DownloadFileCompleted, AddressOf webClient_DownloadFileCompleted
            myWebClient.DownloadFileAsync(New Uri(url), Application.StartupPath & "\" & Path.GetFileName(url))
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MsgBox("Error(ex3): " & ex.Message)
        End Try
    End Sub

    Public Sub webClient_ProgressChanged(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)
        prgStatus.Visible = True
        ' The percentage is computed only when the total is known (above zero). Example: 2,500,000
        ' of 10,000,000 bytes gives 25.
        Dim bytesIn As Double = Double.Parse(e.BytesReceived.ToString())
        Dim totalBytes As Double = Double.Parse(e.TotalBytesToReceive.ToString())
        If totalBytes > 0 Then
            Dim percentage As Double = bytesIn / totalBytes * 100
            prgStatus.Value = Integer.Parse(Math.Truncate(percentage).ToString())
        End If
        If cancelDownload Then
            sender.CancelAsync()
            sender.dispose()
        End If
    End Sub
    Public Sub webClient_Cancel()
        cancelDownload = True
        Me.Cursor = Cursors.Default
        prgStatus.Value = 0
        prgStatus.Visible = False
        lblStatus.Visible = False
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Disposes the client and resets the display before any branch. A cancel stops silently. An
    ''' error on the server attempt triggers one retry from the cloud address, and an error on that
    ''' retry is reported.
    ''' </summary>
    Public Sub webClient_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        CType(sender, System.Net.WebClient).Dispose()
        Me.Cursor = Cursors.Default
        prgStatus.Value = 0
        prgStatus.Visible = False
        lblStatus.Visible = False
        Application.DoEvents()

        If e.Cancelled Then
            Exit Sub
        End If
        If Not IsNothing(e.Error) And Not startedCloudServerDownload Then
            startedCloudServerDownload = True
            downloadFileFromWebServer(cloudServerFile)
            Exit Sub
        End If
        If Not IsNothing(e.Error) Then
            MsgBox("Error(ex4): " & e.Error.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Try
            Dim appStartFolder As String = Application.StartupPath
            Dim updateFolder As String = appStartFolder & "\PeachAppUpdate"
            Dim fName As String = appStartFolder & "\" & downloadedFileName
            ' Mid is 1-based, so starting at Length-3 takes the last four characters. Example:
            ' "a.zip" (length 5) gives Mid from 2 for 4 characters, which is ".zip".
            If Mid(LCase(fName), fName.Length - 3, 4) = ".zip" Then
                Dim extract1 As String = VBShare.ExtractZipFile(fName, appStartFolder, "")
                ' A result starting with "!" marks a failed extract. In that case the archive is
                ' extracted into the PeachAppUpdate subfolder, and its files are moved up one at a
                ' time.
                If Mid(extract1, 1, 1) = "!" Then

                    'Problem with extract
                    'Try and extract to the subdirectory and then do a restart based on the latest downloaded ...
                    Dim extract2 As String = VBShare.ExtractZipFile(fName, updateFolder, "")
                    If Mid(extract2, 1, 1) = "!" Then
                        MsgBox("Error Extracting File: " & downloadedFileName & ". " & extract1 & vbNewLine & vbNewLine & extract2, MsgBoxStyle.Exclamation)
                        Exit Sub
                    Else
                        'new files in sub-directory ... copy own top level and restart
                        Try
                            If Directory.Exists(updateFolder) Then
                                Dim fList As String() = System.IO.Directory.GetFiles(updateFolder)
                                For i As Integer = 0 To fList.Length - 1
                                    Try
                                        ' For each file, the old backup is deleted, the current
                                        ' file is renamed to a backup and the new one is moved in.
                                        ' Example: "app.dll" becomes backup "app_.dll.bak". A
                                        ' failure is reported and the loop goes on to the next
                                        ' file.
                                        Dim file As String() = fList(i).Split("\")
                                        Dim tfile As String = appStartFolder & "\" & file(file.Count - 1)
                                        Dim ext As String = System.IO.Path.GetExtension(tfile)
                                        If System.IO.File.Exists(tfile.Replace(ext, "_" & ext & ".bak")) Then
                                            System.IO.File.Delete(tfile.Replace(ext, "_" & ext & ".bak"))
                                        End If
                                        If System.IO.File.Exists(tfile) Then
                                            System.IO.File.Move(tfile, tfile.Replace(ext, "_" & ext & ".bak"))
                                        End If
                                        System.IO.File.Move(fList(i), tfile)
                                    Catch ex As Exception
                                        MsgBox("Error moving file: " & fList(i) & ". " & ex.Message, MsgBoxStyle.Exclamation)
                                    End Try
                                Next
                                ' Only top-level files were moved, and this delete is
                                ' non-recursive, so any file or folder left behind makes it throw
                                ' into the catch below.
                                Directory.Delete(updateFolder)
                            End If
                            MsgBox("Completed ... You need to restart V12 for chages to take affect.", MsgBoxStyle.Information)
                            Exit Sub
                        Catch ex As Exception
                            MsgBox("Error applying update: " & ex.Message, MsgBoxStyle.Exclamation)
                        End Try

                    End If

                Else
                    MsgBox("Completed ... You need to restart V12 for chages to take affect.", MsgBoxStyle.Information)
                    Exit Sub
                End If
            ElseIf Mid(LCase(fName), fName.Length - 3, 4) = ".exe" Then
                'installer
                If File.Exists(fName) Then
                    ' Answering No falls through to the saved-location message, as do files that
                    ' are neither zip nor exe.
                    Dim answer = MsgBox("File Downloaded - Run now?", MsgBoxStyle.YesNo, "Run now...")
                    If answer = vbYes Then
                        System.Diagnostics.Process.Start(fName)
                        Exit Sub
                    End If
                End If
            End If
            MsgBox("File Download and saved to: " & fName, MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox(ex.Message(), MsgBoxStyle.Exclamation)
        End Try
    End Sub


    Private Sub chkPrintingMethod_Click(sender As Object, e As EventArgs)
        ' nothing here ... see chkPrintingMethod_Click1() below
    End Sub

    ''' <summary>
    ''' The setting is the presence of printReportImage.ini in the application base folder; its
    ''' contents are not read.
    ''' </summary>
    Private Sub togglePrintingCheckBox()
        Dim printTxtFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "printReportImage.ini"
        chkPrintingMethod.Checked = File.Exists(printTxtFile)
    End Sub

    ''' <summary>
    ''' Each click flips the setting by deleting or creating the file. If creating fails, the box is
    ''' re-synced from the file before the error is shown.
    ''' </summary>
    Private Sub chkPrintingMethod_Click1(sender As Object, e As EventArgs) Handles chkPrintingMethod.Click
        Dim printTxtFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "printReportImage.ini"
        If File.Exists(printTxtFile) Then
            File.Delete(printTxtFile)
        Else
            Try
                Using fs As New FileStream(printTxtFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Dim sw As New StreamWriter(fs)
                    sw.WriteLine("Created: " & Now.ToString("dd/MMM/yyyy:hh:mm:ss tt"))
                    sw.Flush()
                    sw.Close()
                End Using
            Catch ex As Exception
                togglePrintingCheckBox()
                MsgBox("Error saving setting: " & ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End If
    End Sub
End Class
