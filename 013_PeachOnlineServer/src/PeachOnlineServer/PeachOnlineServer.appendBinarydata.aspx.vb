' Moves files and data between this server and a remote instance of itself, and forwards further
' object-array requests to the data back ends. appendBinarydata pulls one chunk of a file, from a
' remote getbinarydata query or locally, and writes it at a given offset, so repeated calls with
' rising offsets rebuild a whole file. zipcopy and zipcopyextract do the same for a set of files
' packed into one zip. Remote replies arrive as base64 within a wait timeout, and any payload
' whose text begins with "!" is an error. The *OBJ functions unpack s by position and pick
' PeachDataServerSQL.WelriNia or QuasaNo.JalneRio through isSQLConnection and accessVersion.
Imports System.Web.Script.Serialization
Imports GemBox.Spreadsheet
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Web
Imports System.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports Microsoft.ReportingServices

Namespace PeachOnlineServer
Partial Public Class PeachOnlineServer
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns the number of bytes written, as text, or "!" plus the message on any failure.
    ''' startPos serves as both the read offset at the source and the write offset in the target.
    ''' </summary>
    Friend Function appendBinarydata(ByVal serverIP As String, ByVal fromFolderName As String, ByVal fromFileName As String, ByVal toFolderName As String,
                                            ByVal toFileName As String, ByVal startPos As Double, ByVal bufferLen As Double,
                           Optional ByVal compressData As Boolean = False) As String
        ' a starts as bufferLen but is replaced by the actual byte count before writing, so a
        ' short final chunk writes only the bytes that arrived.
        Dim a As Double = bufferLen
        Dim dataByte As Byte()
        Dim serverMessage As String = ""
        Try

            ' An empty serverIP means the source file is read on this machine.
            If serverIP > "" Then
                Dim lResults As String = ""

                Dim lTask As Task
                ' Builds a getbinarydata query for the remote page and runs simpleServerQuery on a
                ' Task obtained from WorkerClass.DoWork; the reply text lands in lResults.
                Dim lClass As New WorkerClass(Function() Task.Run(Sub() lResults = simpleServerQuery("f=getbinarydata&folder=" & fromFolderName & "&filename=" & fromFileName & "&startPos=" & startPos & "&bufferLen=" & bufferLen & "&compressData=" & compressData, serverIP & "/peachonline/peachonlineserver.aspx")))
                lTask = lClass.DoWork
                ' Waits at most 90000 ms, that is 90 seconds, before failing with "No response
                ' from Server...".
                If Not lTask.Wait(90000) Then
                    Throw New Exception("No response from Server...")
                End If

                ' A reply that is not valid base64 makes FromBase64String throw, which ends in the
                ' Catch.
                dataByte = Convert.FromBase64String(lResults)
                ' The bytes are decoded as ASCII only to test for a leading "!" error text.
                serverMessage = System.Text.Encoding.ASCII.GetString(dataByte)
            Else
                dataByte = getbinarydata(fromFolderName, fromFileName, startPos, bufferLen, compressData)

                serverMessage = System.Text.Encoding.ASCII.GetString(dataByte)
            End If

            If Mid(serverMessage, 1, 1) = "!" Then
                Throw New Exception(serverMessage)
            End If
            ' A chunk requested in compressed form is inflated before writing, so the target
            ' receives the original bytes.
            If compressData = True Then
                dataByte = DecompressByteArrayData(dataByte)
            End If
            a = dataByte.Length
            ' OpenOrCreate does not truncate, so bytes written by earlier chunks are kept. The
            ' seek offset passes through CInt, so an offset above Integer.MaxValue throws.
            Using fstream As New FileStream(toFolderName & "/" & toFileName, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
                Using writer As New BinaryWriter(fstream)
                    writer.Seek(CInt(startPos), SeekOrigin.Begin)
                    writer.Write(dataByte, 0, CInt(a))
                End Using
            End Using
            appendBinarydata = Trim(Str(dataByte.Length))

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            appendBinarydata = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Posts wParam as ASCII to the given URL and returns the reply bytes. On failure it returns
    ''' the bytes of "!" plus the message instead, so callers must test the first byte.
    ''' </summary>
    Friend Function getWData(ByVal wParam As String, ByVal wUploadUrlUrl As String) As Byte()
        Try
            Using wClient As New WebClient
                wClient.Proxy = Nothing
                wClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

                Dim bytesToSend As Byte() = System.Text.Encoding.ASCII.GetBytes(wParam)

                getWData = wClient.UploadData(New Uri(wUploadUrlUrl), "POST", bytesToSend)

                ' Exit Function inside Using still disposes the client before returning.
                Exit Function
            End Using
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            Return (System.Text.Encoding.ASCII.GetBytes("!" & ex.Message))
        End Try

    End Function
    ''' <summary>
    ''' Builds a zip named zipfilename in remoteFolder from the files that match the remoteFiles
    ''' pattern and returns its bytes. On failure it returns the ASCII bytes of "!" plus up to 60
    ''' characters of the error.
    ''' </summary>
    Friend Function zipcopy(ByVal remoteFolder As String, ByVal remoteFiles As String, ByVal LocalFolder As String, ByVal zipfilename As String) As Byte()
        ' Every "./" in the folder string is replaced with the application's base directory.
        remoteFolder = remoteFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        LocalFolder = LocalFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        Dim mErrorHappened As String = ""
        ' The file list is taken before the Try, so a missing folder or bad pattern throws to the
        ' caller instead of returning "!" bytes. The list is also taken before any old zip is
        ' deleted, so it may still name that zip.
        Dim filesToZipUp As String() = Directory.GetFiles(remoteFolder, remoteFiles)
        Try
            ' Deleting the old zip lets ZipArchiveMode.Create start from an empty archive.
            If File.Exists(remoteFolder & "/" & zipfilename) Then
                mErrorHappened = "Deleting:" & remoteFolder & "/" & zipfilename
                File.Delete(remoteFolder & "/" & zipfilename)
            End If

            ' mErrorHappened records the current step and path, so the log shows where a failure
            ' occurred.
            mErrorHappened = "Opening:" & remoteFolder & "/" & zipfilename
            Using zip As ZipArchive = ZipFile.Open(remoteFolder & "/" & zipfilename, ZipArchiveMode.Create)
                For Each fl As String In filesToZipUp
                    mErrorHappened = "Creating:" & fl & "-" & Path.GetFileName(fl)
                    ' Skipping the zip's own name stops the archive from adding itself, for
                    ' example when remoteFiles is "*.zip".
                    If Not String.Equals(Path.GetFileName(fl), zipfilename, StringComparison.OrdinalIgnoreCase) Then zip.CreateEntryFromFile(fl, Path.GetFileName(fl))
                Next

            End Using

            mErrorHappened = "ReadAllBytes:" & remoteFolder & "/" & zipfilename
            Return File.ReadAllBytes(remoteFolder & "/" & zipfilename)

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod().Name, mErrorHappened & ":" & ex.Message)
            Return System.Text.Encoding.ASCII.GetBytes("!" & Mid(ex.Message, 1, 60))
        End Try
    End Function
    ''' <summary>
    ''' Fetches a zip built by zipcopy, locally or from serverIP, and saves it into LocalFolder as
    ''' zipFileName. When extractYN is True it also unpacks the zip there. Returns "Success:" plus
    ''' the zip size, or "!" plus the error.
    ''' </summary>
    Friend Function zipcopyextract(ByVal serverIP As String, ByVal remoteFolder As String, ByVal remoteFiles As String, ByVal LocalFolder As String, ByVal zipFileName As String, ByVal extractYN As Boolean) As String
        Dim mZipCopy As Byte()
        Dim responseStr As String = ""
        Dim ex As Exception

        Try
            If serverIP > "" Then
                Dim lResults As String = ""
                Dim lTask As Task
                Dim lClass As New WorkerClass(Function() Task.Run(Sub() lResults = simpleServerQuery("f=zipcopy&remoteFolder=" & remoteFolder & "&remoteFiles=" & remoteFiles & "&localFolder=" & LocalFolder & "&zipfilename=" & zipFileName, serverIP & "/peachonline/peachonlineserver.aspx")))
                lTask = lClass.DoWork
                ' The remote zip request waits at most 60000 ms, and the base64 reply is decoded
                ' below.
                If Not lTask.Wait(60000) Then
                    Throw New Exception("No response from Server...")
                End If
                mZipCopy = Convert.FromBase64String(lResults)
            Else
                mZipCopy = zipcopy(remoteFolder, remoteFiles, LocalFolder, zipFileName)
            End If

            ' Only payloads under 1024 bytes are decoded as text for the "!" test. zipcopy's error
            ' payload is at most 61 bytes, and anything larger is taken as zip data.
            If mZipCopy.Length < 1024 Then
                responseStr = System.Text.Encoding.ASCII.GetString(mZipCopy)

                If Mid(responseStr, 1, 1) = "!" Then
                    Throw New Exception(responseStr)
                End If
            End If
            ' Any old local copy is deleted before the new bytes are written and reopened as an
            ' archive.
            If File.Exists(LocalFolder & "/" & zipFileName) Then File.Delete(LocalFolder & "/" & zipFileName)
            File.WriteAllBytes(LocalFolder & "/" & zipFileName, mZipCopy)
            If extractYN = True Then
                Using zip As ZipArchive = ZipFile.Open(LocalFolder & "/" & zipFileName, ZipArchiveMode.Read)
                    ' CreateDirectory makes sure LocalFolder exists and yields its full path. A
                    ' trailing separator is added so the prefix test below cannot match a sibling
                    ' folder, such as "out2" when the root is "out".
                    Dim extractRoot As String = Path.GetFullPath(Directory.CreateDirectory(LocalFolder).FullName)
                    If Not extractRoot.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                        extractRoot &= Path.DirectorySeparatorChar
                    End If
                    For Each entry As ZipArchiveEntry In zip.Entries
                        Dim entryPath As String = Path.GetFullPath(Path.Combine(extractRoot, entry.FullName))
                        ' Each entry's resolved path must lie under extractRoot. An entry such as
                        ' "..\x.txt" resolves outside it and stops the extraction with an
                        ' IOException, while entries already extracted stay on disk.
                        If Not entryPath.StartsWith(extractRoot, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IOException("Zip entry " & entry.FullName & " lies outside " & LocalFolder)
                        End If
                        ' An empty Name marks a directory entry. For a file entry, the parent
                        ' folders are created first and any existing copy is overwritten.
                        If entry.Name = "" Then
                            Directory.CreateDirectory(entryPath)
                        Else
                            Directory.CreateDirectory(Path.GetDirectoryName(entryPath))
                            entry.ExtractToFile(entryPath, True)
                        End If
                    Next
                End Using
            End If
            zipcopyextract = "Success:" & Trim(Str(mZipCopy.Length))

        Catch ex
            LogError(Me.GetType.Name & " : " & MethodBase.GetCurrentMethod().Name, ex.Message)
            zipcopyextract = "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Uses the SQL object when isSQLConnection is True, and QuasaNo.JalneRio for either
    ''' accessVersion otherwise. No Try wraps these wrappers, so a short array or a failed CStr or
    ''' CInt conversion throws to the caller. The functions that follow use the same pattern.
    ''' </summary>
    Function lockDataBaseOBJ(ByVal s() As Object) As String
        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            lockDataBaseOBJ = mPBSDataX.lockDatabase(CStr(s(0)), CStr(s(1)), CStr(s(2)), CInt(s(3)))
        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            lockDataBaseOBJ = mPBSDataX.lockDatabase(CStr(s(0)), CStr(s(1)), CStr(s(2)), CInt(s(3)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            lockDataBaseOBJ = mPBSDataX.lockDatabase(CStr(s(0)), CStr(s(1)), CStr(s(2)), CInt(s(3)))
        End If
    End Function
    Function UnlockDataBaseOBJ(ByVal s() As Object) As String
        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            UnlockDataBaseOBJ = mPBSDataX.unlockDatabase(CStr(s(0)))
        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            UnlockDataBaseOBJ = mPBSDataX.unlockDatabase(CStr(s(0)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            UnlockDataBaseOBJ = mPBSDataX.unlockDatabase(CStr(s(0)))
        End If
    End Function
    ''' <summary>
    ''' The SQL branch calls updatev12LicenceSQL and the other branches call updatev12Licence, each
    ''' with the same two arguments.
    ''' </summary>
    Function updatev12licenceOBJ(ByVal s() As Object) As String
        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            updatev12licenceOBJ = mPBSDataX.updatev12LicenceSQL(CStr(s(0)), CStr(s(1)))
        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            updatev12licenceOBJ = mPBSDataX.updatev12Licence(CStr(s(0)), CStr(s(1)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            updatev12licenceOBJ = mPBSDataX.updatev12Licence(CStr(s(0)), CStr(s(1)))
        End If
    End Function
    ''' <summary>
    ''' The SQL branch calls setNewPeriodSQL and the other branches call setNewPeriod, each with
    ''' s(0) alone.
    ''' </summary>
    Function SetNewPeriodOBJ(ByVal s() As Object) As String
        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            SetNewPeriodOBJ = mPBSDataX.setNewPeriodSQL(CStr(s(0)))
        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            SetNewPeriodOBJ = mPBSDataX.setNewPeriod(CStr(s(0)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            SetNewPeriodOBJ = mPBSDataX.setNewPeriod(CStr(s(0)))
        End If
    End Function
    Function UpdateInfoFieldOBJ(ByVal s() As Object) As String
        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            UpdateInfoFieldOBJ = mPBSDataX.updateInfoField(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)))
        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            UpdateInfoFieldOBJ = mPBSDataX.updateInfoField(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            UpdateInfoFieldOBJ = mPBSDataX.updateInfoField(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)))
        End If
    End Function
    ''' <summary>
    ''' Always uses PeachDataServerSQL.WelriNia without checking isSQLConnection. The same holds for
    ''' the restore and for the two SQL Server lookups below.
    ''' </summary>
    Function BackupSQLServerDBOBJ(ByVal s() As Object) As String
        Dim mPBSDataX = New PeachDataServerSQL.WelriNia
        BackupSQLServerDBOBJ = mPBSDataX.backupSQLServerDB(CStr(s(0)), CStr(s(1)), CStr(s(2)))
    End Function
    Function RestoreSQLServerDBOBJ(ByVal s() As Object) As String
        Dim mPBSDataX = New PeachDataServerSQL.WelriNia
        RestoreSQLServerDBOBJ = mPBSDataX.RestoreSQLServerDB(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)))
    End Function
    Function GetSQLServerActiveOBJ() As Boolean
        GetSQLServerActiveOBJ = isSQLConnection()
    End Function
    Function GetSQLServerDBNameOBJ(ByVal s() As Object) As String
        Dim mPBSDataX = New PeachDataServerSQL.WelriNia
        GetSQLServerDBNameOBJ = mPBSDataX.getSQLServerDBName(CStr(s(0)))
    End Function
    Function GetSQLServerDataPathOBJ(ByVal s() As Object) As String
        Dim mPBSDataX = New PeachDataServerSQL.WelriNia
        GetSQLServerDataPathOBJ = mPBSDataX.getSQLServerDataPath(CStr(s(0)))
    End Function
    Function InitialiseDatabasesOBJ(ByVal s() As Object) As String
        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            InitialiseDatabasesOBJ = mPBSDataX.initialiseDatabases(CStr(s(0)), CInt(s(1)))
        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            InitialiseDatabasesOBJ = mPBSDataX.initialiseDatabases(CStr(s(0)), CInt(s(1)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            InitialiseDatabasesOBJ = mPBSDataX.initialiseDatabases(CStr(s(0)), CInt(s(1)))
        End If
    End Function
    Function RepairDataBaseOBJ(ByVal s() As Object) As String
        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            RepairDataBaseOBJ = mPBSDataX.RepairDatabase(CStr(s(0)), CStr(s(1)))
        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            RepairDataBaseOBJ = mPBSDataX.RepairDatabase(CStr(s(0)), CStr(s(1)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            RepairDataBaseOBJ = mPBSDataX.RepairDatabase(CStr(s(0)), CStr(s(1)))
        End If
    End Function
    ''' <summary>
    ''' The three elements of s are passed on without conversion.
    ''' </summary>
    Function getHashArrayOBJ(ByVal s() As Object) As String
        getHashArrayOBJ = getHashArray(s(0), s(1), s(2))
    End Function
    ''' <summary>
    ''' s(0) must already hold a Byte array, since CType casts an Object rather than converting text
    ''' into bytes.
    ''' </summary>
    Function DecompressByteArrayDataObj(ByVal s() As Object) As Byte()
        DecompressByteArrayDataObj = DecompressByteArrayData(CType(s(0), Byte()))
    End Function
    ''' <summary>
    ''' Elements are read in the order folder, file name, start offset, length and compress flag,
    ''' the same order appendBinarydata uses for its local read.
    ''' </summary>
    Function getBinaryDataOBJ(ByVal s() As Object) As Byte()
        getBinaryDataOBJ = getbinarydata(CStr(s(0)), CStr(s(1)), CDbl(s(2)), CDbl(s(3)), CBool(s(4)))
    End Function
    Function CreatePBSTablesOBJ(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            CreatePBSTablesOBJ = mPBSDataX.CreatePBSTables(CStr(s(0)), CStr(s(1)))

        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            CreatePBSTablesOBJ = mPBSDataX.CreatePBSTables(CStr(s(0)), CStr(s(1)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            CreatePBSTablesOBJ = mPBSDataX.CreatePBSTables(CStr(s(0)), CStr(s(1)))
        End If
    End Function
    ''' <summary>
    ''' The SQL branch calls GetPBSDataSQL with s(0), s(2), s(3) and s(4) and skips s(1). The other
    ''' branches need ten elements, s(0) to s(9).
    ''' </summary>
    Function GetPBSDataObj(ByVal s() As Object) As DataSet
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            GetPBSDataObj = mPBSDataX.GetPBSDataSQL(CStr(s(0)), CStr(s(2)), CStr(s(3)), CInt(s(4)))

        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            GetPBSDataObj = mPBSDataX.GetPBSData(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CInt(s(4)), CBool(s(5)), CStr(s(6)), CStr(s(7)), CBool(s(8)), CStr(s(9)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            GetPBSDataObj = mPBSDataX.GetPBSData(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CInt(s(4)), CBool(s(5)), CStr(s(6)), CStr(s(7)), CBool(s(8)), CStr(s(9)))
        End If
    End Function
    ''' <summary>
    ''' There is no SQL check here, so QuasaNo.JalneRio handles every back end.
    ''' </summary>
    Function RefreshPbsDateObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

        If accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            RefreshPbsDateObj = mPBSDataX.refreshPbsDate(CStr(s(0)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            RefreshPbsDateObj = mPBSDataX.refreshPbsDate(CStr(s(0)))
        End If
    End Function
    ''' <summary>
    ''' Unlike GetPBSDataObj, every branch calls GetPBSDataSQL with s(0) to s(3).
    ''' </summary>
    Function GetPBSDataSQLObj(ByVal s() As Object) As DataSet
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            GetPBSDataSQLObj = mPBSDataX.GetPBSDataSQL(CStr(s(0)), CStr(s(1)), CStr(s(2)), CInt(s(3)))

        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            GetPBSDataSQLObj = mPBSDataX.GetPBSDataSQL(CStr(s(0)), CStr(s(1)), CStr(s(2)), CInt(s(3)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            GetPBSDataSQLObj = mPBSDataX.GetPBSDataSQL(CStr(s(0)), CStr(s(1)), CStr(s(2)), CInt(s(3)))
        End If
    End Function
    Function createGLOBObj(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

        If isSQLConnection() = True Then
            Dim mPBSDataX = New PeachDataServerSQL.WelriNia
            createGLOBObj = mPBSDataX.CreateGLOB(CStr(s(0)), CStr(s(1)))

        ElseIf accessVersion() = 12 Then
            Dim mPBSDataX = New QuasaNo.JalneRio
            createGLOBObj = mPBSDataX.CreateGLOB(CStr(s(0)), CStr(s(1)))
        Else
            Dim mPBSDataX = New QuasaNo.JalneRio
            createGLOBObj = mPBSDataX.CreateGLOB(CStr(s(0)), CStr(s(1)))
        End If
    End Function
    Function GetFileListDXOBJ(ByVal s() As Object) As String
        ' The fourth argument to GetFileListDX is fixed at False, and s(2) must convert with
        ' CBool.
        GetFileListDXOBJ = GetFileListDX(CStr(s(0)), CStr(s(1)), CBool(s(2)), False)
    End Function
    Function updateFileDataDelimitedOBJ(ByVal s() As Object) As String
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")

        ' Both branches, including the SQL case, use QuasaNo.JalneRio with the same five
        ' arguments.
        If accessVersion() = 12 Or isSQLConnection() = True Then
            Dim mGetPBSData = New QuasaNo.JalneRio
            updateFileDataDelimitedOBJ = mGetPBSData.updateFileDataDelimited(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CBool(s(4)))
        Else
            Dim mGetPBSData = New QuasaNo.JalneRio
            updateFileDataDelimitedOBJ = mGetPBSData.updateFileDataDelimited(CStr(s(0)), CStr(s(1)), CStr(s(2)), CStr(s(3)), CBool(s(4)))
        End If
    End Function

End Class
End Namespace
