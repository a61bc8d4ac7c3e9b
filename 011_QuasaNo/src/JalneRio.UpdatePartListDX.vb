' Server-side helpers that return a result string or byte array whose leading "!" marks an error,
' letting callers and remote peers tell failure from data without exceptions. UpdatePartListDX
' turns a delimited parts list into PartList rows numbered from BusInfo, and getAddContactsArrayDX
' attaches each customer's contacts as a JSON array to a query result. The file routines read log
' lines, whole files or byte ranges under folders where "./" means the application base directory.
' appendBinarydata and zipcopyextract are the pulling side: with a server address they POST
' f=getbinarydata or f=zipcopy to the server's aspx handler, and without one they call
' getbinarydata or zipcopy here directly, then write the received bytes locally.
Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Math
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.IO.Compression
Imports Microsoft.VisualBasic.FileIO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Reflection
Imports Microsoft.Reporting.WebForms
Imports DAO = Microsoft.Office.Interop.Access.Dao

Partial Public Class JalneRio

    ''' <summary>
    ''' Returns the new PartListNo as text, or "!" plus the error message; every line of one call
    ''' shares that number.
    ''' </summary>
    Friend Function UpdatePartListDX(ByVal dx As String, ByVal DBLocation As String) As String
        Dim errLineNo As Integer = 0

        Try
            ' A location without backslashes is treated as dot-separated: "c.pbsvb" becomes
            ' "c\pbsvb", and a name with no dot at all, such as "pbsvb", becomes "\pbsvb".
            If DBLocation > "" And InStr(DBLocation, "\") = 0 Then
                If InStr(DBLocation, ".") = 0 Then
                    DBLocation = "\" + DBLocation
                End If
                For i As Integer = 1 To Len(DBLocation)
                    If Mid(DBLocation, i, 1) = "." Then
                        ' The Mid statement overwrites the character in place, so the string
                        ' length does not change.
                        Mid(DBLocation, i, 1) = "\"
                    End If
                Next i
            End If

            If DBLocation = "" Then
                DBLocation = "c:\pbsvb"
            End If
            Dim PBS As DAO.Database = DBEngine.OpenDatabase(DBLocation & "\" & "PBS.Mdb", False, False, ";pwd=" & Me.dbPwd)
            Dim PBO As DAO.Database = DBEngine.OpenDatabase(DBLocation & "\" & "PBO.Mdb", False, False, ";pwd=" & Me.dbPwd)
            Dim rsInfo As DAO.Recordset = PBS.OpenRecordset("Info")
            Dim rsBusInfo As DAO.Recordset = PBS.OpenRecordset("BusInfo")
            Dim rsPartList As DAO.Recordset = PBS.OpenRecordset("PartList")
            rsPartList.Index = "PRefLine"
            Dim pbsDate, pRef, pDec1, pDec2, pItem As String
            Dim lines As String()
            Dim fields() As String
            Dim custCode, add1, add2, add3, pbCode, phCode As String
            Dim sQty As Single
            Dim sPrice, sCost, sRefPrice, sNett As Double
            ' BusInfo numbering and all PartList inserts run in one transaction; errLineNo becomes
            ' -1 only after BeginTrans, so the Catch block rolls back only a transaction that was
            ' started.
            DBEngine.BeginTrans()
            errLineNo = -1 'BeginTrans
            rsInfo.MoveFirst()
            ' Every inserted line is dated with the Pbsdate of the first Info record, formatted
            ' dd/MM/yyyy.
            pbsDate = Format(rsInfo.Fields("Pbsdate").Value, "dd/MM/yyyy")
            'Convert delimiters
            Dim fs, us, cs As String
            fs = Chr(149)
            us = Chr(151)
            cs = Chr(155)

            ' "~_" separates fields within a line and "~|" separates lines; "~~" is converted but
            ' never split on here, so it stays inside field values as a single character.
            dx = dx.Replace("~~", fs)
            dx = dx.Replace("~_", us)
            dx = dx.Replace("~|", cs)
            lines = dx.Split(cs)
            Dim supCode, custName As String
            Dim refOrder As String
            Dim lineIndex, lineNo, lineCount As Integer
            Dim NewSeqNo As Single = 0
            ' Index 0 is skipped, so text before the first "~|" is never stored; if no later line
            ' exists, nothing is inserted, the counter is untouched and "0" is returned.
            For lineIndex = 1 To lines.GetUpperBound(0)
                fields = lines(lineIndex).Split(us)
                ' The counter is taken once, on the first data line: PartListNo 41 in BusInfo
                ' becomes 42, and all lines of this call are saved under 42.
                If lineIndex = 1 Then
                    If Me.EditRec(rsBusInfo) = False Then
                        Throw New Exception("Error-Edit " & rsBusInfo.Name & "-" & errorMessage)
                    End If
                    NewSeqNo = CSng(Val(rsBusInfo.Fields("PartListNo").Value & "") + 1)
                    rsBusInfo.Fields("PartListNo").Value = NewSeqNo
                    If Me.UpdateRec(rsBusInfo) = False Then
                        Throw New Exception("Error-Update " & rsBusInfo.Name & "-" & errorMessage)
                    End If
                End If
                ' Each line needs at least 19 fields, indices 0 to 18; a shorter line raises an
                ' index error, which rolls back the whole list including the counter increment.
                lineNo = CInt(Val(fields(0))) 'Line No
                custCode = Trim(fields(1))
                add1 = Trim(fields(2))
                add2 = Trim(fields(3))
                add3 = Trim(fields(4))
                pRef = fields(5)
                refOrder = Trim(fields(6))
                phCode = fields(7)
                pItem = fields(8)
                pDec1 = fields(9)
                pDec2 = fields(10)
                pbCode = fields(11)
                sQty = CSng(Val(fields(12)))
                sRefPrice = Val(fields(13))
                sPrice = Val(fields(14))
                sNett = Val(fields(15))
                sCost = Val(fields(16))
                supCode = Trim(fields(17))
                custName = Trim(fields(18))
                lineCount = lines.GetUpperBound(0)
                If Me.AddNewRec(rsPartList) = False Then
                    Throw New Exception("Error-EditRec" & rsPartList.Name & "-" & errorMessage)
                End If
                rsPartList.Fields("PartListNo").Value = NewSeqNo
                ' Reference, OrderNo, Supplier and CustomerName are set only from non-empty input,
                ' leaving the table default otherwise; the other columns are always written.
                If pRef > "" Then
                    rsPartList.Fields("Reference").Value = pRef
                End If
                rsPartList.Fields("Lne").Value = lineNo
                rsPartList.Fields("Part").Value = phCode
                rsPartList.Fields("Description").Value = pItem
                rsPartList.Fields("Brand").Value = pDec1
                rsPartList.Fields("BarCode").Value = pDec2
                rsPartList.Fields("SKU").Value = pbCode
                rsPartList.Fields("Qty").Value = sQty
                rsPartList.Fields("Price").Value = sPrice
                rsPartList.Fields("RefPrice").Value = sRefPrice
                rsPartList.Fields("Nett").Value = sNett
                rsPartList.Fields("Cost").Value = sCost
                rsPartList.Fields("Date").Value = pbsDate
                If refOrder > "" Then
                    rsPartList.Fields("OrderNo").Value = refOrder
                End If
                rsPartList.Fields("CustCode").Value = custCode
                rsPartList.Fields("DelAd1").Value = add1
                rsPartList.Fields("DelAd2").Value = add2
                rsPartList.Fields("DelAd3").Value = add3
                ' ReportCode is fixed to "POL" for every row written here.
                rsPartList.Fields("ReportCode").Value = "POL"
                If supCode > "" Then
                    rsPartList.Fields("Supplier").Value = supCode
                End If
                If custName > "" Then
                    rsPartList.Fields("CustomerName").Value = custName
                End If
                If Me.UpdateRec(rsPartList) = False Then
                    Throw New Exception("Error-Update " & rsPartList.Name & "-" & errorMessage)
                End If
            Next
            DBEngine.CommitTrans()
            rsBusInfo.Close()
            rsInfo.Close()
            rsPartList.Close()
            PBS.Close()
            PBO.Close()
            ' Str puts a leading space before positive numbers, which Trim removes, so 42 returns
            ' "42".
            Return Trim(Trim(Str(NewSeqNo)))
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' -1 means BeginTrans ran; errors while opening the databases or reading Info happen
            ' before it and skip Rollback.
            If errLineNo = -1 Then
                DBEngine.Rollback()
            End If
            Return "!" & ex.Message


        End Try
    End Function

    ''' <summary>
    ''' Returns the query result as DX text with an extra contactJSON column, or the "!" error taken
    ''' from either data set name.
    ''' </summary>
    Friend Function getAddContactsArrayDX(strSQL As String,
                                          contactFields As String,
                                          DBLocation As String,
                                          db As String,
                                          Optional SearchBillTo As Boolean = False) As String
        Try
            Dim retvalDX As String = ""
            Dim i As Double = 0
            Dim itmCount As Double = 0

            Dim c1 As Integer = 0
            Dim col As Integer = 0
            Dim searchValue As String
            Dim jsonStr As String = ""
            Dim searchFilter As String = ""
            Dim rowJSON As String = ""
            Dim rowCount As Integer = 0
            Dim sw As New Stopwatch()
            sw.Start()
            Dim ds As DataSet = GetPBSDataDS(strSQL, DBLocation, db, 0, True, "", "", False, "")
            ' GetPBSDataDS signals failure through a DataSetName starting with "!", which is
            ' passed straight back.
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Return ds.DataSetName
            End If
            Dim dt As DataTable = ds.Tables(0)
            dt.Columns.Add("contactJSON", GetType(String))

            ' "custcode," is removed from the caller's list because the contacts query always
            ' selects custcode first.
            contactFields = LCase(contactFields).Replace("custcode,", "")

            Dim sqlContactsStr As String = "Select custcode," & contactFields & " from Contacts order by CustCode"
            sqlContactsStr = "Select custcode," & contactFields & " from Contacts order by CustCode"

            Dim dsc As DataSet = GetPBSDataDS(sqlContactsStr, DBLocation, db, 0, True, "", "", False, "")
            If Mid(dsc.DataSetName, 1, 1) = "!" Then
                Return dsc.DataSetName
            End If
            Dim dtc As DataTable = dsc.Tables(0)

            ' Sorting the contacts view on CustCode is what lets Find search by customer code and
            ' keeps each customer's contacts next to each other.
            Dim dv As DataView = dtc.DefaultView
            dv.Sort = "CustCode"

            For i = 0 To dt.Rows.Count - 1
                ' With SearchBillTo the contacts are looked up by the row's BillTo code instead of
                ' its own CustCode.
                If SearchBillTo = False Then
                    searchValue = dt.Rows(i).Item("CustCode")
                Else
                    searchValue = dt.Rows(i).Item("BillTo")
                End If
                rowCount = 0
                jsonStr = "["
                ' Find returns -1 when the code is absent, leaving contactJSON as "[]"; otherwise
                ' the loop walks forward from the found index and stops at the first row whose
                ' CustCode differs, ignoring case.
                itmCount = dv.Find(searchValue)
                If itmCount > -1 Then
                    For c1 = itmCount To dv.Count - 1
                        If LCase(dv(c1).Item("CustCode")) <> LCase(searchValue) Then Exit For
                        If rowCount > 0 Then
                            jsonStr &= ","
                        End If
                        rowJSON = "{"
                        For col = 0 To dtc.Columns.Count - 1
                            If col > 0 Then
                                rowJSON &= ","
                            End If
                            ' Each contact becomes one object of column-name and value pairs, both
                            ' passed through PBS.fnQ, so two contacts give [{...},{...}].
                            rowJSON &= PBS.fnQ(dtc.Columns(col).ColumnName) & ":" & PBS.fnQ(dv.Item(c1).Item(col))
                        Next
                        rowJSON &= "}"
                        jsonStr &= rowJSON
                        rowCount += 1
                    Next
                End If
                jsonStr &= "]"
                dt.Rows(i).Item("contactJSON") = jsonStr
            Next
            ' A table name of the form "name:n" passes fnVal of the text after the first colon to
            ' CreateDXFromDataTable, e.g. "Customers:25" gives 25; otherwise 0 is passed.
            If dt.TableName.Split(":").Length > 1 Then
                retvalDX = CreateDXFromDataTable(dt, PBS.fnVal(dt.TableName.Split(":")(1)))
            Else
                retvalDX = CreateDXFromDataTable(dt, 0)
            End If

            sw.Stop()


            Return retvalDX
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Reads the AssemblyFileVersion attribute of this assembly; if it is missing an exception is
    ''' thrown rather than a "!" string returned.
    ''' </summary>
    Friend Function GetFileVersion() As String
        Dim info As Assembly = Assembly.GetExecutingAssembly()
        Dim attributes As Object() = info.GetCustomAttributes(False)
        For Each attribute As Attribute In attributes
            If TypeOf attribute Is AssemblyFileVersionAttribute Then
                Dim fileVersionAttribute As AssemblyFileVersionAttribute = DirectCast(attribute, AssemblyFileVersionAttribute)
                Return fileVersionAttribute.Version
            End If
        Next
        Throw New TargetInvocationException(New KeyNotFoundException("!Cannot find 'AssemblyFileVersionAttribute'"))
    End Function

    Friend Function TestVersion(ByVal msg As String) As String
        Return "TestVersion:" & msg
    End Function


    ''' <summary>
    ''' Returns up to maxRecords log lines whose number is at least fromUID, in file order, or "!"
    ''' plus the error.
    ''' </summary>
    Friend Function getPbsPostData(ByVal dbLocation As String, fileName As String, ByVal fromUID As Double, ByVal maxRecords As Integer) As String
        dbLocation = dbLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)

        Try
            Dim lineUID As Double = 0
            Dim recCount As Double = 0
            Dim PBSLogStream As StreamReader = File.OpenText(dbLocation & "/" & fileName)
            Dim logtext As New StringBuilder("")
            Dim textLine As String
            Do While PBSLogStream.Peek() >= 0
                textLine = PBSLogStream.ReadLine()
                ' The number is read from characters 22 to 31, the right-aligned reference that
                ' UpdatePBSDataDX writes after a 16-character timestamp and " PDX "; a line with
                ' no number there counts as 0.
                lineUID = Val(Mid(textLine, 22, 10))
                If lineUID >= fromUID Then
                    recCount += 1
                    ' Reading stops at the first qualifying line past the limit, so with
                    ' maxRecords 100 at most 100 lines are returned even if more follow.
                    If recCount > maxRecords Then
                        Exit Do
                    End If
                    logtext.AppendLine(textLine)
                End If
            Loop
            PBSLogStream.Close()
            Return logtext.ToString
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' A missing file returns an empty string rather than a "!" error, so callers cannot tell it
    ''' from an empty file.
    ''' </summary>
    Friend Function getFileData(ByVal folderName As String, fileName As String) As String
        Try
            folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            If File.Exists(folderName & "/" & fileName) = False Then
                Return ""
            End If
            Dim fileData As String = File.ReadAllText(folderName & "/" & fileName)
            Return (fileData)
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Serves one chunk of a file, up to bufferLen bytes starting at startPos and optionally
    ''' compressed, with errors returned as ASCII bytes beginning with "!".
    ''' </summary>
    Friend Function getbinarydata(ByVal foldername As String, filename As String, startPos As Double, bufferLen As Double, Optional compressData As Boolean = False) As Byte()

        Try
            foldername = foldername.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            If File.Exists(foldername & "/" & filename) = False Then
                Return System.Text.Encoding.ASCII.GetBytes("!File not found")
            End If
            Dim byteCount As Double
            Dim byteData() As Byte
            Dim returnData() As Byte

            ' FileShare.ReadWrite lets the chunk be read while another process still has the file
            ' open for writing.
            Using binaryStream As New System.IO.FileStream(foldername & "/" & filename,
                                System.IO.FileMode.Open,
                                System.IO.FileAccess.Read,
                                System.IO.FileShare.ReadWrite)
                ReDim byteData(bufferLen - 1)
                binaryStream.Seek(startPos, SeekOrigin.Begin)
                byteCount = binaryStream.Read(byteData, 0, bufferLen)
                If compressData = True Then
                    ' The buffer is trimmed to the bytes actually read before compressing, so a
                    ' short final chunk carries no padding; e.g. a 10,000-byte file read at 8192
                    ' with bufferLen 4096 yields 1808 bytes.
                    If byteCount < bufferLen Then
                        ReDim Preserve byteData(byteCount - 1)
                    End If
                    byteData = CompressByteArrayData(byteData)
                    byteCount = byteData.Length
                End If
                binaryStream.Close()
                binaryStream.Dispose()
            End Using
            ' After compression byteCount is the compressed length; a read of zero bytes, as at or
            ' past the end of the file, returns "!No Data" instead of an empty array.
            If byteCount > 0 Then
                ReDim Preserve byteData(byteCount - 1)
                returnData = byteData
            Else
                byteData = System.Text.Encoding.ASCII.GetBytes("!No Data")
                returnData = byteData
            End If

            Return returnData
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return System.Text.Encoding.ASCII.GetBytes("!" & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Copies one chunk from a local or remote file into the same offset of a destination file and
    ''' returns the number of bytes written, so calls with successive startPos values rebuild the
    ''' whole file.
    ''' </summary>
    Friend Function appendBinarydata(ByVal serverIP As String,
                                     fromFolderName As String,
                                     fromFileName As String,
                                     toFolderName As String,
                                     toFileName As String,
                                     startPos As Double,
                                     bufferLen As Double, Optional compressData As Boolean = False) As String
        Dim byteCount As Double = bufferLen
        Dim fileData As Byte() = Nothing
        Dim returnData As String = ""
        Dim postData As String = ""

        Try
            If serverIP > "" Then
                Dim server As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
                postData = "f=getbinarydata&folder=" & fromFolderName & "&filename=" & fromFileName &
                           "&startPos=" & startPos & "&bufferLen=" & bufferLen &
                           "&compressData=" & compressData
                ' The HTTP call runs on a task so the wait can be bounded at 90 seconds; Wait does
                ' not cancel the task, so on timeout it keeps running while this method throws.
                Dim getdataAction = Sub()
                                        fileData = ReadHTTPPostBinary(server, postData) : returnData = System.Text.Encoding.ASCII.GetString(fileData)
                                    End Sub
                Dim task1 As Task = Task.Run(getdataAction)
                If task1.Wait(TimeSpan.FromMilliseconds(90000)) = False Then
                    Throw New Exception("No response from Server...")
                End If
            Else
                fileData = getbinarydata(fromFolderName, fromFileName, startPos, bufferLen, compressData)
                returnData = System.Text.Encoding.ASCII.GetString(fileData)
            End If
            ' Errors are detected by decoding the bytes as ASCII and checking for a leading "!",
            ' the form getbinarydata uses on failure.
            If Mid(returnData, 1, 1) = "!" Then
                Throw New Exception(returnData)
            End If
            ' Decompression follows the same compressData flag that was sent with the request,
            ' since the sending side compressed the chunk.
            If compressData = True Then
                fileData = DecompressByteArrayData(fileData)
            End If
            If Directory.Exists(toFolderName) = False Then
                Directory.CreateDirectory(toFolderName)
            End If

            byteCount = fileData.Length
            ' OpenOrCreate does not truncate, so bytes written by earlier chunks are kept; the
            ' Seek places this chunk at startPos and extends the file when needed.
            Using binaryStream As New FileStream(toFolderName & "/" & toFileName,
                                    FileMode.OpenOrCreate,
                                    FileAccess.Write, FileShare.ReadWrite)
                Using bw As New BinaryWriter(binaryStream)
                    bw.Seek(CInt(startPos), SeekOrigin.Begin)
                    bw.Write(fileData, 0, byteCount)

                End Using
            End Using
            Return Trim(Str(fileData.Length))
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds a zip of the files in remoteFolder matching the remoteFiles pattern and returns its
    ''' bytes; errors come back as "!" plus at most 60 characters of the message.
    ''' </summary>
    Friend Function zipcopy(ByVal remoteFolder As String, ByVal remoteFiles As String, ByVal LocalFolder As String, ByVal zipfilename As String) As Byte()
        remoteFolder = remoteFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        LocalFolder = LocalFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory)

        Dim sss As String = ""
        ' The file list is taken before any old zip is deleted, so it can include the zip's own
        ' name; the loop below skips that name, comparing without case.
        Dim fileList As String() = Directory.GetFiles(remoteFolder, remoteFiles)

        Try
            If File.Exists(remoteFolder & "/" & zipfilename) Then
                sss = "Deleting:" & remoteFolder & "\" & zipfilename
                File.Delete(remoteFolder & "/" & zipfilename)
            End If
            ' sss records the current step and its path so the error log shows where the failure
            ' happened.
            sss = "Opening:" & remoteFolder & "\" & zipfilename

            Using zip As ZipArchive = ZipFile.Open(remoteFolder & "/" & zipfilename, ZipArchiveMode.Create)
                For Each fileName As String In fileList
                    sss = "Creating:" & fileName & "-" & Path.GetFileName(fileName)
                    If Not String.Equals(Path.GetFileName(fileName), zipfilename, StringComparison.OrdinalIgnoreCase) Then zip.CreateEntryFromFile(fileName, Path.GetFileName(fileName))
                Next
            End Using

            sss = "ReadAllBytes:" & remoteFolder & "\" & zipfilename
            Dim zipContents As Byte() = File.ReadAllBytes(remoteFolder & "/" & zipfilename)

            Return zipContents
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, sss & ":" & ex.Message)
            Return System.Text.Encoding.ASCII.GetBytes("!" & Mid(ex.Message, 1, 60))
        End Try

    End Function
    ''' <summary>
    ''' Fetches a zip built by zipcopy, locally or from the server, saves it as
    ''' LocalFolder/zipFileName and optionally extracts it; returns "Success:" plus the byte count,
    ''' or "!" plus the error.
    ''' </summary>
    Friend Function zipcopyextract(ByVal serverIP As String,
                                   ByVal remoteFolder As String,
                                   ByVal remoteFiles As String,
                                   ByVal LocalFolder As String,
                                   ByVal zipFileName As String,
                                   extractYN As Boolean) As String
        Dim zipContents As Byte() = Nothing
        Dim returnStr As String = ""
        Dim postData As String = ""

        Try
            If serverIP > "" Then
                Dim server As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
                postData = "f=zipcopy&remoteFolder=" & remoteFolder &
                           "&remoteFiles=" & remoteFiles &
                           "&localFolder=" & LocalFolder &
                           "&zipfilename=" & zipFileName
                Dim getdataAction = Sub()
                                        zipContents = ReadHTTPPostBinary(server, postData)
                                    End Sub
                Dim task1 As Task = Task.Run(getdataAction)
                ' The remote request is bounded at 60 seconds; on timeout the method fails with
                ' "No response from Server...".
                If task1.Wait(TimeSpan.FromMilliseconds(60000)) = False Then
                    Throw New Exception("No response from Server...")
                End If
            Else
                zipContents = zipcopy(remoteFolder, remoteFiles, LocalFolder, zipFileName)
            End If
            ' Only short replies are checked as text: zipcopy's error bytes are "!" plus at most
            ' 60 characters, well under 1024, so any larger reply is taken as zip data.
            If zipContents.Length < 1024 Then
                returnStr = System.Text.Encoding.ASCII.GetString(zipContents)
                If Mid(returnStr, 1, 1) = "!" Then
                    Throw New Exception(returnStr)
                End If
            End If
            ' Any existing local zip of that name is replaced.
            If File.Exists(LocalFolder & "/" & zipFileName) = True Then
                File.Delete(LocalFolder & "/" & zipFileName)
            End If
            File.WriteAllBytes(LocalFolder & "/" & zipFileName, zipContents)
            If extractYN = True Then
                Using zip As ZipArchive = ZipFile.Open(LocalFolder & "/" & zipFileName, ZipArchiveMode.Read)
                    For Each entry As ZipArchiveEntry In zip.Entries
                        ' Entries are extracted by file name only, flattening any folders in the
                        ' archive into LocalFolder and overwriting existing files.
                        entry.ExtractToFile(LocalFolder & "/" & Path.GetFileName(entry.FullName), True)
                    Next
                End Using
            End If
            Return "Success:" & Trim(Str(zipContents.Length))
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

End Class
