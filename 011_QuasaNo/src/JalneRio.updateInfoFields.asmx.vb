' Reads and writes the single-record settings tables of an Access database through DAO, and
' downloads and unpacks files for the service. getInfoFields and updateInfoFields exchange
' settings as DX text, built from and parsed into DataTables by CreateDXFromDataTable and
' CreateDataTableFromDX. When a remote server IP is given, they pass the request on through
' fnPOLKey and getServerDataDX instead of opening the database. Most functions log failures
' through PBS.LogError and return the message prefixed with "!" rather than throwing; they return
' "Success" or the requested data otherwise. CopyRemoteFile relies on extractZipFile, and both map
' a "./" prefix to the application base directory.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports System.IO.Ports
Imports System.Math
Imports System.Xml.XPath
Imports System.Web
Imports System.Web.Mail.SmtpMail
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.OleDb
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO.Compression
Imports Microsoft.Reporting.WebForms


Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Writes each DX row's FieldValue into the named field of the Info, PbsInfo, BusInfo or GLInfo
    ''' table, converting the text by the field's DAO type. It then bumps BusInfo.LastPostingUID and
    ''' appends the DX text to PBSPost.LOG in the database folder.
    ''' </summary>
    Friend Function updateInfoFields(ByVal dbLocation As String, ByVal dxInfo As String, ByVal remoteServerIP As String, Optional ByVal suppressLogFile As Boolean = False) As String
        ' The string comparison is true for any non-empty IP. The remote reply is returned
        ' unchanged, and serverIP is sent empty.
        If remoteServerIP > "" Then
            Dim getParams As String
            getParams = "f=updateInfoFields&dbLocation=" & dbLocation & "&dxInfo=" & dxInfo & "&serverIP="
            getParams = fnPOLKey(getParams)
            updateInfoFields = getServerDataDX(remoteServerIP, getParams)
            Exit Function
        End If
        Dim DBX As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            ' Maps ^ back to & and ` back to <. Because dxInfo is reassigned here, the log line
            ' written later also holds the mapped text.
            dxInfo = dxInfo.Replace("^", "&").Replace("`", "<")
            Dim DT As New DataTable
            Dim rsBusInfo As Microsoft.Office.Interop.Access.Dao.Recordset
            ' BusInfo is opened here for every call, not only when BusInfo rows exist, because the
            ' posting UID step near the end always needs it.
            DBX = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            rsBusInfo = DBX.OpenRecordset("BusInfo")
            DT = CreateDataTableFromDX(dxInfo)
            Dim DV As DataView
            DV = DT.DefaultView
            Dim rsWrk As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsWrk2 As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim rsWrk4 As Microsoft.Office.Interop.Access.Dao.Recordset
            Dim fldName, fldValue, tblName As String
            Dim DateVal As Date, blankField As Boolean
            Dim xI As Integer
            ' Each table block edits only the record its recordset is positioned on after opening,
            ' so these tables are treated as holding one row. DX rows for any other table name are
            ' ignored.
            DV.RowFilter = "tablename = 'info'"
            If DV.Count > 0 Then
                rsWrk = DBX.OpenRecordset("Info")
                If EditRec(rsWrk) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                For xI = 0 To DV.Count - 1
                    ' Appending "" turns a DBNull cell into an empty string. A FieldName that the
                    ' table lacks makes Fields() throw, which ends the whole call with "!".
                    fldName = DV(xI)("FieldName") & ""
                    fldValue = DV(xI)("FieldValue") & ""
                    tblName = LCase(DV(xI)("TableName") & "")
                    ' These are DAO type codes: 1 is Boolean, 2 to 7 are the numeric types, 8 is
                    ' Date and 10 is Text. Fields of any other type, such as memo, are left
                    ' unchanged.
                    If rsWrk.Fields(fldName).Type = 1 Then  'a boolean
                        rsWrk.Fields(fldName).Value = PBS.fnTrue(fldValue)
                    End If
                    If rsWrk.Fields(fldName).Type > 1 And rsWrk.Fields(fldName).Type < 8 Then  'a number
                        ' Val reads the leading number and uses "." as the decimal point. For
                        ' example, "12.5kg" gives 12.5, and a blank value gives 0 rather than
                        ' Null.
                        rsWrk.Fields(fldName).Value = Val(fldValue)
                    End If
                    If rsWrk.Fields(fldName).Type = 8 Then  'a date
                        ' Info dates are first parsed exactly as dd/MM/yyyy in the invariant
                        ' culture, so the day always comes first whatever the server culture is.
                        ' Only if that fails does IsDate/CDate apply the server culture; text that
                        ' neither accepts stores Null.
                        If Date.TryParseExact(fldValue, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, DateVal) Then
                            rsWrk.Fields(fldName).Value = DateVal
                        ElseIf IsDate(fldValue) = True Then
                            DateVal = CDate(fldValue)
                            rsWrk.Fields(fldName).Value = DateVal
                        Else
                            rsWrk.Fields(fldName).Value = System.DBNull.Value
                        End If
                    End If
                    If rsWrk.Fields(fldName).Type = 10 Then  'a text field
                        ' An empty string is stored as Null rather than as a zero-length text
                        ' value.
                        blankField = (fldValue = "")
                        If blankField Then
                            rsWrk.Fields(fldName).Value = System.DBNull.Value
                        Else
                            rsWrk.Fields(fldName).Value = fldValue
                        End If
                    End If
                Next
                ' UpdateRec commits this table at once, before the other tables are processed.
                If UpdateRec(rsWrk) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                rsWrk.Close()
            End If
            DV = DT.DefaultView
            DV.RowFilter = "tablename = 'pbsinfo'"
            If DV.Count > 0 Then
                rsWrk2 = DBX.OpenRecordset("PbsInfo")
                If EditRec(rsWrk2) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                For xI = 0 To DV.Count - 1
                    fldName = DV(xI)("FieldName") & ""
                    fldValue = DV(xI)("FieldValue") & ""
                    tblName = LCase(DV(xI)("TableName") & "")
                    If rsWrk2.Fields(fldName).Type = 1 Then  'a boolean
                        rsWrk2.Fields(fldName).Value = PBS.fnTrue(fldValue)
                    End If
                    If rsWrk2.Fields(fldName).Type > 1 And rsWrk2.Fields(fldName).Type < 8 Then  'a number
                        rsWrk2.Fields(fldName).Value = Val(fldValue)
                    End If
                    If rsWrk2.Fields(fldName).Type = 8 Then  'a date
                        ' Unlike the Info block, dates here go straight to IsDate/CDate in the
                        ' server culture, so a day-first string can be read differently than it is
                        ' for Info.
                        If IsDate(fldValue) = True Then
                            DateVal = CDate(fldValue)
                            rsWrk2.Fields(fldName).Value = DateVal
                        Else
                            rsWrk2.Fields(fldName).Value = System.DBNull.Value
                        End If
                    End If
                    If rsWrk2.Fields(fldName).Type = 10 Then  'a text field
                        blankField = (fldValue = "")
                        If blankField Then
                            rsWrk2.Fields(fldName).Value = System.DBNull.Value
                        Else
                            rsWrk2.Fields(fldName).Value = fldValue
                        End If
                    End If
                Next
                If UpdateRec(rsWrk2) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                rsWrk2.Close()
            End If

            DV = DT.DefaultView
            DV.RowFilter = "tablename = 'businfo'"
            If DV.Count > 0 Then
                ' rsBusInfo stays open after this update, because the posting UID step below edits
                ' the same record again.
                If EditRec(rsBusInfo) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                For xI = 0 To DV.Count - 1
                    fldName = DV(xI)("FieldName") & ""
                    fldValue = DV(xI)("FieldValue") & ""
                    tblName = LCase(DV(xI)("TableName") & "")
                    If rsBusInfo.Fields(fldName).Type = 1 Then  'a boolean
                        rsBusInfo.Fields(fldName).Value = PBS.fnTrue(fldValue)
                    End If
                    If rsBusInfo.Fields(fldName).Type > 1 And rsBusInfo.Fields(fldName).Type < 8 Then  'a number
                        rsBusInfo.Fields(fldName).Value = Val(fldValue)
                    End If
                    If rsBusInfo.Fields(fldName).Type = 8 Then  'a date
                        If IsDate(fldValue) = True Then
                            DateVal = CDate(fldValue)
                            rsBusInfo.Fields(fldName).Value = DateVal
                        Else
                            rsBusInfo.Fields(fldName).Value = System.DBNull.Value
                        End If
                    End If
                    If rsBusInfo.Fields(fldName).Type = 10 Then  'a text field
                        blankField = (fldValue = "")
                        If blankField Then
                            rsBusInfo.Fields(fldName).Value = System.DBNull.Value
                        Else
                            rsBusInfo.Fields(fldName).Value = fldValue
                        End If
                    End If
                Next
                If UpdateRec(rsBusInfo) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
            End If
            DV = DT.DefaultView
            DV.RowFilter = "tablename = 'glinfo'"
            If DV.Count > 0 Then
                ' GLInfo is written here, but getInfoFields never reads it.
                rsWrk4 = DBX.OpenRecordset("GLInfo")
                If EditRec(rsWrk4) = False Then Throw New Exception("Error EditRec Info - " & errorMessage)
                For xI = 0 To DV.Count - 1
                    fldName = DV(xI)("FieldName") & ""
                    fldValue = DV(xI)("FieldValue") & ""
                    tblName = LCase(DV(xI)("TableName") & "")
                    If rsWrk4.Fields(fldName).Type = 1 Then  'a boolean
                        rsWrk4.Fields(fldName).Value = PBS.fnTrue(fldValue)
                    End If
                    If rsWrk4.Fields(fldName).Type > 1 And rsWrk4.Fields(fldName).Type < 8 Then  'a number
                        rsWrk4.Fields(fldName).Value = Val(fldValue)
                    End If
                    If rsWrk4.Fields(fldName).Type = 8 Then  'a date
                        If IsDate(fldValue) = True Then
                            DateVal = CDate(fldValue)
                            rsWrk4.Fields(fldName).Value = DateVal
                        Else
                            rsWrk4.Fields(fldName).Value = System.DBNull.Value
                        End If
                    End If
                    If rsWrk4.Fields(fldName).Type = 10 Then  'a text field
                        blankField = (fldValue = "")
                        If blankField Then
                            rsWrk4.Fields(fldName).Value = System.DBNull.Value
                        Else
                            rsWrk4.Fields(fldName).Value = fldValue
                        End If
                    End If
                Next
                If UpdateRec(rsWrk4) = False Then Throw New Exception("Error UpdateRec Info - " & errorMessage)
                rsWrk4.Close()
            End If

            ' This step runs on every local call, even when the DX text had no rows for any of the
            ' four tables.
            Dim busPostUid As Double
            busPostUid = 0
            If EditRec(rsBusInfo) = False Then Throw New Exception("Error EditRec BusInfo - " & errorMessage)
            ' Val of the value & "" treats a Null UID as 0. For example, a stored 41 becomes 42,
            ' and Null becomes 1. busPostUid takes the new value before UpdateRec commits it.
            rsBusInfo.Fields("LastPostingUID").Value = Val(rsBusInfo.Fields("LastPostingUID").Value & "") + 1
            busPostUid = rsBusInfo.Fields("LastPostingUID").Value
            If UpdateRec(rsBusInfo) = False Then Throw New Exception("Error UpdateRec BusInfo - " & errorMessage)
            rsBusInfo.Close()
            DBX.Close()
            ' Logging is skipped when the caller asks for it or when the shared
            ' processingPBSPostLog flag is set.
            If suppressLogFile = False And processingPBSPostLog = False Then
                Dim retString, retCmd, retValue As String
                ' Str(42) gives " 42", with a space for the sign, and RSet pads it on the left to
                ' 10 characters. LSet pads "DX" on the right to 11, so the columns of each log
                ' line line up.
                retValue = RSet(Str(busPostUid), 10)
                retCmd = LSet("DX", 11)
                retString = dxInfo
                ' Append mode creates the log if it is missing. ReadWrite sharing lets other
                ' handles read or write the file while this line is written.
                Using myFileStream As New System.IO.FileStream(dbLocation & "\PBSPost.LOG", System.IO.FileMode.Append, IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
                    Dim fSWriter As New System.IO.StreamWriter(myFileStream)
                    ' CR and LF are removed from the DX text so that each posting takes exactly
                    ' one log line.
                    fSWriter.WriteLine(Now.ToString("dd/MM/yyyy HH:mm") & " PIX " & retValue & " " & retCmd & " " & retString.Replace(vbCr, "").Replace(vbLf, ""))
                    fSWriter.Flush()
                    fSWriter.Close()
                End Using
            End If
            updateInfoFields = "Success"
        Catch ex As Exception
            ' No transaction wraps the steps, so tables committed before a failure keep their
            ' changes. closeDB may receive Nothing when opening the database failed.
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(DBX)
            updateInfoFields = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns DX text that lists every SetupOpt option from pbz.mdb, in Category, SortOrder and
    ''' Description order. Each option is joined to the table, type, size and current value of the
    ''' pbs.mdb field named in its dataField column.
    ''' </summary>
    Friend Function getInfoFields(ByVal dbLocation As String, ByVal remoteServerIP As String) As String
        If remoteServerIP > "" Then
            Dim getParams As String
            getParams = "f=getInfoFields&dbLocation=" & dbLocation & "&serverIP="
            getParams = fnPOLKey(getParams)
            getInfoFields = getServerDataDX(remoteServerIP, getParams)
            Exit Function
        End If

        Dim ds As New DataSet
        Dim DBX As Microsoft.Office.Interop.Access.Dao.Database
        Try
            Dim sqlString As String
            Dim DT, FT As DataTable
            Dim recCount As Integer
            Dim created As String
            created = ""
            recCount = 0
            sqlString = "Select * from SetupOpt order by Category,SortOrder,Description"
            ' GetPBSDataDS reports failure through a DataSetName that begins with "!", and that
            ' name becomes the exception message.
            ds = GetPBSDataDS(sqlString, "\pbsvb", "pbz.mdb", 0, True, "", "", False, "")
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            DT = ds.Tables(0)
            ' These columns are filled from the matching field below. NewFieldValue is seeded with
            ' the current value.
            DT.Columns.Add("TableName")
            DT.Columns.Add("FieldName")
            DT.Columns.Add("FieldType")
            DT.Columns.Add("FieldSize")
            DT.Columns.Add("FieldValue")
            DT.Columns.Add("NewFieldValue")
            FT = New DataTable
            FT.Columns.Add("TableName")
            FT.Columns.Add("FieldName")
            FT.Columns.Add("FieldType")
            FT.Columns.Add("FieldSize")
            FT.Columns.Add("FieldValue")

            created = "Recordcount ~_Table~_Name~_Type ~_Value"

            Dim rsInfo, rsPBSInfo, rsBusInfo As Microsoft.Office.Interop.Access.Dao.Recordset
            DBX = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            rsInfo = DBX.OpenRecordset("Info")
            rsPBSInfo = DBX.OpenRecordset("PbsInfo")
            rsBusInfo = DBX.OpenRecordset("Businfo")
            Dim field As Microsoft.Office.Interop.Access.Dao.Field
            Dim nrow As DataRow
            ' Field names and metadata come from the TableDefs, and the values come from the
            ' record each recordset is positioned on. Only Info, PbsInfo and BusInfo are read.
            For Each field In DBX.TableDefs("Info").Fields
                nrow = FT.NewRow
                nrow("TableName") = "Info"
                nrow("FieldName") = field.Name
                nrow("FieldType") = field.Type
                nrow("FieldSize") = field.Size
                ' Only Info dates are formatted as dd/MM/yyyy, which is the exact format
                ' updateInfoFields tries first for Info. Invalid or Null Info dates are passed
                ' through as they are.
                If field.Type = 8 Then  'date field - format only valid dates
                    If IsDate(rsInfo.Fields(field.Name).Value) = True Then
                        nrow("FieldValue") = Format(rsInfo.Fields(field.Name).Value, "dd/MM/yyyy")
                    Else
                        nrow("FieldValue") = rsInfo.Fields(field.Name).Value
                    End If
                Else
                    nrow("FieldValue") = rsInfo.Fields(field.Name).Value
                End If
                FT.Rows.Add(nrow)
            Next
            For Each field In DBX.TableDefs("PBSInfo").Fields
                nrow = FT.NewRow
                nrow("TableName") = "PbsInfo"
                nrow("FieldName") = field.Name
                nrow("FieldType") = field.Type
                nrow("FieldSize") = field.Size
                nrow("FieldValue") = rsPBSInfo.Fields(field.Name).Value
                FT.Rows.Add(nrow)
            Next
            For Each field In DBX.TableDefs("BusInfo").Fields
                nrow = FT.NewRow
                nrow("TableName") = "BusInfo"
                nrow("FieldName") = field.Name
                nrow("FieldType") = field.Type
                nrow("FieldSize") = field.Size
                nrow("FieldValue") = rsBusInfo.Fields(field.Name).Value
                FT.Rows.Add(nrow)
            Next
            rsInfo.Close()
            rsPBSInfo.Close()
            rsBusInfo.Close()
            DBX.Close()

            Dim fvDV As DataView
            Dim fvPos, xpos1 As Integer
            fvDV = FT.DefaultView
            ' Find requires the view to be sorted on its key. Because the key is FieldName alone,
            ' a name present in several tables matches just one row, with no regard to the table.
            fvDV.Sort = "FieldName"
            fvPos = 0
            For xpos1 = 0 To DT.Rows.Count - 1
                ' Find returns the row index of a match in the sorted view, or -1 if there is
                ' none.
                fvPos = fvDV.Find(DT.Rows(xpos1)("dataField"))
                If fvPos > -1 Then
                    DT.Rows(xpos1)("TableName") = fvDV(fvPos)("TableName")
                    DT.Rows(xpos1)("FieldName") = fvDV(fvPos)("FieldName")
                    DT.Rows(xpos1)("FieldType") = fvDV(fvPos)("FieldType")
                    DT.Rows(xpos1)("FieldSize") = fvDV(fvPos)("FieldSize")
                    DT.Rows(xpos1)("FieldValue") = fvDV(fvPos)("FieldValue")
                    DT.Rows(xpos1)("NewFieldValue") = fvDV(fvPos)("FieldValue")
                Else
                    ' One SetupOpt row whose dataField matches no field fails the whole call,
                    ' which returns "!<name> not found...".
                    Throw New Exception(DT.Rows(xpos1)("dataField") & " not found...")
                End If
            Next

            created = CreateDXFromDataTable(DT, 0)
            getInfoFields = created

        Catch e As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, e.Message)
            ' DBX is still unassigned when the failure happens before the database is opened, for
            ' example when the SetupOpt query fails.
            closeDB(DBX)
            getInfoFields = "!" & e.Message
        End Try
    End Function

    ''' <summary>
    ''' Downloads WebURI into folderName and, if extractToFolder is non-blank, unzips the download
    ''' there through extractZipFile.
    ''' </summary>
    Friend Function CopyRemoteFile(ByVal WebURI As String, ByVal folderName As String, ByVal extractToFolder As String) As String
        Try
            ' Replace swaps every "./" in the path, not only a leading one, for the base
            ' directory.
            folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            extractToFolder = extractToFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory)

            Dim Webclient As New WebClient

            Dim downloadFileName As String
            ' LastIndexOf is 0-based and Mid is 1-based, so adding 2 starts just after the last
            ' slash, and at most 100 characters are taken. For example, "a/b/setup.zip" has its
            ' last slash at index 3, so Mid starts at 5 and gives "setup.zip". With no slash the
            ' whole URI is used.
            downloadFileName = Mid(WebURI, WebURI.LastIndexOf("/") + 2, 100)
            Webclient.DownloadFile(WebURI, folderName & "\" & downloadFileName)
            If Trim(extractToFolder) > "" Then
                ' An extraction error is returned as its own "!" text, and the downloaded file is
                ' left in folderName.
                Dim res As String = extractZipFile(folderName & "\" & downloadFileName, extractToFolder, "")
                If Mid(res, 1, 1) = "!" Then
                    Return res
                End If
            End If
            CopyRemoteFile = "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            CopyRemoteFile = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Has no error handling, so failures reach the caller. The declared return type is Object,
    ''' holding a yyyy/MM/dd HH:mm string that sorts correctly as text.
    ''' </summary>
    Friend Function getFileDate(ByVal folderName As String, ByVal fileName As String)
        folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        ' GetLastWriteTime does not throw for a missing file; it returns the earliest file time
        ' instead.
        Dim writeTime As String = IO.File.GetLastWriteTime(folderName & "\" & fileName).ToString("yyyy/MM/dd HH:mm")
        Return writeTime
    End Function

    Friend Function extractZipFile(ByVal zipPath As String, ByVal extractPath As String, Optional password As String = "") As String
        Try
            zipPath = zipPath.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            extractPath = extractPath.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            If System.IO.File.Exists(zipPath) = False Then
                Return "! Zip File not found..."
            End If
            ' A blank extractPath means the current directory. The trailing separator keeps the
            ' prefix test below from accepting a sibling folder, such as "out2" when the root is
            ' "out".
            Dim extractRoot As String = Path.GetFullPath(If(String.IsNullOrEmpty(extractPath), ".", extractPath))
            If Not extractRoot.EndsWith(Path.DirectorySeparatorChar.ToString()) Then extractRoot &= Path.DirectorySeparatorChar
            Dim archive As ZipArchive = ZipFile.OpenRead(zipPath)
            Using archive
                For Each entry As ZipArchiveEntry In archive.Entries
                    ' GetFullPath resolves ".." in entry names, so the StartsWith test sees the
                    ' real target folder. One outside entry aborts the whole extraction, and files
                    ' already written stay in place.
                    Dim entrypath As String = Path.GetFullPath(Path.Combine(extractRoot, entry.FullName))
                    If Not entrypath.StartsWith(extractRoot, StringComparison.OrdinalIgnoreCase) Then
                        Throw New IOException("Zip entry " & entry.FullName & " is outside the extract folder")
                    End If
                    Dim dirpath As String = System.IO.Path.GetDirectoryName(entrypath) '-- e.g. subdir1\subdir2
                    If Not Directory.Exists(dirpath) Then System.IO.Directory.CreateDirectory(dirpath)
                    Dim filename As String = System.IO.Path.GetFileName(entrypath)
                    ' Directory entries end in a separator and give an empty file name, so only
                    ' their folder is created. Existing files are overwritten.
                    If String.IsNullOrEmpty(filename) = False Then '-- be ready for having empty directories
                        entry.ExtractToFile(entrypath, True)
                    End If
                Next
            End Using
            Return "Success"
        Catch ex As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            extractZipFile = "!" & ex.Message
        End Try
    End Function

End Class
