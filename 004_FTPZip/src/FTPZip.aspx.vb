' Downloads an update archive from the URL in the application settings into the site's base
' directory on each postback, then unpacks it into that same directory. Page_Load sets the order:
' downloadFile runs first and fills the shared filename field, and ExtractZipFile runs only if no
' error was recorded. Both methods report failure by storing a message that starts with "!" in
' hasError instead of throwing, and Page_Load turns that prefix into the status and error labels.
' ExtractZipFile uses IsInsideFolder to drop any entry whose resolved path would leave the output
' folder.
Imports System.IO
Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Public Class FTPZip
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set by downloadFile from the last URL segment, then read by Page_Load to find the downloaded
    ''' archive.
    ''' </summary>
    Dim filename As String = String.Empty
    ''' <summary>
    ''' Empty means success so far. Every message either method stores begins with "!".
    ''' </summary>
    Dim hasError As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If IsPostBack Then
            btnStartUpdate.Enabled = False
            lblStatus.Text = "Status: "
            lblError.Text = ""

            downloadFile()
            ' Skips extraction once the download has recorded an error, so a missing or partial
            ' archive is not unpacked.
            If Trim(hasError & "") = "" Then
                ExtractZipFile(AppDomain.CurrentDomain.BaseDirectory & filename, AppDomain.CurrentDomain.BaseDirectory, "")
            End If

            ' Tests the "!" prefix that all stored messages share; anything else counts as
            ' completed.
            If Mid(hasError, 1, 1) = "!" Then
                lblStatus.Text = "Status: !Error"
                lblError.Text = "!Error: " & hasError
            Else
                lblStatus.Text = "Status: Completed"
            End If
            btnStartUpdate.Enabled = True
        End If
    End Sub

    Sub downloadFile()
        Dim remoteDownload As String = String.Empty
        Try
            Dim wc As WebClient = New WebClient
            remoteDownload = My.Settings.UpdateFileUrl
            ' Takes the text after the last "/", so "files/update.zip" gives "update.zip". With no
            ' "/", LastIndexOf returns -1 and the whole setting is used.
            filename = remoteDownload.Substring(remoteDownload.LastIndexOf("/") + 1)
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & filename) Then
                File.Delete(AppDomain.CurrentDomain.BaseDirectory & filename)
            End If
            wc.DownloadFile(remoteDownload, AppDomain.CurrentDomain.BaseDirectory & filename)
        Catch ex As HttpListenerException
            hasError = "!Error accessing " & remoteDownload & " - " & ex.Message
        Catch ex As Exception
            hasError = "!Error accessing " & remoteDownload & " - " & ex.Message
        End Try
    End Sub

    Public Sub ExtractZipFile(ByVal archiveFilenameIn As String,
                            ByVal outFolder As String,
                            ByVal password As String)
        Dim zf As ZipFile = Nothing
        Try
            If Not File.Exists(archiveFilenameIn) Then
                hasError = "!File not Found: " & archiveFilenameIn
            Else
                Dim fs As FileStream = File.OpenRead(archiveFilenameIn)
                zf = New ZipFile(fs)

                If Not String.IsNullOrEmpty(password) Then
                    zf.Password = password
                End If
                For Each zipEntry As ZipEntry In zf
                    If Not zipEntry.IsFile Then
                        ' Ignore directories
                        Continue For
                    End If
                    Dim entryFileName As String = zipEntry.Name
                    ' VB array bounds are inclusive, so 4095 gives a 4096-byte buffer for this
                    ' entry's copy.
                    Dim buffer As Byte() = New Byte(4095) {}
                    ' 4K is optimum
                    Dim zipStream As Stream = zf.GetInputStream(zipEntry)

                    ' Entry names can contain "..", so the combined path is checked only after it
                    ' is fully resolved.
                    Dim fullZipToPath As String = Path.Combine(outFolder, entryFileName)
                    If Not IsInsideFolder(outFolder, fullZipToPath) Then
                        ' Skip entries that would land outside the target folder
                        zipStream.Close()
                        Continue For
                    End If
                    Dim directoryName As String = Path.GetDirectoryName(fullZipToPath)
                    ' Creates any subfolders named in the entry path so that File.Create below
                    ' finds its directory.
                    If directoryName.Length > 0 Then
                        Directory.CreateDirectory(directoryName)
                    End If

                    ' Unzip file in buffered chunks. This is just as fast as unpacking
                    ' to a buffer the full size
                    ' of the file, but does not waste memory.
                    ' The "using" will close the stream even if an exception occurs.
                    Using streamWriter As FileStream = File.Create(fullZipToPath)
                        StreamUtils.Copy(zipStream, streamWriter, buffer)
                    End Using
                Next
            End If
        Catch ex As Exception
            ' Any failure stops the remaining entries, and files already written stay on disk.
            hasError = "!Extracting - " & ex.Message
        Finally
            If zf IsNot Nothing Then
                zf.IsStreamOwner = True
                ' Makes close also shut the underlying stream
                zf.Close() ' Ensure we release resources
            End If
        End Try
    End Sub

    Private Shared Function IsInsideFolder(ByVal folder As String, ByVal candidate As String) As Boolean
        ' An empty folder falls back to the current directory, and GetFullPath resolves ".."
        ' segments.
        Dim root As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
        ' The trailing separator stops a sibling such as "C:\site2\a" from matching the root
        ' "C:\site".
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            root &= Path.DirectorySeparatorChar
        End If
        Return Path.GetFullPath(candidate).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
