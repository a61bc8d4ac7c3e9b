' Builds and maintains the Access database files and folders under a data location. It prepares a
' yearly history database, restores PBSold.mdb or PBOold.mdb over a live file that looks empty,
' and copies, moves, deletes, uploads or downloads files. It also ends a named process, changes
' database passwords and writes an app cache manifest. The string-returning methods share one
' contract: "Success" (sometimes with detail) on success, or text starting with "!" on failure,
' which callers test with Mid(x, 1, 1). Most failures also go to LogError. A location starting
' with "./" is resolved against the application base directory.
Imports System.Web.Script.Services
Imports System.Web.Services
Imports Microsoft.Reporting.WebForms
Imports System.IO
Imports GemBox.Spreadsheet
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Web

Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio

    ''' <summary>
    ''' Prepares Optimise\Pbst&lt;year&gt;.New and then runs RefreshDB on it with pbz.mdb. The .New
    ''' file is either copied from the existing year database or created empty and given table
    ''' structures from pbz.mdb.
    ''' </summary>
    Friend Function initialiseHistoryDatabases(ByVal dbLocation As String, ByVal historyYear As Integer, Optional ByVal dbVersion As Integer = 32) As String
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Dim connect As String = ";LANGID=0x0809;CP=1252;COUNTRY=0"
        Dim mstr As String = ""
        ' trnPath is the folder passed, with "pbz.mdb", to every UpdateSQL call and to RefreshDB
        ' below, so the new file is filled from that database.
        Dim trnPath As String = AppDomain.CurrentDomain.BaseDirectory + "Database\"
        trnPath = setDBLcn(trnPath)
        Try
            Dim ret As String
            Dim SQL As String
            Dim newmdb As String

            Dim mdb As String

            ' Str puts a leading space before a non-negative number and Trim removes it, so
            ' historyYear 5 gives "Pbst5.mdb" and "Pbst5.New".
            mdb = "Pbst" + Trim(Str(historyYear)) + ".mdb"
            newmdb = dbLocation + "\Optimise\Pbst" + Trim(Str(historyYear)) + ".New"


            ' The .old backup and the .New working file are both written here, so the folder must
            ' exist before any copy or create.
            If Not Directory.Exists(dbLocation + "\Optimise") Then
                Directory.CreateDirectory(dbLocation + "\Optimise")
            End If
            ' Leftovers from an earlier run are removed first, so the copy or create below starts
            ' with no file at those paths.
            If System.IO.File.Exists(dbLocation + "\optimise\Pbst" + Trim(Str(historyYear)) + ".old") Then System.IO.File.Delete(dbLocation + "\optimise\Pbst" + Trim(Str(historyYear)) + ".old")
            If System.IO.File.Exists(newmdb) Then System.IO.File.Delete(newmdb)
            ' When the year database exists, it is copied twice: .old keeps an untouched backup
            ' and .New is the copy that RefreshDB works on. The table-copy step is skipped in this
            ' case.
            If System.IO.File.Exists(dbLocation + "\" + mdb) Then
                System.IO.File.Copy(dbLocation + "\" + mdb, dbLocation + "\optimise\Pbst" + Trim(Str(historyYear)) + ".old", True)
                System.IO.File.Copy(dbLocation + "\" + mdb, newmdb, True)
            Else
                ' Below 64, DBEngine creates the file with dbVersion passed straight through.
                ' Otherwise the bundled Database\pbs40.mdb is copied in its place.
                If dbVersion < 64 Then
                    db = DBEngine.CreateDatabase(dbLocation + "\Optimise\Pbst" + Trim(Str(historyYear)) + ".New", connect, dbVersion)
                    db.Close()
                Else
                    System.IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory + "Database\pbs40.mdb", dbLocation + "\Optimise\Pbst" + Trim(Str(historyYear)) + ".New", True)
                End If

                ' SELECT INTO ... IN writes a new table into the .New file with pbz.mdb's columns.
                ' The WHERE clause limits the copied rows to those that match it.
                SQL = "SELECT * INTO [Pbstrans] IN '" + newmdb + "' FROM [Pbstrans] "
                SQL = SQL + "Where ID ='XXINIT'"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                ' UpdateSQL reports failure with a leading "!". Throwing sends it to the Catch,
                ' which logs it and returns "!" plus that text, so the caller sees "!!".
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                SQL = "SELECT * INTO [Stktrans] IN '" + newmdb + "' FROM [Stktrans] "
                SQL = SQL + "Where ID ='XXINIT'"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                ' From here on, the filter is UID = 0 instead of the ID value used for Pbstrans
                ' and Stktrans.
                SQL = "SELECT * INTO [COInv] IN '" + newmdb + "' FROM [COInv] "
                SQL = SQL + "Where UID =0"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                SQL = "SELECT * INTO [SOInv] IN '" + newmdb + "' FROM [SOInv] "
                SQL = SQL + "Where UID =0"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                SQL = "SELECT * INTO [InvPmt] IN '" + newmdb + "' FROM [InvPmt] "
                SQL = SQL + "Where UID =0"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                SQL = "SELECT * INTO [GLTrn] IN '" + newmdb + "' FROM [GLTrn] "
                SQL = SQL + "Where UID =0"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                SQL = "SELECT * INTO [ProdGrph] IN '" + newmdb + "' FROM [ProdGrph] "
                SQL = SQL + "Where UID =0"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                SQL = "SELECT * INTO [CsgnGrph] IN '" + newmdb + "' FROM [CsgnGrph] "
                SQL = SQL + "Where UID =0"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                SQL = "SELECT * INTO [CustGrph] IN '" + newmdb + "' FROM [CustGrph] "
                SQL = SQL + "Where UID =0"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                SQL = "SELECT * INTO [SuppGrph] IN '" + newmdb + "' FROM [SuppGrph] "
                SQL = SQL + "Where UID =0"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)
                SQL = "SELECT * INTO [GLGrph] IN '" + newmdb + "' FROM [GLGrph] "
                SQL = SQL + "Where UID =0"
                mstr = UpdateSQL(SQL, trnPath, "pbz.mdb", "", True, "")
                If Mid(mstr, 1, 1) = "!" Then Throw New Exception(mstr)


            End If
            ' RefreshDB runs on both paths, whether the .New file was copied from the year
            ' database or newly created.
            ret = RefreshDB(trnPath + "pbz.mdb", newmdb)
            If Mid(ret, 1, 1) = "!" Then
                Throw New Exception(ret)
            End If

            Return "Success"
        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" + ex.Message
        End Try



    End Function

    ''' <summary>
    ''' For PBS.MDB and then PBO.MDB, puts the "old" file back as the live one. This happens only
    ''' when the old file exists and the live file is missing, has a size below 90000 per
    ''' getFileSize, or has zero indexes per databaseIndexCount. Any failure returns at once, so the
    ''' PBO step is skipped when the PBS step fails.
    ''' </summary>
    Friend Function resetDatabases(ByVal dbLocation As String) As String
        Try

            If System.IO.File.Exists(dbLocation + "\PBSold.mdb") Then
                If Not System.IO.File.Exists(dbLocation + "\PBS.MDB") Then
                    Try

                        ' FileSystem.Rename fails when the target exists. Here the target is known
                        ' to be missing, and the other branches delete it first.
                        FileSystem.Rename(dbLocation + "\PBSold.mdb", dbLocation + "\PBS.MDB")

                    Catch ex As Exception
                        Return "!Reset Database" + ex.Message
                    End Try
                Else
                    ' Val reads leading digits only. Size text with no digits gives 0, which
                    ' counts as below 90000 and replaces the live file.
                    If Val(getFileSize(dbLocation, "PBS.MDB")) < 90000 Then
                        Try
                            System.IO.File.Delete(dbLocation + "\PBS.MDB")
                            FileSystem.Rename(dbLocation + "\PBSold.mdb", dbLocation + "\PBS.MDB")

                        Catch ex As Exception
                            Return "!Reset Database" + ex.Message
                        End Try
                    Else
                        ' The index count is checked only when the size test passes, because it
                        ' opens the database. An error from it is returned unchanged, without the
                        ' "Reset Database" prefix.
                        Dim indexcount As String = databaseIndexCount(dbLocation + "\PBS.MDB")
                        If Mid(indexcount, 1, 1) = "!" Then
                            Return indexcount
                        End If
                        ' A file of normal size that has no user-table indexes is treated like an
                        ' empty one and replaced.
                        If Val(indexcount) = 0 Then
                            Try
                                System.IO.File.Delete(dbLocation + "\PBS.MDB")
                                FileSystem.Rename(dbLocation + "\PBSold.mdb", dbLocation + "\PBS.MDB")

                            Catch ex As Exception
                                Return "!Reset Database" + ex.Message
                            End Try

                        End If
                    End If
                End If
            End If
            ' Same three-way test as for PBS above: missing, small, or no indexes.
            If System.IO.File.Exists(dbLocation + "\PBOold.mdb") Then
                If Not System.IO.File.Exists(dbLocation + "\PBO.MDB") Then
                    Try
                        FileSystem.Rename(dbLocation + "\PBOold.mdb", dbLocation + "\PBO.MDB")

                    Catch ex As Exception
                        Return "!Reset Database" + ex.Message
                    End Try
                Else
                    If Val(getFileSize(dbLocation, "PBO.MDB")) < 90000 Then
                        Try
                            System.IO.File.Delete(dbLocation + "\PBO.MDB")
                            FileSystem.Rename(dbLocation + "\PBOold.mdb", dbLocation + "\PBO.MDB")

                        Catch ex As Exception
                            Return "!Reset Database" + ex.Message
                        End Try
                    Else
                        Dim indexcount As String = databaseIndexCount(dbLocation + "\PBO.MDB")
                        If Mid(indexcount, 1, 1) = "!" Then
                            Return indexcount
                        End If

                        If Val(indexcount) = 0 Then
                            Try
                                System.IO.File.Delete(dbLocation + "\PBO.MDB")
                                FileSystem.Rename(dbLocation + "\PBOold.mdb", dbLocation + "\PBO.MDB")

                            Catch ex As Exception
                                Return "!Reset Database" + ex.Message
                            End Try

                        End If
                    End If
                End If
            End If


            Return "Success"
        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!Reset Database" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Opens the file with the second argument False and the third True, using dbPwd. It counts
    ''' every index on tables whose names do not start with "ms" in any letter case, so MSys system
    ''' tables are skipped. A user table named like "msgLog" is skipped too. The result is text:
    ''' Str(4) gives " 4", so callers read it with Val. On error the database is closed through
    ''' closeDB and "!" plus the message is returned.
    ''' </summary>
    Friend Function databaseIndexCount(ByVal db As String) As String
        Dim curdb As Microsoft.Office.Interop.Access.Dao.Database = Nothing
        Try
            Dim tdf As Microsoft.Office.Interop.Access.Dao.TableDef
            Dim Idx As Microsoft.Office.Interop.Access.Dao.Index
            Dim count As Integer
            count = 0
            curdb = DBEngine.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            For Each tdf In curdb.TableDefs
                If Not Mid(LCase(tdf.Name), 1, 2) = "ms" Then
                    ' Indexes are read through a fresh name lookup in TableDefs, which gives the
                    ' same table as tdf.
                    For Each Idx In curdb.TableDefs(tdf.Name).Indexes

                        count = count + 1

                    Next
                End If
            Next
            curdb.Close()
            Return Str(count)
        Catch ex As Exception
            closeDB(curdb)
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Dim mstr As String = "!" + ex.Message
            Return mstr
        End Try

    End Function
    ''' <summary>
    ''' Copies one file. Either name may carry its own folder, and that folder then replaces
    ''' dbLocation for that side only. The source is deleted only after a successful copy when
    ''' MoveYN is set.
    ''' </summary>
    Friend Function copyFile(ByVal dbLocation As String, ByVal FromFile As String, ByVal ToFile As String, ByVal OverwriteYN As Boolean, Optional ByVal MoveYN As Boolean = False) As String
        Dim mstr As String = "Success"
        Try
            Dim filefrom As String = dbLocation
            Dim fileto As String = dbLocation
            FromFile = FromFile.Replace("\\", "\")
            ToFile = ToFile.Replace("\\", "\")
            ' With "C:\data\a.mdb", the split gives three parts, so FromFile becomes "a.mdb" and
            ' filefrom becomes "C:\data\", the text before the last part.
            If FromFile.Split("\").Length > 1 Then
                'passed with path in file name
                Dim fullFrom As String = FromFile
                FromFile = fullFrom.Split("\")(fullFrom.Split("\").Length - 1)
                filefrom = fullFrom.Substring(0, fullFrom.Length - FromFile.Length)
            End If
            If ToFile.Split("\").Length > 1 Then
                'passed with path in file name
                Dim fullTo As String = ToFile
                ToFile = fullTo.Split("\")(fullTo.Split("\").Length - 1)
                fileto = fullTo.Substring(0, fullTo.Length - ToFile.Length)
            End If

            ' "./Database/x" becomes the base directory plus "Database/x", and then every "/"
            ' becomes "\".
            If Left(filefrom, 2) = "./" Then
                filefrom = AppDomain.CurrentDomain.BaseDirectory + Mid(filefrom, 3, Len(filefrom) - 2)
                filefrom = filefrom.Replace("/", "\")
            End If

            If Left(fileto, 2) = "./" Then
                fileto = AppDomain.CurrentDomain.BaseDirectory + Mid(fileto, 3, Len(fileto) - 2)
                fileto = fileto.Replace("/", "\")
            End If

            filefrom = filefrom.Replace("\\", "\")
            fileto = fileto.Replace("\\", "\")

            If System.IO.File.Exists(filefrom + "\" + FromFile) Then
                If Not Directory.Exists(fileto) Then
                    Directory.CreateDirectory(fileto)
                End If
                ' A new target is always written. An existing one is overwritten only with
                ' OverwriteYN. Otherwise the text returned still starts with "Success", so "!"
                ' checks treat the skip as success.
                If Not System.IO.File.Exists(fileto + "\" + ToFile) Then
                    System.IO.File.Copy(filefrom + "\" + FromFile, fileto + "\" + ToFile, True)
                    If MoveYN Then
                        System.IO.File.Delete(filefrom + "\" + FromFile)
                    End If
                Else
                    If OverwriteYN Then
                        System.IO.File.Copy(filefrom + "\" + FromFile, fileto + "\" + ToFile, True)
                        If MoveYN Then
                            System.IO.File.Delete(filefrom + "\" + FromFile)
                        End If
                    Else
                        mstr = "Success File " + fileto + " \ " + ToFile + " already exists..."
                    End If
                End If
            Else
                ' A missing source is returned as a "!" message without throwing, so it is not
                ' logged.
                mstr = "!From File Not Found " + filefrom + "\" + FromFile
            End If

            Return mstr
        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' With a comma list, each name is copied literally. With a single entry, it is used as a
    ''' Directory.GetFiles search pattern, so "*.mdb" copies every match. A trailing "\" is dropped
    ''' from both folders before Path.Combine.
    ''' </summary>
    Friend Function copyFiles(ByVal fromDBLocation As String, ByVal FromFile As String, ByVal ToDBLocation As String, ByVal OverwriteYN As Boolean, Optional ByVal MoveYN As Boolean = False) As String
        Dim mstr As String = "Success"
        Try
            If Left(fromDBLocation, 2) = "./" Then
                fromDBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(fromDBLocation, 3, Len(fromDBLocation) - 2)
                fromDBLocation = fromDBLocation.Replace("/", "\")
            End If
            If Left(ToDBLocation, 2) = "./" Then
                ToDBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(ToDBLocation, 3, Len(ToDBLocation) - 2)
                ToDBLocation = ToDBLocation.Replace("/", "\")
            End If


            If Mid(fromDBLocation, Len(fromDBLocation), 1) = "\" Then fromDBLocation = Mid(fromDBLocation, 1, Len(fromDBLocation) - 1)
            If Mid(ToDBLocation, Len(ToDBLocation), 1) = "\" Then ToDBLocation = Mid(ToDBLocation, 1, Len(ToDBLocation) - 1)


            If Not Directory.Exists(ToDBLocation) Then
                Directory.CreateDirectory(ToDBLocation)
            End If

            If Not Directory.Exists(ToDBLocation) Then
                Directory.CreateDirectory(ToDBLocation)
            End If
            Dim tot As Integer = FromFile.Split(",").Length
            If tot > 1 Then
                Dim arrFiles() As String = FromFile.Split(",")
                Dim idx As Integer = 0
                For idx = 0 To tot - 1
                    ' CopyFile with OverwriteYN False throws when the target exists. That stops
                    ' the loop, and files already copied or moved stay that way.
                    FileIO.FileSystem.CopyFile(IO.Path.Combine(fromDBLocation, arrFiles(idx)), IO.Path.Combine(ToDBLocation, arrFiles(idx)), OverwriteYN)
                    If MoveYN Then
                        System.IO.File.Delete(Path.Combine(fromDBLocation, arrFiles(idx)))
                    End If

                Next
            Else
                For Each foundFile As String In Directory.GetFiles(fromDBLocation, FromFile)
                    FileIO.FileSystem.CopyFile(IO.Path.Combine(fromDBLocation, Path.GetFileName(foundFile)), IO.Path.Combine(ToDBLocation, Path.GetFileName(foundFile)), OverwriteYN)
                    If MoveYN Then
                        System.IO.File.Delete(Path.Combine(fromDBLocation, Path.GetFileName(foundFile)))
                    End If
                Next


            End If

            Return "Success"
        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" + ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Copies each comma-separated entry's source (part 1) over its target (part 0) with overwrite.
    ''' Each copy is retried with Delay between tries. If any copy finally fails, the entries
    ''' already copied are restored from their fallback (part 2).
    ''' </summary>
    Friend Function copyFileswithFallback(ByVal copyFileDX As String) As String

        Dim mstr As String = "Success"
        Try
            Dim tot As Integer = copyFileDX.Split(",").Length
            Dim tf As Integer = 0

            If tot > 0 Then
                ' Each entry is target_source_fallback: only a "_" that begins the next path (a drive, a slash, ./ or ../) or ends the entry parts them, so names may hold "_".
                Dim arrFiles() As String = System.Text.RegularExpressions.Regex.Replace(copyFileDX, "_(?=[A-Za-z]:|\.{0,2}[\\/]|,|$)", "|").Split(",")
                Dim idx As Integer = 0
                Try

                    For idx = 0 To tot - 1
                        Dim cnt As Integer = 0
                        While True
                            Try

                                FileIO.FileSystem.CopyFile(arrFiles(idx).Split("|")(1), arrFiles(idx).Split("|")(0), True)
                                tf = tf + 1
                                Exit While
                            Catch ex As Exception
                                ' cnt rises after each failed try, so tries with cnt 0 through 3
                                ' are followed by Delay and the fifth failure throws.
                                If cnt > 3 Then
                                    Throw New Exception(ex.Message)
                                Else
                                    Call Delay()
                                End If
                            End Try
                            cnt = cnt + 1
                        End While
                    Next

                Catch ex As Exception
                    ' tf counts the entries copied before the failure, so only those are restored.
                    ' The entry that failed and later ones are left as they are, and a blank or
                    ' missing fallback is skipped.
                    For idx = 0 To tf - 1
                        If Trim(arrFiles(idx).Split("|")(2)) > "" Then
                            If System.IO.File.Exists(arrFiles(idx).Split("|")(2)) Then
                                FileIO.FileSystem.CopyFile(arrFiles(idx).Split("|")(2), arrFiles(idx).Split("|")(0), True)
                            End If
                        End If
                    Next
                    Return "!Unable to copy all New files, so reverted to original files..."
                End Try


            End If

            Return "Success"
        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" + ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Deletes each comma-separated name under the folder and skips names that do not exist. The
    ''' count returned is the number of names given, not deleted: "a.mdb,b.mdb" returns "Success:
    ''' 2", with Str's leading space.
    ''' </summary>
    Friend Function deleteFiles(ByVal DBLocation As String, ByVal fileName As String) As String
        Dim mstr As String = "Success"
        Try


            If Left(DBLocation, 2) = "./" Then
                DBLocation = AppDomain.CurrentDomain.BaseDirectory + Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If Mid(DBLocation, Len(DBLocation), 1) = "\" Then DBLocation = Mid(DBLocation, 1, Len(DBLocation) - 1)

            Dim arrFiles() As String
            Dim idx As Integer
            Dim tot As Integer = fileName.Split(",").Length
            arrFiles = fileName.Split(",")
            For idx = 0 To tot - 1
                If System.IO.File.Exists(Path.Combine(DBLocation, arrFiles(idx))) Then
                    System.IO.File.Delete(Path.Combine(DBLocation, arrFiles(idx)))
                End If
            Next
            Return "Success:" + Str(tot)
        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" + ex.Message
        End Try


    End Function
    Friend Function uploadFile(ByVal foldername As String, ByVal fileName As String, ByVal base64Image As String) As String
        Try
            If Left(foldername, 2) = "./" Then
                foldername = AppDomain.CurrentDomain.BaseDirectory + Mid(foldername, 3, Len(foldername) - 2)
                foldername = foldername.Replace("/", "\")
            End If
            If Mid(foldername, Len(foldername), 1) = "\" Then foldername = Mid(foldername, 1, Len(foldername) - 1)

            ' Text that is not valid base64 throws here, and nothing is written. WriteAllBytes
            ' replaces an existing file but does not create a missing folder.
            Dim data = Convert.FromBase64String(base64Image)
            IO.File.WriteAllBytes(foldername + "\" + fileName, data)
            Return "Success:"
        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" + ex.Message
        End Try

    End Function

    Friend Function downloadFile(ByVal foldername As String, ByVal fileName As String) As String


        Try
            If Left(foldername, 2) = "./" Then
                foldername = AppDomain.CurrentDomain.BaseDirectory + Mid(foldername, 3, Len(foldername) - 2)
                foldername = foldername.Replace("/", "\")
            End If
            If Mid(foldername, Len(foldername), 1) = "\" Then foldername = Mid(foldername, 1, Len(foldername) - 1)

            Dim bytes As Byte() = System.IO.File.ReadAllBytes(foldername + "\" + fileName)
            ' The base64 alphabet has no "!", so a returned error can always be told apart from
            ' file content.
            Dim file As String = Convert.ToBase64String(bytes, 0, bytes.Length)
            Return file


        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return "!" + ex.Message
        End Try

    End Function
    Friend Function detectV9Process() As Boolean
        Dim v9process As String = "ntvdm.exe"
        ' GetProcessesByName takes the name without its extension, so ".exe" is stripped first,
        ' giving "ntvdm".
        Dim processName As String = System.IO.Path.GetFileNameWithoutExtension(v9process)

        If System.Diagnostics.Process.GetProcessesByName(processName).Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Friend Function closeV9Process() As Boolean

        ' /F forces the end and /T includes child processes. Shell does not wait for taskkill, and
        ' True is returned whether or not anything was running.
        If detectV9Process() Then Shell("taskkill /F /IM ntvdm.exe /T", AppWinStyle.Hide)
        Return True
    End Function
    ''' <summary>
    ''' Opens each database that exists with the current dbPwd, the second argument True and the
    ''' third False, and changes its password from oldPwd to newpwd. Finally closes each one even
    ''' when NewPassword throws. A missing file is skipped and still counts as success. A failure on
    ''' PBS.mdb returns False before PBO.mdb is tried.
    ''' </summary>
    Friend Function setPBSPasswords(ByVal dbLocation As String, ByVal oldPwd As String, ByVal newpwd As String) As Boolean
        Try
            If System.IO.File.Exists(dbLocation + "\PBS.mdb") Then
                Dim curdb As Microsoft.Office.Interop.Access.Dao.Database
                curdb = DBEngine.OpenDatabase(dbLocation + "\PBS.mdb", True, False, ";pwd=" & dbPwd)
                Try
                    curdb.NewPassword(oldPwd, newpwd)
                Finally
                    curdb.Close()
                End Try
            End If
            If System.IO.File.Exists(dbLocation + "\PBO.mdb") Then
                Dim curdb As Microsoft.Office.Interop.Access.Dao.Database
                curdb = DBEngine.OpenDatabase(dbLocation + "\PBO.mdb", True, False, ";pwd=" & dbPwd)
                Try
                    curdb.NewPassword(oldPwd, newpwd)
                Finally
                    curdb.Close()
                End Try
            End If

            setPBSPasswords = True
            Exit Function
        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return False
        End Try

    End Function
    Friend Function createAppCacheManifest(ByVal strPage As String, ByVal strManifest As String) As String
        Try

            ' The manifest sits next to the page, with ".aspx" swapped for ".appcache":
            ' "Main.aspx" gives "Main.appcache". FileMode.Create replaces an earlier manifest.
            Dim strFile As New FileStream(AppDomain.CurrentDomain.BaseDirectory + strPage.Replace(".aspx", ".appcache"),
                                          FileMode.Create, FileAccess.Write, FileShare.None)

            Dim strWriter As New StreamWriter(strFile)

            ' This local array named Val hides the Val function for the rest of the method.
            ' Splitting "a.js  b.css" on single spaces gives an empty middle entry, which the Trim
            ' test below skips.
            Dim Val() As String = strManifest.Split(" ")
            strWriter.WriteLine("CACHE MANIFEST")
            For Each s As String In Val
                If Trim(s) > "" Then
                    strWriter.WriteLine(s)
                End If
            Next

            strWriter.Flush()
            strWriter.Close()
            strFile.Close()
            Return "Success"
        Catch ex As Exception
            Call LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)

            Return ("!" + ex.Message)

        End Try
    End Function

End Class
