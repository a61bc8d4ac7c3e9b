' Renames supplier codes and reassigns preferred suppliers in an Access database opened through
' DAO, and runs SQL passed in by the caller against such databases. changeSuppCode either rewrites
' the preferred supplier fields on products or renames one supplier across its related tables.
' InsertDataSQL runs one statement and reads back a UID, and UpdateSQL runs a batch of statements.
' Each method turns a short location string into a folder path before opening the database. Errors
' caught in any of them are logged and returned as the message prefixed with "!".
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Web
Imports System.Web.HttpContext
Imports PeachDataServerSQL.PBS
Imports System.Data.OleDb
Partial Public Class WelriNia

    ''' <summary>
    ''' The two flags choose the mode. PrefSuppYN or PrefSupp2YN (or both) moves products from
    ''' oldSuppCode to newSuppCode, filtered by group and subgroup when these are given. With both
    ''' flags false, the supplier itself is renamed everywhere it is referenced. Returns "Success",
    ''' or "!" followed by the reason.
    ''' </summary>
    Friend Function changeSuppCode(ByVal DBLocation As String, ByVal oldSuppCode As String, ByVal newSuppCode As String, ByVal PrefSuppYN As Boolean, PrefSupp2YN As Boolean, ByVal groupCode As String, ByVal subGroup As String) As String
        Dim sqlExec As String = ""
        ' "^" becomes "&" and "`" becomes "<", so "A^B" arrives as "A^B" and is stored as "A&B".
        ' Seek uses these restored codes directly.
        oldSuppCode = oldSuppCode.Replace("^", "&").Replace("`", "<")
        newSuppCode = newSuppCode.Replace("^", "&").Replace("`", "<")
        ' Only the SQL literals get doubled quotes, so "O'Neil" becomes 'O''Neil' inside the
        ' statements.
        Dim oldSuppSQL As String = oldSuppCode.Replace("'", "''")
        Dim newSuppSQL As String = newSuppCode.Replace("'", "''")
        Dim db As Database = Nothing
        Try
            ' A lock reply starting with "!" is returned as it is, before the database is opened.
            Dim lockResp As String = getLockStatus(DBLocation, "WRITE", "")
            If Mid(lockResp, 1, 1) = "!" Then
                Return lockResp
            End If

            Dim pbsdb As String = "pbs.mdb"
            ' The path is lower-cased first so the "./" test ignores case. Replace swaps every
            ' "./" in the string, not only the leading one.
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", AppDomain.CurrentDomain.BaseDirectory)
                DBLocation = DBLocation.Replace("/", "\")
            End If
            ' DAO opens pbs.mdb in that folder shared and writable, using the class's dbPwd.
            db = DBEngine.OpenDatabase((DBLocation & "\" & pbsdb), False, False, ";pwd=" & dbPwd)
            Dim rst As Recordset
            Dim CsgnYN As Boolean
            Dim PbsDate As Date
            Dim GLYN As Boolean
            rst = db.OpenRecordset("Info")
            CsgnYN = rst.Fields("CsgnYN").Value
            PbsDate = rst.Fields("PbsDate").Value
            ' GLYN later decides whether GLTRN credit codes are renamed.
            GLYN = rst.Fields("GLYN").Value
            rst.Close()

            Dim supprst As Recordset
            supprst = db.OpenRecordset("Supplier")
            ' Every Seek below depends on this index being set on the SuppCode key.
            supprst.Index = "SuppCode"
            If PrefSuppYN Then
                ' A blank old code skips the existence check, and the update then applies to every
                ' product regardless of its current preferred supplier.
                If Trim(oldSuppCode) > "" Then supprst.Seek("=", oldSuppCode)
                If Trim(oldSuppCode) > "" AndAlso supprst.NoMatch Then
                    Throw New Exception("Supplier Code: " & oldSuppCode & " does not exist.")
                End If
                supprst.Seek("=", newSuppCode)
                If supprst.NoMatch Then
                    Throw New Exception("Supplier Code: " & newSuppCode & "  does not exist.")
                End If
                ' PART >' ' keeps only rows whose part sorts after a space, so rows with a blank
                ' part are left alone. Group and subgroup filters are trimmed, and their quotes
                ' are doubled.
                sqlExec = "UPDATE Product Set PrefSupp = '" & newSuppSQL & "' WHERE PART >' ' "
                If Trim(oldSuppCode) > "" Then
                    sqlExec = sqlExec & " and PrefSupp = '" & oldSuppSQL & "'"
                End If
                If Trim(groupCode) > "" Then
                    sqlExec = sqlExec & " and GrpCode ='" & Trim(groupCode).Replace("'", "''") & "'"
                End If
                If Trim(subGroup) > "" Then
                    sqlExec = sqlExec & " and SubGroup ='" & Trim(subGroup).Replace("'", "''") & "'"
                End If

                db.Execute(sqlExec)
            End If
            ' When both flags are true, this block runs after the PrefSupp update with the same
            ' checks and filters, this time on PrefSupp2.
            If PrefSupp2YN Then
                If Trim(oldSuppCode) > "" Then supprst.Seek("=", oldSuppCode)
                If Trim(oldSuppCode) > "" AndAlso supprst.NoMatch Then
                    Throw New Exception("Supplier Code: " & oldSuppCode & " does not exist.")
                End If
                supprst.Seek("=", newSuppCode)
                If supprst.NoMatch Then
                    Throw New Exception("Supplier Code: " & newSuppCode & "  does not exist.")
                End If
                sqlExec = "UPDATE Product Set PrefSupp2 = '" & newSuppSQL & "' WHERE PART >' ' "
                If Trim(oldSuppCode) > "" Then
                    sqlExec = sqlExec & " and PrefSupp2 = '" & oldSuppSQL & "'"
                End If
                If Trim(groupCode) > "" Then
                    sqlExec = sqlExec & " and GrpCode ='" & Trim(groupCode).Replace("'", "''") & "'"
                End If
                If Trim(subGroup) > "" Then
                    sqlExec = sqlExec & " and SubGroup ='" & Trim(subGroup).Replace("'", "''") & "'"
                End If
                db.Execute(sqlExec)
            End If

            ' Rename mode needs the old code to exist and the new one to be free. This prevents
            ' two suppliers from being merged under one code.
            If PrefSuppYN = False And PrefSupp2YN = False Then
                supprst.Seek("=", oldSuppCode)
                If supprst.NoMatch Then
                    Throw New Exception("Supplier Code: " & oldSuppCode & " does not exist.")
                End If
                supprst.Seek("=", newSuppCode)
                If supprst.NoMatch = False Then
                    Throw New Exception("Supplier Code: " & newSuppCode & "  already exists.")
                End If
                'Relationships to update the newSuppCode
                sqlExec = "UPDATE Supplier Set SuppCode = '" & newSuppSQL & "' WHERE SuppCode = '" & oldSuppSQL & "'"
                ' The statements run one after another and no transaction is opened here. An error
                ' part-way through leaves the earlier updates applied and returns "!" with the
                ' message.
                db.Execute(sqlExec)

                ' Only GI, SO and SP transactions carry the new code. Transactions of other types
                ' keep the old one.
                sqlExec = "UPDATE pbs.PbsTrans Set SuppCode = '" & newSuppSQL & "' WHERE SuppCode = '" & oldSuppSQL & "' and (trntype ='GI' or trntype = 'SO' or trntype = 'SP')"
                sqlExec = setDBOpenString(sqlExec, DBLocation)
                db.Execute(sqlExec)
                sqlExec = "UPDATE Contacts Set SuppCode = '" & newSuppSQL & "' WHERE SuppCode = '" & oldSuppSQL & "' "
                sqlExec = setDBOpenString(sqlExec, DBLocation)
                db.Execute(sqlExec)
                ' Stock transactions hold the supplier in Reference, and only for GI and SO types.
                sqlExec = "UPDATE pbs.StkTrans Set Reference = '" & newSuppSQL & "' WHERE Reference = '" & oldSuppSQL & "' and (trntype ='GI' or trntype = 'SO' )"
                sqlExec = setDBOpenString(sqlExec, DBLocation)
                db.Execute(sqlExec)

                sqlExec = "UPDATE pbo.PbsTrans Set SuppCode = '" & newSuppSQL & "' WHERE SuppCode = '" & oldSuppSQL & "' and (trntype ='GI' or trntype = 'SO'  or trntype = 'SP')"
                sqlExec = setDBOpenString(sqlExec, DBLocation)
                db.Execute(sqlExec)
                sqlExec = "UPDATE pbo.StkTrans Set Reference = '" & newSuppSQL & "' WHERE Reference = '" & oldSuppSQL & "' and (trntype ='GI' or trntype = 'SO' )"
                sqlExec = setDBOpenString(sqlExec, DBLocation)
                db.Execute(sqlExec)

                sqlExec = "UPDATE pbs.PbsTrans Set BillTo = '" & newSuppSQL & "' WHERE BillTo = '" & oldSuppSQL & "' and (trntype ='GI' or trntype = 'SO' or trntype = 'SP')"
                sqlExec = setDBOpenString(sqlExec, DBLocation)
                db.Execute(sqlExec)
                sqlExec = "UPDATE pbo.PbsTrans Set BillTo = '" & newSuppSQL & "' WHERE BillTo = '" & oldSuppSQL & "' and (trntype ='GI' or trntype = 'SO' or trntype = 'SP')"
                sqlExec = setDBOpenString(sqlExec, DBLocation)
                db.Execute(sqlExec)
                sqlExec = "UPDATE SuppGrph Set SuppCode = '" & newSuppSQL & "' WHERE SuppCode = '" & oldSuppSQL & "'"
                db.Execute(sqlExec)

                sqlExec = "UPDATE Prodalt Set SuppCode = '" & newSuppSQL & "' WHERE SuppCode = '" & oldSuppSQL & "'"
                db.Execute(sqlExec)
                sqlExec = "UPDATE Product Set PrefSupp = '" & newSuppSQL & "' WHERE PrefSupp = '" & oldSuppSQL & "'"
                db.Execute(sqlExec)
                sqlExec = "UPDATE Product Set PrefSupp2 = '" & newSuppSQL & "' WHERE PrefSupp2 = '" & oldSuppSQL & "'"
                db.Execute(sqlExec)

                ' CustSupp is trimmed before the comparison, so a stored "ABC  " still matches
                ' "ABC". GLTRN below is compared the same way.
                sqlExec = "UPDATE INVPMT Set CustSupp = '" & newSuppSQL & "' WHERE trim(CustSupp) = '" & oldSuppSQL & "'"
                db.Execute(sqlExec)

                ' Other suppliers that bill to the renamed one are repointed as well.
                sqlExec = "UPDATE Supplier Set BillTo = '" & newSuppSQL & "' WHERE BillTo = '" & oldSuppSQL & "'"
                db.Execute(sqlExec)
                If GLYN Then
                    sqlExec = "UPDATE GLTRN Set CredCode = '" & newSuppSQL & "' WHERE trim(CredCode) = '" & oldSuppSQL & "'"
                    db.Execute(sqlExec)
                End If
            End If
            ' On success the database is closed here. The Catch path hands it to closeDB instead.
            db.Close()
            Return "Success"
        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(db)
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs updSQL and then getSQL against dbLocation plus db. Returns the UID from getSQL's last
    ''' row, "" when that query returns no rows, or "!" and the message on error.
    ''' </summary>
    Friend Function InsertDataSQL(ByVal updSQL As String, ByVal getSQL As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "") As String
        updSQL = setDBOpenString(updSQL, dbLocation)
        getSQL = setDBOpenString(getSQL, dbLocation)

        ' With a remote server given, both statements are forwarded unchanged and nothing is
        ' opened locally.
        If RemoteServerIP > "" Then
            Return insertRemoteDataSQL(updSQL, getSQL, dbLocation, db, RemoteServerIP)
        End If

        If dbLocation = "." Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        ' A location without a backslash is read as dotted. A name with no dot gets a leading "\"
        ' ("data" becomes "\data"), and every dot then becomes a backslash ("c.data" becomes
        ' "c\data").
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If

        ' An empty location falls back to c:\pbsvb, and a trailing backslash is added so db can be
        ' appended directly.
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Not Right(dbLocation, 1) = "\" Then
            dbLocation = dbLocation & "\"
        End If

        Dim ronDB As Database
        Dim RefNo As String = ""
        Try
            Dim rs1 As Recordset
            Dim sw As New Stopwatch()
            sw.Start()
            ronDB = DBEngine.OpenDatabase((dbLocation & db), False, False, ";pwd=" & dbPwd)
            ronDB.Execute(updSQL)

            ' MoveLast makes the last returned row supply the UID, so getSQL's ordering decides
            ' which value comes back.
            rs1 = ronDB.OpenRecordset(getSQL)
            If rs1.RecordCount > 0 Then
                rs1.MoveLast()
                'do some thing with recordset to extract UID
                RefNo = rs1.Fields("UID").Value
            End If
            rs1.Close()
            ronDB.Close()
            sw.Stop()
            Return RefNo

        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            errorMessage = "!" & ex.Message
            closeDB(ronDB)
            Return "!" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Runs one or more statements against dbLocation plus db. Returns "Success", or a "!" message
    ''' that is also stored in errorMessage.
    ''' </summary>
    Friend Function UpdateSQL(ByVal sqlExec As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String

        ' Either spelling of a peach\peachacc location is redirected to p:\peachacc.
        If InStr(LCase(dbLocation), "peach\peachacc") > 0 Or InStr(LCase(dbLocation), "peach\\peachacc") > 0 Then
            dbLocation = "p:\peachacc"
        End If

        ' A server string containing "localhost" in any case is treated as local.
        If RemoteServerIP > "" And InStr(LCase(RemoteServerIP), "localhost") = 0 Then
            Return UpdateRemoteSQL(sqlExec, dbLocation, db, RemoteServerIP, ownerLock, key)
        End If

        ' Passing ownerLock as True skips the write-lock check.
        If ownerLock = False Then
            Dim lockResp As String = getLockStatus(dbLocation, "WRITE", "")
            If Mid(lockResp, 1, 1) = "!" Then
                errorMessage = lockResp
                Return lockResp
            End If
        End If

        Dim sqlSplitter As String = ""
        Dim sqlCommandSplitter As String = ""
        Dim mySQLSplitter As String = ""
        sqlSplitter = Chr(149)
        sqlCommandSplitter = Chr(151)
        mySQLSplitter = Chr(155)
        ' The markers "~~", "~_" and "~|" are first replaced by three separator characters.
        sqlExec = sqlExec.Replace("^", "&").Replace("`", "<")
        sqlExec = sqlExec.Replace("~~", sqlSplitter)
        sqlExec = sqlExec.Replace("~_", sqlCommandSplitter)
        sqlExec = sqlExec.Replace("~|", mySQLSplitter)
        If dbLocation = "." Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory
        End If
        If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If
        If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, ".") = 0 Then
                dbLocation = "\" & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
        End If
        If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
        End If
        If Not Right(dbLocation, 1) = "\" Then
            dbLocation = dbLocation & "\"
        End If

        ' Locations that contain a \reports\ folder are passed through setDBLcn before opening.
        If InStr(LCase(dbLocation), "\reports\") > 0 Then
            dbLocation = setDBLcn(dbLocation)
        End If

        Dim ronDB As Database
        Try

            Dim sw As New Stopwatch()
            sw.Start()
            ronDB = DBEngine.OpenDatabase((dbLocation & db), False, False, ";pwd=" & dbPwd)
            ' Only the "~|" separator splits the batch. Statements run in order, and the first
            ' failure stops the rest while earlier ones stay applied.
            Dim SQLCommands() As String = sqlExec.Split(mySQLSplitter)
            For Each SingleSQL As String In SQLCommands
                SingleSQL = setDBOpenString(SingleSQL, dbLocation)
                ronDB.Execute(SingleSQL)
            Next
            ronDB.Close()
            sw.Stop()
            Return Trim("Success")
        Catch ex As Exception
            ' The log entry carries the whole batch text after the marker replacements.
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message & ":" & sqlExec)
            errorMessage = "!" & ex.Message
            closeDB(ronDB)
            Return "!" & ex.Message
        End Try
    End Function

End Class
