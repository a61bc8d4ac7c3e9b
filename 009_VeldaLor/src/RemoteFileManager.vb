' Implements a two-pane file manager form: local files from a chosen folder on one side and files
' in a server-side folder on the other, with upload, download and delete for each side. Nothing
' works until btnConnect_Click succeeds: it sets lblName, loads the shared custom folder list and
' fills the remote folder combo. Choosing a combo entry sets remoteFolder, which later upload,
' download and delete calls all reuse. Each grid is bound to a DataView over a DataTable that this
' form owns, so the filter boxes and selection checkboxes work on the same rows. Server replies
' beginning with "!" are treated as error text throughout.
Option Compare Text

Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Option Compare Text makes =, &gt;, &lt; and InStr case-insensitive across the whole class. That
''' is why the folder names, the "#" prefix tests, the extension tests and the DBLocation substring
''' tests match regardless of letter case.
''' </summary>
Public Class RemoteFileManager

    ''' <summary>
    ''' Root data folder on the server. It is passed to every NetObj database call, and the PDA and
    ''' custom folder paths are built from it or checked against it.
    ''' </summary>
    Property DBLocation As String
    Property serverIP As String
    ''' <summary>
    ''' Expected in the form name_role. A second underscore segment of ADMIN (any case) unlocks the
    ''' Reports entry and custom folder editing.
    ''' </summary>
    Property UserName As String

    ''' <summary>
    ''' Raw reply of the most recent NetObj.GetServerDataDX call; a leading "!" means the reply is
    ''' an error message.
    ''' </summary>
    Dim dxResult As String
    Dim param As String
    Dim myFile As System.IO.FileInfo
    Dim dbPwd As String = "DB_PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' Server-side folder for the current combo choice. It is empty while the placeholder entry is
    ''' selected.
    ''' </summary>
    Dim remoteFolder As String = ""
    Dim intRow As Integer = 0
    ''' <summary>
    ''' Backing table and view for the custom folder editor grid; each row is one
    ''' FolderName/FolderPath pair.
    ''' </summary>
    Dim dtDirList As New DataTable
    Dim dvDirList As New DataView
    Dim dbConnected As Boolean = False

    ''' <summary>
    ''' Local and remote file tables, each bound to the grids through its own DataView so RowFilter
    ''' can narrow the view without touching the rows.
    ''' </summary>
    Dim dtLocalFiles As New DataTable
    Dim dvLocalFiles As New DataView
    Dim dtRemoteFiles As New DataTable
    Dim dvRemoteFiles As New DataView
    ''' <summary>
    ''' Compared against the numeric part of the "N KB" size text, so the limit is in kilobytes:
    ''' 4096 KB is 4 MB.
    ''' </summary>
    Dim maxFileSize As Integer = 4096 'uploaded files must be under 4 mb

    ''' <summary>
    ''' uid of the userlist row that holds the custom folder list, captured by getCustomDirectory
    ''' and written back unchanged by updateCustomDirectory.
    ''' </summary>
    Dim optionsUID As Integer = 0

    ''' <summary>
    ''' Builds the empty table schemas before any data arrives. The form falls back to localhost and
    ''' a default data folder only when no server address was supplied.
    ''' </summary>
    Private Sub RemoteFileManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        resizeControls()

        If serverIP = "" Then
            serverIP = "localhost"
            DBLocation = "c:\pbsvb"
        End If

        lblServerIP.Text = serverIP
        txtDB.Text = DBLocation

        dgvLocalFiles.CellBorderStyle = DataGridViewCellBorderStyle.SingleVertical
        dgvRemoteFiles.CellBorderStyle = DataGridViewCellBorderStyle.SingleVertical

        dtLocalFiles.Columns.Add("LocalFileName")
        dtLocalFiles.Columns.Add("LocalFileSize")
        dtLocalFiles.Columns.Add("LocalFileModified")
        dtLocalFiles.Columns.Add("LocalFileSelected")
        dtLocalFiles.TableName = "LocalFiles"
        dgvLocalFiles.AutoGenerateColumns = False


        dtRemoteFiles.Columns.Add("RemoteFileName")
        dtRemoteFiles.Columns.Add("RemoteFileSize")
        dtRemoteFiles.Columns.Add("RemoteFileModified")
        dtRemoteFiles.Columns.Add("RemoteFileSelected")
        ' The two typed sort columns hold size as an Integer and the modified date as a Date.
        ' Header clicks sort on these so that 10 KB comes after 9 KB, which a plain text sort of
        ' "10 KB" and "9 KB" would reverse.
        dtRemoteFiles.Columns.Add("RemoteFileSizeSortValue", GetType(Integer))
        dtRemoteFiles.Columns.Add("RemoteFileModifiedSortValue", GetType(Date))
        dtRemoteFiles.TableName = "RemoteFiles"
        dgvRemoteFiles.AutoGenerateColumns = False

        dgDirectoryList.AutoGenerateColumns = False
        dgDirectoryList.Columns.Clear()
        dgDirectoryList.Columns.Add("FolderName", "Folder Name")
        dgDirectoryList.Columns.Add("FolderPath", "Folder Path")

        ' DataPropertyName ties each grid column to the matching dtDirList column once
        ' AutoGenerateColumns is off.
        dgDirectoryList.Columns(0).DataPropertyName = "FolderName"
        dgDirectoryList.Columns(1).DataPropertyName = "FolderPath"

        dtDirList.TableName = "DIR"
        dtDirList.Columns.Add("FolderName")
        dtDirList.Columns.Add("FolderPath")

    End Sub

    ''' <summary>
    ''' Rebuilds the upload folder combo. Index 0 must stay the placeholder, because every action
    ''' handler treats SelectedIndex 0 as "no folder chosen".
    ''' </summary>
    Sub addRemoteFolderListingToCombo(Optional customList As List(Of String) = Nothing)

        cmbRemoteFolder.Items.Clear()
        cmbRemoteFolder.Items.Add("(Select Upload Folder)")
        cmbRemoteFolder.Items.Add("Product Pictures (JPG,PNG)")
        cmbRemoteFolder.Items.Add("Peach Online Info (PDF)")
        cmbRemoteFolder.Items.Add("Customer Specs & Attachments")
        cmbRemoteFolder.Items.Add("Product Specs & Attachments")
        cmbRemoteFolder.Items.Add("Supplier Specs & Attachments")
        cmbRemoteFolder.Items.Add("PDA Scan List")

        ' Admin test: for "jo_admin", UCase gives "JO_ADMIN", Split("_")(1) is "ADMIN", and the
        ' Reports entry is added. The InStr guard keeps Split(1) from running on names without an
        ' underscore.
        If InStr(UserName, "_") > 0 Then
            If UCase(UserName).Split("_")(1) = "ADMIN" Then
                cmbRemoteFolder.Items.Add("## Reports (admin)")
            End If
        End If

        ' Custom folders get a "# " prefix. The change handler routes any entry starting with "#"
        ' to retrunCustomDirectoryPath, which matches on that same prefix.
        If Not IsNothing(customList) Then
            For i As Integer = 0 To customList.Count - 1

                cmbRemoteFolder.Items.Add("# " & customList.Item(i))

            Next
        End If

        ' Moving from -1 to 0 raises SelectedIndexChanged, which clears the remote grid through
        ' the placeholder branch.
        cmbRemoteFolder.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Connects once. A test query against the Info tables proves the server and database are
    ''' reachable, then the custom folders load and the controls unlock. dbConnected and the
    ''' disabled button stop a second connect.
    ''' </summary>
    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click

        If dbConnected = True Then Return

        Try

            If txtDB.Text = "" Then
                MsgBox("First enter Database Location...")
                Exit Sub
            End If

            Me.ParentForm.Tag = "" 'fix issue with the main form closing when uploading...
            lblStatus.Text = "Connecting..."
            Application.DoEvents()

            Dim dsInfo As New DataSet
            Dim sql = "Select PbsDate,Name,Activated999,OptimiseDB,CashCust,YearHistoryActivated,FileHistory from Info,Businfo"

            ' NetObj signals failure by returning a DataSet whose name begins with "!"; that name
            ' is rethrown so the Catch shows it.
            dsInfo = NetObj.GetPBSDataDS(sql, DBLocation, "pbs.mdb", 0, True, serverIP, "", False, "")
            If Mid(dsInfo.DataSetName, 1, 1) = "!" Then Throw New Exception(dsInfo.DataSetName)

            getCustomDirectory()

            'if admin then allow custom directories

            If InStr(UserName, "_") > 0 Then
                ' Admins get the folder-editing button, and the custom directory panel turns gold
                ' and comes to the front.
                If UCase(UserName).Split("_")(1) = "ADMIN" Then

                    picAddCustomFolder.Visible = True
                    pnlCustomDirectory.BackColor = Color.Gold
                    dgDirectoryList.BackgroundColor = Color.Gold
                    pnlCustomDirectory.BringToFront()

                End If
            End If

            ' lblName is filled only after a successful connect. Other handlers treat an empty
            ' lblName as "not connected".
            lblName.Text = dsInfo.Tables(0).Rows(0).Item("Name")

            cmbRemoteFolder.Enabled = True
            picSelectFolder.Enabled = True

            lblStatus.Text = ""
            dbConnected = True
            btnConnect.Enabled = False
            cmbRemoteFolder.DroppedDown = True

            ' Reopens the last local folder saved by picSelectFolder_Click, but only if it still
            ' exists.
            Dim folderPath = My.Settings.LastLocalFolder
            If folderPath > "" Then
                If Directory.Exists(folderPath) Then
                    lblLocalFolderPath.Text = folderPath
                    showLocalFiles(folderPath)
                End If
            End If


        Catch ex As Exception
            lblStatus.Text = ""
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Relists a local folder from scratch and clears the search box. Sizes are bytes / 1024
    ''' rounded to whole KB: 5,000,000 bytes gives 4882.8, shown as "4883 KB".
    ''' </summary>
    Private Sub showLocalFiles(folderPath As String)
        Try

            ' Unbinding first keeps the grid from redrawing row by row while the table is cleared
            ' and refilled.
            dgvLocalFiles.DataSource = Nothing
            dtLocalFiles.Clear()
            txtFindLocalFile.Clear()
            Dim byt As Double = 0
            Dim fsz As String = ""

            For Each filePath In Directory.GetFiles(folderPath)
                Dim fi As New System.IO.FileInfo(filePath)
                byt = fi.Length
                byt = Math.Round(byt / 1024, 0)
                fsz = byt & " KB"
                dtLocalFiles.Rows.Add(fi.Name, fsz, Format(fi.LastWriteTime, "dd/MM/yyyy"), False)
            Next
            dvLocalFiles.Table = dtLocalFiles
            dgvLocalFiles.DataSource = dvLocalFiles
            lblLocalFilesFound.Text = dvLocalFiles.Count & " Files"

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Maps the combo text to a server folder and a file pattern, then lists it. Built-in entries
    ''' use fixed relative folders. Custom and admin entries (leading "#") are looked up, and the
    ''' call exits without listing if no path is found.
    ''' </summary>
    Private Sub cmbRemoteFolder_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRemoteFolder.SelectedIndexChanged

        remoteFolder = ""

        If Mid(sender.SelectedItem, 1, 1) = "#" Then
            remoteFolder = retrunCustomDirectoryPath(sender.selectedItem)
            If remoteFolder = "" Then Exit Sub
            showRemoteFiles(remoteFolder, "*.*")

        ElseIf sender.SelectedItem = "Product Pictures (JPG,PNG)" Then
            remoteFolder = "./Pics"
            showRemoteFiles(remoteFolder, "*.jpg|*.png")
        ElseIf sender.SelectedItem = "Peach Online Info (PDF)" Then
            remoteFolder = "./Info"
            showRemoteFiles(remoteFolder, "*.pdf")
        ElseIf sender.SelectedItem = "Customer Specs & Attachments" Then
            remoteFolder = "./Customer"
            showRemoteFiles(remoteFolder, "*.*")
        ElseIf sender.SelectedItem = "Product Specs & Attachments" Then
            remoteFolder = "./Product"
            showRemoteFiles(remoteFolder, "*.*")

        ElseIf sender.SelectedItem = "Supplier Specs & Attachments" Then
            remoteFolder = "./Supplier"
            showRemoteFiles(remoteFolder, "*.*")

        ElseIf sender.SelectedItem = "PDA Scan List" Then
            ' PDA Scan List is an absolute path under the data folder: "c:\pbsvb" becomes
            ' "c:\pbsvb\PDA\ScanList", adding the backslash only when it is missing.
            Dim dirStr = DBLocation
            If Strings.Right(dirStr, 1) <> "\" Then dirStr += "\"
            remoteFolder = dirStr + "PDA\ScanList"

            showRemoteFiles(remoteFolder, "*.*")

        ElseIf sender.SelectedItem = "(Select Upload Folder)" Then
            remoteFolder = ""
            dgvRemoteFiles.DataSource = Nothing
            dtRemoteFiles.Clear()
            txtFindRemoteFile.Clear()
            lblRemoteFilesFound.Text = dvRemoteFiles.Count & " Files"
        End If

    End Sub

    ''' <summary>
    ''' Asks the server for the file list of a folder and rebuilds dtRemoteFiles from the DX reply.
    ''' The cursor is reset on the error exit as well as at the end.
    ''' </summary>
    Private Sub showRemoteFiles(remoteFolder As String, selectPattern As String)

        Me.Cursor = Cursors.WaitCursor
        If selectPattern = "" Then selectPattern = "*.*"

        ' Query string for the request, e.g. f=getfilelist&lcn=./Pics&fle=*.jpg|*.png. It goes
        ' through GlobalSettings.fnKey before sending.
        param = "f=getfilelist&lcn=" & remoteFolder & "&fle=" & selectPattern

        dxResult = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(param))

        If Mid(dxResult, 1, 1) = "!" Then
            Me.Cursor = Cursors.Default
            MsgBox(dxResult)
            Exit Sub
        End If

        ' The reply is expected to carry FileName, LastModified and Size columns, with Size in
        ' bytes.
        Dim dt As DataTable = NetObj.CreateDataTableFromDX(dxResult)

        Try
            dgvRemoteFiles.DataSource = Nothing
            dtRemoteFiles.Clear()
            txtFindRemoteFile.Clear()

            Dim i As Integer = 0
            Dim fName As String
            Dim dtx As Date
            Dim dsz0 As Double
            Dim dsz As String

            For i = 0 To dt.Rows.Count - 1
                fName = dt.Rows(i).Item("FileName")
                dtx = Trim(dt.Rows(i).Item("LastModified") & "")
                dsz0 = Val(dt.Rows(i).Item("Size"))
                dsz0 = Math.Round(dsz0 / 1024, 0)
                dsz = ""
                dsz = dsz0 & " KB"
                ' The display columns hold dd/MM/yyyy text and "N KB". The sort columns get the
                ' rounded KB number and a dd/MMM/yyyy string, which the Date column converts on
                ' insert.
                dtRemoteFiles.Rows.Add(fName, dsz, Format(dtx, "dd/MM/yyyy"), False, dsz0, Format(dtx, "dd/MMM/yyyy"))
            Next

            dvRemoteFiles.Table = dtRemoteFiles
            dgvRemoteFiles.DataSource = dvRemoteFiles
            lblRemoteFilesFound.Text = dvRemoteFiles.Count & " Files"

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Converts 1–12 to a three-letter month name: 3 gives index 2 of the list, "Mar".
    ''' </summary>
    Private Function getShortMonthName(MonthNumber As Integer) As String

        Dim strMonths As String = "Jan,Feb,Mar,Apr,May,Jun,Jul,Aug,Sep,Oct,Nov,Dec"

        If (MonthNumber >= 0 And MonthNumber <= 12) Then
            Return strMonths.Split(",")(MonthNumber - 1)
        Else
            Return "!Invalid Month Number"
        End If

    End Function

    ''' <summary>
    ''' Stops a download if any selected remote name contains ".mdb". The test is a substring match
    ''' on the lowercased name.
    ''' </summary>
    Function verifyRemoteItemsSelected()

        Dim valid = True
        Dim i = 0

        For i = 0 To dgvRemoteFiles.Rows.Count - 1
            If NetObj.fnTrue(dgvRemoteFiles.Rows(i).Cells("RemoteFileSelected").Value) Then
                Dim fName As String = LCase(dgvRemoteFiles.Rows(i).Cells("RemoteFileName").Value)
                If InStr(fName, ".mdb") > 0 Then
                    MsgBox("Cannot Download .MDB files...")
                    Return False
                End If
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Deletes the selected remote files in a single server request after a Yes/No confirmation. It
    ''' requires a connection, a chosen folder and at least one ticked row.
    ''' </summary>
    Private Sub btnDeleteRemote_Click(sender As Object, e As EventArgs) Handles btnDeleteRemote.Click

        If lblName.Text = "" Then
            MsgBox("Connect to Server ... ")
            Exit Sub
        End If

        If cmbRemoteFolder.SelectedIndex = 0 Then
            MsgBox("Select a Remote Folder ... ")
            Exit Sub
        End If

        If countRemoteItemsSelected() = 0 Then
            MsgBox("Select Remote files to Delete ...")
            Exit Sub
        End If

        If MessageBox.Show("Delete Remote Selected Files?", _
               "Confirm...", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then

            Dim files As String = ""
            Dim i As Integer = 0
            For i = 0 To dgvRemoteFiles.Rows.Count - 1
                If NetObj.fnTrue(dgvRemoteFiles.Rows(i).Cells("RemoteFileSelected").Value) Then
                    ' Names are comma-joined, e.g. "a.pdf,b.pdf", giving
                    ' f=deletefiles&lcn=./Info&files=a.pdf,b.pdf.
                    If files > "" Then files += ","
                    files += dgvRemoteFiles.Rows(i).Cells("RemoteFileName").Value
                End If
            Next
            If files > "" Then
                param = "f=deletefiles&lcn=" & remoteFolder & "&files=" & files

                dxResult = NetObj.GetServerDataDX(serverIP, GlobalSettings.fnKey(param))
                If Mid(dxResult, 1, 1) = "!" Then
                    MsgBox(dxResult)
                    Exit Sub
                End If

                'OK to delete...and refresh remote files here... 
                showRemoteFiles(remoteFolder, "*.*")

            Else

                MsgBox("No Remote Files selected for deletion...")

            End If
        End If

    End Sub

    ''' <summary>
    ''' The four check and uncheck pictures set the selection flag on every grid row after a
    ''' confirmation. Rows hidden by the search filter are not touched, because Rows only lists
    ''' visible rows.
    ''' </summary>
    Private Sub picLocalCheck_Click(sender As Object, e As EventArgs) Handles picLocalCheck.Click
        If MessageBox.Show("Select All Local Files?", _
              "Confirm...", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            Dim i As Integer = 0
            For i = 0 To dgvLocalFiles.Rows.Count - 1
                dgvLocalFiles.Rows(i).Cells("LocalFileSelected").Value = True
            Next
        End If
    End Sub

    Private Sub picLocalUnCheck_Click(sender As Object, e As EventArgs) Handles picLocalUnCheck.Click
        If MessageBox.Show("UnSelect All Local Files?", _
              "Confirm...", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            Dim i As Integer = 0
            For i = 0 To dgvLocalFiles.Rows.Count - 1
                dgvLocalFiles.Rows(i).Cells("LocalFileSelected").Value = False
            Next
        End If
    End Sub

    Private Sub picRemoteCheck_Click(sender As Object, e As EventArgs) Handles picRemoteCheck.Click
        If MessageBox.Show("Select All Remote Files?", _
              "Confirm...", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            Dim i As Integer = 0
            For i = 0 To dgvRemoteFiles.Rows.Count - 1
                dgvRemoteFiles.Rows(i).Cells("remoteFileSelected").Value = True
            Next
        End If

    End Sub

    Private Sub picRemoteUnCheck_Click(sender As Object, e As EventArgs) Handles picRemoteUnCheck.Click
        If MessageBox.Show("UnSelect All Remote Files?", _
              "Confirm...", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            Dim i As Integer = 0
            For i = 0 To dgvRemoteFiles.Rows.Count - 1
                dgvRemoteFiles.Rows(i).Cells("remoteFileSelected").Value = False
            Next
        End If

    End Sub

    ''' <summary>
    ''' Runs the checks in order (connection, folder, file types, at least one selection) and warns
    ''' about files over the size limit. It then starts the upload, which returns to this handler at
    ''' its first Await.
    ''' </summary>
    Private Sub btnUpload_Click(sender As Object, e As EventArgs) Handles btnUpload.Click

        Try

            If lblName.Text = "" Then
                MsgBox("Connect to Server ... ")
                Exit Sub
            End If

            If cmbRemoteFolder.SelectedIndex = 0 Then
                MsgBox("Select a Remote Folder for the file upload ... ")
                Exit Sub
            End If

            If verifyLocalItemsSelected() = False Then Exit Sub


            If CountLocalItemsSelected() = 0 Then
                MsgBox("Select Local files to Upload ...")
                Exit Sub
            End If
            ' The oversize warning does not stop the upload; uploadAsyncFile skips those rows on
            ' its own.
            If CountLocalItemsSelectedOverMaxSize() > 0 Then
                MsgBox("1 or more selected files are over 4MB and will be skipped ...", MsgBoxStyle.Exclamation)
            End If

            uploadAsyncFile()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uploads each selected row that is within maxFileSize, one at a time, because each
    ''' POSTFTPFileDX is awaited before the loop moves on. The source path is the local folder label
    ''' plus the file name, and the target is remoteFolder.
    ''' </summary>
    Private Async Sub uploadAsyncFile()

        Dim files As String = ""
        Dim fileName As String = ""
        Dim i As Integer = 0
        For i = 0 To dgvLocalFiles.Rows.Count - 1
            If NetObj.fnTrue(dgvLocalFiles.Rows(i).Cells("LocalFileSelected").Value) Then
                ' Val reads the leading number of "4883 KB" as 4883. That is over 4096, so the row
                ' is skipped.
                If Val(dgvLocalFiles.Rows(i).Cells("LocalFileSize").Value & "") <= maxFileSize Then
                    If files > "" Then files += ","
                    fileName = dgvLocalFiles.Rows(i).Cells("localFileName").Value
                    files = files & fileName
                    Await NetObj.POSTFTPFileDX(serverIP, Path.Combine(lblLocalFolderPath.Text, fileName), remoteFolder, fileName, My.Settings.FileUploadUrl)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Downloads each selected remote file into the local folder in turn. Any name that resolves
    ''' outside that folder is skipped.
    ''' </summary>
    Private Async Sub downloadFileAsync()

        Dim files As String = ""
        Dim i As Integer = 0
        For i = 0 To dgvRemoteFiles.Rows.Count - 1
            If NetObj.fnTrue(dgvRemoteFiles.Rows(i).Cells("RemoteFileSelected").Value) Then
                If files > "" Then files += ","
                files = dgvRemoteFiles.Rows(i).Cells("RemoteFileName").Value

                If Not isPathInsideFolder(lblLocalFolderPath.Text, Path.Combine(lblLocalFolderPath.Text, files)) Then Continue For

                Await NetObj.GETFTPFileDX(serverIP, remoteFolder, files, Path.Combine(lblLocalFolderPath.Text, files), My.Settings.FileDownloadUrl)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Resolves both paths and requires the file to sit strictly below the folder. With "C:\Data",
    ''' "C:\Data\a.txt" passes, "C:\Data\..\a.txt" resolves to "C:\a.txt" and fails, and "C:\Data"
    ''' itself fails the length test. Any path that GetFullPath rejects returns False.
    ''' </summary>
    Private Function isPathInsideFolder(folderPath As String, filePath As String) As Boolean
        Try
            Dim baseDir = Path.GetFullPath(folderPath)
            ' The trailing separator keeps a sibling such as "C:\DataX\f" from passing a prefix
            ' test against "C:\Data".
            If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseDir &= Path.DirectorySeparatorChar
            Dim fullPath = Path.GetFullPath(filePath)
            Return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) AndAlso fullPath.Length > baseDir.Length
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Download needs a connection, a chosen folder, no .mdb in the selection, a local folder that
    ''' exists and at least one selected row. The checks run in that order, and the first to fail
    ''' shows its message.
    ''' </summary>
    Private Sub btnDownLoad_Click(sender As Object, e As EventArgs) Handles btnDownLoad.Click

        If lblName.Text = "" Then
            MsgBox("Connect to Server ... ")
            Exit Sub
        End If


        If cmbRemoteFolder.SelectedIndex = 0 Then
            MsgBox("Select a Remote Folder for the file download ... ")
            Exit Sub
        End If

        If verifyRemoteItemsSelected() = False Then Exit Sub

        If Not isLocalFolderValid() Then
            MsgBox("Select a Local Folder for the file download ... ")
            Exit Sub
        End If

        If countRemoteItemsSelected() = 0 Then
            MsgBox("Select Remote files to Download ...")
            Exit Sub
        End If

        downloadFileAsync()

    End Sub

    ''' <summary>
    ''' Deletes the selected local files from disk and then relists the folder. The confirmation
    ''' shows the count and defaults to No (Button2). The first file that fails to delete stops the
    ''' loop and shows the error.
    ''' </summary>
    Private Sub btnDeleteLocal_Click(sender As Object, e As EventArgs) Handles btnDeleteLocal.Click

        If lblName.Text = "" Then
            MsgBox("Connect to Server ... ")
            Exit Sub
        End If

        If Not isLocalFolderValid() Then
            MsgBox("Select a Local Folder  ... ")
            Exit Sub
        End If

        Dim fileCount As Integer = CountLocalItemsSelected()

        If fileCount = 0 Then
            MsgBox("Select Local files to Delete ...")
            Exit Sub
        End If

        Try

            If MessageBox.Show("Delete " & fileCount & " Local Selected Files?", _
                   "Confirm...", MessageBoxButtons.YesNo, _
                   MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                Dim files As String = ""
                Dim i As Integer = 0
                For i = 0 To dgvLocalFiles.Rows.Count - 1
                    If NetObj.fnTrue(dgvLocalFiles.Rows(i).Cells("LocalFileSelected").Value) Then
                        'delete this local file
                        File.Delete(Path.Combine(lblLocalFolderPath.Text, dgvLocalFiles.Rows(i).Cells("localFileName").Value))
                    End If
                Next

                showLocalFiles(lblLocalFolderPath.Text)

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error Deleting...")
        End Try

    End Sub

    ''' <summary>
    ''' Counts rows whose selection flag NetObj.fnTrue treats as set. Upload and delete use this
    ''' count to refuse an empty selection.
    ''' </summary>
    Function CountLocalItemsSelected()

        Dim files As Integer = 0
        Dim i As Integer = 0
        For i = 0 To dgvLocalFiles.Rows.Count - 1
            If NetObj.fnTrue(dgvLocalFiles.Rows(i).Cells("LocalFileSelected").Value) Then
                files += 1
            End If
        Next
        Return files

    End Function

    ''' <summary>
    ''' Counts selected rows whose KB size is over maxFileSize, using the same Val parse as
    ''' uploadAsyncFile so the warning matches the rows that are skipped.
    ''' </summary>
    Function CountLocalItemsSelectedOverMaxSize()

        Dim files As Integer = 0
        Dim i As Integer = 0
        For i = 0 To dgvLocalFiles.Rows.Count - 1
            If NetObj.fnTrue(dgvLocalFiles.Rows(i).Cells("LocalFileSelected").Value) Then
                If Val(dgvLocalFiles.Rows(i).Cells("LocalFileSize").Value & "") > maxFileSize Then
                    files += 1
                End If
            End If
        Next
        Return files

    End Function

    ''' <summary>
    ''' Checks each selected local file against the target folder's allowed types (JPG/PNG, PDF or
    ''' CSV for the three restricted folders), then rejects .mdb, .exe and .bat for any folder. The
    ''' first failure shows a message and returns False.
    ''' </summary>
    Function verifyLocalItemsSelected()

        Dim valid = True
        Dim i = 0

        For i = 0 To dgvLocalFiles.Rows.Count - 1

            Dim fName As String = LCase(dgvLocalFiles.Rows(i).Cells("LocalFileName").Value)
            If NetObj.fnTrue(dgvLocalFiles.Rows(i).Cells("LocalFileSelected").Value) Then

                If cmbRemoteFolder.SelectedItem = "Product Pictures (JPG,PNG)" Then
                    If InStr(fName, ".jpg") = 0 And InStr(fName, ".png") = 0 Then
                        MsgBox("Only JPG or PNG files can be uploaded to the Product Pictures Folder...")
                        Return False
                    End If

                ElseIf cmbRemoteFolder.SelectedItem = "Peach Online Info (PDF)" Then
                    If InStr(fName, ".pdf") = 0 Then
                        MsgBox("Only PDF files can be uploaded to the Peach Online Info Folder...")
                        Return False
                    End If

                ElseIf cmbRemoteFolder.SelectedItem = "PDA Scan List" Then
                    If InStr(fName, ".csv") = 0 Then
                        MsgBox("Only CSV files can be uploaded to this Folder...")
                        Return False
                    End If


                End If

                If InStr(fName, ".mdb") > 0 Or InStr(fName, ".exe") > 0 Or InStr(fName, ".bat") > 0 Then
                    MsgBox("Cannot Upload .MDB, .EXE or .BAT files...")
                    Return False
                End If

            End If

        Next

        Return True

    End Function


    Function countRemoteItemsSelected()
        Dim files As Integer = 0
        Dim i As Integer = 0
        For i = 0 To dgvRemoteFiles.Rows.Count - 1
            If NetObj.fnTrue(dgvRemoteFiles.Rows(i).Cells("RemoteFileSelected").Value) Then
                files += 1
            End If
        Next
        Return files
    End Function

    ''' <summary>
    ''' Opens the folder browser at the last saved folder. A confirmed choice is listed at once and
    ''' saved to settings so btnConnect_Click can reopen it next time.
    ''' </summary>
    Private Sub picSelectFolder_Click(sender As Object, e As EventArgs) Handles picSelectFolder.Click

        If lblName.Text = "" Then
            MsgBox("Connect to Server ...")
            Exit Sub
        End If

        Dim folderPath = My.Settings.LastLocalFolder
        If folderPath > "" Then dlgLocalFolderBrowser.SelectedPath = folderPath

        SendKeys.Send("{TAB}{TAB}{RIGHT}")
        If dlgLocalFolderBrowser.ShowDialog = Windows.Forms.DialogResult.OK Then
            lblLocalFolderPath.Text = dlgLocalFolderBrowser.SelectedPath
            showLocalFiles(lblLocalFolderPath.Text)
            My.Settings.LastLocalFolder = dlgLocalFolderBrowser.SelectedPath
            My.Settings.Save()
        End If

    End Sub

    ''' <summary>
    ''' Enlarges fonts, header heights and button images when the display scales the UI. factor
    ''' compares lblServerIP's height with txtResize's: 30 / 20 = 1.5 is over 1.2, so a 9 pt font
    ''' becomes Int(13.5) + 1 = 14 pt.
    ''' </summary>
    Private Sub resizeControls()

        Dim myres As Size = txtResize.Size

        Dim factor As Single

        Dim fSzRatio As Single
        Dim fSzNew As Single
        Dim fSz As Font

        Dim sz = lblServerIP.Size
        factor = sz.Height / myres.Height

        If factor > 1.2 Then

            fSz = cmbRemoteFolder.Font
            fSzRatio = fSz.Size
            fSzNew = Int(fSzRatio * factor) + 1

            cmbRemoteFolder.Font = New Font(fSz.Name, fSzNew, FontStyle.Regular)
            txtFindLocalFile.Font = New Font(fSz.Name, fSzNew, FontStyle.Regular)
            txtFindRemoteFile.Font = New Font(fSz.Name, fSzNew, FontStyle.Regular)

            txtFindRemoteFile.Font = New Font(fSz.Name, fSzNew, FontStyle.Regular)

            dgvLocalFiles.ColumnHeadersHeight = dgvLocalFiles.ColumnHeadersHeight + 20
            dgvRemoteFiles.ColumnHeadersHeight = dgvRemoteFiles.ColumnHeadersHeight + 20

            btnDeleteLocal.Image = My.Resources.selection_delete_64
            btnDeleteRemote.Image = My.Resources.selection_delete_64
            btnUpload.Image = My.Resources.arrow_right_blue_64
            btnDownLoad.Image = My.Resources.arrow_left_blue_64

        End If


    End Sub

    ''' <summary>
    ''' Filters the local view on a name substring. '*' wildcards go on both ends, and single quotes
    ''' are doubled so "o'brien" becomes 'o''brien' inside the LIKE expression. If the filter text
    ''' makes an invalid expression, the error is ignored and the previous filter stays. The view is
    ''' rebound and recounted either way.
    ''' </summary>
    Private Sub txtFindLocalFile_TextChanged(sender As Object, e As EventArgs) Handles txtFindLocalFile.TextChanged
        Try
            Dim sf = Trim(txtFindLocalFile.Text)
            If sf > "" Then
                dvLocalFiles.RowFilter = "LocalFileName like '*" & sf.Replace("'", "''") & "*'"
            Else
                dvLocalFiles.RowFilter = ""
            End If

        Catch ex As Exception

        Finally
            dgvLocalFiles.DataSource = dvLocalFiles

        End Try
        lblLocalFilesFound.Text = dvLocalFiles.Count & " Files"
    End Sub

    ''' <summary>
    ''' Same substring filter as the local search, applied to the remote view.
    ''' </summary>
    Private Sub txtFindRemoteFile_TextChanged(sender As Object, e As EventArgs) Handles txtFindRemoteFile.TextChanged
        Try

            Dim sf = Trim(txtFindRemoteFile.Text)
            If sf > "" Then
                dvRemoteFiles.RowFilter = "RemoteFileName like '*" & sf.Replace("'", "''") & "*'"
            Else
                dvRemoteFiles.RowFilter = ""
            End If

        Catch ex As Exception

        Finally
            dgvRemoteFiles.DataSource = dvRemoteFiles

        End Try
        lblRemoteFilesFound.Text = dvRemoteFiles.Count & " Files"
    End Sub

    ''' <summary>
    ''' Double-clicking a row outside column index 3 flips its selection flag. RefreshEdit makes the
    ''' grid show the new value at once.
    ''' </summary>
    Private Sub dgvLocalFiles_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvLocalFiles.CellDoubleClick
        If e.RowIndex > -1 Then

            If e.ColumnIndex <> 3 Then
                If NetObj.fnTrue(dgvLocalFiles.Rows(e.RowIndex).Cells("LocalFileSelected").Value) Then
                    dgvLocalFiles.Rows(e.RowIndex).Cells("LocalFileSelected").Value = False
                Else
                    dgvLocalFiles.Rows(e.RowIndex).Cells("LocalFileSelected").Value = True
                End If
                dgvLocalFiles.RefreshEdit()
            End If

        End If

    End Sub

    Private Sub dgvRemoteFiles_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvRemoteFiles.CellDoubleClick
        If e.RowIndex > -1 Then
            If e.ColumnIndex <> 3 Then
                If NetObj.fnTrue(dgvRemoteFiles.Rows(e.RowIndex).Cells("RemoteFileSelected").Value) Then
                    dgvRemoteFiles.Rows(e.RowIndex).Cells("RemoteFileSelected").Value = False
                Else
                    dgvRemoteFiles.Rows(e.RowIndex).Cells("RemoteFileSelected").Value = True
                End If
                dgvRemoteFiles.RefreshEdit()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Toggles direction from the grid's current SortOrder. Size and Modified headers sort on their
    ''' typed companion columns; other headers get no sort here.
    ''' </summary>
    Private Sub dgvRemoteFiles_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvRemoteFiles.ColumnHeaderMouseClick

        Dim direction As ListSortDirection
        If dgvRemoteFiles.SortOrder = SortOrder.Ascending Then
            direction = ListSortDirection.Descending
        Else
            direction = ListSortDirection.Ascending
        End If

        If dgvRemoteFiles.Columns(e.ColumnIndex).Name = "RemoteFileSize" Then
            dgvRemoteFiles.Sort(dgvRemoteFiles.Columns("RemoteFileSizeSortValue"), direction)

        ElseIf dgvRemoteFiles.Columns(e.ColumnIndex).Name = "RemoteFileModified" Then
            dgvRemoteFiles.Sort(dgvRemoteFiles.Columns("RemoteFileModifiedSortValue"), direction)

        End If

    End Sub

    ''' <summary>
    ''' Toggles the custom folder editor, docking it to fill the form when it is shown.
    ''' </summary>
    Private Sub picAddCustomFolder_Click(sender As Object, e As EventArgs) Handles picAddCustomFolder.Click
        If pnlCustomDirectory.Visible = True Then
            pnlCustomDirectory.Visible = False
        Else
            pnlCustomDirectory.Dock = DockStyle.Fill
            pnlCustomDirectory.Visible = True
        End If
    End Sub

    Private Sub btnDirectoryCancel_Click(sender As Object, e As EventArgs) Handles btnDirectoryCancel.Click
        pnlCustomDirectory.Visible = False
    End Sub

    Private Sub btnDirectoryAddLine_Click(sender As Object, e As EventArgs) Handles btnDirectoryAddLine.Click
        AddDirectoryLine("")
    End Sub

    ''' <summary>
    ''' Finds the path for a combo entry by matching "# " &amp; FolderName. If nothing matches and
    ''' the entry is the Reports item, an admin user gets "./Reports". An empty result makes the
    ''' caller skip listing.
    ''' </summary>
    Function retrunCustomDirectoryPath(folderName As String) As String
        'get the directory path for the selected folder name from the dtDirList data table..

        Dim newDir = ""
        For i As Integer = 0 To dtDirList.Rows.Count - 1

            If folderName = "# " & dtDirList.Rows(i).Item("FolderName") Then
                newDir = Trim(dtDirList.Rows(i).Item("FolderPath") & "")
                Exit For
            End If
        Next

        If newDir = "" And folderName = "## Reports (admin)" Then
            If UCase(UserName).Split("_")(1) = "ADMIN" Then

                newDir = "./Reports"

            End If
        End If

        Return newDir

    End Function

    ''' <summary>
    ''' Appends a row to dtDirList. A stored line such as "Invoices?c:\pbsvb\Inv" is split on "?"
    ''' into name and path. An empty argument adds a blank row and puts the first cell into edit
    ''' mode.
    ''' </summary>
    Sub AddDirectoryLine(lne As String)

        'Add new Empty Line to Directory List
        Dim r As DataRow
        r = dtDirList.NewRow

        If lne > "" Then
            'load row as passed in dirName?directoryName
            Dim tmp = lne.Split("?")
            r("FolderName") = tmp(0)
            r("FolderPath") = tmp(1)

        Else
            'new Line to add
            r("FolderName") = ""
            r("FolderPath") = ""

        End If

        dtDirList.Rows.Add(r)

        dvDirList.Table = dtDirList
        dgDirectoryList.DataSource = dvDirList

        If lne = "" Then
            ' The new row is the last one in the table, so its index is Count - 1.
            dgDirectoryList.CurrentCell = dgDirectoryList.Rows(dtDirList.Rows.Count - 1).Cells(0)
            dgDirectoryList.BeginEdit(True)
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row under the current cell through the view, after a Yes/No prompt.
    ''' </summary>
    Private Sub btnDirectoryDelLine_Click(sender As Object, e As EventArgs) Handles btnDirectoryDelLine.Click

        If dvDirList.Count > 0 Then
            If MsgBox("Delete Selected Line..?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                dvDirList.Delete(dgDirectoryList.CurrentCell.RowIndex)
            End If
        End If

    End Sub

    Private Sub btnDirectorySave_Click(sender As Object, e As EventArgs) Handles btnDirectorySave.Click

        updateCustomDirectory()
    End Sub

    ''' <summary>
    ''' Loads the shared folder list from the userlist row for the fixed user "V12Global" and the
    ''' field RemoteFileManager_DirectoryList. Its value has the form "Name?Path|Name?Path".
    ''' </summary>
    Private Sub getCustomDirectory()

        Dim listUser As String = "V12Global"
        Dim field As String = "RemoteFileManager_DirectoryList"

        Dim ordList_Lines As String()
        Dim sql = "Select uid,username,field,value from userlist where username ='" & _
                    listUser & "' and field ='" & field & "' "
        Dim ds As New DataSet

        ds = VeldaLor.NetObj.GetPBSDataDS(sql, DBLocation, "pbs.mdb", 0, True, serverIP, "", False, "")

        Dim custDirList As New List(Of String)

        ' With no stored row, dtDirList and optionsUID are left as they were and the combo gets
        ' only the built-in entries.
        If ds.Tables(0).Rows.Count > 0 Then
            optionsUID = Val(ds.Tables(0).Rows(0).Item("UID") & "")
            Dim dirListValue = Trim(ds.Tables(0).Rows(0).Item("value") & "")

            ordList_Lines = dirListValue.Split("|")

            dtDirList.Clear()
            For i = 0 To ordList_Lines.Length - 1

                If InStr(ordList_Lines(i), "?") > 0 Then

                    AddDirectoryLine(ordList_Lines(i))

                    ' Every line goes into the editor grid, but only lines whose path contains
                    ' DBLocation reach the combo. With DBLocation "c:\pbsvb", "Inv?C:\PBSVB\Inv"
                    ' is offered and "Old?D:\x" is not.
                    If InStr(ordList_Lines(i).Split("?")(1), DBLocation) > 0 Then
                        custDirList.Add(ordList_Lines(i).Split("?")(0))
                    End If

                End If

            Next

        End If
        addRemoteFolderListingToCombo(custDirList)

    End Sub

    ''' <summary>
    ''' Checks every editor row, serializes the list and writes it back over the userlist row
    ''' identified by optionsUID. It then reloads the list so the combo reflects the change, and
    ''' closes the panel.
    ''' </summary>
    Private Sub updateCustomDirectory()

        Try
            Me.Cursor = Cursors.WaitCursor

            For i As Integer = 0 To dtDirList.Rows.Count - 1

                ' Exit Try jumps past the save to the cursor reset, so one blank cell or one path
                ' outside the data folder cancels the whole save.
                If Trim(dtDirList.Rows(i).Item("FolderName") & "") = "" _
                Or Trim(dtDirList.Rows(i).Item("FolderPath") & "") = "" Then
                    MsgBox("Enter Value for Each Column...", MsgBoxStyle.Exclamation)
                    Exit Try
                End If

                If InStr(Trim(dtDirList.Rows(i).Item("FolderPath") & ""), DBLocation) = 0 Then
                    'directory must be a subdirectory of the DBLocation directory

                    Dim subDir = DBLocation
                    If Strings.Right(subDir, 1) <> "\" Then subDir += "\"
                    subDir += "Subfolder"

                    MsgBox("Folders must be a subdirectory of Data folder, eg: " & subDir, MsgBoxStyle.Exclamation)
                    Exit Try

                End If
            Next

            'Lets Parse this into a | and ? delimited String Array
            Dim listUser As String = "V12Global"
            Dim field As String = "RemoteFileManager_DirectoryList"
            Dim value As String = ""


            Dim flds, vals As New List(Of String)
            Dim linevalue As String = ""
            Dim linefield As String = ""
            Dim lst As New List(Of String)

            For i = 0 To dtDirList.Rows.Count - 1

                Dim newLine As String = ""

                ' Each row becomes "Name?Path" and the rows are joined with "|", which is the same
                ' format getCustomDirectory splits.
                newLine = Trim(dtDirList.Rows(i).Item("FolderName") & "") & "?" & Trim(dtDirList.Rows(i).Item("FolderPath") & "")
                lst.Add(newLine)

            Next


            value = String.Join("|", lst)

            'Update database here with userlist data.
            flds.Add("UID")
            flds.Add("Username")
            flds.Add("Field")
            flds.Add("Value")
            ' The update payload is a header line of field names and a line of values, each joined
            ' by "~_", with the two lines joined by "~|".
            vals.Add(String.Join("~_", flds))
            flds.Clear()
            flds.Add(optionsUID)
            flds.Add(listUser)
            flds.Add(field)
            flds.Add(value)
            vals.Add(String.Join("~_", flds))

            linefield = String.Join("~|", vals)


            Dim linedata = VeldaLor.NetObj.UpdatePbsDataDX(linefield, "Userlist", DBLocation, "pbs.mdb", serverIP, False, "")
            If Mid(linedata, 1, 1) = "!" Then Throw New Exception(linedata)

            ' Reloading runs addRemoteFolderListingToCombo again, which resets the combo to the
            ' placeholder entry.
            getCustomDirectory()

            btnDirectoryCancel.PerformClick()

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

        Me.Cursor = Cursors.Default

    End Sub

    Private Sub picRefreshLocal_Click(sender As Object, e As EventArgs) Handles picRefreshLocal.Click

        If lblName.Text = "" Then
            MsgBox("Connect to Server ...")
            Exit Sub
        End If

        If isLocalFolderValid() Then
            showLocalFiles(lblLocalFolderPath.Text)
        End If

    End Sub

    ''' <summary>
    ''' Pressing Enter in the path box, or leaving it, relists the folder if it exists and moves
    ''' focus to the local search box.
    ''' </summary>
    Private Sub lblLocalFolderPath_KeyDown(sender As Object, e As KeyEventArgs) Handles lblLocalFolderPath.KeyDown

        If e.KeyCode = Keys.Enter Then
            If isLocalFolderValid() Then
                showLocalFiles(lblLocalFolderPath.Text)
                txtFindLocalFile.SelectAll()
                txtFindLocalFile.Focus()
            End If
        End If

    End Sub


    Private Sub lblLocalFolderPath_LostFocus(sender As Object, e As EventArgs) Handles lblLocalFolderPath.LostFocus
        If isLocalFolderValid() Then

            showLocalFiles(lblLocalFolderPath.Text)
            txtFindLocalFile.SelectAll()
            txtFindLocalFile.Focus()

        End If

    End Sub


    Private Sub lblLocalFolderPath_TextChanged(sender As Object, e As EventArgs) Handles lblLocalFolderPath.TextChanged
    End Sub

    ''' <summary>
    ''' Trims the path box text in place before checking that the directory exists. Callers that
    ''' read lblLocalFolderPath.Text afterwards therefore get the trimmed path.
    ''' </summary>
    Function isLocalFolderValid() As Boolean

        lblLocalFolderPath.Text = Trim(lblLocalFolderPath.Text)
        Dim folderPath = lblLocalFolderPath.Text
        Return Directory.Exists(folderPath)
    End Function

End Class
