' Changes supplier codes in an Access database and runs caller-supplied SQL against Access files
' through DAO. changeSuppCode works in one of two modes. In the first it points product
' preferred-supplier columns at a different supplier. In the second it renames a supplier code in
' every table that refers to it. After either mode it bumps a posting counter in BusInfo and
' appends an entry to the posting log. InsertDataSQL and UpdateSQL pass statements through
' setDBOpenString and hand off to remote helpers when a server is given. All three rely on shared
' DBEngine, dbPwd and errorMessage, and each returns "!" plus the message on failure.
Option Strict Off

Imports System
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Partial Public Class JalneRio

    ''' <summary>
    ''' Both preferred flags may be true, and then both product columns are updated. With neither
    ''' flag set, the full rename runs. That path needs the old code to exist and the new one not
    ''' to. The result is "Success" or "!" plus an error message.
    ''' </summary>
    Friend Function changeSuppCode(ByVal DBLocation As String, ByVal oldSuppCode As String, ByVal newSuppCode As String,
                               ByVal PrefSuppYN As Boolean, ByVal PrefSupp2YN As Boolean, ByVal groupCode As String, ByVal subGroup As String) As String

        Dim SQL As String = ""

        ' This reverses the "&" to "^" encoding applied when the call is logged below, so "A^B"
        ' arrives as "A&B". The unescaped codes are used for Seek and messages.
        oldSuppCode = oldSuppCode.Replace("^", "&").Replace("`", "<")
        newSuppCode = newSuppCode.Replace("^", "&").Replace("`", "<")

        ' Doubling quotes keeps a code such as "AB'C" inside its SQL literal as 'AB''C'.
        Dim oldCodeSQL As String = oldSuppCode.Replace("'", "''")
        Dim newCodeSQL As String = newSuppCode.Replace("'", "''")

        Dim LockStatus As String
        Dim dbName As String
        Dim DB As Microsoft.Office.Interop.Access.Dao.Database
        Dim Rs As Microsoft.Office.Interop.Access.Dao.Recordset

        Dim CsgnYN, w As Boolean
        Dim ConvDate As Date
        Dim Rs1 As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim LastPostingUID As Double
        Dim PBSLogSQL, syncCode As String

        Try

            ' A lock result starting with "!" is returned unchanged, before the database is
            ' opened.
            LockStatus = getLockStatus(DBLocation, "WRITE", "")

            If Mid(LockStatus, 1, 1) = "!" Then

                Return LockStatus
            End If

            dbName = "pbs.mdb"

            ' The whole path is lowercased, and that lowered form is also what gets logged. A path
            ' "./data" becomes the application base directory plus "data", with forward slashes
            ' turned into backslashes.
            DBLocation = LCase(DBLocation)
            If Left(DBLocation, 2) = "./" Then
                DBLocation = DBLocation.Replace("./", System.AppDomain.CurrentDomain.BaseDirectory())
                DBLocation = DBLocation.Replace("/", "\")
            End If

            ' The database is opened non-exclusive and writable.
            DB = DBEngine.OpenDatabase(DBLocation & "\" & dbName, CType(False, Object),
                                              CType(False, Object), ";pwd=" & dbPwd)

            ' From the Info record, only GLYN (held in w) affects the updates below: it decides
            ' whether GLTRN is changed.
            Rs = DB.OpenRecordset("Info", , )

            CsgnYN = CType(Rs.Fields("CsgnYN").Value, Boolean)
            ConvDate = CType(Rs.Fields("PbsDate").Value, Date)
            w = CType(Rs.Fields("GLYN").Value, Boolean)

            Rs.Close()

            ' The Supplier recordset on the SuppCode index is used only for the Seek existence
            ' checks.
            Rs1 = DB.OpenRecordset("Supplier", , )
            Rs1.Index = "SuppCode"

            ' A blank old code drops the PrefSupp filter, so every product with PART > ' ' gets
            ' the new code. The new code must always exist.
            If PrefSuppYN = True Then
                'check if Supplier Code exists
                If Trim(oldSuppCode) > "" Then Rs1.Seek("=", oldSuppCode)
                If Trim(oldSuppCode) > "" AndAlso Rs1.NoMatch = True Then
                    Throw New System.Exception("Supplier Code: " & oldSuppCode & " does not exist.")

                End If
                Rs1.Seek("=", newSuppCode)
                If Rs1.NoMatch = True Then
                    Throw New System.Exception("Supplier Code: " & newSuppCode & "  does not exist.")

                End If

                ' For example, new "X1", old "X0" and group "G" give: UPDATE Product Set PrefSupp
                ' = 'X1' WHERE PART >' '  and PrefSupp = 'X0' and GrpCode ='G'.
                SQL = "UPDATE Product Set PrefSupp = '" & newCodeSQL & "' WHERE PART >' ' "
                If Trim(oldSuppCode) > "" Then
                    SQL = SQL & " and PrefSupp = '" & oldCodeSQL & "'"
                End If
                If Trim(groupCode) > "" Then
                    SQL = SQL & " and GrpCode ='" & Trim(groupCode).Replace("'", "''") & "'"
                End If
                If Trim(subGroup) > "" Then
                    SQL = SQL & " and SubGroup ='" & Trim(subGroup).Replace("'", "''") & "'"
                End If

                DB.Execute(SQL)
            End If

            If PrefSupp2YN = True Then
                'check if Supplier Code exists
                If Trim(oldSuppCode) > "" Then Rs1.Seek("=", oldSuppCode)
                If Trim(oldSuppCode) > "" AndAlso Rs1.NoMatch = True Then
                    Throw New System.Exception("Supplier Code: " & oldSuppCode & " does not exist.")

                End If
                Rs1.Seek("=", newSuppCode)
                If Rs1.NoMatch = True Then
                    Throw New System.Exception("Supplier Code: " & newSuppCode & "  does not exist.")

                End If

                SQL = "UPDATE Product Set PrefSupp2 = '" & newCodeSQL & "' WHERE PART >' ' "
                If Trim(oldSuppCode) > "" Then
                    SQL = SQL & " and PrefSupp2 = '" & oldCodeSQL & "'"
                End If
                If Trim(groupCode) > "" Then
                    SQL = SQL & " and GrpCode ='" & Trim(groupCode).Replace("'", "''") & "'"
                End If
                If Trim(subGroup) > "" Then
                    SQL = SQL & " and SubGroup ='" & Trim(subGroup).Replace("'", "''") & "'"
                End If

                DB.Execute(SQL)
            End If

            ' Requiring the new code to be absent stops a rename from merging two existing
            ' suppliers.
            If PrefSuppYN = False And PrefSupp2YN = False Then
                'check if Supplier Code exists
                Rs1.Seek("=", oldSuppCode)
                If Rs1.NoMatch = True Then
                    Throw New System.Exception("Supplier Code: " & oldSuppCode & " does not exist.")

                End If
                Rs1.Seek("=", newSuppCode)
                If Rs1.NoMatch = False Then
                    Throw New System.Exception("Supplier Code: " & newSuppCode & "  already exists.")

                End If

                ' Each Execute takes effect on its own. If a later statement fails, the ones
                ' before it stay applied and "!" is returned.
                SQL = "UPDATE Supplier Set SuppCode = '" & newCodeSQL & "' WHERE SuppCode = '" & oldCodeSQL & "'"
                DB.Execute(SQL)

                ' Statements on the pbs. and pbo. tables, and on Contacts, go through
                ' setDBOpenString with DBLocation before running. Only transaction types GI, SO
                ' and SP are changed in PbsTrans. StkTrans holds the supplier in Reference and is
                ' limited to GI and SO.
                SQL = "UPDATE pbs.PbsTrans Set SuppCode = '" & newCodeSQL & "' WHERE SuppCode = '" & oldCodeSQL & "' and (trntype ='GI' or trntype = 'SO' or trntype = 'SP')"
                SQL = setDBOpenString(SQL, DBLocation)
                DB.Execute(SQL)

                SQL = "UPDATE Contacts Set SuppCode = '" & newCodeSQL & "' WHERE SuppCode = '" & oldCodeSQL & "' "
                SQL = setDBOpenString(SQL, DBLocation)
                DB.Execute(SQL)

                SQL = "UPDATE pbs.StkTrans Set Reference = '" & newCodeSQL & "' WHERE Reference = '" & oldCodeSQL & "' and (trntype ='GI' or trntype = 'SO' )"
                SQL = setDBOpenString(SQL, DBLocation)
                DB.Execute(SQL)


                SQL = "UPDATE pbo.PbsTrans Set SuppCode = '" & newCodeSQL & "' WHERE SuppCode = '" & oldCodeSQL & "' and (trntype ='GI' or trntype = 'SO'  or trntype = 'SP')"
                SQL = setDBOpenString(SQL, DBLocation)
                DB.Execute(SQL)

                SQL = "UPDATE pbo.StkTrans Set Reference = '" & newCodeSQL & "' WHERE Reference = '" & oldCodeSQL & "' and (trntype ='GI' or trntype = 'SO' )"
                SQL = setDBOpenString(SQL, DBLocation)
                DB.Execute(SQL)


                SQL = "UPDATE pbs.PbsTrans Set BillTo = '" & newCodeSQL & "' WHERE BillTo = '" & oldCodeSQL & "' and (trntype ='GI' or trntype = 'SO' or trntype = 'SP')"
                SQL = setDBOpenString(SQL, DBLocation)
                DB.Execute(SQL)

                SQL = "UPDATE pbo.PbsTrans Set BillTo = '" & newCodeSQL & "' WHERE BillTo = '" & oldCodeSQL & "' and (trntype ='GI' or trntype = 'SO' or trntype = 'SP')"
                SQL = setDBOpenString(SQL, DBLocation)
                DB.Execute(SQL)

                SQL = "UPDATE SuppGrph Set SuppCode = '" & newCodeSQL & "' WHERE SuppCode = '" & oldCodeSQL & "'"
                DB.Execute(SQL)

                SQL = "UPDATE Prodalt Set SuppCode = '" & newCodeSQL & "' WHERE SuppCode = '" & oldCodeSQL & "'"
                DB.Execute(SQL)

                SQL = "UPDATE Product Set PrefSupp = '" & newCodeSQL & "' WHERE PrefSupp = '" & oldCodeSQL & "'"
                DB.Execute(SQL)

                SQL = "UPDATE Product Set PrefSupp2 = '" & newCodeSQL & "' WHERE PrefSupp2 = '" & oldCodeSQL & "'"
                DB.Execute(SQL)

                ' The stored value is trimmed before comparing, so a padded "X0  " still matches.
                SQL = "UPDATE INVPMT Set CustSupp = '" & newCodeSQL & "' WHERE trim(CustSupp) = '" & oldCodeSQL & "'"
                DB.Execute(SQL)

                SQL = "UPDATE Supplier Set BillTo = '" & newCodeSQL & "' WHERE BillTo = '" & oldCodeSQL & "'"
                DB.Execute(SQL)

                ' GLTRN is changed only when the Info GLYN flag is set.
                If w = True Then
                    SQL = "UPDATE GLTRN Set CredCode = '" & newCodeSQL & "' WHERE trim(CredCode) = '" & oldCodeSQL & "'"
                    DB.Execute(SQL)
                End If

            End If

            ' Every successful mode ends here. Val(... & "") reads a Null counter as 0, so the
            ' first run stores 1. The new value becomes the log's sync code.
            LastPostingUID = 0
            Rs1 = DB.OpenRecordset("Select LastPostingUID from BusInfo", , )
            EditRec(Rs1)

            Rs1.Fields("LastPostingUID").Value = Val(Rs1.Fields("LastPostingUID").Value & "") + 1
            LastPostingUID = Rs1.Fields("LastPostingUID").Value
            UpdateRec(Rs1)
            Rs1.Close()
            ' The database is closed before logging, since updatePBSPostLog only receives the
            ' location.
            DB.Close()


            'Append "FX" entry to the posting log

            If Not processingPBSPostLog Then

                ' Str gives 42 as " 42", and RSet right-aligns that in 10 characters, so the field
                ' is eight spaces followed by "42".
                syncCode = RSet(Str(LastPostingUID), 10)

                ' LSet pads "FX" on the right to 10 characters.
                Dim tranType As String = LSet("FX", 10)
                ' The call is stored as "&"-joined key=value pairs. Any "&" inside a code becomes
                ' "^", so it cannot split a pair. Booleans print as "True" or "False".
                Dim tranData As String = "f=changesuppcode&dblocation=" & DBLocation & "&oldsuppcode=" & oldSuppCode.Replace("&", "^") & "&newsuppcode=" & newSuppCode.Replace("&", "^") & "&prefsuppyn=" & PrefSuppYN & "&prefsupyn2=" & PrefSupp2YN &
                    "&groupcode=" & groupCode & "&subgroup=" & subGroup

                ' CR and LF are stripped so the entry stays on one line. The block is skipped
                ' while processingPBSPostLog is set, so a call made during log processing does not
                ' write a new entry.
                PBSLogSQL = Now.ToString("dd/MM/yyyy HH:mm") & " FNX " & syncCode & " " & tranType & " " & tranData.Replace(vbCr, "").Replace(vbLf, "")
                updatePBSPostLog(DBLocation, PBSLogSQL)

            End If

            Return "Success"


        Catch ex As Exception
            ' Updates executed before the error remain in the database.
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            closeDB(DB)
            Return "!" & ex.Message
        End Try


    End Function


    ''' <summary>
    ''' Runs updSQL, then returns the UID of the last record that getSQL returns. It returns "" when
    ''' getSQL yields no rows and "!" plus a message on error. No lock status is checked here.
    ''' </summary>
    Friend Function InsertDataSQL(ByVal updSQL As String, ByVal getSQL As String,
                                ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "") As String

        'e.g.INSERT INTO PbsTrans
        '    (TransDesc, PartNo,  SuppCode) values 
        '    ('" & Replace(Left(CollAdvCode & " " & CollAdvValue, 30), "'", "''") & "','*','" & CreditCode & "')

        Dim value As String = ""
        updSQL = setDBOpenString(updSQL, dbLocation)
        getSQL = setDBOpenString(getSQL, dbLocation)


        ' The remote helper receives both statements already rewritten by setDBOpenString.
        If RemoteServerIP > "" Then

            Return insertRemoteDataSQL(updSQL, getSQL, dbLocation, db, RemoteServerIP)

        End If


        Dim daoDB As Microsoft.Office.Interop.Access.Dao.Database
        Dim Rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim sw As Stopwatch

        ' Location rules: "." becomes the base directory, and "./x/y" becomes the base directory
        ' plus "x\y". A bare "data" becomes "\data\", "a.b" becomes "a\b\", and an empty value
        ' becomes "c:\pbsvb\". The trailing backslash lets db be appended directly.
        If dbLocation = "." Then dbLocation = System.AppDomain.CurrentDomain.BaseDirectory()

        If Left(dbLocation, 2) = "./" Then
            dbLocation = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
        End If

        If (dbLocation > "" And (InStr(dbLocation, "\") = 0)) Then
            If (InStr(dbLocation, ".") = 0) Then
                dbLocation = "\" & dbLocation
            End If

            dbLocation = dbLocation.Replace(".", "\")
        End If

        If dbLocation = "" Then dbLocation = "c:\pbsvb"
        If Right(dbLocation, 1) <> "\" Then dbLocation = dbLocation & "\"


        Try

            sw = New Stopwatch()
            sw.Start()

            ' The database is opened non-exclusive and writable.
            daoDB = DBEngine.OpenDatabase(dbLocation & db, CType(False, Object),
                                               CType(False, Object), ";pwd=" & dbPwd)

            daoDB.Execute(updSQL)

            Rs = daoDB.OpenRecordset(getSQL, , )

            ' MoveLast means that with several rows, the UID of the last one is returned.
            If Rs.RecordCount > 0 Then
                Rs.MoveLast()
                value = Rs.Fields("UID").Value
            End If


            Rs.Close()
            daoDB.Close()
            sw.Stop()

            Return value

        Catch ex As Exception
            LogError("DataAccess : " & System.Reflection.MethodBase.GetCurrentMethod().Name, ex.Message)
            ' The shared errorMessage is set as well. Any failure inside closeDB is swallowed so
            ' the original message is returned.
            errorMessage = "!" & ex.Message
            Try
                closeDB(daoDB)

            Catch exc As Exception
            End Try

            Return "!" & ex.Message

        End Try


    End Function

    ''' <summary>
    ''' sqlExec can carry several statements separated by "~|". They run in order, and the first
    ''' failure stops the rest. The result is "Success" or "!" plus a message.
    ''' </summary>
    Friend Function UpdateSQL(ByVal sqlExec As String, ByVal dbLocation As String, ByVal db As String, Optional ByVal RemoteServerIP As String = "", Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String

        'e.g.INSERT INTO PbsTrans
        '    (TransDesc, PartNo,  SuppCode) values 
        '    ('" & Replace(Left(CollAdvCode & " " & CollAdvValue, 30), "'", "''") & "','*','" & CreditCode & "')

        Dim LockStatus As String
        Dim daoDB As Microsoft.Office.Interop.Access.Dao.Database

        Dim sqlExecSplit() As String
        Dim sw As Stopwatch
        Dim SQLUpdate As String

        ' Any location containing peach\peachacc, with single or doubled backslashes, is replaced
        ' by the fixed path p:\peachacc.
        If InStr(LCase(dbLocation), "peach\peachacc") > 0 Or InStr(LCase(dbLocation), "peach\\peachacc") > 0 Then
            dbLocation = "p:\peachacc"
        End If


        ' A server name containing "localhost" runs locally. The remote helper gets sqlExec before
        ' any decoding.
        If (RemoteServerIP > "" And (InStr(LCase(RemoteServerIP), "localhost") = 0)) Then

            Return updateRemoteSQL(sqlExec, dbLocation, db, RemoteServerIP, ownerLock, key)

        Else

            ' ownerLock set to True skips the lock check.
            If Not ownerLock Then

                LockStatus = getLockStatus(dbLocation, "WRITE", "")

                If Mid(LockStatus, 1, 1) = "!" Then

                    errorMessage = LockStatus
                    UpdateSQL = LockStatus
                    Exit Function
                End If

            End If

            ' Order matters: "~~" is replaced before "~|", so "~~|" becomes the first marker
            ' followed by "|" and is not treated as a separator.
            Dim vrtmark As String = Chr(149)
            Dim doubletildemark As String = Chr(151)
            Dim vrtLinemark As String = Chr(155)

            sqlExec = sqlExec.Replace("^", "&").Replace("`", "<")

            sqlExec = sqlExec.Replace("~~", vrtmark)
            sqlExec = sqlExec.Replace("~_", doubletildemark)
            sqlExec = sqlExec.Replace("~|", vrtLinemark)

            dbLocation = setDBLocation(dbLocation)

            If (InStr(LCase(dbLocation), "\reports\") > 0) Then
                dbLocation = setDBLcn(dbLocation)
            End If

            Try

                sw = New Stopwatch()
                sw.Start()

                Dim update As Boolean = False
                ' The database is opened exclusively only when the resolved location contains
                ' "\optimise".
                If (InStr(LCase(dbLocation), "\optimise") > 0) Then
                    update = True
                End If
                daoDB = DBEngine.OpenDatabase(dbLocation & db, CType(update, Object),
                                           CType(False, Object), ";pwd=" & dbPwd)

                ' Each piece is passed through setDBOpenString and executed in turn. Statements
                ' already executed stay applied if a later one fails.
                sqlExecSplit = sqlExec.Split(CType(vrtLinemark, Char))


                For Each SQLUpdate In sqlExecSplit


                    SQLUpdate = setDBOpenString(SQLUpdate, dbLocation)

                    daoDB.Execute(SQLUpdate)

                Next

                daoDB.Close()

                sw.Stop()

                Return Trim("Success")

            Catch ex As Exception
                ' Unlike the other two functions, this error is not passed to LogError; it is only
                ' stored in errorMessage and returned.
                errorMessage = "!" & ex.Message
                Try
                    closeDB(daoDB)

                Catch exc As Exception
                End Try

                Return "!" & ex.Message

            End Try

        End If

    End Function


End Class
