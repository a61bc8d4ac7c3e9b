' Helpers for a page class that copy, move, delete, upload and download files on the server, fetch
' and unpack zip archives, append lines to a log file, and convert loosely typed values. Paths
' that start with "./" are resolved against the application's base directory. Most file methods
' catch every exception, pass it to LogError, and return the message prefixed with "!", while
' success returns "Success" or the data itself, so callers test the first character.
' CopyRemoteFile hands its download to extractZipFile, and copyFileswithFallback retries through
' Delay, which in turn calls wait.
Imports System.ServiceModel.Activation
Imports System.IO
Imports System.Web
Imports System.Drawing
Imports System.Net
Imports System.Threading
Imports System.Globalization
Imports System.Data.SqlClient
Imports QuasaNo
Imports System.Web.Script.Serialization

Namespace PeachOnlineServer
Partial Public Class PeachOnlineServer
    Inherits System.Web.UI.Page

#Region "Additional Functions"
    ''' <summary>
    ''' A FromFile with commas is taken as a list of exact names; a single value is used as a
    ''' Directory.GetFiles search pattern, so wildcards such as "*.dll" work only in that form. With
    ''' MoveYN each source is deleted right after its own copy, so an error partway leaves earlier
    ''' files already moved.
    ''' </summary>
    Friend Function copyFiles(ByVal fromDBLocation As String, ByVal FromFile As String, ByVal ToDBLocation As String, ByVal OverwriteYN As Boolean, Optional ByVal MoveYN As Boolean = False) As String
        Dim msg As String = "Success"
        Try
            ' Forward slashes become backslashes only for "./" paths; other paths are used as
            ' given.
            If Left(fromDBLocation, 2) = "./" Then
                fromDBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(fromDBLocation, 3, Len(fromDBLocation) - 2)
                fromDBLocation = fromDBLocation.Replace("/", "\")
            End If
            If Left(ToDBLocation, 2) = "./" Then
                ToDBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(ToDBLocation, 3, Len(ToDBLocation) - 2)
                ToDBLocation = ToDBLocation.Replace("/", "\")
            End If
            ' An empty location makes Mid start at 0, which throws, so the caller gets a "!"
            ' message instead of a copy.
            If Mid(fromDBLocation, Len(fromDBLocation), 1) = "\" Then fromDBLocation = Mid(fromDBLocation, 1, Len(fromDBLocation) - 1)
            If Mid(ToDBLocation, Len(ToDBLocation), 1) = "\" Then ToDBLocation = Mid(ToDBLocation, 1, Len(ToDBLocation) - 1)
            If Not Directory.Exists(ToDBLocation) Then Directory.CreateDirectory(ToDBLocation)

            If Not Directory.Exists(ToDBLocation) Then Directory.CreateDirectory(ToDBLocation)
            Dim filesCount As Integer = FromFile.Split(",").Length
            If filesCount > 1 Then
                Dim dx As String() = FromFile.Split(",")
                Dim i As Integer = 0
                For i = 0 To filesCount - 1
                    Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(Path.Combine(fromDBLocation, dx(i)), Path.Combine(ToDBLocation, dx(i)), OverwriteYN)
                    If MoveYN = True Then File.Delete(Path.Combine(fromDBLocation, dx(i)))
                Next
            Else
                ' Only file names are taken from the search results and recombined with the source
                ' folder, so subfolders are neither searched nor recreated at the target.
                Dim fileList As String() = Directory.GetFiles(fromDBLocation, FromFile)
                Dim j As Integer = 0
                While j < fileList.Length
                    Dim fileFullName As String = fileList(j)
                    Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(Path.Combine(fromDBLocation, Path.GetFileName(fileFullName)), Path.Combine(ToDBLocation, Path.GetFileName(fileFullName)), OverwriteYN)
                    If MoveYN = True Then File.Delete(Path.Combine(fromDBLocation, Path.GetFileName(fileFullName)))
                    j += 1
                End While
            End If
            msg = "Success"
            Return msg
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    Friend Function copyFileswithFallback(ByVal copyFileDX As String) As String
        Dim msg As String = "Success"
        Dim totalFilesToBeCopied As Integer
        Try

            ' The regex below only turns underscores into "|" and never removes commas, so this
            ' count matches the length of commandLines.
            totalFilesToBeCopied = copyFileDX.Split(",").Length
            Dim j As Integer = 0
            If totalFilesToBeCopied > 0 Then
                ' Each entry is target_source_fallback: only a "_" that begins the next path (a drive, a slash, ./ or ../) or ends the entry parts them, so names may hold "_".
                Dim commandLines As String() = System.Text.RegularExpressions.Regex.Replace(copyFileDX, "_(?=[A-Za-z]:|\.{0,2}[\\/]|,|$)", "|").Split(",")
                Dim i As Integer = 0
                Try

                    ' j counts the entries copied so far; the rollback below restores only those,
                    ' leaving entries that were never reached untouched.
                    For i = 0 To totalFilesToBeCopied - 1

                        Dim tryCount As Integer = 0
                        While True
                            Try

                                ' Part 1 is the source and part 0 the destination, which is
                                ' overwritten. For "C:\a\x_y.dll_D:\n\x_y.dll_C:\b\x_y.dll" the
                                ' underscore in "x_y" survives, so source is "D:\n\x_y.dll" and
                                ' target "C:\a\x_y.dll".
                                FileIO.FileSystem.CopyFile(commandLines(i).Split("|")(1), commandLines(i).Split("|")(0), True)
                                j += 1
                                Exit While
                            Catch ex As Exception
                                ' A failing copy gets five attempts in all: tryCount 0 to 3 each
                                ' wait through Delay, and the failure at tryCount 4 is rethrown to
                                ' start the rollback.
                                If tryCount <= 3 Then
                                    Delay()
                                Else
                                    Throw New Exception(ex.Message)
                                End If

                            End Try
                            tryCount += 1
                        End While

                    Next i

                Catch ex2 As Exception
                    'We need to roll back to copy original files to cover the partial-copy of new files...

                    For i = 0 To j - 1
                        ' An entry ending in "_", such as "C:\a.dll_D:\b.dll_", has an empty
                        ' fallback, so its target is left as the new copy; a fallback file that no
                        ' longer exists is skipped the same way.
                        If Trim(commandLines(i).Split("|")(2)) > "" Then
                            If File.Exists(commandLines(i).Split("|")(2)) Then
                                FileIO.FileSystem.CopyFile(commandLines(i).Split("|")(2), commandLines(i).Split("|")(0), True)

                            End If

                        End If
                    Next
                    Return "!" + "Unable to copy all New files, so reverted to original files..."
                End Try

            End If

            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    Friend Function CopyRemoteFile(ByVal WebURI As String, ByVal folderName As String, ByVal extractToFolder As String) As String
        Try

            'First, download the file and save it into the given folder.
            folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            ' Unlike the other methods, "./" is replaced wherever it occurs and slashes are left
            ' as they are.
            extractToFolder = extractToFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory)

            Dim Client As WebClient = New WebClient()
            Dim fileName As String = Mid(WebURI, WebURI.LastIndexOf("/") + 2, 100)


            Client.DownloadFile(WebURI, folderName & "/" & fileName)
            Dim extractedResult As String
            ' Extraction runs only when a target folder is given; a "!" result from extractZipFile
            ' is passed back unchanged.
            If Trim(extractToFolder) > "" Then
                extractedResult = extractZipFile(folderName & "/" & fileName, extractToFolder, "")
                If Mid(extractedResult, 1, 1) = "!" Then Return extractedResult
            End If

            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    Friend Function extractZipFile(ByVal zipPath As String, ByVal extractPath As String, Optional ByVal password As String = "") As String
        Try
            zipPath = zipPath.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            extractPath = extractPath.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            If Not File.Exists(zipPath) Then Return "! Zip File not found..."
            ' The trailing separator stops a sibling folder from passing the prefix test: root
            ' "C:\out\" does not prefix "C:\outside\x.txt", though "C:\out" would.
            Dim extractRoot As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(extractPath), ".", extractPath))
            If Not extractRoot.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then extractRoot &= IO.Path.DirectorySeparatorChar
            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(zipPath)
                For Each entry As System.IO.Compression.ZipArchiveEntry In archive.Entries
                    ' FULL PATH TO NEW FILE
                    Dim newFilePath = IO.Path.GetFullPath(IO.Path.Combine(extractPath, entry.FullName))
                    ' An entry name such as "..\..\web.config" resolves outside the root and
                    ' aborts the whole extraction; files written before it stay on disk.
                    If Not newFilePath.StartsWith(extractRoot, StringComparison.OrdinalIgnoreCase) Then
                        Throw New IOException("Zip entry is outside of the target folder: " & entry.FullName)
                    End If
                    'GET THE NAME OF THE TARGET DIRECTORY
                    Dim newFileDirectory = IO.Path.GetDirectoryName(newFilePath)
                    'CREATE MISSING SUB-DIRECTORIES TO DISTINATION FOLDER
                    If Not Directory.Exists(newFileDirectory) Then Directory.CreateDirectory(newFileDirectory)
                    Dim name As String = IO.Path.GetFileName(newFilePath)
                    ' Directory entries end with a separator and have no file name, so for them
                    ' only the folder is created.
                    If Not String.IsNullOrEmpty(name) Then
                        IO.Compression.ZipFileExtensions.ExtractToFile(entry, newFilePath, True)
                    End If
                Next
            End Using
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The array holds the URI, download folder and extract folder in that order; the thread's
    ''' culture is set to en-AU before the work runs.
    ''' </summary>
    Public Function CopyRemoteFileObj(ByVal s() As Object) As String
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
        Return CopyRemoteFile(s(0), s(1), s(2))
    End Function

    Friend Function deleteFiles(ByVal DBLocation As String, ByVal fileName As String) As String
        Dim msg As String = "Success"
        'DELETE Files
        Try

            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If

            If Mid(DBLocation, Len(DBLocation), 1) = "\" Then DBLocation = Mid(DBLocation, 1, Len(DBLocation) - 1)
            'Deal with file array
            Dim filesCount As Integer = fileName.Split(",").Length
            ' Names that do not exist are skipped silently, so the returned count is the number of
            ' names given, not the number deleted.
            Dim fileArray() As String = fileName.Split(",")
            Dim j As Integer = 0
            For j = 0 To filesCount - 1
                If File.Exists(Path.Combine(DBLocation, fileArray(j))) Then File.Delete(Path.Combine(DBLocation, fileArray(j)))
            Next

            ' Str puts a leading space before a positive number, so three names give "Success: 3".
            Return "Success:" + Str(filesCount)
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    Friend Function uploadFile(ByVal foldername As String, ByVal fileName As String, ByVal base64Image As String) As String
        Try
            If Left(foldername, 2) = "./" Then
                foldername = AppDomain.CurrentDomain.BaseDirectory & Mid(foldername, 3, Len(foldername) - 2)
                foldername = foldername.Replace("/", "\")
            End If
            If Mid(foldername, Len(foldername), 1) = "\" Then foldername = Mid(foldername, 1, Len(foldername) - 1)
            Dim binaryData As Byte()
            ' Text that is not valid base64 throws here, so nothing is written and a "!" message
            ' is returned; an existing file of the same name is overwritten.
            binaryData = Convert.FromBase64String(base64Image)
            File.WriteAllBytes(foldername + "/" + fileName, binaryData)
            Return "Success:"
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    Friend Function downloadFile(ByVal foldername As String, ByVal fileName As String) As String
        Try
            If Left(foldername, 2) = "./" Then
                foldername = AppDomain.CurrentDomain.BaseDirectory & Mid(foldername, 3, Len(foldername) - 2)
                foldername = foldername.Replace("/", "\")
            End If
            If Mid(foldername, Len(foldername), 1) = "\" Then foldername = Mid(foldername, 1, Len(foldername) - 1)
            Dim binaryData As Byte()
            binaryData = File.ReadAllBytes(foldername + "/" + fileName)
            ' The base64 alphabet has no "!", so callers can tell an error message from file data
            ' by the first character.
            Dim base64ImageRepresentation As String = Convert.ToBase64String(binaryData, 0, binaryData.Length)

            Return base64ImageRepresentation
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Up to 20 attempts are made, 50 ms apart, to append one line; the result is True whether or
    ''' not a write succeeded.
    ''' </summary>
    Private Function updateVELVATIXPerfLog(ByVal logFile As String, ByVal dxData As String) As Boolean

            Dim counter As Integer = 0
            While True
                counter += 1

                If counter > 20 Then Exit While
                Try
                    ' FileShare.Read lets others read the log while it is open, but a second
                    ' writer fails to open it and falls into the retry.
                    Using logfs As New System.IO.FileStream(logFile, FileMode.Append, FileAccess.Write, FileShare.Read)
                        Dim sw As New StreamWriter(logfs)
                        ' Carriage returns and line feeds become spaces so each record stays on a
                        ' single line of the log.
                        sw.WriteLine(dxData.Replace(vbCr, " ").Replace(vbLf, " "))
                        sw.Flush()
                        sw.Close()
                        Exit While
                    End Using
                Catch ex As Exception
                    System.Threading.Thread.Sleep(50)
                    Continue While
                End Try
            End While

        Return True
    End Function

    Private Sub Delay()
        wait(1)
        Dim n As Integer = DateAndTime.Now.TimeOfDay.TotalSeconds
        While n = DateAndTime.Now.TimeOfDay.TotalSeconds
        End While
    End Sub

    Private Sub wait(ByVal seconds As Integer)
        ' The loop bounds are inclusive, so wait(1) sleeps 11 times 100 ms, about 1.1 seconds.
        For i As Integer = 0 To seconds * 10
            Thread.Sleep(100)
        Next
    End Sub

    Private Sub PeachOnlineServer_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender

    End Sub

#End Region
#Region "Other functionality"

    Friend Function setProtocol(ByVal ServerIP As String) As String
        Dim protocolHeader As String = "http://"
        If InStr(LCase(ServerIP), "http") = 1 Then
            protocolHeader = ""
        End If
        Return protocolHeader + ServerIP
    End Function

    Public Function fnQ(ByVal v As String) As String
        Return """" & Trim(v) & """"
    End Function

    Public Function xVal(ByVal s As Object) As Double
        ' Appending "" turns Nothing into an empty string, which Val reads as 0; Val reads only
        ' the leading number, so "12abc" gives 12.
        s = Val(s & "")
        Return s
    End Function

    Public Function xTrim(ByVal s As Object) As String
        s = Trim(s.ToString() & "")
        Return s
    End Function

    Public Function xTrue(ByVal s As Object) As Boolean
        s = Trim(s & "")
        ' -1 matches the numeric value of a Visual Basic True; "1" is not accepted, and text
        ' matches ignore case, so "YES" and "Y" count as true.
        If xVal(s) = -1 Or LCase(s) = "true" Or LCase(s) = "yes" Or LCase(s) = "y" Then Return True

        Return False
    End Function

#End Region
End Class
End Namespace
