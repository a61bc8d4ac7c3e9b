' Provides server-side entry points that take a positional Object array, unpack it, and forward it
' either to a PeachDataServerSQL.WelriNia or to a QuasaNo.JalneRio object, chosen by
' isSQLConnection and then accessVersion. Alongside the dispatchers are file helpers: gzip
' compression of byte arrays, per-chunk MD5 listings of a file, and text listings and counts of
' files in a folder. getSTAFunctionOBJ parses a query-style string and runs callPeachDataServer on
' a single-threaded apartment thread, then hands back the shared threadResult value. Error results
' are usually returned as strings that begin with "!", not thrown.
Imports System
Imports System.Web
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections.Generic
Imports System.IO.Compression
Imports System.Xml.XPath

Namespace PeachOnlineServer
    Partial Public Class PeachOnlineServer
        Inherits System.Web.UI.Page


        '** Multi Table add
        Public Function insertMultiTableDataObj(ByVal s() As Object) As String
            ' Sets en-AU as the request thread's culture before the call, so any culture-sensitive
            ' number or date parsing and formatting in the called code follows that culture.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

            ' This dispatcher has no SQL branch. Both accessVersion outcomes create a
            ' QuasaNo.JalneRio and pass the same arguments.
            If accessVersion() = 12 Then
                Dim xyz As New QuasaNo.JalneRio
                Return xyz.insertMultiTableData(s(0), s(1), s(2), s(3))
            Else
                Dim xyz As New QuasaNo.JalneRio
                Return xyz.insertMultiTableData(s(0), s(1), s(2), s(3))
            End If
        End Function

        '**UID table add
        Public Function insertUIDTableDataObj(ByVal s() As Object) As String
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

            If accessVersion() = 12 Then
                Dim xyz As New QuasaNo.JalneRio
                Return xyz.insertUIDTableData(s(0), s(1), s(2), s(3), s(4), s(5), s(6), s(7))
            Else
                Dim xyz As New QuasaNo.JalneRio
                Return xyz.insertUIDTableData(s(0), s(1), s(2), s(3), s(4), s(5), s(6), s(7))
            End If
        End Function

#Region "Compression"
        ''' <summary>
        ''' Compresses data with gzip. leaveOpen is True, so closing zipStream flushes the final
        ''' compressed block and gzip footer while compressedStream stays usable for ToArray.
        ''' </summary>
        Friend Function CompressByteArrayData(ByVal data As Byte()) As Byte()
            Dim compressedStream As New MemoryStream()
            Dim zipStream As New GZipStream(compressedStream, CompressionMode.Compress, True)
            zipStream.Write(data, 0, data.Length)
            ' The Close must come before ToArray. Without it, the trailing block and footer may
            ' not be written, and the output would be truncated.
            zipStream.Close()
            Return compressedStream.ToArray
        End Function
        ''' <summary>
        ''' Reverses CompressByteArrayData. The input is copied into a MemoryStream and rewound to
        ''' position 0 so the gzip reader starts at the header.
        ''' </summary>
        Friend Function DecompressByteArrayData(ByVal data As Byte()) As Byte()
            Dim inStream As New MemoryStream()
            inStream.Write(data, 0, data.Length)
            inStream.Position = 0

            Dim zipStream = New GZipStream(inStream, CompressionMode.Decompress, True)
            Dim outStream As New MemoryStream()
            ' Decompresses in 64-byte pieces. Read returning 0 marks the end of the stream, so an
            ' input of 640 uncompressed bytes takes ten copies into outStream.
            Dim zipBuffer As Byte() = New Byte(64 - 1) {}
            Dim bytesRead As Integer = -1
            bytesRead = zipStream.Read(zipBuffer, 0, zipBuffer.Length)

            Do While bytesRead > 0
                outStream.Write(zipBuffer, 0, bytesRead)
                bytesRead = zipStream.Read(zipBuffer, 0, zipBuffer.Length)
            Loop
            zipStream.Close()
            Return outStream.ToArray
        End Function
#End Region

#Region "24 Version"
        ''' <summary>
        ''' Parameters are untyped (Object), so the string calls and arithmetic below are
        ''' late-bound. Returns comma-separated lowercase MD5 hex digests, one per bufferLen-sized
        ''' chunk of the file. For example, a 250-byte file with bufferLen 100 gives three hashes,
        ''' covering 100, 100 and 50 bytes.
        ''' </summary>
        Friend Function getHashArray(ByVal foldername, ByVal filename, ByVal bufferLen) As String
            ' A leading "./" style folder is resolved against the application's base directory.
            foldername = foldername.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            Dim vb6StyleString As String
            Dim recordNo As Double
            recordNo = 0
            vb6StyleString = ""
            Dim lLoc As Double
            lLoc = 0

            Dim textFile As Byte()
            ' Returns "" without reading if the combined path is outside foldername or the file is
            ' absent.
            If IsInsideFolder(foldername, foldername & "/" & filename) AndAlso File.Exists(foldername & "/" & filename) = True Then
                Using fss As New System.IO.FileStream(foldername & "/" & filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Do While True
                        Try
                            ' The buffer is reallocated at full size on each pass because the
                            ' previous pass may have shrunk it with ReDim Preserve.
                            ReDim textFile(bufferLen - 1)
                            fss.Seek(lLoc, SeekOrigin.Begin)
                            ' Seeks to lLoc explicitly, so each chunk starts exactly where the
                            ' last one ended, even though Read would also advance the position.
                            recordNo = fss.Read(textFile, 0, bufferLen)
                            If (recordNo > 0) Then
                                ' Trims the buffer to the bytes actually read, so a short final
                                ' chunk is hashed without trailing zeros. An empty file exits on
                                ' the first read and returns "".
                                ReDim Preserve textFile(recordNo - 1)
                            Else
                                Exit Do
                            End If
                            If vb6StyleString = "" Then
                                vb6StyleString = GetMd5Hash(textFile)
                            Else
                                vb6StyleString = vb6StyleString & "," & GetMd5Hash(textFile)
                            End If
                            lLoc = lLoc + recordNo
                        Catch ex As Exception
                            ' On any error, hashes already collected are discarded and the result
                            ' becomes "!" followed by the exception message.
                            vb6StyleString = "!" & ex.Message
                            Exit Do
                        End Try
                    Loop
                    fss.Close()
                    fss.Dispose()
                End Using
            End If
            Return vb6StyleString
        End Function
        ''' <summary>
        ''' Both paths are normalised with GetFullPath, so "..", mixed separators and relative
        ''' segments are resolved before comparing. The root gets a trailing separator so that a
        ''' folder such as C:\data does not match C:\data2\file. The comparison ignores case, and
        ''' any exception from an invalid path yields False.
        ''' </summary>
        Private Function IsInsideFolder(ByVal folder As String, ByVal filePath As String) As Boolean
            Try
                Dim root As String = IO.Path.GetFullPath(folder & "/")
                If Not root.EndsWith(IO.Path.DirectorySeparatorChar) Then
                    root = root & IO.Path.DirectorySeparatorChar
                End If
                Return IO.Path.GetFullPath(filePath).StartsWith(root, StringComparison.OrdinalIgnoreCase)
            Catch
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Produces 32 lowercase hex characters from the 16-byte MD5 digest. getHashArray uses it
        ''' for each chunk.
        ''' </summary>
        Friend Function GetMd5Hash(ByVal retBytes As Byte()) As String
            Using MD5CryptoServiceProvider As MD5 = MD5.Create
                Dim hash As Byte() = MD5CryptoServiceProvider.ComputeHash(retBytes)
                Dim sBuilder As New StringBuilder()
                ' Loop through each byte of the hashed data 
                ' and format each one as a hexadecimal string.
                Dim i As Integer
                For i = 0 To hash.Length - 1
                    sBuilder.Append(hash(i).ToString("x2"))
                Next
                ' Return the hexadecimal string.
                Return sBuilder.ToString()
            End Using
        End Function
        ''' <summary>
        ''' Builds a text table: a header row, then one row per matching file, with fields separated
        ''' by "~_" and rows by "~|". For "abc,def.txt" the patterns are "abc.*" and "def.txt". A
        ''' file that matches two patterns appears twice, and the count includes both entries.
        ''' </summary>
        Friend Function GetFileListDX(ByVal folderLocation As String, ByVal itemName As String, Optional ByVal showProperties As Boolean = True, Optional ByVal diskdata As Boolean = False) As String
            Dim FileList As String = ""
            Try

                ' A folderLocation with no directory separator is treated as a folder name under
                ' the application's base directory.
                If InStr(folderLocation, IO.Path.DirectorySeparatorChar) = 0 Then
                    folderLocation = AppDomain.CurrentDomain.BaseDirectory & IO.Path.DirectorySeparatorChar & folderLocation
                End If
                Dim returnString As String = ""

                Dim FileArray() As IO.FileInfo
                Dim DI As New IO.DirectoryInfo(folderLocation)

                Dim fileInfo As IO.FileInfo
                Dim FileObj As New List(Of IO.FileInfo)

                ' Slashes are stripped from each comma-separated name, so a name cannot add path
                ' segments to the search pattern. A name without a dot matches any extension.
                For Each returnString In itemName.Replace("/", "").Replace("\", "").Split(",")
                    If InStr(returnString, ".") = 0 Then
                        FileArray = DI.GetFiles(returnString & ".*")
                    Else
                        FileArray = DI.GetFiles(returnString)
                    End If
                    FileObj.AddRange(FileArray)

                Next
                If showProperties Then
                    ' Str puts a leading space before positive numbers, and Trim removes it. The
                    ' header row starts with the total count, then the column names.
                    FileList = Trim(Str(FileObj.Count)) & "~_FileName~_FileSize~_LastModified~_LastDate"
                Else
                    FileList = Trim(Str(FileObj.Count)) & "~_FileName"
                End If

                Dim itemcount As Integer
                itemcount = 0
                For Each fileInfo In FileObj
                    returnString = fileInfo.Name
                    ' FileList already holds the header here, so the row separator is added before
                    ' every file row.
                    If FileList > "" Then
                        FileList = FileList & "~|"
                    End If
                    returnString = returnString.Replace(vbNullChar, " ")
                    itemcount += 1
                    If showProperties Then
                        ' Each row is the 1-based index, name, byte length, a sortable
                        ' yyyyMMddHHmmss timestamp and a dd/MMM/yyyy display date, all from
                        ' LastWriteTime.
                        FileList = FileList & Trim(Str(itemcount)) & "~_" & returnString & "~_" & fileInfo.Length & "~_" & Format(fileInfo.LastWriteTime, "yyyyMMddHHmmss") & "~_" & Format(fileInfo.LastWriteTime, "dd/MMM/yyyy")
                    Else
                        FileList = FileList & Trim(Str(itemcount)) & "~_" & returnString
                    End If

                Next
                If diskdata Then
                    Dim rootPath As String
                    Dim d As IO.DriveInfo
                    Dim freeDiskSpace As String
                    Dim diskSpace As Double
                    ' Disk figures come from the drive of the process's current directory, not
                    ' from folderLocation.
                    rootPath = IO.Path.GetPathRoot(System.Environment.CurrentDirectory)
                    d = New IO.DriveInfo(rootPath)

                    ' Both figures are divided by the same constant and formatted with thousands
                    ' separators, at most one decimal and a "GB" suffix.
                    diskSpace = d.AvailableFreeSpace / 1048576000
                    freeDiskSpace = String.Format("{0} GB", diskSpace.ToString("###,###.#"))

                    diskSpace = d.TotalSize / 1048576000
                    Dim totalDiskSpace As String
                    totalDiskSpace = String.Format("{0} GB", diskSpace.ToString("###,###.#"))
                    If FileList > "" Then
                        FileList = FileList & "~|"
                    End If
                    If showProperties Then
                        ' The disk row reuses the last file index as its first field, or 0 when no
                        ' files matched. Its name field is the literal "diskdata".
                        FileList = FileList & Trim(Str(itemcount)) & "~_diskdata~_" & freeDiskSpace & "~_" & totalDiskSpace & "~_"
                    Else
                        FileList = FileList & Trim(Str(itemcount)) & "~_" & freeDiskSpace
                    End If
                End If
                Return FileList
            Catch ex As Exception
                ' On failure, the error is logged and the folder is created, so a missing folder
                ' gets created and the caller gets whatever was built so far. That is "" if the
                ' failure came before the header. If creating the folder also fails, its error
                ' message is returned.
                LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
                Try
                    IO.Directory.CreateDirectory(folderLocation)
                    Return FileList
                Catch ex1 As Exception
                    Return ex1.Message
                End Try
            End Try
        End Function
        ''' <summary>
        ''' Returns the number of files in folderLocation that match itemName, as a string. An empty
        ''' itemName counts all files, and a missing folder gives "!" plus the path and " - Doesn't
        ''' Exist".
        ''' </summary>
        Friend Function GetFileCount(ByVal folderLocation As String, ByVal itemName As String) As String
            Dim FileList As String = ""
            Try
                If InStr(folderLocation, IO.Path.DirectorySeparatorChar) = 0 Then
                    folderLocation = AppDomain.CurrentDomain.BaseDirectory & IO.Path.DirectorySeparatorChar & folderLocation
                End If
                Dim returnString As String = ""

                Dim DI As New IO.DirectoryInfo(folderLocation)
                Dim FileObj As New List(Of IO.FileInfo)

                Dim searchPattern As String = "*"
                If itemName.Length > 0 Then
                    searchPattern = itemName
                End If
                ' The existence check comes before GetFiles, so a missing folder gives the "!"
                ' message rather than the exception path.
                If IO.Directory.Exists(folderLocation) Then
                    Dim FileArray() As String = IO.Directory.GetFiles(folderLocation, searchPattern)
                    Return CStr(FileArray.Length)
                End If
                Return "!" & folderLocation & " - Doesn't Exist"
            Catch ex As Exception
                LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
                ' Exceptions are logged, then the bare message is returned without the "!" prefix
                ' used above.
                Return ex.Message
            End Try
        End Function


#End Region

#Region "GL Server Objects"
        ''' <summary>
        ''' The SQL check comes first, so when isSQLConnection is true, accessVersion is never
        ''' consulted.
        ''' </summary>
        Public Function updateGLBalanceObj(ByVal s() As Object) As String
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            If isSQLConnection() Then
                Dim updBal As New PeachDataServerSQL.WelriNia
                Return updBal.UpdateGLBalance(s(0), s(1))
            ElseIf accessVersion() = 12 Then
                Dim updBal As New QuasaNo.JalneRio
                Return updBal.UpdateGLBalance(s(0), s(1))
            Else
                Dim updBal As New QuasaNo.JalneRio
                Return updBal.UpdateGLBalance(s(0), s(1))
            End If
        End Function
        Public Function updateGLPostObj(ByVal s() As Object) As String
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            If isSQLConnection() Then
                Dim updPBS As New PeachDataServerSQL.WelriNia
                Return updPBS.CreatePBSTables(s(0), s(1))
            ElseIf accessVersion() = 12 Then
                Dim updPBS As New QuasaNo.JalneRio
                Return updPBS.CreatePBSTables(s(0), s(1))
            Else
                Dim updPBS As New QuasaNo.JalneRio
                Return updPBS.CreatePBSTables(s(0), s(1))
            End If
        End Function
        Public Function GetDataByMonthObj(ByVal s() As Object) As System.Data.DataSet
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            If isSQLConnection() Then
                Dim updPBS As New PeachDataServerSQL.WelriNia
                Return updPBS.GetDataByMonth(s(0), s(1), s(2), s(3), s(4), s(5))
            ElseIf accessVersion() = 12 Then
                Dim updPBS As New QuasaNo.JalneRio
                Return updPBS.GetDataByMonth(s(0), s(1), s(2), s(3), s(4), s(5))
            Else
                Dim updPBS As New QuasaNo.JalneRio
                Return updPBS.GetDataByMonth(s(0), s(1), s(2), s(3), s(4), s(5))
            End If

        End Function
        Public Function GetXDSObj(ByVal s() As Object) As System.Data.DataSet
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            If isSQLConnection() Then
                Dim updPBS As New PeachDataServerSQL.WelriNia
                Return updPBS.GetXDS(s(0), s(1), s(2), s(3), s(4))
            ElseIf accessVersion() = 12 Then
                Dim updPBS As New QuasaNo.JalneRio
                Return updPBS.GetXDS(s(0), s(1), s(2), s(3), s(4))
            Else
                Dim updPBS As New QuasaNo.JalneRio
                Return updPBS.GetXDS(s(0), s(1), s(2), s(3), s(4))
            End If
        End Function
        Public Function GetPBSDataDSObj(ByVal s() As Object) As System.Data.DataSet
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            If isSQLConnection() Then
                Dim updPBS As New PeachDataServerSQL.WelriNia
                Return updPBS.GetPBSDataDS(s(0), s(1), s(2), s(3), s(4), s(5), s(6), s(7), s(8))
            ElseIf accessVersion() = 12 Then
                Dim updPBS As New QuasaNo.JalneRio
                Return updPBS.GetPBSDataDS(s(0), s(1), s(2), s(3), s(4), s(5), s(6), s(7), s(8))
            Else
                Dim updPBS As New QuasaNo.JalneRio
                Return updPBS.GetPBSDataDS(s(0), s(1), s(2), s(3), s(4), s(5), s(6), s(7), s(8))
            End If
        End Function
        ''' <summary>
        ''' Unlike the other GL dispatchers, the SQL case returns the "!Not Activated" marker
        ''' without calling any data object.
        ''' </summary>
        Public Function GetFieldsDXObj(ByVal s() As Object) As String
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            If isSQLConnection() Then
                Return "!Not Activated"
            Else
                If accessVersion() = 12 Then
                    Dim updPBS As New QuasaNo.JalneRio
                    Return updPBS.GetFieldsDX(s(0), s(1), s(2))
                Else
                    Dim updPBS As New QuasaNo.JalneRio
                    Return updPBS.GetFieldsDX(s(0), s(1), s(2))
                End If
            End If

        End Function

#End Region


#Region "STA Threading"
        ''' <summary>
        ''' Expects s(0) as a query-style string such as "a=1&amp;b=2" and keeps only the values,
        ''' giving {"1","2"}. Parameter names are discarded, so the callee relies on the order of
        ''' the parameters alone.
        ''' </summary>
        Public Function getSTAFunctionOBJ(ByVal s() As Object) As String
            Dim sparams As String = s(0)
            Dim FrameParams() As String = sparams.Split("&")
            Dim loc As Integer
            For loc = 0 To FrameParams.Length - 1
                Dim eqLoc As Integer = InStr(FrameParams(loc), "=")
                ' When an element has no "=", InStr returns 0 and Mid copies the whole element
                ' unchanged.
                FrameParams(loc) = Mid(FrameParams(loc), eqLoc + 1, Len(FrameParams(loc)) - eqLoc)
            Next
            Return callDXFunction(FrameParams)
        End Function

        ''' <summary>
        ''' Runs callPeachDataServer with rp on a new single-threaded apartment thread, using en-AU
        ''' for both culture and UI culture, so these settings do not depend on the request thread.
        ''' </summary>
        Private Function callDXFunction(ByVal rp() As String) As String
            Dim retString As String = ""
            Dim myThread As New System.Threading.Thread(AddressOf callPeachDataServer)
            myThread.SetApartmentState(System.Threading.ApartmentState.STA)
            myThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            myThread.CurrentUICulture = New System.Globalization.CultureInfo("en-AU")
            myThread.Start(rp)
            ' Join blocks until the worker finishes. Only then is threadResult read, so the value
            ' returned is whatever that field holds after the thread ends.
            myThread.Join()
            retString = threadResult
            Return retString
        End Function
#End Region

#Region "Getting Server Files"
        ''' <summary>
        ''' Thin wrappers: each passes its positional arguments straight to a local helper. The
        ''' culture is set only in the two data wrappers, not in the copy wrappers.
        ''' </summary>
        Public Function GetServerDataObj(ByVal s() As Object) As System.Data.DataSet
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            Return getServerData(s(0), s(1))
        End Function
        Public Function GetServerDataDXObj(ByVal s() As Object) As String
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
            Return getServerDataDX(s(0), s(1))
        End Function
        Public Function copyfileOBJ(ByVal s() As Object) As String
            Return copyFile(s(0), s(1), s(2), s(3), s(4))
        End Function
        Public Function copyfileswithfallbackOBJ(ByVal s() As Object) As String
            Return copyFileswithFallback(s(0))
        End Function

#End Region

#Region "Encryption Control"
        ''' <summary>
        ''' Same SQL-first dispatch as the GL wrappers, but the thread culture is left unchanged for
        ''' the encryption and decryption calls.
        ''' </summary>
        Public Function encryptDatabaseObj(ByVal s() As Object) As String
            If isSQLConnection() Then
                Dim decDat As New PeachDataServerSQL.WelriNia
                Return decDat.encryptDatabase(s(0), s(1))
            ElseIf accessVersion() = 12 Then
                Dim decDat As New QuasaNo.JalneRio
                Return decDat.encryptDatabase(s(0), s(1))
            Else
                Dim decDat As New QuasaNo.JalneRio
                Return decDat.encryptDatabase(s(0), s(1))
            End If
        End Function

        Public Function decryptDatabaseObj(ByVal s() As Object) As String
            If isSQLConnection() Then
                Dim decDat As New PeachDataServerSQL.WelriNia
                Return decDat.decryptDatabase(s(0), s(1))
            ElseIf accessVersion() = 12 Then
                Dim decDat As New QuasaNo.JalneRio
                Return decDat.decryptDatabase(s(0), s(1))
            Else
                Dim decDat As New QuasaNo.JalneRio
                Return decDat.decryptDatabase(s(0), s(1))
            End If
        End Function


#End Region
    End Class

End Namespace
