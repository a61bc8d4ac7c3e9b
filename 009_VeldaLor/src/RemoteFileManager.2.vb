' Windows Forms handlers that copy checked files between a local folder and a remote folder on a
' server by HTTP POST. Upload reads each checked local file, base64-encodes it into a form-style
' string, and posts it after GlobalSettings.fnKey. Download posts one request per checked remote
' row and decodes the base64 reply into a file that LocalTargetPath keeps inside the local folder.
' Both handlers build the server URL from _ServerIP, share the class-level param and remoteFolder,
' drive the same progress bar and status label, treat a reply starting with "!" as an error, and
' refresh the matching grid after the loop.
Option Compare Text
Imports RalreNor
Imports RalreNor.classes
Imports DotNetBrowser
Imports System.Web
Imports System.IO
Imports System.Net.Http
Imports System.Windows.Forms
Imports System.Data.Odbc
Imports System.Drawing.Printing
Imports System.Security
Imports System.Security.Permissions
Imports PeachOnlineServer
Partial Public Class RemoteFileManager
#Region "events"

    ''' <summary>
    ''' Only rows that are checked and whose size is at most maxFileSize are sent.
    ''' CountLocalItemsSelected supplies n, so if a checked file is skipped for size, the "x of n"
    ''' counter can finish below n.
    ''' </summary>
    Private Async Sub btnUpload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpload.Click
        If MessageBox.Show("Upload Selected Files?", "Confirm...", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            Dim response As HttpResponseMessage = Nothing
            Dim prefix As String = "http://"
            If InStr(LCase(_ServerIP), "http") = 1 Then prefix = ""
            Dim server_url As String = prefix + _ServerIP + "/peachonline/peachonlineserver.aspx"
            Dim item_count As Integer = 0
            Dim n As Integer = CountLocalItemsSelected()
            Try
                Dim i As Integer
                Dim fi As Object
                Dim reply As String
                Dim fa As Byte()
                Dim base64 As String
                prgFileManager.Maximum = n
                prgFileManager.Style = ProgressBarStyle.Blocks
                prgFileManager.Value = 0
                prgFileManager.Enabled = True
                i = 0
                For i = 0 To dgvLocalFiles.Rows.Count - 1
                    If NetObj.fnTrue(dgvLocalFiles.Rows(i).Cells("localFileSelected").Value) Then
                        ' Appending "" turns a Nothing cell into an empty string, which Val reads
                        ' as 0, so a row with no size passes the check.
                        If Val(dgvLocalFiles.Rows(i).Cells("LocalFileSize").Value & "") <= maxFileSize Then
                            item_count += 1
                            dgvLocalFiles.Rows(i).Selected = True
                            lblStatus.Text = "Uploading : " + Str(item_count) + " of " + Str(n) + "  :  " & dgvLocalFiles.Rows(i).Cells("localFileName").Value
                            prgFileManager.Value = item_count
                            ' Lets the label and progress bar repaint before the blocking file
                            ' read.
                            Application.DoEvents()
                            fi = lblLocalFolderPath.Text + "\" & dgvLocalFiles.Rows(i).Cells("localFileName").Value
                            fa = My.Computer.FileSystem.ReadAllBytes(fi)
                            base64 = Convert.ToBase64String(fa)
                            ' param is a class-level field shared with the download handler. The
                            ' whole string goes through GlobalSettings.fnKey and is posted as the
                            ' request body.
                            param = ("f=" & "uploadfile" & "&folder=" & remoteFolder & "&filename=") + dgvLocalFiles.Rows(i).Cells("localFileName").Value + "&base64Image=" + base64
                            Dim upload_uri As Uri = New Uri(server_url)
                            Dim client As System.Net.Http.HttpClient = New System.Net.Http.HttpClient
                            Using client
                                ' Each file uses a new HttpClient, disposed by Using.
                                ' EnsureSuccessStatusCode throws on a non-success status, and a
                                ' reply beginning with "!" is raised as an error. Either one ends
                                ' the loop at this file, and files already sent stay on the
                                ' server.
                                response = Await client.PostAsync(upload_uri, New System.Net.Http.StringContent(GlobalSettings.fnKey(param)))
                                Using response
                                    response.EnsureSuccessStatusCode()
                                    Using content As Net.Http.HttpContent = response.Content
                                        reply = Await content.ReadAsStringAsync()
                                        If reply IsNot Nothing Then
                                            If Mid(reply, 1, 1) = "!" Then Throw New Exception(reply)
                                        End If
                                    End Using
                                End Using
                            End Using
                        End If
                    End If
                Next
                ' Reached only when every file succeeded; after an error the remote listing is not
                ' refreshed.
                showRemoteFiles(remoteFolder, "*.*")
                MsgBox("Upload Completed...")
                lblStatus.Text = "Upload Completed..."
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Error Uploading...")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The progress bar is set up before the user confirms. countRemoteItemsSelected counts every
    ''' checked row, because downloads have no size filter.
    ''' </summary>
    Private Async Sub btnDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDownload.Click
        Try
            Dim n As Integer = countRemoteItemsSelected()
            prgFileManager.Maximum = n
            prgFileManager.Style = ProgressBarStyle.Blocks
            prgFileManager.Value = 0
            Dim item_count As Integer = 0
            If MessageBox.Show("Download Selected Files?", "Confirm...", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                Dim prefix As String = "http://"
                If InStr(LCase(_ServerIP), "http") = 1 Then prefix = ""
                Dim server_url As String = prefix + _ServerIP + "/peachonline/peachonlineserver.aspx"
                prgFileManager.Enabled = True
                Dim i As Integer = 0
                Dim reply As String
                For i = 0 To dgvRemoteFiles.Rows.Count - 1
                    If NetObj.fnTrue(dgvRemoteFiles.Rows(i).Cells("remoteFileSelected").Value) Then
                        item_count = item_count + 1
                        lblStatus.Text = "Downloading : " + Str(item_count) + " of " + Str(n) + "  :  " & dgvRemoteFiles.Rows(i).Cells("RemoteFileName").Value
                        prgFileManager.Value = item_count
                        Application.DoEvents()
                        param = ("f=" & "downloadfile" & "&folder=" & remoteFolder & "&filename=") + dgvRemoteFiles.Rows(i).Cells("remoteFileName").Value
                        Dim download_uri As Uri = New Uri(server_url)
                        Dim client As System.Net.Http.HttpClient = New System.Net.Http.HttpClient
                        Using client
                            Using response As HttpResponseMessage = Await client.PostAsync(download_uri, New System.Net.Http.StringContent(GlobalSettings.fnKey(param)))
                                response.EnsureSuccessStatusCode()
                                Using content As Net.Http.HttpContent = response.Content
                                    reply = Await content.ReadAsStringAsync()
                                    If reply IsNot Nothing Then
                                        ' A reply without the "!" prefix must be the file's full
                                        ' contents in base64. FromBase64String throws on any other
                                        ' text, and that is reported through the catch below.
                                        If Mid(reply, 1, 1) = "!" Then Throw New Exception(reply)
                                        Dim s_img As String = reply
                                        Dim Bytes() As Byte = Convert.FromBase64String(s_img)
                                        ' The name comes from the grid, so it passes through
                                        ' LocalTargetPath first. WriteAllBytes overwrites any
                                        ' existing file of that name.
                                        File.WriteAllBytes(LocalTargetPath(Convert.ToString(dgvRemoteFiles.Rows(i).Cells("remoteFileName").Value)), Bytes)
                                    End If
                                End Using
                            End Using
                        End Using
                    End If
                Next
                ' The local grid is reloaded only after every selected file has been written.
                showLocalFiles(lblLocalFolderPath.Text)
                lblStatus.Text = "Download Completed..."
                MsgBox("Download Completed...")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error Downloading...")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' GetFullPath resolves ".." segments, so the check sees the real destination. Take folder
    ''' C:\Data. "a.txt" gives C:\Data\a.txt, which is accepted. "..\a.txt" gives C:\a.txt, which
    ''' does not start with "C:\Data\", so it throws. An empty name gives C:\Data\, which is no
    ''' longer than the base, so it throws. The trailing "\" on baseDir keeps a sibling folder such
    ''' as C:\Data2 from matching.
    ''' </summary>
    Private Function LocalTargetPath(ByVal fileName As String) As String
        Dim baseDir As String = Path.GetFullPath(lblLocalFolderPath.Text + "\")
        Dim target As String = Path.GetFullPath(lblLocalFolderPath.Text + "\" & fileName)
        If Not target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) OrElse target.Length <= baseDir.Length Then
            Throw New Exception("Invalid file name: " & fileName)
        End If
        Return target
    End Function

End Class
