' Maintains files in the database folder and updates the settings tables Info, PbsInfo, BusInfo
' and GLInfo. Access database files are scrambled and restored by reversing their leading bytes
' and swapping the extension. updateFileData writes text into a folder, guarded by IsInsideFolder,
' and getRemoteFunction posts a keyed parameter string to a remote page over HTTP.
' updateInfoFields picks one of three routes: forwarding to a remote server, passing to
' updateInfoFieldsSQL for SQL connections, or editing pbs.mdb through DAO. On the DAO route it
' also increments BusInfo.LastPostingUID and appends a PBSPost.LOG line. Caught failures are
' logged and returned as strings beginning "!".
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography

Partial Public Class WelriNia


    ''' <summary>
    ''' Reverses the order of the file's first 4194304 bytes (4 × 1024 × 1024) in place, then
    ''' renames name.mdb to name.edb; bytes beyond that block are untouched. Reversal is its own
    ''' inverse, so decryptDatabase runs the same steps with the extensions swapped. The parameters
    ''' are untyped, so foldername.Replace is late-bound.
    ''' </summary>
    Friend Function encryptDatabase(ByVal foldername, ByVal filename) As String
        foldername = foldername.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)

        Try

            Dim rBytes As Double = 0
            Dim toEncrypt As String = ""
            Dim blockSize As Double = 4194304
            Dim blockOffset As Double = 0

            If Not File.Exists(foldername & "\" & filename) Then Throw New Exception(foldername & "\" & filename & " Not found...")
            ' The whole new name is lowercased, so "Shop.MDB" becomes "shop.edb". The checks that
            ' follow reject names without ".mdb" and refuse an existing target, so no file is
            ' overwritten.
            Dim filenameNew As String = LCase(filename).replace(".mdb", ".edb")
            If InStr(LCase(filename), ".mdb") = 0 Then Throw New Exception("filename To encrypt must have an .mdb extension...")
            If File.Exists(foldername & "\" & filenameNew) Then Throw New Exception(foldername & "\" & filenameNew & " already exists In this folder...")

            Using fsString As New FileStream(foldername & "\" & filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

                ' The buffer is always the full block size, whatever the file length.
                Dim ByteBuffer(CInt(blockSize - 1)) As Byte
                fsString.Seek(CLng(blockOffset), SeekOrigin.Begin)
                ' A single Read may return fewer bytes than requested, and only the rBytes
                ' actually read are reversed and written back. For example, a 3-byte file 01 02 03
                ' becomes 03 02 01.
                rBytes = fsString.Read(ByteBuffer, 0, CInt(blockSize))

                Array.Reverse(ByteBuffer, 0, CInt(rBytes))

                fsString.Seek(0, SeekOrigin.Begin)
                fsString.Write(ByteBuffer, 0, CInt(rBytes))
                fsString.Flush()
                ' The stream is closed before File.Move because an open handle would block the
                ' rename. The Dispose at End Using then has nothing left to release.
                fsString.Close()
                fsString.Dispose()

                File.Move(foldername & "\" & filename, foldername & "\" & filenameNew)

            End Using
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Undoes encryptDatabase: reversing the same leading block again restores the original bytes,
    ''' then name.edb is renamed to the lowercased name.mdb.
    ''' </summary>
    Friend Function decryptDatabase(ByVal foldername, ByVal filename) As String
        foldername = foldername.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)
        Try

            Dim rBytes As Double = 0
            Dim toEncrypt As String = ""
            Dim blockSize As Double = 4194304
            Dim blockOffset As Double = 0

            If Not File.Exists(foldername & "\" & filename) Then Throw New Exception(foldername & "\" & filename & " Not found...")
            Dim filenameNew As String = LCase(filename).replace(".edb", ".mdb")
            ' Only names containing ".edb" are accepted, and an existing .mdb of the same name
            ' stops the operation before any byte is changed.
            If InStr(LCase(filename), ".edb") = 0 Then Throw New Exception("filename To decrypt must have an .edb extension")
            If File.Exists(foldername & "\" & filenameNew) Then Throw New Exception(foldername & "\" & filenameNew & " already exists In this folder...")

            Using fsString As New FileStream(foldername & "\" & filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

                Dim ByteBuffer(CInt(blockSize - 1)) As Byte
                fsString.Seek(CLng(blockOffset), SeekOrigin.Begin)
                rBytes = fsString.Read(ByteBuffer, 0, CInt(blockSize))

                Array.Reverse(ByteBuffer, 0, CInt(rBytes))

                fsString.Seek(0, SeekOrigin.Begin)
                fsString.Write(ByteBuffer, 0, CInt(rBytes))
                fsString.Flush()
                fsString.Close()
                fsString.Dispose()

                File.Move(foldername & "\" & filename, foldername & "\" & filenameNew)

            End Using
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Replaces folderName\fileName with fileData, after checking that the name resolves inside the
    ''' folder. "./" maps to the application base directory.
    ''' </summary>
    Friend Function updateFileData(folderName As String, fileName As String, fileData As String) As String
        Try
            folderName = folderName.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory)

            If Not IsInsideFolder(folderName, fileName) Then Throw New Exception(fileName & " is not a valid file name...")

            ' The old file is deleted first, so the CreateNew open below does not fail on an
            ' existing file.
            If File.Exists(folderName & "\" & fileName) Then File.Delete(folderName & "\" & fileName)
            ' "^" becomes "&" and "`" becomes "<" before the text is written.
            fileData = fileData.Replace("^", "&").Replace("`", "<")
            Using newFile As IO.FileStream = New IO.FileStream(folderName & "\" & fileName, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
                ' StreamWriter without an encoding writes UTF-8 without a byte order mark.
                Dim newWriter As IO.StreamWriter = New IO.StreamWriter(newFile)

                newWriter.Write(fileData)
                newWriter.Flush()
                newWriter.Close()

            End Using
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Both paths are normalized with GetFullPath, so ".." segments are resolved before comparing,
    ''' and case is ignored. The target must start with the folder path plus "\" and be longer than
    ''' it. For folder C:\d, "x.txt" gives C:\d\x.txt (accepted), "..\x.txt" gives C:\x.txt
    ''' (rejected), and "." gives C:\d\ itself (rejected for equal length).
    ''' </summary>
    Private Function IsInsideFolder(folderName As String, fileName As String) As Boolean
        If String.IsNullOrEmpty(fileName) Then Return False
        Dim baseFull As String = Path.GetFullPath(folderName & "\")
        Dim targetFull As String = Path.GetFullPath(folderName & "\" & fileName)
        Return targetFull.Length > baseFull.Length AndAlso targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function getRemoteFunction(serverIP As String, param As String) As String
        ' setProtocol's result for serverIP is prefixed to the fixed page path.
        Dim peachOnlineServer As String = setProtocol(serverIP) & "/peachonline/peachonlineserver.aspx"
        Dim returnData As String = ""
        param = fnPOLKey(param)

        ' These ServicePointManager settings are static, so they apply to every later HTTP request
        ' in the process, not only this one.
        ServicePointManager.Expect100Continue = True
        ServicePointManager.SecurityProtocol = 3072

        Try
            Using WebClient As New System.Net.WebClient
                ' With Proxy set to Nothing, the request goes directly to the server and ignores
                ' any system proxy.
                WebClient.Proxy = Nothing
                WebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

                ' The body is ASCII-encoded, so non-ASCII characters in param are sent as "?". The
                ' response is decoded the same way.
                Dim dataToPost As Byte() = System.Text.Encoding.ASCII.GetBytes(param)
                Dim response As Byte() = WebClient.UploadData(New Uri(peachOnlineServer), "POST", dataToPost)
                returnData = System.Text.Encoding.ASCII.GetString(response)
                Return returnData

            End Using

        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message

        End Try

    End Function


    ''' <summary>
    ''' Updates settings fields from a DX table whose rows carry TableName, FieldName and
    ''' FieldValue. The route is chosen in order: a remote server if remoteServerIP is non-empty,
    ''' the SQL path if dbLocation is a SQL connection, otherwise the Access pbs.mdb through DAO.
    ''' </summary>
    Friend Function updateInfoFields(dbLocation As String, dxInfo As String, remoteServerIP As String, Optional suppressLogFile As Boolean = False) As String
        If remoteServerIP > "" Then
            ' Parameter values are concatenated as given, and the forwarded serverIP is empty.
            Dim params As String = "f=updateInfoFields&dbLocation=" & dbLocation &
                    "&dxInfo=" & dxInfo &
                    "&serverIP=" & ""
            params = fnPOLKey(params)
            Return getServerDataDX(remoteServerIP, params)
        End If


        If isSQLConnection(dbLocation, "") Then Return updateInfoFieldsSQL(dbLocation, dxInfo)

        Dim dbPBS As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' "^" is turned back into "&" and "`" into "<" before the DX text is parsed.
            dxInfo = dxInfo.Replace("^", "&").Replace("`", "<")
            Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsBusInfo As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsPBSInfo As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsGLInfo As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim tbl1 As New DataTable
            Dim dv As DataView

            ' BusInfo is opened before the table blocks because it is edited again afterwards for
            ' LastPostingUID, even when no businfo rows were sent.
            dbPBS = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            rsBusInfo = dbPBS.OpenRecordset("BusInfo")

            tbl1 = CreateDataTableFromDX(dxInfo)

            Dim c As Integer
            Dim fieldName As String
            Dim fieldValue As String
            Dim tbl As String

            dv = tbl1.DefaultView
            ' RowFilter string comparison follows the DataTable's CaseSensitive setting, which is
            ' false by default, so "Info" rows match too. All of a table's rows are written into
            ' the single record the recordset opens on.
            dv.RowFilter = "tablename = 'info'"
            If dv.Count > 0 Then
                rs = dbPBS.OpenRecordset("Info")
                If EditRec(rs) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)

                For c = 0 To dv.Count - 1
                    fieldName = dv(c)("FieldName") & ""
                    fieldValue = dv(c)("FieldValue") & ""
                    tbl = LCase(dv(c)("TableName") & "")

                    ' Fields are handled by DAO type code: 1 goes through fnTrue, 2 to 7 through
                    ' Val ("12.5" gives 12.5, "abc" gives 0), 8 is a date, and 10 is text with
                    ' empty stored as Null. Fields of any other type are left unchanged. A field
                    ' name missing from the table throws, and tables updated earlier in the call
                    ' keep their changes.
                    If rs.Fields(fieldName).Type = 1 Then rs.Fields(fieldName).Value = fnTrue(fieldValue)
                    If rs.Fields(fieldName).Type > 1 And rs.Fields(fieldName).Type < 8 Then rs.Fields(fieldName).Value = Val(fieldValue)
                    If rs.Fields(fieldName).Type = 8 Then
                        Dim d As Date
                        ' For Info dates, the exact dd/MM/yyyy pattern is tried first with the
                        ' invariant culture. Any other non-empty string falls back to CDate with
                        ' the current culture, and an empty value becomes Null.
                        If Not Date.TryParseExact(fieldValue, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, d) And fieldValue > "" Then d = CDate(fieldValue)
                        If fieldValue > "" Then
                            rs.Fields(fieldName).Value = d
                        Else
                            rs.Fields(fieldName).Value = dbnull.value
                        End If
                    End If
                    If rs.Fields(fieldName).Type = 10 Then
                        If fieldValue = "" Then
                            rs.Fields(fieldName).Value = dbnull.value
                        Else
                            rs.Fields(fieldName).Value = fieldValue
                        End If
                    End If
                Next

                If UpdateRec(rs) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                rs.Close()
            End If

            dv = tbl1.DefaultView
            dv.RowFilter = "tablename = 'pbsinfo'"
            If dv.Count > 0 Then
                rsPBSInfo = dbPBS.OpenRecordset("PbsInfo")
                If EditRec(rsPBSInfo) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)

                For c = 0 To dv.Count - 1
                    fieldName = dv(c)("FieldName") & ""
                    fieldValue = dv(c)("FieldValue") & ""
                    tbl = LCase(dv(c)("TableName") & "")

                    If rsPBSInfo.Fields(fieldName).Type = 1 Then rsPBSInfo.Fields(fieldName).Value = fnTrue(fieldValue)
                    If rsPBSInfo.Fields(fieldName).Type > 1 And rsPBSInfo.Fields(fieldName).Type < 8 Then rsPBSInfo.Fields(fieldName).Value = Val(fieldValue)
                    If rsPBSInfo.Fields(fieldName).Type = 8 Then
                        Dim d As Date
                        ' PbsInfo, BusInfo and GLInfo dates go straight through CDate with the
                        ' current culture, with no dd/MM/yyyy attempt first.
                        If fieldValue > "" Then d = CDate(fieldValue)
                        If fieldValue > "" Then
                            rsPBSInfo.Fields(fieldName).Value = d
                        Else
                            rsPBSInfo.Fields(fieldName).Value = dbnull.value
                        End If
                    End If
                    If rsPBSInfo.Fields(fieldName).Type = 10 Then
                        If fieldValue = "" Then
                            rsPBSInfo.Fields(fieldName).Value = dbnull.value
                        Else
                            rsPBSInfo.Fields(fieldName).Value = fieldValue
                        End If
                    End If
                Next

                If UpdateRec(rsPBSInfo) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                rsPBSInfo.Close()
            End If


            dv = tbl1.DefaultView
            dv.RowFilter = "tablename = 'businfo'"
            If dv.Count > 0 Then
                If EditRec(rsBusInfo) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)

                For c = 0 To dv.Count - 1
                    fieldName = dv(c)("FieldName") & ""
                    fieldValue = dv(c)("FieldValue") & ""
                    tbl = LCase(dv(c)("TableName") & "")

                    If rsBusInfo.Fields(fieldName).Type = 1 Then rsBusInfo.Fields(fieldName).Value = fnTrue(fieldValue)
                    If rsBusInfo.Fields(fieldName).Type > 1 And rsBusInfo.Fields(fieldName).Type < 8 Then rsBusInfo.Fields(fieldName).Value = Val(fieldValue)
                    If rsBusInfo.Fields(fieldName).Type = 8 Then
                        Dim d As Date
                        If fieldValue > "" Then d = CDate(fieldValue)
                        If fieldValue > "" Then
                            rsBusInfo.Fields(fieldName).Value = d
                        Else
                            rsBusInfo.Fields(fieldName).Value = dbnull.value
                        End If
                    End If
                    If rsBusInfo.Fields(fieldName).Type = 10 Then
                        If fieldValue = "" Then
                            rsBusInfo.Fields(fieldName).Value = dbnull.value
                        Else
                            rsBusInfo.Fields(fieldName).Value = fieldValue
                        End If
                    End If
                Next

                ' rsBusInfo stays open after this update, because it is edited once more below.
                If UpdateRec(rsBusInfo) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
            End If

            dv = tbl1.DefaultView
            dv.RowFilter = "tablename = 'glinfo'"
            If dv.Count > 0 Then
                rsGLInfo = dbPBS.OpenRecordset("GLInfo")
                If EditRec(rsGLInfo) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)

                For c = 0 To dv.Count - 1
                    fieldName = dv(c)("FieldName") & ""
                    fieldValue = dv(c)("FieldValue") & ""
                    tbl = LCase(dv(c)("TableName") & "")

                    If rsGLInfo.Fields(fieldName).Type = 1 Then rsGLInfo.Fields(fieldName).Value = fnTrue(fieldValue)
                    If rsGLInfo.Fields(fieldName).Type > 1 And rsGLInfo.Fields(fieldName).Type < 8 Then rsGLInfo.Fields(fieldName).Value = Val(fieldValue)
                    If rsGLInfo.Fields(fieldName).Type = 8 Then
                        Dim d As Date
                        If fieldValue > "" Then d = CDate(fieldValue)
                        If fieldValue > "" Then
                            rsGLInfo.Fields(fieldName).Value = d
                        Else
                            rsGLInfo.Fields(fieldName).Value = dbnull.value
                        End If
                    End If
                    If rsGLInfo.Fields(fieldName).Type = 10 Then
                        If fieldValue = "" Then
                            rsGLInfo.Fields(fieldName).Value = dbnull.value
                        Else
                            rsGLInfo.Fields(fieldName).Value = fieldValue
                        End If
                    End If
                Next

                If UpdateRec(rsGLInfo) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                rsGLInfo.Close()
            End If

            ' Every successful local update increments LastPostingUID. For example, 41 becomes 42,
            ' and an empty value counts as 0 and becomes 1.
            Dim lastPostingUID As Double = 0
            If EditRec(rsBusInfo) = False Then Throw New Exception("Error EditRec BusInfo - " & errorMessage)
            rsBusInfo.Fields("LastPostingUID").Value = CDbl(Val(rsBusInfo.Fields("LastPostingUID").Value & "")) + 1
            lastPostingUID = rsBusInfo.Fields("LastPostingUID").Value
            If UpdateRec(rsBusInfo) = False Then Throw New Exception("Error UpdateRec BusInfo - " & errorMessage)
            rsBusInfo.Close()
            dbPBS.Close()


            If Not suppressLogFile Then


                ' Str adds a leading space for positive numbers, RSet right-aligns the result in
                ' 10 characters, and LSet pads "DX" to 11, giving fixed-width columns in the log
                ' line.
                Dim pid As String = RSet(Str(lastPostingUID), 10)
                Dim err As String = LSet("DX", 11)
                Dim cj2 As String = dxInfo
                ' The log is opened in Append mode with sharing, so each call adds one line. CR
                ' and LF are stripped from the DX text so the entry stays on a single line.
                Using newFile As IO.FileStream = New IO.FileStream(dbLocation & "\PBSPost.LOG", System.IO.FileMode.Append, System.IO.FileAccess.Write, IO.FileShare.ReadWrite)
                    Dim newWriter As IO.StreamWriter = New IO.StreamWriter(newFile)
                    newWriter.WriteLine(Now.ToString("dd/MM/yyyy HH:mm") & " PIX " & pid & " " & err & " " & (cj2.Replace(vbCr, "").Replace(vbLf, "")))
                    newWriter.Flush()
                    newWriter.Close()
                End Using
            End If

            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' closeDB releases the DAO database on failure; recordsets already updated before the
            ' error keep their changes.
            closeDB(dbPBS)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Turns each table's rows into a one-record DX string and passes it to UpdatePBSDataSQLDX. For
    ''' example, info rows Name=Acme and Phone=123 give "RecordCount~_Name~_Phone~|1~_Acme~_123".
    ''' Unlike the DAO path, it neither increments LastPostingUID nor writes PBSPost.LOG.
    ''' </summary>
    Friend Function updateInfoFieldsSQL(dbLocation As String, dxInfo As String) As String
        Try
            dxInfo = dxInfo.Replace("^", "&").Replace("`", "<")
            Dim tbl1 As New DataTable, i As Integer, fieldName As String, fieldValue As String, tbl As String
            tbl1 = CreateDataTableFromDX(dxInfo)

            Dim dv As DataView = tbl1.DefaultView
            Dim a As String, b As String, sqlExec As String
            ' Tables are processed in this fixed order, and a table with no rows in the DX input
            ' is skipped.
            For Each infoTable As String In {"info", "pbsinfo", "businfo", "glinfo"}
                dv.RowFilter = "tablename = '" & infoTable & "'"
                If dv.Count > 0 Then
                    a = "RecordCount"
                    b = "1"
                    For i = 0 To dv.Count - 1
                        fieldName = dv(i)("FieldName") & ""
                        fieldValue = dv(i)("FieldValue") & ""
                        tbl = LCase(dv(i)("TableName") & "")
                        a = a & "~_" & fieldName
                        b = b & "~_" & fieldValue
                    Next
                    sqlExec = a & "~|" & b
                    Dim resp As String = UpdatePBSDataSQLDX(sqlExec, infoTable, dbLocation)
                    ' Processing stops at the first table whose update response begins "!", and
                    ' tables already processed keep their changes.
                    If Mid(resp, 1, 1) = "!" Then Throw New Exception(resp)

                End If
            Next

            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

End Class
