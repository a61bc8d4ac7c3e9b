' Groups helpers for HTTP form posts, GZip compression, per-block MD5 hashing of files, an
' in-place byte-reversal transform on database files, and text-file writing. Each file method
' first replaces every "./" in the folder with the application base directory. It then uses
' isFileInFolder to reject names that resolve outside that folder; getHashArray does this only
' after the file is found to exist. Failures are reported in-band rather than thrown: the HTTP,
' database and update methods log through PBS.LogError and return the exception message prefixed
' with "!", so callers must test for that leading character. getHashArray builds its result from
' GetMd5Hash, and getRemoteFunction passes its parameter through fnPOLKey before posting.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography

Partial Public Class JalneRio

    ''' <summary>
    ''' Sends wParam as an ASCII form-urlencoded POST body to wUploadUrlUrl and returns the raw
    ''' response bytes; on any exception it returns the ASCII bytes of "!" plus the message, so the
    ''' first byte must be checked before treating the result as a payload.
    ''' </summary>
    Function getWData(ByVal wParam As String, ByVal wUploadUrlUrl As String) As Byte()
        Try
            Using uploadRequest As New WebClient()
                ' Setting Proxy to Nothing makes WebClient connect directly instead of using the
                ' system proxy settings.
                uploadRequest.Proxy = Nothing
                uploadRequest.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' ASCII encoding turns every non-ASCII character into "?", so wParam must already
                ' be form-encoded text.
                Dim loginString As Byte() = Text.Encoding.ASCII.GetBytes(wParam)
                Dim responseArray As Byte() = uploadRequest.UploadData(New Uri(wUploadUrlUrl), "POST", loginString)
                Return responseArray
            End Using
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return Text.Encoding.ASCII.GetBytes("!" & ex.Message)
        End Try
    End Function

    Friend Function CompressByteArrayData(data As Byte()) As Byte()
        Dim ms As New MemoryStream()
        ' leaveOpen True keeps ms open after zip.Close(); closing the GZipStream before ToArray is
        ' what writes the final compressed block and footer, and without it the output would be
        ' incomplete.
        Dim zip As New GZipStream(ms, CompressionMode.Compress, True)
        zip.Write(data, 0, data.Length)
        zip.Close()
        Return ms.ToArray()
    End Function
    ''' <summary>
    ''' Reverses CompressByteArrayData: copies the input into a memory stream, rewinds it, and pulls
    ''' decompressed bytes in 64-byte chunks until Read returns 0.
    ''' </summary>
    Friend Function DecompressByteArrayData(data As Byte()) As Byte()
        Dim Zzms As New MemoryStream()
        Zzms.Write(data, 0, data.Length)
        ' Rewinding is required because Write leaves the position at the end, where the
        ' decompressor would find no data.
        Zzms.Position = 0
        Dim Zzzip As New GZipStream(Zzms, CompressionMode.Decompress, True)
        Dim RET As New MemoryStream()
        ' VB array bounds are inclusive, so Byte(63) allocates 64 bytes.
        Dim buffer As Byte() = New Byte(63) {}
        Dim read As Integer = -1
        read = Zzzip.Read(buffer, 0, buffer.Length)

        Do While read > 0
            RET.Write(buffer, 0, read)
            read = Zzzip.Read(buffer, 0, buffer.Length)
        Loop
        Zzzip.Close()
        Return RET.ToArray()
    End Function

    ''' <summary>
    ''' Returns lowercase hex MD5 hashes of consecutive bufferLen-sized blocks joined by commas in
    ''' file order. For example, a 10-byte file with bufferLen 4 gives three hashes, for blocks of
    ''' 4, 4 and 2 bytes. The result is "" when the file is missing, is outside the folder, or is
    ''' empty. The parameters are untyped, so they are late-bound Objects.
    ''' </summary>
    Friend Function getHashArray(foldername, filename, bufferLen) As String
        foldername = foldername.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        Dim lRead As Double = 0
        Dim retBytes() As Byte
        Dim retString As String = ""
        Dim fileStart As Double = 0
        ' AndAlso short-circuits, so the containment check runs only for a file that exists.
        If File.Exists(foldername & "/" & filename) AndAlso isFileInFolder(foldername, filename) Then
            Dim myreadstream As New FileStream(foldername & "/" & filename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            Try
                Do
                    Try
                        ReDim retBytes(0 To bufferLen - 1)
                        myreadstream.Seek(fileStart, System.IO.SeekOrigin.Begin)
                        lRead = myreadstream.Read(retBytes, 0, bufferLen)
                        If lRead > 0 Then
                            ' Shrinks the buffer to the bytes actually read so the final short
                            ' block is hashed without trailing zero bytes.
                            ReDim Preserve retBytes(0 To lRead - 1)
                        Else
                            Exit Do
                        End If
                        If retString = "" Then
                            retString = GetMd5Hash(retBytes)
                        Else
                            retString = retString & "," & GetMd5Hash(retBytes)
                        End If
                        fileStart = fileStart + lRead
                    Catch ex As Exception
                        ' A read error discards the hashes gathered so far and returns "!" plus
                        ' the message; this path is not logged.
                        retString = "!" & ex.Message
                        Exit Do
                    End Try
                Loop
                myreadstream.Close()
                myreadstream.Dispose()
            Finally
                ' FileStream.Dispose may be called more than once, so on the normal path this
                ' follows the explicit Close with no further effect.
                If Not myreadstream Is Nothing Then
                    DirectCast(myreadstream, IDisposable).Dispose()
                End If
            End Try
        End If
        Return retString
    End Function
    ''' <summary>
    ''' Hashes the whole array and returns 32 lowercase hex characters; "x2" pads each byte to two
    ''' digits, so byte 10 becomes "0a".
    ''' </summary>
    Friend Function GetMd5Hash(retBytes As Byte()) As String
        Using md5Hasher As MD5 = MD5.Create()
            Dim x As Integer = 0
            Dim data As Byte() = md5Hasher.ComputeHash(retBytes)
            Dim sBuilder As New System.Text.StringBuilder()
            ' Loop through each byte of the hashed data 
            ' and format each one as a hexadecimal string.
            For x = 0 To data.Length - 1
                sBuilder.Append(data(x).ToString("x2"))
            Next x

            ' Return the hexadecimal string.
            Return sBuilder.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Resolves both paths with GetFullPath, which collapses "..", and then accepts only a file
    ''' path that starts with the folder path, case-insensitively, and is longer than it. For
    ''' example, folder "C:/data" with "../x.txt" resolves to "C:\x.txt" and is rejected. The
    ''' trailing "/" on the folder stops "C:/data2/x" from matching "C:/data".
    ''' </summary>
    Private Function isFileInFolder(folderName As String, fileName As String) As Boolean
        Dim folderPath As String = Path.GetFullPath(folderName & "/")
        Dim filePath As String = Path.GetFullPath(folderName & "/" & fileName)
        Return filePath.Length > folderPath.Length AndAlso filePath.StartsWith(folderPath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reverses the order of at most the first 4 MiB of a .mdb file in place and renames it to
    ''' .edb; bytes past 4 MiB stay unchanged. A smaller file is reversed whole. Reversal is its own
    ''' inverse, so decryptDatabase repeats the same steps to restore the file.
    ''' </summary>
    Friend Function encryptDatabase(foldername, filename) As String
        foldername = foldername.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        Dim lRead As Double = 0
        Dim retBytes() As Byte
        Dim retString As String = ""
        Dim bufferLen As Double = 4 * 1024 * 1024
        Dim fileStart As Double = 0
        Try
            ' The checks run as containment, existence, extension, then absent target, and each
            ' failure becomes a logged "!" message.
            If Not isFileInFolder(foldername, filename) Then
                Throw New Exception(filename & " must be inside " & foldername & "...")
            End If
            If Not File.Exists(foldername & "/" & filename) Then
                Throw New Exception(foldername & "\" & filename & " Not found...")
            End If
            ' The whole name is lowercased before the replace, so "Sales.MDB" becomes "sales.edb".
            ' The InStr check below accepts ".mdb" anywhere in the name, not only at the end.
            Dim toFilename As String = LCase(filename).replace(".mdb", ".edb")
            If InStr(LCase(filename), ".mdb") = 0 Then
                Throw New Exception("filename To encrypt must have an .mdb extension...")
            End If
            ' Checking the target first matters because File.Move throws when the target exists,
            ' and that would leave the bytes reversed under the old name.
            If File.Exists(foldername & "/" & toFilename) Then
                Throw New Exception(foldername & "\" & toFilename & " already exists In this folder...")
            End If
            Dim myreadstream As New FileStream(foldername & "/" & filename, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
            Try
                ReDim retBytes(0 To bufferLen - 1)
                myreadstream.Seek(fileStart, System.IO.SeekOrigin.Begin)
                ' A single Read call, which may return fewer than bufferLen bytes; only lRead
                ' bytes are reversed and written back at offset 0.
                lRead = myreadstream.Read(retBytes, 0, bufferLen)
                Array.Reverse(retBytes, 0, lRead)
                myreadstream.Seek(0, System.IO.SeekOrigin.Begin)
                myreadstream.Write(retBytes, 0, lRead)
                myreadstream.Flush()
                myreadstream.Close()
                myreadstream.Dispose()
                ' The stream is already closed here, so the rename does not collide with the open
                ' handle.
                File.Move(foldername & "/" & filename, foldername & "/" & toFilename)
            Finally
                If Not myreadstream Is Nothing Then
                    DirectCast(myreadstream, IDisposable).Dispose()
                End If
            End Try
            retString = "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            retString = "!" & ex.Message
        End Try

        Return retString
    End Function
    ''' <summary>
    ''' Mirrors encryptDatabase: the same in-place reversal of the first 4 MiB, renaming .edb back
    ''' to .mdb under the same ordered checks.
    ''' </summary>
    Friend Function decryptDatabase(foldername, filename) As String
        foldername = foldername.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        Dim lRead As Double = 0
        Dim retBytes() As Byte
        Dim retString As String = ""
        Dim bufferLen As Double = 4 * 1024 * 1024
        Dim fileStart As Double = 0
        Try
            If Not isFileInFolder(foldername, filename) Then
                Throw New Exception(filename & " must be inside " & foldername & "...")
            End If
            If Not File.Exists(foldername & "/" & filename) Then
                Throw New Exception(foldername & "\" & filename & " Not found...")
            End If
            Dim toFilename As String = LCase(filename).replace(".edb", ".mdb")
            If InStr(LCase(filename), ".edb") = 0 Then
                Throw New Exception("filename To decrypt must have an .edb extension")
            End If
            If File.Exists(foldername & "/" & toFilename) Then
                Throw New Exception(foldername & "\" & toFilename & " already exists In this folder...")
            End If
            Dim myreadstream As New FileStream(foldername & "/" & filename, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
            Try
                ReDim retBytes(0 To bufferLen - 1)
                myreadstream.Seek(fileStart, System.IO.SeekOrigin.Begin)
                lRead = myreadstream.Read(retBytes, 0, bufferLen)
                Array.Reverse(retBytes, 0, lRead)
                myreadstream.Seek(0, System.IO.SeekOrigin.Begin)
                myreadstream.Write(retBytes, 0, lRead)
                myreadstream.Flush()
                myreadstream.Close()
                myreadstream.Dispose()
                File.Move(foldername & "/" & filename, foldername & "/" & toFilename)
            Finally
                If Not myreadstream Is Nothing Then
                    DirectCast(myreadstream, IDisposable).Dispose()
                End If
            End Try
            retString = "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            retString = "!" & ex.Message
        End Try

        Return retString
    End Function

    ''' <summary>
    ''' Writes fileData after mapping "^" to "&amp;" and "`" to "&lt;". In append mode the text is
    ''' split on carriage returns and each piece is written as its own line, so "a^b" CR "c" appends
    ''' the lines "a&amp;b" and "c". Otherwise the file is deleted and rewritten with the text
    ''' as-is, without a trailing newline.
    ''' </summary>
    Friend Function updateFileData(folderName As String, fileName As String, fileData As String, Optional appendDataYN As Boolean = False) As String
        Dim retStr As String
        Try
            folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            If Not isFileInFolder(folderName, fileName) Then
                Throw New Exception(fileName & " must be inside " & folderName & "...")
            End If
            ' Creating the folder lets callers target a directory that does not exist yet.
            If Not Directory.Exists(folderName) Then
                Directory.CreateDirectory(folderName)
            End If
            If File.Exists(folderName & "/" & fileName) And appendDataYN = False Then
                File.Delete(folderName & "/" & fileName)
            End If
            fileData = fileData.Replace("^", "&").Replace("`", "<")
            Dim i As Integer = 0

            If appendDataYN = True Then
                Dim myList As New List(Of String)
                myList.AddRange(fileData.Split(CChar(vbCr)))
                Using fs As New FileStream(folderName & "/" & fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Dim myStreamWriter As New StreamWriter(fs)
                    For i = 0 To myList.Count - 1
                        myStreamWriter.WriteLine(myList(i))
                    Next
                    myStreamWriter.Flush()
                    myStreamWriter.Close()
                End Using
            Else
                ' CreateNew throws if the file exists; the delete above normally guarantees it is
                ' absent.
                Using fs As New FileStream(folderName & "/" & fileName, FileMode.CreateNew, FileAccess.Write, FileShare.ReadWrite)
                    Dim myStreamWriter As New StreamWriter(fs)
                    myStreamWriter.Write(fileData)
                    myStreamWriter.Flush()
                    myStreamWriter.Close()
                End Using
            End If
            retStr = "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            retStr = "!" & ex.Message
        End Try
        Return retStr
    End Function
    ''' <summary>
    ''' Like updateFileData, but writes fileHeaderRow first whenever the file did not exist before
    ''' this call. Without append, the file has just been deleted, so the header is always written.
    ''' </summary>
    Friend Function updateFileDataDelimited(folderName As String, fileName As String, fileHeaderRow As String, fileDetailsRow As String, Optional appendDataYN As Boolean = False) As String
        Dim retStr As String
        Try
            Dim createHeaderYN As Boolean = False
            folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            If Not isFileInFolder(folderName, fileName) Then
                Throw New Exception(fileName & " must be inside " & folderName & "...")
            End If
            If Not Directory.Exists(folderName) Then
                Directory.CreateDirectory(folderName)
            End If
            If File.Exists(folderName & "/" & fileName) And appendDataYN = False Then
                File.Delete(folderName & "/" & fileName)
            End If
            ' This is checked after the optional delete, so the header is written only into a file
            ' that is starting empty.
            If Not File.Exists(folderName & "/" & fileName) Then
                createHeaderYN = True
            End If
            fileHeaderRow = fileHeaderRow.Replace("^", "&").Replace("`", "<")
            fileDetailsRow = fileDetailsRow.Replace("^", "&").Replace("`", "<")
            Dim i As Integer = 0

            If appendDataYN = True Then
                Dim myList As New List(Of String)
                ' Each carriage-return-separated piece of fileDetailsRow becomes one appended line
                ' after the optional header.
                myList.AddRange(fileDetailsRow.Split(CChar(vbCr)))
                Using fs As New FileStream(folderName & "/" & fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Dim myStreamWriter As New StreamWriter(fs)
                    If createHeaderYN = True Then
                        myStreamWriter.WriteLine(fileHeaderRow)
                    End If
                    For i = 0 To myList.Count - 1
                        myStreamWriter.WriteLine(myList(i))
                    Next
                    myStreamWriter.Flush()
                    myStreamWriter.Close()
                End Using
            Else
                Using fs As New FileStream(folderName & "\" & fileName, FileMode.CreateNew, FileAccess.Write, FileShare.ReadWrite)
                    Dim myStreamWriter As New StreamWriter(fs)
                    If createHeaderYN = True Then
                        myStreamWriter.WriteLine(fileHeaderRow)
                    End If
                    myStreamWriter.Write(fileDetailsRow)
                    myStreamWriter.Flush()
                    myStreamWriter.Close()
                End Using
            End If
            retStr = "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            retStr = "!" & ex.Message
        End Try
        Return retStr
    End Function
    ''' <summary>
    ''' Builds the endpoint from setProtocol(serverIP) plus a fixed path and posts fnPOLKey(param)
    ''' as ASCII form data. It returns the response decoded as ASCII, or "!" plus the message on
    ''' failure.
    ''' </summary>
    Private Function getRemoteFunction(serverIP As String, param As String) As String
        Dim uploadUrl As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
        Dim remoteFunctionString As String = ""
        Dim retStr As String
        ' This call sits outside the Try, so any exception from fnPOLKey reaches the caller
        ' instead of becoming a "!" string.
        param = fnPOLKey(param)
        Try
            Using uploadRequest As New WebClient()
                uploadRequest.Proxy = Nothing
                uploadRequest.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim loginString As Byte() = Text.Encoding.ASCII.GetBytes(param)
                Dim responseArray As Byte() = uploadRequest.UploadData(New Uri(uploadUrl), "POST", loginString)
                remoteFunctionString = Text.Encoding.ASCII.GetString(responseArray)
                retStr = remoteFunctionString
            End Using
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            retStr = "!" & ex.Message
        End Try
        Return retStr
    End Function

End Class
