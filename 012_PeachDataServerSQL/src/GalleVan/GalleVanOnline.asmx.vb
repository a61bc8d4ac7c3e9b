' Maintains the application's Access databases, with a SQL route for some tasks: it records user
' sign-in and sign-out in UserLog, marks duplicate rows and unpaid stock transactions, validates a
' stored licence number, and restores or prepares the PBS and PBO files under an Optimise folder.
' Failures come back as a string starting with "!" followed by the exception message, rather than
' being raised. updateuserlog hands off to updateuserlogSQL when isSQLConnection reports a SQL
' location, and initialiseDatabases calls recoverDatabases when a primary file is missing. Access
' paths open files through DBEngine with dbPwd, while SQL paths open and close the shared sqldb
' object within each call.
Imports PeachDataServerSQL
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Math
Imports System.Web.Script.Services
Imports System.IO
Imports System.IO.Compression


Partial Public Class WelriNia
    Inherits QuasaNo.JalneRio


    ''' <summary>
    ''' Inserts or updates one UserLog row keyed on the computer and user pair, stamping the start
    ''' time on sign-in or the finish time on sign-out, and returns "Success" or "!" plus the error.
    ''' </summary>
    Friend Function updateuserlog(ByVal dbLocation As String, ByVal computerid As String, ByVal username As String, ByVal signin As Boolean) As String

        ' SQL locations take the separate path, so the Access code below only ever touches pbs.mdb
        ' under dbLocation.
        If isSQLConnection(dbLocation, "") Then
            updateuserlog = updateuserlogSQL(dbLocation, computerid, username, signin)
            Exit Function
        End If

        Dim db1 As Database = Nothing
        Try
            db1 = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            ' An empty computer id falls back to userIP, so the Seek key and the stored
            ' ComputerName use the same value.
            If computerid = "" Then computerid = userIP
            Dim rs1 As Recordset = db1.OpenRecordset("UserLog")
            ' Seek needs the index set first, and its values go in the index's key order:
            ' computer, then user.
            rs1.Index = "ComputerUser"
            rs1.Seek("=", computerid, username)
            ' A matching row is edited in place and otherwise a new row is added, so repeated
            ' sign-ins for one pair reuse a single row, and the fields below are written in both
            ' cases.
            If Not rs1.NoMatch Then
                If EditRec(rs1) = False Then Throw New Exception(errorMessage)
            Else
                If AddNewRec(rs1) = False Then Throw New Exception(errorMessage)
            End If
            rs1.Fields("ComputerName").Value = computerid
            rs1.Fields("UserName").Value = username
            rs1.Fields("Active").Value = True
            ' Only one of the two dates is written, so the other keeps whatever value it held
            ' before.
            If signin Then
                rs1.Fields("LastStartDate").Value = Now
            Else
                rs1.Fields("LastFinishDate").Value = Now
            End If
            If UpdateRec(rs1) = False Then Throw New Exception(errorMessage)
            rs1.Close()
            db1.Close()
            updateuserlog = "Success"
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            ' The Close calls above are skipped when an exception is thrown, so the database is
            ' released here instead.
            closeDB(db1)
            updateuserlog = "!" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Works like updateuserlog against SQL: it selects the row for the pair and inserts one with
    ''' Active set to 1 if none exists, then sets the start or finish date with a separate UPDATE.
    ''' </summary>
    Friend Function updateuserlogSQL(ByVal dbLocation As String, ByVal computerid As String, ByVal username As String, ByVal signin As Boolean) As String
        Dim sqlstr As String = ""
        Try
            If computerid = "" Then computerid = userIP
            sqldb.open(dbLocation, "")
            ' Single quotes are doubled so that a name containing an apostrophe stays inside the
            ' SQL string literal.
            sqlstr = "Select ComputerName,UserName,Active,LastStartDate,LastFinishDate from UserLog where ComputerName = '" & Replace(computerid, "'", "''") & "' and UserName ='" & Replace(username, "'", "''") & "'"
            Dim ds1 As DataSet = sqldb.getData(sqlstr, "")
            ' sqldb.getData reports failure through a DataSetName that starts with "!", and that
            ' is turned into an exception here.
            If Mid(ds1.DataSetName, 1, 1) = "!" Then Throw New Exception(ds1.DataSetName)

            If ds1.Tables(0).Rows.Count = 0 Then
                sqlstr = "insert into userlog (ComputerName,UserName,Active) Values (" & fnDlm(computerid, False) & "," & fnDlm(username, False) & ",1)"
                If sqldb.UpdateData(sqlstr) = 0 Then Throw New Exception(errorSQLMessage)
            End If

            If signin Then
                ' The date is formatted as dd/MMM/yyyy, so no time of day is stored, unlike the
                ' Access path, which stores Now in full; the month is the current culture's
                ' abbreviated name.
                sqlstr = "Update userlog set LastStartDate=" & fnDlm(Now.ToString("dd/MMM/yyyy"), False) & " where ComputerName = '" & Replace(computerid, "'", "''") & "' and UserName ='" & Replace(username, "'", "''") & "'"
                If Not sqldb.UpdateData(sqlstr) Then Throw New Exception(errorSQLMessage)
            Else
                sqlstr = "Update userlog set LastFinishDate=" & fnDlm(Now.ToString("dd/MMM/yyyy"), False) & " where ComputerName = '" & Replace(computerid, "'", "''") & "' and UserName ='" & Replace(username, "'", "''") & "'"
                If Not sqldb.UpdateData(sqlstr) Then Throw New Exception(errorSQLMessage)
            End If
            sqldb.close()

            updateuserlogSQL = "Success"

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            updateuserlogSQL = "!" & ex.Message
            ' The sqldb.close above is skipped on any exception, so the connection is closed here
            ' as well.
            sqldb.close()
        End Try
    End Function


    ''' <summary>
    ''' Walks tblName in indexName order and writes "DUP" into fldName on each row whose indexName
    ''' field equals the previous row's, so the first row of each run stays unflagged; for example,
    ''' keys A, A, B, B, B flag the second, fourth and fifth rows. The index and the field compared
    ''' must share the name indexName.
    ''' </summary>
    Friend Function flagDuplicates(ByVal db As String, ByVal tblName As String, ByVal indexName As String, ByVal fldName As String) As String
        Dim db1 As Database = Nothing
        Try
            db1 = DBEngine.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
            Dim rs1 As Recordset = db1.OpenRecordset(tblName)
            rs1.Index = indexName

            ' prevValue starts empty, and a null key becomes "" through the & "", so a first row
            ' with an empty or null key is also flagged.
            Dim prevValue As String = ""
            If rs1.RecordCount > 0 Then
                rs1.MoveFirst()
                While Not rs1.EOF
                    If rs1.Fields(indexName).Value & "" = prevValue Then
                        EditRec(rs1)
                        rs1.Fields(fldName).Value = "DUP"
                        UpdateRec(rs1)
                    End If
                    prevValue = rs1.Fields(indexName).Value & ""
                    rs1.MoveNext()
                End While
            End If
            rs1.Close()
            db1.Close()
            flagDuplicates = "Success"

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(db1)
            flagDuplicates = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' In Duedate order, it sets FileStatus to "U" on stktrans rows due between fromdate and todate
    ''' when their ID has a Pbstrans record with a nonzero Unpaid, clears a leftover "U" from other
    ''' rows in range, and deletes rows whose duedate is not a date.
    ''' </summary>
    Friend Function flagUnpaidStktrans(ByVal db As String, ByVal fromdate As String, ByVal todate As String) As String

        '....Flags unpaid transactions....
        Dim db1 As Database = Nothing
        Try
            db1 = DBEngine.OpenDatabase(db, False, False, ";pwd=" & dbPwd)
            Dim rs1 As Recordset = db1.OpenRecordset("Pbstrans")
            rs1.Index = "ID"

            Dim rs2 As Recordset = db1.OpenRecordset("stktrans")
            rs2.Index = "Duedate"
            Dim recCtr As Integer = 0
            Dim cntCtr As Integer = 0
            Dim inInv As Boolean = False
            Dim trntype As String
            Dim found As Boolean = False
            Dim prevID As String = ""
            ' These conversions make an unparsable fromdate or todate fail here, before any row is
            ' changed, so the call returns "!" untouched.
            Dim dt1 As Date = fromdate
            Dim dt2 As Date = todate

            If rs2.RecordCount > 0 Then
                rs2.MoveFirst()
                ' Rows arrive in Duedate order, so the first dated row past todate ends the scan,
                ' and later rows are neither flagged nor deleted.
                While Not rs2.EOF
                    recCtr += 1
                    If IsDate(rs2.Fields("duedate").Value) Then
                        If rs2.Fields("duedate").Value > todate Then
                            Exit While
                        Else
                            If rs2.Fields("duedate").Value >= fromdate Then
                                inInv = True
                                ' A row with the same ID as the previous in-range row is only
                                ' re-examined if that previous row was found unpaid; otherwise
                                ' found stays False and the row is cleared. For example, ID 7 rows
                                ' of type IE then GI, with Unpaid 0, leave both rows without "U".
                                If rs2.Fields("ID").Value & "" = prevID Then
                                    If found = False Then inInv = False
                                End If
                                If inInv Then
                                    found = False
                                    trntype = rs2.Fields("TrnType").Value & ""
                                    ' Only IE and GI rows are looked up in Pbstrans, and any other
                                    ' type reaching here has found reset to False, so its "U" is
                                    ' cleared.
                                    If trntype = "IE" Or trntype = "GI" Then
                                        cntCtr += 1
                                        rs1.Seek("=", rs2.Fields("ID").Value & "")
                                        If rs1.NoMatch = False Then
                                            ' Val turns a null or non-numeric Unpaid into 0, which
                                            ' counts as paid.
                                            If Val(rs1.Fields("Unpaid").Value & "") <> 0 Then found = True
                                        End If
                                    End If
                                End If
                                If found Then
                                    EditRec(rs2)
                                    rs2.Fields("FileStatus").Value = "U"
                                    UpdateRec(rs2)
                                Else
                                    ' The Trim and & "" let a null FileStatus compare as "", so
                                    ' rows without a status are not rewritten.
                                    If Trim(rs2.Fields("FileStatus").Value & "") = "U" Then
                                        EditRec(rs2)
                                        rs2.Fields("FileStatus").Value = DBNull.Value
                                        UpdateRec(rs2)
                                    End If
                                End If
                                prevID = rs2.Fields("ID").Value & ""
                            End If
                        End If
                    Else
                        ' A row whose duedate is not a date is deleted whenever the scan reaches
                        ' it, whether or not it would fall in the range.
                        DeleteRec(rs2)
                    End If
                    rs2.MoveNext()
                End While
            End If

            rs1.Close()
            rs2.Close()
            db1.Close()
            flagUnpaidStktrans = "Success"

        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            closeDB(db1)
            flagUnpaidStktrans = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a number from the first three characters of info.Name, the parts of LicDate and
    ''' pbsinfo.MaxUsers, and compares its first eight characters with the stored Licence. It then
    ''' counts the days from PbsDate to LicDate and returns "success", or a message starting with
    ''' "!", even for the expiry warning.
    ''' </summary>
    Friend Function checkv12licence(ByVal dbLocation As String, ByVal computerid As String, ByVal username As String) As String
        Dim msg As String = ""
        Try
            Dim db As Database = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" & dbPwd)
            Dim rs As Recordset = db.OpenRecordset("select name,pbsdate,licdate,licence from info")
            Dim rs2 As Recordset = db.OpenRecordset("select maxusers from pbsinfo")

            Dim Name As Object = rs.Fields("Name").Value & ""
            Dim LicDate As Date = rs.Fields("LicDate").Value
            Dim PbsDate As Date = rs.Fields("PbsDate").Value
            Dim Year1, Month1, Date1 As Integer
            Dim k As Double
            Dim Licence As Double = Val(rs.Fields("Licence").Value & "")
            Dim MaxUsers As Integer = Val(rs2.Fields("MaxUsers").Value & "")
            Dim Days As Integer
            Dim valid As Boolean = True

            msg = "success"
            LicDate = rs.Fields("LicDate").Value
            ' Only the last two digits of the year are used, and values below 80 have 80 added; a
            ' year ending in 25 gives 105, while one ending in 95 stays 95.
            Year1 = Year(LicDate) Mod 100
            If Year1 < 80 Then Year1 = Year1 + 80
            Month1 = Month(LicDate)
            Date1 = Day(LicDate)
            k = 30000000
            ' Name must have at least three characters, because Asc of an empty string raises and
            ' the call then returns "!" with that message.
            k = k + Asc(Mid(Name, 1, 1)) * Year1 * Year1 * Year1
            k = k + Asc(Mid(Name, 2, 1)) * Month1 * Month1
            k = k + Asc(Mid(Name, 3, 1)) * Date1

            k = k + Val(MaxUsers) * 77
            ' Worked example: name "ABC", year 105, month 6, day 15 and MaxUsers 5 give 30000000 +
            ' 65×1157625 + 66×36 + 67×15 + 5×77 = 105249391, so the stored Licence must begin with
            ' 10524939.
            If Mid(Trim(CStr(k)), 1, 8) <> Mid(Trim(CStr(Licence)), 1, 8) Then
                msg = "!Incorrect licence number"
                valid = False
            Else
                ' A LicDate on or before PbsDate gives fewer than 1 day and counts as expired,
                ' while 1 to 29 days returns a warning carrying the count.
                Days = DateDiff("d", PbsDate, LicDate)

                If Days < 1 Then
                    msg = "!Licence has expired. Please contact Brightfield Systems"
                    valid = False
                ElseIf Days < 30 Then
                    msg = "!Software Licence will expire in: " & Days
                End If
            End If

            checkv12licence = msg
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            checkv12licence = "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Runs the same check as checkv12licence with data read through sqldb, closing the connection
    ''' before computing; Rows(0) makes an empty info or pbsinfo table raise, and the call then
    ''' returns "!".
    ''' </summary>
    Friend Function checkv12licenceSQL(ByVal dbLocation As String, ByVal computerid As String, ByVal username As String) As String

        Dim msg As String = ""
        Try
            sqldb.open(dbLocation, "")
            Dim ds As DataTable = sqldb.getData("select name,pbsdate,licdate,licence from info", "").Tables(0)
            Dim dsinfo As DataTable = sqldb.getData("select maxusers from pbsinfo", "").Tables(0)
            sqldb.close()

            Dim Name As Object = ds.Rows(0)("Name") & ""
            Dim LicDate As Date = ds.Rows(0)("LicDate")
            Dim PbsDate As Date = ds.Rows(0)("PbsDate")
            Dim k As Double
            Dim Licence As Double = Val(ds.Rows(0)("Licence") & "")
            Dim MaxUsers As Integer = Val(dsinfo.Rows(0)("MaxUsers") & "")
            Dim valid As Boolean = True

            msg = "success"
            Dim Year1 As Integer = Year(LicDate) Mod 100
            If Year1 < 80 Then Year1 = Year1 + 80
            Dim Month1 As Integer = Month(LicDate)
            Dim Date1 As Integer = Day(LicDate)
            k = 30000000
            k = k + Asc(Mid(Name, 1, 1)) * Year1 * Year1 * Year1
            k = k + Asc(Mid(Name, 2, 1)) * Month1 * Month1
            k = k + Asc(Mid(Name, 3, 1)) * Date1

            k = k + Val(MaxUsers) * 77
            If Mid(Trim(CStr(k)), 1, 8) <> Mid(Trim(CStr(Licence)), 1, 8) Then
                msg = "!Incorrect licence number"
                valid = False
            Else
                Dim days As Integer = DateDiff("d", PbsDate, LicDate)
                If days < 1 Then
                    msg = "!Licence has expired. Please contact Brightfield Systems"
                    valid = False
                ElseIf days < 30 Then
                    msg = "!Software Licence will expire in: " & days
                End If
            End If

            checkv12licenceSQL = msg
        Catch ex As Exception
            LogError(Me.GetType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message)
            checkv12licenceSQL = "!" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' For Access locations, copies today's Optimise backups back into place when PBS.mdb or
    ''' PBO.mdb is missing, and SQL locations simply return "Success".
    ''' </summary>
    Friend Function recoverDatabases(ByVal dblocation As String) As String
        Dim result As String

        Try
            If isSQLConnection(dblocation, "") Then
                recoverDatabases = "Success"
                Exit Function
            End If
            ' A "!" result from getLockStatus is passed back unchanged, before any folder or file
            ' is touched.
            result = getLockStatus(dblocation, "WRITE", "")
            If Mid(result, 1, 1) = "!" Then
                recoverDatabases = result
                Exit Function
            End If

            ' The ddMMMyy stamp matches the one initialiseDatabases uses for its moved files, so
            ' only a backup taken the same day can be restored.
            Dim curdate As String = Now.ToString("ddMMMyy")
            If Not System.IO.Directory.Exists(dblocation & "\Optimise") Then
                System.IO.Directory.CreateDirectory(dblocation & "\Optimise")
            End If

            ' PBS is handled first, so if PBO then has no backup, the PBS restore stays in place
            ' while the call reports the missing PBO.
            If Not System.IO.File.Exists(dblocation & "\PBS.mdb") Then
                If System.IO.File.Exists(dblocation & "\Optimise\PBS" & curdate & ".mdb") Then
                    System.IO.File.Copy(dblocation & "\Optimise\PBS" & curdate & ".mdb", dblocation & "\PBS.mdb", True)
                Else
                    recoverDatabases = "!" & "Missing Database:PBS (Optimise copy not available)"
                    Exit Function
                End If
            End If
            If Not System.IO.File.Exists(dblocation & "\PBO.mdb") Then
                If System.IO.File.Exists(dblocation & "\Optimise\PBO" & curdate & ".mdb") Then
                    System.IO.File.Copy(dblocation & "\Optimise\PBO" & curdate & ".mdb", dblocation & "\PBO.mdb", True)
                Else
                    recoverDatabases = "!" & "Missing Database:PBO  (Optimise copy not available)"
                    Exit Function
                End If

            End If
            recoverDatabases = "Success"

        Catch ex As Exception
            ' Errors here are stored in errorMessage rather than passed to LogError.
            errorMessage = ex.Message
            recoverDatabases = "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Needs exclusive access to both files, moves PBS.MDB and PBO.MDB into Optimise as copies
    ''' stamped with today's date, copies those to PBSold and PBOold, and then creates empty PBSNEW
    ''' and PBONEW there. A dbVersion below 64, the default being 32, is passed to CreateDatabase,
    ''' and anything else copies the pbs40.mdb template from the application folder.
    ''' </summary>
    Friend Function initialiseDatabases(ByVal dbLocation As String, Optional ByVal dbVersion As Integer = 32) As String
        Dim pCurDate As String = Now.ToString("ddMMMyy")
        Dim tdf As Database
        Dim db As Database

        Try
            ' Or evaluates both checks, so recovery runs when either file is missing, and a failed
            ' recovery stops the call.
            If Not System.IO.File.Exists(dbLocation & "\PBS.MDB") Or Not System.IO.File.Exists(dbLocation & "\PBO.MDB") Then
                ' restore primary databases
                If Mid(recoverDatabases(dbLocation), 1, 1) = "!" Then Throw New Exception("Primary databases Not available.")
            End If


            Dim pConnect As String
            Try
                ' Opening with exclusive set to True fails while another connection holds the
                ' file, and that failure becomes the message asking users to close their
                ' connections.
                db = DBEngine.OpenDatabase(dbLocation & "\PBS.mdb", True, False, ";pwd=" & dbPwd)
                db.Close()
                db = DBEngine.OpenDatabase(dbLocation & "\PBO.mdb", True, False, ";pwd=" & dbPwd)
                db.Close()

            Catch ex As Exception
                Throw New Exception("First make sure all users have closed their connections To the database:" & ex.Message)
            End Try


            '.......remove old databases............

            Try
                ' Failures while deleting the .OLD files are ignored and do not stop the call.
                If System.IO.File.Exists(dbLocation & "\PBS.OLD") Then System.IO.File.Delete(dbLocation & "\PBS.OLD")
                If System.IO.File.Exists(dbLocation & "\PBO.OLD") Then System.IO.File.Delete(dbLocation & "\PBO.OLD")
            Catch ex As Exception
            End Try

            ' rename current databases

            Try
                If Not Directory.Exists(dbLocation & "\Optimise") Then Directory.CreateDirectory(dbLocation & "\Optimise")
                ' Today's existing backups are deleted first so the Move below does not hit an
                ' existing target, and a second run on the same day replaces the earlier backup.
                If File.Exists(dbLocation & "\Optimise\PBS" & pCurDate & ".mdb") Then File.Delete(dbLocation & "\Optimise\PBS" & pCurDate & ".mdb")
                If File.Exists(dbLocation & "\Optimise\PBO" & pCurDate & ".mdb") Then File.Delete(dbLocation & "\Optimise\PBO" & pCurDate & ".mdb")
                Try
                    System.IO.File.Move(dbLocation & "\PBS.MDB", dbLocation & "\Optimise\PBS" & pCurDate & ".mdb")
                Catch ex2 As Exception
                    Throw New Exception(ex2.Message)
                End Try

                Try
                    System.IO.File.Move(dbLocation & "\PBO.MDB", dbLocation & "\Optimise\PBO" & pCurDate & ".mdb")
                Catch ex2 As Exception
                    ' If moving PBO fails, PBS is moved back so the folder is not left without PBS
                    ' while PBO is still in place.
                    System.IO.File.Move(dbLocation & "\Optimise\PBS" & pCurDate & ".mdb", dbLocation & "\PBS.MDB") 'to restore the pbs database
                    Throw New Exception(ex2.Message)

                End Try


            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

            Try
                If Not Directory.Exists(dbLocation & "\Optimise") Then Directory.CreateDirectory(dbLocation & "\Optimise")
                ' Overwriting keeps PBSold and PBOold in line with the backups just made.
                System.IO.File.Copy(dbLocation & "\Optimise\PBS" & pCurDate & ".mdb", dbLocation & "\Optimise\PBSold.mdb", True)
                System.IO.File.Copy(dbLocation & "\Optimise\PBO" & pCurDate & ".mdb", dbLocation & "\Optimise\PBOold.mdb", True)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            ' pConnect is passed to CreateDatabase as the locale argument for both new files.
            pConnect = ";LANGID=0x0809;CP=1252;COUNTRY=0"
            Try
                ' Leftover PBSNEW and PBONEW files are deleted first, because CreateDatabase does
                ' not overwrite an existing file.
                If System.IO.File.Exists(dbLocation & "\Optimise\PBSNEW.MDB") Then System.IO.File.Delete(dbLocation & "\Optimise\PBSNEW.mdb")
                If System.IO.File.Exists(dbLocation & "\Optimise\PBONEW.MDB") Then System.IO.File.Delete(dbLocation & "\Optimise\PBONEW.mdb")
                If dbVersion < 64 Then
                    tdf = DBEngine.CreateDatabase(dbLocation & "\Optimise\PBSNEW.MDB", pConnect, dbVersion)
                    db = DBEngine.CreateDatabase(dbLocation & "\Optimise\PBONEW.MDB", pConnect, dbVersion)
                    tdf.Close()
                    db.Close()
                Else
                    System.IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "Database\pbs40.mdb", dbLocation & "\Optimise\PBSNEW.MDB", True)
                    System.IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "Database\pbs40.mdb", dbLocation & "\Optimise\PBONEW.MDB", True)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            initialiseDatabases = "Success"
            Exit Function
        Catch ex2 As Exception
            ' Inner blocks rethrow with their original message, so each failure is logged once
            ' here and returned with the "!" prefix.
            LogError(Me.GetType.Name & " :    " & System.Reflection.MethodInfo.GetCurrentMethod.Name, ex2.Message)
            initialiseDatabases = "!" & ex2.Message

            Exit Function
        End Try
    End Function

End Class
