' Server-side helpers for PBS Access databases: reading setup field values, downloading and
' unzipping files, and copying tables, indexes and UID columns from one database into another.
' getInfoFields either forwards the request to a remote server or matches the SetupOpt definitions
' from pbz.mdb against the live values of the Info, PbsInfo and BusInfo tables. The schema helpers
' open both databases through DBEngine with the shared dbPwd, compare table and index names
' case-insensitively, and handle the UID index with CREATE INDEX instead of copying it. Functions
' with a Catch block log the failure and return "!" plus the message, so callers test only the
' first character.
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Web.Script.Serialization
Imports CodeCapix.ExcelXml
Imports GemBox
Imports Microsoft.Reporting.WebForms

Partial Public Class WelriNia

    ''' <summary>
    ''' When remoteServerIP is set, the request is rebuilt as a command string with serverIP left
    ''' empty, passed through fnPOLKey, and the remote server's answer is returned as it arrives.
    ''' </summary>
    Friend Function getInfoFields(ByVal dbLocation As String, ByVal remoteServerIP As String) As String

        Dim ds As DataSet
        Dim dbRW, fDB, bDB As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim dCmd, sql As String

        If remoteServerIP > "" Then
            dCmd = "f=getInfoFields&dbLocation=" & dbLocation & "&serverIP=" & ""
            dCmd = fnPOLKey(dCmd)

            Return getServerDataDX(remoteServerIP, dCmd)

        Else
            ds = New DataSet()

            Try

                Dim dx, dc, resp As String
                Dim iRec As Integer

                dx = ""
                iRec = 0

                ' get setup options in DX format
                sql = "Select * from SetupOpt order by Category,SortOrder,Description"
                ' The SetupOpt definitions come from pbz.mdb under "\pbsvb", ordered by Category,
                ' SortOrder and Description. That order is the order of the returned rows.
                ds = GetPBSDataDS(sql, "\pbsvb", "pbz.mdb", 0, True, "", "", False, "")


                ' GetPBSDataDS reports failure through a DataSetName starting with "!", which is
                ' turned into an exception here so it reaches the Catch block.
                If Mid(ds.DataSetName, 1, 1) = "!" Then
                    Throw New System.Exception(ds.DataSetName)
                End If

                Dim setupDT As DataTable = ds.Tables(0)
                ' These columns are filled from the matching live field. NewFieldValue starts
                ' equal to FieldValue.
                setupDT.Columns.Add("TableName")
                setupDT.Columns.Add("FieldName")
                setupDT.Columns.Add("FieldType")
                setupDT.Columns.Add("FieldSize")
                setupDT.Columns.Add("FieldValue")
                setupDT.Columns.Add("NewFieldValue")

                ' Holds one row per field across all three settings tables, each row carrying the
                ' value from that table's current record.
                Dim dfDT As New DataTable
                dfDT.Columns.Add("TableName")
                dfDT.Columns.Add("FieldName")
                dfDT.Columns.Add("FieldType")
                dfDT.Columns.Add("FieldSize")
                dfDT.Columns.Add("FieldValue")

                dc = "Recordcount ~_Table~_Name~_Type ~_Value"

                ' Opened writable, unlike the read-only open in getGIPricesDX.
                Dim fDBE = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
                Try

                fDB = fDBE.OpenRecordset("Info")
                bDB = fDBE.OpenRecordset("PbsInfo")
                dbRW = fDBE.OpenRecordset("Businfo")

                ' The field list comes from the table definition, and each value is read from the
                ' recordset's current record, which is the first record since the recordset has
                ' not been moved.
                For Each f As Microsoft.Office.Interop.Access.Dao.Field In fDBE.TableDefs("Info").Fields

                    Dim dr As DataRow = dfDT.NewRow()
                    dr("TableName") = "Info"
                    dr("FieldName") = f.Name
                    dr("FieldType") = f.Type
                    dr("FieldSize") = f.Size
                    ' Dates are written day-first whatever the server culture. A Null or non-date
                    ' value is stored as read.
                    If f.Type = 8 Then  ' date field
                        If IsDate(fDB.Fields(f.Name).Value) Then
                            dr("FieldValue") = Format(fDB.Fields(f.Name).Value, "dd/MM/yyyy")
                        Else
                            dr("FieldValue") = fDB.Fields(f.Name).Value
                        End If
                    Else
                        dr("FieldValue") = fDB.Fields(f.Name).Value
                    End If
                    dfDT.Rows.Add(dr)
                Next

                For Each f As Microsoft.Office.Interop.Access.Dao.Field In fDBE.TableDefs("PBSInfo").Fields
                    Dim dr As DataRow = dfDT.NewRow()
                    dr("TableName") = "PbsInfo"
                    dr("FieldName") = f.Name
                    dr("FieldType") = f.Type
                    dr("FieldSize") = f.Size
                    dr("FieldValue") = bDB.Fields(f.Name).Value
                    dfDT.Rows.Add(dr)
                Next

                For Each f As Microsoft.Office.Interop.Access.Dao.Field In fDBE.TableDefs("BusInfo").Fields
                    Dim dr As DataRow = dfDT.NewRow()
                    dr("TableName") = "BusInfo"
                    dr("FieldName") = f.Name
                    dr("FieldType") = f.Type
                    dr("FieldSize") = f.Size
                    dr("FieldValue") = dbRW.Fields(f.Name).Value
                    dfDT.Rows.Add(dr)
                Next

                Finally
                ' The Finally block releases the recordsets and the database even when a field
                ' read fails. The exception still reaches the outer Catch.
                closeRS(fDB)
                closeRS(bDB)
                closeRS(dbRW)
                fDBE.Close()
                End Try


                Dim dv As DataView = dfDT.DefaultView
                ' Sorting on FieldName is what lets Find search that column. If two tables share a
                ' field name, only one of those rows can ever be matched.
                dv.Sort = "FieldName"

                Dim dfRec As Integer = 0

                For i As Integer = 0 To setupDT.Rows.Count - 1
                    ' Find returns -1 when no field has that name. Any SetupOpt row naming a
                    ' missing field fails the whole call with "<name> not found...".
                    dfRec = dv.Find(setupDT.Rows(i)("dataField"))
                    If dfRec > -1 Then
                        setupDT.Rows(i)("TableName") = dv(dfRec)("TableName")
                        setupDT.Rows(i)("FieldName") = dv(dfRec)("FieldName")
                        setupDT.Rows(i)("FieldType") = dv(dfRec)("FieldType")
                        setupDT.Rows(i)("FieldSize") = dv(dfRec)("FieldSize")
                        setupDT.Rows(i)("FieldValue") = dv(dfRec)("FieldValue")
                        setupDT.Rows(i)("NewFieldValue") = dv(dfRec)("FieldValue")
                    Else
                        Throw New System.Exception((setupDT.Rows(i)("dataField") & " not found..."))

                    End If
                Next

                resp = CreateDXFromDataTable(setupDT, 0)

                Return resp

            Catch ex As System.Exception
                PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
                Return "!" & ex.Message
            End Try

        End If
    End Function


    Friend Function CopyRemoteFile(ByVal WebURI As String, ByVal folderName As String, ByVal extractToFolder As String) As String

        Try
            ' Replace changes every "./" in the string, not just a leading one.
            folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            extractToFolder = extractToFolder.Replace("./", AppDomain.CurrentDomain.BaseDirectory)

            Dim _WC As New WebClient
            Dim fn As String
            ' LastIndexOf is zero-based and Mid is one-based, so adding 2 starts just after the
            ' last "/". A URI ending "/files/update.zip" gives "update.zip", capped at 100
            ' characters.
            fn = Mid(WebURI, WebURI.LastIndexOf("/") + 2, 100)

            _WC.DownloadFile(WebURI, folderName & "\" & fn)

            ' Extraction is optional. An extraction failure is returned as is, but the downloaded
            ' file stays in folderName.
            If Trim(extractToFolder) > "" Then
                Dim r As String = extractZipFile(folderName & "\" & fn, extractToFolder)
                If Mid(r, 1, 1) = "!" Then
                    Return r
                End If
            End If

            Return "Success"

        Catch ex As System.Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message

        End Try

    End Function

    ''' <summary>
    ''' The time is formatted year first, so values sort correctly as text. With no error handling
    ''' here, an invalid path raises to the caller instead of returning "!".
    ''' </summary>
    Friend Function getFileDate(ByVal folderName As String, ByVal fileName As String)

        folderName = folderName.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
        Dim h As String = System.IO.File.GetLastWriteTime(folderName & "\" & fileName).ToString("yyyy/MM/dd HH:mm")

        Return h

    End Function

    Friend Function extractZipFile(ByVal zipPath As String, ByVal extractPath As String, Optional ByVal password As String = "") As String
        Try

            zipPath = zipPath.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
            extractPath = extractPath.Replace("./", AppDomain.CurrentDomain.BaseDirectory)

            Dim sourceFileName, targetFileName As String

            If Not File.Exists(zipPath) Then
                Return "! Zip File not found..."
            End If

            ' An empty extractPath means the current directory. The trailing separator makes the
            ' prefix check below reject sibling folders: with root "out\", an entry resolving into
            ' "out2\" does not match.
            Dim extractRoot As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(extractPath), ".", extractPath))
            If Not extractRoot.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                extractRoot &= IO.Path.DirectorySeparatorChar
            End If

            Using archive As ZipArchive = ZipFile.OpenRead(zipPath)

                For Each tf As ZipArchiveEntry In archive.Entries

                    ' GetFullPath resolves ".." segments, so an entry such as "../x.txt" resolves
                    ' outside the root and aborts the whole extraction. Entries already extracted
                    ' remain on disk.
                    targetFileName = IO.Path.GetFullPath(IO.Path.Combine(extractRoot, tf.FullName))
                    If Not targetFileName.StartsWith(extractRoot, StringComparison.OrdinalIgnoreCase) Then
                        Throw New IOException("Zip entry is outside the extract folder: " & tf.FullName)
                    End If
                    ' Parent folders are created for each entry, so nested paths extract even when
                    ' the archive lists no separate directory entries.
                    Dim f_or_d = IO.Path.GetDirectoryName(targetFileName)
                    ' Determine whether the directory exists.
                    If Not (Directory.Exists(f_or_d)) Then
                        Directory.CreateDirectory(f_or_d)
                    End If

                    ' Directory entries resolve to an empty file name and are skipped. File
                    ' entries overwrite any existing file.
                    sourceFileName = IO.Path.GetFileName(targetFileName)

                    If Not String.IsNullOrEmpty(sourceFileName) Then
                        tf.ExtractToFile(targetFileName, True)
                    End If
                Next
            End Using

            Return "Success"

        Catch ex As System.Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message

        End Try
    End Function

    ''' <summary>
    ''' For each source table whose name does not start with "MS", indexes missing from the
    ''' same-named destination table are added, except UID. Only fromDB goes through setDBLcn; toDB
    ''' is opened as given.
    ''' </summary>
    Friend Function CreatePBSIndexes(ByVal fromDB As String, ByVal toDB As String) As String

        Try

            Dim DBsrc As Microsoft.Office.Interop.Access.Dao.Database
            Dim DBdest As Microsoft.Office.Interop.Access.Dao.Database
            Dim DBdestIdx As Microsoft.Office.Interop.Access.Dao.Index

            Dim td, idxfrom, idxTo As String
            Dim tdCount, idxFromCount, idxToCount As Integer
            Dim idxFound As Boolean
            Dim idxExists As Integer

            DBsrc = DBEngine.OpenDatabase(setDBLcn(fromDB), False, False, ";pwd=" & dbPwd)
            DBdest = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)
            Try

            tdCount = DBsrc.TableDefs.Count - 1

            For idx = 0 To tdCount
                td = DBsrc.TableDefs(idx).Name
                If UCase(Mid(td, 1, 2)) <> "MS" Then

                    idxFromCount = DBsrc.TableDefs(idx).Indexes.Count - 1
                    idxToCount = DBdest.TableDefs(td).Indexes.Count

                    ' This by-name count is the one the index loop below uses.
                    idxFromCount = DBsrc.TableDefs(td).Indexes.Count

                    idxExists = 0

                    For j = 0 To idxFromCount - 1
                        idxFound = False
                        idxfrom = DBsrc.TableDefs(td).Indexes(j).Name

                        ' The destination list is counted before any appends, and names are
                        ' compared case-insensitively.
                        For k As Integer = 0 To idxToCount - 1
                            If UCase(DBdest.TableDefs(td).Indexes(k).Name) = UCase(idxfrom) Then
                                idxFound = True
                            End If
                        Next

                        If Not idxFound Then
                            ' UID is left out here because the other helpers create it with CREATE
                            ' INDEX.
                            If UCase(DBsrc.TableDefs(td).Indexes(j).Name) <> "UID" Then
                                idxExists = idxExists + 1
                                DBdestIdx = New Microsoft.Office.Interop.Access.Dao.Index
                                DBdestIdx.Name = DBsrc.TableDefs(td).Indexes(j).Name
                                ' The new index reuses the source index's field list and its
                                ' Unique flag.
                                DBdestIdx.Fields = DBsrc.TableDefs(td).Indexes(j).Fields
                                DBdestIdx.Unique = DBsrc.TableDefs(td).Indexes(j).Unique
                                DBdest.TableDefs(td).Indexes.Append(DBdestIdx)

                            End If
                        End If
                    Next
                End If
            Next

            Finally
                ' Indexes appended before a failure remain in the destination, since both
                ' databases are closed without undoing anything.
                DBdest.Close()
                DBsrc.Close()
            End Try

            Return "Success"

        Catch ex As System.Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Works like CreatePBSIndexes but only for the listed tables, and it also creates a UID index
    ''' on each.
    ''' </summary>
    Friend Function CreatePBSTableIndexes(ByVal fromDB As String, ByVal toDB As String, ByVal tableName As String) As String

        Try

            Dim DBsrc As Microsoft.Office.Interop.Access.Dao.Database
            Dim DBdest As Microsoft.Office.Interop.Access.Dao.Database
            Dim DBdestIdx As Microsoft.Office.Interop.Access.Dao.Index

            Dim td, idxfrom, idxTo As String
            Dim idxFromCount, idxToCount As Integer
            Dim idxFound As Boolean
            Dim idxExists As Integer


            DBsrc = DBEngine.OpenDatabase(fromDB, False, False, ";pwd=" & dbPwd)
            DBdest = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)
            Try

            Dim delim As String = Chr(149)
            Dim delim2 As String = Chr(151)
            Dim delim3 As String = Chr(155)

            ' tableName arrives encoded. "~~" is replaced before "~_", so "~~_" decodes as the
            ' first delimiter followed by "_". After the split, "~|" separates table names, as in
            ' "Product~|Customer".
            tableName = tableName.Replace("^", "&").Replace("`", "<")
            tableName = tableName.Replace("~~", delim)
            tableName = tableName.Replace("~_", delim2)
            tableName = tableName.Replace("~|", delim3)

            Dim tb As String() = tableName.Split(delim3)
            For Each td In tb
                ' Both counts are taken before the UID index is created, so a new UID index is not
                ' in the comparison list; UID is excluded from copying anyway.
                idxFromCount = DBsrc.TableDefs(td).Indexes.Count
                idxToCount = DBdest.TableDefs(td).Indexes.Count

                ' Tables whose name contains "info" get no UID index. For the others, any failure,
                ' such as the index already existing, is ignored so copying continues.
                If InStr(LCase(td), "info") = 0 Then
                    Try
                        DBdest.Execute("CREATE INDEX UID ON [" & Replace(td, "]", "") & "] (UID)")
                    Catch e As Exception

                    End Try
                End If

                For j = 0 To idxFromCount - 1
                    idxFound = False
                    idxfrom = DBsrc.TableDefs(td).Indexes(j).Name

                    For k As Integer = 0 To idxToCount - 1
                        If UCase(DBdest.TableDefs(td).Indexes(k).Name) = UCase(idxfrom) Then
                            idxFound = True
                        End If
                    Next

                    If Not idxFound Then
                        If UCase(DBsrc.TableDefs(td).Indexes(j).Name) <> "UID" Then
                            DBdestIdx = New Microsoft.Office.Interop.Access.Dao.Index
                            DBdestIdx.Name = DBsrc.TableDefs(td).Indexes(j).Name
                            DBdestIdx.Fields = DBsrc.TableDefs(td).Indexes(j).Fields
                            DBdestIdx.Unique = DBsrc.TableDefs(td).Indexes(j).Unique
                            DBdest.TableDefs(td).Indexes.Append(DBdestIdx)
                        Else

                        End If

                    End If
                Next


            Next

            Finally
                DBdest.Close()
                DBsrc.Close()
            End Try

            Return "Success"

        Catch ex As System.Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Copies one named index. For UID it runs CREATE INDEX and ignores errors; any other name must
    ''' exist on the source table, or the call returns "!".
    ''' </summary>
    Friend Function CreatePBSTableIndex(ByVal fromDB As String, ByVal toDB As String, ByVal tableName As String, ByVal indexName As String) As String

        Try

            Dim DBsrc As Microsoft.Office.Interop.Access.Dao.Database
            Dim DBdest As Microsoft.Office.Interop.Access.Dao.Database
            Dim DBdestIdx As Microsoft.Office.Interop.Access.Dao.Index

            DBsrc = DBEngine.OpenDatabase(fromDB, False, False, ";pwd=" & dbPwd)
            DBdest = DBEngine.OpenDatabase(toDB, False, False, ";pwd=" & dbPwd)
            Try

            If UCase(indexName) = "UID" Then
                Try
                    DBdest.Execute("CREATE INDEX UID ON [" & Replace(tableName, "]", "") & "] (UID)")
                Catch e As Exception

                End Try
            Else
                DBdestIdx = New Microsoft.Office.Interop.Access.Dao.Index
                DBdestIdx.Name = DBsrc.TableDefs(tableName).Indexes(indexName).Name
                DBdestIdx.Fields = DBsrc.TableDefs(tableName).Indexes(indexName).Fields
                DBdestIdx.Unique = DBsrc.TableDefs(tableName).Indexes(indexName).Unique
                DBdest.TableDefs(tableName).Indexes.Append(DBdestIdx)
            End If

            Finally
                DBdest.Close()
                DBsrc.Close()
            End Try

            Return "Success"

        Catch ex As System.Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Each non-"MS" source table missing from the destination is created by a SELECT INTO … IN
    ''' query run on the source, which copies its columns and rows.
    ''' </summary>
    Friend Function CreatePBSTables(ByVal fromdb As String, ByVal todb As String) As String

        Try

            Dim dbsrc, dbdest As Microsoft.Office.Interop.Access.Dao.Database
            Dim iTdFrom, iTdTo As Integer
            Dim tnFrom, tnTo, sqlQry As String
            Dim tnFound As Boolean


            dbsrc = DBEngine.OpenDatabase(fromdb, False, False, ";pwd=" & dbPwd)
            dbdest = DBEngine.OpenDatabase(todb, False, False, ";pwd=" & dbPwd)

            iTdFrom = dbsrc.TableDefs.Count - 1
            iTdTo = dbdest.TableDefs.Count - 1

            For i As Integer = 0 To iTdFrom

                tnFound = False
                tnFrom = dbsrc.TableDefs(i).Name
                If UCase(Mid(tnFrom, 1, 2)) <> "MS" Then
                    For idx As Integer = 0 To iTdTo
                        If UCase(dbdest.TableDefs(idx).Name) = UCase(dbsrc.TableDefs(i).Name) Then tnFound = True
                    Next

                    If Not tnFound Then
                        ' Single quotes in the destination path are doubled so the quoted IN
                        ' clause stays intact.
                        sqlQry = "SELECT [" & tnFrom & "].* INTO [" & tnFrom & "] IN '" & Replace(todb, "'", "''") & "' FROM [" & tnFrom & "]"
                        dbsrc.Execute(sqlQry)
                    End If
                End If
            Next

            dbdest.Close()
            dbsrc.Close()

            Return "Success"

        Catch ex As System.Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Works in four passes, reopening the database before each: list tables without a UID field,
    ''' add a UID COUNTER column to them, then list and index the tables without a UID index.
    ''' Reopening means the index pass reads the schema after the columns were added.
    ''' </summary>
    Friend Function CreateTableUIDs(ByVal dbLocation As String, ByVal db As String) As String

        Try

            Dim DBs As Microsoft.Office.Interop.Access.Dao.Database

            Dim iTd As Integer
            Dim tn As String
            Dim tfCount As Integer
            Dim fn, resp As String

            ' The names are stored from slot 1, matching the 1-based loops that read them back.
            Dim tf(200) As String
            Dim addedRows As Integer

            Dim blnFound As Boolean


            DBs = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)

            iTd = DBs.TableDefs.Count - 1

            addedRows = 0
            For i As Integer = 0 To iTd
                tn = UCase(DBs.TableDefs(i).Name)
                ' The name is already uppercased, so the "INFO" test is effectively
                ' case-insensitive. Such tables get neither the column nor the index.
                If UCase(Mid(tn, 1, 2)) <> "MS" And InStr(tn, "INFO") = 0 Then
                    tfCount = DBs.TableDefs(tn).Fields.Count
                    blnFound = False
                    For k As Integer = 0 To tfCount - 1
                        fn = DBs.TableDefs(tn).Fields(k).Name
                        If UCase(fn) = "UID" Then
                            blnFound = True
                        End If
                    Next
                    If Not blnFound Then
                        addedRows = addedRows + 1
                        tf(addedRows) = tn
                    End If
                End If
            Next

            DBs.Close()

            DBs = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)

            For i As Integer = 1 To addedRows
                tn = tf(i)
                Try
                    ' COUNTER gives the new column Access autonumber values for the existing rows.
                    ' Errors are ignored per table so one failure does not stop the rest.
                    DBs.Execute("ALTER TABLE [" & Replace(tn, "]", "") & "] ADD COLUMN UID COUNTER ")
                Catch ex As Exception

                End Try
            Next

            DBs.Close()


            DBs = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)

            addedRows = 0

            ' The table count from the first open is reused, since the ALTER TABLE pass adds no
            ' tables.
            For i As Integer = 0 To iTd
                tn = UCase(DBs.TableDefs(i).Name)
                If UCase(Mid(tn, 1, 2)) <> "MS" And InStr(tn, "INFO") = 0 Then
                    tfCount = DBs.TableDefs(tn).Indexes.Count
                    blnFound = False
                    For k As Integer = 0 To tfCount - 1
                        fn = DBs.TableDefs(tn).Indexes(k).Name
                        If UCase(fn) = "UID" Then
                            blnFound = True
                        End If
                    Next
                    If Not blnFound Then
                        addedRows = addedRows + 1
                        tf(addedRows) = tn
                    End If
                End If
            Next

            DBs.Close()


            DBs = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)

            For i As Integer = 1 To addedRows
                tn = tf(i)
                Try
                    ' A failure here, such as a table whose UID column could not be added, is
                    ' ignored per table and the loop continues.
                    DBs.Execute("CREATE INDEX UID ON [" & Replace(tn, "]", "") & "] (UID)")
                Catch e As Exception

                End Try
            Next

            DBs.Close()

            Return "Success"

        Catch ex As System.Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function

End Class
