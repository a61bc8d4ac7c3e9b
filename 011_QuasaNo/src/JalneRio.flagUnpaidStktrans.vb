' Flags stock transactions whose linked record is still unpaid, checks the stored licence number
' and its expiry, and manages the Access .mdb files behind the system. The file handling covers
' restoring missing live databases from dated copies, moving the live pair aside and preparing
' blank replacements, building one year's history database, and rolling back to saved "old"
' copies. Every method returns "Success" or another message, and signals failure with a leading
' "!". initialiseDatabases calls recoverDatabases and tests that first character. The dated copies
' in the Optimise folder, named by the current day, tie recovery and initialisation together.
Option Strict Off
Imports System.Data.SqlClient
Imports Peach.Utilities
Imports Microsoft.Office.Interop
Imports System.Web.HttpContext
Imports System.IO
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Data.OleDb

Partial Public Class JalneRio

    ''' <summary>
    ''' Walks stktrans in due-date order and sets FileStatus to "U" on rows whose paired Pbstrans
    ''' row has a non-zero Unpaid value. It clears a stale "U" from rows that no longer qualify.
    ''' Rows whose duedate is not a date are deleted on the way. Returns "Success", or "!" plus the
    ''' exception message after closing whatever was opened.
    ''' </summary>
    Friend Function flagUnpaidStktrans(ByVal db As String, ByVal fromdate As String, ByVal todate As String) As String
        Dim mydbe As Microsoft.Office.Interop.Access.Dao.Database, mypbsTrans As Microsoft.Office.Interop.Access.Dao.Recordset, myTrans As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim unPaidFound As Boolean, observedCount As Integer, inScopeCount As Integer
        Dim inScope As Boolean
        Dim lastID As String, fDate As Date, tdate As Date, trnType As String

        Try
            ' Opened shared, because the exclusive argument is False. Other users may hold the
            ' file open while rows are edited and deleted.
            mydbe = DBEngine.OpenDatabase(db, False, False, ";pwd=" + dbPwd)
            mypbsTrans = mydbe.OpenRecordset("Pbstrans")
            ' Seek only works against the current index, so both recordsets must have their index
            ' set before the loop.
            mypbsTrans.Index = "ID"
            myTrans = mydbe.OpenRecordset("stktrans", , , )
            ' Scanning in ascending Duedate order is what allows the loop to stop at the first row
            ' past todate.
            myTrans.Index = "Duedate"
            observedCount = 0
            inScopeCount = 0
            unPaidFound = False
            inScope = False
            lastID = ""
            fDate = CDate(fromdate)
            tdate = CDate(todate)
            If myTrans.RecordCount > 0 Then
                myTrans.MoveFirst()
                Do While Not myTrans.EOF
                    observedCount += 1
                    ' first make sure dates are valid
                    If Not IsDate(myTrans.Fields("duedate").Value) Then
                        ' The deleted row is skipped, and MoveNext below carries on from the next
                        ' record.
                        DeleteRec(myTrans)
                    Else
                        ' Every later row in the Duedate index is at least as late, so nothing
                        ' after this row can fall in range.
                        If myTrans.Fields("duedate").Value > todate Then
                            Exit Do
                        Else
                            ' process in scope
                            If (myTrans.Fields("duedate").Value >= fromdate) Then
                                inScope = True
                                ' A row that repeats the ID of the previous in-range row is
                                ' re-evaluated only if that earlier row was found unpaid.
                                ' Otherwise unPaidFound stays False and the row falls through to
                                ' the clearing branch below.
                                If (myTrans.Fields("ID").Value & "" = lastID) Then
                                    If Not unPaidFound Then inScope = False
                                End If
                                If inScope Then
                                    ' Reset before each evaluation so a result never carries over
                                    ' unless the same-ID rule above kept this row out of scope.
                                    unPaidFound = False
                                    trnType = (myTrans.Fields("TrnType").Value & "")
                                    ' Only IE and GI rows look up Pbstrans. Any other type leaves
                                    ' unPaidFound False, so an existing "U" on it is cleared.
                                    If trnType = "IE" Or trnType = "GI" Then
                                        inScopeCount += 1
                                        mypbsTrans.Seek("=", myTrans.Fields("ID").Value & "")
                                        If Not mypbsTrans.NoMatch Then
                                            ' Val reads the leading number, so "12.50" gives 12.5
                                            ' and sets the flag, while "0", "" or Null (through &
                                            ' "") give 0. A missing Pbstrans row (NoMatch) also
                                            ' leaves the flag unset.
                                            If Val((mypbsTrans.Fields("Unpaid").Value & "")) <> 0 Then unPaidFound = True
                                        End If
                                    End If
                                End If
                                If unPaidFound Then
                                    EditRec(myTrans)
                                    myTrans.Fields("FileStatus").Value = "U"
                                    UpdateRec(myTrans)
                                Else
                                    ' Rows are only written when the flag must be removed. A row
                                    ' already without "U" is left untouched.
                                    If Trim(myTrans.Fields("FileStatus").Value & "") = "U" Then
                                        EditRec(myTrans)
                                        myTrans.Fields("FileStatus").Value = DBNull.Value
                                        UpdateRec(myTrans)
                                    End If
                                End If
                                ' Only in-range rows update lastID, so the repeat test compares
                                ' against the last row that was actually processed.
                                lastID = myTrans.Fields("ID").Value & ""
                            End If
                        End If
                    End If
                    myTrans.MoveNext()
                Loop
            End If
            mypbsTrans.Close()
            myTrans.Close()
            mydbe.Close()
            Return "Success"
        Catch ex As Exception
            ' On failure, every handle is passed to the close helpers regardless of how far
            ' opening got.
            closeRS(myTrans)
            closeRS(mypbsTrans)
            closeDB(mydbe)
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Checks the licence number stored in the info table and the time left before the licence
    ''' date. It reads only the first row of info and of pbsinfo. Returns "success" when the check
    ''' passes, and a "!" message when the number does not match, the licence has expired, or fewer
    ''' than 30 days remain. Errors such as a missing field are logged and returned with "!".
    ''' </summary>
    Friend Function checkv12licence(ByVal dbLocation As String, ByVal computerid As String, ByVal username As String) As String
        Dim mydbe As Microsoft.Office.Interop.Access.Dao.Database
        Dim myInfo As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim myinfo2 As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim errmsg As String
        errmsg = ""
        Try
            mydbe = DBEngine.OpenDatabase(dbLocation & "\pbs.mdb", False, False, ";pwd=" + dbPwd)
            myInfo = mydbe.OpenRecordset("select name,pbsdate,licdate,licence from info")
            myinfo2 = mydbe.OpenRecordset("select maxusers from pbsinfo")

            Dim anumber As Double = 30000000
            Dim companyName As Object, licdate As Date, pbsdate As Date, number As Double, userCount As Integer
            Dim alpha1, alpha2 As Integer, mDay As Integer
            Dim valid As Boolean

            companyName = myInfo.Fields("Name").Value & ""
            licdate = myInfo.Fields("LicDate").Value
            pbsdate = myInfo.Fields("PbsDate").Value
            number = Val(myInfo.Fields("Licence").Value & "")
            userCount = Val(myinfo2.Fields("MaxUsers").Value & "")
            valid = True
            errmsg = "success"
            licdate = myInfo.Fields("LicDate").Value

            ' The two-digit year is shifted when below 80: 2023 gives 23, then 103, while 1995
            ' stays 95.
            alpha1 = Year(licdate) Mod 100
            If alpha1 < 80 Then alpha1 = alpha1 + 80
            alpha2 = Month(licdate)
            mDay = Day(licdate)
            ' The expected number adds, to the starting constant, the character codes of the first
            ' three characters of the company name. These are weighted by the cubed year factor,
            ' the squared month and the day, plus 77 per allowed user. A name shorter than three
            ' characters makes Asc fail, which the Catch turns into a "!" result.
            anumber += Asc(Mid(companyName, 1, 1)) * alpha1 * alpha1 * alpha1
            anumber += Asc(Mid(companyName, 2, 1)) * alpha2 * alpha2
            anumber += Asc(Mid(companyName, 3, 1)) * mDay
            anumber += Val(userCount) * 77
            ' Only the first eight characters of the two numbers' string forms are compared, so
            ' digits beyond that and trailing differences are ignored.
            If Not Mid(Trim(anumber), 1, 8) = Mid(Trim(number), 1, 8) Then
                errmsg = "!Incorrect licence number"
                valid = False
            Else
                Dim nn As Integer
                ' Days from the system date stored in PbsDate to the licence date. A negative
                ' result means PbsDate is already past the licence date.
                nn = CInt(DateDiff("d", pbsdate, licdate))
                If nn < 0 Then
                    errmsg = "!Licence has expired. Please contact Contoso Support"
                    valid = False
                Else
                    ' The near-expiry notice carries the "!" prefix like the real errors, so
                    ' callers that only test the first character treat it as a failure too.
                    If nn < 30 Then errmsg = "!Software Licence will expire in: " & nn
                End If
            End If
            Return errmsg
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Restores pbs.mdb and pbo.mdb from today's dated copies in the Optimise folder when either
    ''' live file is missing. A "!" from getLockStatus is passed straight back before any file is
    ''' touched.
    ''' </summary>
    Friend Function recoverDatabases(ByVal dblocation As String) As String
        Try
            Dim lockStatus As String = getLockStatus(dblocation, "READ", "")
            If Mid(lockStatus, 1, 1) = "!" Then Return lockStatus
            ' Day, abbreviated month and two-digit year. This must produce the same name
            ' initialiseDatabases used, so a copy made on an earlier day is not found here.
            Dim tday As String = Now.ToString("ddMMMyy")
            If Not Directory.Exists(dblocation & "/Optimise") Then Directory.CreateDirectory(dblocation & "/Optimise")
            ' pbs.mdb is handled first. If its copy is missing, the method returns before pbo.mdb
            ' is checked.
            If Not File.Exists(dblocation & "/pbs.mdb") Then
                If File.Exists(dblocation & "/Optimise/PBS" & tday & ".mdb") Then
                    File.Copy(dblocation & "/Optimise/PBS" & tday & ".mdb", dblocation & "/pbs.mdb", True)
                Else
                    Return "!Missing Database:PBS (Optimise copy not available)"
                End If
            End If
            If Not File.Exists(dblocation & "/pbo.mdb") Then
                If File.Exists(dblocation & "/Optimise/PBO" & tday & ".mdb") Then
                    File.Copy(dblocation & "/Optimise/PBO" & tday & ".mdb", dblocation & "/pbo.mdb", True)
                Else
                    Return "!Missing Database:PBO  (Optimise copy not available)"
                End If
            End If
            Return "Success"
        Catch ex As Exception
            errorMessage = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Moves the live pbs.mdb and pbo.mdb aside into dated files in Optimise and also saves them as
    ''' PBSold.mdb and PBOold.mdb. It then leaves empty PBSNEW.MDB and PBONEW.MDB there. On success
    ''' the live pair no longer exists at dbLocation. Every failure is logged and returned as "!"
    ''' plus the message.
    ''' </summary>
    Friend Function initialiseDatabases(ByVal dbLocation As String, Optional ByVal dbVersion As Integer = 32) As String
        Dim tday As String = Now.ToString("ddMMMyy")
        Try
            ' If either live file is absent, recoverDatabases must bring both back from today's
            ' copies, or the whole operation stops.
            If Not File.Exists(dbLocation & "/pbs.mdb") Or Not File.Exists(dbLocation & "/pbo.mdb") Then
                If Mid(recoverDatabases(dbLocation), 1, 1) = "!" Then Throw New Exception("Primary databases Not available.")
            End If
            Dim mydbe As Microsoft.Office.Interop.Access.Dao.Database, mydbe2 As Microsoft.Office.Interop.Access.Dao.Database
            Try
                ' Opening each file exclusively and closing it again proves no other user has it
                ' open before the files are moved.
                mydbe = DBEngine.OpenDatabase(dbLocation & "\PBS.mdb", True, False, ";pwd=" + dbPwd)
                mydbe.Close()
                mydbe2 = DBEngine.OpenDatabase(dbLocation & "\PBO.mdb", True, False, ";pwd=" + dbPwd)
                mydbe2.Close()
            Catch ex As Exception
                Throw New Exception("First make sure all users have closed their connections To the database:" & ex.Message)
            End Try
            Try
                ' Leftover .OLD files are removed on a best-effort basis. Any error is swallowed
                ' because the remaining steps do not depend on them.
                If File.Exists(dbLocation & "/PBS.OLD") Then File.Delete(dbLocation & "/PBS.OLD")
                If File.Exists(dbLocation & "/PBO.OLD") Then File.Delete(dbLocation & "/PBO.OLD")
            Catch ex As Exception
                ' we can ignore
            End Try
            Try
                If Not Directory.Exists(dbLocation & "/Optimise") Then Directory.CreateDirectory(dbLocation & "/Optimise")
                ' Any copy already made today is deleted first, because File.Move fails when the
                ' target exists.
                If File.Exists(dbLocation & "/Optimise/PBS" & tday & ".mdb") Then File.Delete(dbLocation & "/Optimise/PBS" & tday & ".mdb")
                If File.Exists(dbLocation & "/Optimise/PBO" & tday & ".mdb") Then File.Delete(dbLocation & "/Optimise/PBO" & tday & ".mdb")
                Try
                    File.Move(dbLocation & "/pbs.mdb", dbLocation & "/Optimise/PBS" & tday & ".mdb")
                Catch exp As Exception
                    Throw New Exception(exp.Message)
                End Try
                Try
                    File.Move(dbLocation & "/pbo.mdb", dbLocation & "/Optimise/PBO" & tday & ".mdb")
                Catch ex As Exception
                    ' If pbo.mdb cannot be moved, pbs.mdb is moved back, so the live pair is not
                    ' left split between folders.
                    File.Move(dbLocation & "/Optimise/PBS" & tday & ".mdb", dbLocation & "/pbs.mdb")
                    Throw New Exception(ex.Message)
                End Try
            Catch exc As Exception
                Throw New Exception(exc.Message)
            End Try
            Try
                If Not Directory.Exists(dbLocation & "/Optimise") Then Directory.CreateDirectory(dbLocation & "/Optimise")
                ' The "old" copies are overwritten each run and are the files resetDatabases
                ' renames back into place.
                File.Copy(dbLocation & "/Optimise/PBS" & tday & ".mdb", dbLocation & "/Optimise/PBSold.mdb", True)
                File.Copy(dbLocation & "/Optimise/PBO" & tday & ".mdb", dbLocation & "/Optimise/PBOold.mdb", True)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Dim options As String = ";LANGID=0x0809;CP=1252;COUNTRY=0"

            Try

                If File.Exists(dbLocation & "/Optimise/PBSNEW.MDB") Then File.Delete(dbLocation & "/Optimise/PBSNEW.MDB")
                If File.Exists(dbLocation & "/Optimise/PBONEW.MDB") Then File.Delete(dbLocation & "/Optimise/PBONEW.MDB")
                ' Versions below 64 are passed to DAO CreateDatabase with the locale options
                ' string. Otherwise a blank pbs40.mdb shipped under the application's database
                ' folder is copied for both files.
                If dbVersion < 64 Then
                    mydbe = DBEngine.CreateDatabase(dbLocation & "\Optimise\PBSNEW.MDB", options, dbVersion)
                    mydbe2 = DBEngine.CreateDatabase(dbLocation & "\Optimise\PBONEW.MDB", options, dbVersion)
                    mydbe.Close()
                    mydbe2.Close()
                Else
                    File.Copy(System.AppDomain.CurrentDomain.BaseDirectory & "database/pbs40.mdb", dbLocation & "/Optimise/PBSNEW.MDB", True)
                    File.Copy(System.AppDomain.CurrentDomain.BaseDirectory & "database/pbs40.mdb", dbLocation & "/Optimise/PBONEW.MDB", True)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " :    " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Prepares Optimise\Pbst&lt;year&gt;.New for one history year. It starts from a copy of the
    ''' existing Pbst&lt;year&gt;.mdb, or from a new database whose tables are created from the
    ''' pbz.mdb copy in the application's database folder. RefreshDB then runs against the template
    ''' and the new file. Any "!" from a step aborts with that message.
    ''' </summary>
    Friend Function initialiseHistoryDatabases(ByVal dbLocation As String, ByVal historyYear As Integer, Optional ByVal dbVersion As Integer = 32) As String
        Dim options As String = ";LANGID=0x0809;CP=1252;COUNTRY=0"
        Dim mydbe As Microsoft.Office.Interop.Access.Dao.Database
        Dim serverLcn As String
        Dim retStr As String = ""
        serverLcn = System.AppDomain.CurrentDomain.BaseDirectory & "database\"
        serverLcn = setDBLcn(serverLcn)
        Try
            ' Str puts a leading space before positive numbers, so Trim is needed for names like
            ' Pbst2023.mdb.
            Dim db As String = "Pbst" & Trim(Str(historyYear)) & ".mdb"
            Dim db2 As String = dbLocation & "\Optimise\Pbst" & Trim(Str(historyYear)) & ".New"
            If Not Directory.Exists(dbLocation & "/Optimise") Then Directory.CreateDirectory(dbLocation & "/Optimise")
            If File.Exists(dbLocation & "/Optimise/Pbst" & Trim(Str(historyYear)) & ".old") Then File.Delete(dbLocation & "/Optimise/Pbst" & Trim(Str(historyYear)) & ".old")
            If File.Exists(db2.Replace("\", "/")) Then File.Delete(db2.Replace("\", "/"))
            ' An existing year database is copied twice: once as the .old backup and once as the
            ' .New working file.
            If File.Exists(dbLocation & "/" & db) Then
                File.Copy(dbLocation & "/" & db, dbLocation & "/Optimise/Pbst" & Trim(Str(historyYear)) & ".old", True)
                File.Copy(dbLocation & "/" & db, db2.Replace("\", "/"), True)
            Else
                If dbVersion < 64 Then
                    mydbe = DBEngine.CreateDatabase(dbLocation & "\Optimise\Pbst" & Trim(Str(historyYear)) & ".New", options, dbVersion)
                    mydbe.Close()
                Else
                    File.Copy(System.AppDomain.CurrentDomain.BaseDirectory & "database/pbs40.mdb", dbLocation & "/Optimise/Pbst" & Trim(Str(historyYear)) & ".New", True)
                End If

                ' Apostrophes in the path are doubled because it is embedded in a quoted IN
                ' clause.
                Dim db2Sql As String = Replace(db2, "'", "''")
                Dim sql As String = "SELECT * INTO [Pbstrans] IN '" & db2Sql & "' FROM [Pbstrans] "
                ' SELECT INTO creates each table in the new file with the source's columns. The
                ' filter limits copied rows to those with ID 'XXINIT' here, or UID 0 in the
                ' statements below.
                sql = sql & "Where ID ='XXINIT'"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [Stktrans] IN '" & db2Sql & "' FROM [Stktrans] "
                sql = sql & "Where ID ='XXINIT'"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [COInv] IN '" & db2Sql & "' FROM [COInv] "
                sql = sql & "Where UID =0"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [SOInv] IN '" & db2Sql & "' FROM [SOInv] "
                sql = sql & "Where UID =0"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [InvPmt] IN '" & db2Sql & "' FROM [InvPmt] "
                sql = sql & "Where UID =0"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [GLTrn] IN '" & db2Sql & "' FROM [GLTrn] "
                sql = sql & "Where UID =0"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [ProdGrph] IN '" & db2Sql & "' FROM [ProdGrph] "
                sql = sql & "Where UID =0"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [CsgnGrph] IN '" & db2Sql & "' FROM [CsgnGrph] "
                sql = sql & "Where UID =0"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [CustGrph] IN '" & db2Sql & "' FROM [CustGrph] "
                sql = sql & "Where UID =0"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [SuppGrph] IN '" & db2Sql & "' FROM [SuppGrph] "
                sql = sql & "Where UID =0"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
                sql = "SELECT * INTO [GLGrph] IN '" & db2Sql & "' FROM [GLGrph] "
                sql = sql & "Where UID =0"
                retStr = UpdateSQL(sql, serverLcn, "pbz.mdb", "", True, "")
                If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
            End If
            ' Runs in both branches, so a copied existing year database also goes through
            ' RefreshDB.
            retStr = RefreshDB(serverLcn & "pbz.mdb", db2)
            If Mid(retStr, 1, 1) = "!" Then Throw New Exception(retStr)
            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Rolls pbs.mdb and pbo.mdb back to PBSold.mdb and PBOold.mdb in dbLocation when the current
    ''' file is missing, smaller than 90000 by getFileSize, or reports zero indexes. Rename moves
    ''' the old file, so it is consumed by a rollback. An error reading the index count stops the
    ''' method with that "!" result.
    ''' </summary>
    Friend Function resetDatabases(ByVal dbLocation As String) As String
        Try

            If File.Exists(dbLocation & "/PBSold.mdb") Then
                If Not File.Exists(dbLocation & "/pbs.mdb") Then
                    Try
                        Rename(dbLocation & "/PBSold.mdb", dbLocation & "/pbs.mdb")
                    Catch ex As Exception
                        Return "!Reset Database" & ex.Message
                    End Try
                Else
                    ' Val of the reported size is compared, so a non-numeric result reads as 0 and
                    ' also triggers the rollback.
                    If Val(getFileSize(dbLocation, "pbs.mdb")) < 90000 Then
                        Try
                            File.Delete(dbLocation & "/pbs.mdb")
                            Rename(dbLocation & "/PBSold.mdb", dbLocation & "/pbs.mdb")
                        Catch ex As Exception
                            Return "!Reset Database" & ex.Message
                        End Try
                    Else
                        ' Only reached for files of normal size. A zero count from
                        ' databaseIndexCount replaces the file, and any other number keeps it.
                        Dim ret As String = databaseIndexCount(dbLocation & "\PBS.MDB")
                        If Mid(ret, 1, 1) = "!" Then Return ret
                        If Val(ret) = 0 Then
                            Try
                                File.Delete(dbLocation & "/pbs.mdb")
                                Rename(dbLocation & "/PBSold.mdb", dbLocation & "/pbs.mdb")
                            Catch ex As Exception
                                Return "!Reset Database" & ex.Message
                            End Try
                        End If
                    End If
                End If
            End If
            ' PBO follows the same three checks as PBS. It is processed even when PBS needed no
            ' change, but it is skipped when the PBS step returned early.
            If File.Exists(dbLocation & "/PBOold.mdb") Then
                If Not File.Exists(dbLocation & "/pbo.mdb") Then
                    Try
                        Rename(dbLocation & "/PBOold.mdb", dbLocation & "/pbo.mdb")
                    Catch ex As Exception
                        Return "!Reset Database" & ex.Message
                    End Try
                Else
                    If Val(getFileSize(dbLocation, "pbo.mdb")) < 90000 Then
                        Try
                            File.Delete(dbLocation & "/pbo.mdb")
                            Rename(dbLocation & "/PBOold.mdb", dbLocation & "/pbo.mdb")
                        Catch ex As Exception
                            Return "!Reset Database" & ex.Message
                        End Try
                    Else
                        Dim ret As String = databaseIndexCount(dbLocation & "\PBO.MDB")
                        If Mid(ret, 1, 1) = "!" Then Return ret
                        If Val(ret) = 0 Then
                            Try
                                File.Delete(dbLocation & "/pbo.mdb")
                                Rename(dbLocation & "/PBOold.mdb", dbLocation & "/pbo.mdb")
                            Catch ex As Exception
                                Return "!Reset Database" & ex.Message
                            End Try
                        End If
                    End If
                End If
            End If

            Return "Success"
        Catch ex As Exception
            LogError(Me.GetType().Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            Return "!" & "Reset Database" & ex.Message
        End Try

    End Function

End Class
