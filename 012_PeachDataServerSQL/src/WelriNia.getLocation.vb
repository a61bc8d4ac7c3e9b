' Resolves database folder locations and manages the Access (.mdb, through DAO) and SQL Server
' databases behind this class. It lists table and index names, refreshes working databases from
' their template copies, and decides whether a refresh is needed by comparing Info.LastDate in
' source and target. It also backs up and restores SQL Server databases. Most methods return a
' string in which a leading "!" marks an error message, and RefreshPBS checks for that mark after
' each step. SQL Server work goes through the shared sqldb object, which each method opens, uses
' and closes, closing it again in its catch if it is still open.
Imports System.IO

Partial Public Class WelriNia
    ''' <summary>
    ''' Normalizes a location string. "." becomes the application base directory, and "./a/b"
    ''' becomes base directory plus "a\b". A non-empty value without a backslash has its dots turned
    ''' into backslashes, so "a.b" becomes "a\b\", and it gets a leading "\" when it has no dot, so
    ''' "pbsvb" becomes "\pbsvb\". Empty input falls back to "c:\pbsvb\".
    ''' </summary>
    Private Function getLocation(dblocation As String) As String
        If dblocation = "." Then
            dblocation = AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dblocation, 2) = "./" Then
            dblocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dblocation, 3, Len(dblocation) - 2)
            dblocation = dblocation.Replace("/", "\")
        End If
        ' In VB a string compared with > "" is true only when it is non-empty, so the empty case
        ' drops through to the default below.
        If dblocation > "" And InStr(dblocation, "\") = 0 Then
            If InStr(dblocation, ".") = 0 Then
                dblocation = "\" & dblocation
            End If
            dblocation = dblocation.Replace(".", "\")
        End If
        If dblocation = "" Then
            dblocation = "c:\pbsvb"
        End If
        ' Any value containing "sql" in any letter case is returned without a trailing backslash;
        ' every other value is given exactly one.
        If Right(dblocation, 1) <> "\" And InStr(LCase(dblocation), "sql") = 0 Then
            dblocation = dblocation & "\"
        End If
        Return dblocation
    End Function


    ''' <summary>
    ''' Opens dbLocation\db non-exclusively and read-write with the shared password. Returns the
    ''' table names as one comma-separated string, or "!" plus the message after logging it.
    ''' </summary>
    Friend Function getTableNames(dbLocation As String, db As String) As String
        Try
            Dim dbConn As Microsoft.Office.Interop.Access.Dao.Database = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)
            Dim tdfs As Integer = dbConn.TableDefs.Count
            Dim x As Integer
            Dim r As String = ""
            For x = 0 To tdfs - 1
                ' A comma goes only between names, so a database with no tables yields an empty
                ' string.
                If r > "" Then
                    r = r & ","
                End If
                r = r & dbConn.TableDefs.Item(x).Name
            Next
            dbConn.Close()
            Return r
        Catch e As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            Return "!" & e.Message
        End Try

    End Function

    Friend Function getIndexNames(dbLocation As String, db As String, tableName As String) As String
        ' Declared outside the Try and set to Nothing so the catch block can pass it to closeDB
        ' even when OpenDatabase itself failed.
        Dim dbConn As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            dbConn = DBEngine.OpenDatabase(dbLocation & "\" & db, False, False, ";pwd=" & dbPwd)
            ' An unknown tableName throws here and is returned as a "!" message.
            Dim tableLen As Integer = dbConn.TableDefs(tableName).Indexes.Count
            Dim x As Integer
            Dim r As String = ""
            For x = 0 To tableLen - 1
                If r > "" Then
                    r = r & ","
                End If
                r = r & dbConn.TableDefs(tableName).Indexes.Item(x).Name
            Next
            dbConn.Close()
            Return r
        Catch e As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            closeDB(dbConn)
            Return "!" & e.Message
        End Try

    End Function
    ''' <summary>
    ''' Copies template databases from fromLcn into toLcn: pbz to pbo, pbz to pbs, pbzref to pbsref,
    ''' then myrptz to myrpt. It stops at the first result starting with "!". fromLcn is normalized
    ''' like getLocation, except that an empty value means the base directory, and a trailing
    ''' backslash is ensured before setDBLcn.
    ''' </summary>
    Friend Function RefreshPBS(fromLcn As String, toLcn As String, Optional HistoryYear As Integer = 0) As String
        Dim errMessage As String
        Dim hdbfileName As String

        ' "./" must be expanded before the backslash test below, which would otherwise rewrite
        ' "./x" by replacing its dot.
        If Left(fromLcn, 2) = "./" Then
            fromLcn = AppDomain.CurrentDomain.BaseDirectory & Mid(fromLcn, 3, Len(fromLcn) - 2)
            fromLcn = fromLcn.Replace("/", "\")
        End If
        If fromLcn = "" Then
            fromLcn = AppDomain.CurrentDomain.BaseDirectory
        End If
        If InStr(fromLcn, "\") = 0 Then
            If InStr(fromLcn, ".") = 0 Then
                fromLcn = "\" & fromLcn
            End If
            fromLcn = fromLcn.Replace(".", "\")
        End If
        If Right(fromLcn, 1) <> "\" Then
            fromLcn = fromLcn & "\"
        End If
        fromLcn = setDBLcn(fromLcn)
        ' copy pbz to pbo
        ' copy pbz to pbs
        ' copy pbzref to pbsref
        If HistoryYear > 0 Then
            ' A history copy is made only when toLcn already exists. Str(2023) yields " 2023" with
            ' a leading sign space, which Trim removes, giving "pbst2023.mdb".
            If Directory.Exists(toLcn) Then
                hdbfileName = "pbst" & Trim(Str(HistoryYear)) & ".mdb"
                errMessage = RefreshDB(fromLcn & "pbz.mdb", toLcn & "\" & hdbfileName)
            End If
        End If
        ' Overwrites any result from the history copy, so only the four main refreshes decide the
        ' return value.
        errMessage = RefreshDB(fromLcn & "pbz.mdb", toLcn & "\pbo.mdb")
        If Mid(errMessage, 1, 1) = "!" Then
            Return errMessage
        End If
        errMessage = RefreshDB(fromLcn & "pbz.mdb", toLcn & "\pbs.mdb")
        If Mid(errMessage, 1, 1) = "!" Then
            Return errMessage
        End If
        errMessage = RefreshDB(fromLcn & "pbzref.mdb", toLcn & "\pbsref.mdb")
        If Mid(errMessage, 1, 1) = "!" Then
            Return errMessage
        End If
        errMessage = RefreshDB(fromLcn & "myrptz.mdb", toLcn & "\myrpt.mdb")
        If Mid(errMessage, 1, 1) = "!" Then
            Return errMessage
        End If
        ' When the install carries database\pbz.mdb, it overwrites \pbsvb\pbz.mdb on the current
        ' drive's root. A copy failure is returned as a "!" message even though the refreshes
        ' succeeded.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\database\pbz.mdb") Then
            Try
                File.Copy(AppDomain.CurrentDomain.BaseDirectory & "\database\pbz.mdb", "\pbsvb\pbz.mdb", True)
            Catch e As Exception
                Return "!" & e.Message
            End Try
        End If
        ' On success this is whatever the myrpt refresh returned.
        Return errMessage
    End Function
    ''' <summary>
    ''' Reports "RefreshDB Required" when the LastDate in pbs.mdb's Info table is earlier than the
    ''' one in the source pbz.mdb. Equal or later dates give "No RefreshDB Required", and any error
    ''' gives "!" plus the message.
    ''' </summary>
    Friend Function CheckPBS(fromLcn As String, toLcn As String) As String
        Dim fromdbx As Microsoft.Office.Interop.Access.Dao.Database
        Dim todbx As Microsoft.Office.Interop.Access.Dao.Database
        Dim dbXopened As Boolean = False
        Try
            If Left(fromLcn, 2) = "./" Then
                fromLcn = AppDomain.CurrentDomain.BaseDirectory & Mid(fromLcn, 3, Len(fromLcn) - 2)
                fromLcn = fromLcn.Replace("/", "\")
            End If
            If fromLcn = "" Then
                fromLcn = AppDomain.CurrentDomain.BaseDirectory
            End If
            If InStr(fromLcn, "\") = 0 Then
                If InStr(fromLcn, ".") = 0 Then
                    fromLcn = "\" & fromLcn
                End If
                fromLcn = fromLcn.Replace(".", "\")
            End If
            ' Here the trailing backslash is ensured after setDBLcn, so the "pbz.mdb"
            ' concatenation below gets a separator either way.
            fromLcn = setDBLcn(fromLcn)
            If Right(fromLcn, 1) <> "\" Then
                fromLcn = fromLcn & "\"
            End If
            ' Both files are checked before opening so a missing file gives a clear "Not found"
            ' message instead of a DAO error.
            If Not File.Exists(fromLcn & "pbz.mdb") Then
                Return "!" & fromLcn & "\pbz.mdb Not found."
            End If
            If Not File.Exists(toLcn & "\pbs.mdb") Then
                Return "!" & toLcn & "\pbs.mdb Not found."
            End If
            ' The source is opened read-only (third argument True), and the target read-write.
            fromdbx = DBEngine.OpenDatabase(fromLcn & "pbz.mdb", False, True, ";pwd=" & dbPwd)
            todbx = DBEngine.OpenDatabase(toLcn & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            dbXopened = True

            Dim toResultSet As Microsoft.Office.Interop.Access.Dao.Recordset
            toResultSet = todbx.OpenRecordset("Info")

            ' Reads the first row of the freshly opened Info recordset. An empty table or null
            ' LastDate throws and is reported through the catch.
            Dim toLastDate As Date = toResultSet.Fields("LastDate").Value
            Dim fromResultSet As Microsoft.Office.Interop.Access.Dao.Recordset
            fromResultSet = fromdbx.OpenRecordset("Info")
            Dim fromLastDate As Date = fromResultSet.Fields("LastDate").Value
            fromResultSet.Close()
            toResultSet.Close()
            todbx.Close()
            fromdbx.Close()
            If toLastDate < fromLastDate Then
                Return "RefreshDB Required"
            End If
            Return "No RefreshDB Required"
        Catch e As Exception
            ' Closes whichever databases were opened before the failure.
            closeDB(todbx)
            closeDB(fromdbx)
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e.Message)
            Return "!" & e.Message
        End Try
    End Function
    ''' <summary>
    ''' Same date comparison as CheckPBS, but the target is the SQL Server database named by toLcn.
    ''' Both reads go through sqldb, which is closed after each query so only one connection is open
    ''' at a time.
    ''' </summary>
    Friend Function CheckPBSSQL(fromLcn As String, toLcn As String) As String
        Try
            If Left(fromLcn, 2) = "./" Then
                fromLcn = AppDomain.CurrentDomain.BaseDirectory & Mid(fromLcn, 3, Len(fromLcn) - 2)
                fromLcn = fromLcn.Replace("/", "\")
            End If
            If fromLcn = "" Then
                fromLcn = AppDomain.CurrentDomain.BaseDirectory
            End If
            If InStr(fromLcn, "\") = 0 Then
                If InStr(fromLcn, ".") = 0 Then
                    fromLcn = "\" & fromLcn
                End If
                fromLcn = fromLcn.Replace(".", "\")
            End If
            If Right(fromLcn, 1) <> "\" Then
                fromLcn = fromLcn & "\"
            End If
            fromLcn = setDBLcn(fromLcn)
            If Not File.Exists(fromLcn & "pbz.mdb") Then
                Return "!" & fromLcn & "\pbz.mdb Not found."
            End If
            ' open the database

            sqldb.open(toLcn, "")
            Dim data As DataSet = sqldb.getData("Select lastdate from info", "")
            sqldb.close()
            ' sqldb reports query failures through a DataSetName beginning with "!". Turning that
            ' into an exception routes it to the shared logging in the catch.
            If Mid(data.DataSetName, 1, 1) = "!" Then
                Throw New Exception(data.DataSetName)
            End If
            sqldb.open(fromLcn, "pbz.mdb")
            Dim data2 As DataSet = sqldb.getData("Select lastdate from info", "")
            sqldb.close()
            If Mid(data2.DataSetName, 1, 1) = "!" Then
                Throw New Exception(data2.DataSetName)
            End If
            ' Only the first row of each Info table is compared; an empty result throws and
            ' becomes a "!" message.
            Dim toLastDate As Date = data.Tables(0).Rows(0)("LastDate")
            Dim fromLastDate As Date = data2.Tables(0).Rows(0)("LastDate")

            If toLastDate < fromLastDate Then
                Return "RefreshDB Required"
            End If
            Return "No RefreshDB Required"
        Catch e1 As Exception
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e1.Message)
            Return "!" & e1.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns "" without connecting when SQLConnection.ini is absent from the base directory.
    ''' Otherwise it opens dbLocation and returns the name of sqldb's active database as listed in
    ''' sys.databases.
    ''' </summary>
    Friend Function getSQLServerDBName(dbLocation As String) As String
        Try
            If Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
                Return ""
            End If
            If Not sqldb.open(dbLocation, "") Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            ' Joining sys.master_files gives one row per database file, so several rows can match;
            ' only the first is used.
            Dim SQLstmt = "select DB.name, F.physical_name from sys.databases DB " &
                        "join sys.master_files F on DB.database_id=F.database_id " &
                        "where db.name =" & PBS.fnDlm(sqldb.activeDB, False)
            Dim data As DataSet = sqldb.getData(SQLstmt, "")
            If Mid(data.DataSetName, 1, 1) = "!" Then
                Throw New Exception(data.DataSetName)
            End If
            sqldb.close()
            If data.Tables(0).Rows.Count > 0 Then
                Return data.Tables(0).Rows(0)("name")
            End If
            Return ""
        Catch e1 As Exception
            If sqldb.isOpen Then sqldb.close()
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e1.Message)
            Return "!" & e1.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the folder of the first file of the active database, with its trailing backslash, or
    ''' "" when not configured or nothing matches.
    ''' </summary>
    Friend Function getSQLServerDataPath(Optional db As String = "") As String
        Try
            If Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
                Return ""
            End If
            If Not sqldb.open(db, "") Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            Dim SQLstmt = "select DB.name, F.physical_name from sys.databases DB " &
                        "join sys.master_files F on DB.database_id=F.database_id " &
                        "where db.name =" & PBS.fnDlm(sqldb.activeDB, False)
            Dim data As DataSet = sqldb.getData(SQLstmt, "")
            If Mid(data.DataSetName, 1, 1) = "!" Then
                Throw New Exception(data.DataSetName)
            End If
            sqldb.close()
            If data.Tables(0).Rows.Count > 0 Then
                Dim r As String = ""
                ' Split always returns at least one element, so ct is never zero here.
                Dim ct As Integer = data.Tables(0).Rows(0)("physical_name").Split("\").Length
                If ct > 0 Then
                    ' Strips the last path segment, the file name. For example, "D:\Data\pbs.mdf"
                    ' splits into three parts, and removing "pbs.mdf" leaves "D:\Data\".
                    r = data.Tables(0).Rows(0)("physical_name").Replace(data.Tables(0).Rows(0)("physical_name").Split("\")(ct - 1), "")
                End If
                Return r
            End If
            Return ""
        Catch e1 As Exception
            If sqldb.isOpen Then sqldb.close()
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e1.Message)
            Return "!" & e1.Message
        End Try
    End Function
    ''' <summary>
    ''' Shrinks and then backs up dbName to ToDBLcn &amp; dbName &amp; ".bak". ToDBLcn is joined
    ''' without a separator, so it must end with one, as in "D:\Bak\" giving "D:\Bak\pbs.bak".
    ''' Returns "Success", "" when SQL Server is not configured, or "!" plus the message.
    ''' </summary>
    Friend Function backupSQLServerDB(dbName As String, FromDBlcn As String, ToDBLcn As String) As String
        Try
            If Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
                Return ""
            End If
            If Not sqldb.open(dbName, "") Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            If Not Directory.Exists(ToDBLcn) Then
                Directory.CreateDirectory(ToDBLcn)
            End If
            ' An old backup file is deleted first so the new backup does not add to an existing
            ' file.
            If File.Exists(ToDBLcn & dbName & ".bak") Then
                File.Delete(ToDBLcn & dbName & ".bak")
            End If
            ' Bracket-quotes the name, doubling any "]", and doubles single quotes in the path, so
            ' neither can end its literal early inside the batch.
            Dim quotedDbName As String = "[" & Replace(dbName, "]", "]]") & "]"
            Dim backupFile As String = Replace(ToDBLcn & dbName & ".bak", "'", "''")
            Dim sql As String = ""
            ' make sure we can shrink 
            sql = sql & "ALTER DATABASE " & quotedDbName & " SET RECOVERY SIMPLE;"
            ' The database is switched to simple recovery around the shrink and set back to full
            ' before the backup is taken, all in one batch.
            sql = sql & "DBCC SHRINKDATABASE(" & quotedDbName & ");"
            sql = sql & "ALTER DATABASE " & quotedDbName & " SET RECOVERY FULL;"
            ' backup database
            sql = sql & "BACKUP DATABASE " & quotedDbName & " To  DISK = '" & backupFile & "';"
            If Not sqldb.UpdateData(sql) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            If Not sqldb.close() Then
                Throw New Exception(sqldb.ErrorMessage)
            End If

            Return "Success"
        Catch e1 As Exception
            If sqldb.isOpen Then sqldb.close()
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e1.Message)
            Return "!" & e1.Message
        End Try
    End Function
    ''' <summary>
    ''' Restores BackupDBLcn &amp; dbName &amp; ".bak" as RestoreDbName, replacing any database of
    ''' that name. The data and log files are placed in RestoreDBLcn, which must end with a
    ''' separator because the file names are appended directly.
    ''' </summary>
    Friend Function RestoreSQLServerDB(dbName As String, RestoreDbName As String, BackupDBLcn As String, RestoreDBLcn As String) As String
        Try
            If Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "SQLConnection.ini") Then
                Return ""
            End If
            If Not sqldb.open(dbName, "") Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            If Not Directory.Exists(RestoreDBLcn) Then
                Directory.CreateDirectory(RestoreDBLcn)
            End If
            Dim quotedRestoreName As String = "[" & Replace(RestoreDbName, "]", "]]") & "]"
            Dim backupFile As String = Replace(BackupDBLcn & dbName & ".bak", "'", "''")
            Dim restorePath As String = Replace(RestoreDBLcn, "'", "''")
            Dim sql As String = ""
            sql = sql & "RESTORE DATABASE " & quotedRestoreName & " FROM DISK = '" & backupFile & "'"
            sql = sql & " WITH REPLACE,"
            ' The backup must hold logical files named 'pbs' and 'pbs_log'; otherwise the RESTORE
            ' fails and the error comes back as a "!" message.
            sql = sql & " MOVE 'pbs' TO '" & restorePath & "pbs.mdf',"
            sql = sql & " MOVE 'pbs_log' TO '" & restorePath & "pbs_log.ldf';"
            If Not sqldb.UpdateData(sql) Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            If Not sqldb.close() Then
                Throw New Exception(sqldb.ErrorMessage)
            End If
            Return "Success"
        Catch e1 As Exception
            If sqldb.isOpen Then sqldb.close()
            PBS.LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, e1.Message)
            Return "!" & e1.Message
        End Try
    End Function
    Friend Function updateInfoField(ByVal dbLocation As String, infoTable As String, fieldName As String, value As String) As String
        ' Builds a one-record payload: a header row, then "~|", then fields joined by "~_". For
        ' example, table Info, field LastDate and value 2024 give
        ' "Recordcount~_TableName~_FieldName~_FieldValue~|0~_Info~_LastDate~_2024".
        Dim sendData As String = "Recordcount~_TableName~_FieldName~_FieldValue~|"
        sendData = sendData & "0~_" & infoTable & "~_" & fieldName & "~_" & value
        Return updateInfoFields(dbLocation, sendData, "", False)
    End Function

End Class
