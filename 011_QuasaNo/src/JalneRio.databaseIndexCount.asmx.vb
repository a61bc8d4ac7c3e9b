' Provides file and Access-database utilities for a web service class, each returning a string or
' Boolean instead of letting errors escape. Most string-returning methods mark failure with a
' leading "!" followed by the exception message, after logging it through LogError. Folder
' arguments follow a shared convention: a "./" prefix is resolved against the application's base
' directory, and a trailing backslash is removed before file names are joined on. The DAO methods
' open .mdb files through DBEngine, supplying the class-level dbPwd as the current password.
' CreateTableCommand has no handler of its own, so its exceptions reach the caller.
Imports System.Data.Odbc
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.HttpContext
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Data
Imports Microsoft.Office.Interop
Imports excel = Microsoft.Office.Interop.Excel
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports System.Web.UI
Imports System.Security.Cryptography.X509Certificates
Imports GemBox.Spreadsheet
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.IO.Compression
Partial Public Class JalneRio
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Counts every index across the database's tables and returns the total through Str. Str adds
    ''' a leading space, so 7 indexes returns " 7". Any failure returns "!" and the message.
    ''' </summary>
    Friend Function databaseIndexCount(db As String) As String
        Dim tdef As Microsoft.Office.Interop.Access.Dao.TableDef
        Dim db1 As Microsoft.Office.Interop.Access.Dao.Database
        Dim ObjIndex As Microsoft.Office.Interop.Access.Dao.Index
        Dim cnt As Integer

        Try
            cnt = 0
            ' The second and third arguments open the database non-exclusive and read-only, so
            ' counting does not block other users or change the file.
            db1 = DBEngine.OpenDatabase(db, False, True, ";pwd=" & dbPwd)
            For Each tdef In db1.TableDefs
                ' Any table whose lowercased name starts with "ms" is skipped, such as the MSys
                ' system tables. A user table named "MsgLog" would be skipped too.
                If Mid(LCase(tdef.Name), 1, 2) <> "ms" Then
                    For Each ObjIndex In db1.TableDefs(tdef.Name).Indexes
                        cnt = cnt + 1
                    Next
                End If
            Next
            db1.Close()
            Return Str(cnt)
        Catch ex As Exception
            closeDB(db1)
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Copies or moves one file. The source folder comes from dbLocation unless FromFile carries
    ''' its own folder, and the same holds for ToFile. An existing target is replaced only when
    ''' OverwriteYN is True; otherwise the result text still begins with "Success".
    ''' </summary>
    Friend Function copyFile(dbLocation As String, FromFile As String, ToFile As String, OverwriteYN As Boolean, Optional MoveYN As Boolean = False) As String
        Dim result As String = "Success"
        Dim fromLocation, toLocation As String
        Dim filenameFrom, filenameTo As String

        Try
            fromLocation = dbLocation
            toLocation = dbLocation
            ' Doubled backslashes are collapsed first, so that splitting on "\" finds the real
            ' last segment.
            FromFile = FromFile.Replace("\\", "\")
            ToFile = ToFile.Replace("\\", "\")
            ' Only a backslash counts as a separator here. A name using "/" stays whole and is
            ' appended to the dbLocation folder.
            If FromFile.Split("\").Length > 1 Then
                filenameFrom = FromFile
                FromFile = filenameFrom.Split("\")(filenameFrom.Split("\").Length - 1)
                ' The folder is the full string minus the file name and keeps its trailing
                ' separator. For example, "C:\data\a.mdb" gives FromFile "a.mdb" and fromLocation
                ' "C:\data\".
                fromLocation = filenameFrom.Substring(0, filenameFrom.Length - FromFile.Length)
            End If
            If ToFile.Split("\").Length > 1 Then
                filenameTo = ToFile
                ToFile = filenameTo.Split("\")(filenameTo.Split("\").Length - 1)
                toLocation = filenameTo.Substring(0, filenameTo.Length - ToFile.Length)
            End If
            If Left(fromLocation, 2) = "./" Then
                ' "./reports/" becomes the base directory followed by "reports/", and the slashes
                ' are then turned into backslashes.
                fromLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(fromLocation, 3, Len(fromLocation) - 2)
                fromLocation = fromLocation.Replace("/", "\")
            End If
            If Left(toLocation, 2) = "./" Then
                toLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(toLocation, 3, Len(toLocation) - 2)
                toLocation = toLocation.Replace("/", "\")
            End If
            ' Every separator is then converted to "/", which Windows file APIs also accept.
            fromLocation = fromLocation.Replace("\\", "\").Replace("\", "/")
            toLocation = toLocation.Replace("\\", "\").Replace("\", "/")
            If System.IO.File.Exists(fromLocation + "/" + FromFile) Then
                ' The target folder is created on demand, so a copy into a new folder does not
                ' fail.
                If Not (System.IO.Directory.Exists(toLocation)) Then
                    System.IO.Directory.CreateDirectory(toLocation)
                End If
                If Not (System.IO.File.Exists(toLocation + "/" + ToFile)) Then
                    System.IO.File.Copy(fromLocation + "/" + FromFile, toLocation + "/" + ToFile, True)
                    ' For a move, the source is deleted only after Copy has returned without
                    ' throwing.
                    If MoveYN = True Then
                        System.IO.File.Delete(fromLocation + "/" + FromFile)
                    End If
                Else
                    If OverwriteYN = True Then
                        System.IO.File.Copy(fromLocation + "/" + FromFile, toLocation + "/" + ToFile, True)
                        If MoveYN = True Then
                            System.IO.File.Delete(fromLocation + "/" + FromFile)
                        End If
                    Else
                        ' This message begins with "Success", not "!", so a caller that tests for
                        ' "!" treats an existing target as a non-error.
                        result = "Success File " & toLocation & " \ " & ToFile & " already exists..."
                    End If
                End If
            Else
                result = "!From File Not Found " + fromLocation + "\" + FromFile
            End If
            Return result
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Copies or moves several files between two folders. FromFile is either a comma-separated list
    ''' of names, or a single name or wildcard pattern such as "*.mdb" that is matched with
    ''' Directory.GetFiles.
    ''' </summary>
    Friend Function copyFiles(fromDBLocation As String, FromFile As String, ToDBLocation As String, OverwriteYN As Boolean, Optional MoveYN As Boolean = False) As String
        Dim result As String = "Success"
        Dim cnt As Integer
        Dim i As Integer
        Dim filenames() As String
        Dim fileName As String

        Try
            If Left(fromDBLocation, 2) = "./" Then
                fromDBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(fromDBLocation, 3, Len(fromDBLocation) - 2)
                fromDBLocation = fromDBLocation.Replace("/", "\")
            End If
            If Left(ToDBLocation, 2) = "./" Then
                ToDBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(ToDBLocation, 3, Len(ToDBLocation) - 2)
                ToDBLocation = ToDBLocation.Replace("/", "\")
            End If
            If Mid(fromDBLocation, Len(fromDBLocation), 1) = "\" Then
                fromDBLocation = Mid(fromDBLocation, 1, Len(fromDBLocation) - 1)
            End If
            If Mid(ToDBLocation, Len(ToDBLocation), 1) = "\" Then
                ToDBLocation = Mid(ToDBLocation, 1, Len(ToDBLocation) - 1)
            End If

            ' Creating the target folder up front lets the later CopyFile calls write into a new
            ' folder.
            If Not (System.IO.Directory.Exists(ToDBLocation)) Then
                System.IO.Directory.CreateDirectory(ToDBLocation)
            End If
            If Not (System.IO.Directory.Exists(ToDBLocation)) Then
                System.IO.Directory.CreateDirectory(ToDBLocation)
            End If
            ' A string without commas splits into one element, so a single name or pattern takes
            ' the GetFiles branch below.
            cnt = FromFile.Split(",").Length

            If cnt > 1 Then
                filenames = FromFile.Split(",")
                i = 0
                For i = 0 To cnt - 1
                    ' List entries are used exactly as written, so "a.mdb, b.mdb" looks for "
                    ' b.mdb". When OverwriteYN is False, an existing target makes CopyFile throw.
                    ' Files copied before that point stay copied, and the method returns "!".
                    FileIO.FileSystem.CopyFile(Path.Combine(fromDBLocation, filenames(i)), Path.Combine(ToDBLocation, filenames(i)), OverwriteYN)
                    If MoveYN = True Then
                        System.IO.File.Delete(Path.Combine(fromDBLocation, filenames(i)))
                    End If
                Next
            Else
                For Each fileName In Directory.GetFiles(fromDBLocation, FromFile)
                    ' GetFiles returns full paths, so each match is cut back to its file name and
                    ' recombined with both folders.
                    FileIO.FileSystem.CopyFile(Path.Combine(fromDBLocation, Path.GetFileName(fileName)), Path.Combine(ToDBLocation, Path.GetFileName(fileName)), OverwriteYN)
                    If MoveYN = True Then
                        System.IO.File.Delete(Path.Combine(fromDBLocation, Path.GetFileName(fileName)))
                    End If
                Next fileName
            End If
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Copies each source over its target and retries failures. If any entry still fails, it copies
    ''' each fallback file over the targets that had already been replaced, then reports failure.
    ''' </summary>
    Friend Function copyFileswithFallback(copyFileDX As String) As String
        Dim result As String = "Success"
        Dim cnt As Integer
        Dim i, copied As Integer
        Dim filenames() As String
        Dim tried As Integer
        Try
            cnt = copyFileDX.Split(",").Length

            copied = 0
            If cnt > 0 Then
                ' Each entry is target_source_fallback: only a "_" that begins the next path (a drive, a slash, ./ or ../) or ends the entry parts them, so names may hold "_".
                filenames = System.Text.RegularExpressions.Regex.Replace(copyFileDX, "_(?=[A-Za-z]:|\.{0,2}[\\/]|,|$)", "|").Split(",")
                i = 0
                Try
                    'step over each file
                    For i = 0 To cnt - 1
                        'Step over each iteration
                        tried = 0
                        Do
                            Try
                                ' Part 1 is copied over part 0, replacing any existing target. An
                                ' entry with no "|" makes the index throw, and that error goes
                                ' through the same retry path.
                                Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(filenames(i).Split("|")(1), filenames(i).Split("|")(0), True)
                                copied = copied + 1
                                Exit Do
                            Catch ex As Exception
                                ' tried runs 0 through 3 with a Delay after each failure, so one
                                ' entry gets up to five attempts before the error is rethrown at
                                ' tried = 4.
                                If tried <= 3 Then
                                    Delay()
                                Else
                                    Throw New System.Exception(ex.Message)
                                End If

                            End Try
                            tried += 1
                        Loop
                    Next
                Catch ex As Exception
                    ' Only entries 0 to copied-1 are reverted. These are the ones that were copied
                    ' before the failing entry, because entries are processed in order.
                    For i = 0 To copied - 1
                        ' Blank or missing fallbacks are skipped. An entry with no third part
                        ' makes index 2 throw here instead, which the outer handler turns into "!"
                        ' plus the message.
                        If Trim(filenames(i).Split("|")(2)) > "" Then
                            If System.IO.File.Exists(filenames(i).Split("|")(2)) Then
                                Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(filenames(i).Split("|")(2), filenames(i).Split("|")(0), True)
                            End If
                        End If
                    Next
                    Return "!Unable to copy all New files, so reverted to original files..."
                End Try
                Return "Success"
            Else
                Return "Success"
            End If
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Deletes each comma-separated name from the folder, skipping names that do not exist. The
    ''' returned count is the number of names listed, not the number removed. For example, "a,b,c"
    ''' returns "Success: 3", with the space added by Str.
    ''' </summary>
    Friend Function deleteFiles(DBLocation As String, fileName As String) As String
        Dim result As String = "Success"
        Dim cnt As Integer
        Dim filenames() As String
        Dim i As Integer

        Try
            If Left(DBLocation, 2) = "./" Then
                DBLocation = System.AppDomain.CurrentDomain.BaseDirectory & Mid(DBLocation, 3, Len(DBLocation) - 2)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            If Mid(DBLocation, Len(DBLocation), 1) = "\" Then
                DBLocation = Mid(DBLocation, 1, Len(DBLocation) - 1)
            End If
            cnt = fileName.Split(",").Length
            filenames = fileName.Split(",")
            i = 0
            For i = 0 To cnt - 1
                If System.IO.File.Exists(Path.Combine(DBLocation, filenames(i))) Then
                    System.IO.File.Delete(Path.Combine(DBLocation, filenames(i)))
                End If
            Next
            Return "Success:" + Str(cnt)
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Decodes base64Image and writes the bytes to the file, creating it or replacing its contents.
    ''' Malformed base64, or a folder that does not exist, throws and returns "!".
    ''' </summary>
    Friend Function uploadFile(foldername As String, fileName As String, base64Image As String) As String
        Dim bytes() As Byte
        Try
            If Left(foldername, 2) = "./" Then
                foldername = System.AppDomain.CurrentDomain.BaseDirectory & Mid(foldername, 3, Len(foldername) - 2)
                foldername = foldername.Replace("/", "\")
            End If
            If Mid(foldername, Len(foldername), 1) = "\" Then
                foldername = Mid(foldername, 1, Len(foldername) - 1)
            End If
            bytes = Convert.FromBase64String(base64Image)
            ' The path is built with a backslash and then switched to forward slashes, matching
            ' the form copyFile uses.
            System.IO.File.WriteAllBytes((foldername + "\" + fileName).Replace("\", "/"), bytes)
            Return "Success:"
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and returns it as base64.
    ''' </summary>
    Friend Function downloadFile(foldername As String, fileName As String) As String
        Dim bytes() As Byte
        Dim bsOut As String
        Try
            If Left(foldername, 2) = "./" Then
                foldername = System.AppDomain.CurrentDomain.BaseDirectory & Mid(foldername, 3, Len(foldername) - 2)
                foldername = foldername.Replace("/", "\")
            End If
            If Mid(foldername, Len(foldername), 1) = "\" Then
                foldername = Mid(foldername, 1, Len(foldername) - 1)
            End If
            bytes = System.IO.File.ReadAllBytes((foldername + "\" + fileName).Replace("\", "/"))

            ' The base64 alphabet never contains "!", so a caller can tell this result apart from
            ' an error result by its first character.
            bsOut = Convert.ToBase64String(bytes, 0, bytes.Length)
            Return bsOut
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    Friend Function detectV9Process() As Boolean
        Try
            Dim name As String = "ntvdm.exe"
            ' GetProcessesByName expects a name without extension, so "ntvdm.exe" is reduced to
            ' "ntvdm".
            Dim n As String = System.IO.Path.GetFileNameWithoutExtension(name)
            If System.Diagnostics.Process.GetProcessesByName(n).Length > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' A lookup error gives the same False as finding no process.
            Return False
        End Try
    End Function
    Friend Function closeV9Process() As Boolean
        Try
            If detectV9Process() = True Then
                ' Shell starts taskkill hidden and returns at once. /F forces termination, and /T
                ' also ends child processes. True therefore means the command was launched, not
                ' that the process has exited.
                Shell("taskkill /F /IM ntvdm.exe /T", vbHide)
            End If
            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes the database password from oldPwd to newpwd on PBS.mdb and PBO.mdb in dbLocation,
    ''' skipping either file if absent. Each file is handled separately, so if the second change
    ''' fails the first stays changed and False is returned.
    ''' </summary>
    Friend Function setPBSPasswords(dbLocation As String, oldPwd As String, newpwd As String) As Boolean
        Dim db As Microsoft.Office.Interop.Access.Dao.Database
        Try

            If System.IO.File.Exists(dbLocation & "\PBS.mdb") Then
                ' The file is opened exclusively and writable, as DAO requires for NewPassword,
                ' with dbPwd as the password used to open it.
                db = DBEngine.OpenDatabase(dbLocation & "\PBS.mdb", True, False, ";pwd=" & dbPwd)
                Try
                    db.NewPassword(oldPwd, newpwd)
                Finally
                    db.Close()
                End Try
            End If


            If System.IO.File.Exists(dbLocation & "\PBO.mdb") Then
                db = DBEngine.OpenDatabase(dbLocation & "\PBO.mdb", True, False, ";pwd=" & dbPwd)
                Try
                    db.NewPassword(oldPwd, newpwd)
                Finally
                    db.Close()
                End Try
            End If

            Return True
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes an HTML5 application-cache manifest next to the page. For example, "home.aspx"
    ''' produces "home.appcache" under the base directory, and FileMode.Create replaces any earlier
    ''' file.
    ''' </summary>
    Friend Function createAppCacheManifest(strPage As String, strManifest As String) As String
        Try
            Dim fs1 As FileStream = New FileStream(System.AppDomain.CurrentDomain.BaseDirectory() & strPage.Replace(".aspx", ".appcache"), FileMode.Create,
                                      FileAccess.Write, FileShare.None)
            Dim sw1 As StreamWriter = New StreamWriter(fs1)
            Dim manifest() As String
            Dim manifestitem As String

            ' Entries are separated by single spaces. Runs of spaces produce empty items, which
            ' the Trim test below drops.
            manifest = strManifest.Split(" ")
            ' The appcache format requires this header as the file's first line.
            sw1.WriteLine("CACHE MANIFEST")
            For Each manifestitem In manifest
                If Trim(manifestitem) > "" Then
                    sw1.WriteLine(manifestitem)
                End If
            Next
            sw1.Flush()
            sw1.Close()
            fs1.Close()
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" + ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Builds a SQLite script from one Access table. The table statement always gets an
    ''' autoincrement uid key and a trailing Updated text column. Each index except one named "uid"
    ''' is appended after a "~|" separator for the caller to split, for example "CREATE TABLE ...
    ''' );~|CREATE INDEX ix ON t(name)".
    ''' </summary>
    Friend Function CreateTableCommand(Tbl As String, DBLocation As String, db As String) As String
        ' Generates the table creation statement for display of one table
        ' within the database
        ' ********************************************
        Dim PMdb As Microsoft.Office.Interop.Access.Dao.Database
        Dim PMrs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim DBFld As Microsoft.Office.Interop.Access.Dao.Field
        Dim DBIdx As Microsoft.Office.Interop.Access.Dao.Index
        Dim res As String = ""
        Dim s As String

        ' With no Try block here, an open or query failure propagates to the caller instead of
        ' returning "!".
        PMdb = DBEngine.OpenDatabase(Path.Combine(DBLocation, db), False, False, ";pwd=" & dbPwd)

        PMrs = PMdb.OpenRecordset(Tbl)

        ' Create the target table
        res = "CREATE TABLE IF Not EXISTS " & Tbl
        res = res & " (uid INTEGER Not NULL PRIMARY KEY AUTOINCREMENT, "
        ' Reads the recordset fields to build the columns
        For Each DBFld In PMrs.Fields
            ' uid is skipped because the table's own uid column is already written above, and the
            ' field named 120days is left out entirely. A field of any type not listed below
            ' produces no column.
            If LCase(DBFld.Name) <> "uid" And LCase(DBFld.Name) <> "120days" Then
                If DBFld.Type = 10 Then ' its a text field
                    res = res & LCase(DBFld.Name) & " " & "TEXT NULL,"
                ElseIf DBFld.Type = 3 Or DBFld.Type = 4 Then ' its a number field Long Integer
                    res = res & LCase(DBFld.Name) & " " & "INTEGER NULL,"
                ElseIf DBFld.Type = 5 Or DBFld.Type = 6 Or DBFld.Type = 7 Then ' its a number field Double
                    res = res & LCase(DBFld.Name) & " " & "REAL NULL,"
                ElseIf DBFld.Type = 12 Then ' its a memo field
                    res = res & LCase(DBFld.Name) & " " & "TEXT NULL,"
                ElseIf DBFld.Type = 1 Then ' its a yes/no field, Binary
                    res = res & LCase(DBFld.Name) & " " & "INTEGER NULL,"
                ElseIf DBFld.Type = 8 Then
                    res = res & LCase(DBFld.Name) & " " & "TEXT NULL,"
                    ' date fields are stored as text in sqlite
                End If
            End If
        Next
        ' The Updated column closes the column list, so every branch above can safely end with a
        ' comma.
        res = res & "Updated TEXT NULL );"

        ' Now Add Indexes
        For Each DBIdx In PMdb.TableDefs(Tbl).Indexes
            If LCase(DBIdx.Name) <> "uid" Then
                res = res & "~|CREATE INDEX " & DBIdx.Name
                s = ""
                For Each DBFld In DBIdx.Fields
                    ' A comma is added before each field after the first. For example, an index on
                    ' Name and Date yields "Name,Date".
                    If s > "" Then s = s & ","
                    s = s & DBFld.Name
                Next
                res = res & " ON " & Tbl & "(" & s & ")"
            End If
        Next

        PMrs.Close()
        PMdb.Close()
        Return res

    End Function

End Class
