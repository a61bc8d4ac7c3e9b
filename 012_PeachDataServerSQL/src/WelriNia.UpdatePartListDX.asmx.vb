' Runs several server-side jobs: adding part-list lines to Access databases through DAO, attaching
' contact JSON to query rows, and reading the posting log. It also moves files between a remote
' server and this machine, either in chunks or zipped. Each remote variant posts to
' peachonlineserver.aspx with "f=" naming a function, waits on a background task with a timeout,
' and otherwise calls the local function of that name directly. Errors travel as strings, or ASCII
' bytes, beginning with "!", and receivers check only that first character.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Text
Imports System.ComponentModel
Imports System.Web
Imports GemBox
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.WebForm
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Data.SqlClient
Imports PeachDataServerSQL.PBS

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio
    'dao 

    Friend Function UpdatePartListDX(dx As String, DBLocation As String) As String
        ' Set to -1 only once BeginTrans has run, so the Catch rolls back only a transaction that
        ' was actually started.
        Dim lastOk As Integer = 0
        Dim dbO, dbL As Microsoft.Office.Interop.Access.Dao.Database

        Try
            Dim cnt As Integer
            Dim i As Integer
            Dim pList As Object
            Dim PartListNo As Single
            Dim CustCode, DelAd1, DelAd2, DelAd3, Reference, Part, Description, brand, OrderNo, BarCode, SKU As String
            Dim Lne As Integer
            Dim Qty As Single
            Dim price, nett, cost, RefPrice As Double
            Dim rsInfo, rsBusInfo, rsPartList, rsSource As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim DxLines() As String
            Dim recDelim As String
            Dim FieldDelim As String
            Dim lineDelim As String

            ' A location with no backslash is treated as a dotted path: "data.shop" becomes
            ' "data\shop" and "shop" becomes "\shop". An empty location falls back to c:\pbsvb.
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then DBLocation = "\" & DBLocation
                Dim dataLen As Integer = Len(DBLocation)
                For i = 1 To dataLen
                    If Mid(DBLocation, i, 1) = "." Then Mid(DBLocation, i, 1) = "\"
                Next i
            End If

            If DBLocation = "" Then DBLocation = "c:\pbsvb"

            ' Both databases open with the dbPwd password; every recordset used below comes from
            ' dbO.
            dbO = DBEngine.OpenDatabase(DBLocation & "\PBS.Mdb", False, False, ";pwd=" + dbPwd)
            dbL = DBEngine.OpenDatabase(DBLocation & "\PBO.Mdb", False, False, ";pwd=" + dbPwd)
            rsInfo = dbO.OpenRecordset("Info")
            rsBusInfo = dbO.OpenRecordset("BusInfo")
            rsPartList = dbO.OpenRecordset("PartList")
            rsPartList.Index = "PRefLine"
            ' One transaction covers the BusInfo counter bump and every PartList row added. It is
            ' committed only after all lines are stored.
            DBEngine.BeginTrans()
            lastOk = -1
            rsInfo.MoveFirst()     ' Enter the first record.
            Dim Pbs_Date As Object

            ' The first Info row's Pbsdate, formatted dd/MM/yyyy, is stamped on every added line.
            Pbs_Date = Format(rsInfo.Fields("Pbsdate").Value, "dd/MM/yyyy")

            recDelim = Chr(149)
            FieldDelim = Chr(151)
            lineDelim = Chr(155)

            dx = dx.Replace("~~", recDelim)
            dx = dx.Replace("~_", FieldDelim)
            dx = dx.Replace("~|", lineDelim)

            DxLines = dx.Split(lineDelim)
            PartListNo = 0
            For i = 1 To DxLines.GetUpperBound(0)
                Dim z() As String = (DxLines(i).Split(FieldDelim))
                ' On the first data line, BusInfo.PartListNo is incremented and every line shares
                ' the result: stored 41 becomes 42, and 42 is returned. With no data lines nothing
                ' is written and "0" is returned.
                If i = 1 Then
                    If EditRec(rsBusInfo) = False Then Throw New Exception("Error-Edit " + rsBusInfo.Name() & "-" + errorMessage)
                    PartListNo = Val(rsBusInfo.Fields("PartListNo").Value & "") + 1
                    rsBusInfo.Fields("PartListNo").Value = PartListNo
                    If UpdateRec(rsBusInfo) = False Then Throw New Exception("Error-Update " + rsBusInfo.Name() & "-" + errorMessage)
                End If


                ' Fields sit at fixed positions 0 to 18. A line with fewer than 19 fields throws,
                ' and the transaction is rolled back.
                Lne = Val(z(0))
                CustCode = Trim(z(1))
                DelAd1 = Trim(z(2))
                DelAd2 = Trim(z(3))
                DelAd3 = Trim(z(4))
                Reference = z(5)
                OrderNo = Trim(z(6))
                Part = z(7)
                Description = z(8)
                brand = z(9)
                BarCode = z(10)
                SKU = z(11)

                Qty = Val(z(12))
                RefPrice = Val(z(13))
                price = Val(z(14))
                nett = Val(z(15))
                cost = Val(z(16))
                Dim Supplier As String = Trim(z(17))
                Dim CustomerName As String = Trim(z(18))

                cnt = DxLines.GetUpperBound(0)

                If AddNewRec(rsPartList) = False Then Throw New Exception("Error-EditRec" + rsPartList.Name() & "-" + errorMessage)
                rsPartList.Fields("PartListNo").Value = PartListNo  'generated partListNumber

                ' Reference, OrderNo, Supplier and CustomerName are written only when non-empty,
                ' otherwise the new record keeps its default.
                If Reference > "" Then rsPartList.Fields("Reference").Value = Reference 'generated reference
                rsPartList.Fields("Lne").Value = Lne
                rsPartList.Fields("Part").Value = Part
                rsPartList.Fields("Description").Value = Description
                rsPartList.Fields("Brand").Value = brand
                rsPartList.Fields("BarCode").Value = BarCode
                rsPartList.Fields("SKU").Value = SKU
                rsPartList.Fields("Qty").Value = Qty
                rsPartList.Fields("Price").Value = price
                rsPartList.Fields("RefPrice").Value = RefPrice
                rsPartList.Fields("Nett").Value = nett
                rsPartList.Fields("Cost").Value = cost
                rsPartList.Fields("Date").Value = Pbs_Date
                If OrderNo > "" Then rsPartList.Fields("OrderNo").Value = OrderNo
                rsPartList.Fields("CustCode").Value = CustCode
                rsPartList.Fields("DelAd1").Value = DelAd1
                rsPartList.Fields("DelAd2").Value = DelAd2
                rsPartList.Fields("DelAd3").Value = DelAd3
                ' Every line added here is tagged with report code "POL".
                rsPartList.Fields("ReportCode").Value = "POL"
                If Supplier > "" Then rsPartList.Fields("Supplier").Value = Supplier
                If CustomerName > "" Then rsPartList.Fields("CustomerName").Value = CustomerName
                If UpdateRec(rsPartList) = False Then Throw New Exception("Error-Update " + rsPartList.Name() & "-" + errorMessage)
            Next
            DBEngine.CommitTrans()

            rsBusInfo.Close()
            rsInfo.Close()
            rsPartList.Close()
            dbO.Close()
            dbL.Close()


            ' Trim removes the leading space Str puts before a positive number.
            Return Trim(Trim(Str(PartListNo)))

        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' closeDB is then called on both databases, whether or not they were opened.
            If lastOk = -1 Then DBEngine.Rollback()
            closeDB(dbO)
            closeDB(dbL)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' For each row of strSQL's result, collects the Contacts rows with the same CustCode (or
    ''' BillTo when SearchBillTo is set). It stores them in a new contactJSON column as
    ''' "[{name:value,...},{...}]", with each name and value passed through fnQ, and "[]" when there
    ''' are none. The extended table is then serialised with CreateDXFromDataTable.
    ''' </summary>
    Friend Function getAddContactsArrayDX(strSQL As String, contactFields As String, DBLocation As String, db As String, Optional SearchBillTo As Boolean = False) As String
        Try

            Dim retValue As String = ""
            Dim i As Double = 0
            Dim c As Double = 0
            Dim c2 As Integer = 0
            Dim c3 As Integer = 0
            Dim custCode As String
            Dim contactJSON As String
            Dim lastInsertRec As Integer = 0
            Dim jsonRec As String = ""
            Dim jsonStr As String = ""
            Dim sourceJson As String = ""
            Dim insertCnt As Integer = 0
            Dim swJSON As New Stopwatch
            swJSON.Start()
            ' A DataSetName starting with "!" is an error from GetPBSDataDS and is returned
            ' unchanged.
            Dim getSourceData As DataSet = GetPBSDataDS(strSQL, DBLocation, db, 0, True, "", "", False, "")
            If Mid(getSourceData.DataSetName, 1, 1) = "!" Then
                Return getSourceData.DataSetName
            Else
                Dim dataTable As DataTable = getSourceData.Tables(0)
                dataTable.Columns.Add("contactJSON", GetType(System.String))
                'remove custCode,from data fields
                contactFields = LCase(contactFields).Replace("custcode,", "")

                Dim conData As DataTable
                Dim strsqlcon As String = "Select custcode," & contactFields & " from Contacts order by CustCode"
                strsqlcon = "Select custcode," & contactFields & " from Contacts order by CustCode"
                Dim getcondata As DataSet = GetPBSDataDS(strsqlcon, DBLocation, db, 0, True, "", "", False, "")
                If Mid(getcondata.DataSetName, 1, 1) = "!" Then
                    Return getcondata.DataSetName
                Else
                    conData = getcondata.Tables(0)
                    'sort the data
                    Dim myview As DataView
                    myview = conData.DefaultView
                    ' Sorting the view by CustCode lets Find jump to a matching row. The inner
                    ' loop then walks forward while CustCode still matches, ignoring case.
                    myview.Sort = "CustCode"
                    For i = 0 To dataTable.Rows.Count - 1
                        If SearchBillTo = False Then
                            custCode = dataTable.Rows(CInt(i)).Item("CustCode")
                        Else

                            custCode = dataTable.Rows(CInt(i)).Item("BillTo")
                        End If
                        lastInsertRec = 0
                        jsonStr = "["
                        c = myview.Find(custCode)
                        If c > -1 Then
                            For c3 = c To myview.Count - 1
                                If LCase(myview.Item(c3)("CustCode")) <> LCase(custCode) Then Exit For
                                If lastInsertRec > 0 Then jsonStr &= ","
                                jsonRec = "{"
                                For c2 = 0 To conData.Columns.Count - 1
                                    If c2 > 0 Then jsonRec &= ","
                                    jsonRec &= fnQ(conData.Columns(c2).ColumnName) & ":" & fnQ(myview.Item(c3)(c2))
                                Next

                                jsonRec &= "}"
                                jsonStr &= jsonRec
                                lastInsertRec += 1
                            Next
                        End If
                        jsonStr &= "]"
                        dataTable.Rows(CInt(i)).Item("contactJSON") = jsonStr
                    Next


                    ' If the table name contains ":", the text after the first colon goes through
                    ' fnVal and becomes CreateDXFromDataTable's second argument; otherwise 0 is
                    ' passed.
                    If dataTable.TableName.Split(":").Length > 1 Then
                        retValue = CreateDXFromDataTable(dataTable, fnVal(dataTable.TableName.Split(":")(1)))
                    Else
                        retValue = CreateDXFromDataTable(dataTable, 0)
                    End If
                    swJSON.Stop()
                    Return retValue

                End If
            End If

        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function
#Region "POSEmailers"
    ''' <summary>
    ''' Returns the first AssemblyFileVersionAttribute found on the executing assembly.
    ''' </summary>
    Friend Function GetFileVersion() As String
        Dim ratingAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        For Each attrib As Attribute In ratingAssembly.GetCustomAttributes(False)
            If TypeOf attrib Is System.Reflection.AssemblyFileVersionAttribute Then
                Dim fileVerAttrib As System.Reflection.AssemblyFileVersionAttribute = CType(attrib, Reflection.AssemblyFileVersionAttribute)
                Return fileVerAttrib.Version
            End If
        Next
        ' With no file-version attribute present, the call throws instead of returning an error
        ' string.
        Throw New Reflection.TargetInvocationException(New Collections.Generic.KeyNotFoundException("!Cannot find 'AssemblyFileVersionAttribute'"))
    End Function
    Friend Function TestVersion(ByVal msg As String) As String
        Return "TestVersion:" & msg
    End Function
    ''' <summary>
    ''' Returns, in file order, the log lines whose UID is at least fromUID, stopping once
    ''' maxRecords lines have been collected. For example, fromUID 101 with maxRecords 100 returns
    ''' up to 100 qualifying lines from the first with UID 101 or more. A leading "./" in the folder
    ''' maps to the application base directory.
    ''' </summary>
    Friend Function getPbsPostData(ByVal dbLocation As String, fileName As String, ByVal fromUID As Double, ByVal maxRecords As Integer) As String
        dbLocation = dbLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        Try
            Dim curUID As Double = 0
            Dim cnt As Double = 0
            Dim fileReader As StreamReader = File.OpenText(dbLocation & "\" & fileName)
            Dim returnData As StringBuilder = New StringBuilder("")
            Dim sourceString As String
            While fileReader.Peek >= 0
                sourceString = fileReader.ReadLine()
                ' The UID is read as ten characters from position 22. Lines without a number there
                ' give 0 and qualify only when fromUID is 0 or less.
                curUID = Val(Mid(sourceString, 22, 10))
                If curUID >= fromUID Then
                    cnt += 1
                    If cnt > maxRecords Then Exit While
                    returnData.AppendLine(sourceString)
                End If
            End While
            fileReader.Close()
            Return returnData.ToString
        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function


#End Region
    ''' <summary>
    ''' Returns the whole file as text, an empty string if it does not exist, or "!" plus the
    ''' message on failure.
    ''' </summary>
    Friend Function getFileData(folderName As String, fileName As String) As String
        Try
            folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            If File.Exists(folderName & "\" & fileName) Then
                Dim fileData As String = File.ReadAllText(folderName & "\" & fileName)
                Return fileData
            Else
                Return ""
            End If
        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads up to bufferLen bytes starting at startPos, optionally passes them through
    ''' CompressByteArrayData, and returns exactly the bytes produced. Reading at or past the end
    ''' returns the ASCII text "!No Data". Errors are also returned as "!"-prefixed ASCII bytes.
    ''' </summary>
    Friend Function getbinarydata(foldername As String, filename As String, startPos As Double, bufferLen As Double, Optional compressData As Boolean = False) As Byte()
        Try
            foldername = foldername.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            If File.Exists(foldername & "\" & filename) Then
                Dim retLen As Double
                Dim fileData() As Byte

                Using stream As FileStream = New FileStream(foldername & "\" & filename,
                                                       FileMode.Open,
                                                       FileAccess.Read,
                                                       FileShare.ReadWrite)

                    ' For example, startPos 1000 and bufferLen 4096 on a 3000-byte file read 2000
                    ' bytes, and the array is cut to 2000 at the end.
                    ReDim fileData(bufferLen - 1)
                    stream.Seek(startPos, SeekOrigin.Begin)
                    retLen = stream.Read(fileData, 0, bufferLen)
                    ' When compressing, the buffer is trimmed first so unused zero bytes are not
                    ' compressed. retLen then becomes the compressed length.
                    If compressData Then
                        If retLen < bufferLen Then
                            ReDim Preserve fileData(retLen - 1)
                        End If
                        fileData = CompressByteArrayData(fileData)
                        retLen = fileData.Length
                    End If
                    stream.Close()
                    stream.Dispose()
                End Using
                If retLen > 0 Then
                    ReDim Preserve fileData(retLen - 1)
                    Return fileData
                Else
                    fileData = System.Text.Encoding.ASCII.GetBytes("!No Data")
                    Return fileData
                End If


            Else
                Dim fileData() As Byte
                fileData = System.Text.Encoding.ASCII.GetBytes("!File not found")
                Return fileData
            End If
        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Dim fileData() As Byte
            fileData = System.Text.Encoding.ASCII.GetBytes("!" & ex.Message)
            Return fileData
        End Try

    End Function
    ''' <summary>
    ''' Fetches one chunk, from serverIP or locally, and writes it at the same startPos in
    ''' toFolderName\toFileName, creating the folder if needed. It returns the number of bytes
    ''' written. OpenOrCreate does not truncate, so calls with successive offsets rebuild a file
    ''' piece by piece.
    ''' </summary>
    Friend Function appendBinarydata(serverIP As String, fromFolderName As String, fromFileName As String, toFolderName As String, toFileName As String, startPos As Double, bufferLen As Double, Optional compressData As Boolean = False) As String

        Dim dataChunk() As Byte = Nothing
        Dim retStr As String = ""
        Dim retLen As Double = bufferLen
        Dim retChunkStr As String = ""
        Try
            If serverIP > "" Then
                Dim getDataTask As Task
                Dim url As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
                ' The body asks the remote side for getbinarydata with the same folder, file,
                ' offset, length and compression arguments.
                retStr = "f=getbinarydata&folder=" & fromFolderName & "&filename=" & fromFileName & "&startPos=" & startPos & "&bufferLen=" & bufferLen & "&compressData=" & compressData
                getDataTask = Task.Run(Sub()
                                           dataChunk = ReadHTTPPostBinary(url, retStr)
                                           retChunkStr = System.Text.Encoding.ASCII.GetString(dataChunk)
                                       End Sub)
                ' The call waits at most 90 seconds for the background fetch.
                If getDataTask.Wait(TimeSpan.FromMilliseconds(90000)) = False Then Throw New Exception("No response from Server...")

            Else
                'run locally
                dataChunk = getbinarydata(fromFolderName, fromFileName, startPos, bufferLen, compressData)
                retChunkStr = System.Text.Encoding.ASCII.GetString(dataChunk)
            End If

            ' A chunk whose first byte is "!" is treated as an error message and nothing is
            ' written.
            If Mid(retChunkStr, 1, 1) = "!" Then
                Throw New System.Exception(retChunkStr)
            Else

                ' The chunk is decompressed before writing, so the file receives the original
                ' bytes and the returned count is the decompressed length.
                If compressData Then
                    dataChunk = DecompressByteArrayData(dataChunk)
                End If
                If Directory.Exists(toFolderName) = False Then
                    Directory.CreateDirectory(toFolderName)
                End If

                retLen = dataChunk.Length
                Using stream As FileStream = New FileStream(toFolderName & "\" & toFileName,
                                                   FileMode.OpenOrCreate,
                                                   FileAccess.Write,
                                                   FileShare.ReadWrite)
                    Using binary As BinaryWriter = New BinaryWriter(stream)
                        binary.Seek(startPos, SeekOrigin.Begin)
                        binary.Write(dataChunk, 0, retLen)
                    End Using
                End Using

                Return Trim(Str(dataChunk.Length))
            End If

        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Zips every file in remoteFolder matching the remoteFiles pattern into
    ''' remoteFolder\zipfilename, replacing any existing zip, and returns the zip's bytes. Failures
    ''' return "!" plus at most the first 60 characters of the message.
    ''' </summary>
    Friend Function zipcopy(remoteFolder As String, remoteFiles As String, LocalFolder As String, zipfilename As String) As Byte()
        remoteFolder = remoteFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        LocalFolder = LocalFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory)

        Dim fileEntries() As String = Directory.GetFiles(remoteFolder, remoteFiles)

        Dim zipfileData(), senddata() As Byte
        Try
            'create a local zip file & copy data
            If File.Exists(remoteFolder & "\" & zipfilename) Then File.Delete(remoteFolder & "\" & zipfilename)
            Using zip As ZipArchive = ZipFile.Open(remoteFolder & "\" & zipfilename, ZipArchiveMode.Create)
                For Each item As String In fileEntries
                    ' The zip file is skipped in case it also matches the pattern; entries use
                    ' bare file names.
                    If Not String.Equals(Path.GetFileName(item), zipfilename, StringComparison.OrdinalIgnoreCase) Then ZipFileExtensions.CreateEntryFromFile(zip, item, Path.GetFileName(item))
                Next
            End Using
            zipfileData = File.ReadAllBytes(remoteFolder & "\" & zipfilename)
            Return zipfileData
        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return System.Text.Encoding.ASCII.GetBytes("!" & Mid(ex.Message, 1, 60))
        End Try
    End Function
    ''' <summary>
    ''' Gets zip bytes from zipcopy, either remotely or locally, and writes them to
    ''' LocalFolder\zipFileName, replacing any existing file. When extractYN is set, it also
    ''' extracts every entry into LocalFolder. It returns "Success:" followed by the zip's byte
    ''' count.
    ''' </summary>
    Friend Function zipcopyextract(serverIP As String, remoteFolder As String, remoteFiles As String, LocalFolder As String, zipFileName As String, extractYN As Boolean) As String
        Dim returnedData() As Byte = Nothing
        Dim retstr As String = ""
        Dim postData As String = ""
        Try

            If serverIP > "" Then
                Dim getDataTask As Task
                Dim url As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
                postData = "f=zipcopy" & "&remoteFolder=" & remoteFolder & "&remoteFiles=" & remoteFiles &
                                           "&localFolder=" & LocalFolder & "&zipfilename=" & zipFileName
                getDataTask = Task.Run(Sub()
                                           returnedData = ReadHTTPPostBinary(url, postData)
                                       End Sub)
                If getDataTask.Wait(TimeSpan.FromMilliseconds(60000)) = False Then Throw New Exception("No response from Server...")
            Else
                returnedData = zipcopy(remoteFolder, remoteFiles, LocalFolder, zipFileName)

            End If

            'check retStr for error
            If returnedData.Length < 1024 Then
                ' Only results under 1024 bytes are decoded and checked for a leading "!".
                ' zipcopy's error bytes, "!" plus at most 60 characters, always fall in that
                ' range.
                retstr = System.Text.Encoding.ASCII.GetString(returnedData)
                If Mid(retstr, 1, 1) = "!" Then
                    Throw New System.Exception(retstr)
                End If
            End If

            'copy data to local machine
            If File.Exists(LocalFolder & "\" & zipFileName) Then File.Delete(LocalFolder & "\" & zipFileName)
            ' The zip is kept in LocalFolder after extraction.
            File.WriteAllBytes(LocalFolder & "\" & zipFileName, returnedData)
            If extractYN Then
                'extract file to output Folder
                Using zip As ZipArchive = ZipFile.Open(LocalFolder & "\" & zipFileName, ZipArchiveMode.Read)
                    ' Entries are reduced to their file names, so folders inside the zip are
                    ' flattened into LocalFolder; existing files are overwritten.
                    For Each entry As ZipArchiveEntry In zip.Entries
                        ZipFileExtensions.ExtractToFile(entry, LocalFolder & "\" & Path.GetFileName(entry.FullName), True)
                    Next
                End Using
            End If


            Return "Success:" & Trim(Str(returnedData.Length))

        Catch ex As System.Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Copies new posting-log lines from the server's pbspost.log onto backupFolder\PbsPost.log.
    ''' Nothing is fetched, and "Success:0" is returned, unless both Pbs.mdb and Pbo.mdb exist in
    ''' the backup folder. For example, if the local log ends at UID 250 and maxRec is 100, lines
    ''' from UID 251 on are requested, up to 100 are appended, and "Success: 100" is returned.
    ''' </summary>
    Friend Function appendPBSPostData(serverIP As String, serverFolder As String, backupFolder As String, Optional maxRec As Double = 100) As String
        Dim retlen As Double = 0
        Dim curFileUID As Double
        Dim retstr As String = ""
        Dim returnedData As String = ""
        Dim postData As String = ""
        Try
            If Directory.Exists(backupFolder) = False Then
                Directory.CreateDirectory(backupFolder)
            End If

            If File.Exists(backupFolder & "\Pbs.mdb") = False Or File.Exists(backupFolder & "\Pbo.mdb") = False Then
                Return "Success:0"
            End If
            curFileUID = 0
            ' The last line with a positive UID, in file order, sets curFileUID; with no local log
            ' it stays 0 and everything is requested.
            If File.Exists(backupFolder & "\PbsPost.log") Then
                Dim fileReader As StreamReader = File.OpenText(backupFolder & "\PbsPost.log")
                Dim sourceString As String
                While fileReader.Peek >= 0
                    sourceString = fileReader.ReadLine()
                    If Val(Mid(sourceString, 22, 10)) > 0 Then curFileUID = Val(Mid(sourceString, 22, 10))
                End While
                fileReader.Close()
            End If
            retlen = curFileUID

            If serverIP > "" Then
                Dim getDataTask As Task
                Dim url As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
                ' fromuid is one past the last local UID, so lines already copied are not fetched
                ' again.
                postData = "f=getpbspostdata" & "&folderName=" & serverFolder & "&fileName=pbspost.log" &
                                           "&fromuid=" & Str(retlen + 1) & "&maxrecords=" & maxRec
                getDataTask = Task.Run(Sub()
                                           retstr = ReadHTTPPostText(url, postData)
                                       End Sub)
                If getDataTask.Wait(TimeSpan.FromMilliseconds(30000)) = False Then Throw New Exception("No response from Server...")
            Else
                retstr = getPbsPostData(serverFolder, "pbsPost.log", retlen + 1, maxRec)
            End If

            'check retStr for error
            If Mid(retstr, 1, 1) = "!" Then
                Throw New System.Exception(retstr)
            Else
                'got some data?
                retstr = retstr.Replace(vbCrLf, Chr(186))

                ' Line breaks were swapped for Chr(186) so that Split can take one character. The
                ' empty piece after the final line break is skipped when writing.
                Dim fileLine() As String = retstr.Split(Chr(186))
                Dim retCnt As Integer = 0
                Dim written As Integer = 0
                If retstr > "" Then
                    If fileLine.Length > 0 Then
                        'add data to file
                        Using stream As FileStream = New FileStream(backupFolder & "\PbsPost.log",
                                                   FileMode.Append,
                                                   FileAccess.Write,
                                                   FileShare.ReadWrite)
                            ' Only non-empty lines are appended and counted in written.
                            Dim writer As StreamWriter = New StreamWriter(stream)
                            Dim strline As String = ""
                            For retCnt = 0 To fileLine.Length - 1
                                strline = fileLine(retCnt)
                                If strline <> "" Then
                                    writer.WriteLine(strline)
                                    written += 1
                                End If
                            Next
                            writer.Flush()
                            writer.Close()

                        End Using
                    End If
                End If

                Return "Success:" & Str(written)
            End If
        Catch ex As System.Exception

            ' Unlike the other methods, this Catch returns the message without calling LogError.
            Return "!" & ex.Message
        End Try

    End Function
End Class
